' Manages the attachments and the payment due dates of proforma invoices. Attachment rows in
' dt_fatpro_all link an invoice key to a document stored through FunzioniDocumentale. Insert,
' modify and delete each come as a pair: a public overload opens the company and archive
' databases, starts a transaction on each and calls the overload that takes open connections and
' transactions, then commits both only if that call returns True. Inner overloads turn every
' failure into a logged exception and a False, -1 or Nothing result, so callers check return
' values instead of catching. Due-date rows in dt_fatpro_scad are mapped by one shared helper,
' with overloads that supply the connection or transaction a caller lacks.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Math
Imports System.IO
Imports System.Web
Imports System.Collections.Specialized
Imports Ionic.Zip
Imports EPPlus = OfficeOpenXml

Partial Public Class FunzioniFattureProforma

#Region " Gestione Allegati"

    ''' <summary>
    ''' Returns the attachment rows of one invoice for the current company (Login.Azienda), each
    ''' mapped to a structure by RiempiStrutturaAllegatoFatturaProforma. A Nothing TipoDocumento
    ''' means no type filter, while an empty string filters on an empty type. An invoice with no
    ''' attachments gives an empty list; Nothing is returned only when an error was logged.
    ''' </summary>
    Public Function RecuperaAllegatiProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Allegati As New ArrayList
            Dim StrSql As String
            Dim cmd As OdbcCommand
            Dim drAllegati As OdbcDataReader

            StrSql = "SELECT * FROM dt_fatpro_all WHERE DITTA='" & Login.Azienda & "' AND " &
                "CHIAVEFATTURA=" & ChiaveFattura
            ' This check and the one before AddWithValue below must stay paired, because ODBC
            ' binds "?" placeholders by position and ignores the parameter name.
            If TipoDocumento IsNot Nothing Then
                StrSql &= " AND TIPODOCUMENTO=?"
            End If

            ' A command on a connection with an open local transaction must be enlisted in it, so
            ' the transaction is attached whenever the caller passes one.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(StrSql, DBdata)
            Else
                cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            If TipoDocumento IsNot Nothing Then
                cmd.Parameters.AddWithValue("@TipoDocumento", TipoDocumento)
            End If
            drAllegati = cmd.ExecuteReader
            Do While drAllegati.Read
                Allegati.Add(RiempiStrutturaAllegatoFatturaProforma(drAllegati))
            Loop
            drAllegati.Close()

            Return Allegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for inserting an attachment: owns both connections and both
    ''' transactions, so everything the inner overload writes is committed together or rolled back
    ''' together.
    ''' </summary>
    Public Function InserisciAllegatoProforma(ByVal ChiaveFattura As Integer, ByVal DescrizioneAllegato As String,
                                              ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String,
                                              ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBDocumenti As New OdbcConnection
        Dim DBDocumentiTran As OdbcTransaction = Nothing
        Dim Inserito As Boolean
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Both transactions are opened before any work, so a failure at any step of the inner
            ' insert can be undone in both databases.
            DBdataTran = DBdata.BeginTransaction
            DBDocumenti.ConnectionString = Login.DBArchivioString
            DBDocumenti.Open()
            DBDocumentiTran = DBDocumenti.BeginTransaction
            Inserito = InserisciAllegatoProforma(DBdata, DBdataTran, DBDocumenti, DBDocumentiTran, ChiaveFattura,
                                                 DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo)
            ' A False result is turned into an exception so that it takes the same rollback path
            ' as a real error.
            If Inserito = False Then
                Throw New Exception("er_InserisciAllegato")
            End If

            ' The company transaction is set to Nothing right after its commit, so that if the
            ' archive commit then throws, the catch block does not try to roll back a transaction
            ' that is already committed.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBDocumentiTran.Commit()
            DBdata.Close()
            DBDocumenti.Close()
            Return Inserito
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            If DBDocumentiTran IsNot Nothing Then
                DBDocumentiTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path; after a successful commit the connections are already closed and
            ' nothing more happens here.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBDocumenti.State <> ConnectionState.Closed Then
                DBDocumenti.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts an attachment inside the caller's transactions in this order: check that the invoice
    ''' header exists, derive the extension and file name, decrypt the temporary file path, archive
    ''' the file with SalvaFile, set the document's search filters, then add the dt_fatpro_all row.
    ''' Each step throws on failure, so it returns False and leaves the partial writes to the
    ''' caller's rollback.
    ''' </summary>
    Public Function InserisciAllegatoProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                            ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal DescrizioneAllegato As String,
                                            ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            Dim TestataFattura As New TestataFatturaProforma
            TestataFattura = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            ' A header key of zero or less is treated as "invoice not found", and nothing is
            ' archived.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_TestataFatturaProforma")
            End If
            Dim documentale As New FunzioniDocumentale(Login)
            Dim CodiceAllegato As Integer
            Dim idDoc As Integer = 0

            Dim TmpFileAllegato As String = ""
            Dim Estensione As String = ""
            Dim NomeFile As String = ""

            'Preparazione del percorso di salvataggio del documento e del file
            Estensione = OriginalUploadedFile
            ' A Nothing name becomes "" so that the LastIndexOf calls on the next statement can
            ' run.
            If Estensione Is Nothing Then
                Estensione = ""
            End If

            ' Takes the extension from the last dot to the end, so "C:\docs\offerta.pdf" gives
            ' ".pdf", and SalvaFile later receives "pdf" once the dot is removed. A name with no
            ' dot after the last backslash, or a null name turned into "", gets an empty extension.
            Estensione = If(Estensione.LastIndexOf(".") > Estensione.LastIndexOf("\"), Estensione.Substring(Estensione.LastIndexOf("."), Estensione.Length - Estensione.LastIndexOf(".")), "")
            ' Keeps everything after the last backslash, so "C:\docs\offerta.pdf" gives
            ' "offerta.pdf". With no backslash, LastIndexOf returns -1, so the start index is 0
            ' and the whole name is kept.
            NomeFile = OriginalUploadedFile.ToString.Substring(OriginalUploadedFile.LastIndexOf("\") + 1)

            ' The temporary file path arrives encrypted and is decrypted with Utility.DecryptData
            ' before it is handed to SalvaFile.
            TmpFileAllegato = Utility.DecryptData(FileTemporaneo)

            ' Archives the file under category "FATTURAPROFORMA" with the invoice key and the
            ' header's IntestatarioOriginale. It also passes the extension without its dot and the
            ' PWArchivio path type. The returned document code links the new row to the archive,
            ' and a code of 0 is treated as failure.
            CodiceAllegato = documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFile, TmpFileAllegato, idDoc, DescrizioneAllegato,
                                                   If(TipoDocumento, ""), NumeroDocumento,
                                                   "FATTURAPROFORMA", ChiaveFattura, Login.Utente, 0, Estensione.Replace(".", ""),
                                                   DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, TestataFattura.IntestatarioOriginale, 0)
            If CodiceAllegato = 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            'Settaggio dei filtri di ricerca per non dare visibilità al documento a coloro che non hanno accesso all'anagrafica del cliente.
            Dim CodiceCliente As String = TestataFattura.ClienteFatturazione
            Dim Intestatario1 As String = TestataFattura.IntestatarioOriginale
            Dim FiltroSettato As Boolean
            ' Runs in the same transactions as SalvaFile, so if it returns False, the throw below
            ' lets the caller roll back what SalvaFile wrote through those transactions.
            FiltroSettato = documentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceAllegato, TestataFattura.IntestatarioOriginale, "",
                                                                    0, "", CodiceCliente, Intestatario1, "", "", "", "", "", "", "",
                                                                    0, "", 0D, Nothing)
            If FiltroSettato = False Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            'INSERIMENTO NELLA TABELLA ALLEGATI
            Dim CodiceRiga As Integer
            ' The row is inserted last because it stores CodiceAllegato, which exists only after
            ' the file has been archived and its filters set.
            CodiceRiga = InserisciRigaAllegatoProforma(DBdata, DBdataTran, ChiaveFattura, CodiceAllegato,
                                                       DescrizioneAllegato, TipoDocumento)
            If CodiceRiga <= 0 Then
                Throw New Exception("er_inserisciallegato")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one attachment row and returns its new key, or -1 on failure. The key is MAX(CHIAVE)+1
    ''' over the whole table, across all companies: with a current maximum of 41 the new row gets
    ''' 42. The command is always built with DBdataTran, so this method expects a connection that
    ''' has an open transaction.
    ''' </summary>
    Public Function InserisciRigaAllegatoProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal CodiceDocumento As Integer, _
                                                  ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        Try
            Dim ChiaveAllegato As Integer = 1
            Dim MaxChiave As String = ""
            Dim qso As OdbcCommand
            Dim StrSql As String

            StrSql = "SELECT MAX(CHIAVE) FROM dt_fatpro_all"
            qso = New OdbcCommand(StrSql, DBdata, DBdataTran)
            ' On an empty table MAX returns NULL; concatenating it with "" gives an empty string,
            ' so the key stays at its starting value of 1.
            MaxChiave = CStr(qso.ExecuteScalar & "")
            If MaxChiave.Trim <> "" Then
                ChiaveAllegato = Integer.Parse(MaxChiave) + 1
            End If

            ' The in-use fields are written as 0 and empty strings and STATO as empty, with audit
            ' fields taken from CURRENT_TIMESTAMP and Login.
            StrSql = "INSERT INTO dt_fatpro_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEFATTURA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            StrSql &= " VALUES(0,'','',"
            StrSql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            StrSql &= "'" & Login.Azienda & "',''," 'VALORI DEFAULT DI SISTEMA
            StrSql &= ChiaveAllegato & ","
            StrSql &= ChiaveFattura & ","
            StrSql &= CodiceDocumento & ","
            ' Free-text values go through Utility.ValidateString with
            ' MatchType.NonNumericoNonApice before being placed between quotes.
            StrSql &= "'" & Utility.ValidateString(DescrizioneAllegato, MatchType.NonNumericoNonApice) & "',"
            StrSql &= "'" & Utility.ValidateString(TipoDocumento, MatchType.NonNumericoNonApice) & "')"

            qso = New OdbcCommand(StrSql, DBdata, DBdataTran)
            Dim Inserito As Integer = qso.ExecuteNonQuery
            ' Exactly one affected row counts as success; any other count is logged and returns
            ' -1.
            If Inserito <> 1 Then
                Throw New Exception("er_inseriscirigaallegato")
            Else
                Return ChiaveAllegato
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for editing an attachment. DataDocumento arrives as a String, but the
    ''' inner overload takes an Integer. With Option Strict Off, the conversion happens at the call,
    ''' so a non-numeric date such as "abc" throws there, is caught, rolls back both transactions
    ''' and returns False.
    ''' </summary>
    Public Function ModificaAllegatoProforma(ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, _
                                             ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Dim Done As Boolean

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            ' Chiave and ChiaveAllegato are passed in the same order the inner overload declares
            ' them.
            Done = ModificaAllegatoProforma(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato,
                                            NumeroDocumento, DataDocumento, TipoDocumento)

            If Done = False Then
                Throw New Exception("er_ModificaAllegatoPratica")
            End If
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return Done
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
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
    ''' Changes an attachment inside the caller's transactions by delegating to
    ''' ModificaRigaAllegatoProforma, which updates both the row and the archived document's
    ''' attributes.
    ''' </summary>
    Public Function ModificaAllegatoProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                             ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer,
                                            ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean

        Try
            Dim done As Boolean
            ' The callee declares ChiaveAllegato before Chiave, and Tipo before Numero, so the
            ' arguments are reordered here to match.
            done = ModificaRigaAllegatoProforma(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato,
                                                        TipoDocumento, NumeroDocumento, DataDocumento)
            If done = False Then
                Throw New Exception("er_modificaallegato")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates one attachment in two places: its dt_fatpro_all row, selected by ChiaveAllegato
    ''' alone, and the archive attributes of document ChiaveDocumento. The document's properties are
    ''' loaded first, so an unknown document stops the method before anything is written.
    ''' </summary>
    Public Function ModificaRigaAllegatoProforma(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Chiave As Integer, _
                                                ByVal ChiaveDocumento As Integer,
                                                ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim StrutturaDocumento As FunzioniDocumentale.DocumentProperty
            StrutturaDocumento = Documentale.ProprietaDocumento(DBData, DBDataTran, ChiaveDocumento)
            If StrutturaDocumento.Codice <= 0 Then
                Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            End If
            Dim Modificato As Boolean
            Dim StrSql As String
            Dim qso As OdbcCommand

            ' Only DESCRIZIONE, TIPODOCUMENTO and the audit fields change here; number and date
            ' live only in the archive attributes updated below.
            StrSql = "UPDATE dt_fatpro_all SET"
            StrSql &= " PWDATA=CURRENT_TIMESTAMP,"
            StrSql &= " PWUTENTE='" & Login.Utente & "',"
            StrSql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StrSql &= " DESCRIZIONE=?,"
            StrSql &= " TIPODOCUMENTO=?"
            StrSql &= " WHERE CHIAVE = " & ChiaveAllegato
            qso = New OdbcCommand(StrSql, DBData, DBDataTran)
            ' These must be added in the order of the "?" placeholders, Descrizione then Tipo,
            ' because ODBC binds by position. A Nothing value is stored as "".
            qso.Parameters.AddWithValue("@Descrizione", If(Descrizione, ""))
            qso.Parameters.AddWithValue("@Tipo", If(Tipo, ""))
            Dim RigaModificata As Integer = qso.ExecuteNonQuery
            ' A count of 0 means no row has that key; any count other than 1 aborts before the
            ' archive attributes are touched.
            If RigaModificata <> 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If

            ' Modifica dell'attibuto TipoDocumento,NumeroDocumento.
            Modificato = Documentale.ModificaAttributiFile(DBData, DBDataTran, StrutturaDocumento.Codice, Tipo, Numero, Data,
                                     Descrizione, StrutturaDocumento.EleIntestatario, 0)
            If Modificato = False Then
                Throw New Exception("er_ModificaAttributiFile_" & StrutturaDocumento.Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for deleting an attachment: both transactions commit only if the row
    ''' and its archived file are both removed.
    ''' </summary>
    Public Function EliminaAllegatoProforma(ByVal Chiave As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Dim Eliminato As Boolean
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Eliminato = EliminaAllegatoProforma(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave)
            If Eliminato = False Then
                Throw New Exception("er_EliminaAllegatoProforma")
            End If

            ' Same commit order as the insert: the company transaction is cleared after its commit
            ' so the catch block rolls back only what is still open.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return Eliminato
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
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
    ''' Deletes an attachment inside the caller's transactions. It reads the row first, because the
    ''' archive document code is needed after the row is gone. It then deletes the row and finally
    ''' the archived file, and returns False if any step fails.
    ''' </summary>
    Public Function EliminaAllegatoProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                            ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim Allegato As New AllegatoFatturaProforma
            Allegato = RecuperaAllegatoProforma(DBdata, DBdataTran, Chiave)
            ' A key of zero or less means the attachment was not found, and nothing is deleted.
            If Allegato.Chiave <= 0 Then
                Throw New Exception("er_Allegato_" & Chiave)
            End If

            Dim DaCancellare As New StringCollection
            ' The condition is passed to Utility.DeleteRecord as a "COLUMN=value" string built
            ' from the key.
            DaCancellare.Add("CHIAVE=" & Chiave)

            Dim Cancellato As Integer
            Cancellato = Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatpro_all", DaCancellare, True)
            ' Zero deleted rows is treated as failure, just like an error.
            If Cancellato <= 0 Then
                Throw New Exception("er_delete_dt_fatpro_all")
            End If
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim EliminatoDocumento As Boolean
            ' Uses the CodiceDocumento read before the row was deleted, since the row can no
            ' longer be queried at this point.
            EliminatoDocumento = Documentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento)
            If EliminatoDocumento = False Then
                Throw New Exception("er_EliminaFile")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " GESTIONE SCADENZE"
    ''' <summary>
    ''' Maps the DataRow at the enumerator's current position to a due-date structure by column
    ''' name, so the caller must already have called MoveNext. Assignments are late-bound under
    ''' Option Strict Off, and any conversion error is logged and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaScadenzaFatturaProforma(ByVal RigheDati As IEnumerator) As ScadenzaFatturaProforma
        Try
            Dim Scadenza As New ScadenzaFatturaProforma
            With Scadenza
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
                .Tipopagamento = RigheDati.Current("TIPOPAGAMENTO")
                .Importo = RigheDati.Current("IMPORTO")
                .DataScadenza = RigheDati.Current("DATASCADENZA")
                .TipoRata = RigheDati.Current("TIPORATA")
                .Ordine = RigheDati.Current("ORDINE")
                .Nota = RigheDati.Current("NOTA")
                .Segno = RigheDati.Current("SEGNO")
            End With
            Return Scadenza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection, reads without a transaction and closes the connection on
    ''' every path.
    ''' </summary>
    Public Function RecuperaScadenzaFatturaProforma(ByVal ChiaveScadenza As Integer) As ScadenzaFatturaProforma
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Scadenza As ScadenzaFatturaProforma
            Dim DBdataTran As OdbcTransaction = Nothing
            Scadenza = RecuperaScadenzaFatturaProforma(DBdata, DBdataTran, ChiaveScadenza)

            DBdata.Close()
            Return Scadenza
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
    ''' For callers that already hold an open connection but no transaction: it passes Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function RecuperaScadenzaFatturaProforma(ByRef DBdata As OdbcConnection, ByVal ChiaveScadenza As Integer) As ScadenzaFatturaProforma
        Try
            Dim Scadenza As ScadenzaFatturaProforma
            Dim DBdataTran As OdbcTransaction = Nothing
            Scadenza = RecuperaScadenzaFatturaProforma(DBdata, DBdataTran, ChiaveScadenza)

            Return Scadenza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one due date by its key. When no row matches, the freshly created
    ''' ScadenzaFatturaProforma is returned unchanged rather than Nothing; Nothing means an error
    ''' was logged.
    ''' </summary>
    Public Function RecuperaScadenzaFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScadenza As Integer) As ScadenzaFatturaProforma
        Try
            Dim Scadenza As New ScadenzaFatturaProforma
            Dim StrSql As String
            Dim cmd As OdbcCommand
            Dim Da As OdbcDataAdapter
            Dim Rs As DataTable

            StrSql = "SELECT * FROM dt_fatpro_scad WHERE CHIAVE=" & ChiaveScadenza

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(StrSql, DBdata)
            Else
                cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            Da = New OdbcDataAdapter(cmd)
            Rs = New DataTable

            'Leggo il record
            Da.Fill(Rs)
            'Carico la struttura con i dati letti
            Dim scadenze As Collections.IEnumerator = Rs.Rows.GetEnumerator
            ' Each matching row overwrites Scadenza, so if more than one row matched, the last one
            ' read is returned.
            Do While scadenze.MoveNext
                Scadenza = RiempiStrutturaScadenzaFatturaProforma(scadenze)
            Loop
            Return Scadenza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection and returns the invoice's due dates, or Nothing on error.
    ''' </summary>
    Public Function RecuperaListaScadenzeFatturaProforma(ByVal ChiaveFattura As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Scadenze As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing
            Scadenze = RecuperaListaScadenzeFatturaProforma(DBdata, DBdataTran, ChiaveFattura)

            DBdata.Close()
            Return Scadenze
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
    ''' For callers with an open connection but no transaction; it delegates with a Nothing
    ''' transaction.
    ''' </summary>
    Public Function RecuperaListaScadenzeFatturaProforma(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim scadenze As ArrayList
            scadenze = RecuperaListaScadenzeFatturaProforma(DBdata, DBdataTran, ChiaveFattura)
            Return scadenze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every due date of an invoice, sorted by DATASCADENZA and then ORDINE, so rows with
    ''' the same date keep their ORDINE sequence. An invoice with no due dates gives an empty list.
    ''' </summary>
    Public Function RecuperaListaScadenzeFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As ArrayList
        Try
            Dim listascadenze As New ArrayList
            Dim StrSql As String
            Dim cmd As OdbcCommand
            Dim Da As OdbcDataAdapter
            Dim ds As DataTable

            StrSql = "SELECT * FROM dt_fatpro_scad WHERE CHIAVEFATTURA=" & ChiaveFattura
            StrSql &= " ORDER BY DATASCADENZA,ORDINE"

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(StrSql, DBdata)
            Else
                cmd = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            Da = New OdbcDataAdapter(cmd)
            ds = New DataTable

            'Leggo il record
            Da.Fill(ds)
            'Aggiungo alla lista delle scadenze la proprietà corrente
            Dim scadenze As Collections.IEnumerator = ds.Rows.GetEnumerator
            Do While scadenze.MoveNext
                ' A row that fails to map is added as a Nothing element, because the helper
                ' returns Nothing instead of throwing.
                listascadenze.Add(RiempiStrutturaScadenzaFatturaProforma(scadenze))
            Loop
            Return listascadenze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections to the same company database, but a transaction only on DBdata. It
    ''' delegates to the overload that takes both connections, then commits, or rolls back after
    ''' logging on failure.
    ''' </summary>
    Private Function AggiornaScadenzeFatturaProforma(ByVal ChiaveFattura As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdocumenti As New OdbcConnection
        Try
            DBdocumenti.ConnectionString = Login.DBAziendaString
            DBdocumenti.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If AggiornaScadenzeFatturaProforma(DBdata, DBdataTran, DBdocumenti, ChiaveFattura) = False Then
                Throw New Exception("er_AggiornaScadenzeFatturaProforma")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            DBdocumenti.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdocumenti.State <> ConnectionState.Closed Then
                DBdocumenti.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that own the transaction: opens the second connection itself and closes it in
    ''' Finally, but never commits or rolls back DBdataTran, leaving that to the caller.
    ''' </summary>
    Private Function AggiornaScadenzeFatturaProforma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Dim DBdocumenti As New OdbcConnection
        Try
            DBdocumenti.ConnectionString = Login.DBAziendaString
            DBdocumenti.Open()
            If AggiornaScadenzeFatturaProforma(DBdata, DBdataTran, DBdocumenti, ChiaveFattura) = False Then
                Throw New Exception("er_AggiornaScadenzeFatturaProforma")
            End If

            DBdocumenti.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdocumenti.State <> ConnectionState.Closed Then
                DBdocumenti.Close()
            End If
        End Try
    End Function
#End Region

End Class
