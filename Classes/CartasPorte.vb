Imports System.ComponentModel

''' <summary>
''' The members are numbered from 1, so an enum variable left at its default of 0 matches no member
''' here. Code that converts to and from numbers must handle 0 on its own.
''' </summary>
Public Enum PagamentoPortesTipo
    Remetente = 1
    Destinatario = 2
    Terceiros = 3
End Enum

''' <summary>
''' A single waybill holding the header, the sender and recipient blocks, the charges, the pickup
''' and delivery dates and the related records. Four classes in this file inherit from it, and each
''' adds a few flags for its own listing.
''' </summary>
Public Class clsCartas_Porte
    ''' <summary>
    ''' ID and CartaPorte are text, while Carta_Porte is a number. The number together with Serie is
    ''' the pair that the package, state, COD, DAC and invoicing-error rows also carry.
    ''' </summary>
    Public Property ID As String
    Public Property CartaPorte As String
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Utilizador As String
    Public Property Cliente As String
    Public Property Servico As String
    Public Property De As String
    Public Property NomeRemetente As String
    Public Property TelefoneRemetente As String
    Public Property Morada1Remetente As String
    Public Property Morada2Remetente As String
    Public Property CodigoPostalRemetente As String
    Public Property CidadeRemetente As String
    Public Property PaisRemetente As String
    Public Property USA_EstadoRemetente As String
    Public Property EmailRemetente As String
    Public Property Para As String
    Public Property NomeDestinatario As String
    Public Property TelefoneDestinatario As String
    Public Property Morada1Destinatario As String
    Public Property Morada2Destinatario As String
    Public Property CodigoPostalDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property PaisDestinatario As String
    Public Property USA_EstadoDestinatario As String
    Public Property EmailDestinatario As String
    Public Property Tipo_Destinatario As String
    Public Property Contra_Reembolso As Boolean
    Public Property Valor As Decimal
    Public Property Contra_Reembolso_Valor As Decimal
    Public Property Contra_Reembolso_Percentagem As Decimal
    ''' <summary>
    ''' This is nullable, unlike the Boolean flags around it, so Nothing is a third value and is
    ''' distinct from False.
    ''' </summary>
    Public Property CobrancaDinheiro As Boolean?
    Public Property paga_observacoes As String
    Public Property Empresa_Externa As String
    Public Property Num_Carta_Porte_Ext As String
    Public Property Servico_Ext As String
    Public Property Total_Pacotes As Integer
    Public Property Total_Kgs As Decimal
    Public Property Relacao As Decimal
    Public Property Taxa_Combustivel As Decimal
    Public Property Taxa_Combustivel_Desconto As Decimal
    Public Property Total As Decimal
    ''' <summary>
    ''' Data and Hora_Fecho are not nullable, so an instance that never had them set holds
    ''' Date.MinValue rather than Nothing.
    ''' </summary>
    Public Property Data As Date
    Public Property Estado As String
    Public Property Hora_Fecho As Date
    Public Property validacao As String
    Public Property Tipo As String
    Public Property Pri_NumDoc As Integer
    Public Property Pri_TipoDoc As String
    Public Property Pri_Serie As String
    Public Property Pri_Filial As String
    Public Property Filial As String
    Public Property FilialDestino As String
    Public Property Tipo_Pacote As String
    Public Property Pedido_Documento As Boolean
    Public Property Pedido_Documento_Observacoes As String
    Public Property Forma_Irregular As Boolean
    Public Property Valor_Forma_Irregular As Decimal
    Public Property Seguro As Boolean
    Public Property Valor_Mercadoria As Decimal
    Public Property Seguro_Valor As Decimal
    Public Property Seguro_Desconto As Decimal
    Public Property Recolha_Entrega As Boolean
    Public Property Recolha_Pacotes As Integer
    Public Property Recolha_Exportada As Boolean
    Public Property Recolha_Efetuada As Boolean
    Public Property EntregaRecolhaMorada As Boolean
    Public Property Seguimento_Observacoes As String
    Public Property Erro_Faturacao As Boolean
    Public Property AcompanhamentoManual As Boolean
    Public Property CartaPorteRecolha As String
    ''' <summary>
    ''' The pickup and delivery fields from here on are nullable. Nothing marks a value that was
    ''' never set, whereas the plain Date fields fall back to Date.MinValue.
    ''' </summary>
    Public Property N_Recolha As Integer?
    Public Property Data_Recolha As Date?
    Public Property DataRecolhaFinal As Date?
    Public Property DataRecolhaInicial2 As Date?
    Public Property DataRecolhaFinal2 As Date?
    Public Property N_Carta_Porte_Recolha As String
    Public Property Data_Chegada_Recolha As Date?
    Public Property Prova_Entrega As String
    Public Property ReferenciaCliente As String
    ''' <summary>
    ''' The initializer makes a new waybill report Remetente (1). Without it the property would hold
    ''' 0, which names no member of PagamentoPortesTipo.
    ''' </summary>
    Public Property PagamentoPortes As PagamentoPortesTipo = PagamentoPortesTipo.Remetente
    Public Property ContaTerceiros As String
    Public Property ContaTerceirosCodigoPostal As String
    Public Property ContaTerceirosPais As String
    Public Property EntregaSabado As Boolean
    Public Property AgenciaEnvialia As String
    Public Property CodigoClienteEnvialia As String
    Public Property DAC As Boolean
    ''' <summary>
    ''' This is an Integer? rather than an enum, so Nothing and any whole number can be stored;
    ''' nothing here limits it to the values 1 to 3 that PagamentoPortes uses.
    ''' </summary>
    Public Property PagamentoDespesasAlfandegarias As Integer?
    Public Property PagamentoDespesasAlfandegariasConta As String
    Public Property PagamentoDespesasAlfandegariasCodigoPostal As String
    Public Property PagamentoDespesasAlfandegariasPais As String
    Public Property ServicoFaturacao As String
    Public Property DataEntregaInicial As Date?
    Public Property DataEntregaFinal As Date?
    Public Property GoExpressAccountCode As String
    Public Property CTTExpressoAuthenticationID As String
    Public Property CTTExpressoClientId As String
    Public Property CTTExpressoContractId As String
    Public Property CTTExpressoUserId As String
    Public Property UPSCustosExpedicao As Boolean
    Public Property CodigoAT As String
    Public Property CentroCustos As String
    Public Property PrecoManual As Decimal
    Public Property PrecoManualFornecedor As Decimal
    Public Property PrecoManualTaxaCombustivel As Decimal
    ''' <summary>
    ''' This is nullable, so a waybill with no audited weight keeps Nothing here instead of 0, which
    ''' stays separate from the declared Total_Kgs.
    ''' </summary>
    Public Property PesoAuditado As Decimal?
    Public Property TrackingURL As String
    Public Property NomeCliente As String
    Public Property NomeServico As String
    Public Property NomeServicoFaturacao As String
    Public Property FemaPro As Boolean
    Public Property Pedido_Expedicao As Guid?
    Public Property AccessPointID As String
    Public Property AccessPointMoradaID As Guid?
    ''' <summary>
    ''' AccessPointMorada and Servico_Ficha are object references and start as Nothing until
    ''' something assigns them.
    ''' </summary>
    Public Property AccessPointMorada As clsMorada
    Public Property Servico_Ficha As clsServicos
    ''' <summary>
    ''' Pacotes is the only collection of this class created by its initializer, so a new instance
    ''' has an empty list here. Extras, Estados, Alertas and Auditorias start as Nothing and must be
    ''' checked before they are iterated.
    ''' </summary>
    Public Property Pacotes As New List(Of clsCP_Pacotes)
    ''' <summary>
    ''' Each CartaPorteExtra carries its own Guid CartaPorte key, whereas this class keys by the
    ''' String ID. Inside this class the name Extras resolves to this property, not to the Extras
    ''' class further down.
    ''' </summary>
    Public Property Extras As List(Of CartaPorteExtra)
    ''' <summary>
    ''' Cods and Dacs each hold one record rather than a list, and both are Nothing until assigned.
    ''' </summary>
    Public Property Cods As clsCarta_Porte_CODs
    Public Property Dacs As clsCarta_Porte_DACs
    Public Property Estados As List(Of clsCP_Estados)
    Public Property Alertas As List(Of CartaPorteAlertaFaturacao)
    Public Property Auditorias As List(Of AuditoriaVolume)
    Public Property Reclamacao As Reclamacao
