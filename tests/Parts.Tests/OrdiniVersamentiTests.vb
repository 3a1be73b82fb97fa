' 006 production orders made by the screens: search by line, the BOM tab and its component window, picking into
' production, output declarations with scrap and their deletion, the planning PDF's done hours (orders 99002x,
' removed by OrdiniJobsTests).
Public Class OrdiniVersamentiTests
    Implements IDisposable
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&azione="
    Private ReadOnly Base As New OrdiniJobsTests
    Private ReadOnly Inizio As Date = Now.AddSeconds(-1)

    ' The transit warehouse of production and the causali, the draw from a job's (15, read when a deposit is deleted) among them, are the seed's.

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM dt_calendar_prz WHERE PWPROGRAMMA='TEST006'") : Sql("DELETE FROM dt_ordprz_simu") : Sql("DELETE FROM an_prod_fam WHERE CODICE='FTSTX'")
        Base.Dispose()
    End Sub

    Private Shared Function Ordini() As GestioneOrdiniProduzione.OperazioniOrdine
        Return New GestioneOrdiniProduzione.OperazioniOrdine
    End Function

    ' An order of 100 pieces as the screen makes it, with the storage phase (FSTK), which deposits into the order's
    ' warehouse: order key.
    Private Shared Function Ordine(Numero As String) As Integer
        Schermo(Ordini, Op & "inserisciordine&confermato=true&numeroordine=" & Numero & "&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=100&lineaproduzione=LTST&dataconsegnarichiesta=20240405")
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE=?", Numero))
    End Function

    Private Shared Function Fase(K As Integer, Codice As String) As Integer
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=? AND CODICEFASE=?", K, Codice))
    End Function

    ' The phase released on the press today, and a recording of 8:00-12:00 today with its pieces and one defect of
    ' Scarti pieces (none for 0), as the release and recording windows post them: recording key.
    Private Shared Function Rilevazione(K As Integer, F As Integer, Pezzi As Integer, Scarti As Integer) As Integer
        Dim Oggi = Today.ToString("yyyyMMdd")
        Schermo(Ordini, Op & "rilasciaordine&confermato=true&chiaveordine=" & K & "&chiavefase=" & F & "&numeroimpianti=1&impianto1=PRESSA1&quantita1=100&datainizioprod1=" & Oggi & "&datafineprod1=" & Today.AddDays(1).ToString("yyyyMMdd") & "&numpersone1=1&turno1=TTST")
        Dim P = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_prog WHERE CHIAVEFASE=?", F))
        Schermo(Ordini, Op & "inseriscirilevazione&chiaveprogramma=" & P)
        Dim R = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_ril WHERE CHIAVEPROGRAMMA=?", P))
        Schermo(Ordini, Op & "modificarilevazione&confermato=true&chiaveordine=" & K & "&chiaverilevazione=" & R & "&datarilevazioneini=" & Oggi & "&orarilevazioneini=8&minutirilevazioneini=0&datarilevazionefine=" & Oggi &
                "&orarilevazionefine=12&minutirilevazionefine=0&numerodipendenti=1&dipendenti=&numeromacchine=1&peso=&quantita=" & Pezzi & "&quantitacontrollata=&numeronuovepause=0&numeronuovedif=" &
                If(Scarti > 0, "1&difettositanuo1=DTST&numdifnuo1=" & Scarti, "0"))
        Return R
    End Function

    ' The output-declaration window's confirmation.
    Private Shared Function Versa(K As Integer, R As Integer, Quantita As Integer, Optional NonRecuperata As Integer = 0) As String
        Return Schermo(Ordini, Op & "versaquantita&confermato=true&chiaveordine=" & K & "&chiaverilevazione=" & R & "&quantitaversata=" & Quantita & "&quantitarecuperata=0&quantitanonrecuperata=" & NonRecuperata)
    End Function

    Private Shared Function Giacenza(Colonna As String) As Decimal
        Return CDec(Sql("SELECT COALESCE(SUM(" & Colonna & "), 0) FROM dt_maga_gia WHERE PRODOTTO='PRD-OP1' AND MAGAZZINO='MAGT1'"))
    End Function

    ' The login, whose company parameters name the seed's transit warehouse of production.
    Private Shared Function Transito() As StrutturaLogin
        Return Login()
    End Function

    Private Shared Function Componente(K As Integer) As Integer
        Schermo(Ordini, Op & "aggiungicomponentedistintaordine&confermato=true&chiaveordine=" & K & "&componente=CMP-OJ1&coefficiente=2&magazzino=MAGT1&fase=&recupero=false")
        Return CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_ordprz_dis WHERE CHIAVEORDINE=?", K))
    End Function

    <Fact>
    Public Sub SearchByLineListsTheOrder()
        Ordine("990021")
        Dim Html = Schermo(New GestioneOrdiniProduzione.RicercaOrdini, "app=GestioneOrdiniProduzione&page=5&azione=caricatabella&cercalineaproduzione=LTST")
        Assert.True(Html.Contains("990021") AndAlso Html.Contains("PRD-OP1"), Right(Html, 600) & Log())
    End Sub

    <Fact>
    Public Sub BillOfMaterialsTabListsTheComponent()
        Dim K = Ordine("990022")
        Assert.True(Componente(K) > 0, Log())
        Dim Html = Schermo(New GestioneOrdiniProduzione.SchedaOrdine, "app=GestioneOrdiniProduzione&page=6&azione=caricatabelladistinta&chiaveordine=" & K, Transito)
        Assert.True(Html.Contains("CMP-OJ1") AndAlso Html.Contains("Vite prova"), Right(Html, 600) & Log())
    End Sub

    <Fact>
    Public Sub ComponentWindowOpens()
        Dim K = Ordine("990023")
        Dim Html = Schermo(Ordini, Op & "aggiungicomponentedistintaordine&chiaveordine=" & K)
        Assert.True(Html.Contains("Inserisci parametri nuovo componente"), Right(Html, 600) & Log())
    End Sub

    ' The picking window and its confirmation book the transit load with the seed's transfer-to-production causale (30, CARTRASFPROD),
    ' as a production order's movement (TIPOORDINE P, which the window's list of pickings filters on).
    <Fact>
    Public Sub PickingBooksTheTransferCausale()
        Dim D = Componente(Ordine("990024"))
        Dim L = Transito()
        Dim Html = Schermo(Ordini, Op & "gestioneprelievocomponente&chiavecomponente=" & D, L)
        Assert.True(Html.Contains("inserisciprelievocomponente"), Right(Html, 600) & Log())
        Html = Schermo(Ordini, Op & "inserisciprelievocomponente&chiavecomponente=" & D & "&magazzinoorigine=MAGT1&quantita=10", L)
        Assert.True(CStr(Sql("SELECT GROUP_CONCAT(TIPOORDINE) FROM dt_maga_mov WHERE PRODOTTO='CMP-OJ1' AND MAGAZZINO='TRANSITO' AND CAUSALE='CARTRASFPROD'")) = "P", Right(Html, 600) & Log())
    End Sub

    ' The card's button opens the declaration window: a BOM component of a family left out of the production checks
    ' (ESCLUDILISTAMOV) needs no picking before the output is declared.
    <Fact>
    Public Sub DeclarationWindowSkipsExcludedFamilies()
        Sql("INSERT INTO an_prod_fam (CODICE, DESCRIZIONE, ESCLUDILISTAMOV, DITTA) VALUES ('FTSTX', 'Minuteria', 1, '01')") : Sql("UPDATE an_prod SET FAMIGLIA='FTSTX' WHERE CODICE='CMP-OJ1'")
        Dim K = Ordine("990028")
        Componente(K)
        Dim R = Rilevazione(K, Fase(K, "FSTK"), 40, 0)
        Dim Html = Schermo(Ordini, Op & "versaquantita&chiaveordine=" & K & "&chiaverilevazione=" & R, Transito)
        Assert.True(Html.Contains("_TextQuantitaVersata"), Right(Html, 600) & Log())
    End Sub

    ' A moulding phase (no deposit warehouse) added before the storage phase records and declares 105 pieces; the storage
    ' phase records 105 with one defect of 5 and declares 100 and the 5 as scrap into MAGT1, out of the pieces in process.
    <Fact>
    Public Sub OneDefectDeclarationKeepsItsScrapAndClosesTheOrder()
        Sql("UPDATE an_prz_fasi SET STOCCAGGIO=1 WHERE CODICE='FSTK'")
        Dim K = Ordine("990025"), Oggi = Today.ToString("yyyyMMdd")
        Schermo(Ordini, Op & "modificafaseproduzione&confermato=true&chiaveordine=" & K & "&chiavefase=" & Fase(K, "FSTK") & "&codicefase=FSTK&quantita=100&datainizio=" & Oggi & "&datafine=" & Oggi & "&sequenza=20&impiantoprevisto=PRESSA1&soggettarilevazione=false&operazioneesterna=false&magazzinoprelievo=&magazzinoversamento=MAGT1&istruzioni=")
        Schermo(Ordini, Op & "aggiungifaseproduzione&confermato=true&chiaveordine=" & K & "&codicefase=FTST&quantita=100&datainizio=" & Oggi & "&datafine=" & Oggi & "&sequenza=10&impiantoprevisto=PRESSA1&soggettarilevazione=true&operazioneesterna=false&magazzinoprelievo=&magazzinoversamento=")
        Dim Html = Versa(K, Rilevazione(K, Fase(K, "FTST"), 105, 0), 105)
        Assert.True(Giacenza("QUANTITA") = 0D, Right(Html, 600) & Log())
        Html = Versa(K, Rilevazione(K, Fase(K, "FSTK"), 105, 5), 100, 5)
        Assert.True(CStr(Sql("SELECT STATOORDINE FROM dt_ordprz WHERE CHIAVE=?", K)) = "F", Right(Html, 600) & Log())
        Assert.Equal(5D, CDec(Sql("SELECT QUANTITANONRECUPERATA FROM dt_ordprz WHERE CHIAVE=?", K)))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_maga_mov WHERE PRODOTTO='PRD-OP1' AND CHIAVEORDINE=? AND TIPOORDINE='P'", K)))
        Assert.Equal(100D, Giacenza("QUANTITA"))
        Assert.Equal(0D, Giacenza("QUANTITAINLAVORAZIONE"))
    End Sub

    ' The press's programme of 100 records 100 with one defect of 5 and declares 95 and the 5 as not recovered: every piece
    ' is accounted for, so the programme is finished.
    <Fact>
    Public Sub ProgrammeDeclaredWithItsNotRecoveredPiecesIsFinished()
        Dim K = Ordine("990029"), F = Fase(K, "FSTK")
        Dim Html = Versa(K, Rilevazione(K, F, 100, 5), 95, 5)
        Assert.True(CStr(Sql("SELECT STATOPROGRAMMA FROM dt_ordprz_prog WHERE CHIAVEFASE=?", F)) = "F", Right(Html, 600) & Log())
    End Sub

    <Fact>
    Public Sub DeletingADepositRestoresTheStock()
        Dim K = Ordine("990026")
        Dim R = Rilevazione(K, Fase(K, "FSTK"), 40, 0)
        Versa(K, R, 40)
        Assert.Equal(40D, Giacenza("QUANTITA"))
        Dim V = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_vers WHERE CHIAVERILEVAZIONE=?", R))
        Dim Html = Schermo(Ordini, Op & "eliminaversamento&confermato=true&chiaveordine=" & K & "&chiaverilevazione=" & R & "&chiaveversamento=" & V)
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_vers WHERE CHIAVE=?", V)) = 0, Right(Html, 600) & Log())
        Assert.Equal(0D, Giacenza("QUANTITA"))
    End Sub

    ' A recording of 4 hours today on the press: the month's done hours of the planning PDF (ST layout) count them.
    <Fact>
    Public Sub PlanningPdfShowsTheRecordedHours()
        Dim K = Ordine("990027")
        For Each G In {Today, Today.AddDays(1)}
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, ORELAVORATIVE, TIPOGIORNO, PWPROGRAMMA, DITTA) VALUES (?, 'PRESSA1', 8, 'L', 'TEST006', '01')", CInt(G.ToString("yyyyMMdd")))
        Next
        Rilevazione(K, Fase(K, "FSTK"), 40, 0)
        Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, "app=GestioneOrdiniProduzione&page=8&azione=generasimulazioneprogprod&confermato=true")
        Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, "app=GestioneOrdiniProduzione&page=8&azione=reportprogrammazioneproduzione&impiantoprod=PRESSA1&anno=" & Today.Year & "&mese=" & Today.Month)
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Regex.IsMatch(Testo, "Ore effettuate.*4[.,]00Ore residue", RegexOptions.Singleline), Testo & Log())
    End Sub
End Class
