' Provides read-only stored-procedure lookups of carta porte label data inside a partial
' data-access class. Each label and summary method builds one command on DALConn.defaultDB, binds
' its parameters and returns only the first table of the result. Overloads that take a Cliente
' call a separate procedure that also receives the client, and the ID variants parse a GUID string
' before anything runs. Lista_Cartas_Porte_N_Ext opens its own SqlConnection, sends the requested
' numbers as one XML string, maps each row into a clsCarta_Porte_Cliente, then adjusts package
' totals from a second result set. The methods share no state beyond DALConn's connection
' settings.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Classes
Imports VistaDB.DDA
Imports VistaDB.Engine.SQL

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Looks up label data by number and series; the Using block disposes the command even when
    ''' execution throws.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta(Carta_Porte As Integer, Serie As String) As DataTable
        Using Cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta")
            DALConn.defaultDB.AddInParameter(Cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(Cmd, "Serie", DbType.String, Serie)
            ' Only the first result table is handed back; any further tables the procedure returns
            ' are discarded, and a procedure that returns no result set makes Tables(0) throw
            ' instead of yielding an empty table.
            Return DALConn.defaultDB.ExecuteDataSet(Cmd).Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Same lookup as the two-argument overload, but through a different procedure that also
    ''' receives Cliente; callers choose the overload by whether they have a client.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta(Cliente As String, Carta_Porte As Integer, Serie As String) As DataTable
        Using Cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_Cliente")
            DALConn.defaultDB.AddInParameter(Cmd, "Cliente", DbType.String, Cliente)
            DALConn.defaultDB.AddInParameter(Cmd, "Carta_Porte", DbType.Int32, Carta_Porte)
            DALConn.defaultDB.AddInParameter(Cmd, "Serie", DbType.String, Serie)
            Return DALConn.defaultDB.ExecuteDataSet(Cmd).Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Looks up label data by its GUID key passed as text.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta_ID(ID As String) As DataTable
        Using Cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_ID")
            ' New Guid parses the string before the command runs, so a malformed ID fails here
            ' with a FormatException and a Nothing ID with an ArgumentNullException; no database
            ' call is made in either case.
            DALConn.defaultDB.AddInParameter(Cmd, "ID", DbType.Guid, New Guid(ID))
            Return DALConn.defaultDB.ExecuteDataSet(Cmd).Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Client-filtered form of the GUID lookup; parameters are bound by name, so their order
    ''' relative to the other overload does not matter.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta_ID(Cliente As String, ID As String) As DataTable
        Using Cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_ID_Cliente")
            DALConn.defaultDB.AddInParameter(Cmd, "ID", DbType.Guid, New Guid(ID))
            DALConn.defaultDB.AddInParameter(Cmd, "Cliente", DbType.String, Cliente)
            Return DALConn.defaultDB.ExecuteDataSet(Cmd).Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Summary by GUID; it fails on a bad ID string in the same way as the lookups above.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta_Resumo(ID As String) As DataTable
        Using Cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_Resumo")
            DALConn.defaultDB.AddInParameter(Cmd, "ID", DbType.Guid, New Guid(ID))
            Return DALConn.defaultDB.ExecuteDataSet(Cmd).Tables(0)
        End Using
    End Function
    ''' <summary>
    ''' Summary by number and series, using a procedure that takes both as a single combined key.
    ''' </summary>
    Public Function Carta_Porte_Etiqueta_Resumo(Carta_Porte As Integer, Serie As String) As DataTable
        Using Cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_Etiqueta_Resumo_2")
            ' The series is written first and the number appended as text, so Serie "A" and
            ' Carta_Porte 123 become "A123"; no separator or zero padding is added.
            DALConn.defaultDB.AddInParameter(Cmd, "CartaPorte", DbType.String, Serie & Carta_Porte)
            Return DALConn.defaultDB.ExecuteDataSet(Cmd).Tables(0)
        End Using
    End Function


    ''' <summary>
    ''' Returns a single integer from the procedure for the given client.
    ''' </summary>
    Public Function Numero_CP_Abertas(Cliente As String) As Integer
        Using Cmd As DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_numero_cp_abertas")
            DALConn.defaultDB.AddInParameter(Cmd, "Cliente", DbType.String, Cliente)
            ' ExecuteScalar yields the first column of the first row as Object, and the late-bound
            ' conversion to Integer fails if that value is DBNull.
            Return DALConn.defaultDB.ExecuteScalar(Cmd)
        End Using
    End Function
    ''' <summary>
    ''' Fetches full note records for one company and a list of note numbers in a single round trip,
    ''' returning one object per row of the first result set.
    ''' </summary>
    Public Function Lista_Cartas_Porte_N_Ext(Empresa As String, Cartas_Porte As List(Of String)) As List(Of clsCarta_Porte_Cliente)
        Dim ls As New List(Of clsCarta_Porte_Cliente)
        Using dsCartas = New DataSet
            ' Plain ADO.NET with DALConn.StringCnn is used instead of defaultDB because the code
            ' needs SqlDataAdapter and SqlParameter directly.
            Using ConnectionServer As New SqlConnection(DALConn.StringCnn)
                ConnectionServer.Open()
                Using Adp As New SqlDataAdapter("Ver_Cartas_Porte_N_Ext", ConnectionServer)
                    Adp.SelectCommand.CommandType = CommandType.StoredProcedure
                    Adp.SelectCommand.Parameters.AddWithValue("@Empresa", Empresa)
                    ' The numbers are joined into one XML string, so ["A1","B2"] becomes
                    ' <CARTASPORTE><CARTAPORTE>A1</CARTAPORTE><CARTAPORTE>B2</CARTAPORTE></CARTASPORTE>;
                    ' an empty list still sends one empty CARTAPORTE element, and values are
                    ' inserted without escaping.
                    Adp.SelectCommand.Parameters.AddWithValue("@CartasPorte", "<CARTASPORTE><CARTAPORTE>" & Join(Cartas_Porte.ToArray, "</CARTAPORTE><CARTAPORTE>") & "</CARTAPORTE></CARTASPORTE>")
                    ' Fill adds one DataTable per result set the procedure returns, in order.
                    Adp.Fill(dsCartas)
                End Using
                ConnectionServer.Close()
            End Using
            ' Mapping happens only when exactly two result sets come back; any other count leaves
            ' the list empty and no error is raised.
            If dsCartas IsNot Nothing AndAlso dsCartas.Tables.Count = 2 Then
                ' Rows are mapped in the order the procedure returns them, and that order is kept
                ' in the result list.
                For Each dtRow As DataRow In dsCartas.Tables(0).Rows
                    Dim cp As New clsCarta_Porte_Cliente
                    ' ID is turned into text, so a GUID column arrives as its string form; the
                    ' other columns are assigned as raw objects and converted implicitly to each
                    ' property's type.
                    cp.ID = If(dtRow("ID") Is DBNull.Value, Nothing, dtRow("ID").ToString)
                    ' A DBNull column becomes Nothing, which a value-type property takes as its
                    ' default (for example 0 or False) rather than as a missing value.
                    cp.Carta_Porte = If(dtRow("Carta_Porte") Is DBNull.Value, Nothing, dtRow("Carta_Porte"))
                    cp.Serie = If(dtRow("Serie") Is DBNull.Value, Nothing, dtRow("Serie"))
                    cp.Utilizador = If(dtRow("Utilizador") Is DBNull.Value, Nothing, dtRow("Utilizador"))
                    cp.Cliente = If(dtRow("Cliente") Is DBNull.Value, Nothing, dtRow("Cliente"))
                    cp.Servico = If(dtRow("Servico") Is DBNull.Value, Nothing, dtRow("Servico"))
                    cp.De = If(dtRow("De") Is DBNull.Value, Nothing, dtRow("De"))
                    cp.NomeRemetente = If(dtRow("NomeRemetente") Is DBNull.Value, Nothing, dtRow("NomeRemetente"))
                    cp.TelefoneRemetente = If(dtRow("TelefoneRemetente") Is DBNull.Value, Nothing, dtRow("TelefoneRemetente"))
                    cp.Morada1Remetente = If(dtRow("Morada1Remetente") Is DBNull.Value, Nothing, dtRow("Morada1Remetente"))
                    cp.Morada2Remetente = If(dtRow("Morada2Remetente") Is DBNull.Value, Nothing, dtRow("Morada2Remetente"))
                    cp.CodigoPostalRemetente = If(dtRow("CodigoPostalRemetente") Is DBNull.Value, Nothing, dtRow("CodigoPostalRemetente"))
                    cp.CidadeRemetente = If(dtRow("CidadeRemetente") Is DBNull.Value, Nothing, dtRow("CidadeRemetente"))
                    cp.PaisRemetente = If(dtRow("PaisRemetente") Is DBNull.Value, Nothing, dtRow("PaisRemetente"))
                    cp.USA_EstadoRemetente = If(dtRow("USA_EstadoRemetente") Is DBNull.Value, Nothing, dtRow("USA_EstadoRemetente"))
                    cp.Para = If(dtRow("Para") Is DBNull.Value, Nothing, dtRow("Para"))
                    cp.NomeDestinatario = If(dtRow("NomeDestinatario") Is DBNull.Value, Nothing, dtRow("NomeDestinatario"))
                    cp.TelefoneDestinatario = If(dtRow("TelefoneDestinatario") Is DBNull.Value, Nothing, dtRow("TelefoneDestinatario"))
                    cp.Morada1Destinatario = If(dtRow("Morada1Destinatario") Is DBNull.Value, Nothing, dtRow("Morada1Destinatario"))
                    cp.Morada2Destinatario = If(dtRow("Morada2Destinatario") Is DBNull.Value, Nothing, dtRow("Morada2Destinatario"))
                    cp.CodigoPostalDestinatario = If(dtRow("CodigoPostalDestinatario") Is DBNull.Value, Nothing, dtRow("CodigoPostalDestinatario"))
                    cp.CidadeDestinatario = If(dtRow("CidadeDestinatario") Is DBNull.Value, Nothing, dtRow("CidadeDestinatario"))
                    cp.PaisDestinatario = If(dtRow("PaisDestinatario") Is DBNull.Value, Nothing, dtRow("PaisDestinatario"))
                    cp.USA_EstadoDestinatario = If(dtRow("USA_EstadoDestinatario") Is DBNull.Value, Nothing, dtRow("USA_EstadoDestinatario"))
                    cp.Tipo_Destinatario = If(dtRow("Tipo_Destinatario") Is DBNull.Value, Nothing, dtRow("Tipo_Destinatario"))
                    cp.Contra_Reembolso = If(dtRow("Contra_Reembolso") Is DBNull.Value, Nothing, dtRow("Contra_Reembolso"))
                    cp.Valor = If(dtRow("Valor") Is DBNull.Value, Nothing, dtRow("Valor"))
                    cp.Contra_Reembolso_Valor = If(dtRow("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, dtRow("Contra_Reembolso_Valor"))
                    cp.Contra_Reembolso_Percentagem = If(dtRow("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, dtRow("Contra_Reembolso_Percentagem"))
                    cp.paga_observacoes = If(dtRow("paga_observacoes") Is DBNull.Value, Nothing, dtRow("paga_observacoes"))
                    cp.Empresa_Externa = If(dtRow("Empresa_Externa") Is DBNull.Value, Nothing, dtRow("Empresa_Externa"))
                    cp.Num_Carta_Porte_Ext = If(dtRow("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, dtRow("Num_Carta_Porte_Ext"))
                    cp.Servico_Ext = If(dtRow("Servico_Ext") Is DBNull.Value, Nothing, dtRow("Servico_Ext"))
                    cp.Total_Pacotes = If(dtRow("Total_Pacotes") Is DBNull.Value, Nothing, dtRow("Total_Pacotes"))
                    cp.Total_Kgs = If(dtRow("Total_Kgs") Is DBNull.Value, Nothing, dtRow("Total_Kgs"))
                    cp.Relacao = If(dtRow("Relacao") Is DBNull.Value, Nothing, dtRow("Relacao"))
                    cp.Taxa_Combustivel = If(dtRow("Taxa_Combustivel") Is DBNull.Value, Nothing, dtRow("Taxa_Combustivel"))
                    cp.Taxa_Combustivel_Desconto = If(dtRow("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, dtRow("Taxa_Combustivel_Desconto"))
                    cp.Total = If(dtRow("Total") Is DBNull.Value, Nothing, dtRow("Total"))
                    cp.Data = If(dtRow("Data") Is DBNull.Value, Nothing, dtRow("Data"))
                    cp.Estado = If(dtRow("Estado") Is DBNull.Value, Nothing, dtRow("Estado"))
                    cp.Hora_Fecho = If(dtRow("Hora_Fecho") Is DBNull.Value, Nothing, dtRow("Hora_Fecho"))
                    cp.validacao = If(dtRow("validacao") Is DBNull.Value, Nothing, dtRow("validacao"))
                    cp.Tipo = If(dtRow("Tipo") Is DBNull.Value, Nothing, dtRow("Tipo"))
                    cp.Pri_NumDoc = If(dtRow("Pri_NumDoc") Is DBNull.Value, Nothing, dtRow("Pri_NumDoc"))
                    cp.Pri_TipoDoc = If(dtRow("Pri_TipoDoc") Is DBNull.Value, Nothing, dtRow("Pri_TipoDoc"))
                    cp.Pri_Serie = If(dtRow("Pri_Serie") Is DBNull.Value, Nothing, dtRow("Pri_Serie"))
                    cp.Pri_Filial = If(dtRow("Pri_Filial") Is DBNull.Value, Nothing, dtRow("Pri_Filial"))
                    cp.Tipo_Pacote = If(dtRow("Tipo_Pacote") Is DBNull.Value, Nothing, dtRow("Tipo_Pacote"))
                    cp.Pedido_Documento = If(dtRow("Pedido_Documento") Is DBNull.Value, Nothing, dtRow("Pedido_Documento"))
                    cp.Pedido_Documento_Observacoes = If(dtRow("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, dtRow("Pedido_Documento_Observacoes"))
                    cp.Forma_Irregular = If(dtRow("Forma_Irregular") Is DBNull.Value, Nothing, dtRow("Forma_Irregular"))
                    cp.Valor_Forma_Irregular = If(dtRow("Valor_Forma_Irregular") Is DBNull.Value, Nothing, dtRow("Valor_Forma_Irregular"))
                    cp.Seguro = If(dtRow("Seguro") Is DBNull.Value, Nothing, dtRow("Seguro"))
                    cp.Valor_Mercadoria = If(dtRow("Valor_Mercadoria") Is DBNull.Value, Nothing, dtRow("Valor_Mercadoria"))
                    cp.Seguro_Valor = If(dtRow("Seguro_Valor") Is DBNull.Value, Nothing, dtRow("Seguro_Valor"))
                    cp.Seguro_Desconto = If(dtRow("Seguro_Desconto") Is DBNull.Value, Nothing, dtRow("Seguro_Desconto"))
                    cp.Recolha_Entrega = If(dtRow("Recolha_Entrega") Is DBNull.Value, Nothing, dtRow("Recolha_Entrega"))
                    cp.Recolha_Pacotes = If(dtRow("Recolha_Pacotes") Is DBNull.Value, Nothing, dtRow("Recolha_Pacotes"))
                    cp.Cliente_Nome = If(dtRow("Cliente_Nome") Is DBNull.Value, Nothing, dtRow("Cliente_Nome"))
                    ' From here several column names differ from the property names, for example
                    ' Conta_Faturacao into Cliente_Conta_Faturacao and Pais into Cliente_Pais;
                    ' renaming either side breaks the mapping with an exception at run time.
                    cp.Cliente_Conta_Faturacao = If(dtRow("Conta_Faturacao") Is DBNull.Value, Nothing, dtRow("Conta_Faturacao"))
                    cp.Cliente_Seguro_Nacional = If(dtRow("Desconto_Seguro_Nacional") Is DBNull.Value, Nothing, dtRow("Desconto_Seguro_Nacional"))
                    cp.Cliente_Seguro_Internacional = If(dtRow("Desconto_Seguro_Internacional") Is DBNull.Value, Nothing, dtRow("Desconto_Seguro_Internacional"))
                    cp.ReferenciaCliente = If(dtRow("ReferenciaCliente") Is DBNull.Value, Nothing, dtRow("ReferenciaCliente"))
                    cp.Cliente_Pais = If(dtRow("Pais") Is DBNull.Value, Nothing, dtRow("Pais"))
                    ' The three manual-price fields default explicitly to 0 rather than Nothing
                    ' when the column is null.
                    cp.PrecoManual = If(dtRow("PrecoManual") Is DBNull.Value, 0, dtRow("PrecoManual"))
                    cp.PrecoManualFornecedor = If(dtRow("PrecoManualFornecedor") Is DBNull.Value, 0, dtRow("PrecoManualFornecedor"))
                    cp.PrecoManualTaxaCombustivel = If(dtRow("PrecoManualTaxaCombustivel") Is DBNull.Value, 0, dtRow("PrecoManualTaxaCombustivel"))
                    ' These two text fields go through DALConn.NullValueString instead of the
                    ' inline DBNull test used above.
                    cp.CodigoAT = DALConn.NullValueString(dtRow("CodigoAT"))
                    cp.CentroCustos = DALConn.NullValueString(dtRow("CentroCustos"))
                    ' Each row adds exactly one object, so the list length equals the row count of
                    ' the first table.
                    ls.Add(cp)
                Next
                ' The second result set, when it has rows, replaces each note's Total_Pacotes with
                ' the sum of Numero_Paletes over rows whose Carta_Porte and Serie match, so the value
                ' read from the first set does not survive; a note with no such row keeps its own.
                If dsCartas.Tables(1).Rows.Count > 0 Then
                    'RELACIONA ENCOMENDAS
                    ls.ForEach(Sub(cp As clsCarta_Porte_Cliente) cp.Total_Pacotes = If(NullValue(dsCartas.Tables(1).Compute("SUM(Numero_Paletes)", $"Carta_Porte={cp.Carta_Porte} AND Serie='{cp.Serie}'")), cp.Total_Pacotes))
                End If
            End If
        End Using
        ' The list is never Nothing; the caller gets an empty list when nothing matched or the
        ' result shape was unexpected.
        Return ls
    End Function
End Class
