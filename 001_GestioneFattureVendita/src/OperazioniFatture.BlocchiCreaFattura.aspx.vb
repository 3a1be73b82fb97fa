' Computes a candidate amount, ValoreDaAgg, that a new sales invoice would add, for use in
' block/limit checks; one function handles invoices created from a delivery note (DDT) and the
' other handles invoices created from an "allestimento". Both read their inputs from the page
' Request, turn each source row into a summary invoice row, and collect the distinct linked sales
' order keys. They then load the open rows of those orders and add them to the same list. Expenses
' are reapportioned and the payment discount is computed on a temporary invoice header. Finally
' the totals are combined according to the block types requested. Both depend on shared page state
' (Login, ListaParametri, FormatoDecimali) and on a second connection opened per call beside the
' transactional one.
Imports System.Data.Odbc
Imports System.Math
Imports PWDataDefine
Imports PWKernel
Imports TelnoVan.TelnoVan
Imports TelnoVan.DBUtility

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Returns "" on success, or when no 'FATVEN' block is requested, and a fixed error code when
    ''' anything fails. ValoreDaAgg is written only at the very end, so on any error the caller's
    ''' value is left unchanged.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_CreaFatturaDaDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        ' Separate connection outside DBDataTran, used only for the VAT lookups and the payment
        ' discount calculation; it is always closed in Finally.
        Dim DBDataLocale As New OdbcConnection
        Try
            DBDataLocale.ConnectionString = Login.DBAziendaString
            DBDataLocale.Open()


            ' Tokens are matched with their single quotes, e.g. "'FATVEN','ORDVEN'". The local
            ' connection is already open at this point, so even this early exit goes through
            ' Finally.
            If TipiBlocDaAnaliz.Contains("'FATVEN'") = False Then Return ""

            'qui NON potr窎 mai esserci tipo 4 ovvero totale

            Dim EsenzioneIva As Integer = 0
            ' A non-numeric value makes Integer.Parse throw, which ends in the Catch and returns
            ' the error code.
            If If(Request("esenzioneiva"), "") <> "" Then EsenzioneIva = Integer.Parse(If(Request("esenzioneiva"), ""))
            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, If(Request("causale"), ""))
            ' An unknown sales causale aborts the whole calculation; its code is also used later
            ' as a filter on the order rows.
            If If(objCausaleVen.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleVen")
            '****ATTENZIONE
            'se parametro che dice di sommare le righe di una vicendita filtrando per quella e non per qualunque allora il filtro sulle causali va fatto sull'id
            'in modo da non filtrare
            Dim CausaleDaAnalizzare As String = If(Request("causale"), "")
            ' Boolean.Parse accepts only "True"/"False" text, so any other stored value throws. An
            ' empty CausaleDaAnalizzare only affects the DDT row query below; the order row query
            ' still filters on objCausaleVen.Codice.
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) = True Then
                CausaleDaAnalizzare = ""
            End If
            Dim Cambio As Decimal = 1
            ' The comma is turned into a dot before parsing with FormatoDecimali, e.g. "1,25"
            ' becomes 1.25.
            If If(Request("cambio"), "").Trim <> "" Then Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)
            ' Prevents division by zero in the currency conversions below; an empty or zero rate
            ' means no conversion.
            If Cambio = 0 Then Cambio = 1

            'per avere il tatale della fattura da confrontare con il costo della commessa, ci saranno anche valori negtivi 
            'dovuti a sconti a pie di fattura , SommaValVeaSuOrd SommaValVeaNNSuOrd SommaValVeaNNResiduoSuOrd
            'li sommo ma non gli calcolo lo sconto pagamento
            Dim SommaValVeaSuOrd As Decimal = 0
            ' Product code handed to the VAT lookup for product rows; it is reset per DDT row but
            ' not in the order loop.
            Dim CodProdom As String = ""
            ' Expense code handed to the VAT lookup; it stays "" for every DDT row and is set only
            ' in the order loop.
            Dim CodProdnon As String = ""

            Dim representANotN As FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim ChiaviOrdini As String = ""
            ' Sum of VaTotVa over all summary rows, taken after CalcolaRiproprozionaSpese has run
            ' on them.
            Dim ValoreDaPorareSullaCommessa As Decimal = 0
            ' Summary rows from both the DDT and the linked orders; this list is what the expense
            ' reapportioning and the payment discount calculation work on.
            Dim ValoreFatturaDaFattura As New Generic.List(Of FunzioniFattureVendita.RigaFattura)
            ' Cache of order headers keyed by order key, so each header is read once and its
            ' ScontoPagamento is available to the order loop.
            Dim Dicordini As New Generic.Dictionary(Of Integer, FunzioniOrdiniVendita.TestataOrdineVendita)
            '-----------------------------------costruisco la riga per la fattura
            If True Then
                ' The DDT key comes straight from the request; a missing DDT (Chiave <= 0) aborts
                ' the calculation.
                Dim objDDT As FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, DBDataTran, Request("chiaveddt"))
                If objDDT.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataDDTVendita " & Request("chiaveddt"))
                End If
                ' Only rows not yet fully evaded are read, filtered by CausaleDaAnalizzare (empty
                ' means no causale filter).
                Dim oRighe As ArrayList = FunzioniDDTVendita.RecuperaRigheDDTVenditaNonEvaseCompletamenteDaKDDt(DBData, DBDataTran, CInt(Request("chiaveddt")), True, FunzioniCommenti.ModalitaRestituzioneNota.Nessuno, "", 0, 0, 0, CausaleDaAnalizzare)
                ' With no rows the summary list stays empty, no order keys are collected and the
                ' order section is skipped.
                If oRighe IsNot Nothing AndAlso oRighe IsNot DBNull.Value AndAlso oRighe.Count > 0 Then
                    For Each oRiga As FunzioniDDTVendita.RigaDDT In oRighe
                        CodProdom = ""
                        If oRiga.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso If(oRiga.Prodotto, "").Trim <> "" Then
                            CodProdom = oRiga.Prodotto
                        End If
                        ' VAT subjection for the row depends on the invoice customer, the product
                        ' or expense code and the gift flag; a missing code fails the whole
                        ' calculation.
                        representANotN = FunzioniListini.RecuperaAssoggettamentoIva(DBDataLocale, Request("cliefatt"), CodProdom, CodProdnon, 0, oRiga.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                        If If(representANotN.Codice, "").Trim = "" Then
                            Throw New Exception("er_RecuperaAssoggettamentoIva_" & oRiga.Chiave)
                        End If
                        Dim PrezzoDaRigaDDT As Decimal = FunzioniDDTVendita.CalcolaPrezzoScontatoRigaDDT(oRiga)
                        Dim PrezzoScontatoDaFattura As Decimal
                        PrezzoScontatoDaFattura = PrezzoDaRigaDDT
                        ' Price in invoice currency, rounded to 6 decimals, e.g. 12.345 / 1.1 =
                        ' 11.2227272... becomes 11.222727.
                        PrezzoScontatoDaFattura = Round(Decimal.Divide(PrezzoDaRigaDDT, Cambio), 6, MidpointRounding.AwayFromZero)
                        Dim TotRigaVA As Decimal = Decimal.Multiply(PrezzoDaRigaDDT, oRiga.QuantitaVendita)
                        ' Row total in company currency, rounded to 2 decimals away from zero,
                        ' e.g. 12.345 x 2 = 24.69.
                        TotRigaVA = Round(TotRigaVA, 2, MidpointRounding.AwayFromZero)
                        Dim TotRigaVAconvertito As Decimal = Decimal.Multiply(PrezzoScontatoDaFattura, oRiga.QuantitaVendita)
                        ' Converted total is built from the already rounded converted price, e.g.
                        ' 11.222727 x 2 = 22.445454 becomes 22.45.
                        TotRigaVAconvertito = Round(TotRigaVAconvertito, 2, MidpointRounding.AwayFromZero)
                        Dim rigariepiloga As New FunzioniFattureVendita.RigaFattura
                        rigariepiloga.TipoRiga = oRiga.TipoRiga
                        rigariepiloga.Prodotto = oRiga.Prodotto
                        rigariepiloga.VaTot = TotRigaVA
                        rigariepiloga.VaTotVa = TotRigaVAconvertito
                        rigariepiloga.Omaggio = oRiga.Omaggio
                        rigariepiloga.CodiceIva = representANotN.Codice
                        rigariepiloga.ChiaveOrdine = oRiga.ChiaveOrdine
                        ValoreFatturaDaFattura.Add(rigariepiloga)

                        If oRiga.ChiaveOrdine > 0 Then
                            ' Prefixing a comma makes the match whole-key: for ChiaviOrdini
                            ' "12,3," the search for ",2," inside ",12,3," fails, so key 2 is
                            ' still added.
                            If ("," & ChiaviOrdini).Contains("," & oRiga.ChiaveOrdine & ",") = False Then
                                ChiaviOrdini &= oRiga.ChiaveOrdine & ","
                            End If
                            If Dicordini.ContainsKey(oRiga.ChiaveOrdine) = False Then
                                ' Header is read inside the transaction; a missing order aborts
                                ' the calculation.
                                Dim o As FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, DBDataTran, oRiga.ChiaveOrdine)
                                If o.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataOrdineVendita " & oRiga.ChiaveOrdine)
                                End If
                                Dicordini.Add(oRiga.ChiaveOrdine, o)
                            End If
                        End If

                        ' Accumulates the row's stored VaTotVa net of the DDT payment discount
                        ' percent, e.g. 200 with ScontoPagamento 2 adds 200 - 4 = 196. It uses
                        ' oRiga.VaTotVa, not the recomputed TotRigaVAconvertito.
                        SommaValVeaSuOrd += oRiga.VaTotVa - Decimal.Divide(oRiga.VaTotVa * (objDDT.ScontoPagamento), 100)
                    Next
                End If
            End If
            ' Drops the trailing comma so the list can be passed as a filter, e.g. "12,3," becomes
            ' "12,3".
            ChiaviOrdini = ChiaviOrdini.TrimEnd(",")

            Dim ValoriDiCommesse As Decimal = 0
            Dim IntestatarioLavoro As String = If(Request("cliefatt"), "").Trim
            ' The request value "modalitapagamento" is what is handed to the order row query as
            ' the destination parameter.
            Dim DestinazioneMerceLavoro As String = If(Request("modalitapagamento"), "").Trim
            If ChiaviOrdini.Trim() <> "" Then
                ' Open order rows of the invoice customer and causale, limited to product and
                ' expense line types and to the collected order keys.
                Dim oRigheOrd As ArrayList = FunzioniOrdiniVendita.RecuperaRigheOrdiniVenditaNonEvaseCompletamente(DBData, DBDataTran, IntestatarioLavoro, objCausaleVen.Codice, DestinazioneMerceLavoro, False, FunzioniCommenti.ModalitaRestituzioneNota.CostruisceRigaConTestoLibero0252, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa, 0, 0, 0, "", Nothing, Nothing, ChiaviOrdini, False, 0, Nothing, Nothing)
                ' Nothing means the query failed; an empty list is accepted and simply adds no
                ' rows.
                If oRigheOrd Is Nothing Then
                    Throw New Exception("ER_RecuperaRigheOrdiniVenditaNonEvaseCompletamente_" & IntestatarioLavoro)
                End If
                For Each oRiga As FunzioniOrdiniVendita.RigaOrdine In oRigheOrd
                    CodProdnon = ""
                    If oRiga.TipoRiga = TipoRigaCicloAttivo.SpeseOdV AndAlso If(oRiga.Prodotto, "").Trim <> "" Then
                        CodProdnon = oRiga.Prodotto
                    End If
                    ' CodProdom is not reset in this loop, so the lookup receives whatever product
                    ' code the last DDT row left in it.
                    representANotN = FunzioniListini.RecuperaAssoggettamentoIva(DBDataLocale, Request("cliefatt"), CodProdom, CodProdnon, 0, oRiga.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                    If If(representANotN.Codice, "").Trim = "" Then
                        Throw New Exception("er_RecuperaAssoggettamentoIva_" & oRiga.Chiave)
                    End If

                    Dim PrezzoScontato As Decimal = FunzioniOrdiniVendita.CalcolaPrezzoScontatoRigaOrdine(oRiga)
                    Dim PrezzoScontatoDaFattura As Decimal
                    PrezzoScontatoDaFattura = PrezzoScontato
                    ' Same conversion and rounding as for the DDT rows above.
                    PrezzoScontatoDaFattura = Round(Decimal.Divide(PrezzoScontato, Cambio), 6, MidpointRounding.AwayFromZero)

                    Dim TotRigaVA As Decimal = Decimal.Multiply(PrezzoScontato, oRiga.QuantitaVendita)
                    TotRigaVA = Round(TotRigaVA, 2, MidpointRounding.AwayFromZero)
                    Dim TotRigaVAconvertito As Decimal = Decimal.Multiply(PrezzoScontatoDaFattura, oRiga.QuantitaVendita)
                    TotRigaVAconvertito = Round(TotRigaVAconvertito, 2, MidpointRounding.AwayFromZero)
                    Dim rigariepiloga As New FunzioniFattureVendita.RigaFattura
                    rigariepiloga.TipoRiga = oRiga.TipoRiga
                    rigariepiloga.Prodotto = oRiga.Prodotto
                    rigariepiloga.VaTot = TotRigaVA
                    rigariepiloga.VaTotVa = TotRigaVAconvertito
                    rigariepiloga.Omaggio = oRiga.Omaggio
                    rigariepiloga.CodiceIva = representANotN.Codice
                    ' Only order rows carry ProporzionaValoreSuFatt; DDT rows keep the type's
                    ' default for it.
                    rigariepiloga.ProporzionaValoreSuFatt = oRiga.ProporzionaValoreSuFatt
                    rigariepiloga.ChiaveOrdine = oRiga.ChiaveOrdine

                    ValoreFatturaDaFattura.Add(rigariepiloga)

                    '------solo per valore da agg controllo
                    'per calcolare se il costo delle commesse aperte supera il limite di costi da considerare 
                    Dim appScontoPag As Boolean = False
                    ' Only expense rows can have the payment discount applied, depending on the
                    ' flag on their expense item.
                    If oRiga.TipoRiga = TipoRigaCicloAttivo.SpeseOdV Then
                        Dim vds As FunzioniAnagrafiche.VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DBData, DBDataTran, oRiga.Prodotto)
                        If If(vds.Codice, "").Trim = "" Then
                            Throw New Exception("er_RecuperaVoceDiSpesa_" & oRiga.Prodotto)
                        End If
                        appScontoPag = vds.appScontoPag
                    End If

                    ' ValoriDiCommesse uses the order row's own VaTotVA, independent of the
                    ' rounding and reapportioning done on the summary rows.
                    ValoriDiCommesse = ValoriDiCommesse + oRiga.VaTotVA
                    If appScontoPag = True Then
                        ' The lookup cannot miss for rows returned by the query, because the query
                        ' was filtered by ChiaviOrdini, whose keys were all added to Dicordini.
                        ' For example, VaTotVA 500 with an order discount of 2 subtracts 10.
                        ValoriDiCommesse -= Decimal.Divide(oRiga.VaTotVA * Dicordini(oRiga.ChiaveOrdine).ScontoPagamento, 100)
                    End If
                Next

            End If

            '----------------------ho finito le rige . ora vedo lo sconto pagamento----------------------------------------
            'se ho tolto le spese non posso ricalcolare lo sconto pagamento altrimenti non torna e poi la liquidazione sballa
            Dim ScontoPagFattura As Decimal = 0
            Dim ScontoPagamentoTestata As Decimal = 0
            ' Header payment discount percentage, parsed like the exchange rate; empty means 0.
            If If(Request("scontopagamento"), "").Trim <> "" Then ScontoPagamentoTestata = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim TipoScontoPagamento As FunzioniModalitaPagamento.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.SCORPOROIVA
            ' The integer from the request is converted straight to the enum; without a value
            ' SCORPOROIVA is used.
            If If(Request("tiposcontopagamento"), "").Trim <> "" Then TipoScontoPagamento = CInt(Request("tiposcontopagamento"))


            '-----------------------adesso ho tutto ricalcolo
            '-------aggiungo conti in locale per poter ricalcolare lo sconto pagamento
            If True Then
                ' The in-memory header carries only the fields the two calculations below read
                ' (customer, discount type and percent, exchange rate, VAT exemption); it is never
                ' saved.
                Dim fatturaAppoggio As New FunzioniFattureVendita.TestataFatturaVendita : fatturaAppoggio.IntestatarioOriginale = IntestatarioLavoro : fatturaAppoggio.tipoScontoPag = TipoScontoPagamento : fatturaAppoggio.ScontoPagamento = ScontoPagamentoTestata : fatturaAppoggio.Cambio = Cambio : fatturaAppoggio.EsenzioneIva = EsenzioneIva
                ' Must run before the sum below, so the total reflects the reapportioned expense
                ' values.
                If CalcolaRiproprozionaSpese(DBData, DBDataTran, ValoreFatturaDaFattura, fatturaAppoggio) = False Then
                    Throw New Exception("er_CalcolaRiproprozionaSpese")
                End If

                For Each oRiga As FunzioniFattureVendita.RigaFattura In ValoreFatturaDaFattura
                    ' Example: summary rows of 600, 300 and 100 give a total of 1000.
                    ValoreDaPorareSullaCommessa += oRiga.VaTotVa
                Next
                'qui NON faccio scorproa spese perch 誳ono gi祖tate aggiunte 
                If CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBDataLocale, ScontoPagFattura, fatturaAppoggio, ValoreFatturaDaFattura, False, objCausaleVen, Cambio, ScontoPagamentoTestata, TipoScontoPagamento) = False Then
                    Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                End If

                '---adesso a ValoreDaAgg ho il valore con sconto pagamento scorporato dall'iva
                ValoreDaAgg = ValoreDaPorareSullaCommessa - ScontoPagFattura - SommaValVeaSuOrd
                ' With 'ORDVEN' also requested, ValoriDiCommesse of 500 brings the example down to
                ' 180.
                If TipiBlocDaAnaliz.Contains("'ORDVEN'") = True Then
                    ValoreDaAgg = ValoreDaAgg - ValoriDiCommesse
                End If
                'end fatto per le righe
            End If

            ' Success is signalled by the empty string; the result travels back only through
            ' ValoreDaAgg.
            Return ""
        Catch ex As Exception
            ' The exception is logged against the current user and then replaced by a fixed code,
            ' so callers see only the code.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi creafatturadaddt"
        Finally
            ' ConnectionState.Closed is zero, so any other state counts as true and the connection
            ' gets closed.
            If DBDataLocale.State Then DBDataLocale.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same calculation as the DDT version, but the source rows come from an allestimento and are
    ''' priced from their nine discount fields. The source row sum is subtracted only when 'ALLVEN'
    ''' is requested.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_CreaFatturaDaAllestimento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        Dim DBDataLocale As New OdbcConnection
        Try
            DBDataLocale.ConnectionString = Login.DBAziendaString
            DBDataLocale.Open()

            ' A local instance with the same name as its type; the allestimento calls below go
            ' through this instance, built with the current Login.
            Dim FunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login)

            ' Checked after opening the local connection, so the Finally still closes it on this
            ' early return.
            If TipiBlocDaAnaliz.Contains("'FATVEN'") = False Then Return ""
            'qui NON potr窎 mai esserci tipo 4 ovvero totale

            Dim EsenzioneIva As Integer = 0
            If If(Request("esenzioneiva"), "") <> "" Then EsenzioneIva = Integer.Parse(If(Request("esenzioneiva"), ""))
            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, If(Request("causale"), ""))
            If If(objCausaleVen.Codice, "").Trim = "" Then Throw New Exception("er_objCausaleVen")
            '****ATTENZIONE
            'se parametro che dice di sommare le righe di una vicendita filtrando per quella e non per qualunque allora il filtro sulle causali va fatto sull'id
            'in modo da non filtrare
            Dim CausaleDaAnalizzare As String = If(Request("causale"), "")
            ' Same parameter rule as in the DDT version; CausaleDaAnalizzare is not used by the
            ' allestimento row query below.
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) = True Then
                CausaleDaAnalizzare = ""
            End If
            Dim Cambio As Decimal = 1
            ' Same comma-to-dot parsing, e.g. "0,95" becomes 0.95.
            If If(Request("cambio"), "").Trim <> "" Then Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)
            ' Zero is replaced by 1 so the price divisions cannot fail.
            If Cambio = 0 Then Cambio = 1
            '------TOTALE CON SCONTO PAGAMETO
            Dim ScontoPagamentoTestata As Decimal = 0
            ' Read here already, but used only when building the temporary header after both
            ' loops.
            If If(Request("scontopagamento"), "").Trim <> "" Then ScontoPagamentoTestata = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim TipoScontoPagamento As FunzioniModalitaPagamento.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.SCORPOROIVA
            ' The request integer is cast straight to the enum; SCORPOROIVA is the default.
            If If(Request("tiposcontopagamento"), "").Trim <> "" Then TipoScontoPagamento = CInt(Request("tiposcontopagamento"))

            'per avere il tatale della fattura da confrontare con il costo della commessa, ci saranno anche valori negtivi 
            'dovuti a sconti a pie di fattura , SommaValVeaSuOrd SommaValVeaNNSuOrd SommaValVeaNNResiduoSuOrd
            'li sommo ma non gli calcolo lo sconto pagamento
            Dim SommaValVeaSuOrd As Decimal = 0
            Dim CodProdom As String = ""
            Dim CodProdnon As String = ""
            ' Filled only after CalcolaRiproprozionaSpese, from the summary rows.
            Dim ValoreDaPorareSullaCommessa As Decimal = 0


            ' Collects the allestimento rows and then the linked order rows for the expense and
            ' discount calculations.
            Dim ValoreFatturaDaFattura As New Generic.List(Of FunzioniFattureVendita.RigaFattura)
            Dim representANotN As FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim ChiaviOrdini As String = ""

            ' Caches order headers so the order loop can read each order's ScontoPagamento.
            Dim Dicordini As New Generic.Dictionary(Of Integer, FunzioniOrdiniVendita.TestataOrdineVendita)

            '-----------------------------------costruisco la riga per la fattura
            If True Then
                ' A missing allestimento (Chiave <= 0) aborts the calculation with its key in the
                ' message.
                Dim objAll As FunzioniAllestimentiVendita.TestataAllestimentoVendita = FunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita(DBData, DBDataTran, Request("chiaveallestimento"))
                If objAll.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & Request("chiaveallestimento"))
                End If
                ' All rows of this allestimento are read, with no causale filter.
                Dim oRighe As ArrayList = FunzioniAllestimentiVendita.RecuperaRigheAllestimentoVendita(DBData, DBDataTran, objAll.Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Nessuno, 0, "", True)
                If oRighe IsNot Nothing AndAlso oRighe IsNot DBNull.Value AndAlso oRighe.Count > 0 Then
                    For Each oRiga As FunzioniAllestimentiVendita.RigaAllestimento In oRighe
                        CodProdom = ""
                        If oRiga.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso If(oRiga.Prodotto, "").Trim <> "" Then
                            CodProdom = oRiga.Prodotto
                        End If
                        ' CodProdnon is still "" here, so only the product code affects the lookup
                        ' for these rows.
                        representANotN = FunzioniListini.RecuperaAssoggettamentoIva(DBDataLocale, Request("cliefatt"), CodProdom, CodProdnon, 0, oRiga.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                        If If(representANotN.Codice, "").Trim = "" Then
                            Throw New Exception("er_RecuperaAssoggettamentoIva_" & oRiga.Chiave)
                        End If
                        ' Net unit price from list price and nine cascading discount fields,
                        ' passed in order 1 to 9.
                        Dim PrezzoAllestimentoScontato As Decimal = FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(oRiga.PrezzoVendita, oRiga.Sconto1, oRiga.Sconto2, oRiga.Sconto3, oRiga.Sconto4, oRiga.Sconto5, oRiga.Sconto6, oRiga.Sconto7, oRiga.Sconto8, oRiga.Sconto9)
                        ' Gift rows are zeroed here explicitly, so they add nothing to either
                        ' total.
                        If oRiga.Omaggio Then PrezzoAllestimentoScontato = 0
                        Dim PrezzoScontatoDaFattura As Decimal
                        PrezzoScontatoDaFattura = PrezzoAllestimentoScontato
                        ' Example: net price 50 with exchange rate 0.95 gives 52.631579 after
                        ' rounding to 6 decimals.
                        PrezzoScontatoDaFattura = Round(Decimal.Divide(PrezzoAllestimentoScontato, Cambio), 6, MidpointRounding.AwayFromZero)

                        Dim TotRigaVA As Decimal = Decimal.Multiply(PrezzoAllestimentoScontato, oRiga.QuantitaVendita)
                        ' Company-currency total rounded to cents, e.g. 50 x 3 = 150.00.
                        TotRigaVA = Round(TotRigaVA, 2, MidpointRounding.AwayFromZero)
                        Dim TotRigaVAconvertito As Decimal = Decimal.Multiply(PrezzoScontatoDaFattura, oRiga.QuantitaVendita)
                        ' Converted total from the rounded converted price, e.g. 52.631579 x 3 =
                        ' 157.894737 becomes 157.89.
                        TotRigaVAconvertito = Round(TotRigaVAconvertito, 2, MidpointRounding.AwayFromZero)
                        Dim rigariepiloga As New FunzioniFattureVendita.RigaFattura
                        rigariepiloga.TipoRiga = oRiga.TipoRiga
                        rigariepiloga.Prodotto = oRiga.Prodotto
                        rigariepiloga.VaTot = TotRigaVA
                        rigariepiloga.VaTotVa = TotRigaVAconvertito
                        rigariepiloga.Omaggio = oRiga.Omaggio
                        rigariepiloga.CodiceIva = representANotN.Codice
                        rigariepiloga.ChiaveOrdine = oRiga.ChiaveOrdine

                        ValoreFatturaDaFattura.Add(rigariepiloga)

                        If oRiga.ChiaveOrdine > 0 Then
                            ' Whole-key match on the comma-separated list, so order 5 is not
                            ' mistaken for an existing 15 or 25.
                            If ("," & ChiaviOrdini).Contains("," & oRiga.ChiaveOrdine & ",") = False Then
                                ChiaviOrdini &= oRiga.ChiaveOrdine & ","
                            End If
                            If Dicordini.ContainsKey(oRiga.ChiaveOrdine) = False Then
                                ' Each distinct order header is read once; a missing one aborts
                                ' the calculation.
                                Dim o As FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, DBDataTran, oRiga.ChiaveOrdine)
                                If o.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataOrdineVendita " & oRiga.ChiaveOrdine)
                                End If
                                Dicordini.Add(oRiga.ChiaveOrdine, o)
                            End If
                        End If

                        ' Each row's stored VaTotVa net of the allestimento payment discount
                        ' percent, e.g. 400 at 2.5 adds 390.
                        SommaValVeaSuOrd += oRiga.VaTotVa - Decimal.Divide(oRiga.VaTotVa * (objAll.ScontoPagamento), 100)
                    Next
                End If
            End If
            ' Trailing comma removed before the list is used as a filter.
            ChiaviOrdini = ChiaviOrdini.TrimEnd(",")

            '-------------------------ora aggiungo le spese presenti sulle commesse associate che non hanno ancora 
            Dim ValoriDiCommesse As Decimal = 0

            Dim IntestatarioLavoro As String = If(Request("cliefatt"), "").Trim
            ' The request value "modalitapagamento" is passed to the order query as the
            ' destination parameter.
            Dim DestinazioneMerceLavoro As String = If(Request("modalitapagamento"), "").Trim
            If ChiaviOrdini.Trim() <> "" Then
                ' Same open order row query as in the DDT version, limited to the collected order
                ' keys.
                Dim oRigheOrd As ArrayList = FunzioniOrdiniVendita.RecuperaRigheOrdiniVenditaNonEvaseCompletamente(DBData, DBDataTran, IntestatarioLavoro, objCausaleVen.Codice, DestinazioneMerceLavoro, False, FunzioniCommenti.ModalitaRestituzioneNota.CostruisceRigaConTestoLibero0252, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa, 0, 0, 0, "", Nothing, Nothing, ChiaviOrdini, False, 0, Nothing, Nothing)
                If oRigheOrd Is Nothing Then
                    ' Nothing signals a failed query; an empty list adds no rows.
                    Throw New Exception("Ee_RecuperaRigheOrdiniVenditaNonEvaseCompletamente_" & IntestatarioLavoro)
                End If
                For Each oRiga As FunzioniOrdiniVendita.RigaOrdine In oRigheOrd
                    CodProdnon = ""
                    If oRiga.TipoRiga = TipoRigaCicloAttivo.SpeseOdV AndAlso If(oRiga.Prodotto, "").Trim <> "" Then
                        CodProdnon = oRiga.Prodotto
                    End If
                    ' CodProdom keeps the value set by the last allestimento row, since this loop
                    ' resets only CodProdnon.
                    representANotN = FunzioniListini.RecuperaAssoggettamentoIva(DBDataLocale, Request("cliefatt"), CodProdom, CodProdnon, 0, oRiga.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                    If If(representANotN.Codice, "").Trim = "" Then
                        Throw New Exception("er_RecuperaAssoggettamentoIva_" & oRiga.Chiave)
                    End If

                    ' Net price comes from the order row's own discount logic, not the nine-field
                    ' formula used above.
                    Dim PrezzoScontato As Decimal = FunzioniOrdiniVendita.CalcolaPrezzoScontatoRigaOrdine(oRiga)
                    Dim PrezzoScontatoDaFattura As Decimal
                    PrezzoScontatoDaFattura = PrezzoScontato
                    PrezzoScontatoDaFattura = Round(Decimal.Divide(PrezzoScontato, Cambio), 6, MidpointRounding.AwayFromZero)

                    Dim TotRigaVA As Decimal = Decimal.Multiply(PrezzoScontato, oRiga.QuantitaVendita)
                    TotRigaVA = Round(TotRigaVA, 2, MidpointRounding.AwayFromZero)
                    Dim TotRigaVAconvertito As Decimal = Decimal.Multiply(PrezzoScontatoDaFattura, oRiga.QuantitaVendita)
                    TotRigaVAconvertito = Round(TotRigaVAconvertito, 2, MidpointRounding.AwayFromZero)
                    Dim rigariepiloga As New FunzioniFattureVendita.RigaFattura
                    rigariepiloga.TipoRiga = oRiga.TipoRiga
                    rigariepiloga.Prodotto = oRiga.Prodotto
                    rigariepiloga.VaTot = TotRigaVA
                    rigariepiloga.VaTotVa = TotRigaVAconvertito
                    rigariepiloga.Omaggio = oRiga.Omaggio
                    rigariepiloga.CodiceIva = representANotN.Codice
                    ' Only order rows pass this flag on to the expense reapportioning.
                    rigariepiloga.ProporzionaValoreSuFatt = oRiga.ProporzionaValoreSuFatt
                    rigariepiloga.ChiaveOrdine = oRiga.ChiaveOrdine

                    ValoreFatturaDaFattura.Add(rigariepiloga)

                    '------solo per valore da agg controllo
                    'per calcolare se il costo delle commesse aperte supera il limite di costi da considerare 
                    Dim appScontoPag As Boolean = False
                    ' Whether an expense row gets the payment discount depends on its expense
                    ' item.
                    If oRiga.TipoRiga = TipoRigaCicloAttivo.SpeseOdV Then
                        Dim vds As FunzioniAnagrafiche.VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DBData, DBDataTran, oRiga.Prodotto)
                        If If(vds.Codice, "").Trim = "" Then
                            Throw New Exception("er_RecuperaVoceDiSpesa_" & oRiga.Prodotto)
                        End If
                        appScontoPag = vds.appScontoPag
                    End If

                    ' Example: an expense row of 300 adds 300, then loses 6 if its order discount
                    ' is 2 and the item applies it.
                    ValoriDiCommesse = ValoriDiCommesse + oRiga.VaTotVA
                    If appScontoPag = True Then
                        ' Every order row belongs to one of the collected keys, so the header is
                        ' always in Dicordini.
                        ValoriDiCommesse -= Decimal.Divide(oRiga.VaTotVA * Dicordini(oRiga.ChiaveOrdine).ScontoPagamento, 100)
                    End If
                Next
            End If


            '----------------------ho finito le rige . ora vedo lo sconto pagamento----------------------------------------
            'se ho tolto le spese non posso ricalcolare lo sconto pagamento altrimenti non torna e poi la liquidazione sballa
            Dim ScontoPagFattura As Decimal = 0


            '-----------------------adesso ho tutto ricalcolo
            '-----------------------aggiungo conti in locale per poter ricalcolare lo sconto pagamento
            If True Then
                ' Temporary header that carries only what the two calculations need; it is never
                ' saved.
                Dim fatturaAppoggio As New FunzioniFattureVendita.TestataFatturaVendita : fatturaAppoggio.IntestatarioOriginale = IntestatarioLavoro : fatturaAppoggio.tipoScontoPag = TipoScontoPagamento : fatturaAppoggio.ScontoPagamento = ScontoPagamentoTestata : fatturaAppoggio.Cambio = Cambio : fatturaAppoggio.EsenzioneIva = EsenzioneIva
                ' Reapportioning runs before the sum so the total uses the adjusted row values.
                If CalcolaRiproprozionaSpese(DBData, DBDataTran, ValoreFatturaDaFattura, fatturaAppoggio) = False Then
                    Throw New Exception("er_CalcolaRiproprozionaSpese")
                End If

                For Each oRiga As FunzioniFattureVendita.RigaFattura In ValoreFatturaDaFattura
                    ' Sum of the converted row totals after reapportioning.
                    ValoreDaPorareSullaCommessa += oRiga.VaTotVa
                Next
                'qui NON faccio scorproa spese perch 誳ono gi祖tate aggiunte 
                If CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBDataLocale, ScontoPagFattura, fatturaAppoggio, ValoreFatturaDaFattura, False, objCausaleVen, Cambio, ScontoPagamentoTestata, TipoScontoPagamento) = False Then
                    Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                End If
                '---adesso a ValoreDaAgg ho il valore con sconto pagamento scorporato dall'iva

                ValoreDaAgg = ValoreDaPorareSullaCommessa - ScontoPagFattura
                ' Example: total 1000, payment discount 20, SommaValVeaSuOrd 390 gives 970 - 390 =
                ' 580 only when 'ALLVEN' is requested; otherwise it stays 980.
                If TipiBlocDaAnaliz.Contains("'ALLVEN'") = True Then ValoreDaAgg = ValoreDaAgg - SommaValVeaSuOrd
                ' With 'ORDVEN' requested, the open order values are subtracted as well.
                If TipiBlocDaAnaliz.Contains("'ORDVEN'") = True Then
                    ValoreDaAgg = ValoreDaAgg - ValoriDiCommesse
                End If
            End If
            'end fatto per le righe

            Return ""

        Catch ex As Exception
            ' Logged with the current user; the caller receives only the fixed code.
            Utility.LogRecord(ex, Login.Utente)
            ' ValoreDaAgg keeps the caller's value, because it is assigned only after every step
            ' that can throw.
            Return "er_controllablocchi creafatturaallestimento"
        Finally
            ' Any state other than Closed (zero) is treated as open and closed here.
            If DBDataLocale.State Then DBDataLocale.Close()
        End Try

    End Function

End Class
