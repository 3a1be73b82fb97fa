' Manages edit locks for sales DDT records, the counter behind DDT numbers, and copying an
' allestimento row into an in-transit DDT row. In-transit DDTs are locked through rows in
' dt_ddtven_blkt keyed by CODICEELEMENTO, while saved DDTs are locked on dt_ddtven_head through
' the Utility lock helpers. Nearly every operation comes as a pair: a wrapper opens its own
' connection and transaction, commits on success and rolls back on failure, and a worker takes an
' existing connection and transaction so callers can chain several steps into one atomic unit.
' Workers log exceptions with Utility.LogRecord and report failure as False, Nothing or -1 rather
' than rethrowing. The ImpostaModalita methods combine the lock check with locking or unlocking to
' choose view or edit mode for the form.
Imports System.Data.Odbc
Imports PWDataDefine
Imports System.Collections.Specialized
Imports TelnoVan

Partial Public Class FunzioniDDTVendita


#Region "DDT in transito - blocco scheda"

    ''' <summary>
    ''' Writes an in-transit lock row for CodiceElemento inside the caller's transaction and returns
    ''' True only when a new row was inserted. It returns False when a lock row is already found or
    ''' on any error. It never commits or rolls back, so the caller must do so.
    ''' </summary>
    Public Function BloccaRecordDDTInTransito(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                              ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                              ByVal CodiceElemento As String) As Boolean
        Try
            Dim StrSQL As String = ""
            Dim cmd As OdbcCommand

            StrSQL = "SELECT * FROM dt_ddtven_blkt"
            ' Appending an empty string turns a Nothing code into an empty string before
            ' validation, so the SELECT runs instead of failing on a null argument.
            StrSQL += " WHERE CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.Conditional) & "'"
            cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            ' ExecuteScalar returns the first column of the first matching row. When that value is
            ' greater than zero, the element counts as already locked and no second lock row is
            ' added.
            If cmd.ExecuteScalar() > 0 Then Return False

            ' INUSE is fixed at 1 and STATO at an empty string. PWDATA comes from the database
            ' clock, not the client.
            StrSQL = "INSERT INTO dt_ddtven_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEELEMENTO)"
            ' The code is built into the SQL text, while the session, program, user and company
            ' values go through positional ? placeholders.
            StrSQL += " VALUES(1,?,?,"
            StrSQL += "CURRENT_TIMESTAMP,?,?,"
            StrSQL += "?,'',"
            StrSQL += "'" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.Conditional) & "')"

            cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            ' ODBC parameters are matched by position, not by name, so these five AddWithValue
            ' calls must stay in the same order as the question marks above. USERINUSE holds the
            ' session id, which is the value SbloccaRecordDDTInTransito later deletes by.
            cmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            cmd.Parameters.AddWithValue("PRGINUSE", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            ' Any count other than exactly one inserted row is treated as a failure and ends in
            ' the catch below, which returns False.
            If cmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_BloccaRecordDDTInTransito")
            End If

            Return True

        Catch ex As Exception
            ' Only logs and returns False. Undoing anything already written is left to whoever
            ' owns the transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' A SessionID equal to the literal "SessionID" is the default and tells the worker to use the
    ''' current Login.SessionID.
    ''' </summary>
    Public Function SbloccaRecordDDTInTransito(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' A False result is turned into an exception so that the catch block rolls back the
            ' delete instead of committing it.
            If SbloccaRecordDDTInTransito(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then
                Throw New Exception("er_SbloccaRecordDDTInTransito")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return (True)

        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back in that case.
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        Finally
            ' On success the connection was already closed above. This covers the paths where an
            ' exception left it open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes in-transit lock rows by their USERINUSE value in three ways. When SbloccaInteroLogin
    ''' is True, it matches every session id that starts with Login.IDLogin; for example IDLogin
    ''' "ABC" becomes LIKE 'ABC%'. Otherwise it matches exactly, using either the current session or
    ''' the SessionID given.
    ''' </summary>
    Public Function SbloccaRecordDDTInTransito(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal SbloccaInteroLogin As Boolean, _
                                               Optional ByVal SessionID As String = "SessionID") As Boolean

        Try
            Dim StrSQL As String = ""
            Dim ValoreUtente As String = ""
            StrSQL = "DELETE FROM dt_ddtven_blkt WHERE"

            If SbloccaInteroLogin = True Then
                StrSQL = StrSQL + " USERINUSE LIKE ?"
                ValoreUtente = Login.IDLogin & "%"
            Else
                ' Compares against the same literal used as the default, so passing "SessionID"
                ' explicitly also means the current session.
                If SessionID = "SessionID" Then
                    StrSQL = StrSQL & " USERINUSE=?"
                    ValoreUtente = Login.SessionID & ""
                Else
                    StrSQL = StrSQL & " USERINUSE=?"
                    ValoreUtente = SessionID & ""
                End If
            End If

            Dim cmd As New OdbcCommand(StrSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("USERINUSE", ValoreUtente)
            ' Deleting zero rows still counts as success. The method returns True whenever the
            ' DELETE runs without error.
            Dim RecordAffected As Integer = cmd.ExecuteNonQuery()

            Return (True)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        End Try

    End Function


    ''' <summary>
    ''' Runs the mode decision in its own transaction and passes RecordLock back to the caller. It
    ''' returns Nothing after a rollback if opening the connection, the decision or the commit
    ''' throws.
    ''' </summary>
    Public Function ImpostaModalitaDDTInTransito(ByVal CodiceElemento As String, _
                                                 ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                                 Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The worker catches its own errors, so this commit runs even when the worker returned
            ' Nothing. Only exceptions raised here or by Commit reach the rollback.
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaDDTInTransito(DBdata, DBdataTran, CodiceElemento, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()

            DBdata.Close()

            Return (Modalita)

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Chooses view or edit mode for the in-transit element and may lock or unlock it as a side
    ''' effect, all within the caller's transaction. ModalitaDaImpostare is compared without regard
    ''' to case, and values other than "visualizza" or "modifica" act as no request. A Nothing value
    ''' throws on ToLower and so yields Nothing.
    ''' </summary>
    Public Function ImpostaModalitaDDTInTransito(ByRef DBdata As OdbcConnection, _
                                                 ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal CodiceElemento As String, _
                                                 ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                                 Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try

            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            Dim Condizioni As New StringCollection

            Condizioni.Add("CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.Conditional) & "'")

            ' RecordLock is filled from the lock table before any change and is returned ByRef, so
            ' the caller can read the lock state and holder as they were when the check ran.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Condizioni, "dt_ddtven_blkt", True)

            ' Decision table: lock held by this session with "visualizza" requested → unlock, then
            ' view (edit if the unlock fails); held by this session with any other request → edit;
            ' held by another session → view; not held with "modifica" requested → lock, then edit
            ' (view if the lock fails); not held with any other request → view.
            If RecordLock.isLock = True Then
                'record lockato
                If RecordLock.UserCode = Login.SessionID Then
                    'sono io, verifico ModalitaDaImpostare
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' With SbloccaInteroLogin False, the unlock deletes every in-transit lock
                        ' row carrying this session's id, not only the row for CodiceElemento.
                        If SbloccaRecordDDTInTransito(DBdata, DBdataTran, False) = True Then
                            'sblocco riuscito, modalita lettura
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                        Else
                            'sblocco non riuscito forzo modalita modifica
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        'forzo modalita modifica
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    'altro utente, forzo modalita lettura
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If
            Else
                'record non lockato, verifico ModalitaDaImpostare
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' BloccaRecordDDTInTransito repeats its own existence check, so a lock taken
                    ' by someone else after the check above gives False here and therefore view
                    ' mode.
                    If BloccaRecordDDTInTransito(DBdata, DBdataTran, CodiceElemento) = True Then
                        'blocco riuscito, modalita modifica
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        'errore durante il blocco, non blocco -> modalita lettura
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                    End If
                Else
                    'modalita lettura
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If
            End If

            Return (Modalita)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Leaves any lock or unlock already done inside the transaction in place; the caller's
            ' commit or rollback decides what happens to it.
            Return (Nothing)
        End Try

    End Function


#End Region

#Region "DDT - blocco scheda"

    ''' <summary>
    ''' Locks the dt_ddtven_head record with key ChiaveDDT in its own transaction. It returns True
    ''' on commit and False after a rollback.
    ''' </summary>
    Public Function BloccaRecordDDTVendita(ByVal ChiaveDDT As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' A False result is raised as an exception so that the catch block rolls back any
            ' partial lock write.
            If BloccaRecordDDTVendita(DBdata, DBdataTran, ChiaveDDT) = False Then
                Throw New Exception("er_BloccaRecordDDTVendita")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return (True)

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Locks the DDT header row within the caller's transaction. When the record already shows as
    ''' locked, by this session or any other, nothing is written and True is returned. The lock is
    ''' attempted only when IsDBRecordLock reports it free.
    ''' </summary>
    Public Function BloccaRecordDDTVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                           ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                           ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim Condizioni As StringCollection

            Condizioni = New StringCollection
            ' ChiaveDDT is an Integer, so it is written into the condition without quotes.
            Condizioni.Add("CHIAVE=" & ChiaveDDT)

            If Utility.IsDBRecordLock(DBdata, DBdataTran, Condizioni, "dt_ddtven_head", True).isLock = False Then
                ' A False result from Utility.DBRecordLock becomes an exception, which the catch
                ' turns into a False return.
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_ddtven_head", Condizioni, True, "SessionID", "GestioneDDTVendita", True) = False Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return (True)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Unlike the in-transit wrapper, SessionID defaults to Nothing here and is passed unchanged to
    ''' the worker.
    ''' </summary>
    Public Function SbloccaRecordDDTVendita(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' A False result is raised so the catch block rolls back before the method returns
            ' False.
            If SbloccaRecordDDTVendita(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then
                Throw New Exception("er_SbloccaRecordDDTVendita")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return (True)

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Delegates entirely to Utility.UnLockDBRecord for dt_ddtven_head. SbloccaInteroLogin and
    ''' SessionID are passed through unchanged, so how they pick the records is decided there.
    ''' </summary>
    Public Function SbloccaRecordDDTVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                            ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                            ByVal SbloccaInteroLogin As Boolean, _
                                            Optional ByVal SessionID As String = Nothing) As Boolean
        Try
            If Utility.UnLockDBRecord(DBdata, DBdataTran, "dt_ddtven_head", SbloccaInteroLogin, SessionID, True) = False Then
                ' The session id is added to the exception text so the log shows which unlock
                ' failed.
                Throw New Exception("er_Unlock_dt_ddtven_head_" & SessionID)
            End If

            Return (True)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Transaction wrapper for the DDT header mode decision. It fills RecordLock and returns
    ''' Nothing after a rollback on error.
    ''' </summary>
    Public Function ImpostaModalitaDDTVendita(ByVal ChiaveDDT As Integer, _
                                              ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                              Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The worker handles its own errors, so the commit also runs when it returns Nothing.
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaDDTVendita(DBdata, DBdataTran, ChiaveDDT, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()

            DBdata.Close()

            Return (Modalita)

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same decision table as ImpostaModalitaDDTInTransito, but for the dt_ddtven_head row
    ''' with key ChiaveDDT, and locks or unlocks through the header lock helpers instead of
    ''' dt_ddtven_blkt.
    ''' </summary>
    Public Function ImpostaModalitaDDTVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                              ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                              ByVal ChiaveDDT As Integer, _
                                              ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                              Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try

            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            Dim Condizioni As New StringCollection

            Condizioni.Add("CHIAVE=" & ChiaveDDT)

            ' RecordLock keeps the state found before any lock or unlock below, and that state is
            ' what the caller receives.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Condizioni, "dt_ddtven_head", True)

            If RecordLock.isLock = True Then
                'record lockato
                If RecordLock.UserCode = Login.SessionID Then
                    'sono io, verifico ModalitaDaImpostare
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' No SessionID is passed, so it reaches Utility.UnLockDBRecord as Nothing,
                        ' and that helper decides which of this session's locks are removed.
                        If SbloccaRecordDDTVendita(DBdata, DBdataTran, False) = True Then
                            'sblocco riuscito, modalita lettura
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                        Else
                            'sblocco non riuscito forzo modalita modifica
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        'forzo modalita modifica
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    'altro utente, forzo modalita lettura
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If
            Else
                'record non lockato, verifico ModalitaDaImpostare
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' BloccaRecordDDTVendita also returns True when it finds the record already
                    ' locked, so a lock taken elsewhere after the check above still yields edit
                    ' mode here.
                    If BloccaRecordDDTVendita(DBdata, DBdataTran, ChiaveDDT) = True Then
                        'blocco riuscito, modalita modifica
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        'errore durante il blocco, non blocco -> modalita lettura
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                    End If
                Else
                    'modalita lettura
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If
            End If

            Return (Modalita)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error the mode is Nothing and RecordLock keeps whatever IsDBRecordLock had
            ' already assigned.
            Return (Nothing)
        End Try

    End Function

#End Region

#Region "Contatore DDT"

    ''' <summary>
    ''' Stores NumeroDDTVendita as the counter value for AnnoContatore in its own transaction, using
    ''' the numbering configuration in listConfNumDoc. It returns True after a commit and False
    ''' after a rollback.
    ''' </summary>
    Public Function SettaContatoreNumeroDDTVendita(ByVal NumeroDDTVendita As String, _
                                                   ByVal AnnoContatore As Integer, _
                                                   ByVal listConfNumDoc As ArrayList) As Boolean
        Dim DBdata As OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        DBdata = New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' A False result is raised so the catch rolls back the counter update.
            If SettaContatoreNumeroDDTVendita(DBdata, DBdataTran, NumeroDDTVendita, AnnoContatore, listConfNumDoc) = False Then
                Throw New Exception("er_SettaContatoreNumeroDDTVendita")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return (True)

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Delegates to FunzioniPegasoWeb.SettaContatoreNumeroDoc inside the caller's transaction,
    ''' using a helper built on the same Login. Any failure is logged and reported as False.
    ''' </summary>
    Public Function SettaContatoreNumeroDDTVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                   ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                   ByVal NumeroDDTVendita As String, _
                                                   ByVal AnnoContatore As Integer, _
                                                   ByVal listConfNumDoc As ArrayList) As Boolean
        Try
            Dim MyFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

            If MyFunzioniPegasoWeb.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroDDTVendita, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroDoc")

            Return (True)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        End Try

    End Function

    ''' <summary>
    ''' Releases the DDT number counter in its own transaction. SessionID keeps the "SessionID"
    ''' default used by the in-transit unlock and is passed through unchanged.
    ''' </summary>
    Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, _
                              Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        DBdata = New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' A False result is raised so that the catch block rolls back.
            If SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaContatore")

            DBdataTran.Commit()

            DBdata.Close()

            Return (True)

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Forwards the unlock to FunzioniPegasoWeb.SbloccaContatore with an empty string as its last
    ''' argument. A False result is logged and returned as False.
    ''' </summary>
    Function SbloccaContatore(ByRef DBdata As OdbcConnection, _
                              ByRef DBdataTran As OdbcTransaction, _
                              ByVal SbloccaInteroLogin As Boolean, _
                              Optional ByVal SessionID As String = "SessionID") As Boolean
        Try

            Dim MyFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            If MyFunzioniPegasoWeb.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "") = False Then
                Throw New Exception("er_SbloccaContatore")
            End If

            Return (True)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        End Try

    End Function

#End Region

#Region "Funzioni DDT in transito"

    ''' <summary>
    ''' Creates an in-transit DDT row from the allestimento row ChiaveRigaAllestimento and returns
    ''' the new row key, or -1. It opens two connections: DBdata carries the transaction for the
    ''' writes, while dbDataRead has no transaction and is passed on to the prelievo functions.
    ''' </summary>
    Public Function InserisciRigaDDTVenditaInTransitoDaAllestimento(ByVal ChiaveRigaAllestimento As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            Dim Id As Integer = InserisciRigaDDTVenditaInTransitoDaAllestimento(dbDataRead, DBdata, DBdataTran, ChiaveRigaAllestimento)
            ' A key of zero or less means the worker failed. Raising here rolls back every write
            ' made on DBdata.
            If Id <= 0 Then
                Throw New Exception("er_InserisciRigaDDTVenditaInTransitoDaAllestimento")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            ' dbDataRead is opened without a transaction, so the commit and rollback here cover
            ' only DBdata.
            dbDataRead.Close()

            Return Id

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' Both connections are closed in Finally, whichever path was taken.
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the allestimento row through the transaction connection, with
    ''' ModalitaRestituzioneNota.Html, and passes it to the overload that takes the row object. A
    ''' Chiave of zero or less means the row was not found, and the method returns -1.
    ''' </summary>
    Public Function InserisciRigaDDTVenditaInTransitoDaAllestimento(ByRef dbDataRead As System.Data.Odbc.OdbcConnection, ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRigaAllestimento As Integer) As Integer
        Try
            Dim MyFunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login)
            Dim RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimento = MyFunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, ChiaveRigaAllestimento, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaAllestimento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaAllestimentoVendita")
            End If

            Dim Id As Integer = InserisciRigaDDTVenditaInTransitoDaAllestimento(dbDataRead, DBdata, DBdataTran, RigaAllestimento)
            Return Id

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds the in-transit DDT row in four steps inside the caller's transaction: insert the row,
    ''' move its packages (imballi) or recompute them, move its prelievi, and return the new key.
    ''' Any failure returns -1, leaving the writes already made for the caller's rollback.
    ''' </summary>
    Public Function InserisciRigaDDTVenditaInTransitoDaAllestimento(ByRef dbDataRead As System.Data.Odbc.OdbcConnection, ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimento) As Integer
        Try
            Dim MyFunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login)
            Dim MyFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)

            ' The header supplies the Intestatario, ClienteFatturazione and IndirizzoAlternativo
            ' values, which the row object does not carry.
            Dim TestataAllestimento As FunzioniAllestimentiVendita.TestataAllestimentoVendita = MyFunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, RigaAllestimento.ChiaveAllestimento)
            If TestataAllestimento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataAllestimentoVendita")
            End If

            ' Arguments are positional and mostly copied one to one from the allestimento row. The
            ' literals "", False and False fill fixed positions in
            ' InserisciRigaDDTVenditaInTransito's parameter list, so adding or reordering
            ' parameters there means changing this call.
            Dim ChiaveRiga As Integer = InserisciRigaDDTVenditaInTransito(DBdata, _
                                                                          DBdataTran, _
                                                                          RigaAllestimento.ChiaveOrdine, _
                                                                          RigaAllestimento.ChiaveRigaOrdine, _
                                                                          RigaAllestimento.ChiaveAllestimento, _
                                                                          RigaAllestimento.Chiave, _
                                                                          RigaAllestimento.TipoRiga, _
                                                                          RigaAllestimento.CausaleVendita, _
                                                                          RigaAllestimento.Magazzino, _
                                                                          TestataAllestimento.Intestatario, _
                                                                          TestataAllestimento.ClienteFatturazione, _
                                                                          TestataAllestimento.IndirizzoAlternativo, _
                                                                          RigaAllestimento.Valuta, _
                                                                          RigaAllestimento.DataConsegnaRichiesta, _
                                                                          RigaAllestimento.Prodotto, _
                                                                          RigaAllestimento.UnitaMisura, _
                                                                          RigaAllestimento.Quantita, _
                                                                          RigaAllestimento.Prezzo, _
                                                                          RigaAllestimento.Sconto1, _
                                                                          RigaAllestimento.Sconto2, _
                                                                          RigaAllestimento.Sconto3, _
                                                                          RigaAllestimento.Sconto4, _
                                                                          RigaAllestimento.Sconto5, _
                                                                          RigaAllestimento.Sconto6, _
                                                                          RigaAllestimento.Sconto7, _
                                                                          RigaAllestimento.Sconto8, _
                                                                          RigaAllestimento.Sconto9, _
                                                                          RigaAllestimento.ScontoNC, _
                                                                          RigaAllestimento.Riferimenti, _
                                                                          RigaAllestimento.DataRiferimenti, _
                                                                          RigaAllestimento.CodiceIva, _
                                                                          RigaAllestimento.Capozona, _
                                                                          RigaAllestimento.ProvvigioneCapozona, _
                                                                          RigaAllestimento.Agente, _
                                                                          RigaAllestimento.ProvvigioneAgente, _
                                                                          RigaAllestimento.Negozio, _
                                                                          RigaAllestimento.ProvvigioneNegozio, _
                                                                          "", _
                                                                          False, _
                                                                          RigaAllestimento.Promozione, _
                                                                          RigaAllestimento.DistintaBase, _
                                                                          RigaAllestimento.Coupon, _
                                                                          RigaAllestimento.Omaggio, _
                                                                          False, _
                                                                          RigaAllestimento.DescrizioneProdotto, _
                                                                          RigaAllestimento.Commessa, _
                                                                          RigaAllestimento.UMVendita, _
                                                                          RigaAllestimento.QuantitaVendita, _
                                                                          RigaAllestimento.PrezzoVendita)
            If ChiaveRiga <= 0 Then
                Throw New Exception("er_InserisciRigaDDTVenditaInTransito")
            End If

            ' Stays True when no package is copied below, in which case the packages of the new
            ' row are recomputed from scratch.
            Dim RicalcoloImballiDellaRiga As Boolean = True
            'trasferisco gli imballi sulla riga
            If RigaAllestimento.Chiave > 0 Then
                Dim QtaTotImballi As Decimal = 0
                Dim ImballiRigaAllestimento As ArrayList = MyFunzioniAllestimentiVendita.RecuperaImballiRigaAllestimento(DBdata, DBdataTran, RigaAllestimento.Chiave)
                For Each tmpImballoRigaAllestimento As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ImballiRigaAllestimento
                    ' Only entries with a blank CodiceComponente count toward the total. For
                    ' example, with a row Quantita of 10 and assigned quantities 6 and 4 both
                    ' without a component, the total is 10 and the packages are copied. If the 4
                    ' had a component code, the total would be 6 and the row's packages would be
                    ' recomputed instead.
                    If (tmpImballoRigaAllestimento.CodiceComponente & "").Trim = "" Then QtaTotImballi += tmpImballoRigaAllestimento.QuantitaAssegnata
                Next

                ' inserisco gli imballi dell'allestimento nella riga di ddt 
                ' solo se la quantita totale dei componenti che movimentano
                ' magazzino è la quantità allestita nella riga di allestimento
                ' (cioè non sono disponibili/accessori ecc.)

                If QtaTotImballi = RigaAllestimento.Quantita Then
                    Dim chiaveCorrente As Integer = 0
                    Dim chiaveImballo As Integer = 1
                    For Each tmpImballoRigaAllestimento As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ImballiRigaAllestimento
                        ' A new package key is looked up only when ChiaveImballo differs from the
                        ' previous entry, so consecutive entries with the same source key share
                        ' one target key. Source keys 5, 5, 8 give one lookup for the first two
                        ' entries and a fresh one for the third. A first entry with ChiaveImballo
                        ' 0 matches the starting chiaveCorrente, so no lookup runs and it gets key
                        ' 1.
                        If chiaveCorrente <> tmpImballoRigaAllestimento.ChiaveImballo Then
                            Dim stringSQL As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ddtven_tran_imb"

                            Dim maxChiaveImballo As New OdbcCommand(stringSQL, DBdata, DBdataTran)

                            ' Appending an empty string turns a NULL MAX, as on an empty table,
                            ' into an empty string. In that case chiaveImballo keeps its previous
                            ' value, 1 at the start.
                            Dim cbhcImballo As String = maxChiaveImballo.ExecuteScalar & ""

                            If cbhcImballo.Trim <> "" Then chiaveImballo = Integer.Parse(cbhcImballo) + 1
                        End If

                        Dim ChiaveImballoInserito As Integer = InserisciImballoRigaDDTInTransito_Dati(DBdata, _
                                                                                              DBdataTran, _
                                                                                              ChiaveRiga, _
                                                                                              chiaveImballo, _
                                                                                              tmpImballoRigaAllestimento.CodiceGruppoImballi, _
                                                                                              tmpImballoRigaAllestimento.CodiceComponente, _
                                                                                              tmpImballoRigaAllestimento.Magazzino, _
                                                                                              tmpImballoRigaAllestimento.UM, _
                                                                                              tmpImballoRigaAllestimento.QuantitaImballi, _
                                                                                              tmpImballoRigaAllestimento.CapacitaImballo, _
                                                                                              tmpImballoRigaAllestimento.QuantitaAssegnata, _
                                                                                              tmpImballoRigaAllestimento.ScaricoComponente, _
                                                                                              tmpImballoRigaAllestimento.MultiploArrotondamento, _
                                                                                              tmpImballoRigaAllestimento.TipoComponente)
                        If ChiaveImballoInserito <= 0 Then
                            Throw New Exception("er_InserisciImballoRigaDDTInTransito_Dati")
                        End If

                        ' Once any package has been copied, the recomputation after the loop is
                        ' skipped.
                        RicalcoloImballiDellaRiga = False

                        chiaveCorrente = tmpImballoRigaAllestimento.ChiaveImballo

                    Next

                    'aggiorna numero colli
                    If AggiornaColliRigaDDTVenditaInTransito(DBdata, DBdataTran, ChiaveRiga) = False Then
                        ' The package count is refreshed only after the copy loop, so it reflects
                        ' every package just inserted.
                        Throw New Exception("er_AggiornaColliRigaDDTVenditaInTransito")
                    End If

                End If
            End If

            If RicalcoloImballiDellaRiga = True Then
                ' Runs when the assigned quantities did not match the row quantity, or when no
                ' package entry was copied.
                If RicalcolaGruppoImballiRigaDDTInTransito(DBdata, DBdataTran, ChiaveRiga, True) = False Then
                    Throw New Exception("er_RicalcolaGruppoImballiRigaDDTInTransito")
                End If
            End If

            'riporto i prelievi sulla riga
            Dim MyFunzioniControlloQualita As New FunzioniControlloQualita(Login)
            ' Moves each prelievo from the allestimento row to the new DDT row, keeping its lot,
            ' product, quantity, date and warehouse.
            For Each tmpPrelievo As FunzioniControlloQualita.Prelievo In MyFunzioniControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaAllestimento, RigaAllestimento.Chiave, RigaAllestimento.Magazzino, 0)
                ' The copy is inserted before the original is deleted, so if the insert fails, the
                ' original is still in place when the error returns -1.
                If MyFunzioniControlloQualita.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVenditaInTransito, ChiaveRiga, False, tmpPrelievo.ChiaveLottoPrelievo, tmpPrelievo.CodiceProdotto, tmpPrelievo.Quantita, tmpPrelievo.DataPrelievo, RigaAllestimento.Magazzino, 0, 0, 0) <= 0 Then
                    Throw New Exception("er_InserisciPrelievo")
                End If
                ' The original is removed only after its copy exists. A failure is raised with the
                ' prelievo key so the log identifies it.
                If MyFunzioniControlloQualita.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, tmpPrelievo.Chiave, True) = False Then
                    Throw New Exception("er_EliminaPrelievo_" & tmpPrelievo.Chiave)
                End If
            Next

            Return ChiaveRiga

        Catch ex As Exception
            ' The caller's rollback undoes the writes already made on DBdata before this point.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#End Region

End Class
