' Manages the attachments of an order and reads the packaging rows of an order line. Each
' attachment is a row in dt_ordter_all in the company database whose CODICEDOCUMENTO points to a
' document stored through FunzioniDocumentale, which writes to both the company and the archive
' databases. Several operations have two forms. One opens its own connections and transactions,
' commits on success and rolls back on failure. The other works on the caller's open connections
' and transactions and reports failure by logging and returning False, -1 or Nothing, so its
' caller must commit or roll back.
Imports TelnoVan
Imports System.IO
Imports System.Data.odbc

Partial Public Class FunzioniOrdiniContoLavoro

#Region "Gestione degli allegati dell'ordine"


    ''' <summary>
    ''' Reads one attachment by its CHIAVE on a connection the caller has already opened, outside
    ''' any transaction, by delegating to the transaction-aware overload.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AllegatoOrdine
        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Looks up the dt_ordter_all row whose CHIAVE equals Chiave and maps it with
    ''' RiempiStrutturaAllegatoOrdine. The command joins DBdataTran only when one is given, so the
    ''' same code serves plain reads and reads made inside an insert or delete. When no row matches
    ''' the result stays Nothing, and any error is logged and also gives Nothing.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AllegatoOrdine
        Try
            Dim AllegatoTrovato As AllegatoOrdine = Nothing
            Dim Sql As String = "SELECT * FROM dt_ordter_all WHERE CHIAVE=" & Chiave
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim Table As Odbc.OdbcDataReader = Comando.ExecuteReader
            ' If several rows shared the key, the last one read would be returned;
            ' InserisciRigaAllegato assigns keys as MAX+1, so one row is expected.
            While Table.Read
                AllegatoTrovato = RiempiStrutturaAllegatoOrdine(Table)
            End While
            Table.Close()

            Return AllegatoTrovato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a short-lived connection to the company database, lists the attachments through the
    ''' transaction-aware overload and closes it again; the Finally block closes the connection when
    ''' an exception skips the normal Close.
    ''' </summary>
    Public Function RecuperaAllegati(ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim AllegatiTrovati As ArrayList = RecuperaAllegati(DBData, Nothing, ChiaveOrdine, TipoDocumento)

            DBData.Close()

            Return AllegatiTrovati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same listing on a connection the caller opened and keeps owning; no transaction is used.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegati(DBdata, Nothing, ChiaveOrdine, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the attachments of order ChiaveOrdine for the logged-in company, optionally narrowed
    ''' to one document type. An empty list means the order has no attachments, while Nothing means
    ''' the query failed and was logged, so callers can tell the two cases apart.
    ''' </summary>
    Public Function RecuperaAllegati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim AllegatiTrovati As New ArrayList
            Dim Sql As String = "SELECT * FROM dt_ordter_all WHERE DITTA=? AND CHIAVEORDINE=" & ChiaveOrdine
            ' A TipoDocumento that is Nothing, empty or only spaces adds no filter; for example "
            ' " returns attachments of every type.
            If (TipoDocumento & "").Trim <> "" Then
                Sql += " AND TIPODOCUMENTO=?"
            End If

            ' ODBC binds ? markers by position, not by parameter name, so DITTA must be added
            ' before TIPODOCUMENTO to match their order in the SQL.
            Dim Comando As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
            If (TipoDocumento & "").Trim <> "" Then
                Comando.Parameters.AddWithValue("TIPODOCUMENTO", TipoDocumento)
            End If
            Dim Table As OdbcDataReader = Comando.ExecuteReader
            While Table.Read
                AllegatiTrovati.Add(RiempiStrutturaAllegatoOrdine(Table))
            End While
            Table.Close()

            Return AllegatiTrovati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens the company and the archive databases, each with its own transaction, because saving
    ''' the file through the inner overload writes to both. Returns True only after both commits
    ''' succeed.
    ''' </summary>
    Public Function InserisciAllegato(ByVal ChiaveOrdine As Integer, _
                                          ByVal DescrizioneAllegato As String, _
                                          ByVal NumeroDocumento As String, _
                                          ByVal DataDocumento As Integer, _
                                          ByVal TipoDocumento As String, _
                                          ByVal OriginalUploadedFile As String, _
                                          ByVal FileTemporaneo As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Me.Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' The inner overload signals failure by returning False instead of throwing, so it is
            ' turned into an exception here to reach the rollback path.
            If Not Me.InserisciAllegato(DBdata, _
                                          DBTran, _
                                          DBArchivio, _
                                          DBArchivioTran, _
                                          ChiaveOrdine, _
                                          DescrizioneAllegato, _
                                          NumeroDocumento, _
                                          DataDocumento, _
                                          TipoDocumento, _
                                          OriginalUploadedFile, _
                                          FileTemporaneo) Then
                Throw New Exception("er_InserisciAllegato")
            End If

            ' The archive database is committed before the company. Any failure before the commits
            ' rolls back both transactions, so a failed insert leaves no attachment row and no
            ' saved file.
            DBArchivioTran.Commit()
            ' Clearing each transaction right after its commit keeps the Catch block from calling
            ' Rollback on a transaction that is already committed.
            DBArchivioTran = Nothing
            DBTran.Commit()
            DBTran = Nothing

            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            ' Only transactions still referenced are rolled back; if a connection fails to open,
            ' its transaction is still Nothing, and the Finally block closes whatever was opened.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Runs inside the caller's transactions. It checks that the order header exists, saves the
    ''' uploaded file as a document linked to the order and its supplier, sets the document's search
    ''' filters, and then adds the dt_ordter_all row pointing to the new document. Each step must
    ''' succeed before the next one starts. The first failure is logged and False is returned
    ''' without any rollback here.
    ''' </summary>
    Public Function InserisciAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                          ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, _
                                          ByVal ChiaveOrdine As Integer, _
                                          ByVal DescrizioneAllegato As String, _
                                          ByVal NumeroDocumento As String, _
                                          ByVal DataDocumento As Integer, _
                                          ByVal TipoDocumento As String, _
                                          ByVal OriginalUploadedFile As String, _
                                          ByVal FileTemporaneo As String) As Boolean
        Try
            Dim Testata As TestataOrdineContoLavoro = Me.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
            ' A header whose Chiave is zero or below means the order was not found, so no file is
            ' saved for an unknown order key.
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_TestataOrdineContoLavoro_" & ChiaveOrdine)
            End If

            Dim GestioneDocumentale As New FunzioniDocumentale(Me.Login)

            Dim EstensioneFile As String = ""
            ' Appending an empty string turns a Nothing file name into "", so the index lookups
            ' below have text to work on.
            Dim FileUpload As String = OriginalUploadedFile & ""
            ' The extension runs from the last dot onward. For example, "C:\tmp\report.pdf" gives
            ' ".pdf", passed on as "pdf", and Allegato becomes "report.pdf". A name with no dot
            ' after the last backslash gets an empty extension.
            EstensioneFile = If(FileUpload.LastIndexOf(".") > FileUpload.LastIndexOf("\"), FileUpload.Substring(FileUpload.LastIndexOf("."), FileUpload.Length - FileUpload.LastIndexOf(".")), "")
            ' A name with no backslash is kept whole, since LastIndexOf returns -1 and the
            ' substring starts at 0; "report.pdf" stays "report.pdf".
            Dim Allegato As String = FileUpload.ToString.Substring(FileUpload.LastIndexOf("\") + 1)
            ' FileTemporaneo is passed through Utility.DecryptData, and the result is what
            ' SalvaFile receives as the source file.
            Dim SourceFile As String = Me.Utility.DecryptData(FileTemporaneo)
            ' The document is saved with reference type "ORDINECONTOLAVORO" and the order key, and
            ' EliminaAllegato later checks that type to decide whether to update the order's print
            ' state; the supplier is taken from the order header.
            Dim CodDocumento As Integer = GestioneDocumentale.SalvaFile(DBdata, _
                                                                       DBdataTran, _
                                                                       DBArchivio, _
                                                                       DBArchivioTran, _
                                                                       Allegato, _
                                                                       SourceFile, _
                                                                       0, _
                                                                       DescrizioneAllegato, _
                                                                       TipoDocumento & "", _
                                                                       NumeroDocumento, _
                                                                       "ORDINECONTOLAVORO", _
                                                                       ChiaveOrdine, _
                                                                       Login.Utente, _
                                                                       0, _
                                                                       EstensioneFile.Replace(".", ""), _
                                                                       DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, _
                                                                       0, Testata.Fornitore, 0)

            ' SalvaFile returning 0 stops the insert before any filter or attachment row is
            ' written.
            If CodDocumento = 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            ' Only the document code and the header's supplier carry values here; every other
            ' filter argument is passed as a blank string, a zero or Nothing.
            If Not GestioneDocumentale.SettaFiltriRicercaDocumento(DBdata, _
                                                               DBdataTran, _
                                                               CodDocumento, _
                                                               Testata.Fornitore, _
                                                               "", _
                                                               0, _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               0, _
                                                               "", _
                                                               0, _
                                                               Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            'allegaor il file alla robba
            If Me.InserisciRigaAllegato(DBdata, DBdataTran, ChiaveOrdine, CodDocumento, DescrizioneAllegato, TipoDocumento) <= 0 Then
                Throw New Exception("er_inserisciallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Adds one dt_ordter_all row that links order ChiaveOrdine to document CodiceDocumento and
    ''' returns the new CHIAVE, or -1 after logging on any failure. The row is written with INUSE 0,
    ''' an empty user and program in use, a blank STATO, and audit columns filled from Login.
    ''' </summary>
    Public Function InserisciRigaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                              ByVal ChiaveOrdine As Integer, _
                                              ByVal CodiceDocumento As Integer, _
                                              ByVal DescrizioneAllegato As String, _
                                              ByVal TipoDocumento As String) As Integer
        Try
            Dim ChiaveOriginale As Integer = 1

            ' The key is MAX(CHIAVE)+1 over the whole table, not per company or order: with a
            ' highest key of 41 the new row gets 42. On an empty table MAX gives no value, the
            ' text is empty and the starting key of 1 is kept.
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_ordter_all"
            Dim Comando As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim TestoLetto As String = Comando.ExecuteScalar & ""
            If TestoLetto.Trim <> "" Then
                ChiaveOriginale = Integer.Parse(TestoLetto) + 1
            End If

            ' The integer keys are concatenated into the SQL and the text values go through ?
            ' markers. The five parameters below must be added in the same order as their markers:
            ' user, program, company, description, type.
            Sql = "INSERT INTO dt_ordter_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            Sql += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            Sql += ChiaveOriginale & ","
            Sql += ChiaveOrdine & ","
            Sql += CodiceDocumento & ","
            Sql += "?,"
            Sql += "?)"

            Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Description and type pass through Utility.ValidateString with NoSpace before they
            ' are stored; ModificaRigaAllegato stores them as given.
            Comando.Parameters.AddWithValue("DESCRIZIONE", Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            Comando.Parameters.AddWithValue("TIPODOCUMENTO", Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            ' Exactly one inserted row is required; any other count is treated as failure and
            ' leads to -1.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_inseriscirigaallegato")
            End If

            Return ChiaveOriginale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Opens both databases with transactions the same way as InserisciAllegato, runs the inner
    ''' overload, then commits the company database first and the archive second.
    ''' </summary>
    Public Function ModificaAllegato(ByVal Chiave As Integer, _
                                         ByVal ChiaveAllegato As Integer, _
                                         ByVal ChiaveDocumento As Integer, _
                                         ByVal DescrizioneAllegato As String, _
                                         ByVal NumeroDocumento As String, _
                                         ByVal DataDocumento As String, _
                                         ByVal TipoDocumento As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Me.Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' DataDocumento is a String here but the inner overload takes an Integer, so Visual
            ' Basic converts it implicitly; text that is not numeric raises an exception and both
            ' transactions are rolled back.
            If Not Me.ModificaAllegato(DBdata, DBTran, DBArchivio, DBArchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) Then
                Throw New Exception("er_ModificaAllegato")
            End If

            DBTran.Commit()
            ' Clearing DBTran after its commit keeps the Catch block from rolling back the
            ' committed company transaction if the archive commit then fails.
            DBTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Delegates to ModificaRigaAllegato inside the caller's transactions and turns its False into
    ''' a logged failure; ChiaveAllegato comes first in that call because ModificaRigaAllegato
    ''' declares it before Chiave.
    ''' </summary>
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
            If Not Me.ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then
                Throw New Exception("er_modificaallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates the description and type of attachment row ChiaveAllegato, then updates the same
    ''' values plus number and date on the linked document. Document ChiaveDocumento is read first,
    ''' so nothing changes when its code comes back as zero or below. Its current EleIntestatario is
    ''' passed back unchanged to ModificaAttributiFile.
    ''' </summary>
    Public Function ModificaRigaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                         ByVal ChiaveAllegato As Integer, _
                         ByVal Chiave As Integer, _
                         ByVal ChiaveDocumento As Integer, _
                         ByVal Descrizione As String, _
                         ByVal Tipo As String, _
                         ByVal Numero As String, _
                         ByVal Data As Integer) As Boolean
        Try
            Dim GestioneDocumentale As New FunzioniDocumentale(Me.Login)
            Dim DocumentoTrovato As FunzioniDocumentale.DocumentProperty = GestioneDocumentale.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            If DocumentoTrovato.Codice <= 0 Then
                Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            End If

            Dim Sql As String = "UPDATE dt_ordter_all SET"
            Sql += " PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWUTENTE=?,"
            Sql += " PWPROGRAMMA=?,"
            Sql += " DESCRIZIONE=?,"
            Sql += " TIPODOCUMENTO=?"
            ' Only the row whose CHIAVE equals ChiaveAllegato is updated; number and date are not
            ' columns of dt_ordter_all and go only to the document.
            Sql += " WHERE CHIAVE = " & ChiaveAllegato

            Dim Comando As New OdbcCommand(Sql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("DESCRIZIONE", Descrizione & "")
            Comando.Parameters.AddWithValue("TIPODOCUMENTO", Tipo & "")
            ' Zero updated rows, for example from an unknown ChiaveAllegato, count as failure, so
            ' the document attributes are not changed on their own.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If

            If Not GestioneDocumentale.ModificaAttributiFile(DBdata, DBdataTran, DocumentoTrovato.Codice, Tipo, Numero, Data, Descrizione, DocumentoTrovato.EleIntestatario, 0) Then
                Throw New Exception("er_ModificaAttributiFile_" & DocumentoTrovato.Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Uses the same two-connection, two-transaction pattern, since removing the document through
    ''' EliminaFile also involves the archive database.
    ''' </summary>
    Public Function EliminaAllegato(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Me.Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not Me.EliminaAllegato(DBdata, DBTran, DBArchivio, DBArchivioTran, Chiave) Then
                Throw New Exception("er_EliminaAllegato")
            End If

            DBTran.Commit()
            DBTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Removes attachment Chiave: first the dt_ordter_all row, then the linked document through
    ''' EliminaFile, and finally it recomputes the order header's print state when the document's
    ''' reference type is one of the two order types. A key that finds no attachment deletes nothing
    ''' and still returns True.
    ''' </summary>
    Public Function EliminaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                        ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, _
                                        ByVal Chiave As Integer) As Boolean
        Try
            Dim AllegatoTrovto As AllegatoOrdine = Me.RecuperaAllegato(DBdata, DBdataTran, Chiave)
            If AllegatoTrovto.Chiave > 0 Then
                Dim Criteri As New Specialized.StringCollection
                Criteri.Add("CHIAVE=" & Chiave)
                ' DeleteRecord must report at least one deleted row; zero is treated as failure
                ' and aborts the delete.
                If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_all", Criteri, True) <= 0 Then
                    Throw New Exception("er_delete_dt_ordter_all_" & Chiave)
                End If

                Dim GestioneDocumentale As New FunzioniDocumentale(Me.Login)
                ' The document properties are read after the attachment row is deleted but before
                ' EliminaFile, while the document still exists, because its TipoRiferimento drives
                ' the print-state step below.
                Dim AttributiDocumento As FunzioniDocumentale.DocumentProperty = GestioneDocumentale.ProprietaDocumento(DBdata, DBdataTran, AllegatoTrovto.CodiceDocumento)
                If AttributiDocumento.Codice <= 0 Then
                    Throw New Exception("er_ProprietaDocumento_" & AllegatoTrovto.CodiceDocumento)
                End If

                If Not GestioneDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoTrovto.CodiceDocumento) Then
                    Throw New Exception("er_EliminaFile_" & AllegatoTrovto.CodiceDocumento)
                End If

                ' Only documents referenced as "ORDINECONTOLAVORO" or "ORTE" affect the header's
                ' print flag; any other type skips the recount and the flag update.
                If AttributiDocumento.TipoRiferimento = "ORDINECONTOLAVORO" OrElse AttributiDocumento.TipoRiferimento = "ORTE" Then
                    ' The header document is searched under the attachment's own reference type
                    ' first and, if not found, under the other one: "ORTE" falls back to
                    ' "ORDINECONTOLAVORO" and the reverse.
                    Dim TipoRiferimentoVecchio As String = If(AttributiDocumento.TipoRiferimento = "ORTE", "ORDINECONTOLAVORO", "ORTE")
                    ' If no header document is found under either type, the order is set to
                    ' NonStampato.
                    Dim Stato As FunzioniDocumentale.StatoStampaDocumento = FunzioniDocumentale.StatoStampaDocumento.NonStampato

                    Dim DocumentoTestata As FunzioniDocumentale.DocumentProperty = GestioneDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, AllegatoTrovto.ChiaveOridne, AttributiDocumento.TipoRiferimento)
                    If DocumentoTestata.Codice = 0 Then
                        DocumentoTestata = GestioneDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, AllegatoTrovto.ChiaveOridne, TipoRiferimentoVecchio)
                    End If

                    If DocumentoTestata.Codice > 0 Then
                        ' Counts the order's attachment rows that still point to the header
                        ' document, for the current company or a blank company, with a blank
                        ' STATO. The count runs in the same transaction, so the row deleted above
                        ' is not included.
                        Dim Sql As String = "SELECT COUNT(*) FROM dt_ordter_all WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVEORDINE = " & AllegatoTrovto.ChiaveOridne & " AND CODICEDOCUMENTO = " & DocumentoTestata.Codice
                        Dim Comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                        Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                        Dim Conteggio As Object = Comando.ExecuteScalar

                        ' Exactly one remaining link gives DocFirmato_DocConferma, and zero or two
                        ' or more give DocumentoPegaso; for example, deleting one of two links to
                        ' the header document leaves a count of 1.
                        If Conteggio = 1 Then
                            Stato = FunzioniDocumentale.StatoStampaDocumento.DocFirmato_DocConferma
                        Else
                            Stato = FunzioniDocumentale.StatoStampaDocumento.DocumentoPegaso
                        End If
                    End If

                    ' Every path that reaches this point writes the order flag, and a failure to
                    ' set it aborts the whole delete.
                    If Not Me.SettaFlagStampatoTestataOrdineContoLavoro(DBdata, DBdataTran, AllegatoTrovto.ChiaveOridne, Stato) Then
                        Throw New Exception("er_SettaFlagStampatoTestataOrdineContoLavoro_" & AllegatoTrovto.ChiaveOridne)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Lista degli imballi"

    ''' <summary>
    ''' Maps the row at the enumerator's current position into an ImballoRigaOrdine, so the caller
    ''' must already have moved it onto a row. Columns are read by name through late binding on
    ''' Current. A missing column or a failed conversion is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaImballoRigaOrdine(ByVal RigheDati As System.Collections.IEnumerator) As ImballoRigaOrdine
        Try
            Dim GruppoImballi As New ImballoRigaOrdine
            GruppoImballi.Chiave = RigheDati.Current("CHIAVE")
            GruppoImballi.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            GruppoImballi.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            GruppoImballi.ChiaveImballo = RigheDati.Current("CHIAVEIMBALLO")
            GruppoImballi.CodiceGruppoImballi = RigheDati.Current("CODICEGRUPPOIMBALLI")
            GruppoImballi.CodiceComponente = RigheDati.Current("CODICECOMPONENTE")
            GruppoImballi.CapacitaImballo = RigheDati.Current("CAPACITAIMBALLO")
            GruppoImballi.QuantitaImballi = RigheDati.Current("QUANTITAIMBALLI")
            GruppoImballi.QuantitaAssegnata = RigheDati.Current("QUANTITAASSEGNATA")
            ' Appending an empty string turns a Nothing value into text before Trim; V maps to
            ' Versamento and S to Spedizione, while N, a blank value or any other code becomes
            ' NonGestito.
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").trim
                Case "V"
                    GruppoImballi.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                Case "S"
                    GruppoImballi.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "N"
                    GruppoImballi.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case Else
                    GruppoImballi.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select
            GruppoImballi.MultiploArrotondamento = RigheDati.Current("MULTIPLOARROTONDAMENTO")
            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").trim
                Case "E"
                    GruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I"
                    GruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                Case "N"
                    GruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
                Case Else
                    GruppoImballi.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select
            Return GruppoImballi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection to read the packaging rows of line ChiaveRiga, delegates to
    ''' the overload that takes a transaction, passing Nothing, and closes the connection, in
    ''' Finally when an exception interrupts.
    ''' </summary>
    Public Function RecuperaImballiRigaOrdine(ByVal ChiaveRiga As Integer) As ArrayList
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Me.Login.DBAziendaString
            Connessione.Open()

            Dim Imballi As ArrayList = RecuperaImballiRigaOrdine(Connessione, Nothing, ChiaveRiga)

            Connessione.Close()

            Return Imballi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works on the caller's open connection, which stays open afterwards, and uses no transaction.
    ''' </summary>
    Public Function RecuperaImballiRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Return RecuperaImballiRigaOrdine(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
