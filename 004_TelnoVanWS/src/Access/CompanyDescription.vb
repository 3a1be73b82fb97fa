' Carries one company's settings as a single value: its key, code, description and color, a long
' set of on/off switches for warehouse, picking, loading, inventory and correction features, and
' parameters for inventory, tag reading and lots. Each property is marked as a data member for
' serialization. The structure holds no logic, so any checking or use of these values happens in
' the code that reads them.
Imports System.Runtime.Serialization 

Namespace Access
''' <summary>
''' As a structure it is copied on each assignment or pass by value, but its List properties are
''' references, so copies share the same list objects. A new instance starts with every Boolean
''' False, every number zero, and strings and lists Nothing.
''' </summary>
Public Structure CompanyDescription
    <DataMember> Public Property Key As Integer
    <DataMember> Public Property Code As String
    <DataMember> Public Property Description As String
    <DataMember> Public Property Color As String
    <DataMember> Public Property EnablePickingList As Boolean
    <DataMember> Public Property EnableLoadingList As Boolean
    <DataMember> Public Property EnablePickingJobList As Boolean
    <DataMember> Public Property EnableLoadingJobList As Boolean
    <DataMember> Public Property EnableExternalLogistic As Boolean
    <DataMember> Public Property EnableCheckList As Boolean
    <DataMember> Public Property EnableManualCorrection As Boolean
    <DataMember> Public Property EnableAssetManualCorrection As Boolean
    <DataMember> Public Property EnablePickJobManualCorrection As Boolean
    <DataMember> Public Property EnableLoadJobManualCorrection As Boolean
    <DataMember> Public Property EnableLoadProductionManualCorrection As Boolean
    <DataMember> Public Property EnableManualMovimentation As Boolean
    <DataMember> Public Property EnableInventory As Boolean
    <DataMember> Public Property EnableProductSearch As Boolean
    <DataMember> Public Property EnableCreationTag As Boolean
    <DataMember> Public Property EnableSaleSetUp As Boolean
    <DataMember> Public Property EnableProductionOrders As Boolean
    <DataMember> Public Property EnableThirdPartyOrders As Boolean
    <DataMember> Public Property EnableWarehouse As Boolean
    <DataMember> Public Property EnableLoadThirdParty As Boolean
    <DataMember> Public Property EnableLoadingPurchases As Boolean
    <DataMember> Public Property MandatorySite As Boolean
    <DataMember> Public Property EnableWarehouseStockCorrection As Boolean
    <DataMember> Public Property UseWithdrawalPassword As Boolean
    ''' <summary>
    ''' Kept as a plain string next to UseWithdrawalPassword; nothing here links the two values.
    ''' </summary>
    <DataMember> Public Property WithdrawalPassword As String
    ''' <summary>
    ''' Nothing until assigned, so readers must handle a missing list as well as an empty one.
    ''' </summary>
    <DataMember> Public Property AdditionalOptionList As List(Of AdditionalOption)
    <DataMember> Public Property BaseUnitOfMeasure As String
    <DataMember> Public Property UnitOfMeasure As List(Of UnitOfMeasure)
    <DataMember> Public Property EnableCommercialReturns As Boolean
    <DataMember> Public Property EnableShowRoom As Boolean
    <DataMember> Public Property RequireInventoryPhoto As Warehouse.RequireInventoryPhoto
    <DataMember> Public Property InventoryNotResetSite As Boolean
    <DataMember> Public Property InventoryMaxProductLength As Integer
    <DataMember> Public Property InventoryRequireUM As Boolean
    <DataMember> Public Property EnablePairBarcodeProduct As Boolean
    <DataMember> Public Property EnableShipPreparation As Boolean
    <DataMember> Public Property TagReadingType As TagReadingType
    ''' <summary>
    ''' Decimal, so fractional quantities can be held.
    ''' </summary>
    <DataMember> Public Property TagReadingQuantity As Decimal
    <DataMember> Public Property LotLength As Integer
    <DataMember> Public Property AlphanumericLot As Boolean
End Structure

End Namespace
