' 009's upload page as a window frames it, on the site scripts/start.sh lays (PWNET_URL, PWNET_ROOT): the scripts it links answer, and
' the file its form posts as Dropzone posts it (the form's own fields and "file") is the one the window, told by the control's event, hands to
' its confirmation.
Public Class CaricamentoFileTests
    Private Shared ReadOnly Sito As String = If(Environment.GetEnvironmentVariable("PWNET_URL"), "http://127.0.0.1:8080/")

    ' A login whose Temp is the site's, as Default.aspx sets it.
    Private Shared Function LoginSito(L As StrutturaLogin) As StrutturaLogin
        L.TempPath = Path.Combine(If(Environment.GetEnvironmentVariable("PWNET_ROOT"), "/srv/pwnet"), "PWNET", "Temp")
        Return L
    End Function

    ' The page the window frames, read from the site: Dropzone's script and style and AjaxClass.js answer; then the file is posted as the
    ' drop zone posts it. Returns the window's AjaxExecute call of the control's _EVENTOUPLOAD button with OriginalUploadedFile as AjaxClass.js sets it.
    Private Shared Function Carica(Html As String, Nome As String, Dati As Byte()) As String
        Dim Cornice = New Uri(Regex.Replace(Regex.Match(Html, "src=""([^""]*fileuploadengine\.aspx\?[^""]*)""").Groups(1).Value, "^.*?/applications/", Sito & "applications/"))
        Assert.True(Cornice.Query.Contains("savepathname="), Html & Log())
        Using W As New Net.WebClient
            Dim Pagina = W.DownloadString(Cornice)
            For Each Risorsa In {"Script/AjaxClass.js", "Script/dropzone.js", "Style/dropzone.css"}
                Dim Link = Regex.Match(Pagina, "(?:src|href)=""([^""]*" & Risorsa & ")""")
                Assert.True(Link.Success, Pagina)
                Assert.NotEmpty(W.DownloadData(New Uri(Cornice, Link.Groups(1).Value))) ' a 404 throws
            Next
            Dim Modulo = Regex.Match(Pagina, "<form[^>]*action=""([^""]*)""[^>]*class=""dropzone""[^>]*>(.*?)</form>", RegexOptions.Singleline)
            Assert.True(Modulo.Success, Pagina)
            Dim Confine = "----pwnet" & Guid.NewGuid.ToString("N"), Corpo As New MemoryStream
            Dim Scrivi = Sub(T As String) Corpo.Write(Text.Encoding.UTF8.GetBytes(T), 0, Text.Encoding.UTF8.GetByteCount(T))
            For Each Campo As Match In Regex.Matches(Modulo.Groups(2).Value, "<input[^>]*\bname=""([^""]*)""[^>]*\bvalue=""([^""]*)""")
                Scrivi("--" & Confine & vbCrLf & "Content-Disposition: form-data; name=""" & Campo.Groups(1).Value & """" & vbCrLf & vbCrLf & HttpUtility.HtmlDecode(Campo.Groups(2).Value) & vbCrLf)
            Next
            Scrivi("--" & Confine & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""" & Nome & """" & vbCrLf & "Content-Type: application/pdf" & vbCrLf & vbCrLf)
            Corpo.Write(Dati, 0, Dati.Length) : Scrivi(vbCrLf & "--" & Confine & "--" & vbCrLf)
            W.Headers(Net.HttpRequestHeader.ContentType) = "multipart/form-data; boundary=" & Confine
            W.UploadData(New Uri(Cornice, HttpUtility.HtmlDecode(Modulo.Groups(1).Value)), Corpo.ToArray)
        End Using
        Return Chiamata(Regex.Match(Html, "id=""[^""]*_EVENTOUPLOAD""[^>]*").Value, Nome)
    End Function

    ' The first AjaxExecute of an onclick as the browser builds it: OriginalUploadedFile is the chosen file's name, the literals go encoded
    ' and the script's string escapes are read.
    Private Shared Function Chiamata(Elemento As String, Nome As String) As String
        Dim Url = Regex.Match(Elemento, "AjaxExecute\('(.*?)','").Groups(1).Value
        Url = Url.Replace("'+ encodeURIComponent(OriginalUploadedFile)+'", HttpUtility.UrlEncode(Nome))
        Return Regex.Unescape(Regex.Replace(Url, "'\+ ?encodeURIComponent\('([^']*)'\) ?\+'", Function(m) HttpUtility.UrlEncode(Regex.Unescape(m.Groups(1).Value))))
    End Function

    ' A window's upload as a user makes it: the file posted to the framed page is the one named by the tempfile that the control's event posts
    ' back to the window, and the window then offers its confirmation with that same file.
    Private Shared Sub CaricaNellaFinestra(Schermo As Func(Of String, String), Finestra As String)
        Dim L = LoginSito(Login()), Dati = Text.Encoding.UTF8.GetBytes("%PDF firmato " & Guid.NewGuid.ToString), Temp = ""
        Try
            Dim Evento = Carica(HttpUtility.HtmlDecode(Schermo(Finestra)), "Firmato.pdf", Dati)
            Dim Nome = HttpUtility.UrlDecode(Regex.Match(Evento, "&tempfile=([^&]*)").Groups(1).Value)
            Temp = New TelnoVan.TelnoVan(L).DecryptData(Nome)
            Assert.True(File.Exists(Temp), Temp & " " & Log())
            Assert.Equal(Dati, File.ReadAllBytes(Temp))
            Dim Conferma = Chiamata(Regex.Match(HttpUtility.HtmlDecode(Schermo(Evento)), "id=""[^""]*_ButtonConferma""[^>]*").Value, "Firmato.pdf")
            Assert.Contains("&tempfile=" & Nome & "&", Conferma & "&")
        Finally
            If Temp <> "" Then File.Delete(Temp)
        End Try
    End Sub

    ' 001: the pro-forma's signed copy (page 10 archiviadocfirmato).
    <Fact>
    Public Sub SignedProformaIsUploadedWhereItsWindowReadsIt()
        CaricaNellaFinestra(Function(Q) Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Q, LoginSito(Login())), "app=GestioneFattureVendita&page=10&container1=C1&container2=C2&container3=C3&azione=archiviadocfirmato&chiavefattura=1")
    End Sub

    ' 001: an attachment of the invoice (page 3 inserisciallegato).
    <Fact>
    Public Sub InvoiceAttachmentIsUploadedWhereItsWindowReadsIt()
        CaricaNellaFinestra(Function(Q) Schermo(New GestioneFattureVendita.OperazioniFatture, Q, LoginSito(Login())), "app=GestioneFattureVendita&page=3&container1=C1&container2=C2&container3=C3&azione=inserisciallegato&chiavefattura=1")
    End Sub
End Class
