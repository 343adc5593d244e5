' Customers (users), services and their prices, entities, addresses, sign-ups and the small
' lookups that go with them, with only the members the DAL uses.

Public Class clsUtilizadores
    Public Property Username As String
    Public Property Password As String
    Public Property Nome As String
    Public Property Cargo As String
    Public Property Cargos As List(Of String)
    Public Property Email As String
    Public Property Contacto As String
    Public Property Telefone As String
    Public Property Morada As String
    Public Property Codigo_Postal As String
    Public Property Localidade As String
    Public Property Pais As String
    Public Property Desconto_Taxa_Combustivel As Decimal
    Public Property Desconto_Contra_Reembolso_Nacional As Decimal
    Public Property Desconto_Contra_Reembolso_Internacional As Decimal
    Public Property Desconto_Seguro_Nacional As Decimal
    Public Property Desconto_Seguro_Internacional As Decimal
    Public Property NIF As String
    Public Property Conta_Faturacao As String
    Public Property UPS_Conta As String
    Public Property UPS_User As String
    Public Property UPS_Pass As String
    Public Property SeguroNacionalData As Date?
    Public Property SeguroInternacionalData As Date?
    Public Property Filial As String
    Public Property FilialExterna As Boolean
    Public Property EmailsValidacaoPackingList As String
    Public Property AgenciaEnvialia As String
    Public Property CodigoClienteEnvialia As String
    Public Property ExportacaoAutomatica As Boolean
    Public Property ContaSuspensa As Boolean
    Public Property MotivoSuspensao As String
    Public Property ContaTerceiros As String
    Public Property ContasTerceiros As List(Of clsContaTerceiros)
    ''' <summary>
    ''' Who pays the carriage: 1 when the database holds none.
    ''' </summary>
    Public Property PagamentoPortes As Integer
    ''' <summary>
    ''' Who pays the customs charges: 2 when the database holds none.
    ''' </summary>
    Public Property PagamentoDespesasAlfandegarias As Integer
    Public Property PagamentoDespesasAlfandegariasConta As String
    Public Property PagamentoAto As Boolean
    Public Property AtualizarDados As Boolean
    Public Property AgendamentoEntrega As Boolean
    Public Property AgendamentoRecolha As Boolean
    Public Property CTTExpressoCentro As String
    Public Property CTTExpressoConta As String
    Public Property GoExpressConta As String
    Public Property RedurConta As String
    Public Property FaturacaoConsolidada As Boolean
    Public Property RotaRecolha As String
    Public Property RotaEntrega As String
    Public Property DataEntrega As Date?
    Public Property HoraLimiteRecolha As Date?
    Public Property RecolhaFema As Boolean
    Public Property EntregaRecolhaMorada As Integer
    Public Property GravacaoAutomaticaMoradas As Boolean
    Public Property ConverterInterno As Boolean
    Public Property Particular As Boolean
    Public Property NotificacaoEmail As Boolean
    Public Property NotificacaoSMS As Boolean
    Public Property NotificacaoTelefone As Boolean
    Public Property DeFerias As Boolean
    Public Property Cotacao As Boolean
    Public Property Notas As String
    Public Property Visitado As Boolean
    Public Property DataVisita As Date?
    Public Property ComercialVisita As String
    Public Property Entidade As Guid?
    Public Property EnvioDACsEmails As String
    Public Property EmailsNotificacaoCOD As String
    Public Property ModeloEntradaCaixas As String
    Public Property LogisticaModeloEmailValidacaoPackingList As String
    Public Property LogisticaModeloExportacaoStock As String
    Public Property LogisticaModeloCriacaoPedidoExpedicao As String
    Public Property LogisticaMetodoCriacaoPedidoExpedicao As Integer
    Public Property LogisticaCriarPedidoExpedicaoCarregaMoradasEntradaCaixas As Boolean
    Public Property LogisticaCriarPedidoExpedicaoSemExpedicao As Boolean
    Public Property LogisticaCriarPedidoExpedicaoCodigoNomeCliente As Boolean
    Public Property LogisticaCriarPedidoExpedicaoEncomendaCodigoCliente As Boolean
    Public Property LogisticaCriarPedidoExpedicaoEncomendaComCOD As Boolean
    Public Property Servicos As List(Of clsClienteServico)
    Public Property EmailQuantumView As List(Of clsEmailQuantumView)
    Public Property Contactos As List(Of UtilizadorContacto)
    Public Property Opcoes As List(Of UtilizadorOpcao)
    Public Property DiasRecolha As List(Of UtilizadorDiaRecolha)
    Public Property TermosEAlertas As List(Of UtilizadorTermoEAlerta)
    Public Property Permissoes As List(Of PermissaoSistema)
End Class

