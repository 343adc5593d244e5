' Entities of pickups, claims, vehicles and routes, fuel rates, scanning, tasks, meetings and
' logistics (boxes, positions, shipping requests), with only the members the DAL uses. Types with
' no member named in the DAL carry the few members their procedures' purpose implies.

#Region "Moradas"
Public Class clsMorada
    Public Property Morada As Guid?
    Public Property Nome As String
    Public Property Contacto As String
    Public Property Telefone As String
    Public Property Telemovel As String
    Public Property Morada1 As String
    Public Property Morada2 As String
    Public Property CodigoPostal As String
    Public Property Cidade As String
    Public Property Pais As String
    Public Property Estado As String
    Public Property Email As String
End Class
#End Region

#Region "Recolhas"
Public Class Recolha
    Public Property ID As Guid
    ''' <summary>
    ''' The pickup number that GravarRecolha returns; Recolhas.Ficha looks it up as text.
    ''' </summary>
    Public Property Recolha As String
    Public Property Novo As Boolean
    Public Property MoradaEntrega As clsMorada
    Public Property MoradaRecolha As clsMorada
    Public Property Volumes As List(Of RecolhaVolume)
    Public Property Estados As List(Of ObjectoEstado)
    Public Property ServicoMarcado As String
    Public Property CartaPorteExt As String
    Public Property RecolhaExt As String
    Public Property NCaixasMarcadas As Integer
    Public Property Operador As String
    ''' <summary>
    ''' The client, day, branch and company that the office lists select by (verRecolhasCliente,
    ''' verRecolhasDia, verRecolhasEstadoEmpresa).
    ''' </summary>
    Public Property Cliente As String
    Public Property Data As Date
    Public Property Filial As String
    Public Property Empresa As String
End Class

''' <summary>
''' A volume of a pickup (Recolha is the pickup's ID), or a volume type of getTiposVolumeRecolha.
''' </summary>
Public Class RecolhaVolume
    Public Property Recolha As Guid
    Public Property Tipo As String
    Public Property Quantidade As Integer
End Class

''' <summary>
''' One entry of a state history.
''' </summary>
Public Class ObjectoEstado
    Public Property Estado As String
    Public Property Data As Date
    Public Property Motivo As String
    Public Property Operador As String
End Class

''' <summary>
''' The pickups a listing returns; sent to the procedures as its number.
''' </summary>
Public Enum RecolhaTipos
    Pendentes = 0
    Atribuidas = 1
    Efetuadas = 2
    Canceladas = 3
End Enum

''' <summary>
''' The state of a pickup; sent to the procedures as its number.
''' </summary>
Public Enum RecolhaEstados
    Pendente = 0
    Atribuida = 1
    Efetuada = 2
    Cancelada = 3
End Enum

Public Class AtribuirRecolhaEstafeta
    Public Property Recolha As Guid
    Public Property Estafeta As String
    Public Property Rota As String
    Public Property PorDefeito As Boolean
    Public Property Lido As Boolean
    Public Property Operador As String
End Class

''' <summary>
''' A courier's result for one pickup (RegistarRecolhas).
''' </summary>
Public Class RegistoRecolha
    Public Property Recolha As Guid
    Public Property Estado As RecolhaEstados
    Public Property Data As Date
    Public Property Motivo As String
    Public Property Operador As String
End Class

''' <summary>
''' A pickup handed to another courier (RegistarTransferenciaRecolhas).
''' </summary>
Public Class RecolhaTransferencia
    Public Property Recolha As Guid
    Public Property Estafeta As String
    Public Property Operador As String
End Class
#End Region

#Region "Reclamacoes"
Public Class Reclamacao
    Public Property Id As Guid
    Public Property Numero As Integer
    Public Property Novo As Boolean
    Public Property Tipo As TipoReclamacao
    Public Property TipoEmbalagem As clsTipos_Pacote
    Public Property Anexos As List(Of ReclamacaoAnexo)
    Public Property ObservacoesFecho As String
    Public Property Operador As String
End Class

Public Class ReclamacaoAnexo
    Public Property Anexo As Integer?
    Public Property Reclamacao As Guid
    Public Property Nome As String
    Public Property Caminho As String
    Public Property Operador As String
End Class

Public Class TipoReclamacao
    Public Property Tipo As Short
    Public Property Descricao As String
End Class
#End Region

#Region "Viaturas / Rotas / Taxas de combustivel"
Public Class Viatura
    Public Property Matricula As String
    Public Property Descricao As String
    Public Property Filial As String
    Public Property Operacional As Boolean
End Class

Public Class Abastecimento
    Public Property Viatura As String
    Public Property Operador As String
    Public Property Data As Date
    Public Property KMs As Integer
    Public Property Valor As Decimal
    Public Property Litros As Decimal
    Public Property ValorAdBlue As Decimal
    Public Property LitrosAdBlue As Decimal
    Public Property Posto As String
End Class

Public Class PostoAbastecimento
    Public Property Posto As String
    Public Property Descricao As String
End Class

Public Class RegistoUsoViatura
    Public Property Viatura As String
    Public Property Operador As String
    Public Property Data As Date
    Public Property KMs As Integer
    Public Property Inicio As Boolean
End Class

Public Class Rota
    Public Property Rota As String
    Public Property Descricao As String
    Public Property Tipo As RotaTipos
    Public Property Filial As String
End Class

''' <summary>
''' Sent to the procedures as its number.
''' </summary>
Public Enum RotaTipos
    Recolha = 0
    Entrega = 1
