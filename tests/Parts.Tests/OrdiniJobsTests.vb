' 006 production-order jobs through OperazioniOrdine and the planning screens; each test removes its own orders.
Public Class OrdiniJobsTests
    Implements IDisposable
    ''' <summary>
    ''' Page 2 prefix of OperazioniOrdine; each job appends its action name and parameters.
    ''' </summary>
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&azione="
    ''' <summary>
    ''' Field initialisers run before the constructor body, so OrdiniTests' seed is in place first;
    ''' Dispose releases it after this class's cleanup.
    ''' </summary>
    Private ReadOnly Base As New OrdiniTests

    ' FSTK is the default storage phase while these tests run, the only one as the phase screen leaves it (the seed's gets it back).
    Sub New()
        ' INSERT IGNORE keeps a leftover FSTK row, whose flag then stays as that row has it.
        Sql("INSERT IGNORE INTO an_prz_fasi (CODICE, DESCRIZIONE, STOCCAGGIODEF, DITTA) VALUES ('FSTK', 'Stoccaggio prova', 1, '01')")
        ' Dispose sets the flag back to 1, so STOCCAGGIO is the default again afterwards.
        Sql("UPDATE an_prz_fasi SET STOCCAGGIODEF=0 WHERE CODICE='STOCCAGGIO'")
        Sql("INSERT IGNORE INTO an_prz_turni (CODICE, DESCRIZIONE, DITTA) VALUES ('TTST', 'Turno prova', '01')")
        ' UM and UMTECNICA are both PZ with ratio 1, so the component's quantities read the same
        ' in either unit.
        Sql("INSERT IGNORE INTO an_prod (CODICE, DESCRIZIONE, UM, UMTECNICA, RAPPORTOUM, DITTA, PWDATA) VALUES ('CMP-OJ1', 'Vite prova', 'PZ', 'PZ', 1, '01', NOW())")
        Sql("INSERT IGNORE INTO an_causalimaga (CODICE, DESCRIZIONE, SEGNO, AGGQUANTITA, AGGMOVIMENTIDISPONIBILI, DITTA) VALUES ('TSTPR', 'Prelievo prova', '-', '-', '-', '01')")
        ' These two updates change PRD-OP1 in place and are not undone by Dispose.
        Sql("UPDATE an_prod SET UMTECNICA='PZ', RAPPORTOUM=1 WHERE CODICE='PRD-OP1'")
        Sql("UPDATE an_prod_app SET CONFERMATO='true' WHERE CODICEPRODOTTO='PRD-OP1'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Every child table is cleared by the orders numbered 9900%, which covers each number
        ' typed in this class and 990041 of OrdiniCicloTests, before the orders themselves.
        For Each T In {"dt_ordprz_vers", "dt_ordprz_dif", "dt_ordprz_ril", "dt_ordprz_prog", "dt_ordprz_prog_gg", "dt_ordprz_simu_gg", "dt_ordprz_fasi", "dt_ordprz_dis", "dt_ordprz_fspv", "dt_ordprz_imb"}
            Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE NUMEROORDINE LIKE '9900%')")
        Next
        Sql("DELETE FROM dt_ordprz WHERE NUMEROORDINE LIKE '9900%'")
        ' Counter rows at or above 990000 are removed, the range of the numbers these tests type.
        Sql("DELETE FROM pw_contatori WHERE CODICE='ORDINEPRODUZIONE' AND NUMERO>=990000")
        Sql("DELETE FROM an_prz_fasi WHERE CODICE='FSTK'") : Sql("UPDATE an_prz_fasi SET STOCCAGGIODEF=1 WHERE CODICE='STOCCAGGIO'") : Sql("DELETE FROM an_prz_turni WHERE CODICE='TTST'")
        ' The component's movements, stock and picking rows go with it, including those booked by
        ' OrdiniFinestreTests through this class's seed.
        Sql("DELETE FROM an_prod WHERE CODICE='CMP-OJ1'") : Sql("DELETE FROM dt_maga_mov WHERE PRODOTTO='CMP-OJ1'") : Sql("DELETE FROM dt_maga_gia WHERE PRODOTTO='CMP-OJ1'") : Sql("DELETE FROM dt_maga_movxprel WHERE PRODOTTO='CMP-OJ1'")
        Sql("DELETE FROM an_causalimaga WHERE CODICE='TSTPR'")
        Base.Dispose()
    End Sub

    ''' <summary>
    ''' Newest key for an order number, or 0 when none exists (COALESCE over an empty MAX), so
    ''' callers check for a key above 0.
    ''' </summary>
    Private Shared Function Chiave(Numero As String) As Integer
        Return CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_ordprz WHERE NUMEROORDINE=?", Numero))
    End Function

    <Fact>
    Public Sub OrderIsCreatedFromTheScreen()
        ' Product PRD-OP1, 40 pieces into MAGT1 on line LTST, delivery requested for 20240405.
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inserisciordine&confermato=true&numeroordine=990001&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=40&lineaproduzione=LTST&dataconsegnarichiesta=20240405")
        Assert.True(Chiave("990001") > 0, Msg(Html) & Log())
    End Sub

    ''' <summary>
    ''' Same request as OrderIsCreatedFromTheScreen with a chosen number; returns 0 if the screen
    ''' refused it.
    ''' </summary>
    Private Shared Function Crea(Numero As String) As Integer
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inserisciordine&confermato=true&numeroordine=" & Numero & "&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=40&lineaproduzione=LTST&dataconsegnarichiesta=20240405")
        Return Chiave(Numero)
    End Function

    ''' <summary>
    ''' Takes 300 characters from the Message element on, or the last 300 when there is none; Mid is
    ''' 1-based, so index 0 maps to position 1.
    ''' </summary>
    Private Shared Function Msg(Html As String) As String
        Dim I = Html.IndexOf("class=""Message""")
        Return If(I < 0, Right(Html, 300), Mid(Html, I + 1, 300))
    End Function

    Private Shared Function Stato(K As Integer) As String
        Return CStr(Sql("SELECT STATOORDINE FROM dt_ordprz WHERE CHIAVE=?", K))
    End Function

    <Fact>
    Public Sub OrderIsCopied()
        Dim K = Crea("990002")
        ' The copy asks for 25 pieces where the source has 40, so the check below proves the typed
        ' quantity wins; copiafasi=true copies phases too.
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "copiaordine&confermato=true&ordineorigine=" & K & "&numeroordine=990003&dataordine=20240316&prodotto=PRD-OP1&magazzino=MAGT1&quantita=25&lineaproduzione=LTST&dataconsegnarichiesta=20240410&copiafasi=true")
        Assert.True(Chiave("990003") > 0, Msg(Html) & Log())
        Assert.Equal(25D, CDec(Sql("SELECT QUANTITA FROM dt_ordprz WHERE CHIAVE=?", Chiave("990003"))))
    End Sub

    <Fact>
    Public Sub OrderIsEdited()
        Dim K = Crea("990004")
        ' The quantity goes from 40 to 55; the other fields are sent unchanged.
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "modificaordine&confermato=true&chiaveordine=" & K & "&magazzino=MAGT1&quantita=55&lineaproduzione=LTST&dataconsegnarichiesta=20240420")
        Assert.True(CDec(Sql("SELECT QUANTITA FROM dt_ordprz WHERE CHIAVE=?", K)) = 55D, Msg(Html) & Log())
    End Sub

    <Fact>
    Public Sub OrderIsConfirmed()
        Dim K = Crea("990005")
        Dim Prima = Stato(K)
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "confermaordineproduzione&chiaveordine=" & K)
        ' Only a change of STATOORDINE is checked, not a particular value.
        Assert.True(Stato(K) <> Prima, Prima & Msg(Html) & Log())
    End Sub

    <Fact>
    Public Sub OrderIsClosedAndReopened()
        Dim K = Crea("990006")
        Dim Prima = Stato(K)
        ' Closing and reopening are each compared with the state just before them.
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "saldaordineproduzione&confermato=true&chiaveordine=" & K)
        Dim Saldato = Stato(K)
        Assert.True(Saldato <> Prima, Prima & Msg(Html) & Log())
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "riapriordineproduzione&confermato=true&chiaveordine=" & K)
        Assert.True(Stato(K) <> Saldato, Saldato & Msg(Html) & Log())
    End Sub

    <Fact>
    Public Sub OrderIsDeleted()
        Dim K = Crea("990007")
        Assert.True(K > 0)
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "eliminaordineproduzione&confermato=true&chiaveordine=" & K)
        ' Passes when no row with this key has an empty or null STATO; a row left with another
        ' STATO also passes.
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz WHERE CHIAVE=? AND (STATO IS NULL OR STATO='')", K)) = 0, Msg(Html) & Log())
    End Sub

    Private Shared Function AggiungiFase(K As Integer) As Integer
        ' Phase FTST, sequence 20, 40 pieces on PRESSA1 from 20240320 to 20240322, with recording,
        ' internal, MAGT1 both ways; returns the newest FTST key or 0.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "aggiungifaseproduzione&confermato=true&chiaveordine=" & K & "&codicefase=FTST&quantita=40&datainizio=20240320&datafine=20240322&sequenza=20&impiantoprevisto=PRESSA1&soggettarilevazione=true&operazioneesterna=false&magazzinoprelievo=MAGT1&magazzinoversamento=MAGT1")
        Return CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=? AND CODICEFASE='FTST'", K))
    End Function

    <Fact>
    Public Sub PhaseIsAddedToTheOrder()
        Dim K = Crea("990008")
        Assert.True(AggiungiFase(K) > 0, Log())
    End Sub

    Private Shared Function Rilascia(K As Integer, F As Integer, Impianto As String) As String
        ' One plant (numeroimpianti=1) with fields suffixed 1: 40 pieces from today to tomorrow as
        ' yyyyMMdd, one person, shift TTST.
        Return Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "rilasciaordine&confermato=true&chiaveordine=" & K & "&chiavefase=" & F & "&numeroimpianti=1&impianto1=" & Impianto & "&quantita1=40&datainizioprod1=" & Today.ToString("yyyyMMdd") & "&datafineprod1=" & Today.AddDays(1).ToString("yyyyMMdd") & "&numpersone1=1&turno1=TTST")
    End Function

    <Fact>
    Public Sub OrderPhaseIsReleasedOnAMachine()
        Dim K = Crea("990009")
        Dim F = AggiungiFase(K)
        Dim Html = Rilascia(K, F, "PRESSA1")
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_prog WHERE CHIAVEFASE=? AND IMPIANTO='PRESSA1'", F)) > 0, Msg(Html) & Log())
    End Sub

    ' A phase with no forecast times and nothing recorded, released on a press that works the next days: no day gets a programmed
    ' load of nothing.
    <Fact>
    Public Sub ReleaseWithoutForecastTimesWritesNoEmptyLoads()
        ' Today and the next two days become 8-hour working days (type L) on PRESSA1, tagged
        ' CARICOVUOTO so the Finally block can remove them.
        For I = 0 To 2
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, ORELAVORATIVE, TIPOGIORNO, PWPROGRAMMA, DITTA) VALUES (?, 'PRESSA1', 8, 'L', 'CARICOVUOTO', '01')", CInt(Today.AddDays(I).ToString("yyyyMMdd")))
        Next
        Try
            Dim K = Crea("990017")
            Dim F = AggiungiFase(K)
            Dim Html = Rilascia(K, F, "PRESSA1")
            ' A programme must still exist, so the next check cannot pass just because the release
            ' failed.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_prog WHERE CHIAVEFASE=?", F)) > 0, Msg(Html) & Log())
            ' No daily OP row of this phase may carry quantity 0.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_prog_gg WHERE CHIAVEFASE=? AND TIPORIGA='OP' AND QUANTITA=0", F)))
        Finally
            Sql("DELETE FROM dt_calendar_prz WHERE PWPROGRAMMA='CARICOVUOTO'")
        End Try
    End Sub

    ' Hours in the plan (USAOREPERPROGRAMMAZIONE): the phase's first programme (key 1 on a new table) is released again with a new
    ' row, entry row 1, that starts at 10:00: the existing programme keeps its start and the new one starts at 10:00.
    <Fact>
    Public Sub NewReleaseRowKeepsItsOwnHours()
        Dim K = Crea("990018"), F = AggiungiFase(K)
        ' P is reused as numeroimpianti and as the suffix of every window field below, so the
        ' first programme key has to be known.
        Sql("ALTER TABLE dt_ordprz_prog AUTO_INCREMENT = 1")
        Rilascia(K, F, "PRESSA1")
        Dim P = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_prog WHERE CHIAVEFASE=?", F))
        ' Read before the hours flag is set, to compare with the value after the new release.
        Dim Inizio = CDate(Sql("SELECT DATAINIZIO FROM dt_ordprz_prog WHERE CHIAVE=?", P))
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'USAOREPERPROGRAMMAZIONE', 'true')")
        Try
            ' Without confermato the request returns the release window instead of releasing.
            Dim Finestra = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "rilasciaordine&chiaveordine=" & K & "&chiavefase=" & F & "&numeroimpianti=" & P & "&container2=c2")
            Dim Domani = Today.AddDays(1)
            ' Each field name ends in P; the dates are split into year, month and day, start 10:00
            ' today and end 12:00 tomorrow, 10 pieces.
            Dim Valori As New Dictionary(Of String, String) From {{"RicercaImpianto" & P & "_Hidden", "PRESSA1"}, {"RicercaTurno" & P & "_Hidden", "TTST"}, {"TextQuantita" & P, "10"}, {"TextNumPersone" & P, "1"},
                {"SelDataInizioProd" & P & "_Anno", CStr(Today.Year)}, {"SelDataInizioProd" & P & "_Mese", CStr(Today.Month)}, {"SelDataInizioProd" & P & "_Giorno", CStr(Today.Day)},
                {"SelDataFineProd" & P & "_Anno", CStr(Domani.Year)}, {"SelDataFineProd" & P & "_Mese", CStr(Domani.Month)}, {"SelDataFineProd" & P & "_Giorno", CStr(Domani.Day)},
                {"TextOreInizioProd" & P, "10"}, {"TextMinutiInizioProd" & P, "00"}, {"TextOreFineProd" & P, "12"}, {"TextMinutiFineProd" & P, "00"}}
            Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Finestra, "ButtonConferma", "", Valori), Nothing, True)
            ' Exactly one programme other than P, the one made by the window.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_prog WHERE CHIAVEFASE=? AND CHIAVE<>?", F, P)) = 1, Msg(Html) & Log())
            Assert.Equal(Inizio, CDate(Sql("SELECT DATAINIZIO FROM dt_ordprz_prog WHERE CHIAVE=?", P)))
            ' Today.AddHours(10) is today at 10:00, the start typed in the window.
            Assert.Equal(Today.AddHours(10), CDate(Sql("SELECT DATAINIZIO FROM dt_ordprz_prog WHERE CHIAVEFASE=? AND CHIAVE<>?", F, P)))
        Finally
            ' The flag is removed in Finally, so a failed assert does not leave hours on for other
            ' tests.
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='USAOREPERPROGRAMMAZIONE'")
        End Try
    End Sub

    <Fact>
    Public Sub ReleasedProgramShowsInTheMachineQueue()
        ' PRESSAMES has ABILITAMES 1 and a task configuration TMES; the release below targets it
        ' instead of PRESSA1.
        Sql("INSERT IGNORE INTO an_prz_impianti (CODICE, DESCRIZIONE, ABILITAMES, DITTA) VALUES ('PRESSAMES', 'Pressa MES prova', 1, '01')")
        Sql("INSERT INTO dt_prz_imp_conf (CODICETASK, CODICEIMPIANTO, DITTA) VALUES ('TMES', 'PRESSAMES', '01')")
        Try
            Dim K = Crea("990012")
            Dim Html = Rilascia(K, AggiungiFase(K), "PRESSAMES")
            ' Queue rows are matched by plant code and order key.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_prz_imp_queue WHERE CODIMP='PRESSAMES' AND KORD=?", K)) > 0, Msg(Html) & Log())
            ' The MES page is loaded with no filter; it must show both the plant and the order
            ' number.
            Html = Schermo(New GestioneOrdiniProduzione.GestioneMES, "app=GestioneOrdiniProduzione&page=10&azione=caricatabella")
            Assert.True(Html.Contains("PRESSAMES") AndAlso Html.Contains("990012"), Right(Html, 500) & Log())
        Finally
            Sql("DELETE FROM dt_prz_imp_queue WHERE CODIMP='PRESSAMES'") : Sql("DELETE FROM an_prz_impianti WHERE CODICE='PRESSAMES'") : Sql("DELETE FROM dt_prz_imp_conf WHERE CODICEIMPIANTO='PRESSAMES'")
        End Try
    End Sub

    Private Shared Function AggiungiComponente(K As Integer) As Integer
        ' Coefficient 2 into MAGT1, no phase, recupero=false.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "aggiungicomponentedistintaordine&confermato=true&chiaveordine=" & K & "&componente=CMP-OJ1&coefficiente=2&magazzino=MAGT1&fase=&recupero=false")
        Return CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_ordprz_dis WHERE CHIAVEORDINE=? AND CODICEPRODOTTO='CMP-OJ1'", K))
    End Function

    <Fact>
    Public Sub ComponentIsAddedToTheBillOfMaterials()
        Dim K = Crea("990010")
        Assert.True(AggiungiComponente(K) > 0, Log())
        ' 40 pieces × coefficient 2 = 80 components.
        Assert.Equal(80D, CDec(Sql("SELECT QUANTITA FROM dt_ordprz_dis WHERE CHIAVEORDINE=? AND CODICEPRODOTTO='CMP-OJ1'", K)))
    End Sub

    <Fact>
    Public Sub ComponentIsPickedForProduction()
        Dim D = AggiungiComponente(Crea("990011"))
        Dim L = Login()
        ' The check below counts any CMP-OJ1 movement in TRANSITO, not only this order's; the 10
        ' pieces come from MAGT1.
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inserisciprelievocomponente&chiavecomponente=" & D & "&magazzinoorigine=MAGT1&quantita=10", L)
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_maga_mov WHERE PRODOTTO='CMP-OJ1' AND MAGAZZINO='TRANSITO'")) > 0, Msg(Html) & Log())
    End Sub

    ' A recovery component reserves no stock, neither when added nor when the order's quantity changes.
    <Fact>
    Public Sub RecoveryComponentReservesNothingWhenTheOrderChanges()
        Dim K = Crea("990017")
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "aggiungicomponentedistintaordine&confermato=true&chiaveordine=" & K & "&componente=CMP-OJ1&coefficiente=2&magazzino=MAGT1&fase=&recupero=true")
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "modificaordine&confermato=true&chiaveordine=" & K & "&magazzino=MAGT1&quantita=55&lineaproduzione=LTST&dataconsegnarichiesta=20240420")
        ' After the edit the line follows the order: 55 × 2 = 110.
        Assert.True(CDec(Sql("SELECT QUANTITA FROM dt_ordprz_dis WHERE CHIAVEORDINE=? AND CODICEPRODOTTO='CMP-OJ1'", K)) = 110D, Msg(Html) & Log())
        ' All of CMP-OJ1's stock rows together must hold no reservation.
        Assert.Equal(0D, CDec(Sql("SELECT COALESCE(SUM(QUANTITAIMPEGNATAPERPRODUZIONE), 0) FROM dt_maga_gia WHERE PRODOTTO='CMP-OJ1'")))
    End Sub

    <Fact>
    Public Sub PlanningSimulationCopiesTheDailyLoads()
        Dim K = Crea("990013")
        Rilascia(K, AggiungiFase(K), "PRESSA1")
        ' Exactly one simulation row is expected afterwards, so the table must start empty; it is
        ' emptied again after the checks.
        Dim Html = Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, "app=GestioneOrdiniProduzione&page=8&azione=generasimulazioneprogprod&confermato=true")
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_simu")) = 1, Msg(Html) & Log())
        ' The simulation holds as many daily rows for this order as the programme.
        Assert.Equal(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_prog_gg WHERE CHIAVEORDINE=?", K)), CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_simu_gg WHERE CHIAVEORDINE=?", K)))
        Sql("DELETE FROM dt_ordprz_simu")
    End Sub

    <Fact>
    Public Sub HoursAreListedPerJobOrder()
        Sql("INSERT IGNORE INTO an_prz_reparti (CODICE, DESCRIZIONE, TIPO, DITTA) VALUES ('RTST', 'Reparto prova', 2, '01')")
        ' 08:00 to 12:30 is 4.5 hours; the department has type 2, matching the page filter
        ' tipireparto=2.
        Sql("INSERT INTO dt_ordprz_ril (CODICECOMMESSA, CODICEDIPENDENTE, REPARTO, CENTRODILAVORO, DATAORAINIZIO, DATAORAFINE, TOTALEORE, STATO, DITTA) VALUES ('CTST-1', 'D1', 'RTST', '', '2024-03-20 08:00:00', '2024-03-20 12:30:00', 4.5, '', '01')")
        Try
            ' Date range and job code both narrow to that single record.
            Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneOreCommesse, "app=GestioneOrdiniProduzione&page=12&azione=caricatabella&tipireparto=2&cercadatada=20240320&cercadataa=20240320&cercacodicecommessa=CTST-1")
            Assert.True(Html.Contains("CTST-1"), Right(Html, 600) & Log())
        Finally
            Sql("DELETE FROM dt_ordprz_ril WHERE CODICECOMMESSA='CTST-1'") : Sql("DELETE FROM an_prz_reparti WHERE CODICE='RTST'")
        End Try
    End Sub

    ' A phantom under a phantom is expanded with both coefficients: the screw comes into the order's bill 2 x 3 x 4 = 24 times a piece.
    <Fact>
    Public Sub PhantomUnderPhantomTakesBothCoefficients()
        ' FIT-OJ1 and FIT-OJ2 are created with LIVELLOPROD 0, while CMP-OJ1 is set to 3.
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, UMTECNICA, RAPPORTOUM, LIVELLOPROD, DITTA, PWDATA) VALUES ('FIT-OJ1', 'Gruppo fittizio', 'PZ', 'PZ', 1, 0, '01', NOW()), ('FIT-OJ2', 'Sottogruppo fittizio', 'PZ', 'PZ', 1, 0, '01', NOW())")
        Sql("UPDATE an_prod SET LIVELLOPROD=3 WHERE CODICE='CMP-OJ1'") : Sql("INSERT IGNORE INTO an_unitmisura (CODICE, DESCRIZIONE, DITTA) VALUES ('PZ', 'Pezzi', '01')")
        ' Chain PRD-OP1 → FIT-OJ1 (2) → FIT-OJ2 (3) → CMP-OJ1 (4), each valid from 20000101 to
        ' 99991231.
        Sql("INSERT INTO dt_distin (PADRE, CODICE, SEQUENZA, COEFFICIENTE, DATAINIZIO, DATAFINE, DITTA) VALUES ('PRD-OP1', 'FIT-OJ1', 10, 2, 20000101, 99991231, '01'), ('FIT-OJ1', 'FIT-OJ2', 10, 3, 20000101, 99991231, '01'), ('FIT-OJ2', 'CMP-OJ1', 10, 4, 20000101, 99991231, '01')")
        Dim K = Crea("990014")
        Assert.True(K > 0, Log())
        ' The coefficient per piece is checked, not the quantity the order's 40 pieces need.
        Assert.Equal(24D, CDec(Sql("SELECT COEFFICIENTE FROM dt_ordprz_dis WHERE CHIAVEORDINE=? AND CODICEPRODOTTO='CMP-OJ1'", K)))
    End Sub
End Class
