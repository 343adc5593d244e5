' Creates, updates, deletes and reads logistic position records, each operation calling its own
' stored procedure. Every method opens a fresh connection from DALConn.StringCnn, runs one command
' and closes it, so no state is shared between calls and they can be made in any order. Writes
' send the object's Posicao_Logistica and Descricao values. Reads turn the filled DataTable into
' clsPosicao_Logistica objects through DALConn.getLista or getFicha. Callers use the single shared
' instance from GetInstance.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Classes

Namespace Logistica
Public Class dalPosicoes_Logisticas
    Inherits dalBase

    Private Shared MinhaInstancia As dalPosicoes_Logisticas

#Region " Instance & Dispose "

    ''' <summary>
    ''' Creates the one shared instance lazily on first use; later calls return it unchanged.
    ''' </summary>
    Public Shared Function GetInstance() As dalPosicoes_Logisticas
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New dalPosicoes_Logisticas()
        End If

        Return MinhaInstancia
    End Function

    Public Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Passes both fields through DALConn.NullValueDB before adding them as parameters, then runs
    ''' Inserir_Posicao_Logistica. No value is read back into the object.
    ''' </summary>
    Public Sub Inserir(ByVal umPosicao_Logistica As Classes.Logistica.clsPosicao_Logistica, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("Inserir_Posicao_Logistica", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Posicao_Logistica", DALConn.NullValueDB(umPosicao_Logistica.Posicao_Logistica))
                cmd.Parameters.AddWithValue("@Descricao", DALConn.NullValueDB(umPosicao_Logistica.Descricao))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The key string is sent to the procedure as received, without going through
    ''' DALConn.NullValueDB as the writes do.
    ''' </summary>
    Public Sub Eliminar(ByVal Posicao_Logistica As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("Eliminar_Posicao_Logistica", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Posicao_Logistica", Posicao_Logistica)
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends the same two values as Inserir. The database procedure decides from these parameters
    ''' which row changes.
    ''' </summary>
    Public Sub Alterar(ByVal umPosicao_Logistica As Classes.Logistica.clsPosicao_Logistica, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("Alterar_Posicao_Logistica", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Posicao_Logistica", DALConn.NullValueDB(umPosicao_Logistica.Posicao_Logistica))
                cmd.Parameters.AddWithValue("@Descricao", DALConn.NullValueDB(umPosicao_Logistica.Descricao))

                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Starts from an empty list, then replaces it with the list DALConn.getLista builds from the
    ''' rows returned by ver_Posicoes_Logisticas.
    ''' </summary>
    Public Function Lista(Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of Classes.Logistica.clsPosicao_Logistica)
        Lista = New List(Of Classes.Logistica.clsPosicao_Logistica)
        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("ver_Posicoes_Logisticas", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            ' Mapping runs after the connection block has ended, so the rows are already held in
            ' the DataTable.
            Lista = DALConn.getLista(Of Classes.Logistica.clsPosicao_Logistica)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Looks up one position by its key through ver_Posicao_Logistica. The result starts as Nothing
    ''' and becomes whatever DALConn.getFicha returns for the filled table.
    ''' </summary>
    Public Function Ficha(ByVal Posicao_Logistica As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As Classes.Logistica.clsPosicao_Logistica
        Ficha = Nothing

        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("ver_Posicao_Logistica", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Posicao_Logistica", Posicao_Logistica)
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            Ficha = DALConn.getFicha(Of Classes.Logistica.clsPosicao_Logistica)(dt)
        End Using
    End Function
End Class
End Namespace
