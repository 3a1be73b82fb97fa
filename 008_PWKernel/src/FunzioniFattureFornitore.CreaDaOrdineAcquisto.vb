' Builds a supplier invoice from a services purchase order and, when a matching received
' electronic invoice exists, attaches its XML and PDF files and takes its payment installments,
' then advances the order and the protocol counter. CreaFatturaDaOrdineAcquisto writes the invoice
' through the caller's connection and transaction and reads reference data through a separate read
' connection. It also stores documents through its own archive connection and local transaction,
' which it commits only at the end. Each checked step that fails throws an error code that the
' catch block logs, and the result becomes -1. The accrual and deferral readers open a company
' database connection and delegate to an overload that takes a connection and a transaction.
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography
Imports Ionic.Zip
Imports PWKernel.FunzioniPagamenti
Imports ReportWriter
Imports System.Xml.Serialization

Partial Public Class FunzioniFattureFornitore

#Region " Crea Fattura da Ri, Scad, ED"
    ''' <summary>
    ''' Returns the new invoice header key, or -1 after logging any failure. DataFattura and
    ''' DataRegistrazione must be yyyyMMdd integers, because both are parsed with ParseExact and the
    ''' protocol year is cut from their first four digits. BolloVirtuale is only a default: a
    ''' matching notification replaces it with the stamp flag read from its XML. DBDataTran is
    ''' neither committed nor rolled back here, so on -1 the caller must undo the rows already
    ''' written through it.
    ''' </summary>
    Public Function CreaFatturaDaOrdineAcquisto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, _
                                            ByVal ChiaveOrdine As Integer, _
                                            ByVal NumeroFattura As String, ByVal Protocollo As String, ByVal DataFattura As Integer, _
                                            ByVal DataRegistrazione As Integer, _
                                            ByVal Prefattura As Boolean, ByVal BolloVirtuale As Boolean, ByVal Cambio As Decimal, _
                                            ByVal Cig As String, ByVal Cup As String, _
                                            ByVal CodCausCont As String, ByVal BancaAppForz As Boolean, _
                                            ByVal ListaParametriFatFor As Generic.Dictionary(Of String, String)) As Integer

        ' Separate connection to the archive database, used only for saving attachment files; it
        ' is opened below and closed in Finally if still open.
        Dim DBDataLocal As New Odbc.OdbcConnection
        ' Stays Nothing unless a notification is found, so both the commit and the rollback below
        ' are skipped for orders without an electronic invoice.
        Dim TransazioneLocale As Odbc.OdbcTransaction = Nothing
        Try
            Dim FunzioniOrdini As New FunzioniOrdiniAcquisto(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)

            DBDataLocal.ConnectionString = Login.DBArchivioString
            DBDataLocal.Open()

            ' A header key of zero or less means the order could not be read; the order key is
            ' appended to the error code so the log shows which order failed.
            Dim TestataOrdine As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = FunzioniOrdini.RecuperaTestataOrdineAcquisto(DBDataRead, ChiaveOrdine)
            If TestataOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)
            End If

            ' An empty causale code means the order's causale was not found; its code is later
            ' used for the header, the accounts and the document type.
            Dim CausaleTestata As FunzioniAnagrafiche.CausaleAcquisto = FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBDataRead, TestataOrdine.Causale)
            If If(CausaleTestata.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & TestataOrdine.Causale)
            Else
                ' Only the two services causali are accepted; any other purchase causale is
                ' rejected with the order key.
                If CausaleTestata.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.FornitoreServizi AndAlso _
                        CausaleTestata.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                    Throw New Exception("er_CausaleNonServizi_" & TestataOrdine.Chiave)
                End If
            End If

            ' Supplier record of the order, read without addresses; its VAT number finds the
            ' notification, and its type and code go on the header and on every row. A blank code
            ' means the supplier was not found.
            Dim AnagraficaElemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, TestataOrdine.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If If(AnagraficaElemento.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataOrdine.Fornitore)
            End If

            'GESTIONE NOTIFICA FATFOR da SDI
            Dim Notifica As FunzioniFattureFornitore.NotificaFattEleSuppl = RecuperaNotificaDaNumeroDataPIva(DBDataRead, NumeroFattura, DataFattura, AnagraficaElemento.PartitaIVA)
            ' The notification is looked up by invoice number, invoice date and supplier VAT
            ' number; a key above zero means a received electronic invoice matched and switches on
            ' all the steps inside the later notification block.
            If Notifica.Chiave > 0 Then
                ' -1 means the stamp presence could not be read from the XML and aborts; 1 sets
                ' BolloVirtuale, and any other value clears it.
                Dim BolloDaFile As Integer = RecuperaPresenzaBolloDaXML(DBDataRead, Notifica.Chiave)
                If BolloDaFile = -1 Then
                    Throw New Exception("er_RecuperaPresenzaBolloDaXML_" & Notifica.Chiave)
                End If
                BolloVirtuale = (BolloDaFile = 1)
            End If
            'GESTIONE NOTIFICA FATFOR da SDI

            'GESTIONE SERVIZI DA COMPETENZA
            Dim Competenza As Boolean = False
            Dim DataCompetenza As Integer = 0
            ' Both integers are parsed with the yyyyMMdd pattern; a value not in that form throws
            ' and the whole creation returns -1.
            Dim DataRegistrazioneFatt As DateTime = DateTime.ParseExact(DataRegistrazione.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim DataFatturaFatt As DateTime = DateTime.ParseExact(DataFattura.ToString, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            If DataRegistrazioneFatt.Year <> DataFatturaFatt.Year Then
                ' Competence dating is switched on only when AUTO_FATTRICEVERE is present, not
                ' blank and parses as a Boolean true; a value such as 1 or yes makes Boolean.Parse
                ' throw, which fails the whole creation.
                If ListaParametriFatFor.ContainsKey("AUTO_FATTRICEVERE") AndAlso Not If(ListaParametriFatFor("AUTO_FATTRICEVERE"), "").Trim = "" AndAlso Boolean.Parse(If(ListaParametriFatFor("AUTO_FATTRICEVERE"), "").Trim) Then
                    Competenza = True
                End If
            End If

            If Competenza Then
                If DataRegistrazioneFatt.Year <> DataFatturaFatt.Year Then
                    ' Example: an invoice dated in December and registered in January of the next
                    ' year gets its own invoice date as competence date, so its cost stays in the
                    ' invoice year.
                    DataCompetenza = CInt(DataFatturaFatt.ToString("yyyyMMdd"))
                Else
                    DataCompetenza = CInt(DataRegistrazioneFatt.AddYears(-1).Year.ToString & "1231")
                End If
            End If
            'FINE GESTIONE SERVIZI DA COMPETENZA"

            'CREO TESTATA FATTURA
            Dim ChiaveTestataFattura As Integer = Me.CreaTestataFatturaFornitore(DBData, DBDataTran, NumeroFattura, DataFattura, Protocollo, _
                                                                                    FunzioniFattureFornitore.TipoFatturaFornitore.FatturaFornitore, _
                                                                                    AnagraficaElemento.Tipo, AnagraficaElemento.Codice, _
                                                                                    TestataOrdine.Valuta, Cambio, DataRegistrazione, _
                                                                                    0, 0, 0, TestataOrdine.ModalitaPagamento, _
                                                                                    True, False, CausaleTestata.Codice, BolloVirtuale, Cig, Cup, _
                                                                                    TestataOrdine.Banca, AnagraficaElemento.AttributiFinanziari.Banca, CodCausCont, BancaAppForz, _
                                                                                    ListaParametriFatFor, Competenza, "", "", DataCompetenza)
            ' The header carries the order's currency, payment mode and bank, the supplier's bank,
            ' the checked causale and the competence values; a key of zero or less aborts before
            ' any row is written.
            If ChiaveTestataFattura <= 0 Then
                Throw New Exception("er_CreaTestataFatturaFornitore")
            End If

            'DISTRIBUISCO EVENTUALI NOTE DA RIGHE ORDINE A RAT/RIS
            If Not Me.CalcolaRatRisDaOrdine(DBDataRead, DBData, DBDataTran, ChiaveTestataFattura, TestataOrdine.Chiave) Then
                ' Runs with the new header key and the order key, before the invoice rows are
                ' inserted.
                Throw New Exception("er_CalcolaRatRisDaOrdine_" & ChiaveOrdine)
            End If
            'FINE DISTRIBUISCO EVENTUALI NOTE DA RIGHE ORDINE A RAT/RIS

            'CREO RIGHE DI FATTURA
            Dim RigheOrdine As ArrayList = FunzioniOrdini.RecuperaRigheOrdineAcquisto(DBData, DBDataTran, TestataOrdine.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            ' Rows are read through the write connection and transaction; Nothing means the read
            ' failed, while an empty list is accepted and leaves a header without rows.
            If RigheOrdine Is Nothing Then
                Throw New Exception("er_RecuperaRigheOrdineAcquisto_" & TestataOrdine.Chiave)
            Else
                Dim ContoFatt As String = ""
                Dim MadeIn As String = ""
                Dim OriPref As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato
                For Each RigaOrdine As FunzioniOrdiniAcquisto.RigaOrdineAcquisto In RigheOrdine
                    ' MadeIn and OriPref are reset for each row so that a row that is not a
                    ' catalog product does not carry over the origin of an earlier catalog row.
                    MadeIn = ""
                    OriPref = FunzioniProdotti.OriginePreferenziale.NonImpostato
                    ' The accounting account for the row depends on the purchase causale type, the
                    ' row type, the product, the warehouse, the header causale and the supplier; a
                    ' failure aborts with a code that does not name the row.
                    If Not FunzioniPegasoWeb.CalcolaContiCont(DBDataRead, FunzioniAnagrafiche.TipoCausale.Acquisto, RigaOrdine.TipoRiga, _
                                                                ContoFatt, "", "", RigaOrdine.Prodotto, RigaOrdine.Magazzino, CausaleTestata.Codice, False, False, AnagraficaElemento.Codice) Then
                        Throw New Exception("er_ChiaveRiga_InserisciRigaFattura")
                    End If
                    ' Made-in and preferential origin are looked up only for catalog product rows;
                    ' other row types keep the empty values set above.
                    If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoCatalogo Then
                        If Not FunzioniAnagrafiche.RecuperaMadeInOriPrefEU(DBDataRead, RigaOrdine.Prodotto, MadeIn, OriPref) Then
                            Throw New Exception("er_RecuperaMadeInOriPrefEU_" & RigaOrdine.Prodotto)
                        End If
                    End If
                    ' Each order row becomes one invoice row with the same product, unit,
                    ' quantity, price, job, VAT code, cost centre, cost item, warehouse and kit,
                    ' and keeps the order key and order row key as references.
                    Dim ChiaveRigaFattura As Integer = Me.InserisciRigaFatturaFornitore(DBData, DBDataTran, DBDataRead, _
                                                                                        AnagraficaElemento.Tipo, AnagraficaElemento.Codice, _
                                                                                        RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, _
                                                                                        RigaOrdine.Quantita, RigaOrdine.Prezzo, ChiaveTestataFattura, _
                                                                                        0, 0, RigaOrdine.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.NonImpostato, RigaOrdine.Chiave, _
                                                                                        False, False, False, RigaOrdine.DescProdotto, RigaOrdine.TipoRiga, _
                                                                                        RigaOrdine.CodiceCommessa, RigaOrdine.CodiceIVA, _
                                                                                        RigaOrdine.CentroDiCosto, RigaOrdine.VoceDiCosto, ContoFatt, _
                                                                                        False, RigaOrdine.Magazzino, RigaOrdine.KKit, Nothing, _
                                                                                        MadeIn, OriPref, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare, 0, False, 0)
                    If ChiaveRigaFattura <= 0 Then
                        Throw New Exception("er_InserisciRigaFatturaFornitore")
                    End If

                    'INSERISCO LE NOTE DA RIGA DI ORDINE
                    For Each RigaOrdineNote As FunzioniCommenti.Nota In RigaOrdine.ListaNote
                        ' Each note of the order row is copied to the new invoice row, passing the
                        ' value of the note's RIPORTASUFATTURA code field along with it.
                        If Not Me.InserisciNotaRigaFattura(DBData, DBDataTran, ChiaveRigaFattura, ChiaveTestataFattura, RigaOrdineNote.pa, RigaOrdineNote.CampiCodice("RIPORTASUFATTURA"), True, False) Then
                            Throw New Exception("er_InserisciNotaRigaFattura")
                        End If
                    Next
                    'FINE INSERISCO LE NOTE DA RIGA DI ORDINE

                Next
            End If

            'AGGIORNO TESTATA FATTURA
            If Not Me.AggiornaTestataFatturaFornitore(DBData, DBDataTran, DBDataRead, ChiaveTestataFattura, False, "trasformarighe", True, True, True, True) Then
                ' Runs in trasformarighe mode after the row loop, so it sees every inserted row.
                Throw New Exception("er_AggiornaTestataFatturaFornitore")
            End If

            'RICALCOLO L'ESENZIONE IVA DELLA FATTURA
            If Not Me.RicalcolaEsenzioneIVA(DBDataRead, DBData, DBDataTran, ChiaveTestataFattura, "inserimento", Notifica, ListaParametriFatFor) Then
                ' Runs in inserimento mode and receives the notification even when its key is zero
                ' or less.
                Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveTestataFattura)
            End If

            Dim FunzioniDoc As New FunzioniDocumentale(Login)
            ' The header is reloaded through the write transaction, so the values set by the
            ' update and the recalculation above are visible to the notification steps and to the
            ' protocol counter.
            Dim TestataFattura As FunzioniFattureFornitore.TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBData, DBDataTran, ChiaveTestataFattura)

            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveTestataFattura)
            End If

            ' Every step up to the accounting check below runs only for invoices that matched a
            ' received electronic invoice.
            If Notifica.Chiave > 0 Then
                ' The archive transaction starts only here, so archive writes happen only for
                ' invoices with a notification.
                TransazioneLocale = DBDataLocal.BeginTransaction

                '4. lega la fattura alla fattura_elettr_supp
                If Not LegaFatturaNotifica(DBData, DBDataTran, TestataFattura.Chiave, Notifica.Chiave, False) Then
                    Throw New Exception("er_LegaFatturaNotifica_KFatt_" & TestataFattura.Chiave & "_KNot_" & Notifica.Chiave)
                End If

                '4. lega la fattura all'ApprRecDocu_FATTFOR
                If Notifica.KTicketCostAppr > 0 Then
                    ' The approval ticket key is copied to the invoice only when the notification
                    ' carries one.
                    If Not Me.AggiornaKTicketCostApprFattura(DBData, DBDataTran, TestataFattura.Chiave, Notifica.KTicketCostAppr) Then
                        Throw New Exception("er_AggiornaKTicketCostApprFattura_" & TestataFattura.Chiave)
                    End If
                End If

                '5. Leggi dal file XML le scadenze e salvale sulla fattura 
                Dim ListaScadenzeXml As ArrayList = RecuperaListaScadenzeDaXML(DBData, DBDataTran, Notifica.Chiave, TestataFattura.Chiave)
                ' Nothing means the XML installments could not be read; an empty list leaves any
                ' existing installments untouched.
                If ListaScadenzeXml Is Nothing Then
                    Throw New Exception("er_RecuperaListaScadenzeDaXML_" & Notifica.Chiave)
                Else
                    If ListaScadenzeXml.Count > 0 Then
                        'elimino eventuali scadenze presenti
                        If Not EliminaScadenzeFatturaFornitore(DBData, DBDataTran, TestataFattura.Chiave) Then
                            ' Existing installments are removed only when the XML gives at least
                            ' one, so the XML list replaces them completely.
                            Throw New Exception("er_EliminaScadenzeFatturaFornitore_" & TestataFattura.Chiave)
                        End If

                        Dim DataScadenza As Integer = 0
                        For Each ScadenzaXml As ScadenzaFatturaFornitore In ListaScadenzeXml
                            DataScadenza = ScadenzaXml.DataScadenza
                            ' A due date that is not a valid date falls back to the invoice date.
                            If Not Utility.IsDate(DataScadenza) Then
                                DataScadenza = TestataFattura.Data
                            End If

                            ' For credit-note causali a positive XML amount is stored negated,
                            ' while zero or negative amounts, and every amount of an ordinary
                            ' invoice, are stored as read; the XML sign is passed in every case.
                            ' Example: a credit-note installment of 100 is saved as -100.
                            If CausaleTestata.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCreditoFornitore OrElse CausaleTestata.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                                If ScadenzaXml.Importo > 0 Then
                                    'se e' maggiore di 0 il segno DEVE essere <> +
                                    If Not Me.InserisciScadenzaFatturaFornitore(DBData, DBDataTran, TestataFattura.Chiave, ScadenzaXml.Tipopagamento, -ScadenzaXml.Importo, DataScadenza, ScadenzaXml.TipoRata, ScadenzaXml.Ordine, "", ScadenzaXml.Segno) > 0 Then
                                        ' The insert returns the new installment key; anything not
                                        ' above zero aborts.
                                        Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & TestataFattura.Chiave)
                                    End If
                                Else
                                    'se e' minore o uguale a 0 il segno va bene sia + che -
                                    If Not Me.InserisciScadenzaFatturaFornitore(DBData, DBDataTran, TestataFattura.Chiave, ScadenzaXml.Tipopagamento, ScadenzaXml.Importo, DataScadenza, ScadenzaXml.TipoRata, ScadenzaXml.Ordine, "", ScadenzaXml.Segno) > 0 Then
                                        Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & TestataFattura.Chiave)
                                    End If
                                End If
                            Else
                                'se e' un fattura devo salvare lo stesso segno che ho sull'XML
                                If Not Me.InserisciScadenzaFatturaFornitore(DBData, DBDataTran, TestataFattura.Chiave, ScadenzaXml.Tipopagamento, ScadenzaXml.Importo, DataScadenza, ScadenzaXml.TipoRata, ScadenzaXml.Ordine, "", ScadenzaXml.Segno) > 0 Then
                                    Throw New Exception("er_InserisciScadenzaFatturaFornitore_" & TestataFattura.Chiave)
                                End If
                            End If
                        Next
                    End If
                End If

                '6. salvo l'xml come allegato della fattura
                Dim ChiaveDoc As Integer = Notifica.KDocXml
                ' The document type comes from the invoice causale under the FATFOR area; an empty
                ' result aborts before any file is saved.
                Dim TipoDoc As String = FunzioniDoc.RecuperaTipoDoc_DaCausale(DBData, DBDataTran, "FATFOR", FunzioniAnagrafiche.TipoCausale.Acquisto, "", TestataFattura.Causale)
                If TipoDoc Is Nothing OrElse TipoDoc = "" Then
                    Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATFOR_" & TestataFattura.Causale)
                End If

                ' Archive references use the notification's number and date, with the invoice
                ' header key as movement key and the supplier code as linked element.
                Dim NumMovimentazione As String = Notifica.NumeroFattura
                Dim DataMovimentazione As Integer = Notifica.DataFattura
                Dim KeyMovimentazione As Integer = TestataFattura.Chiave
                Dim TipoMovimentazione As String = "FATTURAFORNITORE"
                Dim ChiaveElemLeg As String = TestataFattura.CodiceElemento

                ' The subtype marks the XML as addressed to a public administration or to a
                ' private party.
                Dim SottoTipoDocXml As String = "xml:pr"
                If Notifica.PaPr = FunzioniElementi.PaPr.PubblicaAmministrazione Then
                    SottoTipoDocXml = "xml:pa"
                End If

                ' A notification that already has an XML document key reuses it; the file is saved
                ' only when no key exists and the file is on disk. If the file is missing,
                ' ChiaveDoc keeps the notification's key of zero or less.
                If Notifica.KDocXml <= 0 Then
                    'controllo se esiste il file XML che mi serve
                    If System.IO.File.Exists(Notifica.XmlFilePath) Then
                        Dim NoteXml As String = "XML Fattura Elettronica"
                        ' The save receives both the invoice transaction and the local archive
                        ' transaction started above.
                        ChiaveDoc = FunzioniDoc.SalvaFile(DBData, DBDataTran, DBDataLocal, TransazioneLocale, _
                                                Notifica.NomeDocXml, Notifica.XmlFilePath, KeyMovimentazione, _
                                                NoteXml, TipoDoc, _
                                                NumMovimentazione, TipoMovimentazione, _
                                                KeyMovimentazione, "", 0, SottoTipoDocXml, DataMovimentazione, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, ChiaveElemLeg, 0)

                        If ChiaveDoc <= 0 Then
                            Throw New Exception("er_SalvaFile_" & Notifica.XmlFilePath)
                        End If

                        ' Search filters take the causale, the protocol given by the caller, and
                        ' the notification's reception date, currency and amount.
                        If Not FunzioniDoc.SettaFiltriRicercaDocumento(DBData, DBDataTran, ChiaveDoc, ChiaveElemLeg, "", 0, "", "", "", "", "", "", "", "", If(TestataFattura.Causale, "").Trim, Protocollo, Notifica.DataRicezione, If(Notifica.Divisa, "").Trim, Notifica.Importo, Nothing) Then
                            Throw New Exception("er_SettaFiltriRicercaDocumento")
                        End If

                        If TestataFattura.Chiave > 0 Then
                            ' Links the saved XML to the invoice as an attachment row.
                            If InserisciRigaAllegato(DBData, DBDataTran, TestataFattura.Chiave, ChiaveDoc, NoteXml, TipoDoc) <= 0 Then
                                Throw New Exception("er_InserisciRigaAllegato_" & TestataFattura.Chiave)
                            End If

                            ' The header is rewritten with its reloaded values plus the SdI
                            ' identifier from the notification, which is the only value taken from
                            ' outside the header.
                            If Not ModificaTestataFatturaFornitore(DBData, DBDataTran, DBDataRead, TestataFattura.Chiave, TestataFattura.Numero, TestataFattura.Data, TestataFattura.Protocollo, TestataFattura.Valuta, _
                                     TestataFattura.Cambio, TestataFattura.DataRegistrazione, TestataFattura.ModalitaPagamento, TestataFattura.EsenzioneIva, TestataFattura.BolloVirtuale, TestataFattura.Cig, TestataFattura.Cup, _
                                     If(Notifica.IdSdI, "").Trim, TestataFattura.BancaAppPag, TestataFattura.BancaFornitore, TestataFattura.DataCompetenza, TestataFattura.CausCont, TestataFattura.BancaAppForz, TestataFattura.CodContatoreProto, _
                                     ListaParametriFatFor, TestataFattura.FattDaRice, TestataFattura.Riferimenti, _
                                     TestataFattura.DataFattDaRice, True) Then
                                Throw New Exception("er_ModificaTestataFatturaFornitore_" & TestataFattura.Chiave)
                            End If

                            ' The invoice is flagged as printed once its XML has been attached.
                            If Not SettaFlagStampatoTestataFatturaFornitore(DBData, DBDataTran, TestataFattura.Chiave, True) Then
                                Throw New Exception("er_SettaFlagStampatoTestataFatturaFornitore_" & TestataFattura.Chiave)
                            End If
                        End If
                    End If
                End If

                '7. salvo gli allegati pdf di promemoria
                Dim ListaAllegatiPDF As ArrayList = RecuperaListaAllegatiNotifica(DBData, DBDataTran, Notifica.Chiave)
                If ListaAllegatiPDF Is Nothing Then
                    Throw New Exception("er_RecuperaListaAllegatiNotifica_" & Notifica.Chiave)
                Else
                    If ListaAllegatiPDF.Count > 0 Then
                        ' Counter for default descriptions; it grows only for files actually
                        ' saved, so skipped attachments leave no gap. Example: the second saved
                        ' PDF without a description gets Allegato 2 per fattura followed by the
                        ' invoice number.
                        Dim ContaPdf As Integer = 1
                        For Each AllegatoPDF As AllegatoNotifica In ListaAllegatiPDF
                            'aggiungo come allegato della fattura il PDF
                            If Not If(AllegatoPDF.Path, "").Trim = "" Then
                                ' Attachments with a blank path or a path not on disk are skipped
                                ' without error.
                                If System.IO.File.Exists(If(AllegatoPDF.Path, "").Trim) Then
                                    Dim NoteAllegatoXml As String = ""
                                    ' The attachment's own description is used when present,
                                    ' otherwise the numbered default.
                                    If Not If(AllegatoPDF.Descrizione, "").Trim = "" Then
                                        NoteAllegatoXml = If(AllegatoPDF.Descrizione, "").Trim
                                    Else
                                        NoteAllegatoXml = "Allegato " & ContaPdf & " per fattura " & Notifica.NumeroFattura
                                    End If

                                    ' The lower-cased MIME type is used as the document subtype,
                                    ' where the XML used xml:pa or xml:pr.
                                    Dim ChiaveAllegato As Integer = FunzioniDoc.SalvaFile(DBData, DBDataTran, DBDataLocal, TransazioneLocale, _
                                                    AllegatoPDF.NomeFile, AllegatoPDF.Path, KeyMovimentazione, _
                                                    NoteAllegatoXml, TipoDoc, _
                                                    NumMovimentazione, TipoMovimentazione, _
                                                    KeyMovimentazione, "", 0, AllegatoPDF.Mime.ToLower, DataMovimentazione, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, ChiaveElemLeg, 0)

                                    ' The error code carries the XML path, not the path of the
                                    ' failing attachment.
                                    If ChiaveAllegato <= 0 Then
                                        Throw New Exception("er_SalvaFile_" & Notifica.XmlFilePath)
                                    End If

                                    If Not FunzioniDoc.SettaFiltriRicercaDocumento(DBData, DBDataTran, ChiaveAllegato, ChiaveElemLeg, "", 0, "", "", "", "", "", "", "", "", If(TestataFattura.Causale, "").Trim, Protocollo, Notifica.DataRicezione, If(Notifica.Divisa, "").Trim, Notifica.Importo, Nothing) Then
                                        Throw New Exception("er_SettaFiltriRicercaDocumento")
                                    End If

                                    If InserisciRigaAllegato(DBData, DBDataTran, TestataFattura.Chiave, ChiaveAllegato, NoteAllegatoXml, TipoDoc) <= 0 Then
                                        Throw New Exception("er_InserisciRigaAllegato_" & TestataFattura.Chiave)
                                    End If

                                    ' Stores the new archive key back on the notification
                                    ' attachment.
                                    If Not AggiornaAllegatoNotifica(DBData, DBDataTran, AllegatoPDF.Chiave, ChiaveAllegato) Then
                                        Throw New Exception("er_AggiornaAllegatoNotifica_" & AllegatoPDF.Chiave)
                                    End If

                                    ContaPdf += 1
                                End If
                            End If
                        Next
                    End If
                End If

                '8. salvo la chiave del documento inserito in DBArchivio sulla notifica
                If Not AggiornaDocNotifica(DBData, DBDataTran, Notifica.Chiave, ChiaveDoc, 0, 0) Then
                    ' The notification receives the XML document key, which is the existing one
                    ' when the file was not saved again.
                    Throw New Exception("er_AggiornaDocNotifica_" & Notifica.Chiave & "_" & ChiaveDoc & "_" & 0 & "_" & 0)
                End If

                '9. setto lo stato della fattura a registrata
                If Not AggiornaStatoFatturaElettronica(DBData, DBDataTran, Notifica.Chiave, FunzioniFattureFornitore.StatoFattura.Registrata) Then
                    ' The electronic invoice state becomes Registrata only after installments and
                    ' attachments are in place.
                    Throw New Exception("er_AggiornaStatoFatturaElettronica_" & Notifica.Chiave)
                End If

                ' The accounting check runs last in the notification block, on the reloaded header
                ' and the notification.
                If Not Me.ControllaErroriContabilita(DBDataRead, DBData, DBDataTran, TestataFattura, Notifica) Then
                    Throw New Exception("er_ControllaErroriContabilita_" & TestataFattura.Chiave)
                End If
            End If

            'GESTIONE E AVANZAMENTO 
            If Not FunzioniOrdini.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBData, DBDataTran, TestataOrdine.Chiave) Then
                ' The order's invoicing progress is updated for every created invoice, with or
                ' without a notification.
                Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto_" & TestataOrdine.Chiave)
            End If
            'FINE GESTIONE E AVANZAMENTO

            'AGGIORNO IL CONTATORE DI PROTOCOLLO
            Dim AnnoProto As Integer = 0
            ' NUMPROTOCOLLO picks the date whose year drives the protocol counter: blank or
            ' datafattura uses the invoice date, dataregistrazione uses the registration date, and
            ' any other value or a missing key falls back to the invoice date.
            If ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso (ListaParametriFatFor("NUMPROTOCOLLO") = "" OrElse ListaParametriFatFor("NUMPROTOCOLLO") = "datafattura") Then
                AnnoProto = DataFattura
            ElseIf ListaParametriFatFor.ContainsKey("NUMPROTOCOLLO") AndAlso ListaParametriFatFor("NUMPROTOCOLLO") = "dataregistrazione" Then
                AnnoProto = DataRegistrazione
            Else
                'default se non viene passata nessuna impostazione da ini_system
                AnnoProto = DataFattura
            End If
            Dim TipoProto As String = "FATFOR"
            If Prefattura Then
                TipoProto = "PREFATFOR"
            End If
            ' The counter configuration is read under DOC for the header's counter code; an empty
            ' list aborts.
            Dim listConfDoc As ArrayList = FunzioniPegasoWeb.recuperaConfCodici(DBData, DBDataTran, "DOC", TestataFattura.CodContatoreProto, Nothing)
            If listConfDoc.Count <= 0 Then
                Throw New Exception("er_listConfNumDoc_" & TestataFattura.CodContatoreProto)
            End If
            ' The year is the first four characters of the chosen yyyyMMdd integer, so a value
            ' with fewer than four digits makes Substring throw and the creation fails.
            If Not Me.SettaContatoreProtocolloFattura(DBData, DBDataTran, Protocollo, AnnoProto.ToString.Substring(0, 4), listConfDoc) Then
                Throw New Exception("ER_SettaContatoreProtocolloFattura")
            End If
            'FINE AGGIORNO IL CONTATORE DI PROTOCOLLO

            ' The archive commit comes after the accounting check, the order progress and the
            ' protocol counter update, so a failure in any of them rolls it back.
            If Not TransazioneLocale Is Nothing Then
                ' Reached only after every step succeeded; the invoice data written through
                ' DBDataTran is still left for the caller to commit.
                TransazioneLocale.Commit()
            End If

            DBDataLocal.Close()

            ' The header key returned is the one created above, which the reloaded header also
            ' carries.
            Return ChiaveTestataFattura

        Catch ex As Exception
            ' The thrown error code, which often ends with the key involved, is logged for the
            ' current user.
            Utility.LogRecord(ex, Login.Utente)
            ' Only the archive transaction is rolled back here; the invoice rows written through
            ' DBDataTran remain for the caller to handle.
            If Not TransazioneLocale Is Nothing Then
                TransazioneLocale.Rollback()
            End If
            Return -1
        Finally
            ' Closes the archive connection on the failure path, where the early close was
            ' skipped.
            If Not DBDataLocal.State = ConnectionState.Closed Then
                DBDataLocal.Close()
            End If
        End Try
    End Function

