Public NotInheritable Class Seguranca

    Public Shared Function Hash(ByVal Texto As String, ByVal Tipo As String) As String
        Dim UE As New System.Text.UnicodeEncoding()
        Dim bytesTexto() As Byte = UE.GetBytes(Texto)
        Return System.BitConverter.ToString(CType(System.Security.Cryptography.CryptoConfig.CreateFromName(Tipo), System.Security.Cryptography.HashAlgorithm).ComputeHash(bytesTexto))
    End Function
    Public Shared Function Encriptar(ByVal Texto As String) As String
        Return Encriptar("CHAVE_SECRETA_AQUI", Texto)
    End Function
    Public Shared Function Encriptar(ByVal chave As String, ByVal Texto As String) As String
        Dim bytes() As Byte = New Byte(-1) {}
        Dim bytesIV() As Byte = New Byte() {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

        'Try.
        Try
            bytes = System.Text.Encoding.UTF8.GetBytes(Left(chave, 8))
            'Crypto object to set IV and key.
            Dim crypto As New System.Security.Cryptography.DESCryptoServiceProvider()
            'Get bytes for text.
            Dim bytesText() As Byte = System.Text.Encoding.UTF8.GetBytes(Texto)

            'Memory stream to write to.
            Dim ms As New System.IO.MemoryStream()
            'Set up encrypting.
            Dim encrypt As New System.Security.Cryptography.CryptoStream(ms, crypto.CreateEncryptor(bytes, bytesIV), System.Security.Cryptography.CryptoStreamMode.Write)

            'Write to the memory stream.
            encrypt.Write(bytesText, 0, bytesText.Length)
            'Finish writing.
            encrypt.FlushFinalBlock()
            'Get string.
            Return Convert.ToBase64String(ms.ToArray)
        Catch exp As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function Desencriptar(ByVal Texto As String) As String
        Return Desencriptar("CHAVE_SECRETA_AQUI", Texto)
    End Function
    Public Shared Function Desencriptar(ByVal chave As String, ByVal Texto As String) As String
        Dim bytes() As Byte = New Byte(-1) {}
        Dim bytesIV() As Byte = New Byte() {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Dim bytesText(Texto.Length) As Byte

        'Try.
        Try
            bytes = System.Text.Encoding.UTF8.GetBytes(Left(chave, 8))
            'Crypto object to set IV and key.
            Dim crypto As New System.Security.Cryptography.DESCryptoServiceProvider()
            'Get bytes for text.
            bytesText = Convert.FromBase64String(Texto)

            'Memory stream to write to.
            Dim ms As New System.IO.MemoryStream()
            'Set up decrypting.
            Dim decry As New System.Security.Cryptography.CryptoStream(ms, crypto.CreateDecryptor(bytes, bytesIV), System.Security.Cryptography.CryptoStreamMode.Write)

            'Write to the memory stream.
            decry.Write(bytesText, 0, bytesText.Length)
            'Finish writing.
            decry.FlushFinalBlock()
            'Get string.
            Return System.Text.Encoding.UTF8.GetString(ms.ToArray)
        Catch exp As Exception
            Return Nothing
        End Try
    End Function
End Class
