' Records an email send by serializing the Email object into the single parameter of the
' RegistarEnvioEmail stored procedure, run inside a transaction on a new connection per call.
Imports DAL.DALConn

Public Class Emails
    Private Shared MinhaInstancia As Emails

    Public Shared Function GetInstance() As Emails
        ' Built on the first call; later calls return the same instance.
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Emails
        End If
        Return MinhaInstancia
    End Function

    Sub Enviar(ByVal umEmail As Classes.Email)
        Using oCnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            oCnn.Open()
            Using updateTR As SqlClient.SqlTransaction = oCnn.BeginTransaction
                Using cmd As New SqlClient.SqlCommand("RegistarEnvioEmail", oCnn, updateTR)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umEmail", Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Of Classes.Email)(umEmail))
                    cmd.ExecuteNonQuery()
                End Using
                ' Reached only if ExecuteNonQuery succeeds; otherwise disposing the uncommitted
                ' transaction rolls it back.
                updateTR.Commit()
            End Using
        End Using
    End Sub


End Class
