' Data contracts for the lookup tables a complaint form needs: categories, reasons, types, reason
' causes and installations, gathered in one ComplaintConfiguration. Reasons, types and causes each
' hold plain string lists linking them to other entries. Each also offers a comma-joined view of
' that list, which has no DataMember and so is not serialized.
Imports System.Runtime.Serialization

Namespace ComplaintPortal
<DataContract>
Public Class ComplaintConfiguration
    ''' <summary>
    ''' Unlike the lists below, this is not created with the object, so it is Nothing until assigned
    ''' or deserialized.
    ''' </summary>
    <DataMember(Name:="connectedEntities")>
    Public ConnectedEntities As Dictionary(Of String, String)
    ''' <summary>
    ''' The data contract serializer does not run these field initializers, so on that path an
    ''' absent member still comes back as Nothing.
    ''' </summary>
    <DataMember(Name:="categories")>
    Public Categories As New List(Of ComplaintCategory)
    <DataMember(Name:="reasons")>
    Public Reasons As New List(Of ComplaintReason)
    <DataMember(Name:="types")>
    Public Types As New List(Of ComplaintType)
    <DataMember(Name:="reasonCauses")>
    Public ReasonCauses As New List(Of ComplaintReasonCause)
    <DataMember(Name:="installations")>
    Public Installations As New List(Of ComplaintInstallation)
End Class

<DataContract>
Public Class ComplaintCategory
    <DataMember(Name:="code")>
    Public Code As String
    <DataMember(Name:="description")>
    Public Description As String
End Class

<DataContract>
Public Class ComplaintReason
    <DataMember(Name:="code")>
    Public Code As String
    <DataMember(Name:="description")>
    Public Description As String
    <DataMember(Name:="closingStates")>
    Public ClosingStates As New List(Of String)
    <DataMember(Name:="categories")>
    Public Categories As New List(Of String)
    <DataMember(Name:="includeExpenseItems")>
    Public IncludeExpenseItems As Boolean
    Public ReadOnly Property CategoriesList As String
        Get
            ' A list {"A","B"} becomes "A,B"; an empty list gives an empty string.
            Return String.Join(",", Categories)
        End Get
    End Property
    <DataMember(Name:="subReasonMandatory")>
    Public SubReasonMandatory As Boolean
End Class


<DataContract>
Public Class ComplaintType
    <DataMember(Name:="code")>
    Public Code As String
    <DataMember(Name:="description")>
    Public Description As String
    <DataMember(Name:="reasons")>
    Public Reasons As New List(Of String)
    ''' <summary>
    ''' Same comma join as ComplaintReason.CategoriesList, applied to this type's reason strings.
    ''' </summary>
    Public ReadOnly Property ReasonsList As String
        Get
            Return String.Join(",", Reasons)
        End Get
    End Property
End Class


<DataContract>
Public Class ComplaintReasonCause
    <DataMember(Name:="code")>
    Public Code As String
    <DataMember(Name:="description")>
    Public Description As String
    <DataMember(Name:="reasons")>
    Public Reasons As New List(Of String)
    Public ReadOnly Property ReasonsList As String
        Get
            Return String.Join(",", Reasons)
        End Get
    End Property
End Class

<DataContract>
Public Class ComplaintInstallation
    <DataMember(Name:="code")>
    Public Code As String
    <DataMember(Name:="description")>
    Public Description As String
End Class
End Namespace
