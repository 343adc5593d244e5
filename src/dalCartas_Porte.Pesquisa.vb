' Data-access methods for waybill records, each opening its own SqlConnection from
' DALConn.StringCnn and calling one stored procedure by name. Queries fill a DataTable through a
' SqlDataAdapter and map it to a list, a Boolean or a raw table. Commands run with ExecuteNonQuery
' and return nothing. No connection, transaction or state is shared between calls, so the methods
' can be called in any order. Pesquisa is the one method that also writes results back into its
' argument, by updating the paging values inside parametros.
Imports System.Data.SqlClient
Imports Classes
Imports Transportes.Global.Common.TextFormat

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Runs a paged search and returns one object per row. The paging outcome travels back to the
    ''' caller through parametros.Paginacao instead of the return value, so callers must read it
    ''' from the same object they passed in.
    ''' </summary>
    Public Function Pesquisa(parametros As PesquisaCartasPorte) As List(Of clsCartas_Porte)

        Dim retorno As New List(Of clsCartas_Porte)
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using sqlDA As New SqlDataAdapter("PesquisaCartasPorte", cn)
                    sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The whole search object goes to the procedure as a single serialized text
                    ' parameter, so any new search field reaches the database only if the
                    ' serializer includes it and the procedure reads it.
                    sqlDA.SelectCommand.Parameters.AddWithValue("@Parametros", TextFormatHelper.SerializeObject(Of PesquisaCartasPorte)(parametros))
                    sqlDA.Fill(dt)
                End Using
            End Using

            ' These defaults are set before reading rows. If the search returns no rows, the
            ' caller sees TotalItems 0 and PageNumber 1 rather than values left over from an
            ' earlier search.
            parametros.Paginacao.TotalItems = 0
            parametros.Paginacao.PageNumber = 1

            If dt IsNot Nothing Then
                ' Each row builds a new clsSCartas_Porte and adds it to a list typed as
                ' clsCartas_Porte. Every mapped column name must exist in the procedure's result
                ' set, or the row lookup throws.
                For Each dr As DataRow In dt.Rows
                    Dim p As New clsSCartas_Porte
                    p.ID = dr("ID").ToString
                    ' CartaPorte is assigned straight from the row, while the other columns go
                    ' through DALConn.NullValue.
                    p.CartaPorte = dr("CartaPorte")
                    p.Cliente = DALConn.NullValue(dr("Cliente"))
                    p.Servico = DALConn.NullValue(dr("Servico"))
                    p.De = DALConn.NullValue(dr("De"))
                    p.NomeRemetente = DALConn.NullValue(dr("NomeRemetente"))
                    p.TelefoneRemetente = DALConn.NullValue(dr("TelefoneRemetente"))
                    p.Morada1Remetente = DALConn.NullValue(dr("Morada1Remetente"))
                    p.Morada2Remetente = DALConn.NullValue(dr("Morada2Remetente"))
                    p.CodigoPostalRemetente = DALConn.NullValue(dr("CodigoPostalRemetente"))
                    p.CidadeRemetente = DALConn.NullValue(dr("CidadeRemetente"))
                    p.PaisRemetente = DALConn.NullValue(dr("PaisRemetente"))
                    p.Para = DALConn.NullValue(dr("Para"))
                    p.NomeDestinatario = DALConn.NullValue(dr("NomeDestinatario"))
                    p.TelefoneDestinatario = DALConn.NullValue(dr("TelefoneDestinatario"))
                    p.Morada1Destinatario = DALConn.NullValue(dr("Morada1Destinatario"))
                    p.Morada2Destinatario = DALConn.NullValue(dr("Morada2Destinatario"))
                    p.CodigoPostalDestinatario = DALConn.NullValue(dr("CodigoPostalDestinatario"))
                    p.CidadeDestinatario = DALConn.NullValue(dr("CidadeDestinatario"))
                    p.PaisDestinatario = DALConn.NullValue(dr("PaisDestinatario"))
                    p.Valor = DALConn.NullValue(dr("Valor"))
                    p.Empresa_Externa = DALConn.NullValue(dr("Empresa_Externa"))
                    p.Num_Carta_Porte_Ext = DALConn.NullValue(dr("Num_Carta_Porte_Ext"))
                    p.Servico_Ext = DALConn.NullValue(dr("Servico_Ext"))
                    p.Total_Pacotes = DALConn.NullValue(dr("Total_Pacotes"))
                    p.Total_Kgs = DALConn.NullValue(dr("Total_Kgs"))
                    p.Data = DALConn.NullValue(dr("Data"))
                    p.Estado = DALConn.NullValue(dr("Estado"))
                    p.Tipo_Pacote = DALConn.NullValue(dr("Tipo_Pacote"))
                    p.Pedido_Documento = DALConn.NullValue(dr("Pedido_Documento"))
                    p.Pedido_Documento_Observacoes = DALConn.NullValue(dr("Pedido_Documento_Observacoes"))
                    p.Valor_Mercadoria = DALConn.NullValue(dr("Valor_Mercadoria"))
                    p.Prova_Entrega = DALConn.NullValue(dr("Prova_Entrega"))
                    p.USA_EstadoRemetente = DALConn.NullValue(dr("USA_EstadoRemetente"))
                    p.USA_EstadoDestinatario = DALConn.NullValue(dr("USA_EstadoDestinatario"))
                    p.Recolha_Entrega = DALConn.NullValue(dr("Recolha_Entrega"))
                    p.EntregaSabado = DALConn.NullValue(dr("EntregaSabado"))
                    p.DAC = DALConn.NullValue(dr("DAC"))
                    p.NomeServico = DALConn.NullValue(dr("NomeServico"))
                    p.NomeCliente = DALConn.NullValue(dr("NomeCliente"))
                    p.Filial = DALConn.NullValue(dr("Filial"))
                    p.FilialDestino = DALConn.NullValue(dr("FilialDestino"))
                    ' The paging totals are repeated on every row and overwritten on each pass, so
                    ' the values kept are those of the last row. For example, rows carrying
                    ' TotalItems 57 and PageNumber 3 leave 57 and 3 in Paginacao.
                    parametros.Paginacao.TotalItems = DALConn.NullValue(dr("TotalItems"))
                    parametros.Paginacao.PageNumber = DALConn.NullValue(dr("PageNumber"))
                    retorno.Add(p)
                Next
            End If
        End Using

        Return retorno

    End Function
    ''' <summary>
    ''' Returns the log entries for one waybill ID. DALConn.getLista converts the filled table into
    ''' typed objects, with an empty string as its second argument.
    ''' </summary>
    Public Function getCartaPorteLogs(ID As Guid) As List(Of CartaPorteLog)
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()

                Using sqlDA As New SqlDataAdapter("getCartaPorteIDLogs", cn)
                    sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                    sqlDA.SelectCommand.Parameters.AddWithValue("@ID", ID)
                    sqlDA.Fill(dt)
                    cn.Close()
                End Using
            End Using
            ' The list is built and returned before the enclosing Using disposes dt, so the table
            ' is not used after disposal.
            Return DALConn.getLista(Of CartaPorteLog)(dt, "")
        End Using
    End Function
    ''' <summary>
    ''' Calls the AnularCartaPorteDAC procedure for one waybill identified by series and number,
    ''' recording the operator.
    ''' </summary>
    Public Sub AnularCartaPorteDAC(Serie As String, Carta_Porte As Integer, Operador As String)

        ' An empty series or a number of zero or less ends the call silently without touching the
        ' database, so callers get no signal that nothing happened. Operador is not checked and is
        ' passed as given.
        If String.IsNullOrEmpty(Serie) Then Exit Sub
        If Carta_Porte <= 0 Then Exit Sub

        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlCommand("AnularCartaPorteDAC", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Serie", Serie)
                    cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    cmd.Parameters.AddWithValue("@Operador", Operador)
                    cmd.ExecuteNonQuery()
                End Using
                cn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Mirror of AnularCartaPorteDAC with the same guards and parameters, but it calls the
    ''' AdicionarCartaPorteDAC procedure.
    ''' </summary>
    Public Sub AdicionarCartaPorteDAC(Serie As String, Carta_Porte As Integer, Operador As String)
        If String.IsNullOrEmpty(Serie) Then Exit Sub
        If Carta_Porte <= 0 Then Exit Sub

        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlCommand("AdicionarCartaPorteDAC", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Serie", Serie)
                    cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    cmd.Parameters.AddWithValue("@Operador", Operador)
                    cmd.ExecuteNonQuery()
                End Using
                cn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns the extra notice texts that the procedure finds for the given client, service,
    ''' origin, destination and package type. Each text comes from the Extra column of a row.
    ''' </summary>
    Public Function getCartasPorteAvisosExtras(Cliente As String, Servico As String, CodigoPostalOrigem As String, LocalidadeOrigem As String, PaisOrigem As String, CodigoPostalDestino As String, LocalidadeDestino As String, PaisDestino As String, TipoPacote As String) As List(Of String)
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlDataAdapter("getCartasPorteAvisosExtras", cn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' Each IIf turns Nothing or an empty string into an empty string, so the
                    ' procedure always receives "" rather than a null for a missing argument.
                    cmd.SelectCommand.Parameters.AddWithValue("@Cliente", IIf(String.IsNullOrEmpty(Cliente), "", Cliente))
                    cmd.SelectCommand.Parameters.AddWithValue("@Servico", IIf(String.IsNullOrEmpty(Servico), "", Servico))
                    cmd.SelectCommand.Parameters.AddWithValue("@CodigoPostalOrigem", IIf(String.IsNullOrEmpty(CodigoPostalOrigem), "", CodigoPostalOrigem))
                    cmd.SelectCommand.Parameters.AddWithValue("@LocalidadeOrigem", IIf(String.IsNullOrEmpty(LocalidadeOrigem), "", LocalidadeOrigem))
                    cmd.SelectCommand.Parameters.AddWithValue("@PaisOrigem", IIf(String.IsNullOrEmpty(PaisOrigem), "", PaisOrigem))
                    cmd.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", IIf(String.IsNullOrEmpty(CodigoPostalDestino), "", CodigoPostalDestino))
                    cmd.SelectCommand.Parameters.AddWithValue("@LocalidadeDestino", IIf(String.IsNullOrEmpty(LocalidadeDestino), "", LocalidadeDestino))
                    cmd.SelectCommand.Parameters.AddWithValue("@PaisDestino", IIf(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    cmd.SelectCommand.Parameters.AddWithValue("@TipoPacote", IIf(String.IsNullOrEmpty(TipoPacote), "", TipoPacote))
                    cmd.Fill(dt)
                End Using
                cn.Close()
            End Using
            If dt Is Nothing Then Return Nothing
            ' Every row yields one string, taken from the Extra column converted through Char()
            ' into a new String, so the list keeps the order and count of the rows. No rows gives
            ' an empty list.
            Return (From x In dt.Rows() Select New String(CType(x("Extra"), Char()))).ToList
        End Using
    End Function
    ''' <summary>
    ''' Same pattern as getCartasPorteAvisosExtras, but the procedure is filtered only by
    ''' destination postal code and country.
    ''' </summary>
    Public Function getCartasPorteAvisosRedur(CodigoPostalDestino As String, PaisDestino As String) As List(Of String)
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlDataAdapter("getCartasPorteAvisosRedur", cn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", IIf(String.IsNullOrEmpty(CodigoPostalDestino), "", CodigoPostalDestino))
                    cmd.SelectCommand.Parameters.AddWithValue("@PaisDestino", IIf(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    cmd.Fill(dt)
                End Using
                cn.Close()
            End Using
            If dt Is Nothing Then Return Nothing
            Return (From x In dt.Rows() Select New String(CType(x("Extra"), Char()))).ToList
        End Using
    End Function
    ''' <summary>
    ''' Returns True when the procedure yields at least one row for the destination, and False when
    ''' it yields none. The row contents are never read, so only the presence of a match matters to
    ''' the procedure's contract.
    ''' </summary>
    Public Function getSeZonaExtentidaUPS(CodigoPostalDestino As String, LocalidadeDestino As String, PaisDestino As String) As Boolean
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlDataAdapter("getSeZonaExtentidaUPS", cn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@CodigoPostalDestino", IIf(String.IsNullOrEmpty(CodigoPostalDestino), "", CodigoPostalDestino))
                    cmd.SelectCommand.Parameters.AddWithValue("@LocalidadeDestino", IIf(String.IsNullOrEmpty(LocalidadeDestino), "", LocalidadeDestino))
                    cmd.SelectCommand.Parameters.AddWithValue("@PaisDestino", IIf(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    cmd.Fill(dt)
                End Using
                cn.Close()
            End Using
            If dt Is Nothing Then Return Nothing
            ' For example, a result of two rows gives True and an empty result gives False.
            Return dt.Rows.Count > 0
        End Using
    End Function
    ''' <summary>
    ''' Uses the same presence test as getSeZonaExtentidaUPS: one or more rows for the destination
    ''' country makes the result True.
    ''' </summary>
    Public Function getSePaisUE(PaisDestino As String) As Boolean
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlDataAdapter("getSePaisUE", cn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@PaisDestino", IIf(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    cmd.Fill(dt)
                End Using
                cn.Close()
            End Using
            If dt Is Nothing Then Return Nothing
            Return dt.Rows.Count > 0
        End Using
    End Function
    ''' <summary>
    ''' Returns True when the procedure returns any row for the service and destination country
    ''' pair, and False for zero rows.
    ''' </summary>
    Public Function getSeServicoZona(Servico As String, PaisDestino As String) As Boolean
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlDataAdapter("getSeServicoZona", cn)
                    cmd.SelectCommand.CommandType = CommandType.StoredProcedure
                    cmd.SelectCommand.Parameters.AddWithValue("@Servico", IIf(String.IsNullOrEmpty(Servico), "", Servico))
                    cmd.SelectCommand.Parameters.AddWithValue("@PaisDestino", IIf(String.IsNullOrEmpty(PaisDestino), "", PaisDestino))
                    cmd.Fill(dt)
                End Using
                cn.Close()
            End Using
            If dt Is Nothing Then Return Nothing
            Return dt.Rows.Count > 0
        End Using
    End Function
    Public Sub Registar_Provas_Entrega(Empresa As String, Carta_Porte_Ext As String, URL As String)
        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("Inserir_Prova_Entrega_2", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Empresa_Externa", Empresa)
                cmd.Parameters.AddWithValue("@Num_Carta_Porte_Ext", Carta_Porte_Ext)
                cmd.Parameters.AddWithValue("@Prova_Entrega", URL)
                cmd.ExecuteNonQuery()
            End Using
            cn.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Internal counterpart of Registar_Provas_Entrega, keyed by series and waybill number plus a
    ''' signature value. Here Carta_Porte is a String, unlike the Integer used by the DAC and
    ''' AlterarServico methods, so callers must format the number themselves.
    ''' </summary>
    Public Sub Registar_Provas_Entrega_Int(Serie As String, Carta_Porte As String, Assinatura As String, URL As String)
        Using dt As New DataTable
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using cmd As New SqlCommand("Inserir_Prova_Entrega_Int", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Serie", Serie)
                    cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    cmd.Parameters.AddWithValue("@Assinatura", Assinatura)
                    cmd.Parameters.AddWithValue("@Prova_Entrega", URL)
                    cmd.ExecuteNonQuery()
                End Using
                cn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns the raw table from Ver_Cartas_Porte_COD without mapping it to objects. The procedure
    ''' takes no parameters.
    ''' </summary>
    Public Function getCartasPorteCOD() As DataTable
        ' The table is created outside any Using block, so it outlives the connection and is
        ' handed to the caller, who becomes responsible for disposing it.
        Dim dt As New DataTable

        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()

            Using sqlDA As New SqlDataAdapter("Ver_Cartas_Porte_COD", cn)
                sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                sqlDA.Fill(dt)
            End Using

            cn.Close()
        End Using

        Return dt

    End Function
    ''' <summary>
    ''' Changes the service of one waybill and records the user. Unlike the DAC methods, it has no
    ''' guard on the series or number, so every call reaches the procedure as given.
    ''' </summary>
    Public Sub AlterarServico(Carta_Porte As Integer, Serie As String, Servico As String, Utilizador As String)

        Using cn As New SqlConnection(DALConn.StringCnn)
            cn.Open()
            Using cmd As New SqlCommand("Alterar_Carta_Porte_Servico", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                cmd.Parameters.AddWithValue("@Serie", Serie)
                cmd.Parameters.AddWithValue("@Servico", Servico)
                cmd.Parameters.AddWithValue("@Utilizador", Utilizador)
                cmd.ExecuteNonQuery()
            End Using
            cn.Close()
        End Using

    End Sub
End Class
