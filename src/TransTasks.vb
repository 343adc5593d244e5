' Gives the application access to tasks and task schedules kept in SQL Server, each data method
' running one stored procedure on a new connection built from DALConn.StringCnn. Reads fill a
' DataTable and turn it into typed lists with DALConn.getLista, while the save methods send a
' whole Task or TalkSchedule as a single serialized parameter produced by SerializeObject.
' Execution is recorded in two steps: RegistarInicioExecucao marks a task as started by its Guid,
' and RegistarExecucao later records its result with the task's Erro value. Callers reach the
' class through the shared instance from GetInstance.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat.TextFormatHelper
Imports Classes

Public Class TransTasks
    Inherits dalBase

#Region " member vars "

    ''' <summary>
    ''' Holds the single instance handed out by GetInstance; the class declares no other fields.
    ''' </summary>
    Shared MinhaInstancia As TransTasks

#End Region

#Region " Singleton "

#Region " construtor "
    ''' <summary>
    ''' Creates the instance on the first call and returns that same object afterwards.
    ''' </summary>
    Public Shared Function GetInstance() As TransTasks
        If (MinhaInstancia Is Nothing) Then
            MinhaInstancia = New TransTasks
        End If

        Return MinhaInstancia
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Returns the tasks the getTasks procedure yields, mapped to Task objects by DALConn.getLista.
    ''' </summary>
    Public Function Lista() As List(Of Task)

        Dim oRet As List(Of Task) = Nothing

        Using daTable As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getTasks", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(daTable)
                    cnn.Close()
                End Using
            End Using

            ' daTable was just created by the Using statement and so is not Nothing here; oRet is
            ' set from the mapped rows.
            If Not (daTable Is Nothing) Then
                oRet = DALConn.getLista(Of Task)(daTable, "")
            End If

        End Using

        Return oRet

    End Function

    Public Sub Gravar(umaTask As Task)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("GravarTransTalkTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@task", SerializeObject(umaTask))
                cmd.ExecuteNonQuery()
                ' If ExecuteNonQuery throws, this Close is skipped, but the Using block still
                ' disposes and so closes the connection; the same holds for every command below.
                cnn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Records the outcome of a run for umaTask.Id, with Erro passed through DALConn.NullValueDB;
    ''' it pairs with RegistarInicioExecucao, which marks the start by the same Id.
    ''' </summary>
    Public Sub RegistarExecucao(umaTask As Task)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("RegistarResultadoTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", umaTask.Id)
                cmd.Parameters.AddWithValue("@Erro", DALConn.NullValueDB(umaTask.Erro))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Marks the start of a run for the task with this Guid, before its result is registered.
    ''' </summary>
    Public Sub RegistarInicioExecucao(TaskId As Guid)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("RegistarInicioTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", TaskId)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Runs the FinalizarFaturacao procedure, passing only the operator name; nothing is returned
    ''' to the caller.
    ''' </summary>
    Public Sub FinalizarFaturacao(Operador As String)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("FinalizarFaturacao", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Filters by day, state and type. Parametros must not be Nothing, as its members are read
    ''' directly.
    ''' </summary>
    Public Function ListaPendentes(Parametros As PesquisaTransTalkPendentes) As List(Of Task)

        Using daTable As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getTasksPendentes", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Parametros.Dia)

                    ' A missing Estado is sent as DBNull so the procedure receives SQL NULL for
                    ' it.
                    da.SelectCommand.Parameters.AddWithValue("@Estado", If(Not Parametros.Estado.HasValue, DBNull.Value, Parametros.Estado))
                    ' Both Nothing and an empty string for Tipo become DBNull; for example Tipo =
                    ' "" is sent as NULL, not as an empty value.
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", If(Not String.IsNullOrEmpty(Parametros.Tipo), Parametros.Tipo, DBNull.Value))
                    da.Fill(daTable)
                    cnn.Close()
                End Using
            End Using

            ' The list is built before the Using block ends, so the DataTable is disposed only
            ' after its rows have been mapped.
            Return DALConn.getLista(Of Task)(daTable, "")
        End Using

    End Function

    ''' <summary>
    ''' Passes the task Id and the operator name to ResetTransTalkTask; the effect of the reset is
    ''' decided by that procedure.
    ''' </summary>
    Public Sub Reset(ID As Guid, Operador As String)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("ResetTransTalkTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Id", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Same call shape as Reset, but runs ArquivarTransTalkTask.
    ''' </summary>
    Public Sub Arquivar(ID As Guid, Operador As String)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("ArquivarTransTalkTask", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Id", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Takes the same search parameters as ListaPendentes, with the same NULL handling for Estado
    ''' and Tipo, but reads from getTransTalkTasksDia.
    ''' </summary>
    Public Function Historico(Parametros As PesquisaTransTalkPendentes) As List(Of Task)

        Using daTable As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getTransTalkTasksDia", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Parametros.Dia)
                    da.SelectCommand.Parameters.AddWithValue("@Estado", If(Not Parametros.Estado.HasValue, DBNull.Value, Parametros.Estado))
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", If(Not String.IsNullOrEmpty(Parametros.Tipo), Parametros.Tipo, DBNull.Value))
                    da.Fill(daTable)
                    cnn.Close()
                End Using
            End Using

            Return DALConn.getLista(Of Task)(daTable, "")
        End Using

    End Function

    ''' <summary>
    ''' Runs AgendarTasks without any input from the caller and reads nothing back.
    ''' </summary>
    Public Sub AgendarTasks()

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("AgendarTasks", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Lists the task types from getTransTalkTipos as TransTalkTipo objects.
    ''' </summary>
    Public Function Tipos() As List(Of TransTalkTipo)

        Using daTable As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getTransTalkTipos", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(daTable)
                    cnn.Close()
                End Using
            End Using

            Return DALConn.getLista(Of TransTalkTipo)(daTable, "")
        End Using

    End Function
    ''' <summary>
    ''' Sends the phone number and message text unchanged to the EnviarSMS procedure; nothing is
    ''' read back.
    ''' </summary>
    Public Sub EnviarSms(Telefone As String, Mensagem As String)

        Using daTable As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using cmd As New SqlCommand("EnviarSMS", cnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Telefone", Telefone)
                    cmd.Parameters.AddWithValue("@Mensagem", Mensagem)
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
        End Using

    End Sub

#Region "Agenda"


    ''' <summary>
    ''' Lists schedules for a type; tipo passes through DALConn.NullValueDB, as Erro does in
    ''' RegistarExecucao.
    ''' </summary>
    Public Function ListaTalksSchedule(tipo As String) As List(Of TalkSchedule)

        Dim oRet As List(Of TalkSchedule) = Nothing

        Using daTable As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getTasksSchedule", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Tipo", DALConn.NullValueDB(tipo))
                    da.Fill(daTable)
                    cnn.Close()
                End Using
            End Using

            If Not (daTable Is Nothing) Then
                oRet = DALConn.getLista(Of TalkSchedule)(daTable, "")
            End If

        End Using

        Return oRet

    End Function

    ''' <summary>
    ''' Runs ExecutarTransTalkSchedule for one schedule Guid, passing the operator name as well.
    ''' </summary>
    Public Sub ExecutarTransTalkSchedule(ID As Guid, Operador As String)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("ExecutarTransTalkSchedule", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    Public Sub GravarTransTalkSchedule(umaTask As TalkSchedule)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("GravarTransTalkSchedule", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@task", SerializeObject(umaTask))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Runs DuplicarTransTalkSchedule for the schedule with this ID and the operator; nothing is
    ''' read back, so ListaTalksSchedule has to be called again to see the result.
    ''' </summary>
    Public Sub DuplicarTransTalkSchedule(ID As Guid, Operador As String)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("DuplicarTransTalkSchedule", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Runs EliminarTransTalkSchedule for this ID and operator; like the other schedule commands it
    ''' returns nothing, and failures reach the caller only as exceptions from ExecuteNonQuery.
    ''' </summary>
    Public Sub EliminarTransTalkSchedule(ID As Guid, Operador As String)

        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("EliminarTransTalkSchedule", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@ID", ID)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using

    End Sub


#End Region

End Class
