' Works through two database queues for the logged-in company, using ODBC transactions on the data
' and archive connections. First, each pending send-status change is applied to its document and
' then removed from its queue and from the mail transit area. Each row is committed on its own,
' and any error in this phase ends the call with False. Next, queued mails whose send time has
' passed are taken oldest first, up to the given maximum. Each one is sent either as one mail per
' queued document built from a stored communication, or as size-limited batches of document
' attachments built from a mail model. A mail that fails is logged and rolled back on both
' connections, and the loop moves on; a mail leaves the queue and is counted only when all its
' sends and records succeed.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Partial Public Class FunzioniInvioDocumenti


    ''' <summary>
    ''' Returns True once both queues have been walked, even if single mails failed and were rolled
    ''' back. It returns False only when the status phase or the mail-queue read throws.
    ''' NumeroMaxMailDaInviare caps completed mails: 0 sends nothing, and a negative value never
    ''' equals the counter, so there is no cap.
    ''' </summary>
    Public Function InviaMail(ByRef DBdata As Odbc.OdbcConnection, ByRef DBArchivio As Odbc.OdbcConnection, ByVal NumeroMaxMailDaInviare As Integer) As Boolean
        ' Declared outside the Try so the outer Catch can roll back whichever transaction was open
        ' when an error escaped.
        Dim TR As Odbc.OdbcTransaction = Nothing
        Dim TRArc As Odbc.OdbcTransaction = Nothing
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim Elementi As New FunzioniElementi(Login)


            'ELABORO PRIMA LA CODA DEGLI STATI DI INVIO A SECONDA.
            Dim sSQL As String = "SELECT CODICEDOCUMENTO,NEWSTATOINVIO FROM dt_arch_settastatoinvio_queue"
            Dim CMD As New Odbc.OdbcCommand(sSQL, DBdata)
            Dim adocoda As New Odbc.OdbcDataAdapter(CMD)
            Dim dtbCoda As New DataTable
            ' The whole status queue is loaded into memory before any row is changed.
            adocoda.Fill(dtbCoda)
            For Each rw2 As DataRow In dtbCoda.Rows
                ' Each status row gets its own pair of transactions and is committed before the
                ' next row starts. A later failure therefore leaves earlier rows applied and jumps
                ' to the outer Catch, which rolls back only the current row.
                TR = DBdata.BeginTransaction
                TRArc = DBArchivio.BeginTransaction
                Dim Documento As FunzioniDocumentale.DocumentProperty = Documentale.ProprietaDocumento(DBdata, TR, CLng(rw2("CODICEDOCUMENTO")))
                ' A non-positive Codice means the document could not be loaded.
                If Documento.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & rw2("CODICEDOCUMENTO"))

                Dim Stato As FunzioniDocumentale.StatoInvioDocumento = FunzioniDocumentale.StatoInvioDocumento.Inviato
                ' A blank NEWSTATOINVIO defaults to Inviato; otherwise the stored code is
                ' converted to the enumeration.
                If (rw2("NEWSTATOINVIO") & "").trim <> "" Then Stato = Documentale.ConvertiStatoInvio_DaCodice_AEnumeratore((rw2("NEWSTATOINVIO") & "").trim)
                ' The status change and the two removals below all run under TR, so they are
                ' committed together or not at all.
                If Not Documentale.SettaStatoInvioDocumento(DBdata, TR, Documento.Codice, Stato) Then Throw New Exception("er_SettaStatoInvioDocumento_" & Documento.Codice)
                If Not Documentale.EliminaDaCodaXSettaStatoInvioDocumento(DBdata, TR, Documento.Codice) Then Throw New Exception("er_EliminaDaCodaXSettaStatoInvioDocumento_" & Documento.Codice)
                If Not EliminaListaDocumentiDaAreaDiInvioMail(DBdata, TR, Documento.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & Documento.Codice)

                ' TR is cleared right after its commit so that, if TRArc.Commit throws, the Catch
                ' does not try to roll back a transaction that is already committed.
                TR.Commit()
                TR = Nothing
                TRArc.Commit()
            Next



            'ELABORO LE MAIL GIA PRESENTI NELLA CODA DI INVIO, CHE devono essere immediatamante inviate

            Dim NumeroMailInviate As Integer = 0

            ' Picks only the company's mails whose DATAORAINVIO is earlier than now. Ordering by
            ' time and then CHIAVE sends the oldest first, so the cap cuts off the newest. ODBC
            ' binds ? by position, so the parameter name plays no part in matching.
            sSQL = "SELECT * FROM dt_arch_mailxinv WHERE DITTA=? AND DATAORAINVIO <'" & DateTime.Now.ToSQLDateTime & "'"
            sSQL &= " ORDER BY DATAORAINVIO,CHIAVE"
            CMD = New Odbc.OdbcCommand(sSQL, DBdata)
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim ado As New Odbc.OdbcDataAdapter(CMD)
            Dim dtb As New DataTable
            ado.Fill(dtb)
            For Each rw As DataRow In dtb.Rows
                ' Checked before each queued mail. Failed mails never reach the increment, so they
                ' do not use up the cap.
                If NumeroMailInviate = NumeroMaxMailDaInviare Then
                    Exit For
                End If
                ' The inner Try isolates each queued mail: any exception below rolls back just
                ' this mail, and the loop continues with the next row.
                Try
                    TR = DBdata.BeginTransaction
                    TRArc = DBArchivio.BeginTransaction

                    ' The next KINVIO is read inside TR and reused for every sent-record this
                    ' queue entry produces, so all mails split from one entry share it. On an
                    ' empty table, COALESCE yields 1.
                    sSQL = "SELECT COALESCE(MAX(KINVIO)+1,1) FROM dt_arch_docinv"
                    CMD = New Odbc.OdbcCommand(sSQL, DBdata, TR)
                    Dim KInvio As Object = CMD.ExecuteScalar
                    Dim IntKInvio As Integer = 1
                    If Not IsNothing(KInvio) AndAlso KInvio IsNot DBNull.Value Then
                        IntKInvio = Integer.Parse(KInvio)
                    End If

                    ' A positive COMUNICAZIONE selects the stored-communication path; zero or
                    ' negative uses the mail-model path with size batching. A non-numeric value
                    ' makes Integer.Parse throw, and the mail is rolled back.
                    If Integer.Parse(rw("COMUNICAZIONE")) > 0 Then
                        Dim CodiceComunicazione As Long = 23553
                        Dim ElencoDocumentiDaAssociare As New ArrayList
                        Dim ElencoAllegatiDoppiInvioMail As New ArrayList

                        'recuperare tutti i documenti contenuti nella coda

                        sSQL = "SELECT * FROM dt_arch_mailxinv_doc WHERE DITTA=? AND CHIAVEMAIL=" & rw("CHIAVE")
                        CMD = New Odbc.OdbcCommand(sSQL, DBdata, TR)
                        CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        ado = New Odbc.OdbcDataAdapter(CMD)
                        Dim dtbAllegati As New DataTable
                        ado.Fill(dtbAllegati)
                        For Each rwAllegato As DataRow In dtbAllegati.Rows
                            ' Both lists are recreated for every queued document row. This branch
                            ' therefore sends one separate mail per document, and each mail
                            ' carries only the communication's images and attachments.
                            ElencoDocumentiDaAssociare = New ArrayList
                            ElencoAllegatiDoppiInvioMail = New ArrayList
                            Dim Documento As FunzioniDocumentale.DocumentProperty = Documentale.ProprietaDocumento(DBdata, TR, rwAllegato("CODICEDOCUMENTO"))
                            If Documento.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & rwAllegato("CODICEDOCUMENTO"))
                            ' Only documents with a blank Stato are recorded as sent afterwards;
                            ' the others are still mailed but not recorded.
                            If CStr(Documento.Stato & "").Trim = "" Then ElencoDocumentiDaAssociare.Add(Documento)


                            ' The holder is loaded without addresses. A blank Codice means it was
                            ' not found, which fails the whole queued mail.
                            Dim DatiIntestatario As FunzioniElementi.AnagraficaElementi = Elementi.PrelevaAnagraficaElementi(DBdata, TR, Documento.EleIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                            If CStr(DatiIntestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_Intestatario_" & Documento.EleIntestatario)


                            ' The communication is looked up again for each document row, and a
                            ' non-positive Codice fails the mail.
                            Dim ComunicazioneDaInviare As Comunicazione = RecuperaInformazioniComunicazione(DBdata, TR, CInt(rw("COMUNICAZIONE")))
                            If ComunicazioneDaInviare.Codice <= 0 Then Throw New Exception("er_RecuperaInformazioniComunicazione_" & rw("COMUNICAZIONE"))

                            'andare a recuperare le immagini allegate nel corpo della comunicazione. 
                            Dim ElencoImmaginiAllegate As String() = CStr(ComunicazioneDaInviare.ImmaginiAllegate & "").Split(","c)
                            'andare a prelevare il documento

                            For Each Immagine As String In ElencoImmaginiAllegate
                                ' Splitting the comma list of image codes can yield empty entries,
                                ' for example from a trailing comma, and those are skipped. A
                                ' non-numeric entry makes CLng throw.
                                If Immagine.IsEmpty Then Continue For
                                Dim DocumentoImmagine As FunzioniDocumentale.DocumentProperty = Documentale.ProprietaDocumento(DBdata, TR, CLng(Immagine))
                                'prendo il percorso reale del documento

                                Dim NomeDelFile As String = Utility.CreatePath(TypePath.RootPath, "GENERIC", "", "", 0, "") & DocumentoImmagine.Descrizione & "." & DocumentoImmagine.Mime
                                ' The image file sits under the generic root, named by its
                                ' description and Mime. It is copied out of the archive under
                                ' TRArc only when it is not already on disk, so an existing file
                                ' is reused.
                                Dim FI As New IO.FileInfo(NomeDelFile)
                                If Not FI.Exists AndAlso Not Documentale.RecuperaFileFromDatabase(DBArchivio, TRArc, CInt(Immagine), NomeDelFile) Then Throw New Exception("er_RecuperaFileFromDatabase_" & Immagine)
                                ElencoAllegatiDoppiInvioMail.Add(NomeDelFile)
                            Next

                            ' Each attachment of the communication is resolved to a local path and
                            ' appended after the images.
                            Dim AlleganoComunicazione As ArrayList = RecuperaAllegatiComunicazione(DBdata, TR, CInt(rw("COMUNICAZIONE")), Nothing)

                            'riproduco il comportamento di alcune parti del kernel. 
                            For Each AffAllegato As AllegatoComunicazione In AlleganoComunicazione

                                Dim Allegato As AllegatoComunicazione = CType(AffAllegato, AllegatoComunicazione)

                                Dim DocumentoDaPrelevare As FunzioniDocumentale.DocumentProperty = Documentale.ProprietaDocumento(DBdata, TR, Allegato.CodiceDocumento)
                                If DocumentoDaPrelevare.Codice <= 0 Then Throw New Exception("er_Allegato.CodiceDocumento_" & Allegato.CodiceDocumento)

                                'caso speciale del calcolo dell'allegato
                                Dim pathorigine As String = ""
                                ' Resolves a local path according to where the document is stored.
                                ' Every case except the one that takes File unchecked verifies
                                ' that the file exists. A TipoPercorso not listed leaves
                                ' pathorigine empty, and that empty string is still added as an
                                ' attachment.
                                Select Case DocumentoDaPrelevare.TipoPercorso
                                    Case FunzioniDocumentale.TipoPercorso.Assoluto
                                        If CStr(DocumentoDaPrelevare.File & "").Trim = "" Then Throw New Exception("er_ProprietaDocumento_" & DocumentoDaPrelevare.Codice)
                                        pathorigine = DocumentoDaPrelevare.File

                                        If Not IO.File.Exists(pathorigine) Then Throw New Exception("er_exist_" & DocumentoDaPrelevare.Codice)
                                    Case FunzioniDocumentale.TipoPercorso.Arxivar
                                        pathorigine = DocumentoDaPrelevare.File
                                    Case FunzioniDocumentale.TipoPercorso.Relativo
                                        If CStr(DocumentoDaPrelevare.File & "").Trim = "" Then Throw New Exception("er_ProprietaDocumento_" & DocumentoDaPrelevare.Codice)
                                        ' Relative paths are joined to Login.RootPath with a
                                        ' backslash.
                                        pathorigine = Login.RootPath & "\" & DocumentoDaPrelevare.File
                                        If Not IO.File.Exists(pathorigine) Then Throw New Exception("er_exist_" & DocumentoDaPrelevare.Codice)
                                    Case FunzioniDocumentale.TipoPercorso.Database
                                        Dim file As String = CStr(DocumentoDaPrelevare.File & "").Trim
                                        ' A Database document with no stored file name falls back
                                        ' to the attachment description plus Mime; for example,
                                        ' description Fattura and Mime pdf give Fattura.pdf.
                                        If CStr(file & "").Trim = "" Then file = Allegato.Descrizione & "." & DocumentoDaPrelevare.Mime


                                        pathorigine = Utility.CreatePath(TypePath.RootPath, "GENERIC", "", "", 0, "") & file
                                        ' The file is fetched from the archive database only when
                                        ' missing, so an earlier copy at the same path is reused.
                                        If Not IO.File.Exists(pathorigine) Then
                                            If Not Documentale.RecuperaFileFromDatabase(DBArchivio, TRArc, DocumentoDaPrelevare.Codice, pathorigine) Then Throw New Exception("er_RecuperaFileFromDatabase_" & DocumentoDaPrelevare.Codice)
                                        End If
                                    Case FunzioniDocumentale.TipoPercorso.PWArchivio
                                        ' The helper returns the path it produced, and a blank
                                        ' result or a missing file fails the mail.
                                        pathorigine = Documentale.RecuperaFileFromPWArchivio(DocumentoDaPrelevare)
                                        If CStr(pathorigine & "").Trim = "" Then Throw New Exception("er_RecuperaFileFromPWArchivio_" & DocumentoDaPrelevare.Codice)
                                        If Not IO.File.Exists(pathorigine) Then Throw New Exception("er_RecuperaFileFromPWArchivio_exist_" & DocumentoDaPrelevare.Codice)
                                End Select


                                ElencoAllegatiDoppiInvioMail.Add(pathorigine)
                            Next


                            Dim DatiAggiuntivi As New ArrayList
                            ' The holder's RagioneSociale is offered to the template under the
                            ' code INTESTATARIO.
                            Dim ElementoDatiAgg As New FunzioniPagineSito.ValoreDinamico
                            ElementoDatiAgg.Codice = "INTESTATARIO"
                            ElementoDatiAgg.Valore = DatiIntestatario.RagioneSociale & ""
                            DatiAggiuntivi.Add(ElementoDatiAgg)
                            Dim oggettomail As String = ComunicazioneDaInviare.Oggetto
                            Dim Corpomail As Object = ComunicazioneDaInviare.corpoMail
                            ' Subject and body start as the communication's values and are passed
                            ' in for substitution with IT as the language. Whatever they hold
                            ' after the call is what SpedisciMail sends.
                            If Not GeneraOggettoCorpoMail(DBdata, TR, oggettomail, Corpomail, "", "IT", DatiAggiuntivi, Nothing) Then Throw New Exception("er_GeneraOggettoCorpoMail_COM_" & ComunicazioneDaInviare.Codice)

                            Dim Feedback As Boolean = False
                            ' A blank FEEDBACK means no feedback. Any other text must parse as
                            ' True or False, otherwise Boolean.Parse throws and the whole queued
                            ' mail is rolled back; CONFERMALETTURA follows the same rule.
                            If CStr(rw("FEEDBACK") & "").ToString.Trim <> "" Then
                                Feedback = Boolean.Parse(rw("FEEDBACK") & "")
                            End If
                            Dim Lettura As Boolean = False
                            If CStr(rw("CONFERMALETTURA") & "").ToString.Trim <> "" Then
                                Lettura = Boolean.Parse(rw("CONFERMALETTURA") & "")
                            End If

                            'invio effettivo della mail
                            Dim CodiceInvioMail As Integer = SpedisciMail(DBdata, TR, rw("INDIRIZZOINVIO"), rw("INDIRIZZODESTINATARIO"), oggettomail, Corpomail, ElencoAllegatiDoppiInvioMail, Feedback, rw("MAILCC") & "", rw("MAILCCN") & "", Lettura)
                            If CodiceInvioMail <= 0 Then Throw New Exception("er_SpedisciMail_" & rw("CHIAVE"))

                            ' Records the associated documents against the mail code, with an
                            ' empty model and the communication code, using the shared KINVIO.
                            If Not InserisciDocumentiInInviati(DBdata, TR, CodiceInvioMail, ElencoDocumentiDaAssociare, rw("INDIRIZZOINVIO"), rw("CODICEINTESTATARIO"), rw("TIPODESTINATARIO"), rw("CODICEDESTINATARIO"), rw("CODICECONTATTODEST"), rw("INDIRIZZODESTINATARIO"), "", IntKInvio, ComunicazioneDaInviare.Codice) Then Throw New Exception("er_InserisciDocumentiInInviati")
                        Next

                        ' The queue entry is removed in the same transaction only after every
                        ' document row was sent, so a failure on any row keeps it queued. With no
                        ' document rows, the entry is removed and counted without sending
                        ' anything.
                        If Not EliminaMailDaCodaInvio(DBdata, TR, rw("CHIAVE")) Then Throw New Exception("er_EliminaMailDaCodaInvio")



                        NumeroMailInviate += 1
                    Else
                        ' Running batch size, which starts from a fixed base value rather than
                        ' zero and is compared against the row's DIMENSIONIMASSIMEMAIL.
                        Dim TotaleDimensioneValidato As Long = 23553
                        Dim ElencoDocumentiDaAssociare As New ArrayList
                        Dim ElencoAllegatiDaInviareInMail As New ArrayList

                        sSQL = "SELECT * FROM dt_arch_mailxinv_doc WHERE DITTA=? AND CHIAVEMAIL=" & rw("CHIAVE")
                        CMD = New Odbc.OdbcCommand(sSQL, DBdata, TR)
                        CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        ado = New Odbc.OdbcDataAdapter(CMD)
                        Dim dtbAllegati As New DataTable
                        ado.Fill(dtbAllegati)
                        ' Documents are walked in the order the query returns them; each one
                        ' either joins the open batch or closes it and starts a new one.
                        Dim Senum = dtbAllegati.Rows.GetEnumerator
                        Dim NumeroDocumento As String = ""
                        Do While Senum.MoveNext
                            Dim Documento As FunzioniDocumentale.DocumentProperty = Documentale.ProprietaDocumento(DBdata, TR, Senum.Current("CODICEDOCUMENTO"))
                            If Documento.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & Senum.Current("CODICEDOCUMENTO"))
                            NumeroDocumento = Documento.Numero
                            'fare la stessa identica cosa del kernel. 
                            Dim pathorigine As String = ""
                            ' Same path resolution as the communication branch, except that a
                            ' Database document with no stored name is called doc plus its code
                            ' plus Mime.
                            Select Case Documento.TipoPercorso
                                Case FunzioniDocumentale.TipoPercorso.Assoluto
                                    If CStr(Documento.File & "").Trim = "" Then Throw New Exception("er_ProprietaDocumento_" & Documento.Codice)
                                    pathorigine = Documento.File
                                    If Not IO.File.Exists(pathorigine) Then Throw New Exception("er_exist_" & Documento.Codice)
                                Case FunzioniDocumentale.TipoPercorso.Arxivar
                                    pathorigine = Documento.File
                                Case FunzioniDocumentale.TipoPercorso.Relativo
                                    If CStr(Documento.File & "").Trim = "" Then Throw New Exception("er_ProprietaDocumento_" & Documento.Codice)
                                    pathorigine = Login.RootPath & "\" & Documento.File
                                    If Not IO.File.Exists(pathorigine) Then Throw New Exception("er_exist_" & Documento.Codice)
                                Case FunzioniDocumentale.TipoPercorso.Database
                                    Dim file As String = CStr(Documento.File & "").Trim
                                    If CStr(file & "").Trim = "" Then file = "doc" & Documento.Codice & "." & Documento.Mime

                                    ' Database files go into a subfolder named by the current
                                    ' minute, with doc, the document code and the Mime as the name when none is stored. A
                                    ' file already there is reused rather than fetched again.
                                    pathorigine = Utility.CreatePath(TypePath.RootPath, "GENERIC", "", "", 0, Now.ToString("yyyyMMddHHmm")) & "\" & file
                                    If Not IO.File.Exists(pathorigine) Then
                                        If Not Documentale.RecuperaFileFromDatabase(DBArchivio, TRArc, Documento.Codice, pathorigine) Then Throw New Exception("er_RecuperaFileFromDatabase")
                                    End If
                                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                                    pathorigine = Documentale.RecuperaFileFromPWArchivio(Documento)
                                    If CStr(pathorigine & "").Trim = "" Then Throw New Exception("er_RecuperaFileFromPWArchivio_" & Documento.Codice)
                                    If Not IO.File.Exists(pathorigine) Then Throw New Exception("er_RecuperaFileFromPWArchivio_exist_" & Documento.Codice)
                            End Select
                            Dim Dimensioni As Integer = 0

                            ' Database documents take their size from the archive's DIMENSIONI
                            ' column, read under TRArc; all others use the on-disk file length.
                            If Documento.TipoPercorso = FunzioniDocumentale.TipoPercorso.Database Then
                                sSQL = "SELECT DIMENSIONI FROM archiviodocumenti WHERE CHIAVE=" & Documento.Codice
                                CMD = New Odbc.OdbcCommand(sSQL, DBArchivio, TRArc)
                                Dimensioni = CMD.ExecuteScalar
                            Else
                                Dim fi As New IO.FileInfo(pathorigine)
                                Dimensioni = fi.Length
                            End If


                            ' Documents with a non-blank Stato, or whose resolved path is not on
                            ' disk, are skipped entirely: they are neither sent nor recorded.
                            If CStr(Documento.Stato & "").Trim = "" AndAlso IO.File.Exists(pathorigine) Then
                                ' An empty batch always admits the document, so one oversized file
                                ' still goes alone. Example with limit 100000 and base 23553, for
                                ' files of 40000, 30000 and 20000: the first gives 63553, the
                                ' second gives 93553, and the third would reach 113553, so the
                                ' first two are sent and the third opens a new batch.
                                If ElencoDocumentiDaAssociare.Count = 0 OrElse (TotaleDimensioneValidato + Dimensioni) <= rw("DIMENSIONIMASSIMEMAIL") Then
                                    TotaleDimensioneValidato += Dimensioni
                                    ElencoAllegatiDaInviareInMail.Add(pathorigine)
                                    ElencoDocumentiDaAssociare.Add(Documento)

                                Else
                                    Dim IndirizzoMail As String = rw("INDIRIZZOINVIO") & ""
                                    Dim oggettomail As String = ""
                                    Dim corpomail As Object = Nothing
                                    ' The sender address starts as INDIRIZZOINVIO and is passed on
                                    ' with the model and the batch. Its value after the call is
                                    ' the sender SpedisciMail uses.
                                    If Not InviaMail_GeneraMail(DBdata, TR, DBArchivio, TRArc, rw("MODELLOMAIL"), rw("CODICEINTESTATARIO"), ElencoDocumentiDaAssociare, corpomail, oggettomail, IndirizzoMail, True, True) Then Throw New Exception("er_InviaMail_GeneraMail")

                                    Dim Feedback As Boolean = False
                                    If CStr(rw("FEEDBACK") & "").ToString.Trim <> "" Then
                                        Feedback = Boolean.Parse(rw("FEEDBACK") & "")
                                    End If
                                    Dim Lettura As Boolean = False
                                    If CStr(rw("CONFERMALETTURA") & "").ToString.Trim <> "" Then
                                        Lettura = Boolean.Parse(rw("CONFERMALETTURA") & "")
                                    End If
                                    ' Sends the batch collected so far; the document that did not
                                    ' fit is not in it.
                                    Dim IDMAIL As Integer = SpedisciMail(DBdata, TR, IndirizzoMail, rw("INDIRIZZODESTINATARIO"), oggettomail, corpomail, ElencoAllegatiDaInviareInMail, Feedback, rw("MAILCC") & "", rw("MAILCCN") & "", Lettura)
                                    If IDMAIL <= 0 Then Throw New Exception("er_SpedisciMai_" & rw("CHIAVE"))

                                    ' Batches are recorded with the mail model and communication
                                    ' code 0.
                                    If Not InserisciDocumentiInInviati(DBdata, TR, IDMAIL, ElencoDocumentiDaAssociare, rw("INDIRIZZOINVIO"), rw("CODICEINTESTATARIO"), rw("TIPODESTINATARIO"), rw("CODICEDESTINATARIO"), rw("CODICECONTATTODEST"), rw("INDIRIZZODESTINATARIO"), rw("MODELLOMAIL"), IntKInvio, 0) Then Throw New Exception("er_InserisciDocumentiInInviati")

                                    ' The document that overflowed opens the next batch, and the
                                    ' total is reset to its size plus the same base value, 43553
                                    ' in the example above.
                                    ElencoAllegatiDaInviareInMail = New ArrayList
                                    ElencoAllegatiDaInviareInMail.Add(pathorigine)

                                    ElencoDocumentiDaAssociare = New ArrayList
                                    ElencoDocumentiDaAssociare.Add(Documento)
                                    TotaleDimensioneValidato = Dimensioni + 23553
                                End If
                            End If
                        Loop

                        ' Sends the last open batch, which is empty only when no document
                        ' qualified.
                        If ElencoDocumentiDaAssociare.Count > 0 Then
                            Dim IndirizzoMail As String = rw("INDIRIZZOINVIO") & ""
                            Dim oggettomail As String = ""
                            Dim corpomail As Object = Nothing
                            If Not InviaMail_GeneraMail(DBdata, TR, DBArchivio, TRArc, rw("MODELLOMAIL"), rw("CODICEINTESTATARIO"), ElencoDocumentiDaAssociare, corpomail, oggettomail, IndirizzoMail, True, True) Then Throw New Exception("er_InviaMail_GeneraMail")

                            Dim Feedback As Boolean = False
                            If CStr(rw("FEEDBACK") & "").ToString.Trim <> "" Then
                                Feedback = Boolean.Parse(rw("FEEDBACK") & "")
                            End If
                            Dim Lettura As Boolean = False
                            If CStr(rw("CONFERMALETTURA") & "").ToString.Trim <> "" Then
                                Lettura = Boolean.Parse(rw("CONFERMALETTURA") & "")
                            End If

                            Dim IDMAIL As Integer = SpedisciMail(DBdata, TR, IndirizzoMail, rw("INDIRIZZODESTINATARIO"), oggettomail, corpomail, ElencoAllegatiDaInviareInMail, Feedback, rw("MAILCC") & "", rw("MAILCCN") & "", Lettura)
                            If IDMAIL <= 0 Then Throw New Exception("er_SpedisciMail_" & rw("CHIAVE"))

                            If Not InserisciDocumentiInInviati(DBdata, TR, IDMAIL, ElencoDocumentiDaAssociare, rw("INDIRIZZOINVIO"), rw("CODICEINTESTATARIO"), rw("TIPODESTINATARIO"), rw("CODICEDESTINATARIO"), rw("CODICECONTATTODEST"), rw("INDIRIZZODESTINATARIO"), rw("MODELLOMAIL"), IntKInvio, 0) Then Throw New Exception("er_InserisciDocumentiInInviati")
                        End If
                        ' The entry is removed and counted even when no batch was sent.
                        If Not EliminaMailDaCodaInvio(DBdata, TR, rw("CHIAVE")) Then Throw New Exception("er_EliminaMailDaCodaInvio")
                        NumeroMailInviate += 1

                    End If
                    ' TR is committed first and cleared, so a failing TRArc.Commit leads the Catch
                    ' to roll back only the archive side.
                    TR.Commit()
                    TR = Nothing
                    TRArc.Commit()
                Catch ex As Exception
                    Utility.LogRecord(ex, Login.Utente)
                    ' A transaction's Connection becomes Nothing once it has been committed or
                    ' rolled back, so these checks skip transactions that are already finished.
                    If TR IsNot Nothing AndAlso TR.Connection IsNot Nothing Then TR.Rollback()
                    If TRArc IsNot Nothing AndAlso TRArc.Connection IsNot Nothing Then TRArc.Rollback()
                End Try
            Next


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TR IsNot Nothing AndAlso TR.Connection IsNot Nothing Then TR.Rollback()
            If TRArc IsNot Nothing AndAlso TRArc.Connection IsNot Nothing Then TRArc.Rollback()
            Return False
        End Try
    End Function

End Class
