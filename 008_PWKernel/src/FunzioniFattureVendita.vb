' Manages edit locks and number counters for sales invoices. Transit invoices are locked by
' inserting and deleting rows of dt_fatven_blkt keyed by CODICEELEMENTO. Invoice headers in
' dt_fatven_head are locked through the TelnoVan helpers keyed by CHIAVE. Each operation comes in
' two overloads: a wrapper opens its own ODBC connection on Login.DBAziendaString, starts a
' transaction and calls the overload that takes a connection and transaction; it commits when that
' returns True, and otherwise rolls back, logs and reports failure. The ImpostaModalita methods
' read the current lock, compare its owner with Login.SessionID, and take or release the lock to
' choose between view and edit mode.
Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Session data set once by the constructor; every method reads the connection string, user,
    ''' company and session identifiers from here.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper, built from the same login, that supplies string validation, logging and the
    ''' record-lock routines used below.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    Private ReadOnly LunghezzaNotaFattOrdinaria As Integer = 60
    Private ReadOnly LunghezzaNotaFattSemplificata As Integer = 1000

    Public Sub New(LoginValue As Object)
        ' The argument is typed Object, so anything other than a StrutturaLogin fails on this cast
        ' when the object is built.
        Login = CType(LoginValue, TelnoVan.TelnoVan.StrutturaLogin)
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Blocco record Fatture in transito"
    ''' <summary>
    ''' Inserisce un blocco sul Intestatario passato come argomento della funzione nella tabella dt_fatven_blkt
    ''' </summary>
    Public Function BloccaRecordFattureInTransito(Intestatario As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            ' The wrapper owns this connection and transaction from open to close; the inner
            ' overload only borrows them.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload catches its own errors and returns False, so this throw is what
            ' turns a failed or refused lock into a rollback and a False result here.
            If Not BloccaRecordFattureInTransito(DBdata, DBdataTran, Intestatario) Then
                Throw New Exception("er_BloccaRecordFattureInTransito")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection failed, so there is
            ' nothing to roll back in that case.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs after both Return statements, so the connection is closed even when Open
            ' succeeded but a later step threw.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce un blocco sul Intestatario passato come argomento della funzione nella tabella dt_fatven_blkt
    ''' </summary>
    Public Function BloccaRecordFattureInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Intestatario As String) As Boolean
        ' Takes the lock for one element inside the caller's transaction and returns False both
        ' when the element is already locked and on any error.
        Try
            Dim d_cmd As Odbc.OdbcCommand
            Dim sSQL As String
            '<<< Cerco se il record è bloccato come CODICEELEMENTO
            sSQL = "SELECT * FROM dt_fatven_blkt"
            ' The lookup uses an empty string for a Nothing Intestatario, so every lock check for
            ' one element goes through the same CODICEELEMENTO value.
            sSQL &= " WHERE CODICEELEMENTO='" & Utility.ValidateString(If(Intestatario, "")) & "'"
            d_cmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)

            ' ExecuteScalar returns the first column of the first matching row; when that is
            ' positive the element counts as already locked and no row is inserted.
            If d_cmd.ExecuteScalar > 0 Then
                Return False
            End If
            '>>>

            sSQL = "INSERT INTO dt_fatven_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEELEMENTO)"
            ' USERINUSE receives the current SessionID. This is the value that the session-scoped
            ' delete in SbloccaRecordFattureInTransito matches, so that delete can later release
            ' the row.
            sSQL &= " VALUES(1,'" & Login.SessionID & "','" & Login.ApplicazioneDelTab & "',"
            sSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' DITTA takes the company from the login and STATO is left as an empty string.
            sSQL &= "'" & Login.Azienda & "','',"
            sSQL &= "'" & Utility.ValidateString(Intestatario) & "')"

            d_cmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one inserted row is the only accepted outcome; any other count is raised and
            ' ends in the catch below as a False result.
            If d_cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_BloccaRecordFattureInTransito")
            End If

            Return True
        Catch ex As Exception
            ' Errors are logged here but not rethrown, so the caller sees only False and decides
            ' whether to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resetta i lock fatti dai documenti di testata inseriti
    ''' </summary>
    Public Function SbloccaRecordFattureInTransito(Optional SbloccaInteroLogin As Boolean = False, Optional SessionID As String = "SessionID") As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False result from the inner delete is raised so that the wrapper rolls back
            ' instead of committing.
            If Not SbloccaRecordFattureInTransito(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordFattureInTransito")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Resetta i lock fatti dalle fatture in transito inserite
    ''' </summary>
    Public Function SbloccaRecordFattureInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        ' Builds a DELETE whose single parameter selects which lock rows to remove, depending on
        ' the two arguments.
        Try
            Dim d_cmd As Odbc.OdbcCommand
            Dim sSQL As String
            Dim ValoreUserInUse As String
            sSQL = "DELETE FROM dt_fatven_blkt WHERE"
            If SbloccaInteroLogin Then
                sSQL &= " USERINUSE LIKE ?"
                ' With SbloccaInteroLogin the pattern matches every USERINUSE that starts with
                ' IDLogin; for an IDLogin of "U7" it would delete rows owned by "U7", "U7A" and
                ' "U7-x". The SessionID argument is then ignored.
                ValoreUserInUse = Login.IDLogin & "%"
            Else
                ' The literal "SessionID" acts as a marker for the current session. A Nothing
                ' argument fails this comparison and falls to the other branch, where it becomes
                ' an empty string.
                If SessionID = "SessionID" Then
                    sSQL &= " USERINUSE=?"
                    ValoreUserInUse = If(Login.SessionID, "")
                Else
                    sSQL &= " USERINUSE=?"
                    ValoreUserInUse = If(SessionID, "")
                End If
            End If

            d_cmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' ODBC binds parameters by position to the ? marker, so the name given here is not
            ' used to match it.
            d_cmd.Parameters.AddWithValue("@USERINUSE", ValoreUserInUse)

            ' The affected-row count is not checked; deleting zero rows still returns True.
            Dim SubNumber As Integer = d_cmd.ExecuteNonQuery
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la modalita di apertura della scheda
    ''' </summary>
    Public Function ImpostaModalitaFattureInTransito(Intestatario As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload can itself lock or unlock, so the commit below is what makes that
            ' change last.
            Dim Value = ImpostaModalitaFattureInTransito(DBdata, DBdataTran, Intestatario, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            DBdata.Close()

            Return Value
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ' On error the caller gets the enum's zero value, and RecordLock may already hold the
            ' value read before the failure.
            Return 0
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna la modalita di apertura della scheda
    ''' </summary>
    Public Function ImpostaModalitaFattureInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Intestatario As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            ' Nothing gives the enum its zero value; every branch below overwrites it.
            Dim Value As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            Dim ColChiavi As New System.Collections.Specialized.StringCollection
            ' The key is built as a SQL condition, e.g. "CODICEELEMENTO='X'" for Intestatario X
            ' after ValidateString.
            ColChiavi.Add("CODICEELEMENTO='" + Utility.ValidateString(If(Intestatario, "")) + "'")
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ColChiavi, "dt_fatven_blkt", True)

            ' Decision table: locked by this session stays in edit mode, unless view mode is asked
            ' for, which releases the lock; locked by another session opens in view mode; unlocked
            ' with "modifica" tries to lock and edits only if that succeeds; any other request on
            ' an unlocked record opens in view mode without locking. Mode strings are compared in
            ' lower case, and a Nothing mode throws on ToLower and returns the zero value.
            If RecordLock.isLock Then
                '<<<Record lockato
                If RecordLock.UserCode = Login.SessionID Then
                    '<<<record lockato da me
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' The session-scoped delete removes every transit lock held by this
                        ' session, not only the lock on this Intestatario.
                        If SbloccaRecordFattureInTransito(DBdata, DBdataTran, False, "SessionID") Then
                            Value = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            ' If the release fails the lock is still in place, so the card stays
                            ' in edit mode to match it.
                            Value = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        Value = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    Value = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' A refused or failed lock returns False without throwing, so view mode is
                    ' chosen and the wrapper still commits.
                    If BloccaRecordFattureInTransito(DBdata, DBdataTran, Intestatario) Then
                        Value = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        Value = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    Value = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If
            Return Value
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

