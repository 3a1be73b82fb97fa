' Request body for creating a complaint. It holds the product, the company, and the keys of the
' related delivery note, invoice and order. It also holds the chosen category, reason, type,
' sub-reason and installation, plus attached files sent inline as Base64 text.
Imports System.Runtime.Serialization

Namespace ComplaintPortal
<DataContract>
Public Class ComplaintCreate
    <DataMember(Name:="product")>
    Public Product As String
    <DataMember(Name:="company")>
    Public Company As String
    ''' <summary>
    ''' Integer keys have no null state, so an absent key arrives as 0.
    ''' </summary>
    <DataMember(Name:="deliveryNoteKey")>
    Public DeliveryNoteKey As Integer
    <DataMember(Name:="invoiceKey")>
    Public InvoiceKey As Integer
    <DataMember(Name:="orderKey")>
    Public OrderKey As Integer
    <DataMember(Name:="quantity")>
    Public Quantity As Decimal
    <DataMember(Name:="category")>
    Public Category As String
    <DataMember(Name:="reason")>
    Public Reason As String
    <DataMember(Name:="type")>
    Public Type As String
    <DataMember(Name:="subReason")>
    Public SubReason As String
    <DataMember(Name:="installation")>
    Public Installation As String
    <DataMember(Name:="note")>
    Public Note As String
    ''' <summary>
    ''' Label images and other files go in separate lists, under the names labels and files.
    ''' </summary>
    <DataMember(Name:="labels")>
    Public LabelImageFiles As New List(Of ComplaintCreateAttachment)
    <DataMember(Name:="files")>
    Public Files As New List(Of ComplaintCreateAttachment)
    <DataMember(Name:="masterComplaint")>
    Public MasterComplaint As String
    <DataMember(Name:="masterComplaintIndx")>
    Public MasterComplaintIndx As String
    <DataMember(Name:="customerClaimNumber")>
    Public CustomerClaimNumber As String
End Class

<DataContract>
Public Class ComplaintCreateAttachment
    <DataMember(Name:="fileName")>
    Public FileName As String
    <DataMember(Name:="base64Data")>
    Public Base64Data As String
End Class
End Namespace
