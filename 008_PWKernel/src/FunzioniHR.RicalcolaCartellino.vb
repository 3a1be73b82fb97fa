' Recalculates one month of employee time cards before they are adjusted. It picks the employees
' to handle, checks each one's HR and access-control data, and copies every day's punches and
' justifications to history. It then cuts overtime justifications and moves or deletes the
' matching punches, using either the yearly cap (whole month) or the weekly cap (per week), builds
' a text log per day or week and passes it to CalcolaRecap. Lookups mostly use DBDataRead, while
' punches and justifications are changed and read back through DBData with DBDataTran. Any
' exception is logged and yields False, and DBDataTran is neither committed nor rolled back here.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

#Region "Funzioni Modulo HR"

#Region "Ricalcolo Sistemazione Cartellino"
    'ricalcolo del cartellino preparatorio alla sistemazione
    Public Function RicalcolaCartellino(ByRef DBData As Odbc.OdbcConnection, _
                                        ByRef DBDataTran As Odbc.OdbcTransaction, _
                                        ByRef DBDataRead As Odbc.OdbcConnection, _
                                        ByVal ListaParametri As Generic.Dictionary(Of String, String), _
                                        ByVal ListaFunzioni As Generic.Dictionary(Of String, String), _
                                        ByVal Anno As Integer, _
                                        ByVal Mese As Integer, _
                                        ByVal ListaDipendenti As String, _
                                        ByVal DipendentiEsclusi As String, _
                                        ByVal Squadra As String, _
                                        ByVal PARAMETRO_MIN As Integer, _
                                        ByRef DBTableRegArr As DataTable, _
                                        ByVal AlberoCompletoSottoposti As ArrayList) As Boolean
        'dichiarazione variabili
        Dim listDip As New ArrayList
        ' Weekly overtime cap in hours: 48 unless ListaParametri holds a parseable
        ' MAXORESTRAORDSETT. It is handed to CalcolaOreResidueSett and is also used to turn each
        ' week's residual value back into total minutes for the log.
        Dim MAXORESTRAORDSETT As Decimal
        ' Yearly overtime cap in hours: 250 unless overridden. A negative value skips all hour
        ' removal, although the history copy and the recap still run.
        Dim MAXORESTRAORDANNO As Decimal
        ' When True, no punch or justification is changed by either branch, but the weekly totals
        ' and logs are still written.
        Dim DisabilitaRimozioneOre As Boolean
        ' When False, only employees found in AlberoCompletoSottoposti are recalculated; the
        ' others are skipped before any write.
        Dim gestisciTuttiDip As Boolean
        Dim primoGiornoMese As Date
        Dim ultimoGiornoMese As Date
        ' Reused for two jobs: the day cursor of the history copy, and then the new time written
        ' onto a moved punch.
        Dim stepSistemazione As Date
        Dim resultCheck As stResult
        Dim weekIniz As Integer
        Dim weekfine As Integer
        Dim firstDayofWeek As Date
        Dim lastDayofWeek As Date
        Dim dataCorrente As Date
        ' Overtime minutes still to remove in the current week; it counts down by diffT until it
        ' reaches zero or below.
        Dim totOreSettCorr As Decimal
        Dim totOreStraordAnnoDip As Decimal
        ' Has two jobs. In the yearly branch it sums the minutes removed on a day. In the weekly
        ' branch it is the lower bound of the order-index passes after
        ' RecuperaOrdiniGiustificativiGiorni.
        Dim totGiornoFatto As Integer
        ' Has two jobs. In the yearly branch it sums the minutes of the day's justifications left
        ' untouched. In the weekly branch it is the upper bound of the order-index passes.
        Dim totGiornoCorr As Integer
        ' The current day as an eight-digit yyyyMMdd integer, used as the key into the punch cache
        ' and the weekly order table.
        Dim totOrdGiornoCorr As Integer
        Dim fweekCorr As Integer
        ' The last day of the current week as a yyyyMMdd integer, the upper bound passed to
        ' RecuperaOrdiniGiustificativiGiorni.
        Dim fweekFattaCorr As Integer
        ' The first day of the current week as a yyyyMMdd integer, the lower bound passed to
        ' RecuperaOrdiniGiustificativiGiorni.
        Dim listOrd As Integer
        Dim ts As TimeSpan
        Dim datiGiustificativo As Giustificativo
        Dim anagGiustif As AnagraficaGiustif
        Dim firstTimbr As Timbratura
        Dim lastTimbr As Timbratura
        Dim CalTurno As CalendarioTurni
        Dim AnagraficaSaved As DatiHrDipendente
        Dim ControlloAccessi As DatiControlloAccessi
        Dim turnoData As Turno
        Dim CalTurni As Hashtable
        ' Week number to residual overtime hours, as returned by CalcolaOreResidueSett. A negative
        ' value is the excess that must be removed.
        Dim ListaOreResidueSett As Hashtable
        ' Day integer to a SortedList. That list maps an order index to a comma-separated string
        ' of justification keys for that day.
        Dim ListaOrdiniDatiGiust As Hashtable
        ' Shift-code to Turno cache. It is never cleared, so a shift read for one employee is
        ' reused for later employees in the same call.
        Dim ListaTurno As Hashtable
        ' Per-employee cache of a day's punches, keyed by the day integer. An entry is dropped
        ' after every change, so the next read sees the updated rows through the transaction.
        Dim listaTmbDatiGiorn As Hashtable
        ' Day integer to log text, handed to CalcolaRecap; it is cleared at the start of each
        ' employee.
        Dim listinfo As Hashtable
        ' Per day or week: minutes still left after removal. Keyed by the yyyyMMdd string, like
        ' the two tables below.
        Dim listaRegolfStraordSett As Hashtable
        ' Per day or week: minutes actually removed.
        Dim listaRegolfTotStraord As Hashtable
        ' Per day or week: the total overtime minutes considered. This table drives which log
        ' entries are written.
        Dim listaRegolfGiornErrato As Hashtable
        Dim listaTimbr As SortedList
        Dim listaGiustDIPGiorn As List(Of Timbratura)
        Dim listaGiust As ArrayList
        ' Comma-terminated list of justification keys already judged not to match a punch
        ' boundary. It is never reset inside the call, so a key listed once is skipped for every
        ' later day and pass.
        Dim listaGiustFatti As String
        Dim listaRegolfGiornErratoFatti As String
        ' Despite the names, fineTurno ends up holding the shift start on the given day.
        ' inzioTurno is only a helper for the date of the shift end, and fineTurnoConGg holds the
        ' shift end with its real date.
        Dim inzioTurno As Date
        Dim fineTurno As Date
        Dim fineTurnoConGg As Date

        ' Every failure below is raised as an exception whose message joins "er_", the failing
        ' method's name and the keys involved, so the catch block can log where it stopped.
        Try
            'se la lista dipendenti e la squadra non sono valorizzate allora ricalcolo il mese completo
            If (ListaDipendenti & "").Trim = "" AndAlso (Squadra & "").Trim = "" Then
                ' With neither a code list nor a squad given, the employee list comes from
                ' RecuperaListaDipendentiAnnoMese for the month.
                listDip = RecuperaListaDipendentiAnnoMese(DBDataRead, Anno, Mese, True, 0, 0)
            Else

                'carico la lista senza dip sottoposti allo scadere dell'ultimo step
                If (Squadra & "").Trim <> "" Then
                    ' A squad narrows the list to its members; ListaDipendenti, if also given,
                    ' then works as a filter on that squad.
                    listDip = RecuperaListaCodDipendentiDaSquadra(DBDataRead, Squadra)
                    If (ListaDipendenti & "").Trim <> "" Then
                        If listDip.Count > 0 Then
                            ' The loop walks a clone because removing items from an ArrayList
                            ' while enumerating that same list would throw.
                            For Each cd As String In CType(listDip.Clone, ArrayList)
                                ' A squad member is kept only when its trimmed code is one of the
                                ' comma-separated ListaDipendenti codes.
                                If Not Array.Exists(ListaDipendenti.Split(","c), Function(s) (s & "").Trim = (cd & "").Trim) Then
                                    ' Removes the first list element equal to the trimmed code.
                                    ' For example, squad A, B, C with ListaDipendenti "A, C"
                                    ' leaves A and C.
                                    listDip.Remove((cd & "").Trim)
                                End If
                            Next
                        End If
                    End If

                Else
                    'carico la lista senza dip sottoposti allo scadere dell'ultimo step
                    For Each cd As String In (ListaDipendenti & "").Trim.Split(",")
                        ' Blank items from doubled or trailing commas are skipped, so "A, B,,"
                        ' yields only A and B.
                        If (cd & "").Trim <> "" Then
                            listDip.Add((cd & "").Trim)
                        End If
                    Next

                End If

            End If

            ' A Nothing list from the lookup aborts the whole run rather than treating it as an
            ' empty month.
            If listDip Is Nothing Then Throw New Exception("er_listadip_" & Anno & "_" & Mese & "_" & Squadra & "_" & ListaDipendenti)

            'controllo max ore straord sett.
            MAXORESTRAORDSETT = 48
            ' Decimal.TryParse and Decimal.Parse both use the current culture, so the decimal
            ' separator in these parameters must match it; an unparsable value silently keeps the
            ' default.
            MAXORESTRAORDANNO = 250

            If ListaParametri.ContainsKey("MAXORESTRAORDSETT") AndAlso Decimal.TryParse((ListaParametri("MAXORESTRAORDSETT") & "").Trim, Nothing) Then
                MAXORESTRAORDSETT = Decimal.Parse((ListaParametri("MAXORESTRAORDSETT") & "").Trim)
            End If

            If ListaParametri.ContainsKey("MAXORESTRAORDANNO") AndAlso Decimal.TryParse((ListaParametri("MAXORESTRAORDANNO") & "").Trim, Nothing) Then
                MAXORESTRAORDANNO = Decimal.Parse((ListaParametri("MAXORESTRAORDANNO") & "").Trim)
            End If

            DisabilitaRimozioneOre = False

            ' Boolean.Parse accepts only "True" or "False" in any case. Any other non-blank value
            ' throws, which makes the whole method return False.
            If ListaParametri.ContainsKey("DISABILITARIMOZIONEORE") AndAlso (ListaParametri("DISABILITARIMOZIONEORE") & "").Trim <> "" Then
                DisabilitaRimozioneOre = Boolean.Parse((ListaParametri("DISABILITARIMOZIONEORE") & "").Trim)
            End If

            gestisciTuttiDip = True

            ' As with DISABILITARIMOZIONEORE, a non-blank value other than True or False throws
            ' here.
            If ListaFunzioni.ContainsKey("GESTISCITUTTIDIP") AndAlso (ListaFunzioni("GESTISCITUTTIDIP") & "").Trim <> "" Then
                gestisciTuttiDip = Boolean.Parse((ListaFunzioni("GESTISCITUTTIDIP") & "").Trim)
            Else
                ' The True set above never survives: a missing or blank GESTISCITUTTIDIP always
                ' ends as False.
                gestisciTuttiDip = False
            End If

            ' New Date throws for Mese outside 1 to 12, so a bad month fails the call before any
            ' employee is touched.
            primoGiornoMese = New Date(Anno, Mese, 1)

            'recupero l'ultimo giorno del mese corrente
            ultimoGiornoMese = primoGiornoMese.AddMonths(1).AddDays(-1)

            stepSistemazione = Nothing

            resultCheck = Nothing

            ' Week numbers of the first and last day of the month from Utility.WeekOfYear. The
            ' weekly branch uses them to spot the two weeks that straddle the month edges.
            weekIniz = Utility.WeekOfYear(primoGiornoMese)

            weekfine = Utility.WeekOfYear(ultimoGiornoMese)

            firstDayofWeek = Nothing

            lastDayofWeek = Nothing

            dataCorrente = Nothing

            totOreSettCorr = Nothing

            totOreStraordAnnoDip = Nothing

            totGiornoFatto = 0

            totGiornoCorr = 0

            totOrdGiornoCorr = 0

            fweekCorr = 0

            fweekFattaCorr = 0

            listOrd = 0

            ts = New TimeSpan

            datiGiustificativo = Nothing

            anagGiustif = Nothing

            firstTimbr = Nothing

            lastTimbr = Nothing

            CalTurno = Nothing

            AnagraficaSaved = Nothing

            ControlloAccessi = Nothing

            turnoData = Nothing

            CalTurni = New Hashtable

            ListaOreResidueSett = Nothing

            ListaOrdiniDatiGiust = Nothing

            listaTmbDatiGiorn = New Hashtable

            ListaTurno = New Hashtable

            listinfo = New Hashtable

            listaRegolfTotStraord = New Hashtable

            listaRegolfStraordSett = New Hashtable

            listaRegolfGiornErrato = New Hashtable

            listaTimbr = Nothing

            listaGiustDIPGiorn = Nothing

            listaGiust = Nothing

            listaGiustFatti = ""

            listaRegolfGiornErratoFatti = ""

            inzioTurno = Nothing

            fineTurno = Nothing

            fineTurnoConGg = Nothing

            'scorro la lista dei dipendenti
            For Each cdDip As String In listDip

                ' A blank code is skipped entirely: no HR lookup, no history copy and no recap.
                If (cdDip & "").Trim <> "" Then

                    'pulisco la lista che andrà nella tabella di riepilogo cartellino recap e le liste dei totali
                    listinfo.Clear()
                    ' Only these per-employee tables are reset; ListaTurno and listaGiustFatti
                    ' carry over to the next employee.
                    listaRegolfTotStraord.Clear()
                    listaRegolfStraordSett.Clear()
                    listaRegolfGiornErrato.Clear()
                    listaTmbDatiGiorn.Clear()

                    'recupero i datihr del dipendente
                    AnagraficaSaved = PrelevaAnagraficaDatiHR(DBDataRead, (cdDip & "").Trim)

                    ' This check runs before the exclusion list, so an excluded code with no HR
                    ' data still aborts the whole run.
                    If (AnagraficaSaved.Codice & "").Trim = "" Then Throw New Exception("er_" & NameOf(PrelevaAnagraficaDatiHR) & "_" & (cdDip & "").Trim)

                    'se sono nella lista dei dipendenti esclusi allora non ricalcolo
                    If (DipendentiEsclusi & "").Trim <> "" AndAlso ("," & (DipendentiEsclusi & "").Trim & ",").IndexOf("," & (AnagraficaSaved.Codice & "").Trim & ",") <> -1 Then Continue For

                    'se il codice dipendente di pwonline e la matricola sono lo stesso allora non posso calcolare non trovando la matricola nei dati del dipendente
                    If (AnagraficaSaved.Matricola & "").Trim = "" Then Continue For

                    'recupero i dati del controllo accessi
                    ControlloAccessi = RecuperaDatiControlloAccesso(DBDataRead, (cdDip & "").Trim)

                    ' Access-control data is fetched before the permission check, so a code
                    ' outside AlberoCompletoSottoposti with no access data still aborts the run.
                    If (ControlloAccessi.CodDipendente & "").Trim = "" Then Throw New Exception("er_" & NameOf(RecuperaDatiControlloAccesso) & "_" & (cdDip & "").Trim)

                    'controllo se può gestire il dipendente
                    If gestisciTuttiDip = False AndAlso AlberoCompletoSottoposti.Contains((cdDip & "").Trim) = False Then Continue For

                    'controllo se esiste già un cartellino ricalcolato
                    resultCheck = ControllaPresenzaCartellinoRicalcolato(DBDataRead, cdDip, Anno, Mese)

                    ' Only stResult.noErr leads to the history copy and hour removal. Any other
                    ' non-error result skips straight to CalcolaRecap with an empty listinfo.
                    If resultCheck = stResult.err Then Throw New Exception("er_" & NameOf(ControllaPresenzaCartellinoRicalcolato) & "_" & cdDip & "_" & Anno & "_" & Mese)

                    ' Every employee that passes the filters above reaches CalcolaRecap after this
                    ' block, whether or not hours were recalculated.
                    If resultCheck = stResult.noErr Then

                        'copio le timbrature nel log storico x il registro
                        stepSistemazione = primoGiornoMese
                        ' Each day of the month is copied to history before any punch is moved or
                        ' deleted, so history keeps the state from before this recalculation.
                        While stepSistemazione <= ultimoGiornoMese

                            'copio le timbrature
                            If Not CopiaTimbratureGiustificativiInStorico(DBData, DBDataTran, (cdDip & "").Trim, stepSistemazione) Then Throw New Exception("er_" & NameOf(CopiaTimbratureGiustificativiInStorico) & "_" & cdDip & "_" & stepSistemazione)

                            ' Inclusive day loop: April runs 30 times, and February runs 28 or 29
                            ' times.
                            stepSistemazione = stepSistemazione.AddDays(1)

                        End While

                        'Recupero straordinari totali effettuati
                        totOreStraordAnnoDip = CalcolaStraordinariEffettuati(DBDataRead, (cdDip & "").Trim, Anno, 0, Mese - 1, 0, 0)

                        ' The total covers months up to Mese - 1 of Anno, so for January the upper
                        ' month passed is 0. A value of -1 or below is treated as the function's
                        ' error signal.
                        If totOreStraordAnnoDip <= -1 Then Throw New Exception("er_" & NameOf(CalcolaStraordinariEffettuati) & "_ANNO_" & (cdDip & "").Trim & "_" & Anno & "_" & (Mese - 1))

                        'rimozione ore in eccesso
                        If MAXORESTRAORDANNO >= 0 Then

                            'rimuovo gli straordinari in esubero giornaliero (min. xeccesso segnalare)
                            If totOreStraordAnnoDip >= MAXORESTRAORDANNO Then

                                'scorro tutti i giorni del mese
                                dataCorrente = primoGiornoMese

                                ' Yearly cap reached or passed: every day of the month is visited,
                                ' and each matching overtime justification loses its whole
                                ' validity.
                                While dataCorrente <= ultimoGiornoMese

                                    ' The yyyyMMdd string is converted implicitly to Integer,
                                    ' giving the day key shared by the calendar lookups and the
                                    ' punch cache.
                                    totOrdGiornoCorr = dataCorrente.ToString("yyyyMMdd")
                                    'reset del calendario turno
                                    turnoData = Nothing

                                    'recupera turno del dipendente conninvio
                                    CalTurno = RecuperaCalendarioTurno(DBDataRead, dataCorrente.Year, totOrdGiornoCorr, ControlloAccessi.Squadra, ControlloAccessi.CodDipendente)

                                    'se trovo un turno allora recupero i suoi estremi
                                    If (CalTurno.CodiceTurno & "").Trim <> "" Then

                                        ' The cache avoids a RecuperaTurno query for every day
                                        ' that uses the same shift code.
                                        If ListaTurno.ContainsKey((CalTurno.CodiceTurno & "").Trim) Then
                                            turnoData = ListaTurno((CalTurno.CodiceTurno & "").Trim)

                                        Else

                                            ' An unknown shift code in the calendar aborts the run
                                            ' instead of treating the day as shift-less.
                                            turnoData = RecuperaTurno(DBDataRead, (CalTurno.CodiceTurno & "").Trim, True)

                                            If (turnoData.Codice & "").Trim = "" Then Throw New Exception("er_" & NameOf(RecuperaTurno) & "_" & (CalTurno.CodiceTurno & "").Trim)

                                            ListaTurno.Add((CalTurno.CodiceTurno & "").Trim, turnoData)

                                        End If

                                    End If

                                    ' turnoData was reset for this day, so a day with no calendar
                                    ' shift takes the shift-less path. The shift bounds then keep
                                    ' the last computed values but are never read on that path.
                                    If (turnoData.Codice & "").Trim <> "" Then

                                        inzioTurno = dataCorrente
                                        ' For a 08:00 to 17:00 shift, fineTurno is this day at
                                        ' 08:00 and fineTurnoConGg is this day at 17:00. Seconds
                                        ' are always zero.
                                        fineTurno = New Date(inzioTurno.Year, inzioTurno.Month, inzioTurno.Day, turnoData.OraInizioTurno.Hours, turnoData.OraInizioTurno.Minutes, 0)

                                        ' An end earlier than the start marks an overnight shift.
                                        ' For 22:00 to 06:00, fineTurno is this day at 22:00 and
                                        ' fineTurnoConGg is the next day at 06:00.
                                        If turnoData.OraFineTurno < turnoData.OraInizioTurno Then inzioTurno = inzioTurno.AddDays(1)
                                        fineTurnoConGg = New Date(inzioTurno.Year, inzioTurno.Month, inzioTurno.Day, turnoData.OraFineTurno.Hours, turnoData.OraFineTurno.Minutes, 0)

                                    End If

                                    'recupero i giustificativi
                                    listaGiust = RecuperaListaGiustificativiGiorno(DBDataRead, cdDip, totOrdGiornoCorr, False, False, OrigineGiustif.Nessuno, True, 1, True, False, "DATAFINE DESC")

                                    ' Justifications are requested ordered by "DATAFINE DESC"; a
                                    ' Nothing result aborts the run.
                                    If listaGiust Is Nothing Then Throw New Exception("er_" & NameOf(RecuperaListaGiustificativiGiorno) & "_" & cdDip & "_" & totOrdGiornoCorr)

                                    ' Both day totals restart at zero; they feed the three per-day
                                    ' tables written after the loop.
                                    totGiornoFatto = 0

                                    totGiornoCorr = 0

                                    ' Each justification is compared against the current first and
                                    ' last punch of the day, which may already have been moved by
                                    ' an earlier justification.
                                    For Each giust In listaGiust

                                        'inizializzo i dati del giustificativo
                                        datiGiustificativo = DirectCast(giust, Giustificativo)

                                        'se la lista delle timbrature non è valorizzate allora recupero le timbrature
                                        If Not listaTmbDatiGiorn.ContainsKey(totOrdGiornoCorr) Then
                                            ' Punches are read through DBData and DBDataTran, so
                                            ' changes made earlier in this same transaction are
                                            ' visible.
                                            listaGiustDIPGiorn = RecuperaListaTimbrature(DBData, DBDataTran, cdDip, totOrdGiornoCorr, False)
                                            If listaGiustDIPGiorn Is Nothing Then Throw New Exception("er_" & NameOf(RecuperaListaTimbrature) & "_" & cdDip & "_" & dataCorrente)
                                            listaTmbDatiGiorn.Add(totOrdGiornoCorr, listaGiustDIPGiorn)
                                        Else
                                            ' Cache hit: no change has been made on this day since
                                            ' the last read.
                                            listaGiustDIPGiorn = DirectCast(listaTmbDatiGiorn(totOrdGiornoCorr), List(Of Timbratura))
                                        End If

                                        'controllo se ha timbrature e giustificativi
                                        If listaGiustDIPGiorn.Count > 0 Then

                                            ' The first and last items are taken as the day's
                                            ' earliest and latest punches, in the order
                                            ' RecuperaListaTimbrature returns them.
                                            firstTimbr = listaGiustDIPGiorn.Item(0)
                                            lastTimbr = listaGiustDIPGiorn.Item(listaGiustDIPGiorn.Count - 1)

                                            ' Wrapping in commas makes the match whole-key: with
                                            ' listaGiustFatti "12,45," the search text is
                                            ' ",12,45," and key 45 matches, but 4 does not.
                                            If Not ("," & listaGiustFatti).Contains("," & datiGiustificativo.Chiave & ",") Then

                                                'controllo estremi e validità
                                                'elimino le ss x fine turno solo se si verificano le seguenti condizioni:
                                                'X non gestione orario (DisabilitaRimozioneOre = False + Orario.Codice = "") timbratura di uscita effettuata esattamente x l'ultimodel giustificativo
                                                'oppure 
                                                'X gestione orario (altrimenti se Orario.Codice <> "" timbratura di uscita compresa nella tolleranaz
                                                If Not DisabilitaRimozioneOre AndAlso (((turnoData.Codice & "").Trim = "" AndAlso datiGiustificativo.DataFine = lastTimbr.DataOra) OrElse ((turnoData.Codice & "").Trim <> "" AndAlso Math.Abs(datiGiustificativo.DataFine.Subtract(lastTimbr.DataOra).TotalMinutes) <= turnoData.TolleranzaOutAft)) Then

                                                    ' End-side cut: the exit punch moves back by the
                                                    ' full validity. A last punch at 19:30 with
                                                    ' ValiditaMM 90 goes to 18:00; with a shift ending
                                                    ' at 18:30, the clamp below keeps it at 18:30.
                                                    stepSistemazione = lastTimbr.DataOra.AddMinutes(datiGiustificativo.ValiditaMM * -1)

                                                    ' With a shift, the exit punch is never moved
                                                    ' earlier than the shift end, so removal can never
                                                    ' eat into scheduled hours.
                                                    If (turnoData.Codice & "").Trim <> "" AndAlso stepSistemazione < fineTurnoConGg Then stepSistemazione = fineTurnoConGg

                                                    'modifico la timbratura
                                                    If Not ModificaTimbratura(DBData, DBDataTran, lastTimbr.Chiave, lastTimbr.Dipendente, stepSistemazione, lastTimbr.TipoTimbr, lastTimbr.Manuale, lastTimbr.Osservazioni) Then Throw New Exception("er_" & NameOf(ModificaTimbratura) & "_" & lastTimbr.Chiave)

                                                    'modifico l'ora del giustificativo con il totale dell'ora della timbratura del giustificativo
                                                    'totalizando le ore assegnate al giustificativo se la timbratura viene posticipata come da nuovo inizio

                                                    'modifico ora timbratura del giustificativo
                                                    If Not ModificaGiustificativo(DBData, DBDataTran, datiGiustificativo.Chiave, datiGiustificativo.fi, datiGiustificativo.Note, 0, datiGiustificativo.Abbuono) Then Throw New Exception("er_" & NameOf(ModificaGiustificativo) & "_" & datiGiustificativo.Chiave)

                                                    ' The justification is updated with 0 in the slot
                                                    ' where the weekly branch passes the minutes left
                                                    ' after the cut, and the full ValiditaMM is passed
                                                    ' to InserisciGiustifEccedenza. The day's punch
                                                    ' cache is dropped afterwards so the next
                                                    ' justification reads the moved punch.
                                                    If Not InserisciGiustifEccedenza(DBData, DBDataTran, datiGiustificativo.Chiave, datiGiustificativo.Dipendente, datiGiustificativo.GiornoLav, datiGiustificativo.fi, datiGiustificativo.ValiditaMM) Then Throw New Exception("er_" & NameOf(InserisciGiustifEccedenza) & "_" & datiGiustificativo.Chiave)

                                                    'elimino il giustificativo dalla collection dei giust dipendente x giorno per evitare che lo usi nuovamente per il giorno corrente
                                                    listaTmbDatiGiorn.Remove(totOrdGiornoCorr)

                                                    'totalizzo le ore rimosse
                                                    totGiornoFatto = totGiornoFatto + datiGiustificativo.ValiditaMM

                                                    'se la timbratura viene effettuata esattamente x l'ultimodel giustificativo allora cancello quest'ultima insieme alle timbrature
                                                    If (turnoData.Codice & "").Trim = "" AndAlso datiGiustificativo.DataInizio = firstTimbr.DataOra Then

                                                        'cancello la timbratura associata al giustificativo
                                                        If Not EliminaRegistrazione(DBData, DBDataTran, firstTimbr.Chiave) Then Throw New Exception("er_" & NameOf(EliminaRegistrazione) & "_" & firstTimbr.Chiave)
                                                        ' Without a shift, when the justification also
                                                        ' starts exactly at the first punch, both the first
                                                        ' and last punch are deleted.
                                                        If Not EliminaRegistrazione(DBData, DBDataTran, lastTimbr.Chiave) Then Throw New Exception("er_" & NameOf(EliminaRegistrazione) & "_" & lastTimbr.Chiave)

                                                    End If

                                                ElseIf Not DisabilitaRimozioneOre AndAlso (((turnoData.Codice & "").Trim = "" AndAlso datiGiustificativo.DataInizio = firstTimbr.DataOra) OrElse ((turnoData.Codice & "").Trim <> "" AndAlso Math.Abs(datiGiustificativo.DataInizio.Subtract(firstTimbr.DataOra).TotalMinutes) <= turnoData.TolleranzaInBef)) Then

                                                    'elimino le ss x inizio turno solo se si verificano le seguenti condizioni:
                                                    'X non gestione orario (DisabilitaRimozioneOre = False + Orario.Codice = "") timbratura di uscita effettuata esattamente x l'inizio del giustificativo
                                                    'oppure 
                                                    'X gestione orario (altrimenti se Orario.Codice <> "" timbratura di uscita compresa nella tolleranaz

                                                    stepSistemazione = firstTimbr.DataOra.AddMinutes(datiGiustificativo.ValiditaMM)

                                                    ' Start-side cut: the entry punch moves forward by
                                                    ' the validity. A first punch at 06:00 with
                                                    ' ValiditaMM 150 goes to 08:30, or to 08:00 when the
                                                    ' shift starts at 08:00, since fineTurno holds the
                                                    ' shift start.
                                                    If (turnoData.Codice & "").Trim <> "" AndAlso stepSistemazione > fineTurno Then stepSistemazione = fineTurno

                                                    ' The punch keeps its key, employee, type, manual
                                                    ' flag and notes; only its time changes.
                                                    If Not ModificaTimbratura(DBData, DBDataTran, firstTimbr.Chiave, firstTimbr.Dipendente, stepSistemazione, firstTimbr.TipoTimbr, firstTimbr.Manuale, firstTimbr.Osservazioni) Then Throw New Exception("er_" & NameOf(ModificaTimbratura) & "_" & firstTimbr.Chiave)

                                                    'modifico l'ora del giustificativo togliendo il totale dell'ora della timbratura del giustificativo
                                                    'totalizzando le ore assegnate al giustificativo se la timbratura viene posticipata come da nuovo inizio

                                                    'modifico ora timbratura del giustificativo
                                                    If Not ModificaGiustificativo(DBData, DBDataTran, datiGiustificativo.Chiave, datiGiustificativo.fi, datiGiustificativo.Note, 0, datiGiustificativo.Abbuono) Then Throw New Exception("er_" & NameOf(ModificaGiustificativo) & "_" & datiGiustificativo.Chiave)

                                                    ' Same bookkeeping as the end-side cut: validity
                                                    ' passed as 0, the full ValiditaMM passed to
                                                    ' InserisciGiustifEccedenza, and the cache dropped.
                                                    If Not InserisciGiustifEccedenza(DBData, DBDataTran, datiGiustificativo.Chiave, datiGiustificativo.Dipendente, datiGiustificativo.GiornoLav, datiGiustificativo.fi, datiGiustificativo.ValiditaMM) Then Throw New Exception("er_" & NameOf(InserisciGiustifEccedenza) & "_" & datiGiustificativo.Chiave)

                                                    'elimino il giustificativo dalla collection dei giust dipendente x giorno per evitare che lo usi nuovamente per il giorno corrente
                                                    listaTmbDatiGiorn.Remove(totOrdGiornoCorr)

                                                    'totalizzo le ore rimosse
                                                    totGiornoFatto = totGiornoFatto + datiGiustificativo.ValiditaMM

                                                    'se la timbratura viene effettuata esattamente x l'ultimodel giustificativo allora cancello quest'ultima insieme alle timbrature
                                                    If (turnoData.Codice & "").Trim = "" AndAlso datiGiustificativo.DataInizio = lastTimbr.DataOra Then

                                                        'cancello la timbratura associata al giustificativo
                                                        If Not EliminaRegistrazione(DBData, DBDataTran, firstTimbr.Chiave) Then Throw New Exception("er_" & NameOf(EliminaRegistrazione) & "_" & firstTimbr.Chiave)
                                                        ' Without a shift, both punches are deleted when the
                                                        ' justification start equals the last punch time.
                                                        If Not EliminaRegistrazione(DBData, DBDataTran, lastTimbr.Chiave) Then Throw New Exception("er_" & NameOf(EliminaRegistrazione) & "_" & lastTimbr.Chiave)

                                                    End If

                                                Else

                                                    ' A justification touching neither boundary is
                                                    ' remembered so it is not checked again, and its
                                                    ' minutes count as overtime left in place.
                                                    listaGiustFatti = listaGiustFatti & datiGiustificativo.Chiave & ","
                                                    ' Example: untouched justifications of 30 and 45
                                                    ' minutes leave totGiornoCorr at 75 for the day.
                                                    totGiornoCorr = totGiornoCorr + datiGiustificativo.ValiditaMM

                                                End If

                                            End If

                                        End If

                                    Next

                                    ' Each table keeps the first value written for a key. For
                                    ' example, 60 removed and 75 left store 135, 60 and 75 under
                                    ' the day's yyyyMMdd string.
                                    If Not listaRegolfGiornErrato.ContainsKey(dataCorrente.ToString("yyyyMMdd")) Then listaRegolfGiornErrato.Add(dataCorrente.ToString("yyyyMMdd"), totGiornoFatto + totGiornoCorr)
                                    If Not listaRegolfTotStraord.ContainsKey(dataCorrente.ToString("yyyyMMdd")) Then listaRegolfTotStraord.Add(dataCorrente.ToString("yyyyMMdd"), totGiornoFatto)
                                    If Not listaRegolfStraordSett.ContainsKey(dataCorrente.ToString("yyyyMMdd")) Then listaRegolfStraordSett.Add(dataCorrente.ToString("yyyyMMdd"), totGiornoCorr)

                                    ' Days without punches or justifications still get entries of
                                    ' 0, which the log loop below then skips.
                                    dataCorrente = dataCorrente.AddDays(1)

                                End While

                                ' Hashtable enumeration has no set order, but listinfo is keyed by
                                ' day, so order does not matter here.
                                For Each kvpRegTotOreGiorno As DictionaryEntry In listaRegolfGiornErrato

                                    ' Values are compared late-bound as objects; days with no
                                    ' overtime get no log line.
                                    If kvpRegTotOreGiorno.Value > 0 Then

                                        'calcolo l'orario
                                        ts = New TimeSpan(0, kvpRegTotOreGiorno.Value, 0)

                                        ' Hours are built as Days * 24 + Hours so long totals do
                                        ' not wrap: 1530 minutes gives 25:30.
                                        Dim AddLog = "Ore Straordinari totali: " & CType((ts.Days * 24) + ts.Hours, Integer).ToString.PadLeft(2, "0") & ":" & ts.Minutes.ToString.PadLeft(2, "0")
                                        ' The removed-minutes line is added only when something
                                        ' was actually removed that day.
                                        If listaRegolfTotStraord.ContainsKey(kvpRegTotOreGiorno.Key) AndAlso listaRegolfTotStraord(kvpRegTotOreGiorno.Key) > 0 Then
                                            AddLog &= Environment.NewLine
                                            ts = New TimeSpan(0, listaRegolfTotStraord(kvpRegTotOreGiorno.Key), 0)
                                            AddLog &= "Ore Totali Rimosse: " & CType((ts.Days * 24) + ts.Hours, Integer).ToString.PadLeft(2, "0") & ":" & ts.Minutes.ToString.PadLeft(2, "0")
                                        End If

                                        ' The remaining-minutes line is added only when some
                                        ' overtime was left in place.
                                        If listaRegolfStraordSett.ContainsKey(kvpRegTotOreGiorno.Key) AndAlso listaRegolfStraordSett(kvpRegTotOreGiorno.Key) > 0 Then
                                            AddLog &= Environment.NewLine
                                            ts = New TimeSpan(0, listaRegolfStraordSett(kvpRegTotOreGiorno.Key), 0)
                                            AddLog &= "Ore Totali Rimanenti: " & CType((ts.Days * 24) + ts.Hours, Integer).ToString.PadLeft(2, "0") & ":" & ts.Minutes.ToString.PadLeft(2, "0")
                                        End If

                                        'salvo la variabile listinfo
                                        If Not listinfo.ContainsKey(Integer.Parse(kvpRegTotOreGiorno.Key)) Then listinfo.Add(Integer.Parse(kvpRegTotOreGiorno.Key), AddLog)

                                    End If

                                Next

                            Else

                                ' Yearly cap not reached: the weekly cap applies instead, using
                                ' residual hours per week of the month.
                                ListaOreResidueSett = CalcolaOreResidueSett(DBDataRead, cdDip, Anno, weekIniz, weekfine, MAXORESTRAORDSETT)

                                ' A Nothing result from CalcolaOreResidueSett aborts the run, so a
                                ' week table is always present below.
                                If ListaOreResidueSett Is Nothing Then Throw New Exception("er_" & NameOf(CalcolaOreResidueSett) & "_" & cdDip & "_" & Anno & "_" & weekIniz & "_" & weekfine)

                                ' These are reset so no value from the yearly branch or an earlier
                                ' employee leaks into the week loop.
                                firstDayofWeek = Nothing
                                lastDayofWeek = Nothing
                                dataCorrente = Nothing
                                totOreSettCorr = Nothing
                                listaGiust = Nothing

                                'scorro gli ordini della settimana
                                For Each kvpSett As DictionaryEntry In ListaOreResidueSett

                                    'imposto le proprietà
                                    If kvpSett.Key = weekIniz Then
                                        'ho trovato una settimana a cavallo tra il vecchio mese e il nuovo mese allora imposto l'inizio della settimana come il primo giorno del mese
                                        firstDayofWeek = primoGiornoMese
                                        ' The first week is clipped to start on the first of the
                                        ' month. Its end comes from Utility.LastDayOfWeek, so only
                                        ' this month's days are touched.
                                        lastDayofWeek = Utility.LastDayOfWeek(primoGiornoMese)
                                    ElseIf kvpSett.Key = weekfine Then
                                        'ho trovato una settimana a cavallo tra il vecchio mese e il nuovo mese allora imposto la fine della settimana come l'ultimo giorno del mese
                                        firstDayofWeek = Utility.FirstDayOfWeek(ultimoGiornoMese)
                                        ' The last week is clipped to end on the last day of the
                                        ' month.
                                        lastDayofWeek = ultimoGiornoMese
                                    Else
                                        'imposto i giorni della settimana manualmente
                                        firstDayofWeek = Utility.GetFirstDayOfWeek(Anno, kvpSett.Key)
                                        ' Whole weeks take their bounds from the week number
                                        ' within Anno.
                                        lastDayofWeek = Utility.LastDayOfWeek(firstDayofWeek)
                                    End If

                                    ' The clipped week bounds become yyyyMMdd integers for the
                                    ' order lookup.
                                    listOrd = Utility.FormatDateTime(firstDayofWeek, "yyyyMMdd")
                                    fweekFattaCorr = Utility.FormatDateTime(lastDayofWeek, "yyyyMMdd")

                                    ' Stores total minutes as (cap - residual) * 60: with cap 48,
                                    ' a residual of -3 gives 3060 (51:00), and a residual of 10
                                    ' gives 2280 (38:00).
                                    If Not listaRegolfGiornErrato.ContainsKey(firstDayofWeek.ToString("yyyyMMdd")) Then listaRegolfGiornErrato.Add(firstDayofWeek.ToString("yyyyMMdd"), (kvpSett.Value - MAXORESTRAORDSETT) * -60)

                                    'rendo nn negativo il valore
                                    If kvpSett.Value < 0 Then

                                        'imposto il delta orario di straordinari da eliminare
                                        totOreSettCorr = Math.Abs(kvpSett.Value) * 60

                                        ' Weeks with no excess, or with removal disabled, still
                                        ' record totals; only the excess of a negative residual is
                                        ' removed here. A residual of -3 means 180 minutes to
                                        ' remove.
                                        If Not DisabilitaRimozioneOre Then

                                            'scorro i giustificativi solo se devo rimoverne
                                            If ListaOrdiniDatiGiust IsNot Nothing Then ListaOrdiniDatiGiust.Clear()
                                            ' The two counters are reset before the call. The loop
                                            ' below reads its pass bounds from them after
                                            ' RecuperaOrdiniGiustificativiGiorni returns.
                                            totGiornoFatto = 0
                                            totGiornoCorr = 0
                                            fweekCorr = 0

                                            ' The result maps each day of the week to its
                                            ' order-indexed justification keys, for days inside
                                            ' listOrd to fweekFattaCorr.
                                            ListaOrdiniDatiGiust = RecuperaOrdiniGiustificativiGiorni(DBDataRead, cdDip, listOrd, fweekFattaCorr, totGiornoFatto, totGiornoCorr, False)

                                            ' A Nothing table aborts the run instead of skipping
                                            ' the week.
                                            If ListaOrdiniDatiGiust Is Nothing Then Throw New Exception("er_" & NameOf(RecuperaOrdiniGiustificativiGiorni) & "_" & cdDip & "_" & listOrd & "_" & fweekFattaCorr)

                                            ' One pass per order index. If both bounds stay 0
                                            ' there is a single pass with y = 0; if the upper
                                            ' bound is below the lower one, there is no pass at
                                            ' all.
                                            For y = totGiornoFatto To totGiornoCorr

                                                ' Every pass walks the whole clipped week again,
                                                ' from its first day.
                                                dataCorrente = firstDayofWeek

                                                ' The walk stops early once no minutes remain,
                                                ' through the check at the bottom of the loop.
                                                While dataCorrente <= lastDayofWeek

                                                    ' Same day key and shift lookup as in the yearly
                                                    ' branch, repeated per pass so each day's bounds are
                                                    ' current.
                                                    totOrdGiornoCorr = dataCorrente.ToString("yyyyMMdd")
                                                    'reset del calendario turno
                                                    turnoData = Nothing

                                                    'recupera turno del dipendente conninvio
                                                    CalTurno = RecuperaCalendarioTurno(DBDataRead, dataCorrente.Year, totOrdGiornoCorr, ControlloAccessi.Squadra, ControlloAccessi.CodDipendente)

                                                    'se trovo un turno allora recupero i suoi estremi
                                                    If (CalTurno.CodiceTurno & "").Trim <> "" Then

                                                        If ListaTurno.ContainsKey((CalTurno.CodiceTurno & "").Trim) Then
                                                            turnoData = ListaTurno((CalTurno.CodiceTurno & "").Trim)

                                                        Else

                                                            turnoData = RecuperaTurno(DBDataRead, (CalTurno.CodiceTurno & "").Trim, True)

                                                            If (turnoData.Codice & "").Trim = "" Then Throw New Exception("er_" & NameOf(RecuperaTurno) & "_" & (CalTurno.CodiceTurno & "").Trim)

                                                            ListaTurno.Add((CalTurno.CodiceTurno & "").Trim, turnoData)

                                                        End If

                                                    End If

                                                    ' A day with no calendar shift gets no shift bounds
                                                    ' and uses exact time matches instead of tolerances.
                                                    If (turnoData.Codice & "").Trim <> "" Then

                                                        inzioTurno = dataCorrente
                                                        fineTurno = New Date(inzioTurno.Year, inzioTurno.Month, inzioTurno.Day, turnoData.OraInizioTurno.Hours, turnoData.OraInizioTurno.Minutes, 0)

                                                        If turnoData.OraFineTurno < turnoData.OraInizioTurno Then inzioTurno = inzioTurno.AddDays(1)
                                                        fineTurnoConGg = New Date(inzioTurno.Year, inzioTurno.Month, inzioTurno.Day, turnoData.OraFineTurno.Hours, turnoData.OraFineTurno.Minutes, 0)

                                                    End If

                                                    ' The punch cache is shared across passes, so a day
                                                    ' changed in one pass is read fresh in the next.
                                                    If Not listaTmbDatiGiorn.ContainsKey(totOrdGiornoCorr) Then
                                                        listaGiustDIPGiorn = RecuperaListaTimbrature(DBData, DBDataTran, cdDip, totOrdGiornoCorr, False)
                                                        If listaGiustDIPGiorn Is Nothing Then Throw New Exception("er_" & NameOf(RecuperaListaTimbrature) & "_" & cdDip & "_" & dataCorrente)
                                                        listaTmbDatiGiorn.Add(totOrdGiornoCorr, listaGiustDIPGiorn)
                                                    Else
                                                        listaGiustDIPGiorn = DirectCast(listaTmbDatiGiorn(totOrdGiornoCorr), List(Of Timbratura))
                                                    End If

                                                    'controllo se ha timbrature e giustificativi
                                                    If listaGiustDIPGiorn.Count > 0 Then

                                                        ' The earliest and latest punch of the day are the
                                                        ' only ones this logic ever moves.
                                                        firstTimbr = listaGiustDIPGiorn.Item(0)
                                                        lastTimbr = listaGiustDIPGiorn.Item(listaGiustDIPGiorn.Count - 1)

                                                        'controllo se la lista dei giustificativi ha contenuto
                                                        If ListaOrdiniDatiGiust.ContainsKey(totOrdGiornoCorr) Then

                                                            ' The day's entry is a SortedList from order index
                                                            ' to a key list.
                                                            listaTimbr = ListaOrdiniDatiGiust(totOrdGiornoCorr)

                                                            ' Only the keys stored under the current pass index
                                                            ' y are handled.
                                                            If listaTimbr.ContainsKey(y) Then

                                                                'controllo se sono già passato ai giorni dopo
                                                                For i = y + 1 To totGiornoCorr
                                                                    ' A day is handled only in the pass for its highest
                                                                    ' order index up to the upper bound. With orders 0
                                                                    ' and 2 and bounds 0 to 2, pass 0 skips the day,
                                                                    ' pass 1 finds nothing and pass 2 processes order 2.
                                                                    If listaTimbr.ContainsKey(i) Then
                                                                        'porto avanti il while e continuo con l'ordine sucessivo
                                                                        dataCorrente = dataCorrente.AddDays(1)
                                                                        'esco dal ciclo For
                                                                        Continue While
                                                                    End If
                                                                Next

                                                                ' Each comma-separated item is converted implicitly
                                                                ' to Integer.
                                                                For Each giust As Integer In listaTimbr.Item(y).ToString.Split(",")

                                                                    ' Once the week's excess is used up, the rest of
                                                                    ' this day's keys are skipped.
                                                                    If totOreSettCorr > 0 Then

                                                                        'se la lista dei giustificativi non contiene il giust allora eseguo la modifica
                                                                        If Not ("," & listaGiustFatti).Contains("," & giust & ",") Then

                                                                            ' Keys of 0 or below are ignored without a lookup.
                                                                            If giust > 0 Then

                                                                                'inizializzo i dati del giustificativo
                                                                                datiGiustificativo = RecuperaGiustificativo(DBData, DBDataTran, giust, False)

                                                                                ' The justification is read through the transaction
                                                                                ' so earlier cuts are seen; an unreadable key aborts
                                                                                ' the run.
                                                                                If datiGiustificativo.Chiave <= 0 Then Throw New Exception("er_" & NameOf(RecuperaGiustificativo) & "_" & giust)

                                                                                'controllo estremi e validità
                                                                                If ((turnoData.Codice & "").Trim = "" AndAlso datiGiustificativo.DataFine = lastTimbr.DataOra) OrElse ((turnoData.Codice & "").Trim <> "" AndAlso Math.Abs(datiGiustificativo.DataFine.Subtract(lastTimbr.DataOra).TotalMinutes) <= turnoData.TolleranzaOutAft) Then

                                                                                    ' diffT is the smaller of the validity and what is
                                                                                    ' left to remove: 90 left with ValiditaMM 120 gives
                                                                                    ' 90, leaving 30 on the justification; ValiditaMM 60
                                                                                    ' gives 60, leaving 30 to remove.
                                                                                    Dim diffT As Integer = 0
                                                                                    'se il delta è maggiore della validità allora uso tutta la validità del giustificativo
                                                                                    If datiGiustificativo.ValiditaMM <= totOreSettCorr Then
                                                                                        diffT = datiGiustificativo.ValiditaMM
                                                                                    Else
                                                                                        'se il delta è minore della validità allora uso solo il delta
                                                                                        diffT = totOreSettCorr
                                                                                    End If

                                                                                    'modifico la timbratura
                                                                                    stepSistemazione = lastTimbr.DataOra.AddMinutes(diffT * -1)

                                                                                    'modifico la timbratura
                                                                                    If (turnoData.Codice & "").Trim <> "" AndAlso stepSistemazione < fineTurnoConGg Then stepSistemazione = fineTurnoConGg

                                                                                    ' End-side cut as in the yearly branch, but by diffT
                                                                                    ' and clamped to the shift end.
                                                                                    If Not ModificaTimbratura(DBData, DBDataTran, lastTimbr.Chiave, lastTimbr.Dipendente, stepSistemazione, lastTimbr.TipoTimbr, lastTimbr.Manuale, lastTimbr.Osservazioni) Then Throw New Exception("er_" & NameOf(ModificaTimbratura) & "_" & lastTimbr.Chiave)

                                                                                    'modifico l'ora del giustificativo con il totale dell'ora della timbratura del giustificativo
                                                                                    'totalizzando le ore assegnate al giustificativo se la timbratura viene posticipata come da nuovo inizio

                                                                                    'modifico ora timbratura del giustificativo
                                                                                    If Not ModificaGiustificativo(DBData, DBDataTran, datiGiustificativo.Chiave, datiGiustificativo.fi, datiGiustificativo.Note, (datiGiustificativo.ValiditaMM - diffT), datiGiustificativo.Abbuono) Then Throw New Exception("er_" & NameOf(ModificaGiustificativo) & "_" & datiGiustificativo.Chiave)

                                                                                    ' Unlike the yearly branch, the justification keeps
                                                                                    ' ValiditaMM - diffT minutes, and only diffT is
                                                                                    ' passed to InserisciGiustifEccedenza.
                                                                                    If Not InserisciGiustifEccedenza(DBData, DBDataTran, datiGiustificativo.Chiave, datiGiustificativo.Dipendente, datiGiustificativo.GiornoLav, datiGiustificativo.fi, diffT) Then Throw New Exception("er_" & NameOf(InserisciGiustifEccedenza) & "_" & datiGiustificativo.Chiave)

                                                                                    'elimino il giustificativo dalla collection dei giust dipendente x giorno per evitare che lo usi nuovamente per il giorno corrente
                                                                                    listaTmbDatiGiorn.Remove(totOrdGiornoCorr)

                                                                                    'rimuovo le ore dal delta delle ore straord
                                                                                    totOreSettCorr = totOreSettCorr - diffT

                                                                                ElseIf ((turnoData.Codice & "").Trim = "" AndAlso datiGiustificativo.DataInizio = firstTimbr.DataOra) OrElse ((turnoData.Codice & "").Trim <> "" AndAlso Math.Abs(datiGiustificativo.DataInizio.Subtract(firstTimbr.DataOra).TotalMinutes) <= turnoData.TolleranzaInBef) Then

                                                                                    ' Start-side cut, with diffT chosen the same way as
                                                                                    ' for the end side.
                                                                                    Dim diffT As Integer = 0
                                                                                    'se il delta è maggiore della validità allora uso tutta la validità del giustificativo
                                                                                    If datiGiustificativo.ValiditaMM <= totOreSettCorr Then
                                                                                        diffT = datiGiustificativo.ValiditaMM
                                                                                    Else
                                                                                        'se il delta è minore della validità allora uso solo il delta
                                                                                        diffT = totOreSettCorr
                                                                                    End If

                                                                                    'modifico la timbratura
                                                                                    stepSistemazione = firstTimbr.DataOra.AddMinutes(diffT)

                                                                                    ' Clamped so the entry punch never moves past the
                                                                                    ' shift start held in fineTurno.
                                                                                    If (turnoData.Codice & "").Trim <> "" AndAlso stepSistemazione > fineTurno Then stepSistemazione = fineTurno

                                                                                    If Not ModificaTimbratura(DBData, DBDataTran, firstTimbr.Chiave, firstTimbr.Dipendente, stepSistemazione, firstTimbr.TipoTimbr, firstTimbr.Manuale, firstTimbr.Osservazioni) Then Throw New Exception("er_" & NameOf(ModificaTimbratura) & "_" & firstTimbr.Chiave)

                                                                                    'modifico l'ora del giustificativo togliendo il totale dell'ora della timbratura del giustificativo
                                                                                    'totalizzando le ore assegnate al giustificativo se la timbratura viene posticipata come da nuovo inizio

                                                                                    'modifico ora timbratura del giustificativo
                                                                                    If Not ModificaGiustificativo(DBData, DBDataTran, datiGiustificativo.Chiave, datiGiustificativo.fi, datiGiustificativo.Note, (datiGiustificativo.ValiditaMM - diffT), datiGiustificativo.Abbuono) Then Throw New Exception("er_" & NameOf(ModificaGiustificativo) & "_" & datiGiustificativo.Chiave)

                                                                                    If Not InserisciGiustifEccedenza(DBData, DBDataTran, datiGiustificativo.Chiave, datiGiustificativo.Dipendente, datiGiustificativo.GiornoLav, datiGiustificativo.fi, diffT) Then Throw New Exception("er_" & NameOf(InserisciGiustifEccedenza) & "_" & datiGiustificativo.Chiave)

                                                                                    'elimino il giustificativo dalla collection dei giust dipendente x giorno per evitare che lo usi nuovamente per il giorno corrente
                                                                                    listaTmbDatiGiorn.Remove(totOrdGiornoCorr)

                                                                                    'rimuovo le ore dal delta delle ore straord
                                                                                    totOreSettCorr = totOreSettCorr - diffT

                                                                                Else

                                                                                    ' A key matching neither boundary is marked done so
                                                                                    ' later passes and days skip it.
                                                                                    listaGiustFatti = listaGiustFatti & giust & ","

                                                                                End If

                                                                            End If

                                                                        End If

                                                                    Else

                                                                        ' Nothing is left to remove, so the loop leaves the
                                                                        ' day's key list.
                                                                        Exit For

                                                                    End If

                                                                Next

                                                            End If

                                                        End If

                                                    End If

                                                    'controllo che abbia finito le ore da eliminare
                                                    If totOreSettCorr <= 0 Then Exit While

                                                    ' Days without punches or without orders for this
                                                    ' pass are simply stepped over.
                                                    dataCorrente = dataCorrente.AddDays(1)

                                                End While

                                                'controllo che abbia finito le ore da eliminare
                                                If totOreSettCorr <= 0 Then Exit For

                                            Next

                                        End If

                                        ' Minutes actually removed this week: with 180 required
                                        ' and 90 still left, it stores 90. With removal disabled
                                        ' it stores 0.
                                        If Not listaRegolfTotStraord.ContainsKey(firstDayofWeek.ToString("yyyyMMdd")) Then listaRegolfTotStraord.Add(firstDayofWeek.ToString("yyyyMMdd"), Math.Abs(kvpSett.Value) * 60 - totOreSettCorr)

                                        ' Minutes of the excess left in place; with removal
                                        ' disabled this is the whole excess.
                                        If Not listaRegolfStraordSett.ContainsKey(firstDayofWeek.ToString("yyyyMMdd")) Then listaRegolfStraordSett.Add(firstDayofWeek.ToString("yyyyMMdd"), totOreSettCorr)

                                    End If

                                Next

                                ' Unlike the yearly branch, every week gets a log entry, keyed by
                                ' its clipped first day, even when nothing was removed.
                                For Each kvpRegTotOreGiorno As DictionaryEntry In listaRegolfGiornErrato

                                    'calcolo l'orario
                                    ts = New TimeSpan(0, kvpRegTotOreGiorno.Value, 0)

                                    ' The weekly total uses the same Days * 24 + Hours format, so
                                    ' 3060 minutes read 51:00.
                                    Dim AddLog = "Ore Totali settimana: " & CType((ts.Days * 24) + ts.Hours, Integer).ToString.PadLeft(2, "0") & ":" & ts.Minutes.ToString.PadLeft(2, "0")
                                    If listaRegolfTotStraord.ContainsKey(kvpRegTotOreGiorno.Key) AndAlso listaRegolfTotStraord(kvpRegTotOreGiorno.Key) > 0 Then
                                        AddLog &= Environment.NewLine
                                        ts = New TimeSpan(0, listaRegolfTotStraord(kvpRegTotOreGiorno.Key), 0)
                                        AddLog &= "Ore Totali Rimosse: " & CType((ts.Days * 24) + ts.Hours, Integer).ToString.PadLeft(2, "0") & ":" & ts.Minutes.ToString.PadLeft(2, "0")
                                    End If

                                    If listaRegolfStraordSett.ContainsKey(kvpRegTotOreGiorno.Key) AndAlso listaRegolfStraordSett(kvpRegTotOreGiorno.Key) > 0 Then
                                        AddLog &= Environment.NewLine
                                        ts = New TimeSpan(0, listaRegolfStraordSett(kvpRegTotOreGiorno.Key), 0)
                                        AddLog &= "Ore Totali Rimanenti: " & CType((ts.Days * 24) + ts.Hours, Integer).ToString.PadLeft(2, "0") & ":" & ts.Minutes.ToString.PadLeft(2, "0")
                                    End If

                                    'salvo la variabile listinfo
                                    If Not listinfo.ContainsKey(Integer.Parse(kvpRegTotOreGiorno.Key)) Then listinfo.Add(Integer.Parse(kvpRegTotOreGiorno.Key), AddLog)

                                Next

                            End If

                        End If

                    End If

                    'chiudo il giorno x tutti i dipendenti dichiarato nella lista nella tabella di recap mensile del passato
                    If Not CalcolaRecap(DBData, DBDataTran, DBDataRead, primoGiornoMese, ultimoGiornoMese, PARAMETRO_MIN, cdDip, listinfo) Then Throw New Exception("er_" & NameOf(CalcolaRecap) & "_" & cdDip)

                End If

            Next

            ' Reached only when every employee was processed and CalcolaRecap succeeded for each.
            Return True

        Catch ex As Exception

            ' Every failure lands here, including the parse errors above; the error is logged with
            ' the current user.
            Utility.LogRecord(ex, Login.Utente)

            ' False tells the caller to handle DBDataTran, since changes already sent through it
            ' are left as they are here.
            Return False

        End Try

    End Function

#End Region

#End Region

End Class
