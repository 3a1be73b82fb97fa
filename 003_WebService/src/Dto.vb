' Defines the data contracts the web service exchanges: addresses, shipping preparation heads and
' rows, payment notices, tracking lists, an order result, login details and nested order id lists.
' Every type is a Structure marked DataContract, and each property is serialized under its own
' name. The head's CloneToDB calls each row's CloneToDB to build a copy with a new row list and
' blanked product descriptions. Assigning one of these values copies its fields, but List members
' remain shared references.
Imports System.Runtime.Serialization
Imports TelnoVan
Imports PWKernel
''' <summary>
''' Standalone address with a numeric Code and delivery notes; the shipping preparation head uses
''' PreparationAddress instead, so the two are not interchangeable.
''' </summary>
<DataContract()>
Public Structure Address
    <DataMember>
    Public Property Code As Integer
    <DataMember>
    Public Property Address As String
    <DataMember>
    Public Property City As String
    <DataMember>
    Public Property Province As String
    <DataMember>
    Public Property ZipCode As String
    <DataMember>
    Public Property Phone As String
    <DataMember>
    Public Property Nation As String
    <DataMember>
    Public Property DeliveryNotes As String
End Structure

<DataContract()>
Public Structure ShippingPreparationHead
    <DataMember>
    Public Property WarehouseCode As String
    <DataMember>
    Public Property NomineeCode As String
    <DataMember>
    Public Property NomineeBusinessName As String
    <DataMember>
    Public Property NomineeAddress As PreparationAddress
    <DataMember>
    Public Property ShipClientBusinessName As String
    <DataMember>
    Public Property ShipClientAddress As PreparationAddress
    <DataMember>
    Public Property PreparationNumber As String
    <DataMember>
    Public Property PreparationDate As Integer
    <DataMember>
    Public Property DeliveryDate As Integer
    <DataMember>
    Public Property Carrier As String
    <DataMember>
    Public Property CarrierBusinessName As String
    <DataMember>
    Public Property CarrierAddress As CarrierAddress
    <DataMember>
    Public Property MarkValue As Decimal
    <DataMember>
    Public Property PackagesNumber As Integer
    <DataMember>
    Public Property GrossWeight As Decimal
    <DataMember>
    Public Property NetWeight As Decimal
    <DataMember>
    Public Property Volume As Decimal
    <DataMember>
    Public Property PalletNumber As Integer
    <DataMember>
    Public Property DDTNumber As String
    <DataMember>
    Public Property DDTDate As Integer
    ''' <summary>
    ''' A List is a reference, so a plain copy of this structure shares the same Rows; CloneToDB is
    ''' what gives the copy its own list.
    ''' </summary>
    <DataMember>
    Public Property Rows As List(Of ShippingPreparationRow)

    ''' <summary>
    ''' Copies the head field by field: scalar, string and address values carry over unchanged,
    ''' while Rows is rebuilt. A head whose Rows is Nothing yields a copy with an empty list, so
    ''' Rows on the result is never Nothing.
    ''' </summary>
    Public Function CloneToDB() As ShippingPreparationHead
        Dim destinationHead As New ShippingPreparationHead
        destinationHead.WarehouseCode = WarehouseCode
        destinationHead.NomineeCode = NomineeCode
        destinationHead.NomineeBusinessName = NomineeBusinessName
        destinationHead.NomineeAddress = NomineeAddress
        destinationHead.ShipClientBusinessName = ShipClientBusinessName
        destinationHead.ShipClientAddress = ShipClientAddress
        destinationHead.PreparationNumber = PreparationNumber
        destinationHead.PreparationDate = PreparationDate
        destinationHead.DeliveryDate = DeliveryDate
        destinationHead.Carrier = Carrier
        destinationHead.CarrierBusinessName = CarrierBusinessName
        destinationHead.CarrierAddress = Me.CarrierAddress
        destinationHead.MarkValue = MarkValue
        destinationHead.PackagesNumber = PackagesNumber
        destinationHead.GrossWeight = GrossWeight
        destinationHead.NetWeight = NetWeight
        destinationHead.Volume = Volume
        destinationHead.PalletNumber = PalletNumber
        destinationHead.DDTNumber = DDTNumber
        destinationHead.DDTDate = DDTDate
        destinationHead.Rows = New List(Of ShippingPreparationRow)
        If Rows IsNot Nothing Then
            For Each currentRow As ShippingPreparationRow In Rows
                ' Each row passes through its own CloneToDB, so a head with three rows yields
                ' three new rows in the same order, each with an empty ProductDescription and all
                ' other fields equal.
                destinationHead.Rows.Add(currentRow.CloneToDB)
            Next
        End If
        Return destinationHead
    End Function
End Structure

<DataContract()>
Public Structure ShippingPreparationRow
    <DataMember>
    Public Property RowNumber As Integer
    <DataMember>
    Public Property ProductCode As String
    <DataMember>
    Public Property ProductDescription As String
    <DataMember>
    Public Property Quantity As Decimal
    <DataMember>
    Public Property NetWeight As Decimal
    <DataMember>
    Public Property GrossWeight As Decimal
    <DataMember>
    Public Property Volume As Integer
    <DataMember>
    Public Property PalletNumber As Integer
    <DataMember>
    Public Property FreeSample As String

    ''' <summary>
    ''' Copies every field of the row except ProductDescription, which is set to an empty string
    ''' instead of being carried over.
    ''' </summary>
    Public Function CloneToDB() As ShippingPreparationRow
        Dim destinationRow As New ShippingPreparationRow
        destinationRow.RowNumber = RowNumber
        destinationRow.ProductCode = ProductCode
        destinationRow.ProductDescription = ""
        destinationRow.Quantity = Quantity
        destinationRow.NetWeight = NetWeight
        destinationRow.GrossWeight = GrossWeight
        destinationRow.Volume = Volume
        destinationRow.PalletNumber = PalletNumber
        destinationRow.FreeSample = FreeSample
        Return destinationRow
    End Function
End Structure

<DataContract()>
Public Structure PreparationAddress
    <DataMember>
    Public Property Address As String
    <DataMember>
    Public Property City As String
    <DataMember>
    Public Property Province As String
    <DataMember>
    Public Property ZipCode As String
    <DataMember>
    Public Property Email As String
    <DataMember>
    Public Property Phone As String
End Structure

<DataContract()>
Public Structure CarrierAddress
    <DataMember>
    Public Property Address As String
    <DataMember>
    Public Property City As String
    <DataMember>
    Public Property Province As String
End Structure

<DataContract()>
Public Structure PaymentNotify
    <DataMember>
    Public Property OrderNumber As String
    <DataMember>
    Public Property Paid As Boolean
    <DataMember>
    Public Property PayPalID As String
    <DataMember>
    Public Property PaymentType As TipoPagamento
End Structure

''' <summary>
''' DataMember sets no Name here, so the lowercase property names tracks, track_number and
''' carrier_code are the exact serialized names; renaming a property changes the wire format.
''' </summary>
<DataContract()>
Public Structure Tracks
    <DataMember>
    Public Property tracks As List(Of Tracking)
End Structure

<DataContract()>
Public Structure Tracking

    <DataMember>
    Public Property track_number As String
    <DataMember>
    Public Property title As String
    <DataMember>
    Public Property carrier_code As String
End Structure



''' <summary>
''' Esito carries the true or false outcome and EsitoDescrizione its accompanying text; nothing here
''' ties one to the other.
''' </summary>
<DataContract()>
Public Structure BONuovoOrdineResult
    <DataMember>
    Public Property Esito As Boolean
    <DataMember>
    Public Property EsitoDescrizione As String
End Structure

<DataContract()>
Public Structure LoginDetails
    <DataMember>
    Public Property username As String

    <DataMember>
    Public Property password As String
End Structure

''' <summary>
''' Items and Item both expose a property called items: the outer one holds Item values, and each
''' Item holds a list of OrderId, giving two levels of nesting in the serialized form.
''' </summary>
<DataContract()>
Public Structure Items
    <DataMember>
    Public Property items As List(Of Item)
End Structure

<DataContract()>
Public Structure Item
    <DataMember>
    Public Property items As List(Of OrderId)
End Structure
