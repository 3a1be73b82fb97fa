Imports System.Web
Imports TelnoVan.TelnoVan

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    'Dichiarazione variabili globali

#Region "Blocchi & operazioni da eseguire"
    ''' <summary>
    ''' Controlla il valore dei blocchi selezionati
    ''' </summary>
    ''' <param name="DBData">Connessione ai DB</param>
    ''' <param name="DBDataTran">Tansazione in essere</param>
    ''' <param name="TipiBlocDaAnaliz">Punto della modifica/trasformazione in esame</param>
    ''' <param name="ValoreDaAgg">Valore recuperato al termine dei controlli, non coerente con quanto sopra spiegato per agg/trans/mod</param>
    Private Function ControllaBlocchi_ValDaAgg_TrasformaTransito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        ' Returns "" both on success and when there is nothing to add. ValoreDaAgg is written only
        ' when FATVEN is among the block types and pending rows exist. Any failure returns a fixed
        ' error code instead.
        Dim DBDatiParent As New Odbc.OdbcConnection
        Try
            DBDatiParent.ConnectionString = Login.DBAziendaString
            DBDatiParent.Open()

            ' The block list is matched with the quotes included, so types must appear as 'FATVEN'
            ' and 'ORDVEN'.
            Dim BlocFatt As Boolean = TipiBlocDaAnaliz.Contains("'FATVEN'")

            Dim EsenzioneIva As Integer = 0
            If (Request("esenzioneiva") & "") <> "" Then EsenzioneIva = Integer.Parse(Request("esenzioneiva") & "")

            'Nel caso BlocFatt -> VALORE DEL MAGAZZINO DA AGGIUNGERE
            If BlocFatt Then
                'Recupero le informazioni sulla causale
                Dim KeyCausale As String = Request("causale") & ""
                Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, KeyCausale)
                If (Causale.Codice & "").Trim = "" Then
                    Throw New Exception("er_objCausaleVen")
                End If

                Dim CambioIniziale As Decimal = 1
                If Login.ValutaAzienda <> Request("valuta") Then
                    Utility.CambioValuta(DBDatiParent, Login.ValutaAzienda, Request("valuta"), CInt(Request("datafattura")), 1, CambioIniziale)
                    ' A zero rate stops the calculation before any conversion by division.
                    If CambioIniziale = 0 Then Throw New Exception("er_CambioCopiaFattura")
                End If

                'recupero dell'anagrafica dell'intestatario della fattura
                Dim ClienteFatt As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBDatiParent, Request("cliefatt"), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.default, False, True)
                If (ClienteFatt.Codice & "").Trim = "" Then
                    Throw New Exception("er_objClientefatt_" + Request("cliefatt"))
                End If

                'Recupero anagrafica per le spese di spedizione
                Dim ClienteSped As PWKernel.FunzioniElementi.AnagraficaElementi = ClienteFatt
                If Request("cliefatt") <> Request("rifcliesped") Then 'Vero solo nelle trasformazioni da ddt a fatture, nel caso di un cliente con più client spedizione
                    ClienteSped = FunzioniElementi.PrelevaAnagraficaElementi(DBDatiParent, Request("rifcliesped"), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.default, False, True)
                    If (ClienteSped.Codice & "").Trim = "" Then
                        Throw New Exception("er_objClieSped_" + Request("rifcliesped"))
                    End If
                End If

                Dim CodiceProgettoInt As String = ""
                Dim CodiceProgettoEST As String = ""
                Dim Assogg As PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
                Dim TotVAIniziale As Decimal = 0
                Dim TotScontoPagIniziale As Decimal = 0
                Dim TotRimborsoSpeseVA As Decimal = 0
                Dim OrdiniCliRecuperati As New Dictionary(Of Integer, PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita)
                Dim DDTCliRecuperati As New Dictionary(Of Integer, PWKernel.FunzioniDDTVendita.TestataDDTVendita)
                Dim RigheNuovaFattura As New List(Of PWKernel.FunzioniFattureVendita.RigaFattura)
                Dim KeyCausaleFiltrare As String = KeyCausale
                ' When the parameter is true, no causale key is passed as a filter. Boolean.Parse
                ' throws on a value other than True or False.
                If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) Then KeyCausaleFiltrare = ""
                Dim RigheInTransito As ArrayList = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransito(DBData, DBDataTran, Request("intestatario"), KeyCausaleFiltrare)
                ' No pending rows means ValoreDaAgg is left untouched and the method reports
                ' success.
                If RigheInTransito.Count = 0 Then
                    Return ""
                Else
                    For Each RigaInTransito As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito In RigheInTransito

                        ' Both project codes are reset on every row, so a code from the previous
                        ' row is never reused.
                        CodiceProgettoInt = ""
                        If RigaInTransito.TipoRiga = 1 AndAlso (RigaInTransito.Prodotto & "").Trim <> "" Then CodiceProgettoInt = RigaInTransito.Prodotto

                        CodiceProgettoEST = ""
                        If RigaInTransito.TipoRiga = 2 AndAlso (RigaInTransito.Prodotto & "").Trim <> "" Then CodiceProgettoEST = RigaInTransito.Prodotto

                        'assoggettamento iva per la riga corrente
                        Assogg = FunzioniListini.RecuperaAssoggettamentoIva(DBDatiParent, Request("cliefatt"), CodiceProgettoInt, CodiceProgettoEST, 0, RigaInTransito.Omaggio)
                        If (Assogg.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaAssoggettamentoIva_" & RigaInTransito.Chiave)
                        End If

                        'calcolo dell prezzo unitario scontato
                        Dim PrezzoScont As Decimal = FunzioniFattureVendita.CalcolaPrezzoScontatoRigaFatturaInTransito(RigaInTransito)

                        'calcolo del prezzo unitario sempre in valuta di conto (nella fatture, il prezzo unitario deve sempre essere in valuta di fattura, quindi così è coerente con tutti la gestione anche della fatturazione differita / ordini
                        Dim PrezzoScontVA As Decimal = PrezzoScont
                        If CambioIniziale = 0 Then
                            CambioIniziale = 1
                        Else
                            ' Converts the invoice-currency price to company currency by dividing
                            ' by the rate, at 6 decimals. Example: 110 at rate 1.1 gives
                            ' 100.000000.
                            PrezzoScontVA = Math.Round(PrezzoScont / CambioIniziale, 6, MidpointRounding.AwayFromZero)
                        End If

                        'calcolo dei totali di riga con prezzo unitario scontato ( TOT VAL FAT = arrotondamento sul prodotto (imponibile scontato * quantita) e successo arrotondamento
                        Dim VaTot As Decimal = Math.Round(PrezzoScont * RigaInTransito.QuantitaVendita, 2, MidpointRounding.AwayFromZero)
                        Dim VaTotVa As Decimal = Math.Round(PrezzoScontVA * RigaInTransito.QuantitaVendita, 2, MidpointRounding.AwayFromZero)

                        'nella nuove fatture le righe hanno già prezzi ed importi scontati. Quindi creo le singole righe unitarie della nuova fattura con gli eventuali importi e prezzi scontati

                        Dim NuovaRiga As New PWKernel.FunzioniFattureVendita.RigaFattura
                        NuovaRiga.TipoRiga = RigaInTransito.TipoRiga
                        NuovaRiga.Prodotto = RigaInTransito.Prodotto
                        NuovaRiga.VaTot = VaTot
                        NuovaRiga.VaTotVa = VaTotVa
                        NuovaRiga.Omaggio = RigaInTransito.Omaggio
                        NuovaRiga.CodiceIva = Assogg.Codice
                        NuovaRiga.ProporzionaValoreSuFatt = RigaInTransito.ProporzionaValoreSuFatt
                        NuovaRiga.ChiaveOrdine = RigaInTransito.ChiaveOrdine
                        RigheNuovaFattura.Add(NuovaRiga)

                        'recupero i totali dai singoli DDT/ORDINI RICOLLEGATIRecupero le informazioni dell'ordine
                        If RigaInTransito.ChiaveOrdine > 0 AndAlso RigaInTransito.ChiaveDDT = 0 AndAlso RigaInTransito.ProporzionaValoreSuFatt = 0 Then

                            'recupero i dati dell'ordine
                            Dim OrdineRiga As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = Nothing
                            ' Order headers are cached by key so each order is read once per call.
                            If OrdiniCliRecuperati.ContainsKey(RigaInTransito.ChiaveOrdine) = False Then
                                OrdineRiga = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, DBDataTran, RigaInTransito.ChiaveOrdine)
                                ' A key of zero or less means the header was not found.
                                If OrdineRiga.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataOrdineVendita " & RigaInTransito.ChiaveOrdine)
                                Else
                                    OrdiniCliRecuperati.Add(RigaInTransito.ChiaveOrdine, OrdineRiga)
                                End If
                            Else
                                OrdineRiga = OrdiniCliRecuperati.Item(RigaInTransito.ChiaveOrdine)
                            End If

                            'recupero i dati della riga
                            Dim RigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, DBDataTran, RigaInTransito.ChiaveRigaOrdine)
                            If RigaOrdine.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineVendita " & RigaInTransito.ChiaveRigaOrdine)
                            Else
                                TotScontoPagIniziale += RigaOrdine.VaTotVA - (RigaOrdine.VaTotVA * OrdineRiga.ScontoPagamento / 100)
                            End If

                        End If

                        ' DDT rows add the DDT line value net of the DDT payment discount. These
                        ' amounts are subtracted from the result at the end.
                        If RigaInTransito.ChiaveDDT > 0 Then

                            'recupero i dati della testata del ddt
                            Dim DDTRiga As PWKernel.FunzioniDDTVendita.TestataDDTVendita = Nothing
                            ' DDT headers are cached by key in the same way.
                            If DDTCliRecuperati.ContainsKey(RigaInTransito.ChiaveDDT) = False Then
                                DDTRiga = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, DBDataTran, RigaInTransito.ChiaveDDT)
                                If DDTRiga.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataDDTVendita " & RigaInTransito.ChiaveDDT)
                                Else
                                    DDTCliRecuperati.Add(RigaInTransito.ChiaveDDT, DDTRiga)
                                End If
                            Else
                                DDTRiga = DDTCliRecuperati.Item(RigaInTransito.ChiaveDDT)
                            End If

                            'recupero tutto ciò che riguarda le spese di trasporto corrente
                            Dim RigaDDTVendita As PWKernel.FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, DBDataTran, RigaInTransito.ChiaveRigaDDT, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                            TotRimborsoSpeseVA += RigaDDTVendita.VaTotVa - (RigaDDTVendita.VaTotVa * DDTRiga.ScontoPagamento / 100)

                        End If

                    Next
                End If

                'recupero dei dati relativi alle modalita di pagamento utilizzati nella fattura destinazione
                Dim ScontoPag As Decimal = 0
                ' Commas are replaced with points before parsing with FormatoDecimali, so a comma
                ' typed as the decimal separator is accepted.
                If (Request("scontopagamento") & "").Trim <> "" Then ScontoPag = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
                Dim tipoScontoPag As PWKernel.FunzioniModalitaPagamento.tipoScontoPag = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScoperto 'Modificato il dicembre 2019 (vedi descrizione della Modifica)
                If (Request("tiposcontopagamento") & "").Trim <> "" Then tipoScontoPag = CInt(Request("tiposcontopagamento"))
                Dim vaScontoPag As Decimal = Nothing
                Dim IntestFatt As String = (Request("cliefatt") & "").Trim

                'creo una testata virtuale (mi serve solo per passare i parametri alla funzione)
                Dim TestataVirtuale As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
                TestataVirtuale.IntestatarioOriginale = IntestFatt
                TestataVirtuale.tipoScontoPag = tipoScontoPag
                TestataVirtuale.ScontoPagamento = ScontoPag
                TestataVirtuale.Cambio = CambioIniziale
                TestataVirtuale.EsenzioneIva = EsenzioneIva

                ' Runs before the totals loop, so the loop sums the rows as this call leaves them.
                If Not CalcolaRiproprozionaSpese(DBData,
                                                 DBDataTran,
                                                 RigheNuovaFattura,
                                                 TestataVirtuale) Then
                    Throw New Exception("er_CalcolaRiproprozionaSpese")
                End If

                Dim TotRicaricoPagEsteroOrd As Decimal = 0
                For Each riganuova As PWKernel.FunzioniFattureVendita.RigaFattura In RigheNuovaFattura
                    TotVAIniziale += riganuova.VaTotVa
                    If riganuova.ProporzionaValoreSuFatt <> 0 AndAlso riganuova.ChiaveRigaOrdine > 0 Then 'Vuol dire che l'ho caricata quindi è classificata in una delle 2 categorie indicare sotto

                        'recupero i dati della riga
                        Dim RigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, DBDataTran, riganuova.ChiaveRigaOrdine)
                        If RigaOrdine.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineVendita " & riganuova.ChiaveRigaOrdine)
                        Else
                            Dim EsclInt As Boolean = False
                            If RigaOrdine.TipoRiga = 2 Then
                                Dim VoceSpesa As PWKernel.FunzioniAnagrafiche.VoceDiSpesa = FunzioniAnagrafiche.RecuperaVoceDiSpesa(DBData, DBDataTran, RigaOrdine.Prodotto)
                                If (VoceSpesa.Codice & "").Trim = "" Then
                                    Throw New Exception("er_RecuperaVoceDiSpesa_" & RigaOrdine.Prodotto)
                                End If

                                If VoceSpesa.appScontoPag Then EsclInt = True
                            End If

                            TotRicaricoPagEsteroOrd += RigaOrdine.VaTotVA
                            If EsclInt Then
                                If OrdiniCliRecuperati.ContainsKey(RigaOrdine.ChiaveOrdine) = False Then
                                    Dim OrdineRiga As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, DBDataTran, RigaOrdine.ChiaveOrdine)
                                    If OrdineRiga.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataOrdineVendita " & RigaOrdine.ChiaveOrdine)
                                    Else
                                        OrdiniCliRecuperati.Add(RigaOrdine.ChiaveOrdine, OrdineRiga)
                                    End If
                                End If

                                ' Expense items flagged appScontoPag lose the order's payment
                                ' discount. Example: 500 at 3% leaves 485. The header comes from
                                ' the same cache used in the first loop, so each order is read at
                                ' most once.
                                TotRicaricoPagEsteroOrd -= RigaOrdine.VaTotVA * OrdiniCliRecuperati.Item(RigaOrdine.ChiaveOrdine).ScontoPagamento / 100
                            End If
                        End If
                    End If
                Next

                'calcolo del tot scontopag dei ddt selezionati
                If Not CalcolaScontoPagTotaleFattura(DBData,
                                                     DBDataTran,
                                                     DBDatiParent,
                                                     vaScontoPag,
                                                     TestataVirtuale,
                                                     RigheNuovaFattura,
                                                     False,
                                                     Causale,
                                                     CambioIniziale,
                                                     ScontoPag,
                                                     tipoScontoPag) Then
                    Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                End If

                ' Company-currency total of the new rows, less the payment discount, less DDT
                ' values. Example: 10,000 - 200 - 3,000 = 6,800.
                ValoreDaAgg = TotVAIniziale - vaScontoPag - TotRimborsoSpeseVA

                'Sono sempre già al netto del scontopag
                If TipiBlocDaAnaliz.Contains("'ORDVEN'") Then
                    ' Example: 6,800 left from the line above, with 980 of order rows and 485 of
                    ' proportioned order rows, gives 6,800 - 1,465 = 5,335.
                    ValoreDaAgg -= (TotScontoPagIniziale + TotRicaricoPagEsteroOrd) 'Questi vanno sommati perchè nel controllo si è calcolato in negativo (es 50k euro ddt, contabilizzato 40k per superamento percentuale e ddt cancellato = 50 -40, lo deve portare a 0)
                End If

            End If

            Return ""

        Catch ex As Exception
            ' The exception is logged and turned into a fixed code. Callers must check the
            ' returned string, not ValoreDaAgg.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi trasformatransito"
        Finally
            ' Only this secondary connection is closed. DBData and its transaction stay open
            ' because they belong to the caller.
            If DBDatiParent.State <> ConnectionState.Closed Then DBDatiParent.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla il valore dei blocchi selezionati e calcola il valore da agg/trasf in mod; Valore tra -(vecchio-nuovo) e +(vecchio-nuovo)
    ''' </summary>
    ''' <param name="DBData">Connessione ai DB</param>
    ''' <param name="DBDataTran">Tansazione in essere</param>
    ''' <param name="TipiBlocDaAnaliz">Punto della modifica in esame</param>
    ''' <param name="ValoreDaAgg">Valore recuperato al termine dei controlli</param>
    Private Function ControllaBlocchi_ValDaAgg_ModificaTestata(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        Dim DBDatiParent As New Odbc.OdbcConnection
        Try
            DBDatiParent.ConnectionString = Login.DBAziendaString
            DBDatiParent.Open()

            Dim ScontoPagNew As Decimal = 0
            If (Request("scontopagamento") & "").Trim <> "" Then ScontoPagNew = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim tipoScontoPagNew As PWKernel.FunzioniModalitaPagamento.tipoScontoPag = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScoperto 'Modificato il dicembre 2019 (vedi descrizione della Modifica)
            If (Request("tiposcontopagamento") & "").Trim <> "" Then tipoScontoPagNew = CInt(Request("tiposcontopagamento"))
            Dim CambioNuovo As Decimal = 1
            ' Defaults to 1 when no rate is sent. A rate of 0 makes the Decimal divisions below
            ' throw DivideByZeroException, and the method then returns the error code.
            If (Request("cambio") & "").Trim <> "" Then CambioNuovo = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)

            'recupero dei dati della testata della fattura correntemente archiviata nel dataBase
            Dim FattDaModif As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, CInt(Request("chiavefattura")))
            If FattDaModif.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
            End If

            'analizzo anche lo sconto pag precedente ritagliandomi 2 scenari difersi
            Dim ScontoPagOld As Decimal = 0
            ' With PercentualeSuScopertoALL and a typed total on the form, the typed amount is
            ' used. Otherwise the amount stored on the invoice is used.
            If tipoScontoPagNew = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScopertoALL AndAlso (Request("totalescontopagamento") & "").Trim <> "" Then ScontoPagOld = Decimal.Parse(Request("totalescontopagamento").Replace(",", "."), FormatoDecimali) Else ScontoPagOld = FattDaModif.vaScontoPag

            Dim BlocFatt As Boolean = TipiBlocDaAnaliz.Contains("'FATVEN'")

            ' True when the percentage changed, when the type moves into or out of
            ' PercentualeSuScopertoALL, or when both are ALL and the typed total differs from the
            ' stored one after rounding to NumeroDecimaliTotali. Example: 12.3449 against 12.34
            ' with 2 decimals rounds to 12.34 on both sides, so they count as equal.
            Dim VaScontoPagDiversi As Boolean = Not ((ScontoPagNew = FattDaModif.ScontoPagamento) AndAlso
                                                Not (tipoScontoPagNew = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScopertoALL AndAlso FattDaModif.tipoScontoPag <> PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScopertoALL) AndAlso
                                                Not (tipoScontoPagNew <> PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScopertoALL AndAlso FattDaModif.tipoScontoPag = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScopertoALL)) OrElse
                                                (tipoScontoPagNew = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScopertoALL AndAlso
                                                    FattDaModif.tipoScontoPag = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScopertoALL AndAlso
                                                    Math.Round(FattDaModif.vaScontoPag, NumeroDecimaliTotali) <> Math.Round(ScontoPagOld, NumeroDecimaliTotali))

            ' An exact decimal comparison, so any change to the rate triggers the recalculation.
            Dim CambioDiverso As Boolean = CambioNuovo <> FattDaModif.Cambio

            'Nel caso BlocFatt -> VALORE DEL MAGAZZINO DA AGGIUNGERE E DA REGISTRARE NEL CG
            If BlocFatt AndAlso (VaScontoPagDiversi OrElse CambioDiverso) Then

                'Recupero le informazioni sulla causale
                Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, FattDaModif.Causale)
                If (Causale.Codice & "").Trim = "" Then
                    Throw New Exception("er_objCausaleVen")
                End If

                'Calcolo sconto pagamento sulla fattura Vecchia rapportata al cambio attuale
                '   se gli sconti possono variare le matematica diventa più complessa e devo fare dei ricalcoli dei singoli importi di riga
                '   se lo sconto pagamento non può variare ho solo la differenza del cambio e non ho necessità di fare ricalcolo di importi, posso prendere
                '       quanto contabilizzato ed applicare una formula
                Dim VaScontoPagFattOldVA As Decimal = 0
                ' Both old and new type are PercentualeSuScopertoALL and the typed total differs.
                ' No row recalculation is done: the request value is converted with the new rate.
                If tipoScontoPagNew = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScopertoALL AndAlso
                   FattDaModif.tipoScontoPag = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.PercentualeSuScopertoALL AndAlso
                   Math.Round(FattDaModif.vaScontoPag, NumeroDecimaliTotali) <> Math.Round(ScontoPagOld, NumeroDecimaliTotali) Then
                    VaScontoPagFattOldVA = ScontoPagOld / CambioNuovo
                Else
                    'Controllo se:
                    If VaScontoPagDiversi Then 'FATT NEW: ho cambiato lo sconto pag
                        ' The new discount is recomputed from the stored invoice with an empty row
                        ' list and the new rate, percentage and type.
                        If Not CalcolaScontoPagTotaleFattura(DBData,
                                                             DBDataTran,
                                                             DBDatiParent,
                                                             VaScontoPagFattOldVA,
                                                             FattDaModif,
                                                             New List(Of PWKernel.FunzioniFattureVendita.RigaFattura),
                                                             True,
                                                             Causale,
                                                             CambioNuovo,
                                                             ScontoPagNew,
                                                             tipoScontoPagNew) Then
                            Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                        End If
                        'Else: ho cambiato solo il CambioNuovo (VaScontoPagFattOldVA cambia solo per quello)
                    Else
                        ' Only the rate changed, so the stored discount, which is in invoice
                        ' currency, is converted with the new rate. Example: 50 / 1.25 = 40.
                        VaScontoPagFattOldVA = FattDaModif.vaScontoPag / CambioNuovo
                    End If
                End If

                Dim TotRimborsoSpeseVANew As Decimal = 0
                Dim TotRimborsoSpeseIntVal As Decimal = 0
                Dim righeoldfatt As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, FattDaModif.Chiave, , True, 1)
                For Each RigaDDT As PWKernel.FunzioniFattureVendita.RigaFattura In righeoldfatt
                    ' Gift rows carry no value and are skipped.
                    If RigaDDT.Omaggio = False Then
                        TotRimborsoSpeseVANew += RigaDDT.VaTotVa
                        TotRimborsoSpeseIntVal += RigaDDT.VaTot
                    End If
                Next

                'calcolo del valore sempre in valuta di conto (nella fatture, il prezzo unitario deve sempre essere in valuta di fattura, quindi così è coerente con tutti la gestione anche della fatturazione differita / ordini)
                ValoreDaAgg = (TotRimborsoSpeseIntVal / CambioNuovo) - VaScontoPagFattOldVA - (TotRimborsoSpeseVANew - (FattDaModif.vaScontoPag / FattDaModif.Cambio))

                ' For a cassa causale the sign is inverted, so the same change moves the checked
                ' value the other way.
                If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.cassa Then ValoreDaAgg = -ValoreDaAgg
            End If

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi modificatestata"
        Finally
            If DBDatiParent.State <> ConnectionState.Closed Then DBDatiParent.Close()
        End Try
    End Function

#End Region


End Class
