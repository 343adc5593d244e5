' Looks up logistics file templates of one kind through the getLogisticaModelos procedure. It uses
' one shared instance created on the first request and a new connection for each call.
Imports System.Data.SqlClient
Imports Classes.Logistica

Namespace Logistica
Public Class ModelosLogistica
    Inherits dalBase

    Private Shared MinhaInstancia As ModelosLogistica
    Public Shared Function GetInstance() As ModelosLogistica
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New ModelosLogistica
        End If
        Return MinhaInstancia
    End Function

    Public Function getModelosEntradaCaixas(ByVal Tipo As TiposModelosLogistica) As List(Of LogisticaModeloFicheiro)
        Using DT As New DataTable
            ' There is no explicit Close here; leaving this Using block disposes the connection,
            ' which closes it.
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using SqlDA As New SqlDataAdapter("getLogisticaModelos", cnn)
                    With SqlDA
                        .SelectCommand.CommandType = CommandType.StoredProcedure
                        ' Enum ToString sends the member's name, not its number, so renaming a
                        ' TiposModelosLogistica member changes the value the procedure receives.
                        .SelectCommand.Parameters.AddWithValue("@Tipo", Tipo.ToString)
                        .Fill(DT)
                    End With
                End Using
            End Using
            Return getLista(Of LogisticaModeloFicheiro)(DT, "")
        End Using
    End Function
End Class
End Namespace
