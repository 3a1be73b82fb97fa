' Declares the value types and enumerations that describe production orders, their phases,
' schedules, time recordings, bookings, MRP rows and press/mould/compound combinations, and
' provides lookups that read booking rows back from dt_ordprz_ril_pren. The structures are plain
' field containers; the two cost properties on RilevazioneOre are their only computed members.
' Each lookup comes in three overloads that chain: the one without a connection opens its own
' connection from Login.DBAziendaString, passes it to the connection-only overload, which passes a
' Nothing transaction to the full overload that builds and runs the SQL. Every overload logs
' exceptions through Utility.LogRecord and returns Nothing, so callers must tell Nothing (failure)
' apart from an empty list (no matching rows).
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniOrdiniProduzione

#Region "Variabili Classe"

    ''' <summary>
    ''' NonImpostato (-1) never reaches the database: the lookups below treat it as "do not filter
    ''' on type", while Versamento (0) and Scarto (1) are written into the query as their numeric
    ''' values.
    ''' </summary>
    Public Enum TipoPrenotazione
        NonImpostato = -1
        Versamento = 0
        Scarto = 1
    End Enum

    ''' <summary>
    ''' One booking row as produced by RiempiStrutturaPrenotazioneRilevazione; the lookups in this
    ''' class select these rows by ChiaveRilevazione, ChiavePrelievoOrigine or ChiaveVersamento, so
    ''' those three keys are the ones that link a booking to a recording, a picking and a deposit.
    ''' </summary>
    Structure PrenotazioneRilevazione
        Public Chiave As Integer
        Public TipoPrenotazione As TipoPrenotazione
        Public ChiaveRilevazione As Integer
        Public ChiaveDistinta As Integer
        Public CodiceProdotto As String
        Public Quantita As Decimal
        Public DataPrelievo As Date
        Public ChiaveLottoPrelievo As Integer
        Public ChiaveTestataLotto As Integer
        Public ChiavePrelievoOrigine As Integer
        Public ChiaveVersamento As Integer
    End Structure

    ''' <summary>
    ''' Being a Structure, a RilevazioneOre is copied on assignment and when passed ByVal, so
    ''' changes made to a copy do not reach the caller's instance.
    ''' </summary>
    Public Structure RilevazioneOre
        Public Chiave As Integer
        Public ChiaveProgramma As Integer
        Public ChiaveFase As Integer
        Public ChiaveOrdine As Integer
        Public CodiceProdotto As String
        Public DataOraInizio As Date
        Public DataOraFine As Date
        Public CodiceDipendente As String
        Public CentroDiLavoro As String
        Public Quantita As Decimal
        Public QuantitaSpecifica As Decimal
        Public QuantitaControllata As Decimal
        Public CostoOrario As Double
        Public CodiceCommessa As String
        Public ChiaveComponente As Integer
        Public TotaleOre As Double
        Public ValoreTotale As Double
        Public Nota As String
        Public NumDipendenti As Decimal
        Public TotaleDifettosita As Decimal
        Public QtaRecuperata As Decimal
        Public TotaleNonRecuperati As Decimal
        Public TotOrePausaOr As Decimal
        Public TotOrePausaSt As Decimal
        Public LineaProduzione As String
        Public Reparto As String
        Public QuantitaVersata As Decimal
        Public NumeroMacchine As Decimal
        Public Peso As Decimal
        Public CostoOrarioManodopera As Decimal

        ''' <summary>
        ''' CostoOrario and TotaleOre are Double, so the whole product is computed in Double and
        ''' only then converted with CDec; for example 40 * 2 machines * 1.5 hours gives 120. A
        ''' result outside the Decimal range makes CDec throw OverflowException.
        ''' </summary>
        Public ReadOnly Property CostoTotaleMacchina As Decimal
            Get
                Return CDec(CostoOrario * NumeroMacchine * TotaleOre)
            End Get
        End Property

        ''' <summary>
        ''' The Decimal factors are multiplied first and the result is then promoted to Double by
        ''' TotaleOre, so this cost is also computed in Double before CDec; for example 25 per hour
        ''' * 3 employees * 2 hours gives 150, and a zero in any factor gives 0.
        ''' </summary>
        Public ReadOnly Property CostoTotaleManodopera As Decimal
            Get
                Return CDec(CostoOrarioManodopera * NumDipendenti * TotaleOre)
            End Get
        End Property
    End Structure


    ''' <summary>
    ''' Unlike RilevazioneOre, the dates here (Data and the programme and phase start and end dates)
    ''' are Integer fields, so any comparison or conversion must use the same integer encoding that
    ''' the code filling them uses.
    ''' </summary>
    Public Structure CaricoProduzione
        Public Chiave As Integer
        ''' <summary>
        ''' TipoRiga uses TipoRigaCaricoProduzione, whose 0 value is OridineProduzioneRilevato, so a
        ''' new CaricoProduzione starts as that row type unless it is set.
        ''' </summary>
        Public TipoRiga As TipoRigaCaricoProduzione
        Public Data As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveFase As Integer
        Public ChiaveProgramma As Integer
        Public CodiceProdotto As String
        Public UM As String
        Public Quantita As Decimal
        Public TempoTotale As Decimal
        Public Impianto As String
        Public LineaProduzione As String
        Public Reparto As String
        Public DataInizioProgr As Integer
        Public DataFineProgr As Integer
        Public DataInizioFase As Integer
        Public DataFineFase As Integer
    End Structure

    ''' <summary>
    ''' Chiave is a String here, while the per-order variant below uses an Integer key.
    ''' </summary>
    Public Structure CombinazionePresseStampiMescole
        Public Chiave As String
        Public Pressa As String
        Public Stampo As String
        Public Mescola As String
        Public Prodotto As String
        Public Fornitore As String
        Public AttivaSegnalazione As Boolean
        Public NumeroEsitiNegativi As Integer
    End Structure

    Public Structure CombinazionePresseStampiMescoleSuOrdine
        Public Chiave As Integer
        Public ChiaveOrdineProduzione As Integer
        Public NumeroOrdineProduzione As String
        Public DataOrdineProduzione As Integer
        Public Pressa As String
        Public Stampo As String
        Public Mescola As String
        Public Prodotto As String
        Public ChiaveDettaglioStampo As String
        Public Domanda1 As Boolean
        Public Domanda2 As Boolean
        Public Domanda3 As Boolean
        Public InizioConfermato As Boolean
        Public DataInizioConfermato As Integer
        Public UtenteInizioConfermato As String
        Public DipendenteBenestareAvvio As String
        Public DataOraBenestareAvvio As Date
        Public AttivaSegnalazione As Boolean
        Public NumeroEsitiNegativi As Integer
    End Structure

    ''' <summary>
    ''' Both Chiave and ChiaveCombinazione are strings, the second matching the String Chiave of
    ''' CombinazionePresseStampiMescole.
    ''' </summary>
    Public Structure CombinazionePresseStampiMescole_Parametro
        Public Chiave As String
        Public ChiaveCombinazione As String
        Public Parametro As String
        Public DescrizioneParametro As String
        ''' <summary>
        ''' The specification and comparison types come from FunzioniAnagrafiche, whereas the
        ''' tolerance type is the TipoTolleranza enum declared in this class.
        ''' </summary>
        Public TipoSpecificaTecnica As FunzioniAnagrafiche.TipoSpecificaTecnica
        Public TipoConfrontoParametro As FunzioniAnagrafiche.TipoConfronto
        Public UM As String
        Public Decimali As Integer
        Public ValoreTestuale As String
        Public ValoreNumerico1 As Decimal
        Public ValoreNumerico2 As Decimal
        Public TipoTolleranza As TipoTolleranza
        Public Tolleranza As Decimal
        ''' <summary>
        ''' Declared Friend and As Object, this is the only member of the structure that is not
        ''' Public, so code outside this assembly cannot read or set it and any typed use needs a
        ''' cast.
        ''' </summary>
        Friend TipoParametro As Object
    End Structure

    Public Structure Difettosita
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveFase As Integer
        Public ChiaveProgramma As Integer
        Public ChiaveRilevazione As Integer
        Public CodiceDifettosita As String
        Public NumeroDifettosita As Integer
        Public NumeroNonRecuperate As Integer
        Public QtaRecuperata As Decimal
    End Structure

    ''' <summary>
    ''' AvanzPrelievo is typed on FunzioniMagazzino.StatoPrelievo, while the other progress field,
    ''' Avanzamento, is a free String.
    ''' </summary>
    Public Structure DistintaOrdine
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public CodiceAssieme As String
        Public Sequenza As Integer
        Public CodiceProdotto As String
        Public DescrizioneProdotto As String
        Public Magazzino As String
        Public LineaProduzione As String
        Public Avanzamento As String
        Public DataInizioOrdine As Integer
        Public DataScadenzaImpegno As Integer
        Public Coefficiente As Decimal
        Public UnitaMisura As String
        Public Quantita As Decimal
        Public QuantitaPrelevata As Decimal
        Public QuantitaScarti As Decimal
        Public QuantitaImpegnata As Decimal
        Public Produttore As String
        Public AnnoScadenza As Integer
        Public SettimanaScadenza As Integer
        Public FaseProduzioneAssociata As String
        Public Recupero As Boolean
        Public SaldaRigaDistinta As Boolean
        Public AvanzPrelievo As FunzioniMagazzino.StatoPrelievo
        Public ChiaveDettaglioRigaCommessa As Integer
    End Structure

    Public Structure EffImpianto
        Public Chiave As Integer
        Public Impianto As String
        Public DataDa As Integer
        Public Efficienza As Decimal
    End Structure

    ''' <summary>
    ''' StatoFase defaults to 0, which no StatoOrdineProduzione member uses, so a phase that is
    ''' never assigned a state matches neither NonImpostato nor any named state.
    ''' </summary>
    Public Structure FasediProduzione
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public CodiceFase As String
        Public CodiceProdotto As String
        Public UnitaMisura As String
        Public Quantita As Decimal
        Public QuantitaProgrammata As Decimal
        Public QuantitaProdotta As Decimal
        Public QuantitaControllata As Decimal
        Public QuantitaScarti As Decimal
        Public QuantitaRecuperata As Decimal
        Public QuantitaNonRecuperata As Decimal
        Public QuantitaVersata As Decimal
        Public Sequenza As Integer
        Public CodiceCommessa As String
        Public ChiaveComponente As Integer
        Public VoceDiCosto As String
        Public CentroDiLavoroPrevisto As String
        Public DescrizioneOperazione As String
        Public Attrezzatura As String
        Public Istruzioni As String
        Public NumeroOperai As Decimal
        Public NumeroMacchine As Decimal
        Public Avanzamento As String
        Public OperazioneEsterna As Boolean
        Public TotaleOre As Decimal
        Public TotOrePausaOr As Decimal
        Public TotOrePausaSt As Decimal
        Public LineaProduzione As String
        Public Reparto As String
        Public DataInizioPrevista As Integer
        Public DataFinePrevista As Integer
        Public StatoFase As StatoOrdineProduzione
        Public MagazzinoPrelievo As String
        Public MagazzinoVersamento As String
        Public SoggettaRilevazione As Boolean
        Public TempoAttrezzaggioPrev As Decimal
        Public TempoMacchinaPrev As Decimal
        Public TempoManodoperaPrev As Decimal
        Public TempoSovrapposizionePrev As Decimal
        Public DataInizioProgr As Integer
        Public DataFineProgr As Integer
    End Structure

    ''' <summary>
    ''' Keeps both totals (TempoManodopera, TempoMacchina) and per-unit times
    ''' (TempoManodoperaUnitario, TempoMacchinaUnitario), so code that changes Quantita has to
    ''' decide whether the totals also need updating.
    ''' </summary>
    Public Structure FasediProduzionePrevista
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public CodiceFase As String
        Public CodiceProdotto As String
        Public UnitaMisura As String
        Public Quantita As Decimal
        Public CentroDiLavoro As String
        Public TempoAttrezzaggio As Decimal
        Public TempoManodopera As Decimal
        Public NumeroAddetti As Decimal
        Public TempoMacchina As Decimal
        Public NumeroMacchine As Decimal
        Public TempoSovrapposizione As Decimal
        Public OperazioneEsterna As Boolean
        Public CodiceAttrezzo As String
        Public DataInizio As Integer
        Public DataFine As Integer
        Public Sequenza As Integer
        Public TempoManodoperaUnitario As Decimal
        Public TempoMacchinaUnitario As Decimal
        Public LineaProduzione As String
        Public Reparto As String
    End Structure

    ''' <summary>
    ''' NoErrore is 0, so a new OrdineProduzioneMELROTRO starts without an error flag. Higher
    ''' members mean a higher severity.
    ''' </summary>
    Public Enum FlagErrore
        NoErrore = 0
        Gravita1 = 1
        Gravita2 = 2
        Gravita3 = 3
        ''' <summary>
        ''' Nessuno is the same value as NoErrore (0), so both names test equal; ErroreConsegna,
        ''' ErroreImpianto and ErroreQtaComponenti (4 to 6) sort above Gravita3 in any numeric
        ''' comparison.
        ''' </summary>
        Nessuno = NoErrore : ErroreConsegna = 4 : ErroreImpianto = 5 : ErroreQtaComponenti = 6
    End Enum

    ''' <summary>
    ''' ScaricoComponente and TipoComponente are typed on enums from FunzioniAnagrafiche, so their
    ''' valid values are defined there.
    ''' </summary>
    Public Structure ImballoOrdine
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveImballo As Integer
        Public CodiceGruppoImballi As String
        Public CodiceComponente As String
        Public Magazzino As String
        Public UM As String
        Public QuantitaImballi As Decimal
        Public CapacitaImballo As Decimal
        Public QuantitaAssegnata As Decimal
        Public ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
        Public MultiploArrotondamento As Integer
        Public TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
        Public QuantitaUtilizzata As Decimal
        Public Saldato As Boolean
        Public DataFabbisogno As Integer
        Public LineaProduzione As String
    End Structure

    ''' <summary>
    ''' Anno and Settimana are held alongside the Integer Data, so code that moves a row to another
    ''' date has to update all three to keep them consistent.
    ''' </summary>
    Public Structure MRPFabbisogniApprovvigionamenti
        Public Chiave As Integer
        Public CodiceProdotto As String
        Public TipoRiga As MRPTipoRiga
        Public CodiceProdottoOrigine As String
        Public Magazzino As String
        Public UM As String
        Public Quantita As Decimal
        Public QuantitaFabbisogno As Decimal
        Public Data As Integer
        Public Anno As Integer
        Public Settimana As Integer
        Public LineaProduzione As String
        Public LineaProduzioneOrigine As String
        Public ChiaveOrdine As Integer
        Public ChiaveRigaOrdine As Integer
        Public IntestatarioOrdine As String
        Public NumeroOrdine As String
        Public DataOrdine As Integer
        Public DataInizioProduzione As Integer
        Public DataFineProduzione As Integer
        Public DataIniziosuggerita As Integer
        Public DataFineSuggerita As Integer
        Public QuantitaSuggerita As Decimal
        Public Analizzato As Boolean
        Public Ordinamento As Integer
        Public ChiaveFabbOrigine As Integer
    End Structure

    ''' <summary>
    ''' Every member has an explicit and distinct value from 0 to 16, so each number maps back to
    ''' exactly one name; a new member needs an unused number to keep that true.
    ''' </summary>
    Public Enum MRPTipoRiga
        Giacenza = 0
        FabbisognoPerVendita = 1
        FabbisognoPerProduzione = 2
        FabbisognoPerContoLavoro = 3
        FabbisognoPerScorta = 4
        ApprovvigionamentoProduzione = 5
        ApprovvigionamentoContoLavoro = 6
        ApprovvigionamentoAcquisto = 7
        PropostaAppProduzione = 8
        PropostaAppContoLavoro = 9
        PropostaAppAcquisto = 10
        GiacenzaExtra = 11
        FabbPuntoRiordino = 12
        FabbScortaExtra = 13
        GiacenzaTransito = 14
        FabbisognoPerCommessa = 15
        GiacenzaCommessa = 16
    End Enum

    Public Structure OrdPrzInCoda
        Public ChiaveOrdine As Integer
        Public NumInvii As Integer
        Public DataIns As Integer
        Public DataPresa As Integer
        Public Inviato As Boolean
    End Structure

    ''' <summary>
    ''' ListaNote is an ArrayList, a reference type, so copying an OrdineProduzione copies only the
    ''' reference: both copies share one note list, and the field is Nothing until it is assigned.
    ''' </summary>
    Public Structure OrdineProduzione
        Public Chiave As Integer
        Public NumeroOrdine As String
        Public DataOrdine As Integer
        Public TipoOrdine As String
        Public CodiceProdotto As String
        Public Magazzino As String
        Public UnitaMisura As String
        Public Quantita As Decimal
        Public QuantitaProgrammata As Decimal
        Public QuantitaProdotta As Decimal
        Public QuantitaScarti As Decimal
        Public QuantitaRecuperata As Decimal
        Public QuantitaNonRecuperata As Decimal
        Public QuantitaVersata As Decimal
        Public LineaProduzione As String
        Public Reparto As String
        Public NumComponentiDistinta As Integer
        Public NumeroFasiProd As Integer
        Public Anno As Integer
        Public Settimana As Integer
        Public Priorita As FunzioniAnagrafiche.Priorita
        ''' <summary>
        ''' StatoOrdineProduzione has no member with value 0, so an order built with New
        ''' OrdineProduzione holds a state that matches no name, not NonImpostato.
        ''' </summary>
        Public StatoOrdine As StatoOrdineProduzione
        Public DataConsegnaRichiesta As Integer
        Public DataInizioProdPrevista As Integer
        Public DataFineProdPrevista As Integer
        Public DataInizioProdEffettiva As Integer
        Public DataFineProdEffettiva As Integer
        Public TempoTotalePrevisto As Decimal
        Public TotaleOre As Decimal
        Public TotOrePausaOr As Decimal
        Public TotOrePausaSt As Decimal
        Public CodiceCommessa As String
        Public SaldaRigaOrdine As Boolean
        Public ListaNote As ArrayList
        Public UserCreazione As String
        Public DataCreazione As Date
        Public Stampato As Boolean
        Public DescProd As String
    End Structure

    Public Structure OrdineProduzioneMELROTRO
        Public Chiave As Integer
        Public Reparto As String
        Public Prodotto As String
        Public DescProd As String
        Public NumeroOrdine As Integer
        Public NumeroRiga As Integer
        Public DataOrdineClie As Integer
        Public DataConsegnaRich As Integer
        Public CodiceOrdine As String
        Public Lotto As String
        Public CodiceCommessa As String
        Public CodCliente As String
        Public RagioneSocialeClie As String
        Public DataOrdineProd As Integer
        Public LineaProd As String
        Public SeqDiProduzione As Integer
        Public DataProduzione As Integer
        Public ConfermaDef As String
        Public QtaOrdine As Decimal
        Public QtaConsegnata As Decimal
        Public Disponibilità As Integer
        Public Scorta As Integer
        Public DscImballo As String
        Public NrImballi As Integer
        Public CapacImballi As Integer
        Public Nota1 As String
        Public Nota2 As String
        Public Nota3 As String
        Public Nota4 As String
        Public Nota5 As String
        Public ValiditaDB As String
        Public ProdRaffinato As String
        Public SchieraAllergeni As String
        Public SchieraIncompatibilita As String
        Public SchieraImpConsentiti As String
        Public SchieraImpEsclusi As String
        Public RigaValida As String
        ''' <summary>
        ''' The field shares its name with the FlagErrore enum; inside the structure the type is
        ''' still reached through the As clause, but outside code can only use it through an
        ''' instance.
        ''' </summary>
        Public FlagErrore As FlagErrore
        Public DescErrore As String
        Public DataModifica As Integer
        Public OraModifica As Integer
        Public FlagModificato As String
        Public TollTipColonnaSospesi As String
        Public TooltipCalendario As String
        Public QtaXLotto As Integer
        Public PresenzaInterm As String
        Public SequenzaGenerazione As Integer
    End Structure

    Public Structure PausaRilevazioneOre
        Public Chiave As Integer
        Public ChiaveFase As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveRilevazione As Integer
        Public DataOraInizio As Date
        Public DataOraFine As Date
        Public TotaleOre As Decimal
        Public Motivazione As String
    End Structure

    ''' <summary>
    ''' Transito is 0, so a default PosizioneRiga is Transito.
    ''' </summary>
    Public Enum PosizioneRiga
        Transito = 0
        Testata = 1
    End Enum

    ''' <summary>
    ''' Both key lists are single strings rather than collections, so callers have to agree on how
    ''' several keys are packed into one value.
    ''' </summary>
    Public Structure ProdottoListaPrelievo
        Public CodiceProdotto As String
        Public ListaChiaviDistinte As String
        Public Quantita As Decimal
        Public Disponibile As Boolean
        Public MagazzinoPrelievo As String
        Public UM As String
        Public ListaChiaviDettagliCommessa As String
    End Structure

    Public Structure ProgrammaProduzione
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveFase As Integer
        Public CodiceProdotto As String
        Public UM As String
        Public Quantita As Decimal
        Public QuantitaProdotta As Decimal
        Public QuantitaControllata As Decimal
        Public QuantitaScarti As Decimal
        Public QuantitaRecuperata As Decimal
        Public QuantitaNonRecuperata As Decimal
        Public QuantitaVersata As Decimal
        Public Impianto As String
        Public LineaProduzione As String
        Public Reparto As String
        Public DataInizio As Date
        Public DataFine As Date
        Public Turno As String
        Public NumeroOperai As Decimal
        Public NumeroMacchine As Decimal
        Public Avanzamento As String
        Public OperazioneEsterna As Boolean
        Public TotaleOre As Decimal
        Public TotOrePausaOr As Decimal
        Public TotOrePausaSt As Decimal
        ''' <summary>
        ''' StatoProgramma and AvanzPrelievo follow the same enums as the phase and the
        ''' bill-of-materials row, so a programme row can be compared with its phase directly.
        ''' </summary>
        Public StatoProgramma As StatoOrdineProduzione
        Public AvanzPrelievo As FunzioniMagazzino.StatoPrelievo
        Public Ordinamento As Integer
        Public OreForzate As Boolean
        Public Efficienza As Decimal
    End Structure

    Public Structure ReferenzaRiga
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public CodiceReferenza As String
        Public DescrizioneReferenza As String
        Public Etichette As String
        Public DescrizioneAggiuntiva As String
    End Structure

    Public Structure RilevazioneCambioLottoComponenteGALDANEX
        Public Chiave As Integer
        Public ChiaveOrdine As Integer
        Public ChiaveRilevazioneCambio As Integer
        Public NumeroStampata As Integer
        Public Utente As String
        Public DataOra As Date
        Public Componente As Integer
        Public Prodotto As String
        Public NumeroLottoInterno As String
    End Structure

    ''' <summary>
    ''' StatoRilevazione defaults to NonIniziato, because that member has value 0, not to
    ''' NonImpostato (-1).
    ''' </summary>
    Public Structure SerialeRilevazione
        Public Chiave As Integer
        Public ChiaveRilevazione As Integer
        Public ChiaveProgramma As Integer
        Public ChiaveFase As Integer
        Public ChiaveOrdine As Integer
        Public CodiceSeriale As String
        Public StatoRilevazione As StatoSerialiRilevazione
        Public Errore As String
    End Structure


    Public Structure SpecificaProduzione
        Public Chiave As Integer
        Public ChiaveFase As Integer
        Public ChiaveOrdine As Integer
        Public CodiceSpecifica As String
        Public Valore As String
        Public Sequenza As Integer
    End Structure

    ''' <summary>
    ''' Many names here are aliases of a few values, for example Chiuso, Evaso and Archiviato all
    ''' equal FinitoConfermato (7). Comparisons therefore cannot tell aliases apart, and ToString or
    ''' Enum.GetName on a shared value may return any of the names that share it.
    ''' </summary>
    Public Enum StatoOrdineProduzione
        NonImpostato = -1
        Confermato = 1
        Rilasciato = 2
        Incorso = 3
        Pausa = 4
        InProduzione = 5
        InFasePrincipale = 6
        FinitoConfermato = 7
        NonIniziato = 8
        Previsione = 9
        ''' <summary>
        ''' Annullato (10), Anomalia (11) and SmaltimentoImpianto (12) are the only values beyond
        ''' the first block; Cancellato and Eliminato are plain aliases of Annullato.
        ''' </summary>
        Annullato = 10 : Anomalia = 11 : SmaltimentoImpianto = 12 : Cancellato = Annullato : Eliminato = Annullato : APERTO = NonIniziato
        Bozza = NonIniziato : dacreare = NonIniziato : NonConfermato = NonIniziato : InAttesaDiNote = NonIniziato : InAttesaDiValidazione = NonIniziato : Predisposto = NonIniziato
        ''' <summary>
        ''' PianificatoManuale is an alias of InProduzione (5), not of Confermato like the other
        ''' planning names on this line, so a manually planned order tests equal to InProduzione.
        ''' </summary>
        PRONTO = NonIniziato : Autorizzato = Confermato : PIANIFICATO = Confermato : PianificatoManuale = InProduzione : Schedulato = Confermato : Riprogrammato = Confermato
        CREATOPROGRAMMADAPIANIFICARE = Confermato : Lanciato = Rilasciato : Avviato = Incorso : AvviatoSulCosto = Incorso : Iniziato = Incorso : InLavorazione = Incorso
        INPAUSA = Pausa : SOSP = Pausa : SOSPESO = Pausa : Interrotto = Pausa : InterruzioneLavoro = Pausa : Bloccato = Pausa
        Parziale = InProduzione : CHIUSA_PARZIALMENTE = InProduzione : ImpegnatoVersato = InProduzione : RecuperoOrdine = InProduzione : Infaseprodprincipale = InFasePrincipale : InFaseProduzionePrincipale = InFasePrincipale
        Chiuso = FinitoConfermato : COMPLETATO = FinitoConfermato : COMPLETATOPROGRAMMA = FinitoConfermato : Completo = FinitoConfermato : Concluso = FinitoConfermato : consuntivato = FinitoConfermato
        Evaso = FinitoConfermato : EXECUTED = FinitoConfermato : ProduzioneCompletata = FinitoConfermato : SALDATO = FinitoConfermato : Terminato = FinitoConfermato : ChiusaSuOrdinePadre = FinitoConfermato
        Archiviato = FinitoConfermato
    End Enum

    ''' <summary>
    ''' Scartato (6) is the only value added after Rilavorato; every other extra name is an alias,
    ''' for example Confermato equals Concluso (3) and Anomalia equals Errore (4).
    ''' </summary>
    Public Enum StatoSerialiRilevazione
        NonImpostato = -1
        NonIniziato = 0
        InAttesaMacchina = 1
        InCorso = 2
        Concluso = 3
        Errore = 4
        Rilavorato = 5
        NonDefinito = NonImpostato : Confermato = Concluso : Scartato = 6
        Rifiutato = Scartato : Anomalia = Errore : InLavorazione = InCorso
    End Enum

    Public Enum TipoDatePreviste
        Nessuno = 0
        Progettazione = 1
    End Enum

    ''' <summary>
    ''' There is no member with value 0, and Testata (5) and Referenza (10) fall outside the 1 to 4
    ''' run, so code that iterates or validates by range has to use the explicit values.
    ''' </summary>
    Public Enum TipoNotaRigaOrdineProduzione
        Utente = 1
        Automatica1 = 2
        Automatica2 = 3
        Prodotto = 4
        Referenza = 10
        NotaSuSingoloOrdine = Utente : Testata = 5
    End Enum

    ''' <summary>
    ''' Except for PrgrammatoSenzaOrdine (5) and Sviluppato (8), every extra name is an alias of one
    ''' of the four base values 0 to 3; for example Pianificazione and DaProgrammare both equal
    ''' PropostaProduzione (3).
    ''' </summary>
    Public Enum TipoRigaCaricoProduzione
        OridineProduzioneRilevato = 0
        OrdineProduzioneProgrammato = 1
        OridineProduzionePrevisione = 2
        PropostaProduzione = 3
        Impegnato = OridineProduzioneRilevato : PrgrammatoSenzaOrdine = 5 : RigaFase = OridineProduzionePrevisione : RigaProgramma = OrdineProduzioneProgrammato : Sviluppato = 8 : CaricoPrevistoOrdine = OridineProduzionePrevisione
        CaricoProgrammato = OrdineProduzioneProgrammato : ProgrammatoConOrdine = OrdineProduzioneProgrammato : DaProgrammare = PropostaProduzione : Pianificazione = PropostaProduzione : Produzione = OridineProduzioneRilevato : ProduzioneEffettiva = OridineProduzioneRilevato
    End Enum

    ''' <summary>
    ''' Only Piu, Meno, PiuMeno, Assoluta (3) and Percentuale (6) are distinct values; every other
    ''' name maps onto Piu (0), Meno (1) or PiuMeno (2), so Esclusiva behaves exactly like Meno.
    ''' </summary>
    Public Enum TipoTolleranza
        Piu = 0
        Meno = 1
        PiuMeno = 2
        Assoluta = 3 : Esclusiva = Meno : Inclusiva = Piu : Percentuale = 6 : EntroPiuMeno = PiuMeno : MenoPiu = PiuMeno
        PiueMeno = PiuMeno : piùmeno = PiuMeno : Simmetrica = PiuMeno : UgualePiuMeno = PiuMeno : menomeno = Meno : Negativa = Meno
        SoloMeno = Meno : piùpiù = Piu : Positiva = Piu : SoloPiu = Piu
    End Enum

    Public Structure VarianteFaseDiProduzione
        Public Chiave As Integer
        Public KFase As Integer
        Public KOrdine As Integer
        Public Variante As String
        Public Quantita As Decimal
        Public QuantitaScarti As Decimal
        Public QuantitaVersata As Decimal
        Public Stoccaggio As Boolean
    End Structure

    Public Structure VarianteVersProduzione
        Public Chiave As Integer
        Public KVersamento As Integer
        Public KOrdine As Integer
        Public Variante As String
        Public QuantitaScarti As Decimal
        Public QuantitaVersata As Decimal
    End Structure

#End Region

#Region "Recupero"

    ''' <summary>
    ''' Builds one SELECT on dt_ordprz_ril_pren scoped by Utility.SQL_DittaStato and
    ''' ChiaveRilevazione, then adds optional filters. For example, recording 15 with Tipo Scarto
    ''' and ChiaveDistinta 0 gives "... AND CHIAVERILEVAZIONE = 15 AND TIPOPRENOTAZIONE = 1" with no
    ''' distinta filter. Returns an empty list when nothing matches and Nothing on any exception.
    ''' </summary>
    Public Function RecuperaPrenotazioniRilevazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRilevazione As Integer, Tipo As TipoPrenotazione, ChiaveDistinta As Integer) As List(Of PrenotazioneRilevazione)
        Try
            Dim ListaReturn As New List(Of PrenotazioneRilevazione)
            Dim Obj As New PrenotazioneRilevazione
            Dim SQL As String
            SQL = "SELECT * FROM dt_ordprz_ril_pren WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND CHIAVERILEVAZIONE = " & ChiaveRilevazione
            ' Concatenating the enum inserts its numeric value, so Versamento adds "= 0" and
            ' Scarto adds "= 1"; NonImpostato leaves every type in the result.
            If Tipo <> TipoPrenotazione.NonImpostato Then
                SQL &= " AND TIPOPRENOTAZIONE = " & Tipo
            End If
            ' Zero or negative distinta keys mean "any distinta", so callers cannot filter for a
            ' distinta key of 0.
            If ChiaveDistinta > 0 Then
                SQL &= " AND CHIAVEDISTINTA = " & ChiaveDistinta
            End If
            ' DBdataTran can be Nothing when the call comes from an overload without a
            ' transaction, and the query is then run without one.
            Dim Righe = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            While Righe.MoveNext
                ' The enumerator is passed while positioned on the current row, so
                ' RiempiStrutturaPrenotazioneRilevazione builds one structure per row, in the
                ' order the rows are returned.
                ListaReturn.Add(RiempiStrutturaPrenotazioneRilevazione(Righe))
            End While
            Return ListaReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it opens one from Login.DBAziendaString, delegates, and closes it. The
    ''' inner overloads catch their own exceptions, so Ris can be Nothing here without this Catch
    ''' running.
    ''' </summary>
    Public Function RecuperaPrenotazioniRilevazioneDaPrelievo(ChiavePrelievo As Integer, Tipo As TipoPrenotazione) As List(Of PrenotazioneRilevazione)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ris = RecuperaPrenotazioniRilevazioneDaPrelievo(DBdata, ChiavePrelievo, Tipo)
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both the success and the failure path; the state check avoids closing twice
            ' after the normal Close, and still closes a connection left open when an exception
            ' happens after Open.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction and leaves it open; DBdata is ByRef but
    ''' is never reassigned.
    ''' </summary>
    Public Function RecuperaPrenotazioniRilevazioneDaPrelievo(ByRef DBdata As OdbcConnection, ChiavePrelievo As Integer, Tipo As TipoPrenotazione) As List(Of PrenotazioneRilevazione)
        Try
            Return RecuperaPrenotazioniRilevazioneDaPrelievo(DBdata, Nothing, ChiavePrelievo, Tipo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query pattern as RecuperaPrenotazioniRilevazione but keyed on CHIAVEPRELIEVOORIGINE,
    ''' with no distinta filter; for example picking 42 with Tipo NonImpostato selects every booking
    ''' type for that picking.
    ''' </summary>
    Public Function RecuperaPrenotazioniRilevazioneDaPrelievo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiavePrelievo As Integer, Tipo As TipoPrenotazione) As List(Of PrenotazioneRilevazione)
        Try
            Dim ListaReturn As New List(Of PrenotazioneRilevazione)
            Dim Obj As New PrenotazioneRilevazione
            Dim SQL As String
            SQL = "SELECT * FROM dt_ordprz_ril_pren WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND CHIAVEPRELIEVOORIGINE = " & ChiavePrelievo
            ' NonImpostato skips the type condition; any other member adds its numeric value.
            If Tipo <> TipoPrenotazione.NonImpostato Then
                SQL &= " AND TIPOPRENOTAZIONE = " & Tipo
            End If
            Dim Righe = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            ' Each row becomes one PrenotazioneRilevazione through the same mapper used by the
            ' other lookups, so all three return identically filled structures.
            While Righe.MoveNext
                ListaReturn.Add(RiempiStrutturaPrenotazioneRilevazione(Righe))
            End While
            Return ListaReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens, delegates and closes in the same way as the picking variant, so a Nothing result can
    ''' come either from this Catch or from the inner overloads.
    ''' </summary>
    Public Function RecuperaPrenotazioniRilevazioneDaVersamento(ChiaveVersamento As Integer, Tipo As TipoPrenotazione) As List(Of PrenotazioneRilevazione)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ris = RecuperaPrenotazioniRilevazioneDaVersamento(DBdata, ChiaveVersamento, Tipo)
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection if an exception stopped the normal Close from running.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes a Nothing transaction, so the rows read do not include uncommitted changes made in a
    ''' transaction on the same connection unless the caller uses the full overload.
    ''' </summary>
    Public Function RecuperaPrenotazioniRilevazioneDaVersamento(ByRef DBdata As OdbcConnection, ChiaveVersamento As Integer, Tipo As TipoPrenotazione) As List(Of PrenotazioneRilevazione)
        Try
            Return RecuperaPrenotazioniRilevazioneDaVersamento(DBdata, Nothing, ChiaveVersamento, Tipo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects bookings linked to one deposit through CHIAVEVERSAMENTO, with the optional type
    ''' filter and no distinta filter; a deposit with no bookings returns an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaPrenotazioniRilevazioneDaVersamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveVersamento As Integer, Tipo As TipoPrenotazione) As List(Of PrenotazioneRilevazione)
        Try
            Dim ListaReturn As New List(Of PrenotazioneRilevazione)
            Dim Obj As New PrenotazioneRilevazione
            Dim SQL As String
            SQL = "SELECT * FROM dt_ordprz_ril_pren WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND CHIAVEVERSAMENTO = " & ChiaveVersamento
            ' The -1 value of NonImpostato is never sent to the database; it only switches the
            ' type filter off.
            If Tipo <> TipoPrenotazione.NonImpostato Then
                SQL &= " AND TIPOPRENOTAZIONE = " & Tipo
            End If
            Dim Righe = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            ' Rows are appended in the order the reader returns them; the query has no ORDER BY,
            ' so callers must not rely on that order.
            While Righe.MoveNext
                ListaReturn.Add(RiempiStrutturaPrenotazioneRilevazione(Righe))
            End While
            Return ListaReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
