' Small data contracts for the customer care side of the complaint portal: a delivery note line
' whose date is carried as text, a product reference, and attachment metadata.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace ComplaintPortal
<DataContract>
Public Class CustomerDeliveryNote
    <DataMember(Name:="number")>
    Public [Number] As String
    Public _Date As DateTime
    <JsonProperty("date")>
    <DataMember(Name:="date")>
    Property [Date] As String
        Get
            Return _Date.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
        End Get
        Set(value As String)
            Dim dateVal As DateTime
            If DateTime.TryParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.RoundtripKind, dateVal) Then
                _Date = dateVal
            Else
                ' Assigning Nothing to a DateTime stores DateTime.MinValue, so unparseable text
                ' later serializes as the minimum date rather than as null.
                _Date = Nothing
            End If
        End Set
    End Property
    <DataMember(Name:="note")>
    Public Note As String
    <DataMember(Name:="quantity")>
    Public Quantity As Decimal
End Class

<DataContract>
Public Class ClaimProduct
    ''' <summary>
    ''' The product code is published under the name number.
    ''' </summary>
    <DataMember(Name:="number")>
    Public Code As String
    <DataMember(Name:="description")>
    Public Description As String
    <DataMember(Name:="um")>
    Public UM As String
End Class

<DataContract>
Public Class ComplaintAttachment
    <DataMember(Name:="key")>
    Public Key As Integer
    <DataMember(Name:="description")>
    Public Description As String
    ''' <summary>
    ''' Only metadata is carried; no file content is part of this contract.
    ''' </summary>
    <DataMember(Name:="mime")>
    Public Mime As String
End Class
End Namespace
