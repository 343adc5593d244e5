Imports DAL.Logistica
Imports Classes.Logistica

Public Class RecolhasTests

    ''' <summary>
    ''' xUnit constructs the class anew for each test, so every test starts from emptied pickup,
    ''' address, waybill and shipping-request tables.
    ''' </summary>
    Public Sub New()
        Sql("DELETE FROM Recolhas", "DELETE FROM Recolhas_Volumes", "DELETE FROM Recolhas_Estados", "DELETE FROM Recolhas_TiposVolume",
            "DELETE FROM Moradas", "DELETE FROM Cartas_Porte", "DELETE FROM Cartas_Porte_Pacotes",
            "DELETE FROM Pedidos_Expedicao", "DELETE FROM Pedidos_Expedicao_Localizadores", "DELETE FROM Pedidos_Expedicao_Estados")
    End Sub

    ''' <summary>
    ''' Builds an unsaved pickup with operator ana, branch LIS unless given, and one volume of 2 CX.
    ''' The pickup address name embeds the client so that tests can tell pickups apart. The delivery
    ''' name holds an ampersand and accented letters, and ManagePickups expects them to read back
    ''' unchanged.
    ''' </summary>
    Private Shared Function Recolha(Cliente As String, Data As Date, Optional Empresa As String = Nothing, Optional Filial As String = "LIS") As Recolha
        Return New Recolha With {.Cliente = Cliente, .Data = Data, .Filial = Filial, .Empresa = Empresa, .Operador = "ana",
            .MoradaRecolha = New clsMorada With {.Nome = "Armazém " & Cliente, .Cidade = "Lisboa"},
            .MoradaEntrega = New clsMorada With {.Nome = "Loja & Cª", .Cidade = "Porto"},
            .Volumes = New List(Of RecolhaVolume) From {New RecolhaVolume With {.Tipo = "CX", .Quantidade = 2}}}
    End Function

    <Fact>
    Public Sub ManagePickups()
        Dim dal = Recolhas.GetInstance()
        Dim a = Recolha("C1", Today)
        Dim b = Recolha("C2", Today)
        dal.Inserir(a)
        dal.Inserir(b)
        ' Inserir fills in the pickup number as text, starting at 1 on the emptied table.
        Assert.Equal({"1", "2"}, {a.Recolha, b.Recolha})

        b.MoradaRecolha.Cidade = "Faro"
        b.Volumes.Add(New RecolhaVolume With {.Tipo = "PAL", .Quantidade = 1})
        ' Alterar must save both the changed pickup address and the added volume.
        dal.Alterar(b)
        Dim lida = dal.Ficha("2")
        Assert.Equal(b.ID, lida.ID)
        Assert.Equal("Faro", lida.MoradaRecolha.Cidade)
        Assert.Equal("Loja & Cª", lida.MoradaEntrega.Nome)
        Assert.Equal({"CX", "PAL"}, lida.Volumes.Select(Function(v) v.Tipo))
        ' Inserting records exactly one state, Pendente, and Alterar adds none.
        Assert.Equal("Pendente", lida.Estados.Single().Estado)
        ' Ficha has two overloads: one by the numeric text and one by the Guid ID.
        Assert.Equal("C1", dal.Ficha(a.ID).Cliente)

        dal.Eliminar(a.ID)
        Assert.Null(dal.Ficha(a.ID))
        ' An unknown number finds nothing.
        Assert.Null(dal.Ficha("99"))
    End Sub

    <Fact>
    Public Sub ClientPickupsCountWholeDays()
        Dim dal = Recolhas.GetInstance()
        Dim hoje = Recolha("C1", Today.AddHours(10))
        dal.Inserir(hoje)
        dal.Inserir(Recolha("C1", Today.AddDays(-1)))
        ' The date range is whole days: 10:00 today matches Today to Today, and yesterday's pickup
        ' does not.
        Assert.Equal(hoje.ID, dal.Lista("C1", Today, Today).Single().ID)
    End Sub

    <Fact>
    Public Sub ListPickupsForTheOffice()
        Sql("INSERT INTO Recolhas_TiposVolume (Tipo, Descricao) VALUES ('CX', 'Caixa'), ('PAL', 'Palete')")
        Dim dal = Recolhas.GetInstance()
        ' Three pickups: C1 at LIS today, C1 at LIS three days ago with another company, and C2 at
        ' branch POR today.
        Dim hoje = Recolha("C1", Today.AddHours(10), "UPS")
        dal.Inserir(hoje)
        dal.Inserir(Recolha("C1", Today.AddDays(-3), "DHL"))
        dal.Inserir(Recolha("C2", Today, "UPS", "POR"))

        ' Filtering by branch and state leaves the two LIS pickups.
        Assert.Equal(2, dal.Lista("LIS", RecolhaTipos.Pendentes).Count)
        ' The third argument filters by company, so only today's C1 pickup matches, and its
        ' addresses come back loaded.
        Dim ups = dal.Lista("LIS", RecolhaTipos.Pendentes, "UPS").Single()
        Assert.Equal("Armazém C1", ups.MoradaRecolha.Nome)
        ' An empty company string drops the company filter, and the Today to Today range leaves
        ' only today's pickup.
        Assert.Equal(hoje.ID, dal.Lista("LIS", RecolhaTipos.Pendentes, "", Today, Today).Single().ID)
        ' A single date selects one day. The volumes are loaded too, with the helper's quantity of
        ' 2.
        Dim dia = dal.Lista("POR", RecolhaTipos.Pendentes, Today).Single()
        Assert.Equal(2, dia.Volumes.Single().Quantidade)
        ' This overload takes a client, not a branch: both C1 pickups fall between seven days ago
        ' and tomorrow.
        Assert.Equal(2, dal.Lista("C1", Today.AddDays(-7), Today.AddDays(1)).Count)
        ' The pending count spans every branch, giving 3.
        Assert.Equal(3, dal.NumeroRecolhasPendentes())
        ' Volume types come back ordered by code.
        Assert.Equal({"CX", "PAL"}, dal.getTiposVolume().Select(Function(t) t.Tipo))
    End Sub

    <Fact>
    Public Sub BookAPickupAndChangeItsState()
        Dim dal = Recolhas.GetInstance()
        Dim a = Recolha("C1", Today)
        Dim b = Recolha("C2", Today)
        dal.Inserir(a)
        dal.Inserir(b)
        a.ServicoMarcado = "24H"
        a.CartaPorteExt = "1Z999"
        a.RecolhaExt = "PRL1"
        a.NCaixasMarcadas = 4
        ' RegistarRecolha stores the booked service, the external waybill, the external pickup
        ' reference and the box count, which Ficha reads back below.
        dal.RegistarRecolha(a)
        ' AlterarEstado appends a state that carries its operator and reason.
        dal.AlterarEstado(b.ID, "rui", "Cliente fechado", RecolhaEstados.Cancelada)

        Dim lida = dal.Ficha(a.ID)
        Assert.Equal({"24H", "1Z999", "PRL1"}, {lida.ServicoMarcado, lida.CartaPorteExt, lida.RecolhaExt})
        Assert.Equal(4, lida.NCaixasMarcadas)
        ' Estados is in recording order, so Last is the newest state.
        Dim estado = dal.Ficha(b.ID).Estados.Last()
        Assert.Equal({"Cancelada", "Cliente fechado", "rui"}, {estado.Estado, estado.Motivo, estado.Operador})
        Assert.Equal(b.ID, dal.Lista("LIS", RecolhaTipos.Canceladas).Single().ID)
    End Sub

    <Fact>
    Public Sub CourierDispatch()
        Dim dal = Recolhas.GetInstance()
        Dim a = Recolha("C1", Today)
        Dim b = Recolha("C2", Today)
        Dim c = Recolha("C3", Today)
        For Each r In {a, b, c}
            dal.Inserir(r)
            ' Assigning a courier gives each pickup the Atribuida state and puts it on that
            ' courier's list.
            dal.AtribuirEstafeta(New AtribuirRecolhaEstafeta With {.Recolha = r.ID, .Estafeta = "E1", .Rota = "R1", .Operador = "ana"})
        Next
        Assert.Equal(3, dal.getEstafetaRecolhas("E1").Count)
        Assert.Equal("Atribuida", dal.Ficha(a.ID).Estados.Last().Estado)

        Dim doDia = dal.Lista("E1", Today, True, "ana")
        Assert.Equal(3, doDia.Count)
        Assert.Equal("CX", doDia(0).Volumes.Single().Tipo)
        Dim relatorio = dal.ListaReport("E1", Today, False, "ana")
        ' After the Lista call above with True, every row of the courier's report is expected to
        ' be marked as read.
        Assert.All(relatorio.Rows.Cast(Of DataRow), Sub(r) Assert.True(CBool(r("EstafetaLeitura"))))

        dal.RegistarRecolhaAlteracaoEstafeta(a.ID, "E2", "ana")
        ' Two ways of moving a pickup to E2: reassigning one pickup by ID, and transferring a
        ' list.
        dal.TransferirRecolhas(New List(Of RecolhaTransferencia) From {New RecolhaTransferencia With {.Recolha = b.ID, .Estafeta = "E2", .Operador = "ana"}})
        ' Both sides are sorted by Guid because the order of the courier list is not being
        ' checked.
        Assert.Equal({a.ID, b.ID}.OrderBy(Function(g) g), dal.getEstafetaRecolhas("E2").Select(Function(r) r.ID).OrderBy(Function(g) g))
        ' After reassignment, the read flag is expected to be cleared for E2's rows.
        Assert.All(dal.ListaReport("E2", Today, False, "ana").Rows.Cast(Of DataRow), Sub(r) Assert.False(CBool(r("EstafetaLeitura"))))
        dal.MarcarComoLida(New List(Of Guid) From {a.ID})
        ' MarcarComoLida takes Guids and RegistarLeitura takes ID strings; between them they mark
        ' both of E2's pickups read again.
        dal.RegistarLeitura(New List(Of String) From {b.ID.ToString()})
        Assert.All(dal.ListaReport("E2", Today, False, "ana").Rows.Cast(Of DataRow), Sub(r) Assert.True(CBool(r("EstafetaLeitura"))))

        ' This overload fetches pickups by ID strings, each with its volumes.
        Dim dados = dal.Lista(New List(Of String) From {a.ID.ToString(), c.ID.ToString()}, "ana")
        Assert.Equal(2, dados.Count)
        Assert.All(dados, Sub(r) Assert.Single(r.Volumes))

        ' Recording a done or cancelled result takes the pickup off its courier's list.
        dal.RegistarRecolhas(New List(Of RegistoRecolha) From {
            New RegistoRecolha With {.Recolha = a.ID, .Estado = RecolhaEstados.Efetuada, .Data = Now, .Operador = "E2"},
            New RegistoRecolha With {.Recolha = c.ID, .Estado = RecolhaEstados.Cancelada, .Data = Now, .Motivo = "Ausente", .Operador = "E1"}})
        ' c was E1's only remaining pickup, so E1's list is empty; E2 keeps only b.
        Assert.Empty(dal.getEstafetaRecolhas("E1"))
        Assert.Equal(b.ID, dal.getEstafetaRecolhas("E2").Single().ID)
        Assert.Equal("Ausente", dal.Ficha(c.ID).Estados.Last().Motivo)
        ' The cancellation reason lands on c's newest state, and a is now listed as done.
        Assert.Equal(a.ID, dal.Lista("LIS", RecolhaTipos.Efetuadas).Single().ID)
    End Sub

    <Fact>
    Public Sub HandPickupWaybillsToAnExternalCarrier()
        ' Waybills 1 and 2 have pickup flags set and packages; waybill 3, with zero in both pickup
        ' columns, is not returned.
        Sql("INSERT INTO Cartas_Porte (Carta_Porte, Serie, ID, Cliente, Recolha_Entrega, Recolha_Pacotes) VALUES (1, 'CPA', UUID(), 'C1', 1, 2), (2, 'CPA', UUID(), 'C2', 1, 1), (3, 'CPA', UUID(), 'C3', 0, 0)",
            "INSERT INTO Cartas_Porte_Pacotes (Carta_Porte, Serie, Id_Pacote, Peso) VALUES (1, 'CPA', 1, 2.5), (1, 'CPA', 2, 1), (2, 'CPA', 1, 4)")
        Dim dal = Recolhas.GetInstance()
        Dim guias = dal.getRecolhasTransportaPorExportar()
        Assert.Equal({1, 2}, guias.Select(Function(g) g.Carta_Porte))
        ' Each waybill carries its packages with their weights, 2.5 and 1 for waybill 1.
        Assert.Equal({2.5D, 1D}, guias(0).Pacotes.Select(Function(p) p.Peso))
        ' A stored 1 in Recolha_Entrega reads back as True.
        Assert.True(guias(1).Recolha_Entrega)

        guias(0).N_Recolha = 777
        guias(0).Data_Recolha = Today
        ' RegistarRecolhaExterna writes the pickup number and date onto the waybill;
        ' dalCartas_Porte reads them back by ID.
        dal.RegistarRecolhaExterna(guias(0))
        Dim guia = dalCartas_Porte.GetInstance().Ficha(guias(0).ID)
        Assert.Equal(777, guia.N_Recolha.Value)
        Assert.Equal(Today, guia.Data_Recolha.Value)
    End Sub

    <Fact>
    Public Sub AlterAShippingRequestFromThePickupSide()
        Dim pedidos = dalPedidos_Expedicao.GetInstance()
        Dim pedido = New clsPedido_Expedicao With {.Cliente = New clsUtilizadores With {.Username = "C1"}, .Referencia = "R1", .Operador = "ana",
            .Morada = New clsMorada With {.Nome = "Loja", .Cidade = "Lisboa"},
            .LocalizadorNCaixas = New List(Of clsLocalizadorNCaixas) From {New clsLocalizadorNCaixas With {.Localizador = "L1", .NCaixas = 1}}}
        pedidos.Inserir(pedido)
        ' A second request, R2, is saved so the test can show the change below touches only the
        ' first one.
        pedidos.Inserir(New clsPedido_Expedicao With {.Cliente = New clsUtilizadores With {.Username = "C1"}, .Referencia = "R2",
            .Morada = New clsMorada With {.Nome = "Outra"}})

        pedido.Referencia = "R1b"
        pedido.Morada.Cidade = "Porto"
        pedido.LocalizadorNCaixas.Add(New clsLocalizadorNCaixas With {.Localizador = "L2", .NCaixas = 3, .PedidoCliente = "ENC"})
        ' This Recolhas.Alterar overload updates a shipping request: its reference, its address
        ' and its full locator list, including the added one.
        Recolhas.GetInstance().Alterar(pedido)
        ' The requests are numbered from 1 on the emptied table, so 1L is pedido.
        Dim lido = pedidos.Ficha(1L)
        Assert.Equal("R1b", lido.Referencia)
        Assert.Equal("Porto", lido.Morada.Cidade)
        Assert.Equal({"L1", "L2"}, lido.LocalizadorNCaixas.Select(Function(l) l.Localizador))
        Assert.Equal("R2", pedidos.Ficha(2L).Referencia)
    End Sub
End Class
