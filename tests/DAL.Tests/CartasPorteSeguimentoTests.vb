''' <summary>
''' Exercises follow-up lists, cash-on-delivery and DAC remittances, insurance, numbering, external
''' carriers, waybill requests and export requests. Every test starts from tables the constructor
''' has just reset, builds waybills through the Carta helper and often sets marks directly in SQL
''' before calling the DAL. Remittances follow one order: open items are listed per customer,
''' edited, marked Selecionada and registered in a send that returns a Guid. That Guid lists the
''' send's waybills, which then show up as awaiting signature. Export requests move between pending,
''' error, sent and split states, read back through their history.
''' </summary>
Public Class CartasPorteSeguimentoTests

    Public Sub New()
        ' Runs before each test and empties the waybill, mark, address, incident and request
        ' tables. Paises is not emptied, so its seed uses INSERT IGNORE. Service 24H belongs to
        ' UPS, which the carrier filters below rely on.
        Sql("DELETE FROM Cartas_Porte", "DELETE FROM Cartas_Porte_Pacotes", "DELETE FROM Cartas_Porte_Estados", "DELETE FROM Cartas_Porte_CODs",
            "DELETE FROM Cartas_Porte_DACs", "DELETE FROM Moradas", "DELETE FROM Utilizadores", "DELETE FROM Servicos", "DELETE FROM Series",
            "DELETE FROM Incidencias", "DELETE FROM PedidosCartaPorte", "DELETE FROM PedidosExportacao", "DELETE FROM PedidosExportacao_Cartas_Porte",
            "INSERT IGNORE INTO Paises (Pais, Nome) VALUES ('PT', 'Portugal')",
            "INSERT INTO Series (Serie, Por_Defeito) VALUES ('CPA', 1), ('CPB', 0)",
            "INSERT INTO Incidencias (Tipo, Estado) VALUES ('P', 'Morada Errada')",
            "INSERT INTO Utilizadores (Username, Nome, Filial, Pais, Localidade) VALUES ('ana', 'Ana Lda', 'LIS', 'PT', 'Lisboa'), ('rui', 'Rui SA', 'POR', 'PT', 'Porto')",
            "INSERT INTO Servicos (Servico, Nome, Empresa, Empresa_Servico, Conversao, Taxa_Combustivel) VALUES ('24H', 'Expresso 24h', 'UPS', '11', 0.0002, 5)")
    End Sub

    ''' <summary>
    ''' Inserts a waybill for the given customer and recipient, in Lisboa PT, with one 2 kg 10x10x10
    ''' box described as Caixa. The seguro flag decides whether it appears in the insurance list.
    ''' </summary>
    Private Shared Function Carta(cliente As String, destinatario As String, Optional seguro As Boolean = False) As clsCartas_Porte
        Dim c As New clsCartas_Porte With {.Cliente = cliente, .Utilizador = cliente, .Servico = "24H", .NomeRemetente = cliente, .NomeDestinatario = destinatario,
            .CidadeDestinatario = "Lisboa", .PaisDestinatario = "PT", .Tipo = "E", .Tipo_Pacote = "PK", .Tipo_Destinatario = "P", .Seguro = seguro}
        c.Pacotes.Add(New clsCP_Pacotes With {.Id_Pacote = 1, .Tipo_Pacote = "PK", .Descricao = "Caixa", .Peso = 2, .Comprimento = 10, .Largura = 10, .Altura = 10})
        dalCartas_Porte.GetInstance().Inserir(c)
        Return c
    End Function

    <Fact>
    Public Sub FollowUpLists()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana"), b = Carta("ana", "Pedro"), c = Carta("rui", "Rita")
        ' Sets a's follow-up note by Guid ID. With both flags true, Erro_Faturacao reads back true
        ' below.
        dal.AlterarSeguimentoObservacoes(a.ID, "Ligar ao destinatário", True, True, "op1")
        ' Gives b a Reclamada state and a Morada Errada state, and puts c in Espera Levantamento.
        Sql($"INSERT INTO Cartas_Porte_Estados (Carta_Porte, Serie, Estado, data) VALUES ({b.Carta_Porte}, 'CPA', 'Reclamada', NOW()), ({b.Carta_Porte}, 'CPA', 'Morada Errada', NOW())",
            $"UPDATE Cartas_Porte SET Estado = 'Espera Levantamento' WHERE Carta_Porte = {c.Carta_Porte}")

        Dim clientes = dal.Ver_CP_Seguimentos(Nothing, False, Nothing, Nothing, "UPS")
        Dim ana = clientes.Single(Function(x) x.Username = "ana")
        Assert.Equal(2, clientes.Count)
        ' ana is flagged because b holds Morada Errada, the state seeded into Incidencias.
        Assert.True(ana.Incidencia)
        Dim lida = ana.Cartas_Porte.Single(Function(x) x.ID = a.ID)
        Assert.Equal("Ligar ao destinatário", lida.Seguimento_Observacoes)
        Assert.True(lida.Erro_Faturacao)
        Assert.Null(lida.TrackingURL)
        Assert.Equal("Caixa", lida.Pacotes.Single().Descricao)
        ' Only b has a Reclamada state between today and tomorrow.
        Assert.Equal(b.ID, dal.Ver_CP_SeguimentosReclamadas("24H", True, Date.Today, Date.Today.AddDays(1), Nothing).Single().Cartas_Porte.Single().ID)
        ' The per-customer follow-up groups waybills by service name, and ana has two under
        ' Expresso 24h.
        Assert.Equal(2, dal.Ver_CP_Seguimentos_Cliente("ana", False, Nothing, Nothing).Single(Function(s) s.Servico = "Expresso 24h").Cartas_Porte.Count)
        ' All three waybills are open.
        Assert.Equal(3, dal.ListaAbertas().Sum(Function(x) x.Cartas_Porte.Count))
        ' Only c awaits pickup; it belongs to rui, whose city is Porto.
        Assert.Equal("Porto", dal.Ver_CP_Espera_Levantamento("UPS", Nothing).Single().Cidade)
        ' The waybill's ID must be a Guid.
        Assert.Throws(Of FormatException)(Sub() dal.AlterarSeguimentoObservacoes("CPA1", "x", False, False, "op1"))
    End Sub

    <Fact>
    Public Sub CodRemittance()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana"), b = Carta("ana", "Pedro")
        ' Two COD marks of 10 and 20, not yet part of any send.
        Sql($"INSERT INTO Cartas_Porte_CODs (Carta_Porte, Serie, Valor) VALUES ({a.Carta_Porte}, 'CPA', 10), ({b.Carta_Porte}, 'CPA', 20)")
        Dim abertas = dal.Ver_Cartas_Portes_CODs_Abertas(Nothing)
        Dim cods = abertas.Single().Cartas_Porte
        Assert.Equal(2, cods.Count)
        cods(0).Meio_Pagamento_Saida = "Cheque"
        cods(0).Valor = 12.5D
        ' The edit is saved before the send, so the send records 12.5 and Cheque.
        dal.Alterar_Carta_Porte_CODs(cods(0))
        cods(0).Selecionada = True
        ' Only the selected item enters the send, and the returned Guid lists that send's
        ' waybills.
        Dim envio = dal.Registar_Envio_Cartas_Portes_CODs(abertas)
        Assert.Equal(12.5D, CDec(dal.Ver_Cartas_Portes_CODs_Cartas(envio).Rows.Cast(Of DataRow).Single()("Valor")))
        Assert.Equal("Cheque", dal.Ver_Cartas_Portes_CODs_Falta_Assinatura("UPS").Single().Cartas_Porte.Single().Meio_Pagamento_Saida)

        ' b was not selected, so it is still open.
        Dim resto = dal.Ver_Cartas_Portes_CODs_Abertas("UPS")
        resto.Single().Cartas_Porte.Single().Selecionada = True
        Dim email = dal.RegistarEmailCartasPortesCODs(resto)
        Assert.NotEqual(Guid.Empty, email)
        ' The email send holds only b.
        Assert.Equal(b.Carta_Porte, CInt(dal.Ver_Cartas_Portes_CODs_Cartas(email).Rows(0)("Carta_Porte")))
        Assert.Equal(0, dal.Ver_Cartas_Portes_CODs_Abertas_Exportar(Nothing).Rows.Count)
        ' Nothing is left open, and both sends await signature.
        Assert.Equal(2, dal.Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar(Nothing).Rows.Count)
    End Sub

    <Fact>
    Public Sub DacRemittance()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana"), b = Carta("rui", "Pedro")
        Sql($"INSERT INTO Cartas_Porte_DACs (Carta_Porte, Serie) VALUES ({a.Carta_Porte}, 'CPA'), ({b.Carta_Porte}, 'CPA')")
        ' Both DAC marks count as awaiting guides.
        Assert.Equal(2, dal.Numero_CP_Espera_Guias())
        Dim abertas = dal.Ver_Cartas_Portes_DACs_Abertas(Nothing)
        Assert.Equal(2, abertas.Count)
        Dim dac = abertas.Single(Function(x) x.Username = "ana").Cartas_Porte.Single()
        dac.Data_Entrada = Date.Today
        dac.Caso = "Guia"
        ' Once the entry date and Caso are saved, only one mark awaits guides.
        dal.Alterar_Carta_Porte_DACs(dac)
        Assert.Equal(1, dal.Numero_CP_Espera_Guias())
        dac.Selecionada = True
        Dim envio = dal.Registar_Envio_Cartas_Portes_DACs(abertas)
        Assert.Equal("Guia", CStr(dal.Ver_Cartas_Portes_DACs_Cartas(envio).Rows(0)("Caso")))
        Assert.Equal(a.Carta_Porte, dal.Ver_Cartas_Portes_DACs_Falta_Assinatura("UPS").Single().Cartas_Porte.Single().Carta_Porte)
        ' rui's mark stays open under UPS.
        Assert.Equal(1, dal.Ver_Cartas_Portes_DACs_Abertas_Exportar("UPS").Rows.Count)
    End Sub

    <Fact>
    Public Sub RemittanceOfACustomerWithNoAccount()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana"), b = Carta("ana", "Pedro")
        ' a is moved to zeca, who has no Utilizadores row. The open and awaiting-signature lists
        ' must still show two customer groups.
        Sql($"UPDATE Cartas_Porte SET Cliente = 'zeca' WHERE Carta_Porte = {a.Carta_Porte}",
            $"INSERT INTO Cartas_Porte_CODs (Carta_Porte, Serie) VALUES ({a.Carta_Porte}, 'CPA'), ({b.Carta_Porte}, 'CPA')",
            $"INSERT INTO Cartas_Porte_DACs (Carta_Porte, Serie) VALUES ({a.Carta_Porte}, 'CPA'), ({b.Carta_Porte}, 'CPA')")
        Assert.Equal(2, dal.Ver_Cartas_Portes_CODs_Abertas(Nothing).Count)
        Assert.Equal(2, dal.Ver_Cartas_Portes_DACs_Abertas(Nothing).Count)
        ' Giving every mark a send ID moves all of them to awaiting signature.
        Sql("UPDATE Cartas_Porte_CODs SET ID_Envio = UUID()", "UPDATE Cartas_Porte_DACs SET ID_Envio = UUID()")
        Assert.Equal(2, dal.Ver_Cartas_Portes_CODs_Falta_Assinatura(Nothing).Count)
        Assert.Equal(2, dal.Ver_Cartas_Portes_DACs_Falta_Assinatura(Nothing).Count)
    End Sub

    <Fact>
    Public Sub Insurance()
        Dim dal = dalCartas_Porte.GetInstance()
        Carta("ana", "Joana", True)
        Carta("rui", "Pedro", True)
        Carta("rui", "Rita")
        ' Two insured waybills are listed; the uninsured one for Rita is not.
        Dim seguros = dal.Ver_Cartas_Porte_Seguro()
        Assert.Equal(2, seguros.Count)
        Assert.Equal("Expresso 24h", seguros(0).NomeServico)
        seguros(0).Selecionada = True
        seguros(0).Interno = True
        ' Registering the selected, internal entry removes it, leaving only Pedro's.
        dal.Registar_Seguro(seguros)
        Assert.Equal("Pedro", dal.Ver_Cartas_Porte_Seguro().Single().NomeDestinatario)
    End Sub

    <Fact>
    Public Sub NumberingAndValidation()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana")
        Dim n1 As New clsCartas_Porte, n2 As New clsCartas_Porte With {.Serie = "CPB"}, n3 As New clsCartas_Porte
        ' Each call reserves a number without inserting a waybill. A waybill without a series
        ' takes the default CPA, so n1 gets a+1 and n3 gets a+2, while CPB starts at 1. NextCod
        ' then reports a+3.
        dal.getNextNumber(n1)
        dal.getNextNumber(n2)
        dal.getNextNumber(n3)
        Assert.Equal("CPA", n1.Serie)
        Assert.Equal(a.Carta_Porte + 1, n1.Carta_Porte)
        Assert.Equal($"CPA{a.Carta_Porte + 2:00000}", n3.CartaPorte)
        Assert.Equal("CPB00001", n2.CartaPorte)
        Assert.Equal("CPA", dal.Serie_Defeito())
        Assert.Equal(a.Carta_Porte + 3, dal.NextCod("CPA"))

        Sql($"UPDATE Cartas_Porte SET Filial = 'LIS', Num_Carta_Porte_Ext = '777' WHERE Carta_Porte = {a.Carta_Porte}")
        Dim ext As New clsCartas_Porte With {.Num_Carta_Porte_Ext = "777"}
        ' getFilial looks the branch up by external number. For the unknown 778 it leaves Filial
        ' Nothing.
        dal.getFilial(ext)
        Assert.Equal("LIS", ext.Filial)
        Dim desconhecida As New clsCartas_Porte With {.Num_Carta_Porte_Ext = "778"}
        dal.getFilial(desconhecida)
        Assert.Null(desconhecida.Filial)

        dal.Validar(New clsCartas_Porte With {.Cliente = "rui", .PaisDestinatario = "PT", .ReferenciaCliente = "R1"})
        ' Validation passes for the known customer rui and must throw for zeca, who has no
        ' account.
        Assert.ThrowsAny(Of Exception)(Sub() dal.Validar(New clsCartas_Porte With {.Cliente = "zeca", .PaisDestinatario = "PT"}))
    End Sub

    <Fact>
    Public Sub ReservedNumberIsNotReused()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim reservada As New clsCartas_Porte
        ' A reserved number is skipped. NextCod and ProximoNumero agree on the following one, and
        ' the next insert takes it.
        dal.getNextNumber(reservada)
        Dim proximo = dal.NextCod("CPA")
        Assert.Equal($"CPA{proximo:00000}", dal.ProximoNumero())
        Dim c = Carta("ana", "Joana")
        Assert.NotEqual(reservada.Carta_Porte, c.Carta_Porte)
        Assert.Equal(proximo, c.Carta_Porte)
    End Sub

    <Fact>
    Public Sub ExternalCarriers()
        Dim dal = dalCartas_Porte.GetInstance()
        Dim a = Carta("ana", "Joana"), b = Carta("rui", "Pedro")
        ' One call sets a's carrier, service, external number and pickup by Guid. The other sets
        ' b's by series and number.
        dal.AlterarCartaPorteEmpresa(New CartaPorteEmpresa With {.CartaPorte = Guid.Parse(a.ID), .Empresa = "UPS", .Servico = "11", .NumeroExterno = "1Z9", .Recolha = True}, "op1")
        dal.Alterar_Carta_Porte_Empresa_Ext("CPA", b.Carta_Porte, "DHL", "D42", "EXP")
        Dim la = dal.Ficha(a.Carta_Porte, "CPA"), lb = dal.Ficha(b.Carta_Porte, "CPA")
        Assert.Equal("1Z9", la.Num_Carta_Porte_Ext)
        Assert.Equal("11", la.Servico_Ext)
        Assert.Equal("DHL", lb.Empresa_Externa)
        Assert.Equal("D42", lb.Num_Carta_Porte_Ext)

        ' Correos stores the given code on package 1. Ontime stores the waybill number plus "-1".
        dal.Alterar_Correos("CPA", a.Carta_Porte.ToString(), "PQ123", 1)
        dal.Alterar_Ontime("CPA", b.Carta_Porte.ToString(), 1)
        Assert.Equal("PQ123", dal.Ficha(a.Carta_Porte, "CPA").Pacotes.Single().Carta_Porte_Ext)
        Assert.Equal($"{b.CartaPorte}-1", dal.Ficha(b.Carta_Porte, "CPA").Pacotes.Single().Carta_Porte_Ext)
    End Sub

    ''' <summary>
    ''' A request for two boxes of 3.5 kg in total, from Lisboa to Porto, with no waybill number
    ''' yet.
    ''' </summary>
    Private Shared Function Pedido(cliente As String, referencia As String) As PedidoCartaPorte
        Return New PedidoCartaPorte With {.Cliente = cliente, .CartaPorte = "", .Referencia = referencia, .Servico = "24H", .TipoPacote = "PK",
            .DescricaoVolumes = "Caixas", .NCaixas = 2, .PesoTotal = 3.5D, .Comprimento = 10, .Largura = 10, .Altura = 10,
            .MoradaRemetente = New clsMorada With {.Nome = cliente, .Cidade = "Lisboa", .Pais = "PT"},
            .MoradaDestinatario = New clsMorada With {.Nome = "Destino " & referencia, .Cidade = "Porto", .Pais = "PT"}}
    End Function

    <Fact>
    Public Sub WaybillRequests()
        Dim pedidos = PedidosCartaPorte.GetInstance()
        pedidos.Inserir(New List(Of PedidoCartaPorte) From {Pedido("ana", "R1"), Pedido("ana", "R2")})
        pedidos.Inserir(Pedido("rui", "R3"))
        ' Pending requests come back in insertion order with both addresses and the weight.
        Dim pendentes = pedidos.ListaPendentes()
        Assert.Equal(3, pendentes.Count)
        Assert.Equal("Destino R2", pendentes(1).MoradaDestinatario.Nome)
        Assert.Equal("Lisboa", pendentes(2).MoradaRemetente.Cidade)
        Assert.Equal(3.5D, pendentes(0).PesoTotal)

        ' The error text holds < and &, to check that it is stored as given.
        pendentes(0).ErroExportacao = "Peso < 1 kg & serviço sem preço"
        pedidos.RegistarErros(pendentes.Take(1).ToList())
        ' Recording an error moves R1 from the pending list to the error list.
        Assert.Equal(2, pedidos.ListaPendentes().Count)
        Dim erro = pedidos.ListaPendentesEmErro().Single()
        Assert.Equal("R1", erro.Referencia)
        Assert.Equal("Peso < 1 kg & serviço sem preço", erro.ErroExportacao)
    End Sub

    <Fact>
    Public Sub ExportRequests()
        Dim pe = PedidosExportacao.GetInstance()
        Dim a = Carta("ana", "Joana"), b = Carta("rui", "Pedro"), c = Carta("rui", "Rita")
        ' Both insert forms create pending requests, the first with a and b and the second with c.
        pe.Inserir(New PedidoExportacao With {.Modelo = "GOEXPRESS", .Nome = "Lote 1", .Operador = "op1", .CartasPorte = New List(Of clsCartas_Porte) From {a, b}})
        pe.InserirPedidos(New PedidoExportacao With {.Modelo = "CTT", .Nome = "Lote & 2", .CartasPorte = New List(Of clsCartas_Porte) From {c}})
        Dim porExportar = pe.getPedidosExportacaoPorExportar()
        Assert.Equal(2, porExportar.Count)
        Assert.Equal("Lote & 2", porExportar(1).Nome)
        Assert.Equal({a.Carta_Porte, b.Carta_Porte}, porExportar(0).CartasPorte.Select(Function(x) x.Carta_Porte))
        Assert.Equal("Rui SA", porExportar(1).CartasPorte.Single().NomeCliente)
        Assert.Equal("Caixa", porExportar(1).CartasPorte.Single().Pacotes.Single().Descricao)

        porExportar(0).ErrosExportacao = "Sem resposta"
        ' The error moves the first request to the error list, and RegistarEnvio removes the
        ' second from the pending list.
        pe.registarPedidosExportacaoErros(porExportar(0))
        pe.RegistarEnvio(porExportar(1).PedidoExportacao)
        Assert.Empty(pe.getPedidosExportacaoPorExportar())
        Dim emErro = pe.getPedidosExportacaoPorExportar(True).Single()
        Assert.Equal("Sem resposta", emErro.ErrosExportacao)

        ' Separar splits the two-waybill request, so today's history holds three requests of one
        ' waybill each.
        pe.Separar(emErro.PedidoExportacao)
        Dim hoje = pe.getPedidosExportacaoHistorico(Date.Now)
        Assert.Equal(3, hoje.Count)
        Assert.True(hoje.All(Function(x) x.CartasPorte.Count = 1))

        Dim d = Carta("ana", "Duarte")
        ' The automatic export for UPS creates a new pending request holding d.
        pe.ExportacaoAutomatica("UPS")
        Assert.Equal(d.Carta_Porte, pe.getPedidosExportacaoPorExportar().Last().CartasPorte.Single().Carta_Porte)
    End Sub
End Class
