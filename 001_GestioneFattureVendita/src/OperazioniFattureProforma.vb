' Builds the editing panel for one line of a pro-forma invoice inside a web window, for either an
' existing line or a new line on an invoice header. It resolves the customer, the product, the
' optional sales unit of measure and the price-list tier. It then fills the price and ten
' discounts by priority among posted values, the stored line and the list, and decides whether the
' line still respects the list. Every interactive control posts all current field values back
' through AjaxExecute, so the same method rebuilds the panel with the new inputs. The two ByRef
' flags return the list binding to the caller, and any exception is logged and leaves the panel
' unrendered.
Imports PWKernel.FunzioniFattureProforma
Imports PWKernel.FunzioniListini
Imports PWKernel.FunzioniStatistiche
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniAttributi
Imports WebWindow
Imports PWKernel.FunzioniContatti
Imports PWKernel.FunzioniCommenti
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniElementiRubrica
Imports PWKernel.FunzioniProdotti

Imports PWKernel.FunzioniBusinessCrossDistribuzione

Imports Utility = PWKernel.Libreria
Imports TelnoVan.TelnoVan
Imports OperationResult = TelnoVan.TelnoVan.OperationResult
Imports G2 = PWKernel.Libreria

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Renders the line form into Window. The action comes from Request("azione"):
    ''' "modificarigaproforma" edits the stored line at Request("chiaveriga"); any other action
    ''' starts from the header at Request("chiavefattura"). RigaFatturaProforma is overwritten when
    ''' editing, so the caller sees the reloaded line. SoggettoAListino and RispettaListino are set
    ''' only when a price-list tier is found or the request asks to use the list; otherwise they
    ''' keep whatever values the caller passed in.
    ''' </summary>
    Private Sub GeneraWindowRigaFatturaProformaClassica_Tabella(ByRef DBData As Odbc.OdbcConnection, ByRef RigaFatturaProforma As RigaFatturaProforma, ByRef Window As WebWindow.WebWindow, ByRef SoggettoAListino As Boolean, ByRef RispettaListino As Boolean)
        ' Every failure below, including the er_ exceptions thrown for missing records and
        ' Boolean.Parse or Decimal.Parse errors on bad input, lands in the single Catch. Window
        ' receives TableRiga only at the very end, so a failure leaves just the header written by
        ' the first call.
        Try

            ' The header is loaded only on the new-line path, or again when VAT is recalculated.
            ' While editing it stays a blank instance, which matters for the currency label and
            ' the VAT lookup further down.
            Dim TestataFatturaProforma As New TestataFatturaProforma
            Dim Prodotto As New PWKernel.FunzioniProdotti.Prodotto
            Dim AnagraficaMittente As New AnagraficaElementi
            Dim Scaglione As New Scaglione
            Dim UMVendita As New PWKernel.FunzioniProdotti.UMProdotto
            ' Starts as a product line and is replaced by the stored line type or by
            ' Request("tiporiga"). It decides whether sales-unit fields and product-based VAT
            ' apply.
            Dim TipoRigaAttiva As TipoRigaCicloAttivo = TipoRigaCicloAttivo.VENPRODOTTOANONIMO
            Dim ValutaDocumento As String = ""
            ' Quantita is the quantity in the product's own unit. QuantitaVendita is that quantity
            ' converted by the sales unit factor and is what the tier lookup uses. For example, 10
            ' with a factor of 12 gives 120; without a sales unit the two stay equal.
            Dim Quantita As Decimal = 0
            Dim QuantitaVendita As Decimal = 0

            ' The header part of the window is produced before any lookup, so it is present even
            ' when a lookup below throws.
            GeneraWindowRigaFatturaProforma_Tabella_Intestazione(Window, RigaFatturaProforma)
            If Request("azione") = "modificarigaproforma" Then

                ' Reloads the line by the posted key. A key of zero or less on the result is
                ' treated as not found, and the message carries the requested key for the log.
                RigaFatturaProforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(DBData, Request("chiaveriga"), True)
                If RigaFatturaProforma.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request("chiaveriga"))

                ' Loads the line's holder with no addresses. This holder supplies the customer
                ' codes, category, consortium and association that the tier lookup needs.
                AnagraficaMittente = FunzioniElementi.PrelevaAnagraficaElementi(DBData, RigaFatturaProforma.CodiceIntestatario, ModalitaRecuperoindirizzi.NESSUNO, False, True, False, False, False)
                If If(AnagraficaMittente.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

                ' A specific sales price list is passed to the tier lookup only when the customer
                ' has financial attributes (Codice > 0) and a non-blank list code. Otherwise an
                ' empty list code is passed.
                Dim ListinoVendita As String = ""
                If AnagraficaMittente.AttributiFinanziari.Codice > 0 Then
                    If If(AnagraficaMittente.AttributiFinanziari.ListinoVendita, "").Trim <> "" Then
                        ListinoVendita = AnagraficaMittente.AttributiFinanziari.ListinoVendita
                    End If
                End If


                ' Only product lines get a tier. For any other line type Scaglione stays the
                ' freshly constructed instance, and the later Scaglione.Chiave > 0 tests treat
                ' that as no list available.
                If RigaFatturaProforma.TipoRiga = TipoRigaCicloAttivo.VENPRODOTTOANONIMO Then

                    Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFatturaProforma.Prodotto)
                    If If(Prodotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaFatturaProforma.Prodotto)

                    ' A posted quantity wins over the stored one, so a changed quantity is priced
                    ' at its new tier. Commas become dots before parsing with FormatoDecimali, so
                    ' "1,5" and "1.5" are read alike.
                    If If(Request("quantita"), "").Trim <> "" Then
                        Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
                    Else
                        Quantita = RigaFatturaProforma.Quantita
                    End If
                    QuantitaVendita = Quantita

                    ' The sales unit feature is on only when the company parameter
                    ' UTILIZZAUMVENDITA exists, is non-blank and parses as True. Boolean.Parse
                    ' throws on text such as "1", and the outer Catch then handles it.
                    If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then
                        ' Sales unit priority: the unit posted from the SelUMVen popup, then the
                        ' unit stored on the line, then the product's base unit. Whichever is
                        ' chosen must exist for the product, or an exception stops the rendering.
                        If If(Request("umvend"), "").Trim <> "" AndAlso If(Prodotto.Codice, "").trim <> "" Then
                            UMVendita = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, Prodotto.Codice, Request("umvend"))
                            If If(UMVendita.UM, "").trim = "" Then Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))
                        ElseIf If(RigaFatturaProforma.UMVendita, "").Trim <> "" Then
                            UMVendita = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, RigaFatturaProforma.Prodotto, RigaFatturaProforma.UMVendita)
                            If If(UMVendita.UM, "").trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & RigaFatturaProforma.Prodotto & "_" & RigaFatturaProforma.UMVendita)
                        ElseIf If(Prodotto.Codice, "").trim <> "" Then
                            UMVendita = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, Prodotto.Codice, Prodotto.UnitaMisura)
                            If If(UMVendita.UM, "").trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & Prodotto.Codice & "_" & Prodotto.UnitaMisura)
                        End If
                        ' Converts the quantity to sales units by multiplying by the unit's
                        ' Valore. For example, 4 with Valore 6 becomes 24, and that converted
                        ' figure selects the tier.
                        If If(UMVendita.UM, "").Trim <> "" Then
                            QuantitaVendita *=
                                UMVendita.Valore
                        End If
                    End If

                    ' Looks up the tier valid today, passing the date as an eight-digit yyyyMMdd
                    ' integer. The lookup is keyed on the line's product, the sales quantity, the
                    ' line currency, the customer classification, an immediate-sale order type,
                    ' the chosen list and the sales unit code.
                    Scaglione = FunzioniListini.RecuperaScaglioneValiditaAl(DBData, Nothing, RigaFatturaProforma.Prodotto, CInt(Date.Now.ToString("yyyyMMdd")), QuantitaVendita, RigaFatturaProforma.Valuta, AnagraficaMittente.Tipo, TipoOrdine.VENDITAIMMEDIATA, AnagraficaMittente.Codice, AnagraficaMittente.ClienteFatturazione, AnagraficaMittente.CategoriaAppartenenza, AnagraficaMittente.Consorzio, AnagraficaMittente.Associazione, "", False, ListinoVendita, , If(UMVendita.UM, "").Trim, 0)
                End If
                ' When editing, the stored line type is the starting point; a posted tiporiga can
                ' still override it further down.
                TipoRigaAttiva = RigaFatturaProforma.TipoRiga
            Else
                ' New line: the header gives the currency and the original holder used for
                ' pricing. A missing header aborts the rendering.
                TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, Request("chiavefattura"))

                If TestataFatturaProforma.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma_" & Request("chiavefattura"))

                ' This path uses the header's original holder rather than a line's holder, since
                ' no line exists yet.
                AnagraficaMittente = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaProforma.IntestatarioOriginale, ModalitaRecuperoindirizzi.NESSUNO, False, False, False, False, False)
                If If(AnagraficaMittente.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

                Dim ListinoVendita As String = ""
                If AnagraficaMittente.AttributiFinanziari.Codice > 0 Then
                    If If(AnagraficaMittente.AttributiFinanziari.ListinoVendita, "").Trim <> "" Then
                        ListinoVendita = AnagraficaMittente.AttributiFinanziari.ListinoVendita
                    End If
                End If


                ValutaDocumento = TestataFatturaProforma.Valuta

                ' The product block runs only when the posted line type is the product type and a
                ' product code has been posted. Until a product is chosen, Scaglione and Prodotto
                ' stay empty.
                If CDbl(Request("tiporiga")) = TipoRigaCicloAttivo.VENPRODOTTOANONIMO Then
                    If If(Request("prodotto"), "").Trim <> "" Then
                        Prodotto = FunzioniProdotti.PrelevaProdotto(Request("prodotto"))
                        If If(Prodotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                        ' There is no stored quantity to fall back on for a new line, so a blank
                        ' posted quantity leaves Quantita at 0.
                        If If(Request("quantita"), "").Trim <> "" Then
                            Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
                        End If
                        QuantitaVendita = Quantita


                        If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then
                            If If(Request("umvend"), "").Trim <> "" AndAlso If(Prodotto.Codice, "").trim <> "" Then
                                UMVendita = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, Prodotto.Codice, Request("umvend"))
                                If If(UMVendita.UM, "").trim = "" Then Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))
                            ElseIf If(RigaFatturaProforma.UMVendita, "").Trim <> "" Then
                                UMVendita = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, RigaFatturaProforma.Prodotto, RigaFatturaProforma.UMVendita)
                                If If(UMVendita.UM, "").trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & RigaFatturaProforma.Prodotto & "_" & RigaFatturaProforma.UMVendita)
                            ElseIf If(Prodotto.Codice, "").trim <> "" Then
                                UMVendita = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, Prodotto.Codice, Prodotto.UnitaMisura)
                                If If(UMVendita.UM, "").trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & Prodotto.Codice & "_" & Prodotto.UnitaMisura)
                            End If
                            If If(UMVendita.UM, "").Trim <> "" Then
                                QuantitaVendita *=
                                    UMVendita.Valore
                            End If
                        End If

                        ' Same tier lookup as in the edit path, but using the chosen product code
                        ' and the header currency instead of the line's.
                        Scaglione = FunzioniListini.RecuperaScaglioneValiditaAl(DBData, Nothing, Prodotto.Codice, CInt(Date.Now.ToString("yyyyMMdd")), QuantitaVendita, TestataFatturaProforma.Valuta, AnagraficaMittente.Tipo, TipoOrdine.VENDITAIMMEDIATA, AnagraficaMittente.Codice, AnagraficaMittente.ClienteFatturazione, AnagraficaMittente.CategoriaAppartenenza, AnagraficaMittente.Consorzio, AnagraficaMittente.Associazione, "", False, ListinoVendita, , If(UMVendita.UM, "").Trim, 0)
                    End If
                End If
            End If

            ' A posted line type overrides both defaults. The numeric text is converted directly
            ' to the enum value.
            If If(Request("tiporiga"), "").Trim <> "" Then
                TipoRigaAttiva = CType(Request("tiporiga"), TipoRigaCicloAttivo)
            End If

            ' The detailed list (price and discounts) is derived from the tier even when no tier
            ' was found. Its values are used as defaults, as the reference column and as the
            ' target for the list-compliance check.
            Dim ListinoDettagliato As ListinoDettagliato = FunzioniListini.CalcolaListinoDettagliato(Scaglione)

            ' Price priority: "cambioqtusalist" forces the list price; otherwise a posted "prezzo"
            ' key wins even when blank, which yields 0 rather than falling back. Without that key
            ' an edited line keeps its stored price, and a new line takes the list price only if a
            ' tier exists. Each discount below repeats this rule.
            Dim Prezzo As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Prezzo = ListinoDettagliato.Prezzo
            Else
                If Request("prezzo") IsNot Nothing Then
                    If If(Request("prezzo"), "").Trim <> "" Then
                        Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Prezzo = RigaFatturaProforma.PrezzoVendita
                    Else
                        If Scaglione.Chiave > 0 Then
                            Prezzo = ListinoDettagliato.Prezzo
                        End If
                    End If
                End If
            End If
            ' Same priority as the price. Because the check is on the key's presence, a discount
            ' box posted empty counts as 0 and does not fall back to the stored or list value.
            Dim Sconto1 As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Sconto1 = ListinoDettagliato.Sconto1
            Else
                If Request("sconto1") IsNot Nothing Then
                    If If(Request("sconto1"), "").Trim <> "" Then
                        Sconto1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Sconto1 = RigaFatturaProforma.Sconto1
                    Else
                        If Scaglione.Chiave > 0 Then
                            Sconto1 = ListinoDettagliato.Sconto1
                        End If
                    End If
                End If
            End If
            Dim Sconto2 As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Sconto2 = ListinoDettagliato.Sconto2
            Else
                If Request("sconto2") IsNot Nothing Then
                    If If(Request("sconto2"), "").Trim <> "" Then
                        Sconto2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Sconto2 = RigaFatturaProforma.Sconto2
                    Else
                        If Scaglione.Chiave > 0 Then
                            Sconto2 = ListinoDettagliato.Sconto2
                        End If
                    End If
                End If
            End If
            Dim Sconto3 As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Sconto3 = ListinoDettagliato.Sconto3
            Else
                If Request("sconto3") IsNot Nothing Then
                    If If(Request("sconto3"), "").Trim <> "" Then
                        Sconto3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Sconto3 = RigaFatturaProforma.Sconto3
                    Else
                        If Scaglione.Chiave > 0 Then
                            Sconto3 = ListinoDettagliato.Sconto3
                        End If
                    End If
                End If
            End If
            Dim Sconto4 As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Sconto4 = ListinoDettagliato.Sconto4
            Else
                If Request("sconto4") IsNot Nothing Then
                    If If(Request("sconto4"), "").Trim <> "" Then
                        Sconto4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Sconto4 = RigaFatturaProforma.Sconto4
                    Else
                        If Scaglione.Chiave > 0 Then
                            Sconto4 = ListinoDettagliato.Sconto4
                        End If
                    End If
                End If
            End If
            Dim Sconto5 As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Sconto5 = ListinoDettagliato.Sconto5
            Else
                If Request("sconto5") IsNot Nothing Then
                    If If(Request("sconto5"), "").Trim <> "" Then
                        Sconto5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Sconto5 = RigaFatturaProforma.Sconto5
                    Else
                        If Scaglione.Chiave > 0 Then
                            Sconto5 = ListinoDettagliato.Sconto5
                        End If
                    End If
                End If
            End If
            Dim Sconto6 As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Sconto6 = ListinoDettagliato.Sconto6
            Else
                If Request("sconto6") IsNot Nothing Then
                    If If(Request("sconto6"), "").Trim <> "" Then
                        Sconto6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Sconto6 = RigaFatturaProforma.Sconto6
                    Else
                        If Scaglione.Chiave > 0 Then
                            Sconto6 = ListinoDettagliato.Sconto6
                        End If
                    End If
                End If
            End If
            Dim Sconto7 As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Sconto7 = ListinoDettagliato.Sconto7
            Else
                If Request("sconto7") IsNot Nothing Then
                    If If(Request("sconto7"), "").Trim <> "" Then
                        Sconto7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Sconto7 = RigaFatturaProforma.Sconto7
                    Else
                        If Scaglione.Chiave > 0 Then
                            Sconto7 = ListinoDettagliato.Sconto7
                        End If
                    End If
                End If
            End If
            Dim Sconto8 As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Sconto8 = ListinoDettagliato.Sconto8
            Else
                If Request("sconto8") IsNot Nothing Then
                    If If(Request("sconto8"), "").Trim <> "" Then
                        Sconto8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Sconto8 = RigaFatturaProforma.Sconto8
                    Else
                        If Scaglione.Chiave > 0 Then
                            Sconto8 = ListinoDettagliato.Sconto8
                        End If
                    End If
                End If
            End If
            Dim Sconto9 As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                Sconto9 = ListinoDettagliato.Sconto9
            Else
                If Request("sconto9") IsNot Nothing Then
                    If If(Request("sconto9"), "").Trim <> "" Then
                        Sconto9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        Sconto9 = RigaFatturaProforma.Sconto9
                    Else
                        If Scaglione.Chiave > 0 Then
                            Sconto9 = ListinoDettagliato.Sconto9
                        End If
                    End If
                End If
            End If
            ' The ScontoNC discount follows the same priority. It is fed only into the comparison
            ' value with the list and into the client calculation, not into PrezzoFinale.
            Dim ScontoNC As Decimal = 0
            If Request("confermato") & "" = "cambioqtusalist" Then
                ScontoNC = ListinoDettagliato.ScontoNC
            Else
                If Request("scontonc") IsNot Nothing Then
                    If If(Request("scontonc"), "").Trim <> "" Then
                        ScontoNC = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    If Request("azione") & "" = "modificarigaproforma" Then
                        ScontoNC = RigaFatturaProforma.ScontoNC
                    Else
                        If Scaglione.Chiave > 0 Then
                            ScontoNC = ListinoDettagliato.ScontoNC
                        End If
                    End If
                End If
            End If

            ' The gift flag comes from the posted checkbox state as "true"/"false", otherwise from
            ' the stored line when editing. A new line with nothing posted is not a gift.
            Dim Omaggio As Boolean = False

            If If(Request("checkomaggio"), "").Trim <> "" Then
                Omaggio = Boolean.Parse(Request("checkomaggio"))
            Else

                If Request("azione") & "" = "modificarigaproforma" Then
                    Omaggio = RigaFatturaProforma.Omaggio
                End If
            End If


            ' Net value including ScontoNC. It is compared with
            ' ListinoDettagliato.ValoreFinaleConNonConsiderato to tell whether the entered values
            ' still match the list.
            Dim PrezzoFinaleNonScontato As Decimal = FunzioniListini.CalcolaPrezzoScontatoListinoConScontoNonConsiderato(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC)

            ' Decides list compliance. Using the list explicitly marks the line both bound and
            ' compliant; the values were already taken from the list above.
            If Request("confermato") & "" = "cambioqtusalist" Then
                SoggettoAListino = True
                RispettaListino = True
            Else
                ' With no tier, neither flag is touched and the line keeps the values chosen
                ' above.
                If Scaglione.Chiave > 0 Then
                    SoggettoAListino = True
                    ' A zero net value means nothing useful was entered, for example a new line
                    ' before any price was typed. The whole list set is then adopted and the line
                    ' counts as compliant.
                    If PrezzoFinaleNonScontato = 0 Then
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
                    Else
                        ' The entered values differ from the list. Only a "cambioqt" repost
                        ' (product, quantity or sales unit changed) may realign them. It does so
                        ' when the previous request had a tier and the client's hidden flag did
                        ' not say "false". So a line that followed the list moves to the new
                        ' tier's values, while a manually overridden line keeps its own values.
                        If PrezzoFinaleNonScontato <> ListinoDettagliato.ValoreFinaleConNonConsiderato Then
                            If Request("confermato") & "" = "cambioqt" Then
                                If If(Request("chiavelistinoprec"), "").Trim <> "" AndAlso Integer.Parse(Request("chiavelistinoprec") & "") > 0 Then
                                    If If(Request("rispettavalistino"), "").Trim = "false" Then
                                        RispettaListino = False
                                    Else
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
                                    ' No previous tier key, or a zero key, means the old values
                                    ' never came from a list, so they are kept and marked as not
                                    ' compliant.
                                    RispettaListino = False
                                End If
                            Else
                                ' Any other repost, such as confirmation or a VAT recalculation,
                                ' keeps the user's differing values and flags the line as not
                                ' compliant.
                                RispettaListino = False
                            End If
                        Else
                            ' Values equal to the list value including ScontoNC count as compliant
                            ' even if they were typed by hand.
                            RispettaListino = True
                        End If
                    End If

                End If
            End If

            ' Net unit price after discounts 1 to 9 only. It fills the "Tot" cell and, multiplied
            ' by the sales unit factor, the stock-unit price.
            Dim PrezzoFinale As Decimal = FunzioniListini.CalcolaPrezzoScontatoListino(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

            Dim AssoggettamentoIva As New AssoggettamentoFiscale
            ' VAT is recomputed only on the repost sent by the gift checkbox. While editing, the
            ' header is not loaded yet, so it is fetched here when an invoice key is posted to get
            ' its billing customer.
            If (Request("ricalcolaiva") & "").Trim = "true" Then
                If If(Request("chiavefattura"), "").Trim <> "" Then
                    TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, Request("chiavefattura"))
                    If TestataFatturaProforma.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma_" & Request("chiavefattura"))
                End If

                Dim CodiceProdotto As String = ""

                ' The product for VAT comes from the stored line when editing, otherwise from the
                ' posted product code.
                If (Request("azione") & "") = "modificarigaproforma" Then
                    CodiceProdotto = RigaFatturaProforma.Prodotto
                Else
                    CodiceProdotto = If(Request("prodotto"), "").Trim
                End If

                ' Product lines with a code pass the product so its VAT rule can apply. The
                ' customer is the header's billing customer when an invoice key is posted, else
                ' the posted "cliente". Every variant passes the gift flag.
                If TipoRigaAttiva = TipoRigaCicloAttivo.VENPRODOTTOANONIMO Then
                    If If(CodiceProdotto, "").Trim <> "" Then
                        If (Request("chiavefattura") & "") <> "" Then
                            AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFatturaProforma.ClienteFatturazione, CodiceProdotto & "", , , Omaggio)
                        Else
                            AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), CodiceProdotto, , , Omaggio)
                        End If
                    Else
                        If (Request("chiavefattura") & "") <> "" Then
                            AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFatturaProforma.ClienteFatturazione, , , , Omaggio)
                        Else
                            AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), , , , Omaggio)
                        End If
                    End If
                Else
                    If (Request("chiavefattura") & "") <> "" Then
                        AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFatturaProforma.ClienteFatturazione, , , , Omaggio)
                    Else
                        AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request("cliente"), , , , Omaggio)
                    End If
                End If
            End If

            ' The AjaxExecute target container is JavaScript-string-encoded because it is embedded
            ' in quoted script below.
            Dim ContainerScript As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "")
            ' UrlParameters becomes the body of a single-quoted JavaScript string inside
            ' AjaxExecute('...'). Server-known values are URL- then JS-encoded. Fragments of the
            ' form '+ expr +' close and reopen that literal so the browser reads each control's
            ' current value when the event fires. For example, &quantita='+
            ' encodeURIComponent($('X_TextModificaQuantita').value)+' posts whatever is in the
            ' quantity box at that moment.
            Dim UrlParameters As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("app") & ""))
            UrlParameters &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("page") & ""))
            UrlParameters &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("azione") & ""))
            ' The line key is checked with ValidateString and then encoded by the browser, because
            ' it sits inside a quoted script argument.
            UrlParameters &= "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(Request("chiaveriga"), MatchType.Extended) & "')+'"
            UrlParameters &= "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaQuantita').value)+'"
            ' For a new line the product comes from the search popup's hidden value (type 1 or
            ' unspecified) or from the free-text box (type 5). The delivery date is rebuilt from
            ' three selects padded to 4, 2 and 2 digits, giving yyyyMMdd.
            If (Request("azione") & "") = "inseriscirigaliberaproforma" Then
                If (Request("tiporiga") & "") = "1" OrElse (Request("tiporiga") & "") = "" Then
                    UrlParameters &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaProdotto_Hidden').value)+'"
                ElseIf (Request("tiporiga") & "") = "5" Then
                    UrlParameters &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"
                End If
                UrlParameters &= "&dataconsegna='+ PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Giorno').value, 2) +'"
            Else
                ' When editing, non-product lines read the free-text box. A product line cannot
                ' change product, since it is shown as plain text, so its stored code is sent as a
                ' constant.
                If (Request("tiporiga") & "") <> "1" Then
                    UrlParameters &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"
                    UrlParameters &= "&dataconsegna='+ PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Giorno').value, 2) +'"
                Else
                    UrlParameters &= "&prodotto=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(RigaFatturaProforma.Prodotto & ""))
                    UrlParameters &= "&dataconsegna='+ PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegna_Giorno').value, 2) +'"
                End If
            End If
            UrlParameters &= "&prezzo='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaPrezzo').value)+'"
            UrlParameters &= "&sconto1='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto1').value)+'"
            UrlParameters &= "&sconto2='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto2').value)+'"
            UrlParameters &= "&sconto3='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto3').value)+'"
            UrlParameters &= "&sconto4='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto4').value)+'"
            UrlParameters &= "&sconto5='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto5').value)+'"
            UrlParameters &= "&sconto6='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto6').value)+'"
            UrlParameters &= "&sconto7='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto7').value)+'"
            UrlParameters &= "&sconto8='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto8').value)+'"
            UrlParameters &= "&sconto9='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto9').value)+'"
            UrlParameters &= "&scontonc='+encodeURIComponent($('" & Me.ClientID & "_TextModificaScontoNC').value)+'"
            ' The checkbox state is concatenated as JavaScript true/false, which Boolean.Parse
            ' accepts on the next request.
            UrlParameters &= "&checkomaggio='+$('" & Me.ClientID & "_CheckOmaggio').checked+'"
            UrlParameters &= "&iva='+ encodeURIComponent($('" & Me.ClientID & "_RicercaIva_Hidden').value)+'"
            UrlParameters &= "&prodottoobsoleto=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("prodottoobsoleto") & ""))
            ' Carries the current tier key to the next request. That key lets the compliance check
            ' tell whether the previous values were list-derived; 0 means none.
            If Scaglione.Chiave > 0 Then
                UrlParameters &= "&chiavelistinoprec=" & Scaglione.Chiave
            Else
                UrlParameters &= "&chiavelistinoprec=0"
            End If
            ' The unit popup exists only for non-product lines, so only they post "um".
            If Not (CDbl(Request("tiporiga")) = 1) Then
                UrlParameters &= "&um='+encodeURIComponent($('" & Me.ClientID & "_RicercaUM_Hidden').value)+'"
            End If

            UrlParameters &= "&riferimenti='+encodeURIComponent($('" & Me.ClientID & "_TextModificaRiferimenti').value)+'"
            UrlParameters &= "&datariferimenti='+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Anno').value, 4)+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Mese').value, 2)+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Giorno').value, 2)+'"

            ' Note and report-on-invoice fields are rendered only for new lines. The note is
            ' encoded twice with escape(encodeURIComponent()) and decoded once with UrlDecode when
            ' it is read back into the text box.
            If (Request("azione") & "") = "inseriscirigaliberaproforma" Then
                UrlParameters &= "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextModificaNota').value)) +'"
                UrlParameters &= "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked)+'"
            End If

            ' With the sales unit feature on and a product line, the sales unit and sales quantity
            ' come from their own controls. Otherwise "quantitavendita" mirrors the plain quantity
            ' box.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso TipoRigaAttiva = TipoRigaCicloAttivo.VENPRODOTTOANONIMO Then
                UrlParameters &= "&umvend='+ encodeURIComponent($('" & Me.ClientID & "_SelUMVen_Hidden').value)+'"
                UrlParameters &= "&quantitavendita='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaQuantitaVendita').value)+'"
            Else
                UrlParameters &= "&quantitavendita='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaQuantita').value)+'"
            End If


            ' Sends back the client-side compliance flag. CalcolaValoreRiga may have changed it
            ' after a manual edit, and the compliance check reads it on the next "cambioqt".
            UrlParameters &= "&rispettavalistino='+ encodeURIComponent($('" & Me.ClientID & "_HiddenRispettavaListino').value) + '"

            ' Only the action "modificariga" calls GeneraUrl without the fourth argument; every
            ' other action passes True.
            If Request("azione") & "" = "modificariga" Then
                GeneraUrl(UrlParameters, True, False)
            Else
                GeneraUrl(UrlParameters, True, False, True)
            End If

            ' Outer layout: one row with a 75% cell for the line fields and a 25% cell for the
            ' line-versus-list value grid.
            Dim TableRiga As New Table
            TableRiga.CssClass = "InTable"
            TableRiga.Width = Unit.Percentage(100)
            TableRiga.CellPadding = 2
            TableRiga.CellSpacing = 0

            Dim RowRiga As New TableRow
            Dim CellRiga As New TableCell
            Dim TableRigaFattura As Table
            CellRiga.Width = Unit.Percentage(75)
            CellRiga.VerticalAlign = VerticalAlign.Top
            TableRigaFattura = New Table
            TableRigaFattura.CellPadding = 0
            TableRigaFattura.CellSpacing = 0
            TableRigaFattura.Width = Unit.Percentage(100)
            Dim RowRigaFattura As New TableRow
            RowRigaFattura.CssClass = "HeaderRow"
            Dim CellRigaFattura As New TableCell
            CellRigaFattura.ColumnSpan = 3
            ' Captions use the Language dictionary and fall back to the key itself when a
            ' translation is missing; the same pattern repeats for every caption.
            CellRigaFattura.Text = If(Language.ContainsKey("inforigafattura"), Language("inforigafattura"), "inforigafattura")
            RowRigaFattura.Cells.Add(CellRigaFattura)
            TableRigaFattura.Rows.Add(RowRigaFattura)

            RowRigaFattura = New TableRow
            CellRigaFattura = New TableCell
            CellRigaFattura.Width = Unit.Percentage(65)
            CellRigaFattura.VerticalAlign = VerticalAlign.Top
            Dim TableDX As New Table
            TableDX.CellPadding = 0
            TableDX.CellSpacing = 0
            TableDX.Width = Unit.Percentage(100)
            Dim RowDX As New TableRow
            Dim CellDX As New TableCell
            CellDX.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("prodotto") Then
                CellDX.Text = Language("prodotto")
            Else
                CellDX.Text = "prodotto"
            End If
            RowDX.Cells.Add(CellDX)
            CellDX = New TableCell
            CellDX.ColumnSpan = 4

            ' When editing, a product line shows code and description as fixed text, while a
            ' free-text line (type 5) gets an editable box. The box is filled from the posted text
            ' first, then from the stored description.
            If (Request("azione") & "") = "modificarigaproforma" Then
                If Request("tiporiga") = "1" Then
                    CellDX.Text &= RigaFatturaProforma.Prodotto & " - " & RigaFatturaProforma.DescrizioneProdotto
                ElseIf Request("tiporiga") = "5" Then
                    Dim TextBox As New TextBox
                    TextBox.Width = Unit.Percentage(90)
                    TextBox.MaxLength = 255
                    TextBox.CssClass = "InputRed"
                    TextBox.ID = "TextProdotto"
                    If If(Request("prodotto"), "").trim <> "" Then
                        TextBox.Text = Request("prodotto")
                    Else
                        TextBox.Text = RigaFatturaProforma.DescrizioneProdotto
                    End If
                    CellDX.Controls.Add(TextBox)
                End If
            Else
                If Request("tiporiga") = "1" Then
                    ' The product search popup reposts with "cambioqt" on change, so the tier,
                    ' price and discounts are re-evaluated for the new product.
                    Dim PopUpRicercaProdotto As New PopUpRicerca.PopupRicerca(Login, "RicercaProdotto", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                    PopUpRicercaProdotto.CodeField = "CODICE"
                    PopUpRicercaProdotto.DescriptionField = "DESCRIZIONE"
                    PopUpRicercaProdotto.HighLight = True
                    PopUpRicercaProdotto.Width = Unit.Percentage(90)
                    If If(Request("prodotto"), "").trim <> "" Then
                        PopUpRicercaProdotto.Value = Request("prodotto")
                    End If
                    PopUpRicercaProdotto.OnChangeValue = "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & UrlParameters & "&confermato=cambioqt','" & ContainerScript & "','POST','windowrigafatturaproforma');"
                    CellDX.Controls.Add(PopUpRicercaProdotto)
                ElseIf Request("tiporiga") = "5" Then
                    Dim TextBox As New TextBox
                    TextBox.Width = Unit.Percentage(90)
                    TextBox.MaxLength = 255
                    TextBox.CssClass = "InputRed"
                    TextBox.ID = "TextProdotto"
                    If If(Request("prodotto"), "").trim <> "" Then
                        TextBox.Text = Request("prodotto")
                    End If
                    CellDX.Controls.Add(TextBox)
                End If
            End If
            RowDX.Cells.Add(CellDX)
            TableDX.Rows.Add(RowDX)
            RowDX = New TableRow
            CellDX = New TableCell
            CellDX.Width = Unit.Percentage(15.5)
            CellDX.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("quantita") Then
                CellDX.Text = Language("quantita")
            Else
                CellDX.Text = "quantita"
            End If
            RowDX.Cells.Add(CellDX)
            CellDX = New TableCell
            CellDX.Width = Unit.Percentage(15)
            CellDX.HorizontalAlign = HorizontalAlign.Center
            ' Product lines show the unit as text: the product's unit, else the stored line's
            ' unit, else the company UMNUMERICA parameter. Other line types get a unit search
            ' popup filled with the same priority, taking a posted value first.
            If Request("tiporiga") = "1" Then
                If If(Prodotto.Codice, "").Trim <> "" Then
                    CellDX.Text = Prodotto.UnitaMisura
                Else
                    If RigaFatturaProforma.Chiave > 0 Then
                        CellDX.Text = RigaFatturaProforma.UnitaMisura
                    Else
                        CellDX.Text = Login.ParametriAziendali("UMNUMERICA")
                    End If
                End If
            Else
                Dim PopUpRicercaUM As New PopUpRicerca.PopupRicerca(Login, "RicercaUM", "an_unitmisura", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                PopUpRicercaUM.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                PopUpRicercaUM.Width = Unit.Pixel(100)
                PopUpRicercaUM.NumeroMinimoCaratteriXAutocompletamentoValue = 1
                PopUpRicercaUM.HighLight = True
                If If(Request("um"), "").Trim <> "" Then
                    PopUpRicercaUM.Value = Request("um")
                Else
                    If (Request("azione") & "") = "modificarigaproforma" Then
                        PopUpRicercaUM.Value = RigaFatturaProforma.UnitaMisura
                    Else
                        PopUpRicercaUM.Value = Login.ParametriAziendali("UMNUMERICA")
                    End If
                End If
                PopUpRicercaUM.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
                CellDX.Controls.Add(PopUpRicercaUM)
            End If
            RowDX.Cells.Add(CellDX)
            CellDX = New TableCell
            CellDX.Width = Unit.Percentage(30)
            Dim TextBoxDX As New TextBox
            TextBoxDX.ID = "TextModificaQuantita"
            TextBoxDX.CssClass = "InputRedRight"
            TextBoxDX.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBoxDX.Width = Unit.Percentage(98)
            ' A posted quantity is echoed back unchanged. Otherwise an edited line shows its
            ' stored quantity rounded to NumeroDecimaliQuantita decimals, and a new line starts
            ' blank.
            If If(Request("quantita"), "").Trim <> "" Then
                TextBoxDX.Text = Request("quantita")
            Else
                If (Request("azione") & "") = "modificarigaproforma" Then
                    TextBoxDX.Text = Math.Round(RigaFatturaProforma.Quantita, NumeroDecimaliQuantita)
                End If
            End If

            ' Only product lines repost on quantity change, because only they have a tier that can
            ' move with the quantity.
            If Request("tiporiga") = "1" Then
                TextBoxDX.Attributes.Add("onchange", "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & UrlParameters & "&confermato=cambioqt" & "','" & ContainerScript & "','POST','windowrigafatturaproforma');")
            End If
            CellDX.Controls.Add(TextBoxDX)
            RowDX.Cells.Add(CellDX)
            CellDX = New TableCell
            CellDX.ColumnSpan = 2
            CellDX.Width = Unit.Percentage(39.5)
            Dim CheckBox As New System.Web.UI.HtmlControls.HtmlInputCheckBox
            CheckBox.ID = "CheckOmaggio"
            If If(Request("checkomaggio"), "").Trim <> "" Then
                CheckBox.Checked = Boolean.Parse(Request("checkomaggio"))
            Else
                If (Request("azione") & "") = "modificarigaproforma" Then
                    CheckBox.Checked = RigaFatturaProforma.Omaggio
                End If
            End If

            ' Clicking the gift box reposts with ricalcolaiva=true, so the VAT code is derived
            ' again with the new gift flag instead of keeping the posted one.
            CheckBox.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & UrlParameters & "&ricalcolaiva=true','" & ContainerScript & "','POST','windowrigafatturaproforma');")
            CellDX.Controls.Add(CheckBox)
            Dim LabelOmaggio As New Label
            LabelOmaggio.Text = " "
            If Language.ContainsKey("omaggio") Then
                LabelOmaggio.Text &= Language("omaggio")
            Else
                LabelOmaggio.Text &= "omaggio"
            End If
            LabelOmaggio.Text &= " "
            CellDX.Controls.Add(LabelOmaggio)

            RowDX.Cells.Add(CellDX)
            TableDX.Rows.Add(RowDX)

            'UM VENDITA

            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then

                ' The sales unit row (unit popup, sales quantity, conversion text) appears only
                ' for product lines when the feature is on.
                If TipoRigaAttiva = TipoRigaCicloAttivo.VENPRODOTTOANONIMO Then

                    RowDX = New TableRow
                    CellDX = New TableCell
                    CellDX.CssClass = "textTruncate"
                    CellDX.Attributes.Add("Style", "padding-left:5px")
                    CellDX.TabIndex = 5
                    If Language.ContainsKey("umven") Then
                        CellDX.Text = Language("umven")
                    Else
                        CellDX.Text = "umven"
                    End If
                    If Language.ContainsKey("umvendita") Then
                        CellDX.ToolTip = Language("umvendita")
                    Else
                        CellDX.ToolTip = "umvendita"
                    End If

                    RowDX.Cells.Add(CellDX)

                    CellDX = New TableCell
                    CellDX.HorizontalAlign = HorizontalAlign.Center

                    Dim PopUpRicercaUMVen As New PopUpRicerca.PopupRicerca(Login, "SelUMVen", "vl_prod_um", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                    PopUpRicercaUMVen.CodeField = "UM"
                    PopUpRicercaUMVen.DescriptionField = "UM"
                    ' Limits the offered units to those defined for the current product. The code
                    ' goes through ValidateString because it is embedded in a filter string.
                    PopUpRicercaUMVen.Filter = "CODICEPRODOTTO = '" & Utility.ValidateString(If(Prodotto.Codice, "").Trim, MatchType.Exact) & "'"
                    PopUpRicercaUMVen.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    PopUpRicercaUMVen.Width = Unit.Percentage(100)
                    PopUpRicercaUMVen.NumeroMinimoCaratteriXAutocompletamentoValue = 1
                    PopUpRicercaUMVen.HighLight = True
                    PopUpRicercaUMVen.OnChangeValue = "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & UrlParameters & "&confermato=cambioqt','" & ContainerScript & "','POST','windowrigafatturaproforma');"
                    ' A posted unit wins. A new line with exactly one unit defined for the product
                    ' preselects it. Otherwise the unit resolved earlier is shown, which may be
                    ' blank.
                    If If(Request("umvend"), "").Trim <> "" Then
                        PopUpRicercaUMVen.Value = Request("umvend")
                    Else
                        If (Request("azione") & "") = "inseriscirigaliberaproforma" Then
                            Dim ListaUMProdotto As ArrayList = FunzioniProdotti.RecuperaListaUMProdotto(Prodotto.Codice, True)
                            If ListaUMProdotto.Count = 1 Then
                                Dim UMPredefinita As UMProdotto = CType(ListaUMProdotto(0), UMProdotto)
                                PopUpRicercaUMVen.Value = UMPredefinita.UM
                            End If
                        Else
                            PopUpRicercaUMVen.Value = UMVendita.UM
                        End If
                    End If
                    PopUpRicercaUMVen.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.DESCRIZIONE
                    CellDX.Controls.Add(PopUpRicercaUMVen)

                    RowDX.Cells.Add(CellDX)

                    CellDX = New TableCell

                    TextBoxDX = New TextBox
                    TextBoxDX.ID = "TextModificaQuantitaVendita"
                    TextBoxDX.CssClass = "InputWhiteRight"
                    TextBoxDX.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextBoxDX.Width = Unit.Percentage(98)
                    ' After a "cambioqt" repost the box shows the freshly converted sales quantity
                    ' formatted to NumeroDecimaliQuantita decimals, replacing what the user typed.
                    ' Otherwise the posted value is rounded, or the stored sales quantity is used
                    ' when editing.
                    If (Request("confermato") & "").Trim = "cambioqt" Then
                        TextBoxDX.Text = QuantitaVendita.ToString("N" & NumeroDecimaliQuantita)
                    Else
                        If If(Request("quantitavendita"), "").Trim <> "" Then
                            TextBoxDX.Text = CStr(Math.Round(Decimal.Parse(Request("quantitavendita").Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita))
                        Else

                            If (Request("azione") & "") = "modificarigaproforma" Then
                                TextBoxDX.Text = Math.Round(RigaFatturaProforma.QuantitaVendita, NumeroDecimaliQuantita)
                            End If
                        End If
                    End If

                    CellDX.Controls.Add(TextBoxDX)
                    RowDX.Cells.Add(CellDX)


                    CellDX = New TableCell
                    CellDX.HorizontalAlign = HorizontalAlign.Center
                    CellDX.ColumnSpan = 2

                    ' Shows the conversion factor rounded to 2 decimals, e.g. "1 <stock unit> = 12
                    ' <sales unit>" for Valore 12; blank when no sales unit was resolved.
                    If If(UMVendita.UM, "").Trim <> "" Then
                        CellDX.Text = "1 " & Prodotto.UnitaMisura & " = " & CStr(Math.Round(UMVendita.Valore, 2)) & " " & UMVendita.UM
                    Else
                        CellDX.Text = ""
                    End If
                    RowDX.Cells.Add(CellDX)


                    TableDX.Rows.Add(RowDX)

                End If


            End If

            RowDX = New TableRow
            CellDX = New TableCell
            CellDX.Attributes.Add("Style", "padding-left:5px")
            CellDX.VerticalAlign = VerticalAlign.Bottom
            If Language.ContainsKey("dtcons") Then
                CellDX.Text = Language("dtcons")
            Else
                CellDX.Text = "dtcons"
            End If
            RowDX.Cells.Add(CellDX)
            CellDX = New TableCell
            CellDX.HorizontalAlign = HorizontalAlign.Center
            RowDX.Cells.Add(CellDX)
            CellDX = New TableCell
            CellDX.HorizontalAlign = HorizontalAlign.Center
            ' The delivery date is parsed from the posted yyyyMMdd string, or from the stored line
            ' when editing; a new line starts unset.
            Dim SelData As New SelezionaData.SelezionaData(Login, "SelDataConsegna", Me.ClientID & "_Container5", False)
            If If(Request("dataconsegna"), "").Trim <> "" Then
                SelData.Parse(Request("dataconsegna"))
            Else
                If (Request("azione") & "") = "modificarigaproforma" Then
                    SelData.Parse(RigaFatturaProforma.DataConsegnaRichiesta)
                End If
            End If
            CellDX.Controls.Add(SelData)
            RowDX.Cells.Add(CellDX)
            CellDX = New TableCell
            CellDX.HorizontalAlign = HorizontalAlign.Center
            RowDX.Cells.Add(CellDX)
            CellDX = New TableCell
            CellDX.HorizontalAlign = HorizontalAlign.Center
            RowDX.Cells.Add(CellDX)
            TableDX.Rows.Add(RowDX)

            CellRigaFattura.Controls.Add(TableDX)
            RowRigaFattura.Cells.Add(CellRigaFattura)

            CellRigaFattura = New TableCell
            CellRigaFattura.VerticalAlign = VerticalAlign.Top
            Dim TableSX As New Table
            TableSX.Width = Unit.Percentage(100)
            TableSX.CellPadding = 0
            TableSX.CellSpacing = 0
            Dim RowSX As New TableRow
            Dim CellSX As New TableCell
            CellSX.Width = Unit.Percentage(30)
            RowSX.Cells.Add(CellSX)
            CellSX = New TableCell
            RowSX.Cells.Add(CellSX)
            TableSX.Rows.Add(RowSX)
            RowSX = New TableRow
            CellSX = New TableCell
            CellSX.Width = Unit.Percentage(30)
            If Language.ContainsKey("iva") Then
                CellSX.Text = Language("iva")
            Else
                CellSX.Text = "iva"
            End If
            RowSX.Cells.Add(CellSX)
            CellSX = New TableCell
            ' VAT code popup, limited to codes of the logged-in company and ordered by
            ' description.
            Dim PopUpRicercaIva As New PopUpRicerca.PopupRicerca(Login, "RicercaIva", "an_assogiva", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            PopUpRicercaIva.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            PopUpRicercaIva.Width = Unit.Percentage(70)
            PopUpRicercaIva.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            PopUpRicercaIva.DescriptionField = "DESCRIZIONE"
            PopUpRicercaIva.Filter = "DITTA='" & Login.Azienda & "' AND STATO =''"
            PopUpRicercaIva.orderBy = "DESCRIZIONE"
            PopUpRicercaIva.HighLight = True
            PopUpRicercaIva.TabIndex = -1
            ' VAT priority: a posted code wins unless a recalculation was requested. On
            ' recalculation the code derived earlier is shown. Otherwise an edited line keeps its
            ' stored code, and a new line derives it from the header's billing customer, the
            ' product (product lines only), the header exemption and the gift flag.
            If If(Request("iva"), "").Trim <> "" AndAlso (Request("ricalcolaiva") & "").Trim <> "true" Then
                PopUpRicercaIva.Value = Request("iva")
            Else
                If (Request("ricalcolaiva") & "").Trim <> "true" Then
                    If (Request("azione") & "") = "modificarigaproforma" Then
                        PopUpRicercaIva.Value = RigaFatturaProforma.CodiceIva
                    ElseIf (Request("azione") & "") = "inseriscirigaliberaproforma" Then
                        Dim ProdottoIva As String = ""
                        ' Only product lines (type 1) pass the product to the VAT lookup; other
                        ' types get an empty product code.
                        If CDbl(If(Request("tiporiga"), "").Trim) = 1 Then ProdottoIva = CStr(Request("prodotto") & "").Trim
                        AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFatturaProforma.ClienteFatturazione, ProdottoIva, , TestataFatturaProforma.EsenzioneIVA, Omaggio)
                        PopUpRicercaIva.Value = AssoggettamentoIva.Codice
                    Else
                        AssoggettamentoIva = FunzioniListini.RecuperaAssoggettamentoIva(DBData, "", , , , Omaggio)
                        PopUpRicercaIva.Value = AssoggettamentoIva.Codice
                    End If
                Else
                    PopUpRicercaIva.Value = AssoggettamentoIva.Codice
                End If
            End If
            CellSX.Controls.Add(PopUpRicercaIva)
            RowSX.Cells.Add(CellSX)
            TableSX.Rows.Add(RowSX)

            ' Stock-unit price row, shown only for product lines when the sales unit feature is
            ' on.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then

                If TipoRigaAttiva = TipoRigaCicloAttivo.VENPRODOTTOANONIMO Then
                    RowSX = New TableRow
                    CellSX = New TableCell
                    CellSX.VerticalAlign = VerticalAlign.Bottom
                    CellSX.CssClass = "textTruncate"
                    RowSX.Cells.Add(CellSX)

                    RowSX = New TableRow
                    CellSX = New TableCell
                    CellSX.VerticalAlign = VerticalAlign.Bottom
                    CellSX.CssClass = "textTruncate"
                    ' The caption replaces %UMSTOCK% in the translated text with the product's own
                    ' unit, and appears only when a sales unit was resolved.
                    If If(UMVendita.UM, "").Trim <> "" Then
                        If Language.ContainsKey("prstock") Then
                            CellSX.Text = Language("prstock").Replace("%UMSTOCK%", If(Prodotto.UnitaMisura, "").Trim)
                        Else
                            CellSX.Text = "prstock " & If(Prodotto.UnitaMisura, "").Trim
                        End If
                        If Language.ContainsKey("prezzoumstock") Then
                            CellSX.ToolTip = Language("prezzoumstock")
                        Else
                            CellSX.ToolTip = "prezzoumstock"
                        End If
                    End If

                    RowSX.Cells.Add(CellSX)


                    CellSX = New TableCell
                    CellSX.VerticalAlign = VerticalAlign.Bottom
                    CellSX.HorizontalAlign = HorizontalAlign.Left
                    ' Price per stock unit is the net price times the conversion factor. For
                    ' example, 2.50 with Valore 12 shows 30.00. A zero price or missing sales unit
                    ' leaves the cell empty.
                    If PrezzoFinale <> 0 AndAlso If(UMVendita.UM, "").Trim <> "" Then
                        CellSX.Text = (PrezzoFinale * UMVendita.Valore).ToString("N" & NumeroDecimaliValori)

                        If Language.ContainsKey("prezzoumscontato") Then
                            CellSX.ToolTip = Language("prezzoumscontato")
                        Else
                            CellSX.ToolTip = "prezzoumscontato"
                        End If
                    Else
                        CellSX.Text = ""
                    End If

                    CellSX.ID = "CellPrezzoStock"

                    RowSX.Cells.Add(CellSX)
                    TableSX.Rows.Add(RowSX)

                End If

            End If

            RowSX = New TableRow
            CellSX = New TableCell
            CellSX.VerticalAlign = VerticalAlign.Bottom
            CellSX.Width = Unit.Percentage(30)
            RowSX.Cells.Add(CellSX)
            CellSX = New TableCell
            CellSX.VerticalAlign = VerticalAlign.Bottom
            RowSX.Cells.Add(CellSX)
            TableSX.Rows.Add(RowSX)


            CellRigaFattura.Controls.Add(TableSX)
            RowRigaFattura.Cells.Add(CellRigaFattura)
            TableRigaFattura.Rows.Add(RowRigaFattura)

            ' Chiave = -1 marks "no note". When editing, the first note attached to the stored
            ' line is taken and the loop exits after one item.
            Dim NotaRiga As Nota
            NotaRiga.Chiave = -1
            If Request("azione") & "" = "modificarigaproforma" Then
                If RigaFatturaProforma.ListaNote.Count > 0 Then
                    For Each TmpNotaRiga As Nota In RigaFatturaProforma.ListaNote
                        NotaRiga = TmpNotaRiga
                        Exit For
                    Next
                End If
            End If

            ' The note section is built only for new lines. The posted note is URL-decoded once to
            ' undo the client's double encoding; failing that, it falls back to NotaRiga.
            If Request("azione") & "" = "inseriscirigaliberaproforma" Then
                RowRigaFattura = New TableRow
                CellRigaFattura = New TableCell
                CellRigaFattura.ColumnSpan = 3
                Dim TableIn_IT As New Table
                TableIn_IT.CellPadding = 0
                TableIn_IT.CellSpacing = 0
                TableIn_IT.Width = Unit.Percentage(100)
                Dim RowIn_IT As New TableRow
                Dim CellIn_IT As New TableCell
                CellIn_IT.Width = Unit.Percentage(10)
                CellIn_IT.Attributes.Add("Style", "padding-left:5px")
                CellIn_IT.VerticalAlign = VerticalAlign.Top
                If Language.ContainsKey("nota") Then
                    CellIn_IT.Text = Language("nota")
                Else
                    CellIn_IT.Text = "nota"
                End If
                RowIn_IT.Cells.Add(CellIn_IT)
                CellIn_IT = New TableCell
                CellIn_IT.Width = Unit.Percentage(70)
                CellIn_IT.VerticalAlign = VerticalAlign.Top
                Dim TextIn_IT As New TextBox
                TextIn_IT.ID = "TextModificaNota"
                TextIn_IT.MaxLength = 8000
                TextIn_IT.CssClass = "InputWhite"
                TextIn_IT.Width = Unit.Percentage(98)
                TextIn_IT.TextMode = TextBoxMode.MultiLine
                TextIn_IT.Rows = 3
                Utility.AssegnaAttributiTextNota(TextIn_IT)
                If If(Request("nota"), "").Trim <> "" Then
                    TextIn_IT.Text = System.Web.HttpUtility.UrlDecode(Request("nota"))
                Else
                    If NotaRiga.Chiave > 0 Then
                        TextIn_IT.Text = NotaRiga.Nota
                    End If
                End If
                ' Typing in the note ticks the report-on-invoice box whenever the note is
                ' non-empty and clears it when emptied, so the flag follows the text unless
                ' changed afterwards.
                TextIn_IT.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextModificaNota').value !=''){$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = false}")
                CellIn_IT.Controls.Add(TextIn_IT)
                RowIn_IT.Cells.Add(CellIn_IT)
                CellIn_IT = New TableCell
                CellIn_IT.Width = Unit.Percentage(20)
                CellIn_IT.VerticalAlign = VerticalAlign.Top
                LabelOmaggio = New Label
                LabelOmaggio.Text = " "
                If Language.ContainsKey("riportasufattura") Then
                    LabelOmaggio.Text &= Language("riportasufattura")
                Else
                    LabelOmaggio.Text &= "riportasufattura"
                End If
                LabelOmaggio.Text &= " "

                CellIn_IT.Controls.Add(LabelOmaggio)

                CheckBox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
                CheckBox.ID = "CheckModificaRiportaNotaSuFattura"
                If If(Request("riportanotasufattura"), "").Trim <> "" Then
                    CheckBox.Checked = Boolean.Parse(Request("riportanotasufattura"))
                Else
                    If NotaRiga.Chiave > 0 Then
                        ' The stored flag is read from the note's RIPORTASUFATTURA field and must
                        ' be text parseable as a Boolean.
                        CheckBox.Checked = Boolean.Parse(CStr(NotaRiga.CampiCodice("RIPORTASUFATTURA")))
                    End If
                End If
                CellIn_IT.Controls.Add(CheckBox)
                RowIn_IT.Cells.Add(CellIn_IT)
                TableIn_IT.Rows.Add(RowIn_IT)
                CellRigaFattura.Controls.Add(TableIn_IT)
                RowRigaFattura.Cells.Add(CellRigaFattura)
                TableRigaFattura.Rows.Add(RowRigaFattura)
            End If

            ' References and their date are shown for every action.
            RowRigaFattura = New TableRow
            CellRigaFattura = New TableCell
            CellRigaFattura.ColumnSpan = 3
            Dim TableIn_IT_A As New Table
            TableIn_IT_A.CellPadding = 0
            TableIn_IT_A.CellSpacing = 0
            TableIn_IT_A.Width = Unit.Percentage(100)
            Dim RowIn_IT_A As New TableRow
            Dim CellIn_IT_A As New TableCell
            CellIn_IT_A.Width = Unit.Percentage(10)
            CellIn_IT_A.Attributes.Add("Style", "padding-left:5px")
            CellIn_IT_A.VerticalAlign = VerticalAlign.Top
            If Language.ContainsKey("riferimenti") Then
                CellIn_IT_A.Text = Language("riferimenti")
            Else
                CellIn_IT_A.Text = "riferimenti"
            End If
            RowIn_IT_A.Cells.Add(CellIn_IT_A)
            CellIn_IT_A = New TableCell
            CellIn_IT_A.Width = Unit.Percentage(70)
            Dim TextIn_IT_A As New TextBox
            TextIn_IT_A.ID = "TextModificaRiferimenti"
            TextIn_IT_A.CssClass = "InputWhite"
            TextIn_IT_A.Width = Unit.Percentage(98)
            TextIn_IT_A.TextMode = TextBoxMode.MultiLine
            TextIn_IT_A.Rows = 2
            TextIn_IT_A.MaxLength = 255
            ' Posted references win; otherwise a stored line's references are shown after
            ' ValidateString with MatchType.Search.
            If If(Request("riferimenti"), "").Trim <> "" Then
                TextIn_IT_A.Text = Request("riferimenti")
            ElseIf RigaFatturaProforma.Chiave > 0 Then
                TextIn_IT_A.Text = Utility.ValidateString(RigaFatturaProforma.Riferimenti, MatchType.Search)
            End If
            ' Fields that already have a value get TabIndex -1, so keyboard navigation skips them
            ' and goes to fields still to fill.
            If If(TextIn_IT_A.Text, "").trim <> "" Then
                TextIn_IT_A.TabIndex = -1
            End If
            Utility.AssegnaAttributiTextNota(TextIn_IT_A)
            CellIn_IT_A.Controls.Add(TextIn_IT_A)
            RowIn_IT_A.Cells.Add(CellIn_IT_A)
            CellIn_IT_A = New TableCell
            CellIn_IT_A.Width = Unit.Percentage(20)
            CellIn_IT_A.VerticalAlign = VerticalAlign.Top
            Dim SelDataRiferimenti As New SelezionaData.SelezionaData(Login, "SelDataRiferimenti", Me.ClientID & "_Container5", False)
            SelDataRiferimenti.Width = Unit.Percentage(90)
            ' The reference date is taken from the request only when Utility.IsDate accepts it,
            ' else from a stored line's date. An unset date (Year 0) stays in the tab order.
            If Utility.IsDate(Request("datariferimenti") & "") Then
                SelDataRiferimenti.Parse(Request("datariferimenti"))
            ElseIf RigaFatturaProforma.Chiave > 0 AndAlso Utility.IsDate(CStr(RigaFatturaProforma.DataRiferimenti)) Then
                SelDataRiferimenti.Parse(RigaFatturaProforma.DataRiferimenti)
            End If
            If SelDataRiferimenti.Year > 0 Then
                SelDataRiferimenti.TabIndex = -1
            End If
            CellIn_IT_A.Controls.Add(SelDataRiferimenti)
            RowIn_IT_A.Cells.Add(CellIn_IT_A)
            TableIn_IT_A.Rows.Add(RowIn_IT_A)
            CellRigaFattura.Controls.Add(TableIn_IT_A)
            RowRigaFattura.Cells.Add(CellRigaFattura)
            TableRigaFattura.Rows.Add(RowRigaFattura)

            RowRigaFattura = New TableRow
            CellRigaFattura = New TableCell
            CellRigaFattura.ColumnSpan = 3
            CellRigaFattura.Attributes.Add("style", "padding:5px")
            RowRigaFattura.Cells.Add(CellRigaFattura)
            TableRigaFattura.Rows.Add(RowRigaFattura)
            ' Client-side recalculation wired to the price and every discount box. It receives the
            ' box ids, the total cell id, the decimals and the list value including ScontoNC,
            ' along with the two label ids and the hidden flag id. The list value is rounded and
            ' its comma turned into a dot so it is a valid JavaScript number literal.
            Dim PrezzoFinaleScriptText As String = "CalcolaValoreRiga('" & Me.ClientID & "_TextModificaPrezzo','" & Me.ClientID & "_TextModificaSconto1','" & Me.ClientID & "_TextModificaSconto2','" & Me.ClientID & "_TextModificaSconto3','" & Me.ClientID & "_TextModificaSconto4','" & Me.ClientID & "_TextModificaSconto5','" & Me.ClientID & "_TextModificaSconto6','" & Me.ClientID & "_TextModificaSconto7','" & Me.ClientID & "_TextModificaSconto8','" & Me.ClientID & "_TextModificaSconto9','" & Me.ClientID & "_TextModificaScontoNC','" & Me.ClientID & "_CellPrezzoFinale'," & NumeroDecimaliValori & "," & Math.Round(ListinoDettagliato.ValoreFinaleConNonConsiderato, NumeroDecimaliValori).ToString.Replace(",", ".") & ",'" & Me.ClientID & "_LabelVerde','" & Me.ClientID & "_LabelRosso','" & Me.ClientID & "_HiddenRispettavaListino');"
            CellRiga.Controls.Add(TableRigaFattura)
            RowRiga.Cells.Add(CellRiga)

            ' Value grid: each row holds a caption, the editable value for this line and, when a
            ' tier exists, the list's value.
            CellRiga = New TableCell
            Dim TableCA = New Table
            TableCA.CssClass = "CoolGridSmall"
            TableCA.CellPadding = 0
            TableCA.CellSpacing = 0
            TableCA.Width = Unit.Percentage(100)

            Dim RowCA As New TableRow
            RowCA.CssClass = "HeaderRow"
            Dim CellCA As New TableCell
            If Language.ContainsKey("valori") Then
                CellCA.Text &= Language("valori")
            Else
                CellCA.Text &= "valori"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            If Language.ContainsKey("suriga") Then
                CellCA.Text &= Language("suriga")
            Else
                CellCA.Text &= "suriga"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            If Language.ContainsKey("listino") Then
                CellCA.Text &= Language("listino")
            Else
                CellCA.Text &= "listino"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Width = Unit.Percentage(20)
            CellCA.Text = "Pr."
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Width = Unit.Percentage(40)
            Dim LabelPrezzo As New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            ' The currency caption comes from the stored line when editing and from the header
            ' otherwise.
            If Request("azione") = "modificarigaproforma" Then
                LabelPrezzo.Text = RigaFatturaProforma.Valuta & " "
            Else
                LabelPrezzo.Text = TestataFatturaProforma.Valuta & " "
            End If
            CellCA.Controls.Add(LabelPrezzo)
            Dim TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaPrezzo"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputRedRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            ' A zero price leaves the box blank rather than showing 0; the same applies to each
            ' discount box below.
            If Prezzo <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Prezzo, NumeroDecimaliValori))
            End If
            ' For product lines the price box becomes read-only when the VINCOLAPREZZI function is
            ' present and parses as True; discounts stay editable.
            If Request("tiporiga") = "1" Then
                If ListaFunzioni.ContainsKey("VINCOLAPREZZI") AndAlso Boolean.Parse(ListaFunzioni("VINCOLAPREZZI")) Then
                    TextBox_Prezzo.ReadOnly = True
                End If
            End If

            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.Width = Unit.Percentage(30)
            CellCA.HorizontalAlign = HorizontalAlign.Right
            ' The list column shows the tier's unit price formatted to NumeroDecimaliValori
            ' decimals, and stays empty without a tier.
            If Scaglione.Chiave > 0 Then
                CellCA.Text = Scaglione.PrezzoUnitario.ToString("N" & NumeroDecimaliValori)
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            ' Discount rows 1 to 9 share one layout. Each edit box reruns CalcolaValoreRiga on
            ' change, and the list column shows the matching list discount with a percent sign.
            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc1") Then
                CellCA.Text &= Language("sc1")
            Else
                CellCA.Text &= "sc1"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaSconto1"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If Sconto1 <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Sconto1, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc2") Then
                CellCA.Text &= Language("sc2")
            Else
                CellCA.Text &= "sc2"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaSconto2"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If Sconto2 <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Sconto2, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc3") Then
                CellCA.Text &= Language("sc3")
            Else
                CellCA.Text &= "sc3"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaSconto3"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If Sconto3 <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Sconto3, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc4") Then
                CellCA.Text &= Language("sc4")
            Else
                CellCA.Text &= "sc4"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaSconto4"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If Sconto4 <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Sconto4, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.Sconto4.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc5") Then
                CellCA.Text &= Language("sc5")
            Else
                CellCA.Text &= "sc5"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaSconto5"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If Sconto5 <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Sconto5, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.Sconto5.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)


            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc6") Then
                CellCA.Text &= Language("sc6")
            Else
                CellCA.Text &= "sc6"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaSconto6"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If Sconto6 <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Sconto6, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.Sconto6.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc7") Then
                CellCA.Text &= Language("sc7")
            Else
                CellCA.Text &= "sc7"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaSconto7"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If Sconto7 <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Sconto7, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.Sconto7.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc8") Then
                CellCA.Text &= Language("sc8")
            Else
                CellCA.Text &= "sc8"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaSconto8"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If Sconto8 <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Sconto8, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.Sconto8.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc9") Then
                CellCA.Text &= Language("sc9")
            Else
                CellCA.Text &= "sc9"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaSconto9"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If Sconto9 <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(Sconto9, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.Sconto9.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            ' ScontoNC has its own highlighted row. It is part of the list comparison value but
            ' not of the line total shown under "Tot".
            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore BlueCell"
            If Language.ContainsKey("scnc") Then
                CellCA.Text &= Language("scnc")
            Else
                CellCA.Text &= "scnc"
            End If
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            LabelPrezzo = New Label
            LabelPrezzo.Width = Unit.Pixel(25)
            LabelPrezzo.Text = " % "
            CellCA.Controls.Add(LabelPrezzo)
            TextBox_Prezzo = New TextBox
            TextBox_Prezzo.ID = "TextModificaScontoNC"
            TextBox_Prezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextBox_Prezzo.Attributes.Add("onchange", PrezzoFinaleScriptText)
            TextBox_Prezzo.CssClass = "InputWhiteRight"
            TextBox_Prezzo.Width = Unit.Pixel(80)
            If ScontoNC <> 0 Then
                TextBox_Prezzo.Text = CStr(Math.Round(ScontoNC, NumeroDecimaliSconti))
            End If
            CellCA.Controls.Add(TextBox_Prezzo)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.ScontoNC.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            CellCA.HorizontalAlign = HorizontalAlign.Right
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            ' The line total is PrezzoFinale (discounts 1 to 9). The list column shows
            ' ListinoDettagliato.ValoreFinaleReale, not the value used for the compliance check.
            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Text = "Tot"
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.HorizontalAlign = HorizontalAlign.Right
            CellCA.ID = "CellPrezzoFinale"
            CellCA.Text = PrezzoFinale.ToString("N" & NumeroDecimaliValori)
            RowCA.Cells.Add(CellCA)
            CellCA = New TableCell
            CellCA.CssClass = "CellaBordataInferiore"
            CellCA.Attributes.Add("style", "padding-right:2px")
            CellCA.HorizontalAlign = HorizontalAlign.Right
            If Scaglione.Chiave > 0 Then
                CellCA.Text = ListinoDettagliato.ValoreFinaleReale.ToString("N" & NumeroDecimaliValori)
            End If
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)

            ' Exactly one of the green "respects list" and red "changed" labels is visible when a
            ' tier exists, chosen by RispettaListino. Both are hidden without a tier.
            ' CalcolaValoreRiga receives their ids to switch them on the client.
            RowCA = New TableRow
            CellCA = New TableCell
            CellCA.ColumnSpan = 3
            Dim LabelVerde As New Label
            LabelVerde.ID = "LabelVerde"
            LabelVerde.Text = Language("rispettalistino")
            LabelVerde.CssClass = "LabelGreen"
            CellCA.Controls.Add(LabelVerde)
            Dim LabelRosso As New Label
            LabelRosso.ID = "LabelRosso"
            LabelRosso.Text = Language("modificatorispettolistino")
            LabelRosso.CssClass = "LabelRed"
            CellCA.Controls.Add(LabelRosso)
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

            ' Stores the compliance result as "true"/"false". The client may rewrite it, and it is
            ' posted back as "rispettavalistino".
            Dim HiddenRispettavaListino As New System.Web.UI.HtmlControls.HtmlInputHidden
            HiddenRispettavaListino.ID = "HiddenRispettavaListino"
            If RispettaListino Then
                HiddenRispettavaListino.Value = "true"
            Else
                HiddenRispettavaListino.Value = "false"
            End If
            CellCA.Controls.Add(HiddenRispettavaListino)
            RowCA.Cells.Add(CellCA)
            TableCA.Rows.Add(RowCA)
            CellRiga.Controls.Add(TableCA)

            CellRiga.Width = Unit.Percentage(25)
            RowRiga.Cells.Add(CellRiga)
            TableRiga.Rows.Add(RowRiga)

            ' The mode for the invoice comes from ImpostaModalitaFattureProforma, which also
            ' receives the record lock.
            Dim ModalitaRiga As ModalitaScheda = Nothing
            Dim LockRecord As New RecordLock

            If Not If(Request("chiavefattura"), "") = "" Then
                ModalitaRiga = FunzioniFattureProforma.ImpostaModalitaFattureProforma(Request("chiavefattura"), LockRecord)
                ' With an invoice key, the confirm button is added only when the mode returned is
                ' Consultazione; it posts everything with confermato=true.
                If ModalitaRiga = ModalitaScheda.Consultazione Then
                    RowRiga = New TableRow
                    CellRiga = New TableCell
                    CellRiga.ColumnSpan = 2
                    CellRiga.HorizontalAlign = HorizontalAlign.Right
                    Dim ButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton
                    ButtonConferma.ID = "ButtonConferma"
                    ButtonConferma.Attributes.Add("class", "ButtonBlue")
                    ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & UrlParameters & "&confermato=true','" & ContainerScript & "','POST','windowrigafatturaproforma');")

                    If Language.ContainsKey("conferma") Then
                        ButtonConferma.Value = Language("conferma")
                    Else
                        ButtonConferma.Value = "conferma"
                    End If

                    CellRiga.Controls.Add(ButtonConferma)
                    RowRiga.Cells.Add(CellRiga)

                    TableRiga.Rows.Add(RowRiga)
                End If
            Else
                ' Without an invoice key the mode is requested for key 0. A confirm button is
                ' added only for the action "modificarigaintransito".
                ModalitaRiga = FunzioniFattureProforma.ImpostaModalitaFattureProforma(0, LockRecord)
                If (Request("azione") & "") = "modificarigaintransito" Then
                    RowRiga = New TableRow
                    CellRiga = New TableCell
                    CellRiga.ColumnSpan = 2
                    CellRiga.HorizontalAlign = HorizontalAlign.Right
                    Dim ButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton
                    ButtonConferma.ID = "ButtonConferma"
                    ButtonConferma.Attributes.Add("class", "ButtonBlue")
                    ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & UrlParameters & "&confermato=true','" & ContainerScript & "','POST','windowrigafatturaproforma');")

                    If Language.ContainsKey("conferma") Then
                        ButtonConferma.Value = Language("conferma")
                    Else
                        ButtonConferma.Value = "conferma"
                    End If

                    CellRiga.Controls.Add(ButtonConferma)
                    RowRiga.Cells.Add(CellRiga)

                    TableRiga.Rows.Add(RowRiga)
                End If
            End If


            ' The assembled table is attached only here, after every lookup and control has been
            ' built without error.
            Window.Controls.Add(TableRiga)

        Catch ex As Exception
            ' Exceptions are logged with the current user and not rethrown, so the caller gets no
            ' error signal and the window lacks the line table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
