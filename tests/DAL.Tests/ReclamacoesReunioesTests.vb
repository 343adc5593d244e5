''' <summary>
''' Tests the complaint and meeting data layers on emptied tables. A complaint is created with
''' Inserir followed by Gravar and changed with Alterar followed by Gravar. Fechar and Reabrir move
''' it between the open list and the dated history. Attachments are tied to a complaint's Id and
''' counted in the open list. Meetings are saved with Gravar, read back by their generated Guid, and
''' grouped per salesperson by calendar day.
''' </summary>
Public Class ReclamacoesReunioesTests

    Public Sub New()
        Sql("DELETE FROM Reclamacoes", "DELETE FROM Reclamacoes_Anexos", "DELETE FROM TiposReclamacao",
            "DELETE FROM Reunioes", "DELETE FROM Reunioes_Tipos", "DELETE FROM Reunioes_Metodos", "DELETE FROM Entidades")
    End Sub

    <Fact>
    Public Sub ManageComplaintsAndTheirAttachments()
        Sql("INSERT INTO TiposReclamacao (Tipo, Descricao) VALUES (1, 'Atraso'), (2, 'Dano')")
        Dim dal = Reclamacoes.GetInstance()
        Assert.Equal({"Atraso", "Dano"}, dal.getTiposReclamacao().Select(Function(t) t.Descricao))
        Dim dano = dal.getTipoReclamacao(2)
        ' An unknown type number yields Nothing rather than an error.
        Assert.Null(dal.getTipoReclamacao(9))

        Dim a = New Reclamacao With {.Id = Guid.NewGuid, .Tipo = dano, .Operador = "ana"}
        Dim b = New Reclamacao With {.Id = Guid.NewGuid, .Tipo = dal.getTipoReclamacao(1), .Operador = "ana"}
        dal.Inserir(a)
        dal.Gravar(a)
        dal.Inserir(b)
        dal.Gravar(b)
        ' Numero is filled in on the objects while saving; on emptied tables the test expects 1,
        ' then 2, in insertion order.
        Assert.Equal({1, 2}, {a.Numero, b.Numero})
        b.Tipo = dano
        dal.Alterar(b)
        dal.Gravar(b)

        Dim foto = New ReclamacaoAnexo With {.Reclamacao = a.Id, .Nome = "foto.jpg", .Caminho = "/anexos/foto.jpg", .Operador = "ana"}
        Dim carta = New ReclamacaoAnexo With {.Reclamacao = a.Id, .Nome = "carta.pdf", .Caminho = "/anexos/carta.pdf", .Operador = "ana"}
        dal.InserirAnexo(foto)
        dal.InserirAnexo(carta)
        ' After carta is removed, complaint a keeps one attachment.
        dal.EliminarAnexo(carta)
        Dim abertas = dal.ListaAbertas().Rows.Cast(Of DataRow).ToList()
        ' Both rows show Dano because b's type was changed. Row 0 is expected to be a, which is
        ' the one carrying the attachment.
        Assert.Equal({"Dano", "Dano"}, abertas.Select(Function(r) r("TipoDescricao")))
        Assert.Equal(1, CInt(abertas(0)("Anexos")))

        a.ObservacoesFecho = "Indemnizado"
        ' Closing moves a out of the open list and into the history, together with its closing
        ' note.
        dal.Fechar(a)
        Assert.Equal(b.Id, CType(dal.ListaAbertas().Rows.Cast(Of DataRow).Single()("ID"), Guid))
        Dim historico = dal.ListaHistorico(Today, Today.AddDays(1)).Rows.Cast(Of DataRow).ToList()
        Assert.Equal("Indemnizado", CStr(historico(0)("ObservacoesFecho")))
        dal.Reabrir(a)
        ' Reabrir returns a to the open list, so there are two rows again.
        Assert.Equal(2, dal.ListaAbertas().Rows.Count)
    End Sub

    <Fact>
    Public Sub ComplaintHistoryCountsWholeDays()
        Dim dal = Reclamacoes.GetInstance()
        Dim hoje = New Reclamacao With {.Id = Guid.NewGuid, .Operador = "ana"}
        Dim ontem = New Reclamacao With {.Id = Guid.NewGuid, .Operador = "ana"}
        For Each r In {hoje, ontem}
            dal.Inserir(r)
            dal.Gravar(r)
        Next
        ' The test never sets Data, so raw SQL moves ontem back by one day.
        Sql($"UPDATE Reclamacoes SET Data = NOW() - INTERVAL 1 DAY WHERE Id = '{ontem.Id}'")
        ' A range of Today to Today must cover the whole of today. The complaint saved now is
        ' found even though its time is later than midnight, and yesterday's complaint is not.
        Assert.Equal(hoje.Id, CType(dal.ListaHistorico(Today, Today).Rows.Cast(Of DataRow).Single()("ID"), Guid))
    End Sub

    <Fact>
    Public Sub Meetings()
        Dim cliente = Guid.NewGuid
        Sql("INSERT INTO Reunioes_Tipos (Tipo) VALUES ('Prospeção'), ('Acompanhamento')", "INSERT INTO Reunioes_Metodos (Metodo) VALUES ('Presencial'), ('Telefone')",
            $"INSERT INTO Entidades (Entidade, Codigo, Tipo, Nome) VALUES ('{cliente}', 'E1', 0, 'Cliente Um'), (UUID(), 'F1', 1, 'Fornecedor Um')")
        Dim dal = Reunioes.GetInstance()
        ' Types and methods come back sorted alphabetically, not in insertion order.
        Assert.Equal({"Acompanhamento", "Prospeção"}, dal.TiposReuniao())
        Assert.Equal({"Presencial", "Telefone"}, dal.MetodosReuniao())
        Assert.Equal("E1", dal.Lista(TiposEntidade.Cliente).Single().Codigo)
        Assert.Equal(TiposEntidade.Fornecedor, dal.Lista(TiposEntidade.Fornecedor).Single().Tipo)
        ' Passing Nothing is expected to skip the type filter and return both entities.
        Assert.Equal(2, dal.Lista(Nothing).Count)

        Dim comercial = Guid.NewGuid
        Dim dia = New Date(2026, 12, 15)
        Dim a = New Reuniao With {.Novo = True, .Comercial = comercial, .Entidade = cliente, .DataReuniao = dia.AddHours(10), .Tipo = "Prospeção", .Metodo = "Presencial"}
        Dim b = New Reuniao With {.Novo = True, .Comercial = comercial, .DataReuniao = dia.AddHours(15), .Tipo = "Acompanhamento", .Metodo = "Telefone"}
        Dim c = New Reuniao With {.Novo = True, .Comercial = comercial, .DataReuniao = dia.AddDays(1), .Tipo = "Acompanhamento"}
        For Each r In {a, b, c}
            ' With Novo set to True, Gravar adds the meeting and fills in its Reuniao Guid.
            dal.Gravar(r)
        Next
        Assert.NotEqual(Guid.Empty, a.Reuniao)
        b.Metodo = "Presencial"
        ' Saving b again after changing its method must leave the stored meeting with the new
        ' method.
        dal.Gravar(b)

        Dim lida = dal.Ficha(b.Reuniao)
        Assert.False(lida.Novo)
        Assert.Equal("Presencial", lida.Metodo)
        Assert.Equal(cliente, dal.Ficha(a.Reuniao).Entidade)
        Dim dias = dal.getComercialDiasReuniao(comercial)
        ' Days come back date-only and in order, each with its meeting count: two on the first day
        ' (10:00 and 15:00) and one on the next.
        Assert.Equal({dia, dia.AddDays(1)}, dias.Select(Function(d) d.Dia))
        Assert.Equal({2, 1}, dias.Select(Function(d) d.Reunioes))
        ' Only the date part of the second argument counts, so midday still returns that day's two
        ' meetings, ordered by time.
        Assert.Equal({a.Reuniao, b.Reuniao}, dal.getComercialDiaReunioes(comercial, dia.AddHours(12)).Select(Function(r) r.Reuniao))

        dal.Eliminar(c.Reuniao)
        Assert.Null(dal.Ficha(c.Reuniao))
        ' Once c is deleted the second day has no meetings and drops out.
        Assert.Single(dal.getComercialDiasReuniao(comercial))
    End Sub
End Class
