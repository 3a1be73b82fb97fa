' Defines the data-contract shapes sent to a mobile client, each filled by a constructor that
' copies values from kernel objects for notifications, ticket topics, types and states, users,
' groups and attachments. Progetto is the aggregate. Its constructor builds nested Argomento,
' Tipologia, Stato, Utente and Gruppo values and resolves user and group codes through
' dictionaries supplied by the caller, leaving a member Nothing when a code is blank or unknown.
' Timestamps become invariant-culture "yyyy-MM-dd HH:mm:ss" strings, so the output does not depend
' on the server's culture.
Imports System.Runtime.Serialization

Namespace PegasoMobile
<DataContract()> Public Structure Notifica
    <DataMember> Public key As Integer
    <DataMember> Public creationDateTime As String
    <DataMember> Public dateTime As String

    <DataMember> Public title As String
    <DataMember> Public note As String
    <DataMember> Public user As String
    <DataMember> Public application As String
    <DataMember> Public color As String
    <DataMember> Public read As Boolean

    <DataMember> Public prjKey As Integer

    ''' <summary>
    ''' The colour starts as a fixed hex value and is replaced only by a non-empty dictionary entry
    ''' for the source program. HashColori must be a live dictionary, because calling ContainsKey on
    ''' Nothing throws.
    ''' </summary>
    Public Sub New(ByVal ObjNotifica As PWKernel.FunzioniPegasoWeb.Notifica, ByVal HashColori As Dictionary(Of String, String))
        key = ObjNotifica.Chiave
        user = ObjNotifica.UtenteNotifica
        creationDateTime = ObjNotifica.DataCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        dateTime = ObjNotifica.DataOraNotifica.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        application = ObjNotifica.ProgrammaOrigine
        color = "#1c164d"
        If (HashColori.ContainsKey(ObjNotifica.ProgrammaOrigine)) Then
            If (Not HashColori(ObjNotifica.ProgrammaOrigine) = "") Then color = HashColori(ObjNotifica.ProgrammaOrigine)
        End If
        ' Stored colours may lack the leading hash, so a dictionary value "ff8800" becomes
        ' "#ff8800"; a value that already starts with "#" is left unchanged.
        If Not color = "" AndAlso Not color.StartsWith("#") Then color = "#" & color
        title = ObjNotifica.TitoloNotifica
        note = ObjNotifica.DescNotifica
        read = ObjNotifica.Letto

        ' prjKey is filled only for notifications from "GestioneTicket" (matched
        ' case-insensitively) whose KOrigine has a positive leading number under Val. For example,
        ' "125" gives 125, while "0" or "abc" give 0, because Val returns 0 when there are no
        ' leading digits.
        prjKey = If(Val(ObjNotifica.KOrigine) > 0 AndAlso ObjNotifica.ProgrammaOrigine.Equals("GestioneTicket", StringComparison.InvariantCultureIgnoreCase), ObjNotifica.KOrigine, 0)
    End Sub
End Structure

<DataContract()> Public Structure Argomento
    <DataMember> Public code As String
    <DataMember> Public description As String
    <DataMember> Public icon As String
    <DataMember> Public color As String
    <DataMember> Public usesActivityReport As Boolean

    ''' <summary>
    ''' Colour and icon class come from the caller rather than from the kernel topic.
    ''' usesActivityReport is the inverse of the kernel's exclusion flag.
    ''' </summary>
    Public Sub New(ByVal ObjArg As PWKernel.FunzioniTicket.Argomento, ByVal HexColore As String, ByVal ClasseIcona As String)
        code = ObjArg.Codice
        description = ObjArg.Descrizione
        icon = ClasseIcona
        color = HexColore
        usesActivityReport = Not ObjArg.EscludiDaRapp
    End Sub

End Structure

<DataContract()> Public Structure Tipologia
    <DataMember> Public code As String
    <DataMember> Public description As String
    <DataMember> Public icon As String
    <DataMember> Public isApproval As Boolean
    <DataMember> Public usesActivityReport As Boolean

    Public Sub New(ByVal ObjTipo As PWKernel.FunzioniTicket.Tipologia)
        code = ObjTipo.Codice
        description = ObjTipo.Descrizione
        ' No icon source is read for types, so icon is always an empty string.
        icon = ""
        isApproval = ObjTipo.Approvazione
        usesActivityReport = Not ObjTipo.EscludiDaRapp
    End Sub

End Structure

''' <summary>
''' Ticket projection. The constructor leaves tasks empty with nrOfTasks at zero, and it does not
''' set nrOfAttachments.
''' </summary>
<DataContract()> Public Class Progetto
    <DataMember> Public key As Integer
    <DataMember> Public parentKey As Integer
    <DataMember> Public parentObject As String
    'Codici
    <DataMember> Public number As String
    <DataMember> Public [object] As String
    <DataMember> Public description As String
    <DataMember> Public argument As Argomento
    <DataMember> Public type As Tipologia
    <DataMember> Public priority As Integer
    <DataMember> Public assignedUser As Utente
    <DataMember> Public assignedGroup As Gruppo
    <DataMember> Public involvedUsers As List(Of Utente)
    <DataMember> Public state As Stato
    <DataMember> Public creationUser As Utente
    <DataMember> Public creationDate As String
    <DataMember> Public expectedStart As Integer
    <DataMember> Public expectedEnd As Integer
    <DataMember> Public actualStart As Integer
    <DataMember> Public actualEnd As Integer
    <DataMember> Public isClosed As Boolean
    <DataMember> Public closingUser As Utente

    <DataMember> Public openedSince As String
    <DataMember> Public workedHours As String

    <DataMember> Public activities As List(Of Attivita)
    <DataMember> Public nrOfTasks As Integer
    <DataMember> Public tasks As List(Of Progetto)
    <DataMember> Public approvalState As PWKernel.FunzioniTicket.approvazioneProject
    <DataMember> Public nrOfAttachments As Integer
    ''' <summary>
    ''' The field initializer creates an empty list before the constructor body runs, and the
    ''' constructor never adds entries.
    ''' </summary>
    <DataMember> Public additionalValues As New List(Of PAggProgetto)

    <DataMember> Public activityReportWorkOrder As String

    ''' <summary>
    ''' DizUtenti and DizGruppi map codes to kernel user and group records, and every user or group
    ''' reference on the ticket is resolved through them. ListaAttivita is passed unchanged to
    ''' Attivita.CreaListaAttivita.
    ''' </summary>
    Public Sub New(ByVal ObjTicket As PWKernel.FunzioniTicket.Ticket, ByVal OggettoTicketPadre As String, ByVal ApertoDa As String, ByVal TempiDiLavoro As String,
                   ByVal ObjArg As PWKernel.FunzioniTicket.Argomento, ByVal ColoreArgomento As String, ByVal IconaArgomento As String, ByVal ObjTplg As PWKernel.FunzioniTicket.Tipologia,
                   ByVal DizUtenti As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente),
                   ByVal DizGruppi As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo),
                   Optional ByVal ListaAttivita As List(Of PWKernel.FunzioniTicket.AttivitaTicket) = Nothing)
        key = ObjTicket.Chiave
        parentKey = ObjTicket.TicketOrigine
        parentObject = OggettoTicketPadre
        number = ObjTicket.Numero
        [object] = ObjTicket.Oggetto
        description = ObjTicket.Descrizione
        argument = New Argomento(ObjArg, ColoreArgomento, IconaArgomento)
        type = New Tipologia(ObjTplg)
        priority = ObjTicket.Priorita
        ' A blank code, or one missing from the dictionary, yields Nothing instead of a
        ' KeyNotFoundException. The group, creator and closer use the same pattern.
        assignedUser = If(ObjTicket.UtenteAssegnato = "" OrElse Not DizUtenti.ContainsKey(ObjTicket.UtenteAssegnato), Nothing, New Utente(DizUtenti(ObjTicket.UtenteAssegnato)))
        assignedGroup = If(ObjTicket.GruppoAssegnato = "" OrElse Not DizGruppi.ContainsKey(ObjTicket.GruppoAssegnato), Nothing, New Gruppo(DizGruppi(ObjTicket.GruppoAssegnato)))
        involvedUsers = Nothing
        ' UtentiCoinvolti is a comma-separated code list, with Nothing treated as empty.
        ' involvedUsers stays Nothing when the list is blank. Individual entries are not trimmed,
        ' so "A,,B" resolves A and B, but in "A, B" the second code includes its leading space.
        If Not If(ObjTicket.UtentiCoinvolti, "").Trim() = "" Then
            involvedUsers = New List(Of Utente)
            For Each CodUtente As String In If(ObjTicket.UtentiCoinvolti, "").Trim().Split(","c)
                If Not CodUtente = "" AndAlso DizUtenti.ContainsKey(CodUtente) Then
                    involvedUsers.Add(New Utente(DizUtenti(CodUtente)))
                End If
            Next
        End If
        state = New Stato(ObjTicket.StatoTicket)
        creationUser = If(ObjTicket.UtenteImmissione = "" OrElse Not DizUtenti.ContainsKey(ObjTicket.UtenteImmissione), Nothing, New Utente(DizUtenti(ObjTicket.UtenteImmissione)))
        creationDate = ObjTicket.DataImmissione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        expectedStart = ObjTicket.DataInizioPrevista
        expectedEnd = ObjTicket.DataFinePrevista
        actualStart = ObjTicket.DataInzioGestione
        ' A DateTime that equals Nothing is the default value and maps to 0. Any other closing
        ' date is formatted as eight-digit yyyyMMdd text and then implicitly converted to an
        ' Integer.
        actualEnd = If(ObjTicket.DataChiusura = Nothing, 0, ObjTicket.DataChiusura.ToString("yyyyMMdd"))
        ' The closed flag comes from the state's base category, not from whether a closing date is
        ' present.
        isClosed = ObjTicket.StatoTicket.StatoBase = PWKernel.FunzioniTicket.StatoBaseTicket.Chiuso
        closingUser = If(ObjTicket.UtenteChiusura = "" OrElse Not DizUtenti.ContainsKey(ObjTicket.UtenteChiusura), Nothing, New Utente(DizUtenti(ObjTicket.UtenteChiusura)))

        openedSince = ApertoDa
        workedHours = TempiDiLavoro

        activities = Attivita.CreaListaAttivita(ListaAttivita, DizUtenti, DizGruppi)

        approvalState = ObjTicket.Approvato
        nrOfTasks = 0
        tasks = New List(Of Progetto)
    End Sub

