' Converts kernel ticket, notification, document and user records into data-contract objects whose
' lowercase or explicitly renamed members form the JSON the portal exchanges with clients. The
' Progetto constructor drives most of the flow: it builds nested Argomento, Tipologia, Stato,
' Utente, Gruppo and Attivita values from kernel objects. It resolves user and group codes through
' dictionaries supplied by the caller, and a code that is empty or unknown becomes Nothing instead
' of raising an error. Timestamps are rendered as invariant-culture "yyyy-MM-dd HH:mm:ss" strings.
' The pop-up filter classes and UploadRequest are plain carriers with no logic.
#Region "Imports"

Imports System.Net.Http

Imports System.IO

Imports Newtonsoft.Json

Imports Newtonsoft.Json.Converters

Imports System.Runtime.Serialization
Imports System.Web
Imports PWKernel

#End Region

Namespace PegasoPortals

#Region "Pop Up Filtri Servizio"

    ''' <summary>
    ''' One filter sent to or from a filter pop-up; the Name values on the DataMember attributes are
    ''' the wire names, so changing one breaks clients that already use it.
    ''' </summary>
    <DataContract()>
    Public Class PopUpFiltro

        <DataMember(Name:="fieldName")>
        Public Property NomeCampo As String
        <DataMember(Name:="filterType")>
        Public Property TipoFiltro As PegasoMobile.FilterType
        <DataMember(Name:="value")>
        Public Property Valore As String
        <DataMember(Name:="value2")>
        Public Property Valore2 As String
        <DataMember(Name:="configurationName")>
        Public Property NomeConfigurazione As String
        <DataMember(Name:="options")>
        Public Property Opzioni As String

    End Class

    ''' <summary>
    ''' Reduced form of PopUpFiltro holding only the field and its values, used as the element type
    ''' of PopUpStatoDati.Filtri.
    ''' </summary>
    <DataContract()>
    Public Class PopUpDatiFiltro

        <DataMember(Name:="fieldName")>
        Public Property NomeCampo As String
        <DataMember(Name:="value")>
        Public Property Valore As String
        <DataMember(Name:="value2")>
        Public Property Valore2 As String

    End Class

    ''' <summary>
    ''' Groups a configuration name, query text, record limit and its filters; Filtri may be Nothing
    ''' when the incoming JSON omits "filters".
    ''' </summary>
    <DataContract()>
    Public Class PopUpStatoDati

        <DataMember(Name:="name")>
        Public Property Configurazione As String
        <DataMember(Name:="query")>
        Public Property Query As String
        <DataMember(Name:="recordLimit")>
        Public Property NumRecord As Integer
        <DataMember(Name:="filters")>
        Public Property Filtri As List(Of PopUpDatiFiltro)

    End Class

