' Computes the table-driven CRC-32 of a byte array. The shared constructor fills a 256-entry
' lookup table once from the reflected polynomial. ComputeChecksum then starts from all ones,
' consumes one byte per step and inverts the result. PWPasswordManager uses it to turn weekday
' names into short hex seeds.
Imports System.Security.Cryptography
Friend Class Crc32

    Private Shared table() As UInteger

    Shared Sub New()

        Dim poly As UInteger = &HEDB88320UI
        table = New UInteger(255) {}
        Dim temp As UInteger = 0
        Dim i As Integer
        Dim j As Integer
        i = 0
        While i <= UBound(table)
            temp = CUInt(i)
            j = 8
            While j >= 1
                If (temp And 1) = 1 Then
                    temp = (temp >> 1) Xor poly
                Else
                    temp >>= 1
                End If
                j = j - 1
            End While
            table(i) = temp
            i = i + 1
        End While
    End Sub

    Public Shared Function ComputeChecksum(bytes As Byte()) As UInteger
        Dim crc As UInteger = &HFFFFFFFFUI
        Dim index As Byte
        Dim i As Integer
        i = 0
        While i <= bytes.Length - 1
            index = CByte(((crc) And &HFF) Xor bytes(i))
            crc = ((crc >> 8) Xor table(index))
            i = i + 1
        End While
        Return Not crc
    End Function

End Class
