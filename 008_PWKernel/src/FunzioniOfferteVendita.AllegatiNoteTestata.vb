' Reads and writes the attachments and header notes of a sales offer, split into paired overloads.
' The public wrappers open the company database connection, and for attachments also the archive
' connection. They begin a transaction on each, call the overload that takes open connections,
' commit on success and roll back on any exception. The inner overloads work inside the caller's
' transactions, so they can be chained with other writes. An attachment is first stored as a file
' through FunzioniDocumentale and then linked to the offer by a row in dt_offven_all, and deletion
' undoes both. Notes go through FunzioniCommenti on dt_offven_head_note. Errors are logged with
' Utility.LogRecord and reported to the caller as Nothing, False or -1 rather than rethrown.
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan

Imports PWKernel.FunzioniCommon
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniCommenti

Partial Public Class FunzioniOfferteVendita
    
#Region "Allegati"

    ''' <summary>
    ''' Returns one structure per dt_offven_all row for the offer in the current company, built by
    ''' RiempiStrutturaAllegatoOfferta. The list is empty when nothing matches and Nothing on any
    ''' error, so callers must tell the two apart. The connection must already be open; the
    ''' transaction may be Nothing.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As OdbcConnection,
                                     ByRef DBdataTran As OdbcTransaction,
                                     ByVal ChiaveOfferta As Integer,
                                     Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Allegati As New ArrayList
            Dim StrSql As String

            StrSql = "SELECT * FROM dt_offven_all" _
                     & " WHERE DITTA='" & Login.Azienda & "'" _
                     & " AND CHIAVEOFFERTA=" & ChiaveOfferta

            ' The type filter is applied only when the type has visible text: Nothing or "   "
            ' returns every type, while " PDF " adds TIPODOCUMENTO='PDF' after trimming and
            ' escaping.
            If (TipoDocumento Is Nothing OrElse TipoDocumento.Trim = "") = False Then StrSql &= " AND TIPODOCUMENTO='" & Utility.ValidateString(TipoDocumento.Trim, MatchType.Sql) & "'"

            Dim Cmd As OdbcCommand
            ' On a connection with a pending ODBC transaction, a command must be enlisted in it to
            ' run, so the transaction is attached whenever one is passed.
            If DBdataTran Is Nothing Then Cmd = New OdbcCommand(StrSql, DBdata) Else Cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            Dim Dr As OdbcDataReader = Cmd.ExecuteReader

            While Dr.Read
                Allegati.Add(RiempiStrutturaAllegatoOfferta(Dr))
            End While

            ' Closing the reader frees the connection, so the caller can run further commands on
            ' it within the same transaction.
            Dr.Close()

            Return Allegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a complete attachment insert with its own connections, committing both databases only
    ''' if the inner overload succeeds. DataDocumento arrives as text and is converted to Integer
    ''' when passed to the inner overload. A non-numeric value therefore raises inside the Try, and
    ''' both transactions are rolled back.
    ''' </summary>
    Public Function InserisciAllegato(ByVal ChiaveOfferta As Integer,
                                      ByVal DescrizioneAllegato As String,
                                      ByVal NumeroDocumento As String,
                                      ByVal DataDocumento As String,
                                      ByVal TipoDocumento As String,
                                      ByVal OriginalUploadedFile As String,
                                      ByVal FileTemporaneo As String,
                                      ByVal AllegatoDaInviarePerMail As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try

            'Apro una connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The company and archive databases each get their own transaction, because the
            ' document archive writes rows on both connections.
            DBdataTran = DBdata.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            ' The archive transaction is begun before any work starts, so the catch block can roll
            ' back both sides whatever step fails.
            DBArchivioTran = DBArchivio.BeginTransaction()

            'Scrivo il record nel DB
            If Not InserisciAllegato(DBdata,
                                     DBdataTran,
                                     DBArchivio,
                                     DBArchivioTran,
                                     ChiaveOfferta,
                                     DescrizioneAllegato,
                                     NumeroDocumento,
                                     DataDocumento,
                                     TipoDocumento,
                                     OriginalUploadedFile,
                                     FileTemporaneo,
                                     AllegatoDaInviarePerMail) Then Throw New Exception("er_InserisciAllegato")

            ' The company transaction is committed first and then cleared, so that if the archive
            ' commit below throws, the catch block does not try to roll back a transaction that is
            ' already committed. In that case the company-side rows stay written while the archive
            ' side is rolled back.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBArchivio.Close()

            Return True

        Catch ex As Exception
            ' Only transactions still pending are rolled back; the company one is Nothing once
            ' committed.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'Chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function

    ''' <summary>
    ''' Stores an uploaded file in the document archive and links it to the offer, all within the
    ''' caller's transactions. The order is fixed: header lookup, file save, search filters, then
    ''' the dt_offven_all row, because each later step needs a value from an earlier one. Any
    ''' failure throws, is logged and yields False, leaving the rollback to the caller.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As OdbcConnection,
                                      ByRef DBdataTran As OdbcTransaction,
                                      ByRef DBArchivio As OdbcConnection,
                                      ByRef DBArchivioTran As OdbcTransaction,
                                      ByVal ChiaveOfferta As Integer,
                                      ByVal DescrizioneAllegato As String,
                                      ByVal NumeroDocumento As String,
                                      ByVal DataDocumento As Integer,
                                      ByVal TipoDocumento As String,
                                      ByVal OriginalUploadedFile As String,
                                      ByVal FileTemporaneo As String,
                                      ByVal AllegatoDaInviarePerMail As Boolean) As Boolean
        Try
            ' Recupero i dati della testata dell'offerta
            Dim Testata As TestataOffertaVendita = RecuperaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOfferta)

            ' A header key of zero or less means no offer was found for ChiaveOfferta, so nothing
            ' is saved for a missing offer.
            If Testata.Chiave <= 0 Then Throw New Exception("er_TestataOffertaVendita")

            ' A single FunzioniDocumentale instance is used for both the file save and the
            ' search-filter update below.
            Dim FDocumentale As New FunzioniDocumentale(Login)

            ' Aggiungo il file al documentale
            Dim OriginalFile As String = (If(OriginalUploadedFile, ""))
            ' The extension keeps everything from the last dot, dot included, e.g.
            ' "C:\doc\offerta.v2.pdf" gives ".pdf". A name with no dot after the last backslash gets
            ' an empty extension.
            Dim Ext As String = If(OriginalFile.LastIndexOf(".") > OriginalFile.LastIndexOf("\"), OriginalFile.Substring(OriginalFile.LastIndexOf("."), OriginalFile.Length - OriginalFile.LastIndexOf(".")), "")

            ' Keeps the text after the last backslash: "C:\doc\offerta.v2.pdf" becomes
            ' "offerta.v2.pdf". A name with no backslash gives LastIndexOf -1, so the whole string
            ' is kept.
            Dim NomeFileTemp As String = OriginalFile.ToString.Substring(OriginalFile.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives encrypted; the decrypted value is the path handed to
            ' SalvaFile as the file to store.
            Dim PercorsoFileUpload As String = Utility.DecryptData(FileTemporaneo)
            ' The document is tied to the offer through the "OFFERTAVENDITA" context and the offer
            ' key, and is owned by the header's original holder. The extension is passed without
            ' its dot (".pdf" becomes "pdf"). A returned code of 0 means the save failed.
            Dim CodiceDocumento As Long = FDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFileTemp,
                                                                 PercorsoFileUpload, 0, DescrizioneAllegato, (If(TipoDocumento, "")), NumeroDocumento, "OFFERTAVENDITA",
                                                                 ChiaveOfferta, Login.Utente, 0, Ext.Replace(".", ""), DataDocumento, TipoPercorso.PWArchivio, 0, Testata.IntestatarioOriginale, 0)

            If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")

            ' Search filters are set using only the document code and its holder; every other
            ' filter value is passed empty or zero.
            If Not FDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, Testata.IntestatarioOriginale,
                                                            "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' InserisciRigaAllegato returns the new row key or -1, so any value that is not
            ' positive aborts the insert. The Long document code is narrowed to Integer here, and
            ' a code beyond the Integer range throws OverflowException, which is caught below.
            If Not InserisciRigaAllegato(DBdata, DBdataTran, ChiaveOfferta, CodiceDocumento, DescrizioneAllegato, TipoDocumento) > 0 Then Throw New Exception("er_inserisciallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the row linking an offer to an archived document and returns the new row key, or -1 on
    ''' failure. It must run inside a transaction, because both commands below are created with
    ''' DBdataTran.
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection,
                                          ByRef DBdataTran As OdbcTransaction,
                                          ByVal ChiaveOfferta As Integer,
                                          ByVal CodiceDocumento As Integer,
                                          ByVal DescrizioneAllegato As String,
                                          ByVal TipoDocumento As String) As Integer
        Try
            Dim NuovaChiave As Integer = 1
            Dim StrSql As String

            ' The key is taken as the maximum over the whole table plus one, not per company or
            ' per offer.
            StrSql = "SELECT MAX(CHIAVE) FROM dt_offven_all"

            Dim Cmd As New OdbcCommand(StrSql, DBdata, DBdataTran)
            ' On an empty table the scalar is DBNull, and concatenating "" turns it into an empty
            ' string, so the key stays 1. If the maximum is 41, the new key is 42.
            Dim Max As String = CStr(Cmd.ExecuteScalar & "")

            If Max.Trim <> "" Then
                NuovaChiave = Integer.Parse(Max) + 1
            End If

            StrSql = "INSERT INTO dt_offven_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEOFFERTA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            StrSql &= " VALUES(0,'','',"
            ' Audit columns record the server timestamp, the current user and the calling
            ' application tab; the in-use lock fields start cleared.
            StrSql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            StrSql &= "'" & Login.Azienda & "','',"
            StrSql &= NuovaChiave & ","
            StrSql &= ChiaveOfferta & ","
            StrSql &= CodiceDocumento & ","
            ' Nothing description or type values are stored as empty strings, trimmed and escaped
            ' for SQL.
            StrSql &= "'" & Utility.ValidateString((If(DescrizioneAllegato, "")).Trim, MatchType.Sql) & "',"
            StrSql &= "'" & Utility.ValidateString((If(TipoDocumento, "")).Trim, MatchType.Sql) & "')"

            Cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)

            ' Exactly one inserted row is expected; any other count is treated as a failure.
            If Not Cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_inseriscirigaallegato")

            Return NuovaChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs an attachment update with its own company and archive connections, following the same
    ''' open, commit and rollback pattern as the insert wrapper. DataDocumento is text here and is
    ''' converted to Integer when passed to the inner overload.
    ''' </summary>
    Public Function ModificaAllegato(ByVal Chiave As Integer,
                                     ByVal ChiaveAllegato As Integer,
                                     ByVal ChiaveDocumento As Integer,
                                     ByVal DescrizioneAllegato As String,
                                     ByVal NumeroDocumento As String,
                                     ByVal DataDocumento As String,
                                     ByVal TipoDocumento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            'Apro una connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            'Scrivo il record nel DB
            If ModificaAllegato(DBdata,
                                DBdataTran,
                                DBArchivio,
                                DBArchivioTran,
                                Chiave,
                                ChiaveAllegato,
                                ChiaveDocumento,
                                DescrizioneAllegato,
                                NumeroDocumento,
                                DataDocumento,
                                TipoDocumento) = False Then Throw New Exception("er_ModificaAllegatoPratica")

            ' As in the insert wrapper, clearing the committed company transaction stops the catch
            ' block from rolling it back if the archive commit fails.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'Chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function

    ''' <summary>
    ''' Updates an attachment within the caller's transactions by delegating to
    ''' ModificaRigaAllegato, turning a False result into a logged failure.
    ''' </summary>
    Public Function ModificaAllegato(ByRef DBdata As OdbcConnection,
                                     ByRef DBdataTran As OdbcTransaction,
                                     ByRef DBArchivio As OdbcConnection,
                                     ByRef DBArchivioTran As OdbcTransaction,
                                     ByVal Chiave As Integer,
                                     ByVal ChiaveAllegato As Integer,
                                     ByVal ChiaveDocumento As Integer,
                                     ByVal DescrizioneAllegato As String,
                                     ByVal NumeroDocumento As String,
                                     ByVal DataDocumento As Integer,
                                     ByVal TipoDocumento As String) As Boolean
        Try
            ' ModificaRigaAllegato takes ChiaveAllegato before Chiave, which is the reverse of
            ' this method's order. The UPDATE there selects the row by ChiaveAllegato alone.
            If ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato,
                                    TipoDocumento, NumeroDocumento, DataDocumento) = False Then Throw New Exception("er_modificaallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates an attachment's link row and then copies type, number, date and description onto the
    ''' archived document. The document is read first, both to confirm that it exists and to take
    ''' its holder for the attribute update.
    ''' </summary>
    Public Function ModificaRigaAllegato(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         ByVal ChiaveAllegato As Integer,
                                         ByVal Chiave As Integer,
                                         ByVal ChiaveDocumento As Integer,
                                         ByVal Descrizione As String,
                                         ByVal Tipo As String,
                                         ByVal Numero As String,
                                         ByVal Data As Integer) As Boolean
        Try
            Dim StrSql As String

            'Recupero il codice del documento
            Dim FDocumentale As New FunzioniDocumentale(Login)
            ' ProprietaDocumento supplies the document's code and holder; the holder is reused
            ' unchanged in ModificaAttributiFile below.
            Dim DocOrigine As DocumentProperty = FDocumentale.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)

            ' A code of zero or less means the archive has no such document, and the error message
            ' carries the requested key.
            If DocOrigine.Codice <= 0 Then Throw New Exception("er_DocOrigine_" & ChiaveDocumento)

            StrSql = "UPDATE dt_offven_all SET"
            StrSql &= " PWDATA=CURRENT_TIMESTAMP,"
            StrSql &= " PWUTENTE='" & Login.Utente & "',"
            StrSql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Description and type are bound as ODBC "?" placeholders, which are matched by
            ' position, not by name. The AddWithValue calls below must therefore stay in the same
            ' order: DESCRIZIONE first, then TIPODOCUMENTO.
            StrSql &= " DESCRIZIONE=?,"
            StrSql &= " TIPODOCUMENTO=?"
            StrSql &= " WHERE CHIAVE = " & ChiaveAllegato

            Dim Cmd As New OdbcCommand(StrSql, DBdata, DBdataTran)
            ' A Nothing description or type is bound as an empty string, so the columns receive ""
            ' rather than NULL.
            Cmd.Parameters.AddWithValue("DESCRIZIONE", If(Descrizione, ""))
            Cmd.Parameters.AddWithValue("TIPODOCUMENTO", If(Tipo, ""))
            ' Anything other than one updated row, for example 0 when ChiaveAllegato does not
            ' exist, aborts before the archive is touched.
            If Not Cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_modificarigaallegato")

            ' The archive attributes are written after the row update on the same company
            ' transaction. A failure here lets the caller roll back the row update too, so the row
            ' and the document stay in step.
            If Not FDocumentale.ModificaAttributiFile(DBdata,
                                                      DBdataTran,
                                                      DocOrigine.Codice,
                                                      Tipo,
                                                      Numero,
                                                      Data,
                                                      Descrizione,
                                                      DocOrigine.EleIntestatario,
                                                      0) Then
                Throw New Exception("er_ModificaAttributiFile_" & DocOrigine.Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes an attachment and its archived file with its own company and archive connections,
    ''' committing both only if the inner overload succeeds.
    ''' </summary>
    Public Function EliminaAllegato(ByVal Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            'Apro una connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            If EliminaAllegato(DBdata,
                               DBdataTran,
                               DBArchivio,
                               DBArchivioTran,
                               Chiave) = False Then Throw New Exception("er_EliminaAllegato")


            ' The company transaction is committed first and then cleared, so the catch block only
            ' rolls back what is still pending.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'Chiudo la connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function

    ''' <summary>
    ''' Removes an attachment row and then its archived file, within the caller's transactions. The
    ''' row is read before it is deleted, because the document code needed by EliminaFile comes from
    ''' it.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection,
                                    ByRef DBdataTran As OdbcTransaction,
                                    ByRef DBArchivio As OdbcConnection,
                                    ByRef DBArchivioTran As OdbcTransaction,
                                    ByVal Chiave As String) As Boolean
        Try

            Dim ChiaveNumerica As Integer
            ' Integer.TryParse with default styles accepts surrounding spaces, so " 12 " becomes
            ' 12, while "12a" or "" fails at once.
            If Not Integer.TryParse(Chiave, ChiaveNumerica) Then Throw New Exception("er_Allegatp_" & Chiave)

            ' The parsed number is passed back as text, so " 007" reaches RecuperaAllegato as "7".
            Dim Allegato As AllegatoOfferta = RecuperaAllegato(DBdata, DBdataTran, ChiaveNumerica.ToString())

            ' A key of zero or less means no attachment row exists for that key.
            If Allegato.Chiave <= 0 Then Throw New Exception("er_Allegatp_" & Chiave)

            Dim TestataRow As New Specialized.StringCollection
            TestataRow.Add("CHIAVE=" & ChiaveNumerica)
            ' The row is deleted by its CHIAVE alone; a result of zero or less means nothing was
            ' deleted, and the file is then left untouched.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_all", TestataRow, True) <= 0 Then
                Throw New Exception("er_delete_dt_offven_all_" & Chiave)
            End If

            Dim FDocumentale As New FunzioniDocumentale(Login)
            ' The file is removed across both connections, using the document code taken from the
            ' row before it was deleted.
            If Not FDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    'Note
    Public Function RecuperaNoteTestataOffertaVendita(ByVal ChiaveOfferta As Integer,
                                                      Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html,
                                                      Optional ByVal NoteDaRecuperare As NoteDaRecuperare = NoteDaRecuperare.Tutte) As ArrayList
        ' Loads the offer's header notes on a connection of its own, without a transaction. The
        ' result is Nothing on error.
        Dim DBdata As New OdbcConnection

        Try

            'Apro una connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Nothing is passed as the transaction, which is valid because the connection has no
            ' pending transaction.
            Dim Note As ArrayList = RecuperaNoteTestataOffertaVendita(DBdata, Nothing, ChiaveOfferta, ModalitaRestituzione, NoteDaRecuperare)

            'Chiudo la connessione
            DBdata.Close()

            Return Note
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the notes on a connection the caller has already opened, for callers that have no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaNoteTestataOffertaVendita(ByRef DBdata As OdbcConnection,
                                                      ByVal ChiaveOfferta As Integer,
                                                      Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html,
                                                      Optional ByVal NoteDaRecuperare As NoteDaRecuperare = NoteDaRecuperare.Tutte) As ArrayList
        Try
            'Recupero le note
            Return RecuperaNoteTestataOffertaVendita(DBdata, Nothing, ChiaveOfferta, ModalitaRestituzione, NoteDaRecuperare)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the filter and column lists and lets FunzioniCommenti.PrelevaNote read
    ''' dt_offven_head_note, returning notes in the requested format, HTML by default.
    ''' </summary>
    Public Function RecuperaNoteTestataOffertaVendita(ByRef DBdata As OdbcConnection,
                                                      ByRef DBdataTran As OdbcTransaction,
                                                      ByVal ChiaveOfferta As Integer,
                                                      Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html,
                                                      Optional ByVal NoteDaRecuperare As NoteDaRecuperare = NoteDaRecuperare.Tutte) As ArrayList
        Try
            Dim FCommenti As New FunzioniCommenti(Login)

            Dim Condizione As New Specialized.StringCollection
            ' Every query is restricted to the given offer; the note-type condition below is added
            ' on top of it.
            Condizione.Add("CHIAVEOFFERTA=" & ChiaveOfferta)

            ' Normali excludes commercial notes and Commerciali keeps only them. Tutte, the
            ' default, adds no type condition, so every note of the offer is returned. The enum
            ' value is written into the condition as its number.
            Select Case NoteDaRecuperare
                Case NoteDaRecuperare.Normali : Condizione.Add("TIPONOTA<>" & TipoNota.NotaCommerciale)
                Case NoteDaRecuperare.Commerciali : Condizione.Add("TIPONOTA=" & TipoNota.NotaCommerciale)
            End Select

            ' These columns are returned with each note's text, so the single-note reader below
            ' asks for the same list to give matching results.
            Dim Campi As New Specialized.StringCollection
            Campi.Add("CHIAVEOFFERTA")
            Campi.Add("POSIZIONE")
            Campi.Add("OFFERTA")
            Campi.Add("TIPONOTA")
            Campi.Add("ARGOMENTONOTA")
            Campi.Add("DATACREAZIONE")
            Campi.Add("UTENTECREAZIONE")
            Campi.Add("DATASCADENZA")

            'Recupero le note
            Return FCommenti.PrelevaNote(DBdata, DBdataTran, "dt_offven_head_note", ModalitaRestituzione, Condizione, Campi, True, "", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads a single header note by its own key, on a connection of its own without a transaction.
    ''' The result is Nothing on error.
    ''' </summary>
    Public Function RecuperaNotaTestataOffertaVendita(ByVal ChiaveNota As Integer,
                                                      Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As Nota
        Dim DBdata As New OdbcConnection

        Try

            'Apro una connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Nota As Nota = RecuperaNotaTestataOffertaVendita(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

            'Chiudo la connessione
            DBdata.Close()

            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads a single note on a connection the caller has already opened, passing no transaction.
    ''' </summary>
    Public Function RecuperaNotaTestataOffertaVendita(ByRef DBdata As OdbcConnection,
                                                      ByVal ChiaveNota As Integer,
                                                      Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As Nota
        Try
            Return RecuperaNotaTestataOffertaVendita(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one note by its CHIAVE from dt_offven_head_note through FunzioniCommenti.PrelevaNota,
    ''' returning the same columns as the list reader.
    ''' </summary>
    Public Function RecuperaNotaTestataOffertaVendita(ByRef DBdata As OdbcConnection,
                                                      ByRef DBdataTran As OdbcTransaction,
                                                      ByVal ChiaveNota As Integer,
                                                      Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As Nota
        Try
            Dim FCommenti As New FunzioniCommenti(Login)

            Dim Condizione As New Specialized.StringCollection
            Condizione.Add("CHIAVE=" & ChiaveNota)

            Dim Campi As New Specialized.StringCollection
            Campi.Add("CHIAVEOFFERTA")
            Campi.Add("POSIZIONE")
            Campi.Add("OFFERTA")
            Campi.Add("TIPONOTA")
            Campi.Add("ARGOMENTONOTA")
            Campi.Add("DATACREAZIONE")
            Campi.Add("UTENTECREAZIONE")
            Campi.Add("DATASCADENZA")

            'Recupero le note
            Return FCommenti.PrelevaNota(DBdata, DBdataTran, "dt_offven_head_note", ModalitaRestituzione, Condizione, Campi, True, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a header note in a single company-database transaction. The archive is not involved, so
    ''' there is only one transaction to commit or roll back.
    ''' </summary>
    Public Function InserisciNotaTestataOffertaVendita(ByVal ChiaveTestata As Integer,
                                                       ByVal Nota As String,
                                                       ByVal Posizione As String,
                                                       ByVal RiportaNotaSuOfferta As Boolean,
                                                       ByVal ArgomentoNota As String,
                                                       ByVal DataScadenza As Integer,
                                                       ByVal TipoNota As TipoNota,
                                                       ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            'Apro una connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            'Scrivo la nota nel DB
            If InserisciNotaTestataOffertaVendita(DBdata, DBdataTran, ChiaveTestata, Nota, Posizione, RiportaNotaSuOfferta, ArgomentoNota, DataScadenza, TipoNota, IfAggiornaTestataOffertaVendita) = False Then Throw New Exception("er_InserisciNotaTestataOffertaVendita")

            ' A single commit covers both the note insert and, when requested, the header
            ' timestamp update, so they persist together or not at all.
            DBdataTran.Commit()

            'Chiudo la connessione
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a note row through FunzioniCommenti.InserisciNuovoCommento and, if asked, updates
    ''' the offer header, all within the caller's transaction.
    ''' </summary>
    Public Function InserisciNotaTestataOffertaVendita(ByRef DBdata As OdbcConnection,
                                                       ByRef DBdataTran As OdbcTransaction,
                                                       ByVal ChiaveTestata As Integer,
                                                       ByVal Nota As String,
                                                       ByVal Posizione As String,
                                                       ByVal RiportaNotaSuOfferta As Boolean,
                                                       ByVal ArgomentoNota As String,
                                                       ByVal DataScadenza As Integer,
                                                       ByVal TipoNota As TipoNota,
                                                       ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
        Try
            Dim FCommenti As New FunzioniCommenti(Login)

            Dim CampiValue As New Hashtable
            CampiValue.Add("CHIAVEOFFERTA", ChiaveTestata)
            ' The report-on-offer flag is stored as the text "true" or "false".
            CampiValue.Add("OFFERTA", RiportaNotaSuOfferta.ToString.ToLower)
            CampiValue.Add("POSIZIONE", Posizione)
            ' The note type is stored as an integer derived from the TipoNota enum, matching the
            ' numeric TIPONOTA conditions used by the list reader.
            CampiValue.Add("TIPONOTA", Integer.Parse(TipoNota))
            CampiValue.Add("ARGOMENTONOTA", ArgomentoNota)
            CampiValue.Add("UTENTECREAZIONE", Login.Utente)
            CampiValue.Add("DATASCADENZA", DataScadenza)
            ' The creation time is formatted in 24-hour form with the invariant culture, so the
            ' stored text does not depend on the server's regional settings.
            CampiValue.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

            Dim Chiave As Integer = FCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_offven_head_note", CampiValue, Nota, True, "", False, "", False)
            ' InserisciNuovoCommento returns the new note's key; zero or less means the insert
            ' failed.
            If Chiave <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            'Aggiorno la data di ultima modifica dell'offerta
            If IfAggiornaTestataOffertaVendita Then
                ' The header update runs in the same transaction, so if it fails the note insert
                ' is rolled back by the caller as well.
                If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveTestata) Then Throw New Exception("er_AggiornaTestataOffertaVendita")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Edits an existing note, identified by its own key rather than the offer's, inside a single
    ''' company-database transaction that the inner overload works in.
    ''' </summary>
    Public Function ModificaNotaTestataOffertaVendita(ByVal ChiaveNota As Integer,
                                                      ByVal Nota As String,
                                                      ByVal Posizione As String,
                                                      ByVal RiportaNotaSuOfferta As Boolean,
                                                      ByVal ArgomentoNota As String,
                                                      ByVal DataScadenza As Integer,
                                                      ByVal IfAggiornaTestataOffertaVendita As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            'Apro una connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            'Scrivo la nota nel DB
            If Not ModificaNotaTestataOffertaVendita(DBdata, DBdataTran, ChiaveNota, Nota, Posizione, RiportaNotaSuOfferta, ArgomentoNota, DataScadenza, IfAggiornaTestataOffertaVendita) Then Throw New Exception("er_ModificaNotaTestataOffertaVendita")
            ' Committed only after the inner overload reports success; any failure before this
            ' point is rolled back in the catch block.
            DBdataTran.Commit()

            'Chiudo la connessione
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