#Region "Blocco record fatture di vendita"
    ''' <summary>
    ''' Inserisce un blocco sul documento richiesto
    ''' </summary>
    ''' <returns>Ritorna true se l'azione ha successo</returns>
    Public Function BloccaRecordFattureVendita(ChiaveFattura As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' As with the transit wrapper, a False result from the inner lock is raised to force a
            ' rollback.
            If Not BloccaRecordFattureVendita(DBdata, DBdataTran, ChiaveFattura) Then
                Throw New Exception("er_BloccaRecordFattureVendita")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce un blocco sul documento richiesto
    ''' </summary>
    ''' <returns>Ritorna true se l'azione ha successo</returns>
    Public Function BloccaRecordFattureVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveFattura As Integer) As Boolean
        Try
            Dim ListChiavi As New System.Collections.Specialized.StringCollection
            ' The key is a SQL condition on the header, e.g. "CHIAVE=1234" for invoice 1234.
            ListChiavi.Add("CHIAVE=" & CStr(ChiaveFattura))
            ' An existing lock from this session skips the insert and still returns True. A lock
            ' held by another session returns False.
            Dim StatoLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ListChiavi, "dt_fatven_head", True)
            If Not StatoLock.isLock Then
                ' Called only after the check above found no lock; a False result is raised and
                ' reported as a lock failure.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_fatven_head", ListChiavi, True, "SessionID", "GestioneFattureVendita", True) Then
                    '------------------------------------------------------
                    'Il record risulta già bloccato, esco dalla procedura
                    '------------------------------------------------------
                    Throw New Exception("er_BloccaRecord")
                End If
            ElseIf StatoLock.UserCode <> Login.SessionID Then
                ' Another session's lock is reported through the same error as a failed insert, so
                ' both end in the catch as False.
                Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resetta i lock fatti dai documenti di testata inseriti
    ''' </summary>
    Public Function SbloccaRecordFattureVendita(Optional SbloccaInteroLogin As Boolean = False, Optional SessionID As String = Nothing) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The SessionID is passed through unchanged; it defaults to Nothing here, unlike the
            ' "SessionID" marker used by the transit overloads.
            If Not SbloccaRecordFattureVendita(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordFattureVendita")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Resetta i lock fatti dai documenti di testata inseriti
    ''' </summary>
    Public Function SbloccaRecordFattureVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = Nothing) As Boolean
        Try
            ' The whole unlock is delegated to the TelnoVan helper for dt_fatven_head, with the
            ' same whole-login flag and session argument received here.
            If Not Utility.UnLockDBRecord(DBdata, DBdataTran, "dt_fatven_head", SbloccaInteroLogin, SessionID, True) Then
                ' The session value is appended to the error text; a Nothing SessionID adds
                ' nothing.
                Throw New Exception("er_Unlock_dt_fatven_head_" & SessionID)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la modalita di apertura della scheda
    ''' </summary>
    Public Function ImpostaModalitaFattureVendita(ChiaveFattura As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Value = ImpostaModalitaFattureVendita(DBdata, DBdataTran, ChiaveFattura, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            DBdata.Close()

            Return Value
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ' As for the transit card, an error yields the enum's zero value.
            Return 0
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna la modalita di apertura della scheda
    ''' </summary>
    Public Function ImpostaModalitaFattureVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveFattura As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim Value As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            Dim ColChiavi As New System.Collections.Specialized.StringCollection
            ColChiavi.Add("CHIAVE=" & CStr(ChiaveFattura))
            ' Same decision table as the transit version, here applied to the header lock read
            ' through the CHIAVE key.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ColChiavi, "dt_fatven_head", True)

            If RecordLock.isLock Then
                '<<<Record lockato
                If RecordLock.UserCode = Login.SessionID Then
                    '<<<record lockato da me
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' vbNullString passes Nothing as the session, which is the same value this
                        ' overload would use by default.
                        If SbloccaRecordFattureVendita(DBdata, DBdataTran, False, vbNullString) Then
                            Value = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            Value = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        Value = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    Value = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' The lock overload treats an existing lock by this session as success, but
                    ' this branch runs only when no lock was found.
                    If BloccaRecordFattureVendita(DBdata, DBdataTran, ChiaveFattura) Then
                        Value = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        Value = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    Value = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If
            Return Value
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

