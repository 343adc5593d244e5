' Each public method opens its own SqlConnection from StringCnn and runs exactly one stored
' procedure, named in the code, so the class carries no state between calls and needs no call
' order. Write methods run ExecuteNonQuery for side effects only. Read methods fill a DataTable or
' DataSet, close the connection, then map rows to typed objects through getLista (lists) or
' getFicha (one record). Where a procedure takes a set of identifiers, the list is packed into one
' XML string parameter built by string concatenation. Several writes first check their key
' arguments and silently do nothing when the check fails.
Imports Classes
Imports System.Data.SqlClient

Partial Public Class dalCartas_Porte
    Inherits dalBase
    ''' <summary>
    ''' IDs must not be Nothing, because IDs.ToArray is called unconditionally. An empty list still
    ''' reaches the procedure, as "&lt;IDS&gt;&lt;ID&gt;&lt;/ID&gt;&lt;/IDS&gt;", with one empty
    ''' element.
    ''' </summary>
    Public Sub RegistarRecolhaExportacao(IDs As List(Of String))
        Using ta As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using cmd As SqlCommand = New SqlCommand("RegistarCartaPorteRecolhaExportacao", cnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' For IDs {"7", "9"}, Join produces "7</ID><ID>9", and the wrapping gives
                    ' "<IDS><ID>7</ID><ID>9</ID></IDS>". Values are inserted as they are, without
                    ' any conversion.
                    cmd.Parameters.AddWithValue("@IDs", "<IDS><ID>" & Join(IDs.ToArray, "</ID><ID>") & "</ID></IDS>")
                    cmd.ExecuteNonQuery()
                End Using
                cnn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' A Nothing or empty BarCode skips the database call entirely, so the scan is dropped without
    ''' an error. Operador is passed through unchecked.
    ''' </summary>
    Public Sub RegistarPicagem(BarCode As String, Operador As String)
        If Not String.IsNullOrEmpty(BarCode) Then
            Using ta As New DataTable
                Using cnn As New SqlConnection(StringCnn)
                    cnn.Open()
                    Using cmd As SqlCommand = New SqlCommand("RegistarPicagem", cnn)
                        cmd.CommandType = CommandType.StoredProcedure
                        ' Strings.Left keeps at most the first 70 characters, so an 85-character
                        ' scan is sent as its first 70. Shorter codes pass unchanged.
                        cmd.Parameters.AddWithValue("@Barcode", Strings.Left(BarCode, 70))
                        cmd.Parameters.AddWithValue("@Operador", Operador)
                        cmd.ExecuteNonQuery()
                    End Using
                    cnn.Close()
                End Using
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Runs the procedure only when Serie is non-empty and Carta_Porte is at least 1. A zero or
    ''' negative number, or a blank series, returns without touching the database and without
    ''' signalling the caller.
    ''' </summary>
    Public Sub AnularExportacao(Serie As String, Carta_Porte As Integer, Operador As String)
        If Not String.IsNullOrEmpty(Serie) AndAlso Carta_Porte > 0 Then
            Using ta As New DataTable
                Using cnn As New SqlConnection(StringCnn)
                    cnn.Open()
                    Using cmd As SqlCommand = New SqlCommand("Anular_Exportacao", cnn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Serie", Serie)
                        cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                        cmd.Parameters.AddWithValue("@Operador", Operador)
                        cmd.ExecuteNonQuery()
                    End Using
                    cnn.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Same guard as AnularExportacao: a blank Serie or a Carta_Porte of 0 or less makes the call a
    ''' no-op. Otherwise the pair identifies the record passed to AnularCartaPorteCOD.
    ''' </summary>
    Public Sub AnularCartaPorteCOD(Serie As String, Carta_Porte As Integer, Operador As String)
        If Not String.IsNullOrEmpty(Serie) AndAlso Carta_Porte > 0 Then
            Using ta As New DataTable
                Using cnn As New SqlConnection(StringCnn)
                    cnn.Open()
                    Using cmd As SqlCommand = New SqlCommand("AnularCartaPorteCOD", cnn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Serie", Serie)
                        cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                        cmd.Parameters.AddWithValue("@Operador", Operador)
                        cmd.ExecuteNonQuery()
                    End Using
                    cnn.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Uses the same Serie/Carta_Porte guard as the cancel methods. Valor itself is not checked, so
    ''' zero or negative amounts are sent to the procedure as given.
    ''' </summary>
    Public Sub AdicionarCartaPorteCOD(Serie As String, Carta_Porte As Integer, Valor As Decimal, Operador As String)
        If Not String.IsNullOrEmpty(Serie) AndAlso Carta_Porte > 0 Then
            Using ta As New DataTable
                Using cnn As New SqlConnection(StringCnn)
                    cnn.Open()
                    Using cmd As SqlCommand = New SqlCommand("AdicionarCartaPorteCOD", cnn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Serie", Serie)
                        cmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)

                        cmd.Parameters.AddWithValue("@Valor", Valor)
                        cmd.Parameters.AddWithValue("@Operador", Operador)
                        cmd.ExecuteNonQuery()
                    End Using
                    cnn.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The table is filled while the connection is open, and mapping happens after the connection
    ''' block ends. getLista therefore works on disconnected rows, and the DataTable is disposed
    ''' only after the mapped list has been built.
    ''' </summary>
    Public Function TrackingClienteReferencia(Cliente As String, Referencia As String) As List(Of clsCP_Estados)
        Using ta As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("TrackingClienteReferencia", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Referencia", Referencia)
                    da.Fill(ta)
                End Using
                cnn.Close()
            End Using
            ' Because the Return sits inside the DataTable's Using, the table is disposed after
            ' getLista returns. The returned list must not depend on the table staying alive.
            Return getLista(Of clsCP_Estados)(ta)
        End Using
    End Function

    ''' <summary>
    ''' Same shape as TrackingClienteReferencia: one result set of states mapped to clsCP_Estados,
    ''' with the search keyed by client and AWB.
    ''' </summary>
    Public Function TrackingClienteAWB(Cliente As String, AWB As String) As List(Of clsCP_Estados)
        Using ta As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("TrackingClienteAWB", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@AWB", AWB)
                    da.Fill(ta)
                End Using
                cnn.Close()
            End Using
            Return getLista(Of clsCP_Estados)(ta)
        End Using
    End Function

    ''' <summary>
    ''' Lookup by AWB together with postal code. Both strings are passed as given, including
    ''' Nothing, with no NullValueDB conversion, unlike the four-argument TrackingAWB.
    ''' </summary>
    Public Function TrackingAWBCodigoPostal(AWB As String, CodigoPostal As String) As List(Of clsCP_Estados)
        Using ta As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("TrackingAWBCodigoPostal", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@AWB", AWB)
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostal", CodigoPostal)
                    da.Fill(ta)
                End Using
                cnn.Close()
            End Using
            Return getLista(Of clsCP_Estados)(ta)
        End Using
    End Function

    ''' <summary>
    ''' Each of the four criteria goes through NullValueDB before binding, so callers can leave any
    ''' of them unset. The procedure TrackingAWB2 must return two result sets: a header row first
    ''' and the list of states second.
    ''' </summary>
    Public Function TrackingAWB(CP As String, CodigoPostal As String, Referencia As String, Cliente As String) As TrackingCartaPorte
        Using ta As New DataSet()
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("TrackingAWB2", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@CP", NullValueDB(CP))
                    da.SelectCommand.Parameters.AddWithValue("@CodigoPostal", NullValueDB(CodigoPostal))
                    da.SelectCommand.Parameters.AddWithValue("@Referencia", NullValueDB(Referencia))
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", NullValueDB(Cliente))
                    ' Fill into a DataSet creates one DataTable per result set, in order. If
                    ' TrackingAWB2 returns fewer than two, the Tables(1) access below throws.
                    da.Fill(ta)
                End Using
                cnn.Close()
            End Using
            Dim tracking As TrackingCartaPorte = Nothing
            ' getFicha turns the first table into a single TrackingCartaPorte. When it yields
            ' Nothing, the states table is ignored and the method returns Nothing.
            tracking = getFicha(Of TrackingCartaPorte)(ta.Tables(0))
            If Not tracking Is Nothing Then
                tracking.Estados = getLista(Of clsCP_Estados)(ta.Tables(1))
            End If
            Return tracking
        End Using
    End Function

    ''' <summary>
    ''' This overload takes only the AWB and calls the separate procedure TrackingAWB. It returns
    ''' just the state list, with no header object.
    ''' </summary>
    Public Function TrackingAWB(AWB As String) As List(Of clsCP_Estados)
        Using ta As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("TrackingAWB", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@AWB", AWB)
                    da.Fill(ta)
                End Using
                cnn.Close()
            End Using
            Return getLista(Of clsCP_Estados)(ta)
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as TrackingAWB(AWB), narrowed by a reference as well.
    ''' </summary>
    Public Function TrackingAWBReferencia(AWB As String, Referencia As String) As List(Of clsCP_Estados)
        Using ta As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("TrackingAWBReferencia", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@AWB", AWB)
                    da.SelectCommand.Parameters.AddWithValue("@Referencia", Referencia)
                    da.Fill(ta)
                End Using
                cnn.Close()
            End Using
            Return getLista(Of clsCP_Estados)(ta)
        End Using
    End Function

    ''' <summary>
    ''' ta is created with New, so the Nothing check always passes. The result is whatever getLista
    ''' makes of the rows from getCartasPortePorNotificarCliente.
    ''' </summary>
    Public Function ListaPorNotificar(cliente As String) As List(Of NotificacaoTracking)
        Dim response As List(Of NotificacaoTracking) = Nothing

        Using ta As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getCartasPortePorNotificarCliente", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    da.Fill(ta)
                    cnn.Close()
                End Using
            End Using
            If Not ta Is Nothing Then
                response = getLista(Of NotificacaoTracking)(ta)
            End If
            Return response
        End Using
    End Function

    ''' <summary>
    ''' A Nothing or empty list returns before any connection is opened, so no empty XML document is
    ''' ever sent here.
    ''' </summary>
    Public Sub RegistarNotificacao(AWBs As List(Of Guid))
        If Not AWBs Is Nothing AndAlso AWBs.Count > 0 Then
            Using ta As New DataTable

                Using cnn As New SqlConnection(StringCnn)
                    cnn.Open()
                    Using cmd As SqlCommand = New SqlCommand("RegistarNotificacaoCartasPorte", cnn)
                        cmd.CommandType = CommandType.StoredProcedure
                        ' String.Join over Guid values calls Guid.ToString, giving the hyphenated
                        ' 36-character form. Two ids g1 and g2 become
                        ' "<Cartas_Porte><Carta_Porte>g1</Carta_Porte><Carta_Porte>g2</Carta_Porte></Cartas_Porte>".
                        cmd.Parameters.AddWithValue("@Cartas_Porte",
                                                    "<Cartas_Porte><Carta_Porte>" & String.Join("</Carta_Porte><Carta_Porte>", AWBs.ToArray) & "</Carta_Porte></Cartas_Porte>")
                        cmd.ExecuteNonQuery()
                        cnn.Close()
                    End Using
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty table, for an empty list. IDs must not be Nothing, since Count
    ''' is read first. The DataTable is not wrapped in Using, so the caller receives it undisposed
    ''' and owns it.
    ''' </summary>
    Public Function Ver_Cartas_Porte_Guia(IDs As List(Of String)) As DataTable
        If IDs.Count > 0 Then
            ' Tags here are CartasPorte/CartaPorte. For {"A1", "B2"} the string is
            ' "<CartasPorte><CartaPorte>A1</CartaPorte><CartaPorte>B2</CartaPorte></CartasPorte>".
            Dim cartas_porte As String = "<CartasPorte><CartaPorte>" & Join(IDs.ToArray, "</CartaPorte><CartaPorte>") & "</CartaPorte></CartasPorte>"
            Dim ta As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("Ver_Cartas_Porte_Guia", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@CartasPorte", cartas_porte)
                    da.Fill(ta)
                    cnn.Close()
                End Using
            End Using
            Return ta
        End If
        Return Nothing
    End Function

    Public Function getEstafetaEntregas(Estafeta As String) As DataTable
        Dim ta As New DataTable

        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("getEstafetaEntregasTodasDia", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                da.Fill(ta)
                cnn.Close()
            End Using
        End Using
        Return ta
    End Function

    Public Function getEstafetaEntregasTodasDia(Estafeta As String, Data As Date) As DataTable
        Dim ta As New DataTable

        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using da As New SqlDataAdapter("getEstafetaEntregasTodasDia", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                da.Fill(ta)
                cnn.Close()
            End Using
        End Using
        Return ta
    End Function

    ''' <summary>
    ''' A Nothing or empty list returns Nothing without a database call. Otherwise the waybill
    ''' numbers are sent as an XML list with upper-case tags, for example
    ''' "&lt;CARTAS_PORTE&gt;&lt;CARTA_PORTE&gt;X&lt;/CARTA_PORTE&gt;&lt;/CARTAS_PORTE&gt;" for one
    ''' item.
    ''' </summary>
    Public Function verificaCartasPorteEstado(CartasPorte As List(Of String)) As List(Of CartaPorteEstado)
        Dim response As List(Of CartaPorteEstado)
        If Not CartasPorte Is Nothing AndAlso CartasPorte.Count > 0 Then
            Dim ta As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As New SqlDataAdapter("verificaCartasPorteEstado", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cartas_Porte",
                                                "<CARTAS_PORTE><CARTA_PORTE>" & Join(CartasPorte.ToArray, "</CARTA_PORTE><CARTA_PORTE>") & "</CARTA_PORTE></CARTAS_PORTE>")
                    da.Fill(ta)
                    cnn.Close()
                End Using
            End Using
            response = getLista(Of CartaPorteEstado)(ta)
        Else
            response = Nothing
        End If
        Return response
    End Function

    ''' <summary>
    ''' getCartasPorteRecolhidas must return four result sets in this order: collected waybills,
    ''' their packages, invalid scans, and errors. Indexing Tables(0) to Tables(3) throws if any is
    ''' missing. Packages and errors are then attached to each waybill in memory.
    ''' </summary>
    Public Function getCartasPorteRecolhidas(Dia As Date) As RegistoPicagens

        Using ta As New DataSet()

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getCartasPorteRecolhidas", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Dia)
                    da.Fill(ta)
                End Using
                cnn.Close()
            End Using

            Dim response As New RegistoPicagens
            If Not ta Is Nothing Then
                ' response is always a new RegistoPicagens here. Its CartasPorte list is the base
                ' that the package and error lists are matched against.
                response.CartasPorte = getLista(Of CartaPorteRecolhida)(ta.Tables(0))

                If Not response Is Nothing Then
                    Dim pacotes As List(Of CartaPorteRecolhidaPacote)
                    pacotes = getLista(Of CartaPorteRecolhidaPacote)(ta.Tables(1))

                    If Not pacotes Is Nothing Then
                        ' Each waybill gets its own filtered list, matched on p.Carta_Porte =
                        ' cp.ID. With packages for A, A and B, waybill A gets two, B gets one, and
                        ' a waybill C gets an empty list, not Nothing. The scan is waybills times
                        ' packages.
                        response.CartasPorte.ForEach(Sub(cp) cp.Pacotes = pacotes.Where(Function(p) p.Carta_Porte = cp.ID).ToList)
                    End If

                    ' Invalid scans are kept only as a flat list on the response, because nothing
                    ' links them to a waybill in this code.
                    response.Invalidas = getLista(Of PicagemInvalida)(ta.Tables(2))

                    response.Erros = getLista(Of CartaPorteRecolhidaErros)(ta.Tables(3))
                    If Not response.Erros Is Nothing Then
                        ' Errors are stored twice: the full list on response.Erros, and a
                        ' per-waybill subset matched the same way as packages. A waybill with no
                        ' errors gets an empty list.
                        response.CartasPorte.ForEach(Sub(cp) cp.Erros = response.Erros.Where(Function(p) p.Carta_Porte = cp.ID).ToList)
                    End If
                End If
            End If
            Return response
        End Using
    End Function

    ''' <summary>
    ''' getContasUPS takes no parameters. The connection is closed by disposal when its Using block
    ''' ends, not by an explicit Close call.
    ''' </summary>
    Public Function getContasUPS() As List(Of clsContaTerceiros)
        Using ta As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getContasUPS", cnn)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(ta)
                End Using
            End Using
            If Not ta Is Nothing Then
                Return getLista(Of clsContaTerceiros)(ta)
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' By client and date, returning state rows mapped to clsCP_Estados. The Nothing check on ta
    ''' always passes, since the table is created with New.
    ''' </summary>
    Public Function ListaAtualizacaoEstados(cliente As String, Data As Date) As List(Of clsCP_Estados)
        Dim response As List(Of clsCP_Estados) = Nothing

        Using ta As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getListaAtualizacaoEstados", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(ta)
                    cnn.Close()
                End Using
            End Using
            If Not ta Is Nothing Then
                response = getLista(Of clsCP_Estados)(ta)
            End If
            Return response
        End Using
    End Function


    ''' <summary>
    ''' Same pattern as ListaAtualizacaoEstados, with rows from getListaAtualizacaoDACs mapped to
    ''' ItemURL.
    ''' </summary>
    Public Function ListaAtualizacaoDACs(cliente As String, Data As Date) As List(Of ItemURL)
        Dim response As List(Of ItemURL) = Nothing

        Using ta As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getListaAtualizacaoDACs", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(ta)
                    cnn.Close()
                End Using
            End Using
            If Not ta Is Nothing Then
                response = getLista(Of ItemURL)(ta)
            End If
            Return response
        End Using
    End Function


    ''' <summary>
    ''' Same pattern again, with rows from getListaAtualizacaoPODs mapped to ItemURL.
    ''' </summary>
    Public Function ListaAtualizacaoPODs(cliente As String, Data As Date) As List(Of ItemURL)
        Dim response As List(Of ItemURL) = Nothing

        Using ta As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getListaAtualizacaoPODs", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    da.Fill(ta)
                    cnn.Close()
                End Using
            End Using
            If Not ta Is Nothing Then
                response = getLista(Of ItemURL)(ta)
            End If
            Return response
        End Using
    End Function


    ''' <summary>
    ''' ExecuteScalar reads the first column of the first row. It gives Nothing when there are no
    ''' rows and DBNull.Value when that cell is NULL; both cases return Nothing.
    ''' </summary>
    Public Function getCartaPorteID(cliente As String, CartaPorte As String) As String
        Dim response As String = Nothing
        Using ta As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using cmd As SqlCommand = New SqlCommand("getCartaPorteID", cnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@Cliente", cliente)
                    cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                    ' The scalar is read before Close, and the connection is closed before the
                    ' value is inspected. The check below only touches the already-materialised
                    ' object.
                    Dim result = cmd.ExecuteScalar
                    cnn.Close()
                    If result IsNot DBNull.Value AndAlso Not result Is Nothing Then
                        ' Any non-null value is returned as text, so a uniqueidentifier or number
                        ' comes back as its ToString form.
                        response = result.ToString
                    End If
                End Using
            End Using

        End Using
        Return response
    End Function

    ''' <summary>
    ''' Although the return type is Object, only two values can come out: Nothing for no row or
    ''' NULL, and otherwise the scalar converted to String.
    ''' </summary>
    Public Function Ver_Filial_AWB(CartaPorte As String) As Object
        Dim response As Object = Nothing

        Using ta As New DataTable

            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using cmd As SqlCommand = New SqlCommand("getCartaPorteFilialBrarotra", cnn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                    Dim result = cmd.ExecuteScalar
                    cnn.Close()
                    If result IsNot DBNull.Value AndAlso Not result Is Nothing Then
                        response = result.ToString
                    End If
                End Using
            End Using
        End Using
        Return response
    End Function

    ''' <summary>
    ''' umExtra must not be Nothing, because its properties are read straight away. Every field, and
    ''' Operador, passes through NullValueDB before binding to InserirCartaPorteCustoExtra.
    ''' </summary>
    Public Sub InserirCartaorteCustoExtra(umExtra As CartaPorteExtra, Operador As String)
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("InserirCartaPorteCustoExtra", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CartaPorte", NullValueDB(umExtra.CartaPorte))
                cmd.Parameters.AddWithValue("@Extra", NullValueDB(umExtra.Extra))
                cmd.Parameters.AddWithValue("@Descricao", NullValueDB(umExtra.Descricao))
                cmd.Parameters.AddWithValue("@Valor", NullValueDB(umExtra.Valor))
                cmd.Parameters.AddWithValue("@ValorFornecedor", NullValueDB(umExtra.ValorFornecedor))
                cmd.Parameters.AddWithValue("@TaxaCombustivel", NullValueDB(umExtra.TaxaCombustivel))
                cmd.Parameters.AddWithValue("@Operador", NullValueDB(Operador))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Sends only CartaPorte, Extra and Descricao (plus Operador), not the amounts. Whatever row
    ''' the procedure removes is chosen from those fields alone.
    ''' </summary>
    Public Sub EliminarCartaPorteCustoExtra(umExtra As CartaPorteExtra, Operador As String)
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("EliminarCartaPorteCustoExtra", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CartaPorte", NullValueDB(umExtra.CartaPorte))
                cmd.Parameters.AddWithValue("@Extra", NullValueDB(umExtra.Extra))
                cmd.Parameters.AddWithValue("@Descricao", NullValueDB(umExtra.Descricao))
                cmd.Parameters.AddWithValue("@Operador", NullValueDB(Operador))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Loads the Extras list with no filter. Mapping happens after the connection is closed and
    ''' before the table is disposed.
    ''' </summary>
    Public Function getExtras() As List(Of Extras)
        Using ta As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getExtras", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(ta)
                    cnn.Close()
                End Using
            End Using
            Return getLista(Of Extras)(ta)
        End Using
    End Function

    ''' <summary>
    ''' CartaPorte and the three amounts are non-nullable Guid and Decimal values, still passed
    ''' through NullValueDB. What a zero amount or an empty Guid becomes is therefore decided by
    ''' NullValueDB.
    ''' </summary>
    Public Sub RegistarPrecoManual(CartaPorte As Guid, Valor As Decimal, ValorFornecedor As Decimal, ValorTaxaCombustivel As Decimal, Operador As String)
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using cmd As SqlCommand = New SqlCommand("RegistarPrecoManual", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CartaPorte", NullValueDB(CartaPorte))
                cmd.Parameters.AddWithValue("@Valor", NullValueDB(Valor))
                cmd.Parameters.AddWithValue("@ValorFornecedor", NullValueDB(ValorFornecedor))
                cmd.Parameters.AddWithValue("@ValorTaxaCombustivel", NullValueDB(ValorTaxaCombustivel))
                cmd.Parameters.AddWithValue("@Operador", NullValueDB(Operador))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

End Class
