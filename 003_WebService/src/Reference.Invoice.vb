''' <summary>
''' Holds the data exchanged for an invoice: a header with its parties, terms and references, the
''' list of invoice lines, and the party record used for both the nominee and the invoicing client.
''' All three are structures whose public properties only read and write private backing fields,
''' with no validation and no derived values, so the code that fills them must enforce any rule on
''' content. Each property is a DataMember inside a DataContract type, so the data contract
''' serializer exchanges exactly these properties under their own names. A header reaches its lines
''' through the Rows list and its two parties through Element values.
''' </summary>
<System.Runtime.Serialization.DataContract()>
Public Structure InvoiceHeader

    Private _Company As Company

    Private _Number As String

    ''' <summary>
    ''' The date is a plain Integer rather than a DateTime, so nothing here checks that it is a
    ''' valid day; a header that was never set carries 0.
    ''' </summary>
    Private _Date As Integer

    Private _Causal As CausalType

    ''' <summary>
    ''' The nominee and the invoicing client use the same Element type, so both parties carry the
    ''' same identity and address members.
    ''' </summary>
    Private _Nominee As Element

    Private _InvoicingClient As Element

    ''' <summary>
    ''' Stays 0 when never set, or when incoming data omits it, because the DataMember is not marked
    ''' as required.
    ''' </summary>
    Private _PaymentDiscount As Decimal

    Private _SupportBank As String

    Private _ClientBank As String

    ''' <summary>
    ''' Kept as free text rather than a number; nothing in this structure parses or checks it.
    ''' </summary>
    Private _Value As String

    Private _Carrier As String

    Private _GoodsOrigin As String

    ''' <summary>
    ''' The two goods slots are independent strings; filling one does not require or clear the
    ''' other.
    ''' </summary>
    Private _AppOfTheGoods1 As String

    Private _AppOfTheGoods2 As String

    Private _PaymentTerm As String

    Private _DeliveryTerm As String

    Private _ShippingTerm As String

    ''' <summary>
    ''' The reference number, its date and its type are three separate fields, and nothing keeps
    ''' them consistent, so one can be set while the others keep their defaults of Nothing, 0 and
    ''' the CausalType default.
    ''' </summary>
    Private _InvoiceReference As String

    Private _InvoiceReferenceDate As Integer

    Private _InvoiceReferenceType As CausalType

    ''' <summary>
    ''' This is the header's only collection and it is a reference type, so a default InvoiceHeader
    ''' holds Nothing here and a list must be assigned before rows are added. Copying the header
    ''' copies only the reference, so both copies share the same rows.
    ''' </summary>
    Private _Rows As System.Collections.Generic.List(Of InvoiceRow)

    ''' <summary>
    ''' No DataMember here gives an Order, so the data contract serializer writes these members in
    ''' alphabetical order, not in declaration order.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property Company() As Company
        Get
            Return Me._Company
        End Get
        Set
            Me._Company = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Number() As String
        Get
            Return Me._Number
        End Get
        Set
            Me._Number = value
        End Set
    End Property

    ''' <summary>
    ''' Date is bracketed because it is a reserved word in Visual Basic; the brackets are not part
    ''' of the name, so the member is still serialized as Date.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property [Date]() As Integer
        Get
            Return Me._Date
        End Get
        Set
            Me._Date = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Causal() As CausalType
        Get
            Return Me._Causal
        End Get
        Set
            Me._Causal = value
        End Set
    End Property

    ''' <summary>
    ''' Element is a structure, so this getter returns a copy, and changing a member of the returned
    ''' value leaves the header unchanged; to change a party, read it into a variable, edit the
    ''' variable and assign it back through this setter.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property Nominee() As Element
        Get
            Return Me._Nominee
        End Get
        Set
            Me._Nominee = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same copy rule as Nominee: edits reach the header only when the whole Element is
    ''' assigned back.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property InvoicingClient() As Element
        Get
            Return Me._InvoicingClient
        End Get
        Set
            Me._InvoicingClient = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property PaymentDiscount() As Decimal
        Get
            Return Me._PaymentDiscount
        End Get
        Set
            Me._PaymentDiscount = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property SupportBank() As String
        Get
            Return Me._SupportBank
        End Get
        Set
            Me._SupportBank = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property ClientBank() As String
        Get
            Return Me._ClientBank
        End Get
        Set
            Me._ClientBank = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Value() As String
        Get
            Return Me._Value
        End Get
        Set
            ' Inside this setter, value refers to the implicit setter parameter rather than the
            ' Value property, because Visual Basic names are case-insensitive; the line therefore
            ' stores the incoming value in the field.
            Me._Value = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Carrier() As String
        Get
            Return Me._Carrier
        End Get
        Set
            Me._Carrier = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property GoodsOrigin() As String
        Get
            Return Me._GoodsOrigin
        End Get
        Set
            Me._GoodsOrigin = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property AppOfTheGoods1() As String
        Get
            Return Me._AppOfTheGoods1
        End Get
        Set
            Me._AppOfTheGoods1 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property AppOfTheGoods2() As String
        Get
            Return Me._AppOfTheGoods2
        End Get
        Set
            Me._AppOfTheGoods2 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property PaymentTerm() As String
        Get
            Return Me._PaymentTerm
        End Get
        Set
            Me._PaymentTerm = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property DeliveryTerm() As String
        Get
            Return Me._DeliveryTerm
        End Get
        Set
            Me._DeliveryTerm = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property ShippingTerm() As String
        Get
            Return Me._ShippingTerm
        End Get
        Set
            Me._ShippingTerm = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property InvoiceReference() As String
        Get
            Return Me._InvoiceReference
        End Get
        Set
            Me._InvoiceReference = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property InvoiceReferenceDate() As Integer
        Get
            Return Me._InvoiceReferenceDate
        End Get
        Set
            Me._InvoiceReferenceDate = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property InvoiceReferenceType() As CausalType
        Get
            Return Me._InvoiceReferenceType
        End Get
        Set
            Me._InvoiceReferenceType = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the same list object that the header holds, so adding or removing rows
    ''' through it changes the header directly. The items are structures, so to change a line, read
    ''' it at its index, edit the copy and store it back at the same index.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property Rows() As System.Collections.Generic.List(Of InvoiceRow)
        Get
            Return Me._Rows
        End Get
        Set
            Me._Rows = value
        End Set
    End Property
End Structure

''' <summary>
''' Describes one invoice line. As a structure, it is copied each time it is read from a list or
''' passed by value, so edits to that copy stay local until it is stored back.
''' </summary>
<System.Runtime.Serialization.DataContract()>
Public Structure InvoiceRow

    Private _ProductCode As String

    Private _ProductDesc As String

    Private _RowType As RowType

    Private _UnitOfMeasure As String

    ''' <summary>
    ''' Quantity and price are Decimal, so fractional quantities and amounts are kept exactly. No
    ''' line total is computed here, so any amount must be worked out by the code that consumes the
    ''' row.
    ''' </summary>
    Private _Quantity As Decimal

    Private _Price As Decimal

    ''' <summary>
    ''' The nine numbered discount slots and DiscNC are separate fields, not an array. Each is
    ''' serialized as its own member and defaults to 0, and nothing here applies them to the price
    ''' or combines them.
    ''' </summary>
    Private _Disc01 As Decimal

    Private _Disc02 As Decimal

    Private _Disc03 As Decimal

    Private _Disc04 As Decimal

    Private _Disc05 As Decimal

    Private _Disc06 As Decimal

    Private _Disc07 As Decimal

    Private _Disc08 As Decimal

    Private _Disc09 As Decimal

    Private _DiscNC As Decimal

    ''' <summary>
    ''' Defaults to False, so a row is not flagged unless the caller sets this explicitly.
    ''' </summary>
    Private _FreeSample As Boolean

    ''' <summary>
    ''' Free text like the header's Value; this structure neither parses it nor relates it to Price
    ''' or Quantity.
    ''' </summary>
    Private _Value As String

    ''' <summary>
    ''' The line's VAT code is held independently of the header, so each line can carry its own
    ''' code, and nothing checks it.
    ''' </summary>
    Private _VATCode As String

    Private _Weight As Decimal

    ''' <summary>
    ''' Declared as Decimal rather than an integer type, so a fractional package count can be stored
    ''' and serialized.
    ''' </summary>
    Private _PackagesNumber As Decimal

    <System.Runtime.Serialization.DataMember()>
    Public Property ProductCode() As String
        Get
            Return Me._ProductCode
        End Get
        Set
            Me._ProductCode = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property ProductDesc() As String
        Get
            Return Me._ProductDesc
        End Get
        Set
            Me._ProductDesc = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property RowType() As RowType
        Get
            Return Me._RowType
        End Get
        Set
            Me._RowType = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property UnitOfMeasure() As String
        Get
            Return Me._UnitOfMeasure
        End Get
        Set
            Me._UnitOfMeasure = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Quantity() As Decimal
        Get
            Return Me._Quantity
        End Get
        Set
            Me._Quantity = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Price() As Decimal
        Get
            Return Me._Price
        End Get
        Set
            Me._Price = value
        End Set
    End Property

    ''' <summary>
    ''' Disc01 through Disc09 map one-to-one onto the numbered fields above; changing one never
    ''' affects another.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property Disc01() As Decimal
        Get
            Return Me._Disc01
        End Get
        Set
            Me._Disc01 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Disc02() As Decimal
        Get
            Return Me._Disc02
        End Get
        Set
            Me._Disc02 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Disc03() As Decimal
        Get
            Return Me._Disc03
        End Get
        Set
            Me._Disc03 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Disc04() As Decimal
        Get
            Return Me._Disc04
        End Get
        Set
            Me._Disc04 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Disc05() As Decimal
        Get
            Return Me._Disc05
        End Get
        Set
            Me._Disc05 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Disc06() As Decimal
        Get
            Return Me._Disc06
        End Get
        Set
            Me._Disc06 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Disc07() As Decimal
        Get
            Return Me._Disc07
        End Get
        Set
            Me._Disc07 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Disc08() As Decimal
        Get
            Return Me._Disc08
        End Get
        Set
            Me._Disc08 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Disc09() As Decimal
        Get
            Return Me._Disc09
        End Get
        Set
            Me._Disc09 = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property DiscNC() As Decimal
        Get
            Return Me._DiscNC
        End Get
        Set
            Me._DiscNC = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property FreeSample() As Boolean
        Get
            Return Me._FreeSample
        End Get
        Set
            Me._FreeSample = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Value() As String
        Get
            Return Me._Value
        End Get
        Set
            ' The same case-insensitive rule applies here: value is the setter parameter, so the
            ' incoming text is stored in _Value.
            Me._Value = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property VATCode() As String
        Get
            Return Me._VATCode
        End Get
        Set
            Me._VATCode = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Weight() As Decimal
        Get
            Return Me._Weight
        End Get
        Set
            Me._Weight = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property PackagesNumber() As Decimal
        Get
            Return Me._PackagesNumber
        End Get
        Set
            Me._PackagesNumber = value
        End Set
    End Property
End Structure

''' <summary>
''' A party record shared by the header's nominee and invoicing client. It holds identity codes,
''' contact data and an address, and it validates none of them.
''' </summary>
<System.Runtime.Serialization.DataContract()>
Public Structure Element

    ''' <summary>
    ''' A default Element has Code 0 and every string set to Nothing, so a Code of 0 cannot by
    ''' itself distinguish an unset party from one actually coded 0.
    ''' </summary>
    Private _Code As Integer

    Private _BusinessName As String

    Private _Type As ElementType

    Private _PersonType As PersonType

    ''' <summary>
    ''' The VAT code and the fiscal code are kept as two independent strings; nothing requires
    ''' either one, or both, to be present.
    ''' </summary>
    Private _VATCode As String

    Private _RecipientCode As String

    Private _PecEmail As String

    Private _FiscalCode As String

    Private _Nation As String

    Private _Address As AddressStruct

    <System.Runtime.Serialization.DataMember()>
    Public Property Code() As Integer
        Get
            Return Me._Code
        End Get
        Set
            Me._Code = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property BusinessName() As String
        Get
            Return Me._BusinessName
        End Get
        Set
            Me._BusinessName = value
        End Set
    End Property

    ''' <summary>
    ''' Type is bracketed because it is a reserved word in Visual Basic; the member is serialized as
    ''' Type.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property [Type]() As ElementType
        Get
            Return Me._Type
        End Get
        Set
            Me._Type = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property PersonType() As PersonType
        Get
            Return Me._PersonType
        End Get
        Set
            Me._PersonType = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property VATCode() As String
        Get
            Return Me._VATCode
        End Get
        Set
            Me._VATCode = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property RecipientCode() As String
        Get
            Return Me._RecipientCode
        End Get
        Set
            Me._RecipientCode = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property PecEmail() As String
        Get
            Return Me._PecEmail
        End Get
        Set
            Me._PecEmail = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property FiscalCode() As String
        Get
            Return Me._FiscalCode
        End Get
        Set
            Me._FiscalCode = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Nation() As String
        Get
            Return Me._Nation
        End Get
        Set
            Me._Nation = value
        End Set
    End Property

    ''' <summary>
    ''' The address is replaced as a whole through this setter; the getter returns whatever value
    ''' was last stored.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()>
    Public Property Address() As AddressStruct
        Get
            Return Me._Address
        End Get
        Set
            Me._Address = value
        End Set
    End Property
End Structure