End Class

''' <summary>
''' Adds selection and pickup flags for the per-client and per-service groupings. Its DataRecolha is
''' a separate field from the inherited Data_Recolha, so both exist on every instance.
''' </summary>
Public Class clsSCartas_Porte
    Inherits clsCartas_Porte
    Public Property Selecionada As Boolean
    Public Property Incidencia As Boolean
    Public Property DataRecolha As Date?
    Public Property Recolhida As Boolean
End Class

''' <summary>
''' Servico_UPS sits beside the inherited Servico and Servico_Ext. All three are independent
''' strings.
''' </summary>
Public Class clsCarta_Porte_UPS
    Inherits clsCartas_Porte
    Public Property Servico_UPS As String
End Class

''' <summary>
''' These client fields sit beside the inherited Cliente and NomeCliente. Filling one does not fill
''' the other.
''' </summary>
Public Class clsCarta_Porte_Cliente
    Inherits clsCartas_Porte
    Public Property Cliente_Nome As String
    Public Property Cliente_Conta_Faturacao As String
    Public Property Cliente_Seguro_Nacional As Decimal
    Public Property Cliente_Seguro_Internacional As Decimal
    Public Property Cliente_Pais As String
End Class

''' <summary>
''' Declares its own Selecionada, independent of the one on clsSCartas_Porte, because the two
''' classes are siblings.
''' </summary>
Public Class CartaPorteSeguro
    Inherits clsCartas_Porte
    Public Property Selecionada As Boolean
    Public Property Interno As Boolean
