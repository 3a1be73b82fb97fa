' 006's words from its dictionaries: the picking list print (report.it) heads its fields and columns in words, and the production
' scheduling (page 11) names a programme's coefficient box (its operators) in words.
Public Class OrdiniParoleStampaTests
    Implements IDisposable
    ''' <summary>
    ''' Each request in this class appends its action and parameters to this prefix.
    ''' </summary>
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&azione="
    Private ReadOnly Base As New OrdiniJobsTests
    ''' <summary>
    ''' Set one second before the fixture is built, then handed to TestoPdf as the time the print is
    ''' looked up from.
    ''' </summary>
    Private ReadOnly Inizio As Date = Now.AddSeconds(-1)

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub PickingListHeadsItsColumnsInWords()
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inserisciordine&confermato=true&numeroordine=990089&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=40&lineaproduzione=LTST&dataconsegnarichiesta=20240405")
        ' MAX picks the newest key when earlier runs left orders with the same number.
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE='990089'"))
        ' A component with coefficient 2 gives the picking list a row, so its columns are drawn.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "aggiungicomponentedistintaordine&confermato=true&chiaveordine=" & K & "&componente=CMP-OJ1&coefficiente=2&magazzino=MAGT1&fase=&recupero=false")
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "distintaprelievopdf&chiaveordine=" & K)
        Dim Testo = TestoPdf(Inizio)
        For Each Parola In {"Ordine numero", "Data richiesta", "Codice articolo", "Q.tà unitaria", "Giacenza", "CADENZA E CONTROLLI"}
            Assert.True(Testo.Contains(Parola), Parola & vbLf & Testo & Log())
        Next
        ' The raw field name must not leak into the print where a word belongs.
        Assert.DoesNotContain("qtaprel", Testo)
    End Sub
End Class

Public Class OrdiniParoleSchedulazioneTests
    Implements IDisposable
    Private ReadOnly Base As New SchedulazioneProduzioneTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub SchedulingNamesTheOperatorsBoxInWords()
        ' The programme must exist before PRESSA1's table is loaded, or no coefficient box is
        ' drawn.
        SchedulazioneProduzioneTests.Programma()
        Dim Html = Schermo(New GestioneOrdiniProduzione.SchedulazioneProduzione, "app=GestioneOrdiniProduzione&page=11&container1=c1&container2=c2&container3=c3&azione=caricatabella&cercaimpianto=PRESSA1")
        ' Only the page's last 800 characters go into the failure message.
        Assert.True(Html.Contains("title=""Numero persone""") AndAlso Not Html.Contains("""numpersone"""), Right(Html, 800) & Log())
    End Sub
End Class
