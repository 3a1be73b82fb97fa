' Manages supplier-level edit locks and the staging ("in transito") rows of subcontracting orders,
' all through SQL over ODBC. Each public operation has two overloads. One opens its own connection
' on Login.DBAziendaString, starts a transaction, delegates, and then commits or rolls back. The
' other takes the caller's connection and transaction and never commits, so several steps can
' share one transaction. Locks are rows in dt_ordter_blkt, keyed by supplier code and tagged with
' the session in USERINUSE; ImpostaModalitaOrdineInTransito reads them to choose view or edit
' mode, taking or releasing locks as needed. Row inserts write the dt_ordter_tran row through the
' private _Dati helper and then add manual and automatic notes in the same transaction, and
' failures are logged through Utility.LogRecord and reported by return value (False, -1 or
' Nothing).
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniOrdiniContoLavoro

#Region "Gestione ordini in transito"
    ''' <summary>
    ''' Takes the edit lock for one supplier inside the caller's transaction. It neither commits nor
    ''' rolls back, so the lock row becomes visible to other sessions only when the caller commits.
    ''' Returns True only when a new lock row was written, and False when the supplier is already
    ''' locked or on any error.
    ''' </summary>
    Public Function BloccaRecordOrdineInTransito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceFornitore As String) As Boolean
        Try
            Dim SQLStr As String
            Dim SQLCmd As Odbc.OdbcCommand
            'verifica che la voce non sia gi bloccata           
            SQLStr = "SELECT * FROM dt_ordter_blkt"
            ' The supplier code is passed through Utility.ValidateString in upper-case mode, and
            ' the insert below does the same, so the lookup and the lock row use one key form. The
            ' & "" turns a Nothing code into an empty string before validation.
            SQLStr += " WHERE CODICEFORNITORE='" & _
                Utility.ValidateString(CodiceFornitore & "", TelnoVan.TelnoVan.MatchType.Upper) & "'"
            SQLCmd = New Odbc.OdbcCommand(SQLStr, DBData, DBDataTran)
            ' ExecuteScalar returns the first column of the first matching row. When no row
            ' matches it returns Nothing, which VB converts to 0 here, so an unlocked supplier
            ' gives Count = 0.
            Dim Count As Integer = SQLCmd.ExecuteScalar()
            If Count > 0 Then
                'scheda gi bloccata
                Return False
            End If
            'blocca la scheda
            SQLStr = "INSERT INTO dt_ordter_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEFORNITORE)"
            ' USERINUSE receives the session ID, not the user name. SbloccaRecordOrdineInTransito
            ' deletes by this value, and ImpostaModalitaOrdineInTransito compares against it to
            ' recognise its own locks.
            SQLStr += " VALUES(1,'" & Login.SessionID & "','" & Login.ApplicazioneDelTab & "',"
            SQLStr += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLStr += "'" & Login.Azienda & "','',"
            SQLStr += "'" & Utility.ValidateString(CodiceFornitore, TelnoVan.TelnoVan.MatchType.Upper) & "')"
            SQLCmd = New Odbc.OdbcCommand(SQLStr, DBData, DBDataTran)
            ' Any count other than exactly one inserted row becomes an exception, so it takes the
            ' same log-and-return-False path as a database error.
            If SQLCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_BloccaRecordOrdineInTransito")
            End If
            Return True
        Catch ex As Exception
            ' The error is logged and swallowed, so the caller sees only False and cannot tell an
            ' existing lock from a failure.
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Releases the current session's locks in its own short transaction; it can also release a
    ''' whole login's locks or another session's. The literal default "SessionID" is a marker
    ''' meaning "use Login.SessionID", not a real session value.
    ''' </summary>
    Public Function SbloccaRecordOrdineInTransito(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload returns False only when an exception occurs. Deleting zero rows
            ' still counts as success, so calling this with nothing locked returns True.
            If Not SbloccaRecordOrdineInTransito(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordOrdineInTransito")
            End If
            ' The Close here, together with the Finally check, closes the connection once on
            ' success and still closes it when an exception skips this line.
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran stays Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction actually exists.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State 0 is ConnectionState.Closed, so the check avoids a second Close after the
            ' normal path has already closed the connection.
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Releases locks inside the caller's transaction by deleting dt_ordter_blkt rows by USERINUSE.
    ''' It removes every supplier locked by the chosen session or sessions, not a single supplier.
    ''' </summary>
    Public Function SbloccaRecordOrdineInTransito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim SQLStr As String
            SQLStr = "DELETE FROM dt_ordter_blkt WHERE"
            If SbloccaInteroLogin Then
                ' LIKE with the login ID as a prefix removes every lock whose USERINUSE begins
                ' with Login.IDLogin, whichever session wrote it.
                SQLStr += " USERINUSE LIKE'" & Login.IDLogin & "%'"
            Else
                ' Passing the default string selects the current session; any other value is
                ' treated as an explicit session ID.
                If SessionID = "SessionID" Then
                    SQLStr += " USERINUSE='" & Login.SessionID & "'"
                Else
                    ' The explicit session ID is escaped only by doubling single quotes. A Nothing
                    ' value becomes an empty string and then matches rows with an empty USERINUSE.
                    SQLStr += " USERINUSE='" & (SessionID & "").Replace("'", "''") & "'"
                End If
            End If
            Dim SQLCmd As New Odbc.OdbcCommand(SQLStr, DBData, DBDataTran)
            ' The row count is read but not checked, so the result does not depend on how many
            ' locks were removed.
            Dim NumRecordSbloccati As Integer = SQLCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and transaction, asks the inner overload which mode the supplier
    ''' card should open in, and commits any lock taken or released there. The inner call fills
    ''' RecordLock, which returns to the caller through ByRef.
    ''' </summary>
    Public Function ImpostaModalitaOrdineInTransito(ByVal CodiceFornitore As String, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim esito As ModalitaScheda = ImpostaModalitaOrdineInTransito(DBData, DBDataTran, CodiceFornitore, RecordLock, ModalitaDaImpostare)
            DBDataTran.Commit()
            DBData.Close()
            Return esito
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Login.Utente)
            ' On error the function returns Nothing, which for the ModalitaScheda return type is
            ' that type's default value. RecordLock keeps whatever the inner call managed to
            ' assign.
            Return Nothing
        Finally
            ' This is the same guard as in the other wrappers, written with the named
            ' ConnectionState.Closed instead of 0.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Chooses the card mode for one supplier from the current lock state and the requested mode,
    ''' inside the caller's transaction. A lock held by this session gives edit mode, unless
    ''' "visualizza" is requested, in which case the lock is released and the card opens in view. A
    ''' lock held by another session always gives view mode. An unlocked supplier gives view mode,
    ''' unless "modifica" is requested, in which case a lock is taken and the card opens in edit.
    ''' The request is compared in lower case, and an empty request never changes lock state.
    ''' </summary>
    Public Function ImpostaModalitaOrdineInTransito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                    ByVal CodiceFornitore As String, _
                                                    ByRef RecordLock As RecordLock, _
                                                    Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Try
            Dim NuovaModalita As ModalitaScheda
            'verifica che la voce non sia gi bloccata
            Dim ColKey As New StringCollection

            ' The filter is a ready-made SQL condition collected for Utility.IsDBRecordLock. It
            ' uses the same validated supplier code as BloccaRecordOrdineInTransito, so both look
            ' at the same lock row.
            ColKey.Add("CODICEFORNITORE='" & Utility.ValidateString(CodiceFornitore & "", TelnoVan.TelnoVan.MatchType.Upper) & "'")
            ' The result goes straight into the ByRef RecordLock, so the caller sees who holds the
            ' lock even when this method ends in view mode.
            RecordLock = Utility.IsDBRecordLock(DBData, DBDataTran, ColKey, "dt_ordter_blkt", True)
            If RecordLock.isLock Then
                ' A lock counts as this session's own only when its UserCode equals the current
                ' session ID, which is the value written into USERINUSE when the lock was taken.
                If RecordLock.UserCode = Login.SessionID Then
                    'sono io
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' The "SessionID" marker deletes every lock of the current session, so
                        ' switching one supplier to view also releases any other supplier this
                        ' session had locked. If the release fails, the card stays in edit mode
                        ' because the lock is still held.
                        If SbloccaRecordOrdineInTransito(DBData, DBDataTran, False, "SessionID") Then
                            'scheda sbloccata
                            NuovaModalita = ModalitaScheda.Visualizzazione
                        Else
                            'errore
                            NuovaModalita = ModalitaScheda.Modifica
                        End If
                    Else
                        NuovaModalita = ModalitaScheda.Modifica
                    End If
                Else
                    'sono gi bloccati da un altro utente
                    NuovaModalita = ModalitaScheda.Visualizzazione
                End If
            Else
                ' Only an explicit "modifica" request on an unlocked supplier takes a lock. If
                ' BloccaRecordOrdineInTransito returns False for any reason, the card falls back
                ' to view mode.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    'blocca la scheda
                    If BloccaRecordOrdineInTransito(DBData, DBDataTran, CodiceFornitore) Then
                        'scheda bloccata
                        NuovaModalita = ModalitaScheda.Modifica
                    Else
                        'errore
                        NuovaModalita = ModalitaScheda.Visualizzazione
                    End If
                Else
                    NuovaModalita = ModalitaScheda.Visualizzazione

                End If
            End If
            Return NuovaModalita
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' Any exception yields Nothing, the default value of ModalitaScheda. This overload
            ' commits no lock change itself.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one staging row and its notes in a single transaction. The row and all its notes are
    ''' committed together, or on any failure everything is rolled back and -1 is returned. On
    ''' success the new CHIAVE of the row is returned.
    ''' </summary>
    Public Function InserisciRigaOrdineContoLavoroInTransito(ByVal CodiceFornitore As String, _
                                ByVal DataConsegnaRichiesta As Integer, _
                                ByVal DataConsegnaConfermata As Integer, _
                                ByVal Prodotto As String, _
                                ByVal UnitaMisura As String, _
                                ByVal Quantita As Double, _
                                ByVal Prezzo As Double, _
                                ByVal Sconto1 As Double, _
                                ByVal Sconto2 As Double, _
                                ByVal Sconto3 As Double, _
                                ByVal Sconto4 As Double, _
                                ByVal Sconto5 As Double, _
                                ByVal Sconto6 As Double, _
                                ByVal Sconto7 As Double, _
                                ByVal Sconto8 As Double, _
                                ByVal Sconto9 As Double, _
                                ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                                ByVal Valuta As String, _
                                ByVal Riferimenti As String, _
                                      ByVal DataRiferimenti As Integer, _
                                ByVal CodiceCommessa As String, _
                                      ByVal CreaComponenteInCommessa As Boolean, _
                                      ByVal VoceDiCosto As String, _
                                      ByVal ChiaveStazione As Integer, _
                                      ByVal LineaProduzione As String, _
                                      ByVal ChiaveOrdineProduzione As Integer, _
                                      ByVal ChiaveFaseProduzione As Integer, _
                                      ByVal Nota As String, _
                                      ByVal TipoNota As TipoNotaRigaOrdineContoLavoro, _
                                      ByVal RiportaNotaSuOrdine As Boolean, _
                                      ByVal DaCommessa As Boolean, _
                                      ByVal InserisciNoteAutomatichePrenotazioni As Boolean _
                                      , ByVal InserisciNoteAutomaticheProdotto As Boolean, _
                                         ByVal FaseLavorazione As String, _
                                         ByVal DescProdotto As String, _
                                         ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                         ByVal Magazzino As String, _
                                            ByVal MagazzinoImpegnoComponenti As String, _
                                            ByVal ChiaveRigaDDTTriangolazione As Integer, _
                                                ByVal CodiceIVA As String, _
                                                ByVal CentroDiCosto As String) As Integer
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim esito As Integer = InserisciRigaOrdineContoLavoroInTransito(DBData, DBDataTran, CodiceFornitore, DataConsegnaRichiesta, DataConsegnaConfermata, Prodotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz, Valuta, Riferimenti, DataRiferimenti, CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto, ChiaveStazione, LineaProduzione, ChiaveOrdineProduzione, ChiaveFaseProduzione, Nota, TipoNota, RiportaNotaSuOrdine, DaCommessa, InserisciNoteAutomatichePrenotazioni, InserisciNoteAutomaticheProdotto, FaseLavorazione, DescProdotto, TipoRiga, Magazzino, MagazzinoImpegnoComponenti, ChiaveRigaDDTTriangolazione, CodiceIVA, CentroDiCosto)
            ' The inner overload returns -1 on failure and a positive key on success, so any
            ' non-positive value triggers the rollback below.
            If esito <= 0 Then
                Throw New Exception("er_InserisciRigaOrdineContoLavoroInTransito")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return esito
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure marker. Key allocation in _Dati starts at 1, so a valid key is
            ' never zero or negative.
            Return -1
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts the row and then its notes inside the caller's transaction. When this returns -1 the
    ''' row may already be written, so a caller using this overload must roll back its own
    ''' transaction to avoid keeping a row without its notes.
    ''' </summary>
    Public Function InserisciRigaOrdineContoLavoroInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceFornitore As String _
                                            , ByVal DataConsegnaRichiesta As Integer _
                                            , ByVal DataConsegnaConfermata As Integer _
                                            , ByVal Prodotto As String _
                                            , ByVal UnitaMisura As String _
                                            , ByVal Quantita As Double _
                                            , ByVal Prezzo As Double _
                                            , ByVal Sconto1 As Double _
                                            , ByVal Sconto2 As Double _
                                            , ByVal Sconto3 As Double _
                                            , ByVal Sconto4 As Double _
                                            , ByVal Sconto5 As Double _
                                            , ByVal Sconto6 As Double _
                                            , ByVal Sconto7 As Double _
                                            , ByVal Sconto8 As Double _
                                            , ByVal Sconto9 As Double _
                                            , ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo _
                                            , ByVal Valuta As String _
                                            , ByVal Riferimenti As String _
                                            , ByVal DataRiferimenti As Integer _
                                            , ByVal CodiceCommessa As String _
                                            , ByVal CreaComponenteInCommessa As Boolean _
                                            , ByVal VoceDiCosto As String _
                                            , ByVal ChiaveStazione As Integer _
                                            , ByVal LineaProduzione As String _
                                            , ByVal ChiaveOrdineProduzione As Integer _
                                            , ByVal ChiaveFaseProduzione As Integer _
                                            , ByVal Nota As String _
                                            , ByVal TipoNota As TipoNotaRigaOrdineContoLavoro _
                                            , ByVal RiportaNotaSuOrdine As Boolean _
                                            , ByVal DaCommessa As Boolean _
                                            , ByVal InserisciNoteAutomatichePrenotazioni As Boolean _
                                      , ByVal InserisciNoteAutomaticheProdotto As Boolean _
                                         , ByVal FaseLavorazione As String _
                                         , ByVal DescProdotto As String _
                                         , ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo _
                                         , ByVal Magazzino As String _
                                            , ByVal MagazzinoImpegnoComponenti As String _
                                            , ByVal ChiaveRigaDDTTriangolazione As Integer _
                                            , ByVal CodiceIVA As String _
                                            , ByVal CentroDiCosto As String) As Integer
        Try
            ' The data helper receives every field except the note text, note options and
            ' automatic-note flags; those are handled below once the row key exists.
            Dim Chiave As Integer = InserisciRigaOrdineContoLavoroInTransito_Dati(DBdata, DBdataTran, CodiceFornitore _
                                                 , DataConsegnaRichiesta _
                                                 , DataConsegnaConfermata _
                                                 , Prodotto _
                                                 , UnitaMisura _
                                                 , Quantita _
                                                 , Prezzo _
                                                 , Sconto1 _
                                                 , Sconto2 _
                                                 , Sconto3 _
                                                 , Sconto4 _
                                                 , Sconto5 _
                                                 , Sconto6 _
                                                 , Sconto7 _
                                                 , Sconto8 _
                                                 , Sconto9 _
                                                 , ConfermaPrz _
                                                 , Valuta _
                                                 , Riferimenti _
                                                 , DataRiferimenti _
                                                 , CodiceCommessa _
                                                 , CreaComponenteInCommessa _
                                                 , VoceDiCosto _
                                                 , ChiaveStazione _
                                                 , LineaProduzione _
                                                 , ChiaveOrdineProduzione _
                                                 , ChiaveFaseProduzione _
                                                 , FaseLavorazione _
                                         , DescProdotto _
                                         , TipoRiga _
                                         , Magazzino _
                                         , MagazzinoImpegnoComponenti _
                                         , ChiaveRigaDDTTriangolazione _
                                         , CodiceIVA _
                                         , CentroDiCosto)
            ' Notes reference the row by this key, so they can only be written after the insert
            ' has succeeded.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciRigaOrdineContoLavoroInTransito_Dati")
            End If
            ' A blank or whitespace-only Nota adds no free note. Nota must not be Nothing, because
            ' Trim on it raises an error that ends in the -1 return.
            If Nota.Trim <> "" Then
                Dim esitoNota As Boolean = InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Nota, TipoNota, RiportaNotaSuOrdine)
                If esitoNota = False Then
                    Throw New Exception("er_InserisciNotaRigaInTransito")
                End If
            End If
            ' Automatic notes, both reservation and product notes, are added only for Normale
            ' rows; other row types get just the free note.
            If TipoRiga = TipoRigaCicloAttivo.Normale Then
                If InserisciNoteAutomatichePrenotazioni Then
                    ' Reservation notes are written for rows tied to a job order that neither
                    ' create a component in the job nor come from the job itself. If any of these
                    ' conditions fails, control goes to the warehouse branch, which adds nothing
                    ' unless the job code is empty.
                    If (CodiceCommessa & "").Trim <> "" AndAlso Not CreaComponenteInCommessa AndAlso Not DaCommessa Then

                        ' A positive station key makes the notes use the station's full code, from
                        ' FunzioniCommessa, instead of the bare job code.
                        If ChiaveStazione > 0 Then
                            Dim FunzioniCommessa As New FunzioniCommessa(Login)
                            Dim rc As FunzioniCommessa.DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveStazione)
                            Dim Testo As String = rc.CodiceCompleto
                            ' Each automatic set pairs a short code note (Automatica1) with a
                            ' descriptive note (Automatica2), and both are inserted with
                            ' RiportaNotaSuOrdine False.
                            Dim esito As Boolean = InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Testo, TipoNotaRigaOrdineContoLavoro.Automatica1, False)
                            If Not esito Then
                                Throw New Exception("er_InserisciNotaRigaOrdine")
                            End If
                            ' The descriptive text records the user's description and today's date
                            ' in dd/MM/yyyy form, together with the station code.
                            Testo = "Prenotazione  fatta da " & Login.DescrizioneUtente & " il " & Date.Now.ToString("dd/MM/yyyy") & " per la stazione " & rc.CodiceCompleto
                            esito = InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Testo, TipoNotaRigaOrdineContoLavoro.Automatica2, False)
                            If Not esito Then
                                Throw New Exception("er_InserisciNotaRigaOrdine")
                            End If
                        Else
                            ' Without a station key, the job code itself becomes the short note
                            ' and is repeated in the descriptive one.
                            Dim Testo As String = CodiceCommessa
                            'inserisce 
                            Dim esito As Boolean = InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Testo, TipoNotaRigaOrdineContoLavoro.Automatica1, False)
                            If Not esito Then
                                Throw New Exception("er_InserisciNotaRigaOrdine")
                            End If
                            Testo = "Prenotazione  fatta da " & Login.DescrizioneUtente & " il " & Date.Now.ToString("dd/MM/yyyy") & " per la commessa " & CodiceCommessa
                            esito = InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Testo, TipoNotaRigaOrdineContoLavoro.Automatica2, False)
                            If Not esito Then
                                Throw New Exception("er_InserisciNotaRigaOrdine")
                            End If
                        End If
                    Else
                        ' In VB, Nothing compares equal to "", so both an empty and a missing job
                        ' code land here and mark the row as a warehouse order. A non-empty job
                        ' code excluded above by CreaComponenteInCommessa or DaCommessa gets no
                        ' reservation notes at all.
                        If CodiceCommessa = "" Then
                            Dim Testo As String = "MAGAZZINO"
                            'inserisce 
                            Dim esito As Boolean = InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Testo, TipoNotaRigaOrdineContoLavoro.Automatica1, False)
                            If Not esito Then
                                Throw New Exception("er_InserisciNotaRigaOrdine")
                            End If
                            Testo = "Ordine per il MAGAZZINO da " & Login.DescrizioneUtente & " il " & Date.Now.ToString("dd/MM/yyyy")
                            'inserisce 
                            esito = InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Testo, TipoNotaRigaOrdineContoLavoro.Automatica2, False)
                            If Not esito Then
                                Throw New Exception("er_InserisciNotaRigaOrdine")
                            End If
                        End If
                    End If
                End If

                ' Product notes are copied independently of the reservation notes, so one row can
                ' receive both sets.
                If InserisciNoteAutomaticheProdotto Then
                    Dim f As New FunzioniProdotti(Login)
                    ' Notes are requested from FunzioniProdotti.RecuperaNote in TextBox return
                    ' mode, and each element is then read as a FunzioniCommenti.Nota.
                    Dim ArrNote As ArrayList = f.RecuperaNote(DBdata, DBdataTran, Prodotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    For Each n As FunzioniCommenti.Nota In ArrNote
                        ' Only notes whose TIPIDOCUMENTO field is non-blank and contains
                        ' "ORDINECONTOLAVORO" are copied. IndexOf is case-sensitive, so the marker
                        ' must appear in upper case.
                        If (n.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso Not n.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINECONTOLAVORO") = -1 Then
                            ' A note with no language applies to every language; otherwise its
                            ' LINGUA must equal Login.Lingua, ignoring case.
                            If (n.CampiCodice("LINGUA") & "").trim = "" OrElse (n.CampiCodice("LINGUA") & "").trim.ToLower = Login.Lingua.ToLower Then
                                ' Copied product notes use n.pa as the text, are marked
                                ' RiportataDalProdotto, and, unlike the automatic notes, pass True
                                ' as RiportaNotaSuOrdine.
                                Dim esito As Boolean = InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, n.pa, TipoNotaRigaOrdineContoLavoro.RiportataDalProdotto, True)
                                If Not esito Then
                                    Throw New Exception("er_InserisciNotaRigaInTransito")
                                End If
                            End If
                        End If
                    Next n
                End If
            End If

            ' The returned key is the one allocated by _Dati, and the wrapper treats any positive
            ' value as success.
            Return Chiave
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' Returning -1 does not undo what this overload has already written; undoing is left
            ' to whoever owns the transaction.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs the INSERT for one dt_ordter_tran row inside the caller's transaction.
    ''' Returns the key it allocated, or -1 on any error.
    ''' </summary>
    Private Function InserisciRigaOrdineContoLavoroInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceFornitore As String _
                                            , ByVal DataConsegnaRichiesta As Integer _
                                            , ByVal DataConsegnaConfermata As Integer _
                                            , ByVal Prodotto As String _
                                            , ByVal UnitaMisura As String _
                                            , ByVal Quantita As Double _
                                            , ByVal Prezzo As Double _
                                            , ByVal Sconto1 As Double _
                                            , ByVal Sconto2 As Double _
                                            , ByVal Sconto3 As Double _
                                            , ByVal Sconto4 As Double _
                                            , ByVal Sconto5 As Double _
                                            , ByVal Sconto6 As Double _
                                            , ByVal Sconto7 As Double _
                                            , ByVal Sconto8 As Double _
                                            , ByVal Sconto9 As Double _
                                            , ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo _
                                            , ByVal Valuta As String _
                                            , ByVal Riferimenti As String _
                                            , ByVal DataRiferimenti As Integer _
                                            , ByVal CodiceCommessa As String _
                                            , ByVal CreaComponenteInCommessa As Boolean _
                                            , ByVal VoceDiCosto As String _
                                            , ByVal ChiaveStazione As Integer _
                                            , ByVal LineaProduzione As String _
                                            , ByVal ChiaveOrdineProduzione As Integer _
                                            , ByVal ChiaveFaseProduzione As Integer _
                                        , ByVal FaseLavorazione As String _
                                         , ByVal DescProdotto As String _
                                         , ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo _
                                         , ByVal Magazzino As String _
                                            , ByVal MagazzinoImpegnoComponenti As String _
                                            , ByVal ChiaveRigaDDTTriangolazione As Integer _
                                            , ByVal CodiceIVA As String _
                                            , ByVal CentroDiCosto As String) As Integer
        Try
            Dim SQLStr As String
            Dim SQLCmd As OdbcCommand
            'ottiene la nuova chiave

            Dim NuovaChiave As Integer = 1
            ' The new key is the current highest CHIAVE plus one, read inside the same transaction
            ' as the insert.
            SQLStr = "SELECT MAX(CHIAVE) FROM dt_ordter_tran"
            SQLCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            ' MAX over an empty table gives a database NULL, and concatenating it with "" yields
            ' an empty string, so the key keeps its starting value of 1.
            Dim ChiaveMax As String = SQLCmd.ExecuteScalar() & ""
            ' For example, with existing keys 1, 7 and 41, ChiaveMax is "41" and the new row gets
            ' key 42.
            If ChiaveMax <> "" Then
                NuovaChiave = Integer.Parse(ChiaveMax) + 1
            End If

            Dim PRD As New FunzioniProdotti.Prodotto
            Dim fp As New FunzioniProdotti(Login)
            PRD = fp.PrelevaProdotto(DBdata, DBdataTran, Prodotto, False, False)

            ' External-processing rows (LavorazioneEsterna and MIxOperazioniEsterne) are stored
            ' with quantity 1, whatever the caller passed.
            If TipoRiga = TipoRigaCicloAttivo.LavorazioneEsterna OrElse TipoRiga = TipoRigaCicloAttivo.MIxOperazioniEsterne Then
                Quantita = 1
            End If
            'inserisce
            SQLStr = "INSERT INTO dt_ordter_tran (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICEFORNITORE,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,DATACREAZIONERIGA,CODICEPRODOTTO,UM,QUANTITA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,PREZZODADEFINIRE,VALUTA,RIFERIMENTI,DATARIFERIMENTI,CODICECOMMESSA,CREACOMPONENTEINCOMMESSA,VOCEDICOSTO,CHIAVESTAZIONE,LINEAPRODUZIONE,ANNOCONSEGNA,SETTIMANACONSEGNA,CHIAVEORDINEPRODUZIONE,CHIAVEFASEPRODUZIONE,FASELAVORAZIONE,DESCPRODOTTO,TIPORIGA,MAGAZZINO,MAGAZZINOIMPEGNOCOMPONENTI,CHIAVERIGADDTTRIANGOLAZIONE,CODICEIVA,CENTRODICOSTO)"
            ' The staging row is created unlocked, with INUSE 0, empty USERINUSE and PRGINUSE, and
            ' an empty STATO.
            SQLStr += " VALUES(0,'','',"
            SQLStr += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLStr += "'" & Me.Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Upper) & "','',"
            ' Integer values are appended with & and need no quoting or locale handling.
            SQLStr += NuovaChiave & ","
            SQLStr += "'" & Me.Utility.ValidateString(CodiceFornitore, TelnoVan.TelnoVan.MatchType.Upper) & "',"
            SQLStr += DataConsegnaRichiesta & ","
            SQLStr += DataConsegnaConfermata & ","
            ' The creation date is stored as an eight-digit yyyyMMdd number taken from the
            ' application's clock at insert time.
            SQLStr += Date.Now.ToString("yyyyMMdd") & ","
            SQLStr += "'" & Me.Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.Upper) & "',"
            SQLStr += "'" & Me.Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.Upper) & "',"
            ' Each decimal is rounded to six places and any comma becomes a dot, so the literal
            ' stays valid SQL under a culture with a decimal comma. For example, 1.23456789
            ' formats as "1,234568" in such a culture and is written as 1.234568.
            SQLStr += Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            SQLStr += Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            ' The enum is concatenated as its underlying number, so PREZZODADEFINIRE stores the
            ' numeric code of the price confirmation state. TIPORIGA below is written the same
            ' way.
            SQLStr += ConfermaPrz & ","
            SQLStr += "'" & Me.Utility.ValidateString(Valuta & "", TelnoVan.TelnoVan.MatchType.Upper) & "',"
            SQLStr += "'" & Me.Utility.ValidateString(Riferimenti, TelnoVan.TelnoVan.MatchType.Upper) & "',"
            SQLStr += DataRiferimenti & ","
            SQLStr += "'" & Me.Utility.ValidateString(CodiceCommessa & "", TelnoVan.TelnoVan.MatchType.Upper) & "',"
            ' The flag is stored as the text 'true' or 'false', not as a number.
            SQLStr += "'" & CreaComponenteInCommessa.ToString.ToLower & "',"
            SQLStr += "'" & Me.Utility.ValidateString(VoceDiCosto & "", TelnoVan.TelnoVan.MatchType.Upper) & "',"
            ' LineaProduzione is escaped only by doubling single quotes instead of going through
            ' ValidateString, so it keeps its original case. FaseLavorazione, Magazzino and
            ' MagazzinoImpegnoComponenti below are handled the same way.
            SQLStr += ChiaveStazione & ",'" & (LineaProduzione & "").Replace("'", "''") & "',"
            ' Delivery year and week are derived only when the requested date passes
            ' Utility.IsDate; otherwise both columns are 0.
            If Me.Utility.IsDate(DataConsegnaRichiesta) Then
                ' The year is the first four characters of the number, which matches a yyyyMMdd
                ' value. The week comes from Utility.WeekOfYear on the same value.
                SQLStr += DataConsegnaRichiesta.ToString.Substring(0, 4) & ","
                SQLStr += Me.Utility.WeekOfYear(DataConsegnaRichiesta) & ","
            Else
                SQLStr += "0,0,"
            End If
            SQLStr += ChiaveOrdineProduzione & ","
            SQLStr += ChiaveFaseProduzione & ","
            SQLStr += "'" & (FaseLavorazione & "").Replace("'", "''") & "',"
            SQLStr += "'" & Me.Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.Upper) & "',"
            SQLStr += TipoRiga & ","
            SQLStr += "'" & (Magazzino & "").Replace("'", "''") & "',"
            SQLStr += "'" & (MagazzinoImpegnoComponenti & "").Replace("'", "''") & "',"
            SQLStr += ChiaveRigaDDTTriangolazione & ","
            SQLStr += "'" & Me.Utility.ValidateString(CodiceIVA, TelnoVan.TelnoVan.MatchType.Upper) & "',"
            SQLStr += "'" & Me.Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.Upper) & "')"

            SQLCmd = New OdbcCommand(SQLStr, DBdata, DBdataTran)
            Dim NumRecord As Integer = SQLCmd.ExecuteNonQuery()
            ' An insert that reports anything but one row counts as a failure and reaches the -1
            ' return.
            If NumRecord <> 1 Then
                Throw New Exception("er_InserisciRigaOrdineContoLavoroInTransito_Dati")
            End If
            ' The key is returned only after the insert has succeeded, and callers use it to
            ' attach notes to the row.
            Return NuovaChiave
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates one staging row, identified by ChiaveRiga, in its own transaction by delegating to
    ''' the overload that takes a connection and transaction. HashNuoveRichieste is passed through
    ''' unchanged.
    ''' </summary>
    Public Function ModificaRigaOrdineContoLavoroInTransito(ByVal ChiaveRiga As Integer, _
                                    ByVal DataConsegnaRichiesta As Integer, _
                                    ByVal Quantita As Double, _
                                     ByVal UnitaMisura As String, _
                                     ByVal Prezzo As Double, _
                                  ByVal Sconto1 As Double, _
                                ByVal Sconto2 As Double, _
                                ByVal Sconto3 As Double, _
                                ByVal Sconto4 As Double, _
                                ByVal Sconto5 As Double, _
                                ByVal Sconto6 As Double, _
                                ByVal Sconto7 As Double, _
                                ByVal Sconto8 As Double, _
                                ByVal Sconto9 As Double, _
                                    ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                                    ByVal Riferimenti As String, _
                                    ByVal DataRiferimenti As Integer, HashNuoveRichieste As Hashtable, _
                                    ByVal FaseLavorazione As String, _
                                         ByVal DescProdotto As String, _
                                         ByVal VoceDiCosto As String, _
                                         ByVal Magazzino As String, _
                                                ByVal CodiceIVA As String, _
                                                ByVal CentroDiCosto As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The transactional overload receives the same values in the same order, with the
            ' connection and transaction added in front.
            Dim esito As Boolean = ModificaRigaOrdineContoLavoroInTransito(DBData, DBDataTran, ChiaveRiga _
                                                                           , DataConsegnaRichiesta _
                                                                           , Quantita _
                                                                           , UnitaMisura _
                                                                           , Prezzo _
                                                                           , Sconto1 _
                                                                           , Sconto2 _
                                                                           , Sconto3 _
                                                                           , Sconto4 _
                                                                           , Sconto5 _
                                                                           , Sconto6 _
                                                                           , Sconto7 _
                                                                           , Sconto8 _
                                                                           , Sconto9 _
                                                                           , ConfermaPrz _
                                                                           , Riferimenti _
                                                                           , DataRiferimenti, HashNuoveRichieste, FaseLavorazione, DescProdotto, VoceDiCosto, Magazzino, CodiceIVA, CentroDiCosto)
            ' A False result becomes an exception, so the rollback path undoes any partial update.
            If Not esito Then
                Throw New Exception("er_ModificaRigaOrdineContoLavoroInTransito")
            End If

            DBDataTran.Commit()
            DBData.Close()
            ' esito is always True at this point, because a False result was already sent to the
            ' exception path.
            Return esito
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region
End Class
