' Manages the attachments of a premio record. Each attachment is a file stored through
' FunzioniDocumentale across two ODBC databases, the company data DB and the archive DB, plus a
' row in dt_premi_all that links the premio key to the document code. Most operations come in
' pairs: a public wrapper opens both connections, starts one transaction on each and calls the
' overload that takes those connections, then commits the data transaction before the archive one
' or rolls both back on failure. The transactional overloads turn every failing step into an
' exception, log it with Utility.LogRecord and return False or -1, so the wrappers act only on
' that return value. InserisciRigaAllegatoPremio writes the link row and is shared by insert,
' archiving and copy, and the last methods read a premio's notes from dt_premi_note through
' FunzioniCommenti.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Runtime.Serialization.Formatters
Imports Ionic.Zip
Imports System.Math
Imports System.Collections.Specialized
Imports Siberix
Imports Siberix.ReportWriter

Partial Public Class FunzioniPremi
#Region "Dichiarazioni Variabili"
#End Region

#Region "Gestione Allegati PREMIO"
    ''' <summary>
    ''' Wrapper that returns True only when both transactions commit. On any failure it rolls back
    ''' whichever transactions were started, logs the error and returns False. DataDocumento is an
    ''' Integer here and is passed on unchanged to SalvaFile.
    ''' </summary>
    Public Function InserisciAllegatoPremio(ByVal KPremio As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        'istanzio una connessione al DB Dati
        Dim DBDati As New OdbcConnection
        ' The transaction stays Nothing until BeginTransaction succeeds, so the Catch block rolls
        ' back only transactions that were really started; if the archive connection fails to
        ' open, only the data transaction is rolled back.
        Dim DBDatiTran As OdbcTransaction = Nothing
        'istanzio una connessione al DB Archivio
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            'inizializzo la transazione sul DB Dati
            DBDatiTran = DBDati.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            'inizializzo la transazione sul DBArchivio
            DBArchivioTran = DBArchivio.BeginTransaction
            ' The inner overload catches and logs its own errors and returns False, so throwing
            ' here is what turns that False into a rollback of both databases.
            If Not InserisciAllegatoPremio(DBDati, DBDatiTran, DBArchivio, DBArchivioTran, KPremio, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo) Then
                Throw New Exception("er_InserisciAllegato")
            End If
            'eseguo il commit in DBDati
            DBDatiTran.Commit()
            ' Cleared right after its commit so that, if the archive commit then fails, the Catch
            ' block does not try to roll back a data transaction that is already committed.
            DBDatiTran = Nothing
            DBArchivioTran.Commit()
            DBDati.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            'eseguo il rollback in DBDati
            If DBDatiTran IsNot Nothing Then
                DBDatiTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Finally closes whichever connection is still open on every exit path, including the
            ' Return inside the Catch block.
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs inside the caller's transactions. It checks that the premio exists, saves the uploaded
    ''' file as a document linked to the premio key and its EntitaRif, sets the document search
    ''' filters, then writes the dt_premi_all row. The first failing step throws, is logged, and
    ''' False is returned so the caller can roll back.
    ''' </summary>
    Public Function InserisciAllegatoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal KPremio As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Try
            'recupero le informazioni sul premio
            Dim StrutturaPremio As Premio
            Dim FunzioniDoc As FunzioniDocumentale

            StrutturaPremio = RecuperaPremio(DBdata, DBdataTran, KPremio)
            ' A Chiave of 0 or less from RecuperaPremio is treated as the premio not being found.
            If StrutturaPremio.Chiave <= 0 Then
                Throw New Exception("er_RecuperaPremio")
            End If
            FunzioniDoc = New FunzioniDocumentale(Login)

            ' Concatenating with "" turns Nothing into an empty string, so the LastIndexOf and
            ' Substring calls below do not fail on a null argument; an empty name gives an empty
            ' Estensione and an empty OriginalFileName.
            Dim NomeFileCaricato As String = OriginalUploadedFile & ""
            ' Estensione keeps the leading dot, for example "C:\tmp\a.b.pdf" gives ".pdf" and
            ' OriginalFileName gives "a.b.pdf". A name without a dot after the last backslash gets
            ' an empty extension.
            Dim Estensione As String = If(NomeFileCaricato.LastIndexOf(".") > NomeFileCaricato.LastIndexOf("\"), NomeFileCaricato.Substring(NomeFileCaricato.LastIndexOf("."), NomeFileCaricato.Length - NomeFileCaricato.LastIndexOf(".")), "")
            ' With no backslash LastIndexOf returns -1, so Substring(0) keeps the whole string;
            ' "report.pdf" stays "report.pdf".
            Dim OriginalFileName As String = NomeFileCaricato.ToString.Substring(NomeFileCaricato.LastIndexOf("\") + 1)

            Dim CodiceDocumento As Integer
            Dim FileFinale As String
            ' The temporary file reference arrives encrypted. The decrypted text is what SalvaFile
            ' receives, in the same argument position where ArchiviaDocPremio passes IndirizzoTemp
            ' and CopiaAllegatoPremio passes a file path.
            FileFinale = Utility.DecryptData(FileTemporaneo)


            ' The extension is passed without its dot (".pdf" becomes "pdf"), with version 0 and
            ' the premio Chiave as owner.
            CodiceDocumento = FunzioniDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, OriginalFileName, FileFinale, 0, DescrizioneAllegato, (TipoDocumento & ""), NumeroDocumento, "", StrutturaPremio.Chiave, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, StrutturaPremio.EntitaRif, 0)
            ' A code of 0 is the failure value from SalvaFile. The search filters are set with the
            ' premio's EntitaRif only after a non-zero code.
            If CodiceDocumento = 0 Then
                Throw New Exception("er_SalvaFile")
            Else
                'imposto i filtri di ricerca
                If Not FunzioniDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, StrutturaPremio.EntitaRif, "") Then
                    Throw New Exception("er_SettaFiltriRicercaDocumento")
                End If
            End If

            ' In VB a comparison binds tighter than Not, so this reads Not (result > 0) and throws
            ' on the -1 that InserisciRigaAllegatoPremio returns on failure.
            If Not InserisciRigaAllegatoPremio(DBdata, DBdataTran, StrutturaPremio.Chiave, CodiceDocumento, DescrizioneAllegato, TipoDocumento) > 0 Then
                Throw New Exception("er_inserisciallegato")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one dt_premi_all row linking a premio to a document and returns the new row key, or
    ''' -1 after logging any error. It works only on the caller's data connection and transaction,
    ''' so it commits nothing itself.
    ''' </summary>
    Public Function InserisciRigaAllegatoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kpremio As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        Try
            Dim sql As String
            Dim RIns As Integer
            Dim CMD As OdbcCommand
            'recupero l'eventuale valore massimo
            Dim M As Integer = 1
            ' The new key is MAX(CHIAVE)+1, read on the caller's transaction. With a MAX of 41 the
            ' row gets 42. On an empty table MAX returns DBNull, which & "" turns into "", so M
            ' stays 1.
            sql = "SELECT MAX(CHIAVE) FROM dt_premi_all"
            CMD = New OdbcCommand(sql, DBdata, DBdataTran)
            Dim CurVal As String = CMD.ExecuteScalar & ""
            If CurVal.Trim <> "" Then
                M = Integer.Parse(CurVal) + 1
            End If
            ' ODBC parameters are positional: each ? is filled in the order the AddWithValue calls
            ' run, whatever names they carry. The five Adds below must therefore stay in the order
            ' PWUTENTE, PWPROGRAMMA, DITTA, DESCRIZIONE, TIPODOCUMENTO. The integers M, Kpremio
            ' and CodiceDocumento are written into the statement text directly.
            sql = "INSERT INTO dt_premi_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEPREMIO,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            sql += " VALUES(0,'','',"
            sql += "CURRENT_TIMESTAMP,?,?,"
            sql += "?,'',"
            sql += M & ","
            sql += Kpremio & ","
            sql += CodiceDocumento & ","
            sql += "?,"
            sql += "?)"

            CMD = New OdbcCommand(sql, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Description and type pass through Utility.ValidateString with the Testo match type
            ' before they are stored.
            CMD.Parameters.AddWithValue("DESCRIZIONE", Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.Testo) & "")
            CMD.Parameters.AddWithValue("TIPODOCUMENTO", Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.Testo) & "")
            RIns = CMD.ExecuteNonQuery()
            ' Exactly one inserted row is required; any other count becomes an exception, so the
            ' method returns -1.
            If RIns <> 1 Then
                Throw New Exception("er_inseriscirigaallegatoPremio")
            End If
            Return M
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Every other path returns M, which is at least 1, so callers can treat any result of
            ' 0 or less as failure.
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' DataDocumento comes in as a String and is converted with CInt inside the Try. A non-numeric
    ''' value therefore raises an error, rolls back both transactions and yields False.
    ''' </summary>
    Public Function ModificaAllegatoPremio(ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDatatran As OdbcTransaction = Nothing
        Dim DBArch As New OdbcConnection
        Dim DBArchTran As OdbcTransaction = Nothing
        Dim esito As Boolean
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDatatran = DBdata.BeginTransaction
            DBArch.ConnectionString = Login.DBArchivioString
            DBArch.Open()
            DBArchTran = DBArch.BeginTransaction

            If Not ModificaAllegatoPremio(DBdata, DBDatatran, DBArch, DBArchTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, CInt(DataDocumento), TipoDocumento) Then
                Throw New Exception("ER_ModificaAllegatoPremio")
            End If
            DBDatatran.Commit()
            DBDatatran = Nothing
            DBArchTran.Commit()
            DBArchTran = Nothing
            DBdata.Close()
            DBArch.Close()
            esito = True
        Catch ex As Exception
            ' Both transaction variables are cleared after their commits, so only transactions not
            ' yet committed are rolled back here.
            If DBDatatran IsNot Nothing Then DBDatatran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            esito = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try
        Return esito
    End Function

    ''' <summary>
    ''' Has the same shape as the insert and delete overloads. It forwards to the data-only overload
    ''' below, reordering the arguments to match that signature, and does no archive work itself.
    ''' </summary>
    Public Function ModificaAllegatoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        Dim Esito As Boolean
        Try
            If Not ModificaAllegatoPremio(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then
                Throw New Exception("ER_ModificaAllegatoPremio")
            End If
            Esito = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Esito = False
        End Try
        Return Esito
    End Function
    ''' <summary>
    ''' Updates an attachment in two places on the data transaction: first the dt_premi_all row
    ''' found by ChiaveAllegato, then the attributes of the linked document. The document is looked
    ''' up first, so a ChiaveDocumento that returns Codice &lt;= 0 stops the method before anything
    ''' is written.
    ''' </summary>
    Public Function ModificaAllegatoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Chiave As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Dim FunzioniDocumentali As FunzioniDocumentale
        Dim StrutturaDocumento As FunzioniDocumentale.DocumentProperty
        Try
            FunzioniDocumentali = New FunzioniDocumentale(Login)
            StrutturaDocumento = FunzioniDocumentali.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            If StrutturaDocumento.Codice <= 0 Then
                Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            End If
            Dim StrSQL As String
            Dim CMD As OdbcCommand
            StrSQL = "UPDATE dt_premi_all SET"

            StrSQL += " PWDATA=CURRENT_TIMESTAMP,"
            StrSQL += " PWUTENTE=?,"
            StrSQL += " PWPROGRAMMA=?,"
            StrSQL += " DESCRIZIONE=?,"
            StrSQL += " TIPODOCUMENTO=?"
            ' ChiaveAllegato is an Integer concatenated into the statement. The four ?
            ' placeholders are filled positionally by the Adds below, in the order PWUTENTE,
            ' PWPROGRAMMA, DESCRIZIONE, TIPODOCUMENTO.
            StrSQL += " WHERE CHIAVE = " & ChiaveAllegato
            CMD = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("DESCRIZIONE", Descrizione & "")
            CMD.Parameters.AddWithValue("TIPODOCUMENTO", Tipo & "")
            ' Requires exactly one updated row, so a key that matches no attachment fails here and
            ' the wrapper rolls back.
            If CMD.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If

            ' The document's own EleIntestatario is passed back unchanged, so only its type,
            ' number, date and description are changed.
            If Not FunzioniDocumentali.ModificaAttributiFile(DBdata, DBdataTran, StrutturaDocumento.Codice, Tipo, Numero, Data, Descrizione, StrutturaDocumento.EleIntestatario, 0) Then
                Throw New Exception("er_ModificaAttributiFile_" & StrutturaDocumento.Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chiave is the attachment key as text; the transactional overload converts it to Integer.
    ''' </summary>
    Public Function EliminaAllegatoPremio(ByVal Chiave As String) As Boolean
        'istanzio una connessione al DB Dati
        Dim DBDati As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        'istanzio una connessione al DB Archivio
        Dim descr As String = "EliminaAllegato"
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            'inizializzo la transazione sul DB Dati
            DBDatiTran = DBDati.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            'inizializzo la transazione sul DBArchivio
            DBArchivioTran = DBArchivio.BeginTransaction
            If Not EliminaAllegatoPremio(DBDati, DBDatiTran, DBArchivio, DBArchivioTran, Chiave) Then
                Throw New Exception("er_EliminaAllegato")
            End If
            'eseguo il commit in DBDati
            DBDatiTran.Commit()
            DBDatiTran = Nothing
            DBArchivioTran.Commit()
            DBDati.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            'eseguo il rollback in DBDati
            If DBDatiTran IsNot Nothing Then
                DBDatiTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes an attachment. It reads the attachment row, deletes the dt_premi_all rows that match
    ''' its document code, then deletes the stored document through FunzioniDocumentale on both
    ''' connections; if any step fails, the caller rolls back both databases.
    ''' </summary>
    Public Function EliminaAllegatoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim StrutturaAllegatoPremio As AllegatoPremio
            ' CInt raises an error on non-numeric text; the error is caught below, logged, and
            ' False is returned.
            StrutturaAllegatoPremio = RecuperaAllegatoPremio(DBdata, DBdataTran, CInt(Chiave))
            If StrutturaAllegatoPremio.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAllegatoPremio_" & Chiave)
            Else
                Dim ListaCampi As New Collections.Specialized.StringCollection()
                ' The delete condition is built on the attachment's CODICEDOCUMENTO, not on its
                ' CHIAVE, so the filter matches every row that points at the same document. A
                ' deleted count of 0 or less is treated as failure.
                ListaCampi.Add("CODICEDOCUMENTO=" & StrutturaAllegatoPremio.CodiceDocumento)
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_premi_all", ListaCampi) <= 0 Then
                    Throw New Exception("er_delete_dt_premi_all_" & Chiave)
                Else
                    Dim FunzioniDocumentali As New FunzioniDocumentale(Login)
                    ' The document is removed only after the row deletion succeeded. Both steps
                    ' run in the caller's transactions, so a failure in either lets the wrapper
                    ' undo both.
                    If Not FunzioniDocumentali.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, StrutturaAllegatoPremio.CodiceDocumento) Then
                        Throw New Exception("er_EliminaFile_" & StrutturaAllegatoPremio.CodiceDocumento)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that returns 0 when the inner overload succeeds and -1 otherwise. On failure the
    ''' error is logged first, then both transactions are rolled back.
    ''' </summary>
    Public Function ArchiviaDocPremio(ByVal KPremio As Integer, ByVal IndirizzoTemp As String, ByVal InserisciAllegato As Boolean, ByVal InserisciInTransitoInvioMail As Boolean, ByVal OriginalUploaded As String) As Integer
        'Function che effettua lo spostamento della rappresentazione digitale associata al rapporto (che si trova in formato temporaneo in work) e avvia la procedura di copia e di salvataggio da WORK ad ARCHIVIO
        'INPUT:'KPremio=chiave del premio associato
        'IndirizzoTemp=percorso dove prelevare la rappresentazione digitale
        'InserisciAllegato=Valore che indica se inserire una riga nella tabella degli allegati per il premio in esame
        'InserisciInTransitoInvioMail=Valore booleano che indica se inserire il file in coda per l'invio mail
        'OUTPUT: ' 0=OK <0 ERRORE
        Dim DBData As New OdbcConnection
        Dim DBArch As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchTran As OdbcTransaction = Nothing
        Try
            ' This wrapper reads Login.DBAzienda2String for the data connection, while the other
            ' wrappers in this class use Login.DBAziendaString.
            DBData.ConnectionString = Login.DBAzienda2String
            DBArch.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBArch.Open()
            'gestisco il caso in cui è attiva la transazione
            DBDataTran = DBData.BeginTransaction
            DBArchTran = DBArch.BeginTransaction
            Dim CodiceDocumento As Integer
            CodiceDocumento = ArchiviaDocPremio(DBData, DBDataTran, DBArch, DBArchTran, KPremio, IndirizzoTemp, InserisciAllegato, InserisciInTransitoInvioMail, OriginalUploaded)
            ' The inner overload returns 0 on success and -1 on failure. CodiceDocumento therefore
            ' holds a status, not a document code, and 0 is what the caller gets back.
            If CodiceDocumento < 0 Then
                Throw New Exception("er_ArchiviaDocPremio_" & KPremio)
            End If
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchTran.Commit()
            DBArchTran = Nothing
            DBData.Close()
            DBArch.Close()
            Return CodiceDocumento
        Catch ex As Exception
            'gestisco il caso in cui è attiva la transazione
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try
    End Function


    ''' <summary>
    ''' Replaces the premio's "PREMIO" document with the file at IndirizzoTemp while keeping a
    ''' version chain. An existing document is taken out of the mail and transit queues, the new
    ''' file is saved one version higher, and the previous one is then marked obsolete. When
    ''' InserisciAllegato is True, a dt_premi_all row is also written for the new document.
    ''' </summary>
    Public Function ArchiviaDocPremio(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal KPremio As Integer, ByVal IndirizzoTemp As String, ByVal InserisciAllegato As Boolean, ByVal InserisciInTransitoInvioMail As Boolean, ByVal OriginalUploaded As String) As Integer
        'Function che effettua lo spostamento della rappresentazione digitale associata al rapporto (che si trova in formato temporaneo in work) e avvia la procedura di copia e di salvataggio da WORK ad ARCHIVIO
        'INPUT:'KPremio=chiave del premio associato
        'IndirizzoTemp=percorso dove prelevare la rappresentazione digitale
        'InserisciAllegato=Valore che indica se inserire una riga nella tabella degli allegati per il premio in esame
        'InserisciInTransitoInvioMail=Valore booleano che indica se inserire il file in coda per l'invio mail
        'OUTPUT: ' 0=OK <0 ERRORE
        Try

            Dim FunzioniDoc As New FunzioniDocumentale(Login)
            Dim FunzioniAna As New FunzioniAnagrafiche(Login)
            Dim FunzioniDocInvio As New FunzioniInvioDocumenti(Login)
            'recupero dati sul rapporto
            Dim StrutturaPremio As Premio
            StrutturaPremio = RecuperaPremio(DBData, DBDataTran, KPremio)
            If StrutturaPremio.Chiave <= 0 Then
                'errore nel recupero dati sul rapporto
                Throw New Exception("er_RecuperaPremio_" & KPremio)
            End If
            'qui sono sicuro che esiste il premio associato

            'recupero il documento associatogli
            Dim DocumentProperty As FunzioniDocumentale.DocumentProperty
            ' Looks up the current document stored for this premio under the "PREMIO" type. A
            ' Codice of 0 or less means none exists yet.
            DocumentProperty = FunzioniDoc.PrelevaDocumentoDaChiaveDoc(DBData, DBDataTran, StrutturaPremio.Chiave, "PREMIO")
            'ricerco eventuali file
            If DocumentProperty.Codice > 0 Then
                'se per caso avessi un file precedente 
                If DocumentProperty.Versione = -1 Then
                    'si tratta di una cancellazione logica
                    If Not FunzioniDoc.EliminaFile(DBData, DBDataTran, DBArch, DBArchTran, DocumentProperty) Then Throw New Exception("er_EliminaFile_" & DocumentProperty.Codice)
                Else
                    'lo elimino dalla coda di invio mail
                    If Not FunzioniDocInvio.EliminaListaDocumentiDaAreaDiInvioMail(DBData, DBDataTran, DocumentProperty.Codice, False) Then
                        ' Both queue removals use the old document code. A False from either
                        ' aborts the whole archiving, and the wrapper rolls back.
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & DocumentProperty.Codice)
                    End If
                    'lo elimino dall'area di transito
                    If Not FunzioniDocInvio.EliminaListaDocumentiDaAreaDiTransito(DBData, DBDataTran, DocumentProperty.Codice, False) Then
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & DocumentProperty.Codice)
                    End If
                End If
            End If
            ' A Versione of -1 skips the whole save block. After the EliminaFile branch above, the
            ' method then returns 0 without storing the file at IndirizzoTemp.
            If DocumentProperty.Versione <> -1 Then
                'effetto il salvataggio del nuovo file (copiato da WORK)
                Dim CodiceDocumentoSalvato As Integer
                Dim VersioneDocumento As Integer = 0
                If DocumentProperty.Codice > 0 Then
                    'devo settare un'altra versione
                    VersioneDocumento = DocumentProperty.Versione + 1
                End If
                Dim Nome As String = ""
                Dim Estensione As String = ""
                Nome = "PRV_" & StrutturaPremio.EntitaRif
                If VersioneDocumento > 0 Then
                    Nome += "_" & VersioneDocumento
                End If
                Dim descr As String = ""
                descr = StrutturaPremio.Tipologia & " " & StrutturaPremio.Oggetto
                ' The extension comes from OriginalUploaded only when an attachment row is also
                ' requested; otherwise the stored file is named and typed as pdf.
                If InserisciAllegato = True AndAlso OriginalUploaded <> "" Then
                    'attingo il nome del file dalla stringa OriginalUploaded 
                    Estensione = OriginalUploaded.Substring(OriginalUploaded.LastIndexOf(".") + 1, OriginalUploaded.Length - OriginalUploaded.LastIndexOf(".") - 1)
                    Nome += "." & Estensione
                Else
                    Estensione = "pdf"
                    Nome += ".pdf"

                End If
                ' The name passes through ValidateString with the Nome match type. The premio's
                ' ValiditaDa is used as the document date and the premio Chiave as its owner.
                CodiceDocumentoSalvato = FunzioniDoc.SalvaFile(DBData, DBDataTran, DBArch, DBArchTran, Utility.ValidateString(Nome, TelnoVan.TelnoVan.MatchType.Nome), IndirizzoTemp, StrutturaPremio.Chiave, descr, StrutturaPremio.Tipologia, "", "PREMIO", StrutturaPremio.Chiave, Login.Utente, VersioneDocumento, Estensione, StrutturaPremio.ValiditaDa, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, StrutturaPremio.EntitaRif, 0)

                If Not CodiceDocumentoSalvato > 0 Then
                    Throw New Exception("er_SalvaFile")
                End If
                ' Only a new version (greater than 0) has a predecessor to mark obsolete; a first
                ' version skips this call.
                If VersioneDocumento > 0 Then
                    'setto obsoleto il precedente documento associato al premio in questione
                    If Not FunzioniDoc.SettaObsoletoXNewVersione(DBData, DBDataTran, "PREMIO", StrutturaPremio.Chiave, CodiceDocumentoSalvato) Then
                        Throw New Exception("er_SettaObsoletoXNewVersione_" & CodiceDocumentoSalvato)
                    End If
                End If
                If InserisciAllegato Then
                    'inserisco una riga nella tabella degli allegati '
                    Dim Esito As Integer = 0
                    ' The attachment row reuses the description built from Tipologia and Oggetto
                    ' and the fixed type "PREMIO".
                    Esito = InserisciRigaAllegatoPremio(DBData, DBDataTran, StrutturaPremio.Chiave, CodiceDocumentoSalvato, descr, "PREMIO")
                    If Esito <= 0 Then
                        Throw New Exception("er_InserisciRigaAllegatoPremio")
                    End If
                End If
            End If
            Return 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Wrapper that copies an attachment to another premio. It returns the key of the new
    ''' dt_premi_all row, or -1 after rolling back both transactions.
    ''' </summary>
    Public Function CopiaAllegatoPremio(ByVal ChiaveAllegato As Integer, ByVal ChiavePremioDestinazione As Integer) As Integer
        Dim DBDati As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        'istanzio una connessione al DB Archivio
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try

            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            'inizializzo la transazione sul DB Dati
            DBDatiTran = DBDati.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            'inizializzo la transazione sul DBArchivio
            DBArchivioTran = DBArchivio.BeginTransaction
            Dim KDampliato As Integer
            KDampliato = CopiaAllegatoPremio(DBDati, DBDatiTran, DBArchivio, DBArchivioTran, ChiaveAllegato, ChiavePremioDestinazione)
            If KDampliato <= 0 Then
                Throw New Exception("er_CopiaAllegatoTicket")
            End If
            'eseguo il commit in DBDati
            DBDatiTran.Commit()
            DBDatiTran = Nothing
            DBArchivioTran.Commit()
            DBDati.Close()
            DBArchivio.Close()

            Return KDampliato
        Catch ex As Exception
            'eseguo il rollback in DBDati
            If DBDatiTran IsNot Nothing Then
                DBDatiTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Variant for a caller that holds only the data transaction. It opens and owns the archive
    ''' connection, commits the archive work itself, and leaves DBdataTran for the caller, so the
    ''' archive changes are already committed when the caller decides about the data transaction.
    ''' </summary>
    Public Function CopiaAllegatoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiavePremioDestinazione As Integer) As Integer
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            'inizializzo la transazione sul DBArchivio
            DBArchivioTran = DBArchivio.BeginTransaction
            Dim CodiceAllegato As Integer
            CodiceAllegato = CopiaAllegatoPremio(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveAllegato, ChiavePremioDestinazione)
            If CodiceAllegato <= 0 Then
                Throw New Exception("er_CopiaAllegatoPremio")
            End If
            'eseguo il commit in DBArchivio
            DBArchivioTran.Commit()
            DBArchivio.Close()
            Return CodiceAllegato
        Catch ex As Exception
            'eseguo il rollback in DBArchivio
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies one attachment. It reads the attachment row and its document properties, finds the
    ''' stored file path in the archive, saves that file again as a new document owned by
    ''' ChiavePremioDestinazione, and inserts a dt_premi_all row for it. It returns the new row key,
    ''' or -1 on failure.
    ''' </summary>
    Public Function CopiaAllegatoPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiavePremioDestinazione As Integer) As Integer
        Try

            'Recupero CHIAVE dalla tabella dt_premi_all    
            Dim M As Integer = 1
            Dim sql As String
            Dim CMD As OdbcCommand

            sql = "SELECT MAX(CHIAVE) FROM dt_premi_all"
            CMD = New OdbcCommand(sql, DBdata, DBdataTran)
            Dim CurVal As String = CMD.ExecuteScalar & ""
            If CurVal.Trim <> "" Then
                M = Integer.Parse(CurVal) + 1
            End If

            'recupero l'allegato da copiare
            Dim StrutturaAllegato As AllegatoPremio
            Dim FunzioniDoc As FunzioniDocumentale
            FunzioniDoc = New FunzioniDocumentale(Login)
            StrutturaAllegato = RecuperaAllegatoPremio(DBdata, DBdataTran, ChiaveAllegato)
            If StrutturaAllegato.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAllegatoPremio_" & ChiaveAllegato)
            End If

            Dim FunzioniDocumentali As FunzioniDocumentale
            Dim StrutturaDocumento As FunzioniDocumentale.DocumentProperty

            FunzioniDocumentali = New FunzioniDocumentale(Login)

            ' The source document is read through the attachment's CodiceDocumento; its Codice is
            ' then used to locate the stored file.
            StrutturaDocumento = FunzioniDocumentali.ProprietaDocumento(DBdata, DBdataTran, StrutturaAllegato.CodiceDocumento)

            Dim ChiaveDoc As Integer = 0
            Dim PercorsoStandardFile As String = ""

            'carico il file dal PWarchivio
            Dim FileName As String = ""
            PercorsoStandardFile = FunzioniDocumentali.RecuperaFileFromPWArchivio(DBdata, DBdataTran, StrutturaDocumento.Codice)
            ' Concatenating with "" turns a Nothing result into an empty string, so the emptiness
            ' test below covers both cases and sends them to the error branch.
            PercorsoStandardFile = (PercorsoStandardFile & "").ToString
            If PercorsoStandardFile.Trim <> "" Then
                FileName = PercorsoStandardFile
                ' Keeps the extension with its dot, so "D:\arch\x.pdf" gives ".pdf"; the dot is
                ' stripped when the value is passed to SalvaFile. A path with no dot at all gives
                ' an empty extension.
                Dim Estensione As String = If(FileName.LastIndexOf(".") >= 0, FileName.Substring(FileName.LastIndexOf("."), FileName.Length - FileName.LastIndexOf(".")), "")
                Dim OriginalFileName As String = FileName.ToString.Substring(FileName.LastIndexOf("\") + 1)
                Dim CodiceDocumento As New Long
                Dim Descrizione As String = "Allegato Premio"


                ' The new document keeps the source description and falls back to "Allegato
                ' Premio" when that is blank. The new dt_premi_all row instead copies the
                ' attachment row's own description.
                If (StrutturaDocumento.Descrizione & "").Trim <> "" Then
                    Descrizione = StrutturaDocumento.Descrizione
                End If
                ' The copy is saved as version 0 with the source document's type, number and date,
                ' owned by the destination premio key.
                CodiceDocumento = FunzioniDoc.SalvaFile(DBdata, DBdataTran, DBArch, DBArchTran, OriginalFileName, FileName, 0, Descrizione, StrutturaDocumento.TipoDocumento, StrutturaDocumento.Numero, "", ChiavePremioDestinazione, Login.Utente, 0, (Estensione.Replace(".", "")), StrutturaDocumento.Data, FunzioniDocumentale.TipoPercorso.PWArchivio)
                If CodiceDocumento = 0 Then Throw New Exception("er_SalvaFile")
                'duplico il record associato all'ALLEGATO PREMIO
                ChiaveDoc = InserisciRigaAllegatoPremio(DBdata, DBdataTran, ChiavePremioDestinazione, CodiceDocumento, StrutturaAllegato.Descrizione, StrutturaDocumento.TipoDocumento)
                ' If the link row fails, this throws, so the caller rolls back both the row and
                ' the newly saved document.
                If ChiaveDoc <= 0 Then
                    Throw New Exception("er_inserisciallegato")
                End If
            Else
                'non ho il percorso del file su PWArchivio 
                Throw New Exception("er_RecuperaFileFromPWArchivio_" & StrutturaDocumento.Codice)
            End If
            Return ChiaveDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens its own data connection without a transaction, delegates to the transactional overload
    ''' with Nothing, and returns Nothing on failure. The shape of the returned list depends on
    ''' ModalitaRestituzione.
    ''' </summary>
    Public Function RecuperaCommentiPremio(ByVal KPremio As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        'Funzione che si occupa di recuperare i commenti legati all'entità dt_premi_note in un array list
        'ModalitaRestituzione=0 allora restituisce un textbox
        'ModalitaRestituzione=1 allora restituisce le note concatenate
        'ModalitaRestituzione=2 allora restituisce un combobox
        'ModalitaRestituzione=3 allora restituisce null
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Elenco As ArrayList
            Elenco = RecuperaCommentiPremio(DBData, Nothing, KPremio, ModalitaRestituzione)
            DBData.Close()
            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overload for a caller that already has an open connection; it passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaCommentiPremio(ByRef DBData As OdbcConnection, ByVal KPremio As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        'Funzione che si occupa di recuperare i commenti legati all'entità dt_premi_note in un array list
        'ModalitaRestituzione=0 allora restituisce un textbox
        'ModalitaRestituzione=1 allora restituisce le note concatenate
        'ModalitaRestituzione=2 allora restituisce un combobox
        'ModalitaRestituzione=3 allora restituisce null
        Try
            Return RecuperaCommentiPremio(DBData, Nothing, KPremio, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Asks FunzioniCommenti.PrelevaNote for the dt_premi_note rows whose CHIAVEPREMIO equals
    ''' KPremio, passing CHIAVE, DATACREAZIONE and UTENTECREAZIONE as the field list. On error it
    ''' logs and returns Nothing.
    ''' </summary>
    Public Function RecuperaCommentiPremio(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPremio As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        'Funzione che si occupa di recuperare i commenti legati all'entità dt_premi_note in un array list
        'ModalitaRestituzione=0 allora restituisce un textbox
        'ModalitaRestituzione=1 allora restituisce le note concatenate
        'ModalitaRestituzione=2 allora restituisce un combobox
        'ModalitaRestituzione=3 allora restituisce null
        Try
            Dim FunzioniCommenti As FunzioniCommenti
            Dim ListaWhere As StringCollection
            Dim ListaCampi As StringCollection
            ListaWhere = New StringCollection()
            'Ricerca per chiave 
            ListaWhere.Add("CHIAVEPREMIO=" & KPremio)
            FunzioniCommenti = New FunzioniCommenti(Login)
            ListaCampi = New StringCollection()
            ListaCampi.Add("CHIAVE")
            ListaCampi.Add("DATACREAZIONE")
            ListaCampi.Add("UTENTECREAZIONE")
            Return FunzioniCommenti.PrelevaNote(DBData, DBDataTran, "dt_premi_note", ModalitaRestituzione, ListaWhere, ListaCampi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region
#Region "Gestione Commenti Premio"
    ''' <summary>
    ''' Opens a data connection and delegates to the overload that takes a connection, a Nothing
    ''' transaction and the comment key. It returns that list, or Nothing after logging any error.
    ''' </summary>
    Public Function RecuperaCommentoPremio(ByVal ChiaveCommento As Integer) As ArrayList
        'INPUT:'ChiaveCommento=Chiave del commento
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Elenco As ArrayList
            Elenco = RecuperaCommentoPremio(DBData, Nothing, ChiaveCommento)
            DBData.Close()
            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
#End Region


End Class
