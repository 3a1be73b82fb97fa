Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module IntegerExtensions

        ''' <summary>Restituisce la rappresentazione di un dato numero in base base</summary>
        ''' <param name="Value">Il valore da convertire</param>
        ''' <param name="Base">La base da usare (compresa tra 2 e 36)</param>
        ''' <param name="Length">La lunghezza minima dei dati; 0=la stringa verrà troncata, x=verrà aggiunto lo 0 iniziale per raggiungere il numero di caratteri indicato</param>
        <Extension()>
        Public Function ToBase(ByVal Value As Integer, ByVal Base As Integer, ByVal Length As Integer) As String
            ' The digit table below has 36 characters, which is what bounds the base.
            If Base > 36 OrElse Base < 2 Then Throw New ArgumentException("Base must be >= 2 AND <= 36")
            Dim maxBufferLenght As Integer = 32
            Dim buffer(maxBufferLenght - 1) As Char
            ' Length becomes the buffer index where the output must start, so it is expected in
            ' 0..32. With Length 4 the target is 28 and exactly four characters are produced.
            Length = 32 - Length ' Adatto la lunghezza della stringa alla dimensione dell'array
            Dim i, pos As Integer
            pos = maxBufferLenght
            ' Runs at least once, so zero gives "0". It stops when the target length is reached
            ' and keeps only the low-order digits: 255 in base 16 with Length 1 gives "F". Length
            ' 0 behaves like 1.
            Do
                i = Value Mod Base
                pos -= 1
                buffer(pos) = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ".Chars(i)
                Value \= Base
            Loop While Value > 0 AndAlso Length < pos
            ' Left-pads with zeros: 255 in base 16 with Length 4 gives "00FF".
            While Length < pos
                pos -= 1
                buffer(pos) = "0"c
            End While
            Dim traduzione(maxBufferLenght - pos - 1) As Char
            Array.Copy(buffer, pos, traduzione, 0, maxBufferLenght - pos)
            Return New String(traduzione)
        End Function

        ''' <summary>Converte un valore in formato Date in un oggetto DateTime</summary>
        ''' <param name="Value">Valore da convertire (in formato YYYYMMDD)</param>
        ''' <returns>Un oggetto datetime rapprensentante la data codificata in Value</returns>
        ''' <remarks>Compatibile con le funzioni classiche</remarks>
        <Extension>
        Public Function ToDate(ByVal Value As Integer) As Date
            ' Throws FormatException unless the digits form a valid yyyyMMdd date. Parsing does
            ' not follow the current culture.
            Return Date.ParseExact(CStr(Value), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
        End Function

        ''' <summary>Converte una data in formato interno (YMD) in formato locale (dd/MM/yyyy)</summary>
        ''' <param name="Value">Data da visualizzare</param>
        ''' <returns>Una stringa nel formato delle impostazioni della macchina con la data</returns>
        <Extension()>
        Public Function ToDateString(ByVal Value As Integer) As String

            ' An invalid value yields an empty string instead of the exception from ToDate. "/" is
            ' the culture's date separator, so 20240315 shows as 15/03/2024 only where that
            ' separator is "/".
            Return If(IsIntDate(CStr(Value)), ToDate(Value).ToString("dd/MM/yyyy"), "")

        End Function

        ''' <summary>The date of an internal yyyyMMdd number, as DateFromString of its text.</summary>
    <Runtime.CompilerServices.Extension()>
    Public Function DateFromString(Value As Integer) As Date
        Return DateTimeExtensions.DateFromString(Value.ToString)
    End Function

End Module
End Namespace
