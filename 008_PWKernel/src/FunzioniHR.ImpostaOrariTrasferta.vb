' Rebuilds one employee's clock records for a single day from either a shift code or a given start
' time plus a number of worked hours, then records overtime and absence justifications and
' refreshes the day's totals. The day's existing clock records and justifications are deleted
' first, entry and exit punches are inserted, CalcolaEffettivi derives the effective records, and
' overflow records are then matched against the hours in DizGiust, which is decremented in place.
' All writes go through DBData and DBDataTran, while the initial lookups read through DBDataRead.
' A second region loads team records from an_hr_squadre, with overloads that either open their own
' connection or reuse the caller's.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

#Region "CREAZIONE TIMBRATURE DA TURNO"

    ' TIMBRATURE DA TURNO
    Public Function ImpostaOrariTrasferta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal Giorno As Integer, ByVal Dipendente As String, ByVal CodTurno As String, _
                                          ByVal OreLav As Decimal, ByVal Osservazioni As String, ByVal PARAMETRO_MIN As Decimal, ByVal DizGiust As Dictionary(Of FunzioniHR.TipoGiust, Dictionary(Of String, Decimal)), _
                                          Optional ByVal DataOraInizio As DateTime = Nothing) As Boolean
        Try
            ' Giorno is an integer whose decimal digits are parsed in yyyyMMdd order; a value that
            ' is not a valid eight-digit date makes ParseExact throw, which the Catch below turns
            ' into a False result.
            Dim myGiorno As Date = Date.ParseExact(Giorno, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            ' Copies DizGiust two levels deep, so the loops below can walk a separate set of
            ' dictionaries while DizGiust itself has its balances reduced. The first occurrence of
            ' each key wins.
            Dim DizGiustificativi As New Dictionary(Of FunzioniHR.TipoGiust, Dictionary(Of String, Decimal))
            For Each kvpTipoGiust As KeyValuePair(Of TipoGiust, Dictionary(Of String, Decimal)) In DizGiust
                If Not DizGiustificativi.ContainsKey(kvpTipoGiust.Key) Then DizGiustificativi.Add(kvpTipoGiust.Key, New Dictionary(Of String, Decimal))
                For Each kvpGiust As KeyValuePair(Of String, Decimal) In DizGiust(kvpTipoGiust.Key)
                    If Not DizGiustificativi(kvpTipoGiust.Key).ContainsKey(kvpGiust.Key) Then DizGiustificativi(kvpTipoGiust.Key).Add(kvpGiust.Key, kvpGiust.Value)
                Next
            Next
            ' All existing punches for the day are removed so the rebuilt sequence does not mix
            ' with old ones. A Nothing list means the lookup failed, and that aborts the whole
            ' operation.
            Dim lstTimbrature As List(Of Timbratura) = RecuperaListaTimbrature(DBDataRead, Dipendente, Giorno, False)
            If lstTimbrature Is Nothing Then Throw New Exception("er_RecuperaListaTimbrature_" & Dipendente & "_" & Giorno)
            For Each t As Timbratura In lstTimbrature
                If Not EliminaRegistrazione(DBData, DBDataTran, t.Chiave) Then Throw New Exception("er_EliminaRegistrazione_" & t.Chiave)
            Next
            ' Existing justifications for the day are deleted as well, because new ones are
            ' generated further down from the rebuilt punches.
            Dim lstGiustif As ArrayList = RecuperaListaGiustificativiGiorno(DBDataRead, Dipendente, Giorno, False, False, FunzioniHR.OrigineGiustif.Nessuno, False, "", False, False, "DATAINIZIO")
            If lstGiustif Is Nothing Then Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & Dipendente & "_" & Giorno)
            For Each g As Giustificativo In lstGiustif
                If Not EliminaGiustificativo(DBData, DBDataTran, g.Chiave) Then Throw New Exception("er_EliminaGiustificativo_" & g.Chiave)
            Next
            Dim AnagraficaGiustif As New AnagraficaGiustif
            ' A blank or missing shift code sends execution to the Else branch, which works from
            ' DataOraInizio instead.
            If CStr(CodTurno & "").Trim <> "" Then
                Dim Turno As Turno = RecuperaTurno(DBDataRead, CStr(CodTurno & "").Trim, False)
                ' A Turno with a blank Codice is treated as "shift not found".
                If CStr(Turno.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTurno_" & CStr(CodTurno & "").Trim)
                Dim TurnoInizio As Date = Nothing
                Dim TurnoInizioPausa As Date = Nothing
                Dim TurnoFinePausa As Date = Nothing
                Dim TurnoFine As Date = Nothing
                Dim FineOrario As Date = Nothing
                Dim myDay As Date = myGiorno
                ' Shift times are stored as times of day and anchored here to the parsed date. Any
                ' time earlier than the shift start is moved to the next day, so a 22:00–06:00
                ' shift ends at 06:00 of the following day.
                TurnoInizio = New Date(myDay.Year, myDay.Month, myDay.Day, Turno.OraInizioTurno.Hours, Turno.OraInizioTurno.Minutes, Turno.OraInizioTurno.Seconds)
                If Turno.OraFineTurno < Turno.OraInizioTurno Then myDay = myDay.AddDays(1)
                TurnoFine = New Date(myDay.Year, myDay.Month, myDay.Day, Turno.OraFineTurno.Hours, Turno.OraFineTurno.Minutes, Turno.OraFineTurno.Seconds)
                myDay = myGiorno
                ' The same roll-over applies to the break. A break starting before the shift start
                ' belongs to the next calendar day.
                If Turno.OraInizioPausa < Turno.OraInizioTurno Then myDay = myDay.AddDays(1)
                TurnoInizioPausa = New Date(myDay.Year, myDay.Month, myDay.Day, Turno.OraInizioPausa.Hours, Turno.OraInizioPausa.Minutes, Turno.OraInizioPausa.Seconds)
                myDay = myGiorno
                ' The break end moves to the next day if it precedes either the break start or the
                ' shift start, for example a 23:30–00:30 break.
                If Turno.OraFinePausa < Turno.OraInizioPausa OrElse Turno.OraFinePausa < Turno.OraInizioTurno Then myDay = myDay.AddDays(1)
                TurnoFinePausa = New Date(myDay.Year, myDay.Month, myDay.Day, Turno.OraFinePausa.Hours, Turno.OraFinePausa.Minutes, Turno.OraFinePausa.Seconds)
                Dim MyDateTime As DateTime = Nothing
                ' COME PRIMO AGGIUNGO INIZIO TURNO
                If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, TurnoInizio, TurnoInizio, FunzioniHR.TipoTimbratura.Entrata, FunzioniHR.OrigineTimbratura.Manuale, "", Osservazioni, Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_INIZIO TURNO")
                ' VERIFICO SE IL TURNO PREVEDE LA PAUSA
                If TurnoInizioPausa.TimeOfDay <> TurnoFinePausa.TimeOfDay Then
                    ' tipo di turno con pausa:
                    ' il turno teoricamente ha una pausa, ma il dipendente potrebbe aver lavorato solo una porzione di questa pausa:
                    ' il turno da 8.30 a 12.30 con pausa da 12.30 a 15.00.
                    ' Se il dipendente lavora solo fino alle 11.00, gli inserisco una timbratura di uscita alle 11.00.
                    ' INOLTRE: il calibro degli effettivi deve essere fatto SEMPRE dopo. (NON DEVE GIà ESSERE STATO FATTO, PERCHE' ALTRIMENTI L'ORARIO DA TURNO VIENE CALIBRATO SUGLI EFFETTIVI)
                    Dim nSegnature As Decimal = OreLav
                    ' Break handling applies only when break start and end differ as times of day.
                    ' Example with shift start 08:30, break 12:30–15:00 and OreLav 6: the 4 hours
                    ' before the break fit into 6, so the code punches out at 12:30, back in at
                    ' 15:00, and out at 17:00. With OreLav 3 the Else branch instead punches out
                    ' at 11:30.
                    If TurnoInizioPausa.Subtract(TurnoInizio).TotalHours <= nSegnature Then
                        ' metto effettivamente tutta la pausa e poi calibro il rimanente
                        If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, TurnoInizioPausa, TurnoInizioPausa, FunzioniHR.TipoTimbratura.Uscita, FunzioniHR.OrigineTimbratura.Manuale, "", Osservazioni, Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_INIZIO PAUSA")
                        FineOrario = TurnoInizioPausa
                        ' nSegnature now holds the hours still to place after the break; in the
                        ' example above 6 − 4 leaves 2.
                        nSegnature = nSegnature - (TurnoInizioPausa.Subtract(TurnoInizio).TotalHours)
                        ' When OreLav exactly fills the time before the break, no afternoon
                        ' punches are written, and FineOrario stays at the break start.
                        If nSegnature > 0 Then
                            ' aggiorno orario
                            If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, TurnoFinePausa, TurnoFinePausa, FunzioniHR.TipoTimbratura.Entrata, FunzioniHR.OrigineTimbratura.Manuale, "", Osservazioni, Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_FINE PAUSA")
                            ' The final exit comes after the break: break end plus the remaining
                            ' hours.
                            MyDateTime = TurnoFinePausa.AddHours(nSegnature)
                            If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, MyDateTime, MyDateTime, FunzioniHR.TipoTimbratura.Uscita, FunzioniHR.OrigineTimbratura.Manuale, "", Osservazioni, Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_USCITA")
                            FineOrario = MyDateTime
                        End If
                    Else
                        ' Fewer worked hours than the morning span, so a single exit is placed at
                        ' start plus OreLav and the break is never reached.
                        MyDateTime = TurnoInizio.AddHours(OreLav)
                        If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, MyDateTime, MyDateTime, FunzioniHR.TipoTimbratura.Uscita, FunzioniHR.OrigineTimbratura.Manuale, "", Osservazioni, Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_USCITA")
                        FineOrario = MyDateTime
                    End If
                Else
                    ' aggiungo la fine del turno calibrata su ore lavorate
                    If TurnoFine.Subtract(TurnoInizio).TotalHours <> OreLav Then
                        ' A shift without a break whose length differs from OreLav gets an exit at
                        ' start plus OreLav; an 08:00–16:00 shift with OreLav 6 gets an exit at
                        ' 14:00. This can also go past the shift end when OreLav is larger.
                        MyDateTime = TurnoInizio.AddHours(OreLav)
                        If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, MyDateTime, MyDateTime, FunzioniHR.TipoTimbratura.Uscita, FunzioniHR.OrigineTimbratura.Manuale, "", Osservazioni, Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_INIZIO TURNO")
                        FineOrario = MyDateTime
                    Else
                        ' Equal length uses TurnoFine directly, which already carries any next-day
                        ' roll-over.
                        If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, TurnoFine, TurnoFine, FunzioniHR.TipoTimbratura.Uscita, FunzioniHR.OrigineTimbratura.Manuale, "", Osservazioni, Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_USCITA")
                        ' FineOrario marks the last exit. It is used below as the end of the
                        ' interval for the leftover justifications.
                        FineOrario = TurnoFine
                    End If
                End If
                ' effettua calcolo effettivi
                ' GENERALE: CALCOLO EFFETTIVI PRIMA POI CALIBRO: CI SARà POI NECESSITA' DI RIFARE IL CALCOLO PER RECUPERARE GLI EFFETTIVI
                If Not Me.CalcolaEffettivi(DBData, DBDataTran, DBDataRead, myGiorno, myGiorno, PARAMETRO_MIN, Dipendente, Nothing, False, True) Then Throw New Exception("er_CalcolaEffettivi_" & myGiorno)
                ' 2. INSERISCO SFORI (straordinari o assenze che vanno giustificate)
                Dim dtListaTimbrEff As ArrayList = Me.RecuperaListaTimbrEff(DBData, DBDataTran, Giorno, Giorno, Dipendente, FunzioniHR.RisultatoPresenza.Sforo)
                ' This list is read through the writing connection and transaction, where the
                ' records just produced by CalcolaEffettivi were written. Only records flagged as
                ' overflow are requested.
                If dtListaTimbrEff Is Nothing Then Throw New Exception("er_RecuperaListaTimbrEff_" & Giorno & "_" & Dipendente)
                Dim Diff As Decimal = 0
                ' Each overflow record consumes at most one justification code of its matching
                ' type, either overtime or absence.
                For Each r As FunzioniHR.TimbrEff In dtListaTimbrEff
                    Select Case r.TipoSforo
                        Case TipoSforo.Straordinario
                            ' VERIFICO SE HO STRAORDINARI DA SFORI (OPERO SOLO CON STRAORDINARI)
                            ' Cerco ANCHE NEGLI INCREMENTI/INSERIMENTI DI STRAORDINARI
                            If DizGiustificativi.ContainsKey(FunzioniHR.TipoGiust.Straordinari) Then
                                For Each k As KeyValuePair(Of String, Decimal) In DizGiustificativi(FunzioniHR.TipoGiust.Straordinari)
                                    ' devo verificare tutti i suoi elementi (giorno per giorno) per eventualmente spalmare su più giorni
                                    Dim OreStraord As Integer = 0
                                    ' Minutes are the smaller of the justification balance and the
                                    ' overflow hours. A balance of 2.5 h against an overflow of
                                    ' 1.25 h gives 75 minutes. On equality the balance is used.
                                    If k.Value > r.Ore Then OreStraord = CInt(r.Ore * 60) Else OreStraord = k.Value * 60
                                    If OreStraord > 0 Then
                                        ' Overtime is rounded down to a multiple of PARAMETRO_MIN,
                                        ' so 75 minutes with a step of 30 becomes 60. A result of
                                        ' zero is still inserted at this point, because the
                                        ' positivity check comes before the rounding.
                                        OreStraord = Math.Floor(OreStraord / PARAMETRO_MIN) * PARAMETRO_MIN
                                        ' inserisco il giustificatvo con tipo collegato
                                        Dim idGiust As Integer = Me.InserisciGiustificativo(DBData, DBDataTran, Dipendente, Giorno, r.DataInizio, r.DataFine, k.Key, "", OreStraord, FunzioniHR.OrigineGiustif.Timbrature, False, FunzioniHR.Approvazione.Approvata, Login.Utente, Date.Now)
                                        ' Only a positive id counts as a successful insert.
                                        If idGiust <= 0 Then Throw New Exception("er_InserisciGiustificativo_" & k.Key)
                                        ' lego timbratura di riferimento a giustificativo
                                        If Not Me.LegaGiustificativoATimbratura(DBData, DBDataTran, r.Chiave, idGiust, False) Then Throw New Exception("er_LegaGiustificativoATimbratura_" & r.Chiave)
                                        ' The used hours are subtracted from DizGiust, which is
                                        ' the caller's own dictionary, so the reduction is visible
                                        ' after the call. A balance of 2.5 h minus 1 h leaves 1.5
                                        ' h; a balance of zero or less removes the code.
                                        If k.Value - OreStraord / 60D <= 0 Then DizGiust(FunzioniHR.TipoGiust.Straordinari).Remove(k.Key) Else DizGiust(FunzioniHR.TipoGiust.Straordinari)(k.Key) = k.Value - OreStraord / 60D
                                        ' Stops after the first code with positive minutes, so one
                                        ' overflow record is never split across several codes.
                                        Exit For
                                    End If
                                Next
                                ' From here on DizGiustificativi refers to DizGiust itself, so the
                                ' next overflow record sees the reduced balances and not the
                                ' original copy.
                                DizGiustificativi = DizGiust
                            End If
                        ' Absences follow the same steps as overtime, except for the rounding
                        ' direction.
                        Case TipoSforo.Assenza
                            ' VERIFICO SE HO ASSENZE DA SFORI
                            If DizGiustificativi.ContainsKey(FunzioniHR.TipoGiust.Assenze) Then
                                For Each k As KeyValuePair(Of String, Decimal) In DizGiustificativi(FunzioniHR.TipoGiust.Assenze)
                                    ' devo verificare tutti i suoi elementi (giorno per giorno) per eventualmente spalmare su più giorni
                                    Dim OreAss As Integer = 0
                                    ' Minutes for the absence: the smaller of the remaining
                                    ' balance and the overflow hours.
                                    If k.Value > r.Ore Then OreAss = CInt(r.Ore * 60) Else OreAss = k.Value * 60
                                    If OreAss > 0 Then
                                        ' Absence minutes are rounded up: 75 minutes with a step
                                        ' of 30 becomes 90. The balance can therefore drop by more
                                        ' than the raw overflow.
                                        OreAss = Math.Ceiling(OreAss / PARAMETRO_MIN) * PARAMETRO_MIN
                                        ' inserisco il giustificatvo con tipo collegato
                                        Dim idGiust As Integer = Me.InserisciGiustificativo(DBData, DBDataTran, Dipendente, Giorno, r.DataInizio, r.DataFine, k.Key, "", OreAss, FunzioniHR.OrigineGiustif.Timbrature, False, FunzioniHR.Approvazione.Approvata, Login.Utente, Date.Now)
                                        If idGiust <= 0 Then Throw New Exception("er_InserisciGiustificativo_" & k.Key)
                                        ' lego timbratura di riferimento a giustificativo
                                        If Not Me.LegaGiustificativoATimbratura(DBData, DBDataTran, r.Chiave, idGiust, False) Then Throw New Exception("er_LegaGiustificativoATimbratura_" & r.Chiave)
                                        ' aggiorno DIZ
                                        If k.Value - OreAss / 60D <= 0 Then DizGiust(FunzioniHR.TipoGiust.Assenze).Remove(k.Key) Else DizGiust(FunzioniHR.TipoGiust.Assenze)(k.Key) = k.Value - OreAss / 60D
                                        ' As with overtime, only the first code with positive
                                        ' minutes covers this absence record.
                                        Exit For
                                    End If
                                Next
                                ' Balances reduced here carry over to the following overflow
                                ' records.
                                DizGiustificativi = DizGiust
                            End If
                    End Select
                Next
                ' gestione dei giustificativi rimanenti dell'utente: gli sfori sono già stati gestiti sopra
                ' GIUSTIFICATIVO INGRESSO/FINE TURNO  ASSOCIATO A ORE LAVORATE
                For Each kvpTipoGiust As KeyValuePair(Of TipoGiust, Dictionary(Of String, Decimal)) In DizGiust
                    ' Whatever remains in DizGiust after the overflow matching is inserted as
                    ' calendar-origin justifications. They span from the shift start to FineOrario
                    ' and are not linked to any clock record.
                    If kvpTipoGiust.Value.Count > 0 Then
                        For Each kvpGiust As KeyValuePair(Of String, Decimal) In kvpTipoGiust.Value
                            Dim Ore As Integer = 0
                            Select Case kvpTipoGiust.Key
                                Case TipoGiust.Straordinari
                                    ' Remaining overtime is rounded down and remaining absence
                                    ' rounded up to PARAMETRO_MIN; other types keep their raw
                                    ' minute count.
                                    Ore = kvpGiust.Value * 60
                                    Ore = Math.Floor(Ore / PARAMETRO_MIN) * PARAMETRO_MIN
                                Case TipoGiust.Assenze
                                    Ore = kvpGiust.Value * 60
                                    Ore = Math.Ceiling(Ore / PARAMETRO_MIN) * PARAMETRO_MIN
                                Case Else
                                    Ore = kvpGiust.Value * 60
                            End Select
                            ' Any failed insert aborts the rebuild through the shared Catch.
                            If Not Me.InserisciGiustificativo(DBData, DBDataTran, Dipendente, Giorno, TurnoInizio, FineOrario, kvpGiust.Key, "", Ore, FunzioniHR.OrigineGiustif.Calendario,
                                                               False, FunzioniHR.Approvazione.Approvata, Login.Utente, Date.Now) > 0 Then Throw New Exception("er_InserisciGiustificativo")
                        Next
                    End If
                Next
            Else
                ' Without a shift, punches are written only when a start time was supplied;
                ' Nothing here compares as DateTime.MinValue. Without one, the day ends up with no
                ' punches, only the deletions above and the recap.
                If DataOraInizio <> Nothing Then
                    ' INSERISCO TIMBRATURE X LAVORO NOTTURNO E DI PRIMO INSERIMENTO, SENZA TURNO DEFINITO
                    If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, DataOraInizio, DataOraInizio, FunzioniHR.TipoTimbratura.Entrata, FunzioniHR.OrigineTimbratura.Manuale, "", Osservazioni, Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_ENTRATA")
                    ' 2. inserisco l'ora di uscita basandomi sulle ore specificate in ingresso
                    Dim OraUscita As Date = DataOraInizio.AddHours(OreLav)
                    ' The exit is the start plus OreLav, so a 22:00 start with 8 hours ends at
                    ' 06:00 the next day.
                    If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, OraUscita, OraUscita, FunzioniHR.TipoTimbratura.Uscita, FunzioniHR.OrigineTimbratura.Manuale, "", Osservazioni, Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_USCITA")
                    ' 3. RICALCOLO EFFETTIVI
                    ' effettua calcolo effettivi
                    If Not Me.CalcolaEffettivi(DBData, DBDataTran, DBDataRead, myGiorno, myGiorno, PARAMETRO_MIN, Dipendente, Nothing, False, True) Then Throw New Exception("er_CalcolaEffettivi_" & myGiorno)

                    ' MyStart and MyEnd chain the overtime intervals one after another from the
                    ' start time. Codes of 90 and 60 minutes starting at 22:00 give 22:00–23:30
                    ' and 23:30–00:30.
                    Dim MyStart As DateTime = DataOraInizio
                    Dim MyEnd As DateTime = DataOraInizio
                    ' 4. GIUSTIFICATIVI
                    ' 4.A GESTIONI FIXED
                    Dim dtListaTimbrEff As ArrayList = Me.RecuperaListaTimbrEff(DBData, DBDataTran, Giorno, Giorno, Dipendente, FunzioniHR.RisultatoPresenza.Sforo)
                    If dtListaTimbrEff Is Nothing Then Throw New Exception("er_RecuperaListaTimbrEff_" & Giorno & "_" & Dipendente)
                    Dim TimbrReference As TimbrEff = Nothing
                    ' Only the first overflow record is used as the clock record that a
                    ' justification can be linked to.
                    If dtListaTimbrEff.Count > 0 Then TimbrReference = dtListaTimbrEff(0)
                    Dim OreStraord As Integer = 0
                    ' When overflow records exist, the first inserted overtime justification gets
                    ' Timbrature origin and is linked to that record. Every later one gets
                    ' Calendario origin, because isWorkNight is cleared after the link.
                    Dim isWorkNight As Boolean = dtListaTimbrEff.Count > 0
                    Dim OrigineGiustif As FunzioniHR.OrigineGiustif = FunzioniHR.OrigineGiustif.Timbrature
                    If DizGiustificativi.ContainsKey(FunzioniHR.TipoGiust.Straordinari) Then
                        For Each k As KeyValuePair(Of String, Decimal) In DizGiustificativi(FunzioniHR.TipoGiust.Straordinari)
                            ' devo verificare tutti i suoi elementi (giorno per giorno) per eventualmente spalmare su più giorni
                            OreStraord = k.Value * 60
                            If OreStraord > 0 Then
                                ' Rounded down to PARAMETRO_MIN, as in the shift branch. Unlike
                                ' that branch, the full balance is used here and DizGiust is left
                                ' unchanged.
                                OreStraord = Math.Floor(OreStraord / PARAMETRO_MIN) * PARAMETRO_MIN
                                MyEnd = MyStart.AddMinutes(OreStraord)
                                If Not isWorkNight Then OrigineGiustif = FunzioniHR.OrigineGiustif.Calendario
                                Dim myID As Integer = Me.InserisciGiustificativo(DBData, DBDataTran, Dipendente, Giorno, MyStart, MyEnd, k.Key, "", OreStraord, OrigineGiustif, False, FunzioniHR.Approvazione.Approvata, Login.Utente, Date.Now)
                                If myID <= 0 Then Throw New Exception("er_InserisciGiustificativo_" & k.Key)
                                If isWorkNight Then
                                    ' lego timbratura di riferimento a giustificativo
                                    If Not Me.LegaGiustificativoATimbratura(DBData, DBDataTran, TimbrReference.Chiave, myID, False) Then Throw New Exception("er_LegaGiustificativoATimbratura_" & TimbrReference.Chiave)
                                    isWorkNight = False
                                End If
                                ' The next overtime interval starts where this one ended.
                                MyStart = MyEnd
                            End If
                        Next
                    End If
                End If
            End If
            ' effettua calcolo del recap
            If Not Me.CalcolaRecap(DBData, DBDataTran, DBDataRead, myGiorno, myGiorno, PARAMETRO_MIN, Dipendente, New Hashtable) Then Throw New Exception("er_CalcolaRecap_" & myGiorno & "_" & Dipendente)
            ' Reached only after punches, justifications and the recap have all succeeded.
            Return True
        Catch ex As Exception
            ' Every failure above ends here and is logged. No rollback is issued in this method,
            ' so the transaction is left as it stands.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " GESTIONE SQUADRE "

    ''' <summary>
    ''' Copies the columns of the row at the enumerator's current position into a new Squadra, so
    ''' the caller must already have advanced with MoveNext. Any failed column read or conversion is
    ''' logged and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaSquadra(ByVal RigheDati As System.Collections.IEnumerator) As Squadra
        Dim Item As New Squadra
        Try
            Item.Codice = RigheDati.Current("CODICE")
            Item.Descrizione = RigheDati.Current("DESCRIZIONE")
            Item.CompilaConTurno = RigheDati.Current("COMPILACONTURNO")
            Item.CompilaDirigenza = RigheDati.Current("COMPILADIRIGENZA")
            Item.TipoCalcolo = RigheDati.Current("TIPOCALCOLO")
            Item.OreMaxGG = RigheDati.Current("OREMAXGG")
            Item.LimiteHHStr = RigheDati.Current("LIMITEHHSTR")
            Item.GiustLimiteStr = RigheDati.Current("GIUSTLIMITESTR")
            Item.AllineaConAssStr = RigheDati.Current("ALLINEACONASSSTR")


            Return Item
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString for a single lookup. The Finally block
    ''' closes it even when the inner call or Open throws.
    ''' </summary>
    Function RecuperaSquadra(ByVal Codice As String, ByVal filtraStato As Boolean) As Squadra
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString : DBData.Open()
            Dim RetValue As Squadra = RecuperaSquadra(DBData, Nothing, Codice, filtraStato)
            DBData.Close()
            Return RetValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Function RecuperaSquadra(ByRef DBData As OdbcConnection, ByVal Codice As String, ByVal filtraStato As Boolean) As Squadra
        Try
            Return RecuperaSquadra(DBData, Nothing, Codice, filtraStato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up rows for the current company or with no company set, optionally limited to rows
    ''' with a blank status. The code is trimmed and passed through ValidateString before being
    ''' placed in the SQL text.
    ''' </summary>
    Function RecuperaSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal filtraStato As Boolean) As Squadra
        Try
            Dim Query As String = "SELECT * FROM an_hr_squadre WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            If filtraStato Then
                Query = Query & " AND (STATO IS NULL OR STATO = '') "
            End If
            Query = Query & " AND CODICE = '" & Utility.ValidateString(CStr(Codice & "").Trim, MatchType.Exact) & "'"

            Dim RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Query, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Query)
            Dim Item As New Squadra
            ' If several rows match, the last one read overwrites the earlier ones. If none match,
            ' the method returns an empty Squadra rather than Nothing; Nothing signals only an
            ' error.
            While RigheDati.MoveNext
                Item = RiempiStrutturaSquadra(RigheDati)
            End While
            Return Item
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as the single-record overload: its own connection, closed in
    ''' Finally.
    ''' </summary>
    Function RecuperaListaSquadre() As System.Collections.ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString : DBData.Open()
            Dim ret As ArrayList = RecuperaListaSquadre(DBData, Nothing)
            DBData.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and passes Nothing as the transaction.
    ''' </summary>
    Function RecuperaListaSquadre(ByRef DBData As OdbcConnection) As System.Collections.ArrayList
        Try
            Return RecuperaListaSquadre(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
