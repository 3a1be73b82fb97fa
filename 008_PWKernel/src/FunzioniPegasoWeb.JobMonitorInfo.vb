' Records background jobs in pw_jobmonitor and their result rows in pw_jobmonitor_info: it inserts
' a job, moves it through its states, deletes jobs with their info rows, and reads info rows back.
' Most operations come as a chain of overloads. The outermost opens its own connection from
' Login.DBString. A middle one reuses an open connection. The innermost takes the caller's
' connection and transaction and runs the SQL. Wrappers that start a transaction commit on success
' and roll back on failure. Errors are logged through Utility.LogRecord with Login.Utente and
' returned as -1, False or Nothing instead of being thrown.
Imports TelnoVan.TelnoVan
Imports TelnoVan.XmlNode
Imports version = PWKernel.Utility.CoreUtilities.CoreVersion
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports System.IO
Imports TelnoVan.Exceptions
Imports TelnoVan.Extensions

Partial Public Class FunzioniPegasoWeb

  ''' <summary>
  ''' Inserts one job row inside the caller's transaction and returns its CHIAVE, or -1 on any
  ''' failure. The session columns (USERINUSE, PWUTENTE, PWPROGRAMMA, DITTA) come from Login, not
  ''' from the parameters. That matters, because the key is read back afterwards by matching
  ''' USERINUSE to Login.SessionID. The caller owns the transaction, so nothing is rolled back here.
  ''' </summary>
  Public Function InserisciJobMonitor(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, ByVal codiceJob As String, ByVal tipoJob As jobsType, ByVal utenteImmissione As String, ByVal DataOraImmissione As Date, ByVal SessionID As String, ByVal Parametri As String, ByVal codaJob As String, ByVal kJobSched As Integer, ByVal credentialUser As String, ByVal credentialPwd As String, ByVal Hide As Boolean, ByVal oraMinAvvio As Decimal, ByVal oraMaxAvvio As Decimal) As Integer
    Try
      Dim OKCode As Integer = 0
      Dim strSQL As String

      '***Inserimento record in jobmonitor
      strSQL = "INSERT INTO pw_jobmonitor (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
      strSQL &= "CODICEJOB,TIPOJOB,UTENTEIMMISSIONE,DATAORAIMMISSIONE,SESSIONID,PARAMETRI,CODAJOB,INIZIO,FINE,STATOJOB,AVANZAMENTO,NOTEESITO,KJOBSCHED,ANALIZZATO,CREDENTIALUSER,CREDENTIALPWD,HIDE,ORAMINAVVIO,ORAMAXAVVIO)"
      strSQL &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
      ' The key is computed inside the INSERT itself, as the current maximum plus one. COALESCE
      ' makes the first key 1 on an empty table; with a highest key of 41 the new row gets 42.
      strSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_jobmonitor AS NEWK),"
      strSQL &= "'" & Utility.ValidateString(codiceJob & "", MatchType.SQL) & "',"
      ' The enum is concatenated as its numeric value, unquoted, into a numeric column.
      strSQL &= tipoJob & ","
      strSQL &= "'" & Utility.ValidateString(utenteImmissione & "", MatchType.SQL) & "',"
      ' Invariant culture keeps the date literal in yyyy-MM-dd HH:mm:ss whatever the server locale
      ' is.
      strSQL &= "'" & DataOraImmissione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
      strSQL &= "'" & Utility.ValidateString(SessionID & "", MatchType.SQL) & "',"
      strSQL &= "'" & Utility.ValidateString(Parametri & "", MatchType.SQL) & "',"
      strSQL &= "'" & Utility.ValidateString(codaJob & "", MatchType.SQL) & "',"
      ' A new job starts with null INIZIO and FINE, STATOJOB 0, and empty AVANZAMENTO and
      ' NOTEESITO. aggJobMonitorState later fills INIZIO and FINE.
      strSQL &= "null,null,"
      strSQL &= "0,"
      strSQL &= "'','',"
      strSQL &= kJobSched & ","
      strSQL &= "0,"
      strSQL &= "'" & Utility.ValidateString(credentialUser & "", MatchType.SQL) & "',"
      strSQL &= "'" & Utility.ValidateString(credentialPwd & "", MatchType.SQL) & "',"
      strSQL &= Utility.Convert_BooleanToInt(Hide) & ","
      ' Rounds to two decimals and swaps a decimal comma for a dot, so the SQL stays numeric under
      ' cultures such as Italian. For example, 8.5 prints as "8,5" there and is written as 8.5.
      strSQL &= Math.Round(oraMinAvvio, 2).ToString().Replace(",", ".") & ","
      strSQL &= Math.Round(oraMaxAvvio, 2).ToString().Replace(",", ".") & ");"

      Dim SqlCommand As New Odbc.OdbcCommand(strSQL, DBsys, DBsysTran)
      OKCode = SqlCommand.ExecuteNonQuery

      ' Anything other than exactly one affected row is treated as a failed insert.
      If OKCode <> 1 Then Throw New Exception("er_insert_pw_jobmonitor")

      '***Recupera chiave appena inserita
      OKCode = 0
      ' Runs in the same transaction, so the uncommitted row is visible. It returns the highest
      ' key written under this session ID, which is the row just inserted.
      strSQL = "SELECT MAX(CHIAVE) FROM pw_jobmonitor WHERE USERINUSE='" & Login.SessionID & "'"
      SqlCommand = New Odbc.OdbcCommand(strSQL, DBsys, DBsysTran)

      Dim num As Object = SqlCommand.ExecuteScalar
      ' A null or DBNull result leaves OKCode at 0, which the next check turns into a failure.
      If num IsNot Nothing AndAlso num IsNot DBNull.Value Then OKCode = Integer.Parse(CStr(num))

      If OKCode <= 0 Then Throw New Exception("er_Chiave")

      Return OKCode

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Standalone version: opens a connection, runs the update in its own transaction and commits. On
  ''' failure it rolls back and returns False. The Finally block closes the connection on every
  ''' path.
  ''' </summary>
  Public Function aggJobMonitorState(ByVal kJob As Integer, ByVal statoJob As jobsState, ByVal Avanzamento As String, ByVal noteEsito As String) As Boolean

    Dim DBsys As New Odbc.OdbcConnection
    Dim DBsysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBsys.ConnectionString = Login.DBString
      DBsys.Open()
      DBsysTran = DBsys.BeginTransaction

      If Not aggJobMonitorState(DBsys, DBsysTran, kJob, statoJob, Avanzamento, noteEsito) Then Throw New Exception("er_aggJobMonitorState")

      DBsysTran.Commit()
      DBsys.Close()
      Return True
    Catch ex As Exception
      ' DBsysTran stays Nothing if Open or BeginTransaction failed, so rollback is only attempted
      ' once a transaction exists.
      If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return False
    Finally
      If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Starts a transaction on the caller's already open connection and commits or rolls it back
  ''' here. It does not close the connection, which stays owned by the caller.
  ''' </summary>
  Public Function aggJobMonitorState(ByRef DBsys As Odbc.OdbcConnection, ByVal kJob As Integer, ByVal statoJob As jobsState, ByVal Avanzamento As String, ByVal noteEsito As String) As Boolean
    Dim DBsysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBsysTran = DBsys.BeginTransaction

      If Not aggJobMonitorState(DBsys, DBsysTran, kJob, statoJob, Avanzamento, noteEsito) Then Throw New Exception("er_aggJobMonitorState")

      DBsysTran.Commit()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Core update inside the caller's transaction. It first loads the row through
  ''' RecuperajobMonitor, and a Chiave of 0 or less there means the job was not found. It then
  ''' builds the SET clause piece by piece from the requested state and the optional texts.
  ''' </summary>
  Public Function aggJobMonitorState(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, ByVal kJob As Integer, ByVal statoJob As jobsState, ByVal Avanzamento As String, ByVal noteEsito As String) As Boolean

    Try
      '***Recupero record da modificare per verificare dati correlati
      Dim Record As jobMonitor
      Record = RecuperajobMonitor(DBsys, DBsysTran, kJob)
      If Record.Chiave <= 0 Then Throw New Exception("er_RecuperajobMonitor_" & kJob)

      '***Update
      Dim strSQL As String
      strSQL = "UPDATE pw_jobmonitor"
      strSQL &= " SET STATOJOB=" & statoJob & ","
      ' INIZIO is stamped only the first time the job enters inCorso. A Year of 1 is the default
      ' Date (0001-01-01), meaning no start was recorded. Sending inCorso again therefore keeps
      ' the original start time.
      If statoJob = jobsState.inCorso AndAlso Record.Inizio.Year = 1 Then strSQL &= " INIZIO=CURRENT_TIMESTAMP,"
      ' Completato, Errore and Locked each stamp FINE, and they do so every time one of them is
      ' sent, not only the first time.
      If statoJob = jobsState.Completato OrElse _
         statoJob = jobsState.Errore OrElse _
         statoJob = jobsState.Locked Then strSQL &= " FINE=CURRENT_TIMESTAMP,"
      ' Nothing leaves AVANZAMENTO untouched, while an empty string overwrites it with ''.
      ' NOTEESITO on the next line follows the same rule.
      If Avanzamento IsNot Nothing Then strSQL &= " AVANZAMENTO='" & Utility.ValidateString(Avanzamento & "", MatchType.SQL) & "',"
      If noteEsito IsNot Nothing Then strSQL &= " NOTEESITO='" & Utility.ValidateString(noteEsito & "", MatchType.SQL) & "'"
      ' Removes the comma left by the last optional clause. For example, Completato with both
      ' texts Nothing gives "SET STATOJOB=n, FINE=CURRENT_TIMESTAMP," and loses the final comma
      ' before WHERE is appended.
      strSQL = strSQL.TrimEnd(","c)
      strSQL &= " WHERE CHIAVE=" & kJob

      Dim SqlCommand As New Odbc.OdbcCommand(strSQL, DBsys, DBsysTran)
      Dim OKCode As Integer = SqlCommand.ExecuteNonQuery

      ' Exactly one row must change; zero means the key vanished between the read and the update.
      If OKCode <> 1 Then Throw New Exception("er_update_pw_jobmonitor_" & kJob)

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Standalone bulk delete in its own connection and transaction. It returns the number of job
  ''' rows deleted, or -1, and any failure undoes every deletion made in the loop.
  ''' </summary>
  Public Function EliminaJobMonitor(ByVal Codice As String, ByVal Tipo As String, ByVal UtenteImm As String, ByVal Stato As String, ByVal GestisciSystemJob As Boolean) As Integer

    Dim DBsys As New Odbc.OdbcConnection
    Dim DBsysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBsys.ConnectionString = Login.DBString
      DBsys.Open()
      DBsysTran = DBsys.BeginTransaction

      Dim EliminateCount As Integer = EliminaJobMonitor(DBsys, DBsysTran, Codice, Tipo, UtenteImm, Stato, GestisciSystemJob)
      If EliminateCount < 0 Then Throw New Exception("er_EliminaJobMonitor")

      DBsysTran.Commit()
      DBsys.Close()

      Return EliminateCount

    Catch ex As Exception
      If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    Finally
      If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Runs the bulk delete in a new transaction on the caller's connection, leaving the connection
  ''' open.
  ''' </summary>
  Public Function EliminaJobMonitor(ByRef DBsys As Odbc.OdbcConnection, ByVal Codice As String, ByVal Tipo As String, ByVal UtenteImm As String, ByVal Stato As String, ByVal GestisciSystemJob As Boolean) As Integer
    Dim DBsysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBsysTran = DBsys.BeginTransaction

      Dim EliminateCount As Integer = EliminaJobMonitor(DBsys, DBsysTran, Codice, Tipo, UtenteImm, Stato, GestisciSystemJob)
      If EliminateCount < 0 Then Throw New Exception("er_EliminaJobMonitor")

      DBsysTran.Commit()
      Return EliminateCount
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Selects the keys that match the filters, then deletes each one through the single-key overload
  ''' in the same transaction. The result is the sum of the per-key counts. A negative result from
  ''' any key aborts with -1, and the wrapping transaction is expected to roll back earlier
  ''' deletions.
  ''' </summary>
  Public Function EliminaJobMonitor(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Tipo As String, ByVal UtenteImm As String, ByVal Stato As String, ByVal GestisciSystemJob As Boolean) As Integer
    Try
      Dim EliminateCount As Integer = 0

      Dim strSQL As String = "SELECT CHIAVE FROM pw_jobmonitor WHERE"
      ' The WHERE clause starts with the condition Utility.SQL_DittaStato builds on the DITTA
      ' column, so every later filter is appended with AND.
      strSQL &= Utility.SQL_DittaStato(True, False, "DITTA", "")
      ' Without GestisciSystemJob, only two kinds of job qualify. The first is user jobs submitted
      ' by the current Login.Utente. The second is system jobs whose CODICEJOB matches an
      ' an_backgroundtask row with AVVIABILEMANUALMENTE 'true'. The D format writes the enum
      ' values as numbers.
      If Not GestisciSystemJob Then strSQL &= String.Format(" AND ((TIPOJOB={0:D} AND UTENTEIMMISSIONE='{1}') OR (TIPOJOB={2:D} AND (SELECT AVVIABILEMANUALMENTE FROM an_backgroundtask WHERE an_backgroundtask.CODICE=pw_jobmonitor.CODICEJOB)='true'))", jobsType.user, Login.Utente, jobsType.system)
      ' Empty filter arguments are skipped, so calling with all of them empty deletes everything
      ' the visibility rules above allow.
      If Codice.IsNotEmpty Then strSQL &= String.Format(" AND CODICEJOB='{0}'", Utility.ValidateString(Codice, MatchType.SQL))
      If Tipo.IsNotEmpty Then strSQL &= String.Format(" AND TIPOJOB='{0}'", Utility.ValidateString(Tipo, MatchType.SQL))
      If UtenteImm.IsNotEmpty Then strSQL &= String.Format(" AND UTENTEIMMISSIONE='{0}'", Utility.ValidateString(UtenteImm, MatchType.SQL))
      ' Stato must parse as an integer; otherwise Integer.Parse throws and the method returns -1.
      If Stato.IsNotEmpty Then strSQL &= String.Format(" AND STATOJOB={0}", Integer.Parse(Utility.ValidateString(Stato, MatchType.SQL)))
      ' Jobs in state inCorso are always excluded, whatever filters were passed.
      strSQL &= String.Format(" AND STATOJOB <> {0:D}", jobsState.inCorso)

      Dim reader As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBsys, DBsysTran, strSQL, Nothing)
      While reader.MoveNext()
        ' The same connection and transaction are passed on, so the job row and its info rows are
        ' deleted atomically with the rest of the batch.
        Dim EliminationResult As Integer = EliminaJobMonitor(DBsys, DBsysTran, CInt(reader.Current("CHIAVE")))
        If EliminationResult < 0 Then Throw New Exception("er_EliminaJobMonitor " & reader.Current("CHIAVE"))
        EliminateCount = EliminateCount + EliminationResult
      End While

      Return EliminateCount
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Deletes one job by key in its own connection and transaction, returning the delete count or
  ''' -1.
  ''' </summary>
  Public Function EliminaJobMonitor(ByVal Chiave As Integer) As Integer

    Dim DBsys As New Odbc.OdbcConnection
    Dim DBsysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBsys.ConnectionString = Login.DBString
      DBsys.Open()
      DBsysTran = DBsys.BeginTransaction

      Dim OkCode As Integer = EliminaJobMonitor(DBsys, DBsysTran, Chiave)
      If OkCode < 0 Then Throw New Exception("er_EliminaJobMonitor")

      DBsysTran.Commit()
      DBsys.Close()
      Return OkCode
    Catch ex As Exception
      If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    Finally
      If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Deletes one job in a new transaction on the caller's connection, which is left open.
  ''' </summary>
  Public Function EliminaJobMonitor(ByRef DBsys As Odbc.OdbcConnection, ByVal Chiave As Integer) As Integer
    Dim DBsysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBsysTran = DBsys.BeginTransaction

      Dim OkCode As Integer = EliminaJobMonitor(DBsys, DBsysTran, Chiave)
      If OkCode < 0 Then Throw New Exception("er_EliminaJobMonitor")

      DBsysTran.Commit()
      Return OkCode
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Deletes the job row first, then every pw_jobmonitor_info row whose CHIAVEJOB equals the key.
  ''' The return value is the count from the first delete only, so a key with no job row can return
  ''' 0 even if info rows were removed.
  ''' </summary>
  Public Function EliminaJobMonitor(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Integer
    Try
      Dim OkCode As Integer = Utility.DeleteRecord(DBsys, DBsysTran, "pw_jobmonitor", New Specialized.StringCollection() From {"CHIAVE=" & Chiave}, True)
      If OkCode < 0 Then Throw New Exception("er_DeleteRecord pw_jobmonitor CHIAVE=" & Chiave)

      ' The info delete's count is ignored; only a negative result counts as failure.
      If Utility.DeleteRecord(DBsys, DBsysTran, "pw_jobmonitor_info", New Specialized.StringCollection() From {"CHIAVEJOB=" & Chiave}, True) < 0 Then Throw New Exception("er_DeleteRecord pw_jobmonitor_info CHIAVEJOB=" & Chiave)

      Return OkCode
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Copies the six columns of the enumerator's current DataRow into a jobResultInfo. Any missing
  ''' column or failed conversion is logged and yields Nothing.
  ''' </summary>
  Private Function RiempiStrutturaJobMonitorInfo(ByRef RigheDati As IEnumerator) As jobResultInfo
    Try
      Dim Result As New jobResultInfo
      Result.Chiave = RigheDati.Current("CHIAVE")
      Result.ChiaveJob = RigheDati.Current("CHIAVEJOB")
      Result.Tipo = RigheDati.Current("TIPO")
      Result.Codice = RigheDati.Current("CODICE")
      Result.Parametri = RigheDati.Current("PARAMETRI")
      Result.Livello = RigheDati.Current("LIVELLO")
      Return Result
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens a connection and reads without a transaction, closing the connection in Finally.
  ''' </summary>
  Public Function RecuperajobMonitorInfo(ByVal chiave As Integer) As jobResultInfo

    Dim DBsys As New Odbc.OdbcConnection

    Try
      DBsys.ConnectionString = Login.DBString
      DBsys.Open()
      Dim result = RecuperajobMonitorInfo(DBsys, Nothing, chiave)
      DBsys.Close()
      Return result
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Passes Nothing as the transaction, so the read runs directly on the connection without
  ''' starting one.
  ''' </summary>
  Public Function RecuperajobMonitorInfo(ByRef DBsys As Odbc.OdbcConnection, ByVal chiave As Integer) As jobResultInfo
    Try
      Return RecuperajobMonitorInfo(DBsys, Nothing, chiave)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Reads one info row by its own CHIAVE, not by job key. If no row matches, the result is the
  ''' empty jobResultInfo created at the start rather than Nothing. Nothing is returned only on
  ''' error.
  ''' </summary>
  Public Function RecuperajobMonitorInfo(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, ByVal chiave As Integer) As jobResultInfo

    Try
      Dim Record As New jobResultInfo

      Dim strSQL As String = "SELECT * FROM pw_jobmonitor_info WHERE CHIAVE=" & chiave

      Dim SqlCommand As Odbc.OdbcCommand = Nothing
      ' OdbcCommand is built with or without a transaction depending on whether the caller
      ' supplied one.
      If DBsysTran Is Nothing Then
        SqlCommand = New Odbc.OdbcCommand(strSQL, DBsys)
      Else
        SqlCommand = New Odbc.OdbcCommand(strSQL, DBsys, DBsysTran)
      End If

      Dim dataAdapter As New Odbc.OdbcDataAdapter(SqlCommand)
      Dim dataTableTool As New DataTable
      dataAdapter.Fill(dataTableTool)
      Dim RigheTool As IEnumerator = dataTableTool.Rows.GetEnumerator
      While RigheTool.MoveNext
        ' Each matching row overwrites Record, so if several rows matched, the last one read would
        ' be returned.
        Record = RiempiStrutturaJobMonitorInfo(RigheTool)
      End While

      Return Record
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Opens a connection, lists the job's info rows, and closes the connection in Finally.
  ''' </summary>
  Public Function RecuperaOperazioniJob(ByVal chiaveJob As Integer) As List(Of jobResultInfo)

    Dim DBsys As New Odbc.OdbcConnection

    Try
      DBsys.ConnectionString = Login.DBString
      DBsys.Open()
      Dim result = RecuperaOperazioniJob(DBsys, Nothing, chiaveJob)
      DBsys.Close()
      Return result
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Reads on the caller's connection with no transaction.
  ''' </summary>
  Public Function RecuperaOperazioniJob(ByRef DBsys As Odbc.OdbcConnection, ByVal chiaveJob As Integer) As List(Of jobResultInfo)
    Try
      Return RecuperaOperazioniJob(DBsys, Nothing, chiaveJob)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns every info row whose CHIAVEJOB is the job key. The result is an empty list when there
  ''' are none and Nothing on error. A row that fails to map is added as Nothing.
  ''' </summary>
  Public Function RecuperaOperazioniJob(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, ByVal chiaveJob As Integer) As List(Of jobResultInfo)

    Try
      Dim Result As New List(Of jobResultInfo)

      Dim strSQL As String = "SELECT * FROM pw_jobmonitor_info WHERE CHIAVEJOB=" & chiaveJob

      Dim SqlCommand As Odbc.OdbcCommand = Nothing
      If DBsysTran Is Nothing Then
        SqlCommand = New Odbc.OdbcCommand(strSQL, DBsys)
      Else
        SqlCommand = New Odbc.OdbcCommand(strSQL, DBsys, DBsysTran)
      End If

      Dim dataAdapter As New Odbc.OdbcDataAdapter(SqlCommand)
      Dim dataTableTool As New DataTable
      dataAdapter.Fill(dataTableTool)
      Dim RigheTool As IEnumerator = dataTableTool.Rows.GetEnumerator
      While RigheTool.MoveNext
        Result.Add(RiempiStrutturaJobMonitorInfo(RigheTool))
      End While

      Return Result
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Opens a connection, resolves the job's dictionary path and closes the connection in Finally.
  ''' </summary>
  Public Function RecuperaLanguagePathJobMonitorInfo(ByVal chiave As Integer) As String

    Dim DBsys As New Odbc.OdbcConnection

    Try
      DBsys.ConnectionString = Login.DBString
      DBsys.Open()
      Dim result = RecuperaLanguagePathJobMonitorInfo(DBsys, Nothing, chiave)
      DBsys.Close()
      Return result
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
    End Try

  End Function

  ''' <summary>
  ''' Resolves the path on the caller's connection without a transaction.
  ''' </summary>
  Public Function RecuperaLanguagePathJobMonitorInfo(ByRef DBsys As Odbc.OdbcConnection, ByVal chiave As Integer) As String
    Try
      Return RecuperaLanguagePathJobMonitorInfo(DBsys, Nothing, chiave)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Finds the job by key, then looks up its infoJob by the job's codiceJob; either lookup failing
  ''' returns Nothing. An explicit PercorsoDizionario wins; otherwise the path is derived from
  ''' Percorso.
  ''' </summary>
  Public Function RecuperaLanguagePathJobMonitorInfo(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, ByVal chiave As Integer) As String
    Try
      Dim jobMonitor As FunzioniPegasoWeb.jobMonitor = RecuperajobMonitor(DBsys, DBsysTran, chiave)
      If jobMonitor.Chiave <= 0 Then Throw New Exception("er_RecuperajobMonitor " & chiave)
      Dim infoJob As FunzioniPegasoWeb.infoJob = RecuperainfoJob(DBsys, DBsysTran, jobMonitor.codiceJob)
      If infoJob.Codice.IsEmpty Then Throw New Exception("er_RecuperainfoJob " & jobMonitor.codiceJob)
      If infoJob.PercorsoDizionario.IsNotEmpty Then
        Return infoJob.PercorsoDizionario
      Else
        ' Replaces the last path segment with Dictionary, so "C:\Jobs\Export\Run.exe" becomes
        ' "C:\Jobs\Export\Dictionary". A Percorso ending in a backslash has no trailing segment
        ' and is returned unchanged.
        Return System.Text.RegularExpressions.Regex.Replace(infoJob.Percorso, "[^\\]+$", "Dictionary", RegexOptions.Compiled)
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Inserts one result row for a job in its own connection and transaction, returning the
  ''' overload's result or -1. A result of 0 or less counts as failure and is rolled back. The
  ''' connection is closed only in Finally.
  ''' </summary>
  Public Function InserisciJobMonitorInfo(ByVal ChiaveJob As Integer, ByVal Tipo As jobResultType, ByVal Codice As String, ByVal Parametri As List(Of JobInfoParam), ByVal Livello As jobResultLevel) As Integer

    Dim DBsys As New Odbc.OdbcConnection
    Dim DBsysTran As Odbc.OdbcTransaction = Nothing

    Try
      DBsys.ConnectionString = Login.DBString
      DBsys.Open()
      DBsysTran = DBsys.BeginTransaction

      Dim result As Integer = InserisciJobMonitorInfo(DBsys, DBsysTran, ChiaveJob, Tipo, Codice, Parametri, Livello)
      If result <= 0 Then Throw New Exception("er_InserisciJobMonitor")

      DBsysTran.Commit()
      Return result
    Catch ex As Exception
      If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
      Utility.LogRecord(ex, Login.Utente)
      Return -1
    Finally
      If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
    End Try

  End Function

End Class
