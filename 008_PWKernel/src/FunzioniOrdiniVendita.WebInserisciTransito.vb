' Adds items to a web shopping cart, stored as in-transit sales order rows keyed by a session ID,
' inside the caller's ODBC connection and transaction. The first function takes one product or
' expense code and checks its minimum lot rules. It then either raises the quantity of the cart
' row already holding that code, repricing it on the summed quantity, or inserts a new row whose
' discount comes from the cart's coupon or from the price list bracket. The second function
' replaces a whole promotional campaign in the cart: it deletes the campaign's rows, then adds an
' optional description row, the promoted product row and one fully discounted row per free gadget.
' Both catch every exception, log it with the current user and report failure through the return
' value (-1 or False) instead of throwing.
Imports System.Data.Odbc
Imports PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale
Imports PWKernel.FunzioniListini
Imports PWKernel.FunzioniOrdiniVendita.RigaOrdineInTransito
Imports PWKernel.FunzioniOrdiniVendita.TestataOrdineInTransito
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniOrdiniVendita

#Region "Utility"
#End Region

#Region "Ciclo Attivo"
    ''' <summary>
    ''' Returns the key of the inserted or updated cart row, or -1 on any failure. Quantita is the
    ''' amount being added, not the new total. Errore is filled only for the minimum-lot rejections;
    ''' every other failure leaves it untouched and is visible only in the log.
    ''' </summary>
    Public Function Web_InserisciRigaOrdineInTransito_DaSessionID(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SessionID As String, ByVal CausaleVendita As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByRef Errore As String, ByVal ForzaCodListino As String, ByVal ChiaveListinoForzato As Integer) As Integer
        Try
            Dim _chiaveRiga As Integer = 0
            Dim objFunzioniListini As New FunzioniListini(Login)
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            ' The product lookup runs before TipoRiga is examined, so every row type, expense and
            ' gift rows included, needs CodiceProdotto to resolve to a product; an empty Codice is
            ' treated as not found.
            Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            If Trim(objProdotto.Codice) = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            ' The minimum applies to the quantity being added now, not to the cart total: with
            ' LottoMinimo 6, adding 4 is rejected even if the cart already holds 6.
            If objProdotto.LottoMinimo > 0 Then
                If objProdotto.LottoMinimo > Quantita Then
                    Errore = "lottominimo"
                    Throw New Exception("er_lottominimo")
                End If
            End If
            ' Multiples rule: with LottoMinimo 4, adding 10 gives 10 Mod 4 = 2 and is rejected,
            ' while adding 12 gives 0 and passes.
            If objProdotto.UtilizzaMultipliLottoMin Then
                If (Quantita Mod objProdotto.LottoMinimo) <> 0 Then
                    Errore = "lottominimo"
                    Throw New Exception("er_lottominimo")
                End If
            End If

            ' Finds the cart row for this session and code; a Chiave greater than zero means a row
            ' exists and will be updated rather than duplicated.
            Dim RigaCarrello As RigaOrdineInTransito = RecuperaRigaOrdineVenditaInTransito_DaSessionID(DBdata, DBdataTran, SessionID, CodiceProdotto, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, False)

            'Cerco di capire se esiste una riga nel carrello con il codice che voglio inserire: se esiste aggiorno quella, altrimenti la inserisco ex-novo:#052127:1
            If RigaCarrello.Chiave > 0 Then
                Dim _RigaCarrello As RigaOrdineInTransito = RigaCarrello
                'Trovata, modifico
                'Ricalcolo lo scaglione in base alla nuova quantità:
                Dim NuovoScaglione As FunzioniListini.Scaglione = objFunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, CodiceProdotto, Integer.Parse(Now.ToString("yyyyMMdd")), _RigaCarrello.Quantita + Quantita, Valuta, "CLIENTE", TelnoVan.TelnoVan.TipoOrdine.Vendita, "", "", "PRIVATO", "", "", "", False, ForzaCodListino, "", objProdotto.UnitaMisura, ChiaveListinoForzato)
                ' NuovoScaglione was fetched for the existing quantity plus the added one, so a
                ' row holding 5 that gets 3 more is priced at the 8-unit bracket. The date is
                ' today's as a yyyyMMdd integer, and the forced price list key is honoured. A
                ' non-positive key means no valid bracket and aborts.
                If NuovoScaglione.Chiave <= 0 Then Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo_" & CodiceProdotto)
                ' The key returned to the caller is the existing row's key, not a new one.
                _chiaveRiga = _RigaCarrello.Chiave
                'Controllo se a questa riga del carrello è associato un coupon
                If _RigaCarrello.Coupon = 0 Then

                    ' Without a coupon, the row takes the new bracket's price and all three of its
                    ' discounts. The store, commission and coupon arguments are passed as empty or
                    ' zero.
                    Dim PrezzoUnitarioNettoScontato As Decimal = objFunzioniListini.CalcolaPrezzoScontatoListino(NuovoScaglione.PrezzoUnitario, NuovoScaglione.Sconto1, NuovoScaglione.Sconto2, NuovoScaglione.Sconto3, 0, 0, 0, 0, 0, 0)

                    ' Product, delivery dates, unit of measure, VAT code, description and
                    ' promotion are carried over from the existing row. The summed quantity goes
                    ' into both quantity arguments, and the bracket price into both price
                    ' arguments.
                    If Not ModificaRigaOrdineVenditaInTransito(DBdata, DBdataTran, _chiaveRiga, _RigaCarrello.Prodotto, _RigaCarrello.DataConsegnaRichiesta, _RigaCarrello.DataConsegnaConfermata, _RigaCarrello.UnitaMisura, _RigaCarrello.Quantita + Quantita, NuovoScaglione.PrezzoUnitario, NuovoScaglione.Sconto1, NuovoScaglione.Sconto2, NuovoScaglione.Sconto3, 0, 0, 0,
                                               0, 0, 0, 0, _RigaCarrello.CodiceIva, "", 0, "", 0, "", 0, "", 0, 0, "", "", False, _RigaCarrello.DescrizioneProdotto, _RigaCarrello.Promozione, _RigaCarrello.UnitaMisura, _RigaCarrello.Quantita + Quantita, NuovoScaglione.PrezzoUnitario, ChiaveListinoForzato, PrezzoUnitarioNettoScontato) Then Throw New Exception("er_ModificaRigaOrdineVenditaInTransito")
                Else
                    'Trovo il prezzo netto unitario della riga:senza Sconto1 perchè c'è già uno sconto con il coupon, se cliccato altro diciamo che non lo somma:#026451:4
                    Dim PrezzoUnitarioNettoScontato As Decimal = objFunzioniListini.CalcolaPrezzoScontatoListino(NuovoScaglione.PrezzoUnitario, _RigaCarrello.Sconto1, 0, 0, 0, 0, 0, 0, 0, 0)
                    ' With a coupon, the row's own Sconto1 is kept as its only discount and the
                    ' bracket's discounts are dropped. Negozio, ProvvigioneNegozio and Coupon are
                    ' passed back unchanged, so the coupon link survives the update.
                    If Not ModificaRigaOrdineVenditaInTransito(DBdata, DBdataTran, _chiaveRiga, _RigaCarrello.Prodotto, _RigaCarrello.DataConsegnaRichiesta, _RigaCarrello.DataConsegnaConfermata, _RigaCarrello.UnitaMisura, _RigaCarrello.Quantita + Quantita, NuovoScaglione.PrezzoUnitario, _RigaCarrello.Sconto1, 0, 0, 0, 0, 0, 0,
                                           0, 0, 0, _RigaCarrello.CodiceIva, "", 0, "", 0, "", 0, _RigaCarrello.Negozio, _RigaCarrello.ProvvigioneNegozio, _RigaCarrello.Coupon, "", "", False, _RigaCarrello.DescrizioneProdotto, _RigaCarrello.Promozione, _RigaCarrello.UnitaMisura, _RigaCarrello.Quantita + Quantita, NuovoScaglione.PrezzoUnitario, ChiaveListinoForzato, PrezzoUnitarioNettoScontato) Then Throw New Exception("er_ModificaRigaOrdineVenditaInTransito")
                End If
            Else
                'Inserimento ex-novo
                'Se è attivo il raggruppamento coupon e quindi l'articolo selezionato appartiene ad un collezioni associata ad un coupon lo inserisco sulla stessa riga del carrello, senza mettermi a controllare se l'articolo è già stato inserito o meno:#059339:12 verificato almeno 2 volte
                Dim _listaTempRigheCarrello As ArrayList = RecuperaRigheOrdineVenditeInTransito_DaSessionID(DBdata, DBdataTran, SessionID, "")
                ' The coupon for a new row comes from the first cart row only. It stays 0 when the
                ' cart is empty or that first row has no coupon.
                Dim CodiceCouponDaApplicare As Integer = 0
                For Each _rigaTemp As RigaOrdineInTransito In _listaTempRigheCarrello
                    Dim _RigaCarrello As RigaOrdineInTransito = _rigaTemp
                    CodiceCouponDaApplicare = _RigaCarrello.Coupon
                    Exit For
                Next

                ' Cp is filled only when a coupon code was found, and it is read only in the
                ' branch below that tests the same condition.
                Dim Cp As FunzioniCoupon.Coupon
                If CodiceCouponDaApplicare <> 0 Then
                    Dim objFunzioniCoupon As New FunzioniCoupon(Login)
                    Cp = objFunzioniCoupon.RecuperaCoupon(CodiceCouponDaApplicare)
                End If

                ' This bracket is priced on the added quantity alone. It passes 0 as the forced
                ' price list key, unlike the update path, which passes ChiaveListinoForzato.
                Dim Scaglione As FunzioniListini.Scaglione = objFunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, CodiceProdotto, Integer.Parse(Now.ToString("yyyyMMdd")), Quantita, Valuta, "CLIENTE", TelnoVan.TelnoVan.TipoOrdine.Vendita, "", "", "PRIVATO", "", "", "", False, ForzaCodListino, "", objProdotto.UnitaMisura, 0)
                If Scaglione.Chiave <= 0 Then Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo_" & CodiceProdotto)
                Dim codProd As String = ""
                Dim CodSped As String = ""
                ' The VAT lookup takes the code as a product code for product rows and as an
                ' expense code for expense rows. Gift, gadget and service rows leave both empty.
                Select Case TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        codProd = CodiceProdotto
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa
                        CodSped = CodiceProdotto
                End Select
                ' AssoggettamentoIva is trimmed and stored on the new row; an empty result is not
                ' rejected here.
                Dim AssoggettamentoIvaRiga As FunzioniAnagrafiche.AssoggettamentoFiscale = objFunzioniListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, "", codProd, CodSped, 0, False, FunzioniAnagrafiche.TipoCausale.Vendita)
                Dim AssoggettamentoIva As String = Trim(AssoggettamentoIvaRiga.Codice)
                Dim strArticolo As String = ""
                Dim strDescASpesa As String = ""
                ' Chooses the article code and row description. Products keep the code and use the
                ' product's code as description. Expense rows must exist as expense items and take
                ' their description from there. Gift, gadget and service rows have no article and
                ' use the passed code text as the description.
                Select Case TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        strArticolo = CodiceProdotto
                        strDescASpesa = objProdotto.Codice
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa
                        strArticolo = CodiceProdotto
                        Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
                        Dim objVoceDiSpesa As FunzioniAnagrafiche.VoceDiSpesa = objFunzioniAnagrafiche.RecuperaVoceDiSpesa(DBdata, DBdataTran, CodiceProdotto)
                        ' An unknown expense code aborts, so an expense row is never inserted
                        ' without a description.
                        If objVoceDiSpesa.Codice = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & CodiceProdotto)
                        strDescASpesa = objVoceDiSpesa.Descrizione
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Gadget, TelnoVan.TelnoVan.TipoRigaCicloAttivo.PrestazioneServizio
                        strArticolo = ""
                        strDescASpesa = CodiceProdotto
                End Select

                ' With a coupon, its percentage is the only discount and replaces the bracket's
                ' three discounts. The coupon's element code, the value 3 and the coupon code are
                ' stored on the row, so later additions of the same code follow the coupon update
                ' path above.
                If CodiceCouponDaApplicare <> 0 Then
                    'Trovo il prezzo unitario netto scontato:
                    Dim PrezzoUnitarioNettoScontato As Decimal = CalcolaPrezzoScontatoRigaOrdine(Scaglione.PrezzoUnitario, Cp.Percentuale, 0, 0, 0, 0, 0, 0, 0, 0, False)
                    _chiaveRiga = InserisciRigaOrdineInTransito(DBdata, DBdataTran, FunzioniOrdiniVendita.Origine.Web, SessionID, "", CausaleVendita, "", "", _
                                                                Valuta, DataConsegnaRichiesta, 0, TipoProdotto, TipoRiga, strArticolo, "", Quantita, _
                                                                Scaglione.PrezzoUnitario, Cp.Percentuale, 0, 0, 0, 0, _
                                                                0, 0, 0, 0, 0, _
                                                                "", 0, "", False, _
                                                                AssoggettamentoIva, "", 0, "", 0, _
                                                                Cp.CodiceElemento, 3, 0, "", CodiceCouponDaApplicare, "", "", False, strDescASpesa, "", Quantita, Scaglione.PrezzoUnitario, 0, ChiaveListinoForzato, PrezzoUnitarioNettoScontato)
                Else
                    'Trovo il prezzo unitario netto scontato:
                    Dim PrezzoUnitarioNettoScontato As Decimal = CalcolaPrezzoScontatoRigaOrdine(Scaglione.PrezzoUnitario, Scaglione.Sconto1, Scaglione.Sconto2, Scaglione.Sconto3, 0, 0, 0, 0, 0, 0, False)

                    ' Without a coupon, the bracket's three discounts are applied and the
                    ' coupon-related arguments are left empty or zero.
                    _chiaveRiga = InserisciRigaOrdineInTransito(DBdata, DBdataTran, FunzioniOrdiniVendita.Origine.Web, SessionID, "", CausaleVendita, "", "", _
                                                        Valuta, DataConsegnaRichiesta, 0, TipoProdotto, TipoRiga, strArticolo, "", Quantita, _
                                                        Scaglione.PrezzoUnitario, Scaglione.Sconto1, Scaglione.Sconto2, Scaglione.Sconto3, 0, 0, _
                                                        0, 0, 0, 0, 0, _
                                                        "", 0, "", False, _
                                                        AssoggettamentoIva, "", 0, "", 0, _
                                                        "", 0, 0, "", 0, "", "", False, strDescASpesa, "", Quantita, Scaglione.PrezzoUnitario, 0, ChiaveListinoForzato, PrezzoUnitarioNettoScontato)
                End If

            End If
            ' Shared final check for both paths: a non-positive key from the update or insert is
            ' turned into an exception, so the caller only ever sees a positive key or -1.
            If _chiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOrdineInTransito_Dati")
            Return _chiaveRiga
        Catch ex As Exception
            ' Nothing is rolled back here; whatever was already written stays in DBdataTran, and
            ' the caller that owns the transaction decides whether to commit.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the campaign's rows were rebuilt, and False otherwise. Promozione is a
    ''' numeric campaign code in text form, converted with CInt and CDbl. Quantita is the number of
    ''' promotion packs, and it multiplies each detail and gadget quantity.
    ''' </summary>
    Public Function Web_InserisciPromozioneInTransito_DaSessionID(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceAzienda As String, ByVal SessionID As String, ByVal CausaleVendita As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal Promozione As String, ByVal Quantita As Decimal, ByVal CategoriaElemento As String, ByVal ForzaCodListino As String, ByVal ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Boolean
        Try
            Dim _chiaveRiga As Integer = 0
            Dim objFunzioniListini As New FunzioniListini(Login)
            Dim objFunzioniCampagnePromo As New FunzioniCampagnePromozionali(Login)
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)

            ' The campaign header is read only for InsDescPromo and Descrizione, which decide
            ' whether a description row is added.
            Dim Campagna As FunzioniCampagnePromozionali.CampagnaPromozionale = objFunzioniCampagnePromo.RecuperaCampagnaPromozionale(DBdata, DBdataTran, CInt(Promozione), False)

            Dim SCaglione As Decimal = 0
            Dim CodiceProdotto As String = ""
            ' Selects the first detail aimed at CLIENTE whose categories contain PRIVATO. If no
            ' detail matches, the empty DettaglioCampagna created below keeps its default values.
            Dim ListaDettagli As ArrayList = objFunzioniCampagnePromo.RecuperaDettagliCampagna(DBdata, DBdataTran, CInt(Promozione), False)
            If Not (ListaDettagli Is Nothing) Then
                Dim DettaglioCampagna As FunzioniCampagnePromozionali.DettaglioCampagna = New FunzioniCampagnePromozionali.DettaglioCampagna
                For Each _dettaglio As FunzioniCampagnePromozionali.DettaglioCampagna In ListaDettagli


                    Dim Dettaglio As FunzioniCampagnePromozionali.DettaglioCampagna = _dettaglio
                    If Dettaglio.TipoEntita = "CLIENTE" AndAlso Dettaglio.CategorieElemento.Contains("PRIVATO") Then
                        DettaglioCampagna = Dettaglio
                        Exit For
                    End If
                Next

                SCaglione = DettaglioCampagna.QuantitaScaglione
                ' This product code is used for the cart lookup just below and for the VAT lookup
                ' of the promoted row.
                CodiceProdotto = DettaglioCampagna.CodiceProdotto
            End If

            Dim RigaCarrello As New FunzioniOrdiniVendita.RigaOrdineInTransito
            'Eliminazione della promo già presente nella SessionID-Cliente:
            RigaCarrello = RecuperaRigaOrdineVenditaInTransito_DaSessionID(DBdata, DBdataTran, SessionID, CodiceProdotto, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, True)

            ' Every cart row in the session tagged with this campaign number is deleted before
            ' anything is inserted. Adding the same promotion again therefore replaces its rows
            ' instead of stacking them, and the new rows are not caught by this deletion.
            For Each _riga As FunzioniOrdiniVendita.RigaOrdineInTransito In RecuperaRigheOrdineVenditeInTransito_DaSessionID(DBdata, DBdataTran, SessionID, "")
                Dim Riga As FunzioniOrdiniVendita.RigaOrdineInTransito = _riga

                If Riga.Promozione = CDbl(Promozione) Then
                    If Not EliminaRigaOrdineVenditaInTransito(DBdata, DBdataTran, Riga) Then Throw New Exception("er_eliminapromozione")
                End If
            Next

            ' Repeats the same detail selection, because the variable chosen earlier is scoped to
            ' the first block.
            If Not (ListaDettagli Is Nothing) Then
                Dim DettaglioCampagna As FunzioniCampagnePromozionali.DettaglioCampagna = New FunzioniCampagnePromozionali.DettaglioCampagna
                For Each _dettaglio As FunzioniCampagnePromozionali.DettaglioCampagna In ListaDettagli


                    Dim Dettaglio As FunzioniCampagnePromozionali.DettaglioCampagna = _dettaglio
                    If Dettaglio.TipoEntita = "CLIENTE" AndAlso Dettaglio.CategorieElemento.Contains("PRIVATO") Then
                        DettaglioCampagna = Dettaglio
                        Exit For
                    End If
                Next

                ' A description row is added only when the campaign asks for it and has a
                ' description. It needs the company parameter UMNUMERICA to be non-blank as its
                ' unit of measure; otherwise the call fails after the deletions above have already
                ' run in the transaction.
                If Campagna.InsDescPromo AndAlso Campagna.Descrizione <> "" Then
                    Dim umvalida As String = ""
                    If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali("UMNUMERICA") & "").trim() <> "" Then
                        umvalida = CStr(Login.ParametriAziendali("UMNUMERICA"))
                    Else
                        Throw New Exception("er_UMNUMERICA")
                    End If
                    ' The description row is a service-type row with no article and a zero price.
                    ' It has Quantita as quantity and is tagged with the campaign number, so the
                    ' deletion loop removes it next time. It stores the caller's ChiaveListino and
                    ' PrezzoNettoListino.
                    If InserisciRigaOrdineInTransito_Dati(DBdata, DBdataTran, Origine.Web, SessionID, "", CausaleVendita, "", "", _
                    Valuta, DataConsegnaRichiesta, 0, "", TipoRigaCicloAttivo.PrestazioneServizio, "", umvalida, Quantita, 0, _
                    0, 0, 0, 0, 0, _
                    0, 0, 0, 0, 0, _
                    "", 0, 0, 0, "", "", _
                    0, "", 0, "", 0, _
                    CInt(Promozione), "", 0, "", "", False, Campagna.Descrizione, umvalida, Quantita, 0, 0, ChiaveListino, PrezzoNettoListino) <= 0 Then Throw New Exception("er_InserisciRigaOrdineInTransito")
                End If


                ' VAT is looked up for the promoted product with the last flag False. The gadget
                ' lookups below pass True instead.
                Dim DescAliquotaIva As FunzioniAnagrafiche.AssoggettamentoFiscale = objFunzioniListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, "", CodiceProdotto, "", 0, False, FunzioniAnagrafiche.TipoCausale.Vendita)
                Dim Iva1 As String = Trim(DescAliquotaIva.Codice)

                Dim Prodotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, DettaglioCampagna.CodiceProdotto, False, False)
                If Trim(Prodotto.Codice) = "" Then Throw New Exception("er_PrelevaProdotto_" & DettaglioCampagna.CodiceProdotto)
                Dim ScaglioneListino As New FunzioniListini.Scaglione
                ' The promoted product is priced at the bracket for a quantity of 1, in the
                ' company currency rather than the Valuta argument, for the caller's
                ' CategoriaElemento. If the code is empty, the bracket stays empty and all prices
                ' below stay zero.
                If DettaglioCampagna.CodiceProdotto <> "" Then ScaglioneListino = objFunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, DettaglioCampagna.CodiceProdotto, Integer.Parse(Now.ToString("yyyyMMdd")), 1, Login.ValutaAzienda, "CLIENTE", TelnoVan.TelnoVan.TipoOrdine.Vendita, "", "", CategoriaElemento, "", "", "", False, ForzaCodListino, "", Prodotto.UnitaMisura, ChiaveListino)

                Dim objListinoDettagliato As FunzioniListini.ListinoDettagliato = objFunzioniListini.CalcolaListinoDettagliato(ScaglioneListino)

                Dim PrezzoListinoCliente As Decimal = 0
                Dim Sconto1ListinoCliente As Decimal = 0
                Dim Sconto2ListinoCliente As Decimal = 0
                Dim Sconto3ListinoCliente As Decimal = 0
                Dim Sconto4ListinoCliente As Decimal = 0
                Dim Sconto5ListinoCliente As Decimal = 0
                Dim Sconto6ListinoCliente As Decimal = 0
                Dim Sconto7ListinoCliente As Decimal = 0
                Dim Sconto8ListinoCliente As Decimal = 0
                Dim Sconto9ListinoCliente As Decimal = 0
                Dim ScontoNCListinoCliente As Decimal = 0

                ' Price and discounts are copied from the detailed list only when a bracket was
                ' found; otherwise they remain zero.
                If ScaglioneListino.Chiave > 0 Then
                    PrezzoListinoCliente = objListinoDettagliato.Prezzo
                    Sconto1ListinoCliente = objListinoDettagliato.Sconto1
                    Sconto2ListinoCliente = objListinoDettagliato.Sconto2
                    Sconto3ListinoCliente = objListinoDettagliato.Sconto3
                    Sconto4ListinoCliente = objListinoDettagliato.Sconto4
                    Sconto5ListinoCliente = objListinoDettagliato.Sconto5
                    Sconto6ListinoCliente = objListinoDettagliato.Sconto6
                    Sconto7ListinoCliente = objListinoDettagliato.Sconto7
                    Sconto8ListinoCliente = objListinoDettagliato.Sconto8
                    Sconto9ListinoCliente = objListinoDettagliato.Sconto9
                    ScontoNCListinoCliente = objListinoDettagliato.ScontoNC
                End If

                Dim Iva1Promo As String = ""
                Dim Iva2Promo As Decimal = 0
                Dim UMPromo As String = ""
                Dim PrezzoNettoPromo As Decimal = 0
                Dim CodiceGadgetOmaggio As String = ""
                Dim QuantitaPromoCliente As Decimal = 0

                ' Computes the promotion values for the chosen detail from the list price and the
                ' nine discounts. A False result aborts the call and puts the detail key in the
                ' message.
                If Not objFunzioniCampagnePromo.CalcolaValoriDettaglioPromozione(PrezzoListinoCliente, Sconto1ListinoCliente, Sconto2ListinoCliente, Sconto3ListinoCliente, Sconto4ListinoCliente, Sconto5ListinoCliente, Sconto6ListinoCliente, Sconto7ListinoCliente, Sconto8ListinoCliente, Sconto9ListinoCliente, PrezzoNettoPromo, Iva2Promo, QuantitaPromoCliente, DettaglioCampagna) Then Throw New Exception("er_CalcolaValoriDettaglioPromozione_" & DettaglioCampagna.Chiave)

                ' The product row quantity is the detail's QuantitaScaglione times Quantita, so a
                ' 3-unit bracket with 2 packs gives 6. The list price and its ten discounts go on
                ' the row, and ValoreFinaleReale becomes the net price.
                If InserisciRigaOrdineInTransito_Dati(DBdata, DBdataTran, Origine.Web, SessionID, "", CausaleVendita, "", "", _
                  Valuta, DataConsegnaRichiesta, 0, "", TipoRigaCicloAttivo.Prodotto, DettaglioCampagna.CodiceProdotto, Prodotto.UnitaMisura, _
                  DettaglioCampagna.QuantitaScaglione * Quantita, PrezzoListinoCliente, Sconto1ListinoCliente, Sconto2ListinoCliente, Sconto3ListinoCliente, Sconto4ListinoCliente, Sconto5ListinoCliente, _
                  Sconto6ListinoCliente, Sconto7ListinoCliente, Sconto8ListinoCliente, Sconto9ListinoCliente, ScontoNCListinoCliente, _
                  "", 0, 0, 0, Iva1, _
                  "", 0, "", 0, "", 0, _
                  CInt(Promozione), "", 0, "", "", False, Prodotto.Descrizione, Prodotto.UnitaMisura, _
                  DettaglioCampagna.QuantitaScaglione * Quantita, PrezzoListinoCliente, 0, ChiaveListino, objListinoDettagliato.ValoreFinaleReale) <= 0 Then Throw New Exception("er_InserisciRigaOrdineInTransito_Dati")

                'Inserimento dell'omaggio:
                For Each _gadget As FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna In DettaglioCampagna.ListaGadgetInOmaggio
                    ' Each free gadget becomes its own product row tagged with the campaign
                    ' number, priced from its own bracket for a quantity of 1 at the fixed PRIVATO
                    ' category.
                    Dim Gadget As FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna = _gadget
                    DescAliquotaIva = objFunzioniListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, "", Gadget.CodiceProdotto, "", 0, True, FunzioniAnagrafiche.TipoCausale.Vendita)
                    Iva1 = Trim(DescAliquotaIva.Codice)
                    Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, Gadget.CodiceProdotto, False, False)
                    If Trim(Prodotto.Codice) = "" Then Throw New Exception("er_PrelevaProdotto_" & Gadget.CodiceProdotto)
                    ScaglioneListino = New FunzioniListini.Scaglione
                    If Gadget.CodiceProdotto <> "" Then ScaglioneListino = objFunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, Gadget.CodiceProdotto, Integer.Parse(Now.ToString("yyyyMMdd")), 1, Login.ValutaAzienda, "CLIENTE", TelnoVan.TelnoVan.TipoOrdine.Vendita, "", "", "PRIVATO", "", "", "", False, ForzaCodListino, "", Prodotto.UnitaMisura, ChiaveListino)
                    ' The list price is kept for display and drops to 0 when no bracket exists.
                    ' Setting Sconto1 to 100 makes the row free.
                    PrezzoListinoCliente = If(ScaglioneListino.Chiave > 0, ScaglioneListino.PrezzoUnitario, 0)
                    Sconto1ListinoCliente = 100
                    ' The other discounts are reset because these variables still hold the
                    ' promoted product's values from the row inserted above.
                    Sconto2ListinoCliente = 0
                    Sconto3ListinoCliente = 0
                    Sconto4ListinoCliente = 0
                    Sconto5ListinoCliente = 0
                    Sconto6ListinoCliente = 0
                    Sconto7ListinoCliente = 0
                    Sconto8ListinoCliente = 0
                    Sconto9ListinoCliente = 0
                    ScontoNCListinoCliente = 0
                    Iva1Promo = ""
                    Iva2Promo = 0
                    UMPromo = ""
                    PrezzoNettoPromo = 0
                    CodiceGadgetOmaggio = ""
                    ' The gadget quantity is Gadget.Quantita times Quantita, so 1 gadget per pack
                    ' with 2 packs gives 2. The net price is passed as 0.
                    If InserisciRigaOrdineInTransito_Dati(DBdata, DBdataTran, Origine.Web, SessionID, "", CausaleVendita, "", "", _
                             Valuta, DataConsegnaRichiesta, 0, "", TipoRigaCicloAttivo.Prodotto, Gadget.CodiceProdotto, Prodotto.UnitaMisura, _
                             Gadget.Quantita * Quantita, PrezzoListinoCliente, Sconto1ListinoCliente, Sconto2ListinoCliente, Sconto3ListinoCliente, Sconto4ListinoCliente, Sconto5ListinoCliente, _
                             Sconto6ListinoCliente, Sconto7ListinoCliente, Sconto8ListinoCliente, Sconto9ListinoCliente, ScontoNCListinoCliente, _
                             "", 0, 0, 0, DescAliquotaIva.Codice, _
                             "", 0, "", 0, "", 0, _
                             CInt(Promozione), "", 0, "", "", False, Prodotto.Descrizione, Prodotto.UnitaMisura, _
                             Gadget.Quantita * Quantita, PrezzoListinoCliente, 0, ChiaveListino, 0) <= 0 Then Throw New Exception("er_InserisciRigaOrdineInTransito_Dati")
                Next
            End If
            ' True means the deletions and every insert succeeded within the caller's transaction.
            Return True
        Catch ex As Exception
            ' Rows already deleted or inserted before the failure stay in DBdataTran; committing
            ' or rolling back is left to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
