' Reference data, settings, companies, postal codes, carrier accounts and routing: the entities of
' the DAL classes that keep them, with the members those classes use.

Public Class clsZonas
    ''' <summary>
    ''' A zone code with its description. Both are text, and an unset property reads as Nothing
    ''' rather than an empty string.
    ''' </summary>
    Public Property Zona As String
    Public Property Descricao As String
End Class

''' <summary>
''' Holds a service, a zone, a country and a customer together as four strings. No property is
''' required, so a row may leave Cliente as Nothing.
''' </summary>
Public Class clsZonas_Paises
    Public Property Servico As String
    Public Property Zona As String
    Public Property Pais As String
    Public Property Cliente As String
End Class

Public Class clsZonas_Precos
    Public Property Servico As String
    Public Property Zona As String
    Public Property Cliente As String
    Public Property Pacote As String
    ''' <summary>
    ''' Peso and both prices are Decimal. They start at 0 and keep exact fractions such as 0.5
    ''' without binary rounding.
    ''' </summary>
    Public Property Peso As Decimal
    Public Property Preco_E As Decimal
    Public Property Preco_R As Decimal
End Class

''' <summary>
''' Carries the same service, zone, customer and package fields as clsZonas_Precos but no Peso. One
''' row therefore holds a single pair of prices that does not vary by weight.
''' </summary>
Public Class clsZona_Preco_KG
    Public Property Servico As String
    Public Property Zona As String
    Public Property Cliente As String
    Public Property Pacote As String
    Public Property Preco_E As Decimal
    Public Property Preco_R As Decimal
End Class

Public Class clsZona_Clientes
    Public Property Zona As String
    Public Property Cliente As String
End Class

Public Class clsPesos
    Public Property Servico As String
    Public Property Pacote As String
    ''' <summary>
    ''' Peso reads 0 when left unset, which cannot be told apart from a weight set to zero.
    ''' </summary>
    Public Property Peso As Decimal
End Class

Public Class clsTipos_Pacote
    Public Property Pacote As String
    Public Property Descricao As String
    Public Property Codigo_UPS As String
End Class

Public Class clsTipo_Servico
    Public Property Tipo As String
    Public Property Descricao As String
End Class

Public Class clsTiposDestinatario
    Public Property TipoDestinatario As String
    Public Property Descricao As String
End Class

Public Class clsServico_Pacotes
    Public Property Servico As String
    ''' <summary>
    ''' Pacotes is a single String rather than a collection.
    ''' </summary>
    Public Property Pacotes As String
End Class

''' <summary>
''' Holds, for a country and postal code, a Procedencia, a zone and a terminal, all as text.
''' </summary>
Public Class clsMencad
    Public Property Pais As String
    Public Property Codigo_Postal As String
    Public Property Procedencia As String
    Public Property Zona As String
    Public Property Terminal As String
End Class

Public Class clsEstados
    Public Property Estado As String
End Class

''' <summary>
''' Proc is sent to verIncidencias as "P"; any other member as "R".
''' </summary>
Public Enum TiposIncidencia
    ''' <summary>
    ''' With no explicit values, Proc is 0 and Devolucao is 1 by declaration order. Putting a new
    ''' member before Devolucao would change its number.
    ''' </summary>
    Proc
    Devolucao
End Enum

Public Class clsSeries
    Public Property Serie As String
    Public Property Descricao As String
    ''' <summary>
    ''' Por_Defeito starts False, and nothing in the class prevents several series from having it
    ''' set at once.
    ''' </summary>
    Public Property Por_Defeito As Boolean
End Class

Public Class clsConfiguracao
    Public Property Propriedade As String
    ''' <summary>
    ''' Valor is text whatever the setting holds, so the caller must convert numbers and flags read
    ''' from it.
    ''' </summary>
    Public Property Valor As String
End Class

