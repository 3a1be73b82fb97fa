' Rebuilds and clears entries of the an_turni_calend shift calendar for the current company. Rows
' with an empty DIPENDENTE are squad shifts, and rows with an empty SQUADRA are employee shifts.
' Each public operation comes in two overloads. The outer one opens a connection to
' Login.DBAziendaString, starts a transaction, calls the inner one and commits, or rolls back,
' logs and returns False. The inner one takes an open connection and transaction so that several
' steps can share one unit of work. Inner overloads log their own errors and return False rather
' than throw, so callers turn a False into an exception to reach their own rollback.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Globalization
Imports System.IO
Imports System.Collections.Specialized

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Replaces all squad shifts of one day in a single transaction. A failure in the delete or in
    ''' any insert rolls back everything, so the day is never left half rewritten.
    ''' </summary>
    Public Function ModificaTurniSquadre(ByVal Giorno As Integer, ByVal HashTurniSquadre As Hashtable) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The inner overload reports failure only through its return value, so a False is
            ' raised here to reach the Rollback in the Catch.
            If Not ModificaTurniSquadre(DBData, DBDataTran, Giorno, HashTurniSquadre) Then Throw New Exception("er_ModificaTurniSquadre_" & Giorno)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every exit path. After a successful commit it is already
            ' closed, so the state check keeps this from running a second time.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the day first and then inserts one row per Hashtable entry, handing each entry's Key
    ''' and Value to InserisciTurnoSquadra in that order. Hashtable enumeration order is
    ''' unspecified, so inserts must not depend on it. An empty Hashtable just clears the day.
    ''' </summary>
    Public Function ModificaTurniSquadre(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, ByVal HashTurniSquadre As Hashtable) As Boolean
        Try
            If Not EliminaTurniSquadre(DBData, DBDataTran, Giorno) Then Throw New Exception("er_EliminaTurniSquadre_" & Giorno)
            For Each TurnoSquadra As DictionaryEntry In HashTurniSquadre
                ' The Key and Value are written into the exception text, so the log shows which
                ' entry failed.
                If Not InserisciTurnoSquadra(DBData, DBDataTran, Giorno, TurnoSquadra.Key, TurnoSquadra.Value) Then Throw New Exception("er_InserisciTurnoSquadra_" & Giorno & "_" & TurnoSquadra.Key & "_" & TurnoSquadra.Value)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as ModificaTurniSquadre, applied to employee shifts for one day.
    ''' </summary>
    Public Function ModificaDipendentiTurni(ByVal Giorno As Integer, ByVal HashDipendentiTurni As Hashtable) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not ModificaDipendentiTurni(DBData, DBDataTran, Giorno, HashDipendentiTurni) Then Throw New Exception("er_ModificaDipendentiTurni_" & Giorno)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears the day's employee rows, then inserts each entry through InserisciDipendenteTurno.
    ''' The first failed insert stops the loop and returns False, leaving rollback to the caller's
    ''' transaction.
    ''' </summary>
    Public Function ModificaDipendentiTurni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, ByVal HashDipendentiTurni As Hashtable) As Boolean
        Try
            If Not EliminaDipendentiTurni(DBData, DBDataTran, Giorno) Then Throw New Exception("er_EliminaDipendentiTurni_" & Giorno)
            For Each DipendenteTurno As DictionaryEntry In HashDipendentiTurni
                If Not InserisciDipendenteTurno(DBData, DBDataTran, Giorno, DipendenteTurno.Key, DipendenteTurno.Value) Then Throw New Exception("er_InserisciDipendenteTurno_" & Giorno & "_" & DipendenteTurno.Key & "_" & DipendenteTurno.Value)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone transactional wrapper around the inner delete of one day's squad shifts.
    ''' </summary>
    Public Function EliminaTurniSquadre(ByVal Giorno As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaTurniSquadre(DBData, DBDataTran, Giorno) Then Throw New Exception("er_EliminaTurniSquadre_" & Giorno)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds an AND-ed list of conditions for Utility.DeleteRecord. It matches rows of the current
    ''' company, or rows with no company, on the given day. STATO must be null or empty, so rows
    ''' with any STATO value survive the delete.
    ''' </summary>
    Public Function EliminaTurniSquadre(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer) As Boolean
        Try
            Dim whereClause As New StringCollection
            ' Login.Azienda & "" turns a Nothing company into an empty string before it goes
            ' through Utility.ValidateString and into the literal.
            whereClause.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateString((Login.Azienda & ""), TelnoVan.TelnoVan.MatchType.Anywhere) & "')")
            whereClause.Add("(STATO IS NULL OR STATO = '')")
            ' GIORNO is compared as a number, so Giorno must already be in the yyyyMMdd integer
            ' form that this file also writes.
            whereClause.Add("GIORNO = " & Giorno)
            whereClause.Add("DIPENDENTE = ''") 'Elimino i turni squadra
            ' A negative count from DeleteRecord is treated as failure. Zero matching rows is a
            ' normal outcome.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_turni_calend", whereClause, True) < 0 Then Throw New Exception("er_Utility.DeleteRecord_" & Giorno)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper that clears squad shifts over a range of days.
    ''' </summary>
    Public Function EliminaTurniSquadreDaDataAData(ByVal DataInizio As Integer, ByVal DataFine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaTurniSquadreDaDataAData(DBData, DBDataTran, DataInizio, DataFine) Then Throw New Exception("er_EliminaTurniSquadreDaDataAData_" & DataInizio & "_" & DataFine)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same filter as the single-day delete, but GIORNO is bounded on both sides inclusively. With
    ''' yyyyMMdd integers, numeric order matches calendar order. If DataInizio is greater than
    ''' DataFine, no row matches.
    ''' </summary>
    Public Function EliminaTurniSquadreDaDataAData(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataInizio As Integer, ByVal DataFine As Integer) As Boolean
        Try
            Dim whereClause As New StringCollection
            whereClause.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateString((Login.Azienda & ""), TelnoVan.TelnoVan.MatchType.Anywhere) & "')")
            whereClause.Add("(STATO IS NULL OR STATO = '')")
            whereClause.Add("GIORNO >= " & DataInizio)
            whereClause.Add("GIORNO <= " & DataFine)
            whereClause.Add("DIPENDENTE = ''") 'Elimino i turni squadra
            If Utility.DeleteRecord(DBData, DBDataTran, "an_turni_calend", whereClause, True) < 0 Then Throw New Exception("er_Utility.DeleteRecord_" & DataInizio & "_" & DataFine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper that clears the employee shifts of one day.
    ''' </summary>
    Public Function EliminaDipendentiTurni(ByVal Giorno As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaDipendentiTurni(DBData, DBDataTran, Giorno) Then Throw New Exception("er_EliminaDipendentiTurni_" & Giorno)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirror of the squad delete. It keeps the company and STATO conditions but selects rows whose
    ''' SQUADRA is empty, so squad rows of the same day are untouched.
    ''' </summary>
    Public Function EliminaDipendentiTurni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer) As Boolean
        Try
            Dim whereClause As New StringCollection
            whereClause.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateString((Login.Azienda & ""), TelnoVan.TelnoVan.MatchType.Anywhere) & "')")
            whereClause.Add("(STATO IS NULL OR STATO = '')")
            whereClause.Add("GIORNO = " & Giorno)
            whereClause.Add("SQUADRA = ''") 'Elimino i turni dipendente
            If Utility.DeleteRecord(DBData, DBDataTran, "an_turni_calend", whereClause, True) < 0 Then Throw New Exception("er_Utility.DeleteRecord_" & Giorno)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens three connections: DBSys on Login.DBString for job-monitor updates, DBData carrying
    ''' the write transaction, and DBDataRead, a second connection to the company database for reads
    ''' that is not enlisted in that transaction. Only DBData's work is committed or rolled back.
    ''' </summary>
    Public Function ImpostaCalendarioTurni_SQUADRE(ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal TipoAlternanza As TipoAlternanza, ByVal DictAlt As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of DayOfWeek, String))), ByVal ChiaveTask As Integer, Optional ByVal ListaSquadre As ArrayList = Nothing) As Boolean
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
            DBDataTran = DBData.BeginTransaction()
            If Not ImpostaCalendarioTurni_SQUADRE(DBSys, DBData, DBDataTran, DBDataRead, DataInizio, DataFine, TipoAlternanza, DictAlt, ChiaveTask, ListaSquadre) Then Throw New Exception("er_ImpostaCalendarioTurni")
            DBDataTran.Commit()
            DBSys.Close()
            DBData.Close()
            DBDataRead.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Each connection is closed independently, because any of the Open calls may have
            ' failed and left the later ones unopened.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Generates squad shifts day by day from DataInizio to DataFine. For each squad, DictAlt holds
    ''' a list of weekly patterns indexed by position, each mapping a DayOfWeek to a shift code. On
    ''' an alternation boundary every squad moves to its next pattern. Rows are collected into
    ''' multi-row INSERT batches and run inside the caller's transaction.
    ''' </summary>
    Public Function ImpostaCalendarioTurni_SQUADRE(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal TipoAlternanza As TipoAlternanza, ByVal DictAlt As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of DayOfWeek, String))), ByVal ChiaveTask As Integer, Optional ByVal ListaSquadre As ArrayList = Nothing) As Boolean
        Try
            Dim OggtPegasoWeb As New FunzioniPegasoWeb(Login)
            ' The integer is converted to its digit string and parsed as yyyyMMdd. A value that is
            ' not a valid date throws and makes the method return False.
            Dim Data_Inizio As Date = Date.ParseExact(DataInizio, "yyyyMMdd", New DateTimeFormatInfo)
            Dim Data_Fine As Date = Date.ParseExact(DataFine, "yyyyMMdd", New DateTimeFormatInfo)

            Dim Data_Scorr As New Date(Data_Inizio.Year, Data_Inizio.Month, Data_Inizio.Day)

            Dim HashMesiRiferimento As New Hashtable ' Struttura chiave Anno+Mese valore struttura myMese

            Dim StatoMese As StatoMese = Nothing
            Dim gg As String = ""
            Dim Data_Inizio_Nuovi_turni As Date = Nothing
            Dim Data_Fine_Nuovi_turni As Date = Nothing

            ' The two Nuovi_turni dates are read back after this call and used as the range
            ' actually rewritten, in place of DataInizio and DataFine.
            If Not CalcolaDateUtilizzabiliDaStatiMesi(DBDataRead, Nothing, Data_Inizio, Data_Fine, Data_Inizio_Nuovi_turni, Data_Fine_Nuovi_turni) Then Throw New Exception("er_CalcolaDateUtilizzabiliDaStatiMesi_" & Data_Inizio & "_" & Data_Fine)

            ' Date <> Nothing compares against the default Date value. If either bound was left
            ' unset, nothing is deleted or written and the method still returns True. Otherwise
            ' the existing squad rows in that range are removed first, so the inserts below
            ' rebuild it from scratch.
            If Data_Inizio_Nuovi_turni <> Nothing AndAlso Data_Fine_Nuovi_turni <> Nothing Then
                'Cancello in base al range di date
                If Not EliminaTurniSquadreDaDataAData(DBData, DBDataTran, Data_Inizio_Nuovi_turni.ToString("yyyyMMdd"), Data_Fine_Nuovi_turni.ToString("yyyyMMdd")) Then Throw New Exception("er_EliminaTurniSquadreDaDataAData_" & DataInizio & "_" & DataFine)
                ' With no list supplied, every squad is loaded through the read connection. A
                ' Nothing result is treated as an error, while an empty list simply produces no
                ' rows.
                If ListaSquadre Is Nothing Then
                    ListaSquadre = RecuperaListaSquadre(DBDataRead)
                    If ListaSquadre Is Nothing Then Throw New Exception("er_RecuperaListaSquadre")
                End If

                ' Every squad starts at pattern position 0. Duplicate codes in ListaSquadre share
                ' a single entry here.
                Dim Pos_Squadre_VS_ALT As New Hashtable 'struttura chiave codice squadra valore pos nel vt_alt

                Dim Squadra As Squadra = Nothing
                For Each Squadra In ListaSquadre
                    If Not Pos_Squadre_VS_ALT.ContainsKey(Squadra.Codice) Then
                        Pos_Squadre_VS_ALT.Add(Squadra.Codice, 0)
                    End If
                Next

                Dim bAlternanza As Boolean = False

                ' Settimana and Mese hold the previous day's week and month. They start from the
                ' first day, so the first day never counts as a change.
                Dim Settimana As Integer = Utility.WeekOfYear(Data_Inizio_Nuovi_turni)
                Dim Mese As Integer = Data_Inizio_Nuovi_turni.Month
                Data_Scorr = New Date(Data_Inizio_Nuovi_turni.Year, Data_Inizio_Nuovi_turni.Month, Data_Inizio_Nuovi_turni.Day)

                Dim CodCausBuoniPasto As String = ""
                Dim Pos_VtAlt As Integer = 0

                Dim HashCodTurnoVsCodDipendenti As New Hashtable
                Dim SettimanaCorrente As Integer = 0
                Dim MeseCorrente As Integer = 0
                ' Fixed column list that is prefixed to every batch. SQUADRA receives the
                ' comma-joined squad codes, and DIPENDENTE is always written empty, which is what
                ' marks these as squad rows.
                Dim ColCodiciSql As String = "INSERT INTO an_turni_calend(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, ANNO, GIORNO, CODICETURNO, DIPENDENTE, SQUADRA) VALUES "
                Dim ValoriColonne As String = ""

                ' Each item is a ready list of value tuples, ending without a comma, for one
                ' INSERT statement.
                Dim ColCodiciSql_ValoriColonne_a_lotti As New ArrayList
                Dim Max_Lot As Boolean = False
                ' numcicli counts tuples in the current batch, not days.
                Dim numcicli As Integer = 0
                ' The loop runs through Data_Fine_Nuovi_turni inclusive, one day per pass.
                While Not Data_Scorr > Data_Fine_Nuovi_turni
                    'CALCOLO QUALI TURNI CAMBIANO
                    bAlternanza = False
                    ' The grouping is rebuilt for each day, so rows never merge across dates.
                    HashCodTurnoVsCodDipendenti.Clear()
                    ' Weekly alternation fires on the first day whose week number differs from the
                    ' previous day's. Monthly alternation fires on the first day of a new month.
                    ' With Nessuno, positions never move and every squad keeps pattern 0.
                    If TipoAlternanza <> FunzioniHR.TipoAlternanza.Nessuno Then
                        SettimanaCorrente = Utility.WeekOfYear(Data_Scorr)
                        MeseCorrente = Data_Scorr.Month
                        Select Case TipoAlternanza
                            Case FunzioniHR.TipoAlternanza.Settimanale
                                bAlternanza = SettimanaCorrente <> Settimana
                            Case FunzioniHR.TipoAlternanza.Mensile
                                bAlternanza = MeseCorrente <> Mese
                        End Select
                    End If
                    For Each Squadra In ListaSquadre
                        If bAlternanza Then
                            ' Advances cyclically. A squad with 3 patterns at position 2 goes to
                            ' (2+1) Mod 3 = 0, so positions stay within 0 to Count-1, which must
                            ' match the pattern keys.
                            Pos_VtAlt = (Pos_Squadre_VS_ALT(Squadra.Codice) + 1) Mod DictAlt(Squadra.Codice).Count
                            Pos_Squadre_VS_ALT(Squadra.Codice) = Pos_VtAlt
                        End If
                        ' DictAlt must contain every listed squad, and each pattern must contain
                        ' every DayOfWeek. A missing key throws KeyNotFoundException and the whole
                        ' run returns False.
                        CodCausBuoniPasto = DictAlt(Squadra.Codice)(CType(Pos_Squadre_VS_ALT(Squadra.Codice), Integer))(Data_Scorr.DayOfWeek)

                        ' A blank or Nothing code means the squad gets no row that day.
                        If (CodCausBuoniPasto & "").Trim <> "" Then
                            ' Groups squads by trimmed shift code. If squads A and B both have M
                            ' and C has P, the day yields two rows: M with "A,B" and P with "C".
                            If Not HashCodTurnoVsCodDipendenti.ContainsKey((CodCausBuoniPasto & "").Trim) Then
                                HashCodTurnoVsCodDipendenti.Add((CodCausBuoniPasto & "").Trim, (Squadra.Codice & "").Trim)
                            Else
                                HashCodTurnoVsCodDipendenti((CodCausBuoniPasto & "").Trim) &= "," & (Squadra.Codice & "").Trim
                            End If
                        End If
                    Next
                    'SCRITTURA TURNI
                    If HashCodTurnoVsCodDipendenti.Count > 0 Then
                        For Each ElturnoDipende As DictionaryEntry In HashCodTurnoVsCodDipendenti
                            ' Each tuple ends with a comma. The comma after the last one is
                            ' trimmed when the batch is closed.
                            ValoriColonne &= "(0, '', '', CURRENT_TIMESTAMP, '" & Utility.ValidateString((Login.Utente & ""), TelnoVan.TelnoVan.MatchType.Anywhere) & "', '" & Utility.ValidateString((Login.ApplicazioneDelTab & ""), TelnoVan.TelnoVan.MatchType.Anywhere) & "', '" & Utility.ValidateString((Login.Azienda & ""), TelnoVan.TelnoVan.MatchType.Anywhere) & "', '', "
                            ValoriColonne &= Data_Scorr.Year & ","
                            ' GIORNO is written as the yyyyMMdd integer that the delete filters
                            ' compare against.
                            ValoriColonne &= Data_Scorr.ToString("yyyyMMdd") & ","
                            ValoriColonne &= "'" & Utility.ValidateString((ElturnoDipende.Key & "").Trim, TelnoVan.TelnoVan.MatchType.Anywhere) & "',"
                            ValoriColonne &= "'',"
                            ValoriColonne &= "'" & Utility.ValidateString((ElturnoDipende.Value & "").Trim, TelnoVan.TelnoVan.MatchType.Anywhere) & "'"
                            ValoriColonne &= "),"
                            numcicli += 1
                            ' Caps each INSERT at 1000 tuples. With 2500 rows, three batches of
                            ' 1000, 1000 and 500 are produced.
                            If numcicli Mod 1000 = 0 Then
                                If ValoriColonne.EndsWith(",") Then
                                    ValoriColonne = ValoriColonne.TrimEnd(","c)
                                End If
                                ColCodiciSql_ValoriColonne_a_lotti.Add((ValoriColonne & "").Trim)
                                ValoriColonne = ""
                                numcicli = 0
                            End If
                        Next
                    End If
                    ' Stores today's week and month as the reference for the next day's
                    ' comparison. Without alternation they are never read.
                    If TipoAlternanza <> FunzioniHR.TipoAlternanza.Nessuno Then
                        Settimana = SettimanaCorrente
                        Mese = MeseCorrente
                    End If
                    Data_Scorr = Data_Scorr.AddDays(1)
                End While
                ' Flushes the last partial batch. A run with no rows adds nothing, so no INSERT is
                ' executed.
                If (ValoriColonne & "").Trim <> "" Then
                    If ValoriColonne.EndsWith(",") Then
                        ValoriColonne = ValoriColonne.TrimEnd(","c)
                    End If
                    ColCodiciSql_ValoriColonne_a_lotti.Add((ValoriColonne & "").Trim)
                    ValoriColonne = ""
                End If
                Dim ProNum As Integer = 1
                If ColCodiciSql_ValoriColonne_a_lotti.Count > 0 Then
                    Dim ComandoOdbc As OdbcCommand = Nothing
                    ' ValoriColonne is reused as the loop variable. It was already emptied after
                    ' the final flush.
                    For Each ValoriColonne In ColCodiciSql_ValoriColonne_a_lotti
                        ComandoOdbc = New OdbcCommand(ColCodiciSql & ValoriColonne, DBData, DBDataTran)
                        ' Every batch contains at least one tuple, so zero affected rows is
                        ' treated as a failure and the whole transaction is undone by the caller.
                        If ComandoOdbc.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciTurni")
                        ' When a task key is given, progress is reported on the system connection
                        ' as "current-total", for example "2-3". This update is not part of the
                        ' data transaction, so it is not rolled back with it.
                        If ChiaveTask > 0 Then
                            If Not OggtPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, ProNum & "-" & ColCodiciSql_ValoriColonne_a_lotti.Count, "Impostazione Calendario") Then Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                        End If
                        ProNum += 1
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-squad counterpart of ImpostaCalendarioTurni_SQUADRE. It takes the pattern dictionary
    ''' of just CodSquad and follows the same three-connection, commit-or-rollback pattern.
    ''' </summary>
    Public Function ImpostaCalendarioTurni_SQUADRA(ByVal CodSquad As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal TipoAlternanza As TipoAlternanza, ByVal DictAlt As Dictionary(Of Integer, Dictionary(Of DayOfWeek, String)), ByVal ChiaveTask As Integer) As Boolean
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
            DBDataTran = DBData.BeginTransaction()
            ' As in the other wrappers, a False from the inner overload becomes an exception so
            ' that the Catch rolls the transaction back.
            If Not ImpostaCalendarioTurni_SQUADRA(DBSys, DBData, DBDataTran, DBDataRead, CodSquad, DataInizio, DataFine, TipoAlternanza, DictAlt, ChiaveTask) Then Throw New Exception("er_ImpostaCalendarioTurni_SQUADRA")
            DBDataTran.Commit()
            DBSys.Close()
            DBData.Close()
            DBDataRead.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

End Class
