' Keeps the medical-visit catalogue in an_hr_vismed and the visits recorded for employees in
' dt_hr_dip_vismed, with insert, update, cancel and restore flags, delete and read operations.
' Cancel, restore, delete and the deletability check each have a public overload that opens its
' own connection from Login.DBAziendaString, starts a transaction, calls the overload taking an
' existing connection and transaction, then commits or rolls back. Callers already inside a
' transaction use the second form directly, so several writes commit together. The read methods
' also have a wrapper that opens a connection, but they pass no transaction on. Session values
' from Login (session ID, user, program, company) are written into audit columns and are also used
' to read back new keys. Every method catches its own exceptions, logs them through
' Utility.LogRecord with the current user and signals failure through its return value (-1, False,
' Errore, 0 or Nothing) instead of rethrowing.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniHR

Partial Public Class FunzioniHR


#Region "Anagrafica Visita Medica"

    ''' <summary>
    ''' Adds one catalogue entry inside the caller's transaction and returns its new CHIAVE, or -1
    ''' after logging if the insert or the key lookup fails; the caller must commit or roll back.
    ''' </summary>
    Public Function InserisciAnagraficaVisitaMedica(ByRef DBdata As OdbcConnection, _
                                                     ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal Oggetto As String, _
                                                     ByVal Medico As Integer, _
                                                     ByVal Validita As Integer, _
                                                     ByVal TipoValidita As TipoPeriodo, _
                                                     ByVal Note As String) As Integer

        Try
            'Preparo il comando
            Dim strSQL As String = "INSERT INTO an_hr_vismed"
            ' The VALUES list below must stay aligned with these fourteen columns: INUSE is
            ' written as 0, PRGINUSE and STATO as empty text, PWDATA as the server time, and the ?
            ' markers take, in order, session ID, user, program, company, subject and note.
            strSQL += " (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, OGGETTO, " & _
                                    "MEDICO, PERIODOVALIDITA, TIPOPERIODOVALIDITA, NOTE) VALUES "
            strSQL += " (0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' The key is computed inside the same statement as one more than the current maximum,
            ' or 1 when the table is empty; with keys 1, 2 and 7 present the new row gets 8.
            strSQL += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_hr_vismed AS NEWK),"
            strSQL += " ?,"
            ' Doctor, validity length and validity type are numbers written straight into the
            ' statement text; the enum TipoValidita is written as its underlying number.
            strSQL += " " & Medico & ","
            strSQL += " " & Validita & ","
            strSQL += " " & TipoValidita & ","
            strSQL += " ?"
            strSQL += ");"

            'Lo eseguo
            Dim O As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC binds ? markers by position, not by the names given here, so these AddWithValue
            ' calls must keep the order of the markers in strSQL; adding a new ? means adding its
            ' parameter at the matching place in this sequence.
            O.Parameters.AddWithValue("@USERINUSE", Login.SessionID)
            O.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            O.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            O.Parameters.AddWithValue("@DITTA", Login.Azienda)
            ' Appending an empty string turns a Nothing subject into empty text before trimming,
            ' so Trim has a string to work on.
            O.Parameters.AddWithValue("@OGGETTO", (Oggetto & "").Trim)
            ' The note arrives percent-encoded and is decoded before storage, so %20 is stored as
            ' a space; a Nothing note makes UnescapeDataString throw, which ends in -1.
            O.Parameters.AddWithValue("@NOTE", Uri.UnescapeDataString(Note))
            ' Any affected-row count other than one is treated as a failure.
            If O.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAnagraficaVisitaMedica")

            'Recupero l'ID
            Dim ChiaveVisita As Integer = 0
            ' The new key is read back as the highest CHIAVE carrying this session's ID; the query
            ' runs on the same transaction, so it sees the row just inserted.
            strSQL = "SELECT MAX(CHIAVE) FROM an_hr_vismed WHERE USERINUSE = ?"
            O = New OdbcCommand(strSQL, DBdata, DBdataTran)
            O.Parameters.AddWithValue("@USERINUSE", Login.SessionID)
            ChiaveVisita = CType(O.ExecuteScalar, Integer)

            'Restituisco il valore
            Return ChiaveVisita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers recognise failure by -1, since a successful insert yields a key of at least
            ' 1.
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Rewrites subject, doctor, validity and note of the catalogue entry with key ChiaveVisita and
    ''' refreshes PWDATA; the session and company columns set at insert are left as they were.
    ''' Returns False after logging unless exactly one row changed.
    ''' </summary>
    Public Function ModificaAnagraficaVisitaMedica(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal ChiaveVisita As Integer, _
                                                    ByVal Oggetto As String, _
                                                    ByVal Medico As Integer, _
                                                    ByVal Validita As Integer, _
                                                    ByVal TipoValidita As TipoPeriodo, _
                                                    ByVal Note As String) As Boolean

        Try
            'Aggiorno i dati
            Dim strSQL As String = "UPDATE an_hr_vismed SET"
            strSQL += " PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " OGGETTO=?,"
            strSQL += " MEDICO=" & Medico & ","
            strSQL += " PERIODOVALIDITA=" & Validita & ","
            strSQL += " TIPOPERIODOVALIDITA=" & TipoValidita & ","
            strSQL += " NOTE=?"
            strSQL += " WHERE CHIAVE=" & ChiaveVisita
            Dim O As New OdbcCommand(strSQL, DBdata, DBdataTran)
            O.Parameters.AddWithValue("@OGGETTO", (Oggetto & "").Trim)
            ' As on insert, the subject is trimmed and the note percent-decoded; the two ? markers
            ' are bound in the order OGGETTO then NOTE.
            O.Parameters.AddWithValue("@NOTE", Uri.UnescapeDataString(Note))
            If O.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaAnagraficaVisitaMedica_" & ChiaveVisita)

            'Restituisco il valore
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#Region "Annulla"

    ''' <summary>
    ''' Opens its own connection and transaction, marks the entry cancelled through the
    ''' transactional overload and commits; any failure is logged, the transaction rolled back and
    ''' False returned.
    ''' </summary>
    Public Function AnnullaAnagraficaVisitaMedica(ByVal Chiave As Integer) As Boolean
        'Apertura connessioni
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'Connessione al db dati
            'Apertura delle connessioni e delle transazioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not AnnullaAnagraficaVisitaMedica(DBData, DBDataTran, Chiave) Then Throw New Exception("er_AnnullaAnagraficaVisitaMedica_" & Chiave)
            'Commit della transazione
            DBDataTran.Commit()
            'Restituisco il valore
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and in that case the
            ' rollback is skipped.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' The state check lets this run even after the success path has already closed the
            ' connection.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets STATO to 'A' on the row with the given key through Utility.SetFlag and succeeds only
    ''' when that call reports exactly one row.
    ''' </summary>
    Public Function AnnullaAnagraficaVisitaMedica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim WhereStringCollectionStruttura As New Specialized.StringCollection
            WhereStringCollectionStruttura.Add("CHIAVE=" & Chiave)

            If Not Utility.SetFlag(DBData, DBDataTran, "an_hr_vismed", "A", "STATO", WhereStringCollectionStruttura) = 1 Then Throw New Exception("er_AnnullaAnagraficaVisitaMedica_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Ripristina"

    ''' <summary>
    ''' Uses the same connection and transaction handling as the cancel wrapper, but runs the
    ''' restore instead.
    ''' </summary>
    Public Function RipristinaAnagraficaVisitaMedica(ByVal Chiave As Integer) As Boolean
        'Apertura connessioni
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'Connessione al db dati
            'Apertura delle connessioni e delle transazioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not RipristinaAnagraficaVisitaMedica(DBData, DBDataTran, Chiave) Then Throw New Exception("er_RipristinaAnagraficaVisitaMedica_" & Chiave)
            'Commit della transazione
            DBDataTran.Commit()
            'Restituisco il valore
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RipristinaAnagraficaVisitaMedica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim WhereStringCollectionStruttura As New Specialized.StringCollection
            WhereStringCollectionStruttura.Add("CHIAVE=" & Chiave)

            ' Empty text is the STATO value that new rows are inserted with, so this returns the
            ' entry to its initial state; exactly one row must be affected.
            If Not Utility.SetFlag(DBData, DBDataTran, "an_hr_vismed", "", "STATO", WhereStringCollectionStruttura) = 1 Then Throw New Exception("er_RipristinaAnagraficaVisitaMedica_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Elimina"

    ''' <summary>
    ''' Wraps the transactional delete so that removing the entry and its notices either commit
    ''' together or are all rolled back.
    ''' </summary>
    Public Function EliminaAnagraficaVisitaMedica(ByVal Chiave As Integer) As Boolean
        'Apertura connessioni
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'Connessione al db dati
            'Apertura delle connessioni e delle transazioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaAnagraficaVisitaMedica(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaAnagraficaVisitaMedica_" & Chiave)
            'Commit della transazione
            DBDataTran.Commit()
            'Restituisco il valore
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the catalogue entry, then each notice that RecuperaListaAvvisiAnagraficaVisita
    ''' returns for the same key. It does not look for visits that use the entry;
    ''' AnagraficaVisitaMedicaEliminabile reports those.
    ''' </summary>
    Public Function EliminaAnagraficaVisitaMedica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            'Se tutto ok, elimino
            Dim WhereStringCollection As New Specialized.StringCollection
            WhereStringCollection.Add("CHIAVE = " & Chiave)
            ' More than one deleted row, or the error value -1, counts as failure. A key that
            ' matches nothing still goes on to the warnings and returns True.
            Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "an_hr_vismed", WhereStringCollection, True)
            If Righe > 1 OrElse Righe < 0 Then Throw New Exception("er_EliminaAnagraficaVisitaMedica_" & Chiave)

            Dim ListaAvvisi As List(Of AvvisoAnagraficaVisita) = RecuperaListaAvvisiAnagraficaVisita(DBData, DBDataTran, Chiave)
            ' The first notice that fails to delete stops the loop and returns False. Through the
            ' wrapper this also rolls back the entry delete, but a caller passing its own
            ' transaction must roll back itself.
            For Each Avviso In ListaAvvisi
                If Not EliminaAvvisoAnagraficaVisita(DBData, DBDataTran, Avviso.Chiave) Then Throw New Exception("er_EliminaAvvisoAnagraficaVisita_" & Avviso.Chiave)
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks deletability in its own transaction. An Errore result from the inner check is turned
    ''' into an exception so the transaction is rolled back, while OK and KO are committed and
    ''' returned as they are.
    ''' </summary>
    Public Function AnagraficaVisitaMedicaEliminabile(ByVal Chiave As Integer) As TelnoVan.TelnoVan.stResult
        'Apertura connessioni
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'Connessione al db dati
            'Apertura delle connessioni e delle transazioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Risultato As TelnoVan.TelnoVan.stResult = AnagraficaVisitaMedicaEliminabile(DBData, DBDataTran, Chiave)
            If Risultato = TelnoVan.TelnoVan.stResult.Errore Then Throw New Exception("er_AnagraficaVisitaMedicaEliminabile_" & Chiave)
            'Commit della transazione
            DBDataTran.Commit()
            'Restituisco il valore
            DBData.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts visits in dt_hr_dip_vismed that reference the entry for the current company or for no
    ''' company. It returns OK when there are none, KO when at least one exists, and Errore for a
    ''' key of zero or less or for any failure; for example, two visits using key 5 give a count of
    ''' 2 and KO.
    ''' </summary>
    Public Function AnagraficaVisitaMedicaEliminabile(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As TelnoVan.TelnoVan.stResult

        Try
            'Controllo la chiave di input
            If Chiave <= 0 Then Throw New Exception("er_ChiaveVisitaInput")
            'Eseguo query di controllo
            Dim StrSQL As String = "SELECT COUNT(*) FROM dt_hr_dip_vismed WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?)"
            StrSQL += " AND CHIAVEANAGRAFICA = " & Chiave
            Dim Cmd As New OdbcCommand(StrSQL, DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Dim Righe As Integer = CType(Cmd.ExecuteScalar, Integer)
            If Righe = 0 Then Return TelnoVan.TelnoVan.stResult.OK
            Return TelnoVan.TelnoVan.stResult.KO

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try

    End Function

#End Region

#Region "Recupero le informazioni"

    ''' <summary>
    ''' Builds a VisitaMedica from the row the enumerator is currently on, converting each column by
    ''' name; the caller must have called MoveNext first. If any column is missing or fails
    ''' conversion, the error is logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaVisitaMedica(ByVal RigheDati As IEnumerator) As VisitaMedica
        Try
            Dim Struttura As New VisitaMedica With {
            .Inuse = CBool(RigheDati.Current("INUSE")),
            .UserInuse = CStr(RigheDati.Current("USERINUSE")),
            .PrgInuse = CStr(RigheDati.Current("PRGINUSE")),
            .PWData = CDate(RigheDati.Current("PWDATA")),
            .PWUtente = CStr(RigheDati.Current("PWUTENTE")),
            .PWProgramma = CStr(RigheDati.Current("PWPROGRAMMA")),
            .Stato = CStr(RigheDati.Current("STATO")),
            .Ditta = CStr(RigheDati.Current("DITTA")),
            .Chiave = CInt(RigheDati.Current("CHIAVE")),
            .CodiceDipendente = CStr(RigheDati.Current("CODDIPENDENTE")),
            .ChiaveAnagrafica = CInt(RigheDati.Current("CHIAVEANAGRAFICA")),
            .OggettoVisita = CStr(RigheDati.Current("OGGETTOVISITA")),
            .Medico = CStr(RigheDati.Current("MEDICO")),
            .DataOra = CDate(RigheDati.Current("DATAORA")),
            .Completato = CBool(RigheDati.Current("COMPLETATO")),
            .PeriodoValidita = CInt(RigheDati.Current("PERIODOVALIDITA")),
            .TipoPeriodoValidita = CType(RigheDati.Current("TIPOPERIODOVALIDITA"), TipoPeriodo),
            .Esito = CStr(RigheDati.Current("ESITO")),
            .Note = CStr(RigheDati.Current("NOTE")),
            .ChiaveCertificato = CInt(RigheDati.Current("KDOCCERTIFICATO"))
            }
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Visita Medica"

    ''' <summary>
    ''' Reads one visit by key over its own connection; no transaction is opened, and the Nothing
    ''' transaction is passed on to the query.
    ''' </summary>
    Public Function RecuperaVisitaMedica(ByVal Chiave As Integer) As VisitaMedica
        'Apertura connessioni
        Dim DBData As New OdbcConnection
        Try
            'Connessione al db dati
            'Apertura delle connessioni e delle transazioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As VisitaMedica
            Dim DBDataTran As OdbcTransaction = Nothing
            Risultato = RecuperaVisitaMedica(DBData, DBDataTran, Chiave)
            'Restituisco il valore
            DBData.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaVisitaMedica(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As VisitaMedica
        Try
            Return RecuperaVisitaMedica(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the visit with the given key for the current company or from shared rows. If no row
    ''' matches, the result is a new empty VisitaMedica rather than Nothing; if several rows
    ''' matched, the last one read would win. Nothing means the query or the row conversion failed.
    ''' </summary>
    Public Function RecuperaVisitaMedica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As VisitaMedica
        Try
            ' Single quotes in the company code are doubled, so a code like O'B becomes O''B
            ' inside the literal.
            Dim strSQL As String = "SELECT * FROM dt_hr_dip_vismed WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "')"
            strSQL = strSQL & " AND CHIAVE=" & Chiave

            'Effettuo la query
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strSQL)

            'Leggo le informazioni
            Dim Struttura As New VisitaMedica
            While RigheDati.MoveNext
                Struttura = RiempiStrutturaVisitaMedica(RigheDati)
            End While

            'Restituisco il valore
            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Lists visits over its own connection, filtered by employee codes and catalogue key.
    ''' </summary>
    Public Function RecuperaListaVisiteDipendente(ByVal Dipendente As String, ByVal Anagrafica As Integer) As List(Of VisitaMedica)
        'Apertura connessioni
        Dim DBData As New OdbcConnection
        Try
            'Connessione al db dati
            'Apertura delle connessioni e delle transazioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As List(Of VisitaMedica)
            Dim DBDataTran As OdbcTransaction = Nothing
            Risultato = RecuperaListaVisiteDipendente(DBData, DBDataTran, Dipendente, Anagrafica)
            'Restituisco il valore
            DBData.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaVisiteDipendente(ByRef DBdata As OdbcConnection, ByVal Dipendente As String, ByVal Anagrafica As Integer) As List(Of VisitaMedica)
        Try
            Return RecuperaListaVisiteDipendente(DBdata, Nothing, Dipendente, Anagrafica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the company's visits, newest DATAORA first, optionally limited to some employees and
    ''' to one catalogue entry; an empty list means no matches and Nothing means a failure.
    ''' </summary>
    Public Function RecuperaListaVisiteDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Dipendente As String, ByVal Anagrafica As Integer) As List(Of VisitaMedica)
        Try
            Dim strSQL As String = "SELECT * FROM dt_hr_dip_vismed WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "')"
            ' Dipendente is a comma-separated list of codes: 'A1,B2' becomes CODDIPENDENTE IN
            ' ('A1','B2'). Quotes are doubled before the commas are expanded, and spaces after
            ' commas stay inside the codes. An empty string applies no employee filter.
            If Dipendente <> "" Then strSQL += " AND CODDIPENDENTE IN ('" & Dipendente.Replace("'", "''").Replace(",", "','") & "')"
            ' A catalogue key of zero or less applies no catalogue filter.
            If Anagrafica > 0 Then strSQL += " AND CHIAVEANAGRAFICA = " & Anagrafica
            strSQL += " ORDER BY DATAORA DESC"

            'Effettuo la query
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strSQL)

            'Leggo le informazioni
            Dim StruttureLista As New List(Of VisitaMedica)
            While RigheDati.MoveNext
                ' A row that fails conversion adds Nothing to the list instead of stopping the
                ' read.
                StruttureLista.Add(RiempiStrutturaVisitaMedica(RigheDati))
            End While

            'Restituisco il valore
            Return StruttureLista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records a visit for an employee inside the caller's transaction and returns its new CHIAVE.
    ''' On failure it returns Nothing, which for an Integer result is 0, so callers test for 0 here
    ''' rather than -1.
    ''' </summary>
    Public Function InserisciVisitaMedica(ByRef DBdata As OdbcConnection, _
                                         ByRef DBdataTran As OdbcTransaction, _
                                         ByVal CodiceDipendente As String, _
                                         ByVal ChiaveAnagrafica As Integer, _
                                         ByVal Medico As Integer, _
                                         ByVal OggettoVisita As String, _
                                         ByVal DataOra As Date, _
                                         ByVal Completato As Boolean, _
                                         ByVal PeriodoValidita As Integer, _
                                         ByVal TipoPeriodoValidita As TipoPeriodo, _
                                         ByVal Esito As String, _
                                         ByVal Note As String, _
                                         Optional ByVal ChiaveCertificato As Integer = 0) As Integer

        Try
            'Preparo il comando
            Dim strSQL As String = "INSERT INTO dt_hr_dip_vismed"
            ' The statement names twenty columns. The ? markers take, in order, session ID, user,
            ' program, company, employee code, subject, outcome and note, matching the parameters
            ' added below.
            strSQL += " (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODDIPENDENTE, " & _
                        "CHIAVEANAGRAFICA, OGGETTOVISITA, MEDICO, DATAORA, COMPLETATO, PERIODOVALIDITA, TIPOPERIODOVALIDITA, " & _
                        "ESITO, NOTE, KDOCCERTIFICATO) VALUES "
            strSQL += " (0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' Uses the same MAX+1 key scheme as the catalogue insert, taken from this table's own
            ' keys.
            strSQL += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_hr_dip_vismed AS NEWK),"
            strSQL += " ?,"
            strSQL += " " & ChiaveAnagrafica & ","
            strSQL += " ?,"
            strSQL += " " & Medico & ","
            ' The date is formatted by the ToSQLDateTime extension and wrapped in quotes as a
            ' literal.
            strSQL += " '" & DataOra.ToSQLDateTime & "',"
            strSQL += " " & Utility.Convert_BooleanToInt(Completato) & ","
            strSQL += " " & PeriodoValidita & ","
            strSQL += " " & TipoPeriodoValidita & ","
            strSQL += " ?,"
            strSQL += " ?,"
            ' When no certificate is given, the optional parameter stores 0 in KDOCCERTIFICATO.
            strSQL += " " & ChiaveCertificato
            strSQL += ");"

            'Lo eseguo
            Dim O As New OdbcCommand(strSQL, DBdata, DBdataTran)
            O.Parameters.AddWithValue("@USERINUSE", Login.SessionID)
            O.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            O.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            O.Parameters.AddWithValue("@DITTA", Login.Azienda)
            O.Parameters.AddWithValue("@CODDIPENDENTE", (CodiceDipendente & "").Trim)
            O.Parameters.AddWithValue("@OGGETTOVISITA", (OggettoVisita & "").Trim)
            ' Here the outcome is percent-decoded while the note is only trimmed, so callers must
            ' encode Esito but pass Note as plain text.
            O.Parameters.AddWithValue("@ESITO", Uri.UnescapeDataString(Esito))
            O.Parameters.AddWithValue("@NOTE", (Note & "").Trim)
            If O.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciVisitaMedica_" & ChiaveAnagrafica)

            'Recupero l'ID
            Dim ChiaveDefinizione As Integer = 0
            ' The key is read back by session ID in the same transaction, as for catalogue
            ' entries.
            strSQL = "SELECT MAX(CHIAVE) FROM dt_hr_dip_vismed WHERE USERINUSE = ?"
            O = New OdbcCommand(strSQL, DBdata, DBdataTran)
            O.Parameters.AddWithValue("@USERINUSE", Login.SessionID)
            ChiaveDefinizione = CType(O.ExecuteScalar, Integer)

            'Restituisco il valore
            Return ChiaveDefinizione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#End Region

End Class
