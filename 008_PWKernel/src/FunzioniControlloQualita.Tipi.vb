' Declares the value types and enumerations for quality control on lots: lot headers, serials,
' stock per lot, withdrawals, inspection specs and analyses, samples and their readings, and
' non-conformity reports with their attachments. It also adds three methods that edit or delete
' report attachments. Many enums add alias names after their base members, so several names share
' one number and a switch on the value cannot tell them apart. ModificaAllegatoRapportoNC works
' inside a transaction the caller owns. Of the two EliminaAllegatoRapportoNC overloads, one opens
' and commits its own transactions on the company and archive databases and calls the other to do
' the work.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Data.SqlClient
Imports System.Collections.Specialized

Partial Public Class FunzioniControlloQualita

    ''' <summary>
    ''' The first six members take 0 to 5 (Produzione 0, Acquisto 1, ContoLavoro 2, NessunOrdine 3,
    ''' Fittizio 4, RicevutoDaCliente 5). Every later name except InUscita is an alias, so for
    ''' example LottoWIP, ProdottoFinito and TL_Interno all equal 0.
    ''' </summary>
    Public Enum TipoLotto
        Produzione
        Acquisto
        ContoLavoro
        NessunOrdine
        Fittizio
        RicevutoDaCliente
        ''' <summary>
        ''' InUscita is set explicitly to 6 so that it does not collide with the base values. The
        ''' names after the colons on this and the following lines are aliases of earlier members,
        ''' not new values.
        ''' </summary>
        InUscita = 6 : Interno = Produzione : LottoDiSemilavorato = Produzione : LottoWIP = Produzione : Produzione_Stocc = Produzione : SemilavoratoIN = Produzione
        LottoDiAcquistoFornitore = Acquisto : LottoMateriaPrima = Acquisto : LottoPrimoAcquisto = Acquisto : Materiale = Acquisto : LOTTO_PRODUZIONE_FORNITORE = ContoLavoro : LottoContoLavoro = ContoLavoro
        LottoDiAcquistoFornitoreContoLavoro = ContoLavoro : LottoDiProduzioneContoLavoroFornitore = ContoLavoro : Merci_in_Conto_Lavorazione_da_Conto_Lavoro = ContoLavoro : nd = NessunOrdine : Genericolotto = NessunOrdine
        ProdottoFinito = Produzione
        Accettazione = Acquisto : ProduzioneMagazzino = Produzione : InterfogliaOrdine = Produzione : Nessuno = NessunOrdine : ProdottoFittizioManuale = Fittizio
        LottononGestito = Fittizio : FittizioDaMoveSite = Fittizio : LOTTOFITTIZIO = Fittizio : DefaultVuoto = Fittizio : TL_Interno = Produzione : Cliente = RicevutoDaCliente : Fornitore = Acquisto : RispostaDaAcquisto = Acquisto
        Padre = NessunOrdine : DefaultStringa = NessunOrdine : TL_Replicato = NessunOrdine : NonDeterminato = NessunOrdine : Carico = NessunOrdine : Neutro = NessunOrdine : Esistente = NessunOrdine
    End Enum

    ''' <summary>
    ''' NonIniziato is the only member, and 0 is also what an unassigned
    ''' TestataLotto.StatoAnalisiLotto field holds.
    ''' </summary>
    Public Enum StatoAnalisiLotto
        NonIniziato = 0
    End Enum

    ''' <summary>
    ''' The values run from Collaudo 0 to Utilizzata 3, in the same order as the four quantity
    ''' fields of GiacenzaLotto.
    ''' </summary>
    Public Enum TipoQuantita
        Collaudo
        Disponibile
        Impegnata
        Utilizzata
    End Enum

    ''' <summary>
    ''' The base values are Nessuno 0, DDTFornitore 1, MovimentoMagazzino 2, ProduzioneInterna 3,
    ''' Inventario 4, OrdineTerzista 5 and OrdineAcquisto 6. Aliases such as OrdineProduzione and
    ''' RigaVersamentoProduzione therefore both equal 3.
    ''' </summary>
    Public Enum TipoRiferimentoOrigineLotto
        Nessuno
        DDTFornitore
        MovimentoMagazzino
        ProduzioneInterna
        Inventario
        OrdineTerzista
        OrdineAcquisto
        Default_NessunRiferimento = Nessuno : NessunRiferimento = Nessuno : Ordine = ProduzioneInterna : Ordine_Produzione = ProduzioneInterna : OrdineCommessa = ProduzioneInterna : OrdineProduzione = ProduzioneInterna : ordine_di_acquisto = OrdineAcquisto
        ORIGINE_ORDINE_PRODUZIONE = ProduzioneInterna : RIGA_ORDINE_PRODUZIONE = ProduzioneInterna : OrdineLavorazione = OrdineTerzista : RigaDDT_Fornitore = DDTFornitore
        RigaVersamentoProduzione = ProduzioneInterna
        Generico = Nessuno : Manuale = Nessuno : NumeroLibero = Nessuno : Documento = MovimentoMagazzino
    End Enum

    ''' <summary>
    ''' The sixteen base members take 0 to 15 in order. For example, DistintaOrdineProdPrelievo is
    ''' 9, DistintaOrdineProdCarico is 11 and PrelievoDaTerzistaInTransito is 15. Every later name
    ''' is an alias of one of them.
    ''' </summary>
    Public Enum TipoDestinazionePrelievo
        RigaDDTVenditaInTransito
        RigaDDTVendita
        RigaFatturaVendita
        RigaDDTTrasportoInTransito
        RigaDDTTrasporto
        RigaAllestimento
        RigaDaMovimento
        DistintaOrdineProdTrasferimento
        DistintaOrdineProdImpegno
        DistintaOrdineProdPrelievo
        OrdineProduzioneMovimentazione
        DistintaOrdineProdCarico
        ScaricoComponentiImpiegatiDaTerzista
        ScaricoComponentiImpiegatiDaTerzistaInTransito
        PrelievoDaTerzista
        PrelievoDaTerzistaInTransito
        ''' <summary>
        ''' These production-consumption names all resolve to DistintaOrdineProdPrelievo, which is
        ''' 9.
        ''' </summary>
        ConsumoProduzione = DistintaOrdineProdPrelievo : ComponenteGALDANEX = DistintaOrdineProdPrelievo : DistintaOrdineProduzione = DistintaOrdineProdPrelievo : prelievo_diretto_da_ordine = DistintaOrdineProdPrelievo : prelievo_per_produzione = DistintaOrdineProdPrelievo : PrelievoPerProduzione = DistintaOrdineProdPrelievo
        ''' <summary>
        ''' RigaComponenteDistintaOrdineReso maps to DistintaOrdineProdCarico (11), while
        ''' RigaComponenteDistintaOrdine maps to DistintaOrdineProdPrelievo (9). A returned
        ''' component therefore counts as a load, not a withdrawal.
        ''' </summary>
        RigaComponenteDistintaOrdine = DistintaOrdineProdPrelievo : RigaComponenteDistintaOrdineReso = DistintaOrdineProdCarico : ProduzioneODLOck = DistintaOrdineProdImpegno : LottoDiProduzione = OrdineProduzioneMovimentazione : Produzione = OrdineProduzioneMovimentazione : DistintaMDOConto = ScaricoComponentiImpiegatiDaTerzista
        SCARICO_C_LAVORO_DA_FASE_PRODUZIONE = ScaricoComponentiImpiegatiDaTerzista : PrelievoSemilavoratoFornitore = PrelievoDaTerzista : ScorteSottoLinea = DistintaOrdineProdTrasferimento : versoproduzione = DistintaOrdineProdTrasferimento
        DDTVendita = RigaDDTVendita : ClienteDDT = RigaDDTVendita : RigaDocumentoMagazzinoVendita = RigaDDTVendita : FatturaVendita = RigaFatturaVendita : RigaFattura = RigaFatturaVendita : ClienteFattura = RigaFatturaVendita
        Spedizione = RigaAllestimento : AllestimentoVendita = RigaAllestimento : ClienteAllestimento = RigaAllestimento
        ''' <summary>
        ''' OrdineProduzione is one more alias of 9, the same value as ConsumoProduzione.
        ''' </summary>
        OrdineProduzione = DistintaOrdineProdPrelievo
    End Enum

    ''' <summary>
    ''' The values are explicit, so they can be stored as numbers; an unassigned StatoUtilizzo field
    ''' reads as Inutilizzo (0).
    ''' </summary>
    Public Enum StatoUtilizzo
        Inutilizzo = 0
        Bloccato = 1
        InDeroga = 2
        NecessitaContrFinale = 3
    End Enum

    Public Enum StatoSeriale
        InLavorazione = 0
        Buono = 1
        Scarto = 2
        Rilavorato = 3
        ''' <summary>
        ''' Disponibile is an alias of Buono, so a serial that is "available" and one that is "good"
        ''' both store 1.
        ''' </summary>
        Disponibile = Buono
    End Enum

    ''' <summary>
    ''' Errore is -1, so a failure stays apart from the non-negative outcomes.
    ''' QtaNonSuffENecContrFinale is 3, the sum of NecessitaControlloFinale (1) and
    ''' QuantitaNonSufficente (2), and its name combines those two conditions.
    ''' </summary>
    Public Enum ResultContrComplPrelievi
        Errore = -1
        PrelieviCompletati = 0
        NecessitaControlloFinale = 1
        QuantitaNonSufficente = 2
        QtaNonSuffENecContrFinale = 3
    End Enum

    ''' <summary>
    ''' Holds one reading for a sample. It keeps both a numeric and a text value, and two outcomes
    ''' typed as EsitoRilevazioneCampione; an unassigned instance has both outcomes at Nessuno (0).
    ''' </summary>
    Public Structure RilevazioneCampioneControlloQualitaLotti
        Dim Chiave As Integer
        Dim ChiaveCampione As Integer
        Dim ChiaveAnalisi As Integer
        Dim ChiaveControlloQualita As Integer
        Dim ValoreNumerico As Decimal
        Dim ValoreText As String
        Dim Esito As EsitoRilevazioneCampione
        Dim EsitoCommessa As EsitoRilevazioneCampione
        Dim Nota As String
        Dim DataOraCreazione As Date
        Dim DipendenteCreazione As String
        Dim ChiaveTestataLottoOrigine As Integer
        Dim QuantitaCampione As Decimal
    End Structure

    ''' <summary>
    ''' Descrittiva is 0 and Temporale is 4. Aliases such as SiNo and CONFORMITA equal Booleana (1),
    ''' and Numero equals Numerica (3).
    ''' </summary>
    Public Enum TipoRilevazione As Integer
        Descrittiva
        Booleana
        Selezione
        Numerica
        Temporale
        BooleanoOkNO = Booleana : CONFORMITA = Booleana : SiNo = Booleana : Numerico = Numerica : Numero = Numerica : Tempo = Temporale
    End Enum

    ''' <summary>
    ''' The base values are InizioProd 0, PezziOra 1, CampioScatola 2, CicloProd 3, FineProd 4,
    ''' InizioProdPezziOra 5, InizioProdCambioScatola 6 and InizioProdCambioScaPzH 7. For example,
    ''' both CambioScatola and CAMBIO_SCATOLA resolve to 2.
    ''' </summary>
    Public Enum FrequenzaAnalisi As Integer
        InizioProd
        PezziOra
        CampioScatola
        CicloProd
        FineProd
        InizioProdPezziOra
        InizioProdCambioScatola
        InizioProdCambioScaPzH
        CAMBIO_SCATOLA = CampioScatola : CambioScatola = CampioScatola : CICLO_PRODUZIONE = CicloProd : CicloProduzione = CicloProd : FINE_PRODUZIONE = FineProd : FineProduzione = FineProd
        FrequenzaOraria = PezziOra : PEZZI_ORE = PezziOra : PezziOre = PezziOra : INIZIO_PRODUZIONE = InizioProd : InizioProduzione = InizioProd : INIZIO_PRODUZIONE_CAMBIO_SCATOLA = InizioProdCambioScatola
        InizioProduzione_CambioScatola = InizioProdCambioScatola : INIZIO_PRODUZIONE_CAMBIO_SCATOLA_PEZZI_ORE = InizioProdCambioScaPzH : InizioProduzione_CambioScatola_PezziOre = InizioProdCambioScaPzH : InizioProdCambioScatolaFreqOraria = InizioProdCambioScaPzH : INIZIO_PRODUZIONE_PEZZI_ORE = InizioProdPezziOra : InizioProduzione_PezziOre = InizioProdPezziOra
        InizioProdFreqOraria = InizioProdPezziOra
    End Enum

    ''' <summary>
    ''' The values run from Nuovo 0 to Chiuso 3, which is the numbering noted on
    ''' RapportoNonConformita.Esito.
    ''' </summary>
    Public Enum EsitoRapporto
        Nuovo
        InAnalisi
        InAttesaFornitore
        Chiuso
    End Enum

    Public Enum EsitoRilevazioneCampione
        Nessuno = 0
        Positivo = 1
        Negativo = 2
        PositivoForzato = 3
        NegativoForzato = 4
        ''' <summary>
        ''' The "con deroga" names map to the forced outcomes: POSITIVOCONDEROGA is 3 and
        ''' NEGATIVOCONDEROGA is 4. The other aliases map to plain Positivo (1) or Negativo (2).
        ''' </summary>
        OK = Positivo : OKppressoCampioni = Positivo : POSITIVO_OK_PRODUZIONE = Positivo : POSITIVO_SCATOLA = Positivo : POSITIVOCONDEROGA = PositivoForzato : NEGATIVO_OK_PRODUZIONE = Negativo
        NEGATIVO_SCATOLA = Negativo : NegativoppressoCampioni = Negativo : NEGATIVOCONDEROGA = NegativoForzato
    End Enum

    ''' <summary>
    ''' Fornitore is 0, Cliente 1 and Interno 2. RapportoNonConformita.TipoRapporto is declared as
    ''' Integer and so stores these numbers directly.
    ''' </summary>
    Public Enum TipoRapporto 'da non modificare i numero perchè differenziano le tabelle di riferimento
        Fornitore
        Cliente
        Interno
    End Enum

    ''' <summary>
    ''' A numbered sample within a quality check, with its own outcome and quantity; an unassigned
    ''' Esito is Nessuno.
    ''' </summary>
    Public Structure CampioneControlloQualitaLotti
        Dim Chiave As Integer
        Dim ChiaveControlloQualita As Integer
        Dim NumeroCampione As Integer
        Dim Esito As EsitoRilevazioneCampione
        Dim Nota As String
        Dim DataOraCreazione As Date
        Dim DipendenteCreazione As String
        Dim Quantita As Decimal
    End Structure

    ''' <summary>
    ''' A code and description pair; elsewhere the level is carried only as its String code, for
    ''' example in AnalisiControllo.LivelloAnalisi.
    ''' </summary>
    Public Structure LivelloAnalisi
        Dim Codice As String
        Dim Descrizione As String
    End Structure

    Public Structure EsitoControlloQualita
        Dim Codice As String
        Dim Descrizione As String
        Dim OsservazioniAccettate As String
        Dim TipoEsito As TipoEsitoControlloQualita
    End Structure

    ''' <summary>
    ''' Positivo is 0 and Negativo is 1, so an unassigned TipoEsito reads as Positivo.
    ''' </summary>
    Public Enum TipoEsitoControlloQualita
        Positivo
        Negativo
    End Enum

    ''' <summary>
    ''' Uguale is 0 and CompresoTra is 3; an unassigned field defaults to Uguale.
    ''' </summary>
    Public Enum TipoConfronto
        Uguale
        Minore
        Maggiore
        CompresoTra
    End Enum

    ''' <summary>
    ''' Describes an analysis only by its attributes, with no key, base value or tolerance.
    ''' </summary>
    Public Structure AnalisiControllo
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoAnalisi As String
        Dim TipoRilevazione As TipoRilevazione
        Dim TipoConfronto As TipoConfronto
        Dim UM As String
        Dim NumeroDecimali As Integer
        Dim ValoriPredefiniti As String
        Dim Laboratorio As String
        Dim Strumento As String
        Dim LivelloAnalisi As String
        Dim Note As String
    End Structure

    ''' <summary>
    ''' Repeats the attributes of AnalisiControllo and adds the keys that tie the analysis to a
    ''' check and to a specification row. It also adds base value, tolerances, critical flag and
    ''' frequency, with PezziPzH and OrePzH alongside.
    ''' </summary>
    Public Structure AnalisiControlloQualitaLotti
        Dim Chiave As Integer
        Dim ChiaveControlloQualita As Integer
        Dim ChiaveAnalisiCapitolato As Integer
        Dim ChiaveCapitolato As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoAnalisi As String
        Dim TipoRilevazione As TipoRilevazione
        Dim TipoConfronto As TipoConfronto
        Dim UM As String
        Dim NumeroDecimali As Integer
        Dim ValoriPredefiniti As String
        Dim Laboratorio As String
        Dim Strumento As String
        Dim LivelloAnalisi As String
        Dim Note As String
        Dim ValoreBase As Decimal
        Dim TolleranzaNegativa As Decimal
        Dim TolleranzaPositiva As Decimal
        Dim QuoteCritiche As Boolean
        Dim Frequenza As FrequenzaAnalisi
        Dim DescrizioneFrequenza As String
        Dim PezziPzH As Decimal
        Dim OrePzH As Decimal
    End Structure

    ''' <summary>
    ''' Has the same fields as AnalisiControlloQualitaLotti except for the keys, which here are only
    ''' Chiave and ChiaveCapitolato.
    ''' </summary>
    Public Structure AnalisiCapitolatoControllo
        Dim Chiave As Integer
        Dim ChiaveCapitolato As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoAnalisi As String
        Dim TipoRilevazione As TipoRilevazione
        Dim TipoConfronto As TipoConfronto
        Dim UM As String
        Dim NumeroDecimali As Integer
        Dim ValoriPredefiniti As String
        Dim Laboratorio As String
        Dim Strumento As String
        Dim LivelloAnalisi As String
        Dim Note As String
        Dim ValoreBase As Decimal
        Dim TolleranzaNegativa As Decimal
        Dim TolleranzaPositiva As Decimal
        Dim QuoteCritiche As Boolean
        Dim Frequenza As FrequenzaAnalisi
        Dim DescrizioneFrequenza As String
        Dim PezziPzH As Decimal
        Dim OrePzH As Decimal
    End Structure

    ''' <summary>
    ''' Generico is 0 and RiceTerzista is 5. Iniziale is set explicitly to 6, and
    ''' CQ_CONTROLLIPROCESSO is an alias of inProduzione (2).
    ''' </summary>
    Public Enum TipoControllo
        Generico
        RiceFornitore
        inProduzione
        FinaleProduzione
        Riqualifica
        RiceTerzista
        CQ_CONTROLLIPROCESSO = inProduzione : Iniziale = 6
    End Enum

    ''' <summary>
    ''' Because asDefault is -1, NoControllo becomes 0, FreePass 1, Normale 2, Ridotto 3, Rinforzato
    ''' 4 and Discontinuo 5, with TuttiICapi explicitly 6. An unassigned field therefore reads as
    ''' NoControllo, not asDefault.
    ''' </summary>
    Public Enum PianoIspezione
        asDefault = -1
        NoControllo
        FreePass
        Normale
        Ridotto
        Rinforzato
        Discontinuo
        nessuno = NoControllo : NonIspezionareMai = NoControllo
        TuttiICapi = 6
    End Enum

    ''' <summary>
    ''' A specification that joins family, product, holder and phase with an inspection level, AQL
    ''' and inspection plan.
    ''' </summary>
    Public Structure CapitolatoControllo
        Dim Chiave As Integer
        Dim Descrizione As String
        Dim Famiglia As String
        Dim Prodotto As String
        Dim Intestatario As String
        Dim FaseControllo As String
        Dim LivelloIspezione As String
        Dim AQL As Decimal
        Dim Nota As String
        Dim TipoControllo As TipoControllo
        Dim pianoIspezione As PianoIspezione
    End Structure

    ''' <summary>
    ''' Dates are held as Integer values, not Date. An unassigned instance has TipoLotto Produzione
    ''' (0) and TipoRiferimentoOrigine Nessuno (0).
    ''' </summary>
    Public Structure TestataLotto
        Dim Chiave As Integer
        Dim TipoLotto As TipoLotto
        Dim LottoInterno As String
        Dim LottoEsterno As String
        Dim CodiceElemento As String
        Dim CodiceProdotto As String
        Dim MagazzinoOrigine As String
        Dim DataLotto As Integer
        Dim DataScadenza As Integer
        Dim DataScadenzaRiqualificata As Integer
        Dim QuantitaOrigine As Decimal
        Dim Descrizione As String
        Dim StatoAnalisiLotto As StatoAnalisiLotto
        Dim TipoRiferimentoOrigine As TipoRiferimentoOrigineLotto
        Dim ChiaveRigaRiferimentoOrigine As Integer
        Dim ChiaveTestataRiferimentoOrigine As Integer
        Dim StatoUtilizzo As StatoUtilizzo
    End Structure


    ''' <summary>
    ''' TipoOrigine reuses the TipoLotto enum; StatoSeriale defaults to InLavorazione (0).
    ''' </summary>
    Public Structure TestataSerialeLotto
        Dim Chiave As Integer
        Dim Seriale As String
        Dim DataSeriale As Integer
        Dim TipoOrigine As TipoLotto
        Dim ChiaveOrigine As Integer
        Dim CodiceProdotto As String
        Dim ChiaveTestataLotto As Integer 'lotto interno
        Dim StatoSeriale As StatoSeriale
    End Structure


    ''' <summary>
    ''' Stock of one lot in one warehouse, split into the four quantities listed in TipoQuantita.
    ''' </summary>
    Public Structure GiacenzaLotto
        Dim Chiave As Integer
        Dim ChiaveTestataLotto As Integer
        Dim TipoLotto As TipoLotto
        Dim LottoInterno As String
        Dim LottoEsterno As String
        Dim CodiceProdotto As String
        Dim Magazzino As String
        Dim Descrizione As String
        Dim QuantitaCollaudata As Decimal
        Dim QuantitaDisponibile As Decimal
        Dim QuantitaImpegnata As Decimal
        Dim QuantitaUtilizzata As Decimal
    End Structure

    ''' <summary>
    ''' One withdrawal from a lot towards a destination. The destination kind is a
    ''' TipoDestinazionePrelievo value, and ChiavePrelievoOrigine links to an earlier withdrawal.
    ''' </summary>
    Public Structure Prelievo
        Dim Chiave As Integer
        Dim TipoDestinazionePrelievo As TipoDestinazionePrelievo
        Dim ChiaveDestinazione As Integer
        Dim ChiaveLottoPrelievo As Integer
        Dim ChiaveTestataLotto As Integer
        Dim CodiceProdotto As String
        Dim Quantita As Decimal
        Dim DataPrelievo As Integer
        Dim Magazzino As String
        Dim ChiavePrelievoOrigine As Integer
        Dim ChiaveRiferimentoDestinazione As Integer
    End Structure

    ''' <summary>
    ''' A barcode reading tied to a withdrawal; Stato is free text, not an enum.
    ''' </summary>
    Public Structure RilevazioneBarcodeXPrelievo
        Dim Chiave As Integer
        Dim TipoDestinazionePrelievo As TipoDestinazionePrelievo
        Dim ChiaveDestinazione As Integer
        Dim ChiaveEtichetta As Integer
        Dim ChiaveLottoPrelievo As Integer
        Dim CodiceProdotto As String
        Dim QuantitaPrelevata As Decimal
        Dim ChiavePrelievo As Integer
        Dim Stato As String
    End Structure

    ''' <summary>
    ''' One quality check on a lot. Esito, Osservazione and Azione are plain strings, while the
    ''' plan, state and check type use the enums above.
    ''' </summary>
    Public Structure ControlloQualitaLotti
        Dim Chiave As Integer
        Dim ChiaveTestataLotto As Integer
        Dim ChiaveLottoGiacenze As Integer
        Dim NumeroControllo As String
        Dim DataControllo As Integer
        Dim Descrizione As String
        Dim FaseControllo As String
        Dim LivelloIspezione As String
        Dim pianoIspezione As PianoIspezione
        Dim AQL As Decimal
        Dim QuantitaLotto As Decimal
        Dim QuantitaDaControllare As Decimal
        Dim QuantitaControllata As Decimal
        Dim QuantitaDifettosa As Decimal
        Dim PercDifetti As Decimal
        Dim Esito As String 'istituzionalizzare
        Dim Osservazione As String 'istituzionalizzare
        Dim NotaOsservazione As String 'forzatura
        Dim Azione As String 'rielaborare  stampare accetta
        Dim MagazzinoDestinazione As String 'if azione then accetta = magazzino articolo non conforme
        Dim Respinti As Decimal
        Dim StatoControllo As StatoControlloQualitaLotti
        Dim Dipendente As String
        Dim Laboratorio As String
        Dim DataEsito As Integer
        Dim TipoControllo As TipoControllo
        Dim Nota As String
    End Structure

    ''' <summary>
    ''' The values run from NonConfermato 0 to Finito 3.
    ''' </summary>
    Public Enum StatoControlloQualitaLotti
        NonConfermato
        Confermato
        BenestareAvvio
        Finito
    End Enum

    ''' <summary>
    ''' A non-conformity report. TipoRapporto is an Integer that holds TipoRapporto numbers, and
    ''' Inviato reuses the document-sending state of FunzioniDocumentale.
    ''' </summary>
    Public Structure RapportoNonConformita
        Dim Chiave As Integer
        Dim ChiaveTestataLotto As Integer
        Dim ChiaveTicket As Integer
        Dim ChiaveControllo As Integer
        Dim ChiaveDdt As Integer
        Dim ChiaveRigaDdt As Integer
        Dim NumeroRapporto As String
        Dim DataRapporto As Integer
        Dim TipoRapporto As Integer
        Dim Elemento As String
        Dim Quantita As Decimal
        Dim QuantitaControllata As Decimal
        Dim QuantitaDiffettosa As Decimal 'inserita dal fornitore
        Dim QuantitaRespinta As Decimal 'inserita dal laboratorio
        Dim Prodotto As String
        Dim DifettositaRilevate As String
        Dim CopiaConoscenza As String
        Dim MessaggioFornitore As String
        Dim MagazzinoDestMerce As String
        Dim CausaleMagazzino As String
        Dim AzioneControllo As String ' rielaborare accettare 
        Dim CodiceOpeRecupero As String
        Dim CodiceOpePagamento As String
        Dim QuantitaRimborso As Decimal
        Dim OreRecupero As Decimal
        Dim TimbroAddebito As Boolean
        Dim Provvedimenti As String
        Dim Responsabile As String
        Dim DataResponsabile As Integer
        Dim Collaudatore As String
        Dim DataCollaudo As Integer
        Dim Laboratorio As String
        Dim LivelloAnalisi As String
        Dim Aql As Decimal
        Dim Stampato As Boolean
        Dim Inviato As FunzioniDocumentale.StatoInvioDocumento
        Dim Esito As EsitoRapporto ' 0 nuovo, 1 in analisi, 2 in attesa fornitore, 3 chiuso
        Dim DataEsito As Integer
        Dim UtenteEsito As String
        Dim VerificaRisultati As String
    End Structure

    ''' <summary>
    ''' CodiceDocumento is the document key that the delete overload passes to EliminaFile after it
    ''' removes this row.
    ''' </summary>
    Public Structure AllegatoRapportoNc
        Dim Chiave As Integer
        Dim ChiaveRapporto As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    ''' <summary>
    ''' Aggiorna descrizione/tipo documento del record di dt_lotti_rapnc_all
    ''' e aggiorna i valori presenti sul documento della tabella dati_documento_ md5file basandosi sul record di dt_lotti_rapnc_all
    ''' con il valore passato in ChiaveDocumento 
    ''' </summary>
    ''' <param name="DBdata">Odbc connection verso il db aziende</param>
    ''' <param name="DBdataTran">Odbc transaction verso il db aziende</param>
    ''' <param name="ChiaveAllegato">Chiave primaria di dt_lotti_rapnc_all</param>
    ''' <param name="ChiaveRapporto">Chiave del rapporto di non conformita relativo</param>
    ''' <param name="ChiaveDocumento">Chiave file sul documentale</param>
    ''' <param name="Descrizione">Descrizione inserito nella modifica</param>
    ''' <param name="Tipo">Tipo documento inserito nella modifica</param>
    ''' <param name="Numero">Numero documento inserito nella modifica</param>
    ''' <param name="Data">Data documento inserita nella modifica</param>
    ''' <returns>true se operazione va a buon fine</returns>
    Public Function ModificaAllegatoRapportoNC(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveRapporto As Integer, _
                                               ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        ' The method neither commits nor rolls back. When it returns False, the attachment row may
        ' already be updated, so the caller must roll back DBdataTran.
        Try

            Dim funzioniDocumentale As New FunzioniDocumentale(Login)
            Dim query As String
            Dim cmd As OdbcCommand


            ' Descrizione is put into the text after Utility.ValidateString. User, program and
            ' type are sent as ODBC "?" markers, which bind by the order in which parameters are
            ' added, not by name. The AddWithValue calls must therefore follow the SET order.
            query = "UPDATE dt_lotti_rapnc_all SET"
            query &= " PWDATA=CURRENT_TIMESTAMP,"
            query &= " PWUTENTE=?,"
            query &= " PWPROGRAMMA=?,"
            query &= " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.DataBase) & "',"
            query &= " TIPODOCUMENTO=?"
            ' Both keys must match. An attachment key paired with another report's key updates no
            ' row and ends in the error below.
            query &= " WHERE CHIAVE = " & ChiaveAllegato
            query &= " AND CHIAVERAPPORTO = " & ChiaveRapporto

            cmd = New OdbcCommand(query, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("@TIPODOCUMENTO", If(Tipo, ""))

            ' Exactly one row must change; zero matches raise an error that carries the attachment
            ' key.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaAllegatoRapportoNC_" & ChiaveAllegato)
            End If

            ' The document attributes are changed only after the row update succeeds, in the same
            ' transaction, with an empty string and 0 for the last two arguments.
            If Not funzioniDocumentale.ModificaAttributiFile(DBdata, DBdataTran, ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) Then
                Throw New Exception("er_modificadocumentoallegato")
            End If

            Return True
        Catch ex As Exception
            ' Errors are logged with the current user and turned into a False result.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chiave arrives as text and is converted with CInt in the inner overload. Non-numeric text
    ''' throws there and comes back here as False.
    ''' </summary>
    Public Function EliminaAllegatoRapportoNC(ByVal Chiave As String) As Boolean
        Dim DB As New OdbcConnection
        Dim TRDB As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim TRDBArchivio As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            TRDB = DB.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            ' Both transactions are opened before the inner call, because it deletes from the
            ' company database and the archive.
            TRDBArchivio = DBArchivio.BeginTransaction

            If Not EliminaAllegatoRapportoNC(DB, TRDB, DBArchivio, TRDBArchivio, Chiave) Then Throw New Exception("er_EliminaAllegato")
            ' The company transaction is committed first and then set to Nothing, so that a later
            ' failure does not try to roll it back again.
            TRDB.Commit()
            TRDB = Nothing
            TRDBArchivio.Commit()
            DB.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            ' Only transactions that are still referenced are rolled back, before the error is
            ' logged.
            If TRDB IsNot Nothing Then TRDB.Rollback()
            If TRDBArchivio IsNot Nothing Then TRDBArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        Finally
            ' Closing here covers both the failure path and the success path, in which the
            ' connections are already closed.
            If Not DB.State = ConnectionState.Closed Then DB.Close()
            If Not DBArchivio.State = ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function

    Public Function EliminaAllegatoRapportoNC(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            Dim ObjRapportoNc As AllegatoRapportoNc

            ' The attachment is read before its row is deleted, because CodiceDocumento is needed
            ' afterwards; a Chiave of 0 or less in the result is treated as not found.
            ObjRapportoNc = RecuperaAllegatoRapportoNC(DBdata, DBdataTran, CInt(Chiave))
            If ObjRapportoNc.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato_" & Chiave)

            ' The delete filters on CHIAVE only, and a result of 0 or less is treated as failure.
            Dim sc As New StringCollection
            sc.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_rapnc_all", sc, True) <= 0 Then Throw New Exception("er_delete_AllegatoRapNc_" & Chiave)

            ' The file is removed only after its row is gone, using both the company and archive
            ' connections of the caller.
            Dim funzioniDocumentale As New FunzioniDocumentale(Login)
            If Not funzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ObjRapportoNc.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            ' The caller's transactions are left open, so the caller decides whether to roll them
            ' back.
            Utility.LogRecord(ex, Login.Utente)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Groups the inputs of an AQL sampling case (lot quantity, inspection level, plan and AQL)
    ''' with the sample size, the accept and reject limits, and a result flag.
    ''' </summary>
    Public Structure AQLLimit
        Dim result As Boolean
        Dim qtaLotto As Decimal
        Dim livelloIspezione As String
        Dim pianoIspezione As PianoIspezione
        Dim AQL As Decimal
        Dim qtaCampione As Decimal
        Dim limiteAccettato As Decimal
        Dim limiteRespinto As Decimal
    End Structure
End Class