End Class

''' <summary>
''' One package of a waybill, linked to it through Carta_Porte and Serie. Id_Pacote is a Short,
''' which caps it at 32767, and clsEtiqueta.Pacote and CartaPorteRecolhidaPacote.Id_Pacote use the
''' same type.
''' </summary>
Public Class clsCP_Pacotes
    Public Property ID As String
    Public Property Expedicao As String
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Id_Pacote As Short
    Public Property Tipo_Pacote As String
    Public Property Descricao As String
    Public Property Peso As Decimal
    Public Property Comprimento As Decimal
    Public Property Largura As Decimal
    Public Property Altura As Decimal
    Public Property Preco As Decimal
    Public Property PesoV As Decimal
    Public Property Carta_Porte_Ext As String
    Public Property Estado As String
    Public Property BarCode As String
End Class

''' <summary>
''' One entry of a waybill's state history. TrackingCartaPorte.Estados reuses this type.
''' </summary>
Public Class clsCP_Estados
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Estado As String
    Public Property Observacoes As String
    Public Property Data As Date
    Public Property Operador As String
End Class

''' <summary>
''' A DAC record linked by Carta_Porte and Serie. It mirrors clsCarta_Porte_CODs but has a DAC text
''' field instead of the external number and payment-means fields.
''' </summary>
Public Class clsCarta_Porte_DACs
    Public Property Selecionada As Boolean
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Data As Date
    Public Property Nome As String
    Public Property NomeRemetente As String
    Public Property NomeDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property Valor As Decimal
    Public Property Data_Entrada As Date
    Public Property Caso As String
    Public Property Observacoes As String
    Public Property Documento_Assinado As Boolean
    ''' <summary>
    ''' This is not nullable, so a record not yet handed to the client holds Date.MinValue here. The
    ''' same holds for Data_Entrega_Cliente on the COD record.
    ''' </summary>
    Public Property Data_Entrega_Cliente As Date
    Public Property Assinatura As String
    Public Property Observacoes_Pagamento As String
    Public Property DAC As String
    Public Property ID_Envio As Guid?
End Class

