' Holds one company's settings as a plain value type: identifying and display fields, many Boolean
' switches that turn single features on or off, and a few parameters for inventory, tag reading
' and lot codes. It has no methods, so callers read and write the properties directly. The Login
' structure carries a list of these, one per company.
Imports System.Runtime.Serialization
Imports PWKernel
Imports PWKernel.PWXmlLib

''' <summary>
''' Being a Structure, assigning it copies its fields, but both copies still share the same List
''' instances held by the list properties.
''' </summary>
Public Structure CompanyDescription

#Region "Proprieta'"
    <DataMember> Public Property Key As Integer
    <DataMember> Public Property Code As String
    <DataMember> Public Property Description As String
    <DataMember> Public Property Color As String

    <DataMember> Public Property EnablePickingList As Boolean
    <DataMember> Public Property EnableLoadingList As Boolean
    <DataMember> Public Property EnablePickingJobList As Boolean
    <DataMember> Public Property EnableLoadingJobList As Boolean
    <DataMember> Public Property EnableExternalLogistic As Boolean
    <DataMember> Public Property EnableCheckList As Boolean 'Nuovo
    <DataMember> Public Property EnableManualCorrection As Boolean

    <DataMember> Public Property EnableAssetManualCorrection As Boolean
    <DataMember> Public Property EnablePickJobManualCorrection As Boolean
    <DataMember> Public Property EnableLoadJobManualCorrection As Boolean
    <DataMember> Public Property EnableLoadProductionManualCorrection As Boolean

    <DataMember> Public Property EnableManualMovimentation As Boolean 'Movimentazione manuale ha il tasto + sulla basket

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
    ''' Nothing in this structure links this value to the UseWithdrawalPassword switch, so callers
    ''' must check that switch themselves before relying on the password.
    ''' </summary>
    <DataMember> Public Property WithdrawalPassword As String

    ''' <summary>
    ''' In a new structure both list properties start as Nothing, so callers must create the list
    ''' before adding items.
    ''' </summary>
    <DataMember> Public Property AdditionalOptionList As List(Of AdditionalOption)

    <DataMember> Public Property BaseUnitOfMeasure As String
    <DataMember> Public Property UnitOfMeasure As List(Of UnitOfMeasure)

    <DataMember> Public Property EnableCommercialReturns As Boolean

    <DataMember> Public Property EnableShowRoom As Boolean

    <DataMember> Public Property RequireInventoryPhoto As RequireInventoryPhoto

    'Inventario Parametri
    <DataMember> Public Property InventoryNotResetSite() As Boolean
    ''' <summary>
    ''' Defaults to 0 when not set, like the other Integer fields.
    ''' </summary>
    <DataMember> Public Property InventoryMaxProductLength() As Integer
    <DataMember> Public Property InventoryRequireUM() As Boolean

    'Associazione barcode senza associare il prodotto alla dima 
    <DataMember> Public Property EnablePairBarcodeProduct As Boolean

    <DataMember> Public Property EnableShipPreparation As Boolean

    <DataMember> Public Property TagReadingType As TagReadingType
    <DataMember> Public Property TagReadingQuantity As Decimal

    <DataMember> Public Property LotLength As Integer
    <DataMember> Public Property AlphanumericLot As Boolean
#End Region

End Structure
