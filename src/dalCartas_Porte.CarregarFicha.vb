' Builds clsCartas_Porte objects from SQL Server stored procedures. PesquisaNumeroCartaPorteExt
' reads only the first row of a lookup procedure and fills three fields from it. FichaNumero
' instead loads every result set of another procedure into a DataSet and passes it to
' CarregarFicha. CarregarFicha maps the first row of result set 0 onto scalar properties and
' result sets 1 to 10 onto child lists and objects by position, so the procedure's result-set
' order is a contract both sides must keep. Each public method opens and disposes its own
' connection from StringCnn, and no state is kept between calls.
Imports System.Data.SqlClient
Imports Classes

Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary> Devolve um objecto com o n em causa. </summary>
    Public Function PesquisaNumeroCartaPorteExt(Numero_Carta_Porte_Ext As String, Empresa As String) As clsCartas_Porte
        ' Stays Nothing when the procedure returns no row, so callers must treat Nothing as "not
        ' found".
        Dim Carta As clsCartas_Porte = Nothing
        ' The connection, command and reader are nested Using blocks, so they are disposed
        ' innermost first: reader, then command, then connection, even if a read throws.
        Using cn As New SqlConnection(StringCnn)
            cn.Open()

            ' The command text is the stored procedure's name, which only works because
            ' CommandType is set to StoredProcedure on the next line.
            Using cm As New SqlCommand("PesquisaNumeroCartaPorteExt", cn)
                cm.CommandType = CommandType.StoredProcedure
                ' The external number is passed as given, while Empresa goes through NullValueDB
                ' first; the two parameters are not treated alike.
                cm.Parameters.AddWithValue("@Numero_Carta_Porte_Ext", Numero_Carta_Porte_Ext)
                ' The parameter names must match the procedure's declared parameters exactly, or
                ' SQL Server rejects the call.
                cm.Parameters.AddWithValue("@Empresa", NullValueDB(Empresa))

                Using dr As SqlDataReader = cm.ExecuteReader
                    ' Only the first row is read; any further rows the procedure returns are
                    ' ignored.
                    If dr.Read Then
                        Carta = New clsCartas_Porte()
                        ' Columns are read by position, so the procedure's select list must keep
                        ' Serie, Carta_Porte and CartaPorte in this order. CStr on a DBNull value
                        ' throws InvalidCastException, so a null in column 0 aborts the lookup
                        ' rather than returning Nothing.
                        Carta.Serie = CStr(dr.Item(0))
                        ' Unlike column 0, columns 1 and 2 are assigned without CStr, so they rely
                        ' on implicit conversion to the property types.
                        Carta.Carta_Porte = dr.Item(1)
                        Carta.CartaPorte = dr.Item(2)
                    End If
                End Using
            End Using
        End Using
        ' Returns either a partly filled object holding only these three fields or Nothing;
        ' nothing else on the object is loaded here.
        Return Carta
    End Function

    ''' <summary>
    ''' Turns the multi-result DataSet from FichaNumero into one fully populated clsCartas_Porte. It
    ''' returns Nothing unless the DataSet exists, has at least 11 tables and its first table has a
    ''' row.
    ''' </summary>
    Private Function CarregarFicha(Dados As DataSet) As clsCartas_Porte
        ' Stays Nothing whenever the guard below fails, which is how a missing record or an
        ' incomplete result reaches the caller.
        Dim ICarta As clsCartas_Porte = Nothing
        ' Count > 10 means indexes 0 to 10 must all exist. For example, 11 tables with one row in
        ' table 0 loads the record, but 10 tables return Nothing even when table 0 has data.
        ' AndAlso short-circuits, so Dados.Tables is never touched when Dados is Nothing.
        If Not Dados Is Nothing AndAlso Dados.Tables.Count > 10 AndAlso Dados.Tables(0).Rows.Count > 0 Then
            ICarta = New clsCartas_Porte
            ' Each child table is picked purely by index, so adding or reordering a result set in
            ' the procedure shifts every mapping after it.
            ICarta.Pacotes = getLista(Of clsCP_Pacotes)(Dados.Tables(1), "")
            'Loads the extras
            ICarta.Extras = DALConn.getLista(Of CartaPorteExtra)(Dados.Tables(2), "")
            ' Tables 3, 4, 8 and 10 go through getFicha while the others go through getLista, so
            ' these properties hold single objects rather than lists.
            ICarta.Cods = getFicha(Of clsCarta_Porte_CODs)(Dados.Tables(3), "")
            ICarta.Dacs = getFicha(Of clsCarta_Porte_DACs)(Dados.Tables(4), "")
            ICarta.Estados = getLista(Of clsCP_Estados)(Dados.Tables(5), "")
            ICarta.Alertas = getLista(Of CartaPorteAlertaFaturacao)(Dados.Tables(6), "")
            ICarta.Auditorias = getLista(Of AuditoriaVolume)(Dados.Tables(7), "")
            ' Table 8 is read three times: once here and twice below with a different second
            ' argument.
            ICarta.Reclamacao = getFicha(Of Reclamacao)(Dados.Tables(8), "")
            ' The two extra reads of table 8 and the Anexos load from table 9 happen only when
            ' table 8 produced a Reclamacao. Otherwise table 9 is never read.
            If ICarta.Reclamacao IsNot Nothing Then
                ICarta.Reclamacao.Tipo = getFicha(Of TipoReclamacao)(Dados.Tables(8), "TiposReclamacao")
                ICarta.Reclamacao.TipoEmbalagem = getFicha(Of clsTipos_Pacote)(Dados.Tables(8), "Tipos_Pacote")
            End If
            If ICarta.Reclamacao IsNot Nothing Then
                ICarta.Reclamacao.Anexos = getLista(Of ReclamacaoAnexo)(Dados.Tables(9), "")
            End If
            ' Like the Extras line, this call goes through DALConn rather than the inherited
            ' helpers.
            ICarta.AccessPointMorada = DALConn.getFicha(Of clsMorada)(Dados.Tables(10), "")
            ' Only row 0 of table 0 is used. Each .Item(name) lookup throws ArgumentException if
            ' the procedure stops returning that column, so every name below is required in the
            ' first result set.
            With Dados.Tables(0).Rows(0)
                ' The pattern here and below turns DBNull into Nothing. When the target property
                ' is a non-nullable value type, Nothing becomes that type's default, for example 0
                ' or False.
                ICarta.ID = If(.Item("ID") Is DBNull.Value, Nothing, CStr(.Item("ID")))
                ' These assignments pass the raw column value as Object, relying on implicit
                ' conversion to each property's type.
                ICarta.CartaPorte = If(.Item("CartaPorte") Is DBNull.Value, Nothing, .Item("CartaPorte"))
                ICarta.Carta_Porte = If(.Item("Carta_Porte") Is DBNull.Value, Nothing, .Item("Carta_Porte"))
                ICarta.Serie = If(.Item("Serie") Is DBNull.Value, Nothing, .Item("Serie"))
                ICarta.Utilizador = If(.Item("Utilizador") Is DBNull.Value, Nothing, .Item("Utilizador"))
                ICarta.Cliente = If(.Item("Cliente") Is DBNull.Value, Nothing, .Item("Cliente"))
                ICarta.Servico = If(.Item("Servico") Is DBNull.Value, Nothing, .Item("Servico"))
                ICarta.De = If(.Item("De") Is DBNull.Value, Nothing, .Item("De"))
                ICarta.NomeRemetente = If(.Item("NomeRemetente") Is DBNull.Value, Nothing, .Item("NomeRemetente"))
                ICarta.TelefoneRemetente = If(.Item("TelefoneRemetente") Is DBNull.Value, Nothing, .Item("TelefoneRemetente"))
                ICarta.Morada1Remetente = If(.Item("Morada1Remetente") Is DBNull.Value, Nothing, .Item("Morada1Remetente"))
                ICarta.Morada2Remetente = If(.Item("Morada2Remetente") Is DBNull.Value, Nothing, .Item("Morada2Remetente"))
                ICarta.CodigoPostalRemetente = If(.Item("CodigoPostalRemetente") Is DBNull.Value, Nothing, .Item("CodigoPostalRemetente"))
                ICarta.CidadeRemetente = If(.Item("CidadeRemetente") Is DBNull.Value, Nothing, .Item("CidadeRemetente"))
                ICarta.PaisRemetente = If(.Item("PaisRemetente") Is DBNull.Value, Nothing, .Item("PaisRemetente"))
                ICarta.USA_EstadoRemetente = If(.Item("USA_EstadoRemetente") Is DBNull.Value, Nothing, .Item("USA_EstadoRemetente"))
                ICarta.Para = If(.Item("Para") Is DBNull.Value, Nothing, .Item("Para"))
                ICarta.NomeDestinatario = If(.Item("NomeDestinatario") Is DBNull.Value, Nothing, .Item("NomeDestinatario"))
                ICarta.TelefoneDestinatario = If(.Item("TelefoneDestinatario") Is DBNull.Value, Nothing, .Item("TelefoneDestinatario"))
                ICarta.Morada1Destinatario = If(.Item("Morada1Destinatario") Is DBNull.Value, Nothing, .Item("Morada1Destinatario"))
                ICarta.Morada2Destinatario = If(.Item("Morada2Destinatario") Is DBNull.Value, Nothing, .Item("Morada2Destinatario"))
                ICarta.CodigoPostalDestinatario = If(.Item("CodigoPostalDestinatario") Is DBNull.Value, Nothing, .Item("CodigoPostalDestinatario"))
                ICarta.CidadeDestinatario = If(.Item("CidadeDestinatario") Is DBNull.Value, Nothing, .Item("CidadeDestinatario"))
                ICarta.PaisDestinatario = If(.Item("PaisDestinatario") Is DBNull.Value, Nothing, .Item("PaisDestinatario"))
                ICarta.USA_EstadoDestinatario = If(.Item("USA_EstadoDestinatario") Is DBNull.Value, Nothing, .Item("USA_EstadoDestinatario"))
                ICarta.Tipo_Destinatario = If(.Item("Tipo_Destinatario") Is DBNull.Value, Nothing, .Item("Tipo_Destinatario"))
                ICarta.Contra_Reembolso = If(.Item("Contra_Reembolso") Is DBNull.Value, Nothing, .Item("Contra_Reembolso"))
                ICarta.Valor = If(.Item("Valor") Is DBNull.Value, Nothing, .Item("Valor"))
                ICarta.Contra_Reembolso_Valor = If(.Item("Contra_Reembolso_Valor") Is DBNull.Value, Nothing, .Item("Contra_Reembolso_Valor"))
                ICarta.Contra_Reembolso_Percentagem = If(.Item("Contra_Reembolso_Percentagem") Is DBNull.Value, Nothing, .Item("Contra_Reembolso_Percentagem"))
                ICarta.CobrancaDinheiro = If(.Item("CobrancaDinheiro") Is DBNull.Value, Nothing, .Item("CobrancaDinheiro"))
                ICarta.paga_observacoes = If(.Item("paga_observacoes") Is DBNull.Value, Nothing, .Item("paga_observacoes"))
                ICarta.Empresa_Externa = If(.Item("Empresa_Externa") Is DBNull.Value, Nothing, .Item("Empresa_Externa"))
                ICarta.Num_Carta_Porte_Ext = If(.Item("Num_Carta_Porte_Ext") Is DBNull.Value, Nothing, .Item("Num_Carta_Porte_Ext"))
                ICarta.Servico_Ext = If(.Item("Servico_Ext") Is DBNull.Value, Nothing, .Item("Servico_Ext"))
                ICarta.Total_Pacotes = If(.Item("Total_Pacotes") Is DBNull.Value, Nothing, .Item("Total_Pacotes"))
                ICarta.Total_Kgs = If(.Item("Total_Kgs") Is DBNull.Value, Nothing, .Item("Total_Kgs"))
                ICarta.Relacao = If(.Item("Relacao") Is DBNull.Value, Nothing, .Item("Relacao"))
                ICarta.Taxa_Combustivel = If(.Item("Taxa_Combustivel") Is DBNull.Value, Nothing, .Item("Taxa_Combustivel"))
                ICarta.Taxa_Combustivel_Desconto = If(.Item("Taxa_Combustivel_Desconto") Is DBNull.Value, Nothing, .Item("Taxa_Combustivel_Desconto"))
                ICarta.Total = If(.Item("Total") Is DBNull.Value, Nothing, .Item("Total"))
                ICarta.Data = If(.Item("Data") Is DBNull.Value, Nothing, .Item("Data"))
                ICarta.Estado = If(.Item("Estado") Is DBNull.Value, Nothing, .Item("Estado"))
                ICarta.Hora_Fecho = If(.Item("Hora_Fecho") Is DBNull.Value, Nothing, .Item("Hora_Fecho"))
                ICarta.validacao = If(.Item("validacao") Is DBNull.Value, Nothing, .Item("validacao"))
                ICarta.Tipo = If(.Item("Tipo") Is DBNull.Value, Nothing, .Item("Tipo"))
                ICarta.Pri_NumDoc = If(.Item("Pri_NumDoc") Is DBNull.Value, Nothing, .Item("Pri_NumDoc"))
                ICarta.Pri_TipoDoc = If(.Item("Pri_TipoDoc") Is DBNull.Value, Nothing, .Item("Pri_TipoDoc"))
                ICarta.Pri_Serie = If(.Item("Pri_Serie") Is DBNull.Value, Nothing, .Item("Pri_Serie"))
                ICarta.Pri_Filial = If(.Item("Pri_Filial") Is DBNull.Value, Nothing, .Item("Pri_Filial"))
                ICarta.Tipo_Pacote = If(.Item("Tipo_Pacote") Is DBNull.Value, Nothing, .Item("Tipo_Pacote"))
                ICarta.Pedido_Documento = If(.Item("Pedido_Documento") Is DBNull.Value, Nothing, .Item("Pedido_Documento"))
                ICarta.Pedido_Documento_Observacoes = If(.Item("Pedido_Documento_Observacoes") Is DBNull.Value, Nothing, .Item("Pedido_Documento_Observacoes"))
                ICarta.Forma_Irregular = If(.Item("Forma_Irregular") Is DBNull.Value, Nothing, .Item("Forma_Irregular"))
                ICarta.Valor_Forma_Irregular = If(.Item("Valor_Forma_Irregular") Is DBNull.Value, Nothing, .Item("Valor_Forma_Irregular"))
                ICarta.Seguro = If(.Item("Seguro") Is DBNull.Value, Nothing, .Item("Seguro"))
                ICarta.Valor_Mercadoria = If(.Item("Valor_Mercadoria") Is DBNull.Value, Nothing, .Item("Valor_Mercadoria"))
                ICarta.Seguro_Valor = If(.Item("Seguro_Valor") Is DBNull.Value, Nothing, .Item("Seguro_Valor"))
                ICarta.Seguro_Desconto = If(.Item("Seguro_Desconto") Is DBNull.Value, Nothing, .Item("Seguro_Desconto"))
                ICarta.Recolha_Entrega = If(.Item("Recolha_Entrega") Is DBNull.Value, Nothing, .Item("Recolha_Entrega"))
                ICarta.Recolha_Pacotes = If(.Item("Recolha_Pacotes") Is DBNull.Value, Nothing, .Item("Recolha_Pacotes"))
                ICarta.Recolha_Exportada = If(.Item("Recolha_Exportada") Is DBNull.Value, Nothing, .Item("Recolha_Exportada"))
                ' DBNull.ToString returns an empty string, so a null here becomes "" rather than
                ' Nothing, unlike the neighbouring fields.
                ICarta.Seguimento_Observacoes = .Item("Seguimento_Observacoes").ToString()
                ' A null Erro_Faturacao reads as False instead of Nothing.
                ICarta.Erro_Faturacao = If(.Item("Erro_Faturacao") Is DBNull.Value, False, .Item("Erro_Faturacao"))
                ' From here, IIf is mixed with If. IIf always evaluates both branches and returns
                ' Object, but both branches are plain column reads, so the result matches the If
                ' form.
                ICarta.Recolha_Efetuada = IIf(.Item("Recolha_Efetuada") Is DBNull.Value, False, .Item("Recolha_Efetuada"))
                ICarta.CartaPorteRecolha = IIf(.Item("CartaPorteRecolha") Is DBNull.Value, Nothing, .Item("CartaPorteRecolha"))
                ICarta.N_Recolha = IIf(.Item("N_Recolha") Is DBNull.Value, Nothing, .Item("N_Recolha"))
                ICarta.Data_Recolha = IIf(.Item("Data_Recolha") Is DBNull.Value, Nothing, .Item("Data_Recolha"))
                ICarta.DataRecolhaFinal = IIf(.Item("DataRecolhaFinal") Is DBNull.Value, Nothing, .Item("DataRecolhaFinal"))
                ICarta.DataRecolhaInicial2 = If(.Item("DataRecolhaInicial2") Is DBNull.Value, Nothing, .Item("DataRecolhaInicial2"))
                ICarta.DataRecolhaFinal2 = If(.Item("DataRecolhaFinal2") Is DBNull.Value, Nothing, .Item("DataRecolhaFinal2"))
                ICarta.N_Carta_Porte_Recolha = IIf(.Item("N_Carta_Porte_Recolha") Is DBNull.Value, Nothing, .Item("N_Carta_Porte_Recolha"))
                ICarta.Data_Chegada_Recolha = IIf(.Item("Data_Chegada_Recolha") Is DBNull.Value, Nothing, .Item("Data_Chegada_Recolha"))
                ICarta.Prova_Entrega = IIf(.Item("Prova_Entrega") Is DBNull.Value, Nothing, .Item("Prova_Entrega"))
                ICarta.EmailRemetente = IIf(.Item("EmailRemetente") Is DBNull.Value, Nothing, .Item("EmailRemetente"))
                ICarta.EmailDestinatario = IIf(.Item("EmailDestinatario") Is DBNull.Value, Nothing, .Item("EmailDestinatario"))
                ICarta.ReferenciaCliente = IIf(.Item("ReferenciaCliente") Is DBNull.Value, Nothing, .Item("ReferenciaCliente"))
                ' A null PagamentoPortes defaults to PagamentoPortesTipo.Remetente rather than
                ' Nothing, so the property is never left unset.
                ICarta.PagamentoPortes = IIf(.Item("PagamentoPortes") Is DBNull.Value, PagamentoPortesTipo.Remetente, .Item("PagamentoPortes"))
                ICarta.ContaTerceiros = IIf(.Item("ContaTerceiros") Is DBNull.Value, Nothing, .Item("ContaTerceiros"))
                ICarta.EntregaSabado = IIf(.Item("EntregaSabado") Is DBNull.Value, False, .Item("EntregaSabado"))
                ICarta.AgenciaEnvialia = IIf(.Item("AgenciaEnvialia") Is DBNull.Value, Nothing, .Item("AgenciaEnvialia"))
                ICarta.ContaTerceirosCodigoPostal = IIf(.Item("ContaTerceirosCodigoPostal") Is DBNull.Value, Nothing, .Item("ContaTerceirosCodigoPostal"))
                ICarta.ContaTerceirosPais = IIf(.Item("ContaTerceirosPais") Is DBNull.Value, Nothing, .Item("ContaTerceirosPais"))
                ICarta.DAC = If(.Item("DAC") Is DBNull.Value, Nothing, .Item("DAC"))
                ICarta.PagamentoDespesasAlfandegarias = IIf(.Item("PagamentoDespesasAlfandegarias") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegarias"))
                ICarta.PagamentoDespesasAlfandegariasConta = IIf(.Item("PagamentoDespesasAlfandegariasConta") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegariasConta"))
                ICarta.PagamentoDespesasAlfandegariasCodigoPostal = IIf(.Item("PagamentoDespesasAlfandegariasCodigoPostal") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegariasCodigoPostal"))
                ICarta.PagamentoDespesasAlfandegariasPais = IIf(.Item("PagamentoDespesasAlfandegariasPais") Is DBNull.Value, Nothing, .Item("PagamentoDespesasAlfandegariasPais"))
                ICarta.AcompanhamentoManual = IIf(.Item("AcompanhamentoManual") Is DBNull.Value, False, .Item("AcompanhamentoManual"))
                ICarta.ServicoFaturacao = If(.Item("ServicoFaturacao") Is DBNull.Value, Nothing, .Item("ServicoFaturacao"))
                ' Filial is assigned again further down through NullValue from the same column,
                ' and that later assignment is the value the object keeps.
                ICarta.Filial = If(.Item("Filial") Is DBNull.Value, Nothing, .Item("Filial"))
                ' A null PrecoManual becomes 0 and a null CodigoClienteEnvialia becomes "", so
                ' neither is left as Nothing.
                ICarta.PrecoManual = If(.Item("PrecoManual") Is DBNull.Value, 0, .Item("PrecoManual"))
                ICarta.CodigoClienteEnvialia = If(.Item("CodigoClienteEnvialia") Is DBNull.Value, "", .Item("CodigoClienteEnvialia"))
                ICarta.DataEntregaInicial = If(.Item("DataEntregaInicial") Is DBNull.Value, Nothing, .Item("DataEntregaInicial"))
                ICarta.DataEntregaFinal = If(.Item("DataEntregaFinal") Is DBNull.Value, Nothing, .Item("DataEntregaFinal"))
                ' From here, DBNull handling is delegated to NullValue and NullValueString instead
                ' of the inline If checks.
                ICarta.GoExpressAccountCode = NullValue(.Item("GoExpressAccountCode"))
                ICarta.CTTExpressoAuthenticationID = NullValue(.Item("CTTExpressoAuthenticationID"))
                ICarta.CTTExpressoClientId = NullValue(.Item("CTTExpressoClientId"))
                ICarta.CTTExpressoContractId = NullValue(.Item("CTTExpressoContractId"))
                ICarta.CTTExpressoUserId = NullValue(.Item("CTTExpressoUserId"))
                ICarta.FilialDestino = NullValue(.Item("FilialDestino"))
                ICarta.Filial = NullValue(.Item("Filial"))
                ' Assigned without any DBNull check, so how a null column behaves depends entirely
                ' on the property's type.
                ICarta.UPSCustosExpedicao = .Item("UPSCustosExpedicao")
                ICarta.CodigoAT = NullValueString(.Item("CodigoAT"))
                ICarta.CentroCustos = NullValueString(.Item("CentroCustos"))
                ICarta.PesoAuditado = NullValue(.Item("PesoAuditado"))
                ICarta.TrackingURL = NullValue(.Item("TrackingURL"))
                ICarta.NomeCliente = NullValue(.Item("NomeCliente"))
                ICarta.NomeServico = NullValue(.Item("NomeServico"))
                ICarta.FemaPro = NullValue(.Item("FemaPro"))
                ICarta.NomeServicoFaturacao = NullValue(.Item("NomeServicoFaturacao"))
                ICarta.PrecoManualFornecedor = NullValue(.Item("PrecoManualFornecedor"))
                ICarta.PrecoManualTaxaCombustivel = NullValue(.Item("PrecoManualTaxaCombustivel"))
                ICarta.AccessPointID = NullValue(.Item("AccessPointID"))
                ICarta.AccessPointMoradaID = NullValue(.Item("AccessPointMoradaID"))
            End With
        End If
        ' Returns Nothing when the guard failed, otherwise the object with its header fields and
        ' child collections filled.
        Return ICarta
    End Function

    ''' <summary>
    ''' Loads a full record by CartaPorte number. It returns Nothing when the procedure finds no
    ''' record or returns fewer than 11 result sets.
    ''' </summary>
    Public Function FichaNumero(CartaPorte As String) As clsCartas_Porte
        ' Fill adds one DataTable per result set in the order the procedure returns them, which is
        ' the order CarregarFicha indexes.
        Dim Dados As New DataSet()
        Using ConSql As New SqlConnection(StringCnn)
            ConSql.Open()
            ' The adapter's select command runs the stored procedure named in its constructor on
            ' the connection already opened above.
            Using dp As New SqlDataAdapter("verCartaPorteNumero", ConSql)
                dp.SelectCommand.CommandType = CommandType.StoredProcedure
                dp.SelectCommand.Parameters.AddWithValue("@CartaPorte", CartaPorte)
                ' Every result set is buffered in memory before the connection closes, so
                ' CarregarFicha runs with no open connection.
                dp.Fill(Dados)
            End Using
        End Using
        ' All mapping and every not-found decision happen in CarregarFicha; this method only
        ' fetches the data.
        Return CarregarFicha(Dados)
    End Function
End Class
