' Wraps stored procedures for cartas porte, billing alerts, volume audits, deliveries, digital
' PODs and tracking numbers, one procedure per method on a new SqlConnection built from StringCnn.
' Readers fill a DataTable or DataSet through SqlDataAdapter and map the rows into typed lists
' with getLista, while writers run ExecuteNonQuery and return nothing. Lists sent to the database
' travel as one string parameter, made by TextFormatHelper.SerializeObject or, for client
' references, by a hand-built XML document. The methods shown keep no state of their own beyond
' reading StringCnn, so they can be called in any order.
Imports System.Data.SqlClient
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase
    ''' <summary>
    ''' Returns the rows the procedure finds for one client and a set of references. The DataTable
    ''' is declared outside the connection block, so the connection is already disposed when
    ''' getLista maps the rows.
    ''' </summary>
    Function getClienteReferenciaCartasPorte(cliente As String, Referencias As List(Of String)) As List(Of Classes.CartaPorteReferencia)
        Using dt As New DataTable
            Using Conn As New SqlConnection(StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("getClienteReferenciaCartasPorte", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    ' The references, escaped, become one XML parameter by joining them with the closing
                    ' and opening tags. For example, {"A1","B2"} gives
                    ' <REFERENCIAS><REFERENCIA>A1</REFERENCIA><REFERENCIA>B2</REFERENCIA></REFERENCIAS>.
                    ' An empty list still yields one empty REFERENCIA element, and a Nothing list
                    ' throws before any query runs.
                    da.SelectCommand.Parameters.AddWithValue("@Referencias", String.Format("<REFERENCIAS><REFERENCIA>{0}</REFERENCIA></REFERENCIAS>", String.Join("</REFERENCIA><REFERENCIA>", Referencias.Select(Function(x) System.Security.SecurityElement.Escape(x)))))
                    da.Fill(dt)
                    Conn.Close()
                End Using
            End Using
            ' Mapping happens after the Using block for the connection has ended, so a slow
            ' mapping never holds a database connection open.
            Return getLista(Of Classes.CartaPorteReferencia)(dt, "")
        End Using
    End Function

    ''' <summary>
    ''' A carta porte is identified here by its series plus its number, not by a Guid as in the
    ''' methods further down.
    ''' </summary>
    Function getCartaPorteLogs(Serie As String, Carta_Porte As Integer) As List(Of Classes.CartaPorteLog)
        Using dt As New DataTable
            Using Conn As New SqlConnection(StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("getCartaPorteLogs", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Serie", Serie)
                    da.SelectCommand.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    da.Fill(dt)
                    Conn.Close()
                End Using
            End Using
            Return getLista(Of Classes.CartaPorteLog)(dt, "")
        End Using
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row as Object, and returning it from a
    ''' String function relies on Option Strict being off for the implicit conversion. If the
    ''' procedure returns no rows, the result is Nothing.
    ''' </summary>
    Function ProximoNumero() As String
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("getCartaPorteProximoNumero", Conn)
                command.CommandType = CommandType.StoredProcedure
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Sends one volume's operator, barcode, weight and three dimensions as separate parameters in
    ''' a single call.
    ''' </summary>
    Sub AuditarVolume(auditoria As Classes.AuditoriaVolume)
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("registarAuditoriaVolume", Conn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@Operador", auditoria.Operador)
                command.Parameters.AddWithValue("@Barcode", auditoria.Barcode)

                command.Parameters.AddWithValue("@Peso", auditoria.Peso)
                command.Parameters.AddWithValue("@Comprimento", auditoria.Comprimento)
                command.Parameters.AddWithValue("@Largura", auditoria.Largura)
                command.Parameters.AddWithValue("@Altura", auditoria.Altura)

                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Sub AuditarVolumes(auditoria As List(Of Classes.AuditoriaVolume))
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("registarAuditoriaVolumes", Conn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@Volumes", Global.Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(auditoria))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Takes no filter and returns whatever alert rows the procedure yields, mapped to
    ''' AlertaFaturacao.
    ''' </summary>
    Function getAlertasFaturacao() As List(Of Classes.AlertaFaturacao)
        Using dt As New DataTable
            Using Conn As New SqlConnection(StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("getAlertasFaturacao", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    Conn.Close()
                End Using
            End Using
            Return getLista(Of Classes.AlertaFaturacao)(dt, "")
        End Using
    End Function

    ''' <summary>
    ''' Properties are bound as they are. A parameter whose value is Nothing is not sent by ADO.NET,
    ''' so the procedure's default applies or the call fails.
    ''' </summary>
    Sub gravarAlerta(umAlerta As Classes.CartaPorteAlertaFaturacao)
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("gravarCartaPorteAlerta", Conn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@CartaPorte", umAlerta.CartaPorte)
                command.Parameters.AddWithValue("@Alerta", umAlerta.Alerta)
                command.Parameters.AddWithValue("@Operador", umAlerta.Operador)
                command.Parameters.AddWithValue("@Observacoes", umAlerta.Observacoes)
                command.ExecuteNonQuery()
                Conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The operator comes from its own argument rather than from umAlerta.Operador.
    ''' </summary>
    Sub EliminarCartaPorteAlerta(umAlerta As Classes.CartaPorteAlertaFaturacao, Operador As String)
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("EliminarCartaPorteAlerta", Conn)
                command.CommandType = CommandType.StoredProcedure
                ' All three values go through NullValueDB before binding, unlike gravarAlerta,
                ' which binds its properties directly.
                command.Parameters.AddWithValue("@CartaPorte", NullValueDB(umAlerta.CartaPorte))
                command.Parameters.AddWithValue("@Alerta", NullValueDB(umAlerta.Alerta))
                command.Parameters.AddWithValue("@Operador", NullValueDB(Operador))
                command.ExecuteNonQuery()
                Conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists the alert requests awaiting administration approval, with no filter.
    ''' </summary>
    Function getAlertaPorAprovarAdministracao() As List(Of Classes.PedidoAprovacaoAlerta)
        Using dt As New DataTable
            Using Conn As New SqlConnection(StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("getCartaPorteAlertaFaturacaoPorAprovarAdministracao", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                    Conn.Close()
                End Using
            End Using
            Return getLista(Of Classes.PedidoAprovacaoAlerta)(dt, "")
        End Using
    End Function

    ''' <summary>
    ''' Alerta is a Byte, so AddWithValue infers a tinyint parameter for the filter.
    ''' </summary>
    Function getAlertaPorTratar(Alerta As Byte) As List(Of Classes.PedidoAprovacaoAlerta)
        Using dt As New DataTable
            Using Conn As New SqlConnection(StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("getCartaPorteAlertaFaturacaoPorTratar", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Alerta", Alerta)
                    da.Fill(dt)
                    Conn.Close()
                End Using
            End Using
            Return getLista(Of Classes.PedidoAprovacaoAlerta)(dt, "")
        End Using
    End Function


    ''' <summary>
    ''' The operator recorded as having handled the alert is taken from OperadorAprovacao.
    ''' </summary>
    Sub RegistarAlertaTratado(umPedido As Classes.PedidoAprovacaoAlerta)
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("RegistarAlertaTratado", Conn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@CartaPorte", umPedido.CartaPorte)
                command.Parameters.AddWithValue("@Alerta", umPedido.Alerta)
                command.Parameters.AddWithValue("@Operador", umPedido.OperadorAprovacao)
                command.ExecuteNonQuery()
                Conn.Close()
            End Using
        End Using
    End Sub


    Sub RegistarAlertaAprovarAdministracao(umPedido As Classes.PedidoAprovacaoAlerta)
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("RegistarAlertaAprovarAdministracao", Conn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@CartaPorte", umPedido.CartaPorte)
                command.Parameters.AddWithValue("@Alerta", umPedido.Alerta)
                command.Parameters.AddWithValue("@Aprovador", umPedido.Aprovado)
                command.Parameters.AddWithValue("@Operador", umPedido.OperadorAprovacao)
                command.ExecuteNonQuery()
                Conn.Close()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' The procedure must return two result sets: cartas porte first, then their packages. Fewer
    ''' than two tables makes the Tables(1) access throw.
    ''' </summary>
    Function Lista(Barcodes As List(Of String)) As List(Of Classes.clsCartas_Porte)
        Using tableSet As New DataSet
            Using Conn As New SqlConnection(StringCnn)
                Dim listaCartas As List(Of Classes.clsCartas_Porte)
                Conn.Open()
                Using da As New SqlDataAdapter("verCartasPorteBarCode", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@BarCodes", Global.Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Barcodes))
                    da.Fill(tableSet)
                End Using
                ' Unlike the other readers, rows are mapped while the connection is still open,
                ' inside its Using block.
                listaCartas = getLista(Of Classes.clsCartas_Porte)(tableSet.Tables(0), "")
                Dim listaPacotes As List(Of Classes.clsCP_Pacotes) = getLista(Of Classes.clsCP_Pacotes)(tableSet.Tables(1), "")

                ' getLista's result is checked for Nothing before packages are attached. When it
                ' is Nothing, the method returns Nothing.
                If listaCartas IsNot Nothing Then
                    listaCartas.ForEach(Sub(x)
                                            ' Each carta rescans the whole package list and keeps
                                            ' the packages whose ID equals its own, so the cost is
                                            ' cartas times packages. For cartas A and B with
                                            ' package IDs A, A and B, A gets two packages and B
                                            ' gets one. A carta with no match gets an empty list,
                                            ' not Nothing.
                                            x.Pacotes = (From y In listaPacotes Where y.ID = x.ID Select y).ToList
                                        End Sub)
                End If

                Return listaCartas
            End Using
        End Using
    End Function

    Sub RegistarEntregas(Entregas As List(Of RegistoEntrega))
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("RegistarEntregas", Conn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@Entregas", Global.Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Entregas))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Returns every row the procedure yields, with no parameters.
    ''' </summary>
    Function getPODsDigitais() As List(Of Classes.PODDigital)
        Using dt As New DataTable
            Using Conn As New SqlConnection(StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("getPODsDigitais", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
            End Using
            Return getLista(Of Classes.PODDigital)(dt, "")
        End Using
    End Function

    Sub EliminarPODsDigitais(Pods As List(Of Guid))
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("EliminarPODsDigitais", Conn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@PODs", Global.Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Pods))
                command.ExecuteNonQuery()

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Records a client's request to cancel one carta porte, keyed by its Guid and the client code.
    ''' </summary>
    Sub PedidoAnulacaoCartaPorteCliente(CartaPorte As Guid, Cliente As String)
        Using Conn As New SqlConnection(StringCnn)
            Conn.Open()
            Using command As New SqlCommand("PedidoAnulacaoCartaPorteCliente", Conn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                command.Parameters.AddWithValue("@Cliente", Cliente)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the tracking numbers the procedure reports back for the list it is given, one string
    ''' per result row.
    ''' </summary>
    Function ExistTrackingNumbers(TrackingNumbers As List(Of String)) As List(Of String)
        Using dt As New DataTable
            Using Conn As New SqlConnection(StringCnn)
                Conn.Open()
                Using da As New SqlDataAdapter("ExistTrackingNumbers", Conn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@TrackingNumbers", Global.Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(TrackingNumbers))
                    da.Fill(dt)
                End Using
            End Using
            ' Each row's Carta_Porte_Ext value is converted to a character array and rebuilt as a
            ' String. The list keeps the procedure's row order.
            Return (From x In dt Select New String(CType(x("Carta_Porte_Ext"), Char()))).ToList
        End Using
    End Function

    Sub InserirCartasPorteUPS(CartasPorte As List(Of clsCartas_Porte))
        Using dt As New DataTable
            Using Conn As New SqlConnection(StringCnn)
                Conn.Open()
                Using com As New SqlCommand("InserirCartasPorteUPS", Conn)
                    com.CommandType = CommandType.StoredProcedure
                    com.Parameters.AddWithValue("@CartasPorte", Global.Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(CartasPorte))
                    com.ExecuteNonQuery()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Changes the client of the carta porte with this ID and passes the operator along with the
    ''' change.
    ''' </summary>
    Sub AlterarCartaPorteCliente(ID As Guid, Cliente As String, Operador As String)
        Using dt As New DataTable
            Using Conn As New SqlConnection(StringCnn)
                Conn.Open()
                Using com As New SqlCommand("AlterarCartaPorteCliente", Conn)
                    com.CommandType = CommandType.StoredProcedure
                    com.Parameters.AddWithValue("@ID", ID)
                    com.Parameters.AddWithValue("@Cliente", Cliente)
                    com.Parameters.AddWithValue("@Operador", Operador)
                    com.ExecuteNonQuery()
                End Using
            End Using
        End Using
    End Sub


End Class
