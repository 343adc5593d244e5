''' <summary>
''' Tests the reference tables for zones, prices, weights, package, service and recipient types,
''' delivery states and numbering series. Each class empties its own tables in a constructor that
''' xUnit runs before every test. Most tests follow the same cycle: two Inserir calls, one Alterar,
''' then Ficha, Lista and Eliminar checks on the result. Several of these tables key rows on an
''' optional client or package. A value left unset there is stored as NULL, and the read and delete
''' methods find it again when passed an empty string.
''' </summary>
Public Class ZonasTests

    Public Sub New()
        Sql("DELETE FROM Zonas", "DELETE FROM Tipos_Zona", "DELETE FROM Zonas_Paises", "DELETE FROM Zonas_Precos",
            "DELETE FROM Zona_Preco_KG", "DELETE FROM Zona_Clientes")
    End Sub

    <Fact>
    Public Sub ManageZonesAndZoneTypes()
        Dim dal = dalZonas.GetInstance()
        dal.Inserir(New clsZonas With {.Zona = "Z1", .Descricao = "Continente"})
        dal.Inserir(New clsZonas With {.Zona = "Z2", .Descricao = "Ilhas"})
        ' Alterar finds the row by Zona and replaces its description.
        dal.Alterar(New clsZonas With {.Zona = "Z2", .Descricao = "Açores e Madeira"})

        Assert.Equal("Açores e Madeira", dal.Ficha("Z2").Descricao)
        ' Pesquisa returns the zone description under the name Nome.
        Assert.Equal("Continente", dal.Pesquisa("Z1").Nome)
        Assert.Equal({"Z1", "Z2"}, dal.Lista().Select(Function(z) z.Zona))
        dal.Eliminar("Z2")
        Assert.Null(dal.Ficha("Z2"))
        ' A zone with no code is refused.
        Assert.ThrowsAny(Of Exception)(Sub() dal.Inserir(New clsZonas With {.Zona = "", .Descricao = "Sem código"}))

        Sql("INSERT INTO Tipos_Zona (Tipo, Descricao) VALUES ('N', 'Nacional'), ('I', 'Internacional')")
        ' Zone types come back ordered by description, Internacional before Nacional, not in
        ' insertion order.
        Assert.Equal({"Internacional", "Nacional"}, dal.getTiposZona().Select(Function(t) t.Descricao))
    End Sub

    <Fact>
    Public Sub ZoneOfACountryPerServiceAndClient()
        Dim dal = dalZonas_Paises.GetInstance()
        dal.Inserir(New clsZonas_Paises With {.Servico = "INT", .Pais = "ES", .Zona = "Z1", .Cliente = ""})
        dal.Inserir(New clsZonas_Paises With {.Servico = "INT", .Pais = "ES", .Zona = "Z3", .Cliente = "C1"})
        ' Cliente is left Nothing here, yet the update must reach the generic row saved with an
        ' empty client rather than the C1 row.
        dal.Alterar(New clsZonas_Paises With {.Servico = "INT", .Pais = "ES", .Zona = "Z2"})

        ' The generic zone was saved with a NULL client and is found with "".
        Assert.Equal("Z2", dal.Ficha("INT", "ES", "").Zona)
        Assert.Equal("Z3", dal.Ficha("INT", "ES", "C1").Zona)
        ' The NULL client sorts before C1.
        Assert.Equal({Nothing, "C1"}, dal.Lista().Select(Function(z) z.Cliente))
        ' Deleting with an empty client removes only the generic row and leaves C1's.
        dal.Eliminar("INT", "ES", "")
        Assert.Null(dal.Ficha("INT", "ES", ""))
        Assert.Single(dal.Lista())
    End Sub

    <Fact>
    Public Sub ZonePricesByWeight()
        Dim dal = dalZonas_Precos.GetInstance()
        dal.Inserir(New clsZonas_Precos With {.Servico = "24H", .Zona = "Z1", .Peso = 1, .Preco_E = 5, .Preco_R = 4})
        dal.Inserir(New clsZonas_Precos With {.Servico = "24H", .Zona = "Z1", .Peso = 2.5D, .Preco_E = 7.5D, .Preco_R = 6})
        ' Inserted with Cliente unset and updated with Cliente as an empty string, the update
        ' still hits the 2.5 kg row, because both forms mean the generic row.
        dal.Alterar(New clsZonas_Precos With {.Servico = "24H", .Zona = "Z1", .Cliente = "", .Peso = 2.5D, .Preco_E = 8, .Preco_R = 6.5D})

        ' The two empty strings select the generic row, and the weight completes the key.
        Assert.Equal(8D, dal.Ficha("24H", "Z1", "", "", 2.5D).Preco_E)
        ' Lista orders by weight.
        Assert.Equal({1D, 2.5D}, dal.Lista().Select(Function(p) p.Peso))
        dal.Eliminar("24H", "Z1", "", "", 1)
        Assert.Null(dal.Ficha("24H", "Z1", "", "", 1))
        Assert.Single(dal.Lista())
    End Sub

    <Fact>
    Public Sub ZonePricesPerKg()
        Dim dal = dalZona_Preco_KG.GetInstance()
        dal.Inserir(New clsZona_Preco_KG With {.Servico = "24H", .Zona = "Z1", .Preco_E = 0.5D, .Preco_R = 0.4D})
        dal.Inserir(New clsZona_Preco_KG With {.Servico = "24H", .Zona = "Z1", .Cliente = "C1", .Pacote = "CX", .Preco_E = 0.3D})
        ' With client and package left unset, this update reaches the generic row rather than the
        ' C1 CX one.
        dal.Alterar(New clsZona_Preco_KG With {.Servico = "24H", .Zona = "Z1", .Preco_E = 0.6D, .Preco_R = 0.45D})

        ' Saved with NULL client and package, found with "".
        Assert.Equal(0.45D, dal.Ficha("24H", "Z1", "", "").Preco_R)
        Assert.Equal(0.3D, dal.Ficha("24H", "Z1", "C1", "CX").Preco_E)
        Assert.Equal(2, dal.Lista().Count)
        dal.Eliminar("24H", "Z1", "C1", "CX")
        ' Deleting the C1 CX row leaves only the generic row.
        Assert.Equal({"24H"}, dal.Lista().Select(Function(k) k.Servico))
    End Sub

    <Fact>
    Public Sub ZoneClientLinks()
        Dim dal = dalZona_Clientes.GetInstance()
        dal.Inserir(New clsZona_Clientes With {.Zona = "Z2", .Cliente = "C1"})
        dal.Inserir(New clsZona_Clientes With {.Zona = "Z2", .Cliente = "C2"})
        ' Alterar moves C2 from Z2 to Z1.
        dal.Alterar(New clsZona_Clientes With {.Zona = "Z1", .Cliente = "C2"})

        ' C2, now in Z1, is listed before C1 in Z2.
        Assert.Equal({"C2", "C1"}, dal.Lista().Select(Function(z) z.Cliente))
        ' Ficha takes no key and returns the first row, which is C2's Z1 link.
        Assert.Equal("Z1", dal.Ficha().Zona)
        ' Eliminar with no key removes every link, so both the list and Ficha come back empty.
        dal.Eliminar()
        Assert.Empty(dal.Lista())
        Assert.Null(dal.Ficha())
    End Sub
