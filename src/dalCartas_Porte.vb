' Writes and deletes consignment-note records in SQL Server through stored procedures. Inserir
' opens its own connection and transaction and, when an access point is set, first saves that
' access point's address on the same connection and transaction. It then runs Inserir_Carta_Porte
' and copies the server-assigned identifiers back into the object it was given. Eliminar takes a
' separate route: it issues Eliminar_Carta_Porte through the Enterprise Library default database
' with no explicit transaction. Connection details for both methods come from DALConn.
Imports System.Data.SqlClient
Imports System.Data
Imports Classes
Imports Transportes.Global.Common.TextFormat
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Xml.Serialization
Imports System.Security
Imports System.Linq

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Fills in the caller's object in place. After a successful call, Serie, Carta_Porte, ID and
    ''' CartaPorte hold what the stored procedure returned, and AccessPointMoradaID holds the saved
    ''' address key when an access point was chosen. Because properties are changed on the object
    ''' itself, the caller sees them regardless of ByRef. Any exception propagates out of the Using
    ''' blocks with the transaction uncommitted.
    ''' </summary>
    Public Sub Inserir(ByRef umaCarta_Porte As clsCartas_Porte)

        Using CN As New SqlClient.SqlConnection(DALConn.StringCnn)
            ' The connection must be open before BeginTransaction. The address save and the insert
            ' command below are both bound to this connection and its transaction.
            CN.Open()

            Using trans As SqlClient.SqlTransaction = _
              CN.BeginTransaction

                'gravar morada
                If Not String.IsNullOrEmpty(umaCarta_Porte.AccessPointID) Then
                    ' This runs only when an access point is chosen. The address is saved before
                    ' the insert, handed the same connection and transaction, so that its key can
                    ' be sent as @AccessPointMoradaID further down.
                    Dim mor As clsMorada = umaCarta_Porte.AccessPointMorada
                    dalMoradas.GetInstance.Gravar(mor, CN, trans)
                    ' The key is read from the same object after Gravar returns, which is where
                    ' the saved address identifier is taken from.
                    umaCarta_Porte.AccessPointMoradaID = mor.Morada
                End If

                Using CM As New SqlClient.SqlCommand("Inserir_Carta_Porte", CN, trans)
                    CM.CommandType = CommandType.StoredProcedure

                    Dim paramCarta_Porte As New SqlClient.SqlParameter("@CartaPorte", SqlDbType.VarChar, 20)
                    ' With no CartaPorte the parameter carries DBNull and is output only; with a
                    ' value it is sent and may be overwritten. For example, an empty CartaPorte
                    ' gives Output, and "ABC123" gives InputOutput carrying "ABC123".
                    paramCarta_Porte.Value = If(Not String.IsNullOrEmpty(umaCarta_Porte.CartaPorte), umaCarta_Porte.CartaPorte, DBNull.Value)
                    paramCarta_Porte.Direction = If(String.IsNullOrEmpty(umaCarta_Porte.CartaPorte), ParameterDirection.Output, ParameterDirection.InputOutput)

                    Dim paramNumCarta_Porte As New SqlClient.SqlParameter("@Carta_Porte", SqlDbType.Int)
                    paramNumCarta_Porte.Value = umaCarta_Porte.Carta_Porte
                    ' The number's direction follows Serie, not the number itself, so number and
                    ' series are either both outputs or both sent in. For example, Serie "A" with
                    ' Carta_Porte 12 sends 12 and "A" as InputOutput, while an empty Serie makes
                    ' both of them Output.
                    paramNumCarta_Porte.Direction = If(String.IsNullOrEmpty(umaCarta_Porte.Serie), ParameterDirection.Output, ParameterDirection.InputOutput)

                    Dim paramSerie As New SqlClient.SqlParameter("@Serie", SqlDbType.NVarChar, 5)
                    paramSerie.Value = If(Not String.IsNullOrEmpty(umaCarta_Porte.Serie), umaCarta_Porte.Serie, DBNull.Value)
                    paramSerie.Direction = If(String.IsNullOrEmpty(umaCarta_Porte.Serie), ParameterDirection.Output, ParameterDirection.InputOutput)

                    Dim paramID As New SqlClient.SqlParameter("@ID", SqlDbType.UniqueIdentifier)
                    ' @ID is always output only; the procedure's new uniqueidentifier is turned
                    ' into text after execution.
                    paramID.Direction = ParameterDirection.Output

                    CM.Parameters.Add(paramCarta_Porte)
                    CM.Parameters.Add(paramNumCarta_Porte)
                    CM.Parameters.Add(paramSerie)
                    CM.Parameters.Add(paramID)

                    ' Optional text fields map both Nothing and "" to DBNull, so the procedure
                    ' receives SQL NULL rather than an empty string.
                    CM.Parameters.AddWithValue("@Utilizador", IIf(String.IsNullOrEmpty(umaCarta_Porte.Utilizador), DBNull.Value, umaCarta_Porte.Utilizador))
                    CM.Parameters.AddWithValue("@Cliente", IIf(String.IsNullOrEmpty(umaCarta_Porte.Cliente), DBNull.Value, umaCarta_Porte.Cliente))
                    CM.Parameters.AddWithValue("@Servico", IIf(String.IsNullOrEmpty(umaCarta_Porte.Servico), DBNull.Value, umaCarta_Porte.Servico))
                    ' @De departs from that pattern: when empty it is sent as "" instead of NULL,
                    ' and @Para does the same further down.
                    CM.Parameters.AddWithValue("@De", IIf(String.IsNullOrEmpty(umaCarta_Porte.De), "", umaCarta_Porte.De))
                    CM.Parameters.AddWithValue("@NomeRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.NomeRemetente), DBNull.Value, umaCarta_Porte.NomeRemetente))
                    CM.Parameters.AddWithValue("@TelefoneRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.TelefoneRemetente), DBNull.Value, umaCarta_Porte.TelefoneRemetente))
                    CM.Parameters.AddWithValue("@Morada1Remetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.Morada1Remetente), DBNull.Value, umaCarta_Porte.Morada1Remetente))
                    CM.Parameters.AddWithValue("@Morada2Remetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.Morada2Remetente), DBNull.Value, umaCarta_Porte.Morada2Remetente))
                    CM.Parameters.AddWithValue("@CodigoPostalRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalRemetente), DBNull.Value, umaCarta_Porte.CodigoPostalRemetente))
                    CM.Parameters.AddWithValue("@CidadeRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.CidadeRemetente), DBNull.Value, umaCarta_Porte.CidadeRemetente))
                    CM.Parameters.AddWithValue("@PaisRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.PaisRemetente), DBNull.Value, umaCarta_Porte.PaisRemetente))
                    CM.Parameters.AddWithValue("@USA_EstadoRemetente", IIf(String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoRemetente), DBNull.Value, umaCarta_Porte.USA_EstadoRemetente))
                    CM.Parameters.AddWithValue("@Para", IIf(String.IsNullOrEmpty(umaCarta_Porte.Para), "", umaCarta_Porte.Para))
                    CM.Parameters.AddWithValue("@NomeDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.NomeDestinatario), DBNull.Value, umaCarta_Porte.NomeDestinatario))
                    CM.Parameters.AddWithValue("@TelefoneDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.TelefoneDestinatario), DBNull.Value, umaCarta_Porte.TelefoneDestinatario))
                    CM.Parameters.AddWithValue("@Morada1Destinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.Morada1Destinatario), DBNull.Value, umaCarta_Porte.Morada1Destinatario))
                    CM.Parameters.AddWithValue("@Morada2Destinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.Morada2Destinatario), DBNull.Value, umaCarta_Porte.Morada2Destinatario))
                    CM.Parameters.AddWithValue("@CodigoPostalDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalDestinatario), DBNull.Value, umaCarta_Porte.CodigoPostalDestinatario))
                    CM.Parameters.AddWithValue("@CidadeDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.CidadeDestinatario), DBNull.Value, umaCarta_Porte.CidadeDestinatario))
                    CM.Parameters.AddWithValue("@PaisDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.PaisDestinatario), DBNull.Value, umaCarta_Porte.PaisDestinatario))
                    CM.Parameters.AddWithValue("@USA_EstadoDestinatario", IIf(String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoDestinatario), DBNull.Value, umaCarta_Porte.USA_EstadoDestinatario))
                    ' This flag and the other non-string values that follow are sent as they are,
                    ' with AddWithValue inferring the SQL type from the .NET value's type.
                    CM.Parameters.AddWithValue("@Tipo_Destinatario", umaCarta_Porte.Tipo_Destinatario)
                    CM.Parameters.AddWithValue("@Contra_Reembolso", umaCarta_Porte.Contra_Reembolso)
                    CM.Parameters.AddWithValue("@Valor", umaCarta_Porte.Valor)
                    CM.Parameters.AddWithValue("@paga_observacoes", IIf(String.IsNullOrEmpty(umaCarta_Porte.paga_observacoes), DBNull.Value, umaCarta_Porte.paga_observacoes))
                    CM.Parameters.AddWithValue("@Tipo", umaCarta_Porte.Tipo)
                    CM.Parameters.AddWithValue("@Tipo_Pacote", IIf(String.IsNullOrEmpty(umaCarta_Porte.Tipo_Pacote), DBNull.Value, umaCarta_Porte.Tipo_Pacote))
                    CM.Parameters.AddWithValue("@Pedido_Documento", umaCarta_Porte.Pedido_Documento)
                    CM.Parameters.AddWithValue("@Pedido_Documento_Observacoes", IIf(String.IsNullOrEmpty(umaCarta_Porte.Pedido_Documento_Observacoes), DBNull.Value, umaCarta_Porte.Pedido_Documento_Observacoes))
                    CM.Parameters.AddWithValue("@Forma_Irregular", umaCarta_Porte.Forma_Irregular)
                    CM.Parameters.AddWithValue("@Seguro", umaCarta_Porte.Seguro)
                    CM.Parameters.AddWithValue("@Valor_Mercadoria", umaCarta_Porte.Valor_Mercadoria)
                    CM.Parameters.AddWithValue("@Recolha_Entrega", umaCarta_Porte.Recolha_Entrega)
                    CM.Parameters.AddWithValue("@Recolha_Pacotes", umaCarta_Porte.Recolha_Pacotes)
                    ' From here on, most values go through DALConn.NullValueDB instead of the
                    ' inline IIf test used above.
                    CM.Parameters.AddWithValue("@EmailRemetente", DALConn.NullValueDB(umaCarta_Porte.EmailRemetente))
                    CM.Parameters.AddWithValue("@EmailDestinatario", DALConn.NullValueDB(umaCarta_Porte.EmailDestinatario))
                    CM.Parameters.AddWithValue("@ReferenciaCliente", DALConn.NullValueDB(umaCarta_Porte.ReferenciaCliente))
                    CM.Parameters.AddWithValue("@PagamentoPortes", DALConn.NullValueDB(umaCarta_Porte.PagamentoPortes))
                    CM.Parameters.AddWithValue("@ContaTerceiros", DALConn.NullValueDB(umaCarta_Porte.ContaTerceiros))
                    CM.Parameters.AddWithValue("@EntregaSabado", DALConn.NullValueDB(umaCarta_Porte.EntregaSabado))
                    CM.Parameters.AddWithValue("@AgenciaEnvialia", DALConn.NullValueDB(umaCarta_Porte.AgenciaEnvialia))
                    CM.Parameters.AddWithValue("@ContaTerceirosCodigoPostal", DALConn.NullValueDB(umaCarta_Porte.ContaTerceirosCodigoPostal))
                    CM.Parameters.AddWithValue("@ContaTerceirosPais", DALConn.NullValueDB(umaCarta_Porte.ContaTerceirosPais))

                    CM.Parameters.AddWithValue("@PagamentoDespesasAlfandegarias", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegarias))
                    CM.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasConta", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasConta))
                    CM.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasCodigoPostal", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal))
                    CM.Parameters.AddWithValue("@PagamentoDespesasAlfandegariasPais", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasPais))
                    CM.Parameters.AddWithValue("@CobrancaDinheiro", DALConn.NullValueDB(umaCarta_Porte.CobrancaDinheiro))


                    ' Packages go as one XML string. Two packages give
                    ' "<Pacotes><Pacote>…</Pacote><Pacote>…</Pacote></Pacotes>"; an empty list
                    ' still gives one empty "<Pacote></Pacote>". Only Descricao is escaped, so
                    ' "A&B" becomes "A&amp;B"; the other fields are written as their plain string
                    ' form.
                    CM.Parameters.AddWithValue("@Pacotes", String.Format("<Pacotes><Pacote>{0}</Pacote></Pacotes>", String.Join("</Pacote><Pacote>", umaCarta_Porte.Pacotes.Select(Function(x) String.Format("<Id_Pacote>{0}</Id_Pacote><Tipo_Pacote>{1}</Tipo_Pacote><Descricao>{2}</Descricao><Peso>{3}</Peso><Comprimento>{4}</Comprimento><Largura>{5}</Largura><Altura>{6}</Altura>", x.Id_Pacote, x.Tipo_Pacote, SecurityElement.Escape(x.Descricao), x.Peso, x.Comprimento, x.Largura, x.Altura)).ToArray())))

                    ' Pedido_Expedicao is tested only for Nothing, so anything else is passed
                    ' through unchanged.
                    CM.Parameters.AddWithValue("@Pedido_Expedicao", If(umaCarta_Porte.Pedido_Expedicao Is Nothing, DBNull.Value, umaCarta_Porte.Pedido_Expedicao))
                    CM.Parameters.AddWithValue("@Num_Carta_Porte_Ext", IIf(String.IsNullOrEmpty(umaCarta_Porte.Num_Carta_Porte_Ext), DBNull.Value, umaCarta_Porte.Num_Carta_Porte_Ext))
                    CM.Parameters.AddWithValue("@ServicoFaturacao", IIf(String.IsNullOrEmpty(umaCarta_Porte.ServicoFaturacao), DBNull.Value, umaCarta_Porte.ServicoFaturacao))
                    CM.Parameters.AddWithValue("@CodigoClienteEnvialia", IIf(String.IsNullOrEmpty(umaCarta_Porte.CodigoClienteEnvialia), DBNull.Value, umaCarta_Porte.CodigoClienteEnvialia))

                    CM.Parameters.AddWithValue("@DataEntregaInicial", DALConn.NullValueDB(umaCarta_Porte.DataEntregaInicial))
                    CM.Parameters.AddWithValue("@DataEntregaFinal", DALConn.NullValueDB(umaCarta_Porte.DataEntregaFinal))

                    CM.Parameters.AddWithValue("@GoExpressAccountCode", DALConn.NullValueDB(umaCarta_Porte.GoExpressAccountCode))

                    CM.Parameters.AddWithValue("@CTTExpressoAuthenticationID", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoAuthenticationID))
                    CM.Parameters.AddWithValue("@CTTExpressoClientId", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoClientId))
                    CM.Parameters.AddWithValue("@CTTExpressoContractId", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoContractId))
                    CM.Parameters.AddWithValue("@CTTExpressoUserId", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoUserId))

                    CM.Parameters.AddWithValue("@FilialDestino", DALConn.NullValueDB(umaCarta_Porte.FilialDestino))
                    CM.Parameters.AddWithValue("@Filial", DALConn.NullValueDB(umaCarta_Porte.Filial))

                    CM.Parameters.AddWithValue("@CartaPorteRecolha", DALConn.NullValueDB(umaCarta_Porte.CartaPorteRecolha))
                    CM.Parameters.AddWithValue("@N_Recolha", DALConn.NullValueDB(umaCarta_Porte.N_Recolha))
                    CM.Parameters.AddWithValue("@Data_Recolha", DALConn.NullValueDB(umaCarta_Porte.Data_Recolha))
                    CM.Parameters.AddWithValue("@DataRecolhaFinal", DALConn.NullValueDB(umaCarta_Porte.DataRecolhaFinal))

                    CM.Parameters.AddWithValue("@DataRecolhaInicial2", DALConn.NullValueDB(umaCarta_Porte.DataRecolhaInicial2))
                    CM.Parameters.AddWithValue("@DataRecolhaFinal2", DALConn.NullValueDB(umaCarta_Porte.DataRecolhaFinal2))

                    CM.Parameters.AddWithValue("@UPSCustosExpedicao", DALConn.NullValueDB(umaCarta_Porte.UPSCustosExpedicao))


                    CM.Parameters.AddWithValue("@CodigoAT", DALConn.NullValueDB(umaCarta_Porte.CodigoAT))
                    CM.Parameters.AddWithValue("@CentroCustos", DALConn.NullValueDB(umaCarta_Porte.CentroCustos))

                    CM.Parameters.AddWithValue("@AccessPointID", DALConn.NullValueDB(umaCarta_Porte.AccessPointID))
                    CM.Parameters.AddWithValue("@AccessPointMoradaID", DALConn.NullValueDB(umaCarta_Porte.AccessPointMoradaID))

                    ' Output parameter values can only be read after execution completes, so the
                    ' copy-back below must follow this call.
                    CM.ExecuteNonQuery()

                    ' These assignments overwrite the caller's values even where they were sent as
                    ' input, so whatever the procedure leaves in the parameter is what the object
                    ' ends up holding. For example, if Serie "A" is sent in and left unchanged,
                    ' Serie stays "A".
                    umaCarta_Porte.Serie = paramSerie.Value
                    umaCarta_Porte.Carta_Porte = paramNumCarta_Porte.Value
                    umaCarta_Porte.ID = paramID.Value.ToString()
                    umaCarta_Porte.CartaPorte = paramCarta_Porte.Value
                End Using

                ' Commit happens only after the values have been copied back. If anything above
                ' throws, Commit is skipped, and disposing the transaction rolls back the work
                ' done on it, including anything the address save wrote through it.
                trans.Commit()
            End Using
        End Using
    End Sub

    Public Sub Eliminar(ByVal Carta_Porte As Integer, ByVal Serie As String)
        ' Deletes one note identified by its number plus series. No transaction is opened here,
        ' and the Enterprise Library Database object opens and closes its own connection for this
        ' single call.
        Using CM As Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("Eliminar_Carta_Porte")
            ' Parameter names are passed to AddInParameter without the @ prefix written out in
            ' Inserir. Both values are sent exactly as received, with no empty-to-NULL mapping.
            DALConn.defaultDB.AddInParameter(CM, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(CM, "Serie", DbType.String, Serie)
            DALConn.defaultDB.ExecuteNonQuery(CM)
        End Using

    End Sub

End Class
