''' <summary>
''' Runs the address-book DAL against the shared test database. The constructor empties the address
''' table and the country and state lookups, then seeds two countries and one state, so each test
''' starts from the same rows. Because `Sql` also points the DAL at the test database, the
''' constructor must run before any DAL call. `AddressBook` adds addresses one at a time and as a
''' list, reads them back by client, by code and by ID, edits one and deletes them. `LoadFromAnyRow`
''' maps hand-built `DataTable` rows without touching the database.
''' </summary>
Public Class EnderecosTests

    Public Sub New()
        Sql("DELETE FROM Enderecos", "DELETE FROM Paises_Estados", "DELETE FROM Paises",
            "INSERT INTO Paises (Pais, Nome) VALUES ('PT', 'Portugal'), ('US', 'EUA')", "INSERT INTO Paises_Estados (Pais, Estado, Nome) VALUES ('US', 'NY', 'New York')")
    End Sub

    <Fact>
    Public Sub AddressBook()
        Dim dal = dalEnderecos.GetInstance()
        dal.Inserir(New clsEnderecos With {.Cliente = "C1", .Codigo = "CASA", .Nome = "Ana", .Morada1 = "Rua A", .Cidade = "Lisboa", .Pais = "PT"})
        Dim id = Guid.NewGuid()
        ' The caller supplies this ID as text; it is later looked up as a `Guid` and found again
        ' by its code.
        dal.Inserir(New clsEnderecos With {.ID_Endereco = id.ToString(), .Cliente = "C1", .Codigo = "NY", .Nome = "Bob", .Pais = "US", .USA_Estado = "NY"})
        ' The items carry no client of their own; the list call is expected to give every one of
        ' them `C2`.
        dal.Inserir_Lista(New List(Of clsEnderecos) From {New clsEnderecos With {.Codigo = "L1", .Nome = "Rui"}, New clsEnderecos With {.Codigo = "L2", .Nome = "Eva"}}, "C2")

        Assert.Equal({"CASA", "NY"}, dal.Lista("C1").Select(Function(e) e.Codigo))
        ' The country and state names are expected to come from the rows the constructor seeded,
        ' and `CASA` is expected to come before `NY`.
        Assert.Equal({"Portugal", "EUA"}, dal.Lista("C1").Select(Function(e) e.PaisNome))
        Assert.Equal("New York", dal.Lista("C1")(1).EstadoNome)
        ' Sorted before comparing, because the order of `C2`'s addresses isn't asserted.
        Assert.Equal({"Eva", "Rui"}, dal.Lista("C2").Select(Function(e) e.Nome).OrderBy(Function(n) n))
        Dim casa = dal.Ficha("C1", "CASA")
        casa.Cidade = "Porto"
        dal.Alterar(casa)
        Assert.Equal("Porto", dal.Ficha(casa.ID_Endereco).Cidade)
        Assert.Equal("Bob", dal.Ficha("C1", id).Nome)
        Assert.Equal(id.ToString(), dal.VerEnderecoID("NY", "C1"))
        ' A code that belongs to another client gives an empty string, not `Nothing`.
        Assert.Equal("", dal.VerEnderecoID("NY", "C2"))

        ' An address is deleted for its own client only.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() dal.Eliminar(id.ToString(), "C2"))
        ' The message is compared word for word, so changing its text breaks this test.
        Assert.Equal("O endereço não foi encontrado!", ex.Message)
        dal.Eliminar(id.ToString(), "C1")
        ' The one-argument overload deletes by ID alone, with no client check.
        dal.Eliminar(casa.ID_Endereco)
        Assert.Empty(dal.Lista("C1"))
        dal.Eliminar_Todos("C2")
        Assert.Empty(dal.Lista("C2"))
    End Sub

    <Fact>
    Public Sub LoadFromAnyRow()
        Using dt As New DataTable
            dt.Columns.Add("Cliente_Final")
            dt.Columns.Add("Nome")
            dt.Columns.Add("Cidade")
            dt.Rows.Add("FINAL1", "Ana", DBNull.Value)
            dt.Rows.Add(DBNull.Value, "Rui", "Porto")
            ' The `Cliente_Final` column fills `Codigo`, and a `DBNull` cell becomes `Nothing`;
            ' columns the table lacks don't stop the load.
            Dim e = dalEnderecos.Load(dt.Rows(0), "")
            Assert.Equal("FINAL1", e.Codigo)
            Assert.Equal("Ana", e.Nome)
            Assert.Null(e.Cidade)
            Assert.Null(dalEnderecos.Load(dt.Rows(1), "").Codigo)
        End Using
        ' A missing row gives no address object at all.
        Assert.Null(dalEnderecos.Load(Nothing, ""))
    End Sub
End Class
