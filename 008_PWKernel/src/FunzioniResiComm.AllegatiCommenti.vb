' Manages the attachments, notes and edit locks of dt_resi_head records over ODBC, and reads
' ComunicazioneResoComm records. Most operations come in pairs. A public wrapper opens a
' connection to the company database, plus the archive database for attachments, and begins
' transactions. It then calls the overload that takes a connection and transaction, and commits on
' True or rolls back on False or an exception. The inner overloads never commit: they log errors
' through Utility.LogRecord and return False or Nothing, so a caller can chain several of them
' inside one transaction. Edit locks carry the session ID and the program name GestioneResiComm,
' and ImpostaModalitaSchedaReso combines lock check, lock and unlock to decide whether a record
' opens for editing or read only.
Partial Public Class FunzioniResiComm

    ''' <summary>
    ''' Funzione che permette la modifica di un allegato senza richiedere la gestione della transazione con i DB
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga dell'Allegato da modificare</param>
    ''' <param name="ChiaveAllegato">Chiave dell'allegato da modificare</param>
    ''' <returns>True: allegato modificato correttamente, False: errore</returns>
    Public Function ModificaAllegato(ByVal Chiave As Integer, _
                                       ByVal ChiaveAllegato As Integer, _
                                       ByVal ChiaveDocumento As Integer, _
                                       ByVal DescrizioneAllegato As String, _
                                       ByVal NumeroDocumento As String, _
                                       ByVal DataDocumento As String, _
                                       ByVal TipoDocumento As String) As Boolean
        ' Each database gets its own connection and transaction, and the inner overload receives
        ' both. They are committed together only after it reports success, so the company and
        ' archive sides change together or not at all.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            'APRO LA CONNESSIONE
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            ' DataDocumento arrives as a String and is converted implicitly to the Integer the
            ' inner overload expects. A non-numeric value throws here, which rolls both
            ' transactions back and returns False. A False result is also turned into an
            ' exception, so the single Catch handles rollback and logging for both failure kinds.
            If Not ModificaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) Then
                Throw New Exception("er_ModificaAllegatoPratica")
            End If
            DBdataTran.Commit()
            ' The reference is cleared right after the company commit. If the archive commit that
            ' follows throws, the Catch then skips the company transaction, already committed, and
            ' rolls back only the archive one.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            ' A transaction is rolled back only if it was started and not yet committed. When Open
            ' fails, both references are still Nothing and no rollback is attempted.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            If Not DBArchivioTran Is Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally closes any connection still open on every exit path, including when
            ' Rollback itself throws.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette la modifica di un allegato senza richiedere la gestione della transazione con i DB
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga dell'Allegato da modificare</param>
    ''' <param name="ChiaveAllegato">Chiave dell'allegato da modificare</param>
    ''' <returns>True: allegato modificato correttamente, False: errore</returns>
    Public Function ModificaAllegato(ByRef DBdata As Odbc.OdbcConnection, _
                                       ByRef DBdataTran As Odbc.OdbcTransaction, _
                                       ByRef DBArchivio As Odbc.OdbcConnection, _
                                       ByRef DBArchivioTran As Odbc.OdbcTransaction, _
                                       ByVal Chiave As Integer, _
                                       ByVal ChiaveAllegato As Integer, _
                                       ByVal ChiaveDocumento As Integer, _
                                       ByVal DescrizioneAllegato As String, _
                                       ByVal NumeroDocumento As String, _
                                       ByVal DataDocumento As Integer, _
                                       ByVal TipoDocumento As String) As Boolean
        Try
            ' Only the company connection and transaction are forwarded. The argument order
            ' differs here: ChiaveAllegato comes before Chiave in ModificaRigaAllegato.
            Return ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates one attachment row in dt_resi_head_all and then the attributes of its archived
    ''' document, both in the caller's transaction. It returns True only if both steps succeed, and
    ''' NumeroDocumento and Data reach only the document attributes, not the row.
    ''' </summary>
    Public Function ModificaRigaAllegato(ByRef DBdata As Odbc.OdbcConnection, _
                                         ByRef DBdataTran As Odbc.OdbcTransaction, _
                                         ByVal ChiaveAllegato As Integer, _
                                         ByVal Chiave As Integer, _
                                         ByVal ChiaveDocumento As Integer, _
                                         ByVal Descrizione As String, _
                                         ByVal Tipo As String, _
                                         ByVal Numero As String, _
                                         ByVal Data As Integer) As Boolean
        Try
            'RICHIAMO A FUNZIONIDOCUMENTALE PER IL RECUPERO DEL NOME FILE SU MASTERARCHIVISTCO()
            Dim FunzioniDoc As New FunzioniDocumentale(Login)
            ' The document properties are read before anything is written, so a missing source
            ' document stops the method with no row changed. A Codice of zero or less means
            ' ChiaveDocumento found no document.
            Dim DocProperty As FunzioniDocumentale.DocumentProperty = FunzioniDoc.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            If DocProperty.Codice <= 0 Then
                Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            End If
            'FACCIO L'UPDATE DI TUTTI I CAMPI
            Dim SQL As String = "UPDATE dt_resi_head_all SET"
            'SETTO I CAMPI DI AUDIT
            SQL = SQL & " PWDATA=CURRENT_TIMESTAMP,"
            ' PWDATA takes the database server's clock, while the user and program name come from
            ' the login as parameters.
            SQL = SQL & " PWUTENTE=?,"
            SQL = SQL & " PWPROGRAMMA=?,"
            SQL = SQL & " DESCRIZIONE=?,"
            SQL = SQL & " TIPODOCUMENTO=?"
            ' ChiaveAllegato is an Integer, so its text in the WHERE clause is only digits and an
            ' optional sign.
            SQL = SQL & " WHERE CHIAVE = " & ChiaveAllegato
            ' ODBC binds parameters by position, not by name. The four values added below must
            ' stay in the same order as the ? markers above: user, program, description, type.
            Dim COMMAND As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            ' If(value, "") turns a Nothing login field, description or type into an empty string,
            ' so every marker receives a value.
            COMMAND.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            COMMAND.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            COMMAND.Parameters.AddWithValue("DESCRIZIONE", If(Descrizione, ""))
            COMMAND.Parameters.AddWithValue("TIPODOCUMENTO", If(Tipo, ""))
            ' Exactly one row must change. Zero rows (no attachment with that key) or several rows
            ' both raise an error, which the Catch turns into False.
            If COMMAND.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If
            ' The document gets the same description and type just written to the row, plus number
            ' and date. Because the row update has already run, a False result here depends on the
            ' caller rolling back the transaction to undo it.
            If Not FunzioniDoc.ModificaAttributiFile(DBdata, DBdataTran, DocProperty.Codice, Tipo, Numero, Data, Descrizione, DocProperty.EleIntestatario, 0) Then
                Throw New Exception("er_ModificaAttributiFile_" & DocProperty.Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che elimina un allegato senza richiedere la gestione delle transazioni su DB
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga dell'allegato da eliminare</param>
    ''' <param name="EliminaFileArch">Specificare come True per eliminare fisicamente anche il file archiviato</param>
    ''' <returns>True: allegato eliminato correttamente, False: errore</returns>
    Public Function EliminaAllegato(ByVal Chiave As String, ByVal EliminaFileArch As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            'APRO LA CONNESSIONE
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            ' Both transactions are passed because deleting the archived file works on the archive
            ' connection as well as the company one.
            If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave, EliminaFileArch) Then
                Throw New Exception("er_EliminaAllegato")
            End If
            DBdataTran.Commit()
            ' Cleared after commit for the same reason as in ModificaAllegato: a failing archive
            ' commit must not trigger a rollback of the committed company transaction.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            If Not DBArchivioTran Is Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every exit path and closes only connections that are not already closed.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che elimina un allegato senza richiedere la gestione delle transazioni su DB
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga dell'allegato da eliminare</param>
    ''' <param name="EliminaFileArch">Specificare come True per eliminare fisicamente anche il file archiviato</param>
    ''' <returns>True: allegato eliminato correttamente, False: errore</returns>
    Public Function EliminaAllegato(ByRef DBdata As Odbc.OdbcConnection, _
                                       ByRef DBdataTran As Odbc.OdbcTransaction, _
                                       ByRef DBArchivio As Odbc.OdbcConnection, _
                                       ByRef DBArchivioTran As Odbc.OdbcTransaction, _
                                       ByVal Chiave As String, _
                                       ByVal EliminaFileArch As Boolean) As Boolean
        Try
            ' The attachment is read before deletion because its CodiceDocumento is needed after
            ' the row is gone. A Chiave of zero or less in the result means no attachment matched.
            Dim ObjAllegato As FunzioniResiComm.AllegatoReso = RecuperaAllegato(DBdata, DBdataTran, Chiave)
            If ObjAllegato.Chiave <= 0 Then
                Throw New Exception("er_Allegatp_" & Chiave)
            End If
            Dim ObjWhere As New Specialized.StringCollection
            ' Chiave is a String and goes into the filter as written, so it must hold a plain
            ' numeric key for CHIAVE= to match.
            ObjWhere.Add("CHIAVE=" & Chiave)
            ' A result of zero or less from DeleteRecord is treated as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_resi_head_all", ObjWhere, True) <= 0 Then
                Throw New Exception("er_delete_dt_resi_head_all_" & Chiave)
            End If
            ' The file is removed only after the row. A failed file deletion raises an error, and
            ' the caller's rollback restores the row. When EliminaFileArch is False, this method
            ' does nothing on the archive connection.
            If EliminaFileArch Then
                'ELIMINO FISICAMENTE IL FILE
                Dim FunzDoc As New FunzioniDocumentale(Login)
                If Not FunzDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ObjAllegato.CodiceDocumento) Then
                    Throw New Exception("er_EliminaFile")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di prelevare le note
    ''' </summary>
    ''' <param name="ChiaveReso">Chiave della testata del reso</param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione del commento</param>
    Function RecuperaCommenti(ByVal ChiaveReso As Integer, _
                              Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        ' Reading needs no transaction, so this wrapper opens the company connection and passes
        ' Nothing as the transaction.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RetDati As ArrayList = RecuperaCommenti(DBdata, Nothing, ChiaveReso, ModalitaRestituzione)
            'CHIUDO LA CONNESSIONE
            DBdata.Close()
            'RESTITUISCO I DATI
            Return RetDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing, not an empty list, signals an error, so callers must test for Nothing
            ' before iterating.
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di prelevare le note di un reso
    ''' </summary>
    Public Function RecuperaCommenti(ByRef DBdata As Odbc.OdbcConnection, _
                                       ByVal ChiaveReso As Integer, _
                                       Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Try
            ' Uses the caller's connection without a transaction; the caller keeps ownership and
            ' must have opened it beforehand.
            Dim RetDati As ArrayList = RecuperaCommenti(DBdata, Nothing, ChiaveReso, ModalitaRestituzione)
            'RESTITUISCO I DATI
            Return RetDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di prelevare le note di un reso
    ''' </summary>
    Public Function RecuperaCommenti(ByRef DBdata As Odbc.OdbcConnection, _
                                       ByRef DBdataTran As Odbc.OdbcTransaction, _
                                       ByVal ChiaveReso As Integer, _
                                       Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Try
            Dim ObjCommenti As New FunzioniCommenti(Login)
            Dim ObjWhere As New Specialized.StringCollection
            ' The reso key is filtered through Utility.ValidateString with the alphanumeric match
            ' type and compared as quoted text. For key 123 the condition is CHIAVERESO='123'.
            ObjWhere.Add("CHIAVERESO='" & Utility.ValidateString(ChiaveReso, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "'")
            Dim ObjCampi As New Specialized.StringCollection
            ' CHIAVE, DATACREAZIONE and UTENTECREAZIONE are requested as extra fields for every
            ' note returned.
            ObjCampi.Add("CHIAVE")
            ObjCampi.Add("DATACREAZIONE")
            ObjCampi.Add("UTENTECREAZIONE")
            ' ModalitaRestituzione, TextBox unless the caller chooses otherwise, is passed to
            ' PrelevaNote to select the form of the returned notes.
            Return ObjCommenti.PrelevaNote(DBdata, DBdataTran, "dt_resi_head_note", ModalitaRestituzione, ObjWhere, ObjCampi, True, "", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di recuperare un commento
    ''' </summary>
    Function RecuperaCommento(ByVal ChiaveCommento As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Passes Nothing as the transaction, since this read runs on a connection with no
            ' transaction open.
            Dim RetDati As ArrayList = RecuperaCommento(DBdata, Nothing, ChiaveCommento)
            'CHIUDO LA CONNESSIONE
            DBdata.Close()
            'RESTITUISCO I DATI
            Return RetDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di prelevare le note
    ''' </summary>
    Public Function RecuperaCommento(ByRef DBdata As Odbc.OdbcConnection, _
                                       ByVal ChiaveCommento As Integer) As ArrayList
        Try
            ' Same as the wrapper above, but on the caller's already opened connection.
            Dim RetDati As ArrayList = RecuperaCommento(DBdata, Nothing, ChiaveCommento)
            'RESTITUISCO I DATI
            Return RetDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di prelevare le note
    ''' </summary>
    Public Function RecuperaCommento(ByRef DBdata As Odbc.OdbcConnection, _
                                       ByRef DBdataTran As Odbc.OdbcTransaction, _
                                       ByVal ChiaveCommento As Integer) As ArrayList
        Try
            Dim ObjCommenti As New FunzioniCommenti(Login)
            Dim ObjWhere As New Specialized.StringCollection
            ' Selects one note by its own key rather than by reso. Unlike RecuperaCommenti, CHIAVE
            ' is not among the extra fields and the return mode is always TextBox.
            ObjWhere.Add("CHIAVE=" & ChiaveCommento)
            Dim ObjCampi As New Specialized.StringCollection
            ObjCampi.Add("DATACREAZIONE")
            ObjCampi.Add("UTENTECREAZIONE")
            Dim Commenti As ArrayList = ObjCommenti.PrelevaNote(DBdata, DBdataTran, "dt_resi_head_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, ObjWhere, ObjCampi, True, "", "")
            Return Commenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di inserire un nuovo commento
    ''' </summary>
    ''' <param name="Commento">Commento da inserire</param>
    Function InserisciCommento(ByVal ChiaveReso As Integer, ByVal Commento As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Notes live only in the company database, so a single transaction is enough.
            DBdataTran = DBdata.BeginTransaction()
            If Not InserisciCommento(DBdata, DBdataTran, ChiaveReso, Commento) Then
                Throw New Exception("er_InserisciCommento")
            End If
            ' Committed only after InserisciCommento returned True; any False or exception reaches
            ' the rollback in the Catch.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function InserisciCommento(ByRef DBdata As Odbc.OdbcConnection, _
                                        ByRef DBdataTran As Odbc.OdbcTransaction, _
                                        ByVal ChiaveReso As Integer, _
                                        ByVal Commento As String) As Boolean
        Try
            Dim ObjCommenti As New FunzioniCommenti(Login)
            Dim ParNota As New Hashtable
            ' The Hashtable supplies the extra column values of the new row in dt_resi_head_note:
            ' owning reso, author and creation time.
            ParNota.Add("CHIAVERESO", ChiaveReso)
            ParNota.Add("UTENTECREAZIONE", Login.Utente)
            ' The timestamp uses the invariant culture and a 24-hour pattern, so the stored text
            ' does not depend on the server's regional settings. A time of 2:05:09 PM is written
            ' as 14:05:09 after the date part. Date.Now gives the server's local time.
            ParNota.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            ' A result of zero or less from InserisciNuovoCommento is treated as failure.
            If ObjCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_resi_head_note", ParNota, Commento, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di modificare un commento
    ''' </summary>
    Function ModificaCommento(ByVal Chiave As Integer, _
                             ByVal ChiaveReso As Integer, _
                             ByVal Commento As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' Any False from the inner overload becomes an exception, so the transaction is rolled
            ' back.
            If Not ModificaCommento(DBdata, DBdataTran, Chiave, ChiaveReso, Commento) Then
                Throw New Exception("er_ModificaCommento")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di modificare un commento
    ''' </summary>
    Public Function ModificaCommento(ByRef DBdata As Odbc.OdbcConnection, _
                                       ByRef DBdataTran As Odbc.OdbcTransaction, _
                                       ByVal Chiave As Integer, _
                                       ByVal ChiaveReso As Integer, _
                                       ByVal Commento As String) As Boolean
        Try
            Dim ObjCommenti As New FunzioniCommenti(Login)
            ' The note is found by Chiave, converted to text with CStr, in table
            ' dt_resi_head_note.
            If Not ObjCommenti.ModificaCommento(DBdata, DBdataTran, "dt_resi_head_note", CStr(Chiave), Commento, Nothing, False, True) Then
                Throw New Exception("er_ModificaCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di eliminare un commento
    ''' </summary>
    Function EliminaCommento(ByVal ChiaveCommento As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' A False result becomes an exception, so the deletion is rolled back rather than
            ' committed.
            If Not EliminaCommento(DBdata, DBdataTran, ChiaveCommento) Then
                Throw New Exception("er_EliminaCommento")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di eliminare un commento
    ''' </summary>
    Public Function EliminaCommento(ByRef DBdata As Odbc.OdbcConnection, _
                                      ByRef DBdataTran As Odbc.OdbcTransaction, _
                                      ByVal ChiaveCommento As Integer) As Boolean
        Try
            Dim ObjCommenti As New FunzioniCommenti(Login)
            Dim ObjWhere As New Specialized.StringCollection
            ' The deletion targets a single note by its key.
            ObjWhere.Add("CHIAVE=" & ChiaveCommento)
            If Not ObjCommenti.EliminaCommento(DBdata, DBdataTran, "dt_resi_head_note", ObjWhere) Then
                Throw New Exception("er_EliminaCommento")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di bloccare un record su dt_resi_head
    ''' </summary>
    ''' <param name="KReso">Chiave del Reso da bloccare</param>
    ''' <returns>True: record bloccato correttamente, False: errore</returns>
    Function BloccaRecordReso(ByVal KReso As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' Locking runs in its own transaction so the lock row is committed only if
            ' DBRecordLock succeeded.
            If Not BloccaRecordReso(DBdata, DBdataTran, KReso) Then
                Throw New Exception("er_BloccaRecordReso")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di bloccare un record su dt_resi_head
    ''' </summary>
    ''' <param name="KReso">Chiave del Reso da bloccare</param>
    ''' <returns>True: record bloccato correttamente, False: errore</returns>
    Function BloccaRecordReso(ByRef DBdata As Odbc.OdbcConnection, _
                                  ByRef DBdataTran As Odbc.OdbcTransaction, _
                                  ByVal KReso As Integer) As Boolean
        Try
            Dim ObjWhere As New Specialized.StringCollection
            ObjWhere.Add("CHIAVE=" & KReso)
            ' The lock state is read first. If the record is already locked, by this session or by
            ' any other, nothing is written and True is returned.
            Dim ObjRecLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ObjWhere, "dt_resi_head", True)
            If Not ObjRecLock.isLock Then
                ' The lock stores Login.SessionID as owner and GestioneResiComm as program.
                ' SbloccaRecordReso uses these same values to find the locks to release.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_resi_head", ObjWhere, True, Login.SessionID, "GestioneResiComm", True) Then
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
    ''' Funzione che permette di sbloccare tutti i record bloccati da uno specifico utente
    ''' </summary>
    ''' <returns>True: record sbloccati correttamente, False: errore</returns>
    Function SbloccaRecordReso(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' Passes SessionID through unchanged, so the default text keeps its meaning in the
            ' inner overload.
            If Not SbloccaRecordReso(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordReso")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di sbloccare tutti i record bloccati da uno specifico utente
    ''' </summary>
    ''' <returns>True: record sbloccati correttamente, False: errore</returns>
    Function SbloccaRecordReso(ByRef DBdata As Odbc.OdbcConnection, _
                                    ByRef DBdataTran As Odbc.OdbcTransaction, _
                                    ByVal SbloccaInteroLogin As Boolean, _
                                    Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            'SBLOCCA IL RECORD DI DT_RESI_HEAD
            Dim ObjWhere As New Specialized.StringCollection
            ' With SbloccaInteroLogin, every lock whose owner text starts with Login.IDLogin is
            ' released. Otherwise only one owner value is matched.
            If SbloccaInteroLogin Then
                ObjWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' When SessionID still equals its default text, the current Login.SessionID is
                ' used in the filter; any other value is used as given.
                If SessionID = "SessionID" Then
                    ObjWhere.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ObjWhere.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            ' PRGINUSE restricts the release to locks taken by GestioneResiComm, so locks other
            ' programs hold on dt_resi_head rows are left in place.
            ObjWhere.Add("PRGINUSE='GestioneResiComm'")
            ' DBRecordLock is called with False here where BloccaRecordReso passes True. It
            ' applies to every row matching both filter conditions.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_resi_head", ObjWhere, False, "SessionID", "GestioneResiComm", True) Then
                Throw New Exception("er_DBRecordLock")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di Prelevare la ModalitaScheda della schedaResoComm
    ''' </summary>
    ''' <param name="KReso">Chiave del Reso</param>
    ''' <param name="RecordLock">Record di Lock su DB</param>
    ''' <param name="ModalitaDaImpostare">Modalità da Impostare</param>
    Function ImpostaModalitaSchedaReso(ByVal KReso As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' The inner overload catches its own errors, so this commit runs even when it returns
            ' Nothing. Any lock or unlock it made before failing is committed with it.
            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaSchedaReso(DBdata, DBdataTran, KReso, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            DBdata.Close()
            Return ModalitaScheda
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Funzione che permette di Prelevare la ModalitaScheda della schedaResoComm
    ''' </summary>
    ''' <param name="KReso">Chiave del Reso</param>
    ''' <param name="RecordLock">Record di Lock su DB</param>
    ''' <param name="ModalitaDaImpostare">Modalità da Impostare</param>
    Public Function ImpostaModalitaSchedaReso(ByRef DBdata As Odbc.OdbcConnection, _
                                                ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                ByVal KReso As Integer, _
                                                ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                                Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            Dim ObjWhere As New Specialized.StringCollection
            ObjWhere.Add("CHIAVE=" & KReso)
            ' RecordLock is ByRef, so the caller receives the lock state as read here, before any
            ' lock or unlock done below.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ObjWhere, "dt_resi_head", True)
            If RecordLock.isLock Then
                ' A lock held by this session keeps the form editable unless Visualizza is
                ' requested, compared without regard to case. In that case the lock is released
                ' and the form becomes read only; if the release fails, it stays in Modifica.
                If RecordLock.UserCode = Login.SessionID Then
                    'Debbo sbloccare il record
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        If SbloccaRecordReso(DBdata, DBdataTran, False, "SessionID") Then
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    ' A lock held by another session always gives read only, whatever mode was
                    ' requested.
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                'Devo bloccare il record
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If BloccaRecordReso(DBdata, DBdataTran, KReso) Then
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
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one ComunicazioneResoComm from the row the enumerator currently points at, so the
    ''' caller must already have called MoveNext. A DBNull in any of these columns makes its CInt,
    ''' CStr or CDate conversion throw, which is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaComunicazioneResoComm(ByVal RigheDati As IEnumerator(Of DataRow)) As ComunicazioneResoComm
        Try
            Dim ObjComunicazioneReso As New ComunicazioneResoComm
            With ObjComunicazioneReso
                .Chiave = CInt(RigheDati.Current("CHIAVE"))
                .KResoComm = CInt(RigheDati.Current("KRESOCOMM"))
                .CorpoMail = CStr(RigheDati.Current("CORPOMAIL"))
                .Destinatario = CStr(RigheDati.Current("DESTINATARIO"))
                .DataOraInvio = CDate(RigheDati.Current("DATAORAINVIO"))
                ' TIPOLOGIA is read as an integer and cast to the Tipologia enumeration. CType
                ' does not check the value, so a number with no matching member is kept as is.
                .Tipologia = CType(CInt(RigheDati.Current("TIPOLOGIA")), FunzioniResiComm.Tipologia)
                .UtenteCreazione = CStr(RigheDati.Current("UTENTECREAZIONE"))
                .CC = CStr(RigheDati.Current("CC"))
            End With
            Return ObjComunicazioneReso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che permette di ottenere un oggetto Comunicazione Reso Comm
    ''' </summary>
    ''' <param name="Chiave">Chiave della Comunicazione</param>
    Public Function RecuperaObjComunicazioneResoComm(ByVal Chiave As Integer) As ComunicazioneResoComm
        Dim DBdata As New Odbc.OdbcConnection
        ' No transaction is begun for this read, so DBdataTran stays Nothing when passed to the
        ' overload taking connection and transaction.
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            'APRO LA CONNESSIONE
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ObjComunicazioneResoComm As ComunicazioneResoComm = RecuperaObjComunicazioneResoComm(DBdata, DBdataTran, Chiave)
            'CHIUDO LA CONNESSIONE
            DBdata.Close()
            'RESTITUISCO I DATI
            Return ObjComunicazioneResoComm
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing is returned both on error here and whenever the inner call itself returns
            ' Nothing.
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

End Class
