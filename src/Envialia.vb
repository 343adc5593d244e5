' Reads the Envialia account list through a stored procedure, using the connection string from
' dalBase. One shared instance is created on the first request. Lista fills a DataTable from
' getContasEnvialia and passes it to getLista to build typed ContaEnvialia objects.
Imports System.Data.SqlClient
Imports Classes

Public Class Envialia
    Inherits dalBase
    Private Shared MinhaInstancia As Envialia
    Public Shared Function GetInstance() As Envialia
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Envialia
        End If
        Return MinhaInstancia
    End Function

    Public Function Lista() As List(Of ContaEnvialia)
        Using x As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using sqlDA As New SqlDataAdapter("getContasEnvialia", cnn)
                    With sqlDA
                        .SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                        .Fill(x)
                    End With
                    cnn.Close()
                End Using
            End Using
            ' The Return sits inside the Using, so the table is disposed only after getLista has
            ' read it.
            Return getLista(Of ContaEnvialia)(x, "")
        End Using
    End Function


End Class
