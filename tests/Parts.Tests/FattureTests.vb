' 001 sales invoices: the jobs of GestioneFattureVendita through its screens and the kernel they call.
Public Class FattureTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test and calls this after it, so the FV causal that
    ''' NuovaFattura may insert is removed after every test in the class.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM an_causaliven WHERE CODICE='FV' AND DESCRIZIONE='Fattura vendita'")
    End Sub
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' Inserts an invoice head for client CLTST1, dated 20240315, total 100 EUR, causal FV, and
    ''' returns its key. The key is read back as MAX(CHIAVE) for that number, so a repeated number
    ''' returns the newest row.
    ''' </summary>
    Friend Shared Function NuovaFattura(Numero As String) As Integer
        ' INSERT IGNORE lets the call go on when MySQL reports the causal row as a duplicate.
        Sql("INSERT IGNORE INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, DITTA) VALUES ('FV', 'Fattura vendita', 'FV', '01')")
        Sql("INSERT INTO dt_fatven_head (NUMEROFATTURA, INTESTATARIO, CLIENTEFATTURAZIONE, DATAFATTURA, ANNO, DITTA, CAUSALE, TOTALE, CAMBIO, VALUTA, RIFERIMENTIFATTURE, CHIAVIORDINE) VALUES (?, 'CLTST1', 'CLTST1', 20240315, 2024, '01', 'FV', 100, 1, 'EUR', '', '')", Numero)
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA=?", Numero))
    End Function

    ' A product row (TIPORIGA 1) worth 100 (Qta x Prezzo) in EUR, consistent in all its value columns.
    Friend Shared Sub NuovaRiga(K As Integer, Articolo As String, Descrizione As String, Qta As Decimal)
        ' Every price column gets 100 / Qta, so Qta 4 gives 25 and Qta 2 gives 50, each matching
        ' the row totals of 100. Qta 0 throws on the Decimal division.
        Sql("INSERT INTO dt_fatven_rows (CHIAVEFATTURA, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, PREZZOVALAZIENDA, PREZZOVENVA, VATOT, VATOTVA, CAMBIO, VALUTA, CAUSALE, DITTA, RIFERIMENTICLIENTE, TIPORIGA) VALUES (?, ?, ?, 'PZ', 'PZ', ?, ?, ?, ?, ?, ?, 100, 100, 1, 'EUR', 'FV', '01', '', 1)", K, Articolo, Descrizione, Qta, Qta, 100 / Qta, 100 / Qta, 100 / Qta, 100 / Qta)
    End Sub

    <Fact>
    Public Sub SearchFindsTheInvoiceByNumber()
        Dim K = NuovaFattura("TST/0001")
        Try
            ' The link chiavefattura=K ties the found row to this invoice's key, not only to its
            ' number.
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&findnumerofattura=TST/0001")
            Assert.True(Html.Contains("TST/0001") AndAlso Html.Contains("chiavefattura=" & K), Log())
            Assert.DoesNotContain("TST/0001", Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&findnumerofattura=ZZZ9"))
        Finally
            Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K)
        End Try
    End Sub

    <Fact>
    Public Sub CardShowsHeaderAndRows()
        Dim K = NuovaFattura("TST/0002")
        NuovaRiga(K, "ART-FV1", "Staffa zincata", 4)
        Try
            ' The card's two tables are loaded by separate actions on the same page 6 query.
            Dim Q = App & "6&chiavefattura=" & K & "&azione="
            Dim Testata = Schermo(New GestioneFattureVendita.SchedaFattura, Q & "caricatabellatestata")
            Assert.True(Testata.Contains("TST/0002"), Log())
            Dim Righe = Schermo(New GestioneFattureVendita.SchedaFattura, Q & "caricatabellarighe")
            Assert.True(Righe.Contains("ART-FV1") AndAlso Righe.Contains("Staffa zincata"), Log())
        Finally
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K)
        End Try
    End Sub

    <Fact>
    Public Sub PreviewPrintsTheInvoicePdf()
        Dim K = NuovaFattura("TST-0003")
        ' The client record gives the PDF the company name that the assertion looks for.
        Sql("INSERT IGNORE INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, DITTA) VALUES ('CLTST1', 'Officine Prova Srl', 'Officine Prova Srl', 'CLIENTE', 'CLTST1', '01')")
        NuovaRiga(K, "ART-FV3", "Bullone M8", 2)
        Dim L = Login()
        ' Taken one second before the print and passed to TestoPdf as the print's start time.
        Dim Inizio = Now.AddSeconds(-1)
        Try
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K, L)
            Dim Testo = TestoPdf(Inizio)
            Assert.True(Testo.Contains("TST-0003") AndAlso Testo.Contains("Officine Prova Srl"), Testo & Log())
        Finally
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K) : Sql("DELETE FROM an_enti WHERE CODICE='CLTST1'")
        End Try
    End Sub

    <Fact>
    Public Sub DueDateIsAddedToTheInvoice()
        Dim K = NuovaFattura("TST-S01")
        Sql("INSERT IGNORE INTO an_modpag (CODICE, DESCRIZIONE, DITTA) VALUES ('TSTBB', 'Bonifico prova', '01')")
        Try
            ' The first due date of 60 fits within the invoice total of 100, so it is stored.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inserisciscadenzafat&confermato=true&chiavefattura=" & K & "&datascadenza=20240430&importo=60&codmodpag=TSTBB")
            Assert.True(CDec(Sql("SELECT COALESCE(SUM(IMPORTO), 0) FROM dt_fatven_scad WHERE CHIAVEFATTURA=?", K)) = 60D, Html & Log())
            ' A second due date of 50 would bring the total to 110, over the invoice's 100, so the
            ' screen warns and the count below stays 1.
            Assert.Contains("Attenzione: importo", Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inserisciscadenzafat&confermato=true&chiavefattura=" & K & "&datascadenza=20240530&importo=50&codmodpag=TSTBB"))
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_fatven_scad WHERE CHIAVEFATTURA=?", K)))
        Finally
            ' The due dates and the head are removed first, then the payment mode they used.
            Sql("DELETE FROM dt_fatven_scad WHERE CHIAVEFATTURA=?", K) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K) : Sql("DELETE FROM an_modpag WHERE CODICE='TSTBB'")
        End Try
    End Sub
End Class
