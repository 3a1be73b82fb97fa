Imports System.Collections.Generic
Imports System.Linq
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniTicket

    Partial Public Structure TicketSave : Implements ITicket

#Region "PROPRIETA'"

        Public Property TipoAvanzamento As FunzioniTicket.TipoAvanzamento Implements ITicket.TipoAvanzamento
        Public Property ConteggioOreManuale As Boolean Implements ITicket.ConteggioOreManuale
        Public Property Condiviso As Boolean
        Public Property UtentiCondivisi As String
        Public Property DescrizioneModello As String

        Public Property ChiaveTicketPerSottoTask As Integer

#End Region

#Region "PROPRIETA' FUNZIONALI"

        Public ReadOnly Property ISModello As Boolean Implements ITicket.ISModello
            Get
                ' This structure always reports itself as a template, whatever its contents.
                Return True
            End Get
        End Property

        Public ReadOnly Property IsAnnullato As Boolean Implements ITicket.IsAnnullato
            Get
                ' A missing Stato counts as not cancelled. Only "A", in either case, marks the
                ' ticket as cancelled.
                Return If(Stato, "").ToUpper = "A"
            End Get
        End Property
#End Region

    End Structure
    '''<summary>Rappresenta un parametro aggiuntivo generico di un Ticket</summary>
    Public Structure ParametroAggiuntivoTicketSave
        ''' <summary>Nome univoco del parametro all'interno del ticket</summary>
        Public Nome As String

        Public Annullato As Boolean
        ''' <summary>Ordine lineare del parametro tra i parametri che non devono essere nascosti (gli altri sono già intuitivi per l'utente)</summary>
        Public Ordine As Integer
        ''' <summary>Chiave del parametro sul database</summary>
        Public Chiave As Integer
        ''' <summary>Chiave del modello che ha generato il paramentro. Zero se è un parametro inserito direttamente nel ticket.</summary>
        Public ChiaveModello As Integer
        ''' <summary>Codice della configurazione</summary>
        Public CodiceConf As String
        ''' <summary>Configurazione del parametro</summary>
        Public Conf As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg
#Region "In sola lettura"

        Public Obbligatorio As Boolean
        ''' <summary>Descrizione del parametro</summary>
        Public Descrizione As String
        ''' <summary>Testo che verrà mostrato all'utente per richiedere il parametro</summary>
        Public TxtRichiesta As String

        ''' <summary>
        ''' True only for an integer other than 0 and 1. For example, "2" is fixed, while "1", "0",
        ''' "abc" and an empty or missing value are not.
        ''' </summary>
        Public ReadOnly Property Fisso As Boolean
            Get
                Dim test As String = Conf.ValoreAgg
                Dim i As Integer = 0
                Return Int32.TryParse(test, i) AndAlso Int32.Parse(Conf.ValoreAgg) <> 0 AndAlso Int32.Parse(Conf.ValoreAgg) <> 1
            End Get
        End Property

        ''' <summary> Proprietà che mi dice se è un parametro fisso speciale (da disattivare manualmene solo da database)</summary>
        Public ReadOnly Property GestioneSpeciale As Boolean
            Get
                Dim test As String = Conf.ValoreAgg
                Dim i As Integer = 0
                Return Int32.TryParse(test, i) AndAlso Int32.Parse(Conf.ValoreAgg) <> 0
            End Get
        End Property

        Public ReadOnly Property TipoSpecial As TipoPASpecial
            Get
                Dim i As Integer = 0
                ' Integers that are not defined in TipoPASpecial, and values that are not
                ' integers, fall back to the enum value 0 rather than throwing.
                Return If(Int32.TryParse(Conf.ValoreAgg, i) AndAlso [Enum].IsDefined(GetType(TipoPASpecial), i), i, 0)
            End Get
        End Property

