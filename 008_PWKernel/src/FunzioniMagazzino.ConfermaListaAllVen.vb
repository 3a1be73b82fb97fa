' Confirms a warehouse movement list that picks goods for a sales preparation (allestimento) and
' brings the preparation in line with what was actually completed. When the list carries origin
' keys, the existing preparation rows are redistributed, resized, deleted or added from the list
' rows, and their picks are rebuilt from the list's grouped picks. When there are no origin keys
' and the warehouse parameter allows it, a new sales order is built from the list rows, a
' preparation is generated from that order and the list and its rows are relinked to it. Every
' failed step throws an "er_" coded message that the final Catch logs, turning the result into
' False. The method itself never commits or rolls back DBdataTran.
Imports TelnoVan

Partial Public Class FunzioniMagazzino


    ''' <summary>
    ''' Writes go through DBdata inside DBdataTran, while several lookups (element master, product,
    ''' VAT, quality parameters) read through dbDataRead. ListaRighe is used only in the origin-keys
    ''' branch; the creation branch re-reads the list rows from the database.
    ''' </summary>
    Public Function ConfermaListaMovimentazione_AllVen(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                            ByVal ObjLista As ListaMovimentazione, ByVal ListaRighe As ArrayList) As Boolean
        Try

            ' Warehouse parameters read once and reused by both branches. Each flag key is tested
            ' with ContainsKey before Boolean.Parse, so a missing key counts as False, but text
            ' that is not a boolean makes Parse throw and the method returns False.
            Dim ParGestioneMagazzino As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            ' If(..., "") treats a Nothing ChiaviOrigine as empty, so a list without origin keys
            ' falls through to the creation branch.
            If If(ObjLista.ChiaviOrigine, "").Trim <> "" Then
                'Comportamento per gli allestimenti
                Dim ObjFuncProd As New FunzioniProdotti(Login)
                Dim ObjFuncOV As New FunzioniOrdiniVendita(Login)
                Dim ObjFuncList As New FunzioniListini(Login)
                Dim ObjFuncAV As New FunzioniAllestimentiVendita(Login)
                Dim ObjFuncElem As New FunzioniElementi(Login)
                Dim ObjFuncCQ As New FunzioniControlloQualita(Login)

                ' Keyed by product code, one entry per product, holding "list quantity;quantity
                ' kept on the preparation row" as text. Only the first change seen for a product
                ' is stored, because later additions are skipped by ContainsKey.
                Dim HashProdottiParzialiDaNotificare As New Hashtable

                ' The header is read inside the same transaction as the later writes, so it sees
                ' rows changed earlier in the same transaction.
                Dim ObjTestataAllestimento As FunzioniAllestimentiVendita.TestataAllestimentoVendita = ObjFuncAV.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ObjLista.ChiaviOrigine)
                If ObjTestataAllestimento.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ObjLista.ChiaviOrigine)
                End If
                ' Working set of preparation rows keyed by row key. Rows are removed as list rows
                ' claim them, and whatever is left at the end is deleted as no longer matched by
                ' the list.
                Dim HashRigheAV As Hashtable = ObjFuncAV.RecuperaHashRigheAllestimentoVendita(DBdata, DBdataTran, ObjLista.ChiaviOrigine)
                If HashRigheAV Is Nothing Then
                    Throw New Exception("er_RecuperaHashRigheAllestimentoVendita_" & ObjLista.ChiaviOrigine)
                End If
                ' Shallow snapshot taken before any removal, so the order-header lookup further
                ' down can still find a preparation row after HashRigheAV has been emptied.
                Dim HashRigheAVIniziali As Hashtable = CType(HashRigheAV.Clone(), Hashtable)

                'elimino eventuali prelievi
                Dim ChiaveRigaAV As DictionaryEntry
                Dim ObjRigaAV As FunzioniAllestimentiVendita.RigaAllestimento
                ' All existing picks on every preparation row are deleted first. The picks are
                ' recreated further down from the list's own picks, so the preparation ends with
                ' exactly what the list picked.
                For Each ChiaveRigaAV In HashRigheAV
                    ObjRigaAV = CType(HashRigheAV(ChiaveRigaAV.Key), FunzioniAllestimentiVendita.RigaAllestimento)

                    Dim ListaPrelievi As ArrayList = ObjFuncCQ.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaAllestimento, ObjRigaAV.Chiave, ObjRigaAV.Magazzino)
                    For Each _Prelievo As FunzioniControlloQualita.Prelievo In ListaPrelievi

                        If Not ObjFuncCQ.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, _Prelievo.Chiave, True) Then
                            Throw New Exception("er_EliminaPrelievo_" & _Prelievo.Chiave)
                        End If

                    Next

                Next

                ' Customer master of the preparation holder. It supplies the price-list data and
                ' is the fallback billing customer when the header has none.
                Dim ObjAnagraficaElementi As FunzioniElementi.AnagraficaElementi = ObjFuncElem.PrelevaAnagraficaElementiDipendenti(dbDataRead, ObjTestataAllestimento.Intestatario, TipologiaElemento.ClientiEntita)
                If Boolean.Equals(ObjAnagraficaElementi.Codice Is Nothing OrElse ObjAnagraficaElementi.Codice.Trim = "", True) Then
                    Throw New Exception("er_PrelevaAnagraficaElementiDipendenti_" & ObjTestataAllestimento.Intestatario)
                End If
                Dim CodiceClienteFatturazione As String = ObjTestataAllestimento.ClienteFatturazione
                If CodiceClienteFatturazione = "" Then CodiceClienteFatturazione = ObjAnagraficaElementi.Codice
                Dim CodiceListinoEntita As String = ""
                ' The entity price list is used only when the financial attributes exist (Codice >
                ' 0) and name a non-blank sales price list; otherwise it stays "" and the bracket
                ' lookup gets no specific list.
                If ObjAnagraficaElementi.AttributiFinanziari.Codice > 0 AndAlso ObjAnagraficaElementi.AttributiFinanziari.ListinoVendita IsNot Nothing AndAlso ObjAnagraficaElementi.AttributiFinanziari.ListinoVendita.Trim <> "" Then
                    CodiceListinoEntita = ObjAnagraficaElementi.AttributiFinanziari.ListinoVendita
                End If
                Dim Continua As Boolean = True
                ' Each list row either redistributes its completed quantity over the preparation
                ' rows it came from (comma-separated keys in ListaChiaviRigheOrigine), or, with no
                ' origin rows, adds a new preparation row and optionally a new order row.
                ' ChiaviRigheAV then collects the surviving preparation row keys for pick
                ' matching.
                For Each ObjRiga As RigaListaMovimentazione In ListaRighe
                    Dim QuantitaComplessiva_Rigalistax As Decimal = 0
                    Dim ChiaviRigheAV As String = ""
                    If ObjRiga.ListaChiaviRigheOrigine IsNot Nothing AndAlso ObjRiga.ListaChiaviRigheOrigine.Trim <> "" Then
                        'cerco le righe
                        Dim HashRigheAV_Sort As New Dictionary(Of Integer, Integer)
                        For Each ChiaveRigaAVTmp As String In ObjRiga.ListaChiaviRigheOrigine.Trim.Split(",")
                            ' Each listed key must be present in the working set. A key listed
                            ' twice makes Dictionary.Add throw, which makes the whole method
                            ' return False.
                            ObjRigaAV = HashRigheAV(CInt(ChiaveRigaAVTmp))
                            HashRigheAV_Sort.Add(ObjRigaAV.Chiave, ObjRigaAV.DataConsegnaRichiesta)
                        Next
                        ' Rows are ordered by ascending DataConsegnaRichiesta, so the earliest
                        ' requested rows are filled first. This relies on the rebuilt dictionary
                        ' being enumerated in insertion order.
                        HashRigheAV_Sort = (From _Pair In HashRigheAV_Sort.OrderBy(Function(pair) pair.Value) Select _Pair).ToDictionary(Function(p) p.Key, Function(p) p.Value)
                        ' Completed quantity still to hand out across this list row's preparation
                        ' rows.
                        Dim QuantitaRestante As Decimal = ObjRiga.QuantitaCompletata
                        'ciclo le righe di allestimento
                        Dim index As Integer = 0
                        For Each ObjChiaveRigaAV As KeyValuePair(Of Integer, Integer) In HashRigheAV_Sort
                            index += 1
                            ObjRigaAV = CType(HashRigheAV(ObjChiaveRigaAV.Key), FunzioniAllestimentiVendita.RigaAllestimento)
                            QuantitaComplessiva_Rigalistax = ObjRigaAV.Quantita
                            ' Removing the row marks it as claimed, so the clean-up loop after the
                            ' list rows will not delete it.
                            HashRigheAV.Remove(ObjRigaAV.Chiave)

                            Dim QtaRigaAV As Decimal = 0
                            If QuantitaRestante > 0 Then
                                ' The last origin row takes everything still remaining, even
                                ' beyond its own quantity; earlier rows take at most their own
                                ' quantity. Example: rows of 5 and 4 with 7 completed get 5 and 2,
                                ' with 12 completed get 5 and 7, with 3 completed get 3 and 0.
                                If index = ObjRiga.ListaChiaviRigheOrigine.Split(",").Count Then
                                    QtaRigaAV = QuantitaRestante
                                Else
                                    If ObjRigaAV.Quantita < QuantitaRestante Then
                                        QtaRigaAV = ObjRigaAV.Quantita
                                    Else
                                        QtaRigaAV = QuantitaRestante
                                    End If
                                End If
                                QuantitaRestante = QuantitaRestante - QtaRigaAV
                            End If

                            ' A row that receives nothing is deleted and the product is flagged
                            ' for the partial notification with kept quantity 0.
                            If QtaRigaAV = 0 Then
                                'elimino la riga allestimento
                                If Not ObjFuncAV.EliminaRigaAllestimento(dbDataRead, DBdata, DBdataTran, ObjRigaAV.Chiave, False, True) Then
                                    Throw New Exception("er_EliminaRigaAllestimento_" & ObjRigaAV.Chiave)
                                End If
                                If Not HashProdottiParzialiDaNotificare.ContainsKey(ObjRiga.CodiceProdotto) Then
                                    HashProdottiParzialiDaNotificare.Add(ObjRiga.CodiceProdotto, ObjRiga.Quantita & ";" & 0)
                                End If
                            Else
                                If QtaRigaAV <> ObjRigaAV.Quantita Then
                                    'devo modificare la quantita
                                    Dim PesoNettoComplessivo As Decimal = QtaRigaAV
                                    ' Boolean.Parse runs only after the key is found non-blank,
                                    ' but it still throws on text that is not a boolean.
                                    If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then
                                        Dim _UMProdotto As FunzioniProdotti.UMProdotto = ObjFuncProd.RecuperaUMProdottoDaProdUM(DBdata, DBdataTran, ObjRigaAV.Prodotto, ObjRigaAV.UMVendita, True)
                                        If _UMProdotto.UM Is Nothing OrElse _UMProdotto.UM.Trim = "" Then
                                            Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & ObjRigaAV.Prodotto & "_" & ObjRigaAV.UMVendita)
                                        End If
                                        ' Converts the quantity with the product's value for the
                                        ' row's sales unit. Example: 3 units at 2.5 each gives
                                        ' 7.5.
                                        PesoNettoComplessivo = PesoNettoComplessivo * _UMProdotto.Valore
                                        ' When the row sells in KG but is stocked in another unit,
                                        ' the weight comes from the list row's picks instead,
                                        ' shared out in proportion to the quantity kept. Example:
                                        ' picks weighing 14 kg for 7 completed and a row keeping 5
                                        ' give 14 × 5 / 7 = 10 kg.
                                        If ObjRigaAV.UMVendita = "KG" AndAlso ObjRigaAV.UMVendita <> ObjRigaAV.UnitaMisura Then
                                            PesoNettoComplessivo = CalcolaPesoPrelievi(DBdata, DBdataTran, ObjRiga.Chiave)
                                            ' A negative result from CalcolaPesoPrelievi is
                                            ' treated as a failure signal.
                                            If PesoNettoComplessivo < 0 Then Throw New Exception("er_calcolapesiprelievi_" & ObjRigaAV.Chiave)
                                            ' Divides by the list row's completed quantity, which
                                            ' is above zero here because this row received a
                                            ' positive share.
                                            PesoNettoComplessivo = (QtaRigaAV * PesoNettoComplessivo) / ObjRiga.QuantitaCompletata
                                        End If
                                    End If
                                    ' Price and selling price are passed back unchanged, so only
                                    ' the quantity and weight of the row change.
                                    If Not ObjFuncAV.ModificaQuantitaRigaAllestimento(DBdata, DBdataTran, ObjRigaAV.Chiave, QtaRigaAV, False, True, PesoNettoComplessivo, ObjRigaAV.Prezzo, ObjRigaAV.PrezzoVendita) Then
                                        Throw New Exception("er_ModificaQuantitaRigaAllestimento_" & ObjChiaveRigaAV.Key)
                                    End If
                                    ' Flags the product for notification with the list quantity
                                    ' and the reduced preparation quantity.
                                    If Not HashProdottiParzialiDaNotificare.ContainsKey(ObjRiga.CodiceProdotto) Then
                                        HashProdottiParzialiDaNotificare.Add(ObjRiga.CodiceProdotto, ObjRiga.Quantita & ";" & QtaRigaAV)
                                    End If
                                    ' Resized rows stay in the key list so they receive picks
                                    ' afterwards.
                                    ChiaviRigheAV = ChiaviRigheAV & ObjRigaAV.Chiave & ","
                                Else
                                    'lascio inalterata la quantita del allestimento
                                    ChiaviRigheAV = ChiaviRigheAV & ObjRigaAV.Chiave & ","
                                    ' Even when the quantity is unchanged, a KG row stocked in
                                    ' another unit gets its net weight recomputed from the picks
                                    ' and saved, and the product is flagged for notification.
                                    If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then
                                        If ObjRigaAV.UMVendita = "KG" AndAlso ObjRigaAV.UMVendita <> ObjRigaAV.UnitaMisura Then
                                            Dim NuovoPesoNettoComplessivo As Decimal = CalcolaPesoPrelievi(DBdata, DBdataTran, ObjRiga.Chiave)
                                            If NuovoPesoNettoComplessivo < 0 Then Throw New Exception("er_calcolapesiprelievi_" & ObjRigaAV.Chiave)

                                            ' Same proportional split as above: QtaRigaAV × picked
                                            ' weight / completed quantity.
                                            NuovoPesoNettoComplessivo = (QtaRigaAV * NuovoPesoNettoComplessivo) / ObjRiga.QuantitaCompletata
                                            If Not ObjFuncAV.ModificaQuantitaRigaAllestimento(DBdata, DBdataTran, ObjRigaAV.Chiave, QtaRigaAV, False, True, NuovoPesoNettoComplessivo, ObjRigaAV.Prezzo, ObjRigaAV.PrezzoVendita) Then
                                                Throw New Exception("er_ModificaQuantitaRigaAllestimento_" & ObjChiaveRigaAV.Key)
                                            End If
                                            If Not HashProdottiParzialiDaNotificare.ContainsKey(ObjRiga.CodiceProdotto) Then
                                                HashProdottiParzialiDaNotificare.Add(ObjRiga.CodiceProdotto, ObjRiga.Quantita & ";" & QtaRigaAV)
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        Next

                        ' A list row with nothing completed is removed once its preparation rows
                        ' have all been deleted above, since each of them received 0.
                        If ObjRiga.QuantitaCompletata = 0 Then
                            'Elimino la riga dalla lista
                            If Not EliminaRigaListaMovimentazione(DBdata, DBdataTran, ObjRiga.Chiave) Then
                                Throw New Exception("er_EliminaRigaListaMovimentazione_" & ObjRiga.Chiave)
                            End If
                        End If

                    Else
                        'devo creare una riga ordine e una riga alestimento
                        Dim _Prodotto As FunzioniProdotti.Prodotto = ObjFuncProd.PrelevaProdotto(dbDataRead, ObjRiga.CodiceProdotto, False, False)
                        If Boolean.Equals(_Prodotto.Codice Is Nothing OrElse _Prodotto.Codice.Trim = "", True) Then
                            Throw New Exception("er_PrelevaProdotto_" & ObjRiga.CodiceProdotto)
                        End If

                        Dim QuantitaOrdine As Decimal = ObjRiga.QuantitaCompletata


                        'Recupero l'assoggettamento iva 
                        Dim ObjAssoggettamentoFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
                        Dim CodiceValuta As String = ""

                        ' VAT treatment is computed for the billing customer and the product as a
                        ' sale. Its code is trimmed and passed on the new preparation row.
                        ObjAssoggettamentoFiscale = ObjFuncList.RecuperaAssoggettamentoIva(dbDataRead, CodiceClienteFatturazione,
                                                                                                        _Prodotto.Codice, "", 0, False, FunzioniAnagrafiche.TipoCausale.Vendita)
                        CodiceValuta = ObjTestataAllestimento.Valuta

                        'Recupero listino
                        Dim ObjScaglione As New FunzioniListini.Scaglione
                        If _Prodotto.Codice Is Nothing OrElse _Prodotto.Codice = "" Then
                        Else
                            ' The price bracket is chosen by the preparation date, the ordered
                            ' quantity, the header currency, the holder's customer data, the
                            ' entity price list, the destination warehouse and the product unit.
                            ObjScaglione = ObjFuncList.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, _Prodotto.Codice,
                                                                                    ObjTestataAllestimento.DataAllestimento, QuantitaOrdine,
                                                                                    CodiceValuta, ObjAnagraficaElementi.Tipo, FunzioniOrdiniVendita.TipoRegistrazione.Ordine,
                                                                                    ObjAnagraficaElementi.Codice, ObjAnagraficaElementi.ClienteFatturazione,
                                                                                    ObjAnagraficaElementi.CategoriaAppartenenza, ObjAnagraficaElementi.Consorzio,
                                                                                    ObjAnagraficaElementi.Associazione, "", False, CodiceListinoEntita, ObjRiga.MagazzinoDestinazione, _Prodotto.UnitaMisura)

                        End If

                        Dim objListino As New FunzioniListini.ListinoDettagliato
                        ' Without a bracket (Chiave not above zero) the price and all discounts
                        ' below stay 0.
                        If ObjScaglione.Chiave > 0 Then
                            objListino = ObjFuncList.CalcolaListinoDettagliato(ObjScaglione)
                        End If

                        Dim prezzoOrdine As Double = 0.0
                        If ObjScaglione.Chiave > 0 Then
                            prezzoOrdine = Convert.ToDouble(objListino.Prezzo)
                        End If

                        Dim sc1 As Double = 0.0
                        Dim sc2 As Double = 0.0
                        Dim sc3 As Double = 0.0
                        Dim sc4 As Decimal = 0.0
                        Dim sc5 As Decimal = 0.0
                        Dim sc6 As Decimal = 0.0
                        Dim sc7 As Decimal = 0.0
                        Dim sc8 As Decimal = 0.0
                        Dim sc9 As Decimal = 0.0
                        Dim scNc As Decimal = 0.0

                        If ObjScaglione.Chiave > 0 Then
                            sc1 = Convert.ToDouble(objListino.Sconto1)
                            sc2 = Convert.ToDouble(objListino.Sconto2)
                            sc3 = Convert.ToDouble(objListino.Sconto3)
                            sc4 = CType(objListino.Sconto4, Decimal)
                            sc5 = CType(objListino.Sconto5, Decimal)
                            sc6 = CType(objListino.Sconto6, Decimal)
                            sc7 = CType(objListino.Sconto7, Decimal)
                            sc8 = CType(objListino.Sconto8, Decimal)
                            sc9 = CType(objListino.Sconto9, Decimal)
                            scNc = CType(objListino.ScontoNC, Decimal)
                        End If

                        Dim ObjTestataOrdineVendita As New FunzioniOrdiniVendita.TestataOrdineVendita
                        Dim ChiaveRigaOV As Integer = 0

                        ' Only with ALLVEN_RIPORTANUOVERIGHEINORDINE set is an order row created.
                        ' Otherwise ChiaveRigaOV stays 0 and the new preparation row is linked to
                        ' no order row.
                        If ParGestioneMagazzino.ContainsKey("ALLVEN_RIPORTANUOVERIGHEINORDINE") AndAlso Boolean.Parse(ParGestioneMagazzino.Item("ALLVEN_RIPORTANUOVERIGHEINORDINE")) Then
                            'recupero la testata dell'ordine dalla prima riga dell'allestimento
                            For Each ChiaveRigaAV In HashRigheAVIniziali
                                ObjRigaAV = CType(HashRigheAVIniziali(ChiaveRigaAV.Key), FunzioniAllestimentiVendita.RigaAllestimento)

                                ObjTestataOrdineVendita = ObjFuncOV.RecuperaTestataOrdineVendita(DBdata, DBdataTran, ObjRigaAV.ChiaveOrdine)
                                If ObjTestataOrdineVendita.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataOrdineVendita_" & ObjRigaAV.ChiaveOrdine)
                                End If
                                Exit For
                            Next
                            ' The new order row copies the found order header's customer, dates,
                            ' causal, warehouse and currency, and takes the bracket price and
                            ' discounts for the completed quantity.
                            ChiaveRigaOV = ObjFuncOV.InserisciRigaOrdineVendita(DBdata, DBdataTran, ObjTestataOrdineVendita.Chiave, ObjTestataOrdineVendita.NumeroOrdine, ObjTestataOrdineVendita.DataOrdine, ObjTestataOrdineVendita.IntestatarioOriginale,
                                                                        ObjTestataOrdineVendita.ClienteFatturazione, ObjTestataOrdineVendita.DataConsegnaRichiesta, ObjTestataOrdineVendita.DataConsegnaConfermata, 0, 0, ObjTestataOrdineVendita.Causale, ObjTestataOrdineVendita.Magazzino, ObjTestataOrdineVendita.Valuta,
                                                                        _Prodotto.TipoProdotto, TipoRigaCicloAttivo.OrdineVendita, _Prodotto.Codice, _Prodotto.UnitaMisura, QuantitaOrdine, prezzoOrdine, sc1,
                                                                        sc2, sc3, sc4, sc5, sc6, sc7, sc8, sc9, scNc, "",
                                                                        0, "", True, "", "",
                                                                        "", 0, "", 0, "",
                                                                        0, 0, "", 0, "",
                                                                        False, False, True, True, "", True, False, 0, 0,
                                                                        _Prodotto.Descrizione, "", "", "", 0, "",
                                                                        _Prodotto.UnitaMisura, QuantitaOrdine, New Decimal(prezzoOrdine), True, 0, True, _
                                                                        objListino.ValoreFinaleReale)

                            If ChiaveRigaOV <= 0 Then
                                Throw New Exception("er_InserisciRigaOrdineVendita_" & _Prodotto.Codice)
                            End If
                        End If


                        ' Returns the new row's key as a string, which becomes the only entry of
                        ' ChiaviRigheAV for pick matching.
                        ChiaviRigheAV = ObjFuncAV.InserisciRigaAllestimento(DBdata, DBdataTran, ObjTestataAllestimento.Chiave, ObjTestataAllestimento.NumeroAllestimento, ObjTestataAllestimento.DataAllestimento, ObjTestataAllestimento.Intestatario, _
                                                      ObjTestataAllestimento.ClienteFatturazione, ObjTestataAllestimento.DataConsegna, ObjTestataAllestimento.Causale, ObjRiga.MagazzinoOrigine, _
                                                      ObjTestataAllestimento.Valuta, _Prodotto.TipoProdotto, TipoRigaCicloAttivo.OrdineVendita, _Prodotto.Codice, ObjRiga.UM, CDbl(QuantitaOrdine), _
                                                      prezzoOrdine, sc1, sc2, sc3, sc4, CDbl(sc5), CDbl(sc6), CDbl(sc7), _
                                                      CDbl(sc8), sc9, scNc, "", 0, "", _
                                                      If(ObjAssoggettamentoFiscale.Codice, "").Trim, ObjTestataAllestimento.Chiave, ChiaveRigaOV, 0, "", 0, _
                                                      False, False, False, _Prodotto.Descrizione, FunzioniAllestimentiVendita.TipoConfezione.Singolo, True, 0, "", _
                                                      ObjRiga.UM, QuantitaOrdine, New Decimal(prezzoOrdine))

                        ' Integer.Parse throws on text that is not numeric, which also ends in a
                        ' False result.
                        If Integer.Parse(ChiaviRigheAV) <= 0 Then
                            Throw New Exception("er_InserisciRigaAllestimento_" & "DA_" & ObjRiga.Chiave)
                        End If

                    End If

                    ' Removes the trailing comma left by the redistribution loop so Split yields
                    ' no empty key.
                    If ChiaviRigheAV.EndsWith(",") Then ChiaviRigheAV = ChiaviRigheAV.TrimEnd(","c)

                    ' Picks are recreated only when the list row kept or created at least one
                    ' preparation row and the product is traceable.
                    If ChiaviRigheAV <> "" Then
                        If ObjFuncProd.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, ObjRiga.CodiceProdotto).Tracciabilita Then
                            'gestisco i prelievi solo se il prodotto e tracciabile 
                            Dim _ListaPrelievi As ArrayList = RecuperaPrelieviListaMovimentazioneRaggruppate(DBdata, DBdataTran, ObjRiga.Chiave, "CHIAVE")
                            ' Remaining capacity per preparation row, loaded from the database the
                            ' first time a row is met and then drawn down across all picks of this
                            ' list row.
                            Dim HashQuantitaResidua As New Hashtable

                            ' Each pick is poured into the rows in key-list order until its
                            ' quantity is used up. Example: a pick of 6 over rows with 5 and 2
                            ' left inserts 5 and 1, leaving 0 and 1 for the next pick.
                            For Each _prelievo As PrelievoListaMovimentazione In _ListaPrelievi

                                Dim _QuantitaPrelievo As Decimal = _prelievo.Quantita

                                'cerco di capire quali righe dell'allestimento devono essere processate in base alle righe lista che contiene.
                                For Each ChiaveRighaAV As String In ChiaviRigheAV.Split(",")
                                    Dim _ChiaveRighaAV As Integer = CInt(ChiaveRighaAV)
                                    If _QuantitaPrelievo > 0 Then
                                        If Not HashQuantitaResidua.ContainsKey(_ChiaveRighaAV) Then
                                            Dim _RigaAverificare As FunzioniAllestimentiVendita.RigaAllestimento = ObjFuncAV.RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, _ChiaveRighaAV)
                                            If _RigaAverificare.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & _ChiaveRighaAV)
                                            HashQuantitaResidua.Add(_ChiaveRighaAV, _RigaAverificare.Quantita)
                                        End If

                                        Dim _QuantitaRestante As Decimal = HashQuantitaResidua(_ChiaveRighaAV)
                                        If _QuantitaRestante > 0 Then
                                            Dim _QuantitaDaAbbinare As Decimal = 0
                                            If _QuantitaRestante < _QuantitaPrelievo Then
                                                _QuantitaDaAbbinare = _QuantitaRestante
                                            Else
                                                _QuantitaDaAbbinare = _QuantitaPrelievo
                                            End If
                                            _QuantitaPrelievo = _QuantitaPrelievo - _QuantitaDaAbbinare
                                            ' Reduces the row's stored capacity so the next pick
                                            ' starts where this one stopped.
                                            HashQuantitaResidua(_ChiaveRighaAV) = HashQuantitaResidua(_ChiaveRighaAV) - _QuantitaDaAbbinare

                                            Dim GestioneQC As Boolean = False
                                            ' Picks with a lot (ChiaveLotto > 0) are inserted
                                            ' without quality-control handling; picks without a
                                            ' lot get it.
                                            If _prelievo.ChiaveLotto > 0 Then
                                                GestioneQC = False
                                            Else
                                                GestioneQC = True
                                            End If
                                            ' The new pick is attached to the preparation row with
                                            ' the matched quantity, the pick's date and source
                                            ' warehouse, and the lot key.
                                            Dim ChiavePrelievo As Integer = ObjFuncCQ.InserisciPrelievo(dbDataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaAllestimento, _ChiaveRighaAV, GestioneQC, _prelievo.ChiaveLotto, ObjRiga.CodiceProdotto, _QuantitaDaAbbinare, _
                                                                                         _prelievo.Data, _prelievo.MagazzinoOrigine, 0, 0, 0)
                                            If ChiavePrelievo <= 0 Then Throw New Exception("er_InserisciPrelievo_DaRigaLista_" & ObjRiga.Chiave)
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End If
                Next

                'elimino le righe allestimento che non sono correlate ad un prodotto presente nella lista.
                If HashRigheAV.Count > 0 Then
                    ' Rows never named by any list row are deleted, so the preparation keeps only
                    ' rows the list confirmed.
                    For Each ChiaveRigaAV In HashRigheAV
                        ObjRigaAV = CType(ChiaveRigaAV.Value, FunzioniAllestimentiVendita.RigaAllestimento)
                        If Not ObjFuncAV.EliminaRigaAllestimento(dbDataRead, DBdata, DBdataTran, ObjRigaAV.Chiave, False, True) Then
                            Throw New Exception("er_EliminaRigaAllestimento_" & ObjRigaAV.Chiave)
                        End If
                    Next

                End If

                ' The header is refreshed after all row changes so it reflects the final rows.
                If Not ObjFuncAV.AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, ObjLista.ChiaviOrigine, True, True, True) Then
                    Throw New Exception("er_AggiornaTestataAllestimentoVendita_" & ObjLista.ChiaviOrigine)
                End If
                'se ci sono prodotti da notificare li notifico
                If HashProdottiParzialiDaNotificare.Count > 0 AndAlso ParGestioneMagazzino.ContainsKey("NOTIFICAPARZIALIALLESTIMENTO") AndAlso Boolean.Parse(ParGestioneMagazzino.Item("NOTIFICAPARZIALIALLESTIMENTO")) = True Then
                    If Not InviaNotificaParzialiAllestiemento(DBdata, DBdataTran, HashProdottiParzialiDaNotificare, ObjLista.ChiaviOrigine, ParGestioneMagazzino) Then
                        Throw New Exception("er_InviaNotificaParzialiAllestiemento_" & ObjLista.Chiave)
                    End If
                End If
            ElseIf If(ObjLista.ChiaviOrigine, "").Trim = "" AndAlso ParGestioneMagazzino.ContainsKey("ABILITACREAZIONEORDEALLDALISTAMAGAZZINO") AndAlso Boolean.Parse(ParGestioneMagazzino.Item("ABILITACREAZIONEORDEALLDALISTAMAGAZZINO")) Then
                'recupero l'anagrafica dell'entita della lista
                Dim _ObjFuncOV As New FunzioniOrdiniVendita(Login)
                Dim ObjFuncElem As New FunzioniElementi(Login)
                Dim ObjFuncProd As New FunzioniProdotti(Login)
                Dim ObjFuncAna As New FunzioniAnagrafiche(Login)
                Dim ObjFuncPegasoWeb As New FunzioniPegasoWeb(Login)
                Dim ObjFuncListini As New FunzioniListini(Login)
                Dim _ObjFuncAV As New FunzioniAllestimentiVendita(Login)

                ' The list's entity must exist as a customer; it supplies currency, price data and
                ' the default causal.
                Dim _AnagraficaElementi As FunzioniElementi.AnagraficaElementi = ObjFuncElem.PrelevaAnagraficaElementiDipendenti(dbDataRead, ObjLista.Entita, TipologiaElemento.ClientiEntita)
                If Boolean.Equals(_AnagraficaElementi.Codice Is Nothing OrElse _AnagraficaElementi.Codice.Trim = "", True) Then
                    Throw New Exception("er_PrelevaAnagraficaElementiDipendenti_" & ObjLista.Entita)
                End If

                'recupero il codice causale di default.
                Dim codiceCausale As String = ObjFuncAna.RecuperaCausaleVenditaDefault(dbDataRead, _AnagraficaElementi.Codice, _AnagraficaElementi.Nazione)
                Dim ObjCausale As FunzioniAnagrafiche.CausaleVendita = ObjFuncAna.RecuperaCausaleVendita(dbDataRead, codiceCausale)
                If Boolean.Equals(ObjCausale.Codice Is Nothing OrElse ObjCausale.Codice.Trim = "", True) Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & codiceCausale)
                End If

                'rcupero un contatore per il numero ordine.
                Dim AlberoParametriMancanti As ArrayList = Nothing
                ' Document number for a sales order ("ORDVEN") under the causal, dated today.
                ' AlberoParametriMancanti is passed in and reused by the counter update below.
                Dim NumOV As String = ObjFuncPegasoWeb.calcolaNumDoc(DBdata, DBdataTran, "ORDVEN", FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice,
                                                          DateTime.Now.ToString("yyyyMMdd"), "", 0, "", "", AlberoParametriMancanti, True, False)

                ' Stores the number just taken against the current year's counter.
                If Not _ObjFuncOV.SettaContatoreNumeroOrdineVendita(DBdata, DBdataTran, NumOV, DateTime.Now.ToString("yyyy"), AlberoParametriMancanti) Then
                    Throw New Exception("er_SettaContatoreNumeroOrdineVendita_ALL_Vendita")
                End If

                'Inserisco la testata dell'ordine.
                Dim ChiaveTestataOrdine As Integer = _ObjFuncOV.CreaTestataOrdineVendita(DBdata, DBdataTran, dbDataRead, NumOV, DateTime.Now.ToString("yyyyMMdd"), ObjLista.Entita, "", _AnagraficaElementi.Valuta, ObjCausale.Codice, "", "", ObjLista.MagazzinoOrigine, False, FunzioniOrdiniVendita.Origine.PegasoWeb, "", "", "", CInt(DateTime.Now.ToString("yyyyMMdd")), CInt(DateTime.Now.ToString("yyyyMMdd")), "", "", 0, 0, "", "", 0, "", "", Date.Now, "", "", FunzioniOrdiniVendita.Approvazione.Approvato, 0, True)
                If ChiaveTestataOrdine <= 0 Then
                    Throw New Exception("er_CreaTestataOrdineVendita")
                End If
                'recupero la testata dell'ordine vendita.
                Dim _TestataOrdineVendita As FunzioniOrdiniVendita.TestataOrdineVendita = _ObjFuncOV.RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveTestataOrdine)
                If _TestataOrdineVendita.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveTestataOrdine)
                End If
                'ricalcolo le fasce di ritiro
                If Not _ObjFuncOV.AggiungiFasciRitiroAOrdine(dbDataRead, DBdata, DBdataTran, _TestataOrdineVendita, _
                                                           0) Then
                    Throw New Exception("er_AggiungiFasciRitiroAOrdine_" & _TestataOrdineVendita.Chiave)
                End If


                ' Rows are re-read from the database; each becomes one order row for its completed
                ' quantity.
                For Each _RigaListaMov As RigaListaMovimentazione In RecuperaRigheListaMovimentazione(DBdata, DBdataTran, ObjLista.Chiave, False)


                    Dim _Prodotto As FunzioniProdotti.Prodotto = ObjFuncProd.PrelevaProdotto(DBdata, DBdataTran, _RigaListaMov.CodiceProdotto, False, False)
                    If Boolean.Equals(_Prodotto.Codice Is Nothing OrElse _Prodotto.Codice.Trim = "", True) Then
                        Throw New Exception("er_PrelevaProdotto_" & _RigaListaMov.CodiceProdotto)
                    End If

                    'recupero il listino 
                    Dim ObjScaglione As New FunzioniListini.Scaglione
                    If _Prodotto.Codice Is Nothing OrElse _Prodotto.Codice = "" Then
                    Else
                        ' Same bracket lookup as in the other branch, but priced at the order date
                        ' with the customer's currency and no entity price list.
                        ObjScaglione = ObjFuncListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, _Prodotto.Codice, _TestataOrdineVendita.DataOrdine, _RigaListaMov.QuantitaCompletata, _AnagraficaElementi.Valuta, _AnagraficaElementi.Tipo, FunzioniOrdiniVendita.TipoRegistrazione.Ordine, _AnagraficaElementi.Codice, _AnagraficaElementi.ClienteFatturazione,
                                                                                  _AnagraficaElementi.CategoriaAppartenenza, _AnagraficaElementi.Consorzio, _AnagraficaElementi.Associazione, "", False, "", ObjLista.MagazzinoDestinazione, _Prodotto.UnitaMisura)
                    End If

                    Dim ObjListino As New FunzioniListini.ListinoDettagliato
                    If ObjScaglione.Chiave > 0 Then
                        ObjListino = ObjFuncListini.CalcolaListinoDettagliato(ObjScaglione)
                    End If

                    Dim prezzoRiga As Double = 0.0
                    If ObjScaglione.Chiave > 0 Then
                        prezzoRiga = Convert.ToDouble(ObjListino.Prezzo)
                    End If

                    Dim sc1 As Double = 0.0
                    Dim sc2 As Double = 0.0
                    Dim sc3 As Double = 0.0
                    Dim sc4 As Decimal = 0.0
                    Dim sc5 As Decimal = 0.0
                    Dim sc6 As Decimal = 0.0
                    Dim sc7 As Decimal = 0.0
                    Dim sc8 As Decimal = 0.0
                    Dim sc9 As Decimal = 0.0
                    Dim sc10 As Decimal = 0.0

                    If ObjScaglione.Chiave > 0 Then
                        sc1 = Convert.ToDouble(ObjListino.Sconto1)
                        sc2 = Convert.ToDouble(ObjListino.Sconto2)
                        sc3 = Convert.ToDouble(ObjListino.Sconto3)
                        sc4 = CType(ObjListino.Sconto4, Decimal)
                        sc5 = CType(ObjListino.Sconto5, Decimal)
                        sc6 = CType(ObjListino.Sconto6, Decimal)
                        sc7 = CType(ObjListino.Sconto7, Decimal)
                        sc8 = CType(ObjListino.Sconto8, Decimal)
                        sc9 = CType(ObjListino.Sconto9, Decimal)
                        sc10 = CType(ObjListino.ScontoNC, Decimal)
                    End If

                    ' Unlike the other branch, this row passes today's date where that branch
                    ' passes 0 and sets a few flags differently.
                    Dim ChiaveRigaOV As Integer = _ObjFuncOV.InserisciRigaOrdineVendita(DBdata, DBdataTran, ChiaveTestataOrdine, _TestataOrdineVendita.NumeroOrdine, _TestataOrdineVendita.DataOrdine, _TestataOrdineVendita.IntestatarioOriginale,
                                                        _TestataOrdineVendita.ClienteFatturazione, _TestataOrdineVendita.DataConsegnaRichiesta, _TestataOrdineVendita.DataConsegnaConfermata, 0, 0, _TestataOrdineVendita.Causale, _TestataOrdineVendita.Magazzino, _TestataOrdineVendita.Valuta,
                                                        _Prodotto.TipoProdotto, TipoRigaCicloAttivo.OrdineVendita, _Prodotto.Codice, _Prodotto.UnitaMisura, _RigaListaMov.QuantitaCompletata, prezzoRiga, sc1,
                                                        sc2, sc3, sc4, sc5, sc6, sc7, sc8, sc9, sc10, "",
                                                        CInt(DateTime.Now.ToString("yyyyMMdd")), "", False, "", "",
                                                        "", 0, "", 0, "",
                                                        0, 0, "", 0, "",
                                                        False, False, True, False, "", False, False, 0, 0,
                                                        _Prodotto.Descrizione, "", "", "", 0, "",
                                                        _Prodotto.UnitaMisura, _RigaListaMov.QuantitaCompletata, New Decimal(prezzoRiga), True, 0, True, _
                                                        ObjListino.ValoreFinaleReale)

                    If ChiaveRigaOV <= 0 Then
                        Throw New Exception("er_InserisciRigaOrdineVendita_" & _Prodotto.Codice)
                    End If

                Next

                'ricalcolo i costi aggiuntivi
                If _ObjFuncOV.CalcolaSpeseAggAuto(DBdata, DBdataTran, dbDataRead, ChiaveTestataOrdine) < 0 Then
                    Throw New Exception("er_CalcolaSpeseAggAuto_" & ChiaveTestataOrdine)
                End If

                ' The preparation is generated from the whole new order.
                Dim ChiaveTestataAV As Integer = _ObjFuncAV.CreaAllestimentoDaOrdineVendita(DBdata, DBdataTran, _TestataOrdineVendita.Chiave, True, "", "")
                If ChiaveTestataAV <= 0 Then
                    Throw New Exception("er_CreaAllestimenetoDaOrdineVendita")
                End If

                Dim _TestataAV As FunzioniAllestimentiVendita.TestataAllestimentoVendita = _ObjFuncAV.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveTestataAV)
                If _TestataAV.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataAllestimentoVendita")
                End If

                ' The list is retyped as a sales-preparation pick and now points at the new
                ' preparation.
                If Not ModificaOrigineChiaveListaMovimentazione(DBdata, DBdataTran, ObjLista.Chiave, TipoListaMovimentazione.PrelievoAllVen, _TestataAV.Chiave, ObjLista.TipoChiaviOrigine) Then
                    Throw New Exception("er_ModificaOrigineChiaveListaMovimentazione_" & ObjLista.Chiave)
                End If

                Dim ListaRigheAV As ArrayList = _ObjFuncAV.RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, _TestataAV.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                ' Each generated preparation row is matched back to the list row with the same
                ' product, and that list row gets the preparation header and row as its origin. A
                ' row whose product has no list row makes the method fail.
                For Each _RigaAV As FunzioniAllestimentiVendita.RigaAllestimento In ListaRigheAV
                    Dim _RigaLista As RigaListaMovimentazione = RecuperaRigaListaMovimentazioneDaChiaveListaProdotto(DBdata, DBdataTran, ObjLista.Chiave, _RigaAV.Prodotto)
                    If _RigaLista.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaListaMovimentazioneDaChiaveListaProdotto_" & ObjLista.Chiave & "_" & _RigaAV.Prodotto)

                    If Not ModificaRigaOrigineChiaveListaMovimentazione(DBdata, DBdataTran, _RigaLista.Chiave, _TestataAV.Chiave, _RigaAV.Chiave) Then Throw New Exception("er_ModificaRigaOrigineChiaveListaMovimentazione_" & _RigaLista.Chiave)
                Next

            End If

            ' Reached after either branch succeeds or when neither applies.
            Return True
        Catch ex As Exception

            ' Every "er_" error thrown above ends here; it is logged with the current user and
            ' reported as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function


End Class
