' Reads and maintains rows of an_hr_squadre_magg keyed by CODICESQUADRA, and reads RichiestaFerie
' rows from dt_ferie, all through ODBC. Most operations form overload chains: the overload without
' a connection opens its own from Login.DBAziendaString (and, for writes, its own transaction),
' then delegates to the overload taking a connection and transaction, which builds the SQL and
' does the work. Core overloads log errors through Utility.LogRecord and report failure by
' returning Nothing, False or stResult.KO instead of throwing, so callers must check the return
' value. Reads see only rows whose DITTA is empty or equals Login.Azienda and whose STATO is NULL
' or empty; annulling writes STATO so rows drop out of every read, and restoring clears it.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Data.OleDb
Imports System.Web.HttpServerUtility
Imports Ionic.Zip
Imports System.Drawing.Printing
Imports Siberix.ReportWriter
Imports OfficeOpenXml
Imports System.Runtime.CompilerServices
Imports Siberix
Imports System.Collections.Specialized

Partial Public Class FunzioniHR

#Region "Maggiorazioni per squadra"

    ''' <summary>
    ''' Returns the active row with the given CHIAVE for the current company. If no row matches, the
    ''' result is a freshly constructed MaggiorazioneSquadra rather than Nothing; Nothing means the
    ''' query or the mapping failed. If several rows share the key, the loop keeps the last one
    ''' read.
    ''' </summary>
    Public Function RecuperaMaggiorazioneSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As MaggiorazioneSquadra
        Try
            Dim strQuery As String = "SELECT * FROM an_hr_squadre_magg WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '' ) AND CHIAVE = " & Chiave
            Dim righeDati As IEnumerator(Of DataRow)

            righeDati = Utility.GetIEnumerator(DBData, DBDataTran, strQuery)
            ' A Nothing enumerator is turned into an exception so the failure is logged together
            ' with the query text and the caller receives Nothing.
            If righeDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strQuery)

            Dim Maggiorazione As New MaggiorazioneSquadra
            While righeDati.MoveNext
                Maggiorazione = RiempiStrutturaMaggiorazioneSquadra(righeDati)
            End While
            Return Maggiorazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns its connection: it is opened here, closed on success and closed again in Finally if an
    ''' exception left it open. No transaction is started because the read changes nothing.
    ''' </summary>
    Public Function RecuperaListaMaggiorazioniSquadra(CodSquadra As String) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Lista As ArrayList = RecuperaListaMaggiorazioniSquadra(DBData, Nothing, CodSquadra)

            DBData.Close()

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses a caller-supplied, already open connection without a transaction; the caller keeps
    ''' ownership and must close it.
    ''' </summary>
    Public Function RecuperaListaMaggiorazioniSquadra(ByRef DBData As OdbcConnection, CodSquadra As String) As ArrayList
        Try
            Return RecuperaListaMaggiorazioniSquadra(DBData, Nothing, CodSquadra)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one item per active row of the team code, in whatever order the driver returns them,
    ''' since there is no ORDER BY. An empty ArrayList means no matches and Nothing means an error.
    ''' Appending "" before Trim keeps a Nothing code from throwing, because Nothing &amp; "" is an
    ''' empty string.
    ''' </summary>
    Public Function RecuperaListaMaggiorazioniSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodSquadra As String) As ArrayList
        Try
            Dim strQuery As String = "SELECT * FROM an_hr_squadre_magg WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            strQuery += " AND (STATO IS NULL OR STATO = '' ) AND CODICESQUADRA = '" & Utility.ValidateString((CodSquadra & "").Trim) & "'"
            Dim righeDati As IEnumerator(Of DataRow)

            righeDati = Utility.GetIEnumerator(DBData, DBDataTran, strQuery)
            If righeDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strQuery)

            Dim lista As New ArrayList
            While righeDati.MoveNext
                lista.Add(RiempiStrutturaMaggiorazioneSquadra(righeDati))
            End While
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns both connection and transaction. The core overload swallows its own exceptions and
    ''' returns False, so that False is rethrown here to route control into the Catch that rolls
    ''' back.
    ''' </summary>
    Public Function InserisciMaggiorazioneSquadra(CodSquadra As String, OraInizio As TimeSpan, OraFine As TimeSpan, Giustificativo As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            If Not InserisciMaggiorazioneSquadra(DBData, DBDataTran, CodSquadra, OraInizio, OraFine, Giustificativo) Then Throw New Exception("er_InserisciMaggiorazioneSquadra_" & CodSquadra)

            ' Commit must come before Close: closing a connection with a pending transaction rolls
            ' that transaction back.
            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so Rollback is
            ' attempted only once a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one active row (STATO empty, INUSE 0) stamped with session, user, application and
    ''' company from Login and the database CURRENT_TIMESTAMP. The command is bound to DBDataTran,
    ''' so it must be the transaction of DBData.
    ''' </summary>
    Public Function InserisciMaggiorazioneSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodSquadra As String, OraInizio As TimeSpan, OraFine As TimeSpan, Giustificativo As String) As Boolean
        Try
            Dim Sql As String = "INSERT INTO an_hr_squadre_magg(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICESQUADRA,ORAINIZIO,ORAFINE,GIUSTIFICATIVO)"
            Sql += " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The key is computed inside the INSERT as the current maximum plus one: existing keys
            ' 3 and 7 give 8, and an empty table gives COALESCE(NULL,1) = 1. The alias NEWK lets
            ' the subquery read the table being inserted into.
            Sql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_hr_squadre_magg AS NEWK),"
            Sql += "'" & Utility.ValidateString((CodSquadra & "").Trim) & "',"
            ' The TimeSpan's ticks become a Date counted from 1 January of year 1 so that HH:mm:ss
            ' can format it: 9 h 30 min becomes '09:30:00'. A span of a day or more wraps (25 h
            ' gives '01:00:00') and a negative span throws. Replace is needed because ':' in a
            ' .NET format string is the culture's time separator, which some cultures render as
            ' '.'.
            Sql += " '" & New Date(OraInizio.Ticks).ToString("HH:mm:ss").Replace(".", ":") & "',"
            Sql += " '" & New Date(OraFine.Ticks).ToString("HH:mm:ss").Replace(".", ":") & "',"
            Sql += "'" & Utility.ValidateString((Giustificativo & "").Trim) & "'"
            Sql += ")"

            Dim cmdSql As New OdbcCommand(Sql, DBData, DBDataTran)
            ' Zero affected rows counts as failure, so the caller receives False.
            If cmdSql.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciMaggiorazioneSquadra")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same ownership pattern as the insert wrapper: its own connection and transaction, committed
    ''' only when the core delete reports success.
    ''' </summary>
    Public Function EliminaMaggiorazioneSquadra(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            If Not EliminaMaggiorazioneSquadra(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaMaggiorazioneSquadra_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function EliminaMaggiorazioneSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim Where As StringCollection = New StringCollection From {"CHIAVE=" & Chiave}
            ' Succeeds only when DeleteRecord reports exactly one row: a key already gone (0) or a
            ' duplicated key (2 or more) both return False, and under the wrapper the transaction
            ' is rolled back. The filter is CHIAVE alone, so the row is removed whatever its DITTA
            ' or STATO.
            If Not Utility.DeleteRecord(DBData, DBDataTran, "an_hr_squadre_magg", Where) = 1 Then Throw New Exception("er_EliminaMaggiorazioneSquadra_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function EliminaListaMaggiorazioniSquadra(CodSquadra As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            If Not EliminaListaMaggiorazioniSquadra(DBData, DBDataTran, CodSquadra) Then Throw New Exception("er_EliminaListaMaggiorazioniSquadra_" & CodSquadra)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function EliminaListaMaggiorazioniSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodSquadra As String) As Boolean
        Try
            Dim Where As StringCollection = New StringCollection From {"CODICESQUADRA='" & Utility.ValidateString((CodSquadra & "").Trim) & "'"}
            ' Unlike the single delete, zero rows is success, so clearing a team with no rows
            ' returns True; only a negative count from DeleteRecord fails. The filter is
            ' CODICESQUADRA alone, so rows of any DITTA or STATO, annulled ones included, are
            ' removed.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_hr_squadre_magg", Where) < 0 Then Throw New Exception("er_EliminaListaMaggiorazioniSquadra_" & CodSquadra)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function AnnullaListaMaggiorazioniSquadra(CodSquadra As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            If Not AnnullaListaMaggiorazioniSquadra(DBData, DBDataTran, CodSquadra) Then Throw New Exception("er_AnnullaListaMaggiorazioniSquadra_" & CodSquadra)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function AnnullaListaMaggiorazioniSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodSquadra As String) As Boolean
        Try
            Dim Where As StringCollection = New StringCollection From {"CODICESQUADRA='" & Utility.ValidateString((CodSquadra & "").Trim) & "'"}
            ' Passes "A" as the STATO value for every row of the team; since all reads here
            ' require STATO to be NULL or empty, those rows vanish from lists, lookups and the
            ' overlap check. Zero affected rows still counts as success.
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_squadre_magg", "A", "STATO", Where) < 0 Then Throw New Exception("er_AnnullaListaMaggiorazioniSquadra_" & CodSquadra)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function RipristinaListaMaggiorazioniSquadra(CodSquadra As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            If Not RipristinaListaMaggiorazioniSquadra(DBData, DBDataTran, CodSquadra) Then Throw New Exception("er_RipristinaListaMaggiorazioniSquadra_" & CodSquadra)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RipristinaListaMaggiorazioniSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodSquadra As String) As Boolean
        Try
            Dim Where As StringCollection = New StringCollection From {"CODICESQUADRA='" & Utility.ValidateString((CodSquadra & "").Trim) & "'"}
            ' Reverse of the annul: an empty STATO passes the read filters again, so the rows
            ' reappear. The previous value is not checked, so rows that were never annulled are
            ' rewritten too.
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_squadre_magg", "", "STATO", Where) < 0 Then Throw New Exception("er_RipristinaListaMaggiorazioniSquadra_" & CodSquadra)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns SI if OraDa–OraA overlaps an active row of the team, NO if not, KO on error. A KO
    ''' from the core overload is rethrown so it is logged with the team code before KO is returned.
    ''' </summary>
    Public Function ControllaSovrapposizioneMaggiorazioni(CodSquadra As String, OraDa As TimeSpan, OraA As TimeSpan) As stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As stResult = ControllaSovrapposizioneMaggiorazioni(DBData, Nothing, CodSquadra, OraDa, OraA)
            If Result = TelnoVan.TelnoVan.stResult.KO Then Throw New Exception("er_ControllaSovrapposizioneMaggiorazioni_" & CodSquadra)

            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.KO
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ControllaSovrapposizioneMaggiorazioni(ByRef DBData As OdbcConnection, CodSquadra As String, OraDa As TimeSpan, OraA As TimeSpan) As stResult
        Try
            Return ControllaSovrapposizioneMaggiorazioni(DBData, Nothing, CodSquadra, OraDa, OraA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.KO
        End Try
    End Function
    Public Function ControllaSovrapposizioneMaggiorazioni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodSquadra As String, OraDa As TimeSpan, OraA As TimeSpan) As stResult
        Try
            ' Both bounds become zero-padded 24-hour strings, so comparing them as text in the SQL
            ' keeps clock order, e.g. '09:00:00' < '10:30:00'.
            Dim SOraDa As String = New Date(OraDa.Ticks).ToString("HH:mm:ss").Replace(".", ":")
            Dim SOraA As String = New Date(OraA.Ticks).ToString("HH:mm:ss").Replace(".", ":")

            Dim strSQL As String = "SELECT COUNT(*) FROM an_hr_squadre_magg WHERE (DITTA IS NULL OR DITTA = '' OR DITTA ='" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICESQUADRA = '" & Utility.ValidateString((CodSquadra & "").Trim) & "'"
            strSQL += " AND ("
            ' The four clauses catch a stored band that contains the new start, contains the new
            ' end, or starts or ends inside the new interval. Touching endpoints are not overlaps:
            ' with 08:00–10:00 stored, a new 10:00–12:00 fails every clause (10:00 > 10:00 and
            ' '10:00' < 10:00 are both false) and gives NO, while 09:00–11:00 satisfies the first
            ' clause and gives SI.
            strSQL += " (ORAINIZIO <= '" & SOraDa & "' AND ORAFINE > '" & SOraDa & "') OR (ORAINIZIO < '" & SOraA & "' AND ORAFINE >= '" & SOraA & "')"
            strSQL += " OR ('" & SOraDa & "' <= ORAINIZIO AND '" & SOraA & "' > ORAINIZIO) OR ('" & SOraDa & "' < ORAFINE AND '" & SOraA & "' >= ORAFINE)"
            strSQL += ")"

            Dim cmdSql As OdbcCommand = Nothing
            If DBData Is Nothing Then
                cmdSql = New Odbc.OdbcCommand(strSQL, DBData)
            Else
                cmdSql = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If

            ' ExecuteScalar returns an Object that is compared late-bound with 0; any positive
            ' count means at least one conflicting band.
            If cmdSql.ExecuteScalar > 0 Then
                Return TelnoVan.TelnoVan.stResult.SI
            Else
                Return TelnoVan.TelnoVan.stResult.NO
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.KO
        End Try
    End Function

#End Region
#Region "Ferie"

    ''' <summary>
    ''' Copies the columns of the current row into a RichiestaFerie; it only reads Current, so the
    ''' caller must already have called MoveNext. Current is late-bound on the non-generic
    ''' IEnumerator, and a value that cannot be converted to its property's type raises an exception
    ''' that is logged and makes the result Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRichiestaFerie(ByVal RigheDati As IEnumerator) As RichiestaFerie
        Try
            Dim RichiestaFerie As New RichiestaFerie With {.Chiave = RigheDati.Current("CHIAVE"),
                                                           .Dipendente = RigheDati.Current("DIPENDENTE"),
                                                           .Squadra = RigheDati.Current("SQUADRA"),
                                                           .DataInizio = RigheDati.Current("DATAINIZIO"),
                                                           .DataFine = RigheDati.Current("DATAFINE"),
                                                           .Descrizione = RigheDati.Current("DESCRIZIONE"),
                                                           .Applicazione = RigheDati.Current("APPLICAZIONE"),
                                                           .Approvazione = RigheDati.Current("APPROVAZIONE"),
                                                           .Giustificativo = RigheDati.Current("GIUSTIFICATIVO")}
            Return RichiestaFerie
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Self-contained lookup by CHIAVE that opens and closes its own connection without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRichiestaFerie(Chiave As Integer) As RichiestaFerie
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Richiesta As RichiestaFerie = RecuperaRichiestaFerie(DBData, Nothing, Chiave)

            DBData.Close()

            Return Richiesta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaRichiestaFerie(ByRef DBData As OdbcConnection, Chiave As Integer) As RichiestaFerie
        Try
            Return RecuperaRichiestaFerie(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRichiestaFerie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As RichiestaFerie
        Try
            Dim strQuery As String = "SELECT * FROM dt_ferie WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave
            Dim righeDati As IEnumerator(Of DataRow)

            righeDati = Utility.GetIEnumerator(DBData, DBDataTran, strQuery)
            If righeDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strQuery)

            ' As in the squadre lookup, a missing key yields an empty RichiestaFerie rather than
            ' Nothing, while a row that fails to map makes Ferie Nothing.
            Dim Ferie As New RichiestaFerie
            While righeDati.MoveNext
                Ferie = RiempiStrutturaRichiestaFerie(righeDati)
            End While
            Return Ferie
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaRichiestaFerieDaData(Squadra As String, Dipendente As String, Data As Integer, soloApprovata As Boolean) As RichiestaFerie
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Richiesta As RichiestaFerie = RecuperaRichiestaFerieDaData(DBData, Nothing, Squadra, Dipendente, Data, soloApprovata)

            DBData.Close()

            Return Richiesta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaRichiestaFerieDaData(ByRef DBData As OdbcConnection, Squadra As String, Dipendente As String, Data As Integer, soloApprovata As Boolean) As RichiestaFerie
        Try
            Return RecuperaRichiestaFerieDaData(DBData, Nothing, Squadra, Dipendente, Data, soloApprovata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds an active request covering Data, inclusive at both ends: with DATAINIZIO 10 and
    ''' DATAFINE 12, Data 10, 11 and 12 all match. APPLICAZIONE 0 rows apply regardless of team or
    ''' employee, 1 rows only when SQUADRA equals Squadra, and 2 rows only when DIPENDENTE equals
    ''' Dipendente.
    ''' </summary>
    Public Function RecuperaRichiestaFerieDaData(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Squadra As String, Dipendente As String, Data As Integer, soloApprovata As Boolean) As RichiestaFerie
        Try
            Dim strQuery As String = "SELECT * FROM dt_ferie WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strQuery += " AND DATAINIZIO <= " & Data & " AND DATAFINE >= " & Data
            strQuery += " AND ("
            strQuery += " (APPLICAZIONE = " & 0 & ")"
            strQuery += " OR (APPLICAZIONE = " & 1 & " AND SQUADRA = '" & Utility.ValidateString((Squadra & "").Trim) & "')"
            strQuery += " OR (APPLICAZIONE = " & 2 & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim) & "')"
            strQuery += ")"
            ' soloApprovata narrows the match to APPROVAZIONE equal to 4; otherwise requests in
            ' any approval state qualify.
            If soloApprovata Then strQuery += " AND APPROVAZIONE = " & 4
            Dim righeDati As IEnumerator(Of DataRow)

            righeDati = Utility.GetIEnumerator(DBData, DBDataTran, strQuery)
            If righeDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strQuery)

            ' When several requests cover the day, the last one read wins; with no ORDER BY, which
            ' one that is depends on the database's row order. With none, an empty RichiestaFerie
            ' comes back.
            Dim Ferie As New RichiestaFerie
            While righeDati.MoveNext
                Ferie = RiempiStrutturaRichiestaFerie(righeDati)
            End While
            Return Ferie
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
