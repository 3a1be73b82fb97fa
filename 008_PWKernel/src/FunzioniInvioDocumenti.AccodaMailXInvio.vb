' Moves the mails staged for one session into the outgoing queue. Each staged row's recipients and
' documents are optionally filtered by option lists, then written as queue headers and document
' links. All writes run on the caller's connection and transaction. Afterwards the session's
' staging rows and document transit entries are cleared, each document is marked as queued for
' sending, records are unlocked and staging is recalculated. Any failure is logged and reported as
' False.
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports TelnoVan.TelnoVan.FunzioniDB
Imports System.Math
Imports System.Web
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports Ionic.Zip
Imports System.Data.Odbc
Imports PWKernel.FunzioniDocumentale
Imports System.Data.OleDb
Imports Siberix.ReportWriter
Imports PWKernel.FunzioniPagineSito
Imports PWAllegati

Partial Public Class FunzioniInvioDocumenti

    ''' <summary>
    ''' Returns True only when every step succeeds. A thrown error anywhere, including a failed
    ''' parse, is caught and logged, and False is returned. The transaction is neither committed nor
    ''' rolled back here. ControllaOpzioni decides how far the comma-separated option lists and
    ''' override values apply.
    ''' </summary>
    Public Function AccodaMailXInvio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal dbDataRead As OdbcConnection, ByVal SessionID As String,
                                     ByVal ControllaOpzioni As ControllaOpzioniAccodaMailXInvio, ByVal OpzioneListaDestinatari As String, ByVal OpzioneListaDocumenti As String,
                                     ByVal OpzioneIndirizzoInvio As String, ByVal opzMailCC As String, ByVal opzMailCCN As String, ByVal OpzioneConfermaLettura As Boolean,
                                     ByVal FiltraTipiDocAutorizzati As Boolean, ByVal filtraCodDocs As String) As Boolean
        Try
            Dim funzDocumentale As New FunzioniDocumentale(Login)
            Dim funzPagineSito As New FunzioniPagineSito(Login)

            Dim hashTipoGruppoDoc As Hashtable = funzDocumentale.RecuperaHashTipoGruppoDoc(dbDataRead)

            ' Collects each distinct document code that was linked to at least one queued mail, so
            ' the cleanup after the loop touches each document once.
            Dim listaDocInviatiAdErp As New ArrayList

            'recupero le mail da tabella dt_arch_mailtr
            Dim listaDestMailInTransito As ArrayList = Nothing
            Dim listaDocMailInTransito As ArrayList = Nothing
            Dim IndirizzoInvio As String = ""
            Dim mailCC As String = ""
            Dim mailCCN As String = ""
            Dim ConfermaDiLettura As Boolean = False
            Dim FeedBack As Boolean = False
            ' Only staging rows for this SessionID are read, through the caller's transaction, so
            ' rows inserted earlier in the same transaction are visible.
            Dim sSQL As String = "SELECT * FROM dt_arch_mailtr WHERE SESSIONID=?"
            Dim DatiTR As New OdbcCommand(sSQL, DBdata, DBdataTran)
            DatiTR.Parameters.AddWithValue("@SESSIONID", SessionID & "")
            Dim DatiTRAdapter As New OdbcDataAdapter(DatiTR)
            Dim DatiTRData As New DataTable
            DatiTRAdapter.Fill(DatiTRData)
            ' Each staging row carries its own recipients, documents, sender, CC/CCN, template and
            ' communication. These values are reset from the row on every pass so nothing leaks
            ' between rows.
            For Each rigaDati As Object In DatiTRData.Rows
                listaDestMailInTransito = RecuperaDestinatarioMailInTransito(DBdata, DBdataTran, rigaDati("CHIAVE"))
                listaDocMailInTransito = RecuperaListaDocMailInTransito(DBdata, DBdataTran, rigaDati("CHIAVE"))
                IndirizzoInvio = rigaDati("INDIRIZZOINVIO") & ""
                mailCC = (rigaDati("MAILCC") & "").Trim
                mailCCN = (rigaDati("MAILCCN") & "").Trim
                ConfermaDiLettura = False
                ' A blank column leaves the flag False. A non-blank value must parse as a Boolean,
                ' otherwise the whole call fails.
                If (rigaDati("CONFERMALETTURA") & "").Trim <> "" Then ConfermaDiLettura = Boolean.Parse(rigaDati("CONFERMALETTURA"))
                FeedBack = False
                If (rigaDati("FEEDBACK") & "").Trim <> "" Then FeedBack = Boolean.Parse(rigaDati("FEEDBACK"))
                ' With ControllaTutto, non-blank option values replace the row's sender, CC and
                ' CCN. The read-confirmation option always replaces the row value, even when
                ' False.
                If ControllaOpzioni = ControllaOpzioniAccodaMailXInvio.ControllaTutto Then
                    If (OpzioneIndirizzoInvio & "").Trim <> "" Then IndirizzoInvio = OpzioneIndirizzoInvio
                    If (opzMailCC & "").Trim <> "" Then mailCC = opzMailCC
                    If (opzMailCCN & "").Trim <> "" Then mailCCN = opzMailCCN
                    ConfermaDiLettura = OpzioneConfermaLettura
                End If

                'recupero informazioni modello mail
                Dim modMail As New ModelloMail
                ' Of the templates returned for the code, the first one marked Attuale is used. If
                ' none is, modMail keeps the default key and the check below throws.
                If (rigaDati("MODELLOMAIL") & "").trim <> "" Then
                    Dim rowMM = funzPagineSito.RecuperaListaModelliMailDaCodiceModello(dbDataRead, rigaDati("MODELLOMAIL"))
                    For Each modTemp As ModelloMail In rowMM
                        If modTemp.Att_Temp = Att_Temp.Attuale Then
                            modMail = modTemp
                            Exit For
                        End If
                    Next
                    If modMail.chiave <= 0 Then Throw New Exception("er_RecuperaModelloMail_" & rigaDati("MODELLOMAIL"))
                End If

                'recupero informazioni comunicazione
                Dim infoComunicazione As New Comunicazione
                ' The communication is looked up only when the column parses to a number greater
                ' than zero. A non-numeric value throws, and the call returns False.
                If (rigaDati("COMUNICAZIONE") & "").trim <> "" AndAlso Integer.Parse(rigaDati("COMUNICAZIONE")) > 0 Then
                    infoComunicazione = RecuperaInformazioniComunicazione(dbDataRead, rigaDati("COMUNICAZIONE"))
                    If infoComunicazione.Codice <= 0 Then Throw New Exception("er_RecuperaInformazioniComunicazione_" & rigaDati("COMUNICAZIONE"))
                End If

                ' The send time starts at now and is adjusted by AccodaMailXInvio_CalcOraInvio,
                ' which receives the template's or communication's minimum hour and daily maximum.
                ' The template takes precedence when both are set.
                Dim dataOraCalcOraInvio = DateTime.Now
                If (rigaDati("MODELLOMAIL") & "").trim <> "" Then
                    If Not AccodaMailXInvio_CalcOraInvio(DBdata, DBdataTran, modMail.codice, 0, modMail.oraMinInvMail, modMail.nMaxDailyMail, dataOraCalcOraInvio) Then Throw New Exception("er_AccodaMailXInvio_CalcOraInvio_MODELLO" & modMail.codice)
                ElseIf (rigaDati("COMUNICAZIONE") & "").trim <> "" Then ' se non esiste un modello lo verifico su quello della comunicazione
                    If Not AccodaMailXInvio_CalcOraInvio(DBdata, DBdataTran, "", infoComunicazione.Codice, infoComunicazione.OraMinInvMail, infoComunicazione.NMaxDailyMail, dataOraCalcOraInvio) Then Throw New Exception("er_AccodaMailXInvio_CalcOraInvio_COMUNICAZINE" & infoComunicazione.Codice)
                End If

                ' Marks the first mail queued for this staging row. Only that mail gets the CC and
                ' CCN addresses, so copies are not repeated once per recipient.
                Dim newMail As Boolean = True
                For Each DestMailInTransito As DestinatarioMailInTransito In listaDestMailInTransito
                    Select Case ControllaOpzioni
                        Case ControllaOpzioniAccodaMailXInvio.NonControllare, ControllaOpzioniAccodaMailXInvio.ControllaListaDoc
                        ' NonControllare and ControllaListaDoc keep every recipient. Under
                        ' ControllaTutto, a recipient is kept only if its key is in
                        ' OpzioneListaDestinatari. Any other mode skips all recipients. Commas are
                        ' added on both sides so whole keys match: list "3,12" becomes ",3,12,",
                        ' which contains ",12," but not ",1,".
                        Case Else : If ControllaOpzioni <> ControllaOpzioniAccodaMailXInvio.ControllaTutto OrElse ("," & OpzioneListaDestinatari & ",").IndexOf("," & DestMailInTransito.Chiave & ",") = -1 Then Continue For
                    End Select

                    ' Recipients with a blank address are skipped silently and do not consume the
                    ' CC/CCN slot.
                    If (DestMailInTransito.IndirizzoDestinatario & "").Trim = "" Then Continue For

                    Dim procedi As Boolean = False
                    ' In the two document-filtering modes, a recipient gets a mail only if at
                    ' least one of the row's documents is listed in OpzioneListaDocumenti. An
                    ' empty option list therefore queues nothing.
                    If ControllaOpzioni = ControllaOpzioniAccodaMailXInvio.ControllaTutto OrElse ControllaOpzioni = ControllaOpzioniAccodaMailXInvio.ControllaListaDoc Then
                        For Each docTemp As DocMailInTransito In listaDocMailInTransito
                            If Not (("," & OpzioneListaDocumenti & ",").IndexOf("," & docTemp.Chiave & ",") = -1) Then procedi = True : Exit For
                        Next
                    Else : procedi = True
                    End If

                    ' A mail is queued only when the row names a template or a communication,
                    ' because otherwise there is nothing to build its body from.
                    If procedi AndAlso ((rigaDati("MODELLOMAIL") & "").trim <> "" Or (rigaDati("COMUNICAZIONE") & "").trim <> "") Then


                        Dim iMail As String = mailCC
                        Dim iMailCCN As String = mailCCN
                        If Not newMail Then iMail = "" : iMailCCN = ""
                        newMail = False

                        ' The communication is passed as 0 when the column is blank. The computed
                        ' send time is shared by every recipient of this row.
                        Dim ii = AccodaMailXInvio_Dati(DBdata, DBdataTran, rigaDati("CODICEINTESTATARIO"), DestMailInTransito.TipoDestinatario & "", DestMailInTransito.CodiceDestinatario & "", DestMailInTransito.CodiceContattoDest,
                                                       DestMailInTransito.IndirizzoDestinatario, Login.Utente, IndirizzoInvio, rigaDati("MODELLOMAIL") & "", If((rigaDati("COMUNICAZIONE") & "").Trim = "", 0, rigaDati("COMUNICAZIONE")),
                                                       DestMailInTransito.DimensioniMassimeMail, iMail, iMailCCN, ConfermaDiLettura, FeedBack, rigaDati("DESCRIZIONETIPODOCUMENTO") & "", dataOraCalcOraInvio)
                        ' AccodaMailXInvio_Dati returns the new queue key, or -1 after logging its
                        ' own error, so any non-positive value aborts the whole call.
                        If ii <= 0 Then Throw New Exception("er_AccodaMailXInvio_Dati")

                        ' Except in NonControllare mode, only documents listed in
                        ' OpzioneListaDocumenti are linked, using the same comma-delimited
                        ' whole-key match as above.
                        For Each chiaDoc As DocMailInTransito In listaDocMailInTransito
                            If ControllaOpzioni <> ControllaOpzioniAccodaMailXInvio.NonControllare Then
                                Dim trovata As Boolean = False
                                If Not (("," & OpzioneListaDocumenti & ",").IndexOf("," & chiaDoc.Chiave & ",") = -1) Then trovata = True
                                If Not trovata Then Continue For
                            End If

                            If AccodaMailXInvio_Documenti(DBdata, DBdataTran, ii, chiaDoc.CodiceDoc) <= 0 Then Throw New Exception("er_AccodaMailXInvio_Documenti")
                            If Not listaDocInviatiAdErp.Contains(chiaDoc.CodiceDoc) Then listaDocInviatiAdErp.Add(chiaDoc.CodiceDoc)
                        Next
                    End If
                Next
            Next

            ' Cleanup runs only after every staging row has been queued without error, so a
            ' failure earlier leaves the staging data untouched within the transaction.
            If Not EliminaMailInTransitoDaSessionID(DBdata, DBdataTran, False, SessionID) Then Throw New Exception("er_EliminaMailInTransitoDaSessionID")

            ' Each document linked to a queued mail leaves the transit area and is set to
            ' InCodaInvio. Documents that were filtered out keep their current state.
            For Each codDoc As Integer In listaDocInviatiAdErp
                If Not EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, codDoc, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito")
                If Not funzDocumentale.SettaStatoInvioDocumento(DBdata, DBdataTran, codDoc, FunzioniDocumentale.StatoInvioDocumento.InCodaInvio) Then Throw New Exception("er_SettaStatoInvioDocumento")
            Next

            ' Records locked for this session are released before the staging area is rebuilt from
            ' the documents that remain.
            If Not SbloccaRecord(DBdata, DBdataTran, False, SessionID) Then Throw New Exception("er_SbloccaRecord")

            'calcolo mail in transito
            If Not CalcolaMailInTransito(DBdata, DBdataTran, dbDataRead, SessionID, FiltraTipiDocAutorizzati, filtraCodDocs, 0) Then Throw New Exception("er_CalcolaMailInTransito")

            ' Reached only when queueing, cleanup, unlocking and recalculation have all succeeded.
            Return True
        Catch ex As Exception
            ' Errors are logged against the current user and never rethrown. The caller must act
            ' on the False return.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "AccodaMailXInvio"
    ''' <summary>
    ''' Inserts one queue header and returns its key, or -1 on failure. Audit columns come from
    ''' Login, the lock columns are written as unlocked, and TIPOINTESTATARIO and STATO are written
    ''' empty.
    ''' </summary>
    Private Function AccodaMailXInvio_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceIntestatario As String, ByVal TipoDestinatario As String, ByVal CodiceDestinatario As String, ByVal CodiceContattoDestinatario As String, ByVal IndirizzoDestinatario As String,
                           ByVal UtentePWNET As String, ByVal IndirizzoInvio As String, ByVal NomeModelloMail As String,
                           ByVal Comunicazione As Integer, ByVal DimensioniMassimeMail As Integer, ByVal mailCC As String, ByVal mailCCN As String, ByVal ConfermaDiLettura As Boolean, ByVal FeedBack As Boolean, ByVal DescrizioneTipoDocumento As String, ByVal DataOraInvio As DateTime) As Integer
        Try
            ' The key is the current maximum plus one, read through the same transaction. On an
            ' empty table MAX returns DBNull, so the first key is 1.
            Dim chiDati As Integer = 1
            Dim sSQL As String = "SELECT MAX(CHIAVE) FROM dt_arch_mailxinv"
            Dim wrkDatiCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim wrkDatiExecScalar As Object = wrkDatiCmd.ExecuteScalar()
            If Not wrkDatiExecScalar Is Nothing AndAlso Not wrkDatiExecScalar Is System.DBNull.Value Then chiDati = Integer.Parse(wrkDatiExecScalar) + 1

            sSQL = "INSERT INTO dt_arch_mailxinv (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL = sSQL & "CHIAVE,TIPOINTESTATARIO,CODICEINTESTATARIO,"
            sSQL = sSQL & "TIPODESTINATARIO,CODICEDESTINATARIO,CODICECONTATTODEST,INDIRIZZODESTINATARIO,"
            sSQL = sSQL & "UTENTEPWNET,INDIRIZZOINVIO,MODELLOMAIL,COMUNICAZIONE,DIMENSIONIMASSIMEMAIL,MAILCC,MAILCCN,CONFERMALETTURA,FEEDBACK,DESCRIZIONETIPODOCUMENTO,DATAORAINVIO)"
            ' Placeholders are positional for ODBC. The parameters below must be added in exactly
            ' the column order of this statement, and their names are ignored.
            sSQL = sSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            sSQL = sSQL & "?,"
            sSQL = sSQL & "'',"
            sSQL = sSQL & "?,?,?,?,?,"
            sSQL = sSQL & "?,?,?,?,?,?,?,?,?,?,?)"
            wrkDatiCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            wrkDatiCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            wrkDatiCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            wrkDatiCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            wrkDatiCmd.Parameters.AddWithValue("@CHIAVE", chiDati)
            wrkDatiCmd.Parameters.AddWithValue("@CODICEINTESTATARIO", CodiceIntestatario & "")
            wrkDatiCmd.Parameters.AddWithValue("@TIPODESTINATARIO", TipoDestinatario & "")
            wrkDatiCmd.Parameters.AddWithValue("@CODICEDESTINATARIO", CodiceDestinatario & "")
            wrkDatiCmd.Parameters.AddWithValue("@CODICECONTATTODEST", CodiceContattoDestinatario & "")
            wrkDatiCmd.Parameters.AddWithValue("@INDIRIZZODESTINATARIO", IndirizzoDestinatario & "")
            wrkDatiCmd.Parameters.AddWithValue("@UTENTEPWNET", UtentePWNET & "")
            wrkDatiCmd.Parameters.AddWithValue("@INDIRIZZOINVIO", IndirizzoInvio & "")
            wrkDatiCmd.Parameters.AddWithValue("@MODELLOMAIL", NomeModelloMail & "")
            wrkDatiCmd.Parameters.AddWithValue("@COMUNICAZIONE", Comunicazione)
            wrkDatiCmd.Parameters.AddWithValue("@DIMENSIONIMASSIMEMAIL", DimensioniMassimeMail)
            wrkDatiCmd.Parameters.AddWithValue("@MAILCC", mailCC & "")
            wrkDatiCmd.Parameters.AddWithValue("@MAILCCN", mailCCN & "")
            ' The flags are stored as the text "true" or "false". The caller's parse in the main
            ' loop reads them back from columns with the same names in the staging table.
            wrkDatiCmd.Parameters.AddWithValue("@CONFERMALETTURA", ConfermaDiLettura.ToString.ToLower)
            wrkDatiCmd.Parameters.AddWithValue("@FEEDBACK", FeedBack.ToString.ToLower)
            wrkDatiCmd.Parameters.AddWithValue("@DESCRIZIONETIPODOCUMENTO", DescrizioneTipoDocumento & "")
            ' The send time is formatted with the invariant culture, so the stored text does not
            ' depend on the server's regional settings.
            wrkDatiCmd.Parameters.AddWithValue("@DATAORAINVIO", DataOraInvio.ToString("yyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            ' Any affected-row count other than one is treated as a failure and turned into the -1
            ' return.
            If wrkDatiCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InsericiMailDaInviare_Dati")

            Return chiDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Links one document to a queued mail and returns 1 on success or -1 on failure. It does not
    ''' return the new link key. The key is derived the same way as the header key, as maximum plus
    ''' one.
    ''' </summary>
    Private Function AccodaMailXInvio_Documenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMail As Integer, ByVal CodiceDocumento As Integer) As Integer
        Try
            Dim chiDati As Integer = 1
            Dim sSQL As String = "SELECT MAX(CHIAVE) FROM dt_arch_mailxinv_doc"
            Dim wrkDatiCmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            Dim wrkDatiExecScalar As Object = wrkDatiCmd.ExecuteScalar()
            If Not wrkDatiExecScalar Is Nothing AndAlso Not wrkDatiExecScalar Is System.DBNull.Value Then chiDati = Integer.Parse(wrkDatiExecScalar) + 1

            sSQL = "INSERT INTO dt_arch_mailxinv_doc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL = sSQL & "CHIAVE,CHIAVEMAIL,CODICEDOCUMENTO)"
            sSQL = sSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            sSQL = sSQL & "?,"
            sSQL = sSQL & "?,"
            sSQL = sSQL & "?)"
            wrkDatiCmd = New OdbcCommand(sSQL, DBdata, DBdataTran)
            wrkDatiCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            wrkDatiCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            wrkDatiCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            wrkDatiCmd.Parameters.AddWithValue("@CHIAVE", chiDati)
            wrkDatiCmd.Parameters.AddWithValue("@CHIAVEMAIL", ChiaveMail)
            wrkDatiCmd.Parameters.AddWithValue("@CODICEDOCUMENTO", CodiceDocumento)
            ' The insert must affect exactly one row, otherwise the -1 return makes the caller
            ' abort the whole queueing.
            If wrkDatiCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InsericiMailDaInviare_Documenti_Dati")

            Return 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region


End Class
