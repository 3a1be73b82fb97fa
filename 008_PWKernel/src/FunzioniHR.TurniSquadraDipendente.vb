' Reads and writes the shift calendar table an_turni_calend, where a row with an empty DIPENDENTE
' assigns a shift code to one or more comma-separated teams (SQUADRA) on a day, and a row with a
' DIPENDENTE assigns a shift to one employee. Most operations come as overloads: the outer one
' opens its own connection from Login.DBAziendaString, and for writes its own transaction, then
' delegates to the overload that takes a caller's connection and transaction and builds and runs
' the SQL text. Every query limits rows to the current Login.Azienda or to a NULL or empty DITTA,
' and keeps only rows whose STATO is NULL or empty. Days travel as yyyyMMdd integers. Errors are
' logged through Utility.LogRecord and returned as False or Nothing instead of being rethrown.
Imports System.Data.Odbc

Partial Public Class FunzioniHR




    ''' <summary>
    ''' Returns True when at least one team row exists for the company, optionally within a day
    ''' range; any error also yields False, so a failure looks the same as an empty calendar.
    ''' </summary>
    Public Overloads Function RecuperaPresenzaCalendario(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Optional ByVal DataInizio As Integer = 0, Optional ByVal DataFine As Integer = 0) As Boolean
        Try
            Dim SQLStr As String = "SELECT COUNT(*) FROM an_turni_calend WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' A bound is appended only when Utility.IsDate accepts it, so a value it rejects
            ' leaves that side of the range open.
            If Utility.IsDate(DataInizio) Then SQLStr &= " AND GIORNO >= " & DataInizio
            If Utility.IsDate(DataFine) Then SQLStr &= " AND GIORNO <= " & DataFine
            ' Restricts the count to team rows; employee rows never count here.
            SQLStr &= " AND DIPENDENTE = ''"
            Dim DBCmd As OdbcCommand = Nothing
            ' Enlists the command in the caller's transaction only when one is supplied, so the
            ' method also works on a bare connection.
            If DBDataTran Is Nothing Then DBCmd = New OdbcCommand(SQLStr, DBData) Else DBCmd = New OdbcCommand(SQLStr, DBData, DBDataTran)
            ' COUNT(*) comes back as an Object and is compared with zero after implicit
            ' conversion.
            If DBCmd.ExecuteScalar > 0 Then Return True Else Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained variant: opens and closes its own connection and runs the query without a
    ''' transaction; the Finally block closes the connection even when the query fails.
    ''' </summary>
    Public Function RecuperaSettimanaDaCalendario_SQUADRE(ByVal DataSettimana As Integer, ByVal FiltraSquadra As String) As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RIT As Hashtable = RecuperaSettimanaDaCalendario_SQUADRE(DBData, Nothing, DataSettimana, FiltraSquadra)
            DBData.Close()
            Return RIT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Variant for a caller that already holds an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaSettimanaDaCalendario_SQUADRE(ByRef DBData As OdbcConnection, ByVal DataSettimana As Integer, ByVal FiltraSquadra As String) As Hashtable
        Try
            Return RecuperaSettimanaDaCalendario_SQUADRE(DBData, Nothing, DataSettimana, FiltraSquadra)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a week map for teams: an outer Hashtable keyed by trimmed team code, each holding an
    ''' inner Hashtable keyed by DayOfWeek with the shift code as value. Returns an empty table when
    ''' no rows match and Nothing on any error.
    ''' </summary>
    Public Function RecuperaSettimanaDaCalendario_SQUADRE(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataSettimana As Integer, ByVal FiltraSquadra As String) As Hashtable
        Try
            ' Throwing routes an invalid date to the Catch block, so the caller receives Nothing.
            If Utility.IsDate(DataSettimana) = False Then Throw New Exception("er_DataSettimana_" & DataSettimana)
            ' ParseExact takes a String, so the integer is converted implicitly; for example
            ' 20240612 becomes the date 12 June 2024, and the week bounds come from the utility
            ' functions on the next lines.
            Dim DataInizio As DateTime = System.DateTime.ParseExact(DataSettimana, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim DataSett As DateTime
            DataSett = Utility.FirstDayOfWeek(DataInizio)
            Dim DataFine As DateTime = Utility.LastDayOfWeek(DataInizio)
            Dim SQLStr As String = "SELECT * FROM an_turni_calend WHERE (DITTA IS NULL OR DITTA = '" & Login.Azienda & "' or ditta ='') AND (STATO IS NULL OR STATO = '')"
            SQLStr &= " AND GIORNO >= " & DataSett.ToString("yyyyMMdd") & " AND GIORNO <= " & DataFine.ToString("yyyyMMdd") & " AND DIPENDENTE = ''"
            ' SQUADRA holds a comma-separated list; wrapping it in commas and matching '%,X,%'
            ' finds X only as a whole element, so for a row with "A1,B2" the filter B2 matches
            ' while B does not.
            If (FiltraSquadra & "").Trim <> "" Then SQLStr &= " AND CONCAT(',', SQUADRA, ',') LIKE '%," & Utility.ValidateString((FiltraSquadra & "").Trim, TelnoVan.TelnoVan.MatchType.ContainAtStart) & ",%'"
            Dim ListaRecordDT As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQLStr, Nothing)
            ' Treats a missing enumerator as a failed query rather than as an empty result.
            If ListaRecordDT Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLStr)
            Dim RIT As New Hashtable
            Dim Squadra As String = ""
            Dim Giorno As String = ""
            While ListaRecordDT.MoveNext
                ' Concatenating with an empty string turns a NULL SQUADRA into "", which then
                ' yields no team entries.
                Squadra = (ListaRecordDT.Current("SQUADRA") & "").trim
                Giorno = ListaRecordDT.Current("GIORNO")
                DataInizio = System.DateTime.ParseExact(Giorno, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                ' A row listing several teams contributes its shift to each of them.
                Dim ListaSquadre() As String = Squadra.Split(",")
                For Each TmpSquadra As String In ListaSquadre
                    If (TmpSquadra & "").Trim <> "" Then
                        ' Rechecks the filter per element because a matching row can list other
                        ' teams too; with filter B2 and row "A1,B2" only B2 is added.
                        If (FiltraSquadra & "").Trim = "" OrElse (FiltraSquadra & "").Trim <> "" AndALso (FiltraSquadra & "").Trim = (TmpSquadra & "").trim Then
                            If RIT.ContainsKey((TmpSquadra & "").trim) = False Then RIT.Add((TmpSquadra & "").trim, New Hashtable)
                            ' The first row returned for a team and weekday wins and later ones
                            ' are ignored; the query has no ORDER BY, so the database's return
                            ' order decides.
                            If Not RIT((TmpSquadra & "").trim).ContainsKey(DataInizio.DayOfWeek) Then RIT((TmpSquadra & "").trim).add(DataInizio.DayOfWeek, (ListaRecordDT.Current("CODICETURNO") & "").Trim)
                        End If
                    End If
                Next
            End While
            Return RIT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Self-contained variant that opens and closes its own connection and uses no transaction.
    ''' </summary>
    Public Function RecuperaSettimanaDaCalendario_DIPENDENTE(ByVal DataSettimana As Integer, ByVal Dipendente As String) As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RIT As Hashtable = RecuperaSettimanaDaCalendario_DIPENDENTE(DBData, Nothing, DataSettimana, Dipendente)
            DBData.Close()
            Return RIT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Variant for a caller that already holds an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaSettimanaDaCalendario_DIPENDENTE(ByRef DBData As OdbcConnection, ByVal DataSettimana As Integer, ByVal Dipendente As String) As Hashtable
        Try
            Return RecuperaSettimanaDaCalendario_DIPENDENTE(DBData, Nothing, DataSettimana, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one employee's week as a Hashtable keyed by DayOfWeek with the shift code as value,
    ''' using the same week bounds as the team version. Returns an empty table when nothing matches
    ''' and Nothing on error.
    ''' </summary>
    Public Function RecuperaSettimanaDaCalendario_DIPENDENTE(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataSettimana As Integer, ByVal Dipendente As String) As Hashtable
        Try
            If Utility.IsDate(DataSettimana) = False Then Throw New Exception("er_DataSettimana_" & DataSettimana)
            Dim DataInizio As DateTime = System.DateTime.ParseExact(DataSettimana, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim DataSett As DateTime
            DataSett = Utility.FirstDayOfWeek(DataInizio)
            Dim DataFine As DateTime = Utility.LastDayOfWeek(DataInizio)
            Dim SQLStr As String = "SELECT * FROM an_turni_calend WHERE (DITTA IS NULL OR DITTA = '" & Login.Azienda & "' or ditta = '') AND (STATO IS NULL OR STATO = '')"
            SQLStr &= " AND GIORNO >= " & DataSett.ToString("yyyyMMdd") & " AND GIORNO <= " & DataFine.ToString("yyyyMMdd") & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "'"
            Dim ListaRecordDT As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQLStr, Nothing)
            If ListaRecordDT Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLStr)
            Dim RIT As New Hashtable
            Dim Giorno As String = ""
            While ListaRecordDT.MoveNext
                ' An empty Dipendente would select team rows, because those store DIPENDENTE as
                ' ''; this check drops them, so the result stays empty.
                If (ListaRecordDT.Current("DIPENDENTE") & "").trim <> "" Then
                    Giorno = ListaRecordDT.Current("GIORNO")
                    DataInizio = System.DateTime.ParseExact(Giorno, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                    ' The first row returned for a weekday wins and duplicates for the same day
                    ' are ignored.
                    If Not RIT.ContainsKey(DataInizio.DayOfWeek) Then RIT.Add(DataInizio.DayOfWeek, (ListaRecordDT.Current("CODICETURNO") & "").Trim)
                End If
            End While
            Return RIT
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Wraps the insert in its own transaction, committed only when the inner call reports success.
    ''' </summary>
    Public Function InserisciTurnoSquadra(ByVal Giorno As Integer, ByVal Turno As String, ByVal Squadra As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The inner overload returns False instead of throwing, so the result is turned into
            ' an exception to reach the rollback path.
            If InserisciTurnoSquadra(DBData, DBDataTran, Giorno, Turno, Squadra) = False Then Throw New Exception("er_InserisciTurnoSquadra_" & Giorno & "_" & Turno & "_" & Squadra)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Rolls back only if BeginTransaction succeeded; a failure to open leaves DBDataTran
            ' as Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts a team row with INUSE 0, an empty STATO and an empty DIPENDENTE. No existing row is
    ''' checked for, so a second insert for the same day and shift makes the update and delete for
    ''' that pair fail, since both require exactly one affected row.
    ''' </summary>
    Public Function InserisciTurnoSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, ByVal Turno As String, ByVal Squadra As String) As Boolean
        Try
            Dim SQLStr As String = "INSERT INTO an_turni_calend(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, ANNO, GIORNO, CODICETURNO, DIPENDENTE, SQUADRA) VALUES "
            SQLStr &= "(0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '', "
            ' An invalid Giorno makes ParseExact throw, so the method returns False; 20240612
            ' gives ANNO 2024.
            Dim DataInizio As DateTime = System.DateTime.ParseExact(Giorno, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            SQLStr &= DataInizio.ToString("yyyy") & ","
            SQLStr &= Giorno & ","
            SQLStr &= "'" & Utility.ValidateString((Turno & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "',"
            SQLStr &= "'',"
            SQLStr &= "'" & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "'"
            SQLStr &= ");"
            Dim DBCmd As New OdbcCommand(SQLStr, DBData, DBDataTran)
            ' Exactly one inserted row counts as success; any other count is reported as failure.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciTurnoSquadra_" & Giorno & "_" & Turno & "_" & Squadra)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Note the argument order (Giorno, Dipendente, Turno), which differs from the team insert's
    ''' (Giorno, Turno, Squadra).
    ''' </summary>
    Public Function InserisciDipendenteTurno(ByVal Giorno As Integer, ByVal Dipendente As String, ByVal Turno As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If InserisciDipendenteTurno(DBData, DBDataTran, Giorno, Dipendente, Turno) = False Then Throw New Exception("er_InserisciDipendenteTurno_" & Giorno & "_" & Dipendente & "_" & Turno)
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
    ''' Inserts an employee row with an empty SQUADRA, the mirror image of the team row, so the two
    ''' kinds stay distinguishable by which column is empty.
    ''' </summary>
    Public Function InserisciDipendenteTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, ByVal Dipendente As String, ByVal Turno As String) As Boolean
        Try
            Dim SQLStr As String = "INSERT INTO an_turni_calend(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, ANNO, GIORNO, CODICETURNO, DIPENDENTE, SQUADRA) VALUES "
            SQLStr &= "(0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '', "
            Dim DataInizio As DateTime = System.DateTime.ParseExact(Giorno, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            SQLStr &= DataInizio.ToString("yyyy") & ","
            SQLStr &= Giorno & ","
            SQLStr &= "'" & Utility.ValidateString((Turno & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "',"
            SQLStr &= "'" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "',"
            SQLStr &= "''"
            SQLStr &= ");"
            Dim DBCmd As New OdbcCommand(SQLStr, DBData, DBDataTran)
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciDipendenteTurno_" & Giorno & "_" & Dipendente & "_" & Turno)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function ModificaTurnoSquadra(ByVal Giorno As Integer, ByVal Turno As String, ByVal Squadra As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If ModificaTurnoSquadra(DBData, DBDataTran, Giorno, Turno, Squadra) = False Then Throw New Exception("er_ModificaTurnoSquadra_" & Giorno & "_" & Turno & "_" & Squadra)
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
    ''' Replaces the whole team list of the team row identified by day and shift code; to add a team
    ''' the caller passes the complete comma-separated list.
    ''' </summary>
    Public Function ModificaTurnoSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, ByVal Turno As String, ByVal Squadra As String) As Boolean
        Try
            Dim SQLStr As String = "UPDATE an_turni_calend SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', "
            SQLStr &= " SQUADRA = '" & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "'"
            SQLStr &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND GIORNO = " & Giorno
            SQLStr &= " AND CODICETURNO = '" & Utility.ValidateString((Turno & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "'"
            SQLStr &= " AND DIPENDENTE = ''"
            Dim DBCmd As New OdbcCommand(SQLStr, DBData, DBDataTran)
            ' Zero or several matching rows both count as failure, so the outer overload rolls
            ' back in either case.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTurnoSquadra_" & Giorno & "_" & Turno & "_" & Squadra)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes inside its own transaction, committing only when exactly one row was removed.
    ''' </summary>
    Public Function EliminaTurnoSquadra(ByVal Giorno As Integer, ByVal Turno As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If EliminaTurnoSquadra(DBData, DBDataTran, Giorno, Turno) = False Then Throw New Exception("er_EliminaTurnoSquadra_" & Giorno & "_" & Turno)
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
    ''' Removes the team row identified by day and shift code; DIPENDENTE = '' keeps employee rows
    ''' with the same shift out of the match.
    ''' </summary>
    Public Function EliminaTurnoSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, ByVal Turno As String) As Boolean
        Try
            Dim Filtro As New Specialized.StringCollection
            Filtro.Add("(DITTA IS NULL OR DITTA = '" & Login.Azienda & "' or ditta ='') AND (STATO IS NULL OR STATO = '')")
            Filtro.Add("GIORNO = " & Giorno)
            Filtro.Add("CODICETURNO = '" & Utility.ValidateString((Turno & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "'")
            Filtro.Add("DIPENDENTE = ''")
            ' Any count other than one, including zero when the row is already gone, is reported
            ' as failure.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_turni_calend", Filtro, True) <> 1 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the update inside its own transaction and rolls back unless exactly one row changed.
    ''' </summary>
    Public Function ModificaDipendenteTurno(ByVal Giorno As Integer, ByVal Dipendente As String, ByVal Turno As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If ModificaDipendenteTurno(DBData, DBDataTran, Giorno, Dipendente, Turno) = False Then Throw New Exception("er_ModificaDipendenteTurno_" & Giorno & "_" & Dipendente & "_" & Turno)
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
    ''' Changes the shift code of one employee's row for a day; the row is found by employee and an
    ''' empty SQUADRA, so team rows are never touched.
    ''' </summary>
    Public Function ModificaDipendenteTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, ByVal Dipendente As String, ByVal Turno As String) As Boolean
        Try
            Dim SQLStr As String = "UPDATE an_turni_calend SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', "
            SQLStr &= " CODICETURNO = '" & Utility.ValidateString((Turno & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "'"
            SQLStr &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND GIORNO = " & Giorno
            SQLStr &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "'"
            SQLStr &= " AND SQUADRA = ''"
            Dim DBCmd As New OdbcCommand(SQLStr, DBData, DBDataTran)
            ' Requires exactly one updated row, so an employee with no row for that day gets
            ' False.
            If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaDipendenteTurno_" & Giorno & "_" & Dipendente & "_" & Turno)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the delete inside its own transaction and rolls back unless exactly one row was
    ''' removed.
    ''' </summary>
    Public Function EliminaDipendenteTurno(ByVal Giorno As Integer, ByVal Dipendente As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If EliminaDipendenteTurno(DBData, DBDataTran, Giorno, Dipendente) = False Then Throw New Exception("er_EliminaDipendenteTurno_" & Giorno & "_" & Dipendente)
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
    ''' Removes an employee's row for a day; there is no SQUADRA condition, so an empty Dipendente
    ''' matches team rows and succeeds only when exactly one of them exists that day.
    ''' </summary>
    Public Function EliminaDipendenteTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, ByVal Dipendente As String) As Boolean
        Try
            Dim Filtro As New Specialized.StringCollection
            Filtro.Add("(DITTA IS NULL OR DITTA = '" & Login.Azienda & "' or ditta ='') AND (STATO IS NULL OR STATO = '')")
            Filtro.Add("GIORNO = " & Giorno)
            Filtro.Add("DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.All) & "'")
            ' Any count other than one is reported as failure so that the outer transaction rolls
            ' back.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_turni_calend", Filtro, True) <> 1 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
