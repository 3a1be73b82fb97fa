' Reads and deletes shift-calendar data for the current company through ODBC. Each public
' operation comes as three overloads: one opens and closes its own connection from
' Login.DBAziendaString, one takes an open connection and passes a Nothing transaction, and one
' takes a connection and a transaction and does the real work. Every query on an_turni_calend
' keeps only rows whose DITTA is NULL, empty or Login.Azienda and whose STATO is NULL or empty. A
' calendar row targets either one employee (SQUADRA empty) or a comma-separated list of squads
' (DIPENDENTE empty). Errors are logged with Utility.LogRecord and returned as Nothing, False or
' -1 instead of being thrown.
Imports System
Imports System.IO
Imports System.Math
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports ConvalidateSerialKey
Imports System.Web
Imports System.Web.HttpUtility
Imports PWPasswordManager
Imports System.Text

Imports System.Data.SqlClient
Imports System.Data.Odbc

Imports Ionic.Zip


Partial Public Class FunzioniHR

#Region "Calendario turni"
    ''' <summary>
    ''' Deletes the shift with the given code inside its own transaction, and commits only when the
    ''' inner overload removes exactly one row.
    ''' </summary>
    Public Function EliminaTurno(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            'Calendario dei turni

            If EliminaTurno(DBData, DBDataTran, Codice) = False Then
                ' On failure the inner overload has already rolled the transaction back, so
                ' clearing the reference stops the Catch from calling Rollback on it a second
                ' time.
                DBDataTran = Nothing
                Throw New Exception("er_EliminaTurno_" & Codice)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' The transaction is still live here when BeginTransaction's later steps or Commit
            ' fail. Every failure path ends by returning False.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works inside the caller's connection and transaction. On failure it rolls back that
    ''' transaction itself, so any other pending work the caller did in it is undone too, and the
    ''' caller must not roll it back again.
    ''' </summary>
    Public Function EliminaTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            Dim Condizione As New System.Collections.Specialized.StringCollection
            ' Codice & "" turns Nothing into an empty string so Trim cannot fail. The value goes
            ' through Utility.ValidateString before it is quoted into the condition.
            Condizione.Add("CODICE = '" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & "'")

            ' Only a count of exactly 1 counts as success. Zero rows (an unknown code) and more
            ' than one row both throw and are treated as failure.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_turni", Condizione, True) = 1 Then Return True
            Throw New Exception("er_EliminaTurno_" & Codice)

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext and got True. If any of the five casts fails, for example on a NULL column, the
    ''' error is logged and Nothing is returned instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaCalendarioTurni(ByVal RigheDati As IEnumerator(Of DataRow)) As CalendarioTurni
        Try
            Return New CalendarioTurni With {.Anno = CType(RigheDati.Current.Item("ANNO"), Integer), _
                                             .Giorno = CType(RigheDati.Current.Item("GIORNO"), Integer), _
                                             .CodiceTurno = CType(RigheDati.Current.Item("CODICETURNO"), String), _
                                             .Squadra = CType(RigheDati.Current.Item("SQUADRA"), String), _
                                             .Dipendente = CType(RigheDati.Current.Item("DIPENDENTE"), String)}

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection just for this read and closes it in Finally whatever happens. No
    ''' transaction is used.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurni(ByVal Anno As Integer) As CalendarioTurni
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As CalendarioTurni

            Dim DBDataTran As OdbcTransaction = Nothing
            RitornoFunzione = RecuperaCalendarioTurni(DBData, DBDataTran, Anno)

            DBData.Close()

            Return RitornoFunzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurni(ByRef DBData As OdbcConnection, ByVal Anno As Integer) As CalendarioTurni
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Return RecuperaCalendarioTurni(DBData, DBDataTran, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads every row of the year, and each row replaces the previous result. The returned object
    ''' is therefore the last row in whatever order the database returns, since there is no ORDER
    ''' BY. With no rows it is a new empty CalendarioTurni; if the last row fails to map, it is
    ''' Nothing.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer) As CalendarioTurni

        Try
            Dim sb As New StringBuilder()
            sb.Append("SELECT * FROM an_turni_calend ")
            sb.Append("WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '' ) ")
            sb.Append("AND ANNO = " & Anno)

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sb.ToString, Nothing)
            ' A Nothing enumerator becomes an exception carrying the SQL text, so the query
            ' appears in the log.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sb.ToString)

            Dim CalendarioTurni As New CalendarioTurni

            While RigheDati.MoveNext

                CalendarioTurni = RiempiStrutturaCalendarioTurni(RigheDati)

            End While

            Return CalendarioTurni

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the single calendar entry that applies to the given employee or squad on one day,
    ''' using a connection opened and closed here.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurno(ByVal Anno As Integer, ByVal Giorno As Integer, ByVal Squadra As String, ByVal Dipendente As String) As CalendarioTurni

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As CalendarioTurni

            Dim DBDataTran As OdbcTransaction = Nothing
            RitornoFunzione = RecuperaCalendarioTurno(DBData, DBDataTran, Anno, Giorno, Squadra, Dipendente)

            DBData.Close()

            Return RitornoFunzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurno(ByRef DBData As OdbcConnection, ByVal Anno As Integer, ByVal Giorno As Integer, ByVal Squadra As String, ByVal Dipendente As String) As CalendarioTurni
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Return RecuperaCalendarioTurno(DBData, DBDataTran, Anno, Giorno, Squadra, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the entry for one year and day. It matches either a row assigned directly to
    ''' Dipendente with no squad, or a squad row whose list contains Squadra.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Giorno As Integer, ByVal Squadra As String, ByVal Dipendente As String) As CalendarioTurni

        Try
            Dim sb As New StringBuilder()
            sb.Append("SELECT * FROM an_turni_calend ")
            sb.Append("WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '' ) ")
            sb.Append("AND ANNO = " & Anno & " AND GIORNO = " & Giorno)
            sb.Append(" AND ((DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & "' AND SQUADRA = '')")
            ' Wrapping both the column and the value in commas matches whole list elements only.
            ' SQUADRA 'A1,B2' becomes ',A1,B2,', which matches '%,B2,%' but not '%,B,%'. With
            ' Squadra empty the pattern is '%,,%', which matches only lists that contain an empty
            ' element.
            sb.Append(" OR (DIPENDENTE = '' AND SQUADRA <> '' AND CONCAT(',',SQUADRA,',') LIKE '%," & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & ",%'))")

            'Priorita` ad un dipendente rispetto ad una squadra
            sb.Append(" ORDER BY DIPENDENTE DESC, SQUADRA DESC")

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sb.ToString, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sb.ToString)

            Dim CalendarioTurni As New CalendarioTurni

            While RigheDati.MoveNext

                CalendarioTurni = RiempiStrutturaCalendarioTurni(RigheDati)

                ' Only the first row is taken. The ORDER BY sorts DIPENDENTE descending, so a
                ' non-empty employee code comes before the empty code of a squad row, and the
                ' employee-specific entry wins when both exist.
                Exit While

            End While

            ' With no matching row this is a new, empty CalendarioTurni rather than Nothing.
            ' Nothing is returned only when an error occurred.
            Return CalendarioTurni

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds a per-day map of the entry that applies to the employee or squad over a range of
    ''' days, using its own connection.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurnoTraDate(ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Squadra As String, ByVal Dipendente As String) As Dictionary(Of Integer, CalendarioTurni)

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As Dictionary(Of Integer, CalendarioTurni)

            Dim DBDataTran As OdbcTransaction = Nothing
            RitornoFunzione = RecuperaCalendarioTurnoTraDate(DBData, DBDataTran, DataInizio, DataFine, Squadra, Dipendente)

            DBData.Close()

            Return RitornoFunzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurnoTraDate(ByRef DBData As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Squadra As String, ByVal Dipendente As String) As Dictionary(Of Integer, CalendarioTurni)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Return RecuperaCalendarioTurnoTraDate(DBData, DBDataTran, DataInizio, DataFine, Squadra, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Matches the same way as RecuperaCalendarioTurno, but over GIORNO BETWEEN DataInizio AND
    ''' DataFine with both ends included. The range is on GIORNO alone; no ANNO condition is added.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurnoTraDate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Squadra As String, ByVal Dipendente As String) As Dictionary(Of Integer, CalendarioTurni)

        Try
            Dim sb As New StringBuilder()
            sb.Append("SELECT * FROM an_turni_calend ")
            sb.Append("WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '' ) ")
            sb.Append("AND GIORNO BETWEEN " & DataInizio & " AND " & DataFine)
            sb.Append(" AND ( ")
            sb.Append("    (DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & "' AND SQUADRA = '') ")
            sb.Append("    OR (DIPENDENTE = '' AND SQUADRA <> '' AND CONCAT(',',SQUADRA,',') LIKE '%," & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & ",%') ")
            sb.Append(") ")

            ' Sorts by day first and then by DIPENDENTE descending. For each day this puts the
            ' employee row ahead of any squad rows, which the loop below relies on.
            sb.Append("ORDER BY GIORNO, DIPENDENTE DESC, SQUADRA DESC")

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sb.ToString, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sb.ToString)

            Dim CalendarioTurniGion As New Dictionary(Of Integer, CalendarioTurni)

            While RigheDati.MoveNext

                ' Keeps only the first row seen for each day, which is the employee entry if one
                ' exists; later rows for the same day are skipped. For DataInizio 10 and DataFine
                ' 12 the result has at most the keys 10, 11 and 12, and days with no match are
                ' absent.
                If CalendarioTurniGion.ContainsKey(CType(RigheDati.Current.Item("GIORNO"), Integer)) = False Then
                    ' If mapping the row fails, the day is stored with a Nothing value instead of
                    ' being left out.
                    CalendarioTurniGion.Add(CType(RigheDati.Current.Item("GIORNO"), Integer), RiempiStrutturaCalendarioTurni(RigheDati))
                End If

            End While

            Return CalendarioTurniGion

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Lists the squad-based shifts of a day, optionally narrowed to one employee's squad or to one
    ''' squad, using its own connection.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurniGiornalieri(ByVal Giorno As Integer, Optional ByVal FiltraPerDipendente As String = "", Optional ByVal FiltraPerSquadra As String = "") As Hashtable

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As Hashtable

            Dim DBDataTran As OdbcTransaction = Nothing
            RitornoFunzione = RecuperaCalendarioTurniGiornalieri(DBData, DBDataTran, Giorno, FiltraPerDipendente, FiltraPerSquadra)

            DBData.Close()

            Return RitornoFunzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurniGiornalieri(ByRef DBData As OdbcConnection, ByVal Giorno As Integer, Optional ByVal FiltraPerDipendente As String = "", Optional ByVal FiltraPerSquadra As String = "") As Hashtable
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Return RecuperaCalendarioTurniGiornalieri(DBData, DBDataTran, Giorno, FiltraPerDipendente, FiltraPerSquadra)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads only squad rows (SQUADRA set, DIPENDENTE empty) for the given GIORNO;
    ''' employee-specific rows are excluded.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurniGiornalieri(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, Optional ByVal FiltraPerDipendente As String = "", Optional ByVal FiltraPerSquadra As String = "") As Hashtable

        Try
            Dim sb As New StringBuilder()
            sb.Append("SELECT * FROM an_turni_calend ")
            sb.Append("WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '' ) ")
            sb.Append("AND GIORNO = " & Giorno)
            sb.Append(" AND SQUADRA <> '' AND DIPENDENTE = ''")

            ' The employee filter takes precedence: when both filters are given, FiltraPerSquadra
            ' is ignored.
            If (FiltraPerDipendente & "").Trim <> "" Then
                ' Looks up the employee's SQUADRA in an_hr_dip_coac for the same company and
                ' active state. It then matches that squad as a whole element of the calendar
                ' row's comma-wrapped squad list.
                sb.Append(" AND CONCAT (',', SQUADRA, ',') LIKE CONCAT('%,', (SELECT SQUADRA FROM an_hr_dip_coac WHERE ")
                sb.Append("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CODDIPENDENTE = '" & _
                          Utility.ValidateString((FiltraPerDipendente & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & "'), ',%')")

            ElseIf (FiltraPerSquadra & "").Trim <> "" Then
                sb.Append(" AND CONCAT (',', SQUADRA, ',') LIKE '%," & Utility.ValidateString((FiltraPerSquadra & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & ",%'")
            End If

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sb.ToString, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sb.ToString)

            Dim CalendarioTurni As New Hashtable

            While RigheDati.MoveNext
                ' Maps each shift code to its squad list. Hashtable.Add throws on a repeated
                ' CODICETURNO, so two rows with the same code make the whole call log the error
                ' and return Nothing.
                CalendarioTurni.Add(RigheDati.Current.Item("CODICETURNO"), RigheDati.Current.Item("SQUADRA"))
            End While

            Return CalendarioTurni

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Counts the employee-specific entries for one year and day, optionally for one employee or
    ''' for the members of one squad, using its own connection. A result of -1 signals an error.
    ''' </summary>
    Public Overloads Function RecuperaPresenzaTurniDiversi(ByVal Anno As Integer, ByVal Giorno As Integer, Optional ByVal FiltraPerDipendente As String = "", Optional ByVal FiltraPerSquadra As String = "") As Integer

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As Integer

            Dim DBDataTran As OdbcTransaction = Nothing
            RitornoFunzione = RecuperaPresenzaTurniDiversi(DBData, DBDataTran, Anno, Giorno, FiltraPerDipendente, FiltraPerSquadra)

            DBData.Close()

            Return RitornoFunzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction and also returns -1 on error.
    ''' </summary>
    Public Overloads Function RecuperaPresenzaTurniDiversi(ByRef DBData As OdbcConnection, ByVal Anno As Integer, ByVal Giorno As Integer, Optional ByVal FiltraPerDipendente As String = "", Optional ByVal FiltraPerSquadra As String = "") As Integer
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Return RecuperaPresenzaTurniDiversi(DBData, DBDataTran, Anno, Giorno, FiltraPerDipendente, FiltraPerSquadra)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the COUNT(*) of rows assigned directly to an employee (SQUADRA empty, DIPENDENTE
    ''' set). A result of 0 means no individual entry exists, and -1 means the query failed.
    ''' </summary>
    Public Overloads Function RecuperaPresenzaTurniDiversi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Giorno As Integer, Optional ByVal FiltraPerDipendente As String = "", Optional ByVal FiltraPerSquadra As String = "") As Integer

        Try
            Dim StringaSQL As String

            StringaSQL = "SELECT COUNT(*) FROM an_turni_calend "
            StringaSQL += "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '' ) "
            StringaSQL += "AND ANNO = " & Anno & " AND GIORNO = " & Giorno

            StringaSQL += " AND SQUADRA = '' AND DIPENDENTE <> ''"
            If (FiltraPerDipendente & "").Trim <> "" Then
                StringaSQL += " AND DIPENDENTE = '" & Utility.ValidateString((FiltraPerDipendente & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & "'"

            ElseIf (FiltraPerSquadra & "").Trim <> "" Then
                ' For the squad filter, employees are taken from an_hr_dip_coac where SQUADRA
                ' equals the value exactly. This differs from the squad-row queries, which treat
                ' SQUADRA as a list.
                StringaSQL += " AND DIPENDENTE IN (SELECT CODDIPENDENTE FROM an_hr_dip_coac WHERE " & _
                    "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') " & _
                    "AND SQUADRA = '" & Utility.ValidateString((FiltraPerSquadra & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & "')"

            End If

            Dim DatiTotali As OdbcCommand
            ' Binds the command to the transaction only when one is supplied, so the count sees
            ' uncommitted changes made in that transaction.
            If DBDataTran Is Nothing Then
                DatiTotali = New OdbcCommand(StringaSQL, DBData)
            Else
                DatiTotali = New OdbcCommand(StringaSQL, DBData, DBDataTran)
            End If

            Dim Conteggio As Integer = 0
            ' ExecuteScalar returns the single count value. It is converted to text and parsed,
            ' and a value that does not parse as Int32 is treated as a failure.
            If Int32.TryParse(CStr(DatiTotali.ExecuteScalar), Conteggio) = False Then
                Throw New Exception("er_RecuperaPresenzaTurniDiversi_" & Giorno)
            End If

            Return Conteggio

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Maps each employee to the shift code of their individual entry on a day, using its own
    ''' connection.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurniDiversi(ByVal Giorno As Integer, Optional ByVal FiltraPerDipendente As String = "", Optional ByVal FiltraPerSquadra As String = "") As Hashtable

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As Hashtable

            Dim DBDataTran As OdbcTransaction = Nothing
            RitornoFunzione = RecuperaCalendarioTurniDiversi(DBData, DBDataTran, Giorno, FiltraPerDipendente, FiltraPerSquadra)

            DBData.Close()

            Return RitornoFunzione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurniDiversi(ByRef DBData As OdbcConnection, ByVal Giorno As Integer, Optional ByVal FiltraPerDipendente As String = "", Optional ByVal FiltraPerSquadra As String = "") As Hashtable
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Return RecuperaCalendarioTurniDiversi(DBData, DBDataTran, Giorno, FiltraPerDipendente, FiltraPerSquadra)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads employee-specific rows for the day, filtered on GIORNO without ANNO. It applies the
    ''' same optional filters as RecuperaPresenzaTurniDiversi, with the employee filter again taking
    ''' precedence.
    ''' </summary>
    Public Overloads Function RecuperaCalendarioTurniDiversi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Giorno As Integer, Optional ByVal FiltraPerDipendente As String = "", Optional ByVal FiltraPerSquadra As String = "") As Hashtable

        Try
            Dim sb As New StringBuilder()
            sb.Append("SELECT * FROM an_turni_calend ")
            sb.Append("WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '' ) ")
            sb.Append("AND GIORNO = " & Giorno)
            sb.Append(" AND SQUADRA = '' AND DIPENDENTE <> ''")

            If (FiltraPerDipendente & "").Trim <> "" Then
                sb.Append(" AND DIPENDENTE = '" & Utility.ValidateString((FiltraPerDipendente & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & "'")

            ElseIf (FiltraPerSquadra & "").Trim <> "" Then
                sb.Append(" AND DIPENDENTE IN (SELECT CODDIPENDENTE FROM an_hr_dip_coac WHERE " & _
                    "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') " & _
                    "AND SQUADRA = '" & Utility.ValidateString((FiltraPerSquadra & "").Trim, TelnoVan.TelnoVan.MatchType.NotFuzzy) & "')")

            End If

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sb.ToString, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sb.ToString)

            Dim CalendarioTurni As New Hashtable

            While RigheDati.MoveNext
                ' Keeps only the first row per employee, so a repeated DIPENDENTE does not throw
                ' as a repeated shift code does in the squad version. With no ORDER BY, which of
                ' several rows comes first depends on the database.
                If CalendarioTurni.ContainsKey(RigheDati.Current.Item("DIPENDENTE")) = False Then _
                    CalendarioTurni.Add(RigheDati.Current.Item("DIPENDENTE"), RigheDati.Current.Item("CODICETURNO"))
            End While

            Return CalendarioTurni

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Boolean check over an optional range of days, both ends defaulting to 0. It opens its own
    ''' connection, delegates to the overload that takes a transaction, and returns False on any
    ''' error.
    ''' </summary>
    Public Overloads Function RecuperaPresenzaCalendario(Optional ByVal DataInizio As Integer = 0, Optional ByVal DataFine As Integer = 0) As Boolean

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As Boolean

            Dim DBDataTran As OdbcTransaction = Nothing
            RitornoFunzione = RecuperaPresenzaCalendario(DBData, DBDataTran, DataInizio, DataFine)

            DBData.Close()

            Return RitornoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes a Nothing transaction and the same range to the overload that takes a transaction, on
    ''' the caller's open connection.
    ''' </summary>
    Public Overloads Function RecuperaPresenzaCalendario(ByRef DBData As OdbcConnection, Optional ByVal DataInizio As Integer = 0, Optional ByVal DataFine As Integer = 0) As Boolean
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Return RecuperaPresenzaCalendario(DBData, DBDataTran, DataInizio, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
