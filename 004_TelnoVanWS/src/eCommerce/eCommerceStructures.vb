' Declares the data-contract structures for e-commerce orders: OrderHeader describes an existing
' order together with its shipping state and rows, and OrderHeaderInsert carries the fields needed
' to create one. Each DataMember has no explicit Name, so each property is serialized under its
' own property name.
Namespace eCommerce

    <Runtime.Serialization.DataContract()>
    Public Structure OrderHeader

        <Runtime.Serialization.DataMember()>
        Public Property Key As Integer

        <Runtime.Serialization.DataMember()>
        Public Property DocumentID As String


        <Runtime.Serialization.DataMember()>
        Public Property State As String


        <Runtime.Serialization.DataMember()>
        Public Property OrdNumber As String


        ''' <summary>
        ''' The order date is carried as an Integer rather than a DateTime, and ReferencesDate below
        ''' is held the same way.
        ''' </summary>
        <Runtime.Serialization.DataMember()>
        Public Property OrdDate As Integer


        <Runtime.Serialization.DataMember()>
        Public Property Nominee As String


        <Runtime.Serialization.DataMember()>
        Public Property ShippAddr As String


        <Runtime.Serialization.DataMember()>
        Public Property ShippProgress As ShippingProgress


        <Runtime.Serialization.DataMember()>
        Public Property TrackingNumber As String


        <Runtime.Serialization.DataMember()>
        Public Property Carrier As String


        <Runtime.Serialization.DataMember()>
        Public Property Rows As Generic.List(Of OrderRow)

    End Structure
    <Runtime.Serialization.DataContract()>
    Public Structure OrderHeaderInsert

        <Runtime.Serialization.DataMember()>
        Public Property DocumentID As String

        <Runtime.Serialization.DataMember()>
        Public Property OrdNumber As String

        <Runtime.Serialization.DataMember()>
        Public Property OrdDate As Integer

        <Runtime.Serialization.DataMember()>
        Public Property OrdType As OrderType


        <Runtime.Serialization.DataMember()>
        Public Property OrdOrig As OrderOrigin

        <Runtime.Serialization.DataMember()>
        Public Property OrdCausalType As OrdCausalType


        <Runtime.Serialization.DataMember()>
        Public Property Nominee As Nominee


        <Runtime.Serialization.DataMember()>
        Public Property References As String

        <Runtime.Serialization.DataMember()>
        Public Property ReferencesDate As Integer

        <Runtime.Serialization.DataMember()>
        Public Property PaymentType As TipoPagamento

        ''' <summary>
        ''' Rows uses the same OrderRow type as OrderHeader.Rows, so both structures share one row
        ''' contract.
        ''' </summary>
        <Runtime.Serialization.DataMember()>
        Public Property Rows As Generic.List(Of OrderRow)

    End Structure

End Namespace
