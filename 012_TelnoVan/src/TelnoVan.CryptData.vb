' Provides three pairs of string transforms used elsewhere in the class, a Sunday-of-Easter date
' calculation, and a SHA-256 hex digest. CryptData and DecryptData turn each ASCII character into
' three decimal digits by shifting it with an alternating offset, and they must undo each other.
' S_CryptData and S_DecryptData do the same without error handling. SessionCryptData XORs the text
' with three keys, one of them fixed and two taken from the session id and Login.IDLogin, then
' encrypts the result with Rijndael. SessionDecryptData reverses those two steps in the opposite
' order, so it needs the same session id and login.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.ComponentModel

Partial Public Class TelnoVan

#Region "PW function"

    '************************
    'NOME - CALCOLA DOMENICA PASQUA'
    'INPUT - <Anno> Anno inserito'
    'OUTPUT - <CalcolaDomenicaPasqua> Restituisce la data relativa alla domenica di Pasqua relativa all'anno inserito''
    Public Function CalcolaDomenicaPasqua(ByVal Anno As Integer) As Date
        ' Description: Algoritmo di Butcher per la data della Domenica di Pasqua

        Dim a, b, c, d, e, m, n, Giorno, Mese As Integer

        a = Anno Mod 19
        b = Anno \ 100
        c = Anno Mod 100
        d = b \ 4
        e = b Mod 4
        m = (8 * b + 13) \ 25
        n = (19 * a + b - d - m + 15) Mod 30

        ' n\28 is 1 only for n = 28 or 29. So 29 becomes 28, and 28 becomes 27 only when a > 10
        ' (then (21-a)\11 is 0). Every other n is kept.
        Giorno = n - (n \ 28) * (1 - (n \ 28) * (29 \ (n + 1)) * ((21 - a) \ 11))
        ' The day is counted from 1 March. Example 2024: a=10, b=20, d=5, m=6, n=4, and 2521 Mod 7
        ' = 1, so Giorno = 4-1+28 = 31, giving 31 March.
        Giorno = Giorno - ((Anno + (Anno \ 4) + Giorno + 2 - b + d) Mod 7) + 28

        Mese = 3
        ' A count past 31 spills into April. For example 33 becomes 2 April.
        If Giorno > 31 Then
            Mese += 1
            Giorno = Giorno - 31
        End If

        ' There is no Try here, so a year that Date cannot hold throws to the caller.
        Return New Date(Anno, Mese, Giorno)

    End Function

#End Region

