''' <summary>
''' Checks the customer data layer: saving and reading customers with their child lists, login and
''' passwords, searches, terms and alerts, history, price tables and quotes, and turning sign-up
''' requests into customers. The constructor empties every table the tests write, and Cliente builds
''' the customer most tests start from. Tables that dalUtilizadores only reads, such as countries,
''' permissions, waybills, pick-ups and prices, are filled with plain SQL before the results are
''' checked.
''' </summary>
Public Class UtilizadoresTests

    Public Sub New()
        Sql("DELETE FROM Utilizadores", "DELETE FROM Utilizadores_Servicos", "DELETE FROM Utilizadores_EmailsQW", "DELETE FROM Utilizadores_ContasTerceiros",
            "DELETE FROM Utilizadores_Contactos", "DELETE FROM Utilizadores_Opcoes", "DELETE FROM Utilizadores_DiasRecolha", "DELETE FROM Utilizadores_Permissoes",
            "DELETE FROM PermissoesSistema", "DELETE FROM TermosEAlertas", "DELETE FROM Utilizadores_TermosEAlertas", "DELETE FROM Utilizadores_Respostas",
            "DELETE FROM Utilizadores_AreasExtendidas", "DELETE FROM Registo_Clientes", "DELETE FROM Enderecos", "DELETE FROM Recolhas", "DELETE FROM Cartas_Porte",
            "DELETE FROM Paises", "DELETE FROM OperadorLogs")
    End Sub

    ''' <summary>
    ''' Every customer here has password segredo, billing account F plus its code (FC1 for C1),
    ''' filial LIS and a fuel discount of 2.5. Later checks expect that discount to survive Alterar.
    ''' </summary>
    Private Shared Function Cliente(codigo As String, nome As String) As clsUtilizadores
        Return New clsUtilizadores With {.Username = codigo, .Password = "segredo", .Nome = nome, .Cargo = "Cliente", .Pais = "PT", .Filial = "LIS",
            .Conta_Faturacao = "F" & codigo, .Desconto_Taxa_Combustivel = 2.5D}
    End Function

    <Fact>
    Public Sub LogInAndAccessGate()
        ' Spain is added so the third-party account's country, ES, can come back by name as
        ' Espanha.
        Sql("INSERT INTO Paises (Pais, Nome) VALUES ('ES', 'Espanha')")
        Dim dal = dalUtilizadores.GetInstance()
        Dim c = Cliente("C1", "Cliente Um")
        c.ContasTerceiros = New List(Of clsContaTerceiros) From {New clsContaTerceiros With {.Conta = "T1", .CodigoPostal = "28001", .Pais = "ES"}}
        dal.Inserir(c)
        dal.Inserir(Cliente("C2", "Cliente Dois"))
        ' C2 is barred by setting its flag directly. verSeAcessoNegadoCE is true only for C2, and
        ' false for C1 and for the unknown XX.
        Sql("UPDATE Utilizadores SET AcessoNegadoCE = 1 WHERE Username = 'C2'")

        Dim u = dal.Login("C1", "segredo", "Web", "1.0")
        Assert.Equal("Cliente Um", u.Nome)
        Assert.Equal({"Cliente"}, u.Cargos)
        Assert.Equal("Espanha", u.ContasTerceiros.Single().PaisNome)
        ' A wrong password gives Nothing rather than an exception.
        Assert.Null(dal.Login("C1", "errada", "Web", "1.0"))
        Assert.True(dal.verSeAcessoNegadoCE("C2"))
        Assert.False(dal.verSeAcessoNegadoCE("C1"))
        Assert.False(dal.verSeAcessoNegadoCE("XX"))
    End Sub

    <Fact>
    Public Sub ChangeAndResetPassword()
        Dim dal = dalUtilizadores.GetInstance()
        dal.Inserir(Cliente("C1", "Cliente Um"))
        dal.Inserir(Cliente("C2", "Cliente Dois"))
        ' Alterar_Password returns 0 when the current password does not match and 1 when it
        ' changes it, while Reset_Password needs no current password. Afterwards only the new
        ' passwords log in.
        Assert.Equal(0, dal.Alterar_Password("C1", "errada", "nova"))
        Assert.Equal(1, dal.Alterar_Password("C1", "segredo", "nova"))
        Assert.Equal(1, dal.Reset_Password("C2", "outra"))
        Assert.NotNull(dal.Login("C1", "nova", "Web", "1.0"))
        Assert.NotNull(dal.Login("C2", "outra", "Web", "1.0"))
        Assert.Null(dal.Login("C2", "segredo", "Web", "1.0"))
    End Sub

    <Fact>
    Public Sub ManageCustomers()
        Sql("INSERT INTO PermissoesSistema (Permissao, Descricao) VALUES (1, 'Faturas'), (4, 'Recolhas')")
        Dim dal = dalUtilizadores.GetInstance()
        Dim c = Cliente("C1", "Cliente Um")
        c.Servicos = New List(Of clsClienteServico) From {New clsClienteServico With {.Servico = "24H"}, New clsClienteServico With {.Servico = "INT"}}
        c.DiasRecolha = New List(Of UtilizadorDiaRecolha) From {New UtilizadorDiaRecolha With {.Dia = 2}, New UtilizadorDiaRecolha With {.Dia = 5}}
        ' The contact's function and name hold &, < and > and must come back unchanged.
        c.Contactos = New List(Of UtilizadorContacto) From {New UtilizadorContacto With {.Funcao = "Compras & Vendas", .Nome = "Rui <rui@c1.pt>"}}
        dal.Inserir(c)
        dal.Inserir(Cliente("C2", "Cliente Dois"))
        Dim contacto = dal.FichaCompleta("C1").Contactos.Single()
        Assert.Equal({"Compras & Vendas", "Rui <rui@c1.pt>"}, {contacto.Funcao, contacto.Nome})

        c.Nome = "Cliente Um Lda"
        ' Alterar replaces the contacts rather than adding to them, so only Ana's contact remains,
        ' now active.
        c.Contactos = New List(Of UtilizadorContacto) From {New UtilizadorContacto With {.Funcao = "Compras", .Nome = "Ana <ana@c1.pt>", .Ativo = True}}
        c.EmailQuantumView = New List(Of clsEmailQuantumView) From {New clsEmailQuantumView With {.Email = "a@b.pt", .Entregue = True}}
        c.Opcoes = New List(Of UtilizadorOpcao) From {New UtilizadorOpcao With {.Opcao = "Margem", .Valor = 12.5D}}
        c.Permissoes = New List(Of PermissaoSistema) From {New PermissaoSistema With {.Permissao = 4}}
        dal.Alterar(c, "op1")

        Dim f = dal.Ficha("C1")
        Assert.Equal("Cliente Um Lda", f.Nome)
        Assert.Equal(2.5D, f.Desconto_Taxa_Combustivel)
        Assert.Equal({2, 5}, f.DiasRecolha.Select(Function(d) d.Dia))
        Dim fc = dal.FichaCompleta("C1")
        Assert.Equal({"24H", "INT"}, fc.Servicos.Select(Function(s) s.Servico))
        Assert.True(fc.Contactos.Single().Ativo)
        Assert.Equal("Ana <ana@c1.pt>", fc.Contactos.Single().Nome)
        Assert.True(fc.EmailQuantumView.Single().Entregue)
        Assert.Equal(12.5D, fc.Opcoes.Single().Valor)
        ' Only permission code 4 is saved; its description, Recolhas, comes from
        ' PermissoesSistema.
        Assert.Equal("Recolhas", fc.Permissoes.Single().Descricao)
        Assert.Equal("Cliente Dois", dal.FichaCompleta("C2").Nome)

        dal.Eliminar("C2")
        Assert.Null(dal.Ficha("C2"))
        ' A customer with no code is refused.
        Assert.ThrowsAny(Of Exception)(Sub() dal.Inserir(Cliente(Nothing, "Sem código")))
    End Sub

    <Fact>
    Public Sub CustomerCardNotesPickupLimitAndAddressBook()
        Dim dal = dalUtilizadores.GetInstance()
        dal.Inserir(Cliente("C1", "Cliente Um"))
        dal.Inserir(Cliente("C2", "Cliente Dois"))
        ' Both customers are flagged to update their data, and C1 gets two addresses, A (Armazém)
        ' and B (Loja).
        Sql("UPDATE Utilizadores SET AtualizarDados = 1",
            "INSERT INTO Enderecos (ID_Endereco, Cliente, Codigo, Nome) VALUES (UUID(), 'C1', 'A', 'Armazém'), (UUID(), 'C1', 'B', 'Loja')")

        ' ValidarFicha stores C1's own details and clears AtualizarDados, as the login further
        ' down shows.
        dal.ValidarFicha(New clsUtilizadores With {.Username = "C1", .Nome = "Um", .Contacto = "Rui", .Telefone = "210000000", .Morada = "Rua A",
            .Pais = "PT", .Codigo_Postal = "1000-001", .Localidade = "Lisboa", .Email = "um@c.pt", .NotificacaoSMS = True})
        dal.GravarNotas("C2", "Paga a 30 dias", "op1")
        ' The full value, 2000-01-01 16:30, is expected back unchanged from FichaCompleta.
        dal.AlterarUtilizadorHoraLimiteRecolha("C2", New Date(2000, 1, 1, 16, 30, 0), "op1")
        ' Copies C1's address book to C2, so C2 also ends up with Armazém and Loja.
        dal.CopiarAgenda("C1", "C2")

        Dim um = dal.Login("C1", "segredo", "Web", "1.0")
        Assert.Equal("Lisboa", um.Localidade)
        Assert.True(um.NotificacaoSMS)
        Assert.False(um.AtualizarDados)
        Dim dois = dal.FichaCompleta("C2")
        Assert.Equal("Paga a 30 dias", dois.Notas)
        Assert.Equal(New Date(2000, 1, 1, 16, 30, 0), dois.HoraLimiteRecolha.Value)
        Assert.Equal({"Armazém", "Loja"}, Valores("SELECT Nome FROM Enderecos WHERE Cliente = 'C2' ORDER BY Nome"))
    End Sub

    <Fact>
    Public Sub ListAndSearchCustomers()
        Sql("INSERT INTO PermissoesSistema (Permissao, Descricao) VALUES (1, 'Faturas'), (4, 'Recolhas')")
        Dim dal As New dalUtilizadores()
        dal.Inserir(Cliente("C1", "Alfa"))
        Dim b = Cliente("C2", "Beta")
        b.Filial = "POR"
        b.FaturacaoConsolidada = True
        dal.Inserir(b)

        Assert.Equal({"Alfa", "Beta"}, dal.Lista().Select(Function(u) u.Nome))
        ' ListaSimplesCargo filters by role and filial, and passing Nothing as the filial returns
        ' both customers.
        Assert.Equal({"C2"}, dal.ListaSimplesCargo("Cliente", "POR").Select(Function(s) s.Codigo))
        Assert.Equal(2, dal.ListaSimplesCargo("Cliente", Nothing).Count)
        Assert.Equal("Beta", dal.Pesquisa_Nome("C2").Nome)
        Assert.Null(dal.Pesquisa_Nome("XX"))
        ' FC1 is C1's billing account, as built by Cliente.
        Assert.Equal("Alfa", dal.Pesquisa_Nome_Conta_Faturacao("FC1").Nome)
        Assert.Equal({"C1"}, dal.ListaClientesFilia("LIS"))
        ' The name search matches anywhere inside the name: "et" finds Beta but not Alfa.
        Assert.Equal({"C2"}, dal.PesquisaClientesNome("et").Select(Function(s) s.Codigo))
        Assert.Equal({"Alfa", "Beta"}, dal.listaClientesSimples().Select(Function(s) s.Nome))
        Assert.Equal({"C2"}, dal.getFaturacaoConsolidadeUsers())
        Assert.Equal({1, 4}, dal.getPermissoesSistema().Select(Function(p) p.Permissao))
    End Sub

    <Fact>
    Public Sub TermsAlertsAndSurvey()
        ' There is one terms version, T1, and two alerts, A1 and A2, with A2 dated later.
        Sql("INSERT INTO TermosEAlertas (Versao, Tipo, Texto, Data) VALUES ('T1', 'T', 'Termos', '2026-01-01'), ('A1', 'A', 'Feriado', '2026-02-01'), ('A2', 'A', 'Greve', '2026-03-01')")
        Dim dal = dalUtilizadores.GetInstance()
        dal.Inserir(Cliente("C1", "Cliente Um"))

        Assert.Equal("T1", dal.getTermosAtivos("C1").Versao)
        ' Of the two alerts, the later-dated A2 (Greve) is the one returned.
        Assert.Equal("Greve", dal.getAlertaAtivo("C1").Mensagem)
        Assert.Equal({"T1", "A1", "A2"}, dal.getTermosEAlertaAtivos("C1").Select(Function(t) t.Versao))
        dal.AceitarTermos("C1")
        Assert.Null(dal.getTermosAtivos("C1"))
        ' Accepting A1 alone leaves A2 pending. AceitarAlerta then accepts the current alert,
        ' after which no alert is active.
        dal.AceitarTermoEAlerta("C1", "A1")
        Assert.Equal({"A2"}, dal.getTermosEAlertaAtivos("C1").Select(Function(t) t.Versao))
        dal.AceitarAlerta("C1")
        Assert.Null(dal.getAlertaAtivo("C1"))
        ' After the three acceptances, the customer's card counts three entries.
        Assert.Equal(3, dal.FichaCompleta("C1").TermosEAlertas.Count)

        dal.RegistoResposta("C1", "Sim")
        dal.RegistoResposta("C1", "Não")
        ' Both answers are kept, and C2, who gave none, gets an empty list.
        Assert.Equal(2, dal.GetSeClienteResposta("C1").Count)
        Assert.Empty(dal.GetSeClienteResposta("C2"))
    End Sub

    <Fact>
    Public Sub WaybillAndPickupHistory()
        Sql("INSERT INTO Cartas_Porte (Carta_Porte, Serie, Cliente, Servico, NomeDestinatario, Estado, Total, Data) VALUES " &
            "(1, 'A', 'C1', '24H', 'Rui', 'Entregue', 10.5, '2026-03-02'), (2, 'A', 'C1', '24H', 'Ana', 'Em curso', 7, '2026-03-05'), " &
            "(3, 'A', 'C1', '24H', 'Rui', 'Entregue', 4, '2026-04-01'), (4, 'A', 'C2', '24H', 'Eva', 'Entregue', 4, '2026-03-03')",
            "INSERT INTO Recolhas (ID, Recolha, Cliente, Data, Estado) VALUES (UUID(), 'R1', 'C1', '2026-03-02', 'Feita'), (UUID(), 'R2', 'C1', '2026-05-01', 'Marcada')")
        Dim dal = dalUtilizadores.GetInstance()
        ' March 2026 holds C1's waybills 1 and 2; number 3 is in April and number 4 belongs to C2.
        Dim cartas = dal.getHistoricoCartasPorte2("C1", New Date(2026, 3, 1), New Date(2026, 3, 31))
        Assert.Equal({1, 2}, cartas.Select(Function(c) c.Carta_Porte))
        Assert.Equal(10.5D, cartas(0).Total)
        Assert.Equal(2, dal.getHistoricoCartasPorte("C1", New Date(2026, 3, 1), New Date(2026, 3, 31)).Rows.Count)
        ' Only pick-up R1 falls in March; R2 is in May.
        Dim recolhas = dal.getHistoricoRecolhas("C1", New Date(2026, 3, 1), New Date(2026, 3, 31))
        Assert.Equal("R1", CStr(recolhas.Rows.Cast(Of DataRow).Single()("Recolha")))
    End Sub

    <Fact>
    Public Sub PriceTablesQuoteAndExtendedArea()
        ' C1 has its own 24H rows at 1 and 5 kg and an ECO row at 5 kg. The general rows, with no
        ' client, price 24H at 9 and ECO at 6 at 10 kg. SAB costs 3 for 24H and 2 for C1.
        Sql("DELETE FROM Servicos", "DELETE FROM Servicos_Zonas", "DELETE FROM Servicos_Zonas_Paises", "DELETE FROM Servico_Pacotes", "DELETE FROM Zonas_Paises",
            "DELETE FROM Zonas_Precos", "DELETE FROM Zona_Preco_KG", "DELETE FROM Servicos_CustosAdicionais", "DELETE FROM Clientes_CustosAdicionais",
            "DELETE FROM Servicos_TiposVolumesExtras", "DELETE FROM Clientes_TiposVolumesExtras",
            "INSERT INTO Servicos (Servico, Nome) VALUES ('24H', 'Expresso'), ('ECO', 'Económico')",
            "INSERT INTO Servicos_Zonas (Servico, Tipo, Zona) VALUES ('24H', 'N', 'Z1'), ('ECO', 'N', 'Z1')",
            "INSERT INTO Zonas_Paises (Servico, Pais, Zona) VALUES ('24H', 'PT', 'Z1'), ('ECO', 'PT', 'Z1')",
            "INSERT INTO Servico_Pacotes (Servico, Pacotes) VALUES ('24H', 'PK'), ('ECO', 'PK')",
            "INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco_E) VALUES ('24H', 'Z1', 'C1', 'PK', 1, 5), ('24H', 'Z1', 'C1', 'PK', 5, 8), " &
            "('ECO', 'Z1', 'C1', 'PK', 5, 4), ('24H', 'Z1', NULL, NULL, 10, 9), ('ECO', 'Z1', NULL, NULL, 10, 6)",
            "INSERT INTO Servicos_CustosAdicionais (Servico, CustoAdicional, Valor) VALUES ('24H', 'SAB', 3)",
            "INSERT INTO Clientes_CustosAdicionais (Cliente, Servico, CustoAdicional, Valor) VALUES ('C1', '24H', 'SAB', 2)",
            "INSERT INTO Utilizadores_AreasExtendidas (Pais, Codigo_Postal, Localidade, Extra) VALUES ('PT', '9000-001', NULL, 'Madeira'), ('PT', '9000-001', 'Funchal', 'Funchal')")
        Dim dal = dalUtilizadores.GetInstance()

        ' C1's own table comes back, with weights 1 and 5 and SAB at C1's 2 rather than the
        ' service's 3.
        Dim tabelas = dal.getTabelas("C1")
        Assert.Equal({"24H", "ECO"}, tabelas.Select(Function(t) t.Servico))
        Assert.Equal({1D, 5D}, tabelas(0).Tipos.Single().Zonas.Single().Pacotes.Single().Pesos.Select(Function(p) p.Peso))
        Assert.Equal(2D, tabelas(0).CustosAdicionais.Single().Valor)
        ' Deletes C1's ECO table, leaving only 24H.
        dal.EliminarTabelas("C1", "ECO", "op1")
        Assert.Equal({"24H"}, dal.getTabelas("C1").Select(Function(t) t.Servico))

        ' C2 has no rows of its own, so 3 kg is quoted from the general prices: ECO at 6 first,
        ' then 24H at 9. 24H's extra is the service's SAB of 3.
        Dim cotacao = dal.PedirCotacao(New PedidoCotacao With {.Cliente = "C2", .PaisDestino = "PT", .Peso = 3})
        Assert.Equal({"ECO", "24H"}, cotacao.Select(Function(c) c.Servico))
        Assert.Equal(3D, cotacao(1).Extras.Single().Valor)

        ' For PT 9000-001 in Funchal, both the Funchal row and the row with no locality (Madeira)
        ' match. An unlisted code gives an empty list.
        Assert.Equal({"Funchal", "Madeira"}, dal.getCarregarAvisoExtendAreaUtilizador("9000-001", "PT", "Funchal"))
        Assert.Empty(dal.getCarregarAvisoExtendAreaUtilizador("1000-001", "PT", Nothing))
    End Sub

    <Fact>
    Public Sub QuoteAServicePricedPerPackage()
        Sql("DELETE FROM Servicos", "DELETE FROM Zonas_Paises", "DELETE FROM Zonas_Precos", "DELETE FROM Zona_Preco_KG",
            "INSERT INTO Servicos (Servico, Nome) VALUES ('VS1', 'Expresso')",
            "INSERT INTO Zonas_Paises (Servico, Pais, Zona) VALUES ('VS1', 'PT', 'Z1')",
            "INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco_E) VALUES ('VS1', 'Z1', NULL, 'ENV', 5, 7.25), ('VS1', 'Z1', NULL, 'PK', 5, 9), ('VS1', 'Z1', 'C1', 'PK', 5, 6)")
        Dim dal = dalUtilizadores.GetInstance()
        ' Each service gives one quote. C2 gets the general ENV price of 7.25 rather than PK's 9,
        ' and C1 gets its own PK price of 6.
        Assert.Equal(7.25D, dal.PedirCotacao(New PedidoCotacao With {.Cliente = "C2", .PaisDestino = "PT", .Peso = 3}).Single().Valor)
        Assert.Equal(6D, dal.PedirCotacao(New PedidoCotacao With {.Cliente = "C1", .PaisDestino = "PT", .Peso = 3}).Single().Valor)
    End Sub

    <Fact>
    Public Sub SignUpRequestsBecomeCustomers()
        Dim dal = dalRegisto_Clientes.GetInstance()
        ' This request is saved without an ID and is read back with one, since lista(0).ID is used
        ' later.
        dal.Inserir(New clsRegisto_Clientes With {.Nome = "Loja Azul", .Pais = "PT", .email = "azul@x.pt", .Data = New Date(2026, 1, 10)})
        dal.Inserir(New clsRegisto_Clientes With {.ID = Guid.NewGuid().ToString(), .Nome = "Loja Verde", .Data = New Date(2026, 1, 11)})
        Assert.True(dal.Existe_Registos())
        Dim lista = dal.Lista()
        Assert.Equal({"Loja Azul", "Loja Verde"}, lista.Select(Function(r) r.Nome))

        Dim verde = lista(1)
        verde.Localidade = "Porto"
        ' Alterar saves the changed locality, and Ficha by ID returns Porto.
        dal.Alterar(verde)
        Assert.Equal("Porto", dal.Ficha(verde.ID).Localidade)
        dal.Eliminar(verde.ID)
        Assert.Null(dal.Ficha(verde.ID))

        ' RegistarPedidoCliente turns the request into customer C9 at LIS and returns a password,
        ' and login works with its SHA hash from Seguranca.Hash. The request is used up, so no
        ' sign-up requests are left.
        Dim password = dalUtilizadores.GetInstance().RegistarPedidoCliente(lista(0).ID, "C9", "LIS")
        Assert.Equal("Loja Azul", dalUtilizadores.GetInstance().Login("C9", Seguranca.Hash(password, "SHA"), "Web", "1.0").Nome)
        Assert.False(dal.Existe_Registos())
        ' An unknown request is refused.
        Assert.ThrowsAny(Of Exception)(Function() dalUtilizadores.GetInstance().RegistarPedidoCliente(Guid.NewGuid().ToString(), "C8", "LIS"))
    End Sub
End Class
