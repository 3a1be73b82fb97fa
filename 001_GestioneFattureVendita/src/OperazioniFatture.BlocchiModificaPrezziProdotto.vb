' Works out how much a sales invoice's net total would change if a price edit described by the
' page request were applied. It returns the difference through ValoreDaAgg plus an empty string,
' or an error code. Only when the block types include 'FATVEN' are the header, sales causal and
' rows read through the caller's connection and transaction; modmodprezzo then chooses between
' re-pricing one product and spreading a value across rows. Both paths rebuild row totals in
' memory, recompute the payment discount with CalcolaScontoPagTotaleFattura, and subtract the old
' net total from the new one, flipping the sign for credit causals.
Imports System.Data.Odbc
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniListini

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Controlla Blocchi"

    'Verifica se ci sono già stati movimenti e relativi blocchi
    Private Function ControllaBlocchi_ValDaAgg_ModificaPrezziProdotto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        ' Separate connection built from Login.DBAziendaString; its only use is as an argument to
        ' CalcolaScontoPagTotaleFattura, and the Finally block closes it on every exit.
        Dim DBAziende As New OdbcConnection
        Try

            DBAziende.ConnectionString = Login.DBAziendaString
            DBAziende.Open()

            Dim FunzioniListini As New PWKernel.FunzioniListini(Login)

            ' The match is on the quoted token 'FATVEN' inside the list string; when it is absent
            ' nothing is computed, ValoreDaAgg keeps the caller's value and the function returns
            ' the empty string.
            If TipiBlocDaAnaliz.Contains("'FATVEN'") Then

                'caso fattura di vendita
                Dim TestataFattura As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, Request("chiavefattura"))
                ' The header lookup uses the raw chiavefattura request value; a key of zero or
                ' less means not found, and the Catch below turns the exception into the generic
                ' error code.
                If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))

                'recupero causale vendita così da sapere se accrediti o addebito'
                Dim ObjCausaleVen As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, TestataFattura.Causale)
                ' The causal is needed at the end to decide the sign, since credit causals invert
                ' the difference.
                If (ObjCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen")

                ' The mode comes from the request, trimmed; a missing value becomes empty and
                ' falls into Case Else.
                Select Case ("" & Request("modmodprezzo")).Trim
                    Case "prezziprodotto"
                        Dim Prezzo As Decimal = 0
                        ' The comma is swapped for a dot before parsing with FormatoDecimali, so
                        ' "12,50" reads as 12.50; an empty field leaves the new price at 0, and a
                        ' malformed one throws and ends in the generic error.
                        If ("" & Request("prezzo")).Trim <> "" Then Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)

                        'recupero tutte le righe del documento e memorizzo'
                        Dim RigheFattura As New Generic.Dictionary(Of Integer, RigaFattura)
                        ' Every invoice row is loaded once: the dictionary keyed by row Chiave
                        ' becomes the working copy whose changed rows are overwritten below, while
                        ' VaTotFatTot keeps the old total; a duplicate key would make Add throw.
                        Dim righefatt As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, Request("chiavefattura"), "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloDescrizioneNota, "", "")



                        Dim VaTotFatTot As Decimal = 0
                        For Each objtemp As RigaFattura In righefatt

                            Dim objRiga As RigaFattura = CType(objtemp, RigaFattura)

                            'memorizzo riga in dizionario'
                            RigheFattura.Add(objRiga.Chiave, objRiga)

                            ' The old total sums VaTotVa of all rows, gift rows included.
                            VaTotFatTot += objRiga.VaTotVa
                        Next

                        'aggiorno il prezzo delle righe interessate'.
                        Dim RigheFattProd As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, Request("chiavefattura"), Request("prodotto"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloDescrizioneNota, 1, "")

                        ' The second query restricts rows to the product from the request; each
                        ' match must also be in the dictionary, otherwise the lookup further down
                        ' throws.
                        Dim VaTotNoSco As Decimal = 0
                        For Each objtemp As RigaFattura In RigheFattProd


                            ' Rows whose product differs, or whose PrezzoVendita already equals
                            ' the new price, are skipped and keep their loaded totals, so they add
                            ' the same amount to both sides of the difference.
                            Dim objRiga As RigaFattura = CType(objtemp, RigaFattura)

                            'controllo che sia un corretto rigo prodotto'
                            If objRiga.Prodotto <> Request("prodotto") OrElse Prezzo = objRiga.PrezzoVendita Then Continue For

                            'calcolo prezzo rigo
                            Dim PrezzoRigo As Decimal = Prezzo

                            'in caso di utilizzaumtario lo storno va in unita principale'
                            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso objRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                                'recupero prodotto e controllo che esista'
                                Dim objProd As New PWKernel.FunzioniProdotti(Login)
                                ' The sale unit is looked up only when the company parameter
                                ' UTILIZZAUMVENDITA parses as True and the row is a product row; a
                                ' missing unit aborts with an error code naming product and unit.
                                Dim strUMProd As PWKernel.FunzioniProdotti.UMProdotto = objProd.RecuperaUMProdottoDaProdUM(DBData, DBDataTran, objRiga.Prodotto, objRiga.UMVendita, True, 0)
                                If (strUMProd.UM & "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & objRiga.Prodotto & "_" & objRiga.UMVendita)

                                ' The stored price is scaled by the unit factor, e.g. price 2.00
                                ' with a unit value of 6 gives 12.00; a parameter that is not a
                                ' valid Boolean makes Boolean.Parse throw.
                                PrezzoRigo = PrezzoRigo * strUMProd.Valore

                            End If

                            Dim vaPrezzo As Decimal = PrezzoRigo
                            Dim vaPrezzoVa As Decimal = Prezzo

                            ' The net unit amount is computed from the unscaled Prezzo with the
                            ' row's nine discounts, so the unit factor affects only the stored
                            ' price, not the totals.
                            Dim VaTotRigo As Decimal = FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(Prezzo, objRiga.Sconto1, objRiga.Sconto2, objRiga.Sconto3, objRiga.Sconto4, objRiga.Sconto5, objRiga.Sconto6, objRiga.Sconto7, objRiga.Sconto8, objRiga.Sconto9)

                            'memorizzo importo senza sconto '
                            If objRiga.Omaggio Then VaTotRigo = 0
                            Dim VaTotRigoVa As Decimal = VaTotRigo
                            Dim CambioFattura As Decimal = TestataFattura.Cambio
                            ' An exchange rate of zero means no conversion, so the currency amount
                            ' stays equal to the base amount; otherwise the base amount is divided
                            ' by the rate and rounded to 6 decimals, e.g. 10 / 1.1 = 9.090909.
                            If CambioFattura = Decimal.Zero Then
                                CambioFattura = Decimal.One
                            Else
                                VaTotRigoVa = Math.Round(VaTotRigo / CambioFattura, 6, MidpointRounding.AwayFromZero)
                            End If

                            'calcolo totali
                            Dim VaTotRigoTot As Decimal = Math.Round(VaTotRigo * objRiga.QuantitaVendita, 2, MidpointRounding.AwayFromZero)
                            ' Line totals multiply by QuantitaVendita and round half away from
                            ' zero to 2 decimals, e.g. 9.090909 × 3 = 27.272727 → 27.27.
                            Dim VaTotRigoVaTot As Decimal = Math.Round(VaTotRigoVa * objRiga.QuantitaVendita, 2, MidpointRounding.AwayFromZero)

                            'memorizzo dati riga'
                            Dim RigDaAgg As RigaFattura = RigheFattura(objRiga.Chiave)
                            ' Only Prezzo, VaTot and VaTotVa change; the discounts and other
                            ' fields of the row stay as loaded.
                            RigDaAgg.Prezzo = vaPrezzo
                            RigDaAgg.VaTot = VaTotRigoTot
                            RigDaAgg.VaTotVa = VaTotRigoVaTot

                            ' Writing the entry back keeps the change even if RigaFattura is a
                            ' value type, where editing RigDaAgg alone would touch only a copy.
                            RigheFattura(objRiga.Chiave) = RigDaAgg
                        Next

                        'calcolo sconti totale fatture'
                        Dim vaSCPTot As Decimal = 0
                        ' The payment discount is recomputed over the whole working set using the
                        ' header's rate, discount and discount type; a False result aborts through
                        ' the error code.
                        If Not CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBAziende, vaSCPTot, TestataFattura, RigheFattura.Values.ToList, False, ObjCausaleVen, TestataFattura.Cambio, TestataFattura.ScontoPagamento, TestataFattura.tipoScontoPag) Then Throw New Exception("er_CalcolaScontoPagTotaleFattura")

                        'calcolo vatot senza sconto'
                        Dim vaTotaleVaTot As Decimal = 0
                        ' The new total excludes gift rows, while the old total VaTotFatTot
                        ' included them.
                        For Each objrigo In RigheFattura.Values
                            If Not objrigo.Omaggio Then vaTotaleVaTot += objrigo.VaTotVa
                        Next

                        ' This is new net total minus old net total, with the header's stored
                        ' payment discount converted by the rate (a rate of 0 counts as 1).
                        ' Example: new total 1200, new discount 24, old total 1000, stored
                        ' discount 20, rate 0 → (1200 − 24) − (1000 − 20) = 196.
                        ValoreDaAgg = (vaTotaleVaTot - vaSCPTot) - (VaTotFatTot - (TestataFattura.vaScontoPag / If(TestataFattura.Cambio = Decimal.Zero, 1D, TestataFattura.Cambio)))


                        'inverto segno in cao di accredito'
                        If ObjCausaleVen.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Accredito Then ValoreDaAgg = -ValoreDaAgg


                    ' Spreads the amount Valore across the invoice rows, by share of value or by
                    ' share of quantity, then builds new in-memory rows from the result.
                    Case "distribuiscivalore"
                        Dim Valore As Decimal = 0
                        If ("" & Request("valore")).Trim <> "" Then Valore = Decimal.Parse(Request("valore").Replace(",", "."), FormatoDecimali)

                        Dim EscludiSoloVal As Boolean = True
                        ' By default value-only rows are excluded, distribution is by value (0)
                        ' and the amount becomes the new price (1); request strings are converted
                        ' implicitly to the enumerations, so a non-numeric value throws.
                        If ("" & Request("escludisoloval")).Trim <> "" Then EscludiSoloVal = Boolean.Parse(Request("escludisoloval"))

                        Dim ModCalcolo As enumModCalDistribuisciVal = 0
                        If ("" & Request("modcalcolo")).Trim <> "" Then ModCalcolo = Request("modcalcolo")
                        Dim ModApplica As enumModAppDistribuisciVal = 1
                        If ("" & Request("modapplica")).Trim <> "" Then ModApplica = Request("modapplica")


                        'recupero tutte le righe del documento e memorizzo'
                        Dim tipiRidaDaAssegnarePrezzo As String = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Codicefree

                        ' The type filter is a comma-joined list of row types; when EscludiSoloVal
                        ' is False, Valoref and Valorer join Prodotto and Codicefree.
                        If Not EscludiSoloVal Then tipiRidaDaAssegnarePrezzo &= "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Valoref & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Valorer

                        ' valoScontificazione is the amount still left to hand out; it shrinks as
                        ' each row takes its share.
                        Dim valoScontificazione As Decimal = Valore
                        Dim TotValDaDistribuire As Decimal = 0
                        Dim TotVaTot As Decimal = 0
                        Dim TotVaTotVa As Decimal = 0
                        Dim TotQuantita As Decimal = 0
                        Dim righefatt As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, TestataFattura.Chiave, "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloDescrizioneNota, tipiRidaDaAssegnarePrezzo, "")

                        ' The totals that serve as the basis for the shares skip gift rows,
                        ' matching the skip in the distribution loop, so with non-zero totals the
                        ' percentages add up to 100.
                        For Each objtemp As RigaFattura In righefatt


                            Dim objriga As RigaFattura = CType(objtemp, RigaFattura)

                            If objriga.Omaggio Then Continue For

                            TotVaTot += objriga.VaTot
                            TotVaTotVa += objriga.VaTotVa
                            TotQuantita += objriga.Quantita

                        Next

                        'step 1) definisco la distribuzione
                        Dim RigheFattDaTrattare As New List(Of PWKernel.FunzioniFattureVendita.RigaFattura)

                        For Each objtemp As RigaFattura In righefatt


                            Dim objriga As RigaFattura = CType(objtemp, RigaFattura)

                            If objriga.Omaggio Then Continue For

                            'step 1.1) + 1.2) per ogni riga definisco il totale sconto
                            Dim TotValRigo As Decimal = 0
                            ' By value, each share is row VaTot / total × 100; e.g. Valore 100
                            ' with rows of 300 and 700 out of 1000 gives 30 and 70. For a positive
                            ' Valore each share is capped by what remains, so rounding cannot hand
                            ' out more than Valore. Any ModCalcolo other than 0 or 1 leaves every
                            ' share at 0.
                            If ModCalcolo = 0 Then
                                Dim PercVaTot As Decimal = If(TotVaTot = Decimal.Zero, 0D, (objriga.VaTot * 100) / TotVaTot)
                                TotValRigo = (Valore / 100) * PercVaTot
                                If valoScontificazione < TotValRigo Then TotValRigo = valoScontificazione
                                valoScontificazione -= TotValRigo
                            ElseIf ModCalcolo = 1 Then
                                ' By quantity the same scheme uses Quantita; a total quantity of
                                ' zero gives every row a share of 0.
                                Dim PercQta As Decimal = If(TotQuantita = Decimal.Zero, 0D, (objriga.Quantita * 100) / TotQuantita)
                                TotValRigo = (Valore / 100) * PercQta
                                If valoScontificazione < TotValRigo Then TotValRigo = valoScontificazione
                                valoScontificazione -= TotValRigo
                            End If


                            ' The per-unit amount divides by Quantita; a row with zero quantity
                            ' gets 0.
                            Dim vaValRigoUni As Decimal = If(objriga.Quantita = Decimal.Zero, 0D, TotValRigo / objriga.Quantita)


                            Dim vaPrezzo As Decimal = 0
                            Dim Sconto1 As Decimal = 0
                            Dim Sconto2 As Decimal = 0
                            Dim Sconto3 As Decimal = 0
                            Dim Sconto4 As Decimal = 0
                            Dim Sconto5 As Decimal = 0
                            Dim Sconto6 As Decimal = 0
                            Dim Sconto7 As Decimal = 0
                            Dim Sconto8 As Decimal = 0
                            Dim Sconto9 As Decimal = 0


                            'step 1.3) definisco per ogni riga i valori
                            If ModApplica = 0 Then
                                ' Mode 0 adds the unit amount to the existing price and keeps the
                                ' row's nine discounts; mode 1 makes the unit amount the whole
                                ' price with all discounts at 0; any other mode leaves the price
                                ' at 0.
                                vaPrezzo = objriga.Prezzo + vaValRigoUni
                                Sconto1 = objriga.Sconto1
                                Sconto2 = objriga.Sconto2
                                Sconto3 = objriga.Sconto3
                                Sconto4 = objriga.Sconto4
                                Sconto5 = objriga.Sconto5
                                Sconto6 = objriga.Sconto6
                                Sconto7 = objriga.Sconto7
                                Sconto8 = objriga.Sconto8
                                Sconto9 = objriga.Sconto9
                            ElseIf ModApplica = 1 Then
                                vaPrezzo = vaValRigoUni
                            End If

                            'calcolo sconti non da qui come base l'imponibile al posto del prezzo
                            Dim vaImpPrezzoRiga As Decimal = vaPrezzo

                            'in caso di utilizzaumtario lo storno va in unita principale'
                            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso objriga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                                'recupero prodotto e controllo che esista'
                                Dim UMProd As UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, DBDataTran, objriga.Prodotto, objriga.UMVendita, True, 0)
                                If (UMProd.UM & "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & objriga.Prodotto & "_" & objriga.UMVendita)

                                ' The price mode multiplies by the unit factor, but here product
                                ' rows are divided by it when UTILIZZAUMVENDITA is True, e.g.
                                ' 12.00 with factor 6 gives 2.00; a zero factor makes the Decimal
                                ' division throw.
                                vaImpPrezzoRiga = vaImpPrezzoRiga / UMProd.Valore

                            End If

                            ' The net amount starts from the unit-adjusted price, while vaPrezzo,
                            ' which is stored on the new row, keeps the unadjusted value.
                            Dim VaTotRigoVa As Decimal = FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(vaImpPrezzoRiga, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

                            'memorizzo importo senza sconto '
                            Dim VaTotRigoVaVa As Decimal = VaTotRigoVa
                            ' Rate handling matches the price mode: a rate of 0 leaves the
                            ' currency amount unchanged, otherwise the amount is divided by the
                            ' rate and rounded to 6 decimals.
                            Dim CambioFattura As Decimal = TestataFattura.Cambio
                            If CambioFattura = Decimal.Zero Then
                                CambioFattura = Decimal.One
                            Else
                                VaTotRigoVaVa = Math.Round(VaTotRigoVa / CambioFattura, 6, MidpointRounding.AwayFromZero)
                            End If


                            ' Totals use QuantitaVendita, whereas the shares and the unit amount
                            ' above were based on Quantita.
                            Dim VaTotRigoTot As Decimal = Math.Round(VaTotRigoVa * objriga.QuantitaVendita, 2, MidpointRounding.AwayFromZero)
                            Dim VaTotRigoVaTot As Decimal = Math.Round(VaTotRigoVaVa * objriga.QuantitaVendita, 2, MidpointRounding.AwayFromZero)

                            ' The new row objects carry only the fields set here; these rows, not
                            ' the loaded ones, feed the discount recalculation and the new total.
                            Dim objriga2 As New PWKernel.FunzioniFattureVendita.RigaFattura
                            With objriga2
                                .Prezzo = vaPrezzo
                                .VaTot = VaTotRigoTot
                                .VaTotVa = VaTotRigoVaTot
                                .TipoRiga = objriga.TipoRiga
                                .Prodotto = objriga.Prodotto
                                .CodiceIva = objriga.CodiceIva
                                .Omaggio = objriga.Omaggio
                            End With
                            RigheFattDaTrattare.Add(objriga2)

                        Next

                        'ricalcolo lo sconto effeutuato
                        Dim vaScoPagFinale As Decimal = 0
                        ' The payment discount is recomputed over the new rows only, so rows of
                        ' excluded types play no part; a False result aborts with the error code.
                        If Not CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBAziende, vaScoPagFinale, TestataFattura, RigheFattDaTrattare, False, ObjCausaleVen, TestataFattura.Cambio, TestataFattura.ScontoPagamento, TestataFattura.tipoScontoPag) Then Throw New Exception("er_CalcolaScontoPagTotaleFattura")

                        ' Same difference as in the price mode, but the old side uses TotVaTotVa,
                        ' summed from VaTotVa over the non-gift rows of the allowed types.
                        Dim vaTotaleVaTot As Decimal = 0
                        ' Gift rows need no check here because they never entered
                        ' RigheFattDaTrattare.
                        For Each objfatt As PWKernel.FunzioniFattureVendita.RigaFattura In RigheFattDaTrattare
                            vaTotaleVaTot += objfatt.VaTotVa
                        Next


                        'calcolo vatot senza sconto'
                        ValoreDaAgg = (vaTotaleVaTot - vaScoPagFinale) - (TotVaTotVa - (TestataFattura.vaScontoPag / If(TestataFattura.Cambio = Decimal.Zero, 1D, TestataFattura.Cambio)))

                        'inverto segno in cao di accredito'
                        If ObjCausaleVen.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Accredito Then ValoreDaAgg = -ValoreDaAgg

                    Case "aggiungisconti"


                    ' An unknown or empty mode throws, and the Catch turns this into the generic
                    ' error code.
                    Case Else
                        Throw New Exception("at_modalita")
                End Select


            End If

            ' An empty string signals success; the computed difference reaches the caller through
            ' the ByRef ValoreDaAgg.
            Return ""

        Catch ex As Exception
            ' Every failure, whether lookup, parse or calculation, is logged with the current user
            ' and reduced to one fixed error code, so the caller cannot tell the causes apart.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi modificaprezziprodotto"
        Finally
            ' Closes the company connection on every exit path, including the early return when
            ' 'FATVEN' is absent.
            If DBAziende.State <> Data.ConnectionState.Closed Then DBAziende.Close()
        End Try

    End Function

#End Region

End Class
