' 006 screens: machine parameters after a Conferma and a column sort (page 7), open recordings on the anomalies tabs (pages 3, 4), the code search of page 4,
' page 3's way back to the desktop, the weekly programming by department (page 9) and the production-efficiency Excel report.
Public Class OrdiniSchermiTests
    Implements IDisposable
    ''' <summary>
    ''' Query-string prefix shared by every request; the page number and the rest of the parameters
    ''' are appended to it, for example App &amp; "7&amp;azione=..." for page 7.
    ''' </summary>
    Private Const App = "app=GestioneOrdiniProduzione&page="
    ''' <summary>
    ''' VB runs field initializers before the constructor body, so ParametriMacchineTests' own setup
    ''' is done before the grants below. Its Dispose is chained at the end of this class's Dispose.
    ''' </summary>
    Private ReadOnly Base As New ParametriMacchineTests
    ''' <summary>
    ''' One second before construction, used as the lower bound on the report file's write time. The
    ''' second of slack lets a file stamped in the same second as construction still pass the &gt;=
    ''' test.
    ''' </summary>
    Private ReadOnly Inizio As Date = Now.AddSeconds(-1)
    ''' <summary>
    ''' Today as yyyyMMdd, for example 20240315. It serves both as the from/to date filter in the
    ''' queries and, through CInt, as the numeric DATA of the efficiency row.
    ''' </summary>
    Private ReadOnly Oggi As String = Today.ToString("yyyyMMdd")

    Sub New()
        ' Grants PRESSA1 under both work-centre functions, one row per function through the ?
        ' placeholder. The anomalies test expects the recording on PRESSA1 to appear on both page
        ' 3 and page 4.
        For Each F In {"CENTRODILAVOROMONTAGGIO", "CENTRODILAVOROLAVORAZIONE"}
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', ?, 'PRESSA1')", F)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Also removes APRIORDINIPRODUZIONE, which only BackToDesktopStaysOnTheDesktop inserts.
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE IN ('CENTRODILAVOROMONTAGGIO', 'CENTRODILAVOROLAVORAZIONE', 'APRIORDINIPRODUZIONE')")
        ' The LIKE 'CMT23%' pattern covers both the CMT23 recordings opened by RilevazioneAperta
        ' and the CMT23X row of the code-search test.
        Sql("DELETE FROM dt_ordprz_ril WHERE CODICECOMMESSA LIKE 'CMT23%'") : Sql("DELETE FROM dt_stamppresmesc_note WHERE NOTA='Nota23'")
        ' Weekly-programming rows are removed by their department code RTST23, from the main table
        ' and from the _blkt table alike. The efficiency row is removed by its product.
        Sql("DELETE FROM pdpro00f WHERE PDFAM='RTST23'") : Sql("DELETE FROM pdpro00f_blkt WHERE PDFAM='RTST23'") : Sql("DELETE FROM st_effprz WHERE CODICEPRODOTTO='PRD-OP1'")
        ' Runs last, so this class's rows are gone before the base fixture tears down its own
        ' data.
        Base.Dispose()
    End Sub

    ' The first AjaxExecute of the page whose container is C, its URL as the browser builds it: the '+ ... +' pieces joined,
    ' the page's hidden search fields empty.
    Private Shared Function UrlDelloScript(Html As String, C As String) As String
        ' The lazy group stops at the first "','C','POST')" that follows, so only the first call
        ' aimed at container C is taken. C is spliced into the pattern as-is.
        Dim M = Regex.Match(Html, "AjaxExecute\('(.*?)','" & C & "','POST'\)")
        ' On failure, the message shows the last 400 characters of the page.
        Assert.True(M.Success, Right(Html, 400))
        ' Drops each "' + encodeURIComponent($('id').value) + '" piece, so a hidden field adds
        ' nothing. For example, "a=1&q=' + encodeURIComponent($('x').value) + '&b=2" becomes
        ' "a=1&q=&b=2".
        Dim U = Regex.Replace(M.Groups(1).Value, "'\s*\+\s*encodeURIComponent\(\$\('[^']*'\)\.value\)\s*\+\s*'", "")
        Return Regex.Unescape(Regex.Replace(U, "'\s*\+\s*encodeURIComponent\('([^']*)'\)\s*\+\s*'", "$1"))
    End Function

    Private Shared Function Combinazione() As Integer
        ' The newest combination key for STM-PM1 on PRESSA1, or 0 if there is none. Callers take
        ' it as the key of the combination they have just inserted.
        Return CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_stamppresmesc WHERE STAMPO='STM-PM1' AND PRESSA='PRESSA1'"))
    End Function

    <Fact>
    Public Sub MachineParametersListReloadsAfterConferma()
        ' The confirmed insert with container ids; the test expects the response to hold a script
        ' that reloads the list into c1.
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, App & "7&azione=inserisciabbinamento&confermato=true&prodotto=PRD-OP1&stampo=STM-PM1&pressa=PRESSA1&mescola=MSC-PM1&container1=c1&container2=c2&container3=c3")
        ' Follows that script's URL as the browser would, with the hidden search fields empty.
        Dim Lista = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, UrlDelloScript(Html, "c1"))
        Assert.True(Lista.Contains("STM-PM1") AndAlso Lista.Contains("MSC-PM1"), Right(Lista, 600) & Log())
    End Sub

    ' A column's sort button, its onclick as the browser decodes it and with the values of the page's hidden search fields,
    ' reloads the list with the search.
    <Fact>
    Public Sub MachineParametersSortKeepsTheSearch()
        ' Two products on the same mould, press and compound, so a search that is lost on sort
        ' would show CMP-OJ1 as well.
        For Each P In {"PRD-OP1", "CMP-OJ1"}
            Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, App & "7&azione=inserisciabbinamento&confermato=true&prodotto=" & P & "&stampo=STM-PM1&pressa=PRESSA1&mescola=MSC-PM1")
        Next
        ' The table is loaded filtered by PRD-OP1, so the page's hidden fields carry that search.
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, App & "7&azione=caricatabella&cercaprodotto=PRD-OP1&container1=c1&container2=c2&container3=c3")
        ' After HTML-decoding, each $('id').value becomes the quoted value attribute of the
        ' element with that id in the raw page. The value must come after id in the tag, or '' is
        ' used. For example, $('Cerca').value with value="PRD-OP1" becomes 'PRD-OP1', which
        ' UrlDelloScript then inlines.
        Dim Pagina = Regex.Replace(HttpUtility.HtmlDecode(Html), "\$\('(\w+)'\)\.value", Function(H) "'" & Regex.Match(Html, "id=""" & H.Groups(1).Value & """[^>]*value=""([^""]*)""").Groups(1).Value & "'")
        Dim Lista = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, UrlDelloScript(Pagina, "c1"))
        ' Only the PRD-OP1 combination may come back.
        Assert.True(Lista.Contains("STM-PM1") AndAlso Not Lista.Contains("CMP-OJ1"), Right(Lista, 600) & Log())
    End Sub

    <Fact>
    Public Sub EditedParameterKeepsItsDecimal()
        Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, App & "7&azione=inserisciabbinamento&confermato=true&prodotto=PRD-OP1&stampo=STM-PM1&pressa=PRESSA1&mescola=MSC-PM1")
        Dim K = Combinazione()
        ' The value is posted with a comma decimal, 182,2.
        Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, App & "7&azione=inserisciparametro&chiavecombinazione=" & K & "&parametro=PTEMP&valorenumerico1=182,2&valorenumerico2=0&tolleranza=2&container2=c2")
        ' The newest parameter of the combination, meaning the one just inserted.
        Dim P = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_stamppresmesc_para WHERE CHIAVECOMBINAZIONE=?", K))
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, App & "7&azione=modificaparametro&chiavecombinazione=" & K & "&chiave=" & P & "&container2=c2")
        ' Either attribute order of the TextValore1 input is accepted, with a point or a comma
        ' before the 2.
        Assert.True(Regex.IsMatch(Html, "value=""182[.,]2""[^>]*TextValore1|TextValore1""[^>]*value=""182[.,]2"""), Html & Log())
    End Sub

    <Fact>
    Public Sub NoteOfACombinationIsShown()
        Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, App & "7&azione=inserisciabbinamento&confermato=true&prodotto=PRD-OP1&stampo=STM-PM1&pressa=PRESSA1&mescola=MSC-PM1")
        ' Q ends with "azione=", so each call below only appends its action.
        Dim Q = App & "7&chiavecombinazione=" & Combinazione() & "&container1=c1&container2=c2&container3=c3&azione="
        Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Q & "inseriscinota&nota=Nota23")
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Q & "gestionenote")
        Assert.True(Html.Contains("Nota23"), Right(Html, 600) & Log())
    End Sub

    ' An order with one phase of job order CMT23 and its program on PRESSA1; the recording started on it now, with no end yet.
    Private Shared Function RilevazioneAperta(Numero As String) As Integer
        Dim K = OrdiniTests.NuovoOrdine(Numero)
        ' The phase carries job code CMT23 and is subject to recording, which is what the
        ' anomalies tabs search for.
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, SEQUENZA, SOGGETTARILEVAZIONE, CODICECOMMESSA, DITTA) VALUES (?, 'FTST', 'PRD-OP1', 'PZ', 40, 'LTST', 10, 'true', 'CMT23', '01')", K)
        Dim KF = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K))
        ' A program on PRESSA1 starting and ending now, needed because the recording action takes
        ' a program key.
        Sql("INSERT INTO dt_ordprz_prog (CHIAVEORDINE, CHIAVEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, IMPIANTO, NUMEROOPERAI, DATAINIZIO, DATAFINE, DITTA) VALUES (?, ?, 'PRD-OP1', 'PZ', 40, 'LTST', 'PRESSA1', 1, NOW(), NOW(), '01')", K, KF)
        ' The recording is opened through the screen action for the newest program of the order.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, App & "2&azione=inseriscirilevazione&chiaveprogramma=" & CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_prog WHERE CHIAVEORDINE=?", K)))
        Return K
    End Function

    <Fact>
    Public Sub OpenRecordingIsListedAmongTheAnomalies()
        Dim K = RilevazioneAperta("990231")
        ' Exactly one open recording (no DATAORAFINE) must exist before the tabs are checked.
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_ril WHERE CHIAVEORDINE=? AND DATAORAFINE IS NULL", K)) = 1, Log())
        Dim Q = "&azione=caricatabella&tab=anomalie&cercadatada=" & Oggi & "&cercadataa=" & Oggi
        ' Both page 3 and page 4 receive the same anomalies query, limited to today.
        Dim Montaggio = Schermo(New GestioneOrdiniProduzione.GestioneMontaggio, App & "3" & Q)
        Assert.True(Montaggio.Contains("CMT23"), Right(Montaggio, 800) & Log())
        Dim Lavorazioni = Schermo(New GestioneOrdiniProduzione.GestioneLavorazioni, App & "4" & Q)
        Assert.True(Lavorazioni.Contains("CMT23"), Right(Lavorazioni, 800) & Log())
    End Sub

    <Fact>
    Public Sub CodeSearchMatchingNoOrderListsNothing()
        ' A closed recording with order key 0 and job CMT23X, which lies in today's range.
        Sql("INSERT INTO dt_ordprz_ril (CHIAVEORDINE, CODICECOMMESSA, CENTRODILAVORO, DATAORAINIZIO, DATAORAFINE, STATO, DITTA) VALUES (0, 'CMT23X', 'PRESSA1', NOW(), NOW(), '', '01')")
        Dim Q = App & "4&azione=caricatabella&tab=situazione&cercadatada=" & Oggi & "&cercadataa=" & Oggi
        ' Without a code filter the row is listed, so the absence below is due to cercacodice
        ' alone.
        Assert.Contains("CMT23X", Schermo(New GestioneOrdiniProduzione.GestioneLavorazioni, Q))
        Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneLavorazioni, Q & "&cercacodice=NESSUNPRODOTTO23")
        Assert.DoesNotContain("CMT23X", Html)
    End Sub

    <Fact>
    Public Sub BackToDesktopStaysOnTheDesktop()
        ' Grants APRIORDINIPRODUZIONE for the group, the setting under which the desktop must
        ' still not jump to page 5.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'APRIORDINIPRODUZIONE', 'true')")
        Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneMontaggio, App & "3&azione=tornaadesktop")
        ' Captures the query string after default.aspx? up to the closing quote of the script
        ' literal.
        Dim M = Regex.Match(Html, "default\.aspx\?([^']*)'")
        Assert.True(M.Success, Html & Log())
        Dim Desktop = Schermo(New GestioneOrdiniProduzione.Desktop, M.Groups(1).Value)
        ' The desktop's container must be rendered, with no reference to page=5.
        Assert.True(Desktop.Contains("Desktop_Container1") AndAlso Not Desktop.Contains("page=5"), Desktop & Log())
    End Sub

    <Fact>
    Public Sub WeeklyProgrammingListsTheDepartmentOrders()
        ' A programming row for department RTST23 whose PDNOC is 4711 and PDTOL1 text is 'Ordine
        ' 4711'.
        Sql("INSERT INTO pdpro00f (PDPRG, PDSQF, PDFAM, PDPAR, PDDEP, PDNOC, PDCOC, PDLNP, PDDTP, PDORD, PDTOL1, DITTA, STATO) VALUES (23001, 0, 'RTST23', 'PRD-OP1', 'Supporto motore', 4711, 20240405, 'PRESSA1', 0, 40, 'Ordine 4711', '01', '')")
        Dim Html = Schermo(New GestioneOrdiniProduzione.Melrotro_ProgProd, App & "9&azione=caricatabella&repartoprod=RTST23&container1=c1&container2=c2&container3=c3")
        ' The order number is expected with a C prefix and a dash, as in C4711-.
        Assert.True(Html.Contains("C4711-") AndAlso Html.Contains("Ordine 4711"), Right(Html, 1500) & Log())
    End Sub

    <Fact>
    Public Sub EfficiencyReportExportsItsRows()
        Sql("INSERT INTO st_effprz (DATA, REPARTO, LINEAPRODUZIONE, CENTRODILAVORO, CODICEPRODOTTO, NUMEROPERSONE, EFFICIENZA, DITTA) VALUES (?, '', 'LTST', 'PRESSA1', 'PRD-OP1', 2, 87.5, '01')", CInt(Oggi))
        ' The date range is today only, with empty department and line filters.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, App & "2&azione=reportxlsefficienzeproduzione&confermato=true&datainizio=" & Oggi & "&datafine=" & Oggi & "&reparto=&lineaproduzione=")
        ' Searches recursively under Host.Root and keeps only files written since Inizio, so an
        ' older export cannot satisfy the test.
        Dim F = Directory.GetFiles(Host.Root, "EfficProd_*.xls", SearchOption.AllDirectories).Where(Function(x) File.GetLastWriteTime(x) >= Inizio).FirstOrDefault
        Assert.True(F IsNot Nothing, Log())
        Dim Testo = File.ReadAllText(F)
        ' The file must contain the descriptions of PRD-OP1 and PRESSA1, not just their codes.
        Assert.True(Testo.Contains("Supporto motore") AndAlso Testo.Contains("Pressa prova"), Testo)
    End Sub
End Class
