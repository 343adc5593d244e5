''' <summary>
''' Exercises the country data layer against a real database, with xUnit building a fresh instance
''' for each test so the constructor empties the country, state and service-zone tables first. A
''' test writes rows through dalPaises or raw SQL, then checks what the read methods return.
''' Countries are keyed by code and listed by name. A service reaches a country only through a
''' Servicos_Zonas_Paises link to one of its zones. The last two tests cover the VAT rule table and
''' the Seguranca hash and encryption helpers.
''' </summary>
Public Class PaisesTests

    Public Sub New()
        Sql("DELETE FROM Paises_Estados", "DELETE FROM Servicos_Zonas_Paises", "DELETE FROM Servicos_Zonas", "DELETE FROM Servicos", "DELETE FROM Paises")
    End Sub

    <Fact>
    Public Sub ManageCountries()
        Dim dal As New dalPaises()
        dal.Inserir(New clsPaises With {.Pais = "PT", .Nome = "Portugal", .Factura = True, .Regra_Iva = "N", .UE = True})
        dal.Inserir(New clsPaises With {.Pais = "US", .Nome = "Estados Unidos", .Guia = True, .Regra_Iva = "E"})
        ' Alterar rewrites the row from the object: Nome becomes EUA, Regra_Iva becomes X, and UE,
        ' left False, stays False.
        dal.Alterar(New clsPaises With {.Pais = "US", .Nome = "EUA", .Guia = True, .Regra_Iva = "X"})

        Dim us = dal.Ficha("US")
        Assert.Equal("EUA", us.Nome)
        Assert.True(us.Guia)
        Assert.False(us.UE)
        Assert.Equal("X", us.Regra_Iva)
        ' Lista orders by Nome, so EUA precedes Portugal; ListaUE keeps only rows saved with UE
        ' True, here PT alone.
        Assert.Equal({"EUA", "Portugal"}, dal.Lista().Select(Function(p) p.Nome))
        Assert.Equal({"PT"}, dal.ListaUE().Select(Function(p) p.Pais))

        dal.Eliminar("US")
        Assert.Null(dal.Ficha("US"))
        ' A country with no code is refused.
        Assert.ThrowsAny(Of Exception)(Sub() dal.Inserir(New clsPaises With {.Pais = "", .Nome = "Sem código"}))
    End Sub

    <Fact>
    Public Sub ServicesOfACountryAndCountriesOfAService()
        Dim dal As New dalPaises()
        dal.Inserir(New clsPaises With {.Pais = "PT", .Nome = "Portugal"})
        dal.Inserir(New clsPaises With {.Pais = "ES", .Nome = "Espanha"})
        dal.Inserir(New clsPaises With {.Pais = "FR", .Nome = "França"})
        Sql("INSERT INTO Servicos (Servico, Nome) VALUES ('24H', 'Expresso 24h'), ('INT', 'Internacional')",
            "INSERT INTO Servicos_Zonas (ServicoZona, Servico, Tipo, Zona) VALUES (1, '24H', 'N', 'Z1'), (2, 'INT', 'I', 'Z2'), (3, 'INT', 'E', 'Z3')",
            "INSERT INTO Servicos_Zonas_Paises (ServicoZona, Pais) VALUES (1, 'PT'), (2, 'PT'), (2, 'ES'), (3, 'FR')")

        ' ES is linked only to zone 2, which belongs to INT, so it gets one service; PT is linked
        ' to zones 1 and 2 and gets 24H and INT; Nothing lists both services.
        Dim servicos = dal.Servicos("ES")
        Assert.Equal({"INT"}, servicos.Rows.Cast(Of DataRow).Select(Function(r) r("Servico")))
        Assert.Equal(2, dal.Servicos("PT").Rows.Count)
        Assert.Equal(2, dal.Servicos(Nothing).Rows.Count)

        Assert.Equal({"ES", "PT"}, dal.DisponiveisServico("INT", "I").Select(Function(p) p.Pais))
        Assert.Equal({"FR"}, dal.DisponiveisServico("INT", "E").Select(Function(p) p.Pais))
    End Sub

    <Fact>
    Public Sub StatesOfCountries()
        Sql("INSERT INTO Paises_Estados (Pais, Estado, Nome) VALUES ('US', 'NY', 'New York'), ('US', 'CA', 'California'), ('BR', 'SP', 'São Paulo')")
        Dim dal As New dalPaises()
        ' Estados filters by country and orders by state code, so CA comes before NY; with no
        ' country it returns all three rows.
        Assert.Equal({"CA", "NY"}, dal.Estados("US").Select(Function(e) e.Estado))
        Assert.Equal(3, dal.Estados().Count)
        Assert.Equal("São Paulo", dal.Estados("BR").Single().Nome)
    End Sub

    <Fact>
    Public Sub ManageVatRules()
        ' The constructor leaves Regras_Iva alone, so this test empties it itself.
        Sql("DELETE FROM Regras_Iva")
        Dim dal = dalRegras_Iva.GetInstance()
        dal.Inserir(New clsRegras_Iva With {.Codigo = "N", .Descricao = "Normal", .IVA = "23"})
        dal.Inserir(New clsRegras_Iva With {.Codigo = "I", .Descricao = "Isento", .IVA = ""})
        dal.Alterar(New clsRegras_Iva With {.Codigo = "N", .Descricao = "Taxa normal", .IVA = "23"})

        ' Ficha and Eliminar take the rule code as a Char.
        Assert.Equal("Taxa normal", dal.Ficha("N"c).Descricao)
        ' An IVA saved as an empty string reads back as Nothing.
        Assert.Null(dal.Ficha("I"c).IVA)
        Assert.Equal({"I", "N"}, dal.Lista().Select(Function(r) r.Codigo))
        dal.Eliminar("I"c)
        Assert.Null(dal.Ficha("I"c))
        Assert.Single(dal.Lista())
    End Sub

    <Fact>
    Public Sub HashAndEncryption()
        ' Hash returns the digest as hyphen-separated hex pairs; twenty pairs match the 20-byte
        ' SHA1 length.
        Assert.Equal("87-F8-ED-91-57-12-5F-FC-4D-A9-E0-6A-7B-80-11-AD-80-A5-3F-E1", Seguranca.Hash("test", "SHA1"))
        Dim cifrado = Seguranca.Encriptar("palavra-passe")
        Assert.NotEqual("palavra-passe", cifrado)
        Assert.Equal("palavra-passe", Seguranca.Desencriptar(cifrado))
        ' The two-argument Desencriptar takes the key first, and a different key must not yield
        ' the plaintext.
        Assert.NotEqual("palavra-passe", Seguranca.Desencriptar("outra chave", cifrado))
    End Sub
End Class
