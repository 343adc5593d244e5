' Fetches log entries for one operator within a date range from the getOperadorLogs stored
' procedure and returns them as Log objects. Apart from its shared instance, the class keeps no
' fields.
Imports System.Data.SqlClient
Imports Classes

Public Class Logs

    Private Shared MinhaInstancia As Logs

#Region " Instance & Dispose "

    Public Shared Function GetInstance() As Logs
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Logs()
        End If

        Return MinhaInstancia
    End Function

    Public Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Each of the three arguments goes through DALConn.NullValueDB before being sent. The
    ''' connection is released before DALConn.getLista maps the table, and its result replaces the
    ''' initial empty list.
    ''' </summary>
    Public Function getOperadorLogs(ByVal Operador As String, ByVal DataInicio As Date, ByVal DataFim As Date) As List(Of Log)
        Dim Result = New List(Of Log)

        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getOperadorLogs", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Operador", DALConn.NullValueDB(Operador))
                    da.SelectCommand.Parameters.AddWithValue("@DataInicio", DALConn.NullValueDB(DataInicio))
                    da.SelectCommand.Parameters.AddWithValue("@DataFim", DALConn.NullValueDB(DataFim))
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            If dt IsNot Nothing Then
                Result = DALConn.getLista(Of Log)(dt)
            End If
        End Using

        Return Result
    End Function

End Class
