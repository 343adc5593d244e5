' Reads waybills grouped by client for export, and records invoicing and export of waybills, using
' SQL Server stored procedures. Ver_Cartas_Porte_Exportar sends the chosen services as an XML
' string and fills a DataSet. It then nests the rows of the second result table under the rows of
' the first, matching each waybill's Cliente to the client's UID. RegistarFaturacao and
' RegistarExportacao each turn their input list into one XML string and run a procedure without
' reading any result. Each method opens its own connection from StringCnn, and the shown code
' needs no particular order of calls.
Imports System.Data.SqlClient
Imports Classes
Imports DAL.DALConn
Imports System.ComponentModel

Partial Public Class dalCartas_Porte
    Inherits dalBase

#Region "REPORTS"

#End Region

#Region "EXPORTAÇÂO FATURAS"
    ''' <summary>
    ''' Returns one ClienteCartasPorte per row of the first result table, each holding its matching
    ''' waybills. The list is empty when the procedure returns any number of tables other than
    ''' three. The third table is never read here.
    ''' </summary>
    Public Function Ver_Cartas_Porte_Exportar(ByVal Empresa As String, ByVal Servicos As List(Of String)) As BindingList(Of ClienteCartasPorte)
        Dim result As New BindingList(Of ClienteCartasPorte)

        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("ver_Cartas_Porte_Exportar", cnn)
                ' The XML filter is built only when at least one service code is given. Otherwise
                ' the empty string goes through NullValueDB to @Servico.
                Dim sServicos As String = ""
                If Servicos IsNot Nothing AndAlso Servicos.Count > 0 Then
                    ' Example: Servicos {"A","B"} gives
                    ' "<Servicos><Servico>A</Servico><Servico>B</Servico></Servicos>". Codes are
                    ' joined as they are, with no character escaping.
                    sServicos = "<Servicos><Servico>" & String.Join("</Servico><Servico>", Servicos.ToArray) & "</Servico></Servicos>"
                End If
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Empresa", DALConn.NullValueDB(Empresa))
                da.SelectCommand.Parameters.AddWithValue("@Servico", DALConn.NullValueDB(sServicos))
                Using ds As New DataSet
                    da.Fill(ds)
                    ' The three-table count is the only check on the shape of the result. Column
                    ' names are not checked, so a missing column throws an ArgumentException
                    ' further down.
                    If Not ds Is Nothing AndAlso ds.Tables.Count = 3 Then
                        For Each row As DataRow In ds.Tables(0).Rows
                            Dim item As New ClienteCartasPorte

                            item.CartasPorte = New BindingList(Of clsSCartas_Porte)

                            With item
                                ' Client fields turn DBNull into an empty string, whereas the
                                ' waybill fields below turn it into Nothing. Pais is read from the
                                ' PaisNome column.
                                .Nome = If(row("Nome") Is DBNull.Value, "", row("Nome"))
                                .Username = If(row("Username") Is DBNull.Value, "", row("Username"))
                                .Morada = If(row("Morada") Is DBNull.Value, "", row("Morada"))
                                .Codigo_Postal = If(row("Codigo_Postal") Is DBNull.Value, "", row("Codigo_Postal"))
                                .Localidade = If(row("Localidade") Is DBNull.Value, "", row("Localidade"))
                                .Pais = If(row("PaisNome") Is DBNull.Value, "", row("PaisNome"))
                                .Telefone = If(row("Telefone") Is DBNull.Value, "", row("Telefone"))
                                .Email = If(row("Email") Is DBNull.Value, "", row("Email"))
                                .Contacto = If(row("Contacto") Is DBNull.Value, "", row("Contacto"))
                                .Filial = If(row("Filial") Is DBNull.Value, "", row("Filial"))

                                ' Every row of table 1 is scanned again for each client, so the
                                ' work grows with clients times waybills. The filter reads the
                                ' rows as Object with late binding and compares Cliente to UID
                                ' with VB equality. Waybills whose Cliente matches no client row
                                ' are silently dropped.
                                For Each rowCP As DataRow In ds.Tables(1).Rows.Cast(Of Object)() _
                                 .Where(Function(F) F("Cliente") = row("UID")).ToList()

                                    Dim itemCP As New clsSCartas_Porte

                                    ' Selecionada and ID are stored as strings through ToString.
                                    ' IIf evaluates both branches, but DBNull.ToString returns an
                                    ' empty string and does not throw.
                                    itemCP.Selecionada = IIf(rowCP("EnviarExportacao") Is DBNull.Value, Nothing, rowCP("EnviarExportacao").ToString)

                                    itemCP.ID = IIf(rowCP("ID") Is DBNull.Value, Nothing, rowCP("ID").ToString)
                                    ' For these fields DBNull maps to Nothing. If a property is a
                                    ' value type, Nothing assigns that type's default, for example
                                    ' 0 or False.
                                    itemCP.Carta_Porte = IIf(rowCP("Carta_Porte") Is DBNull.Value, Nothing, rowCP("Carta_Porte"))
                                    itemCP.Serie = IIf(rowCP("Serie") Is DBNull.Value, Nothing, rowCP("Serie"))
                                    itemCP.Utilizador = IIf(rowCP("Utilizador") Is DBNull.Value, Nothing, rowCP("Utilizador"))
                                    itemCP.Cliente = IIf(rowCP("Cliente") Is DBNull.Value, Nothing, rowCP("Cliente"))
                                    itemCP.Servico = IIf(rowCP("Servico") Is DBNull.Value, Nothing, rowCP("Servico"))
                                    itemCP.De = IIf(rowCP("De") Is DBNull.Value, Nothing, rowCP("De"))
                                    itemCP.NomeRemetente = IIf(rowCP("NomeRemetente") Is DBNull.Value, Nothing, rowCP("NomeRemetente"))
                                    itemCP.TelefoneRemetente = IIf(rowCP("TelefoneRemetente") Is DBNull.Value, Nothing, rowCP("TelefoneRemetente"))
                                    itemCP.Morada1Remetente = IIf(rowCP("Morada1Remetente") Is DBNull.Value, Nothing, rowCP("Morada1Remetente"))
                                    itemCP.Morada2Remetente = IIf(rowCP("Morada2Remetente") Is DBNull.Value, Nothing, rowCP("Morada2Remetente"))
                                    itemCP.CodigoPostalRemetente = IIf(rowCP("CodigoPostalRemetente") Is DBNull.Value, Nothing, rowCP("CodigoPostalRemetente"))
                                    itemCP.CidadeRemetente = IIf(rowCP("CidadeRemetente") Is DBNull.Value, Nothing, rowCP("CidadeRemetente"))
                                    ' The country properties take the display-name columns
                                    ' PaisNomeRemetente and, further down, PaisNomeDestinatario,
                                    ' not the bare country columns.
                                    itemCP.PaisRemetente = IIf(rowCP("PaisNomeRemetente") Is DBNull.Value, Nothing, rowCP("PaisNomeRemetente"))
                                    itemCP.Para = IIf(rowCP("Para") Is DBNull.Value, Nothing, rowCP("Para"))
                                    itemCP.NomeDestinatario = IIf(rowCP("NomeDestinatario") Is DBNull.Value, Nothing, rowCP("NomeDestinatario"))
                                    itemCP.TelefoneDestinatario = IIf(rowCP("TelefoneDestinatario") Is DBNull.Value, Nothing, rowCP("TelefoneDestinatario"))
                                    itemCP.Morada1Destinatario = IIf(rowCP("Morada1Destinatario") Is DBNull.Value, Nothing, rowCP("Morada1Destinatario"))
                                    itemCP.Morada2Destinatario = IIf(rowCP("Morada2Destinatario") Is DBNull.Value, Nothing, rowCP("Morada2Destinatario"))
                                    itemCP.CodigoPostalDestinatario = IIf(rowCP("CodigoPostalDestinatario") Is DBNull.Value, Nothing, rowCP("CodigoPostalDestinatario"))
                                    itemCP.CidadeDestinatario = IIf(rowCP("CidadeDestinatario") Is DBNull.Value, Nothing, rowCP("CidadeDestinatario"))
                                    itemCP.PaisDestinatario = IIf(rowCP("PaisNomeDestinatario") Is DBNull.Value, Nothing, rowCP("PaisNomeDestinatario"))
                                    itemCP.Tipo_Destinatario = IIf(rowCP("Tipo_Destinatario") Is DBNull.Value, Nothing, rowCP("Tipo_Destinatario"))
                                    itemCP.Contra_Reembolso = IIf(rowCP("Contra_Reembolso") Is DBNull.Value, Nothing, rowCP("Contra_Reembolso"))
                                    itemCP.Valor = IIf(rowCP("Valor") Is DBNull.Value, Nothing, rowCP("Valor"))
                                    ' Percentages and other amounts fall back to an explicit 0
                                    ' instead of Nothing, so later arithmetic gets a number.
                                    itemCP.Contra_Reembolso_Percentagem = IIf(rowCP("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, rowCP("Contra_Reembolso_Percentagem"))
                                    itemCP.paga_observacoes = IIf(rowCP("paga_observacoes") Is DBNull.Value, Nothing, rowCP("paga_observacoes"))
                                    itemCP.Empresa_Externa = IIf(rowCP("Empresa_Externa") Is DBNull.Value, Nothing, rowCP("Empresa_Externa"))
                                    itemCP.Num_Carta_Porte_Ext = IIf(rowCP("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, rowCP("Num_Carta_Porte_Ext"))
                                    itemCP.Servico_Ext = IIf(rowCP("Servico_Ext") Is DBNull.Value, Nothing, rowCP("Servico_Ext"))
                                    itemCP.Total_Pacotes = IIf(rowCP("Total_Pacotes") Is DBNull.Value, Nothing, rowCP("Total_Pacotes"))
                                    itemCP.Total_Kgs = IIf(rowCP("Total_Kgs") Is DBNull.Value, Nothing, rowCP("Total_Kgs"))
                                    itemCP.Relacao = IIf(rowCP("Relacao") Is DBNull.Value, Nothing, rowCP("Relacao"))
                                    itemCP.Taxa_Combustivel = IIf(rowCP("Taxa_Combustivel") Is DBNull.Value, Nothing, rowCP("Taxa_Combustivel"))
                                    ' The fuel discount defaults to 0, but the fuel rate on the
                                    ' line above defaults to Nothing.
                                    itemCP.Taxa_Combustivel_Desconto = IIf(rowCP("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, rowCP("Taxa_Combustivel_Desconto"))
                                    itemCP.Total = IIf(rowCP("Total") Is DBNull.Value, Nothing, rowCP("Total"))
                                    itemCP.Data = IIf(rowCP("Data") Is DBNull.Value, Nothing, rowCP("Data"))
                                    itemCP.Estado = IIf(rowCP("Estado") Is DBNull.Value, Nothing, rowCP("Estado"))
                                    itemCP.Tipo = IIf(rowCP("Tipo") Is DBNull.Value, Nothing, rowCP("Tipo"))
                                    itemCP.validacao = IIf(rowCP("Validacao") Is DBNull.Value, Nothing, rowCP("Validacao"))
                                    itemCP.Pri_NumDoc = IIf(rowCP("Pri_NumDoc") Is DBNull.Value, Nothing, rowCP("Pri_NumDoc"))
                                    itemCP.Pri_TipoDoc = IIf(rowCP("Pri_TipoDoc") Is DBNull.Value, Nothing, rowCP("Pri_TipoDoc"))
                                    itemCP.Pri_Serie = IIf(rowCP("Pri_Serie") Is DBNull.Value, Nothing, rowCP("Pri_Serie"))
                                    itemCP.Pri_Filial = IIf(rowCP("Pri_Filial") Is DBNull.Value, Nothing, rowCP("Pri_Filial"))
                                    itemCP.Filial = IIf(rowCP("Filial") Is DBNull.Value, Nothing, rowCP("Filial"))
                                    itemCP.Tipo_Pacote = IIf(rowCP("Tipo_Pacote") Is DBNull.Value, Nothing, rowCP("Tipo_Pacote"))
                                    itemCP.Pedido_Documento = IIf(rowCP("Pedido_Documento") Is DBNull.Value, Nothing, rowCP("Pedido_Documento"))
                                    itemCP.Pedido_Documento_Observacoes = IIf(rowCP("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, rowCP("Pedido_Documento_Observacoes"))
                                    ' Flags such as Forma_Irregular, Seguro and Recolha_Entrega
                                    ' default to False. Their paired amounts default to 0, so a
                                    ' waybill without data reads as "no surcharge".
                                    itemCP.Forma_Irregular = IIf(rowCP("Forma_Irregular") Is DBNull.Value, False, rowCP("Forma_Irregular"))
                                    itemCP.Valor_Forma_Irregular = IIf(rowCP("Valor_Forma_Irregular") Is DBNull.Value, 0, rowCP("Valor_Forma_Irregular"))
                                    itemCP.Seguro = IIf(rowCP("Seguro") Is DBNull.Value, False, rowCP("Seguro"))
                                    itemCP.Valor_Mercadoria = IIf(rowCP("Valor_Mercadoria") Is DBNull.Value, 0, rowCP("Valor_Mercadoria"))
                                    itemCP.Seguro_Valor = IIf(rowCP("Seguro_Valor") Is DBNull.Value, 0, rowCP("Seguro_Valor"))
                                    itemCP.Seguro_Desconto = IIf(rowCP("Seguro_Desconto") Is DBNull.Value, 0, rowCP("Seguro_Desconto"))
                                    itemCP.USA_EstadoRemetente = IIf(rowCP("USA_EstadoRemetente") Is DBNull.Value, Nothing, rowCP("USA_EstadoRemetente"))
                                    itemCP.USA_EstadoDestinatario = IIf(rowCP("USA_EstadoDestinatario") Is DBNull.Value, Nothing, rowCP("USA_EstadoDestinatario"))
                                    itemCP.Recolha_Entrega = IIf(rowCP("Recolha_Entrega") Is DBNull.Value, False, rowCP("Recolha_Entrega"))
                                    itemCP.Recolha_Pacotes = IIf(rowCP("Recolha_Pacotes") Is DBNull.Value, 0, rowCP("Recolha_Pacotes"))
                                    ' These two use the short-circuit If instead of IIf, so the
                                    ' column value is read only when it is not DBNull. NomeServico
                                    ' is read from the ServicoNome column.
                                    itemCP.CartaPorte = If(rowCP("CartaPorte") Is DBNull.Value, Nothing, rowCP("CartaPorte"))
                                    itemCP.NomeServico = If(rowCP("ServicoNome") Is DBNull.Value, Nothing, rowCP("ServicoNome"))
                                    ' The waybill is added to the list created for this client
                                    ' just before the With block.
                                    item.CartasPorte.Add(itemCP)
                                Next

                                ' A client is added even when no waybill row matched it, so its
                                ' CartasPorte may be empty.
                                result.Add(item)
                            End With
                        Next
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function
    ''' <summary>
    ''' Cartas_Porte must not be Nothing, because Count is read before anything else. An empty list
    ''' skips the database call entirely.
    ''' </summary>
    Public Sub RegistarFaturacao(ByVal Cartas_Porte As List(Of clsCartas_Porte))
        If Cartas_Porte.Count > 0 Then
            Using dt As New DataTable

                Using cnn As New SqlConnection(StringCnn)
                    cnn.Open()
                    Using cmd As New SqlCommand("RegistarFaturacao", cnn)
                        cmd.CommandType = CommandType.StoredProcedure

                        ' Each waybill becomes a numero/serie pair. Example: Carta_Porte 15 with
                        ' Serie "A" gives
                        ' "<cartas_porte><carta_porte><numero>15</numero><serie>A</serie></carta_porte></cartas_porte>".
                        ' Values go through String.Format without escaping, so a Serie containing
                        ' "<" or "&" makes malformed XML.
                        cmd.Parameters.AddWithValue("@Cartas_Porte", "<cartas_porte><carta_porte>" & String.Join("</carta_porte><carta_porte>", Cartas_Porte.Select(Function(x As clsCartas_Porte)
                                                                                                                                                                         Return String.Format("<numero>{0}</numero><serie>{1}</serie>", x.Carta_Porte, x.Serie)
                                                                                                                                                                     End Function).ToArray) & "</carta_porte></cartas_porte>")

                        ' No rows or return value are read. Any SQL error surfaces as a
                        ' SqlException to the caller, and the Using blocks still close the
                        ' connection.
                        cmd.ExecuteNonQuery()
                    End Using
                    cnn.Close()
                End Using

            End Using
        End If
    End Sub
#End Region

    ''' <summary>
    ''' IDs must not be Nothing, and an empty list sends nothing. Example: IDs {"7","9"} are sent to
    ''' RegistarCartaPorteExportacao as
    ''' "&lt;IDS&gt;&lt;ID&gt;7&lt;/ID&gt;&lt;ID&gt;9&lt;/ID&gt;&lt;/IDS&gt;".
    ''' </summary>
    Public Sub RegistarExportacao(ByVal IDs As List(Of String))
        If IDs.Count > 0 Then
            Using dt As New DataTable

                Using cnn As New SqlConnection(StringCnn)
                    cnn.Open()
                    Using cmd As New SqlCommand("RegistarCartaPorteExportacao", cnn)
                        cmd.CommandType = CommandType.StoredProcedure

                        ' The IDs are concatenated without escaping, like the other XML parameters
                        ' in this class. All of them travel in a single call, so the procedure
                        ' receives the whole batch at once.
                        cmd.Parameters.AddWithValue("@IDs", "<IDS><ID>" & String.Join("</ID><ID>", IDs.ToArray) & "</ID></IDS>")
                        cmd.ExecuteNonQuery()
                    End Using
                    cnn.Close()
                End Using

            End Using
        End If
    End Sub
End Class