''' <summary>
''' A service a customer may use.
''' </summary>
Public Class clsClienteServico
    Public Property Servico As String
End Class

''' <summary>
''' An address that gets the customer's Quantum View notices, and which of them.
''' </summary>
Public Class clsEmailQuantumView
    Public Property Email As String
    Public Property Entregue As Boolean
    Public Property Envio As Boolean
    Public Property Erro As Boolean
End Class

Public Class UtilizadorContacto
    Public Property Funcao As String
    Public Property Nome As String
    Public Property Email As String
    Public Property Telefone As String
    Public Property Ativo As Boolean
End Class

Public Class UtilizadorOpcao
    Public Property Opcao As String
    Public Property Valor As Decimal
End Class

''' <summary>
''' A weekday (1 to 7) on which the customer's goods are picked up.
''' </summary>
Public Class UtilizadorDiaRecolha
    Public Property Dia As Integer
End Class

''' <summary>
''' A version of the terms and alerts the customer accepted, and when.
''' </summary>
Public Class UtilizadorTermoEAlerta
    Public Property Versao As String
    Public Property Data As Date
End Class

Public Class clsContaTerceiros
    Public Property Conta As String
    Public Property CodigoPostal As String
    Public Property Pais As String
    Public Property PaisNome As String
End Class

''' <summary>
''' A permission of the system's catalogue; a user's grants are a list of these.
''' </summary>
Public Class PermissaoSistema
    Public Property Permissao As Integer
    Public Property Descricao As String
End Class

''' <summary>
''' A code and its name, for pick lists.
''' </summary>
Public Class clsSimples
    Public Property Codigo As String
    Public Property Nome As String

    Public Sub New()
    End Sub

    Public Sub New(Codigo As String, Nome As String)
        Me.Codigo = Codigo
        Me.Nome = Nome
    End Sub
End Class

''' <summary>
''' A waybill of a customer's history.
''' </summary>
Public Class CartaPorteHistorico
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Data As Date
    Public Property Servico As String
    Public Property NomeDestinatario As String
    Public Property Estado As String
    Public Property Total As Decimal
End Class

''' <summary>
''' The terms and conditions in force.
''' </summary>
Public Class Termo
    Public Property Versao As String
    Public Property Texto As String
    Public Property Data As Date
End Class

''' <summary>
''' A term or alert a customer has yet to accept, by version.
''' </summary>
Public Class TermoEAlerta
    Public Property Versao As String
    Public Property Tipo As String
    Public Property Texto As String
End Class

''' <summary>
''' A customer's answer to the survey.
''' </summary>
Public Class RespostaInquerito
    Public Property Cliente As String
    Public Property Resposta As String
    Public Property Data As Date
End Class

''' <summary>
''' What a customer asks a quote for.
''' </summary>
Public Class PedidoCotacao
    Public Property Cliente As String
    Public Property PaisOrigem As String
    Public Property CodigoPostalOrigem As String
    Public Property PaisDestino As String
    Public Property CodigoPostalDestino As String
    Public Property Volumes As Integer
    Public Property Peso As Decimal
End Class

''' <summary>
''' The quote of one service, with its extra costs and volumes.
''' </summary>
Public Class CotacaoValor
    Public Property Servico As String
    Public Property Nome As String
    Public Property Valor As Decimal
    Public Property Extras As List(Of CotacaoValorCustoExtra)
    Public Property Volumes As List(Of CotacaoValorVolumes)
End Class

Public Class CotacaoValorCustoExtra
    Public Property Servico As String
    Public Property CustoAdicional As String
    Public Property Valor As Decimal
End Class

Public Class CotacaoValorVolumes
    Public Property Servico As String
    Public Property TipoVolume As String
    Public Property Valor As Decimal
End Class

#Region "Serviços"

Public Class clsServicos
    Public Property Servico As String
    Public Property Nome As String
    Public Property Descricao As String
    Public Property Tipo As String
    Public Property Conversao As Decimal
    Public Property Taxa_Combustivel As Decimal
    Public Property Peso_Max As Decimal
    Public Property Largura_MAX As Decimal
    Public Property Altura_MAX As Decimal
    Public Property Comprimento_MAX As Decimal
    Public Property Empresa As String
    Public Property Empresa_Servico As String
    Public Property Recolha_Entrega As Boolean
    Public Property N_Volumes_MAX As Integer
    Public Property Volumetria_MAX As Decimal
    Public Property Peso_Max_CP As Decimal
    Public Property Volumetria_Max_CP As Decimal
    Public Property Entrega_Sabado As Boolean
    Public Property Cobranca As Boolean
    Public Property ModoFaturacao As Integer
    Public Property AgendamentoEntrega As Boolean
    Public Property AgendamentoRecolha As Boolean
    Public Property Ativo As Boolean
    Public Property DAC As Boolean
    Public Property ForcaMedidas As Boolean
    Public Property Seguro As Boolean
    Public Property ServicoTaxa As String
    Public Property PerimetroMAX As Decimal
    Public Property PerimetroFormulaCalculo As Integer
    Public Property Perimetro As Decimal
    Public Property Novo As Boolean
    Public Property TiposVolumesDisponiveis As List(Of clsTipos_Pacote)
    Public Property Pacotes As List(Of ServicoPacotesPesos)
    Public Property Zonas As List(Of ServicoZona)
    Public Property CustosAdicionais As List(Of ServicoCustoAdicional)
    Public Property TipoVolumesExtras As List(Of ServicoTipoVolumeExtra)