''' <summary>
''' A COD record with the same shape as the DAC one. It adds the external waybill number and the
''' means of payment for the money coming in and going out.
''' </summary>
Public Class clsCarta_Porte_CODs
    Public Property Selecionada As Boolean
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Data As Date
    Public Property Nome As String
    Public Property NomeRemetente As String
    Public Property NomeDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property Valor As Decimal
    Public Property Num_Carta_Porte_Ext As String
    Public Property Data_Entrada As Date
    Public Property Meio_Pagamento_Entrada As String
    Public Property Meio_Pagamento_Saida As String
    Public Property Caso As String
    Public Property Observacoes As String
    Public Property Documento_Assinado As Boolean
    Public Property Data_Entrega_Cliente As Date
    Public Property Assinatura As String
    Public Property Observacoes_Pagamento As String
    Public Property ID_Envio As Guid?
End Class

''' <summary>
''' Groups a client's DAC records, and its list starts empty rather than Nothing.
''' </summary>
Public Class clsCliente_Carta_Porte_DACs
    Public Property Username As String
    Public Property Nome As String
    Public Property Cartas_Porte As New List(Of clsCarta_Porte_DACs)
End Class

''' <summary>
''' The COD counterpart of the class above, and its list likewise starts empty.
''' </summary>
Public Class clsCliente_Carta_Porte_CODs
    Public Property Username As String
    Public Property Nome As String
    Public Property Cartas_Porte As New List(Of clsCarta_Porte_CODs)
End Class

''' <summary>
''' A client with contact data and the waybills listed for it. Cartas_Porte starts as an empty list
''' of the selectable subclass.
''' </summary>
Public Class clsCliente_Cartas_Porte
    Public Property Username As String
    Public Property Nome As String
    Public Property Morada As String
    Public Property CP As String
    Public Property Cidade As String
    Public Property Pais As String
    Public Property Telefone As String
    Public Property Email As String
    Public Property Contacto As String
    Public Property Filial As String
    Public Property Incidencia As Boolean
    Public Property Cartas_Porte As New List(Of clsSCartas_Porte)
End Class

''' <summary>
''' Groups the selectable waybills by service in the same way the class above groups them by client.
''' </summary>
Public Class clsServico_Cartas_Porte
    Public Property Servico As String
    Public Property Incidencia As Boolean
    Public Property Cartas_Porte As New List(Of clsSCartas_Porte)
End Class

''' <summary>
''' Carries the same client data as clsCliente_Cartas_Porte, but holds the waybills in a
''' BindingList, which raises ListChanged as items are added or removed. The list is not created
''' here, so it starts as Nothing.
''' </summary>
Public Class ClienteCartasPorte
    Public Property Nome As String
    Public Property Username As String
    Public Property Morada As String
    Public Property Codigo_Postal As String
    Public Property Localidade As String
    Public Property Pais As String
    Public Property Telefone As String
    Public Property Email As String
    Public Property Contacto As String
    Public Property Filial As String
    Public Property CartasPorte As BindingList(Of clsSCartas_Porte)
End Class

''' <summary>
''' A flat row for waybills flagged with an invoicing error, keyed like the others by Carta_Porte
''' and Serie.
''' </summary>
Public Class clsCarta_Porte_Erro_Faturacao
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Utilizador As String
    Public Property Cliente As String
    Public Property Nome As String
    Public Property Servico As String
    Public Property NomeDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property Seguimento_Observacoes As String
    Public Property Data As Date
End Class

''' <summary>
''' Here Carta_Porte is a String, unlike the Integer used by the package and state rows. Pacote
''' matches the Short Id_Pacote.
''' </summary>
Public Class clsEtiqueta
    Public Property Carta_Porte As String
    Public Property Pacote As Short
    Public Property Etiqueta As String
    Public Property Carta_Porte_Ext As String
    Public Property Tipo As String
End Class

''' <summary>
''' One COD amount collected by a courier for one waybill, which is identified by its text number.
''' </summary>
Public Class clsEstafetasEntregasCOD
    Public Property Estafeta As String
    Public Property CartaPorte As String
    Public Property Valor As Decimal
    Public Property Data As Date
End Class

''' <summary>
''' One delivery row of a courier's list, showing the waybill's current state and date.
''' </summary>
Public Class clsEntregasEstafeta
    Public Property CartaPorte As String
    Public Property NomeDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property Estado As String
    Public Property Data As Date
