' Turns the in-transit rows stored for a supplier invoice into a real supplier invoice header with
' rows, inside the caller's transaction. When an electronic-invoice notification matches the
' invoice number, date and supplier VAT number, its XML data drives the virtual stamp flag, adds
' welfare-fund rows, and replaces payment deadlines. It also archives the XML and its attachments
' through a second transaction on the archive database, and marks the notification as registered.
' Afterwards it refreshes invoicing progress on the linked delivery notes and orders, and advances
' the protocol counter. Any failure is logged and turns into a -1 result.
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Linq
Imports System.Xml
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports Ionic.Zip
Imports System.Web
Imports System.IO
Imports System.Data.Common
Imports Siberix.ReportWriter

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Returns the key of the new invoice header, or -1 on any error. Every write except the
    ''' archive-side document storage goes through DBdata/DBdataTran, so committing or rolling those
    ''' back is left to the caller. Reads of master data go through dbDataRead.
    ''' </summary>
    Public Function TrasformaRigheFatturaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal OldNumero As String, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Protocollo As String, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Valuta As String, ByVal Cambio As Double, ByVal DataRegistrazione As Integer, ByVal ModalitaPagamento As String, ByVal Prefattura As Boolean, ByVal Causale As String, ByVal BolloVirtuale As Boolean, ByVal Cig As String, ByVal Cup As String, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal CodCausCont As String, ByVal BancaAppForz As Boolean, ByVal ListaParametriFatFor As Dictionary(Of String, String), ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal DataFattDaRice As Integer) As Integer
        ' Private connection to the archive database, opened here and closed in both the success
        ' path and Finally. Its transaction DBdataTran1 exists only while the notification branch
        ' runs.
        Dim DBdata1 As OdbcConnection = New OdbcConnection()
        Dim DBdataTran1 As OdbcTransaction = Nothing
        Try
            DBdata1.ConnectionString = Login.DBArchivioString
            DBdata1.Open()

            Dim FunzAnag As New FunzioniAnagrafiche(Login)
            Dim FunzElementi As New FunzioniElementi(Login)
            Dim FunzioniPw As New FunzioniPegasoWeb(Login)
            ' Reads the transit rows still filed under OldNumero for this supplier; the new header
            ' below gets NumeroFattura instead.
            Dim ArrInTransito As ArrayList = RecuperaRigheFatturaFornitoreInTransito(DBdata, DBdataTran, OldNumero, CodiceElemento, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "")
            Dim AnagFor As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(dbDataRead, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' The supplier record is required: its code and VAT number feed the notification
            ' lookup and the welfare-fund VAT lookup.
            If (AnagFor.Codice Is Nothing OrElse AnagFor.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceElemento)
            ' A Chiave greater than zero means a matching electronic-invoice notification exists;
            ' every XML-driven step below is gated on that.
            Dim DatiNotifica As NotificaFattEleSuppl = RecuperaNotificaDaNumeroDataPIva(dbDataRead, NumeroFattura, DataFattura, AnagFor.PartitaIVA)

            Dim ListaValoriCassa As ArrayList = Nothing
            If DatiNotifica.Chiave > 0 Then
                ' The XML overrides the BolloVirtuale argument: 1 sets it True, any other
                ' non-error value sets it False, and -1 aborts. For example, a caller passing True
                ' with XML result 0 gets a header without the virtual stamp.
                Dim PresenzaBollo As Integer = RecuperaPresenzaBolloDaXML(dbDataRead, DatiNotifica.Chiave)
                If PresenzaBollo = -1 Then Throw New Exception("er_RecuperaPresenzaBolloDaXML_" & DatiNotifica.Chiave)
                BolloVirtuale = (PresenzaBollo = 1)
                ' Nothing is treated as a read failure, while an empty list just means no fund
                ' contributions are added later.
                ListaValoriCassa = RecuperaPresenzaValoreCassaDaXML(dbDataRead, DatiNotifica.Chiave)
                If ListaValoriCassa Is Nothing Then Throw New Exception("er_RecuperaPresenzaValoreCassaDaXML_" & DatiNotifica.Chiave)
            End If

            ' The purchase reason must exist; its normalised code goes into the header, and the
            ' whole record is passed to every row insert and to the credit-note check on
            ' deadlines.
            Dim CausaleFatt As FunzioniAnagrafiche.CausaleAcquisto = FunzAnag.RecuperaCausaleAcquisto(dbDataRead, Causale)
            If (CausaleFatt.Codice Is Nothing OrElse CausaleFatt.Codice.Trim = "") Then Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)

            ' Header is created as an ordinary supplier invoice with the three zeros and False
            ' passed as given, and the possibly overridden stamp flag. A non-positive key aborts
            ' everything.
            Dim KTestataFat As Integer = CreaTestataFatturaFornitore(DBdata, DBdataTran, NumeroFattura, DataFattura, Protocollo, TipoFatturaFornitore.FatturaFornitore, TipoElemento, CodiceElemento, Valuta, Cambio, DataRegistrazione, 0, 0, 0, ModalitaPagamento, False, Prefattura, CausaleFatt.Codice, BolloVirtuale, Cig, Cup, BancaAppPag, BancaForn, CodCausCont, BancaAppForz, ListaParametriFatFor, FattDaRice, Riferimenti, "", DataFattDaRice)
            If KTestataFat <= 0 Then Throw New Exception("er_CreaTestataFatturaFornitore")

            ' The header is reloaded so each row insert receives its stored values, such as the
            ' VAT exemption and the reason.
            Dim TestataFat As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, KTestataFat)
            If TestataFat.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & KTestataFat)

            ' ListaKDDT, ListaKOrdAcq and ListaKOrdCL collect distinct source document keys while
            ' rows are moved, so each document's progress is refreshed once at the end.
            ' ListaRigheOrdAcq is one list shared by every row insert call.
            Dim ListaKDDT As New ArrayList
            Dim ListaKOrdAcq As New ArrayList
            Dim ListaKOrdCL As New ArrayList
            Dim ListaRigheOrdAcq As New ArrayList
            Dim AnagListini As New FunzioniListini(Login)
            Dim ProdottoServizio As String = ""
            Dim ProdottoBolloVirtuale As String = ""
            Dim KRiga As Integer = 0
            Dim Nota As New FunzioniCommenti.Nota
            For Each rgTransito As RigaFatturaInTransito In ArrInTransito
                ProdottoServizio = ""
                ProdottoBolloVirtuale = ""
                Select Case rgTransito.TipoRiga
                    Case TipoRigaCicloAttivo.Prodotto
                        ProdottoServizio = rgTransito.Prodotto
                    Case TipoRigaCicloAttivo.ProdottoServizio
                        ProdottoBolloVirtuale = rgTransito.Prodotto
                End Select
                ' Each transit row becomes an invoice row keeping its delivery-note and order
                ' links, cost accounts, VAT code, warehouse, kit and origin data.
                KRiga = InserisciRigaFatturaFornitore(DBdata, DBdataTran, dbDataRead, TipoElemento, CodiceElemento, rgTransito.Prodotto, rgTransito.UnitaMisura, rgTransito.Quantita, rgTransito.Prezzo, TestataFat, rgTransito.ChiaveDDT, rgTransito.ChiaveRigaDDT, rgTransito.ChiaveOrdine, rgTransito.TipoOrdine, rgTransito.ChiaveRigaOrdine, False, False, False, rgTransito.DescProdotto, rgTransito.TipoRiga, rgTransito.CodiceCommessa, rgTransito.CodIva, rgTransito.CentroDiCosto, rgTransito.VoceDiCosto, rgTransito.ContoStandard, rgTransito.Omaggio, rgTransito.Magazzino, CausaleFatt, rgTransito.Kkit, ListaRigheOrdAcq, rgTransito.MadeIn, rgTransito.OriPrefEu, rgTransito.CreaComponenteInCommessa, rgTransito.ChiaveStazione, False, 0)
                If KRiga <= 0 Then Throw New Exception("er_InserisciRigaFatturaFornitore")

                ' Notes are copied onto the new row, with the print-on-invoice flag taken from the
                ' note's RIPORTASUFATTURA code field through CBool.
                For Each Nota In rgTransito.ListaNote
                    If Not InserisciNotaRigaFattura(DBdata, DBdataTran, KRiga, KTestataFat, Nota.pa, CBool(Nota.CampiCodice("RIPORTASUFATTURA")), True, False) Then Throw New Exception("er_InserisciNotaRigaFattura")
                Next

                ' The transit row is deleted in the same transaction right after its copy is made.
                ' Because any later failure returns -1 and leaves rollback to the caller, rows are
                ' not lost by a partial run that the caller rolls back.
                If Not EliminaRigaFatturaFornitoreInTransito(DBdata, DBdataTran, rgTransito) Then Throw New Exception("er_EliminaRigaFatturaFornitoreInTransito")

                ' Any non-zero delivery-note key is collected. Order keys must be positive and of
                ' purchase or subcontracting type; rows linked to other order types are not
                ' tracked.
                If rgTransito.ChiaveDDT <> 0 Then
                    If Not ListaKDDT.Contains(rgTransito.ChiaveDDT) Then ListaKDDT.Add(rgTransito.ChiaveDDT)
                End If

                If rgTransito.ChiaveOrdine > 0 AndAlso rgTransito.TipoOrdine = TipoOrdine.Acquisto Then
                    If Not ListaKOrdAcq.Contains(rgTransito.ChiaveOrdine) Then ListaKOrdAcq.Add(rgTransito.ChiaveOrdine)
                ElseIf rgTransito.ChiaveOrdine > 0 AndAlso rgTransito.TipoOrdine = TipoOrdine.ContoLavoro Then
                    If Not ListaKOrdCL.Contains(rgTransito.ChiaveOrdine) Then ListaKOrdCL.Add(rgTransito.ChiaveOrdine)
                End If
            Next

            ' One extra row per fund contribution in the XML, with quantity 1 and price equal to
            ' the contribution amount. Contributions whose fund cannot be matched by rate and
            ' type, or whose fund has no expense voice, are skipped without error.
            If Not ListaValoriCassa Is Nothing AndAlso ListaValoriCassa.Count > 0 Then
                Dim CassaPrev As New FunzioniAnagrafiche.Cassa
                Dim KVoceCausCont As String = ""
                Dim KVoceAnalitica As String = ""
                Dim ContoStdCassaPrev As String = ""
                Dim Assogg As New FunzioniAnagrafiche.AssoggettamentoFiscale
                Dim KAssogg As String = ""
                Dim DescVoceDiCosto As String = ""
                For Each vlCassaPrev As ValoreCassaXML In ListaValoriCassa
                    CassaPrev = FunzAnag.RecuperaCassaDaPercentualeTipoCassa(dbDataRead, vlCassaPrev.AlCassa, vlCassaPrev.TipoCassa)
                    If (Not CassaPrev.Codice Is Nothing AndAlso CassaPrev.Codice.Trim <> "") AndAlso (Not CassaPrev.CodVoceSpesa Is Nothing AndAlso CassaPrev.CodVoceSpesa.Trim <> "") Then
                        ' All per-contribution variables are reset so values from a previous
                        ' contribution cannot leak into this one.
                        KAssogg = ""
                        ProdottoServizio = ""
                        ProdottoBolloVirtuale = ""
                        KVoceCausCont = ""
                        KVoceAnalitica = ""
                        ContoStdCassaPrev = ""
                        ' The expense voice description becomes the row description.
                        DescVoceDiCosto = CStr(Utility.GetCodeValue(dbDataRead, "an_vocidispesa", CassaPrev.CodVoceSpesa.Trim, "CODICE", "DESCRIZIONE", False, Nothing, "", -1))
                        ' The VAT subjection is looked up for the supplier and the expense voice,
                        ' with an empty product and the header's exemption. Its trimmed code is
                        ' the row's VAT code.
                        Assogg = AnagListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, AnagFor.Codice.Trim, ProdottoServizio, CassaPrev.CodVoceSpesa.Trim, TestataFat.EsenzioneIva, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
                        KAssogg = Trim(Assogg.Codice)

                        ' Computes the accounts for a service-type purchase row from the expense
                        ' voice, header reason and supplier. A False result aborts, otherwise the
                        ' three account variables are passed trimmed to the insert below.
                        If Not FunzioniPw.CalcolaContiCont(dbDataRead, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoRigaCicloAttivo.ProdottoServizio, ContoStdCassaPrev, KVoceCausCont, KVoceAnalitica, CassaPrev.CodVoceSpesa.Trim, "", Trim(TestataFat.Causale), False, False, Trim(TestataFat.CodiceElemento)) Then
                            Throw New Exception("er_CalcolaContiContCassa_" & CassaPrev.CodVoceSpesa.Trim)
                        End If

                        KRiga = InserisciRigaFatturaFornitore(DBdata, DBdataTran, dbDataRead, TipoElemento, CodiceElemento, CassaPrev.CodVoceSpesa.Trim, "", 1, vlCassaPrev.ImportoContributoCassa, TestataFat, 0, 0, 0, TipoOrdine.Nessuno, 0, False, False, False, DescVoceDiCosto, TipoRigaCicloAttivo.ProdottoServizio, "", KAssogg, Trim(KVoceCausCont), Trim(KVoceAnalitica), Trim(ContoStdCassaPrev), False, "", CausaleFatt, 0, ListaRigheOrdAcq, "", FunzioniProdotti.OriginePreferenziale.NonImpostato, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, 0, False, 0)
                        If KRiga <= 0 Then Throw New Exception("er_InserisciRigaFatturaFornitoreCassa_" & CassaPrev.Codice)
                    End If
                Next
            End If

            ' Header totals are recalculated only after all rows, fund rows included, exist, so
            ' they reflect the complete invoice.
            If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, dbDataRead, KTestataFat, False, "trasformarighe", True, True, True, True) Then Throw New Exception("er_AggiornaTestataFatturaFornitore")

            ' The VAT exemption is recalculated after the totals, using the notification data and
            ' the invoice parameters.
            If Not RicalcolaEsenzioneIVA(dbDataRead, DBdata, DBdataTran, KTestataFat, "inserimento", DatiNotifica, ListaParametriFatFor) Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & KTestataFat)

            Dim FunzDoc As New FunzioniDocumentale(Login)
            ' Reloaded again because the two previous calls changed the stored header.
            TestataFat = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, KTestataFat)
            If TestataFat.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & KTestataFat)

            If DatiNotifica.Chiave > 0 Then
                ' The archive transaction begins only here, so DBdataTran1 is non-null exactly
                ' while this block runs. The Catch rolls it back if anything inside throws before
                ' the commit.
                DBdataTran1 = DBdata1.BeginTransaction()
                If Not LegaFatturaNotifica(DBdata, DBdataTran, TestataFat.Chiave, DatiNotifica.Chiave, False) Then Throw New Exception("er_LegaFatturaNotifica_KFatt_" & TestataFat.Chiave & "_KNot_" & DatiNotifica.Chiave)

                If DatiNotifica.KTicketCostAppr > 0 Then
                    If Not AggiornaKTicketCostApprFattura(DBdata, DBdataTran, TestataFat.Chiave, DatiNotifica.KTicketCostAppr) Then Throw New Exception("er_AggiornaKTicketCostApprFattura_" & TestataFat.Chiave)
                End If

                ' Nothing is a failure. An empty list keeps the deadlines created with the header,
                ' while any XML deadlines replace them completely.
                Dim ListaScadenzeXML As ArrayList = RecuperaListaScadenzeDaXML(DBdata, DBdataTran, DatiNotifica.Chiave, TestataFat.Chiave)
                If ListaScadenzeXML Is Nothing Then Throw New Exception("er_RecuperaListaScadenzeDaXML_" & DatiNotifica.Chiave)
                If ListaScadenzeXML.Count > 0 Then
                    If Not EliminaScadenzeFatturaFornitore(DBdata, DBdataTran, TestataFat.Chiave) Then Throw New Exception("er_EliminaScadenzeFatturaFornitore_" & TestataFat.Chiave)

                    Dim KScad As Integer = 0
                    Dim DataScad As Integer = 0
                    For Each vlScadenza As ScadenzaFatturaFornitore In ListaScadenzeXML
                        DataScad = vlScadenza.DataScadenza
                        ' Invalid XML due dates fall back to the invoice date.
                        If Not Utility.IsDate(CStr(DataScad)) Then DataScad = TestataFat.Data
                        ' For credit-note reasons positive amounts are negated, so 150 becomes
                        ' -150, while zero or negative amounts are kept. For all other reasons
                        ' amounts are stored as read.
                        If (CausaleFatt.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse CausaleFatt.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi) Then
                            ''Inversione importo se scadenza positiva
                            If vlScadenza.Importo > 0 Then
                                KScad = InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, TestataFat.Chiave, vlScadenza.Tipopagamento, -vlScadenza.Importo, DataScad, vlScadenza.TipoRata, vlScadenza.Ordine, "", vlScadenza.Segno)
                                If KScad <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & TestataFat.Chiave)
                            Else
                                KScad = InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, TestataFat.Chiave, vlScadenza.Tipopagamento, vlScadenza.Importo, DataScad, vlScadenza.TipoRata, vlScadenza.Ordine, "", vlScadenza.Segno)
                                If KScad <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & TestataFat.Chiave)
                            End If
                        Else
                            KScad = InserisciScadenzaFatturaFornitore(DBdata, DBdataTran, TestataFat.Chiave, vlScadenza.Tipopagamento, vlScadenza.Importo, DataScad, vlScadenza.TipoRata, vlScadenza.Ordine, "", vlScadenza.Segno)
                            If KScad <= 0 Then Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & TestataFat.Chiave)
                        End If
                    Next
                End If
                ' Starts from any document already linked to the notification; it stays that value
                ' unless the XML is archived below, and is finally written back to the
                ' notification.
                Dim KDocXml As Integer = DatiNotifica.KDocXml
                ' The document type comes from the FATFOR configuration for the header's purchase
                ' reason and is required for both the XML and the attachments.
                Dim TipoDoc As String = FunzDoc.RecuperaTipoDoc_DaCausale(dbDataRead, "FATFOR", FunzioniAnagrafiche.TipoCausale.Acquisto, "", TestataFat.Causale)
                If TipoDoc Is Nothing OrElse TipoDoc = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATFOR_" & TestataFat.Causale)
                Dim DescPerDoc As String = DatiNotifica.NumeroFattura
                Dim DataDoc As Integer = DatiNotifica.DataFattura
                Dim KTab As Integer = TestataFat.Chiave
                Dim Tabella As String = "FATTURAFORNITORE"
                Dim StrChiave As String = TestataFat.CodiceElemento
                Dim Modalita As String = "xml:pr"
                ' Storage mode is "xml:pa" for public-administration invoices and "xml:pr"
                ' otherwise.
                If DatiNotifica.PaPr = FunzioniElementi.PaPr.PubblicaAmministrazione Then Modalita = "xml:pa"

                'Salvataggio xml della fattura in archivio documenti
                If DatiNotifica.KDocXml <= 0 Then
                    If File.Exists(DatiNotifica.XmlFilePath) Then
                        Dim Descrizione As String = "XML Fattura Elettronica"
                        KDocXml = FunzDoc.SalvaFile(DBdata, DBdataTran, DBdata1, DBdataTran1, DatiNotifica.NomeDocXml, DatiNotifica.XmlFilePath, KTab, Descrizione, TipoDoc, DescPerDoc, Tabella, KTab, "", 0, Modalita, DataDoc, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, StrChiave, 0)
                        If KDocXml <= 0 Then Throw New Exception("er_SalvaFile_" & DatiNotifica.XmlFilePath)

                        ' Search filters tie the archived document to supplier, reason, protocol,
                        ' reception date, currency and amount.
                        If Not FunzDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, KDocXml, StrChiave, "", 0, "", "", "", "", "", "", "", "", Trim(TestataFat.Causale), Protocollo, DatiNotifica.DataRicezione, Trim(DatiNotifica.Divisa), DatiNotifica.Importo, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

                        If TestataFat.Chiave > 0 Then
                            If InserisciRigaAllegato(DBdata, DBdataTran, TestataFat.Chiave, KDocXml, Descrizione, TipoDoc) <= 0 Then Throw New Exception("er_InserisciRigaAllegato_" & TestataFat.Chiave)
                            ' The header is rewritten with its current values, except that the SdI
                            ' identifier is taken from the notification.
                            If Not ModificaTestataFatturaFornitore(DBdata, DBdataTran, dbDataRead, TestataFat.Chiave, TestataFat.Numero, TestataFat.Data, TestataFat.Protocollo, TestataFat.Valuta, TestataFat.Cambio, TestataFat.DataRegistrazione, TestataFat.ModalitaPagamento, TestataFat.EsenzioneIva, TestataFat.BolloVirtuale, TestataFat.Cig, TestataFat.Cup, Trim(DatiNotifica.IdSdI), TestataFat.BancaAppPag, TestataFat.BancaFornitore, TestataFat.DataCompetenza, TestataFat.CausCont, TestataFat.BancaAppForz, TestataFat.CodContatoreProto, ListaParametriFatFor, TestataFat.FattDaRice, TestataFat.Riferimenti, TestataFat.DataFattDaRice, True) Then Throw New Exception("er_ModificaTestataFatturaFornitore_" & TestataFat.Chiave)

                            ' The invoice is flagged as printed.
                            If Not SettaFlagStampatoTestataFatturaFornitore(DBdata, DBdataTran, TestataFat.Chiave, True) Then Throw New Exception("er_SettaFlagStampatoTestataFatturaFornitore_" & TestataFat.Chiave)
                        End If

                    End If
                End If

                'Prelevo eventuali allegati e creo doc e relativa riga di allegato legata alla testata
                Dim ListaAllegatiNotificaSuppl As ArrayList = RecuperaListaAllegatiNotifica(dbDataRead, DatiNotifica.Chiave)
                If ListaAllegatiNotificaSuppl Is Nothing Then Throw New Exception("er_RecuperaListaAllegatiNotifica_" & DatiNotifica.Chiave)
                If ListaAllegatiNotificaSuppl.Count > 0 Then
                    ' The counter advances only for attachments actually archived. So if the first
                    ' listed file is missing, the next one saved without a description is named
                    ' "Allegato 1 per fattura" plus the invoice number.
                    Dim ProgressivoAllegati As Integer = 1
                    For Each allegato As AllegatoNotifica In ListaAllegatiNotificaSuppl
                        ' Attachments with an empty path or no file on disk are skipped silently.
                        If (Not allegato.Path Is Nothing AndAlso allegato.Path.Trim <> "") AndAlso File.Exists(allegato.Path.Trim) Then
                            Dim DescrizioneVoceAllegato As String = ""
                            If (Not allegato.Descrizione Is Nothing AndAlso allegato.Descrizione.Trim <> "") Then
                                DescrizioneVoceAllegato = allegato.Descrizione.Trim
                            Else
                                DescrizioneVoceAllegato = "Allegato " & ProgressivoAllegati & " per fattura " & DatiNotifica.NumeroFattura
                            End If
                            ' The attachment's MIME type, lowercased, is passed in the same
                            ' argument position used for the XML storage mode.
                            Dim KDocAllegato As Integer = FunzDoc.SalvaFile(DBdata, DBdataTran, DBdata1, DBdataTran1, allegato.NomeFile, allegato.Path, KTab, DescrizioneVoceAllegato, TipoDoc, DescPerDoc, Tabella, KTab, "", 0, allegato.Mime.ToLower, DataDoc, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, StrChiave, 0)
                            If KDocAllegato <= 0 Then Throw New Exception("er_SalvaFile_" & DatiNotifica.XmlFilePath)
                            If Not FunzDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, KDocAllegato, StrChiave, "", 0, "", "", "", "", "", "", "", "", Trim(TestataFat.Causale), Protocollo, DatiNotifica.DataRicezione, Trim(DatiNotifica.Divisa), DatiNotifica.Importo, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")
                            If InserisciRigaAllegato(DBdata, DBdataTran, TestataFat.Chiave, KDocAllegato, DescrizioneVoceAllegato, TipoDoc) <= 0 Then Throw New Exception("er_InserisciRigaAllegato_" & TestataFat.Chiave)
                            ' Each archived attachment is linked back to its notification
                            ' attachment record.
                            If Not AggiornaAllegatoNotifica(DBdata, DBdataTran, allegato.Chiave, KDocAllegato) Then Throw New Exception("er_AggiornaAllegatoNotifica_" & allegato.Chiave)
                            ProgressivoAllegati += 1
                        End If
                    Next
                End If
                ' Stores the XML document key on the notification, either the one it already had
                ' or the one just saved, or whatever value KDocXml holds if neither applies.
                If Not AggiornaDocNotifica(DBdata, DBdataTran, DatiNotifica.Chiave, KDocXml, 0, 0) Then Throw New Exception("er_AggiornaDocNotifica_" & DatiNotifica.Chiave & "_" & KDocXml & "_" & 0 & "_" & 0)
                ' The electronic invoice is marked as registered.
                If Not AggiornaStatoFatturaElettronica(DBdata, DBdataTran, DatiNotifica.Chiave, StatoFattura.Registrata) Then Throw New Exception("er_AggiornaStatoFatturaElettronica_" & DatiNotifica.Chiave)

                ' After the commit the variable is cleared so the Catch does not try to roll back
                ' a committed transaction. If the accounting check below then fails, the archived
                ' documents remain.
                DBdataTran1.Commit()
                DBdataTran1 = Nothing
                If Not ControllaErroriContabilita(dbDataRead, DBdata, DBdataTran, TestataFat, DatiNotifica) Then Throw New Exception("er_ControllaErroriContabilita_" & TestataFat.Chiave)
            End If

            ' Stored as Object in the ArrayList, so each key is converted back with CInt.
            If ListaKDDT.Count > 0 Then
                Dim FunzDDT As New FunzioniDDTFornitore(Login)
                For Each KDDT As Object In ListaKDDT
                    If Not FunzDDT.AggiornaAvanzamentoFatturazioneTestataDDTFornitore(DBdata, DBdataTran, CInt(KDDT)) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTFornitore")
                Next
            End If

            ' Each distinct purchase order gets its invoicing and delivery progress refreshed,
            ' then CalcolaRatRisDaOrdine runs against the new header.
            If ListaKOrdAcq.Count > 0 Then
                Dim FunzOrdAcq As New FunzioniOrdiniAcquisto(Login)
                For Each KOrdAcq As Integer In ListaKOrdAcq
                    If Not FunzOrdAcq.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBdata, DBdataTran, KOrdAcq) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto")
                    If Not FunzOrdAcq.AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(DBdata, DBdataTran, KOrdAcq) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto")

                    If Not CalcolaRatRisDaOrdine(dbDataRead, DBdata, DBdataTran, TestataFat, KOrdAcq) Then Throw New Exception("er_CalcolaRatRisDaOrdine_" & KOrdAcq)
                Next

            End If

            ' Subcontracting orders only get their invoicing progress refreshed.
            If ListaKOrdCL.Count > 0 Then
                Dim FunzOrdCL As New FunzioniOrdiniContoLavoro(Login)
                For Each KOrdCL As Integer In ListaKOrdCL
                    If Not FunzOrdCL.AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(DBdata, DBdataTran, KOrdCL) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro")

                Next

            End If

            'Aggiorno contatore protocollo
            Dim DataProtocollo As Integer = 0
            ' The protocol year comes from the invoice date when NUMPROTOCOLLO is empty or
            ' "datafattura", and from the registration date when it is "dataregistrazione". A
            ' missing key or any other value also falls back to the invoice date.
            If ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso (ListaParametriFatFor("NUMPROTOCOLLO") = "" OrElse ListaParametriFatFor("NUMPROTOCOLLO") = "datafattura") Then
                DataProtocollo = DataFattura
            ElseIf ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso ListaParametriFatFor("NUMPROTOCOLLO") = "dataregistrazione" Then
                DataProtocollo = DataRegistrazione
            Else
                DataProtocollo = DataFattura
            End If

            Dim CodiceDocumento As String = "FATFOR"
            ' Pro-forma invoices use their own counter configuration.
            If Prefattura Then CodiceDocumento = "PREFATFOR"

            Dim listConfNumDocPF As ArrayList = Nothing
            If Prefattura Then
                ' For pro-formas, the first value of the dictionary returned for PREFATFOR is
                ' taken as the configuration list. An empty list aborts.
                listConfNumDocPF = CType(FunzioniPw.recuperaConfNumDocDaCausale(DBdata, DBdataTran, (CodiceDocumento), FunzioniAnagrafiche.TipoCausale.Nessuno, "", "").Values.Cast(Of Object).ElementAtOrDefault(0), ArrayList)
                If Not listConfNumDocPF.Count > 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_" & CodiceDocumento)
            Else
                ' Otherwise the configuration comes from the header's protocol counter code; an
                ' empty list aborts.
                listConfNumDocPF = FunzioniPw.recuperaConfCodici(DBdata, DBdataTran, "DOC", TestataFat.CodContatoreProto, Nothing)
                If Not listConfNumDocPF.Count > 0 Then Throw New Exception("er_listConfNumDoc_" & TestataFat.CodContatoreProto)
            End If

            ' The year is the first four characters of the integer date, so the date must start
            ' with a four-digit year.
            If Not SettaContatoreProtocolloFattura(DBdata, DBdataTran, Protocollo, CInt(DataProtocollo.ToString.Substring(0, 4)), listConfNumDocPF) Then Throw New Exception("ER_SettaContatoreProtocolloFattura")
            DBdata1.Close()
            Return KTestataFat
        Catch ex As Exception
            ' The error is logged with the current user and -1 is returned; the caller's
            ' transaction is not touched here.
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran1 IsNot Nothing Then
                DBdataTran1.Rollback()
            End If
            Return -1
        Finally
            ' Closes the archive connection on every exit path, including the success path that
            ' already closed it.
            If DBdata1.State <> ConnectionState.Closed Then
                DBdata1.Close()
            End If
        End Try
    End Function

End Class
