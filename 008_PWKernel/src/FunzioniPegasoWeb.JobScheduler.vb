' Stores and reads the scheduler's job records (pw_jobscheduler) and job information rows
' (pw_jobmonitor_info) through ODBC, and checks whether a job may start, by looking at pw_lock and
' at pw_jobmonitor rows still running on the same queue. Most operations come as a set of
' overloads. A short one opens its own connection from Login.DBString. For writes it also starts a
' transaction, commits it when the inner call succeeds, and rolls it back otherwise. The inner
' overload runs on the caller's connection and, when one is given, the caller's transaction. Every
' method catches its own exceptions, logs them with Utility.LogRecord and returns a failure value
' (-1, Nothing or False) instead of throwing.
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports System.IO
Imports Ionic.Zip
Imports System.Web
Imports System.Data.Odbc
Imports System.Data
Imports TelnoVan.Exceptions
Imports TelnoVan.EXEParamHelper

Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Inserisce un record nella tabella PW_JOBMONITOR_INFO, per salvare informazioni / parametri associati ad un JOB schedulato
    ''' Ritorna la chiave SEQUENZA, oppure -1 come codice di errore
    ''' </summary>
    Public Function InserisciJobMonitorInfo(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ChiaveJob As Integer, Tipo As jobResultType, Codice As String, Parametri As List(Of JobInfoParam), Livello As jobResultLevel) As Integer

        ' The new key is computed inside the INSERT itself by the subquery on the table, then read
        ' back with a second query on the same connection and transaction. Failures of either step
        ' end up in the Catch and become -1.
        Try

            Dim strQuery As String
            ' ODBC binds "?" markers by position, not by the names given to AddWithValue. The six
            ' parameters added below must stay in the same order as the markers: USERINUSE,
            ' PWUTENTE, PWPROGRAMMA, DITTA, CODICE, PARAMETRI. INUSE is fixed to 0 and PRGINUSE
            ' and STATO to empty strings.
            strQuery = "INSERT INTO pw_jobmonitor_info (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            strQuery &= "CHIAVEJOB,TIPO,CODICE,PARAMETRI,LIVELLO)"
            strQuery &= " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' COALESCE gives key 1 when the table is empty. Otherwise the key is the highest
            ' existing key plus one, for example 41 when the current maximum is 40.
            strQuery &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_jobmonitor_info AS NEWK),"
            ' ChiaveJob, Tipo and Livello are written straight into the SQL text rather than bound
            ' as parameters, so they add no "?" marker.
            strQuery &= ChiaveJob & ","
            strQuery &= Tipo & ","
            strQuery &= "?,"
            strQuery &= "?,"
            strQuery &= Livello
            strQuery &= ");"

            Dim cmd As New OdbcCommand(strQuery, DBsys, DBsysTran)
            ' Appending "" turns a Nothing property into an empty string, so no parameter receives
            ' a null value.
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@CODICE", Utility.ValidateString(Codice & "", MatchType.NoSymbol) & "")
            ' The parameter list is first turned into a single string by EXEParamHelper.Serialize
            ' and then passed through the same ValidateString step as CODICE.
            cmd.Parameters.AddWithValue("@PARAMETRI", Utility.ValidateString(EXEParamHelper.Serialize(Parametri) & "", MatchType.NoSymbol) & "")
            ' Exactly one inserted row is accepted; any other count is treated as a failed insert.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_pw_jobmonitor_info")
            End If

            'Eseguo la query, per ritornare la chiave
            Dim kSequenza As Integer = 0
            ' The key is read back as the highest CHIAVE whose USERINUSE equals this session,
            ' which is the value just written in the INSERT above. Running on the same transaction
            ' lets the query see the row even before it is committed.
            strQuery = "SELECT MAX(CHIAVE) FROM pw_jobmonitor_info WHERE USERINUSE=?"
            cmd = New OdbcCommand(strQuery, DBsys, DBsysTran)
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")

            Dim ret As Object = cmd.ExecuteScalar

            ' MAX over no rows returns NULL, which leaves kSequenza at 0 and leads to the
            ' exception below.
            If ret IsNot Nothing AndAlso ret IsNot DBNull.Value Then
                kSequenza = Integer.Parse(CStr(ret))
            End If

            If kSequenza <= 0 Then
                Throw New Exception("er_Chiave")
            End If

            Return kSequenza

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try


    End Function