End Class

Public Class TiposTests

    Public Sub New()
        ' Servico_Pacotes and Mencad are cleared here as well, since tests in this class fill
        ' them.
        Sql("DELETE FROM Pesos", "DELETE FROM Tipos_Pacote", "DELETE FROM Tipos_Servico", "DELETE FROM TiposDestinatario",
            "DELETE FROM Servico_Pacotes", "DELETE FROM Mencad")
    End Sub

    <Fact>
    Public Sub WeightBracketsPerServiceAndPackage()
        Dim dal = dalPesos.GetInstance()
        dal.Inserir(New clsPesos With {.Servico = "24H", .Pacote = "CX", .Peso = 2.5D})
        ' No package is given, so this bracket is stored with a NULL package.
        dal.Inserir(New clsPesos With {.Servico = "24H", .Peso = 10})
        ' Alterar with unchanged values must not add a row, so the count stays 2.
        dal.Alterar(New clsPesos With {.Servico = "24H", .Pacote = "CX", .Peso = 2.5D})

        Assert.Equal(2.5D, dal.Ficha("24H", "CX", 2.5D).Peso)
        ' An empty package finds the bracket saved without one, and its Pacote reads back as
        ' Nothing.
        Assert.Null(dal.Ficha("24H", "", 10).Pacote)
        Assert.Equal(2, dal.Lista().Count)
        dal.Eliminar("24H", "", 10)
        Assert.Null(dal.Ficha("24H", "", 10))
        Assert.Single(dal.Lista())
    End Sub

    <Fact>
    Public Sub PackageTypes()
        Dim dal = dalTipos_Pacote.GetInstance()
        dal.Inserir(New clsTipos_Pacote With {.Pacote = "CX", .Descricao = "Caixa", .Codigo_UPS = "02"})
        dal.Inserir(New clsTipos_Pacote With {.Pacote = "EV", .Descricao = "Envelope"})
        ' Alterar fills in the code the Envelope row was inserted without.
        dal.Alterar(New clsTipos_Pacote With {.Pacote = "EV", .Descricao = "Envelope", .Codigo_UPS = "01"})

        Assert.Equal("01", dal.Ficha("EV").Codigo_UPS)
        Assert.Equal({"CX", "EV"}, dal.Lista().Select(Function(t) t.Pacote))
        ' Lista_2 returns the same rows as a DataTable.
        Assert.Equal(2, dal.Lista_2().Rows.Count)
        dal.Eliminar("CX")
        Assert.Null(dal.Ficha("CX"))
    End Sub

    <Fact>
    Public Sub ServiceTypes()
        Dim dal = dalTipo_Servico.GetInstance()
        dal.Inserir(New clsTipo_Servico With {.Tipo = "N", .Descricao = "Nacional"})
        dal.Inserir(New clsTipo_Servico With {.Tipo = "I", .Descricao = "Internacional"})
        dal.Alterar(New clsTipo_Servico With {.Tipo = "N", .Descricao = "Nacional continente"})

        Assert.Equal("Nacional continente", dal.Ficha("N"c).Descricao)
        Assert.Equal({"I", "N"}, dal.Lista().Select(Function(t) t.Tipo))
        Assert.Equal(2, dal.Lista_2().Rows.Count)
        dal.Eliminar("I"c)
        Assert.Null(dal.Ficha("I"c))
    End Sub

    <Fact>
    Public Sub RecipientTypes()
        Dim dal = dalTiposDestinatario.GetInstance()
        dal.Inserir(New clsTiposDestinatario With {.TipoDestinatario = "P", .Descricao = "Particular"})
        dal.Inserir(New clsTiposDestinatario With {.TipoDestinatario = "E", .Descricao = "Empresa"})
        dal.Alterar(New clsTiposDestinatario With {.TipoDestinatario = "E", .Descricao = "Empresa ou loja"})

        ' Lista and Ficha call the same procedure, with no value and with one.
        Assert.Equal("Empresa ou loja", dal.Ficha("E"c).Descricao)
        ' Ordered by code, E before P.
        Assert.Equal({"E", "P"}, dal.Lista().Select(Function(t) t.TipoDestinatario))
        dal.Eliminar("P"c)
        Assert.Null(dal.Ficha("P"c))
        Assert.Single(dal.Lista())
    End Sub

    <Fact>
    Public Sub PackageTypesOfAService()
        Dim dal = dalServico_Pacotes.GetInstance()
        dal.Inserir(New clsServico_Pacotes With {.Servico = "24H", .Pacotes = "CX"})
        dal.Inserir(New clsServico_Pacotes With {.Servico = "24H", .Pacotes = "EV"})
        ' Alterar with the same service and package leaves the row as it is; the count stays two.
        dal.Alterar(New clsServico_Pacotes With {.Servico = "24H", .Pacotes = "EV"})

        Assert.Equal("EV", dal.Ficha("24H", "EV").Pacotes)
        Assert.Equal({"CX", "EV"}, dal.Lista().Select(Function(s) s.Pacotes))
        dal.Eliminar("24H", "CX")
        Assert.Null(dal.Ficha("24H", "CX"))
        Assert.Single(dal.Lista())
    End Sub

    <Fact>
    Public Sub MencadTable()
        Dim dal = dalMencad.GetInstance()
        dal.Inserir(New clsMencad With {.Pais = "PT", .Codigo_Postal = "1000", .Procedencia = "LIS", .Zona = "Z1", .Terminal = "T1"})
        dal.Inserir(New clsMencad With {.Pais = "PT", .Codigo_Postal = "4000", .Procedencia = "OPO", .Zona = "Z1"})
        ' The update finds the row by country and postcode, and changes its zone and terminal.
        dal.Alterar(New clsMencad With {.Pais = "PT", .Codigo_Postal = "4000", .Procedencia = "OPO", .Zona = "Z2", .Terminal = "T2"})

        ' Lista and Ficha call the same procedure, with no values and with two.
        Assert.Equal("T2", dal.Ficha("PT", "4000").Terminal)
        ' Ordered by postcode.
        Assert.Equal({"1000", "4000"}, dal.Lista().Select(Function(m) m.Codigo_Postal))
        dal.Eliminar("PT", "1000")
        Assert.Null(dal.Ficha("PT", "1000"))
        Assert.Single(dal.Lista())
    End Sub
