Imports System.Data.SqlClient
Imports DAL.Logistica
Imports Classes.Logistica

Public Class LogisticaTests

    Public Sub New()
        ' Empties every table these tests write to, so each test sees only its own rows.
        Sql("DELETE FROM Caixas", "DELETE FROM Posicoes_Logisticas", "DELETE FROM PackingLists", "DELETE FROM Entradas_Caixas", "DELETE FROM Logistica_Modelos",
            "DELETE FROM Pedidos_Expedicao", "DELETE FROM Pedidos_Expedicao_Localizadores", "DELETE FROM Pedidos_Expedicao_Estados",
            "DELETE FROM Moradas", "DELETE FROM Cartas_Porte", "DELETE FROM Utilizadores")
    End Sub

    ''' <summary>
    ''' Each box gets client `CLI1`, 3 items and packing list `PLX`. A position object is attached
    ''' only when a code is given, so the default leaves the box without one.
    ''' </summary>
    Private Shared Function Caixa(Localizador As String, Optional PedidoCliente As String = "P1", Optional Posicao As String = Nothing) As clsCaixa
        Return New clsCaixa With {.Cliente = "CLI1", .Localizador = Localizador, .PedidoCliente = PedidoCliente, .Itens = 3, .PackingList = "PLX",
            .Posicao_Logistica = If(Posicao Is Nothing, Nothing, New clsPosicao_Logistica With {.Posicao_Logistica = Posicao})}
    End Function

    ''' <summary>
    ''' Each localizer becomes one line asking for one box of order `P1`. With no localizers the
    ''' list is empty, while `""` gives a single line with an empty localizer.
    ''' </summary>
    Private Shared Function Pedido(Referencia As String, ParamArray Localizadores() As String) As clsPedido_Expedicao
        Return New clsPedido_Expedicao With {.Cliente = New clsUtilizadores With {.Username = "CLI1"}, .Referencia = Referencia, .Operador = "ana",
            .ValorCobranca = 12.5D, .Observacoes = "Frágil", .Morada = New clsMorada With {.Nome = "Loja " & Referencia, .Cidade = "Lisboa"},
            .LocalizadorNCaixas = Localizadores.Select(Function(l) New clsLocalizadorNCaixas With {.Localizador = l, .NCaixas = 1, .PedidoCliente = "P1"}).ToList()}
    End Function

    <Fact>
    Public Sub ManageBoxes()
        ' The client user must exist for `ClienteNome` to be filled from it.
        Sql("INSERT INTO Utilizadores (Username, Nome) VALUES ('CLI1', 'Cliente Um')")
        Dim dal = dalCaixas.GetInstance()
        Dim lista As New List(Of clsCaixa) From {Caixa("L1"), Caixa("L1")}
        ' Both the list and the single-box inserts are expected to give each passed box a barcode
        ' starting with `CX`.
        dal.Inserir(lista)
        Dim outra = Caixa("L2")
        dal.Inserir(outra)
        Assert.All(lista.Append(outra), Sub(c) Assert.StartsWith("CX", c.BarCode))

        Dim caixas = dal.Lista("CLI1", "L1")
        ' `Numero` is expected to count boxes within a localizer, so the two `L1` boxes get 1 and
        ' 2.
        Assert.Equal({1, 2}, caixas.Select(Function(c) c.Numero))
        Assert.Equal("Cliente Um", caixas(0).ClienteNome)
        Dim c2 = dal.Ficha(caixas(1).Caixa)
        c2.Observacoes = "Molhada"
        c2.Palete = "PAL9"
        ' Only the code is set; `Alterar` is expected to store the final client by that code.
        c2.Cliente_Final = New clsEnderecos With {.Codigo = "FINAL1"}
        dal.Alterar(c2)
        c2 = dal.Ficha(c2.Caixa)
        Assert.Equal("Molhada", c2.Observacoes)
        Assert.Equal("FINAL1", c2.Cliente_Final.Codigo)
        ' `Alterar` is expected to leave the item count untouched.
        Assert.Equal(3, c2.Itens)

        ' The result is a tree of client, then localizer, then boxes. The last argument matches
        ' the pallet `PAL9` here and a barcode in `ScanBoxes`, and only the edited box carries
        ' that pallet.
        Dim arvore = dal.getClientesLocalizadorCaixas("CLI1", Nothing, Nothing, Nothing, False, Nothing, Nothing, "PAL9")
        Assert.Equal("L1", arvore.Single().Localizadores.Single().Localizador)
        Assert.Equal(c2.Caixa, arvore.Single().Localizadores.Single().Caixas.Single().Caixa)

        dal.Eliminar(c2.Caixa)
        ' Boxes can be deleted one by one or as a list of IDs.
        dal.Eliminar(New List(Of Guid) From {caixas(0).Caixa})
        Assert.Empty(dal.Lista("CLI1", "L1"))
        Assert.Single(dal.Lista("CLI1", "L2"))
    End Sub

    <Fact>
    Public Sub ClientStockLookups()
        Dim posicoes = dalPosicoes_Logisticas.GetInstance()
        posicoes.Inserir(New clsPosicao_Logistica With {.Posicao_Logistica = "A1", .Descricao = "Corredor A"})
        posicoes.Inserir(New clsPosicao_Logistica With {.Posicao_Logistica = "B1", .Descricao = "Corredor B"})
        Dim dal = dalCaixas.GetInstance()
        Dim primeira = Caixa("L1", "P1", "A1")
        ' Two `L1` boxes sit in different positions and one `L2` box belongs to another order.
        dal.Inserir(New List(Of clsCaixa) From {primeira, Caixa("L1", "P1", "B1"), Caixa("L2", "P2", "B1")})

        ' Codes are expected distinct and sorted. With `True`, these fresh boxes give an empty
        ' list.
        Assert.Equal({"L1", "L2"}, dal.getClienteLocalizadores("CLI1", False))
        Assert.Equal({"P1", "P2"}, dal.getClientePedidos("CLI1", False))
        Assert.Equal({"PLX"}, dal.getClientePackingLists("CLI1", False))
        Assert.Empty(dal.getClienteLocalizadores("CLI1", True))
        ' One entry is expected per packing list asked for, in the order asked. The unknown list
        ' comes back with no localizers, and `NCaixas` counts boxes per localizer, so `L1` has 2.
        Dim porLista = dal.Lista("CLI1", New List(Of String) From {"PLX", "OUTRA"})
        Assert.Equal({"L1:2", "L2:1"}, porLista(0).Localizadores.Select(Function(l) $"{l.Localizador}:{l.NCaixas}"))
        Assert.Empty(porLista(1).Localizadores)
        ' Both `P1` boxes share localizer `L1`, so one line with 2 boxes is expected.
        Assert.Equal(2, dal.PedidoClienteCaixas("CLI1", "P1").Single().NCaixas)
        Assert.Equal({"A1", "B1"}, dal.LocalizadorPosicoes("CLI1", "L1").Select(Function(p) p.Posicao_Logistica))
        ' The positions belong to the whole localizer of the scanned box, so `B1` is listed even
        ' though that box sits in `A1`.
        Assert.Equal({"Corredor A", "Corredor B"}, dal.CaixaLocalizadorPosicoes(primeira.BarCode).Select(Function(p) p.Descricao))
    End Sub

    <Fact>
    Public Sub ScanBoxes()
        Dim dal = dalCaixas.GetInstance()
        ' A new packing list code is expected to start with `PL`.
        Dim lista = dal.CriarPackingListCaixas("CLI1")
        Assert.StartsWith("PL", lista)
        ' Creates a box from an external barcode on the packing list, with or without a position.
        ' Its client is expected to come from the packing list, since the later listing by client
        ' finds it.
        dal.InserirCaixaBarcode(lista, "A1", "EXT-1")
        dal.InserirCaixaBarcode(lista, Nothing, "EXT-2")
        ' Gives the second box its position after it was created.
        dal.RegistarPosicaoLogistica("EXT-2", "B1")
        ' Picking is expected to stamp `DataPicagem`, which is checked below.
        dal.PicarCaixa("EXT-1")

        ' An empty localizer is expected to list all of the client's boxes.
        Dim caixas = dal.Lista("CLI1", "")
        Assert.Equal({"EXT-1", "EXT-2"}, caixas.Select(Function(c) c.BarCode))
        Assert.Equal({"A1", "B1"}, caixas.Select(Function(c) c.Posicao_Logistica.Posicao_Logistica))
        Assert.NotNull(dal.getClientesLocalizadorCaixas("CLI1", Nothing, Nothing, lista, False, Nothing, Nothing, "EXT-1")(0).Localizadores(0).Caixas(0).DataPicagem)
        ' An unknown barcode, or one already in the warehouse, is refused.
        Assert.Equal("A caixa não existe!", Assert.ThrowsAny(Of Exception)(Sub() dal.PicarCaixa("NAO-EXISTE")).Message)
        ' An unknown barcode can't be given a position.
        Assert.ThrowsAny(Of Exception)(Sub() dal.RegistarPosicaoLogistica("NAO-EXISTE", "A1"))
        ' A second box with a barcode already in use is refused with this message.
        Assert.Equal("A caixa não foi criada!", Assert.ThrowsAny(Of Exception)(Sub() dal.InserirCaixaBarcode(lista, "A1", "EXT-1")).Message)
    End Sub

    <Fact>
    Public Sub GoodsInByPackingList()
        ' Only two of the three models are of type `EntradaCaixas`, which the filter at the end
        ' relies on.
        Sql("INSERT INTO Logistica_Modelos (Tipo, Modelo, Descricao) VALUES ('EntradaCaixas', 'CSV', 'Ficheiro CSV'), ('EntradaCaixas', 'XLS', 'Excel'), ('Outro', 'X', 'X')")
        Dim dal = dalCaixas.GetInstance()
        Dim entrada As New EntradaCaixas With {.Cliente = "CLI1", .Caixas = New List(Of EntradaCaixa) From {
            New EntradaCaixa With {.BarCode = "E-1", .Localizador = "L&1", .PedidoCliente = "P1", .Itens = 4},
            New EntradaCaixa With {.BarCode = "E-2", .Localizador = "L2", .Itens = 1},
            New EntradaCaixa With {.BarCode = "", .Localizador = "L3"}}}
        ' Entries that are refused are returned; only the one with an empty barcode is expected.
        ' The call also fills `entrada.PackingList`.
        Dim erros = dal.InserirEntradaCaixas(entrada)
        Assert.Equal({""}, erros.Select(Function(e) e.BarCode))
        Dim lista = entrada.PackingList
        Assert.Equal({"E-1", "E-2"}, EntradasCaixa.GetInstance().getClienteCaixasEntradaCaixas(lista).Select(Function(e) e.BarCode))
        ' The ampersand in the localizer is expected to be stored unchanged.
        Assert.Equal("L&1", EntradasCaixa.GetInstance().getClienteCaixasEntradaCaixas(lista)(0).Localizador)

        ' Scanning an expected barcode is expected to create a box from its entry, carrying
        ' localizer `L&1` and 4 items.
        dal.InserirCaixaBarcode(lista, "A1", "E-1")
        Assert.Equal(4, dal.Lista("CLI1", "L&1").Single().Itens)
        ' The stock report lists only the one box received so far, while the packing list lists
        ' both expected entries.
        Assert.Equal(1, dal.getEntradaStockReportDados(lista).Rows.Count)
        Assert.Equal(2, dal.getPackingListaEntradaCaixas(lista).Rows.Count)

        Dim segunda = dal.CriarPackingListCaixas("CLI1")
        ' Only open lists with goods-in entries are expected, oldest first; finalizing the first
        ' removes it from this list.
        Assert.Equal({lista, segunda}, dal.getClientePackingListEntradaCaixas("CLI1"))
        dal.FinalizarPackingList(lista, "FECHO")
        Assert.Equal({segunda}, dal.getClientePackingListEntradaCaixas("CLI1"))
        ' The finalized list is the first one listed and is flagged; `AbrirPackingList` clears the
        ' flag again.
        Assert.True(EntradasCaixa.GetInstance().getClientePackingListsEntradaCaixas("CLI1")(0).Finalizada)
        EntradasCaixa.GetInstance().AbrirPackingList(lista)
        Assert.False(EntradasCaixa.GetInstance().getClientePackingListsEntradaCaixas("CLI1")(0).Finalizada)

        Assert.Equal({"CSV", "XLS"}, ModelosLogistica.GetInstance().getModelosEntradaCaixas(TiposModelosLogistica.EntradaCaixas).Select(Function(m) m.Modelo))
    End Sub

    <Fact>
    Public Sub ReportNotSentAndStampSent()
        Dim caixas = dalCaixas.GetInstance()
        Dim lista = caixas.CriarPackingListCaixas("CLI1")
        caixas.InserirCaixaBarcode(lista, "A1", "S-1")
        caixas.InserirCaixaBarcode(lista, "A1", "S-2")
        ' The list is finalized before it is reported, with `Nothing` as the second argument.
        caixas.FinalizarPackingList(lista, Nothing)
        ' Sets customer order `ENC1` on both boxes by barcode.
        caixas.saveBarcodePedidoCliente("CLI1", New List(Of BarCodePedidoCliente) From {
            New BarCodePedidoCliente With {.Barcode = "S-1", .PedidoCliente = "ENC1"}, New BarCodePedidoCliente With {.Barcode = "S-2", .PedidoCliente = "ENC1"}})
        Assert.Equal(2, caixas.PedidoClienteCaixas("CLI1", "ENC1").Single().NCaixas)

        ' A finalized list not yet marked as sent is listed with its barcodes; marking it sent
        ' removes it.
        Dim porEnviar = caixas.getPackingListNotSend("CLI1")
        Assert.Equal({"S-1", "S-2"}, porEnviar.Single().Barcodes)
        caixas.setPackingListsSendData("CLI1", New List(Of String) From {lista})
        Assert.Empty(caixas.getPackingListNotSend("CLI1"))

        Dim dal = dalPedidos_Expedicao.GetInstance()
        ' One line with an empty localizer, so the boxes are registered without matching a stock
        ' localizer.
        Dim umPedido = Pedido("R1", "")
        dal.Inserir(umPedido)
        Dim guia = Guid.NewGuid()
        ' Seeds the transport document directly: number 12, ID `guia` and code `CPA00012`, which
        ' `RegistarCaixa` matches by code.
        Sql($"INSERT INTO Cartas_Porte (Carta_Porte, Serie, ID, CartaPorte, Cliente) VALUES (12, 'CPA', '{guia}', 'CPA00012', 'CLI1')")
        dal.RegistarCaixa(umPedido.Pedido_Expedicao, "S-1", "CPA00012")
        dal.RegistarCaixa(umPedido.Pedido_Expedicao, "S-2", "CPA00012")
        Using cnn As New SqlConnection(Database.Cnn)
            cnn.Open()
            Using tr = cnn.BeginTransaction()
                ' `RegistarExpedicao` works on the connection and transaction passed in, so
                ' nothing is saved until the commit.
                dal.RegistarExpedicao(umPedido.Pedido_Expedicao, guia, cnn, tr)
                tr.Commit()
            End Using
        End Using
        ' One row per shipped box is expected, each carrying the transport document's number.
        Dim expedidas = dal.getPedidosExpedicaoNotSend("CLI1")
        Assert.Equal({"S-1", "S-2"}, expedidas.Select(Function(e) e.BarCode))
        Assert.Equal(12, expedidas(0).Carta_Porte)
        dal.setPedidosExpedicaoSendData("CLI1", expedidas.Select(Function(e) e.Pedido_Expedicao).ToList())
        Assert.Empty(dal.getPedidosExpedicaoNotSend("CLI1"))

        ' Creating and then shipping the request are expected to leave two unsent states, in
        ' order.
        Dim estados = dal.getEstadosNotSend("CLI1")
        Assert.Equal({"Criado", "Expedido"}, estados.Select(Function(e) e.Estado))
        dal.setEstadosSendData(estados)
        Assert.Empty(dal.getEstadosNotSend("CLI1"))
    End Sub

    <Fact>
    Public Sub ManageWarehousePositions()
        Dim dal = dalPosicoes_Logisticas.GetInstance()
        dal.Inserir(New clsPosicao_Logistica With {.Posicao_Logistica = "A1", .Descricao = "Corredor A"})
        dal.Inserir(New clsPosicao_Logistica With {.Posicao_Logistica = "B1", .Descricao = "Corredor B"})
        ' Updates the description found by position code.
        dal.Alterar(New clsPosicao_Logistica With {.Posicao_Logistica = "B1", .Descricao = "Cais"})
        Assert.Equal("Cais", dal.Ficha("B1").Descricao)
        ' Positions are listed by code.
        Assert.Equal({"A1", "B1"}, dal.Lista().Select(Function(p) p.Posicao_Logistica))
        dal.Eliminar("A1")
        Assert.Null(dal.Ficha("A1"))
        ' A position with no code is refused.
        Assert.ThrowsAny(Of Exception)(Sub() dal.Inserir(New clsPosicao_Logistica With {.Descricao = "Sem código"}))
    End Sub

    <Fact>
    Public Sub ManageShippingRequests()
        Dim dal = dalPedidos_Expedicao.GetInstance()
        Dim primeiro = Pedido("R1", "L1", "L2")
        ' Requests are saved one at a time or as a list; each gets the next number in turn.
        dal.Inserir(primeiro)
        Dim lote = New List(Of clsPedido_Expedicao) From {Pedido("R2", "L3"), Pedido("R3")}
        lote(1).SemExpedicao = True
        dal.Inserir(lote)
        ' Numbers follow insertion order, so `NextCode` gives 4.
        Assert.Equal({1L, 2L, 3L}, dal.Lista().Select(Function(p) p.Numero))
        Assert.Equal(4L, dal.NextCode())
        ' Finds request 2 by client and reference.
        Assert.Equal(2L, dal.getPedidoExpedicaoReferencia("CLI1", "R2"))
        ' Only the request flagged `SemExpedicao` is counted.
        Assert.Equal(1, dal.NumeroPedidosSemExpedicao())
        Assert.Equal("ana", dal.Ficha(lote(0).Pedido_Expedicao).Operador)
        Assert.Equal(12.5D, dal.Ficha(lote(0).Pedido_Expedicao).ValorCobranca.Value)

        primeiro.Referencia = "R1b"
        primeiro.Morada.Cidade = "Porto"
        ' `Alterar` is expected to save both the new reference and the address change.
        dal.Alterar(primeiro)
        ' `Ficha` also takes the request number, not only its ID.
        Dim lido = dal.Ficha(1L)
        Assert.Equal("R1b", lido.Referencia)
        Assert.Equal("Porto", lido.Morada.Cidade)
        Assert.Equal("CLI1", lido.Cliente.Username)
        Assert.Equal({"L1", "L2"}, lido.LocalizadorNCaixas.Select(Function(l) l.Localizador))

        ' Requests still to validate for the client today; `R3` is left out because it is flagged
        ' as not shipping.
        Assert.Equal({"R1b", "R2"}, dal.Lista(enumPedidoExpedicaoEstado.PorValidar, Today, "CLI1").Select(Function(p) p.Referencia))
        ' With a date range and no client, only the flagged request is listed.
        Assert.Equal("R3", dal.Lista(enumPedidoExpedicaoEstado.SemExpedicao, Today.AddDays(-1), Today, Nothing).Single().Referencia)

        ' Order `ENC9` has two boxes on `L7` and one on `L8`.
        dalCaixas.GetInstance().Inserir(New List(Of clsCaixa) From {Caixa("L7", "ENC9"), Caixa("L7", "ENC9"), Caixa("L8", "ENC9")})
        ' The automatic request is expected to group the order's stock boxes by localizer, giving
        ' `L7:2` and `L8:1`, with no errors.
        Dim automatico = dal.InserirPedidoExpedicaoAutomatico(New PedidoExpedicaoAutomatico With {.Cliente = "CLI1", .PedidoCliente = "ENC9", .Referencia = "AUTO",
            .Morada = New clsMorada With {.Nome = "Cliente final"}, .Operador = "ana"})
        Assert.Empty(automatico.Erros)
        ' `Pedidos` holds request IDs; the request is then reloaded by its number.
        Dim auto = dal.Ficha(dal.Ficha(automatico.Pedidos.Single()).Numero)
        Assert.Equal({"L7:2", "L8:1"}, auto.LocalizadorNCaixas.Select(Function(l) $"{l.Localizador}:{l.NCaixas}"))
        ' An order with no boxes in stock makes no request.
        Assert.Single(dal.InserirPedidoExpedicaoAutomatico(New PedidoExpedicaoAutomatico With {.Cliente = "CLI1", .PedidoCliente = "NADA", .Morada = New clsMorada}).Erros)

        ' After deleting, `Ficha` gives `Nothing`.
        dal.Eliminar(primeiro.Pedido_Expedicao)
        Assert.Null(dal.Ficha(primeiro.Pedido_Expedicao))
    End Sub

    <Fact>
    Public Sub FulfilShippingRequests()
        Dim caixas = dalCaixas.GetInstance()
        Dim doPedido As New List(Of clsCaixa) From {Caixa("L1"), Caixa("L1")}
        caixas.Inserir(doPedido)
        Dim dal = dalPedidos_Expedicao.GetInstance()
        Dim umPedido = Pedido("R1", "L1")
        ' Asks for 3 boxes although only 2 exist, so registering is not capped by stock here.
        umPedido.LocalizadorNCaixas(0).NCaixas = 3
        dal.Inserir(umPedido)
        Dim outro = Pedido("R2")
        dal.Inserir(outro)

        ' `RegistarCaixa` returns the box it registered.
        Assert.Equal(doPedido(0).BarCode, dal.RegistarCaixa(umPedido.Pedido_Expedicao, doPedido(0).BarCode, "CPA00001").BarCode)
        dal.RegistarCaixa(umPedido.Pedido_Expedicao, doPedido(1).BarCode, "CPA00001")
        ' A box unknown, or already gone, is not registered.
        Assert.Null(dal.RegistarCaixa(outro.Pedido_Expedicao, doPedido(0).BarCode, "CPA00002"))
        ' Both registered boxes are expected under the request's single line.
        Assert.Equal(2, dal.Lista(enumPedidoExpedicaoEstado.PorValidar, Today, "CLI1")(0).LocalizadorNCaixas.Single().Caixas.Count)
        ' A registered box is expected to show the request number as text, `"1"`.
        Assert.Equal("1", caixas.getClientesLocalizadorCaixas("CLI1", "L1", Nothing, Nothing, True, Today, Today, Nothing)(0).Localizadores(0).Caixas(0).PedidoExpedicao)

        ' Finalizing takes the request out of the list of requests to validate.
        dal.Finalizar(umPedido.Pedido_Expedicao, "ana")
        Assert.Equal({"R2"}, dal.Lista(enumPedidoExpedicaoEstado.PorValidar, Today, "CLI1").Select(Function(p) p.Referencia))
    End Sub

    <Fact>
    Public Sub ShippingRequestReportAndHistory()
        Dim caixas = dalCaixas.GetInstance()
        Dim umaCaixa = Caixa("L1")
        caixas.Inserir(umaCaixa)
        Dim dal = dalPedidos_Expedicao.GetInstance()
        Dim comCaixa = Pedido("R1", "L1")
        Dim semCaixa = Pedido("R2")
        ' Only `comCaixa` gets a box; `semCaixa` stays empty.
        dal.Inserir(New List(Of clsPedido_Expedicao) From {comCaixa, semCaixa})
        dal.RegistarCaixa(comCaixa.Pedido_Expedicao, umaCaixa.BarCode, "CPA00001")
        Dim guia = Guid.NewGuid()
        ' The update has no filter, so both requests point to the seeded document and count as
        ' shipped now.
        Sql($"INSERT INTO Cartas_Porte (Carta_Porte, Serie, ID, CartaPorte, Cliente, Servico, Empresa_Externa) VALUES (1, 'CPA', '{guia}', 'CPA00001', 'CLI1', '24H', 'UPS')",
            $"UPDATE Pedidos_Expedicao SET Carta_Porte = '{guia}', DataExpedicao = NOW()")

        ' Table 0 holds the request and address, and table 2 its boxes.
        Dim relatorio = dal.Report(comCaixa.Pedido_Expedicao)
        Assert.Equal("Loja R1", relatorio.Tables(0).Rows(0)("Moradas_Nome").ToString())
        Assert.Equal(umaCaixa.BarCode, relatorio.Tables(2).Rows(0)("BarCode").ToString())

        ' A request with no box is listed with none.
        Dim historico = dal.Historico("CLI1", Today, Today.AddDays(1), "UPS", New List(Of String) From {"24H", "48H"})
        Assert.Equal({1, 0}, historico.Select(Function(h) h.Caixas.Count).ToArray())
        ' Another company gives nothing, and `Nothing` is passed for services.
        Assert.Empty(dal.Historico("CLI1", Today, Today.AddDays(1), "DHL", Nothing))
    End Sub

    <Fact>
    Public Sub BoxCarriesItsFinalClientFromTheAddressBook()
        ' The constructor doesn't clear addresses, so this test does.
        Sql("DELETE FROM Enderecos")
        dalEnderecos.GetInstance().Inserir(New clsEnderecos With {.Cliente = "CLI1", .Codigo = "CF1", .Nome = "Loja Final Lda", .Cidade = "Evora"})
        ' The same code under another client checks that the box resolves the code within its own
        ' client.
        dalEnderecos.GetInstance().Inserir(New clsEnderecos With {.Cliente = "CLI2", .Codigo = "CF1", .Nome = "Outra Loja"})
        Dim dal = dalCaixas.GetInstance()
        Dim umaCaixa = Caixa("L1")
        umaCaixa.Cliente_Final = New clsEnderecos With {.Codigo = "CF1"}
        dal.Inserir(umaCaixa)
        Dim lida = dal.Lista("CLI1", "L1").Single()
        ' Both the list and the card are expected to fill the final client from the address book.
        Assert.Equal("Evora", lida.Cliente_Final.Cidade)
        Dim final = dal.Ficha(lida.Caixa).Cliente_Final
        Assert.Equal({"CF1", "Loja Final Lda"}, {final.Codigo, final.Nome})
    End Sub

    <Fact>
    Public Sub AutomaticRequestRefusesAnOrderOnAnOpenRequest()
        ' Order `PCA` has boxes on `L1` and `L2`.
        dalCaixas.GetInstance().Inserir(New List(Of clsCaixa) From {Caixa("L1", "PCA"), Caixa("L1", "PCA"), Caixa("L2", "PCA")})
        Dim dal = dalPedidos_Expedicao.GetInstance()
        Dim pedido = New PedidoExpedicaoAutomatico With {.Cliente = "CLI1", .PedidoCliente = "PCA", .Morada = New clsMorada With {.Nome = "Loja"}}
        Dim primeiro = dal.InserirPedidoExpedicaoAutomatico(pedido).Pedidos.Single()
        ' While the first request is open, a second is expected to create nothing and report one
        ' error per localizer.
        Dim segundo = dal.InserirPedidoExpedicaoAutomatico(pedido)
        Assert.Empty(segundo.Pedidos)
        Assert.Equal({"L1", "L2"}, segundo.Erros.Select(Function(e) e.Localizador).OrderBy(Function(l) l))
        ' Only the first request exists.
        Assert.Single(dal.Lista())
        ' Once the first request is finalized, the order can be asked for again.
        dal.Finalizar(primeiro, "ana")
        Assert.Single(dal.InserirPedidoExpedicaoAutomatico(pedido).Pedidos)
    End Sub
End Class
