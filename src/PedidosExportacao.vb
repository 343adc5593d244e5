' Reads and writes export request records in SQL Server, with each public method opening its own
' connection from stringCnn and running one stored procedure. The write methods pass the procedure
' a request id, a few scalar fields, a hand-built XML list of series/number pairs, a company
' string, or the whole request serialized as text, and leave all logic to the procedure. The two
' read methods fill a DataSet and require exactly three result sets: requests first, then carriage
' notes linked to a request by their PedidoExportacao column, then packages linked to a note by
' Carta_Porte and Serie. From those rows they build a request, note and package object tree.
' Callers reach the class through GetInstance; the methods share no state of their own and need no
' particular call order.
Imports Classes
Imports System.Data.SqlClient
Imports Transportes.Global.Common.TextFormat

Public Class PedidosExportacao
    Inherits dalBase
    ''' <summary>
    ''' Filled on the first GetInstance call and then reused; the class declares no instance fields,
    ''' so the shared object carries only what it inherits.
    ''' </summary>
    Private Shared MinhaInstancia As PedidosExportacao

    ''' <summary>
    ''' Creates the instance on the first call only; every later call returns that same object.
    ''' </summary>
    Public Shared Function GetInstance() As PedidosExportacao
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New PedidosExportacao
        End If

        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Runs RegistarPedidoExportacaoEnvio with the request id and discards any result. Exceptions
    ''' from Open or ExecuteNonQuery reach the caller, and the Using blocks still dispose the
    ''' command and the connection on that path.
    ''' </summary>
    Public Sub RegistarEnvio(ByVal Pedido As Long)
        Using con As New SqlConnection(stringCnn)
            con.Open()
            Using da As New SqlClient.SqlCommand("RegistarPedidoExportacaoEnvio", con)
                da.CommandType = CommandType.StoredProcedure
                ' AddWithValue infers the SQL type from the Long argument, so the id is sent as a
                ' 64-bit integer.
                da.Parameters.AddWithValue("@PedidoExportacao", Pedido)
                da.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Sends three scalar fields and the list of carriage notes in one call. Unlike InserirPedidos,
    ''' only the series and number of each note reach the database, so every other field on the
    ''' notes is ignored here.
    ''' </summary>
    Public Sub Inserir(ByVal umPedido As Classes.PedidoExportacao)
        Using con As New SqlConnection(stringCnn)
            con.Open()

            Using da As New SqlClient.SqlCommand("InserirPedidoExportacao", con)

                da.CommandType = CommandType.StoredProcedure
                ' Modelo, Nome and Operador go through NullValueDB before binding, while the XML
                ' argument below is always built as a non-empty string.
                da.Parameters.AddWithValue("@Modelo", NullValueDB(umPedido.Modelo))
                da.Parameters.AddWithValue("@Nome", NullValueDB(umPedido.Nome))
                da.Parameters.AddWithValue("@Operador", NullValueDB(umPedido.Operador))
                ' Builds the XML by joining per-note fragments with a closing-then-opening
                ' CARTAPORTE tag and wrapping the result. For notes (A,1) and (B,2) it yields
                ' <CARTASPORTE><CARTAPORTE><SERIE>A</SERIE><NUMERO>1</NUMERO></CARTAPORTE><CARTAPORTE><SERIE>B</SERIE><NUMERO>2</NUMERO></CARTAPORTE></CARTASPORTE>.
                ' An empty list joins to an empty string, which gives one empty CARTAPORTE
                ' element. CartasPorte must not be Nothing, or Select throws.
                da.Parameters.AddWithValue("@CartasPorte", "<CARTASPORTE><CARTAPORTE>" & String.Join("</CARTAPORTE><CARTAPORTE>", umPedido.CartasPorte.Select(Function(x) $"<SERIE>{x.Serie}</SERIE><NUMERO>{x.Carta_Porte}</NUMERO>").ToArray) & "</CARTAPORTE></CARTASPORTE>")

                da.ExecuteNonQuery()
            End Using

        End Using
    End Sub
    ''' <summary>
    ''' Passes the whole request as one text parameter produced by TextFormatHelper.SerializeObject,
    ''' so the procedure receives every property that serializer writes and must parse that format
    ''' itself. Changing the shape of PedidoExportacao changes what the procedure receives.
    ''' </summary>
    Public Sub InserirPedidos(ByVal umPedido As Classes.PedidoExportacao)
        Using con As New SqlConnection(stringCnn)
            con.Open()

            Using da As New SqlClient.SqlCommand("InserirPedidosExportacao", con)

                da.CommandType = CommandType.StoredProcedure
                da.Parameters.AddWithValue("@Pedido", TextFormatHelper.SerializeObject(Of Classes.PedidoExportacao)(umPedido))

                da.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    Public Function getPedidosExportacaoPorExportar(Optional emErro As Boolean = False) As List(Of Classes.PedidoExportacao)
        ' Starts as an empty list, so a result with any table count other than three returns an
        ' empty list rather than Nothing.
        Dim list As New List(Of Classes.PedidoExportacao)

        Using Ds As New DataSet
            Using con As New SqlConnection(stringCnn)
                con.Open()
                ' The adapter takes the procedure name as its select text, and the CommandType set
                ' next makes it run as a stored procedure call.
                Using da As New SqlDataAdapter("getPedidosExportacaoPorExportar", con)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@emErro", emErro)
                    ' Fill adds one DataTable per result set, in order, so positions 0, 1 and 2
                    ' depend on the order in which the procedure returns its result sets.
                    da.Fill(Ds)
                    con.Close()
                End Using
            End Using
            ' Any other table count, for example two, skips the whole assembly and returns the
            ' empty list.
            If Ds IsNot Nothing AndAlso Ds.Tables.Count = 3 Then

                ' getLista turns the rows of the first table into requests; the notes are attached
                ' to those objects afterwards.
                list = getLista(Of Classes.PedidoExportacao)(Ds.Tables(0), "")

                For Each pedido In list
                    ' Scans the whole second table for every request, so the work grows with
                    ' requests times notes. The row's PedidoExportacao is turned into text and
                    ' then into a Double with CDbl before the comparison, so a stored 12 matches a
                    ' request whose PedidoExportacao is 12. A null or non-numeric value makes CDbl
                    ' throw, which aborts the whole load.
                    For Each rowCartaPorte As DataRow In Ds.Tables(1).Rows.Cast(Of Object).Where(Function(x) CDbl(x("PedidoExportacao").ToString.ToLower) = pedido.PedidoExportacao).ToList
                        Dim aCarta_Porte As New Classes.clsCartas_Porte
                        With aCarta_Porte
                            ' ID keeps the column's text form. Each IIf here evaluates both
                            ' branches before choosing, unlike the If operator used on some lines,
                            ' and its Object result is converted to the property's type. Reading a
                            ' column that the result set lacks throws, so the procedure must
                            ' return every column named in this block.
                            .ID = IIf(rowCartaPorte("ID") Is DBNull.Value, Nothing, rowCartaPorte("ID").ToString)
                            .CartaPorte = If(rowCartaPorte("CartaPorte") Is DBNull.Value, Nothing, rowCartaPorte("CartaPorte"))
                            .Carta_Porte = IIf(rowCartaPorte("Carta_Porte") Is DBNull.Value, Nothing, rowCartaPorte("Carta_Porte"))
                            .Serie = IIf(rowCartaPorte("Serie") Is DBNull.Value, Nothing, rowCartaPorte("Serie"))
                            .Utilizador = IIf(rowCartaPorte("Utilizador") Is DBNull.Value, Nothing, rowCartaPorte("Utilizador"))
                            .Cliente = IIf(rowCartaPorte("Cliente") Is DBNull.Value, Nothing, rowCartaPorte("Cliente"))
                            .Servico = IIf(rowCartaPorte("Servico") Is DBNull.Value, Nothing, rowCartaPorte("Servico"))
                            .De = IIf(rowCartaPorte("De") Is DBNull.Value, Nothing, rowCartaPorte("De"))
                            .NomeRemetente = IIf(rowCartaPorte("NomeRemetente") Is DBNull.Value, Nothing, rowCartaPorte("NomeRemetente"))
                            .TelefoneRemetente = IIf(rowCartaPorte("TelefoneRemetente") Is DBNull.Value, Nothing, rowCartaPorte("TelefoneRemetente"))
                            .Morada1Remetente = IIf(rowCartaPorte("Morada1Remetente") Is DBNull.Value, Nothing, rowCartaPorte("Morada1Remetente"))
                            .Morada2Remetente = IIf(rowCartaPorte("Morada2Remetente") Is DBNull.Value, Nothing, rowCartaPorte("Morada2Remetente"))
                            .CodigoPostalRemetente = IIf(rowCartaPorte("CodigoPostalRemetente") Is DBNull.Value, Nothing, rowCartaPorte("CodigoPostalRemetente"))
                            .CidadeRemetente = IIf(rowCartaPorte("CidadeRemetente") Is DBNull.Value, Nothing, rowCartaPorte("CidadeRemetente"))
                            .PaisRemetente = IIf(rowCartaPorte("PaisRemetente") Is DBNull.Value, Nothing, rowCartaPorte("PaisRemetente"))
                            .Para = IIf(rowCartaPorte("Para") Is DBNull.Value, Nothing, rowCartaPorte("Para"))
                            .NomeDestinatario = IIf(rowCartaPorte("NomeDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("NomeDestinatario"))
                            .TelefoneDestinatario = IIf(rowCartaPorte("TelefoneDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("TelefoneDestinatario"))
                            .Morada1Destinatario = IIf(rowCartaPorte("Morada1Destinatario") Is DBNull.Value, Nothing, rowCartaPorte("Morada1Destinatario"))
                            .Morada2Destinatario = IIf(rowCartaPorte("Morada2Destinatario") Is DBNull.Value, Nothing, rowCartaPorte("Morada2Destinatario"))
                            .CodigoPostalDestinatario = IIf(rowCartaPorte("CodigoPostalDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("CodigoPostalDestinatario"))
                            .CidadeDestinatario = IIf(rowCartaPorte("CidadeDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("CidadeDestinatario"))
                            .PaisDestinatario = IIf(rowCartaPorte("PaisDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("PaisDestinatario"))
                            .Tipo_Destinatario = IIf(rowCartaPorte("Tipo_Destinatario") Is DBNull.Value, Nothing, rowCartaPorte("Tipo_Destinatario"))
                            .Contra_Reembolso = IIf(rowCartaPorte("Contra_Reembolso") Is DBNull.Value, Nothing, rowCartaPorte("Contra_Reembolso"))
                            .Valor = IIf(rowCartaPorte("Valor") Is DBNull.Value, Nothing, rowCartaPorte("Valor"))
                            ' A null percentage falls back to 0 instead of Nothing. The same
                            ' applies to the fuel discount, the irregular-shape and insurance
                            ' values, Recolha_Pacotes and EntregaRecolhaMorada. The flag columns
                            ' default to False.
                            .Contra_Reembolso_Percentagem = IIf(rowCartaPorte("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, rowCartaPorte("Contra_Reembolso_Percentagem"))
                            .paga_observacoes = IIf(rowCartaPorte("paga_observacoes") Is DBNull.Value, Nothing, rowCartaPorte("paga_observacoes"))
                            .Empresa_Externa = IIf(rowCartaPorte("Empresa_Externa") Is DBNull.Value, Nothing, rowCartaPorte("Empresa_Externa"))
                            .Num_Carta_Porte_Ext = IIf(rowCartaPorte("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, rowCartaPorte("Num_Carta_Porte_Ext"))
                            .Servico_Ext = IIf(rowCartaPorte("Servico_Ext") Is DBNull.Value, Nothing, rowCartaPorte("Servico_Ext"))
                            .Total_Pacotes = IIf(rowCartaPorte("Total_Pacotes") Is DBNull.Value, Nothing, rowCartaPorte("Total_Pacotes"))
                            .Total_Kgs = IIf(rowCartaPorte("Total_Kgs") Is DBNull.Value, Nothing, rowCartaPorte("Total_Kgs"))
                            .Relacao = IIf(rowCartaPorte("Relacao") Is DBNull.Value, Nothing, rowCartaPorte("Relacao"))
                            .Taxa_Combustivel = IIf(rowCartaPorte("Taxa_Combustivel") Is DBNull.Value, Nothing, rowCartaPorte("Taxa_Combustivel"))
                            .Taxa_Combustivel_Desconto = IIf(rowCartaPorte("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, rowCartaPorte("Taxa_Combustivel_Desconto"))
                            .Total = IIf(rowCartaPorte("Total") Is DBNull.Value, Nothing, rowCartaPorte("Total"))
                            .Data = IIf(rowCartaPorte("Data") Is DBNull.Value, Nothing, rowCartaPorte("Data"))
                            .Estado = IIf(rowCartaPorte("Estado") Is DBNull.Value, Nothing, rowCartaPorte("Estado"))
                            .Tipo = IIf(rowCartaPorte("Tipo") Is DBNull.Value, Nothing, rowCartaPorte("Tipo"))
                            .validacao = IIf(rowCartaPorte("Validacao") Is DBNull.Value, Nothing, rowCartaPorte("Validacao"))
                            .Pri_NumDoc = IIf(rowCartaPorte("Pri_NumDoc") Is DBNull.Value, Nothing, rowCartaPorte("Pri_NumDoc"))
                            .Pri_TipoDoc = IIf(rowCartaPorte("Pri_TipoDoc") Is DBNull.Value, Nothing, rowCartaPorte("Pri_TipoDoc"))
                            .Pri_Serie = IIf(rowCartaPorte("Pri_Serie") Is DBNull.Value, Nothing, rowCartaPorte("Pri_Serie"))
                            .Pri_Filial = IIf(rowCartaPorte("Pri_Filial") Is DBNull.Value, Nothing, rowCartaPorte("Pri_Filial"))
                            .Tipo_Pacote = IIf(rowCartaPorte("Tipo_Pacote") Is DBNull.Value, Nothing, rowCartaPorte("Tipo_Pacote"))
                            .Pedido_Documento = IIf(rowCartaPorte("Pedido_Documento") Is DBNull.Value, Nothing, rowCartaPorte("Pedido_Documento"))
                            .Pedido_Documento_Observacoes = IIf(rowCartaPorte("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, rowCartaPorte("Pedido_Documento_Observacoes"))
                            .Forma_Irregular = IIf(rowCartaPorte("Forma_Irregular") Is DBNull.Value, False, rowCartaPorte("Forma_Irregular"))
                            .Valor_Forma_Irregular = IIf(rowCartaPorte("Valor_Forma_Irregular") Is DBNull.Value, 0, rowCartaPorte("Valor_Forma_Irregular"))
                            .Seguro = IIf(rowCartaPorte("Seguro") Is DBNull.Value, False, rowCartaPorte("Seguro"))
                            .Valor_Mercadoria = IIf(rowCartaPorte("Valor_Mercadoria") Is DBNull.Value, 0, rowCartaPorte("Valor_Mercadoria"))
                            .Seguro_Valor = IIf(rowCartaPorte("Seguro_Valor") Is DBNull.Value, 0, rowCartaPorte("Seguro_Valor"))
                            .Seguro_Desconto = IIf(rowCartaPorte("Seguro_Desconto") Is DBNull.Value, 0, rowCartaPorte("Seguro_Desconto"))
                            .USA_EstadoRemetente = IIf(rowCartaPorte("USA_EstadoRemetente") Is DBNull.Value, Nothing, rowCartaPorte("USA_EstadoRemetente"))
                            .USA_EstadoDestinatario = IIf(rowCartaPorte("USA_EstadoDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("USA_EstadoDestinatario"))
                            .Recolha_Entrega = IIf(rowCartaPorte("Recolha_Entrega") Is DBNull.Value, False, rowCartaPorte("Recolha_Entrega"))
                            .Recolha_Pacotes = IIf(rowCartaPorte("Recolha_Pacotes") Is DBNull.Value, 0, rowCartaPorte("Recolha_Pacotes"))
                            ' The delivery dates, EntregaRecolhaMorada, the GoExpress and
                            ' CTTExpresso columns and FilialDestino are read only in this method.
                            ' getPedidosExportacaoHistorico does not read them, so only this
                            ' procedure must return those columns.
                            .DataEntregaInicial = If(rowCartaPorte("DataEntregaInicial") Is DBNull.Value, Nothing, rowCartaPorte("DataEntregaInicial"))
                            .DataEntregaFinal = If(rowCartaPorte("DataEntregaFinal") Is DBNull.Value, Nothing, rowCartaPorte("DataEntregaFinal"))
                            .EntregaRecolhaMorada = IIf(rowCartaPorte("EntregaRecolhaMorada") Is DBNull.Value, 0, rowCartaPorte("EntregaRecolhaMorada"))
                            .GoExpressAccountCode = If(rowCartaPorte("GoExpressAccountCode") Is DBNull.Value, Nothing, rowCartaPorte("GoExpressAccountCode"))
                            .Filial = If(rowCartaPorte("Filial") Is DBNull.Value, Nothing, rowCartaPorte("Filial"))
                            .CTTExpressoAuthenticationID = If(rowCartaPorte("CTTExpressoAuthenticationID") Is DBNull.Value, Nothing, rowCartaPorte("CTTExpressoAuthenticationID"))
                            .CTTExpressoClientId = If(rowCartaPorte("CTTExpressoClientId") Is DBNull.Value, Nothing, rowCartaPorte("CTTExpressoClientId"))
                            .CTTExpressoContractId = If(rowCartaPorte("CTTExpressoContractId") Is DBNull.Value, Nothing, rowCartaPorte("CTTExpressoContractId"))
                            .CTTExpressoUserId = If(rowCartaPorte("CTTExpressoUserId") Is DBNull.Value, Nothing, rowCartaPorte("CTTExpressoUserId"))
                            .FilialDestino = If(rowCartaPorte("FilialDestino") Is DBNull.Value, Nothing, rowCartaPorte("FilialDestino"))
                            ' NomeCliente and NomeServico fall back to 0, not Nothing, when the
                            ' column is null.
                            .NomeCliente = IIf(rowCartaPorte("NomeCliente") Is DBNull.Value, 0, rowCartaPorte("NomeCliente"))
                            .NomeServico = IIf(rowCartaPorte("NomeServico") Is DBNull.Value, 0, rowCartaPorte("NomeServico"))

                            ' Matches packages in the third table to this note by comparing
                            ' Carta_Porte with late-bound equality and Serie without regard to
                            ' case. Because of AndAlso, the Serie test runs only when the numbers
                            ' are equal. The whole package table is scanned once for each note.
                            For Each rowPacote As DataRow In Ds.Tables(2).Rows.Cast(Of Object).Where(Function(x) x("Carta_Porte") = .Carta_Porte AndAlso x("Serie").ToString.ToLower = .Serie.ToLower).ToList
                                Dim aPacote As New clsCP_Pacotes

                                ' Package fields use the short-circuiting If operator, so a null
                                ' column becomes Nothing without evaluating the other branch.
                                aPacote.Id_Pacote = If(rowPacote("Id_Pacote") Is DBNull.Value, Nothing, rowPacote("Id_Pacote"))
                                aPacote.Tipo_Pacote = If(rowPacote("Tipo_Pacote") Is DBNull.Value, Nothing, rowPacote("Tipo_Pacote"))
                                aPacote.Descricao = If(rowPacote("Descricao") Is DBNull.Value, Nothing, rowPacote("Descricao"))
                                aPacote.Peso = If(rowPacote("Peso") Is DBNull.Value, Nothing, rowPacote("Peso"))
                                aPacote.Comprimento = If(rowPacote("Comprimento") Is DBNull.Value, Nothing, rowPacote("Comprimento"))
                                aPacote.Largura = If(rowPacote("Largura") Is DBNull.Value, Nothing, rowPacote("Largura"))
                                aPacote.Altura = If(rowPacote("Altura") Is DBNull.Value, Nothing, rowPacote("Altura"))
                                aPacote.Preco = If(rowPacote("Preco") Is DBNull.Value, Nothing, rowPacote("Preco"))
                                aPacote.PesoV = If(rowPacote("PesoV") Is DBNull.Value, Nothing, rowPacote("PesoV"))
                                aPacote.Carta_Porte_Ext = If(rowPacote("Carta_Porte_Ext") Is DBNull.Value, Nothing, rowPacote("Carta_Porte_Ext"))

                                ' Runs inside the With block, so .Pacotes is the collection of the
                                ' note being built.
                                .Pacotes.Add(aPacote)
                            Next
                            ' A note is added to its request only after all its packages are
                            ' attached. A note with no matching package rows is still added, with
                            ' no packages.
                            pedido.CartasPorte.Add(aCarta_Porte)
                        End With
                    Next

                Next
            End If
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Loads the requests for the given day with the same three-table rule and the same note
    ''' matching as getPedidosExportacaoPorExportar. It never reads the third table, so this method
    ''' attaches no packages to the notes it returns.
    ''' </summary>
    Public Function getPedidosExportacaoHistorico(ByVal Dia As Date) As List(Of Classes.PedidoExportacao)
        Dim list As New List(Of Classes.PedidoExportacao)

        Using Ds As New DataSet
            Using con As New SqlConnection(stringCnn)
                con.Open()
                Using da As New SqlDataAdapter("getPedidosExportacaoHistorico", con)

                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' AddWithValue infers a date-time SQL type from Dia, and the value is sent
                    ' with its time part as given.
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Dia)
                    da.Fill(Ds)
                    con.Close()
                End Using
            End Using
            ' Requires three result sets even though only the first two are used; with any other
            ' count the empty list created above is returned.
            If Ds IsNot Nothing AndAlso Ds.Tables.Count = 3 Then

                list = getLista(Of Classes.PedidoExportacao)(Ds.Tables(0), "")

                For Each aPedido In list
                    ' Uses the same CDbl-based match as the pending-export loader, so a null or
                    ' non-numeric PedidoExportacao throws here too.
                    For Each rowCartaPorte As DataRow In Ds.Tables(1).Rows.Cast(Of Object).Where(Function(x) CDbl(x("PedidoExportacao").ToString.ToLower) = aPedido.PedidoExportacao).ToList
                        Dim aCarta_Porte As New Classes.clsCartas_Porte
                        With aCarta_Porte
                            .ID = IIf(rowCartaPorte("ID") Is DBNull.Value, Nothing, rowCartaPorte("ID").ToString)
                            .CartaPorte = If(rowCartaPorte("CartaPorte") Is DBNull.Value, Nothing, rowCartaPorte("CartaPorte"))
                            .Carta_Porte = IIf(rowCartaPorte("Carta_Porte") Is DBNull.Value, Nothing, rowCartaPorte("Carta_Porte"))
                            .Serie = IIf(rowCartaPorte("Serie") Is DBNull.Value, Nothing, rowCartaPorte("Serie"))
                            .Utilizador = IIf(rowCartaPorte("Utilizador") Is DBNull.Value, Nothing, rowCartaPorte("Utilizador"))
                            .Cliente = IIf(rowCartaPorte("Cliente") Is DBNull.Value, Nothing, rowCartaPorte("Cliente"))
                            .Servico = IIf(rowCartaPorte("Servico") Is DBNull.Value, Nothing, rowCartaPorte("Servico"))
                            .De = IIf(rowCartaPorte("De") Is DBNull.Value, Nothing, rowCartaPorte("De"))
                            .NomeRemetente = IIf(rowCartaPorte("NomeRemetente") Is DBNull.Value, Nothing, rowCartaPorte("NomeRemetente"))
                            .TelefoneRemetente = IIf(rowCartaPorte("TelefoneRemetente") Is DBNull.Value, Nothing, rowCartaPorte("TelefoneRemetente"))
                            .Morada1Remetente = IIf(rowCartaPorte("Morada1Remetente") Is DBNull.Value, Nothing, rowCartaPorte("Morada1Remetente"))
                            .Morada2Remetente = IIf(rowCartaPorte("Morada2Remetente") Is DBNull.Value, Nothing, rowCartaPorte("Morada2Remetente"))
                            .CodigoPostalRemetente = IIf(rowCartaPorte("CodigoPostalRemetente") Is DBNull.Value, Nothing, rowCartaPorte("CodigoPostalRemetente"))
                            .CidadeRemetente = IIf(rowCartaPorte("CidadeRemetente") Is DBNull.Value, Nothing, rowCartaPorte("CidadeRemetente"))
                            .PaisRemetente = IIf(rowCartaPorte("PaisRemetente") Is DBNull.Value, Nothing, rowCartaPorte("PaisRemetente"))
                            .Para = IIf(rowCartaPorte("Para") Is DBNull.Value, Nothing, rowCartaPorte("Para"))
                            .NomeDestinatario = IIf(rowCartaPorte("NomeDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("NomeDestinatario"))
                            .TelefoneDestinatario = IIf(rowCartaPorte("TelefoneDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("TelefoneDestinatario"))
                            .Morada1Destinatario = IIf(rowCartaPorte("Morada1Destinatario") Is DBNull.Value, Nothing, rowCartaPorte("Morada1Destinatario"))
                            .Morada2Destinatario = IIf(rowCartaPorte("Morada2Destinatario") Is DBNull.Value, Nothing, rowCartaPorte("Morada2Destinatario"))
                            .CodigoPostalDestinatario = IIf(rowCartaPorte("CodigoPostalDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("CodigoPostalDestinatario"))
                            .CidadeDestinatario = IIf(rowCartaPorte("CidadeDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("CidadeDestinatario"))
                            .PaisDestinatario = IIf(rowCartaPorte("PaisDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("PaisDestinatario"))
                            .Tipo_Destinatario = IIf(rowCartaPorte("Tipo_Destinatario") Is DBNull.Value, Nothing, rowCartaPorte("Tipo_Destinatario"))
                            .Contra_Reembolso = IIf(rowCartaPorte("Contra_Reembolso") Is DBNull.Value, Nothing, rowCartaPorte("Contra_Reembolso"))
                            .Valor = IIf(rowCartaPorte("Valor") Is DBNull.Value, Nothing, rowCartaPorte("Valor"))
                            .Contra_Reembolso_Percentagem = IIf(rowCartaPorte("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, rowCartaPorte("Contra_Reembolso_Percentagem"))
                            .paga_observacoes = IIf(rowCartaPorte("paga_observacoes") Is DBNull.Value, Nothing, rowCartaPorte("paga_observacoes"))
                            .Empresa_Externa = IIf(rowCartaPorte("Empresa_Externa") Is DBNull.Value, Nothing, rowCartaPorte("Empresa_Externa"))
                            .Num_Carta_Porte_Ext = IIf(rowCartaPorte("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, rowCartaPorte("Num_Carta_Porte_Ext"))
                            .Servico_Ext = IIf(rowCartaPorte("Servico_Ext") Is DBNull.Value, Nothing, rowCartaPorte("Servico_Ext"))
                            .Total_Pacotes = IIf(rowCartaPorte("Total_Pacotes") Is DBNull.Value, Nothing, rowCartaPorte("Total_Pacotes"))
                            .Total_Kgs = IIf(rowCartaPorte("Total_Kgs") Is DBNull.Value, Nothing, rowCartaPorte("Total_Kgs"))
                            .Relacao = IIf(rowCartaPorte("Relacao") Is DBNull.Value, Nothing, rowCartaPorte("Relacao"))
                            .Taxa_Combustivel = IIf(rowCartaPorte("Taxa_Combustivel") Is DBNull.Value, Nothing, rowCartaPorte("Taxa_Combustivel"))
                            .Taxa_Combustivel_Desconto = IIf(rowCartaPorte("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, rowCartaPorte("Taxa_Combustivel_Desconto"))
                            .Total = IIf(rowCartaPorte("Total") Is DBNull.Value, Nothing, rowCartaPorte("Total"))
                            .Data = IIf(rowCartaPorte("Data") Is DBNull.Value, Nothing, rowCartaPorte("Data"))
                            .Estado = IIf(rowCartaPorte("Estado") Is DBNull.Value, Nothing, rowCartaPorte("Estado"))
                            .Tipo = IIf(rowCartaPorte("Tipo") Is DBNull.Value, Nothing, rowCartaPorte("Tipo"))
                            .validacao = IIf(rowCartaPorte("Validacao") Is DBNull.Value, Nothing, rowCartaPorte("Validacao"))
                            .Pri_NumDoc = IIf(rowCartaPorte("Pri_NumDoc") Is DBNull.Value, Nothing, rowCartaPorte("Pri_NumDoc"))
                            .Pri_TipoDoc = IIf(rowCartaPorte("Pri_TipoDoc") Is DBNull.Value, Nothing, rowCartaPorte("Pri_TipoDoc"))
                            .Pri_Serie = IIf(rowCartaPorte("Pri_Serie") Is DBNull.Value, Nothing, rowCartaPorte("Pri_Serie"))
                            .Pri_Filial = IIf(rowCartaPorte("Pri_Filial") Is DBNull.Value, Nothing, rowCartaPorte("Pri_Filial"))
                            ' Filial is read here with IIf. This block needs fewer columns than
                            ' getPedidosExportacaoPorExportar: it does not read the delivery
                            ' dates, the GoExpress and CTTExpresso fields or FilialDestino.
                            .Filial = IIf(rowCartaPorte("Filial") Is DBNull.Value, Nothing, rowCartaPorte("Filial"))
                            .Tipo_Pacote = IIf(rowCartaPorte("Tipo_Pacote") Is DBNull.Value, Nothing, rowCartaPorte("Tipo_Pacote"))
                            .Pedido_Documento = IIf(rowCartaPorte("Pedido_Documento") Is DBNull.Value, Nothing, rowCartaPorte("Pedido_Documento"))
                            .Pedido_Documento_Observacoes = IIf(rowCartaPorte("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, rowCartaPorte("Pedido_Documento_Observacoes"))
                            .Forma_Irregular = IIf(rowCartaPorte("Forma_Irregular") Is DBNull.Value, False, rowCartaPorte("Forma_Irregular"))
                            .Valor_Forma_Irregular = IIf(rowCartaPorte("Valor_Forma_Irregular") Is DBNull.Value, 0, rowCartaPorte("Valor_Forma_Irregular"))
                            .Seguro = IIf(rowCartaPorte("Seguro") Is DBNull.Value, False, rowCartaPorte("Seguro"))
                            .Valor_Mercadoria = IIf(rowCartaPorte("Valor_Mercadoria") Is DBNull.Value, 0, rowCartaPorte("Valor_Mercadoria"))
                            .Seguro_Valor = IIf(rowCartaPorte("Seguro_Valor") Is DBNull.Value, 0, rowCartaPorte("Seguro_Valor"))
                            .Seguro_Desconto = IIf(rowCartaPorte("Seguro_Desconto") Is DBNull.Value, 0, rowCartaPorte("Seguro_Desconto"))
                            .USA_EstadoRemetente = IIf(rowCartaPorte("USA_EstadoRemetente") Is DBNull.Value, Nothing, rowCartaPorte("USA_EstadoRemetente"))
                            .USA_EstadoDestinatario = IIf(rowCartaPorte("USA_EstadoDestinatario") Is DBNull.Value, Nothing, rowCartaPorte("USA_EstadoDestinatario"))
                            .Recolha_Entrega = IIf(rowCartaPorte("Recolha_Entrega") Is DBNull.Value, False, rowCartaPorte("Recolha_Entrega"))
                            .Recolha_Pacotes = IIf(rowCartaPorte("Recolha_Pacotes") Is DBNull.Value, 0, rowCartaPorte("Recolha_Pacotes"))
                            .NomeCliente = IIf(rowCartaPorte("NomeCliente") Is DBNull.Value, 0, rowCartaPorte("NomeCliente"))
                            .NomeServico = IIf(rowCartaPorte("NomeServico") Is DBNull.Value, 0, rowCartaPorte("NomeServico"))
                        End With

                        ' Each note is added to its request once its fields are set; its Pacotes
                        ' are not filled here.
                        aPedido.CartasPorte.Add(aCarta_Porte)
                    Next

                Next
            End If

        End Using
        Return list
    End Function

    ''' <summary>
    ''' Stores the error text held on the request under its id. ErrosExportacao is bound with
    ''' AddWithValue, so if it is Nothing, ADO.NET treats the parameter as not supplied instead of
    ''' sending NULL.
    ''' </summary>
    Public Sub registarPedidosExportacaoErros(ByVal umPedido As Classes.PedidoExportacao)
        Using con As New SqlConnection(stringCnn)
            con.Open()
            Using da As New SqlClient.SqlCommand("setPedidosExportacaoErros", con)

                da.CommandType = CommandType.StoredProcedure
                da.Parameters.AddWithValue("@PedidoExportacao", umPedido.PedidoExportacao)
                da.Parameters.AddWithValue("@ErrosExportacao", umPedido.ErrosExportacao)

                da.ExecuteNonQuery()
                con.Close()
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Passes the company string to ExportacaoAutomatica and reads nothing back; all the work
    ''' happens in the procedure, in one call on one connection.
    ''' </summary>
    Public Sub ExportacaoAutomatica(ByVal Empresa As String)
        Using con As New SqlConnection(stringCnn)
            con.Open()

            Using da As New SqlClient.SqlCommand("ExportacaoAutomatica", con)

                da.CommandType = CommandType.StoredProcedure
                da.Parameters.AddWithValue("@Empresa", Empresa)

                da.ExecuteNonQuery()
                con.Close()
            End Using

        End Using
    End Sub

    Public Sub Separar(ByVal Pedido As Long)
        Using con As New SqlConnection(stringCnn)
            con.Open()

            Using da As New SqlClient.SqlCommand("SepararPedidoExportacao", con)

                da.CommandType = CommandType.StoredProcedure
                da.Parameters.AddWithValue("@Pedido", Pedido)

                da.ExecuteNonQuery()
                con.Close()
            End Using

        End Using
    End Sub
End Class