End Class
<DataContract()>
Public Class PAggProgetto
    <DataMember> Public code As String
    <DataMember> Public description As String
    <DataMember> Public value As String
    <DataMember> Public valueDescription As String
    <DataMember> Public type As SelnovanMobile.TipoPAgg
End Class

''' <summary>
''' Key, preview and MIME type are supplied by the caller; only the type, number, date and
''' description are read from the document properties.
''' </summary>
<DataContract()> Public Class Allegato
    <DataMember> Public key As Integer
    <DataMember> Public preview As String
    <DataMember> Public type As String
    <DataMember> Public typeDescription As String
    <DataMember> Public mime As String
    <DataMember> Public number As String
    <DataMember> Public [date] As Integer
    <DataMember> Public description As String

    Public Sub New(ByVal chiaveAllegato As Integer, ByVal ObjDoc As PWKernel.FunzioniDocumentale.DocumentProperty, ByVal descrTipoDoc As String, ByVal mime As String, ByVal preview As String)
        key = chiaveAllegato
        Me.preview = preview
        type = ObjDoc.TipoDocumento
        typeDescription = descrTipoDoc
        Me.mime = mime
        number = ObjDoc.Numero
        [date] = ObjDoc.Data
        description = ObjDoc.Descrizione
    End Sub
