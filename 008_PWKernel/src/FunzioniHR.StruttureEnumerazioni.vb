' Declares the value-type records and enumerations nested in FunzioniHR: badge devices and access
' data, raw and evaluated clock punches, daily recaps, shift templates and teams, leave and
' permission requests, overtime limits, courses, medical visits, CV and employee records. The
' types hold data only and have no methods. Many master-data records open with the same eight
' header fields, Inuse through Ditta. Some records keep calendar days as Integer fields and others
' as Date or DateTime, so moving values between records needs an explicit mapping. Several
' enumerations give alias names to one numeric value.
Imports TelnoVan
Imports PWKernel.Modelli.FunzioniMicrosoft.Calendario
Imports TelnoVan.Extensions

Partial Public Class FunzioniHR

#Region "Strutture"

    ''' <summary>
    ''' Being a Structure, each assignment or list read yields a copy. Changing a field on an
    ''' element read from a List(Of Dispositivo) leaves the stored element unchanged until the copy
    ''' is written back.
    ''' </summary>
    Public Structure Dispositivo
        Public Codice As String
        Public Descrizione As String
        Public IndirizzoIP As String
        Public TipoLettura As TipoLettura
        Public Utente As String
        Public Password As String
        Public StatoDispositivo As FunzioniGestioneAccessiHR.StatoDispositivo
    End Structure

    ''' <summary>
    ''' Each badge is held twice, as Badge1/Badge2 and as a hex form. These are independent strings,
    ''' and this type does nothing to keep the pairs in step.
    ''' </summary>
    Public Structure DatiControlloAccessi
        Public CodDipendente As String
        Public Badge1 As String
        Public Badge2 As String
        Public BadgeHex1 As String
        Public BadgeHex2 As String
        Public Squadra As String
        Public CodiceUUID As String
        Public ResponsabileSede As Boolean
        Public ListaSedi As String
    End Structure

    ''' <summary>
    ''' Holds the same day in two forms, a DataInizio/DataFine DateTime interval and an Integer Data
    ''' with Anno, Mese and Sett. ValiditaMM is Decimal here, while GiustifEcc keeps a field of the
    ''' same name as Integer.
    ''' </summary>
    Public Structure StraordEff
        Public ChiaveEff As Integer
        Public DataInizio As DateTime
        Public DataFine As DateTime
        Public Data As Integer
        Public Dipendente As String
        Public Anno As Integer
        Public Mese As Integer
        Public Sett As Integer
        Public KGiustif As Integer
        Public Giustificativo As String
        Public ValiditaMM As Decimal
        Public TipoGiust As TipoGiust
    End Structure

    ''' <summary>
    ''' Holds one Decimal value per weekday, Lunedi through Domenica, tied to the Giustif code.
    ''' There is no indexer or array, so a caller choosing the value for a date must map the day of
    ''' week to the matching field itself.
    ''' </summary>
    Public Structure MaxStraord
        Public Giustif As String
        Public Lunedi As Decimal
        Public Martedi As Decimal
        Public Mercoledi As Decimal
        Public Giovedi As Decimal
        Public Venerdi As Decimal
        Public Sabato As Decimal
        Public Domenica As Decimal
    End Structure

    ''' <summary>
    ''' Each end of the interval carries its own TipoOrario tag, so DataInizio can be Teorico while
    ''' DataFine is Effettivo. Ore is stored on its own and is not derived from the two dates by
    ''' this type.
    ''' </summary>
    Public Structure TimbrEff
        Public Chiave As Integer
        Public Dipendente As String
        Public Data As Integer
        Public DataInizio As Date
        Public TipoDataInizio As TipoOrario
        Public DataFine As Date
        Public TipoDataFine As TipoOrario
        Public Ore As Double
        Public Risultato As RisultatoPresenza
        Public CodTurno As String
        Public KGiustif As Integer
        Public Alert As Boolean
        Public UsaXCalcolo As Boolean
        Public Osservazioni As String
        Public TipoToll As TipoTolleranza
        Public TipoSforo As TipoSforo
    End Structure

    ''' <summary>
    ''' Keeps two separate timestamps, DataOra and DataOraTimbr. It records the punch origin in
    ''' Manuale as an OrigineTimbratura value, whereas TimbraturaNoDip uses a Boolean under the same
    ''' field name.
    ''' </summary>
    Public Structure Timbratura
        Public Chiave As Integer
        Public Dipendente As String
        Public DataOra As DateTime
        Public DataOraTimbr As DateTime
        Public TipoTimbr As TipoTimbratura
        Public Manuale As OrigineTimbratura
        Public Badge As String
        Public Osservazioni As String
        Public GiornoLav As Integer
    End Structure

    Public Structure TimbraturaNoDip
        Public Chiave As Integer
        Public DataOra As DateTime
        Public DataOraTimbr As DateTime
        Public TipoTimbr As TipoTimbratura
        ''' <summary>
        ''' Unlike Timbratura.Manuale, this is a Boolean. Copying into a Timbratura therefore needs
        ''' an explicit choice of OrigineTimbratura, because True converts numerically to -1 and no
        ''' member of that enum holds -1.
        ''' </summary>
        Public Manuale As Boolean
        Public Badge As String
        Public Osservazioni As String
    End Structure

    ''' <summary>
    ''' Closed defaults to Aperto (0), so a freshly declared StatoMese reads as an open month until
    ''' Closed is set.
    ''' </summary>
    Public Structure StatoMese
        Public PWUtente As String
        Public PWData As Date
        Public Anno As Integer
        Public Mese As Integer
        Public Closed As Closed
    End Structure

    ''' <summary>
    ''' Holds the four daily punch times, each paired with a Boolean warning flag, plus an ErrTimbr
    ''' classification and OreAlert. An unset Date field holds Date.MinValue, not Nothing, so a
    ''' caller must test for that value to tell a missing time from a real one.
    ''' </summary>
    Public Structure OrariGiorno
        Public Dipendente As String
        Public Anno As Integer
        Public Mese As Integer
        Public Sett As Integer
        Public Data As Integer
        Public Entrata As Date
        Public AvvisoEntrata As Boolean
        Public InizioPausa As Date
        Public AvvisoInizioPausa As Boolean
        Public FinePausa As Date
        Public AvvisoFinePausa As Boolean
        Public Uscita As Date
        Public AvvisoUscita As Boolean
        Public ErrTimbr As ErrTimbr
        Public Alert As Boolean
        Public Osservazioni As String
        Public OreAlert As Decimal
    End Structure

    ''' <summary>
    ''' Holds one shift code per weekday for a team. Alternanza is a plain Integer rather than a
    ''' TipoAlternanza, so values outside 0 to 2 are accepted by this type.
    ''' </summary>
    Public Structure TemplateCalendarioSQUAD
        Public Squadra As String
        Public Alternanza As Integer
        Public TurnoLun As String
        Public TurnoMar As String
        Public TurnoMer As String
        Public TurnoGio As String
        Public TurnoVen As String
        Public TurnoSab As String
        Public TurnoDom As String
    End Structure

    ''' <summary>
    ''' Identifies a day by Anno plus an Integer Giorno. It can name a Squadra, a Dipendente or
    ''' both, each as a free string.
    ''' </summary>
    Public Structure CalendarioTurni
        Public Anno As Integer
        Public Giorno As Integer
        Public CodiceTurno As String
        Public Squadra As String
        Public Dipendente As String
    End Structure

    ''' <summary>
    ''' TipoCalcolo defaults to Turno (0). OreMaxGG and LimiteHHStr are Integers, so fractional hour
    ''' limits cannot be stored here. GiustLimiteStr holds a justification code as a string.
    ''' </summary>
    Public Structure Squadra
        Public Codice As String
        Public Descrizione As String
        Public CompilaConTurno As Boolean
        Public CompilaDirigenza As Boolean
        Public TipoCalcolo As TipoCalcOre
        Public OreMaxGG As Integer
        Public LimiteHHStr As Integer
        Public GiustLimiteStr As String
        Public AllineaConAssStr As Boolean
    End Structure

    ''' <summary>
    ''' Describes one justification code. TipoGiust defaults to Altro and TipoValore to Minuti, both
    ''' value 0, so an uninitialised record reads as type Altro measured in Minuti.
    ''' </summary>
    Public Structure AnagraficaGiustif
        Public Codice As String
        Public Descrizione As String
        Public AutoFest As Boolean
        Public AutoFerie As Boolean
        Public AutoStraord As Boolean
        Public TipoGiust As TipoGiust
        Public Arrotondamento As Integer
        ''' <summary>
        ''' The brackets are required because Alias is a reserved word in Visual Basic.
        ''' </summary>
        Public [Alias] As String
        Public TipoValore As TipoValore
        Public StornaDaOreLav As Boolean
        Public RichiestaApprovazione As Boolean
        Public GiorniSenzaTurno As Boolean
        Public UsoInterno As Boolean
        Public TotalizzaInRecapPresenze As Boolean
        Public DispEventoMS As DisponibilitaEvento
        Public SegnoReportOreLav As String
    End Structure

    ''' <summary>
    ''' All hour totals are Double, so sums over many entries can carry binary rounding error.
    ''' ListaGiustif packs its content into a single string whose format this type does not fix.
    ''' </summary>
    Public Structure TimbrRecap
        Public Dipendente As String
        Public Anno As Integer
        Public Mese As Integer
        Public Sett As Integer
        Public Data As Integer
        Public OreTeoriche As Double
        Public OreEffettive As Double
        Public OreSaldo As Double
        Public ListaGiustif As String
        Public Alert As Boolean
        Public Osservazioni As String
        Public OreStraord As Double
        Public OreAssenza As Double
        Public OreGiustStraord As Double
        Public OreGiustAssenza As Double
        Public OreXAnomalia As Double
        Public NotaRicalcolo As String
    End Structure

    ''' <summary>
    ''' The request span is held as Integer days, while each RigaFerie holds full Date bounds.
    ''' Applicazione defaults to Aziendale (0).
    ''' </summary>
    Public Structure RichiestaFerie
        Public Chiave As Integer
        Public Dipendente As String
        Public Squadra As String
        Public DataInizio As Integer
        Public DataFine As Integer
        Public Descrizione As String
        Public Applicazione As ApplicazioneFerie
        Public Approvazione As Approvazione
        Public Giustificativo As String
    End Structure

    ''' <summary>
    ''' ChiaveRich is a key separate from Chiave, so several rows can share one ChiaveRich value.
    ''' Applicazione defaults to Aziendale, as in RichiestaFerie.
    ''' </summary>
    Public Structure RigaFerie
        Public Chiave As Integer
        Public ChiaveRich As Integer
        Public Dipendente As String
        Public Squadra As String
        Public DataOraInizio As Date
        Public DataOraFine As Date
        Public Applicazione As ApplicazioneFerie
        Public KGiustif As Integer
    End Structure

    ''' <summary>
    ''' ValiditaMM is an Integer, so assigning it from the Decimal StraordEff.ValiditaMM rounds
    ''' under Visual Basic conversion rules. For example, 12.5 becomes 12 and 13.5 becomes 14,
    ''' because halves round to the even neighbour.
    ''' </summary>
    Public Structure GiustifEcc
        Public Chiave As Integer
        Public KGiustif As Integer
        Public Dipendente As String
        Public Data As Integer
        Public CodGiustif As String
        Public ValiditaMM As Integer
    End Structure

    ''' <summary>
    ''' Opens with the header block shared by many master-data records below: Inuse, UserInuse,
    ''' PrgInuse, PWData, PWUtente, PWProgramma, Stato and Ditta. The structure itself neither sets
    ''' nor checks any of them.
    ''' </summary>
    Public Structure EnteErogatore
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public RagioneSociale As String
        Public PartitaIVA As String
        Public Nome As String
        Public Cognome As String
        Public Telefono As String
        Public Mail As String
        Public Note As String
    End Structure

    ''' <summary>
    ''' Identified by a string Codice, whose type matches CorsoDipendente.ModalitaErogazione.
    ''' EnteErogatore, by contrast, is keyed by an Integer Chiave.
    ''' </summary>
    Public Structure ModalitaErogazione
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Codice As String
        Public Descrizione As String
    End Structure

    Public Structure FinanziamentoCorso
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Codice As String
        Public Descrizione As String
    End Structure

    ''' <summary>
    ''' Keyed by an Integer Chiave, the same type as AnagraficaCorso.Categoria. Icona is a plain
    ''' Integer.
    ''' </summary>
    Public Structure CategoriaCorso
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public Descrizione As String
        Public Icona As Integer
    End Structure

    ''' <summary>
    ''' OraInizio and OraFine are TimeSpan times of day with no date. A band such as 22:00 to 06:00
    ''' therefore has OraFine smaller than OraInizio, and this type does not order the two.
    ''' </summary>
    Public Structure MaggiorazioneSquadra
        Public Chiave As Integer
        Public CodiceSquadra As String
        Public OraInizio As TimeSpan
        Public OraFine As TimeSpan
        Public Giustificativo As String
    End Structure

    ''' <summary>
    ''' CostoOrario is Decimal, which keeps an hourly cost exact in base 10, unlike the Double hour
    ''' totals in TimbrRecap.
    ''' </summary>
    Public Structure SquadraCosti
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Codice As String
        Public Descrizione As String
        Public CostoOrario As Decimal
    End Structure

    ''' <summary>
    ''' Dates such as DataNascita, DataLaurea and DataFineRapporto are Integer fields, so an unset
    ''' one is 0 rather than a Date. Both approval fields use PermessoApprovazione and default to No
    ''' (0).
    ''' </summary>
    Public Structure DatiHrDipendente
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Codice As String
        Public Tipo As String
        Public Nome As String
        Public Cognome As String
        Public Sesso As String
        Public Cittadinanza As String
        Public DataNascita As Integer
        Public LocNascita As String
        Public ProvNascita As String
        Public NazNascita As String
        Public LocalitaRes As String
        Public CAPRes As String
        Public ViaRes As String
        Public CivicoRes As String
        Public ProvinciaRes As String
        Public NazioneRes As String
        Public Telefono As String
        Public Cellulare As String
        Public Email As String
        Public TelefonoAziendale As String
        Public EmailAziendale As String
        Public StudiUniversitari As String
        Public AreaStudiUniversitari As String
        Public DataLaurea As Integer
        Public VotoLaurea As String
        Public StudiSuperiori As String
        Public IndirizzoStudiSuperiori As String
        Public DataFineStudi As Integer
        Public VotoFineStudi As String
        Public ValAreaLinguaggio As Integer
        Public ValAreaComunicazione As Integer
        Public ValAreaEmotiva As Integer
        Public ValAreaRealizzativa As Integer
        Public ValAreaElemEsterni As Integer
        Public ValCompetPers As Integer
        Public ValComp As Integer
        Public Opinioni As String
        Public Esito As Esito
        Public DataCreazione As Integer
        Public USerCreazione As String
        Public ElementoOrigine As String
        Public DataInserimentoAzienda As Integer
        Public RuoloAziendale As String
        Public DataFineRapporto As Integer
        Public Universita As String
        Public ProvenienzaCandidato As String
        Public DataAlert As Integer
        Public MessaggioAlert As String
        Public CodiceFiscale As String
        Public Matricola As String
        Public PosInail As String
        Public RepartoProd As String
        Public Responsabile As String
        Public ApprovazionePermessi As PermessoApprovazione
        Public ApprovazioneStraordinari As PermessoApprovazione
        Public ContoNotaSpesa As String
        Public ContoCartaCredito As String
        Public ContoCassa As String
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public SquadraCosti As String
        Public CostoOrario As Decimal
        Public Qualifica As String
        Public Livello As String
        Public ContrattoApplicato As String
        Public TipoContratto As TipoContratto
        Public TipoOrarioContratto As TipoOrarioContratto
        Public PercPartTime As Integer
        ''' <summary>
        ''' RAL and CostoOrario are Decimal, while PercPartTime is an Integer, so a part-time
        ''' percentage holds whole numbers only.
        ''' </summary>
        Public RAL As Decimal
        Public Benefit As String
        Public RepartiAbilitati As String
        Public Sede As String
        Public ImpiantoDefault As String
        Public LivelloCoinvolgimentoRichieste As Integer
        Public DipendentiSempreCoinvolti As String
    End Structure

    ''' <summary>
    ''' Keyed by CodiceDipendente, a string of the same type as DatiHrDipendente.Codice.
    ''' </summary>
    Public Structure CoordinateBancarieDipendente
        Public CodiceDipendente As String
        Public Iban As String
        Public Banca As String
    End Structure

    Public Structure OggettoListaAvvisi
        Public ChiaveAvv As Integer
        Public ChiaveOfferta As Integer
        Public Data As Integer
    End Structure

    Public Structure ContattoEmergenza
        Public Chiave As Integer
        Public Codice As String
        Public Nome As String
        Public Cognome As String
        Public Telefono As String
        Public Cellulare As String
    End Structure

    ''' <summary>
    ''' StatoApprovazione defaults to Nessuno (0), which is distinct from InAttesa (1).
    ''' DataApprovazione reads as Date.MinValue until set, while DataRichiesta is an Integer.
    ''' </summary>
    Public Structure RichiestaPermesso
        Public Chiave As Integer
        Public Dipendente As String
        Public DataRichiesta As Integer
        Public CodGiustif As String
        Public DataInizio As Date
        Public DataFine As Date
        Public Nota As String
        Public Responsabile As String
        Public StatoApprovazione As Approvazione
        Public DataApprovazione As Date
        Public UserApprovazione As String
        Public ChiaveTicket As Integer
        Public GiornataIntera As Boolean
    End Structure

    ''' <summary>
    ''' List and OreTotalizzateRecap are reference types that start as Nothing and must be created
    ''' before use. Copying the structure copies only the references, so two copies share one list
    ''' and one dictionary.
    ''' </summary>
    Public Structure TimbrRecapAggregato
        Public CodDipendente As String
        Public Anno As Integer
        Public Mese As Integer
        Public Sett As Integer
        Public List As List(Of TimbrRecap)
        Public OreTotalizzateRecap As Dictionary(Of String, Double)
    End Structure

    ''' <summary>
    ''' Completato defaults to NonCompletato (0), not NonSpecificato, so a zeroed record reads as an
    ''' uncompleted course. EnteErogatore is an Integer and the two Modalita fields are strings,
    ''' matching the key types of those master records.
    ''' </summary>
    Public Structure CorsoDipendente
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public CodiceDipendente As String
        Public ChiaveAnagrafica As Integer
        Public OggettoCorso As String
        Public DataInizio As Integer
        Public DataFine As Integer
        Public EnteErogatore As Integer
        Public ModalitaErogazione As String
        Public ModalitaFinanziamento As String
        Public DurataTotale As Decimal
        Public TotaleOreEffettive As Decimal
        Public Completato As CompletamentoCorso
        Public PeriodoValidita As Integer
        ''' <summary>
        ''' PeriodoValidita is paired with a TipoPeriodo. With the default TipoPeriodo.Nessuno (0),
        ''' no period kind is set, whatever number PeriodoValidita holds.
        ''' </summary>
        Public TipoPeriodoValidita As TipoPeriodo
        Public DataScadenza As Integer
        Public Esito As String
        Public ValutazioneCorso As String
        Public ValutazioneEnte As String
        Public CorsoIniziale As Integer
        Public Note As String
        Public ChiaveAttestato As Integer
    End Structure

    ''' <summary>
    ''' Tipologia and ModalitaGestione use enums with no member valued 0. A default-initialised
    ''' record therefore holds 0 in both, which matches no named member.
    ''' </summary>
    Public Structure AnagraficaCorso
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public Oggetto As String
        Public Tipologia As TipologiaCorso
        Public Categoria As Integer
        Public DurataTotale As Decimal
        Public PeriodoValidita As Integer
        Public TipoPeriodoValidita As TipoPeriodo
        Public ValutazioneCorsoAzienda As String
        Public CorsoIniziale As Integer
        Public Note As String
        ''' <summary>
        ''' PrimaScadenzaAssunzione pairs with its own TipoPeriodo, separate from PeriodoValidita
        ''' and TipoPeriodoValidita, so the two periods can use different kinds.
        ''' </summary>
        Public PrimaScadenzaAssunzione As Integer
        Public TipoPrimaScadenzaAssunzione As TipoPeriodo
        Public ModalitaGestione As ModalitaGestioneCorso
        Public CategorieMansioni As String
    End Structure

    ''' <summary>
    ''' Inizio and Fine are Decimal rather than Date or TimeSpan, and Data is an Integer day.
    ''' Presente defaults to NonSpecificato (0), while NonInserito is -1.
    ''' </summary>
    Public Structure SchedulazioneCorso
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public ChiaveSessione As Integer
        Public ChiaveSchedulazione As Integer
        Public ChiaveCorso As Integer
        Public Data As Integer
        Public Inizio As Decimal
        Public Fine As Decimal
        Public ChiaveRischedulazione As Integer
        Public Presente As PresenzaCorso
        Public UtenteCertificazione As String
        Public DataCertificazione As Date
    End Structure

    ''' <summary>
    ''' TipoAvviso uses TipoAvvisoCorso, whose members are 1 and 2. An unset record therefore holds
    ''' 0, which is neither Pre nor Post.
    ''' </summary>
    Public Structure AvvisoAnagraficaCorso
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public ChiaveAnagrafica As Integer
        Public TipoAvviso As TipoAvvisoCorso
        Public AvvisoDecorrenza As Boolean
        Public Periodo As Integer
        Public TipoPeriodo As TipoPeriodo
        Public Messaggio As String
    End Structure

    ''' <summary>
    ''' Same layout as AvvisoAnagraficaCorso minus AvvisoDecorrenza, and it reuses TipoAvvisoCorso
    ''' for its warning type.
    ''' </summary>
    Public Structure AvvisoAnagraficaVisita
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public ChiaveAnagrafica As Integer
        Public TipoAvviso As TipoAvvisoCorso
        Public Periodo As Integer
        Public TipoPeriodo As TipoPeriodo
        Public Messaggio As String
    End Structure

    ''' <summary>
    ''' Mirrors AvvisoVisitaMedica field for field, except that ChiaveCorso takes the place of
    ''' ChiaveVisita. Both carry a ChiaveAvvisoDefault Integer next to their own Chiave.
    ''' </summary>
    Public Structure AvvisoCorsoDipendente
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public ChiaveCorso As Integer
        Public TipoAvviso As TipoAvvisoCorso
        Public Periodo As Integer
        Public TipoPeriodo As TipoPeriodo
        Public Messaggio As String
        Public ChiaveAvvisoDefault As Integer
    End Structure

    Public Structure AvvisoVisitaMedica
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public ChiaveVisita As Integer
        Public TipoAvviso As TipoAvvisoCorso
        Public Periodo As Integer
        Public TipoPeriodo As TipoPeriodo
        Public Messaggio As String
        Public ChiaveAvvisoDefault As Integer
    End Structure

    Public Structure CategoriaMansione
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Codice As String
        Public Descrizione As String
    End Structure

    ''' <summary>
    ''' Categoria is a string of the same type as CategoriaMansione.Codice. DescrizioneEstesa
    ''' appears again in MansioneDipendente as a separate copy per employee.
    ''' </summary>
    Public Structure AnagraficaMansione
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Codice As String
        Public Descrizione As String
        Public DescrizioneEstesa As String
        Public Categoria As String
    End Structure

    Public Structure MansioneDipendente
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public CodiceDipendente As String
        Public CodiceMansione As String
        Public DescrizioneEstesa As String
    End Structure

    ''' <summary>
    ''' DataColloquio and Valutazione are Integers, while Elemento and Tipo are free strings.
    ''' </summary>
    Public Structure ColloquioHR
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public Elemento As String
        Public Tipo As String
        Public DataColloquio As Integer
        Public Valutazione As Integer
        Public Opinione As String
    End Structure

    ''' <summary>
    ''' Automunito defaults to False. KDocCV is an Integer, and the Codice field has the same string
    ''' type as EsperienzaLavorativa.CodiceCV and EsperienzaUniversitaria.CodiceCV.
    ''' </summary>
    Public Structure DatiCVDipendente
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Codice As String
        Public Tipo As String
        Public Patente As String
        Public Automunito As Boolean
        Public Lingue As String
        Public TitoloStudio As String
        Public StudiEffettuati As String
        Public AltreEsperienzeLavorative As String
        Public CapacitaRelazionali As String
        Public CapacitaOrganizzative As String
        Public CapacitaLavorative As String
        Public Hobby As String
        Public KDocCV As Integer
    End Structure

    Public Structure Medico
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public Nome As String
        Public Cognome As String
        Public Telefono As String
        Public Mail As String
        Public Note As String
    End Structure

    ''' <summary>
    ''' Medico holds an Integer, the same type as the Chiave field of the Medico structure above.
    ''' TipoPeriodoValidita defaults to Nessuno.
    ''' </summary>
    Public Structure AnagraficaVisitaMedica
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public Oggetto As String
        Public Medico As Integer
        Public PeriodoValidita As Integer
        Public TipoPeriodoValidita As TipoPeriodo
        Public Note As String
    End Structure

    ''' <summary>
    ''' Start and end dates are Integer fields, and CodiceCV is a string that matches the type of
    ''' DatiCVDipendente.Codice.
    ''' </summary>
    Public Structure EsperienzaLavorativa
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public CodiceCV As String
        Public AziendaEspLavorativa As String
        Public Descrizione As String
        Public DataInizioEspLavorativa As Integer
        Public DataFineEspLavorativa As Integer
    End Structure

    Public Structure EsperienzaUniversitaria
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public PWData As Date
        Public PWUtente As String
        Public PWProgramma As String
        Public Stato As String
        Public Ditta As String
        Public Chiave As Integer
        Public CodiceCV As String
        Public EnteEspUniversitaria As String
        Public Descrizione As String
        Public DataInizioEspUniversitaria As Integer
        Public DataFineEspUniversitaria As Integer
    End Structure

    ''' <summary>
    ''' Categoria defaults to Allegato (0), because Nessuno is -1. A zeroed record is therefore
    ''' already categorised as Allegato.
    ''' </summary>
    Public Structure Allegato
        Public Chiave As Integer
        Public CodiceDipendente As String
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String
        Public Categoria As CategoriaAllegato
        Public Note As String
    End Structure

    ''' <summary>
    ''' Holds a full Integer Data alongside separate Giorno and Mese Integers. Tipo defaults to
    ''' Nessuno (0).
    ''' </summary>
    Public Structure FestivitaTurni
        Public Chiave As Integer
        Public Tipo As TipoFestivita
        Public Data As Integer
        Public Giorno As Integer
        Public Mese As Integer
        Public Descrizione As String
        Public CodGiustAlt As String
    End Structure

    ''' <summary>
    ''' Tipo and TipoTimbr use matching signed values, Entrata 1 and Uscita -1. So
    ''' CType(TipoTimbratura.Uscita, TipoCalcPres) gives TipoCalcPres.Uscita, and
    ''' TipoTimbratura.Nessuno (0) maps to TipoCalcPres.Turno.
    ''' </summary>
    Public Structure CalcoloPresenza
        Public Orario As DateTime
        Public Tipo As TipoCalcPres
        Public TipoTurno As TipoTurno
        Public Giustificativo As Giustificativo
        Public KTimbr As Integer
        Public TipoTimbr As TipoTimbratura
    End Structure

    Public Structure CalcoloRisPresenza
        Public Inizio As DateTime
        Public InizioTrim As DateTime
        Public TipoInizio As TipoOrario
        Public Fine As DateTime
        Public FineTrim As DateTime
        Public TipoFine As TipoOrario
        Public SommaOreTrim As Boolean
        Public Risultato As RisultatoPresenza
        Public CodTurno As String
        Public UsaXCalcolo As Boolean
        Public Osservazioni As String
        Public CodGiustif As String
        Public KTimbrInizio As Integer
        Public KTimbrFine As Integer
        Public TipoCalcI As TipoCalcPres
        Public TipoTurnoI As TipoTurno
        Public TipoTimbrI As TipoTimbratura
        Public TipoCalcF As TipoCalcPres
        Public TipoTurnoF As TipoTurno
        Public TipoTimbrF As TipoTimbratura
        Public Origine As OriRisPres
        Public TipoToll As TipoTolleranza
        Public TipoSf As TipoSforo
        Public SpanCollegati As Boolean
        Public AbbuonoRegArr As Boolean
        Public AvvisoTollernza As Boolean
        Public Approvato As Approvazione
    End Structure

    ''' <summary>
    ''' Ties an Integer ValoreMax to CodGiustif and names a second code, CodGiustifSforo. This type
    ''' does not state the unit of ValoreMax.
    ''' </summary>
    Public Structure ConfigRegArr
        Public CodGiustif As String
        Public ValoreMax As Integer
        Public CodGiustifSforo As String
    End Structure

    ''' <summary>
    ''' Private, so only code inside FunzioniHR can use it. Unlike MaggiorazioneSquadra, it carries
    ''' full DateTime bounds and refers to a band through the Integer KMagg.
    ''' </summary>
    Private Structure ApplicazioneMagg
        Public InizioAppl As DateTime
        Public FineAppl As DateTime
        Public KMagg As Integer
        Public Giustif As String
    End Structure

    ''' <summary>
    ''' Private record that pairs old and new values of a justification and carries three
    ''' independent Boolean flags. Validity is a String here, against Decimal in StraordEff and
    ''' Integer in GiustifEcc.
    ''' </summary>
    Private Structure InfoAggiornaGiustificativo
        Public Chiave As Integer
        Public Inserisci As Boolean
        Public Modifica As Boolean
        Public Elimina As Boolean
        Public OldDataInizio As DateTime
        Public OldDataFine As DateTime
        Public OldGiustificativo As String
        Public OldValidita As String
        Public NewDataInizio As DateTime
        Public NewDataFine As DateTime
        Public NewGiustificativo As String
        Public NewValidita As String
    End Structure

#End Region

#Region "Enumerati"

    Public Enum ApplicazioneFerie
        Aziendale
        Squadra
        Dipendente
    End Enum

    Public Enum TipoEntita
        Dipendenti
        Ospiti
    End Enum

    Public Enum TipoOrarioRegola
        Turno
        Timbratura
    End Enum

    ''' <summary>
    ''' Implicit values 0, 1 and 2 in declared order, so Minuti is what an unset field holds.
    ''' </summary>
    Public Enum TipoValore
        Minuti
        Ore
        Numero
    End Enum

    Public Enum TipoOrario
        Teorico
        Effettivo
    End Enum

    Public Enum OriRisPres
        ListaOrari
        RegolaArr
        RicStraord
        RicCartell
    End Enum

    ''' <summary>
    ''' Nessuno is declared equal to TurnoPausa, so both are 0 and no comparison can tell them
    ''' apart. Enum.ToString on 0 may return either name.
    ''' </summary>
    Public Enum TipoUsoRegola
        TurnoPausa
        SoloTurno
        SoloPausa
        NoTurno
        Nessuno = TurnoPausa
    End Enum

    Public Enum TipoCalcOre
        Turno
        Ore
    End Enum

    ''' <summary>
    ''' Implicit values run 0 to 5, from Nessuno to Sforo, and Nessuno is the default.
    ''' </summary>
    Public Enum RisultatoPresenza
        Nessuno
        Turno
        TurnoPausa
        Presenza
        PresenzaPausa
        Sforo
    End Enum

    Public Enum TipoSforo
        Nessuno
        Assenza
        Straordinario
        MancaTimbr
    End Enum

    ''' <summary>
    ''' Ordinario aliases Nessuno at 0. Ingresso through FinePausa take 1 to 4.
    ''' </summary>
    Public Enum TipoTurno
        Nessuno
        Ingresso
        Uscita
        InizioPausa
        FinePausa
        Ordinario = Nessuno
    End Enum

    ''' <summary>
    ''' Signed values let Entrata and Uscita line up numerically with TipoTimbratura. Turno takes 0,
    ''' the value TipoTimbratura calls Nessuno.
    ''' </summary>
    Public Enum TipoCalcPres
        Turno = 0
        Entrata = 1
        Uscita = -1
    End Enum

    ''' <summary>
    ''' Declared order differs from numeric order, so an unset field holds Nessuno (0) even though
    ''' Entrata is listed first.
    ''' </summary>
    Public Enum TipoTimbratura
        Entrata = 1
        Nessuno = 0
        Uscita = -1
    End Enum

    Public Enum ErrTimbr
        Nessuno = 0
        Dispari = 1
        TipiUguali = 2
        NoTimbr = 3
    End Enum

    ''' <summary>
    ''' NoAlternanza aliases Nessuno, so both names are 0.
    ''' </summary>
    Public Enum TipoAlternanza
        Nessuno = 0
        Settimanale = 1
        Mensile = 2
        NoAlternanza = Nessuno
    End Enum

    ''' <summary>
    ''' Implicit values 0 to 3, so an unset origin reads as Timbratore.
    ''' </summary>
    Public Enum OrigineTimbratura
        Timbratore
        Manuale
        Allineamento
        AllineamentoTimbratore
    End Enum

    Public Enum TipoArrotondamento
        Nessuno
        Anticipo
        Ritardo
    End Enum

    ''' <summary>
    ''' Base values are Nessuno 0, InAttesa 1, Rilasciata 2, NonApprovata 3 and Approvata 4. The
    ''' aliases reuse them: Richiesto and Rilasciato are 1, Inviato and Requested are 2, Rifiutato
    ''' and Rejected are 3, Approvato and Approved are 4.
    ''' </summary>
    Public Enum Approvazione
        Nessuno
        InAttesa
        Rilasciata
        NonApprovata
        Approvata
        Richiesto = InAttesa : Inviato = Rilasciata : Rilasciato = InAttesa : Approvato = Approvata : Rifiutato = NonApprovata
        Requested = Rilasciata : Approved = Approvata : Rejected = NonApprovata
    End Enum

    Public Enum TipoPeriodo
        Nessuno = 0
        Giorni = 1
        Settimane = 2
        Mesi = 3
        Anni = 4
    End Enum

    ''' <summary>
    ''' Numeric order differs from declared order: Riservato (-3), Aperti (-2) and NonSpecificato
    ''' (-1) sit below zero. The default 0 is NonCompletato.
    ''' </summary>
    Public Enum CompletamentoCorso
        Aperti = -2
        NonSpecificato = -1
        NonCompletato = 0
        Completato = 1
        InCorso = 2
        Fallito = 3
        Riservato = -3
    End Enum

    ''' <summary>
    ''' NonInserito is -1, so the default 0 is NonSpecificato rather than NonInserito.
    ''' </summary>
    Public Enum PresenzaCorso
        NonInserito = -1
        NonSpecificato = 0
        Presente = 1
        NonPresente = 2
    End Enum

    Public Enum Esito
        No
        StandBy
        Positivo
    End Enum

    Public Enum TipoLettura
        Nessuna = 0
        FTP = 1
    End Enum

    ''' <summary>
    ''' Nessuno and None both alias [No], so all three are 0 and are the default. Approva is 1 and
    ''' SecondaApprovazione is 2.
    ''' </summary>
    Public Enum PermessoApprovazione
        [No] = 0
        Approva = 1
        SecondaApprovazione = 2
        Nessuno = [No]
        None = [No]
    End Enum

    Public Enum TipoContratto
        Nessuno = 0
        TempoIndeterminato = 1
        TempoDeterminato = 2
    End Enum

    Public Enum TipoOrarioContratto
        Nessuno = 0
        FullTime = 1
        PartTimeVerticale = 2
        PartTimeOrizzontale = 3
        PartTimeMisto = 4
    End Enum

    Public Enum RichiediApprovazione
        Nessuno = 0
        Richiesta = 1
        Approvato = 2
    End Enum

    ''' <summary>
    ''' Alert_Ore is 0 and therefore the default, while No is 3.
    ''' </summary>
    Public Enum ControlloAlert
        Alert_Ore = 0
        SoloAlert = 1
        SoloOre = 2
        No = 3
    End Enum

    Public Enum ModalitaReportOreRilevate
        Settimanale = 0
        Mensile = 1
    End Enum

    ''' <summary>
    ''' Tutto is -1, so the default 0 is Tolleranza.
    ''' </summary>
    Public Enum TipoConfigurazioneReportOreLav
        Tutto = -1
        Tolleranza = 0
        Scaglioni = 1
    End Enum

    ''' <summary>
    ''' Giustificativi aliases Assenze, so both are 2, and Altro (0) is the default.
    ''' </summary>
    Public Enum TipoGiust
        Altro
        Straordinari
        Assenze
        Giustificativi = Assenze
    End Enum

    Public Enum Closed
        Aperto
        Chiuso
    End Enum

    Public Enum OriAllineamento
        Nessuno
        Toolbar
        Riga
    End Enum

    Public Enum TipoFestivita
        Nessuno
        Ferie
        Annuale
        Variabile
    End Enum

    ''' <summary>
    ''' Implicit values 0 to 8 from Nessuno to OutAftPause. NessunaTolleranza aliases 0.
    ''' </summary>
    Public Enum TipoTolleranza
        Nessuno
        InBef
        InAft
        OutBef
        OutAft
        InBefPause
        InAftPause
        OutBefPause
        OutAftPause
        NessunaTolleranza = Nessuno
    End Enum

    ''' <summary>
    ''' Timbrature through RichiestePermessi take 0 to 8 implicitly, then explicit values resume at
    ''' 10. No member holds 9, and the default 0 is Timbrature, since Nessuno is -1.
    ''' </summary>
    Public Enum OrigineGiustif
        Nessuno = -1
        Timbrature = 0
        Ferie
        Festivita
        RegoleArr
        RicalcoloCartellino
        Calendario
        Maggiorazione
        ConfigRegoleArr
        RichiestePermessi
        Assenze = 10
        CartellinoNormale = 11
        PartiMancanti = 12
        SospesoCumulativo = 13
        FerieNelMese = 14
        ResidoInizialeFerie = 15
        ResidoInizialeRol = 16
    End Enum

    ''' <summary>
    ''' This enum and the two that follow start at 1, so 0 is a value that no member names.
    ''' </summary>
    Public Enum TipoAvvisoCorso
        Pre = 1
        Post = 2
    End Enum

    Public Enum ModalitaGestioneCorso
        Corso = 1
        Visita = 2
        Prescrizione = 3
    End Enum

    Public Enum TipologiaCorso
        Obbligatorio = 1
        Opzionale = 2
    End Enum

    Public Enum PeriodoAll
        Nessuno = 0
        Mese = 1
        Settimana = 2
        Range = 3
    End Enum

    ''' <summary>
    ''' Nessuno is -1, so Allegato follows implicitly as 0 and Prescrizione as 1.
    ''' </summary>
    Public Enum CategoriaAllegato
        Nessuno = -1
        Allegato
        Prescrizione
    End Enum

#End Region

End Class