End Class

''' <summary>
''' Its CartasPorte list is not initialized, so it is Nothing until assigned.
''' </summary>
Public Class ClientesPorVerificar
    Public Property Cliente As String
    Public Property CartasPorte As List(Of CartaPortePorVerificar)
End Class

''' <summary>
''' Reforco is the only flag, and the totals are copies of the waybill's package count and weight.
''' </summary>
Public Class CartaPortePorVerificar
    Public Property CartaPorte As String
    Public Property Data As Date
    Public Property TotalKgs As Decimal
    Public Property TotalPacotes As Integer
    Public Property Reforco As Boolean
End Class

''' <summary>
''' Each extra keeps three amounts: the client value, the supplier value and a fuel charge. This
''' parallels PrecoManual, PrecoManualFornecedor and PrecoManualTaxaCombustivel on the waybill.
''' </summary>
Public Class CartaPorteExtra
    Public Property CartaPorte As Guid
    Public Property Extra As String
    Public Property Descricao As String
    Public Property Valor As Decimal
    Public Property ValorFornecedor As Decimal
    Public Property TaxaCombustivel As Decimal
End Class

Public Class Extras
    Public Property Extra As String
    Public Property Descricao As String
End Class

''' <summary>
''' Alert codes are a Byte, from 0 to 255. CartaPorteAlertaFaturacao and PedidoAprovacaoAlerta use
''' the same Byte to refer to one of these.
''' </summary>
Public Class AlertaFaturacao
    Public Property Alerta As Byte
    Public Property Descricao As String
End Class

''' <summary>
''' Ties an alert code to a waybill by its Guid and records the operator and notes.
''' </summary>
Public Class CartaPorteAlertaFaturacao
    Public Property CartaPorte As Guid
    Public Property Alerta As Byte
    Public Property Operador As String
    Public Property Observacoes As String
End Class

''' <summary>
''' An approval request for one alert on one waybill, recording whether it was approved and by whom.
''' </summary>
Public Class PedidoAprovacaoAlerta
    Public Property CartaPorte As Guid
    Public Property Alerta As Byte
    Public Property Aprovado As Boolean
    Public Property OperadorAprovacao As String
End Class

Public Class Alerta
    Public Property Mensagem As String
    Public Property Data As Date
End Class

''' <summary>
''' One measured volume. The list of these on a waybill sits beside the nullable PesoAuditado.
''' </summary>
Public Class AuditoriaVolume
    Public Property Operador As String
    Public Property Barcode As String
    Public Property Peso As Decimal
    Public Property Comprimento As Decimal
    Public Property Largura As Decimal
    Public Property Altura As Decimal
End Class

''' <summary>
''' Links a waybill, by Guid, to an external company's service and number. Recolha marks whether it
''' concerns a pickup.
''' </summary>
Public Class CartaPorteEmpresa
    Public Property CartaPorte As Guid
    Public Property Empresa As String
    Public Property Servico As String
    Public Property NumeroExterno As String
    Public Property Recolha As Boolean
End Class

Public Class CartaPorteEstado
    Public Property CartaPorte As String
    Public Property Estado As String
    Public Property Data As Date
End Class

Public Class CartaPorteLog
    Public Property Data As Date
    Public Property Operador As String
    Public Property Descricao As String
End Class

Public Class CartaPorteReferencia
    Public Property Referencia As String
    Public Property CartaPorte As String
End Class

Public Class ItemURL
    Public Property CartaPorte As String
    Public Property URL As String
End Class

''' <summary>
''' This is keyed by a Long ID, whereas NotificacaoTracking below is keyed by a Guid, so the two
''' cannot share an ID column.
''' </summary>
Public Class NotificacaoEstado
    Public Property ID As Long
    Public Property CartaPorte As String
    Public Property Estado As String
    Public Property Data As Date
End Class

Public Class NotificacaoTracking
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property Estado As String
    Public Property Data As Date
End Class

''' <summary>
''' Estados starts as Nothing and is filled with the same history rows that clsCP_Estados describes.
''' </summary>
Public Class TrackingCartaPorte
    Public Property CartaPorte As String
    Public Property ReferenciaCliente As String
    Public Property Data As Date
    Public Property Estado As String
    Public Property Estados As List(Of clsCP_Estados)
