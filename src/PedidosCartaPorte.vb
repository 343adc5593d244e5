' Stores PedidoCartaPorte orders and their two addresses in SQL Server, and reads back pending
' orders, all through stored procedures. Inserir writes the sender address and then the recipient
' address through dalMoradas. It then writes the order row through CarregarADPInserir, and all of
' this runs inside one transaction on one connection. ListaPendentes and ListaPendentesEmErro fill
' a DataTable and turn each row into an order with both addresses using getFicha. RegistarErros
' sends the error text of a batch of orders to the database as one XML parameter.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Classes
Imports Transportes.Global.Common.TextFormat

Public Class PedidosCartaPorte
    Private Shared MinhaInstancia As PedidosCartaPorte
    ''' <summary>
    ''' Creates the shared instance on the first call and returns that same object on every later
    ''' call.
    ''' </summary>
    Public Shared Function GetInstance() As PedidosCartaPorte
        If MinhaInstancia Is Nothing Then
            MinhaInstancia = New PedidosCartaPorte()
        End If
        Return MinhaInstancia
    End Function

    Private Sub CarregarADPInserir(ByRef cnn As SqlConnection, ByRef trans As SqlTransaction, ByVal Pedido As Classes.PedidoCartaPorte)
        Using cmd As New SqlCommand("InserirPedidoCartaPorte", cnn, trans)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@Cliente", Pedido.Cliente)
            cmd.Parameters.AddWithValue("@CartaPorte", Pedido.CartaPorte)
            cmd.Parameters.AddWithValue("@Referencia", NullValueDB(Pedido.Referencia))
            cmd.Parameters.AddWithValue("@Servico", Pedido.Servico)
            cmd.Parameters.AddWithValue("@MoradaRemetente", Pedido.MoradaRemetente.Morada)
            cmd.Parameters.AddWithValue("@MoradaDestinatario", Pedido.MoradaDestinatario.Morada)
            cmd.Parameters.AddWithValue("@COD", Pedido.COD)
            cmd.Parameters.AddWithValue("@DAC", Pedido.DAC)
            cmd.Parameters.AddWithValue("@Observacoes", NullValueDB(Pedido.Observacoes))
            cmd.Parameters.AddWithValue("@TipoPacote", Pedido.TipoPacote)
            cmd.Parameters.AddWithValue("@DescricaoVolumes", Pedido.DescricaoVolumes)
            cmd.Parameters.AddWithValue("@NCaixas", Pedido.NCaixas)
            cmd.Parameters.AddWithValue("@PesoTotal", Pedido.PesoTotal)
            cmd.Parameters.AddWithValue("@Comprimento", Pedido.Comprimento)
            cmd.Parameters.AddWithValue("@Largura", Pedido.Largura)
            cmd.Parameters.AddWithValue("@Altura", Pedido.Altura)

            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Inserts the whole list atomically. One transaction covers every order, and Commit is reached
    ''' only after the last one succeeds. If any insert throws, the Using block disposes the
    ''' uncommitted transaction, which rolls back every address and order written so far. An empty
    ''' list commits an empty transaction.
    ''' </summary>
    Public Sub Inserir(ByVal Lista As System.Collections.Generic.List(Of Classes.PedidoCartaPorte))
        Dim Moradas As dalMoradas = dalMoradas.GetInstance
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using trans As SqlTransaction = cnn.BeginTransaction
                For Each Pedido As Classes.PedidoCartaPorte In Lista
                    ' A fresh Guid is written back into the caller's address object before that
                    ' address is inserted. It stays on the object even if the transaction later
                    ' rolls back.
                    Pedido.MoradaRemetente.Morada = Guid.NewGuid
                    Moradas.Inserir(Pedido.MoradaRemetente, cnn, trans)
                    Pedido.MoradaDestinatario.Morada = Guid.NewGuid
                    Moradas.Inserir(Pedido.MoradaDestinatario, cnn, trans)
                    CarregarADPInserir(cnn, trans, Pedido)
                Next
                trans.Commit()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Single-order form of the list overload, with the same address-then-order sequence and the
    ''' same rollback when a step throws.
    ''' </summary>
    Public Sub Inserir(ByVal Pedido As Classes.PedidoCartaPorte)
        Dim Moradas As dalMoradas = dalMoradas.GetInstance
        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using trans As SqlTransaction = cnn.BeginTransaction
                Pedido.MoradaRemetente.Morada = Guid.NewGuid
                Moradas.Inserir(Pedido.MoradaRemetente, cnn, trans)
                Pedido.MoradaDestinatario.Morada = Guid.NewGuid
                Moradas.Inserir(Pedido.MoradaDestinatario, cnn, trans)
                CarregarADPInserir(cnn, trans, Pedido)
                trans.Commit()
                cnn.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the orders that getPedidoCartaPortePendentes yields. When the procedure returns no
    ''' rows, the result is an empty list rather than Nothing.
    ''' </summary>
    Public Function ListaPendentes() As System.Collections.Generic.List(Of Classes.PedidoCartaPorte)

        Dim res As System.Collections.Generic.List(Of Classes.PedidoCartaPorte) = Nothing
        Using dt As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using ADP As New SqlDataAdapter("getPedidoCartaPortePendentes", cnn)
                    ADP.SelectCommand.CommandType = CommandType.StoredProcedure
                    ADP.Fill(dt)
                End Using
            End Using

            If Not dt Is Nothing Then
                res = New System.Collections.Generic.List(Of Classes.PedidoCartaPorte)
                For Each dr As DataRow In dt.Rows
                    ' Rows for which getFicha returns Nothing are skipped. For each remaining row,
                    ' the same DataRow is read again with MoradaDestinatario and MoradaRemetente
                    ' as the second argument to fill the two addresses.
                    Dim item As Classes.PedidoCartaPorte = getFicha(Of Classes.PedidoCartaPorte)(dr, "")
                    If Not item Is Nothing Then
                        item.MoradaDestinatario = getFicha(Of Classes.clsMorada)(dr, "MoradaDestinatario")
                        item.MoradaRemetente = getFicha(Of Classes.clsMorada)(dr, "MoradaRemetente")
                        res.Add(item)
                    End If
                Next
            End If

        End Using

        Return res
    End Function

    ''' <summary>
    ''' Same row-to-order mapping as ListaPendentes, but reading from
    ''' getPedidoCartaPortePendentesEmErro.
    ''' </summary>
    Public Function ListaPendentesEmErro() As System.Collections.Generic.List(Of Classes.PedidoCartaPorte)

        Dim res As System.Collections.Generic.List(Of Classes.PedidoCartaPorte) = Nothing
        Using dt As New DataTable
            Using cnn As New SqlConnection(StringCnn)
                cnn.Open()
                Using ADP As New SqlDataAdapter("getPedidoCartaPortePendentesEmErro", cnn)
                    ADP.SelectCommand.CommandType = CommandType.StoredProcedure
                    ADP.Fill(dt)
                End Using
            End Using

            If Not dt Is Nothing Then
                res = New System.Collections.Generic.List(Of Classes.PedidoCartaPorte)
                For Each dr As DataRow In dt.Rows
                    Dim item As Classes.PedidoCartaPorte = getFicha(Of Classes.PedidoCartaPorte)(dr, "")
                    If Not item Is Nothing Then
                        item.MoradaDestinatario = getFicha(Of Classes.clsMorada)(dr, "MoradaDestinatario")
                        item.MoradaRemetente = getFicha(Of Classes.clsMorada)(dr, "MoradaRemetente")
                        res.Add(item)
                    End If
                Next
            End If

        End Using

        Return res
    End Function

    ''' <summary>
    ''' Records export errors for a whole batch in a single call, without a transaction.
    ''' </summary>
    Public Sub RegistarErros(ByVal Lista As System.Collections.Generic.List(Of Classes.PedidoCartaPorte))

        Using cnn As New SqlConnection(StringCnn)
            cnn.Open()
            Using Cmd As New SqlCommand("RegistarErrosConvercaoPedidosCartaPorte", cnn)
                Cmd.CommandType = CommandType.StoredProcedure
                ' Each order becomes an ID/ERRO pair, and ErroExportacao is escaped so that
                ' characters such as < and & are written as XML entities. For IDs 5 and 7 with
                ' errors "a<b" and "x", the value is
                ' <PEDIDOS><PEDIDO><ID>5</ID><ERRO>a&lt;b</ERRO></PEDIDO><PEDIDO><ID>7</ID><ERRO>x</ERRO></PEDIDO></PEDIDOS>.
                ' An empty list yields <PEDIDOS><PEDIDO></PEDIDO></PEDIDOS>.
                Cmd.Parameters.AddWithValue("@Erros", "<PEDIDOS><PEDIDO>" & String.Join("</PEDIDO><PEDIDO>", Lista.Select(Function(x) String.Format("<ID>{0}</ID><ERRO>{1}</ERRO>", x.ID, System.Security.SecurityElement.Escape(x.ErroExportacao))).ToArray()) & "</PEDIDO></PEDIDOS>")
                Cmd.ExecuteNonQuery()
            End Using
            cnn.Close()
        End Using

    End Sub
End Class
