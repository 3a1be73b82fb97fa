Imports System.Text.RegularExpressions

Public Module Colors

    ''' <summary>Default color for application Header, from screen logo</summary>
    Public Const AppDefaultColor As String = "#1c164d"
    ''' <summary>
    ''' These use three-digit shorthand. ColorFromHEX doubles each digit, so "#f60" becomes
    ''' #FF6600.
    ''' </summary>
    Public Const HEXGreen As String = "#090"
    Public Const HEXOrange As String = "#f60"
    Public Const HEXRed As String = "#c00"
    Public Const HEXBlack As String = "#000"
    Public Const HEXWhite As String = "#fff"

    ''' <summary>Default color for dark Orange</summary>
    Public Const HexDarkOrange As String = "#f76300"

    ''' <summary>Restituisce un colore dal codice HEX indicate</summary>
    ''' <param name="HexString">Il colore in formato HEX (#RRGGBB o #RGB)</param>
    ''' <returns>Un oggetto color con il valore passato, o nero se formattato non correttamente</returns>
    Public Function ColorFromHEX(HexString As String) As System.Drawing.Color

        'Restituisco il valore standardizzato
        If Regex.IsMatch(If(HexString, "").Trim, "^#?(?:[0-9A-F]{3}){1,2}$", RegexOptions.IgnoreCase) Then
            ' Accepts 3 or 6 hex digits in any case, with or without "#". Eight-digit codes
            ' with alpha do not match.
            Return System.Drawing.ColorTranslator.FromHtml("#" & HexString.Trim.TrimStart("#"c))
        End If
        ' Null, blank and malformed input give Black instead of an exception, so "#000" and
        ' bad input look the same. IsValidHexColor tells them apart.
        Return System.Drawing.Color.Black

    End Function

    ''' <summary>Controlla che la stringa HEX sia nel formato corretto</summary>
    ''' <param name="HexString">Il colore in formato HEX (#RRGGBB o #RGB)</param>
    ''' <returns>True se il tipo è porrettamente formattato, false altrimenti</returns>
    Public Function IsValidHexColor(HexString As String) As Boolean

        'Restituisco il valore standardizzato
        Return Regex.IsMatch(If(HexString, "").Trim, "^#?(?:[0-9A-F]{3}){1,2}$", RegexOptions.IgnoreCase)

    End Function

End Module
