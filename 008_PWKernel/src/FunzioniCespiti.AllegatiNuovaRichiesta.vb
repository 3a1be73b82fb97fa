' Manages edit locks on asset practice records and the attachment rows linked to a new asset
' request. Each operation has a public wrapper that opens a connection to the company database,
' plus one to the archive database when stored files are involved. The wrapper begins transactions
' and delegates to an overload that takes those connections and transactions, then commits or
' rolls back. Inner overloads log errors and return False, Nothing or 0 instead of throwing; the
' wrapper turns a False into an exception so every open transaction is rolled back. Attachment
' rows in dt_cespiti_ric_all refer to documents saved through FunzioniDocumentale by
' CODICEDOCUMENTO, and every insert or change first checks that the parent request header exists.
Option Explicit On
Imports TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniCespiti

#Region "GESTIONE BLOCCHI"
    ''' <summary>
    ''' Opens its own connection and transaction so the lock is written as one unit. A False from
    ''' the inner overload is raised as an exception, which rolls the transaction back and makes
    ''' this method return False after logging.
    ''' </summary>
    Public Function BloccaRecordPratica(ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            If BloccaRecordPratica(DBData, DBTran, ChiavePratica, UsaDitta) = False Then Throw New Exception("er_BloccaRecordSchedaPratica")

            DBTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            ' DBTran is still Nothing if Open or BeginTransaction failed, so Rollback is attempted
            ' only when a transaction was actually started.
            If Not DBTran Is Nothing Then DBTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed; this only closes it again on the error
            ' path.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's connection and transaction so the lock can join a larger unit of work.
    ''' It first asks whether the practice row is locked and requests a lock only when it is not. A
    ''' row already reported as locked returns True without any write, whoever holds it, so True
    ''' alone does not prove that this session owns the lock.
    ''' </summary>
    Public Function BloccaRecordPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim Filtro As New System.Collections.Specialized.StringCollection

            Filtro.Add("CHIAVE=" & ChiavePratica)
            ' With UsaDitta the filter also accepts rows with no company or with the current
            ' company, so shared rows stay lockable.
            If UsaDitta = True Then Filtro.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, Filtro, "dt_cespiti_prat", True).isLock Then
                ' True in the fifth argument asks for a lock; the release path passes False in the
                ' same position. A refused lock is raised here so the method logs and returns
                ' False.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_cespiti_prat", Filtro, True, "SessionID", "GestioneCespiti", True) Then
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
    ''' Release wrapper with its own transaction. SessionID keeps the literal default "SessionID",
    ''' which the inner overload reads as "use the current session".
    ''' </summary>
    Public Function SbloccaRecordPratica(ByVal SbloccaInteroLogin As Boolean, ByVal UsaDitta As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            If SbloccaRecordPratica(DBData, DBTran, SbloccaInteroLogin, UsaDitta, SessionID) = False Then Throw New Exception("er_SbloccaRecordPratica")

            DBTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the filter that selects which locks to clear. SbloccaInteroLogin matches USERINUSE by
    ''' prefix on the login id, so it clears every lock whose holder starts with that id. Otherwise
    ''' it matches exactly: the current session when SessionID is the "SessionID" sentinel, or the
    ''' given value with single quotes doubled.
    ''' </summary>
    Public Function SbloccaRecordPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, ByVal UsaDitta As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Filtro As New Collections.Specialized.StringCollection

            If SbloccaInteroLogin = True Then
                Filtro.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    Filtro.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Filtro.Add("USERINUSE='" & If(SessionID, "").Replace("'", "''") & "'")
                End If
            End If
            ' Limits the release to locks taken by this program, so locks that other programs hold
            ' on the same rows are kept.
            Filtro.Add("PRGINUSE='GestioneCespiti'")

            ' False in the fifth argument releases instead of locking, and UsaDitta is passed
            ' through as the last argument.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_cespiti_prat", Filtro, False, "SessionID", "GestioneCespiti", UsaDitta) Then Throw New Exception("er_DBRecordLock")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The RecordLock read by the inner overload reaches the caller through ByRef. Any failure
    ''' returns 0, the same value the inner overload returns on error.
    ''' </summary>
    Public Function ImpostaModalitaSchedaPratica(ByVal ChiavePratica As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, ByVal UsaDitta As Boolean, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            Dim Result As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaSchedaPratica(DBData, DBTran, ChiavePratica, RecordLock, UsaDitta, ModalitaDaImpostare)

            DBTran.Commit()
            DBData.Close()

            Return Result
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Decides whether the practice card opens for viewing or editing and moves the lock to match.
    ''' It reads the current lock state, then branches on who holds the lock and on the requested
    ''' mode, which is compared case-insensitively. It can release its own lock or take a new one
    ''' inside the caller's transaction.
    ''' </summary>
    Public Function ImpostaModalitaSchedaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePratica As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, ByVal UsaDitta As Boolean, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            ' 0 stays the value returned on any exception, so callers should treat it as "no mode
            ' decided".
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = 0
            Dim Filtro As New Collections.Specialized.StringCollection

            Filtro.Add("CHIAVE=" & ChiavePratica)

            ' Read before any release or lock below, so RecordLock tells the caller the state as
            ' found, including the holder in UserCode.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Filtro, "dt_cespiti_prat", UsaDitta)
            ' Case split: locked by this session, locked by another session, or not locked at all.
            If RecordLock.isLock = True Then
                If RecordLock.UserCode = Login.SessionID Then
                    ' Own lock and "visualizza" requested: the lock is released so that others can
                    ' edit while this session only views.
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' Narrows the release to this session and this program, so only the
                        ' caller's own lock is cleared.
                        Filtro.Add("USERINUSE='" & Login.SessionID & "'")
                        Filtro.Add("PRGINUSE='GestioneCespiti'")
                        If Utility.DBRecordLock(DBdata, DBdataTran, "dt_cespiti_prat", Filtro, False, "SessionID", "GestioneCespiti", UsaDitta) = True Then
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            ' If the release fails the lock is still held, so the card stays in
                            ' edit mode instead of showing view mode with a lock nobody uses.
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica '3° caso di impostazione manuale della modalità della scheda
                    End If
                Else
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza '4° caso - record bloccato da un altro utente
                End If
            Else
                ' Not locked: edit mode is granted only when "modifica" is requested and the lock
                ' is obtained. Any other request, including the empty default, opens in view mode
                ' without locking.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' Passes the same connection and transaction, so the new lock is committed or
                    ' rolled back together with the caller's work.
                    If BloccaRecordPratica(DBdata, DBdataTran, ChiavePratica, UsaDitta) = True Then
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza '5° caso - tentativo di blocco del record andato male
                    End If
                Else
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza '2° caso di impostazione manuale della modalità della scheda
                End If
            End If

            Return Modalita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

#Region "GESTIONE ALLEGATI RICHIESTA"
    ''' <summary>
    ''' Copies the current reader row into a new structure. If reading or converting any column
    ''' fails, it logs and returns Nothing, and callers then get Nothing in place of that row.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoNuovaRichiesta(ByRef DBRead As OdbcDataReader) As AllegatoNuovaRichiesta
        Try
            Dim stru As New AllegatoNuovaRichiesta
            stru.Chiave = DBRead("CHIAVE")
            stru.ChiaveRichiesta = DBRead("CHIAVERICHIESTA")
            stru.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            stru.Descrizione = DBRead("DESCRIZIONE")
            stru.TipoDocumento = DBRead("TIPODOCUMENTO")
            Return stru
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' A read only needs a connection, so this wrapper passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaAllegatoNuovaRichiesta(ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As AllegatoNuovaRichiesta
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Stru As AllegatoNuovaRichiesta = RecuperaAllegatoNuovaRichiesta(DBData, Nothing, Chiave, UsaDitta)

            DBData.Close()

            Return Stru
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses an open connection with no transaction, for callers that have no pending transaction
    ''' on it.
    ''' </summary>
    Public Function RecuperaAllegatoNuovaRichiesta(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As AllegatoNuovaRichiesta
        Try
            Return RecuperaAllegatoNuovaRichiesta(DBdata, Nothing, Chiave, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads one attachment by its key. When no row matches, the result is a new empty structure,
    ''' not Nothing; Nothing means an error. If several rows matched, the last row read would be
    ''' returned.
    ''' </summary>
    Public Function RecuperaAllegatoNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As AllegatoNuovaRichiesta
        Try
            Dim DatiStrutturaLetta As New AllegatoNuovaRichiesta
            Dim Condizione As String = "SELECT * FROM dt_cespiti_ric_all WHERE CHIAVE=" & Chiave
            If UsaDitta = True Then Condizione &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            Dim DBRead As OdbcDataReader
            Dim DBCmd As OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must be given that
            ' transaction, so it is attached only when the caller supplied one.
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(Condizione, DBdata)
            Else
                DBCmd = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            DBRead = DBCmd.ExecuteReader()
            While DBRead.Read
                DatiStrutturaLetta = RiempiStrutturaAllegatoNuovaRichiesta(DBRead)
            End While
            DBRead.Close()

            Return DatiStrutturaLetta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that opens its own connection and reads without a transaction.
    ''' </summary>
    Public Function RecuperaAllegatiNuovaRichiesta(ByVal ChiaveRichiesta As Integer, ByVal UsaDitta As Boolean, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Allegati As ArrayList = RecuperaAllegatiNuovaRichiesta(DBData, ChiaveRichiesta, UsaDitta, TipoDocumento)

            DBData.Close()
            Return Allegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAllegatiNuovaRichiesta(ByRef DBdata As OdbcConnection, ByVal ChiaveRichiesta As Integer, ByVal UsaDitta As Boolean, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegatiNuovaRichiesta(DBdata, Nothing, ChiaveRichiesta, UsaDitta, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the attachments of one request, newest first by PWDATA. The list is empty when there
    ''' are none and Nothing on error. The type filter is added only when TipoDocumento is not
    ''' blank; it is trimmed and single quotes are doubled, so " FAT " becomes AND
    ''' TIPODOCUMENTO='FAT'.
    ''' </summary>
    Public Function RecuperaAllegatiNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal UsaDitta As Boolean, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Allegati As New ArrayList
            Dim Condizione As String = "SELECT * FROM dt_cespiti_ric_all WHERE "
            ' The company clause ends with AND so it joins the CHIAVERICHIESTA condition; without
            ' UsaDitta the WHERE begins directly with CHIAVERICHIESTA.
            If UsaDitta = True Then Condizione &= " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "
            Condizione &= " CHIAVERICHIESTA=" & ChiaveRichiesta
            If (TipoDocumento IsNot Nothing AndAlso TipoDocumento.Trim() <> "") Then Condizione &= " AND TIPODOCUMENTO='" & (TipoDocumento.Trim().Replace("'", "''")) & "'"

            Condizione &= " ORDER BY PWDATA DESC"

            Dim DBRead As OdbcDataReader
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(Condizione, DBdata)
            Else
                DBCmd = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            DBRead = DBCmd.ExecuteReader()

            While DBRead.Read
                ' A row that fails to map is added as Nothing, so elements of the list can be
                ' Nothing.
                Allegati.Add(RiempiStrutturaAllegatoNuovaRichiesta(DBRead))
            End While
            DBRead.Close()

            Return Allegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens the company database and the archive database, each with its own transaction, because
    ''' saving the file writes to both. DataDocumento goes through CInt after the transactions have
    ''' started, so a non-numeric value fails inside the Try and both transactions are rolled back.
    ''' </summary>
    Public Function InserisciAllegatoNuovaRichiesta(ByVal ChiaveRichiesta As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBData1 As New OdbcConnection
        Dim DBTran1 As OdbcTransaction = Nothing

        Dim DBData2 As New OdbcConnection
        Dim DBTran2 As OdbcTransaction = Nothing

        Try
            DBData1.ConnectionString = Login.DBAziendaString
            DBData1.Open()
            DBTran1 = DBData1.BeginTransaction()
            DBData2.ConnectionString = Login.DBArchivioString
            DBData2.Open()
            DBTran2 = DBData2.BeginTransaction()

            If InserisciAllegatoNuovaRichiesta(DBData1, DBTran1, DBData2, DBTran2, ChiaveRichiesta, DescrizioneAllegato, NumeroDocumento, CInt(DataDocumento), TipoDocumento, OriginalUploadedFile, FileTemporaneo, UsaDitta) = False Then
                Throw New Exception("er_InserisciAllegatoNuovaRichiesta")
            End If

            DBTran1.Commit()
            ' Cleared after its commit so that, if the archive commit fails, the Catch does not
            ' try to roll back a transaction that is already committed. In that case the company
            ' database changes stay committed.
            DBTran1 = Nothing
            DBTran2.Commit()
            DBData1.Close()
            DBData2.Close()

            Return True
        Catch ex As Exception
            If Not DBTran1 Is Nothing Then DBTran1.Rollback()
            If Not DBTran2 Is Nothing Then DBTran2.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData1.State = ConnectionState.Closed Then DBData1.Close()
            If Not DBData2.State = ConnectionState.Closed Then DBData2.Close()
        End Try
    End Function
    ''' <summary>
    ''' Steps run in this order: check that the request header exists, work out the next attachment
    ''' key, derive the file name and extension, save the file through FunzioniDocumentale on both
    ''' databases, then insert the row pointing to the saved document. The file is saved before the
    ''' row because the row needs the returned document key.
    ''' </summary>
    Public Function InserisciAllegatoNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection,
                                                    ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal DescrizioneAllegato As String,
                                                    ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String,
                                                    ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal UsaDitta As Boolean) As Boolean

        Try
            Dim StruLetta As New NuovaRichiesta
            Dim MaxChiave As Integer = 1
            Dim ChiaveDocumento As Long

            StruLetta = RecuperaNuovaRichiesta(DBdata, DBdataTran, ChiaveRichiesta, UsaDitta)
            ' A header key that is zero or less means the request was not found, so nothing is
            ' saved.
            If Not StruLetta.Chiave > 0 Then Throw New Exception("er_TestataRichiesta")

            ' The next key is the maximum plus one: a maximum of 41 gives 42, and an empty result
            ' leaves the starting value of 1. With UsaDitta only rows visible to the current
            ' company are counted.
            Dim Condizione As String = "SELECT MAX(CHIAVE) FROM dt_cespiti_ric_all"
            If UsaDitta Then Condizione += " WHERE ( DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            Dim DBCmd As OdbcCommand
            DBCmd = New OdbcCommand(Condizione, DBdata, DBdataTran)
            ' Appending "" turns the NULL that MAX returns for no rows into an empty string, which
            ' the check below treats as "no rows".
            Dim ChiaveMax As String = DBCmd.ExecuteScalar & ""
            If ChiaveMax.Trim <> "" Then
                MaxChiave = Integer.Parse(ChiaveMax) + 1
            End If

            Dim FunzDocumentale As New FunzioniDocumentale(Login)

            Dim PathLavorazione As String = OriginalUploadedFile
            If PathLavorazione Is Nothing Then PathLavorazione = ""
            ' The extension runs from the last dot to the end, e.g. "C:\doc\fattura.pdf" gives
            ' ".pdf". A path with no dot after the last backslash, or an empty one, gives an empty
            ' extension.
            Dim Estensione As String = If(PathLavorazione.LastIndexOf(".") > PathLavorazione.LastIndexOf("\"), PathLavorazione.Substring(PathLavorazione.LastIndexOf("."), PathLavorazione.Length - PathLavorazione.LastIndexOf(".")), "")
            ' Keeps the text after the last backslash: "C:\doc\fattura.pdf" gives "fattura.pdf". A
            ' value with no backslash is kept whole, because LastIndexOf returns -1 and the
            ' substring starts at 0.
            Dim NomeOriginale As String = PathLavorazione.ToString.Substring(PathLavorazione.LastIndexOf("\") + 1)

            ' FileTemporaneo arrives encrypted; the decrypted value is what SalvaFile receives as
            ' the file to store.
            Dim FileAllegato As String = Utility.DecryptData(FileTemporaneo)

            Dim DescrizioneDocumento As String = "Allegato Richiesta"
            ' A blank or Nothing description falls back to the default text for the stored
            ' document only; the row inserted below still gets DescrizioneAllegato as passed.
            If If(DescrizioneAllegato, "").Trim() <> "" Then DescrizioneDocumento = DescrizioneAllegato

            ' The extension is passed without its dot, so ".pdf" becomes "pdf". "NUOVARICCESPITE"
            ' and the request key are passed with the document. A returned key of 0 means the save
            ' failed.
            ChiaveDocumento = FunzDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeOriginale, FileAllegato, 0, DescrizioneDocumento, If(TipoDocumento, ""), NumeroDocumento, "NUOVARICCESPITE", CStr(ChiaveRichiesta), Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If ChiaveDocumento = 0 Then Throw New Exception("er_SalvaFile")


            ' The Long document key is narrowed with CInt to fit the CODICEDOCUMENTO argument.
            If InserisciRigaAllegatoNuovaRichiesta(DBdata, DBdataTran, MaxChiave, ChiaveRichiesta, CInt(ChiaveDocumento), DescrizioneAllegato, TipoDocumento, UsaDitta) = False Then Throw New Exception("er_inserisciallegato")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one attachment row with the lock columns cleared (INUSE 0, empty user and program)
    ''' and PWDATA set by the database clock. DITTA gets the current company only when UsaDitta is
    ''' set, and STATO is left empty. Any affected-row count other than 1 is treated as failure.
    ''' </summary>
    Public Function InserisciRigaAllegatoNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveRichiesta As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim Condizione As String = "INSERT INTO dt_cespiti_ric_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERICHIESTA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            Condizione &= " VALUES(0,'','',"
            Condizione &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            If UsaDitta = True Then
                Condizione &= "'" & Login.Azienda & "',"
            Else
                Condizione &= "'',"
            End If
            Condizione &= "'',"
            Condizione &= Chiave & ","
            Condizione &= ChiaveRichiesta & ","
            Condizione &= CodiceDocumento & ","
            Condizione &= "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            Condizione &= "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.FullMatch) & "')"

            Dim DBCmd As OdbcCommand = New OdbcCommand(Condizione, DBdata, DBdataTran)
            If DBCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same two-connection pattern as the insert, including the conversion of DataDocumento with
    ''' CInt inside the Try and the clearing of DBTran1 after its commit.
    ''' </summary>
    Public Function ModificaAllegatoNuovaRichiesta(ByVal ChiaveRichiesta As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBData1 As New OdbcConnection
        Dim DBTran1 As OdbcTransaction = Nothing

        Dim DBData2 As New OdbcConnection
        Dim DBTran2 As OdbcTransaction = Nothing

        Try
            DBData1.ConnectionString = Login.DBAziendaString
            DBData1.Open()
            DBTran1 = DBData1.BeginTransaction()
            DBData2.ConnectionString = Login.DBArchivioString
            DBData2.Open()
            DBTran2 = DBData2.BeginTransaction()

            If ModificaAllegatoNuovaRichiesta(DBData1, DBTran1, DBData2, DBTran2, ChiaveRichiesta, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, CInt(DataDocumento), TipoDocumento, UsaDitta) = False Then
                Throw New Exception("er_ModificaAllegatoNuovaRichiesta")
            End If

            DBTran1.Commit()
            DBTran1 = Nothing
            DBTran2.Commit()
            DBData1.Close()
            DBData2.Close()

            Return True
        Catch ex As Exception
            If Not DBTran1 Is Nothing Then DBTran1.Rollback()
            If Not DBTran2 Is Nothing Then DBTran2.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData1.State = ConnectionState.Closed Then DBData1.Close()
            If Not DBData2.State = ConnectionState.Closed Then DBData2.Close()
        End Try
    End Function
    ''' <summary>
    ''' ChiaveRichiesta is used only to check that the request header exists; the row itself is
    ''' chosen by ChiaveAllegato alone.
    ''' </summary>
    Public Function ModificaAllegatoNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim StruLetta As New NuovaRichiesta
            StruLetta = RecuperaNuovaRichiesta(DBdata, DBdataTran, ChiaveRichiesta, UsaDitta)
            If Not StruLetta.Chiave > 0 Then Throw New Exception("er_TestataRichiestaNuovaRichiesta")

            If ModificaRigaAllegatoNuovaRichiesta(DBdata, DBdataTran, ChiaveAllegato, ChiaveRichiesta, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento, UsaDitta) = False Then Throw New Exception("er_modificaallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the attachment row first, then the attributes of the linked document. If the
    ''' document update fails, the exception makes the method return False, and the caller's
    ''' transaction can then roll back the row change. Number and date go only to the document,
    ''' because the row has no columns for them.
    ''' </summary>
    Public Function ModificaRigaAllegatoNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveRichiesta As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim FunzDocumentale As New FunzioniDocumentale(Login)

            Dim Condizione As String = "UPDATE dt_cespiti_ric_all SET"
            Condizione &= " PWDATA=CURRENT_TIMESTAMP,"
            Condizione &= " PWUTENTE='" & Login.Utente & "',"
            Condizione &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Condizione &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            Condizione &= " TIPODOCUMENTO='" & If(Tipo, "").Replace("'", "''") & "'"
            Condizione &= " WHERE CHIAVE = " & ChiaveAllegato
            If UsaDitta = True Then Condizione &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            Dim DBCmd As OdbcCommand = New OdbcCommand(Condizione, DBdata, DBdataTran)
            ' The update must affect exactly one row. A key that does not exist, or that the
            ' company filter excludes, affects 0 rows and fails.
            If DBCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_modificarigaallegato")

            If Not FunzDocumentale.ModificaAttributiFile(ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) Then Throw New Exception("er_modificadocumentoallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Delete wrapper with the same two-connection and two-transaction handling as the insert; the
    ''' attachment key arrives here as a String.
    ''' </summary>
    Public Function EliminaAllegatoNuovaRichiesta(ByVal Chiave As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBData1 As New OdbcConnection
        Dim DBTran1 As OdbcTransaction = Nothing

        Dim DBData2 As New OdbcConnection
        Dim DBTran2 As OdbcTransaction = Nothing
        Try
            DBData1.ConnectionString = Login.DBAziendaString
            DBData1.Open()
            DBTran1 = DBData1.BeginTransaction()

            DBData2.ConnectionString = Login.DBArchivioString
            DBData2.Open()
            DBTran2 = DBData2.BeginTransaction()

            If EliminaAllegatoNuovaRichiesta(DBData1, DBTran1, DBData2, DBTran2, Chiave, UsaDitta) = False Then
                Throw New Exception("er_EliminaAllegato")
            End If

            DBTran1.Commit()
            DBTran1 = Nothing
            DBTran2.Commit()
            DBData1.Close()
            DBData2.Close()

            Return True
        Catch ex As Exception
            If Not DBTran1 Is Nothing Then DBTran1.Rollback()
            If Not DBTran2 Is Nothing Then DBTran2.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData1.State = ConnectionState.Closed Then DBData1.Close()
            If Not DBData2.State = ConnectionState.Closed Then DBData2.Close()
        End Try
    End Function
#End Region
End Class
