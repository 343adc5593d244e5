' Reads records from the database through stored procedures and returns them as typed lists or as
' a table. Lista_UPS streams the rows of Ver_CP_UPS through a data reader and maps each column by
' name onto a clsCarta_Porte_UPS, turning DBNull into Nothing. Historico runs Ver_CP_Data for a
' date range through the Enterprise Library database object and returns the first result table.
' The two Lista_Faturacao overloads each open their own SqlConnection from DALConn.StringCnn, fill
' a DataSet, and pass it to ListaFaturacaoCarregarDados, which builds the clsCartas_Porte list.
' One overload selects by an XML list of identifiers and the other by a date range.
Imports Classes
Imports Transportes.Global.Common
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class dalCartas_Porte
    Inherits DAL.dalBase

    ''' <summary>
    ''' Runs Ver_CP_UPS with no parameters and returns one object per row, or an empty list when
    ''' there are no rows. Every column is looked up by name, so a column that the procedure drops
    ''' or renames makes the read fail instead of leaving a property empty.
    ''' </summary>
    Public Function Lista_UPS() As List(Of clsCarta_Porte_UPS)

        Dim Retorno = New List(Of clsCarta_Porte_UPS)

        ' The Using block closes and disposes the reader even when a conversion below throws
        ' partway through the rows.
        Using reader As IDataReader = DALConn.defaultDB.ExecuteReader("Ver_CP_UPS")

            ' If ExecuteReader yields no reader, the loop is skipped and the empty list is
            ' returned.
            If Not reader Is Nothing Then

                While reader.Read()

                    Dim R = New clsCarta_Porte_UPS
                    ' IIf evaluates both branches before choosing, so ToString also runs on a
                    ' DBNull value. That call is harmless, and the result is still Nothing. ID is
                    ' the only column converted to String here. The other values are assigned as
                    ' Object and converted implicitly to each property's type, so Nothing becomes
                    ' 0, False or Date.MinValue on value-type properties.
                    R.ID = IIf(reader("ID") Is DBNull.Value, Nothing, reader("ID").ToString)
                    R.Carta_Porte = IIf(reader("Carta_Porte") Is DBNull.Value, Nothing, reader("Carta_Porte"))
                    R.Serie = IIf(reader("Serie") Is DBNull.Value, Nothing, reader("Serie"))
                    R.Utilizador = IIf(reader("Utilizador") Is DBNull.Value, Nothing, reader("Utilizador"))
                    R.Cliente = IIf(reader("Cliente") Is DBNull.Value, Nothing, reader("Cliente"))
                    R.Servico = IIf(reader("Servico") Is DBNull.Value, Nothing, reader("Servico"))
                    R.De = IIf(reader("De") Is DBNull.Value, Nothing, reader("De"))
                    R.NomeRemetente = IIf(reader("NomeRemetente") Is DBNull.Value, Nothing, reader("NomeRemetente"))
                    R.TelefoneRemetente = IIf(reader("TelefoneRemetente") Is DBNull.Value, Nothing, reader("TelefoneRemetente"))
                    R.Morada1Remetente = IIf(reader("Morada1Remetente") Is DBNull.Value, Nothing, reader("Morada1Remetente"))
                    R.Morada2Remetente = IIf(reader("Morada2Remetente") Is DBNull.Value, Nothing, reader("Morada2Remetente"))
                    R.CodigoPostalRemetente = IIf(reader("CodigoPostalRemetente") Is DBNull.Value, Nothing, reader("CodigoPostalRemetente"))
                    R.CidadeRemetente = IIf(reader("CidadeRemetente") Is DBNull.Value, Nothing, reader("CidadeRemetente"))
                    R.PaisRemetente = IIf(reader("PaisRemetente") Is DBNull.Value, Nothing, reader("PaisRemetente"))
                    R.USA_EstadoRemetente = IIf(reader("USA_EstadoRemetente") Is DBNull.Value, Nothing, reader("USA_EstadoRemetente"))
                    R.Para = IIf(reader("Para") Is DBNull.Value, Nothing, reader("Para"))
                    R.NomeDestinatario = IIf(reader("NomeDestinatario") Is DBNull.Value, Nothing, reader("NomeDestinatario"))
                    R.TelefoneDestinatario = IIf(reader("TelefoneDestinatario") Is DBNull.Value, Nothing, reader("TelefoneDestinatario"))
                    R.Morada1Destinatario = IIf(reader("Morada1Destinatario") Is DBNull.Value, Nothing, reader("Morada1Destinatario"))
                    R.Morada2Destinatario = IIf(reader("Morada2Destinatario") Is DBNull.Value, Nothing, reader("Morada2Destinatario"))
                    R.CodigoPostalDestinatario = IIf(reader("CodigoPostalDestinatario") Is DBNull.Value, Nothing, reader("CodigoPostalDestinatario"))
                    R.CidadeDestinatario = IIf(reader("CidadeDestinatario") Is DBNull.Value, Nothing, reader("CidadeDestinatario"))
                    R.PaisDestinatario = IIf(reader("PaisDestinatario") Is DBNull.Value, Nothing, reader("PaisDestinatario"))
                    R.USA_EstadoDestinatario = IIf(reader("USA_EstadoDestinatario") Is DBNull.Value, Nothing, reader("USA_EstadoDestinatario"))
                    R.Tipo_Destinatario = IIf(reader("Tipo_Destinatario") Is DBNull.Value, Nothing, reader("Tipo_Destinatario"))
                    R.Contra_Reembolso = IIf(reader("Contra_Reembolso") Is DBNull.Value, Nothing, reader("Contra_Reembolso"))
                    R.Valor = IIf(reader("Valor") Is DBNull.Value, Nothing, reader("Valor"))
                    R.Contra_Reembolso_Valor = IIf(reader("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, reader("Contra_Reembolso_Valor"))
                    R.Contra_Reembolso_Percentagem = IIf(reader("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, reader("Contra_Reembolso_Percentagem"))
                    R.paga_observacoes = IIf(reader("paga_observacoes") Is DBNull.Value, Nothing, reader("paga_observacoes"))
                    R.Empresa_Externa = IIf(reader("Empresa_Externa") Is DBNull.Value, Nothing, reader("Empresa_Externa"))
                    R.Num_Carta_Porte_Ext = IIf(reader("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, reader("Num_Carta_Porte_Ext"))
                    R.Servico_Ext = IIf(reader("Servico_Ext") Is DBNull.Value, Nothing, reader("Servico_Ext"))
                    R.Total_Pacotes = IIf(reader("Total_Pacotes") Is DBNull.Value, Nothing, reader("Total_Pacotes"))
                    R.Total_Kgs = IIf(reader("Total_Kgs") Is DBNull.Value, Nothing, reader("Total_Kgs"))
                    R.Relacao = IIf(reader("Relacao") Is DBNull.Value, Nothing, reader("Relacao"))
                    R.Taxa_Combustivel = IIf(reader("Taxa_Combustivel") Is DBNull.Value, Nothing, reader("Taxa_Combustivel"))
                    R.Taxa_Combustivel_Desconto = IIf(reader("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, reader("Taxa_Combustivel_Desconto"))
                    R.Total = IIf(reader("Total") Is DBNull.Value, Nothing, reader("Total"))
                    R.Data = IIf(reader("Data") Is DBNull.Value, Nothing, reader("Data"))
                    R.Estado = IIf(reader("Estado") Is DBNull.Value, Nothing, reader("Estado"))
                    R.Hora_Fecho = IIf(reader("Hora_Fecho") Is DBNull.Value, Nothing, reader("Hora_Fecho"))
                    R.validacao = IIf(reader("validacao") Is DBNull.Value, Nothing, reader("validacao"))
                    R.Tipo = IIf(reader("Tipo") Is DBNull.Value, Nothing, reader("Tipo"))
                    R.Pri_NumDoc = IIf(reader("Pri_NumDoc") Is DBNull.Value, Nothing, reader("Pri_NumDoc"))
                    R.Pri_TipoDoc = IIf(reader("Pri_TipoDoc") Is DBNull.Value, Nothing, reader("Pri_TipoDoc"))
                    R.Pri_Serie = IIf(reader("Pri_Serie") Is DBNull.Value, Nothing, reader("Pri_Serie"))
                    R.Pri_Filial = IIf(reader("Pri_Filial") Is DBNull.Value, Nothing, reader("Pri_Filial"))
                    R.Filial = IIf(reader("Filial") Is DBNull.Value, Nothing, reader("Filial"))
                    R.Tipo_Pacote = IIf(reader("Tipo_Pacote") Is DBNull.Value, Nothing, reader("Tipo_Pacote"))
                    R.Pedido_Documento = IIf(reader("Pedido_Documento") Is DBNull.Value, Nothing, reader("Pedido_Documento"))
                    R.Pedido_Documento_Observacoes = IIf(reader("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, reader("Pedido_Documento_Observacoes"))
                    R.Forma_Irregular = IIf(reader("Forma_Irregular") Is DBNull.Value, Nothing, reader("Forma_Irregular"))
                    R.Valor_Forma_Irregular = IIf(reader("Valor_Forma_Irregular") Is DBNull.Value, Nothing, reader("Valor_Forma_Irregular"))
                    R.Seguro = IIf(reader("Seguro") Is DBNull.Value, Nothing, reader("Seguro"))
                    R.Valor_Mercadoria = IIf(reader("Valor_Mercadoria") Is DBNull.Value, Nothing, reader("Valor_Mercadoria"))
                    R.Seguro_Valor = IIf(reader("Seguro_Valor") Is DBNull.Value, Nothing, reader("Seguro_Valor"))
                    R.Seguro_Desconto = IIf(reader("Seguro_Desconto") Is DBNull.Value, Nothing, reader("Seguro_Desconto"))
                    R.Recolha_Entrega = IIf(reader("Recolha_Entrega") Is DBNull.Value, Nothing, reader("Recolha_Entrega"))
                    R.Recolha_Pacotes = IIf(reader("Recolha_Pacotes") Is DBNull.Value, Nothing, reader("Recolha_Pacotes"))
                    ' The property name differs from the column name: Servico_UPS is filled from
                    ' the Empresa_Servico column.
                    R.Servico_UPS = IIf(reader("Empresa_Servico") Is DBNull.Value, Nothing, reader("Empresa_Servico"))
                    Retorno.Add(R)

                End While

            End If

        End Using

        Return Retorno

    End Function

    ''' <summary>
    ''' Returns the rows of Ver_CP_Data between the two dates, passed as DateTime parameters.
    ''' ExecuteDataSet opens and closes the connection itself, so no connection handling is needed
    ''' here.
    ''' </summary>
    Public Function Historico(DataInicio As Date, DataFim As Date) As DataTable

        Dim Retorno As DataTable
        Using stored As DbCommand = DALConn.defaultDB.GetStoredProcCommand("Ver_CP_Data")

            DALConn.defaultDB.AddInParameter(stored, "DataInicio", DbType.DateTime, DataInicio)
            DALConn.defaultDB.AddInParameter(stored, "DataFim", DbType.DateTime, DataFim)

            ' The whole result is buffered in memory, so the returned table stays usable after the
            ' command is disposed.
            Dim ds As DataSet = DALConn.defaultDB.ExecuteDataSet(stored)

            ' Assumes the procedure returns at least one result set. Any further result sets are
            ' ignored.
            Retorno = ds.Tables(0)

        End Using
        Return Retorno

    End Function


    ''' <summary>
    ''' Devolve lista de carta de porte dos separadores Administração e Transfer.
    ''' </summary>
    Public Function Lista_Faturacao(Cartas_Porte As List(Of String)) As List(Of clsCartas_Porte)
        Dim Lista As String
        ' Wraps each identifier in its own element for the @Lista parameter. For example,
        ' {"A1","B2"} gives
        ' <Cartas_Porte><Carta_Porte>A1</Carta_Porte><Carta_Porte>B2</Carta_Porte></Cartas_Porte>.
        ' An empty list still yields one empty Carta_Porte element. The values are inserted
        ' exactly as given, with no XML escaping.
        Lista = "<Cartas_Porte><Carta_Porte>" & String.Join("</Carta_Porte><Carta_Porte>", (Cartas_Porte).ToArray()) & "</Carta_Porte></Cartas_Porte>"

        Using ds As New DataSet
            ' This method uses a plain SqlConnection on DALConn.StringCnn rather than defaultDB.
            ' The Using block closes it once Fill has finished.
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                ' The adapter takes the procedure name as its command text. The next line must
                ' mark it as a stored procedure, or it would run as plain SQL text without the
                ' parameter.
                Using adp As New SqlDataAdapter("Ver_CP_Faturacao_Lista", cnn)
                    adp.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' AddWithValue infers the SQL type from the String value, so the XML is sent
                    ' as Unicode text.
                    adp.SelectCommand.Parameters.AddWithValue("@Lista", Lista)
                    ' Because the connection is already open, Fill leaves it open, and the
                    ' enclosing Using then closes it.
                    adp.Fill(ds)
                End Using
            End Using
            ' Conversion runs on the in-memory DataSet after the connection is closed. The DataSet
            ' is disposed only after ListaFaturacaoCarregarDados has returned its list.
            Return ListaFaturacaoCarregarDados(ds)
        End Using

    End Function


    ''' <summary>
    ''' Date-range overload. It follows the same connection, fill and conversion path as the list
    ''' overload above but calls Ver_CP_Faturacao, so both overloads return lists built by the same
    ''' conversion code.
    ''' </summary>
    Public Function Lista_Faturacao(DataInicio As Date, DataFim As Date) As List(Of clsCartas_Porte)
        Using ds As New DataSet
            Using cnn As New SqlConnection(DALConn.StringCnn)
                cnn.Open()
                Using adp As New SqlDataAdapter("Ver_CP_Faturacao", cnn)
                    adp.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' AddWithValue infers DateTime from the Date arguments. Whether the range is
                    ' inclusive is decided by the procedure.
                    adp.SelectCommand.Parameters.AddWithValue("@DataInicio", DataInicio)
                    adp.SelectCommand.Parameters.AddWithValue("@DataFim", DataFim)
                    adp.Fill(ds)
                End Using
            End Using
            ' The shared conversion is reached only after the adapter and connection have been
            ' disposed.
            Return ListaFaturacaoCarregarDados(ds)
        End Using

    End Function


End Class
