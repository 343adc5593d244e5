' Reads Feriado records through the getFeriados stored procedure and maps the filled table into a
' list with DALConn.getLista. Callers use the single shared instance from GetInstance.
Imports System.Data.SqlClient
Imports Classes

Public Class Feriados
    Inherits dalBase

    Private Shared MinhaInstancia As Feriados

#Region " Instance & Dispose "

    ''' <summary>
    ''' Creates the shared instance on the first call and returns that same one afterwards. The
    ''' class declares no instance fields of its own.
    ''' </summary>
    Public Shared Function GetInstance() As Feriados
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Feriados()
        End If

        Return MinhaInstancia
    End Function

    Public Sub New()

    End Sub

#End Region

    Public Function Lista() As List(Of Classes.Feriado)
        Lista = Nothing

        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getFeriados", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using

            If dt IsNot Nothing Then
                Lista = DALConn.getLista(Of Classes.Feriado)(dt)
            End If
        End Using
    End Function

End Class
