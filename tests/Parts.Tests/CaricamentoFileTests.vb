' 009's upload page as a window frames it, on the site scripts/start.sh lays (PWNET_URL, PWNET_ROOT): the scripts it links answer, and
' the file its form posts as Dropzone posts it (the form's own fields and "file") is the one the window, told by the control's event, hands to
' its confirmation, which archives it with the uploaded bytes (the button the page clicks is the one its id names, in every window that
' frames it).
Public Class CaricamentoFileTests
    Private Shared ReadOnly Sito As String = If(Environment.GetEnvironmentVariable("PWNET_URL"), "http://127.0.0.1:8080/")

    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' A login whose Temp is the site's, as Default.aspx sets it, and the company's archive, as the session reads it.
    Private Shared Function LoginSito(L As StrutturaLogin) As StrutturaLogin
        L.TempPath = Path.Combine(If(Environment.GetEnvironmentVariable("PWNET_ROOT"), "/srv/pwnet"), "PWNET", "Temp")
        L.PWArchivioPath = CStr(Sql("SELECT PWARCHIVIOPATH FROM an_aziende WHERE CODICE=?", L.Azienda))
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
        ' The button AjaxClass.js clicks: the page's id (the query's) with _EVENTOUPLOAD.
        Return Chiamata(Regex.Match(Html, "id=""" & Regex.Escape(HttpUtility.ParseQueryString(Cornice.Query)("id") & "_EVENTOUPLOAD") & """[^>]*").Value, Nome)
    End Function

    ' The first AjaxExecute of an onclick as the browser builds it: OriginalUploadedFile is the chosen file's name, the window's fields hold
    ' what the user typed (Campi, by the field's name; the date picker's day), the literals go encoded and the script's string escapes are read.
    Private Shared Function Chiamata(Elemento As String, Nome As String, Optional Campi As Dictionary(Of String, String) = Nothing) As String
        Dim Url = Regex.Match(Elemento, "AjaxExecute\('(.*?)','").Groups(1).Value
        Url = Url.Replace("'+ encodeURIComponent(OriginalUploadedFile)+'", HttpUtility.UrlEncode(Nome))
        If Campi IsNot Nothing Then
            Dim Nomi = String.Join("|", Campi.Keys)
            Url = Regex.Replace(Url, "'\+ ?(?:encodeURIComponent\()?\$\('[^']*_(" & Nomi & ")(?:_Hidden)?'\)\.value\)? ?\+'", Function(m) HttpUtility.UrlEncode(Campi(m.Groups(1).Value)))
            Url = Regex.Replace(Url, "'\+ PadLeftNumber\(\$\('[^']*_(" & Nomi & ")_Anno'\).*?, 2\) \+'", Function(m) Campi(m.Groups(1).Value))
        End If
        Return Regex.Unescape(Regex.Replace(Url, "'\+ ?encodeURIComponent\('([^']*)'\) ?\+'", Function(m) HttpUtility.UrlEncode(Regex.Unescape(m.Groups(1).Value))))
    End Function

    ' A window's upload as a user makes it: the file posted to the framed page is the one named by the tempfile that the control's event posts
    ' back to the window, and the window then offers its confirmation with that same file; its post archives the file: Archiviato reads the
    ' document the window's job stored, whose archived copy (as the card's view opens it) holds the uploaded bytes.
    Private Shared Sub CaricaNellaFinestra(Schermo As Func(Of String, String), Finestra As String, Campi As Dictionary(Of String, String), Archiviato As Func(Of Integer), Optional NomeFile As String = "Firmato.pdf")
        Dim L = LoginSito(Login()), Dati = Text.Encoding.UTF8.GetBytes("%PDF firmato " & Guid.NewGuid.ToString), Temp = "", Zip = ""
        Try
            Dim Evento = Carica(HttpUtility.HtmlDecode(Schermo(Finestra)), NomeFile, Dati)
            Dim Nome = HttpUtility.UrlDecode(Regex.Match(Evento, "&tempfile=([^&]*)").Groups(1).Value)
            Temp = New TelnoVan.TelnoVan(L).DecryptData(Nome)
            Assert.True(File.Exists(Temp), Temp & " " & Log())
            Assert.Equal(Dati, File.ReadAllBytes(Temp))
            Dim Conferma = Chiamata(Regex.Match(HttpUtility.HtmlDecode(Schermo(Evento)), "id=""[^""]*_ButtonConferma""[^>]*").Value, NomeFile, Campi)
            Assert.Contains("&tempfile=" & Nome & "&", Conferma & "&")
            Dim Html = Schermo(Conferma), Doc = Archiviato()
            Assert.True(Doc > 0, Html & Log())
            Dim Archivio = New PWKernel.FunzioniDocumentale(L)
            Zip = Path.Combine(L.PWArchivioPath, Archivio.ProprietaDocumento(Doc).File.Replace("\", "/"))
            Assert.Equal(Dati, File.ReadAllBytes(Archivio.RecuperaFileFromPWArchivio(Doc)))
        Finally
            If Temp <> "" Then File.Delete(Temp)
            If Zip <> "" Then File.Delete(Zip)
        End Try
    End Sub

    ' 001: the pro-forma's signed copy (page 10 archiviadocfirmato), archived under the document type its causale names (PFA: the test's
    ' sales setup, with its type of document).
    <Fact>
    Public Sub SignedProformaIsArchivedWithTheUploadedFile()
        Dim L = Altri("LoginAltri")
        Try
            Altri("PreparaRigaDDT") : Sql("INSERT INTO an_tipidoc (CODICE, DESCRIZIONE, DITTA) VALUES ('PFA', 'Proforma altri lavori', '01')")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0291"))
            CaricaNellaFinestra(Function(Q) Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Q, LoginSito(L)), "app=GestioneFattureVendita&page=10&container1=C1&container2=C2&container3=C3&azione=archiviadocfirmato&chiavefattura=" & K, Nothing,
                                Function() New PWKernel.FunzioniDocumentale(L).PrelevaDocumentoDaChiaveDoc(K, "FATTURAPROFORMA").Codice)
        Finally
            Sql("DELETE FROM dt_arch_filt WHERE CODICEDOCUMENTO IN (SELECT CODICE FROM dt_arch WHERE TIPO='PFA')") : Sql("DELETE FROM dt_arch WHERE TIPO='PFA'")
            Sql("DELETE FROM dt_fatpro_all WHERE DESCRIZIONE LIKE 'Fattura Proforma PFA-0291%'") : Sql("DELETE FROM an_tipidoc WHERE CODICE='PFA'") : Altri("Pulisci")
        End Try
    End Sub

    ' 001: a signed copy that is no PDF (a signed .p7m) is recorded with its own extension, the one the archive names its mailed file with.
    <Fact>
    Public Sub SignedProformaKeepsTheUploadedExtension()
        Dim L = Altri("LoginAltri"), Doc = 0
        Try
            Altri("PreparaRigaDDT") : Sql("INSERT INTO an_tipidoc (CODICE, DESCRIZIONE, DITTA) VALUES ('PFA', 'Proforma altri lavori', '01')")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0292"))
            CaricaNellaFinestra(Function(Q) Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Q, LoginSito(L)), "app=GestioneFattureVendita&page=10&container1=C1&container2=C2&container3=C3&azione=archiviadocfirmato&chiavefattura=" & K, Nothing,
                                Function()
                                    Doc = New PWKernel.FunzioniDocumentale(L).PrelevaDocumentoDaChiaveDoc(K, "FATTURAPROFORMA").Codice
                                    Return Doc
                                End Function, "Firmato.p7m")
            Assert.Equal("p7m", New PWKernel.FunzioniDocumentale(L).ProprietaDocumento(Doc).Mime)
        Finally
            Sql("DELETE FROM dt_arch_filt WHERE CODICEDOCUMENTO IN (SELECT CODICE FROM dt_arch WHERE TIPO='PFA')") : Sql("DELETE FROM dt_arch WHERE TIPO='PFA'")
            Sql("DELETE FROM dt_fatpro_all WHERE DESCRIZIONE LIKE 'Fattura Proforma PFA-0292%'") : Sql("DELETE FROM an_tipidoc WHERE CODICE='PFA'") : Altri("Pulisci")
        End Try
    End Sub

    ' 001: an attachment of the invoice (page 3 inserisciallegato), of the type, description and date the user gives in the window; a file
    ' named without a dot too.
    <Theory, InlineData("Firmato.pdf"), InlineData("Firmato")>
    Public Sub InvoiceAttachmentIsArchivedWithTheUploadedFile(NomeFile As String)
        Dim L = Altri("LoginAltri")
        Try
            Sql("INSERT INTO an_tipidoc (CODICE, DESCRIZIONE, DITTA) VALUES ('CONTRATTO', 'Contratti', '01')")
            Dim K = CInt(Altri("FatturaDaTransito", L, Altri("PreparaRigaDDT"), "FTA/0291", ""))
            CaricaNellaFinestra(Function(Q) Schermo(New GestioneFattureVendita.OperazioniFatture, Q, LoginSito(L)), "app=GestioneFattureVendita&page=3&container1=C1&container2=C2&container3=C3&azione=inserisciallegato&chiavefattura=" & K,
                                New Dictionary(Of String, String) From {{"tipodocumento", "CONTRATTO"}, {"descrizione", "Contratto firmato"}, {"numero", "C-29"}, {"datadocumento", "20240318"}},
                                Function() CInt(Sql("SELECT COALESCE(MAX(CODICEDOCUMENTO),0) FROM dt_fatven_all WHERE CHIAVEFATTURA=? AND TIPODOCUMENTO='CONTRATTO'", K)), NomeFile)
        Finally
            Sql("DELETE FROM dt_arch_filt WHERE CODICEDOCUMENTO IN (SELECT CODICE FROM dt_arch WHERE TIPO='CONTRATTO')") : Sql("DELETE FROM dt_arch WHERE TIPO='CONTRATTO'")
            Sql("DELETE FROM dt_fatven_all WHERE TIPODOCUMENTO='CONTRATTO'") : Sql("DELETE FROM an_tipidoc WHERE CODICE='CONTRATTO'") : Altri("Pulisci")
        End Try
    End Sub

    ' 014: the label import window (page 2 importaxls), framed with no id of its own: the upload's event brings the window back with the
    ' uploaded workbook to import.
    <Fact>
    Public Sub LabelImportUploadFiresItsEvent()
        Dim L = LoginSito(Login()), Temp = ""
        Dim Dati = File.ReadAllBytes(New GestioneEtichette.TemplateImportConfigLabels(L).GeneraXls)
        Dim Finestra = Function(Q As String) HttpUtility.HtmlDecode(Schermo(New GestioneEtichette.OperazioniEtichette, Q, L))
        Try
            Dim Evento = Carica(Finestra("app=GestioneEtichette&page=2&container1=C1&container2=C2&azione=importaxls"), "Etichette.xlsx", Dati)
            Assert.True(Evento.Contains("&tempfile="), Evento & Log())
            Temp = New TelnoVan.TelnoVan(L).DecryptData(HttpUtility.UrlDecode(Regex.Match(Evento, "&tempfile=([^&]*)").Groups(1).Value))
            Assert.Equal(Dati, File.ReadAllBytes(Temp))
            Assert.Contains("_ButtonConferma", Finestra(Evento))
        Finally
            If Temp <> "" Then File.Delete(Temp)
        End Try
    End Sub
End Class
