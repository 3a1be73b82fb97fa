' Declares the record shapes and coded choices of the product module as nested structures and
' enums of the partial class FunzioniProdotti. The structures hold field values only, and the
' single read-only property in Prodotto is the only code. Structures are value types, so each
' assignment or ByVal pass copies every field. The ArrayList fields of Prodotto are references,
' though, so copies share those lists. A fresh instance has Nothing strings, zero numbers and enum
' fields at their 0 member rather than at NonImpostato, so a caller that needs NonImpostato must
' set it.
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Web.HttpUtility
Imports OfficeOpenXml
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

#Region "Structures"

    ''' <summary>
    ''' Its first seven fields, Inuse through Ditta, match in name and type the opening fields of
    ''' MacroSottogruppo, Sottogruppo and Prodotto.
    ''' </summary>
    Public Structure Famiglia
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Ditta As String
        Public Stato As String
        Public Codice As String
        Public Descrizione As String
        Public EscludiListaMov As Boolean
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public ContoStdAcquisti As String
        Public ContoStdVendite As String
        Public TariffaDoganale As String
        Public macroFamiglia As String
        Public DescMacroFamiglia As String
        Public gruppoMacroFam As String
        Public DescGruppoMacroFam As String
        Public VoceDiRicavo As String
        Public escludiCalcPesoNet As Boolean
        Public Scomparto As String
        Public MadeIn As String
        ''' <summary>
        ''' Left unset, this field holds 0, which is NonEU and not NonImpostato (-1).
        ''' </summary>
        Public OriPrefEU As OriginePreferenziale
    End Structure


    ''' <summary>
    ''' The only structure here with three string fields and no Stato or Ditta.
    ''' </summary>
    Public Structure Gruppo
        Public Codice As String
        Public Descrizione As String
        Public CodTarifDogana As String
    End Structure


    ''' <summary>
    ''' ValiditaDa and ValiditaA are Integer, not Date, so callers must turn them into dates in
    ''' whatever form they use.
    ''' </summary>
    Public Structure ReferenzaProdotto
        Public Ditta As String
        Public Stato As String
        Public Chiave As Integer
        Public CodiceProdotto As String
        Public CodiceElemeto As String
        Public CodiceReferenzaProdotto As String
        Public UMElemento As String
        ''' <summary>
        ''' RapportoUM is Decimal while Prodotto.RapportoUnitaMisura is Double, so moving a ratio
        ''' between them is a narrowing or widening conversion that may change its last digits.
        ''' </summary>
        Public RapportoUM As Decimal
        Public DescrizioneReferenzaProdotto As String
        Public LottoMinimo As Decimal
        Public UtilizzaMultipliLottoMin As Boolean
        Public TariffaDoganale As String
        Public Etichette As String 'TAG1#TAG2#TAG3...#
        Public ValiditaDa As Integer
        Public ValiditaA As Integer
        ''' <summary>
        ''' Unset, this reads as Cliente (0), which is also the value of Fattura, Vendita and the
        ''' other aliases in TipoReferenza.
        ''' </summary>
        Public TipoReferenza As TipoReferenza
        Public DescrizioneAggiuntiva As String
    End Structure


    ''' <summary>
    ''' Holds one unit and its Decimal value for a product, keyed by an Integer Chiave.
    ''' </summary>
    Public Structure UMProdotto
        Public Chiave As Integer
        Public Stato As String
        Public CodProdotto As String
        Public UM As String
        Public Valore As Decimal
    End Structure


    ''' <summary>
    ''' Has the same ten opening fields as Sottogruppo but none of its extra flags.
    ''' </summary>
    Public Structure MacroSottogruppo
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Ditta As String
        Public Stato As String
        Public Codice As String
        Public Descrizione As String
    End Structure


    Public Structure Sottogruppo
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Ditta As String
        Public Stato As String
        Public Codice As String
        Public Descrizione As String
        Public EscludiListaMov As Boolean
        ''' <summary>
        ''' UtilizzaRae and UtilizzareRae have the same member values but are separate types, so
        ''' assigning one to the other needs an explicit CType.
        ''' </summary>
        Public UtilizzaRAE As UtilizzaRae
        Public CategRae As String
        Public TipologiaImballaggio As String
        Public TariffaDoganale As String
        ''' <summary>
        ''' Defaults to NonUsare (0) when the structure is created, not NonImpostato.
        ''' </summary>
        Public UsaAdr As UtilizzareAdr
        Public CategAdr As String
        Public CodMacroStgr As String
        Public CodONU As String
    End Structure


    ''' <summary>
    ''' Assignments and ByVal calls copy every scalar field, but DescrizioniInLingua and
    ''' DescrizioniBreviInLingua stay shared references and start as Nothing until a caller creates
    ''' them.
    ''' </summary>
    Public Structure Prodotto
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Ditta As String
        'CAMPI GESTISTI DA PROCEDURA KERNEL: <-- NO LocalKEY
        Public Stato As String
        Public Codice As String
        Public CodiceParte1 As String
        Public CodiceParte2 As String
        Public CodiceParte3 As String '<-- NO LocalKEY
        Public CodiceParte4 As String '<-- NO LocalKEY
        Public CodiceNoRevisione As String '<-- NO LocalKEY
        ' LOGICA PER IL CODICE NONREVISIONE L'UNICO DOVE MAI VERRà GESTITO E VALORIZZATO, VIENE VALORIZZATO DALLE PROCEDURE GESTIONALI.
        Public Revisione As Integer '<-- NO LocalKEY
        Public TipoProdotto As String 'KERNEL
        Public Descrizione As String
        Public DescrizioneBreve As String
        Public ClasseMerceologica As String
        Public UnitaMisura As String
        ' The stock unit is the product's own unit.
        Public ReadOnly Property UnitaMisuraMagazzino As String
            Get
                ' No field stores this value. Reading it always returns the current UnitaMisura,
                ' so setting UnitaMisura is the only way to change it.
                Return UnitaMisura
            End Get
        End Property
        Public FornitoreSuggerito As String
        Public CodiceCommerciale As String
        Public Dimensioni As String 'e qui ??? siamo tutte etichette di testo qualunque cosa può essere messo qui dentro, messo con spazio. Aggiunto anche DimensioniLUn, DimensioniLar, DimensioniAlt campi numerici dove gestire le vere dimensioni
        Public UnitaMisuraPeso As String
        Public Peso As Decimal 'non sò se fissare l'unita di misura. L'ho lasciata disponibile a permetterti di gestire il peso unitario in Kg, Gr o qualsivoglia 
        Public Materiale As String
        Public Formato As String
        Public Obsoleto As Boolean
        ''' <summary>
        ''' DataObsolescenza is an Integer, unlike the Date in PWData, so the two date fields cannot
        ''' be compared without conversion.
        ''' </summary>
        Public DataObsolescenza As Integer
        Public DistintaBase As String
        Public LivelloMinimoDistintaBase As Integer
        Public UnitaMisuraTecnica As String
        ''' <summary>
        ''' Double, unlike the Decimal ratio in ReferenzaProdotto.
        ''' </summary>
        Public RapportoUnitaMisura As Double
        Public NumeroComponenti As Integer
        Public NumeroAssiemi As Integer
        Public Marca As String 'KERNEL
        Public Caratteristiche As String 'KERNEL
        Public CodiceGriglia As String
        Public DipendeDaGriglia As Boolean 'KERNEL
        Public AssoggettamentoIvaAcquisti As String
        Public AssoggettamentoIvaVendita As String
        Public Famiglia As String
        Public Gruppo As String
        Public SottoGruppo As String
        Public CriterioPubblicazione As String
        Public TariffaDoganale As String
        Public OrigineMerce As String 'KERNEL
        Public LottoMinimo As Decimal
        Public UtilizzaMultipliLottoMin As Boolean
        Public Modello As String
        Public MagazzinoPrelievoDefault As String 'KERNEL
        Public ContoStandardAcquisti As String
        Public ContoStandardVendite As String
        Public DimensioniLun As Decimal
        Public DimensioniLar As Decimal
        Public DimensioniAlt As Decimal
        Public Volume As Decimal '<-- NO LocalKEY
        Public EdizioneTavola As String 'KERNEL
        Public Cespite As Boolean 'KERNEL
        ''' <summary>
        ''' Both ArrayList fields are untyped, so each element comes back as Object and must be
        ''' cast.
        ''' </summary>
        Public DescrizioniInLingua As ArrayList
        Public DescrizioniBreviInLingua As ArrayList
        Public DataVarEdizione As Integer
        Public ProdottoSostitutivo As String
        Public PesoConai As Decimal
        Public UsaXCalcConai As Boolean
        Public CategConai As String
        ''' <summary>
        ''' An unset product reads as Fittizio (0), not NonImpostato (-1).
        ''' </summary>
        Public LivelloProd As LivelloProdotto
        Public Tipologia As String
        Public CodiceLineaCommerciale As String
        Public Ean13 As String
        Public CodCateFiscale As String
        Public Rae As UtilizzaRae
        Public UtilizzaConfezione As UtilizzaConfezione
        Public VoceDiCosto As String
        Public PesoLordo As Decimal
        Public VoceDiRicavo As String
        Public Kit As Boolean
        Public EdizioneDistinta As String
        Public CategRae As String
        Public PesoRae As Decimal
        ''' <summary>
        ''' PWINUSER and PWINDATE sit beside PWUtente and PWData but use String and Integer, so
        ''' PWINDATE is not a Date.
        ''' </summary>
        Public PWINUSER As String
        Public PWINDATE As Integer
        Public UsaAdr As UtilizzareAdr
        Public CateAdr As String
        Public ImballoAdr As String
        Public PezziConf As Decimal
        Public PezziPallet As Decimal
        Public Scomparto As String
        Public AreaIngombro As Decimal
        Public VolumeIngombro As Decimal
        Public CentroDiCosto As String
        ''' <summary>
        ''' A new Prodotto reads NonEU here and NoUtilizzo in Rae, NonUsare in UsaAdr and NoUtilizzo
        ''' in UtilizzaConfezione, because each is the 0 member.
        ''' </summary>
        Public OriPrefEU As OriginePreferenziale
        Public CodONU As String
        Public AliasImportazione As String
    End Structure


    ''' <summary>
    ''' Holds six rows, A to F, of three Decimal values each, and six sign strings.
    ''' </summary>
    Public Structure FormulaVelvoro
        Public CodiceProdotto As String
        Public ValoreA1 As Decimal
        Public ValoreA2 As Decimal
        Public ValoreA3 As Decimal
        Public ValoreB1 As Decimal
        Public ValoreB2 As Decimal
        Public ValoreB3 As Decimal
        Public ValoreC1 As Decimal
        Public ValoreC2 As Decimal
        Public ValoreC3 As Decimal
        Public ValoreD1 As Decimal
        Public ValoreD2 As Decimal
        Public ValoreD3 As Decimal
        Public ValoreE1 As Decimal
        Public ValoreE2 As Decimal
        Public ValoreE3 As Decimal
        Public ValoreF1 As Decimal
        Public ValoreF2 As Decimal
        Public ValoreF3 As Decimal
        ''' <summary>
        ''' SegnoA stands alone, and each of the other five names two adjacent rows (AB, BC, CD, DE,
        ''' EF), one for each gap between rows.
        ''' </summary>
        Public SegnoA As String
        Public SegnoAB As String
        Public SegnoBC As String
        Public SegnoCD As String
        Public SegnoDE As String
        Public SegnoEF As String
    End Structure


    ''' <summary>
    ''' Codice, CodicePadre and Livello let one row name another row's code alongside a level
    ''' number. TipoCategoria is a free string, not an enum.
    ''' </summary>
    Public Structure LegameCategorieProdotti
        Public Chiave As Integer
        Public Codice As String
        Public CodicePadre As String
        Public Livello As Integer
        Public CodiceProdotto As String
        Public TipoCategoria As String
    End Structure


    ''' <summary>
    ''' ChiaveReferenza has the same Integer type as ReferenzaProdotto.Chiave.
    ''' </summary>
    Public Structure NoteReferenzaProdotto
        Public Chiave As Integer
        Public ChiaveReferenza As Integer
        Public Nota As String
        Public TipoNota As String
        Public DataCreazione As Date
        Public UtenteCreazione As String
        ''' <summary>
        ''' Each of the nine RiportaSu fields takes its own TipoRiportoNota value, so a note can be
        ''' set differently for each document kind.
        ''' </summary>
        Public RiportaSuOffertaVendita As TipoRiportoNota
        Public RiportaSuOrdineVendita As TipoRiportoNota
        Public RiportaSuDDTVendita As TipoRiportoNota
        Public RiportaSuFattureVendita As TipoRiportoNota
        Public RiportaSuFattureProVendita As TipoRiportoNota
        Public RiportaSuOrdineAcquisto As TipoRiportoNota
        Public RiportaSuOrdineContoLavoro As TipoRiportoNota
        Public RiportaSuDDTTrasporto As TipoRiportoNota
        Public RiportaSuOrdineProduzione As TipoRiportoNota
    End Structure


    ''' <summary>
    ''' It shares Inuse through PWProgramma with the other records but has no Ditta field. Data is
    ''' an Integer beside the Date in PWData.
    ''' </summary>
    Public Structure StoricoProdotto
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Chiave As Integer
        Public Data As Integer
        Public Utente As String
        Public Origine As String
        Public Nuovo As String
        Public Ultimo As String
    End Structure


    Public Structure ImballoProdotto
        Public Chiave As Integer
        Public CodiceProdotto As String
        Public CodiceElemento As String
        Public TipoGruppoImballo As String
        Public GruppoImballo As String
        Public Predefinito As Boolean
        ''' <summary>
        ''' Unset, this reads PerVendita (0), and so do Standard, Cliente, NonSpecificato and the
        ''' other aliases that equal it.
        ''' </summary>
        Public ModalitaUtilizzo As ModalitaUtilizzoImballo
        Public Nota As String
    End Structure


    ''' <summary>
    ''' The four PianoIspezione fields are structures or objects from FunzioniControlloQualita, and
    ''' copying this record copies or shares them depending on what that type is.
    ''' </summary>
    Public Structure ParametriControlloQualita
        Public Ditta As String
        Public Stato As String
        Public Chiave As Integer
        Public CodiceProdotto As String
        Public ControlloQualita_RicezioneAcquisto As FunzioniControlloQualita.PianoIspezione
        Public ControlloQualita_RicezioneContoLavoro As FunzioniControlloQualita.PianoIspezione
        Public ControlloQualita_StoccaggioProduzione As FunzioniControlloQualita.PianoIspezione
        Public ControlloQualita_InProduzione As FunzioniControlloQualita.PianoIspezione
        Public Tracciabilita As Boolean
        Public controllaIngresso As Boolean
        Public creaLottoConOrdAcq As Boolean
        Public creaLottoConOrdTer As Boolean
        Public creaLottoConOrdPro As Boolean
        ''' <summary>
        ''' Stored as one string, unlike the Boolean flags above it.
        ''' </summary>
        Public fasiSoggACoInProd As String
        Public CoAcquisti_Liv As String
        Public CoAcquisti_AQL As Decimal
        Public CoProduzione_Liv As String
        Public CoProduzione_AQL As Decimal
        Public CoTerzisti_Liv As String
        Public CoTerzisti_AQL As Decimal
        Public CoFasiProduz_Liv As String
        Public CoFasiProduz_AQL As Decimal
    End Structure


    ''' <summary>
    ''' One Boolean for each Prodotto field that can be copied. Every flag but UM and ContoStandard
    ''' shares its name with a Prodotto field.
    ''' </summary>
    Public Structure ParametriDaCopiareConGriglia
        Public ClasseMerceologica As Boolean
        Public UM As Boolean
        Public FornitoreSuggerito As Boolean
        Public CodiceCommerciale As Boolean
        Public Dimensioni As Boolean
        Public Peso As Boolean
        Public Materiale As Boolean
        Public Formato As Boolean
        Public Marca As Boolean
        Public Caratteristiche As Boolean
        Public AssoggettamentoIvaAcquisti As Boolean
        Public AssoggettamentoIvaVendita As Boolean
        Public Famiglia As Boolean
        Public Gruppo As Boolean
        Public SottoGruppo As Boolean
        Public CriterioPubblicazione As Boolean
        Public TariffaDoganale As Boolean
        Public OrigineMerce As Boolean
        Public LottoMinimo As Boolean
        Public MagazzinoPrelievoDefault As Boolean
        ''' <summary>
        ''' One flag covers both ContoStandardAcquisti and ContoStandardVendite, which cannot be
        ''' chosen apart here.
        ''' </summary>
        Public ContoStandard As Boolean
        Public VoceDiCosto As Boolean
        Public PesoLordo As Boolean
        Public VoceDiRicavo As Boolean
        Public CentroDiCosto As Boolean
    End Structure


    ''' <summary>
    ''' Chiave is a String here, while every other Chiave in this file is an Integer.
    ''' </summary>
    Public Structure Prodotto_SpecificaTecnica
        Public Chiave As String
        Public CodiceProdotto As String
        Public CodiceSpecifica As String
        Public DescrizioneSpecificaTecnica As String
        Public DescrizioneLungaSpecificaTecnica As String
        Public TipoSpecificaTecnica As FunzioniAnagrafiche.TipoSpecificaTecnica
        Public TipoConfrontoParametro As FunzioniAnagrafiche.TipoConfronto
        Public UM As String
        Public Decimali As Integer
        Public ValoreTestuale As String
        Public ValoreNumerico1 As Decimal
        Public ValoreNumerico2 As Decimal
        Public TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza
        Public Tolleranza As Decimal
        Public UtilizzaFiltro As Boolean
        Public VisualizzaWeb As Boolean
        Public Ordinamento As Integer
    End Structure


    ''' <summary>
    ''' A new Scorta has ScortaForzata at MaxManualeCalcolataCalcolataTREND (0), not NessunaScorta
    ''' (-1).
    ''' </summary>
    Public Structure Scorta
        Public Magazzino As String
        Public Prodotto As String
        Public ScortaCalcolata As Decimal
        Public ScortaCalcolataNoOrdEscl As Decimal
        Public ScortaManuale As Decimal
        Public ScortaForzata As ScortaForzata
        Public ScortaTrend As Decimal
        Public PercTrend As Decimal
        Public DataPartenzaConsumi As Integer
        Public PeriodoScorta As Integer
        Public ReorderPointCalc As CalcPuntoRiordino
        Public ReorderPoint As Decimal
        Public ReorderPointMan As Decimal
        Public ReorderPointFor As Boolean
        ''' <summary>
        ''' LottoMinimo is Integer here but Decimal in Prodotto and ReferenzaProdotto. Under Option
        ''' Strict Off, a lot of 2.5 copied in becomes 2 and 3.5 becomes 4, since VB rounds half to
        ''' even.
        ''' </summary>
        Public LottoMinimo As Integer
        Public UtilizzaMultipliLotto As Boolean
    End Structure

#End Region

#Region "Enums"

    ''' <summary>
    ''' NonImpostato is -1, so it can't be the default. Fittizio (0) is what an unassigned field
    ''' holds.
    ''' </summary>
    Public Enum LivelloProdotto As Integer
        NonImpostato = -1
        Fittizio = 0
        ProdottoFinito = 1
        Semilavorato = 2
        MateriaPrima = 3
        Servizi = 4
        DPI = 5
        ComplessoATecnologiaDiGruppo = 6
    End Enum


    Public Enum ModalitaUtilizzoImballo As Integer
        PerVendita = 0
        PerContoLavoro = 1
        PerProduzione = 2
        PerFornitura = 3
        PerVenditaProduz = 4
        PerContoLavoroProduz = 5
        PerAll = 6
        ''' <summary>
        ''' Every name on this line is an alias with no value of its own. Fornitore and Acquisto
        ''' equal PerFornitura (3), and Automatico through ComponentediLottoOrdineProduzione equal
        ''' PerProduzione (2), so comparisons can't tell an alias from its target. ToString on a
        ''' shared value may return any of the names that share it.
        ''' </summary>
        PerVenditaNonProduz = PerVendita : Standard = PerVendita : NonSpecificato = PerVendita : PerNonDefinito = PerVendita : Cliente = PerVendita : Nazione = PerVendita : Fornitore = PerFornitura : Acquisto = PerFornitura : Automatico = PerProduzione : RiCaricoFinale = PerProduzione : ImballoPrimario = PerProduzione : ImballoSingolo = PerProduzione : ComponentediLottoOrdineProduzione = PerProduzione
    End Enum


    Public Enum OriginePreferenziale As Integer
        NonImpostato = -1
        NonEU = 0
        EU = 1
        ''' <summary>
        ''' NonGestita and NonSpecificata equal -1, [No] equals 0 and Si equals 1, so Si = EU is
        ''' True.
        ''' </summary>
        NonGestita = NonImpostato : NonSpecificata = NonImpostato : [No] = NonEU : Si = EU
    End Enum


    ''' <summary>
    ''' Values run from -1 to 8, and the Max and Min members name different ways of combining the
    ''' manual, calculated and trend figures held in Scorta.
    ''' </summary>
    Public Enum ScortaForzata As Integer
        NessunaScorta = -1
        MaxManualeCalcolataCalcolataTREND = 0
        ScortaManuale = 1
        ScortaCalcolata = 2
        ScortaCalcolataTREND = 3
        MaxManualeCalcolata = 4
        MaxCalcolataCalcolataTREND = 5
        MinManualeCalcolataCalcolataTREND = 6
        MinManualeCalcolata = 7
        MinCalcolataCalcolataTREND = 8
    End Enum


    Public Enum TipoCosto As Integer
        Standard = 0
        Effettivo = 1
    End Enum


    ''' <summary>
    ''' Only 0, 1 and 2 exist. CicloPassivo (2) has no aliases, so every other name tests as either
    ''' Generica or CicloAttivo, and TipoDesc.Breve = TipoDesc.Fattura is True because both are 1.
    ''' </summary>
    Public Enum TipoDesc As Integer
        Generica = 0
        CicloAttivo = 1
        CicloPassivo = 2
        ' names the invoice layouts use: a description for all cycles (Generica) or the sales cycle
        Standard = Generica : Fattura = CicloAttivo
        Descrizione = Generica : Attivo = CicloAttivo
        Libera = Generica : DescrizioneBreve = CicloAttivo
        DescrizioneVelvaniaIntestazione = Generica : DescAggiuntiva = CicloAttivo
        DescBrevestandard = Generica : DescInterna = CicloAttivo
        Tutte = Generica : Produttore = CicloAttivo
        DescrizioneProdottoGenerale = Generica : Commerciale = CicloAttivo
        DescrizioneGenerica = Generica : Sintetica = CicloAttivo
        Stampa = Generica : DescrizioneAggiuntiva = CicloAttivo
        TuttiDocumenti = Generica : Note = CicloAttivo
        Descrizione_Principale = Generica : In_Stampa = CicloAttivo
        Comuni = Generica : NoteAggiuntiveProdotto = CicloAttivo
        Entrambe = Generica : DescrizioneDaFatture = CicloAttivo
        TestoPiuCodice = Generica : DescrizioneVendita = CicloAttivo
        Completa = Generica : DocumentoVendita = CicloAttivo
        Estesa = Generica : Descrizione_aggiuntiva = CicloAttivo
        Normale = Generica : Fatture = CicloAttivo
        DescrizioneGenerico = Generica : FattureVenditeAcquisti = CicloAttivo
        ''' <summary>
        ''' Default is a VB keyword, so the member must be written in brackets both here and where
        ''' it is used.
        ''' </summary>
        [Default] = Generica : SoloTesto = CicloAttivo
        Principale = Generica : Breve = CicloAttivo
        DescUnica = Generica : DescrizioneDocumento = CicloAttivo
        ''' <summary>
        ''' These three have no partner on their line and all equal CicloAttivo (1).
        ''' </summary>
        FatturePreventivi = CicloAttivo
        DescPred1 = CicloAttivo
        DescBreve = CicloAttivo
    End Enum


    Public Enum TipoNotaProdotto As Integer
        Normale = 0
        Avanzata = 1
    End Enum


    ''' <summary>
    ''' Values 0 to 5 are distinct. Only Cliente has aliases, and they are on the line below.
    ''' </summary>
    Public Enum TipoReferenza As Integer
        Cliente = 0
        Fornitore = 1
        Associazione = 2
        EDIcliente = 3
        EDIfornitore = 4
        EDIassociazione = 5
        ''' <summary>
        ''' Fattura, Vendita, FatturazioneAttiva and FATTURAZIONE_VENDITA all equal 0, so a
        ''' TipoReferenza that holds 0 matches all four.
        ''' </summary>
        Fattura = Cliente : Vendita = Cliente : FatturazioneAttiva = Cliente : FATTURAZIONE_VENDITA = Cliente
    End Enum


    Public Enum TipoValore As Integer
        Nessuno = 0
        Assoluto = 1
        Percentuale = 2
    End Enum


    ''' <summary>
    ''' DISTINTA_MATERIALI_PRODOTTO equals ProduzioneInterna (1).
    ''' </summary>
    Public Enum TipologiaApprovigionamentoProdotto As Integer
        Acquisto = 0
        ProduzioneInterna = 1
        ProduzioneEsterna = 2
        DISTINTA_MATERIALI_PRODOTTO = ProduzioneInterna
    End Enum
    ''' <summary>
    ''' Declares only Acquisto, which takes its value (0) from the other enum. Values 1 and 2 can be
    ''' stored here by cast but have no name.
    ''' </summary>
    Public Enum enumTipoApprovigionamento
        Acquisto = TipologiaApprovigionamentoProdotto.Acquisto
    End Enum


    Public Enum UtilizzaConfezione As Integer
        NoUtilizzo = 0
        AncheConfezione = 1
        SoloConfezione = 2
    End Enum


    ''' <summary>
    ''' UtilizzaRae, Utilizzare and UtilizzareRae share the values -1, 0 and 1 but are three
    ''' separate types, so passing one where another is expected needs a cast.
    ''' </summary>
    Public Enum UtilizzaRae As Integer
        NonImpostato = -1
        NoUtilizzo = 0
        Utilizzo = 1
    End Enum


    Public Enum Utilizzare As Integer
        NonImpostato = -1
        NonUsare = 0
        Usare = 1
    End Enum


    ''' <summary>
    ''' Like Utilizzare but with one more member, LimitedQty (2), so code that handles only -1, 0
    ''' and 1 must also handle 2.
    ''' </summary>
    Public Enum UtilizzareAdr As Integer
        NonImpostato = -1
        NonUsare = 0
        Usare = 1
        LimitedQty = 2
    End Enum


    Public Enum UtilizzareRae As Integer
        NonImpostato = -1
        NonUsare = 0
        Usare = 1
    End Enum

#End Region

End Class