End Class

Public Class EstadosTests

    Public Sub New()
        Sql("DELETE FROM Estados", "DELETE FROM Incidencias", "DELETE FROM Series")
    End Sub

    <Fact>
    Public Sub DeliveryStatuses()
        Dim dal = dalEstados.GetInstance()
        dal.Inserir(New clsEstados With {.Estado = "Entregue"})
        dal.Inserir(New clsEstados With {.Estado = "Em distribuição"})
        dal.Inserir(New clsEstados With {.Estado = "Armazém"})
        ' Alterar with only the name leaves the row in place; the PDA and Interno flags are then
        ' set by SQL.
        dal.Alterar(New clsEstados With {.Estado = "Armazém"})
        Sql("UPDATE Estados SET PDA = 1 WHERE Estado <> 'Armazém'", "UPDATE Estados SET Interno = 1 WHERE Estado = 'Armazém'")

        Assert.Equal("Entregue", dal.Ficha("Entregue").Estado)
        Assert.Equal(3, dal.Lista().Count)
        ' ListaPDAs keeps the states with PDA set, sorted by name, so Em distribuição comes before
        ' Entregue.
        Assert.Equal({"Em distribuição", "Entregue"}, dal.ListaPDAs().Select(Function(e) e.Estado))
        ' ListaEstadosInternos keeps only the state with Interno set.
        Assert.Equal({"Armazém"}, dal.ListaEstadosInternos().Select(Function(e) e.Estado))
        dal.Eliminar("Entregue")
        Assert.Null(dal.Ficha("Entregue"))
    End Sub

    <Fact>
    Public Sub IncidentTypes()
        Sql("INSERT INTO Incidencias (Tipo, Estado, Descricao) VALUES ('P', 'AUS', 'Ausente'), ('P', 'MOR', 'Morada errada'), ('R', 'REC', 'Recusado')")
        Dim dal = dalEstados.GetInstance()
        ' The incidence type filter is expected to map Proc to rows of Tipo P and Devolucao to
        ' rows of Tipo R.
        Assert.Equal({"Ausente", "Morada errada"}, dal.ListaIncidencias(TiposIncidencia.Proc).Select(Function(i) i.Descricao))
        Assert.Equal({"REC"}, dal.ListaIncidencias(TiposIncidencia.Devolucao).Select(Function(i) i.Estado))
    End Sub

    <Fact>
    Public Sub NumberingSeries()
        Dim dal = dalSeries.GetInstance()
        dal.Inserir(New clsSeries With {.Serie = "A", .Descricao = "Série A", .Por_Defeito = True})
        dal.Inserir(New clsSeries With {.Serie = "B", .Descricao = "Série B"})
        ' Making B the default is expected to clear A's flag, leaving a single default series.
        dal.Alterar(New clsSeries With {.Serie = "B", .Descricao = "Série B", .Por_Defeito = True})

        Assert.True(dal.Ficha("B").Por_Defeito)
        Assert.Equal({"B"}, dal.Lista().Where(Function(s) s.Por_Defeito).Select(Function(s) s.Serie))
        dal.Eliminar("A")
        Assert.Null(dal.Ficha("A"))
        ' With A deleted, only B remains.
        Assert.Single(dal.Lista())
    End Sub
End Class
