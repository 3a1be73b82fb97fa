' Maintains the per-language descriptions of ticket details, the edit locks on ticket rows in
' dt_ticket, and the yearly ticket-number counter. Most operations come in pairs. The overload
' without a connection opens one on Login.DBAziendaString and begins a transaction. It then calls
' the overload that takes a connection and transaction, and commits when that returns True or
' rolls back when it fails. The inner overloads build their filters as StringCollection entries
' and add a company condition when UsaDittaNuovo is set; most of them log and return False or
' Nothing rather than throw. ImpostaModalitaSchedaTicket combines the lock check, lock acquisition
' and lock release to choose between edit and view mode for a ticket form.
Imports System.Runtime.InteropServices
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniTicket

#Region "GESTIONE TICKET"

    ''' <summary>
    ''' Works inside the caller's transaction and changes the TabellaDettagli &amp; "_desc" table.
    ''' Each entry in ArrayValori causes an insert, delete or update of one language row. An empty
    ''' or missing ArrayValori deletes every description listed on ObjDettaglio. Afterwards, if
    ''' anything may have left the detail without descriptions, it reloads the detail and may delete
    ''' the detail itself. It returns False after logging; rolling back DBdata is left to the
    ''' caller.
    ''' </summary>
    Public Function ModificaDescrizioneDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ObjDettaglio As FunzioniTicket.Dettaglio, ByVal ArrayValori As ArrayList) As Boolean
        ' Second connection, used only when the whole detail must be deleted; it is opened on
        ' demand and always closed in Finally.
        Dim DBDataDelete As New OdbcConnection
        Dim DBDataDeleteTran As OdbcTransaction = Nothing

        Try

            ' Set when a description was deleted or a new one was skipped, so the detail may now
            ' have no descriptions and must be reloaded and rechecked.
            Dim DescrDaVerificare As Boolean = False

            If ArrayValori IsNot Nothing AndAlso ArrayValori.Count > 0 Then

                For Each Descr As FunzioniTicket.DescrizioneDettaglio In ArrayValori

                    ' A key of zero or less from the lookup means no row exists yet for this
                    ' detail and language, so the entry is treated as new.
                    If RecuperaDescrizioneLinguaDettaglio(DBdata, DBdataTran, TabellaDettagli, Descr.ChiaveDettaglio, Descr.Lingua).Chiave <= 0 Then
                        ' A new description with a blank title is not inserted at all;
                        ' concatenating with "" turns a Nothing title into "" before Trim.
                        If CStr(Descr.Titolo & "").Trim = "" Then
                            DescrDaVerificare = True

                        ElseIf InserisciDescrizioneDettaglio(DBdata, DBdataTran, TabellaDettagli, Descr.ChiaveDettaglio, Descr.Lingua, Descr.Titolo, Descr.Descrizione) <= 0 Then
                            ' An insert that reports zero or less is treated as failure; throwing
                            ' stops the loop, and rows already changed stay pending in the
                            ' caller's transaction.
                            Throw New Exception("er_InserisciDescrizioneDettaglio_" & Descr.ChiaveDettaglio & "_" & Descr.Lingua)
                        End If

                    Else
                        ' An existing row is deleted only when both title and description are
                        ' blank; a blank title with a non-blank description still goes to the
                        ' UPDATE branch.
                        If CStr(Descr.Titolo & "").Trim = "" AndAlso CStr(Descr.Descrizione & "").Trim = "" Then
                            If EliminaDescrizioneDettaglio(DBdata, DBdataTran, TabellaDettagli, Descr.ChiaveDettaglio, Descr.Lingua) = False Then
                                Throw New Exception("er_EliminaDescrizioneDettaglio_" & Descr.ChiaveDettaglio & "_" & Descr.Lingua)
                            Else
                                DescrDaVerificare = True
                            End If

                        Else
                            ' The table name is concatenated, but values are bound positionally to
                            ' "?" placeholders. The parameters added below must stay in this
                            ' order: user, program, title, description, detail key, language, then
                            ' company.
                            Dim UpdateDescrDettaglioSQL As String = " UPDATE " & TabellaDettagli & "_desc "
                            UpdateDescrDettaglioSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
                            UpdateDescrDettaglioSQL &= " PWUTENTE=?,"
                            UpdateDescrDettaglioSQL &= " PWPROGRAMMA=?,"
                            UpdateDescrDettaglioSQL &= " TITOLO=?,"
                            UpdateDescrDettaglioSQL &= " DESCRIZIONE=?"
                            UpdateDescrDettaglioSQL &= " WHERE CHIAVEDETTAGLIO=? AND LINGUA=? "
                            ' The company filter also matches rows whose DITTA is empty, so rows
                            ' shared across companies are updated too.
                            If UsaDittaNuovo Then
                                UpdateDescrDettaglioSQL &= " AND (DITTA=? OR DITTA='')"
                            End If
                            ' The command is bound to the caller's transaction, so the update is
                            ' committed or rolled back together with the caller's other changes.
                            Dim DBCommandDescrDettagli As New OdbcCommand(UpdateDescrDettaglioSQL, DBdata, DBdataTran)
                            DBCommandDescrDettagli.Parameters.AddWithValue("?", CStr(Login.Utente & ""))
                            DBCommandDescrDettagli.Parameters.AddWithValue("?", CStr(Login.ApplicazioneDelTab & ""))
                            DBCommandDescrDettagli.Parameters.AddWithValue("?", CStr(Descr.Titolo & ""))
                            DBCommandDescrDettagli.Parameters.AddWithValue("?", CStr(Descr.Descrizione & ""))
                            DBCommandDescrDettagli.Parameters.AddWithValue("?", CStr(Descr.ChiaveDettaglio & ""))
                            DBCommandDescrDettagli.Parameters.AddWithValue("?", CStr(Descr.Lingua & ""))
                            If UsaDittaNuovo Then
                                DBCommandDescrDettagli.Parameters.AddWithValue("?", CStr(Login.Azienda & ""))
                            End If
                            ' Zero affected rows counts as failure, for example when the row
                            ' belongs to another company and the DITTA filter excludes it.
                            If DBCommandDescrDettagli.ExecuteNonQuery <= 0 Then
                                Throw New Exception("er_update_" & TabellaDettagli & "_desc")
                            End If
                        End If
                    End If
                Next
            Else
                ' With no values supplied, every language description currently attached to the
                ' detail is deleted one by one.
                If ObjDettaglio.DescrizioniInLingua IsNot Nothing AndAlso ObjDettaglio.DescrizioniInLingua.Count > 0 Then
                    For Each Descr As FunzioniTicket.DescrizioneDettaglio In ObjDettaglio.DescrizioniInLingua
                        If Not EliminaDescrizioneDettaglio(DBdata, DBdataTran, TabellaDettagli, Descr.ChiaveDettaglio, Descr.Lingua) Then
                            Throw New Exception("er_EliminaDescrizioneDettaglio_" & Descr.ChiaveDettaglio & "_" & Descr.Lingua)
                        Else
                            DescrDaVerificare = True
                        End If
                    Next
                End If
            End If

            If DescrDaVerificare Then
                ' Reloaded on the same connection and transaction so the deletions above are
                ' visible; reassigning the ByVal parameter does not change the caller's object.
                ObjDettaglio = RecuperaDettaglio(DBdata, DBdataTran, TabellaDettagli, ObjDettaglio.Chiave)
                ' A reloaded key of zero or less means the detail could not be read back, and this
                ' aborts the whole operation.
                If ObjDettaglio.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglio")

                'Se non ci sono descrizioni posso eliminare il dettaglio
                If ObjDettaglio.DescrizioniInLingua IsNot Nothing AndAlso ObjDettaglio.DescrizioniInLingua.Count = 0 AndAlso _
                   CStr(ObjDettaglio.ChiaviAllegati & "").Trim = "" Then

                    ' The detail deletion also needs a connection on Login.DBArchivioString;
                    ' EliminaDettaglio receives both connection and transaction pairs.
                    DBDataDelete.ConnectionString = Login.DBArchivioString
                    DBDataDelete.Open()
                    DBDataDeleteTran = DBDataDelete.BeginTransaction

                    If Not EliminaDettaglio(DBdata, DBdataTran, DBDataDelete, DBDataDeleteTran, TabellaDettagli, ObjDettaglio.Chiave, 0) Then
                        Throw New Exception("er_EliminaDettaglio_" & ObjDettaglio.Chiave)
                    Else
                        ' The archive transaction is committed here, independently of DBdataTran,
                        ' which the caller commits or rolls back later.
                        DBDataDeleteTran.Commit()
                        DBDataDelete.Close()
                    End If

                End If ' Cancellazione completa del dettaglio
            End If ' Aggiornamento del dettaglio

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Only the archive transaction opened in this method is rolled back here; DBdataTran
            ' belongs to the caller.
            If DBDataDeleteTran IsNot Nothing Then DBDataDeleteTran.Rollback()
            Return False

        Finally
            If DBDataDelete.State <> ConnectionState.Closed Then DBDataDelete.Close()
        End Try

    End Function

    ''' <summary>
    ''' Standalone version that deletes descriptions of one detail in its own transaction and
    ''' commits only when the inner overload succeeds.
    ''' </summary>
    Public Function EliminaDescrizioneDettaglio(ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal Lingua As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaDescrizioneDettaglio(DBData, DBDataTran, TabellaDettagli, ChiaveDettaglio, Lingua) Then
                Throw New Exception("er_EliminaDescrizioneDettaglio_" & ChiaveDettaglio)
            Else
                DBDataTran.Commit()
                DBData.Close()
            End If
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection only if it is still open, covering the exception path after a
            ' rollback.
            If DBData.State = ConnectionState.Open Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the filter from the detail key, the login company when UsaDittaNuovo is set, and the
    ''' language when one is given. It then deletes the matching rows from the "_desc" table. The
    ''' language passes through Utility.ValidateString before it is put inside quotes.
    ''' </summary>
    Public Function EliminaDescrizioneDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer, ByVal Lingua As String) As Boolean
        Try

            Dim StrWhere As New System.Collections.Specialized.StringCollection
            StrWhere.Add("CHIAVEDETTAGLIO=" & ChiaveDettaglio.ToString)

            If UsaDittaNuovo Then
                StrWhere.Add("DITTA='" & Login.Azienda & "'")
            End If

            ' With a blank language no LINGUA condition is added, so every language row of the
            ' detail is deleted.
            If CStr(Lingua & "").Trim <> "" Then
                StrWhere.Add("LINGUA='" & Utility.ValidateString(Lingua & "", TelnoVan.TelnoVan.MatchType.StringaGenerica) & "'")
            End If

            ' Only a negative result is failure; deleting zero rows returns True, so removing an
            ' already missing description succeeds.
            If Utility.DeleteRecord(DBdata, DBdataTran, TabellaDettagli & "_desc", StrWhere, True) < 0 Then
                Throw New Exception("er_EliminaDescrizioneDettaglio_" & ChiaveDettaglio & "_Tabella_" & TabellaDettagli & "_desc")
            Else
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone version that marks every description of a detail as cancelled, in its own
    ''' transaction.
    ''' </summary>
    Public Function AnnullaDescrizioneDettaglio(ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AnnullaDescrizioneDettaglio(DBData, DBDataTran, TabellaDettagli, ChiaveDettaglio) Then
                Throw New Exception("er_AnnullaDescrizioneDettaglio_" & ChiaveDettaglio & "_Tabella_" & TabellaDettagli & "_desc")
            Else
                DBDataTran.Commit()
                DBData.Close()
            End If
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets the STATO flag to "A" on all language rows of the detail, optionally limited to the
    ''' login company. Failures return False without logging, so logging is done by the standalone
    ''' overload.
    ''' </summary>
    Public Function AnnullaDescrizioneDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer) As Boolean
        Try
            Dim StrWhere As New System.Collections.Specialized.StringCollection
            StrWhere.Add("CHIAVEDETTAGLIO=" & ChiaveDettaglio.ToString)
            If UsaDittaNuovo Then
                StrWhere.Add("DITTA='" & Login.Azienda & "'")
            End If
            ' A negative SetFlag result is failure; zero matching rows still returns True.
            If Utility.SetFlag(DBdata, DBdataTran, TabellaDettagli & "_desc", "A", "STATO", StrWhere) < 0 Then
                Throw New Exception("er_AnnullaDescrizioneDettaglio_" & ChiaveDettaglio & "_Tabella_" & TabellaDettagli & "_desc")
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone counterpart of the restore, run in its own transaction and committed only on
    ''' success.
    ''' </summary>
    Public Function RipristinaDescrizioneDettaglio(ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not RipristinaDescrizioneDettaglio(DBData, DBDataTran, TabellaDettagli, ChiaveDettaglio) Then
                Throw New Exception("er_RipristinaDescrizioneDettaglio_" & ChiaveDettaglio & "_Tabella_" & TabellaDettagli & "_desc")
            Else
                DBDataTran.Commit()
                DBData.Close()
            End If
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reverses AnnullaDescrizioneDettaglio by writing an empty string into STATO on every language
    ''' row of the detail.
    ''' </summary>
    Public Function RipristinaDescrizioneDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TabellaDettagli As String, ByVal ChiaveDettaglio As Integer) As Boolean
        Try
            Dim StrWhere As New System.Collections.Specialized.StringCollection
            StrWhere.Add("CHIAVEDETTAGLIO =" & ChiaveDettaglio.ToString)
            If UsaDittaNuovo Then
                StrWhere.Add("DITTA='" & Login.Azienda & "'")
            End If
            ' Same filter as the cancel operation, with an empty flag value instead of "A"; only a
            ' negative result counts as failure.
            If Utility.SetFlag(DBdata, DBdataTran, TabellaDettagli & "_desc", "", "STATO", StrWhere) < 0 Then
                Throw New Exception("er_RipristinaDescrizioneDettaglio_" & ChiaveDettaglio & "_Tabella_" & TabellaDettagli & "_desc")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The second attribute argument is True, so any code that calls either overload fails to
    ''' compile.
    ''' </summary>
    <Obsolete("Non dovrebbe servire più", True)>
    Public Function AnnullaNotificheAlertTicketRimanenti(ByVal ChiaveTicket As Integer) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not AnnullaNotificheAlertTicketRimanenti(DBData, DBDataTran, ChiaveTicket) Then
                Throw New Exception("er_AnnullaNotificheAlertTicketRimanenti")
            Else
                DBDataTran.Commit()
                DBData.Close()
            End If
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    <Obsolete("Non dovrebbe servire più", True)>
    Public Function AnnullaNotificheAlertTicketRimanenti(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef ChiaveTicket As Integer) As Boolean
        Dim DBCommand As System.Data.Odbc.OdbcCommand
        Dim SQLText As String
        Try
            ' Deletes the ticket's alert notifications from pw_notifiche whose origin is
            ' GestioneTicket, KORIGINE is the ticket key, type is AlertTicket and notification day
            ' is today or later. Both sides are compared as eight-digit yyyyMMdd numbers, so
            ' alerts from earlier days are kept.
            SQLText = " DELETE FROM pw_notifiche WHERE "
            If UsaDittaNuovo Then SQLText &= " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "
            SQLText &= " PROGRAMMAORIGINE='GestioneTicket' AND KORIGINE='" & ChiaveTicket & "' "
            SQLText &= " AND TIPO =" & enTipoNotificheAlert.AlertTicket
            SQLText &= " AND " & Utility.SQL_ConvertDateToInt("DATAORANOTIFICA") & " >=" & Date.Now.ToString("yyyyMMdd")
            DBCommand = Nothing
            ' Works with or without a transaction; with Nothing the command runs directly on the
            ' connection.
            If DBdataTran Is Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLText, DBdata)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(SQLText, DBdata, DBdataTran)
            End If
            ' Only a negative count is failure; zero deleted notifications returns True.
            If DBCommand.ExecuteNonQuery < 0 Then
                Throw New Exception("er_DELETE_pw_notifiche_AlertTicket_" & ChiaveTicket & "_DITTAlogin")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Locks the ticket in its own transaction, so the lock persists once committed.
    ''' </summary>
    Public Function BloccaRecordTicket(ByVal ChiaveTicket As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBdataTran = DBData.BeginTransaction
            If Not BloccaRecordTicket(DBData, DBdataTran, ChiaveTicket) Then
                Throw New Exception("er_BloccaRecordSchedaTicket")
            Else
                DBdataTran.Commit()
                DBData.Close()
            End If
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks whether the dt_ticket row is locked. If it is not, it takes the lock through
    ''' DBRecordLock with True, tagging it with the literal "SessionID" and the program name
    ''' GestioneTicket. If the row is already locked by anyone, it returns True without changing
    ''' anything, so True does not mean that this session holds the lock.
    ''' </summary>
    Public Function BloccaRecordTicket(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer) As Boolean
        Try
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock
            Dim StrWhereLock As System.Collections.Specialized.StringCollection
            StrWhereLock = New System.Collections.Specialized.StringCollection
            StrWhereLock.Add("CHIAVE=" & ChiaveTicket)
            If UsaDittaNuovo Then
                ' The company condition also accepts rows with an empty DITTA.
                StrWhereLock.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, StrWhereLock, "dt_ticket", True)
            If Not RecordLock.isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_ticket", _
                                            StrWhereLock, _
                                            True, "SessionID", "GestioneTicket", UsaDittaNuovo) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases ticket locks in its own transaction; the parameters are passed unchanged to the
    ''' inner overload.
    ''' </summary>
    Public Function SbloccaRecordTicket(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            DBdataTran = DBData.BeginTransaction
            If Not SbloccaRecordTicket(DBData, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordTicket")
            Else
                DBdataTran.Commit()
                DBData.Close()
            End If
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Releases dt_ticket locks held under the program GestioneTicket, selected by user and not by
    ''' ticket key. The call therefore frees every ticket locked by the matching session or login,
    ''' not a single one.
    ''' </summary>
    Public Function SbloccaRecordTicket(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim StrWhere As New System.Collections.Specialized.StringCollection
            If SbloccaInteroLogin Then
                ' Matches every USERINUSE value that begins with Login.IDLogin, so locks from all
                ' sessions of this login are released.
                StrWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal default "SessionID" acts as a sentinel for the current session; any
                ' other value is validated and used as the session to release.
                If SessionID = "SessionID" Then
                    StrWhere.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    StrWhere.Add("USERINUSE='" & Utility.ValidateString(SessionID & "", TelnoVan.TelnoVan.MatchType.StringaGenerica) & "'")
                End If
            End If

            StrWhere.Add("PRGINUSE='GestioneTicket'")
            If UsaDittaNuovo Then
                StrWhere.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If
            ' Passing False to DBRecordLock releases the lock instead of taking it; a False result
            ' is turned into an exception and then into a False return.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_ticket", StrWhere, False, "SessionID", "GestioneTicket", UsaDittaNuovo) Then
                Throw New Exception("er_DBRecordLock")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the mode decision in its own transaction so that any lock taken or released is
    ''' committed. It falls back to view mode after a rollback, and RecordLock returns the lock
    ''' state found.
    ''' </summary>
    Public Function ImpostaModalitaSchedaTicket(ByVal ChiaveTicket As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaSchedaTicket(DBData, DBDataTran, ChiaveTicket, RecordLock, ModalitaDaImpostare)

            ' Commits even when the inner overload returned view mode after logging an error,
            ' since any lock change it made is part of this transaction.
            DBDataTran.Commit()
            DBData.Close()

            Return ModalitaScheda

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.ModalitaScheda.Visualizza

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Chooses the form mode from the lock state and the requested mode. If this session holds the
    ''' lock, "visualizza" releases it and shows view mode, and any other request keeps edit mode.
    ''' If another session holds it, view mode is used. If the row is unlocked, "modifica" tries to
    ''' lock it, and anything else gives view mode. Requested modes are compared case-insensitively.
    ''' </summary>
    Public Function ImpostaModalitaSchedaTicket(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Dim StrWhere As System.Collections.Specialized.StringCollection

        Try

            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = Nothing

            'imposta modalita scheda
            StrWhere = New System.Collections.Specialized.StringCollection
            StrWhere.Add("CHIAVE=" & ChiaveTicket)
            If UsaDittaNuovo Then
                StrWhere.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If
            ' RecordLock is written back to the caller and describes the state before any lock
            ' change made below.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, StrWhere, "dt_ticket", UsaDittaNuovo)

            If RecordLock.isLock Then
                'Record in uso da parte di qualcuno
                If RecordLock.UserCode = Login.SessionID Then
                    'Record in uso da me stesso...resto in visualizzazione o blocco
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' Releasing through SbloccaRecordTicket frees every GestioneTicket lock of
                        ' the current session, not only this ticket's.
                        If SbloccaRecordTicket(DBdata, DBdataTran, False, "SessionID") Then
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            ' If the release fails, the row is still locked by this session, so
                            ' edit mode is kept.
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    'Record in uso da un altro utente, quindi visualizzo in sola lettura
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If

            Else
                ' With the default empty request, an unlocked ticket opens in view mode and no
                ' lock is taken.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    'Nuovo blocco
                    If BloccaRecordTicket(DBdata, DBdataTran, ChiaveTicket) Then
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If

            Return ModalitaScheda

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.ModalitaScheda.Visualizza
        End Try
    End Function

#Region "Funzioni contatore"
    ''' <summary>
    ''' Reserves the next ticket number in its own transaction, so the counter advances only on
    ''' commit; returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroTicket(ByVal AnnoContatore As Integer) As String
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim Numero As String = RecuperaProssimoContatoreNumeroTicket(DBData, DBDataTran, AnnoContatore)
            ' Nothing is the inner overload's failure signal, so the counter increment is rolled
            ' back.
            If Numero Is Nothing Then
                Throw New Exception("er_RecuperaProssimoContatoreNumeroTicket")
            Else
                DBDataTran.Commit()
                DBData.Close()
            End If
            Return Numero
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Advances the counter and formats the number as the year without its first two characters
    ''' followed by the progressive padded to four digits. For example, AnnoContatore 4321 and
    ''' progressive 7 give "21" &amp; "0007" = "210007". A progressive above 9999 is not truncated,
    ''' so the number simply gets longer.
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroTicket(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal AnnoContatore As Integer) As String
        Try

            Dim ProssimoNumero As String = ""
            Dim ProgressivoAnno As Integer = 0
            ' Left empty when UsaDittaNuovo is off, so the counter is then not separated by
            ' company.
            Dim DittaContaotre As String = ""

            If UsaDittaNuovo Then
                DittaContaotre = Login.Azienda
            End If
            ' The counter is identified by CodContatoreTicket, the company value and
            ' AnnoContatore, so numbering restarts for each year value; a result of zero or less
            ' is treated as failure.
            ProgressivoAnno = Utility.GetNextNumber(DBdata, DBdataTran, CodContatoreTicket, DittaContaotre, True, True, AnnoContatore, "", "Funzioni Ticket").ToString()
            If ProgressivoAnno <= 0 Then
                Throw New Exception("er_GetNextNumber")
            Else
                ' Remove(0, 2) assumes the year has at least two characters; a shorter value
                ' throws and the method returns Nothing.
                ProssimoNumero = AnnoContatore.ToString.Remove(0, 2) & ProgressivoAnno.ToString.PadLeft(4, "0")
                Return ProssimoNumero
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs SettaContatoreNumeroTicket on its own connection and transaction, committing only when
    ''' the inner overload returns True and rolling back otherwise.
    ''' </summary>
    Public Function SettaContatoreNumeroTicket(ByVal NumeroTicket As String, ByVal Confermato As Boolean) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not SettaContatoreNumeroTicket(DBData, DBDataTran, NumeroTicket, Confermato) Then
                Throw New Exception("er_SettaContatoreNumeroTicket")
            Else
                DBDataTran.Commit()
                DBData.Close()
            End If

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
#End Region

End Class
