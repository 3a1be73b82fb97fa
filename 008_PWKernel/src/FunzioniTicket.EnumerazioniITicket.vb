' Declares the shared vocabulary of ticket handling as types nested in the partial class
' FunzioniTicket. It holds integer-backed enumerations, the ITicket property contract, and value
' structures for additional parameters, scheduler rows, notification templates and bulk-insert
' settings. Many enums add alias members, joined on one line with the VB colon separator, that
' reuse an existing value, so an alias and its target are the same integer and compare equal.
' Several enums reserve -1 for a "not set" or "no change" value outside their normal range. The
' structures are value types, so changing a copy leaves the original untouched.
Imports PWDataEngine
Imports PWUtilities

Partial Public Class FunzioniTicket


#Region " Structures & Enumerations "

    ''' <summary>
    ''' The real modes run from 0 to 3, and NonImpostata at -1 lies outside that range, so it cannot
    ''' be confused with any of them.
    ''' </summary>
    Public Enum ModalitaNotifica
        NotificaEMail = 0
        Notifica = 1
        Niente = 2
        Riassunto = 3

        'Serve solo per scegliere il giusto default sul ricercatore 
        NonImpostata = -1

    End Enum

    ''' <summary>
    ''' Values run from -1 to 2, and Bloccato is 0, so an unassigned variable of this type reads as
    ''' Bloccato.
    ''' </summary>
    Public Enum StatoDipendenze
        Errato = -1
        Bloccato = 0
        Avviso = 1
        Nessuna = 2
    End Enum

    ''' <summary>
    ''' NonElaborare at -1 sits below the two processing values 0 and 1, so an unassigned variable
    ''' starts as DaElaborare.
    ''' </summary>
    Enum StatoElabFEPassPrj
        NonElaborare = -1
        DaElaborare = 0
        Elaborato = 1
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so an unassigned variable of this type holds 0, which matches no
    ''' member.
    ''' </summary>
    Public Enum StatoBaseTicket
        Bozza = 1
        InAttesa = 2
        InCorso = 3
        Chiuso = 4
        ''' <summary>
        ''' Every alias maps onto one of the four base states: Aperto is Bozza (1), AChiusura and
        ''' Sospeso are InAttesa (2), InProgress and AApertura are InCorso (3), and
        ''' StatoBaseTicketChiuso is Chiuso (4).
        ''' </summary>
        Aperto = Bozza : InProgress = InCorso : StatoBaseTicketChiuso = Chiuso : AChiusura = InAttesa : AApertura = InCorso : Sospeso = InAttesa

    End Enum

    ''' <summary>
    ''' Real priorities ascend from Bassa 0 to Bloccante 3, so a numeric comparison follows their
    ''' order.
    ''' </summary>
    Public Enum Priorita
        NonVariare = -1
        Bassa = 0
        Media = 1
        Alta = 2
        Bloccante = 3
        ''' <summary>
        ''' Tutte shares -1 with NonVariare, so a test for -1 cannot tell "all priorities" from
        ''' "leave unchanged".
        ''' </summary>
        Tutte = NonVariare
    End Enum

    Public Enum TipoPASpecial
        Nessuno = 0
        ListaCustom = 1 '---> CHIAVE : LISTA
        Entita = 2 '---> CHIAVE: CODICE
        Prodotto = 3 '---> CHIAVE: CODICE
        Lotto = 4 '---> CHIAVE: CODICE
        Reparto = 5 '---> CHIAVE: CODICE
        Impianto = 6 '---> CHIAVE: CODICE
        ''' <summary>
        ''' UtentiCoinvolti carries no key note, unlike members 1 to 6, and Normale below is just
        ''' another name for Nessuno at 0.
        ''' </summary>
        UtentiCoinvolti = 7
        Normale = Nessuno
    End Enum

    ''' <summary>
    ''' inAttesa and its aliases nessuna, Nessuno and NoApprovazone are all -1. NonApprovvato and
    ''' its aliases NonApprovato and Rifiutato are 0. Only Approvato is 1.
    ''' </summary>
    Public Enum approvazioneProject
        inAttesa = -1
        NonApprovvato = 0
        Approvato = 1
        nessuna = inAttesa
        Nessuno = inAttesa : NoApprovazone = inAttesa : NonApprovato = NonApprovvato : Rifiutato = NonApprovvato
    End Enum

    ''' <summary>
    ''' Nessuno is 0, so an unassigned variable of this type already equals Nessuno, and the other
    ''' members rise from 1 to 5 in the order of their names.
    ''' </summary>
    Public Enum Ricorsivo
        Nessuno = 0
        UnaSettimana = 1
        UnMese = 2
        TreMesi = 3
        SeiMesi = 4
        UnAnno = 5
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so 0, the default of an unassigned variable, is not one of the three
    ''' modes.
    ''' </summary>
    Public Enum TipoAvanzamento
        Manuale = 1
        PercTaskFigli = 2
        OreEffSuTeo = 3
    End Enum

    ''' <summary>
    ''' Contract for a ticket object, with the implementer supplying the storage behind every
    ''' property.
    ''' </summary>
    Public Interface ITicket
        Property InUse As Boolean
        Property UserInUse As String

        ' Chiave del ticket
        Property Chiave As Integer

        Property Stato As String
        Property Numero As String
        Property StatoTicket As StatoPrj
        Property Priorita As Priorita
        Property Argomento As String
        Property Tipo As String
        Property Oggetto As String
        Property Descrizione As String
        Property DataImmissione As Date
        Property UtenteImmissione As String

        Property UtenteAssegnato As String
        Property UtentiCoinvolti As String
        Property GruppoAssegnato As String

        Property CodiceElemento As String
        Property CodiceProdotto As String

        '2014-11-20 10:23:47 * Aggiunto Impianto *
        Property Impianto As String

        Property AzionePreventiva As String
        Property UserAzPrev As String
        ''' <summary>
        ''' Dates in this interface other than DataImmissione are typed Integer rather than Date, so
        ''' conversion to and from a calendar date is left to implementers and their callers.
        ''' </summary>
        Property DataAzPrevPrev As Integer
        Property DataAzPrevVer As Integer

        Property AzioneCorrettiva As String
        Property UserAzCor As String
        Property DataAzCorPrev As Integer
        Property DataAzPrevAtt As Integer
        Property DataAzCorAtt As Integer
        Property DataAzCorVer As Integer

        Property Reparto As String

        Property TicketOrigine As Integer

        Property Approvato As approvazioneProject
        Property DataInizioPrevista As Integer
        Property DataFinePrevista As Integer

        '2019-03-25 17:04:00 Forzatura ordine completamento task di una milestone
        Property OrdineCompletamento As Integer

        Property CodColorePers As Integer
        Property CodIconaArgomentoPers As Integer
        Property CodIconaTipologiaPers As Integer

        ' KTicketOrigineCopia: da inizializzare con chiave ticket di origine 
        Property KTicketOrigineCopia As Integer

        Property VersioneCopia As Integer

        Property ListaGGLavorativiConfAlert As String

        Property Ricorsivo As Ricorsivo

        Property Avanzamento As Integer

        Property OreTeoriche() As Decimal

        'Ditta che genera il ticket
        Property DittaOrigine As String

        Property Milestone As Boolean

        Property TipoAvanzamento As TipoAvanzamento

        Property ConteggioOreManuale As Boolean

        ''' <summary>
        ''' These two are read-only here, so code holding only an ITicket can read them but never
        ''' set them.
        ''' </summary>
        ReadOnly Property ISModello As Boolean
        ReadOnly Property IsAnnullato As Boolean
    End Interface

    ''' <summary>
    ''' Being a Structure, an item read from a list is a copy, so changing Valore on it needs the
    ''' modified copy written back.
    ''' </summary>
    Structure ParametroAggiuntivoTicket
        Public Nome As String
        Public Ordine As Integer
        Public Chiave As Integer
        Public CodiceConf As String
        Public ChiaveModello As Integer
        Public Conf As PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
        Public Obbligatorio As Boolean
        Public Descrizione As String
        Public TxtRichiesta As String
        Public Valore As String
        Public DescValore As String
    End Structure

    ''' <summary>
    ''' Expired and Memo take -2 and -1, below Commento at 0, so an unassigned variable reads as
    ''' Commento.
    ''' </summary>
    Public Enum TipoAttivita
        Expired = -2
        Memo = -1
        Commento = 0
        Assegnazione = 1
        CambioStato = 2
        Chiusura = 3
        ToDo = 4

        ' Tipi attivita collegata allo scadenziario programmato
        Pratica = 5
        VariazionePratica = 6
        ControlloManutezione = 7
        VariazioneContrManut = 8

        ' Tipi attivita' collegati ai documenti
        OrdineAcquisto = 9
        OrdineContoLavoro = 10
        VariazioneOrdineAcquisto = 11
        VariazioneOrdineContoLavoro = 12

        '2015-03-11 17:13:00 * Per tenere traccia delle approvazioni dei FIGLI *
        ApprovazioneTicketFiglio = 13
        VariazionePeriodoCompletamentoPrevisto = 14
        VersionaturaProject = 15

        ' Attivita' di fornitura
        DDTFornitore = 16
        FTTFornitore = 17
        VariazioneDDTFornitore = 18
        VariazioneFTTFornitore = 19

        DDTTrasporto = 20
        VariazioneDDTTrasporto = 21

        RifOggettoApprovazione = 22

        ApprovazioneTicket = 23

        Coinvolgimento = 24

        Inserimento = 25

        '2016-08-02 15:19:00 * Aggiunto tipo attivita associato alle variazioni di priorita' *
        CambioPriorita = 26

        AzioneAutomatica = 27

        NotificaInizioDipendenza = 28
        NotificaFineDipendenza = 29
        ''' <summary>
        ''' From here on, each line mixes aliases of existing members with a few new values, all
        ''' joined by the colon separator.
        ''' </summary>
        AggCoinvolti = Coinvolgimento : CreazioneTicketProgetto = Inserimento : Cambiamento = CambioStato : Att_LineaGenerica = AzioneAutomatica
        Assegnamento = Assegnazione : TicketAssegnazione = Assegnazione : TicketCambioPriorita = CambioPriorita : TicketCambioStato = CambioStato : TicketChiusura = Chiusura
        ''' <summary>
        ''' TicketChiusuraVisionata 30 and gpMaterialeIntegrativo 31 are new values, not aliases,
        ''' declared among the aliases. With AttivaSubTicket 32 and ChiusuraSospesoUtente 33 on the
        ''' next line, 34 is the next unused number.
        ''' </summary>
        AtApprovazione = ApprovazioneTicket : Approvato = ApprovazioneTicket : [Priorità] = CambioPriorita : TicketChiusuraVisionata = 30 : gpMaterialeIntegrativo = 31
        CommentoUtente = Commento : InserimentoTicket = Inserimento : AttivaSubTicket = 32 : ChiusuraSospesoUtente = 33
    End Enum


    ''' <summary>
    ''' Only Nessuno is numbered, and the rest follow implicitly from Pratica 1 through
    ''' AzioneAutomatica 9.
    ''' </summary>
    Public Enum TipoRiferimentoAttivita
        Nessuno = 0
        Pratica
        ControlloManutenzione
        OrdineAcquisto
        BollaFornitore
        OrdineContoLavoro
        Ticket
        FatturaFornitore
        BollaTrasporto
        AzioneAutomatica
        ''' <summary>
        ''' Nessuna shares 0 with Nessuno and Ordine shares 3 with OrdineAcquisto, so although they
        ''' come after AzioneAutomatica they take no new number.
        ''' </summary>
        Nessuna = Nessuno : Ordine = OrdineAcquisto
    End Enum


    ''' <summary>
    ''' Implicit numbering gives InizioPrevisto 1 and FinePrevista 2.
    ''' </summary>
    Public Enum TipoAlert
        Generico = 0
        InizioPrevisto
        FinePrevista
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so an unassigned value of 0 is not a member, and FineFinePos and
    ''' InizioFinePos add 5 and 6 after the four plain kinds.
    ''' </summary>
    Public Enum TipoDipendenza
        InizioInizio = 1
        InizioFine = 2
        FineInizio = 3
        FineFine = 4
        FineFinePos = 5
        InizioFinePos = 6
    End Enum

    ''' <summary>
    ''' Rappresenta una strutture che può essere passata in input al metodo delegato che aggiorna i valori dei campi della requery in oggetto
    ''' </summary>
    Structure TicketSched

        ''' <summary>
        ''' Rappresenta il tipo di azione da svolgere sulla riga
        ''' </summary>
        Dim Azione As AzioneSched

        ''' <summary>
        ''' Chiave del ticket presente sulla requery
        ''' </summary>
        Dim Chiave As Integer

        ''' <summary>
        ''' Chiave del Ticket di Livello inferiore
        ''' </summary>
        Dim ChiavePadre As Integer

        ''' <summary>
        ''' Chiave del TIcket di livello Superiore
        ''' </summary>
        Dim ChiaveTicket As Integer
        ''' <summary>
        ''' Fields declared with Dim inside a Structure are Public, so every member of the row is
        ''' readable and writable by any code that receives it.
        ''' </summary>
        Dim ChiaveTicketPadre As Integer

        Dim StatoTicket As StatoPrj        '---> Stato

        Dim Avanzamento As Integer        '---> Percentuale di avanzamento

        Dim Priorita As Priorita

        Dim Argomento As String
        Dim Tipo As String

        Dim Numero As String        '--->Number
        Dim Oggetto As String        '---> Titolo
        Dim Descrizione As String
        Dim UtenteAssegnato As String
        Dim UtenteImmissione As String
        ''' <summary>
        ''' Involved users come in three separate strings suffixed _OLD, _ERED and _FORZ, whereas
        ''' ITicket exposes a single UtentiCoinvolti.
        ''' </summary>
        Dim UtentiCoinvolti_OLD As String
        Dim UtentiCoinvolti_ERED As String
        Dim UtentiCoinvolti_FORZ As String

        Dim DataInizioPrevista As Integer '---> Da
        Dim DataFinePrevista As Integer        '---> A

        '---> Oggetto-Legenda-Utente Ass.-Inizio-fine-Stato-Avanz.-Versionabile-Annullabile-Assegnabile

        Dim CanUpdate As Boolean
        ''' <summary>
        ''' The four Can flags are independent Booleans that all start False, so a row may carry any
        ''' combination of them.
        ''' </summary>
        Dim CanDelete As Boolean
        Dim CanAssign As Boolean
        Dim CanAddSub As Boolean

        ' ordine con cui mostrare task
        Dim Ordine As Integer
    End Structure

    ''' <summary>
    ''' Pairs an activity type from TipoAttivita and an alert kind from TipoAlert with the argument,
    ''' type and language strings and the Oggetto and Corpo texts.
    ''' </summary>
    Structure ModelloNotifica
        Public Chiave As Integer
        Public TipoAtt As TipoAttivita
        Public Argomento As String
        Public Tipologia As String
        Public Lingua As String
        Public Oggetto As String
        Public Corpo As String
        Public TipoMemo As TipoAlert
    End Structure

    'Indica quali/quanti campi possono essere cambiati per l'inserimento multiplo di Ticket
    Structure ImpostazioneTicket
        Public Chiave As Integer
        Public Funzione As String
        Public Attivo As Boolean
        Public Priorita As Priorita
        Public Argomento As String
        Public Tipo As String
        Public CodTipoAtt As String 'Lascio string perchè così err.number serve per beccare il null quando non ce n'è la necessità
        Public TabellaTipiAtt As String
        Public UtenteAssegnato As String
        Public GruppoAssegnato As String
        Public Oggetto As String
        Public Descrizione As String
        Public UtentiCoinvolti As String
        Public UtenteImpostazione As String
        Public GruppoImpostazione As String
        ''' <summary>
        ''' CreaComeSottotask, like UsaEntitaSottotask and UsaDataSottotask, is a plain Boolean, so
        ''' a new ImpostazioneTicket starts with all three False and all its strings as Nothing.
        ''' </summary>
        Public CreaComeSottotask As Boolean


        'Codice Argomento 
        Public ArgomentoSottotask As String


        Public TipoSottotask As String


        Public UsaEntitaSottotask As Boolean
        Public UsaDataSottotask As Boolean

    End Structure

#End Region

End Class
