' Deletes a transport DDT with everything hanging off it, archives the document printed for a DDT
' as a new version, changes a DDT's state, and reads the notes of a DDT header. Public overloads
' that take no connection open their own connection (and, for writes, their own transactions),
' call the overload that takes connections, then commit or roll back. The overloads that take
' connections work inside the caller's transactions, turn every failed step into an exception, log
' it and return False, 0 or Nothing without rolling anything back. Deletion and archiving both use
' two transactions, one on the company data database and one on the archive database.
Imports System.Data.Odbc

Partial Public Class FunzioniDDTTrasporto
    '----------------------------------------------------------------
    'Cancella un DDT 
    'restituisce True o false)
    '----------------------------------------------------------------
    Public Function EliminaDDTTrasporto(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        ' Every step below throws on failure, so the first failing step skips all later ones;
        ' nothing is rolled back here, so on False the caller must roll back both DBdataTran and
        ' DBArchivioTran to undo the steps already done.
        Try
            Dim TestataDDT As TestataDDTTrasporto
            ' A header key of zero or less is treated as "DDT not found" and stops the deletion
            ' before anything is touched.
            TestataDDT = RecuperaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT)
            If TestataDDT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTTrasporto")
            End If

            ' The same list is passed to every AnnullaRigaDDTTrasporto call below, so whatever
            ' each call puts in it builds up across all rows of this DDT.
            Dim ArrayCollectionAnnullamento As New ArrayList 'Arraylist per il settaggio dell'annullamento del record
            Dim ListaRighe As ArrayList
            ListaRighe = RecuperaRigheDDTTrasporto(DBdata, DBdataTran, ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            For Each r As RigaDDT In ListaRighe
                ' Rows are cancelled one at a time using both the read connection and the
                ' transactional connection; the first row that fails aborts the whole deletion.
                If AnnullaRigaDDTTrasporto(dbDataRead, DBdata, DBdataTran, r.Chiave, False, ArrayCollectionAnnullamento) = False Then
                    Throw New Exception("er_AnnullaRigaDDTTrasporto")
                End If
            Next

            'Prelevo le note
            Dim ListaNote As ArrayList
            ' Notes are read with the Tutte filter, so normal and commercial notes are both
            ' deleted.
            ListaNote = RecuperaNoteTestataDDTTrasporto(DBdata, DBdataTran, TestataDDT.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' A Nothing list, which the note-reading overload returns after logging an error, is
            ' handled the same as an empty list and deletion carries on.
            If ListaNote IsNot Nothing Then
                'Elimino le note collegate 
                For Each n As FunzioniCommenti.Nota In ListaNote
                    ' The note key is appended to the error text so the log shows which note could
                    ' not be deleted.
                    If Not EliminaNotaTestataDDTTrasporto(DBdata, DBdataTran, n.Chiave, False) Then Throw New Exception("er_EliminaNotaTestataDDTTrasporto_" & n.Chiave)
                Next
            End If
            'cancello gli allegati
            Dim lista As ArrayList = RecuperaListaAllegati(DBdata, DBdataTran, TestataDDT.Chiave)
            ' EliminaAllegato gets both connections and both transactions, so attachment deletion
            ' joins the same two units of work as the rest of this method.
            If lista IsNot Nothing Then
                For Each k As AllegatoDDT In lista
                    'cancello l'allegato
                    If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, k.Chiave) Then Throw New Exception("er_EliminaAllegato")
                Next
            End If
            'elimino il documento (Attenzione documento prevede un delete parziale sulle versioni del documento
            Dim MyDocumentale As New FunzioniDocumentale(Login)
            ' Every document linked to this DDT key under the object type "DDTTRASPORTO" is
            ' fetched, whatever its version.
            Dim listaDoc As ArrayList = MyDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveDDT, "DDTTRASPORTO")

            For Each ResultDocumento As FunzioniDocumentale.DocumentProperty In listaDoc
                ' A document with Versione -1 is one marked for deletion (see the archiving
                ' method) and is removed outright through both databases; any other document is
                ' only unlinked from the DDT and kept.
                If ResultDocumento.Codice > 0 AndAlso ResultDocumento.Versione = -1 Then
                    'elimino tutto
                    If Not MyDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ResultDocumento.Codice) Then Throw New Exception("er_EliminaFile")
                Else
                    If Not MyDocumentale.SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, ResultDocumento.Codice) Then Throw New Exception("er_SlegaDocumentoDaChiaveDoc")
                End If
            Next

            'cancello i parametri aggiuntivi, poi la testata
            Dim MyParamAgg As New FunzioniParametriAggiuntivi(Login)
            ' Extra parameters stored in dt_ddttra_head_pa for this DDT key are removed before the
            ' header row itself goes.
            If Not MyParamAgg.EliminaParametriAgg(DBdata, DBdataTran, "dt_ddttra_head_pa", 0, ChiaveDDT, 1) Then Throw New Exception("er_EliminaParamAggDDTTrasporto")

            'elimino le righe della packing list temp
            Dim ObjPackList As New PWKernel.FunzioniPackingList(Login)
            ' Weight, volume and pallet rows stored for this DDT under the DDTTrasporto document
            ' kind are cleared; the DDT key is put in the error text.
            If Not ObjPackList.EliminaListaPesiVolumiPallet(DBdata, DBdataTran, ChiaveDDT, FunzioniPackingList.DocPesiVolumiPallet.DDTTrasporto, False) Then Throw New Exception("er_EliminaListaPesiVolumiPallet_" & ChiaveDDT)

            'procedo con la cancellazione della testata del DDT
            Dim StringaCondizione As New Specialized.StringCollection
            StringaCondizione.Add("CHIAVE=" & ChiaveDDT)
            ' DeleteRecord must report exactly one deleted row; zero rows means the header was
            ' already gone, and any other count is also treated as a failure.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddttra_head", StringaCondizione, True) = 1 Then Throw New Exception("er_AnnullaDDTTrasporto")

            'invio dati di avanzamento di trasporto sul contocapo collegato
            If If(TestataDDT.ChiaviOrdiniContoLavoroCollegati, "").Trim <> "" Then
                'lavoro la stringa con dentro le chiavi del contocapo passate come argomento  (es.  "1232, 432, 543 ")
                Dim ObjFunzOrdCL As New PWKernel.FunzioniOrdiniContoLavoro(Login)
                ' The linked order keys are held as one comma-separated string; for example "1232,
                ' 432, 543 " splits into "1232", " 432" and " 543 ", and "12,,34" gives an empty
                ' middle piece.
                For Each NumeroContoCapo As String In If(TestataDDT.ChiaviOrdiniContoLavoroCollegati, "").Split(","c)
                    ' Pieces that are empty or blank after trimming are skipped; non-blank pieces
                    ' go on to the update with their surrounding spaces intact.
                    If If(NumeroContoCapo, "").Trim <> "" Then
                        ' The progress update runs after the header delete, inside the same data
                        ' transaction.
                        If Not ObjFunzOrdCL.AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro(DBdata, DBdataTran, NumeroContoCapo) Then
                            Throw New Exception("er_AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro")
                        End If
                    End If
                Next
            End If

            'cancello le eventuali temp (peso e volume
            If Not EliminaRigheTemp(DBdata, DBdataTran, ChiaveDDT) Then Throw New Exception("er_EliminaRigheTemp_" & ChiaveDDT)

            ' True is reached only when every step above has succeeded.
            Return True
        Catch ex As Exception
            ' The error is logged under the current user and False returned; the open transactions
            ' are left for the caller to finish.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    'elimina tutte le righe temporanee associate al DDT trasporto
    Private Function EliminaRigheTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        ' Deletes the temporary rows for this DDT inside the caller's transaction.
        Try
            Dim Sql As String
            ' The integer key is concatenated straight into the statement.
            Sql = " DELETE FROM tm_ddttra_rows WHERE CHIAVEDDT=" & ChiaveDDT
            Dim MyCommand As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' ExecuteNonQuery returns the number of rows deleted, so a DDT with no temporary rows
            ' (zero) still counts as success; only a negative result is treated as an error.
            If MyCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_EliminaRighe_" & ChiaveDDT)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '----------------------------------------------------------------
    'Archivia il documento associato ad un DDT Trasporto (versione multidb)
    '------------------------------------------------------------------
    Public Function ArchiviaDocDDTTrasporto(ByVal ChiaveDDT As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer
        ' Connections are created outside the Try so that Finally can always check their state and
        ' close them.
        Dim DBDati As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            ' The data database is opened and its transaction started first, then the archive
            ' database; these are two independent transactions, each committed on its own.
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBDatiTran = DBDati.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' All the work happens in the overload that takes connections, which returns the new
            ' document key or 0.
            Dim Flag As Integer = ArchiviaDocDDTTrasporto(DBDati, DBDatiTran, DBArchivio, DBArchivioTran, ChiaveDDT, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail, InsertAllegato, OriginalUploadedFile)

            ' A result of zero or less means archiving failed; throwing here sends control to the
            ' Catch, which rolls back both transactions.
            If Flag <= 0 Then
                Throw New Exception("er_ArchiviaDocOrdineAcquisto")
            End If
            ' The data transaction is committed first and the variable cleared, so if the archive
            ' commit then throws, the Catch does not try to roll back an already committed
            ' transaction; only the archive side is rolled back and the data changes stay
            ' committed.
            DBDatiTran.Commit()
            DBDatiTran = Nothing
            DBArchivioTran.Commit()

            DBDati.Close()
            DBArchivio.Close()
            ' On success the caller gets the key of the stored document.
            Return Flag
        Catch ex As Exception
            ' Rollback is attempted only for transactions that were actually started; if the data
            ' database failed to open, both variables are still Nothing.
            If DBDatiTran IsNot Nothing Then DBDatiTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' Closing is done only for connections not already closed, which covers both the
            ' normal path (closed before Return) and a failure partway through opening.
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function

    '----------------------------------------------------------------
    'Archivia il documento associato ad un DDT Trasporto (versione monodb)
    '------------------------------------------------------------------
    Public Function ArchiviaDocDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveDDT As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer

        ' Works entirely inside the caller's transactions; on failure it logs and returns 0, and
        ' rolling back is left to the caller.
        Try
            Dim MyDoc As New FunzioniDocumentale(Login)
            Dim MyInvioDoc As New FunzioniInvioDocumenti(Login)
            Dim TestataDoc As TestataDDTTrasporto = RecuperaTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT)
            ' A header key of zero or less means the DDT was not found.
            If TestataDoc.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTTrasporto_" & ChiaveDDT)
            End If

            ' A previous document stored for this DDT under "DDTTRASPORTO" decides both the
            ' clean-up below and the version number of the new file.
            Dim Documento As FunzioniDocumentale.DocumentProperty = MyDoc.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, TestataDoc.Chiave, "DDTTRASPORTO")
            If Documento.Codice > 0 Then
                'se il documento e' in stato da eliminare lo cancello fisicamente
                If Documento.Versione = -1 Then
                    ' A previous document with Versione -1 is in the to-be-deleted state and is
                    ' physically deleted through both databases.
                    If Not MyDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Documento) Then Throw New Exception("er_EliminaFile_" & Documento.Codice)
                Else
                    'tolgo il flag di inviato sul documento nell'area di invio mail
                    If Not MyInvioDoc.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, Documento.Codice, False) Then
                        ' Otherwise the previous document is taken out of the mail-sending area so
                        ' that it is no longer shown as sent.
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & Documento.Codice)
                    End If
                    'tolgo il flag di stampa sul documento
                    If Not MyInvioDoc.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, Documento.Codice, False) Then
                        ' It is also taken out of the transit area, which clears its printed
                        ' state.
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & Documento.Codice)
                    End If
                End If
            End If

            ' Version numbering: with no previous document the new file is version 0; a previous
            ' Versione of 2 gives 3; a previous Versione of -1 (just deleted) gives 0 again.
            Dim Progressivo As Integer = 0
            If Documento.Codice > 0 Then
                Progressivo = Documento.Versione + 1
            End If

            Dim NomeFileDestinazione As String = "DDT_" & TestataDoc.NumeroDDT
            Dim estensioneDaUsare As String = ""
            If Progressivo > 0 Then
                ' File name example: NumeroDDT 45 with Progressivo 3 gives "DDT_45_3"; with
                ' Progressivo 0 no suffix is added, giving "DDT_45".
                NomeFileDestinazione += "_" & Progressivo
            End If
            If InsertAllegato AndAlso OriginalUploadedFile <> "" Then
                'salvo con il nome del file originale (in questa casistica mi arriva sempre solo un file) (v.FindControl="File1" in DocumentoDDTTra.Aspx)
                estensioneDaUsare = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                NomeFileDestinazione += "." & estensioneDaUsare
            Else
                ' With no uploaded file, or when InsertAllegato is False, the file is always
                ' stored as a PDF.
                estensioneDaUsare = "pdf"
                NomeFileDestinazione += ".pdf"
            End If

            'recupero la lingua per la stringa descrittiva del documento
            Dim StringaDescrittiva As String = ""
            ' Only the language code IT (in any case) gets the Italian description; every other
            ' language gets English.
            If Login.Lingua.ToUpper = "IT" Then
                ' DataDDT must be an eight-digit yyyyMMdd string; it is rewritten as dd/MM/yyyy,
                ' and any other shape makes ParseExact throw, which aborts archiving.
                StringaDescrittiva = "DDT Trasporto " & TestataDoc.NumeroDDT & " del " & Date.ParseExact(TestataDoc.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                StringaDescrittiva = "Transport Delivery note " & TestataDoc.NumeroDDT & " date " & Date.ParseExact(TestataDoc.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            Dim MyElem As New FunzioniElementi(Login)
            ' The element record of the DDT is read without addresses or any of the optional
            ' extras, only to check that it exists.
            Dim resElem As FunzioniElementi.AnagraficaElementi = MyElem.PrelevaAnagraficaElementi(DBdata, DBdataTran, TestataDoc.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            ' A Nothing or blank element code is treated as "element not found".
            If If(resElem.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If
            'prelevo la causale per vedere quale registro utilizzare
            Dim MyAnag As New FunzioniAnagrafiche(Login)
            ' The sales causale of the DDT decides which document register the file goes into.
            Dim CausaleDDT As FunzioniAnagrafiche.CausaleVendita = MyAnag.RecuperaCausaleVendita(DBdata, DBdataTran, TestataDoc.Causale)
            ' An empty causale code means the causale was not found.
            If CausaleDDT.Codice = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & TestataDoc.Causale)
            End If

            'codice del registro da associare al documento
            Dim CodRegistroDDT As String = MyDoc.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "DDTTRA", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleDDT.TipoCausale, CausaleDDT.Codice)
            ' With no register code (Nothing or empty) the document cannot be filed, so archiving
            ' stops.
            If CodRegistroDDT Is Nothing OrElse CodRegistroDDT = "" Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_DDTTRA_" & TestataDoc.Causale)
            End If

            Dim TipoOggetto As String = "DDTTRASPORTO"

            'salvo il documento principale
            Dim ChiaveDocumento As Integer = MyDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NomeFileDestinazione, TelnoVan.TelnoVan.MatchType.FileSystemName), IndirizzoFileTemporaneo, TestataDoc.Chiave, _
                         StringaDescrittiva, CodRegistroDDT, TestataDoc.NumeroDDT, TipoOggetto, TestataDoc.Chiave, Login.Utente, Progressivo, estensioneDaUsare, TestataDoc.DataDDT, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, TestataDoc.CodiceElemento, 0)
            ' SalvaFile returns the new document key; zero or less means the save failed.
            If ChiaveDocumento <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If
            'setto i filtri particolari di ricerca
            If Not MyDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, ChiaveDocumento, TestataDoc.CodiceElemento, "", 0, "", "", "", "", "", "", "", "", TestataDoc.Causale, "", 0, "", Decimal.Zero, Nothing) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            'se il documento e' una nuova versione setto il vecchio documento come obsoleto con questa nuova versione
            If Progressivo > 0 Then
                ' For version 1 and above, the previous document of this DDT is marked obsolete
                ' and pointed at the newly saved key.
                If Not MyDoc.SettaObsoletoXNewVersione(DBdata, DBdataTran, "DDTTRASPORTO", TestataDoc.Chiave, ChiaveDocumento) Then
                    Throw New Exception("er_SettaObsoletoXNewVersione_" & ChiaveDocumento)
                End If
            End If

            If Progressivo > -1 Then
                'setto il flag stampato sulla testata DDT trasporto
                If Not SettaFlagStampatoTestataDDTTrasporto(DBdata, DBdataTran, ChiaveDDT, True) Then
                    Throw New Exception("er_SettaFlagStampatoTestataDDTTrasporto")
                End If
            End If

            ' With InsInAreaTransitoInvioMail the new document is placed in the transit area for
            ' later sending, and no send status is computed here.
            If InsInAreaTransitoInvioMail = True Then
                'Non lo archivio ma lo inserisco nell'area di transito inputabile all'invio
                If Not MyInvioDoc.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, ChiaveDocumento) Then
                    Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                End If
            Else
                'se il documento deve essere poi inviato manualmente allora status diverso da -1, ma preso in carico nella nuova gestione (new version 5.14.195.1014)
                If Progressivo > -1 Then
                    ' Otherwise the send status is first worked out for the new document and then
                    ' saved on it, in two separate calls.
                    Dim FlagSTatusRes As FunzioniDocumentale.StatoInvioDocumento = MyDoc.CalcolaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDocumento)
                    If Not MyDoc.SettaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDocumento, FlagSTatusRes) Then Throw New Exception("er_SettaStatoInvioDocumento")
                End If
            End If

            ' AndAlso means the attachment row is written only when InsertAllegato is True; a
            ' result of zero or less from InserisciRigaAllegato aborts archiving.
            If InsertAllegato AndAlso InserisciRigaAllegato(DBdata, DBdataTran, TestataDoc.Chiave, ChiaveDocumento, StringaDescrittiva, "DDTTRASPORTO") <= 0 Then
                Throw New Exception("er_InserisciRigaAllegato")
            End If

            'valorizzo la proprietà che mi rappresenta il documento
            Return ChiaveDocumento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Zero tells both wrappers and external callers that archiving failed.
            Return 0
        End Try
    End Function
    'imposta lo stato sul DDT Trasporto  (es. da aperto a chiuso)
    Public Function ImpostaStatoDDTTrasporto(ByVal ChiaveDDT As Integer, ByVal StatoDDT As StatoDDTTrasporto) As Boolean
        ' The connection is created outside the Try so that Finally can close it whatever happens.
        Dim DBdati As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        Try
            DBdati.ConnectionString = Login.DBAziendaString
            DBdati.Open()
            DBDatiTran = DBdati.BeginTransaction

            ' The state change runs in this method's own transaction, which is committed only if
            ' the overload that takes connections succeeds.
            If Not ImpostaStatoDDTTrasporto(DBdati, DBDatiTran, ChiaveDDT, StatoDDT) Then Throw New Exception("er_ImpostaStatoDDTTrasporto")

            DBDatiTran.Commit()
            DBdati.Close()
            Return True
        Catch ex As Exception
            ' Rollback is attempted only if the transaction was started, that is, only if opening
            ' the connection succeeded.
            If DBDatiTran IsNot Nothing Then DBDatiTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdati.State <> ConnectionState.Closed Then
                DBdati.Close()
            End If
        End Try
    End Function
    'imposta lo stato sul DDT Trasporto  (es. da aperto a chiuso)
    Public Function ImpostaStatoDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal StatoDDT As StatoDDTTrasporto) As Boolean
        ' Writes the one-letter state code into STATODDT of the header row with this key, inside
        ' the caller's transaction.
        Try
            Dim StringaCondizione As New Specialized.StringCollection
            StringaCondizione.Add("CHIAVE=" & ChiaveDDT)

            Dim StatoDDTDB As String = ""
            ' Enum to stored code: Aperta gives "A", Parziale "P", Chiusa "C", Triangolata "T";
            ' any other value leaves the code as initialised.
            Select Case StatoDDT
                Case PWKernel.FunzioniDDTTrasporto.StatoDDTTrasporto.Aperta
                    StatoDDTDB = "A"
                Case PWKernel.FunzioniDDTTrasporto.StatoDDTTrasporto.Parziale
                    StatoDDTDB = "P"
                Case PWKernel.FunzioniDDTTrasporto.StatoDDTTrasporto.Chiusa
                    StatoDDTDB = "C"
                Case PWKernel.FunzioniDDTTrasporto.StatoDDTTrasporto.Triangolata
                    StatoDDTDB = "T"
            End Select

            ' SetFlag must report exactly one updated row; zero (no header with that key) or more
            ' than one is treated as an error.
            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ddttra_head", StatoDDTDB, "STATODDT", StringaCondizione) = 1 Then
                Throw New Exception("er_ImpostaStatoDDTTrasporto")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Note"
    '----------------------------------------------------------------
    'Recupera le note associate ad un DDT 
    'Parametri: 
    '- chiave: 
    '- modalita restituzione (vedi enumeratore)

    'Restituisce: Arraylist di oggetti (FunzioniCommenti.Nota)
    '------------------------------------------------------------------
    Public Function RecuperaNoteTestataDDTTrasporto(ByVal ChiaveDDT As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        ' The connection is opened without a transaction, and Nothing is passed as the transaction
        ' to the overload that takes connections.
        Dim cn As New OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            Dim DBDataTran As OdbcTransaction = Nothing

            Dim ListaNote As ArrayList
            ListaNote = RecuperaNoteTestataDDTTrasporto(cn, DBDataTran, ChiaveDDT, ModalitaRestituzione, NoteDaRecuperare)

            cn.Close()
            ' Returns whatever the inner overload returned, including Nothing when it failed.
            Return ListaNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing here means an error was logged, not that the DDT has no notes.
            Return Nothing
        Finally
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If
        End Try
    End Function

    '----------------------------------------------------------------
    'Recupera le note associate ad un DDT 
    'Parametri: 
    '- chiave: 
    '- modalita restituzione (vedi enumeratore)

    'Restituisce: Arraylist di oggetti (FunzioniCommenti.Nota)
    '------------------------------------------------------------------
    Public Function RecuperaNoteTestataDDTTrasporto(ByRef DBdata As OdbcConnection, ByVal ChiaveDDT As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        Try
            ' Reading runs on the given connection with no transaction attached.
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaNoteTestataDDTTrasporto(DBdata, DBDataTran, ChiaveDDT, ModalitaRestituzione, NoteDaRecuperare)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '----------------------------------------------------------------
    'Recupera le note associate ad un DDT 
    'Parametri: 
    '- chiave: 
    '- modalita restituzione (vedi enumeratore)

    'Restituisce: Arraylist di oggetti (FunzioniCommenti.Nota)
    '------------------------------------------------------------------
    Public Function RecuperaNoteTestataDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        ' Builds the filter and sort order for dt_ddttra_head_note and passes the read to
        ' FunzioniCommenti.PrelevaNote.
        Try
            Dim Myn As New FunzioniCommenti(Login)
            'Definizione della condizione
            Dim StringaCondizione As New Specialized.StringCollection
            ' Notes always belong to the given DDT key; the note filter can add one more
            ' condition.
            StringaCondizione.Add("CHIAVEDDT=" & ChiaveDDT)
            ' Normali keeps every note whose TIPONOTA is not 4, Commerciali keeps only TIPONOTA 4,
            ' and Tutte adds no condition, so both kinds are returned.
            Select Case NoteDaRecuperare
                Case FunzioniCommenti.NoteDaRecuperare.Normali
                    StringaCondizione.Add("TIPONOTA<>" & 4)
                Case FunzioniCommenti.NoteDaRecuperare.Commerciali
                    StringaCondizione.Add("TIPONOTA=" & 4)
            End Select

            'Definizione del parametro di ordinamento
            Dim ArrayCampiOrdinamento As New Specialized.StringCollection
            ' Sort order: DDT key, then position, then the remaining fields as tie-breakers.
            ArrayCampiOrdinamento.Add("CHIAVEDDT")
            ArrayCampiOrdinamento.Add("POSIZIONE")
            ArrayCampiOrdinamento.Add("DDT")
            ArrayCampiOrdinamento.Add("TIPONOTA")
            ArrayCampiOrdinamento.Add("ARGOMENTONOTA")
            ArrayCampiOrdinamento.Add("DATACREAZIONE")
            ArrayCampiOrdinamento.Add("UTENTECREAZIONE")
            ArrayCampiOrdinamento.Add("DATASCADENZA")

            Dim ListaNote As ArrayList
            ' Notes are returned in the requested form (HTML or TextBox); on any error the Catch
            ' logs it and returns Nothing.
            ListaNote = Myn.PrelevaNote(DBdata, DBdataTran, "dt_ddttra_head_note", ModalitaRestituzione, StringaCondizione, ArrayCampiOrdinamento, True, "", "")
            Return ListaNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '----------------------------------------------------------------
    'Recupera i dati di una nota associata ad un DDT 
    'Parametri: 
    '- chiave: 
    '- modalita restituzione (vedi enumeratore)

    'Restituisce: FunzioniCommenti.Nota
    '------------------------------------------------------------------
    Public Function RecuperaNotaTestataDDTTrasporto(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        ' Opens its own connection for a single read and passes Nothing as the transaction.
        Dim cn As New OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            Dim DBDataTran As OdbcTransaction = Nothing

            Dim res As FunzioniCommenti.Nota
            res = RecuperaNotaTestataDDTTrasporto(cn, DBDataTran, ChiaveNota, ModalitaRestituzione)

            cn.Close()
            ' The connection is closed before returning, and Finally covers every path that exits
            ' early.
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If
        End Try
    End Function

    '----------------------------------------------------------------
    'Recupera i dati di una nota associata ad un DDT 
    'Parametri: 
    '- chiave: 
    '- modalita restituzione (vedi enumeratore)

    'Restituisce: FunzioniCommenti.Nota
    '------------------------------------------------------------------
    Public Function RecuperaNotaTestataDDTTrasporto(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            ' The read runs on the given connection with no transaction attached.
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaNotaTestataDDTTrasporto(DBdata, DBDataTran, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '----------------------------------------------------------------
    'Recupera i dati di una nota associata ad un DDT 
    'Parametri: 
    '- chiave: 
    '- modalita restituzione (vedi enumeratore)

    'Restituisce: FunzioniCommenti.Nota
    '------------------------------------------------------------------ 
    Public Function RecuperaNotaTestataDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim Myn As New FunzioniCommenti(Login)
            Dim StringaCondizione As New Specialized.StringCollection
            ' A single note is selected by its own key, not by the DDT key.
            StringaCondizione.Add("CHIAVE=" & ChiaveNota)
            'Definizione del parametro di ordinamento
            Dim ArrayCampiOrdinamento As New Specialized.StringCollection
            ArrayCampiOrdinamento.Add("CHIAVEDDT")
            ArrayCampiOrdinamento.Add("POSIZIONE")
            ArrayCampiOrdinamento.Add("DDT")
            ArrayCampiOrdinamento.Add("TIPONOTA")
            ArrayCampiOrdinamento.Add("ARGOMENTONOTA")
            ArrayCampiOrdinamento.Add("DATACREAZIONE")
            ArrayCampiOrdinamento.Add("UTENTECREAZIONE")
            ArrayCampiOrdinamento.Add("DATASCADENZA")

            Dim res As FunzioniCommenti.Nota
            ' The sort fields are the same as in the list read; PrelevaNota returns the note in
            ' the requested form, and on error the Catch returns Nothing.
            res = Myn.PrelevaNota(DBdata, DBdataTran, "dt_ddttra_head_note", ModalitaRestituzione, StringaCondizione, ArrayCampiOrdinamento, True, Nothing)
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
