' Describes one additional list option carried in BarcodeOptions.additionalOptionList: its
' warehouses, sites, entity, list type and origin, plus behaviour switches. As a Structure, each
' value is copied on assignment, so changing an item read from that list alters only the copy
' until it is written back. Every member is an auto-property with no logic.
Namespace Access
    Public Structure AdditionalOption
        <Runtime.Serialization.DataMember()> Public Property Code As String
        <Runtime.Serialization.DataMember()> Public Property OriginWarehouse As String
        <Runtime.Serialization.DataMember()> Public Property DestinationWarehouse As String
        <Runtime.Serialization.DataMember()> Public Property Entity As String
        <Runtime.Serialization.DataMember()> Public Property EntityDescription As String
        <Runtime.Serialization.DataMember()> Public Property Description As String
        ''' <summary>
        ''' ListType and ListOrigin are plain integers with no range enforced here, and an unset
        ''' value is 0.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public Property ListType As Int32
        <Runtime.Serialization.DataMember()> Public Property ListOrigin As Int32
        <Runtime.Serialization.DataMember()> Public Property ListDescription As String
        <Runtime.Serialization.DataMember()> Public Property OriginSite As String
        <Runtime.Serialization.DataMember()> Public Property DestinationSite As String
        <Runtime.Serialization.DataMember()> Public Property LimitQuantity As Boolean
        <Runtime.Serialization.DataMember()> Public Property AddProduct As Boolean
        <Runtime.Serialization.DataMember()> Public Property ExcludeOriginSite As String
        <Runtime.Serialization.DataMember()> Public Property ExcludeDestinationSite As String
        Public Property BlockSameSite As Boolean
        <Runtime.Serialization.DataMember()> Public Property CreateLocalList As Boolean
        <Runtime.Serialization.DataMember()> Public Property ConfirmExcess As Int32
        <Runtime.Serialization.DataMember()> Public Property OriginSiteUse As SiteUse
        <Runtime.Serialization.DataMember()> Public Property DestinationSiteUse As SiteUse
        <Runtime.Serialization.DataMember()> Public Property UseWeight As Boolean
        <Runtime.Serialization.DataMember()> Public Property EnablePackingFunction As Boolean
        <Runtime.Serialization.DataMember()> Public Property UseWithdrawalPassword As Boolean
    End Structure
End Namespace
