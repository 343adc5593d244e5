' Seeds a temporary SQLite file with three UserData1 rows and four LinkItems rows, then reads it
' back through DataBaseFichas over a read-only Open Mode connection string. The test checks the
' list, its trimmed text, one card's locality and links, and the blank card an unknown ID gives.
Imports Microsoft.Data.Sqlite

Public Class DataBaseFichasTests

    <Fact>
    Public Sub LegacyClientAndSupplierCards()
        Dim ficheiro = IO.Path.Combine(IO.Path.GetTempPath(), $"fichas-{Guid.NewGuid()}.db")
        Using c As New SqliteConnection($"Data Source={ficheiro}")
            c.Open()
            Dim colunas = String.Join(", ", Enumerable.Range(1, 27).Select(Function(i) $"C{i} TEXT"))
            Using cmd = c.CreateCommand()
                cmd.CommandText = $"CREATE TABLE UserData1 (ID INTEGER, {colunas});
                    CREATE TABLE LinkItems (LinkType TEXT, LinkedRecordID INTEGER, Link TEXT);
                    INSERT INTO UserData1 (ID, C1, C3, C7, C8, C13, C19) VALUES (1, 'Alfa', 1, 0, ' nota ', 'Lisboa', ' Têxtil '), (2, 'Beta', 0, 1, NULL, 'Porto', NULL), (3, NULL, 0, 0, NULL, NULL, NULL);
                    INSERT INTO LinkItems VALUES ('LinkedFile', 1, '/f/contrato.pdf'), ('LinkedFile', 1, ''), ('Email', 1, 'x@y'), ('LinkedFile', 2, '/f/b.pdf');"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Clears pooled connections so none stays open on the file before the DAL opens it.
        SqliteConnection.ClearAllPools()

        Dim dal As New DataBaseFichas With {.cnnStr = $"Data Source={ficheiro};Open Mode=ExclusiveReadOnly;"}
        Dim lista = dal.Lista()
        ' Row 3 has no C1 name, and only Alfa and Beta are expected.
        Assert.Equal({"Alfa", "Beta"}, lista.Select(Function(f) f.Nome))
        Assert.Equal("nota", lista(0).Notas)
        Assert.Equal("Têxtil", lista(0).Mercado)

        Dim alfa = dal.Ficha(1)
        Assert.Equal("Lisboa", alfa.Localidade)
        ' Only the non-empty LinkedFile link of ID 1 is expected.
        Assert.Equal({"/f/contrato.pdf"}, alfa.Links)
        ' An unknown ID gives a blank card.
        Assert.Null(dal.Ficha(9).Nome)
        ' Pooled connections are cleared again so the file can be deleted.
        SqliteConnection.ClearAllPools()
        IO.File.Delete(ficheiro)
    End Sub
End Class
