Imports TelnoVan.TelnoVan
Imports System.Runtime.Serialization

Partial Public Class FunzioniMagazzino

#Region " Tipi "

    ''' <summary>
    ''' All enums and structures here are nested in FunzioniMagazzino, so outside code names them as
    ''' FunzioniMagazzino.ModalitaMagazzino and so on. Standard, at 0, is the value of any unset
    ''' field of this type.
    ''' </summary>
    Public Enum ModalitaMagazzino
        Standard = 0
        Cespiti
        DPI
    End Enum
    Public Enum StatoListaMovimentazione
        ''' <summary>
        ''' InApertura is the only negative state. An unset field of this type holds 0, which reads
        ''' as Aperta, not InApertura.
        ''' </summary>
        InApertura = -1
        Aperta = 0
        Parziale = 1
        DaConfermare = 2
        Chiusa = 3
        ''' <summary>
        ''' Attesa and InChiusura are numbered after Chiusa, so numeric tests do not follow the
        ''' order the members are listed in. For example, StatoLista &lt; Chiusa is true for
        ''' InApertura (-1) and false for Attesa (4) and InChiusura (5).
        ''' </summary>
        Attesa = 4
        InChiusura = 5
        Sospeso = 6
        Cancellata = 7
        Chiusa_non_consegnata = 8
        NonIniziato = Aperta
        NonEvaso = Aperta
        ParzialmenteCompletato = Parziale
        Completato = Chiusa
        Evasa = Chiusa
        Chiusa_consegnata = Chiusa
        PronaDaEvadere = InChiusura
        PARZIALMENTECHIUSA = Parziale
        Chiusa_Versata = Chiusa : Versamento_Chiuso = Chiusa : MovimentiRilevati = DaConfermare : ListaCompletataSemPreliev = Chiusa : ListaInWork = Parziale
    End Enum
    Public Enum TipoStatoListaMovimentazione
        Chiuso = StatoListaMovimentazione.Chiusa
        InChiusura = StatoListaMovimentazione.InChiusura
    End Enum
    Public Enum StatoInventario
        Chiuso = 0
        InCorso
        CalcoloInCorso
        ST_Aperto = InCorso
    End Enum
    Public Enum StatoPrelievo
        Nessuno = 0
        Parziale
        Completato
    End Enum
    Public Enum StatoElaborazioneGiacenzeInData
        NonElaborato = 0
        CalcoloInCorso
        ''' <summary>
        ''' Elaborato is pinned to 3 while CalcoloInCorso takes 1 implicitly, so 2 is not a member.
        ''' An Integer 2 still converts to this enum without error, but it matches no named state.
        ''' </summary>
        Elaborato = 3
    End Enum
    Public Enum UtilizzoListaUbicazione
        ''' <summary>
        ''' Nessuno is -1, so an unassigned field of this type holds 0 and reads as Escludi. Meaning
        ''' "no choice" requires setting Nessuno explicitly.
        ''' </summary>
        Nessuno = -1
        Escludi
        Includi
        Esclusione = Escludi : Inclusione = Includi
    End Enum
    Public Enum TipoListaMovimentazione
        ''' <summary>
        ''' No member has an explicit value, so they take 0, 1, 2… in declaration order. Inserting
        ''' or moving a member renumbers every member after it. PrelievoMagazzino (0) is what any
        ''' unset field of this type holds, such as ListaMagazzinoDefault.TipoLista or
        ''' ModulaRetMov.TipoMovRett.
        ''' </summary>
        PrelievoMagazzino
        CaricoMagazzino
        CaricoAcquisti
        CaricoTerzista
        Logistica
        PrelievoAllVen
        PrelievoOrdPrz
        PrelievoOrdTer
        PrelievoDDTTra
        ControlloRicezione
        ResoCommerciale
        PrelievoDDTVen
        CaricoSuCommessa
        PrelievoDaCommessa
        RicezioneReclamo
        ComponentiReclamo
        SpostaAttivazioneOrdineProduzione
        OrdineProduzione = PrelievoOrdPrz
        TrasportoTraMagazzini = PrelievoOrdPrz
        PRELEVORDINEPRODUZIONE = PrelievoOrdPrz
        TrasferimentoMerceIngresso = 17 : ImpegnoMerce = 18 : DisimpegnoMerce = 19 : AccorpamentoComponenti = 20 : PrelievoRival = 21 : Checklist = 22 : CaricoProduzione = 23 : RappresentanteCarico = 24 : ResoDeposito = 25
        RMAInvioManutenzione = 26 : ProduzioneAcquisto = 27 : ProduzioneCC = 28 : ProduzioneContoVisione = 29 : LottoControlloQualita = 30 : VenditaFatturaDiretta = 31 : CaricoFatturaDiretta = 32 : ResoFornitore = 33
        CaricoMerce = CaricoMagazzino : Carico = CaricoMagazzino : Caricamenti = CaricoMagazzino : RiceMerce = ControlloRicezione : CaricoOrdineFornitore = CaricoAcquisti : TrasferimentoMerceUscita = PrelievoDDTTra
        Prelievo = PrelievoMagazzino : Prelievi = PrelievoMagazzino : PrelieviVelocizzati = PrelievoMagazzino : PrelievoProduzione = PrelievoOrdPrz : PrelievoDiProduzione = PrelievoOrdPrz : DocumentiVendita = PrelievoDDTVen
        Reso = ResoCommerciale : Reso_Commerciale = ResoCommerciale : RitiriCommerciali = ResoCommerciale : ResoDaCliente = ResoCommerciale : Logistica_Esterna = Logistica : ListaLogistica = Logistica
        Verifica = Checklist : Selezione = Checklist : Checklist_DaLetti = Checklist : CaricoCommessa = CaricoSuCommessa : CaricoTraversoSuCommessa = CaricoSuCommessa : PrelievoCommessa = PrelievoDaCommessa
        CaricoProdottoFinito = CaricoProduzione : ProduzioneProduzione = CaricoProduzione : MovimentoDaReclamo = RicezioneReclamo : Carico_Ordine_di_Lavoro_Completato_da_Reperto = ComponentiReclamo
    End Enum
    Public Enum TipoListaChiaviOrigine
        ''' <summary>
        ''' NonDefinito is -1, so an unassigned field of this type holds 0 and reads as Nessuna. The
        ''' rest run from AllestimentoVendita = 1 to ChiaveReclamo = 12.
        ''' </summary>
        NonDefinito = -1
        Nessuna
        AllestimentoVendita
        OrdiniProduzione
        DistintaPrelievoTerzista
        DDTFornitore
        OrdineAcquisto
        MovimentoMagazzino
        ResoCommerciale
        DDTTrasporto
        OrdiniTerzista
        ListaRichiamo
        Commessa
        ChiaveReclamo
        NonDefinita = NonDefinito
        Produzione = OrdiniProduzione
        DettagliCommessa = Commessa
        ComponenteCommessa = OrdiniProduzione
        LISTAINDIVIDUALE = 13
    End Enum
    Public Enum OrigineRiga
        ''' <summary>
        ''' PWeb is 0, so a PrelievoListaMovimentazione whose OrigineRiga was not set holds PWeb.
        ''' </summary>
        PWeb = 0
        PWMobile
        PWExe
        Device
        Modula
        Manuale = PWeb : Picking = PWMobile
    End Enum
    Public Enum TipoFileInventario
        Trasgo = 0
        Sia
        Bonzai
    End Enum
    Public Enum TipologiaGiacenza
        ''' <summary>
        ''' Members after Reale are numbered implicitly, ending at reorderPoint = 14. Inserting or
        ''' reordering members renumbers those that follow.
        ''' </summary>
        Reale = 0
        TraportoInEntrata
        TrasportoInUscita
        InAllestimento
        InLavorazione
        InOrdineAcquisto
        InOrdineContoLavoro
        ImpegnataPerContoLavoro
        ImpegnataPerProduzione
        ImpegnataPerOrdineCliente
        Scorta
        ImpegnataPerProgOrdClie
        InProgOrdAcquisto
        ImpegnataPerOffVen
        reorderPoint

    End Enum
    Public Enum TipologiaElemento
        Nessuno = 0
        Tutto
        Entita
        HR
        ClientiEntita
        FornitoriEntita
    End Enum
    ''' <summary>
    ''' NonRiaprire is 0, so an unset TipoRiaperturaListeDerivate holds NonRiaprire.
    ''' </summary>
    Public Enum TipoRiaperturaLista
        NonRiaprire
        RiapriTutto
        RiapriConControlloGiacenze
    End Enum
    ''' <summary>
    ''' Assoluto and Percentuale have explicit values, so reordering the members keeps 1 and 2.
    ''' Nessuno (0) is the default.
    ''' </summary>
    Public Enum TipoValore
        Nessuno = 0

        ''' <summary>
        ''' Costo assoluto
        ''' </summary>
        ''' <remarks></remarks>
        Assoluto = 1

        ''' <summary>
        ''' Costo percentuale
        ''' </summary>
        ''' <remarks></remarks>
        Percentuale = 2
    End Enum

    Public Enum tipoMagazzino
        ''' <summary>
        ''' nessuno is -1, so the zero default of this enum is interno.
        ''' </summary>
        nessuno = -1
        interno = 0
        esterno = 1
        NORMALE = interno : TUTTI = nessuno
    End Enum

    Public Enum origineScomposizione
        Inventario = 0
        Giacenza
        Esterno
    End Enum

    ''' <summary>
    ''' Nuovo (0) is the default. The remaining members follow implicitly, ending at Errore = 3.
    ''' </summary>
    Public Enum statoScomposizione
        Nuovo = 0
        CalcoloInCorso
        Scomposto
        Errore
    End Enum

