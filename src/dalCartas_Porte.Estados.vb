' Reads and changes Carta_Porte records, each identified by a Carta_Porte number plus a Serie,
' through stored procedures. Two access styles are mixed here. Some methods use DALConn.defaultDB
' with typed AddInParameter calls, and others open a SqlConnection from DALConn.StringCnn and use
' AddWithValue. Every public method wraps exactly one procedure, builds and disposes its own
' command, and shares no state with the others, so calls can be made in any order. The private
' loader turns a three-table DataSet into clsCartas_Porte objects and attaches their packages and
' extras by matching the Carta_Porte and Serie keys.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase


    ''' <summary>
    ''' Builds the object list from a DataSet laid out in a fixed order: table 0 holds one row per
    ''' Carta_Porte, table 1 holds package rows and table 2 holds extra-charge rows. The methods in
    ''' this part never call it, and it has no declared return type, so the List is handed back as
    ''' Object.
    ''' </summary>
    Private Function ListaFaturacaoCarregarDados(Dados As DataSet)

        ' The list is created before the table check, so the method returns an empty list rather
        ' than Nothing when the input is unusable.
        Dim Resultado As New List(Of clsCartas_Porte)

        ' A Nothing DataSet, or one whose table count is anything other than exactly three (for
        ' example 2 or 4), is skipped silently instead of raising an error.
        If Not Dados Is Nothing AndAlso Dados.Tables.Count = 3 Then
            ''''''' CPORTES
            For Each l As DataRow In Dados.Tables(0).Rows
                Dim o As New clsCartas_Porte

                ' Only ID is turned into a String. Every other column is assigned as a raw Object
                ' and converted late-bound to the property's type. A DBNull column becomes
                ' Nothing, which a value-typed property stores as its default (0, False or
                ' Date.MinValue).
                o.ID = If(l("ID") Is DBNull.Value, Nothing, l("ID").ToString)
                o.Carta_Porte = If(l("Carta_Porte") Is DBNull.Value, Nothing, l("Carta_Porte"))
                o.Serie = If(l("Serie") Is DBNull.Value, Nothing, l("Serie"))
                o.Utilizador = If(l("Utilizador") Is DBNull.Value, Nothing, l("Utilizador"))
                o.Cliente = If(l("Cliente") Is DBNull.Value, Nothing, l("Cliente"))
                o.Servico = If(l("Servico") Is DBNull.Value, Nothing, l("Servico"))
                o.De = If(l("De") Is DBNull.Value, Nothing, l("De"))
                o.NomeRemetente = If(l("NomeRemetente") Is DBNull.Value, Nothing, l("NomeRemetente"))
                o.TelefoneRemetente = If(l("TelefoneRemetente") Is DBNull.Value, Nothing, l("TelefoneRemetente"))
                o.Morada1Remetente = If(l("Morada1Remetente") Is DBNull.Value, Nothing, l("Morada1Remetente"))
                o.Morada2Remetente = If(l("Morada2Remetente") Is DBNull.Value, Nothing, l("Morada2Remetente"))
                o.CodigoPostalRemetente = If(l("CodigoPostalRemetente") Is DBNull.Value, Nothing, l("CodigoPostalRemetente"))
                o.CidadeRemetente = If(l("CidadeRemetente") Is DBNull.Value, Nothing, l("CidadeRemetente"))
                o.PaisRemetente = If(l("PaisRemetente") Is DBNull.Value, Nothing, l("PaisRemetente"))
                o.USA_EstadoRemetente = If(l("USA_EstadoRemetente") Is DBNull.Value, Nothing, l("USA_EstadoRemetente"))
                o.Para = If(l("Para") Is DBNull.Value, Nothing, l("Para"))
                o.NomeDestinatario = If(l("NomeDestinatario") Is DBNull.Value, Nothing, l("NomeDestinatario"))
                o.TelefoneDestinatario = If(l("TelefoneDestinatario") Is DBNull.Value, Nothing, l("TelefoneDestinatario"))
                o.Morada1Destinatario = If(l("Morada1Destinatario") Is DBNull.Value, Nothing, l("Morada1Destinatario"))
                o.Morada2Destinatario = If(l("Morada2Destinatario") Is DBNull.Value, Nothing, l("Morada2Destinatario"))
                o.CodigoPostalDestinatario = If(l("CodigoPostalDestinatario") Is DBNull.Value, Nothing, l("CodigoPostalDestinatario"))
                o.CidadeDestinatario = If(l("CidadeDestinatario") Is DBNull.Value, Nothing, l("CidadeDestinatario"))
                o.PaisDestinatario = If(l("PaisDestinatario") Is DBNull.Value, Nothing, l("PaisDestinatario"))
                o.USA_EstadoDestinatario = If(l("USA_EstadoDestinatario") Is DBNull.Value, Nothing, l("USA_EstadoDestinatario"))
                o.Tipo_Destinatario = If(l("Tipo_Destinatario") Is DBNull.Value, Nothing, l("Tipo_Destinatario"))
                o.Contra_Reembolso = If(l("Contra_Reembolso") Is DBNull.Value, Nothing, l("Contra_Reembolso"))
                o.Valor = If(l("Valor") Is DBNull.Value, Nothing, l("Valor"))
                o.Contra_Reembolso_Valor = If(l("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, l("Contra_Reembolso_Valor"))
                o.Contra_Reembolso_Percentagem = If(l("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, l("Contra_Reembolso_Percentagem"))
                o.paga_observacoes = If(l("paga_observacoes") Is DBNull.Value, Nothing, l("paga_observacoes"))
                o.Empresa_Externa = If(l("Empresa_Externa") Is DBNull.Value, Nothing, l("Empresa_Externa"))
                o.Num_Carta_Porte_Ext = If(l("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, l("Num_Carta_Porte_Ext"))
                o.Servico_Ext = If(l("Servico_Ext") Is DBNull.Value, Nothing, l("Servico_Ext"))
                o.Total_Pacotes = If(l("Total_Pacotes") Is DBNull.Value, Nothing, l("Total_Pacotes"))
                o.Total_Kgs = If(l("Total_Kgs") Is DBNull.Value, Nothing, l("Total_Kgs"))
                o.Relacao = If(l("Relacao") Is DBNull.Value, Nothing, l("Relacao"))
                o.Taxa_Combustivel = If(l("Taxa_Combustivel") Is DBNull.Value, Nothing, l("Taxa_Combustivel"))
                o.Taxa_Combustivel_Desconto = If(l("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, l("Taxa_Combustivel_Desconto"))
                o.Total = If(l("Total") Is DBNull.Value, Nothing, l("Total"))
                o.Data = If(l("Data") Is DBNull.Value, Nothing, l("Data"))
                o.Estado = If(l("Estado") Is DBNull.Value, Nothing, l("Estado"))
                o.Hora_Fecho = If(l("Hora_Fecho") Is DBNull.Value, Nothing, l("Hora_Fecho"))
                o.validacao = If(l("validacao") Is DBNull.Value, Nothing, l("validacao"))
                o.Tipo = If(l("Tipo") Is DBNull.Value, Nothing, l("Tipo"))
                o.Pri_NumDoc = If(l("Pri_NumDoc") Is DBNull.Value, Nothing, l("Pri_NumDoc"))
                o.Pri_TipoDoc = If(l("Pri_TipoDoc") Is DBNull.Value, Nothing, l("Pri_TipoDoc"))
                o.Pri_Serie = If(l("Pri_Serie") Is DBNull.Value, Nothing, l("Pri_Serie"))
                o.Pri_Filial = If(l("Pri_Filial") Is DBNull.Value, Nothing, l("Pri_Filial"))
                o.Tipo_Pacote = If(l("Tipo_Pacote") Is DBNull.Value, Nothing, l("Tipo_Pacote"))
                o.Pedido_Documento = If(l("Pedido_Documento") Is DBNull.Value, Nothing, l("Pedido_Documento"))
                o.Pedido_Documento_Observacoes = If(l("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, l("Pedido_Documento_Observacoes"))
                o.Forma_Irregular = If(l("Forma_Irregular") Is DBNull.Value, Nothing, l("Forma_Irregular"))
                o.Valor_Forma_Irregular = If(l("Valor_Forma_Irregular") Is DBNull.Value, Nothing, l("Valor_Forma_Irregular"))
                o.Seguro = If(l("Seguro") Is DBNull.Value, Nothing, l("Seguro"))
                o.Valor_Mercadoria = If(l("Valor_Mercadoria") Is DBNull.Value, Nothing, l("Valor_Mercadoria"))
                o.Seguro_Valor = If(l("Seguro_Valor") Is DBNull.Value, Nothing, l("Seguro_Valor"))
                o.Seguro_Desconto = If(l("Seguro_Desconto") Is DBNull.Value, Nothing, l("Seguro_Desconto"))
                o.Recolha_Entrega = If(l("Recolha_Entrega") Is DBNull.Value, Nothing, l("Recolha_Entrega"))
                o.Recolha_Pacotes = If(l("Recolha_Pacotes") Is DBNull.Value, Nothing, l("Recolha_Pacotes"))
                ' PrecoManual, PrecoManualFornecedor and PrecoManualTaxaCombustivel fall back to
                ' the literal 0 rather than Nothing, so a null column always arrives as zero
                ' whatever the property type.
                o.PrecoManual = If(l("PrecoManual") Is DBNull.Value, 0, l("PrecoManual"))
                o.ReferenciaCliente = If(l("ReferenciaCliente") Is DBNull.Value, Nothing, l("ReferenciaCliente"))
                ' These two columns go through the DALConn.NullValueString helper instead of the
                ' inline DBNull test used by the neighbouring lines.
                o.CodigoAT = DALConn.NullValueString(l("CodigoAT"))
                o.CentroCustos = DALConn.NullValueString(l("CentroCustos"))
                o.PrecoManualFornecedor = If(l("PrecoManualFornecedor") Is DBNull.Value, 0, l("PrecoManualFornecedor"))
                o.PrecoManualTaxaCombustivel = If(l("PrecoManualTaxaCombustivel") Is DBNull.Value, 0, l("PrecoManualTaxaCombustivel"))
                Resultado.Add(o)
            Next
            '''''' PACOTES
            Dim Pacotes As New List(Of clsCP_Pacotes)
            ' Package rows are first gathered into one flat list and only afterwards handed out to
            ' their Carta_Porte in the loop below, so table 1 needs no particular sort order.
            For Each l As DataRow In Dados.Tables(1).Rows
                Dim Pa As New clsCP_Pacotes
                Pa.Carta_Porte = If(l("Carta_Porte") Is DBNull.Value, Nothing, l("Carta_Porte"))
                Pa.Serie = If(l("Serie") Is DBNull.Value, Nothing, l("Serie"))
                Pa.Id_Pacote = If(l("Id_Pacote") Is DBNull.Value, Nothing, l("Id_Pacote"))
                Pa.Tipo_Pacote = If(l("Tipo_Pacote") Is DBNull.Value, Nothing, l("Tipo_Pacote"))
                Pa.Descricao = If(l("Descricao") Is DBNull.Value, Nothing, l("Descricao"))
                Pa.Peso = If(l("Peso") Is DBNull.Value, Nothing, l("Peso"))
                Pa.Comprimento = If(l("Comprimento") Is DBNull.Value, Nothing, l("Comprimento"))
                Pa.Largura = If(l("Largura") Is DBNull.Value, Nothing, l("Largura"))
                Pa.Altura = If(l("Altura") Is DBNull.Value, Nothing, l("Altura"))
                Pa.Preco = If(l("Preco") Is DBNull.Value, Nothing, l("Preco"))
                Pa.PesoV = If(l("PesoV") Is DBNull.Value, Nothing, l("PesoV"))
                Pacotes.Add(Pa)
            Next
            '''''' EXTRAS
            For Each CP In Resultado
                ' A package belongs to a Carta_Porte only when both the number and the Serie
                ' match. For example, headers (100, "A") and (100, "B") each receive only their
                ' own series' packages. A header with no match gets an empty list, not Nothing.
                ' Every header scans the whole package list, so the work grows with headers times
                ' packages.
                CP.Pacotes = (From x In Pacotes
                              Where x.Carta_Porte = CP.Carta_Porte AndAlso x.Serie = CP.Serie).ToList
                ' Extra rows are read straight from table 2. Their Carta_Porte and Serie are
                ' forced through CInt and CStr, so those two columns must not be DBNull in any
                ' extra row. The five value columns are copied without a DBNull test.
                CP.Extras = (From x In Dados.Tables(2).Rows
                             Where CP.Carta_Porte = CInt(x("Carta_Porte")) AndAlso CP.Serie = CStr(x("Serie"))
                             Select New CartaPorteExtra With {.Extra = x("Extra"), .Descricao = x("Descricao"), .Valor = x("Valor"), .ValorFornecedor = x("ValorFornecedor"), .TaxaCombustivel = x("TaxaCombustivel")}).ToList
            Next
        End If

        ' The list keeps the row order of table 0.
        Return Resultado
    End Function

    ''' <summary>
    ''' Returns the first result set of Ver_CP_Data_Cliente for one client between two dates.
    ''' Whether the bounds are inclusive is decided inside the procedure. ExecuteDataSet loads every
    ''' result set, but only the first is kept, and a procedure that returns no result set makes
    ''' Tables(0) throw.
    ''' </summary>
    Public Function Historico(Cliente As String, DataInicio As Date, DataFim As Date) As DataTable

        Dim Dados As DataTable
        Using myCmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Data_Cliente")
            DALConn.defaultDB.AddInParameter(myCmd, "Cliente", DbType.String, Cliente)
            DALConn.defaultDB.AddInParameter(myCmd, "DataInicio", DbType.DateTime, DataInicio)
            DALConn.defaultDB.AddInParameter(myCmd, "DataFim", DbType.DateTime, DataFim)
            Dados = DALConn.defaultDB.ExecuteDataSet(myCmd).Tables(0)
        End Using

        Return Dados
    End Function

    ''' <summary>
    ''' This paged overload adds a page number and a page size. Because both are Int16, neither can
    ''' exceed 32767. Values such as Pagina 2 and Numero_Registos 50 are passed through unchanged,
    ''' and the page arithmetic happens in Ver_CP_Data_Cliente_Pag.
    ''' </summary>
    Public Function Historico(Cliente As String, DataInicio As Date, DataFim As Date, Pagina As Int16, Numero_Registos As Int16) As DataTable

        Dim Dados As DataTable
        Using myCmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Data_Cliente_Pag")
            DALConn.defaultDB.AddInParameter(myCmd, "Cliente", DbType.String, Cliente)
            DALConn.defaultDB.AddInParameter(myCmd, "DataInicio", DbType.DateTime, DataInicio)
            DALConn.defaultDB.AddInParameter(myCmd, "DataFim", DbType.DateTime, DataFim)
            DALConn.defaultDB.AddInParameter(myCmd, "Pagina", DbType.Int16, Pagina)
            DALConn.defaultDB.AddInParameter(myCmd, "Numero_Registos", DbType.Int16, Numero_Registos)
            Dados = DALConn.defaultDB.ExecuteDataSet(myCmd).Tables(0)
        End Using

        Return Dados
    End Function

    ''' <summary>
    ''' Returns the first result set of Ver_CP_Abertas_Cliente for the given client, with the same
    ''' single-table behaviour as Historico.
    ''' </summary>
    Public Function Abertas(Cliente As String) As DataTable

        Dim Dados As DataTable
        Using myCmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Abertas_Cliente")
            DALConn.defaultDB.AddInParameter(myCmd, "Cliente", DbType.String, Cliente)
            Dados = DALConn.defaultDB.ExecuteDataSet(myCmd).Tables(0)
        End Using

        Return Dados
    End Function

    ''' <summary>
    ''' Runs Fechar_Dia on a connection it opens itself and returns nothing. Any SQL error
    ''' propagates to the caller, and the Using blocks close the connection on both the success and
    ''' the error path.
    ''' </summary>
    Public Sub Fechar_Dia(Cliente As String, Operador As String)
        Using myCn As New SqlConnection(DALConn.StringCnn)
            myCn.Open()
            Using myCmd As New SqlClient.SqlCommand("Fechar_Dia", myCn)
                myCmd.CommandType = CommandType.StoredProcedure
                ' AddWithValue infers the SQL type from the .NET value. A Nothing argument leaves
                ' the parameter without a value, which the server treats as not supplied unless
                ' the procedure declares a default, so Cliente and Operador should be set.
                myCmd.Parameters.AddWithValue("@Cliente", Cliente)
                myCmd.Parameters.AddWithValue("@Operador", Operador)
                myCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Alterar_Estado and AlterarEstado form one overload family. The argument list picks the
    ''' procedure: with both Operador and Data it calls the _Operador_Data variant; with Operador
    ''' only, the _Operador variant; with neither, the plain variant; and with Validacao, the
    ''' _Validacao variant.
    ''' </summary>
    Public Sub Alterar_Estado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String, Operador As String, Data As DateTime)
        Using myCn As New SqlConnection(DALConn.StringCnn)
            myCn.Open()
            Using myCmd As New SqlClient.SqlCommand("Alterar_Carta_Porte_Estado_Operador_Data", myCn)
                myCmd.CommandType = CommandType.StoredProcedure
                myCmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                myCmd.Parameters.AddWithValue("@Serie", Serie)
                myCmd.Parameters.AddWithValue("@Estado", Estado)
                myCmd.Parameters.AddWithValue("@Observacoes", Observacoes)
                myCmd.Parameters.AddWithValue("@Operador", Operador)
                ' The caller's DateTime is sent as is, so this variant records whatever moment the
                ' caller chose, not the time of the call.
                myCmd.Parameters.AddWithValue("@Data", Data)
                myCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub AlterarEstado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String, Operador As String)
        Using myCn As New SqlConnection(DALConn.StringCnn)
            myCn.Open()
            Using myCmd As New SqlClient.SqlCommand("Alterar_Carta_Porte_Estado_Operador", myCn)
                myCmd.CommandType = CommandType.StoredProcedure
                myCmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                myCmd.Parameters.AddWithValue("@Serie", Serie)
                myCmd.Parameters.AddWithValue("@Estado", Estado)
                myCmd.Parameters.AddWithValue("@Observacoes", Observacoes)
                myCmd.Parameters.AddWithValue("@Operador", Operador)
                myCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Calls the same procedure with the same four values as the four-argument Alterar_Estado
    ''' below. This one uses its own SqlConnection and parameter types inferred by AddWithValue,
    ''' while the other uses defaultDB with explicit DbTypes.
    ''' </summary>
    Public Sub AlterarEstado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String)
        Using myCn As New SqlConnection(DALConn.StringCnn)
            myCn.Open()
            Using myCmd As New SqlClient.SqlCommand("Alterar_Carta_Porte_Estado", myCn)
                myCmd.CommandType = CommandType.StoredProcedure
                myCmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                myCmd.Parameters.AddWithValue("@Serie", Serie)
                myCmd.Parameters.AddWithValue("@Estado", Estado)
                myCmd.Parameters.AddWithValue("@Observacoes", Observacoes)
                myCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Goes through DALConn.defaultDB, which creates, opens and closes the connection inside
    ''' ExecuteNonQuery. Only the command is disposed here.
    ''' </summary>
    Public Sub Alterar_Estado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String)

        Using myCmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Carta_Porte_Estado")
            ' Explicit DbType values fix the parameter types whatever the argument values are,
            ' unlike the AddWithValue overloads.
            DALConn.defaultDB.AddInParameter(myCmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(myCmd, "Serie", DbType.String, Serie)
            DALConn.defaultDB.AddInParameter(myCmd, "Estado", DbType.String, Estado)
            DALConn.defaultDB.AddInParameter(myCmd, "Observacoes", DbType.String, Observacoes)
            DALConn.defaultDB.ExecuteNonQuery(myCmd)
        End Using
    End Sub

    ''' <summary>
    ''' Validacao comes before Estado in the argument list. Since both are Strings, swapping them in
    ''' a positional call still compiles and writes each value into the other column.
    ''' </summary>
    Public Sub Alterar_Estado(Carta_Porte As Integer, Serie As String, Validacao As String, Estado As String, Observacoes As String)
        Using myCmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Alterar_Carta_Porte_Estado_Validacao")
            DALConn.defaultDB.AddInParameter(myCmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(myCmd, "Serie", DbType.String, Serie)
            DALConn.defaultDB.AddInParameter(myCmd, "Validacao", DbType.String, Validacao)
            DALConn.defaultDB.AddInParameter(myCmd, "Estado", DbType.String, Estado)
            DALConn.defaultDB.AddInParameter(myCmd, "Observacoes", DbType.String, Observacoes)
            DALConn.defaultDB.ExecuteNonQuery(myCmd)
        End Using
    End Sub

    ''' <summary>
    ''' Runs Anular_CP for one Carta_Porte and Serie, also passing the client and operator. No
    ''' result or row count comes back, so the caller cannot tell from the return value whether a
    ''' row was affected.
    ''' </summary>
    Public Sub Anular(Carta_Porte As Integer, Serie As String, Cliente As String, Operador As String)
        Using myCn As New SqlConnection(DALConn.StringCnn)
            myCn.Open()
            Using myCmd As New SqlClient.SqlCommand("Anular_CP", myCn)
                myCmd.CommandType = CommandType.StoredProcedure
                myCmd.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                myCmd.Parameters.AddWithValue("@Serie", Serie)
                myCmd.Parameters.AddWithValue("@Cliente", Cliente)
                myCmd.Parameters.AddWithValue("@Operador", Operador)
                myCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    Public Sub AnularCPCliente(ID As Guid?, Numero As String, Cliente As String)
        Using myCn As New SqlConnection(DALConn.StringCnn)
            myCn.Open()
            Using myCmd As New SqlClient.SqlCommand("AnularCPCliente", myCn)
                myCmd.CommandType = CommandType.StoredProcedure
                ' A missing ID and Guid.Empty are both sent as SQL NULL. CObj gives both branches
                ' of If a common Object type so DBNull.Value can stand in the same expression as
                ' the Guid.
                myCmd.Parameters.AddWithValue("@ID", If(Not ID.HasValue OrElse ID = Guid.Empty, DBNull.Value, CObj(ID)))
                ' Unlike the other SqlConnection methods, the string arguments go through
                ' DALConn.NullValueDB before reaching AddWithValue.
                myCmd.Parameters.AddWithValue("@Numero", DALConn.NullValueDB(Numero))
                myCmd.Parameters.AddWithValue("@Cliente", DALConn.NullValueDB(Cliente))
                myCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Returns the first result set of Ver_Carta_Porte_Fecho for one client and day. Dia is sent as
    ''' a full DateTime, so any time-of-day part travels with it.
    ''' </summary>
    Public Function Fecho_Dia(Cliente As String, Dia As Date) As DataTable

        Dim Dados As DataTable
        Using myCmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_Carta_Porte_Fecho")
            DALConn.defaultDB.AddInParameter(myCmd, "Cliente", DbType.String, Cliente)
            DALConn.defaultDB.AddInParameter(myCmd, "Data", DbType.DateTime, Dia)
            Dados = DALConn.defaultDB.ExecuteDataSet(myCmd).Tables(0)
        End Using

        Return Dados

    End Function

End Class