#End Region
        ''' <summary>Spunta sì se il parametro viene ereditato dal project</summary>
        Public MantieniSuPrj As Boolean
        ''' <summary>Contiene il valore che viene salvato come custom per i parametri non fissi</summary>
        Public ValoreCustom As String
        ''' <summary>Lista degli ID dei modelli da cui viene ereditato il parametro</summary>
        Public EreditatoDa As List(Of Integer)
    End Structure

    Public Structure AlberoModelliTicketCreazione
        Public IDAlbero As Guid
        ''' <summary>Chiave del modello rappresentato nel nodo</summary>
        Public ChiaveModello As Integer
        Public IDPadre As String
        Public Selezionato As Boolean
        Public Figli As List(Of String)
        Public ObjModello As TicketSave
        Public ReadOnly Property IDUnico As String
            Get
                ' The same ChiaveModello can appear in several trees, and the tree GUID keeps the
                ' ids apart. For example, a model with key 42 gives "<guid>_42".
                Return Me.IDAlbero.ToString & "_" & Me.ChiaveModello
            End Get
        End Property
        Public Sub New(Origine As AlberoModelliTicketCreazione)
            With Origine
                IDAlbero = .IDAlbero
                ChiaveModello = .ChiaveModello
                IDPadre = .IDPadre
                Selezionato = .Selezionato
                ' TicketSave is a structure and is copied by value, but any reference-type members
                ' inside it stay shared with the source.
                ObjModello = .ObjModello
                ' Figli gets a new list, so changing the children of the copy does not touch the
                ' source. A Nothing list becomes an empty one.
                Figli = New List(Of String)(If(.Figli, New List(Of String)))
            End With
        End Sub

    End Structure

    ''' <summary>Rappresenta tutti i parametri necessari alla creazione di una notifica per un particolare utente</summary>
    Public Structure ConfigurazioneNotifica
        ''' <summary>Chiave del parametro</summary>
        Public Chiave As Integer
        ''' <summary>Utente che riceverà la notifica</summary>
        Public Utente As String
        ''' <summary>Eventuale gruppo associato all'utente (per motivi di visualizzazione)</summary>
        Public Gruppo As String
        ''' <summary>Tipo di attività associata alla configurazione</summary>
        Public TipoAtt As Nullable(Of TipoAttivita)
        ''' <summary>Argomento associato alla notifica</summary>
        Public Argomento As String
        ''' <summary>Tipologia associata alla notifica</summary>
        Public Tipologia As String

        ''' <summary>Modalità con cui l'utente riceverà la notifica (in caso di priorità bassa)</summary>
        Public ModalitaPrioBassa As ModalitaNotifica
        ''' <summary>Modalità con cui l'utente riceverà la notifica (in caso di priorità media)</summary>
        Public ModalitaPrioMedia As ModalitaNotifica
        ''' <summary>Modalità con cui l'utente riceverà la notifica (in caso di priorità alta)</summary>
        Public ModalitaPrioAlta As ModalitaNotifica
        ''' <summary>Modalità con cui l'utente riceverà la notifica (in caso di priorità bloccante)</summary>
        Public ModalitaPrioBloccante As ModalitaNotifica
        ''' <summary>
        ''' A Priorita value outside the four known ones reads the blocking mode and, when set,
        ''' overwrites it.
        ''' </summary>
        Default Public Property Modalita(Prio As Priorita) As ModalitaNotifica
            Get
                Select Case Prio
                    Case Priorita.Bassa : Return ModalitaPrioBassa
                    Case Priorita.Media : Return ModalitaPrioMedia
                    Case Priorita.Alta : Return ModalitaPrioAlta
                    Case Priorita.Bloccante : Return ModalitaPrioBloccante
                    Case Else
                        Return ModalitaPrioBloccante
                End Select
            End Get
            Set(value As ModalitaNotifica)
                Select Case Prio
                    Case Priorita.Bassa : ModalitaPrioBassa = value
                    Case Priorita.Media : ModalitaPrioMedia = value
                    Case Priorita.Alta : ModalitaPrioAlta = value
                    Case Priorita.Bloccante : ModalitaPrioBloccante = value
                    Case Else
                        ModalitaPrioBloccante = value
                End Select
            End Set
        End Property
    End Structure

    ''' <summary>Rappresenta la dipendenza tra due ticket</summary>
    Public Structure Dipendenza
        ''' <summary>Chiave della dipendenza</summary>
        Public Chiave As Integer
        ''' <summary>Chiave del ticket origine della dipendenza</summary>
        Public ChiaveTicket As Integer
        ''' <summary>Chiave del ticket dipendente</summary>
        Public ChiaveTicketDipendente As Integer

        ''' <summary>Indica se il ticket origine ha un'attività aperta</summary>
        Public OrigineMaiAperto As Boolean
        ''' <summary>Indica se il ticket origine ha un attività chiusa</summary>
        Public OrigineChiuso As Boolean
        ''' <summary>Indica se il ticket origine ha un attività chiusa con esito positivo</summary>
        Public OrigineChiusoPos As Boolean

        ''' <summary>Indica se il ticket dipendente ha un'attività aperta</summary>
        Public DipendenteMaiAperto As Boolean
        ''' <summary>Indica se il ticket dipendente ha un'attività chiusa</summary>
        Public DipendenteChiuso As Boolean
        ''' <summary>Indica se il ticket dipendente ha un'attività chiusa con esito positivo</summary>
        Public DipendenteChiusoPos As Boolean

        Public Tipo As TipoDipendenza
        Public NonBloccante As Boolean
        Public GeneraNotifica As Boolean

        ''' <summary>
        ''' The first half of the type picks the flag for the dependent ticket: Inizio uses
        ''' DipendenteMaiAperto and Fine uses DipendenteChiuso. The second half picks the flag for
        ''' the origin ticket: Inizio uses OrigineMaiAperto, Fine uses OrigineChiuso and FinePos
        ''' uses OrigineChiusoPos. Either flag alone resolves the dependency. Unknown types are
        ''' never resolved.
        ''' </summary>
        Public ReadOnly Property Risolta As Boolean
            Get
                Select Case Tipo
                    Case TipoDipendenza.InizioInizio : Return DipendenteMaiAperto OrElse OrigineMaiAperto
                    Case TipoDipendenza.InizioFine : Return DipendenteMaiAperto OrElse OrigineChiuso
                    Case TipoDipendenza.InizioFinePos : Return DipendenteMaiAperto OrElse OrigineChiusoPos
                    Case TipoDipendenza.FineInizio : Return DipendenteChiuso OrElse OrigineMaiAperto
                    Case TipoDipendenza.FineFine : Return DipendenteChiuso OrElse OrigineChiuso
                    Case TipoDipendenza.FineFinePos : Return DipendenteChiuso OrElse OrigineChiusoPos
                    Case Else : Return False
                End Select
            End Get
        End Property
    End Structure

    <DebuggerDisplay("K: {K} T: {T}")>
    Private Structure TicketInFi
        Public K As Integer
        Public T As InFi

        Public Sub New(_K As Integer, _T As InFi)
            K = _K
            T = _T
        End Sub

        ''' <summary>
        ''' Because Inizio is 0, a default TicketInFi means the start of ticket 0.
        ''' </summary>
        Public Enum InFi
            Inizio = 0
            Fine = 1
        End Enum

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing OrElse (obj.GetType IsNot GetType(TicketInFi)) Then Return False
            Return Equals(CType(obj, TicketInFi))
        End Function
        Public Overloads Function Equals(ByVal O As TicketInFi) As Boolean
            Return (K = O.K) AndAlso (T = O.T)
        End Function

        Public Shared Operator =(ByVal lhs As TicketInFi, ByVal rhs As TicketInFi)
            Return lhs.Equals(rhs)
        End Operator

        Public Shared Operator <>(ByVal lhs As TicketInFi, ByVal rhs As TicketInFi)
            Return Not (lhs = rhs)
        End Operator

        ''' <summary>
        ''' This text matches the DebuggerDisplay format.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "K: {" & K & "} T: {" & T.ToString & "}"
        End Function
    End Structure

    ''' <summary>Rappresenta il dettaglio delle ore tra due date</summary>
    Public Structure DettaglioOre
        Public Chiave As Integer
        Public ChiaveTicket As Integer
        Public Utente As String
        Public DataInizio As DateTime
        Public DataFine As DateTime
        Public MinutiTotali As Integer
        Public Provenienza As String
        Public ChiaveOrigine As Integer
        Public Nota As String
        ''' <summary>Indica se il dettaglio è stato inserito manualmente</summary>
        Public ReadOnly Property InserimentoManuale As Boolean
            Get
                ' Records with Chiave 0 are never manual, whatever ChiaveOrigine holds.
                Return (ChiaveOrigine = 0) And (Chiave <> 0)
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "DettaglioOre # " & Chiave & Environment.NewLine &
                   " ChiaveTicket  : " & ChiaveTicket & Environment.NewLine &
                   " Utente        : " & Utente & Environment.NewLine &
                   " DataInizio    : " & DataInizio.ToString("dd/MM/yyyy HH:mm") & Environment.NewLine &
                   " DataFine      : " & DataFine.ToString("dd/MM/yyyy HH:mm") & Environment.NewLine &
                   " MinutiTotali  : " & MinutiTotali & Environment.NewLine &
                   " Provenienza   : " & Provenienza & Environment.NewLine &
                   " ChiaveOrigine : " & ChiaveOrigine
        End Function
    End Structure

    ''' <summary>Configurazione di una tipologia di dettaglio ore</summary>
    Public Structure ConfigurazioneDettaglioOre
        Public Chiave As Integer
        ''' <summary>Argomento a cui è collegata la tipologia</summary>
        Public Argomento As String
        ''' <summary>Tipologia di dettaglio ore su cui è stata creata la configurazione</summary>
        Public Tipologia As String
        ''' <summary>Codice del parametro aggiuntivo che identifica il dettaglio nel ticket (in genere il codice del campo sottostante)</summary>
        Public CodiceConfParam As String
        ''' <summary>Nome del parametro su cui verrà configurata la tipologia di dettaglio ore</summary>
        Public NomeConfParam As String
