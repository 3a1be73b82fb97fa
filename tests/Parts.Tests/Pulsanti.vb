' A button of a screen as the browser runs it: the AjaxExecute of its onclick, its URL evaluated as the browser evaluates
' the '+ ... +' pieces (a field's value, a literal), the fields the user fills given by the end of their id.
Friend Module Pulsanti
    ' The URL of the first AjaxExecute whose URL holds each of the given pieces (e.g. "azione=versaquantita&").
    Function Clic(Html As String, Pezzi As String(), Optional Campi As Dictionary(Of String, String) = Nothing) As String
        Dim H = HttpUtility.HtmlDecode(Html)
        For Each M As Match In Regex.Matches(H, "AjaxExecute\(\s*'")
            Dim I = M.Index + M.Length, Url = Valuta(H, I, Campi)
            If Pezzi.All(Function(P) (Url & "&").Contains(P)) Then Return Url
        Next
        Return ""
    End Function

    ' A JavaScript string expression from H(I) (just past its first quote) on: terms joined by +, up to the argument's end.
    Private Function Valuta(H As String, ByRef I As Integer, Campi As Dictionary(Of String, String)) As String
        Dim S As New Text.StringBuilder
        I -= 1
        Do
            Dim Inizio = I, Livello = 0
            While I < H.Length
                Dim C = H(I)
                If C = "'"c Then I += 1 : Letterale(H, I) : Continue While
                If Livello = 0 AndAlso (C = "+"c OrElse C = ","c OrElse C = ")"c) Then Exit While
                If C = "("c Then Livello += 1
                If C = ")"c Then Livello -= 1
                I += 1
            End While
            S.Append(Espressione(H.Substring(Inizio, I - Inizio).Trim, H, Campi))
            If I >= H.Length OrElse H(I) <> "+"c Then Return S.ToString
            I += 1
        Loop
    End Function

    ' Skips the literal from H(I) (just past its opening quote) to its closing quote; I is left past the quote.
    Private Sub Letterale(H As String, ByRef I As Integer)
        While I < H.Length AndAlso H(I) <> "'"c
            If H(I) = "\"c Then I += 1
            I += 1
        End While
        I += 1
    End Sub

    Private Function Espressione(E As String, H As String, Campi As Dictionary(Of String, String)) As String
        Dim M = Regex.Match(E, "^(encodeURIComponent|escape)\((.*)\)$")
        If M.Success Then Return HttpUtility.UrlEncode(Espressione(M.Groups(2).Value.Trim, H, Campi))
        M = Regex.Match(E, "^\$\('([^']*)'\)\.(value|checked)$")
        If M.Success Then Return Campo(M.Groups(1).Value, H, Campi, M.Groups(2).Value = "checked")
        M = Regex.Match(E, "^PadLeftNumber\((.*),\s*(\d+)\)$")
        If M.Success Then Return Espressione(M.Groups(1).Value.Trim, H, Campi).PadLeft(CInt(M.Groups(2).Value), "0"c)
        M = Regex.Match(E, "^'(.*)'$", RegexOptions.Singleline)
        If M.Success Then Return Regex.Unescape(M.Groups(1).Value)
        Return ""
    End Function

    ' A field's value: the user's, else the one the screen drew (an input's value or check, a select's selected option).
    Private Function Campo(Id As String, H As String, Campi As Dictionary(Of String, String), Spunta As Boolean) As String
        If Campi IsNot Nothing Then
            For Each C In Campi
                If Id.EndsWith(C.Key, StringComparison.OrdinalIgnoreCase) Then Return C.Value
            Next
        End If
        If Spunta Then Return Regex.IsMatch(H, "<input(?=[^>]*\sid=""" & Regex.Escape(Id) & """)[^>]*\schecked=").ToString.ToLower
        Dim M = Regex.Match(H, "<input(?=[^>]*\sid=""" & Regex.Escape(Id) & """)[^>]*\svalue=""([^""]*)""")
        If M.Success Then Return M.Groups(1).Value
        M = Regex.Match(H, "<select[^>]*\sid=""" & Regex.Escape(Id) & """.*?</select>", RegexOptions.Singleline)
        If M.Success Then Return Regex.Match(M.Value, "<option selected=""selected"" value=""([^""]*)""").Groups(1).Value
        Return ""
    End Function
End Module
