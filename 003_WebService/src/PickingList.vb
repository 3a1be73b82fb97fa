' Describes a picking list as a WCF data contract whose properties all carry DataMember, so
' DataContractSerializer writes and reads each one under its own property name. The structure
' holds only data and no logic of its own.
Imports System.ServiceModel
Imports GestioneOrdiniProduzione
Imports PWKernel
Imports TelnoVan

''' <summary>
''' A value type: assigning a PickingList copies its fields, but RowsList is still the same list
''' object, so row edits show through both copies.
''' </summary>
<Runtime.Serialization.DataContract()>
Public Structure PickingList
    ''' <summary>
    ''' As a Structure, a default PickingList has Nothing in every String property and in RowsList,
    ''' zero in each Integer, and False in each Boolean.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ID As String
    <Runtime.Serialization.DataMember()>
    Public Property Key As Integer
    <Runtime.Serialization.DataMember()>
    Public Property Number As String
    ''' <summary>
    ''' ListDate and ListUpdateDate are plain strings, so the type enforces no date format and
    ''' whatever text a caller sets is serialized unchanged.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ListDate As String
    <Runtime.Serialization.DataMember()>
    Public Property ListUpdateDate As String
    <Runtime.Serialization.DataMember()>
    Public Property User As String
    <Runtime.Serialization.DataMember()>
    Public Property UserDescription As String
    <Runtime.Serialization.DataMember()>
    Public Property Description As String
    ''' <summary>
    ''' State, Type, ErrorType and both SiteUse properties default to their enum's zero value,
    ''' whether or not that enum names a member for it.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property State As ListState
    <Runtime.Serialization.DataMember()>
    Public Property Type As ListType
    <Runtime.Serialization.DataMember()>
    Public Property Origin As Integer
    ''' <summary>
    ''' RowsList starts as Nothing, so code that adds or reads rows must first create the list or
    ''' check for Nothing.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property RowsList As List(Of PickingList_Row)
    <Runtime.Serialization.DataMember()>
    Public Property ConfirmExcess As Integer
    <Runtime.Serialization.DataMember()>
    Public Property OriginWarehouse As String
    <Runtime.Serialization.DataMember()>
    Public Property DestinationWarehouse As String
    <Runtime.Serialization.DataMember()>
    Public Property Entity As String
    <Runtime.Serialization.DataMember()>
    Public Property ErrorType As ErrorTypeList
    <Runtime.Serialization.DataMember()>
    Public Property OriginSiteDefault As String
    <Runtime.Serialization.DataMember()>
    Public Property DestinationSiteDefault As String
    <Runtime.Serialization.DataMember()>
    Public Property ConfigurationCode As String
    <Runtime.Serialization.DataMember()>
    Public Property AddNewProduct As Boolean
    <Runtime.Serialization.DataMember()>
    Public Property LimitProductQuantity As Boolean
    <Runtime.Serialization.DataMember()>
    Public Property ExcludeOriginSite As String
    <Runtime.Serialization.DataMember()>
    Public Property ExcludeDestinationSite As String
    <Runtime.Serialization.DataMember()>
    Public Property BlockSameSite As Boolean
    <Runtime.Serialization.DataMember()>
    Public Property CreateLocalList As Boolean
    <Runtime.Serialization.DataMember()>
    Public Property UseWithdrawalPassword As Boolean
    <Runtime.Serialization.DataMember()>
    Public Property OriginSiteUse As SiteUse
    <Runtime.Serialization.DataMember()>
    Public Property DestinationSiteUse As SiteUse
    ''' <summary>
    ''' ChildList and ChildListClosed are independent Integers, and nothing in this structure bounds
    ''' them or ties one to the other.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ChildList As Integer
    <Runtime.Serialization.DataMember()>
    Public Property ChildListClosed As Integer
    <Runtime.Serialization.DataMember()>
    Public Property CurrentPallet As Integer
    <Runtime.Serialization.DataMember()>
    Public Property CurrentParcels As Integer
    ''' <summary>
    ''' Like the other Boolean flags here, ForceNegativityWithdrawal is serialized as False unless a
    ''' caller sets it.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ForceNegativityWithdrawal As Boolean
End Structure
