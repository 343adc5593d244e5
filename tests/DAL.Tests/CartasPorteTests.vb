Imports MySqlConnector

''' <summary>
''' Integration tests for the waybill data layer against a live database. xUnit builds a new
''' instance for each test, so the constructor's reset runs before every test.
''' </summary>
Public Class CartasPorteTests

    Public Sub New()
        ' Empties every table these tests touch, then seeds the base data. It adds two series with
        ' CPA as the default, and two clients in different branches: ana in LIS and rui in POR. It
        ' also adds service 24H, whose Empresa_Servico '11' and Conversao later feed the UPS
        ' listing and the repricing.
        Sql("DELETE FROM Cartas_Porte", "DELETE FROM Cartas_Porte_Pacotes", "DELETE FROM Cartas_Porte_Estados", "DELETE FROM Cartas_Porte_CODs",
            "DELETE FROM Cartas_Porte_DACs", "DELETE FROM Cartas_Porte_Extras", "DELETE FROM Cartas_Porte_Etiquetas", "DELETE FROM Moradas",
            "DELETE FROM Utilizadores", "DELETE FROM Servicos", "DELETE FROM Series", "DELETE FROM Servicos_Zonas", "DELETE FROM Servicos_Zonas_Paises",
            "DELETE FROM Servico_Pacotes", "DELETE FROM Pesos", "DELETE FROM Zonas_Paises", "DELETE FROM Zonas_Precos", "DELETE FROM Zona_Preco_KG",
            "INSERT INTO Series (Serie, Por_Defeito) VALUES ('CPA', 1), ('CPB', 0)",
            "INSERT INTO Utilizadores (Username, Nome, Filial, Pais, Conta_Faturacao) VALUES ('ana', 'Ana Lda', 'LIS', 'PT', 'C1'), ('rui', 'Rui SA', 'POR', 'PT', 'C2')",
            "INSERT INTO Servicos (Servico, Nome, Empresa, Empresa_Servico, Conversao, Taxa_Combustivel) VALUES ('24H', 'Expresso 24h', 'UPS', '11', 0.0002, 5)")
    End Sub

    ''' <summary>
    ''' Builds and inserts a waybill on service 24H to Lisbon; the client is also its user and
    ''' sender. Each weight given becomes one PK package, numbered from 1 and sized 50×40×30. With
    ''' no weights the waybill has no packages, which lets the package test add its own ids 1 and 2.
    ''' </summary>
    Private Shared Function Carta(cliente As String, destinatario As String, ParamArray pesos() As Decimal) As clsCartas_Porte
        Dim c As New clsCartas_Porte With {.Cliente = cliente, .Utilizador = cliente, .Servico = "24H", .NomeRemetente = cliente, .NomeDestinatario = destinatario,
            .CidadeDestinatario = "Lisboa", .PaisDestinatario = "PT", .Tipo = "E", .Tipo_Pacote = "PK", .Tipo_Destinatario = "P"}
        For i = 0 To pesos.Length - 1
            ' The ampersand in the description is read back unchanged after an update, so it
            ' checks that the text survives storage as it is.
            c.Pacotes.Add(New clsCP_Pacotes With {.Id_Pacote = CShort(i + 1), .Tipo_Pacote = "PK", .Descricao = $"Caixa {i + 1} & cia", .Peso = pesos(i), .Comprimento = 50, .Largura = 40, .Altura = 30})
        Next
        ' Inserir fills the number, series, CartaPorte text and ID on the object itself; every
        ' test reads them from the returned instance.
        dalCartas_Porte.GetInstance().Inserir(c)
        Return c
    End Function

    <Fact>
    Public Sub CreateChangeDeleteAndCancel()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana", 2, 3)
        Dim b = Carta("ana", "Pedro", 1)
        Assert.Equal("CPA", a.Serie)
        ' Consecutive inserts in the default series take consecutive numbers. The text form is the
        ' series followed by the number padded to five digits, e.g. CPA and 7 give CPA00007.
        Assert.Equal(a.Carta_Porte + 1, b.Carta_Porte)
        Assert.Equal($"CPA{b.Carta_Porte:00000}", b.CartaPorte)

        ' Repriced through the service's prices; the XML copy goes to PastaXML.
        Dim servicos As New dalServicos()
        ' Sets weight steps 1 and 20 for PK and maps PT to zone Z1 for type N, so the Lisbon
        ' waybill falls in Z1.
        servicos.GravarServicoPacotePesos(New ServicoPacotesPesos With {.Servico = "24H", .Pacote = "PK", .Pesos = New List(Of Decimal) From {1, 20}})
        servicos.GravarServicoZona(New ServicoZona With {.Servico = "24H", .Tipo = "N", .Zona = "Z1", .Paises = New List(Of clsPaises) From {New clsPaises With {.Pais = "PT"}}})
        ' Generic price rows (no client) for Z1/PK: at 1 kg E is 5 and R is 6; at 20 kg E is 8 and
        ' R is 9.
        Sql("INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco_E, Preco_R) VALUES ('24H', 'Z1', NULL, 'PK', 1, 5, 6), ('24H', 'Z1', NULL, 'PK', 20, 8, 9)")
        DALConn.PastaXML = IO.Directory.CreateTempSubdirectory().FullName
        ' The service record is attached before Alterar so the update has the service's pricing
        ' data at hand.
        Dim ficha = dal.Ficha(a.Carta_Porte, a.Serie)
        ficha.Servico_Ficha = servicos.Ficha("24H")
        ' Drops the 3 kg package, leaving only package 1 of 2 kg.
        ficha.Pacotes.RemoveAt(1)
        ficha.Valor_Forma_Irregular = 7.5D
        ficha.AccessPointID = "AP1"
        ficha.AccessPointMorada = New clsMorada With {.Nome = "Loja", .Cidade = "Porto"}
        dal.Alterar(ficha, "op1")
        ' PastaXML is shared state; clearing it keeps later tests from writing XML files.
        DALConn.PastaXML = Nothing

        Dim lida = dal.FichaNumero(a.CartaPorte)
        Assert.Equal(1, lida.Total_Pacotes)
        ' The expected 12 equals 50×40×30×0.0002, the remaining box's volume times the service's
        ' Conversao, which is more than its real 2 kg. Since 12 kg is past the 1 kg row, Total
        ' expects the type E price of the 20 kg row, 8, which does not include the irregular-shape
        ' value of 7.5.
        Assert.Equal(12D, lida.Total_Kgs)
        Assert.Equal(8D, lida.Total)
        Assert.Equal(7.5D, lida.Valor_Forma_Irregular)
        Assert.Equal("Caixa 1 & cia", lida.Pacotes.Single().Descricao)
        Assert.Equal("Porto", lida.AccessPointMorada.Cidade)
        ' Alterar stored the access-point address and set its key on the object it was given,
        ' which is how the read-back ID can match.
        Assert.Equal(lida.AccessPointMoradaID, ficha.AccessPointMorada.Morada)
        Assert.Equal("Pedro", dal.Ficha(b.ID).NomeDestinatario)

        ' Cancelling by number and series records the client and operator; the state read back
        ' becomes 'Anulada'.
        dal.Anular(a.Carta_Porte, a.Serie, "ana", "op1")
        Assert.Equal("Anulada", dal.Ficha(a.ID).Estado)
        ' The client path cancels by CartaPorte text with no ID; Ficha2 then finds the waybill by
        ' that text with '-1' appended.
        dal.AnularCPCliente(Nothing, b.CartaPorte, "ana")
        Assert.Equal("Anulada", dal.Ficha2(b.CartaPorte & "-1").Estado)
        ' Another client's waybill is not cancelled.
        Dim c = Carta("rui", "Rita", 1)
        ' Rita's waybill belongs to rui, so the call made as ana must raise an exception.
        Assert.ThrowsAny(Of Exception)(Sub() dal.AnularCPCliente(Guid.Parse(c.ID), Nothing, "ana"))

        dal.Eliminar(a.Carta_Porte, a.Serie)
        ' The count of two is b and c: a cancelled waybill is still listed, while an eliminated
        ' one is gone.
        Assert.Null(dal.Ficha(a.Carta_Porte, a.Serie))
        Assert.Equal(2, dal.Lista().Count)
    End Sub

    <Fact>
    Public Sub CodDacAlertsAuditsAndComplaintInFull()
        Dim a = Carta("ana", "Joana", 1)
        ' COD and DAC rows go straight into the tables for waybill a. The constructor does not
        ' reset the alert, audit and complaint tables, so they are emptied here before their
        ' seeds.
        Sql($"INSERT INTO Cartas_Porte_CODs (Carta_Porte, Serie, Meio_Pagamento_Entrada, Caso) VALUES ({a.Carta_Porte}, 'CPA', 'MB', 'C1')",
            $"INSERT INTO Cartas_Porte_DACs (Carta_Porte, Serie, Caso, Documento_Assinado) VALUES ({a.Carta_Porte}, 'CPA', 'D1', 1)",
            "DELETE FROM Cartas_Porte_Alertas", "DELETE FROM Cartas_Porte_Auditorias", "DELETE FROM Reclamacoes", "DELETE FROM Reclamacoes_Anexos",
            "DELETE FROM TiposReclamacao", "DELETE FROM Tipos_Pacote", "INSERT INTO TiposReclamacao (Tipo, Descricao) VALUES (1, 'Dano')",
            "INSERT INTO Tipos_Pacote (Pacote, Descricao) VALUES ('PK', 'Pacote')",
            $"INSERT INTO Cartas_Porte_Auditorias (Barcode, Carta_Porte, Serie, Id_Pacote, Operador, Peso, Data) VALUES ('X1', {a.Carta_Porte}, 'CPA', 1, 'op', 2.5, NOW())")
        ' These shared loaders fill the Cods and Dacs properties of the waybill passed in, with no
        ' Ficha call.
        dalCartas_Porte.Carregar_CODs(a)
        dalCartas_Porte.Carregar_DACs(a)
        Assert.Equal("MB", a.Cods.Meio_Pagamento_Entrada)
        Assert.True(a.Dacs.Documento_Assinado)
        Dim dal = dalCartas_Porte.GetInstance()
        dal.gravarAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = New Guid(a.ID), .Alerta = 2, .Operador = "op", .Observacoes = "Peso"})
        ' The complaint takes the waybill's ID as its own Id, which ties it and its attachment to
        ' that waybill.
        Dim queixa As New Reclamacao With {.Id = New Guid(a.ID), .Novo = True, .Tipo = New TipoReclamacao With {.Tipo = 1}, .TipoEmbalagem = New clsTipos_Pacote With {.Pacote = "PK"}}
        Reclamacoes.GetInstance().Gravar(queixa)
        Reclamacoes.GetInstance().InserirAnexo(New ReclamacaoAnexo With {.Reclamacao = queixa.Id, .Nome = "foto.jpg", .Caminho = "/anexos"})

        ' One Ficha call brings back the DAC, alerts, audits and the complaint, with its type and
        ' package descriptions and its attachments.
        Dim ficha = dal.Ficha(a.Carta_Porte, "CPA")
        Assert.Equal("D1", ficha.Dacs.Caso)
        Assert.Equal(2, ficha.Alertas.Single().Alerta)
        Assert.Equal(2.5D, ficha.Auditorias.Single().Peso)
        Assert.Equal("Dano", ficha.Reclamacao.Tipo.Descricao)
        Assert.Equal("Pacote", ficha.Reclamacao.TipoEmbalagem.Descricao)
        Assert.Equal("foto.jpg", ficha.Reclamacao.Anexos.Single().Nome)
        ' A fresh waybill with no complaint comes back with Reclamacao as Nothing, not an empty
        ' object.
        Assert.Null(dal.Ficha(Carta("rui", "Joana", 1).Carta_Porte, "CPA").Reclamacao)
    End Sub

    <Fact>
    Public Sub ListsHistoryAndCloseTheDay()
        Dim dal As New dalCartas_Porte()
        Carta("ana", "Joana", 1)
        Carta("ana", "Pedro", 2)
        Carta("rui", "Rita", 3)
        Dim hoje = Date.Today
        ' All three of today's waybills fall in the range today to tomorrow; the client overload
        ' keeps ana's two.
        Assert.Equal(3, dal.Historico(hoje, hoje.AddDays(1)).Rows.Count)
        Assert.Equal(2, dal.Historico("ana", hoje, hoje.AddDays(1)).Rows.Count)
        ' With the extra arguments 2 and 1, the first row is Pedro, ana's second waybill.
        Assert.Equal("Pedro", CStr(dal.Historico("ana", hoje, hoje.AddDays(1), 2, 1).Rows(0)("NomeDestinatario")))
        Assert.Equal(2, dal.Abertas("ana").Rows.Count)
        Assert.Equal(2, dal.Numero_CP_Abertas("ana"))

        ' Closes only ana's open waybills. Her count drops to zero while rui's one stays open, and
        ' ana's closing list for the day shows the two just closed.
        dal.Fechar_Dia("ana", "op1")
        Assert.Equal(0, dal.Numero_CP_Abertas("ana"))
        Assert.Equal(1, dal.Abertas("rui").Rows.Count)
        Assert.Equal(2, dal.Fecho_Dia("ana", hoje).Rows.Count)
    End Sub

    <Fact>
    Public Sub StatesTrackingAndNotifications()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim estados = dalCP_Estados.GetInstance()
        Dim a = Carta("ana", "Joana", 1)
        Dim b = Carta("ana", "Pedro", 1)
        ' Two state-change methods with different argument orders. Alterar_Estado also takes a
        ' date, here one second ahead, and the order asserted below expects 'Entregue' after 'Em
        ' distribuição'.
        dal.AlterarEstado(a.Carta_Porte, a.Serie, "Em distribuição", "carrinha 2", "op1")
        dal.Alterar_Estado(a.Carta_Porte, a.Serie, "Entregue", "ok", "est1", Date.Now.AddSeconds(1))
        ' b gets a state through Alterar_Estado with 'V123' as its first text, the value Tracking
        ' is later matched against.
        dal.Alterar_Estado(b.Carta_Porte, b.Serie, "V123", "Em trânsito", Nothing)
        dal.AlterarEstado(b.Carta_Porte, b.Serie, "Em armazém", Nothing)
        Dim dia = New Date(2026, 1, 2, 9, 0, 0)
        estados.Inserir(New clsCP_Estados With {.Carta_Porte = b.Carta_Porte, .Serie = b.Serie, .Estado = "Incidência", .Observacoes = "ausente", .Data = dia})
        ' Alterar finds the row by waybill, series, state and date and replaces its observations.
        estados.Alterar(New clsCP_Estados With {.Carta_Porte = b.Carta_Porte, .Serie = b.Serie, .Estado = "Incidência", .Observacoes = "fechado", .Data = dia})

        Assert.Equal("fechado", estados.Ficha(b.Carta_Porte, b.Serie, "Incidência", dia).Observacoes)
        Assert.Equal({"Registada", "Em distribuição", "Entregue"}, estados.Lista(a.Carta_Porte, a.Serie).Select(Function(e) e.Estado))
        Assert.Equal("op1", estados.Lista(a.Carta_Porte, a.Serie)(1).Operador)
        ' Before the Incidência is deleted, b has four states: Registada, the V123 one, Em armazém
        ' and Incidência. A wrong value gives none.
        Assert.Equal(4, estados.Tracking(b.Carta_Porte, b.Serie, "V123").Count)
        Assert.Empty(estados.Tracking(b.Carta_Porte, b.Serie, "errado"))
        ' The text-number overload is tied to the client: ana sees her three states, rui sees
        ' none.
        Assert.Equal(3, estados.Tracking(a.CartaPorte, "ana").Count)
        Assert.Empty(estados.Tracking(a.CartaPorte, "rui"))
        Assert.Equal(3, estados.Ver_Estados_ID(a.ID).Rows.Count)
        estados.Eliminar(b.Carta_Porte, b.Serie, "Incidência", dia, "op1")
        Assert.Null(estados.Ficha(b.Carta_Porte, b.Serie, "Incidência", dia))

        Dim porNotificar = estados.ListaPorNotificar("ana")
        ' Six are pending: a's three states plus the three of b left after the Incidência was
        ' deleted. Marking four leaves two.
        Assert.Equal(6, porNotificar.Count)
        estados.RegistarNotificacao(porNotificar.Take(4).Select(Function(n) n.ID).ToList())
        Assert.Equal(2, estados.ListaPorNotificar("ana").Count)

        ' The courier's deliveries of the day, and the cash of those with COD.
        Assert.Equal(a.CartaPorte, dal.ListaEntregasEstafeta("est1", Date.Today).Single().CartaPorte)
        ' Marks a as cash on delivery worth 20 directly, so the COD lists for est1, who delivered
        ' it, show that amount.
        Sql($"UPDATE Cartas_Porte SET Contra_Reembolso = 1, Valor = 20 WHERE Carta_Porte = {a.Carta_Porte}")
        Assert.Equal(20D, dal.ListaEntregasCOD("est1", Date.Today).Single().Valor)
        Assert.Equal("est1", dal.ListaEntregasCODTodos(Date.Today).Single().Estafeta)
        Assert.Empty(dal.ListaEntregasCOD("est2", Date.Today))
    End Sub

    <Fact>
    Public Sub PackagesOfAWaybill()
        Dim a = Carta("ana", "Joana")
        Dim pacotes = dalCP_Pacotes.GetInstance()
        ' This Inserir overload joins the caller's connection and transaction; nothing is kept
        ' unless Commit runs.
        Using cn As New SqlClient.SqlConnection(Cnn)
            cn.Open()
            Using t = cn.BeginTransaction()
                pacotes.Inserir(New clsCP_Pacotes With {.Carta_Porte = a.Carta_Porte, .Serie = a.Serie, .Id_Pacote = 1, .Peso = 2, .PesoV = 3, .Preco = 4}, cn, t)
                pacotes.Inserir(New clsCP_Pacotes With {.Carta_Porte = a.Carta_Porte, .Serie = a.Serie, .Id_Pacote = 2, .Peso = 5, .Descricao = "Livros"}, cn, t)
                t.Commit()
            End Using
        End Using
        ' Alterar is keyed by waybill, series and package id, here changing package 1's weight to
        ' 2.5.
        pacotes.Alterar(New clsCP_Pacotes With {.Carta_Porte = a.Carta_Porte, .Serie = a.Serie, .Id_Pacote = 1, .Peso = 2.5D, .PesoV = 3})
        Assert.Equal(2.5D, pacotes.Ficha(a.Carta_Porte, a.Serie, 1).Peso)
        Assert.Equal("Livros", pacotes.Lista(a.Carta_Porte, a.Serie)(1).Descricao)
        pacotes.Eliminar(a.Carta_Porte, a.Serie, 1)
        Assert.Null(pacotes.Ficha(a.Carta_Porte, a.Serie, 1))
        Using cn As New SqlClient.SqlConnection(Cnn)
            cn.Open()
            Using t = cn.BeginTransaction()
                ' The overload without a package id deletes every package of the waybill inside
                ' the transaction.
                pacotes.Eliminar(a.Carta_Porte, a.Serie, cn, t)
                t.Commit()
            End Using
        End Using
        Assert.Empty(pacotes.Lista(a.Carta_Porte, a.Serie))
    End Sub

    <Fact>
    Public Sub Labels()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana", 1, 2)
        Dim b = Carta("rui", "Rita", 1)
        dal.Inserir_Etiquetas(New List(Of clsEtiqueta) From {
            New clsEtiqueta With {.Carta_Porte = a.ID, .Pacote = 1, .Etiqueta = "^XA1", .Tipo = "ZPL"},
            New clsEtiqueta With {.Carta_Porte = a.ID, .Pacote = 2, .Etiqueta = "^XA2", .Tipo = "ZPL"},
            New clsEtiqueta With {.Carta_Porte = b.ID, .Pacote = 1, .Etiqueta = "^XB1", .Tipo = "ZPL"}})
        Assert.Equal(2, dal.Carta_Porte_Etiqueta(a.Carta_Porte, a.Serie).Rows.Count)
        Assert.Equal("^XB1", CStr(dal.Carta_Porte_Etiqueta_ID(b.ID).Rows(0)("Etiqueta")))
        ' Client-filtered lookups return nothing for another client's waybill: ana gets her two
        ' labels but no row for b.
        Assert.Equal(2, dal.Carta_Porte_Etiqueta("ana", a.Carta_Porte, a.Serie).Rows.Count)
        Assert.Equal(0, dal.Carta_Porte_Etiqueta_ID("ana", b.ID).Rows.Count)
        Assert.Equal("Joana", CStr(dal.Carta_Porte_Etiqueta_Resumo(a.ID).Rows(0)("NomeDestinatario")))
        Assert.Equal("Rita", CStr(dal.Carta_Porte_Etiqueta_Resumo(b.Carta_Porte, b.Serie).Rows(0)("NomeDestinatario")))
    End Sub

    <Fact>
    Public Sub BillingAndVerification()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana", 1, 2)
        Dim b = Carta("rui", "Rita", 3)
        Sql($"INSERT INTO Cartas_Porte_Extras (Carta_Porte, Serie, Extra, Descricao, Valor) VALUES ({a.Carta_Porte}, 'CPA', 'SAB', 'Sábado', 4.5)",
            $"UPDATE Cartas_Porte SET Erro_Faturacao = 1, Seguimento_Observacoes = 'peso' WHERE Carta_Porte = {b.Carta_Porte}")
        ' By CartaPorte texts, a comes first with both packages and the Saturday extra.
        Dim lista = dal.Lista_Faturacao(New List(Of String) From {a.CartaPorte, b.CartaPorte})
        Assert.Equal(2, lista.Count)
        Assert.Equal(2, lista(0).Pacotes.Count)
        Assert.Equal(4.5D, lista(0).Extras.Single().Valor)
        Assert.Equal(2, dal.Lista_Faturacao(Date.Today, Date.Today.AddDays(1)).Count)

        ' Only b is flagged with a billing error; its name is the user's, Rui SA.
        Dim erro = dal.ver_Cartas_Porte_Erro_Faturacao().Single()
        Assert.Equal("Rui SA", erro.Nome)
        dal.Registar_Cartas_Porte_Erro_Faturacao_Verificado(erro)
        Assert.Empty(dal.ver_Cartas_Porte_Erro_Faturacao())

        Assert.Equal(2, dal.Lista_Em_Falta_Verificar(Date.Today, Date.Today.AddDays(1), "UPS").Count)
        ' Filtered to branch LIS, only ana's a remains, whose packages weigh 1+2 = 3 kg.
        Dim porVerificar = dal.Lista_Em_Falta_Verificar_2("UPS", "LIS", Date.Today)
        Assert.Equal(3D, porVerificar.Single().CartasPorte.Single().TotalKgs)
    End Sub

    <Fact>
    Public Sub HandOffToCarriers()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana", 1, 2)
        Dim b = Carta("rui", "Rita", 3)
        ' a's packages become PAL and b gets external number 1Z999; the UPS list expected next
        ' holds only a.
        Sql($"UPDATE Cartas_Porte_Pacotes SET Tipo_Pacote = 'PAL' WHERE Carta_Porte = {a.Carta_Porte}",
            $"UPDATE Cartas_Porte SET Num_Carta_Porte_Ext = '1Z999' WHERE Carta_Porte = {b.Carta_Porte}")
        Assert.Equal({a.Carta_Porte}, dal.Lista_UPS().Select(Function(c) c.Carta_Porte))
        ' '11' is the Empresa_Servico seeded for service 24H.
        Assert.Equal("11", dal.Lista_UPS().Single().Servico_UPS)
        Assert.Equal(b.CartaPorte, dal.PesquisaNumeroCartaPorteExt("1Z999", "UPS").CartaPorte)
        ' The same external number under another carrier finds nothing.
        Assert.Null(dal.PesquisaNumeroCartaPorteExt("1Z999", "DHL"))

        Dim ext = dal.Lista_Cartas_Porte_N_Ext("UPS", New List(Of String) From {a.CartaPorte, b.CartaPorte})
        ' Package totals follow the input order: a has two and b has one.
        Assert.Equal({2, 1}, ext.Select(Function(c) c.Total_Pacotes))
        Assert.Equal("Ana Lda", ext(0).Cliente_Nome)
        Assert.Equal(2, dal.Lista_Cartas_Porte_N_Ext_UPS(New List(Of String) From {a.CartaPorte, b.CartaPorte}).Count)
        Assert.Equal("Rita", dal.Ver_Carta_Porte_N_Ext("UPS", b.CartaPorte).NomeDestinatario)
    End Sub

    <Fact>
    Public Sub ShipmentAddresses()
        Dim dal = dalMoradas.GetInstance()
        Sql("DELETE FROM TiposMorada", "INSERT INTO TiposMorada (Tipo, Descricao) VALUES ('E', 'Entrega'), ('R', 'Recolha')")
        Dim casa As New clsMorada With {.Nome = "Casa", .Cidade = "Lisboa"}
        Dim loja As New clsMorada With {.Nome = "Loja", .Cidade = "Porto"}
        Using cn As New SqlClient.SqlConnection(Cnn)
            cn.Open()
            Using t = cn.BeginTransaction()
                dal.Inserir(casa, cn, t)
                ' Gravar on an address with no key inserts it and sets Morada. The second Gravar,
                ' now with a key, updates the same row, as the read-back Braga shows.
                dal.Gravar(loja, cn, t)
                loja.Cidade = "Braga"
                dal.Gravar(loja, cn, t)
                casa.Telefone = "210000000"
                dal.Alterar(casa, cn, t)
                t.Commit()
            End Using
        End Using
        Assert.Equal("Braga", dal.Ficha(loja.Morada.Value).Cidade)
        Assert.Equal("210000000", dal.Ficha(casa.Morada.Value).Telefone)
        ' Addresses come back ordered by Nome.
        Assert.Equal({"Casa", "Loja"}, dal.Lista().Select(Function(m) m.Nome))
        dal.Eliminar(casa.Morada.Value)
        Assert.Null(dal.Ficha(casa.Morada.Value))
        Assert.Equal({"E", "R"}, dal.TiposMorada().Select(Function(t) t.Tipo))
    End Sub
End Class
