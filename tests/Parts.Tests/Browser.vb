' A screen's button as the browser runs it: its script run by Jint with the site's own scripts (Script/*.js, which every page loads).
Friend Module Browser
    ' The script that the element whose id ends with Chiave or whose class names it runs on click (or change), or with Chiave "script"
    ' the page's own script, holding Contiene, in Html; the page's inputs keep their values, Valori sets those whose id ends with a key.
    ' Returns the query it sends.
    Function Clic(Html As String, Chiave As String, Optional Contiene As String = "", Optional Valori As Dictionary(Of String, String) = Nothing) As String
        Dim Inviati = Esegui(Html, Function(Tag, Id, Classi, Evento) Evento.Contains(Contiene) AndAlso (Chiave = Tag OrElse (Id <> "" AndAlso Id.EndsWith(Chiave)) OrElse Classi.Contains(Chiave)), Valori, Function(x) True)
        Assert.True(Inviati IsNot Nothing, "no button " & Chiave & " in " & Html)
        Assert.True(Inviati.Count > 0, "nothing sent by " & Chiave & " in " & Html)
        Return Inviati.Last
    End Function

    ' Or the first element (or page script) that sends a query holding each of Pezzi (such as "azione=x&"): that query; "" if no
    ' element's script names them.
    Function Clic(Html As String, Pezzi As String(), Optional Valori As Dictionary(Of String, String) = Nothing) As String
        Dim Tiene = Function(Q As String) Pezzi.All(Function(P) (Q & "&").Contains(P))
        Dim Inviati = Esegui(Html, Function(Tag, Id, Classi, Evento) Pezzi.All(Function(P) Evento.Contains(P.TrimEnd("&"c))), Valori, Function(x) x.Any(Tiene))
        Return If(Inviati Is Nothing, "", Inviati.Last(Tiene))
    End Function

    ' The queries that the first element (tag, id, classes, script) Scelta takes sends when its script runs, or the next one's
    ' until Basta takes what is sent; Nothing if there is none.
    Private Function Esegui(Html As String, Scelta As Func(Of String, String, String(), String, Boolean), Valori As Dictionary(Of String, String), Basta As Func(Of List(Of String), Boolean)) As List(Of String)
        Dim Campi As New Dictionary(Of String, String), Spunte As New HashSet(Of String), Scripts As New List(Of String)
        For Each T As Match In Regex.Matches(Html, "<(\w+)\b((?:[^>""']|""[^""]*""|'[^']*')*)>")
            Dim A = Regex.Matches(T.Groups(2).Value, "([\w-]+)\s*=\s*""([^""]*)""").Cast(Of Match).GroupBy(Function(x) x.Groups(1).Value.ToLower).ToDictionary(Function(g) g.Key, Function(g) HttpUtility.HtmlDecode(g.First.Groups(2).Value))
            Dim Id = If(A.ContainsKey("id"), A("id"), ""), Tag = T.Groups(1).Value.ToLower, Fine = T.Index + T.Length
            Dim Evento = If(Tag = "script", Html.Substring(Fine, Html.IndexOf("</script>", Fine, StringComparison.OrdinalIgnoreCase) - Fine), If(A.ContainsKey("onclick"), A("onclick"), If(A.ContainsKey("onchange"), A("onchange"), If(A.ContainsKey("ondblclick"), A("ondblclick"), Nothing))))
            If Evento IsNot Nothing AndAlso Scelta(Tag, Id, If(A.ContainsKey("class"), A("class"), "").Split(" "c), Evento) Then Scripts.Add(Evento)
            If Id = "" Then Continue For
            If Tag = "input" Then
                Campi(Id) = If(A.ContainsKey("value"), A("value"), "")
                If A.ContainsKey("checked") Then Spunte.Add(Id)
            ElseIf Tag = "textarea" Then
                ' As a browser does, the line break right after the start tag is no part of the value.
                Campi(Id) = Regex.Replace(HttpUtility.HtmlDecode(Html.Substring(Fine, Html.IndexOf("</textarea>", Fine) - Fine)), "^\r?\n", "")
            ElseIf Tag = "select" Then
                Dim O = Regex.Matches(Html.Substring(Fine, Html.IndexOf("</select>", Fine) - Fine), "<option\b([^>]*)>").Cast(Of Match)
                Dim S = If(O.FirstOrDefault(Function(x) x.Groups(1).Value.Contains("selected")), O.FirstOrDefault)
                Campi(Id) = If(S Is Nothing, "", HttpUtility.HtmlDecode(Regex.Match(S.Groups(1).Value, "value=""([^""]*)""").Groups(1).Value))
            End If
        Next
        For Each Script In Scripts
            Dim Inviati = Esegui(Html, Script, Campi, Spunte, Valori)
            If Basta(Inviati) Then Return Inviati
        Next
        Return Nothing
    End Function

    ' What Script sends, run with the site's scripts on a page whose inputs hold Campi (Spunte checked), Valori set by the end of their id.
    Private Function Esegui(Html As String, Script As String, Campi As Dictionary(Of String, String), Spunte As HashSet(Of String), Valori As Dictionary(Of String, String)) As List(Of String)
        Dim Inviati As New List(Of String)
        Dim E As New Jint.Engine()
        E.SetValue("campo", New Func(Of String, Object)(Function(Id)
                                                             Dim K = If(Valori, New Dictionary(Of String, String)).Keys.FirstOrDefault(Function(x) Id.EndsWith(x))
                                                             Return If(K IsNot Nothing, Valori(K), If(Campi.ContainsKey(Id), Campi(Id), Nothing))
                                                         End Function))
        E.SetValue("spunta", New Func(Of String, Boolean)(Function(Id) Spunte.Contains(Id)))
        E.SetValue("invia", New Action(Of String)(Sub(U) Inviati.Add(U)))
        E.SetValue("caselle", New Func(Of String, String)(Function(Id) Caselle(Html, Id)))
        ' An element that holds checkboxes or radio buttons (a table of rows to tick, a choice of modes) lists those of the kinds named to querySelectorAll.
        E.Execute("function contenitore(id, el) { var c = caselle(id); el.querySelectorAll = function (s) { return c == null ? [] : JSON.parse(c).filter(function (a) { return s.indexOf('type=' + a.type) >= 0; }).map(function (a) { return { checked: a.checked != null, getAttribute: function (k) { return a[k.toLowerCase()]; } }; }); }; return el; }")
        ' The page's inputs and other elements with an id: each one object, that keeps what scripts set on it and takes children (as a div).
        Dim Ids = New HashSet(Of String)(Regex.Matches(Html, "\bid=""([^""]+)""").Cast(Of Match).Select(Function(x) x.Groups(1).Value))
        E.SetValue("haid", New Func(Of String, Boolean)(Function(Id) Ids.Contains(Id)))
        ' The element an [id$="..."] selector names: the first id that ends so.
        E.SetValue("finisce", New Func(Of String, String)(Function(Fine) Campi.Keys.Concat(Ids).FirstOrDefault(Function(x) x.EndsWith(Fine))))
        E.Execute("var window = this, navigator = { userAgent: '' }, finestre = {}, elementi = {}; function elemento(t) { return { tagName: t, style: {}, appendChild: function () { } }; }" &
                  "var document = { addEventListener: function () { }, createElement: elemento, querySelector: function (s) { var m = /^\[id\$=""([^""]+)""\]$/.exec(s), id = m ? finisce(m[1]) : null; return id ? document.getElementById(id) : null; }, getElementById: function (id) { var v = campo(id); return v == null ? finestre[id] || elementi[id] || (haid(id) || caselle(id) != null ? (elementi[id] = contenitore(id, elemento('div'))) : null) : elementi[id] || (elementi[id] = { id: id, value: v, checked: spunta(id), style: {} }); } };")
        ' The page's open windows; as in a browser, the id of an input or of a window names it as a global.
        Dim Finestre = Regex.Matches(Html, "new Window\('(\w+)'").Cast(Of Match).Select(Function(x) x.Groups(1).Value).ToList
        For Each Id In Finestre : E.Execute("finestre['" & Id & "'] = { id: '" & Id & "', win: { close: function () { }, destroy: function () { } } };") : Next
        For Each Id In Campi.Keys.Concat(Finestre).Distinct.Where(Function(x) Regex.IsMatch(x, "^[A-Za-z_]\w*$"))
            E.Execute("var " & Id & " = document.getElementById('" & Id & "');")
        Next
        For Each F In Directory.GetFiles(Path.Combine(Repo, "017_PWNET", "src", "Script"), "*.js").OrderBy(Function(x) x) : E.Execute(File.ReadAllText(F)) : Next
        E.Execute("AjaxExecute = function (p) { invia(p); }; window.open = function (u) { invia(u); }; var location = window.location = { set href(u) { invia(u); } };")
        Try
            E.Execute("(function () {" & Script & vbLf & "})();")
        Catch Ex As Jint.Runtime.JavaScriptException
            Assert.Fail(Ex.Message & " in " & Script)
        End Try
        Return Inviati.Select(Function(Q) Q.Substring(Q.IndexOf("?"c) + 1)).ToList
    End Function

    ' The checkboxes and radio buttons inside element Id of Html, as JSON of their attributes (names in lower case); Nothing if it holds none.
    Private Function Caselle(Html As String, Id As String) As String
        Dim M = Regex.Match(Html, "<(\w+)\b[^>]*\bid=""" & Regex.Escape(Id) & """")
        If Not M.Success Then Return Nothing
        Dim Livello = 0, Fine = Html.Length
        For Each T As Match In Regex.Matches(Html.Substring(M.Index), "<(/?)" & M.Groups(1).Value & "\b", RegexOptions.IgnoreCase)
            Livello += If(T.Groups(1).Value = "", 1, -1)
            If Livello = 0 Then Fine = M.Index + T.Index : Exit For
        Next
        Dim Scatole = Regex.Matches(Html.Substring(M.Index, Fine - M.Index), "<input\b[^>]*type=""(?:checkbox|radio)""[^>]*>", RegexOptions.IgnoreCase).Cast(Of Match).Select(Function(x) "{" & String.Join(",", Regex.Matches(x.Value, "([\w-]+)\s*=\s*""([^""]*)""").Cast(Of Match).Select(Function(a) HttpUtility.JavaScriptStringEncode(a.Groups(1).Value.ToLower, True) & ":" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlDecode(a.Groups(2).Value), True))) & "}").ToList
        Return If(Scatole.Count = 0, Nothing, "[" & String.Join(",", Scatole) & "]")
    End Function

    ' What closing window Id (or the first window) drawn in Html sends: its onClose script run as a click, with the win its script made.
    Function Chiudi(Html As String, Optional Id As String = "\w+") As String
        Dim Script = Regex.Match(Html, "new Window\('" & Id & "'.*?onClose: function\(\) \{(.*?)\},?\}\);").Groups(1).Value
        Return Clic(Html & "<a id=""Chiusura"" onclick=""" & HttpUtility.HtmlAttributeEncode("var win = { unsetAlertOnClose: function () { } }; " & Script) & """></a>", "Chiusura")
    End Function
End Module
