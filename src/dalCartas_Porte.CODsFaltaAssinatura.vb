' Reads cash-on-delivery consignment notes that still lack a signature, marks a chosen subset for
' email, and changes the external company assigned to a consignment note, all through stored
' procedures on a fresh connection per call. The grouped reader calls the export reader, so both
' use the same query and column set. The export reader returns the rows as they are. The grouped
' reader folds them into one client object per username, each holding its notes. The email
' registrar takes those client objects back and sends only the notes flagged as selected.
Imports System.Data.SqlClient
Imports Classes
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Transportes.Global.Common.TextFormat
Partial Public Class dalCartas_Porte
    Inherits dalBase

    Public Function Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar(Empresa As String) As DataTable

        Dim Retorno As New DataTable
        Dim retorno_Est As New List(Of clsCliente_Carta_Porte_CODs)

        Using Cnn As New SqlConnection(StringCnn)
            Cnn.Open()
            Using adp As New SqlClient.SqlDataAdapter("Ver_Cartas_Porte_CODs_Falta_Assinatura", Cnn)
                adp.SelectCommand.CommandType = CommandType.StoredProcedure
                ' A null or empty company is sent as a database NULL rather than an empty string.
                adp.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                Dim Temp As New DataTable
                adp.Fill(Retorno)
                Cnn.Close()
            End Using
        End Using
        Return Retorno
    End Function
    Public Function Ver_Cartas_Portes_CODs_Falta_Assinatura(Empresa As String) As List(Of clsCliente_Carta_Porte_CODs)

        Dim Retorno As New List(Of clsCliente_Carta_Porte_CODs)
        ' Reuses the export query, so any column read below must be returned by that stored
        ' procedure.
        Dim LinhasCP As DataTable = Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar(Empresa)
        If LinhasCP IsNot Nothing Then
            For Each Row As DataRow In LinhasCP.Rows
                Dim objCli As clsCliente_Carta_Porte_CODs = Nothing
                ' Linear search for an existing client. Both sides are lowercased, so rows with
                ' "ANA" and "ana" land under the same client. VB string equality treats Nothing as
                ' an empty string, so rows with a null username also share one client.
                For Each obj As clsCliente_Carta_Porte_CODs In Retorno
                    If obj.Username?.ToLower() = If(Row("Username") Is DBNull.Value, Nothing, Row("Username").ToString.ToLower()) Then
                        objCli = obj
                        Exit For
                    End If
                Next
                ' Clients are created in order of their first row, and later rows only add notes
                ' to them. The order of clients therefore follows the procedure's row order.
                If objCli Is Nothing Then
                    objCli = New clsCliente_Carta_Porte_CODs
                    ' Username and client name are stored lowercased. Callers comparing or
                    ' displaying them get the lowercase form.
                    objCli.Username = If(Row("Username") Is DBNull.Value, Nothing, Row("Username").ToString.ToLower())
                    objCli.Nome = If(Row("Nome_Cliente") Is DBNull.Value, Nothing, Row("Nome_Cliente").ToString.ToLower())
                    Retorno.Add(objCli)
                End If
                ' Each row becomes exactly one note under its client. No de-duplication of notes
                ' is done.
                Dim objCP As New clsCarta_Porte_CODs
                ' Each column is assigned as Object. DBNull becomes Nothing, which a value-typed
                ' property turns into its default value.
                objCP.Carta_Porte = If(Row("Carta_Porte") Is DBNull.Value, Nothing, Row("Carta_Porte"))
                objCP.Serie = If(Row("Serie") Is DBNull.Value, Nothing, Row("Serie"))
                objCP.Data = If(Row("Data") Is DBNull.Value, Nothing, Row("Data"))
                objCP.Nome = If(Row("Nome") Is DBNull.Value, Nothing, Row("Nome"))
                objCP.NomeRemetente = If(Row("NomeRemetente") Is DBNull.Value, Nothing, Row("NomeRemetente"))
                objCP.NomeDestinatario = If(Row("NomeDestinatario") Is DBNull.Value, Nothing, Row("NomeDestinatario"))
                objCP.CidadeDestinatario = If(Row("CidadeDestinatario") Is DBNull.Value, Nothing, Row("CidadeDestinatario"))
                objCP.Valor = If(Row("Valor") Is DBNull.Value, Nothing, Row("Valor"))
                objCP.Data_Entrada = If(Row("Data_Entrada") Is DBNull.Value, Nothing, Row("Data_Entrada"))

                objCP.Meio_Pagamento_Entrada = If(Row("Meio_Pagamento_Entrada") Is DBNull.Value, Nothing, Row("Meio_Pagamento_Entrada"))
                objCP.Meio_Pagamento_Saida = If(Row("Meio_Pagamento_Saida") Is DBNull.Value, Nothing, Row("Meio_Pagamento_Saida"))
                objCP.Caso = If(Row("Caso") Is DBNull.Value, Nothing, Row("Caso"))
                objCP.Observacoes = If(Row("Observacoes") Is DBNull.Value, Nothing, Row("Observacoes"))
                objCP.Documento_Assinado = If(Row("Documento_Assinado") Is DBNull.Value, Nothing, Row("Documento_Assinado"))
                objCP.Data_Entrega_Cliente = If(Row("Data_Entrega_Cliente") Is DBNull.Value, Nothing, Row("Data_Entrega_Cliente"))
                objCP.Assinatura = If(Row("Assinatura") Is DBNull.Value, Nothing, Row("Assinatura"))
                ' The payment observations property is filled from the
                ' Pedido_Documento_Observacoes column, not from Observacoes.
                objCP.Observacoes_Pagamento = If(Row("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, Row("Pedido_Documento_Observacoes"))
                objCP.Num_Carta_Porte_Ext = If(Row("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, Row("Num_Carta_Porte_Ext"))
                objCli.Cartas_Porte.Add(objCP)




            Next
        End If


        Return Retorno
    End Function
    ''' <summary>
    ''' Registar um email de uma LISTA de cartasporte CODs
    ''' </summary>
    ''' <param name="Lista"></param>
    ''' <returns></returns>
    Public Function RegistarEmailCartasPortesCODs(Lista As List(Of clsCliente_Carta_Porte_CODs)) As Guid
        ' ID keeps its default value when no note is selected, because the database call is then
        ' skipped.
        Dim ID As Guid
        Dim cp As New List(Of clsCarta_Porte_CODs)
        ' Flattens the selected notes from every client into one list, dropping the client
        ' grouping.
        For Each obj In Lista
            For Each cpint In obj.Cartas_Porte
                If cpint.Selecionada = True Then
                    cp.Add(cpint)
                End If
            Next

        Next
        If cp.Count > 0 Then
            Using Cnn As New SqlConnection(StringCnn)
                Cnn.Open()
                Using cmd As New SqlClient.SqlCommand("RegistarEmailCartasPortesCODs", Cnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The whole selection travels as one serialized text parameter, so the
                    ' procedure must parse that format.
                    cmd.Parameters.AddWithValue("@CartasPorte", TextFormatHelper.SerializeObject(cp))
                    ' ExecuteScalar returns the first column of the first row, which is converted
                    ' implicitly to Guid.
                    ID = cmd.ExecuteScalar()
                End Using

            End Using
        End If

        Return ID
    End Function
    ''' <summary>
    ''' Passes the change and the operator's name to the stored procedure in one call; it returns
    ''' nothing.
    ''' </summary>
    Public Sub AlterarCartaPorteEmpresa(alteracao As CartaPorteEmpresa, Operador As String)
        Using Cnn As New SqlConnection(StringCnn)
            Cnn.Open()
            Using cmd As New SqlCommand("AlterarCartaPorteEmpresa", Cnn)
                cmd.CommandType = CommandType.StoredProcedure
                ' AddWithValue infers each parameter's SQL type from the runtime value of the
                ' matching property.
                cmd.Parameters.AddWithValue("@CartaPorte", alteracao.CartaPorte)
                cmd.Parameters.AddWithValue("@Empresa_Externa", alteracao.Empresa)
                cmd.Parameters.AddWithValue("@Servico", alteracao.Servico)
                cmd.Parameters.AddWithValue("@Num_Carta_Porte_Ext", alteracao.NumeroExterno)
                cmd.Parameters.AddWithValue("@Recolha", alteracao.Recolha)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using

        End Using
    End Sub
End Class
