' Declares the plain value-type records that are passed through the data contract serializer:
' manual stock and job corrections, production order corrections, asset moves, show-room product
' details, inventory photos, and badge and packing-label data. None of the types has any logic.
' Each one is filled by the caller, serialized member by member, and rebuilt on the receiving
' side. No DataMember sets a Name, so each property's own name is its name on the wire, and
' renaming a property changes the contract. A member missing from an incoming message keeps its
' default: Nothing for strings and lists, zero for numbers, and False for Boolean.
Imports System.Runtime.Serialization

Namespace Warehouse

    <DataContract>
    Public Structure ManualCorrectionItem

        <DataMember>
        Public Property CodeID As Integer

        <DataMember>
        Public Property LotNumber As String

        <DataMember>
        Public Property ProductCode As String

        <DataMember>
        Public Property Quantity As Decimal

        <DataMember>
        Public Property OriginSite As String

        <DataMember>
        Public Property ExternaLot As String

        ''' <summary>
        ''' A sender that omits this member produces False, so a message without it is read as if it
        ''' had set False.
        ''' </summary>
        <DataMember>
        Public Property WarehouseStockCorrection As Boolean

        <DataMember>
        Public Property Warehouse As String

    End Structure

    <DataContract>
    Public Structure ShowRoomInfo

        <DataMember>
        Public Property Code As String

        <DataMember>
        Public Property Description As String

        <DataMember>
        Public Property Weight As Decimal

        <DataMember>
        Public Property SizeLength As Decimal

        <DataMember>
        Public Property SizeWidth As Decimal

        <DataMember>
        Public Property SizeHeight As Decimal

        <DataMember>
        Public Property BoxSizeLength As Decimal

        <DataMember>
        Public Property BoxSizeWidth As Decimal

        <DataMember>
        Public Property BoxSizeHeight As Decimal

        <DataMember>
        Public Property BoxWeight As Decimal

        <DataMember>
        Public Property Year As Integer

        <DataMember>
        Public Property MadeIn As String

        <DataMember>
        Public Property MadeInDescription As String

        ''' <summary>
        ''' This is a reference inside a value type. Copying a ShowRoomInfo copies only the
        ''' reference, so both copies share one list, and the list stays Nothing until it is
        ''' assigned.
        ''' </summary>
        <DataMember>
        Public Property Images As List(Of String)

    End Structure


    <DataContract>
    Public Structure InventoryItemPhoto
        <DataMember>
        Public Property CodeID As String

        <DataMember>
        Public Property inventoryID As String

        <DataMember>
        Public Property Image As String

        ''' <summary>
        ''' Held as an Integer rather than a date, so the serializer passes it through as a plain
        ''' number with no date conversion.
        ''' </summary>
        <DataMember>
        Public Property ImageDate As Integer

        <DataMember>
        Public Property User As String
    End Structure

    <DataContract>
    Public Structure JobManualCorrectionItem

        <DataMember>
        Public Property CodeID As Integer

        <DataMember>
        Public Property JobCode As String

        <DataMember>
        Public Property ProductCode As String

        <DataMember>
        Public Property LotNumber As String

        <DataMember>
        Public Property Quantity As Decimal

        <DataMember>
        Public Property Site As String

        <DataMember>
        Public Property Warehouse As String

        <DataMember>
        Public Property OperationType As OperationType

    End Structure

    ''' <summary>
    ''' Same shape as JobManualCorrectionItem, except that an order number takes the place of the
    ''' job code and there is no OperationType member.
    ''' </summary>
    <DataContract>
    Public Structure ProductionOrderCorrectionItem

        <DataMember>
        Public Property CodeID As Integer

        <DataMember>
        Public Property OrderNumber As String

        <DataMember>
        Public Property ProductCode As String

        <DataMember>
        Public Property LotNumber As String

        <DataMember>
        Public Property Quantity As Decimal

        <DataMember>
        Public Property Site As String

        <DataMember>
        Public Property Warehouse As String

    End Structure

    <DataContract>
    Public Structure AssetInfo

        <DataMember>
        Public Property ProductCode As String

        <DataMember>
        Public Property LotNumber As String

        <DataMember>
        Public Property Quantity As Decimal

        <DataMember>
        Public Property Site As String

        <DataMember>
        Public Property Warehouse As String

        <DataMember>
        Public Property Employee As String

        <DataMember>
        Public Property OperationType As OperationType

    End Structure
    'Begin Preweighing
    <DataContract>
    Public Structure Badge

        <DataMember>
        Public Property Badge As String

        <DataMember>
        Public Property UserName As String

    End Structure

    <DataContract>
    Public Structure BadgeResult

        ''' <summary>
        ''' Defaults to False, so a result built without setting this member reads as a failure.
        ''' </summary>
        <DataMember>
        Public Property Success As Boolean

        <DataMember>
        Public Property VisitorData As String

        ''' <summary>
        ''' Passed as text, so its format is whatever the sender writes; nothing in these types
        ''' parses or checks it.
        ''' </summary>
        <DataMember>
        Public Property DateBadge As String

        <DataMember>
        Public Property Message As String

        <DataMember>
        Public Property MessageReturnBadge As String

    End Structure
    <DataContract>
    Public Structure PackingLabel

        ''' <summary>
        ''' Each of these integers is 0 until it is set, and 0 is also what a message that omits
        ''' them yields.
        ''' </summary>
        <DataMember>
        Public Property Pallet As Integer

        <DataMember>
        Public Property Box As Integer

        <DataMember>
        Public Property ConfigurationKey As Integer

    End Structure

    'End Preweighing

End Namespace
