' Handles texts, edit locks and alerts tied to dt_premi rows over ODBC, using the company database
' and, for document files, an archive database. Most operations are pairs: a public wrapper opens
' connections from Login, begins transactions, calls the overload that takes those connections,
' then commits or rolls back and closes in Finally. Inner overloads log exceptions and return
' False, 0 or Nothing instead of throwing, so each wrapper tests the result and throws to reach
' its rollback. Locks are tagged "GestionePremi" plus a session ID, and
' ImpostaModalitaSchedaPremio combines the lock check, locking and unlocking to pick view or edit
' mode.
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniPremi

#Region "Dichiarazioni"
#End Region

#Region "Gestione Testo Premio"

    ''' <summary>
    ''' Opens both databases, each with its own transaction, so that the document deletion in the
    ''' archive and the row deletion in the company database are committed together or rolled back
    ''' together. Returns True only when the inner delete and both commits succeed.
    ''' </summary>
    Public Function EliminaTestoPremio(ByVal Key As Integer, ByVal TipoTesto As TipoTestoPremio, ByVal Lingua As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

        Try
            'Open DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' The inner overload reports failure by returning False rather than by throwing, so
            ' this throw is what sends control to the Catch and rolls back both transactions.
            If Not EliminaTestoPremio(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Key, TipoTesto, Lingua) Then Throw New Exception("er_EliminaTestoPremio")

            DBdataTran.Commit()
            ' Clearing the reference right after commit keeps the Catch from calling Rollback on
            ' an already committed transaction if the archive commit below throws.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            ' A transaction stays Nothing if the failure happened before BeginTransaction, for
            ' example when Open throws, so only transactions that were actually started are rolled
            ' back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers the paths where an exception skipped the explicit Close calls in the Try
            ' block.
            If Not DBArchivio.State = ConnectionState.Closed Then DBArchivio.Close()
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transactions and never commits. It loads the text of the requested
    ''' kind and language, deletes its document through FunzioniDocumentale.EliminaFile, and only
    ''' then deletes the dt_premi_testo row by CHIAVE. Because of this order, a failed file deletion
    ''' leaves the row in place.
    ''' </summary>
    Public Function EliminaTestoPremio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal Key As Integer, ByVal TipoTesto As TipoTestoPremio, ByVal Lingua As String) As Boolean
        Try
            Dim CodiceErrore As Integer = 0

            Dim Testo As TestoPremio = RecuperaTestoPremio(DBdata, DBdataTran, Key, Lingua, TipoTesto)
            ' A Chiave of zero or less is treated as no matching text, and the key and language
            ' are put into the message for the log.
            If Not Testo.Chiave > 0 Then Throw New Exception("er_RecuperaTestoPremio_" & Key & "_" & Lingua)

            Dim GestioneDocumentale As New FunzioniDocumentale(Login)
            If Not GestioneDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Testo.CodiceDocumento) Then Throw New Exception("er_EliminaFile_" & Testo.CodiceDocumento)

            Dim DeleteWhere As New System.Collections.Specialized.StringCollection
            DeleteWhere.Add("CHIAVE=" & Testo.Chiave)
            ' Only a negative result from DeleteRecord counts as failure, so a delete that matches
            ' zero rows still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_premi_testo", DeleteWhere, True) < 0 Then Throw New Exception("er_DeleteRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern as EliminaTestoPremio: both databases are opened, the inner release
    ''' runs inside two transactions, and both are committed or both rolled back.
    ''' </summary>
    Public Function RilasciaTestoPremio(ByVal KPremio As Integer, ByVal Lingua As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not RilasciaTestoPremio(DBdata, DBdataTran, DBArchivio, DBArchivioTran, KPremio, Lingua) Then Throw New Exception("er_RilasciaTestoPremio")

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
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not DBArchivio.State = ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Copies the temporary text of a record and language into its current text. It locates the
    ''' temporary document's file on disk. If a current text already exists, a copy of that file
    ''' replaces the current document. Otherwise a new current text is inserted from the file's
    ''' contents. Nothing is committed here.
    ''' </summary>
    Public Function RilasciaTestoPremio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal KPremio As Integer, ByVal Lingua As String) As Boolean
        Try
            Dim GestioneDocumentale As New FunzioniDocumentale(Login)
            Dim CodiceErrore As Integer = 0

            'Recupero il testo temporaneo per il premio
            Dim TestoTemporaneo As TestoPremio = RecuperaTestoPremio(DBdata, DBdataTran, KPremio, Lingua, TipoTestoPremio.Temporaneo)
            ' The temporary text is required. Without it there is nothing to release, so the
            ' method fails before touching the current text.
            If Not TestoTemporaneo.Chiave > 0 Then Throw New Exception("er_RecuperaTestoPremio")

            'Recupero il documento temporaneo
            Dim DocTemp As FunzioniDocumentale.DocumentProperty = GestioneDocumentale.ProprietaDocumento(DBdata, DBdataTran, TestoTemporaneo.CodiceDocumento)
            ' A document Codice of zero or less means the document properties could not be loaded.
            If Not DocTemp.Codice > 0 Then Throw New Exception("er_ProprietaDocumento")

            Dim NomeFile As String = DocTemp.File
            ' A relative document path is joined to Login.RootPath with a backslash, while an
            ' absolute one is used as is. For example, a File of "docs\t.txt" under a RootPath of
            ' "C:\app" resolves to "C:\app\docs\t.txt".
            If DocTemp.TipoPercorso = FunzioniDocumentale.TipoPercorso.Relativo Then NomeFile = Me.Login.RootPath & "\" & DocTemp.File

            'Recupero il testo attuale
            Dim Testo As TestoPremio = RecuperaTestoPremio(DBdata, DBdataTran, KPremio, Lingua, TipoTestoPremio.Attuale)

            ' A positive Chiave means a current text already exists, so its document is
            ' overwritten instead of a new text row being created.
            If Testo.Chiave > 0 Then
                'Esiste già un testo attuale. Salvo una copia e sovrascrivo
                Dim NomeFileSalva As String = Utility.CreatePath(TypePath.PathLocale, "GENERIC", "", "", 0, "") & "Testo_" & Now.ToString("yyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & ".txt"
                ' When the temporary file is missing no copy is made, but the overwrite call below
                ' still runs with the new file name.
                If IO.File.Exists(NomeFile) Then IO.File.Copy(NomeFile, NomeFileSalva, True)
                ' The path type is Assoluto because NomeFileSalva is already a full local path.
                ' The result is converted to Integer, and zero or less counts as failure.
                CodiceErrore = CInt(GestioneDocumentale.SovraScriviFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Testo.CodiceDocumento, NomeFileSalva, Nothing, Nothing, Nothing, Nothing, FunzioniDocumentale.TipoPercorso.Assoluto))
                If CodiceErrore <= 0 Then Throw New Exception("er_SovraScriviFile")
            Else
                'Non esiste un testo attuale, ne inserisco uno.
                Dim Contenuto As String = ""
                If IO.File.Exists(NomeFile) Then
                    'Leggo il contenuto del testo temporaneo (in alternativa potrei copiare il file)
                    Dim fp As IO.StreamReader = IO.File.OpenText(NomeFile)
                    Dim Linea As String
                    ' Peek returns -1 at end of stream. Each line is appended with no separator,
                    ' so line breaks are not carried over: the lines "ab" and "cd" become "abcd".
                    Do While fp.Peek <> -1
                        Linea = fp.ReadLine
                        Contenuto &= Linea
                    Loop
                    fp.Close()
                End If

                ' InserisciTestoPremio is expected to return a positive value on success, and zero
                ' or less is treated as failure.
                CodiceErrore = InserisciTestoPremio(DBdata, DBdataTran, DBArchivio, DBArchivioTran, KPremio, TipoTestoPremio.Attuale, Lingua, Contenuto)
                If CodiceErrore <= 0 Then Throw New Exception("er_InserisciTestoPremio")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


#Region "Gestione e lock della scheda"
    ''' <summary>
    ''' Runs the lock in its own transaction on the company database, and commits only if the inner
    ''' call returns True.
    ''' </summary>
    Public Function BloccaRecordPremio(ByVal KPremio As Integer) As Boolean
        Dim dbDatiLavoro As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Open DB
            dbDatiLavoro.ConnectionString = Login.DBAziendaString
            dbDatiLavoro.Open()
            DBdataTran = dbDatiLavoro.BeginTransaction
            Dim blnEsito As Boolean = BloccaRecordPremio(dbDatiLavoro, DBdataTran, KPremio)
            If Not blnEsito Then Throw New Exception("er_BloccaRecordPremio")
            DBdataTran.Commit()
            dbDatiLavoro.Close()
            Return blnEsito
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not dbDatiLavoro.State = ConnectionState.Closed Then dbDatiLavoro.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the lock state of the dt_premi row with CHIAVE equal to Kpremio and locks it for
    ''' Login.SessionID only if it is not locked. A row that is already locked, even by another
    ''' session, is left alone and the method still returns True. True therefore means "locked by
    ''' someone", not "locked by this session".
    ''' </summary>
    Public Function BloccaRecordPremio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Kpremio As Integer) As Boolean
        Try
            'Controllo lo stato della scheda. Se non è bloccata, la blocco per l'utente loggato.
            Dim Where As New System.Collections.Specialized.StringCollection
            Where.Add("CHIAVE=" & Kpremio)
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Where, "dt_premi", True)
            If Not RecordLock.isLock Then
                'Blocco la scheda per l'utente corrente
                Dim blnEsito As Boolean = Utility.DBRecordLock(DBdata, DBdataTran, "dt_premi", Where, True, Login.SessionID, "GestionePremi", True)
                If Not blnEsito Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The default "SessionID" is a marker that the inner overload replaces with the current
    ''' Login.SessionID.
    ''' </summary>
    Public Function SbloccaRecordPremio(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim dbDatiLavoro As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Open DB
            dbDatiLavoro.ConnectionString = Login.DBAziendaString
            dbDatiLavoro.Open()
            DBdataTran = dbDatiLavoro.BeginTransaction
            Dim blnEsito As Boolean = SbloccaRecordPremio(dbDatiLavoro, DBdataTran, SbloccaInteroLogin, SessionID)
            If Not blnEsito Then Throw New Exception("er_SbloccaRecordPremio")
            DBdataTran.Commit()
            dbDatiLavoro.Close()
            Return blnEsito
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not dbDatiLavoro.State = ConnectionState.Closed Then dbDatiLavoro.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlocks by criteria on dt_premi, not by record key, so every row matching the user or
    ''' session filter is released at once. The PRGINUSE condition limits it to locks taken with the
    ''' "GestionePremi" tag, so locks held by other programs are untouched. Single quotes are
    ''' doubled so that each value stays inside its SQL string literal.
    ''' </summary>
    Public Function SbloccaRecordPremio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim CriteriWhere As New StringCollection
            If SbloccaInteroLogin Then
                'Non tutte le schede dell'utente sono inuse, ma potrebbe averne di in uso con altri SessionId.
                'Sblocco quindi tutte le schede dell'utente
                CriteriWhere.Add("USERINUSE LIKE'" & Replace(Login.IDLogin, "'", "''") & "%'")
            Else
                'Sblocco dell'utente solo per quella sessione
                If SessionID = "SessionID" Then
                    CriteriWhere.Add("USERINUSE='" & Replace(Login.SessionID, "'", "''") & "'")
                Else
                    CriteriWhere.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If
            CriteriWhere.Add("PRGINUSE='GestionePremi'")
            Dim EsitoSblocco As Boolean = Utility.DBRecordLock(DBdata, DBdataTran, "dt_premi", CriteriWhere, False, "SessionID", "GestionePremi", True)
            If Not EsitoSblocco Then Throw New Exception("er_DBRecordLock")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Wraps the mode decision in its own transaction. RecordLock is filled with the lock state
    ''' that the inner overload reads. On an exception this returns Nothing.
    ''' </summary>
    Public Function ImpostaModalitaSchedaPremio(ByVal KPremio As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim dbDatiLavoro As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Open DB
            dbDatiLavoro.ConnectionString = Login.DBAziendaString
            dbDatiLavoro.Open()
            DBdataTran = dbDatiLavoro.BeginTransaction

            ' The inner overload logs its errors and returns Nothing instead of throwing, so the
            ' commit here runs even when it failed, keeping any lock or unlock it had already
            ' done.
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaSchedaPremio(dbDatiLavoro, DBdataTran, KPremio, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()
            dbDatiLavoro.Close()
            Return Modalita
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not dbDatiLavoro.State = ConnectionState.Closed Then dbDatiLavoro.Close()
        End Try
    End Function

    ''' <summary>
    ''' Chooses view or edit mode from the current lock, and may change the lock on the way.
    ''' ModalitaDaImpostare is compared in lower case, so "Modifica" and "MODIFICA" both request
    ''' edit mode. An empty value never changes a lock.
    ''' </summary>
    Public Function ImpostaModalitaSchedaPremio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KPremio As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            Dim Where As New System.Collections.Specialized.StringCollection
            Where.Add("CHIAVE=" & KPremio)
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Where, "dt_premi", True)
            If RecordLock.isLock Then
                ' Ownership is decided by session ID, so the same login working in another session
                ' is treated like another user and gets view mode.
                If RecordLock.UserCode = Login.SessionID Then
                    '1) in uso dall'utente corrente: se richiesto, sblocco il lock e mi metto in visualizzazione
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' Unlocking with False releases every "GestionePremi" lock of the current
                        ' session, not only this record. If the unlock fails, the card stays in
                        ' edit mode because the lock is still held.
                        If SbloccaRecordPremio(DBdata, DBdataTran, False, "SessionID") Then Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza Else Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    '2) in uso da un altro utente, lo imposto in visualizzazione
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                '3) non in uso, se richiesto lo blocco e lo imposto in modifica
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' If the lock cannot be taken, the card falls back to view mode rather than
                    ' failing.
                    If BloccaRecordPremio(DBdata, DBdataTran, KPremio) Then Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica Else Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                Else
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If
            Return Modalita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Copies the current row of an open reader into a new AlertPremio without advancing the
    ''' reader. Only AVVISO1 is checked for DBNull, and the other columns are assigned as read. On
    ''' an exception the error is logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaAlertPremio(ByRef DBRead As Odbc.OdbcDataReader) As AlertPremio
        Try
            Dim Struttura As New AlertPremio
            Struttura.Chiave = DBRead("CHIAVE")
            Struttura.KPremio = DBRead("KPREMIO")
            If DBRead("AVVISO1") IsNot Nothing AndAlso Not DBRead("AVVISO1") Is DBNull.Value Then Struttura.Avviso1 = DBRead("AVVISO1")
            Struttura.Titolo = DBRead("TITOLO")
            Struttura.Descrizione = DBRead("DESCRIZIONE")
            Struttura.Categoria = DBRead("CATEGORIA")
            Struttura.UtentiCoinvolti = DBRead("UTENTICOINVOLTI")
            Struttura.SendMail = DBRead("SENDMAIL")
            Struttura.NotificaDest = DBRead("NOTDEST")
            Struttura.NotificaAgente = DBRead("NOTAGENTE")
            Struttura.NotificaCapozona = DBRead("NOTCAPOZONA")
            Struttura.NotificaAssociazione = DBRead("NOTASSOCIAZIONE")
            Struttura.NotificaConsorzio = DBRead("NOTCONSORZIO")
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection with no transaction and passes a Nothing transaction, so the inner read
    ''' builds its command without one.
    ''' </summary>
    Public Function RecuperaAlertPremio(ByVal Chiave As Integer) As AlertPremio

        Dim DBdata As New Odbc.OdbcConnection

        Try
            'Open DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Alert As AlertPremio = RecuperaAlertPremio(DBdata, DBdataTran, Chiave)
            DBdata.Close()
            Return Alert
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; the connection is left
    ''' open.
    ''' </summary>
    Public Function RecuperaAlertPremio(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AlertPremio
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Alert As AlertPremio = RecuperaAlertPremio(DBdata, DBdataTran, Chiave)
            Return Alert
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns a new, empty AlertPremio when no row matches and Nothing only on an error, so
    ''' callers tell "not found" from "failed" by that difference. If several rows shared a CHIAVE,
    ''' the last row read would win.
    ''' </summary>
    Public Function RecuperaAlertPremio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AlertPremio
        Try
            Dim SQLString As String = "SELECT * FROM dt_premi_alert WHERE CHIAVE=" & Chiave
            Dim SQLCommand As Odbc.OdbcCommand = Nothing
            ' In ADO.NET a command on a connection with a pending transaction must be enlisted in
            ' that transaction, so the transaction is passed whenever the caller supplies one.
            If DBdataTran Is Nothing Then
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim EsitoReader As Odbc.OdbcDataReader
            Dim Alert As New AlertPremio

            EsitoReader = SQLCommand.ExecuteReader
            While EsitoReader.Read
                Alert = RiempiStrutturaAlertPremio(EsitoReader)
            End While
            EsitoReader.Close()

            Return Alert
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaAlertPremio(ByVal KPremio As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'Open DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim AlertArray As ArrayList = RecuperaListaAlertPremio(DBdata, KPremio)
            DBdata.Close()
            Return AlertArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaListaAlertPremio(ByRef DBdata As Odbc.OdbcConnection, ByVal KPremio As Integer) As ArrayList
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim AlertArray As ArrayList = RecuperaListaAlertPremio(DBdata, DBdataTran, KPremio)
            Return AlertArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the single read by CHIAVE, this filters on both the company (Login.Azienda) and
    ''' KPremio. It returns an empty list when no rows match and Nothing on an error. A row that
    ''' fails to map adds a Nothing entry rather than stopping the loop.
    ''' </summary>
    Public Function RecuperaListaAlertPremio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KPremio As Integer) As ArrayList
        Try
            Dim SQLString As String = "SELECT * FROM dt_premi_alert WHERE DITTA='" & Replace(Login.Azienda, "'", "''") & "' AND KPREMIO=" & KPremio

            Dim SQLCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim EsitoReader As Odbc.OdbcDataReader = SQLCommand.ExecuteReader
            Dim ArrayAlert As New ArrayList
            While EsitoReader.Read
                ArrayAlert.Add(RiempiStrutturaAlertPremio(EsitoReader))
            End While
            EsitoReader.Close()
            Return ArrayAlert
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the new alert key, or 0 when the insert or the commit fails, in which case the
    ''' transaction is rolled back.
    ''' </summary>
    Public Function InserisciAlertPremio(ByVal KPremio As Integer, ByVal Titolo As String, ByVal Descrizione As String, ByVal Avviso1 As Date, ByVal Categoria As String, ByVal UtentiCoinvolti As String, ByVal SendMailNotifica As FunzioniPegasoWeb.SendMail, ByVal Notdest As Boolean, ByVal NotAgente As Boolean, ByVal NotCapozona As Boolean, ByVal NotAssociaz As Boolean, ByVal NotConsorzio As Boolean) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim NewChiave As Integer = 0

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            NewChiave = InserisciAlertPremio(DBdata, DBdataTran, KPremio, Titolo, Descrizione, Avviso1, Categoria, UtentiCoinvolti, SendMailNotifica, Notdest, NotAgente, NotCapozona, NotAssociaz, NotConsorzio)
            If Not NewChiave > 0 Then Throw New Exception("Er_Insert")
            DBdataTran.Commit()
            DBdata.Close()
            Return NewChiave
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Despite its name, CodiceErrore holds the new key. It is MAX(CHIAVE)+1 over the whole table,
    ''' not per company, so a maximum of 41 gives 42. An empty table keeps the starting value of 1.
    ''' The insert must affect exactly one row, and the method returns 0 on any failure.
    ''' </summary>
    Public Function InserisciAlertPremio(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KPremio As Integer, ByVal Titolo As String, ByVal Descrizione As String, ByVal Avviso1 As Date, ByVal Categoria As String, ByVal UtentiCoinvolti As String, ByVal SendMailNotifica As FunzioniPegasoWeb.SendMail, ByVal Notdest As Boolean, ByVal NotAgente As Boolean, ByVal NotCapozona As Boolean, ByVal NotAssociaz As Boolean, ByVal NotConsorzio As Boolean) As Integer
        Try
            Dim CodiceErrore As Integer = 1
            Dim sqlString As String = "SELECT MAX(CHIAVE) FROM dt_premi_alert "
            Dim comando As New Odbc.OdbcCommand(sqlString, DBdata, DBdataTran)
            ' Appending "" turns a NULL maximum, returned for an empty table, into an empty
            ' string, which the Trim test below then skips.
            Dim ChiaveMax As String = comando.ExecuteScalar & ""
            If ChiaveMax.Trim <> "" Then CodiceErrore = Integer.Parse(ChiaveMax) + 1
            'Inserisco il record
            sqlString = "INSERT INTO dt_premi_alert (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,KPREMIO,TITOLO,DESCRIZIONE,AVVISO1,CATEGORIA,UTENTICOINVOLTI,SENDMAIL,"
            sqlString &= "NOTDEST,NOTAGENTE,NOTCAPOZONA,NOTASSOCIAZIONE,NOTCONSORZIO)"
            sqlString &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Replace(Login.ApplicazioneDelTab, "'", "''") & "','','" & Replace(Login.Azienda, "'", "''") & "',"
            sqlString &= CodiceErrore & ","
            sqlString &= KPremio & ","
            sqlString &= "'" & Utility.ValidateString(Titolo & "", MatchType.Stringa) & "',"
            sqlString &= "'" & Utility.ValidateString(Descrizione & "", MatchType.Stringa) & "',"
            ' The date is formatted with the invariant culture as a 24-hour yyyy-MM-dd HH:mm:ss
            ' string, so the SQL literal does not depend on the server's regional settings.
            sqlString &= "'" & Avviso1.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            sqlString &= "'" & Utility.ValidateString(Categoria & "", MatchType.Stringa) & "',"
            sqlString &= "'" & Utility.ValidateString(UtentiCoinvolti & "", MatchType.Stringa) & "',"
            ' The SendMail setting is stored as its integer value, and each notification flag is
            ' stored as the integer that Utility.Convert_BooleanToInt gives for it.
            sqlString &= CInt(SendMailNotifica) & ","
            sqlString &= Utility.Convert_BooleanToInt(Notdest) & ","
            sqlString &= Utility.Convert_BooleanToInt(NotAgente) & ","
            sqlString &= Utility.Convert_BooleanToInt(NotCapozona) & ","
            sqlString &= Utility.Convert_BooleanToInt(NotAssociaz) & ","
            sqlString &= Utility.Convert_BooleanToInt(NotConsorzio)
            sqlString &= ")"

            If DBdataTran Is Nothing Then
                comando = New System.Data.Odbc.OdbcCommand(sqlString, DBdata)
            Else
                comando = New System.Data.Odbc.OdbcCommand(sqlString, DBdata, DBdataTran)
            End If
            Dim Esito As Integer = comando.ExecuteNonQuery
            If Esito <> 1 Then Throw New Exception
            Return CodiceErrore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Runs the edit in its own transaction and commits only when the inner overload returns True.
    ''' Otherwise it rolls back and returns False.
    ''' </summary>
    Public Function ModificaAlertPremio(ByVal Chiave As Integer, ByVal Titolo As String, ByVal Descrizione As String, ByVal Avviso1 As Date, ByVal Categoria As String, ByVal UtentiCoinvolti As String, ByVal SendMail As FunzioniPegasoWeb.SendMail, ByVal Notdest As Boolean, ByVal NotAgente As Boolean, ByVal NotCapozona As Boolean, ByVal NotAssociaz As Boolean, ByVal NotConsorzio As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaAlertPremio(DBdata, DBdataTran, Chiave, Titolo, Descrizione, Avviso1, Categoria, UtentiCoinvolti, SendMail, Notdest, NotAgente, NotCapozona, NotAssociaz, NotConsorzio) Then Throw New Exception("Er_EditAlert")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