''' <summary>
''' The application parameters, each kept in the configuration under its own key. The account
''' lists are kept as one text joined with ";".
''' </summary>
Public Class clsParametros
    Public Property SMTP_Server As String
    Public Property SMTP_User As String
    Public Property SMTP_Password As String
    Public Property SMTP_SSL As Boolean
    ''' <summary>
    ''' Until values are loaded, SMTP_Port is an Integer that starts at 0 and SMTP_SSL is a Boolean
    ''' that starts False.
    ''' </summary>
    Public Property SMTP_Port As Integer

    Public Property Filial As String
    Public Property Serie As String
    Public Property TipoDoc As String
    Public Property Pasta_Upload_PODs As String

    Public Property UPS_Empresa As String
    Public Property UPS_Contacto As String
    Public Property UPS_Morada1 As String
    Public Property UPS_Morada2 As String
    Public Property UPS_Pais As String
    Public Property UPS_Localidade As String
    Public Property UPS_Telefone As String
    Public Property UPS_FAX As String
    Public Property UPS_NIF As String
    Public Property UPS_Conta_UPS As String
    Public Property UPS_PastaXML As String
    ''' <summary>
    ''' Each account list is created empty with the object, so it can be added to or looped over
    ''' without a Nothing check. The String properties differ: they start as Nothing.
    ''' </summary>
    Public Property UPS_Contas As New List(Of String)
    Public Property UPS_User As String
    Public Property UPS_Password As String

    Public Property Envialia_Contas As New List(Of String)

    Public Property Chronopost_Contas As New List(Of String)
    Public Property ChronopostFolder As String

    Public Property Ochoa_Contas As New List(Of String)
    Public Property Ochoa_Conta As String
    Public Property Ochoa_Password As String

    Public Property Medur_Conta As String
    Public Property Medur_Praca As String

    Public Property Transporta_Contas As New List(Of String)
    Public Property TransportaContaDAC As String
    Public Property TransportaFolder As String

    Public Property Redur_Contas As New List(Of String)
    Public Property Redur_Prefixo_Cliente As String
    Public Property Redur_Codigo_Cliente As String
    Public Property Redur_Codigo_Remetente As String
    Public Property Redur_Codigo_Produto As String
    Public Property Redur_Codigo_Documentacao As String
    Public Property Redur_TipodeMercancia As String
    Public Property RedurFolder As String

    Public Property GLS_Contas As New List(Of String)
    Public Property GLSFile As String
    Public Property GLSFolder As String

    ''' <summary>
    ''' These amounts and percentages are Decimal and read 0 until set, so a missing value behaves
    ''' as zero rather than raising an error.
    ''' </summary>
    Public Property Caixa_Irregular_Valor As Decimal
    Public Property Contra_Reembolso_Internacional As Decimal
    Public Property Contra_Reembolso_Nacional As Decimal
    Public Property Seguro_Internacional_Percentagem As Decimal
    Public Property Seguro_Internacional_Valor_Minimo As Decimal
    Public Property Seguro_Nacional_Percentagem As Decimal
    Public Property Seguro_Nacional_Valor_Minimo As Decimal

    Public Property SMSTexto As String

    Public Property EmpresaNome As String
    Public Property EmpresaContacto As String
    Public Property EmpresaTelefone As String
    Public Property EmpresaMorada1 As String
    Public Property EmpresaMorada2 As String
    Public Property EmpresaCodigoPostal As String
    Public Property EmpresaLocalidade As String
    Public Property EmpresaPais As String

    Public Property ImpressaoEspLevDireto As New List(Of String)
    Public Property PastaTabelas As String
    Public Property PastaAnexos As String
    Public Property AprovacaoFreteClienteContas As New List(Of String)
End Class

Public Class clsEmpresas
    ''' <summary>
    ''' A company code and name, with an Ativo flag that starts False when not set.
    ''' </summary>
    Public Property Empresa As String
    Public Property Nome As String
    Public Property Ativo As Boolean
End Class

Public Class clsEmpresa_Servicos
    Public Property Empresa As String
    Public Property Servico As String
    Public Property Nome As String
End Class

Public Class clsCodigos_Postais
    Public Property Pais As String
    ''' <summary>
    ''' Codigo_Postal is text, so a code with a leading zero or a hyphen keeps its exact form.
    ''' </summary>
    Public Property Codigo_Postal As String
    Public Property Localidade As String
End Class

''' <summary>
''' An internal postal code: the branch and route that serve it.
''' </summary>
Public Class CodigoPostalInterno
    Public Property CodigoPostal As String
    Public Property Localidade As String
    Public Property Filial As String
    Public Property Rota As String
End Class

Public Class Feriado
    ''' <summary>
    ''' Data is a Date, which also carries a time of day. A holiday stored with a time other than
    ''' midnight will not equal the same day at midnight.
    ''' </summary>
    Public Property Data As Date
    Public Property Descricao As String
End Class

Public Class Log
    Public Property Operador As String
    ''' <summary>
    ''' Data is a non-nullable Date, so an entry built without it holds Date.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Public Property Data As Date
    Public Property Descricao As String
End Class

Public Class MetodoPagamento
    Public Property Metodo As String
End Class

Public Class ContaEnvialia
    Public Property Agencia As String
    Public Property Conta As String
    Public Property Nome As String
End Class

Public Class ContaGoExpress
    Public Property Conta As String
    Public Property Nome As String
End Class

Public Class TransportaObjectTracking
    Public Property ObjectIdentifier As String
    Public Property BookingNumber As String
    Public Property Observations As String
    Public Property EventOn As Date
    Public Property ScanCode As String
    Public Property PODLink As String
    Public Property DNLink As String
    ''' <summary>
    ''' RowVersion is kept as text and IsDeleted as a flag on each row, the same pair that
    ''' TransportaRouting carries.
    ''' </summary>
    Public Property RowVersion As String
    Public Property IsDeleted As Boolean
End Class

Public Class TransportaRouting
    Public Property Pais As String
    Public Property CodigoPostal As String
    Public Property Localizacao As String
    Public Property Servico As String
    Public Property DeliveryOfficeCode As String
    Public Property RouteCode As String
    ''' <summary>
    ''' The cut-off and window bounds are full Date values, not TimeSpans, so each carries a
    ''' calendar day as well as the time of day.
    ''' </summary>
    Public Property PickupCutOff As Date
    Public Property PickupWindowsStart As Date
    Public Property PickupWindowsEnd As Date
    Public Property RowVersion As String
    Public Property IsDeleted As Boolean
End Class

Public Class EnvialiaAgencia
    Public Property Agencia As String
    Public Property Nome As String
End Class

''' <summary>
''' Pairs a postal code with an Envialia agency code, both as text.
''' </summary>
Public Class EnvialiaCodigoPostalAgencia
    Public Property CodigoPostal As String
    Public Property Agencia As String
End Class

Public Class GoExpressPOD
    ''' <summary>
    ''' ID is a Guid, so an object built without setting it holds Guid.Empty.
    ''' </summary>
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property PODLink As String
End Class
