' The maker's helper library (Transportes.Global.Common) is missing: this holds what the DAL calls.
Imports System.Security.Cryptography

Namespace Global.Transportes.Global.Common.TextFormat

    Public NotInheritable Class RandomPassword

        Private Const Caracteres As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789"

        ''' <summary>
        ''' A new password of eight letters and digits, each drawn by RandomNumberGenerator.
        ''' </summary>
        Public Shared Function Generate() As String
            Return RandomNumberGenerator.GetString(Caracteres, 8)
        End Function
    End Class

End Namespace
