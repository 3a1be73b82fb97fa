' Builds the body of the invoice-header window from values that GeneraWindowDatiTestata has
' already resolved. It loads the holder, the billing customer and at most one source document
' (DDT, sales order, preparation, or the DDT/order behind a complaint), then fills each field by
' precedence chains: request first, then stored header, source document, reason code, registry and
' carrier. One URL string is built early from request values and client-side JavaScript
' expressions that read the rendered controls. The change handlers repost that URL with a flag
' (cambiocausale, cambiomodpag, cambiovettore, cambiatoeseiva), and the flag decides which
' defaults are applied again; the confirm button posts it with confermato=true. Any exception is
' logged, and the form is then left out of the window.
Imports System.Collections.Generic
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports System.Web.UI.WebControls
Imports PopUpRicerca.PopupRicerca
Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Called by GeneraWindowDatiTestata, which passes its original holder as CodiceIntestatario,
    ''' its shipping-reference code as CodiceClieSped, its confirmation type as FatturazioneDaElenco
    ''' and its automatic-number flag as BloccaDataFattura. DBData serves every registry and
    ''' document lookup, and DBSys is used only for the company's default bank. TestataFattura is
    ''' the stored header in edit mode; the many Chiave &gt; 0 tests treat it as stored only when
    ''' its key is positive. ObjCausale has already been checked to exist. listConfNumDoc goes
    ''' straight to the numbering HTML generator.
    ''' </summary>
    Private Sub GeneraWindowDatiTestata_Tabella(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef Window As WebWindow.WebWindow, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, _
        ByVal NumeroFattura As String, ByVal DataFattura As Integer, _
        ByVal BloccaDataFattura As Boolean, ByVal CodiceIntestatario As String, ByVal CodiceClieFatt As String, ByVal CodiceClieSped As String, ByVal CodiceCausale As String, _
        ByVal ModalitaPagamento As String, ByVal FatturazioneDaElenco As String, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, ByVal listConfNumDoc As ArrayList)
        ' Every failure below jumps to the Catch: a thrown er_ key, a registry miss, or a parse
        ' error on request text. The finished table is attached to Window only at the very end, so
        ' a failure anywhere leaves the window without the form while the caller still shows it.
        Try
            Dim ObjModPag As New FunzioniModalitaPagamento.ModalitaPagamento
            Dim ObjClientePrimario As New FunzioniElementi.AnagraficaElementi
            ' FatturaCentralizzata is set only outside edit mode, from the holder's financial
            ' attributes. In the payment-terms chain below it puts the customer's own terms ahead
            ' of any source document.
            Dim FatturaCentralizzata As Boolean = False
            ' With a blank holder code ObjClientePrimario stays an empty structure. Every later
            ' fallback that reads its attributes then finds nothing, and the address and contact
            ' lookups filter on an empty code.
            If CodiceIntestatario <> "" Then
                ObjClientePrimario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.nessuno, False, True, True, False, False)
                ' An empty Codice after the lookup means the holder has no registry record, and
                ' the whole form is abandoned.
                If If(ObjClientePrimario.Codice, "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi")
                End If
                ' Outside edit mode the holder is replaced by the element that
                ' checkFatturazioneCentralizzata returns in ObjClientefatturazione, whatever
                ' FattCentr says. From here on, CodiceIntestatario, the billing comparison below,
                ' the URL's intestatario value and every default come from the returned element. A
                ' False result aborts the form. In edit mode the stored holder is kept as it is.
                If If(Request("azione"), "").Trim <> "modificatestata" Then
                    If ObjClientePrimario.AttributiFinanziari.FattCentr = FunzioniElementi.FattCentralizzata.SI Then
                        FatturaCentralizzata = True
                    End If
                    '  'recupero l'anagrafico dell'elemento che è centralizzato
                    Dim ObjClientefatturazione As New FunzioniElementi.AnagraficaElementi
                    If FunzioniFattureVendita.checkFatturazioneCentralizzata(DBData, ObjClientePrimario, ObjClientefatturazione) = False Then
                        Throw New Exception("er_checkFatturazioneCentralizzata_" & ObjClientePrimario.Codice)
                    End If
                    CodiceIntestatario = ObjClientefatturazione.Codice
                    ObjClientePrimario = ObjClientefatturazione
                End If
            End If
            ' The billing customer's record defaults to the holder's. A second lookup happens only
            ' when CodiceClieFatt is non-blank and differs from the holder: holder C1 with
            ' cliefatt C2 loads C2, and cliefatt C1 or blank reuses C1. A code that is given but
            ' unknown aborts.
            Dim ObjClienteSecondario As FunzioniElementi.AnagraficaElementi = ObjClientePrimario
            If CodiceClieFatt = CodiceIntestatario Then
                ObjClienteSecondario = ObjClientePrimario
            ElseIf CodiceClieFatt <> "" Then
                ObjClienteSecondario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, CodiceClieFatt, FunzioniElementi.ModalitaRecuperoindirizzi.nessuno, False, True, True, False, False)
                If ObjClienteSecondario.Codice = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceClieFatt)
                End If
            End If

            '  'recupero eventuali DDT/ordiniin base all'azione particolare
            Dim ArrayRigheSelezionate As ArrayList = Nothing
            ' At most one source document is loaded per request, picked by the action below. The
            ' others stay empty structures, so the later default chains can test Chiave > 0 to
            ' learn which document supplies payment terms, carrier, delivery, banks and addresses.
            Dim ObjDdt As New FunzioniDDTVendita.TestataDDTVendita
            Dim ObjOrdine As New FunzioniOrdiniVendita.TestataOrdineVendita
            Dim ObjAllestmento As New FunzioniAllestimentiVendita.TestataAllestimentoVendita
            If If(Request("azione"), "") = "trasformarighefatturaintransito" Then
                ' Transit rows are fetched for the current holder. The reason code filters them
                ' unless NONFILTRAREPERCAUSALEVENDITA parses as True, and then every reason is
                ' accepted. Boolean.Parse throws on text other than True or False, and that is
                ' logged like any other failure.
                If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) = True Then
                    'non filtro per causale
                    ArrayRigheSelezionate = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransito(DBData, CodiceIntestatario, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Testo, "")
                Else
                    ArrayRigheSelezionate = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransito(DBData, CodiceIntestatario, CodiceCausale, False, FunzioniCommenti.ModalitaRestituzioneNota.Testo, "")
                End If
                ' The first row that carries a DDT key wins. Only if no row has one is the first
                ' row with an order key used. For rows [order 5, no DDT] and [DDT 12], DDT 12 is
                ' loaded and order 5 is ignored.
                If ArrayRigheSelezionate.Count > 0 Then
                    ' The empty starting row makes both key tests read zero when no row matches.
                    ' Riga has no declared type, so ChiaveDDT and ChiaveOrdine are read
                    ' late-bound.
                    Dim objRigaInTransito As New FunzioniFattureVendita.RigaFatturaInTransito
                    For Each Riga In ArrayRigheSelezionate
                        If Riga.ChiaveDDT <> 0 Then
                            objRigaInTransito = Riga
                            Exit For
                        End If
                    Next
                    If objRigaInTransito.ChiaveDDT <> 0 Then
                        ObjDdt = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, objRigaInTransito.ChiaveDDT)
                        ' A header key of zero or less means the referenced DDT was not found,
                        ' which stops the form.
                        If ObjDdt.Chiave <= 0 Then
                            Throw New Exception("er_DDTOrigine")
                        End If
                    Else
                        For Each Riga In ArrayRigheSelezionate
                            If Riga.ChiaveOrdine <> 0 Then
                                objRigaInTransito = Riga
                                Exit For
                            End If
                        Next
                        If objRigaInTransito.ChiaveOrdine <> 0 Then
                            ' The order found through the transit rows must also resolve to a
                            ' stored header with a positive key.
                            ObjOrdine = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, objRigaInTransito.ChiaveOrdine)
                            If ObjOrdine.Chiave <= 0 Then
                                Throw New Exception("er_OrdineOrigine")
                            End If
                        End If
                    End If
                End If
            ElseIf If(Request("azione"), "").Trim = "creafatturadaddt" Then
                ' The DDT key is optional for this action. When present, CInt throws on
                ' non-numeric text, and a key with no stored DDT aborts with the key in the
                ' message.
                If If(Request("chiaveddt"), "").Trim <> "" Then
                    ObjDdt = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, CInt(If(Request("chiaveddt"), "").Trim))
                    If ObjDdt.Chiave <= 0 Then
                        Throw New Exception("er_DDTOrigine_" & If(Request("chiaveddt"), "").Trim)
                    End If
                End If
            ElseIf If(Request("azione"), "").Trim = "creafatturadaallestimento" Then
                ' The preparation key follows the same rules: optional, numeric, and it must
                ' resolve to a stored header.
                If If(Request("chiaveallestimento"), "").Trim <> "" Then
                    ObjAllestmento = FunzioniAllestimenti.RecuperaTestataAllestimentoVendita(DBData, CInt(If(Request("chiaveallestimento"), "").Trim))
                    If ObjAllestmento.Chiave <= 0 Then
                        Throw New Exception("er_AllestimentoOrigine_" & If(Request("chiaveallestimento"), "").Trim)
                    End If
                End If
            ElseIf If(Request("azione"), "").Trim = "creafatturaaccontodaordinevendita" Then
                ' A key of 0 counts as absent, so no order is loaded. Integer.Parse throws on
                ' non-integer text before the zero test is reached.
                If If(Request("chiaveordine"), "").Trim <> "" AndAlso (Integer.Parse(If(Request("chiaveordine"), "").Trim) <> 0) Then
                    ObjOrdine = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, Integer.Parse(If(Request("chiaveordine"), "").Trim))
                    If ObjOrdine.Chiave <= 0 Then
                        Throw New Exception("er_OrdineOrigine_" & Integer.Parse(If(Request("chiaveordine"), "").Trim))
                    End If
                End If
            ElseIf If(Request("azione"), "").Trim = "creanotacdareclamo" Then
                'recupera l'ordine/ddt da aprire recuperando dal reclamo l'ordinecollegato
                Dim objreclamo As FunzioniReclami.Reclamo = FunzioniReclami.RecuperaReclamo(DBData, CInt(Request("kreclamo")))
                ' The complaint key is required here, because CInt fails on a missing or
                ' non-numeric kreclamo. A complaint linked to a DDT loads the DDT, and only
                ' without one is the linked order used. A complaint with neither leaves every
                ' source empty.
                If objreclamo.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaReclamo" & Request("kreclamo"))
                End If
                'apri ordine o ddt
                If objreclamo.ChiaveDDT > 0 Then
                    ObjDdt = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, objreclamo.ChiaveDDT)
                    If ObjDdt.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataDDTVendita_" & objreclamo.ChiaveDDT)
                    End If
                ElseIf objreclamo.KOrdineColl > 0 Then
                    ObjOrdine = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, objreclamo.KOrdineColl)
                    If ObjOrdine.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataOrdineVendita_" & objreclamo.KOrdineColl)
                    End If
                End If
            End If

            ' ripreso in considerazione CODICEMODPAGDEF!!!

            Dim RicevutoMod2 As String = If(Request("modalitapagamento"), "").Trim

            ' After the user picks new terms, ModalitaPagamento keeps the value
            ' GeneraWindowDatiTestata passed in, which for most actions is the request's
            ' modalitapagamento. Nothing is derived, so the user's choice is never overwritten.
            If If(Request("cambiomodpag"), "").Trim = "true" Then

            ElseIf If(Request("cambiocausale"), "").Trim = "true" Then
                ' A reason change drops the current terms for the new reason's default, then for
                ' the holder's financial terms. If neither is set, the incoming value stays.
                If If(ObjCausale.Codice, "").Trim <> "" AndAlso If(ObjCausale.ModPagDef, "").Trim <> "" Then
                    ModalitaPagamento = If(ObjCausale.ModPagDef, "").Trim
                ElseIf ObjClientePrimario.AttributiFinanziari.Codice > 0 AndAlso If(ObjClientePrimario.AttributiFinanziari.ModalitaPagamento, "").Trim <> "" Then
                    ModalitaPagamento = ObjClientePrimario.AttributiFinanziari.ModalitaPagamento
                End If
            Else
                ' Without a change flag only blank terms are filled. The first available of these
                ' is taken: stored header, centralized customer, DDT, preparation, order, reason
                ' default, holder's financial attributes. A new invoice from a DDT with blank
                ' terms takes the DDT's terms, unless the holder is centrally invoiced.
                If ModalitaPagamento = "" Then
                    If TestataFattura.Chiave > 0 Then
                        ModalitaPagamento = TestataFattura.ModalitaPagamento
                    Else
                        If FatturaCentralizzata Then
                            ModalitaPagamento = ObjClientePrimario.AttributiFinanziari.ModalitaPagamento
                        ElseIf ObjDdt.Chiave > 0 Then
                            ModalitaPagamento = ObjDdt.ModalitaPagamento
                        ElseIf ObjAllestmento.Chiave > 0 Then
                            ModalitaPagamento = ObjAllestmento.ModalitaPagamento
                        ElseIf ObjOrdine.Chiave > 0 Then
                            ModalitaPagamento = ObjOrdine.ModalitaPagamento
                        ElseIf If(ObjCausale.Codice, "").Trim <> "" AndAlso If(ObjCausale.ModPagDef, "").Trim <> "" Then
                            ModalitaPagamento = If(ObjCausale.ModPagDef, "").Trim
                        ElseIf ObjClientePrimario.AttributiFinanziari.Codice > 0 AndAlso If(ObjClientePrimario.AttributiFinanziari.ModalitaPagamento, "").Trim <> "" Then
                            ModalitaPagamento = ObjClientePrimario.AttributiFinanziari.ModalitaPagamento
                        End If
                    End If
                End If
            End If

            ' Resolved terms must exist in the registry, or the form aborts. Blank terms leave
            ' ObjModPag empty, which later skips the terms-based discount and bank defaults.
            If If(ModalitaPagamento, "").Trim <> "" Then
                ObjModPag = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBData, If(ModalitaPagamento, "").Trim, False)
                If If(ObjModPag.Codice, "").Trim = "" Then
                    Throw New Exception("er_RecuperaModalitaPagamento_" & If(ModalitaPagamento, "").Trim)
                End If
            End If

            Dim ObjVettore As New FunzioniElementi.AnagraficaElementi
            Dim CodiceVettore As String = ""
            ' On a carrier change the request's vettore is taken untrimmed, even when blank, so
            ' the user can clear it. Otherwise the order is request, stored header, DDT,
            ' preparation, order, then the holder's default carrier.
            If If(Request("cambiovettore"), "").Trim = "true" Then
                CodiceVettore = Request("vettore")

            Else
                If If(Request("vettore"), "").Trim <> "" Then
                    CodiceVettore = If(Request("vettore"), "")
                ElseIf TestataFattura.Chiave > 0 Then
                    CodiceVettore = TestataFattura.Vettore
                ElseIf ObjDdt.Chiave > 0 Then
                    CodiceVettore = ObjDdt.Vettore
                ElseIf ObjAllestmento.Chiave > 0 Then
                    CodiceVettore = ObjAllestmento.Vettore
                ElseIf ObjOrdine.Chiave > 0 Then
                    CodiceVettore = ObjOrdine.Vettore
                ElseIf If(ObjClientePrimario.AttributiFinanziari.Vettore, "").Trim <> "" Then
                    CodiceVettore = ObjClientePrimario.AttributiFinanziari.Vettore
                End If

            End If
            ' A chosen carrier must exist. Its financial attributes become the last fallback for
            ' delivery mode, shipping mode and goods appearance. With no carrier ObjVettore stays
            ' empty and adds nothing to those chains.
            If If(CodiceVettore, "").Trim() <> "" Then
                ObjVettore = FunzioniElementi.PrelevaAnagraficaElementi(DBData, CodiceVettore, FunzioniElementi.ModalitaRecuperoindirizzi.nessuno, False, True, False, False, False)
                If If(ObjVettore.Codice, "").Trim = "" Then
                    Throw New Exception("er_codiceVettore_" & CodiceVettore)
                End If
            End If
            ' ContainerCausale is created only in the branches that render an editable reason
            ' lookup; in the others the reason is plain text.
            Dim ContainerCausale As PopUpRicerca.PopupRicerca = Nothing
            ' Window goes to GeneraWindowDatiTestata_Tabella_Intestazione before the table is
            ' built, so anything that method adds comes before the form.
            GeneraWindowDatiTestata_Tabella_Intestazione(Window)


            '  'INIZIO DELLA GENERAZIONE DELLA TABELLA---------------------------
            Dim TabellaPrincipale As New Table
            ' The outer PadTable holds one row per section, and each section is an inner
            ' WhiteTable. The inner tables use four columns (label 15%, value 35%, label 15%,
            ' value 35%), which is why cells spanning 2, 3 or 4 columns fill rows that have fewer
            ' fields.
            TabellaPrincipale.CssClass = "PadTable"
            TabellaPrincipale.Width = Unit.Percentage(100)
            Dim RigaTabellaPrincipale As New TableRow
            Dim CellaRigaTabellaPrincipale As New TableCell
            '  'TABELLA CHE CONTIENE I DATI PRINCIPALI---------------------------------------------------------------
            CellaRigaTabellaPrincipale.CssClass = "PadCell"
            ' Each section's inner table gets the same ID TabellaTestata, and each is a new Table
            ' placed in its own outer cell.
            Dim TabellaTestata As New Table
            TabellaTestata.ID = "TabellaTestata"
            TabellaTestata.CssClass = "WhiteTable"
            TabellaTestata.Width = Unit.Percentage(100)
            TabellaTestata.CellPadding = 1
            TabellaTestata.CellSpacing = 0
            Dim CheckNumDoc As System.Web.UI.HtmlControls.HtmlInputCheckBox = Nothing
            ' APW is bound to the current login and serves two calls: the invoice-number HTML here
            ' and the company's default bank further down.
            Dim APW As New FunzioniPegasoWeb(Me.Login)

            Dim ContainerNumeroFattura As New TableCell
            Dim numfattura_temp As String = ""
            ' generaHTMLConfCodice fills ContainerNumeroFattura with the number controls for
            ' listConfNumDoc and NumeroFattura. It returns in numfattura_temp a fragment that is
            ' appended to the URL as returned, without TestoStringaJs. A False result aborts the
            ' form before any row is built.
            If APW.generaHTMLConfCodice(ContainerNumeroFattura, listConfNumDoc, NumeroFattura, "", Me.ClientID, numfattura_temp, "", Nothing) = False Then
                Throw New Exception("er_generaHTMLConfCodice")
            End If

            'costruisco la url
            Dim url As String = "app=" + TestoStringaJs(CStr(Request("app")))
            url += "&page=" + TestoStringaJs(CStr(Request("page")))
            url += "&azione=" + TestoStringaJs(CStr(Request("azione")))
            ' The number is left out only when the action is centralized invoicing and the
            ' confirmation is multiple. Centralized with singola, and mass invoicing with
            ' multipla, still send it.
            If If(Request("azione"), "").Trim <> "fatturazionecentralizzata" OrElse FatturazioneDaElenco <> "multipla" Then
                url += "&numerofattura=" + numfattura_temp
            End If
            ' olddatafattura and oldcausale carry the date and reason this window was built with.
            ' GeneraWindowDatiTestata reads them back as the original values it passes to
            ' calcolaNumDoc, so on the next round a changed date or reason is compared with these.
            url += "&oldnumerofattura=" + TestoStringaJs(NumeroFattura)
            url &= "&olddatafattura=" & DataFattura
            url += "&oldcausale=" + TestoStringaJs(ObjCausale.Codice)

            'DEVONO SEMPRE ESISTERE!
            url += "&datafattura=' + PadLeftNumber($('" + Me.ClientID + "_SelDataFattura_Anno').value, 4) + PadLeftNumber($('" + Me.ClientID + "_SelDataFattura_Mese').value, 2) + PadLeftNumber($('" + Me.ClientID + "_SelDataFattura_Giorno').value, 2) +'"
            ' The list filters and print flag from the calling page are passed on only when
            ' present, so an absent value stays absent on every repost.
            If If(Request("datada"), "").Trim <> "" Then
                url += "&datada=" + TestoStringaJs(Request("datada"))
            End If
            If If(Request("dataa"), "").Trim <> "" Then
                url += "&dataa=" + TestoStringaJs(Request("dataa"))
            End If
            If If(Request("ifstampafatture"), "").Trim <> "" Then
                url += "&ifstampafatture=" + TestoStringaJs(Request("ifstampafatture"))
            End If
            ' The currency follows the same order as the currency cell built below: request,
            ' stored header in edit mode, then the holder's currency. Keeping both in step means a
            ' repost carries the code that was on screen.
            If If(Request("valuta"), "").Trim <> "" Then
                url += "&valuta=" + TestoStringaJs(Request("valuta"))
            Else
                If If(Request("azione"), "") = "modificatestata" Then
                    url += "&valuta=" + TestoStringaJs(TestataFattura.Valuta)
                Else
                    url += "&valuta=" + TestoStringaJs(ObjClientePrimario.Valuta)
                End If
            End If
            ' The exchange rate is read from TextCambio when the handler runs, so a typed rate
            ' survives reposts and takes precedence over a computed one.
            url += "&cambio='+ encodeURIComponent($('" + Me.ClientID + "_TextCambio').value)+'"
            ' The reason is read from the lookup's hidden field only in the cases that build
            ' RicercaCausale below, under the same conditions. The other actions send the fixed
            ' CodiceCausale, and multiple confirmation sends none. Changing one condition without
            ' the other would read a field that is not on the page.
            If (Request("azione") = "trasformarighefatturaintransito" OrElse If(Request("azione"), "").Trim = "creafatturadaddt" OrElse If(Request("azione"), "").Trim = "creafatturadaallestimento") AndAlso ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) = True Then
                'non filtro per causale
                url += "&causale='+ encodeURIComponent($('" + Me.ClientID + "_RicercaCausale_Hidden').value)+'"
            ElseIf If(Request("azione"), "").Trim = "creanotaaccreditodaresocommerciale" OrElse _
            If(Request("azione"), "").Trim = "creanotacdareclamo" Then
                url += "&causale='+ encodeURIComponent($('" + Me.ClientID + "_RicercaCausale_Hidden').value)+'"
            ElseIf If(Request("azione"), "").Trim = "creafatturaaccontodaordinevendita" Then
                url += "&causale='+ encodeURIComponent($('" + Me.ClientID + "_RicercaCausale_Hidden').value)+'"
                ' The order key is sent again so the next round of a down-payment invoice reloads
                ' the same sales order.
                url += "&chiaveordine=" + TestoStringaJs(CStr(Request("chiaveordine")))
            Else
                If FatturazioneDaElenco <> "multipla" Then
                    url += "&causale='+ encodeURIComponent('" + TestoStringaJs(CodiceCausale) + "')+'"
                End If
            End If
            ' Centralized invoicing renders no payment-terms, delivery, shipping, carrier, contact
            ' or address controls, so none of their hidden fields are read in that mode.
            If If(Request("azione"), "").Trim <> "fatturazionecentralizzata" Then
                url += "&modalitapagamento='+ encodeURIComponent($('" + Me.ClientID + "_RicercaModalitaPagamento_Hidden').value)+'"
                url += "&modalitaspedizione='+ encodeURIComponent($('" + Me.ClientID + "_RicercaModalitaSpedizione_Hidden').value)+'"
                url += "&modalitaconsegna='+ encodeURIComponent($('" + Me.ClientID + "_RicercaModalitaConsegna_Hidden').value)+'"
                url += "&vettore='+ encodeURIComponent($('" + Me.ClientID + "_RicercaVettore_Hidden').value)+'"
                url += "&vettore2='+ encodeURIComponent($('" + Me.ClientID + "_RicercaVettore2_Hidden').value)+'"
                url += "&contattoriffatturazione='+ encodeURIComponent($('" + Me.ClientID + "_RicercaContattoRifFatturazione_Hidden').value)+'"
                url += "&indirizzocliefatt='+ encodeURIComponent($('" + Me.ClientID + "_RicercaIndirizzoClieFatt_Hidden').value)+'"
                url += "&rifcliesped='+ encodeURIComponent($('" + Me.ClientID + "_RicercaRifClieSped_Hidden').value)+'"
                url += "&indirizzocliesped='+ encodeURIComponent($('" + Me.ClientID + "_RicercaIndirizzoClieSped_Hidden').value)+'"
                url += "&contattorifspedizione='+ encodeURIComponent($('" + Me.ClientID + "_RicercaContattoRifSpedizione_Hidden').value)+'"

                ' When holder and billing customer differ, separate holder contact and address
                ' lookups exist. Otherwise the billing customer's fields are sent under the holder
                ' names as well. This mirrors the test that builds the holder rows.
                If CodiceIntestatario <> CodiceClieFatt Then
                    url += "&contattorifintestatario='+ encodeURIComponent($('" + Me.ClientID + "_RicercaContattoRifIntestatario_Hidden').value)+'"
                    url += "&indirizzointestatario='+ encodeURIComponent($('" + Me.ClientID + "_RicercaIndirizzoIntestatario_Hidden').value)+'"
                Else
                    url += "&contattorifintestatario='+ encodeURIComponent($('" + Me.ClientID + "_RicercaContattoRifFatturazione_Hidden').value)+'"
                    url += "&indirizzointestatario='+ encodeURIComponent($('" + Me.ClientID + "_RicercaIndirizzoClieFatt_Hidden').value)+'"
                End If

                ' ASPETTOESTERIOREBENITABELLATO picks two lookups or one free-text box for the
                ' goods appearance. With the text box the second value is sent empty. The same
                ' parameter picks the controls built further down.
                If ListaParametriPegasoWeb.ContainsKey("ASPETTOESTERIOREBENITABELLATO") AndAlso Boolean.Parse(ListaParametriPegasoWeb("ASPETTOESTERIOREBENITABELLATO")) = True Then
                    url += "&aspettoesterioredeibeni1='+ encodeURIComponent($('" + Me.ClientID + "_RicercaAspetto1_Hidden').value)+'"
                    url += "&aspettoesterioredeibeni2='+ encodeURIComponent($('" + Me.ClientID + "_RicercaAspetto2_Hidden').value)+'"
                Else
                    url += "&aspettoesterioredeibeni1='+ encodeURIComponent($('" + Me.ClientID + "_TextAspettoEsterioreBeni1').value)+'"
                    url += "&aspettoesterioredeibeni2="
                End If
                url += "&originemerce='+ encodeURIComponent($('" + Me.ClientID + "_RicercaOrigineMerce_Hidden').value)+'"
            End If
            ' The payment-discount fields and the e-invoice reference box exist in every mode, so
            ' they are always read.
            url += "&scontopagamento='+ encodeURIComponent($('" + Me.ClientID + "_TextScontoPagamento').value)+'"
            url += "&tiposcontopagamento='+ encodeURIComponent($('" + Me.ClientID + "_DropTipoScontoPagamento').value)+'"
            url += "&totalescontopagamento='+ encodeURIComponent($('" + Me.ClientID + "_TextTotaleScontoPagamento').value)+'"
            url += "&riffattele='+ encodeURIComponent($('" + Me.ClientID + "_TextRifFattEle').value)+'"
            Dim listadichiarazioniesenzioni As New ArrayList
            ' In edit mode the exemption declarations open to the stored billing customer, date,
            ' total and reason decide whether the exemption dropdown exists. In VB AndAlso binds
            ' tighter than OrElse, so the test is a non-empty list or a stored exemption, the same
            ' rule used when the dropdown is built.
            If If(Request("azione"), "").Trim = "modificatestata" Then
                listadichiarazioniesenzioni = FunzioniElementi.RecuperaDichiarazioniEsenzioniDisponibili(DBData, TestataFattura.ClienteFatturazione, TestataFattura.DataFattura, TestataFattura.TotaleValAzienda, TestataFattura.Causale, FunzioniAnagrafiche.TipoCausale.Vendita)
                If Not (listadichiarazioniesenzioni Is Nothing OrElse listadichiarazioniesenzioni Is DBNull.Value) AndAlso listadichiarazioniesenzioni.Count > 0 OrElse (TestataFattura.EsenzioneIva > 0) Then
                    url += "&esenzioneiva=' + $('" & Me.ClientID & "_DropEsenzioneIva').value +'"
                Else
                    url += "&esenzioneiva="
                End If
            Else
                url += "&esenzioneiva="
            End If
            ' Gift-credit reasons render no invoice-reference lookup, so its hidden field is read
            ' only for other reason types.
            If ObjCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.FatturaAccreditoOmaggio Then
                url += "&riferimentifatture='+ encodeURIComponent($('" + Me.ClientID + "_RicercaRiferimentiFatture_Hidden').value)+'"
            End If
            url += "&motivazionedoc='+ encodeURIComponent($('" + Me.ClientID + "_RicercaMotivazioneDoc_Hidden').value)+'"
            ' The DDT reference date is put together from its three selector parts, the same way
            ' as the invoice date.
            url += "&dataddtriferimento=' + PadLeftNumber($('" + Me.ClientID + "_DataDDTRif_Anno').value, 4) + PadLeftNumber($('" + Me.ClientID + "_DataDDTRif_Mese').value, 2) + PadLeftNumber($('" + Me.ClientID + "_DataDDTRif_Giorno').value, 2) +'"
            url += "&riferimentiddt='+ encodeURIComponent($('" + Me.ClientID + "_TextRifDDT').value)+'"
            ' Packages, pallets and the three weights exist only in edit mode, so only then are
            ' they read.
            If If(Request("azione"), "") = "modificatestata" Then
                url += "&colli='+ encodeURIComponent($('" + Me.ClientID + "_TextColli').value)+'"
                url += "&pallet='+ encodeURIComponent($('" + Me.ClientID + "_TextPallet').value)+'"
                url += "&pesonetto='+ encodeURIComponent($('" + Me.ClientID + "_TextPesoNetto').value)+'"
                url += "&pesolordo='+ encodeURIComponent($('" + Me.ClientID + "_TextPesoLordo').value)+'"
                url += "&pesopallet='+ encodeURIComponent($('" + Me.ClientID + "_TextPesoPallet').value)+'"
            End If
            ' intestatario is the holder after the centralized replacement above, which may differ
            ' from the code this request arrived with.
            url += "&intestatario=" + TestoStringaJs(CodiceIntestatario)
            url += "&cliefatt=" + TestoStringaJs(CodiceClieFatt)
            url += "&bancaappoggio='+ encodeURIComponent($('" + Me.ClientID + "_RicercaBancaAppoggio_Hidden').value)+'"
            url += "&bancacliente='+ encodeURIComponent($('" + Me.ClientID + "_RicercaBancaCliente_Hidden').value)+'"
            ' fatturavuota is passed on unchanged, encoded for the JavaScript literal.
            url += "&fatturavuota=" + TestoStringaJs(Request("fatturavuota"))
            url += "&datadecorrenza=' + PadLeftNumber($('" + Me.ClientID + "_SelDataDec_Anno').value, 4) + PadLeftNumber($('" + Me.ClientID + "_SelDataDec_Mese').value, 2) + PadLeftNumber($('" + Me.ClientID + "_SelDataDec_Giorno').value, 2) +'"
            '  '---------------------------------------------------------------------------------------------------------------------------
            If If(Request("azione"), "").Trim = "creafatturadaallestimento" Then
                url += "&chiaveallestimento=" & TestoStringaJs(Request("chiaveallestimento"))
            End If
            If If(Request("azione"), "").Trim = "creanotaaccreditodaresocommerciale" Then
                url += "&chiavereso=" & TestoStringaJs(Request("chiavereso"))
            ElseIf If(Request("azione"), "").Trim = "creanotacdareclamo" Then
                url += "&kreclamo=" & TestoStringaJs(Request("kreclamo"))
                url += "&listakreclami=" & TestoStringaJs(Request("listakreclami"))
            End If
            ' The competence-date selector is rendered only when editing, so its value joins the
            ' URL only then.
            If If(Request("azione"), "").Trim = "modificatestata" Then
                url += "&datacompetenza=' + PadLeftNumber($('" + Me.ClientID + "_SelDataComp_Anno').value, 4) + PadLeftNumber($('" + Me.ClientID + "_SelDataComp_Mese').value, 2) + PadLeftNumber($('" + Me.ClientID + "_SelDataComp_Giorno').value, 2) +'"
            End If
            'bollo virtuale ripreso da dt861
            If If(Request("azione"), "").Trim = "modificatestata" Then
                url += "&bollovirtuale='+encodeURIComponent($('" + Me.ClientID + "_CheckBolloVirtuale').checked)+'"
            End If
            ' encodeURIComponent on the checkbox's checked value sends the text true or false,
            ' which Boolean.Parse accepts when the box is rebuilt.
            url += "&ftdaemettere='+encodeURIComponent($('" + Me.ClientID + "_CheckFtDaEmettere').checked)+'"
            ' SelezionaData.GetRequest adds the part for the FindDataFattDaEmettere selector under
            ' dtfattdaemettere, the name read back when that selector is rebuilt.
            url += SelezionaData.SelezionaData.GetRequest(Me.ClientID, "FindDataFattDaEmettere", "dtfattdaemettere")

            ' GeneraUrl runs on the string built so far. The centralized, mass, bank and grouping
            ' parameters appended below do not pass through it.
            GeneraUrl(url, True, False, True)
            ' Centralized invoicing sends its element, combination list and confirmation type
            ' again. cliefattelemento falls back to the current holder, so on the next round
            ' GeneraWindowDatiTestata finds it non-blank and skips its element-registry lookup.
            If If(Request("azione"), "").Trim = "fatturazionecentralizzata" Then
                url += "&tipoelemento=" + TestoStringaJs(CStr(Request("tipoelemento")))
                url += "&elemento=" + TestoStringaJs(CStr(Request("elemento")))
                If If(Request("cliefattelemento"), "").Trim <> "" Then
                    url += "&cliefattelemento=" + TestoStringaJs(CStr(Request("cliefattelemento")))
                Else
                    url += "&cliefattelemento=" + TestoStringaJs(CodiceIntestatario)
                End If
                url += "&combinazione=" + TestoStringaJs(CStr(Request("combinazione")))
                url += "&combinazioni=" + TestoStringaJs(CStr(Request("combinazioni")))
                url += "&tipoconferma=" + TestoStringaJs(CStr(Request("tipoconferma")))
                ' confermato=windowdati marks a repost from this window. The confirm button swaps
                ' it for confermato=true, and the change handlers keep it.
                url += "&confermato=windowdati"
            ElseIf If(Request("azione"), "").Trim = "fatturazionedimassa" Then
                ' Mass invoicing sends its combination and confirmation type again, with the same
                ' windowdati marker and the dataspedda/dataspeda range.
                url += "&combinazione=" & TestoStringaJs(Request("combinazione"))
                url += "&tipoconferma=" & TestoStringaJs(Request("tipoconferma"))
                url += "&confermato=windowdati"
                url += "&dataspedda=" + TestoStringaJs(Request("dataspedda"))
                url += "&dataspeda=" + TestoStringaJs(Request("dataspeda"))
            End If
            ' Once the user has picked a bank, cambiatobancaapp stays in every later URL. That
            ' stops the company default bank from being reapplied and removes the bank lookup's
            ' own change handler.
            If If(Request("cambiatobancaapp"), "").Trim <> "" Then
                url += "&cambiatobancaapp=" & TestoStringaJs(If(Request("cambiatobancaapp"), "").Trim)
            End If

            ' The grouping dropdown is read only when the company parameter DDTASSOCIATE converts
            ' to True. CBool throws on text that is neither a boolean nor a number.
            If Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso CBool(Login.ParametriAziendali("DDTASSOCIATE")) Then
                url += "&raggrupparighe='+ encodeURIComponent($('" + Me.ClientID + "_DropRaggruppaRighe').value)+'"
            End If




            Dim TextCambio As New TextBox
            Dim SelezionaDataFattura As SelezionaData.SelezionaData = Nothing
            Dim RigaTabellaTestata As New TableRow
            Dim CellaRigaTabellaTestata As New TableCell
            ' The centralized multiple case shows the holder and the date only. The date row still
            ' reposts on a year change.
            If If(Request("azione"), "").Trim = "fatturazionecentralizzata" AndAlso FatturazioneDaElenco = "multipla" Then
                'CASO FATTURAZIONE CENTRALIZZATA MULTIPLA NON INSERIRE LA NUMERAZIONE AUTOMATICA DELLA FATTURA
                CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("intestatario") Then
                    CellaRigaTabellaTestata.Text = Language("intestatario")
                Else
                    CellaRigaTabellaTestata.Text = "intestatario"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(35)
                CellaRigaTabellaTestata.Text = ObjClientePrimario.Codice & " - " & ObjClientePrimario.RagioneSociale
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("datafattura") Then
                    CellaRigaTabellaTestata.Text = Language("datafattura")
                Else
                    CellaRigaTabellaTestata.Text = "datafattura"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(35)
                ' Selectors and lookups attach their option panels to ClientID_Container4 and
                ' ClientID_Container5, the IDs of the two DIVs that GeneraWindowDatiTestata adds
                ' after the window.
                SelezionaDataFattura = New SelezionaData.SelezionaData(Login, "SelDataFattura", Me.ClientID & "_Container5", False)
                SelezionaDataFattura.Width = Unit.Percentage(30)
                SelezionaDataFattura.HighLight = True
                ' BloccaDataFattura is the automatic-number flag, set when DATAFATTDATAOGGIINS
                ' forces today's date. The date selector is disabled so that date cannot change.
                If BloccaDataFattura Then
                    SelezionaDataFattura.Enable = False
                End If
                SelezionaDataFattura.Parse(CStr(DataFattura))
                ' Changing the year reposts the current url with no change flag.
                ' GeneraWindowDatiTestata then sees the new year in datafattura and computes the
                ' number again. The key lists are switched off first because the rebuilt window
                ' registers them again.
                SelezionaDataFattura.OnChangeYear = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');"
                CellaRigaTabellaTestata.Controls.Add(SelezionaDataFattura)
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)
            Else
                ' In every other case the first row holds number and date, and the second row
                ' holds the holder.
                CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("numerofattura") Then
                    CellaRigaTabellaTestata.Text = Language("numerofattura")
                Else
                    CellaRigaTabellaTestata.Text = "numerofattura"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                ' ContainerNumeroFattura already holds the number controls made by
                ' generaHTMLConfCodice, so it is only sized and placed here.
                ContainerNumeroFattura.Width = Unit.Percentage(35)
                RigaTabellaTestata.Cells.Add(ContainerNumeroFattura)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("datafattura") Then
                    CellaRigaTabellaTestata.Text = Language("datafattura")
                Else
                    CellaRigaTabellaTestata.Text = "datafattura"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(35)
                SelezionaDataFattura = New SelezionaData.SelezionaData(Login, "SelDataFattura", Me.ClientID & "_Container5", False)
                SelezionaDataFattura.Width = Unit.Percentage(30)
                SelezionaDataFattura.HighLight = True
                SelezionaDataFattura.Parse(CStr(DataFattura))
                If BloccaDataFattura Then
                    SelezionaDataFattura.Enable = False
                End If
                ' As in the centralized branch, a year change reposts the whole form so the number
                ' is computed for the new year.
                SelezionaDataFattura.OnChangeYear = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');"
                CellaRigaTabellaTestata.Controls.Add(SelezionaDataFattura)
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)
                RigaTabellaTestata = New TableRow
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("intestatario") Then
                    CellaRigaTabellaTestata.Text = Language("intestatario")
                Else
                    CellaRigaTabellaTestata.Text = "intestatario"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                ' Outside edit mode the holder spans the three remaining columns. In edit mode the
                ' competence-date pair fills them.
                If If(Request("azione"), "").Trim <> "modificatestata" Then
                    CellaRigaTabellaTestata.ColumnSpan = 3
                End If
                CellaRigaTabellaTestata.Text = ObjClientePrimario.Codice & " - " & ObjClientePrimario.RagioneSociale
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                If If(Request("azione"), "").Trim = "modificatestata" Then
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("datacompetenza") Then
                        CellaRigaTabellaTestata.Text = Language("datacompetenza")
                    Else
                        CellaRigaTabellaTestata.Text = "datacompetenza"
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Width = Unit.Percentage(35)
                    Dim SelDataComp As New SelezionaData.SelezionaData(Login, "SelDataComp", Me.ClientID & "_Container5", False)
                    SelDataComp.Width = Unit.Percentage(30)
                    ' The competence date is shown only when it is a valid date; otherwise the
                    ' selector starts empty.
                    If Utility.IsDate(CStr(TestataFattura.DataCompetenza)) Then
                        SelDataComp.Parse(CStr(TestataFattura.DataCompetenza))
                    End If
                    CellaRigaTabellaTestata.Controls.Add(SelDataComp)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                End If
                TabellaTestata.Rows.Add(RigaTabellaTestata)
            End If

            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            ' In centralized invoicing the reason label and value cells stay empty but are still
            ' added, so the currency pair keeps its columns.
            If If(Request("azione"), "").Trim <> "fatturazionecentralizzata" Then
                If Language.ContainsKey("causale") Then
                    CellaRigaTabellaTestata.Text = Language("causale")
                Else
                    CellaRigaTabellaTestata.Text = "causale"
                End If
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)

            '  'INSERISCO LA CAUSALE----------------------------------------------------

            CellaRigaTabellaTestata = New TableCell
            If If(Request("azione"), "").Trim <> "fatturazionecentralizzata" Then
                ' With NONFILTRAREPERCAUSALEVENDITA, transit, DDT and preparation invoices get an
                ' editable reason lookup. These conditions must match the url's causale branch,
                ' which reads this lookup's hidden field.
                If (Request("azione") = "trasformarighefatturaintransito" OrElse If(Request("azione"), "").Trim = "creafatturadaddt" OrElse If(Request("azione"), "").Trim = "creafatturadaallestimento") AndAlso ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) = True Then
                    'CASO TRASFORMAZIONE IN FATTURA DELLE RIGHE CONSEGNA IN TRANSITO
                    'L'UTENTE CAMBIA NELLA SCELTA OPZIONI UNA CAUSALE COMPATIBILE PER OGNI RIGA
                    ContainerCausale = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaCausale", "an_causaliven", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    ContainerCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    ContainerCausale.Width = Unit.Percentage(90)
                    ' The base filter excludes three reason-type codes. When transit rows exist,
                    ' it is replaced by a filter on those rows' own reason codes.
                    ContainerCausale.Filter = "TIPOCAUSALE NOT IN('P','T','O')"
                    ContainerCausale.HighLight = True
                    ' CausaliInTransito collects every row's reason followed by a comma, and the
                    ' last comma is then cut. Rows with reasons V1, V2, V1 give 'V1,V2,V1' and the
                    ' filter CODICE IN('V1','V2','V1'); duplicates stay.
                    Dim CausaliInTransito As String = ""
                    If ArrayRigheSelezionate IsNot Nothing AndAlso ArrayRigheSelezionate.Count > 0 Then
                        For Each riga As FunzioniFattureVendita.RigaFatturaInTransito In ArrayRigheSelezionate
                            Dim objrigaarray As FunzioniFattureVendita.RigaFatturaInTransito = riga
                            CausaliInTransito += objrigaarray.CausaleVendita & ","
                        Next
                        If CausaliInTransito.EndsWith(",") = True Then
                            CausaliInTransito = CausaliInTransito.Remove(CausaliInTransito.Length - 1, 1)
                        End If
                        ContainerCausale.Filter = "CODICE IN('" & CausaliInTransito.Replace(",", "','") & "')"
                    End If
                    ' The lookup shows the request's reason first, then the resolved reason that
                    ' GeneraWindowDatiTestata checked.
                    If If(Request("causale"), "").Trim <> "" Then
                        ContainerCausale.Value = Request("causale")
                    ElseIf If(ObjCausale.Codice, "").Trim <> "" Then
                        ContainerCausale.Value = ObjCausale.Codice
                    Else
                        If If(CausaliInTransito, "").Trim <> "" AndAlso CausaliInTransito.Split(","c).Length = 1 Then
                            ContainerCausale.Value = CausaliInTransito
                        End If

                    End If
                    ' Choosing a reason reposts with cambiocausale=true, which resets the payment
                    ' terms to the new reason's default. The new code itself travels in the url
                    ' through the hidden field.
                    ContainerCausale.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "&cambiocausale=true','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');"
                    CellaRigaTabellaTestata.Controls.Add(ContainerCausale)
                ElseIf (If(Request("azione"), "").Trim = "creanotaaccreditodaresocommerciale") OrElse _
                (If(Request("azione"), "").Trim = "creanotacdareclamo") Then
                    ' Credit notes from returns or complaints use the same lookup limited to one
                    ' reason-type code, with the same repost on change.
                    ContainerCausale = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaCausale", "an_causaliven", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    ContainerCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    ContainerCausale.Width = Unit.Percentage(90)
                    ContainerCausale.Filter = "TIPOCAUSALE='N'"
                    ContainerCausale.HighLight = True
                    If If(Request("causale"), "").Trim <> "" Then
                        ContainerCausale.Value = Request("causale")
                    ElseIf If(ObjCausale.Codice, "").Trim <> "" Then
                        ContainerCausale.Value = ObjCausale.Codice
                    End If
                    ContainerCausale.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "&cambiocausale=true','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');"
                    CellaRigaTabellaTestata.Controls.Add(ContainerCausale)
                ElseIf If(Request("azione"), "").Trim = "creafatturaaccontodaordinevendita" Then
                    'l'utente cambia nella scelta opzioni eventualmete l'ordine
                    '  'di vendita di riferimento per la fattura di acconto
                    ContainerCausale = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaCausale", "an_causaliven", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    ' Down-payment invoices likewise limit the lookup to their own reason-type
                    ' code and repost with cambiocausale=true.
                    ContainerCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    ContainerCausale.Width = Unit.Percentage(90)
                    ContainerCausale.Filter = "TIPOCAUSALE='A'"
                    ContainerCausale.HighLight = True
                    If If(Request("causale"), "").Trim <> "" Then
                        ContainerCausale.Value = Request("causale")
                    ElseIf If(ObjCausale.Codice, "").Trim <> "" Then
                        ContainerCausale.Value = ObjCausale.Codice
                    End If
                    ContainerCausale.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "&cambiocausale=true','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');"
                    CellaRigaTabellaTestata.Controls.Add(ContainerCausale)
                Else
                    ' Other actions show the reason as read-only code and description: request
                    ' value, then CodiceCausale, then the stored header in edit mode. Their url
                    ' sends the fixed CodiceCausale, so the reason cannot change from this window.
                    If If(Request("causale"), "").Trim <> "" Then
                        CellaRigaTabellaTestata.Text = Request("causale") & " - " & Utility.GetCodeValue(DBData, "an_causaliven", Request("causale"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                    Else
                        If CodiceCausale <> "" Then
                            CellaRigaTabellaTestata.Text = CodiceCausale & " - " & Utility.GetCodeValue(DBData, "an_causaliven", CodiceCausale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                        Else
                            If If(Request("azione"), "") = "modificatestata" Then
                                CellaRigaTabellaTestata.Text = TestataFattura.Causale & " - " & Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                            End If
                        End If
                    End If
                End If
            End If

            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("valuta") Then
                CellaRigaTabellaTestata.Text = Language("valuta")
            Else
                CellaRigaTabellaTestata.Text = "valuta"
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            ' CodiceValuta follows the same precedence as the url's valuta and drives the
            ' exchange-rate default below.
            Dim CodiceValuta As String = ""
            Dim TextValuta As New Label
            If If(Request("valuta"), "").Trim <> "" Then
                TextValuta.Text = Request("valuta") & " - " & Utility.GetCodeValue(DBData, "an_nazioni", Request("valuta"), "CODICEVALUTA", "NOMEVALUTA", False, Nothing, "", -1) & ""
                CodiceValuta = Request("valuta")
            Else
                If If(Request("azione"), "") = "modificatestata" Then
                    TextValuta.Text = TestataFattura.Valuta & " - " & Utility.GetCodeValue(DBData, "an_nazioni", TestataFattura.Valuta, "CODICEVALUTA", "NOMEVALUTA", False, Nothing, "", -1) & ""
                    CodiceValuta = TestataFattura.Valuta
                Else
                    TextValuta.Text = ObjClientePrimario.Valuta & " - " & Utility.GetCodeValue(DBData, "an_nazioni", ObjClientePrimario.Valuta, "CODICEVALUTA", "NOMEVALUTA", False, Nothing, "", -1) & ""
                    CodiceValuta = ObjClientePrimario.Valuta
                End If

            End If

            CellaRigaTabellaTestata.Controls.Add(TextValuta)
            ' A second label follows the currency text, reading the translated cambio, then 1, the
            ' company currency and an equals sign, in front of the rate box.
            TextValuta = New Label
            If Language.ContainsKey("cambio") Then
                TextValuta.Text &= "  " & Language("cambio")
            Else
                TextValuta.Text &= "  " & "cambio"
            End If
            TextValuta.Text &= " 1 " & Login.ValutaAzienda & " = "
            CellaRigaTabellaTestata.Controls.Add(TextValuta)
            TextCambio = New TextBox
            TextCambio.ID = "TextCambio"
            TextCambio.CssClass = "InputWhiteRight"
            TextCambio.Width = Unit.Percentage(20)
            ' CheckTextBoxValue runs with 'decimal' on every keystroke; the same client check
            ' guards the other numeric boxes in this form.
            TextCambio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' The rate comes from the request through CDec, which uses the current culture. Next
            ' come the stored rate in edit mode, then 1 when the currency is the company's, then
            ' Utility.CambioValuta for the invoice date. A blank currency leaves it at 0.
            Dim CambioConversione As Decimal = 0
            If If(Request("cambio"), "").Trim <> "" Then
                CambioConversione = CDec(If(Request("cambio"), "").Trim)
            ElseIf If(Request("azione"), "") = "modificatestata" Then
                CambioConversione = TestataFattura.Cambio
            Else
                If CodiceValuta = Login.ValutaAzienda Then
                    CambioConversione = 1
                Else
                    If CodiceValuta <> "" Then
                        Utility.CambioValuta(DBData, Login.ValutaAzienda, CodiceValuta, DataFattura, 1, CambioConversione)
                    End If
                End If
            End If

            ' The box shows the rate rounded to six places, so 1.0845678 becomes 1.084568.
            TextCambio.Text = CStr(Math.Round(CambioConversione, 6))
            CellaRigaTabellaTestata.Controls.Add(TextCambio)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            TabellaTestata.Rows.Add(RigaTabellaTestata)


            '  '----------------------------------------------------------------------------------
            '  '----------------------------------------------------------------------------------

            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            ' Centralized invoicing leaves the payment-terms label and value cells empty but keeps
            ' them, so the discount pair stays in its columns.
            If If(Request("azione"), "").Trim <> "fatturazionecentralizzata" Then
                If Language.ContainsKey("modalitapagamento") Then
                    CellaRigaTabellaTestata.Text = Language("modalitapagamento")
                Else
                    CellaRigaTabellaTestata.Text = "modalitapagamento"
                End If


            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            If If(Request("azione"), "").Trim <> "fatturazionecentralizzata" Then

                ' The terms lookup reads an_modpag by CODICE and DESCRIZIONE through the company
                ' connection string.
                Dim ContainerMod As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaModalitaPagamento", "an_modpag", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ContainerMod.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                ContainerMod.Width = Unit.Percentage(90)
                ContainerMod.HighLight = True
                ContainerMod.CodeField = "CODICE"
                ContainerMod.DescriptionField = "DESCRIZIONE"
                ' The lookup starts at the resolved terms. It is disabled once the stored header's
                ' payment progress is anything other than NonPagata.
                ContainerMod.Value = ModalitaPagamento
                If TestataFattura.AvanzamentoPagamento <> FunzioniFattureVendita.AvanzamentoPagamentoFatt.NonPagata Then
                    'DT861 bloccato !!!!!!!!!!!!!!!! metto !!!!!!!!!!!!!!!!!
                    ContainerMod.Enable = False
                End If
                ' Picking terms reposts with cambiomodpag=true. The chosen terms are kept as they
                ' are, their discount replaces the current one, and the bank chain starts again
                ' from the new terms.
                ContainerMod.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "&cambiomodpag=true','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');"

                CellaRigaTabellaTestata.Controls.Add(ContainerMod)
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("scontopagamento") Then
                CellaRigaTabellaTestata.Text = Language("scontopagamento")
            Else
                CellaRigaTabellaTestata.Text = "scontopagamento"
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            Dim TextSconto As New TextBox
            TextSconto.Width = Unit.Pixel(60)
            TextSconto.ID = "TextScontoPagamento"
            TextSconto.CssClass = "InputWhiteRight"
            TextSconto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' With no source for it, the discount stays zero, applied to the taxable amount.
            Dim ScontoPagamento As Decimal = 0
            Dim TipoScontoPagamento As FunzioniModalitaPagamento.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.SuImponibile

            ' After a terms change, both the discount and its type come from the new terms'
            ' record, which was loaded from the request's code.
            If If(Request("modalitapagamento"), "").Trim <> "" AndAlso If(Request("cambiomodpag"), "").Trim = "true" Then
                ScontoPagamento = ObjModPag.Sconto
                TipoScontoPagamento = ObjModPag.tipoSconto

            Else
                ' When the terms now differ from what the request carried and both are non-blank,
                ' as after a reason change replaced them, the discount follows the new terms.
                ' Request MP1 replaced by reason default MP2 takes MP2's discount and type.
                If ModalitaPagamento <> RicevutoMod2 AndAlso If(ModalitaPagamento, "").Trim <> "" AndAlso If(RicevutoMod2, "").Trim <> "" Then
                    If If(ObjModPag.Codice, "").Trim <> "" Then
                        ScontoPagamento = ObjModPag.Sconto
                        TipoScontoPagamento = ObjModPag.tipoSconto
                    Else
                        If If(Request("scontopagamento"), "").Trim <> "" Then
                            ScontoPagamento = CDec(Request("scontopagamento"))
                        End If
                    End If
                Else
                    ' Otherwise the order is: typed discount, stored discount in edit mode, the
                    ' DDT's discount for DDT invoices, the preparation's, then the terms' own. In
                    ' the DDT and preparation cases only the amount comes from the document; the
                    ' type comes from the terms.
                    If If(Request("scontopagamento"), "").Trim <> "" Then
                        ScontoPagamento = CDec(Request("scontopagamento"))
                    ElseIf If(Request("azione"), "") = "modificatestata" Then
                        ScontoPagamento = Math.Round(TestataFattura.ScontoPagamento, 2)
                    ElseIf If(Request("azione"), "") = "creafatturadaddt" Then
                        ScontoPagamento = Math.Round(ObjDdt.ScontoPagamento, 2)
                        TipoScontoPagamento = ObjModPag.tipoSconto
                    ElseIf ObjAllestmento.Chiave > 0 Then
                        ScontoPagamento = Math.Round(ObjAllestmento.ScontoPagamento, 2)
                        TipoScontoPagamento = ObjModPag.tipoSconto
                    ElseIf ModalitaPagamento <> "" Then
                        If If(ObjModPag.Codice, "").Trim <> "" Then
                            ScontoPagamento = ObjModPag.Sconto
                            TipoScontoPagamento = ObjModPag.tipoSconto
                        End If
                    End If
                End If
            End If

            ' Display rounding uses Math.Round's default round-half-to-even rule, so 2.345 shows
            ' as 2.34 and 2.355 as 2.36.
            TextSconto.Text = CStr(Math.Round(ScontoPagamento, 2))
            CellaRigaTabellaTestata.Controls.Add(TextSconto)
            ' The type label sits between non-breaking spaces so it never wraps away from the
            ' amount box.
            Dim LabelSconto As New Label
            LabelSconto.Text = "&nbsp;"
            If Language.ContainsKey("tipo") Then
                LabelSconto.Text &= Language("tipo")
            Else
                LabelSconto.Text &= "tipo"
            End If
            LabelSconto.Text &= "&nbsp;"

            CellaRigaTabellaTestata.Controls.Add(LabelSconto)
            Dim DropSconto As New DropDownList
            DropSconto.Width = Unit.Percentage(20)
            DropSconto.ID = "DropTipoScontoPagamento"
            DropSconto.CssClass = "InputWhite"
            ' The three options carry the integer values of the discount-type enum, so
            ' SelectedValue below must be one of them.
            Dim ScontoPag As ListItem = Nothing
            ScontoPag = New ListItem
            ScontoPag.Value = CStr(CInt(FunzioniModalitaPagamento.tipoScontoPag.SuImporto))
            If Language.ContainsKey("righe") Then
                ScontoPag.Text = Language("righe")
            Else
                ScontoPag.Text = "righe"
            End If

            DropSconto.Items.Add(ScontoPag)
            ScontoPag = New ListItem
            ScontoPag.Value = CStr(CInt(FunzioniModalitaPagamento.tipoScontoPag.SuTotale))
            If Language.ContainsKey("totale") Then
                ScontoPag.Text = Language("totale")
            Else
                ScontoPag.Text = "totale"
            End If
            DropSconto.Items.Add(ScontoPag)
            ScontoPag = New ListItem
            ScontoPag.Value = CStr(CInt(FunzioniModalitaPagamento.tipoScontoPag.SuImponibile))
            If Language.ContainsKey("imponibile") Then
                ScontoPag.Text = Language("imponibile")
            Else
                ScontoPag.Text = "imponibile"
            End If
            DropSconto.Items.Add(ScontoPag)

            Dim TotaleScontoPagamento As Decimal = 0
            ' After a terms change, the type set from the terms stays. Otherwise the request's
            ' type, converted with CInt, wins, then the stored type in edit mode.
            If If(Request("modalitapagamento"), "").Trim <> "" AndAlso If(Request("cambiomodpag"), "").Trim = "true" Then

            ElseIf If(Request("tiposcontopagamento"), "").Trim <> "" Then
                TipoScontoPagamento = CInt(Request("tiposcontopagamento"))
            ElseIf If(Request("azione"), "") = "modificatestata" Then
                TipoScontoPagamento = TestataFattura.tipoScontoPag
            End If
            ' The total discount takes either decimal mark: '12,50' becomes '12.50' before
            ' Decimal.Parse with FormatoDecimali. In edit mode the stored total is rounded to
            ' NumeroDecimaliTotali.
            If If(Request("totalescontopagamento"), "").Trim <> "" Then
                TotaleScontoPagamento = Decimal.Parse(Request("totalescontopagamento").Replace(",", "."), FormatoDecimali)
            ElseIf If(Request("azione"), "") = "modificatestata" Then
                TotaleScontoPagamento = Math.Round(TestataFattura.vaScontoPag, NumeroDecimaliTotali)

            End If

            ' DropDownList throws when SelectedValue names an item it does not hold, so a
            ' tiposcontopagamento outside the three enum values fails here and is logged.
            DropSconto.SelectedValue = CStr(CInt(TipoScontoPagamento))
            ' On the client, any type other than SuTotale disables and clears the total box.
            ' Choosing SuTotale enables it again with the server total in 'N' format with
            ' NumeroDecimaliTotali places and every '.' removed. Where the culture groups
            ' thousands with '.', 1234.5 at two places becomes '1.234,50', then '1234,50'.
            DropSconto.Attributes.Add("onchange", "if($('" & Me.ClientID & "_DropTipoScontoPagamento').value != " & CInt(FunzioniModalitaPagamento.tipoScontoPag.SuTotale) & "){" & _
                                                  "$('" & Me.ClientID & "_TextTotaleScontoPagamento').disabled = true; " & _
                                                  "$('" & Me.ClientID & "_TextTotaleScontoPagamento').value = '';" & _
                                                  "}else{" & _
                                                  "$('" & Me.ClientID & "_TextTotaleScontoPagamento').disabled = false; " & _
                                                  "$('" & Me.ClientID & "_TextTotaleScontoPagamento').value = '" & TotaleScontoPagamento.ToString("N" & NumeroDecimaliTotali).Replace(".", "") & "';" & _
                                                  "}")

            CellaRigaTabellaTestata.Controls.Add(DropSconto)

            Dim LabelTotaleScontoPagamento As New Label
            LabelTotaleScontoPagamento.ID = "LabelTotaleScontoPagamento"
            LabelTotaleScontoPagamento.Text = "&nbsp;"
            If Language.ContainsKey("totale") Then
                LabelTotaleScontoPagamento.Text &= Language("totale")
            Else
                LabelTotaleScontoPagamento.Text &= "totale"
            End If
            LabelTotaleScontoPagamento.Text &= "&nbsp;"
            CellaRigaTabellaTestata.Controls.Add(LabelTotaleScontoPagamento)
            Dim TextTotaleScontoPagamento As New TextBox
            TextTotaleScontoPagamento.Width = Unit.Pixel(60)
            ' The server sets the same starting state, so the box is enabled only for SuTotale,
            ' matching what the client script does on change.
            If TipoScontoPagamento <> FunzioniModalitaPagamento.tipoScontoPag.SuTotale Then
                TextTotaleScontoPagamento.Enabled = False
            End If
            TextTotaleScontoPagamento.ID = "TextTotaleScontoPagamento"
            TextTotaleScontoPagamento.CssClass = "InputWhiteRight"
            TextTotaleScontoPagamento.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextTotaleScontoPagamento.Text = CStr(TotaleScontoPagamento)
            CellaRigaTabellaTestata.Controls.Add(TextTotaleScontoPagamento)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            TabellaTestata.Rows.Add(RigaTabellaTestata)
            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.Width = Unit.Percentage(15)
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("datadecpag") Then
                CellaRigaTabellaTestata.Text = Language("datadecpag")
            Else
                CellaRigaTabellaTestata.Text = "datadecpag"
            End If
            If Language.ContainsKey("datadecorrenzapagamento") Then
                CellaRigaTabellaTestata.ToolTip = Language("datadecorrenzapagamento")
            Else
                CellaRigaTabellaTestata.ToolTip = "datadecorrenzapagamento"
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.Width = Unit.Percentage(35)
            Dim SelDataDec As New SelezionaData.SelezionaData(Login, "SelDataDec", Me.ClientID & "_Container5", False)
            SelDataDec.Width = Unit.Percentage(30)

            ' The payment start date comes from the request, else from a non-zero stored value;
            ' otherwise the selector starts empty.
            If If(Request("datadecorrenza"), "").Trim <> "" Then
                SelDataDec.Parse(If(Request("datadecorrenza"), "").Trim)
            ElseIf TestataFattura.DataDecorrenzaPag <> 0 Then
                SelDataDec.Parse(CStr(TestataFattura.DataDecorrenzaPag))
            End If
            CellaRigaTabellaTestata.Controls.Add(SelDataDec)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            ' The empty double-width cell completes the four-column row.
            CellaRigaTabellaTestata.ColumnSpan = 2
            CellaRigaTabellaTestata.Text = ""
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)

            TabellaTestata.Rows.Add(RigaTabellaTestata)
            '  '-------------------------------------------------------------------------------------------------
            If If(Request("azione"), "").Trim <> "fatturazionecentralizzata" Then
                '  'INSERIMENTO MODALITà SPEDIZIONE/CONSEGNA,VETTORE , VETTORE2
                RigaTabellaTestata = New TableRow
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                ' Here, unlike the other labels, a missing translation leaves the label blank.
                If Language.ContainsKey("modalitaconsegna") Then
                    CellaRigaTabellaTestata.Text = Language("modalitaconsegna")
                Else
                    CellaRigaTabellaTestata.Text = ""
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                ' Delivery modes are looked up in an_modcons by code and description, without
                ' highlighting.
                Dim ContainerModCons As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaModalitaConsegna", "an_modcons", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ContainerModCons.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                ContainerModCons.Width = Unit.Percentage(90)
                ContainerModCons.HighLight = False
                ContainerModCons.CodeField = "CODICE"
                ContainerModCons.DescriptionField = "DESCRIZIONE"

                ' After a carrier change, delivery mode is derived again from holder, billing
                ' customer and then the new carrier, ignoring request and documents. If none has
                ' one, the lookup starts empty.
                If If(Request("cambiovettore"), "").Trim = "true" Then
                    If If(ObjClientePrimario.AttributiFinanziari.ModalitaConsegna, "").Trim <> "" Then
                        ContainerModCons.Value = ObjClientePrimario.AttributiFinanziari.ModalitaConsegna
                    ElseIf If(ObjClienteSecondario.AttributiFinanziari.ModalitaConsegna, "").Trim <> "" Then
                        ContainerModCons.Value = If(ObjClienteSecondario.AttributiFinanziari.ModalitaConsegna, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.ModalitaConsegna, "").Trim <> "" Then
                        ContainerModCons.Value = If(ObjVettore.AttributiFinanziari.ModalitaConsegna, "").Trim
                    End If
                Else
                    ' Otherwise the order is request, stored header, DDT, preparation, order,
                    ' holder, billing customer, carrier.
                    If If(Request("modalitaconsegna"), "").Trim <> "" Then
                        ContainerModCons.Value = If(Request("modalitaconsegna"), "")
                    ElseIf TestataFattura.Chiave > 0 Then
                        ContainerModCons.Value = TestataFattura.ModalitaConsegna
                    ElseIf ObjDdt.Chiave > 0 Then
                        ContainerModCons.Value = ObjDdt.ModalitaConsegna
                    ElseIf ObjAllestmento.Chiave > 0 Then
                        ContainerModCons.Value = ObjAllestmento.ModalitaConsegna
                    ElseIf ObjOrdine.Chiave > 0 Then
                        ContainerModCons.Value = ObjOrdine.ModalitaConsegna
                    ElseIf If(ObjClientePrimario.AttributiFinanziari.ModalitaConsegna, "").Trim <> "" Then
                        ContainerModCons.Value = ObjClientePrimario.AttributiFinanziari.ModalitaConsegna
                    ElseIf If(ObjClienteSecondario.AttributiFinanziari.ModalitaConsegna, "").Trim <> "" Then
                        ContainerModCons.Value = If(ObjClienteSecondario.AttributiFinanziari.ModalitaConsegna, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.ModalitaConsegna, "").Trim <> "" Then
                        ContainerModCons.Value = If(ObjVettore.AttributiFinanziari.ModalitaConsegna, "").Trim
                    End If
                End If
                CellaRigaTabellaTestata.Controls.Add(ContainerModCons)
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("modalitaspedizione") Then
                    CellaRigaTabellaTestata.Text = Language("modalitaspedizione")
                Else
                    CellaRigaTabellaTestata.Text = "modalitaspedizione"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                Dim ContainerModSped As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaModalitaSpedizione", "an_modsped", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ContainerModSped.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                ContainerModSped.Width = Unit.Percentage(90)
                ContainerModSped.HighLight = False
                ContainerModSped.CodeField = "CODICE"
                ContainerModSped.DescriptionField = "DESCRIZIONE"
                ' Shipping mode, from an_modsped, follows exactly the delivery-mode rules above,
                ' including the reset on a carrier change.
                If If(Request("cambiovettore"), "").Trim = "true" Then
                    If If(ObjClientePrimario.AttributiFinanziari.ModalitaSpedizione, "").Trim <> "" Then
                        ContainerModSped.Value = ObjClientePrimario.AttributiFinanziari.ModalitaSpedizione
                    ElseIf If(ObjClienteSecondario.AttributiFinanziari.ModalitaSpedizione, "").Trim <> "" Then
                        ContainerModSped.Value = If(ObjClienteSecondario.AttributiFinanziari.ModalitaSpedizione, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.ModalitaSpedizione, "").Trim <> "" Then
                        ContainerModSped.Value = If(ObjVettore.AttributiFinanziari.ModalitaSpedizione, "").Trim
                    End If
                Else
                    If If(Request("modalitaspedizione"), "").Trim <> "" Then
                        ContainerModSped.Value = If(Request("modalitaspedizione"), "")
                    ElseIf TestataFattura.Chiave > 0 Then
                        ContainerModSped.Value = TestataFattura.ModalitaSpedizione
                    ElseIf ObjDdt.Chiave > 0 Then
                        ContainerModSped.Value = ObjDdt.ModalitaSpedizione
                    ElseIf ObjAllestmento.Chiave > 0 Then
                        ContainerModSped.Value = ObjAllestmento.ModalitaSpedizione
                    ElseIf ObjOrdine.Chiave > 0 Then
                        ContainerModSped.Value = ObjOrdine.ModalitaSpedizione
                    ElseIf If(ObjClientePrimario.AttributiFinanziari.ModalitaSpedizione, "").Trim <> "" Then
                        ContainerModSped.Value = ObjClientePrimario.AttributiFinanziari.ModalitaSpedizione
                    ElseIf If(ObjClienteSecondario.AttributiFinanziari.ModalitaSpedizione, "").Trim <> "" Then
                        ContainerModSped.Value = If(ObjClienteSecondario.AttributiFinanziari.ModalitaSpedizione, "").Trim
                    ElseIf If(ObjVettore.AttributiFinanziari.ModalitaSpedizione, "").Trim <> "" Then
                        ContainerModSped.Value = If(ObjVettore.AttributiFinanziari.ModalitaSpedizione, "").Trim
                    End If
                End If
                CellaRigaTabellaTestata.Controls.Add(ContainerModSped)
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)

                RigaTabellaTestata = New TableRow
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("vettore") Then
                    CellaRigaTabellaTestata.Text = Language("vettore")
                Else
                    CellaRigaTabellaTestata.Text = "vettore"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                ' The carrier lookup lists only an_enti rows of type VETTORE. Choosing one reposts
                ' with cambiovettore=true, which takes the new code and applies delivery, shipping
                ' and goods-appearance defaults again.
                Dim ContainerVettore As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaVettore", "an_enti", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ContainerVettore.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                ContainerVettore.Width = Unit.Percentage(90)
                ContainerVettore.HighLight = False
                ContainerVettore.CodeField = "CODICE"
                ContainerVettore.DescriptionField = "RAGIONE"
                ContainerVettore.Filter = "TIPO='VETTORE'"
                ContainerVettore.Value = CodiceVettore
                ContainerVettore.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "&cambiovettore=true','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');"
                CellaRigaTabellaTestata.Controls.Add(ContainerVettore)
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("vettore") Then
                    CellaRigaTabellaTestata.Text = Language("vettore") & " 2"
                Else
                    CellaRigaTabellaTestata.Text = "vettore 2"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                Dim ContainerVettore2 As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaVettore2", "an_enti", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ContainerVettore2.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                ContainerVettore2.Width = Unit.Percentage(90)
                ContainerVettore2.HighLight = False
                ContainerVettore2.CodeField = "CODICE"
                ContainerVettore2.DescriptionField = "RAGIONE"
                ContainerVettore2.Filter = "TIPO='VETTORE'"
                ' The second carrier has a shorter chain (request, stored header, DDT, order) and
                ' ignores carrier changes.
                If If(Request("vettore2"), "").Trim <> "" Then
                    ContainerVettore2.Value = If(Request("vettore2"), "")
                ElseIf TestataFattura.Chiave > 0 Then
                    ContainerVettore2.Value = TestataFattura.Vettore2
                ElseIf ObjDdt.Chiave > 0 Then
                    ContainerVettore2.Value = ObjDdt.Vettore2
                ElseIf ObjOrdine.Chiave > 0 Then
                    ContainerVettore2.Value = ObjOrdine.Vettore2
                End If
                CellaRigaTabellaTestata.Controls.Add(ContainerVettore2)
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)

                ' The grouping row appears only under DDTASSOCIATE, the same condition that adds
                ' raggrupparighe to the url.
                If Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso CBool(Login.ParametriAziendali("DDTASSOCIATE")) Then
                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("raggrupparighe") Then
                        CellaRigaTabellaTestata.Text = Language("raggrupparighe")
                    Else
                        CellaRigaTabellaTestata.Text = "raggrupparighe"
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    Dim DropRaggruppaRighe As New DropDownList
                    DropRaggruppaRighe.Width = Unit.Percentage(90)
                    DropRaggruppaRighe.ID = "DropRaggruppaRighe"
                    DropRaggruppaRighe.CssClass = "InputWhite"
                    Dim opzioneraggrup As New ListItem
                    If Language.ContainsKey("nessuno") Then
                        opzioneraggrup.Text = Language("nessuno")
                    Else
                        opzioneraggrup.Text = "nessuno"
                    End If
                    opzioneraggrup.Value = CStr(CInt(FunzioniFattureVendita.RaggrupaRighe.nonselezionato))
                    DropRaggruppaRighe.Items.Add(opzioneraggrup)
                    opzioneraggrup = New ListItem
                    If Language.ContainsKey("nonraggruppare") Then
                        opzioneraggrup.Text = Language("nonraggruppare")
                    Else
                        opzioneraggrup.Text = "nonraggruppare"
                    End If
                    opzioneraggrup.Value = CStr(CInt(FunzioniFattureVendita.RaggrupaRighe.nonraggruppare))
                    DropRaggruppaRighe.Items.Add(opzioneraggrup)
                    opzioneraggrup = New ListItem
                    If Language.ContainsKey("raggruppa") Then
                        opzioneraggrup.Text = Language("raggruppa")
                    Else
                        opzioneraggrup.Text = "raggruppa"
                    End If
                    opzioneraggrup.Value = CStr(CInt(FunzioniFattureVendita.RaggrupaRighe.raggruppa))
                    DropRaggruppaRighe.Items.Add(opzioneraggrup)
                    ' The request's choice wins. Otherwise a stored choice other than
                    ' nonselezionato is kept, and nonselezionato defers to the reason's
                    ' RaggDDTInFattura: True picks raggruppa, False nonraggruppare. The two Ifs
                    ' exclude each other, so exactly one applies.
                    If If(Request("raggrupparighe"), "").Trim <> "" Then
                        DropRaggruppaRighe.SelectedValue = If(Request("raggrupparighe"), "")
                    Else
                        If TestataFattura.RaggruppaRighe = FunzioniFattureVendita.RaggrupaRighe.nonselezionato Then
                            'non ho alcun raggruppamento, valorizzo l'opzione in base al default nell'an_causaliven
                            If ObjCausale.RaggDDTInFattura = True Then
                                DropRaggruppaRighe.SelectedValue = CStr(CInt(FunzioniFattureVendita.RaggrupaRighe.raggruppa))
                            End If
                            If ObjCausale.RaggDDTInFattura = False Then
                                DropRaggruppaRighe.SelectedValue = CStr(CInt(FunzioniFattureVendita.RaggrupaRighe.nonraggruppare))
                            End If
                        Else
                            DropRaggruppaRighe.SelectedValue = CStr(CInt(TestataFattura.RaggruppaRighe))
                        End If
                    End If
                    CellaRigaTabellaTestata.Controls.Add(DropRaggruppaRighe)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.ColumnSpan = 2
                    CellaRigaTabellaTestata.Text = "&nbsp;"
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    TabellaTestata.Rows.Add(RigaTabellaTestata)
                End If

                '  'FINE MODALITà SPEDIZIONE/CONSEGNA,VETTORE , VETTORE2




                CellaRigaTabellaPrincipale.Controls.Add(TabellaTestata)
                ' This closes the first section; the next inner table holds the parties.
                RigaTabellaPrincipale.Cells.Add(CellaRigaTabellaPrincipale)
                TabellaPrincipale.Rows.Add(RigaTabellaPrincipale)
                RigaTabellaPrincipale = New TableRow
                CellaRigaTabellaPrincipale = New TableCell
                CellaRigaTabellaPrincipale.CssClass = "PadCell"
                TabellaTestata = New Table
                TabellaTestata.ID = "TabellaTestata"
                TabellaTestata.CssClass = "WhiteTable"
                TabellaTestata.Width = Unit.Percentage(100)
                TabellaTestata.CellPadding = 1
                TabellaTestata.CellSpacing = 0
                '  'COMPONENTI DI UTILITY PER LA RICERCA DEL NOME TABELLA AZIENDALIZZATA DI INDIRIZZO DEL CLIENTE FATTURAZIONE E DEL CLIENTE SPEDIZIONE----
                Dim CountIndirizzi As Integer = 0
                ' The address counts below take only rows whose STATO is null or empty.
                Dim FiltroIndirizziAnnullati As New Specialized.StringCollection
                FiltroIndirizziAnnullati.Add("(STATO IS NULL OR STATO='')")

                ' The holder's own rows appear only when holder and billing customer differ,
                ' matching the url's contattorifintestatario branch.
                If CodiceIntestatario <> CodiceClieFatt Then
                    ' 'SE I DUE CODICI SONO DIVERSI MOSTRO IL CONTATTO E INDIRIZIO DELL'INTESTATARIO NELLA TESTATA
                    '  'INSERIRE CONTATTO DI RIFERIMENTO E INDIRIZZO
                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("intestatario") Then
                        CellaRigaTabellaTestata.Text = Language("intestatario")
                    Else
                        CellaRigaTabellaTestata.Text = "intestatario"
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Width = Unit.Percentage(35)
                    ' CodiceIntestatario is normally set. The stored original holder and then the
                    ' holder record are fallbacks for the displayed name.
                    If CodiceIntestatario <> "" Then
                        CellaRigaTabellaTestata.Text = CodiceIntestatario & " - " & Utility.GetCodeValue(DBData, "an_enti", CodiceIntestatario, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                    Else
                        If If(Request("azione"), "") = "modificatestata" AndAlso TestataFattura.IntestatarioOriginale <> "" Then
                            CellaRigaTabellaTestata.Text = TestataFattura.IntestatarioOriginale & " - " & Utility.GetCodeValue(DBData, "an_enti", TestataFattura.IntestatarioOriginale, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                        Else
                            CellaRigaTabellaTestata.Text = ObjClientePrimario.Codice & " - " & ObjClientePrimario.RagioneSociale
                        End If
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("contattoriferimento") Then
                        CellaRigaTabellaTestata.Text = Language("contattoriferimento")
                    Else
                        CellaRigaTabellaTestata.Text = "contattoriferimento"
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Width = Unit.Percentage(35)
                    ' Contacts come from an_enti_cont and show only their description.
                    Dim ContainerContattoRifInt As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaContattoRifIntestatario", "an_enti_cont", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    ContainerContattoRifInt.CodeField = "CODICE"
                    ContainerContattoRifInt.DescriptionField = "DESCRIZIONE"
                    ContainerContattoRifInt.VisualizzaValue = ModalitaVisualizza.Descrizione
                    ContainerContattoRifInt.Width = Unit.Percentage(90)
                    ' Contacts are limited to the holder's element. The value comes from the
                    ' request, else from the stored header's contact when positive.
                    If CodiceIntestatario <> "" Then
                        ContainerContattoRifInt.Filter = "ELEMENTO='" & CodiceIntestatario & "'"
                    Else
                        If If(Request("azione"), "") = "modificatestata" AndAlso TestataFattura.IntestatarioOriginale <> "" Then
                            ContainerContattoRifInt.Filter = "ELEMENTO='" & TestataFattura.IntestatarioOriginale & "'"
                        Else
                            ContainerContattoRifInt.Filter = "ELEMENTO='" & ObjClientePrimario.Codice & "'"
                        End If
                    End If
                    If If(Request("contattorifintestatario"), "").Trim <> "" Then
                        ContainerContattoRifInt.Value = Request("contattorifintestatario")
                    ElseIf TestataFattura.ContattoRifIntestatario > 0 Then
                        ContainerContattoRifInt.Value = CStr(TestataFattura.ContattoRifIntestatario)
                    End If
                    CellaRigaTabellaTestata.Controls.Add(ContainerContattoRifInt)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    TabellaTestata.Rows.Add(RigaTabellaTestata)

                    Dim CodiceIndirizzoIntestatario As Integer = 0
                    ' An address is chosen only when the holder has addresses: request, stored
                    ' header, then the first registry address. It must exist, or the form aborts,
                    ' and it must belong to the holder. An address 57 owned by another element is
                    ' looked up, fails the owner test and is reset to 0, so the lookup starts
                    ' empty.
                    If If(ObjClientePrimario.Codice, "").Trim <> "" AndAlso ObjClientePrimario.Indirizzi.Count > 0 Then
                        If If(Request("indirizzointestatario"), "").Trim <> "" Then
                            CodiceIndirizzoIntestatario = Integer.Parse(Request("indirizzointestatario"))
                        ElseIf TestataFattura.IndirizzoIntestatario > 0 Then
                            CodiceIndirizzoIntestatario = Integer.Parse(CStr(TestataFattura.IndirizzoIntestatario))
                        Else
                            CodiceIndirizzoIntestatario = CInt(ObjClientePrimario.Indirizzi(0).Codice)
                        End If
                        If CodiceIndirizzoIntestatario > 0 Then
                            Dim objIndirizzoIntestatario As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CodiceIndirizzoIntestatario)
                            If objIndirizzoIntestatario.Codice <= 0 Then
                                Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & CodiceIndirizzoIntestatario)
                            Else
                                If If(objIndirizzoIntestatario.Elemento, "").Trim <> If(ObjClientePrimario.Codice, "").Trim Then
                                    CodiceIndirizzoIntestatario = 0
                                End If
                            End If
                        End If
                    End If
                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    Dim LabelIndirizzoIntestatario As New Label
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("indirizzo") Then
                        LabelIndirizzoIntestatario.Text = Language("indirizzo")
                    Else
                        LabelIndirizzoIntestatario.Text = "indirizzo"
                    End If
                    LabelIndirizzoIntestatario.Text &= "&nbsp;"
                    CellaRigaTabellaTestata.Controls.Add(LabelIndirizzoIntestatario)
                    ' When the holder has more than one address with blank STATO, the label gets a
                    ' warning tooltip and a ButtonError marker.
                    CountIndirizzi = CInt(Utility.GetCodeValue(DBData, "an_enti_indi", ObjClientePrimario.Codice, "ELEMENTO", "COUNT(INDIRIZZO)", True, FiltroIndirizziAnnullati, "", -1))
                    If CountIndirizzi > 1 Then
                        If Language.ContainsKey("at_indirizzi") Then
                            CellaRigaTabellaTestata.ToolTip = Language("at_indirizzi")
                        Else
                            CellaRigaTabellaTestata.ToolTip = "Attenzione: è presente più di un indirizzo"
                        End If
                        Dim ButtonErrore As New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonErrore.Attributes.Add("class", "ButtonError")
                        CellaRigaTabellaTestata.Controls.Add(ButtonErrore)
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.ColumnSpan = 3
                    Dim ContainerIndirizzoIntestatario As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaIndirizzoIntestatario", "an_enti_indi", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    ContainerIndirizzoIntestatario.Width = Unit.Percentage(95)
                    ContainerIndirizzoIntestatario.CodeField = "CODICE"
                    ' Each address is described as its description followed by street, number and
                    ' locality in brackets, built in SQL by CONCAT.
                    ContainerIndirizzoIntestatario.DescriptionField = "CONCAT(DESCRIZIONE,' (',INDIRIZZO,' ',CIVICO,' ',LOCALITA,')')"
                    ContainerIndirizzoIntestatario.VisualizzaValue = ModalitaVisualizza.Descrizione
                    ContainerIndirizzoIntestatario.Filter = "ELEMENTO='" & ObjClientePrimario.Codice & "'"
                    If CodiceIndirizzoIntestatario > 0 Then
                        ContainerIndirizzoIntestatario.Value = CStr(CodiceIndirizzoIntestatario)
                    End If
                    CellaRigaTabellaTestata.Controls.Add(ContainerIndirizzoIntestatario)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    TabellaTestata.Rows.Add(RigaTabellaTestata)
                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.ColumnSpan = 4
                    CellaRigaTabellaTestata.Text = "&nbsp;"
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    TabellaTestata.Rows.Add(RigaTabellaTestata)
                End If

                RigaTabellaTestata = New TableRow
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("clientefatturazione") Then
                    CellaRigaTabellaTestata.Text = Language("clientefatturazione")
                Else
                    CellaRigaTabellaTestata.Text = "clientefatturazione"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(35)
                ' The billing customer shown is CodiceClieFatt, else the stored header's in edit
                ' mode, else the holder's registered billing customer, else the holder.
                If CodiceClieFatt <> "" Then
                    CellaRigaTabellaTestata.Text = CodiceClieFatt & " - " & Utility.GetCodeValue(DBData, "an_enti", CodiceClieFatt, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                Else
                    If If(Request("azione"), "") = "modificatestata" AndAlso TestataFattura.ClienteFatturazione <> "" Then
                        CellaRigaTabellaTestata.Text = TestataFattura.ClienteFatturazione & " - " & Utility.GetCodeValue(DBData, "an_enti", TestataFattura.ClienteFatturazione, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                    Else
                        If If(ObjClientePrimario.ClienteFatturazione, "").Trim <> "" Then
                            CellaRigaTabellaTestata.Text = ObjClientePrimario.ClienteFatturazione & " - " & Utility.GetCodeValue(DBData, "an_enti", ObjClientePrimario.ClienteFatturazione, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                        Else
                            CellaRigaTabellaTestata.Text = ObjClientePrimario.Codice & " - " & ObjClientePrimario.RagioneSociale
                        End If
                    End If
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("contattoriferimento") Then
                    CellaRigaTabellaTestata.Text = Language("contattoriferimento")
                Else
                    CellaRigaTabellaTestata.Text = "contattoriferimento"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(35)
                Dim ContainerContattoRifFatt As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaContattoRifFatturazione", "an_enti_cont", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ContainerContattoRifFatt.CodeField = "CODICE"
                ContainerContattoRifFatt.DescriptionField = "DESCRIZIONE"
                ContainerContattoRifFatt.VisualizzaValue = ModalitaVisualizza.Descrizione
                ContainerContattoRifFatt.Width = Unit.Percentage(90)
                ' The contact filter uses the same precedence as the display, so contacts belong
                ' to the customer shown. The value comes from request, stored header, DDT, then
                ' order.
                If CodiceClieFatt <> "" Then
                    ContainerContattoRifFatt.Filter = "ELEMENTO='" & CodiceClieFatt & "'"
                Else
                    If If(Request("azione"), "") = "modificatestata" AndAlso TestataFattura.ClienteFatturazione <> "" Then
                        ContainerContattoRifFatt.Filter = "ELEMENTO='" & TestataFattura.ClienteFatturazione & "'"
                    Else
                        If If(ObjClientePrimario.ClienteFatturazione, "").Trim <> "" Then
                            ContainerContattoRifFatt.Filter = "ELEMENTO='" & ObjClientePrimario.ClienteFatturazione & "'"
                        Else
                            ContainerContattoRifFatt.Filter = "ELEMENTO='" & ObjClientePrimario.Codice & "'"
                        End If
                    End If
                End If
                If If(Request("contattoriffatturazione"), "").Trim <> "" Then
                    ContainerContattoRifFatt.Value = Request("contattoriffatturazione")
                ElseIf TestataFattura.ContattoRifFatturazione > 0 Then
                    ContainerContattoRifFatt.Value = CStr(TestataFattura.ContattoRifFatturazione)
                ElseIf ObjDdt.Chiave > 0 AndAlso ObjDdt.ContattoRifFatturazione > 0 Then
                    ContainerContattoRifFatt.Value = CStr(ObjDdt.ContattoRifFatturazione)
                ElseIf ObjOrdine.Chiave > 0 AndAlso ObjOrdine.ContattoRifFatturazione > 0 Then
                    ContainerContattoRifFatt.Value = CStr(ObjOrdine.ContattoRifFatturazione)
                End If
                CellaRigaTabellaTestata.Controls.Add(ContainerContattoRifFatt)
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)

                Dim CodiceIndirizzoClieFatt As Integer = 0
                ' The billing address uses the holder's rules applied to ObjClienteSecondario,
                ' including the existence check and the owner reset to 0.
                If If(ObjClienteSecondario.Codice, "").Trim <> "" AndAlso ObjClienteSecondario.Indirizzi.Count > 0 Then
                    If If(Request("indirizzocliefatt"), "").Trim <> "" Then
                        CodiceIndirizzoClieFatt = Integer.Parse(Request("indirizzocliefatt"))
                    ElseIf TestataFattura.IndirizzoClieFatt > 0 Then
                        CodiceIndirizzoClieFatt = Integer.Parse(CStr(TestataFattura.IndirizzoClieFatt))
                    Else
                        CodiceIndirizzoClieFatt = CInt(ObjClienteSecondario.Indirizzi(0).Codice)
                    End If
                    If CodiceIndirizzoClieFatt > 0 Then
                        Dim objIndirizzoClieFatt As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CodiceIndirizzoClieFatt)
                        If objIndirizzoClieFatt.Codice <= 0 Then
                            Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & CodiceIndirizzoClieFatt)
                        Else
                            If If(objIndirizzoClieFatt.Elemento, "").Trim <> If(ObjClienteSecondario.Codice, "").Trim Then
                                CodiceIndirizzoClieFatt = 0
                            End If
                        End If
                    End If
                End If
                RigaTabellaTestata = New TableRow
                CellaRigaTabellaTestata = New TableCell
                Dim LabelIndirizzoClieFatt As New Label
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("indirizzo") Then
                    LabelIndirizzoClieFatt.Text = Language("indirizzo")
                Else
                    LabelIndirizzoClieFatt.Text = "indirizzo"
                End If
                LabelIndirizzoClieFatt.Text &= "&nbsp;"
                CellaRigaTabellaTestata.Controls.Add(LabelIndirizzoClieFatt)

                ' The multiple-address warning is computed the same way for the billing customer.
                CountIndirizzi = CInt(Utility.GetCodeValue(DBData, "an_enti_indi", ObjClienteSecondario.Codice, "ELEMENTO", "COUNT(INDIRIZZO)", True, FiltroIndirizziAnnullati, "", -1))

                If CountIndirizzi > 1 Then
                    If Language.ContainsKey("at_indirizzi") Then
                        CellaRigaTabellaTestata.ToolTip = Language("at_indirizzi")
                    Else
                        CellaRigaTabellaTestata.ToolTip = "Attenzione: è presente più di un indirizzo"
                    End If
                    Dim ButtonErrore As New System.Web.UI.HtmlControls.HtmlInputButton
                    ButtonErrore.Attributes.Add("class", "ButtonError")
                    CellaRigaTabellaTestata.Controls.Add(ButtonErrore)
                End If

                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.ColumnSpan = 3
                Dim ContainerIndirizzoClieFatt As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaIndirizzoClieFatt", "an_enti_indi", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ContainerIndirizzoClieFatt.Width = Unit.Percentage(95)
                ContainerIndirizzoClieFatt.CodeField = "CODICE"
                ContainerIndirizzoClieFatt.DescriptionField = "CONCAT(DESCRIZIONE,' (',INDIRIZZO,' ',CIVICO,' ',LOCALITA,')')"
                ContainerIndirizzoClieFatt.VisualizzaValue = ModalitaVisualizza.Descrizione
                ContainerIndirizzoClieFatt.Filter = "ELEMENTO='" & ObjClienteSecondario.Codice & "'"
                If CodiceIndirizzoClieFatt > 0 Then
                    ContainerIndirizzoClieFatt.Value = CStr(CodiceIndirizzoClieFatt)
                End If
                CellaRigaTabellaTestata.Controls.Add(ContainerIndirizzoClieFatt)
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)
                RigaTabellaTestata = New TableRow
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.ColumnSpan = 4
                CellaRigaTabellaTestata.Text = "&nbsp;"
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)

                '  'INSERIMENTO DATI SPEDIZIONE

                Dim RicercaClieSped As PopUpRicerca.PopupRicerca = Nothing

                ' NascondiClieSped defaults to True, and NONFILTCLIESPED set to True turns it off.
                ' When on, the shipping lookup lists only elements billed to the billing customer,
                ' and a source document supplies its holder. When off, the owner of the document's
                ' alternative address is used.
                Dim NascondiClieSped As Boolean = True

                If ListaParametri.ContainsKey("NONFILTCLIESPED") AndAlso If(ListaParametri("NONFILTCLIESPED"), "").Trim <> "" Then
                    NascondiClieSped = Not Boolean.Parse(ListaParametri("NONFILTCLIESPED"))
                End If
                If If(Request("azione"), "").Trim <> "fatturazionecentralizzata" Then
                    Dim ClieSpedCodice As String = ""

                    ' Shipping-customer order: request, the first comma entry of the stored
                    ' reference ('E1,E2' gives E1), DDT, preparation, order, then CodiceClieSped
                    ' from the caller, then the holder.
                    If If(Request("rifcliesped"), "").Trim <> "" Then
                        ClieSpedCodice = Request("rifcliesped")
                    ElseIf If(TestataFattura.RifClieSped, "").Trim <> "" Then
                        ClieSpedCodice = TestataFattura.RifClieSped.Split(","c)(0)
                    ElseIf ObjDdt.Chiave > 0 Then
                        If NascondiClieSped Then
                            ClieSpedCodice = ObjDdt.IntestatarioOriginale
                        Else
                            Dim CodiceIndirizzo As Integer = 0
                            Dim ObjIndirizzo As New FunzioniElementi.AnagraficaIndirizzo
                            ' The alternative address is held as text. Non-integer text skips the
                            ' lookup, and an Elemento that is still Nothing falls back to the
                            ' document's holder.
                            If Integer.TryParse(ObjDdt.IndirizzoAlternativo, CodiceIndirizzo) Then
                                ObjIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CodiceIndirizzo)
                            End If
                            If ObjIndirizzo.Elemento Is Nothing Then
                                ClieSpedCodice = ObjDdt.IntestatarioOriginale
                            Else
                                ClieSpedCodice = ObjIndirizzo.Elemento
                            End If
                        End If
                    ElseIf ObjAllestmento.Chiave > 0 Then
                        If NascondiClieSped Then
                            ClieSpedCodice = ObjAllestmento.Intestatario
                        Else
                            Dim CodiceIndirizzo As Integer = 0
                            Dim ObjIndirizzo As New FunzioniElementi.AnagraficaIndirizzo
                            If Integer.TryParse(ObjAllestmento.IndirizzoAlternativo, CodiceIndirizzo) Then
                                ObjIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CodiceIndirizzo)
                            End If
                            If ObjIndirizzo.Elemento Is Nothing Then
                                ClieSpedCodice = ObjAllestmento.Intestatario
                            Else
                                ClieSpedCodice = ObjIndirizzo.Elemento
                            End If
                        End If
                    ElseIf ObjOrdine.Chiave > 0 Then
                        If NascondiClieSped Then
                            ClieSpedCodice = ObjOrdine.IntestatarioOriginale
                        Else
                            Dim CodiceIndirizzo As Integer = 0
                            Dim ObjIndirizzo As New FunzioniElementi.AnagraficaIndirizzo
                            If Integer.TryParse(ObjOrdine.IndirizzoAlternativo, CodiceIndirizzo) Then
                                ObjIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CodiceIndirizzo)
                            End If
                            If ObjIndirizzo.Elemento Is Nothing Then
                                ClieSpedCodice = ObjOrdine.IntestatarioOriginale
                            Else
                                ClieSpedCodice = ObjIndirizzo.Elemento
                            End If
                        End If
                    ElseIf CodiceClieSped <> "" Then
                        ClieSpedCodice = CodiceClieSped
                    Else
                        ClieSpedCodice = ObjClientePrimario.Codice
                    End If

                    ' The chosen shipping customer must exist in the registry, or the form aborts.
                    Dim ObjClieSped As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, ClieSpedCodice, FunzioniElementi.ModalitaRecuperoindirizzi.nessuno, False, False, False, False, False)

                    If If(ObjClieSped.Codice, "").Trim = "" Then
                        Throw New Exception("er_ClieSped_" & ClieSpedCodice)
                    End If
                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("spedizione") Then
                        CellaRigaTabellaTestata.Text = Language("spedizione")
                    Else
                        CellaRigaTabellaTestata.Text = "spedizione"
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    ' The shipping-customer lookup reads an_enti by code and business name.
                    RicercaClieSped = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaRifClieSped", "an_enti", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    RicercaClieSped.CodeField = "CODICE"
                    RicercaClieSped.DescriptionField = "RAGIONE"
                    RicercaClieSped.Width = Unit.Percentage(90)
                    ' The filter applies only while NascondiClieSped is on; otherwise any element
                    ' can be picked.
                    If NascondiClieSped Then
                        RicercaClieSped.Filter = "CLIENTEFATTURAZIONE='" & ObjClienteSecondario.Codice & "'"
                    End If
                    If If(ClieSpedCodice, "").Trim <> "" Then
                        RicercaClieSped.Value = ClieSpedCodice
                    End If
                    ' Choosing a shipping customer reposts with no flag. The new code reaches the
                    ' next round through rifcliesped, and contacts and addresses are rebuilt for
                    ' it.
                    RicercaClieSped.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');"
                    CellaRigaTabellaTestata.Controls.Add(RicercaClieSped)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    ' The row joins the table before its contact cells are added. They still
                    ' render in it, because the same row object receives them.
                    TabellaTestata.Rows.Add(RigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("contattoriferimento") Then
                        CellaRigaTabellaTestata.Text = Language("contattoriferimento")
                    Else
                        CellaRigaTabellaTestata.Text = "contattoriferimento"
                    End If

                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    Dim ContainerContattoRifSped As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaContattoRifSpedizione", "an_enti_cont", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    ContainerContattoRifSped.CodeField = "CODICE"
                    ContainerContattoRifSped.DescriptionField = "DESCRIZIONE"
                    ContainerContattoRifSped.VisualizzaValue = ModalitaVisualizza.Descrizione
                    ContainerContattoRifSped.Width = Unit.Percentage(90)
                    ' Contacts are filtered to the shipping customer, and the value follows
                    ' request, stored header, DDT, order.
                    ContainerContattoRifSped.Filter = "ELEMENTO='" & ClieSpedCodice & "'"

                    If If(Request("contattorifspedizione"), "").Trim <> "" Then
                        ContainerContattoRifSped.Value = Request("contattorifspedizione")
                    ElseIf TestataFattura.ContattoRiFSpedizione > 0 Then
                        ContainerContattoRifSped.Value = CStr(TestataFattura.ContattoRiFSpedizione)
                    ElseIf ObjDdt.Chiave > 0 AndAlso ObjDdt.ContattoRiFSpedizione > 0 Then
                        ContainerContattoRifSped.Value = CStr(ObjDdt.ContattoRiFSpedizione)
                    ElseIf ObjOrdine.Chiave > 0 AndAlso ObjOrdine.ContattoRiFSpedizione > 0 Then
                        ContainerContattoRifSped.Value = CStr(ObjOrdine.ContattoRiFSpedizione)
                    End If
                    CellaRigaTabellaTestata.Controls.Add(ContainerContattoRifSped)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)

                    Dim CodiceIndirizzoClieSped As Integer = 0
                    ' Shipping address: request, stored header, then a positive alternative
                    ' address from DDT, preparation or order when NascondiClieSped is off. For
                    ' complaint notes the DDT's or order's alternative address is used whatever
                    ' the flag, else the first registry address. CDbl throws on non-numeric text.
                    If If(ObjClieSped.Codice, "").Trim <> "" AndAlso ObjClieSped.Indirizzi.Count > 0 Then
                        If If(Request("indirizzocliesped"), "").Trim <> "" Then
                            CodiceIndirizzoClieSped = Integer.Parse(Request("indirizzocliesped"))
                        ElseIf TestataFattura.IndirizzoClieSped > 0 Then
                            CodiceIndirizzoClieSped = TestataFattura.IndirizzoClieSped
                        Else
                            If ObjDdt.Chiave > 0 AndAlso If(ObjDdt.IndirizzoAlternativo, "").Trim <> "" AndAlso CDbl(ObjDdt.IndirizzoAlternativo) > 0 AndAlso NascondiClieSped = False Then
                                CodiceIndirizzoClieSped = CInt(ObjDdt.IndirizzoAlternativo)
                            ElseIf ObjAllestmento.Chiave > 0 AndAlso If(ObjAllestmento.IndirizzoAlternativo, "").Trim <> "" AndAlso CDbl(ObjAllestmento.IndirizzoAlternativo) > 0 AndAlso NascondiClieSped = False Then
                                CodiceIndirizzoClieSped = CInt(ObjAllestmento.IndirizzoAlternativo)
                            ElseIf ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.IndirizzoAlternativo, "").Trim <> "" AndAlso CDbl(ObjOrdine.IndirizzoAlternativo) > 0 AndAlso NascondiClieSped = False Then
                                CodiceIndirizzoClieSped = CInt(ObjOrdine.IndirizzoAlternativo)
                            ElseIf If(Request("azione"), "").Trim = "creanotacdareclamo" Then
                                If ObjDdt.Chiave > 0 AndAlso If(ObjDdt.IndirizzoAlternativo, "").Trim <> "" AndAlso CDbl(ObjDdt.IndirizzoAlternativo) > 0 Then
                                    CodiceIndirizzoClieSped = CInt(ObjDdt.IndirizzoAlternativo)
                                ElseIf ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.IndirizzoAlternativo, "").Trim <> "" AndAlso CDbl(ObjOrdine.IndirizzoAlternativo) > 0 Then
                                    CodiceIndirizzoClieSped = CInt(ObjOrdine.IndirizzoAlternativo)
                                End If
                            Else
                                CodiceIndirizzoClieSped = CInt(ObjClieSped.Indirizzi(0).Codice)
                            End If
                        End If
                        ' Like the other addresses, it must exist and belong to the shipping
                        ' customer, or it is reset to 0.
                        If CodiceIndirizzoClieSped > 0 Then
                            Dim objIndirizzoClieSpe As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CodiceIndirizzoClieSped)
                            If objIndirizzoClieSpe.Codice <= 0 Then
                                Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & CodiceIndirizzoClieSped)
                            Else
                                If If(objIndirizzoClieSpe.Elemento, "").Trim <> If(ObjClieSped.Codice, "").Trim Then
                                    CodiceIndirizzoClieSped = 0
                                End If
                            End If
                        End If
                    End If

                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    Dim LabelIndirizzoClieSped As New Label
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("indirizzo") Then
                        LabelIndirizzoClieSped.Text = Language("indirizzo")
                    Else
                        LabelIndirizzoClieSped.Text = "indirizzo"
                    End If
                    LabelIndirizzoClieSped.Text &= "&nbsp;"
                    CellaRigaTabellaTestata.Controls.Add(LabelIndirizzoClieSped)

                    ' The warning here counts the shipping customer's addresses; its fallback
                    ' tooltip is the translation key itself.
                    CountIndirizzi = CInt(Utility.GetCodeValue(DBData, "an_enti_indi", ObjClieSped.Codice, "ELEMENTO", "COUNT(INDIRIZZO)", True, FiltroIndirizziAnnullati, "", -1))

                    If CountIndirizzi > 1 Then
                        If Language.ContainsKey("at_indirizzi") Then
                            CellaRigaTabellaTestata.ToolTip = Language("at_indirizzi")
                        Else
                            CellaRigaTabellaTestata.ToolTip = "at_indirizzi"
                        End If

                        Dim ButtonErrore As New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonErrore.Attributes.Add("class", "ButtonError")
                        CellaRigaTabellaTestata.Controls.Add(ButtonErrore)
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.ColumnSpan = 3
                    Dim ContainerIndirizzoClieSped As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaIndirizzoClieSped", "an_enti_indi", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    ContainerIndirizzoClieSped.Width = Unit.Percentage(95)
                    ContainerIndirizzoClieSped.CodeField = "CODICE"
                    ContainerIndirizzoClieSped.DescriptionField = "CONCAT(DESCRIZIONE,' (',INDIRIZZO,' ',CIVICO,' ',LOCALITA,')')"
                    ContainerIndirizzoClieSped.VisualizzaValue = ModalitaVisualizza.Descrizione
                    ContainerIndirizzoClieSped.Filter = "ELEMENTO='" & ClieSpedCodice & "'"
                    If CodiceIndirizzoClieSped > 0 Then
                        ContainerIndirizzoClieSped.Value = CStr(CodiceIndirizzoClieSped)
                    End If
                    CellaRigaTabellaTestata.Controls.Add(ContainerIndirizzoClieSped)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    TabellaTestata.Rows.Add(RigaTabellaTestata)
                End If
            End If
            ' In centralized invoicing the section break above is skipped, so the first inner
            ' table is attached only here and holds the terms rows too.
            CellaRigaTabellaPrincipale.Controls.Add(TabellaTestata)
            RigaTabellaPrincipale.Cells.Add(CellaRigaTabellaPrincipale)
            TabellaPrincipale.Rows.Add(RigaTabellaPrincipale)
            RigaTabellaPrincipale = New TableRow
            CellaRigaTabellaPrincipale = New TableCell
            CellaRigaTabellaPrincipale.CssClass = "PadCell"
            TabellaTestata = New Table
            TabellaTestata.ID = "TabellaTestata"
            TabellaTestata.CssClass = "WhiteTable"
            TabellaTestata.Width = Unit.Percentage(100)
            TabellaTestata.CellPadding = 1
            TabellaTestata.CellSpacing = 0

            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            CellaRigaTabellaTestata.Width = Unit.Percentage(15)
            If Language.ContainsKey("bancaappoggio") Then
                CellaRigaTabellaTestata.Text = Language("bancaappoggio")
            Else
                CellaRigaTabellaTestata.Text = "bancaappoggio"
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.Width = Unit.Percentage(35)
            ' Company banks are read through the system connection string, not the company
            ' database. The built-in company filter is off and an explicit CODICEAZIENDA filter
            ' selects the current company.
            Dim ContainerBancaApp As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaBancaAppoggio", "an_aziende_bank", Me.ClientID & "_Container4", Me.Login.DBString, Application, Me.ClientID & "_Container5", False, Nothing)
            ContainerBancaApp.FiltraDitta = False
            ContainerBancaApp.Filter = "CODICEAZIENDA='" & Login.Azienda & "'"
            ContainerBancaApp.CodeField = "CODICEBANCA"
            ContainerBancaApp.DescriptionField = "DESCRIZIONE"
            ContainerBancaApp.Width = Unit.Percentage(90)

            ' After a terms change the request's bank is skipped and the chain starts again:
            ' stored header, DDT, order, the new terms' bank, the billing customer's payment bank,
            ' then the company default. The default applies only outside edit mode and before the
            ' user has picked a bank.
            If If(Request("cambiomodpag"), "").Trim = "true" Then
                If TestataFattura.Chiave > 0 AndAlso If(TestataFattura.BancaAppoggio, "").Trim <> "" Then
                    ContainerBancaApp.Value = TestataFattura.BancaAppoggio
                ElseIf ObjDdt.Chiave > 0 AndAlso If(ObjDdt.BancaAppoggio, "").Trim <> "" Then
                    ContainerBancaApp.Value = ObjDdt.BancaAppoggio
                ElseIf ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.BancaAppoggio, "").Trim <> "" Then
                    ContainerBancaApp.Value = ObjOrdine.BancaAppoggio
                ElseIf If(ObjModPag.Codice, "").Trim <> "" AndAlso If(ObjModPag.BancaAppoggio, "").Trim <> "" Then
                    ContainerBancaApp.Value = If(ObjModPag.BancaAppoggio, "").Trim
                ElseIf ObjClienteSecondario.AttributiFinanziari.Codice > 0 AndAlso ObjClienteSecondario.AttributiFinanziari.BancaAppPag <> "" Then
                    ContainerBancaApp.Value = ObjClienteSecondario.AttributiFinanziari.BancaAppPag
                ElseIf If(Request("azione"), "").Trim <> "modificatestata" AndAlso If(Request("cambiatobancaapp"), "").Trim <> "true" Then
                    ' RecuperaBancaAziendaPredefinita is the only use of DBSys in this method.
                    ContainerBancaApp.Value = If(APW.RecuperaBancaAziendaPredefinita(DBSys).CodiceBanca, "").Trim
                End If
            Else
                ' Without a terms change the same chain applies, with the request's bank in front.
                If If(Request("bancaappoggio"), "").Trim <> "" Then
                    ContainerBancaApp.Value = Request("bancaappoggio")
                ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.BancaAppoggio, "").Trim <> "" Then
                    ContainerBancaApp.Value = TestataFattura.BancaAppoggio
                ElseIf ObjDdt.Chiave > 0 AndAlso If(ObjDdt.BancaAppoggio, "").Trim <> "" Then
                    ContainerBancaApp.Value = ObjDdt.BancaAppoggio
                ElseIf ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.BancaAppoggio, "").Trim <> "" Then
                    ContainerBancaApp.Value = ObjOrdine.BancaAppoggio
                ElseIf If(ObjModPag.Codice, "").Trim <> "" AndAlso If(ObjModPag.BancaAppoggio, "").Trim <> "" Then
                    ContainerBancaApp.Value = If(ObjModPag.BancaAppoggio, "").Trim
                ElseIf ObjClienteSecondario.AttributiFinanziari.Codice > 0 AndAlso ObjClienteSecondario.AttributiFinanziari.BancaAppPag <> "" Then
                    ContainerBancaApp.Value = ObjClienteSecondario.AttributiFinanziari.BancaAppPag
                ElseIf If(Request("azione"), "").Trim <> "modificatestata" AndAlso If(Request("cambiatobancaapp"), "").Trim <> "true" Then
                    ContainerBancaApp.Value = If(APW.RecuperaBancaAziendaPredefinita(DBSys).CodiceBanca, "").Trim
                End If
            End If
            ' The bank lookup reposts only while the default can still be reapplied. Its first use
            ' adds cambiatobancaapp=true, which then stays in the url.
            If If(Request("azione"), "").Trim <> "modificatestata" AndAlso If(Request("cambiatobancaapp"), "").Trim <> "true" Then
                ContainerBancaApp.OnChangeValue = "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "&cambiatobancaapp=true','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');"
            End If

            CellaRigaTabellaTestata.Controls.Add(ContainerBancaApp)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.Width = Unit.Percentage(15)
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("originemerce") Then
                CellaRigaTabellaTestata.Text = Language("originemerce")
            Else
                CellaRigaTabellaTestata.Text = "originemerce"
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.Width = Unit.Percentage(35)
            ' Origin of goods lists countries by ISO 3166 code, skipping rows with a blank code,
            ' not filtered by company. It comes from request, stored header, DDT, then order.
            Dim ContainerOrigineMerce As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaOrigineMerce", "an_nazioni", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            ContainerOrigineMerce.CodeField = "ISO3166"
            ContainerOrigineMerce.DescriptionField = "DESCRIZIONE"
            ContainerOrigineMerce.FiltraDitta = False
            ContainerOrigineMerce.Filter = "ISO3166<>''"
            ContainerOrigineMerce.Width = Unit.Percentage(90)
            If If(Request("originemerce"), "").Trim <> "" Then
                ContainerOrigineMerce.Value = Request("originemerce")
            ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.OrigineMerce, "").Trim <> "" Then
                ContainerOrigineMerce.Value = TestataFattura.OrigineMerce
            ElseIf ObjDdt.Chiave > 0 AndAlso If(ObjDdt.OrigineMerce, "").Trim <> "" Then
                ContainerOrigineMerce.Value = ObjDdt.OrigineMerce
            ElseIf ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.OrigineMerce, "").Trim <> "" Then
                ContainerOrigineMerce.Value = ObjOrdine.OrigineMerce
            End If
            CellaRigaTabellaTestata.Controls.Add(ContainerOrigineMerce)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            TabellaTestata.Rows.Add(RigaTabellaTestata)

            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            CellaRigaTabellaTestata.Width = Unit.Percentage(15)
            If Language.ContainsKey("bancacliente") Then
                CellaRigaTabellaTestata.Text = Language("bancacliente")
            Else
                CellaRigaTabellaTestata.Text = "bancacliente"
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.Width = Unit.Percentage(35)
            Dim ContainerBancaCliente As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaBancaCliente", "an_banche", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            ' Customer banks are picked without autocomplete and shown by description. The chain
            ' ends with the billing customer's bank.
            ContainerBancaCliente.AutoComplete = False
            ContainerBancaCliente.Width = Unit.Percentage(90)
            ContainerBancaCliente.VisualizzaValue = ModalitaVisualizza.Descrizione
            If If(Request("bancacliente"), "").Trim <> "" Then
                ContainerBancaCliente.Value = Request("bancacliente")
            ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.BancaCliente, "").Trim <> "" Then
                ContainerBancaCliente.Value = TestataFattura.BancaCliente
            ElseIf ObjDdt.Chiave > 0 AndAlso If(ObjDdt.BancaCliente, "").Trim <> "" Then
                ContainerBancaCliente.Value = ObjDdt.BancaCliente
            ElseIf ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.BancaCliente, "").Trim <> "" Then
                ContainerBancaCliente.Value = ObjOrdine.BancaCliente
            ElseIf ObjClienteSecondario.AttributiFinanziari.Codice > 0 AndAlso ObjClienteSecondario.AttributiFinanziari.Banca <> "" Then
                ContainerBancaCliente.Value = ObjClienteSecondario.AttributiFinanziari.Banca
            End If
            CellaRigaTabellaTestata.Controls.Add(ContainerBancaCliente)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.ColumnSpan = 2
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            TabellaTestata.Rows.Add(RigaTabellaTestata)
            If If(Request("azione"), "").Trim <> "fatturazionecentralizzata" Then

                '  'INSERIMENTO CAMPI ASPETTO ESTERIORE DEI BENI/COLLI/PESO
                'ripreso TK 861 per decidere se tabellare o meno gli aspetti esteriori dei beni
                If ListaParametriPegasoWeb.ContainsKey("ASPETTOESTERIOREBENITABELLATO") AndAlso Boolean.Parse(ListaParametriPegasoWeb("ASPETTOESTERIOREBENITABELLATO")) = True Then
                    ' The tabulated form offers two lookups. A carrier change derives them again
                    ' from holder, billing customer and carrier. Otherwise the order is request,
                    ' stored header, DDT, order, preparation, holder, billing customer, carrier,
                    ' so here the order comes before the preparation, unlike the delivery chains.
                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("aspettoesterioredeibeni") Then
                        CellaRigaTabellaTestata.Text = Language("aspettoesterioredeibeni")
                    Else
                        CellaRigaTabellaTestata.Text = "aspettoesterioredeibeni"
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.ColumnSpan = 3

                    Dim ContainerAspettoBeni1 As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaAspetto1", "an_aspbeni", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    ContainerAspettoBeni1.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    ContainerAspettoBeni1.Width = Unit.Percentage(95)
                    ContainerAspettoBeni1.CodeField = "CODICE"
                    ContainerAspettoBeni1.DescriptionField = "DESCRIZIONE"

                    If If(Request("cambiovettore"), "").Trim = "true" Then
                        If If(ObjClientePrimario.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = ObjClientePrimario.AttributiFinanziari.AspettoBeni1
                        ElseIf If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni1, "").Trim
                        ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim
                        End If
                    Else

                        If If(Request("aspettoesterioredeibeni1"), "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = Request("aspettoesterioredeibeni1")
                        ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.AspettoEsterioreDeiBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = TestataFattura.AspettoEsterioreDeiBeni1
                        ElseIf ObjDdt.Chiave > 0 AndAlso If(ObjDdt.AspettoEsterioreDeiBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = ObjDdt.AspettoEsterioreDeiBeni1
                        ElseIf ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.AspettoBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = ObjOrdine.AspettoBeni1
                        ElseIf ObjAllestmento.Chiave > 0 AndAlso If(ObjAllestmento.AspettoBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = ObjAllestmento.AspettoBeni1
                        ElseIf If(ObjClientePrimario.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = ObjClientePrimario.AttributiFinanziari.AspettoBeni1
                        ElseIf If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni1, "").Trim
                        ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            ContainerAspettoBeni1.Value = If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim
                        End If
                    End If

                    CellaRigaTabellaTestata.Controls.Add(ContainerAspettoBeni1)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    TabellaTestata.Rows.Add(RigaTabellaTestata)
                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Text = ""
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.ColumnSpan = 3
                    ' The second appearance lookup follows exactly the rules of the first.
                    Dim ContainerAspettoBeni2 As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaAspetto2", "an_aspbeni", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    ContainerAspettoBeni2.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    ContainerAspettoBeni2.Width = Unit.Percentage(95)
                    ContainerAspettoBeni2.CodeField = "CODICE"
                    ContainerAspettoBeni2.DescriptionField = "DESCRIZIONE"

                    If If(Request("cambiovettore"), "").Trim = "true" Then
                        If If(ObjClientePrimario.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = ObjClientePrimario.AttributiFinanziari.AspettoBeni2
                        ElseIf If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni2, "").Trim
                        ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = If(ObjVettore.AttributiFinanziari.AspettoBeni2, "").Trim
                        End If
                    Else
                        If If(Request("aspettoesterioredeibeni2"), "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = Request("aspettoesterioredeibeni2")
                        ElseIf TestataFattura.Chiave > 0 AndAlso If(TestataFattura.AspettoEsterioreDeiBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = TestataFattura.AspettoEsterioreDeiBeni2
                        ElseIf ObjDdt.Chiave > 0 AndAlso If(ObjDdt.AspettoEsterioreDeiBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = ObjDdt.AspettoEsterioreDeiBeni2
                        ElseIf ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.AspettoBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = ObjOrdine.AspettoBeni2
                        ElseIf ObjAllestmento.Chiave > 0 AndAlso If(ObjAllestmento.AspettoBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = ObjAllestmento.AspettoBeni2
                        ElseIf If(ObjClientePrimario.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = ObjClientePrimario.AttributiFinanziari.AspettoBeni2
                        ElseIf If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni2, "").Trim
                        ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni2, "").Trim <> "" Then
                            ContainerAspettoBeni2.Value = If(ObjVettore.AttributiFinanziari.AspettoBeni2, "").Trim
                        End If
                    End If

                    CellaRigaTabellaTestata.Controls.Add(ContainerAspettoBeni2)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    TabellaTestata.Rows.Add(RigaTabellaTestata)
                Else
                    'nel caso note_1 testo, note_2 testo, note_3 testo che i intrajet convertirà nella tabella
                    '<note_beni>
                    '    <note_1>
                    '        <testo>6 IMBALLI C.S. 6 BREG BARILI</testo>
                    '    </note_1>
                    '</note_beni>
                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("aspettoesterioredeibeni") Then
                        CellaRigaTabellaTestata.Text = Language("aspettoesterioredeibeni")
                    Else
                        CellaRigaTabellaTestata.Text = "aspettoesterioredeibeni"
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.ColumnSpan = 3
                    ' The untabulated form is one text box of at most 255 characters, and the url
                    ' sends an empty second value.
                    Dim TextAspettoEsterioreBeni1 As New TextBox
                    TextAspettoEsterioreBeni1.ID = "TextAspettoEsterioreBeni1"
                    TextAspettoEsterioreBeni1.CssClass = "InputWhite"
                    TextAspettoEsterioreBeni1.Width = Unit.Percentage(95)
                    TextAspettoEsterioreBeni1.MaxLength = 255
                    If If(Request("cambiovettore"), "").Trim = "true" Then
                        If If(ObjClientePrimario.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            TextAspettoEsterioreBeni1.Text = ObjClientePrimario.AttributiFinanziari.AspettoBeni1
                        ElseIf If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            TextAspettoEsterioreBeni1.Text = If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni1, "").Trim
                        ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            TextAspettoEsterioreBeni1.Text = If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim
                        End If
                    Else
                        ' Here the request wins whenever present, even when blank, so a cleared
                        ' box stays empty on repost. Only an absent value falls back to the stored
                        ' header in edit mode and the other sources.
                        If Request("aspettoesterioredeibeni1") IsNot Nothing Then
                            TextAspettoEsterioreBeni1.Text = Request("aspettoesterioredeibeni1")
                        ElseIf If(Request("azione"), "") = "modificatestata" Then
                            TextAspettoEsterioreBeni1.Text = TestataFattura.AspettoEsterioreDeiBeni1
                        ElseIf ObjDdt.Chiave > 0 AndAlso If(ObjDdt.AspettoEsterioreDeiBeni1, "").Trim <> "" Then
                            TextAspettoEsterioreBeni1.Text = ObjDdt.AspettoEsterioreDeiBeni1
                        ElseIf ObjOrdine.Chiave > 0 AndAlso If(ObjOrdine.AspettoBeni1, "").Trim <> "" Then
                            TextAspettoEsterioreBeni1.Text = ObjOrdine.AspettoBeni1
                        ElseIf ObjAllestmento.Chiave > 0 AndAlso If(ObjAllestmento.AspettoBeni1, "").Trim <> "" Then
                            TextAspettoEsterioreBeni1.Text = ObjAllestmento.AspettoBeni1
                        ElseIf If(ObjClientePrimario.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            TextAspettoEsterioreBeni1.Text = ObjClientePrimario.AttributiFinanziari.AspettoBeni1
                        ElseIf If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            TextAspettoEsterioreBeni1.Text = If(ObjClienteSecondario.AttributiFinanziari.AspettoBeni1, "").Trim
                        ElseIf If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim <> "" Then
                            TextAspettoEsterioreBeni1.Text = If(ObjVettore.AttributiFinanziari.AspettoBeni1, "").Trim
                        End If
                    End If

                    CellaRigaTabellaTestata.Controls.Add(TextAspettoEsterioreBeni1)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    TabellaTestata.Rows.Add(RigaTabellaTestata)
                End If
                ' Packaging and weight fields exist only in edit mode, matching the url's
                ' edit-only parameters. Counts are shown rounded to whole numbers and weights to
                ' two places, while a request value is shown untouched.
                If If(Request("azione"), "") = "modificatestata" Then
                    RigaTabellaTestata = New TableRow
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                    CellaRigaTabellaTestata.CssClass = "BlueCell"
                    If Language.ContainsKey("imballaggio") Then
                        CellaRigaTabellaTestata.Text = Language("imballaggio")
                    Else
                        CellaRigaTabellaTestata.Text = "imballaggio"
                    End If
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.Width = Unit.Percentage(35)
                    Dim SeparatoreSpazio As New Label
                    SeparatoreSpazio.Text &= " "
                    If Language.ContainsKey("colli") Then
                        SeparatoreSpazio.Text &= Language("colli")
                    Else
                        SeparatoreSpazio.Text &= "colli"
                    End If
                    SeparatoreSpazio.Text &= " "
                    CellaRigaTabellaTestata.Controls.Add(SeparatoreSpazio)
                    ' The package and pallet boxes are checked with 'number' on each keystroke,
                    ' and the weights with 'decimal'.
                    Dim TextColli As New TextBox
                    TextColli.ID = "TextColli"
                    TextColli.Width = Unit.Pixel(60)
                    TextColli.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                    TextColli.CssClass = "InputWhiteRight"
                    If If(Request("colli"), "") <> "" Then
                        TextColli.Text = Request("colli")
                    ElseIf If(Request("azione"), "") = "modificatestata" Then
                        TextColli.Text = CStr(Math.Round(TestataFattura.Colli, 0))
                    End If
                    CellaRigaTabellaTestata.Controls.Add(TextColli)
                    SeparatoreSpazio = New Label
                    SeparatoreSpazio.Text &= " "
                    If Language.ContainsKey("pallet") Then
                        SeparatoreSpazio.Text &= Language("pallet")
                    Else
                        SeparatoreSpazio.Text &= "pallet"
                    End If
                    SeparatoreSpazio.Text &= " "
                    CellaRigaTabellaTestata.Controls.Add(SeparatoreSpazio)
                    Dim TextPallet As New TextBox
                    TextPallet.ID = "TextPallet"
                    TextPallet.Width = Unit.Pixel(60)
                    TextPallet.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                    TextPallet.CssClass = "InputWhiteRight"
                    If If(Request("pallet"), "") <> "" Then
                        TextPallet.Text = Request("pallet")
                    ElseIf If(Request("azione"), "") = "modificatestata" Then
                        TextPallet.Text = CStr(Math.Round(TestataFattura.Pallet, 0))
                    End If
                    CellaRigaTabellaTestata.Controls.Add(TextPallet)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    CellaRigaTabellaTestata = New TableCell
                    CellaRigaTabellaTestata.ColumnSpan = 2
                    SeparatoreSpazio = New Label
                    SeparatoreSpazio.CssClass = "BlueCell"
                    If Language.ContainsKey("peso") Then
                        SeparatoreSpazio.Text &= Language("peso")
                    Else
                        SeparatoreSpazio.Text &= "peso"
                    End If
                    SeparatoreSpazio.Text &= " "
                    CellaRigaTabellaTestata.Controls.Add(SeparatoreSpazio)
                    SeparatoreSpazio = New Label
                    SeparatoreSpazio.Text &= " "
                    If Language.ContainsKey("netto") Then
                        SeparatoreSpazio.Text &= Language("netto")
                    Else
                        SeparatoreSpazio.Text &= "netto"
                    End If
                    SeparatoreSpazio.Text &= " "
                    CellaRigaTabellaTestata.Controls.Add(SeparatoreSpazio)
                    Dim TextPesoNetto As New TextBox
                    TextPesoNetto.ID = "TextPesoNetto"
                    TextPesoNetto.CssClass = "InputWhiteRight"
                    TextPesoNetto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextPesoNetto.Width = Unit.Pixel(60)
                    If If(Request("pesonetto"), "").Trim <> "" Then
                        TextPesoNetto.Text = Request("pesonetto")
                    ElseIf If(Request("azione"), "") = "modificatestata" Then
                        TextPesoNetto.Text = CStr(Math.Round(TestataFattura.PesoNetto, 2))
                    End If
                    CellaRigaTabellaTestata.Controls.Add(TextPesoNetto)
                    SeparatoreSpazio = New Label
                    SeparatoreSpazio.Text &= " "
                    If Language.ContainsKey("lordo") Then
                        SeparatoreSpazio.Text &= Language("lordo")
                    Else
                        SeparatoreSpazio.Text &= "lordo"
                    End If
                    SeparatoreSpazio.Text &= " "
                    CellaRigaTabellaTestata.Controls.Add(SeparatoreSpazio)
                    ' TextPesoNetto is reused for the gross and pallet weights. Each new box gets
                    ' its own ID, and the url reads that ID.
                    TextPesoNetto = New TextBox
                    TextPesoNetto.ID = "TextPesoLordo"
                    TextPesoNetto.CssClass = "InputWhiteRight"
                    TextPesoNetto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextPesoNetto.Width = Unit.Pixel(60)
                    If If(Request("pesolordo"), "").Trim <> "" Then
                        TextPesoNetto.Text = Request("pesolordo")
                    ElseIf If(Request("azione"), "") = "modificatestata" Then
                        TextPesoNetto.Text = CStr(Math.Round(TestataFattura.PesoLordo, 2))
                    End If
                    CellaRigaTabellaTestata.Controls.Add(TextPesoNetto)

                    SeparatoreSpazio = New Label
                    SeparatoreSpazio.Text &= " "
                    If Language.ContainsKey("pallet") Then
                        SeparatoreSpazio.Text &= Language("pallet")
                    Else
                        SeparatoreSpazio.Text &= "pallet"
                    End If
                    SeparatoreSpazio.Text &= " "
                    CellaRigaTabellaTestata.Controls.Add(SeparatoreSpazio)
                    TextPesoNetto = New TextBox
                    TextPesoNetto.ID = "TextPesoPallet"
                    TextPesoNetto.CssClass = "InputWhiteRight"
                    TextPesoNetto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextPesoNetto.Width = Unit.Pixel(60)
                    If If(Request("pesopallet"), "").Trim <> "" Then
                        TextPesoNetto.Text = Request("pesopallet")
                    ElseIf If(Request("azione"), "") = "modificatestata" Then
                        TextPesoNetto.Text = CStr(Math.Round(TestataFattura.PesoPallet, 2))
                    End If
                    CellaRigaTabellaTestata.Controls.Add(TextPesoNetto)
                    SeparatoreSpazio = New Label
                    SeparatoreSpazio.Text = " KG "
                    CellaRigaTabellaTestata.Controls.Add(SeparatoreSpazio)

                    RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                    TabellaTestata.Rows.Add(RigaTabellaTestata)

                    '  'FINE AGGIUNTA CAMPI ASPETTO ESTERIORE DEL BENI / COLLI / PESO
                End If
            End If

            CellaRigaTabellaPrincipale.Controls.Add(TabellaTestata)
            RigaTabellaPrincipale.Cells.Add(CellaRigaTabellaPrincipale)
            TabellaPrincipale.Rows.Add(RigaTabellaPrincipale)
            RigaTabellaPrincipale = New TableRow
            CellaRigaTabellaPrincipale = New TableCell
            CellaRigaTabellaPrincipale.CssClass = "PadCell"
            TabellaTestata = New Table
            TabellaTestata.ID = "TabellaTestata"
            TabellaTestata.CssClass = "WhiteTable"
            TabellaTestata.Width = Unit.Percentage(100)
            TabellaTestata.CellPadding = 1
            TabellaTestata.CellSpacing = 0
            '  'AGGIUNTA RIFERIMENTI FATTURE
            Dim TipoDocTrasmDaFlusso As String = FunzioniAnagrafiche.RecuperaListaCodTipoDocTrasmDaFlusso(DBData, FunzioniAnagrafiche.FlussoDocTrasm.FattEle & "," & FunzioniAnagrafiche.FlussoDocTrasm.FattEleEsterometro)


            ' Gift-credit reasons get no reference lookup. Other reasons may reference invoices
            ' whose reason is selectable for this reason type and whose holder is in the
            ' customer's holder history: the stored original holder in edit mode, else the current
            ' one.
            If ObjCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.FatturaAccreditoOmaggio Then
                Dim CausaliSelezionabili As String = FunzioniAnagrafiche.RecuperaCausaliVenditaPerRifFatture(DBData, ObjCausale.TipoCausale)
                Dim IntestatariFattura As String = ""

                If If(Request("azione"), "").Trim = "modificatestata" Then
                    IntestatariFattura = FunzioniElementi.RecuperaStoricoIntestatarioCliente(DBData, TestataFattura.IntestatarioOriginale)
                Else
                    IntestatariFattura = FunzioniElementi.RecuperaStoricoIntestatarioCliente(DBData, ObjClientePrimario.Codice)
                End If

                RigaTabellaTestata = New TableRow
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("riferimentifatture") Then
                    CellaRigaTabellaTestata.Text = Language("riferimentifatture")
                Else
                    CellaRigaTabellaTestata.Text = "riferimentifatture"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.ColumnSpan = 3
                Dim ContainerRiferimentiFatture As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaRiferimentiFatture", "dt_fatven_head", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                ContainerRiferimentiFatture.Width = Unit.Percentage(90)
                ContainerRiferimentiFatture.CodeField = "CHIAVE"
                ' Each entry is shown as the invoice number, then ' del ', then the date as
                ' day/month/year.
                ContainerRiferimentiFatture.DescriptionField = "CONCAT(NUMEROFATTURA,' del '," & Utility.SQL_DateFormat("DATAFATTURA", TelnoVan.TelnoVan.DateColType.yyyymmdd, "%d/%m/%Y") & ")"
                ' Comma lists become SQL IN lists: 'C1,C2' gives INTESTATARIO IN('C1','C2').
                ContainerRiferimentiFatture.Filter = "INTESTATARIO IN('" & IntestatariFattura.Replace(",", "','") & "') AND CAUSALE IN('" & CausaliSelezionabili.Replace(",", "','") & "') "
                ' The newest invoices by key come first, and several can be picked unless the next
                ' block narrows the choice.
                ContainerRiferimentiFatture.orderBy = "CHIAVE DESC"
                'da dt2955 se non è tra le causali da abilitare la ricerca del documento di riferimento deve essere non selezionabile
                ContainerRiferimentiFatture.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
                'da dt2955 per le fatture ed le note di credito selezionare solo le fatture di riferimento precedenti alla data documento emessa
                If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Fatture OrElse ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaCreditoClienti Then
                    ' For invoices and credit notes, only invoices dated on or before this one are
                    ' offered. Both dates are yyyyMMdd integers, so numeric order is date order.
                    ' Reasons outside the e-invoice flows allow one reference only.
                    ContainerRiferimentiFatture.Filter &= " AND DATAFATTURA <= " & DataFattura
                    If Not ListaContieneCodice(TipoDocTrasmDaFlusso, ObjCausale.TipoDocTrasm) Then
                        ContainerRiferimentiFatture.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
                    Else
                        'se c'è l'inserimento del rif fatt ele cambio la classe del campo
                        ContainerRiferimentiFatture.OnChangeValue = "if($('" & Me.ClientID & "_RicercaRiferimentiFatture_Hidden').value !== '') {" & _
                                                                    "$('" & Me.ClientID & "_TextRifFattEle').className = 'InputRed' } else {" & _
                                                                    "$('" & Me.ClientID & "_TextRifFattEle').className = 'InputWhite' }"
                    End If
                End If
                ContainerRiferimentiFatture.VisualizzaValue = ModalitaVisualizza.Descrizione
                ' The reference comes from the request, else from the stored header in edit mode.
                If If(Request("riferimentifatture"), "").Trim <> "" Then
                    ContainerRiferimentiFatture.Value = Request("riferimentifatture")
                ElseIf If(Request("azione"), "") = "modificatestata" Then
                    ContainerRiferimentiFatture.Value = TestataFattura.RiferimentiFatture
                End If
                CellaRigaTabellaTestata.Controls.Add(ContainerRiferimentiFatture)

                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)
            End If

            '  'FINE AGGIUNTA RIFERIMENTI DISTINTA
            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            CellaRigaTabellaTestata.Width = Unit.Percentage(15)
            ' For gift-credit reasons the free reference row takes the invoice-reference labels,
            ' since no reference lookup is shown.
            If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.FatturaAccreditoOmaggio Then
                If Language.ContainsKey("riferimentifatture") Then
                    CellaRigaTabellaTestata.Text = Language("riferimentifatture")
                Else
                    CellaRigaTabellaTestata.Text = "riferimentifatture"
                End If
            Else

                If Language.ContainsKey("ddtriferimento") Then
                    CellaRigaTabellaTestata.Text = Language("ddtriferimento")
                Else
                    CellaRigaTabellaTestata.Text = "ddtriferimento"
                End If
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.Width = Unit.Percentage(35)
            Dim TextRifDDT As New TextBox
            TextRifDDT.ID = "TextRifDDT"
            TextRifDDT.CssClass = "InputWhite"
            TextRifDDT.Width = Unit.Percentage(95)
            ' The reference number is capped at 20 characters. As with the goods text, a request
            ' value that is present but blank is kept.
            TextRifDDT.MaxLength = 20
            If Request("riferimentiddt") IsNot Nothing Then
                TextRifDDT.Text = Request("riferimentiddt")
            ElseIf If(Request("azione"), "") = "modificatestata" Then
                TextRifDDT.Text = TestataFattura.NumeroDDTRiferimento
            End If
            CellaRigaTabellaTestata.Controls.Add(TextRifDDT)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)

            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            CellaRigaTabellaTestata.Width = Unit.Percentage(15)
            If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.FatturaAccreditoOmaggio Then
                If Language.ContainsKey("datarif") Then
                    CellaRigaTabellaTestata.Text = Language("datarif")
                Else
                    CellaRigaTabellaTestata.Text = "datarif"
                End If
            Else
                If Language.ContainsKey("dataddt") Then
                    CellaRigaTabellaTestata.Text = Language("dataddt")
                Else
                    CellaRigaTabellaTestata.Text = "dataddt"
                End If
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.Width = Unit.Percentage(35)
            Dim DataDDTRif As New SelezionaData.SelezionaData(Login, "DataDDTRif", Me.ClientID & "_Container5", False)
            ' A request date is used only if valid; in edit mode the stored date is parsed as it
            ' is.
            If Utility.IsDate(If(Request("dataddtriferimento"), "").Trim) Then
                DataDDTRif.Parse(Request("dataddtriferimento"))
            ElseIf If(Request("azione"), "") = "modificatestata" Then
                DataDDTRif.Parse(CStr(TestataFattura.DataDDTRiferimento))
            End If
            CellaRigaTabellaTestata.Controls.Add(DataDDTRif)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            TabellaTestata.Rows.Add(RigaTabellaTestata)
            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("motivazionedoc") Then
                CellaRigaTabellaTestata.Text = Language("motivazionedoc")
            Else
                CellaRigaTabellaTestata.Text = "motivazionedoc"
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.ColumnSpan = 3
            Dim ContainerMotivazioneDoc As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaMotivazioneDoc", "an_motiv_notecr", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            ContainerMotivazioneDoc.Width = Unit.Percentage(90)
            ContainerMotivazioneDoc.CodeField = "CODICE"
            ContainerMotivazioneDoc.DescriptionField = "DESCRIZIONE"
            ' Document reasons come from an_motiv_notecr, from the request or the stored header.
            If If(Request("motivazionedoc"), "").Trim <> "" Then
                ContainerMotivazioneDoc.Value = Request("motivazionedoc")
            ElseIf If(Request("azione"), "") = "modificatestata" Then
                ContainerMotivazioneDoc.Value = TestataFattura.MotivazioneDoc
            End If
            CellaRigaTabellaTestata.Controls.Add(ContainerMotivazioneDoc)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            TabellaTestata.Rows.Add(RigaTabellaTestata)
            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            If Language.ContainsKey("riffattele") Then
                CellaRigaTabellaTestata.Text = Language("riffattele")
            Else
                CellaRigaTabellaTestata.Text = "riffattele"
            End If
            If Language.ContainsKey("riferimentifattele") Then
                CellaRigaTabellaTestata.ToolTip = Language("riferimentifattele")
            Else
                CellaRigaTabellaTestata.ToolTip = "riferimentifattele"
            End If
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.ColumnSpan = 3
            Dim TextRifFattEle As New TextBox
            TextRifFattEle.ID = "TextRifFattEle"
            TextRifFattEle.Width = Unit.Percentage(90)
            TextRifFattEle.CssClass = "InputWhite"
            ' The e-invoice reference box starts red when the reason is in the flow list and
            ' references exist, either in the request or, in edit mode, stored. OrElse binds
            ' looser than AndAlso, so the stored case needs both edit mode and non-blank
            ' references.
            If ListaContieneCodice(TipoDocTrasmDaFlusso, ObjCausale.TipoDocTrasm) Then
                '  'SOLO SE ESISTE TRA LE CAUSALI DA FLUSSO VETTORE LA CAUSALE SELEZIONATA
                If If(Request("riferimentifatture"), "").Trim <> "" OrElse If(Request("azione"), "") = "modificatestata" AndAlso If(TestataFattura.RiferimentiFatture, "").Trim <> "" Then
                    TextRifFattEle.CssClass = "InputRed"
                End If
            End If

            ' The text comes from the request, else from the stored header, trimmed.
            If If(Request("riffattele"), "").Trim <> "" Then
                TextRifFattEle.Text = If(Request("riffattele"), "").Trim
            ElseIf If(Request("azione"), "") = "modificatestata" Then
                TextRifFattEle.Text = If(TestataFattura.RifFattEle, "").Trim
            End If

            CellaRigaTabellaTestata.Controls.Add(TextRifFattEle)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            TabellaTestata.Rows.Add(RigaTabellaTestata)

            '  'INSERIMENTO DELLE ESENZIONI DI IVA
            If If(Request("azione"), "").Trim = "modificatestata" Then
                '  'esenzione IVA
                RigaTabellaTestata = New TableRow
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                If Language.ContainsKey("esenzioneiva") Then
                    CellaRigaTabellaTestata.Text = Language("esenzioneiva")
                Else
                    CellaRigaTabellaTestata.Text = "esenzioneiva"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.ColumnSpan = 3
                ' With no declarations and no stored exemption, the cell shows a message.
                ' Otherwise the dropdown lists every available declaration, the stored one if it
                ' is missing from them, and 'nessuna esenzione' as -1. Stored 8 with available 5
                ' and 6 gives 5, 6, 8, -1.
                If listadichiarazioniesenzioni.Count = 0 AndAlso Not TestataFattura.EsenzioneIva > 0 Then
                    CellaRigaTabellaTestata.Text = Language("nessunaesezionedisponibile")
                Else
                    Dim DropEsenzioneIva As New DropDownList
                    DropEsenzioneIva.ID = "DropEsenzioneIva"
                    Dim optionEsenzione As ListItem = Nothing
                    Dim esenzionepartemancante As Boolean = False
                    ' esenzionepartemancante starts True only for a stored exemption, and is
                    ' cleared when the loop meets it.
                    If TestataFattura.EsenzioneIva > 0 Then esenzionepartemancante = True
                    For Each esenzione As FunzioniElementi.DichiarazioneEsenzione In listadichiarazioniesenzioni
                        If esenzione.Codice = TestataFattura.EsenzioneIva Then esenzionepartemancante = False
                        Dim EsenzioneIvaTesto As String = GeneraTestoEsenzioneIVA(esenzione)
                        optionEsenzione = New ListItem(EsenzioneIvaTesto, CStr(esenzione.Codice))
                        DropEsenzioneIva.Items.Add(optionEsenzione)
                    Next
                    If esenzionepartemancante Then
                        ' A stored exemption that is no longer offered is fetched directly and
                        ' must still exist.
                        Dim esenzione As FunzioniElementi.DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
                        If esenzione.Codice <= 0 Then
                            Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & TestataFattura.EsenzioneIva)
                        End If
                        Dim EsenzioneIvaTesto As String = GeneraTestoEsenzioneIVA(esenzione)
                        optionEsenzione = New ListItem(EsenzioneIvaTesto, CStr(esenzione.Codice))
                        DropEsenzioneIva.Items.Add(optionEsenzione)
                    End If

                    Dim TestoOpzione As String = "nessuna esenzione"
                    If Language.ContainsKey("nessunaesenzione") Then TestoOpzione = Language("nessunaesenzione")
                    optionEsenzione = New ListItem(TestoOpzione, CStr(-1))
                    DropEsenzioneIva.Items.Add(optionEsenzione)

                    ' The selection comes from the request, else the stored exemption or -1. A
                    ' change reposts with cambiatoeseiva=true, which sets the virtual-stamp box
                    ' again.
                    If If(Request("esenzioneiva"), "").Trim <> "" Then
                        DropEsenzioneIva.SelectedValue = Request("esenzioneiva")
                    ElseIf If(Request("azione"), "") = "modificatestata" Then
                        If TestataFattura.EsenzioneIva > 0 Then
                            DropEsenzioneIva.SelectedValue = CStr(TestataFattura.EsenzioneIva)
                        Else
                            DropEsenzioneIva.SelectedValue = CStr(-1)
                        End If
                    End If
                    DropEsenzioneIva.Attributes.Add("onchange", "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url + "&cambiatoeseiva=true','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');")
                    CellaRigaTabellaTestata.Controls.Add(DropEsenzioneIva)
                End If

                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)

                RigaTabellaTestata = New TableRow
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.CssClass = "BlueCell"
                CellaRigaTabellaTestata.Width = Unit.Percentage(15)
                If Language.ContainsKey("bollovirtuale") Then
                    CellaRigaTabellaTestata.Text = Language("bollovirtuale")
                Else
                    CellaRigaTabellaTestata.Text = "bollovirtuale"
                End If
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                CellaRigaTabellaTestata = New TableCell
                CellaRigaTabellaTestata.ColumnSpan = 3
                CellaRigaTabellaTestata.HorizontalAlign = HorizontalAlign.Left
                Dim CheckBolloVirtuale As New System.Web.UI.HtmlControls.HtmlInputCheckBox
                CheckBolloVirtuale.ID = "CheckBolloVirtuale"
                ' After an exemption change, the box is checked when an exemption is chosen and
                ' the stored total reaches ImportoFatturaMinBollo. Picking -1, or a total below
                ' that minimum, clears it. Otherwise the request value, then the stored one.
                If If(Request("cambiatoeseiva"), "").Trim = "true" Then
                    If If(Request("esenzioneiva"), "").Trim <> "-1" Then
                        If TestataFattura.TotaleValAzienda < ImportoFatturaMinBollo Then
                            CheckBolloVirtuale.Checked = False
                        Else
                            CheckBolloVirtuale.Checked = True
                        End If
                    Else
                        CheckBolloVirtuale.Checked = False
                    End If
                ElseIf If(Request("bollovirtuale"), "").Trim <> "" Then
                    CheckBolloVirtuale.Checked = Boolean.Parse(Request("bollovirtuale"))
                ElseIf If(Request("azione"), "").Trim = "modificatestata" Then
                    CheckBolloVirtuale.Checked = TestataFattura.BolloVirtuale
                End If

                ' Toggling the box shows or hides the stamp amount on the client, and the server
                ' sets the same starting display.
                CheckBolloVirtuale.Attributes.Add("onchange", "if($('" & Me.ClientID & "_CheckBolloVirtuale').checked==true){$('" & Me.ClientID & "_LabelImportoBollo').style.display='block';}else{$('" & Me.ClientID & "_LabelImportoBollo').style.display='none';}")
                CheckBolloVirtuale.Attributes.Add("style", "float:left;")
                CellaRigaTabellaTestata.Controls.Add(CheckBolloVirtuale)

                TextValuta = New Label
                TextValuta.ID = "LabelImportoBollo"
                If CheckBolloVirtuale.Checked Then
                    TextValuta.Attributes.Add("style", "display:block;float:left;")
                Else
                    TextValuta.Attributes.Add("style", "display:none;float:left;")
                End If
                Dim ImportoBollo As Decimal = 0
                If Language.ContainsKey("importobollo") Then
                    TextValuta.Text = Language("importobollo")
                Else
                    TextValuta.Text = "importobollo"
                End If
                ' The amount comes from IMPORTOBOLLODEF through CDec, else 0, shown with
                ' NumeroDecimaliValori places.
                If ListaParametri.ContainsKey("IMPORTOBOLLODEF") AndAlso ListaParametri("IMPORTOBOLLODEF") <> "" Then
                    ImportoBollo = CDec(ListaParametri("IMPORTOBOLLODEF"))
                End If
                TextValuta.Text &= "  " & ImportoBollo.ToString("N" & NumeroDecimaliValori)
                CellaRigaTabellaTestata.Controls.Add(TextValuta)
                RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
                TabellaTestata.Rows.Add(RigaTabellaTestata)


            End If

            '  'FINE INSERIMENTO DELLE ESENZIONI DI IVA

            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.Width = Unit.Percentage(15)
            CellaRigaTabellaTestata.CssClass = "BlueCell"
            ' This row appears in every mode, because the url always reads ftdaemettere.
            CellaRigaTabellaTestata.Text = Language.Translate("ftdaemettere", "")
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.ColumnSpan = 3
            Dim CheckFtDaEmettere As New System.Web.UI.HtmlControls.HtmlInputCheckBox
            CheckFtDaEmettere.ID = "CheckFtDaEmettere"
            If If(Request("ftdaemettere"), "").Trim <> "" Then
                CheckFtDaEmettere.Checked = Boolean.Parse(Request("ftdaemettere"))
            ElseIf If(Request("azione"), "").Trim = "modificatestata" Then
                CheckFtDaEmettere.Checked = TestataFattura.FattDaEmettere
            End If
            ' Toggling the box enables or disables the date selector. GeneraWindowDatiTestata adds
            ' a script that makes the same call on load, so the starting state matches the box.
            CheckFtDaEmettere.Attributes.Add("onchange", "EnableDisableSelData('" & Me.ClientID & "','FindDataFattDaEmettere',$('" & Me.ClientID & "_CheckFtDaEmettere').checked)")
            CheckFtDaEmettere.Attributes.Add("style", "float:left;")
            CellaRigaTabellaTestata.Controls.Add(CheckFtDaEmettere)
            Dim SelFtDaEmettere As New SelezionaData.SelezionaData(Login, "FindDataFattDaEmettere", Me.ClientID & "_Container5", False)
            SelFtDaEmettere.Width = Unit.Percentage(80)
            ' The date comes from the request's dtfattdaemettere, else the stored one in edit
            ' mode.
            If If(Request("dtfattdaemettere"), "").Trim <> "" Then
                SelFtDaEmettere.Parse(If(Request("dtfattdaemettere"), "").Trim)
            ElseIf If(Request("azione"), "").Trim = "modificatestata" Then
                SelFtDaEmettere.Parse(CStr(TestataFattura.DataFattDaEmettere))
            End If
            SelFtDaEmettere.HighLight = True
            CellaRigaTabellaTestata.Controls.Add(SelFtDaEmettere)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            TabellaTestata.Rows.Add(RigaTabellaTestata)

            RigaTabellaTestata = New TableRow
            CellaRigaTabellaTestata = New TableCell
            CellaRigaTabellaTestata.ColumnSpan = 4
            CellaRigaTabellaTestata.HorizontalAlign = HorizontalAlign.Right
            Dim PulsanteConferma As New System.Web.UI.HtmlControls.HtmlInputButton()
            PulsanteConferma.ID = "ButtonConferma"
            PulsanteConferma.Attributes.Add("class", "ButtonBlue")
            ' Confirm reposts the url without confermato=windowdati and with confermato=true:
            ' '...&confermato=windowdati&dataspedda=X' becomes '...&dataspedda=X&confermato=true'.
            ' Its ID ButtonConferma is the target of the Enter key.
            PulsanteConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowtestata');DeActivateFunctionKeyList('toolwindowtestata');AjaxExecute('" + url.Replace("&confermato=windowdati", "") + "&confermato=true','" + TestoStringaJs(Request("container2")) + "','POST','windowtestata');")
            If Language.ContainsKey("conferma") Then
                PulsanteConferma.Value = Language("conferma")
            Else
                PulsanteConferma.Value = "conferma"
            End If
            CellaRigaTabellaTestata.Controls.Add(PulsanteConferma)
            RigaTabellaTestata.Cells.Add(CellaRigaTabellaTestata)
            TabellaTestata.Rows.Add(RigaTabellaTestata)
            CellaRigaTabellaPrincipale.Controls.Add(TabellaTestata)
            RigaTabellaPrincipale.Cells.Add(CellaRigaTabellaPrincipale)
            TabellaPrincipale.Rows.Add(RigaTabellaPrincipale)
            ' Only now does the finished form join the window.
            Window.Controls.Add(TabellaPrincipale)
        Catch ex As Exception
            ' Failures are logged under the current user and go no further.
            ' GeneraWindowDatiTestata still adds the window, which then lacks the form.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Tests membership in a comma list after trimming. A blank code is never found, and a Nothing
    ''' list counts as empty. ('A, B', 'B') gives True.
    ''' </summary>
    Friend Shared Function ListaContieneCodice(ByVal Lista As String, ByVal Codice As String) As Boolean
        If If(Codice, "").Trim = "" Then Return False
        For Each Elemento As String In If(Lista, "").Split(","c)
            If Elemento.Trim = Codice.Trim Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string. JavaScriptStringEncode escapes quotes, backslashes and
    ''' control characters, so the value can sit inside a single-quoted JavaScript literal: it's
    ''' becomes it\'s.
    ''' </summary>
    Private Shared Function TestoStringaJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(If(Valore, ""))
    End Function

End Class
