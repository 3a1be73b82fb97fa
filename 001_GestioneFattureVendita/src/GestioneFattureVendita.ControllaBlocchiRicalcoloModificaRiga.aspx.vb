Option Strict Off
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Works out how much the invoice total would change if prices were recalculated from the price
    ''' list, for one row or for the whole invoice. Returns "" on success and an error code on
    ''' failure, and leaves ValoreDaAgg unchanged on failure or when 'FATVEN' is not among the block
    ''' types.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_RicalcolaPrezziListino(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String

        Dim ConnessioneDati As New OdbcConnection

        Try

            ConnessioneDati.ConnectionString = Login.DBAziendaString()
            ConnessioneDati.Open()

            'Se sono qui sono sicuro che se esiste un blocco o lo è dopo aver ricalcolato i prezzi


            Dim FunzioniListini As New FunzioniListini(Login)
            Dim FunzioniDDT As New FunzioniDDTVendita(Login)


            'anagrafica e oggetto condizioni commerciali
            If TipiBlocDaAnaliz.Contains("'FATVEN'") = False Then Return ""
            Dim objOrdine As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, Request("chiavefattura"))
            If objOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
            End If
            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, objOrdine.Causale)
            If objCausaleVen.Codice.Trim = "" Then
                Throw New Exception("er_objCausaleVen")
            End If

            'Pulisco eventuali variabili dimensionate in precedenza
            'Ricalcolo il listino e il valore da aggiornare
            Dim RigheOridata As ArrayList = Nothing
            Dim RigheIdem As ArrayList = Nothing
            ' Any other azione leaves both lists Nothing, so the loops below throw and the caught
            ' error returns the error code.
            If Request("azione").Trim = "ricalcolaprezzilistinoriga" Then
                RigheOridata = New ArrayList
                Dim objRigaOriginante As FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, DBDataTran, Request("chiaveriga"), False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                If objRigaOriginante.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaFatturaVendita " & Request("chiaveriga"))
                End If
                RigheOridata.Add(objRigaOriginante)
                RigheIdem = New ArrayList
                'ricalcolo solo lo script della riga originante
                Dim righe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, objOrdine.Chiave, "", False)
                For Each tmpr As FunzioniFattureVendita.RigaFattura In righe
                    ' Every other row of the invoice is counted at its current value.
                    If tmpr.Chiave <> objRigaOriginante.Chiave Then 'le idem
                        RigheIdem.Add(tmpr)
                    End If
                Next
            ElseIf Request("azione").Trim = "ricalcolaprezzilistino" Then
                ''''''''
                ' PARTE COPIATA DA ESAMINAORDINEFORNITORE
                ''''''''
                RigheOridata = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, objOrdine.Chiave, "", False, , 1)
                If RigheOridata Is Nothing Then
                    Throw New Exception("er_RecuperaRighefatturaVendita_" & objOrdine.Chiave)
                End If
                'adesso quelle idem
                Dim StringaTipiRigheDaEscludere As String = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sfuso
                ' Note, comment and Sfuso rows are left out of the rows counted at their current
                ' value.
                RigheIdem = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, objOrdine.Chiave, "", False, , StringaTipiRigheDaEscludere)
                If RigheIdem Is Nothing Then
                    Throw New Exception("er_RecuperaRighefatturaVendita_" & objOrdine.Chiave)
                End If
            End If

            Dim listaAggiornamento As New List(Of FunzioniFattureVendita.RigaFattura)
            Dim totOr As Decimal = 0
            'listino + riorig
            For Each tmp As FunzioniFattureVendita.RigaFattura In RigheOridata
                ' Only rows with no ChiaveOrdine are repriced; rows tied to an order keep their
                ' current VaTotVa.
                If tmp.ChiaveOrdine = 0 Then
                    'ANDREBBE RICERCATO IL CLICCO SE L'INTESTATARIO DI RIGA è DIVERSO E DA FINIRE CON I PARAMETRI
                    'recupero la chiave del cliente per recuperare il listino
                    Dim DatiElemento As New FunzioniElementi.AnagraficaElementi
                    ' The price list is looked up for the original DDT holder when the row comes
                    ' from a DDT, otherwise for the row's holder.
                    If tmp.ChiaveDDT > 0 Then
                        Dim testataDDT As FunzioniDDTVendita.TestataDDTVendita = FunzioniDDT.RecuperaTestataDDTVendita(DBData, DBDataTran, tmp.ChiaveDDT)
                        If testataDDT.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataDDTVendita_" & tmp.ChiaveDDT)
                        End If
                        'provengo da ddt 
                        DatiElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, testataDDT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NoRecuperaIndirizzo, False, False, False, False, False)
                        If DatiElemento.Codice = "" Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & testataDDT.IntestatarioOriginale)
                        End If
                    Else
                        DatiElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, tmp.CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NoRecuperaIndirizzo, False, False, False, False, False)
                        If DatiElemento.Codice = "" Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & tmp.CodiceIntestatario)
                        End If
                    End If

                    Dim infolistino As FunzioniListini.Scaglione = FunzioniListini.RecuperaScaglioneValiditaAl(DBData, DBDataTran, tmp.Prodotto, objOrdine.DataFattura, tmp.QuantitaVendita, tmp.Valuta, DatiElemento.Tipo, 4, DatiElemento.Codice, "", False, tmp.Magazzino, tmp.UMVendita, 0)
                    ' When no price bracket is found, the row keeps its current value.
                    If infolistino.Chiave > 0 Then
                        Dim ListinoDaUsare As FunzioniListini.ListinoDettagliato = FunzioniListini.CalcolaListinoDettagliato(infolistino)
                        Dim PrezzoOriginarioRiga As Decimal = ListinoDaUsare.Prezzo

                        'se ho il dettaglio da listino parametri aziendali allora controllo in vip ordini clienti e tutti quelli che eventualmente lo adottino. In caso
                        'affermativo il prezzo è per cnf che è espresso nella stessa um del listino, quindi scambio il valore dei prezzi che mi sono ricavato
                        If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso tmp.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                            Dim infoUMProdotto As FunzioniProdotti.UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, DBDataTran, tmp.Prodotto, tmp.UMVendita, True, 0)
                            If infoUMProdotto.UM.Trim = "" Then
                                Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & tmp.Prodotto & "_" & tmp.UMVendita)
                            End If
                            'siamo in un contesto multi-um abilitato, quindi il prezzo è quello espresso nell'um di vendita
                            'memorizzo il valore HP
                            PrezzoOriginarioRiga = PrezzoOriginarioRiga * infoUMProdotto.Valore
                        End If

                        Dim cambioRiga As Decimal = objOrdine.Cambio
                        Dim prezzoCambioRiga As Decimal = PrezzoOriginarioRiga
                        If Login.ValutaAzienda <> objOrdine.Valuta Then
                            prezzoCambioRiga = PrezzoOriginarioRiga / cambioRiga
                        End If
                        Dim vaUnitNetto As Decimal = FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(PrezzoOriginarioRiga, ListinoDaUsare.Sconto1, ListinoDaUsare.Sconto2, ListinoDaUsare.Sconto3, ListinoDaUsare.Sconto4, ListinoDaUsare.Sconto5, ListinoDaUsare.Sconto6, ListinoDaUsare.Sconto7, ListinoDaUsare.Sconto8, ListinoDaUsare.Sconto9)
                        'non va credo sulle idem eh! 
                        If tmp.Omaggio Then ' Gestione Omaggio = 1 finestra con dati
                            vaUnitNetto = 0
                        End If
                        Dim vaUnitNettoCambio As Decimal = vaUnitNetto
                        ' An exchange rate of 0 counts as 1, so the foreign value equals the
                        ' company-currency value.
                        If cambioRiga = 0 Then
                            'diviso 0 no
                            cambioRiga = 1
                        Else
                            ' The unit value is rounded to 6 decimals and the totals to 2, both
                            ' away from zero. Example: net 10.00, rate 1.1, quantity 3 gives
                            ' 9.090909 and a VaTotVa of 27.27, with a VaTot of 30.00.
                            vaUnitNettoCambio = Math.Round(vaUnitNetto / cambioRiga, 6, MidpointRounding.AwayFromZero)
                        End If
                        Dim vaTot As Decimal = Math.Round(vaUnitNetto * tmp.QuantitaVendita, 2, MidpointRounding.AwayFromZero)
                        Dim vaTotVa As Decimal = Math.Round(vaUnitNettoCambio * tmp.QuantitaVendita, 2, MidpointRounding.AwayFromZero)
                        ' Only the fields set here are filled on the repriced row; it has no
                        ' Chiave.
                        Dim dettaglioListinoRiga As New FunzioniFattureVendita.RigaFattura
                        dettaglioListinoRiga.Prezzo = PrezzoOriginarioRiga
                        dettaglioListinoRiga.Sconto1 = ListinoDaUsare.Sconto1
                        dettaglioListinoRiga.Sconto2 = ListinoDaUsare.Sconto2
                        dettaglioListinoRiga.Sconto3 = ListinoDaUsare.Sconto3
                        dettaglioListinoRiga.Sconto4 = ListinoDaUsare.Sconto4
                        dettaglioListinoRiga.Sconto5 = ListinoDaUsare.Sconto5
                        dettaglioListinoRiga.Sconto6 = ListinoDaUsare.Sconto6
                        dettaglioListinoRiga.Sconto7 = ListinoDaUsare.Sconto7
                        dettaglioListinoRiga.Sconto8 = ListinoDaUsare.Sconto8
                        dettaglioListinoRiga.Sconto9 = ListinoDaUsare.Sconto9
                        dettaglioListinoRiga.Omaggio = tmp.Omaggio
                        dettaglioListinoRiga.CodiceIva = tmp.CodiceIva
                        dettaglioListinoRiga.VaTot = vaTot
                        dettaglioListinoRiga.VaTotVa = vaTotVa
                        dettaglioListinoRiga.TipoRiga = tmp.TipoRiga
                        dettaglioListinoRiga.Prodotto = tmp.Prodotto
                        listaAggiornamento.Add(dettaglioListinoRiga)
                        totOr = totOr + dettaglioListinoRiga.VaTotVa
                    Else
                        'stessa riga HP cotinua a essere associata al VA della riga
                        listaAggiornamento.Add(tmp)
                        totOr = totOr + tmp.VaTotVa
                    End If
                Else
                    'stessa riga HP cotinua a essere associata al VA della riga
                    listaAggiornamento.Add(tmp)
                    totOr = totOr + tmp.VaTotVa
                End If
            Next

            'idem
            For Each tmp As FunzioniFattureVendita.RigaFattura In RigheIdem
                'stessa riga HP cotinua a essere associata al VA della riga
                listaAggiornamento.Add(tmp)
                totOr = totOr + tmp.VaTotVa
            Next


            Dim vaScontoPag As Decimal = 0
            'Calcolo sconto pagamento
            If Not CalcolaScontoPagTotaleFattura(DBData, DBDataTran, ConnessioneDati, vaScontoPag, objOrdine, listaAggiornamento, False, objCausaleVen, objOrdine.Cambio, objOrdine.ScontoPagamento, objOrdine.tipoScontoPag) Then Throw New Exception("er_CalcolaScontoPagTotaleFattura")

            Dim totIdem As Decimal = 0
            ' This is the current total of the same rows before any repricing.
            For Each tmp As FunzioniFattureVendita.RigaFattura In RigheIdem
                totIdem = totIdem + tmp.VaTotVa
            Next
            For Each tmp As FunzioniFattureVendita.RigaFattura In RigheOridata
                totIdem = totIdem + tmp.VaTotVa
            Next
            'il valore da aggiornare è la differenza tra il totale senza la riga e il totale senza la riga con prezzo rivisitato meno lo sconto pagamento
            'togliendo da questo valore lo sconto pagamento della fattura senza modifiche. Da questo corrispettivo devo togliere poi
            ValoreDaAgg = totOr - vaScontoPag - (totIdem - (objOrdine.vaScontoPag / If(objOrdine.Cambio = 0, 1, objOrdine.Cambio)))

            ' Credit notes reduce exposure, so the sign is flipped: 98 becomes -98.
            If objCausaleVen.TIPOCAUSALE = FunzioniAnagrafiche.TipoCausaleVendita.ACCREDITO Then
                'sono in un accredito quindi è opportuno invertire il segno
                ValoreDaAgg = -ValoreDaAgg
            End If


            Return ""

        Catch ex As Exception
            ' Errors are logged and turned into a code; they are not rethrown.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi ricalcolaprezzilistino"
        Finally
            ' Runs on early returns too, so the extra connection is always closed.
            If ConnessioneDati.State <> ConnectionState.Closed Then
                ConnessioneDati.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Works out how much the invoice total would change if the edited row were saved with the
    ''' values posted from the page. The return values follow the rule above.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_ModificaRiga(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String

        Dim ConnessioneDati As New OdbcConnection

        Try

            ConnessioneDati.ConnectionString = Login.DBAziendaString()
            ConnessioneDati.Open()

            'Se sono qui sono sicuro che se esiste un blocco o lo è dopo aver ricalcolato i prezzi
            'anagrafica e oggetto condizioni commerciali
            If TipiBlocDaAnaliz.Contains("'FATVEN'") = False Then Return ""

            Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale
            If Request("tiporiga").Trim <> "" Then
                ' Option Strict Off converts the posted text to the enum; text that is not numeric
                ' throws.
                TipoRiga = Request("tiporiga")
            End If

            Dim Quantita As Decimal
            Quantita = 0
            If Request("quantita").Trim <> "" Then
                ' A comma is turned into a dot before parsing, so "12,5" and "12.5" are read alike
                ' only if FormatoDecimali uses a dot as its decimal separator. Text that does not
                ' parse throws and ends in the error return.
                Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            End If

            Dim Prezzo As Decimal
            Prezzo = 0
            If Request("prezzo").Trim <> "" Then
                Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)
            End If

            Dim sc1 As Decimal
            sc1 = 0
            If Request("sconto1").Trim <> "" Then
                sc1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)
            End If

            Dim sc2 As Decimal
            sc2 = 0
            If Request("sconto2").Trim <> "" Then
                sc2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)
            End If

            Dim sc3 As Decimal
            sc3 = 0
            If Request("sconto3").Trim <> "" Then
                sc3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)
            End If

            Dim sc4 As Decimal
            sc4 = 0
            If Request("sconto4").Trim <> "" Then
                sc4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)
            End If

            Dim sc5 As Decimal
            sc5 = 0
            If Request("sconto5").Trim <> "" Then
                sc5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)
            End If

            Dim sc6 As Decimal
            sc6 = 0
            If Request("sconto6").Trim <> "" Then
                sc6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)
            End If

            Dim sc7 As Decimal
            sc7 = 0
            If Request("sconto7").Trim <> "" Then
                sc7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)
            End If

            Dim sc8 As Decimal
            sc8 = 0
            If Request("sconto8").Trim <> "" Then
                sc8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)
            End If

            Dim sc9 As Decimal
            sc9 = 0
            If Request("sconto9").Trim <> "" Then
                sc9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)
            End If

            Dim scnc As Decimal
            scnc = 0
            If Request("scontonc").Trim <> "" Then
                scnc = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)
            End If

            Dim OmaggioRiga As Boolean = False
            ' Only the exact lowercase text "true" marks the row as a gift.
            If Request("checkomaggio") & "" = "true" Then
                OmaggioRiga = True
            End If

            Dim Testata As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, Request("chiavefattura"))
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita")
            End If

            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, Testata.Causale)
            If objCausaleVen.Codice.Trim = "" Then
                Throw New Exception("er_objCausaleVen")
            End If

            Dim riga As FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, DBDataTran, Request("chiaveriga"), False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

            If riga.Chiave <= 0 Then
                Throw New Exception("er_RigaOrigine")
            End If

            'trasformo i valori espressi su multi-um nei corrispondenti di normale um interna
            'PER SETTARE I VALORI SU UM INTERNA DEVO DIVIDERE I PREZZI PER QUANTITA E VICEVERSA
            'HO ANCHE COL COGNITO IL PREZZO CHE POTREDDE ESSERE STATO MODIFICATO RISPETTO AL LISTINO

            Dim QuantitaAVendita As Decimal
            QuantitaAVendita = 0
            If Request("quantitavendita").Trim <> "" Then
                ' Like the fields above, a comma is turned into a dot before parsing.
                QuantitaAVendita = Decimal.Parse(Request("quantitavendita").Replace(",", "."), FormatoDecimali)
            End If

            Dim PrezzoAVenderita As Decimal = Prezzo
            Dim UMVenderita As String = riga.UMVendita

            Dim UtilizzaMultiUM As Boolean
            ' Multiple units apply only when the parameter is True and umvend is neither blank nor
            ' "0".
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso Request("umvend").Trim <> "" Then
                UtilizzaMultiUM = Request("umvend").Trim <> "0"
            Else
                UtilizzaMultiUM = False
            End If

            If UtilizzaMultiUM Then
                'prelevo l'oggetto UM Prodotto per recuperare il valore reciproco
                Dim ObjUMProdotto As FunzioniProdotti.UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBData, DBDataTran, riga.Prodotto, Request("umvend"), False, 0)
                If ObjUMProdotto.UM.Trim = "" Then
                    Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))
                End If
                UMVenderita = ObjUMProdotto.UM
                ' With no sales quantity posted, it is derived from the quantity: 10 units with a
                ' factor of 0.5 give 5.
                If QuantitaAVendita <= 0 Then
                    'se la um di vendita non è valorizzata allora la valorizzo prendendogliela in base al valore della UM trattata
                    QuantitaAVendita = Quantita * ObjUMProdotto.Valore
                End If

                'cabio il prezzo viceversa col valore  a questo punto perchè tanto ClassUsefulRutine.ConvertiUMcommessa è puramente moltiplicativa
                PrezzoAVenderita = If(Quantita = 0, Prezzo * ObjUMProdotto.Valore, (QuantitaAVendita * Prezzo) / (Quantita))
            End If

            ' The stored row type decides this, not the posted tiporiga. With a quantity of 1 the
            ' price is the whole row value.
            If riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Cauzionale OrElse riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Inviata Then
                Quantita = 1
                QuantitaAVendita = 1
            End If

            'Questo il valore da ora in poi lo considero espresso nella valuta della fattura e non in quella di conto
            Dim Cambio As Decimal = Testata.Cambio
            Dim PrezzoCambio As Decimal = PrezzoAVenderita
            If Login.ValutaAzienda <> Testata.Valuta Then
                PrezzoCambio = PrezzoAVenderita / Cambio
            End If
            Dim VaUnitNetto As Decimal = FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(PrezzoAVenderita, sc1, sc2, sc3, sc4, sc5, sc6, sc7, sc8, sc9)
            If OmaggioRiga = True Then VaUnitNetto = 0
            Dim VaUnitNettoCambio As Decimal = VaUnitNetto
            If Cambio = 0 Then
                Cambio = 1
            Else
                VaUnitNettoCambio = Math.Round(VaUnitNetto / Cambio, 6, MidpointRounding.AwayFromZero)
            End If
            Dim VaTot As Decimal = Math.Round(VaUnitNetto * QuantitaAVendita, 2, MidpointRounding.AwayFromZero)
            Dim VaTotVa As Decimal = Math.Round(VaUnitNettoCambio * QuantitaAVendita, 2, MidpointRounding.AwayFromZero)

            'Creo la riga 
            Dim RigaDaAgg As New FunzioniFattureVendita.RigaFattura
            ' Taking the key of the edited row makes the loop below skip its stored version.
            RigaDaAgg.Chiave = Request("chiaveriga")
            RigaDaAgg.TipoRiga = TipoRiga
            RigaDaAgg.Prodotto = riga.Prodotto
            RigaDaAgg.VaTot = VaTot
            RigaDaAgg.VaTotVa = VaTotVa
            RigaDaAgg.Omaggio = OmaggioRiga
            RigaDaAgg.CodiceIva = Request("iva")

            'finta lista su cui fare i conti localmente
            Dim ListaAggiornamento As New List(Of FunzioniFattureVendita.RigaFattura)
            ListaAggiornamento.Add(RigaDaAgg)

            'recupero le restanti righe e sostituisco quella modificata con quella in lista--> rimando il calcolo su ricalcolariga fatture
            Dim righe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, Testata.Chiave, , False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

            Dim TotIva As Decimal = 0
            Dim TotRigheDestinate As Decimal = 0
            ' TotIva is the current total of all non-gift rows, including the stored version of
            ' the edited row. TotRigheDestinate is the total of the other non-gift rows. Gift rows
            ' still go into the list for the discount.
            For Each tmpR As FunzioniFattureVendita.RigaFattura In righe
                If tmpR.Chiave <> RigaDaAgg.Chiave Then
                    ListaAggiornamento.Add(tmpR)
                    If tmpR.Omaggio = False Then TotRigheDestinate = TotRigheDestinate + tmpR.VaTotVa
                End If
                If tmpR.Omaggio = False Then TotIva = TotIva + tmpR.VaTotVa
            Next

            'Sommo la riga che devo aggiornare al totale
            TotRigheDestinate = TotRigheDestinate + VaTotVa

            Dim vaScontoPag As Decimal = 0
            'Calcolo sconto pagamento
            If Not CalcolaScontoPagTotaleFattura(DBData, DBDataTran, ConnessioneDati, vaScontoPag, Testata, ListaAggiornamento, False, objCausaleVen, Cambio, Testata.ScontoPagamento, Testata.tipoScontoPag) Then Throw New Exception("er_CalcolaScontoPagTotaleFattura")

            ' Example: other rows 500, edited row from 200 to 250, stored discount 14, new
            ' discount 15, Cambio 1: (750-15)-(700-14) = 49.
            ValoreDaAgg = TotRigheDestinate - vaScontoPag - (TotIva - (Testata.vaScontoPag / If(Cambio = 0, 1, Cambio)))

            If objCausaleVen.TIPOCAUSALE = FunzioniAnagrafiche.TipoCausaleVendita.ACCREDITO Then
                'sono in un accredito quindi è opportuno invertire il segno
                ValoreDaAgg = -ValoreDaAgg
            End If

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi modificariga"
        Finally
            If ConnessioneDati.State <> ConnectionState.Closed Then
                ConnessioneDati.Close()
            End If
        End Try
    End Function


End Class
