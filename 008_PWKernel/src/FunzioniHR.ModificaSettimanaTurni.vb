' Rewrites squad rows in the an_turni_calend shift calendar so that a squad follows a per-weekday
' shift pattern over a date range, optionally rotating through several patterns week by week or
' month by month. ImpostaCalendarioTurni_SQUADRA splits the range into periods and hands each
' period, with its chosen pattern, to the connection-taking ModificaSettimanaTurni_SQUADRA. That
' overload reads each day's calendar, collects which squad lists must shrink, grow or disappear,
' and then runs DELETE, UPDATE and batched INSERT statements inside the caller's transaction. The
' overloads without connections open their own ODBC connections, start a transaction on DBData,
' delegate, and commit or roll back. Progress counters are passed ByRef so that one job monitor
' entry shows done-over-total across every period. Option Strict Off lets yyyyMMdd strings, Int32
' dates and Object hashtable values convert into each other implicitly.
Option Strict Off
Imports System.Data.Odbc
Imports System.Web
Imports System.Globalization

Partial Public Class FunzioniHR

#Region "Turni in Calendario"


    ''' <summary>
    ''' Splits the usable part of DataInizio..DataFine (yyyyMMdd integers) into periods and writes
    ''' each one with a pattern from DictAlt. It reads DictAlt(CurrIDAlt) while CurrIDAlt cycles
    ''' from 0 to Count-1, so the keys must be exactly 0 to Count-1 or the lookup throws and False
    ''' is returned. It works on the caller's connections and transaction and neither commits nor
    ''' rolls back. On False the caller must roll back, because earlier periods may already be
    ''' written.
    ''' </summary>
    Public Function ImpostaCalendarioTurni_SQUADRA(ByRef DBSys As OdbcConnection, _
                                                   ByRef DBData As OdbcConnection, _
                                                   ByRef DBDataTran As OdbcTransaction, _
                                                   ByRef DBDataRead As OdbcConnection, _
                                                   CodSquad As String, _
                                                   DataInizio As Integer, _
                                                   DataFine As Integer, _
                                                   TipoAlternanza As TipoAlternanza, _
                                                   DictAlt As Dictionary(Of Int32, Dictionary(Of DayOfWeek, String)), _
                                                   ChiaveTask As Int32) _
                                             As Boolean

        Try

            Dim PwEng As New FunzioniPegasoWeb(Login)

            ' With Option Strict Off the Integer becomes its digit string before parsing, e.g.
            ' 20240315 gives 15 March 2024. A value that does not fit this format throws
            ' FormatException, which the Catch turns into a False return.
            Dim tDataInizio As Date = Date.ParseExact(DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim tDataFine As Date = Date.ParseExact(DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            Dim tDataRiferimento As Date = New Date(tDataInizio.Year, tDataInizio.Month, tDataInizio.Day)

            'recuper date minime e massime utilizzabili dagli stati mese
            Dim tDataMinimaTotale As Date = Date.MinValue
            Dim tDataMassimaTotale As Date = Date.MinValue

            If Not CalcolaDateUtilizzabiliDaStatiMesi(DBDataRead, Nothing, tDataInizio, tDataFine, tDataMinimaTotale, tDataMassimaTotale) Then
                Throw New Exception("er_CalcolaDateUtilizzabiliDaStatiMesi_" & tDataInizio & "_" & tDataFine)
            End If

            ' When either usable bound is still MinValue, the whole block is skipped and the
            ' method returns True without writing anything.
            If tDataMinimaTotale <> Date.MinValue AndAlso tDataMassimaTotale <> Date.MinValue Then
                tDataRiferimento = New Date(tDataMinimaTotale.Year, tDataMinimaTotale.Month, tDataMinimaTotale.Day)

                ' TotStepCalendDone is passed as CurrDone and TotStepDeleted as TotalDays to every
                ' period call, so progress accumulates over the whole range instead of restarting
                ' for each period.
                Dim TotStepDeleted As Integer = 0
                Dim TotStepCalendDone As Integer = 0

                Dim NewWeek As Boolean = False
                ' CurrWeek and CurrMont hold the week number and the month of the previous day
                ' visited. A boundary is any change in Utility.WeekOfYear or in the month between
                ' two consecutive days.
                Dim CurrWeek As Integer = Utility.WeekOfYear(tDataMinimaTotale)
                Dim CurrMont As Integer = tDataMinimaTotale.Month
                Dim CurrIDAlt As Integer = 0

                ' Start of the period still being accumulated. It moves to the first day of the
                ' next period only after the previous period has been written.
                Dim CurrWeekFirstDay As Date = tDataMinimaTotale

                ' With NoAlternanza the Else branch writes the whole usable range in one call with
                ' DictAlt(0), so key 0 must exist.
                If TipoAlternanza <> TipoAlternanza.NoAlternanza Then

                    ' Days are visited only to find boundaries, and each finished period is
                    ' written in one call. Example, monthly mode from 28 Jan to 3 Feb: on 1 Feb
                    ' the month changes, so 28-31 Jan is written with pattern 0 and 1 Feb becomes
                    ' the period start. The final call then writes 1-3 Feb with pattern 1.
                    While tDataRiferimento <= tDataMassimaTotale

                        NewWeek = False

                        ' Any other alternation value leaves NewWeek False, so no period is
                        ' written inside the loop and the final call covers the whole range with
                        ' pattern 0.
                        Select Case TipoAlternanza
                            Case FunzioniHR.TipoAlternanza.Settimanale
                                NewWeek = (Utility.WeekOfYear(tDataRiferimento) <> CurrWeek)
                            Case FunzioniHR.TipoAlternanza.Mensile
                                NewWeek = (tDataRiferimento.Month <> CurrMont)
                        End Select

                        If NewWeek Then

                            ' The yyyyMMdd strings go into Int32 parameters through implicit
                            ' conversion. The callee narrows this sub-range to usable dates again
                            ' on its own.
                            If Not ModificaSettimanaTurni_SQUADRA(DBSys, _
                                                                  DBData, _
                                                                  DBDataTran, _
                                                                  DBDataRead, _
                                                                  CurrWeekFirstDay.ToString("yyyyMMdd"), _
                                                                  tDataRiferimento.AddDays(-1).ToString("yyyyMMdd"), _
                                                                  CodSquad, _
                                                                  DictAlt(CurrIDAlt), _
                                                                  ChiaveTask, _
                                                                  TotStepCalendDone, _
                                                                  TotStepDeleted) Then
                                Throw New Exception("er_ModificaSettimanaTurni_SQUADRA")
                            Else
                                ' Rotates the patterns by index: with three patterns the periods
                                ' use 0, 1, 2, 0, 1 and so on. The index only advances after a
                                ' period has been written successfully.
                                CurrIDAlt = (CurrIDAlt + 1) Mod DictAlt.Keys.Count
                                CurrWeekFirstDay = tDataRiferimento
                            End If
                        End If
                        CurrWeek = Utility.WeekOfYear(tDataRiferimento)
                        CurrMont = tDataRiferimento.Month
                        tDataRiferimento = tDataRiferimento.AddDays(1)

                    End While

                    'Controllo se sono avanzati giorni non ancora inseriti
                    Dim LastDayWeek As Date = Date.MinValue

                    Select Case TipoAlternanza
                        Case FunzioniHR.TipoAlternanza.Settimanale
                            LastDayWeek = Utility.FirstDayOfWeek(tDataMassimaTotale)
                        Case FunzioniHR.TipoAlternanza.Mensile
                            LastDayWeek = New Date(tDataMassimaTotale.Year, tDataMassimaTotale.Month, 1)
                    End Select
                    ' Example in monthly mode for the 3rd to the 20th of one month: no boundary is
                    ' met, so the first of the month lies before CurrWeekFirstDay and is raised to
                    ' the 3rd. The 3rd to the 20th are then written with pattern 0.
                    If LastDayWeek < CurrWeekFirstDay Then LastDayWeek = CurrWeekFirstDay

                    ' The loop never sees a change after the maximum date, so the last period is
                    ' written here, starting at the first day of the week or month that holds the
                    ' maximum date, or at the current period start when that is later.
                    If Not ModificaSettimanaTurni_SQUADRA(DBSys, _
                                                          DBData, _
                                                          DBDataTran, _
                                                          DBDataRead, _
                                                          LastDayWeek.ToString("yyyyMMdd"), _
                                                          tDataMassimaTotale.ToString("yyyyMMdd"), _
                                                          CodSquad, _
                                                          DictAlt(CurrIDAlt), _
                                                          ChiaveTask, _
                                                          TotStepCalendDone, _
                                                          TotStepDeleted) Then
                        Throw New Exception("er_ModificaSettimanaTurni_SQUADRA")
                    End If

                Else
                    'nessuna alternanza...solo un intervallo: imposto per il giorno il turno di default
                    If Not ModificaSettimanaTurni_SQUADRA(DBSys, _
                                                          DBData, _
                                                          DBDataTran, _
                                                          DBDataRead, _
                                                          tDataRiferimento.ToString("yyyyMMdd"), _
                                                          tDataMassimaTotale.ToString("yyyyMMdd"), _
                                                          CodSquad, _
                                                          DictAlt(0), _
                                                          ChiaveTask, _
                                                          TotStepCalendDone, _
                                                          TotStepDeleted) Then
                        Throw New Exception("er_ModificaSettimanaTurni_SQUADRA")
                    End If
                End If

            End If

            Return True

        Catch ex As Exception
            ' Any failure, including a missing DictAlt key or a failed period call, is logged and
            ' reported as False. Periods already written stay in the caller's open transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Standalone entry point for a single period. It opens the system connection and two
    ''' company-database connections (one carries the write transaction, one serves reads), runs the
    ''' connection-taking overload and commits only on success. TotalDays is taken ByVal here, so
    ''' the statements the core adds to it never reach the caller, while CurrDone does.
    ''' </summary>
    Public Function ModificaSettimanaTurni_SQUADRA(DataInizio As Int32, _
                                                   DataFine As Int32, _
                                                   CodSquad As String, _
                                                   DictAlt As Dictionary(Of DayOfWeek, String), _
                                                   ChiaveTask As Int32, _
                                                   ByRef CurrDone As Int32, _
                                                   TotalDays As Int32) As Boolean

        Dim DBSys As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            ' Only DBData carries the transaction. Daily calendar reads use DBDataRead, and
            ' job-monitor updates are handed DBSys, which has no transaction here.
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaSettimanaTurni_SQUADRA(DBSys, _
                                                  DBData, _
                                                  DBDataTran, _
                                                  DBDataRead, _
                                                  DataInizio, _
                                                  DataFine, _
                                                  CodSquad, _
                                                  DictAlt, _
                                                  ChiaveTask, _
                                                  CurrDone, _
                                                  TotalDays) Then Throw New Exception("er_ModificaSettimanaTurni_SQUADRA")

            DBDataTran.Commit()

            DBSys.Close()
            DBData.Close()
            DBDataRead.Close()

            Return True

        Catch ex As Exception
            ' The core overload logs its own errors and returns False without rolling back, so the
            ' rollback of everything written on DBData happens here.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' These checks cover the error paths. On success the connections are already closed
            ' and are skipped.
            If Not DBSys.State = ConnectionState.Closed Then DBSys.Close()
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            If Not DBDataRead.State = ConnectionState.Closed Then DBDataRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' Applies one weekday pattern to a squad for each usable day of the range, in two phases.
    ''' First it reads each day's calendar and only collects changes in memory; then it writes them
    ''' on DBData within DBDataTran. It never opens, commits or rolls back the transaction, and it
    ''' returns False after logging any error, so rollback belongs to the caller. CurrDone and
    ''' TotalDays are ByRef counters that keep growing across calls.
    ''' </summary>
    Public Function ModificaSettimanaTurni_SQUADRA(ByRef DBSys As OdbcConnection,
                                                   ByRef DBData As OdbcConnection,
                                                   ByRef DBDataTran As OdbcTransaction,
                                                   ByRef DBDataRead As OdbcConnection,
                                                   DataInizio As Int32,
                                                   DataFine As Int32,
                                                   CodSquad As String,
                                                   DictAlt As Dictionary(Of DayOfWeek, String),
                                                   ChiaveTask As Int32,
                                                   ByRef CurrDone As Int32,
                                                   ByRef TotalDays As Int32) As Boolean

        Try

            Dim PwEng As New FunzioniPegasoWeb(Login)

            Dim tDataInizio As Date = Date.ParseExact(DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim tDataFine As Date = Date.ParseExact(DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            Dim tDataRiferimento As Date = New Date(tDataInizio.Year, tDataInizio.Month, tDataInizio.Day)

            'recuper date minime e massime utilizzabili dagli stati mese
            Dim tDataMinimaTotale As Date = Date.MinValue
            Dim tDataMassimaTotale As Date = Date.MinValue

            ' The range is narrowed again here, so a call from the period splitter touches only
            ' the usable days of its own period.
            If Not CalcolaDateUtilizzabiliDaStatiMesi(DBDataRead, Nothing, tDataInizio, tDataFine, tDataMinimaTotale, tDataMassimaTotale) Then
                Throw New Exception("er_CalcolaDateUtilizzabiliDaStatiMesi_" & tDataInizio & "_" & tDataFine)
            End If

            If tDataMinimaTotale <> Date.MinValue AndAlso tDataMassimaTotale <> Date.MinValue Then
                tDataRiferimento = New Date(tDataMinimaTotale.Year, tDataMinimaTotale.Month, tDataMinimaTotale.Day)

                ' DictInsDipTurnoCalend maps a shift code to the comma-joined days on which the
                ' squad was alone on that shift. Those rows are deleted in the write phase.
                Dim DictUpdDipTurnoCalend As New Hashtable
                Dim DictInsDipTurnoCalend As New Hashtable

                ' DictDeleteTurni maps the new squad list to a Hashtable of shift code to
                ' comma-joined days, and each inner entry becomes one UPDATE that sets SQUADRA to
                ' the list. ListInserTurni holds the VALUES parts of multi-row INSERT statements.
                Dim DictDeleteTurni As New Hashtable
                Dim ListInserTurni As New ArrayList

                ' The column order must match the tuple built below: INUSE 0, USERINUSE and
                ' PRGINUSE empty, audit stamp, company, empty STATO, year, day, shift code, empty
                ' DIPENDENTE and the squad.
                Dim SQLInsert As String = "INSERT INTO an_turni_calend(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, ANNO, GIORNO, CODICETURNO, DIPENDENTE, SQUADRA) VALUES "
                Dim SQLValuePart As String = ""
                Dim TurnoCalend As CalendarioTurni = Nothing

                Dim ListCalendTurniGiornalieri As Hashtable = Nothing
                Dim NewTurno As String = ""
                Dim OldTurno As String = ""
                Dim OldCodNewDipEspl As String = ""
                Dim NewCodOldDipEspl As String = ""

                Dim TotDipInser As Int32 = 0
                Dim CurrDay As Int32 = 0
                Dim TotWriteBuffer As Int32 = 0

                While tDataRiferimento <= tDataMassimaTotale

                    CurrDay = tDataRiferimento.ToString("yyyyMMdd")

                    ' The result is used as shift code to comma-separated squad codes for that
                    ' day. Nothing means the read failed and aborts the period.
                    ListCalendTurniGiornalieri = RecuperaCalendarioTurniGiornalieri(DBDataRead, CurrDay, "", "")

                    If ListCalendTurniGiornalieri Is Nothing Then Throw New Exception("er_RecuperaCalendarioTurniGiornalieri_" & CurrDay)

                    NewTurno = ""

                    ' A weekday missing from the pattern, or mapped to Nothing or blanks, gives an
                    ' empty NewTurno. That case only removes the squad from its current shift.
                    If DictAlt.ContainsKey(tDataRiferimento.DayOfWeek) Then
                        NewTurno = If(DictAlt(tDataRiferimento.DayOfWeek), "").Trim()
                    End If

                    OldTurno = ""

                    For Each TurnoGiornaliero As DictionaryEntry In ListCalendTurniGiornalieri

                        ' Wrapping both sides in commas matches whole list items, e.g. squad 1 is
                        ' found in "3,1" but not in "10,11". If the squad sits under several
                        ' shifts, the last one enumerated wins.
                        If (("," & TurnoGiornaliero.Value & ",").IndexOf("," & If(CodSquad, "").Trim() & ",") <> -1) Then

                            OldTurno = CType(TurnoGiornaliero.Key, String)

                        End If

                    Next

                    ' The squad is on a different shift and must be taken off. Example: old list
                    ' "A,B,C" with squad B gives ",A,B,C,", then ",A,C,", and after trimming
                    ' "A,C".
                    If If(OldTurno, "").Trim() <> "" AndAlso If(OldTurno, "").Trim() <> If(NewTurno, "").Trim() Then

                        'ho determinato un turno da togliere e un turno da to inserire

                        'torno con le virgole e sostituisco il turno con vuoto
                        NewCodOldDipEspl = ("," & ListCalendTurniGiornalieri(If(OldTurno, "").Trim()) & ",").ToString.Replace("," & If(CodSquad, "").Trim() & ",", ",")
                        If NewCodOldDipEspl.StartsWith(",") Then NewCodOldDipEspl = NewCodOldDipEspl.TrimStart(","c)
                        If NewCodOldDipEspl.EndsWith(",") Then NewCodOldDipEspl = NewCodOldDipEspl.TrimEnd(","c)

                        ' If other squads remain, the row is updated to the shrunk list. If the
                        ' squad was alone, the row is queued for deletion instead.
                        If If(NewCodOldDipEspl, "").Trim() <> "" Then

                            If Not DictDeleteTurni.ContainsKey(If(NewCodOldDipEspl, "").Trim()) Then
                                DictDeleteTurni.Add(If(NewCodOldDipEspl, "").Trim(), New Hashtable())
                            End If

                            If Not DictDeleteTurni(CType(If(NewCodOldDipEspl, "").Trim(), String)).ContainsKey(If(OldTurno, "").Trim()) Then
                                DictDeleteTurni(CType(If(NewCodOldDipEspl, "").Trim(), String)).Add(If(OldTurno, "").Trim(), CurrDay)
                            Else
                                ' Days sharing the same list and shift are merged into one IN
                                ' list, e.g. "20240101,20240108", so a single statement covers
                                ' them.
                                DictDeleteTurni(CType(If(NewCodOldDipEspl, "").Trim(), String))(If(OldTurno, "").Trim()) &= "," & CurrDay
                            End If

                        Else

                            If Not DictInsDipTurnoCalend.ContainsKey(If(OldTurno, "").Trim()) Then
                                DictInsDipTurnoCalend.Add(If(OldTurno, "").Trim(), CurrDay)
                            Else
                                DictInsDipTurnoCalend(If(OldTurno, "").Trim()) &= "," & CurrDay
                            End If

                        End If

                    End If

                    ' Nothing is written for the new shift when it equals the old one. Otherwise
                    ' the squad joins the new shift's existing row or gets a fresh row.
                    If If(NewTurno, "").Trim() <> "" AndAlso If(OldTurno, "").Trim() <> If(NewTurno, "").Trim() Then

                        If (ListCalendTurniGiornalieri.ContainsKey(If(NewTurno, "").Trim())) Then

                            ' Appends the squad to the existing list, e.g. "A,C" plus B gives
                            ' "A,C,B", while an empty list gives ",B", which the trim turns into
                            ' "B". The result then goes through the same update grouping as the
                            ' removal.
                            OldCodNewDipEspl = ListCalendTurniGiornalieri(If(NewTurno, "").Trim()) & "," & If(CodSquad, "").Trim()

                            If OldCodNewDipEspl.StartsWith(",") Then OldCodNewDipEspl = OldCodNewDipEspl.TrimStart(","c)
                            If OldCodNewDipEspl.EndsWith(",") Then OldCodNewDipEspl = OldCodNewDipEspl.TrimEnd(","c)

                            If Not DictDeleteTurni.ContainsKey(If(OldCodNewDipEspl, "").Trim()) Then
                                DictDeleteTurni.Add(If(OldCodNewDipEspl, "").Trim(), New Hashtable())
                            End If

                            If Not DictDeleteTurni(CType(If(OldCodNewDipEspl, "").Trim(), String)).ContainsKey(If(NewTurno, "").Trim()) Then
                                DictDeleteTurni(CType(If(OldCodNewDipEspl, "").Trim(), String)).Add(If(NewTurno, "").Trim(), CurrDay)
                            Else
                                DictDeleteTurni(CType(If(OldCodNewDipEspl, "").Trim(), String))(If(NewTurno, "").Trim()) &= "," & CurrDay
                            End If

                        Else
                            'controllo per inserimento diretto
                            SQLValuePart &= "(0, '', '', CURRENT_TIMESTAMP, '" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.SqlCommand) & "', '" & Utility.ValidateString(Login.ApplicazioneDelTab, TelnoVan.TelnoVan.MatchType.SqlCommand) & "', '" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SqlCommand) & "', '', "
                            ' One VALUES tuple per day. The year and the yyyyMMdd day are unquoted
                            ' numbers, and text values pass through Utility.ValidateString before
                            ' being embedded.
                            SQLValuePart &= CStr(tDataRiferimento.Year) & ","
                            SQLValuePart &= tDataRiferimento.ToString("yyyyMMdd") & ","
                            SQLValuePart &= "'" & Utility.ValidateString(If(NewTurno, "").Trim(), TelnoVan.TelnoVan.MatchType.SqlCommand) & "',"
                            SQLValuePart &= "'',"
                            SQLValuePart &= "'" & Utility.ValidateString(If(CodSquad, "").Trim(), TelnoVan.TelnoVan.MatchType.SqlCommand) & "'"
                            SQLValuePart &= "),"

                            TotDipInser += 1

                            ' Every 1000 tuples the buffer is closed into one statement, so no
                            ' INSERT carries more than 1000 rows. The remainder is flushed after
                            ' the loop.
                            If TotDipInser Mod 1000 = 0 Then
                                If SQLValuePart.EndsWith(",") Then SQLValuePart = SQLValuePart.TrimEnd(","c)
                                ListInserTurni.Add(If(SQLValuePart, "").Trim())
                                SQLValuePart = ""
                                TotDipInser = 0
                            End If

                        End If

                    End If

                    tDataRiferimento = tDataRiferimento.AddDays(1)

                End While

                ' Flushes the last partial batch. With no new rows, nothing is added.
                If If(SQLValuePart, "").Trim <> "" Then
                    If SQLValuePart.EndsWith(",") Then SQLValuePart = SQLValuePart.TrimEnd(","c)
                    ListInserTurni.Add(If(SQLValuePart, "").Trim())
                End If

                Dim SqlCmd As String = ""
                Dim Cmd As OdbcCommand = Nothing

                ' TotalDays counts SQL statements, not days, and is shared ByRef, so the
                ' CurrDone-TotalDays progress total grows as each period is processed.
                Dim TotUpdTurni As Int32 = 0
                ' Each inner shift entry becomes its own UPDATE, so this counts inner entries, not
                ' outer squad lists.
                For Each UpdGroup As DictionaryEntry In DictDeleteTurni
                    TotUpdTurni += CType(UpdGroup.Value, Hashtable).Count
                Next
                TotalDays += (DictInsDipTurnoCalend.Count + TotUpdTurni + ListInserTurni.Count)

                ' Deletes run first, then updates, then inserts. Each statement advances CurrDone
                ' and, when ChiaveTask is positive, posts CurrDone-TotalDays to the job monitor; a
                ' monitor failure aborts the period.
                For Each UpdTask As DictionaryEntry In DictInsDipTurnoCalend

                    If (UpdTask.Key & "").Trim() <> "" AndAlso (UpdTask.Value & "").Trim() <> "" Then

                        ' Only squad rows are touched: DIPENDENTE empty, STATO null or empty, and
                        ' DITTA null, empty or the current company. Rows with any other STATO are
                        ' left alone.
                        SqlCmd = "DELETE FROM an_turni_calend WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SqlCommand) & "') AND (STATO IS NULL OR STATO = '')"
                        SqlCmd &= " AND GIORNO IN (" & (UpdTask.Value & "").Trim & ")"
                        SqlCmd &= " AND CODICETURNO = '" & Utility.ValidateString((UpdTask.Key & "").Trim(), TelnoVan.TelnoVan.MatchType.SqlCommand) & "'"
                        SqlCmd &= " AND DIPENDENTE = ''"

                        Cmd = New OdbcCommand(SqlCmd, DBData, DBDataTran)
                        ' Zero affected rows is accepted for DELETE and UPDATE; only a negative
                        ' count raises an error.
                        If Cmd.ExecuteNonQuery() < 0 Then Throw New Exception("er_DELETE an_turni_calend")

                        CurrDone += 1

                        If ChiaveTask > 0 Then
                            If Not PwEng.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, CurrDone & "-" & TotalDays, "Impostazione Calendario") Then
                                Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                            End If
                        End If

                    End If

                Next

                For Each UpdTask As DictionaryEntry In DictDeleteTurni

                    For Each UpdTaskDays As DictionaryEntry In UpdTask.Value

                        ' Sets SQUADRA to the list computed in the first phase for every day in
                        ' the group and stamps the audit columns. The day list goes into IN
                        ' unquoted, since it holds only yyyyMMdd numbers.
                        SqlCmd = "UPDATE an_turni_calend SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.SqlCommand) & "', PWPROGRAMMA = '" & Utility.ValidateString(Login.ApplicazioneDelTab, TelnoVan.TelnoVan.MatchType.SqlCommand) & "', "
                        SqlCmd &= " SQUADRA = '" & Utility.ValidateString((UpdTask.Key & "").Trim(), TelnoVan.TelnoVan.MatchType.SqlCommand) & "'"
                        SqlCmd &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SqlCommand) & "') AND (STATO IS NULL OR STATO = '') AND GIORNO IN (" & UpdTaskDays.Value & ")"
                        SqlCmd &= " AND CODICETURNO = '" & Utility.ValidateString((UpdTaskDays.Key & "").Trim(), TelnoVan.TelnoVan.MatchType.SqlCommand) & "'"
                        SqlCmd &= " AND DIPENDENTE = ''"

                        Cmd = New OdbcCommand(SqlCmd, DBData, DBDataTran)
                        If Cmd.ExecuteNonQuery() < 0 Then Throw New Exception("er_ModificaTurnoSquadra")

                        CurrDone += 1

                        If ChiaveTask > 0 Then
                            If Not PwEng.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, CurrDone & "-" & TotalDays, "Impostazione Calendario") Then
                                Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                            End If
                        End If

                    Next

                Next

                ' The loop variable reuses SQLValuePart, which is free because every batch is
                ' already in ListInserTurni.
                For Each SQLValuePart In ListInserTurni

                    Cmd = New OdbcCommand(SQLInsert & SQLValuePart, DBData, DBDataTran)
                    ' Unlike the deletes and updates, each INSERT must add at least one row.
                    If Cmd.ExecuteNonQuery() <= 0 Then Throw New Exception("er_InserisciTurni")

                    CurrDone += 1

                    If ChiaveTask > 0 Then
                        If Not PwEng.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, CurrDone & "-" & TotalDays, "Impostazione Calendario") Then
                            Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                        End If
                    End If

                Next

            End If

            ' Also reached when no usable dates were found, with nothing written and the counters
            ' unchanged.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Employee counterpart of the squad wrapper. It opens two company-database connections, runs
    ''' the connection-taking employee overload inside a transaction on DBData, and commits only on
    ''' success, otherwise rolling back and logging. It has no system connection, job-monitor key or
    ''' progress counters.
    ''' </summary>
    Public Function ModificaSettimanaTurni_DIPENENTE(DataInizio As Int32, _
                                                     DataFine As Int32, _
                                                     CodDipend As String, _
                                                     DictAlt As Dictionary(Of DayOfWeek, String)) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            DBDataTran = DBData.BeginTransaction()

            If Not ModificaSettimanaTurni_DIPENENTE(DBData, DBDataTran, DBDataRead, DataInizio, DataFine, CodDipend, DictAlt) Then
                Throw New Exception("er_ModificaSettimanaTurni_DIPENENTE")
            End If

            DBDataTran.Commit()

            DBData.Close()
            DBDataRead.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            If Not DBDataRead.State = ConnectionState.Closed Then DBDataRead.Close()
        End Try

    End Function

#End Region

End Class
