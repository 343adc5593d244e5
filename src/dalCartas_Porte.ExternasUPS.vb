' Fetches a batch of carta porte records through one stored procedure and turns each returned row
' into a clsCarta_Porte_Cliente. The caller's identifiers are packed into a single XML parameter.
' A DataSet is filled over a connection built from DALConn.StringCnn, and the first result table
' is mapped column by column. The result is read only when the procedure returns exactly two
' tables; the second table is then searched by ID for each mapped record. No exception is caught,
' so database errors reach the caller after the Finally block disposes the DataSet.
Imports System.Data.SqlClient
Imports Classes
Imports Classes.clsCartas_Porte


Partial Public Class dalCartas_Porte
    Inherits DAL.dalBase

#Region "Cartas porte Externa e_externo"


    ''' <summary>
    ''' Each input string must have at least 8 characters: the first 3 become the series and the
    ''' next 5 the number, and anything after that is ignored. A shorter string makes Substring
    ''' throw before any database call, and a Nothing list throws as well.
    ''' </summary>
    Public Function Lista_Cartas_Porte_N_Ext_UPS(Cartas_Porte As List(Of String)) As List(Of clsCarta_Porte_Cliente)

        ' Stays empty and is still returned when the result does not have the expected two-table
        ' shape.
        Dim lista As New List(Of clsCarta_Porte_Cliente)

        ' Declared outside the Try so the Finally block can dispose it whether or not the fill
        ' succeeded.
        Dim ds As New DataSet
        Try
            ' The Using blocks close the adapter and connection before any mapping starts, so all
            ' rows are read from the in-memory DataSet.
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using da = New SqlClient.SqlDataAdapter("Ver_Cartas_Porte_N_Ext_UPS", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' For example, ["ABC12345","XYZ00001"] yields
                    ' <CARTASPORTE><CARTAPORTE><SERIE>ABC</SERIE><NUMERO>12345</NUMERO></CARTAPORTE><CARTAPORTE><SERIE>XYZ</SERIE><NUMERO>00001</NUMERO></CARTAPORTE></CARTASPORTE>.
                    ' Join supplies the inner closing and opening tags, and the fixed prefix and
                    ' suffix wrap the first and last items. An empty list yields one empty
                    ' CARTAPORTE element.
                    da.SelectCommand.Parameters.AddWithValue("@CartasPorte", $"<CARTASPORTE><CARTAPORTE>{String.Join("</CARTAPORTE><CARTAPORTE>", Cartas_Porte.Select(Function(x) $"<SERIE>{x.Substring(0, 3)}</SERIE><NUMERO>{x.Substring(3, 5)}</NUMERO>").ToArray())}</CARTAPORTE></CARTASPORTE>")
                    ' Fill adds one DataTable per result set, in the order the procedure returns
                    ' them.
                    da.Fill(ds)
                End Using
            End Using

            ' ds is never Nothing here, so the table count is the real guard. Any count other than
            ' two silently returns an empty list.
            If ds IsNot Nothing AndAlso ds.Tables.Count = 2 Then

                ' One object per row of the first table, in the row order the procedure returns.
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim c As New clsCarta_Porte_Cliente
                    ' ID is kept as a string so it can be compared with the string form of the
                    ' second table's ID in the lookup below.
                    c.ID = IIf(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString())
                    ' Every column name read in this block must exist in the first table, or the
                    ' row indexer throws. DBNull becomes Nothing, which a value-typed property
                    ' receives as that type's default.
                    c.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                    c.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                    c.Utilizador = IIf(dr("Utilizador") Is DBNull.Value, Nothing, dr("Utilizador"))
                    c.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                    c.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    c.De = IIf(dr("De") Is DBNull.Value, Nothing, dr("De"))
                    c.NomeRemetente = IIf(dr("NomeRemetente") Is DBNull.Value, Nothing, dr("NomeRemetente"))
                    c.TelefoneRemetente = IIf(dr("TelefoneRemetente") Is DBNull.Value, Nothing, dr("TelefoneRemetente"))
                    c.Morada1Remetente = IIf(dr("Morada1Remetente") Is DBNull.Value, Nothing, dr("Morada1Remetente"))
                    c.Morada2Remetente = IIf(dr("Morada2Remetente") Is DBNull.Value, Nothing, dr("Morada2Remetente"))
                    c.CodigoPostalRemetente = IIf(dr("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr("CodigoPostalRemetente"))
                    c.CidadeRemetente = IIf(dr("CidadeRemetente") Is DBNull.Value, Nothing, dr("CidadeRemetente"))
                    c.PaisRemetente = IIf(dr("PaisRemetente") Is DBNull.Value, Nothing, dr("PaisRemetente"))
                    c.USA_EstadoRemetente = IIf(dr("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr("USA_EstadoRemetente"))
                    c.Para = IIf(dr("Para") Is DBNull.Value, Nothing, dr("Para"))
                    c.NomeDestinatario = IIf(dr("NomeDestinatario") Is DBNull.Value, Nothing, dr("NomeDestinatario"))
                    c.TelefoneDestinatario = IIf(dr("TelefoneDestinatario") Is DBNull.Value, Nothing, dr("TelefoneDestinatario"))
                    c.Morada1Destinatario = IIf(dr("Morada1Destinatario") Is DBNull.Value, Nothing, dr("Morada1Destinatario"))
                    c.Morada2Destinatario = IIf(dr("Morada2Destinatario") Is DBNull.Value, Nothing, dr("Morada2Destinatario"))
                    c.CodigoPostalDestinatario = IIf(dr("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr("CodigoPostalDestinatario"))
                    c.CidadeDestinatario = IIf(dr("CidadeDestinatario") Is DBNull.Value, Nothing, dr("CidadeDestinatario"))
                    c.PaisDestinatario = IIf(dr("PaisDestinatario") Is DBNull.Value, Nothing, dr("PaisDestinatario"))
                    c.USA_EstadoDestinatario = IIf(dr("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr("USA_EstadoDestinatario"))
                    c.Tipo_Destinatario = IIf(dr("Tipo_Destinatario") Is DBNull.Value, Nothing, dr("Tipo_Destinatario"))
                    c.Contra_Reembolso = IIf(dr("Contra_Reembolso") Is DBNull.Value, Nothing, dr("Contra_Reembolso"))
                    c.Valor = IIf(dr("Valor") Is DBNull.Value, Nothing, dr("Valor"))
                    c.Contra_Reembolso_Valor = IIf(dr("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Valor"))
                    c.Contra_Reembolso_Percentagem = IIf(dr("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Percentagem"))
                    c.paga_observacoes = IIf(dr("paga_observacoes") Is DBNull.Value, Nothing, dr("paga_observacoes"))
                    c.Empresa_Externa = IIf(dr("Empresa_Externa") Is DBNull.Value, Nothing, dr("Empresa_Externa"))
                    c.Num_Carta_Porte_Ext = IIf(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
                    c.Servico_Ext = IIf(dr("Servico_Ext") Is DBNull.Value, Nothing, dr("Servico_Ext"))
                    c.Total_Pacotes = IIf(dr("Total_Pacotes") Is DBNull.Value, Nothing, dr("Total_Pacotes"))
                    c.Total_Kgs = IIf(dr("Total_Kgs") Is DBNull.Value, Nothing, dr("Total_Kgs"))
                    c.Relacao = IIf(dr("Relacao") Is DBNull.Value, Nothing, dr("Relacao"))
                    c.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                    c.Taxa_Combustivel_Desconto = IIf(dr("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dr("Taxa_Combustivel_Desconto"))
                    c.Total = IIf(dr("Total") Is DBNull.Value, Nothing, dr("Total"))
                    c.Data = IIf(dr("Data") Is DBNull.Value, Nothing, dr("Data"))
                    c.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                    c.Hora_Fecho = IIf(dr("Hora_Fecho") Is DBNull.Value, Nothing, dr("Hora_Fecho"))
                    c.validacao = IIf(dr("validacao") Is DBNull.Value, Nothing, dr("validacao"))
                    c.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                    c.Pri_NumDoc = IIf(dr("Pri_NumDoc") Is DBNull.Value, Nothing, dr("Pri_NumDoc"))
                    c.Pri_TipoDoc = IIf(dr("Pri_TipoDoc") Is DBNull.Value, Nothing, dr("Pri_TipoDoc"))
                    c.Pri_Serie = IIf(dr("Pri_Serie") Is DBNull.Value, Nothing, dr("Pri_Serie"))
                    c.Pri_Filial = IIf(dr("Pri_Filial") Is DBNull.Value, Nothing, dr("Pri_Filial"))
                    c.Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                    c.Pedido_Documento = IIf(dr("Pedido_Documento") Is DBNull.Value, Nothing, dr("Pedido_Documento"))
                    c.Pedido_Documento_Observacoes = IIf(dr("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr("Pedido_Documento_Observacoes"))
                    c.Forma_Irregular = IIf(dr("Forma_Irregular") Is DBNull.Value, Nothing, dr("Forma_Irregular"))
                    c.Valor_Forma_Irregular = IIf(dr("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dr("Valor_Forma_Irregular"))
                    c.Seguro = IIf(dr("Seguro") Is DBNull.Value, Nothing, dr("Seguro"))
                    c.Valor_Mercadoria = IIf(dr("Valor_Mercadoria") Is DBNull.Value, Nothing, dr("Valor_Mercadoria"))
                    c.Seguro_Valor = IIf(dr("Seguro_Valor") Is DBNull.Value, Nothing, dr("Seguro_Valor"))
                    c.Seguro_Desconto = IIf(dr("Seguro_Desconto") Is DBNull.Value, Nothing, dr("Seguro_Desconto"))
                    c.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                    c.Recolha_Pacotes = IIf(dr("Recolha_Pacotes") Is DBNull.Value, Nothing, dr("Recolha_Pacotes"))
                    c.Cliente_Nome = IIf(dr("Cliente_Nome") Is DBNull.Value, Nothing, dr("Cliente_Nome"))
                    ' Here the column names differ from the property names: Conta_Faturacao feeds
                    ' Cliente_Conta_Faturacao, and the two Desconto_Seguro columns feed the
                    ' Cliente_Seguro properties.
                    c.Cliente_Conta_Faturacao = IIf(dr("Conta_Faturacao") Is DBNull.Value, Nothing, dr("Conta_Faturacao"))
                    c.Cliente_Seguro_Nacional = IIf(dr("Desconto_Seguro_Nacional") Is DBNull.Value, Nothing, dr("Desconto_Seguro_Nacional"))
                    c.Cliente_Seguro_Internacional = IIf(dr("Desconto_Seguro_Internacional") Is DBNull.Value, Nothing, dr("Desconto_Seguro_Internacional"))
                    c.ReferenciaCliente = IIf(dr("ReferenciaCliente") Is DBNull.Value, Nothing, dr("ReferenciaCliente"))
                    ' The column is Pais, but it is stored as Cliente_Pais, kept apart from the
                    ' sender and recipient country fields above.
                    c.Cliente_Pais = If(dr("Pais") Is DBNull.Value, Nothing, dr("Pais"))
                    ' For the three manual price fields DBNull becomes 0 rather than Nothing.
                    c.PrecoManual = If(dr("PrecoManual") Is DBNull.Value, 0, dr("PrecoManual"))
                    c.PrecoManualFornecedor = If(dr("PrecoManualFornecedor") Is DBNull.Value, 0, dr("PrecoManualFornecedor"))
                    c.PrecoManualTaxaCombustivel = If(dr("PrecoManualTaxaCombustivel") Is DBNull.Value, 0, dr("PrecoManualTaxaCombustivel"))
                    ' These three fields use the NullValueString and NullValue helpers instead of
                    ' the inline DBNull test.
                    c.CodigoAT = NullValueString(dr("CodigoAT"))
                    c.CentroCustos = NullValueString(dr("CentroCustos"))
                    c.PesoAuditado = NullValue(dr("PesoAuditado"))
                    lista.Add(c)
                Next


                ' The per-record lookup is skipped when the second table is empty.
                If ds.Tables(1).Rows.Count > 0 Then

                    lista.ForEach(Sub(c)

                                      ' IDs are compared as strings, and only the first matching
                                      ' row is used. Each record scans the whole second table, so
                                      ' the work grows with the row counts of both tables.
                                      Dim dr1 = (From dr As DataRow In ds.Tables(1).Rows Where dr("ID").ToString() = c.ID).FirstOrDefault

                                      If dr1 IsNot Nothing Then

                                      End If

                                  End Sub)

                End If

            End If
        Finally
            ' ds is always assigned, so Dispose runs both after a normal return path and when the
            ' fill throws.
            If ds IsNot Nothing Then
                ds.Dispose()
            End If

        End Try
        ' The list holds one object per first-table row when two tables came back, and is empty
        ' otherwise.
        Return lista
    End Function

#End Region

End Class
