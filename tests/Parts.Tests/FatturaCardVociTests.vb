' 001 invoice card entries that hang on stored values: a product row's menu offers its reprice, references and weights entries
' (the row kind 1 the program stores), and the e-invoice menu's "XML semplificato" writes the XML of a new invoice (state Nessuno);
' with product photos shown, a double click on a row's photo opens the product's card in view mode.
Public Class FatturaCardVociTests
    ''' <summary>
    ''' Each query is this prefix plus a page number; page 6 is the card, whose actions are then
    ''' posted to OperazioniFatture.
    ''' </summary>
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        ' Invokes FattureAltriJobsTests' private Shared method Nome by reflection; every test's
        ' Finally calls its Pulisci.
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' An invoice of the delivery note's product row, its card in edit mode; returns its key.
    Private Shared Function FatturaInModifica(L As StrutturaLogin, Numero As String) As Integer
        ' PreparaRigaDDT gives the delivery note row, and FatturaDaTransito invoices it under
        ' Numero and returns the invoice key; each test passes a different number.
        Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), Numero, ""))
        ' The GESTISCIFATTURE right is inserted before the switch to edit mode, and every test's
        ' Finally deletes it again.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
        ' Only the card's switch to edit mode matters here, so the returned HTML is dropped.
        Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
        Return K
    End Function

    <Fact>
    Public Sub ProductRowOffersItsRepriceEntry()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = FatturaInModifica(L, "FTA/2808")
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            ' Only the rows panel is loaded; both entries must appear in the product row's menu.
            Assert.True(Clic(Html, {"azione=ricalcolaprezzilistinoriga"}) <> "" AndAlso Clic(Html, {"azione=gestiscireferenze"}) <> "", Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub

    <Fact>
    Public Sub SimplifiedXmlIsWrittenForANewInvoice()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = FatturaInModifica(L, "FTA/2809")
            ' The PZ unit and the customer rows keyed 97281 are set up after the invoice exists
            ' and are removed in Finally by that key and description.
            Sql("INSERT INTO an_unitmisura (CODICE, DESCRIZIONE, DITTA) VALUES ('PZ', 'Pezzi voci', '01')")
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, PAPR, CODDESTFATEL, NOTE, DITTA) VALUES (97281, 'CLIENTE', 'CLTSTA', 0, 'ABC1234', '', '01')") : Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97281, 'CLIENTE', 'CLTSTA', '', '', '', '01')")
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            Dim Xml = Clic(Html, {"azione=xmlsemplificato"})
            Assert.True(Xml <> "", Html & Log())
            ' One second earlier, so a file written in the same second as the post still passes
            ' the LastWriteTime filter.
            Dim Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Xml, L)
            ' The file's name and folder are not known, so every .xml under the host root written
            ' since Inizio is taken and the newest one is kept.
            Dim F = Directory.GetFiles(Host.Root, "*.xml", SearchOption.AllDirectories).Select(Function(x) New FileInfo(x)).Where(Function(x) x.LastWriteTime >= Inizio).OrderBy(Function(x) x.LastWriteTime).LastOrDefault
            ' The file must carry this invoice's number, and the response must open the file
            ' viewer.
            Assert.True(F IsNot Nothing AndAlso File.ReadAllText(F.FullName).Contains("<Numero>FTA/2809</Numero>") AndAlso Html.Contains("fileviewer.aspx?file="), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
            Sql("DELETE FROM an_enti_pfin WHERE CODICE=97281") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97281") : Sql("DELETE FROM an_unitmisura WHERE CODICE='PZ' AND DESCRIZIONE='Pezzi voci'")
        End Try
    End Sub

    <Fact>
    Public Sub ExcludedInvoiceStaysExcludedAndEditable()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = FatturaInModifica(L, "FTA/2835")
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            ' escludifattele first asks a question; its WindowQuestion_Ok posts the exclusion,
            ' which stores state AnnullamentoDocumento.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=escludifattele"}), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "WindowQuestion_Ok"), L, True)
            Assert.True(CInt(Sql("SELECT STATOFATTELETTRONICA FROM dt_fatven_head WHERE CHIAVE=?", K)) = PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.AnnullamentoDocumento AndAlso Html.Contains("ok_escludifattele"), Html & Log())
            Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            ' The reloaded card no longer offers the e-invoice entry, yet the rows panel below
            ' still offers a free row, so the invoice stays editable.
            Assert.True(Clic(Html, {"azione=fattelettronica"}) = "", Html)
            Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Assert.True(Clic(Html, {"azione=inseriscirigalibera"}) <> "", Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub

    <Fact>
    Public Sub ProductPhotoOpensTheProductCardInViewMode()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        ' The site's picture for a product with no photo of its own, laid under the host's root as start.sh lays it.
        Dim Segnaposto = Path.Combine(L.RootPath, "Images", "Templates", "ProdottiNonDisponibili.png")
        Try
            Dim K = FatturaInModifica(L, "FTA/2837")
            ' The folder may not exist under RootPath, so it is created first; overwrite True lets
            ' a rerun replace a leftover copy.
            Directory.CreateDirectory(Path.GetDirectoryName(Segnaposto))
            File.Copy(Path.Combine(Repo, "017_PWNET", "src", "Images", "Templates", "ProdottiNonDisponibili.png"), Segnaposto, True)
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'VISUALIZZAFOTOPRODOTTO', 'true')")
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            ' Takes the ondblclick of the element just before a row's image, when that script
            ' names GestioneProdotti, and HTML-decodes it.
            Dim Script = HttpUtility.HtmlDecode(Regex.Match(Html, "ondblclick=""([^""]*GestioneProdotti[^""]*)""[^>]*>\s*<img").Groups(1).Value)
            Assert.True(Script <> "", Html & Log())
            ' The script is wrapped as the onclick of a one-link page, with top bound to window,
            ' so Clic can run it; the url parameter of its result is the product card's address.
            Dim Url = HttpUtility.ParseQueryString(Clic("<a id=""Tab"" onclick=""" & HttpUtility.HtmlAttributeEncode("var top = window; " & Script) & """></a>", "Tab"))("url")
            ' Only the part after the question mark is parsed; with no question mark IndexOf gives
            ' -1, so the whole of Url is parsed.
            Dim Query = HttpUtility.ParseQueryString(Url.Substring(Url.IndexOf("?"c) + 1))
            Assert.True(Query("codice") = "ART-DA1" AndAlso Query("modalitascheda") = "visualizza", Url)
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE', 'VISUALIZZAFOTOPRODOTTO')")
            ' Only the copied picture is deleted; the folder created above stays.
            If File.Exists(Segnaposto) Then File.Delete(Segnaposto)
        End Try
    End Sub
End Class
