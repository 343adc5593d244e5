Imports MySqlConnector

Public Class ServicosTests

    ''' <summary>
    ''' Empties every table these tests write to, from services, zones and prices to client
    ''' overrides and waybills. xUnit builds a new instance for each test, so every test starts from
    ''' the same empty state.
    ''' </summary>
    Public Sub New()
        Sql("DELETE FROM Servicos", "DELETE FROM Servicos_Zonas", "DELETE FROM Servicos_Zonas_Paises", "DELETE FROM Servicos_Zonas_CodigosPostais",
            "DELETE FROM Servico_Pacotes", "DELETE FROM Pesos", "DELETE FROM Servicos_CustosAdicionais", "DELETE FROM Servicos_TiposVolumesExtras",
            "DELETE FROM Clientes_CustosAdicionais", "DELETE FROM Clientes_TiposVolumesExtras", "DELETE FROM Clientes_Volumetria",
            "DELETE FROM Zonas_Paises", "DELETE FROM Zonas_Precos", "DELETE FROM Zona_Preco_KG", "DELETE FROM ModosFaturacao",
            "DELETE FROM CustosAdicionais", "DELETE FROM Tipos_Pacote", "DELETE FROM Cartas_Porte", "DELETE FROM Cartas_Porte_Pacotes")
    End Sub

    ''' <summary>
    ''' Builds an unsaved service. Every service here gets a conversion of 200, and the volumetric
    ''' weights asserted below equal length × width × height × 200 / 1,000,000 (for example 30 × 30
    ''' × 30 gives 5.4).
    ''' </summary>
    Private Shared Function Servico(codigo As String, nome As String, Optional ativo As Boolean = True) As clsServicos
        Return New clsServicos With {.Servico = codigo, .Nome = nome, .Ativo = ativo, .Conversao = 200, .Empresa = "UPS", .ModoFaturacao = 1}
    End Function

    ''' <summary>A service with zone Z1 (Portugal, Spain) and package PK priced 5 to 1 kg and 8 to 5 kg, 1.5 a kilo beyond.</summary>
    Private Shared Function ServicoComPrecos(dal As dalServicos) As ServicoZona
        ' Package PK gets weight steps of 1 and 5 kg, the same weights the price rows below are
        ' keyed on.
        dal.Inserir(Servico("24H", "Expresso 24h"))
        dal.GravarServicoPacotePesos(New ServicoPacotesPesos With {.Servico = "24H", .Pacote = "PK", .Pesos = New List(Of Decimal) From {1, 5}})
        Dim zona As New ServicoZona With {.Servico = "24H", .Tipo = "N", .Zona = "Z1",
            .Paises = New List(Of clsPaises) From {New clsPaises With {.Pais = "PT"}, New clsPaises With {.Pais = "ES"}}}
        dal.GravarServicoZona(zona)
        ' In the general table (Cliente NULL), E and R are 5 and 6 at the 1 kg step and 8 and 9 at
        ' the 5 kg step; beyond the last step, E costs 1.5 a kilo.
        Sql("INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco_E, Preco_R) VALUES ('24H', 'Z1', NULL, 'PK', 1, 5, 6), ('24H', 'Z1', NULL, 'PK', 5, 8, 9)",
            "INSERT INTO Zona_Preco_KG (Servico, Zona, Cliente, Pacote, Preco_E) VALUES ('24H', 'Z1', NULL, 'PK', 1.5)")
        Return zona
    End Function

    <Fact>
    Public Sub ManageServices()
        Dim dal = dalServicos.GetInstance()
        dal.Inserir(Servico("24H", "Expresso 24h"))
        dal.Inserir(Servico("INT", "Internacional"))
        Dim int = Servico("INT", "Internacional Plus")
        int.Peso_Max = 30.5D
        int.Entrega_Sabado = True
        int.CustosAdicionais = New List(Of ServicoCustoAdicional) From {New ServicoCustoAdicional With {.CustoAdicional = "SAB", .Valor = 4.5D}}
        ' Alterar writes the whole record, so the new name, maximum weight, Saturday flag and
        ' additional-cost list all come back from Ficha, while 24H keeps its name.
        dal.Alterar(int)

        Dim ficha = dal.Ficha("INT")
        Assert.Equal("Internacional Plus", ficha.Nome)
        Assert.Equal(30.5D, ficha.Peso_Max)
        Assert.True(ficha.Entrega_Sabado)
        Assert.Equal(4.5D, ficha.CustosAdicionais.Single().Valor)
        Assert.Equal("Expresso 24h", dal.Ficha("24H").Nome)

        ' Once the service is deleted, Ficha gives Nothing for that code rather than throwing.
        dal.Eliminar("INT")
        Assert.Null(dal.Ficha("INT"))
        ' A service with no code is refused.
        Assert.ThrowsAny(Of Exception)(Sub() dal.Inserir(Servico("", "Sem código")))
    End Sub

    <Fact>
    Public Sub TextKeepsXmlCharacters()
        Dim dal = dalServicos.GetInstance()
        ' Name and description hold &, < and >, the characters that must come through a
        ' read-and-save round trip unchanged.
        Dim carga = Servico("48H", "Carga & Volumes")
        carga.Descricao = "Sul & Ilhas <48h>"
        dal.Inserir(carga)
        ' Saved again as read back, the text is not escaped twice.
        dal.Alterar(dal.Ficha("48H"))
        Dim ficha = dal.Ficha("48H")
        Assert.Equal("Carga & Volumes", ficha.Nome)
        Assert.Equal("Sul & Ilhas <48h>", ficha.Descricao)
    End Sub

    <Fact>
    Public Sub ListServices()
        Dim dal As New dalServicos()
        dal.Inserir(Servico("24H", "Expresso 24h"))
        ' 48H is inactive, so ListaAtivos and ListaAtivosETiposDeVolumes leave it out, while
        ' Lista, Lista_2 and Pesquisa_Nome still return it.
        dal.Inserir(Servico("48H", "Normal 48h", False))
        Dim taxa = Servico("INT", "Internacional")
        ' Only INT has Empresa DHL and a ServicoTaxa, so it alone comes back from Lista("DHL") and
        ' from getServicosTaxas.
        taxa.Empresa = "DHL"
        taxa.ServicoTaxa = "TXI"
        dal.Inserir(taxa)
        dal.GravarServicoTipoVolumeExtra(New ServicoTipoVolumeExtra With {.Novo = True, .Servico = "24H", .TipoVolume = "PAL", .TipoVolumeBase = "PK", .Valor = 12})

        ' The plain list is ordered by name (Expresso, Internacional, Normal), not by code.
        Assert.Equal({"Expresso 24h", "Internacional", "Normal 48h"}, dal.Lista().Select(Function(s) s.Nome))
        Assert.Equal(3, dal.Lista_2().Count)
        Assert.Equal({"INT"}, dal.Lista("DHL").Select(Function(s) s.Servico))
        Assert.Equal({"24H", "INT"}, dal.ListaAtivos().Select(Function(s) s.Servico))
        Dim ativos = dal.ListaAtivosETiposDeVolumes()
        Assert.Equal("PAL", ativos.First(Function(s) s.Servico = "24H").TiposVolumesDisponiveis.Single().Pacote)
        Assert.Equal("Normal 48h", dal.Pesquisa_Nome("48H").Nome)
        Assert.Equal({"INT"}, dal.getServicosTaxas().Select(Function(s) s.Codigo))

        ' The call asks for page 1 of 2 rows, sorted on Nome with False giving descending order,
        ' keeping names that contain ("cn") "h". Only Expresso 24h and Normal 48h match, so
        ' records is 2, total pages is 1, and Normal comes before Expresso.
        Dim pagina = dal.Lista(1, 2, "Nome", False, "Nome", "h", "cn")
        Assert.Equal(2, pagina.records)
        Assert.Equal(1, pagina.total)
        Assert.Equal({"Normal 48h", "Expresso 24h"}, CType(pagina.rows, List(Of clsServicos)).Select(Function(s) s.Nome))
        ' A column that the table does not have is refused.
        Assert.ThrowsAny(Of Exception)(Sub() dal.Lista(1, 2, "Nome; DROP TABLE Servicos", True, "", "", ""))
    End Sub

    <Fact>
    Public Sub ServicesForARouteOrAClient()
        Dim dal = dalServicos.GetInstance()
        ' 24H covers PT and ES in zone Z1. INT, added next, covers FR, but only postal code 75001.
        ServicoComPrecos(dal)
        dal.Inserir(Servico("INT", "Internacional"))
        dal.GravarServicoZona(New ServicoZona With {.Servico = "INT", .Tipo = "I", .Zona = "Z2",
            .Paises = New List(Of clsPaises) From {New clsPaises With {.Pais = "FR"}}, .CodigosPostais = New List(Of String) From {"75001"}})
        ' This zone row belongs to client C1 alone, putting ES into zone Z9 of INT. It shows up
        ' only when C1 is asked for.
        Sql("INSERT INTO Zonas_Paises (Servico, Pais, Cliente, Zona) VALUES ('INT', 'ES', 'C1', 'Z9')")

        ' From PT 1000 to FR 75001 only INT serves the route, since 24H has no FR. For FR 13000
        ' even INT drops out, so the list is empty.
        Assert.Equal({"INT"}, dal.ServicosPaisCodigoPostal("PT", "FR", Nothing, "1000", "75001", Nothing).Select(Function(s) s.Servico))
        Assert.Empty(dal.ServicosPaisCodigoPostal("PT", "FR", Nothing, "1000", "13000", Nothing))
        ' The service the caller holds stays among them.
        Assert.Equal({"24H"}, dal.ServicosPaisCodigoPostal("PT", "FR", Nothing, "1000", "13000", "24H").Select(Function(s) s.Servico))

        ' With no client, ES is served only through 24H's general zone. For C1, both the general
        ' Z1 and the client's own Z9 come back.
        Assert.Equal({"24H"}, dal.Servico_Pais("ES", Nothing).Rows.Cast(Of DataRow).Select(Function(r) r("Servico")))
        Dim cliente = dal.Servico_Pais("ES", "C1").Rows.Cast(Of DataRow)
        Assert.Equal({"Z1", "Z9"}, cliente.Select(Function(r) r("Zona")))
    End Sub

    <Fact>
    Public Sub ConfigureAService()
        Dim dal = dalServicos.GetInstance()
        dal.Inserir(Servico("24H", "Expresso 24h"))
        Dim pacote As New ServicoPacotesPesos With {.Servico = "24H", .Pacote = "PK", .Pesos = New List(Of Decimal) From {1, 5, 10}}
        ' The same pacote object is saved, changed and saved again. After the second save its
        ' weights are only 1 and 5, so a save replaces the weight list. pacote.ServicoPacote is
        ' read later, so the save must fill it in on the object.
        dal.GravarServicoPacotePesos(pacote)
        dal.GravarServicoPacotePesos(New ServicoPacotesPesos With {.Servico = "24H", .Pacote = "EN", .Pesos = New List(Of Decimal) From {0.5D}})
        pacote.Pesos.Remove(10)
        dal.GravarServicoPacotePesos(pacote)
        Dim zona As New ServicoZona With {.Servico = "24H", .Tipo = "N", .Zona = "Z1",
            .Paises = New List(Of clsPaises) From {New clsPaises With {.Pais = "PT"}}, .CodigosPostais = New List(Of String) From {"1000", "2000"}}
        dal.GravarServicoZona(zona)
        Dim ilhas As New ServicoZona With {.Servico = "24H", .Tipo = "N", .Zona = "Z2"}
        ' Z2 has no countries or postal codes and is saved only to be deleted further down.
        dal.GravarServicoZona(ilhas)
        dal.GravarServicoTipoVolumeExtra(New ServicoTipoVolumeExtra With {.Novo = True, .Servico = "24H", .TipoVolume = "PAL", .TipoVolumeBase = "PK", .Valor = 12})
        dal.GravarServicoTipoVolumeExtra(New ServicoTipoVolumeExtra With {.Novo = True, .Servico = "24H", .TipoVolume = "SAC", .Valor = 2})
        ' Novo = True inserts a row, while this call without Novo updates PAL's value from 12 to
        ' 15. That is why the card shows 15 and 2, not three rows.
        dal.GravarServicoTipoVolumeExtra(New ServicoTipoVolumeExtra With {.Servico = "24H", .TipoVolume = "PAL", .TipoVolumeBase = "PK", .Valor = 15})

        Dim ficha = dal.Ficha("24H")
        ' Packages come back ordered by code, EN before PK, whatever order they were saved in.
        Assert.Equal({"EN", "PK"}, ficha.Pacotes.Select(Function(p) p.Pacote))
        Assert.Equal({1D, 5D}, ficha.Pacotes.Single(Function(p) p.ServicoPacote = pacote.ServicoPacote).Pesos)
        Assert.Equal({"1000", "2000"}, ficha.Zonas.Single(Function(z) z.ServicoZona = zona.ServicoZona).CodigosPostais)
        Assert.Equal("PT", ficha.Zonas.First().Paises.Single().Pais)
        Assert.Equal({15D, 2D}, ficha.TipoVolumesExtras.Select(Function(e) e.Valor))

        dal.deleteServicoPacote(pacote.ServicoPacote)
        dal.deleteServicoZona(ilhas.ServicoZona)
        ' Removing an extra volume type is keyed by service and TipoVolume only, so the other
        ' fields are left empty.
        dal.EliminarServicoTipoVolumeExtra(New ServicoTipoVolumeExtra With {.Servico = "24H", .TipoVolume = "SAC"})
        ficha = dal.Ficha("24H")
        Assert.Equal({"EN"}, ficha.Pacotes.Select(Function(p) p.Pacote))
        Assert.Equal({"Z1"}, ficha.Zonas.Select(Function(z) z.Zona))
        Assert.Equal({"PAL"}, ficha.TipoVolumesExtras.Select(Function(e) e.TipoVolume))

        ' Client zones, billing modes and additional costs go in as plain SQL.
        ' getServicoClientesZonas("24H") must return C1 and C2 and skip C3, whose row is for INT.
        Sql("INSERT INTO Zonas_Paises (Servico, Pais, Cliente, Zona) VALUES ('24H', 'PT', 'C1', 'Z1'), ('24H', 'ES', 'C2', 'Z2'), ('INT', 'ES', 'C3', 'Z2')",
            "INSERT INTO ModosFaturacao (ModoFaturacao, Descricao) VALUES (1, 'Por envio'), (2, 'Mensal')",
            "INSERT INTO CustosAdicionais (CustoAdicional, Descricao) VALUES ('SAB', 'Sábado'), ('SEG', 'Seguro')")
        Assert.Equal({"C1", "C2"}, dal.getServicoClientesZonas("24H").Select(Function(z) z.Cliente))
        ' Billing modes come back in key order 1, 2, not alphabetically by description.
        Assert.Equal({"Por envio", "Mensal"}, dal.getModosFaturacao().Select(Function(m) m.Descricao))
        Assert.Equal({"SAB", "SEG"}, dal.getCustosAdicionais().Select(Function(c) c.CustoAdicional))
    End Sub

    <Fact>
    Public Sub ClientsPriceTables()
        Dim dal = dalServicos.GetInstance()
        ServicoComPrecos(dal)
        Dim s = dal.Ficha("24H")
        ' The service gets SAB 4 and SEG 2, so the client table read next starts from these costs.
        s.CustosAdicionais = New List(Of ServicoCustoAdicional) From {
            New ServicoCustoAdicional With {.CustoAdicional = "SAB", .Valor = 4}, New ServicoCustoAdicional With {.CustoAdicional = "SEG", .Valor = 2}}
        dal.Alterar(s)

        ' C1 has no prices of its own yet, so the table comes from the general ones: 5 and 8 for
        ' the two steps, 1.5 a kilo beyond, and no client volumetric value.
        Dim precos = dal.getServicoPesosECustosAdicionais("24H", "C1")
        Dim pk = precos.Tipos.Single().Zonas.Single().Pacotes.Single()
        Assert.Equal({5D, 8D}, pk.Pesos.Select(Function(p) p.Valor))
        Assert.Equal(1.5D, pk.PrecoAdicional)
        Assert.Null(precos.Volumetria)
        precos.Cliente = "C1"
        precos.Servico = "24H"
        pk.Pesos(0).Valor = 4
        precos.CustosAdicionais(0).Valor = 3
        precos.Volumetria = 250
        ' Saving writes C1's own rows (prices 4 and 8, SAB 3, SEG 2, volumetric 250). Read without
        ' a client, the general table still has 5 at 1 kg.
        dal.gravarServicoClientePesosECustosAdicionaisPrecos(precos, "ana")

        precos = dal.getServicoPesosECustosAdicionais("24H", "C1")
        Assert.Equal({4D, 8D}, precos.Tipos.Single().Zonas.Single().Pacotes.Single().Pesos.Select(Function(p) p.Valor))
        Assert.Equal({3D, 2D}, precos.CustosAdicionais.Select(Function(c) c.Valor))
        Assert.Equal(250D, precos.Volumetria.Value)
        Assert.Equal(5D, dal.getServicoPesosECustosAdicionais("24H", Nothing).Tipos(0).Zonas(0).Pacotes(0).Pesos(0).Valor)

        ' The new SAB value goes to every client of 24H, so C1's 3 becomes 3.5.
        dal.AlterarCustoAdicionalValorTodosClientes("24H", "SAB", 3.5D, "rui")
        Assert.Equal(3.5D, dal.getServicoPesosECustosAdicionais("24H", "C1").CustosAdicionais(0).Valor)

        ' Copies C1's 24H table to C2. The 10 raises the prices by 10%, so 4 and 8 become 4.4 and
        ' 8.8 (rounded to two places for the comparison), while SAB 3.5 is copied as it is.
        dal.CopiarTabelas("C1", "C2", New List(Of String) From {"24H"}, True, 0, 10, False, True, True, True, False)
        Dim copia = dal.getServicoPesosECustosAdicionais("24H", "C2")
        Assert.Equal({4.4D, 8.8D}, copia.Tipos(0).Zonas(0).Pacotes(0).Pesos.Select(Function(p) Math.Round(p.Valor, 2)))
        Assert.Equal(3.5D, copia.CustosAdicionais(0).Valor)

        ' The DataSet is disposed by Using. Its first table lists C2's weight steps, 1 and 5.
        Using tabela = dal.getEmpresaClienteTabelaPrecos("C2", New List(Of String) From {"24H"}, "E")
            Assert.Equal({1D, 5D}, tabela.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Peso"))))
        End Using
    End Sub

    <Fact>
    Public Sub SavingAClientsTableKeepsItsImportPrices()
        Dim dal = dalServicos.GetInstance()
        ServicoComPrecos(dal)
        ' C1 gets its own rows with no Preco_R, plus 2 a kilo beyond for R. Alterar then puts 19
        ' into Preco_R at the 5 kg step.
        Sql("INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco_E) VALUES ('24H', 'Z1', 'C1', 'PK', 1, 4), ('24H', 'Z1', 'C1', 'PK', 5, 7)",
            "INSERT INTO Zona_Preco_KG (Servico, Zona, Cliente, Pacote, Preco_E, Preco_R) VALUES ('24H', 'Z1', 'C1', 'PK', 1, 2)")
        dalZonas_Precos.GetInstance().Alterar(New clsZonas_Precos With {.Servico = "24H", .Zona = "Z1", .Cliente = "C1", .Pacote = "PK", .Peso = 5, .Preco_E = 7, .Preco_R = 19})

        Dim precos = dal.getServicoPesosECustosAdicionais("24H", "C1")
        precos.Cliente = "C1"
        precos.Servico = "24H"
        ' Saving the table as read back must keep that 19. A 3 kg parcel falls in the 5 kg step
        ' and costs 19, and 7 kg costs 19 + (7 − 5) × 2 = 23.
        dal.gravarServicoClientePesosECustosAdicionaisPrecos(precos, "ana")
        Assert.Equal(19D, dal.Ver_Preco("C1", "24H", "PT", "PK", 3, "R"))
        Assert.Equal(23D, dal.Ver_Preco("C1", "24H", "PT", "PK", 7, "R"))
    End Sub

    <Fact>
    Public Sub CopyAClientsDiscounts()
        Sql("DELETE FROM Utilizadores", "INSERT INTO Utilizadores (Username, Nome, Desconto_Taxa_Combustivel, Desconto_Seguro_Nacional) VALUES ('C1', 'Um', 5, 5), ('C2', 'Dois', 0, 0)")
        dalServicos.GetInstance().CopiarTabelas("C1", "C2", New List(Of String) From {"24H"}, False, 0, 0, False, False, False, False, True)
        Dim c2 = dalUtilizadores.GetInstance().Ficha("C2")
        Assert.Equal(5D, c2.Desconto_Taxa_Combustivel)
        Assert.Equal(5D, c2.Desconto_Seguro_Nacional)
    End Sub

    <Fact>
    Public Sub PriceAShipment()
        Dim dal = dalServicos.GetInstance()
        ServicoComPrecos(dal)
        dal.Inserir(Servico("ECO", "Económico"))
        Sql("INSERT INTO Zonas_Paises (Servico, Pais, Cliente, Zona) VALUES ('ECO', 'PT', NULL, 'Z5')",
            "INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco_E) VALUES ('ECO', 'Z5', NULL, 'PK', 10, 7), ('24H', 'Z1', 'C1', 'PK', 5, 6)",
            "INSERT INTO Clientes_Volumetria (Cliente, Servico, Valor) VALUES ('C1', 'ECO', 300)")

        ' 3 kg falls in the 5 kg step, giving 8 for E and 9 for R. 7 kg is past the last step: 8 +
        ' (7 − 5) × 1.5 = 11. C1's own 5 kg row gives 6.
        Assert.Equal(8D, dal.Ver_Preco(Nothing, "24H", "PT", "PK", 3, "E"))
        Assert.Equal(9D, dal.Ver_Preco(Nothing, "24H", "PT", "PK", 3, "R"))
        Assert.Equal(11D, dal.Ver_Preco(Nothing, "24H", "PT", "PK", 7, "E"))
        Assert.Equal(6D, dal.Ver_Preco("C1", "24H", "PT", "PK", 3, "E"))
        ' A country that no zone covers has no price.
        Assert.Equal(0D, dal.Ver_Preco(Nothing, "24H", "FR", "PK", 3, "E"))

        ' Boxes of 30 × 30 × 30 at conversion 200 weigh 27000 × 200 / 1,000,000 = 5.4 kg. That is
        ' more than the 2 kg given, and the 24H row reports this weight.
        Dim precos = dal.ver_Precos(Nothing, "PT", "PK", 2, 30, 30, 30, 1)
        Assert.Equal({"ECO", "24H"}, precos.Rows.Cast(Of DataRow).Select(Function(r) r("Servico")))
        Assert.Equal(5.4D, CDec(precos.Rows(1)("Peso")))

        ' C1 gets 200 for 24H, from the service, and its own 300 for ECO. C2 has no row of its
        ' own, so it gets ECO's 200.
        Assert.Equal({200D, 300D}, dal.getVolumetriaServico("C1", Nothing).Select(Function(v) v.Valor))
        Assert.Equal(200D, dal.getVolumetriaServico("C2", "ECO").Single().Valor)
    End Sub

    <Fact>
    Public Sub FixAWaybillsWeights()
        ' Series A and B share waybill number 1. A's boxes measure 50 × 40 × 30 and 10 × 10 × 10,
        ' and B's box is left alone to show the updates select by series.
        Sql("INSERT INTO Cartas_Porte (Carta_Porte, Serie, CartaPorte, Total_Kgs) VALUES (1, 'A', 'VA00001', 2), (1, 'B', 'VB00001', 3)",
            "INSERT INTO Cartas_Porte_Pacotes (Carta_Porte, Serie, Id_Pacote, Peso, Comprimento, Largura, Altura) VALUES (1, 'A', 1, 1, 50, 40, 30), (1, 'A', 2, 1, 10, 10, 10), (1, 'B', 1, 3, 10, 10, 10)")
        Dim dal = dalServicos.GetInstance()
        ' After these two calls, A's total is 12.2 with volumetric value 200. Each of its boxes
        ' weighs 6.1, with volumetric weights of 60000 × 200 / 1,000,000 = 12 and 1000 × 200 /
        ' 1,000,000 = 0.2.
        dal.UpdateValorVolumetria(200, "VA00001", 12.2D)
        dal.UpdateValorPesoCPPacotes("A", "1", 6.1D)

        Assert.Equal("12.200 200.0000", Ler("SELECT CONCAT(Total_Kgs, ' ', Volumetria) FROM Cartas_Porte WHERE Serie = 'A'"))
        Assert.Equal("6.100 12.000,6.100 0.200", Ler("SELECT GROUP_CONCAT(Peso, ' ', PesoV ORDER BY Id_Pacote) FROM Cartas_Porte_Pacotes WHERE Serie = 'A'"))
        ' The waybill of series B with the same number stays as it was.
        Assert.Equal("3.000 3.000 0.000", Ler("SELECT CONCAT(c.Total_Kgs, ' ', p.Peso, ' ', p.PesoV) FROM Cartas_Porte c JOIN Cartas_Porte_Pacotes p ON p.Carta_Porte = c.Carta_Porte AND p.Serie = c.Serie WHERE c.Serie = 'B'"))
    End Sub

    ''' <summary>The waybills' own lookups come with their area: until then, plain SQL reads them.</summary>
    Private Shared Function Ler(sql As String) As String
        ' Opens a connection on Cnn for each query and returns the first column of the first row
        ' as text.
        Using c As New MySqlConnection(Cnn)
            c.Open()
            Using cmd As New MySqlCommand(sql, c)
                Return CStr(cmd.ExecuteScalar())
            End Using
        End Using
    End Function
End Class
