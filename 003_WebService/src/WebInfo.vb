' Defines the data contracts a web service uses to exchange JSON: request shapes it reads (popup
' filters and data state, attachment uploads, project approvals) and response shapes it writes
' (notifications, topics, types, attachments, states, users, groups, projects). Most response
' types are filled through a constructor that copies fields from a kernel object and reshapes them
' for the client, for example formatting dates as text or turning colours into "#RRGGBB" strings.
' Where a DataMember gives a Name, that name is the JSON key rather than the property name, so
' renaming a property does not change the wire format.
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Runtime.Serialization
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' A single popup filter; the JSON keys are fieldName, value and value2, not the Italian property
''' names.
''' </summary>
<DataContract>
Public Class PopUpDatiFiltro
    <DataMember(Name:="fieldName")>
    Property NomeCampo As String
    <DataMember(Name:="value")>
    Property Valore As String
    <DataMember(Name:="value2")>
    Property Valore2 As String
End Class

''' <summary>
''' Popup data request: configuration name, query, record limit and filters. If a member is missing
''' from the JSON, the serializer leaves it at its default, so Filtri can be Nothing and NumRecord
''' can be 0.
''' </summary>
<DataContract>
Public Class PopUpStatoDati
    <DataMember(Name:="name")>
    Property Configurazione As String
    <DataMember(Name:="query")>
    Property Query As String
    <DataMember(Name:="recordLimit")>
    Property NumRecord As Integer
    <DataMember(Name:="filters")>
    Property Filtri As List(Of PopUpDatiFiltro)
End Class

<DataContract>
Public Structure Notifica

    <DataMember> Dim key As Integer
    <DataMember> Dim creationDateTime As String
    <DataMember> Dim dateTime As String
    <DataMember> Dim title As String
    <DataMember> Dim note As String
    <DataMember> Dim user As String
    <DataMember> Dim application As String
    <DataMember> Dim color As String
    <DataMember> Dim read As Boolean
    <DataMember> Dim prjKey As Integer

    ''' <summary>
    ''' HashColori must not be Nothing, because it is read before any check. The map is keyed by
    ''' origin program and gives that program's colour.
    ''' </summary>
    Public Sub New(ObjNotifica As PWKernel.FunzioniPegasoWeb.Notifica, HashColori As Dictionary(Of String, String))
        key = ObjNotifica.Chiave
        user = ObjNotifica.UtenteNotifica
        ' Dates are formatted with the invariant culture, so the text does not depend on the
        ' server's locale; 2:05 PM comes out as "14:05:00".
        creationDateTime = ObjNotifica.DataCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        dateTime = ObjNotifica.DataOraNotifica.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        application = ObjNotifica.ProgrammaOrigine
        ' The fixed default colour is kept when the map has no entry for the program or its entry
        ' is empty.
        Me.color = "#1c164d"
        If HashColori.ContainsKey(ObjNotifica.ProgrammaOrigine) AndAlso HashColori(ObjNotifica.ProgrammaOrigine) <> "" Then
            Me.color = HashColori(ObjNotifica.ProgrammaOrigine)
        End If
        ' A map value written without the hash is normalised, so "ff0000" becomes "#ff0000"; an
        ' empty colour is left unchanged.
        If Me.color <> "" AndAlso Not Me.color.StartsWith("#") Then Me.color = "#" & Me.color
        title = ObjNotifica.TitoloNotifica
        note = ObjNotifica.DescNotifica
        read = ObjNotifica.Letto
        ' The origin key is passed on only for notifications from "GestioneTicket" (compared
        ' case-insensitively) with a positive key; every other notification gets 0.
        prjKey = If(ObjNotifica.KOrigine > 0 AndAlso ObjNotifica.ProgrammaOrigine.Equals("GestioneTicket", StringComparison.InvariantCultureIgnoreCase), ObjNotifica.KOrigine, 0)
    End Sub

End Structure

<DataContract>
Public Structure Argomento
    <DataMember> Dim code As String
    <DataMember> Dim description As String
    <DataMember> Dim icon As String
    <DataMember> Dim color As String

    ''' <summary>
    ''' The icon class and hex colour come from the caller, not from the kernel topic.
    ''' </summary>
    Public Sub New(ObjArg As PWKernel.FunzioniTicket.Argomento, HexColore As String, ClasseIcona As String)
        code = ObjArg.Codice
        description = ObjArg.Descrizione
        icon = ClasseIcona
        color = HexColore
    End Sub
End Structure

