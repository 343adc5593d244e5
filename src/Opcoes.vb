Imports System.Data.SqlClient
Imports Classes

Public Class Opcoes
    Inherits dalBase

    Private Shared MinhaInstancia As Opcoes

#Region " Instance & Dispose "

    Public Shared Function GetInstance() As Opcoes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Opcoes()
        End If

        Return MinhaInstancia
    End Function

    Public Sub New()

    End Sub

#End Region

    Public Function Lista() As List(Of Classes.Opcao)
        ' Lista starts as Nothing. It is replaced by the mapped list once the table has been
        ' filled and the connection closed.
        Lista = Nothing

        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getOpcoes", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using

            If dt IsNot Nothing Then
                Lista = DALConn.getLista(Of Classes.Opcao)(dt)
            End If
        End Using
    End Function

End Class
