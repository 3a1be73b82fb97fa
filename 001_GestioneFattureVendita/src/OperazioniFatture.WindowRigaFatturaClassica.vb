' Builds the body of the classic invoice-line dialog as one server-side table, added to the window
' after the header from GeneraWindowRigaFattura_Tabella_Intestazione. According to azione, it
' first loads the in-transit line, the booked line or the invoice header. It then settles
' quantity, sale-UM conversion, gift flag, price-list tier, accounts, price and discounts,
' commissions and VAT code, generally preferring posted values over the stored row and the stored
' row over list defaults. It then assembles Url, a JavaScript string fragment that re-reads the
' dialog's fields in the browser. The product, quantity, sale-UM, gift, warehouse, account,
' commission and confirm controls post Url back through AjaxExecute with an extra flag, so each
' refresh runs this method again with the current values. Two ByRef flags tell the caller whether
' a list tier applies and whether the line still matches it.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports TelnoVan
Imports PWReport
Imports System.Web.HttpContext
Imports SelOrdProd
Imports WebWindow
Imports GestioneLibere
Imports PopUpRicerca
Imports GestionePagamenti
Imports MessageBox


Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Builds the body of the edit/insert window for a classic sales invoice line. The mode comes
    ''' from Request("azione"): "modificarigaintransito", "modificariga"/"dettaglioriga", and any
    ''' other value means a new line. RigaInTransito or RigaFattura is overwritten in the edit
    ''' modes. SoggettoAListino and RispettaListino are set only when a tier applies or
    ''' "cambioqtusalist" was requested. Every refresh posts the current field values back here, and
    ''' those values take precedence over stored data.
    ''' </summary>
    Private Sub GeneraWindowRigaFatturaClassica_Tabella(ByRef DBData As Odbc.OdbcConnection,
                                                        ByRef RigaInTransito As FunzioniFattureVendita.RigaFatturaInTransito,
                                                        ByRef RigaFattura As FunzioniFattureVendita.RigaFattura,
                                                        ByRef Window As WebWindow.WebWindow,
                                                        ByRef SoggettoAListino As Boolean,
                                                        ByRef RispettaListino As Boolean)
        ' One Try covers the whole build. The explicit Throw statements act as early exits when a
        ' lookup finds nothing. Parse errors on request values (CInt, Decimal.Parse,
        ' Boolean.Parse) land in the same final Catch. A step added anywhere below can therefore
        ' rely on a failure being logged and the body table being left out, without the exception
        ' reaching the caller.
        Try
            ' Reused for the account refresh button and later for the confirm button.
            Dim Input As HtmlControls.HtmlInputButton = Nothing

            'Recupera l'eventuale causale del tipo riga e della testata dell'ordine
            Dim CausaleVendita As New FunzioniAnagrafiche.CausaleVendita
            ' Fattura is loaded only in the booked-edit and insert branches. In the in-transit
            ' branch it stays as constructed, and the commessa filter further down reads its
            ' DataFattura and ClienteFatturazione from that unloaded instance.
            Dim Fattura As New FunzioniFattureVendita.TestataFatturaVendita
            ' Prodotto is filled only for article lines: from the stored line in the edit branches
            ' and from the posted prodotto on insert. A blank Codice means no product. The
            ' posted-umvend lookup, the UM shown next to the quantity and the product-based
            ' commessa search all test it before using the product.
            Dim Prodotto As New FunzioniProdotti.Prodotto
            ' The invoice holder. Its Tipo, Codice, ClienteFatturazione, CategoriaAppartenenza,
            ' Consorzio and Associazione feed every tier lookup. Its financial attributes supply
            ' the associated sales list. Its Capozona, Agente and Negozio become the commission
            ' defaults when a tier exists and nothing is posted or stored.
            Dim ChiaveElemento As New FunzioniElementi.AnagraficaElementi
            ' Shipping customer, used only as the customer argument of CalcolaProvvigioni. Every
            ' load branch below either loads it or sets it to the holder, so after a successful
            ' load it is never left as constructed.
            Dim ChiaveElementoSpedizione As New FunzioniElementi.AnagraficaElementi
            ' Filled only for article lines: in the edit branches whenever the stored type is an
            ' article, and on insert only when both product and quantity are posted. The rest of
            ' the method treats Chiave > 0 as "tier found". That single test gates the list
            ' defaults, the commission defaults, the list column of the price grid and the
            ' compliance labels.
            Dim Scaglione As New FunzioniListini.Scaglione()
            ' Set only when sale UM is enabled for an article line and a unit is posted or stored.
            ' A blank UM afterwards means no conversion: QTVen keeps the stock quantity, the
            ' conversion hint and the stock price stay empty, and the tier lookups receive an
            ' empty UM argument.
            Dim UMProdotto As New FunzioniProdotti.UMProdotto
            ' Defaults to an article line. On insert it changes only when tiporiga is posted, so a
            ' first opening without tiporiga is treated as an article line by every later test on
            ' TipoRiga: product load, sale UM, the VAT lookup and the focus order.
            Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo
            Dim Valuta As String = ""
            Dim CentroDiCosto As String = ""
            Dim VoceDiCosto As String = ""
            Dim ContoStandard As String = ""
            ' Stays False on insert, because only the two edit branches can set it from
            ' ChiaveRigaDDT.
            Dim AgenziaVetro As Boolean = False
            ' Quantity in the product's stock unit. It is only read to seed QTVen. The quantity
            ' box itself shows the posted text or the stored value directly, not this variable.
            Dim QuantitaOriginale As Decimal = 0
            Dim QTVen As Decimal = 0

            ' The header is added first, so it is part of the window even when loading the line
            ' fails later.
            GeneraWindowRigaFattura_Tabella_Intestazione(Window, RigaInTransito, RigaFattura)

            'Recupero i dati per la compilaz. dei dati
            If Request("azione") = "modificarigaintransito" Then
                ' The in-transit line is read again here and the ByRef argument is replaced, so
                ' the caller sees this copy afterwards. CInt throws on a missing or non-numeric
                ' chiaveriga. Notes are requested as a list, and ListaNote is read further down to
                ' take the first note.
                RigaInTransito = FunzioniFattureVendita.RecuperaRigaFatturaVendita_InTransito(DBData, CInt(Request("chiaveriga")), True, FunzioniCommenti.ModalitaRestituzioneNota.Lista)
                ' Chiave <= 0 means the line was not found. The throw jumps to the final Catch,
                ' which logs and returns without adding the table.
                If RigaInTransito.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito")
                ' The holder comes from the line's CodiceIntestatario with its default address. A
                ' blank Codice on the result is the only not-found test, and it aborts the body
                ' like every other failed lookup in this method.
                ChiaveElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, RigaInTransito.CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPredefinito, False, True, False, False, False)
                If (ChiaveElemento.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
                ' Because of the concatenation with "", a ClienteSpedizione of Nothing counts as
                ' blank and takes the branch that reuses the holder.
                If (RigaInTransito.ClienteSpedizione & "").Trim() <> "" Then
                    ChiaveElementoSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (RigaInTransito.ClienteSpedizione & "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPredefinito, False, False, False, False, False)
                    If (ChiaveElementoSpedizione.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (RigaInTransito.ClienteSpedizione & "").Trim())
                Else
                    ' With no separate shipping customer, the holder also serves as shipping
                    ' customer for the commission calculation.
                    ChiaveElementoSpedizione = ChiaveElemento
                End If
                ' A line linked to a DDT row fixes the sale UM. It is shown as text and sent back
                ' as a constant instead of through the popup.
                If RigaInTransito.ChiaveRigaDDT > 0 Then
                    AgenziaVetro = True
                End If
                ' From here on TipoRiga holds the stored line type. Several later decisions still
                ' test Request("tiporiga") instead: the product cell, the UM cell, the warehouse,
                ' the Url parts and the price lock. Edits therefore render according to the
                ' tiporiga value that arrives with the request.
                TipoRiga = RigaInTransito.TipoRiga
                If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    ' Only article lines load a product. For other types Prodotto stays empty, and
                    ' every later check on Prodotto.Codice skips it.
                    Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaInTransito.Prodotto, False, False)
                    ' The product code goes into the message text, so the log shows which code
                    ' could not be loaded.
                    If (Prodotto.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaInTransito.Prodotto)
                End If
            ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then

                ' Same reload as in the in-transit branch, but from the booked invoice rows. The
                ' ByRef RigaFattura is replaced, and its ListaNote is filled for the note lookup
                ' further down.
                RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, CInt(Request("chiaveriga")), True, FunzioniCommenti.ModalitaRestituzioneNota.Lista)
                If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")
                ChiaveElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, RigaFattura.CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPredefinito, False, True, False, False, False)
                If (ChiaveElemento.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
                ' Booked lines resolve the shipping customer the same way as in-transit lines: the
                ' stored code when present, otherwise the holder. A stored code that no longer
                ' exists aborts the body, with the code in the message.
                If (RigaFattura.ClienteSpedizione & "").Trim() <> "" Then
                    ChiaveElementoSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (RigaFattura.ClienteSpedizione & "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPredefinito, False, False, False, False, False)
                    If (ChiaveElementoSpedizione.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (RigaFattura.ClienteSpedizione & "").Trim())
                Else
                    ChiaveElementoSpedizione = ChiaveElemento
                End If
                ' Testata della fattura
                Fattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, CInt(RigaFattura.ChiaveFattura))
                If Fattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & RigaFattura.ChiaveFattura)
                If RigaFattura.ChiaveRigaDDT > 0 Then
                    AgenziaVetro = True
                End If
                TipoRiga = RigaFattura.TipoRiga
                If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    ' The stored product code is passed without trimming here, while the insert
                    ' branch trims the posted code before the same call.
                    Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, False, False)
                    If (Prodotto.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaFattura.Prodotto)
                End If
            Else
                ' Insert path: the header comes from chiavefattura. CausaleVendita is loaded only
                ' here, and its default warehouse is offered later.
                Fattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, CInt(Request("chiavefattura")))
                ' chiavefattura must be numeric for CInt and must name an existing header.
                ' Otherwise the body is dropped and only the header section of the dialog remains.
                If Fattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

                ' The causale is read from the header and must exist. Beyond that check, only its
                ' MagaDefault is used later, as the default warehouse of a new article line.
                CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, Fattura.Causale)
                If (CausaleVendita.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Fattura.Causale)
                ' New lines take IntestatarioOriginale from the header as the holder. Edits
                ' instead take CodiceIntestatario from the loaded line.
                ChiaveElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Fattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPredefinito, False, True, False, False, False)
                If (ChiaveElemento.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
                If (Fattura.RifClieSped & "").Trim() <> "" Then
                    Dim CodiceClienteDaRicercare As String = ""

                    ' RifClieSped can hold a comma-separated list, and only a single code is
                    ' looked up as the shipping customer. For example, "C001" loads C001, while
                    ' "C001,C002" falls back to the holder. A code that cannot be found aborts the
                    ' window.
                    If (Fattura.RifClieSped & "").Trim.Split(","c).Count = 1 Then
                        ' After Trim a trailing comma still counts as a separator. For example,
                        ' "C001," splits into "C001" and an empty part, gives a count of two, and
                        ' so falls back to the holder like a real list would.
                        CodiceClienteDaRicercare = (Fattura.RifClieSped & "").Trim.Split(","c)(0)

                        ChiaveElementoSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (CodiceClienteDaRicercare & "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPredefinito, False, False, False, False, False)
                        If (ChiaveElementoSpedizione.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & (CodiceClienteDaRicercare & "").Trim())
                    Else
                        ChiaveElementoSpedizione = ChiaveElemento
                    End If
                Else
                    ChiaveElementoSpedizione = ChiaveElemento
                End If

                ' tiporiga arrives as the numeric enum value. Non-numeric text throws and ends in
                ' the Catch.
                If (Request("tiporiga") & "").Trim() <> "" Then
                    ' CInt accepts any integer text, and CType does not check that the number is a
                    ' defined TipoRigaCicloAttivo value. An unknown number matches none of the
                    ' explicit type tests below and falls into their Else branches.
                    TipoRiga = CType(CInt((Request("tiporiga") & "").Trim()), TelnoVan.TelnoVan.TipoRigaCicloAttivo)
                End If
                If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    ' A new article line without a posted product keeps an empty Prodotto. The
                    ' product popup then starts empty, and the focus order points the user at it
                    ' first.
                    If (Request("prodotto") & "").Trim() <> "" Then
                        Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, (Request("prodotto") & "").Trim(), False, False)
                        If (Prodotto.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaProdotto_" & (Request("prodotto") & "").Trim())
                    End If
                End If
            End If
            'Recupera la quantità corrente del prodotto
            If (Request("quantita") & "").Trim() <> "" Then
                ' The comma is replaced by a point before parsing, so "2,5" and "2.5" reach
                ' Decimal.Parse in the same form. A posted quantity wins over the stored one.
                QuantitaOriginale = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                ' Edits with no posted quantity fall back to the stored quantity. A new line
                ' without one keeps 0, which also means no tier lookup on insert.
                QuantitaOriginale = RigaInTransito.Quantita
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                QuantitaOriginale = RigaFattura.Quantita
            End If

            ' QTVen starts equal to the stock quantity. It is converted only when sale UM is
            ' active and a sale UM was found.
            QTVen = QuantitaOriginale

            ' Sale UM handling applies only to article lines, and only when UTILIZZAUMVENDITA is
            ' present, non-blank and parses as a Boolean. Text other than true/false throws.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                ' A posted umvend comes first, then the stored line's sale UM. A UM that cannot be
                ' found for the product aborts the window.
                If (Request("umvend") & "").Trim() <> "" AndAlso (Prodotto.Codice & "").Trim() <> "" Then
                    ' The posted sale UM is resolved against the loaded product's code. For edits
                    ' this overrides the unit stored on the line, so a new choice in the SelUMVen
                    ' popup takes effect on the next refresh.
                    UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, Prodotto.Codice, Request("umvend"), False, 0)
                    If (UMProdotto.UM & "").Trim() = "" Then Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))
                ElseIf (Request("azione") & "").Trim() = "modificarigaintransito" AndAlso (RigaInTransito.UMVendita & "").Trim() <> "" Then
                    ' Reached only by in-transit edits without a posted umvend. The stored product
                    ' code and stored sale UM are looked up together, and a pair that no longer
                    ' exists aborts the body.
                    UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, RigaInTransito.Prodotto, RigaInTransito.UMVendita, False, 0)
                    If (UMProdotto.UM & "").Trim() = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & RigaInTransito.Prodotto & "_" & RigaInTransito.UMVendita)
                ElseIf ((Request("azione") & "").Trim() = "modificariga" OrElse Request("azione") = "dettaglioriga") AndAlso (RigaFattura.UMVendita & "").Trim() <> "" Then
                    UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, RigaFattura.Prodotto, RigaFattura.UMVendita, False, 0)
                    If (UMProdotto.UM & "").Trim() = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & RigaFattura.Prodotto & "_" & RigaFattura.UMVendita)
                End If
                If (UMProdotto.UM & "").Trim() <> "" Then
                    ' QTVen is the quantity in the sale UM. For example, 10 stock units with
                    ' Valore 12 give QTVen = 120. The tier lookups below use QTVen, not the stock
                    ' quantity.
                    QTVen = QTVen * UMProdotto.Valore
                End If
            End If


            'Omaggio
            Dim CheckOmaggio As Boolean = False
            If (Request("checkomaggio") & "").Trim() <> "" Then
                ' The browser sends the checkbox state as "true" or "false". Without a posted
                ' value, the stored line decides, and new lines start unchecked.
                CheckOmaggio = Boolean.Parse(Request("checkomaggio"))
            Else
                If Request("azione") = "modificarigaintransito" Then
                    ' The stored gift flag seeds the checkbox and also enters the account and VAT
                    ' calculations below, which both take CheckOmaggio as an argument.
                    CheckOmaggio = RigaInTransito.Omaggio
                ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                    CheckOmaggio = RigaFattura.Omaggio
                End If
            End If

            'Recupera lo scaglione corrente
            Dim ChiaveListinoAssociato As String
            If Request("azione") = "modificarigaintransito" Then
                ' Reset in each mode. The associated list stays empty unless the holder has
                ' financial attributes (Codice > 0) with a non-blank ListinoVendita, and the same
                ' rule is repeated in the other two branches.
                ChiaveListinoAssociato = ""
                ' The customer's own sales list is passed only when financial attributes exist and
                ' name one; otherwise "" is passed.
                If ChiaveElemento.AttributiFinanziari.Codice > 0 AndAlso (ChiaveElemento.AttributiFinanziari.ListinoVendita & "").Trim() <> "" Then ChiaveListinoAssociato = ChiaveElemento.AttributiFinanziari.ListinoVendita
                If RigaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    ' The tier is picked for today's date, as a yyyyMMdd integer, and for the
                    ' quantity in sale UM. Non-article lines get no tier.
                    Scaglione = FunzioniListini.RecuperaScaglioneValiditaAl(DBData, Nothing, RigaInTransito.Prodotto, Integer.Parse(Date.Now.ToString("yyyyMMdd")), QTVen, RigaInTransito.Valuta, ChiaveElemento.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, ChiaveElemento.Codice, ChiaveElemento.ClienteFatturazione, ChiaveElemento.CategoriaAppartenenza, ChiaveElemento.Consorzio, ChiaveElemento.Associazione, "", False, ChiaveListinoAssociato, RigaInTransito.Magazzino, (UMProdotto.UM & "").Trim, 0)
                End If

                ' With ricalcolaconticont=true, the accounts come back from CalcolaContiCont
                ' through its ByRef arguments. Otherwise posted values win, then the stored line.
                ' tiporiga and prodotto are read from the request even in edit mode.
                If (Request("ricalcolaconticont") & "").Trim() = "true" Then
                    ' The stored warehouse and the causale stored on the in-transit line go into
                    ' the calculation. A False return aborts the body through the Catch, with a
                    ' message that names the in-transit mode.
                    If Not FunzioniPegasoWeb.CalcolaContiCont(DBData, FunzioniAnagrafiche.TipoCausale.Vendita, CType(Request("tiporiga"), Integer), ContoStandard, CentroDiCosto, VoceDiCosto, (Request("prodotto") & "").Trim(), RigaInTransito.Magazzino, RigaInTransito.CausaleVendita, CheckOmaggio, False, ChiaveElemento.Codice) Then Throw New Exception("er_CalcolaContiCont_modificarigaintransito")
                Else
                    ' Each of the three accounts is chosen on its own: a non-blank posted value,
                    ' else a non-blank stored value, else it stays empty. So a user can override
                    ' one account while the other two keep their stored codes.
                    If (Request("centrodicosto") & "").Trim() <> "" Then
                        CentroDiCosto = (Request("centrodicosto") & "").Trim()
                    ElseIf (RigaInTransito.CentroDiCosto & "").Trim() <> "" Then
                        CentroDiCosto = (RigaInTransito.CentroDiCosto & "").Trim()
                    End If
                    If (Request("vocedicosto") & "").Trim() <> "" Then
                        VoceDiCosto = (Request("vocedicosto") & "").Trim()
                    ElseIf (RigaInTransito.VoceDiCosto & "").Trim() <> "" Then
                        VoceDiCosto = (RigaInTransito.VoceDiCosto & "").Trim()
                    End If
                    If (Request("contostandard") & "").Trim() <> "" Then
                        ContoStandard = (Request("contostandard") & "").Trim()
                    ElseIf (RigaInTransito.ContoStandard & "").Trim() <> "" Then
                        ContoStandard = (RigaInTransito.ContoStandard & "").Trim()
                    End If
                End If
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                ChiaveListinoAssociato = ""
                If ChiaveElemento.AttributiFinanziari.Codice > 0 AndAlso (ChiaveElemento.AttributiFinanziari.ListinoVendita & "").Trim() <> "" Then ChiaveListinoAssociato = ChiaveElemento.AttributiFinanziari.ListinoVendita
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    ' Same lookup as for in-transit lines, with the booked line's product,
                    ' currency and warehouse. The validity date is still today's date, not the
                    ' invoice date, so an edit can pick up a tier that did not exist when the line
                    ' was first written.
                    Scaglione = FunzioniListini.RecuperaScaglioneValiditaAl(DBData, Nothing, RigaFattura.Prodotto, Integer.Parse(Date.Now.ToString("yyyyMMdd")), QTVen, RigaFattura.Valuta, ChiaveElemento.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, ChiaveElemento.Codice, ChiaveElemento.ClienteFatturazione, ChiaveElemento.CategoriaAppartenenza, ChiaveElemento.Consorzio, ChiaveElemento.Associazione, "", False, ChiaveListinoAssociato, RigaFattura.Magazzino, (UMProdotto.UM & "").Trim, 0)
                End If

                If (Request("ricalcolaconticont") & "").Trim() = "true" Then
                    ' For booked lines the causale passed is the header's Causale, whereas the
                    ' in-transit branch passes the causale stored on the line itself.
                    If Not FunzioniPegasoWeb.CalcolaContiCont(DBData, FunzioniAnagrafiche.TipoCausale.Vendita, CType(Request("tiporiga"), Integer), ContoStandard, CentroDiCosto, VoceDiCosto, (Request("prodotto") & "").Trim(), RigaFattura.Magazzino, Fattura.Causale, CheckOmaggio, False, ChiaveElemento.Codice) Then Throw New Exception("er_CalcolaContiCont_modificarigaintransito")
                Else
                    If (Request("centrodicosto") & "").Trim() <> "" Then
                        CentroDiCosto = (Request("centrodicosto") & "").Trim()
                    ElseIf (RigaFattura.CentroDiCosto & "").Trim() <> "" Then
                        CentroDiCosto = (RigaFattura.CentroDiCosto & "").Trim()
                    End If
                    If (Request("vocedicosto") & "").Trim() <> "" Then
                        VoceDiCosto = (Request("vocedicosto") & "").Trim()
                    ElseIf (RigaFattura.VoceDiCosto & "").Trim() <> "" Then
                        VoceDiCosto = (RigaFattura.VoceDiCosto & "").Trim()
                    End If
                    If (Request("contostandard") & "").Trim() <> "" Then
                        ' The stored fallback for booked lines is ContoProdotto. In-transit lines
                        ' fall back to their ContoStandard field instead.
                        ContoStandard = (Request("contostandard") & "").Trim()
                    ElseIf (RigaFattura.ContoProdotto & "").Trim() <> "" Then
                        ContoStandard = (RigaFattura.ContoProdotto & "").Trim()
                    End If
                End If
            Else
                'Ricalcolo tabella conti: non posso ricalcolare il conto standard perchè è stato lasciato possibilità di modifica
                Valuta = Fattura.Valuta

                ChiaveListinoAssociato = ""
                If ChiaveElemento.AttributiFinanziari.Codice > 0 AndAlso (ChiaveElemento.AttributiFinanziari.ListinoVendita & "").Trim() <> "" Then ChiaveListinoAssociato = ChiaveElemento.AttributiFinanziari.ListinoVendita
                ' A new article line gets a tier only when both a product and a quantity have been
                ' posted.
                If Request("tiporiga") = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    If (Request("prodotto") & "").Trim() <> "" Then
                        If (Request("quantita") & "").Trim() <> "" Then
                            ' Unlike the edit branches, this call passes the loaded Prodotto
                            ' rather than a code string, the header's currency, and an empty
                            ' warehouse argument.
                            Scaglione = FunzioniListini.RecuperaScaglioneValiditaAl(DBData, Nothing, Prodotto,
                                                                                    Integer.Parse(Date.Now.ToString("yyyyMMdd")),
                                                                                    QTVen,
                                                                                    Fattura.Valuta,
                                                                                    ChiaveElemento.Tipo,
                                                                                    TelnoVan.TelnoVan.TipoOrdine.Vendita,
                                                                                    ChiaveElemento.Codice,
                                                                                    ChiaveElemento.ClienteFatturazione,
                                                                                    ChiaveElemento.CategoriaAppartenenza,
                                                                                    ChiaveElemento.Consorzio,
                                                                                    ChiaveElemento.Associazione, "", False, ChiaveListinoAssociato, "", (UMProdotto.UM & "").Trim, 0)
                        End If

                        If (Request("ricalcolaconticont") & "").Trim() = "true" Then
                            ' On insert the warehouse comes from the posted magazzino, which Url
                            ' reads from the RicercaMagazzino popup. The causale is the header's.
                            If Not FunzioniPegasoWeb.CalcolaContiCont(DBData, FunzioniAnagrafiche.TipoCausale.Vendita, CType(Request("tiporiga"), Integer), ContoStandard, CentroDiCosto, VoceDiCosto, (Request("prodotto") & "").Trim(), (Request("magazzino") & "").Trim(), Fattura.Causale, CheckOmaggio, False, ChiaveElemento.Codice) Then Throw New Exception("er_CalcolaContiCont_InsRigaFAtturaCLassica")
                        Else
                            ' Without recalculation, a new line keeps only posted accounts, since
                            ' there is no stored row to fall back on.
                            If (Request("centrodicosto") & "").Trim() <> "" Then
                                CentroDiCosto = (Request("centrodicosto") & "").Trim()
                            Else
                                CentroDiCosto = ""
                            End If
                            If (Request("vocedicosto") & "").Trim() <> "" Then
                                VoceDiCosto = (Request("vocedicosto") & "").Trim()
                            Else
                                VoceDiCosto = ""
                            End If
                            If (Request("contostandard") & "").Trim() <> "" Then
                                ContoStandard = (Request("contostandard") & "").Trim()
                            Else
                                ContoStandard = ""
                            End If
                        End If
                    End If
                Else
                    ' New non-article lines always recompute their accounts, whatever
                    ' ricalcolaconticont says.
                    If Not FunzioniPegasoWeb.CalcolaContiCont(DBData, FunzioniAnagrafiche.TipoCausale.Vendita, CType(Request("tiporiga"), Integer), ContoStandard, CentroDiCosto, VoceDiCosto, (Request("prodotto") & "").Trim(), (Request("magazzino") & "").Trim(), Fattura.Causale, CheckOmaggio, False, ChiaveElemento.Codice) Then Throw New Exception("er_CalcolaContiCont_InsRigaFAtturaCLassica")
                End If
            End If

            'Recupera tutte le informazioni sul listino
            Dim ListinoDettagliato As FunzioniListini.ListinoDettagliato = FunzioniListini.CalcolaListinoDettagliato(Scaglione)

            'Prezzo
            Dim Prezzo As Decimal = 0
            ' The precedence is the same for the price and each discount below. "cambioqtusalist"
            ' forces the tier values. Otherwise a posted field wins even when it is blank, and a
            ' blank leaves 0 rather than the stored value. Then comes the stored line, then the
            ' tier when one was found. The eleven blocks repeat this order and have to be changed
            ' together.
            If Request("confermato") = "cambioqtusalist" Then
                ' cambioqtusalist is the repost sent when the user answers Yes to the price-list
                ' question that GeneraWindowRigaFattura raises after a quantity change, so the
                ' list values replace whatever price was typed.
                Prezzo = ListinoDettagliato.Prezzo
            ElseIf Request("prezzo") IsNot Nothing Then
                ' The key is present but empty, so Prezzo stays 0 and the stored price is not used
                ' as a fallback. A zero here can then trigger the tier reload further down.
                If (Request("prezzo") & "").Trim() <> "" Then Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                ' Reached only when the request carries no prezzo key at all. A present but blank
                ' key stops at the branch above.
                Prezzo = RigaInTransito.PrezzoVendita
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Prezzo = RigaFattura.PrezzoVendita
            ElseIf Scaglione.Chiave > 0 Then
                ' Only a request that is neither an edit nor carries a prezzo key reaches this
                ' test. A new line's first price therefore comes from the tier when one was found,
                ' and is 0 otherwise.
                Prezzo = ListinoDettagliato.Prezzo
            End If

            'Sconto1
            Dim Sconto1 As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                ' As with the price, the forced value comes from ListinoDettagliato, which was
                ' computed from whatever Scaglione holds at this point.
                Sconto1 = ListinoDettagliato.Sconto1
            ElseIf Request("sconto1") IsNot Nothing Then
                ' The same comma-to-point parse as for the price. Text that is not a number
                ' throws, and the body is dropped.
                If (Request("sconto1") & "").Trim() <> "" Then Sconto1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                Sconto1 = RigaInTransito.Sconto1
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Sconto1 = RigaFattura.Sconto1
            ElseIf Scaglione.Chiave > 0 Then
                Sconto1 = ListinoDettagliato.Sconto1
            End If

            'Sconto2
            Dim Sconto2 As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                Sconto2 = ListinoDettagliato.Sconto2
            ElseIf Request("sconto2") IsNot Nothing Then
                If (Request("sconto2") & "").Trim() <> "" Then Sconto2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                Sconto2 = RigaInTransito.Sconto2
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Sconto2 = RigaFattura.Sconto2
            ElseIf Scaglione.Chiave > 0 Then
                Sconto2 = ListinoDettagliato.Sconto2
            End If

            'Sconto3
            Dim Sconto3 As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                Sconto3 = ListinoDettagliato.Sconto3
            ElseIf Request("sconto3") IsNot Nothing Then
                If (Request("sconto3") & "").Trim() <> "" Then Sconto3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                Sconto3 = RigaInTransito.Sconto3
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Sconto3 = RigaFattura.Sconto3
            ElseIf Scaglione.Chiave > 0 Then
                Sconto3 = ListinoDettagliato.Sconto3
            End If

            'Sconto4
            Dim Sconto4 As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                Sconto4 = ListinoDettagliato.Sconto4
            ElseIf Request("sconto4") IsNot Nothing Then
                If (Request("sconto4") & "").Trim() <> "" Then Sconto4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                Sconto4 = RigaInTransito.Sconto4
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Sconto4 = RigaFattura.Sconto4
            ElseIf Scaglione.Chiave > 0 Then
                Sconto4 = ListinoDettagliato.Sconto4
            End If

            'Sconto5
            Dim Sconto5 As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                Sconto5 = ListinoDettagliato.Sconto5
            ElseIf Request("sconto5") IsNot Nothing Then
                If (Request("sconto5") & "").Trim() <> "" Then Sconto5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                Sconto5 = RigaInTransito.Sconto5
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Sconto5 = RigaFattura.Sconto5
            ElseIf Scaglione.Chiave > 0 Then
                Sconto5 = ListinoDettagliato.Sconto5
            End If

            'Sconto6
            Dim Sconto6 As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                Sconto6 = ListinoDettagliato.Sconto6
            ElseIf Request("sconto6") IsNot Nothing Then
                If (Request("sconto6") & "").Trim() <> "" Then Sconto6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                Sconto6 = RigaInTransito.Sconto6
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Sconto6 = RigaFattura.Sconto6
            ElseIf Scaglione.Chiave > 0 Then
                Sconto6 = ListinoDettagliato.Sconto6
            End If

            'Sconto7
            Dim Sconto7 As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                Sconto7 = ListinoDettagliato.Sconto7
            ElseIf Request("sconto7") IsNot Nothing Then
                If (Request("sconto7") & "").Trim() <> "" Then Sconto7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                Sconto7 = RigaInTransito.Sconto7
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Sconto7 = RigaFattura.Sconto7
            ElseIf Scaglione.Chiave > 0 Then
                Sconto7 = ListinoDettagliato.Sconto7
            End If

            'Sconto8
            Dim Sconto8 As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                Sconto8 = ListinoDettagliato.Sconto8
            ElseIf Request("sconto8") IsNot Nothing Then
                If (Request("sconto8") & "").Trim() <> "" Then Sconto8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                Sconto8 = RigaInTransito.Sconto8
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Sconto8 = RigaFattura.Sconto8
            ElseIf Scaglione.Chiave > 0 Then
                Sconto8 = ListinoDettagliato.Sconto8
            End If

            'Sconto 9
            Dim Sconto9 As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                Sconto9 = ListinoDettagliato.Sconto9
            ElseIf Request("sconto9") IsNot Nothing Then
                If (Request("sconto9") & "").Trim() <> "" Then Sconto9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                Sconto9 = RigaInTransito.Sconto9
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                Sconto9 = RigaFattura.Sconto9
            ElseIf Scaglione.Chiave > 0 Then
                Sconto9 = ListinoDettagliato.Sconto9
            End If

            'ScontoNC
            Dim ScontoNC As Decimal = 0
            If Request("confermato") = "cambioqtusalist" Then
                ' ScontoNC follows the same precedence but is kept apart from the nine discounts.
                ' It enters PrezzoScontatoNonConsiderato below, while PrezzoScontato and the total
                ' shown on the server leave it out.
                ScontoNC = ListinoDettagliato.ScontoNC
            ElseIf Request("scontonc") IsNot Nothing Then
                If (Request("scontonc") & "").Trim() <> "" Then ScontoNC = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)
            ElseIf Request("azione") = "modificarigaintransito" Then
                ScontoNC = RigaInTransito.ScontoNC
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                ScontoNC = RigaFattura.ScontoNC
            ElseIf Scaglione.Chiave > 0 Then
                ScontoNC = ListinoDettagliato.ScontoNC
            End If

            'Recupera il prezzo scontato
            Dim PrezzoScontatoNonConsiderato As Decimal = FunzioniListini.CalcolaPrezzoScontatoListinoConScontoNonConsiderato(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC)

            'Azzera se necessario lo scaglione

            If Request("confermato") = "cambioqtusalist" Then
                ' SoggettoAListino is only ever set to True in this method. When no tier is found
                ' and "cambioqtusalist" was not requested, both ByRef flags keep whatever the
                ' caller passed in.
                SoggettoAListino = True
                ' Forced True whether or not a tier was found. With no tier, the compliance labels
                ' stay hidden anyway and the hidden field is written as "true".
                RispettaListino = True
            Else
                If Scaglione.Chiave > 0 Then
                    ' The caller asks its price-list question only when this flag is True,
                    ' RispettaListino ends up False and the request is a quantity change.
                    SoggettoAListino = True

                    ' A discounted value of zero means no price reached the line from the request
                    ' or the stored row. The whole set of price and discounts is then reloaded
                    ' from the tier, and the line counts as following the list.
                    If PrezzoScontatoNonConsiderato = 0 Then
                        RispettaListino = True
                        'Recupera i dati del primo scaglione
                        Prezzo = ListinoDettagliato.Prezzo
                        Sconto1 = ListinoDettagliato.Sconto1
                        Sconto2 = ListinoDettagliato.Sconto2
                        Sconto3 = ListinoDettagliato.Sconto3
                        Sconto4 = ListinoDettagliato.Sconto4
                        Sconto5 = ListinoDettagliato.Sconto5
                        Sconto6 = ListinoDettagliato.Sconto6
                        Sconto7 = ListinoDettagliato.Sconto7
                        Sconto8 = ListinoDettagliato.Sconto8
                        Sconto9 = ListinoDettagliato.Sconto9
                        ScontoNC = ListinoDettagliato.ScontoNC
                    ElseIf PrezzoScontatoNonConsiderato <> ListinoDettagliato.ValoreFinaleConNonConsiderato Then
                        ' A price that differs from the tier's final value is accepted as a
                        ' deviation on any refresh except a quantity change. Only a quantity
                        ' change may bring the tier values back.
                        If Request("confermato") = "cambioqt" Then
                            ' chiavelistinoprec is the tier key the previous render put into Url.
                            ' Integer.Parse throws on non-numeric text, and the Catch at the end
                            ' then drops the whole window body.
                            If (Request("chiavelistinoprec") & "").Trim() <> "" AndAlso Integer.Parse(Request("chiavelistinoprec") & "") > 0 Then
                                ' Only the exact text "false" keeps the user's values. For
                                ' example, with chiavelistinoprec 7 and rispettavalistino "true",
                                ' the tier values replace the typed ones and the line counts as
                                ' compliant. A missing field takes the same Else branch.
                                If (Request("rispettavalistino") & "").Trim() = "false" Then
                                    RispettaListino = False
                                Else
                                    'Recupera i dati del primo scaglione
                                    RispettaListino = True
                                    Prezzo = ListinoDettagliato.Prezzo
                                    Sconto1 = ListinoDettagliato.Sconto1
                                    Sconto2 = ListinoDettagliato.Sconto2
                                    Sconto3 = ListinoDettagliato.Sconto3
                                    Sconto4 = ListinoDettagliato.Sconto4
                                    Sconto5 = ListinoDettagliato.Sconto5
                                    Sconto6 = ListinoDettagliato.Sconto6
                                    Sconto7 = ListinoDettagliato.Sconto7
                                    Sconto8 = ListinoDettagliato.Sconto8
                                    Sconto9 = ListinoDettagliato.Sconto9
                                    ScontoNC = ListinoDettagliato.ScontoNC
                                End If
                            Else
                                ' With no tier on the previous render (key 0, blank, or zero or
                                ' less), a quantity change that now finds a tier does not impose
                                ' it. The line is marked as deviating, and on this cambioqt
                                ' request the caller can then ask whether to apply the list.
                                RispettaListino = False
                            End If
                        Else
                            ' Outside a quantity change, a differing value only marks the
                            ' deviation. The posted or stored figures are kept as they are.
                            RispettaListino = False
                        End If
                    Else
                        ' Only the resulting values are compared, not the single fields. A
                        ' different mix of price and discounts that lands on the same final value
                        ' still counts as compliant.
                        RispettaListino = True
                    End If
                End If
            End If

            'Recupera il prezzo scontato
            Dim PrezzoScontato As Decimal = FunzioniListini.CalcolaPrezzoScontatoListino(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

            ' Codes and percentages for the three commission roles. They keep an empty code and 0
            ' when VISUALIZZAPROVVIGIONI is off, and in that case neither the commission section
            ' nor its Url parts are built.
            Dim CapozonaRiga As String = ""
            Dim ProvvigioneCapozona As Decimal = 0
            Dim AgenteRiga As String = ""
            Dim ProvvigioneAgente As Decimal = 0
            Dim NegozioRiga As String = ""
            Dim ProvvigioneNegozio As Decimal = 0

            ' Boolean.Parse accepts only true or false, in any letter case, so any other
            ' VISUALIZZAPROVVIGIONI text throws and drops the body. The same holds for each
            ' ListaParametri and ListaFunzioni flag parsed further down.
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZAPROVVIGIONI")) Then
                If (Request("confermato") & "").Trim() = "ricalcolaprov" OrElse (Request("confermato") & "").Trim() = "cambioqt" OrElse ((Request("azione") & "").Trim() = "inseriscirigalibera" AndAlso (Request("confermato") & "").Trim() = "") Then
                    ' Recalculates all three commissions from the tier, the price, the discounts
                    ' and the shipping customer, overwriting any posted values. This runs on an
                    ' explicit recalculation, on a quantity change, and on the first opening of a
                    ' free insert, when confermato is still empty. A False result aborts the
                    ' window.
                    If Not FunzioniListini.CalcolaProvvigioni(Scaglione.Chiave, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ChiaveElementoSpedizione.Codice, CapozonaRiga, ProvvigioneCapozona, AgenteRiga, ProvvigioneAgente, NegozioRiga, ProvvigioneNegozio) Then Throw New Exception("er_CalcolaProvvigioni")
                Else
                    ' Without a recalculation, each enabled role takes the posted value first,
                    ' then the stored line, then the customer and tier defaults when a tier
                    ' exists. A disabled role keeps an empty code and 0.
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONECAPOZONA")) Then
                        'Capozona
                        If Request("capozona") & "" <> "" Then
                            ' The concatenation binds before <>, so a missing field counts as
                            ' blank. The posted code is used exactly as sent, with no trimming.
                            CapozonaRiga = Request("capozona")
                        ElseIf Request("azione") = "modificarigaintransito" Then
                            CapozonaRiga = RigaInTransito.Capozona
                        ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                            CapozonaRiga = RigaFattura.Capozona
                        ElseIf Scaglione.Chiave > 0 Then
                            ' The holder's capozona is the default only when a tier exists. A new
                            ' line without a tier keeps an empty code.
                            CapozonaRiga = ChiaveElemento.Capozona
                        End If
                        If (Request("provvigionecapozona") & "").Trim() <> "" Then
                            ' Posted percentages use the same comma-to-point parse as prices, so
                            ' "2,5" and "2.5" give the same value.
                            ProvvigioneCapozona = Decimal.Parse(Request("provvigionecapozona").Replace(",", "."), FormatoDecimali)
                        ElseIf Request("azione") = "modificarigaintransito" Then
                            ProvvigioneCapozona = RigaInTransito.ProvvigioneCapozona
                        ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                            ProvvigioneCapozona = RigaFattura.ProvvigioneCapozona
                        ElseIf Scaglione.Chiave > 0 Then
                            ' The default percentage comes from the tier record itself, not from
                            ' ListinoDettagliato.
                            ProvvigioneCapozona = Scaglione.ProvvigioneCapozona
                        End If
                    End If

                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONEAGENTE")) Then
                        'Agente
                        If Request("agente") & "" <> "" Then
                            AgenteRiga = Request("agente")
                        ElseIf Request("azione") = "modificarigaintransito" Then
                            AgenteRiga = RigaInTransito.Agente
                        ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                            AgenteRiga = RigaFattura.Agente
                        ElseIf Scaglione.Chiave > 0 Then
                            ' The agent default follows the capozona rule: the holder's agent, and
                            ' only when a tier exists.
                            AgenteRiga = ChiaveElemento.Agente
                        End If
                        If (Request("provvigioneagente") & "").Trim() <> "" Then
                            ProvvigioneAgente = Decimal.Parse(Request("provvigioneagente").Replace(",", "."), FormatoDecimali)
                        ElseIf Request("azione") = "modificarigaintransito" Then
                            ProvvigioneAgente = RigaInTransito.ProvvigioneAgente
                        ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                            ProvvigioneAgente = RigaFattura.ProvvigioneAgente
                        ElseIf Scaglione.Chiave > 0 Then
                            ProvvigioneAgente = Scaglione.ProvvigioneAgente
                        End If
                    End If

                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONENEGOZIO")) Then
                        'Negozio
                        If Request("negozio") & "" <> "" Then
                            NegozioRiga = Request("negozio")
                        ElseIf Request("azione") = "modificarigaintransito" Then
                            NegozioRiga = RigaInTransito.Negozio
                        ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                            NegozioRiga = RigaFattura.Negozio
                        ElseIf Scaglione.Chiave > 0 Then
                            ' Likewise, the holder's shop is the default only when a tier exists.
                            ' Without one, a new line keeps an empty shop code and 0 percent.
                            NegozioRiga = ChiaveElemento.Negozio
                        End If
                        If (Request("provvigionenegozio") & "").Trim() <> "" Then
                            ProvvigioneNegozio = Decimal.Parse(Request("provvigionenegozio").Replace(",", "."), FormatoDecimali)
                        ElseIf Request("azione") = "modificarigaintransito" Then
                            ProvvigioneNegozio = RigaInTransito.ProvvigioneNegozio
                        ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                            ProvvigioneNegozio = RigaFattura.ProvvigioneNegozio
                        ElseIf Scaglione.Chiave > 0 Then
                            ProvvigioneNegozio = Scaglione.ProvvigioneNegozio
                        End If
                    End If
                End If
            End If


            'RICALCOLO IVA
            Dim AssoggettamentoIva As New FunzioniAnagrafiche.AssoggettamentoFiscale
            ' Runs only on ricalcolaiva=true, which is sent by a product change and by the gift
            ' toggle. Otherwise AssoggettamentoIva stays empty here, and the VAT field is filled
            ' further down from the request, the stored line or a separate lookup.
            If (Request("ricalcolaiva") & "").Trim() = "true" Then
                ' A separate header read, driven only by a posted chiavefattura. When that key is
                ' absent, it stays empty, and each lookup below takes its posted-cliente path
                ' instead of reading this header.
                Dim FatturaLettaDB As New FunzioniFattureVendita.TestataFatturaVendita
                If (Request("chiavefattura") & "").Trim() <> "" Then
                    FatturaLettaDB = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, CInt(Request("chiavefattura")))
                    If FatturaLettaDB.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
                End If

                Dim CodiceProdotto As String = ""
                If Request("azione") = "modificarigaintransito" Then
                    ' In edit modes the product code for VAT comes from the stored line, so a
                    ' posted prodotto does not change the VAT of an edit.
                    CodiceProdotto = RigaInTransito.Prodotto
                ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                    CodiceProdotto = RigaFattura.Prodotto
                Else
                    CodiceProdotto = (Request("prodotto") & "").Trim()
                End If

                ' The line code is passed as the product argument for article lines and as the
                ' following argument for service lines. Other line types pass neither, so only the
                ' customer and the gift flag decide the VAT code.
                Select Case TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo
                        If (CodiceProdotto & "").Trim() <> "" Then
                            If Request("chiavefattura") & "" <> "" Then
                                ' With an invoice key, the header's billing customer, the product
                                ' and the gift flag decide the code. The exemption argument is 0
                                ' here.
                                AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, FatturaLettaDB.ClienteFatturazione, CodiceProdotto & "", "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                            Else
                                ' Without an invoice key, the posted cliente is tried first. When
                                ' that gives no code, the lookup is repeated with the holder's
                                ' billing customer.
                                AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), CodiceProdotto, "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                                If (AssoggettamentoIva.Codice & "").Trim() = "" Then
                                    AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, ChiaveElemento.ClienteFatturazione, CodiceProdotto, "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                                End If
                            End If
                        Else
                            ' An article line with no product yet still gets a lookup, by customer
                            ' and gift flag alone.
                            If Request("chiavefattura") & "" <> "" Then
                                AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, FatturaLettaDB.ClienteFatturazione, "", "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                            Else
                                AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), "", "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                                If (AssoggettamentoIva.Codice & "").Trim() = "" Then
                                    AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, ChiaveElemento.ClienteFatturazione, "", "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                                End If
                            End If
                        End If
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaServizio
                        If Request("chiavefattura") & "" <> "" Then
                            ' For service lines the line code goes into the argument after the
                            ' product, and the product argument is empty.
                            AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, FatturaLettaDB.ClienteFatturazione, "", CodiceProdotto, 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                        Else
                            AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), "", CodiceProdotto, 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                            If (AssoggettamentoIva.Codice & "").Trim() = "" Then
                                AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, ChiaveElemento.ClienteFatturazione, "", CodiceProdotto, 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                            End If
                        End If
                    Case Else
                        'Riga senza iva riferimenti o commento
                        If Request("chiavefattura") & "" <> "" Then
                            AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, FatturaLettaDB.ClienteFatturazione, "", "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                        Else
                            AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), "", "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                            If (AssoggettamentoIva.Codice & "").Trim() = "" Then
                                AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, ChiaveElemento.ClienteFatturazione, "", "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                            End If
                        End If
                End Select
            End If

            'Costruzione dell'url
            Dim Container2 As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "")
            ' Url is not a plain query string but a piece of JavaScript source. It is always
            ' pasted between single quotes inside AjaxExecute('...'). Each "'+
            ' encodeURIComponent($('id').value)+'" part closes that literal, reads the field's
            ' current value in the browser when the handler fires, and reopens the literal. Values
            ' already known on the server are escaped here instead. Any part appended later has to
            ' follow the same quoting, or every handler built from Url stops working.
            Dim Url As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            ' Server-known values such as page and azione are percent-encoded on the server and
            ' written into the literal as constants. Field values are read in the browser.
            Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Url &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            ' chiaveriga goes through ValidateString with a Numeric match before it is placed
            ' inside the script string.
            Url &= "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(Request("chiaveriga"), TelnoVan.TelnoVan.MatchType.Numeric) & "')+'"

            ' The ID TextModificaQuantita must match the quantity box built further down. If the
            ' box is renamed, the lookup in the browser fails and every handler built from Url
            ' stops working.
            Url &= "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaQuantita').value)+'"

            ' The server reads these two parts back as centrodicosto and vocedicosto and uses them
            ' as the popups' values on the next render, ahead of the stored line.
            Url &= "&centrodicosto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaCentroDiCosto_Hidden').value)+'"

            Url &= "&vocedicosto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaVoceDiCosto_Hidden').value)+'"

            'url_commessa
            If ListaFunzioniCommessa.ContainsKey("GESTIONECOMMESSA") AndAlso Boolean.Parse(ListaFunzioniCommessa("GESTIONECOMMESSA")) Then
                ' Added under the same GESTIONECOMMESSA test that renders the TextCommessa popup,
                ' so this part and its source field exist together.
                Url &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_TextCommessa_Hidden').value)+'"
            End If

            Url &= "&contostandard='+ encodeURIComponent($('" & Me.ClientID & "_RicercaContoStandard_Hidden').value)+'"
            If Request("azione") = "inseriscirigalibera" Then
                ' A missing tiporiga is handled as an article line here, in line with the TipoRiga
                ' default.
                If (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo OrElse Request("tiporiga") & "" = "" Then
                    ' New article lines read the product and warehouse from popups. Labour lines
                    ' read the product from the free-text box, and other types send no warehouse.
                    Url &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaProdotto_Hidden').value)+'"
                    Url &= "&magazzino='+ encodeURIComponent($('" & Me.ClientID & "_RicercaMagazzino_Hidden').value)+'"
                ElseIf (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera Then
                    ' Labour lines post their free-text description as prodotto. That text is what
                    ' the product text box shows again on the next refresh.
                    Url &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"
                End If
                ' dataconsegna is put together in the browser as a yyyyMMdd string from three
                ' selects, each padded with zeros; for example, day 7 becomes "07".
                Url &= "&dataconsegna='+ PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Giorno').value, 2) +'"
            ElseIf Request("tiporiga") & "" = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                ' In edit modes the warehouse popup is read only for booked article lines whose
                ' DDT key is zero or less.
                If (Request("azione") & "").Trim() = "modificariga" AndAlso (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo AndAlso RigaFattura.ChiaveDDT <= 0 Then
                    Url &= "&magazzino='+ encodeURIComponent($('" & Me.ClientID & "_RicercaMagazzino_Hidden').value)+'"
                End If
                If Request("azione") = "modificarigaintransito" Then
                    ' Edits send the stored product code as a constant, because the product is
                    ' shown as plain text there and cannot change.
                    Url &= "&prodotto=" & Uri.EscapeDataString(RigaInTransito.Prodotto & "")
                Else
                    ' Booked edits, detail view and any other action reaching this branch send the
                    ' booked line's product code as a constant.
                    Url &= "&prodotto=" & Uri.EscapeDataString(RigaFattura.Prodotto & "")
                End If
                Url &= "&dataconsegna='+ PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Giorno').value, 2) +'"
            Else
                ' Non-article lines in the edit modes read the product from the free-text box
                ' TextProdotto.
                Url &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"
                Url &= "&dataconsegna='+ PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Giorno').value, 2) +'"
            End If
            Url &= "&prezzo='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaPrezzo').value)+'"

            ' Discount boxes are posted as typed. The server replaces commas with points when it
            ' parses them.
            Url &= "&sconto1='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto1').value)+'"
            Url &= "&sconto2='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto2').value)+'"
            Url &= "&sconto3='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto3').value)+'"
            Url &= "&sconto4='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto4').value)+'"
            Url &= "&sconto5='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto5').value)+'"
            Url &= "&sconto6='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto6').value)+'"
            Url &= "&sconto7='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto7').value)+'"
            Url &= "&sconto8='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto8').value)+'"
            Url &= "&sconto9='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto9').value)+'"
            Url &= "&scontonc='+encodeURIComponent($('" & Me.ClientID & "_TextModificaScontoNC').value)+'"

            ' The checked state becomes the text "true" or "false", which is the form
            ' Boolean.Parse expects for checkomaggio.
            Url &= "&checkomaggio='+$('" & Me.ClientID & "_CheckOmaggio').checked+'"
            Url &= "&iva='+ encodeURIComponent($('" & Me.ClientID & "_RicercaIva_Hidden').value)+'"
            ' prodottoobsoleto is not a dialog field. It is passed on unchanged from request to
            ' request.
            Url &= "&prodottoobsoleto=" & Uri.EscapeDataString(Request("prodottoobsoleto") & "")
            ' The current tier key travels to the next refresh as chiavelistinoprec. Only a
            ' positive value lets a quantity change restore the tier prices. With no tier it is
            ' sent as 0.
            If Scaglione.Chiave > 0 Then
                Url &= "&chiavelistinoprec=" & Scaglione.Chiave
            Else
                Url &= "&chiavelistinoprec=0"
            End If

            'Gestione provvigioni
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZAPROVVIGIONI")) Then
                If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONECAPOZONA")) Then
                    ' Each enabled commission role posts its popup code and percentage box. The
                    ' commission section renders those same controls under the same flags.
                    Url &= "&capozona='+encodeURIComponent($('" & Me.ClientID & "_RicercaCapozona_Hidden').value)+'"
                    Url &= "&provvigionecapozona='+encodeURIComponent($('" & Me.ClientID & "_TextProvvigioneCapozona').value)+'"
                End If

                If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONEAGENTE")) Then
                    Url &= "&agente='+encodeURIComponent($('" & Me.ClientID & "_RicercaAgente_Hidden').value)+'"
                    Url &= "&provvigioneagente='+encodeURIComponent($('" & Me.ClientID & "_TextProvvigioneAgente').value)+'"
                End If

                If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONENEGOZIO")) Then
                    Url &= "&negozio='+encodeURIComponent($('" & Me.ClientID & "_RicercaNegozio_Hidden').value)+'"
                    Url &= "&provvigionenegozio='+encodeURIComponent($('" & Me.ClientID & "_TextProvvigioneNegozio').value)+'"
                End If
            End If

            If Request("tiporiga") <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                ' Non-article lines post the UM chosen in the RicercaUM popup. Article lines post
                ' a fixed UM decided on the server.
                Url &= "&um='+encodeURIComponent($('" & Me.ClientID & "_RicercaUM_Hidden').value)+'"
            Else
                If (Prodotto.Codice & "").Trim() <> "" Then
                    ' The UM for article lines comes from the product, then the stored line, then
                    ' the company's UMNUMERICA. The display at the quantity row follows the same
                    ' order.
                    Url &= "&um=" & Prodotto.UnitaMisura
                ElseIf RigaFattura.Chiave > 0 Then
                    Url &= "&um=" & RigaFattura.UnitaMisura
                ElseIf RigaInTransito.Chiave > 0 Then
                    Url &= "&um=" & RigaInTransito.UnitaMisura
                Else
                    Url &= "&um=" & Login.ParametriAziendali("UMNUMERICA")
                End If
            End If
            ' References are read from TextModificaRiferimenti and encoded once, and the server
            ' puts the posted text back into the box as it arrives.
            Url &= "&riferimenti='+encodeURIComponent($('" & Me.ClientID & "_TextModificaRiferimenti').value)+'"

            ' The reference date is built like the delivery date: a yyyyMMdd string from three
            ' zero-padded selects.
            Url &= "&datariferimenti='+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Anno').value, 4)+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Mese').value, 2)+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Giorno').value, 2)+'"

            If (Request("azione") & "").Trim() = "inseriscirigalibera" Then
                ' The note gets an extra escape() layer on top of encodeURIComponent. The note box
                ' below applies HttpUtility.UrlDecode to the posted value to remove that layer, so
                ' the two must stay paired.
                Url &= "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextModificaNota').value)) +'"
                ' The carry-to-invoice flag is posted as true or false and read back with
                ' Boolean.Parse when the note box is rebuilt.
                Url &= "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked)+'"
            End If

            If Request("azione") = "modificarigaintransito" Then
                GeneraUrl(Url, True, True, False)
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                GeneraUrl(Url, True, False, True)
            Else
                GeneraUrl(Url, True, False, True)
            End If
            ' Sends back the HiddenRispettavaListino value as the browser last left it. On the
            ' next "cambioqt" request, "false" keeps the user's prices instead of reloading the
            ' tier.
            Url &= "&rispettavalistino='+ encodeURIComponent($('" & Me.ClientID & "_HiddenRispettavaListino').value) + '"

            ' Mirrors the sale-UM test used for QTVen, so umvend and quantitavendita are posted
            ' exactly when the sale-UM row is rendered.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                If Not AgenziaVetro Then
                    ' Normal lines send the UM chosen in the popup. DDT-linked lines send the
                    ' stored UM, because their popup is not rendered.
                    Url &= "&umvend='+ encodeURIComponent($('" & Me.ClientID & "_SelUMVen_Hidden').value)+'"
                Else
                    Url &= "&umvend=" & UMProdotto.UM
                End If
                ' TextModificaQuantitaVendita exists only under this same condition, which is why
                ' the Else branch falls back to the stock quantity box.
                Url &= "&quantitavendita='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaQuantitaVendita').value)+'"
            Else
                ' Without sale UM, quantitavendita just repeats the main quantity box.
                Url &= "&quantitavendita='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaQuantita').value)+'"
            End If


            'Costruisce la tabella di tutti i dati del prodotto

            Dim Table As New Table
            ' The outer table holds one row, with the line data in a 75% cell and the price grid
            ' in a 25% cell, followed by the optional confirm row.
            Table.CssClass = "InTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 2
            Table.CellSpacing = 0
            Dim Row As New TableRow
            Dim Cell As TableCell

            '<Dati della riga> FAT
            Cell = New TableCell
            Cell.Width = Unit.Percentage(75)
            Cell.VerticalAlign = VerticalAlign.Top
            ' TableDati stacks the title row, the data row, the optional note, the references, the
            ' commissions and the optional commessa.
            Dim TableDati As New Table()
            TableDati.CellPadding = 0
            TableDati.CellSpacing = 0
            TableDati.Width = Unit.Percentage(100)
            Dim RowDati As New TableRow()
            RowDati.CssClass = "HeaderRow"
            Dim CellDati As New TableCell()
            CellDati.ColumnSpan = 2
            If Language.ContainsKey("inforiga") Then
                CellDati.Text = Language("inforiga")
            Else
                CellDati.Text = "inforiga"
            End If
            RowDati.Cells.Add(CellDati)
            TableDati.Rows.Add(RowDati)
            RowDati = New TableRow()
            CellDati = New TableCell()
            ' The left data column (65%) holds product, quantity, sale UM, delivery date and
            ' accounts. The right column holds warehouse, VAT and the stock price.
            CellDati.Width = Unit.Percentage(65)
            CellDati.VerticalAlign = VerticalAlign.Top
            Dim TableCellDati As New Table()
            TableCellDati.CellPadding = 0
            TableCellDati.CellSpacing = 0
            TableCellDati.Width = Unit.Percentage(100)
            Dim RowCellDati As TableRow
            Dim CellCellDati As TableCell
            Dim TextBox As TextBox

            RowCellDati = New TableRow
            CellCellDati = New TableCell
            CellCellDati.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("prodotto") Then
                CellCellDati.Text = Language("prodotto")
            Else
                CellCellDati.Text = "prodotto"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell
            CellCellDati.ColumnSpan = 3
            ' In the edit modes the product cell shows plain text for article lines and an
            ' editable description for labour lines. Which one is chosen depends on the posted
            ' tiporiga, not on the stored type.
            If Request("azione") = "modificarigaintransito" Then
                If (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    CellCellDati.Text &= RigaInTransito.Prodotto & " - " & RigaInTransito.DescrizioneProdotto
                ElseIf (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera Then
                    TextBox = New TextBox()
                    TextBox.Width = Unit.Percentage(90)
                    TextBox.MaxLength = 255
                    TextBox.CssClass = "InputRed"
                    TextBox.ID = "TextProdotto"
                    ' A posted description wins over the stored one, so an edit in progress
                    ' survives refreshes.
                    If (Request("prodotto") & "").Trim() <> "" Then
                        TextBox.Text = Request("prodotto")
                    Else
                        TextBox.Text = RigaInTransito.DescrizioneProdotto
                    End If
                    CellCellDati.Controls.Add(TextBox)
                End If
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                If (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    CellCellDati.Text &= RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto
                ElseIf (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera Then
                    TextBox = New TextBox()
                    TextBox.Width = Unit.Percentage(90)
                    TextBox.MaxLength = 255
                    TextBox.CssClass = "InputRed"
                    TextBox.ID = "TextProdotto"
                    If (Request("prodotto") & "").Trim() <> "" Then
                        TextBox.Text = Request("prodotto")
                    Else
                        TextBox.Text = RigaFattura.DescrizioneProdotto
                    End If
                    CellCellDati.Controls.Add(TextBox)
                End If
            Else
                If (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    ' The two container IDs point at the Container4 and Container5 DIVs that
                    ' GeneraWindowRigaFattura adds under this control. Every search popup in this
                    ' method receives the same pair.
                    Dim PopUpRicercaProdotto As New PopUpRicerca.PopupRicerca(Login, "RicercaProdotto", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    PopUpRicercaProdotto.CodeField = "CODICE"
                    PopUpRicercaProdotto.DescriptionField = "DESCRIZIONE"
                    PopUpRicercaProdotto.HighLight = True
                    PopUpRicercaProdotto.Width = Unit.Percentage(90)
                    ' The posted product is kept across refreshes, so the popup still shows the
                    ' choice after a quantity change.
                    If (Request("prodotto") & "").Trim() <> "" Then PopUpRicercaProdotto.Value = Request("prodotto")
                    ' A new product triggers a quantity-change refresh that also recomputes the
                    ' accounts and the VAT code, so the tier, the accounts and the VAT follow the
                    ' chosen product.
                    PopUpRicercaProdotto.OnChangeValue = "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & Url & "&confermato=cambioqt&ricalcolaconticont=true&ricalcolaiva=true','" & Container2 & "','POST','windowrigafattura');"
                    CellCellDati.Controls.Add(PopUpRicercaProdotto)
                ElseIf (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera Then
                    TextBox = New TextBox()
                    TextBox.Width = Unit.Percentage(90)
                    TextBox.MaxLength = 255
                    TextBox.CssClass = "InputRed"
                    TextBox.ID = "TextProdotto"
                    If (Request("prodotto") & "").Trim() <> "" Then TextBox.Text = Request("prodotto")
                    CellCellDati.Controls.Add(TextBox)
                End If
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.Width = Unit.Percentage(16.5)
            If Language.ContainsKey("quantita") Then
                CellCellDati.Text = Language("quantita")
            Else
                CellCellDati.Text = "quantita"
            End If
            CellCellDati.Attributes.Add("Style", "padding-left:5px")
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.Width = Unit.Percentage(8)
            CellCellDati.HorizontalAlign = HorizontalAlign.Center
            ' Article lines show a fixed UM as text, and other lines get a UM popup, again chosen
            ' by the posted tiporiga.
            If (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                If (Prodotto.Codice & "").Trim() <> "" Then
                    CellCellDati.Text = Prodotto.UnitaMisura
                ElseIf RigaFattura.Chiave > 0 Then
                    CellCellDati.Text = RigaFattura.UnitaMisura
                ElseIf RigaInTransito.Chiave > 0 Then
                    CellCellDati.Text = RigaInTransito.UnitaMisura
                Else
                    CellCellDati.Text = Login.ParametriAziendali("UMNUMERICA")
                End If
            Else
                ' Non-article lines pick their UM freely from an_unitmisura. The default is the
                ' posted value, then the stored line, then UMNUMERICA.
                Dim PopUpRicercaUMRiga As New PopUpRicerca.PopupRicerca(Login, "RicercaUM", "an_unitmisura", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)

                PopUpRicercaUMRiga.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                PopUpRicercaUMRiga.Width = Unit.Percentage(100)
                PopUpRicercaUMRiga.NumeroMinimoCaratteriXAutocompletamentoValue = 1
                PopUpRicercaUMRiga.HighLight = True
                If (Request("um") & "").Trim() <> "" Then
                    PopUpRicercaUMRiga.Value = Request("um")
                Else
                    If Request("azione") = "modificarigaintransito" Then
                        PopUpRicercaUMRiga.Value = RigaInTransito.UnitaMisura
                    ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                        PopUpRicercaUMRiga.Value = RigaFattura.UnitaMisura
                    Else
                        PopUpRicercaUMRiga.Value = Login.ParametriAziendali("UMNUMERICA")
                    End If
                End If
                PopUpRicercaUMRiga.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
                CellCellDati.Controls.Add(PopUpRicercaUMRiga)
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.Width = Unit.Percentage(27)
            TextBox = New TextBox()
            ' This ID is read by Url, by the quantitavendita fallback and by Window.AttivaFocus,
            ' so renaming it breaks all three.
            TextBox.ID = "TextModificaQuantita"
            TextBox.CssClass = "InputRedRight"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Width = Unit.Percentage(98)
            ' A posted quantity is shown exactly as typed, without rounding. Stored quantities are
            ' rounded to NumeroDecimaliQuantita.
            If (Request("quantita") & "").Trim() <> "" Then
                TextBox.Text = Request("quantita")
            ElseIf Request("azione") = "modificarigaintransito" Then
                ' The rounded Decimal becomes text by implicit conversion, so the server's current
                ' culture chooses the decimal separator shown.
                TextBox.Text = Math.Round(RigaInTransito.Quantita, NumeroDecimaliQuantita)
                ' The quantity is locked for lines that come from a DDT.
                If RigaInTransito.ChiaveDDT <> 0 Then
                    TextBox.ReadOnly = True
                End If
            ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                TextBox.Text = Math.Round(RigaFattura.Quantita, NumeroDecimaliQuantita)
                ' Booked lines with a non-zero DDT key get the same lock. The test covers detail
                ' view as well as booked edits.
                If RigaFattura.ChiaveDDT <> 0 Then
                    TextBox.ReadOnly = True
                End If
            End If
            If (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                ' Only article lines refresh on a quantity change, because only they look up a
                ' quantity-dependent tier.
                TextBox.Attributes.Add("onchange", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & Url & "&confermato=cambioqt','" & Container2 & "','POST','windowrigafattura');")
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)

            'Omaggio
            CellCellDati = New TableCell()
            CellCellDati.Width = Unit.Percentage(48.5)
            Dim CheckBoxOmaggio As New HtmlControls.HtmlInputCheckBox()
            CheckBoxOmaggio.ID = "CheckOmaggio"
            ' The box shows CheckOmaggio, which already holds the posted, stored or default value
            ' chosen above.
            CheckBoxOmaggio.Checked = CheckOmaggio
            Dim UrlOmaggio As String = Url & "&ricalcolaiva=true&ricalcolaconticont=true"
            ' Toggling the gift flag recomputes VAT and accounts, because both lookups take
            ' CheckOmaggio.
            CheckBoxOmaggio.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & UrlOmaggio & "','" & Container2 & "','POST','windowrigafattura');")
            CellCellDati.Controls.Add(CheckBoxOmaggio)
            Dim labelomaggio As New WebControls.Label()
            labelomaggio.Text = " "
            If Language.ContainsKey("omaggio") Then
                labelomaggio.Text &= Language("omaggio")
            Else
                labelomaggio.Text &= "omaggio"
            End If
            labelomaggio.Text &= " "
            CellCellDati.Controls.Add(labelomaggio)
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                RowCellDati = New TableRow()

                CellCellDati = New TableCell
                CellCellDati.CssClass = "textTruncate"

                CellCellDati.Attributes.Add("Style", "padding-left:5px")
                CellCellDati.TabIndex = 5
                If Language.ContainsKey("umven") Then
                    CellCellDati.Text = Language("umven")
                Else
                    CellCellDati.Text = "umven"
                End If
                If Language.ContainsKey("umvendita") Then
                    CellCellDati.ToolTip = Language("umvendita")
                Else
                    CellCellDati.ToolTip = "umvendita"
                End If
                RowCellDati.Cells.Add(CellCellDati)
                CellCellDati = New TableCell()
                CellCellDati.HorizontalAlign = HorizontalAlign.Center
                If AgenziaVetro Then
                    CellCellDati.Text = (UMProdotto.UM & "").Trim()
                Else
                    ' Sale units are searched in vl_prod_um. The filter set below narrows the list
                    ' to one product's units.
                    Dim PopUpRicercaUMVen As New PopUpRicerca.PopupRicerca(Login, "SelUMVen", "vl_prod_um", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    PopUpRicercaUMVen.CodeField = "UM"
                    PopUpRicercaUMVen.DescriptionField = "UM"
                    If Request("azione") = "modificarigaintransito" Then
                        ' Sale UM choices are limited to the units defined for the product of this
                        ' line.
                        PopUpRicercaUMVen.Filter = "CODICEPRODOTTO = '" & Utility.ValidateString(RigaInTransito.Prodotto, TelnoVan.TelnoVan.MatchType.String) & "'"
                    ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                        PopUpRicercaUMVen.Filter = "CODICEPRODOTTO = '" & Utility.ValidateString(RigaFattura.Prodotto, TelnoVan.TelnoVan.MatchType.String) & "'"
                    Else
                        ' On insert the filter uses the posted product. With no product yet, it
                        ' compares CODICEPRODOTTO with an empty code.
                        PopUpRicercaUMVen.Filter = "CODICEPRODOTTO = '" & Utility.ValidateString((Request("prodotto") & "").Trim(), TelnoVan.TelnoVan.MatchType.String) & "'"
                    End If
                    PopUpRicercaUMVen.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    PopUpRicercaUMVen.Width = Unit.Percentage(100)
                    PopUpRicercaUMVen.NumeroMinimoCaratteriXAutocompletamentoValue = 1
                    PopUpRicercaUMVen.HighLight = True
                    ' Changing the sale UM re-runs the quantity refresh, so QTVen and the tier
                    ' follow the new factor.
                    PopUpRicercaUMVen.OnChangeValue = "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & Url & "&confermato=cambioqt','" & Container2 & "','POST','windowrigafattura');"
                    If (Request("umvend") & "").Trim() <> "" Then
                        PopUpRicercaUMVen.Value = Request("umvend")
                    ElseIf Request("azione") = "inseriscirigalibera" Then
                        'seleziona la UM se è una sola
                        Dim ListaUMProdotto As ArrayList = FunzioniProdotti.RecuperaListaUMProdotto(Prodotto.Codice, True)
                        ' A single unit is preselected. With several units or none, the popup
                        ' starts empty, and the focus order later points at its text field.
                        If ListaUMProdotto.Count = 1 Then
                            Dim UMProdottoUnica As FunzioniProdotti.UMProdotto = CType(ListaUMProdotto.Item(0), FunzioniProdotti.UMProdotto)
                            PopUpRicercaUMVen.Value = UMProdottoUnica.UM
                        End If
                    Else
                        ' Edits use the unit resolved earlier, which is blank when no sale UM is
                        ' stored on the line.
                        PopUpRicercaUMVen.Value = UMProdotto.UM
                    End If
                    PopUpRicercaUMVen.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
                    CellCellDati.Controls.Add(PopUpRicercaUMVen)
                End If
                RowCellDati.Cells.Add(CellCellDati)

                CellCellDati = New TableCell()
                TextBox = New TextBox()
                TextBox.ID = "TextModificaQuantitaVendita"
                TextBox.CssClass = "InputWhiteRight"
                TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextBox.Width = Unit.Percentage(98)
                ' Locked for in-transit and booked edits whose DDT key is non-zero.
                If (Request("azione") = "modificarigaintransito" AndAlso RigaInTransito.ChiaveDDT <> 0) OrElse (Request("azione") = "modificariga" AndAlso RigaFattura.ChiaveDDT <> 0) Then
                    TextBox.ReadOnly = True
                End If
                ' On a quantity change, the box shows the freshly converted QTVen instead of the
                ' posted value. The "N" format adds group separators.
                If (Request("confermato") & "").Trim() = "cambioqt" Then
                    TextBox.Text = QTVen.ToString("N" & NumeroDecimaliQuantita)
                ElseIf (Request("quantitavendita") & "").Trim() <> "" Then
                    ' A posted converted quantity is parsed again and rounded, so the box shows it
                    ' normalised rather than as typed.
                    TextBox.Text = Math.Round(Decimal.Parse(Request("quantitavendita").Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
                ElseIf Request("azione") = "modificarigaintransito" Then
                    TextBox.Text = Math.Round(RigaInTransito.QuantitaVendita, NumeroDecimaliQuantita)
                ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                    TextBox.Text = Math.Round(RigaFattura.QuantitaVendita, NumeroDecimaliQuantita)
                End If
                CellCellDati.Controls.Add(TextBox)
                RowCellDati.Cells.Add(CellCellDati)
                CellCellDati = New TableCell
                CellCellDati.HorizontalAlign = HorizontalAlign.Center
                If (UMProdotto.UM & "").Trim() <> "" Then
                    ' Conversion hint for the user, for example "1 PZ = 12 CF". Valore is rounded
                    ' to 2 decimals for display only; the calculations use the full value.
                    CellCellDati.Text = "1 " & Prodotto.UnitaMisura & " = " & Math.Round(UMProdotto.Valore, 2) & " " & UMProdotto.UM
                Else
                    CellCellDati.Text = ""
                End If

                RowCellDati.Cells.Add(CellCellDati)

                TableCellDati.Rows.Add(RowCellDati)
            End If

            'Consegna
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.VerticalAlign = VerticalAlign.Bottom
            If Language.ContainsKey("dtcons") Then
                CellCellDati.Text = Language("dtcons")
            Else
                CellCellDati.Text = "dtcons"
            End If
            CellCellDati.Attributes.Add("Style", "padding-left:5px")
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.HorizontalAlign = HorizontalAlign.Left
            ' The date selector receives only the Container5 ID, and its three selects are what
            ' Url reads for dataconsegna.
            Dim SelDataConsegna As New SelezionaData.SelezionaData(Login, "SelDataConsegna", Me.ClientID & "_Container5", False)
            SelDataConsegna.Width = Unit.Percentage(98)
            ' A posted date arrives as the yyyyMMdd string built in the browser from those
            ' selects.
            If (Request("dataconsegna") & "").Trim() <> "" Then
                SelDataConsegna.Parse(Request("dataconsegna"))
            ElseIf Request("azione") = "modificarigaintransito" Then
                SelDataConsegna.Parse(RigaInTransito.DataConsegnaRichiesta)
            ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                SelDataConsegna.Parse(RigaFattura.DataConsegnaRichiesta)
            End If

            CellCellDati.Controls.Add(SelDataConsegna)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.HorizontalAlign = HorizontalAlign.Center
            ' An empty cell spanning two columns keeps this row at the four columns used by the
            ' product and quantity rows.
            CellCellDati.ColumnSpan = 2
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("contostandard") Then
                CellCellDati.ToolTip = Language("contostandard")
            Else
                CellCellDati.ToolTip = "contostandard"
            End If

            If Language.ContainsKey("contostd") Then
                CellCellDati.Text = Language("contostd")
            Else
                CellCellDati.Text = "contostd"
            End If
            ' Visible = False means the label is not rendered at all. The popup cell next to it
            ' stays in the page and is only hidden with display:none.
            If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) Then
                CellCellDati.Visible = True
            Else
                CellCellDati.Visible = False
            End If
            RowCellDati.Cells.Add(CellCellDati)
            Dim TabellaSottoconto As String = "an_contige"
            ' The standard-account popup searches an_contige by default. It switches to
            ' vl_conti_coge in two cases: when the refresh button asked for all accounts, or when
            ' the current account code is not found in an_contige. In the second case a code from
            ' the wider set can still be shown.
            If (Request("ricalcolatabellaconto") & "").Trim() <> "" AndAlso (Request("ricalcolatabellaconto") & "").Trim() = "true" Then
                ' The wider table applies to this render only. Url does not carry
                ' ricalcolatabellaconto, so the next refresh goes back to an_contige unless the
                ' chosen code is missing there.
                TabellaSottoconto = "vl_conti_coge"
            Else
                If (ContoStandard & "").Trim() <> "" Then
                    Dim CodiceSottoconto As String
                    ' The lookup returns the CODICE of the matching row. An empty result means the
                    ' account is not in an_contige.
                    CodiceSottoconto = Utility.GetCodeValue(DBData, "an_contige", (ContoStandard & "").Trim(), "CODICE", "CODICE", True, Nothing, "", -1) & ""
                    If (CodiceSottoconto & "").Trim() = "" Then
                        TabellaSottoconto = "vl_conti_coge"
                    End If

                End If

            End If
            CellCellDati = New TableCell()
            If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) Then
                CellCellDati.Attributes.Add("Style", "padding-left:5px")
            Else
                ' The cell is hidden rather than left out. The popup still has to render, because
                ' Url always reads RicercaContoStandard_Hidden whether or not the standard account
                ' is enabled.
                CellCellDati.Attributes.Add("style", "display:none")
            End If
            CellCellDati.ColumnSpan = 3
            Dim PopUpRicercaContoStandard As New PopUpRicerca.PopupRicerca(Login, "RicercaContoStandard", TabellaSottoconto, Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopUpRicercaContoStandard.ClassiAggiuntive = "left"
            PopUpRicercaContoStandard.CodeField = "CODICE"
            PopUpRicercaContoStandard.DescriptionField = "DESCRIZIONE"
            PopUpRicercaContoStandard.Width = Unit.Percentage(90)
            PopUpRicercaContoStandard.HighLight = True
            ' A blank account leaves the popup without a value, and the focus order on insert then
            ' points at its text field.
            If (ContoStandard & "").Trim() <> "" Then PopUpRicercaContoStandard.Value = ContoStandard
            CellCellDati.Controls.Add(PopUpRicercaContoStandard)
            Input = New HtmlControls.HtmlInputButton()
            Input.Attributes.Add("class", "ButtonRefresh")
            If Language.ContainsKey("visualizzatutticonti") Then
                Input.Attributes.Add("title", Language("visualizzatutticonti"))
            Else
                Input.Attributes.Add("title", "visualizzatutticonti")
            End If
            ' Asks the next render to open the account popup on the wider vl_conti_coge table. The
            ' other posted values are kept through Url.
            Input.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & Url & "&ricalcolatabellaconto=true','" & Container2 & "','POST','windowrigafattura');")
            CellCellDati.Controls.Add(Input)
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            'Centro di costo e voce di costo
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("centrodicosto") Then
                CellCellDati.ToolTip = Language("centrodicosto")
            Else
                CellCellDati.ToolTip = "centrodicosto"
            End If
            If Language.ContainsKey("cdicosto") Then
                CellCellDati.Text = Language("cdicosto")
            Else
                CellCellDati.Text = "cdicosto"
            End If
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
                CellCellDati.Visible = True
            Else
                CellCellDati.Visible = False
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            Dim PopUpRicercaCentroDiCosto As New PopUpRicerca.PopupRicerca(Login, "RicercaCentroDiCosto", "an_coan_ccost", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopUpRicercaCentroDiCosto.CodeField = "CODICE"
            PopUpRicercaCentroDiCosto.DescriptionField = "DESCRIZIONE"
            PopUpRicercaCentroDiCosto.Width = Unit.Percentage(98)
            PopUpRicercaCentroDiCosto.HighLight = True
            If (CentroDiCosto & "").Trim() <> "" Then PopUpRicercaCentroDiCosto.Value = CentroDiCosto
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                ' Hidden, not omitted: Url always reads RicercaCentroDiCosto_Hidden, so the popup
                ' must exist even when cost centres are disabled.
                CellCellDati.Attributes.Add("style", "display:none")
            End If
            CellCellDati.Controls.Add(PopUpRicercaCentroDiCosto)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            CellCellDati.Attributes.Add("Style", "padding-right:5px")
            If Language.ContainsKey("vocedicosto") Then
                CellCellDati.Text = Language("vocedicosto")
            Else
                CellCellDati.Text = "vocedicosto"
            End If
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
                CellCellDati.Visible = True
            Else
                CellCellDati.Visible = False
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            Dim PopUpRicercaVoceDiCosto As New PopUpRicerca.PopupRicerca(Login, "RicercaVoceDiCosto", "an_coan_vcost", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopUpRicercaVoceDiCosto.CodeField = "CODICE"
            PopUpRicercaVoceDiCosto.DescriptionField = "DESCRIZIONE"
            PopUpRicercaVoceDiCosto.Width = Unit.Percentage(50)
            PopUpRicercaVoceDiCosto.HighLight = True
            If (VoceDiCosto & "").Trim() <> "" Then PopUpRicercaVoceDiCosto.Value = VoceDiCosto
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                ' Hidden, not omitted, for the same reason: Url always reads
                ' RicercaVoceDiCosto_Hidden.
                CellCellDati.Attributes.Add("style", "display:none")
            End If
            CellCellDati.Controls.Add(PopUpRicercaVoceDiCosto)
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            CellDati.Controls.Add(TableCellDati)
            RowDati.Cells.Add(CellDati)

            ' The right data column holds warehouse, VAT and, with sale UM, the stock price.
            CellDati = New TableCell()
            CellDati.VerticalAlign = VerticalAlign.Top
            TableCellDati = New Table()
            TableCellDati.Width = Unit.Percentage(100)
            TableCellDati.CellPadding = 0
            TableCellDati.CellSpacing = 0

            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.Width = Unit.Percentage(42)
            ' The warehouse row exists for every line type, but its label and value are filled
            ' only when the posted tiporiga names an article line.
            If (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                If Language.ContainsKey("magazzino") Then
                    CellCellDati.Text = Language("magazzino")
                Else
                    CellCellDati.Text = "magazzino"
                End If
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            If (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                If Request("azione") = "modificarigaintransito" Then
                    ' The warehouse is read-only text for in-transit lines, for booked lines
                    ' linked to a DDT row and in detail view. Otherwise it is a popup.
                    If (RigaInTransito.Magazzino & "").Trim() <> "" Then CellCellDati.Text = RigaInTransito.Magazzino & " - " & Utility.GetCodeValue(DBData, "an_magazzini", RigaInTransito.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                ElseIf ((Request("azione") & "").Trim() = "modificariga" AndAlso RigaFattura.ChiaveRigaDDT > 0) OrElse Request("azione") = "dettaglioriga" Then
                    ' Detail view always shows the booked warehouse as text, whatever the DDT
                    ' link.
                    CellCellDati.Text = RigaFattura.Magazzino & " - " & Utility.GetCodeValue(DBData, "an_magazzini", RigaFattura.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                Else
                    Dim PopUpRicercaMagazzino As New PopUpRicerca.PopupRicerca(Login, "RicercaMagazzino", "an_magazzini", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    PopUpRicercaMagazzino.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    PopUpRicercaMagazzino.Width = Unit.Percentage(90)
                    PopUpRicercaMagazzino.HighLight = True
                    PopUpRicercaMagazzino.CodeField = "CODICE"
                    PopUpRicercaMagazzino.DescriptionField = "DESCRIZIONE"
                    ' TabIndex -1 takes the warehouse popup out of the tab order.
                    PopUpRicercaMagazzino.TabIndex = -1
                    ' Default order: posted value, stored line, causale default warehouse (only on
                    ' insert, since CausaleVendita is loaded only there), then
                    ' MAGAZZINOPRINCIPALE.
                    If (Request("magazzino") & "").Trim() <> "" Then
                        PopUpRicercaMagazzino.Value = Request("magazzino") & ""
                    ElseIf (RigaFattura.Magazzino & "").Trim() <> "" Then
                        ' Only booked edits carry a stored warehouse here, since in-transit lines
                        ' take the text branch above.
                        PopUpRicercaMagazzino.Value = (RigaFattura.Magazzino & "").Trim()
                    ElseIf (CausaleVendita.Codice & "").Trim() <> "" AndAlso (CausaleVendita.MagaDefault & "").Trim() <> "" Then
                        PopUpRicercaMagazzino.Value = CausaleVendita.MagaDefault
                    ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                        PopUpRicercaMagazzino.Value = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                    End If
                    ' A warehouse change recomputes the accounts, because CalcolaContiCont takes
                    ' the warehouse.
                    PopUpRicercaMagazzino.OnChangeValue = "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & Url & "&ricalcolaconticont=true','" & Container2 & "','POST','windowrigafattura');"
                    CellCellDati.Controls.Add(PopUpRicercaMagazzino)
                End If
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            If Language.ContainsKey("iva") Then
                CellCellDati.Text = Language("iva")
            Else
                CellCellDati.Text = "iva"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            Dim PopUpRicercaIva As New PopUpRicerca.PopupRicerca(Login, "RicercaIva", "an_assogiva", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopUpRicercaIva.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            PopUpRicercaIva.Width = Unit.Percentage(90)
            PopUpRicercaIva.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            PopUpRicercaIva.DescriptionField = "DESCRIZIONE"
            ' Only codes of the current company with an empty STATO are offered.
            PopUpRicercaIva.Filter = "DITTA='" & Login.Azienda & "' AND STATO =''"
            PopUpRicercaIva.orderBy = "DESCRIZIONE"
            PopUpRicercaIva.HighLight = True
            PopUpRicercaIva.TabIndex = -1
            ' A posted iva is kept unless recalculation was requested. With ricalcolaiva=true the
            ' code computed above always wins, even when it is empty.
            If (Request("iva") & "").Trim() <> "" AndAlso (Request("ricalcolaiva") & "").Trim() <> "true" Then
                PopUpRicercaIva.Value = Request("iva")
            ElseIf (Request("ricalcolaiva") & "").Trim() <> "true" Then
                If Request("azione") = "modificarigaintransito" Then
                    ' Without a posted code, edits show the code stored on the line, not a freshly
                    ' computed one.
                    PopUpRicercaIva.Value = RigaInTransito.CodiceIva
                ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                    PopUpRicercaIva.Value = RigaFattura.CodiceIva
                ElseIf Request("azione") = "inseriscirigalibera" Then
                    Dim CodiceProdottoIva As String = ""
                    If (Request("tiporiga") & "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                        CodiceProdottoIva = (Request("prodotto") & "").Trim()
                    End If
                    ' On insert, the invoice's EsenzioneIva is passed. The recalculation block
                    ' above passes 0 in that argument.
                    AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Fattura.ClienteFatturazione, CodiceProdottoIva, "", Fattura.EsenzioneIva, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                    ' The computed code becomes the popup value, and from then on Url posts it
                    ' back as iva. Later refreshes keep it without recomputing unless ricalcolaiva
                    ' is sent.
                    PopUpRicercaIva.Value = AssoggettamentoIva.Codice
                Else
                    ' Fallback for an unrecognised action: no customer and no product, so only the
                    ' gift flag and the sales causale type drive the lookup.
                    AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, "", "", "", 0, CheckOmaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                    PopUpRicercaIva.Value = AssoggettamentoIva.Codice
                End If
            Else
                ' With ricalcolaiva=true, the value from the VAT block above is used. It is empty
                ' when that block's lookups found nothing.
                PopUpRicercaIva.Value = AssoggettamentoIva.Codice
            End If
            CellCellDati.Controls.Add(PopUpRicercaIva)
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            'Prezzarestock
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                RowCellDati = New TableRow()
                CellCellDati = New TableCell
                CellCellDati.VerticalAlign = VerticalAlign.Bottom
                CellCellDati.CssClass = "textTruncate"
                If (UMProdotto.UM & "").Trim() <> "" Then
                    If Language.ContainsKey("prstock") Then
                        ' %UMSTOCK% in the translated label is replaced by the product's stock UM.
                        CellCellDati.Text = Language("prstock").Replace("%UMSTOCK%", (Prodotto.UnitaMisura & "").Trim())
                    Else
                        ' Without a translation, the label reads prstock followed by the product's
                        ' stock UM.
                        CellCellDati.Text = "prstock " & (Prodotto.UnitaMisura & "").Trim()
                    End If
                    If Language.ContainsKey("prezzoumstock") Then
                        CellCellDati.ToolTip = Language("prezzoumstock")
                    Else
                        CellCellDati.ToolTip = "prezzoumstock"
                    End If
                End If
                RowCellDati.Cells.Add(CellCellDati)

                CellCellDati = New TableCell()
                CellCellDati.VerticalAlign = VerticalAlign.Bottom
                CellCellDati.HorizontalAlign = HorizontalAlign.Left
                If PrezzoScontato <> 0 AndAlso (UMProdotto.UM & "").Trim() <> "" Then
                    ' Price per stock unit, derived from the discounted price. For example, 2.50
                    ' with Valore 12 shows 30.00. It stays blank when the discounted price is zero
                    ' or no sale UM was found.
                    CellCellDati.Text = (PrezzoScontato * UMProdotto.Valore).ToString("N" & NumeroDecimaliValori)
                    If Language.ContainsKey("prezzoumscontato") Then
                        CellCellDati.ToolTip = Language("prezzoumscontato")
                    Else
                        CellCellDati.ToolTip = "prezzoumscontato"
                    End If
                Else
                    CellCellDati.Text = ""
                End If
                ' CalcolaValoreRiga writes into this cell through its client ID.
                CellCellDati.ID = "CellPrezzoStock"
                RowCellDati.Cells.Add(CellCellDati)
                TableCellDati.Rows.Add(RowCellDati)
            End If

            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.VerticalAlign = VerticalAlign.Bottom
            CellCellDati.ColumnSpan = 2
            ' A spacer cell spanning both columns and two rows fills the bottom of the right
            ' column.
            CellCellDati.RowSpan = 2
            CellCellDati.Text = " "
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            CellDati.Controls.Add(TableCellDati)
            RowDati.Cells.Add(CellDati)
            '</Dati della riga> FAT
            TableDati.Rows.Add(RowDati)

            'Nota
            RowDati = New TableRow()
            CellDati = New TableCell()
            CellDati.ColumnSpan = 2
            Dim RigaNota As New FunzioniCommenti.Nota()
            ' -1 marks "no note". Every later use tests Chiave > 0.
            RigaNota.Chiave = -1
            If Request("azione") = "modificarigaintransito" Then
                ' A For Each with an immediate Exit For takes only the first note into RigaNota.
                ' When the list is empty, Chiave stays -1, and the code below tests Chiave > 0
                ' before using the note.
                If RigaInTransito.ListaNote.Count > 0 Then
                    For Each RigaNota In RigaInTransito.ListaNote
                        Exit For
                    Next
                End If
            ElseIf (Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga") Then
                If RigaFattura.ListaNote.Count > 0 Then
                    For Each RigaNota In RigaFattura.ListaNote
                        Exit For
                    Next
                End If
            End If

            ' The note box and the carry-to-invoice check are rendered only for inserts. This
            ' matches Url, which posts nota and riportanotasufattura only for inserts.
            If (Request("azione") & "").Trim() = "inseriscirigalibera" Then
                RowDati = New TableRow()
                CellDati = New TableCell()
                CellDati.ColumnSpan = 2
                TableCellDati = New Table()
                TableCellDati.CellPadding = 0
                TableCellDati.CellSpacing = 0
                TableCellDati.Width = Unit.Percentage(100)
                RowCellDati = New TableRow()
                CellCellDati = New TableCell()
                CellCellDati.Width = Unit.Percentage(10)
                CellCellDati.VerticalAlign = VerticalAlign.Top
                CellCellDati.Attributes.Add("Style", "padding-left:5px")
                If Language.ContainsKey("nota") Then
                    CellCellDati.Text = Language("nota")
                Else
                    CellCellDati.Text = "nota"
                End If
                RowCellDati.Cells.Add(CellCellDati)
                CellCellDati = New TableCell()
                CellCellDati.Width = Unit.Percentage(70)
                CellCellDati.VerticalAlign = VerticalAlign.Top
                TextBox = New TextBox()
                TextBox.ID = "TextModificaNota"
                TextBox.MaxLength = 8000
                TextBox.CssClass = "InputWhite"
                TextBox.Width = Unit.Percentage(98)
                TextBox.TextMode = TextBoxMode.MultiLine
                TextBox.Rows = 3
                Utility.AssegnaAttributiTextNota(TextBox)
                If (Request("nota") & "").Trim() <> "" Then
                    ' Undoes the extra escape() layer added to nota when Url is built.
                    TextBox.Text = System.Web.HttpUtility.UrlDecode(Request("nota"))
                Else
                    ' Used only when no note text was posted.
                    If RigaNota.Chiave > 0 Then
                        TextBox.Text = RigaNota.Nota
                    End If
                End If
                ' Typing a note ticks "carry to invoice", and clearing the note unticks it.
                TextBox.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextModificaNota').value !=''){$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = false}")
                CellCellDati.Controls.Add(TextBox)
                RowCellDati.Cells.Add(CellCellDati)
                CellCellDati = New TableCell()
                CellCellDati.Width = Unit.Percentage(20)
                CellCellDati.VerticalAlign = VerticalAlign.Top
                Dim LabelRiportaNotaSuFattura As New Label()
                LabelRiportaNotaSuFattura.Text = " "
                If Language.ContainsKey("riportasufattura") Then
                    LabelRiportaNotaSuFattura.Text &= Language("riportasufattura")
                Else
                    LabelRiportaNotaSuFattura.Text &= "riportasufattura"
                End If
                LabelRiportaNotaSuFattura.Text &= " "
                CellCellDati.Controls.Add(LabelRiportaNotaSuFattura)
                Dim CheckBox As New HtmlControls.HtmlInputCheckBox()
                CheckBox.ID = "CheckModificaRiportaNotaSuFattura"
                If (Request("riportanotasufattura") & "").Trim() <> "" Then
                    ' The posted flag wins. For inserts, Url always posts it as true or false.
                    CheckBox.Checked = Boolean.Parse(Request("riportanotasufattura"))
                Else
                    If RigaNota.Chiave > 0 Then
                        ' The stored RIPORTASUFATTURA value must parse as a Boolean, or the window
                        ' is dropped.
                        CheckBox.Checked = Boolean.Parse(RigaNota.CampiCodice("RIPORTASUFATTURA"))
                    End If
                End If
                CellCellDati.Controls.Add(CheckBox)
                RowCellDati.Cells.Add(CellCellDati)
                TableCellDati.Rows.Add(RowCellDati)
                CellDati.Controls.Add(TableCellDati)
                RowDati.Cells.Add(CellDati)
                TableDati.Rows.Add(RowDati)
            End If

            TableCellDati = New Table()
            TableCellDati.CellPadding = 0
            TableCellDati.CellSpacing = 0
            TableCellDati.Width = Unit.Percentage(100)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.Width = Unit.Percentage(10)
            CellCellDati.Attributes.Add("Style", "padding-left:5px")
            CellCellDati.VerticalAlign = VerticalAlign.Top
            If Language.ContainsKey("riferimenti") Then
                CellCellDati.Text = Language("riferimenti")
            Else
                CellCellDati.Text = "riferimenti"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.Width = Unit.Percentage(70)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaRiferimenti"
            TextBox.CssClass = "InputWhite"
            TextBox.Width = Unit.Percentage(98)
            TextBox.TextMode = TextBoxMode.MultiLine
            TextBox.Rows = 2
            TextBox.MaxLength = 255
            ' Posted text wins. Stored text goes through ValidateString with MemoString before it
            ' is shown.
            If (Request("riferimenti") & "").Trim() <> "" Then
                TextBox.Text = Request("riferimenti")
            ElseIf RigaInTransito.Chiave > 0 Then
                TextBox.Text = Utility.ValidateString(RigaInTransito.Riferimenti, TelnoVan.TelnoVan.MatchType.MemoString)
            ElseIf RigaFattura.Chiave > 0 Then
                TextBox.Text = Utility.ValidateString(RigaFattura.Riferimenti, TelnoVan.TelnoVan.MatchType.MemoString)
            End If
            ' A prefilled field gets TabIndex -1, so tabbing skips it.
            If (TextBox.Text & "").Trim() <> "" Then
                TextBox.TabIndex = -1
            End If
            Utility.AssegnaAttributiTextNota(TextBox)
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.Width = Unit.Percentage(20)
            CellCellDati.VerticalAlign = VerticalAlign.Top
            Dim SelDataRiferimenti As New SelezionaData.SelezionaData(Login, "SelDataRiferimenti", Me.ClientID & "_Container5", False)
            SelDataRiferimenti.Width = Unit.Percentage(90)
            ' The posted date is used only when Utility.IsDate accepts it. Otherwise the stored
            ' date of whichever line was loaded is tried.
            If Utility.IsDate(Request("datariferimenti") & "") Then
                SelDataRiferimenti.Parse(Request("datariferimenti"))
            ElseIf RigaInTransito.Chiave > 0 AndAlso Utility.IsDate(CStr(RigaInTransito.DataRiferimenti)) Then
                SelDataRiferimenti.Parse(CStr(RigaInTransito.DataRiferimenti))
            ElseIf RigaFattura.Chiave > 0 AndAlso Utility.IsDate(CStr(RigaFattura.DataRiferimenti)) Then
                SelDataRiferimenti.Parse(CStr(RigaFattura.DataRiferimenti))
            End If
            ' Year > 1 means a date was actually parsed; the field is then skipped when tabbing.
            If SelDataRiferimenti.Year > 1 Then SelDataRiferimenti.TabIndex = -1
            CellCellDati.Controls.Add(SelDataRiferimenti)
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            CellDati.Controls.Add(TableCellDati)
            RowDati.Cells.Add(CellDati)
            TableDati.Rows.Add(RowDati)

            RowDati = New TableRow()
            CellDati = New TableCell()
            CellDati.ColumnSpan = 2
            CellDati.Attributes.Add("style", "padding:5px")
            ' The commission grid is built only when commissions are visible. Otherwise CellDati
            ' stays empty, but its row is still added to TableDati.
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZAPROVVIGIONI")) Then
                TableCellDati = New Table()
                TableCellDati.Width = Unit.Percentage(100)
                TableCellDati.CssClass = "CoolGridSmall"
                TableCellDati.CellPadding = 0
                TableCellDati.CellSpacing = 0

                RowCellDati = New TableRow
                RowCellDati.CssClass = "HeaderRow"
                CellCellDati = New TableCell
                CellCellDati.ColumnSpan = 3
                If Language.ContainsKey("provvigioni") Then
                    CellCellDati.Text &= Language("provvigioni")
                Else
                    CellCellDati.Text &= "provvigioni"
                End If
                CellCellDati.CssClass = "CellaBordataInferiore"
                RowCellDati.Cells.Add(CellCellDati)
                TableCellDati.Rows.Add(RowCellDati)

                'Capozona
                If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONECAPOZONA")) Then
                    RowCellDati = New TableRow()
                    CellCellDati = New TableCell
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.Width = Unit.Percentage(20)
                    If Language.ContainsKey("provvigionecapozona") Then
                        CellCellDati.Text = Language("provvigionecapozona")
                    Else
                        CellCellDati.Text = "provvigionecapozona"
                    End If
                    RowCellDati.Cells.Add(CellCellDati)
                    CellCellDati = New TableCell()
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.Width = Unit.Percentage(60)
                    Dim PopUpRicercaCapozona As New PopUpRicerca.PopupRicerca(Login, "RicercaCapozona", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    PopUpRicercaCapozona.Width = Unit.Percentage(95)
                    ' Capozona, like agente, is searched among an_enti rows of TIPO AGENTE.
                    PopUpRicercaCapozona.Filter = "TIPO='AGENTE'"
                    PopUpRicercaCapozona.DescriptionField = "RAGIONE"
                    If (CapozonaRiga & "").Trim() <> "" Then PopUpRicercaCapozona.Value = CapozonaRiga
                    ' Without GESTISCIPROVVIGIONI, the commission popups are disabled and the
                    ' boxes are read-only. The values are still shown and posted.
                    If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni("GESTISCIPROVVIGIONI")) Then
                        PopUpRicercaCapozona.Enable = False
                    End If
                    CellCellDati.Controls.Add(PopUpRicercaCapozona)
                    RowCellDati.Cells.Add(CellCellDati)
                    CellCellDati = New TableCell()
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.Width = Unit.Percentage(20)
                    TextBox = New TextBox()
                    TextBox.ID = "TextProvvigioneCapozona"
                    TextBox.CssClass = "InputWhiteRight"
                    TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextBox.Width = Unit.Pixel(80)
                    ' Zero or negative commissions leave the box blank. With
                    ' VISUALIZZASOLOAUTORIZZATI, the value is shown only when the capozona is the
                    ' element linked to the logged-in user.
                    If ProvvigioneCapozona > 0 Then
                        If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZASOLOAUTORIZZATI")) Then
                            If CapozonaRiga = Login.ElementoCollegato Then
                                ' Percentages are rounded to NumeroDecimaliSconti, the same
                                ' precision used for discounts.
                                TextBox.Text = Math.Round(ProvvigioneCapozona, NumeroDecimaliSconti)
                            End If
                        Else
                            TextBox.Text = Math.Round(ProvvigioneCapozona, NumeroDecimaliSconti)
                        End If
                    End If
                    If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni("GESTISCIPROVVIGIONI")) Then
                        TextBox.ReadOnly = True
                    End If
                    CellCellDati.Controls.Add(TextBox)
                    Dim LabelProvvigioneCapozona As New Label()
                    LabelProvvigioneCapozona.Text = " %"
                    CellCellDati.Controls.Add(LabelProvvigioneCapozona)
                    RowCellDati.Cells.Add(CellCellDati)
                    TableCellDati.Rows.Add(RowCellDati)
                End If

                'Agente
                If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONEAGENTE")) Then
                    RowCellDati = New TableRow()
                    CellCellDati = New TableCell
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.Width = Unit.Percentage(20)
                    If Language.ContainsKey("provvigioneagente") Then
                        CellCellDati.Text = Language("provvigioneagente")
                    Else
                        CellCellDati.Text = "provvigioneagente"
                    End If
                    RowCellDati.Cells.Add(CellCellDati)
                    CellCellDati = New TableCell()
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.Width = Unit.Percentage(60)
                    Dim PopUpRicercaAgente As New PopUpRicerca.PopupRicerca(Login, "RicercaAgente", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    PopUpRicercaAgente.Width = Unit.Percentage(95)
                    PopUpRicercaAgente.Filter = "TIPO='AGENTE'"
                    PopUpRicercaAgente.DescriptionField = "RAGIONE"
                    If (AgenteRiga & "").Trim() <> "" Then PopUpRicercaAgente.Value = AgenteRiga
                    If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni("GESTISCIPROVVIGIONI")) Then
                        PopUpRicercaAgente.Enable = False
                    End If
                    CellCellDati.Controls.Add(PopUpRicercaAgente)
                    RowCellDati.Cells.Add(CellCellDati)
                    CellCellDati = New TableCell()
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.Width = Unit.Percentage(20)
                    TextBox = New TextBox()
                    TextBox.ID = "TextProvvigioneAgente"
                    TextBox.CssClass = "InputWhiteRight"
                    TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextBox.Width = Unit.Pixel(80)
                    ' Same display rule as for capozona: with VISUALIZZASOLOAUTORIZZATI, only the
                    ' agent linked to the logged-in user sees the figure.
                    If ProvvigioneAgente > 0 Then
                        If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZASOLOAUTORIZZATI")) Then
                            If AgenteRiga = Login.ElementoCollegato Then
                                TextBox.Text = Math.Round(ProvvigioneAgente, NumeroDecimaliSconti)
                            End If
                        Else
                            TextBox.Text = Math.Round(ProvvigioneAgente, NumeroDecimaliSconti)
                        End If
                    End If
                    If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni("GESTISCIPROVVIGIONI")) Then
                        TextBox.ReadOnly = True
                    End If
                    CellCellDati.Controls.Add(TextBox)
                    Dim LabelProvvigioneAgente As New Label()
                    LabelProvvigioneAgente.Text = " %"
                    CellCellDati.Controls.Add(LabelProvvigioneAgente)
                    RowCellDati.Cells.Add(CellCellDati)
                    TableCellDati.Rows.Add(RowCellDati)
                End If

                'Negozio
                If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONENEGOZIO")) Then
                    RowCellDati = New TableRow()
                    CellCellDati = New TableCell
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.Width = Unit.Percentage(20)
                    If Language.ContainsKey("provvigionenegozio") Then
                        CellCellDati.Text = Language("provvigionenegozio")
                    Else
                        CellCellDati.Text = "provvigionenegozio"
                    End If
                    RowCellDati.Cells.Add(CellCellDati)
                    CellCellDati = New TableCell()
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.Width = Unit.Percentage(60)
                    Dim PopUpRicercaNegozio As New PopUpRicerca.PopupRicerca(Login, "RicercaNegozio", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    PopUpRicercaNegozio.Width = Unit.Percentage(95)
                    ' Only customers in the NEGOZIO or AZIENDA category can be chosen as the shop.
                    PopUpRicercaNegozio.Filter = "TIPO='CLIENTE' AND (CATEGORIAAPPARTENENZA='NEGOZIO' OR CATEGORIAAPPARTENENZA='AZIENDA')"
                    PopUpRicercaNegozio.DescriptionField = "RAGIONE"
                    If (NegozioRiga & "").Trim() <> "" Then PopUpRicercaNegozio.Value = NegozioRiga
                    If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni("GESTISCIPROVVIGIONI")) Then
                        PopUpRicercaNegozio.Enable = False
                    End If
                    CellCellDati.Controls.Add(PopUpRicercaNegozio)
                    RowCellDati.Cells.Add(CellCellDati)
                    CellCellDati = New TableCell()
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.Width = Unit.Percentage(20)
                    TextBox = New TextBox()
                    TextBox.ID = "TextProvvigioneNegozio"
                    TextBox.CssClass = "InputWhiteRight"
                    TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextBox.Width = Unit.Pixel(80)
                    ' Unlike capozona and agente, the shop percentage is left blank whenever
                    ' VISUALIZZASOLOAUTORIZZATI is on. No comparison with the logged-in user's
                    ' element is made for it.
                    If ProvvigioneNegozio > 0 Then
                        If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZASOLOAUTORIZZATI")) Then
                        Else
                            TextBox.Text = Math.Round(ProvvigioneNegozio, NumeroDecimaliSconti)
                        End If
                    End If
                    If Not ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") OrElse Not Boolean.Parse(ListaFunzioni("GESTISCIPROVVIGIONI")) Then
                        TextBox.ReadOnly = True
                    End If
                    CellCellDati.Controls.Add(TextBox)
                    Dim LabelProvvigioneNegozio As New Label()
                    LabelProvvigioneNegozio.Text = " %"
                    CellCellDati.Controls.Add(LabelProvvigioneNegozio)
                    RowCellDati.Cells.Add(CellCellDati)
                    TableCellDati.Rows.Add(RowCellDati)
                End If

                ' AndAlso binds tighter than OrElse, so this reads as three "key present and true"
                ' pairs joined by OrElse. The recalculation row is built when at least one of
                ' capozona, agente or negozio commissions is enabled.
                If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONECAPOZONA")) OrElse ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONEAGENTE")) OrElse ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONENEGOZIO")) Then
                    RowCellDati = New TableRow
                    CellCellDati = New TableCell
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    CellCellDati.ColumnSpan = 2
                    Dim LabelProvvigioni As New Label
                    LabelProvvigioni.ID = "LabelProvvigioni"
                    LabelProvvigioni.CssClass = "RedCell"
                    If Language.ContainsKey("at_modlistinoricalprovvigioni") Then
                        LabelProvvigioni.Text = Language("at_modlistinoricalprovvigioni")
                    Else
                        LabelProvvigioni.Text = "at_modlistinoricalprovvigioni"
                    End If
                    ' Rendered hidden. On article lines the price Script reveals it together with
                    ' ButtonProvvigioni once a price or discount changes.
                    LabelProvvigioni.Attributes.Add("style", "display:none")
                    CellCellDati.Controls.Add(LabelProvvigioni)
                    RowCellDati.Cells.Add(CellCellDati)
                    CellCellDati = New TableCell
                    CellCellDati.CssClass = "CellaBordataInferiore"
                    Dim Button As New HtmlControls.HtmlInputButton
                    Button.ID = "ButtonProvvigioni"
                    Button.Attributes.Add("class", "ButtonLoading")
                    If Language.ContainsKey("ricalcolaprovv") Then
                        Button.Attributes.Add("title", Language("ricalcolaprovv"))
                    Else
                        Button.Attributes.Add("title", "ricalcolaprovv")
                    End If
                    ' confermato=ricalcolaprov makes the next render call CalcolaProvvigioni,
                    ' which overwrites the posted codes and percentages of all three roles.
                    Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & Url & "&confermato=ricalcolaprov','" & Container2 & "','POST','windowrigafattura');")
                    Button.Attributes.Add("style", "display:none")
                    CellCellDati.Controls.Add(Button)
                    RowCellDati.Cells.Add(CellCellDati)
                    TableCellDati.Rows.Add(RowCellDati)
                End If
                CellDati.Controls.Add(TableCellDati)
            End If
            RowDati.Cells.Add(CellDati)
            TableDati.Rows.Add(RowDati)

            'Gestione commessa
            If ListaFunzioniCommessa.ContainsKey("GESTIONECOMMESSA") AndAlso Boolean.Parse(ListaFunzioniCommessa("GESTIONECOMMESSA")) Then
                ' The message shown beside the popup when the product-based job search finds
                ' nothing.
                Dim MessaggioRicercaCommessaProdotto As String = ""

                RowDati = New TableRow()
                CellDati = New TableCell()
                CellDati.ColumnSpan = 2
                TableCellDati = New Table
                RowCellDati = New TableRow()
                CellCellDati = New TableCell
                CellCellDati.Width = Unit.Percentage(10)
                CellCellDati.Text = If(Language.ContainsKey("commessa"), Language("commessa"), "commessa")
                RowCellDati.Cells.Add(CellCellDati)

                CellCellDati = New TableCell
                ' The popup ID TextCommessa yields the TextCommessa_Hidden input that Url reads
                ' for commessa.
                Dim PopUpRicercaCommessa As New PopUpRicerca.PopupRicerca(Login, "TextCommessa", "dt_commes", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)

                ' DataFattura is written into the filter without quotes, so DATACHIUSURA is
                ' compared as a number. Jobs with DATACHIUSURA 0 are listed, and so are jobs
                ' closing on or after the invoice date.
                PopUpRicercaCommessa.Filter = "(DATACHIUSURA = 0 OR DATACHIUSURA >= " & Fattura.DataFattura & ")"
                If Login.ParametriAziendali.ContainsKey("FILTROCOMMESSAPERCLIENTE") AndAlso Boolean.Parse(Login.ParametriAziendali("FILTROCOMMESSAPERCLIENTE")) Then
                    ' With FILTROCOMMESSAPERCLIENTE, only jobs with no element or with the
                    ' header's billing customer remain.
                    PopUpRicercaCommessa.Filter &= " AND (CODICEELEMENTO = '' OR CODICEELEMENTO = '" & Fattura.ClienteFatturazione & "')"
                End If
                PopUpRicercaCommessa.Width = Unit.Percentage(99)

                Dim Commessa As New FunzioniCommessa(Login)
                ' The mere presence of cercacommessaprodotto starts the search, whatever its
                ' value. With no product loaded, nothing is assigned, not even the posted
                ' commessa.
                If Request("cercacommessaprodotto") IsNot Nothing Then
                    If Prodotto.Codice & "" <> "" Then
                        ' The job is searched by the product code with a trailing "-" plus
                        ' revision removed. For example, product "AB100-02" with revision "02"
                        ' gives "AB100". A code without that suffix is used unchanged.
                        Dim TestataCommessa As FunzioniCommessa.TestataCommessa = Commessa.RecuperaTestataCommessa(DBData, System.Text.RegularExpressions.Regex.Replace(Prodotto.Codice, "-" & Prodotto.Revisione & "$", ""), False)

                        If (TestataCommessa.Codice & "").Trim() <> "" Then
                            PopUpRicercaCommessa.Value = TestataCommessa.Codice
                        Else
                            MessaggioRicercaCommessaProdotto = If(Language.ContainsKey("commessanontrovata"), Language("commessanontrovata"), "commessanontrovata")
                            ' When no job matches the product, the posted commessa is kept and the
                            ' not-found message is shown.
                            PopUpRicercaCommessa.Value = (Request("commessa") & "").Trim()
                        End If
                    End If
                ElseIf (Request("commessa") & "").Trim() <> "" Then
                    PopUpRicercaCommessa.Value = (Request("commessa") & "").Trim()
                ElseIf RigaFattura.Commessa <> "" OrElse RigaInTransito.Commessa <> "" Then
                    If Request("azione") = "modificarigaintransito" Then
                        PopUpRicercaCommessa.Value = RigaInTransito.Commessa
                    ElseIf Request("azione") = "modificariga" Then
                        PopUpRicercaCommessa.Value = RigaFattura.Commessa
                    End If
                End If

                CellCellDati.Controls.Add(PopUpRicercaCommessa)
                RowCellDati.Cells.Add(CellCellDati)

                CellCellDati = New TableCell
                CellCellDati.Width = Unit.Percentage(25)
                ' Empty unless the product-based search ran and failed.
                CellCellDati.Text = MessaggioRicercaCommessaProdotto
                RowCellDati.Cells.Add(CellCellDati)

                TableCellDati.Rows.Add(RowCellDati)

                CellDati.Controls.Add(TableCellDati)
                RowDati.Cells.Add(CellDati)
                TableDati.Rows.Add(RowDati)
            End If

            ' The same Script string is attached to the onchange of the price box and of every
            ' discount box, so all of them recalculate the line the same way. The reference value
            ' is embedded as a JavaScript number literal, hence the comma-to-point replacement
            ' whatever the server culture: 12.3456 rounded to 2 decimals is written as 12.35.
            Dim Script As String = ""

            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                ' With sale UM active, a first call updates CellPrezzoStock and receives the UM
                ' factor as its last argument. The second call always updates CellPrezzoFinale.
                ' Both target IDs must match the cells created further down with those IDs.
                Script &= " CalcolaValoreRiga('" & Me.ClientID & "_TextModificaPrezzo','" & Me.ClientID & "_TextModificaSconto1','" & Me.ClientID & "_TextModificaSconto2','" & Me.ClientID & "_TextModificaSconto3','" & Me.ClientID & "_TextModificaSconto4','" & Me.ClientID & "_TextModificaSconto5','" & Me.ClientID & "_TextModificaSconto6','" & Me.ClientID & "_TextModificaSconto7','" & Me.ClientID & "_TextModificaSconto8','" & Me.ClientID & "_TextModificaSconto9','" & Me.ClientID & "_TextModificaScontoNC','" & Me.ClientID & "_CellPrezzoStock'," & NumeroDecimaliValori & "," & Math.Round(ListinoDettagliato.ValoreFinaleConNonConsiderato, NumeroDecimaliValori).ToString.Replace(",", ".") & ",'" & Me.ClientID & "_LabelVerde','" & Me.ClientID & "_LabelRosso','" & Me.ClientID & "_HiddenRispettavaListino','" & Decimal.Parse(CStr(UMProdotto.Valore)).ToString("N" & NumeroDecimaliValori) & "');"
            End If
            ' Script carries only client IDs of boxes that are created after it. Those boxes must
            ' keep the IDs TextModificaPrezzo, TextModificaSconto1 to TextModificaSconto9 and
            ' TextModificaScontoNC.
            Script &= "CalcolaValoreRiga('" & Me.ClientID & "_TextModificaPrezzo','" & Me.ClientID & "_TextModificaSconto1','" & Me.ClientID & "_TextModificaSconto2','" & Me.ClientID & "_TextModificaSconto3','" & Me.ClientID & "_TextModificaSconto4','" & Me.ClientID & "_TextModificaSconto5','" & Me.ClientID & "_TextModificaSconto6','" & Me.ClientID & "_TextModificaSconto7','" & Me.ClientID & "_TextModificaSconto8','" & Me.ClientID & "_TextModificaSconto9','" & Me.ClientID & "_TextModificaScontoNC','" & Me.ClientID & "_CellPrezzoFinale'," & NumeroDecimaliValori & "," & Math.Round(ListinoDettagliato.ValoreFinaleConNonConsiderato, NumeroDecimaliValori).ToString.Replace(",", ".") & ",'" & Me.ClientID & "_LabelVerde','" & Me.ClientID & "_LabelRosso','" & Me.ClientID & "_HiddenRispettavaListino');"
            ' Tests the posted tiporiga, so the commission reveal is added only when tiporiga
            ' names an article line.
            If Request("tiporiga") = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZAPROVVIGIONI")) Then
                    ' The commission warning label and its recalculation button are rendered
                    ' hidden, and this script shows them once a price or discount changes on an
                    ' article line. Their IDs must match LabelProvvigioni and ButtonProvvigioni
                    ' built in the commissions block.
                    Script &= "$('" & Me.ClientID & "_LabelProvvigioni').style.display='';$('" & Me.ClientID & "_ButtonProvvigioni').style.display='';"
                    If ListaFunzioni.ContainsKey("BLOCCACONFERMASENONALLINEA") AndAlso Boolean.Parse(ListaFunzioni("BLOCCACONFERMASENONALLINEA")) Then
                        ' Hides the confirm button that is created later in this method. The
                        ' script only runs in the browser after the whole window exists, so the
                        ' creation order on the server does not matter.
                        Script &= "$('" & Me.ClientID & "_ButtonConferma').style.display='none';"
                    End If
                End If
            End If

            ' The left data table goes into the 75% cell of the outer row.
            Cell.Controls.Add(TableDati)
            Row.Cells.Add(Cell)

            '<Dati del prezzo> FAT
            CellDati = New TableCell()
            TableCellDati = New Table()
            TableCellDati.CssClass = "CoolGridSmall"
            TableCellDati.CellPadding = 0
            TableCellDati.CellSpacing = 0
            ' The price grid has three columns: the field name, the value on the line and the list
            ' value.
            TableCellDati.Width = Unit.Percentage(100)
            RowCellDati = New TableRow()
            RowCellDati.VerticalAlign = VerticalAlign.Top
            RowCellDati.CssClass = "HeaderRow"
            CellCellDati = New TableCell()
            If Language.ContainsKey("valori") Then
                CellCellDati.Text = Language("valori")
            Else
                CellCellDati.Text = "valori"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            If Language.ContainsKey("suriga") Then
                CellCellDati.Text = Language("suriga")
            Else
                CellCellDati.Text = "suriga"
            End If

            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            If Language.ContainsKey("listino") Then
                CellCellDati.Text = Language("listino")
            Else
                CellCellDati.Text = "listino"
            End If

            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            Dim Labvalu As WebControls.Label
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Width = Unit.Percentage(20)
            CellCellDati.Text = "Pr."
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Width = Unit.Percentage(40)
            Labvalu = New WebControls.Label
            Labvalu.Width = Unit.Pixel(25)
            ' In the edit modes the currency label follows the loaded line. On insert it follows
            ' the invoice header.
            If Request("azione") = "modificarigaintransito" Then
                Labvalu.Text = RigaInTransito.Valuta & " "
            ElseIf Request("azione") = "modificariga" OrElse Request("azione") = "dettaglioriga" Then
                Labvalu.Text = RigaFattura.Valuta & " "
            Else
                Labvalu.Text = Fattura.Valuta & " "
            End If
            CellCellDati.Controls.Add(Labvalu)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaPrezzo"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' A change to the price runs Script in the browser, which recomputes the totals
            ' without a round trip to the server.
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputRedRight"
            TextBox.Width = Unit.Pixel(80)
            ' Zero prices and discounts leave the box empty instead of showing 0.
            If Prezzo <> 0 Then
                ' Shown rounded to NumeroDecimaliValori and converted to text in the server's
                ' culture.
                TextBox.Text = Math.Round(Prezzo, NumeroDecimaliValori)
            End If

            ' VINCOLAPREZZI locks the price on article lines only. The discounts stay editable.
            If Request("tiporiga") = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo AndAlso ListaFunzioni.ContainsKey("VINCOLAPREZZI") AndAlso Boolean.Parse(ListaFunzioni("VINCOLAPREZZI")) Then
                TextBox.ReadOnly = True
            End If

            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.Width = Unit.Percentage(30)
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            ' The list column is filled only when a tier exists.
            If Scaglione.Chiave > 0 Then
                ' The list price shown is the tier's PrezzoUnitario, formatted with group
                ' separators.
                CellCellDati.Text = Scaglione.PrezzoUnitario.ToString("N" & NumeroDecimaliValori)
            End If

            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc1") Then
                CellCellDati.Text &= Language("sc1")
            Else
                CellCellDati.Text &= "sc1"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim Labsc1 As New WebControls.Label
            Labsc1.Width = Unit.Pixel(25)
            Labsc1.Text = " % "
            CellCellDati.Controls.Add(Labsc1)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaSconto1"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If Sconto1 <> 0 Then
                TextBox.Text = Math.Round(Sconto1, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                ' List discounts come from ListinoDettagliato, formatted to NumeroDecimaliSconti
                ' and followed by a percent sign.
                CellCellDati.Text = (ListinoDettagliato.Sconto1).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc2") Then
                CellCellDati.Text &= Language("sc2")
            Else
                CellCellDati.Text &= "sc2"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim Labsc2 As New WebControls.Label
            Labsc2.Width = Unit.Pixel(25)
            Labsc2.Text = " % "
            CellCellDati.Controls.Add(Labsc2)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaSconto2"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If Sconto2 <> 0 Then
                TextBox.Text = Math.Round(Sconto2, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCellDati.Text = (ListinoDettagliato.Sconto2).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc3") Then
                CellCellDati.Text &= Language("sc3")
            Else
                CellCellDati.Text &= "sc3"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim Labsc3 As New WebControls.Label
            Labsc3.Width = Unit.Pixel(25)
            Labsc3.Text = " % "
            CellCellDati.Controls.Add(Labsc3)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaSconto3"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If Sconto3 <> 0 Then
                TextBox.Text = Math.Round(Sconto3, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCellDati.Text = (ListinoDettagliato.Sconto3).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc4") Then
                CellCellDati.Text &= Language("sc4")
            Else
                CellCellDati.Text &= "sc4"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim Labsc4 As New WebControls.Label
            Labsc4.Width = Unit.Pixel(25)
            Labsc4.Text = " % "
            CellCellDati.Controls.Add(Labsc4)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaSconto4"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If Sconto4 <> 0 Then
                TextBox.Text = Math.Round(Sconto4, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCellDati.Text = (ListinoDettagliato.Sconto4).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc5") Then
                CellCellDati.Text &= Language("sc5")
            Else
                CellCellDati.Text &= "sc5"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim Labsc5 As New WebControls.Label
            Labsc5.Width = Unit.Pixel(25)
            Labsc5.Text = " % "
            CellCellDati.Controls.Add(Labsc5)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaSconto5"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If Sconto5 <> 0 Then
                TextBox.Text = Math.Round(Sconto5, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then

                CellCellDati.Text = (ListinoDettagliato.Sconto5).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc6") Then
                CellCellDati.Text &= Language("sc6")
            Else
                CellCellDati.Text &= "sc6"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim Labsc6 As New WebControls.Label
            Labsc6.Width = Unit.Pixel(25)
            Labsc6.Text = " % "
            CellCellDati.Controls.Add(Labsc6)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaSconto6"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If Sconto6 <> 0 Then
                TextBox.Text = Math.Round(Sconto6, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCellDati.Text = (ListinoDettagliato.Sconto6).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc7") Then
                CellCellDati.Text &= Language("sc7")
            Else
                CellCellDati.Text &= "sc7"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim Labsc7 As New WebControls.Label
            Labsc7.Width = Unit.Pixel(25)
            Labsc7.Text = " % "
            CellCellDati.Controls.Add(Labsc7)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaSconto7"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If Sconto7 <> 0 Then
                TextBox.Text = Math.Round(Sconto7, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCellDati.Text = (ListinoDettagliato.Sconto7).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc8") Then
                CellCellDati.Text &= Language("sc8")
            Else
                CellCellDati.Text &= "sc8"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim Labsc8 As New WebControls.Label
            Labsc8.Width = Unit.Pixel(25)
            Labsc8.Text = " % "
            CellCellDati.Controls.Add(Labsc8)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaSconto8"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If Sconto8 <> 0 Then
                TextBox.Text = Math.Round(Sconto8, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCellDati.Text = (ListinoDettagliato.Sconto8).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc9") Then
                CellCellDati.Text &= Language("sc9")
            Else
                CellCellDati.Text &= "sc9"
            End If

            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim Labsc9 As New WebControls.Label
            Labsc9.Width = Unit.Pixel(25)
            Labsc9.Text = " % "
            CellCellDati.Controls.Add(Labsc9)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaSconto9"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If Sconto9 <> 0 Then
                TextBox.Text = Math.Round(Sconto9, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCellDati.Text = (ListinoDettagliato.Sconto9).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            ' The non-considered discount row is marked with BlueCell.
            CellCellDati.CssClass = "CellaBordataInferiore BlueCell"
            If Language.ContainsKey("scnc") Then
                CellCellDati.Text &= Language("scnc")
            Else
                CellCellDati.Text &= "scnc"
            End If
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            Dim LabscNC As New WebControls.Label
            LabscNC.Width = Unit.Pixel(25)
            LabscNC.Text = " % "
            CellCellDati.Controls.Add(LabscNC)
            TextBox = New TextBox()
            TextBox.ID = "TextModificaScontoNC"
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox.Attributes.Add("onchange", Script)
            TextBox.CssClass = "InputWhiteRight"
            TextBox.Width = Unit.Pixel(80)
            If ScontoNC <> 0 Then
                TextBox.Text = Math.Round(ScontoNC, NumeroDecimaliSconti)
            End If
            CellCellDati.Controls.Add(TextBox)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            If Scaglione.Chiave > 0 Then
                CellCellDati.Text = (ListinoDettagliato.ScontoNC).ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)
            RowCellDati = New TableRow()
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Text = "Tot"
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            ' The server renders PrezzoScontato, which leaves ScontoNC out. Script rewrites this
            ' cell in the browser after any change to the price or a discount.
            CellCellDati.ID = "CellPrezzoFinale"
            CellCellDati.Text = PrezzoScontato.ToString("N" & NumeroDecimaliValori)
            RowCellDati.Cells.Add(CellCellDati)
            CellCellDati = New TableCell()
            CellCellDati.CssClass = "CellaBordataInferiore"
            CellCellDati.Attributes.Add("style", "padding-right:2px")
            CellCellDati.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                ' The list total shown is ValoreFinaleReale, while the reference value embedded in
                ' Script is ValoreFinaleConNonConsiderato.
                CellCellDati.Text = (ListinoDettagliato.ValoreFinaleReale).ToString("N" & NumeroDecimaliValori)
            End If
            RowCellDati.Cells.Add(CellCellDati)
            TableCellDati.Rows.Add(RowCellDati)

            'LabelVerdeERosso
            RowCellDati = New TableRow
            CellCellDati = New TableCell
            CellCellDati.ColumnSpan = 3
            Dim LabelVerde As New Label
            LabelVerde.ID = "LabelVerde"
            LabelVerde.Text = Language("rispettalistino")
            LabelVerde.CssClass = "LabelGreen"
            CellCellDati.Controls.Add(LabelVerde)
            Dim LabelRosso As New Label
            LabelRosso.ID = "LabelRosso"
            LabelRosso.Text = Language("modificatorispettolistino")
            LabelRosso.CssClass = "LabelRed"
            CellCellDati.Controls.Add(LabelRosso)
            ' With no tier, both labels are hidden. Otherwise RispettaListino chooses which one
            ' shows, and CalcolaValoreRiga switches them in the browser.
            If Scaglione.Chiave > 0 Then
                If RispettaListino Then
                    LabelRosso.Attributes.Add("style", "display:none")
                Else
                    LabelVerde.Attributes.Add("style", "display:none")
                End If
            Else
                LabelVerde.Attributes.Add("style", "display:none")
                LabelRosso.Attributes.Add("style", "display:none")
            End If
            ' Read through Url as rispettavalistino on the next refresh and updated by
            ' CalcolaValoreRiga, so it carries the list-compliance state between requests.
            Dim HiddenRispettaListino As New HtmlControls.HtmlInputHidden
            HiddenRispettaListino.ID = "HiddenRispettavaListino"
            If RispettaListino Then
                HiddenRispettaListino.Value = "true"
            Else
                HiddenRispettaListino.Value = "false"
            End If
            CellCellDati.Controls.Add(HiddenRispettaListino)

            RowCellDati.Cells.Add(CellCellDati)


            TableCellDati.Rows.Add(RowCellDati)

            CellDati.Controls.Add(TableCellDati)
            ' The price grid takes the remaining 25% of the outer row.
            CellDati.Width = Unit.Percentage(25)
            Row.Cells.Add(CellDati)
            '</Dati del prezzo> FAT

            '<Creazione dei bottoni> FAT

            Table.Rows.Add(Row)
            ' Detail view gets no confirm button. With an invoice key, the button appears only
            ' when ImpostaModalitaFattureVendita returns Modifica. Without one, it appears only
            ' for in-transit edits, so a new line without chiavefattura has none.
            If (Request("azione") & "").Trim <> "dettaglioriga" Then
                ' RecordLock is passed to ImpostaModalitaFattureVendita together with the invoice
                ' key, and the returned mode decides whether the button is built.
                Dim RecordLock As New TelnoVan.TelnoVan.RecordLock
                Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda

                If Request("chiavefattura") & "" <> "" Then
                    ' chiavefattura must be numeric, because CInt throws otherwise and the Catch
                    ' drops the window body.
                    ModalitaScheda = FunzioniFattureVendita.ImpostaModalitaFattureVendita(CInt(Request("chiavefattura")), RecordLock, "")
                    ' Only Modifica shows the button. Any other mode leaves the dialog without a
                    ' confirm action.
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                        Row = New TableRow()
                        Cell = New TableCell()
                        Cell.ColumnSpan = 2
                        Cell.HorizontalAlign = HorizontalAlign.Right
                        Input = New HtmlControls.HtmlInputButton()
                        ' GeneraWindowRigaFattura binds the Enter key to this ID, and Script hides
                        ' the button through the same ID.
                        Input.ID = "ButtonConferma"
                        Input.Attributes.Add("class", "ButtonBlue")
                        ' confermato=true marks the request as a confirmation, with every current
                        ' field value posted through Url.
                        Input.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & Url & "&confermato=true','" & Container2 & "','POST','windowrigafattura');")
                        If Language.ContainsKey("conferma") Then
                            Input.Value = Language("conferma")
                        Else
                            Input.Value = "conferma"
                        End If
                        Cell.Controls.Add(Input)
                        Row.Cells.Add(Cell)
                        Table.Rows.Add(Row)
                    End If
                Else
                    ModalitaScheda = FunzioniFattureVendita.ImpostaModalitaFattureVendita(0, RecordLock, "")
                    If Request("azione") = "modificarigaintransito" Then
                        Row = New TableRow()
                        Cell = New TableCell()
                        Cell.ColumnSpan = 2
                        Cell.HorizontalAlign = HorizontalAlign.Right
                        Input = New HtmlControls.HtmlInputButton
                        Input.ID = "ButtonConferma"
                        Input.Attributes.Add("class", "ButtonBlue")
                        Input.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & Url & "&confermato=true','" & Container2 & "','POST','windowrigafattura');")
                        If Language.ContainsKey("conferma") Then
                            Input.Value = Language("conferma")
                        Else
                            Input.Value = "conferma"
                        End If
                        Cell.Controls.Add(Input)
                        Row.Cells.Add(Cell)
                        Table.Rows.Add(Row)
                    End If
                End If
            End If

            'Prepara il focus per l'inserimento

            If (Request("azione") & "").Trim() = "inseriscirigalibera" Then
                ' Focus goes to the first empty field in entry order. For labour lines that order
                ' starts with the free-text product.
                If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaManodopera Then
                    If (Request("prodotto") & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_TextProdotto"
                    ElseIf (Request("um") & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_SelUM_Text"
                    ElseIf (Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso (Request("umvend") & "").Trim() = "") OrElse (Request("umvend") & "").Trim() = "0" Then
                        Window.AttivaFocus = Me.ClientID & "_SelUMVen_Text"
                    ElseIf (Request("quantita") & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_TextModificaQuantita"
                    ElseIf Not Utility.IsDate((Request("dataconsegna") & "").Trim()) Then
                        Window.AttivaFocus = Me.ClientID & "_SelDataConsegna_Giorno"
                    ElseIf (ContoStandard & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_RicercaContoStandard_Text"
                    ElseIf (Request("nota") & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_TextModificaNota"
                    ElseIf (Request("riferimenti") & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_TextModificaRiferimenti"
                    End If
                Else
                    ' Other line types start from the product popup, then quantity, sale UM, date,
                    ' account, note and references.
                    If (Request("prodotto") & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_RicercaProdotto_Text"
                    ElseIf (Request("quantita") & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_TextModificaQuantita"
                    ElseIf (Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso (Request("umvend") & "").Trim() = "") OrElse (Request("umvend") & "").Trim() = "0" Then
                        Window.AttivaFocus = Me.ClientID & "_SelUMVen_Text"
                    ElseIf Not Utility.IsDate((Request("dataconsegna") & "").Trim()) Then
                        Window.AttivaFocus = Me.ClientID & "_SelDataConsegna_Giorno"
                    ElseIf (ContoStandard & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_RicercaContoStandard_Text"
                    ElseIf (Request("nota") & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_TextModificaNota"
                    ElseIf (Request("riferimenti") & "").Trim() = "" Then
                        Window.AttivaFocus = Me.ClientID & "_TextModificaRiferimenti"
                    Else
                        ' When every field is filled, focus returns to the quantity.
                        Window.AttivaFocus = Me.ClientID & "_TextModificaQuantita"
                    End If
                End If
            Else
                ' Edit and detail views always start on the quantity box.
                Window.AttivaFocus = Me.ClientID & "_TextModificaQuantita"
            End If

            ' The table is attached only after every step succeeded. Any exception above skips
            ' this line and is logged, and the window keeps only the header added at the start.
            Window.Controls.Add(Table)

        Catch ex As Exception
            ' The error is logged with the current user. Nothing is shown in the dialog beyond the
            ' header added at the start.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
