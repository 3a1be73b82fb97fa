' 006 jobs beyond the order card: the scheduling screen and the printed reports (PDF read back with PdfPig, Excel with EPPlus).
Public Class OrdiniAltriJobsTests
    Implements IDisposable
    ''' <summary>
    ''' Query prefix of page 2's operations; each test appends its azione and parameters.
    ''' </summary>
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&azione="
    ''' <summary>
    ''' The fixture whose Dispose removes the 9900xx orders these tests make.
    ''' </summary>
    Private ReadOnly Base As New OrdiniJobsTests
    ''' <summary>
    ''' Start instant passed to TestoPdf by each PDF test. xUnit builds a new instance for every
    ''' test, so each test has its own instant.
    ''' </summary>
    Private ReadOnly Inizio As Date = Now.AddSeconds(-1)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' dt_ordprz_simu is emptied entirely, so simulation rows left by any earlier run go too.
        Sql("DELETE FROM dt_calendar_prz WHERE PWPROGRAMMA='TEST006'") : Sql("DELETE FROM dt_ordprz_simu")
        Base.Dispose()
    End Sub

    ' An order (numbers 9900xx, removed by OrdiniJobsTests) with one phase and its program on the press today: order and phase keys.
    Private Shared Function Ordine(Numero As String) As Integer()
        Dim K = OrdiniTests.NuovoOrdine(Numero)
        ' The phase is written released ('R'), subject to recording, for 40 pieces on line LTST.
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, SEQUENZA, SOGGETTARILEVAZIONE, STATOFASE, DITTA) VALUES (?, 'FTST', 'PRD-OP1', 'PZ', 40, 'LTST', 10, 'true', 'R', '01')", K)
        Dim KF = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K))
        ' The programme puts the phase on PRESSA1 with one worker, starting and ending now. The
        ' press-load and planning reports look it up by plant.
        Sql("INSERT INTO dt_ordprz_prog (CHIAVEORDINE, CHIAVEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, IMPIANTO, NUMEROOPERAI, DATAINIZIO, DATAFINE, DITTA) VALUES (?, ?, 'PRD-OP1', 'PZ', 40, 'LTST', 'PRESSA1', 1, NOW(), NOW(), '01')", K, KF)
        ' Returns {order key, phase key}; the recording tests use both.
        Return {K, KF}
    End Function

    ' An order made by the screen, as a user enters it.
    Private Shared Function Crea(Numero As String) As Integer
        ' Unlike Ordine, this goes through inserisciordine, so the screen writes the order with
        ' whatever it adds by itself.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inserisciordine&confermato=true&numeroordine=" & Numero & "&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=40&lineaproduzione=LTST&dataconsegnarichiesta=20240405")
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE=?", Numero))
    End Function

    <Fact>
    Public Sub SchedulingShowsTodayInTheCalendar()
        ' The calendar day is stored as an integer yyyyMMdd with an empty plant, and tagged
        ' TEST006 so Dispose removes it.
        Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, ORELAVORATIVE, TIPOGIORNO, ORAINIZIO, ORAFINE, PWPROGRAMMA, DITTA) VALUES (?, '', 8, 'L', '08:00:00', '16:00:00', 'TEST006', '01')", CInt(Today.ToString("yyyyMMdd")))
        Dim Html = Schermo(New GestioneOrdiniProduzione.SchedulazioneProduzione, "app=GestioneOrdiniProduzione&page=11&azione=caricatabella&cercaimpianto=PRESSA1")
        ' The page must hold a range input and a week label of the form " <year> W." for the
        ' current year.
        Assert.True(Html.Contains("type=""range""") AndAlso Html.Contains(" " & Today.Year & " W."), Right(Html, 800) & Log())
    End Sub

    <Fact>
    Public Sub OrderPrintsToPdf()
        Dim O = Ordine("990081")
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "stampapdf&chiaveordine=" & O(0))
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("990081") AndAlso Testo.Contains("Supporto motore") AndAlso Testo.Contains("FTST"), Testo & Log())
    End Sub

    <Fact>
    Public Sub BillOfMaterialsPrintsToPdf()
        Dim O = Ordine("990082")
        ' A component at 2 per piece on the 40-piece order, so QUANTITA is 80 = 40 × 2.
        Sql("INSERT INTO dt_ordprz_dis (CHIAVEORDINE, CODICEPRODOTTO, DESCRIZIONEPRODOTTO, MAGAZZINO, COEFFICIENTE, UM, QUANTITA, DITTA) VALUES (?, 'CMP-OJ1', 'Vite prova', 'MAGT1', 2, 'PZ', 80, '01')", O(0))
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "reportdistinta&chiaveordine=" & O(0))
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("990082") AndAlso Testo.Contains("CMP-OJ1") AndAlso Testo.Contains("Vite prova"), Testo & Log())
    End Sub

    <Fact>
    Public Sub LineReportListsTheOpenOrders()
        Ordine("990083")
        ' With empty week, year and job filters, the report is asked for every open order of line
        ' LTST.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "generareportlineaprod&confermato=true&cercalineaproduzione=LTST&settimana=&anno=&cercacommessa=")
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("Linea prova") AndAlso Testo.Contains("990083") AndAlso Testo.Contains("Supporto motore"), Testo & Log())
    End Sub

    <Fact>
    Public Sub WeeklyLoadOfAPressExportsToExcel()
        Ordine("990084")
        ' Programmes other classes left on the press for orders since removed would fail the whole export (one unreadable order, no file).
        Sql("DELETE FROM dt_ordprz_prog WHERE IMPIANTO='PRESSA1' AND CHIAVEORDINE NOT IN (SELECT CHIAVE FROM dt_ordprz)")
        ' The file the export's answer opens (fileviewer.aspx?file=<encrypted path>), not the newest one written.
        Dim M = Text.RegularExpressions.Regex.Match(Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "stampacaricoprodxls&cercagiorno=" & Today.ToString("yyyyMMdd") & "&cercaimpianto=PRESSA1"), "file=([^&']+)&mime=xlsx")
        Assert.True(M.Success, Log())
        ' The file parameter from the answer is decrypted under a fresh login to give the
        ' workbook's path.
        Dim F = New TelnoVan.TelnoVan(Login()).DecryptData(M.Groups(1).Value)
        Using X As New OfficeOpenXml.ExcelPackage(New FileInfo(F))
            Dim S = X.Workbook.Worksheets(1)
            ' Searches rows 2 to the last used row; with End.Row 5, Range(2, 4) gives rows 2, 3, 4
            ' and 5. It stops at the first row whose column 6 is the order number. First throws if
            ' no row matches.
            Dim Riga = Enumerable.Range(2, S.Dimension.End.Row - 1).First(Function(r) S.Cells(r, 6).Text = "990084")
            ' Columns 4, 8 and 11 hold product, plant and quantity. The quantity prints with two
            ' decimals, so 40 reads "40.00".
            Assert.Equal("PRD-OP1", S.Cells(Riga, 4).Text) : Assert.Equal("PRESSA1", S.Cells(Riga, 8).Text) : Assert.Equal("40.00", S.Cells(Riga, 11).Text)
        End Using
    End Sub

    <Fact>
    Public Sub WeeklyLoadOfAPressPrintsToPdf()
        Ordine("990085")
        Sql("DELETE FROM dt_ordprz_prog WHERE IMPIANTO='PRESSA1' AND CHIAVEORDINE NOT IN (SELECT CHIAVE FROM dt_ordprz)") ' as in the Excel export
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "stampacaricoprod&cercagiorno=" & Today.ToString("yyyyMMdd") & "&cercaimpianto=PRESSA1")
        Dim Testo = TestoPdf(Inizio)
        ' The PDF's plant heading joins code and description; the order must appear on a single
        ' page.
        Assert.True(Testo.Contains("PRESSA1 - Pressa prova") AndAlso Testo.Contains("990085") AndAlso Testo.Contains("Pagina 1 di 1"), Testo & Log())
    End Sub

    <Fact>
    Public Sub DailyRecordingsReportListsTheOutput()
        Dim O = Ordine("990086")
        ' One recording of 30 pieces over 2 hours with an empty department, matching the empty
        ' reparto filter of the request.
        Sql("INSERT INTO dt_ordprz_ril (CHIAVEORDINE, CHIAVEFASE, CODICEPRODOTTO, REPARTO, LINEAPRODUZIONE, CENTRODILAVORO, DATAORAINIZIO, DATAORAFINE, QUANTITA, TOTALEORE, STATO, DITTA) VALUES (?, ?, 'PRD-OP1', '', 'LTST', 'PRESSA1', NOW(), NOW(), 30, 2, '', '01')", O(0), O(1))
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "generareportrilevazioniprod&confermato=true&giornoda=" & Today.ToString("yyyyMMdd") & "&giornoa=" & Today.ToString("yyyyMMdd") & "&reparto=")
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("990086") AndAlso Testo.Contains("PRESSA1"), Testo & Log())
    End Sub

    <Fact>
    Public Sub PickingListPrintsTheOrderComponents()
        Dim K = Crea("990087")
        ' The component is added through the screen at coefficient 2 from MAGT1, so the 40-piece
        ' order calls for 80 of it.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "aggiungicomponentedistintaordine&confermato=true&chiaveordine=" & K & "&componente=CMP-OJ1&coefficiente=2&magazzino=MAGT1&fase=&recupero=false")
        ' The stock column reads the component's stock in its warehouse (vl_maga_gia; the row the order's commitment made): the row prints unit PZ, 2 per piece, 80 to pick, 57 in stock.
        Sql("UPDATE dt_maga_gia SET QUANTITA=57 WHERE MAGAZZINO='MAGT1' AND PRODOTTO='CMP-OJ1'")
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "distintaprelievopdf&chiaveordine=" & K)
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("990087") AndAlso Testo.Contains("CMP-OJ1") AndAlso Testo.Contains("Vite prova PZ28057"), Testo & Log())
    End Sub

    <Fact>
    Public Sub MonthlyPlanningReportShowsTheSimulatedLoad()
        Dim K = Crea("990088")
        ' The phase draws from and deposits into MAGT1 and is planned on PRESSA1 for today.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "aggiungifaseproduzione&confermato=true&chiaveordine=" & K & "&codicefase=FTST&quantita=40&datainizio=" & Today.ToString("yyyyMMdd") & "&datafine=" & Today.ToString("yyyyMMdd") & "&sequenza=20&impiantoprevisto=PRESSA1&soggettarilevazione=true&operazioneesterna=false&magazzinoprelievo=MAGT1&magazzinoversamento=MAGT1")
        ' The press works 8 hours a day; the phase takes 16 machine hours (from the product's cycle, here written by hand).
        For Each G In {Today, Today.AddDays(1)}
            ' Two working days of 8 hours on PRESSA1, today and tomorrow, make 16 hours: the
            ' phase's 16 machine hours fill both days.
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, ORELAVORATIVE, TIPOGIORNO, PWPROGRAMMA, DITTA) VALUES (?, 'PRESSA1', 8, 'L', 'TEST006', '01')", CInt(G.ToString("yyyyMMdd")))
        Next
        ' Sets the value on every phase of the order, including any the screen created with it.
        Sql("UPDATE dt_ordprz_fasi SET TEMPOMACCHINAPREV=16 WHERE CHIAVEORDINE=?", K)
        ' chiavefase is the order's highest phase key. It is released on one plant for 40 pieces
        ' over the two calendar days, with one person on turn TTST.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "rilasciaordine&confermato=true&chiaveordine=" & K & "&chiavefase=" & CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K)) & "&numeroimpianti=1&impianto1=PRESSA1&quantita1=40&datainizioprod1=" & Today.ToString("yyyyMMdd") & "&datafineprod1=" & Today.AddDays(1).ToString("yyyyMMdd") & "&numpersone1=1&turno1=TTST")
        ' The simulation must be generated before the monthly report reads it.
        Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, "app=GestioneOrdiniProduzione&page=8&azione=generasimulazioneprogprod&confermato=true")
        Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, "app=GestioneOrdiniProduzione&page=8&azione=reportprogrammazioneproduzione&impiantoprod=PRESSA1&anno=" & Today.Year & "&mese=" & Today.Month)
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("Impianto PRESSA1") AndAlso Testo.Contains("990088"), Testo & Log())
    End Sub

    ' January 2027 opens the planning print's grid on Monday 28 December 2026, week 53: its weekly totals follow the grid's rows.
    <Fact>
    Public Sub MonthlyPlanningReportTotalsTheWeeksInTheGridOrder()
        ' No data is prepared: only the week headings of the grid are checked, in the order they
        ' print.
        Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, "app=GestioneOrdiniProduzione&page=8&azione=reportprogrammazioneproduzione&impiantoprod=PRESSA1&anno=2027&mese=1")
        Dim Testo = TestoPdf(Inizio)
        ' Extraction runs the headings together, so week 53 must come directly before weeks 1 and
        ' 2.
        Assert.True(Testo.Contains("Settimana 53Settimana 1Settimana 2"), Testo & Log())
    End Sub

    ' Two recordings today of one order of 40 pieces (11 and 22 made): the report grouped by machine orders 40, not 40 per recording.
    <Fact>
    Public Sub GroupedRecordingsReportCountsAnOrderOnce()
        Dim O = Ordine("990089")
        For Each Q In {11, 22}
            ' Each recording lasts 2 hours with one employee, on the same order and phase. The
            ' pieces made add up to 11 + 22 = 33.
            Sql("INSERT INTO dt_ordprz_ril (CHIAVEORDINE, CHIAVEFASE, CODICEPRODOTTO, REPARTO, LINEAPRODUZIONE, CENTRODILAVORO, DATAORAINIZIO, DATAORAFINE, QUANTITA, TOTALEORE, NUMDIPENDENTI, STATO, DITTA) VALUES (?, ?, 'PRD-OP1', '', 'LTST', 'PRESSA1', NOW(), NOW(), ?, 2, 1, '', '01')", O(0), O(1), Q)
        Next
        ' The grouped report covers today only, with no department filter.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "generareportrilevazioniprodraggr&confermato=true&giornoda=" & Today.ToString("yyyyMMdd") & "&giornoa=" & Today.ToString("yyyyMMdd") & "&reparto=")
        Dim Testo = TestoPdf(Inizio)
        ' persons 1.000000, ordered 40, made 33
        Assert.True(Testo.Contains("Supporto motore1.0000004033"), Testo & Log())
    End Sub

    ' Two orders of 40 entered for delivery in week 10, one of 2024 and one of 2025: the line report totals each week of each year.
    <Fact>
    Public Sub LineReportTotalsTheSameWeekOfTwoYearsApart()
        ' The order number ends with the fourth character of the delivery date, the year's last
        ' digit, so the two orders are 990084 and 990085.
        For Each D In {"20240306", "20250305"}
            Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inserisciordine&confermato=true&numeroordine=99008" & D.Substring(3, 1) & "&dataordine=20240115&prodotto=PRD-OP1&magazzino=MAGT1&quantita=40&lineaproduzione=LTST&dataconsegnarichiesta=" & D)
        Next
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "generareportlineaprod&confermato=true&cercalineaproduzione=LTST&settimana=&anno=&cercacommessa=")
        Dim Testo = TestoPdf(Inizio)
        ' Each week's total of one 40-piece order prints as "Totale settimana 10" followed by
        ' 40.00. Two matches show that the two years' weeks were totalled apart rather than merged
        ' into 80.00.
        Assert.True(Text.RegularExpressions.Regex.Matches(Testo, "Totale settimana 1040\.00").Count = 2, Testo & Log())
    End Sub
End Class
