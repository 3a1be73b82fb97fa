Namespace eCommerce

    ''' <summary>
    ''' Header of a shipping preparation, exchanged as a data contract. Because it is a Structure,
    ''' assigning it copies the scalar and nested-structure values, but the copy still points to the
    ''' same Rows list as the original.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure ShippingPreparationHead

        <Runtime.Serialization.DataMember()>
        Property WarehouseCode As String
        <Runtime.Serialization.DataMember()>
        Property NomineeCode As String
        <Runtime.Serialization.DataMember()>
        Property NomineeBusinessName As String
        <Runtime.Serialization.DataMember()>
        Property NomineeAddress As PreparationAddress
        <Runtime.Serialization.DataMember()>
        Property ShipClientBusinessName As String
        <Runtime.Serialization.DataMember()>
        Property ShipClientAddress As PreparationAddress
        <Runtime.Serialization.DataMember()>
        Property PreparationNumber As String
        ''' <summary>
        ''' PreparationDate, DeliveryDate and DDTDate are held as Integer values rather than
        ''' DateTime. CloneToDB copies them unchanged, so nothing here checks or converts them.
        ''' </summary>
        <Runtime.Serialization.DataMember()>
        Property PreparationDate As Integer
        <Runtime.Serialization.DataMember()>
        Property DeliveryDate As Integer
        <Runtime.Serialization.DataMember()>
        Property Carrier As String
        <Runtime.Serialization.DataMember()>
        Property CarrierBusinessName As String
        <Runtime.Serialization.DataMember()>
        Property CarrierAddress As CarrierAddress
        <Runtime.Serialization.DataMember()>
        Property MarkValue As Decimal
        <Runtime.Serialization.DataMember()>
        Property PackagesNumber As Integer
        <Runtime.Serialization.DataMember()>
        Property GrossWeight As Decimal
        <Runtime.Serialization.DataMember()>
        Property NetWeight As Decimal
        <Runtime.Serialization.DataMember()>
        Property Volume As Decimal
        <Runtime.Serialization.DataMember()>
        Property PalletNumber As Integer
        <Runtime.Serialization.DataMember()>
        Property DDTNumber As String
        <Runtime.Serialization.DataMember()>
        Property DDTDate As Integer
        ''' <summary>
        ''' Rows is Nothing when the incoming data has no rows. CloneToDB handles that case, but
        ''' other code reading Rows directly must check for it.
        ''' </summary>
        <Runtime.Serialization.DataMember()>
        Property Rows As List(Of ShippingPreparationRow)

        ''' <summary>
        ''' Builds a copy of the header for storage by copying every member one by one. The three
        ''' address members are structures of strings, so assigning them copies their values. Rows
        ''' is rebuilt rather than assigned, so the result never shares a list with Me.
        ''' </summary>
        Public Function CloneToDB() As ShippingPreparationHead

            Dim Result As New ShippingPreparationHead

            Result.WarehouseCode = Me.WarehouseCode
            Result.NomineeCode = Me.NomineeCode
            Result.NomineeBusinessName = Me.NomineeBusinessName
            Result.NomineeAddress = Me.NomineeAddress
            Result.ShipClientBusinessName = Me.ShipClientBusinessName
            Result.ShipClientAddress = Me.ShipClientAddress
            Result.PreparationNumber = Me.PreparationNumber
            Result.PreparationDate = Me.PreparationDate
            Result.DeliveryDate = Me.DeliveryDate
            Result.Carrier = Me.Carrier
            Result.CarrierBusinessName = Me.CarrierBusinessName
            Result.CarrierAddress = Me.CarrierAddress
            Result.MarkValue = Me.MarkValue
            Result.PackagesNumber = Me.PackagesNumber
            Result.GrossWeight = Me.GrossWeight
            Result.NetWeight = Me.NetWeight
            Result.Volume = Me.Volume
            Result.PalletNumber = Me.PalletNumber
            Result.DDTNumber = Me.DDTNumber
            Result.DDTDate = Me.DDTDate

            ' A new list is created so that changes to the copy's rows cannot reach the caller's
            ' list, and the reverse.
            Result.Rows = New List(Of ShippingPreparationRow)
            ' A head received without rows (Rows is Nothing) gives an empty list in the copy.
            If Me.Rows IsNot Nothing Then
                For Each Riga In Me.Rows
                    ' Each row goes through the row's own CloneToDB, so every stored row has its
                    ' ProductDescription cleared. For example, a head with three rows gives three
                    ' new rows with the same codes and quantities and empty descriptions.
                    Result.Rows.Add(Riga.CloneToDB)
                Next
            End If

            Return Result
        End Function

    End Structure

    <Runtime.Serialization.DataContract()>
    Public Structure ShippingPreparationRow

        <Runtime.Serialization.DataMember()>
        Property RowNumber As Integer
        <Runtime.Serialization.DataMember()>
        Property ProductCode As String
        <Runtime.Serialization.DataMember()>
        Property ProductDescription As String
        <Runtime.Serialization.DataMember()>
        Property Quantity As Decimal
        <Runtime.Serialization.DataMember()>
        Property NetWeight As Decimal
        <Runtime.Serialization.DataMember()>
        Property GrossWeight As Decimal
        ''' <summary>
        ''' Unlike the header's Decimal Volume, a row's Volume is an Integer, and CloneToDB copies
        ''' it as is.
        ''' </summary>
        <Runtime.Serialization.DataMember()>
        Property Volume As Integer
        <Runtime.Serialization.DataMember()>
        Property PalletNumber As Integer
        <Runtime.Serialization.DataMember()>
        Property FreeSample As String

        ''' <summary>
        ''' Copies one row member by member for storage. All members are kept except
        ''' ProductDescription, which is replaced.
        ''' </summary>
        Public Function CloneToDB() As ShippingPreparationRow

            Dim Result As New ShippingPreparationRow

            Result.RowNumber = Me.RowNumber
            Result.ProductCode = Me.ProductCode
            ' The description is set to an empty string rather than copied, so whatever the caller
            ' sent in this member is not carried into the stored row.
            Result.ProductDescription = ""
            Result.Quantity = Me.Quantity
            Result.NetWeight = Me.NetWeight
            Result.GrossWeight = Me.GrossWeight
            Result.Volume = Me.Volume
            Result.PalletNumber = Me.PalletNumber
            Result.FreeSample = Me.FreeSample

            Return Result
        End Function

    End Structure

    ''' <summary>
    ''' Address used for the nominee and the ship-to client. Besides the location fields it also
    ''' carries ZipCode, Email and Phone, which CarrierAddress does not have.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure PreparationAddress

        <Runtime.Serialization.DataMember()>
        Property Address As String
        <Runtime.Serialization.DataMember()>
        Property City As String
        <Runtime.Serialization.DataMember()>
        Property Province As String
        <Runtime.Serialization.DataMember()>
        Property ZipCode As String
        <Runtime.Serialization.DataMember()>
        Property Email As String
        <Runtime.Serialization.DataMember()>
        Property Phone As String

    End Structure

    ''' <summary>
    ''' Carrier address with only street, city and province. It is copied by value into the header's
    ''' clone.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure CarrierAddress

        <Runtime.Serialization.DataMember()>
        Property Address As String
        <Runtime.Serialization.DataMember()>
        Property City As String
        <Runtime.Serialization.DataMember()>
        Property Province As String

    End Structure

    ''' <summary>
    ''' Payment outcome for one order. Paid tells whether the payment succeeded, and PayPalID
    ''' carries the identifier linked to it.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure PaymentNotify

        <Runtime.Serialization.DataMember()>
        Property OrderNumber As String
        <Runtime.Serialization.DataMember()>
        Property Paid As Boolean
        <Runtime.Serialization.DataMember()>
        Property PayPalID As String
        <Runtime.Serialization.DataMember()>
        Property PaymentType As TipoPagamento

    End Structure

    ''' <summary>
    ''' Wrapper whose single list member is serialized under the name tracks, because DataMember
    ''' without a Name uses the property name as written.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure Tracks

        <Runtime.Serialization.DataMember()>
        Property tracks As List(Of Tracking)

    End Structure

    ''' <summary>
    ''' One tracking entry. The lower-case, underscore names are kept as they are so that the
    ''' serialized member names come out as track_number, title and carrier_code.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure Tracking

        <Runtime.Serialization.DataMember()>
        Property track_number As String
        <Runtime.Serialization.DataMember()>
        Property title As String
        <Runtime.Serialization.DataMember()>
        Property carrier_code As String

    End Structure

    ''' <summary>
    ''' Result of an order operation: Esito holds the outcome flag and EsitoDescrizione the text
    ''' that goes with it.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure BONuovoOrdineResult

        <Runtime.Serialization.DataMember()>
        Property Esito As Boolean
        <Runtime.Serialization.DataMember()>
        Property EsitoDescrizione As String

    End Structure

    ''' <summary>
    ''' Credentials as a data contract. The member names username and password are serialized
    ''' exactly as spelled, lower case included.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure LoginDetails

        <Runtime.Serialization.DataMember()>
        Property username As String
        <Runtime.Serialization.DataMember()>
        Property password As String

    End Structure

    ''' <summary>
    ''' Outer level of a nested shape: Items holds a list of Item, each Item holds a list of
    ''' OrderId, and each OrderId holds one order_id string.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure Items

        <Runtime.Serialization.DataMember()>
        Property items As List(Of Item)

    End Structure

    <Runtime.Serialization.DataContract()>
    Public Structure Item

        <Runtime.Serialization.DataMember()>
        Property items As List(Of OrderId)

    End Structure

    ''' <summary>
    ''' Innermost level of the Items shape, carrying a single order_id string.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Public Structure OrderId

        <Runtime.Serialization.DataMember()>
        Property order_id As String

    End Structure

    ''' <summary>
    ''' Return of one order, holding its date and its list of returned rows. ReturnDate is an
    ''' Integer, like the other dates in these structures.
    ''' </summary>
    Public Structure ReturnDetail

        <Runtime.Serialization.DataMember()>
        Property OrderNumber As String
        <Runtime.Serialization.DataMember()>
        Property ReturnDate As Integer
        <Runtime.Serialization.DataMember()>
        Property Rows As List(Of ReturnRow)

    End Structure

End Namespace
