' 006 order attachments as a user reaches them: the card's attachments tab in edit mode opens page 2's window, which frames 009's
' upload page on the site (PWNET_URL, PWNET_ROOT as scripts/start.sh lays it); the file sent there is the one its confirmation stores.
Public Class OrdiniAllegatiTests
    Implements IDisposable
    ''' <summary>
    ''' Base address of the running site. The PWNET_URL environment variable overrides the local
    ''' default.
    ''' </summary>
    Private Shared ReadOnly Sito As String = If(Environment.GetEnvironmentVariable("PWNET_URL"), "http://127.0.0.1:8080/")
    Private ReadOnly Base As New OrdiniTests

    Sub New()
        ' The GESTISCIALLEGATI right for the administrators' group of company 01. Dispose deletes
        ' it before the base data.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'GESTISCIALLEGATI', 'true')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='GESTISCIALLEGATI'")
        Base.Dispose()
    End Sub

    ' The AjaxExecute call of a button with the window's fields as the user fills them: the type chosen, description, number, date.
    Private Shared Function Invio(Html As String, Fine As String, File As String) As String
        ' Takes the first AjaxExecute argument that stays on one line and ends with Fine. The
        ' negative lookahead stops a match from running from one AjaxExecute call into the next.
        Dim Url = Regex.Match(Html, "AjaxExecute\('(app=(?:(?!AjaxExecute)[^\n])*?" & Regex.Escape(Fine) & ")'").Groups(1).Value
        ' Each script concatenation reading a field that ends in _tipodocumento, _descrizione or
        ' _numero is replaced by the URL-encoded value a user would enter. Hidden fields and
        ' encodeURIComponent wrappers are covered too. For example, tipodocumento becomes DISEGNO
        ' and numero becomes D-31.
        Url = Regex.Replace(Url, "'\+ ?(?:encodeURIComponent\()?\$\('[^']*_(tipodocumento|descrizione|numero)(?:_Hidden)?'\)\.value\)? ?\+'",
                            Function(m) HttpUtility.UrlEncode(If(m.Groups(1).Value = "tipodocumento", "DISEGNO", If(m.Groups(1).Value = "numero", "D-31", "Disegno stampo"))))
        ' Any encodeURIComponent of a literal still left in the URL becomes that literal,
        ' URL-encoded.
        Url = Regex.Replace(Url, "'\+ ?encodeURIComponent\('([^']*)'\) ?\+'", Function(m) HttpUtility.UrlEncode(m.Groups(1).Value))
        ' The document date, which the script builds from the year, month and day selectors with
        ' PadLeftNumber, is replaced by a fixed yyyyMMdd value.
        Url = Regex.Replace(Url, "'\+PadLeftNumber\(\$\('[^']*_datadocumento_Anno'\).*?,2\)\+'", "20240318")
        ' Finally, the OriginalUploadedFile variable becomes a URL-encoded path ending in File.
        Return Url.Replace("'+ encodeURIComponent(OriginalUploadedFile)+'", HttpUtility.UrlEncode("C:\dati\" & File))
    End Function

    <Fact>
    Public Sub AttachmentUploadedToTheSiteIsStoredWithTheOrder()
        Dim L = Login()
        ' TempPath and PWArchivioPath are set on the login by hand, so the upload step and the
        ' archive step work on the site's Temp folder and on the company's archive folder read
        ' from an_aziende.
        L.TempPath = Path.Combine(If(Environment.GetEnvironmentVariable("PWNET_ROOT"), "/srv/pwnet"), "PWNET", "Temp") ' as Default.aspx sets it: the site's Temp
        L.PWArchivioPath = CStr(Sql("SELECT PWARCHIVIOPATH FROM an_aziende WHERE CODICE=?", L.Azienda)) ' and the company's archive, as the session reads it
        ' The payload holds a fresh GUID, so the final byte comparison can match only this run's
        ' upload. Zip stays empty until the archive path is known, so Finally deletes no file if
        ' the test fails earlier.
        Dim K = OrdiniTests.NuovoOrdine("OPT-031"), Dati = Text.Encoding.UTF8.GetBytes("Disegno stampo OPT-031 " & Guid.NewGuid.ToString), Zip = ""
        Try
            Dim Scheda = "app=GestioneOrdiniProduzione&page=6&container1=C1&container2=C2&container3=C3&chiaveordine=" & K
            Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Scheda & "&azione=passamodalitamodifica", L)
            ' HtmlDecode turns entity-escaped characters of the drawn markup back into the quotes
            ' and ampersands the regular expressions below look for.
            Dim Html = HttpUtility.HtmlDecode(Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Scheda & "&azione=caricatabellaallegati", L))
            Dim Apri = Regex.Match(Html, "AjaxExecute\('(app=[^']*&azione=inserisciallegato[^']*)'").Groups(1).Value
            Assert.True(Apri <> "", Html & Log())
            Html = HttpUtility.HtmlDecode(Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Apri, L))
            ' The upload page's iframe src is rebased: everything up to /applications/ is replaced
            ' by the site address, so the page is fetched from the running site.
            Dim Cornice = Regex.Replace(Regex.Match(Html, "src=""([^""]*fileuploadengine\.aspx\?[^""]*)""").Groups(1).Value, "^.*?/applications/", Sito & "applications/")
            Assert.True(Cornice.Contains("savepathname="), Html & Log())
            Dim Pagina As String
            ' The upload page comes over HTTP from the real site, not drawn in process; its form
            ' action and hidden inputs are read from it.
            Using W As New Net.WebClient : Pagina = W.DownloadString(Cornice) : End Using
            Dim Modulo = Regex.Match(Pagina, "<form[^>]*action=""([^""]*)""")
            Assert.True(Modulo.Success, Pagina)
            ' A multipart/form-data body is built by hand. Each hidden input becomes a part
            ' carrying its decoded value, then the file part is written, then the boundary closes
            ' with two trailing dashes.
            Dim Confine = "----pwnet" & Guid.NewGuid.ToString("N"), Corpo As New MemoryStream
            Dim Scrivi = Sub(T As String) Corpo.Write(Text.Encoding.UTF8.GetBytes(T), 0, Text.Encoding.UTF8.GetByteCount(T))
            For Each Campo As Match In Regex.Matches(Pagina, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
                Scrivi("--" & Confine & vbCrLf & "Content-Disposition: form-data; name=""" & Campo.Groups(1).Value & """" & vbCrLf & vbCrLf & HttpUtility.HtmlDecode(Campo.Groups(2).Value) & vbCrLf)
            Next
            Scrivi("--" & Confine & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""Disegno.pdf""" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
            ' The file's bytes are written raw, not through Scrivi, so the archived copy can be
            ' compared byte for byte.
            Corpo.Write(Dati, 0, Dati.Length) : Scrivi(vbCrLf & "--" & Confine & "--" & vbCrLf)
            Using W As New Net.WebClient
                W.Headers(Net.HttpRequestHeader.ContentType) = "multipart/form-data; boundary=" & Confine
                ' The form's action is relative to applications/fileupload/ on the site.
                W.UploadData(Sito & "applications/fileupload/" & HttpUtility.HtmlDecode(Modulo.Groups(1).Value), Corpo.ToArray)
            End Using
            ' The window is redrawn through the call ending in (OriginalUploadedFile)+', with the
            ' fields filled. Its output supplies the confirming call used on the next line.
            Html = HttpUtility.HtmlDecode(Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Invio(Html, "(OriginalUploadedFile)+'", "Disegno.pdf"), L)) ' the upload control's OnUpload
            Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Invio(Html, "&confermato=true", "Disegno.pdf"), L)
            ' COALESCE of MAX gives 0 when no DISEGNO attachment exists for the order, so Doc > 0
            ' means one was stored.
            Dim Doc = CInt(Sql("SELECT COALESCE(MAX(CODICEDOCUMENTO),0) FROM dt_ordprz_all WHERE CHIAVEORDINE=? AND TIPODOCUMENTO='DISEGNO'", K))
            Assert.True(Doc > 0, Html & Log())
            Dim Archivio = New PWKernel.FunzioniDocumentale(L)
            ' The archive file's path is kept, with backslashes turned to slashes, so Finally can
            ' delete it.
            Zip = Path.Combine(L.PWArchivioPath, Archivio.ProprietaDocumento(Doc).File.Replace("\", "/"))
            Assert.Equal(Dati, File.ReadAllBytes(Archivio.RecuperaFileFromPWArchivio(Doc))) ' the archive's copy, as the card's view opens it
        Finally
            If Zip <> "" Then File.Delete(Zip)
            ' Archive rows are deleted first, because they are selected through the attachment
            ' rows deleted next.
            Sql("DELETE FROM dt_arch WHERE CODICE IN (SELECT CODICEDOCUMENTO FROM dt_ordprz_all WHERE CHIAVEORDINE=?)", K)
            Sql("DELETE FROM dt_ordprz_all WHERE CHIAVEORDINE=?", K) : Sql("DELETE FROM dt_ordprz WHERE CHIAVE=?", K)
        End Try
    End Sub
End Class
