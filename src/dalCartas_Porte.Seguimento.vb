' Loads tracking lists of shipping documents from SQL Server stored procedures and saves tracking
' notes back. The two public readers differ only in the procedure name they hand to one private
' loader. The loader expects two result sets: document rows, and package rows that it attaches to
' each document by matching IDs. Documents are grouped into client objects picked by
' Pesquisa_Cliente_Lista, so callers get a list of clients, each holding its documents. The update
' routine opens its own connection and runs a separate procedure keyed by the document's GUID.
Imports Classes
Imports System.Data
Imports System.Data.SqlClient
Imports VistaDB
Imports VistaDB.DDA
Imports VistaDB.Engine.Core.Typed

Partial Public Class dalCartas_Porte
    Inherits dalBase

#Region "CPSeguimento"
    ''' <summary>
    ''' Declared without a return type, so it returns Object; the public wrappers turn it back into
    ''' List(Of clsCliente_Cartas_Porte) when they assign it. SP names the stored procedure, and
    ''' Datas decides whether the date range is sent at all.
    ''' </summary>
    Private Function CarregaCPSeguimento(ByVal SP As String, ByVal Servico As String, ByVal Datas As Boolean, ByVal Data_Inicio As Date, ByVal Data_Fim As Date, ByVal Empresa As String)

        ' Accumulates the client groups and is returned even when nothing is loaded, so callers
        ' get an empty list rather than Nothing.
        Dim cli As New List(Of clsCliente_Cartas_Porte)

        Using ds As New DataSet
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter(SP, cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Servico", NullValueDB(Servico))
                    ' When Datas is False both bounds go as DBNull, so whatever dates the caller
                    ' passed are ignored and the procedure receives no date filter.
                    da.SelectCommand.Parameters.AddWithValue("@Data_Inicio", If(Datas, Data_Inicio, DBNull.Value))
                    da.SelectCommand.Parameters.AddWithValue("@Data_Fim", If(Datas, Data_Fim, DBNull.Value))
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", NullValueDB(Empresa))
                    ' Fill puts each result set of the procedure into its own table, in order; the
                    ' code below relies on that order.
                    da.Fill(ds)
                End Using
                cn.Close()
            End Using
            ' Any result shape other than exactly two tables, including a single table, ends here
            ' with the empty list and no error.
            If ds Is Nothing OrElse ds.Tables.Count <> 2 Then
                Return cli
            End If
            ' Table 1 holds the packages, converted once into typed objects so each document below
            ' can filter them without reading rows again.
            Dim lista As List(Of clsCP_Pacotes) = getLista(Of clsCP_Pacotes)(ds.Tables(1), "")

            For Each r As DataRow In ds.Tables(0).Rows
                Dim res As clsSCartas_Porte
                ' The row's username and the row itself select the client object this document is
                ' added to.
                Dim c As clsCliente_Cartas_Porte = Pesquisa_Cliente_Lista(cli, r.Item("username"), r)
                res = New clsSCartas_Porte
                c.Cartas_Porte.Add(res)
                ' A DBNull incidence counts as False. The client flag is only ever set here, never
                ' cleared, so once any of its documents has an incidence it stays True for the
                ' rest of the loop.
                res.Incidencia = If(r.Item("Incidencia") Is DBNull.Value, False, r.Item("Incidencia"))
                If res.Incidencia Then
                    c.Incidencia = True
                End If


                ' ID is stored as text because packages are matched against it by comparing
                ' Expedicao with res.ID.
                res.ID = IIf(r.Item("ID") Is DBNull.Value, Nothing, r.Item("ID").ToString)
                ' IIf evaluates both branches, so every listed column must exist in table 0 or
                ' r.Item throws. A null column becomes Nothing, which for value-typed properties
                ' means the type's default, such as 0, False or Date.MinValue.
                res.CartaPorte = IIf(r.Item("CartaPorte") Is DBNull.Value, Nothing, r.Item("CartaPorte"))
                res.Carta_Porte = IIf(r.Item("Carta_Porte") Is DBNull.Value, Nothing, r.Item("Carta_Porte"))
                res.Serie = IIf(r.Item("Serie") Is DBNull.Value, Nothing, r.Item("Serie"))
                res.Utilizador = IIf(r.Item("Utilizador") Is DBNull.Value, Nothing, r.Item("Utilizador"))
                res.Cliente = IIf(r.Item("Cliente") Is DBNull.Value, Nothing, r.Item("Cliente"))
                res.Servico = IIf(r.Item("Servico") Is DBNull.Value, Nothing, r.Item("Servico"))
                res.De = IIf(r.Item("De") Is DBNull.Value, Nothing, r.Item("De"))
                res.NomeRemetente = IIf(r.Item("NomeRemetente") Is DBNull.Value, Nothing, r.Item("NomeRemetente"))
                res.TelefoneRemetente = IIf(r.Item("TelefoneRemetente") Is DBNull.Value, Nothing, r.Item("TelefoneRemetente"))
                res.Morada1Remetente = IIf(r.Item("Morada1Remetente") Is DBNull.Value, Nothing, r.Item("Morada1Remetente"))
                res.Morada2Remetente = IIf(r.Item("Morada2Remetente") Is DBNull.Value, Nothing, r.Item("Morada2Remetente"))
                res.CodigoPostalRemetente = IIf(r.Item("CodigoPostalRemetente") Is DBNull.Value, Nothing, r.Item("CodigoPostalRemetente"))
                res.CidadeRemetente = IIf(r.Item("CidadeRemetente") Is DBNull.Value, Nothing, r.Item("CidadeRemetente"))
                res.PaisRemetente = IIf(r.Item("PaisRemetente") Is DBNull.Value, Nothing, r.Item("PaisRemetente"))
                res.USA_EstadoRemetente = IIf(r.Item("USA_EstadoRemetente") Is DBNull.Value, Nothing, r.Item("USA_EstadoRemetente"))
                res.Para = IIf(r.Item("Para") Is DBNull.Value, Nothing, r.Item("Para"))
                res.NomeDestinatario = IIf(r.Item("NomeDestinatario") Is DBNull.Value, Nothing, r.Item("NomeDestinatario"))
                res.TelefoneDestinatario = IIf(r.Item("TelefoneDestinatario") Is DBNull.Value, Nothing, r.Item("TelefoneDestinatario"))
                res.Morada1Destinatario = IIf(r.Item("Morada1Destinatario") Is DBNull.Value, Nothing, r.Item("Morada1Destinatario"))
                res.Morada2Destinatario = IIf(r.Item("Morada2Destinatario") Is DBNull.Value, Nothing, r.Item("Morada2Destinatario"))
                res.CodigoPostalDestinatario = IIf(r.Item("CodigoPostalDestinatario") Is DBNull.Value, Nothing, r.Item("CodigoPostalDestinatario"))
                res.CidadeDestinatario = IIf(r.Item("CidadeDestinatario") Is DBNull.Value, Nothing, r.Item("CidadeDestinatario"))
                res.PaisDestinatario = IIf(r.Item("PaisDestinatario") Is DBNull.Value, Nothing, r.Item("PaisDestinatario"))
                res.USA_EstadoDestinatario = IIf(r.Item("USA_EstadoDestinatario") Is DBNull.Value, Nothing, r.Item("USA_EstadoDestinatario"))
                res.Tipo_Destinatario = IIf(r.Item("Tipo_Destinatario") Is DBNull.Value, Nothing, r.Item("Tipo_Destinatario"))
                res.Contra_Reembolso = IIf(r.Item("Contra_Reembolso") Is DBNull.Value, Nothing, r.Item("Contra_Reembolso"))
                res.Valor = IIf(r.Item("Valor") Is DBNull.Value, Nothing, r.Item("Valor"))
                res.Contra_Reembolso_Valor = IIf(r.Item("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, r.Item("Contra_Reembolso_Valor"))
                res.Contra_Reembolso_Percentagem = IIf(r.Item("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, r.Item("Contra_Reembolso_Percentagem"))
                res.paga_observacoes = IIf(r.Item("paga_observacoes") Is DBNull.Value, Nothing, r.Item("paga_observacoes"))
                res.Empresa_Externa = IIf(r.Item("Empresa_Externa") Is DBNull.Value, Nothing, r.Item("Empresa_Externa"))
                res.Num_Carta_Porte_Ext = IIf(r.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, r.Item("Num_Carta_Porte_Ext"))
                res.Servico_Ext = IIf(r.Item("Servico_Ext") Is DBNull.Value, Nothing, r.Item("Servico_Ext"))
                res.Total_Pacotes = IIf(r.Item("Total_Pacotes") Is DBNull.Value, Nothing, r.Item("Total_Pacotes"))
                res.Total_Kgs = IIf(r.Item("Total_Kgs") Is DBNull.Value, Nothing, r.Item("Total_Kgs"))
                res.Relacao = IIf(r.Item("Relacao") Is DBNull.Value, Nothing, r.Item("Relacao"))
                res.Taxa_Combustivel = IIf(r.Item("Taxa_Combustivel") Is DBNull.Value, Nothing, r.Item("Taxa_Combustivel"))
                res.Taxa_Combustivel_Desconto = IIf(r.Item("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, r.Item("Taxa_Combustivel_Desconto"))
                res.Total = IIf(r.Item("Total") Is DBNull.Value, Nothing, r.Item("Total"))
                res.Data = IIf(r.Item("Data") Is DBNull.Value, Nothing, r.Item("Data"))
                res.Estado = IIf(r.Item("Estado") Is DBNull.Value, Nothing, r.Item("Estado"))
                res.Hora_Fecho = IIf(r.Item("Hora_Fecho") Is DBNull.Value, Nothing, r.Item("Hora_Fecho"))
                res.validacao = IIf(r.Item("validacao") Is DBNull.Value, Nothing, r.Item("validacao"))

                res.Tipo = IIf(r.Item("Tipo") Is DBNull.Value, Nothing, r.Item("Tipo"))
                res.Pri_NumDoc = IIf(r.Item("Pri_NumDoc") Is DBNull.Value, Nothing, r.Item("Pri_NumDoc"))
                res.Pri_TipoDoc = IIf(r.Item("Pri_TipoDoc") Is DBNull.Value, Nothing, r.Item("Pri_TipoDoc"))
                res.Pri_Serie = IIf(r.Item("Pri_Serie") Is DBNull.Value, Nothing, r.Item("Pri_Serie"))
                res.Pri_Filial = IIf(r.Item("Pri_Filial") Is DBNull.Value, Nothing, r.Item("Pri_Filial"))
                res.Tipo_Pacote = IIf(r.Item("Tipo_Pacote") Is DBNull.Value, Nothing, r.Item("Tipo_Pacote"))
                res.Pedido_Documento = IIf(r.Item("Pedido_Documento") Is DBNull.Value, Nothing, r.Item("Pedido_Documento"))
                res.Pedido_Documento_Observacoes = IIf(r.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, r.Item("Pedido_Documento_Observacoes"))

                res.Forma_Irregular = IIf(r.Item("Forma_Irregular") Is DBNull.Value, Nothing, r.Item("Forma_Irregular"))
                res.Valor_Forma_Irregular = IIf(r.Item("Valor_Forma_Irregular") Is DBNull.Value, Nothing, r.Item("Valor_Forma_Irregular"))
                res.Seguro = IIf(r.Item("Seguro") Is DBNull.Value, Nothing, r.Item("Seguro"))
                res.Valor_Mercadoria = IIf(r.Item("Valor_Mercadoria") Is DBNull.Value, Nothing, r.Item("Valor_Mercadoria"))
                res.Seguro_Valor = IIf(r.Item("Seguro_Valor") Is DBNull.Value, Nothing, r.Item("Seguro_Valor"))
                res.Seguro_Desconto = IIf(r.Item("Seguro_Desconto") Is DBNull.Value, Nothing, r.Item("Seguro_Desconto"))
                res.Recolha_Entrega = IIf(r.Item("Recolha_Entrega") Is DBNull.Value, Nothing, r.Item("Recolha_Entrega"))
                res.Recolha_Pacotes = IIf(r.Item("Recolha_Pacotes") Is DBNull.Value, Nothing, r.Item("Recolha_Pacotes"))
                res.Seguimento_Observacoes = IIf(r.Item("Seguimento_Observacoes") Is DBNull.Value, Nothing, r.Item("Seguimento_Observacoes"))
                ' Unlike the neighbouring fields, a null here is set explicitly to False.
                res.Erro_Faturacao = IIf(r.Item("Erro_Faturacao") Is DBNull.Value, False, r.Item("Erro_Faturacao"))
                ' From here If is used instead of IIf; it evaluates only the chosen branch but
                ' yields the same values.
                res.ReferenciaCliente = If(r.Item("ReferenciaCliente") Is DBNull.Value, Nothing, r.Item("ReferenciaCliente"))
                ' Nulls in these two flag columns also become False, not Nothing.
                res.AcompanhamentoManual = If(r.Item("AcompanhamentoManual") Is DBNull.Value, False, r.Item("AcompanhamentoManual"))
                res.EntregaSabado = If(r.Item("EntregaSabado") Is DBNull.Value, False, r.Item("EntregaSabado"))

                ' Pickup-related columns; they are read the same way as the rest, so they must be
                ' present in both procedures' first result set.
                res.CartaPorteRecolha = If(r.Item("CartaPorteRecolha") Is DBNull.Value, Nothing, r.Item("CartaPorteRecolha"))
                res.N_Recolha = If(r.Item("N_Recolha") Is DBNull.Value, Nothing, r.Item("N_Recolha"))
                res.DataRecolha = If(r.Item("DataRecolha") Is DBNull.Value, Nothing, r.Item("DataRecolha"))
                res.Recolhida = If(r.Item("Recolhida") Is DBNull.Value, Nothing, r.Item("Recolhida"))

                res.TrackingURL = If(r.Item("TrackingURL") Is DBNull.Value, Nothing, r.Item("TrackingURL"))

                ' For each document, the whole package list is scanned. For example, if three
                ' package rows have Expedicao equal to this document's ID, those three are
                ' attached. A document with no match gets an empty list, not Nothing.
                If Not lista Is Nothing Then
                    res.Pacotes = lista.Where(Function(a) a.Expedicao = res.ID).ToList()
                End If
            Next

            ' Returning inside the Using still disposes the DataSet; the client objects were
            ' already built from it, so they are unaffected.
            Return cli
        End Using
    End Function

    ''' <summary>
    ''' Reads the general tracking list through the shared loader.
    ''' </summary>
    Public Function Ver_CP_Seguimentos(ByVal Servico As String, ByVal Datas As Boolean, ByVal Data_Inicio As Date, ByVal Data_Fim As Date, ByVal Empresa As String) As List(Of clsCliente_Cartas_Porte)
        Ver_CP_Seguimentos = CarregaCPSeguimento("ver_Cartas_Porte_Seguimento", Servico, Datas, Data_Inicio, Data_Fim, Empresa)
    End Function
    ''' <summary>
    ''' Same parameters and result shape as Ver_CP_Seguimentos. Only the procedure differs, and it
    ''' must return the same columns and two result sets.
    ''' </summary>
    Public Function Ver_CP_SeguimentosReclamadas(ByVal Servico As String, ByVal Datas As Boolean, ByVal Data_Inicio As Date, ByVal Data_Fim As Date, ByVal Empresa As String) As List(Of clsCliente_Cartas_Porte)
        Ver_CP_SeguimentosReclamadas = CarregaCPSeguimento("ver_Cartas_Porte_Seguimento_Reclamadas", Servico, Datas, Data_Inicio, Data_Fim, Empresa)
    End Function

    ''' <summary>
    ''' Overwrites the tracking notes and the two flags of one document and passes the operator to
    ''' the procedure. Nothing is returned and the number of affected rows is not checked.
    ''' </summary>
    Public Sub AlterarSeguimentoObservacoes(ByVal ID As String, ByVal Observacoes As String, ByVal Erro_Faturacao As Boolean, ByVal AcompanhamentoManual As Boolean, ByVal Operador As String)
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("Alterar_CP_Seguimento_Observacoes", cn)
                cmd.CommandType = CommandType.StoredProcedure

                ' New Guid throws a FormatException for text that is not a GUID. That happens
                ' before the command runs, and the Using blocks still dispose the connection.
                cmd.Parameters.AddWithValue("@ID", New Guid(ID))
                cmd.Parameters.AddWithValue("@Seguimento_Observacoes", Observacoes)
                cmd.Parameters.AddWithValue("@Erro_Faturacao", Erro_Faturacao)
                cmd.Parameters.AddWithValue("@AcompanhamentoManual", AcompanhamentoManual)
                cmd.Parameters.AddWithValue("@Operador", Operador)
                cmd.ExecuteNonQuery()
            End Using
            cn.Close()
        End Using
    End Sub
#End Region

End Class
