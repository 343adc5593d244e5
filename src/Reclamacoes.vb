' Handles data access for complaints: complaint types, saving, closing and reopening a complaint,
' attachments, and the open and historical lists. Writes to a complaint itself run in a
' transaction on a connection opened for that call, while attachment writes and list reads use a
' plain connection. Gravar and InserirAnexo write the values returned by the database back onto
' the passed object, so callers should keep using that same object afterwards. Inserir and Alterar
' only set the Novo flag and run no command; Gravar is where a complaint is sent to the database.
Imports System.Data.SqlClient
Imports Classes

Public Class Reclamacoes
    Inherits dalBase

    Private Shared MinhaInstancia As Reclamacoes

#Region " Instance & Dispose "

    ''' <summary>
    ''' Returns the one shared instance, building it on the first call.
    ''' </summary>
    Public Shared Function GetInstance() As Reclamacoes
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New Reclamacoes()
        End If

        Return MinhaInstancia
    End Function

    Public Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Returns the mapped list of all types from getTiposReclamacao. The starting empty list is
    ''' replaced by the result of DALConn.getLista.
    ''' </summary>
    Public Function getTiposReclamacao() As List(Of TipoReclamacao)
        Dim Result As New List(Of TipoReclamacao)
        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getTiposReclamacao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using
            If dt IsNot Nothing Then
                Result = DALConn.getLista(Of TipoReclamacao)(dt)
            End If
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Fetches a single type by its Short code and returns what DALConn.getFicha yields for the
    ''' filled table.
    ''' </summary>
    Public Function getTipoReclamacao(Tipo As Short) As TipoReclamacao
        Dim Result As New List(Of TipoReclamacao)
        Using dt = New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("getTipoReclamacao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("Tipo", Tipo)
                    da.Fill(dt)
                    cnn.Close()
                End Using
            End Using

            Return DALConn.getFicha(Of TipoReclamacao)(dt)
        End Using
    End Function

    ''' <summary>
    ''' Serializes the whole complaint with TextFormatHelper.SerializeObject and sends it as one
    ''' parameter, so the procedure receives every field at once. The scalar it returns becomes
    ''' Numero, and Novo is then set to False. If the command throws, Commit is never reached, and
    ''' disposing the uncommitted transaction rolls it back.
    ''' </summary>
    Public Sub Gravar(ByVal umaReclamacao As Classes.Reclamacao)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using trans As SqlTransaction = cnn.BeginTransaction
                Using cmd As New SqlCommand("GravarReclamacao", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@umaReclamacao", Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Of Classes.Reclamacao)(umaReclamacao))
                    umaReclamacao.Numero = cmd.ExecuteScalar
                    umaReclamacao.Novo = False
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Closes a complaint by Id, recording ObservacoesFecho and the Operador. The work runs inside
    ''' a transaction that is committed only if the command succeeds.
    ''' </summary>
    Public Sub Fechar(ByVal umaReclamacao As Classes.Reclamacao)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using trans As SqlTransaction = cnn.BeginTransaction
                Using cmd As New SqlCommand("FecharReclamacao", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ID", umaReclamacao.Id)
                    cmd.Parameters.AddWithValue("@ObservacoesFecho", umaReclamacao.ObservacoesFecho)
                    cmd.Parameters.AddWithValue("@Operador", umaReclamacao.Operador)
                    cmd.ExecuteNonQuery()
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only marks the object as new; no command is run here.
    ''' </summary>
    Public Sub Inserir(ByVal umaReclamacao As Classes.Reclamacao)
        umaReclamacao.Novo = True
    End Sub

    ''' <summary>
    ''' Only clears the Novo flag; no command is run here.
    ''' </summary>
    Public Sub Alterar(ByVal umaReclamacao As Classes.Reclamacao)
        umaReclamacao.Novo = False
    End Sub


    ''' <summary>
    ''' Deletes an attachment by its Anexo key, passing the Operador along, without a transaction.
    ''' </summary>
    Public Sub EliminarAnexo(ByVal umAnexo As Classes.ReclamacaoAnexo)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("EliminarReclamacaoAnexo", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Anexo", umAnexo.Anexo)
                cmd.Parameters.AddWithValue("@Operador", umAnexo.Operador)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Anexo is passed through DALConn.NullValueDB, while the other fields are sent as they are.
    ''' The value returned by ExecuteScalar then replaces umAnexo.Anexo, so the caller's object
    ''' holds whatever the procedure returned.
    ''' </summary>
    Public Sub InserirAnexo(ByVal umAnexo As Classes.ReclamacaoAnexo)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("gravarReclamacaoAnexo", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Reclamacao", umAnexo.Reclamacao)
                cmd.Parameters.AddWithValue("@Anexo", DALConn.NullValueDB(umAnexo.Anexo))
                cmd.Parameters.AddWithValue("@Nome", umAnexo.Nome)
                cmd.Parameters.AddWithValue("@Caminho", umAnexo.Caminho)
                cmd.Parameters.AddWithValue("@Operador", umAnexo.Operador)
                umAnexo.Anexo = cmd.ExecuteScalar
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the filled DataTable directly rather than mapped objects. The table is not disposed
    ''' here, so the caller owns it.
    ''' </summary>
    Public Function ListaAbertas() As DataTable
        Dim R As New DataTable
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("getReclamacoesAbertas", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.Fill(R)
            End Using
        End Using
        Return R
    End Function

    ''' <summary>
    ''' Both dates are sent as received, and whole days are counted. The caller owns the returned
    ''' table.
    ''' </summary>
    Public Function ListaHistorico(DataInicio As Date, DataFim As Date) As DataTable
        Dim R As New DataTable
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("getReclamacoesHistorico", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@DataInicio", DataInicio)
                da.SelectCommand.Parameters.AddWithValue("@DataFim", DataFim)
                da.Fill(R)
            End Using
        End Using
        Return R
    End Function

    ''' <summary>
    ''' Reopens a complaint by Id in its own transaction, recording the Operador. As in Fechar, an
    ''' exception before Commit leaves the transaction uncommitted, and it is rolled back when
    ''' disposed.
    ''' </summary>
    Public Sub Reabrir(ByVal umaReclamacao As Classes.Reclamacao)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using trans As SqlTransaction = cnn.BeginTransaction
                Using cmd As New SqlCommand("ReabrirReclamacao", cnn, trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ID", umaReclamacao.Id)
                    cmd.Parameters.AddWithValue("@Operador", umaReclamacao.Operador)
                    cmd.ExecuteNonQuery()
                End Using
                trans.Commit()
            End Using
        End Using
    End Sub

End Class
