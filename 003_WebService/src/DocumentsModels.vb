' Defines the data contracts that the web service exchanges for orders, stock availability and
' product master data. Each type is a structure marked DataContract, so only the properties tagged
' DataMember are serialized, under their own names. An order insert nests the buyer as a Nominee
' value, and the Nominee holds an invoice address and a shipping address. It also nests its rows
' as a list of OrderRow values.
Imports System.Runtime.Serialization

''' <summary>
''' Because this is a structure, assigning or passing it copies its fields. Rows is a List
''' reference, though, so every copy shares the same row list. A default instance has Rows set to
''' Nothing.
''' </summary>
<DataContract()>
Public Structure OrderHeaderInsert
    <DataMember()> Public Property DocumentID As String
    <DataMember()> Public Property OrdNumber As String
    <DataMember()> Public Property OrdDate As Integer
    <DataMember()> Public Property OrdType As OrderType
    <DataMember()> Public Property OrdOrig As OrderOrigin
    <DataMember()> Public Property OrdCausalType As OrdCausalType
    <DataMember()> Public Property Nominee As Nominee
    <DataMember()> Public Property References As String
    <DataMember()> Public Property ReferencesDate As Integer
    <DataMember()> Public Property PaymentType As TipoPagamento
    ''' <summary>
    ''' OrderRow is a value type, so reading an element from Rows returns a copy. Changing that
    ''' copy's properties leaves the list unchanged unless the copy is assigned back to its index.
    ''' </summary>
    <DataMember()> Public Property Rows As List(Of OrderRow)
End Structure

<DataContract()>
Public Structure OrderRow
    <DataMember()>
    Public Property Key As String
    <DataMember()>
    Public Property ProdCode As String
    <DataMember()>
    Public Property ProdDesc As String
    <DataMember()>
    Public Property Quantity As Decimal
    <DataMember()>
    Public Property Price As Decimal
    <DataMember()>
    Public Property Disc1 As Decimal
    <DataMember()>
    Public Property Disc2 As Decimal
    <DataMember()>
    Public Property Disc3 As Decimal
    <DataMember()>
    Public Property Disc4 As Decimal
    <DataMember()>
    Public Property Disc5 As Decimal
    <DataMember()>
    Public Property Disc6 As Decimal
    <DataMember()>
    Public Property Disc7 As Decimal
    <DataMember()>
    Public Property Disc8 As Decimal
    <DataMember()>
    Public Property Disc9 As Decimal
    <DataMember()>
    Public Property FreeSample As Boolean
End Structure

<DataContract()>
Public Structure Availability
    <DataMember()> Public Property Availability As Decimal
    <DataMember()> Public Property AvailabilityDate As Integer
    ''' <summary>
    ''' The brackets are needed because Error is a Visual Basic keyword. The serialized member name
    ''' is still Error.
    ''' </summary>
    <DataMember()> Public Property [Error] As Boolean
    <DataMember()> Public Property ErrorDesc As String
End Structure

<DataContract()>
Public Structure ERPProduct
    <DataMember()> Public Property ProductID As String
    <DataMember()> Public Property ProductName As String
    <DataMember()> Public Property CategoryID As String
    <DataMember()> Public Property CategoryName As String
    <DataMember()> Public Property SubcategoryID As String
    <DataMember()> Public Property SubcategoryName As String
    <DataMember()> Public Property DiscontinuedProduct As String
    <DataMember()> Public Property UnitOfMeasure As String
    <DataMember()> Public Property ProductWeigth As Decimal
    <DataMember()> Public Property ProductLength As Decimal
    <DataMember()> Public Property ProductWidth As Decimal
    <DataMember()> Public Property ProductHeight As Decimal
    <DataMember()> Public Property ProductVolume As Decimal
    <DataMember()> Public Property ObsoleteProduct As Boolean
    <DataMember()> Public Property CustomTariffID As String
    <DataMember()> Public Property CustomTariffDesc As String
    <DataMember()> Public Property CONAIWeigth As Decimal
    <DataMember()> Public Property CONAI As Boolean
    <DataMember()> Public Property EANCode As String
    <DataMember()> Public Property RAE As UtilizzaRae
    <DataMember()> Public Property SupplierID As String
    <DataMember()> Public Property SupplierName As String
    <DataMember()> Public Property ITFCode As String
    <DataMember()> Public Property DiscontinuedTBD As String
    <DataMember()> Public Property ColorBoxWeigth As String
End Structure

<DataContract()>
Public Structure Nominee
    <DataMember()> Public Property Code As String
    <DataMember()> Public Property Name As String
    <DataMember()> Public Property Surname As String
    <DataMember()> Public Property TAX_VATNumber As String
    <DataMember()> Public Property Email As String
    <DataMember()> Public Property Invoicing As Fatturazione
    <DataMember()> Public Property RecipientCode As String
    <DataMember()> Public Property PecEmail As String
    <DataMember()> Public Property InvoiceAddress As Address
    <DataMember()> Public Property ShippingAddress As Address
End Structure
