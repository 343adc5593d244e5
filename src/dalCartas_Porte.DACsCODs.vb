' Partial dalCartas_Porte members move Cartas_Porte records of the DACs and CODs kinds between
' stored procedures and the client-grouped lists clsCliente_Carta_Porte_DACs and
' clsCliente_Carta_Porte_CODs. The read path runs a procedure filtered by an optional Empresa. It
' either returns the raw DataTable for export or folds its rows into one client object per
' lower-cased Username, with each client's cards kept in row order. The edit path sends one card's
' editable fields to an Alterar procedure, turning zero, empty or default values into SQL NULL.
' The send path takes a grouped list back, registers every card flagged Selecionada under one new
' Guid inside one transaction, and returns that Guid; every method opens its own connection from
' DALConn.StringCnn, so calls share no state.
Imports System.Data.SqlClient
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase
    Public Function Registar_Envio_Cartas_Portes_DACs(ByVal Lista As List(Of clsCliente_Carta_Porte_DACs)) As Guid
        Dim newGuid As New Guid
        ' When Lista is Nothing the database is never touched and the Guid is returned exactly as
        ' first constructed, so callers cannot rely on getting a fresh id in that case.
        If Lista IsNot Nothing Then
            ' A fresh Guid is made even if no card turns out to be selected; a non-empty list with
            ' nothing selected still returns a new id, but no rows are written under it.
            newGuid = Guid.NewGuid
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                ' All calls are enlisted in one transaction, so a batch is all or nothing: if any
                ' ExecuteNonQuery throws, Commit is skipped and disposing the uncommitted
                ' transaction rolls back the rows already sent.
                Using trans As SqlTransaction = cnn.BeginTransaction
                    For Each umCliente As clsCliente_Carta_Porte_DACs In Lista
                        For Each umaCarta As clsCarta_Porte_DACs In umCliente.Cartas_Porte
                            ' Cards whose Selecionada is False are skipped, so only what the user
                            ' ticked is registered; their client still being in the list has no
                            ' effect.
                            If umaCarta.Selecionada Then
                                Dim cmd As New SqlClient.SqlCommand("Registo_Envio_Cartas_Portes_DACs", cnn, trans)
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Parameters.AddWithValue("@ID_Envio", newGuid)
                                cmd.Parameters.AddWithValue("@Carta_Porte", umaCarta.Carta_Porte)
                                cmd.Parameters.AddWithValue("@Serie", umaCarta.Serie)
                                cmd.ExecuteNonQuery()
                            End If
                        Next
                    Next
                    ' Commit runs once, after both loops; moving it inside a loop would split the
                    ' batch into separate commits and lose the rollback on failure.
                    trans.Commit()
                End Using
            End Using
        End If
        Return newGuid
    End Function
    ''' <summary>
    ''' Runs Ver_Cartas_Porte_DACs_Abertas and returns its result set unchanged as a DataTable, for
    ''' export and as the input of Ver_Cartas_Portes_DACs_Abertas.
    ''' </summary>
    Public Function Ver_Cartas_Portes_DACs_Abertas_Exportar(Empresa As String) As DataTable
        Dim Tabela As New DataTable
        Dim Lista As New List(Of clsCliente_Carta_Porte_DACs)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("Ver_Cartas_Porte_DACs_Abertas", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' A Nothing or empty Empresa is sent as SQL NULL rather than an empty string, so
                ' the procedure receives the same "no company given" value in both cases.
                da.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                da.Fill(Tabela)
                ' Fill leaves an already-open connection open, hence the explicit Close; the Using
                ' block would also close it on dispose.
                cnn.Close()
            End Using
        End Using
        Return Tabela
    End Function
    ''' <summary>
    ''' Turns the flat rows of the open DACs query into a client-grouped list: each row becomes one
    ''' clsCarta_Porte_DACs added to the client whose Username matches, and a new client is created
    ''' on the first row for an unseen Username.
    ''' </summary>
    Public Function Ver_Cartas_Portes_DACs_Abertas(Empresa As String) As List(Of clsCliente_Carta_Porte_DACs)
        Dim Lista As New List(Of clsCliente_Carta_Porte_DACs)
        ' The table comes from the exporter, so both methods see the same columns; any column
        ' renamed in the procedure must also change in the Item lookups below.
        Dim Tabela As DataTable = Ver_Cartas_Portes_DACs_Abertas_Exportar(Empresa)
        If Tabela IsNot Nothing Then
            For Each umaRow As DataRow In Tabela.Rows
                Dim ChaveCliente As clsCliente_Carta_Porte_DACs = Nothing
                ' Linear search over the clients gathered so far, so the cost grows with rows
                ' times distinct clients; clients keep the order in which their first row appears.
                For Each umCliente As clsCliente_Carta_Porte_DACs In Lista
                    ' Matching is case-insensitive because both sides are lower-cased. VB string
                    ' "=" treats Nothing as an empty string, so rows with a NULL Username and rows
                    ' with an empty one fall into the same client. Example: rows with "Ana", "ANA"
                    ' and NULL give two clients, "ana" with two cards and one whose Username is
                    ' Nothing with one card.
                    If umCliente.Username?.ToLower = If(umaRow.Item("Username") Is DBNull.Value, Nothing, umaRow.Item("Username").ToString.ToLower) Then
                        ChaveCliente = umCliente
                        Exit For
                    End If
                Next

                If ChaveCliente Is Nothing Then
                    ChaveCliente = New clsCliente_Carta_Porte_DACs
                    ' The stored Username and Nome are lower-cased, so any later display or
                    ' comparison sees the lower-case form, not the database spelling.
                    ChaveCliente.Username = If(umaRow.Item("Username") Is DBNull.Value, Nothing, umaRow.Item("Username").ToString.ToLower)
                    ChaveCliente.Nome = If(umaRow.Item("Nome_Cliente") Is DBNull.Value, Nothing, umaRow.Item("Nome_Cliente").ToString.ToLower)
                    Lista.Add(ChaveCliente)
                End If
                Dim UmaCarta As New clsCarta_Porte_DACs
                ' Each DBNull column becomes Nothing, which VB converts to the property type's
                ' default on assignment (0 for numbers, the minimum date for Date), so a NULL and
                ' a real default value look the same afterwards.
                UmaCarta.Carta_Porte = If(umaRow.Item("Carta_Porte") Is DBNull.Value, Nothing, umaRow.Item("Carta_Porte"))
                UmaCarta.Serie = If(umaRow.Item("Serie") Is DBNull.Value, Nothing, umaRow.Item("Serie"))
                UmaCarta.Data = If(umaRow.Item("Data") Is DBNull.Value, Nothing, umaRow.Item("Data"))
                UmaCarta.Nome = If(umaRow.Item("Nome") Is DBNull.Value, Nothing, umaRow.Item("Nome"))
                UmaCarta.NomeRemetente = If(umaRow.Item("NomeRemetente") Is DBNull.Value, Nothing, umaRow.Item("NomeRemetente"))
                UmaCarta.NomeDestinatario = If(umaRow.Item("NomeDestinatario") Is DBNull.Value, Nothing, umaRow.Item("NomeDestinatario"))
                UmaCarta.CidadeDestinatario = If(umaRow.Item("CidadeDestinatario") Is DBNull.Value, Nothing, umaRow.Item("CidadeDestinatario"))
                UmaCarta.Valor = If(umaRow.Item("Valor") Is DBNull.Value, Nothing, umaRow.Item("Valor"))
                UmaCarta.Data_Entrada = If(umaRow.Item("Data_Entrada") Is DBNull.Value, Nothing, umaRow.Item("Data_Entrada"))
                UmaCarta.Caso = If(umaRow.Item("Caso") Is DBNull.Value, Nothing, umaRow.Item("Caso"))
                UmaCarta.Observacoes = If(umaRow.Item("Observacoes") Is DBNull.Value, Nothing, umaRow.Item("Observacoes"))
                UmaCarta.Documento_Assinado = If(umaRow.Item("Documento_Assinado") Is DBNull.Value, Nothing, umaRow.Item("Documento_Assinado"))
                UmaCarta.Data_Entrega_Cliente = If(umaRow.Item("Data_Entrega_Cliente") Is DBNull.Value, Nothing, umaRow.Item("Data_Entrega_Cliente"))
                UmaCarta.Assinatura = If(umaRow.Item("Assinatura") Is DBNull.Value, Nothing, umaRow.Item("Assinatura"))
                ' The Observacoes_Pagamento property is filled from the
                ' Pedido_Documento_Observacoes column, not from a column of the same name.
                UmaCarta.Observacoes_Pagamento = If(umaRow.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, umaRow.Item("Pedido_Documento_Observacoes"))
                ' DAC alone maps DBNull to an empty string instead of Nothing, so consumers of
                ' this list can read it as text without a null check.
                UmaCarta.DAC = If(umaRow.Item("DAC") Is DBNull.Value, "", umaRow.Item("DAC"))
                ChaveCliente.Cartas_Porte.Add(UmaCarta)
            Next
        End If
        Return Lista
    End Function
    ''' <summary>
    ''' Same client grouping as Ver_Cartas_Portes_DACs_Abertas, but fed by
    ''' Ver_Cartas_Porte_DACs_Falta_Assinatura and filled inline without an exporting counterpart.
    ''' </summary>
    Public Function Ver_Cartas_Portes_DACs_Falta_Assinatura(Empresa As String) As List(Of clsCliente_Carta_Porte_DACs)
        Dim Lista As New List(Of clsCliente_Carta_Porte_DACs)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlDataAdapter("Ver_Cartas_Porte_DACs_Falta_Assinatura", cnn)
                Dim dt As New DataTable
                cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Empresa is passed the same way as in the open-cards query: Nothing or empty
                ' becomes SQL NULL.
                cmd.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                cmd.Fill(dt)
                cnn.Close()

                If dt IsNot Nothing Then
                    For Each umaRow As DataRow In dt.Rows
                        Dim ChaveCliente As clsCliente_Carta_Porte_DACs = Nothing
                        For Each umCliente As clsCliente_Carta_Porte_DACs In Lista
                            ' Identical case-insensitive Username matching, including NULL and
                            ' empty usernames sharing one client.
                            If umCliente.Username?.ToLower = If(umaRow.Item("Username") Is DBNull.Value, Nothing, umaRow.Item("Username").ToString.ToLower) Then
                                ChaveCliente = umCliente
                                Exit For
                            End If
                        Next

                        If ChaveCliente Is Nothing Then
                            ChaveCliente = New clsCliente_Carta_Porte_DACs
                            ChaveCliente.Username = If(umaRow.Item("Username") Is DBNull.Value, Nothing, umaRow.Item("Username").ToString.ToLower)
                            ChaveCliente.Nome = If(umaRow.Item("Nome_Cliente") Is DBNull.Value, Nothing, umaRow.Item("Nome_Cliente").ToString.ToLower)
                            Lista.Add(ChaveCliente)
                        End If
                        Dim UmaCarta As New clsCarta_Porte_DACs
                        UmaCarta.Carta_Porte = If(umaRow.Item("Carta_Porte") Is DBNull.Value, Nothing, umaRow.Item("Carta_Porte"))
                        UmaCarta.Serie = If(umaRow.Item("Serie") Is DBNull.Value, Nothing, umaRow.Item("Serie"))
                        UmaCarta.Data = If(umaRow.Item("Data") Is DBNull.Value, Nothing, umaRow.Item("Data"))
                        UmaCarta.Nome = If(umaRow.Item("Nome") Is DBNull.Value, Nothing, umaRow.Item("Nome"))
                        UmaCarta.NomeRemetente = If(umaRow.Item("NomeRemetente") Is DBNull.Value, Nothing, umaRow.Item("NomeRemetente"))
                        UmaCarta.NomeDestinatario = If(umaRow.Item("NomeDestinatario") Is DBNull.Value, Nothing, umaRow.Item("NomeDestinatario"))
                        UmaCarta.CidadeDestinatario = If(umaRow.Item("CidadeDestinatario") Is DBNull.Value, Nothing, umaRow.Item("CidadeDestinatario"))
                        UmaCarta.Valor = If(umaRow.Item("Valor") Is DBNull.Value, Nothing, umaRow.Item("Valor"))
                        UmaCarta.Data_Entrada = If(umaRow.Item("Data_Entrada") Is DBNull.Value, Nothing, umaRow.Item("Data_Entrada"))
                        UmaCarta.Caso = If(umaRow.Item("Caso") Is DBNull.Value, Nothing, umaRow.Item("Caso"))
                        UmaCarta.Observacoes = If(umaRow.Item("Observacoes") Is DBNull.Value, Nothing, umaRow.Item("Observacoes"))
                        UmaCarta.Documento_Assinado = If(umaRow.Item("Documento_Assinado") Is DBNull.Value, Nothing, umaRow.Item("Documento_Assinado"))
                        UmaCarta.Data_Entrega_Cliente = If(umaRow.Item("Data_Entrega_Cliente") Is DBNull.Value, Nothing, umaRow.Item("Data_Entrega_Cliente"))
                        UmaCarta.Assinatura = If(umaRow.Item("Assinatura") Is DBNull.Value, Nothing, umaRow.Item("Assinatura"))
                        ' Unlike the open-cards mapping, DAC is not read here, so cards from this
                        ' list keep the property's initial value for it.
                        UmaCarta.Observacoes_Pagamento = If(umaRow.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, umaRow.Item("Pedido_Documento_Observacoes"))
                        ChaveCliente.Cartas_Porte.Add(UmaCarta)
                    Next
                End If
            End Using
        End Using
        Return Lista
    End Function
    ''' <summary>
    ''' Saves one DACs card's editable fields through Alterar_Cartas_Porte_DAC as a single
    ''' statement, with no transaction; every "unset" value is sent as SQL NULL.
    ''' </summary>
    Public Sub Alterar_Carta_Porte_DACs(umaCarta_Porte As clsCarta_Porte_DACs)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("Alterar_Cartas_Porte_DAC", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                ' A Carta_Porte of 0 is treated as absent and sent as NULL, so 0 cannot be stored
                ' as a real number here.
                cmd.Parameters.AddWithValue("@Carta_Porte", If(umaCarta_Porte.Carta_Porte = 0, DBNull.Value, umaCarta_Porte.Carta_Porte))
                cmd.Parameters.AddWithValue("@Serie", If(String.IsNullOrEmpty(umaCarta_Porte.Serie), DBNull.Value, umaCarta_Porte.Serie))
                ' Comparing with Nothing tests against the type's default value, so a default
                ' Data_Entrada or Caso is written as NULL rather than as that default.
                cmd.Parameters.AddWithValue("@Data_Entrada", If(umaCarta_Porte.Data_Entrada = Nothing, DBNull.Value, umaCarta_Porte.Data_Entrada))
                cmd.Parameters.AddWithValue("@Caso", If(umaCarta_Porte.Caso = Nothing, DBNull.Value, umaCarta_Porte.Caso))
                cmd.Parameters.AddWithValue("@Observacoes", If(String.IsNullOrEmpty(umaCarta_Porte.Observacoes), DBNull.Value, umaCarta_Porte.Observacoes))
                cmd.Parameters.AddWithValue("@Documento_Assinado", If(umaCarta_Porte.Documento_Assinado = Nothing, DBNull.Value, umaCarta_Porte.Documento_Assinado))
                ' Data_Entrega_Cliente is only sent when Documento_Assinado is also set; for
                ' example a card with a delivery date but Documento_Assinado at its default clears
                ' the delivery date to NULL.
                cmd.Parameters.AddWithValue("@Data_Entrega_Cliente", If(umaCarta_Porte.Documento_Assinado = Nothing OrElse umaCarta_Porte.Data_Entrega_Cliente = Nothing, DBNull.Value, umaCarta_Porte.Data_Entrega_Cliente))
                cmd.Parameters.AddWithValue("@Assinatura", If(String.IsNullOrEmpty(umaCarta_Porte.Assinatura), DBNull.Value, umaCarta_Porte.Assinatura))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' CODs counterpart of Alterar_Carta_Porte_DACs, calling Alterar_Cartas_Porte_COD with the same
    ''' NULL mapping plus the two payment-method fields and Valor.
    ''' </summary>
    Public Sub Alterar_Carta_Porte_CODs(umaCarta_Porte As clsCarta_Porte_CODs)
        Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand("Alterar_Cartas_Porte_COD", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Carta_Porte", If(umaCarta_Porte.Carta_Porte = 0, DBNull.Value, umaCarta_Porte.Carta_Porte))
                cmd.Parameters.AddWithValue("@Serie", If(String.IsNullOrEmpty(umaCarta_Porte.Serie), DBNull.Value, umaCarta_Porte.Serie))
                cmd.Parameters.AddWithValue("@Data_Entrada", If(umaCarta_Porte.Data_Entrada = Nothing, DBNull.Value, umaCarta_Porte.Data_Entrada))
                ' Empty or Nothing payment methods are sent as NULL, in the same way as Serie and
                ' Observacoes.
                cmd.Parameters.AddWithValue("@Meio_Pagamento_Entrada", If(String.IsNullOrEmpty(umaCarta_Porte.Meio_Pagamento_Entrada), DBNull.Value, umaCarta_Porte.Meio_Pagamento_Entrada))
                cmd.Parameters.AddWithValue("@Meio_Pagamento_Saida", If(String.IsNullOrEmpty(umaCarta_Porte.Meio_Pagamento_Saida), DBNull.Value, umaCarta_Porte.Meio_Pagamento_Saida))
                cmd.Parameters.AddWithValue("@Caso", If(umaCarta_Porte.Caso = Nothing, DBNull.Value, umaCarta_Porte.Caso))
                cmd.Parameters.AddWithValue("@Observacoes", If(String.IsNullOrEmpty(umaCarta_Porte.Observacoes), DBNull.Value, umaCarta_Porte.Observacoes))
                cmd.Parameters.AddWithValue("@Documento_Assinado", If(umaCarta_Porte.Documento_Assinado = Nothing, DBNull.Value, umaCarta_Porte.Documento_Assinado))
                ' As in the DACs update, the delivery date is only kept while Documento_Assinado
                ' is set.
                cmd.Parameters.AddWithValue("@Data_Entrega_Cliente", If(umaCarta_Porte.Documento_Assinado = Nothing OrElse umaCarta_Porte.Data_Entrega_Cliente = Nothing, DBNull.Value, umaCarta_Porte.Data_Entrega_Cliente))
                cmd.Parameters.AddWithValue("@Assinatura", If(String.IsNullOrEmpty(umaCarta_Porte.Assinatura), DBNull.Value, umaCarta_Porte.Assinatura))
                ' Valor is the one field passed without any NULL mapping, so a 0 amount is written
                ' as 0 rather than cleared.
                cmd.Parameters.AddWithValue("@Valor", umaCarta_Porte.Valor)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Runs Ver_Cartas_Porte_CODs_Abertas with Empresa mapped to NULL when Nothing or empty, and
    ''' returns the raw result set for export and for Ver_Cartas_Portes_CODs_Abertas.
    ''' </summary>
    Public Function Ver_Cartas_Portes_CODs_Abertas_Exportar(Empresa As String) As DataTable
        Dim Tabela As New DataTable
        Dim Lista As New List(Of clsCliente_Carta_Porte_CODs)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("Ver_Cartas_Porte_CODs_Abertas", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                Dim dt As New DataTable
                da.Fill(Tabela)
                cnn.Close()
            End Using
        End Using
        Return Tabela
    End Function
    ''' <summary>
    ''' CODs counterpart of Registar_Envio_Cartas_Portes_DACs: the same batch Guid, selection filter
    ''' and return rules, but each card goes to Registo_Envio_Cartas_Portes_CODs.
    ''' </summary>
    Public Function Registar_Envio_Cartas_Portes_CODs(ByVal Lista As List(Of clsCliente_Carta_Porte_CODs)) As Guid
        Dim newGuid As New Guid
        If Lista IsNot Nothing Then
            newGuid = Guid.NewGuid
            Using cnn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cnn.Open()
                ' One transaction covers the whole batch, so a failure on any card leaves none of
                ' the batch registered.
                Using trans As SqlTransaction = cnn.BeginTransaction
                    For Each umCliente As clsCliente_Carta_Porte_CODs In Lista
                        For Each umaCarta As clsCarta_Porte_CODs In umCliente.Cartas_Porte
                            If umaCarta.Selecionada Then
                                Dim cmd As New SqlClient.SqlCommand("Registo_Envio_Cartas_Portes_CODs", cnn, trans)
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Parameters.AddWithValue("@ID_Envio", newGuid)
                                cmd.Parameters.AddWithValue("@Carta_Porte", umaCarta.Carta_Porte)
                                cmd.Parameters.AddWithValue("@Serie", umaCarta.Serie)
                                cmd.ExecuteNonQuery()
                            End If
                        Next
                    Next
                    trans.Commit()
                End Using
            End Using
        End If
        Return newGuid
    End Function
    ''' <summary>
    ''' Groups the open CODs rows by lower-cased Username in the same way as the DACs version, with
    ''' one clsCarta_Porte_CODs per row.
    ''' </summary>
    Public Function Ver_Cartas_Portes_CODs_Abertas(Empresa As String) As List(Of clsCliente_Carta_Porte_CODs)
        Dim Lista As New List(Of clsCliente_Carta_Porte_CODs)
        Dim Tabela As DataTable = Ver_Cartas_Portes_CODs_Abertas_Exportar(Empresa)
        If Tabela IsNot Nothing Then
            For Each umaRow As DataRow In Tabela.Rows
                Dim ChaveCliente As clsCliente_Carta_Porte_CODs = Nothing
                For Each umCliente As clsCliente_Carta_Porte_CODs In Lista
                    ' NULL and empty usernames compare equal here too, so they end up under a
                    ' single client.
                    If umCliente.Username?.ToLower = If(umaRow.Item("Username") Is DBNull.Value, Nothing, umaRow.Item("Username").ToString.ToLower) Then
                        ChaveCliente = umCliente
                        Exit For
                    End If
                Next

                If ChaveCliente Is Nothing Then
                    ChaveCliente = New clsCliente_Carta_Porte_CODs
                    ChaveCliente.Username = If(umaRow.Item("Username") Is DBNull.Value, Nothing, umaRow.Item("Username").ToString.ToLower)
                    ChaveCliente.Nome = If(umaRow.Item("Nome_Cliente") Is DBNull.Value, Nothing, umaRow.Item("Nome_Cliente").ToString.ToLower)
                    Lista.Add(ChaveCliente)
                End If
                Dim UmaCarta As New clsCarta_Porte_CODs
                UmaCarta.Carta_Porte = If(umaRow.Item("Carta_Porte") Is DBNull.Value, Nothing, umaRow.Item("Carta_Porte"))
                UmaCarta.Serie = If(umaRow.Item("Serie") Is DBNull.Value, Nothing, umaRow.Item("Serie"))
                UmaCarta.Data = If(umaRow.Item("Data") Is DBNull.Value, Nothing, umaRow.Item("Data"))
                UmaCarta.Nome = If(umaRow.Item("Nome") Is DBNull.Value, Nothing, umaRow.Item("Nome"))
                UmaCarta.NomeRemetente = If(umaRow.Item("NomeRemetente") Is DBNull.Value, Nothing, umaRow.Item("NomeRemetente"))
                UmaCarta.NomeDestinatario = If(umaRow.Item("NomeDestinatario") Is DBNull.Value, Nothing, umaRow.Item("NomeDestinatario"))
                UmaCarta.CidadeDestinatario = If(umaRow.Item("CidadeDestinatario") Is DBNull.Value, Nothing, umaRow.Item("CidadeDestinatario"))
                UmaCarta.Valor = If(umaRow.Item("Valor") Is DBNull.Value, Nothing, umaRow.Item("Valor"))
                UmaCarta.Data_Entrada = If(umaRow.Item("Data_Entrada") Is DBNull.Value, Nothing, umaRow.Item("Data_Entrada"))
                ' The payment-method columns are read only by the CODs mapping; a DBNull gives
                ' Nothing, which Alterar_Carta_Porte_CODs later sends back as NULL.
                UmaCarta.Meio_Pagamento_Entrada = If(umaRow.Item("Meio_Pagamento_Entrada") Is DBNull.Value, Nothing, umaRow.Item("Meio_Pagamento_Entrada"))
                UmaCarta.Meio_Pagamento_Saida = If(umaRow.Item("Meio_Pagamento_Saida") Is DBNull.Value, Nothing, umaRow.Item("Meio_Pagamento_Saida"))
                UmaCarta.Caso = If(umaRow.Item("Caso") Is DBNull.Value, Nothing, umaRow.Item("Caso"))
                UmaCarta.Observacoes = If(umaRow.Item("Observacoes") Is DBNull.Value, Nothing, umaRow.Item("Observacoes"))
                UmaCarta.Documento_Assinado = If(umaRow.Item("Documento_Assinado") Is DBNull.Value, Nothing, umaRow.Item("Documento_Assinado"))
                UmaCarta.Data_Entrega_Cliente = If(umaRow.Item("Data_Entrega_Cliente") Is DBNull.Value, Nothing, umaRow.Item("Data_Entrega_Cliente"))
                UmaCarta.Assinatura = If(umaRow.Item("Assinatura") Is DBNull.Value, Nothing, umaRow.Item("Assinatura"))
                UmaCarta.Observacoes_Pagamento = If(umaRow.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, umaRow.Item("Pedido_Documento_Observacoes"))
                ' Num_Carta_Porte_Ext is read only here; neither update method sends it, so
                ' changes to it on the object are not saved through this class.
                UmaCarta.Num_Carta_Porte_Ext = If(umaRow.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, umaRow.Item("Num_Carta_Porte_Ext"))
                ChaveCliente.Cartas_Porte.Add(UmaCarta)
            Next
        End If
        Return Lista
    End Function
End Class