End Class
<DataContract()> Public Class Stato
    <DataMember> Public code As String
    <DataMember> Public description As String
    <DataMember> Public color As String
    <DataMember> Public requiresComment As Boolean

    Public Sub New(ByVal ObjStato As PWKernel.FunzioniTicket.StatoPrj)
        code = ObjStato.Codice
        description = ObjStato.Descrizione
        ' Each RGB channel becomes two uppercase hex digits and alpha is dropped. For example,
        ' R=28, G=22, B=77 gives "#1C164D".
        color = "#" & ObjStato.Colore.R.ToString("X2") & ObjStato.Colore.G.ToString("X2") & ObjStato.Colore.B.ToString("X2")
        requiresComment = ObjStato.ObbligoCommento
    End Sub

End Class
<DataContract()> Public Class Utente
    <DataMember> Public code As String
    <DataMember> Public name As String
    <DataMember> Public surname As String
    <DataMember> Public color As String

    Public Sub New(ByVal ObjUser As PWKernel.FunzioniPegasoWeb.StrutturaUtente)
        code = ObjUser.Codice
        name = ObjUser.Nome
        surname = ObjUser.Cognome
        ' The user colour is copied as-is, without the "#" normalisation applied to notification
        ' colours.
        color = ObjUser.Colore
    End Sub

End Class

<DataContract()> Public Class Gruppo
    <DataMember> Public code As String
    <DataMember> Public description As String

    Public Sub New(ByVal ObjGroup As PWKernel.FunzioniPegasoWeb.StrutturaGruppo)
        code = ObjGroup.Codice
        description = ObjGroup.Descrizione
    End Sub

End Class
End Namespace
