' Runs the stored procedure ver_Cartas_Porte_Seguimento_Cliente and turns its two result sets into
' a list of clsServico_Cartas_Porte groups, one per distinct ServicoNome value. Each group holds
' clsSCartas_Porte objects built from the first table. Each of those gets its clsCP_Pacotes built
' from the second table, matched on the ID column compared as text. The whole reply is loaded into
' a DataSet and the connection is closed before any mapping starts, so the mapping works only on
' in-memory rows.
Imports System.Data.SqlClient
Imports Classes
Imports VDB = VistaDB
Imports Transportes.Global.Common

Partial Public Class dalCartas_Porte
    Inherits dalBase

#Region "Lista - Ver"


    ''' <summary>
    ''' Returns the groups in the order their ServicoNome first appears in the first result set. An
    ''' empty Cliente and a False Datas are passed to the procedure as DBNull rather than as values.
    ''' </summary>
    Public Function Ver_CP_Seguimentos_Cliente(ByVal Cliente As String, ByVal Datas As Boolean, ByVal Data_Inicio As Date, ByVal Data_Fim As Date) As List(Of clsServico_Cartas_Porte)

        Dim oColCP As New List(Of clsServico_Cartas_Porte)

        ' The DataSet encloses the connection so that the rows are still available after the
        ' connection is disposed.
        Using DS As New DataSet
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using oDataAdapter As New SqlDataAdapter("ver_Cartas_Porte_Seguimento_Cliente", cnn)
                    oDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure

                    ' Both Nothing and "" become DBNull, so the procedure never sees an empty
                    ' string for this parameter.
                    oDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
                    ' When Datas is False, Data_Inicio and Data_Fim are ignored and both date
                    ' parameters go as DBNull.
                    oDataAdapter.SelectCommand.Parameters.AddWithValue("@Data_Inicio", If(Datas, Data_Inicio, DBNull.Value))
                    oDataAdapter.SelectCommand.Parameters.AddWithValue("@Data_Fim", If(Datas, Data_Fim, DBNull.Value))
                    ' Fill adds one DataTable per result set, in the order the procedure returns
                    ' them: Tables(0) for the carta de porte rows and Tables(1) for the package
                    ' rows.
                    oDataAdapter.Fill(DS)
                End Using
                cnn.Close()
            End Using

            ' Mapping needs exactly two tables; any other count skips the mapping, and an empty
            ' list is returned without an error.
            If DS IsNot Nothing AndAlso DS.Tables.Count = 2 Then
                For Each Fila As DataRow In DS.Tables(0).Rows

                    ' Linear search over the groups built so far, using late-bound equality
                    ' against the row value. Example: rows with ServicoNome A, B, A give two
                    ' groups, A with two entries and B with one.
                    Dim oServiço = oColCP.Where(Function(f) f.Servico = Fila("ServicoNome")).FirstOrDefault

                    If oServiço Is Nothing Then
                        oServiço = New clsServico_Cartas_Porte
                        oServiço.Servico = Fila("ServicoNome")

                        oColCP.Add(oServiço)
                    End If

                    Dim oSCP As New clsSCartas_Porte
                    ' The object is added to its group before its fields are set; later
                    ' assignments still show up through the list because it holds the same
                    ' reference.
                    oServiço.Cartas_Porte.Add(oSCP)

                    ' A null Incidencia counts as False rather than Nothing.
                    oSCP.Incidencia = If(Fila("Incidencia") Is DBNull.Value, False, Fila("Incidencia"))
                    ' The group flag is only ever set, never cleared, so one entry with an
                    ' incidence marks the whole group.
                    If oSCP.Incidencia Then oServiço.Incidencia = True
                    ' ID is kept as a string because the package rows below are matched by
                    ' comparing their ID text with this value. A null ID becomes Nothing, which VB
                    ' string comparison treats as equal to "". It therefore matches package rows
                    ' whose ID is DBNull, since DBNull.ToString gives "".
                    oSCP.ID = IIf(Fila("ID") Is DBNull.Value, Nothing, Fila("ID").ToString)
                    ' IIf evaluates both branches and returns Object. If the target property is a
                    ' value type, Nothing is converted to that type's default, such as 0 or False.
                    oSCP.Carta_Porte = IIf(Fila("Carta_Porte") Is DBNull.Value, Nothing, Fila("Carta_Porte"))
                    oSCP.Serie = IIf(Fila("Serie") Is DBNull.Value, Nothing, Fila("Serie"))
                    oSCP.Utilizador = IIf(Fila("Utilizador") Is DBNull.Value, Nothing, Fila("Utilizador"))

                    oSCP.Cliente = IIf(Fila("Cliente") Is DBNull.Value, Nothing, Fila("Cliente"))
                    oSCP.Servico = IIf(Fila("Servico") Is DBNull.Value, Nothing, Fila("Servico"))
                    oSCP.De = IIf(Fila("De") Is DBNull.Value, Nothing, Fila("De"))
                    oSCP.NomeRemetente = IIf(Fila("NomeRemetente") Is DBNull.Value, Nothing, Fila("NomeRemetente"))
                    oSCP.TelefoneRemetente = IIf(Fila("TelefoneRemetente") Is DBNull.Value, Nothing, Fila("TelefoneRemetente"))
                    oSCP.Morada1Remetente = IIf(Fila("Morada1Remetente") Is DBNull.Value, Nothing, Fila("Morada1Remetente"))
                    oSCP.Morada2Remetente = IIf(Fila("Morada2Remetente") Is DBNull.Value, Nothing, Fila("Morada2Remetente"))
                    oSCP.CodigoPostalRemetente = IIf(Fila("CodigoPostalRemetente") Is DBNull.Value, Nothing, Fila("CodigoPostalRemetente"))
                    oSCP.CidadeRemetente = IIf(Fila("CidadeRemetente") Is DBNull.Value, Nothing, Fila("CidadeRemetente"))
                    oSCP.PaisRemetente = IIf(Fila("PaisRemetente") Is DBNull.Value, Nothing, Fila("PaisRemetente"))
                    oSCP.USA_EstadoRemetente = IIf(Fila("USA_EstadoRemetente") Is DBNull.Value, Nothing, Fila("USA_EstadoRemetente"))

                    oSCP.Para = IIf(Fila("Para") Is DBNull.Value, Nothing, Fila("Para"))
                    oSCP.NomeDestinatario = IIf(Fila("NomeDestinatario") Is DBNull.Value, Nothing, Fila("NomeDestinatario"))
                    oSCP.TelefoneDestinatario = IIf(Fila("TelefoneDestinatario") Is DBNull.Value, Nothing, Fila("TelefoneDestinatario"))
                    oSCP.Morada1Destinatario = IIf(Fila("Morada1Destinatario") Is DBNull.Value, Nothing, Fila("Morada1Destinatario"))
                    oSCP.Morada2Destinatario = IIf(Fila("Morada2Destinatario") Is DBNull.Value, Nothing, Fila("Morada2Destinatario"))
                    oSCP.CodigoPostalDestinatario = IIf(Fila("CodigoPostalDestinatario") Is DBNull.Value, Nothing, Fila("CodigoPostalDestinatario"))
                    oSCP.CidadeDestinatario = IIf(Fila("CidadeDestinatario") Is DBNull.Value, Nothing, Fila("CidadeDestinatario"))
                    oSCP.PaisDestinatario = IIf(Fila("PaisDestinatario") Is DBNull.Value, Nothing, Fila("PaisDestinatario"))
                    oSCP.USA_EstadoDestinatario = IIf(Fila("USA_EstadoDestinatario") Is DBNull.Value, Nothing, Fila("USA_EstadoDestinatario"))
                    oSCP.Tipo_Destinatario = IIf(Fila("Tipo_Destinatario") Is DBNull.Value, Nothing, Fila("Tipo_Destinatario"))

                    ' The payment-on-delivery fields are copied as returned; no amount is
                    ' recomputed from Valor or the percentage here.
                    oSCP.Contra_Reembolso = IIf(Fila("Contra_Reembolso") Is DBNull.Value, Nothing, Fila("Contra_Reembolso"))
                    oSCP.Valor = IIf(Fila("Valor") Is DBNull.Value, Nothing, Fila("Valor"))
                    oSCP.Contra_Reembolso_Valor = IIf(Fila("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, Fila("Contra_Reembolso_Valor"))
                    oSCP.Contra_Reembolso_Percentagem = IIf(Fila("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, Fila("Contra_Reembolso_Percentagem"))
                    oSCP.paga_observacoes = IIf(Fila("paga_observacoes") Is DBNull.Value, Nothing, Fila("paga_observacoes"))

                    oSCP.Empresa_Externa = IIf(Fila("Empresa_Externa") Is DBNull.Value, Nothing, Fila("Empresa_Externa"))
                    oSCP.Num_Carta_Porte_Ext = IIf(Fila("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, Fila("Num_Carta_Porte_Ext"))
                    oSCP.Servico_Ext = IIf(Fila("Servico_Ext") Is DBNull.Value, Nothing, Fila("Servico_Ext"))

                    ' The totals come from the procedure as stored and are not recalculated from
                    ' the package rows attached below.
                    oSCP.Total_Pacotes = IIf(Fila("Total_Pacotes") Is DBNull.Value, Nothing, Fila("Total_Pacotes"))
                    oSCP.Total_Kgs = IIf(Fila("Total_Kgs") Is DBNull.Value, Nothing, Fila("Total_Kgs"))
                    oSCP.Relacao = IIf(Fila("Relacao") Is DBNull.Value, Nothing, Fila("Relacao"))
                    oSCP.Taxa_Combustivel = IIf(Fila("Taxa_Combustivel") Is DBNull.Value, Nothing, Fila("Taxa_Combustivel"))
                    oSCP.Taxa_Combustivel_Desconto = IIf(Fila("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, Fila("Taxa_Combustivel_Desconto"))
                    oSCP.Total = IIf(Fila("Total") Is DBNull.Value, Nothing, Fila("Total"))

                    ' A null Data becomes Nothing; for a Date property that means Date.MinValue.
                    oSCP.Data = IIf(Fila("Data") Is DBNull.Value, Nothing, Fila("Data"))
                    oSCP.Estado = IIf(Fila("Estado") Is DBNull.Value, Nothing, Fila("Estado"))
                    oSCP.Hora_Fecho = IIf(Fila("Hora_Fecho") Is DBNull.Value, Nothing, Fila("Hora_Fecho"))
                    oSCP.validacao = IIf(Fila("validacao") Is DBNull.Value, Nothing, Fila("validacao"))
                    oSCP.Tipo = IIf(Fila("Tipo") Is DBNull.Value, Nothing, Fila("Tipo"))

                    oSCP.Pri_NumDoc = IIf(Fila("Pri_NumDoc") Is DBNull.Value, Nothing, Fila("Pri_NumDoc"))
                    oSCP.Pri_TipoDoc = IIf(Fila("Pri_TipoDoc") Is DBNull.Value, Nothing, Fila("Pri_TipoDoc"))
                    oSCP.Pri_Serie = IIf(Fila("Pri_Serie") Is DBNull.Value, Nothing, Fila("Pri_Serie"))
                    oSCP.Pri_Filial = IIf(Fila("Pri_Filial") Is DBNull.Value, Nothing, Fila("Pri_Filial"))

                    oSCP.Tipo_Pacote = IIf(Fila("Tipo_Pacote") Is DBNull.Value, Nothing, Fila("Tipo_Pacote"))

                    oSCP.Pedido_Documento = IIf(Fila("Pedido_Documento") Is DBNull.Value, Nothing, Fila("Pedido_Documento"))
                    oSCP.Pedido_Documento_Observacoes = IIf(Fila("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, Fila("Pedido_Documento_Observacoes"))

                    oSCP.Forma_Irregular = IIf(Fila("Forma_Irregular") Is DBNull.Value, Nothing, Fila("Forma_Irregular"))
                    oSCP.Valor_Forma_Irregular = IIf(Fila("Valor_Forma_Irregular") Is DBNull.Value, Nothing, Fila("Valor_Forma_Irregular"))

                    oSCP.Seguro = IIf(Fila("Seguro") Is DBNull.Value, Nothing, Fila("Seguro"))
                    oSCP.Valor_Mercadoria = IIf(Fila("Valor_Mercadoria") Is DBNull.Value, Nothing, Fila("Valor_Mercadoria"))
                    oSCP.Seguro_Valor = IIf(Fila("Seguro_Valor") Is DBNull.Value, Nothing, Fila("Seguro_Valor"))
                    oSCP.Seguro_Desconto = IIf(Fila("Seguro_Desconto") Is DBNull.Value, Nothing, Fila("Seguro_Desconto"))

                    oSCP.Recolha_Entrega = IIf(Fila("Recolha_Entrega") Is DBNull.Value, Nothing, Fila("Recolha_Entrega"))
                    oSCP.Recolha_Pacotes = IIf(Fila("Recolha_Pacotes") Is DBNull.Value, Nothing, Fila("Recolha_Pacotes"))

                    oSCP.Seguimento_Observacoes = IIf(Fila("Seguimento_Observacoes") Is DBNull.Value, Nothing, Fila("Seguimento_Observacoes"))

                    ' Unlike most fields in this block, a null Erro_Faturacao is given an explicit
                    ' False default.
                    oSCP.Erro_Faturacao = IIf(Fila("Erro_Faturacao") Is DBNull.Value, False, Fila("Erro_Faturacao"))

                    oSCP.ReferenciaCliente = IIf(Fila("ReferenciaCliente") Is DBNull.Value, Nothing, Fila("ReferenciaCliente"))

                    ' AcompanhamentoManual and Recolhida also default to False when null.
                    oSCP.AcompanhamentoManual = If(Fila("AcompanhamentoManual") Is DBNull.Value, False, Fila("AcompanhamentoManual"))

                    oSCP.Recolhida = If(Fila("Recolhida") Is DBNull.Value, False, Fila("Recolhida"))

                    oSCP.CartaPorte = If(Fila("CartaPorte") Is DBNull.Value, Nothing, Fila("CartaPorte"))
                    oSCP.TrackingURL = If(Fila("TrackingURL") Is DBNull.Value, Nothing, Fila("TrackingURL"))

                    ' A fresh list is created for each entry, so package lists are never shared
                    ' between entries.
                    oSCP.Pacotes = New List(Of clsCP_Pacotes)


                    ' The whole package table is scanned once per entry, and ToArray materialises
                    ' the matches before the loop. If two rows in Tables(0) share an ID, each of
                    ' the two entries gets its own copy of the same package rows. Package rows
                    ' whose ID matches no entry are dropped.
                    For Each filaPacote As DataRow In DS.Tables(1).AsEnumerable.Where(Function(f) f("ID").ToString = oSCP.ID).ToArray

                        Dim oPac As New clsCP_Pacotes

                        ' Null package columns become Nothing, converted to the property type's
                        ' default where the property is a value type.
                        oPac.Id_Pacote = If(filaPacote("Id_Pacote") Is DBNull.Value, Nothing, filaPacote("Id_Pacote"))
                        oPac.Tipo_Pacote = If(filaPacote("Tipo_Pacote") Is DBNull.Value, Nothing, filaPacote("Tipo_Pacote"))
                        oPac.Descricao = If(filaPacote("Descricao") Is DBNull.Value, Nothing, filaPacote("Descricao"))
                        oPac.Peso = If(filaPacote("Peso") Is DBNull.Value, Nothing, filaPacote("Peso"))
                        oPac.Comprimento = If(filaPacote("Comprimento") Is DBNull.Value, Nothing, filaPacote("Comprimento"))
                        oPac.Largura = If(filaPacote("Largura") Is DBNull.Value, Nothing, filaPacote("Largura"))
                        oPac.Altura = If(filaPacote("Altura") Is DBNull.Value, Nothing, filaPacote("Altura"))
                        oPac.Preco = If(filaPacote("Preco") Is DBNull.Value, Nothing, filaPacote("Preco"))
                        oPac.PesoV = If(filaPacote("PesoV") Is DBNull.Value, Nothing, filaPacote("PesoV"))

                        ' Each package keeps its own Carta_Porte_Ext and Estado, separate from the
                        ' parent entry's Num_Carta_Porte_Ext and Estado.
                        oPac.Carta_Porte_Ext = If(filaPacote("Carta_Porte_Ext") Is DBNull.Value, Nothing, filaPacote("Carta_Porte_Ext"))

                        oPac.Estado = If(filaPacote("Estado") Is DBNull.Value, Nothing, filaPacote("Estado"))

                        ' Packages are appended in the order they appear in the second result set.
                        oSCP.Pacotes.Add(oPac)

                    Next

                Next
            End If

        End Using

        ' The list is empty when the procedure returns no rows in Tables(0) or does not return
        ' exactly two tables.
        Return oColCP

    End Function

#End Region

End Class
