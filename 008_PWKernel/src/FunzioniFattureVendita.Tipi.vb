' Declares the data shapes of the sales-invoice code: structures holding one row of each invoice
' table (header, rows and rows in transit, packaging, instalments, ledger and analytic lines,
' accruals, CONAI exemptions, customs tariffs, e-invoice states, attachments, frozen addresses,
' sending queue), and enums for the codes stored in them. Many enums declare several names for one
' number, so values compare by number, and ToString on a shared number returns only one of its
' names. The header structure builds its order-key list lazily from a comma-separated string and
' derives the document total from its stored totals.
Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Most dates of the header, such as DataFattura and DataCompetenza, are held as Integers,
    ''' while DataCreazione is a Date.
    ''' </summary>
    Public Structure TestataFatturaVendita
        Public Chiave, DataFattura, IndirizzoClieFatt, IndirizzoClieSped, DataConsegna, EsenzioneIva, ContattoRifFatturazione, ContattoRiFSpedizione, ContattoRifIntestatario, IndirizzoIntestatario, DataDecorrenzaPag, DataCompetenza, DataDDTRiferimento, Anno, DataFattDaEmettere As Integer
        Public NumeroFattura, IntestatarioOriginale, ClienteFatturazione, RifClieSped, Valuta, UserCreazione, Causale, ModalitaPagamento, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, RiferimentiFatture, ContoCliente, RegistroIVA, BancaAppoggio, OrigineMerce, BancaCliente, PIVACodFisc, Origine, NumeroDDTRiferimento, MotivazioneDoc, IdSdi, CodContatore, FornitoreAutofattura, RifFattEle, StrChiaviOrdine As String
        Public DataCreazione As Date
        Public Stampato, AllineamentoScadenze, SentContabilita, PreFattura, InviatoFlussoEDI, BolloVirtuale, EseguitoSuddCoan, FattDaEmettere As Boolean
        Public Inviato As FunzioniDocumentale.StatoInvioDocumento
        Public PesoDerivato, PesoNetto, PesoLordo, Colli, Pallet, PesoPallet, Totale, TotaleAcconti, TotaleImposte, Cambio, TotaleValAzienda, TotaleImpSplit, ScontoPagamento, vaScontoPag, TotaleOmaggi, ImportoBollo, TotRitenuta, TotEsenzione As Decimal
        Public AvanzamentoPagamento As StatoPagamentoFattura
        Public EsitoPagamento As EsitoPagamentoFattura
        Public tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag
        Public StatoFattElettronica As StatoFatturazioneElettronica
        Public RaggruppaRighe As RaggrupaRighe
        ''' <summary>
        ''' Being a structure field, this cached reference is copied with the header, so copies made
        ''' after the list was built share one List instance. Setting StrChiaviOrdine directly
        ''' afterwards does not refresh the cache.
        ''' </summary>
        Private _ListaOrdini As List(Of String)
        ' Order keys, kept comma-separated in StrChiaviOrdine (CHIAVIORDINE).
        Public Property ListaOrdini As List(Of String)
            Get
                ' Built on first read: " 12, ,7" gives {"12", "7"}, and blank entries are dropped
                ' after trimming.
                If _ListaOrdini Is Nothing Then _ListaOrdini = (From s In If(StrChiaviOrdine, "").Split(","c) Where s.Trim <> "" Select s.Trim).ToList
                Return _ListaOrdini
            End Get
            Set(ByVal Valore As List(Of String))
                _ListaOrdini = Valore
                ' Setting Nothing stores "" and leaves the cache Nothing, so the next read returns
                ' an empty list.
                StrChiaviOrdine = If(Valore Is Nothing, "", String.Join(",", Valore))
            End Set
        End Property
        ' Document total: taxable net of the payment discount, plus taxes.
        Public ReadOnly Property TotaleFattura As Decimal
            Get
                ' Example: Totale 1000, vaScontoPag 20 and TotaleImposte 215.60 give 1195.60.
                ' TotaleAcconti is not part of this sum.
                Return Totale - vaScontoPag + TotaleImposte
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' One row of an invoice. VaTot and VaTotVa are the value pairs the share and tariff
    ''' recalculations use, ProporzionaValoreSuFatt is the percentage of the invoice a share row
    ''' takes, and EsenteConai selects the row for the CONAI exemption.
    ''' </summary>
    Public Structure RigaFattura
        Public Chiave, ChiaveFattura, DataFattura, DataRiferimenti, ChiaveOrdine, ChiaveRigaOrdine, ChiaveDDT, ChiaveRigaDDT, DataConsegnaRichiesta, DataCreazione, Promozione, Coupon, Ordinamento, kkit As Integer
        Public NumeroFattura, TipoProdotto, CodiceIntestatario, ClienteFatturazione, ClienteSpedizione, Valuta, CausaleVendita, Magazzino, Prodotto, DescrizioneProdotto, UnitaMisura, Riferimenti, CodiceIva, Capozona, Agente, Negozio, DistintaBase, ContoProdotto, TariffaDoganale, Consorzio, Associazione, AreaManager, CentroDiCosto, VoceDiCosto, MegaCons, Commessa, CodRitenuta, UMVendita, MadeIn, MegaAssociazione As String
        Public TipoRiga As TipoRigaCicloAttivo
        Public Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Peso, Colli, ProvvigioneCapozona, ProvvigioneAgente, ProvvigioneNegozio, Cambio, PrezzoValAzienda, VaTot, VaTotVa, VaScontoPag, VaScontoPagVa, QuantitaVendita, PrezzoVendita, PrezzoVenVa, ProporzionaValoreSuFatt As Decimal
        Public Omaggio, EsenteConai As Boolean
        Public ListaNote As ArrayList
        Public OriPrefEu As FunzioniProdotti.OriginePreferenziale
    End Structure

    ''' <summary>
    ''' Has no invoice key, number or value totals of its own; unlike RigaFattura it carries
    ''' IndirizzoAlternativo and ContoStandard.
    ''' </summary>
    Public Structure RigaFatturaInTransito
        Public Chiave, DataRiferimenti, ChiaveOrdine, ChiaveRigaOrdine, ChiaveDDT, ChiaveRigaDDT, DataConsegnaRichiesta, DataCreazione, Promozione, Coupon, Kkit As Integer
        Public TipoProdotto, CodiceIntestatario, ClienteFatturazione, ClienteSpedizione, IndirizzoAlternativo, Valuta, CausaleVendita, Magazzino, Prodotto, DescrizioneProdotto, UnitaMisura, Riferimenti, CodiceIva, Capozona, Agente, Negozio, DistintaBase, CentroDiCosto, VoceDiCosto, ContoStandard, Commessa, UMVendita, MadeIn As String
        Public TipoRiga As TipoRigaCicloAttivo
        Public Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Peso, Colli, ProvvigioneCapozona, ProvvigioneAgente, ProvvigioneNegozio, QuantitaVendita, PrezzoVendita, ProporzionaValoreSuFatt As Decimal
        Public Omaggio As Boolean
        Public ListaNote As ArrayList
        Public OriPrefEu As FunzioniProdotti.OriginePreferenziale
    End Structure

    ''' <summary>
    ''' Packaging rows with a blank CodiceComponente are the ones counted into the row's COLLI.
    ''' </summary>
    Public Structure ImballoRigaFattura
        Public Chiave, ChiaveRigaFattura, ChiaveFattura, ChiaveImballo, MultiploArrotondamento, ChiaveMovimentoCollegato As Integer
        Public CodiceGruppoImballi, CodiceComponente, Magazzino, UM As String
        Public QuantitaImballi, CapacitaImballo, QuantitaAssegnata As Decimal
        Public ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
        Public TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
    End Structure

    ''' <summary>
    ''' Differs from ImballoRigaFattura by having no invoice key and by pointing to an origin
    ''' unloading movement instead of a linked movement.
    ''' </summary>
    Public Structure ImballoRigaFatturaInTransito
        Public Chiave, ChiaveRigaFattura, ChiaveImballo, MultiploArrotondamento, ChiaveMovScaricoOrigine As Integer
        Public CodiceGruppoImballi, CodiceComponente, Magazzino, UM As String
        Public QuantitaImballi, CapacitaImballo, QuantitaAssegnata As Decimal
        Public ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
        Public TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
    End Structure

    ''' <summary>
    ''' One instalment of the invoice; its Chiave is the key EliminaScadenzaFattura deletes.
    ''' </summary>
    Public Structure ScadenzaFatturaVendita
        Public Chiave, ChiaveFattura, DataScadenza, Ordine As Integer
        Public Tipopagamento, TipoRata, Nota, Segno, CodModPag As String
        Public Importo As Decimal
    End Structure

    ''' <summary>
    ''' Its Chiave is the key EliminaReferenzaRiga deletes from dt_fatven_rows_ref.
    ''' </summary>
    Public Structure ReferenzaRiga
        Public Chiave, ChiaveFattura, ChiaveRigaFattura As Integer
        Public CodiceReferenza, DescrizioneReferenza, Etichette, DescrizioneAggiuntiva As String
    End Structure

    Public Structure AccontoFattura
        Public Chiave, ChiaveFattura, Data, ChiaveFatturaAcconto As Integer
        Public Valore As Decimal
        Public Pagamento As String
    End Structure

    ''' <summary>
    ''' Each amount appears as a pair, Importo with ImportoVa and Imposta with ImpostaVA, one per
    ''' currency value.
    ''' </summary>
    Public Structure CoGeFattura
        Public Chiave, KFattura As Integer
        Public ContoClie, Contropartita, CodIva, ContoIva As String
        Public Importo, Imposta, ImportoVa, ImpostaVA As Decimal
        Public Omaggio, StornoAcc, ScPag As Boolean
    End Structure

    ''' <summary>
    ''' An analytic line keeps its own competence date next to the customer account and the
    ''' counterpart, cost centre and cost item.
    ''' </summary>
    Public Structure CoAnFattura
        Public Chiave, KFattura, DataCompetenza As Integer
        Public ContoClie, Contropartita, CentroDiCosto, VoceDiCosto As String
        Public Importo, ImportoVa As Decimal
    End Structure

    ''' <summary>
    ''' Tax lines carry the same amount pairs as CoGeFattura, without customer account or
    ''' counterpart.
    ''' </summary>
    Public Structure CoGeImposteFat
        Public Chiave, KFattura As Integer
        Public CodIva, ContoIva As String
        Public Importo, Imposta, ImportoVa, ImpostaVA As Decimal
        Public StornoAcc As Boolean
    End Structure

    ''' <summary>
    ''' The competence period runs from DataIniComp to DataFineComp, and UsaAnalitica marks whether
    ''' the amount also goes to analytic accounting.
    ''' </summary>
    Public Structure RateoRiscontoFatVen
        Public Chiave, KFatt, DataIniComp, DataFineComp As Integer
        Public Tipo As FunzioniContabilita.TipoRateoRisconto
        Public Conto, Valuta, Descrizione As String
        Public Cambio, Importo, ImportoVA As Decimal
        Public UsaAnalitica As Boolean
    End Structure

    ''' <summary>
    ''' In the rows RicalcolaEsenzioneConai builds, the exemption is always 100% and the weight is
    ''' the product's CONAI weight times the row quantity.
    ''' </summary>
    Public Structure EsenzioneConaiFTVE
        Public Chiave, ChiaveFattura, ChiaveRigaFattura As Integer
        Public Cliente, ClasseConai, CodiceVoceSpesa As String
        Public PercEsenzione, PesoConai, ValoreNetto, ValoreTotale, ValoreTotaleValuta, Cambio As Decimal
    End Structure

    ''' <summary>
    ''' As RicalcolaTariffaDoganale builds these rows, PesoNetto equals PesoLordo, ValoreMerc equals
    ''' VaTot, and ValoreAgg is 0 in both currencies.
    ''' </summary>
    Public Structure TariffaDoganaleFtve
        Public Chiave, ChiaveFattura As Integer
        Public CodiceTariffa, Valuta, MadeIn As String
        Public Qta, PesoNetto, PesoLordo, ValoreMerc, ValoreAgg, VaTot, Cambio, ValoreMercVA, ValoreAggVa, VaTotVA As Decimal
    End Structure

    ' One row of dt_fattele_state.
    Public Structure StatoFattElettronica
        ''' <summary>
        ''' Numeric columns missing from the read row come back as 0 here, and every time and date
        ''' field is kept as text.
        ''' </summary>
        Public Chiave, ChiaveFatt, KDoc, KDocNotifica, Seqnum As Integer
        Public TipoDoc As TipoFattura
        Public NomeDocumento, UrlDocumento, TimeErrore, Token, ErrorCode, TimeNotifica, TokenNotifica, StatoNotifica, IdSdi, NomeNotifica, DataOraRic, DataOraCons, MessageId, Note, DataInvio As String
        Public Caricato As Boolean
        Public HttpStatus As Net.HttpStatusCode
    End Structure

    Public Enum PosizioneRiga
        Transito = 0
        Testata = 1
    End Enum

    ''' <summary>
    ''' NonGestito and NonPagato share 0 with NonGestita, and EmessaScadenza is 1.
    ''' </summary>
    Public Enum StatoPagamentoFattura
        NonGestita
        EmessaScadenza
        NonGestito = NonGestita
        NonPagato = NonGestita
    End Enum

    ''' <summary>
    ''' SenzaEsito is 0, EsitoParziale 1 and EsitoCompletato 2; ConEsito, Pagato and OK are all 2.
    ''' </summary>
    Public Enum EsitoPagamentoFattura
        SenzaEsito
        EsitoParziale
        EsitoCompletato
        ConEsito = EsitoCompletato
        Pagato = EsitoCompletato
        OK = EsitoCompletato
        ' "in zucca": no outcome yet (the card's third case), what a new invoice's X is read as
        InZucca = SenzaEsito
        ''' <summary>
        ''' The explicit codes 4 and 5 leave 3 without a name in this enum.
        ''' </summary>
        NoPresaInCaricoDocumentoFirmato = 4
        NoPresaInCaricoFileAllegato = 5
    End Enum

    ''' <summary>
    ''' Nessuno and NessunoRaggruppaggio share 0 and Si shares 1, so a stored 0 or 1 shows only one
    ''' of its names.
    ''' </summary>
    Public Enum RaggrupaRighe
        NonSelezionato = -1
        NonRaggruppare = 0
        Raggruppa = 1
        RaggruppaTutteLeRighe = 2
        SeStessoProdotto = 3
        ModelloParametrico = 4
        Nessuno = NonRaggruppare
        NessunoRaggruppaggio = NonRaggruppare
        Si = Raggruppa
    End Enum

    ' The stored numbers the invoice list's icons and the sent-invoice filters of the deletion and the archiving name:
    ' 0 not sent, 1 sent, 2 sent to SDI, 3 anomaly, 4 refused, 5 confirmed, 6 queued, 7 in transit to SDI, -1 excluded.
    Public Enum StatoFatturazioneElettronica
        Nessuno = 0
        Inviato = 1
        InviatoSdi = 2
        Anomalia = 3
        Rifiutata = 4
        Confermata = 5
        InCoda = 6
        InTransitoVersoSdi = 7
        Esclusa = -1
        ''' <summary>
        ''' Members without an explicit value count up from here: NondaInviare 9, NonInviabile 10,
        ''' InviatoTransitato 11, InviatoConfermata 12, Verificato 13, Scartata 14, InErrore 15,
        ''' ErroreIdentificativo 16.
        ''' </summary>
        DaInviare = 8
        NondaInviare
        NonInviabile
        InviatoTransitato
        InviatoConfermata
        Verificato
        Scartata
        InErrore
        ErroreIdentificativo
        ''' <summary>
        ''' From here NonInviata, DocumentoNonConsegnato, Nessuna, NonDefinita, Non_Inviata, null
        ''' and NonVerificato all store 0, the same as Nessuno.
        ''' </summary>
        NonInviata = Nessuno
        DocumentoNonConsegnato = Nessuno
        CONSERVATO = 23
        ''' <summary>
        ''' These three follow CONSERVATO (23) and store 24, 25 and 26.
        ''' </summary>
        CONSERVAZIONE_ERRORE
        CONSERVAZIONE_IN_ATTESA_DI_CONFERMA
        COMMESSA_ANNULLO_CONSERVAZIONE
        Nessuna = Nessuno
        NonDefinita = Nessuno
        Non_Inviata = NonInviata
        Rifiutato = Rifiutata
        null = Nessuno
        NonVerificato = Nessuno
        ' An invoice excluded on its card (EscludiFattEle stores AnnullamentoDocumento) is excluded as every reader of
        ' Esclusa takes it (no XML, the grey icon, the search's filter); the card offers it inclusion as NonGestita.
        AnnullamentoDocumento = Esclusa
        NonGestita = Esclusa
        ' The e-invoicing mode of the invoice list offers no box to tick for an invoice without an e-invoice (VUOTO): one excluded from it.
        VUOTO = Esclusa
        ' The sending queue's window offers its refresh and removal for an invoice still waiting there: a queued one.
        DaFatturaInt = InCoda
    End Enum

    ' Values of the DATACOMPIVACOGE parameter: which date the VAT of the invoice takes in the ledger.
    Public Enum DataCompetenzaIvaCoge
        DataCompetenzaDocumento = 0
        DataDocumento = 1
        DataDiRegistrazione = 2
    End Enum

    ' Values of PAPR in an_enti_pfin: how a customer wants documents handled by external applications.
    Public Enum ApplicazioniEsternePrivacy
        Nessuna = 0
        ModalitaFirmareDigitalmenteDocumenti = 1
    End Enum

    ' One row of dt_fatven_all: a document of the archive attached to the invoice.
    Public Structure AllegatoFattura
        Public Chiave, ChiaveFattura, CodiceDocumento As Integer
        Public Descrizione, TipoDocumento As String
    End Structure

    ' One row of dt_fatven_indi: the holder, billing and shipping addresses frozen on the invoice.
    Public Structure IndizzoFatturaVendita
        Public ChiaveFattura, DataFattura, KInd_Int, KInd_Fatt, KInd_Sped, Naz_Int, Naz_Fatt, Naz_Sped As Integer
        Public NumeroFattura, CodIntestatario, RagioneIntestatario, Desc_Int, Indi_Int, Civ_Int, Loc_Int, Prov_Int, Cap_Int As String
        Public Desc_Fatt, Indi_Fatt, Civ_Fatt, Loc_Fatt, Prov_Fatt, Cap_Fatt, Desc_Sped, Indi_Sped, Civ_Sped, Loc_Sped, Prov_Sped, Cap_Sped As String
    End Structure

    ' Names the invoice screens use for the electronic-invoicing states of StatoFattElettronica.
    Public Enum StatoFattVend_FattElettr
        Nessuno = StatoFatturazioneElettronica.Nessuno
        InCoda = StatoFatturazioneElettronica.InCoda
        MandataASdi_DaInviare = StatoFatturazioneElettronica.InviatoSdi
        Inviata = StatoFatturazioneElettronica.Inviato
        InviataASdi_Confermato = StatoFatturazioneElettronica.InviatoConfermata
        Confermata = StatoFatturazioneElettronica.Confermata
        Esclusa = StatoFatturazioneElettronica.Esclusa
        Scartata = StatoFatturazioneElettronica.Scartata
        Anomalia = StatoFatturazioneElettronica.Anomalia
    End Enum

    ' Payment progress values as the screens name them (AvanzamentoPagamento).
    Public Enum AvanzamentoPagamentoFatt
        NonPagata = StatoPagamentoFattura.NonPagato
        EmessaScadenza = StatoPagamentoFattura.EmessaScadenza
    End Enum

    ' FATTCENTRALIZ of the customer's financial data, as the mass-invoicing filters name it.
    Public Enum FATTCENTRALIZ
        ''' <summary>
        ''' Each member takes the number of the matching FattCentralizzata member, so values convert
        ''' between the two enums unchanged.
        ''' </summary>
        NonSpecificata = FunzioniElementi.FattCentralizzata.NonSpecificata
        Centralizzata = FunzioniElementi.FattCentralizzata.Centralizzata
        Singola = FunzioniElementi.FattCentralizzata.Singola
    End Enum

    ' One entry of the electronic-invoice sending queue (dt_fattele_queue).
    Public Structure FattElettronicaInCoda
        Public ChiaveFatt As Integer
        ''' <summary>
        ''' Sent marks whether the queued invoice has gone out; Errore and ParametroErrore hold the
        ''' failure text and its parameter.
        ''' </summary>
        Public Sent As Boolean
        Public Errore, ParametroErrore As String
        Public PWData As Date
    End Structure

End Class
