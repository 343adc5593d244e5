''' <summary>
''' Plain data holders for countries, with Boolean flags and a VAT rule kept as text, for states
''' named within a country, and for VAT rules.
''' </summary>
Public Class clsPaises
    Public Property Pais As String
    Public Property Nome As String
    Public Property Factura As Boolean
    Public Property Guia As Boolean
    Public Property Regra_Iva As String
    Public Property UE As Boolean
End Class

Public Class PaisEstado
    Public Property Pais As String
    Public Property Estado As String
    Public Property Nome As String
End Class

Public Class clsRegras_Iva
    Public Property Codigo As String
    Public Property Descricao As String
    Public Property IVA As String
End Class
