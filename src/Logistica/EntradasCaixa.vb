' Serves box intake in logistics by running stored procedures. It lists a client's packing lists,
' lists the boxes of one packing list and runs AbrirPackingList on one packing list. Each call
' opens and disposes its own connection, so the shared instance carries no data between calls. The
' two read methods convert their table while it is still inside its Using block, so it is disposed
' only after getLista has read it.
Imports System.Data.SqlClient
Imports Classes.Logistica

Namespace Logistica
Public Class EntradasCaixa
    Inherits dalBase

    Private Shared MinhaInstancia As EntradasCaixa
    Public Shared Function GetInstance() As EntradasCaixa
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New EntradasCaixa
        End If
        Return MinhaInstancia
    End Function

    Public Function getClientePackingListsEntradaCaixas(ByVal Cliente As String) As List(Of PackingListCaixa)
        Dim lista As List(Of PackingListCaixa) = Nothing

        Using dt As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using sqlDA As New SqlDataAdapter("getClientePackingListsEntradaCaixas", cnn)
                    With sqlDA
                        .SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                        .SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                        .Fill(dt)
                    End With
                    cnn.Close()
                End Using
            End Using
            If dt IsNot Nothing Then
                lista = getLista(Of PackingListCaixa)(dt, "")
            End If
        End Using
        Return lista
    End Function


    Public Function getClienteCaixasEntradaCaixas(ByVal PackingList As String) As List(Of EntradaCaixa)
        Dim lista As List(Of EntradaCaixa) = Nothing

        Using dt As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using sqlDA As New SqlDataAdapter("getClienteCaixasEntradaCaixas", cnn)
                    With sqlDA
                        .SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                        .SelectCommand.Parameters.AddWithValue("@PackingList", PackingList)
                        .Fill(dt)
                    End With
                    cnn.Close()
                End Using
            End Using
            If dt IsNot Nothing Then
                lista = getLista(Of EntradaCaixa)(dt, "")
            End If
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Runs a non-query procedure and returns nothing, so the caller learns neither the affected
    ''' row count nor the outcome. A SQL error reaches the caller as a SqlException from
    ''' ExecuteNonQuery.
    ''' </summary>
    Public Sub AbrirPackingList(ByVal PackingList As String)
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("AbrirPackingList", cnn)
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.AddWithValue("@PackingList", PackingList)
                    .ExecuteNonQuery()
                End With
                cnn.Close()
            End Using
        End Using

    End Sub
End Class
End Namespace
