' Describes one product line with a code and four Decimal quantities: quantity, price, weight and
' packings. Each property is marked as a DataMember for serialization.
Namespace eCommerce

Public Structure ReturnRow

    <System.Runtime.Serialization.DataMember()>
    Public Property ProdCode As String
    <System.Runtime.Serialization.DataMember()>
    Public Property Quantity As Decimal
    <System.Runtime.Serialization.DataMember()>
    Public Property Price As Decimal
    <System.Runtime.Serialization.DataMember()>
    Public Property Weight As Decimal
    <System.Runtime.Serialization.DataMember()>
    Public Property Packings As Decimal

End Structure

End Namespace