End Enum

Public Class TaxaCombustivel
    Public Property Data As Date
    Public Property Servico As String
    Public Property Taxa As Decimal
End Class

Public Class TaxaCombustivelData
    Public Property Data As Date
    Public Property ValorGasoleoReferencia As Decimal
End Class

Public Class TaxasCombustivelGasoleoReferencia
    Public Property Data As Date
    Public Property Taxas As List(Of TaxaCombustivel)
    Public Property ValorGasoleoReferencia As Decimal
End Class
#End Region

#Region "Picagens"
Public Class Picagem
    Public Property Barcode As String
    Public Property Operador As String
    Public Property Estado As String
    Public Property Data As Date
    Public Property Localizacao As String
    Public Property SessaoPicagem As String
End Class

Public Class ErroPicagem
    Public Property Erro As String
    Public Property BarCode As String
End Class

Public Class SessaoPicagem
    Public Property Sessao As String
    Public Property Operador As String
    Public Property Empresa As String
    Public Property Filial As String
    Public Property Erros As List(Of SessaoPicagemErro)
    Public Property CartasPorte As List(Of SessaoPicagemCartaPorte)
End Class

Public Class SessaoPicagemCaixa
    Public Property Sessao As String
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Pacote As Short
End Class

Public Class SessaoPicagemErro
    Public Property Sessao As String
    Public Property Tipo As String
    Public Property Erro As String
End Class

Public Class SessaoPicagemCartaPorte
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Caixas As List(Of SessaoPicagemCaixa)
End Class
#End Region

#Region "TransTalk"
Public Class Task
    Public Property Id As Guid
    Public Property Tipo As String
    Public Property Data As Date
    Public Property Estado As Integer
    Public Property Erro As String
End Class

Public Class PesquisaTransTalkPendentes
    Public Property Dia As Date
    Public Property Estado As Integer?
    Public Property Tipo As String
End Class

Public Class TransTalkTipo
    Public Property Tipo As String
    Public Property Descricao As String
End Class

Public Class TalkSchedule
    Public Property ID As Guid
    Public Property Tipo As String
    Public Property Descricao As String
    Public Property Hora As Date
End Class
#End Region

#Region "Reunioes"
Public Class Reuniao
    Public Property Reuniao As Guid
    Public Property Novo As Boolean
    Public Property DataReuniao As Date
    ''' <summary>
    ''' The salesperson, entity, type and method that getComercialDiaReunioes, Entidade.Reunioes,
    ''' getTiposReuniao and getMetodosReuniao imply.
    ''' </summary>
    Public Property Comercial As Guid
    Public Property Entidade As Guid?
    Public Property Tipo As String
    Public Property Metodo As String
End Class

Public Class DiaReunioes
    Public Property Dia As Date
    Public Property Reunioes As Integer
End Class
#End Region