End Class

''' <summary>
''' A page of a jqGrid list: page number, total pages, record count and the rows.
''' </summary>
Public Class clsJQLista
    Public Property page As Integer
    Public Property total As Integer
    Public Property records As Integer
    Public Property rows As Object
End Class

''' <summary>
''' A package type of a service, with the weights it is priced by.
''' </summary>
Public Class ServicoPacotesPesos
    Public Property ServicoPacote As Long
    Public Property Servico As String
    Public Property Pacote As String
    Public Property Pesos As List(Of Decimal)
End Class

''' <summary>
''' A zone of a service, with its countries and postcodes.
''' </summary>
Public Class ServicoZona
    Public Property ServicoZona As Long
    Public Property Servico As String
    Public Property Tipo As String
    Public Property Zona As String
    Public Property Paises As List(Of clsPaises)
    Public Property CodigosPostais As List(Of String)
End Class

Public Class ServicoCustoAdicional
    Public Property Servico As String
    Public Property CustoAdicional As String
    Public Property Descricao As String
    Public Property Valor As Decimal
End Class

''' <summary>
''' An extra volume type a service takes, priced from a base volume type.
''' </summary>
Public Class ServicoTipoVolumeExtra
    Public Property Novo As Boolean
    Public Property Servico As String
    Public Property TipoVolume As String
    Public Property TipoVolumeNome As String
    Public Property TipoVolumeBase As String
    Public Property Valor As Decimal
End Class

Public Class ModoFaturacao
    Public Property ModoFaturacao As Integer
    Public Property Descricao As String
End Class

Public Class clsVolumetriaServico
    Public Property Servico As String
    Public Property Valor As Decimal
End Class

''' <summary>
''' A customer's prices for one service: weights by zone type, zone and package, additional costs,
''' volumetric value and extra volume types.
''' </summary>
Public Class ClienteServicoPrecos
    ''' <summary>
    ''' The customer the prices belong to: gravarServicoClientePesosECustosAdicionaisPrecos gets
    ''' no other.
    ''' </summary>
    Public Property Cliente As String
    Public Property Servico As String
    Public Property ServicoNome As String
    Public Property Tipos As List(Of TipoZona)
    Public Property CustosAdicionais As List(Of CustoAdicionalPreco)
    Public Property Volumetria As Decimal?
    Public Property TipoVolumesExtras As List(Of ServicoTipoVolumeExtra)
End Class

Public Class TipoZona
    Public Property Tipo As String
    Public Property Descricao As String
    Public Property Zonas As List(Of ZonaPacotes)
End Class

Public Class ZonaPacotes
    Public Property Zona As String
    Public Property Nome As String
    Public Property ServicoZona As Long
    Public Property Pacotes As List(Of PacotePesos)
End Class

Public Class PacotePesos
    Public Property Pacote As String
    Public Property Nome As String
    Public Property ServicoPacote As Long
    Public Property PrecoAdicional As Decimal
    Public Property ValorMinimoVolume As Decimal
    Public Property Pesos As List(Of PesoPreco)
End Class

Public Class PesoPreco
    Public Property Peso As Decimal
    Public Property Valor As Decimal
End Class

''' <summary>
''' One flat row of a customer's price table: a weight's price by service, zone type, zone and
''' package.
''' </summary>
Public Class ServicoZonaPacotePesos
    Public Property Servico As String
    Public Property ServicoNome As String
    Public Property Tipo As String
    Public Property TipoNome As String
    Public Property Zona As String
    Public Property ZonaNome As String
    Public Property ServicoZona As Long
    Public Property Pacote As String
    Public Property PacoteNome As String
    Public Property ServicoPacote As Long
    Public Property PrecoAdicional As Decimal
    Public Property ValorMinimoVolume As Decimal
    Public Property Peso As Decimal
    Public Property Valor As Decimal
End Class

Public Class CustoAdicionalPreco
    Public Property Servico As String
    Public Property CustoAdicional As String
    Public Property Valor As Decimal
End Class

#End Region

#Region "Entidades"

Public Enum TiposEntidade
    Cliente
    Fornecedor
End Enum

