' Copies a sales offer into a new, independent offer. A new header is created from the supplied
' values, and the original rows are re-created under it, optionally with substituted products and
' with prices recalculated from the price lists. Attachments, header notes, a header update and
' the offer-number counter follow. Rows are copied in two passes over the same list: the first
' writes ordinary rows and kit parent rows and records in DocPadri which new row replaces each old
' kit parent. The second writes kit component rows and reads DocPadri to attach them to their new
' parent, so the passes must run in that order. Every step uses the caller's connections and
' transactions, and any failure becomes an exception that the final Catch logs and reports as -1.
Imports TelnoVan.Extensions

Partial Public Class FunzioniOfferteVendita

    Inherits ClsFunzioni


#Region " Metodi "

    ''' <summary>
    ''' Metodo per le copie delle offerte di vendita. Con la copia le nuove righe di offerta avranno lo stesso prezzo dell'originale o del nuovo listino se questo viene passato in input.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database dei dati.</param>
    ''' <param name="DBArchivio">Connessione al database dell'archivio.</param>
    ''' <param name="DBdataTran">Eventuale transazione in corso sul database dei dati.</param>
    ''' <param name="DBArchivioTran">Eventuale transazione in corso sul database dell'archivio.</param>
    ''' <param name="ChiaveOffertaOriginale">Chiave dell'offerta originale su cui eseguire la copia.</param>
    ''' <param name="NumeroProgetto">Numero del progetto dell'offerta.</param>
    ''' <param name="NumeroOfferta">Numero dell'offerta.</param>
    ''' <param name="DataOfferta">Data dell'offerta.</param>
    ''' <param name="Intestatario">Intestatario dell'offerta.</param>
    ''' <param name="Valuta">Valuta dell'offerta.</param>
    ''' <param name="IndirizzoAlternativo">Indirizzo in cui consegnare la merce.</param>
    ''' <param name="CausaleVendita">Casuale del documento.</param>
    ''' <param name="Descrizione">Descrizione del documento di trasporto.</param>
    ''' <param name="ModalitaPagamento">Indica la modalità di pagamento associata al documento.</param>
    ''' <param name="Magazzino">Id del magazzino.</param>
    ''' <param name="ModalitaConsegna">Indica la modalità di consegna associata al documento.</param>
    ''' <param name="ModalitaSpedizione">Indica la modalità di spedizione della merce da associare al documento.</param>
    ''' <param name="TempiConsegna">Indica i termini di consegna al documento.</param>
    ''' <param name="Imballo">Indica la modalità di imballo della merce da associare al documento.</param>
    ''' <param name="PercentualeScarto">Percentuale di scarto in origine.</param>
    ''' <param name="Vettore">Id anagrafica Vettore .</param>
    ''' <param name="Vettore2">Id anagrafica Vettore2.</param>
    ''' <param name="ContattoRifFatturazione">Codice riferimento fatturazione.</param>
    ''' <param name="ContattoRifSpedizione">Codice riferimento spedizione.</param>
    ''' <param name="BancaAppoggio">Indica il conto bancario al documento.</param>
    ''' <param name="OrigineMerce">Stringa che riporta l'origine della merce.</param>
    ''' <param name="Consorzio">Id anagrafica Consorzio.</param>
    ''' <param name="Associazione">Id anagrafica Associazione.</param>
    ''' <param name="Capozona">Id anagrafica Capozona.</param>
    ''' <param name="Agente">Id anagrafica Agente.</param>
    ''' <param name="Negozio">Id anagrafica Negozio.</param>
    ''' <param name="AspettoEsterioreBeni">Indica l'aspetto esteriore dei beni al documento.</param>
    ''' <param name="PesoNetto">Peso Netto dei beni al documento.</param>
    ''' <param name="PesoLordo">Peso Lordo dei beni al documento.</param>
    ''' <param name="Colli">Indica i colli presenti al documento.</param>
    ''' <param name="Pallet">Indica la presenza dei colli su pallet da associare al documento.</param>
    ''' <param name="PesoPallet">Peso lordo dei pallet.</param>
    ''' <param name="DataEsito">Indica la data dell'esito da associare al documento.</param>
    ''' <param name="Ricorsiva">Stabilisce se l'offerta deve essere ricorsiva.</param>
    ''' <param name="Validita">Validità dell'offerta.</param>
    ''' <param name="RicalcolaPrezzi">Indica se l'operatore vuole o meno ricalcolare i prezzi sulla copia</param>
    ''' <param name="ScontoPagamento">Percentuale di sconto accordata sul pagamento.</param>
    ''' <param name="Caparra">Percentuale dell'eventuale caparra prevista per l'ordine.</param>
    ''' <param name="CopiaAllegati">Indica se si vogliono copiare gli allegati.</param>
    ''' <param name="CopiaNote">Indica se si vogliono copiare le note.</param>
    ''' <param name="CopiaNoteCommerciali">Indica se si vogliono copiare le note commerciali.</param>
    ''' <param name="Contratto">Chiave anagrafica del contratto associato al RDV.</param>
    ''' <param name="ChiaveListino">Chiave del progmaster associato al listino da forzare sulle righe.</param>
    ''' <param name="ProdottiDaSostituire">Elenco dei prodotti da sostituire separati da virgola.</param>
    ''' <returns>Il codice della nuova offerta di vendita creata, &lt;= 0 se si sono verificati problemi.</returns>
    ''' <remarks>Nella copia delle offerte bisogna stare bene attenti a dove associare la nuova offerta: si tratta di una NUOVA RADICE e non di un nuovo figlio di un'eventuale offerta principale.
    ''' Per questo motivo NON deve essere possibile associare una nuova versione per eventuali documenti successivi.</remarks>
    Public Function CopiaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveOffertaOriginale As Integer, ByVal NumeroProgetto As String, ByVal NumeroOfferta As String, ByVal DataOfferta As Integer, ByVal Intestatario As String, ByVal Valuta As String, ByVal ClienteFatturazione As String, ByVal IndirizzoAlternativo As String, _
                                ByVal CausaleVendita As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal TempiConsegna As String, ByVal Imballo As String, ByVal PercentualeScarto As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, _
                                ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal Consorzio As String, ByVal Associazione As String, ByVal Capozona As String, ByVal Agente As String, ByVal Negozio As String, ByVal AspettoEsterioreBeni As String, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal Colli As Integer, ByVal Pallet As Integer, ByVal PesoPallet As Decimal, ByVal DataEsito As Integer, ByVal Ricorsiva As FunzioniOfferteVendita.Ricorsiva, ByVal Validita As Integer, ByVal RicalcolaPrezzi As Boolean, _
                                ByVal ScontoPagamento As Decimal, ByVal Caparra As Decimal, ByVal CopiaAllegati As Boolean, ByVal CopiaNote As Boolean, ByVal CopiaNoteCommerciali As Boolean, ByVal Contratto As Integer, ByVal ChiaveListino As Integer, ByVal ProdottiDaSostituire As String) As Integer
        ' Every failure below ends in the Catch at the bottom, whether it is a thrown error code,
        ' an exception from a called method or a Boolean.Parse error. Callers therefore only ever
        ' see the new header key or -1, and the thrown strings are error keys rather than readable
        ' messages.
        Try
            ' One price-list helper and one product helper serve both row passes, so every per-row
            ' lookup reuses these two instances.
            Dim FunzionilistinoTesta As New FunzioniListini(Login)
            Dim Fprodotti As New FunzioniProdotti(Login)
            '------------------------
            '- CREO TESTATA OFFERTA-
            '------------------------
            Dim ChiaveOffertaNuova As Integer = CreaTestataOffertaVendita(DBdata, DBdataTran, NumeroProgetto, NumeroOfferta, 0, DataOfferta, Intestatario, IndirizzoAlternativo, Valuta, CausaleVendita, Descrizione, ModalitaPagamento, Magazzino, ModalitaConsegna, ModalitaSpedizione, TempiConsegna, Imballo, PercentualeScarto, Vettore, Vettore2, ContattoRifFatturazione,
                                                                          ContattoRifSpedizione, BancaAppoggio, OrigineMerce, Consorzio, Associazione, Capozona, Agente, Negozio, AspettoEsterioreBeni, PesoNetto, PesoLordo, Colli, Pallet, PesoPallet, DataEsito, True, Ricorsiva, Validita, ScontoPagamento, Caparra, Contratto, ChiaveListino)
            ' The header is written first because every row, note, reference and attachment below
            ' is linked to its key. A key of 0 or less means the header was not written, and the
            ' copy stops before any row is read.
            If ChiaveOffertaNuova <= 0 Then Throw New Exception("er_CreaNuovaOffertaDaRigheInTransito")
            'Prelevo l'anagrafica del cliente di fatturazione 
            Dim ClsElementi As New FunzioniElementi(Login)
            ' The customer record is loaded for Intestatario. Its type, codes, category,
            ' Consorzio, Associazione, financial attributes and Capozona, Agente and Negozio feed
            ' every price-tier and commission lookup below.
            Dim AnagraficaClienteFatturazione As FunzioniElementi.AnagraficaElementi = ClsElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' An empty Codice is treated as customer not found, and the copy stops before any row
            ' is touched.
            If AnagraficaClienteFatturazione.Codice = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & ClienteFatturazione)
            End If
            '------------------------------------------------------------------------------
            '       PRELEVO LISTINO DI VENDITA SE VIENE SPECIFICATO DALL'ELEMENTO
            '------------------------------------------------------------------------------
            Dim ListinoElemento As String = ""
            ' ListinoElemento stays empty unless the customer has financial attributes (Codice
            ' greater than 0) with a non-blank ListinoVendita. The value is then passed to every
            ' tier lookup next to ChiaveListino, the list forced by the caller.
            If AnagraficaClienteFatturazione.AttributiFinanziari.Codice > 0 AndAlso Not (AnagraficaClienteFatturazione.AttributiFinanziari.ListinoVendita Is Nothing OrElse AnagraficaClienteFatturazione.AttributiFinanziari.ListinoVendita.Trim = "") Then
                ListinoElemento = AnagraficaClienteFatturazione.AttributiFinanziari.ListinoVendita
            End If

            ' DocPadri maps the key of an original kit parent row to the key of its copy; the
            ' first pass fills it and the second reads it. For example, old parent 50 copied as
            ' new row 900 gives DocPadri(50) = 900.
            Dim DocPadri As New Hashtable

            ' Maps an original product code to its replacement; rows whose product is not a key
            ' keep their own code.
            Dim DictProdottiDaSostituire As New Dictionary(Of String, String)
            ' The original rows are read once, with their notes, and this same list drives both
            ' passes below.
            Dim ListaRigheOfferta As ArrayList = Me.RecuperaRigheOffertaVendita(DBdata, DBdataTran, ChiaveOffertaOriginale, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

            ' Substitution only happens when the caller supplies a product list. With an empty
            ' string the dictionary stays empty and every row keeps its product.
            If ProdottiDaSostituire.IsNotEmpty() Then
                ' Entries are split on commas only and are not trimmed, so each piece is looked
                ' up, and later matched against row product codes, exactly as written.
                Dim ArrayElementiDaSostituire() As String = ProdottiDaSostituire.Split(","c)
                For Iterator As Integer = 0 To ArrayElementiDaSostituire.Length - 1
                    Dim ElementoDaSostituire As String = ArrayElementiDaSostituire(Iterator)
                    ' Empty pieces are skipped, such as the middle one in "A,,B" or the last one
                    ' after a trailing comma.
                    If ElementoDaSostituire.IsEmpty() Then Continue For
                    ' The replacement is resolved for the offer date. An empty result means there
                    ' is no substitute, and the code is then left out of the dictionary.
                    Dim ElementoSostituto As String = Fprodotti.RecuperaProdottoSostitutivo(DBdata, DBdataTran, ElementoDaSostituire, DataOfferta)
                    '------------------------------------------------------------------------------------------------
                    '       POPOLO DICTIONARY PER CUI VALGO VOCE A CODICE PRODOTTO => A PRODOTTO SOSTITUTIVO
                    '------------------------------------------------------------------------------------------------
                    If ElementoSostituto.IsNotEmpty() AndAlso DictProdottiDaSostituire.ContainsKey(ElementoDaSostituire) = False Then
                        ' A code listed twice keeps the first substitute found, because
                        ' ContainsKey blocks the second Add, which on a Dictionary would throw.
                        DictProdottiDaSostituire.Add(ElementoDaSostituire, ElementoSostituto)
                    End If
                Next
            End If

            '----------------------------------------
            '- CREO RIGHE OFFERTA PADRI E NON KIT -
            '----------------------------------------
            For Each RigaOfferta As RigaOfferta In ListaRigheOfferta
                ' First pass: rows with KKit 0 (not in a kit) and kit parents, whose KKit equals
                ' their own Chiave, go through. Kit components wait for the second pass because
                ' they need their parent's new key; for example, Chiave 51 with KKit 50 is skipped
                ' here.
                If (RigaOfferta.KKit <> 0) AndAlso (RigaOfferta.Chiave <> RigaOfferta.KKit) Then Continue For
                '-----------------------------------------
                '- INSERISCI RIGA OFFERTA NELLA NUOVA RIGA-
                '------------------------------------------
                Dim ProdottoSostitutivo As String = If(DictProdottiDaSostituire.ContainsKey(RigaOfferta.Prodotto), DictProdottiDaSostituire.Item(RigaOfferta.Prodotto), RigaOfferta.Prodotto)
                ' The original description is kept unless the product is actually replaced below.
                Dim DescrizioneProdottoSostitutivo As String = RigaOfferta.DescrizioneProdotto
                ' The description is refreshed only for stock product rows whose product changes.
                ' The comparison is trimmed and case-insensitive, so a substitute that differs
                ' only in case or spacing keeps the old description.
                If RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino AndAlso Not RigaOfferta.Prodotto.Trim.Equals(ProdottoSostitutivo.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim ProdottoSostitutivoInfo As FunzioniProdotti.Prodotto = Fprodotti.PrelevaProdotto(DBdata, DBdataTran, ProdottoSostitutivo, False, False)
                    ' A substitute that cannot be loaded (empty Codice) aborts the whole copy
                    ' rather than writing a row with an unknown product.
                    If If(ProdottoSostitutivoInfo.Codice, "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & ProdottoSostitutivo)
                    End If
                    DescrizioneProdottoSostitutivo = ProdottoSostitutivoInfo.Descrizione.Trim
                End If

                ' Price, discounts and commissions all start from the original row. They are
                ' replaced below only when a tier is found and RicalcolaPrezzi is set.
                Dim PrezzoOriginale As Decimal = RigaOfferta.Prezzo
                Dim PrezzoVenditaOriginale As Decimal = RigaOfferta.PrezzoVendita
                Dim Sconto1 As Decimal = RigaOfferta.Sconto1
                Dim Sconto2 As Decimal = RigaOfferta.Sconto2
                Dim Sconto3 As Decimal = RigaOfferta.Sconto3
                Dim Sconto4 As Decimal = RigaOfferta.Sconto4
                Dim Sconto5 As Decimal = RigaOfferta.Sconto5
                Dim Sconto6 As Decimal = RigaOfferta.Sconto6
                Dim Sconto7 As Decimal = RigaOfferta.Sconto7
                Dim Sconto8 As Decimal = RigaOfferta.Sconto8
                Dim Sconto9 As Decimal = RigaOfferta.Sconto9
                Dim ScontoNC As Decimal = RigaOfferta.ScontoNC
                Dim ProvvigioneCapozona As Decimal = RigaOfferta.ProvvigioneCapozona
                Dim ProvvigioneAgente As Decimal = RigaOfferta.ProvvigioneAgente
                Dim ProvvigioneNegozio As Decimal = RigaOfferta.ProvvigioneNegozio

                ' A new, empty ListinoDettagliato is used when no tier applies, so the
                ' ValoreFinaleReale passed to the row then holds its default.
                Dim ListinoDettagliatoRiga As New FunzioniListini.ListinoDettagliato
                ' In this pass the tier is looked up for every stock product row, even without
                ' RicalcolaPrezzi. ListinoDettagliatoRiga and its ValoreFinaleReale therefore come
                ' from the current price list, while price and discounts may still be the original
                ' ones.
                If RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino Then
                    ' The tier is chosen for the substitute product, the offer date, the row's
                    ' sales quantity, unit and warehouse, the offer currency and the customer's
                    ' data. ListinoElemento and the forced ChiaveListino are passed in as well.
                    Dim ScaglioneRiga As FunzioniListini.Scaglione = FunzionilistinoTesta.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, ProdottoSostitutivo, DataOfferta, RigaOfferta.QuantitaVendita, Valuta, AnagraficaClienteFatturazione.Tipo, TelnoVan.TelnoVan.TipoOrdine.Offerta, AnagraficaClienteFatturazione.Codice, AnagraficaClienteFatturazione.ClienteFatturazione, AnagraficaClienteFatturazione.CategoriaAppartenenza,
                                                                                                      AnagraficaClienteFatturazione.Consorzio, AnagraficaClienteFatturazione.Associazione, "", False, ListinoElemento, RigaOfferta.Magazzino, RigaOfferta.UMVendita, ChiaveListino)
                    ' A tier key of 0 or less means no matching tier; the original values are then
                    ' kept whatever RicalcolaPrezzi says.
                    If ScaglioneRiga.Chiave > 0 Then
                        ListinoDettagliatoRiga = FunzionilistinoTesta.CalcolaListinoDettagliato(ScaglioneRiga)
                        ' With RicalcolaPrezzi the sales price, all nine discounts and ScontoNC
                        ' are overwritten from the tier. The commission variables, still holding
                        ' the original row's values, are then handed to CalcolaProvvigioni.
                        If RicalcolaPrezzi = True Then
                            PrezzoVenditaOriginale = ListinoDettagliatoRiga.Prezzo
                            Sconto1 = ListinoDettagliatoRiga.Sconto1
                            Sconto2 = ListinoDettagliatoRiga.Sconto2
                            Sconto3 = ListinoDettagliatoRiga.Sconto3
                            Sconto4 = ListinoDettagliatoRiga.Sconto4
                            Sconto5 = ListinoDettagliatoRiga.Sconto5
                            Sconto6 = ListinoDettagliatoRiga.Sconto6
                            Sconto7 = ListinoDettagliatoRiga.Sconto7
                            Sconto8 = ListinoDettagliatoRiga.Sconto8
                            Sconto9 = ListinoDettagliatoRiga.Sconto9
                            ScontoNC = ListinoDettagliatoRiga.ScontoNC
                            'Calcolo le provvigioni
                            If FunzionilistinoTesta.CalcolaProvvigioni(DBdata, DBdataTran, ScaglioneRiga, AnagraficaClienteFatturazione, AnagraficaClienteFatturazione.AttributiFinanziari, AnagraficaClienteFatturazione.Capozona, ProvvigioneCapozona, AnagraficaClienteFatturazione.Agente, ProvvigioneAgente, AnagraficaClienteFatturazione.Negozio, ProvvigioneNegozio) = False Then
                                ' A False result from the commission calculation stops the copy.
                                Throw New Exception("er_CalcolaProvvigioni")
                            End If
                        End If
                    End If
                End If
                ' PrezzoOriginale may then be scaled by the unit factor below, while
                ' PrezzoVenditaOriginale stays per sales unit; both values are written to the new
                ' row.
                PrezzoOriginale = PrezzoVenditaOriginale 'Nella scrematura del prezzo FINALE il prezzo originale = ListinoVendita sempre
                '----------------
                '    CONVERSIONE
                '----------------
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali.Item("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali.Item("UTILIZZAUMVENDITA")) AndAlso RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino Then
                    ' The unit record is looked up for the substitute product and the row's sales
                    ' unit. An empty UM means none was found, and the copy stops.
                    Dim UmProdotto As FunzioniProdotti.UMProdotto = Fprodotti.RecuperaUMProdottoDaProdUM(ProdottoSostitutivo, RigaOfferta.UMVendita, True, 0)
                    If If(UmProdotto.UM, "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & ProdottoSostitutivo & "_" & RigaOfferta.UMVendita)
                    ' Multiplying by the unit's Valore: a sales price of 2.50 with Valore 12 gives
                    ' PrezzoOriginale 30.00, while PrezzoVenditaOriginale stays 2.50.
                    PrezzoOriginale *= UmProdotto.Valore
                End If
                ' No document-level job is assigned here: 0 goes to the insert and to the modify
                ' call below.
                Dim CommessaDocumento As Integer = 0
                '------------------------
                '- CREO RIGA OFFERTA NUOVA-
                '------------------------
                Dim nuovachiaveriga As Integer = InserisciRigaOffertaVendita(DBdata, DBdataTran, ChiaveOffertaNuova, NumeroOfferta, 0, DataOfferta, Intestatario, ClienteFatturazione, RigaOfferta.DataConsegnaRichiesta, RigaOfferta.CausaleVendita, RigaOfferta.Magazzino, RigaOfferta.Valuta, RigaOfferta.TipoProdotto, RigaOfferta.TipoRiga, ProdottoSostitutivo, RigaOfferta.UnitaMisura,
                                                                             RigaOfferta.Quantita, PrezzoVenditaOriginale, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, RigaOfferta.Riferimenti, RigaOfferta.DataRiferimenti, "", False, RigaOfferta.CodiceIva, RigaOfferta.Capozona, RigaOfferta.ProvvigioneCapozona, RigaOfferta.Agente,
                                                                             RigaOfferta.ProvvigioneAgente, RigaOfferta.Negozio, RigaOfferta.ProvvigioneNegozio, CommessaDocumento, RigaOfferta.DistintaBase, RigaOfferta.Omaggio, False, False, DescrizioneProdottoSostitutivo, RigaOfferta.Consorzio, RigaOfferta.Associazione, RigaOfferta.AreaManager, RigaOfferta.dimensLun, RigaOfferta.dimensLar, RigaOfferta.dimensAlt, RigaOfferta.dimensioni, RigaOfferta.volume, 0, RigaOfferta.UMVendita, RigaOfferta.QuantitaVendita, PrezzoVenditaOriginale, False, "",
                                                                             RigaOfferta.DataConsegnaPrevista, 0, False, ListinoDettagliatoRiga.ValoreFinaleReale)
                ' The row is inserted first with the unconverted sales price, the original row's
                ' commission values and kit key 0, and is then rewritten by the call below. A key
                ' of 0 or less means the insert failed.
                If nuovachiaveriga <= 0 Then
                    Throw New Exception("er_InserisciRigaOffertaVendita")
                End If

                'modifico la riga
                If Not Me.ModificaRigaOffertaVendita(DBdata, DBdataTran, nuovachiaveriga, Intestatario, ClienteFatturazione, ProdottoSostitutivo, RigaOfferta.DataConsegnaRichiesta, RigaOfferta.UnitaMisura, RigaOfferta.Quantita, PrezzoOriginale,
                                                     Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, RigaOfferta.CodiceIva, RigaOfferta.Riferimenti, RigaOfferta.DataRiferimenti, Capozona, ProvvigioneCapozona, Agente,
                                                     ProvvigioneAgente, Negozio, ProvvigioneNegozio, RigaOfferta.Magazzino, RigaOfferta.Omaggio, False, False, DescrizioneProdottoSostitutivo, False, CommessaDocumento, nuovachiaveriga, RigaOfferta.dimensLun, RigaOfferta.dimensLar,
                                                     RigaOfferta.dimensAlt, RigaOfferta.dimensioni, RigaOfferta.volume, RigaOfferta.Valuta, RigaOfferta.UMVendita, RigaOfferta.QuantitaVendita, PrezzoVenditaOriginale, RigaOfferta.DataConsegnaPrevista, RigaOfferta.Commessa, ListinoDettagliatoRiga.ValoreFinaleReale) Then
                    ' Reaching this throw means ModificaRigaOffertaVendita returned False. That
                    ' call rewrites the new row with the converted PrezzoOriginale, the possibly
                    ' recalculated commissions, and the Capozona, Agente and Negozio given to this
                    ' method in place of the original row's.
                    Throw New Exception("er_ModificaRigaOffertaVendita_" & nuovachiaveriga)
                End If

                ' Only kit parents reach this with a non-zero KKit, since components were skipped
                ' above. Their new key is stored so the second pass can re-link their components.
                If RigaOfferta.KKit <> 0 Then
                    ' If two rows share a KKit, the guard keeps the first copy's key, because
                    ' Hashtable.Add throws on a duplicate key.
                    If Not DocPadri.ContainsKey(RigaOfferta.KKit) Then
                        DocPadri.Add(RigaOfferta.KKit, nuovachiaveriga)
                    End If
                End If
                '--------------------------------------
                '- INSERISCI NOTE RIGA DOCUMENTO VENDITA-
                '--------------------------------------
                For Each NotaRiga As FunzioniCommenti.Nota In RigaOfferta.ListaNote
                    ' Each row note is copied to the new row and offer with its type and six
                    ' report-on flags. Every flag must parse as Boolean, and either a False result
                    ' or a parse error ends the copy.
                    If InserisciNotaRigaOfferta(DBdata, DBdataTran, nuovachiaveriga, ChiaveOffertaNuova, NotaRiga.pa, NotaRiga.CampiCodice("TIPONOTA"),
                                                Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUOFFERTA")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUORDINE")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUALLESTIMENTO")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUDDT")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUFATTURA")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUORDINEPRODUZIONE")), False) = False Then
                        Throw New Exception("er_InserisciNotaRigaOfferta")
                    End If
                Next
                '-----------------------
                '- RIFERIMENTI ARTICOLO-
                '-----------------------
                If RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino Then
                    ' Article references are read by the original row's key and written under the
                    ' new offer and row. A key of 0 or less means the original row had none, and
                    ' nothing is written.
                    Dim ReferenzaRigaPadre As FunzioniOfferteVendita.ReferenzaRiga = Me.RecuperaReferenzaRiga(DBdata, DBdataTran, RigaOfferta.Chiave)
                    If ReferenzaRigaPadre.Chiave > 0 Then
                        If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOffertaNuova, nuovachiaveriga, ReferenzaRigaPadre.CodiceReferenza, ReferenzaRigaPadre.DescrizioneReferenza, ReferenzaRigaPadre.Etichette, ReferenzaRigaPadre.DescrizioneAggiuntiva) Then
                            Throw New Exception("Er_CalcolaReferenzeRiga_" & nuovachiaveriga)
                        End If
                    End If
                End If
                '-------------------

                '---------------------------------------
                ' CALCOLA IMPEGNI DI MAGAGIZZINO
                '---------------------------------------
                If Login.ParametriAziendali.ContainsKey("IMPEGNIMAGAOFFVEN") AndAlso Boolean.Parse(Login.ParametriAziendali.Item("IMPEGNIMAGAOFFVEN")) AndAlso RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino Then
                    Dim ClsMagazzino As New FunzioniMagazzino(Login)
                    ' Commitments are recalculated per product for the row's Magazzino after
                    ' each row is written, so the figure includes every row copied so far. A
                    ' product that appears on several rows is recalculated once per row.
                    If Not ClsMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OffVen(DBdata, DBdataTran, ProdottoSostitutivo, RigaOfferta.Magazzino) Then
                        ' The recalculation runs for the substitute product, so commitments follow
                        ' the product actually written on the new row.
                        Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OFFVen_" & ProdottoSostitutivo & "_" & RigaOfferta.Magazzino)
                    End If
                End If
                ''''''''''''''''''
            Next
            '------------------
            '- RIGHE NON KIT -
            '------------------
            For Each RigaOfferta As RigaOfferta In ListaRigheOfferta
                ' Second pass: only kit components are processed, meaning rows with a non-zero
                ' KKit different from their own Chiave. Every parent copied in the first pass is
                ' already in DocPadri.
                If (RigaOfferta.KKit = 0) OrElse (RigaOfferta.Chiave = RigaOfferta.KKit) Then Continue For
                ' Substitution and description follow the same rules as in the first pass.
                Dim ProdottoSostitutivo As String = If(DictProdottiDaSostituire.ContainsKey(RigaOfferta.Prodotto), DictProdottiDaSostituire.Item(RigaOfferta.Prodotto), RigaOfferta.Prodotto)
                Dim DescrizioneProdottoSostitutivo As String = RigaOfferta.DescrizioneProdotto
                If RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino AndAlso Not RigaOfferta.Prodotto.Trim.Equals(ProdottoSostitutivo.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim ProdottoSostitutivoInfo As FunzioniProdotti.Prodotto = Fprodotti.PrelevaProdotto(DBdata, DBdataTran, ProdottoSostitutivo, False, False)
                    If If(ProdottoSostitutivoInfo.Codice, "").Trim = "" Then
                        ' As in the first pass, an unreadable substitute aborts the copy.
                        Throw New Exception("er_PrelevaProdotto_" & ProdottoSostitutivo)
                    End If
                    DescrizioneProdottoSostitutivo = ProdottoSostitutivoInfo.Descrizione.Trim
                End If
                ' Values start from the original component row and are replaced only when a tier
                ' is found.
                Dim PrezzoOriginale As Decimal = RigaOfferta.Prezzo
                Dim PrezzoVenditaOriginale As Decimal = RigaOfferta.PrezzoVendita
                Dim Sconto1 As Decimal = RigaOfferta.Sconto1
                Dim Sconto2 As Decimal = RigaOfferta.Sconto2
                Dim Sconto3 As Decimal = RigaOfferta.Sconto3
                Dim Sconto4 As Decimal = RigaOfferta.Sconto4
                Dim Sconto5 As Decimal = RigaOfferta.Sconto5
                Dim Sconto6 As Decimal = RigaOfferta.Sconto6
                Dim Sconto7 As Decimal = RigaOfferta.Sconto7
                Dim Sconto8 As Decimal = RigaOfferta.Sconto8
                Dim Sconto9 As Decimal = RigaOfferta.Sconto9
                Dim ScontoNC As Decimal = RigaOfferta.ScontoNC
                Dim ProvvigioneCapozona As Decimal = RigaOfferta.ProvvigioneCapozona
                Dim ProvvigioneAgente As Decimal = RigaOfferta.ProvvigioneAgente
                Dim ProvvigioneNegozio As Decimal = RigaOfferta.ProvvigioneNegozio
                Dim ListinoDettagliatoRiga As New FunzioniListini.ListinoDettagliato
                ' Unlike the first pass, the tier is looked up only when RicalcolaPrezzi is set.
                ' Without it, ListinoDettagliatoRiga stays empty for components.
                If RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino AndAlso RicalcolaPrezzi = True Then
                    Dim ScaglioneRiga As FunzioniListini.Scaglione = FunzionilistinoTesta.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, ProdottoSostitutivo, DataOfferta, RigaOfferta.QuantitaVendita, Valuta, AnagraficaClienteFatturazione.Tipo, TelnoVan.TelnoVan.TipoOrdine.Offerta, AnagraficaClienteFatturazione.Codice, AnagraficaClienteFatturazione.ClienteFatturazione, AnagraficaClienteFatturazione.CategoriaAppartenenza,
                                                                                                          AnagraficaClienteFatturazione.Consorzio, AnagraficaClienteFatturazione.Associazione, "", False, ListinoElemento, RigaOfferta.Magazzino, RigaOfferta.UMVendita, ChiaveListino)
                    ' A tier key of 0 or less keeps the original price, discounts and commissions.
                    If ScaglioneRiga.Chiave > 0 Then
                        ListinoDettagliatoRiga = FunzionilistinoTesta.CalcolaListinoDettagliato(ScaglioneRiga)
                        PrezzoVenditaOriginale = ListinoDettagliatoRiga.Prezzo
                        Sconto1 = ListinoDettagliatoRiga.Sconto1
                        Sconto2 = ListinoDettagliatoRiga.Sconto2
                        Sconto3 = ListinoDettagliatoRiga.Sconto3
                        Sconto4 = ListinoDettagliatoRiga.Sconto4
                        Sconto5 = ListinoDettagliatoRiga.Sconto5
                        Sconto6 = ListinoDettagliatoRiga.Sconto6
                        Sconto7 = ListinoDettagliatoRiga.Sconto7
                        Sconto8 = ListinoDettagliatoRiga.Sconto8
                        Sconto9 = ListinoDettagliatoRiga.Sconto9
                        ScontoNC = ListinoDettagliatoRiga.ScontoNC
                        'Calcolo le provvigioni
                        If FunzionilistinoTesta.CalcolaProvvigioni(DBdata, DBdataTran, ScaglioneRiga, AnagraficaClienteFatturazione, AnagraficaClienteFatturazione.AttributiFinanziari, AnagraficaClienteFatturazione.Capozona, ProvvigioneCapozona, AnagraficaClienteFatturazione.Agente, ProvvigioneAgente, AnagraficaClienteFatturazione.Negozio, ProvvigioneNegozio) = False Then
                            ' A False result from the commission calculation stops the copy.
                            Throw New Exception("er_CalcolaProvvigioni")
                        End If
                        ' The detailed list is computed again from the same tier after the
                        ' commission call, and this later result supplies ValoreFinaleReale to the
                        ' insert.
                        ListinoDettagliatoRiga = FunzionilistinoTesta.CalcolaListinoDettagliato(ScaglioneRiga)
                    End If
                End If
                ' As in the first pass, PrezzoOriginale starts from the chosen sales price before
                ' any unit conversion.
                PrezzoOriginale = PrezzoVenditaOriginale 'Nella scrematura del prezzo FINALE il prezzo originale = ListinoVendita sempre
                '----------------
                '    CONVERSIONE
                '----------------
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali.Item("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali.Item("UTILIZZAUMVENDITA")) AndAlso RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino Then
                    Dim UmProdotto As FunzioniProdotti.UMProdotto = Fprodotti.RecuperaUMProdottoDaProdUM(ProdottoSostitutivo, RigaOfferta.UMVendita, True, 0)
                    ' Here a missing unit is detected by a Chiave of 0 or less rather than by an
                    ' empty UM.
                    If UmProdotto.Chiave <= 0 Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & ProdottoSostitutivo & "_" & RigaOfferta.UMVendita)
                    ' Same scaling as the first pass: Valore 12 turns a sales price of 2.50 into
                    ' 30.00.
                    PrezzoOriginale *= UmProdotto.Valore
                End If
                Dim KKit As Integer = 0
                ' The new parent's key replaces the old one, so old KKit 50 becomes 900. A
                ' component whose parent key is not in DocPadri, for example because the parent
                ' was missing from the list, is written with kit key 0.
                If DocPadri.ContainsKey(RigaOfferta.KKit) Then KKit = DocPadri.Item(RigaOfferta.KKit)
                ' As in the first pass, 0 is passed as the document-level job.
                Dim CommessaDocumento As Integer = 0
                '------------------------
                '- CREO RIGA OFFERTA NUOVA-
                '------------------------
                Dim nuovachiaveriga As Integer = InserisciRigaOffertaVendita(DBdata, DBdataTran, ChiaveOffertaNuova, NumeroOfferta, 0, DataOfferta, Intestatario, ClienteFatturazione, RigaOfferta.DataConsegnaRichiesta, RigaOfferta.CausaleVendita, RigaOfferta.Magazzino, RigaOfferta.Valuta, RigaOfferta.TipoProdotto, RigaOfferta.TipoRiga, ProdottoSostitutivo, RigaOfferta.UnitaMisura,
                                                                             RigaOfferta.Quantita, PrezzoOriginale, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, RigaOfferta.Riferimenti, RigaOfferta.DataRiferimenti, "", False, RigaOfferta.CodiceIva, RigaOfferta.Capozona, ProvvigioneCapozona, RigaOfferta.Agente,
                                                                             ProvvigioneAgente, RigaOfferta.Negozio, ProvvigioneNegozio, CommessaDocumento, RigaOfferta.DistintaBase, RigaOfferta.Omaggio, False, False, DescrizioneProdottoSostitutivo, RigaOfferta.Consorzio, RigaOfferta.Associazione, RigaOfferta.AreaManager, RigaOfferta.dimensLun, RigaOfferta.dimensLar, RigaOfferta.dimensAlt, RigaOfferta.dimensioni, RigaOfferta.volume, KKit, RigaOfferta.UMVendita, RigaOfferta.QuantitaVendita, PrezzoVenditaOriginale, False,
                                                                             RigaOfferta.Commessa, RigaOfferta.DataConsegnaPrevista, 0, False, ListinoDettagliatoRiga.ValoreFinaleReale)
                ' Components are written in a single insert, with no modify call after it. The
                ' insert receives the converted PrezzoOriginale, the current commission values,
                ' the new kit key and RigaOfferta.Commessa.
                If nuovachiaveriga <= 0 Then
                    Throw New Exception("er_InserisciRigaOffertaVendita")
                End If

                '--------------------------------------
                '- INSERISCI NOTE RIGA DOCUMENTO VENDITA-
                '--------------------------------------
                For Each NotaRiga As FunzioniCommenti.Nota In RigaOfferta.ListaNote
                    ' Row notes are copied as in the first pass, and each report-on flag must
                    ' parse as Boolean.
                    If Not InserisciNotaRigaOfferta(DBdata, DBdataTran, nuovachiaveriga, ChiaveOffertaNuova, NotaRiga.pa, NotaRiga.CampiCodice("TIPONOTA"),
                                                    Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUOFFERTA")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUORDINE")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUALLESTIMENTO")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUDDT")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUFATTURA")), Boolean.Parse(NotaRiga.CampiCodice("RIPORTASUORDINEPRODUZIONE")), False) Then
                        Throw New Exception("er_InserisciNotaRigaOfferta")
                    End If
                Next
                '-----------------------
                '- RIFERIMENTI ARTICOLO-
                '-----------------------
                If RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino Then
                    ' References are copied from the original component row, as in the first pass.
                    Dim ReferenzaRigaPadre As FunzioniOfferteVendita.ReferenzaRiga = Me.RecuperaReferenzaRiga(DBdata, DBdataTran, RigaOfferta.Chiave)
                    If ReferenzaRigaPadre.Chiave > 0 Then
                        If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOffertaNuova, nuovachiaveriga, ReferenzaRigaPadre.CodiceReferenza, ReferenzaRigaPadre.DescrizioneReferenza, ReferenzaRigaPadre.Etichette, ReferenzaRigaPadre.DescrizioneAggiuntiva) Then
                            Throw New Exception("Er_CalcolaReferenzeRiga_" & nuovachiaveriga)
                        End If
                    End If
                End If
                '-------------------

                '---------------------------------------
                ' CALCOLA IMPEGNI DI MAGAGIZZINO
                '---------------------------------------
                If Login.ParametriAziendali.ContainsKey("IMPEGNIMAGAOFFVEN") AndAlso Boolean.Parse(Login.ParametriAziendali.Item("IMPEGNIMAGAOFFVEN")) AndAlso RigaOfferta.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoInMagazzino Then
                    Dim ClsMagazzino As New FunzioniMagazzino(Login)
                    ' The recalculation runs for the substitute product and the row's warehouse.
                    If Not ClsMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OffVen(DBdata, DBdataTran, ProdottoSostitutivo, RigaOfferta.Magazzino) Then
                        Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OFFVen_" & ProdottoSostitutivo & "_" & RigaOfferta.Magazzino)
                    End If
                End If
                ''''''''''''''''''
            Next
            ' Attachments are copied only on request. Each attachment row of the original offer
            ' for the current company is read and its document properties are loaded. The file is
            ' then saved again as a new document whose reference is the new offer key.
            If CopiaAllegati Then
                'Inserisco gli allegati
                Dim FDocumentale As New FunzioniDocumentale(Login)
                ' The company code is bound as a parameter, while the original offer key, an
                ' Integer, is concatenated into the query text.
                Dim QueryAllegati As String = "SELECT * FROM dt_offven_all WHERE DITTA=? AND CHIAVEOFFERTA=" & ChiaveOffertaOriginale
                Dim cmdElenco As New Odbc.OdbcCommand(QueryAllegati, DBdata, DBdataTran)
                cmdElenco.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                Dim dadElenco As New Odbc.OdbcDataAdapter(cmdElenco)
                Dim DTAllegati As New DataTable
                dadElenco.Fill(DTAllegati)
                For Each DTRow As DataRow In DTAllegati.Rows
                    ' Properties are read by the document code stored on the attachment row. A
                    ' Codice of 0 or less means the document is unknown, and the copy stops.
                    Dim ProprietaDocumento As FunzioniDocumentale.DocumentProperty = FDocumentale.ProprietaDocumento(DBdata, DBdataTran, DTRow.Item("CODICEDOCUMENTO"))
                    If ProprietaDocumento.Codice <= 0 Then
                        Throw New Exception("er_CopiaAllegati")
                    End If
                    Dim ChiaveAllegato As Long = 0
                    ' How the file is duplicated depends on where the original document keeps its
                    ' content.
                    Select Case ProprietaDocumento.TipoPercorso
                        Case FunzioniDocumentale.TipoPercorso.Assoluto
                            ' For absolute paths the same path is passed as both destination and
                            ' source, so the new document refers to the existing file.
                            ChiaveAllegato = FDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                                    ProprietaDocumento.File, ProprietaDocumento.File, ProprietaDocumento.AliasCodice, ProprietaDocumento.Descrizione, ProprietaDocumento.TipoDocumento, ProprietaDocumento.Numero, ProprietaDocumento.TipoRiferimento, CStr(ChiaveOffertaNuova), Login.Utente, ProprietaDocumento.Versione, ProprietaDocumento.Mime, Date.Today.ToString("yyyyMMdd"), ProprietaDocumento.TipoPercorso, ProprietaDocumento.Comunicazione, ProprietaDocumento.EleIntestatario, 0)
                            If ChiaveAllegato = 0 Then
                                Throw New Exception("er_copiaallegato")
                            End If
                        Case FunzioniDocumentale.TipoPercorso.Relativo
                            ' The new file goes under the standard path for the document type and
                            ' is named Allegato_ plus a timestamp to the second, a unique suffix and
                            ' the Mime as extension.
                            Dim PathDestinazione As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Standard, ProprietaDocumento.TipoDocumento, "", "", 0, "") & "Allegato_" & Date.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & "." & ProprietaDocumento.Mime
                            ' The original file is the source and the generated path is the
                            ' destination.
                            ChiaveAllegato = FDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                                    PathDestinazione, ProprietaDocumento.File, ProprietaDocumento.AliasCodice, ProprietaDocumento.Descrizione, ProprietaDocumento.TipoDocumento, ProprietaDocumento.Numero, ProprietaDocumento.TipoRiferimento, CStr(ChiaveOffertaNuova), Login.Utente, ProprietaDocumento.Versione, ProprietaDocumento.Mime, Date.Today.ToString("yyyyMMdd"), ProprietaDocumento.TipoPercorso, ProprietaDocumento.Comunicazione, ProprietaDocumento.EleIntestatario, 0)
                            If ChiaveAllegato = 0 Then
                                Throw New Exception("er_copiaallegato")
                            End If
                        Case FunzioniDocumentale.TipoPercorso.Database
                            ' Database content is first written to a temporary file under the
                            ' generic path, named Allegato_ plus a timestamp to the second with
                            ' the Mime as extension, and saved from there.
                            Dim PathDestinazione As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "Allegato_" & Date.Now.ToString("yyyyMMddHHmmss") & "." & ProprietaDocumento.Mime
                            ' A False result means the stored content could not be extracted, and
                            ' the copy stops.
                            If Not FDocumentale.RecuperaFileFromDatabase(DBArchivio, DBArchivioTran, ProprietaDocumento.Codice, PathDestinazione) Then
                                Throw New Exception("er_RecuperaFileFromDatabase")
                            End If
                            ChiaveAllegato = FDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                                    ProprietaDocumento.File, PathDestinazione, ProprietaDocumento.AliasCodice, ProprietaDocumento.Descrizione, ProprietaDocumento.TipoDocumento, ProprietaDocumento.Numero, ProprietaDocumento.TipoRiferimento, CStr(ChiaveOffertaNuova), Login.Utente, ProprietaDocumento.Versione, ProprietaDocumento.Mime, Date.Today.ToString("yyyyMMdd"), ProprietaDocumento.TipoPercorso, ProprietaDocumento.Comunicazione, ProprietaDocumento.EleIntestatario, 0)
                            If ChiaveAllegato = 0 Then
                                Throw New Exception("er_copiaallegato")
                            Else
                                ' The temporary file is deleted only after SalvaFile returns a
                                ' key; on failure the throw skips the delete.
                                IO.File.Delete(PathDestinazione)
                            End If
                        Case FunzioniDocumentale.TipoPercorso.PWArchivio
                            Dim PathDestinazione As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "Allegato_" & Date.Now.ToString("yyyyMMddHHmmss") & "." & ProprietaDocumento.Mime
                            ' The document is fetched from the archive into a temporary path. If
                            ' turns a Nothing result into an empty string, so the check below
                            ' catches both cases.
                            Dim PathTemporaneo As String = If(FDocumentale.RecuperaFileFromPWArchivio(ProprietaDocumento), "")
                            If If(PathTemporaneo, "").Trim = "" Then
                                Throw New Exception("er_RecuperaFileFromPWArchivio_" & ProprietaDocumento.Codice)
                            End If

                            ' The fetched temporary file is the source and the generated path is
                            ' the destination.
                            ChiaveAllegato = FDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                                    PathDestinazione, PathTemporaneo, ProprietaDocumento.AliasCodice, ProprietaDocumento.Descrizione, ProprietaDocumento.TipoDocumento, ProprietaDocumento.Numero, ProprietaDocumento.TipoRiferimento, CStr(ChiaveOffertaNuova), Login.Utente, ProprietaDocumento.Versione, ProprietaDocumento.Mime, Date.Today.ToString("yyyyMMdd"), ProprietaDocumento.TipoPercorso, ProprietaDocumento.Comunicazione, ProprietaDocumento.EleIntestatario, 0)
                            If ChiaveAllegato = 0 Then
                                Throw New Exception("er_copiaallegato")
                            Else
                                ' As with database content, the temporary file is removed only
                                ' after a successful save.
                                IO.File.Delete(PathTemporaneo)
                            End If
                    End Select
                    ' Each saved document is linked to the new offer with the description and
                    ' document type of the original attachment row. A key of 0 or less ends the
                    ' copy.
                    Dim ChiaveRigaAllegato As Integer = InserisciRigaAllegato(DBdata, DBdataTran, ChiaveOffertaNuova, ChiaveAllegato, DTRow.Item("DESCRIZIONE"), DTRow.Item("TIPODOCUMENTO"))
                    If ChiaveRigaAllegato <= 0 Then
                        Throw New Exception("er_copiaallegato")
                    End If

                Next
            End If

            ' Header notes are read once, of all types, and then filtered note by note. CopiaNote
            ' takes every non-commercial note, CopiaNoteCommerciali every commercial one, and both
            ' flags together take all of them.
            If CopiaNote OrElse CopiaNoteCommerciali Then
                Dim NoteTestata As ArrayList = RecuperaNoteTestataOffertaVendita(DBdata, DBdataTran, ChiaveOffertaOriginale, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
                For Each NotaTestata As FunzioniCommenti.Nota In NoteTestata
                    Dim NotaCorrente As FunzioniCommenti.Nota = NotaTestata
                    Dim Offerta As Boolean = False
                    ' The OFFERTA flag defaults to False when the field is empty; otherwise it
                    ' must parse as Boolean.
                    If NotaCorrente.CampiCodice("OFFERTA") <> "" Then Offerta = Boolean.Parse(NotaCorrente.CampiCodice("OFFERTA"))
                    ' The filter compares each note's TIPONOTA field with the commercial note
                    ' type.
                    If (CopiaNote AndAlso NotaCorrente.CampiCodice("TIPONOTA") <> FunzioniCommenti.TipoNota.Commerciale) OrElse (CopiaNoteCommerciali AndAlso NotaCorrente.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale) Then
                        If Not InserisciNotaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOffertaNuova, Utility.ValidateString(NotaCorrente.pa, TelnoVan.TelnoVan.MatchType.APEX), NotaCorrente.CampiCodice("POSIZIONE"),
                                                                 Offerta, NotaCorrente.CampiCodice("ARGOMENTONOTA"), NotaCorrente.CampiCodice("DATASCADENZA"), NotaCorrente.CampiCodice("TIPONOTA"), False) Then
                            ' Reaching this throw means a note failed to copy. Each copied note
                            ' keeps its position, topic, due date and type, and its text passes
                            ' through Utility.ValidateString first.
                            Throw New Exception("Er_InserisciNotaTestataOffertaVendita")
                        End If
                    End If
                Next
            End If
            '-------------------                        
            'IMPEGNO IN OFFERTA
            '-------------------
            If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, ChiaveOffertaNuova) Then
                Throw New Exception("er_AggiornaTestataOffertaVendita")
            End If
            '-------------------

            '---------------------------------------------
            'SETTO IL NUMERO DELL'OFFERTA SUSSEQUENTE
            '---------------------------------------------
            Dim ClsAnagrafiche As New FunzioniAnagrafiche(Login)
            ' The sales reason of the new offer must exist, because its type and code select the
            ' numbering series.
            Dim CausaleVenditaRecord As FunzioniAnagrafiche.CausaleVendita = ClsAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, CausaleVendita)
            If If(CausaleVenditaRecord.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)
            End If

            Dim FplPw As New FunzioniPegasoWeb(Login)
            ' The first value returned for the OFFVEN document and this reason is taken as the
            ' series list, and an empty list stops the copy.
            Dim SerieCausale As ArrayList = FplPw.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "OFFVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVenditaRecord.TipoCausale, CausaleVenditaRecord.Codice).Values(0)
            If SerieCausale.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_OFFVEN")
            End If
            ' The counter is set from NumeroOfferta and a year, taken as the first four characters
            ' of DataOfferta as text. An eight-digit yyyyMMdd value gives its leading four digits,
            ' and a value shorter than four digits makes Substring throw. Because this step runs
            ' last, the number is recorded only once the offer is fully built.
            If Not SettaContatoreNumeroOffertaVendita(DBdata, DBdataTran, NumeroOfferta, CInt(DataOfferta.ToString.Substring(0, 4)), SerieCausale) Then
                Throw New Exception("er_SettaContatoreNumeroOffertaVendita")
            End If
            '----------------------------------------------------------------------

            Return ChiaveOffertaNuova
        Catch ex As Exception
            ' The exception is logged with the current user and -1 is returned. Nothing written
            ' before the failure is undone here, so those writes remain in the caller's
            ' transactions.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
