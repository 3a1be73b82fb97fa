' 006 external phase of a production order: the order in transit to the subcontractor made from the phase's window, listed in its subcontract orders window.
Public Class OrdiniContoLavoroFaseTests
    Implements IDisposable
    ''' <summary>
    ''' Page 2 prefix; each request appends its action name and parameters.
    ''' </summary>
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&azione="
    ''' <summary>
    ''' Disposed after this class's own rows, which all point at the order made here.
    ''' </summary>
    Private ReadOnly Base As New OrdiniTests
    ''' <summary>
    ''' Set by whichever test runs; xUnit builds a new instance for each test, so Dispose deletes
    ''' only that test's order.
    ''' </summary>
    Private K As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Children go first: the transit rows' notes, then the transit rows, then the phases, then
        ' the order.
        Sql("DELETE FROM dt_ordter_tran_note WHERE CHIAVERIGA IN (SELECT CHIAVE FROM dt_ordter_tran WHERE CHIAVEORDINEPRODUZIONE=?)", K) : Sql("DELETE FROM dt_ordter_tran WHERE CHIAVEORDINEPRODUZIONE=?", K)
        Sql("DELETE FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K) : Sql("DELETE FROM dt_ordprz WHERE CHIAVE=?", K)
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub ExternalPhaseSendsItsQuantityToTheSubcontractor()
        K = OrdiniTests.NuovoOrdine("OPT-CL1")
        ' The phase is inserted directly with OPERAZIONEESTERNA 'true' and 40 pieces, so the
        ' window treats it as external and has a quantity to send.
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, SEQUENZA, OPERAZIONEESTERNA, MAGAZZINOPRELIEVO, MAGAZZINOVERSAMENTO, DITTA) VALUES (?, 'FTST', 'PRD-OP1', 'PZ', 40, 'LTST', 10, 'true', 'MAGT1', 'MAGT1', '01')", K)
        ' MAX(CHIAVE) picks the phase just inserted, the only one on this new order.
        Dim F = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K))
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "creacontolavorodafase&confermato=true&chiavefase=" & F & "&fornitore=FORNCL1&dataconsegnarichiesta=20240410&valuta=EUR&riferimenti=&datariferimenti=0")
        ' COALESCE gives 0 when no transit row was written, so the assert fails with its message
        ' instead of on a null; 40 is the phase's quantity.
        Assert.True(CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_ordter_tran WHERE CHIAVEFASEPRODUZIONE=? AND CODICEFORNITORE='FORNCL1'", F)) = 40D, Right(Html, 400) & Log())
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "visualizzaordinicontolavoro&chiavefase=" & F)
        ' The requested date 20240410 must be listed as 10/04/2024.
        Assert.True(Html.Contains("FORNCL1") AndAlso Html.Contains("10/04/2024"), Right(Html, 600) & Log())
    End Sub

    ' References typed with an apostrophe reach the tab of the subcontract order that opens once it is made.
    <Fact>
    Public Sub NewOrdersTabCarriesTheTypedReferences()
        K = OrdiniTests.NuovoOrdine("OPT-CL2")
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, SEQUENZA, OPERAZIONEESTERNA, MAGAZZINOPRELIEVO, MAGAZZINOVERSAMENTO, DITTA) VALUES (?, 'FTST', 'PRD-OP1', 'PZ', 40, 'LTST', 10, 'true', 'MAGT1', 'MAGT1', '01')", K)
        Dim F = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K))
        ' EscapeDataString encodes the apostrophe and spaces so they reach the screen as typed
        ' text.
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "creacontolavorodafase&confermato=true&chiavefase=" & F & "&fornitore=FORNCL1&dataconsegnarichiesta=20240410&valuta=EUR&riferimenti=" & Uri.EscapeDataString("Ord. dell'8 aprile") & "&datariferimenti=0")
        ' The lazy match stops at the first closing SCRIPT tag, capturing only the
        ' AggiornamentoHeader call.
        Dim Script = Regex.Match(Html, "<SCRIPT>(top\.AggiornamentoHeader\(.*?)</SCRIPT>", RegexOptions.IgnoreCase).Groups(1).Value
        ' The script goes into the onclick of an anchor with id Tab, behind a declaration of top
        ' as window; HtmlAttributeEncode keeps its quotes inside the attribute, and the url value
        ' is read from what Clic returns.
        Dim Url = HttpUtility.ParseQueryString(Clic("<a id=""Tab"" onclick=""" & HttpUtility.HtmlAttributeEncode("var top = window; " & Script) & """></a>", "Tab"))("url")
        ' Only the part after the first '?' is parsed; the decoded riferimenti must keep the
        ' apostrophe.
        Assert.True(HttpUtility.ParseQueryString(Url.Substring(Url.IndexOf("?"c) + 1))("riferimenti") = "Ord. dell'8 aprile", Html & Log())
    End Sub
End Class