#End Region

    ''' <summary>
    ''' Notification projection; members carry no Name, so the field names themselves are the JSON
    ''' keys.
    ''' </summary>
    <DataContract()>
    Public Structure Notifica


        <DataMember()>
        Public key As Integer
        <DataMember()>
        Public creationDateTime As String
        <DataMember()>
        Public dateTime As String
        <DataMember()>
        Public title As String
        <DataMember()>
        Public note As String
        <DataMember()>
        Public user As String
        <DataMember()>
        Public application As String
        <DataMember()>
        Public color As String
        <DataMember()>
        Public read As Boolean
        <DataMember()>
        Public prjKey As Integer

        ''' <summary>
        ''' HashColori maps an origin program name to a colour and must not be Nothing, because
        ''' ContainsKey is called on it unconditionally.
        ''' </summary>
        Public Sub New(ObjNotifica As PWKernel.FunzioniPegasoWeb.Notifica, HashColori As Dictionary(Of String, String))

            key = ObjNotifica.Chiave
            user = ObjNotifica.UtenteNotifica
            creationDateTime = ObjNotifica.DataCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            dateTime = ObjNotifica.DataOraNotifica.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            application = ObjNotifica.ProgrammaOrigine
            ' Default colour, kept when the origin program has no entry in HashColori or its entry
            ' is an empty string.
            color = "#1c164d"
            ' ContainsKey guards the indexer, which would throw KeyNotFoundException for a missing
            ' program; the inner test keeps the default when the mapped value is empty.
            If HashColori.ContainsKey(ObjNotifica.ProgrammaOrigine) Then If HashColori(ObjNotifica.ProgrammaOrigine) <> "" Then color = HashColori(ObjNotifica.ProgrammaOrigine)
            ' Stored colours may lack the hash sign, so "FF8800" becomes "#FF8800" while "#1c164d"
            ' is left unchanged.
            If color <> "" AndAlso Not color.StartsWith("#") Then color = "#" & color
            title = ObjNotifica.TitoloNotifica
            note = ObjNotifica.DescNotifica
            read = ObjNotifica.Letto
            ' prjKey is non-zero only for notifications from GestioneTicket (compared
            ' case-insensitively) whose KOrigine evaluates through Val to a positive number; any
            ' other program or a non-numeric KOrigine gives 0.
            prjKey = If(Val(ObjNotifica.KOrigine) > 0 AndAlso ObjNotifica.ProgrammaOrigine.Equals("GestioneTicket", StringComparison.InvariantCultureIgnoreCase), ObjNotifica.KOrigine, 0)

        End Sub

    End Structure

    ''' <summary>
    ''' Topic projection; icon class and hex colour come from the caller because the kernel
    ''' Argomento supplies only code and description here.
    ''' </summary>
    <DataContract()>
    Public Structure Argomento


        <DataMember()>
        Public code As String
        <DataMember()>
        Public description As String
        <DataMember()>
        Public icon As String
        <DataMember()>
        Public color As String

        Public Sub New(ObjArg As PWKernel.FunzioniTicket.Argomento,
                       HexColore As String, ClasseIcona As String)

            code = ObjArg.Codice
            description = ObjArg.Descrizione
            icon = ClasseIcona
            color = HexColore

        End Sub

    End Structure

    <DataContract()>
    Public Structure Tipologia

        <DataMember()>
        Public code As String
        <DataMember()>
        Public description As String
        <DataMember()>
        Public icon As String
        <DataMember()>
        Public isApproval As Boolean

        ''' <summary>
        ''' icon is always set to an empty string, and only the approval flag is taken from the
        ''' kernel type besides code and description.
        ''' </summary>
        Public Sub New(ObjTipo As PWKernel.FunzioniTicket.Tipologia)

            code = ObjTipo.Codice
            description = ObjTipo.Descrizione
            icon = ""
            isApproval = ObjTipo.Approvazione

        End Sub


    End Structure

    ''' <summary>
    ''' Ticket projection for the portal; the constructor leaves tasks as an empty list and
    ''' nrOfTasks at 0, so any sub-ticket data must be filled in by the caller afterwards.
    ''' </summary>
    <DataContract()>
    Public Class Progetto

        <DataMember()>
        Public key As Integer
        <DataMember()>
        Public parentKey As Integer
        <DataMember()>
        Public parentObject As String
        <DataMember()>
        Public number As String
        <DataMember()>
        Public [object] As String
        <DataMember()>
        Public description As String
        <DataMember()>
        Public argument As Argomento
        <DataMember()>
        Public type As Tipologia
        <DataMember()>
        Public priority As Integer
        <DataMember()>
        Public assignedUser As Utente
        <DataMember()>
        Public assignedGroup As Gruppo
        <DataMember()>
        Public involvedUsers As List(Of Utente)
        <DataMember()>
        Public state As Stato
        <DataMember()>
        Public creationUser As Utente
        <DataMember()>
        Public creationDate As String
        <DataMember()>
        Public expectedStart As Integer
        <DataMember()>
        Public expectedEnd As Integer
        <DataMember()>
        Public actualStart As Integer
        <DataMember()>
        Public actualEnd As Integer
        <DataMember()>
        Public isClosed As Boolean
        <DataMember()>
        Public closingUser As Utente
        <DataMember()>
        Public openedSince As String
        <DataMember()>
        Public workedHours As String
        <DataMember()>
        Public activities As List(Of Attivita)

        <DataMember()>
        Public nrOfTasks As Integer
        <DataMember()>
        Public tasks As List(Of Progetto)
        <DataMember()>
        Public approvalState As PWKernel.FunzioniTicket.approvazioneProject

        <DataMember()>
        Public nrOfAttachments As Integer

        ''' <summary>
        ''' The parent object text, "opened since" text and worked hours arrive precomputed as
        ''' strings and are copied as they are; the dictionaries resolve every user and group code
        ''' on the ticket and its activities.
        ''' </summary>
        Public Sub New(ObjTicket As PWKernel.FunzioniTicket.Ticket,
                       OggettoTicketPadre As String, ApertoDa As String, TempiDiLavoro As String,
                       ObjArg As PWKernel.FunzioniTicket.Argomento,
                       ColoreArgomento As String, IconaArgomento As String,
                       ObjTplg As PWKernel.FunzioniTicket.Tipologia,
                       DizUtenti As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente),
                       DizGruppi As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo),
                       ListaAttivita As List(Of PWKernel.FunzioniTicket.AttivitaTicket)
                       )

            key = ObjTicket.Chiave
            parentKey = ObjTicket.TicketOrigine
            parentObject = OggettoTicketPadre
            number = ObjTicket.Numero
            [object] = ObjTicket.Oggetto
            description = ObjTicket.Descrizione
            argument = New Argomento(ObjArg, ColoreArgomento, IconaArgomento)
            type = New Tipologia(ObjTplg)
            priority = ObjTicket.Priorita
            ' Because Nothing = "" is True in VB, a missing code short-circuits here before
            ' ContainsKey, which would throw on a null key; an unknown code yields Nothing as
            ' well.
            assignedUser = If(ObjTicket.UtenteAssegnato = "" OrElse Not DizUtenti.ContainsKey(ObjTicket.UtenteAssegnato), Nothing, New Utente(DizUtenti(ObjTicket.UtenteAssegnato)))
            assignedGroup = If(ObjTicket.GruppoAssegnato = "" OrElse Not DizGruppi.ContainsKey(ObjTicket.GruppoAssegnato), Nothing, New Gruppo(DizGruppi(ObjTicket.GruppoAssegnato)))
            involvedUsers = Nothing
            ' UtentiCoinvolti is a comma-separated list of user codes, with Nothing treated as
            ' blank; a blank list leaves involvedUsers as Nothing rather than an empty list.
            If (If(ObjTicket.UtentiCoinvolti Is Nothing, "", ObjTicket.UtentiCoinvolti)).Trim() <> "" Then
                involvedUsers = New List(Of Utente)
                ' Parts are not trimmed one by one, so "AB,,CD" yields AB and CD (the empty part
                ' is skipped), but "AB, CD" looks up " CD", which is dropped unless the dictionary
                ' has that exact key.
                For Each U As String In (If(ObjTicket.UtentiCoinvolti Is Nothing, "", ObjTicket.UtentiCoinvolti)).Trim().Split(",")
                    If U <> "" AndAlso DizUtenti.ContainsKey(U) Then involvedUsers.Add(New Utente(DizUtenti(U)))
                Next
            End If
            state = New Stato(ObjTicket.StatoTicket)
            creationUser = If(ObjTicket.UtenteImmissione = "" OrElse Not DizUtenti.ContainsKey(ObjTicket.UtenteImmissione), Nothing, New Utente(DizUtenti(ObjTicket.UtenteImmissione)))
            creationDate = ObjTicket.DataImmissione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            ' Planned dates and the management start are copied as integers, unlike creationDate,
            ' which is a formatted string.
            expectedStart = ObjTicket.DataInizioPrevista
            expectedEnd = ObjTicket.DataFinePrevista
            actualStart = ObjTicket.DataInzioGestione
            ' A DataChiusura equal to the default DateTime (year 1, midnight) means "not closed"
            ' and gives 0; any other closing date becomes its yyyyMMdd text converted to an
            ' eight-digit integer.
            actualEnd = If(ObjTicket.DataChiusura = #12:00:00 AM#, 0, ObjTicket.DataChiusura.ToString("yyyyMMdd"))
            ' Closure is judged by the base state of the ticket status, not by whether a closing
            ' date is set, so isClosed and actualEnd can disagree.
            isClosed = (ObjTicket.StatoTicket.StatoBase = FunzioniTicket.StatoBaseTicket.StatoBaseTicketChiuso)
            closingUser = If(ObjTicket.UtenteChiusura = "" OrElse Not DizUtenti.ContainsKey(ObjTicket.UtenteChiusura), Nothing, New Utente(DizUtenti(ObjTicket.UtenteChiusura)))
            openedSince = ApertoDa
            workedHours = TempiDiLavoro
            ' Gets Nothing when the ticket has no activities (see CreaListaAttivita).
            activities = Attivita.CreaListaAttivita(ListaAttivita, DizUtenti, DizGruppi)
            approvalState = ObjTicket.Approvato
            nrOfTasks = 0
            tasks = New List(Of Progetto)

        End Sub

    End Class

    ''' <summary>
    ''' Attachment descriptor; the key, MIME type, preview and type description come from the
    ''' caller, and the other fields come from the document properties.
    ''' </summary>
    <DataContract()>
    Public Class Allegato

        <DataMember()>
        Public key As Integer
        <DataMember()>
        Public preview As String
        <DataMember()>
        Public type As String
        <DataMember()>
        Public typeDescription As String
        <DataMember()>
        Public mime As String
        <DataMember()>
        Public number As String
        <DataMember()>
        Public [date] As Integer
        <DataMember()>
        Public description As String

        ''' <summary>
        ''' The parameters mime and preview share names with fields, so Me. is required; without it
        ''' those two assignments would write to the parameters and leave the fields empty.
        ''' </summary>
        Public Sub New(chiaveAllegato As Integer, ObjDoc As PWKernel.FunzioniDocumentale.DocumentProperty, descrTipoDoc As String, mime As String, preview As String)
            Me.key = chiaveAllegato
            Me.preview = preview
            Me.type = ObjDoc.TipoDocumento
            typeDescription = descrTipoDoc
            Me.mime = mime
            number = ObjDoc.Numero
            [date] = ObjDoc.Data
            description = ObjDoc.Descrizione
        End Sub

    End Class

    ''' <summary>
    ''' Ticket status projection with a colour and a flag saying whether a change to this status
    ''' needs a comment.
    ''' </summary>
    <DataContract()>
    Public Class Stato

        <DataMember()>
        Public code As String
        <DataMember()>
        Public description As String
        <DataMember()>
        Public color As String
        <DataMember()>
        Public requiresComment As Boolean

        Public Sub New(ObjStato As PWKernel.FunzioniTicket.StatoPrj)
            MyBase.New()
            code = ObjStato.Codice
            description = ObjStato.Descrizione
            ' Builds an uppercase #RRGGBB string from the colour components and ignores alpha,
            ' e.g. R=28, G=22, B=77 gives "#1C164D".
            color = "#" & ObjStato.Colore.R.ToString("X2") & ObjStato.Colore.G.ToString("X2") & ObjStato.Colore.B.ToString("X2")
            requiresComment = ObjStato.ObbligoCommento
        End Sub

    End Class

    ''' <summary>
    ''' One ticket history entry; the assignment, new-state and new-priority members are filled only
    ''' for the activity types that carry them.
    ''' </summary>
    <DataContract()>
    Public Structure Attivita

        <DataMember()>
        Public user As Utente
        <DataMember()>
        Public [date] As String
        <DataMember()>
        Public note As String
        <DataMember()>
        Public type As Integer
        <DataMember()>
        Public hasAttachment As Boolean
        <DataMember()>
        Public assignedUser As Utente
        <DataMember()>
        Public assignedGroup As Gruppo
        <DataMember()>
        Public newState As Stato
        <DataMember()>
        Public newPriority As Integer?

        ''' <summary>
        ''' Activity types that record a status change; both attributes keep this shared list out of
        ''' JSON and data-contract output.
        ''' </summary>
        <JsonIgnore, IgnoreDataMember()>
        Public Shared TipiAttivitaCambioStato As List(Of PWKernel.FunzioniTicket.TipoAttivita) =
            New List(Of PWKernel.FunzioniTicket.TipoAttivita) From {
                PWKernel.FunzioniTicket.TipoAttivita.TicketChiusura,
                PWKernel.FunzioniTicket.TipoAttivita.TicketCambioStato,
                PWKernel.FunzioniTicket.TipoAttivita.TicketChiusuraVisionata
            }

        Public Sub New(ObjAttivita As PWKernel.FunzioniTicket.AttivitaTicket,
                       DizUtenti As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente),
                       DizGruppi As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo)
                       )

            ' Same rule as in Progetto: an empty or unknown user code gives Nothing.
            user = If(ObjAttivita.Utente = "" OrElse Not DizUtenti.ContainsKey(ObjAttivita.Utente), Nothing, New Utente(DizUtenti(ObjAttivita.Utente)))
            Me.date = ObjAttivita.Data.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            note = ObjAttivita.Nota
            type = ObjAttivita.Tipo
            ' Any positive attachment key counts as having an attachment, and 0 or negative means
            ' none.
            hasAttachment = (ObjAttivita.ChiaveAllegato > 0)
            assignedUser = Nothing
            ' The assignee user and group are read only for assignment activities; for any other
            ' type both stay Nothing, even when the kernel record holds values.
            If ObjAttivita.Tipo = PWKernel.FunzioniTicket.TipoAttivita.TicketAssegnazione AndAlso ObjAttivita.UtenteAssegnato <> "" AndAlso DizUtenti.ContainsKey(ObjAttivita.UtenteAssegnato) Then assignedUser = New Utente(DizUtenti(ObjAttivita.UtenteAssegnato))
            assignedGroup = Nothing
            If ObjAttivita.Tipo = PWKernel.FunzioniTicket.TipoAttivita.TicketAssegnazione AndAlso ObjAttivita.GruppoAssegnato <> "" AndAlso DizGruppi.ContainsKey(ObjAttivita.GruppoAssegnato) Then assignedGroup = New Gruppo(DizGruppi(ObjAttivita.GruppoAssegnato))
            newState = Nothing
            ' A new state is reported only when the activity type is in TipiAttivitaCambioStato
            ' and the status code is not empty.
            If ObjAttivita.StatoTicket.Codice <> "" AndAlso TipiAttivitaCambioStato.Contains(ObjAttivita.Tipo) Then newState = New Stato(ObjAttivita.StatoTicket)
            newPriority = Nothing
            ' newPriority stays Nothing except for priority-change activities, so clients can tell
            ' "no change" from a priority value.
            If ObjAttivita.Tipo = PWKernel.FunzioniTicket.TipoAttivita.TicketCambioPriorita Then newPriority = CInt(ObjAttivita.Priorita)
        End Sub

        ''' <summary>
        ''' Converts kernel activities in their original order; a Nothing or empty input returns
        ''' Nothing instead of an empty list, which callers and clients must handle.
        ''' </summary>
        Public Shared Function CreaListaAttivita(ListaAttivita As List(Of PWKernel.FunzioniTicket.AttivitaTicket),
                       DizUtenti As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente),
                       DizGruppi As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo)
                       ) As List(Of Attivita)
            If ListaAttivita IsNot Nothing AndAlso ListaAttivita.Count > 0 Then
                CreaListaAttivita = Nothing
                CreaListaAttivita = New List(Of Attivita)
                For Each Attiv As PWKernel.FunzioniTicket.AttivitaTicket In ListaAttivita
                    CreaListaAttivita.Add(New Attivita(Attiv, DizUtenti, DizGruppi))
                Next
            Else
                CreaListaAttivita = Nothing
            End If
        End Function

    End Structure


    ''' <summary>
    ''' User projection built from a kernel user record; the colour string is copied as it is,
    ''' without the "#" normalisation used for notifications.
    ''' </summary>
    <DataContract()>
    Public Class Utente

        <DataMember()>
        Public code As String
        <DataMember()>
        Public name As String
        <DataMember()>
        Public surname As String
        <DataMember()>
        Public color As String

        Public Sub New(ObjUser As PWKernel.FunzioniPegasoWeb.StrutturaUtente)

            MyBase.New()
            code = ObjUser.Codice
            name = ObjUser.Nome
            surname = ObjUser.Cognome
            color = ObjUser.Colore

        End Sub

    End Class

    ''' <summary>
    ''' Group projection holding only the code and description.
    ''' </summary>
    <DataContract()>
    Public Class Gruppo

        <DataMember()>
        Public code As String
        <DataMember()>
        Public description As String

        Public Sub New(ObjGroup As PWKernel.FunzioniPegasoWeb.StrutturaGruppo)
            MyBase.New()
            code = ObjGroup.Codice
            description = ObjGroup.Descrizione
        End Sub

    End Class


#Region "Upload Request"

    ''' <summary>
    ''' Metadata and content for a document upload, with explicit wire names; Data is nullable so a
    ''' missing date can be told apart from a real value, and the file arrives as a Stream rather
    ''' than a byte array.
    ''' </summary>
    <DataContract()>
    Public Class UploadRequest

        <DataMember(Name:="type")>
        Public Property Tipo() As String
        <DataMember(Name:="description")>
        Public Property Descrizione() As String
        <DataMember(Name:="typeDescription")>
        Public Property DescrizioneTipo() As String
        <DataMember(Name:="mime")>
        Public Property Mime() As String
        <DataMember(Name:="date")>
        Public Property Data() As DateTime?
        <DataMember(Name:="number")>
        Public Property number() As String
        <DataMember(Name:="file")>
        Public Property FileParameter() As System.IO.Stream

    End Class

#End Region

End Namespace
