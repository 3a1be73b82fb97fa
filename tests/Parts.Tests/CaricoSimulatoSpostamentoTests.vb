' Page 8's load window on a simulated load that a phase not yet released forecasts over the plant's working days: the move
' panel's Conferma moves the phase to the day chosen there.
Public Class CaricoSimulatoSpostamentoTests

    ''' <summary>
    ''' The phase is forecast over seven eight-hour working days of PRESSA1 starting today; the
    ''' chosen day, three days ahead, lies inside them and past the phase's original end (today plus
    ''' two).
    ''' </summary>
    <Fact>
    Public Sub SimulatedLoadIsMovedToTheChosenDay()
        ' Only its Dispose is used, in the Finally block, after this test's own rows are deleted.
        Dim Base As New OrdiniJobsTests
        For I = 0 To 6
            ' DATA takes each day as the integer of its yyyyMMdd form; the CARICOSIM tag lets the
            ' Finally block delete exactly these rows.
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, ORELAVORATIVE, TIPOGIORNO, ORAINIZIO, PWPROGRAMMA, DITTA) VALUES (?, 'PRESSA1', 8, 'L', '06:00:00', 'CARICOSIM', '01')", CInt(Today.AddDays(I).ToString("yyyyMMdd")))
        Next
        Try
            Dim K = CInt(GetType(OrdiniJobsTests).GetMethod("Crea", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {"990056"}))
            Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=aggiungifaseproduzione&confermato=true&chiaveordine=" & K & "&codicefase=FTST&quantita=40&datainizio=" & Today.ToString("yyyyMMdd") & "&datafine=" & Today.AddDays(2).ToString("yyyyMMdd") & "&sequenza=20&impiantoprevisto=PRESSA1&soggettarilevazione=true&operazioneesterna=false&magazzinoprelievo=MAGT1&magazzinoversamento=MAGT1")
            ' MAX(CHIAVE) picks the phase just added, the order's newest.
            Dim F = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K))
            Dim Pagina = Function(Query As String) Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, Query)
            Pagina("app=GestioneOrdiniProduzione&page=8&azione=generasimulazioneprogprod&confermato=true")
            ' The simulation writes load rows per phase; MIN(CHIAVE) takes the phase's first one,
            ' whose key selects the calendar's move link below.
            Dim Carico = CInt(Sql("SELECT MIN(CHIAVE) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=?", F))
            Dim Calendario = Pagina("app=GestioneOrdiniProduzione&page=8&azione=caricatabella&impiantoprod=PRESSA1&anno=" & Today.Year & "&mese=" & Today.Month & "&container1=C1&container2=C2&container3=C3")
            ' The window is appended to the calendar so the later Clic searches both pages
            ' together.
            Dim Finestra = Calendario & Pagina(Clic(Calendario, {"azione=modifcacaricoprodsim&", "chiavecarico=" & Carico & "&"}))
            Dim D = Today.AddDays(3)
            Dim Valori As New Dictionary(Of String, String)
            For Each S In {"SelDataInizio", "SelDataFine"}
                ' Each date picker is read as three fields (_Giorno, _Mese, _Anno), so both
                ' pickers get the day split into them.
                Valori(S & "_Giorno") = D.Day.ToString : Valori(S & "_Mese") = D.Month.ToString : Valori(S & "_Anno") = D.Year.ToString
            Next
            Dim Sposta = Clic(Finestra, "ButtonConferma", "chiavefase=", Valori)
            Dim Html = Pagina(Sposta)
            ' DATAINIZIOPROGR holds the yyyyMMdd integer, so it is compared with D in the same
            ' form.
            Assert.True(CInt(Sql("SELECT DATAINIZIOPROGR FROM dt_ordprz_fasi WHERE CHIAVE=?", F)) = CInt(D.ToString("yyyyMMdd")), Sposta & Html & Log())
        Finally
            Sql("DELETE FROM dt_calendar_prz WHERE PWPROGRAMMA='CARICOSIM'") : Sql("DELETE FROM dt_ordprz_simu")
            Base.Dispose()
        End Try
    End Sub
End Class
