' Defines the value types and enumerations shared by the ticket functions of FunzioniTicket. They
' cover topics, multilingual details, attachments, activities, per-topic state mappings, alerts
' and automatic actions. There is no logic here: the structures are plain field bags, and the
' enums fix the integer codes those fields carry.
Imports System.Web
Imports System.Xml.Serialization
Imports TelnoVan

Partial Public Class FunzioniTicket

#Region "Classi"

#Region "Classi TICKET"

    ''' <summary>
    ''' Per-topic defaults. The two Utenze fields are single strings, so any list of users they hold
    ''' is packed and parsed by the code that reads them.
    ''' </summary>
    Public Structure Argomento
        Dim Codice As String
        Dim Descrizione As String
        Dim Colore As Integer
        Dim Icona As Integer
        Dim GGAlert1InizioDefault As Integer
        Dim GGAlert2InizioDefault As Integer
        Dim GGAlert1FineDefault As Integer
        Dim GGAlert2FineDefault As Integer
        Dim DtPrevObbligatorie As Boolean
        Dim IsArgoGlobale As Boolean
        Dim UtenzeGestioneEsclusiva As String
        Dim UtenzeVisualizzaAll As String
        Dim EscludiDaRapp As Boolean
    End Structure

    ''' <summary>
    ''' DescrizioniInLingua is an untyped ArrayList, so element types are not checked by the
    ''' compiler and readers must cast each item. Ordine is a String, so sorting by it is lexical:
    ''' "10" sorts before "2".
    ''' </summary>
    Public Structure Dettaglio
        Dim Chiave As Integer
        Dim ChiaveTicket As Integer
        Dim Ordine As String
        Dim DescrizioniInLingua As ArrayList
        Dim ChiaviAllegati As String
    End Structure

    Public Structure DescrizioneDettaglio
        Dim Chiave As Integer
        Dim ChiaveDettaglio As Integer
        Dim Lingua As String
        Dim Titolo As String
        Dim Descrizione As String
    End Structure

    ''' <summary>
    ''' AllegatoTicket and AllegatoTicketSave have identical fields but are distinct types, so
    ''' converting between them means copying field by field.
    ''' </summary>
    Public Structure AllegatoTicket
        Dim Chiave As Integer
        Dim ChiaveTicket As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    Public Structure AllegatoTicketSave
        Dim Chiave As Integer
        Dim ChiaveTicket As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    Public Structure AccessoAttivita
        Dim KTicket As Integer
        Dim CodUtente As String
        Dim DataUltMod As Date
    End Structure

    ''' <summary>
    ''' Unlike most keys in this file, Chiave and ChiaveTicket are Strings here, while the reference
    ''' keys below are Integers.
    ''' </summary>
    Public Structure AttivitaTicket
        Dim Chiave As String
        Dim ChiaveTicket As String
        Dim Utente As String
        Dim Data As Date
        Dim Nota As String
        Dim Tipo As TipoAttivita
        Dim UtenteAssegnatoOrigine As String
        Dim UtenteAssegnato As String
        Dim GruppoAssegnato As String
        Dim StatoTicketOrigine As StatoPrj
        Dim StatoTicket As StatoPrj
        Dim Avanzamento As Integer
        Dim ChiaveAllegato As Integer
        Dim Esito As Esito
        Dim TipoRiferimento As TipoRiferimentoAttivita
        Dim ChiaveTestataRiferimento As Integer
        Dim ChiaveRigaRiferimento As Integer
        Dim ChiaveAttivitaPadre As Integer
        Dim DittaOrigine As String
        ''' <summary>
        ''' Proprietà che contine la priorità originale dell'attività, valorizzata solo se cambiata (diversa da nothing)
        ''' </summary>
        Dim PrioritaOrigine As Priorita
        ''' <summary>
        ''' Proprietà che contine la priorità dell'attività
        ''' </summary>
        Dim Priorita As Priorita
    End Structure

    ''' <summary>
    ''' Mirrors AttivitaTicket without the two priority fields, so copying an activity into this
    ''' type drops its priority.
    ''' </summary>
    Public Structure AttivitaTicketSave
        Dim Chiave As String
        Dim ChiaveTicket As String 'Chiave del Ticket collegato all'attività
        Dim Utente As String
        Dim Data As Date
        Dim Nota As String
        Dim Tipo As TipoAttivita
        Dim UtenteAssegnatoOrigine As String
        Dim UtenteAssegnato As String
        Dim GruppoAssegnato As String
        Dim StatoTicketOrigine As StatoPrj
        Dim StatoTicket As StatoPrj
        Dim Avanzamento As Integer
        Dim ChiaveAllegato As Integer
        Dim Esito As Esito
        Dim TipoRiferimento As TipoRiferimentoAttivita
        Dim ChiaveTestataRiferimento As Integer
        Dim ChiaveRigaRiferimento As Integer
        Dim ChiaveAttivitaPadre As Integer
        Dim DittaOrigine As String
    End Structure

    ''' <summary>
    ''' For one Ditta, Argomento and Tipo, maps each lifecycle stage to the StatoPrj value that
    ''' represents it.
    ''' </summary>
    Public Structure ConfDefStati
        Dim Ditta As String
        Dim Annullato As Boolean
        Dim Argomento As String
        Dim Tipo As String
        Dim Definizione As StatoPrj
        Dim Nuovo As StatoPrj
        Dim Assegnato As StatoPrj
        Dim Pausa As StatoPrj
        Dim InCorso As StatoPrj
        Dim Chiuso As StatoPrj
        Dim ChiusoEsitoPos As StatoPrj
        Dim ChiusoEsitoNeg As StatoPrj
        Dim Riaperto As StatoPrj
    End Structure

    Public Structure AlertTicket
        Dim Chiave As Integer
        Dim KTicket As Integer
        Dim Tipo As TipoAlert
        Dim NumeroNotifica As Integer
        Dim Data As Date
        Dim Titolo As String
        Dim Descrizione As String
        Dim SendMail As FunzioniPegasoWeb.SendMail
    End Structure

    ''' <summary>
    ''' Pairs a triggering action and origin state with the assignment and new state to apply.
    ''' MaxRipetizioni is an Integer bound on repeats.
    ''' </summary>
    Public Structure AzioneAutomatica
        Dim Chiave As Integer
        Dim Ditta As String
        Dim Annullata As Boolean
        Dim Argomento As String
        Dim Tipo As String
        Dim AzioneOrigine As AutoAzioneOrigineTicket
        Dim StatoOrigine As StatoPrj
        Dim UtenteAssegnato As String
        Dim GruppoAssegnato As String
        Dim UtentiCoinvolti As String
        Dim NuovoStato As StatoPrj
        Dim MaxRipetizioni As Integer
    End Structure


#End Region

#End Region

#Region "Enumerativi"

    ''' <summary>
    ''' Members take implicit values 0, 1 and 2, so reordering them changes any stored codes.
    ''' </summary>
    Public Enum FormatoOre
        OreDecimali
        OreMinuti
        MinutiToali
    End Enum

    Public Enum AssegnazioneApprovazione As Integer
        Normale
        Coinvolti
        CoinvoltiImmissione
    End Enum

    ''' <summary>
    ''' Implicit values run from 0 to 8 in declaration order; inserting a member mid-list shifts
    ''' every later value.
    ''' </summary>
    Public Enum FunzioneImpostazione
        ControlloQualita
        ControlloManutenzione
        AggProgrammaProduz
        PlantBoard
        GestioneTicket
        GestioneAttrezzature
        GestioneCespiti
        Portali
        Andon
    End Enum

    Public Enum AzioneSched As Integer
        Update = 0
        Insert = 1
        Delete = 2
    End Enum

    ''' <summary>
    ''' The aliases share underlying values, so Esito.Nessuno = Esito.NessunEsito is True. ToString
    ''' on such a value may return any of the names that share it. [Nothing] is bracketed because
    ''' Nothing is a keyword. An uninitialised Esito field is 0, which is NessunEsito.
    ''' </summary>
    Public Enum Esito As Integer
        NessunEsito = 0
        Risolto = 1
        NonRisolto = 2
        Errato = 3
        ConPassaggio = 4
        Nessuno = NessunEsito : Normale = NessunEsito : Indefinito = NessunEsito
        Completato = Risolto : Negativo = NonRisolto : Senza = NessunEsito : [Nothing] = NessunEsito
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so an unset field of this type, such as
    ''' AzioneAutomatica.AzioneOrigine, holds 0 and matches no member.
    ''' </summary>
    Public Enum AutoAzioneOrigineTicket As Integer
        Assegnazione = 1
        PresaInCarico = 2
        Chiusura = 3
        Riapertura = 4
        CambioStato = 5
    End Enum

    ''' <summary>
    ''' Nessuna is -1 rather than 0, so an unassigned Categoria holds 0, which reads as Bug, not
    ''' Nessuna.
    ''' </summary>
    Public Enum Categoria As Integer
        Bug = 0
        Approvazione = 1
        Acquisto = 2
        Implementazione = 3
        Help = 4
        Subtask = 5
        Qualita = 6
        Manutenzione = 7
        ToDo = 8
        Procedure = 9
        ApprovazioneAccesso = 10
        ApprovazionePermessi = 11
        ApprovazioneDocumenti = 12
        ApprovazioneAccessoPortale = 13
        ApprovazioneAccessoDashBoard = 14
        Nessuna = -1
    End Enum

#End Region

End Class
