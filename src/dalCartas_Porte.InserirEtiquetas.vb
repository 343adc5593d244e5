' Reads and writes shipping-document data through stored procedures, in two independent methods of
' a partial data-access class. Ficha2 normalises a document number by cutting off everything from
' its last hyphen, runs a lookup procedure, and copies the first returned row column by column
' into a new clsCartas_Porte, returning Nothing when no row comes back. Inserir_Etiquetas sends
' every clsEtiqueta in a list to an insert procedure over one connection and one transaction, so
' the batch is stored all together or not at all. No state is shared between the two methods.
Imports System.Data.SqlClient
Imports Classes
Imports VB = Microsoft.VisualBasic

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Carta_Porte must not be Nothing, since IndexOf is called on it before any other check; the
    ''' result is either Nothing or an object filled from a single row.
    ''' </summary>
    Public Function Ficha2(ByVal Carta_Porte As String) As clsCartas_Porte
        Dim oReg As clsCartas_Porte = Nothing


        ' Trims from the last hyphen, not the first, so "ABC-123-2" becomes "ABC-123" and "ABC-7"
        ' becomes "ABC"; a value with no hyphen is passed through unchanged.
        If Carta_Porte.IndexOf("-") <> -1 Then
            Carta_Porte = Carta_Porte.Substring(0, Carta_Porte.LastIndexOf("-"))
        End If

        ' Both the command and the reader sit in Using blocks, so they are disposed even when a
        ' column read below throws.
        Using oCmd = defaultDB.GetStoredProcCommand("ver_Carta_Porte_Validacao")
            defaultDB.AddInParameter(oCmd, "Carta_Porte", DbType.String, Carta_Porte)
            Using oDr = defaultDB.ExecuteReader(oCmd)
                ' Only the first row is read; any further rows the procedure returns are ignored,
                ' and an empty result leaves oReg as Nothing for the caller.
                If oDr IsNot Nothing AndAlso oDr.Read() Then

                    oReg = New clsCartas_Porte

                    ' IIf is an ordinary function, so both branches are evaluated before the test
                    ' is applied; ID is the one field turned into its text form here, while the
                    ' fields below are assigned as the raw column value and converted to each
                    ' property's type on assignment. Every column named in this block must exist
                    ' in the procedure's result set, otherwise the reader's name indexer throws.
                    oReg.ID = VB.IIf(oDr("ID") Is DBNull.Value, Nothing, oDr("ID").ToString)
                    oReg.Carta_Porte = VB.IIf(oDr("Carta_Porte") Is DBNull.Value, Nothing, oDr("Carta_Porte"))
                    oReg.Serie = VB.IIf(oDr("Serie") Is DBNull.Value, Nothing, oDr("Serie"))
                    oReg.Utilizador = VB.IIf(oDr("Utilizador") Is DBNull.Value, Nothing, oDr("Utilizador"))
                    oReg.Cliente = VB.IIf(oDr("Cliente") Is DBNull.Value, Nothing, oDr("Cliente"))

                    oReg.Servico = VB.IIf(oDr("Servico") Is DBNull.Value, Nothing, oDr("Servico"))
                    oReg.De = VB.IIf(oDr("De") Is DBNull.Value, Nothing, oDr("De"))
                    oReg.NomeRemetente = VB.IIf(oDr("NomeRemetente") Is DBNull.Value, Nothing, oDr("NomeRemetente"))
                    oReg.TelefoneRemetente = VB.IIf(oDr("TelefoneRemetente") Is DBNull.Value, Nothing, oDr("TelefoneRemetente"))
                    oReg.Morada1Remetente = VB.IIf(oDr("Morada1Remetente") Is DBNull.Value, Nothing, oDr("Morada1Remetente"))
                    oReg.Morada2Remetente = VB.IIf(oDr("Morada2Remetente") Is DBNull.Value, Nothing, oDr("Morada2Remetente"))
                    oReg.CodigoPostalRemetente = VB.IIf(oDr("CodigoPostalRemetente") Is DBNull.Value, Nothing, oDr("CodigoPostalRemetente"))
                    oReg.CidadeRemetente = VB.IIf(oDr("CidadeRemetente") Is DBNull.Value, Nothing, oDr("CidadeRemetente"))
                    oReg.PaisRemetente = VB.IIf(oDr("PaisRemetente") Is DBNull.Value, Nothing, oDr("PaisRemetente"))
                    oReg.USA_EstadoRemetente = VB.IIf(oDr("USA_EstadoRemetente") Is DBNull.Value, Nothing, oDr("USA_EstadoRemetente"))

                    oReg.Para = VB.IIf(oDr("Para") Is DBNull.Value, Nothing, oDr("Para"))
                    oReg.NomeDestinatario = VB.IIf(oDr("NomeDestinatario") Is DBNull.Value, Nothing, oDr("NomeDestinatario"))
                    oReg.TelefoneDestinatario = VB.IIf(oDr("TelefoneDestinatario") Is DBNull.Value, Nothing, oDr("TelefoneDestinatario"))
                    oReg.Morada1Destinatario = VB.IIf(oDr("Morada1Destinatario") Is DBNull.Value, Nothing, oDr("Morada1Destinatario"))
                    oReg.Morada2Destinatario = VB.IIf(oDr("Morada2Destinatario") Is DBNull.Value, Nothing, oDr("Morada2Destinatario"))
                    oReg.CodigoPostalDestinatario = VB.IIf(oDr("CodigoPostalDestinatario") Is DBNull.Value, Nothing, oDr("CodigoPostalDestinatario"))
                    oReg.CidadeDestinatario = VB.IIf(oDr("CidadeDestinatario") Is DBNull.Value, Nothing, oDr("CidadeDestinatario"))
                    oReg.PaisDestinatario = VB.IIf(oDr("PaisDestinatario") Is DBNull.Value, Nothing, oDr("PaisDestinatario"))
                    oReg.USA_EstadoDestinatario = VB.IIf(oDr("USA_EstadoDestinatario") Is DBNull.Value, Nothing, oDr("USA_EstadoDestinatario"))
                    oReg.Tipo_Destinatario = VB.IIf(oDr("Tipo_Destinatario") Is DBNull.Value, Nothing, oDr("Tipo_Destinatario"))

                    ' Where a property is a value type such as a number, flag or date, assigning
                    ' Nothing for a DBNull column stores that type's default value, so a missing
                    ' value and a genuine zero or False look the same afterwards.
                    oReg.Contra_Reembolso = VB.IIf(oDr("Contra_Reembolso") Is DBNull.Value, Nothing, oDr("Contra_Reembolso"))
                    oReg.Valor = VB.IIf(oDr("Valor") Is DBNull.Value, Nothing, oDr("Valor"))
                    oReg.Contra_Reembolso_Valor = VB.IIf(oDr("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, oDr("Contra_Reembolso_Valor"))
                    oReg.Contra_Reembolso_Percentagem = VB.IIf(oDr("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, oDr("Contra_Reembolso_Percentagem"))
                    oReg.paga_observacoes = VB.IIf(oDr("paga_observacoes") Is DBNull.Value, Nothing, oDr("paga_observacoes"))
                    oReg.Empresa_Externa = VB.IIf(oDr("Empresa_Externa") Is DBNull.Value, Nothing, oDr("Empresa_Externa"))
                    oReg.Num_Carta_Porte_Ext = VB.IIf(oDr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, oDr("Num_Carta_Porte_Ext"))
                    oReg.Servico_Ext = VB.IIf(oDr("Servico_Ext") Is DBNull.Value, Nothing, oDr("Servico_Ext"))
                    oReg.Total_Pacotes = VB.IIf(oDr("Total_Pacotes") Is DBNull.Value, Nothing, oDr("Total_Pacotes"))
                    oReg.Total_Kgs = VB.IIf(oDr("Total_Kgs") Is DBNull.Value, Nothing, oDr("Total_Kgs"))
                    oReg.Relacao = VB.IIf(oDr("Relacao") Is DBNull.Value, Nothing, oDr("Relacao"))

                    oReg.Taxa_Combustivel = VB.IIf(oDr("Taxa_Combustivel") Is DBNull.Value, Nothing, oDr("Taxa_Combustivel"))
                    oReg.Taxa_Combustivel_Desconto = VB.IIf(oDr("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, oDr("Taxa_Combustivel_Desconto"))
                    oReg.Total = VB.IIf(oDr("Total") Is DBNull.Value, Nothing, oDr("Total"))
                    oReg.Data = VB.IIf(oDr("Data") Is DBNull.Value, Nothing, oDr("Data"))
                    oReg.Estado = VB.IIf(oDr("Estado") Is DBNull.Value, Nothing, oDr("Estado"))
                    oReg.Hora_Fecho = VB.IIf(oDr("Hora_Fecho") Is DBNull.Value, Nothing, oDr("Hora_Fecho"))
                    oReg.validacao = VB.IIf(oDr("validacao") Is DBNull.Value, Nothing, oDr("validacao"))
                    oReg.Tipo = VB.IIf(oDr("Tipo") Is DBNull.Value, Nothing, oDr("Tipo"))


                    oReg.Pri_NumDoc = VB.IIf(oDr("Pri_NumDoc") Is DBNull.Value, Nothing, oDr("Pri_NumDoc"))
                    oReg.Pri_TipoDoc = VB.IIf(oDr("Pri_TipoDoc") Is DBNull.Value, Nothing, oDr("Pri_TipoDoc"))
                    oReg.Pri_Serie = VB.IIf(oDr("Pri_Serie") Is DBNull.Value, Nothing, oDr("Pri_Serie"))
                    oReg.Pri_Filial = VB.IIf(oDr("Pri_Filial") Is DBNull.Value, Nothing, oDr("Pri_Filial"))

                    oReg.Tipo_Pacote = VB.IIf(oDr("Tipo_Pacote") Is DBNull.Value, Nothing, oDr("Tipo_Pacote"))
                    oReg.Pedido_Documento = VB.IIf(oDr("Pedido_Documento") Is DBNull.Value, Nothing, oDr("Pedido_Documento"))
                    oReg.Pedido_Documento_Observacoes = VB.IIf(oDr("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, oDr("Pedido_Documento_Observacoes"))
                    oReg.Forma_Irregular = VB.IIf(oDr("Forma_Irregular") Is DBNull.Value, Nothing, oDr("Forma_Irregular"))
                    oReg.Valor_Forma_Irregular = VB.IIf(oDr("Valor_Forma_Irregular") Is DBNull.Value, Nothing, oDr("Valor_Forma_Irregular"))
                    oReg.Seguro = VB.IIf(oDr("Seguro") Is DBNull.Value, Nothing, oDr("Seguro"))
                    oReg.Valor_Mercadoria = VB.IIf(oDr("Valor_Mercadoria") Is DBNull.Value, Nothing, oDr("Valor_Mercadoria"))
                    oReg.Seguro_Valor = VB.IIf(oDr("Seguro_Valor") Is DBNull.Value, Nothing, oDr("Seguro_Valor"))
                    oReg.Seguro_Desconto = VB.IIf(oDr("Seguro_Desconto") Is DBNull.Value, Nothing, oDr("Seguro_Desconto"))
                    oReg.Recolha_Entrega = VB.IIf(oDr("Recolha_Entrega") Is DBNull.Value, Nothing, oDr("Recolha_Entrega"))
                    oReg.Recolha_Pacotes = VB.IIf(oDr("Recolha_Pacotes") Is DBNull.Value, Nothing, oDr("Recolha_Pacotes"))

                    oReg.EmailRemetente = VB.IIf(oDr("EmailRemetente") Is DBNull.Value, Nothing, oDr("EmailRemetente"))
                    oReg.EmailDestinatario = VB.IIf(oDr("EmailDestinatario") Is DBNull.Value, Nothing, oDr("EmailDestinatario"))

                    oReg.ReferenciaCliente = VB.IIf(oDr("ReferenciaCliente") Is DBNull.Value, Nothing, oDr("ReferenciaCliente"))
                    oReg.AgenciaEnvialia = VB.IIf(oDr("AgenciaEnvialia") Is DBNull.Value, Nothing, oDr("AgenciaEnvialia"))

                    oReg.ContaTerceirosCodigoPostal = VB.IIf(oDr("ContaTerceirosCodigoPostal") Is DBNull.Value, Nothing, oDr("ContaTerceirosCodigoPostal"))
                    oReg.ContaTerceirosPais = VB.IIf(oDr("ContaTerceirosPais") Is DBNull.Value, Nothing, oDr("ContaTerceirosPais"))

                    oReg.DataEntregaInicial = VB.IIf(oDr("DataEntregaInicial") Is DBNull.Value, Nothing, oDr("DataEntregaInicial"))
                    oReg.DataEntregaFinal = VB.IIf(oDr("DataEntregaFinal") Is DBNull.Value, Nothing, oDr("DataEntregaFinal"))

                    oReg.UPSCustosExpedicao = VB.IIf(oDr("UPSCustosExpedicao") Is DBNull.Value, Nothing, oDr("UPSCustosExpedicao"))

                    ' These last two fields go through the class's NullValueString helper instead
                    ' of the IIf pattern used for every column above.
                    oReg.CodigoAT = NullValueString(oDr("CodigoAT"))
                    oReg.CentroCustos = NullValueString(oDr("CentroCustos"))

                End If
            End Using
        End Using


        'retornar
        Return oReg

    End Function

    ''' <summary>
    ''' lista must not be Nothing, because For Each would throw before any insert; an empty list
    ''' opens and commits a transaction that writes nothing.
    ''' </summary>
    Public Sub Inserir_Etiquetas(lista As List(Of clsEtiqueta))


        ' The connection lives only for this call and is closed by the Using block even when an
        ' insert fails.
        Using conn = New SqlConnection(StringCnn)

            ' The connection has to be open before BeginTransaction can be called on it.
            conn.Open()
            'começar transação
            Using trans = conn.BeginTransaction

                ' Items are inserted one by one in list order, with a fresh command each time, so
                ' parameters from one item never carry over into the next.
                For Each reg As clsEtiqueta In lista

                    ' Passing trans is required: SqlClient refuses to run a command on a
                    ' connection with a pending local transaction unless the command is enlisted
                    ' in that transaction.
                    Using comm = New SqlCommand("Inserir_Carta_Porte_Etiqueta_2", conn, trans)

                        comm.CommandType = CommandType.StoredProcedure
                        ' The item's Carta_Porte value is sent as the @Carta_Porte_ID parameter;
                        ' AddWithValue infers each parameter's SQL type from the runtime type of
                        ' the value it is given.
                        comm.Parameters.AddWithValue("@Carta_Porte_ID", NullValueDB(reg.Carta_Porte))
                        comm.Parameters.AddWithValue("@Pacote", NullValueDB(reg.Pacote))
                        comm.Parameters.AddWithValue("@Etiqueta", NullValueDB(reg.Etiqueta))
                        comm.Parameters.AddWithValue("@Carta_Porte_Ext", NullValueDB(reg.Carta_Porte_Ext))
                        comm.Parameters.AddWithValue("@Tipo", NullValueDB(reg.Tipo))

                        ' If any insert throws, execution leaves the loop before Commit, and
                        ' disposing the uncommitted transaction rolls back the rows already
                        ' inserted for earlier items.
                        comm.ExecuteNonQuery()

                    End Using

                Next

                ' Commit is reached only after every item has been inserted, which makes the whole
                ' list a single all-or-nothing write.
                trans.Commit()

            End Using


        End Using

    End Sub

End Class
