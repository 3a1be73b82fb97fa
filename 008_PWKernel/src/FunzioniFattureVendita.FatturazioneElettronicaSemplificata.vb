' Builds a simplified electronic sales invoice as an indented XML file for one invoice key, with
' root s:FatturaElettronicaSemplificata and version FSM10, and records the file name and path in
' the caller's Indirizzo table. It first validates and loads the invoice header, rows, customer,
' sales reason and optional self-billing supplier, caching lookups in local dictionaries. It then
' streams the header (transmission data, CedentePrestatore, CessionarioCommittente,
' SoggettoEmittente) and the body (general data, one DatiBeniServizi per non-comment row, then
' header, row and footer notes) through a single XmlTextWriter. Notes become description-only rows
' through GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione. The send
' progressive from Utility.GetNextNumber names the file and is committed with
' Utility.SetNextNumber only after the writer closes; on a failure in the generation block the
' counter is unlocked and a queued invoice is reset.
Imports System.Data.Odbc
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Web.HttpUtility
Imports TelnoVan.TelnoVan
Imports System.Globalization

Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports Siberix.ReportWriter
Imports Siberix.ReportWriter.DataProvider



Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Returns stResult.Succeeded when the file is written and the counter committed. It returns
    ''' stResult.Error when the generation block fails after setting an Errore key, and
    ''' stResult.Aborted for any other exception, which is logged, including a failure during
    ''' recovery. Errore accumulates message keys by concatenation and ParametroErrore carries the
    ''' record code the key refers to. On success Indirizzo gains an entry keyed by the invoice
    ''' header key. ModalitaAnteprima only relaxes the already-sent and excluded state checks.
    ''' DBdata with DBdataTran serve the transactional reads and the counter, and DBdataRead serves
    ''' the lookup tables.
    ''' </summary>
    Private Function GeneraDocumentoFatturazioneElettronica_Semplificata(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                                 ByVal KFatt As Integer, ByRef Errore As String, ByRef ParametroErrore As String, ByRef Indirizzo As Hashtable,
                                                                 ByVal HashKFattKDoc As Hashtable, ByVal ModalitaAnteprima As Boolean) As stResult
        ' Separate connection opened from Login.DBString and used for the company, company
        ' heading, company fiscal representative and intermediary lookups, so those reads go
        ' through it rather than through the caller's transaction. It is closed on the normal path
        ' and again in Finally if it is still open.
        Dim DBData_Import As New OdbcConnection ' nuova connessione dedicata
        ' Declared outside both Try blocks so that Finally can close a writer left open by an
        ' exception, which releases the partly written file.
        Dim WRTest As XmlTextWriter = Nothing

        Try
            Dim keymsg As String = ""

            ' A non-positive key fails here, before the inner Try, so the outer Catch logs it and
            ' the function returns Aborted even though Errore now holds at_nessunafatturasel.
            If KFatt <= 0 Then
                Errore = "at_nessunafatturasel"
                Throw New Exception(Errore)
            End If

            'Controlli su importo fattura
            If Not (Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali.Item("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali.Item("UTILIZZAUMVENDITA")))) Then
                ' The amount check runs only when the UTILIZZAUMVENDITA company parameter is
                ' missing, blank or parses to False; Boolean.Parse throws on any other text, which
                ' also ends in Aborted. A failed ControllaDatiFatturaUMVendita sets
                ' at_errorevaloretotale with the invoice key as keymsg, and because this is still
                ' before the inner Try it too returns Aborted rather than Error.
                If Not ControllaDatiFatturaUMVendita(DBdata, DBdataTran, KFatt) Then
                    Errore = "at_errorevaloretotale"
                    keymsg = KFatt
                    Throw New Exception(Errore)
                End If
            End If

            Dim NumberFormatCustom As New NumberFormatInfo
            NumberFormatCustom.CurrencyDecimalSeparator = ","

            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim NumeroDecimaliUM As String = ""
            ' Six decimals is the starting precision for row amounts; both values are replaced
            ' once the electronic invoicing configuration has been read below.
            Dim DecimaliUM As Integer = 6

            DBData_Import.ConnectionString = Login.DBString
            DBData_Import.Open()

            Dim ObjFunzioniCommenti As New FunzioniCommenti(Login)
            Dim ObjPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjFunzioneModalitaPagamento As New FunzioniModalitaPagamento(Login)


            ' The company record is read through the dedicated connection; a blank code means no
            ' record was found, and the exception carries the login company code.
            Dim ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda = ObjPegasoWeb.RecuperaAzienda(DBData_Import, Login.Azienda)
            If (ObjAzienda.Codice Is Nothing OrElse ObjAzienda.Codice.Trim = "") Then Throw New Exception("er_RecuperaAzienda" + "_" + Login.Azienda)
            Dim ObjCausaleVen As New FunzioniAnagrafiche.CausaleVendita

            Dim ObjTestataFatturaVendita As New TestataFatturaVendita
            Dim ObjAssoggetamentoFiscale As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim ObjModalitaPag As New FunzioniModalitaPagamento.ModalitaPagamento
            Dim ObjIntestatario As New FunzioniElementi.AnagraficaElementi
            Dim ObjIntermediario As New FunzioniAnagrafiche.Intermediario
            Dim ObjRappresentanteFiscale As New FunzioniAnagrafiche.RapprFiscale
            Dim ObjConfigurazioneFattEle As New FunzioniPegasoWeb.ConfigFattEle
            Dim ObjNaturaIva As New FunzioniAnagrafiche.NaturaIva
            Dim ObjIntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = ObjPegasoWeb.RecuperaIntestazioneAzienda(DBData_Import, ObjAzienda.Codice)

            ' The heading record is read with the company code just resolved, so the two lookups
            ' must stay in this order; its business name feeds the seller Denominazione whenever
            ' there is no self-billing supplier.
            If (ObjIntestazioneAzienda.Codice Is Nothing OrElse ObjIntestazioneAzienda.Codice.Trim = "") Then Throw New Exception("er_RecuperaIntestazioneAzienda" + "_" + ObjAzienda.Codice)
            Dim ObjNazione As New FunzioniAnagrafiche.Nazione
            Dim ObjElemFornitore As New FunzioniElementi.AnagraficaElementi
            Dim ObjElemFornitoreIndir As New FunzioniElementi.AnagraficaIndirizzo
            Dim ObjRitAcc As New FunzioniAnagrafiche.RitenutaAcconto

            Dim errore_restriction As Exception = Nothing

            ' Per-call caches. VAT groups and VAT nature codes are obtained once here, while
            ' payment methods, nations, customers and elements are filled on demand. Nation,
            ' customer and element dictionaries are keyed by the trimmed text of the code, so a
            ' numeric nation code is looked up by its string form, e.g. 82 as "82". Dictionary.Add
            ' throws on a duplicate key, so the inserts below first test ContainsKey.
            Dim HashGruppiIva As SortedList = ObjAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBdataRead)
            Dim HashModalitaPagamento As New Dictionary(Of String, FunzioniModalitaPagamento.ModalitaPagamento)
            Dim HashNazione As New Dictionary(Of String, FunzioniAnagrafiche.Nazione)
            Dim HashIntestatario As New Dictionary(Of String, FunzioniElementi.AnagraficaElementi)
            Dim HashElementi As New Dictionary(Of String, FunzioniElementi.AnagraficaElementi)
            Dim HashNaturaIva As Hashtable = ObjAnagrafiche.RecuperaHashNaturaIva(DBdataRead)

            Dim Righe As ArrayList = Nothing
            Dim RigheCausSpor As ArrayList = Nothing
            Dim LastPosition As Integer = -1
            Dim DescErrore As String = ""
            Dim PathFile As String = ""
            Dim LineaIntestazione As String = ""
            Dim nomeFile As String = ""
            Dim TotFattura As Decimal = 0
            Dim CarRiferimento As String = "~"
            Dim SanMarino As Boolean = False

            ' Failures inside this block reach the inner Catch, which resets a queued invoice,
            ' unlocks the PROGINVIO_FATTELE counter and turns any failure that set an Errore key
            ' into stResult.Error; failures without a key are rethrown to the outer Catch. Errore
            ' is cleared first so that keys appended later start from empty.
            Try
                Errore = ""
                'Errore globale

                RigheCausSpor = New ArrayList
                ' The invoice header is updated within the caller's transaction before it is read
                ' back, so the header read next reflects that update; a failure throws with the
                ' invoice key in the message.
                If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, DBdataRead, KFatt, False, "fatturazioneelettronica", False, False, False, False) Then Throw New Exception("er_AggiornaTestataFatturaVendita" & "_" & KFatt)

                ObjTestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, KFatt)
                If ObjTestataFatturaVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita" & "_" & KFatt)

                ' Rows are read on the transactional connection with notes in TextBox form;
                ' Nothing means the read failed, and the error reports the header key as keymsg
                ' and the invoice number as parameter.
                Righe = RecuperaRigheFatturaVendita(DBdata, DBdataTran, ObjTestataFatturaVendita.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "")
                If Righe Is Nothing Then
                    Errore = Errore + "er_RecuperaRigheFatturaVendita"
                    keymsg = ObjTestataFatturaVendita.Chiave
                    ParametroErrore = ObjTestataFatturaVendita.NumeroFattura
                    Throw New Exception(Errore)
                End If
                Dim RigheOrigine As New ArrayList
                ' When the header asks for grouped rows and at least one row exists, the rows are
                ' replaced by the grouped set from RicalcolaRigheConRaggruppamento, with the
                ' originals kept in RigheOrigine. The withholding search, the empty-invoice test
                ' and the row loop below all work on the grouped list.
                If ObjTestataFatturaVendita.RaggruppaRighe = RaggrupaRighe.Raggruppa AndAlso Not Righe Is Nothing AndAlso Righe IsNot DBNull.Value AndAlso Righe.Count > 0 Then
                    RigheOrigine = Righe
                    Righe = RicalcolaRigheConRaggruppamento(Righe, ObjTestataFatturaVendita)
                    If Righe Is Nothing Then
                        Throw New Exception("er_RicalcolaRigheConRaggruppamento")
                    End If
                End If

                Dim CodRitenuta As String = ""

                ' The withholding code is taken from the first row that carries one, and only when
                ' the header has a non-zero withholding total. A code that cannot be resolved in
                ' the withholding table aborts generation with that code in the message.
                If ObjTestataFatturaVendita.TotRitenuta <> 0 Then
                    For Each obj As RigaFattura In Righe
                        If (obj.CodRitenuta & "").Trim <> "" Then
                            CodRitenuta = (obj.CodRitenuta & "").Trim
                            Exit For
                        End If
                    Next
                End If

                If (CodRitenuta & "").Trim <> "" Then
                    ObjRitAcc = ObjAnagrafiche.RecuperaRitenutaAccontoDaCodice(DBdataRead, (CodRitenuta & "").Trim)
                    If (ObjRitAcc.Codice Is Nothing OrElse ObjRitAcc.Codice.Trim = "") Then Throw New Exception("er_RecuperaRitenutaAccontoDaCodice" + "_" + (CodRitenuta & "").Trim)
                End If

                ' Each side is rounded away from zero before the subtraction. Example: Totale
                ' 100.005 plus TotaleImposte 22.001 with no split payment gives 122.006, rounded
                ' to 122.01; a payment discount of 2.005 rounds to 2.01, so TotFattura is 120.00.
                TotFattura = Math.Round(ObjTestataFatturaVendita.Totale + ObjTestataFatturaVendita.TotaleImposte + ObjTestataFatturaVendita.TotaleImpSplit, 2, MidpointRounding.AwayFromZero) -
                             Math.Round(ObjTestataFatturaVendita.vaScontoPag, 2, MidpointRounding.AwayFromZero)

                ' Only an invoice whose total is zero and that also has no rows is rejected; a
                ' zero total with rows carries on.
                If TotFattura = 0 AndAlso Not Righe.Count > 0 Then
                    Errore = Errore + "at_totale_fattura_0"
                    Throw New Exception(Errore)
                End If

                ' Outside preview mode an invoice already confirmed or sent only appends
                ' at_fattura_gia_inviata and does not throw, so generation continues. The key
                ' matters if a later failure occurs, because a non-empty Errore makes the inner
                ' Catch log and return Error instead of rethrowing.
                If ModalitaAnteprima = False AndAlso ((ObjTestataFatturaVendita.StatoFattElettronica = StatoFatturazioneElettronica.Confermata OrElse ObjTestataFatturaVendita.StatoFattElettronica = StatoFatturazioneElettronica.InviatoSdi) OrElse
                   ObjTestataFatturaVendita.StatoFattElettronica = StatoFatturazioneElettronica.Inviato) Then
                    Errore = Errore + "at_fattura_gia_inviata"
                End If

                ' Unlike the already-sent case, an excluded invoice stops generation outside
                ' preview mode.
                If ModalitaAnteprima = False AndAlso ObjTestataFatturaVendita.StatoFattElettronica = StatoFatturazioneElettronica.Esclusa Then
                    Errore = Errore + "at_fattura_esclusa"
                    Throw New Exception(Errore)
                End If

                ' A non-positive exchange rate is rejected before any customer data is loaded,
                ' reporting the invoice number and its key.
                If ObjTestataFatturaVendita.Cambio <= 0 Then
                    Errore = Errore + "er_CambioFattura"
                    ParametroErrore = ObjTestataFatturaVendita.NumeroFattura
                    keymsg = ObjTestataFatturaVendita.Chiave
                    Throw New Exception(Errore)
                End If

                ' RifClieSped is a comma-separated list of element codes; blank entries are
                ' skipped, so " C01, ,C02" loads C01 and C02. Each element is read once, cached
                ' and appended to RigheCausSpor, and a code that resolves to no record aborts with
                ' that code in the message.
                For Each ObjElemento As String In ObjTestataFatturaVendita.RifClieSped.Split(","c)
                    If (ObjElemento & "").Trim <> "" Then
                        'Solo se la stringa non è vuota
                        Dim ObjElem As New FunzioniElementi.AnagraficaElementi

                        'Controllo nell'hash
                        If HashElementi.ContainsKey(ObjElemento.Trim) Then
                            ObjElem = HashElementi.Item(ObjElemento.Trim)
                        Else
                            'Se non è nell'hash la carica e la mette dentro
                            ObjElem = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, ObjElemento, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                            If (ObjElem.Codice Is Nothing OrElse ObjElem.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi" + "_" + ObjElemento)
                            HashElementi.Add(ObjElem.Codice, ObjElem)
                        End If
                        RigheCausSpor.Add(ObjElem)
                    End If
                Next

                ' The sales reason steers several later branches: self-billing, the configuration
                ' lookup, the document type, credit and debit notes, and rows with inverted amount
                ' and tax. A reason flagged NoFattEle cannot produce an electronic invoice and
                ' reports its own code.
                ObjCausaleVen = ObjAnagrafiche.RecuperaCausaleVendita(DBdataRead, ObjTestataFatturaVendita.Causale)
                If (ObjCausaleVen.Codice Is Nothing OrElse ObjCausaleVen.Codice.Trim = "") Then Throw New Exception("er_RecuperaCausaleVendita" + "_" + ObjTestataFatturaVendita.Causale)
                If ObjCausaleVen.NoFattEle Then
                    Errore = Errore + "er_ObjCausaleVen.NoFattEle"
                    ParametroErrore = ObjCausaleVen.Codice
                    Throw New Exception(Errore)
                End If

                ' The customer is the header's original holder, read with its addresses; the same
                ' dictionary later also serves the self-billing supplier, since both are element
                ' records keyed by code.
                If HashIntestatario.ContainsKey((ObjTestataFatturaVendita.IntestatarioOriginale & "").Trim) Then
                    ObjIntestatario = HashIntestatario.Item((ObjTestataFatturaVendita.IntestatarioOriginale & "").Trim)
                Else
                    ObjIntestatario = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, (ObjTestataFatturaVendita.IntestatarioOriginale & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, False, True, False)
                    HashIntestatario.Add((ObjTestataFatturaVendita.IntestatarioOriginale & "").Trim, ObjIntestatario)
                End If

                If (ObjIntestatario.Codice Is Nothing OrElse ObjIntestatario.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi" + "_" + ObjTestataFatturaVendita.IntestatarioOriginale)

                ' The customer nation is resolved through the cache; CInt throws on non-numeric
                ' nation text, and a non-positive nation code aborts with that code in the
                ' message.
                If HashNazione.ContainsKey((ObjIntestatario.Nazione & "").Trim) Then
                    ObjNazione = HashNazione.Item((ObjIntestatario.Nazione & "").Trim)
                Else
                    ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjIntestatario.Nazione & "").Trim))
                    If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjIntestatario.Nazione & "").Trim)
                    HashNazione.Add((ObjIntestatario.Nazione & "").Trim, ObjNazione)
                End If

                Dim loc_est As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno

                ' The customer nation equal to Login.NazioneAzienda gives Locale; otherwise the UE
                ' flag chooses Cee or ExtraCee. This class, the reason code and the customer code
                ' together select the configuration read below.
                If ObjNazione.Codice = Login.NazioneAzienda Then
                    loc_est = FunzioniAnagrafiche.LocaEst.Locale
                Else
                    If ObjNazione.UE = True Then
                        loc_est = FunzioniAnagrafiche.LocaEst.Cee
                    Else
                        loc_est = FunzioniAnagrafiche.LocaEst.ExtraCee
                    End If
                End If

                ' With an AutoFattura reason and a supplier code on the header, the supplier is
                ' loaded and its first address kept. From here on a non-blank
                ' ObjElemFornitore.Codice is the switch that makes every CedentePrestatore element
                ' come from the supplier instead of the company; with any other reason it stays
                ' blank and company data is used throughout.
                If ObjCausaleVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.AutoFattura AndAlso (ObjTestataFatturaVendita.FornitoreAutofattura & "").Trim <> "" Then
                    'Se la causale è di autofattura abilito il caricamento dell'autofatturazione

                    If HashIntestatario.ContainsKey((ObjTestataFatturaVendita.FornitoreAutofattura & "").Trim) Then
                        ObjElemFornitore = HashIntestatario.Item((ObjTestataFatturaVendita.FornitoreAutofattura & "").Trim)
                    Else
                        ObjElemFornitore = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, (ObjTestataFatturaVendita.FornitoreAutofattura & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, True, True, False, True, False)
                        HashIntestatario.Add((ObjTestataFatturaVendita.FornitoreAutofattura & "").Trim, ObjElemFornitore)
                    End If

                    If (ObjElemFornitore.Codice Is Nothing OrElse ObjElemFornitore.Codice.Trim = "") Then Throw New Exception("er_PrelevaAnagraficaElementi" + "_" + ObjTestataFatturaVendita.FornitoreAutofattura)

                    ' The supplier must have at least one address; the first one feeds Sede, and a
                    ' supplier without addresses reports er_indirizzo_fornitore with the supplier
                    ' code.
                    If ObjElemFornitore.Indirizzi.Count > 0 Then
                        ObjElemFornitoreIndir = ObjElemFornitore.Indirizzi(0)
                    Else
                        Errore = Errore + "er_indirizzo_fornitore"
                        ParametroErrore = ObjElemFornitore.Codice
                        Throw New Exception(Errore)
                    End If
                End If

                ' A missing configuration aborts, with the class, reason code and customer code
                ' joined in the message.
                ObjConfigurazioneFattEle = ObjPegasoWeb.RecuperaConfigurazioneFattEle(DBdataRead, loc_est, ObjCausaleVen.Codice, ObjIntestatario.Codice)
                If ObjConfigurazioneFattEle.Chiave <= 0 Then Throw New Exception("er_RecuperaConfigurazioneFattEle" + "_" + CStr(loc_est) + "_" + ObjCausaleVen.Codice + "_" + ObjIntestatario.Codice)

                Dim IntNumDecimali As Integer = 0
                ' Precision for row amounts: a blank setting, or one that is not an integer from 2
                ' to 8, falls back to 6. E.g. "4" gives 4, while "10" or "abc" give 6. Because
                ' every branch leaves NumeroDecimaliUM holding digits, the parse below succeeds
                ' for every value this block produces.
                If (ObjConfigurazioneFattEle.NumeroDecimali & "").Trim = "" Then
                    NumeroDecimaliUM = "6"
                Else
                    If Integer.TryParse((ObjConfigurazioneFattEle.NumeroDecimali & "").Trim, IntNumDecimali) Then
                        If IntNumDecimali >= 2 AndAlso IntNumDecimali <= 8 Then
                            NumeroDecimaliUM = IntNumDecimali.ToString
                        Else
                            NumeroDecimaliUM = "6"
                        End If
                    Else
                        NumeroDecimaliUM = "6"
                    End If
                End If

                If Not Integer.TryParse(NumeroDecimaliUM, DecimaliUM) Then
                    Throw New Exception("er_NumeroDecimali" + "_" + NumeroDecimaliUM)
                End If

                ' The send progressive is taken from the PROGINVIO_FATTELE counter on the caller's
                ' transaction. It names the file and fills ProgressivoInvio; it is committed with
                ' SetNextNumber only after the file is closed, and the inner Catch unlocks the
                ' counter on failure. Zero or less aborts.
                LastPosition = Utility.GetNextNumber(DBdata, DBdataTran, "PROGINVIO_FATTELE", Login.Azienda, True, True, -1, "", "Funzioni Fatture Vendita")
                If LastPosition <= 0 Then Throw New Exception("er_PROGINVIO_FATTELE")

                'La generazione del file si può considerare seriale.

                ' completo l'impostazione del file
                If (ObjAzienda.Nazione & "").Trim = 82 Then
                    ' For a company whose nation text is 82 the name is IT, the company VAT number
                    ' with IT removed, an underscore and the progressive, e.g. VAT IT12345678901
                    ' with progressive 15 gives IT12345678901_15.xml. Replace removes every IT
                    ' occurrence in the number, not only a leading one.
                    nomeFile = "IT" & ObjAzienda.PartitaIva.Replace("IT", "") & "_" & LastPosition & ".xml"
                Else
                    ' Any other company nation uses the fixed IT99999999999 prefix with the
                    ' progressive, e.g. IT99999999999_15.xml.
                    nomeFile = "IT99999999999_" & LastPosition & ".xml"
                End If

                ' The file goes into the generic path returned by Utility.CreatePath; the same
                ' full path is stored in Indirizzo on success.
                PathFile = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & nomeFile

                ' UTF8Encoding(False) writes no byte order mark, and the XML declaration is
                ' emitted by hand with WriteRaw instead of WriteStartDocument. WriteRaw writes
                ' text exactly as given, without the escaping WriteString would apply; text values
                ' below go through Utility.ValidateString first, while numbers and fixed codes are
                ' written directly.
                WRTest = New XmlTextWriter(PathFile, New System.Text.UTF8Encoding(False))

                WRTest.Formatting = System.Xml.Formatting.Indented
                WRTest.WriteRaw("<?xml version=" + Chr(34) + "1.0" + Chr(34) + " encoding=" + Chr(34) + "UTF-8" + Chr(34) + "?>")
                ' The root and its prefix are written as a literal element name, with the ds, s
                ' and xsi namespaces declared as plain attributes, so child elements carry no
                ' prefix. The versione value matches the FormatoTrasmissione text written further
                ' down.
                WRTest.WriteStartElement("s:" + "FatturaElettronicaSemplificata")
                WRTest.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
                WRTest.WriteAttributeString("xmlns:s", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.0")
                WRTest.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                WRTest.WriteAttributeString("versione", "FSM10")

                WRTest.WriteStartElement("FatturaElettronicaHeader")
                ' Dati trasmissione
                WRTest.WriteStartElement("DatiTrasmissione")

                ' Identificativo del trasmittente e progressivo invio
                WRTest.WriteStartElement("IdTrasmittente")

                ' Nazione
                WRTest.WriteStartElement("IdPaese")
                ' IdPaese of the transmitter is the ISO3166 value of the company nation. This
                ' lookup also leaves ObjNazione on the company nation, which the non-Italian
                ' IdCodice branch below uses for the prefix to strip; a blank company nation
                ' reports er_nazione_azienda.
                If (ObjAzienda.Nazione & "").Trim <> "" Then

                    If HashNazione.ContainsKey((ObjAzienda.Nazione & "").Trim) Then
                        ObjNazione = HashNazione.Item((ObjAzienda.Nazione & "").Trim)
                    Else
                        ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjAzienda.Nazione & "").Trim))
                        If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjAzienda.Nazione & "").Trim)
                        HashNazione.Add((ObjAzienda.Nazione & "").Trim, ObjNazione)
                    End If

                    WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                Else
                    Errore = Errore + "er_nazione_azienda"
                    Throw New Exception(Errore)
                End If
                WRTest.WriteEndElement()

                ' Codice
                WRTest.WriteStartElement("IdCodice")
                If Integer.Parse(ObjAzienda.Nazione) = 82 Then
                    'Se la nazione è uguale all'italia usare il codice fiscale
                    If (ObjAzienda.CodiceFiscale & "").Trim <> "" Then
                        WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.CodiceFiscale & "").Trim.TrimStart("I"c).ToUpper, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_idcodice_azienda_cfisc"
                        Throw New Exception(Errore)
                    End If
                Else
                    ' Partita IVA
                    If (ObjAzienda.PartitaIva & "").Trim() <> "" Then
                        WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.PartitaIva & "").Trim.Replace((ObjNazione.PrefissoNazione2 & "").Trim, "").ToUpper, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_idcodice_azienda_piva"
                        Throw New Exception(Errore)
                    End If
                End If

                WRTest.WriteEndElement()

                WRTest.WriteEndElement()

                'Progressivo invio
                WRTest.WriteStartElement("ProgressivoInvio")
                ' ProgressivoInvio repeats the number used in the file name, so the file and its
                ' content carry the same progressive.
                WRTest.WriteRaw(CStr(LastPosition))
                WRTest.WriteEndElement()

                'Formato Trasmissione
                WRTest.WriteStartElement("FormatoTrasmissione")
                ' FormatoTrasmissione repeats the FSM10 version written on the root element.
                WRTest.WriteRaw("FSM10")
                WRTest.WriteEndElement()

                'Codice Destinatario
                WRTest.WriteStartElement("CodiceDestinatario")
                ' A public administration needs a code of exactly 6 characters. For a private
                ' customer a blank code is derived from the customer nation: 82 gives 0000000, San
                ' Marino (148) gives the code set below, any other nation XXXXXXX, and a missing
                ' nation is an error; a given code must have 7 characters. Other PaPr values pass
                ' the code unchecked. SanMarino is kept for the nature check on zero-rate rows.
                Dim SDIDestinatario As String = (ObjIntestatario.AttributiFinanziari.CodDestFatEl & "").Trim.ToUpper
                '148 estero San Marino
                SanMarino = (ObjIntestatario.Nazione = 148)

                If ObjIntestatario.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.PubblicaAmministrazione Then
                    'controllo codice destinatario per la pa
                    If SDIDestinatario = "" OrElse Not SDIDestinatario.Length = 6 Then
                        Errore = Errore + "er_sdidestinatario"
                        ParametroErrore = ObjIntestatario.Codice
                        Throw New Exception(Errore)
                    End If
                ElseIf ObjIntestatario.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.SoggettoPrivato Then
                    If SDIDestinatario = "" Then
                        'INIZIO IMPOSTAZIONE CODICE STANDARD
                        If ObjIntestatario.Nazione <= 0 Then
                            Errore = Errore + "er_ObjIntestatario.Nazione"
                            ParametroErrore = ObjIntestatario.Codice
                            Throw New Exception(Errore)
                        End If

                        If ObjIntestatario.Nazione = 82 Then
                            'Se l'indirizzo è in italia deve essere 0000000
                            SDIDestinatario = "0000000"
                        ElseIf SanMarino Then
                            'caso specifico San Marino
                            SDIDestinatario = "2R4GTO8"
                        Else
                            If ObjIntestatario.Nazione <> 82 Then
                                SDIDestinatario = "XXXXXXX"
                            End If
                        End If
                        'FINE IMPOSTAZIONE CODICE STANDARD
                    ElseIf Not SDIDestinatario.Length = 7 Then
                        Errore = Errore + "er_sdidestinatario"
                        ParametroErrore = ObjIntestatario.Codice
                        Throw New Exception(Errore)
                    End If
                End If
                WRTest.WriteRaw(Utility.ValidateString((SDIDestinatario & "").Trim, MatchType.TagValue))
                WRTest.WriteEndElement()

                ' PECDestinatario is written only when the final code is 0000000 and the customer
                ' has a PEC; this covers both an Italian private customer whose code was derived
                ' above and one that stored 0000000 explicitly.
                If (SDIDestinatario & "").Trim = "0000000" Then
                    If (ObjIntestatario.AttributiFinanziari.PecDestFatEl & "").Trim <> "" Then
                        'Se mi è stato trasmesso un codice sdi con sette zeri vuol dire che non è un sdi ma una pec.
                        WRTest.WriteStartElement("PECDestinatario")
                        'Controllo PEC Destinatario 
                        WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.AttributiFinanziari.PecDestFatEl & "").Trim, MatchType.TagValue))
                        WRTest.WriteEndElement()
                    End If
                End If
                'Chiudo Dati Trasmissione
                WRTest.WriteEndElement()

                ' CedentePrestatore describes the seller: the self-billing supplier when one was
                ' loaded, otherwise the company. Each sub-element below repeats that same two-way
                ' branch, and the company branches read ObjAzienda or the heading record.
                WRTest.WriteStartElement("CedentePrestatore")
                'Dati Raggruppamento
                WRTest.WriteStartElement("IdFiscaleIVA")

                'Nazione
                WRTest.WriteStartElement("IdPaese")
                ' azione scortata. Il fornitore e` il mittente, quindi dovrebbe iniziare per 'IT'
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    ' A supplier with a blank nation leaves IdPaese empty instead of failing, and
                    ' ObjNazione keeps the nation last resolved, which then decides the prefix
                    ' removed in IdCodice.
                    If ((ObjElemFornitore.Nazione & "").Trim <> "") Then

                        If HashNazione.ContainsKey((ObjElemFornitore.Nazione & "").Trim) Then
                            ObjNazione = HashNazione.Item((ObjElemFornitore.Nazione & "").Trim)
                        Else
                            ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjElemFornitore.Nazione & "").Trim))
                            If ObjNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione" + "_" + (ObjElemFornitore.Nazione & "").Trim)
                            HashNazione.Add((ObjElemFornitore.Nazione & "").Trim, ObjNazione)
                        End If

                        WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                    End If
                Else
                    If (ObjAzienda.Nazione & "").Trim <> "" Then

                        If HashNazione.ContainsKey((ObjAzienda.Nazione & "").Trim) Then
                            ObjNazione = HashNazione.Item((ObjAzienda.Nazione & "").Trim)
                        Else
                            ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjAzienda.Nazione & "").Trim))
                            If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjAzienda.Nazione & "").Trim)
                            HashNazione.Add((ObjAzienda.Nazione & "").Trim, ObjNazione)
                        End If

                        WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                    End If
                End If

                WRTest.WriteEndElement()

                'ID Fiscale
                ' azione scortata. Il fornitore e` il mittente, quindi dovrebbe iniziare per 'IT'
                WRTest.WriteStartElement("IdCodice")

                ' Both branches strip ObjNazione.PrefissoNazione2 from the VAT number, so they
                ' depend on ObjNazione still holding the nation resolved for IdPaese just above;
                ' e.g. with prefix IT, IT01234567890 becomes 01234567890. Moving another nation
                ' lookup between the two blocks would change the prefix removed.
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    If ((ObjElemFornitore.PartitaIVA & "").Trim <> "") Then
                        WRTest.WriteRaw(Utility.ValidateString(ObjElemFornitore.PartitaIVA.Trim.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_idcodice_fornitore"
                        ParametroErrore = ObjElemFornitore.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If (ObjAzienda.PartitaIva & "").Trim <> "" Then
                        WRTest.WriteRaw(Utility.ValidateString(ObjAzienda.PartitaIva.Trim.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_idcodice_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                WRTest.WriteEndElement()

                WRTest.WriteEndElement()

                'Codice Fiscale
                'Ci sono vari modi di eseguire questo controllo.
                'In alcuni casi non funziona (per le piva), in altri va sempre in errore
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    ' The tax code is written only when its trimmed length is between 11 and 16
                    ' characters; any other length silently omits CodiceFiscale instead of
                    ' failing.
                    If (ObjElemFornitore.CodiceFiscale & "").Trim <> "" AndAlso (ObjElemFornitore.CodiceFiscale & "").Trim.Length >= 11 AndAlso (ObjElemFornitore.CodiceFiscale & "").Trim.Length <= 16 Then
                        WRTest.WriteStartElement("CodiceFiscale")
                        WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitore.CodiceFiscale & "").Trim.ToUpper, MatchType.TagValue))
                        WRTest.WriteEndElement()
                    End If
                Else
                    If (ObjAzienda.CodiceFiscale & "").Trim <> "" AndAlso (ObjAzienda.CodiceFiscale & "").Trim.Length >= 11 AndAlso (ObjAzienda.CodiceFiscale & "").Trim.Length <= 16 Then
                        WRTest.WriteStartElement("CodiceFiscale")
                        WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.CodiceFiscale & "").Trim.ToUpper, MatchType.TagValue))
                        WRTest.WriteEndElement()
                    End If
                End If
                WRTest.WriteStartElement("Denominazione")

                ' Denominazione is the supplier's business name or, for the company, the business
                ' name from its heading record rather than from the company record itself.
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    If (ObjElemFornitore.RagioneSociale & "").Trim <> "" Then
                        WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitore.RagioneSociale & "").Trim, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_denominazione_fornitore"
                        ParametroErrore = ObjElemFornitore.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If (ObjIntestazioneAzienda.RagioneSociale & "").Trim <> "" Then
                        WRTest.WriteRaw(Utility.ValidateString((ObjIntestazioneAzienda.RagioneSociale & "").Trim, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_denominazione_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                WRTest.WriteEndElement()

                'Indirizzo Sede
                WRTest.WriteStartElement("Sede")

                'Indirizzo
                WRTest.WriteStartElement("Indirizzo")
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    ' Street text is cut to its first 60 characters, e.g. a 75-character street
                    ' keeps characters 1 to 60. A supplier address needs a positive key and a
                    ' street; otherwise er_indirizzosede_fornitore reports the supplier code.
                    If ObjElemFornitoreIndir.Codice > 0 AndAlso (ObjElemFornitoreIndir.Via & "").Trim <> "" Then
                        If (ObjElemFornitoreIndir.Via & "").Trim.ToString.Length > 60 Then
                            WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitoreIndir.Via & "").Trim.ToString.Substring(0, 60), MatchType.TagValue))
                        Else
                            WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitoreIndir.Via & "").Trim, MatchType.TagValue))
                        End If
                    Else
                        Errore = Errore + "er_indirizzosede_fornitore"
                        ParametroErrore = ObjElemFornitore.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If (ObjAzienda.Indirizzo & "").Trim <> "" Then
                        If (ObjAzienda.Indirizzo & "").Trim.ToString.Length > 60 Then
                            WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.Indirizzo & "").Trim.ToString.Substring(0, 60), MatchType.TagValue))
                        Else
                            WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.Indirizzo & "").Trim, MatchType.TagValue))
                        End If
                    Else
                        Errore = Errore + "er_indirizzosede_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                WRTest.WriteEndElement()

                'Cap
                WRTest.WriteStartElement("CAP")
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    If ObjElemFornitoreIndir.Codice > 0 Then
                        ' A supplier address outside nation 82 gets the fixed CAP 99999; an
                        ' Italian one must carry its own CAP, and a blank one reports the address
                        ' key as keymsg. The company branch below applies the same rule to the
                        ' company nation and CAP.
                        If ObjElemFornitoreIndir.Nazione <> 82 Then
                            'Provo a scrivere qualsiasi roba estera
                            WRTest.WriteRaw(Utility.ValidateString("99999", MatchType.TagValue))
                        Else
                            If (ObjElemFornitoreIndir.Cap & "").Trim <> "" Then
                                'Cap = Codice Avviamento Postale
                                WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitoreIndir.Cap & "").Trim, MatchType.TagValue))
                            Else
                                Errore = Errore + "er_capsede_fornitore_it"
                                ParametroErrore = ObjElemFornitore.Codice
                                keymsg = ObjElemFornitoreIndir.Codice
                                Throw New Exception(Errore)
                            End If
                        End If
                    Else
                        Errore = Errore + "er_capsede_fornitore"
                        ParametroErrore = ObjElemFornitore.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If (ObjAzienda.Nazione & "").Trim <> 82 Then
                        'Provo a scrivere qualsiasi roba estera
                        WRTest.WriteRaw(Utility.ValidateString("99999", MatchType.TagValue))
                    Else
                        If (ObjAzienda.Cap & "").Trim <> "" Then
                            'Cap = Codice Avviamento Postale
                            WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.Cap & "").Trim, MatchType.TagValue))
                        Else
                            Errore = Errore + "er_capsede_azienda"
                            Throw New Exception(Errore)
                        End If
                    End If
                End If

                WRTest.WriteEndElement()

                'Comune
                WRTest.WriteStartElement("Comune")
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    ' Comune uses the address locality, cut to 60 characters; a blank locality
                    ' reports the address key, and an address without a positive key reports the
                    ' supplier code.
                    If ObjElemFornitoreIndir.Codice > 0 Then
                        If (ObjElemFornitoreIndir.Localita & "").Trim <> "" Then
                            If (ObjElemFornitoreIndir.Localita & "").Trim.ToString.Length > 60 Then
                                WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitoreIndir.Localita & "").Trim.ToString.Substring(0, 60), MatchType.TagValue))
                            Else
                                WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitoreIndir.Localita & "").Trim, MatchType.TagValue))
                            End If
                        Else
                            Errore = Errore + "er_comunesede_fornitore_loc"
                            ParametroErrore = ObjElemFornitore.Codice
                            keymsg = ObjElemFornitoreIndir.Codice
                            Throw New Exception(Errore)
                        End If
                    Else
                        Errore = Errore + "er_comunesede_fornitore"
                        ParametroErrore = ObjElemFornitore.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If (ObjAzienda.Citta & "").Trim <> "" Then
                        If (ObjAzienda.Citta & "").Trim.ToString.Length > 60 Then
                            WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.Citta & "").Trim.ToString.Substring(0, 60), MatchType.TagValue))
                        Else
                            WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.Citta & "").Trim, MatchType.TagValue))
                        End If
                    Else
                        Errore = Errore + "er_comunesede_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                WRTest.WriteEndElement()

                ' Provincia is emitted only for nation 82, from the supplier address or the
                ' company, and is then mandatory; for any other nation the element is omitted
                ' entirely.
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    'Provincia (solo se la nazione è ITALIA)
                    If ObjElemFornitoreIndir.Nazione = 82 Then
                        If ObjElemFornitoreIndir.Codice > 0 Then
                            If (ObjElemFornitoreIndir.Provincia & "").Trim <> "" Then
                                WRTest.WriteStartElement("Provincia")
                                WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitoreIndir.Provincia & "").Trim, MatchType.TagValue))
                                WRTest.WriteEndElement()
                            Else
                                Errore = Errore + "er_provinciasede_fornitore_prov"
                                ParametroErrore = ObjElemFornitore.Codice
                                keymsg = ObjElemFornitoreIndir.Codice
                                Throw New Exception(Errore)
                            End If
                        Else
                            Errore = Errore + "er_provinciasede_fornitore"
                            ParametroErrore = ObjElemFornitore.Codice
                            Throw New Exception(Errore)
                        End If
                    End If
                Else
                    If (ObjAzienda.Nazione & "").Trim = 82 Then
                        If (ObjAzienda.Provincia & "").Trim <> "" Then
                            WRTest.WriteStartElement("Provincia")
                            WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.Provincia & "").Trim, MatchType.TagValue))
                            WRTest.WriteEndElement()
                        Else
                            Errore = Errore + "er_provinciasede_azienda"
                            Throw New Exception(Errore)
                        End If
                    End If
                End If

                'Nazione
                WRTest.WriteStartElement("Nazione")
                ' Nazione resolves the supplier address nation or the company nation to its
                ' ISO3166 value through the cache; a supplier address without a nation reports its
                ' address key.
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    If ObjElemFornitoreIndir.Codice > 0 Then
                        If ObjElemFornitoreIndir.Nazione > 0 Then

                            If HashNazione.ContainsKey((ObjElemFornitoreIndir.Nazione & "").Trim) Then
                                ObjNazione = HashNazione.Item((ObjElemFornitoreIndir.Nazione & "").Trim)
                            Else
                                ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjElemFornitoreIndir.Nazione & "").Trim))
                                If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjElemFornitoreIndir.Nazione & "").Trim)
                                HashNazione.Add((ObjElemFornitoreIndir.Nazione & "").Trim, ObjNazione)
                            End If

                            WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                        Else
                            Errore = Errore + "er_nazionesede_fornitore_naz"
                            ParametroErrore = ObjElemFornitore.Codice
                            keymsg = ObjElemFornitoreIndir.Codice
                            Throw New Exception(Errore)
                        End If
                    Else
                        Errore = Errore + "er_nazionesede_fornitore"
                        ParametroErrore = ObjElemFornitore.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If (ObjAzienda.Nazione & "").Trim <> "" Then

                        If HashNazione.ContainsKey((ObjAzienda.Nazione & "").Trim) Then
                            ObjNazione = HashNazione.Item((ObjAzienda.Nazione & "").Trim)
                        Else
                            ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjAzienda.Nazione & "").Trim))
                            If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjAzienda.Nazione & "").Trim)
                            HashNazione.Add((ObjAzienda.Nazione & "").Trim, ObjNazione)
                        End If

                        WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_nazionesede_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                WRTest.WriteEndElement()

                'Chiudo indirizzo sede
                WRTest.WriteEndElement()

                'Rappresentante Fiscale (Facoltativo)
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    ' The supplier's fiscal representative is written when its key is positive.
                    ' IdFiscaleIVA appears only with a VAT number, stripped of IT for nation 82 or
                    ' of the nation prefix otherwise; CodiceFiscale appears only when there is no
                    ' VAT number. Persona P gives Nome and Cognome, both required; any other value
                    ' gives a required Denominazione.
                    If ObjElemFornitore.RappresentanteFiscale.Chiave > 0 Then
                        'Il fornitore ha il rappresentante fiscale
                        WRTest.WriteStartElement("RappresentanteFiscale")

                        If (ObjElemFornitore.RappresentanteFiscale.PartitaIva & "").Trim <> "" Then
                            WRTest.WriteStartElement("IdFiscaleIVA")

                            WRTest.WriteStartElement("IdPaese")
                            If ObjElemFornitore.RappresentanteFiscale.Nazione > 0 Then

                                If HashNazione.ContainsKey((ObjElemFornitore.RappresentanteFiscale.Nazione & "").Trim) Then
                                    ObjNazione = HashNazione.Item((ObjElemFornitore.RappresentanteFiscale.Nazione & "").Trim)
                                Else
                                    ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjElemFornitore.RappresentanteFiscale.Nazione & "").Trim))
                                    If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjElemFornitore.RappresentanteFiscale.Nazione & "").Trim)
                                    HashNazione.Add((ObjElemFornitore.RappresentanteFiscale.Nazione & "").Trim, ObjNazione)
                                End If

                                WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                            Else
                                Errore = Errore + "er_nazione_rappresentefiscale_fornitore"
                                ParametroErrore = ObjElemFornitore.Codice
                                keymsg = ObjElemFornitore.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If
                            WRTest.WriteEndElement()

                            WRTest.WriteStartElement("IdCodice")
                            If (ObjElemFornitore.RappresentanteFiscale.PartitaIva & "").Trim <> "" Then
                                If ObjElemFornitore.RappresentanteFiscale.Nazione = 82 Then
                                    WRTest.WriteRaw(Utility.ValidateString(ObjElemFornitore.RappresentanteFiscale.PartitaIva.Replace("IT", "").ToUpper, MatchType.TagValue))
                                Else
                                    WRTest.WriteRaw(Utility.ValidateString(ObjElemFornitore.RappresentanteFiscale.PartitaIva.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, MatchType.TagValue))
                                End If
                            Else
                                Errore = Errore + "er_idcodice_rappresentefiscale_fornitore"
                                ParametroErrore = ObjElemFornitore.Codice
                                keymsg = ObjElemFornitore.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If
                            WRTest.WriteEndElement()
                            WRTest.WriteEndElement()
                        End If

                        If (ObjElemFornitore.RappresentanteFiscale.PartitaIva & "").Trim = "" AndAlso (ObjElemFornitore.RappresentanteFiscale.CodiceFiscale & "").Trim <> "" Then
                            WRTest.WriteStartElement("CodiceFiscale")
                            WRTest.WriteRaw(Utility.ValidateString(ObjElemFornitore.RappresentanteFiscale.CodiceFiscale.ToUpper, MatchType.TagValue))
                            WRTest.WriteEndElement()
                        End If
                        If Not (ObjElemFornitore.RappresentanteFiscale.Persona & "").Trim = "P" Then
                            'Denominazione
                            If (ObjElemFornitore.RappresentanteFiscale.Denominazione & "").Trim <> "" Then
                                WRTest.WriteStartElement("Denominazione")
                                WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitore.RappresentanteFiscale.Denominazione & "").Trim, MatchType.TagValue))
                                WRTest.WriteEndElement()
                            Else
                                Errore = Errore + "er_denominazione_rappresentefiscale_fornitore"
                                ParametroErrore = ObjElemFornitore.Codice
                                keymsg = ObjElemFornitore.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If
                        Else
                            'Nome
                            If (ObjElemFornitore.RappresentanteFiscale.Nome & "").Trim <> "" Then
                                WRTest.WriteStartElement("Nome")
                                WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitore.RappresentanteFiscale.Nome & "").Trim, MatchType.TagValue))
                                WRTest.WriteEndElement()
                            Else
                                Errore = Errore + "er_nome_rappresentefiscale_fornitore"
                                ParametroErrore = ObjElemFornitore.Codice
                                keymsg = ObjElemFornitore.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If

                            'Cognome
                            If (ObjElemFornitore.RappresentanteFiscale.Cognome & "").Trim <> "" Then
                                WRTest.WriteStartElement("Cognome")
                                WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitore.RappresentanteFiscale.Cognome & "").Trim, MatchType.TagValue))
                                WRTest.WriteEndElement()
                            Else
                                Errore = Errore + "er_cognome_rappresentefiscale_fornitore"
                                ParametroErrore = ObjElemFornitore.Codice
                                keymsg = ObjElemFornitore.RappresentanteFiscale.Chiave
                                Throw New Exception(Errore)
                            End If
                        End If
                        WRTest.WriteEndElement()
                    End If
                Else
                    'Rappresentante fiscale dell'azienda prestatrice
                    ObjRappresentanteFiscale = ObjAnagrafiche.recuperaRappresentanteFiscale(DBData_Import, Login.Azienda)
                    If ((ObjRappresentanteFiscale.Codice & "").Trim <> "") Then
                        WRTest.WriteStartElement("RappresentanteFiscale")

                        If (ObjRappresentanteFiscale.PartitaIVA & "").Trim <> "" Then
                            WRTest.WriteStartElement("IdFiscaleIVA")

                            WRTest.WriteStartElement("IdPaese")
                            If (ObjRappresentanteFiscale.Nazione > 0) Then

                                If HashNazione.ContainsKey((ObjRappresentanteFiscale.Nazione & "").Trim) Then
                                    ObjNazione = HashNazione.Item((ObjRappresentanteFiscale.Nazione & "").Trim)
                                Else
                                    ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjRappresentanteFiscale.Nazione & "").Trim))
                                    If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjRappresentanteFiscale.Nazione & "").Trim)
                                    HashNazione.Add((ObjRappresentanteFiscale.Nazione & "").Trim, ObjNazione)
                                End If

                                WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                            Else
                                Errore = Errore + "er_nazione_rappresentefiscale"
                                keymsg = ObjRappresentanteFiscale.Codice
                                Throw New Exception(Errore)
                            End If
                            WRTest.WriteEndElement()

                            WRTest.WriteStartElement("IdCodice")
                            If (ObjRappresentanteFiscale.PartitaIVA & "").Trim <> "" Then
                                If ObjRappresentanteFiscale.Nazione = 82 Then
                                    WRTest.WriteRaw(Utility.ValidateString(ObjRappresentanteFiscale.PartitaIVA.Replace("IT", "").ToUpper, MatchType.TagValue))
                                Else
                                    WRTest.WriteRaw(Utility.ValidateString(ObjRappresentanteFiscale.PartitaIVA.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, MatchType.TagValue))
                                End If
                            Else
                                Errore = Errore + "er_idcodice_rappresentefiscale"
                                keymsg = ObjRappresentanteFiscale.Codice
                                Throw New Exception(Errore)
                            End If
                            WRTest.WriteEndElement()
                            WRTest.WriteEndElement()
                        End If

                        If (ObjRappresentanteFiscale.PartitaIVA & "").Trim = "" AndAlso (ObjRappresentanteFiscale.CodiceFiscale & "").Trim <> "" Then
                            WRTest.WriteStartElement("CodiceFiscale")
                            WRTest.WriteRaw(Utility.ValidateString(ObjRappresentanteFiscale.CodiceFiscale.ToUpper, MatchType.TagValue))
                            WRTest.WriteEndElement()
                        End If

                        If Not (ObjRappresentanteFiscale.Persona & "").Trim = "P" Then
                            'Denominazione
                            If (ObjRappresentanteFiscale.RagioneSociale & "").Trim <> "" Then
                                WRTest.WriteStartElement("Denominazione")
                                WRTest.WriteRaw(Utility.ValidateString((ObjRappresentanteFiscale.RagioneSociale & "").Trim, MatchType.TagValue))
                                WRTest.WriteEndElement()
                            Else
                                Errore = Errore + "er_denominazione_rappresentefiscale"
                                keymsg = ObjRappresentanteFiscale.Codice
                                Throw New Exception(Errore)
                            End If
                        Else
                            'Nome
                            If (ObjRappresentanteFiscale.Nome & "").Trim <> "" Then
                                WRTest.WriteStartElement("Nome")
                                WRTest.WriteRaw(Utility.ValidateString((ObjRappresentanteFiscale.Nome & "").Trim, MatchType.TagValue))
                                WRTest.WriteEndElement()
                            Else
                                Errore = Errore + "er_nome_rappresentefiscale"
                                keymsg = ObjRappresentanteFiscale.Codice
                                Throw New Exception(Errore)
                            End If

                            'Cognome
                            If (ObjRappresentanteFiscale.Cognome & "").Trim <> "" Then
                                WRTest.WriteStartElement("Cognome")
                                WRTest.WriteRaw(Utility.ValidateString((ObjRappresentanteFiscale.Cognome & "").Trim, MatchType.TagValue))
                                WRTest.WriteEndElement()
                            Else
                                Errore = Errore + "er_cognome_rappresentefiscale"
                                keymsg = ObjRappresentanteFiscale.Codice
                                Throw New Exception(Errore)
                            End If
                        End If
                        WRTest.WriteEndElement()
                    End If
                End If

                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    ' IscrizioneREA is written only when a REA number exists, and then the office
                    ' is required too. CapitaleSociale appears only for the Sapa, Spa and Srl
                    ' company types; SocioUnico is SU or SM and StatoLiquidazione LS or LN, from
                    ' the boolean flags.
                    If (ObjElemFornitore.AttributiFinanziari.NumeroREA & "").Trim <> "" Then
                        WRTest.WriteStartElement("IscrizioneREA")

                        WRTest.WriteStartElement("Ufficio")
                        If (ObjElemFornitore.AttributiFinanziari.UfficioREA & "").Trim <> "" Then
                            WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitore.AttributiFinanziari.UfficioREA & "").Trim, MatchType.TagValue))
                        Else
                            Errore = Errore + "er_ufficiorea_fornitore"
                            ParametroErrore = ObjElemFornitore.Codice
                            Throw New Exception(Errore)
                        End If
                        WRTest.WriteEndElement()

                        WRTest.WriteStartElement("NumeroREA")
                        If (ObjElemFornitore.AttributiFinanziari.NumeroREA & "").Trim <> "" Then
                            WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitore.AttributiFinanziari.NumeroREA & "").Trim, MatchType.TagValue))
                        Else
                            Errore = Errore + "er_numrea_fornitore"
                            ParametroErrore = ObjElemFornitore.Codice
                            Throw New Exception(Errore)
                        End If
                        WRTest.WriteEndElement()

                        If (ObjElemFornitore.AttributiFinanziari.TipoSocieta = FunzioniPegasoWeb.TipoSocietà.Sapa OrElse ObjElemFornitore.AttributiFinanziari.TipoSocieta = FunzioniPegasoWeb.TipoSocietà.Spa) OrElse (ObjElemFornitore.AttributiFinanziari.TipoSocieta = FunzioniPegasoWeb.TipoSocietà.Srl) Then
                            WRTest.WriteStartElement("CapitaleSociale")
                            ' CStr formats with the current culture, so a comma decimal separator
                            ' is replaced by a dot; e.g. capital 10000.005 rounds away from zero
                            ' to 10000.01 and is written as 10000.01 on any culture that uses
                            ' either separator.
                            WRTest.WriteRaw((CStr(Math.Round(ObjElemFornitore.AttributiFinanziari.CapitaleSociale, 2, MidpointRounding.AwayFromZero)) & "").Replace(",", "."))
                            WRTest.WriteEndElement()
                        End If

                        WRTest.WriteStartElement("SocioUnico")
                        If ObjElemFornitore.AttributiFinanziari.SocioUnico = True Then
                            WRTest.WriteRaw("SU")
                        Else
                            WRTest.WriteRaw("SM")
                        End If
                        WRTest.WriteEndElement()


                        WRTest.WriteStartElement("StatoLiquidazione")
                        If ObjElemFornitore.AttributiFinanziari.Liquidazione = True Then
                            WRTest.WriteRaw("LS")
                        Else
                            WRTest.WriteRaw("LN")
                        End If

                        WRTest.WriteEndElement()

                        WRTest.WriteEndElement()
                    End If
                Else
                    ' The company REA data uses ProvUffRegImp as the office and NumREA as the
                    ' number, with the same company-type, sole-shareholder and liquidation rules
                    ' as the supplier branch.
                    If (ObjAzienda.NumREA & "").Trim <> "" Then
                        WRTest.WriteStartElement("IscrizioneREA")

                        WRTest.WriteStartElement("Ufficio")
                        If (ObjAzienda.ProvUffRegImp & "").Trim <> "" Then
                            WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.ProvUffRegImp), MatchType.TagValue))
                        Else
                            Errore = Errore + "er_ufficiorea_azienda"
                            Throw New Exception(Errore)
                        End If
                        WRTest.WriteEndElement()

                        WRTest.WriteStartElement("NumeroREA")
                        If (ObjAzienda.NumREA & "").Trim <> "" Then
                            WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.NumREA), MatchType.TagValue))
                        Else
                            Errore = Errore + "er_numrea_azienda"
                            Throw New Exception(Errore)
                        End If
                        WRTest.WriteEndElement()

                        If (ObjAzienda.TipoSoc = FunzioniPegasoWeb.TipoSocietà.Sapa OrElse ObjAzienda.TipoSoc = FunzioniPegasoWeb.TipoSocietà.Spa) OrElse (ObjAzienda.TipoSoc = FunzioniPegasoWeb.TipoSocietà.Srl) Then
                            WRTest.WriteStartElement("CapitaleSociale")
                            WRTest.WriteRaw((CStr(Math.Round(ObjAzienda.CapitaleSociale, 2, MidpointRounding.AwayFromZero)) & "").Replace(",", "."))
                            WRTest.WriteEndElement()
                        End If

                        WRTest.WriteStartElement("SocioUnico")
                        If ObjAzienda.SocioUnico = True Then
                            WRTest.WriteRaw("SU")
                        Else
                            WRTest.WriteRaw("SM")
                        End If

                        WRTest.WriteEndElement()

                        WRTest.WriteStartElement("StatoLiquidazione")
                        If ObjAzienda.StatoLiquidazione = True Then
                            WRTest.WriteRaw("LS")
                        Else
                            'Il SDI non accetta 'SM' per il campo 'StatoLiquidazione'
                            WRTest.WriteRaw("LN")
                        End If

                        WRTest.WriteEndElement()

                        WRTest.WriteEndElement()
                    End If
                End If

                WRTest.WriteStartElement("RegimeFiscale")
                If (ObjElemFornitore.Codice & "").Trim <> "" Then
                    ' RegimeFiscale must be present and is rejected when it equals RF03, for the
                    ' supplier and for the company alike.
                    If ((ObjElemFornitore.AttributiFinanziari.RegimeFiscale & "").Trim <> "") AndAlso (ObjElemFornitore.AttributiFinanziari.RegimeFiscale & "").Trim <> "RF03" Then
                        WRTest.WriteRaw(Utility.ValidateString((ObjElemFornitore.AttributiFinanziari.RegimeFiscale & "").Trim, MatchType.TagValue))
                    Else
                        'RF03 CODICE ERRATO
                        Errore = Errore + "er_regimefiscale_fornitore"
                        ParametroErrore = ObjElemFornitore.Codice
                        Throw New Exception(Errore)
                    End If
                Else
                    If ((ObjAzienda.RegimeFiscale & "").Trim <> "") AndAlso (ObjAzienda.RegimeFiscale & "").Trim <> "RF03" Then
                        WRTest.WriteRaw(Utility.ValidateString((ObjAzienda.RegimeFiscale & "").Trim, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_regimefiscale_azienda"
                        Throw New Exception(Errore)
                    End If
                End If

                WRTest.WriteEndElement()

                'Chiudo Dati Raggruppamento fornitore 
                WRTest.WriteEndElement()

                'Apro Dati Committente

                WRTest.WriteStartElement("CessionarioCommittente")
                'Apro identificativi fiscali del committente
                WRTest.WriteStartElement("IdentificativiFiscali")

                ' ObjNazione is set back to the customer nation here, read directly rather than
                ' through the cache, since the seller blocks left it on another nation. A failure
                ' assigns Errore instead of appending, replacing any earlier key such as
                ' at_fattura_gia_inviata.
                ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, ObjIntestatario.Nazione)
                If ObjNazione.Codice <= 0 Then
                    Errore = "er_RecuperaNazione_intestatario"
                    ParametroErrore = ObjIntestatario.Codice
                    keymsg = ObjIntestatario.Nazione
                    Throw New Exception(Errore)
                End If

                ' An EU legal person (Persona G) without a VAT number is rejected unless it is a
                ' public administration.
                If ObjNazione.UE = True AndAlso ObjIntestatario.Persona.Trim = "G" AndAlso (ObjIntestatario.PartitaIVA & "").Trim = "" AndAlso Not ObjIntestatario.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.PubblicaAmministrazione Then
                    'se il destinatario è una persona giuridica estera, la partita iva è obbligatoria
                    Errore = Errore + "er_giuridica_intestatario_piva"
                    ParametroErrore = ObjIntestatario.Codice
                    Throw New Exception(Errore)
                End If

                Dim ImpostatoPartitaIVA As Boolean = False

                ' Three outcomes: a VAT number that Utility.IsPartitaIva accepts for the customer
                ' nation gives IdFiscaleIVA; otherwise a customer in a nation other than 82 and
                ' outside the EU gets IdFiscaleIVA with its ISO code and a fixed IdCodice of
                ' eleven nines; otherwise CodiceFiscale is mandatory. So an EU or Italian customer
                ' whose VAT number fails validation must have a tax code. ImpostatoPartitaIVA
                ' records the first outcome.
                If (ObjIntestatario.PartitaIVA & "").Trim <> "" AndAlso Utility.IsPartitaIva(DBdataRead, (ObjIntestatario.PartitaIVA & "").Trim, ObjIntestatario.Nazione) Then
                    WRTest.WriteStartElement("IdFiscaleIVA")
                    WRTest.WriteStartElement("IdPaese")
                    If (ObjIntestatario.Nazione & "").Trim <> "" Then

                        If HashNazione.ContainsKey((ObjIntestatario.Nazione & "").Trim) Then
                            ObjNazione = HashNazione.Item((ObjIntestatario.Nazione & "").Trim)
                        Else
                            ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjIntestatario.Nazione & "").Trim))
                            If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjIntestatario.Nazione & "").Trim)
                            HashNazione.Add((ObjIntestatario.Nazione & "").Trim, ObjNazione)
                        End If

                        WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                    End If
                    WRTest.WriteEndElement()

                    WRTest.WriteStartElement("IdCodice")
                    If ((ObjIntestatario.PartitaIVA & "").Trim <> "") Then
                        ' The prefix stripped is that of the customer nation resolved for IdPaese
                        ' just above.
                        WRTest.WriteRaw(Utility.ValidateString(ObjIntestatario.PartitaIVA.Trim.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_idcodice_intestatario_piva"
                        ParametroErrore = ObjIntestatario.Codice
                        Throw New Exception(Errore)
                    End If

                    WRTest.WriteEndElement()

                    WRTest.WriteEndElement()
                    ImpostatoPartitaIVA = True
                Else
                    ' ObjNazione here is the customer nation read at the start of this section, so
                    ' its UE flag decides between the fixed foreign identifier and the mandatory
                    ' tax code.
                    If ObjIntestatario.Nazione > 0 AndAlso ObjIntestatario.Nazione <> 82 AndAlso Not ObjNazione.UE Then
                        WRTest.WriteStartElement("IdFiscaleIVA")
                        WRTest.WriteStartElement("IdPaese")
                        WRTest.WriteRaw(Utility.ValidateString((ObjNazione.ISO3166 & "").Trim, MatchType.TagValue))
                        WRTest.WriteEndElement()
                        WRTest.WriteStartElement("IdCodice")
                        WRTest.WriteRaw(Utility.ValidateString("99999999999", MatchType.TagValue))
                        WRTest.WriteEndElement()
                        WRTest.WriteEndElement()
                    Else
                        'Non ha la partita iva
                        'Devo impostare OBBLIGATORIAMENTE il codice fiscale
                        WRTest.WriteStartElement("CodiceFiscale")
                        If (ObjIntestatario.CodiceFiscale & "").Trim <> "" Then
                            WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.CodiceFiscale & "").Trim.ToUpper, MatchType.TagValue))
                        Else
                            Errore = Errore + "er_codicefiscale_intestatario_cfisc"
                            ParametroErrore = ObjIntestatario.Codice
                            Throw New Exception(Errore)
                        End If
                        ' An empty tax code in this branch reports the customer code, because
                        ' Italian and EU customers without an accepted VAT number have no other
                        ' identifier.
                        WRTest.WriteEndElement()
                    End If
                End If

                'Devo impostare il codice fiscale
                If (ObjIntestatario.CodiceFiscale & "").Trim <> "" Then
                    ' A second CodiceFiscale is added only for an Italian customer identified by
                    ' VAT whose tax code differs from the VAT number without prefix; e.g. VAT
                    ' IT01234567890 with tax code 01234567890 adds nothing, while a 16-character
                    ' personal tax code is added.
                    If ImpostatoPartitaIVA AndAlso ObjNazione.Codice = 82 AndAlso Not ObjIntestatario.PartitaIVA.Trim.Replace(ObjNazione.PrefissoNazione2, "").ToUpper = (ObjIntestatario.CodiceFiscale & "").Trim Then
                        WRTest.WriteStartElement("CodiceFiscale")
                        WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.CodiceFiscale & "").Trim.ToUpper, MatchType.TagValue))
                        WRTest.WriteEndElement()
                    End If
                End If

                WRTest.WriteEndElement()
                'chiudo identificativi fiscali
                'Apro dati denominazione dell'azienda
                WRTest.WriteStartElement("AltriDatiIdentificativi")

                ' Persona P splits the name on single spaces: the first token becomes Nome and the
                ' second Cognome, so "A B C" gives Nome A and Cognome B and drops C. A name
                ' without a space, or whose second token is empty as with a double space, is
                ' written whole as Denominazione. Any other Persona value uses Denominazione, and
                ' a blank name is rejected.
                If (ObjIntestatario.RagioneSociale & "").Trim <> "" Then
                    If ((ObjIntestatario.Persona & "").Trim <> "P") Then
                        WRTest.WriteStartElement("Denominazione")
                        WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.RagioneSociale & "").Trim, MatchType.TagValue))
                        WRTest.WriteEndElement()
                    Else
                        ' Se lo split genera una seconda voce (primo nome, secondo cognome) altrimenti bisogna utilizzare come denominazione il nome intero
                        If ((ObjIntestatario.RagioneSociale & "").Trim.IndexOf(" ") <> -1) AndAlso (ObjIntestatario.RagioneSociale & "").Trim.Split(" "c)(1).Trim <> "" Then
                            WRTest.WriteStartElement("Nome")
                            WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.RagioneSociale & "").Trim.Split(" "c)(0), MatchType.TagValue))
                            WRTest.WriteEndElement()

                            WRTest.WriteStartElement("Cognome")
                            WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.RagioneSociale & "").Trim.Split(" "c)(1), MatchType.TagValue))
                            WRTest.WriteEndElement()
                        Else
                            WRTest.WriteStartElement("Denominazione")
                            WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.RagioneSociale & "").Trim, MatchType.TagValue))
                            WRTest.WriteEndElement()
                        End If
                    End If
                Else
                    Errore = Errore + "er_denominazione_intestatario"
                    ParametroErrore = ObjIntestatario.Codice
                    Throw New Exception(Errore)
                End If

                '********** SEZIONE COMUNE *********************************************************

                'Componenti
                WRTest.WriteStartElement("Sede")

                ' The customer's Sede uses its first address; a customer with no address, or whose
                ' first address has a blank street, is rejected with the customer code.
                If ObjIntestatario.Indirizzi.Count > 0 Then
                    'Devo prendere l'indirizzo di fatturazione
                    Dim ObjElemIndir As FunzioniElementi.AnagraficaIndirizzo = ObjIntestatario.Indirizzi.Item(0)

                    Dim IndirizzoGratis As String = ""

                    'Indirizzo
                    WRTest.WriteStartElement("Indirizzo")
                    If (ObjElemIndir.Via & "").Trim.ToString = "" Then
                        Errore = Errore + "er_indirizzi_intestatario"
                        keymsg = ObjElemIndir.Codice
                        ParametroErrore = ObjIntestatario.Codice
                        Throw New Exception(Errore)
                    End If
                    IndirizzoGratis = (ObjElemIndir.Via & "").Trim.ToString

                    Dim NumeroCiv As Integer = 0

                    ' A purely numeric civic number goes into NumeroCivico, while any other text
                    ' is appended to the street, e.g. street X with civic 12/A becomes "X, 12/A"
                    ' and no NumeroCivico is written. The joined street is then cut to 60
                    ' characters and trimmed. A numeric civic of 0 or less is neither appended nor
                    ' written.
                    If Not (ObjElemIndir.Civico & "").Trim = "" Then
                        If Not Integer.TryParse((ObjElemIndir.Civico & "").Trim, NumeroCiv) Then
                            IndirizzoGratis = IndirizzoGratis & ", " & (ObjElemIndir.Civico & "").Trim
                        End If
                    End If

                    If (IndirizzoGratis & "").Trim.Length > 60 Then
                        IndirizzoGratis = (IndirizzoGratis & "").Trim.Substring(0, 60).Trim
                    End If

                    WRTest.WriteRaw(Utility.ValidateString((IndirizzoGratis & "").Trim, MatchType.TagValue))
                    WRTest.WriteEndElement()

                    'Numero Civico
                    If NumeroCiv > 0 Then
                        WRTest.WriteStartElement("NumeroCivico")
                        ' An Integer above zero prints at most ten digits, so the cut to 8 applies
                        ' only to civics of nine or ten digits, e.g. 123456789 becomes 12345678.
                        If ((CStr(NumeroCiv) & "").Trim.ToString.Length > 8) Then
                            WRTest.WriteRaw(Utility.ValidateString((CStr(NumeroCiv) & "").Trim.ToString.Substring(0, 8), MatchType.TagValue))
                        Else
                            WRTest.WriteRaw(Utility.ValidateString((CStr(NumeroCiv) & "").Trim, MatchType.TagValue))
                        End If
                        WRTest.WriteEndElement()
                    End If

                    'Cap
                    WRTest.WriteStartElement("CAP")
                    ' AndAlso binds tighter than OrElse, so CAP and Provincia are mandatory when
                    ' the address nation is 82 or the customer nation is 82, whatever the other
                    ' one says; otherwise CAP is the fixed 99999 and Provincia is omitted.
                    If ObjElemIndir.Nazione > 0 AndAlso ObjElemIndir.Nazione = 82 OrElse ObjIntestatario.Nazione = 82 Then
                        If (ObjElemIndir.Cap & "").Trim <> "" Then
                            'Cap = Codice Avviamento Postale
                            WRTest.WriteRaw(Utility.ValidateString((ObjElemIndir.Cap & "").Trim, MatchType.TagValue))
                        Else
                            Errore = Errore + "er_CAP_sede_intestatario"
                            ParametroErrore = ObjIntestatario.Codice
                            keymsg = ObjElemIndir.Codice
                            Throw New Exception(Errore)
                        End If
                    Else
                        WRTest.WriteRaw("99999")
                    End If
                    WRTest.WriteEndElement()

                    'Comune
                    WRTest.WriteStartElement("Comune")
                    ' Unlike the seller's, the customer locality is written without the
                    ' 60-character cut and without a blank check.
                    WRTest.WriteRaw(Utility.ValidateString((ObjElemIndir.Localita & "").Trim, MatchType.TagValue))
                    WRTest.WriteEndElement()

                    'Provincia
                    If ObjElemIndir.Nazione > 0 AndAlso ObjElemIndir.Nazione = 82 OrElse ObjIntestatario.Nazione = 82 Then
                        'Vedo prima se ha l'indirizzo estero. Se è estera non serve la provincia
                        If (ObjElemIndir.Provincia & "").Trim <> "" Then
                            WRTest.WriteStartElement("Provincia")
                            WRTest.WriteRaw(Utility.ValidateString((ObjElemIndir.Provincia & "").Trim, MatchType.TagValue))
                            WRTest.WriteEndElement()
                        Else
                            Errore = Errore + "er_provincia_sede_intestatario"
                            ParametroErrore = ObjIntestatario.Codice
                            keymsg = ObjElemIndir.Codice
                            Throw New Exception(Errore)
                        End If
                    End If

                    'Nazione
                    WRTest.WriteStartElement("Nazione")
                    ' Nazione prefers the address nation and falls back to the customer nation
                    ' when the address has none; both go through the nation cache.
                    If ObjElemIndir.Nazione > 0 Then
                        If HashNazione.ContainsKey((ObjElemIndir.Nazione & "").Trim) Then
                            ObjNazione = HashNazione.Item((ObjElemIndir.Nazione & "").Trim)
                        Else
                            ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjElemIndir.Nazione & "").Trim))
                            If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjElemIndir.Nazione & "").Trim)
                            HashNazione.Add((ObjElemIndir.Nazione & "").Trim, ObjNazione)
                        End If
                    Else
                        If HashNazione.ContainsKey((ObjIntestatario.Nazione & "").Trim) Then
                            ObjNazione = HashNazione.Item((ObjIntestatario.Nazione & "").Trim)
                        Else
                            ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjIntestatario.Nazione & "").Trim))
                            If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjIntestatario.Nazione & "").Trim)
                            HashNazione.Add((ObjIntestatario.Nazione & "").Trim, ObjNazione)
                        End If
                    End If

                    WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                    WRTest.WriteEndElement()
                Else
                    Errore = Errore + "er_indirizzi_intestatario_vuoto"
                    ParametroErrore = ObjIntestatario.Codice
                    Throw New Exception(Errore)
                End If

                'Chiudo sede
                WRTest.WriteEndElement()

                'Rapp Fiscale
                If ObjIntestatario.RappresentanteFiscale.Chiave > 0 Then
                    'Devo prendere il rappresentante.
                    WRTest.WriteStartElement("RappresentanteFiscale")

                    ' The customer's fiscal representative sits inside AltriDatiIdentificativi,
                    ' which is closed only after it. Unlike the seller's, IdFiscaleIVA is written
                    ' for every representative here and a VAT number is required; the prefix
                    ' stripped is that of the representative's nation just resolved, with no
                    ' separate case for nation 82.
                    WRTest.WriteStartElement("IdFiscaleIVA")
                    WRTest.WriteStartElement("IdPaese")
                    If ObjIntestatario.RappresentanteFiscale.Nazione > 0 Then

                        If HashNazione.ContainsKey((ObjIntestatario.RappresentanteFiscale.Nazione & "").Trim) Then
                            ObjNazione = HashNazione.Item((ObjIntestatario.RappresentanteFiscale.Nazione & "").Trim)
                        Else
                            ObjNazione = ObjAnagrafiche.RecuperaNazione(DBdataRead, CInt((ObjIntestatario.RappresentanteFiscale.Nazione & "").Trim))
                            If ObjNazione.Codice <= 0 Then Throw New Exception("Er_RecuperaNazione" + "_" + (ObjIntestatario.RappresentanteFiscale.Nazione & "").Trim)
                            HashNazione.Add((ObjIntestatario.RappresentanteFiscale.Nazione & "").Trim, ObjNazione)
                        End If

                        WRTest.WriteRaw(Utility.ValidateString(ObjNazione.ISO3166, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_nazionerappf_intestatario_rappfiscale"
                        ParametroErrore = ObjIntestatario.Codice
                        keymsg = ObjIntestatario.RappresentanteFiscale.Chiave
                        Throw New Exception(Errore)
                    End If

                    WRTest.WriteEndElement()

                    WRTest.WriteStartElement("IdCodice")
                    If (ObjIntestatario.RappresentanteFiscale.PartitaIva & "").Trim <> "" Then
                        WRTest.WriteRaw(Utility.ValidateString(ObjIntestatario.RappresentanteFiscale.PartitaIva.Replace(ObjNazione.PrefissoNazione2, "").ToUpper, MatchType.TagValue))
                    Else
                        Errore = Errore + "er_idcodice_rappfiscale"
                        ParametroErrore = ObjIntestatario.Codice
                        keymsg = ObjIntestatario.RappresentanteFiscale.Chiave
                        Throw New Exception(Errore)
                    End If
                    WRTest.WriteEndElement()

                    WRTest.WriteEndElement()

                    ' Persona P again chooses required Nome and Cognome over Denominazione; each
                    ' missing value reports the customer code with the representative key as
                    ' keymsg.
                    If Not (ObjIntestatario.RappresentanteFiscale.Persona & "").Trim = "P" Then
                        'Denominazione
                        If (ObjIntestatario.RappresentanteFiscale.Denominazione & "").Trim <> "" Then
                            WRTest.WriteStartElement("Denominazione")
                            WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.RappresentanteFiscale.Denominazione & "").Trim, MatchType.TagValue))
                            WRTest.WriteEndElement()
                        Else
                            Errore = Errore + "er_denominazione_rappresentantefiscale"
                            ParametroErrore = ObjIntestatario.Codice
                            keymsg = ObjIntestatario.RappresentanteFiscale.Chiave
                            Throw New Exception(Errore)
                        End If
                    Else
                        'Nome
                        If (ObjIntestatario.RappresentanteFiscale.Nome & "").Trim <> "" Then
                            WRTest.WriteStartElement("Nome")
                            WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.RappresentanteFiscale.Nome & "").Trim, MatchType.TagValue))
                            WRTest.WriteEndElement()
                        Else
                            Errore = Errore + "er_nome_rappresentantefiscale"
                            ParametroErrore = ObjIntestatario.Codice
                            keymsg = ObjIntestatario.RappresentanteFiscale.Chiave
                            Throw New Exception(Errore)
                        End If

                        'Cognome
                        If (ObjIntestatario.RappresentanteFiscale.Cognome & "").Trim <> "" Then
                            WRTest.WriteStartElement("Cognome")
                            WRTest.WriteRaw(Utility.ValidateString((ObjIntestatario.RappresentanteFiscale.Cognome & "").Trim, MatchType.TagValue))
                            WRTest.WriteEndElement()
                        Else
                            Errore = Errore + "er_cognome_rappresentantefiscale"
                            ParametroErrore = ObjIntestatario.Codice
                            keymsg = ObjIntestatario.RappresentanteFiscale.Chiave
                            Throw New Exception(Errore)
                        End If
                    End If

                    WRTest.WriteEndElement()
                End If

                'Chiude altri dati identificativi
                WRTest.WriteEndElement()

                'Chiude Committente
                WRTest.WriteEndElement()

                ' SoggettoEmittente is TZ when the intermediary lookup returns a code that is not
                ' Nothing, and CC otherwise.
                ObjIntermediario = ObjAnagrafiche.recuperaIntermediario(DBData_Import, Login.Azienda)
                If (ObjIntermediario.Codice IsNot Nothing) Then
                    WRTest.WriteStartElement("SoggettoEmittente")
                    WRTest.WriteRaw("TZ")
                    WRTest.WriteEndElement()
                Else
                    WRTest.WriteStartElement("SoggettoEmittente")
                    WRTest.WriteRaw("CC")
                    WRTest.WriteEndElement()
                End If


                ' Closes FatturaElettronicaHeader; everything written after this belongs to
                ' FatturaElettronicaBody.
                WRTest.WriteEndElement()
                'Fine intestazione


                'Inizia il body

                WRTest.WriteStartElement("FatturaElettronicaBody")

                ' The payment method on the header must exist; the lookup is cached by code, and a
                ' missing method reports the invoice number.
                If Not HashModalitaPagamento.ContainsKey(ObjTestataFatturaVendita.ModalitaPagamento) Then
                    ObjModalitaPag = ObjFunzioneModalitaPagamento.RecuperaModalitaPagamento(DBdataRead, ObjTestataFatturaVendita.ModalitaPagamento, False)
                    If (ObjModalitaPag.Codice Is Nothing OrElse ObjModalitaPag.Codice.Trim = "") Then
                        Errore = Errore + "er_modpag_fatven"
                        ParametroErrore = ObjTestataFatturaVendita.NumeroFattura
                        Throw New Exception(Errore)
                    End If

                    HashModalitaPagamento.Add(ObjModalitaPag.Codice, ObjModalitaPag)
                End If

                ' The reason's transmission document type is mandatory and becomes TipoDocumento.
                If (ObjCausaleVen.TipoDocTrasm & "").Trim = "" Then
                    Errore = Errore + "er_doctipotrasm_causale"
                    ParametroErrore = ObjCausaleVen.Codice
                    Throw New Exception(Errore)
                End If

                WRTest.WriteStartElement("DatiGenerali")
                WRTest.WriteStartElement("DatiGeneraliDocumento")

                WRTest.WriteStartElement("TipoDocumento")
                WRTest.WriteRaw(Utility.ValidateString((ObjCausaleVen.TipoDocTrasm & "").Trim, MatchType.TagValue))
                WRTest.WriteEndElement()

                WRTest.WriteStartElement("Divisa")
                ' Divisa is the company currency from the login, not a value stored on the
                ' invoice.
                WRTest.WriteRaw(Utility.ValidateString((Login.ValutaAzienda & "").Trim, MatchType.TagValue))
                WRTest.WriteEndElement()

                WRTest.WriteStartElement("Data")
                ' DataFattura is held as eight digits in yyyyMMdd form and rewritten as
                ' yyyy-MM-dd; any other shape makes ParseExact throw, which reaches the inner
                ' Catch with no Errore key unless one was set earlier.
                WRTest.WriteRaw(Utility.ValidateString(Date.ParseExact(CStr(ObjTestataFatturaVendita.DataFattura), "yyyyMMdd", New DateTimeFormatInfo).ToString("yyyy-MM-dd"), MatchType.TagValue))
                WRTest.WriteEndElement()

                WRTest.WriteStartElement("Numero")
                WRTest.WriteRaw(Utility.ValidateString((ObjTestataFatturaVendita.NumeroFattura & "").Trim, MatchType.TagValue))
                WRTest.WriteEndElement()

                WRTest.WriteEndElement()

                '***Riporto il riferimento alle fatture originali in caso di nota di credito
                If (ObjCausaleVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito OrElse ObjCausaleVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaDebito) AndAlso (ObjTestataFatturaVendita.RiferimentiFatture & "").Trim <> "" Then
                    ' For credit or debit notes with a reference, RiferimentiFatture must hold a
                    ' single numeric invoice key, since CInt throws on anything else. The original
                    ' invoice supplies NumeroFR and DataFR.
                    Dim ObjFatturaOriginale As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdataRead, CInt((ObjTestataFatturaVendita.RiferimentiFatture & "").Trim))
                    If ObjFatturaOriginale.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita" + "_" + (ObjTestataFatturaVendita.RiferimentiFatture & "").Trim)

                    WRTest.WriteStartElement("DatiFatturaRettificata")

                    WRTest.WriteStartElement("NumeroFR")
                    WRTest.WriteRaw(Utility.ValidateString((ObjFatturaOriginale.NumeroFattura & "").Trim, MatchType.TagValue))
                    WRTest.WriteEndElement()

                    WRTest.WriteStartElement("DataFR")
                    WRTest.WriteRaw(Utility.ValidateString(Date.ParseExact(CStr(ObjFatturaOriginale.DataFattura), "yyyyMMdd", New DateTimeFormatInfo).ToString("yyyy-MM-dd"), MatchType.TagValue))
                    WRTest.WriteEndElement()

                    WRTest.WriteStartElement("ElementiRettificati")

                    If (ObjTestataFatturaVendita.RifFattEle & "").Trim = "" Then
                        Errore = Errore + "er_RifFattEle"
                        ParametroErrore = ObjTestataFatturaVendita.NumeroFattura
                        keymsg = ObjTestataFatturaVendita.Chiave
                        Throw New Exception(Errore)
                    End If

                    ' ElementiRettificati is filled with RifFattEle of the current invoice, not of
                    ' the original, and a blank value reports the invoice number and key.
                    WRTest.WriteRaw(Utility.ValidateString((ObjTestataFatturaVendita.RifFattEle & "").Trim, MatchType.TagValue))

                    WRTest.WriteEndElement()

                    WRTest.WriteEndElement()
                End If

                WRTest.WriteEndElement()

                ' HashIVACalcolo sums each row's payment discount per VAT code, rounding every row
                ' to two decimals before it is added.
                Dim HashIVACalcolo As New Hashtable
                Dim HashVascpag As New Hashtable
                Dim HashVascprag As New Hashtable

                ' Header notes are read once, in Html mode; before each note is written its <BR/>
                ' markers are replaced with spaces. Nothing means the read failed and reports the
                ' header key.
                Dim ListaNoteTestata As ArrayList = RecuperaNoteTestataFatturaVendita(DBdata, DBdataTran, ObjTestataFatturaVendita.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
                If ListaNoteTestata Is Nothing Then
                    Errore = Errore + "er_RecuperaNoteTestataFatturaVendita"
                    keymsg = ObjTestataFatturaVendita.Chiave
                    Throw New Exception(Errore)
                End If

                ' Stays True until the first non-comment row has been written, which decides
                ' whether header notes follow that row or come after the loop.
                Dim primariga As Boolean = True

                For Each ObjrigaFattura As RigaFattura In Righe

                    ' Comment rows produce no element at all; every other row becomes one
                    ' DatiBeniServizi element, followed by any header notes and then its own
                    ' notes.
                    If ObjrigaFattura.TipoRiga <> TipoRigaCicloAttivo.Commento Then

                        WRTest.WriteStartElement("DatiBeniServizi")

                        ' Example: two rows with the same VAT code and discounts 1.234 and 2.345
                        ' add 1.23 and 2.35, so that code totals 3.58.
                        If ObjrigaFattura.VaScontoPagVa <> 0 Then
                            If HashIVACalcolo.ContainsKey(ObjrigaFattura.CodiceIva) Then
                                HashIVACalcolo.Item(ObjrigaFattura.CodiceIva) = HashIVACalcolo.Item(ObjrigaFattura.CodiceIva) + Math.Round(ObjrigaFattura.VaScontoPagVa, 2, MidpointRounding.AwayFromZero)
                            Else
                                HashIVACalcolo.Add(ObjrigaFattura.CodiceIva, Math.Round(ObjrigaFattura.VaScontoPagVa, 2, MidpointRounding.AwayFromZero))
                            End If
                        End If

                        WRTest.WriteStartElement("Descrizione")
                        ' The product description is written trimmed and in full; only notes are
                        ' split into rows of limited length.
                        WRTest.WriteRaw(Utility.ValidateString((ObjrigaFattura.DescrizioneProdotto.Trim()), MatchType.TagValue))
                        WRTest.WriteEndElement()

                        WRTest.WriteStartElement("Importo")
                        ' With InvertiImportoImposta the row amount goes into Imposta at two
                        ' decimals and Importo is 0.00; otherwise Importo uses the configured
                        ' precision and DatiIVA holds the rate. E.g. VaTotVa 12.3456789 with six
                        ' decimals gives Importo 12.345679, while the inverted case gives Imposta
                        ' 12.35.
                        If ObjCausaleVen.InvertiImportoImposta Then
                            WRTest.WriteRaw("0.00")
                        Else
                            WRTest.WriteRaw((CStr(Math.Round(ObjrigaFattura.VaTotVa, DecimaliUM, MidpointRounding.AwayFromZero)) & "").Replace(",", "."))
                        End If

                        WRTest.WriteEndElement()

                        ' The VAT group comes from the table obtained at the start; a group
                        ' without a code raises er_AssoggettamentoFiscale with the row's VAT code.
                        ObjAssoggetamentoFiscale = HashGruppiIva.Item(ObjrigaFattura.CodiceIva)
                        If (ObjAssoggetamentoFiscale.Codice Is Nothing OrElse ObjAssoggetamentoFiscale.Codice.Trim = "") Then
                            Errore = Errore + "er_AssoggettamentoFiscale"
                            ParametroErrore = ObjrigaFattura.CodiceIva
                            Throw New Exception(Errore)
                        End If

                        WRTest.WriteStartElement("DatiIVA")

                        If ObjCausaleVen.InvertiImportoImposta Then
                            WRTest.WriteStartElement("Imposta")
                            WRTest.WriteRaw((CStr(Math.Round(ObjrigaFattura.VaTotVa, 2, MidpointRounding.AwayFromZero)) & "").Replace(",", "."))
                            WRTest.WriteEndElement()
                        Else
                            WRTest.WriteStartElement("Aliquota")
                            WRTest.WriteRaw((CStr(Math.Round(ObjAssoggetamentoFiscale.Aliquota, 2, MidpointRounding.AwayFromZero)) & "").Replace(",", "."))
                            WRTest.WriteEndElement()
                        End If

                        'Chiudo sezione dati IVA
                        WRTest.WriteEndElement()

                        If Not ObjCausaleVen.InvertiImportoImposta Then
                            ' These checks and the Natura and RiferimentoNormativo elements apply
                            ' only when amounts are not inverted. A zero rate needs a nature code,
                            ' and for a San Marino customer that code must be N3.3, compared after
                            ' uppercasing.
                            If ObjAssoggetamentoFiscale.Aliquota = 0 AndAlso (ObjAssoggetamentoFiscale.CodNatura & "").Trim = "" Then
                                Errore = Errore + "er_CodiceNatura"
                                ParametroErrore = ObjAssoggetamentoFiscale.Codice
                                Throw New Exception(Errore)
                            End If

                            If SanMarino = True AndAlso ObjAssoggetamentoFiscale.Aliquota = 0 AndAlso (ObjAssoggetamentoFiscale.CodNatura & "").ToUpper.Trim <> "N3.3" Then
                                Errore = Errore + "er_NaturaErrata_SanMarino"
                                ParametroErrore = ObjAssoggetamentoFiscale.Codice
                                Throw New Exception(Errore)
                            End If

                            ' A zero-rate row gets Natura from the nature table, loading and
                            ' caching a code the table lacks. RiferimentoNormativo carries the VAT
                            ' group description whenever a nature code and a description exist,
                            ' even when the rate is not zero. Both are written after DatiIVA
                            ' closes, as siblings inside DatiBeniServizi.
                            If (ObjAssoggetamentoFiscale.CodNatura & "").Trim <> "" AndAlso ObjAssoggetamentoFiscale.Aliquota = 0 Then
                                If HashNaturaIva.ContainsKey((ObjAssoggetamentoFiscale.CodNatura & "").Trim) Then
                                    ObjNaturaIva = HashNaturaIva.Item((ObjAssoggetamentoFiscale.CodNatura & "").Trim)
                                Else
                                    ObjNaturaIva = ObjAnagrafiche.RecuperaNaturaIva(DBdataRead, (ObjAssoggetamentoFiscale.CodNatura & "").Trim)
                                    If CStr(ObjNaturaIva.Codice & "").Trim = "" Then
                                        Errore = Errore + "er_RecuperaNaturaIva"
                                        ParametroErrore = ObjAssoggetamentoFiscale.CodNatura
                                        Throw New Exception(Errore)
                                    End If

                                    HashNaturaIva.Add((ObjAssoggetamentoFiscale.CodNatura & "").Trim, ObjNaturaIva)
                                End If

                                'Sezione Natura
                                WRTest.WriteStartElement("Natura")
                                WRTest.WriteRaw(Utility.ValidateString((ObjNaturaIva.Codice & "").Trim, MatchType.TagValue))
                                WRTest.WriteEndElement()
                            End If

                            If (ObjAssoggetamentoFiscale.CodNatura & "").Trim <> "" AndAlso (ObjAssoggetamentoFiscale.Descrizione & "").Trim <> "" Then
                                WRTest.WriteStartElement("RiferimentoNormativo")
                                WRTest.WriteRaw(Utility.ValidateString((ObjAssoggetamentoFiscale.Descrizione & "").Trim, MatchType.TagValue))
                                WRTest.WriteEndElement()
                            End If
                        End If

                        ' Header notes positioned TESTATA, except the TariffaDoganale and
                        ' Commerciale types, are written once. They go out right after the
                        ' first non-comment row's DatiBeniServizi element is closed. If every
                        ' row is a comment, the same notes are written after
                        ' the loop instead, so they appear exactly once either way.
                        WRTest.WriteEndElement()

                        If primariga Then

                            For Each notatestata As FunzioniCommenti.Nota In ListaNoteTestata

                                ' Blank notes are skipped; of the rest, only those positioned
                                ' TESTATA and not of the TariffaDoganale or Commerciale type are
                                ' written.
                                If (notatestata.pa & "").Trim = "" Then
                                    Continue For
                                End If

                                If (notatestata.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso
                                     (notatestata.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.TariffaDoganale AndAlso
                                     (notatestata.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.Commerciale Then
                                    ' <BR/> markers become spaces before ValidateString, so each
                                    ' note is handled as one line of text.
                                    notatestata.pa = Utility.ValidateString(notatestata.pa.Replace("<BR/>", " ") & "", MatchType.TagValue)

                                    ' A note within LunghezzaNotaFattSemplificata characters
                                    ' becomes a single description-only row through the helper; a
                                    ' false result aborts with the note key.
                                    If (notatestata.pa & "").Trim.Length <= LunghezzaNotaFattSemplificata Then
                                        If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (notatestata.pa & "").Trim) Then
                                            Errore = Errore + "er_StampaNotaTestata"
                                            ParametroErrore = notatestata.Chiave
                                            Throw New Exception(Errore)
                                        End If
                                    ElseIf (notatestata.pa & "").Trim.Length > LunghezzaNotaFattSemplificata Then
                                        Dim StringaDescrizione As String = ""
                                        Dim PosStringa As Integer = 0
                                        ' A longer note is passed through AddSpaces with the
                                        ' limit, whole when it has no space or word by word with
                                        ' the limit minus one, and the result is split on spaces.
                                        ' Words are then packed greedily: each joins the current
                                        ' chunk with one space while the total stays within the
                                        ' limit, otherwise the chunk is written as a row and the
                                        ' word starts the next. E.g. with a limit of 10 and words
                                        ' aa, bbb, cccc and dd, the rows are "aa bbb" then "cccc
                                        ' dd".
                                        If (notatestata.pa & "").Trim.IndexOf(" ") = -1 Then
                                            notatestata.pa = AddSpaces((notatestata.pa & "").Trim, 0, LunghezzaNotaFattSemplificata)
                                        Else
                                            Dim StringaDescrizione2 As String = ""
                                            For Each stringa As String In (notatestata.pa & "").Trim.Split(" "c)
                                                StringaDescrizione2 = StringaDescrizione2 & AddSpaces(stringa, 0, LunghezzaNotaFattSemplificata - 1) & " "
                                            Next
                                            notatestata.pa = StringaDescrizione2
                                        End If
                                        For Each Stringa As String In (notatestata.pa & "").Trim.Split(" "c)
                                            If (StringaDescrizione & "").Trim = "" AndAlso Stringa.Length <= LunghezzaNotaFattSemplificata Then
                                                StringaDescrizione = Stringa
                                            Else
                                                PosStringa = (notatestata.pa & "").Trim.IndexOf(StringaDescrizione) + 1 + (StringaDescrizione & " " & Stringa).Length
                                                If (StringaDescrizione & " " & Stringa).Length <= LunghezzaNotaFattSemplificata Then
                                                    StringaDescrizione = StringaDescrizione & " " & Stringa
                                                ElseIf (StringaDescrizione & " " & Stringa).Length > LunghezzaNotaFattSemplificata OrElse PosStringa >= (notatestata.pa & "").Trim.Length Then
                                                    If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (StringaDescrizione & "").Trim) Then
                                                        Errore = Errore + "er_StampaNotaTestata"
                                                        ParametroErrore = notatestata.Chiave
                                                        Throw New Exception(Errore)
                                                    End If
                                                    StringaDescrizione = Stringa
                                                End If
                                            End If
                                        Next

                                        ' The chunk still pending after the loop is written as a
                                        ' final row when it is not blank.
                                        If (StringaDescrizione & "").Trim <> "" AndAlso Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (StringaDescrizione & "").Trim) Then
                                            Errore = Errore + "er_StampaNotaTestata"
                                            ParametroErrore = notatestata.Chiave
                                            Throw New Exception(Errore)
                                        End If

                                    End If

                                End If
                            Next

                        End If

                        ' Cleared after the first non-comment row, so later rows skip the
                        ' header-note block and the fallback after the loop is not used.
                        primariga = False

                        ' Row notes follow their row's DatiBeniServizi element. Blank notes are
                        ' skipped, as are notes whose RIPORTASUFATTURA field does not parse to
                        ' True; Boolean.Parse throws on text other than True or False, which ends
                        ' in the inner Catch.
                        If Not ObjrigaFattura.ListaNote Is Nothing AndAlso ObjrigaFattura.ListaNote.Count > 0 Then
                            For Each MyNota As FunzioniCommenti.Nota In ObjrigaFattura.ListaNote

                                If (MyNota.pa & "").Trim = "" Then
                                    Continue For
                                End If

                                If Not Boolean.Parse(CStr(MyNota.CampiCodice.Item("RIPORTASUFATTURA"))) Then
                                    Continue For
                                End If

                                MyNota.pa = Utility.ValidateString(MyNota.pa.Replace("<BR/>", " "), MatchType.TagValue)
                                Dim letteracivetta = ""

                                ' With a *IAS* marker, the first piece returned by
                                ' Utility.SplitToStrings is kept in letteracivetta, cut to 10
                                ' characters, and the note becomes the last piece; e.g.
                                ' "X*IAS*body" leaves "body" as the text to write.
                                If Not MyNota.pa.IndexOf("*IAS*") = -1 Then
                                    Dim stringanotina() As String = Utility.SplitToStrings(MyNota.pa, "*IAS*")

                                    If stringanotina.Count > 0 Then
                                        letteracivetta = stringanotina(0)
                                        If (letteracivetta & "").Trim.Length > 10 Then
                                            letteracivetta = (letteracivetta & "").Trim.Substring(0, 10)
                                        End If
                                        MyNota.pa = stringanotina(stringanotina.Count - 1)
                                    End If
                                End If

                                ' Row notes use the same length limit and word packing as header
                                ' notes, reporting er_StampaNotaRiga with the note key when the
                                ' helper fails.
                                If (MyNota.pa & "").Trim.Length <= LunghezzaNotaFattSemplificata Then

                                    If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (MyNota.pa & "").Trim) Then
                                        Errore = Errore + "er_StampaNotaRiga"
                                        ParametroErrore = MyNota.Chiave
                                        Throw New Exception(Errore)
                                    End If
                                ElseIf (MyNota.pa & "").Trim.Length > LunghezzaNotaFattSemplificata Then
                                    Dim StringaDescrizione As String = ""
                                    Dim PosStringa As Integer = 0
                                    If (MyNota.pa & "").Trim.IndexOf(" ") = -1 Then
                                        MyNota.pa = AddSpaces((MyNota.pa & "").Trim, 0, LunghezzaNotaFattSemplificata)

                                    Else
                                        Dim StringaDescrizione2 As String = ""
                                        For Each stringa As String In (MyNota.pa & "").Trim.Split(" "c)
                                            StringaDescrizione2 = StringaDescrizione2 & AddSpaces(stringa, 0, LunghezzaNotaFattSemplificata - 1) & " "
                                        Next
                                        MyNota.pa = StringaDescrizione2
                                    End If

                                    For Each Stringa As String In (MyNota.pa & "").Trim.Split(" "c)
                                        PosStringa = (MyNota.pa & "").Trim.IndexOf(StringaDescrizione) + 1 + (StringaDescrizione & " " & Stringa).Length
                                        If (StringaDescrizione & "").Trim = "" AndAlso Stringa.Length <= LunghezzaNotaFattSemplificata Then
                                            StringaDescrizione = Stringa
                                        Else
                                            If (StringaDescrizione & " " & Stringa).Length <= LunghezzaNotaFattSemplificata Then
                                                StringaDescrizione = StringaDescrizione & " " & Stringa
                                            ElseIf (StringaDescrizione & " " & Stringa).Length > LunghezzaNotaFattSemplificata OrElse PosStringa >= (MyNota.pa & "").Trim.Length Then
                                                If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (StringaDescrizione & "").Trim) Then
                                                    Errore = Errore + "er_StampaNotaRiga"
                                                    ParametroErrore = MyNota.Chiave
                                                    Throw New Exception(Errore)
                                                End If
                                                StringaDescrizione = Stringa
                                            End If
                                        End If
                                    Next

                                    If (StringaDescrizione & "").Trim <> "" Then
                                        If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (StringaDescrizione & "").Trim) Then
                                            Errore = Errore + "er_StampaNotaRiga"
                                            ParametroErrore = MyNota.Chiave
                                            Throw New Exception(Errore)
                                        End If
                                    End If
                                End If

                            Next

                        End If

                    End If

                Next

                If primariga Then
                    For Each notatestata As FunzioniCommenti.Nota In ListaNoteTestata
                        If (notatestata.pa & "").Trim = "" Then
                            Continue For
                        End If

                        If (notatestata.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso
                            (notatestata.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.TariffaDoganale AndAlso
                            (notatestata.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.Commerciale Then

                            notatestata.pa = Utility.ValidateString(notatestata.pa.Replace("<BR/>", " ") & "", MatchType.TagValue)

                            ' Same packing as the header notes written after the first row,
                            ' used here only when the invoice has no non-comment row.
                            If (notatestata.pa & "").Trim.Length <= LunghezzaNotaFattSemplificata Then

                                If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (notatestata.pa & "").Trim) Then
                                    Errore = Errore + "er_StampaNotaTestata"
                                    ParametroErrore = notatestata.Chiave
                                    Throw New Exception(Errore)
                                End If
                            ElseIf (notatestata.pa & "").Trim.Length > LunghezzaNotaFattSemplificata Then
                                Dim StringaDescrizione As String = ""
                                Dim PosStringa As Integer = 0
                                If (notatestata.pa & "").Trim.IndexOf(" ") = -1 Then

                                    notatestata.pa = AddSpaces((notatestata.pa & "").Trim, 0, LunghezzaNotaFattSemplificata)
                                Else
                                    Dim StringaDescrizione2 As String = ""
                                    For Each stringa As String In (notatestata.pa & "").Trim.Split(" "c)

                                        StringaDescrizione2 = StringaDescrizione2 & AddSpaces(stringa, 0, LunghezzaNotaFattSemplificata - 1) & " "
                                    Next

                                    notatestata.pa = StringaDescrizione2
                                End If

                                For Each Stringa As String In (notatestata.pa & "").Trim.Split(" "c)
                                    If (StringaDescrizione & "").Trim = "" AndAlso Stringa.Length <= LunghezzaNotaFattSemplificata Then
                                        StringaDescrizione = Stringa
                                    Else
                                        PosStringa = (notatestata.pa & "").Trim.IndexOf(StringaDescrizione) + 1 + (StringaDescrizione & " " & Stringa).Length
                                        If (StringaDescrizione & " " & Stringa).Length <= LunghezzaNotaFattSemplificata Then
                                            StringaDescrizione = StringaDescrizione & " " & Stringa
                                        ElseIf (StringaDescrizione & " " & Stringa).Length > LunghezzaNotaFattSemplificata OrElse PosStringa >= (notatestata.pa & "").Trim.Length Then
                                            If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (StringaDescrizione & "").Trim) Then
                                                Errore = Errore + "er_StampaNotaTestata"
                                                ParametroErrore = notatestata.Chiave
                                                Throw New Exception(Errore)
                                            End If
                                            StringaDescrizione = Stringa
                                        End If
                                    End If
                                Next

                                If (StringaDescrizione & "").Trim <> "" Then
                                    If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (StringaDescrizione & "").Trim) Then
                                        Errore = Errore + "er_StampaNotaTestata"
                                        ParametroErrore = notatestata.Chiave
                                        Throw New Exception(Errore)
                                    End If
                                End If

                            End If

                        End If
                    Next
                End If


                'INIZIO STAMPA NOTE DEL FONDO RIGA
                For Each notatestata As FunzioniCommenti.Nota In ListaNoteTestata
                    ' Footer notes come after all rows and any header notes: only notes positioned
                    ' FONDO and not of the TariffaDoganale or Commerciale type, packed with the
                    ' same limit and reported as er_StampaNotaFondo.
                    If (notatestata.pa & "").Trim = "" Then
                        Continue For
                    End If

                    If (notatestata.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso
                        (notatestata.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.TariffaDoganale AndAlso
                        (notatestata.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.Commerciale Then
                        notatestata.pa = Utility.ValidateString(notatestata.pa.Replace("<BR/>", " ") & "", MatchType.TagValue)
                        If (notatestata.pa & "").Trim.Length <= LunghezzaNotaFattSemplificata Then
                            If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (notatestata.pa & "").Trim) Then
                                Errore = Errore + "er_StampaNotaFondo"
                                ParametroErrore = notatestata.Chiave
                                Throw New Exception(Errore)
                            End If
                        ElseIf (notatestata.pa & "").Trim.Length > LunghezzaNotaFattSemplificata Then
                            Dim StringaDescrizione As String = ""
                            Dim PosStringa As Integer = 0
                            If (notatestata.pa & "").Trim.IndexOf(" ") = -1 Then
                                notatestata.pa = AddSpaces((notatestata.pa & "").Trim, 0, LunghezzaNotaFattSemplificata)
                            Else
                                Dim StringaDescrizione2 As String = ""
                                For Each stringa As String In (notatestata.pa & "").Trim.Split(" "c)
                                    StringaDescrizione2 = StringaDescrizione2 & AddSpaces(stringa, 0, LunghezzaNotaFattSemplificata - 1) & " "
                                Next

                                notatestata.pa = StringaDescrizione2
                            End If

                            For Each Stringa As String In (notatestata.pa & "").Trim.Split(" "c)
                                If (StringaDescrizione & "").Trim = "" AndAlso Stringa.Length <= LunghezzaNotaFattSemplificata Then
                                    StringaDescrizione = Stringa
                                Else
                                    PosStringa = (notatestata.pa & "").Trim.IndexOf(StringaDescrizione) + 1 + (StringaDescrizione & " " & Stringa).Length
                                    If (StringaDescrizione & " " & Stringa).Length <= LunghezzaNotaFattSemplificata Then
                                        StringaDescrizione = StringaDescrizione & " " & Stringa
                                    ElseIf (StringaDescrizione & " " & Stringa).Length > LunghezzaNotaFattSemplificata OrElse PosStringa >= (notatestata.pa & "").Trim.Length Then
                                        If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (StringaDescrizione & "").Trim) Then
                                            Errore = Errore + "er_StampaNotaFondo"
                                            ParametroErrore = notatestata.Chiave
                                            Throw New Exception(Errore)
                                        End If
                                        StringaDescrizione = Stringa
                                    End If
                                End If
                            Next

                            If (StringaDescrizione & "").Trim <> "" Then
                                If Not GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(WRTest, (StringaDescrizione & "").Trim) Then
                                    Errore = Errore + "er_StampaNotaFondo"
                                    ParametroErrore = notatestata.Chiave
                                    Throw New Exception(Errore)
                                End If
                            End If
                        End If

                    End If
                Next
                'FINE STAMPA NOTE DEL FONDO


                WRTest.WriteEndElement()
                ' The preceding end closes FatturaElettronicaBody and this one closes the root
                ' element.
                WRTest.WriteEndElement()

                ' The writer is flushed and closed before the counter is committed, so the
                ' progressive advances only for a completely written file.
                WRTest.Flush()

                WRTest.Close()

                ' Commits LastPosition on the caller's transaction; a failure here still reaches
                ' the inner Catch, which unlocks the counter.
                If Not Utility.SetNextNumber(DBdata, DBdataTran, "PROGINVIO_FATTELE", LastPosition, Login.Azienda, -1, "") Then Throw New Exception("er_Utility.SetNextNumber_PROGINVIO_FATTELE")

                ' Hashtable.Add throws on a key already present, so passing the same invoice key
                ' twice with one Indirizzo table fails here, after the counter was set.
                Indirizzo.Add(ObjTestataFatturaVendita.Chiave, nomeFile & ";" & PathFile)

            Catch ex As Exception

                ' For users other than IMPORT, an invoice still in the InCoda state is reset
                ' through ModificaFatturaInCodaInvio on the read connection, outside the caller's
                ' transaction; if that fails, the new exception skips the rest of this Catch and
                ' ends in Aborted.
                If (Login.Utente & "").ToUpper <> "IMPORT" AndAlso ObjTestataFatturaVendita.StatoFattElettronica = StatoFatturazioneElettronica.InCoda Then
                    If Not ModificaFatturaInCodaInvio(DBdataRead, ObjTestataFatturaVendita.Chiave, False, Errore, ParametroErrore) Then Throw New Exception("er_ModificaFatturaInCodaInvio_NoTransaction" & "_" & ObjTestataFatturaVendita.Chiave)
                End If

                ' The counter is unlocked before the error is classified; a failed unlock also
                ' ends in Aborted.
                If Not Utility.UnlockCounter(DBdata, DBdataTran, "PROGINVIO_FATTELE", -1, "", True) Then Throw New Exception("er_Utility.UnlockCounter PROGINVIO_FATTELE")
                errore_restriction = ex

                ' A failure that left an Errore key is logged as the key, a dash and
                ' ParametroErrore, with keymsg in brackets; e.g. ParametroErrore C001 and keymsg
                ' 17 give "key - C001 (codice specifico: 17)". Error is then returned; when
                ' neither value is set nothing is logged. A failure with no key is rethrown and
                ' logged by the outer Catch.
                If Not Errore = "" Then
                    Dim MessaggioLog As String = ParametroErrore

                    If Not keymsg = "" Then MessaggioLog = MessaggioLog & " (codice specifico: " & keymsg & ")"

                    If Not MessaggioLog = "" Then Utility.LogRecord("GeneraDocumentoFatturazioneElettronica_Ordinaria", Errore & " - " & MessaggioLog, TelnoVan.TelnoVan.LogLevel.Error, "PWNET")

                    ' vado nell'errore
                    Return stResult.Error
                Else
                    Throw ex
                End If
            End Try

            ' The dedicated connection is closed on the path that reaches this line; Finally
            ' closes it again only if it is still open.
            DBData_Import.Close()

            Return stResult.Succeeded
        Catch ex As Exception
            ' Any exception not turned into Error, including early validation failures and
            ' failures during recovery, is logged with the user and returns Aborted.
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Aborted
        Finally
            ' Finally runs on every path, including the return from the inner Catch, so the
            ' dedicated connection and the writer are released even when generation stops midway.
            If Not DBData_Import.State = System.Data.ConnectionState.Closed Then
                DBData_Import.Close()
            End If

            If Not WRTest Is Nothing AndAlso Not WRTest.WriteState = WriteState.Closed Then
                WRTest.Close()
            End If
        End Try
    End Function

End Class