Namespace Logistica

    Public Class clsPosicao_Logistica
        Public Property Posicao_Logistica As String
        Public Property Descricao As String
    End Class

    Public Class clsCaixa
        Public Property Caixa As Guid
        Public Property Cliente As String
        Public Property ClienteNome As String
        Public Property Localizador As String
        Public Property Numero As Integer
        Public Property Posicao_Logistica As clsPosicao_Logistica
        Public Property Data_Entrada As Date?
        Public Property Data_Saida As Date?
        Public Property Encomenda As String
        Public Property Fornecedor As String
        Public Property CodClienteFinal As String
        Public Property Cliente_Final As clsEnderecos
        Public Property Palete As String
        Public Property PackingList As String
        Public Property BarCode As String
        Public Property PedidoCliente As String
        Public Property Observacoes As String
        Public Property PedidoExpedicao As String
        Public Property PedidoExpedicaoReferencia As String
        Public Property Itens As Integer
        Public Property DataPicagem As Date?
    End Class

    Public Class clsLocalizadorNCaixas
        Public Property Localizador As String
        Public Property NCaixas As Short
        Public Property PedidoCliente As String
        Public Property Caixas As List(Of clsCaixa)
    End Class

    Public Class clsClienteLocalizadores
        Public Property Cliente As String
        Public Property Nome As String
        Public Property Localizadores As New List(Of clsLocalizadorCaixas)
    End Class

    Public Class clsLocalizadorCaixas
        Public Property Localizador As String
        Public Property Caixas As New List(Of clsCaixa)
    End Class

    Public Class clsPedido_Expedicao
        Public Property Pedido_Expedicao As Guid
        Public Property Numero As Long
        Public Property Cliente As clsUtilizadores
        Public Property Cliente_Final As String
        Public Property Morada As clsMorada
        Public Property Referencia As String
        Public Property SemExpedicao As Boolean
        Public Property ValorCobranca As Decimal?
        Public Property CobrancaDinheiro As Boolean
        Public Property Observacoes As String
        Public Property Operador As String
        ''' <summary>
        ''' Inserir and Alterar walk this list unchecked; a request without locators has it empty.
        ''' </summary>
        Public Property LocalizadorNCaixas As New List(Of clsLocalizadorNCaixas)
    End Class

    Public Enum enumPedidoExpedicaoEstado
        SemExpedicao = 0
        PorValidar = 1
        Expedidas = 2
    End Enum

    ''' <summary>
    ''' A state change of a shipping request not yet reported to the client.
    ''' </summary>
    Public Class PedidoExpedicaoEstado
        Public Property ID As Integer
        Public Property Pedido_Expedicao As Guid
        Public Property Estado As String
        Public Property Data As Date
    End Class

    Public Class PedidoExpedicaoHistorico
        Public Property Pedido_Expedicao As Guid
        Public Property Numero As Long
        Public Property Referencia As String
        Public Property Caixas As List(Of clsCaixa)
    End Class

    ''' <summary>
    ''' A box of a shipped request, with its waybill, not yet reported to the client.
    ''' </summary>
    Public Class PedidosExpedicaoCartaPorteCaixas
        Public Property Pedido_Expedicao As Guid
        Public Property Referencia As String
        Public Property Serie As String
        Public Property Carta_Porte As Integer
        Public Property BarCode As String
    End Class

    ''' <summary>
    ''' A client order from which InserirPedidoExpedicaoAutomatico creates the shipping requests.
    ''' </summary>
    Public Class PedidoExpedicaoAutomatico
        Public Property Cliente As String
        Public Property PedidoCliente As String
        Public Property Referencia As String
        Public Property Morada As clsMorada
        Public Property Operador As String
    End Class

    Public Class PedidoExpedicaoAutomaticoReturn
        Public Property Pedidos As List(Of Guid)
        Public Property Erros As List(Of PedidoExpedicaoAutomaticoErros)
    End Class

    Public Class PedidoExpedicaoAutomaticoErros
        Public Property Localizador As String
        Public Property Erro As String
    End Class

    Public Class PackingListCaixas
        Public Property PackingList As String
        Public Property Localizadores As List(Of clsLocalizadorNCaixas)
    End Class

    Public Class PackingListBarcodes
        Public Property PackingList As String
        Public Property DataEntrada As Date
        Public Property Barcodes As List(Of String)
    End Class

    Public Class BarCodePedidoCliente
        Public Property Barcode As String
        Public Property PedidoCliente As String
    End Class

    ''' <summary>
    ''' A goods-in entry: InserirEntradaCaixas creates its packing list and boxes.
    ''' </summary>
    Public Class EntradaCaixas
        Public Property Cliente As String
        Public Property PackingList As String
        Public Property Caixas As List(Of EntradaCaixa)
    End Class

    ''' <summary>
    ''' A box of a goods-in packing list.
    ''' </summary>
    Public Class EntradaCaixa
        Public Property BarCode As String
        Public Property Localizador As String
        Public Property PedidoCliente As String
        Public Property Itens As Integer
    End Class

    Public Class EntradaCaixaErro
        Public Property BarCode As String
        Public Property Erro As String
    End Class

    ''' <summary>
    ''' A client's goods-in packing list.
    ''' </summary>
    Public Class PackingListCaixa
        Public Property PackingList As String
        Public Property Data As Date
        Public Property Finalizada As Boolean
    End Class

    ''' <summary>
    ''' A template of the files a client's data is imported from.
    ''' </summary>
    Public Class LogisticaModeloFicheiro
        Public Property Modelo As String
        Public Property Descricao As String
    End Class

    ''' <summary>
    ''' Sent to getLogisticaModelos by member name.
    ''' </summary>
    Public Enum TiposModelosLogistica
        EntradaCaixas
    End Enum

End Namespace