Public Class Entidade
    Public Property Entidade As Guid
    Public Property Codigo As String
    Public Property Tipo As TiposEntidade
    Public Property Nome As String
    Public Property NIF As String
    Public Property Particular As Boolean
    Public Property AreasNegocio As List(Of String)
    ''' <summary>
    ''' The main address.
    ''' </summary>
    Public Property Morada As EntidadeMorada
    Public Property Moradas As List(Of EntidadeMorada)
    Public Property Reunioes As List(Of Reuniao)
    Public Property Tabelas As List(Of EntidadeAnexo)
    Public Property Servicos As List(Of clsClienteServico)
    Public Property ContasExternas As EntidadeContaExterna
    Public Property Utilizadores As List(Of clsUtilizadores)
    Public Property FichaDataBase As DataBaseFicha
    Public Property LinksDataBase As List(Of String)
    Public Property DiasRecolha As List(Of UtilizadorDiaRecolha)
End Class

''' <summary>
''' An entity as pick lists show it.
''' </summary>
Public Class EntidadeLista
    Public Property Entidade As Guid
    Public Property Codigo As String
    Public Property Nome As String
    Public Property Tipo As TiposEntidade
End Class

Public Class EntidadeMorada
    Public Property Entidade As Guid
    Public Property Tipo As String
    Public Property Descricao As String
    Public Property Morada As clsMorada
    Public Property Novo As Boolean
End Class

''' <summary>
''' A file attached to an entity. Anexo is Nothing until gravarAnexo gives it.
''' </summary>
Public Class EntidadeAnexo
    Public Property Anexo As Guid?
    Public Property Entidade As Guid
    Public Property Tipo As String
    Public Property Nome As String
    Public Property Caminho As String
End Class

''' <summary>
''' The entity's accounts with the carriers.
''' </summary>
Public Class EntidadeContaExterna
    Public Property Entidade As Guid
    Public Property UPS_Conta As String
    Public Property GoExpressConta As String
    Public Property RedurConta As String
    Public Property CTTExpressoConta As String
End Class

''' <summary>
''' How an entity came in.
''' </summary>
Public Class MetodoEntrada
    Public Property MetodoEntrada As Integer
    Public Property Descricao As String
End Class

''' <summary>
''' A client or supplier card of the old database file.
''' </summary>
Public Class DataBaseFicha
    Public Property ID As Integer
    Public Property Nome As String
    Public Property Morada1 As String
    Public Property Morada2 As String
    Public Property CodigoPostal As String
    Public Property Localidade As String
    Public Property Pais As String
    Public Property ECliente As Boolean
    Public Property EFornecedor As Boolean
    Public Property Contacto As String
    Public Property Telefone As String
    Public Property TelefoneContacto As String
    Public Property EmailContacto As String
    Public Property Fax As String
    Public Property Email As String
    Public Property WEB As String
    Public Property Notas As String
    Public Property Mercado As String
    Public Property Servicos As String
    Public Property Tabelas As String
    Public Property NIF As String
    Public Property Numero As String
    Public Property ZonaNota1 As String
    Public Property ZonaNota2 As String
    Public Property ZonaCentro As String
    Public Property ZonaOutros As String
    Public Property Links As List(Of String)
End Class

#End Region

#Region "Endereços e registos"

''' <summary>
''' A customer's delivery address. ID_Endereco holds the GUID as text.
''' </summary>
Public Class clsEnderecos
    Public Property ID_Endereco As String
    Public Property Cliente As String
    Public Property Codigo As String
    Public Property Nome As String
    Public Property Contacto As String
    Public Property Telefone As String
    Public Property Morada1 As String
    Public Property Morada2 As String
    Public Property CodigoPostal As String
    Public Property Cidade As String
    Public Property Pais As String
    Public Property PaisNome As String
    Public Property Email As String
    Public Property USA_Estado As String
    Public Property EstadoNome As String
End Class

''' <summary>
''' A sign-up request. ID holds the GUID as text.
''' </summary>
Public Class clsRegisto_Clientes
    Public Property ID As String
    Public Property Nome As String
    Public Property Morada As String
    Public Property CodigoPostal As String
    Public Property Localidade As String
    Public Property Pais As String
    Public Property Telefone As String
    Public Property email As String
    Public Property Contacto As String
    Public Property Data As Date
    Public Property NIF As String
    Public Property Particular As Boolean
End Class

#End Region

#Region "Outros"

''' <summary>
''' A message for the outgoing mail queue.
''' </summary>
Public Class Email
    Public Property Para As String
    Public Property Assunto As String
    Public Property Corpo As String
End Class

''' <summary>
''' A locality of a postcode.
''' </summary>
Public Class Localidade
    Public Property Localidade As String
End Class

''' <summary>
''' An option of the application.
''' </summary>
Public Class Opcao
    Public Property Opcao As String
    Public Property Descricao As String
End Class

#End Region
