' A screen's button as the browser posts it: the AjaxExecute URL of its onclick (or onchange), each '+ ... +' piece read from
' the page's fields ($('id').value, .checked, PadLeftNumber) as the user left them, Digitati giving what the user typed.
Friend Module PulsantiSchermo
    Function Invio(Html As String, Contiene As String, Optional Digitati As Dictionary(Of String, String) = Nothing) As String
        Dim Testo = HttpUtility.HtmlDecode(Html)
        Dim M = Regex.Matches(Testo, "AjaxExecute\('(app=(?:(?!AjaxExecute\(')[^\n])*?)','").Cast(Of Match).FirstOrDefault(Function(x) x.Groups(1).Value.Contains(Contiene))
        If M Is Nothing Then Return ""
        Return Regex.Replace(M.Groups(1).Value, "'\s*\+(.*?)\+\s*'", Function(p) Valuta(Html, p.Groups(1).Value, Digitati))
    End Function

    ' One '+ ... +' piece: the values it reads, joined (PadLeftNumber pads to its width), URL-encoded unless it is a bare $('id').value.
    Private Function Valuta(Html As String, Pezzo As String, Digitati As Dictionary(Of String, String)) As String
        Dim Valori As New List(Of String)
        For Each R As Match In Regex.Matches(Pezzo, "(PadLeftNumber\()?\$\('([^']*)'\)\.(value|checked)(?:\s*,\s*(\d+)\))?|encodeURIComponent\('([^']*)'\)")
            If R.Groups(5).Success Then Valori.Add(R.Groups(5).Value) : Continue For
            Dim V = Campo(Html, R.Groups(2).Value, R.Groups(3).Value = "checked", Digitati)
            If R.Groups(1).Success Then V = V.PadLeft(CInt(R.Groups(4).Value), "0"c)
            Valori.Add(V)
        Next
        Dim Tutto = String.Join("", Valori)
        Return If(Pezzo.Contains("encodeURIComponent"), Uri.EscapeDataString(Tutto), Tutto)
    End Function

    Private Function Campo(Html As String, Id As String, Spunta As Boolean, Digitati As Dictionary(Of String, String)) As String
        If Digitati IsNot Nothing Then
            For Each D In Digitati
                If Id.EndsWith("_" & D.Key) Then Return D.Value
            Next
        End If
        ' The tag whose id is Id (attribute values may hold ">"), and for a textarea or select its content.
        Const Attributi = "(?:[^>""]|""[^""]*"")*"
        Dim Tag = Regex.Match(Html, "<(input|textarea|select)\b" & Attributi & "\bid=""" & Regex.Escape(Id) & """" & Attributi & ">")
        If Not Tag.Success Then Return ""
        If Spunta Then Return If(Regex.IsMatch(Regex.Replace(Tag.Value, """[^""]*""", ""), "\bchecked\b"), "true", "false")
        If Tag.Groups(1).Value <> "input" Then
            Dim Contenuto = Html.Substring(Tag.Index + Tag.Length)
            Contenuto = Contenuto.Substring(0, Math.Max(0, Contenuto.IndexOf("</" & Tag.Groups(1).Value, StringComparison.Ordinal)))
            If Tag.Groups(1).Value = "textarea" Then Return HttpUtility.HtmlDecode(Contenuto.Trim)
            Dim Scelta = Regex.Match(Contenuto, "<option\b[^>]*\bselected\b[^>]*>")
            If Not Scelta.Success Then Scelta = Regex.Match(Contenuto, "<option\b[^>]*>")
            Return HttpUtility.HtmlDecode(Regex.Match(Scelta.Value, "\bvalue=""([^""]*)""").Groups(1).Value)
        End If
        Return HttpUtility.HtmlDecode(Regex.Match(Tag.Value, "\bvalue=""([^""]*)""").Groups(1).Value)
    End Function
End Module