#Region "Job Scheduler"
    ''' <summary>
    ''' Expects an enumerator already positioned on a DataRow by MoveNext. Each column is read
    ''' through the row's late-bound default property by name and assigned to the matching field. A
    ''' missing column or a value that cannot be converted to the field's type raises an exception,
    ''' and the method then returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturajobScheduler(ByRef RigheDati As IEnumerator) As jobScheduler
        Try
            Dim Struttura As jobScheduler

            Struttura = New jobScheduler

            With Struttura
                .Chiave = RigheDati.Current("CHIAVE")
                .codiceJob = RigheDati.Current("CODICEJOB")
                .tipoJob = RigheDati.Current("TIPOJOB")
                .utenteImmissione = RigheDati.Current("UTENTEIMMISSIONE")
                .DataOraImmissione = RigheDati.Current("DATAORAIMMISSIONE")
                .sessionID = RigheDati.Current("SESSIONID")
                .Parametri = RigheDati.Current("PARAMETRI")
                .codaJob = RigheDati.Current("CODAJOB")
                .credentialUser = RigheDati.Current("CREDENTIALUSER")
                .credentialPwd = RigheDati.Current("CREDENTIALPWD")
                .Hide = RigheDati.Current("HIDE")
                .Ripeti = RigheDati.Current("RIPETI")
                .oraInizio = RigheDati.Current("ORAINIZIO")
                .oraFine = RigheDati.Current("ORAFINE")
                .Ricorsivo = RigheDati.Current("RICORSIVO")
                .nextStart = RigheDati.Current("NEXTSTART")
            End With

            Return Struttura


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection, delegates to the overload without a transaction and closes the
    ''' connection again. Any failure returns Nothing.
    ''' </summary>
    Public Function RecuperajobScheduler(chiave As Integer) As jobScheduler
        Dim cn As New OdbcConnection
        Try

            cn.ConnectionString = Login.DBString
            cn.Open()

            RecuperajobScheduler = RecuperajobScheduler(cn, Nothing, chiave)

            cn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The Finally closes the connection even when the delegated call or Open throws,
            ' because the Close inside the Try is skipped in that case.
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try
    End Function
    Public Function RecuperajobScheduler(ByRef DBsys As OdbcConnection, chiave As Integer) As jobScheduler
        Try
            Return RecuperajobScheduler(DBsys, Nothing, chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts from a new, empty jobScheduler, so a key with no matching row returns that empty
    ''' object rather than Nothing. If several rows matched, the last one read would win. A row that
    ''' fails to load makes the result Nothing.
    ''' </summary>
    Public Function RecuperajobScheduler(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, chiave As Integer) As jobScheduler
        Try
            Dim Risultato As New jobScheduler
            Dim strQuery As String
            ' The integer key is written into the SQL text, so the query has no parameters.
            strQuery = "SELECT * FROM pw_jobscheduler WHERE CHIAVE=" & chiave

            Dim cmd As OdbcCommand = Nothing
            ' The command is tied to the transaction only when one is supplied, so the same method
            ' serves callers inside and outside a transaction.
            If DBsysTran Is Nothing Then
                cmd = New OdbcCommand(strQuery, DBsys)
            Else
                cmd = New OdbcCommand(strQuery, DBsys, DBsysTran)
            End If
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            da.Fill(dt)

            Dim CorDati As IEnumerator
            CorDati = dt.Rows.GetEnumerator

            While CorDati.MoveNext
                Risultato = RiempiStrutturajobScheduler(CorDati)
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Wraps the insert in its own connection and transaction. It commits only when the inner
    ''' overload returns a positive key, and otherwise rolls back and returns -1.
    ''' </summary>
    Public Function InseriscijobScheduler(codiceJob As String,
                                          tipoJob As jobsType,
                                          utenteImmissione As String,
                                          DataOraImmissione As DateTime,
                                          SessionID As String,
                                          Parametri As String,
                                          codaJob As String,
                                          credentialUser As String,
                                          credentialPwd As String,
                                          Hide As Boolean,
                                          Ripeti As String,
                                          oraInizio As Decimal,
                                          oraFine As Decimal,
                                          Ricorsivo As Integer,
                                          nextStart As DateTime) As Integer
        Dim cn As New OdbcConnection
        Dim DbSysTran As OdbcTransaction = Nothing
        Try

            cn.ConnectionString = Login.DBString
            cn.Open()

            DbSysTran = cn.BeginTransaction()

            Dim ris As Integer = InseriscijobScheduler(cn, DbSysTran, codiceJob, tipoJob, utenteImmissione, DataOraImmissione, SessionID, Parametri, codaJob, credentialUser, credentialPwd, Hide, Ripeti, oraInizio, oraFine, Ricorsivo, nextStart)
            ' The inner overload signals failure with -1 instead of throwing. The exception here
            ' turns that into a rollback through the Catch below.
            If ris <= 0 Then
                Throw New Exception("er_InseriscijobScheduler")
            End If


            DbSysTran.Commit()

            Return ris
        Catch ex As Exception
            ' DbSysTran is still Nothing when Open or BeginTransaction fails, so there is nothing
            ' to roll back in that case.
            If DbSysTran IsNot Nothing Then DbSysTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and transaction and never commits. The caller owns the
    ''' transaction and decides whether the row stays. It returns the new CHIAVE, or -1 on any
    ''' failure, including an invalid license.
    ''' </summary>
    Public Function InseriscijobScheduler(
                                            ByRef DBsys As OdbcConnection,
                                            ByRef DBsysTran As OdbcTransaction,
                                            codiceJob As String,
                                            tipoJob As jobsType,
                                            utenteImmissione As String,
                                            DataOraImmissione As DateTime,
                                            SessionID As String,
                                            Parametri As String,
                                            codaJob As String,
                                            credentialUser As String,
                                            credentialPwd As String,
                                            Hide As Boolean,
                                            Ripeti As String,
                                            oraInizio As Decimal,
                                            oraFine As Decimal,
                                            Ricorsivo As Integer,
                                            nextStart As DateTime) As Integer
        Try

            ' The license check comes before any SQL, so an invalid license writes nothing.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim strQuery As String
            ' The eleven "?" markers are bound by position in this order: PWUTENTE, PWPROGRAMMA,
            ' DITTA, CODICEJOB, UTENTEIMMISSIONE, SESSIONID, PARAMETRI, CODAJOB, CREDENTIALUSER,
            ' CREDENTIALPWD, RIPETI. Adding or moving a column means keeping the AddWithValue
            ' calls below in the same order.
            strQuery = "INSERT INTO pw_jobscheduler (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            strQuery &= "CHIAVE,CODICEJOB,TIPOJOB,UTENTEIMMISSIONE,DATAORAIMMISSIONE,SESSIONID,PARAMETRI,CODAJOB,"
            strQuery &= "CREDENTIALUSER,CREDENTIALPWD,HIDE,RIPETI,ORAINIZIO,ORAFINE,RICORSIVO,NEXTSTART)"
            strQuery &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            strQuery &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_jobscheduler AS NEWK),"
            strQuery &= "?,"
            strQuery &= tipoJob & ","
            strQuery &= "?,"
            ' Dates are formatted with the invariant culture as yyyy-MM-dd HH:mm:ss, so the
            ' literal does not depend on the server's regional settings.
            strQuery &= "'" & DataOraImmissione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strQuery &= "?,"
            strQuery &= "?,"
            strQuery &= "?,"
            strQuery &= "?,"
            strQuery &= "?,"
            ' Hide is written as the integer returned by Utility.Convert_BooleanToInt, not as a
            ' boolean literal.
            strQuery &= Utility.Convert_BooleanToInt(Hide) & ","
            strQuery &= "?,"
            ' Decimal.ToString uses the current culture, so a comma decimal separator is replaced
            ' with a dot for SQL. For example, 7.1234567 rounds to 7.123457, which an Italian
            ' culture prints as "7,123457" and the Replace turns into "7.123457".
            strQuery &= Math.Round(oraInizio, 6).ToString.Replace(",", ".") & ","
            strQuery &= Math.Round(oraFine, 6).ToString.Replace(",", ".") & ","
            strQuery &= Ricorsivo & ","
            strQuery &= "'" & nextStart.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')"


            Dim cmd As New OdbcCommand(strQuery, DBsys, DBsysTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@CODICEJOB", Utility.ValidateString(codiceJob & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@UTENTEIMMISSIONE", Utility.ValidateString(utenteImmissione & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@SESSIONID", Utility.ValidateString(SessionID & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@PARAMETRI", Utility.ValidateString(Parametri & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@CODAJOB", Utility.ValidateString(codaJob & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@CREDENTIALUSER", Utility.ValidateString(credentialUser & "", MatchType.NoSymbol) & "")
            ' CREDENTIALPWD is bound as given, without the ValidateString step applied to the
            ' other text fields.
            cmd.Parameters.AddWithValue("@CREDENTIALPWD", credentialPwd & "")
            cmd.Parameters.AddWithValue("@RIPETI", Utility.ValidateString(Ripeti & "", MatchType.NoSymbol) & "")
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_pw_jobscheduler")
            End If

            'Eseguo la query, per ritornare la chiave
            Dim kSequenza As Integer = 0
            ' The key is read back as the highest CHIAVE matching the session, job code and
            ' inserting user. These are bound through the same ValidateString calls used for the
            ' insert, so the filter compares the values actually stored.
            strQuery = "SELECT MAX(CHIAVE) FROM pw_jobscheduler WHERE SESSIONID=? AND CODICEJOB=? AND UTENTEIMMISSIONE=?"
            cmd = New OdbcCommand(strQuery, DBsys, DBsysTran)
            cmd.Parameters.AddWithValue("@SESSIONID", Utility.ValidateString(SessionID & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@CODICEJOB", Utility.ValidateString(codiceJob & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@UTENTEIMMISSIONE", Utility.ValidateString(utenteImmissione & "", MatchType.NoSymbol) & "")

            Dim ret As Object = cmd.ExecuteScalar

            If ret IsNot Nothing AndAlso ret IsNot DBNull.Value Then
                kSequenza = Integer.Parse(CStr(ret))
            End If

            ' A missing or non-positive key is treated as a failed insert and returned as -1.
            If kSequenza <= 0 Then
                Throw New Exception("er_Chiave")
            End If


            Return kSequenza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wraps the update in its own connection and transaction. It commits only when the inner
    ''' overload reports success, and otherwise rolls back and returns False.
    ''' </summary>
    Public Function ModificaJobScheduler(
                                            Chiave As Integer,
                                            tipoJob As jobsType,
                                            Parametri As String,
                                            codaJob As String,
                                            credentialUser As String,
                                          credentialPwd As String,
                                          Hide As Boolean,
                                          Ripeti As String,
                                          oraInizio As Decimal,
                                          oraFine As Decimal,
                                          Ricorsivo As Integer,
                                          nextStart As DateTime) As Boolean
        Dim cn As New OdbcConnection
        Dim DbSysTran As OdbcTransaction = Nothing
        Try

            cn.ConnectionString = Login.DBString
            cn.Open()

            DbSysTran = cn.BeginTransaction()

            ' A False result from the inner overload is turned into an exception so that the Catch
            ' performs the rollback.
            If Not ModificaJobScheduler(cn, DbSysTran, Chiave, tipoJob, Parametri, codaJob, credentialUser, credentialPwd, Hide, Ripeti, oraInizio, oraFine, Ricorsivo, nextStart) Then
                Throw New Exception("er_ModificaJobScheduler")
            End If

            DbSysTran.Commit()

            cn.Close()
            Return True
        Catch ex As Exception
            If DbSysTran IsNot Nothing Then DbSysTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Updates the row with key Chiave on the caller's connection and transaction without
    ''' committing. It returns True only when exactly one row changed. CHIAVE, CODICEJOB,
    ''' UTENTEIMMISSIONE, DATAORAIMMISSIONE and DITTA are not touched.
    ''' </summary>
    Public Function ModificaJobScheduler(
                                            ByRef DBsys As OdbcConnection,
                                            ByRef DBsysTran As OdbcTransaction,
                                            Chiave As Integer,
                                            tipoJob As jobsType,
                                            Parametri As String,
                                            codaJob As String,
                                            credentialUser As String,
                                          credentialPwd As String,
                                          Hide As Boolean,
                                          Ripeti As String,
                                          oraInizio As Decimal,
                                          oraFine As Decimal,
                                          Ricorsivo As Integer,
                                          nextStart As DateTime) As Boolean
        Try

            Dim strQuery As String
            ' The eight "?" markers are bound by position: PWUTENTE, PWPROGRAMMA, SESSIONID,
            ' PARAMETRI, CODAJOB, CREDENTIALUSER, CREDENTIALPWD, RIPETI. tipoJob, Hide, the two
            ' hours, Ricorsivo, NEXTSTART and Chiave are written into the SQL text instead.
            strQuery = "UPDATE pw_jobscheduler SET "
            strQuery &= " PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?, PWPROGRAMMA=?,"
            strQuery &= " TIPOJOB=" & tipoJob & ","
            strQuery &= " SESSIONID=?,"
            strQuery &= " PARAMETRI=?,"
            strQuery &= " CODAJOB=?,"
            strQuery &= " CREDENTIALUSER=?,"
            strQuery &= " CREDENTIALPWD=?,"
            strQuery &= " HIDE=" & Utility.Convert_BooleanToInt(Hide) & ","
            strQuery &= " RIPETI=?,"
            strQuery &= " ORAINIZIO=" & Math.Round(oraInizio, 6).ToString.Replace(",", ".") & ","
            strQuery &= " ORAFINE=" & Math.Round(oraFine, 6).ToString.Replace(",", ".") & ","
            ' Here Ricorsivo is written as a quoted string, unlike the insert, which writes it as
            ' a bare number.
            strQuery &= " RICORSIVO='" & Utility.ValidateString(Ricorsivo & "", MatchType.NoSymbol) & "',"
            strQuery &= " NEXTSTART='" & nextStart.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            strQuery &= " WHERE CHIAVE=" & Chiave
            Dim cmd As New OdbcCommand(strQuery, DBsys, DBsysTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' SESSIONID is replaced with the session performing the update, not with a value
            ' passed by the caller.
            cmd.Parameters.AddWithValue("@SESSIONID", Login.SessionID & "")
            cmd.Parameters.AddWithValue("@PARAMETRI", Utility.ValidateString(Parametri & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@CODAJOB", Utility.ValidateString(codaJob & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@CREDENTIALUSER", Utility.ValidateString(credentialUser & "", MatchType.NoSymbol) & "")
            cmd.Parameters.AddWithValue("@CREDENTIALPWD", credentialPwd & "")
            cmd.Parameters.AddWithValue("@RIPETI", Utility.ValidateString(Ripeti & "", MatchType.NoSymbol) & "")

            ' An unknown Chiave affects zero rows and returns False, and the public wrapper then
            ' rolls back.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_edit_pw_jobscheduler")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Controlla che il codice lock specificato non sia lockato da qualcun altro
    ''' </summary>
    Public Function ControllaLock(codeSemaforo As String, codeDitta As String) As Boolean
        ' Opens its own connection and checks the lock outside any transaction. If the connection
        ' or the check fails, the code is reported as locked (False).
        Dim cn As New OdbcConnection
        Try

            cn.ConnectionString = Login.DBString
            cn.Open()


            ControllaLock = ControllaLock(cn, Nothing, codeSemaforo, codeDitta)

            cn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaLock = False
        Finally
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla che il codice lock specificato non sia lockato da qualcun altro
    ''' </summary>
    Public Function ControllaLock(ByRef DBsys As OdbcConnection, codeSemaforo As String, codeDitta As String) As Boolean
        Try

            Return ControllaLock(DBsys, Nothing, codeSemaforo, codeDitta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla che il codice lock specificato non sia lockato da qualcun altro
    ''' </summary>
    Public Function ControllaLock(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, codeSemaforo As String, codeDitta As String) As Boolean
        ' Returns True when the code is free and False when it is taken. Errors also return False,
        ' so a failed check blocks the job rather than letting it start.
        Try

            'Se il codeSemaforo è vuoto, lo lascio andare in esecuzione (così posso aggiungere liberamente JOB a piacimento, a cui non devo applicare il lock)
            If (codeSemaforo & "").Trim = "" Then Return True

            Dim strQuery As String
            ' Rows with a blank or NULL DITTA match every company, so such a lock applies across
            ' companies.
            strQuery = "SELECT PROPRIETARIO FROM pw_lock WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?)"
            strQuery &= " AND CODICE=?"

            Dim cmd As OdbcCommand = Nothing

            If DBsysTran Is Nothing Then
                cmd = New OdbcCommand(strQuery, DBsys)
            Else
                cmd = New OdbcCommand(strQuery, DBsys, DBsysTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", codeDitta & "")
            cmd.Parameters.AddWithValue("@CODICE", Utility.ValidateString(codeSemaforo & "", MatchType.NoSymbol) & "")


            Dim Lock As String = ""

            ' ExecuteScalar returns only the first column of the first matching row. When no row
            ' matches, it returns Nothing and Lock stays empty.
            Dim ret As Object = cmd.ExecuteScalar

            If ret IsNot Nothing AndAlso ret IsNot DBNull.Value Then
                Lock = ret.ToString
            End If

            ' Any non-blank owner, whoever it is, makes the code count as locked. A row with an
            ' empty or NULL owner counts as free.
            If Lock.Trim = "" Then Return True

            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna TRUE se la CodaJOB specificata è libera, quindi posso lanciare un JOB che implica l'uso della coda stessa.
    ''' </summary>
    Public Function ControllaCodaJob(ByRef DBsys As OdbcConnection, codaJob As String, codeDitta As String) As Boolean
        ' Delegates without a transaction. Errors give False, the same answer as a busy queue.
        Try
            Return ControllaCodaJob(DBsys, Nothing, codaJob, codeDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna TRUE se la CodaJOB specificata è libera, quindi posso lanciare un JOB che implica l'uso della coda stessa.
    ''' </summary>
    Public Function ControllaCodaJob(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, codaJob As String, codeDitta As String) As Boolean
        Try

            ' A blank queue name means the job uses no queue, and the method returns True without
            ' querying.
            If (codaJob & "").Trim <> "" Then
                'Se l'utente richiede di utilizzare una Coda, devo verificare che non ci siano JOB in "IN ESECUZIONE" per quella coda

                Dim strQuery As String
                ' Counts pw_jobmonitor rows on this queue whose STATOJOB is jobsState.inCorso.
                ' Rows with a blank or NULL DITTA are counted for every company.
                strQuery = "SELECT COUNT(*) FROM pw_jobmonitor WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?)"
                strQuery &= " AND CODAJOB=? AND STATOJOB=" & jobsState.inCorso

                Dim cmd As OdbcCommand = Nothing

                If DBsysTran Is Nothing Then
                    cmd = New OdbcCommand(strQuery, DBsys)
                Else
                    cmd = New OdbcCommand(strQuery, DBsys, DBsysTran)
                End If
                cmd.Parameters.AddWithValue("@DITTA", codeDitta & "")
                cmd.Parameters.AddWithValue("@CODAJOB", codaJob & "")

                Dim ris As Integer = 0
                Dim ret As Object = cmd.ExecuteScalar

                If ret IsNot Nothing AndAlso ret IsNot DBNull.Value Then
                    ris = Integer.Parse(CStr(ret))
                End If

                'Almeno 1 job in esecuzione sulla coda, quindi non posso lanciare quel JOB
                If ris > 0 Then Return False

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna TRUE se la CodaJOB specificata è libera, quindi posso lanciare un JOB che implica l'uso della coda stessa.
    ''' Ignora i JOB che sono presenti in stato BUSY ma che hanno CodiceJOB=JobDaEscludere, che veniva verificato prima del lancio, e quindi è normale che sia in BUSY
    ''' </summary>
    Public Function ControllaCodaJobEccettoJob(ByRef DBsys As OdbcConnection, codaJob As String, codeDitta As String, JobDaEscludere As String) As Boolean
        ' Delegates without a transaction. Errors give False, the same answer as a busy queue.
        Try
            Return ControllaCodaJobEccettoJob(DBsys, Nothing, codaJob, codeDitta, JobDaEscludere)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna TRUE se la CodaJOB specificata è libera, quindi posso lanciare un JOB che implica l'uso della coda stessa.
    ''' Ignora i JOB che sono presenti in stato BUSY ma che hanno CodiceJOB=JobDaEscludere, che veniva verificato prima del lancio, e quindi è normale che sia in BUSY
    ''' </summary>
    Public Function ControllaCodaJobEccettoJob(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, codaJob As String, codeDitta As String, JobDaEscludere As String) As Boolean
        ' Same check as ControllaCodaJob, with one extra condition that leaves the given job code
        ' out of the count.
        Try

            If (codaJob & "").Trim <> "" Then
                'Se l'utente richiede di utilizzare una Coda, devo verificare che non ci siano JOB in "IN ESECUZIONE" per quella coda

                Dim strQuery As String
                strQuery = "SELECT COUNT(*) FROM pw_jobmonitor WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?)"
                strQuery &= " AND CODAJOB=? AND STATOJOB=" & jobsState.inCorso
                ' With SQL comparison rules, rows whose CODICEJOB is NULL never satisfy <> and are
                ' not counted either. For example, if the only running row on the queue has
                ' CODICEJOB equal to JobDaEscludere, the count is 0 and the result is True.
                strQuery &= " AND CODICEJOB<>?"
                Dim cmd As OdbcCommand = Nothing

                If DBsysTran Is Nothing Then
                    cmd = New OdbcCommand(strQuery, DBsys)
                Else
                    cmd = New OdbcCommand(strQuery, DBsys, DBsysTran)
                End If
                cmd.Parameters.AddWithValue("@DITTA", codeDitta & "")
                cmd.Parameters.AddWithValue("@CODAJOB", codaJob & "")
                ' Parameters are bound in marker order: DITTA, CODAJOB, then the excluded job
                ' code.
                cmd.Parameters.AddWithValue("@CODICEJOB", JobDaEscludere & "")

                Dim ris As Integer = 0
                Dim ret As Object = cmd.ExecuteScalar

                If ret IsNot Nothing AndAlso ret IsNot DBNull.Value Then
                    ris = Integer.Parse(CStr(ret))
                End If

                'Almeno 1 job in esecuzione sulla coda, quindi non posso lanciare quel JOB
                If ris > 0 Then Return False

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every argument is optional. DataOraImmissione left at Nothing becomes DateTime.MinValue, and
    ''' tipoJob defaults to jobsType.system.
    ''' </summary>
    Public Function LanciaJob(Optional kJobSched As Integer = 0,
                              Optional codiceJob As String = "", Optional tipoJob As jobsType = jobsType.system,
                              Optional codeDitta As String = "",
                              Optional utenteImmissione As String = "",
                              Optional DataOraImmissione As DateTime = Nothing,
                              Optional SessionID As String = "",
                              Optional Parametri As String = "",
                              Optional codaJob As String = "",
                              Optional credentialUser As String = "",
                          Optional credentialPwd As String = "",
                          Optional Hide As Boolean = False,
                          Optional oraMinAvvio As Decimal = 0D,
                          Optional oraMaxAvvio As Decimal = 0D) As Integer

        ' Opens a dedicated connection and passes it to the overload that takes a connection. No
        ' transaction is started here.
        Dim cn As New OdbcConnection
        Try

            cn.ConnectionString = Login.DBString
            cn.Open()

            Dim ris As Integer = LanciaJob(cn, kJobSched, codiceJob, tipoJob, codeDitta, utenteImmissione, DataOraImmissione, SessionID, Parametri, codaJob, credentialUser, credentialPwd, Hide, oraMinAvvio, oraMaxAvvio)

            ' A negative result is turned into an exception whose message carries the job code, so
            ' the log shows which job failed. Zero or positive results are returned unchanged.
            If ris < 0 Then Throw New Exception("er_LanciaJob_" & codiceJob)

            cn.Close()

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes the connection on every exit path, including exceptions thrown before the
            ' Close inside the Try.
            If Not cn.State = ConnectionState.Closed Then cn.Close()
        End Try
    End Function

#End Region


End Class
