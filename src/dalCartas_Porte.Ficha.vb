' Reads a consignment record and its related data from SQL Server stored procedures and maps the
' columns onto a clsCartas_Porte object. The two Ficha overloads find the record either by number
' plus series or by a GUID string. Each opens its own connection built from DALConn.StringCnn and
' fills a disconnected DataSet before mapping. The shared Carregar_CODs and Carregar_DACs subs go
' through DALConn.defaultDB and add sub-objects to an object that already exists. They read its
' Carta_Porte and Serie as the key, so a caller has to load those two fields first, for example
' with Ficha.
Imports System.Data.SqlClient
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Looks up a record by its number and series through ver_Carta_Porte. Every result set the
    ''' procedure returns is loaded into the DataSet, which is then passed whole to CarregarFicha,
    ''' and whatever that returns is the result.
    ''' </summary>
    Public Function Ficha(ByVal Carta_Porte As Integer, ByVal Serie As String) As clsCartas_Porte
        Using ds As New DataSet()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                ' Fill opens and closes a closed connection on its own, but here the connection is
                ' opened explicitly. It stays open for the whole Fill and the enclosing Using
                ' closes it.
                cn.Open()
                Using da As New SqlDataAdapter("ver_Carta_Porte", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' AddWithValue infers the SQL type from the .NET value, so the Integer goes as
                    ' int and the String as nvarchar. A Nothing Serie gives a parameter with no
                    ' value rather than a SQL NULL.
                    da.SelectCommand.Parameters.AddWithValue("@Carta_Porte", Carta_Porte)
                    da.SelectCommand.Parameters.AddWithValue("@Serie", Serie)
                    ' Fill adds one DataTable per result set, in the order the procedure returns
                    ' them, so later code can address them by index.
                    da.Fill(ds)
                End Using
            End Using
            ' Runs after the connection has been disposed, which works because the DataSet holds
            ' its data without a connection. It runs before the DataSet's own Using ends, so the
            ' mapping has to finish inside this call.
            Return CarregarFicha(ds)
        End Using
    End Function

    ''' <summary>
    ''' Fills the Cods member from ver_Carta_Porte_COD, keyed on the object's own Carta_Porte and
    ''' Serie. A Nothing argument throws NullReferenceException when the parameters are built. Only
    ''' the first row of the result is used.
    ''' </summary>
    Public Shared Sub Carregar_CODs(ByVal umaCarta_Porte As clsCartas_Porte)
        ' The command and the reader below are each disposed by Using, so the connection the
        ' reader holds is released even when a column lookup throws.
        Using cmdCarta_Porte As System.Data.Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_COD")
            ' Parameter types are given explicitly here, unlike AddWithValue in Ficha, so an
            ' Integer key is always sent as Int32.
            DALConn.defaultDB.AddInParameter(cmdCarta_Porte, "Carta_Porte", DbType.Int32, umaCarta_Porte.Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmdCarta_Porte, "Serie", DbType.String, umaCarta_Porte.Serie)
            Using drCarta_Porte As IDataReader = DALConn.defaultDB.ExecuteReader(cmdCarta_Porte)
                ' When the procedure returns no row, Read is False and Cods keeps whatever value
                ' it had before. It is not reset to Nothing, so a stale object can survive a
                ' reload.
                If Not drCarta_Porte Is Nothing AndAlso drCarta_Porte.Read() Then
                    ' A fresh instance replaces any earlier Cods before the fields are copied.
                    ' Every field of the new object therefore comes from this row.
                    umaCarta_Porte.Cods = New clsCarta_Porte_CODs
                    ' DBNull is turned into Nothing. The If expression is typed Object here, so if
                    ' the target property is a value type, Nothing becomes that type's default,
                    ' such as 0 for an Integer or False for a Boolean.
                    umaCarta_Porte.Cods.Carta_Porte = If(drCarta_Porte("Carta_Porte") Is DBNull.Value, Nothing, drCarta_Porte("Carta_Porte"))
                    umaCarta_Porte.Cods.Serie = If(drCarta_Porte("Serie") Is DBNull.Value, Nothing, drCarta_Porte("Serie"))
                    umaCarta_Porte.Cods.Data_Entrada = If(drCarta_Porte("Data_Entrada") Is DBNull.Value, Nothing, drCarta_Porte("Data_Entrada"))
                    umaCarta_Porte.Cods.Meio_Pagamento_Entrada = If(drCarta_Porte("Meio_Pagamento_Entrada") Is DBNull.Value, Nothing, drCarta_Porte("Meio_Pagamento_Entrada"))
                    umaCarta_Porte.Cods.Meio_Pagamento_Saida = If(drCarta_Porte("Meio_Pagamento_Saida") Is DBNull.Value, Nothing, drCarta_Porte("Meio_Pagamento_Saida"))
                    umaCarta_Porte.Cods.Caso = If(drCarta_Porte("Caso") Is DBNull.Value, Nothing, drCarta_Porte("Caso"))
                    umaCarta_Porte.Cods.Observacoes = If(drCarta_Porte("Observacoes") Is DBNull.Value, Nothing, drCarta_Porte("Observacoes"))
                    umaCarta_Porte.Cods.Documento_Assinado = If(drCarta_Porte("Documento_Assinado") Is DBNull.Value, Nothing, drCarta_Porte("Documento_Assinado"))
                    umaCarta_Porte.Cods.Data_Entrega_Cliente = If(drCarta_Porte("Data_Entrega_Cliente") Is DBNull.Value, Nothing, drCarta_Porte("Data_Entrega_Cliente"))
                    umaCarta_Porte.Cods.Assinatura = If(drCarta_Porte("Assinatura") Is DBNull.Value, Nothing, drCarta_Porte("Assinatura"))
                    umaCarta_Porte.Cods.ID_Envio = If(drCarta_Porte("ID_Envio") Is DBNull.Value, Nothing, drCarta_Porte("ID_Envio"))
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern as Carregar_CODs, but reads ver_Carta_Porte_DAC into Dacs. The row has no
    ''' payment-method columns, so only the nine listed fields are copied.
    ''' </summary>
    Public Shared Sub Carregar_DACs(ByVal umaCarta_Porte As clsCartas_Porte)
        Using cmdCarta_Porte As System.Data.Common.DbCommand = DALConn.defaultDB.GetStoredProcCommand("ver_Carta_Porte_DAC")
            DALConn.defaultDB.AddInParameter(cmdCarta_Porte, "Carta_Porte", DbType.Int32, umaCarta_Porte.Carta_Porte)
            DALConn.defaultDB.AddInParameter(cmdCarta_Porte, "Serie", DbType.String, umaCarta_Porte.Serie)
            Using drCarta_Porte As IDataReader = DALConn.defaultDB.ExecuteReader(cmdCarta_Porte)
                ' An empty result again leaves the existing Dacs untouched instead of clearing it.
                If Not drCarta_Porte Is Nothing AndAlso drCarta_Porte.Read() Then
                    umaCarta_Porte.Dacs = New clsCarta_Porte_DACs
                    umaCarta_Porte.Dacs.Carta_Porte = If(drCarta_Porte("Carta_Porte") Is DBNull.Value, Nothing, drCarta_Porte("Carta_Porte"))
                    umaCarta_Porte.Dacs.Serie = If(drCarta_Porte("Serie") Is DBNull.Value, Nothing, drCarta_Porte("Serie"))
                    umaCarta_Porte.Dacs.Data_Entrada = If(drCarta_Porte("Data_Entrada") Is DBNull.Value, Nothing, drCarta_Porte("Data_Entrada"))
                    umaCarta_Porte.Dacs.Caso = If(drCarta_Porte("Caso") Is DBNull.Value, Nothing, drCarta_Porte("Caso"))
                    umaCarta_Porte.Dacs.Observacoes = If(drCarta_Porte("Observacoes") Is DBNull.Value, Nothing, drCarta_Porte("Observacoes"))
                    umaCarta_Porte.Dacs.Documento_Assinado = If(drCarta_Porte("Documento_Assinado") Is DBNull.Value, Nothing, drCarta_Porte("Documento_Assinado"))
                    umaCarta_Porte.Dacs.Data_Entrega_Cliente = If(drCarta_Porte("Data_Entrega_Cliente") Is DBNull.Value, Nothing, drCarta_Porte("Data_Entrega_Cliente"))
                    umaCarta_Porte.Dacs.Assinatura = If(drCarta_Porte("Assinatura") Is DBNull.Value, Nothing, drCarta_Porte("Assinatura"))
                    umaCarta_Porte.Dacs.ID_Envio = If(drCarta_Porte("ID_Envio") Is DBNull.Value, Nothing, drCarta_Porte("ID_Envio"))
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Looks up a record by a GUID given as a string through ver_Carta_Porte_ID. It returns Nothing
    ''' unless the procedure yields at least four result sets and the first one has a row. Cods and
    ''' Dacs are not loaded here, so callers wanting them must call the two shared subs afterwards.
    ''' </summary>
    Public Function Ficha(ByVal ID As String) As clsCartas_Porte
        Dim res As clsCartas_Porte = Nothing
        Using ds As New DataSet()
            Using cn As New SqlClient.SqlConnection(DALConn.StringCnn)
                cn.Open()
                Using da As New SqlDataAdapter("ver_Carta_Porte_ID", cn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The string is parsed only after the connection is open. A malformed value
                    ' such as "abc" throws FormatException and Nothing throws
                    ' ArgumentNullException, and in both cases the Using blocks close the
                    ' connection as the exception leaves the method.
                    da.SelectCommand.Parameters.AddWithValue("@ID", New Guid(ID))
                    da.Fill(ds)
                End Using
            End Using

            ' Table 0 is the main row, table 1 the packages, table 2 the states and table 3 the
            ' access-point address. With three tables or fewer the whole result is dropped and
            ' Nothing is returned, even if a main row came back.
            If Not ds Is Nothing AndAlso ds.Tables.Count > 3 Then
                ' An empty main table means no match, so res stays Nothing.
                If ds.Tables(0).Rows.Count > 0 Then
                    res = New clsCartas_Porte
                    ' The child collections are built before the scalar fields, each from its own
                    ' table by index. Reordering the procedure's SELECTs would feed the wrong
                    ' table to each of these calls.
                    res.Pacotes = DALConn.getLista(Of clsCP_Pacotes)(ds.Tables(1), "")
                    res.Estados = DALConn.getLista(Of clsCP_Estados)(ds.Tables(2), "")
                    res.AccessPointMorada = DALConn.getFicha(Of clsMorada)(ds.Tables(3), "")

                    ' Only the first row is read, and any further rows in table 0 are ignored.
                    With ds.Tables(0).Rows(0)
                        ' ID and CartaPorte are converted with ToString, so a GUID column arrives
                        ' as its string form. The other columns are assigned as Object and rely on
                        ' implicit conversion to the property type.
                        res.ID = If(.Item("ID") Is DBNull.Value, Nothing, .Item("ID").ToString)
                        res.CartaPorte = If(.Item("CartaPorte") Is DBNull.Value, Nothing, .Item("CartaPorte").ToString)
                        ' Carta_Porte and Serie are the key that Carregar_CODs and Carregar_DACs
                        ' read, so after this method returns, those subs can be called on the
                        ' result.
                        res.Carta_Porte = If(.Item("Carta_Porte") Is DBNull.Value, Nothing, .Item("Carta_Porte"))
                        res.Serie = If(.Item("Serie") Is DBNull.Value, Nothing, .Item("Serie"))
                        res.Utilizador = If(.Item("Utilizador") Is DBNull.Value, Nothing, .Item("Utilizador"))
                        res.Cliente = If(.Item("Cliente") Is DBNull.Value, Nothing, .Item("Cliente"))
                        res.Servico = If(.Item("Servico") Is DBNull.Value, Nothing, .Item("Servico"))
                        res.De = If(.Item("De") Is DBNull.Value, Nothing, .Item("De"))
                        res.NomeRemetente = If(.Item("NomeRemetente") Is DBNull.Value, Nothing, .Item("NomeRemetente"))
                        res.TelefoneRemetente = If(.Item("TelefoneRemetente") Is DBNull.Value, Nothing, .Item("TelefoneRemetente"))
                        res.Morada1Remetente = If(.Item("Morada1Remetente") Is DBNull.Value, Nothing, .Item("Morada1Remetente"))
                        res.Morada2Remetente = If(.Item("Morada2Remetente") Is DBNull.Value, Nothing, .Item("Morada2Remetente"))
                        res.CodigoPostalRemetente = If(.Item("CodigoPostalRemetente") Is DBNull.Value, Nothing, .Item("CodigoPostalRemetente"))
                        res.CidadeRemetente = If(.Item("CidadeRemetente") Is DBNull.Value, Nothing, .Item("CidadeRemetente"))
                        res.PaisRemetente = If(.Item("PaisRemetente") Is DBNull.Value, Nothing, .Item("PaisRemetente"))
                        res.USA_EstadoRemetente = If(.Item("USA_EstadoRemetente") Is DBNull.Value, Nothing, .Item("USA_EstadoRemetente"))
                        res.Para = If(.Item("Para") Is DBNull.Value, Nothing, .Item("Para"))
                        res.NomeDestinatario = If(.Item("NomeDestinatario") Is DBNull.Value, Nothing, .Item("NomeDestinatario"))
                        res.TelefoneDestinatario = If(.Item("TelefoneDestinatario") Is DBNull.Value, Nothing, .Item("TelefoneDestinatario"))
                        res.Morada1Destinatario = If(.Item("Morada1Destinatario") Is DBNull.Value, Nothing, .Item("Morada1Destinatario"))
                        res.Morada2Destinatario = If(.Item("Morada2Destinatario") Is DBNull.Value, Nothing, .Item("Morada2Destinatario"))
                        res.CodigoPostalDestinatario = If(.Item("CodigoPostalDestinatario") Is DBNull.Value, Nothing, .Item("CodigoPostalDestinatario"))
                        res.CidadeDestinatario = If(.Item("CidadeDestinatario") Is DBNull.Value, Nothing, .Item("CidadeDestinatario"))
                        res.PaisDestinatario = If(.Item("PaisDestinatario") Is DBNull.Value, Nothing, .Item("PaisDestinatario"))
                        res.USA_EstadoDestinatario = If(.Item("USA_EstadoDestinatario") Is DBNull.Value, Nothing, .Item("USA_EstadoDestinatario"))
                        res.Tipo_Destinatario = If(.Item("Tipo_Destinatario") Is DBNull.Value, Nothing, .Item("Tipo_Destinatario"))
                        res.Contra_Reembolso = If(.Item("Contra_Reembolso") Is DBNull.Value, Nothing, .Item("Contra_Reembolso"))
                        res.Valor = If(.Item("Valor") Is DBNull.Value, Nothing, .Item("Valor"))
                        res.Contra_Reembolso_Valor = If(.Item("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, .Item("Contra_Reembolso_Valor"))
                        res.Contra_Reembolso_Percentagem = If(.Item("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, .Item("Contra_Reembolso_Percentagem"))
                        res.paga_observacoes = If(.Item("paga_observacoes") Is DBNull.Value, Nothing, .Item("paga_observacoes"))
                        res.Empresa_Externa = If(.Item("Empresa_Externa") Is DBNull.Value, Nothing, .Item("Empresa_Externa"))
                        res.Num_Carta_Porte_Ext = If(.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, .Item("Num_Carta_Porte_Ext"))
                        res.Servico_Ext = If(.Item("Servico_Ext") Is DBNull.Value, Nothing, .Item("Servico_Ext"))
                        res.Total_Pacotes = If(.Item("Total_Pacotes") Is DBNull.Value, Nothing, .Item("Total_Pacotes"))
                        res.Total_Kgs = If(.Item("Total_Kgs") Is DBNull.Value, Nothing, .Item("Total_Kgs"))
                        res.Relacao = If(.Item("Relacao") Is DBNull.Value, Nothing, .Item("Relacao"))
                        res.Taxa_Combustivel = If(.Item("Taxa_Combustivel") Is DBNull.Value, Nothing, .Item("Taxa_Combustivel"))
                        res.Taxa_Combustivel_Desconto = If(.Item("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, .Item("Taxa_Combustivel_Desconto"))
                        res.Total = If(.Item("Total") Is DBNull.Value, Nothing, .Item("Total"))
                        res.Data = If(.Item("Data") Is DBNull.Value, Nothing, .Item("Data"))
                        res.Estado = If(.Item("Estado") Is DBNull.Value, Nothing, .Item("Estado"))
                        res.Hora_Fecho = If(.Item("Hora_Fecho") Is DBNull.Value, Nothing, .Item("Hora_Fecho"))
                        res.validacao = If(.Item("validacao") Is DBNull.Value, Nothing, .Item("validacao"))
                        res.Tipo = If(.Item("Tipo") Is DBNull.Value, Nothing, .Item("Tipo"))
                        res.Pri_NumDoc = If(.Item("Pri_NumDoc") Is DBNull.Value, Nothing, .Item("Pri_NumDoc"))
                        res.Pri_TipoDoc = If(.Item("Pri_TipoDoc") Is DBNull.Value, Nothing, .Item("Pri_TipoDoc"))
                        res.Pri_Serie = If(.Item("Pri_Serie") Is DBNull.Value, Nothing, .Item("Pri_Serie"))
                        res.Pri_Filial = If(.Item("Pri_Filial") Is DBNull.Value, Nothing, .Item("Pri_Filial"))
                        res.Tipo_Pacote = If(.Item("Tipo_Pacote") Is DBNull.Value, Nothing, .Item("Tipo_Pacote"))
                        res.Pedido_Documento = If(.Item("Pedido_Documento") Is DBNull.Value, Nothing, .Item("Pedido_Documento"))
                        res.Pedido_Documento_Observacoes = If(.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, .Item("Pedido_Documento_Observacoes"))
                        res.Forma_Irregular = If(.Item("Forma_Irregular") Is DBNull.Value, Nothing, .Item("Forma_Irregular"))
                        res.Valor_Forma_Irregular = If(.Item("Valor_Forma_Irregular") Is DBNull.Value, Nothing, .Item("Valor_Forma_Irregular"))
                        res.Seguro = If(.Item("Seguro") Is DBNull.Value, Nothing, .Item("Seguro"))
                        res.Valor_Mercadoria = If(.Item("Valor_Mercadoria") Is DBNull.Value, Nothing, .Item("Valor_Mercadoria"))
                        res.Seguro_Valor = If(.Item("Seguro_Valor") Is DBNull.Value, Nothing, .Item("Seguro_Valor"))
                        res.Seguro_Desconto = If(.Item("Seguro_Desconto") Is DBNull.Value, Nothing, .Item("Seguro_Desconto"))
                        res.Prova_Entrega = If(.Item("Prova_Entrega") Is DBNull.Value, Nothing, .Item("Prova_Entrega"))
                        res.DAC = If(.Item("DAC") Is DBNull.Value, Nothing, .Item("DAC"))
                        res.Recolha_Entrega = If(.Item("Recolha_Entrega") Is DBNull.Value, Nothing, .Item("Recolha_Entrega"))
                        res.Recolha_Pacotes = If(.Item("Recolha_Pacotes") Is DBNull.Value, Nothing, .Item("Recolha_Pacotes"))
                        res.EmailRemetente = If(.Item("EmailRemetente") Is DBNull.Value, Nothing, .Item("EmailRemetente"))
                        res.EmailDestinatario = If(.Item("EmailDestinatario") Is DBNull.Value, Nothing, .Item("EmailDestinatario"))
                        res.ReferenciaCliente = If(.Item("ReferenciaCliente") Is DBNull.Value, Nothing, .Item("ReferenciaCliente"))
                        ' A null PagamentoPortes defaults to Remetente, not Nothing. Callers
                        ' therefore always see a payment mode even when none was stored.
                        res.PagamentoPortes = If(.Item("PagamentoPortes") Is DBNull.Value, PagamentoPortesTipo.Remetente, .Item("PagamentoPortes"))
                        res.ContaTerceiros = If(.Item("ContaTerceiros") Is DBNull.Value, Nothing, .Item("ContaTerceiros"))
                        ' A null EntregaSabado is mapped explicitly to False, so the flag always
                        ' holds a definite value.
                        res.EntregaSabado = If(.Item("EntregaSabado") Is DBNull.Value, False, .Item("EntregaSabado"))
                        res.AgenciaEnvialia = If(.Item("AgenciaEnvialia") Is DBNull.Value, Nothing, .Item("AgenciaEnvialia"))
                        res.ContaTerceirosCodigoPostal = If(.Item("ContaTerceirosCodigoPostal") Is DBNull.Value, Nothing, .Item("ContaTerceirosCodigoPostal"))
                        res.ContaTerceirosPais = If(.Item("ContaTerceirosPais") Is DBNull.Value, Nothing, .Item("ContaTerceirosPais"))

                        ' The customs-payment fields follow the same rule as the rest: a DBNull
                        ' column becomes Nothing and any other value is assigned as it is.
                        res.PagamentoDespesasAlfandegarias = If(.Item("PagamentoDespesasAlfandegarias") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegarias"))
                        res.PagamentoDespesasAlfandegariasConta = If(.Item("PagamentoDespesasAlfandegariasConta") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegariasConta"))
                        res.PagamentoDespesasAlfandegariasCodigoPostal = If(.Item("PagamentoDespesasAlfandegariasCodigoPostal") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegariasCodigoPostal"))
                        res.PagamentoDespesasAlfandegariasPais = If(.Item("PagamentoDespesasAlfandegariasPais") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegariasPais"))

                        ' From here on, several columns go through DALConn.NullValue instead of
                        ' the inline DBNull test. How a null column ends up in these fields is
                        ' decided by that helper.
                        res.DataEntregaInicial = DALConn.NullValue(.Item("DataEntregaInicial"))
                        res.DataEntregaFinal = DALConn.NullValue(.Item("DataEntregaFinal"))
                        res.GoExpressAccountCode = DALConn.NullValue(.Item("GoExpressAccountCode"))
                        res.CTTExpressoAuthenticationID = DALConn.NullValue(.Item("CTTExpressoAuthenticationID"))
                        res.CTTExpressoClientId = DALConn.NullValue(.Item("CTTExpressoClientId"))
                        res.CTTExpressoContractId = DALConn.NullValue(.Item("CTTExpressoContractId"))
                        res.CTTExpressoUserId = DALConn.NullValue(.Item("CTTExpressoUserId"))
                        res.CobrancaDinheiro = DALConn.NullValue(.Item("CobrancaDinheiro"))
                        res.FilialDestino = DALConn.NullValue(.Item("FilialDestino"))
                        res.Filial = DALConn.NullValue(.Item("Filial"))
                        ' IIf is an ordinary function, so both branches are evaluated on every
                        ' call. That costs only an extra column read here, and its Object result
                        ' converts the same way as the If lines.
                        res.CartaPorteRecolha = IIf(.Item("CartaPorteRecolha") Is DBNull.Value, Nothing, .Item("CartaPorteRecolha"))
                        res.N_Recolha = IIf(.Item("N_Recolha") Is DBNull.Value, Nothing, .Item("N_Recolha"))
                        res.Data_Recolha = IIf(.Item("Data_Recolha") Is DBNull.Value, Nothing, .Item("Data_Recolha"))
                        res.DataRecolhaFinal = IIf(.Item("DataRecolhaFinal") Is DBNull.Value, Nothing, .Item("DataRecolhaFinal"))
                        ' These two date fields go back to the short-circuiting If operator, with
                        ' the same DBNull to Nothing mapping.
                        res.DataRecolhaInicial2 = If(.Item("DataRecolhaInicial2") Is DBNull.Value, Nothing, .Item("DataRecolhaInicial2"))
                        res.DataRecolhaFinal2 = If(.Item("DataRecolhaFinal2") Is DBNull.Value, Nothing, .Item("DataRecolhaFinal2"))

                        ' Assigned with no DBNull test, so the column value, DBNull.Value
                        ' included, reaches the property exactly as stored.
                        res.UPSCustosExpedicao = .Item("UPSCustosExpedicao")
                        ' String columns use DALConn.NullValueString, keeping their null handling
                        ' separate from the NullValue helper used for the other types.
                        res.CodigoAT = DALConn.NullValueString(.Item("CodigoAT"))
                        res.CentroCustos = DALConn.NullValueString(.Item("CentroCustos"))
                        res.AccessPointID = DALConn.NullValue(.Item("AccessPointID"))
                        res.AccessPointMoradaID = DALConn.NullValue(.Item("AccessPointMoradaID"))
                    End With
                End If
            End If
        End Using
        ' Nothing is returned both for no match and for too few result sets. Callers cannot tell
        ' these cases apart and must check for Nothing before using the result.
        Return res
    End Function

End Class
