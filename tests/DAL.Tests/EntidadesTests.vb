''' <summary>
''' Runs the entity DAL against the shared test database. The constructor empties the entity tables,
''' their lookups, addresses, users and customer registrations, so each test starts blank. `Nova`
''' builds a minimal entity with a head-office address. Each test saves entities through `Gravar`,
''' reloads them with `Ficha` by code or by the ID that `Gravar` assigned, and checks one area: the
''' lists on the card, extra addresses, attachments, or the requests that turn entities and
''' registrations into customers. One test maps a `DataTable` row through `DALConn.getFicha` with no
''' database at all.
''' </summary>
Public Class EntidadesTests

    Public Sub New()
        Sql("DELETE FROM Entidades", "DELETE FROM Entidades_AreasNegocio", "DELETE FROM Entidades_Moradas", "DELETE FROM Entidades_Anexos",
            "DELETE FROM Entidades_Servicos", "DELETE FROM Entidades_ContasExternas", "DELETE FROM Entidades_DiasRecolha",
            "DELETE FROM Entidades_PedidosConversao", "DELETE FROM AreasNegocio", "DELETE FROM Entidades_Situacoes", "DELETE FROM MetodosEntrada",
            "DELETE FROM Moradas", "DELETE FROM Utilizadores", "DELETE FROM Registo_Clientes")
    End Sub

    ''' <summary>
    ''' The tax number is "5" followed by the code, so `E1` gives `5E1`. The street holds an
    ''' ampersand to check it survives a round trip, and the email is built from the code so that
    ''' customer conversion has an address to copy.
    ''' </summary>
    Private Shared Function Nova(codigo As String, nome As String, tipo As TiposEntidade) As Entidade
        Return New Entidade With {.Codigo = codigo, .Nome = nome, .Tipo = tipo, .NIF = "5" & codigo,
            .Morada = New EntidadeMorada With {.Tipo = "Sede", .Descricao = "Sede",
                .Morada = New clsMorada With {.Nome = nome, .Morada1 = "Rua A & B", .CodigoPostal = "1000-001", .Cidade = "Lisboa", .Pais = "PT", .Email = codigo & "@x.pt"}}}
    End Function

    <Fact>
    Public Sub ManageEntities()
        ' Seeds the lookups that `AreasNegocio`, `getListaSituacoes` and `getMetodosEntrada` are
        ' expected to return.
        Sql("INSERT INTO AreasNegocio (Area) VALUES ('Têxtil'), ('Calçado')", "INSERT INTO Entidades_Situacoes (Situacao) VALUES ('Ativa'), ('Inativa')",
            "INSERT INTO MetodosEntrada (MetodoEntrada, Descricao) VALUES (1, 'Site'), (2, 'Telefone')")
        Dim dal = Entidades.GetInstance()
        Dim a = Nova("E1", "Alfa", TiposEntidade.Cliente)
        a.AreasNegocio = New List(Of String) From {"Têxtil"}
        a.Servicos = New List(Of clsClienteServico) From {New clsClienteServico With {.Servico = "24H"}}
        a.ContasExternas = New EntidadeContaExterna With {.UPS_Conta = "UPS1"}
        a.DiasRecolha = New List(Of UtilizadorDiaRecolha) From {New UtilizadorDiaRecolha With {.Dia = 2}, New UtilizadorDiaRecolha With {.Dia = 4}}
        ' A new entity has no ID yet, so this call is expected to insert it along with all its
        ' lists.
        dal.Gravar(a)
        dal.Gravar(Nova("F1", "Beta", TiposEntidade.Fornecedor))

        Dim e = dal.Ficha("E1")
        Assert.Equal("Alfa", e.Nome)
        Assert.Equal({"Têxtil"}, e.AreasNegocio)
        Assert.Equal("Rua A & B", e.Morada.Morada.Morada1)
        ' The main address is expected to appear as the only entry of `Moradas`, typed `Sede`.
        Assert.Equal("Sede", e.Moradas.Single().Tipo)
        Assert.Equal("24H", e.Servicos.Single().Servico)
        Assert.Equal("UPS1", e.ContasExternas.UPS_Conta)
        ' Pickup days are expected back in the order they were saved.
        Assert.Equal({2, 4}, e.DiasRecolha.Select(Function(d) d.Dia))
        e.Nome = "Alfa Lda"
        ' The card read back already carries its ID, so this save is expected to update the entity
        ' rather than add a second one.
        dal.Gravar(e)
        Assert.Equal("Alfa Lda", dal.Ficha(e.Entidade).Nome)
        Assert.Equal(TiposEntidade.Fornecedor, dal.Lista(TiposEntidade.Fornecedor).Single().Tipo)
        ' `Nothing` lists both types, ordered by code.
        Assert.Equal({"E1", "F1"}, dal.ListaExtra(Nothing).Select(Function(x) x.Codigo))
        ' `Calçado` is linked to no entity yet is listed, so this returns the whole lookup,
        ' sorted.
        Assert.Equal({"Calçado", "Têxtil"}, dal.AreasNegocio())
        Assert.Equal({"Ativa", "Inativa"}, dal.getListaSituacoes())
        ' Index 1 is method 2, so methods are expected in their numeric order.
        Assert.Equal("Telefone", dal.getMetodosEntrada()(1).Descricao)

        dal.Eliminar(e.Entidade, "op")
        Assert.Null(dal.Ficha("E1"))
        ' `Nothing` lists every type; after the delete, only the supplier remains.
        Assert.Single(dal.Lista(Nothing))
    End Sub

    <Fact>
    Public Sub ARowWithANullTypeMapsToTheDefault()
        Using dt As New DataTable
            dt.Columns.Add("Codigo")
            ' Typing the column as `Integer` makes the null cell an integer null, which is the
            ' case under test.
            dt.Columns.Add("Tipo", GetType(Integer))
            dt.Rows.Add("E1", DBNull.Value)
            Dim e = DALConn.getFicha(Of EntidadeLista)(dt)
            Assert.Equal("E1", e.Codigo)
            ' A null type is expected to read as `Cliente`.
            Assert.Equal(TiposEntidade.Cliente, e.Tipo)
        End Using
    End Sub

    <Fact>
    Public Sub EntityAddresses()
        Dim dal = Entidades.GetInstance()
        dal.Gravar(Nova("E1", "Alfa", TiposEntidade.Cliente))
        Dim id = dal.Ficha("E1").Entidade
        ' The address is tied to the entity by its stored ID and has no country set.
        Dim armazem As New EntidadeMorada With {.Entidade = id, .Tipo = "Armazem", .Descricao = "Armazém",
            .Morada = New clsMorada With {.Nome = "Alfa", .Morada1 = "Rua C", .CodigoPostal = "4000-001", .Cidade = "Porto"}}
        ' Inserting is expected to fill the inner address ID on the same object, which the next
        ' assertion checks; the later save with that ID set then updates the address instead of
        ' adding one.
        dal.GravarMorada(armazem)
        dal.GravarMorada(New EntidadeMorada With {.Entidade = id, .Tipo = "Loja", .Morada = New clsMorada With {.Nome = "Alfa", .Morada1 = "Rua D", .CodigoPostal = "3000-001", .Cidade = "Coimbra"}})
        Assert.NotNull(armazem.Morada.Morada)
        armazem.Morada.Cidade = "Gaia"
        dal.GravarMorada(armazem)

        ' Only the entity, type and inner address ID are supplied, so these are enough for the
        ' lookup.
        Dim lida = dal.getMorada(New EntidadeMorada With {.Entidade = id, .Tipo = "Armazem", .Morada = New clsMorada With {.Morada = armazem.Morada.Morada}})
        Assert.Equal("Gaia", lida.Morada.Cidade)
        ' Addresses are expected sorted by type, with the head office last: `Armazem`, `Loja`,
        ' `Sede`.
        Assert.Equal({"Armazem", "Loja", "Sede"}, dal.Ficha(id).Moradas.Select(Function(m) m.Tipo))
        dal.EliminarMorada(armazem)
        ' Deleting is expected to clear the inner ID on the object passed in; the shop and
        ' head-office addresses remain.
        Assert.Null(armazem.Morada.Morada)
        Assert.Equal(2, dal.Ficha(id).Moradas.Count)
    End Sub

    <Fact>
    Public Sub EntityAttachments()
        Dim dal = Entidades.GetInstance()
        dal.Gravar(Nova("E1", "Alfa", TiposEntidade.Cliente))
        Dim id = dal.Ficha("E1").Entidade
        Dim tabela As New EntidadeAnexo With {.Entidade = id, .Tipo = "Tabela", .Nome = "tabela.pdf", .Caminho = "/anexos/tabela.pdf"}
        dal.InserirAnexo(tabela)
        dal.InserirAnexo(New EntidadeAnexo With {.Entidade = id, .Tipo = "Contrato", .Nome = "contrato.pdf", .Caminho = "/anexos/contrato.pdf"})
        ' Inserting is expected to fill the attachment ID on the passed object, which
        ' `EliminarAnexo` then uses.
        Assert.NotNull(tabela.Anexo)
        ' `Tabelas` is expected to hold attachments of both types, not only `Tabela`.
        Assert.Equal(2, dal.Ficha(id).Tabelas.Count)
        dal.EliminarAnexo(tabela)
        Assert.Equal("contrato.pdf", dal.Ficha(id).Tabelas.Single().Nome)
    End Sub

    <Fact>
    Public Sub EntityToCustomer()
        Dim dal = Entidades.GetInstance()
        dal.Gravar(Nova("E1", "Alfa", TiposEntidade.Cliente))
        dal.Gravar(Nova("E2", "Beta", TiposEntidade.Cliente))
        Dim alfa = dal.Ficha("E1").Entidade
        Assert.False(dal.ExistePedidoConversaoCliente())
        dal.PedidoConversaoCliente(alfa, "op")
        dal.PedidoConversaoCliente(dal.Ficha("E2").Entidade, "op")
        Assert.True(dal.ExistePedidoConversaoCliente())
        ' Both requests are pending, so two rows are listed.
        Assert.Equal(2, dal.ListaPedidoConversaoCliente().Rows.Count)

        ' Conversion is expected to create a user named `C100` from the entity and to remove that
        ' entity's pending request.
        dal.ConverterCliente(alfa, "C100", "op")
        Dim cliente = dal.Ficha(alfa).Utilizadores.Single()
        Assert.Equal("C100", cliente.Username)
        ' The user's email is expected to be taken from the entity's main address.
        Assert.Equal("E1@x.pt", cliente.Email)
        Assert.Equal("Beta", CStr(dal.ListaPedidoConversaoCliente().Rows.Cast(Of DataRow).Single()("Nome")))
        ' Only the converted entity is expected here.
        Assert.Equal({"E1"}, dal.ListaEntidadesApoioCliente().Select(Function(x) x.Codigo))
        ' An unknown entity cannot become a customer.
        Assert.ThrowsAny(Of Exception)(Sub() dal.ConverterCliente(Guid.NewGuid(), "C101", "op"))

        ' `InserirRegisto` reports success with `True` and writes to the customer-registration
        ' table, not to the entities.
        Assert.True(dal.InserirRegisto(Nova("R1", "Gama", TiposEntidade.Cliente)))
        Assert.True(dal.InserirRegisto(Nova("R2", "Delta", TiposEntidade.Cliente)))
        Dim registo = dalRegisto_Clientes.GetInstance().Lista().Single(Function(r) r.Nome = "Gama")
        ' The registration's text ID is turned into a `Guid`; `E3` becomes the new entity's code.
        dal.ConverterRegisto(New Guid(registo.ID), "E3", "LIS")
        ' The city is expected to be carried over from the registration's address.
        Assert.Equal("Lisboa", dal.Ficha("E3").Morada.Morada.Cidade)
        ' Converting is expected to remove the registration, leaving only the second one.
        Assert.Single(dalRegisto_Clientes.GetInstance().Lista())
    End Sub
End Class
