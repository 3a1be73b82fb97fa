' 006 Excel exports that open their file with window.open(AliasWeb & path below the site): run with the login a site session
' holds (web.config's ROOTPATH and STORAGE of the site scripts/start.sh lays, its Temp, its address), each link answers on the site
' (PWNET_URL) with the file the export wrote.
Public Class OrdiniLinkDownloadTests
    Implements IDisposable
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&container2=C2&azione="
    Private Shared ReadOnly Sito As String = If(Environment.GetEnvironmentVariable("PWNET_URL"), "http://127.0.0.1:8080/")
    Private Shared ReadOnly Sede As String = Path.Combine(If(Environment.GetEnvironmentVariable("PWNET_ROOT"), "/srv/pwnet"), "PWNET")
    Private ReadOnly Base As New OrdiniTests

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each T In {"st_ordprz_scarti", "velvoro_st_ordprz", "st_difprz", "velvoro_st_difprz"}
            Sql("DELETE FROM " & T & " WHERE LINEAPRODUZIONE='LSC27'")
        Next
        Sql("DELETE FROM st_effprz WHERE LINEAPRODUZIONE='LSC27'") : Sql("DELETE FROM velvoro_st_effprz WHERE LINEAPRODUZIONE='LSC27'")
        Sql("DELETE FROM dt_label_pallet WHERE PALLETID='PLT-L27'") : Sql("DELETE FROM velvoro_ordprz_cocate WHERE NUMERODOCUMENTO='CT-27'")
        Sql("DELETE FROM dt_ordprz WHERE NUMEROORDINE='OPT-L27'")
        Base.Dispose()
    End Sub

    ' The login Default.aspx builds: web.config's ROOTPATH and STORAGE, the site's Temp, the site's address.
    Private Shared Function LoginSito() As StrutturaLogin
        Dim L = Login()
        Dim Config = XDocument.Load(Path.Combine(Sede, "web.config")).Descendants("add").Where(Function(x) x.Attribute("key") IsNot Nothing).ToDictionary(Function(x) CStr(x.Attribute("key")), Function(x) CStr(x.Attribute("value")))
        L.RootPath = Config("ROOTPATH") : L.Storage = Config("STORAGE") : L.TempPath = Path.Combine(Sede, "Temp") : L.AliasWeb = Sito.TrimEnd("/"c)
        Return L
    End Function

    ' The link that the export's answer opens answers on the site with the bytes of the file the export wrote below it.
    Private Shared Sub Apre(Html As String, L As StrutturaLogin, Richiesta As String, Errori As List(Of String))
        Dim Link = Regex.Match(Html, "window\.open\('([^']*)','Download'\)").Groups(1).Value
        Dim F = Path.Combine(Sede, If(Link.StartsWith(L.AliasWeb), Link.Substring(L.AliasWeb.Length), Link).TrimStart("/"c))
        If Link = "" OrElse Not File.Exists(F) Then Errori.Add(Richiesta & ": " & If(Link = "", "no link " & Log(), "no file below the site for " & Link)) : Return
        Try
            Using W As New Net.WebClient
                If Not W.DownloadData(Link).SequenceEqual(File.ReadAllBytes(F)) Then Errori.Add(Richiesta & ": " & Link & " answers other bytes")
            End Using
        Catch ex As Net.WebException
            Errori.Add(Richiesta & ": " & Link & " " & ex.Message)
        Finally
            File.Delete(F)
        End Try
    End Sub

    <Fact>
    Public Sub ExportLinksOpenTheirFilesFromTheSite()
        For Each T In {"st_ordprz_scarti", "velvoro_st_ordprz"}
            Sql("INSERT INTO " & T & " (DATA, ANNO, SETTIMANA, CENTRODILAVORO, LINEAPRODUZIONE, QUANTITAPRODOTTA, QUANTITACONTROLLATA, QUANTITASCARTI, QUANTITARECUPERATA, QUANTITANONRECUPERATA, DITTA) VALUES ('2024-03-12', 2024, 11, 'PRESSA1', 'LSC27', 15000, 15000, 45, 20, 25, '01')")
        Next
        For Each T In {"st_effprz", "velvoro_st_effprz"}
            Sql("INSERT INTO " & T & " (DATA, REPARTO, LINEAPRODUZIONE, CENTRODILAVORO, CODICEPRODOTTO, NUMEROPERSONE, EFFICIENZA, DITTA) VALUES (20240312, '', 'LSC27', 'PRESSA1', 'PRD-OP1', 2, 87.5, '01')")
        Next
        Dim Oggi = Today.ToString("yyyyMMdd")
        Sql("INSERT INTO dt_label_pallet (CODICEPRODOTTO, QTA, PALLETID, SERIALE, DITTA, PWDATA) VALUES ('PRD-OP1', 12, 'PLT-L27', 5, '01', NOW())")
        Dim K = OrdiniTests.NuovoOrdine("OPT-L27")
        Sql("INSERT INTO velvoro_ordprz_cocate (CHIAVEDOCUMENTO, NUMERODOCUMENTO, DATADOCUMENTO, CHIAVEORDINE, CODICEPRODOTTO, QUANTITA, QUANTITASCARTI, DITTA) VALUES (99027, 'CT-27', 20240318, ?, 'PRD-OP1', 40, 2, '01')", K)
        Dim L = LoginSito(), Errori As New List(Of String)
        ' Each export as its window's button posts it (the subcontractor load document's export reads its key from the posted form).
        For Each Richiesta In {"generareportscartiprodlinea&confermato=excel&anno=2024&linea=LSC27", "velvoro_generareportscartiprodlinea&confermato=excel&anno=2024&linea=LSC27",
                               "reportxlsefficienzeproduzione&confermato=true&datainizio=20240301&datafine=20240331&reparto=&lineaproduzione=LSC27",
                               "velvoro_reportxlsefficienzeproduzione&confermato=true&datainizio=20240301&datafine=20240331&reparto=&lineaproduzione=LSC27",
                               "reportpalletid&confermato=true&datainizio=" & Oggi & "&datafine=" & Oggi, "elcoreportxlsdocumentocarichiterzista&chiavedocumento=99027"}
            Apre(Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & Richiesta, L, True), L, Richiesta, Errori)
        Next
        Assert.True(Errori.Count = 0, String.Join(vbLf, Errori))
    End Sub

    ' A plant's scrap report in Excel as a user asks it: the window that the desktop's icon opens (container2 C2), the year typed
    ' in its box and the plant picked in its search field, then its Excel button, whose onclick reads them from those fields.
    <Fact>
    Public Sub PlantScrapExcelButtonsOpenTheirFilesFromTheSite()
        For Each T In {"st_ordprz_scarti", "velvoro_st_ordprz"}
            Sql("INSERT INTO " & T & " (DATA, ANNO, SETTIMANA, CENTRODILAVORO, LINEAPRODUZIONE, QUANTITAPRODOTTA, QUANTITACONTROLLATA, QUANTITASCARTI, QUANTITARECUPERATA, QUANTITANONRECUPERATA, DITTA) VALUES ('2024-03-12', 2024, 11, 'PRESSA1', 'LSC27', 15000, 15000, 45, 20, 25, '01')")
        Next
        Dim L = LoginSito(), Errori As New List(Of String), Campi = New Dictionary(Of String, String) From {{"_TextAnno", "2024"}, {"_RicercaImpianto_Hidden", "PRESSA1"}}
        For Each Azione In {"generareportscartiprodimpianto", "velvoro_generareportscartiprodimpianto"}
            Dim Finestra = HttpUtility.HtmlDecode(Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & Azione & "&container1=C1&container3=C3", L, True))
            Dim Clic = Regex.Match(Regex.Match(Finestra, "<input[^>]*value=""Genera excel""[^>]*>").Value, "AjaxExecute\('(.*?)','C2','POST'").Groups(1).Value
            Dim Url = Regex.Replace(Clic, "'\+ ?encodeURIComponent\(\$\('([^']*)'\)\.value\) ?\+'", Function(m) If(Finestra.Contains("id=""" & m.Groups(1).Value & """"),
                                    HttpUtility.UrlEncode(Campi.FirstOrDefault(Function(c) m.Groups(1).Value.EndsWith(c.Key)).Value), "{no field " & m.Groups(1).Value & "}"))
            Url = Regex.Unescape(Regex.Replace(Url, "'\+ ?encodeURIComponent\('([^']*)'\) ?\+'", Function(m) HttpUtility.UrlEncode(Regex.Unescape(m.Groups(1).Value))))
            Assert.True(Url.Contains("&confermato=excel") AndAlso Not Url.Contains("{no field"), Azione & ": " & If(Url, "") & Log())
            Apre(Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Url, L, True), L, Azione, Errori)
        Next
        Assert.True(Errori.Count = 0, String.Join(vbLf, Errori))
    End Sub
End Class