#Region "Contatori di testata"
    Public Function SettaContatoreNumeroFatturaVendita(NumeroFatturaVendita As String, AnnoContatore As Integer, listConfNumDoc As ArrayList) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False result from the counter update is raised so the counter change is rolled
            ' back.
            If Not SettaContatoreNumeroFatturaVendita(DBdata, DBdataTran, NumeroFatturaVendita, AnnoContatore, listConfNumDoc) Then
                Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' Here the error is logged before the rollback, so it is recorded even if the rollback
            ' itself throws.
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function SettaContatoreNumeroFatturaVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, NumeroFatturaVendita As String, AnnoContatore As Integer, listConfNumDoc As ArrayList) As Boolean
        Try
            ' This local Utility hides the class field only inside the Try block; the Catch below
            ' still logs through the TelnoVan field.
            Dim Utility As New FunzioniPegasoWeb(Login)
            ' The counter update runs on the caller's connection and transaction, so it commits or
            ' rolls back together with the caller's other work.
            If Not Utility.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroFatturaVendita, AnnoContatore, listConfNumDoc) Then
                Throw New Exception("er_SettaContatoreNumeroDoc")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resetta il o i contatori inseriti in modalita inseriemtodel
    ''' </summary>
    Public Function SbloccaContatore(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        ' Same wrapper pattern as the lock methods, with rollback and logging when the inner call
        ' fails.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaContatore")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Resetta il o i contatori inseriti in modalita inseriemtodel
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Try
            Dim Utility As New FunzioniPegasoWeb(Login)
            ' This call receives neither the connection nor the transaction passed in, so its work
            ' is not done inside the caller's transaction; the third argument is an empty string.
            If Not Utility.SbloccaContatore(SbloccaInteroLogin, SessionID, "") Then
                Throw New Exception("er_SbloccaContatore")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