#End Region

#Region " Rateo e risconto "

    ''' <summary>
    ''' Copies the current record of an enumerator into a RateoRiscontoFatFor by column name; the
    ''' caller must already have moved the enumerator onto a record, because only Current is read. A
    ''' missing column or a failed conversion is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRateoRiscontoFatFor(ByVal RigheDati As IEnumerator) As RateoRiscontoFatFor
        Try

            Dim Rateo As New RateoRiscontoFatFor
            Rateo.Chiave = RigheDati.Current("CHIAVE")
            Rateo.KFatt = RigheDati.Current("KFATTURA")
            Rateo.Tipo = RigheDati.Current("TIPO")
            Rateo.Conto = RigheDati.Current("CONTO")
            Rateo.DataIniComp = RigheDati.Current("DATAINICOMP")
            Rateo.DataFineComp = RigheDati.Current("DATAFINECOMP")
            Rateo.Valuta = RigheDati.Current("VALUTA")
            Rateo.Cambio = RigheDati.Current("CAMBIO")
            Rateo.Importo = RigheDati.Current("IMPORTO")
            Rateo.ImportoVA = RigheDati.Current("IMPORTOVA")
            Rateo.Descrizione = RigheDati.Current("DESCRIZIONE")
            ' The ANALITICA column fills UsaAnalitica.
            Rateo.UsaAnalitica = RigheDati.Current("ANALITICA")
            Return Rateo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to the company database, not the archive one, reads the record by
    ''' key through the connection overload and closes it; returns Nothing after logging on failure.
    ''' </summary>
    Public Function RecuperaRateoRisconto(ByVal Chiave As Integer) As RateoRiscontoFatFor
        Dim DBLocal As New Odbc.OdbcConnection
        Try
            Dim Rateo As RateoRiscontoFatFor
            DBLocal.ConnectionString = Me.Login.DBAziendaString
            DBLocal.Open()
            ' The connection stays open only for this single read; Finally closes it if an
            ' exception left it open.
            Rateo = Me.RecuperaRateoRisconto(DBLocal, Chiave)
            DBLocal.Close()
            Return Rateo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBLocal.State = ConnectionState.Closed Then
                DBLocal.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads without a transaction by passing Nothing to the overload that takes a connection, a
    ''' transaction and a key; errors are logged and yield Nothing.
    ''' </summary>
    Public Function RecuperaRateoRisconto(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As RateoRiscontoFatFor
        Try
            'metodo locale
            Return RecuperaRateoRisconto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
