' Non-conformity reports in `dt_lotti_rapnc` are managed here: a duplicate-number check, archiving
' of the printed report or an uploaded file as a versioned document, the `STAMPATO` flag, record
' locks that decide view or edit mode, the yearly report-number counter, and comment retrieval.
' Most operations come in pairs. The first overload opens its own company connection (plus the
' archive connection for archiving), begins transactions and commits or rolls back. The second
' overload works inside the caller's transactions and only reports failure by returning `0`,
' `False` or `Nothing`, leaving rollback to its caller. Every caught exception is logged with the
' current user before the failure value is returned.
Imports System.Web.HttpContext
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Web
Imports System.Collections
Imports System.Math
Imports System.Web.UI

Partial Public Class FunzioniControlloQualita

#Region "RapportoNonConformita"

#Region "Controlli"

    ''' <summary>
    ''' Returns `True` when no other report in `dt_lotti_rapnc` has the given number, and `False`
    ''' when one does or the query fails, so an error reads as "not unique". The command runs on the
    ''' connection without a transaction, so the connection must already be open.
    ''' </summary>
    Public Function ControllaNumeroRapportoNCUnivoco(ByRef DBdata As OdbcConnection, ByVal NumeroRapporto As String, ByVal ChiaveRapporto As Integer) As Boolean
        Try
            Dim Sql As String = "SELECT NUMERORAPPORTO FROM dt_lotti_rapnc"
            Sql &= " WHERE NUMERORAPPORTO=?"
            ' A non-zero key leaves that record out of the search, so an existing report can be
            ' saved again with its own number; with key `0` (a new report) every row is checked.
            If ChiaveRapporto <> 0 Then Sql &= " AND CHIAVE<>" & ChiaveRapporto
            Dim Cmd As New OdbcCommand(Sql, DBdata)
            ' A `Nothing` number is sent as an empty string, so the search then matches rows whose
            ' number is empty.
            Cmd.Parameters.AddWithValue("@NUMERORAPPORTO", If(NumeroRapporto, ""))
            ' Concatenating with `""` turns the no-row result into an empty string, so the trim
            ' test below needs no null check.
            Dim NumeroTrovato As String = Cmd.ExecuteScalar & ""
            Return NumeroTrovato.Trim = ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Archiviazione"

    '*******************************************************************
    '   Routine di Archiviazione, se l'archiviazione è andata a buon
    '   fine torna la chiave del documento altrimenti 0
    ' Ritorna:  Integer
    '*******************************************************************
    Public Function ArchiviaDocRapportoNC(ByVal ChiaveRapportoNC As Integer, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer
        ' Opens both the company database and the archive database, each with its own transaction.
        ' The overload below does the archiving inside them, and both are committed only when it
        ' returns a positive document key. Any failure rolls both back and returns `0`.
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DbArchivioTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DbArchivioTran = DBArchivio.BeginTransaction

            Dim ChiaveDocumento As Integer
            ChiaveDocumento = ArchiviaDocRapportoNC(DBData, DbDataTran, DBArchivio, DbArchivioTran, ChiaveRapportoNC, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail, InsertAllegato, OriginalUploadedFile)
            ' The inner overload swallows its own errors and returns `0`, so this throw is what
            ' turns its failure into a rollback here.
            If ChiaveDocumento <= 0 Then Throw New Exception("er_ArchiviaDocRapportoNC")

            DbDataTran.Commit()
            ' Clearing the variable after the commit keeps the catch block from calling `Rollback`
            ' on an already committed transaction if the archive commit that follows fails.
            DbDataTran = Nothing
            DbArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return ChiaveDocumento

        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            If Not DbArchivioTran Is Nothing Then DbArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    '*******************************************************************
    '   Routine di Archiviazione, se l'archiviazione è andata a buon
    '   fine torna la chiave del documento altrimenti 0
    ' Ritorna:  Integer
    '*******************************************************************
    Public Function ArchiviaDocRapportoNC(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, _
                                          ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveRapportoNC As Integer, _
                                          ByVal IndirizzoFileTemporaneo As String, _
                                          ByVal InsInAreaTransitoInvioMail As Boolean, _
                                          ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer

        ' Saves the report's file as a new document of type `RANC` linked to the report key and
        ' returns the new document key, or `0` on any failure. The previous document decides the
        ' version: none gives version `0`, and otherwise it is the previous version plus one.
        ' Example: previous version `2` gives `RAPNC_<number>_3.pdf`, and a previous version of
        ' `-1` gives `0` with no suffix. All work uses the caller's transactions and is never
        ' committed or rolled back here.
        Try
            Dim Doc As New FunzioniDocumentale(Login)
            Dim Rapporto As RapportoNonConformita = RecuperaRapporto(DBdata, DBdataTran, ChiaveRapportoNC)
            ' A report that cannot be read comes back with a non-positive key, which stops the
            ' archiving before any document is touched.
            If Rapporto.Chiave <= 0 Then Throw New Exception("er_RecuperaRapportoNC_" & ChiaveRapportoNC)

            Dim DocPrec As FunzioniDocumentale.DocumentProperty = Doc.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, Rapporto.Chiave, "RANC")
            If DocPrec.Codice > 0 Then
                ' Only a previous document with version `-1` has its file removed here; documents
                ' with other versions are kept, and later marked obsolete once the new version is
                ' saved.
                If DocPrec.Versione = -1 Then Doc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocPrec)
            End If

            Dim NumeroVersioneDaSalvare As Integer = 0
            If DocPrec.Codice > 0 Then
                NumeroVersioneDaSalvare = DocPrec.Versione + 1
            End If

            Dim NomeFile As String = "RAPNC" & "_" & Rapporto.NumeroRapporto
            If NumeroVersioneDaSalvare > 0 Then
                NomeFile &= "_" & NumeroVersioneDaSalvare
            End If

            Dim Ext As String = ""
            ' The extension is the text after the last dot of the uploaded name. Example: for
            ' `foto.jpg` the last dot is at index 4, so `Substring(5, 8 - 4 - 1)` gives `jpg`. A
            ' name without a dot makes `LastIndexOf` return `-1`, and the whole name becomes the
            ' extension. When no attachment is inserted, the file is always named and typed as a
            ' PDF.
            If InsertAllegato AndAlso OriginalUploadedFile <> "" Then
                Ext = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                NomeFile &= "." & Ext
            Else
                Ext = "pdf"
                NomeFile &= ".pdf"
            End If

            Dim DescrizioneFile As String = ""
            ' A blank or `IT` language gives the Italian description; any other value gives the
            ' English one. `DataRapporto` must be stored as `yyyyMMdd` (for example `20240315` is
            ' shown as `15/03/2024`), otherwise `ParseExact` throws and archiving returns `0`.
            If (Login.Lingua & "").ToUpper = "IT" OrElse (Login.Lingua & "").Trim = "" Then
                DescrizioneFile &= "Rapporto non conformità " & Rapporto.NumeroRapporto & " del " & Date.ParseExact(Rapporto.DataRapporto, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                DescrizioneFile &= "Noncompliance's report " & Rapporto.NumeroRapporto & " date " & Date.ParseExact(Rapporto.DataRapporto, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            Dim ChiaveDocumento As Integer
            ' The report key is passed both as the owning key and as the key of the `RANC` source,
            ' and the stored file name goes through `Utility.ValidateString` first. A non-positive
            ' key means the save failed.
            ChiaveDocumento = Doc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NomeFile), IndirizzoFileTemporaneo, Rapporto.Chiave, DescrizioneFile, "RANC", Rapporto.NumeroRapporto, "RANC", Rapporto.Chiave, Login.Utente, NumeroVersioneDaSalvare, Ext, Rapporto.DataRapporto, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Rapporto.Elemento, 0)
            If ChiaveDocumento <= 0 Then Throw New Exception("er_SalvaFile")

            ' Records the report's element, product and lot-header key as search filters for the
            ' new document. The remaining filter slots are passed empty or zero.
            If Not Doc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, ChiaveDocumento, Rapporto.Elemento & "", Rapporto.Prodotto, Rapporto.ChiaveTestataLotto, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' Older documents for the same report are marked obsolete only when a previous version
            ' existed, that is when the new version number is above `0`.
            If NumeroVersioneDaSalvare > 0 Then
                If Not Doc.SettaObsoletoXNewVersione(DBdata, DBdataTran, "RANC", Rapporto.Chiave, ChiaveDocumento) Then Throw New Exception("er_SettaObsoletoXNewVersione_" & ChiaveDocumento)
            End If

            If NumeroVersioneDaSalvare > -1 Then
                ' After a successful archive, the report's printed flag is set to `true` through
                ' the same transaction.
                If Not SettaFlagStampatoRapportoNC(DBdata, DBdataTran, Rapporto.Chiave, "true") Then Throw New Exception("er_SettaFlagStampatoRapportoNC_" & Rapporto.Chiave)
            End If

            ' The caller chooses between queueing the document in the transit area for e-mail
            ' sending, or computing its send status and storing it directly.
            If InsInAreaTransitoInvioMail Then
                Dim InvioDoc As New FunzioniInvioDocumenti(Login)
                If Not InvioDoc.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, ChiaveDocumento) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            Else
                If NumeroVersioneDaSalvare > -1 Then
                    Dim Stato As FunzioniDocumentale.StatoInvioDocumento = Doc.CalcolaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDocumento)
                    If Not Doc.SettaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDocumento, Stato) Then Throw New Exception("er_SettaStatoInvioDocumento")
                End If
            End If

            If InsertAllegato Then
                ' When the archived file is an uploaded attachment, it is also linked to the
                ' report under the same description and type `RANC`.
                If Not InserisciAllegatoRapportoNC(DBdata, DBdataTran, Rapporto.Chiave, ChiaveDocumento, DescrizioneFile, "RANC") Then Throw New Exception("er_InserisciAllegato")
            End If


            Return ChiaveDocumento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

#End Region

#Region "Blocco"

    ''' <summary>
    ''' Own-transaction wrapper: commits only when the inner overload succeeds, otherwise rolls back
    ''' and returns `False`.
    ''' </summary>
    Public Function SettaFlagStampatoRapportoNC(ByVal ChiaveRapportoNC As Integer, ByVal StatoNuovo As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction

            If Not SettaFlagStampatoRapportoNC(DBData, DbDataTran, ChiaveRapportoNC, StatoNuovo) Then Throw New Exception("er_SettaFlagStampatoRapportoNC")

            DbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes `StatoNuovo` into the `STAMPATO` column of the report with the given key. Only a
    ''' return value of `1` from `Utility.SetFlag` counts as success; any other value fails the
    ''' call.
    ''' </summary>
    Public Function SettaFlagStampatoRapportoNC(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRapportoNC As Integer, ByVal StatoNuovo As String) As Boolean

        Try

            Dim CriterioWhereDT As New StringCollection
            CriterioWhereDT.Add("CHIAVE=" & ChiaveRapportoNC)
            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_rapnc", StatoNuovo, "STAMPATO", CriterioWhereDT) = 1 Then Throw New Exception("er_SetFlag")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Own-transaction wrapper around the lock below. Once committed, the lock entry persists for
    ''' the current session.
    ''' </summary>
    Public Function BloccaRecordRapportoNonConformita(ByVal ChiaveRapporto As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction

            If Not BloccaRecordRapportoNonConformita(DBData, DbDataTran, ChiaveRapporto) Then Throw New Exception("er_BloccaRecordRapportoNonConformita")

            DbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Takes the edit lock on the report for the current session under the program name
    ''' `GestioneControlloQualita`. When `IsDBRecordLock` already reports the record as locked,
    ''' whoever holds it, nothing is written and the call still returns `True`.
    ''' </summary>
    Public Function BloccaRecordRapportoNonConformita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                      ByVal ChiaveRapporto As Integer) As Boolean
        Try
            Dim CriterioWhere As New StringCollection
            CriterioWhere.Add("CHIAVE=" & ChiaveRapporto)
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, CriterioWhere, "dt_lotti_rapnc", True).isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_lotti_rapnc", CriterioWhere, True, Login.SessionID, "GestioneControlloQualita", True) Then Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Own-transaction wrapper for releasing report locks; its parameters have the same meaning as
    ''' in the overload below.
    ''' </summary>
    Public Function SbloccaRecordRapportoNonConformita(ByVal SbloccaInteroLogin As Boolean, _
                                                       Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction

            If Not SbloccaRecordRapportoNonConformita(DBData, DbDataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordRapportoNc")

            DbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Releases report locks taken by this module. With `SbloccaInteroLogin` it frees every lock
    ''' whose holder starts with the current login ID. Otherwise it frees only the locks of one
    ''' session: the current one when the parameter keeps its default text `SessionID`, or else the
    ''' given session ID.
    ''' </summary>
    Public Function SbloccaRecordRapportoNonConformita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal SbloccaInteroLogin As Boolean, _
                                                       Optional ByVal SessionID As String = "SessionID") As Boolean
        Try

            '******************
            ' RECORD DA SBLOCCARE
            Dim CriterioWhere As New StringCollection
            If SbloccaInteroLogin Then
                CriterioWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    CriterioWhere.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    CriterioWhere.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            ' Restricting to `GestioneControlloQualita` keeps locks taken by other programs on the
            ' same table untouched.
            CriterioWhere.Add("PRGINUSE='GestioneControlloQualita'")
            ' Passing `False` makes `DBRecordLock` release the rows matched by the criteria
            ' instead of locking them.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_lotti_rapnc", CriterioWhere, False, "SessionID", "GestioneControlloQualita", True) Then Throw New Exception("er_DBRecordLock")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Own-transaction wrapper. The inner overload never throws, so the transaction is always
    ''' committed, keeping any lock it took or released. `Nothing` is returned only if opening or
    ''' committing fails.
    ''' </summary>
    Public Function ImpostaModalitaSchedaRapportoNonConformita(ByVal ChiaveRapporto As Integer, _
                                                               ByRef RecordLock As RecordLock, _
                                                               Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction

            Dim ModScheda As ModalitaScheda
            ModScheda = ImpostaModalitaSchedaRapportoNonConformita(DBData, DbDataTran, ChiaveRapporto, RecordLock, ModalitaDaImpostare)
            DbDataTran.Commit()
            DBData.Close()

            Return ModScheda

        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the report page opens in view or edit mode and fills `RecordLock` with the
    ''' current lock state so the caller can show it. The requested mode is compared
    ''' case-insensitively with `visualizza` and `modifica`.
    ''' </summary>
    Public Function ImpostaModalitaSchedaRapportoNonConformita(ByRef DBdata As OdbcConnection, _
                                                                   ByRef DBdataTran As OdbcTransaction, _
                                                                   ByVal ChiaveRapporto As Integer, _
                                                               ByRef RecordLock As RecordLock, _
                                                               Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda

        Try
            Dim ModScheda As ModalitaScheda
            ModScheda = Nothing

            Dim CriterioWhere As New StringCollection
            CriterioWhere.Add("CHIAVE=" & ChiaveRapporto)
            ' Example outcomes. Locked by this session with `visualizza` requested: the lock is
            ' released and view mode is returned. Locked by this session with anything else
            ' requested: edit mode. Locked by another session: always view mode. Not locked with
            ' `modifica` requested: the lock is taken, and edit mode is returned if that succeeds.
            ' Any other unlocked case: view mode.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, CriterioWhere, "dt_lotti_rapnc", True)
            If RecordLock.isLock Then
                If RecordLock.UserCode = Login.SessionID Then
                    'Stesso utente stessa postazione
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' If the release fails, the session still holds the lock, so the page
                        ' stays in edit mode rather than showing view mode while the record is
                        ' locked.
                        If SbloccaRecordRapportoNonConformita(DBdata, DBdataTran, False, "SessionID") Then
                            ModScheda = ModalitaScheda.Visualizza
                        Else
                            ModScheda = ModalitaScheda.Modifica
                        End If
                    Else
                        ModScheda = ModalitaScheda.Modifica
                    End If
                Else
                    ModScheda = ModalitaScheda.Visualizza
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If BloccaRecordRapportoNonConformita(DBdata, DBdataTran, ChiaveRapporto) Then
                        ModScheda = ModalitaScheda.Modifica
                    Else
                        ModScheda = ModalitaScheda.Visualizza
                    End If
                Else
                    ModScheda = ModalitaScheda.Visualizza
                End If
            End If

            Return ModScheda

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


#Region "Contatore"

    ''' <summary>
    ''' Own-transaction wrapper. The commit persists the counter advance made by `GetNextNumber`,
    ''' and a `Nothing` result from the inner call is turned into a rollback.
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroRapportoNc(ByVal AnnoContatore As Integer) As String
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction

            Dim Cont As String
            Cont = RecuperaProssimoContatoreNumeroRapportoNc(DBData, DbDataTran, AnnoContatore)
            If Cont Is Nothing Then Throw New Exception("er_RecuperaProssimoContatoreNumeroRapportoNonConformita")

            DbDataTran.Commit()
            DBData.Close()
            Return Cont
        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Draws the next `RAPPORTOCOLLAUDO` counter value for the company and year and builds the
    ''' report number as the last two digits of the year followed by the value padded to four
    ''' digits. Example: year `2024` and value `7` give `240007`. A value above `9999` is not
    ''' truncated, so `12345` gives `2412345`. Returns `Nothing` on failure.
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroRapportoNc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal AnnoContatore As Integer) As String
        Try
            Dim ContProg As Integer = CInt(Utility.GetNextNumber(DBdata, DBdataTran, "RAPPORTOCOLLAUDO", Login.Azienda, True, True, AnnoContatore, "", "Funzioni Controllo Qualità").ToString)

            ' A non-positive value from the counter is treated as a failure.
            If ContProg <= 0 Then Throw New Exception("er_GetNextNumber")
            ' `Remove(0, 2)` drops the first two characters of the year, so the year is expected
            ' to have four digits.
            Dim NumeroRapporto As String = AnnoContatore.ToString.Remove(0, 2) & ContProg.ToString.PadLeft(4, "0"c)
            Return NumeroRapporto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-transaction wrapper for confirming or abandoning a drawn report number.
    ''' </summary>
    Public Function SettaContatoreNumeroRapportoNc(ByVal NumeroRapportoNc As String, _
                                                 ByVal Confermato As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction

            If Not SettaContatoreNumeroRapportoNc(DBData, DbDataTran, NumeroRapportoNc, Confermato) Then Throw New Exception("er_SettaContatoreNumeroRapportoNonConformita")

            DbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Closes the use of a report number drawn from the counter. An empty number just releases this
    ''' session's counter locks. A confirmed number is stored as the last used value when it follows
    ''' the stored one. An abandoned number, or one that does not follow, only has the year's
    ''' counter lock released.
    ''' </summary>
    Public Function SettaContatoreNumeroRapportoNc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroRapportoNC As String, ByVal Confermato As Boolean) As Boolean
        Try
            If Not (NumeroRapportoNC Is Nothing OrElse NumeroRapportoNC.Trim = "") Then
                ' The number is split back into its parts: with `240007`, the value is
                ' `Integer.Parse("0007")` = `7`, and the prefix `24` gives the year.
                Dim ContPassat As Integer = Integer.Parse(NumeroRapportoNC.Remove(0, 2))
                ' The two-digit prefix is widened to a four-digit year with the current century,
                ' so it must land on the same year the counter was taken for.
                Dim AnnoPassat As Integer = Integer.Parse(Date.Today.ToString("yyyy", CultureInfo.InvariantCulture).Substring(0, 2) & NumeroRapportoNC.Substring(0, 2))

                '--------------------- Numero Rapporto NC 
                If Confermato Then
                    ' Reads the last value stored for this company, counter and year inside the
                    ' current transaction.
                    Dim Sql As String = "SELECT NUMERO FROM pw_contatori WHERE DITTA=? AND CODICE='RAPPORTOCOLLAUDO' AND ANNO=" & AnnoPassat
                    Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
                    Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    Dim ContUltUtilizzato As String = Cmd.ExecuteScalar & ""

                    ' A missing row, or a stored value exactly one below the number, lets the
                    ' number be saved as the new last value. Example: stored `6` and number
                    ' `240007` give `6 + 1 = 7`, so `7` is written. A stored `7` or `9` skips the
                    ' write and falls through to the release below.
                    If ContUltUtilizzato.Trim = "" OrElse Integer.Parse(ContUltUtilizzato) + 1 = ContPassat Then
                        If Not Utility.SetNextNumber(DBdata, DBdataTran, "RAPPORTOCOLLAUDO", ContPassat, Login.Azienda, AnnoPassat, "") Then Throw New Exception("er_SetNextNumber")
                    Else
                        'Sblocca
                        Dim CriterioWhere As New StringCollection
                        ' These criteria select the counter row by code and year only; the lock is
                        ' checked first so `UnlockCounter` runs only when the row is actually
                        ' locked.
                        CriterioWhere.Add("CODICE='RAPPORTOCOLLAUDO'")
                        CriterioWhere.Add("ANNO=" & AnnoPassat)
                        If Utility.IsDBRecordLock(DBdata, DBdataTran, CriterioWhere, "pw_contatori", True).isLock Then
                            If Not Utility.UnlockCounter(DBdata, DBdataTran, "RAPPORTOCOLLAUDO", AnnoPassat, "", True) Then Throw New Exception("er_UnlockCounter")
                        End If
                    End If
                Else
                    'Sblocca
                    Dim CriterioWhere As New StringCollection
                    CriterioWhere.Add("CODICE='RAPPORTOCOLLAUDO'")
                    CriterioWhere.Add("ANNO=" & AnnoPassat)
                    If Utility.IsDBRecordLock(DBdata, DBdataTran, CriterioWhere, "pw_contatori", True).isLock Then
                        If Not Utility.UnlockCounter(DBdata, DBdataTran, "RAPPORTOCOLLAUDO", AnnoPassat, "", True) Then Throw New Exception("er_UnlockCounter")
                    End If
                End If
            Else
                ' With no number to confirm, only the counter locks held by the current session
                ' are released.
                If Not SbloccaContatoreRapportoNC(DBdata, DBdataTran, False, "SessionID") Then Throw New Exception("er_SbloccaContatore")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Own-transaction wrapper for releasing counter locks; its parameters work as in the overload
    ''' below.
    ''' </summary>
    Public Function SbloccaContatoreRapportoNC(ByVal SbloccaInteroLogin As Boolean, _
                                                       Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbDataTran = DBData.BeginTransaction

            If Not SbloccaContatoreRapportoNC(DBData, DbDataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaContatoreRapportoNC")

            DbDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Releases locks on the `RAPPORTOCOLLAUDO` rows of `pw_contatori` held under the program name
    ''' `GETNEXTNUMBER`. The holder is chosen the same way as for report locks: every session of the
    ''' login, the current session when the default `SessionID` text is passed, or the given session
    ''' ID.
    ''' </summary>
    Public Function SbloccaContatoreRapportoNC(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal SbloccaInteroLogin As Boolean, _
                                                       Optional ByVal SessionID As String = "SessionID") As Boolean
        Try

            '******************
            ' RECORD DA SBLOCCARE
            Dim CriterioWhere As New StringCollection
            If SbloccaInteroLogin Then
                CriterioWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    CriterioWhere.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    CriterioWhere.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            CriterioWhere.Add("PRGINUSE='GETNEXTNUMBER'")
            CriterioWhere.Add("CODICE='RAPPORTOCOLLAUDO'")
            ' Passing `False` makes `DBRecordLock` release the matched rows.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", CriterioWhere, False, "SessionID", "GETNEXTNUMBER", True) Then Throw New Exception("er_BloccaRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


#Region "Recupero Commenti"

    ''' <summary>
    ''' Opens a company connection without a transaction to read the report's comments in the
    ''' requested format. Returns `Nothing` if anything fails.
    ''' </summary>
    Public Function RecuperaCommentiRapportoNC(ByVal ChiaveRapporto As Integer, _
                                               Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As ArrayList
            Dim DbDataTran As OdbcTransaction = Nothing
            ' The transaction variable is never assigned, so the comments are read with a
            ' `Nothing` transaction.
            Risultato = RecuperaCommentiRapportoNC(DBData, DbDataTran, ChiaveRapporto, ModalitaRestituzione)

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
    ''' Variant for callers that already hold an open connection but no transaction; it reads the
    ''' comments with a `Nothing` transaction.
    ''' </summary>
    Public Function RecuperaCommentiRapportoNC(ByRef DBdata As OdbcConnection, ByVal ChiaveRapporto As Integer, _
                                               Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList

        Try
            Return RecuperaCommentiRapportoNC(DBdata, Nothing, ChiaveRapporto, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

End Class