#Region "Crypting routines"

    ''' <summary>
    ''' Function to crypt a string
    ''' </summary>
    ''' <param name="Data">String to be encrypted</param>
    ''' <returns>Encrypted string</returns>
    Public Function CryptData(ByVal Data As String) As String

        ' Any exception is logged and gives "". An empty Data also gives "", so "" alone does not
        ' mean failure.
        Try

            Dim StrCrypted As String
            Dim DataChar As Char
            Dim NumCrypted As Integer
            Dim ByteChar As Byte()
            Dim ASCIIEncoding As Encoding

            CryptData = ""

            ' After the negation at the top of each pass, the offsets run -10, +10, -12, +12, …
            ' -30, +30, -32. The lines at the end of the loop then restart the cycle, which is 23
            ' characters long.
            NumCrypted = 10

            ASCIIEncoding = System.Text.Encoding.ASCII

            For Each DataChar In Data
                NumCrypted = NumCrypted * -1
                ' Encoding.ASCII turns a non-ASCII character into "?", so such characters do not
                ' come back on decryption.
                ByteChar = ASCIIEncoding.GetBytes(CStr(DataChar))
                ' A code below the offset overflows Byte. For example, a tab (9) minus 10 is -1,
                ' and CByte throws, so the result is "".
                ByteChar(0) = CByte(ByteChar(0) + NumCrypted)
                ' Each character gives exactly three digits. For example "AB" gives 65-10 = "055"
                ' then 66+10 = "076", so "055076".
                StrCrypted = ByteChar(0).ToString("000")
                CryptData = CryptData & StrCrypted
                If NumCrypted < -30 Then NumCrypted = 8
                If NumCrypted > 0 Then NumCrypted += 2
            Next

            Return CryptData

        Catch ex As Exception
            Call LogRecord(ex, "TORVOVEL")
            Return ""

        Finally


        End Try

    End Function

    ''' <summary>
    ''' Decrypts a string
    ''' </summary>
    ''' <param name="Data">The string to be decrypted</param>
    ''' <returns>Decrypted string</returns>
    Public Function DecryptData(ByVal Data As String) As String

        Try

            Dim Pos As Integer
            Dim StrCrypted As String
            Dim NumCrypted As Integer
            Dim ByteChar() As Byte = New Byte(0) {}
            Dim ASCIIEncoding As Encoding

            DecryptData = ""
            ' The start is the opposite of CryptData's, so the first pass adds 10, undoing the
            ' -10. The resets at the end mirror the same 23-step cycle.
            NumCrypted = -10

            ASCIIEncoding = System.Text.Encoding.ASCII

            ' Input is read in 3-digit chunks, and a trailing one or two characters are ignored.
            ' Byte.Parse throws on non-digits or values above 255, and the result is then "".
            For Pos = 0 To Data.Length - 3 Step 3
                NumCrypted = NumCrypted * -1
                ByteChar(0) = CByte(System.Byte.Parse(Data.Substring(Pos, 3)) + NumCrypted)
                StrCrypted = ASCIIEncoding.GetString(ByteChar)
                DecryptData = DecryptData & StrCrypted
                If NumCrypted > 30 Then NumCrypted = -8
                If NumCrypted < 0 Then NumCrypted = NumCrypted - 2
            Next

            Return DecryptData

        Catch ex As Exception
            Call LogRecord(ex, "TORVOVEL")
            Return ""

        Finally


        End Try

    End Function

    ''' <summary>
    ''' Produces the same digits as CryptData, but without a Try, so an overflow or a Nothing input
    ''' throws to the caller.
    ''' </summary>
    Public Function S_CryptData(ByVal Data As String) As String

        Dim StrCrypted As Text.StringBuilder
        Dim DataChar As Char
        Static ASCIIEncoding As Encoding = System.Text.Encoding.ASCII
        Dim ByteChar As Byte()
        Dim NumCrypted As Integer

        StrCrypted = New Text.StringBuilder

        NumCrypted = 10

        For Each DataChar In Data
            NumCrypted = NumCrypted * -1
            ByteChar = ASCIIEncoding.GetBytes(CStr(DataChar))
            ByteChar(0) = CByte(ByteChar(0) + NumCrypted)
            StrCrypted.Append(ByteChar(0).ToString("000"))
            If NumCrypted < -30 Then NumCrypted = 8
            If NumCrypted > 0 Then NumCrypted += 2
        Next

        S_CryptData = StrCrypted.ToString

    End Function

    ''' <summary>
    ''' Shared, so it needs no instance. Like S_CryptData it has no Try, and parse errors propagate.
    ''' </summary>
    Public Shared Function S_DecryptData(ByVal Data As String) As String

        Dim Pos As Integer

        Static ASCIIEncoding As Encoding = System.Text.Encoding.ASCII

        Dim StrDecrypted As Text.StringBuilder
        Dim NumCrypted As Integer
        Dim ByteChar As Byte()

        StrDecrypted = New Text.StringBuilder

        ReDim ByteChar(0)

        NumCrypted = -10

        For Pos = 0 To Data.Length - 3 Step 3
            NumCrypted = NumCrypted * -1
            ByteChar(0) = CByte(System.Byte.Parse(Data.Substring(Pos, 3)) + NumCrypted)
            StrDecrypted.Append(ASCIIEncoding.GetString(ByteChar))
            If NumCrypted > 30 Then NumCrypted = -8
            If NumCrypted < 0 Then NumCrypted = NumCrypted - 2
        Next

        S_DecryptData = StrDecrypted.ToString

    End Function

    Public Function SessionCryptData(ByVal AspSessionID As String, ByVal Data As String, Optional ByVal Mode As CryptMode = CryptMode.Crypt) As String

        Try

            ' Only Crypt and Mask are accepted. Any other value is logged and returns "".
            If Mode <> CryptMode.Crypt AndAlso Mode <> CryptMode.Mask Then Throw New Exception("er_InvalidMode")

            ' SessionDecryptData rebuilds this same key set, so it must run with the same session
            ' id and Login.IDLogin.
            Dim EncryptionKeys = {
                    Encoding.UTF8.GetBytes("ENCRYPTION_KEY_PLACEHOLDER"),
                    Encoding.UTF8.GetBytes(AspSessionID),
                    Encoding.UTF8.GetBytes("PW" & Login.IDLogin)
            }

            Dim ClearDataArray As Byte() = Encoding.UTF8.GetBytes(Data)
            ' The buffer is as long as the longest key or the text, whichever is greater. A 3-byte
            ' text with a 24-byte session id therefore yields at least 24 bytes.
            Dim FinalArray As Byte() = New Byte(System.Math.Max(EncryptionKeys.Max(Function(x) x.Length), ClearDataArray.Length) - 1) {}
            Dim Result As String = ""

            For i As Integer = 0 To FinalArray.Length - 1
                ' Each key repeats cyclically through i Mod its length. The key bytes are XORed
                ' together first.
                Dim [Xor] As Byte = EncryptionKeys(0)(i Mod EncryptionKeys(0).Length)
                For j As Integer = 1 To EncryptionKeys.Length - 1
                    [Xor] = [Xor] Xor EncryptionKeys(j)(i Mod EncryptionKeys(j).Length)
                Next
                ' Positions past the text XOR with 0, so they carry key bytes only. Decryption
                ' turns them back into NUL characters.
                [Xor] = [Xor] Xor If(i >= ClearDataArray.Length, Convert.ToByte(0), ClearDataArray(i))
                FinalArray(i) = [Xor]
            Next

            Dim Salt As String = ""
            Dim FinalHeader As String = ""
            Dim OnEnter As Boolean = True

            Select Case Mode
                Case CryptMode.Crypt
                    FinalHeader = "C"
                    OnEnter = True
                    Dim Bytes = New Byte(5) {}
                    Using Random As New RNGCryptoServiceProvider()
                        Random.GetBytes(Bytes)
                    End Using
                    ' Six bytes always encode to exactly 8 Base64 characters with no "=", which is
                    ' why SessionDecryptData reads a fixed 8 characters.
                    Salt = Convert.ToBase64String(Bytes).Substring(0, 8)
                Case CryptMode.Mask
                    FinalHeader = "M"
                    OnEnter = False
                    ' The salt is fixed, so Mask output is the same for the same text, session and
                    ' login, and the salt is not written into the output.
                    Salt = "aSNHRyk="
            End Select

            Dim SaltBytes As Byte() = Encoding.UTF8.GetBytes(Salt)

            Dim AlgorithmGenerator As New System.Security.Cryptography.Rfc2898DeriveBytes("ENCRYPTION_KEY_PLACEHOLDER", SaltBytes)
            Dim AlgorithmContainer As Rijndael = Rijndael.Create()

            ' The IV and the key come from one derived stream in this order. Decryption must take
            ' them in the same order.
            AlgorithmContainer.IV = AlgorithmGenerator.GetBytes(CType(AlgorithmContainer.BlockSize / 8, Integer)) '16 byte
            ' Rijndael.Create defaults to a 256-bit key, so 32 bytes are taken.
            AlgorithmContainer.Key = AlgorithmGenerator.GetBytes(CType(AlgorithmContainer.KeySize / 8, Integer)) 'Max Key for Rijndael. Change for lower values
            AlgorithmContainer.Padding = PaddingMode.PKCS7
            AlgorithmContainer.Mode = CipherMode.CFB

            Dim CryptoTransform As ICryptoTransform = AlgorithmContainer.CreateEncryptor()
            Dim Output As Byte() = CryptoTransform.TransformFinalBlock(FinalArray, 0, FinalArray.Length)
            CryptoTransform.Dispose()
            AlgorithmContainer.Dispose()
            AlgorithmGenerator.Dispose()

            ' The output is "C" + 8-character salt + Base64, or "M" + Base64.
            Return FinalHeader & If(OnEnter, Salt, "") & Convert.ToBase64String(Output)

        Catch ex As Exception
            Call LogRecord(ex, Me.Login.Utente)
            Return ""
        End Try

    End Function

    Public Function SessionDecryptData(ByVal AspSessionID As String, ByVal Base64Data As String) As String

        Try

            ' An empty input throws here and returns "".
            Dim Header = Base64Data.Substring(0, 1)
            Dim Salt As String = ""
            Dim StartPos As Integer = 0

            If Header = "C" Then
                Salt = Base64Data.Substring(1, 8)
                StartPos = 9
            ElseIf Header = "M" Then
                Salt = "aSNHRyk="
                StartPos = 1
            Else
                Throw New Exception("er_InvalidData")
            End If

            Dim SaltBytes As Byte() = Encoding.UTF8.GetBytes(Salt)

            ' Malformed Base64 throws, and the result is "".
            Dim InputArray As Byte() = Convert.FromBase64String(Base64Data.Substring(StartPos))

            Dim AlgorithmGenerator As New System.Security.Cryptography.Rfc2898DeriveBytes("ENCRYPTION_KEY_PLACEHOLDER", SaltBytes)
            Dim AlgorithmContainer As Rijndael = Rijndael.Create()

            AlgorithmContainer.IV = AlgorithmGenerator.GetBytes(CType(AlgorithmContainer.BlockSize / 8, Integer)) '16 byte
            ' This repeats the IV-then-key order of SessionCryptData, which decryption depends on.
            AlgorithmContainer.Key = AlgorithmGenerator.GetBytes(CType(AlgorithmContainer.KeySize / 8, Integer)) 'Max Key for Rijndael. Change for lower values
            AlgorithmContainer.Padding = PaddingMode.PKCS7
            AlgorithmContainer.Mode = CipherMode.CFB

            Dim CryptoTransform As ICryptoTransform = AlgorithmContainer.CreateDecryptor()
            Dim Output As Byte() = CryptoTransform.TransformFinalBlock(InputArray, 0, InputArray.Length)
            CryptoTransform.Dispose()
            AlgorithmContainer.Dispose()
            AlgorithmGenerator.Dispose()

            Dim EncryptionKeys = {
                    Encoding.UTF8.GetBytes("ENCRYPTION_KEY_PLACEHOLDER"),
                    Encoding.UTF8.GetBytes(AspSessionID),
                    Encoding.UTF8.GetBytes("PW" & Login.IDLogin)
            }

            Dim FinalArray As Byte() = New Byte(System.Math.Max(EncryptionKeys.Max(Function(x) x.Length), Output.Length) - 1) {}
            Dim Result As String = ""

            ' This undoes the key XOR byte for byte. The padding positions come back as zero
            ' bytes.
            For i As Integer = 0 To FinalArray.Length - 1
                Dim [Xor] As Byte = EncryptionKeys(0)(i Mod EncryptionKeys(0).Length)
                For j As Integer = 1 To EncryptionKeys.Length - 1
                    [Xor] = [Xor] Xor EncryptionKeys(j)(i Mod EncryptionKeys(j).Length)
                Next
                [Xor] = [Xor] Xor If(i >= Output.Length, Convert.ToByte(0), Output(i))
                FinalArray(i) = [Xor]
            Next

            ' Removing NULs strips the padding, but it also removes any NUL that was in the
            ' original text.
            Return Encoding.UTF8.GetString(FinalArray).Replace(CChar(Convert.ToChar(0)), "")

        Catch ex As Exception
            Call LogRecord(ex, Me.Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns 64 uppercase hex characters for the UTF-8 bytes of Input.
    ''' </summary>
    Public Shared Function SHA256Hash(ByVal Input As String) As String

        Dim Hash As Byte()
        Using SHA256Gen As New Security.Cryptography.SHA256Managed()
            Hash = SHA256Gen.ComputeHash(Encoding.UTF8.GetBytes(Input))
        End Using

        Dim Str As New Text.StringBuilder()

        For i As Integer = 0 To Hash.Length - 1
            ' "X2" gives two uppercase digits per byte. For example, 10 becomes "0A".
            Str.AppendFormat(Hash(i).ToString("X2"))
        Next

        Return Str.ToString()

    End Function

#End Region

End Class
