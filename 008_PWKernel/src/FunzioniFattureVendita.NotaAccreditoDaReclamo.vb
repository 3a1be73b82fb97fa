' Builds a sales credit note from one or more customer complaints and returns the new invoice
' header key, or -1 after logging any failure. It checks the sales reason and the customers, then
' loads the complaints and numbers the document. It creates and rereads the header, then adds one
' product row per complaint. Each row is priced from the linked order row when there is one,
' otherwise from the current price list. Each complaint is linked to the note and closed, and
' expense rows from its order may be added. All writes go through the passed connection and
' transaction, which are never committed or rolled back here, and the header update, VAT exemption
' recalculation and number counter run only after every row exists.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan
Imports System.Web

Partial Public Class FunzioniFattureVendita

#Region " NOTA DI ACCREDITO DA RECLAMO "

    ''' <summary>
    ''' Entry point for the credit note flow. It returns the header key (&gt; 0) on success and -1
    ''' when any step throws, because the single Catch turns every error, including the "er_" coded
    ''' ones raised below, into a logged -1. NumeroFattura is used as given unless PreFattura is
    ''' set, and the header is always created with the main KReclamo plus any extra keys in
    ''' ListaKReclami.
    ''' </summary>
    Public Function CreaNotaAccreditoDaReclamo(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByRef dbDataRead As OdbcConnection, _
                                               ByVal KReclamo As Integer, _
                                               ByVal NumeroFattura As String, _
                                               ByVal DataFattura As Integer, _
                                               ByVal codIntestatario As String, _
                                               ByVal codClieFat As String, _
                                               ByVal IndirizzoClieFatt As Integer, _
                                               ByVal rifClieSped As String, _
                                               ByVal IndirizzoClieSped As Integer, _
                                               ByVal CodiceCausaleVendita As String, _
                                               ByVal ModalitaPagamento As String, _
                                               ByVal Valuta As String, _
                                               ByVal AspettoEsterioreDeiBeni1 As String, _
                                               ByVal AspettoEsterioreDeiBeni2 As String, _
                                               ByVal ModalitaConsegna As String, _
                                               ByVal ModalitaSpedizione As String, _
                                               ByVal Vettore As String, _
                                               ByVal Vettore2 As String, _
                                               ByVal EsenzioneIva As Integer, _
                                               ByVal ContattoRifFatturazione As Integer, _
                                               ByVal ContattoRifSpedizione As Integer, _
                                               ByVal BancaAppoggio As String, _
                                               ByVal OrigineMerce As String, _
                                               ByVal ScontoPagamento As Decimal, _
                                               ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, _
                                               ByVal ContattoRifIntestatario As Integer, _
                                               ByVal IndirizzoIntestatario As Integer, _
                                               ByVal BancaCliente As String, _
                                               ByVal InserisciNoteElemento As Boolean, _
                                               ByVal RicalcolaEsenzioneIVA As Boolean, _
                                               ByVal DataDecorrenzaPag As Integer, _
                                               ByVal ComportamentoKitMellalia As Boolean, _
                                               ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, _
                                               ByVal PreFattura As Boolean, _
                                               ByVal Raggruppa As FunzioniFattureVendita.RaggrupaRighe, _
                                               ByVal Origine As String, _
                                               ByVal RiferimentiFatture As String, _
                                               ByVal RiferimentiDDT As String, _
                                               ByVal DataDDTRiferimento As Integer, _
                                               ByVal MotivazioneDoc As String, _
                                               ByVal Cambio As Decimal, _
                                               ByVal RifFattEle As String, _
                                               ByVal ListaKReclami As String, _
                                               ByVal FattDaEmettere As Boolean, _
                                               ByVal DataFattDaEmettere As Integer) As Integer

        ' Every validation below signals failure by throwing, so the first failing step stops the
        ' whole flow and lands in the Catch.
        Try

            ' Helper objects share the current Login, and each is used only inside this call.
            Dim FunProd As New FunzioniProdotti(Login)
            Dim FunElem As New FunzioniElementi(Login)
            Dim FunListini As New FunzioniListini(Login)
            Dim FunzReclami As New FunzioniReclami(Login, Nothing)
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim FunzGenerali As New FunzioniAnagrafiche(Login)
            Dim FunzDDTVen As New FunzioniDDTVendita(Login)
            Dim FunzOrdVen As New FunzioniOrdiniVendita(Login)

            ' Application parameters for complaint handling. Only the RIPORTAINFORECSUFATT and
            ' RIPORTARIFDDTSURIGAFATT switches are read from it later.
            Dim ProprietaUtente As Dictionary(Of String, String) = Utility.GetParameters("GestioneReclami", "", True)

            ' Motive catalogue keyed by motive code. It is looked up with the trimmed code of each
            ' complaint, so a complaint whose motive is missing from it raises an exception and
            ' the method returns -1.
            Dim ListaMotivazioni As Dictionary(Of String, FunzioniReclami.Motivo) = FunzReclami.RecuperaListaMotiviReclami(dbDataRead, False)

            ' Reused later as the filter list passed to GetCodeValue when resolving motive
            ' descriptions.
            Dim listaMagazzini As StringCollection = Nothing

            '1. Recuperiamo la causale di vendita

            Dim objCausale As FunzioniAnagrafiche.CausaleVendita = FunzGenerali.RecuperaCausaleVendita(dbDataRead, CodiceCausaleVendita)
            ' A blank or missing code means the sales reason was not found, and nothing has been
            ' written yet at this point.
            If (objCausale.Codice Is Nothing OrElse objCausale.Codice.Trim = "") Then
                Throw New Exception("er_CausaleVendita")
            End If

            '2. Recupero dell'oggetto cliente Intestatario

            Dim objIntestatarioOriginale As FunzioniElementi.AnagraficaElementi = FunElem.PrelevaAnagraficaElementi(dbDataRead, codIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' The header customer must exist, since its language, price list and account data
            ' drive the rest of the flow.
            If (objIntestatarioOriginale.Codice Is Nothing OrElse objIntestatarioOriginale.Codice.Trim = "") Then
                Throw New Exception("er_ObjClienteint_" & codIntestatario)
            End If

            ' Stays empty unless the customer has financial attributes (code > 0) with a non-blank
            ' price list. The result is passed to the price-list lookup for complaints without an
            ' order row.
            Dim ListinoVenditaInting As String = ""

            If objIntestatarioOriginale.AttributiFinanziari.Codice > 0 AndAlso _
               (Not objIntestatarioOriginale.AttributiFinanziari.ListinoVendita Is Nothing AndAlso _
                    objIntestatarioOriginale.AttributiFinanziari.ListinoVendita.Trim <> "") Then
                ListinoVenditaInting = objIntestatarioOriginale.AttributiFinanziari.ListinoVendita
            End If

            '3. Recuperiamo l'oggetto cliente di FAtturazione

            Dim ObjClienteFatturazione As FunzioniElementi.AnagraficaElementi = objIntestatarioOriginale

            ' When the billing code equals the header customer code, the already loaded object is
            ' reused instead of being read again.
            If codClieFat <> codIntestatario Then
                ObjClienteFatturazione = FunElem.PrelevaAnagraficaElementi(dbDataRead, codClieFat, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (ObjClienteFatturazione.Codice Is Nothing OrElse ObjClienteFatturazione.Codice.Trim = "") Then
                    Throw New Exception("er_objClieFatt_" & codClieFat)
                End If
            End If

            ' Only Nothing is rejected, so an empty string is accepted and is later written on
            ' each product row.
            Dim MegaConsFatt As String = FunElem.RecuperaMegaConsorzio(dbDataRead, ObjClienteFatturazione)
            If (MegaConsFatt Is Nothing) Then
                Throw New Exception("er_RecuperaMegaConsorzio_" & ObjClienteFatturazione.Codice)
            End If

            '4. Se previsto preleviamo l'oggetto cliente spedizione

            Dim codClieSped As String = ""
            ' Only a single code is taken as the shipping customer. For "C1" the code is C1, while
            ' for "C1,C2" codClieSped stays empty and shipping falls back to the billing customer.
            If (Not rifClieSped Is Nothing AndAlso rifClieSped.Trim <> "") AndAlso _
               rifClieSped.Trim().Split(",").Count = 1 Then
                codClieSped = rifClieSped.Trim().Split(",")(0)
            End If
            Dim ObjClienteSpedizione As FunzioniElementi.AnagraficaElementi = ObjClienteFatturazione
            ' A separate shipping record is read only when it differs from the billing customer.
            ' It supplies the product description, the price-list keys and the area manager.
            If (codClieSped <> "" AndAlso codClieSped <> codClieFat) Then
                ObjClienteSpedizione = FunElem.PrelevaAnagraficaElementi(dbDataRead, codClieSped, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (ObjClienteSpedizione.Codice Is Nothing OrElse ObjClienteSpedizione.Codice.Trim = "") Then
                    Throw New Exception("er_objClieSped_" & codClieSped)
                End If
            End If

            ' Labels such as "reclamo" and "del" come from the dictionary in the header customer's
            ' language, and each use below falls back to the Italian word when the key is absent.
            Dim PropUtente As Dictionary(Of String, String) = Utility.GetDictionary(objIntestatarioOriginale.Lingua.ToLower, Login.RootPath & "\PWNET\Applications\GestioneReclami\Dictionary", "application")
            If (PropUtente Is Nothing) Then
                Throw New Exception("er_GetDictionary_" & objIntestatarioOriginale.Lingua.ToLower)
            End If

            ' Account data for the header customer, derived from its code before any document is
            ' written.
            Dim ContoClienteTestata As String = CalcolaContoClienteTestataFattura(dbDataRead, codIntestatario)
            ' Warehouse for every product row. It stays empty unless the main complaint points to
            ' a DDT.
            Dim MagazzinoTestataFattura As String = ""

            ' Order keys whose expense rows were already copied, so an order shared by several
            ' complaints contributes them once.
            Dim ListaKOrdini As New ArrayList
            Dim MotivoCorrente As New FunzioniReclami.Motivo

            Dim DictReclami As New Dictionary(Of Integer, FunzioniReclami.Reclamo)

            ' The main complaint is read through the transactional connection. A key <= 0 means it
            ' was not found.
            Dim ReclamoCorrente As FunzioniReclami.Reclamo = FunzReclami.RecuperaReclamo(DBdata, DBdataTran, KReclamo)
            If (ReclamoCorrente.Chiave <= 0) Then
                Throw New Exception("er_RecuperaReclamo_" & KReclamo)
            End If
            ' Keying by complaint key lets the extra list below skip the main complaint and any
            ' repeats.
            DictReclami.Add(ReclamoCorrente.Chiave, ReclamoCorrente)

            Dim objTestataDDT As FunzioniDDTVendita.TestataDDTVendita = Nothing
            ' Only the main complaint's DDT sets the warehouse, and extra complaints do not change
            ' it.
            If (ReclamoCorrente.ChiaveDDT > 0) Then
                objTestataDDT = FunzDDTVen.RecuperaTestataDDTVendita(dbDataRead, ReclamoCorrente.ChiaveDDT)
                If (objTestataDDT.Chiave <= 0) Then
                    Throw New Exception("er_RecuperaTestataDDTVendita_" & ReclamoCorrente.ChiaveDDT)
                End If
                MagazzinoTestataFattura = objTestataDDT.Magazzino
            End If

            ' Extra keys are comma-separated, and each piece is converted to Integer, so a
            ' non-numeric piece throws. With KReclamo 12 and "12,15,12", only 15 is added.
            If (Not ListaKReclami Is Nothing AndAlso Not ListaKReclami.Trim = "") Then
                For Each objKreclamo As Integer In ListaKReclami.Split(",")
                    If (Not DictReclami.ContainsKey(objKreclamo)) Then
                        ReclamoCorrente = FunzReclami.RecuperaReclamo(DBdata, DBdataTran, objKreclamo)
                        If (ReclamoCorrente.Chiave <= 0) Then
                            Throw New Exception("er_RecuperaReclamo_" & objKreclamo)
                        End If
                        DictReclami.Add(ReclamoCorrente.Chiave, ReclamoCorrente)
                    End If
                Next
            End If

            ' The document type code selects numbering: FATVEN for an invoice, PREFAT for a
            ' pro-forma.
            Dim codiceisc As String = "FATVEN"

            If (PreFattura) Then
                codiceisc = "PREFAT"
            End If

            ' Takes the first value of the returned collection as the numbering configuration. It
            ' is reused at the end to advance the counter.
            Dim confNum As ArrayList = CType(FunzioniPW.recuperaConfNumDocDaCausale(DBdata, DBdataTran, codiceisc, FunzioniAnagrafiche.TipoCausale.Vendita, objCausale.TipoCausale, objCausale.Codice).Values(0), ArrayList)

            If (confNum.Count <= 0) Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_" & codiceisc)
            End If

            ' For a pro-forma, the number is computed here from the numbering configuration and
            ' the invoice date, replacing the value passed in.
            If (PreFattura) Then
                NumeroFattura = FunzioniPW.calcolaNumDoc(DBdata, DBdataTran, codiceisc, FunzioniAnagrafiche.TipoCausale.Vendita, objCausale.TipoCausale, objCausale.Codice, DataFattura, "", 0, "", "", confNum, True, False)
            End If

            ' Writes the header with the caller's data and the checked sales reason code. The
            ' returned key is checked next.
            Dim KTestataFatturaVendita As Integer = CreaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, NumeroFattura, DataFattura, codIntestatario, codClieFat, _
                                                                              IndirizzoClieFatt, rifClieSped, IndirizzoClieSped, _
                                                                              objCausale.Codice, ModalitaPagamento, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, _
                                                                              ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, EsenzioneIva, _
                                                                              ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, _
                                                                              ScontoPagamento, tipoScontoPag, ContattoRifIntestatario, IndirizzoIntestatario, _
                                                                              BancaCliente, True, False, DataDecorrenzaPag, PreFattura, Raggruppa, Origine, RiferimentiFatture, RiferimentiDDT, _
                                                                              DataDDTRiferimento, MotivazioneDoc, Cambio, False, RifFattEle, FattDaEmettere, DataFattDaEmettere)

            If KTestataFatturaVendita <= 0 Then
                Throw New Exception("er_CreaTestataFatturaVendita_" & NumeroFattura)
            End If

            ' The header is reread so that rows use its stored number, date, reason, customers and
            ' currency rather than the raw arguments.
            Dim objTestataFattura As FunzioniFattureVendita.TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, KTestataFatturaVendita)
            If (objTestataFattura.Chiave <= 0) Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & KTestataFatturaVendita)
            End If

            Dim RiportaInfoRec As Boolean
            ' Boolean.Parse accepts only True or False, in any casing. Any other non-blank value
            ' throws, and the method returns -1.
            If (ProprietaUtente.ContainsKey("RIPORTAINFORECSUFATT") AndAlso ProprietaUtente("RIPORTAINFORECSUFATT") IsNot Nothing AndAlso
                 ProprietaUtente("RIPORTAINFORECSUFATT").Trim <> "") Then
                RiportaInfoRec = Boolean.Parse(ProprietaUtente("RIPORTAINFORECSUFATT"))
            Else
                RiportaInfoRec = False
            End If

            ' When enabled, one note lists every complaint with its number, date and optional
            ' motive description, each ending in an HTML line break.
            If (RiportaInfoRec) Then

                Dim DescrizioneReclamo As String = ""


                For Each ReclamoMultiCorrente In DictReclami.Values
                    DescrizioneReclamo &= If(PropUtente.ContainsKey("reclamo"), PropUtente("reclamo"), "reclamo")
                    DescrizioneReclamo &= " N." & ReclamoMultiCorrente.NumeroReclamo
                    DescrizioneReclamo &= " " & If(PropUtente.ContainsKey("del"), PropUtente("del"), "del")

                    ' The complaint date is an eight-digit yyyyMMdd integer and is shown as
                    ' dd/MM/yyyy.
                    DescrizioneReclamo &= " " & Date.ParseExact(CStr(ReclamoMultiCorrente.DataReclamo), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")

                    listaMagazzini = New StringCollection()
                    ' Restricts the motive description lookup to rows with no language or the
                    ' user's language. Single quotes are doubled because the value is embedded in
                    ' a quoted SQL literal, and a null user language becomes an empty string.
                    listaMagazzini.Add("(LINGUA IS NULL OR LINGUA ='" & If(Login.Lingua, "").Replace("'", "''") & "')")

                    ' VB treats Nothing as equal to "", so a complaint with no motive gets no
                    ' description suffix.
                    If (ReclamoMultiCorrente.Motivo <> "") Then
                        DescrizioneReclamo &= " : " & Utility.GetCodeValue(dbDataRead, "vl_reclami_motivi_desc", ReclamoMultiCorrente.Motivo, "CODICE", "DESCRIZIONE", True, listaMagazzini, "", -1)
                    End If

                    DescrizioneReclamo &= "<br>"
                Next

                ' The complaint summary is stored as a user note at the bottom ("FONDO") of the
                ' header.
                If (Not InserisciNotaTestataFatturaVendita(DBdata, DBdataTran, objTestataFattura.Chiave, DescrizioneReclamo, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.Utente, 0, Login.Utente)) Then
                    Throw New Exception("er_InserisciNotaTestataFatturaVenditaReclamo")
                End If
            End If

            ' Per-row working values. They are declared once and reset at the start of every
            ' complaint below.
            Dim ContoRaggruppamento As String = ""
            Dim ContoCliente As String = ""
            Dim ContoSpesa As String = ""
            Dim CausaleAnalitica As String = ""
            Dim ValoreOPDestinazione As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato
            Dim ProdottoCorrente As New FunzioniProdotti.Prodotto
            Dim DescrProdotto As String = ""
            Dim PrezzoRiga As Decimal = 0
            Dim Sconto1Riga As Decimal = 0
            Dim Sconto2Riga As Decimal = 0
            Dim Sconto3Riga As Decimal = 0
            Dim Sconto4Riga As Decimal = 0
            Dim Sconto5Riga As Decimal = 0
            Dim Sconto6Riga As Decimal = 0
            Dim Sconto7Riga As Decimal = 0
            Dim Sconto8Riga As Decimal = 0
            Dim Sconto9Riga As Decimal = 0
            Dim ScontoNCRiga As Decimal = 0
            Dim objScaglione As FunzioniListini.Scaglione = Nothing
            Dim objListino As FunzioniListini.ListinoDettagliato = Nothing
            Dim objassoggettamentoFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
            Dim Capozona As String = ""
            Dim ProvvCapo As Decimal = 0
            Dim Agente As String = ""
            Dim ProvvAgente As Decimal = 0
            Dim Negozio As String = ""
            Dim ProvvNegozio As Decimal = 0
            Dim Consorzio As String = ""
            Dim Associazione As String = ""
            Dim AreaManager As String = ""
            Dim qtaReclamataFinale As Decimal = 0

            ' Collects the DDT and order reference pairs already written, so the references note
            ' lists each pair once.
            Dim listaDocumenti As ArrayList = New ArrayList()
            Dim listaRiferimentiFinale As String = ""

            For Each objReclamoCorrente In DictReclami.Values

                ' A missing motive is looked up as an empty code.
                MotivoCorrente = ListaMotivazioni(If(objReclamoCorrente.Motivo, "").Trim)

                ' Quantity credited: the received quantity wins when positive. For example,
                ' claimed 10 and received 8 gives 8, while claimed 10 and received 0 gives 10.
                If (objReclamoCorrente.QtaRicevuta > 0) Then
                    qtaReclamataFinale = objReclamoCorrente.QtaRicevuta
                Else
                    qtaReclamataFinale = objReclamoCorrente.QuantitaReclamo
                End If

                ' Reset so that nothing from the previous complaint leaks into this row. For
                ' example, when no price-list step is found, price and discounts stay 0 instead of
                ' keeping the earlier complaint's values.
                ContoRaggruppamento = ""
                ContoCliente = ""
                ContoSpesa = ""
                CausaleAnalitica = ""
                ValoreOPDestinazione = FunzioniProdotti.OriginePreferenziale.NonImpostato
                ProdottoCorrente = New FunzioniProdotti.Prodotto
                DescrProdotto = ""
                PrezzoRiga = 0
                Sconto1Riga = 0
                Sconto2Riga = 0
                Sconto3Riga = 0
                Sconto4Riga = 0
                Sconto5Riga = 0
                Sconto6Riga = 0
                Sconto7Riga = 0
                Sconto8Riga = 0
                Sconto9Riga = 0
                ScontoNCRiga = 0
                objassoggettamentoFiscale = Nothing
                Capozona = ""
                ProvvCapo = 0
                Agente = ""
                ProvvAgente = 0
                Negozio = ""
                ProvvNegozio = 0
                Consorzio = ""
                Associazione = ""
                AreaManager = ""

                ' Ledger accounts for the product row come from the product, the header warehouse,
                ' the sales reason and the header customer, and are written into the three account
                ' variables reset above.
                If (Not FunzioniPW.CalcolaContiCont(dbDataRead, FunzioniAnagrafiche.TipoCausale.Vendita, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Fattura, ContoSpesa, ContoRaggruppamento, ContoCliente, objReclamoCorrente.CodiceProdotto, MagazzinoTestataFattura,
                                                 objCausale.Codice, False, False, objIntestatarioOriginale.Codice)) Then
                    Throw New Exception("er_CalcolaCOntiCOnt_" & objReclamoCorrente.Chiave)
                End If

                ' Supplies the analytic reason and preferential origin passed on to the product
                ' row.
                If (Not FunzGenerali.RecuperaMadeInOriPrefEU(dbDataRead, If(objReclamoCorrente.CodiceProdotto, "").Trim(), CausaleAnalitica, ValoreOPDestinazione)) Then
                    Throw New Exception("er_RecuperaMadeInOriPrefEU_" & If(objReclamoCorrente.CodiceProdotto, "").Trim)
                End If

                ' The complaint's product must exist, since its code, type, unit, weight and
                ' description feed the row.
                ProdottoCorrente = FunProd.PrelevaProdotto(dbDataRead, objReclamoCorrente.CodiceProdotto, False, False)
                If (ProdottoCorrente.Codice Is Nothing OrElse ProdottoCorrente.Codice.Trim = "") Then
                    Throw New Exception("er_PrelevaProdotto_" & objReclamoCorrente.CodiceProdotto)
                End If

                ' The description is resolved for the shipping customer, and "er_description" is
                ' the failure value checked next.
                DescrProdotto = FunProd.RecuperaDescrizioneProdotto(dbDataRead, ProdottoCorrente, ObjClienteSpedizione, FunzioniProdotti.TipoDesc.CicloAttivo)

                If (DescrProdotto = "er_description") Then
                    Throw New Exception("er_RecuperaDescrizioneProdotto_" & ProdottoCorrente.Codice & "_" & ObjClienteSpedizione.Codice & "_Attivo_generica")
                End If

                ' Two pricing paths. A complaint tied to an order row reuses that row's price,
                ' discounts, VAT code and commissions exactly. Otherwise the values are recomputed
                ' from the price list.
                If (objReclamoCorrente.KRigaOrdineColl > 0) Then

                    Dim objRigaOrdine As FunzioniOrdiniVendita.RigaOrdine = FunzOrdVen.RecuperaRigaOrdineVendita(dbDataRead, objReclamoCorrente.KRigaOrdineColl, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If (objRigaOrdine.Chiave <= 0) Then
                        Throw New Exception("er_RecuperaRigaOrdineVendita_" & objReclamoCorrente.KRigaOrdineColl)
                    End If

                    PrezzoRiga = objRigaOrdine.Prezzo
                    Sconto1Riga = objRigaOrdine.Sconto1
                    Sconto2Riga = objRigaOrdine.Sconto2
                    Sconto3Riga = objRigaOrdine.Sconto3
                    Sconto4Riga = objRigaOrdine.Sconto4
                    Sconto5Riga = objRigaOrdine.Sconto5
                    Sconto6Riga = objRigaOrdine.Sconto6
                    Sconto7Riga = objRigaOrdine.Sconto7
                    Sconto8Riga = objRigaOrdine.Sconto8
                    Sconto9Riga = objRigaOrdine.Sconto9
                    ScontoNCRiga = objRigaOrdine.ScontoNC

                    ' The VAT code is taken from the order row and must resolve to an existing
                    ' fiscal record.
                    objassoggettamentoFiscale = FunzGenerali.RecuperaAssoggettamentoFiscale(dbDataRead, objRigaOrdine.CodiceIva)
                    If (objassoggettamentoFiscale.Codice Is Nothing OrElse objassoggettamentoFiscale.Codice.Trim = "") Then
                        Throw New Exception("er_RecuperaAssoggettamentoIva_" & objRigaOrdine.CodiceIva)
                    End If

                    ' Commission holders and percentages, plus group and area manager codes, are
                    ' copied unchanged from the order row.
                    Capozona = objRigaOrdine.Capozona
                    ProvvCapo = objRigaOrdine.ProvvigioneCapozona
                    Agente = objRigaOrdine.Agente
                    ProvvAgente = objRigaOrdine.ProvvigioneAgente
                    Negozio = objRigaOrdine.Negozio
                    ProvvNegozio = objRigaOrdine.ProvvigioneNegozio
                    Consorzio = objRigaOrdine.Consorzio
                    Associazione = objRigaOrdine.Associazione
                    AreaManager = objRigaOrdine.AreaManager

                Else

                    ' The price-list lookup uses today's date, not the invoice date, with the
                    ' credited quantity, currency, shipping customer keys, billing customer groups
                    ' and the header customer's price list.
                    objScaglione = FunListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, ProdottoCorrente.Codice, Integer.Parse(Date.Now.ToString("yyyyMMdd")), _
                                                                  qtaReclamataFinale, Valuta, _
                                                                  ObjClienteSpedizione.Tipo, TelnoVan.TelnoVan.TipoOrdine.Fattura, _
                                                                  ObjClienteSpedizione.Codice, ObjClienteSpedizione.ClienteFatturazione, _
                                                                  ObjClienteSpedizione.CategoriaAppartenenza, ObjClienteFatturazione.Consorzio, _
                                                                  ObjClienteFatturazione.Associazione, "", False, ListinoVenditaInting, "", ProdottoCorrente.UnitaMisura, 0)

                    ' A detailed price is computed even when no step was found. Its values are
                    ' used only when the step key is positive.
                    objListino = FunListini.CalcolaListinoDettagliato(objScaglione)

                    If (objScaglione.Chiave > 0) Then
                        PrezzoRiga = objListino.Prezzo
                        Sconto1Riga = objListino.Sconto1
                        Sconto2Riga = objListino.Sconto2
                        Sconto3Riga = objListino.Sconto3
                        Sconto4Riga = objListino.Sconto4
                        Sconto5Riga = objListino.Sconto5
                        Sconto6Riga = objListino.Sconto6
                        Sconto7Riga = objListino.Sconto7
                        Sconto8Riga = objListino.Sconto8
                        Sconto9Riga = objListino.Sconto9
                        ScontoNCRiga = objListino.ScontoNC

                    End If

                    ' VAT comes from the billing customer of the shipping record, the product and
                    ' the EsenzioneIva exemption, and a blank code aborts.
                    objassoggettamentoFiscale = FunListini.RecuperaAssoggettamentoIva(dbDataRead, ObjClienteSpedizione.ClienteFatturazione, ProdottoCorrente.Codice, "", EsenzioneIva, False, FunzioniAnagrafiche.TipoCausale.Vendita)

                    If (objassoggettamentoFiscale.Codice Is Nothing OrElse objassoggettamentoFiscale.Codice.Trim = "") Then
                        Throw New Exception("er_RecuperaAssoggettamentoIva")
                    End If

                    ' Commissions are computed from the price-list step and the final price and
                    ' discounts, and are written into the commission variables.
                    If Not FunListini.CalcolaProvvigioni(DBdata, DBdataTran, objScaglione, PrezzoRiga, Sconto1Riga, Sconto2Riga, Sconto3Riga, Sconto4Riga, Sconto5Riga, Sconto6Riga, Sconto7Riga, Sconto8Riga, Sconto9Riga, ObjClienteSpedizione, ObjClienteSpedizione.AttributiFinanziari, Capozona, ProvvCapo, Agente, ProvvAgente, Negozio, ProvvNegozio) Then
                        Throw New Exception("er_CalcolaProvvigioni")
                    End If

                    ' Without an order row, group codes come from the billing customer and the
                    ' area manager from the shipping customer.
                    Consorzio = ObjClienteFatturazione.Consorzio
                    Associazione = ObjClienteFatturazione.Associazione
                    AreaManager = ObjClienteSpedizione.AreaManager

                End If

                ' Inserts the credited product row. Unit, quantity and price are passed both as
                ' the base values and as the sale-unit values, so the two always match on these
                ' rows.
                Dim KRiga As Integer = InserisciRigaFatturaVendita(dbDataRead, DBdata, DBdataTran, objTestataFattura.Chiave, objTestataFattura.NumeroFattura, objTestataFattura.DataFattura, 0, 0, 0, 0, _
                                                                     objTestataFattura.Causale, MagazzinoTestataFattura, codIntestatario, codClieFat, _
                                                                     codClieSped, Valuta, objReclamoCorrente.DataReclamo, ProdottoCorrente.TipoProdotto, _
                                                                     TelnoVan.TelnoVan.TipoRigaCicloAttivo.Fattura, ProdottoCorrente.Codice, ProdottoCorrente.UnitaMisura, _
                                                                     qtaReclamataFinale, PrezzoRiga, Sconto1Riga, Sconto2Riga, Sconto3Riga, Sconto4Riga, Sconto5Riga, Sconto6Riga, Sconto7Riga, Sconto8Riga, Sconto9Riga, _
                                                                     ScontoNCRiga, "", 0, objassoggettamentoFiscale.Codice, ProdottoCorrente.Peso, 0, _
                                                                     Capozona, ProvvCapo, Agente, ProvvAgente, Negozio, ProvvNegozio, "", False, _
                                                                     0, "", 0, False, False, False, False, _
                                                                     ComportamentoKitMellalia, InserisciDistintaBaseInTabellaDistinta, True, _
                                                                     ProdottoCorrente.Descrizione, Consorzio, Associazione, AreaManager, ScontoPagamento, tipoScontoPag, False, _
                                                                     ContoRaggruppamento, ContoCliente, ContoSpesa, Cambio, 0, MegaConsFatt, "", ProdottoCorrente.UnitaMisura, qtaReclamataFinale, PrezzoRiga, False, CausaleAnalitica, ValoreOPDestinazione, 0, True)

                If (KRiga <= 0) Then
                    Throw New Exception("er_InserisciRigaFAttura")
                End If

                ' Links the complaint to the new note, and any failure aborts the whole credit
                ' note.
                If Not FunzReclami.LegaNotaAccreditoaReclamo(DBdata, DBdataTran, objReclamoCorrente.Chiave, objTestataFattura.Chiave) Then
                    Throw New Exception("er_LegaNotaAccreditoaReclamo_Kreclamo_" & objReclamoCorrente.Chiave)
                End If

                'Riporto i riferimenti se necessario
                If (Not listaDocumenti.Contains(If(objReclamoCorrente.NumDDTColl, "").Trim & ";" & If(objReclamoCorrente.NumOrdineColl, "").Trim)) Then

                    listaRiferimentiFinale &= "Rif. "

                    ' DDT and order parts are added only when the complaint's DDT row key or order
                    ' key is positive, each with its yyyyMMdd date shown as dd/MM/yyyy.
                    If (objReclamoCorrente.ChiaveRigaDDT > 0) Then
                        listaRiferimentiFinale &= "DDT " & objReclamoCorrente.NumDDTColl
                        listaRiferimentiFinale &= " " & If(PropUtente.ContainsKey("del"), PropUtente("del"), "del")
                        listaRiferimentiFinale &= " " & Date.ParseExact(CStr(objReclamoCorrente.DataDDTColl), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   "
                    End If

                    If (objReclamoCorrente.KOrdineColl > 0) Then
                        listaRiferimentiFinale &= " Ord. " & objReclamoCorrente.NumOrdineColl
                        listaRiferimentiFinale &= " " & If(PropUtente.ContainsKey("del"), PropUtente("del"), "del")
                        listaRiferimentiFinale &= " " & Date.ParseExact(CStr(objReclamoCorrente.DataOrdineColl), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & " "
                    End If

                    listaRiferimentiFinale &= "<br>"

                    listaDocumenti.Add(If(objReclamoCorrente.NumDDTColl, "").Trim & ";" & If(objReclamoCorrente.NumOrdineColl, "").Trim)

                End If

                ' Order expense rows are copied only when the complaint has an order and its
                ' motive asks for expense items.
                If ((objReclamoCorrente.KOrdineColl > 0) AndAlso _
                    MotivoCorrente.IncludiVociSpesa) Then
                    If (Not ListaKOrdini.Contains(objReclamoCorrente.KOrdineColl)) Then
                        ' Reads only the order rows of the expense type, and a null or empty
                        ' result simply adds nothing.
                        Dim listaRigheOrdine As ArrayList = FunzOrdVen.RecuperaRigheOrdineVendita(dbDataRead, objReclamoCorrente.KOrdineColl, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, CStr(FunzioniOrdiniVendita.TipoRigaOrdine.RigaSpese), "", "", "", 0, 0)
                        If (Not listaRigheOrdine Is Nothing AndAlso
                            listaRigheOrdine.Count > 0) Then
                            For Each objRigaSpesaOrdine As FunzioniOrdiniVendita.RigaOrdine In listaRigheOrdine
                                ContoRaggruppamento = ""
                                ContoCliente = ""
                                ContoSpesa = ""
                                ' Accounts for each expense row use the row's own type and
                                ' product, with no warehouse and the header's reason.
                                If (Not FunzioniPW.CalcolaContiCont(dbDataRead, FunzioniAnagrafiche.TipoCausale.Vendita, objRigaSpesaOrdine.TipoRiga, ContoSpesa, ContoRaggruppamento, ContoCliente, objRigaSpesaOrdine.Prodotto, "", objTestataFattura.Causale, False, False, objIntestatarioOriginale.Codice)) Then
                                    Throw New Exception("er_CalcolaCOntiCOnt_" & objRigaSpesaOrdine.Chiave)
                                End If

                                ' The expense row keeps the order row's quantities, prices,
                                ' discounts, VAT code and commissions, and takes customers,
                                ' currency and delivery date from the saved header.
                                If (InserisciRigaFatturaVendita(dbDataRead, DBdata, DBdataTran, objTestataFattura.Chiave, objTestataFattura.NumeroFattura, objTestataFattura.DataFattura, 0, 0, _
                                                                0, 0, objTestataFattura.Causale, "", objTestataFattura.IntestatarioOriginale, objTestataFattura.ClienteFatturazione, objTestataFattura.RifClieSped, objTestataFattura.Valuta, objTestataFattura.DataConsegna, _
                                                                objRigaSpesaOrdine.TipoProdotto, objRigaSpesaOrdine.TipoRiga, objRigaSpesaOrdine.Prodotto, objRigaSpesaOrdine.UnitaMisura, objRigaSpesaOrdine.Quantita, objRigaSpesaOrdine.Prezzo, _
                                                                objRigaSpesaOrdine.Sconto1, objRigaSpesaOrdine.Sconto2, objRigaSpesaOrdine.Sconto3, objRigaSpesaOrdine.Sconto4, objRigaSpesaOrdine.Sconto5, objRigaSpesaOrdine.Sconto6, objRigaSpesaOrdine.Sconto7, objRigaSpesaOrdine.Sconto8, objRigaSpesaOrdine.Sconto9, _
                                                               objRigaSpesaOrdine.ScontoNC, "", 0, objRigaSpesaOrdine.CodiceIva, 0, 0, _
                                                               objRigaSpesaOrdine.Capozona, objRigaSpesaOrdine.ProvvigioneCapozona, objRigaSpesaOrdine.Agente, objRigaSpesaOrdine.ProvvigioneAgente, objRigaSpesaOrdine.Negozio, objRigaSpesaOrdine.ProvvigioneNegozio, _
                                                               "", False, objRigaSpesaOrdine.Promozione, objRigaSpesaOrdine.DistintaBase, objRigaSpesaOrdine.Coupon, objRigaSpesaOrdine.Omaggio, False, _
                                                               False, False, ComportamentoKitMellalia, InserisciDistintaBaseInTabellaDistinta, False, objRigaSpesaOrdine.DescrizioneProdotto, objRigaSpesaOrdine.Consorzio, _
                                                               objRigaSpesaOrdine.Associazione, objRigaSpesaOrdine.AreaManager, ScontoPagamento, tipoScontoPag, False, ContoRaggruppamento, ContoCliente, ContoSpesa, Cambio, 0, _
                                                               objRigaSpesaOrdine.MegaCons, objRigaSpesaOrdine.Commessa, objRigaSpesaOrdine.UMVendita, objRigaSpesaOrdine.QuantitaVendita, objRigaSpesaOrdine.PrezzoVendita, _
                                                               objRigaSpesaOrdine.EsenteConai, "", FunzioniProdotti.OriginePreferenziale.NonImpostato, 0, False) <= 0) Then
                                    Throw New Exception("er_inserisciVoceSpesaOrdine_" & objRigaSpesaOrdine.Chiave)
                                End If
                            Next
                        End If
                        ' The order is recorded even when it had no expense rows, so it is not
                        ' queried again for later complaints.
                        ListaKOrdini.Add(objReclamoCorrente.KOrdineColl)

                    End If
                End If

                ' Each complaint is closed with today's date and the current user right after its
                ' rows are written, inside the same transaction handle.
                If Not FunzReclami.ChiudiReclamo(DBdata, DBdataTran, objReclamoCorrente.Chiave, "", "", CInt(Date.Today.ToString("yyyyMMdd")), Login.Utente) Then
                    Throw New Exception("er_ChiudiReclamo_" & objReclamoCorrente.Chiave)
                End If

            Next

            ' Same parsing rule as the complaint-summary switch: a missing or blank value disables
            ' it, and a non-boolean value makes the method return -1.
            Dim RiportaInfoRecRif As Boolean
            If (ProprietaUtente.ContainsKey("RIPORTARIFDDTSURIGAFATT") AndAlso ProprietaUtente("RIPORTARIFDDTSURIGAFATT") IsNot Nothing AndAlso
                 ProprietaUtente("RIPORTARIFDDTSURIGAFATT").Trim <> "") Then
                RiportaInfoRecRif = Boolean.Parse(ProprietaUtente("RIPORTARIFDDTSURIGAFATT"))
            Else
                RiportaInfoRecRif = False
            End If

            ' The references note is written only when enabled and at least one reference line was
            ' collected.
            If (RiportaInfoRecRif AndAlso (listaRiferimentiFinale.Trim <> "")) Then
                If (Not InserisciNotaTestataFatturaVendita(DBdata, DBdataTran, objTestataFattura.Chiave, listaRiferimentiFinale, "FONDO", True, "", 0, FunzioniCommenti.TipoNota.Utente, 0, Login.Utente)) Then
                    Throw New Exception("er_InserisciNotaTestataFatturaVenditaReclamoRiferimenti")
                End If
            End If

            ' Runs once, after all product rows, expense rows and notes are in place.
            If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, objTestataFattura.Chiave, False, "creanotacdareclamo", True, True, True, True) Then
                Throw New Exception("er_AggiornaTestataFatturaVendita_" & objTestataFattura.Chiave)
            End If

            ' VAT exemption is recalculated on the completed document.
            If Not RicalcolaEsenzioneIVAFatturaVendita(DBdata, DBdataTran, objTestataFattura.Chiave, "inserimento") Then
                Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita_" & objTestataFattura.Chiave)
            End If

            ' The number counter is advanced last, using the year taken from the first four digits
            ' of the yyyyMMdd invoice date and the numbering configuration read earlier.
            If Not SettaContatoreNumeroFatturaVendita(DBdata, DBdataTran, NumeroFattura, CInt(DataFattura.ToString.Substring(0, 4)), confNum) Then
                Throw New Exception("ER_SettaContatoreNumeroFatturaVendita")
            End If

            Return objTestataFattura.Chiave

        Catch ex As Exception
            ' Every failure is logged with the current user and reported as -1. Callers must test
            ' for -1 because no exception escapes.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#End Region


End Class
