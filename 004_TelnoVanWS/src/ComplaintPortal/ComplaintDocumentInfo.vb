' Data contract for the documents a complaint points to: delivery note, order and invoice, each
' with key, number and an optional date, plus a product-to-quantity map. Dates live in nullable
' DateTime fields and cross the wire as text through companion string properties. The map crosses
' as a JSON string nested inside the outer payload.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace ComplaintPortal
<DataContract>
Public Class ComplaintDocumentInfo
    <DataMember(Name:="company")>
    Public Company As String
    <DataMember(Name:="deliveryNoteKey")>
    Public DeliveryNoteKey As Integer
    <DataMember(Name:="deliveryNoteNumber")>
    Public DeliveryNoteNumber As String
    <IgnoreDataMember>
    <JsonIgnore>
    Public DeliveryNoteDate As DateTime?
    <JsonProperty("deliveryNoteDate")>
    <DataMember(Name:="deliveryNoteDate")>
    Property DeliveryNoteDateValue As String
        Get
            ' The format writes a literal Z with no conversion to UTC, and FFF drops trailing
            ' zeros: 250 ms gives .25, and a whole second drops both the fraction and its dot.
            Return If(DeliveryNoteDate IsNot Nothing, DeliveryNoteDate.Value.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ"), Nothing)
        End Get
        Set(value As String)
            Dim dateVal As DateTime
            ' Null, empty or mismatched text leaves the date as Nothing instead of throwing, so a
            ' bad deliveryNoteDate is silently lost.
            If DateTime.TryParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.RoundtripKind, dateVal) Then
                DeliveryNoteDate = dateVal
            Else
                DeliveryNoteDate = Nothing
            End If
        End Set
    End Property
    <DataMember(Name:="orderKey")>
    Public OrderKey As Integer
    <DataMember(Name:="orderNumber")>
    Public OrderNumber As String
    ''' <summary>
    ''' Unlike the delivery note date, Json.NET writes this field itself with its own date handling,
    ''' while the data contract serializer uses OrderDateValue; the invoice date below follows the
    ''' same split.
    ''' </summary>
    <IgnoreDataMember>
    <JsonProperty("orderDate")>
    Public OrderDate As DateTime?
    <JsonIgnore>
    <DataMember(Name:="orderDate")>
    Property OrderDateValue As String
        Get
            Return If(OrderDate IsNot Nothing, OrderDate.Value.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ"), Nothing)
        End Get
        Set(value As String)
            Dim dateVal As DateTime
            If DateTime.TryParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.RoundtripKind, dateVal) Then
                OrderDate = dateVal
            Else
                OrderDate = Nothing
            End If
        End Set
    End Property
    <DataMember(Name:="invoiceKey")>
    Public InvoiceKey As Integer
    <DataMember(Name:="invoiceNumber")>
    Public InvoiceNumber As String
    <IgnoreDataMember>
    <JsonProperty("invoiceDate")>
    Public InvoiceDate As DateTime?
    <JsonIgnore>
    <DataMember(Name:="invoiceDate")>
    Property InvoiceDateValue As String
        Get
            Return If(InvoiceDate IsNot Nothing, InvoiceDate.Value.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ"), Nothing)
        End Get
        Set(value As String)
            Dim dateVal As DateTime
            If DateTime.TryParseExact(value, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.RoundtripKind, dateVal) Then
                InvoiceDate = dateVal
            Else
                InvoiceDate = Nothing
            End If
        End Set
    End Property


    <IgnoreDataMember>
    <JsonIgnore>
    Public Products As New Dictionary(Of String, Integer)

    <JsonProperty("products")>
    <DataMember(Name:="products")>
    Property ConnectedEntitiesString As String
        Get
            ' Products is written as JSON text, so the outer payload holds a quoted string such as
            ' {"A1":3} with its quotes escaped, not a nested object.
            Return Json_WriteFromObject(Of Dictionary(Of String, Integer))(Products)
        End Get
        Set(value As String)
            ' A parse failure throws er_JSON_parse, failing deserialization of the whole object.
            If Not Json_ReadToObject(Of Dictionary(Of String, Integer))(value, Products) Then Throw New Exception("er_JSON_parse")
        End Set
    End Property
End Class
End Namespace
