' Reads GoExpress account data through two stored procedures: one returns a single account by
' code, the other returns every row its procedure yields. One shared instance is created on the
' first request. Each method opens its own connection from dalBase's connection string, fills a
' DataTable and closes the connection. It then hands the table to a dalBase helper for conversion.
Imports System.Data.SqlClient
Imports Classes

Public Class GoExpress
    Inherits dalBase
    Private Shared MinhaInstancia As GoExpress
    ''' <summary>
    ''' Creates the instance on the first call; every later call returns that same object.
    ''' </summary>
    Public Shared Function GetInstance() As GoExpress
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New GoExpress
        End If
        Return MinhaInstancia
    End Function

    Public Function Ficha(ByVal Conta As String) As ContaGoExpress
        Using x As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using sqlDA As New SqlDataAdapter("getContaGoExpress", cnn)
                    With sqlDA
                        .SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                        .SelectCommand.Parameters.AddWithValue("@Conta", Conta)
                        .Fill(x)
                    End With
                    cnn.Close()
                End Using
            End Using
            Return getFicha(Of ContaGoExpress)(x, "")
        End Using
    End Function

    Public Function Lista() As List(Of ContaGoExpress)
        Using x As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using sqlDA As New SqlDataAdapter("getContasGoExpress", cnn)
                    With sqlDA
                        .SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                        .Fill(x)
                    End With
                    cnn.Close()
                End Using
            End Using
            Return getLista(Of ContaGoExpress)(x, "")
        End Using
    End Function


End Class
