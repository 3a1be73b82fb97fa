' Turns the pending "in transit" advance-invoice rows of a supplier into a new supplier advance
' invoice, and also exposes lookups of invoiceable purchase causali and of elements, causali and
' payment terms to invoice. The main function reads the transit rows and checks the supplier and
' causale. It then creates the invoice header and moves each row, with its notes, onto the invoice
' before deleting the transit row. Next it refreshes the header and, when a matching
' electronic-invoice notification exists, links it, imports its due dates and archives its XML and
' attachments. Last, it updates the progress of every touched order and sets the protocol counter.
' All invoice writes use the caller's connection and transaction. Any failure is thrown, logged
' and turned into -1.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore


    ''' <summary>
    ''' Carica righe fattura acconto da Ordine
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <returns>
    ''' >0 = chiave fattura creata
    ''' -1 = errore
    ''' </returns>
    ''' <remarks></remarks>
    Public Function TrasformaRigheFatturaAccontoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal OldNumero As String, _
                                                                           ByVal NumeroFattura As String, ByVal DataFattura As Integer, _
                                                                           ByVal Protocollo As String, ByVal TipoElemento As String, ByVal CodiceElemento As String, _
                                                                           ByVal Valuta As String, ByVal Cambio As Double, _
                                                                           ByVal DataRegistrazione As Integer, ByVal ModalitaPagamento As String, ByVal Causale As String, ByVal BolloVirtuale As Boolean, _
                                                                           ByVal Cig As String, ByVal Cup As String, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal CodCausCont As String, _
                                                                           ByVal ListaParametriFatFor As Generic.Dictionary(Of String, String), _
                                                                           ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal DataFattDaRice As Integer) As Integer

        ' Two extra connections are opened besides the caller's DBdata: the company database for
        ' master data and notification reads, and the archive database, used only for the
        ' document-filing transaction. Both are closed on the normal path and again in Finally.
        Dim DBElementiXML As New Odbc.OdbcConnection
        Dim DBArchivio As New Odbc.OdbcConnection
        ' This stays Nothing unless a notification matched. The catch block uses it to decide
        ' whether there is an archive transaction to roll back, and it is set back to Nothing
        ' right after the commit so a later failure does not try to roll back a committed
        ' transaction.
        Dim DBArchivioTranForDBElem As Odbc.OdbcTransaction = Nothing
        Try

            DBElementiXML.ConnectionString = Login.DBAziendaString
            DBElementiXML.Open()

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()

            'recupero righe fattura acconto in transito
            Dim RigheFatturaAcconoInTransito As ArrayList = RecuperaRigheFatturaAccontoInTransito(DBdata, DBdataTran, OldNumero, TipoElemento, CodiceElemento, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

            Dim UtilityPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunListini As New FunzioniListini(Login)
            Dim FunElementi As New FunzioniElementi(Login)
            Dim FunAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunDocumentale As New FunzioniDocumentale(Login)

            ' The supplier record is read on the company connection, outside the caller's
            ' transaction.
            Dim Destinatario As FunzioniElementi.AnagraficaElementi = FunElementi.PrelevaAnagraficaElementi(DBElementiXML, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' Appending "" turns a Nothing code into an empty string, so an element that is not
            ' found aborts before anything is written.
            If ((Destinatario.Codice & "").Trim = "") Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceElemento)
            End If

            'recupero notifica dal numero, anno e partita iva del destinatario
            Dim Notifica As NotificaFattEleSuppl = RecuperaNotificaDaNumeroDataPIva(DBElementiXML, NumeroFattura, DataFattura, Destinatario.PartitaIVA)

            'controllo se la notifica ha il bollo
            If (Notifica.Chiave > 0) Then
                ' The stamp-duty flag is taken from the XML only when a notification matched, and
                ' it then overrides the BolloVirtuale argument: 1 gives True, any other non-error
                ' value gives False, and -1 aborts. Without a notification the caller's value is
                ' kept.
                Dim Bollo As Integer = RecuperaPresenzaBolloDaXML(DBElementiXML, Notifica.Chiave)
                If (Bollo = -1) Then
                    Throw New Exception("er_RecuperaPresenzaBolloDaXML_" & Notifica.Chiave)
                End If
                BolloVirtuale = (Bollo = 1)
            End If

            'Verifica causale di destinazione
            Dim DatiCausale As FunzioniAnagrafiche.CausaleAcquisto = FunAnagrafiche.RecuperaCausaleAcquisto(DBElementiXML, Causale)
            ' DatiCausale is kept after this check because its TipoCausale later decides whether
            ' imported due-date amounts are made negative.
            If ((DatiCausale.Codice & "").Trim = "") Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)
            End If

            'inserisco nuova testata fattura
            Dim ChiaveFatturaCreata As Integer
            ' The header is created as a FatturaAcconto inside the caller's transaction. A key of
            ' zero or less counts as failure.
            ChiaveFatturaCreata = CreaTestataFatturaFornitore(DBdata, DBdataTran, NumeroFattura, DataFattura, Protocollo, FunzioniFattureFornitore.TipoFatturaFornitore.FatturaAcconto, _
                                                                          TipoElemento, CodiceElemento, Valuta, Cambio, DataRegistrazione, 0, 0, 0, _
                                                                          ModalitaPagamento, False, False, Causale, BolloVirtuale, Cig, Cup, BancaAppPag, BancaForn, _
                                                                          CodCausCont, False, ListaParametriFatFor, FattDaRice, Riferimenti, "", DataFattDaRice)

            If (ChiaveFatturaCreata <= 0) Then
                Throw New Exception("er_CreaTestataFatturaFornitore")
            End If

            ' The full header record is read back because each row insert below takes the whole
            ' TestataFatturaCreata, not just the key.
            Dim TestataFatturaCreata As FunzioniFattureFornitore.TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFatturaCreata)
            If (TestataFatturaCreata.Chiave <= 0) Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFatturaCreata)
            End If

            ' Order keys are collected without duplicates so each order is updated once, after all
            ' rows are in. For example, three rows on order 12 and one row on order 15 give the
            ' list [12, 15].
            Dim ListaOrdiniFornitoreDaAggiornare As New ArrayList
            Dim ListaOrdiniContoLavoroDaAggiornare As New ArrayList

            Dim AssoggettamentoIva As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
            Dim Chiave As Integer = 0

            For Each RigaFatturaAccontoInTransito As RigaFatturaAccontoInTransito In RigheFatturaAcconoInTransito

                ' The VAT liability is looked up for each row from the row's own element code,
                ' using the Vendita type of causale. Its code, trimmed, is passed to the row
                ' insert.
                AssoggettamentoIva = FunListini.RecuperaAssoggettamentoIva(DBElementiXML, RigaFatturaAccontoInTransito.CodiceElemento, "", "", 0, False, FunzioniAnagrafiche.TipoCausale.Vendita)

                'inserisco nuova riga
                Chiave = InserisciRigaFatturaAcconto(DBdata, DBdataTran, TestataFatturaCreata, RigaFatturaAccontoInTransito.ChiaveOrdine, RigaFatturaAccontoInTransito.TipoOrdine, _
                                                     RigaFatturaAccontoInTransito.Valore, RigaFatturaAccontoInTransito.TipoRiga, NumeroFattura, DataFattura, TipoElemento, CodiceElemento, _
                                                     "", False, False, (AssoggettamentoIva.Codice & "").Trim, RigaFatturaAccontoInTransito.ContoStandard, _
                                                     RigaFatturaAccontoInTransito.CentroDiCosto, RigaFatturaAccontoInTransito.VoceDiCosto)

                ' For each row the steps are: insert, then copy its notes under the new row key
                ' Chiave, then delete the transit row. All three use DBdataTran, so they stand or
                ' fall together with the caller's transaction.
                If (Chiave <= 0) Then
                    Throw New Exception("er_InserisciRigaFatturaAcconto")
                End If

                'Aggiornamento note riga fattura
                For Each Nota As FunzioniCommenti.Nota In RigaFatturaAccontoInTransito.ListaNote
                    If (Not InserisciNotaRigaFatturaAcconto(DBdata, DBdataTran, Chiave, Nota.pa, False)) Then
                        Throw New Exception("er_InserisciNotaRigaFatturaAcconto")
                    End If
                Next

                'elimino riga fattura acconto in transito
                If (Not EliminaRigaFatturaAccontoInTransito(DBdata, DBdataTran, RigaFatturaAccontoInTransito.Chiave)) Then
                    Throw New Exception("er_EliminaRigaFatturaAccontoInTransito")
                End If

                'se riga legata ad un ordine (fornitore o conto lavoro) aggiorno la quantita non fatturate
                If (RigaFatturaAccontoInTransito.ChiaveOrdine > 0 AndAlso RigaFatturaAccontoInTransito.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Fornitore) Then
                    ' Only rows with a positive ChiaveOrdine and an order type of Fornitore or
                    ' ContoLavoro are collected. Other rows are invoiced, but no order is updated
                    ' for them.
                    If (Not ListaOrdiniFornitoreDaAggiornare.Contains(RigaFatturaAccontoInTransito.ChiaveOrdine)) Then
                        ListaOrdiniFornitoreDaAggiornare.Add(RigaFatturaAccontoInTransito.ChiaveOrdine)
                    End If
                ElseIf (RigaFatturaAccontoInTransito.ChiaveOrdine > 0 AndAlso RigaFatturaAccontoInTransito.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro) Then
                    If (Not ListaOrdiniContoLavoroDaAggiornare.Contains(RigaFatturaAccontoInTransito.ChiaveOrdine)) Then
                        ListaOrdiniContoLavoroDaAggiornare.Add(RigaFatturaAccontoInTransito.ChiaveOrdine)
                    End If
                End If

            Next

            'si aggiorna testata fattura
            If (Not Me.AggiornaTestataFatturaFornitore(DBdata, DBdataTran, DBElementiXML, ChiaveFatturaCreata, True, "trasformarighe", True, True, True, True)) Then
                ' The header update runs only after every row is in place and before the
                ' VAT-exemption recalculation, which works on the invoice as it stands after this
                ' update.
                Throw New Exception("er_AggiornaTestataFatturaFornitore")
            End If

            'si verifica se la fattura deve essere senza documento aggiuntivo e si setta il flag delle righe, chiavesenzadocumento = chiave testata
            If (Not Me.RicalcolaEsenzioneIVA(DBElementiXML, DBdata, DBdataTran, ChiaveFatturaCreata, "inserimento", Notifica, ListaParametriFatFor)) Then
                ' The notification is passed even when none matched (Chiave 0), together with the
                ' supplier-invoice parameters.
                Throw New Exception("er_RicalcolaEsenzioneIVA_" & TestataFatturaCreata.Chiave)
            End If


            'ricarico testata
            TestataFatturaCreata = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFatturaCreata)
            ' The header is read again because the two previous calls change it in the database.
            ' Everything below (Data, Causale, Numero and the other fields sent back to
            ' ModificaTestataFatturaFornitore) comes from this fresh copy.
            If (TestataFatturaCreata.Chiave <= 0) Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFatturaCreata)
            End If

            If (Notifica.Chiave > 0) Then

                ' The archive transaction is opened only here. SalvaFile receives it together with
                ' the caller's transaction, while the link, due-date and notification updates
                ' below run only on the caller's transaction.
                DBArchivioTranForDBElem = DBArchivio.BeginTransaction()

                'LEGA FATTURA E NOTIFICA
                If (Not LegaFatturaNotifica(DBdata, DBdataTran, TestataFatturaCreata.Chiave, Notifica.Chiave, False)) Then
                    ' Links the new invoice key to the notification key.
                    Throw New Exception("er_LegaFatturaNotifica_KFatt_" & TestataFatturaCreata.Chiave & "_KNot_" & Notifica.Chiave)
                End If


                'se la notifica e' legata al tickets di approvazione costi, aggiorno la fattura
                If (Notifica.KTicketCostAppr > 0) Then
                    ' A positive cost-approval ticket key on the notification is copied onto the
                    ' invoice. A key of 0 means no ticket and is skipped.
                    If (Not AggiornaKTicketCostApprFattura(DBdata, DBdataTran, TestataFatturaCreata.Chiave, Notifica.KTicketCostAppr)) Then
                        Throw New Exception("er_AggiornaKTicketCostApprFattura_" & TestataFatturaCreata.Chiave)
                    End If
                End If

                'AGGIORNA SCADENZE FATTURA
                'GETFORNITORESCADENZEXML
                Dim ListaScadenzeXML As ArrayList = RecuperaListaScadenzeDaXML(DBdata, DBdataTran, Notifica.Chiave, TestataFatturaCreata.Chiave)

                ' Nothing signals a read error and aborts. An empty list means the XML carries no
                ' due dates, so the ones created with the header are kept.
                If (ListaScadenzeXML Is Nothing) Then
                    Throw New Exception("er_RecuperaListaScadenzeDaXML_" & Notifica.Chiave)
                End If

                If (ListaScadenzeXML.Count > 0) Then

                    'eliminazione scadenze create all'inserimento della fattura
                    If (Not Me.EliminaScadenzeFatturaFornitore(DBdata, DBdataTran, TestataFatturaCreata.Chiave)) Then
                        ' The header's default due dates are deleted only when the XML supplies
                        ' its own, so the two sets are never mixed.
                        Throw New Exception("er_EliminaScadenzeFatturaFornitore_" & TestataFatturaCreata.Chiave)
                    End If

                    Dim DataScadenza As Integer = 0

                    For Each ScadenzaXML As FunzioniFattureFornitore.ScadenzaFatturaFornitore In ListaScadenzeXML
                        DataScadenza = ScadenzaXML.DataScadenza

                        'se query ritorna una data nulla, si imposta data scadenza = data fattura
                        If (Not Utility.IsDate(DataScadenza)) Then
                            ' A due date that Utility.IsDate rejects, such as 0 from a null
                            ' column, falls back to the invoice date of the reloaded header.
                            DataScadenza = TestataFatturaCreata.Data
                        End If

                        ' Only the two credit-note causale types change the sign of amounts. Every
                        ' other causale stores the XML amounts as read.
                        If (DatiCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse _
                            DatiCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi _
                           ) Then

                            ' A positive amount on a credit note is stored negated while Segno is
                            ' kept as read. For example, 150.00 is stored as -150.00. Zero or
                            ' negative amounts are stored unchanged.
                            If (ScadenzaXML.Importo > 0) Then

                                ' Se la fattura è una NC fornitore
                                ' l'importo dela scadenza negativo ed il relativo segno è "-"
                                ' L'Importo lo rendo negativo. Il segno viene mantenuto per confermare se è stata fatta una modifica durante
                                ' la registrazione della nota credito
                                ' Tutto questo per supportare la gestione della visualizzazione e modifica gli importi delle scadenze
                                ' Le pagine delle gniere o del test non lo supportano

                                If (InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, TestataFatturaCreata.Chiave, ScadenzaXML.Tipopagamento, Decimal.Negate(ScadenzaXML.Importo), DataScadenza,
                                                                      ScadenzaXML.TipoRata, ScadenzaXML.Ordine, "", ScadenzaXML.Segno) <= 0) Then
                                    Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & TestataFatturaCreata.Chiave)
                                End If

                            Else
                                If (InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, TestataFatturaCreata.Chiave, ScadenzaXML.Tipopagamento, ScadenzaXML.Importo, DataScadenza,
                                                                      ScadenzaXML.TipoRata, ScadenzaXML.Ordine, "", ScadenzaXML.Segno) <= 0) Then
                                    Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & TestataFatturaCreata.Chiave)
                                End If
                            End If

                        Else


                            If (InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, TestataFatturaCreata.Chiave, ScadenzaXML.Tipopagamento, ScadenzaXML.Importo, DataScadenza,
                                                                      ScadenzaXML.TipoRata, ScadenzaXML.Ordine, "", ScadenzaXML.Segno) <= 0) Then
                                Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & TestataFatturaCreata.Chiave)
                            End If

                        End If


                    Next

                End If

                ' KKTicketPDF starts as the notification's existing XML document key. It is
                ' replaced only if the XML is archived below, and its final value is written back
                ' to the notification by AggiornaDocNotifica.
                Dim KKTicketPDF As Integer = Notifica.KDocXml
                ' The document type is derived from the invoice causale in the FATFOR context. It
                ' is shared by the XML and by every attachment, so a missing type aborts the whole
                ' notification step.
                Dim FiltroTipoDocXML As String = FunDocumentale.RecuperaTipoDoc_DaCausale(DBElementiXML, "FATFOR", FunzioniAnagrafiche.TipoCausale.Acquisto, "", TestataFatturaCreata.Causale)
                If (FiltroTipoDocXML Is Nothing OrElse FiltroTipoDocXML = "") Then
                    Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATFOR_" & TestataFatturaCreata.Causale)
                End If
                Dim NumeroDocXml As String = Notifica.NumeroFattura
                Dim DataDocXml As Integer = Notifica.DataFattura
                Dim ChiaveFatturaPerXMLber As Integer = TestataFatturaCreata.Chiave
                Dim Tipolegame As String = "FATTURAFORNITORE"
                Dim CodiceLegame As String = TestataFatturaCreata.CodiceElemento
                ' This tag is passed as the document code for the archived XML: "xml:pr" by
                ' default, "xml:pa" for a public-administration notification.
                Dim Codice As String = "xml:pr"

                If (Notifica.PaPr = FunzioniElementi.PaPr.PubblicaAmministrazione) Then
                    Codice = "xml:pa"
                End If

                'si verifica se esiste giga un file XML per la fattura e in caso negativo lo si crea
                If (Notifica.KDocXml <= 0) Then

                    ' Archiving happens only when the notification has no XML document yet and its
                    ' file exists on disk. If the file is missing, nothing is archived and
                    ' KKTicketPDF keeps its non-positive value.
                    If (System.IO.File.Exists(Notifica.XmlFilePath)) Then
                        Dim Descrizione As String = "XML Fattura Elettronica"
                        'salvataggio del file in file collegati
                        KKTicketPDF = FunDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTranForDBElem, Notifica.NomeDocXml, Notifica.XmlFilePath, ChiaveFatturaPerXMLber,
                                                               Descrizione,
                                                               FiltroTipoDocXML, NumeroDocXml, Tipolegame, ChiaveFatturaPerXMLber, "", 0, Codice, DataDocXml, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, CodiceLegame, 0)

                        ' The document is filed under the invoice key and linked as
                        ' FATTURAFORNITORE to the supplier code. A non-positive key means the save
                        ' failed.
                        If (KKTicketPDF <= 0) Then
                            Throw New Exception("er_SalvaFile_" & Notifica.XmlFilePath)
                        End If

                        ' The search filters of the document are filled from the invoice causale,
                        ' the protocol argument, and the notification's receipt date, currency and
                        ' amount.
                        If (Not FunDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, KKTicketPDF, CodiceLegame, "", 0, "", "", "", "", "", "", "", "", (TestataFatturaCreata.Causale & "").Trim(), Protocollo, Notifica.DataRicezione, (Notifica.Divisa & "").Trim(), Notifica.Importo, Nothing)) Then
                            Throw New Exception("er_SettaFiltriRicercaDocumento")
                        End If

                        If (TestataFatturaCreata.Chiave > 0) Then
                            ' Once archived, the XML becomes an attachment row of the invoice. The
                            ' header is then rewritten with its own values except the SdI
                            ' identifier, which comes from the notification, and is finally
                            ' flagged as printed.
                            If (Me.InserisciRigaAllegato(DBdata, DBdataTran, TestataFatturaCreata.Chiave, KKTicketPDF,
                                                         Descrizione, FiltroTipoDocXML) <= 0) Then
                                Throw New Exception("er_InserisciRigaAllegato_" & TestataFatturaCreata.Chiave)
                            End If

                            If (Not ModificaTestataFatturaFornitore(DBdata, DBdataTran, DBElementiXML, TestataFatturaCreata.Chiave, TestataFatturaCreata.Numero, TestataFatturaCreata.Data,
                                                                    TestataFatturaCreata.Protocollo, TestataFatturaCreata.Valuta, TestataFatturaCreata.Cambio, TestataFatturaCreata.DataRegistrazione,
                                                                    TestataFatturaCreata.ModalitaPagamento, TestataFatturaCreata.EsenzioneIva, TestataFatturaCreata.BolloVirtuale, TestataFatturaCreata.Cig,
                                                                    TestataFatturaCreata.Cup, (Notifica.IdSdI & "").Trim(), TestataFatturaCreata.BancaAppPag, TestataFatturaCreata.BancaFornitore, TestataFatturaCreata.DataCompetenza,
                                                                    TestataFatturaCreata.CausCont, TestataFatturaCreata.BancaAppForz, TestataFatturaCreata.CodContatoreProto, ListaParametriFatFor, TestataFatturaCreata.FattDaRice, TestataFatturaCreata.Riferimenti, TestataFatturaCreata.DataFattDaRice, True)) Then

                                Throw New Exception("er_ModificaTestataFatturaFornitore_" & TestataFatturaCreata.Chiave)

                            End If

                            If Not SettaFlagStampatoTestataFatturaFornitore(DBdata, DBdataTran, TestataFatturaCreata.Chiave, True) Then
                                Throw New Exception("er_SettaFlagStampatoTestataFatturaFornitore_" & TestataFatturaCreata.Chiave)
                            End If
                        End If

                    End If

                End If

                'Inserimento in file collegati degli allegati recuperati da file collegati allegati della notifica
                Dim ListaAllegatiNotifica As ArrayList = RecuperaListaAllegatiNotifica(DBElementiXML, Notifica.Chiave)
                ' Nothing is a read error and aborts. An empty list simply skips the attachment
                ' loop.
                If (ListaAllegatiNotifica Is Nothing) Then
                    Throw New Exception("er_RecuperaListaAllegatiNotifica_" & Notifica.Chiave)
                End If

                If (ListaAllegatiNotifica.Count > 0) Then
                    ' The counter advances only after an attachment is actually saved, so fallback
                    ' descriptions such as "Allegato 2 per fattura ..." number only the files that
                    ' exist. Entries with a blank path or a missing file are skipped and do not
                    ' advance it.
                    Dim i As Integer = 1
                    Dim Descrizione As String = ""
                    Dim KAllegato As Integer = 0

                    For Each NotificaAllegato As FunzioniFattureFornitore.AllegatoNotifica In ListaAllegatiNotifica
                        If ((NotificaAllegato.Path & "").Trim <> "" AndAlso System.IO.File.Exists((NotificaAllegato.Path & "").Trim)) Then
                            Descrizione = ""
                            If ((NotificaAllegato.Descrizione & "").Trim <> "") Then
                                Descrizione = (NotificaAllegato.Descrizione & "").Trim
                            Else
                                Descrizione = "Allegato " & i & " per fattura " & Notifica.NumeroFattura
                            End If

                            ' Attachments are filed with the same type, number, date, invoice key
                            ' and link as the XML. The code argument here is the attachment's MIME
                            ' type in lower case instead of the xml tag.
                            KAllegato = FunDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTranForDBElem, NotificaAllegato.NomeFile, NotificaAllegato.Path, ChiaveFatturaPerXMLber,
                                                      Descrizione,
                                                      FiltroTipoDocXML, NumeroDocXml, Tipolegame, ChiaveFatturaPerXMLber, "", 0, NotificaAllegato.Mime.ToLower, DataDocXml, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, CodiceLegame, 0)

                            If (KAllegato <= 0) Then
                                Throw New Exception("er_SalvaFile_" & Notifica.XmlFilePath)
                            End If
                            i += 1

                            If (Not FunDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, KAllegato, CodiceLegame, "", 0, "", "", "", "", "", "", "", "", (TestataFatturaCreata.Causale & "").Trim(), Protocollo, Notifica.DataRicezione, (Notifica.Divisa & "").Trim(), Notifica.Importo, Nothing)) Then
                                Throw New Exception("er_SettaFiltriRicercaDocumento")
                            End If

                            If (InserisciRigaAllegato(DBdata, DBdataTran, TestataFatturaCreata.Chiave, KAllegato,
                                                      Descrizione, FiltroTipoDocXML) <= 0) Then
                                Throw New Exception("er_InserisciRigaAllegato_" & TestataFatturaCreata.Chiave)
                            End If

                            ' Each notification attachment record gets the key of its archived
                            ' copy, tying the two together.
                            If (Not AggiornaAllegatoNotifica(DBdata, DBdataTran, NotificaAllegato.Chiave, KAllegato)) Then
                                Throw New Exception("er_AggiornaAllegatoNotifica_" & NotificaAllegato.Chiave)
                            End If
                        End If
                    Next

                End If

                'Aggiornamento del riferimento a KTicketPDF nella notifica
                'Aggiornamento di KCessionario/Prestatore sede operativa
                If (Not AggiornaDocNotifica(DBdata, DBdataTran, Notifica.Chiave, KKTicketPDF, 0, 0)) Then
                    ' Writes KKTicketPDF into the notification, with zero for the two other keys.
                    ' This value is the existing document key, the newly archived one, or a
                    ' non-positive value when nothing was archived.
                    Throw New Exception("er_AggiornaDocNotifica_" & Notifica.Chiave & "_" & KKTicketPDF & "_" & 0 & "_" & 0)
                End If

                ' The electronic invoice is marked Registrata while the archive transaction is
                ' still open, so any failure before the commit also rolls back the archive side.
                If Not AggiornaStatoFatturaElettronica(DBdata, DBdataTran, Notifica.Chiave, FunzioniFattureFornitore.StatoFattura.Registrata) Then
                    Throw New Exception("er_AggiornaStatoFatturaElettronica_" & Notifica.Chiave)
                End If

                ' The archive transaction is committed only after every notification step has
                ' succeeded. The caller's transaction remains open.
                DBArchivioTranForDBElem.Commit()
                DBArchivioTranForDBElem = Nothing

                ' Accounting checks run after the archive commit. If they fail, the method still
                ' returns -1, but the catch finds no archive transaction to roll back.
                If (Not ControllaErroriContabilita(DBElementiXML, DBdata, DBdataTran, TestataFatturaCreata, Notifica)) Then
                    Throw New Exception("er_ControllaErroriContabilita_" & TestataFatturaCreata.Chiave)
                End If

            End If

            ' Order progress is recomputed only after all rows are written and all transit rows
            ' deleted, once for each distinct order.
            If (ListaOrdiniFornitoreDaAggiornare.Count > 0) Then

                'aggiornare ordini
                Dim FunOrdFor As New FunzioniOrdiniAcquisto(Login)

                For Each ChiaveOrdineFornitore As Integer In ListaOrdiniFornitoreDaAggiornare

                    If (Not FunOrdFor.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdineFornitore)) Then
                        Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto")
                    End If

                    'inserimento rate o marcatura risconto
                    If (Not CalcolaRatRisDaOrdine(DBElementiXML, DBdata, DBdataTran, TestataFatturaCreata, ChiaveOrdineFornitore)) Then
                        ' Supplier orders also get accrual or deferral handling against the new
                        ' invoice header. Subcontracting orders below only get the progress
                        ' update.
                        Throw New Exception("er_CalcolaRatRisDaOrdine_" & ChiaveOrdineFornitore)
                    End If

                Next
            End If

            If (ListaOrdiniContoLavoroDaAggiornare.Count > 0) Then

                'aggiornare ordini
                Dim FunOrdCL As New FunzioniOrdiniContoLavoro(Login)

                For Each ChiaveOrdine As Integer In ListaOrdiniContoLavoroDaAggiornare
                    If (Not FunOrdCL.AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)) Then
                        Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro")
                    End If
                Next
            End If

            'Si salva il protocollo
            Dim year As Integer = 0

            ' NUMPROTOCOLLO set to "dataregistrazione" takes the year from the registration date.
            ' An empty value, "datafattura", any other value, or a missing key all fall back to
            ' the invoice date.
            If ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso (ListaParametriFatFor("NUMPROTOCOLLO") = "" OrElse ListaParametriFatFor("NUMPROTOCOLLO") = "datafattura") Then
                year = DataFattura
            ElseIf ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso ListaParametriFatFor("NUMPROTOCOLLO") = "dataregistrazione" Then
                year = DataRegistrazione
            Else
                year = DataFattura
            End If

            ' Loads the numerators configured for the header's protocol counter code. An empty
            ' list aborts, and so does a Nothing result, because Count then throws and ends in the
            ' catch.
            Dim numeratori As ArrayList = UtilityPegasoWeb.recuperaConfCodici(DBdata, DBdataTran, "DOC", TestataFatturaCreata.CodContatoreProto, Nothing)
            If (numeratori.Count <= 0) Then
                Throw New Exception("er_listConfNumDoc_" & TestataFatturaCreata.CodContatoreProto)
            End If

            ' The year passed is the first four characters of the chosen integer date's decimal
            ' text, which is the year when the value is laid out year-first in eight digits. A
            ' value shorter than four digits makes Substring throw, giving -1.
            If (Not SettaContatoreProtocolloFattura(DBdata, DBdataTran, Protocollo, CInt(year.ToString().Substring(0, 4)), numeratori)) Then
                Throw New Exception("ER_SettaContatoreProtocolloFattura")
            End If

            ' On success both connections are closed here. Finally closes them again only if they
            ' are still open, which covers exits through an exception.
            DBElementiXML.Close()
            DBArchivio.Close()

            Return ChiaveFatturaCreata

        Catch ex As Exception
            ' The error is logged under the current user. Only the archive transaction is rolled
            ' back here. DBdataTran belongs to the caller, who sees -1 and must undo the invoice
            ' writes.
            Utility.LogRecord(ex, Login.Utente)

            If DBArchivioTranForDBElem IsNot Nothing Then
                DBArchivioTranForDBElem.Rollback()
            End If

            Return -1
        Finally
            ' Connections opened by this method are closed here when an exception left them open.
            If (DBElementiXML.State) Then
                DBElementiXML.Close()
            End If

            If (DBArchivio.State) Then
                DBArchivio.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' This overload opens its own company connection and delegates without a transaction. It
    ''' returns Nothing on any error, so callers must tell Nothing apart from an empty string.
    ''' </summary>
    Public Function RecuperaCausaliAcquistoFatturabili() As String
        Dim DBElementiXML As New Odbc.OdbcConnection
        Try
            DBElementiXML.ConnectionString = Login.DBAziendaString
            DBElementiXML.Open()

            ' Selects the two-argument overload, passing Nothing as the transaction.
            Dim Causali As String = Me.RecuperaCausaliAcquistoFatturabili(DBElementiXML, Nothing)

            DBElementiXML.Close()

            Return Causali

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBElementiXML.State) Then
                DBElementiXML.Close()
            End If
        End Try


    End Function

    ''' <summary>
    ''' This overload uses the caller's open connection with no transaction and leaves that
    ''' connection open. Errors are logged and give Nothing.
    ''' </summary>
    Public Function RecuperaCausaliAcquistoFatturabili(ByRef DBdata As Odbc.OdbcConnection) As String
        Try
            Return Me.RecuperaCausaliAcquistoFatturabili(DBdata, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le Causali Acquisto con il campo ESCLUDIDAFATFORAC = 0 oppure = "" se non è stato mai aggiornato il DB
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <returns></returns>
    Public Function RecuperaCausaliAcquistoFatturabili(ByRef DBdata As Odbc.OdbcConnection, ByVal DBdataTran As Odbc.OdbcTransaction) As String
        ' Builds a comma-separated list of purchase causale codes whose type is not one of the
        ' five listed types. The type strings come from FunzioniAnagrafiche.TIPI_CAUSALI_ACQUISTO,
        ' not from caller input.
        Try

            Dim RisultatoAggregato As String = ""

            'Causali Acqusito da Escludere dalla ricerca delle fattura
            ' Causale Acquisto = Codice non deve essere l'apice singolo e per evitare una SQL Injection si genera la stringa dei tipi partendo dalle costanti
            Dim Sql As String = "SELECT CODICE FROM an_causaliacq WHERE TIPOCAUSALE NOT IN (" &
               "'" & FunzioniAnagrafiche.TIPI_CAUSALI_ACQUISTO(FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita) & "'," &
               "'" & FunzioniAnagrafiche.TIPI_CAUSALI_ACQUISTO(FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti) & "'," &
               "'" & FunzioniAnagrafiche.TIPI_CAUSALI_ACQUISTO(FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore) & "'," &
               "'" & FunzioniAnagrafiche.TIPI_CAUSALI_ACQUISTO(FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente) & "'," &
               "'" & FunzioniAnagrafiche.TIPI_CAUSALI_ACQUISTO(FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla) & "')"

            'LEGGO LE CAUSALI DELLE RIGHE
            Dim Comando As Odbc.OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is supplied. ADO.NET refuses
            ' to run a command on a connection that has a pending transaction unless the command
            ' carries that transaction.
            If (DBdataTran Is Nothing) Then
                Comando = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If

            Dim Reader As Odbc.OdbcDataReader
            Reader = Comando.ExecuteReader()
            While Reader.Read
                ' Every code is followed by a comma. The trailing one is removed on return.
                RisultatoAggregato &= Reader.Item("CODICE") & ","
            End While
            Reader.Close()


            ' For example, codes A1 and B2 accumulate as "A1,B2," and are returned as "A1,B2". No
            ' matching rows return an empty string, while a failure returns Nothing.
            Return (RisultatoAggregato.TrimEnd(","c))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection and delegates to the overload that takes an explicit
    ''' transaction, passing Nothing. The SortedList is returned as built there, or Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaElementiCausaliModPagDaFatturare(ByVal CodiciEle As String, ByVal FiltroDataDocDa As Integer, ByVal FiltroDataDocA As Integer, _
                                                                     ByVal FiltroCausale As String, ByVal FiltroMagazzino As String) As SortedList

        ' The connection belongs to this method, so it is closed both on success and, through
        ' Finally, after an exception.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ElementiCausaliModPag As SortedList

            ElementiCausaliModPag = RecuperaElementiCausaliModPagDaFatturare(DBData, Nothing, CodiciEle, FiltroDataDocDa, FiltroDataDocA, FiltroCausale, FiltroMagazzino)

            DBData.Close()

            Return ElementiCausaliModPag

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBData.State) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same delegation as the self-connecting overload, but on the caller's connection, which is
    ''' neither opened nor closed here. Errors are logged and give Nothing.
    ''' </summary>
    Public Function RecuperaElementiCausaliModPagDaFatturare(ByRef DBData As Odbc.OdbcConnection, ByVal CodiciEle As String, ByVal FiltroDataDocDa As Integer, ByVal FiltroDataDocA As Integer, _
                                                                     ByVal FiltroCausale As String, ByVal FiltroMagazzino As String) As SortedList

        Try

            Dim ElementiCausaliModPag As SortedList

            ElementiCausaliModPag = RecuperaElementiCausaliModPagDaFatturare(DBData, Nothing, CodiciEle, FiltroDataDocDa, FiltroDataDocA, FiltroCausale, FiltroMagazzino)

            Return ElementiCausaliModPag

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