#Region " CONFIGURAZIONI PER LA RICERCA DEL DETTAGLIO "
        ''' <summary>Database a cui fa riferimento la tipologia</summary>
        Public DBRiferimento As TelnoVan.TelnoVan.DBSelection
        ''' <summary>Tabella su cui fare la query per recuperare il dettaglio ore</summary>
        Public TabellaRiferimento As String
        ''' <summary>Campo della tabella su cui verrà impostata la tipologia (strettamente lo stesso che identifica CodiceConfParam)</summary>
        Public ColonnaRiferimento As String
        ''' <summary>Campo chiave della tabella su cui verrà impostata la tipologia di dettaglio ore. Se valorizzato verrà utilizzato per recuperare il dettaglio</summary>
        Public ColonnaChiaveRiferimento As String
        ''' <summary>Condizioni di project che identificano una tipologia di dettaglio ore (in genere quelli coinvolti in un campi e condizione vengono marcati con i trattini, ad esempio: -ATT-)</summary>
        Public CondizioniProject As String
        ''' <summary>Condizioni da verificare sui dati (in genere vengono riportati quelli coinvolti nelle condizione e valore)</summary>
        Public CondizioniDati As String
        ''' <summary>Link da aprire per visualizzare il dettaglio</summary>
        Public LinkRiferimento As String
#End Region
        ''' <summary>Campi da visualizzare per il dettaglio: i filtri devono essere nella forma {Tabella.Colonna}, con eventuali attributi e formattazione unicamente per Tabella.Colonna, anche se l'utilizzo di quest'ultima è altamente sconsigliato (perchè rallenta le perfomance di rendering), le colonne verranno visualizzate a sinistra. Il carattere # verrà utilizzato per 'troncare' la breadcrumb quando utilizzati in configurazione</summary>
        Public DatiMostrati As String
        ''' <summary>Campo che identifica l'utente su cui ricadono le ore</summary>
        ''' <remarks>Nel caso dei commenti: CustomData.Autore</remarks>
        Public CampoUtente As String
        Public TipoElemento As FunzioniPegasoWeb.TipoEleCollegato
        ''' <summary>Data di inizio dell'attività (il formato della stringa deve essere nella forma Tabella.Colonna[.Formato] in cui [.Formato] è opzionale e fa riferimento al formato previsto per i campi data (secondo la sintassi .net) Se manca il formato allora viene utilizzato quello standard : "dd/MM/yyyy hh:mm"</summary>
        ''' <remarks>Per il calcolo delle ore sull'archivio commenti la data di inizio è rappresentata del campo: CustomData.Attivita."Data inizio dell'attività"</remarks>
        Public CampoDataInizio As String
        ''' <summary>Data di fine dell'attività (il formato della stringa deve essere nella forma Tabella.Colonna[.Formato] in cui [.Formato] è opzionale e fa riferimento al formato previsto per i campi data (secondo la sintassi .net) Se manca il formato allora viene utilizzato quello standard : "dd/MM/yyyy hh:mm"</summary>
        Public CampoDataFine As String
        ''' <summary>Campo in cui vengono riportate direttamente le ore totali (formato della stringa nella forma Tabella.Colonna)</summary>
        Public CampoTotaleOre As String
        ''' <summary>Indica come deve essere sommata l'eventuale stringa in formato hh:mm presa come valore diretto da campo oreTotali</summary>
        Public ModalitaRecuperoOre As FormatoOre
        ''' <summary>Indica l'eventuale classe css dell'icona da applicare al titolo del ribbon</summary>
        Public CssIcona As String

        ''' <summary> Indica il gruppo di configurazioni per la raccolta delle informazioni</summary>
        Public GruppoConfigurazioni As String

        Public Overrides Function ToString() As String
            Return "Configurazione # " & Chiave & Environment.NewLine &
                    " Argomento ..............: " & Argomento & Environment.NewLine &
                    " Tipologia ..............: " & Tipologia & Environment.NewLine &
                    " CodiceConfParam ........: " & CodiceConfParam & Environment.NewLine &
                    " NomeConfParam ..........: " & NomeConfParam & Environment.NewLine &
                    " DBRiferimento ..........: " & DBRiferimento.ToString & Environment.NewLine &
                    " TabellaRiferimento .....: " & TabellaRiferimento & Environment.NewLine &
                    " ColonnaRiferimento .....: " & ColonnaRiferimento & Environment.NewLine &
                    " ColonnaChiaveRiferimento: " & ColonnaChiaveRiferimento & Environment.NewLine &
                    " CondizioniProject ......: " & CondizioniProject & Environment.NewLine &
                    " CondizioniDati .........: " & CondizioniDati & Environment.NewLine &
                    " LinkRiferimento ........: " & LinkRiferimento & Environment.NewLine &
                    " DatiMostrati ...........: " & DatiMostrati & Environment.NewLine &
                    " CampoUtente ............: " & CampoUtente & Environment.NewLine &
                    " TipoElemento ...........: " & TipoElemento.ToString & Environment.NewLine &
                    " CampoDataInizio ........: " & CampoDataInizio & Environment.NewLine &
                    " CampoDataFine ..........: " & CampoDataFine & Environment.NewLine &
                    " CampoTotaleOre .........: " & CampoTotaleOre & Environment.NewLine &
                    " ModalitaRecuperoOre ....: " & ModalitaRecuperoOre.ToString & Environment.NewLine &
                    " CssIcona ...............: " & CssIcona
        End Function
    End Structure

    ''' <summary>Rappresenta una classe di approvazione inviata per via e-mail</summary>
    Public Class LinkApproval
        ''' <summary>
        ''' These keys are written by ToString and read back by Parse. Renaming one makes links that
        ''' were already sent parse with that field empty or at its default.
        ''' </summary>
        Public Const ProjectRequestKey As String = "k"
        ''' <summary>NOTA: Questa data deve essere sempre SENZA TIMEZONE E SENZA progetto come SettingsManager</summary>
        Public Const DateRequestKey As String = "d"
        Public Const CompanyRequestKey As String = "c"
        Public Const UserRequestKey As String = "u"
        Public Const ApproveRequestKey As String = "a"
        Public Const GuestCodeRequestKey As String = "os"
        Public Const AccessGroupRequestKey As String = "gr"
        Public Const ConnectedEntitiesRequestKey As String = "e"
        Public Const ExtraRequestKey As String = "x"

        ''' <summary>Progetto su cui è stata fatta la richiesta di approvazione</summary>
        Public ProjectKey As Integer
        ''' <summary>Società dell'utente contattato</summary>
        Public Company As String
        ''' <summary>Indica se questo è un link di approvazione o di disapprovazione</summary>
        Public Approve As Boolean
        ''' <summary>Codice guest della persona contattata: normalmente 0, ovvero non è un guest</summary>
        Public GuestCode As String
        ''' <summary>Gruppo di lavoro dell'utente contattato, differente dal Profilo poichè il profilo rappresenta un insieme definito di permessi, il GruppoDiLavoro viene utilizzato semplicemente come un'aggregazione dei profili per visibilità nella RubricaAziendale. Se vuoto o nulla è indifferente</summary>
        Public AccessGroup As String
        Public User As String
        ''' <summary>NOTA: Questa data deve essere sempre SENZA TIMEZONE E SENZA progetto come SettingsManager</summary>
        Public Dt As DateTime
        Public Entities As String
        Public Extra As LinkApprovalExtra

        Public Sub New()

        End Sub

        Public Shared Function Create(ProjectKey As Integer,
                                      [Date] As DateTime,
                                      Company As String,
                                      User As String,
                                      Approve As Boolean,
                                      Optional GuestCode As String = "",
                                      Optional AccessGroup As String = "",
                                      Optional Entities As String = "",
                                      Optional Extra As LinkApprovalExtra = Nothing) As LinkApproval
            Dim pr As New LinkApproval()
            With pr
                .ProjectKey = ProjectKey
                .Company = Company
                .Approve = Approve
                .GuestCode = GuestCode
                .AccessGroup = AccessGroup
                .User = User
                .Dt = [Date]
                .Entities = Entities
                .Extra = Extra
            End With
            Return pr
        End Function

        Public Shared Function Parse(QueryString As String) As LinkApproval

            Dim q = System.Web.HttpUtility.ParseQueryString(QueryString)

            Dim chiaveProject As Integer = 0
            ' A missing or non-numeric value leaves ProjectKey at 0 instead of throwing.
            Integer.TryParse(If(q(ProjectRequestKey), ""), chiaveProject)

            ' Company, GuestCode, AccessGroup and Entities are upper-cased and trimmed, and User
            ' is only trimmed. A round trip through ToString and Parse therefore keeps the case of
            ' User only.
            Dim c As String = If(q(CompanyRequestKey), "").ToUpper.Trim
            ' Only the exact value "1" means approval. A missing value, or any other value, gives
            ' a disapproval.
            Dim a As Boolean = (If(q(ApproveRequestKey), "") = "1")
            Dim os As String = If(q(GuestCodeRequestKey), "").ToUpper.Trim
            Dim gr As String = If(q(AccessGroupRequestKey), "").ToUpper.Trim
            Dim u As String = If(q(UserRequestKey), "").Trim
            Dim dtString As String = If(q(DateRequestKey), "").Trim

            Dim dt As Date = dtString.DateFromString()

            Dim e As String = If(q(ConnectedEntitiesRequestKey), "").ToUpper.Trim
            ' An empty or missing extra gives Nothing. A malformed one makes
            ' LinkApprovalExtra.Parse throw, so the whole link fails to parse.
            Dim x As String = If(q(ExtraRequestKey), "").Trim
            Dim pr As New LinkApproval() With {
                .ProjectKey = chiaveProject,
                .Company = c,
                .Approve = a,
                .GuestCode = os,
                .AccessGroup = gr,
                .User = u,
                .Dt = dt,
                .Entities = e,
                .Extra = If(x.IsEmpty, Nothing, LinkApprovalExtra.Parse(x))}
            Return pr
        End Function

        ''' <summary>
        ''' The password and the AES256 key size must match those used by Encrypted, or the string
        ''' cannot be decrypted.
        ''' </summary>
        Public Shared Function ParseEncrypted(QueryString As String, Utility As TelnoVan.TelnoVan, pwd As String) As LinkApproval
            Return Parse(Utility.AES_Decrypt(QueryString, pwd, TelnoVan.TelnoVan.AESKeySize.AES256))
        End Function

        Public Overrides Function ToString() As String
            ' ParseQueryString("") is used only to get the System.Web collection whose ToString
            ' produces a URL-encoded "k=…&d=…" string. A plain NameValueCollection would not do
            ' this. Parse decodes the values again through the same method.
            Dim q = System.Web.HttpUtility.ParseQueryString("")
            q.Item(ProjectRequestKey) = ProjectKey
            ' Dt is written with ToIntStr and read back with DateFromString, so these two must
            ' stay a matching pair.
            q.Item(DateRequestKey) = Dt.ToIntStr
            q.Item(CompanyRequestKey) = Company

            q.Item(UserRequestKey) = User

            q.Item(ApproveRequestKey) = If(Approve, "1", "0")

            q.Item(ConnectedEntitiesRequestKey) = Entities

            q.Item(AccessGroupRequestKey) = AccessGroup
            q.Item(GuestCodeRequestKey) = GuestCode

            ' With no Extra the value is Nothing, and Parse reads a missing or empty extra back as
            ' Nothing.
            q.Item(ExtraRequestKey) = Extra?.Serialize()

            Return q.ToString
        End Function

        Public Function Encrypted(Utility As TelnoVan.TelnoVan, pwd As String) As String
            Return Utility.AES_Encrypt(ToString(), pwd, TelnoVan.TelnoVan.AESKeySize.AES256)
        End Function
    End Class

    Public MustInherit Class LinkApprovalExtra
        Private Shared _SubTypes As Dictionary(Of String, Type)
        Private Shared _SubCodeTypes As Dictionary(Of Type, String)

        Private Shared ReadOnly Property SubTypes As IReadOnlyDictionary(Of String, Type)
            Get
                If _SubTypes Is Nothing Then FillSubTypes()
                Return _SubTypes
            End Get
        End Property

        Private Shared ReadOnly Property SubCodeTypes As IReadOnlyDictionary(Of Type, String)
            Get
                If _SubCodeTypes Is Nothing Then FillSubTypes()
                Return _SubCodeTypes
            End Get
        End Property

        Private Shared Sub FillSubTypes()
            Try
                Dim nuoviTipi As New Dictionary(Of String, Type)()
                Dim nuoviCodici As New Dictionary(Of Type, String)()

                ' Every subclass in this assembly, direct or indirect, must declare its own public
                ' Shared TypeCode. GetProperty without FlattenHierarchy does not return the
                ' inherited one, so a subclass without it makes the whole registry fail to load.
                ' Subclasses defined in other assemblies are never registered, so Serialize throws
                ' for them.
                For Each t In GetType(LinkApprovalExtra).Assembly.GetTypes().Where(Function(A) A.IsSubclassOf(GetType(LinkApprovalExtra)))
                    Dim propTypeCode = t.GetProperty("TypeCode", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                    If propTypeCode Is Nothing Then Throw New Data.InvalidConstraintException($"Property '{NameOf(TypeCode)}' not found in type '{t.FullName}'.")
                    Dim code As String = propTypeCode.GetValue(Nothing)
                    ' Codes must be unique across all subclasses, or every later Serialize and
                    ' Parse call fails. Parse cuts at the first "-", so a code must also be
                    ' non-empty and contain no "-". A Nothing code is not accepted as a dictionary
                    ' key either.
                    If nuoviTipi.ContainsKey(code) Then
                        Throw New Data.InvalidConstraintException($"Code '{code}' is already being used by '{nuoviTipi(code).FullName}'.")
                    Else
                        nuoviTipi.Add(code, t)
                        nuoviCodici.Add(t, code)
                    End If
                Next
                ' The maps are published only once they are complete.
                _SubCodeTypes = nuoviCodici
                _SubTypes = nuoviTipi
            Catch ex As Exception
                ' Both maps are reset together so that neither stays half filled. The next access
                ' rebuilds them and throws again while the conflict remains.
                _SubTypes = Nothing
                _SubCodeTypes = Nothing
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' This only throws if it is read directly. Reflection never reaches it from a subclass,
        ''' because each subclass declares its own.
        ''' </summary>
        Public Shared ReadOnly Property TypeCode As String
            Get
                Throw New InvalidOperationException("This is a base class and not used for serialization")
            End Get
        End Property

        Public Function Serialize() As String
            Dim tCode As String = Nothing
            If Not SubCodeTypes.TryGetValue(Me.GetType(), tCode) Then Throw New Exception($"'{Me.GetType().FullName}' is not a valid {NameOf(LinkApprovalExtra)} type")

            Dim textWriter As New IO.StringWriter()
            Dim xmlWriterSettings As New Xml.XmlWriterSettings()

            xmlWriterSettings.OmitXmlDeclaration = True
            Using xmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(textWriter, xmlWriterSettings)
                Dim mySerializer As New Xml.Serialization.XmlSerializer(Me.GetType())
                mySerializer.Serialize(xmlWriter, Me)
                ' The result has the form TypeCode & "-" & XML, with no XML declaration, which is
                ' the form Parse expects.
                Return tCode & "-" & textWriter.ToString()
            End Using
        End Function

        ''' <summary>
        ''' Type must derive from LinkApprovalExtra, otherwise the DirectCast fails after
        ''' deserialization.
        ''' </summary>
        Public Shared Function Deserialize(Value As String, Type As Type) As LinkApprovalExtra
            If Value.IsEmpty Then Throw New ArgumentException("Value must be non empty", NameOf(Value))
            Dim textReader As New IO.StringReader(Value)
            Dim xmlReader As Xml.XmlReader = Xml.XmlReader.Create(textReader)
            Dim mySerializer As New Xml.Serialization.XmlSerializer(Type)
            ' CanDeserialize checks that the root element matches Type. Any other XML throws
            ' instead of returning Nothing.
            If mySerializer.CanDeserialize(xmlReader) Then
                Return DirectCast(mySerializer.Deserialize(xmlReader), LinkApprovalExtra)
            Else
                Throw New Exception("Cannot deserialize")
            End If
        End Function

        Public Shared Function Parse(Value As String) As LinkApprovalExtra
            If Value.IsEmpty Then Throw New ArgumentException("Value cannot be empty", NameOf(Value))
            ' Only the first "-" separates the code from the data, so the XML may contain dashes.
            ' For example, "D-<DashboardApprovalExtra>…" gives the code "D". Both a missing dash
            ' and a leading dash (i = 0) are rejected.
            Dim i As Integer = Value.IndexOf("-")
            If i <= 0 Then Throw New ArgumentException($"Value must be in the format {{TypeCode}}-{{Data}}")
            Dim code As String = Value.Substring(0, i)
            Dim tCode As Type = Nothing
            If Not SubTypes.TryGetValue(code, tCode) Then Throw New Exception($"'{code}' is not a valid {NameOf(LinkApprovalExtra)} type")
            Return Deserialize(Value.Substring(i + 1, Value.Length - i - 1), tCode)
        End Function
    End Class

    Public Class DashboardApprovalExtra
        Inherits LinkApprovalExtra

        ''' <summary>
        ''' XmlSerializer creates the object through this parameterless constructor, so both
        ''' collections exist even when the XML omits them.
        ''' </summary>
        Public Sub New()
            Modules = New List(Of String)
            Functions = New Dictionary(Of String, String)
        End Sub
        ''' <summary>
        ''' This Shadows member is the one FillSubTypes reads through reflection. "D" must stay
        ''' unique among the registered subclasses.
        ''' </summary>
        Public Shared Shadows ReadOnly Property TypeCode As String
            Get
                Return "D"
            End Get
        End Property
        ''' <summary>Lista dei moduli sui quali caricare le informazioni che porteranno all'approvazione della scheda di lavoro del ticket</summary>
        Public Modules As List(Of String)
        ''' <summary>
        ''' XmlSerializer cannot write a Dictionary. Functions is therefore skipped here and travels
        ''' through KVElement as an array of {key, value} pairs.
        ''' </summary>
        <Xml.Serialization.XmlIgnore>
        Public Functions As Dictionary(Of String, String)
        Public Property KVElement() As String()()
            Get
                Return If(Functions Is Nothing, Nothing, Functions.Select(Function(kvp) {kvp.Key, kvp.Value}).ToArray)
            End Get
            Set(value As String()())
                ' Each inner array must hold at least two items, and any items after the second
                ' are ignored. A duplicate key makes ToDictionary throw, so the extra and the link
                ' that carries it fail to parse.
                Functions = value.ToDictionary(Function(a) a(0), Function(a) a(1))
            End Set
        End Property
    End Class

End Class