<DataContract>
Public Structure Tipologia
    <DataMember> Dim code As String
    <DataMember> Dim description As String
    <DataMember> Dim icon As String
    <DataMember> Dim isApproval As Boolean
    Public Sub New(ObjTipo As PWKernel.FunzioniTicket.Tipologia)
        code = ObjTipo.Codice
        description = ObjTipo.Descrizione
        ' The icon is always sent empty for types.
        icon = ""
        isApproval = ObjTipo.Approvazione
    End Sub

End Structure

<DataContract>
Public Class Allegato
    <DataMember> Public key As Integer
    <DataMember> Public preview As String
    <DataMember> Public type As String
    <DataMember> Public typeDescription As String
    <DataMember> Public mime As String
    <DataMember> Public number As String
    ''' <summary>
    ''' The brackets escape the Date keyword; the value is copied as an integer from the document's
    ''' Data field.
    ''' </summary>
    <DataMember> Public [date] As Integer
    <DataMember> Public description As String

    Public Sub New(chiaveAllegato As Integer, ObjDoc As PWKernel.FunzioniDocumentale.DocumentProperty, descrTipoDoc As String, mime As String, preview As String)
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

<DataContract>
Public Class Stato
    <DataMember> Public code As String
    <DataMember> Public description As String
    <DataMember> Public color As String
    <DataMember> Public requiresComment As Boolean

    Sub New(ObjStato As PWKernel.FunzioniTicket.StatoPrj)
        code = ObjStato.Codice
        description = ObjStato.Descrizione
        ' The colour is built from the RGB channels as two-digit uppercase hex, and any alpha
        ' channel is dropped; R=255, G=0, B=128 gives "#FF0080".
        color = "#" & ObjStato.Colore.R.ToString("X2") & ObjStato.Colore.G.ToString("X2") & ObjStato.Colore.B.ToString("X2")
        requiresComment = ObjStato.ObbligoCommento
    End Sub

End Class



<DataContract>
Public Class Utente
    <DataMember> Public code As String
    <DataMember> Public name As String
    <DataMember> Public surname As String
    <DataMember> Public color As String
    Public Sub New(ObjUser As PWKernel.FunzioniPegasoWeb.StrutturaUtente)
        code = ObjUser.Codice
        name = ObjUser.Nome
        surname = ObjUser.Cognome
        color = ObjUser.Colore
    End Sub
End Class

<DataContract>
Public Class Gruppo
    <DataMember> Public code As String
    <DataMember> Public description As String
    Public Sub New(ObjGroup As PWKernel.FunzioniPegasoWeb.StrutturaGruppo)
        code = ObjGroup.Codice
        description = ObjGroup.Descrizione
    End Sub
End Class

<DataContract>
Public Class UploadRequest
    <DataMember(Name:="type")>
    Property Tipo As String
    <DataMember(Name:="description")>
    Property Descrizione As String
    <DataMember(Name:="typeDescription")>
    Property DescrizioneTipo As String
    <DataMember(Name:="mime")>
    Property Mime As String
    ''' <summary>
    ''' The date is nullable, so an upload without a date leaves it as Nothing.
    ''' </summary>
    <DataMember(Name:="date")>
    Property Data As Date?
    <DataMember(Name:="number")>
    Property number As String
    ''' <summary>
    ''' The uploaded file content arrives as a stream in the request.
    ''' </summary>
    <DataMember(Name:="file")>
    Property FileParameter As Stream
End Class


''' <summary>
''' Project has no constructor; callers fill it through its properties, and Category exposes the
''' kernel category type directly in the contract.
''' </summary>
<DataContract>
Public Structure Project
    <DataMember> Property Key As Integer
    <DataMember> Property State As String
    <DataMember> Property Number As String
    <DataMember> Property Subject As String
    <DataMember> Property Description As String
    <DataMember> Property IsApprovable As Boolean
    <DataMember> Property Category As PWKernel.FunzioniTicket.Categoria
    <DataMember> Property Approved As ApprovedState
    <DataMember> Property AssignedUser As String
    <DataMember> Property IsUserAllowed As Boolean
    <DataMember> Property LastApproval As String
End Structure


''' <summary>
''' Approval request: which project, who is approving, and the outcome they chose.
''' </summary>
<DataContract>
Public Structure ApproveProject
    <DataMember> Property Key As Integer
    <DataMember> Property User As String
    <DataMember> Property Company As String
    <DataMember> Property Result As ApprovedState
    <DataMember> Property GuestCode As String
    <DataMember> Property AccessGroup As String
End Structure

''' <summary>
''' Approval response: the result structure from the external library, plus a badge code and an
''' error text.
''' </summary>
<DataContract>
Public Structure ApproveResult
    <DataMember> Property result As TelnoVan.TelnoVan.stResult
    <DataMember> Property BadgeCode As String
    <DataMember> Property [Error] As String
End Structure
