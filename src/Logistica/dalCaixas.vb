' Data access for clsCaixa records, where every method opens its own SqlConnection from
' DALConn.StringCnn, runs stored procedures, and closes the connection before returning. Writes
' map clsCaixa fields or plain arguments to procedure parameters, turning missing values into NULL
' or an empty string depending on the field. Reads fill a DataTable and then either return it as
' is, or map its rows into strings, flat clsCaixa lists, client-to-localizador-to-caixa trees, or
' packing-list summaries, using the DALConn helpers and dalEnderecos.Load. The list versions of
' Inserir and Eliminar group their statements in one transaction, while the other methods run
' without an explicit transaction. Several procedures receive lists as XML text built by string
' concatenation, and callers usually reach the class through the shared instance from GetInstance.
Imports System.Data.SqlClient
Imports Classes
Imports Classes.Logistica

Namespace Logistica
Public Class dalCaixas
    Inherits dalBase

#Region "Singleton"
    ''' <summary>
    ''' Holds the shared instance that GetInstance creates on first use and returns on every later
    ''' call.
    ''' </summary>
    Private Shared MinhaInstancia As dalCaixas
    ''' <summary>
    ''' The constructor is public, so callers may create their own instances besides the shared one.
    ''' No field of this class holds per-call state, because each method works only with its
    ''' arguments and its own connection.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Creates the shared instance the first time it finds the field empty, and returns that same
    ''' object on later calls.
    ''' </summary>
    Public Shared Function GetInstance() As dalCaixas
        If MinhaInstancia Is Nothing Then MinhaInstancia = New dalCaixas()
        Return MinhaInstancia
    End Function
#End Region

