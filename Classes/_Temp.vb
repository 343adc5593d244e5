' TEMPORARY placeholders for types other developers own.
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
Public Class Reuniao
    Public Property Reuniao As Guid
    Public Property DataReuniao As Date
End Class
Public Class Alerta
End Class
Public Class clsTipos_Pacote
    Public Property Pacote As String
    Public Property Descricao As String
End Class
Public Class clsZona_Clientes
End Class
