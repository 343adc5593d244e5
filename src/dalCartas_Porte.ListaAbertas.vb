' Reads the open consignment notes (cartas de porte) from the database and returns them grouped
' under client objects. ListaAbertas runs one stored procedure and fills a DataSet. It then walks
' the rows, asks Pesquisa_Cliente_Lista for the client entry that matches each row's username, and
' appends a new consignment note copied from the row's columns. Any database or missing-column
' error is passed on to the caller.
Imports Classes
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat
Partial Public Class dalCartas_Porte
    Inherits dalBase


#Region "Delevery"

    ''' <summary>
    ''' Returns the client list built from the stored procedure's rows. If the result does not hold
    ''' exactly one table, Exit Function returns Nothing rather than an empty list, so callers must
    ''' check for Nothing.
    ''' </summary>
    Public Function ListaAbertas() As List(Of clsCliente_Cartas_Porte)

        ' Shared accumulator that is handed to Pesquisa_Cliente_Lista on every row, so every row's
        ' lookup sees the list as the earlier rows left it.
        Dim lista_Clientes As New List(Of clsCliente_Cartas_Porte)

        Using ds As New DataSet
            ' The connection lives only for the Fill. Everything after the query works on the
            ' disconnected DataSet, so no database resources are held while rows are mapped.
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                ' The procedure is called with no parameters, so which notes count as open is
                ' decided entirely on the database side.
                Using da As New SqlDataAdapter("ver_Cartas_Porte_Clientes_Abertas", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Fill loads every result set into its own table. A procedure that returns
                    ' zero result sets, or more than one, fails the table-count check below.
                    da.Fill(ds)
                End Using
                cn.Close()
            End Using

            'SE NÃO EXISTIR NÃO APANHA NENHUMA
            If ds Is Nothing OrElse ds.Tables.Count <> 1 Then Exit Function

            ' Rows are handled in the order the procedure returns them, and each row produces
            ' exactly one consignment note.
            For Each dr As DataRow In ds.Tables(0).Rows
                ' The row's username value and the row itself go to Pesquisa_Cliente_Lista
                ' together with the shared list. The object it returns is the one that receives
                ' this row's note, so two rows end up under the same client whenever it returns
                ' the same object for them.
                Dim Utilizador as  clsCliente_Cartas_Porte = Pesquisa_Cliente_Lista(lista_Clientes, dr("username"), dr)


                ' One new note per row. It is never reused across rows.
                Dim CP As New clsSCartas_Porte
                ' The note is added before its fields are set; the assignments below still
                ' complete before the next row is read.
                Utilizador.Cartas_Porte.Add(CP)

                ' IIf evaluates both branches before choosing, so dr("ID").ToString runs even when
                ' the column is DBNull; that call yields an empty string there, and the result is
                ' simply discarded. Only ID is converted to text; the other columns pass the raw
                ' column value through and rely on conversion on assignment.
                CP.ID = IIf(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString)
                ' The same null mapping is repeated for each column below. DBNull becomes Nothing,
                ' which leaves a reference-type property unset and gives a value-type property its
                ' default, such as 0, False or an empty date. A column missing from the result
                ' raises an ArgumentException from the DataRow indexer, so the procedure must
                ' return every column named here.
                CP.CartaPorte = IIf(dr("CartaPorte") Is DBNull.Value, Nothing, dr("CartaPorte"))
                CP.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                CP.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                CP.Utilizador = IIf(dr("Utilizador") Is DBNull.Value, Nothing, dr("Utilizador"))
                CP.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                CP.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                CP.De = IIf(dr("De") Is DBNull.Value, Nothing, dr("De"))
                CP.NomeRemetente = IIf(dr("NomeRemetente") Is DBNull.Value, Nothing, dr("NomeRemetente"))
                CP.TelefoneRemetente = IIf(dr("TelefoneRemetente") Is DBNull.Value, Nothing, dr("TelefoneRemetente"))
                CP.Morada1Remetente = IIf(dr("Morada1Remetente") Is DBNull.Value, Nothing, dr("Morada1Remetente"))
                CP.Morada2Remetente = IIf(dr("Morada2Remetente") Is DBNull.Value, Nothing, dr("Morada2Remetente"))
                CP.CodigoPostalRemetente = IIf(dr("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr("CodigoPostalRemetente"))
                CP.CidadeRemetente = IIf(dr("CidadeRemetente") Is DBNull.Value, Nothing, dr("CidadeRemetente"))
                CP.PaisRemetente = IIf(dr("PaisRemetente") Is DBNull.Value, Nothing, dr("PaisRemetente"))
                CP.USA_EstadoRemetente = IIf(dr("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr("USA_EstadoRemetente"))
                CP.Para = IIf(dr("Para") Is DBNull.Value, Nothing, dr("Para"))
                CP.NomeDestinatario = IIf(dr("NomeDestinatario") Is DBNull.Value, Nothing, dr("NomeDestinatario"))
                CP.TelefoneDestinatario = IIf(dr("TelefoneDestinatario") Is DBNull.Value, Nothing, dr("TelefoneDestinatario"))
                CP.Morada1Destinatario = IIf(dr("Morada1Destinatario") Is DBNull.Value, Nothing, dr("Morada1Destinatario"))
                CP.Morada2Destinatario = IIf(dr("Morada2Destinatario") Is DBNull.Value, Nothing, dr("Morada2Destinatario"))
                CP.CodigoPostalDestinatario = IIf(dr("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr("CodigoPostalDestinatario"))
                CP.CidadeDestinatario = IIf(dr("CidadeDestinatario") Is DBNull.Value, Nothing, dr("CidadeDestinatario"))
                CP.PaisDestinatario = IIf(dr("PaisDestinatario") Is DBNull.Value, Nothing, dr("PaisDestinatario"))
                CP.USA_EstadoDestinatario = IIf(dr("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr("USA_EstadoDestinatario"))
                CP.Tipo_Destinatario = IIf(dr("Tipo_Destinatario") Is DBNull.Value, Nothing, dr("Tipo_Destinatario"))
                CP.Contra_Reembolso = IIf(dr("Contra_Reembolso") Is DBNull.Value, Nothing, dr("Contra_Reembolso"))
                CP.Valor = IIf(dr("Valor") Is DBNull.Value, Nothing, dr("Valor"))
                CP.Contra_Reembolso_Valor = IIf(dr("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Valor"))
                CP.Contra_Reembolso_Percentagem = IIf(dr("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Percentagem"))
                CP.paga_observacoes = IIf(dr("paga_observacoes") Is DBNull.Value, Nothing, dr("paga_observacoes"))
                CP.Empresa_Externa = IIf(dr("Empresa_Externa") Is DBNull.Value, Nothing, dr("Empresa_Externa"))
                CP.Num_Carta_Porte_Ext = IIf(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
                CP.Servico_Ext = IIf(dr("Servico_Ext") Is DBNull.Value, Nothing, dr("Servico_Ext"))
                CP.Total_Pacotes = IIf(dr("Total_Pacotes") Is DBNull.Value, Nothing, dr("Total_Pacotes"))
                CP.Total_Kgs = IIf(dr("Total_Kgs") Is DBNull.Value, Nothing, dr("Total_Kgs"))
                CP.Relacao = IIf(dr("Relacao") Is DBNull.Value, Nothing, dr("Relacao"))
                CP.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                CP.Taxa_Combustivel_Desconto = IIf(dr("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dr("Taxa_Combustivel_Desconto"))
                CP.Total = IIf(dr("Total") Is DBNull.Value, Nothing, dr("Total"))
                ' A null Data column reaches the property as Nothing, so a date-typed property
                ' would hold its default date rather than an absent value.
                CP.Data = IIf(dr("Data") Is DBNull.Value, Nothing, dr("Data"))
                CP.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                CP.Hora_Fecho = IIf(dr("Hora_Fecho") Is DBNull.Value, Nothing, dr("Hora_Fecho"))
                CP.validacao = IIf(dr("validacao") Is DBNull.Value, Nothing, dr("validacao"))
                CP.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                CP.Pri_NumDoc = IIf(dr("Pri_NumDoc") Is DBNull.Value, Nothing, dr("Pri_NumDoc"))
                CP.Pri_TipoDoc = IIf(dr("Pri_TipoDoc") Is DBNull.Value, Nothing, dr("Pri_TipoDoc"))
                CP.Pri_Serie = IIf(dr("Pri_Serie") Is DBNull.Value, Nothing, dr("Pri_Serie"))
                CP.Pri_Filial = IIf(dr("Pri_Filial") Is DBNull.Value, Nothing, dr("Pri_Filial"))
                CP.Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                CP.Pedido_Documento = IIf(dr("Pedido_Documento") Is DBNull.Value, Nothing, dr("Pedido_Documento"))
                CP.Pedido_Documento_Observacoes = IIf(dr("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr("Pedido_Documento_Observacoes"))
                CP.Forma_Irregular = IIf(dr("Forma_Irregular") Is DBNull.Value, Nothing, dr("Forma_Irregular"))
                CP.Valor_Forma_Irregular = IIf(dr("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dr("Valor_Forma_Irregular"))
                CP.Seguro = IIf(dr("Seguro") Is DBNull.Value, Nothing, dr("Seguro"))
                CP.Valor_Mercadoria = IIf(dr("Valor_Mercadoria") Is DBNull.Value, Nothing, dr("Valor_Mercadoria"))
                CP.Seguro_Valor = IIf(dr("Seguro_Valor") Is DBNull.Value, Nothing, dr("Seguro_Valor"))
                CP.Seguro_Desconto = IIf(dr("Seguro_Desconto") Is DBNull.Value, Nothing, dr("Seguro_Desconto"))
                CP.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                CP.Recolha_Pacotes = IIf(dr("Recolha_Pacotes") Is DBNull.Value, Nothing, dr("Recolha_Pacotes"))

            Next
        End Using
        ' Reached only when the table check passes. The list is empty when the procedure returns
        ' no rows.
        Return lista_Clientes

    End Function

#End Region

End Class
