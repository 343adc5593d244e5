' Reads delivery documents from the stored procedure ver_Cartas_Porte_Cliente_EL and returns them
' grouped under per-client objects. The flow runs in a fixed order. First the whole result set is
' filled into a DataTable over a connection that is opened and closed right away. Then each row is
' turned into a clsSCartas_Porte and attached to the clsCliente_Cartas_Porte that
' Pesquisa_Cliente_Lista returns for that row's username. No state is kept between calls.
Imports Classes
Imports System.Data.SqlClient
Imports System.Data

Imports Transportes.Global.Common.TextFormat
Imports System.Net.Mail

Partial Public Class dalCartas_Porte
    Inherits DAL.dalBase

    ''' <summary>
    ''' Both filters are optional. A Nothing or empty string is sent as SQL NULL rather than as an
    ''' empty string. The method itself never adds to ListaCartas, so what the returned list holds
    ''' depends on Pesquisa_Cliente_Lista.
    ''' </summary>
    Public Function Ver_CP_Espera_Levantamento(Empresa As String, Servico As String) As List(Of Classes.clsCliente_Cartas_Porte)
        Dim ListaCartas As New List(Of clsCliente_Cartas_Porte)
        ' The table stays alive for the whole mapping loop and is disposed only after every row
        ' has been copied into objects. The objects keep copied values, not references to the
        ' table.
        Using datTableLinhas As New DataTable
            Using SQLServerConnection As SqlConnection = New SqlConnection(DALConn.StringCnn)
                ' The connection is opened before Fill, so the adapter leaves it open. The
                ' explicit Close after the adapter's Using block releases it before any row
                ' mapping starts.
                SQLServerConnection.Open()

                Using SQLServerDataAdapter As SqlDataAdapter = New SqlDataAdapter("ver_Cartas_Porte_Cliente_EL", SQLServerConnection)
                    SQLServerDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The If operator here takes Object as its common type, so DBNull.Value and
                    ' the string can share one expression. For example, Empresa = "" and Empresa =
                    ' Nothing both reach the procedure as NULL.
                    SQLServerDataAdapter.SelectCommand.Parameters.AddWithValue("@Empresa", If(String.IsNullOrEmpty(Empresa), DBNull.Value, Empresa))
                    SQLServerDataAdapter.SelectCommand.Parameters.AddWithValue("@Servico", If(String.IsNullOrEmpty(Servico), DBNull.Value, Servico))
                    ' Fill builds the table's columns from the result set. Each column name read
                    ' below must appear in it exactly as spelled, or DataRow(name) throws an
                    ' ArgumentException during mapping.
                    SQLServerDataAdapter.Fill(datTableLinhas)
                End Using

                SQLServerConnection.Close()
            End Using

            ' A result with no rows skips the loop, and the method returns whatever ListaCartas
            ' holds, which is empty unless Pesquisa_Cliente_Lista has added to it.
            If Not datTableLinhas Is Nothing Then
                For Each DataRow As DataRow In datTableLinhas.Rows
                    ' The lookup receives the shared list, the row's username value and the whole
                    ' row. Whatever client object it returns becomes the owner of this row's
                    ' document.
                    Dim Cliente As clsCliente_Cartas_Porte = Pesquisa_Cliente_Lista(ListaCartas, DataRow("username"), DataRow)
                    Dim item As New clsSCartas_Porte
                    ' The item is attached before its fields are set. Because it is a reference,
                    ' the assignments in the With block are visible through the client's
                    ' collection.
                    Cliente.Cartas_Porte.Add(item)

                    With item
                        ' IIf always evaluates both branches, so ToString runs even for DBNull.
                        ' That yields an empty string and does not throw, and the DBNull test
                        ' still selects Nothing. ID is the only field converted to text
                        ' explicitly; the others are assigned as the raw column object.
                        .ID = IIf(DataRow("ID") Is DBNull.Value, Nothing, DataRow("ID").ToString())
                        ' CartaPorte and Carta_Porte are two separate columns, each copied to its
                        ' own property. For any value-type property, Nothing becomes that type's
                        ' default, such as 0 or False.
                        .CartaPorte = IIf(DataRow("CartaPorte") Is DBNull.Value, Nothing, DataRow("CartaPorte"))
                        .Carta_Porte = IIf(DataRow("Carta_Porte") Is DBNull.Value, Nothing, DataRow("Carta_Porte"))
                        .Serie = IIf(DataRow("Serie") Is DBNull.Value, Nothing, DataRow("Serie"))
                        .Utilizador = IIf(DataRow("Utilizador") Is DBNull.Value, Nothing, DataRow("Utilizador"))
                        .Cliente = IIf(DataRow("Cliente") Is DBNull.Value, Nothing, DataRow("Cliente"))
                        .Servico = IIf(DataRow("Servico") Is DBNull.Value, Nothing, DataRow("Servico"))
                        .De = IIf(DataRow("De") Is DBNull.Value, Nothing, DataRow("De"))
                        .NomeRemetente = IIf(DataRow("NomeRemetente") Is DBNull.Value, Nothing, DataRow("NomeRemetente"))
                        .TelefoneRemetente = IIf(DataRow("TelefoneRemetente") Is DBNull.Value, Nothing, DataRow("TelefoneRemetente"))
                        .Morada1Remetente = IIf(DataRow("Morada1Remetente") Is DBNull.Value, Nothing, DataRow("Morada1Remetente"))
                        .Morada2Remetente = IIf(DataRow("Morada2Remetente") Is DBNull.Value, Nothing, DataRow("Morada2Remetente"))
                        .CodigoPostalRemetente = IIf(DataRow("CodigoPostalRemetente") Is DBNull.Value, Nothing, DataRow("CodigoPostalRemetente"))
                        .CidadeRemetente = IIf(DataRow("CidadeRemetente") Is DBNull.Value, Nothing, DataRow("CidadeRemetente"))
                        .PaisRemetente = IIf(DataRow("PaisRemetente") Is DBNull.Value, Nothing, DataRow("PaisRemetente"))
                        .USA_EstadoRemetente = IIf(DataRow("USA_EstadoRemetente") Is DBNull.Value, Nothing, DataRow("USA_EstadoRemetente"))
                        .Para = IIf(DataRow("Para") Is DBNull.Value, Nothing, DataRow("Para"))
                        .NomeDestinatario = IIf(DataRow("NomeDestinatario") Is DBNull.Value, Nothing, DataRow("NomeDestinatario"))
                        .TelefoneDestinatario = IIf(DataRow("TelefoneDestinatario") Is DBNull.Value, Nothing, DataRow("TelefoneDestinatario"))
                        .Morada1Destinatario = IIf(DataRow("Morada1Destinatario") Is DBNull.Value, Nothing, DataRow("Morada1Destinatario"))
                        .Morada2Destinatario = IIf(DataRow("Morada2Destinatario") Is DBNull.Value, Nothing, DataRow("Morada2Destinatario"))
                        .CodigoPostalDestinatario = IIf(DataRow("CodigoPostalDestinatario") Is DBNull.Value, Nothing, DataRow("CodigoPostalDestinatario"))
                        .CidadeDestinatario = IIf(DataRow("CidadeDestinatario") Is DBNull.Value, Nothing, DataRow("CidadeDestinatario"))
                        .PaisDestinatario = IIf(DataRow("PaisDestinatario") Is DBNull.Value, Nothing, DataRow("PaisDestinatario"))
                        .USA_EstadoDestinatario = IIf(DataRow("USA_EstadoDestinatario") Is DBNull.Value, Nothing, DataRow("USA_EstadoDestinatario"))
                        .Tipo_Destinatario = IIf(DataRow("Tipo_Destinatario") Is DBNull.Value, Nothing, DataRow("Tipo_Destinatario"))
                        ' A NULL in any of the four Contra_Reembolso related columns is mapped
                        ' independently. A row can therefore carry a flag with no value or
                        ' percentage, or the reverse.
                        .Contra_Reembolso = IIf(DataRow("Contra_Reembolso") Is DBNull.Value, Nothing, DataRow("Contra_Reembolso"))
                        .Valor = IIf(DataRow("Valor") Is DBNull.Value, Nothing, DataRow("Valor"))
                        .Contra_Reembolso_Valor = IIf(DataRow("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, DataRow("Contra_Reembolso_Valor"))
                        .Contra_Reembolso_Percentagem = IIf(DataRow("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, DataRow("Contra_Reembolso_Percentagem"))
                        .paga_observacoes = IIf(DataRow("paga_observacoes") Is DBNull.Value, Nothing, DataRow("paga_observacoes"))
                        .Empresa_Externa = IIf(DataRow("Empresa_Externa") Is DBNull.Value, Nothing, DataRow("Empresa_Externa"))
                        .Num_Carta_Porte_Ext = IIf(DataRow("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, DataRow("Num_Carta_Porte_Ext"))
                        .Servico_Ext = IIf(DataRow("Servico_Ext") Is DBNull.Value, Nothing, DataRow("Servico_Ext"))
                        .Total_Pacotes = IIf(DataRow("Total_Pacotes") Is DBNull.Value, Nothing, DataRow("Total_Pacotes"))
                        .Total_Kgs = IIf(DataRow("Total_Kgs") Is DBNull.Value, Nothing, DataRow("Total_Kgs"))
                        .Relacao = IIf(DataRow("Relacao") Is DBNull.Value, Nothing, DataRow("Relacao"))
                        .Taxa_Combustivel = IIf(DataRow("Taxa_Combustivel") Is DBNull.Value, Nothing, DataRow("Taxa_Combustivel"))
                        .Taxa_Combustivel_Desconto = IIf(DataRow("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, DataRow("Taxa_Combustivel_Desconto"))
                        .Total = IIf(DataRow("Total") Is DBNull.Value, Nothing, DataRow("Total"))
                        ' If Data is a Date property, a NULL date arrives as Date's default value,
                        ' not as an empty value. Callers cannot tell it apart from a real stored
                        ' date equal to that default.
                        .Data = IIf(DataRow("Data") Is DBNull.Value, Nothing, DataRow("Data"))
                        .Estado = IIf(DataRow("Estado") Is DBNull.Value, Nothing, DataRow("Estado"))
                        .Hora_Fecho = IIf(DataRow("Hora_Fecho") Is DBNull.Value, Nothing, DataRow("Hora_Fecho"))
                        .validacao = IIf(DataRow("validacao") Is DBNull.Value, Nothing, DataRow("validacao"))
                        .Tipo = IIf(DataRow("Tipo") Is DBNull.Value, Nothing, DataRow("Tipo"))
                        .Pri_NumDoc = IIf(DataRow("Pri_NumDoc") Is DBNull.Value, Nothing, DataRow("Pri_NumDoc"))
                        .Pri_TipoDoc = IIf(DataRow("Pri_TipoDoc") Is DBNull.Value, Nothing, DataRow("Pri_TipoDoc"))
                        .Pri_Serie = IIf(DataRow("Pri_Serie") Is DBNull.Value, Nothing, DataRow("Pri_Serie"))
                        .Pri_Filial = IIf(DataRow("Pri_Filial") Is DBNull.Value, Nothing, DataRow("Pri_Filial"))
                        .Tipo_Pacote = IIf(DataRow("Tipo_Pacote") Is DBNull.Value, Nothing, DataRow("Tipo_Pacote"))
                        .Pedido_Documento = IIf(DataRow("Pedido_Documento") Is DBNull.Value, Nothing, DataRow("Pedido_Documento"))
                        .Pedido_Documento_Observacoes = IIf(DataRow("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, DataRow("Pedido_Documento_Observacoes"))
                        .Forma_Irregular = IIf(DataRow("Forma_Irregular") Is DBNull.Value, Nothing, DataRow("Forma_Irregular"))
                        .Valor_Forma_Irregular = IIf(DataRow("Valor_Forma_Irregular") Is DBNull.Value, Nothing, DataRow("Valor_Forma_Irregular"))
                        .Seguro = IIf(DataRow("Seguro") Is DBNull.Value, Nothing, DataRow("Seguro"))
                        .Valor_Mercadoria = IIf(DataRow("Valor_Mercadoria") Is DBNull.Value, Nothing, DataRow("Valor_Mercadoria"))
                        .Seguro_Valor = IIf(DataRow("Seguro_Valor") Is DBNull.Value, Nothing, DataRow("Seguro_Valor"))
                        .Seguro_Desconto = IIf(DataRow("Seguro_Desconto") Is DBNull.Value, Nothing, DataRow("Seguro_Desconto"))
                        .Recolha_Entrega = IIf(DataRow("Recolha_Entrega") Is DBNull.Value, Nothing, DataRow("Recolha_Entrega"))
                        ' Recolha_Pacotes is the last column mapped. Any column the procedure
                        ' returns beyond these is ignored.
                        .Recolha_Pacotes = IIf(DataRow("Recolha_Pacotes") Is DBNull.Value, Nothing, DataRow("Recolha_Pacotes"))
                    End With

                Next
            End If
        End Using

        ' The list is returned only after the connection is closed and all rows are mapped. An
        ' exception from Fill or from a missing column propagates with no partial result.
        Return ListaCartas
    End Function

End Class