#End Region
#Region " Strutture "
    ''' <summary>
    ''' A value type: assignment and ByVal passing copy every field. An element read from a List
    ''' must be taken into a variable, changed and stored back; changing a copy leaves the stored
    ''' element as it was.
    ''' </summary>
    Public Structure GiacenzaUbicazione
        Dim Chiave As Integer
        Dim Magazzino As String
        Dim Ubicazione As String
        Dim Prodotto As String
        Dim ChiaveLotto As Integer
        Dim ChiaveTestataLotto As Integer
        Dim Quantita As Decimal
        Dim DataUltimaMovimentazioneIngresso As Integer
        Dim DataUltimaMovimentazioneUscita As Integer
    End Structure
    ''' <summary>
    ''' All quantities are Decimal and start at 0, so a category never filled in reads as zero stock
    ''' rather than as missing.
    ''' </summary>
    Public Structure GiacenzaProdottoAMagazzino
        Dim Magazzino As String
        Dim Prodotto As String
        Dim Quantita As Decimal
        Dim QuantitaScorta As Decimal
        Dim QuantitaTrasportoUscita As Decimal
        Dim QuantitaTrasportoIngresso As Decimal
        Dim QuantitaInAllestimento As Decimal
        Dim QuantitaInLavorazione As Decimal
        Dim QuantitaInOrdineAcquisto As Decimal
        Dim QuantitaInOrdineContoLavoro As Decimal
        Dim QuantitaImpegnataPerContoLavoro As Decimal
        Dim QuantitaImpegnataPerProduzione As Decimal
        Dim QuantitaImpegnataPerOrdineCliente As Decimal
        Dim DataUltimaMovimentazioneIngresso As Integer
        Dim DataUltimaMovimentazioneUscita As Integer
        Dim QtaImpegnataPerProgOrdClie As Decimal
        Dim QtaInProgOrdAcquisto As Decimal
        Dim QtaImpegnataOffVen As Decimal
        Dim QuantitaImpegnataPerCommessa As Decimal
        Dim QuantitaInCommessa As Decimal
        Dim QuantitaResi As Decimal
        Dim QuantitaInArrivo As Decimal
        Dim QuantitaPrenotataPerCommessa As Decimal
        Dim disp1 As Decimal
        Dim disp2 As Decimal
        Dim disp3 As Decimal
        ''' <summary>
        ''' definisce la giacenza minima prima dell'ordnine
        ''' </summary>
        ''' <remarks></remarks>
        Dim reorderPoint As Decimal
    End Structure

    ''' <summary>
    ''' Private, so only code inside FunzioniMagazzino, in any of its partial parts, can use it.
    ''' </summary>
    Private Structure DettaglioPrenotazioneCommessa
        Dim UM As String
        Dim Quantita As Decimal
        ''' <summary>
        ''' The list is a reference inside a value type. Copying the structure copies only the
        ''' reference, so every copy adds to and removes from the same list. The field stays Nothing
        ''' until a list is assigned.
        ''' </summary>
        Dim ListaDettagli As List(Of Integer)


    End Structure

    ''' <summary>
    ''' Struttura che rappresenta un valore per il costo per un magazzino/gruppo magazzino
    ''' rispetto ad un cliente / associazione
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ConfigMargini
        Dim Chiave As Integer

        ''' <summary>
        ''' Costo servizi
        ''' </summary>
        ''' <remarks></remarks>
        Dim CoServizi As Decimal

        ''' <summary>
        ''' Tipo costo servizi
        ''' </summary>
        ''' <remarks></remarks>
        Dim TipoCoServizi As TipoValore

        ''' <summary>
        ''' Each amount is followed by its own TipoValore field, which tells whether it is an
        ''' absolute cost or a percentage. An amount whose type was never set has type Nessuno (0).
        ''' </summary>
        Dim CoAdditivi As Decimal
        Dim TipoCoAdditivi As TipoValore

        Dim CoAgg1 As Decimal
        Dim TipoCoAgg1 As TipoValore

        Dim CoAgg2 As Decimal
        Dim TipoCoAgg2 As TipoValore

        Dim CoAgg3 As Decimal
        Dim TipoCoAgg3 As TipoValore

        ''' <summary>
        ''' The CoPerc fields have their own TipoValore field too, and it accepts Assoluto as well
        ''' as Percentuale.
        ''' </summary>
        Dim CoPercAgg1 As Decimal
        Dim TipoCoPercAgg1 As TipoValore

        Dim CoPercAgg2 As Decimal
        Dim TipoCoPercAgg2 As TipoValore

        Dim CoPercAgg3 As Decimal
        Dim TipoCoPercAgg3 As TipoValore

        Dim GruppoMagazzino As String
        Dim Magazzino As String

        ''' <summary>
        ''' Associazione
        ''' </summary>
        ''' <remarks></remarks>
        Dim Associazione As String

        Dim Cliente As String

        Dim ValiditaDa As Integer
        Dim ValiditaA As Integer
    End Structure
    ''' <summary>
    ''' Struttura contenente informazioni per la situazione delle giacenze in una determinata data passata
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ElaborazioneSituazioneGiacenzeInData
        Dim Chiave As Integer

        ''' <summary>
        ''' Data per la quale viene ricavata la giacenza
        ''' </summary>
        ''' <remarks></remarks>
        Dim DataGiacenze As Integer
        Dim FiltraMagazzino As String
        Dim FiltraProdotto As String

        ''' <summary>
        ''' Data in cui è stato lanciato il calcolo dell'elaborazione, corrisponde al campo pwdata
        ''' </summary>
        ''' <remarks></remarks>
        Dim DataElaborazione As Integer

        ''' <summary>
        ''' Utente che ha lanciato la elaborazione
        ''' </summary>
        ''' <remarks></remarks>
        Dim UtenteElaborazione As String
        ''' <summary>
        ''' StatoElaborazione starts as NonElaborato (0) until it is set.
        ''' </summary>
        Dim StatoElaborazione As StatoElaborazioneGiacenzeInData

        ''' <summary>
        ''' Chiave dell'inventario utilizzato, se esiste, per l'elaborazione
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveInventario As Integer
    End Structure

    ''' <summary>
    ''' Struttura contenente le informazioni per la situazione delle giacenze in una determinata data passata
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure RigaElaborazioneSituazioneGiacenzeInData
        Dim Chiave As Integer
        Dim ChiaveSituazione As Integer
        Dim CodiceProdotto As String
        Dim CodiceMagazzino As String
        Dim ChiaveLotto As Integer
        Dim Fittizio As Boolean
        Dim TipoLotto As String
        Dim CodiceLottoInterno As String
        Dim CodiceLottoEsterno As String
        Dim DataLotto As Integer
        Dim DataScadenzaLotto As Integer
        Dim Fornitore As String
        Dim UM As String
        Dim Quantita As Decimal
    End Structure

    ''' <summary>
    ''' Struttura contenente le informazioni per la situazione delle giacenze in una determinata data passata
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure RigaUbiElabSituazGiacenzeInData
        ''' <summary>
        ''' Repeats every field of RigaElaborazioneSituazioneGiacenzeInData and adds ChiaveRiga and
        ''' CodiceUbicazione, so a field added to one structure is not present in the other unless
        ''' added there too.
        ''' </summary>
        Dim Chiave As Integer
        Dim ChiaveRiga As Integer
        Dim ChiaveSituazione As Integer
        Dim CodiceProdotto As String
        Dim CodiceMagazzino As String
        Dim CodiceUbicazione As String
        Dim ChiaveLotto As Integer
        Dim Fittizio As Boolean
        Dim TipoLotto As String
        Dim CodiceLottoInterno As String
        Dim CodiceLottoEsterno As String
        Dim DataLotto As Integer
        Dim DataScadenzaLotto As Integer
        Dim Fornitore As String
        Dim UM As String
        Dim Quantita As Decimal
    End Structure

    Public Structure ConfigurazioneFileInventario
        Dim Chiave As Integer
        Dim TipoFTP As String
        Dim Host As String
        Dim Porta As Integer
        Dim Path As String
        Dim PathArchivio As String
        Dim Utente As String
        Dim Password As String
        ''' <summary>
        ''' An unset TipoFile is 0, which is Trasgo.
        ''' </summary>
        Dim TipoFile As TipoFileInventario

        ''' <summary>
        ''' La regex su codice magazzino verrà utilizzata per la ricerca del magazzino su database
        ''' qualora esso non sia stato individuato nella prima parte del nome del file.
        ''' </summary>
        ''' <remarks></remarks>
        Dim RegexCodMagazzino As String

        ''' <summary>
        ''' La regex su nome file verrà utilizzata per estrarre la data dell'inventario dal nome del file
        ''' qualora gli ultimi 10 caratteri non siano corrispondenti
        ''' </summary>
        ''' <remarks></remarks>
        Dim RegexNomeFile As String

    End Structure

    Public Structure ConfigurazioneUbiRicezioneDefault
        Dim Magazzino As String
        Dim LivelloProdotto As FunzioniProdotti.LivelloProdotto
        Dim Ubicazione As String
        Dim CodiceLista As String
    End Structure

    ''' <summary>
    ''' Only members marked DataMember take part in the contract. A field added without the
    ''' attribute is not serialized and reads back as its default.
    ''' </summary>
    <DataContract()>
    Public Structure FiltriReportMovimenti
        ''' <summary>
        ''' With EmitDefaultValue False, every member still at its default is left out of the
        ''' serialized data: 0 for the Integer dates, Nothing for the strings and Standard for
        ''' ModMagazzino. On reading, a missing member comes back as that same default. The data
        ''' therefore cannot tell a member set to its default apart from one never set.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        Dim DataDa As Integer
        <DataMember(EmitDefaultValue:=False)>
        Dim DataA As Integer
        <DataMember(EmitDefaultValue:=False)>
        Dim Magazzino As String
        <DataMember(EmitDefaultValue:=False)>
        Dim Prodotto As String
        <DataMember(EmitDefaultValue:=False)>
        Dim Causale As String
        <DataMember(EmitDefaultValue:=False)>
        Dim Segno As String
        ''' <summary>
        ''' ModalitaMagazzino.Standard is 0, so a filter on Standard is never written for this
        ''' member and reads back the same as no filter value.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        Dim ModMagazzino As ModalitaMagazzino
        <DataMember(EmitDefaultValue:=False)>
        Dim ModGestione As String
        <DataMember(EmitDefaultValue:=False)>
        Dim Elemento As String
        <DataMember(EmitDefaultValue:=False)>
        Dim Commessa As String
        <DataMember(EmitDefaultValue:=False)>
        Dim OrdDettaglio As String
        <DataMember(EmitDefaultValue:=False)>
        Dim OrdVerso As String
    End Structure

    ''' <summary>
    ''' struttura che riporta tutti i dati della testata della lista
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ListaMovimentazione
        ''' <summary>
        ''' indica se è in uso
        ''' </summary>
        ''' <remarks></remarks>
        Dim Inuse As Boolean

        ''' <summary>
        ''' indica l'utente in uso
        ''' </summary>
        ''' <remarks></remarks>
        Dim UserInuse As String

        ''' <summary>
        ''' indica il programma in uso
        ''' </summary>
        ''' <remarks></remarks>
        Dim PrgInuse As String

        ''' <summary>
        ''' Utente
        ''' </summary>
        ''' <remarks></remarks>
        Dim PWUtente As String

        ''' <summary>
        ''' Data
        ''' </summary>
        ''' <remarks></remarks>
        Dim PWData As Date

        ''' <summary>
        ''' Chiave Principale
        ''' </summary>
        ''' <remarks></remarks>
        Dim Chiave As Integer

        ''' <summary>
        ''' Numero
        ''' </summary>
        ''' <remarks></remarks>
        Dim Numero As String

        ''' <summary>
        ''' Data
        ''' </summary>
        ''' <remarks></remarks>
        Dim Data As Integer

        ''' <summary>
        ''' Descrizione
        ''' </summary>
        ''' <remarks></remarks>
        Dim Descrizione As String

        ''' <summary>
        ''' Tipo 
        ''' </summary>
        ''' <remarks></remarks>
        Dim Tipo As TipoListaMovimentazione

        ''' <summary>
        ''' Chiave Magazzino di Origine Merce
        ''' </summary>
        ''' <remarks></remarks>
        Dim MagazzinoOrigine As String

        ''' <summary>
        ''' Chiave Magazzino di Dest Merce
        ''' </summary>
        ''' <remarks></remarks>
        Dim MagazzinoDestinazione As String

        ''' <summary>
        ''' Stato 
        ''' </summary>
        ''' <remarks></remarks>
        Dim StatoLista As StatoListaMovimentazione

        ''' <summary>
        ''' Magazziniere Incaricato
        ''' </summary>
        ''' <remarks></remarks>
        Dim Magazziniere As String

        ''' <summary>
        ''' Data Ultimo Aggiornamento
        ''' </summary>
        ''' <remarks></remarks>
        Dim DataUltimoAggiornamento As DateTime

        ''' <summary>
        ''' Elenco delle chiavi degli elementi, ad esempio: chiavi dei detraini o delle cedole per prelievo mag e carico acquisti
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaviOrigine As String

        ''' <summary>
        ''' fA RIFERIMENTO AL CODICE DELL'ENTITA'
        ''' </summary>
        ''' <remarks></remarks>
        Dim Entita As String

        ''' <summary>
        ''' Indica il codice della configurazione di default da usare 
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceConfigurazione As String

        ''' <summary>
        ''' Lista di origine, potrebbe essere quella da ricreare
        ''' </summary>
        ''' <remarks></remarks>
        Dim ListaOrigine As Integer

        ''' <summary>
        ''' Indica la natura dell'elemento che è stato utilizzato per la creazione.
        ''' </summary>
        ''' <remarks></remarks>
        Dim TipoChiaviOrigine As TipoListaChiaviOrigine

        ''' <summary>
        ''' Indica se la lista è stata esportata verso Modula.
        ''' </summary>
        ''' <remarks></remarks>
        Dim EsportataModula As Boolean

        ''' <summary>
        ''' Data utilizzata nell'esportazione 
        ''' </summary>
        ''' <remarks></remarks>
        Dim DataMovimenti As Integer

        ''' <summary>
        ''' Chiave della lista di origine per creare eventuali liste derivate, solo per quelle senza elementi 
        ''' gestionali
        ''' </summary>
        ''' <remarks></remarks>
        Dim ListaOrigineRicrea As Integer

        ''' <summary>
        ''' Indica il TipoRiapertura.
        ''' </summary>
        ''' <remarks></remarks>
        Dim TipoRiaperturaListeDerivate As TipoRiaperturaLista


    End Structure

    ''' <summary>
    ''' Built with New, this structure has every Boolean option False and every string Nothing.
    ''' UtilizzoUbiOri and UtilizzoUbiDest start at Escludi (0), not Nessuno, and ConfermaEccesso
    ''' starts at Nessuno.
    ''' </summary>
    Public Structure ListaMagazzinoDefault
        Dim Codice As String
        Dim Descrizione As String
        Dim MagazzinoOrigine As String
        Dim MagazzinoDestinazione As String

        ''' <summary>
        ''' campo di collegamento che solitamente mi dice cosa ho selezionato 
        ''' potrebbe essere un codice relativo al partner su cui sta lavorando
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceEntita As String
        Dim TipoLista As TipoListaMovimentazione
        Dim DescrizioneLista As String
        Dim UbicazioneOrigine As String
        Dim UbicazioneDestinazione As String
        Dim BloccaQtaPrelievi As Boolean
        Dim UsaUbiMobiliPerSuggerito As Boolean
        Dim SuggerisciLotto As Boolean
        Dim SuggerisciUbicazione As Boolean
        Dim AggiungiProdotti As Boolean
        Dim ListaUbiOrigine As String
        Dim ListaUbiDestinazione As String
        Dim BloccaUbiUguali As Boolean
        Dim CreazioneListeLocali As Boolean

        ''' <summary>
        ''' Campo che indica se bloccare la lista oppure richiedere la conferma quando si effettuano prelievi in eccesso.
        ''' </summary>
        ''' <remarks></remarks>
        Dim ConfermaEccesso As ConfermaEccesso


        ''' <summary>
        ''' indica se nella lista di prelievo dovranno essere considerate o meno ubicazioni mobili magazzino.
        ''' </summary>
        ''' <remarks></remarks>
        Dim BloccaFittizio As Boolean


        ''' <summary>
        ''' definisce se per poter prelevare si necessita dell'impostazione password.
        ''' </summary>
        ''' <remarks></remarks>
        Dim UsaPasswordPrelievi As Boolean

        ''' <summary>
        ''' Include oppure Esludi le Ubicazioni mobili deve essere considerata come possibile ubicazione di carico
        ''' </summary>
        ''' <remarks></remarks>
        Dim UtilizzoUbiOri As UtilizzoListaUbicazione

        ''' <summary>
        ''' Include oppure Esludi le Ubicazioni mobili deve essere considerata come possibile ubicazione di scarico
        ''' </summary>
        ''' <remarks></remarks>
        Dim UtilizzoUbiDest As UtilizzoListaUbicazione

        ''' <summary>
        ''' definisce se la lista ha a che fare con il peso, quindi
        ''' se si può leggere il cartellino del peso
        ''' </summary>
        ''' <remarks></remarks>
        Dim UtilizzaPeso As Boolean

        ''' <summary>
        ''' sebbene non possa essere la modalità classica del sistema per la gestione può essere utilizzato
        ''' la gestione in modo alterantivo e può essere pensato l'abilitazione unicamente delle solite operazione
        ''' sulle liste legate alla movimentazione con funzioni packing.
        ''' Questo potrebbe portare a una leggerezza della gestione generale.
        ''' </summary>
        ''' <remarks></remarks>
        Dim AbilitaFunzioniPacking As Boolean

        ''' <summary>
        ''' occorrono solo i movimenti che impattano sulla tabella movi senza la gestione particolare prevista 
        ''' dal magazzino
        ''' </summary>
        ''' <remarks></remarks>
        Dim AbilitaMovimentiMagazzino As Boolean
        Dim UsaGruppoMagazzino As Boolean
        Dim CausaleDDTTra As String

        ''' <summary>
        ''' se diverso da “”, le entità in lista possono essere solo quelle relative alle liste nel campo
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceListaAssociata As String
        Dim CodiceContatore As String
        Dim GeneraListeDerivate As Boolean
        Dim CodiceListaDerivata As String
        Dim RiportaRigheListeFiglie As Boolean

        ''' <summary>
        ''' Determina la riapertura automatica delle liste figlie di questa determinata lista.
        ''' E’ un parametro che riguarda le liste derivate, quindi valido solo se CodiceListaDerivata> "".
        ''' </summary>
        ''' <remarks></remarks>
        Dim RiaperturaAutomatica As Boolean

        Dim EsportaListaMagazzinoVerticale As Boolean


        Dim IgnoraStatoAttesa As Boolean
        ''' <summary>
        ''' elenco delle aree di magazzino e dei parziali confermati ai quali la lista è riferita
        ''' Area Parziali confermati
        ''' 3           3-1
        ''' 4           4-1	4-2	LO-0
        ''' </summary>
        ''' <remarks></remarks>
        Dim AreePerListeParziali As String

        Dim TipoRiaperturaListeDerivate As TipoRiaperturaLista

        Dim ControllaDiscrepanze As Boolean
        Dim VisualizzaDescrizioneProdotto As Boolean

        Dim VisualizzaMagazzinoOrigine As Boolean
        Dim VisualizzaMagazzinoDestinazione As Boolean

    End Structure

    ''' <summary>
    ''' informazioni minime in merito al magazzino movimentato all'interno della lista
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure Magazzino
        ''' <summary>
        ''' codice 
        ''' </summary>
        ''' <remarks></remarks>
        Dim Codice As String

        ''' <summary>
        ''' descrizione
        ''' </summary>
        ''' <remarks></remarks>
        Dim Descrizione As String

        ''' <summary>
        ''' tipo magazzino
        ''' </summary>
        ''' <remarks></remarks>
        Dim TipoMagazzino As String

        ''' <summary>
        ''' codice gruppo
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceGruppo As String

        ''' <summary>
        ''' Determina se siamo su magazzino di default o meno.
        ''' </summary>
        ''' <remarks></remarks>
        Dim MagazzinoDiDefault As Boolean

        ''' <summary>
        ''' indica a quale risorsa o cliente di default è associato il magazzino origine.
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceElementoAssociato As String

        ''' <summary>
        ''' indica se nell'elemento associato, viene indicata la risorsa, il fornitore oppure il cliente.
        ''' </summary>
        ''' <remarks></remarks>
        Dim TipoElementoAssociato As String

        ''' <summary>
        ''' fase di aziende in cui la lista influisce nella movimentazione
        ''' </summary>
        ''' <remarks></remarks>
        Dim FaseDiProduzioneAssociata As String

        ''' <summary>
        ''' NB Non può essere definito quando la fase di produzione è diversa da ""
        ''' </summary>
        ''' <remarks></remarks>
        Dim ConsideraInCalcoloMRP As Boolean

        ''' <summary>
        ''' Indica se i movimenti saranno fatti con i buoni.
        ''' </summary>
        ''' <remarks></remarks>
        Dim MovimentazioneConBuoni As Boolean

        ''' <summary>
        ''' NB Non può essere definito quando la fase di produzione è diversa da ""
        ''' </summary>
        ''' <remarks></remarks>
        Dim NonMovimentabile As Boolean

        Dim Ubicazioni As Boolean
        Dim UbicazioneDefaultRicezione As String
        Dim UbicazioneDefaultSpedizione As String
        Dim UbicazioneDefaultProduzione As String
        Dim UbicazioneDefaultTrasporto As String
        Dim ConsideraGiacExtraMRP As Boolean

        Dim CentroDiCosto As String

        Dim Fiscale As Boolean
        Dim Lettore As Boolean

        Dim MagazzinoLE As String

        Dim ConsideraGiacTranMRP As Boolean

        ''' <summary>
        ''' Indica se il magazzino in considerazione non può essere visibile direttamente ma solamente 
        ''' attraverso operazioni di packing
        ''' </summary>
        ''' <remarks></remarks>
        Dim GestioneEsclusiva As Boolean
        Dim magazzinoCollaudo As String
        Dim MagazzinoArrivoMerce As String

        Dim MagazzinoAccettazione As String
        Dim AliasMagazzino As String

        Dim Cespiti As Boolean


        ''' <summary>
        ''' Previsto Un DisplayStyle esclusivamente creato per i DPI
        ''' </summary>
        ''' <remarks></remarks>
        Dim DPI As Boolean

        ''' <summary>Digitando * si intende la rimozione di eventuali impegni lasciando inalterato il magazzino origine</summary>
        Dim MagazziniOrigineImpegno As String
        ''' <summary>
        ''' indica il magazzino virtuale che viene usato per tracciare il trasporto.
        ''' </summary>
        ''' <remarks></remarks>
        Dim MagazzinoTransito As String
        ''' <summary>
        ''' indica il numero di giorni entro i quali deve essere effettuata la ricezione
        ''' delle merci presenti in magazzino di transito prima di venir rese
        ''' </summary>
        ''' <remarks></remarks>
        Dim GiorniConfermaTransito As Integer
    End Structure

    ''' <summary>
    ''' riporta i dati dell'ubicazione di Magazzino
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure Ubicazione
        ''' <summary>
        ''' indica lo stato dell'ubicazione se attiva
        ''' </summary>
        ''' <remarks></remarks>
        Dim Stato As String
        Dim Codice As String
        Dim Descrizione As String

        Dim Dimensioni As String

        Dim DimensioniLun As Decimal

        Dim DimensioniLar As Decimal

        Dim DimensioniAlt As Decimal
        ''' <summary>
        ''' Riporta il volume dell'ubicazione
        ''' </summary>
        ''' <remarks></remarks>
        Dim Volume As Decimal

        ''' <summary>
        ''' Codice dell'area
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceArea As String

        ''' <summary>
        ''' codice dello scaffale o pensile 
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceScaffale As String

        ''' <summary>
        ''' indica la colonna di riferimento dell'ubicazione rispetto al proprio corridoio
        ''' </summary>
        ''' <remarks></remarks>
        Dim Colonna As Integer

        ''' <summary>
        ''' indica l'ubicazione di riferimento per altezza - Livello
        ''' </summary>
        ''' <remarks></remarks>
        Dim Altezza As Integer

        ''' <summary>
        ''' indica la profondità dell'ubicazione
        ''' </summary>
        ''' <remarks></remarks>
        Dim Posizione As Integer
        Dim XDa As Integer
        Dim XA As Integer
        Dim YDa As Integer
        Dim YA As Integer

        ''' <summary>
        ''' indica se l'ubicazione ha associata il lettore barcode
        ''' </summary>
        ''' <remarks></remarks>
        Dim Lettore As Boolean
        ''' <summary>
        ''' indica se l'ubicazione è mobile o meno
        ''' </summary>
        ''' <remarks></remarks>
        Dim UbiMobile As Boolean
    End Structure

    ''' <summary>
    ''' identifica i dati relativi al movimento in ubicazione
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure MovimentoUbicazioni
        ''' <summary>
        ''' identifica la chiave
        ''' </summary>
        ''' <remarks></remarks>
        Dim Chiave As Integer

        ''' <summary>
        ''' identifica il magazzino di riferimento
        ''' </summary>
        ''' <remarks></remarks>
        Dim Magazzino As String

        ''' <summary>
        ''' identifica l'ubicazione di riferimento 
        ''' </summary>
        ''' <remarks></remarks>
        Dim Ubicazione As String

        ''' <summary>
        ''' identifica il codice prodotto
        ''' </summary>
        ''' <remarks></remarks>
        Dim Prodotto As String

        ''' <summary>
        ''' indica la chiavelotto
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveLotto As Integer

        ''' <summary>
        ''' indica la chiave testata lotto riferito alla giacenza
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveTestataLotto As Integer

        ''' <summary>
        ''' indica la quantita presente nel carico o scarico per l'ubicazione
        ''' </summary>
        ''' <remarks></remarks>
        Dim Quantita As Decimal

        ''' <summary>
        ''' indica la qualifica associata al carico/scarico
        ''' </summary>
        ''' <remarks></remarks>
        Dim Segno As String

        ''' <summary>
        ''' indica la causale associata al carico o allo scarico
        ''' </summary>
        ''' <remarks></remarks>
        Dim Causale As String

        ''' <summary>
        ''' indica la data del carico o dello scarico nel formato YYYYMMDD
        ''' </summary>
        ''' <remarks></remarks>
        Dim Data As Integer


        ''' <summary>
        ''' Viene riportata la chiave del prelievo ricezione spedizione o produzione associata
        ''' non viene riportato il tipo
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveOrigine As Integer

        ''' <summary>
        ''' identifica la chiave della riga della lista di origine
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveRigaOrigine As Integer

        ''' <summary>
        ''' indica la chiave del movimento di magazzino legato al movimento
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveMovMaga As Integer

        ''' <summary>
        ''' indica la chiave del movimento collegato
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveMovimentoCollegato As Integer

        ''' <summary>
        ''' in certi stati non si gestiscono gli utenti
        ''' </summary>
        ''' <remarks></remarks>
        Dim UtenteCreazione As String

    End Structure

    Public Structure Scaffale
        ''' <summary>
        ''' Codice Chiave
        ''' </summary>
        ''' <remarks></remarks>
        Dim Codice As String
        ''' <summary>
        ''' Descrizione
        ''' </summary>
        ''' <remarks></remarks>
        Dim Descrizione As String
        ''' <summary>
        ''' Altezza 
        ''' </summary>
        ''' <remarks></remarks>
        Dim Altezza As Integer
        ''' <summary>
        ''' Codice area
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceArea As String
        ''' <summary>
        ''' Ingombro X iniziale 
        ''' </summary>
        ''' <remarks></remarks>
        Dim XDA As Integer
        ''' <summary>
        ''' ingombro X finale
        ''' </summary>
        ''' <remarks></remarks>
        Dim XA As Integer
        ''' <summary>
        ''' Ingombro Y iniziale
        ''' </summary>
        ''' <remarks></remarks>
        Dim YDA As Integer
        ''' <summary>
        ''' Ingombro Y finale
        ''' </summary>
        ''' <remarks></remarks>
        Dim YA As Integer
        Dim Colonna As Integer

        ''' <summary>
        ''' Verso invertito
        ''' </summary>
        ''' <remarks></remarks>
        Dim VersoInvertito As Boolean

        ''' <summary>
        ''' Suddiviso
        ''' </summary>
        ''' <remarks></remarks>
        Dim Suddiviso As Boolean

    End Structure

    ''' <summary>
    ''' struttura per la gestione della struttura giacenze 
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ScomposizioneGiacenze
        Dim Chiave As Integer
        ''' <summary>
        ''' Descrizione 
        ''' </summary>
        ''' <remarks></remarks>
        Dim Descrizione As String

        Dim Data As Integer
        Dim Origine As origineScomposizione
        ''' <summary>
        ''' Until assigned, StatoScoposizione holds Nuovo (0) and Origine holds Inventario (0).
        ''' </summary>
        Dim StatoScoposizione As statoScomposizione
        Dim Inventario As Integer
        Dim Magazzino As String

    End Structure


    ''' <summary>
    ''' indica la struttura per il prelievo della riga della lista
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure PrelievoListaMovimentazione
        Dim Chiave As Integer
        Dim ChiaveRigaLista As Integer
        Dim Data As Integer
        Dim Quantita As Decimal
        Dim ChiaveLotto As Integer
        Dim ChiaveTestataLotto As Integer
        Dim MagazzinoOrigine As String
        Dim MagazzinoDestinazione As String
        Dim UbicazioneOrigine As String
        Dim UbicazioneDestinazione As String
        ''' <summary>
        ''' The field has the same name as its enum type. Left unset, it holds PWeb (0).
        ''' </summary>
        Dim OrigineRiga As OrigineRiga

        ''' <summary>
        ''' Indica il seriale dell'etichetta di riferimento
        ''' nel caso in cui l'origine riga sia modula
        ''' </summary>
        ''' <remarks></remarks>
        Dim SerialeEtichetta As String

        ''' <summary>
        ''' Indica il codice del prodotto di riferimento con taglia e colore
        ''' come generato da modula
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceSerialeProdotto As String

        ''' <summary>
        ''' indica la presenza delle informazioni
        ''' </summary>
        ''' <remarks></remarks>
        Dim UMPeso As String
        Dim Peso As Decimal
        Dim NumeroPallet As Integer
        Dim NumeroCollo As Integer
        Dim ChiaveReclamo As Integer

        ''' <summary>
        ''' elementi gestionali merce (pallet logistici e box merce) dovranno essere prelevabili
        ''' o movimentabili singolarmente
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodicePallet As String
        Dim CodiceBox As String
    End Structure

    Public Structure CorridoioModula
        Dim Codice As String
        Dim Magazzino As String
        Dim Ubicazione As String
        Dim Scaffale As String
        Dim Area As String
    End Structure


    Public Structure UbicazioneSuggeritaProdotto
        Dim Result As stResult
        Dim Chiave As Integer

        Dim Magazzino As String
        Dim GruppoMagazzino As String
        Dim Prodotto As String
        Dim SottoGruppo As String
        Dim Gruppo As String
        Dim Famiglia As String
        Dim MacroFamiglia As String
        Dim ClasseMerceologica As String

        Dim Ubicazione As String
        Dim Scaffale As String
        Dim Area As String
    End Structure

    Public Structure MovimentoDisponibilePerPrelievo
        Dim ChiaveMovimento As Integer
        Dim Prodotto As String
        Dim CodiceCommessa As String
        ''' <summary>
        ''' Unlike the other quantities here, this is a Double, not a Decimal. A value such as 0.1
        ''' has no exact binary form, so adding it to or comparing it with a Decimal quantity can
        ''' leave a tiny remainder.
        ''' </summary>
        Dim QuantitaDisponibile As Double
        Dim Data As Integer
        Dim ChiaveLotto As Integer
    End Structure

    Public Structure RigaInventario

        Dim Chiave As Integer
        Dim ChiaveInventario As Integer
        Dim CodiceProdotto As String
        Dim CodiceMagazzino As String
        Dim Quantita As Decimal
        Dim AzzeraQuantita As Boolean

        Dim ChiaveGiacenzaLottoEsistente As Integer

        Dim ChiaveTestataLottoEsistente As Integer

        ''' <summary>
        ''' Indica se il lotto indicato sia un fittizio o meno
        ''' </summary>
        ''' <remarks></remarks>
        Dim LottoFittizio As Boolean
        Dim TipoLotto As String


        ''' <summary>
        ''' indica il lotto di produzione
        ''' </summary>
        ''' <remarks></remarks>
        Dim NuovoLottoInterno As String

        ''' <summary>
        ''' indica il lotto di produzione
        ''' </summary>
        ''' <remarks></remarks>
        Dim NuovoLottoEsterno As String
        Dim DataLotto As Integer
        Dim DataScadenza As Integer
        Dim Fornitore As String
        Dim Biglietto As String
        Dim Etichetta As Integer

        Dim Ubicazione As String


        ''' <summary>
        ''' PWInDate is a String, while the other dates in this structure are Integers. The two
        ''' cannot be compared or sorted together without conversion.
        ''' </summary>
        Dim PWInUser As String
        Dim PWInDate As String

    End Structure
#End Region
#Region " Strutture Estratte quando segue aggiornamento delle strutture "
    ''' <summary>
    ''' Quantita, QuantitaReale and Differenza are independent stored fields. Nothing in the
    ''' structure recomputes Differenza, so it has to be assigned again whenever either quantity
    ''' changes.
    ''' </summary>
    Public Structure RigaInventario_SituazioneContabile

        Dim Chiave As Integer
        Dim ChiaveInventario As Integer
        Dim CodiceProdotto As String
        Dim CodiceMagazzino As String

        Dim ChiaveLotto As Integer
        Dim ChiaveTestataLotto As Integer

        Dim Fittizio As Boolean
        Dim TipoLotto As String
        Dim CodiceLottoInterno As String
        Dim CodiceLottoEsterno As String
        Dim DataLotto As Integer
        Dim DataScadenzaLotto As Integer
        Dim Fornitore As String

        ''' <summary>
        '''  quantita teorica (che potremmo anche ridenominare "contabile") corrispondente probabilmente alla sommatoria delle righe rossi evidenziate.
        ''' </summary>
        ''' <remarks></remarks>
        Dim Quantita As Decimal

        ''' <summary>
        ''' la quantita reale corripsonende alla sommatoria delle righe dell'inventario fisico in quel momento
        ''' </summary>
        ''' <remarks></remarks>
        Dim QuantitaReale As Decimal

        ''' <summary>
        ''' utile per individuare semplicemente gli elementi che hanno una differensa tra i due valori 
        ''' soprastanti, campo calcolato.
        ''' </summary>
        ''' <remarks></remarks>
        Dim Differenza As Decimal

        ''' <summary>
        ''' campo semplicemente assegnato indica quali sono le righe di inventario che hanno interessato il calcolo nei singoli lotti.
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaviRigheInventario As String

        ''' <summary>
        ''' campo evidenziato unicamente in due dipendenze 
        ''' </summary>
        ''' <remarks></remarks>
        Dim Segnalazione As String ' differenze - non calcolate - vuoto

    End Structure


    ''' <summary>
    ''' Same rule as the structure above: Differenza is stored, not derived. This variant adds
    ''' Ubicazione and has no Segnalazione field.
    ''' </summary>
    Public Structure RigaInventario_SitContUbi

        Dim Chiave As Integer
        Dim ChiaveInventario As Integer
        Dim CodiceProdotto As String
        Dim CodiceMagazzino As String

        Dim ChiaveLotto As Integer
        Dim ChiaveTestataLotto As Integer

        Dim Fittizio As Boolean
        Dim TipoLotto As String
        Dim CodiceLottoInterno As String
        Dim CodiceLottoEsterno As String
        Dim DataLotto As Integer
        Dim DataScadenzaLotto As Integer
        Dim Fornitore As String

        ''' <summary>
        '''  quantita teorica (che potremmo anche ridenominare "contabile") corrispondente probabilmente alla sommatoria delle righe rossi evidenziate.
        ''' </summary>
        ''' <remarks></remarks>
        Dim Quantita As Decimal

        ''' <summary>
        ''' la quantita reale corripsonende alla sommatoria delle righe dell'inventario fisico in quel momento
        ''' </summary>
        ''' <remarks></remarks>
        Dim QuantitaReale As Decimal

        ''' <summary>
        ''' utile per individuare semplicemente gli elementi che hanno una differensa tra i due valori 
        ''' soprastanti, campo calcolato.
        ''' </summary>
        ''' <remarks></remarks>
        Dim Differenza As Decimal

        ''' <summary>
        ''' campo semplicemente assegnato indica quali sono le righe di inventario che hanno interessato il calcolo nei singoli lotti.
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaviRigheInventario As String

        Dim Ubicazione As String

    End Structure

    ''' <summary>
    ''' Struttura storica che serve per la gestione dei movimenti ubicazioni 
    ''' ad individuazione di prodotti e lotti non gestiti solo per via degli scarti delle etichette ecc...
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure UbicazioneGiacenzeProdotto
        Dim Prodotto As String
        Dim CodiceArea As String
        Dim CodiceScaffale As String
        Dim CodiceUbicazione As String
        Dim Magazzino As String

        Dim Colonna As Integer
        Dim Altezza As Integer
        Dim Posizione As Integer
        Dim Quantita As Decimal
    End Structure

    ''' <summary>
    ''' Struttura riporta i dati della ricrezione modula
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ModulaRetMov
        ''' <summary>
        ''' Identifica la cvhiave univoca
        ''' </summary>
        ''' <remarks></remarks>
        Dim Chiave As Integer
        ''' <summary>
        ''' Identifica il valore etichetta di modula
        ''' </summary>
        ''' <remarks></remarks>
        Dim Modula As Integer

        ''' <summary>
        ''' chiave della lista origine
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveListaOri As Integer

        ''' <summary>
        ''' identifica il codice prodotto espanso contenente il lotto di riferimento
        ''' </summary>
        ''' <remarks></remarks>
        Dim CodiceProdotto As String
        ''' <summary>
        ''' codice lotto di riferimento 
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveTestataLotto As Integer

        ''' <summary>
        ''' quantita presente in etichetta retromovimentata
        ''' </summary>
        ''' <remarks></remarks>
        Dim Quantita As Decimal
        ''' <summary>
        ''' Tipologia di enumerazione di listamovimentazione
        ''' </summary>
        ''' <remarks></remarks>
        Dim TipoMovRett As TipoListaMovimentazione
    End Structure


#End Region

End Class
