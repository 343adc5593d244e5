' Data access for shipping requests, where every command built here calls a named SQL Server
' stored procedure. Most writes open their own connection and transaction. They store the address
' through dalMoradas first so its GUID can go into the request row, then send one row per locator
' line and commit only at the end. Reads fill a DataTable or DataSet and map rows to objects with
' the inherited getLista and getFicha helpers; the prefixes "Moradas_" and "Utilizadores_" pull
' the address and the client out of the request's own row, and locator lines and boxes are grouped
' per request by GUID. Other methods register boxes and waybills, count and look up requests, and
' pass XML lists of GUIDs or IDs to the procedures that mark data as sent.
Imports System.Linq
Imports System.Data.SqlClient
Imports Classes
Imports Classes.Logistica
Imports System.Runtime.CompilerServices
Imports Transportes.Global.Common.TextFormat

Namespace Logistica
''' <summary>
''' Stateless apart from the shared instance: each method takes its inputs as parameters and returns
''' mapped objects, so callers can reuse the one instance from GetInstance.
''' </summary>
Public Class dalPedidos_Expedicao
    Inherits dalBase

    ''' <summary>
    ''' Holds the instance that GetInstance creates on first use and hands out on every later call.
    ''' </summary>
    Private Shared MinhaInstancia As dalPedidos_Expedicao

    ''' <summary>
    ''' Creates the instance lazily on the first call and returns that same object afterwards.
    ''' </summary>
    Public Shared Function GetInstance() As dalPedidos_Expedicao
        If MinhaInstancia Is Nothing Then MinhaInstancia = New dalPedidos_Expedicao
        Return MinhaInstancia
    End Function

    ''' <summary>
    ''' Inserts one new request with its address and locator lines in a single transaction. It
    ''' writes the generated GUIDs and the database-assigned Numero back into the passed object. If
    ''' any command throws, the transaction is disposed without Commit, so none of the three kinds
    ''' of rows stays in the database.
    ''' </summary>
    Public Sub Inserir(ByVal umPedido_Expedicao As clsPedido_Expedicao)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using trans As SqlTransaction = conn.BeginTransaction()
                'Morada
                Dim Moradas As dalMoradas = dalMoradas.GetInstance()
                ' The address gets its key here, before it is inserted, because the same GUID is
                ' sent below as @Morada so the request row points at this address.
                umPedido_Expedicao.Morada.Morada = Guid.NewGuid
                Moradas.Inserir(umPedido_Expedicao.Morada, conn, trans)
                'Pedido_Expedicao
                Using command As SqlCommand = New SqlCommand("Inserir_Pedido_Expedicao", conn, trans)
                    command.CommandType = CommandType.StoredProcedure
                    ' The request key is generated on the client and is reused as
                    ' @Pedido_Expedicao for every locator line further down.
                    umPedido_Expedicao.Pedido_Expedicao = Guid.NewGuid
                    command.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                    command.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umPedido_Expedicao.Cliente.Username))
                    command.Parameters.AddWithValue("@Cliente_Final", DALConn.NullValueDB(umPedido_Expedicao.Cliente_Final))
                    command.Parameters.AddWithValue("@Morada", DALConn.NullValueDB(umPedido_Expedicao.Morada.Morada))
                    command.Parameters.AddWithValue("@Referencia", DALConn.NullValueDB(umPedido_Expedicao.Referencia))
                    command.Parameters.AddWithValue("@SemExpedicao", umPedido_Expedicao.SemExpedicao)
                    command.Parameters.AddWithValue("@Operador", umPedido_Expedicao.Operador)
                    command.Parameters.AddWithValue("@ValorCobranca", umPedido_Expedicao.ValorCobranca)
                    command.Parameters.AddWithValue("@CobrancaDinheiro", umPedido_Expedicao.CobrancaDinheiro)
                    command.Parameters.AddWithValue("@Observacoes", DALConn.NullValueDB(umPedido_Expedicao.Observacoes))
                    ' @Numero is an output parameter of type bigint: the procedure sets it and the
                    ' value is copied back into Numero after execution. CLng throws on DBNull, so
                    ' the procedure must always set it.
                    Dim param As New SqlParameter("@Numero", SqlDbType.BigInt)
                    param.Value = umPedido_Expedicao.Numero
                    param.Direction = ParameterDirection.Output
                    command.Parameters.Add(param)
                    command.ExecuteNonQuery()
                    umPedido_Expedicao.Numero = CLng(param.Value)
                End Using
                'LocalizadorNCaixas
                For Each localizador As clsLocalizadorNCaixas In umPedido_Expedicao.LocalizadorNCaixas
                    Using command As SqlCommand = New SqlCommand("Inserir_Pedido_Expedicao_Localizador_NCaixa", conn, trans)
                        command.CommandType = CommandType.StoredProcedure
                        command.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                        command.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umPedido_Expedicao.Cliente.Username))
                        command.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(localizador.Localizador))
                        command.Parameters.AddWithValue("@NCaixas", DALConn.NullValueDB(localizador.NCaixas))
                        ' In Visual Basic, comparing a String with = Nothing is true for both null
                        ' and "", so a missing PedidoCliente is always sent as an empty string,
                        ' never as DBNull.
                        command.Parameters.AddWithValue("@PedidoCliente", If(localizador.PedidoCliente = Nothing, "", localizador.PedidoCliente))
                        command.ExecuteNonQuery()
                    End Using
                Next
                ' Commit runs only after the request and all its lines are written. The object
                ' keeps the GUIDs assigned above even when an exception skips this line.
                trans.Commit()
                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Batch version of the single-request insert. Every request in the list goes through the same
    ''' steps inside one shared transaction, so a failure on any request rolls back all requests
    ''' sent before it. An empty list commits an empty transaction.
    ''' </summary>
    Public Sub Inserir(ByVal PedidoExpedicao As List(Of clsPedido_Expedicao))
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using trans As SqlTransaction = conn.BeginTransaction
                ' ForEach runs the lambda once per request in list order. Each call uses the outer
                ' conn and trans, so each request gets its own address GUID, request GUID and
                ' Numero within the same transaction.
                PedidoExpedicao.ForEach(Sub(umPedido_Expedicao)
                                            'Morada
                                            Dim Moradas As dalMoradas = dalMoradas.GetInstance()
                                            umPedido_Expedicao.Morada.Morada = Guid.NewGuid
                                            Moradas.Inserir(umPedido_Expedicao.Morada, conn, trans)
                                            'Pedido_Expedicao
                                            Using command As SqlCommand = New SqlCommand("Inserir_Pedido_Expedicao", conn, trans)
                                                command.CommandType = CommandType.StoredProcedure
                                                umPedido_Expedicao.Pedido_Expedicao = Guid.NewGuid
                                                command.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                                                command.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umPedido_Expedicao.Cliente.Username))
                                                command.Parameters.AddWithValue("@Cliente_Final", DALConn.NullValueDB(umPedido_Expedicao.Cliente_Final))
                                                command.Parameters.AddWithValue("@Morada", DALConn.NullValueDB(umPedido_Expedicao.Morada.Morada))
                                                command.Parameters.AddWithValue("@Referencia", DALConn.NullValueDB(umPedido_Expedicao.Referencia))
                                                command.Parameters.AddWithValue("@SemExpedicao", umPedido_Expedicao.SemExpedicao)
                                                command.Parameters.AddWithValue("@Operador", umPedido_Expedicao.Operador)
                                                command.Parameters.AddWithValue("@ValorCobranca", umPedido_Expedicao.ValorCobranca)
                                                command.Parameters.AddWithValue("@CobrancaDinheiro", umPedido_Expedicao.CobrancaDinheiro)
                                                command.Parameters.AddWithValue("@Observacoes", DALConn.NullValueDB(umPedido_Expedicao.Observacoes))
                                                Dim param As New SqlParameter("@Numero", SqlDbType.BigInt)
                                                param.Value = umPedido_Expedicao.Numero
                                                param.Direction = ParameterDirection.Output
                                                command.Parameters.Add(param)
                                                command.ExecuteNonQuery()
                                                umPedido_Expedicao.Numero = CLng(param.Value)
                                            End Using
                                            'LocalizadorNCaixas
                                            For Each localizador As clsLocalizadorNCaixas In umPedido_Expedicao.LocalizadorNCaixas
                                                Using command As SqlCommand = New SqlCommand("Inserir_Pedido_Expedicao_Localizador_NCaixa", conn, trans)
                                                    command.CommandType = CommandType.StoredProcedure
                                                    command.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                                                    command.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umPedido_Expedicao.Cliente.Username))
                                                    command.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(localizador.Localizador))
                                                    command.Parameters.AddWithValue("@NCaixas", DALConn.NullValueDB(localizador.NCaixas))
                                                    command.Parameters.AddWithValue("@PedidoCliente", If(localizador.PedidoCliente = Nothing, "", localizador.PedidoCliente))
                                                    command.ExecuteNonQuery()
                                                End Using
                                            Next
                                        End Sub)
                trans.Commit()
                conn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes one request by GUID on a fresh connection. Any rows related to it are left to the
    ''' stored procedure.
    ''' </summary>
    Public Sub Eliminar(ByVal Pedido_Expedicao As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using command As SqlCommand = New SqlCommand("Eliminar_Pedido_Expedicao", cnn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@Pedido_Expedicao", Pedido_Expedicao)
                command.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Updates an existing request in one transaction. The object must already carry the GUIDs of
    ''' the request and of its address, since both are used as keys and neither is generated here.
    ''' </summary>
    Public Sub Alterar(ByVal umPedido_Expedicao As clsPedido_Expedicao)
        Using conn As New SqlConnection(DALConn.StringCnn)
            conn.Open()
            Using trans As SqlTransaction = conn.BeginTransaction
                'Morada
                Dim Moradas As dalMoradas = dalMoradas.GetInstance()
                ' The address is updated in place through dalMoradas with the same connection and
                ' transaction, so it rolls back together with the request if a later step fails.
                Moradas.Alterar(umPedido_Expedicao.Morada, conn, trans)
                'Pedido_Expedicao
                Using command As SqlCommand = New SqlCommand("Alterar_Pedido_Expedicao", conn, trans)
                    command.CommandType = CommandType.StoredProcedure
                    command.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                    command.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umPedido_Expedicao.Cliente.Username))
                    command.Parameters.AddWithValue("@Cliente_Final", DALConn.NullValueDB(umPedido_Expedicao.Cliente_Final))
                    command.Parameters.AddWithValue("@Morada", DALConn.NullValueDB(umPedido_Expedicao.Morada.Morada))
                    command.Parameters.AddWithValue("@Referencia", DALConn.NullValueDB(umPedido_Expedicao.Referencia))
                    command.Parameters.AddWithValue("@SemExpedicao", umPedido_Expedicao.SemExpedicao)
                    ' Unlike the insert, the update passes ValorCobranca through NullValueDB. It
                    ' also sends neither @Operador nor @Numero, so those values are not changed by
                    ' this call.
                    command.Parameters.AddWithValue("@ValorCobranca", DALConn.NullValueDB(umPedido_Expedicao.ValorCobranca))
                    command.Parameters.AddWithValue("@CobrancaDinheiro", umPedido_Expedicao.CobrancaDinheiro)
                    command.Parameters.AddWithValue("@Observacoes", DALConn.NullValueDB(umPedido_Expedicao.Observacoes))
                    command.ExecuteNonQuery()
                End Using
                'LocalizadorNCaixas
                For Each localizador As clsLocalizadorNCaixas In umPedido_Expedicao.LocalizadorNCaixas
                    Using command As SqlCommand = New SqlCommand("Inserir_Pedido_Expedicao_Localizador_NCaixa", conn, trans)
                        command.CommandType = CommandType.StoredProcedure
                        command.Parameters.AddWithValue("@Pedido_Expedicao", umPedido_Expedicao.Pedido_Expedicao)
                        command.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(umPedido_Expedicao.Cliente.Username))
                        command.Parameters.AddWithValue("@Localizador", DALConn.NullValueDB(localizador.Localizador))
                        command.Parameters.AddWithValue("@NCaixas", DALConn.NullValueDB(localizador.NCaixas))
                        command.Parameters.AddWithValue("@PedidoCliente", If(localizador.PedidoCliente = Nothing, "", localizador.PedidoCliente))
                        command.ExecuteNonQuery()
                    End Using
                Next
                trans.Commit()
                conn.Close()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Returns every request from ver_Pedidos_Expedicao with only the request's own columns mapped.
    ''' Morada, Cliente and locator lines are not filled by this overload.
    ''' </summary>
    Public Function Lista(Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of clsPedido_Expedicao)
        Dim result As List(Of clsPedido_Expedicao) = New List(Of clsPedido_Expedicao)
        Using ds As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("ver_Pedidos_Expedicao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            ' The empty prefix maps unprefixed column names straight onto the properties of
            ' clsPedido_Expedicao.
            result = getLista(Of clsPedido_Expedicao)(ds, "")
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Loads one request by GUID from a single result set, mapping only the unprefixed request
    ''' columns. Address, client and lines are not attached here, unlike in the Numero overload.
    ''' </summary>
    Public Function Ficha(ByVal Pedido_Expedicao As Guid, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As clsPedido_Expedicao
        Dim item As clsPedido_Expedicao = Nothing
        Using ds As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("ver_Pedido_Expedicao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Pedido_Expedicao", Pedido_Expedicao)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            item = getFicha(Of clsPedido_Expedicao)(ds, "")
        End Using
        Return item
    End Function

    ''' <summary>
    ''' Loads one request by its Numero, with address, client, locator lines and the boxes of each
    ''' line. The procedure must return three result sets: the request row, the locator lines and
    ''' the boxes.
    ''' </summary>
    Public Function Ficha(ByVal Numero As Long, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As clsPedido_Expedicao
        Dim item As clsPedido_Expedicao = Nothing
        Using ds As New DataSet
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("ver_Pedido_Expedicao_Numero", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Numero", Numero)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            ' When the first table has no request, item stays Nothing and the second and third
            ' tables are never read.
            item = getFicha(Of clsPedido_Expedicao)(ds.Tables(0), "")
            If item IsNot Nothing Then
                ' The address and the client are read from the same row as the request. The
                ' prefixes pick out their columns, for example "Moradas_Morada" for the address
                ' key.
                item.Morada = getFicha(Of clsMorada)(ds.Tables(0), "Moradas_")
                item.Cliente = getFicha(Of clsUtilizadores)(ds.Tables(0), "Utilizadores_")

                ' Tables 1 and 2 are read without checking Tables.Count, so this path relies on
                ' the procedure returning all three sets whenever a request is found.
                item.LocalizadorNCaixas = getLista(Of clsLocalizadorNCaixas)(ds.Tables(1), "")
                Dim caixas As List(Of clsCaixa) = getLista(Of clsCaixa)(ds.Tables(2), "")
                ' Boxes are only attached when both lists were mapped. Otherwise every Caixas
                ' property keeps whatever value clsLocalizadorNCaixas gives it on creation.
                If item.LocalizadorNCaixas IsNot Nothing AndAlso caixas IsNot Nothing Then
                    For Each localizador As clsLocalizadorNCaixas In item.LocalizadorNCaixas
                        ' Same matching rule as the lists: Localizador and PedidoCliente must both
                        ' agree, ignoring case.
                        localizador.Caixas = caixas.Where(Function(caixa) caixa.Localizador.ToLower() = localizador.Localizador.ToLower() And caixa.PedidoCliente.ToLower() = localizador.PedidoCliente.ToLower()).ToList()
                    Next
                End If
            End If
        End Using
        Return item
    End Function

    ''' <summary>
    ''' Lists requests for one day, optionally for one client, filtered by state. Each request is
    ''' rebuilt from up to three result sets, grouped by the Pedido_Expedicao column: requests with
    ''' address and client, locator lines, and boxes.
    ''' </summary>
    Public Function Lista(ByVal Estado As enumPedidoExpedicaoEstado, ByVal Dia As DateTime, ByVal Cliente As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of clsPedido_Expedicao)
        Dim result As List(Of clsPedido_Expedicao) = Nothing
        Using ds As New DataSet
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("verPedidosExpedicao", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The enum is turned into three flags. For example, Estado = PorValidar sends
                    ' SemExpedicao False, PorValidar True and Expedidas False. Any other enum
                    ' value sends all three as False.
                    da.SelectCommand.Parameters.AddWithValue("@SemExpedicao", If(Estado = enumPedidoExpedicaoEstado.SemExpedicao, True, False))
                    da.SelectCommand.Parameters.AddWithValue("@PorValidar", If(Estado = enumPedidoExpedicaoEstado.PorValidar, True, False))
                    da.SelectCommand.Parameters.AddWithValue("@Expedidas", If(Estado = enumPedidoExpedicaoEstado.Expedidas, True, False))
                    da.SelectCommand.Parameters.AddWithValue("Data", Dia)
                    ' A null or empty client name is sent as DBNull.
                    da.SelectCommand.Parameters.AddWithValue("Cliente", If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            result = getLista(Of clsPedido_Expedicao)(ds.Tables(0), "")
            If result IsNot Nothing Then
                For Each PedidoExpedicao As clsPedido_Expedicao In result
                    ' Only the rows of this request are taken from the first table, so the
                    ' prefixed address and client columns come from this request's own rows.
                    Dim rows = ds.Tables(0).AsEnumerable().Where(Function(x) CType(x("Pedido_Expedicao"), Guid?) = PedidoExpedicao.Pedido_Expedicao)
                    ' The Count check is required because CopyToDataTable throws
                    ' InvalidOperationException when the sequence is empty.
                    If rows.Count > 0 Then
                        Using dt As DataTable = rows.CopyToDataTable()
                            PedidoExpedicao.Morada = getFicha(Of clsMorada)(dt, "Moradas_")
                            PedidoExpedicao.Cliente = getFicha(Of clsUtilizadores)(dt, "Utilizadores_")
                        End Using
                    End If

                    ' The extra result sets are optional here, unlike in Ficha by Numero. A
                    ' missing or empty set of lines leaves LocalizadorNCaixas as mapped for the
                    ' request, and a missing set of boxes leaves Caixas unset.
                    If ds.Tables.Count > 1 AndAlso ds.Tables(1).Rows.Count > 0 Then
                        rows = ds.Tables(1).AsEnumerable().Where(Function(x) CType(x("Pedido_Expedicao"), Guid?) = PedidoExpedicao.Pedido_Expedicao)
                        If rows.Count > 0 Then
                            Using dt As DataTable = rows.CopyToDataTable()
                                PedidoExpedicao.LocalizadorNCaixas = getLista(Of clsLocalizadorNCaixas)(dt, "")
                            End Using
                        End If
                    End If

                    ' Boxes are first narrowed to this request and then split per locator line
                    ' with the same case-insensitive Localizador and PedidoCliente match used in
                    ' Ficha by Numero.
                    If ds.Tables.Count > 2 AndAlso ds.Tables(2).Rows.Count > 0 Then
                        rows = ds.Tables(2).AsEnumerable().Where(Function(x) CType(x("Pedido_Expedicao"), Guid?) = PedidoExpedicao.Pedido_Expedicao)
                        If rows.Count > 0 Then
                            Using dt As DataTable = rows.CopyToDataTable()
                                Dim caixas As List(Of clsCaixa) = getLista(Of clsCaixa)(dt, "")
                                If PedidoExpedicao.LocalizadorNCaixas IsNot Nothing AndAlso caixas IsNot Nothing Then
                                    For Each localizador As clsLocalizadorNCaixas In PedidoExpedicao.LocalizadorNCaixas
                                        ' Because of the match on both fields, a box with
                                        ' Localizador "AB1" and PedidoCliente "" lands only on a
                                        ' line whose two values are "ab1" and "" in any letter
                                        ' case.
                                        localizador.Caixas = caixas.Where(Function(caixa) caixa.Localizador.ToLower() = localizador.Localizador.ToLower() And caixa.PedidoCliente.ToLower() = localizador.PedidoCliente.ToLower()).ToList()
                                    Next
                                End If
                            End Using
                        End If
                    End If
                Next
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Same loading and grouping as the single-day overload, but over a period: DataInicio and
    ''' Datafim go to verPedidosExpedicaoDatas in place of one Data parameter.
    ''' </summary>
    Public Function Lista(ByVal Estado As enumPedidoExpedicaoEstado, ByVal DataInicio As DateTime, ByVal Datafim As DateTime, ByVal Cliente As String, Optional ByRef conn As SqlConnection = Nothing, Optional ByRef trans As SqlTransaction = Nothing) As List(Of clsPedido_Expedicao)
        Dim result As List(Of clsPedido_Expedicao)
        Using ds As New DataSet
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("verPedidosExpedicaoDatas", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@SemExpedicao", If(Estado = enumPedidoExpedicaoEstado.SemExpedicao, True, False))
                    da.SelectCommand.Parameters.AddWithValue("@PorValidar", If(Estado = enumPedidoExpedicaoEstado.PorValidar, True, False))
                    da.SelectCommand.Parameters.AddWithValue("@Expedidas", If(Estado = enumPedidoExpedicaoEstado.Expedidas, True, False))
                    da.SelectCommand.Parameters.AddWithValue("DataInicio", DataInicio)
                    da.SelectCommand.Parameters.AddWithValue("Datafim", Datafim)
                    da.SelectCommand.Parameters.AddWithValue("Cliente", If(Not String.IsNullOrEmpty(Cliente), Cliente, DBNull.Value))
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            result = getLista(Of clsPedido_Expedicao)(ds.Tables(0), "")
            If result IsNot Nothing Then
                For Each PedidoExpedicao As clsPedido_Expedicao In result
                    Dim rows = ds.Tables(0).AsEnumerable().Where(Function(x) CType(x("Pedido_Expedicao"), Guid?) = PedidoExpedicao.Pedido_Expedicao)
                    If rows.Count > 0 Then
                        Using dt As DataTable = rows.CopyToDataTable()
                            PedidoExpedicao.Morada = getFicha(Of clsMorada)(dt, "Moradas_")
                            PedidoExpedicao.Cliente = getFicha(Of clsUtilizadores)(dt, "Utilizadores_")
                        End Using
                    End If

                    If ds.Tables.Count > 1 AndAlso ds.Tables(1).Rows.Count > 0 Then
                        rows = ds.Tables(1).AsEnumerable().Where(Function(x) CType(x("Pedido_Expedicao"), Guid?) = PedidoExpedicao.Pedido_Expedicao)
                        If rows.Count > 0 Then
                            Using dt As DataTable = rows.CopyToDataTable()
                                PedidoExpedicao.LocalizadorNCaixas = getLista(Of clsLocalizadorNCaixas)(dt, "")
                            End Using
                        End If
                    End If

                    If ds.Tables.Count > 2 AndAlso ds.Tables(2).Rows.Count > 0 Then
                        rows = ds.Tables(2).AsEnumerable().Where(Function(x) CType(x("Pedido_Expedicao"), Guid?) = PedidoExpedicao.Pedido_Expedicao)
                        If rows.Count > 0 Then
                            Using dt As DataTable = rows.CopyToDataTable()
                                Dim caixas As List(Of clsCaixa) = getLista(Of clsCaixa)(dt, "")
                                If PedidoExpedicao.LocalizadorNCaixas IsNot Nothing AndAlso caixas IsNot Nothing Then
                                    For Each localizador As clsLocalizadorNCaixas In PedidoExpedicao.LocalizadorNCaixas
                                        localizador.Caixas = caixas.Where(Function(caixa) caixa.Localizador.ToLower() = localizador.Localizador.ToLower() And caixa.PedidoCliente.ToLower() = localizador.PedidoCliente.ToLower()).ToList()
                                    Next
                                End If
                            End Using
                        End If
                    End If
                Next
            End If
        End Using
        Return result
    End Function


    ''' <summary>
    ''' Returns the raw DataSet from PedidoExpedicaoReport without mapping it, with every result set
    ''' the procedure produces, so a report can bind to it directly. The caller owns the DataSet.
    ''' </summary>
    Public Function Report(ByVal Pedido_Expedicao As Guid) As DataSet
        Dim result As New DataSet
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using da As SqlDataAdapter = New SqlDataAdapter("PedidoExpedicaoReport", cnn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@Pedido_Expedicao", Pedido_Expedicao)
                da.Fill(result)
                cnn.Close()
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Registers a scanned barcode as a box of the request under the given waybill and returns the
    ''' resulting box. It returns Nothing when the procedure yields no row.
    ''' </summary>
    Public Function RegistarCaixa(ByVal PedidoExpedicao As Guid, ByVal Barcode As String, ByVal Carta_Porte As String) As clsCaixa
        Dim caixaGuid As Guid?
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using command As SqlCommand = New SqlCommand("RegistarPedidoExpedicaoCaixa", cnn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@Pedido_Expedicao", PedidoExpedicao)
                command.Parameters.AddWithValue("@Barcode", Barcode)
                command.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                ' ExecuteScalar returns Nothing when there is no row, and CType turns that into a
                ' Guid? without a value, which takes the Nothing branch below.
                caixaGuid = CType(command.ExecuteScalar(), Guid?)
                cnn.Close()
            End Using
        End Using
        If Not caixaGuid.HasValue Then
            Return Nothing
        Else
            ' The box is loaded through dalCaixas after this method's connection has been
            ' disposed, so the read runs on its own connection.
            Return dalCaixas.GetInstance().Ficha(caixaGuid.Value)
        End If
    End Function

    ''' <summary>
    ''' Links a request to a waybill using the caller's open connection and transaction. Nothing
    ''' here opens, commits or closes, so the caller decides when the change becomes permanent and
    ''' must keep the connection open until then.
    ''' </summary>
    Public Sub RegistarExpedicao(ByVal PedidoExpedicao As Guid, ByVal Carta_Porte As Guid, cnn As SqlConnection, trans As SqlTransaction)
        Using command As SqlCommand = New SqlCommand("RegistarPedidoExpedicaoCartaPorte", cnn, trans)
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.AddWithValue("@Pedido_Expedicao", PedidoExpedicao)
            command.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the count from NumeroPedidosSemExpedicao. When the scalar converts to text that is
    ''' not an integer, including an empty result, TryParse leaves count at 0.
    ''' </summary>
    Public Function NumeroPedidosSemExpedicao() As Integer
        Dim count As Integer = 0
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using command As SqlCommand = New SqlCommand("NumeroPedidosSemExpedicao", cnn)
                command.CommandType = CommandType.StoredProcedure
                ' CStr turns a missing scalar (Nothing) into an empty string, which TryParse
                ' rejects, so the method returns 0 instead of throwing.
                Integer.TryParse(CStr(command.ExecuteScalar()), count)
                cnn.Close()
            End Using
        End Using
        Return count
    End Function

    ''' <summary>
    ''' Maps the rows from getPedidosExpedicaoNotSend for one client into
    ''' PedidosExpedicaoCartaPorteCaixas objects using unprefixed column names.
    ''' </summary>
    Public Function getPedidosExpedicaoNotSend(ByVal Cliente As String) As List(Of PedidosExpedicaoCartaPorteCaixas)
        Dim result As New List(Of PedidosExpedicaoCartaPorteCaixas)
        Using ds As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getPedidosExpedicaoNotSend", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            If ds IsNot Nothing Then
                result = getLista(Of PedidosExpedicaoCartaPorteCaixas)(ds, "")
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Sends one client's request GUIDs as one XML string to setPedidosExpedicaoSendData, in a
    ''' single call for the whole list.
    ''' </summary>
    Public Sub setPedidosExpedicaoSendData(ByVal Cliente As String, ByVal PedidosExpedicao As List(Of Guid))
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using command As SqlCommand = New SqlCommand("setPedidosExpedicaoSendData", cnn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@Cliente", Cliente)
                ' Duplicates are removed after each GUID is converted to text. For GUIDs a and b
                ' the parameter is
                ' "<PedidosExpedicao><PedidoExpedicao>a</PedidoExpedicao><PedidoExpedicao>b</PedidoExpedicao></PedidosExpedicao>".
                ' An empty list still produces one empty PedidoExpedicao element.
                command.Parameters.AddWithValue("@PedidosExpedicao", "<PedidosExpedicao><PedidoExpedicao>" & String.Join("</PedidoExpedicao><PedidoExpedicao>", PedidosExpedicao.Select(Function(x) Convert.ToString(x)).Distinct().ToArray()) & "</PedidoExpedicao></PedidosExpedicao>")
                command.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Maps the rows from getEstadosNotSend for one client into PedidoExpedicaoEstado objects.
    ''' </summary>
    Public Function getEstadosNotSend(ByVal Cliente As String) As List(Of PedidoExpedicaoEstado)
        Dim result As New List(Of PedidoExpedicaoEstado)
        Using ds As New DataTable
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("getEstadosNotSend", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            If ds IsNot Nothing Then
                result = getLista(Of PedidoExpedicaoEstado)(ds, "")
            End If
        End Using
        Return result

    End Function
    ''' <summary>
    ''' Sends the IDs of the given states as one XML string to setEstadosSendData. Unlike the
    ''' request version, no client is passed and duplicates are kept.
    ''' </summary>
    Public Sub setEstadosSendData(ByVal Estados As List(Of PedidoExpedicaoEstado))
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using command As SqlCommand = New SqlCommand("setEstadosSendData", cnn)
                command.CommandType = CommandType.StoredProcedure
                ' For IDs 5 and 7 the parameter is
                ' "<Estados><Estado>5</Estado><Estado>7</Estado></Estados>". Each ID is written as
                ' its default text.
                command.Parameters.AddWithValue("@Estados", "<Estados><Estado>" & String.Join("</Estado><Estado>", Estados.Select(Function(x) x.ID).ToArray()) & "</Estado></Estados>")
                command.ExecuteNonQuery()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns one client's request history for a period, each request with its boxes. It returns
    ''' Nothing when the first result set does not map to a list. The procedure must return the
    ''' requests first and the boxes, which carry a Pedido_Expedicao column, second.
    ''' </summary>
    Public Function Historico(ByVal Cliente As String, ByVal Inicio As DateTime, ByVal Fim As DateTime, ByVal Empresa As String, ByVal Servicos As List(Of String)) As List(Of PedidoExpedicaoHistorico)
        Using ds As New DataSet()
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("PedidosExpedicaoClienteHistorico", cnn)
                    Dim Servicos_Cod As String = ""
                    ' Service codes are wrapped in XML only when the list has entries, for example
                    ' "<Servicos><Servico>A</Servico><Servico>B</Servico></Servicos>" for A and B.
                    ' A null or empty list leaves the code as an empty string, which then goes
                    ' through NullValueDB like Empresa.
                    If Servicos IsNot Nothing AndAlso Servicos.Count > 0 Then
                        Servicos_Cod = "<Servicos><Servico>" & String.Join("</Servico><Servico>", Servicos.ToArray()) & "</Servico></Servicos>"
                    End If
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Cliente", Cliente)
                    da.SelectCommand.Parameters.AddWithValue("@Inicio", Inicio)
                    da.SelectCommand.Parameters.AddWithValue("@Fim", Fim)
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", DALConn.NullValueDB(Empresa))
                    da.SelectCommand.Parameters.AddWithValue("@Servico", DALConn.NullValueDB(Servicos_Cod))
                    da.Fill(ds)
                    cnn.Close()
                End Using
            End Using
            If ds IsNot Nothing Then
                ' The requests come from the first table, and each request's boxes are then
                ' filtered out of the second table.
                Dim ListaExpedicoes As List(Of PedidoExpedicaoHistorico) = getLista(Of PedidoExpedicaoHistorico)(ds.Tables(0), "")
                If ListaExpedicoes IsNot Nothing Then
                    ' A request with no matching row in the second result set gets an empty list.
                    ' The filter compares the column against the GUID in its hyphenated text form.
                    ListaExpedicoes.ForEach(Sub(Pedido) Pedido.Caixas = getLista(Of clsCaixa)(New DataView(ds.Tables(1), $"Pedido_Expedicao = '{Pedido.Pedido_Expedicao}'", "", DataViewRowState.CurrentRows).ToTable(), ""))
                    Return ListaExpedicoes
                End If
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the Numero of the client's request with the given reference. The result is 0 when
    ''' the scalar is missing or does not parse as a 64-bit integer.
    ''' </summary>
    Public Function getPedidoExpedicaoReferencia(ByVal Cliente As String, ByVal Referencia As String) As Int64
        Dim result As Int64 = 0
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using command As SqlCommand = New SqlCommand("getPedidoExpedicaoReferencia", cnn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@Cliente", Cliente)
                command.Parameters.AddWithValue("@Referencia", Referencia)
                ' The scalar is converted to text and parsed, so any numeric column type the
                ' procedure returns ends up as Int64.
                Int64.TryParse(CStr(command.ExecuteScalar()), result)
                command.ExecuteScalar()
                cnn.Close()
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the next code from getPedidoExpedicaoNextCod by converting its scalar to Int64.
    ''' </summary>
    Public Function NextCode() As Int64
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using command As SqlCommand = New SqlCommand("getPedidoExpedicaoNextCod", cnn)
                command.CommandType = CommandType.StoredProcedure
                ' Returning from inside the Using blocks still disposes the command and the
                ' connection.
                Return CType(command.ExecuteScalar, Int64)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Calls FinalizarPedidosExpedicaoIncompletos for one request, recording the operator. The
    ''' connection closes when the Using block disposes it.
    ''' </summary>
    Public Sub Finalizar(ByVal PedidoExpedicao As Guid, ByVal Operador As String)
        Using cnn As New SqlConnection(DALConn.StringCnn)
            cnn.Open()
            Using command As SqlCommand = New SqlCommand("FinalizarPedidosExpedicaoIncompletos", cnn)
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@Pedido_Expedicao", PedidoExpedicao)
                command.Parameters.AddWithValue("@Operador", Operador)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates requests automatically from a single serialized request object. The return value
    ''' lists the GUIDs of the created requests and the errors reported by the procedure.
    ''' </summary>
    Public Function InserirPedidoExpedicaoAutomatico(umPedido As PedidoExpedicaoAutomatico) As PedidoExpedicaoAutomaticoReturn
        Dim result As New PedidoExpedicaoAutomaticoReturn
        Using ds As New DataSet
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using da As SqlDataAdapter = New SqlDataAdapter("InserirPedidoExpedicaoAutomatico", cnn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The whole request travels as one text parameter built by
                    ' TextFormatHelper.SerializeObject, so the procedure must parse that format.
                    da.SelectCommand.Parameters.AddWithValue("@umPedido", TextFormatHelper.SerializeObject(Of PedidoExpedicaoAutomatico)(umPedido))
                    da.Fill(ds)
                End Using
            End Using
            ' The first result set must hold a Pedido_Expedicao column. Each value is read as text
            ' and parsed with New Guid, so a DBNull there would fail the parse. The second result
            ' set maps to the error list.
            result.Pedidos = ds.Tables(0).Rows.Cast(Of Object)().Select(Function(x) New Guid(x("Pedido_Expedicao").ToString())).ToList()
            result.Erros = getLista(Of PedidoExpedicaoAutomaticoErros)(ds.Tables(1), "")
        End Using
        Return result
    End Function

End Class
End Namespace
