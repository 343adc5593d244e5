' Saves changes to an existing clsCartas_Porte record in SQL Server through the
' Alterar_Carta_Porte stored procedure. Alterar can first write a serialized snapshot of the
' object to DALConn.PastaXML. It then fills in derived fields on the object, saves the access
' point address and runs the procedure, all on one connection and one transaction. The caller's
' object is changed in place (Relacao, Taxa_Combustivel, Total_Pacotes, AccessPointMoradaID and
' whatever Calcular_Precos sets), so after the call it holds exactly the values that were sent.
Imports System.Data.SqlClient
Imports Classes
Imports System.Linq.Expressions
Imports Transportes.Global.Common.TextFormat

Partial Public Class dalCartas_Porte
    Inherits dalBase


#Region "Gravar"

    ''' <summary>
    ''' Expects Servico_Ficha and Pacotes to be set, because both are read without a null check.
    ''' AccessPointMorada must also be set whenever AccessPointID is non-empty. Operador is written
    ''' to the database and also used in the snapshot file name.
    ''' </summary>
    Public Sub Alterar(ByVal umaCarta_Porte As clsCartas_Porte, ByVal Operador As String)


        ' The snapshot is written before any database work, so it exists even if the update later
        ' fails. The new Guid keeps each call's file distinct: Serie "A", Carta_Porte 123 and
        ' Operador "op" give a name like "A123-<guid>-op.xml", so repeated saves of the same
        ' record never overwrite each other.
        If Not String.IsNullOrEmpty(DALConn.PastaXML) Then
            DALConn.EscreverXML(System.IO.Path.Combine(DALConn.PastaXML, $"{umaCarta_Porte.Serie}{umaCarta_Porte.Carta_Porte}-{System.Guid.NewGuid.ToString}-{Operador}.xml"), TextFormatHelper.SerializeObject(Of clsCartas_Porte)(umaCarta_Porte))
        End If

        ' If any step below throws before Commit, disposing the uncommitted transaction rolls it
        ' back. That undoes both the address save and the stored procedure's changes.
        Using cnn As New SqlConnection(DALConn.StringCnn)

            'Verificar se a base de dados está disponível e abrir conexão
            cnn.Open()

            Using transaction As SqlTransaction = cnn.BeginTransaction

                ' Both values come from the service and are assigned before Calcular_Precos runs,
                ' so that call sees the service's current conversion and fuel rate rather than
                ' values left on the object from an earlier load.
                umaCarta_Porte.Relacao = umaCarta_Porte.Servico_Ficha.Conversao
                umaCarta_Porte.Taxa_Combustivel = umaCarta_Porte.Servico_Ficha.Taxa_Combustivel

                ' The price fields passed below, such as @Total and the insurance and
                ' cash-on-delivery values, are read from the object only after this call has run.
                Calcular_Precos(umaCarta_Porte)

                ' The count is taken from the list itself, so the stored total always matches the
                ' number of package elements built for @Pacotes. Three items in Pacotes give
                ' Total_Pacotes = 3.
                umaCarta_Porte.Total_Pacotes = umaCarta_Porte.Pacotes.Count

                ' The address is saved only when an access point is chosen, on the same connection
                ' and transaction, so it commits or rolls back together with the record.
                ' AccessPointMoradaID is read after Gravar, so any value Gravar sets on Morada is
                ' the one sent. When AccessPointID is empty, AccessPointMoradaID keeps whatever it
                ' already held.
                If Not String.IsNullOrEmpty(umaCarta_Porte.AccessPointID) Then
                    dalMoradas.GetInstance.Gravar(umaCarta_Porte.AccessPointMorada, cnn, transaction)
                    umaCarta_Porte.AccessPointMoradaID = umaCarta_Porte.AccessPointMorada.Morada
                End If

                ' A command on a connection with an open transaction must be given that
                ' transaction, otherwise SqlClient refuses to execute it.
                Using myCommand As New SqlCommand("Alterar_Carta_Porte", cnn, transaction)

                    myCommand.CommandType = CommandType.StoredProcedure

                    With myCommand.Parameters

                        .AddWithValue("@Carta_Porte", umaCarta_Porte.Carta_Porte)
                        ' For these text fields, both Nothing and "" are sent as database NULL.
                        .AddWithValue("@Serie", If(Not String.IsNullOrEmpty(umaCarta_Porte.Serie), umaCarta_Porte.Serie, DBNull.Value))
                        .AddWithValue("@Utilizador", If(Not String.IsNullOrEmpty(umaCarta_Porte.Utilizador), umaCarta_Porte.Utilizador, DBNull.Value))
                        .AddWithValue("@Cliente", If(Not String.IsNullOrEmpty(umaCarta_Porte.Cliente), umaCarta_Porte.Cliente, DBNull.Value))
                        .AddWithValue("@Servico", If(Not String.IsNullOrEmpty(umaCarta_Porte.Servico), umaCarta_Porte.Servico, DBNull.Value))

                        ' De and Para differ from the fields around them: a missing value is sent
                        ' as an empty string, never NULL.
                        .AddWithValue("@De", If(String.IsNullOrEmpty(umaCarta_Porte.De), "", umaCarta_Porte.De))
                        .AddWithValue("@NomeRemetente", If(Not String.IsNullOrEmpty(umaCarta_Porte.NomeRemetente), umaCarta_Porte.NomeRemetente, DBNull.Value))
                        .AddWithValue("@TelefoneRemetente", If(Not String.IsNullOrEmpty(umaCarta_Porte.TelefoneRemetente), umaCarta_Porte.TelefoneRemetente, DBNull.Value))
                        .AddWithValue("@Morada1Remetente", If(Not String.IsNullOrEmpty(umaCarta_Porte.Morada1Remetente), umaCarta_Porte.Morada1Remetente, DBNull.Value))
                        .AddWithValue("@Morada2Remetente", If(Not String.IsNullOrEmpty(umaCarta_Porte.Morada2Remetente), umaCarta_Porte.Morada2Remetente, DBNull.Value))
                        .AddWithValue("@CodigoPostalRemetente", If(Not String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalRemetente), umaCarta_Porte.CodigoPostalRemetente, DBNull.Value))
                        .AddWithValue("@CidadeRemetente", If(Not String.IsNullOrEmpty(umaCarta_Porte.CidadeRemetente), umaCarta_Porte.CidadeRemetente, DBNull.Value))
                        .AddWithValue("@PaisRemetente", If(Not String.IsNullOrEmpty(umaCarta_Porte.PaisRemetente), umaCarta_Porte.PaisRemetente, DBNull.Value))
                        .AddWithValue("@USA_EstadoRemetente", If(Not String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoRemetente), umaCarta_Porte.USA_EstadoRemetente, DBNull.Value))

                        ' Same rule as @De: an empty or missing Para is stored as "", not NULL.
                        .AddWithValue("@Para", If(String.IsNullOrEmpty(umaCarta_Porte.Para), "", umaCarta_Porte.Para))
                        .AddWithValue("@NomeDestinatario", If(Not String.IsNullOrEmpty(umaCarta_Porte.NomeDestinatario), umaCarta_Porte.NomeDestinatario, DBNull.Value))
                        .AddWithValue("@TelefoneDestinatario", If(Not String.IsNullOrEmpty(umaCarta_Porte.TelefoneDestinatario), umaCarta_Porte.TelefoneDestinatario, DBNull.Value))
                        .AddWithValue("@Morada1Destinatario", If(Not String.IsNullOrEmpty(umaCarta_Porte.Morada1Destinatario), umaCarta_Porte.Morada1Destinatario, DBNull.Value))
                        .AddWithValue("@Morada2Destinatario", If(Not String.IsNullOrEmpty(umaCarta_Porte.Morada2Destinatario), umaCarta_Porte.Morada2Destinatario, DBNull.Value))
                        .AddWithValue("@CodigoPostalDestinatario", If(Not String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalDestinatario), umaCarta_Porte.CodigoPostalDestinatario, DBNull.Value))
                        .AddWithValue("@CidadeDestinatario", If(Not String.IsNullOrEmpty(umaCarta_Porte.CidadeDestinatario), umaCarta_Porte.CidadeDestinatario, DBNull.Value))
                        .AddWithValue("@PaisDestinatario", If(Not String.IsNullOrEmpty(umaCarta_Porte.PaisDestinatario), umaCarta_Porte.PaisDestinatario, DBNull.Value))
                        .AddWithValue("@USA_EstadoDestinatario", If(Not String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoDestinatario), umaCarta_Porte.USA_EstadoDestinatario, DBNull.Value))
                        ' Value-type fields such as flags, amounts, dates and counts are passed as
                        ' they are, with no NULL mapping.
                        .AddWithValue("@Tipo_Destinatario", umaCarta_Porte.Tipo_Destinatario)
                        .AddWithValue("@Contra_Reembolso", umaCarta_Porte.Contra_Reembolso)
                        .AddWithValue("@Valor", umaCarta_Porte.Valor)
                        .AddWithValue("@Contra_Reembolso_Valor", umaCarta_Porte.Contra_Reembolso_Valor)
                        .AddWithValue("@Contra_Reembolso_Percentagem", umaCarta_Porte.Contra_Reembolso_Percentagem)
                        .AddWithValue("@paga_observacoes", If(Not String.IsNullOrEmpty(umaCarta_Porte.paga_observacoes), umaCarta_Porte.paga_observacoes, DBNull.Value))
                        .AddWithValue("@Empresa_Externa", If(Not String.IsNullOrEmpty(umaCarta_Porte.Empresa_Externa), umaCarta_Porte.Empresa_Externa, DBNull.Value))
                        .AddWithValue("@Num_Carta_Porte_Ext", If(Not String.IsNullOrEmpty(umaCarta_Porte.Num_Carta_Porte_Ext), umaCarta_Porte.Num_Carta_Porte_Ext, DBNull.Value))
                        .AddWithValue("@Servico_Ext", If(Not String.IsNullOrEmpty(umaCarta_Porte.Servico_Ext), umaCarta_Porte.Servico_Ext, DBNull.Value))
                        .AddWithValue("@Total_Pacotes", umaCarta_Porte.Total_Pacotes)
                        .AddWithValue("@Total_Kgs", umaCarta_Porte.Total_Kgs)
                        .AddWithValue("@Relacao", umaCarta_Porte.Relacao)
                        .AddWithValue("@Taxa_Combustivel", umaCarta_Porte.Taxa_Combustivel)
                        .AddWithValue("@Taxa_Combustivel_Desconto", umaCarta_Porte.Taxa_Combustivel_Desconto)
                        .AddWithValue("@Total", umaCarta_Porte.Total)
                        .AddWithValue("@Data", umaCarta_Porte.Data)
                        .AddWithValue("@Tipo", umaCarta_Porte.Tipo)
                        .AddWithValue("@Tipo_Pacote", If(Not String.IsNullOrEmpty(umaCarta_Porte.Tipo_Pacote), umaCarta_Porte.Tipo_Pacote, DBNull.Value))
                        .AddWithValue("@Pedido_Documento", umaCarta_Porte.Pedido_Documento)
                        .AddWithValue("@Pedido_Documento_Observacoes", If(Not String.IsNullOrEmpty(umaCarta_Porte.Pedido_Documento_Observacoes), umaCarta_Porte.Pedido_Documento_Observacoes, DBNull.Value))
                        .AddWithValue("@Forma_Irregular", umaCarta_Porte.Forma_Irregular)
                        .AddWithValue("@Valor_Forma_Irregular", umaCarta_Porte.Valor_Forma_Irregular)
                        .AddWithValue("@Seguro", umaCarta_Porte.Seguro)
                        .AddWithValue("@Valor_Mercadoria", umaCarta_Porte.Valor_Mercadoria)
                        .AddWithValue("@Seguro_Valor", umaCarta_Porte.Seguro_Valor)
                        .AddWithValue("@Seguro_Desconto", umaCarta_Porte.Seguro_Desconto)
                        .AddWithValue("@Recolha_Entrega", umaCarta_Porte.Recolha_Entrega)
                        .AddWithValue("@Recolha_Pacotes", umaCarta_Porte.Recolha_Pacotes)

                        ' From here on, turning an empty value into a database NULL is left to
                        ' DALConn.NullValueDB rather than the inline IsNullOrEmpty test used
                        ' above.
                        .AddWithValue("@EmailRemetente", DALConn.NullValueDB(umaCarta_Porte.EmailRemetente))
                        .AddWithValue("@EmailDestinatario", DALConn.NullValueDB(umaCarta_Porte.EmailDestinatario))
                        .AddWithValue("@ReferenciaCliente", DALConn.NullValueDB(umaCarta_Porte.ReferenciaCliente))
                        .AddWithValue("@PagamentoPortes", DALConn.NullValueDB(umaCarta_Porte.PagamentoPortes))
                        .AddWithValue("@ContaTerceiros", DALConn.NullValueDB(umaCarta_Porte.ContaTerceiros))
                        .AddWithValue("@EntregaSabado", DALConn.NullValueDB(umaCarta_Porte.EntregaSabado))
                        .AddWithValue("@AgenciaEnvialia", DALConn.NullValueDB(umaCarta_Porte.AgenciaEnvialia))
                        .AddWithValue("@ContaTerceirosCodigoPostal", DALConn.NullValueDB(umaCarta_Porte.ContaTerceirosCodigoPostal))
                        .AddWithValue("@ContaTerceirosPais", DALConn.NullValueDB(umaCarta_Porte.ContaTerceirosPais))
                        .AddWithValue("@PagamentoDespesasAlfandegarias", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegarias))
                        .AddWithValue("@PagamentoDespesasAlfandegariasConta", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasConta))
                        .AddWithValue("@PagamentoDespesasAlfandegariasCodigoPostal", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal))
                        .AddWithValue("@PagamentoDespesasAlfandegariasPais", DALConn.NullValueDB(umaCarta_Porte.PagamentoDespesasAlfandegariasPais))
                        .AddWithValue("@CobrancaDinheiro", DALConn.NullValueDB(umaCarta_Porte.CobrancaDinheiro))
                        .AddWithValue("@ServicoFaturacao", DALConn.NullValueDB(umaCarta_Porte.ServicoFaturacao))
                        ' This is the same Operador used in the snapshot file name, so the file
                        ' and the row can be matched.
                        .AddWithValue("@Operador", DALConn.NullValueDB(Operador))
                        .AddWithValue("@CodigoClienteEnvialia", DALConn.NullValueDB(umaCarta_Porte.CodigoClienteEnvialia))

                        ' Delivery and collection window values go through the same NullValueDB
                        ' mapping as the other optional fields.
                        .AddWithValue("@DataEntregaInicial", DALConn.NullValueDB(umaCarta_Porte.DataEntregaInicial))
                        .AddWithValue("@DataEntregaFinal", DALConn.NullValueDB(umaCarta_Porte.DataEntregaFinal))
                        .AddWithValue("@GoExpressAccountCode", DALConn.NullValueDB(umaCarta_Porte.GoExpressAccountCode))

                        .AddWithValue("@CTTExpressoAuthenticationID", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoAuthenticationID))
                        .AddWithValue("@CTTExpressoClientId", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoClientId))
                        .AddWithValue("@CTTExpressoContractId", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoContractId))
                        .AddWithValue("@CTTExpressoUserId", DALConn.NullValueDB(umaCarta_Porte.CTTExpressoUserId))
                        .AddWithValue("@FilialDestino", DALConn.NullValueDB(umaCarta_Porte.FilialDestino))
                        .AddWithValue("@Filial", DALConn.NullValueDB(umaCarta_Porte.Filial))
                        .AddWithValue("@CartaPorteRecolha", DALConn.NullValueDB(umaCarta_Porte.CartaPorteRecolha))
                        .AddWithValue("@N_Recolha", DALConn.NullValueDB(umaCarta_Porte.N_Recolha))
                        .AddWithValue("@Data_Recolha", DALConn.NullValueDB(umaCarta_Porte.Data_Recolha))
                        .AddWithValue("@DataRecolhaFinal", DALConn.NullValueDB(umaCarta_Porte.DataRecolhaFinal))
                        .AddWithValue("@DataRecolhaInicial2", DALConn.NullValueDB(umaCarta_Porte.DataRecolhaInicial2))
                        .AddWithValue("@DataRecolhaFinal2", DALConn.NullValueDB(umaCarta_Porte.DataRecolhaFinal2))
                        .AddWithValue("@UPSCustosExpedicao", DALConn.NullValueDB(umaCarta_Porte.UPSCustosExpedicao))
                        .AddWithValue("@CodigoAT", DALConn.NullValueDB(umaCarta_Porte.CodigoAT))
                        .AddWithValue("@CentroCustos", DALConn.NullValueDB(umaCarta_Porte.CentroCustos))
                        .AddWithValue("@AccessPointID", DALConn.NullValueDB(umaCarta_Porte.AccessPointID))
                        .AddWithValue("@AccessPointMoradaID", DALConn.NullValueDB(umaCarta_Porte.AccessPointMoradaID))

                        ' Packages are sent as one XML string. Each package becomes its child
                        ' elements, joining with "</Pacote><Pacote>" and wrapping in
                        ' "<Pacotes><Pacote>…</Pacote></Pacotes>" gives one Pacote element per
                        ' package, so two packages give
                        ' "<Pacotes><Pacote>…</Pacote><Pacote>…</Pacote></Pacotes>". Only
                        ' Descricao is escaped, so characters like & or < in a description stay
                        ' valid XML; the other values are inserted with their default string form
                        ' in the current culture. An empty list joins to "", which still produces
                        ' a single empty <Pacote></Pacote> while Total_Pacotes is 0.
                        .AddWithValue("@Pacotes", $"<Pacotes><Pacote>{String.Join("</Pacote><Pacote>", umaCarta_Porte.Pacotes.Select(Function(x) $"<Id_Pacote>{x.Id_Pacote}</Id_Pacote><Tipo_Pacote>{x.Tipo_Pacote}</Tipo_Pacote><Descricao>{System.Security.SecurityElement.Escape(x.Descricao)}</Descricao><Peso>{x.Peso}</Peso><Comprimento>{x.Comprimento}</Comprimento><Largura>{x.Largura}</Largura><Altura>{x.Altura}</Altura>").ToArray)}</Pacote></Pacotes>")

                    End With

                    ' The affected-row count is not checked. An error raised by the procedure
                    ' surfaces here as a SqlException, skips Commit and leads to rollback.
                    myCommand.ExecuteNonQuery()

                End Using

                ' Commit is reached only after the address save and the procedure have both
                ' succeeded, making the whole update one unit of work.
                transaction.Commit()

            End Using

        End Using

    End Sub

#End Region

End Class
