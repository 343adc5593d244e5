Imports MySqlConnector

Public Class TarefasTests

    Public Sub New()
        Sql("DELETE FROM TransTalk_Tasks", "DELETE FROM TransTalk_Agendamentos", "DELETE FROM TransTalk_Tipos", "DELETE FROM TransTalk_Registos", "DELETE FROM SMS_Fila")
    End Sub

    <Fact>
    Public Sub AutomatedTasks()
        Dim dal = TransTasks.GetInstance()
        Dim hoje As New PesquisaTransTalkPendentes With {.Dia = Today}
        Dim a As New Classes.Task With {.Id = Guid.NewGuid(), .Tipo = "Exportar", .Data = Today.AddMinutes(1)}
        Dim b As New Classes.Task With {.Id = Guid.NewGuid(), .Tipo = "Faturar", .Data = Today.AddMinutes(2)}
        dal.Gravar(a)
        dal.Gravar(b)
        Assert.Equal({a.Id, b.Id}, dal.Lista().Select(Function(t) t.Id))
        Assert.Equal(2, dal.ListaPendentes(hoje).Count)

        ' A task leaves the pending list once its start and then its end are recorded. Historico
        ' then shows the Erro set on a before saving, and Nothing for b.
        dal.RegistarInicioExecucao(a.Id)
        dal.RegistarInicioExecucao(b.Id)
        a.Erro = "Sem ligação"
        dal.RegistarExecucao(a)
        dal.RegistarExecucao(b)
        Assert.Empty(dal.ListaPendentes(hoje))
        Assert.Equal({"Sem ligação", Nothing}, dal.Historico(hoje).Select(Function(t) t.Erro))

        ' After Reset, a is pending again, and the Tipo filter keeps it because a is an Exportar
        ' task.
        dal.Reset(a.Id, "op")
        Assert.Equal({a.Id}, dal.ListaPendentes(New PesquisaTransTalkPendentes With {.Dia = Today, .Tipo = "Exportar"}).Select(Function(t) t.Id))
        ' Arquivar takes b out of Lista, but it can still be found in Historico under Estado 4.
        dal.Arquivar(b.Id, "op")
        Assert.Equal({a.Id}, dal.Lista().Select(Function(t) t.Id))
        Assert.Equal({b.Id}, dal.Historico(New PesquisaTransTalkPendentes With {.Dia = Today, .Estado = 4}).Select(Function(t) t.Id))

        Sql("INSERT INTO TransTalk_Tipos (Tipo, Descricao) VALUES ('Faturar', 'Faturação'), ('Exportar', 'Exportação')")
        ' Types come back ordered by Tipo, although they were inserted the other way round.
        Assert.Equal({"Exportar", "Faturar"}, dal.Tipos().Select(Function(t) t.Tipo))
    End Sub

    <Fact>
    Public Sub TaskSchedules()
        Dim dal = TransTasks.GetInstance()
        Dim diaria As New TalkSchedule With {.ID = Guid.NewGuid(), .Tipo = "Exportar", .Descricao = "Exportação diária", .Hora = Today}
        Dim noite As New TalkSchedule With {.ID = Guid.NewGuid(), .Tipo = "Faturar", .Descricao = "Faturação", .Hora = Today.AddHours(23)}
        dal.GravarTransTalkSchedule(diaria)
        dal.GravarTransTalkSchedule(noite)
        Assert.Equal({diaria.ID}, dal.ListaTalksSchedule("Exportar").Select(Function(x) x.ID))

        ' Duplicating adds a third schedule. Passing Nothing or an empty type both list every
        ' schedule.
        dal.DuplicarTransTalkSchedule(diaria.ID, "op")
        Assert.Equal(3, dal.ListaTalksSchedule(Nothing).Count)
        ' With the Faturar schedule deleted, the two Exportar ones remain: the original and its
        ' copy.
        dal.EliminarTransTalkSchedule(noite.ID, "op")
        Assert.Equal({"Exportar", "Exportar"}, dal.ListaTalksSchedule("").Select(Function(x) x.Tipo))

        ' Each schedule makes one task a day, however often they are generated.
        dal.AgendarTasks()
        dal.AgendarTasks()
        Dim hoje As New PesquisaTransTalkPendentes With {.Dia = Today, .Tipo = "Exportar"}
        ' Two Exportar schedules give two tasks today even after two AgendarTasks calls. Running
        ' the daily schedule by hand then adds a third pending task.
        Assert.Equal(2, dal.Historico(hoje).Count)
        dal.ExecutarTransTalkSchedule(diaria.ID, "op")
        Assert.Equal(3, dal.ListaPendentes(hoje).Count)
        ' An unknown schedule cannot run.
        Assert.ThrowsAny(Of Exception)(Sub() dal.ExecutarTransTalkSchedule(Guid.NewGuid(), "op"))
    End Sub

    <Fact>
    Public Sub BillingAndSms()
        Dim dal = TransTasks.GetInstance()
        ' Each call queues one FinalizarFaturacao task, so two calls leave two pending.
        dal.FinalizarFaturacao("op")
        dal.FinalizarFaturacao("ana")
        Assert.Equal(2, dal.ListaPendentes(New PesquisaTransTalkPendentes With {.Dia = Today, .Tipo = "FinalizarFaturacao"}).Count)

        dal.EnviarSms("912345678", "Encomenda entregue")
        dal.EnviarSms("933333333", "Recolha amanhã")
        ' Both messages wait unsent in SMS_Fila, and ordering by SMS returns them in the order
        ' they were queued.
        Using c As New MySqlConnection(Cnn), cmd As New MySqlCommand("SELECT GROUP_CONCAT(Telefone ORDER BY SMS) FROM SMS_Fila WHERE NOT Enviado", c)
            c.Open()
            Assert.Equal("912345678,933333333", CStr(cmd.ExecuteScalar()))
        End Using
    End Sub
End Class
