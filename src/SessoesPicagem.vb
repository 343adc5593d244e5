''' <summary>
''' Records sessions, their boxes, errors and barcode readings through stored procedures, and reads
''' sessions back with their nested data. Inserir has to run first for a new session, because it
''' writes the key returned by the database into the object's Sessao. Later box and error calls
''' identify the session by that value. Each method opens its own connection; InserirLeituras reuses
''' one connection across many readings, and none of these writes uses a transaction. Ficha rebuilds
''' a session from four result sets, attaching boxes to the carta porte entries that share their
''' Serie and Carta_Porte.
''' </summary>
Public Class SessoesPicagem
    Inherits dalBase


    ''' <summary>
    ''' Holds the single instance returned by GetInstance; it is created on the first call and
    ''' reused afterwards.
    ''' </summary>
    Private Shared MinhaInstancia As SessoesPicagem
    Public Shared Function GetInstance() As SessoesPicagem
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New SessoesPicagem()
        End If
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Only Operador, Empresa and Filial are sent; any Sessao already on the object is overwritten
    ''' by the result.
    ''' </summary>
    Public Sub Inserir(ByVal umaSesso As Classes.SessaoPicagem)
        Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New Data.SqlClient.SqlCommand("InsertSessaoPicagem", cnn)
                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Operador", umaSesso.Operador)
                cmd.Parameters.AddWithValue("@Empresa", umaSesso.Empresa)
                cmd.Parameters.AddWithValue("@Filial", umaSesso.Filial)
                ' The first column of the first returned row becomes the session key and is
                ' written back into umaSesso.Sessao. If the procedure returns no rows, Sessao
                ' becomes Nothing.
                umaSesso.Sessao = CType(cmd.ExecuteScalar, String)
            End Using
            cnn.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Adds one box to an existing session; umaCaixa.Sessao must hold the key produced by Inserir.
    ''' </summary>
    Public Sub InserirCaixa(ByVal umaCaixa As Classes.SessaoPicagemCaixa)
        Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New Data.SqlClient.SqlCommand("InsertSessaoPicagemCaixa", cnn)
                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Sessao", umaCaixa.Sessao)
                cmd.Parameters.AddWithValue("@Serie", umaCaixa.Serie)
                cmd.Parameters.AddWithValue("@Carta_Porte", umaCaixa.Carta_Porte)
                cmd.Parameters.AddWithValue("@Pacote", umaCaixa.Pacote)
                cmd.ExecuteNonQuery()
            End Using
            cnn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Logs one error against a session, which is identified by Sessao in the same way as for
    ''' boxes.
    ''' </summary>
    Public Sub InserirErro(ByVal umErro As Classes.SessaoPicagemErro)
        Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New Data.SqlClient.SqlCommand("InsertSessaoPicagemErro", cnn)
                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Sessao", umErro.Sessao)
                cmd.Parameters.AddWithValue("@Tipo", umErro.Tipo)
                cmd.Parameters.AddWithValue("@Erro", umErro.Erro)
                cmd.ExecuteNonQuery()
            End Using
            cnn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Registers a single barcode reading on its own connection. Unlike in InserirLeituras,
    ''' exceptions from the procedure reach the caller.
    ''' </summary>
    Public Sub InserirLeitura(ByVal umaPicagem As Classes.Picagem)
        Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New Data.SqlClient.SqlCommand("RegistarSessaoPicagemLeitura", cnn)
                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Barcode", umaPicagem.Barcode)
                cmd.Parameters.AddWithValue("@Operador", umaPicagem.Operador)
                ' Estado, Localizacao and SessaoPicagem are optional: Nothing or an empty string
                ' is sent as DBNull. A reading made outside any session is therefore stored with a
                ' null session.
                cmd.Parameters.AddWithValue("@Estado", (If(Not String.IsNullOrEmpty(umaPicagem.Estado), umaPicagem.Estado, DBNull.Value)))
                cmd.Parameters.AddWithValue("@Data", umaPicagem.Data)
                cmd.Parameters.AddWithValue("@Localizacao", (If(Not String.IsNullOrEmpty(umaPicagem.Localizacao), umaPicagem.Localizacao, DBNull.Value)))
                cmd.Parameters.AddWithValue("@SessaoPicagem", (If(Not String.IsNullOrEmpty(umaPicagem.SessaoPicagem), umaPicagem.SessaoPicagem, DBNull.Value)))

                cmd.ExecuteNonQuery()
            End Using
            cnn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Registers many readings over one open connection, each with its own command and no shared
    ''' transaction. Every successful reading stays stored even if later ones fail.
    ''' </summary>
    Public Function InserirLeituras(ByVal leituras As List(Of Classes.Picagem)) As List(Of Classes.ErroPicagem)
        Dim razoes As New List(Of Classes.ErroPicagem)
        Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            leituras.ForEach(Sub(umaPicagem)
                                 ' The Try wraps each reading separately, so a failure is recorded
                                 ' and the loop moves on to the next reading instead of stopping.
                                 Try
                                     Using cmd As New Data.SqlClient.SqlCommand("RegistarSessaoPicagemLeitura", cnn)
                                         cmd.CommandType = Data.CommandType.StoredProcedure
                                         cmd.Parameters.AddWithValue("@Barcode", umaPicagem.Barcode)
                                         cmd.Parameters.AddWithValue("@Operador", umaPicagem.Operador)
                                         cmd.Parameters.AddWithValue("@Estado", (If(Not String.IsNullOrEmpty(umaPicagem.Estado), umaPicagem.Estado, DBNull.Value)))
                                         cmd.Parameters.AddWithValue("@Data", umaPicagem.Data)
                                         cmd.Parameters.AddWithValue("@Localizacao", (If(Not String.IsNullOrEmpty(umaPicagem.Localizacao), umaPicagem.Localizacao, DBNull.Value)))
                                         cmd.Parameters.AddWithValue("@SessaoPicagem", (If(Not String.IsNullOrEmpty(umaPicagem.SessaoPicagem), umaPicagem.SessaoPicagem, DBNull.Value)))

                                         cmd.ExecuteNonQuery()
                                         ' Each reading yields exactly one result entry, in input
                                         ' order. A success carries the barcode in both Erro and
                                         ' BarCode, while a failure carries the exception message
                                         ' in Erro.
                                         razoes.Add(New Classes.ErroPicagem With {.Erro = umaPicagem.Barcode,
                                                                                  .BarCode = umaPicagem.Barcode})
                                     End Using
                                 Catch ex As Exception
                                     razoes.Add(New Classes.ErroPicagem With {.Erro = ex.Message,
                                                                              .BarCode = umaPicagem.Barcode})
                                 End Try
                             End Sub)

            cnn.Close()
        End Using
        ' An empty input list returns an empty list, although the connection is still opened and
        ' closed.
        Return razoes

    End Function

    ''' <summary>
    ''' Loads one session and its related rows. getSessaoPicagem must return its result sets in the
    ''' order session, boxes, errors, carta porte entries, because they are read by index.
    ''' </summary>
    Public Function Ficha(ByVal Sessao As String) As Classes.SessaoPicagem
        Dim SP As Classes.SessaoPicagem = Nothing
        Dim Lista As List(Of Classes.SessaoPicagemCaixa) = Nothing

        Using ds As New Data.DataSet
            Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New Data.SqlClient.SqlDataAdapter("getSessaoPicagem", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Sessao", Sessao)
                    da.Fill(ds)
                End Using
                cnn.Close()
            End Using
            If ds IsNot Nothing Then
                ' When getFicha gives Nothing, tables 1 to 3 are never read and the method returns
                ' Nothing.
                SP = DALConn.getFicha(Of Classes.SessaoPicagem)(ds.Tables(0), "")

                If SP IsNot Nothing Then
                    Lista = DALConn.getLista(Of Classes.SessaoPicagemCaixa)(ds.Tables(1), "")
                    SP.Erros = DALConn.getLista(Of Classes.SessaoPicagemErro)(ds.Tables(2), "")
                    SP.CartasPorte = DALConn.getLista(Of Classes.SessaoPicagemCartaPorte)(ds.Tables(3), "")

                    ' If either list is Nothing, no Caixas are assigned to any entry.
                    If (SP.CartasPorte IsNot Nothing) AndAlso (Lista IsNot Nothing) Then
                        SP.CartasPorte.ForEach(Sub(cartaporte)
                                                   ' Each carta porte entry gets a new list of the
                                                   ' boxes whose Serie and Carta_Porte both equal its
                                                   ' own. For example, a box with Serie A and
                                                   ' Carta_Porte 7 lands under entry A/7, and a box
                                                   ' matching no entry is attached nowhere.
                                                   cartaporte.Caixas = (From x In Lista Where x.Serie = cartaporte.Serie And x.Carta_Porte = cartaporte.Carta_Porte).ToList
                                               End Sub)
                    End If

                End If
            End If
        End Using

        Return SP
    End Function

    ''' <summary>
    ''' Passes both filters unchanged to getSessoesPicagemEmpresaAbertas and maps only the first
    ''' result set.
    ''' </summary>
    Public Function Lista(ByVal Empresa As String, ByVal Filial As String) As List(Of Classes.SessaoPicagem)
        Dim listaSessoes As List(Of Classes.SessaoPicagem) = Nothing

        Using ds As New Data.DataSet
            Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New Data.SqlClient.SqlDataAdapter("getSessoesPicagemEmpresaAbertas", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)

                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(ds)
                End Using
                cnn.Close()
            End Using
            If ds IsNot Nothing Then
                listaSessoes = DALConn.getLista(Of Classes.SessaoPicagem)(ds.Tables(0), "")
            End If
        End Using

        Return listaSessoes
    End Function

    ''' <summary>
    ''' Empresa and Dia are optional filters: an empty Empresa, or a Dia without a value, is sent as
    ''' DBNull. Filial is always sent as given.
    ''' </summary>
    Public Function Lista(ByVal Empresa As String, ByVal Dia As Nullable(Of Date), ByVal Filial As String) As List(Of Classes.SessaoPicagem)
        Dim listaSessoes As List(Of Classes.SessaoPicagem) = Nothing

        Using ds As New Data.DataSet
            Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As New Data.SqlClient.SqlDataAdapter("getSessoesPicagem", cnn)
                    da.SelectCommand.CommandType = Data.CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", (If(Not String.IsNullOrEmpty(Empresa), Empresa, DBNull.Value)))

                    da.SelectCommand.Parameters.AddWithValue("@Dia", (If(Dia.HasValue, Dia, DBNull.Value)))
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.Fill(ds)
                End Using
                cnn.Close()
            End Using
            If ds IsNot Nothing Then
                listaSessoes = DALConn.getLista(Of Classes.SessaoPicagem)(ds.Tables(0), "")
            End If
        End Using

        Return listaSessoes
    End Function

    ''' <summary>
    ''' Runs FecharSessaoPicagem for the given session key and gives no result back, so the caller
    ''' cannot tell whether any row was affected.
    ''' </summary>
    Public Sub Fechar(ByVal Sessao As String)
        Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New Data.SqlClient.SqlCommand("FecharSessaoPicagem", cnn)
                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Sessao", Sessao)
                cmd.ExecuteNonQuery()
            End Using
            cnn.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Runs EliminarSessaoPicagemCartaPorte, passing the session key, the carta porte and Operador
    ''' unchanged, and returns nothing to the caller.
    ''' </summary>
    Public Sub EliminarCartaPorte(ByVal SessaoPicagem As String, ByVal CartaPorte As String, ByVal Operador As String)
        Using cnn As New Data.SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New Data.SqlClient.SqlCommand("EliminarSessaoPicagemCartaPorte", cnn)
                cmd.CommandType = Data.CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@SessaoPicagem", SessaoPicagem)
                cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                cmd.Parameters.AddWithValue("@Operador", Operador)

                cmd.ExecuteNonQuery()
            End Using
            cnn.Close()
        End Using
    End Sub

End Class
