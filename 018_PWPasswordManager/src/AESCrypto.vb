' Encrypts a string with AES in CFB mode under a key and IV supplied by the caller, and returns
' the raw ciphertext. The text passes through a StreamWriter into a CryptoStream over a
' MemoryStream. Any failure goes back to the caller, including a key or IV whose length AES does
' not accept.
Imports System.IO
Imports System.Security.Cryptography
Imports TelnoVan
''' <summary>
''' Classe che gestisce la Criptazione e decriptazione AES
''' </summary>
''' <remarks></remarks>
Friend Class AESCrypto

    Public Shared Function AES_Encrypt(ByVal PlainText As String, ByVal Key As Byte(), ByVal IV As Byte()) As Byte()
        Dim encrypted As Byte() = Nothing
        Try
            '***Check argomenti
            If String.Concat(PlainText, "").Trim = "" Then Throw New Exception("er_PlainText")
            If Key Is Nothing OrElse Key.Length = 0 Then Throw New Exception("er_Key")
            If IV Is Nothing OrElse IV.Length = 0 Then Throw New Exception("er_Key")
            '***Algorithmn AES
            Using aesAlg As Aes = Aes.Create()
                aesAlg.Key = Key
                aesAlg.IV = IV
                aesAlg.Mode = CipherMode.CFB
                '***Creo l'ENComressor
                Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)
                Using msEncrypt As New MemoryStream()
                    Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                        Using swEncrypt As New StreamWriter(csEncrypt)
                            swEncrypt.Write(PlainText)
                        End Using
                        ' The bytes are read only after the writer's Using block ends, because
                        ' disposing the writer flushes and closes the CryptoStream, which writes
                        ' the final block.
                        encrypted = msEncrypt.ToArray()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
        Return encrypted
    End Function

End Class