End Class

Public Class PODDigital
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property URL As String
End Class

Public Class RegistoEntrega
    Public Property CartaPorte As String
    Public Property Estado As String
    Public Property Data As Date
    Public Property Observacoes As String
End Class

''' <summary>
''' A scanning result is split into three lists: waybills read, barcodes that matched nothing, and
''' errors. None of them is created here.
''' </summary>
Public Class RegistoPicagens
    Public Property CartasPorte As List(Of CartaPorteRecolhida)
    Public Property Invalidas As List(Of PicagemInvalida)
    Public Property Erros As List(Of CartaPorteRecolhidaErros)
End Class

''' <summary>
''' Carries its own error list as well as the one at the top of RegistoPicagens, so an error can sit
''' at either level.
''' </summary>
Public Class CartaPorteRecolhida
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property Pacotes As List(Of CartaPorteRecolhidaPacote)
    Public Property Erros As List(Of CartaPorteRecolhidaErros)
End Class

''' <summary>
''' Identifies a scanned package by waybill Guid and Short package number.
''' </summary>
Public Class CartaPorteRecolhidaPacote
    Public Property Carta_Porte As Guid
    Public Property Id_Pacote As Short
End Class

Public Class CartaPorteRecolhidaErros
    Public Property Carta_Porte As Guid
    Public Property Erro As String
End Class

''' <summary>
''' A barcode read that did not resolve, kept with who scanned it and when.
''' </summary>
Public Class PicagemInvalida
    Public Property Barcode As String
    Public Property Operador As String
    Public Property Data As Date
End Class

''' <summary>
''' The dates are nullable, so either one can be left unset. Paginacao is created by its
''' initializer, so it is never Nothing on a new search.
''' </summary>
Public Class PesquisaCartasPorte
    Public Property Cliente As String
    Public Property CartaPorte As String
    Public Property DataInicio As Date?
    Public Property DataFim As Date?
    Public Property Paginacao As New Paginacao
End Class

''' <summary>
''' All three values are 0 on a new instance until the caller or the result fills them in.
''' </summary>
Public Class Paginacao
    Public Property PageNumber As Integer
    Public Property PageSize As Integer
    Public Property TotalItems As Integer
End Class

Public Class Incidencia
    Public Property Estado As String
    Public Property Descricao As String
End Class

Public Class TipoMorada
    Public Property Tipo As String
    Public Property Descricao As String
End Class

''' <summary>
''' COD is an amount here rather than a flag, whereas DAC is a flag. The two addresses are separate
''' clsMorada objects and start as Nothing.
''' </summary>
Public Class PedidoCartaPorte
    Public Property ID As Integer
    Public Property Cliente As String
    Public Property CartaPorte As String
    Public Property Referencia As String
    Public Property Servico As String
    Public Property MoradaRemetente As clsMorada
    Public Property MoradaDestinatario As clsMorada
    Public Property COD As Decimal
    Public Property DAC As Boolean
    Public Property Observacoes As String
    Public Property TipoPacote As String
    Public Property DescricaoVolumes As String
    Public Property NCaixas As Integer
    Public Property PesoTotal As Decimal
    Public Property Comprimento As Decimal
    Public Property Largura As Decimal
    Public Property Altura As Decimal
    Public Property ErroExportacao As String
End Class

Public Class PedidoExportacao
    Public Property PedidoExportacao As Long
    Public Property Modelo As String
    Public Property Nome As String
    Public Property Operador As String
    Public Property ErrosExportacao As String
    ''' <summary>
    ''' The list is typed to the base waybill class, so instances of any of its subclasses can be
    ''' added. It starts empty.
    ''' </summary>
    Public Property CartasPorte As New List(Of clsCartas_Porte)
End Class
