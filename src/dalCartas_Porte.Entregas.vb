' Reads consignment notes and courier delivery lists from the database through stored procedures
' and turns them into typed lists. Lista walks a data reader row by row and copies each named
' column into a clsCartas_Porte by hand, turning database nulls into Nothing. The three delivery
' methods share one pattern: they open a SqlConnection from DALConn.StringCnn, fill a DataSet or
' DataTable with a SqlDataAdapter, and pass the table to getLista to build the list. No state is
' kept between calls, so the methods can be called in any order.
Imports Classes
Imports System.Data.SqlClient
Imports Transportes
Imports VistaDB

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Returns one clsCartas_Porte per row of ver_Cartas_Porte, in the order the reader yields
    ''' them. If there are no rows, or the reader is Nothing, the result is an empty list and never
    ''' Nothing.
    ''' </summary>
    Public Function Lista() As List(Of clsCartas_Porte)
        Dim res As New List(Of clsCartas_Porte)
        ' The Using block disposes the reader when the loop ends or a read throws. The Nothing
        ' check lets the method cope with ExecuteReader returning no reader.
        Using dr As IDataReader = DALConn.defaultDB.ExecuteReader("ver_Cartas_Porte")
            If Not dr Is Nothing Then
                While dr.Read
                    Dim ent As New clsCartas_Porte
                    ' Every column uses the same IIf pattern. IIf evaluates both branches before
                    ' choosing, so dr.Item is read twice per column. It returns Object, so each
                    ' assignment relies on implicit conversion to the property type. If a property
                    ' has a value type, a DBNull column becomes that type's default, for example 0
                    ' or False, rather than an empty value.
                    ent.ID = IIf(dr.Item("ID") Is DBNull.Value, Nothing, dr.Item("ID"))
                    ent.Carta_Porte = IIf(dr.Item("Carta_Porte") Is DBNull.Value, Nothing, dr.Item("Carta_Porte"))
                    ent.Serie = IIf(dr.Item("Serie") Is DBNull.Value, Nothing, dr.Item("Serie"))
                    ent.Utilizador = IIf(dr.Item("Utilizador") Is DBNull.Value, Nothing, dr.Item("Utilizador"))
                    ent.Cliente = IIf(dr.Item("Cliente") Is DBNull.Value, Nothing, dr.Item("Cliente"))
                    ent.Servico = IIf(dr.Item("Servico") Is DBNull.Value, Nothing, dr.Item("Servico"))
                    ent.De = IIf(dr.Item("De") Is DBNull.Value, Nothing, dr.Item("De"))
                    ent.NomeRemetente = IIf(dr.Item("NomeRemetente") Is DBNull.Value, Nothing, dr.Item("NomeRemetente"))
                    ent.TelefoneRemetente = IIf(dr.Item("TelefoneRemetente") Is DBNull.Value, Nothing, dr.Item("TelefoneRemetente"))
                    ent.Morada1Remetente = IIf(dr.Item("Morada1Remetente") Is DBNull.Value, Nothing, dr.Item("Morada1Remetente"))
                    ent.Morada2Remetente = IIf(dr.Item("Morada2Remetente") Is DBNull.Value, Nothing, dr.Item("Morada2Remetente"))
                    ent.CodigoPostalRemetente = IIf(dr.Item("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr.Item("CodigoPostalRemetente"))
                    ent.CidadeRemetente = IIf(dr.Item("CidadeRemetente") Is DBNull.Value, Nothing, dr.Item("CidadeRemetente"))
                    ent.PaisRemetente = IIf(dr.Item("PaisRemetente") Is DBNull.Value, Nothing, dr.Item("PaisRemetente"))
                    ent.USA_EstadoRemetente = IIf(dr.Item("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr.Item("USA_EstadoRemetente"))
                    ent.Para = IIf(dr.Item("Para") Is DBNull.Value, Nothing, dr.Item("Para"))
                    ent.NomeDestinatario = IIf(dr.Item("NomeDestinatario") Is DBNull.Value, Nothing, dr.Item("NomeDestinatario"))
                    ent.TelefoneDestinatario = IIf(dr.Item("TelefoneDestinatario") Is DBNull.Value, Nothing, dr.Item("TelefoneDestinatario"))
                    ent.Morada1Destinatario = IIf(dr.Item("Morada1Destinatario") Is DBNull.Value, Nothing, dr.Item("Morada1Destinatario"))
                    ent.Morada2Destinatario = IIf(dr.Item("Morada2Destinatario") Is DBNull.Value, Nothing, dr.Item("Morada2Destinatario"))
                    ent.CodigoPostalDestinatario = IIf(dr.Item("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr.Item("CodigoPostalDestinatario"))
                    ent.CidadeDestinatario = IIf(dr.Item("CidadeDestinatario") Is DBNull.Value, Nothing, dr.Item("CidadeDestinatario"))
                    ent.PaisDestinatario = IIf(dr.Item("PaisDestinatario") Is DBNull.Value, Nothing, dr.Item("PaisDestinatario"))
                    ent.USA_EstadoDestinatario = IIf(dr.Item("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr.Item("USA_EstadoDestinatario"))
                    ent.Tipo_Destinatario = IIf(dr.Item("Tipo_Destinatario") Is DBNull.Value, Nothing, dr.Item("Tipo_Destinatario"))
                    ent.Contra_Reembolso = IIf(dr.Item("Contra_Reembolso") Is DBNull.Value, Nothing, dr.Item("Contra_Reembolso"))
                    ent.Valor = IIf(dr.Item("Valor") Is DBNull.Value, Nothing, dr.Item("Valor"))
                    ent.Contra_Reembolso_Valor = IIf(dr.Item("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dr.Item("Contra_Reembolso_Valor"))
                    ent.Contra_Reembolso_Percentagem = IIf(dr.Item("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dr.Item("Contra_Reembolso_Percentagem"))
                    ent.paga_observacoes = IIf(dr.Item("paga_observacoes") Is DBNull.Value, Nothing, dr.Item("paga_observacoes"))
                    ent.Empresa_Externa = IIf(dr.Item("Empresa_Externa") Is DBNull.Value, Nothing, dr.Item("Empresa_Externa"))
                    ent.Num_Carta_Porte_Ext = IIf(dr.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr.Item("Num_Carta_Porte_Ext"))
                    ent.Servico_Ext = IIf(dr.Item("Servico_Ext") Is DBNull.Value, Nothing, dr.Item("Servico_Ext"))
                    ent.Total_Pacotes = IIf(dr.Item("Total_Pacotes") Is DBNull.Value, Nothing, dr.Item("Total_Pacotes"))
                    ent.Total_Kgs = IIf(dr.Item("Total_Kgs") Is DBNull.Value, Nothing, dr.Item("Total_Kgs"))
                    ent.Relacao = IIf(dr.Item("Relacao") Is DBNull.Value, Nothing, dr.Item("Relacao"))
                    ent.Taxa_Combustivel = IIf(dr.Item("Taxa_Combustivel") Is DBNull.Value, Nothing, dr.Item("Taxa_Combustivel"))
                    ent.Taxa_Combustivel_Desconto = IIf(dr.Item("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dr.Item("Taxa_Combustivel_Desconto"))
                    ent.Total = IIf(dr.Item("Total") Is DBNull.Value, Nothing, dr.Item("Total"))
                    ' As with the other columns, a null Data becomes Nothing. If the property is a
                    ' Date, that gives Date.MinValue and not a missing date, which code reading
                    ' ent.Data has to allow for.
                    ent.Data = IIf(dr.Item("Data") Is DBNull.Value, Nothing, dr.Item("Data"))
                    ent.Estado = IIf(dr.Item("Estado") Is DBNull.Value, Nothing, dr.Item("Estado"))
                    ent.Hora_Fecho = IIf(dr.Item("Hora_Fecho") Is DBNull.Value, Nothing, dr.Item("Hora_Fecho"))
                    ent.validacao = IIf(dr.Item("validacao") Is DBNull.Value, Nothing, dr.Item("validacao"))
                    ent.Tipo = IIf(dr.Item("Tipo") Is DBNull.Value, Nothing, dr.Item("Tipo"))
                    ent.Pri_NumDoc = IIf(dr.Item("Pri_NumDoc") Is DBNull.Value, Nothing, dr.Item("Pri_NumDoc"))
                    ent.Pri_TipoDoc = IIf(dr.Item("Pri_TipoDoc") Is DBNull.Value, Nothing, dr.Item("Pri_TipoDoc"))
                    ent.Pri_Serie = IIf(dr.Item("Pri_Serie") Is DBNull.Value, Nothing, dr.Item("Pri_Serie"))
                    ent.Pri_Filial = IIf(dr.Item("Pri_Filial") Is DBNull.Value, Nothing, dr.Item("Pri_Filial"))
                    ent.Filial = IIf(dr.Item("Filial") Is DBNull.Value, Nothing, dr.Item("Filial"))
                    ent.Tipo_Pacote = IIf(dr.Item("Tipo_Pacote") Is DBNull.Value, Nothing, dr.Item("Tipo_Pacote"))
                    ent.Pedido_Documento = IIf(dr.Item("Pedido_Documento") Is DBNull.Value, Nothing, dr.Item("Pedido_Documento"))
                    ent.Pedido_Documento_Observacoes = IIf(dr.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr.Item("Pedido_Documento_Observacoes"))
                    ent.Forma_Irregular = IIf(dr.Item("Forma_Irregular") Is DBNull.Value, Nothing, dr.Item("Forma_Irregular"))
                    ent.Valor_Forma_Irregular = IIf(dr.Item("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dr.Item("Valor_Forma_Irregular"))
                    ent.Seguro = IIf(dr.Item("Seguro") Is DBNull.Value, Nothing, dr.Item("Seguro"))
                    ent.Valor_Mercadoria = IIf(dr.Item("Valor_Mercadoria") Is DBNull.Value, Nothing, dr.Item("Valor_Mercadoria"))
                    ent.Seguro_Valor = IIf(dr.Item("Seguro_Valor") Is DBNull.Value, Nothing, dr.Item("Seguro_Valor"))
                    ent.Seguro_Desconto = IIf(dr.Item("Seguro_Desconto") Is DBNull.Value, Nothing, dr.Item("Seguro_Desconto"))
                    ent.Recolha_Entrega = IIf(dr.Item("Recolha_Entrega") Is DBNull.Value, Nothing, dr.Item("Recolha_Entrega"))
                    ent.Recolha_Pacotes = IIf(dr.Item("Recolha_Pacotes") Is DBNull.Value, Nothing, dr.Item("Recolha_Pacotes"))
                    ent.Servico_Ext = IIf(dr.Item("Servico_Ext") Is DBNull.Value, Nothing, dr.Item("Servico_Ext"))
                    ' A new entity is created for each row, so the objects in the list never share
                    ' state.
                    res.Add(ent)
                End While
            End If
        End Using
        Return res
    End Function

    Public Function ListaEntregasCOD(ByVal Estafeta As String, ByVal Data As Date) As List(Of clsEstafetasEntregasCOD)
        Dim res As New List(Of clsEstafetasEntregasCOD)
        ' The DataSet is only needed while getLista reads from it, so it is disposed once the list
        ' has been built.
        Using ds As New DataSet
            Using conn As New SqlConnection(DALConn.StringCnn)
                ' The connection is opened before Fill. The adapter leaves an already open
                ' connection open, which is why it is closed explicitly after Fill; the Using
                ' block would also close it on error.
                conn.Open()
                Using Adap = New SqlDataAdapter("getEstafetaEntregasCOD", conn)
                    Adap.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' AddWithValue infers the SQL parameter type from the .NET value, so @Estafeta
                    ' is sent as a string and @Data as a date and time, including any time part of
                    ' Data.
                    Adap.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    Adap.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    ' Fill adds one table per result set the procedure returns, and only Tables(0)
                    ' is read below. The procedure must return at least one result set, or
                    ' Tables(0) throws.
                    Adap.Fill(ds)
                    conn.Close()
                End Using
            End Using
            ' The empty list created at the start is replaced by what getLista returns for the
            ' first table.
            res = getLista(Of clsEstafetasEntregasCOD)(ds.Tables(0), "")
        End Using
        Return res
    End Function

    Public Function ListaEntregasCODTodos(ByVal Data As Date) As List(Of clsEstafetasEntregasCOD)
        Dim res As New List(Of clsEstafetasEntregasCOD)
        Using ds As New DataSet
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using Adap = New SqlDataAdapter("getEstafetaEntregasCODTodos", conn)
                    Adap.SelectCommand.CommandType = CommandType.StoredProcedure
                    Adap.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    Adap.Fill(ds)
                    conn.Close()
                End Using
            End Using
            ' As above, only the first result set is used, and the list comes from getLista.
            res = getLista(Of clsEstafetasEntregasCOD)(ds.Tables(0), "")
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Lists all deliveries for one courier on one date from getEstafetaEntregasTodasDia. Unlike
    ''' the COD methods, it fills a single DataTable directly and does not use a DataSet.
    ''' </summary>
    Public Function ListaEntregasEstafeta(ByVal Estafeta As String, ByVal Data As Date) As List(Of clsEntregasEstafeta)
        ' res starts unassigned because its only value comes from getLista further down.
        Dim res As List(Of clsEntregasEstafeta)
        Using dt As New DataTable
            Using conn As New SqlConnection(DALConn.StringCnn)
                conn.Open()
                Using Adap = New SqlDataAdapter("getEstafetaEntregasTodasDia", conn)
                    Adap.SelectCommand.CommandType = CommandType.StoredProcedure
                    Adap.SelectCommand.Parameters.AddWithValue("@Estafeta", Estafeta)
                    Adap.SelectCommand.Parameters.AddWithValue("@Data", Data)
                    ' Filling a DataTable keeps only the first result set. There is no explicit
                    ' Close here; disposing the connection at the end of the Using block closes
                    ' it.
                    Adap.Fill(dt)
                End Using
            End Using
            ' The DataTable outlives the connection, so getLista works on rows already in memory
            ' after the database link is released.
            res = getLista(Of clsEntregasEstafeta)(dt, "")
        End Using
        Return res
    End Function

End Class
