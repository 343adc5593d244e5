' Loads payment methods from the getMetodosPagamento stored procedure into MetodoPagamento
' objects. Callers get them through a single shared instance created on first call.
Imports System.Data.SqlClient
Imports Classes

Public Class MetodosPagamento

    Private Shared MinhaInstancia As MetodosPagamento

#Region " Instance & Dispose "

    Public Shared Function GetInstance() As MetodosPagamento
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New MetodosPagamento()
        End If

        Return MinhaInstancia
    End Function

    Public Sub New()

    End Sub

#End Region

    Public Function Lista() As List(Of MetodoPagamento)
        Lista = New List(Of MetodoPagamento)

        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getMetodosPagamento", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using

            If dt IsNot Nothing Then
                ' Unlike the other lists, these rows are mapped by hand, and only the Metodo
                ' column is read. Because dt.Rows is not a generic collection, each x is an
                ' Object, so x("Metodo") is resolved at run time and fails if the column is
                ' missing.
                Lista = (From x In dt.Rows Select New MetodoPagamento With {.Metodo = x("Metodo")}).ToList
            End If
        End Using
    End Function

End Class
