' Reads, registers and counts consignment-note records through SQL Server stored procedures, using
' the StringCnn connection string. Ver_Cartas_Porte_Seguro loads the pending rows and turns each
' one into a CartaPorteSeguro. The caller can then mark entries Selecionada and pass the same list
' to Registar_Seguro, which sends the marked ones in one transaction. The two Ver_Cartas_Portes_*
' functions return raw DataTables for one envio ID, and Numero_CP_Espera_Guias returns a single
' count. No state is kept between calls; each method opens, uses and disposes its own connection.
Imports System.Data
Imports VistaDB.Provider
Imports Classes
Imports System.Data.SqlClient

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Calls the parameterless stored procedure and copies each row into a new CartaPorteSeguro, in
    ''' row order. If the procedure returns no rows, the result is an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Function Ver_Cartas_Porte_Seguro() As List(Of CartaPorteSeguro)
        Dim lstCP As New List(Of CartaPorteSeguro)

        Using dt As New DataTable
            Using cn As New SqlConnection(StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("ver_Cartas_Porte_Seguro", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.Fill(dt)
                End Using
                ' The DataTable is disconnected, so the connection is closed before the mapping
                ' loop and stays closed while objects are built.
                cn.Close()
            End Using
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim cp As New CartaPorteSeguro
                    ' Only ID is turned into a String here. The other columns pass through as the
                    ' raw boxed value, and IIf returns Object, so each assignment depends on a
                    ' late-bound conversion to the property's type.
                    cp.ID = IIf(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString())
                    cp.Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                    cp.Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                    cp.Utilizador = IIf(dr("Utilizador") Is DBNull.Value, Nothing, dr("Utilizador"))
                    cp.Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                    cp.Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                    cp.De = IIf(dr("De") Is DBNull.Value, Nothing, dr("De"))
                    cp.NomeRemetente = IIf(dr("NomeRemetente") Is DBNull.Value, Nothing, dr("NomeRemetente"))
                    cp.TelefoneRemetente = IIf(dr("TelefoneRemetente") Is DBNull.Value, Nothing, dr("TelefoneRemetente"))
                    cp.Morada1Remetente = IIf(dr("Morada1Remetente") Is DBNull.Value, Nothing, dr("Morada1Remetente"))
                    cp.Morada2Remetente = IIf(dr("Morada2Remetente") Is DBNull.Value, Nothing, dr("Morada2Remetente"))
                    cp.CodigoPostalRemetente = IIf(dr("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr("CodigoPostalRemetente"))
                    cp.CidadeRemetente = IIf(dr("CidadeRemetente") Is DBNull.Value, Nothing, dr("CidadeRemetente"))
                    cp.PaisRemetente = IIf(dr("PaisRemetente") Is DBNull.Value, Nothing, dr("PaisRemetente"))
                    cp.Para = IIf(dr("Para") Is DBNull.Value, Nothing, dr("Para"))
                    cp.NomeDestinatario = IIf(dr("NomeDestinatario") Is DBNull.Value, Nothing, dr("NomeDestinatario"))
                    cp.TelefoneDestinatario = IIf(dr("TelefoneDestinatario") Is DBNull.Value, Nothing, dr("TelefoneDestinatario"))
                    cp.Morada1Destinatario = IIf(dr("Morada1Destinatario") Is DBNull.Value, Nothing, dr("Morada1Destinatario"))
                    cp.Morada2Destinatario = IIf(dr("Morada2Destinatario") Is DBNull.Value, Nothing, dr("Morada2Destinatario"))
                    cp.CodigoPostalDestinatario = IIf(dr("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr("CodigoPostalDestinatario"))
                    cp.CidadeDestinatario = IIf(dr("CidadeDestinatario") Is DBNull.Value, Nothing, dr("CidadeDestinatario"))
                    cp.PaisDestinatario = IIf(dr("PaisDestinatario") Is DBNull.Value, Nothing, dr("PaisDestinatario"))
                    cp.Tipo_Destinatario = IIf(dr("Tipo_Destinatario") Is DBNull.Value, Nothing, dr("Tipo_Destinatario"))
                    cp.Contra_Reembolso = IIf(dr("Contra_Reembolso") Is DBNull.Value, Nothing, dr("Contra_Reembolso"))
                    cp.Valor = IIf(dr("Valor") Is DBNull.Value, Nothing, dr("Valor"))
                    ' Unlike most columns, a null percentage or fuel discount becomes 0 rather
                    ' than Nothing, so callers always get a number for these.
                    cp.Contra_Reembolso_Percentagem = IIf(dr("Contra_Reembolso_Percentagem") Is DBNull.Value, 0, dr("Contra_Reembolso_Percentagem"))
                    cp.paga_observacoes = IIf(dr("paga_observacoes") Is DBNull.Value, Nothing, dr("paga_observacoes"))
                    cp.Empresa_Externa = IIf(dr("Empresa_Externa") Is DBNull.Value, Nothing, dr("Empresa_Externa"))
                    cp.Num_Carta_Porte_Ext = IIf(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
                    cp.Servico_Ext = IIf(dr("Servico_Ext") Is DBNull.Value, Nothing, dr("Servico_Ext"))
                    cp.Total_Pacotes = IIf(dr("Total_Pacotes") Is DBNull.Value, Nothing, dr("Total_Pacotes"))
                    cp.Total_Kgs = IIf(dr("Total_Kgs") Is DBNull.Value, Nothing, dr("Total_Kgs"))
                    cp.Relacao = IIf(dr("Relacao") Is DBNull.Value, Nothing, dr("Relacao"))
                    cp.Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                    cp.Taxa_Combustivel_Desconto = IIf(dr("Taxa_Combustivel_Desconto") Is DBNull.Value, 0, dr("Taxa_Combustivel_Desconto"))
                    cp.Total = IIf(dr("Total") Is DBNull.Value, Nothing, dr("Total"))
                    cp.Data = IIf(dr("Data") Is DBNull.Value, Nothing, dr("Data"))
                    cp.Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                    cp.Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                    cp.validacao = IIf(dr("Validacao") Is DBNull.Value, Nothing, dr("Validacao"))
                    cp.Pri_NumDoc = IIf(dr("Pri_NumDoc") Is DBNull.Value, Nothing, dr("Pri_NumDoc"))
                    cp.Pri_TipoDoc = IIf(dr("Pri_TipoDoc") Is DBNull.Value, Nothing, dr("Pri_TipoDoc"))
                    cp.Pri_Serie = IIf(dr("Pri_Serie") Is DBNull.Value, Nothing, dr("Pri_Serie"))
                    cp.Pri_Filial = IIf(dr("Pri_Filial") Is DBNull.Value, Nothing, dr("Pri_Filial"))
                    cp.Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                    cp.Pedido_Documento = IIf(dr("Pedido_Documento") Is DBNull.Value, Nothing, dr("Pedido_Documento"))
                    cp.Pedido_Documento_Observacoes = IIf(dr("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr("Pedido_Documento_Observacoes"))
                    ' Flag columns default to False and amount columns default to 0 when null. For
                    ' example, a row with Seguro and Seguro_Valor both null gives Seguro = False
                    ' and Seguro_Valor = 0.
                    cp.Forma_Irregular = IIf(dr("Forma_Irregular") Is DBNull.Value, False, dr("Forma_Irregular"))
                    cp.Valor_Forma_Irregular = IIf(dr("Valor_Forma_Irregular") Is DBNull.Value, 0, dr("Valor_Forma_Irregular"))
                    cp.Seguro = IIf(dr("Seguro") Is DBNull.Value, False, dr("Seguro"))
                    cp.Valor_Mercadoria = IIf(dr("Valor_Mercadoria") Is DBNull.Value, 0, dr("Valor_Mercadoria"))
                    cp.Seguro_Valor = IIf(dr("Seguro_Valor") Is DBNull.Value, 0, dr("Seguro_Valor"))
                    cp.Seguro_Desconto = IIf(dr("Seguro_Desconto") Is DBNull.Value, 0, dr("Seguro_Desconto"))
                    cp.USA_EstadoRemetente = IIf(dr("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr("USA_EstadoRemetente"))
                    cp.USA_EstadoDestinatario = IIf(dr("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr("USA_EstadoDestinatario"))
                    cp.Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, False, dr("Recolha_Entrega"))
                    cp.Recolha_Pacotes = IIf(dr("Recolha_Pacotes") Is DBNull.Value, 0, dr("Recolha_Pacotes"))
                    ' CodigoAT and CentroCustos are read only when the result set contains those
                    ' columns. Otherwise the properties keep whatever value the new object starts
                    ' with, and no error is raised for the missing column.
                    If dr.Table.Columns.Contains("CodigoAT") Then
                        cp.CodigoAT = If(dr("CodigoAT") Is DBNull.Value, Nothing, dr("CodigoAT"))
                    End If
                    If dr.Table.Columns.Contains("CentroCustos") Then
                        cp.CentroCustos = If(dr("CentroCustos") Is DBNull.Value, Nothing, dr("CentroCustos"))
                    End If
                    ' ServicoNome, unlike the two columns above, is read without a Contains check,
                    ' so the result set must include it. The object's property is NomeServico, a
                    ' different name from the column.
                    cp.NomeServico = If(dr("ServicoNome") Is DBNull.Value, Nothing, dr("ServicoNome"))
                    lstCP.Add(cp)
                Next

            End If
        End Using
        Return lstCP
    End Function
    ''' <summary>
    ''' Sends one stored-procedure call per entry whose Selecionada is True and skips the rest. An
    ''' empty list, or one with nothing selected, still opens a transaction and commits it without
    ''' doing any work.
    ''' </summary>
    Public Sub Registar_Seguro(ByVal lstCPs As List(Of Classes.CartaPorteSeguro))


        Using table As New DataTable
            Using cn As New SqlClient.SqlConnection(StringCnn)
                cn.Open()
                ' Every call shares this transaction. If any ExecuteNonQuery throws, Commit is
                ' never reached and the transaction is disposed uncommitted, so none of this
                ' batch's registrations are kept.
                Using transaction As SqlClient.SqlTransaction = cn.BeginTransaction()
                    For Each cp In lstCPs
                        If cp.Selecionada Then
                            ' A new command is created for each selected entry and is tied to both
                            ' the connection and the transaction. A command on this connection
                            ' that is not enlisted in the open transaction would fail.
                            Using cm As New SqlClient.SqlCommand("Registar_Carta_Porte_Seguro", cn, transaction)
                                cm.CommandType = CommandType.StoredProcedure
                                ' Only Carta_Porte, Serie and Interno are sent. AddWithValue works
                                ' out each parameter's SQL type from the .NET value's runtime
                                ' type.
                                cm.Parameters.AddWithValue("@Carta_Porte", cp.Carta_Porte)
                                cm.Parameters.AddWithValue("@Serie", cp.Serie)
                                cm.Parameters.AddWithValue("@Interno", cp.Interno)
                                cm.ExecuteNonQuery()
                            End Using
                        End If
                    Next
                    ' Commit runs once, after the loop, so the batch is all-or-nothing.
                    transaction.Commit()
                End Using
                cn.Close()
            End Using
        End Using

    End Sub
    Public Function Ver_Cartas_Portes_CODs_Cartas(ByVal ID As Guid) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using da As New SqlDataAdapter("Ver_Cartas_Porte_CODs_Registadas_Carta", cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@ID_Envio", ID)
                da.Fill(dt)
            End Using
            cn.Close()
        End Using
        Return dt
    End Function
    ''' <summary>
    ''' Same pattern as the function above, differing only in the stored procedure it calls.
    ''' </summary>
    Public Function Ver_Cartas_Portes_DACs_Cartas(ByVal ID As Guid) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            Using da As New SqlDataAdapter("Ver_Cartas_Porte_DACs_Registadas_Carta", cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.Parameters.AddWithValue("@ID_Envio", ID)
                da.Fill(dt)
            End Using
            cn.Close()
        End Using
        Return dt
    End Function
    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row. It gives Nothing when there are no
    ''' rows and DBNull when that value is null.
    ''' </summary>
    Public Function Numero_CP_Espera_Guias() As Integer
        Dim result As Object
        Using cn As New SqlConnection(StringCnn)
            cn.Open()
            result = Nothing
            Using cmm As New SqlClient.SqlCommand("Ver_Numero_CP_Espera_Guias", cn)
                cmm.CommandType = CommandType.StoredProcedure
                result = cmm.ExecuteScalar()
            End Using


        End Using

        ' IsNumeric is False for both Nothing and DBNull, so those cases return 0. A value such as
        ' 7, or the string "7", is converted implicitly to the Integer return type and returned as
        ' 7.
        If IsNumeric(result) Then
            Return result
        Else
            Return 0
        End If
    End Function
End Class
