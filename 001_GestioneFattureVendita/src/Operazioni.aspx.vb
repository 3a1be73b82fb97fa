Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniStrutture
Imports PWKernel.FunzioniListini
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniFatture
Imports PWKernel.FunzioniAziende
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniOfferteVendita
Imports PWKernel.FunzioniFattureProforma
Imports PWKernel.FunzioniScadenziario
Imports PWKernel.FunzioniEsterovestizione
Imports PWKernel.FunzioniDDTConto

''' <summary>
'''Pagina per gestire le operazioni proposte dalla pagina
'''delle fatture di vendita: trasforma ordine vendita in fattura proforma.
''' </summary>
''' <remarks></remarks>
Partial Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    'dichiarazione variabili corpo pagina
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita
    Private FunzioniOfferteVendita As PWKernel.FunzioniOfferteVendita

    Private FormatoDecimali As System.Globalization.NumberFormatInfo

    ''' <summary>
    ''' Trasforma un ordine di vendita in una fattura proforma
    ''' </summary>
    ''' <remarks>
    ''' Chiama:
    '''  - FunzioniOrdiniVendita.RecuperaTestataOrdineVendita
    '''  - FunzioniFattureProforma.CreaTestataFatturaProforma
    '''  - FunzioniElementi.PrelevaAnagraficaElementi
    '''  - FunzioniOrdiniVendita.RecuperaRigheOrdineVendita
    '''  - FunzioniOfferteVendita.RecuperaNoteRigaOfferta
    '''  - FunzioniProdotti.PrelevaProdotto
    '''  - FunzioniProdotti.CalcolaReferenza
    '''  - FunzioniProdotti.RecuperaListaNoteReferenza 
    '''  - FunzioniAnagrafiche.RecuperaCausaleVendita 
    ''' </remarks>
    Private Sub TrasformaOrdineVenditaInProforma()
        Dim CDOAziende As New Odbc.OdbcConnection
        Dim CDOUtility As New Odbc.OdbcConnection
        Dim TransazioneSQL As Odbc.OdbcTransaction = Nothing

        Try
            CDOAziende.ConnectionString = Login.DBAziendaString
            CDOAziende.Open()

            ' Both connections use the same database, but only CDOUtility carries the transaction.
            ' Reads through CDOAziende run outside it and are not undone by the rollback.
            CDOUtility.ConnectionString = Login.DBAziendaString
            CDOUtility.Open()
            ' Every write passes CDOUtility and TransazioneSQL, so any thrown exception discards
            ' the header, rows, notes, references and counter update together.
            TransazioneSQL = CDOUtility.BeginTransaction
            'inizio recupero dati dalla pagina
            Dim IndirizzoAlternativo As String = Request("indirizzoalternativo") & ""
            Dim ContattoRiferimentoFatturazione As Integer = 0
            Dim ContattoRiferimentoSpedizione As Integer = 0
            ' Empty fields default to 0 or False. Non-numeric text makes CInt or Parse throw, so
            ' nothing is written.
            If (Request("contattoriffatturazione") & "").Trim <> "" Then ContattoRiferimentoFatturazione = CInt(Request("contattoriffatturazione"))
            If (Request("contattorifspedizione") & "").Trim <> "" Then ContattoRiferimentoSpedizione = CInt(Request("contattorifspedizione"))
            Dim EsenzioneIVA As Integer = 0
            If Request("esenzioneiva") & "" <> "" Then EsenzioneIVA = Integer.Parse(Request("esenzioneiva") & "")
            Dim ScontoPagamento As Decimal = 0
            ' The comma is replaced by a dot before parsing with FormatoDecimali. If
            ' FormatoDecimali uses a dot separator, both 12,5 and 12.5 read as twelve and a half.
            If (Request("scontopagamento") & "").Trim <> "" Then ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim PercentualeCambio As Decimal = 0
            If (Request("cambio") & "").Trim <> "" Then PercentualeCambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)
            Dim TrasferimentoNote As Boolean = False
            If (Request("trasfnote") & "").Trim <> "" Then TrasferimentoNote = Boolean.Parse(Request("trasfnote") & "")

            'fine recupero dati dalla pagina

            'recupero la testata dell'ordine
            Dim TestataOrdine As TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(CDOUtility, TransazioneSQL, Request("chiaveordine"))
            ' A key of 0 or less means the order was not found.
            If TestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & Request("chiaveordine"))

            'creo la testata della fattura di vendita
            Dim ChiaveFattura As Integer = FunzioniFattureProforma.CreaTestataFatturaProforma(CDOUtility, TransazioneSQL, Request("numerofattura"), Request("datafattura"), Request("intestatario"), IndirizzoAlternativo, Request("causale") & "", Request("modalitapagamento") & "", Request("valuta") & "", PercentualeCambio, Request("aspettoesterioredeibeni1") & "", Request("aspettoesterioredeibeni2") & "", Request("modalitaconsegna") & "", Request("modalitaspedizione") & "", Request("vettore") & "", Request("vettore2") & "", ContattoRiferimentoFatturazione, ContattoRiferimentoSpedizione, EsenzioneIVA, Request("bancaappoggio") & "", Request("originemerce") & "", ScontoPagamento, Request("bancacliente") & "", (Request("tempiconsegna") & "").Trim, 0, TrasferimentoNote, CInt((Request("datadecorrenza") & "").Trim), TestataOrdine.Chiave, 0, 0, 0)
            ' A key of 0 or less means the header insert failed.
            If ChiaveFattura <= 0 Then Throw New Exception("er_CreaTestataFatturaProforma")

            'recupero i dati dell'intestatario, mi serve il cliente di fatturazione che potrebbe essere diverso dall'intestatario
            Dim AnagraficaIntestatario As AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(CDOAziende, Request("intestatario"), 0, False, False, False, False, False)
            ' A blank code means the holder was not found.
            If (AnagraficaIntestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Request("intestatario"))

            Dim ClienteFatturazione As String = AnagraficaIntestatario.ClienteFatturazione
            ' When the holder has no separate billing customer, the holder's own code is billed.
            If ClienteFatturazione = "" Then ClienteFatturazione = AnagraficaIntestatario.Codice

            'peso totale mi serve per far vedere il peso totale. Solo un valore indicativo
            Dim PesoTotale As Decimal = 0
            Dim NumeroColli As Integer = 0

            'prodotto della riga dell'ordine
            Dim Prodotto As Prodotto

            'carico le righe dell'ordine
            Dim ListaRigheOrdine As ArrayList = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(CDOUtility, TransazioneSQL, Request("chiaveordine"), "", True, 0, "", "", "", "", 0, 0)
            For Each RigaOrdine As RigaOrdine In ListaRigheOrdine
                ' ChiaveOrdine > 0 skips empty entries returned by the row query. This loop only
                ' sums weight and writes nothing.
                If RigaOrdine.ChiaveOrdine > 0 AndAlso RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Prodotto Then 'se ho elementi vuoti, e quindi non ho recuperato dei dati della chiave da 0 in poi, li salto

                    'carico i dati del prodotto relativo, se esiste
                    Prodotto = FunzioniProdotti.PrelevaProdotto(CDOAziende, RigaOrdine.Prodotto, False, False)
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaOrdine.Prodotto)

                    'vedo di fare l'incremento del peso della fattura
                    'converto il peso
                    Dim PesoConvertito As Decimal = Utility.ConversionePesoProdotti(CDOAziende, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                    ' -1 signals a failed conversion. Otherwise quantity times converted weight is
                    ' added, e.g. 4 × 2.5 = 10.
                    If PesoConvertito = -1 Then Throw New Exception("er_ ConversionePesoProdotti")

                    'converto il peso, moltiplico per la quantità della riga e lo aggiungo
                    PesoTotale += RigaOrdine.Quantita * PesoConvertito

                End If
            Next

            'recupero made in e origine preferenziale
            Dim MadeInRiga As String = ""
            Dim OriginePreferenzialeRiga As OriginePreferenziale = -1

            'carico la riga dell'ordine nel dettaglio della fattura
            For Each RigaOrdine As RigaOrdine In ListaRigheOrdine
                ' Like the weight loop, this loop skips empty entries with ChiaveOrdine <= 0.
                ' Every other returned row is copied.
                If RigaOrdine.ChiaveOrdine <= 0 Then Continue For
                If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Prodotto Then

                    If Not FunzioniAnagrafiche.RecuperaMadeInOriPrefEU(CDOAziende, RigaOrdine.Prodotto, MadeInRiga, OriginePreferenzialeRiga) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & RigaOrdine.Prodotto)
                Else
                    ' Reset for non-product rows so the made-in and origin values of the previous
                    ' product row are not carried over. -1 means no preferential origin.
                    MadeInRiga = ""
                    OriginePreferenzialeRiga = -1
                End If

                ' PesoTotale is the whole order's weight from the first loop, so every invoice row
                ' receives the same total. That is why the weights are summed before any row is
                ' inserted. NumeroColli is always 0 here.
                Dim CHIAVE As Integer = FunzioniFattureProforma.InserisciRigaFatturaProforma(CDOUtility, TransazioneSQL, CDOAziende, ChiaveFattura, Request("numerofattura"), Request("datafattura"), RigaOrdine.Chiave, RigaOrdine.ChiaveOrdine, Request("causale") & "", AnagraficaIntestatario.Codice, ClienteFatturazione, Request("valuta"), PercentualeCambio, RigaOrdine.DataConsegnaRichiesta, RigaOrdine.TipoProdotto, RigaOrdine.TipoRiga, RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, RigaOrdine.Quantita, RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ScontoNC, RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, RigaOrdine.CodiceIva, PesoTotale, NumeroColli, "", False, RigaOrdine.Omaggio, True, True, RigaOrdine.DescrizioneProdotto, "", "", "", False, RigaOrdine.UMVendita, RigaOrdine.QuantitaVendita, RigaOrdine.PrezzoVendita, 0, 0, ScontoPagamento, MadeInRiga, OriginePreferenzialeRiga)
                If CHIAVE <= 0 Then Throw New Exception("er_InserisciRigaFatturaProforma")

                'inserisco le note di riga, di riga fissa e di dettaglio da riportare sulla fattura
                For Each RigaNota As Nota In RigaOrdine.ListaNote
                    ' Only row, fixed-row and detail notes flagged RIPORTASUFATTURA are copied.
                    ' Boolean.Parse throws on any value other than True or False, which aborts the
                    ' whole conversion.
                    If (RigaNota.CampiCodice.Item("TIPONOTA") = TipoNota.NotaDiRiga OrElse RigaNota.CampiCodice.Item("TIPONOTA") = TipoNota.NotaRigaFissa OrElse RigaNota.CampiCodice.Item("TIPONOTA") = TipoNota.NotaDiDettaglio) AndAlso Boolean.Parse(RigaNota.CampiCodice.Item("RIPORTASUFATTURA")) Then
                        'devo fare il controllo anche sul tipo da inserire da qua, perchè me la inserisce indipendentemente dal fatto che nella settaggio ho selezionato di caricarla o meno sulla fattura. 
                        If Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(CDOUtility, TransazioneSQL, CHIAVE, ChiaveFattura, RigaNota.Nota, RigaNota.CampiCodice.Item("TIPONOTA"), True) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma")
                    End If
                Next

                'controllo se la riga dell'ordine è collegata con una riga di offerta (è stata caricata da offerta) allora mi vado a prendere le note. Qua mi arrivano tutte
                If RigaOrdine.ChiaveRigaOfferta >= 0 Then
                    Dim ListaNoteRigaOfferta As ArrayList = FunzioniOfferteVendita.RecuperaNoteRigaOfferta(CDOAziende, RigaOrdine.ChiaveRigaOfferta, 0)
                    ' Nothing signals a failed read. An empty list just copies no notes.
                    If ListaNoteRigaOfferta Is Nothing Then Throw New Exception("er_RecuperaNoteRigaOfferta_" & RigaOrdine.ChiaveRigaOfferta)

                    ' Offer notes also flagged RIPORTASUORDINE are skipped because they were
                    ' already carried onto the order row and are copied by the previous loop.
                    ' Copying them here would duplicate them.
                    For Each RigaNota As Nota In ListaNoteRigaOfferta
                        'devo filtrare anche sul tipo nota perchè me la tirerà fuori comunque, anche se so ho deciso di non riportarla sulla fattura.
                        'qua mi vengono ritornate: note di riga, di riga fissa, testo libero e di dettaglio. Uso quella di riga e dettaglio che mi interessa caricare sulla fattura se dove riportarle
                        'uso anche quella relativa all'ordine perchè se me la fa caricare sulla fattura me la deve per forza fare anche quella dell'ordine.
                        If (RigaNota.CampiCodice.Item("TIPONOTA") = TipoNota.NotaDiRiga OrElse RigaNota.CampiCodice.Item("TIPONOTA") = TipoNota.NotaRigaFissa OrElse RigaNota.CampiCodice.Item("TIPONOTA") = TipoNota.NotaDiDettaglio) AndAlso Boolean.Parse(RigaNota.CampiCodice.Item("RIPORTASUFATTURA")) AndAlso Not Boolean.Parse(RigaNota.CampiCodice.Item("RIPORTASUORDINE")) Then
                            'devo fare il controllo anche sul tipo da inserire da qua, perchè me la inserisce indipendentemente dal fatto che nella settaggio ho selezionato di caricarla o meno sulla fattura. 
                            If Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(CDOUtility, TransazioneSQL, CHIAVE, ChiaveFattura, RigaNota.Nota, RigaNota.CampiCodice.Item("TIPONOTA"), True) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma")
                        End If
                    Next
                End If

                'recupero le note che si sono generate relativamente alle referenze (se gestita con le configurazioni e gli elementi)
                If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                    Dim ReferenzaRigaOrdine As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(CDOUtility, TransazioneSQL, RigaOrdine.Chiave)
                    ' The reference stored on the order row takes precedence over a computed one.
                    ' A key of 0 means the row has none.
                    If ReferenzaRigaOrdine.Chiave > 0 Then 'se chiave della referenza è 0, allora non c'è una referenza associata alla riga
                        If Not FunzioniFattureProforma.InserisciReferenzaRigaProforma(CDOUtility, TransazioneSQL, ChiaveFattura, CHIAVE, ReferenzaRigaOrdine.CodiceReferenza, ReferenzaRigaOrdine.DescrizioneReferenza, ReferenzaRigaOrdine.Etichette, ReferenzaRigaOrdine.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & RigaOrdine.Chiave)
                    End If

                    'a differenza della funzione standard non passo alcun documento cariocli perchè me la dovrebbe identificare in base a data ed elemento (data fattura ed elemento della fattura proforma)
                    Dim ListaReferenze As ArrayList = FunzioniProdotti.CalcolaReferenza(CDOUtility, TransazioneSQL, RigaOrdine.Prodotto, AnagraficaIntestatario, 0, CInt(Request("datafattura")))
                    'Vedo se la riga ha una referenza da passare al documento
                    For Each Referenza As ReferenzaProdotto In ListaReferenze
                        ' The computed reference is inserted only when the order row has no stored
                        ' reference, so each invoice row gets at most one reference.
                        If ReferenzaRigaOrdine.Chiave <= 0 Then
                            If Not FunzioniFattureProforma.InserisciReferenzaRigaProforma(CDOUtility, TransazioneSQL, ChiaveFattura, CHIAVE, Referenza.CodiceReferenzaProdotto, Referenza.DescrizioneReferenzaProdotto, Referenza.Etichette, Referenza.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & RigaOrdine.Chiave)
                        End If
                        'recupero la lista delle note della referenza
                        Dim ListaNoteReferenza As ArrayList = FunzioniProdotti.RecuperaListaNoteReferenza(CDOUtility, TransazioneSQL, Referenza.Chiave)
                        If ListaNoteReferenza Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Referenza.Chiave)

                        'ho trovato la referenza che mi interessa
                        For Each NotaReferenzaProdotto As NoteReferenzaProdotto In ListaNoteReferenza
                            ' Reference notes are copied only when marked for proforma invoices
                            ' and not for sales orders, following the same rule as the offer
                            ' notes. The last argument is True only for TipoRiportoNota.Riportata.
                            ' An exception is thrown only when the insert itself returns False.
                            If NotaReferenzaProdotto.RiportaSuFattureProVendita <> TipoRiportoNota.NonRiportare AndAlso NotaReferenzaProdotto.RiportaSuOrdineVendita = TipoRiportoNota.NonRiportare AndAlso Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(CDOUtility, TransazioneSQL, CHIAVE, ChiaveFattura, NotaReferenzaProdotto.Nota, NotaReferenzaProdotto.TipoNota, NotaReferenzaProdotto.RiportaSuFattureProVendita = TipoRiportoNota.Riportata) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma_" & NotaReferenzaProdotto.Chiave)
                        Next
                        ' Only the first computed reference is used: its notes are copied and any
                        ' further references for the product are ignored. Its notes are copied
                        ' even when the order row's stored reference was inserted instead.
                        Exit For
                    Next
                End If
            Next

            'recupero il tipo di causale
            Dim TipoCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(CDOAziende, Request("causale"))
            ' An empty code means the causal was not found.
            If TipoCausale.Codice = "" Then Throw New Exception("ER_RecuperaCausaleVendita_" & Request("causale"))

            'sistemo il contatore configurabile del movimento visto che ho inserito il doc (serve per inserimenti successivi)
            Dim ListaConfigurazioneContatore As ArrayList = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(CDOUtility, TransazioneSQL, "FATPRO", PWKernel.FunzioniAnagrafiche.TipoCausale.Fattura_Vendita, TipoCausale.TipoCausale, TipoCausale.Codice).Values(0)
            ' Values(0) takes the first configuration set. An empty list means no counter is
            ' configured for this causal, and the invoice is not kept.
            If ListaConfigurazioneContatore.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_FATPRO")

            ' The first four characters of datafattura are passed to the counter. A missing or
            ' shorter value throws and rolls everything back.
            If Not FunzioniFattureProforma.SettaContatoreNumeroFatturaProforma(CDOUtility, TransazioneSQL, Request("numerofattura"), Request("datafattura").ToString.Substring(0, 4), ListaConfigurazioneContatore) Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")

            'faccio il commit della transazione e chiudo, perchè tutto è andato bene
            TransazioneSQL.Commit()
            ' Connections are closed only after the commit, before the page output is built.
            CDOUtility.Close()
            CDOAziende.Close()

            'vado alla scheda dell'ordine
            VaiSchedaOrdineVendita("")

            'codice per aprire la scheda della fattura (codice javascript)
            Dim SCRIPT As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim txtQueryString As String = "app=" & Request("app")

            txtQueryString &= "&page=9"
            txtQueryString &= "&chiavefattura=" & ChiaveFattura

            'passo dei valori di default per evitare errori strani
            GeneraUrl(txtQueryString, True, False, False)
            ' The script opens the new invoice in a tab. It is added only after a successful
            ' commit.
            SCRIPT.InnerHtml = Utility.CreaScriptCambioTab("default.aspx?" & txtQueryString, "")
            Me.Controls.Add(SCRIPT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' TransazioneSQL is still Nothing if a connection fails to open. The exception is
            ' logged and not rethrown, so the page shows no navigation.
            If TransazioneSQL IsNot Nothing Then TransazioneSQL.Rollback()
        Finally
            ' Closes the connections on every path. The state check skips the ones already closed
            ' after the commit.
            If CDOUtility.State <> Data.ConnectionState.Closed Then CDOUtility.Close()
            If CDOAziende.State <> Data.ConnectionState.Closed Then CDOAziende.Close()
        End Try
    End Sub
End Class
