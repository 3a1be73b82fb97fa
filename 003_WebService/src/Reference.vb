''' <summary>
''' Describes an order identifier and a return made against an order. OrderId wraps a single
''' identifier string. ReturnDetail pairs an order number and an integer return date with a list of
''' ReturnRow lines, each holding a product code and decimal quantity, price, weight and packing
''' count. The properties only read and write private fields, with no checks.
''' </summary>
<System.Runtime.Serialization.DataContract()>
Public Structure OrderId

    ''' <summary>
    ''' The lowercase name with an underscore is used as is for the property, so it is also the
    ''' member name seen by callers.
    ''' </summary>
    Private _order_id As String

    <System.Runtime.Serialization.DataMember()>
    Public Property order_id() As String
        Get
            Return Me._order_id
        End Get
        Set
            Me._order_id = value
        End Set
    End Property
End Structure

Public Structure ReturnDetail

    Private _OrderNumber As String

    ''' <summary>
    ''' A plain Integer that is 0 when unset; no date format is checked here.
    ''' </summary>
    Private _ReturnDate As Integer

    ''' <summary>
    ''' A default ReturnDetail holds Nothing here, so a list must be assigned before rows are added,
    ''' and copies of the structure share this one list.
    ''' </summary>
    Private _Rows As System.Collections.Generic.List(Of ReturnRow)

    <System.Runtime.Serialization.DataMember()>
    Public Property OrderNumber() As String
        Get
            Return Me._OrderNumber
        End Get
        Set
            Me._OrderNumber = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property ReturnDate() As Integer
        Get
            Return Me._ReturnDate
        End Get
        Set
            Me._ReturnDate = value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()>
    Public Property Rows() As System.Collections.Generic.List(Of ReturnRow)
        Get
            Return Me._Rows
        End Get
        Set
            Me._Rows = value
        End Set
    End Property
End Structure

Public Structure ReturnRow

    Private _ProdCode As String

    Private _Quantity As Decimal

    Private _Price As Decimal

    Private _Weight As Decimal

    ''' <summary>
    ''' Declared as Decimal like weight and quantity, so a fractional packing count is accepted.
    ''' </summary>
    Private _Packings As Decimal

    <System.Runtime.Serialization.DataMember()>
    Public Property ProdCode() As String
        Get
            Return Me._ProdCode
        End Get
        Set
            Me._ProdCode = value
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
    Public Property Packings() As Decimal
        Get
            Return Me._Packings
        End Get
        Set
            Me._Packings = value
        End Set
    End Property
End Structure
