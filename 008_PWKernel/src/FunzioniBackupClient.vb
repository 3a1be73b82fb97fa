' Gives read, insert, update and delete access to rows of the pw_backupclient table over ODBC,
' mapping each row into the BackupClient structure. Most operations come in pairs: one overload
' opens its own connection from Login.DBString, and for writes its own transaction that it commits
' or rolls back, while another works on a connection and transaction the caller already holds, so
' several calls can share one unit of work. At every level errors are caught, logged through the
' TelnoVan utility, and turned into Nothing, -1 or False instead of being rethrown. List reads are
' limited to the login's company and to rows with an empty STATO, while read, update and delete by
' key filter on CHIAVE alone.
Imports System.Data.Odbc
Imports TelnoVan

Public Class FunzioniBackupClient
    ''' <summary>
    ''' Supplies the connection string, the company (Azienda), the user and the application name
    ''' that the queries filter on and that writes stamp into audit columns.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Login is assigned before Utility is built, because the utility object is constructed from
    ''' the same login.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
    ''' <summary>
    ''' In-memory copy of one table row, where Chiave is the integer key that InerisciBackup_Dati
    ''' assigns.
    ''' </summary>
    Structure BackupClient
        Public Chiave As Integer
        Public Utente As String
        Public IndirizzoOrigine As String
        Public IndirizzoDestinazione As String
        Public CartellaDestinazione As String
        Public EndProcess As String
        Public DescrizioneEndProcess As String
    End Structure

    ''' <summary>
    ''' The caller must already have advanced the enumerator with a successful MoveNext, because
    ''' Current is read here. If a conversion fails, for example a DBNull in a string column, the
    ''' error is logged and Return Nothing yields a default structure (Chiave 0, all strings
    ''' Nothing) rather than a null.
    ''' </summary>
    Private Function RiempiStrutturaBackupClient(ByVal RigheDati As IEnumerator) As BackupClient
        Try
            ' Current is an Object, so each column lookup by name and each conversion to the field
            ' type is late-bound.
            Return New BackupClient With {.Chiave = RigheDati.Current("CHIAVE"), .Utente = RigheDati.Current("UTENTE"), .IndirizzoOrigine = RigheDati.Current("INDIRIZZOORIGINE"), .IndirizzoDestinazione = RigheDati.Current("INDIRIZZODESTINAZIONE"), .CartellaDestinazione = RigheDati.Current("CARTELLADESTINAZIONE"), .EndProcess = RigheDati.Current("ENDPROCESS"), .DescrizioneEndProcess = RigheDati.Current("DESCRIZIONEENDPROCESS")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection without a transaction. It returns a default structure
    ''' both when the key is not found and when an error occurs.
    ''' </summary>
    Public Function RecuperaBackup(ByVal Chiave As Integer) As BackupClient
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            ' Assigning to the function name sets the result and still lets the connection be
            ' closed before returning.
            RecuperaBackup = RecuperaBackup(DB, Nothing, Chiave)
            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the case where Open succeeded but a later step threw, so the connection is
            ' not left open.
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' The caller owns the connection, which must already be open, and this overload neither opens
    ''' nor closes it.
    ''' </summary>
    Public Function RecuperaBackup(ByRef DB As OdbcConnection, ByVal Chiave As Integer) As BackupClient
        Try
            Return RecuperaBackup(DB, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The core read. R starts as a default structure, so if no row matches, Chiave stays 0, which
    ''' is what callers receive for a missing key.
    ''' </summary>
    Public Function RecuperaBackup(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Chiave As Integer) As BackupClient
        Try
            Dim R As New BackupClient

            Dim Stringa As String
            ' The integer key is concatenated straight into the SQL, for example Chiave=7 gives
            ' "... WHERE CHIAVE=7".
            Stringa = "SELECT * FROM pw_backupclient WHERE CHIAVE=" & Chiave
            Dim Cmd As OdbcCommand = Nothing
            ' ADO.NET requires a command to carry the connection's pending transaction, so the
            ' transaction is attached only when one is passed in.
            If DBTran Is Nothing Then
                Cmd = New OdbcCommand(Stringa, DB)
            Else
                Cmd = New OdbcCommand(Stringa, DB, DBTran)
            End If
            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Cmd)
            Dim Tabella As DataTable = New DataTable
            Adapter.Fill(Tabella)

            Dim Riga As IEnumerator = Tabella.Rows.GetEnumerator
            ' Each matching row overwrites R, so if the key matched more than one row the last one
            ' read wins.
            While Riga.MoveNext
                R = RiempiStrutturaBackupClient(Riga)
            End While
            Return R

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on failure but an empty ArrayList when no rows match, so callers can tell
    ''' the two cases apart.
    ''' </summary>
    Public Function RecuperaBackups(ByVal FiltraCodiceUtente As String) As ArrayList
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            RecuperaBackups = RecuperaBackups(DB, Nothing, FiltraCodiceUtente)
            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function
    Public Function RecuperaBackups(ByRef DB As OdbcConnection, ByVal FiltraCodiceUtente As String) As ArrayList
        Try
            Return RecuperaBackups(DB, Nothing, FiltraCodiceUtente) ' passo null perchè voglio controllare io nella funzione i commit
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The core list read. Each element is a boxed BackupClient, ordered by user and then by
    ''' destination address.
    ''' </summary>
    Public Function RecuperaBackups(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal FiltraCodiceUtente As String) As ArrayList
        Try
            Dim rit As New ArrayList
            Dim Stringa As String

            ' Only rows of the login's company with an empty STATO are listed, and text values
            ' pass through ValidateString before being quoted.
            Stringa = "SELECT * FROM pw_backupclient WHERE DITTA='" & Utility.ValidateString(Login.Azienda) & "' AND STATO='' "
            ' Appending "" turns Nothing into an empty string, so a null, empty or all-blank
            ' filter such as "  " adds no UTENTE clause and lists every user of the company.
            If (FiltraCodiceUtente & "").Trim <> "" Then
                Stringa = Stringa & " AND UTENTE='" & Utility.ValidateString(FiltraCodiceUtente) & "'"
            End If
            Stringa = Stringa & " ORDER BY UTENTE,INDIRIZZODESTINAZIONE"

            Dim Cmd As OdbcCommand = Nothing
            If DBTran Is Nothing Then
                Cmd = New OdbcCommand(Stringa, DB)
            Else
                Cmd = New OdbcCommand(Stringa, DB, DBTran)
            End If
            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Cmd)
            Dim Tabella As DataTable = New DataTable
            Adapter.Fill(Tabella)

            Dim Riga As IEnumerator = Tabella.Rows.GetEnumerator()
            While Riga.MoveNext
                ' A row that fails conversion still adds a default structure with Chiave 0 instead
                ' of stopping the loop.
                rit.Add(RiempiStrutturaBackupClient(Riga))
            End While

            Return rit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction. It returns the new key, or -1 after rolling back,
    ''' and logs errors under "PWNET" rather than the login user.
    ''' </summary>
    Public Function InerisciBackup(ByVal Utente As String, ByVal IndirizzoOrigine As String, ByVal IndirizzoDestinazione As String, ByVal CartellaDestinazione As String, ByVal EndProcess As String, ByVal DescrizioneEndProcess As String) As Integer
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            DBTran = DB.BeginTransaction
            Dim rit As Integer = InerisciBackup(DB, DBTran, Utente, IndirizzoOrigine, IndirizzoDestinazione, CartellaDestinazione, EndProcess, DescrizioneEndProcess)
            ' The inner call reports failure with -1 instead of throwing, so this check turns that
            ' into an exception that reaches the rollback.
            If rit <= 0 Then
                Throw New Exception("er_InerisciBackup")
            End If
            DBTran.Commit()
            DB.Close()
            Return rit
        Catch ex As Exception
            ' DBTran is still Nothing if Open or BeginTransaction failed, and in that case there
            ' is nothing to roll back.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Never commits or rolls back: on -1 the caller has to roll back its own transaction.
    ''' </summary>
    Public Function InerisciBackup(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Utente As String, ByVal IndirizzoOrigine As String, ByVal IndirizzoDestinazione As String, ByVal CartellaDestinazione As String, ByVal EndProcess As String, ByVal DescrizioneEndProcess As String) As Integer
        Try
            Dim rit As Integer = InerisciBackup_Dati(DB, DBTran, Utente, IndirizzoOrigine, IndirizzoDestinazione, CartellaDestinazione, EndProcess, DescrizioneEndProcess)
            If rit <= 0 Then
                Throw New Exception("er_InerisciBackup_Dati")
            End If
            Return rit
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Derives the next key as MAX(CHIAVE)+1 read with FOR UPDATE inside the given transaction,
    ''' then inserts one row and returns that key, or -1 on any failure.
    ''' </summary>
    Private Function InerisciBackup_Dati(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Utente As String, ByVal IndirizzoOrigine As String, ByVal IndirizzoDestinazione As String, ByVal CartellaDestinazione As String, ByVal EndProcess As String, ByVal DescrizioneEndProcess As String) As Integer
        Try
            Dim Stringa As String
            Dim Cmd As OdbcCommand
            Dim NumRighe As Integer
            Dim Chiave As Integer = 1
            Dim CampoChiave As String

            Stringa = "SELECT MAX(CHIAVE) FROM pw_backupclient FOR UPDATE"
            Cmd = New OdbcCommand(Stringa, DB, DBTran)
            ' On an empty table MAX is NULL, and VB concatenation treats DBNull as "", so the key
            ' stays 1. If the maximum is 41, the new key is 42.
            CampoChiave = Cmd.ExecuteScalar & ""
            If CampoChiave <> "" Then Chiave = Integer.Parse(CampoChiave) + 1

            ' Audit columns are set to INUSE 0, empty USERINUSE and PRGINUSE, the server's
            ' CURRENT_TIMESTAMP, and the login user and application. DITTA is the login company
            ' and STATO is empty, so RecuperaBackups will list the new row.
            Stringa = "INSERT INTO pw_backupclient (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,UTENTE,INDIRIZZOORIGINE,INDIRIZZODESTINAZIONE,CARTELLADESTINAZIONE,ENDPROCESS,DESCRIZIONEENDPROCESS)"
            Stringa = Stringa & " VALUES(0,'','',"
            Stringa = Stringa & "CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente) & "','" & Utility.ValidateString(Login.ApplicazioneDelTab) & "',"
            Stringa = Stringa & "'" & Utility.ValidateString(Login.Azienda) & "','',"
            Stringa = Stringa & Chiave & ","
            Stringa = Stringa & "'" & Utility.ValidateString(Utente) & "',"
            Stringa = Stringa & "'" & Utility.ValidateString(IndirizzoOrigine) & "',"
            Stringa = Stringa & "'" & Utility.ValidateString(IndirizzoDestinazione) & "',"
            Stringa = Stringa & "'" & Utility.ValidateString(CartellaDestinazione) & "',"
            Stringa = Stringa & "'" & Utility.ValidateString(EndProcess) & "',"
            Stringa = Stringa & "'" & Utility.ValidateString(DescrizioneEndProcess) & "')"

            Cmd = New OdbcCommand(Stringa, DB, DBTran)
            NumRighe = Cmd.ExecuteNonQuery

            ' Anything other than exactly one inserted row is treated as failure, so -1 is
            ' returned and the caller can roll back.
            If NumRighe <> 1 Then
                Throw New Exception("er_InerisciBackup_Dati")
            End If

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as InerisciBackup: its own connection and transaction, a commit only when the
    ''' inner update returns True, otherwise a rollback and False.
    ''' </summary>
    Public Function ModificaBackup(ByVal Chiave As Integer, ByVal Utente As String, ByVal IndirizzoOrigine As String, ByVal IndirizzoDestinazione As String, ByVal CartellaDestinazione As String, ByVal EndProcess As String, ByVal DescrizioneEndProcess As String) As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            DBTran = DB.BeginTransaction
            Dim rit As Boolean = ModificaBackup(DB, DBTran, Chiave, Utente, IndirizzoOrigine, IndirizzoDestinazione, CartellaDestinazione, EndProcess, DescrizioneEndProcess)
            If Not rit Then
                Throw New Exception("er_ModificaBackup")
            End If
            DBTran.Commit()
            DB.Close()
            Return rit
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Updates by CHIAVE alone, without checking DITTA or STATO, which stay unchanged. It refreshes
    ''' the audit columns and writes Nothing arguments as empty strings.
    ''' </summary>
    Public Function ModificaBackup(ByRef DB As OdbcConnection, ByRef DBTRan As OdbcTransaction, ByVal Chiave As Integer, ByVal Utente As String, ByVal IndirizzoOrigine As String, ByVal IndirizzoDestinazione As String, ByVal CartellaDestinazione As String, ByVal EndProcess As String, ByVal DescrizioneEndProcess As String) As Boolean
        Try
            Dim Stringa As String
            Dim Cmd As OdbcCommand
            Dim NumRighe As Integer

            Stringa = "UPDATE pw_backupclient"
            Stringa = Stringa & " SET PWDATA=CURRENT_TIMESTAMP,"
            Stringa = Stringa & " PWUTENTE='" & Utility.ValidateString(Login.Utente) & "',"
            Stringa = Stringa & " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab) & "',"
            Stringa = Stringa & " UTENTE='" & Utility.ValidateString(Utente & "") & "',"
            Stringa = Stringa & " INDIRIZZOORIGINE='" & Utility.ValidateString(IndirizzoOrigine & "") & "',"
            Stringa = Stringa & " INDIRIZZODESTINAZIONE='" & Utility.ValidateString(IndirizzoDestinazione & "") & "',"
            Stringa = Stringa & " CARTELLADESTINAZIONE='" & Utility.ValidateString(CartellaDestinazione & "") & "',"
            Stringa = Stringa & " ENDPROCESS='" & Utility.ValidateString(EndProcess & "") & "',"
            Stringa = Stringa & " DESCRIZIONEENDPROCESS='" & Utility.ValidateString(DescrizioneEndProcess & "") & "'"
            Stringa = Stringa & " WHERE CHIAVE=" & Chiave

            Cmd = New OdbcCommand(Stringa, DB, DBTRan)
            NumRighe = Cmd.ExecuteNonQuery

            ' Zero affected rows means the key does not exist, which becomes False and, in the
            ' transactional overload, a rollback.
            If NumRighe <> 1 Then
                Throw New Exception("er_ModificaBackup")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same own-transaction pattern: commit only on True, otherwise roll back and return False.
    ''' </summary>
    Public Function EliminaBackup(ByVal Chiave As Integer) As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBString
            DB.Open()
            DBTran = DB.BeginTransaction
            Dim rit As Boolean = EliminaBackup(DB, DBTran, Chiave)
            If Not rit Then
                Throw New Exception("er_EliminaBackup")
            End If
            DBTran.Commit()
            DB.Close()
            Return rit
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletion goes through Utility.DeleteRecord with a one-clause where collection, and any
    ''' return value other than 1 is treated as failure.
    ''' </summary>
    Public Function EliminaBackup(ByRef DB As OdbcConnection, ByRef DBTRan As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Where As New Specialized.StringCollection
            Where.Add("CHIAVE=" & Chiave)

            Dim I As Integer = Utility.DeleteRecord(DB, DBTRan, "pw_backupclient", Where)
            If I <> 1 Then
                Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

End Class
