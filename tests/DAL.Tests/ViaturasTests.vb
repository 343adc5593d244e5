''' <summary>
''' Exercises the vehicle, refuelling, vehicle-use, route and fuel-surcharge data classes against a
''' real database, each test getting its singleton through GetInstance and checking results through
''' the same class's listing methods. Because xUnit builds a new instance per test, the constructor
''' empties every table involved first, so each test starts from no rows and counts and orderings
''' are exact. DuasViaturas seeds two vehicles on different branches, only one of them operational,
''' and the vehicle tests build on that.
''' </summary>
Public Class ViaturasTests

    ''' <summary>
    ''' Fixed at 09:00 so that date-range queries bounded by Dia itself still have to take in later
    ''' hours of the same day.
    ''' </summary>
    Private ReadOnly Dia As New Date(2026, 3, 2, 9, 0, 0)

    Public Sub New()
        ' Refuel and use rows refer to vehicles, so clearing everything here keeps leftovers from
        ' one test from changing another test's counts.
        Sql("DELETE FROM Viaturas", "DELETE FROM Viaturas_Tipos_Manutencao", "DELETE FROM Postos_Abastecimento", "DELETE FROM Viaturas_Abastecimentos",
            "DELETE FROM Viaturas_Uso", "DELETE FROM Rotas", "DELETE FROM Taxas_Combustivel", "DELETE FROM Taxas_Combustivel_Datas")
    End Sub

    Private Shared Function DuasViaturas() As Viaturas
        Dim dal = Viaturas.GetInstance()
        dal.Gravar(New Viatura With {.Matricula = "AA-00-01", .Descricao = "Carrinha", .Filial = "LIS", .Operacional = True})
        ' Operacional is left unset, so this vehicle is excluded from the default Lista() used in
        ' ManageVehicles.
        dal.Gravar(New Viatura With {.Matricula = "BB-00-02", .Descricao = "Mota", .Filial = "POR"})
        Return dal
    End Function

    <Fact>
    Public Sub ManageVehicles()
        Dim dal = DuasViaturas()
        ' Saving an existing plate overwrites it instead of adding a row, which is why
        ' Lista(False) still counts 2 below.
        dal.Gravar(New Viatura With {.Matricula = "BB-00-02", .Descricao = "Mota 125", .Filial = "POR"})

        Assert.Equal("Mota 125", dal.Ficha("BB-00-02").Descricao)
        ' With no argument only operational vehicles come back, while Lista(False) returns both.
        Assert.Equal({"AA-00-01"}, dal.Lista().Select(Function(v) v.Matricula))
        Assert.Equal(2, dal.Lista(False).Count)
        Assert.Equal({"BB-00-02"}, dal.Lista("POR").Select(Function(v) v.Matricula))
        dal.Eliminar("AA-00-01")
        Assert.Null(dal.Ficha("AA-00-01"))

        Sql("INSERT INTO Viaturas_Tipos_Manutencao (Tipo) VALUES ('Revisão'), ('Pneus')")
        ' Types come back sorted: "Pneus" before "Revisão", whatever the insert order.
        Assert.Equal({"Pneus", "Revisão"}, dal.getTiposManutencao())
        ' A vehicle with no plate is refused.
        Assert.ThrowsAny(Of Exception)(Sub() dal.Gravar(New Viatura With {.Matricula = ""}))
    End Sub

    <Fact>
    Public Sub RefuellingLog()
        Dim dal = DuasViaturas()
        Sql("INSERT INTO Postos_Abastecimento (Posto, Descricao) VALUES ('G1', 'Galp Alcântara'), ('B1', 'BP Porto')")
        dal.RegistarAbastecimento(New Abastecimento With {.Viatura = "AA-00-01", .Operador = "joao", .Data = Dia, .KMs = 1000, .Valor = 80.5D, .Litros = 50, .Posto = "G1"})
        dal.RegistarAbastecimentos(New List(Of Abastecimento) From {
            New Abastecimento With {.Viatura = "BB-00-02", .Operador = "joao", .Data = Dia.AddDays(1), .KMs = 200, .Valor = 15},
            New Abastecimento With {.Viatura = "AA-00-01", .Operador = "maria", .Data = Dia.AddDays(2), .KMs = 1300, .ValorAdBlue = 9.9D, .LitrosAdBlue = 10}})

        Assert.Equal({"BP Porto", "Galp Alcântara"}, dal.ListaPostosAbastecimento().Select(Function(p) p.Descricao))
        ' The bound Dia.Date.AddDays(2) is midnight, yet the 09:00 refuel on that day is expected,
        ' so the end date counts as a whole day.
        Dim aa = dal.ListaAbastecimentosViatura("AA-00-01", Dia.Date, Dia.Date.AddDays(2))
        Assert.Equal({1000, 1300}, aa.Select(Function(a) a.KMs))
        Assert.Equal(80.5D, aa(0).Valor)
        Assert.Equal("G1", aa(0).Posto)
        Assert.Equal(9.9D, aa(1).ValorAdBlue)
        ' Only joao's refuels are expected, AA at Dia and BB at Dia+1; maria's on Dia+2 is left
        ' out both by operator and by date.
        Assert.Equal({"AA-00-01", "BB-00-02"}, dal.ListaAbastecimentosViaturasEstafeta("joao", Dia, Dia.AddDays(1)).Select(Function(a) a.Viatura))

        ' A refuel of an unknown vehicle is refused, and the rest of its batch with it.
        Assert.ThrowsAny(Of Exception)(Sub() dal.RegistarAbastecimentos(New List(Of Abastecimento) From {
            New Abastecimento With {.Viatura = "AA-00-01", .Operador = "joao", .Data = Dia.AddDays(3)},
            New Abastecimento With {.Viatura = "ZZ-99-99", .Operador = "joao", .Data = Dia.AddDays(3)}}))
        ' Still 2 after the failed batch: the valid AA-00-01 row on Dia+3 was not kept, so a batch
        ' is stored whole or not at all.
        Assert.Equal(2, dal.ListaAbastecimentosViatura("AA-00-01", Dia, Dia.AddDays(9)).Count)
    End Sub

    <Fact>
    Public Sub VehicleUseLog()
        Dim dal = DuasViaturas()
        dal.RegistarUsoViaturas(New List(Of RegistoUsoViatura) From {
            New RegistoUsoViatura With {.Viatura = "AA-00-01", .Operador = "joao", .Data = Dia, .KMs = 1000, .Inicio = True},
            New RegistoUsoViatura With {.Viatura = "AA-00-01", .Operador = "joao", .Data = Dia.AddHours(8), .KMs = 1120},
            New RegistoUsoViatura With {.Viatura = "BB-00-02", .Operador = "maria", .Data = Dia, .KMs = 200, .Inicio = True}})

        ' The same day as both bounds still returns the Dia+8h entry, so the range is checked by
        ' day.
        Dim aa = dal.ListaRegistarUsoViatura("AA-00-01", Dia, Dia)
        Assert.Equal({True, False}, aa.Select(Function(u) u.Inicio))
        Assert.Equal(1120, aa(1).KMs)
        Assert.Equal({"BB-00-02"}, dal.ListaUsoViaturasEstafeta("maria", Dia, Dia).Select(Function(u) u.Viatura))
    End Sub

    <Fact>
    Public Sub ManageRoutes()
        Dim dal = Rotas.GetInstance()
        dal.Gravar(New Rota With {.Rota = "R1", .Descricao = "Lisboa Norte", .Tipo = RotaTipos.Entrega, .Filial = "LIS"})
        dal.Gravar(New Rota With {.Rota = "R2", .Descricao = "Porto", .Tipo = RotaTipos.Recolha, .Filial = "POR"})
        dal.Gravar(New Rota With {.Rota = "R3", .Descricao = "Setúbal", .Tipo = RotaTipos.Entrega, .Filial = "SET"})

        Assert.Equal(RotaTipos.Entrega, dal.Ficha("R1").Tipo)
        Assert.Equal({"R1", "R3"}, dal.Lista(RotaTipos.Entrega).Select(Function(r) r.Rota))
        ' Type and branch filters combine: of the two delivery routes, only R3 is on SET.
        Assert.Equal({"R3"}, dal.Lista(RotaTipos.Entrega, "SET").Select(Function(r) r.Rota))
        dal.Eliminar("R2")
        Assert.Equal({"R1", "R3"}, dal.Lista().Select(Function(r) r.Rota))
    End Sub

    <Fact>
    Public Sub FuelSurchargeRatesByDate()
        Dim dal = TaxasCombustivel.GetInstance()
        Dim jan As New Date(2026, 1, 1), fev As New Date(2026, 2, 1)
        dal.Inserir(jan, New List(Of TaxaCombustivel) From {New TaxaCombustivel With {.Servico = "24H", .Taxa = 5.5D}, New TaxaCombustivel With {.Servico = "48H", .Taxa = 4}}, "op", 1.459D)
        dal.Inserir(fev, New List(Of TaxaCombustivel) From {New TaxaCombustivel With {.Servico = "24H", .Taxa = 6.25D}}, "op", 1.52D)

        ' Each service on each date is its own row: two in January plus one in February gives 3.
        Assert.Equal(3, dal.Lista().Count)
        ' Day 20 of January falls before the February set, so the January rates apply; a date uses
        ' the latest set dated on or before it.
        Assert.Equal({5.5D, 4D}, dal.getTaxasCombustivelData(jan.AddDays(20)).Select(Function(t) t.Taxa))
        ' The latest set holds only the 24H rate, hence Single.
        Assert.Equal(6.25D, dal.getUltimasTaxasCombustivelData().Single().Taxa)
        ' Reference diesel values come newest first: February 1.52 before January 1.459.
        Assert.Equal({1.52D, 1.459D}, dal.getTaxasCombustivelDatas().Select(Function(d) d.ValorGasoleoReferencia))
        Dim emJaneiro = dal.getTaxasCombustiveleReferenciaGasoleoData(jan.AddDays(20))
        Assert.Equal(1.459D, emJaneiro.ValorGasoleoReferencia)
        Assert.Equal(2, emJaneiro.Taxas.Count)
        Dim ultimas = dal.getUltimasTaxasCombustiveleReferenciaGasoleoData()
        Assert.Equal(fev, ultimas.Data)
        Assert.Equal(1.52D, ultimas.ValorGasoleoReferencia)

        dal.Eliminar(fev, "op")
        ' Deleting February makes January the latest set again.
        Assert.Equal(jan, dal.getUltimasTaxasCombustiveleReferenciaGasoleoData().Data)
    End Sub
End Class
