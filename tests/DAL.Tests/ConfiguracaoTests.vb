Imports MySqlConnector

''' <summary>Reads back what no lookup of the DAL reads.</summary>
Friend Module Consultas
    ''' <summary>The first column of each row the query gives.</summary>
    Function Valores(query As String) As List(Of String)
        ' Assigning to the function name builds the result in place; a query with no rows returns
        ' an empty list.
        Valores = New List(Of String)
        ' The connection and command are disposed when the block ends, even if the query throws.
        Using c As New MySqlConnection(Cnn), cmd As New MySqlCommand(query, c)
            c.Open()
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Valores.Add(r(0).ToString())
                End While
            End Using
        End Using
    End Function
End Module

''' <summary>
''' Tests for the settings store; each test starts with Configuracoes empty.
''' </summary>
Public Class ConfiguracaoTests

    Public Sub New()
        Sql("DELETE FROM Configuracoes")
    End Sub

    <Fact>
    Public Sub ManageSettings()
        Dim dal = dalConfiguracao.GetInstance()
        dal.Inserir(New clsConfiguracao With {.Propriedade = "PastaTabelas", .Valor = "/dados/tabelas"})
        dal.Inserir(New clsConfiguracao With {.Propriedade = "PastaAnexos", .Valor = "/dados/anexos"})
        ' An empty value written with Alterar reads back as Nothing.
        dal.Alterar(New clsConfiguracao With {.Propriedade = "PastaAnexos", .Valor = ""})

        Assert.Null(dal.Ficha("PastaAnexos").Valor)
        ' Lista is ordered by key, so PastaAnexos comes before PastaTabelas even though it was
        ' inserted second.
        Assert.Equal({"PastaAnexos", "PastaTabelas"}, dal.Lista().Select(Function(c) c.Propriedade))
        dal.Eliminar("PastaAnexos")
        Assert.Null(dal.Ficha("PastaAnexos"))
        Assert.Equal("/dados/tabelas", dal.Ficha("PastaTabelas").Valor)
        ' A setting with no key is refused.
        Assert.ThrowsAny(Of Exception)(Sub() dal.Inserir(New clsConfiguracao With {.Propriedade = "", .Valor = "x"}))
    End Sub

    <Fact>
    Public Sub SaveAndLoadParameters()
        Dim dal = dalConfiguracao.GetInstance()
        dal.Inserir(New clsConfiguracao With {.Propriedade = "SMTP_Server", .Valor = "antigo"})
        ' Parametros gathers the stored settings into one object; SMTP_Server starts from the
        ' 'antigo' row.
        Dim p = dal.Parametros()
        p.SMTP_Server = "smtp.exemplo.pt"
        p.SMTP_Password = "segredo"
        p.Ochoa_Password = "outro"
        p.SMTP_SSL = True
        p.SMTP_Port = 587
        p.UPS_Contas.AddRange({"A1", "B2"})
        p.Caixa_Irregular_Valor = 2.5D
        ' The clsParametros overload writes the fields as settings rows. It replaces the existing
        ' SMTP_Server row rather than failing on it, as the read-back shows.
        dal.Inserir(p)

        ' The stored password row differs from the plain text, yet Parametros turns it back into
        ' 'segredo'.
        Assert.NotEqual("segredo", dal.Ficha("SMTP_Password").Valor)
        Dim lido = dal.Parametros()
        Assert.Equal("smtp.exemplo.pt", lido.SMTP_Server)
        Assert.Equal("segredo", lido.SMTP_Password)
        Assert.Equal("outro", lido.Ochoa_Password)
        Assert.True(lido.SMTP_SSL)
        Assert.Equal(587, lido.SMTP_Port)
        ' The account list, the boolean, the port and the decimal all survive the round trip.
        Assert.Equal({"A1", "B2"}, lido.UPS_Contas)
        Assert.Equal(2.5D, lido.Caixa_Irregular_Valor)
    End Sub

    <Fact>
    Public Sub SavingParametersKeepsOtherSettings()
        Dim dal = dalConfiguracao.GetInstance()
        dal.Inserir(New clsConfiguracao With {.Propriedade = "PastaTabelas", .Valor = "Tabelas\Precos"})
        ' Fields left as Nothing do not erase rows already stored: PastaTabelas keeps its value,
        ' backslash included.
        dal.Inserir(New clsParametros With {.SMTP_Server = "x"})
        ' A password stored as plain text cannot be decrypted: it loads as Nothing, not as an error.
        dal.Alterar(New clsConfiguracao With {.Propriedade = "SMTP_Password", .Valor = "segredo"})
        Dim lido = dal.Parametros()
        Assert.Equal("Tabelas\Precos", lido.PastaTabelas)
        Assert.Equal("x", lido.SMTP_Server)
        Assert.Null(lido.SMTP_Password)
    End Sub
End Class

Public Class EmpresasTests

    Public Sub New()
        Sql("DELETE FROM Empresa_Servicos", "DELETE FROM Empresas")
    End Sub

    <Fact>
    Public Sub CompaniesActiveAndTracked()
        Dim dal = dalEmpresas.GetInstance()
        dal.Inserir(New clsEmpresas With {.Empresa = "UPS", .Nome = "UPS"})
        dal.Inserir(New clsEmpresas With {.Empresa = "ENV", .Nome = "Envialia"})
        dal.Inserir(New clsEmpresas With {.Empresa = "OCH", .Nome = "Ochoa"})
        dal.Alterar(New clsEmpresas With {.Empresa = "UPS", .Nome = "United Parcel"})
        ' OCH is made inactive directly, and services are added for ENV and OCH only.
        Sql("UPDATE Empresas SET Ativo = 0 WHERE Empresa = 'OCH'",
            "INSERT INTO Empresa_Servicos (Empresa, Servico, Nome) VALUES ('ENV', '24', 'Envialia 24'), ('ENV', '72', 'Envialia 72'), ('OCH', 'N', 'Normal')")

        Assert.Equal("United Parcel", dal.Ficha("UPS").Nome)
        Assert.Equal(3, dal.Lista().Count)
        ' ListaEmpresasAtivas gives the active companies in code order. ListaAtivas gives only
        ' ENV, the one active company that also has services.
        Assert.Equal({"ENV", "UPS"}, dal.ListaEmpresasAtivas().Select(Function(e) e.Empresa))
        Assert.Equal({"ENV"}, dal.ListaAtivas().Select(Function(e) e.Empresa))
        Assert.Equal({"", "24", "72"}, dal.getEmpresaServicosSeguimento("ENV").Select(Function(s) s.Codigo))
        dal.Eliminar("ENV")
        Assert.Null(dal.Ficha("ENV"))
        Assert.Equal({"Todos"}, dal.getEmpresaServicosSeguimento(Nothing).Select(Function(s) s.Nome))
    End Sub

    <Fact>
    Public Sub CompanyServices()
        Dim dal = dalEmpresa_Servicos.GetInstance()
        dal.Inserir(New clsEmpresa_Servicos With {.Empresa = "ENV", .Servico = "24", .Nome = "24 horas"})
        dal.Inserir(New clsEmpresa_Servicos With {.Empresa = "ENV", .Servico = "72", .Nome = "72 horas"})
        dal.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "ST", .Nome = "Standard"})
        ' Keyed by company and service, Alterar renames service 72 only.
        dal.Alterar(New clsEmpresa_Servicos With {.Empresa = "ENV", .Servico = "72", .Nome = "Económico"})

        Assert.Equal("Económico", dal.Ficha("ENV", "72").Nome)
        Assert.Equal({"24", "72"}, dal.Lista("ENV").Select(Function(s) s.Servico))
        dal.Eliminar("ENV", "24")
        Assert.Null(dal.Ficha("ENV", "24"))
        ' Deleting one service of ENV leaves the other.
        Assert.Single(dal.Lista("ENV"))
    End Sub
End Class

Public Class CodigosPostaisTests

    <Fact>
    Public Sub ManageAndSearchPostalCodes()
        Sql("DELETE FROM Codigos_Postais")
        Dim dal = dalCodigos_Postais.GetInstance()
        dal.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "1000-001", .Localidade = "Lisboa"})
        dal.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "1000-002", .Localidade = "Lisboa"})
        dal.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "2000-001", .Localidade = "Santarém"})
        ' The same postal code may be stored with two localities; the locality is what tells them
        ' apart when deleting.
        dal.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "2000-001", .Localidade = "Alcanede"})
        dal.Alterar(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "1000-002", .Localidade = "Lisboa Centro"})

        ' With Nothing as the locality, Ficha still finds the single row for 1000-002.
        Assert.Equal("Lisboa Centro", dal.Ficha("PT", "1000-002", Nothing).Localidade)
        Assert.Equal(4, dal.Lista().Count)
        ' A search by the prefix 1000 matches both Lisbon codes.
        Assert.Equal(2, dal.Ver_Codigos_Postais("PT", "1000").Rows.Count)
        ' The localities of one code come back sorted by name.
        Assert.Equal({"Alcanede", "Santarém"}, dal.ListaLocalidade("PT", "2000-001").Select(Function(l) l.Localidade))
        dal.Eliminar("PT", "2000-001", "Alcanede")
        Assert.Null(dal.Ficha("PT", "2000-001", "Alcanede"))
        Assert.Equal(3, dal.Lista().Count)
    End Sub

    <Fact>
    Public Sub InternalPostalCodes()
        ' No reset is needed here: the second GravarInternos call leaves only its own code, so
        ' each call replaces the whole set.
        Sql()
        Dim dal = dalCodigos_Postais.GetInstance()
        dal.GravarInternos(New List(Of CodigoPostalInterno) From {
            New CodigoPostalInterno With {.CodigoPostal = "1000-001", .Localidade = "Lisboa", .Filial = "LIS", .Rota = "R1"},
            New CodigoPostalInterno With {.CodigoPostal = "4000-001", .Localidade = "Porto", .Filial = "POR", .Rota = "ES"},
            New CodigoPostalInterno With {.CodigoPostal = "8000-001", .Localidade = "Faro"}})

        Assert.Equal({"1000-001", "4000-001", "8000-001"}, dal.ListaInternosTodos().Select(Function(c) c.CodigoPostal))
        ' ListaInternos leaves out codes without a branch, and the ES lists split the codes by
        ' route. Faro, with no branch, makes up the head-office list alone.
        Assert.Equal({"1000-001", "4000-001"}, dal.ListaInternos().Select(Function(c) c.CodigoPostal))
        Assert.Equal({"1000-001", "8000-001"}, dal.ListaInternosSemRotaES().Select(Function(c) c.CodigoPostal))
        Assert.Equal("Porto", dal.ListaInternosRotaES().Single().Localidade)
        Assert.Null(dal.ListaInternosGeralSede().Single().Filial)

        dal.GravarInternos(New List(Of CodigoPostalInterno) From {New CodigoPostalInterno With {.CodigoPostal = "3000-001", .Filial = "COI"}})
        Assert.Equal("COI", dal.ListaInternosTodos().Single().Filial)
    End Sub
End Class

Public Class OutrosTests

    <Fact>
    Public Sub OptionsLogsHolidaysAndPaymentMethods()
        Sql("DELETE FROM Opcoes", "DELETE FROM OperadorLogs", "DELETE FROM Feriados", "DELETE FROM MetodosPagamento",
            "INSERT INTO Opcoes (Opcao, Descricao) VALUES ('SMS', 'Avisos por SMS'), ('POD', 'Provas de entrega')",
            "INSERT INTO OperadorLogs (Operador, Data, Descricao) VALUES ('ana', '2026-03-01 09:00', 'Entrada'), ('ana', '2026-03-02 18:30', 'Saída'), ('ana', '2026-03-03 09:00', 'Entrada'), ('rui', '2026-03-02 10:00', 'Entrada')",
            "INSERT INTO Feriados (Data, Descricao) VALUES ('2026-12-25', 'Natal'), ('2026-01-01', 'Ano Novo')",
            "INSERT INTO MetodosPagamento (Metodo) VALUES ('Numerário'), ('Cartão')")

        ' Options come back ordered by code.
        Assert.Equal({"POD", "SMS"}, Opcoes.GetInstance().Lista().Select(Function(o) o.Opcao))
        ' The end date covers its whole day, so the 18:30 entry of 2 March is included. With
        ' Nothing as operator, both operators' entries of that day count.
        Assert.Equal({"Entrada", "Saída"}, Logs.GetInstance().getOperadorLogs("ana", #3/1/2026#, #3/2/2026#).Select(Function(l) l.Descricao))
        Assert.Equal(2, Logs.GetInstance().getOperadorLogs(Nothing, #3/2/2026#, #3/2/2026#).Count)
        ' Holidays are sorted by date and payment methods by name.
        Assert.Equal({#1/1/2026#, #12/25/2026#}, Feriados.GetInstance().Lista().Select(Function(f) f.Data))
        Assert.Equal({"Cartão", "Numerário"}, MetodosPagamento.GetInstance().Lista().Select(Function(m) m.Metodo))
    End Sub

    <Fact>
    Public Sub QueueEmails()
        Sql("DELETE FROM Emails")
        ' Enviar only queues the message: rows wait with Enviado = 0, and the body is stored as
        ' given, HTML included.
        Emails.GetInstance().Enviar(New Email With {.Para = "ana@exemplo.pt", .Assunto = "Guia 1", .Corpo = "<p>Entregue</p>"})
        Emails.GetInstance().Enviar(New Email With {.Para = "rui@exemplo.pt", .Assunto = "Guia 2", .Corpo = "Em trânsito"})

        Assert.Equal({"ana@exemplo.pt|<p>Entregue</p>", "rui@exemplo.pt|Em trânsito"}, Valores("SELECT CONCAT(Para, '|', Corpo) FROM Emails WHERE Enviado = 0 ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub CarrierAccounts()
        Sql("DELETE FROM ContasEnvialia", "DELETE FROM ContasGoExpress",
            "INSERT INTO ContasEnvialia (Conta, Agencia, Nome) VALUES ('E1', '028', 'Madrid'), ('E2', '008', 'Barcelona')",
            "INSERT INTO ContasGoExpress (Conta, Nome) VALUES ('G1', 'Lisboa'), ('G2', 'Porto')")

        ' Envialia accounts are not ordered by agency: 028 comes before 008.
        Assert.Equal({"028", "008"}, Envialia.GetInstance().Lista().Select(Function(c) c.Agencia))
        Assert.Equal("Porto", GoExpress.GetInstance().Ficha("G2").Nome)
        Assert.Equal(2, GoExpress.GetInstance().Lista().Count)
        ' An unknown account gives Nothing.
        Assert.Null(GoExpress.GetInstance().Ficha("G9"))
    End Sub
End Class

Public Class RoutingTests

    <Fact>
    Public Sub ImportTrackingEvents()
        Sql("DELETE FROM TransportaObjectTracking")
        Dim dia = #3/2/2026 10:30:00 AM#
        ' The hyphen of PT-0001 is removed when stored, and PT0003 keeps IsDeleted as 1.
        Routing.GetInstance().Inserir(New List(Of TransportaObjectTracking) From {
            New TransportaObjectTracking With {.ObjectIdentifier = "PT-0001", .BookingNumber = "B1", .EventOn = dia, .ScanCode = "PU"},
            New TransportaObjectTracking With {.ObjectIdentifier = "7020001", .BookingNumber = "B2", .EventOn = dia, .ScanCode = "PU"},
            New TransportaObjectTracking With {.ObjectIdentifier = "PT0002", .BookingNumber = New String("9"c, 40), .EventOn = dia, .ScanCode = "PU"},
            New TransportaObjectTracking With {.ObjectIdentifier = "PT0003", .BookingNumber = "B3", .EventOn = dia, .ScanCode = "DL", .IsDeleted = True}})

        ' The filtered object (702...) and the row the database refuses are left out; the rest stay.
        Assert.Equal({"PT0001|0", "PT0003|1"}, Valores("SELECT CONCAT(ObjectIdentifier, '|', IsDeleted) FROM TransportaObjectTracking ORDER BY ObjectIdentifier"))
    End Sub

    <Fact>
    Public Sub ImportRoutingAndHandOutChanges()
        Sql("DELETE FROM TransportaRouting", "DELETE FROM EnvialiaAgencias", "DELETE FROM EnvialiaCodigosPostaisAgencias",
            "INSERT INTO EnvialiaAgencias (Agencia, Nome, DataAtualizacao) VALUES ('028', 'Madrid', '2026-01-10'), ('008', 'Barcelona', '2026-03-10')",
            "INSERT INTO EnvialiaCodigosPostaisAgencias (CodigoPostal, Agencia, DataAtualizacao) VALUES ('28001', '028', '2026-03-10'), ('08001', '008', '2026-01-10')")
        Dim dal = Routing.GetInstance()
        ' More rows than one batch of the class (2001), so it sends two.
        dal.Inserir(Enumerable.Range(1, 2001).Select(Function(i) New TransportaRouting With {.Pais = "ES", .CodigoPostal = $"{i:00000}", .Servico = "24"}).Concat({
            New TransportaRouting With {.Pais = "PT", .CodigoPostal = "1000", .Servico = "24", .RouteCode = "R1", .Localizacao = "Porto & Gaia <N>", .PickupCutOff = #1/1/2000 5:30:00 PM#},
            New TransportaRouting With {.Pais = "PT", .CodigoPostal = "4000", .Servico = "24", .RouteCode = "R2"}}).ToList())
        ' Sending PT 4000 again with IsDeleted updates its row, so the total stays 2003 and R2
        ' reads back as deleted.
        dal.Inserir(New List(Of TransportaRouting) From {New TransportaRouting With {.Pais = "PT", .CodigoPostal = "4000", .Servico = "24", .RouteCode = "R2", .IsDeleted = True}})

        ' Rows updated since today are listed; from tomorrow, none are.
        Dim todas = dal.ListaAtualizacaoRouting(Date.Today)
        Assert.Equal(2003, todas.Count)
        Dim rotas = todas.Where(Function(r) r.Pais = "PT").ToList()
        Assert.Equal({"R1", "R2"}, rotas.Select(Function(r) r.RouteCode))
        ' The ampersand and angle brackets survive, and only the time of day of PickupCutOff is
        ' checked.
        Assert.Equal("Porto & Gaia <N>", rotas(0).Localizacao)
        Assert.Equal(New TimeSpan(17, 30, 0), rotas(0).PickupCutOff.TimeOfDay)
        Assert.True(rotas(1).IsDeleted)
        Assert.Empty(dal.ListaAtualizacaoRouting(Date.Today.AddDays(1)))
        ' Only rows dated after 1 March come back: agency 008 and code 28001, both of 10 March.
        Assert.Equal({"008"}, dal.ListaAtualizacaoEnvialiaAgencias(#3/1/2026#).Select(Function(a) a.Agencia))
        Assert.Equal({"28001"}, dal.ListaAtualizacaoEnvialiaCodigosPostaisAgencias(#3/1/2026#).Select(Function(c) c.CodigoPostal))
    End Sub

    <Fact>
    Public Sub GoExpressPODQueue()
        Dim a = Guid.NewGuid(), b = Guid.NewGuid()
        ' Two POD rows with random IDs; deletePods removes by ID, leaving CP2.
        Sql("DELETE FROM GoExpressPODs", $"INSERT INTO GoExpressPODs (ID, CartaPorte, PODLink) VALUES ('{a}', 'CP1', 'http://pod/1'), ('{b}', 'CP2', 'http://pod/2')")
        Dim dal = Routing.GetInstance()
        Assert.Equal({a, b}, dal.getPODs().Select(Function(p) p.ID))
        dal.deletePods(New List(Of Guid) From {a})
        Assert.Equal("CP2", dal.getPODs().Single().CartaPorte)
    End Sub
End Class
