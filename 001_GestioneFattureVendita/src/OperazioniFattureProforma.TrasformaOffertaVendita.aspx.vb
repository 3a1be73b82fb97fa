' Turns a sales offer into a new pro-forma invoice in one database transaction, then opens the
' offer card and asks whether to move to the new pro-forma. Header fields come from the request,
' and the header is linked to the offer found by the "chiaveofferta" key. Every offer row is
' copied with its paper and spoken notes, the matching product notes and the product references,
' and then the numbering counter is advanced. Reads go through one connection outside the
' transaction and all writes go through a second one inside it. Any failure is logged and the
' whole transaction is rolled back.
Imports System.Data.Odbc
Imports System.Globalization
Imports PWKernel.FunzioniCommenti

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Takes every input from the page Request. Failures are signalled by throwing exceptions whose
    ''' messages start with "er_" or "Er_" plus a key, and the single Catch turns them into a logged
    ''' rollback. Nothing is rethrown, so the caller gets no error and no navigation happens.
    ''' </summary>
    Private Sub TrasformaOffertaVenditaInProforma()
        ' Read-only connection for lookups such as recipient, products, weights, origin and sale
        ' reason. It never enlists in the transaction.
        Dim Connessione As New OdbcConnection
        ' Write connection; every insert and counter update uses it together with Transazione, so
        ' Commit or Rollback covers all of them as one unit.
        Dim ConnessioneWrite As New OdbcConnection
        ' Starts as Nothing so the Catch can tell whether BeginTransaction was reached before
        ' rolling back.
        Dim Transazione As OdbcTransaction = Nothing

        Try
            'apro la connessione
            Connessione.ConnectionString = Login.DBAziendaString

            ' Opened before the write connection, so a failure here leaves Transazione as Nothing
            ' and the Catch skips the rollback.
            Connessione.Open()

            ConnessioneWrite.ConnectionString = Login.DBAziendaString

            ConnessioneWrite.Open()

            ' Everything written after this point is undone together if any later step throws.
            Transazione = ConnessioneWrite.BeginTransaction()


            'testata proforma

            Dim IndirizzoAlternativo As String = Request("indirizzoalternativo") & ""

            ' Optional numeric inputs default to zero when blank; a non-numeric value makes CInt
            ' throw and sends control to the Catch.
            Dim ContattoRifFatturazione As Integer = 0
            If (Request("contattoriffatturazione") & "").Trim() <> "" Then ContattoRifFatturazione = CInt(Request("contattoriffatturazione"))

            Dim ContattoRifSpedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim() <> "" Then ContattoRifSpedizione = CInt(Request("contattorifspedizione"))

            ' Same zero default for the VAT exemption code.
            Dim EsenzioneIva As Integer = 0
            If Request("esenzioneiva") & "" <> "" Then EsenzioneIva = Integer.Parse(Request("esenzioneiva") & "")

            Dim ScontoPagamento As Decimal = 0
            ' The comma is swapped for a dot before parsing with FormatoDecimali, so "12,5" is
            ' read as 12.5; a blank value leaves the discount at 0.
            If (Request("scontopagamento") & "").Trim() <> "" Then ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)

            Dim CambioValuta As Decimal = 0
            ' Exchange rate parsed the same way, for example "1,0850" becomes 1.0850. It is passed
            ' to the header and to every row.
            If (Request("cambio") & "").Trim() <> "" Then CambioValuta = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)


            Dim RipetiNoteDaRiga As Boolean = False
            ' Boolean.Parse accepts only "True" or "False" in any letter case; any other non-blank
            ' text throws and rolls everything back.
            If (Request("trasfnote") & "").Trim() <> "" Then RipetiNoteDaRiga = Boolean.Parse(Request("trasfnote") & "")

            'recupero la testata dell'offerta di partenza

            Dim TestataOffertaPartenza As PWKernel.FunzioniOfferteVendita.TestataOffertaVendita = FunzioniOfferteVendita.RecuperaTestataOffertaVendita(ConnessioneWrite, Transazione, Request("chiaveofferta"))

            ' A key of zero or less is treated as "offer not found", and the offer key is placed
            ' in the message.
            If TestataOffertaPartenza.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOffertaVendita_" & Request("chiaveofferta"))


            ' The trailing offer key links the new pro-forma header back to its source offer.
            ' Blank arguments fall back to the callee's defaults. The returned key is used as the
            ' parent of every row, note and reference below.
            Dim ChiaveTestata As Integer = FunzioniFattureProforma.CreaTestataFatturaProforma(ConnessioneWrite, _
                                                                                Transazione, _
                                                                                Request("numerofattura"), _
                                                                                Request("datafattura"), _
                                                                                Request("intestatario"), _
                                                                                IndirizzoAlternativo, _
                                                                                (Request("causale") & ""), _
                                                                                (Request("modalitapagamento") & ""), _
                                                                                (Request("valuta") & ""), _
                                                                                CambioValuta, _
                                                                                (Request("aspettoesterioredeibeni1") & ""), _
                                                                                (Request("aspettoesterioredeibeni2") & ""), _
                                                                                (Request("modalitaconsegna") & ""), _
                                                                                (Request("modalitaspedizione") & ""), _
                                                                                (Request("vettore") & ""), _
                                                                                (Request("vettore2") & ""), _
                                                                                ContattoRifFatturazione, _
                                                                                ContattoRifSpedizione, _
                                                                                EsenzioneIva, _
                                                                                (Request("bancaappoggio") & ""), _
                                                                                (Request("originemerce") & ""), _
                                                                                ScontoPagamento, _
                                                                                (Request("bancacliente") & ""), _
                                                                                CStr(Request("tempiconsegna") & "").Trim(), _
                                                                                0, _
                                                                                RipetiNoteDaRiga, _
                                                                                (CStr(Request("datadecorrenza") & "")).Trim(), _
                                                                                , _
                                                                                TestataOffertaPartenza.Chiave, , )

            ' A non-positive header key is the callee's failure signal.
            If ChiaveTestata <= 0 Then Throw New Exception("er_CreaTestataFatturaProforma")


            'recupero il codice effettivo destinatario e il relativo cliente di fatturazione
            Dim AnagraficaDestinatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Connessione, Request("intestatario"), , , , , , )


            ' An empty recipient code means the lookup found nothing for the chosen holder.
            If (AnagraficaDestinatario.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Request("intestatario"))

            ' The recipient's billing client is used when one is set; otherwise the recipient
            ' itself is billed. For example, a destination with billing client "C100" yields
            ' "C100", and one with a blank billing client yields its own code.
            Dim CodiceDestinatarioEffettivo As String = AnagraficaDestinatario.ClienteFatturazione

            If CodiceDestinatarioEffettivo = "" Then CodiceDestinatarioEffettivo = AnagraficaDestinatario.Codice

            ' Filled only by the first pass below. ColliDDT is never changed and is passed as 0 to
            ' every row.
            Dim PesoTotaleDDT As Decimal = 0
            Dim ColliDDT As Integer = 0
            Dim ProdottoDaGaranzia As PWKernel.FunzioniProdotti.Prodotto

            ' Offer rows are read on the write connection inside the transaction; the same list
            ' drives both passes.
            Dim ListaRigheOfferta As ArrayList = FunzioniOfferteVendita.RecuperaRigheOffertaVendita(ConnessioneWrite, Transazione, Request("chiaveofferta"), True)

            ' First pass: totals the weight of all normal rows before any row is written, because
            ' every inserted row receives the whole total rather than its own share.
            For Each RigaCorrente As PWKernel.FunzioniOfferteVendita.RigaOfferta In ListaRigheOfferta

                ' This pass skips rows without a positive offer key; the insert pass further down
                ' does not.
                If RigaCorrente.ChiaveOfferta <= 0 Then Continue For

                ' Only type 1 rows (normal product rows) contribute weight.
                If RigaCorrente.TipoRiga = 1 Then 'normale

                    ProdottoDaGaranzia = FunzioniProdotti.PrelevaProdotto(Connessione, RigaCorrente.Prodotto, , )

                    ' A product that cannot be found aborts the whole conversion.
                    If (ProdottoDaGaranzia.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaCorrente.Prodotto)

                    'calcolo il peso totale da inserire sui ddt da ordine
                    Dim PesoCorrenteRigaDDT As Decimal = Utility.ConversionePesoProdotti(Connessione, ProdottoDaGaranzia.UnitaMisuraPeso, ProdottoDaGaranzia.Peso)

                    ' -1 is the conversion's failure value. Any other result is the product weight
                    ' in the common unit, multiplied by the row quantity. For example, rows of 3 ×
                    ' 2.5 and 2 × 1.0 give a total of 9.5.
                    If PesoCorrenteRigaDDT = -1 Then

                        Throw New Exception("er_ ConversionePesoProdotti")

                    Else

                        'sommo il peso 
                        PesoTotaleDDT += RigaCorrente.Quantita * PesoCorrenteRigaDDT

                    End If

                End If

            Next

            ' MadeIn and OriginePreferenziale are reused on every row; -1 is the "no preferential
            ' origin" value assigned to non-normal rows.
            Dim MadeIn As String = ""
            Dim OriginePreferenziale As PWKernel.FunzioniProdotti.OriginePreferenziale = -1

            For Each RigaCorrente As PWKernel.FunzioniOfferteVendita.RigaOfferta In ListaRigheOfferta

                If RigaCorrente.TipoRiga = 1 Then
                    ' Normal rows look up made-in and EU preferential origin for their product,
                    ' and a failed lookup aborts.
                    If Not FunzioniAnagrafiche.RecuperaMadeInOriPrefEU(Connessione, RigaCorrente.Prodotto, MadeIn, OriginePreferenziale) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & RigaCorrente.Prodotto)
                Else
                    ' Resetting here means a non-normal row never carries the origin values set
                    ' for an earlier normal row.
                    MadeIn = "" : OriginePreferenziale = -1
                End If

                ' Second pass: each offer row becomes a pro-forma row. The offer row key and the
                ' offer key are passed so the new row stays linked to its source. The payment
                ' discount, the weight total and the origin values go onto the row as well.
                Dim ChiaveRiga As Integer = FunzioniFattureProforma.InserisciRigaFatturaProforma(ConnessioneWrite, _
                                                                            Transazione, _
                                                                            Connessione, _
                                                                            ChiaveTestata, _
                                                                            Request("numerofattura"), _
                                                                            Request("datafattura"), _
                                                                            0, _
                                                                            0, _
                                                                            (Request("causale") & ""), _
                                                                            AnagraficaDestinatario.Codice, _
                                                                            CodiceDestinatarioEffettivo, _
                                                                            Request("valuta"), _
                                                                            CambioValuta, _
                                                                            RigaCorrente.DataConsegnaRichiesta, _
                                                                            RigaCorrente.TipoProdotto, _
                                                                            RigaCorrente.TipoRiga, _
                                                                            RigaCorrente.Prodotto, _
                                                                            RigaCorrente.UnitaMisura, _
                                                                            RigaCorrente.Quantita, _
                                                                            RigaCorrente.Prezzo, _
                                                                            RigaCorrente.Sconto1, _
                                                                            RigaCorrente.Sconto2, _
                                                                            RigaCorrente.Sconto3, _
                                                                            RigaCorrente.Sconto4, _
                                                                            RigaCorrente.Sconto5, _
                                                                            RigaCorrente.Sconto6, _
                                                                            RigaCorrente.Sconto7, _
                                                                            RigaCorrente.Sconto8, _
                                                                            RigaCorrente.Sconto9, _
                                                                            RigaCorrente.ScontoNC, _
                                                                            RigaCorrente.Riferimenti, _
                                                                            RigaCorrente.DataRiferimenti, _
                                                                            RigaCorrente.CodiceIva, _
                                                                            PesoTotaleDDT, _
                                                                            ColliDDT, _
                                                                            , , _
                                                                            RigaCorrente.Omaggio, _
                                                                            True, True, _
                                                                            RigaCorrente.DescrizioneProdotto, _
                                                                            , , , , _
                                                                            RigaCorrente.UMVendita, RigaCorrente.QuantitaVendita, RigaCorrente.PrezzoVendita, RigaCorrente.Chiave, RigaCorrente.ChiaveOfferta, ScontoPagamento, MadeIn, OriginePreferenziale)

                ' A non-positive row key aborts. The key is needed as the parent of the notes and
                ' references that follow.
                If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaFatturaProforma")

                'note di riga cartacee e parlanti
                'inserisco prima quelle cartacee, che non sono anteponibili

                For Each NotaRigaCorrente As PWKernel.FunzioniCommenti.Nota In RigaCorrente.ListaNote
                    ' Only paper row notes, paper reference notes and spoken row notes flagged to
                    ' be carried onto the invoice are copied, each keeping its own note type. A
                    ' flag that is not "True" or "False" makes Boolean.Parse throw.
                    If (NotaRigaCorrente.CampiCodice("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.RigaCarta OrElse NotaRigaCorrente.CampiCodice("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.RigaCarta_Rif OrElse NotaRigaCorrente.CampiCodice("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.RigaParlante) AndAlso Boolean.Parse(NotaRigaCorrente.CampiCodice("RIPORTASUFATTURA")) Then


                        ' Any failed note insert rolls back the whole conversion.
                        If Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(ConnessioneWrite, Transazione, ChiaveRiga, ChiaveTestata, NotaRigaCorrente.Nota, CInt(NotaRigaCorrente.CampiCodice("TIPONOTA"))) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma")

                    End If
                Next

                'cerco le note sul prodotto
                Dim ListaNoteProdotto As ArrayList = FunzioniProdotti.RecuperaNote(ConnessioneWrite, Transazione, RigaCorrente.Prodotto, ModalitaRestituzioneNota.Fattura)

                ' Product notes are copied as spoken row notes only when every check below holds.
                For Each NotaProdotto As PWKernel.FunzioniCommenti.Nota In ListaNoteProdotto

                    ' A note with no document types listed is never copied.
                    If (NotaProdotto.CampiCodice("TIPIDOCUMENTO") & "").trim() <> "" Then

                        'analizzo l'impostazione in confronto al documento di partenza
                        If NotaProdotto.CampiCodice("TIPIDOCUMENTO").ToString().IndexOf("FATTURAPROFORMA") <> -1 Then
                            'il tipo documento comprende il documento che mi interessa

                            'controllo la lingua
                            If (NotaProdotto.CampiCodice("LINGUA") & "").trim() = "" OrElse ((NotaProdotto.CampiCodice("LINGUA") & "").trim()).ToLower() = AnagraficaDestinatario.Lingua.ToLower() Then

                                'controllo la presenza anteponibile

                                'la presenza all'#inizio è compresa in anteponibile e durante
                                If RigaCorrente.Chiave <= 0 OrElse NotaProdotto.CampiCodice("TIPIDOCUMENTO").ToString().IndexOf("OFFERTAVENDITA") = -1 Then

                                    ' Reached when the note targets pro-formas, its language is
                                    ' blank or matches the recipient's language
                                    ' case-insensitively, and either the row key is not positive
                                    ' or the note is not also tagged "OFFERTAVENDITA". For
                                    ' example, a note tagged "OFFERTAVENDITA,FATTURAPROFORMA" is
                                    ' skipped for a row with a positive key.
                                    If Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(ConnessioneWrite, Transazione, ChiaveRiga, ChiaveTestata, NotaProdotto.Nota, PWKernel.FunzioniCommenti.TipoNota.RigaParlante) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma")

                                End If

                            End If

                        End If

                    End If

                Next

                ' References are handled only for normal rows.
                If RigaCorrente.TipoRiga = 1 Then

                    'posso avere una reffatura da calcolare

                    'evenutuale reforigine riga
                    Dim RefRiga As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(ConnessioneWrite, Transazione, RigaCorrente.Chiave)

                    ' If the offer row already has its own reference, that one is copied as is and
                    ' takes precedence over the product reference.
                    If RefRiga.Chiave > 0 Then
                        If Not FunzioniFattureProforma.InserisciReferenzaRigaProforma(ConnessioneWrite, Transazione, ChiaveTestata, ChiaveRiga, RefRiga.CodiceReferenza, RefRiga.DescrizioneReferenza, RefRiga.Etichette, RefRiga.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & RigaCorrente.Chiave)
                    End If

                    ' Computes the invoice-type references for this product and recipient as of
                    ' the invoice date.
                    Dim ListaRefeDaInserire As ArrayList = FunzioniProdotti.CalcolaReferenza(ConnessioneWrite, Transazione, RigaCorrente.Prodotto, AnagraficaDestinatario, PWKernel.FunzioniProdotti.TipoReferenza.Fattura, Request("datafattura"))

                    ' Only the first computed reference is used, because of the Exit For at the
                    ' end of the body. An empty list adds neither a reference nor reference notes.
                    For Each RefProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto In ListaRefeDaInserire

                        ' The product reference is inserted only when the row had no reference of
                        ' its own; its notes are added in either case.
                        If RefRiga.Chiave <= 0 Then 'non c'era reforigine riga la inserisco 
                            'la reforigine prodotto
                            If Not FunzioniFattureProforma.InserisciReferenzaRigaProforma(ConnessioneWrite, Transazione, ChiaveTestata, ChiaveRiga, RefProdotto.CodiceReferenzaProdotto, RefProdotto.DescrizioneReferenzaProdotto, RefProdotto.Etichette, RefProdotto.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & RigaCorrente.Chiave)
                        End If

                        'inserisco le note legate a carico al cedente al cessionario e alla presenza
                        Dim ListaNoteRef As ArrayList = FunzioniProdotti.RecuperaListaNoteReferenza(ConnessioneWrite, Transazione, RefProdotto.Chiave)

                        ' A Nothing result is treated as a failed lookup, while an empty list
                        ' simply adds no notes.
                        If ListaNoteRef Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & RefProdotto.Chiave)

                        For Each NotaReferenza As PWKernel.FunzioniProdotti.NoteReferenzaProdotto In ListaNoteRef

                            ' A reference note is copied only if it is set to be carried onto
                            ' pro-forma sale invoices and set not to be carried onto sale orders.
                            If NotaReferenza.RiportaSuFattureProVendita <> TelnoVan.TelnoVan.TipoRiportoNota.Non_Riportare AndAlso NotaReferenza.RiportaSuOrdineVendita = TelnoVan.TelnoVan.TipoRiportoNota.Non_Riportare Then

                                ' The last argument is True only for the plain "Riporta" setting,
                                ' so other non-"Non_Riportare" settings are inserted with False.
                                If Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(ConnessioneWrite, Transazione, ChiaveRiga, ChiaveTestata, NotaReferenza.Nota, NotaReferenza.TipoNota, (NotaReferenza.RiportaSuFattureProVendita = TelnoVan.TelnoVan.TipoRiportoNota.Riporta)) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma_" & NotaReferenza.Chiave)

                            End If
                        Next

                        ' Stops after the first computed reference, as explained above.
                        Exit For 'esco dal for perche sono alla prima iterazione

                    Next

                End If


            Next

            'GESTIONE CAUSALE
            Dim CausaleVendita As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(Connessione, Request("causale"))
            ' The sale reason must exist, because its type and code choose the numbering setup.
            If CausaleVendita.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Request("causale"))

            'recuper il progressivo
            Dim ListaPoss As ArrayList = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(ConnessioneWrite, Transazione, "FATPRO", PWKernel.FunzioniAnagrafiche.TipoCausale.CausaleVendita, CausaleVendita.TipoCausale, CausaleVendita.Codice).Values(0)
            ' An empty setup list aborts before any counter change.
            If ListaPoss.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_FATPRO")

            'seter contatori numerofattura prox
            If Not FunzioniFattureProforma.SettaContatoreNumeroFatturaProforma(ConnessioneWrite, Transazione, Request("numerofattura"), CInt(Request("datafattura").ToString().Substring(0, 4)), ListaPoss) Then Throw New Exception("er_SettaContatoreNumeroOffertaVendita")


            ' Commit happens only after every row, note, reference and counter update has
            ' succeeded.
            Transazione.Commit()

            ' Connections are closed before navigating. The Finally checks their state, so closing
            ' them again is skipped.
            ConnessioneWrite.Close()
            Connessione.Close()

            ' Navigation runs only after a successful commit; any earlier throw skips both calls.
            VaiSchedaOffertaVendita("")

            ' Uses the new header key to ask whether to open the pro-forma card.
            GeneraWindowRichiestaPassaggioAScheda_NuovaProformaDaOfferta(ChiaveTestata)

        Catch Ex As Exception

            ' The error is logged with the current user; the user sees no message from this
            ' method.
            Utility.LogRecord(Ex, Login.Utente)

            ' Rolls back only if BeginTransaction succeeded. A failure while opening connections
            ' leaves nothing to undo.
            If (Not Transazione Is Nothing) Then

                Transazione.Rollback()

            End If

        Finally

            ' Runs on both success and failure. It closes only a connection that is still open, so
            ' the earlier explicit closes are harmless.
            If ConnessioneWrite.State <> ConnectionState.Closed Then

                ConnessioneWrite.Close()

            End If

            ' The read connection gets the same state check because it may never have been opened.
            If Connessione.State <> ConnectionState.Closed Then

                Connessione.Close()

            End If

        End Try

    End Sub

End Class
