' Reads, inserts, updates and deletes rows of an_rapportini_conf, and reads single rows by key
' from dt_contrass, vl_contrass_rows and dt_contrass_prev, copying each DataRow into a typed
' structure. Most operations come as overload chains. A wrapper without a connection argument
' opens its own OdbcConnection from Login.DBAziendaString. For writes it also starts a
' transaction, which it commits or rolls back. It then delegates to the overload that takes a
' connection and an optional transaction, and that overload runs the SQL. Every method catches its
' own exceptions and logs them with Login.Utente, then reports failure as Nothing, -1 or False
' instead of throwing.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Linq
Imports TelnoVan.TelnoVan
Imports Ionic.Zip

Partial Public Class FunzioniRapportini


    ''' <summary>
    ''' Calls the transactional overload with no transaction. The shown code has no
    ''' connection-owning variant, so the caller must pass a connection that is already open.
    ''' </summary>
    Public Function RecuperaConfRappOperatore(ByRef dbData As OdbcConnection, ByVal codeOperatore As String) As Orario
        Try
            Return RecuperaConfRappOperatore(dbData, Nothing, codeOperatore)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the configuration for one operator. OPERATORE holds a comma-delimited list of codes,
    ''' so codeOperatore "07" becomes the pattern "%,07,%". That pattern matches a row such as
    ''' ",03,07," but not ",107,". A row with an empty OPERATORE is the shared default. Sorting
    ''' descending puts every non-empty OPERATORE before '', so a specific match wins over the
    ''' default. When several specific rows match, the one whose string sorts highest is used.
    ''' </summary>
    Public Function RecuperaConfRappOperatore(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal codeOperatore As String) As Orario
        Try
            Dim ris As New Orario

            Dim query As String = "SELECT * FROM an_rapportini_conf WHERE (OPERATORE LIKE ? OR OPERATORE='') ORDER BY OPERATORE DESC"
            Dim cm As OdbcCommand = Nothing
            ' The command is enlisted in the caller's transaction when one is given. An
            ' OdbcCommand on a connection with a pending local transaction refuses to execute
            ' without it.
            If dbDataTran Is Nothing Then
                cm = New OdbcCommand(query, dbData)
            Else
                cm = New OdbcCommand(query, dbData, dbDataTran)
            End If
            cm.Parameters.AddWithValue("@OPERATORE", "%," & codeOperatore & ",%")

            Dim DatAd As New OdbcDataAdapter(cm)
            Dim dt As New DataTable

            DatAd.Fill(dt)
            ' Only the first row of the sorted result is wanted. The loop advances the enumerator
            ' once and exits, so RiempiStrutturaOrario receives it positioned on that row.
            Dim Righe As IEnumerator = dt.Rows.GetEnumerator
            While Righe.MoveNext
                ris = RiempiStrutturaOrario(Righe)
                Exit While
            End While

            Return ris
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Owns the connection and transaction for a single insert. It returns the new CHIAVE, or -1 if
    ''' opening, inserting, reading the key or committing fails.
    ''' </summary>
    Public Function InserisciOrario(ByVal Operatore As String, ByVal Descrizione As String, ByVal OreSt As String, ByVal Extra1 As String, ByVal Extra2 As String, ByVal Uscita As String, ByVal Urgenza As String, ByVal ModMail As String, ByVal Helpdesk As String, ByVal Istruzione As String, ByVal Tipodefault As Integer) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Chiave As Integer = InserisciOrario(DBdata, DBdataTran, Operatore, Descrizione, OreSt, Extra1, Extra2, Uscita, Urgenza, ModMail, Helpdesk, Istruzione, Tipodefault)

            ' The inner overload swallows its errors and returns -1. This throw is what sends a
            ' failed insert to the rollback below instead of committing.
            If Chiave <= 0 Then Throw New Exception("Er_Insert")

            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' A State other than 0 (ConnectionState.Closed) means the connection is still open.
            ' This closes it on every exit path, including after an error.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one row inside the caller's connection and optional transaction, and returns its
    ''' generated key or -1. Each text argument goes through Utility.ValidateSQL before it is
    ''' wrapped in quotes. Tipodefault is appended as an unquoted number. The lock columns are
    ''' written as INUSE 0 with empty USERINUSE and PRGINUSE, and STATO is empty. PWDATA takes the
    ''' server's CURRENT_TIMESTAMP, while PWUTENTE, PWPROGRAMMA and DITTA come from Login.
    ''' </summary>
    Public Function InserisciOrario(ByVal DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction, ByVal Operatore As String, ByVal Descrizione As String, ByVal OreSt As String, ByVal Extra1 As String, ByVal Extra2 As String, ByVal Uscita As String, ByVal Urgenza As String, ByVal ModMail As String, ByVal Helpdesk As String, ByVal Istruzione As String, ByVal Tipodefault As Integer) As Integer

        Try

            'Inserisci il record
            Dim Scommessa As String = "INSERT INTO an_rapportini_conf " & _
                                      "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,OPERATORE,DESCRIZIONE,OREST,EXTRA1,EXTRA2,USCITA,URGENZA,MODMAIL,HELPDESK,ISTRUZIONE,TIPODEFAULT) " & _
                                      "VALUES(0,'','',CURRENT_TIMESTAMP,'" & _
                                      Login.Utente & "','" & _
                                      Login.ApplicazioneDelTab & "','','" & _
                                      Login.Azienda & "','" & _
                                      Me.Utility.ValidateSQL(Operatore) & "','" & _
                                      Me.Utility.ValidateSQL(Descrizione) & "','" & _
                                      Me.Utility.ValidateSQL(OreSt) & "','" & _
                                      Me.Utility.ValidateSQL(Extra1) & "','" & _
                                      Me.Utility.ValidateSQL(Extra2) & "','" & _
                                      Me.Utility.ValidateSQL(Uscita) & "','" & _
                                      Me.Utility.ValidateSQL(Urgenza) & "','" & _
                                      Me.Utility.ValidateSQL(ModMail) & "','" & _
                                      Me.Utility.ValidateSQL(Helpdesk) & "','" & _
                                      Me.Utility.ValidateSQL(Istruzione) & "'," & _
                                      Tipodefault & ")"

            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Scommessa, DBdata)
            Else
                Comando = New OdbcCommand(Scommessa, DBdata, DBdataTran)
            End If

            ' Exactly one inserted row is required. Any other count is turned into an exception,
            ' which makes the method return -1.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception

            ' The new key is the one this connection generated for the insert just above, so rows
            ' added by other users at the same time are not read.
            Comando = New OdbcCommand("SELECT LAST_INSERT_ID()", DBdata, DBdataTran)
            ' ExecuteScalar returns an Object, and the assignment converts it implicitly to
            ' Integer. A value that cannot convert is caught below and reported as -1.
            Dim Chiave As Integer = Comando.ExecuteScalar
            Return Chiave

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Same open-transaction-delegate-commit pattern as the InserisciOrario wrapper, but it returns
    ''' True or False. Every column is rewritten from the arguments, so callers must pass the full
    ''' current values, not only the changed ones.
    ''' </summary>
    Public Function ModificaOrario(ByVal Chiave As Integer, ByVal Operatore As String, ByVal Descrizione As String, ByVal OreSt As String, ByVal Extra1 As String, ByVal Extra2 As String, ByVal Uscita As String, ByVal Urgenza As String, ByVal ModMail As String, ByVal Helpdesk As String, ByVal Istruzione As String, ByVal Tipodefault As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload returns False instead of throwing. Raising an exception here
            ' forces the rollback path.
            If Not ModificaOrario(DBdata, DBdataTran, Chiave, Operatore, Descrizione, OreSt, Extra1, Extra2, Uscita, Urgenza, ModMail, Helpdesk, Istruzione, Tipodefault) Then Throw New Exception("Er_Edit")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Rewrites every editable column of the row whose CHIAVE is Chiave and refreshes the audit
    ''' columns from Login. STATO is reset to ''. INUSE, USERINUSE and PRGINUSE are not in the SET
    ''' list, so the lock fields are left as they were. It takes part in the caller's transaction
    ''' when one is given.
    ''' </summary>
    Public Function ModificaOrario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Operatore As String, ByVal Descrizione As String, ByVal OreSt As String, ByVal Extra1 As String, ByVal Extra2 As String, ByVal Uscita As String, ByVal Urgenza As String, ByVal ModMail As String, ByVal Helpdesk As String, ByVal Istruzione As String, ByVal Tipodefault As Integer) As Boolean

        Try

            Dim Scommessa As String = "UPDATE an_rapportini_conf SET " & _
                                      "PWDATA = CURRENT_TIMESTAMP, " & _
                                      "PWUTENTE = '" & Login.Utente & "', " & _
                                      "PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', " & _
                                      "STATO = '', " & _
                                      "DITTA = '" & Login.Azienda & "', " & _
                                      "OPERATORE = '" & Me.Utility.ValidateSQL(Operatore) & "', " & _
                                      "OREST = '" & Me.Utility.ValidateSQL(OreSt) & "', " & _
                                      "EXTRA1 = '" & Me.Utility.ValidateSQL(Extra1) & "', " & _
                                      "EXTRA2 = '" & Me.Utility.ValidateSQL(Extra2) & "', " & _
                                      "USCITA = '" & Me.Utility.ValidateSQL(Uscita) & "', " & _
                                      "URGENZA = '" & Me.Utility.ValidateSQL(Urgenza) & "', " & _
                                      "DESCRIZIONE = '" & Me.Utility.ValidateSQL(Descrizione) & "', " & _
                                      "MODMAIL = '" & Me.Utility.ValidateSQL(ModMail) & "', " & _
                                      "HELPDESK = '" & Me.Utility.ValidateSQL(Helpdesk) & "', " & _
                                      "ISTRUZIONE = '" & Me.Utility.ValidateSQL(Istruzione) & "', " & _
                                      "TIPODEFAULT = " & Tipodefault & _
                                      " WHERE CHIAVE = " & Chiave & ""

            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Scommessa, DBdata)
            Else
                Comando = New OdbcCommand(Scommessa, DBdata, DBdataTran)
            End If

            ' The update must report exactly one affected row. A key with no row (0) is treated as
            ' a failure and returns False, just like an exception.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception
            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Deletes one configuration row in its own transaction. The row is removed only if the inner
    ''' call confirms a single deletion.
    ''' </summary>
    Public Function EliminaOrario(ByVal Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The key is included in the message so the logged error identifies which row could
            ' not be deleted.
            If Not EliminaOrario(DBdata, DBdataTran, Chiave) Then Throw New Exception("Er_EliminaOrario_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes by key inside the caller's connection and transaction. Chiave is passed ByRef but is
    ''' only read. Success requires Utility.DeleteRecord to return 1, so a missing key also yields
    ''' False.
    ''' </summary>
    Public Function EliminaOrario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean

        Try

            ' The conditions are passed to Utility.DeleteRecord as text; for Chiave 42 the single
            ' entry is "CHIAVE = 42".
            Dim valoritest As New System.Collections.Specialized.StringCollection
            valoritest.Add("CHIAVE = " & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_rapportini_conf", valoritest, True) <> 1 Then Throw New Exception("Er_EliminaOrario_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new ContrattoRapportino. The caller
    ''' must already have advanced the enumerator onto a row with MoveNext. If any column is
    ''' missing, DataRow.Item throws, and the same happens if a value cannot convert to its
    ''' property. In either case the partially filled structure is dropped and Nothing is returned.
    ''' </summary>
    Public Function RiempiStrutturaContrattoRapportino(ByVal RigheDati As IEnumerator(Of DataRow)) As ContrattoRapportino
        Try

            Dim Contratto As New ContrattoRapportino

            Contratto.Chiave = RigheDati.Current.Item("CHIAVE")
            Contratto.Numero = RigheDati.Current.Item("NUMEROCONTR")
            Contratto.Descrizione = RigheDati.Current.Item("DESCRIZIONE")
            Contratto.Cliente = RigheDati.Current.Item("CLIENTE")
            Contratto.Tipo = RigheDati.Current.Item("TIPOCONTR")
            Contratto.DataContr = RigheDati.Current.Item("DATACONTR")
            Contratto.DataInizio = RigheDati.Current.Item("DATAINIZIO")
            Contratto.DataFine = RigheDati.Current.Item("DATAFINE")
            Contratto.Stato = RigheDati.Current.Item("STATOCONTR")
            Contratto.DataChiusura = RigheDati.Current.Item("DATACHIUSURA")

            Return Contratto
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps the current row into a RigaContratto, with CHIAVECONTR linking the row to its contract.
    ''' The same precondition and failure behaviour apply as for the contract filler above.
    ''' </summary>
    Public Function RiempiStrutturaRigaContrattoRapportino(ByVal RigheDati As IEnumerator(Of DataRow)) As RigaContratto
        Try

            Dim rigcontr As New RigaContratto

            rigcontr.Chiave = RigheDati.Current.Item("CHIAVE")
            rigcontr.ChiaveContratto = RigheDati.Current.Item("CHIAVECONTR")
            rigcontr.Prodotto = RigheDati.Current.Item("CODPRODOTTO")
            rigcontr.DataInizio = RigheDati.Current.Item("DATAINIZIO")
            rigcontr.DataFine = RigheDati.Current.Item("DATAFINE")
            rigcontr.QtaEffettiva = RigheDati.Current.Item("QTAEFFETTIVA")

            Return rigcontr
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Differs from the product variant below only in reading FAMIGLIA instead of CODPRODOTTO. It
    ''' therefore needs a row that has a FAMIGLIA column.
    ''' </summary>
    Public Function RiempiStrutturaRigaContrattoPrevistaFamiglia(ByVal RigheDati As IEnumerator(Of DataRow)) As RigaContrattoPrevistaFamiglia
        Try

            Dim rigcontr As New RigaContrattoPrevistaFamiglia

            rigcontr.Chiave = RigheDati.Current.Item("CHIAVE")
            rigcontr.ChiaveContratto = RigheDati.Current.Item("CHIAVECONTR")
            rigcontr.Famiglia = RigheDati.Current.Item("FAMIGLIA")
            rigcontr.QtaPrevista = RigheDati.Current.Item("QTAPREVISTA")

            Return rigcontr
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps a planned-quantity row keyed by product code. Any missing column or failed conversion
    ''' returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRigaContrattoPrevista(ByVal RigheDati As IEnumerator(Of DataRow)) As RigaContrattoPrevista
        Try

            Dim rigcontr As New RigaContrattoPrevista

            rigcontr.Chiave = RigheDati.Current.Item("CHIAVE")
            rigcontr.ChiaveContratto = RigheDati.Current.Item("CHIAVECONTR")
            rigcontr.Prodotto = RigheDati.Current.Item("CODPRODOTTO")
            rigcontr.QtaPrevista = RigheDati.Current.Item("QTAPREVISTA")

            Return rigcontr
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Opens a connection for a single read, without a transaction, and always closes it before
    ''' returning.
    ''' </summary>
    Public Function RecuperaContrattoRapportino(ByVal Chiave As Integer) As ContrattoRapportino
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ris As ContrattoRapportino = RecuperaContrattoRapportino(DBdata, Chiave)
            DBdata.Close()

            Return ris

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Read without a transaction, on a connection the caller has already opened and still owns.
    ''' </summary>
    Public Function RecuperaContrattoRapportino(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ContrattoRapportino
        Try

            Return RecuperaContrattoRapportino(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one contract by primary key, inserted as an integer literal into the SQL. A missing
    ''' key returns a new, empty ContrattoRapportino, while Nothing signals an error. Nothing is
    ''' also returned if the filler failed on the row it found.
    ''' </summary>
    Public Function RecuperaContrattoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ContrattoRapportino
        Try

            Dim StrSql As String = "SELECT * FROM dt_contrass WHERE CHIAVE = " & Chiave
            Dim dt As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql)

            Dim Contratto As New ContrattoRapportino

            If dt.MoveNext Then
                Contratto = RiempiStrutturaContrattoRapportino(dt)
            End If

            Return Contratto
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same connection-owning wrapper pattern as RecuperaContrattoRapportino, for a single contract
    ''' line.
    ''' </summary>
    Public Function RecuperaRigaContrattoRapportino(ByVal Chiave As Integer) As RigaContratto
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ris As RigaContratto = RecuperaRigaContrattoRapportino(DBdata, Chiave)
            DBdata.Close()

            Return ris

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes no transaction on to the full overload.
    ''' </summary>
    Public Function RecuperaRigaContrattoRapportino(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RigaContratto
        Try

            Return RecuperaRigaContrattoRapportino(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads from vl_contrass_rows rather than a base table. A missing key gives an empty
    ''' RigaContratto, and an error gives Nothing.
    ''' </summary>
    Public Function RecuperaRigaContrattoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaContratto
        Try

            Dim StrSql As String = "SELECT * FROM vl_contrass_rows WHERE CHIAVE = " & Chiave
            Dim dt As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql)

            Dim Riga As New RigaContratto

            If dt.MoveNext Then
                Riga = RiempiStrutturaRigaContrattoRapportino(dt)
            End If

            Return Riga
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens and closes its own connection around a single planned-row read.
    ''' </summary>
    Public Function RecuperaRigaContrattoPrevista(ByVal Chiave As Integer) As RigaContrattoPrevista
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ris As RigaContrattoPrevista = RecuperaRigaContrattoPrevista(DBdata, Chiave)
            DBdata.Close()

            Return ris

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes no transaction on to the full overload.
    ''' </summary>
    Public Function RecuperaRigaContrattoPrevista(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RigaContrattoPrevista
        Try

            Return RecuperaRigaContrattoPrevista(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the planned row by CHIAVE in dt_contrass_prev. A missing key returns an empty
    ''' RigaContrattoPrevista, and a failure returns Nothing.
    ''' </summary>
    Public Function RecuperaRigaContrattoPrevista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaContrattoPrevista
        Try

            Dim StrSql As String = "SELECT * FROM dt_contrass_prev WHERE CHIAVE = " & Chiave
            Dim dt As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql)

            Dim Riga As New RigaContrattoPrevista

            If dt.MoveNext Then
                Riga = RiempiStrutturaRigaContrattoPrevista(dt)
            End If

            Return Riga
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens and closes its own connection around a single family-row read.
    ''' </summary>
    Public Function RecuperaRigaContrattoPrevistaFamiglia(ByVal Chiave As Integer) As RigaContrattoPrevistaFamiglia
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ris As RigaContrattoPrevistaFamiglia = RecuperaRigaContrattoPrevistaFamiglia(DBdata, Chiave)
            DBdata.Close()

            Return ris

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes no transaction on to the full overload.
    ''' </summary>
    Public Function RecuperaRigaContrattoPrevistaFamiglia(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RigaContrattoPrevistaFamiglia
        Try

            Return RecuperaRigaContrattoPrevistaFamiglia(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queries the same dt_contrass_prev table by CHIAVE as RecuperaRigaContrattoPrevista, but maps
    ''' the row with the FAMIGLIA filler. The result is Nothing if that row has no FAMIGLIA column
    ''' or a value does not convert.
    ''' </summary>
    Public Function RecuperaRigaContrattoPrevistaFamiglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaContrattoPrevistaFamiglia
        Try

            Dim StrSql As String = "SELECT * FROM dt_contrass_prev WHERE CHIAVE = " & Chiave
            Dim dt As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, StrSql)

            Dim Riga As New RigaContrattoPrevistaFamiglia

            If dt.MoveNext Then
                Riga = RiempiStrutturaRigaContrattoPrevistaFamiglia(dt)
            End If

            Return Riga
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

End Class
