' Loads records from SQL Server stored procedures into application objects. Ver_Carta_Porte_N_Ext
' runs one procedure and expects exactly two result sets: it maps the first row of the first set
' to a single clsCarta_Porte_Cliente and the whole second set to that object's Extras.
' Lista_Em_Falta_Verificar_2 runs another procedure and groups its rows by the Cliente column into
' ClientesPorVerificar objects. Each method opens its own connection from DALConn.StringCnn,
' closes it once the DataSet is filled, and does all mapping on the disconnected data, so the two
' methods share no state and can be called in any order.
Imports Classes, System.Configuration
Imports System.Data.SqlClient

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' The result is Nothing unless the procedure returns exactly two result sets and the first has
    ''' at least one row; any rows after the first in that set are ignored.
    ''' </summary>
    Public Function Ver_Carta_Porte_N_Ext(ByVal Empresa As String, ByVal Cartas_Porte As String) As clsCarta_Porte_Cliente
        Dim Carta_Porte As clsCarta_Porte_Cliente = Nothing
        Using Ds As New DataSet
            Using cn As New SqlConnection(DALConn.StringCnn)
                ' The connection is disposed as soon as Fill returns, before any mapping; this
                ' works because the DataSet holds its own copy of the rows.
                cn.Open()
                Using da As New SqlDataAdapter("Ver_Carta_Porte_N_Ext_UPS", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    da.SelectCommand.Parameters.AddWithValue("@Cartas_Porte", Cartas_Porte)
                    ' Fill adds one DataTable per result set in the order the procedure returns
                    ' them, so Tables(0) and Tables(1) follow the order of the SELECT statements
                    ' in the procedure.
                    da.Fill(Ds)
                End Using
            End Using
            If Not Ds Is Nothing Then
                ' A procedure that returns one or three result sets gives Nothing rather than a
                ' partly filled object.
                If Ds.Tables.Count = 2 Then
                    If Ds.Tables(0).Rows.Count > 0 Then
                        Dim dr As DataRow = Ds.Tables(0).Rows(0)
                        Carta_Porte = New clsCarta_Porte_Cliente
                        With Carta_Porte
                            ' IIf always evaluates both branches, so ToString also runs on a null
                            ' ID; DBNull.ToString returns an empty string, so this does not throw.
                            ' Only ID is turned into a string here; the other columns are passed
                            ' as raw column values.
                            .ID = IIf(dr("ID") Is DBNull.Value, Nothing, dr("ID").ToString)
                            ' Each IIf returns Object, and the assignment converts it to the
                            ' property's type at run time. If a property is a non-nullable value
                            ' type, Nothing becomes that type's default, so a null column reads
                            ' the same as zero or an empty date.
                            .Carta_Porte = IIf(dr("Carta_Porte") Is DBNull.Value, Nothing, dr("Carta_Porte"))
                            .Serie = IIf(dr("Serie") Is DBNull.Value, Nothing, dr("Serie"))
                            .Utilizador = IIf(dr("Utilizador") Is DBNull.Value, Nothing, dr("Utilizador"))
                            .Cliente = IIf(dr("Cliente") Is DBNull.Value, Nothing, dr("Cliente"))
                            .Servico = IIf(dr("Servico") Is DBNull.Value, Nothing, dr("Servico"))
                            .De = IIf(dr("De") Is DBNull.Value, Nothing, dr("De"))
                            .NomeRemetente = IIf(dr("NomeRemetente") Is DBNull.Value, Nothing, dr("NomeRemetente"))
                            .TelefoneRemetente = IIf(dr("TelefoneRemetente") Is DBNull.Value, Nothing, dr("TelefoneRemetente"))
                            .Morada1Remetente = IIf(dr("Morada1Remetente") Is DBNull.Value, Nothing, dr("Morada1Remetente"))
                            .Morada2Remetente = IIf(dr("Morada2Remetente") Is DBNull.Value, Nothing, dr("Morada2Remetente"))
                            .CodigoPostalRemetente = IIf(dr("CodigoPostalRemetente") Is DBNull.Value, Nothing, dr("CodigoPostalRemetente"))
                            .CidadeRemetente = IIf(dr("CidadeRemetente") Is DBNull.Value, Nothing, dr("CidadeRemetente"))
                            .PaisRemetente = IIf(dr("PaisRemetente") Is DBNull.Value, Nothing, dr("PaisRemetente"))
                            .USA_EstadoRemetente = IIf(dr("USA_EstadoRemetente") Is DBNull.Value, Nothing, dr("USA_EstadoRemetente"))
                            .Para = IIf(dr("Para") Is DBNull.Value, Nothing, dr("Para"))
                            .NomeDestinatario = IIf(dr("NomeDestinatario") Is DBNull.Value, Nothing, dr("NomeDestinatario"))
                            .TelefoneDestinatario = IIf(dr("TelefoneDestinatario") Is DBNull.Value, Nothing, dr("TelefoneDestinatario"))
                            .Morada1Destinatario = IIf(dr("Morada1Destinatario") Is DBNull.Value, Nothing, dr("Morada1Destinatario"))
                            .Morada2Destinatario = IIf(dr("Morada2Destinatario") Is DBNull.Value, Nothing, dr("Morada2Destinatario"))
                            .CodigoPostalDestinatario = IIf(dr("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dr("CodigoPostalDestinatario"))
                            .CidadeDestinatario = IIf(dr("CidadeDestinatario") Is DBNull.Value, Nothing, dr("CidadeDestinatario"))
                            .PaisDestinatario = IIf(dr("PaisDestinatario") Is DBNull.Value, Nothing, dr("PaisDestinatario"))
                            .USA_EstadoDestinatario = IIf(dr("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dr("USA_EstadoDestinatario"))
                            .Tipo_Destinatario = IIf(dr("Tipo_Destinatario") Is DBNull.Value, Nothing, dr("Tipo_Destinatario"))
                            .Contra_Reembolso = IIf(dr("Contra_Reembolso") Is DBNull.Value, Nothing, dr("Contra_Reembolso"))
                            .Valor = IIf(dr("Valor") Is DBNull.Value, Nothing, dr("Valor"))
                            .Contra_Reembolso_Valor = IIf(dr("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Valor"))
                            .Contra_Reembolso_Percentagem = IIf(dr("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dr("Contra_Reembolso_Percentagem"))
                            .paga_observacoes = IIf(dr("paga_observacoes") Is DBNull.Value, Nothing, dr("paga_observacoes"))
                            .Empresa_Externa = IIf(dr("Empresa_Externa") Is DBNull.Value, Nothing, dr("Empresa_Externa"))
                            .Num_Carta_Porte_Ext = IIf(dr("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dr("Num_Carta_Porte_Ext"))
                            .Servico_Ext = IIf(dr("Servico_Ext") Is DBNull.Value, Nothing, dr("Servico_Ext"))
                            .Total_Pacotes = IIf(dr("Total_Pacotes") Is DBNull.Value, Nothing, dr("Total_Pacotes"))
                            .Total_Kgs = IIf(dr("Total_Kgs") Is DBNull.Value, Nothing, dr("Total_Kgs"))
                            .Relacao = IIf(dr("Relacao") Is DBNull.Value, Nothing, dr("Relacao"))
                            .Taxa_Combustivel = IIf(dr("Taxa_Combustivel") Is DBNull.Value, Nothing, dr("Taxa_Combustivel"))
                            .Taxa_Combustivel_Desconto = IIf(dr("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dr("Taxa_Combustivel_Desconto"))
                            .Total = IIf(dr("Total") Is DBNull.Value, Nothing, dr("Total"))
                            .Data = IIf(dr("Data") Is DBNull.Value, Nothing, dr("Data"))
                            .Estado = IIf(dr("Estado") Is DBNull.Value, Nothing, dr("Estado"))
                            .Hora_Fecho = IIf(dr("Hora_Fecho") Is DBNull.Value, Nothing, dr("Hora_Fecho"))
                            .validacao = IIf(dr("validacao") Is DBNull.Value, Nothing, dr("validacao"))
                            .Tipo = IIf(dr("Tipo") Is DBNull.Value, Nothing, dr("Tipo"))
                            .Pri_NumDoc = IIf(dr("Pri_NumDoc") Is DBNull.Value, Nothing, dr("Pri_NumDoc"))
                            .Pri_TipoDoc = IIf(dr("Pri_TipoDoc") Is DBNull.Value, Nothing, dr("Pri_TipoDoc"))
                            .Pri_Serie = IIf(dr("Pri_Serie") Is DBNull.Value, Nothing, dr("Pri_Serie"))
                            .Pri_Filial = IIf(dr("Pri_Filial") Is DBNull.Value, Nothing, dr("Pri_Filial"))
                            .Tipo_Pacote = IIf(dr("Tipo_Pacote") Is DBNull.Value, Nothing, dr("Tipo_Pacote"))
                            .Pedido_Documento = IIf(dr("Pedido_Documento") Is DBNull.Value, Nothing, dr("Pedido_Documento"))
                            .Pedido_Documento_Observacoes = IIf(dr("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dr("Pedido_Documento_Observacoes"))
                            .Forma_Irregular = IIf(dr("Forma_Irregular") Is DBNull.Value, Nothing, dr("Forma_Irregular"))
                            .Valor_Forma_Irregular = IIf(dr("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dr("Valor_Forma_Irregular"))
                            .Seguro = IIf(dr("Seguro") Is DBNull.Value, Nothing, dr("Seguro"))
                            .Valor_Mercadoria = IIf(dr("Valor_Mercadoria") Is DBNull.Value, Nothing, dr("Valor_Mercadoria"))
                            .Seguro_Valor = IIf(dr("Seguro_Valor") Is DBNull.Value, Nothing, dr("Seguro_Valor"))
                            .Seguro_Desconto = IIf(dr("Seguro_Desconto") Is DBNull.Value, Nothing, dr("Seguro_Desconto"))
                            .Recolha_Entrega = IIf(dr("Recolha_Entrega") Is DBNull.Value, Nothing, dr("Recolha_Entrega"))
                            .Recolha_Pacotes = IIf(dr("Recolha_Pacotes") Is DBNull.Value, Nothing, dr("Recolha_Pacotes"))
                            .Cliente_Nome = IIf(dr("Cliente_Nome") Is DBNull.Value, Nothing, dr("Cliente_Nome"))
                            ' Here the property names differ from the column names
                            ' (Conta_Faturacao, Desconto_Seguro_Nacional,
                            ' Desconto_Seguro_Internacional), so renaming a column in the
                            ' procedure means changing these three lines.
                            .Cliente_Conta_Faturacao = IIf(dr("Conta_Faturacao") Is DBNull.Value, Nothing, dr("Conta_Faturacao"))
                            .Cliente_Seguro_Nacional = IIf(dr("Desconto_Seguro_Nacional") Is DBNull.Value, Nothing, dr("Desconto_Seguro_Nacional"))
                            .Cliente_Seguro_Internacional = IIf(dr("Desconto_Seguro_Internacional") Is DBNull.Value, Nothing, dr("Desconto_Seguro_Internacional"))
                            ' Unlike the columns above, these three manual price columns map a
                            ' null to 0 instead of Nothing.
                            .PrecoManual = IIf(dr("PrecoManual") Is DBNull.Value, 0, dr("PrecoManual"))
                            .PrecoManualFornecedor = IIf(dr("PrecoManualFornecedor") Is DBNull.Value, 0, dr("PrecoManualFornecedor"))
                            ' This line uses the If operator instead of IIf; it evaluates only the
                            ' branch it picks, and the null case still gives 0.
                            .PrecoManualTaxaCombustivel = If(dr("PrecoManualTaxaCombustivel") Is DBNull.Value, 0, dr("PrecoManualTaxaCombustivel"))
                            ' Every row of the second result set goes into Extras; nothing here
                            ' filters those rows by the ID of the record read above.
                            .Extras = getLista(Of CartaPorteExtra)(Ds.Tables(1), "")
                        End With
                    End If
                End If
            End If
        End Using
        ' Errors from Open or Fill are not caught and reach the caller; a Nothing result means
        ' only that the result sets did not have the expected shape.
        Return Carta_Porte
    End Function

    ''' <summary>
    ''' Builds one entry per distinct Cliente value returned by getCartasPortePorValidar, each
    ''' holding that client's rows as CartaPortePorVerificar items.
    ''' </summary>
    Public Function Lista_Em_Falta_Verificar_2(ByVal Empresa As String, ByVal Filial As String, ByVal Dia As Date) As List(Of ClientesPorVerificar)
        Dim lista As New List(Of ClientesPorVerificar)
        Using ds As New DataSet
            Using cn As New SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("getCartasPortePorValidar", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    da.SelectCommand.Parameters.AddWithValue("@Filial", Filial)
                    da.SelectCommand.Parameters.AddWithValue("@Dia", Dia)
                    da.Fill(ds)
                End Using
            End Using
            If Not ds Is Nothing Then
                ' Distinct keeps the order in which each client first appears. The For Each
                ' converts each value to String, so every row needs a non-null Cliente. If the
                ' procedure returns no result set at all, Tables(0) throws.
                For Each Client As String In ds.Tables(0).Rows.Cast(Of Object).Select(Function(x) x("Cliente")).Distinct.ToList
                    ' For each client, the Where rescans every row of the table, so the work grows
                    ' with clients times rows; for example, 3 clients over 30 rows means 90 row
                    ' checks. Data, TotalKgs and TotalPacotes are copied with no null handling, so
                    ' each property must accept whatever the column holds.
                    Dim CP As New ClientesPorVerificar With {
                        .Cliente = Client,
                        .CartasPorte = ds.Tables(0).Rows.Cast(Of Object).Where(Function(xx) xx("Cliente") = Client).Select(Function(x) New CartaPortePorVerificar With {
                            .CartaPorte = x("CartaPorte"),
                            .Data = x("Data"),
                            .TotalKgs = x("TotalKgs"),
                            .TotalPacotes = x("TotalPacotes")
                        }).ToList
                    }
                    ' Reforco is set to True only when the CartaPorte value matches "REFORCO"
                    ' after upper-casing, so "Reforco" and "reforco" also match. Because of the
                    ' ToUpper call, a null CartaPorte would throw here.
                    CP.CartasPorte.ForEach(Sub(x) x.Reforco = x.CartaPorte.ToUpper = "REFORCO")
                    lista.Add(CP)
                Next
            End If
        End Using
        ' When the procedure returns no rows, the caller gets an empty list rather than Nothing.
        Return lista
    End Function

End Class
