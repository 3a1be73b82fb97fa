' Writes justification entries for one employee by turning a requested date range, hour range and
' minute value into one or more InserisciGiustificativo calls on the caller's transaction.
' Employee, justification and shift data are read through the separate read connection, and each
' distinct shift is loaded once per call into a cache keyed by its trimmed code. Each day's shift
' is rebuilt as real start, break and end times, including night shifts that cross midnight.
' Requested times are then clipped to those times or split around the break.
' CompensaAssenzeStraordinari opens its own connections and transaction around the overload that
' takes connections, and commits or rolls back depending on its result.
Imports TelnoVan.Extensions

Partial Public Class FunzioniHR

#Region "Modulo Presenze"

    ''' <summary>
    ''' Writes go through DBData and DBDataTran and lookups through DBDataRead, so the caller owns
    ''' the transaction and its commit. Any lookup or insert failure is thrown inside, caught at the
    ''' end, logged, and reported as False. The method makes no attempt to undo inserts it has
    ''' already issued.
    ''' </summary>
    Public Function InserisciNuovoGiustificativoDaCalendario(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal Dipendente As String, ByVal Giustif As String, ByVal DataInizio As DateTime, ByVal DataFine As DateTime, ByVal OraDa As TimeSpan, ByVal OraA As TimeSpan, ByVal ValInMM As Integer, ByVal Nota As String, ByVal StatoApprovazione As Approvazione, ByVal UtenteApprovazione As String, ByVal DataApprovazione As Date, Optional Origine As OrigineGiustif = OrigineGiustif.Calendario) As Boolean

        Try

            ' These start as Nothing, which for DateTime is DateTime.MinValue. The break-splitting
            ' code compares against that value to mean "no start or end found".
            Dim OraDaIG As DateTime = Nothing
            Dim OraAIG As DateTime = Nothing
            Dim CalTurno As CalendarioTurni = Nothing
            ' An empty employee code is treated as "employee not found". The exception is caught
            ' below, so the method returns False.
            Dim AccessoDip As DatiControlloAccessi = RecuperaDatiControlloAccesso(DBDataRead, Dipendente)
            If If(AccessoDip.CodDipendente, "").Trim() = "" Then
                Throw New Exception("er_RecuperaDatiControlloAccesso_" & Dipendente)
            End If
            ' The justification record supplies GiorniSenzaTurno, which decides whether a day with
            ' no scheduled shift still gets a zero-minute entry.
            Dim AnagGiust As AnagraficaGiustif = RecuperaAnagraficaGiustif(DBDataRead, If(Giustif, "").Trim())
            If If(AnagGiust.Codice, "").Trim() = "" Then
                Throw New Exception("er_RecuperaAnagraficaGiustif_" & If(Giustif, "").Trim())
            End If
            ' Cache of shift definitions keyed by trimmed shift code, so repeated days on the same
            ' shift query RecuperaTurno only once per call.
            Dim ListaOreTurni As New Hashtable
            Dim Turno As Turno = Nothing

            Dim OraInizioTurnoGG As DateTime = Nothing
            Dim OraInizioPausaGG As DateTime = Nothing
            Dim OraFinePausaGG As DateTime = Nothing
            Dim OraFineTurnoGG As DateTime = Nothing
            Dim DataCorrente As DateTime = Nothing
            ' Midnight of the start date; it is the day being processed and moves forward or
            ' backward as the loops advance.
            Dim DataGiorno As New DateTime(DataInizio.Year, DataInizio.Month, DataInizio.Day)

            ' Captured before ValInMM is reassigned anywhere below. Later per-day recalculations
            ' therefore still count as "not supplied" when the caller passed 0.
            Dim ValInMMPresenteInputDB As Boolean = (ValInMM <> 0)

            'Inserimento giustificativi per uscite ad intervalli
            If Date.Compare(DataInizio, DataFine) = 0 AndAlso OraDa <> OraA Then
                ' Searches backward from the request date for the shift that actually overlaps the
                ' requested hours. Example: a night shift 22:00–06:00 starts each day, and the
                ' request is on day D from 02:00 to 04:00. On D the clipped range is 22:00 D to
                ' 04:00 D, which is empty, so the previous day is tried. On D-1 the range clips to
                ' 02:00–04:00 of D and 120 minutes are written.
                If Origine = OrigineGiustif.RichiestePermessi Then
                    Dim TurnoTrovato As Boolean = False
                    ' The loop ends only once an entry is written or the day being examined has no
                    ' shift code.
                    While TurnoTrovato = False

                        ' Each pass looks up the calendar for DataGiorno, which the branches below
                        ' may move one day back.
                        CalTurno = RecuperaCalendarioTurno(DBDataRead, DataGiorno.Year, DataGiorno.ToString("yyyyMMdd"), AccessoDip.Squadra, Dipendente)

                        ' A blank shift code means no shift is scheduled that day; that case is
                        ' handled by the outer Else.
                        If If(CalTurno.CodiceTurno, "").Trim() <> "" Then
                            If ListaOreTurni.ContainsKey(If(CalTurno.CodiceTurno, "").Trim) Then
                                Turno = ListaOreTurni(If(CalTurno.CodiceTurno, "").Trim)
                            Else
                                Turno = RecuperaTurno(DBDataRead, If(CalTurno.CodiceTurno, "").Trim, False)
                                ' An unknown shift code stops the whole call; the exception
                                ' becomes a False return.
                                If If(Turno.Codice, "").Trim() = "" Then
                                    Throw New Exception("er_RecuperaTurno_" & If(CalTurno.CodiceTurno, "").Trim)
                                End If
                                ListaOreTurni.Add(If(CalTurno.CodiceTurno, "").Trim, Turno)
                            End If

                            DataCorrente = DataGiorno
                            ' The shift start is always placed on the processed day.
                            OraInizioTurnoGG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, Turno.OraInizioTurno.Hours, Turno.OraInizioTurno.Minutes, Turno.OraInizioTurno.Seconds)
                            ' An end time earlier than the start marks a shift that crosses
                            ' midnight. For 22:00–06:00 the end becomes 06:00 of the next day.
                            If Turno.OraFineTurno < Turno.OraInizioTurno Then
                                DataCorrente = DataCorrente.AddDays(1)
                            End If
                            OraFineTurnoGG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, Turno.OraFineTurno.Hours, Turno.OraFineTurno.Minutes, Turno.OraFineTurno.Seconds)

                            ' Equal break start and end means the shift has no break.
                            If Turno.OraInizioPausa <> Turno.OraFinePausa Then
                                DataCorrente = DataGiorno
                                ' A break starting earlier in the clock than the shift start
                                ' belongs to the next calendar day. For a 22:00 shift, a 02:00
                                ' break is placed on the next day.
                                If Turno.OraInizioPausa < Turno.OraInizioTurno Then
                                    DataCorrente = DataCorrente.AddDays(1)
                                End If
                                OraInizioPausaGG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, Turno.OraInizioPausa.Hours, Turno.OraInizioPausa.Minutes, Turno.OraInizioPausa.Seconds)

                                DataCorrente = DataGiorno
                                ' The break end moves to the next day when it wraps past midnight
                                ' relative to the break start or lies before the shift start.
                                ' Example: break 23:30–00:30 gets its end on the next day.
                                If Turno.OraFinePausa < Turno.OraInizioPausa OrElse Turno.OraFinePausa < Turno.OraInizioTurno Then
                                    DataCorrente = DataCorrente.AddDays(1)
                                End If
                                OraFinePausaGG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, Turno.OraFinePausa.Hours, Turno.OraFinePausa.Minutes, Turno.OraFinePausa.Seconds)
                            Else
                                ' Both set to MinValue so that the equality-and-MinValue test
                                ' below recognises a shift without a break.
                                OraInizioPausaGG = Nothing
                                OraFinePausaGG = Nothing
                            End If

                            DataCorrente = DataGiorno
                            ' The requested hours are always anchored to DataInizio's date, even
                            ' when DataGiorno has moved to an earlier day.
                            Dim OraDaRich As New Date(DataInizio.Year, DataInizio.Month, DataInizio.Day, OraDa.Hours, OraDa.Minutes, OraDa.Seconds)
                            Dim OraARich As New Date(DataInizio.Year, DataInizio.Month, DataInizio.Day, OraA.Hours, OraA.Minutes, OraA.Seconds)
                            ' No-break shift: the request is simply intersected with the shift.
                            If Date.Compare(OraInizioPausaGG, OraFinePausaGG) = 0 AndAlso Date.Compare(OraInizioPausaGG, Nothing) = 0 Then
                                ' Latest start and earliest end give the intersection. Shift
                                ' 08:00–17:00 and request 07:00–10:00 give 08:00–10:00, which is
                                ' 120 minutes when ValInMM was not supplied.
                                OraDaIG = If(OraInizioTurnoGG > OraDaRich, OraInizioTurnoGG, OraDaRich)
                                OraAIG = If(OraFineTurnoGG < OraARich, OraFineTurnoGG, OraARich)
                                ' An empty or inverted intersection means this shift does not
                                ' cover the request.
                                If OraDaIG < OraAIG Then
                                    If Not ValInMMPresenteInputDB Then
                                        ValInMM = OraAIG.Subtract(OraDaIG).TotalMinutes
                                    End If
                                    ' Here the entry is dated with DataInizio. The break branch
                                    ' below passes the shift start through the ToInt extension
                                    ' instead.
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataInizio, OraDaIG, OraAIG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                                    Else
                                        TurnoTrovato = True
                                    End If
                                Else
                                    ' No overlap with this shift, so the previous day is tried
                                    ' on the next pass.
                                    DataGiorno = DataGiorno.AddDays(-1)
                                End If
                            Else
                                ' Clips the request start against the shift segments. A start
                                ' before the shift with an end inside it moves to the shift start.
                                ' A start inside the break moves to the break end when the request
                                ' runs past the break.
                                If OraDaRich < OraInizioTurnoGG AndAlso OraARich > OraInizioTurnoGG Then
                                    OraDaIG = OraInizioTurnoGG
                                ElseIf OraDaRich >= OraInizioTurnoGG AndAlso OraDaRich < OraInizioPausaGG Then
                                    OraDaIG = OraDaRich
                                ElseIf OraDaRich >= OraInizioPausaGG AndAlso OraDaRich < OraFinePausaGG Then
                                    ' A request lying entirely inside the break leaves the start
                                    ' unassigned by this pass.
                                    If OraARich >= OraInizioPausaGG AndAlso OraARich < OraFinePausaGG Then
                                    ElseIf OraARich > OraFinePausaGG Then
                                        OraDaIG = OraFinePausaGG
                                    End If
                                ElseIf OraDaRich >= OraFinePausaGG AndAlso OraDaRich < OraFineTurnoGG Then
                                    OraDaIG = OraDaRich
                                End If
                                ' Clips the request end. An end inside the break is pulled back to
                                ' the break start, and an end past the shift end is cut to the
                                ' shift end.
                                If OraARich >= OraInizioTurnoGG AndAlso OraARich < OraInizioPausaGG Then
                                    OraAIG = OraARich
                                ElseIf OraARich >= OraInizioPausaGG AndAlso OraARich < OraFinePausaGG Then
                                    OraAIG = OraInizioPausaGG
                                ElseIf OraARich >= OraFinePausaGG AndAlso OraARich < OraFineTurnoGG Then
                                    OraAIG = OraARich
                                ElseIf OraARich >= OraFineTurnoGG Then
                                    OraAIG = OraFineTurnoGG
                                End If
                                ' Equal start and end means nothing remains to write once clipping
                                ' is done.
                                If Date.Compare(OraDaIG, OraAIG) <> 0 Then
                                    ' An end was found but no start, so the request cannot be
                                    ' placed. The exception carries the request times for the log.
                                    If Date.Compare(OraDaIG, Nothing) = 0 Then
                                        Throw New Exception("er_CalcoloOrarioIG_" & DataCorrente & " RICH: " & OraDaRich & " - " & OraARich)
                                    End If
                                    ' True when the clipped range contains the break start or the
                                    ' break end. Example: shift 08:00–17:00, break 12:00–13:00,
                                    ' request 11:00–15:00. This gives two entries, 11:00–12:00 (60
                                    ' minutes) and 13:00–15:00 (120 minutes).
                                    If (OraDaIG <= OraInizioPausaGG AndAlso OraInizioPausaGG < OraAIG) OrElse (OraDaIG < OraFinePausaGG AndAlso OraFinePausaGG <= OraAIG) Then
                                        ' Skipped when the range begins exactly at the break
                                        ' start, since the piece before the break would be empty.
                                        ' ValInMM is overwritten with the piece's minutes even if
                                        ' the caller supplied a value.
                                        If Date.Compare(OraDaIG, OraInizioPausaGG) <> 0 Then
                                            ValInMM = OraInizioPausaGG.Subtract(OraDaIG).TotalMinutes
                                            If InserisciGiustificativo(DBData, DBDataTran, Dipendente, OraInizioTurnoGG.ToInt(), OraDaIG, OraInizioPausaGG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                                Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                                            Else
                                                TurnoTrovato = True
                                            End If
                                        End If
                                        ' Skipped when the range ends exactly at the break end,
                                        ' since the piece after the break would be empty.
                                        If Date.Compare(OraFinePausaGG, OraAIG) <> 0 Then
                                            ValInMM = OraAIG.Subtract(OraFinePausaGG).TotalMinutes
                                            If InserisciGiustificativo(DBData, DBDataTran, Dipendente, OraInizioTurnoGG.ToInt(), OraFinePausaGG, OraAIG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                                Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                                            Else
                                                TurnoTrovato = True
                                            End If
                                        End If
                                    Else
                                        ' Range fully on one side of the break: one entry. The
                                        ' computed minutes are used only when the caller passed 0.
                                        If Not ValInMMPresenteInputDB Then
                                            ValInMM = OraAIG.Subtract(OraDaIG).TotalMinutes
                                        End If
                                        If InserisciGiustificativo(DBData, DBDataTran, Dipendente, OraInizioTurnoGG.ToInt(), OraDaIG, OraAIG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                            Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                                        Else
                                            TurnoTrovato = True
                                        End If
                                    End If
                                Else
                                    ' The day moves back only when no start was found. A non-empty
                                    ' clip that still equals its end leaves DataGiorno unchanged
                                    ' for the next pass.
                                    If Date.Compare(OraDaIG, Nothing) = 0 Then
                                        DataGiorno = DataGiorno.AddDays(-1)
                                    End If
                                End If
                            End If
                        Else
                            ' No shift on this day. When the justification allows shiftless days,
                            ' a zero-minute entry is written with DataGiorno as date, start and
                            ' end, and the search stops.
                            If AnagGiust.GiorniSenzaTurno Then
                                If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, DataGiorno, DataGiorno, Giustif, Nota, 0, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                    Throw New Exception("er_InserisciGiustificativo_NoTurno_" & Dipendente & "_" & DataGiorno)
                                Else
                                    TurnoTrovato = True
                                End If
                            Else
                                ' Shiftless day without that permission: the search stops and
                                ' nothing is written.
                                TurnoTrovato = True
                            End If
                        End If
                    End While
                Else
                    ' Other origins on a single date consult the calendar only to see whether any
                    ' shift exists. The requested hours are then written as given, with no
                    ' clipping to shift or break.
                    CalTurno = RecuperaCalendarioTurno(DBDataRead, DataGiorno.Year, DataGiorno.ToString("yyyyMMdd"), AccessoDip.Squadra, Dipendente)

                    If If(CalTurno.CodiceTurno, "").Trim() <> "" Then
                        DataCorrente = DataGiorno
                        OraDaIG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, OraDa.Hours, OraDa.Minutes, OraDa.Seconds)
                        OraAIG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, OraA.Hours, OraA.Minutes, OraA.Seconds)
                        If Not ValInMMPresenteInputDB Then
                            ValInMM = OraAIG.Subtract(OraDaIG).TotalMinutes
                        End If
                        If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataInizio, OraDaIG, OraAIG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                            Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                        End If
                    ElseIf AnagGiust.GiorniSenzaTurno Then
                        ' No shift and shiftless days allowed: a zero-minute entry for the day. If
                        ' neither case applies, nothing is written and the method still returns
                        ' True.
                        If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, DataGiorno, DataGiorno, Giustif, Nota, 0, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                            Throw New Exception("er_InserisciGiustificativo_NoTurno_" & Dipendente & "_" & DataGiorno)
                        End If
                    End If
                End If
            Else
                ' Visits every day from the start date up to DataFine, both included. Each day is
                ' handled independently, with shifts reused from the cache.
                While DataGiorno <= DataFine
                    CalTurno = RecuperaCalendarioTurno(DBDataRead, DataGiorno.Year, DataGiorno.ToString("yyyyMMdd"), AccessoDip.Squadra, Dipendente)

                    ' Same cached shift lookup as in the backward search.
                    If If(CalTurno.CodiceTurno, "").Trim() <> "" Then
                        If ListaOreTurni.ContainsKey(If(CalTurno.CodiceTurno, "").Trim) Then
                            Turno = ListaOreTurni(If(CalTurno.CodiceTurno, "").Trim)
                        Else
                            Turno = RecuperaTurno(DBDataRead, If(CalTurno.CodiceTurno, "").Trim, False)
                            If If(Turno.Codice, "").Trim() = "" Then
                                Throw New Exception("er_RecuperaTurno_" & If(CalTurno.CodiceTurno, "").Trim)
                            End If
                            ListaOreTurni.Add(If(CalTurno.CodiceTurno, "").Trim, Turno)
                        End If
                        ' Shift, break and midnight-crossing times are rebuilt for each day
                        ' exactly as in the single-date search.
                        DataCorrente = DataGiorno
                        OraInizioTurnoGG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, Turno.OraInizioTurno.Hours, Turno.OraInizioTurno.Minutes, Turno.OraInizioTurno.Seconds)
                        If Turno.OraFineTurno < Turno.OraInizioTurno Then
                            DataCorrente = DataCorrente.AddDays(1)
                        End If
                        OraFineTurnoGG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, Turno.OraFineTurno.Hours, Turno.OraFineTurno.Minutes, Turno.OraFineTurno.Seconds)

                        If Turno.OraInizioPausa <> Turno.OraFinePausa Then
                            DataCorrente = DataGiorno
                            If Turno.OraInizioPausa < Turno.OraInizioTurno Then
                                DataCorrente = DataCorrente.AddDays(1)
                            End If
                            OraInizioPausaGG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, Turno.OraInizioPausa.Hours, Turno.OraInizioPausa.Minutes, Turno.OraInizioPausa.Seconds)

                            DataCorrente = DataGiorno
                            If Turno.OraFinePausa < Turno.OraInizioPausa OrElse Turno.OraFinePausa < Turno.OraInizioTurno Then
                                DataCorrente = DataCorrente.AddDays(1)
                            End If
                            OraFinePausaGG = New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, Turno.OraFinePausa.Hours, Turno.OraFinePausa.Minutes, Turno.OraFinePausa.Seconds)
                        Else
                            OraInizioPausaGG = Nothing
                            OraFinePausaGG = Nothing
                        End If

                        ' Only reachable here when the two dates are equal and OraDa equals OraA,
                        ' that is, a whole-shift request for one day.
                        If Date.Compare(DataInizio, DataFine) = 0 Then
                            If ValInMM > 0 Then
                                ' With positive minutes supplied, a single entry spans the whole
                                ' shift, break included, and carries the caller's minutes
                                ' unchanged.
                                If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataInizio, OraInizioTurnoGG, OraFineTurnoGG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                    Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                                End If
                            Else
                                ' Otherwise a shift with a break gets two entries, before and
                                ' after the break. Example: shift 08:00–17:00 with break
                                ' 12:00–13:00 and ValInMM 0 gives 08:00–12:00 (240 minutes) and
                                ' 13:00–17:00 (240 minutes).
                                If Date.Compare(OraInizioPausaGG, OraFinePausaGG) <> 0 Then
                                    Dim ValInMMUsc1 As Integer = Math.Floor(ValInMM / 2)
                                    Dim ValInMMUsc2 As Integer = ValInMM - ValInMMUsc1
                                    If Not ValInMMPresenteInputDB Then
                                        ' Each half's minutes are replaced by the real segment
                                        ' length whenever the caller's ValInMM was 0.
                                        ValInMMUsc1 = OraInizioPausaGG.Subtract(OraInizioTurnoGG).TotalMinutes
                                    End If
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataInizio, OraInizioTurnoGG, OraInizioPausaGG, Giustif, Nota, ValInMMUsc1, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraInizioTurnoGG & "_" & OraInizioPausaGG)
                                    End If
                                    If Not ValInMMPresenteInputDB Then
                                        ValInMMUsc2 = OraFineTurnoGG.Subtract(OraFinePausaGG).TotalMinutes
                                    End If
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataInizio, OraFinePausaGG, OraFineTurnoGG, Giustif, Nota, ValInMMUsc2, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraFinePausaGG & "_" & OraFineTurnoGG)
                                    End If
                                Else
                                    If Not ValInMMPresenteInputDB Then
                                        ValInMM = OraFineTurnoGG.Subtract(OraInizioTurnoGG).TotalMinutes
                                    End If
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataInizio, OraInizioTurnoGG, OraFineTurnoGG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraInizioTurnoGG & "_" & OraFineTurnoGG)
                                    End If
                                End If
                            End If
                        Else
                            ' Permission requests over several days with an hour range apply the
                            ' same hours to every day, clipped to that day's shift. Unlike the
                            ' single-date path, there is no backward search.
                            If Origine = OrigineGiustif.RichiestePermessi Then
                                If OraDa <> OraA Then
                                    DataCorrente = DataGiorno
                                    Dim OraDaRich As New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, OraDa.Hours, OraDa.Minutes, OraDa.Seconds)
                                    Dim OraARich As New Date(DataCorrente.Year, DataCorrente.Month, DataCorrente.Day, OraA.Hours, OraA.Minutes, OraA.Seconds)
                                    ' No break on this day's shift: intersect the hours with the
                                    ' shift as in the single-date case.
                                    If Date.Compare(OraInizioPausaGG, OraFinePausaGG) = 0 AndAlso Date.Compare(OraInizioPausaGG, Nothing) = 0 Then
                                        OraDaIG = If(OraInizioTurnoGG > OraDaRich, OraInizioTurnoGG, OraDaRich)
                                        OraAIG = If(OraFineTurnoGG < OraARich, OraFineTurnoGG, OraARich)
                                        If Not ValInMMPresenteInputDB Then
                                            ValInMM = OraAIG.Subtract(OraDaIG).TotalMinutes
                                        End If
                                        ' AndAlso means the insert runs only when the intersection
                                        ' is non-empty. A day the request does not overlap is
                                        ' skipped without an error.
                                        If OraDaIG < OraAIG AndAlso InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraDaIG, OraAIG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                            Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                                        End If
                                    Else
                                        ' Reset each day so a start or end computed for an earlier
                                        ' day cannot leak into this day's clipping.
                                        OraDaIG = Nothing
                                        OraAIG = Nothing
                                        If OraDaRich < OraInizioTurnoGG AndAlso OraARich > OraInizioTurnoGG Then
                                            OraDaIG = OraInizioTurnoGG
                                        ElseIf OraDaRich >= OraInizioTurnoGG AndAlso OraDaRich < OraInizioPausaGG Then
                                            OraDaIG = OraDaRich
                                        ElseIf OraDaRich >= OraInizioPausaGG AndAlso OraDaRich < OraFinePausaGG Then
                                            If OraARich >= OraInizioPausaGG AndAlso OraARich < OraFinePausaGG Then
                                            ElseIf OraARich > OraFinePausaGG Then
                                                OraDaIG = OraFinePausaGG
                                            End If
                                        ElseIf OraDaRich >= OraFinePausaGG AndAlso OraDaRich < OraFineTurnoGG Then
                                            OraDaIG = OraDaRich
                                        End If
                                        If OraARich >= OraInizioTurnoGG AndAlso OraARich < OraInizioPausaGG Then
                                            OraAIG = OraARich
                                        ElseIf OraARich >= OraInizioPausaGG AndAlso OraARich < OraFinePausaGG Then
                                            OraAIG = OraInizioPausaGG
                                        ElseIf OraARich >= OraFinePausaGG AndAlso OraARich < OraFineTurnoGG Then
                                            OraAIG = OraARich
                                        ElseIf OraARich >= OraFineTurnoGG Then
                                            OraAIG = OraFineTurnoGG
                                        End If
                                        ' Days where no start was found, or where clipping leaves
                                        ' an empty range, are skipped silently rather than raising
                                        ' an error.
                                        If Date.Compare(OraDaIG, Nothing) <> 0 AndAlso Date.Compare(OraDaIG, OraAIG) <> 0 Then
                                            ' A request crossing the break is written as two
                                            ' entries whose minutes come from each piece, even
                                            ' when the caller supplied ValInMM.
                                            If (OraDaIG <= OraInizioPausaGG AndAlso OraInizioPausaGG < OraAIG) OrElse (OraDaIG < OraFinePausaGG AndAlso OraFinePausaGG <= OraAIG) Then
                                                If Date.Compare(OraDaIG, OraInizioPausaGG) <> 0 Then
                                                    Dim ValInMMUsc1 As Integer = OraInizioPausaGG.Subtract(OraDaIG).TotalMinutes
                                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraDaIG, OraInizioPausaGG, Giustif, Nota, ValInMMUsc1, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                                                    End If
                                                End If
                                                If Date.Compare(OraFinePausaGG, OraAIG) <> 0 Then
                                                    Dim ValInMMUsc2 As Integer = OraAIG.Subtract(OraFinePausaGG).TotalMinutes
                                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraFinePausaGG, OraAIG, Giustif, Nota, ValInMMUsc2, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                                                    End If
                                                End If
                                            Else
                                                ' Range on one side of the break: a single entry.
                                                ' The caller's minutes are kept if they were
                                                ' supplied.
                                                If Not ValInMMPresenteInputDB Then
                                                    ValInMM = OraAIG.Subtract(OraDaIG).TotalMinutes
                                                End If
                                                If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraDaIG, OraAIG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                                    Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraDaIG & "_" & OraAIG)
                                                End If
                                            End If
                                        End If
                                    End If
                                ElseIf Date.Compare(OraInizioPausaGG, OraFinePausaGG) <> 0 Then
                                    ' Caller-supplied minutes are halved, with the odd minute
                                    ' going to the second part. For example, 481 becomes 240 and
                                    ' 241. Both halves are replaced by segment lengths when
                                    ' ValInMM was 0.
                                    Dim ValInMMUsc1 As Integer = Math.Floor(ValInMM / 2)
                                    Dim ValInMMUsc2 As Integer = ValInMM - ValInMMUsc1
                                    If Not ValInMMPresenteInputDB Then
                                        ValInMMUsc1 = OraInizioPausaGG.Subtract(OraInizioTurnoGG).TotalMinutes
                                    End If
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraInizioTurnoGG, OraInizioPausaGG, Giustif, Nota, ValInMMUsc1, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraInizioTurnoGG & "_" & OraInizioPausaGG)
                                    End If
                                    If Not ValInMMPresenteInputDB Then
                                        ValInMMUsc2 = OraFineTurnoGG.Subtract(OraFinePausaGG).TotalMinutes
                                    End If
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraFinePausaGG, OraFineTurnoGG, Giustif, Nota, ValInMMUsc2, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraFinePausaGG & "_" & OraFineTurnoGG)
                                    End If
                                Else
                                    ' A shift without a break gets one entry covering start to
                                    ' end.
                                    If Not ValInMMPresenteInputDB Then
                                        ValInMM = OraFineTurnoGG.Subtract(OraInizioTurnoGG).TotalMinutes
                                    End If
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraInizioTurnoGG, OraFineTurnoGG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraInizioTurnoGG & "_" & OraFineTurnoGG)
                                    End If
                                End If
                            Else
                                ' Non-permission origins over several days ignore OraDa and OraA
                                ' and cover each day's whole shift, split at the break the same
                                ' way.
                                If Date.Compare(OraInizioPausaGG, OraFinePausaGG) <> 0 Then
                                    Dim ValInMMUsc1 As Integer = Math.Floor(ValInMM / 2)
                                    Dim ValInMMUsc2 As Integer = ValInMM - ValInMMUsc1
                                    If Not ValInMMPresenteInputDB Then
                                        ValInMMUsc1 = OraInizioPausaGG.Subtract(OraInizioTurnoGG).TotalMinutes
                                    End If
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraInizioTurnoGG, OraInizioPausaGG, Giustif, Nota, ValInMMUsc1, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraInizioTurnoGG & "_" & OraInizioPausaGG)
                                    End If
                                    If Not ValInMMPresenteInputDB Then
                                        ValInMMUsc2 = OraFineTurnoGG.Subtract(OraFinePausaGG).TotalMinutes
                                    End If
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraFinePausaGG, OraFineTurnoGG, Giustif, Nota, ValInMMUsc2, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraFinePausaGG & "_" & OraFineTurnoGG)
                                    End If
                                Else
                                    If Not ValInMMPresenteInputDB Then
                                        ValInMM = OraFineTurnoGG.Subtract(OraInizioTurnoGG).TotalMinutes
                                    End If
                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, OraInizioTurnoGG, OraFineTurnoGG, Giustif, Nota, ValInMM, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                        Throw New Exception("er_InserisciGiustificativo_" & Dipendente & "_" & OraInizioTurnoGG & "_" & OraFineTurnoGG)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A day without a shift gets a zero-minute entry only when the
                        ' justification allows shiftless days. Otherwise the day is skipped.
                        If AnagGiust.GiorniSenzaTurno Then
                            If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataGiorno, DataGiorno, DataGiorno, Giustif, Nota, 0, Origine, False, StatoApprovazione, UtenteApprovazione, DataApprovazione) <= 0 Then
                                Throw New Exception("er_InserisciGiustificativo_NoTurno_" & Dipendente & "_" & DataGiorno)
                            End If
                        End If
                    End If

                    ' Advances one day; the loop ends once DataGiorno passes DataFine.
                    DataGiorno = DataGiorno.AddDays(1)
                End While
            End If
            ' Reached only if no lookup or insert threw an exception.
            Return True

        Catch ex As Exception
            ' The transaction is not touched here. Entries already written stay in the caller's
            ' transaction until the caller commits or rolls it back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained entry point that owns its connections and transaction. It commits only when
    ''' the overload reports success and rolls back on False or on any exception.
    ''' </summary>
    Public Function CompensaAssenzeStraordinari(ByVal Dipendente As String, ByVal Data As Integer) As Boolean

        Dim DBRData As New System.Data.Odbc.OdbcConnection
        Dim DBRead As New System.Data.Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing

        Try

            ' Both connections use the same company database string. One carries the transaction
            ' for writes, the other serves reads.
            DBRData.ConnectionString = Login.DBAziendaString
            DBRead.ConnectionString = Login.DBAziendaString
            DBRData.Open()
            DBRead.Open()

            ' The transaction is started only on the write connection. The read connection passed
            ' to the overload is not part of it.
            Tran = DBRData.BeginTransaction()

            ' A False result is turned into an exception so that it reaches the rollback path
            ' below.
            If Not CompensaAssenzeStraordinari(DBRead, DBRData, Tran, Dipendente, Data) Then
                Throw New Exception("er_CompensaAssenzeStraordinari_" & Dipendente & "_" & Data)
            End If

            ' Connections are closed right after the commit. The Finally block then finds them
            ' closed and skips them.
            Tran.Commit()
            DBRData.Close()
            DBRead.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Tran is still Nothing if opening a connection failed before the transaction began,
            ' so a rollback is attempted only when one exists.
            If Tran IsNot Nothing Then
                Tran.Rollback()
            End If
            Return False
        Finally
            ' Closes whichever connection the failing path left open. Connections already closed
            ' on the success path are left as they are.
            If DBRData.State <> ConnectionState.Closed Then
                DBRData.Close()
            End If
            If DBRead.State <> ConnectionState.Closed Then
                DBRead.Close()
            End If
        End Try

    End Function

#End Region

End Class
