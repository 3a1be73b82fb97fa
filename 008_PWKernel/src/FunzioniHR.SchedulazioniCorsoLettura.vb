' Reads and creates course schedule rows in dt_hr_dip_corsi_sched, plus one lookup that joins them
' to dt_hr_dip_corsi. Every query sees only rows whose DITTA is blank, null or equal to
' Login.Azienda. Most lookups come as a chain of overloads. The outer overload opens its own
' connection from Login.DBAziendaString, the middle one takes an open connection, and the
' innermost one also takes a transaction and runs the query. The outer overloads pass Nothing as
' the transaction. Failures go to Utility.LogRecord and come back as a sentinel (Nothing, -1, 0 or
' an empty string) rather than as an exception. Rows with CHIAVECORSO 0 are handled apart from
' rows tied to a course key: the generic and group lookups select only those rows, and the
' course-key list leaves them out.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports Ionic.Zip

Partial Public Class FunzioniHR

#Region "Schedulazioni Corso"
    ''' <summary>
    ''' Owns its connection from start to end: it opens it, delegates to the transactional overload
    ''' with no transaction, and closes it. The Finally block closes it again if an exception left
    ''' it open. Returns Nothing both when no row matches and on any failure.
    ''' </summary>
    Public Function RecuperaSchedulazioneCorso(ByVal ChiaveSchedulazione As Integer, _
                                               ByVal ChiaveSessione As Integer, _
                                               ByVal ChiaveCorso As Integer) As SchedulazioneCorso
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim kSchedCorso As SchedulazioneCorso = RecuperaSchedulazioneCorso(DBdata, Nothing, ChiaveSchedulazione, ChiaveSessione, ChiaveCorso)
            DBdata.Close()
            Return kSchedCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection and keep ownership of it. The connection is
    ''' neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaSchedulazioneCorso(ByRef DBdata As OdbcConnection, _
                                               ByVal ChiaveSchedulazione As Integer, _
                                               ByVal ChiaveSessione As Integer, _
                                               ByVal ChiaveCorso As Integer) As SchedulazioneCorso
        Try
            Return RecuperaSchedulazioneCorso(DBdata, Nothing, ChiaveSchedulazione, ChiaveSessione, ChiaveCorso)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the query from the keys and maps at most one row through
    ''' RiempiStrutturaSchedulazioneCorso. All the other single-record and list lookups in this
    ''' region follow the same pattern.
    ''' </summary>
    Public Function RecuperaSchedulazioneCorso(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal ChiaveSchedulazione As Integer, _
                                               ByVal ChiaveSessione As Integer, _
                                               ByVal ChiaveCorso As Integer) As SchedulazioneCorso
        Try

            ' Single quotes in the company name are doubled so the value stays inside the SQL
            ' literal. Rows with an empty or null DITTA match whatever company is logged in.
            Dim SQLquery As String = "SELECT * FROM dt_hr_dip_corsi_sched WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            SQLquery &= " AND CHIAVESCHED = " & ChiaveSchedulazione
            SQLquery &= " AND CHIAVESESSIONE = " & ChiaveSessione
            ' A course key of -1 or lower drops the course condition, so any row of that schedule
            ' and session can match. A key of 0 still filters, and selects only the rows with
            ' CHIAVECORSO 0.
            If ChiaveCorso > -1 Then SQLquery &= " AND CHIAVECORSO = " & ChiaveCorso
            Dim DbRecordSet As IEnumerator(Of DataRow)

            DbRecordSet = Utility.GetIEnumerator(DBdata, DBdataTran, SQLquery, Nothing)
            If DbRecordSet Is Nothing Then
                ' A Nothing enumerator is turned into an exception so that the Catch logs it
                ' together with the query text. The caller then receives Nothing.
                Throw New Exception("er_GetIEnumerator_" & SQLquery)
            End If

            Dim kSchedCorso As SchedulazioneCorso = Nothing
            ' Only the first row is mapped and the loop is left at once. The query has no ORDER
            ' BY, so when several rows match, the database decides which one is returned.
            While DbRecordSet.MoveNext
                kSchedCorso = RiempiStrutturaSchedulazioneCorso(DbRecordSet)
                Exit While
            End While

            Return kSchedCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same ownership pattern as the first overload. It targets the row of a schedule and session
    ''' that has no course attached.
    ''' </summary>
    Public Function RecuperaSchedulazioneCorsoGenerica(ByVal ChiaveSchedulazione As Integer, _
                                                       ByVal ChiaveSessione As Integer, _
                                                       Optional ByVal UsaSoloChiaveSched As Boolean = False) As SchedulazioneCorso
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim kSchedCorso As SchedulazioneCorso = RecuperaSchedulazioneCorsoGenerica(DBdata, Nothing, ChiaveSchedulazione, ChiaveSessione, UsaSoloChiaveSched)
            DBdata.Close()
            Return kSchedCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaSchedulazioneCorsoGenerica(ByRef DBdata As OdbcConnection, _
                                                       ByVal ChiaveSchedulazione As Integer, _
                                                       ByVal ChiaveSessione As Integer, _
                                                       Optional ByVal UsaSoloChiaveSched As Boolean = False) As SchedulazioneCorso
        Try
            Return RecuperaSchedulazioneCorsoGenerica(DBdata, Nothing, ChiaveSchedulazione, ChiaveSessione, UsaSoloChiaveSched)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' UsaSoloChiaveSched widens the search to the whole schedule. In that case ChiaveSessione is
    ''' ignored.
    ''' </summary>
    Public Function RecuperaSchedulazioneCorsoGenerica(ByRef DBdata As OdbcConnection, _
                                                       ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal ChiaveSchedulazione As Integer, _
                                                       ByVal ChiaveSessione As Integer, _
                                                       Optional ByVal UsaSoloChiaveSched As Boolean = False) As SchedulazioneCorso
        Try

            Dim SQLquery As String = "SELECT * FROM dt_hr_dip_corsi_sched WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            SQLquery &= " AND CHIAVESCHED = " & ChiaveSchedulazione
            ' With the flag False, only the row with CHIAVECORSO 0 for that session qualifies.
            ' With it True, any row of the schedule can come back, including a row tied to a
            ' course.
            If Not UsaSoloChiaveSched Then
                SQLquery &= " AND CHIAVESESSIONE = " & ChiaveSessione
                SQLquery &= " AND CHIAVECORSO = 0"
            End If
            Dim DbRecordSet As IEnumerator(Of DataRow)

            DbRecordSet = Utility.GetIEnumerator(DBdata, DBdataTran, SQLquery, Nothing)
            If DbRecordSet Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLquery)
            End If

            Dim kSchedCorso As SchedulazioneCorso = Nothing
            While DbRecordSet.MoveNext
                kSchedCorso = RiempiStrutturaSchedulazioneCorso(DbRecordSet)
                Exit While
            End While

            Return kSchedCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes the session key before the schedule key, the reverse of the single-record lookups, so
    ''' positional callers must keep this order.
    ''' </summary>
    Public Function RecuperaListaSchedulazioni(ByVal ChiaveSessione As Integer, _
                                               ByVal ChiaveSchedulazione As Integer, _
                                               Optional ByVal ChiaveCorso As Integer = -1) As List(Of SchedulazioneCorso)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaSchedCorso As List(Of SchedulazioneCorso) = RecuperaListaSchedulazioni(DBdata, Nothing, ChiaveSessione, ChiaveSchedulazione, ChiaveCorso)
            DBdata.Close()
            Return ListaSchedCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaListaSchedulazioni(ByRef DBdata As OdbcConnection, _
                                               ByVal ChiaveSessione As Integer, _
                                               ByVal ChiaveSchedulazione As Integer, _
                                               Optional ByVal ChiaveCorso As Integer = -1) As List(Of SchedulazioneCorso)
        Try
            Return RecuperaListaSchedulazioni(DBdata, Nothing, ChiaveSessione, ChiaveSchedulazione, ChiaveCorso)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    Public Function RecuperaListaSchedulazioni(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal ChiaveSessione As Integer, _
                                               ByVal ChiaveSchedulazione As Integer, _
                                               Optional ByVal ChiaveCorso As Integer = -1) As List(Of SchedulazioneCorso)
        Try

            ' Returns every matching row as a list. The list is empty when nothing matches and is
            ' Nothing only when something fails.
            Dim SQLquery As String = "SELECT * FROM dt_hr_dip_corsi_sched"
            SQLquery &= " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"

            ' Session and schedule keys of 0 or lower remove their condition, while the course key
            ' is ignored only at -1 or lower. For example, (0, 0, -1) lists every row visible to
            ' the company, and (0, 7, 0) lists the rows with no course in schedule 7.
            If ChiaveSessione > 0 Then SQLquery &= " AND CHIAVESESSIONE = " & ChiaveSessione
            If ChiaveSchedulazione > 0 Then SQLquery &= " AND CHIAVESCHED = " & ChiaveSchedulazione
            If ChiaveCorso > -1 Then SQLquery &= " AND CHIAVECORSO = " & ChiaveCorso
            ' Rows come back in chronological order: by schedule date, then start, then end.
            SQLquery &= " ORDER BY DATASCHED, INIZIO, FINE"

            Dim DbRecordSet As IEnumerator(Of DataRow)

            DbRecordSet = Utility.GetIEnumerator(DBdata, DBdataTran, SQLquery, Nothing)
            If DbRecordSet Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLquery)
            End If

            Dim ListSchedCorso As New List(Of SchedulazioneCorso)
            While DbRecordSet.MoveNext
                ListSchedCorso.Add(RiempiStrutturaSchedulazioneCorso(DbRecordSet))
            End While

            Return ListSchedCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns its connection and returns Nothing on failure, in the same way as the other outer
    ''' overloads.
    ''' </summary>
    Public Function RecuperaListaSchedulazioniGruppo(ByVal ChiaveSchedulazione As Integer) As List(Of SchedulazioneCorso)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListSchedCorso As List(Of SchedulazioneCorso) = RecuperaListaSchedulazioniGruppo(DBdata, Nothing, ChiaveSchedulazione)
            DBdata.Close()
            Return ListSchedCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaListaSchedulazioniGruppo(ByRef DBdata As OdbcConnection, _
                                                     ByVal ChiaveSchedulazione As Integer) As List(Of SchedulazioneCorso)
        Try
            Return RecuperaListaSchedulazioniGruppo(DBdata, Nothing, ChiaveSchedulazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists all rows of one schedule that carry no course key, across every session of that
    ''' schedule. The result is empty, not Nothing, when there are none.
    ''' </summary>
    Public Function RecuperaListaSchedulazioniGruppo(ByRef DBdata As OdbcConnection, _
                                                     ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal ChiaveSchedulazione As Integer) As List(Of SchedulazioneCorso)
        Try
            Dim SQLquery As String = "SELECT * FROM dt_hr_dip_corsi_sched"
            SQLquery &= " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            SQLquery &= " AND CHIAVESCHED = " & ChiaveSchedulazione
            SQLquery &= " AND CHIAVECORSO = 0"
            Dim DbRecordSet As IEnumerator(Of DataRow)

            DbRecordSet = Utility.GetIEnumerator(DBdata, DBdataTran, SQLquery, Nothing)
            If DbRecordSet Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLquery)
            End If

            Dim ListSchedCorso As New List(Of SchedulazioneCorso)
            While DbRecordSet.MoveNext
                ListSchedCorso.Add(RiempiStrutturaSchedulazioneCorso(DbRecordSet))
            End While

            Return ListSchedCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a result of 0 (no matching course) into a logged failure. Callers therefore see -1
    ''' both for a missing course and for an error.
    ''' </summary>
    Public Function RecuperaChiaveAnagraficaDaSchedulazione(ByVal Schedulazione As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ChiaveAziende As Integer = RecuperaChiaveAnagraficaDaSchedulazione(DBdata, Nothing, Schedulazione)
            If Not ChiaveAziende > 0 Then Throw New Exception("er_RecuperaChiaveAnagraficaDaSchedulazione_" & Schedulazione)
            DBdata.Close()
            Return ChiaveAziende
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' There is no overload that takes only a connection, so callers without a transaction pass
    ''' Nothing explicitly.
    ''' </summary>
    Public Function RecuperaChiaveAnagraficaDaSchedulazione(ByRef DBdata As OdbcConnection, _
                                                            ByRef DBdataTran As OdbcTransaction, _
                                                            ByVal Schedulazione As Integer) As Integer
        Try
            ' Finds the courses in dt_hr_dip_corsi whose CHIAVE appears as CHIAVECORSO among the
            ' schedule's rows, and reads their CHIAVEANAGRAFICA. DISTINCT removes repeats, but
            ' only the first value is kept.
            Dim SQLquery As String = "SELECT DISTINCT CHIAVEANAGRAFICA FROM dt_hr_dip_corsi"
            SQLquery &= " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            SQLquery &= " AND CHIAVE IN (SELECT CHIAVECORSO FROM dt_hr_dip_corsi_sched"
            SQLquery &= " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            SQLquery &= " AND CHIAVESCHED = " & Schedulazione & ")"
            Dim DbRecordSet As IEnumerator(Of DataRow)

            ' Picks the GetIEnumerator overload without a transaction when none was given. The
            ' list and record lookups above pass Nothing straight through instead.
            If DBdataTran Is Nothing Then
                DbRecordSet = Utility.GetIEnumerator(DBdata, SQLquery, Nothing)
            Else
                DbRecordSet = Utility.GetIEnumerator(DBdata, DBdataTran, SQLquery, Nothing)
            End If

            If DbRecordSet Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLquery)
            End If

            ' Stays 0 when no row is found, so a result of 0 means not found, while -1 means the
            ' query failed.
            Dim Out As Integer = 0
            While DbRecordSet.MoveNext
                ' The column is converted implicitly to Integer. A DBNull would raise an exception
                ' here, which the Catch turns into -1.
                Out = DbRecordSet.Current("CHIAVEANAGRAFICA")
                Exit While
            End While

            Return Out
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Same contract as the anagrafica lookup: 0 from the inner overload becomes a logged -1.
    ''' </summary>
    Public Function RecuperaChiaveSessioneDaSchedulazione(ByVal Schedulazione As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ChiaveAziende As Integer = RecuperaChiaveSessioneDaSchedulazione(DBdata, Nothing, Schedulazione)
            If Not ChiaveAziende > 0 Then Throw New Exception("er_RecuperaChiaveSessioneDaSchedulazione_" & Schedulazione)
            DBdata.Close()
            Return ChiaveAziende
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaChiaveSessioneDaSchedulazione(ByRef DBdata As OdbcConnection, _
                                                          ByRef DBdataTran As OdbcTransaction, _
                                                          ByVal Schedulazione As Integer) As Integer
        Try
            ' Takes CHIAVESESSIONE from the first row of the schedule. With no ORDER BY, this
            ' assumes the rows of one schedule agree on the session, or accepts whichever row
            ' comes first.
            Dim SQLquery As String = "SELECT CHIAVESESSIONE FROM dt_hr_dip_corsi_sched"
            SQLquery &= " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            SQLquery &= " AND CHIAVESCHED = " & Schedulazione
            Dim DbRecordSet As IEnumerator(Of DataRow)

            If DBdataTran Is Nothing Then
                DbRecordSet = Utility.GetIEnumerator(DBdata, SQLquery, Nothing)
            Else
                DbRecordSet = Utility.GetIEnumerator(DBdata, DBdataTran, SQLquery, Nothing)
            End If

            If DbRecordSet Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLquery)
            End If

            Dim Out As Integer = 0
            While DbRecordSet.MoveNext
                Out = DbRecordSet.Current("CHIAVESESSIONE")
                Exit While
            End While

            Return Out
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The date is handled as an Integer throughout. A result of 0 means the course has no schedule
    ''' rows, and it is reported as -1 after logging.
    ''' </summary>
    Public Function RecuperaDataUltimaSchedulazioneCorsoDip(ByVal CorsoDip As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Data As Integer = RecuperaDataUltimaSchedulazioneCorsoDip(DBdata, Nothing, CorsoDip)
            If Not Data > 0 Then Throw New Exception("er_RecuperaDataUltimaSchedulazioneCorsoDip_" & CorsoDip)
            DBdata.Close()
            Return Data
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaDataUltimaSchedulazioneCorsoDip(ByRef DBdata As OdbcConnection, _
                                                            ByRef DBdataTran As OdbcTransaction, _
                                                            ByVal CorsoDip As Integer) As Integer
        Try
            ' COALESCE turns the NULL that MAX returns over an empty set into 0, so "no rows"
            ' stays distinguishable from a query error (-1).
            Dim SQLquery As String = "SELECT COALESCE(MAX(DATASCHED), 0) FROM dt_hr_dip_corsi_sched"
            SQLquery &= " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            SQLquery &= " AND CHIAVECORSO = " & CorsoDip
            ' Runs as a scalar command directly, unlike the enumerator-based lookups. DBdataTran
            ' may be Nothing.
            Dim DbCommand As New OdbcCommand(SQLquery, DBdata, DBdataTran)
            Dim Data As Integer = DbCommand.ExecuteScalar
            Return Data
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the schedule's course keys as a comma-separated string. For example, rows with keys
    ''' 12 and 15 give "12,15". No rows and a failure both give an empty string.
    ''' </summary>
    Public Function RecuperaListaChiaviCorsiDaChiaveSched(ByRef DBdata As OdbcConnection, _
                                                          ByRef DBdataTran As OdbcTransaction, _
                                                          ByVal Schedulazione As Integer) As String
        Try
            Dim SQLquery As String = "SELECT CHIAVECORSO FROM dt_hr_dip_corsi_sched"
            SQLquery &= " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            SQLquery &= " AND CHIAVESCHED = " & Schedulazione
            ' Rows without a course are left out, so a 0 never appears in the list.
            SQLquery &= " AND CHIAVECORSO <> 0"
            Dim DbRecordSet As IEnumerator(Of DataRow)

            If DBdataTran Is Nothing Then
                DbRecordSet = Utility.GetIEnumerator(DBdata, SQLquery, Nothing)
            Else
                DbRecordSet = Utility.GetIEnumerator(DBdata, DBdataTran, SQLquery, Nothing)
            End If

            If DbRecordSet Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLquery)
            End If

            Dim out As String = ""
            While DbRecordSet.MoveNext
                out &= DbRecordSet.Current("CHIAVECORSO") & ","
            End While

            ' Each key is followed by a comma while the string is built, so the trailing comma is
            ' trimmed here. A list that was already empty stays empty.
            Return out.TrimEnd(",")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Next schedule key is the table-wide maximum plus one, and it ignores DITTA, so keys are
    ''' unique across companies. For example, a maximum of 41 gives 42, and an empty table gives 1.
    ''' The result is read through the caller's connection and transaction. A return of 0 means
    ''' failure, since a real key is at least 1.
    ''' </summary>
    Public Function CreaChiaveNuovaSchedulazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As Integer
        Try
            Dim SQLquery As String = "SELECT COALESCE(MAX(CHIAVESCHED)+1,1) FROM dt_hr_dip_corsi_sched"
            Dim DbCommand As New OdbcCommand(SQLquery, DBdata, DBdataTran)
            Return DbCommand.ExecuteScalar
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Same scheme for session keys, counted independently of schedule keys. For example, a maximum
    ''' CHIAVESESSIONE of 9 gives 10, and 0 means failure.
    ''' </summary>
    Public Function CreaChiaveNuovaSessione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As Integer
        Try
            Dim SQLquery As String = "SELECT COALESCE(MAX(CHIAVESESSIONE)+1,1) FROM dt_hr_dip_corsi_sched"
            Dim DbCommand As New OdbcCommand(SQLquery, DBdata, DBdataTran)
            Return DbCommand.ExecuteScalar
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the full overload, passing PresenzaCorso.NonSpecificato, an empty string and
    ''' Nothing for the extra arguments.
    ''' </summary>
    Public Function InserisciSchedulazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                           ByVal ChiaveSchedulazione As Integer, ByVal ChiaveSessione As Integer, ByVal ChiaveCorso As Integer, _
                                           ByVal Data As Integer, ByVal Inizio As Decimal, ByVal Fine As Decimal) As Integer
        Try
            Dim KeySched As Integer = InserisciSchedulazione(DBdata, DBdataTran, ChiaveSchedulazione, ChiaveSessione, ChiaveCorso, Data, Inizio, Fine, PresenzaCorso.NonSpecificato, "", Nothing)
            ' A key of 0 from the full overload is treated as failure. The course key is included
            ' in the logged message, and 0 is returned to the caller.
            If KeySched = 0 Then Throw New Exception("er_InserisciSchedulazioneCorso_" & ChiaveCorso)
            Return KeySched
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

End Class