#Region "Create"
    ''' <summary>
    ''' Inserts every caixa in Lista inside one transaction, so either all rows are committed or
    ''' none are. Each object gets back the BarCode value that the procedure returns for it.
    ''' </summary>
    Public Sub Inserir(ByRef Lista As List(Of clsCaixa))
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using tr As SqlTransaction = conn.BeginTransaction
                ' Each command is built with tr, because SqlClient requires commands on a
                ' connection with a pending local transaction to be enlisted in it. Without tr,
                ' ExecuteScalar would throw.
                For Each obj In Lista
                    Using cmd As New SqlCommand("Inserir_Caixa", conn, tr)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(obj.Cliente))
                        cmd.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(obj.Localizador))
                        ' Sends NULL when there is no Posicao_Logistica object or when its code is
                        ' empty, so an empty code is stored the same way as a missing position.
                        cmd.Parameters.AddWithValue("@Posicao_Logistica", If(obj.Posicao_Logistica IsNot Nothing AndAlso String.IsNullOrEmpty(obj.Posicao_Logistica.Posicao_Logistica) = False, obj.Posicao_Logistica.Posicao_Logistica, DBNull.Value))
                        cmd.Parameters.AddWithValue("@Encomenda", DALConn.NullValueDB(obj.Encomenda))
                        cmd.Parameters.AddWithValue("@Fornecedor", DALConn.NullValueDB(obj.Fornecedor))
                        ' Cliente_Final follows the same rule: a missing endereco or an empty
                        ' Codigo both become NULL.
                        cmd.Parameters.AddWithValue("@Cliente_Final", If(obj.Cliente_Final IsNot Nothing AndAlso String.IsNullOrEmpty(obj.Cliente_Final.Codigo) = False, obj.Cliente_Final.Codigo, DBNull.Value))
                        cmd.Parameters.AddWithValue("@Palete", DALConn.NullValueDB(obj.Palete))
                        cmd.Parameters.AddWithValue("@PackingList", DALConn.NullValueDB(obj.PackingList))
                        ' PedidoCliente and Itens are never sent as NULL. A Nothing or empty value
                        ' becomes "", so the procedure always receives a string for these two
                        ' parameters.
                        cmd.Parameters.AddWithValue("@PedidoCliente", If(String.IsNullOrEmpty(obj.PedidoCliente), "", obj.PedidoCliente))
                        cmd.Parameters.AddWithValue("@Itens", If(String.IsNullOrEmpty(obj.Itens), "", obj.Itens))

                        ' ExecuteScalar returns the first column of the first row the procedure
                        ' selects, and that value is written straight onto the object so the
                        ' caller sees it in Lista afterwards. If the procedure selects no rows,
                        ' BarCode receives Nothing.
                        obj.BarCode = cmd.ExecuteScalar()
                    End Using
                Next
                ' The commit comes only after every item has been inserted. If any insert throws,
                ' the Using disposes tr uncommitted, which rolls back all earlier inserts, but
                ' BarCode values already written onto earlier objects in Lista stay on them.
                tr.Commit()
                conn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Inserts one caixa with the same parameter mapping as the list overload, but with no explicit
    ''' transaction, so the insert commits on its own. The returned value is stored in
    ''' umaCaixa.BarCode.
    ''' </summary>
    Public Sub Inserir(ByRef umaCaixa As clsCaixa)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("Inserir_Caixa", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umaCaixa.Cliente))
                cmd.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(umaCaixa.Localizador))
                cmd.Parameters.AddWithValue("@Posicao_Logistica", If(umaCaixa.Posicao_Logistica IsNot Nothing AndAlso String.IsNullOrEmpty(umaCaixa.Posicao_Logistica.Posicao_Logistica) = False, umaCaixa.Posicao_Logistica.Posicao_Logistica, DBNull.Value))
                cmd.Parameters.AddWithValue("@Encomenda", DALConn.NullValueDB(umaCaixa.Encomenda))
                cmd.Parameters.AddWithValue("@Fornecedor", DALConn.NullValueDB(umaCaixa.Fornecedor))
                cmd.Parameters.AddWithValue("@Cliente_Final", If(umaCaixa.Cliente_Final IsNot Nothing AndAlso String.IsNullOrEmpty(umaCaixa.Cliente_Final.Codigo) = False, umaCaixa.Cliente_Final.Codigo, DBNull.Value))
                cmd.Parameters.AddWithValue("@Palete", DALConn.NullValueDB(umaCaixa.Palete))
                cmd.Parameters.AddWithValue("@PackingList", DALConn.NullValueDB(umaCaixa.PackingList))
                cmd.Parameters.AddWithValue("@PedidoCliente", If(String.IsNullOrEmpty(umaCaixa.PedidoCliente), "", umaCaixa.PedidoCliente))
                cmd.Parameters.AddWithValue("@Itens", If(String.IsNullOrEmpty(umaCaixa.Itens), "", umaCaixa.Itens))

                umaCaixa.BarCode = cmd.ExecuteScalar()
                conn.Close()
            End Using
        End Using
    End Sub
#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes one caixa by its Guid through Eliminar_Caixa, on a connection opened here, so the
    ''' delete commits by itself.
    ''' </summary>
    Public Sub Eliminar(ByVal Caixa As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("Eliminar_Caixa", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Caixa", Caixa)

                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Deletes every Guid in Lista inside one transaction, so a failure on any item rolls back the
    ''' deletes already made. An empty list opens and commits an empty transaction.
    ''' </summary>
    Public Sub Eliminar(ByRef Lista As List(Of Guid))
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using tr As SqlTransaction = conn.BeginTransaction
                For Each obj In Lista
                    ' The command is enlisted in tr for the same reason as in the list Inserir.
                    Using cmd As New SqlCommand("Eliminar_Caixa", conn, tr)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Caixa", obj)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tr.Commit()
                conn.Close()
            End Using
        End Using
    End Sub
#End Region

#Region "Update"
    ''' <summary>
    ''' Updates a caixa row by its Caixa key. Unlike Inserir, it also sends Numero, Data_Entrada,
    ''' Data_Saida and Observacoes, so callers should pass an object loaded in full, for example
    ''' from Ficha.
    ''' </summary>
    Public Sub Alterar(umaCaixa As clsCaixa, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("Alterar_Caixa", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Caixa", umaCaixa.Caixa)
                ' Cliente, Localizador, Encomenda and Fornecedor are mapped inline: Nothing or ""
                ' becomes NULL.
                cmd.Parameters.AddWithValue("@Cliente", If(String.IsNullOrEmpty(umaCaixa.Cliente) = False, umaCaixa.Cliente, DBNull.Value))
                cmd.Parameters.AddWithValue("@Localizador", If(String.IsNullOrEmpty(umaCaixa.Localizador) = False, umaCaixa.Localizador, DBNull.Value))
                cmd.Parameters.AddWithValue("@Numero", umaCaixa.Numero)
                ' Here only a missing Posicao_Logistica object yields NULL. An object whose code
                ' is empty passes that code as is, unlike Inserir, which also maps an empty code
                ' to NULL.
                cmd.Parameters.AddWithValue("@Posicao_Logistica", If(umaCaixa.Posicao_Logistica IsNot Nothing, umaCaixa.Posicao_Logistica.Posicao_Logistica, DBNull.Value))
                cmd.Parameters.AddWithValue("@Data_Entrada", umaCaixa.Data_Entrada)
                ' An empty nullable Data_Saida becomes NULL. Data_Entrada is passed without any
                ' NULL mapping.
                cmd.Parameters.AddWithValue("@Data_Saida", If(umaCaixa.Data_Saida.HasValue = False, DBNull.Value, umaCaixa.Data_Saida))
                cmd.Parameters.AddWithValue("@Encomenda", If(String.IsNullOrEmpty(umaCaixa.Encomenda) = False, umaCaixa.Encomenda, DBNull.Value))
                cmd.Parameters.AddWithValue("@Fornecedor", If(String.IsNullOrEmpty(umaCaixa.Fornecedor) = False, umaCaixa.Fornecedor, DBNull.Value))
                ' As with Posicao_Logistica, only a missing Cliente_Final object becomes NULL. The
                ' Codigo of a present object is sent as is.
                cmd.Parameters.AddWithValue("@Cliente_Final", If(umaCaixa.Cliente_Final IsNot Nothing, umaCaixa.Cliente_Final.Codigo, DBNull.Value))
                cmd.Parameters.AddWithValue("@Palete", DALConn.NullValueDB(umaCaixa.Palete))
                cmd.Parameters.AddWithValue("@PackingList", DALConn.NullValueDB(umaCaixa.PackingList))
                ' As in Inserir, PedidoCliente and Itens fall back to "" instead of NULL.
                cmd.Parameters.AddWithValue("@PedidoCliente", If(String.IsNullOrEmpty(umaCaixa.PedidoCliente), "", umaCaixa.PedidoCliente))
                cmd.Parameters.AddWithValue("@Observacoes", DALConn.NullValueDB(umaCaixa.Observacoes))
                cmd.Parameters.AddWithValue("@Itens", If(String.IsNullOrEmpty(umaCaixa.Itens), "", umaCaixa.Itens))
                cmd.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Returns the Localizador column of every row that verClienteLocalizadores yields for the
    ''' client and Saidas flag, in row order and without de-duplication.
    ''' </summary>
    Public Function getClienteLocalizadores(Cliente As String, Saidas As Boolean, Optional ByRef conn As SqlConnection = Nothing) As List(Of String)
        Dim lResultado As List(Of String) = Nothing
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("verClienteLocalizadores", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Saidas", Saidas)
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using

            ' The table is always created, so this test always passes. An empty result set
            ' therefore returns an empty list, never Nothing.
            If myDataTable IsNot Nothing Then
                ' Each cell goes through DALConn.NullValue, is cast to a Char array and is copied
                ' into a new String. If NullValue returns Nothing for a NULL cell, the String
                ' constructor turns the Nothing array into "", so the list holds empty strings
                ' rather than Nothing.
                lResultado = myDataTable.AsEnumerable().Select(Function(x) New String(CType(DALConn.NullValue(x("Localizador")), Char()))).ToList
            End If
        End Using

        Return lResultado
    End Function

    ''' <summary>
    ''' Same pattern as getClienteLocalizadores, but it calls verClientePedidosCliente and reads the
    ''' PedidoCliente column.
    ''' </summary>
    Public Function getClientePedidos(Cliente As String, Saidas As Boolean, Optional ByRef conn As SqlConnection = Nothing) As List(Of String)
        Dim lResultado As List(Of String) = Nothing
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("verClientePedidosCliente", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Saidas", Saidas)
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using

            If myDataTable IsNot Nothing Then
                lResultado = myDataTable.AsEnumerable().Select(Function(x) New String(CType(DALConn.NullValue(x("PedidoCliente")), Char()))).ToList
            End If
        End Using

        Return lResultado
    End Function

    ''' <summary>
    ''' Same pattern again, calling verClientePackingLists and reading the PackingList column.
    ''' </summary>
    Public Function getClientePackingLists(Cliente As String, Saidas As Boolean, Optional ByRef conn As SqlConnection = Nothing) As List(Of String)
        Dim lResultado As List(Of String) = Nothing
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("verClientePackingLists", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Saidas", Saidas)
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using

            If myDataTable IsNot Nothing Then
                lResultado = myDataTable.AsEnumerable().Select(Function(x) New String(CType(DALConn.NullValue(x("PackingList")), Char()))).ToList
            End If
        End Using

        Return lResultado
    End Function

    ''' <summary>
    ''' Reads the PackingList column from getClientePackingListEntradaCaixas, which takes only the
    ''' client and no Saidas flag.
    ''' </summary>
    Public Function getClientePackingListEntradaCaixas(Cliente As String) As List(Of String)
        Dim lResultado As List(Of String) = Nothing
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("getClientePackingListEntradaCaixas", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using

            If myDataTable IsNot Nothing Then
                lResultado = myDataTable.AsEnumerable().Select(Function(x) New String(CType(DALConn.NullValue(x("PackingList")), Char()))).ToList
            End If
        End Using

        Return lResultado
    End Function

    ''' <summary>
    ''' Runs ver_Caixas with all the filters and groups the flat rows into a tree: one
    ''' clsClienteLocalizadores per distinct Cliente, one clsLocalizadorCaixas per distinct
    ''' upper-cased Localizador within that client, and one clsCaixa per row. Because the list
    ''' starts out created, no rows give an empty list.
    ''' </summary>
    Public Function getClientesLocalizadorCaixas(Cliente As String, Localizador As String, PedidoCliente As String, PackingList As String, Saidas As Boolean, DataInicio As Date?, DataFim As Date?, Pesquisa As String, Optional ByRef conn As SqlConnection = Nothing) As List(Of clsClienteLocalizadores)
        Dim lResultado As New List(Of clsClienteLocalizadores)

        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("ver_Caixas", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(Localizador))
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@PedidoCliente", DALConn.NullValueDB(PedidoCliente))
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@PackingList", DALConn.NullValueDB(PackingList))
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Saidas", Saidas)
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Pesquisa", DALConn.NullValueDB(Pesquisa))
                    ' The date range is sent only when Saidas is True. With Saidas False, any
                    ' DataInicio or DataFim is replaced by NULL.
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@DataInicio", If(DataInicio.HasValue AndAlso Saidas = True, DataInicio, DBNull.Value))
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@DataFim", If(DataFim.HasValue AndAlso Saidas = True, DataFim, DBNull.Value))
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using

            If myDataTable IsNot Nothing Then
                ' Distinct Cliente values, in order of first appearance, each produce one group.
                ' For example, rows (C1,"ab1"), (C1,"AB1") and (C2,"x") give two clients.
                For Each itemCliente In (From x In myDataTable.Rows Select DALConn.NullValue(x("Cliente")) Distinct).ToList
                    Dim codCliente As String = CType(itemCliente, String)
                    Dim cliLocalizadores As New clsClienteLocalizadores
                    lResultado.Add(cliLocalizadores)
                    cliLocalizadores.Cliente = codCliente

                    ' Localizadores are compared upper-cased, so in that example C1 gets a single
                    ' "AB1" group that holds both rows.
                    For Each itemLocalizador In (From x In myDataTable.Rows Where DALConn.NullValue(x("Cliente")) = codCliente Select DALConn.NullValue(x("Localizador")).ToString.ToUpper Distinct).ToList
                        Dim codLocalizador As String = CType(itemLocalizador, String)
                        Dim locCaixas As New clsLocalizadorCaixas
                        cliLocalizadores.Localizadores.Add(locCaixas)
                        locCaixas.Localizador = codLocalizador

                        ' Each group scans the whole table again, so the work grows with the
                        ' number of rows multiplied by the number of client and localizador
                        ' groups.
                        For Each rowCaixa As DataRow In (From x In myDataTable.Rows Where DALConn.NullValue(x("Cliente")) = codCliente And DALConn.NullValue(x("Localizador")).ToString.ToUpper = codLocalizador).ToList
                            Dim caixa As New clsCaixa
                            caixa.Caixa = DALConn.NullValue(rowCaixa("Caixa"))
                            caixa.Cliente = CType(DALConn.NullValue(rowCaixa("Cliente")), String)
                            ' The client name is taken from every row and overwrites the previous
                            ' one, so the group keeps the ClienteNome of the last row it read.
                            cliLocalizadores.Nome = CType(DALConn.NullValue(rowCaixa("ClienteNome")), String)
                            ' The caixa keeps the Localizador with its original casing, even
                            ' though its group key is upper-cased.
                            caixa.Localizador = CType(DALConn.NullValue(rowCaixa("Localizador")), String)
                            caixa.Numero = CType(DALConn.NullValue(rowCaixa("Numero")), Integer)
                            ' A position object is built only when the column is not NULL.
                            ' Otherwise Posicao_Logistica stays at the clsCaixa default.
                            If rowCaixa("Posicao_Logistica") IsNot DBNull.Value Then
                                caixa.Posicao_Logistica = New clsPosicao_Logistica With {.Posicao_Logistica = CType(rowCaixa("Posicao_Logistica"), String), .Descricao = CType(DALConn.NullValue(rowCaixa("Descricao")), String)}
                            End If
                            caixa.Data_Entrada = CType(DALConn.NullValue(rowCaixa("Data_Entrada")), Date?)
                            caixa.Data_Saida = CType(DALConn.NullValue(rowCaixa("Data_Saida")), Date?)
                            caixa.Encomenda = CType(DALConn.NullValue(rowCaixa("Encomenda")), String)
                            caixa.Fornecedor = CType(DALConn.NullValue(rowCaixa("Fornecedor")), String)
                            ' CodClienteFinal always receives the raw column value. The full
                            ' Cliente_Final endereco is loaded from the same row with
                            ' dalEnderecos.Load, and only when that column is not NULL.
                            caixa.CodClienteFinal = CType(DALConn.NullValue(rowCaixa("Cliente_Final")), String)
                            If rowCaixa("Cliente_Final") IsNot DBNull.Value Then
                                caixa.Cliente_Final = dalEnderecos.Load(rowCaixa, "")
                            End If
                            caixa.Palete = CType(DALConn.NullValue(rowCaixa("Palete")), String)
                            caixa.PackingList = CType(DALConn.NullValue(rowCaixa("PackingList")), String)
                            caixa.BarCode = CType(DALConn.NullValue(rowCaixa("BarCode")), String)
                            caixa.PedidoCliente = CType(DALConn.NullValue(rowCaixa("PedidoCliente")), String)
                            caixa.Observacoes = CType(DALConn.NullValue(rowCaixa("Observacoes")), String)
                            caixa.PedidoExpedicao = CType(DALConn.NullValue(rowCaixa("PedidoExpedicao")), String)
                            caixa.PedidoExpedicaoReferencia = CType(DALConn.NullValue(rowCaixa("PedidoExpedicaoReferencia")), String)
                            caixa.Itens = CType(DALConn.NullValue(rowCaixa("Itens")), Integer)
                            caixa.DataPicagem = CType(DALConn.NullValue(rowCaixa("DataPicagem")), Date?)

                            locCaixas.Caixas.Add(caixa)
                        Next
                    Next
                Next
            End If
        End Using

        Return lResultado
    End Function

    ''' <summary>
    ''' Returns a flat list of caixas from ver_Caixas, filtered only by client and localizador.
    ''' Saidas, the dates and Pesquisa are not passed, and PedidoExpedicao,
    ''' PedidoExpedicaoReferencia, DataPicagem and CodClienteFinal are not read.
    ''' </summary>
    Public Function Lista(Cliente As String, Localizador As String, Optional ByRef conn As SqlConnection = Nothing) As List(Of clsCaixa)
        Dim Resultado As New List(Of clsCaixa)
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("ver_Caixas", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(Localizador))
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using
            If myDataTable IsNot Nothing Then
                For Each rowCaixa As DataRow In myDataTable.Rows
                    Dim caixa As New clsCaixa
                    caixa.Caixa = DALConn.NullValue(rowCaixa("Caixa"))
                    caixa.Cliente = CType(DALConn.NullValue(rowCaixa("Cliente")), String)
                    ' Unlike the grouped query, the client name is set on each caixa through
                    ' ClienteNome instead of on a group object.
                    caixa.ClienteNome = CType(DALConn.NullValue(rowCaixa("ClienteNome")), String)
                    caixa.Localizador = CType(DALConn.NullValue(rowCaixa("Localizador")), String)
                    caixa.Numero = CType(DALConn.NullValue(rowCaixa("Numero")), Integer)
                    If rowCaixa("Posicao_Logistica") IsNot DBNull.Value Then
                        caixa.Posicao_Logistica = New clsPosicao_Logistica With {.Posicao_Logistica = CType(rowCaixa("Posicao_Logistica"), String), .Descricao = CType(DALConn.NullValue(rowCaixa("Descricao")), String)}
                    End If
                    caixa.Data_Entrada = CType(DALConn.NullValue(rowCaixa("Data_Entrada")), Date?)
                    caixa.Data_Saida = CType(DALConn.NullValue(rowCaixa("Data_Saida")), Date?)
                    caixa.Encomenda = CType(DALConn.NullValue(rowCaixa("Encomenda")), String)
                    caixa.Fornecedor = CType(DALConn.NullValue(rowCaixa("Fornecedor")), String)
                    If rowCaixa("Cliente_Final") IsNot DBNull.Value Then
                        caixa.Cliente_Final = dalEnderecos.Load(rowCaixa, "")
                    End If
                    caixa.Palete = CType(DALConn.NullValue(rowCaixa("Palete")), String)
                    caixa.PackingList = CType(DALConn.NullValue(rowCaixa("PackingList")), String)
                    caixa.BarCode = CType(DALConn.NullValue(rowCaixa("BarCode")), String)
                    caixa.PedidoCliente = CType(DALConn.NullValue(rowCaixa("PedidoCliente")), String)
                    caixa.Observacoes = CType(DALConn.NullValue(rowCaixa("Observacoes")), String)
                    caixa.Itens = CType(DALConn.NullValue(rowCaixa("Itens")), Integer)
                    Resultado.Add(caixa)
                Next
            End If
        End Using
        Return Resultado
    End Function

    ''' <summary>
    ''' For each requested packing list, returns the localizadores with their box counts as rows
    ''' from verClientePackingListsCaixas. The result has one entry per item of PackingList in input
    ''' order, including items with no matching rows, and a duplicated name produces a duplicated
    ''' entry.
    ''' </summary>
    Public Function Lista(Cliente As String, PackingList As List(Of String)) As List(Of PackingListCaixas)
        Dim Resultado As New List(Of PackingListCaixas)
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("verClientePackingListsCaixas", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    ' The names are passed as one XML string. For example, ["PL1","PL2"] becomes
                    ' <PACKINGLISTS><PACKINGLIST>PL1</PACKINGLIST><PACKINGLIST>PL2</PACKINGLIST></PACKINGLISTS>,
                    ' and an empty list becomes a single empty PACKINGLIST element.
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@PackingLists", "<PACKINGLISTS><PACKINGLIST>" & String.Join("</PACKINGLIST><PACKINGLIST>", PackingList.ToArray) & "</PACKINGLIST></PACKINGLISTS>")
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using
            If myDataTable IsNot Nothing Then
                For Each itemPackingList In PackingList
                    Dim listaItemPackingList As String = itemPackingList
                    Dim plCaixas As New PackingListCaixas
                    Resultado.Add(plCaixas)
                    plCaixas.PackingList = listaItemPackingList
                    plCaixas.Localizadores = New List(Of clsLocalizadorNCaixas)

                    ' Rows are matched to the requested name case-insensitively through ToLower.
                    ' Localizador and NCaixas take the raw column values, with no NULL handling.
                    plCaixas.Localizadores.AddRange((From x In myDataTable.Rows Where x("PackingList").ToString.ToLower = listaItemPackingList.ToLower Select New clsLocalizadorNCaixas With {.Localizador = x("Localizador"), .NCaixas = x("Caixas")}))
                Next
            End If
        End Using

        Return Resultado
    End Function

    ''' <summary>
    ''' Loads one caixa by its Guid. It returns Nothing when ver_Caixa yields no rows, and otherwise
    ''' maps only the first row.
    ''' </summary>
    Public Function Ficha(Caixa As Guid, Optional ByRef conn As SqlConnection = Nothing) As clsCaixa
        Dim Resultado As clsCaixa = Nothing
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("ver_Caixa", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Caixa", Caixa)
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using
            If myDataTable IsNot Nothing AndAlso myDataTable.Rows.Count > 0 Then
                ' DALConn.ToType fills the plain fields from the row. The two nested objects below
                ' are then built by hand, because they come from several columns each.
                Resultado = DALConn.ToType(Of clsCaixa)(myDataTable.Rows(0), "")
                If Resultado IsNot Nothing Then
                    If myDataTable.Rows(0)("Posicao_Logistica") IsNot DBNull.Value Then
                        Resultado.Posicao_Logistica = New clsPosicao_Logistica With {.Posicao_Logistica = CType(myDataTable.Rows(0)("Posicao_Logistica"), String), .Descricao = CType(DALConn.NullValue(myDataTable.Rows(0)("Descricao")), String)}
                    End If

                    If myDataTable.Rows(0)("Cliente_Final") IsNot DBNull.Value Then
                        ' The endereco is read from the same row, so ver_Caixa has to return the
                        ' columns that dalEnderecos.Load expects with no prefix.
                        Resultado.Cliente_Final = dalEnderecos.Load(myDataTable.Rows(0), "")
                    End If
                End If
            End If
        End Using
        Return Resultado
    End Function

    ''' <summary>
    ''' Sets the logistics position of the caixa with the given barcode.
    ''' </summary>
    Public Sub RegistarPosicaoLogistica(Barcode As String, PosicaoLogistica As String)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("RegistarCaixaPosicaoLogistica", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Posicao_Logistica", PosicaoLogistica)
                cmd.Parameters.AddWithValue("@Barcode", Barcode)
                ' A count of zero affected rows is treated as an unknown barcode, and the method
                ' throws instead of returning quietly.
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New Exception("A caixa não existe!")
                End If
                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs PicarCaixa for a barcode and throws the same "caixa does not exist" exception when no
    ''' row is affected.
    ''' </summary>
    Public Sub PicarCaixa(Barcode As String)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("PicarCaixa", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Barcode", Barcode)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New Exception("A caixa não existe!")
                End If
                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates a caixa record from a barcode, a packing list and a position. It throws when the
    ''' procedure reports zero affected rows.
    ''' </summary>
    Public Sub InserirCaixaBarcode(PackingList As String, PosicaoLogistica As String, Barcode As String)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("InserirCaixaBarCode", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@PackingList", PackingList)
                cmd.Parameters.AddWithValue("@PosicaoLogistica", PosicaoLogistica)
                cmd.Parameters.AddWithValue("@Barcode", Barcode)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New Exception("A caixa não foi criada!")
                End If
                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists the localizadores and box counts for one client order. It returns an empty list when
    ''' there are no rows.
    ''' </summary>
    Public Function PedidoClienteCaixas(Cliente As String, PedidoCliente As String) As List(Of clsLocalizadorNCaixas)
        Dim Resultado As New List(Of clsLocalizadorNCaixas)
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("verPedidoClienteCaixas", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@PedidoCliente", PedidoCliente)
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using
            If myDataTable IsNot Nothing AndAlso myDataTable.Rows.Count > 0 Then
                ' Caixas is converted to Int16 and the text columns go through CStr, so the
                ' procedure must return values that fit these types.
                Resultado = myDataTable.Rows.Cast(Of Object).[Select](Function(x) New clsLocalizadorNCaixas With {.Localizador = CStr(x("Localizador")), .NCaixas = CType(x("Caixas"), Int16), .PedidoCliente = CStr(x("PedidoCliente"))}).ToList
            End If
        End Using
        Return Resultado
    End Function

    ''' <summary>
    ''' Runs FinalizarPackingList for the packing list and barcode. The affected-row count is not
    ''' checked, so zero matches do not raise an error.
    ''' </summary>
    Public Sub FinalizarPackingList(PackingList As String, Barcode As String)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("FinalizarPackingList", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@PackingList", PackingList)
                cmd.Parameters.AddWithValue("@Barcode", Barcode)
                cmd.ExecuteNonQuery()
                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds one PackingListBarcodes per distinct packing list from the rows of
    ''' getPackingListNotSend, with its entry date and its distinct barcodes.
    ''' </summary>
    Public Function getPackingListNotSend(Cliente As String) As List(Of PackingListBarcodes)
        Dim listaTotal As New List(Of PackingListBarcodes)
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("getPackingListNotSend", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using

            If myDataTable IsNot Nothing Then
                ' Distinct packing-list names are taken in order of first appearance. Each one
                ' then drives a lambda that adds its own entry to listaTotal.
                Call (From x In myDataTable.Rows Select New String(CType(x("PackingList"), Char())) Distinct).ToList.ForEach(
                    Sub(PackingList)
                        Dim plBarcodes As New PackingListBarcodes
                        plBarcodes.PackingList = PackingList
                        ' DataEntrada comes from the Data column of the first row with that
                        ' packing list, so when rows differ in date, row order decides which date
                        ' is kept.
                        plBarcodes.DataEntrada = (From x In myDataTable.Rows Where x("PackingList") = PackingList Select x("Data")).FirstOrDefault
                        ' Barcodes repeated on several rows of the same packing list appear only
                        ' once, in order of first appearance.
                        plBarcodes.Barcodes = (From x In myDataTable.Rows Where x("PackingList") = PackingList Select New String(CType(x("Barcode"), Char()))).Distinct.ToList
                        listaTotal.Add(plBarcodes)
                    End Sub
                )
            End If
        End Using
        Return listaTotal
    End Function

    Public Sub setPackingListsSendData(Cliente As String, PackingLists As List(Of String))
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("setPackingListsSendData", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                cmd.Parameters.AddWithValue("@PackingList", "<PACKINGLISTS><PACKINGLIST>" & String.Join("</PACKINGLIST><PACKINGLIST>", PackingLists.ToArray) & "</PACKINGLIST></PACKINGLISTS>")
                cmd.ExecuteNonQuery()
                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Saves barcode and client-order pairs for a client as one XML parameter. With an empty list,
    ''' String.Join gives "", so the procedure receives a single empty BarcodePedidoCliente element.
    ''' </summary>
    Public Sub saveBarcodePedidoCliente(Cliente As String, BarCodesPedidosCliente As List(Of BarCodePedidoCliente))
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using cmd As New SqlCommand("saveBarcodePedidoCliente", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                ' Each pair becomes
                ' <BarcodePedidoCliente><Barcode>B1</Barcode><PedidoCliente>P1</PedidoCliente></BarcodePedidoCliente>
                ' inside one BarcodesPedidoCliente root. Values are escaped, so they may hold XML
                ' markup characters.
                cmd.Parameters.AddWithValue("@BarCodesPedidosCliente", "<BarcodesPedidoCliente><BarcodePedidoCliente>" & String.Join("</BarcodePedidoCliente><BarcodePedidoCliente>", (From x In BarCodesPedidosCliente Select String.Format("<Barcode>{0}</Barcode><PedidoCliente>{1}</PedidoCliente>", System.Security.SecurityElement.Escape(x.Barcode), System.Security.SecurityElement.Escape(x.PedidoCliente))).ToArray) & "</BarcodePedidoCliente></BarcodesPedidoCliente>")
                cmd.ExecuteNonQuery()
                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the logistics positions for a client's localizador, mapped by DALConn.getLista.
    ''' Because the table is always created, the result depends only on what getLista returns for
    ''' the rows.
    ''' </summary>
    Public Function LocalizadorPosicoes(Cliente As String, Localizador As String) As List(Of clsPosicao_Logistica)
        Dim Resultado As List(Of clsPosicao_Logistica) = Nothing
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("getLocalizadorPosicoes", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Localizador", Localizador)
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using
            If myDataTable IsNot Nothing Then
                Resultado = DALConn.getLista(Of clsPosicao_Logistica)(myDataTable, "")
            End If
        End Using
        Return Resultado
    End Function

    ''' <summary>
    ''' Same mapping as LocalizadorPosicoes, but the positions are looked up from a caixa barcode.
    ''' </summary>
    Public Function CaixaLocalizadorPosicoes(Barcode As String) As List(Of clsPosicao_Logistica)
        Dim Resultado As List(Of clsPosicao_Logistica) = Nothing
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("getCaixaLocalizadorPosicoes", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Barcode", Barcode)
                    myDataAdapter.Fill(myDataTable)
                    cnn.Close()
                End Using
            End Using
            If myDataTable IsNot Nothing Then
                Resultado = DALConn.getLista(Of clsPosicao_Logistica)(myDataTable, "")
            End If
        End Using
        Return Resultado
    End Function

    ''' <summary>
    ''' Registers an incoming batch of caixas. It sends the serialized EntradaCaixas, writes the
    ''' packing list created by the procedure back into Entrada.PackingList, and returns the error
    ''' rows as EntradaCaixaErro.
    ''' </summary>
    Public Function InserirEntradaCaixas(Entrada As EntradaCaixas) As List(Of EntradaCaixaErro)
        Dim Resultado As List(Of EntradaCaixaErro)
        Using myDataTable As New DataTable()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using myDataAdapter As New SqlDataAdapter("InserirEntradaCaixas", cnn)
                    myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' @PackingList is an output NVarChar(20) that starts as NULL. The procedure
                    ' fills it, and the value is read only after Fill.
                    Dim PackingList As New SqlParameter("@PackingList", SqlDbType.NVarChar, 20)
                    PackingList.Value = DBNull.Value
                    PackingList.Direction = ParameterDirection.Output
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Cliente", Entrada.Cliente)
                    myDataAdapter.SelectCommand.Parameters.Add(PackingList)
                    ' The whole Entrada object, including the caixas it holds, is serialized to
                    ' text by TextFormatHelper and sent as a single parameter.
                    myDataAdapter.SelectCommand.Parameters.AddWithValue("@Caixas", Transportes.Global.Common.TextFormat.TextFormatHelper.SerializeObject(Of EntradaCaixas)(Entrada))
                    myDataAdapter.Fill(myDataTable)
                    ' SqlClient sets output parameters only after the result set has been read to
                    ' the end. Fill has already consumed and closed the reader here, which is why
                    ' the value is read at this point and not earlier.
                    Entrada.PackingList = PackingList.Value

                    cnn.Close()
                End Using
            End Using
            ' Each row the procedure returns becomes one EntradaCaixaErro, so no rows yields a
            ' list with no errors.
            Resultado = DALConn.getLista(Of EntradaCaixaErro)(myDataTable, "")
        End Using
        Return Resultado
    End Function

    ''' <summary>
    ''' Asks CriarPackingListCaixas to create a packing list for the client and returns its
    ''' identifier from an output parameter of up to 20 characters.
    ''' </summary>
    Public Function CriarPackingListCaixas(Cliente As String) As String
        Dim Resultado As String = Nothing
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using cmd As New SqlCommand("CriarPackingListCaixas", cnn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Cliente", Cliente)
                Dim PackingList As New SqlParameter("@PackingList", SqlDbType.NVarChar, 20)
                PackingList.Value = DBNull.Value
                PackingList.Direction = ParameterDirection.Output
                cmd.Parameters.Add(PackingList)
                cmd.ExecuteNonQuery()
                ' ExecuteNonQuery runs the procedure to completion, so the output value is already
                ' set when it is read here.
                Resultado = PackingList.Value
                cnn.Close()
            End Using
        End Using
        Return Resultado
    End Function

    ''' <summary>
    ''' Returns the raw report rows for a packing list. Unlike the other readers, the DataTable is
    ''' not disposed here, so it belongs to the caller.
    ''' </summary>
    Public Function getEntradaStockReportDados(PickingList As String) As DataTable
        Dim Resultado As New DataTable
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using myDataAdapter As New SqlDataAdapter("getEntradaStocksReport", cnn)
                myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                myDataAdapter.SelectCommand.Parameters.AddWithValue("@PackingList", PickingList)
                myDataAdapter.Fill(Resultado)

                cnn.Close()
            End Using
        End Using
        Return Resultado
    End Function
    ''' <summary>
    ''' Returns the raw rows of getPackingListaEntradaCaixas for a packing list. The caller owns the
    ''' returned DataTable, as in getEntradaStockReportDados.
    ''' </summary>
    Public Function getPackingListaEntradaCaixas(PackingList As String) As DataTable
        Dim Resultado As New DataTable
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using myDataAdapter As New SqlDataAdapter("getPackingListaEntradaCaixas", cnn)
                myDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                myDataAdapter.SelectCommand.Parameters.AddWithValue("@PackingList", PackingList)
                myDataAdapter.Fill(Resultado)

                cnn.Close()
            End Using
        End Using
        Return Resultado
    End Function
End Class
End Namespace
