' Declares the handheld warehouse service as a WCF web contract, and every operation answers in
' JSON. Operations marked WebGet have no UriTemplate, so each is called as GET on its own name,
' with one query-string key per parameter named after that parameter. WebInvoke operations without
' a UriTemplate use the default bare body style, so the whole JSON body is the single parameter
' rather than an object that wraps it. The _STR operations take that same kind of payload as one
' JSON string value, and the POSTs with a UriTemplate carry every argument in the query string
' with nothing in the body.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace Warehouse
    ''' <summary>Handheld warehouse operations (Warehouse.svc; Basic "Warehouse" credentials and Company, UserCode, Language headers).</summary>
    <ServiceContract>
    Public Interface IWarehouse
        ''' <summary>
        ''' A call looks like GET CheckInventoryData?InventoryKey=5&amp;WarehouseCode=W1. A key that
        ''' is not a valid integer fails inside WCF before the implementation runs, and the Boolean
        ''' reply is the bare JSON literal true or false.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function CheckInventoryData(InventoryKey As Integer, WarehouseCode As String) As Boolean
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetInternalLot(ExtLotNumber As String, ProductCode As String, EntityCode As String) As String
        ''' <summary>
        ''' TagType is an enum read from the query string, and the list comes back as a JSON array
        ''' of TagConfiguration objects.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetTagFormatList(ProductCode As String, TagType As PWKernel.FunzioniStampe.Tipologia) As List(Of TagConfiguration)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetEntityBusinessName(EntityCode As String) As String
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetAssetInfo(AssetCode As String, AssetLot As String) As GetResult(Of AssetInfo)
        ''' <summary>
        ''' DDTNumber is an Integer, so a document number containing letters cannot be passed here.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function CheckDDTNumber(DDTNumber As Integer) As Boolean
        ' Mono reads one body parameter only (a wrapped body of several fails): CorrectionSite, GenerateTag, BindBarcodeToProduct, Lorrenix_ConvertLabel and LockPickingList take theirs in the query string.
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="CorrectionSite?IntLotNumber={IntLotNumber}&ProductCode={ProductCode}&Quantity={Quantity}&OriginSite={OriginSite}&EmployeeCode={EmployeeCode}&WarehouseStockCorrection={WarehouseStockCorrection}&Warehouse={Warehouse}", ResponseFormat:=WebMessageFormat.Json)> Function CorrectionSite(IntLotNumber As String, ProductCode As String, Quantity As Decimal, OriginSite As String, EmployeeCode As String, WarehouseStockCorrection As Boolean, Warehouse As String) As String
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="GenerateTag?ProductCode={ProductCode}&LotNumber={LotNumber}&TagFormat={TagFormat}&Quantity={Quantity}&TagNumber={TagNumber}&EntityCode={EntityCode}", ResponseFormat:=WebMessageFormat.Json)> Function GenerateTag(ProductCode As String, LotNumber As String, TagFormat As Integer, Quantity As Decimal, TagNumber As Integer, EntityCode As String) As Boolean
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function CheckLotProduct(ProductCode As String, LotNumber As String) As Boolean
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function CheckSiteCode(ConfigurationCode As String, SiteCode As String) As Boolean
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetLastShipPrepInSite(SiteCode As String) As Result
        ''' <summary>
        ''' The body is the Inventory object itself, with its fields at the top level. The reply is
        ''' a JSON array of Inventory_Row items rather than a status value.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendInventory(Inventory As Inventory) As List(Of Inventory_Row)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendMovement(MovementsList As MovementsList) As String
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendPickingList(PickingList As PickingList) As PickingList
        ''' <summary>
        ''' SerializedPickingList arrives as a JSON string literal, so the picking list text must be
        ''' quoted and escaped inside the body. The reply is still a PickingList object, as with
        ''' SendPickingList.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendPickingList_STR(SerializedPickingList As String) As PickingList
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function SearchLotNumber(ProductCode As String) As List(Of String)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetChildListStatus(Key As Integer) As List(Of PickingList)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetShowRoomInfo(Product As String) As ShowRoomInfo
        ''' <summary>
        ''' In SearchOperationType the aliases share the numbers of the EnumMember names. For
        ''' example, Job and SearchJobCode both give 1 and reach the same search, and Stock and
        ''' SiteWarehouseStock both give 3.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetCodeValueList(SearchOperationType As SearchOperationType, StrSearch As String) As Result
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function JobManualCorrection(JobCorrection As JobManualCorrectionItem) As Result
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function ProductionManualCorrection(ProductionCorrection As ProductionOrderCorrectionItem) As Result
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function AssetManualCorrection(AssetInfo As AssetInfo) As GetResult(Of AssetInfo)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function PackingListLabel(PackingLabel As PackingLabel) As Result
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="BindBarcodeToProduct?ProductCode={ProductCode}&Barcode={Barcode}&IsMasterBox={IsMasterBox}", ResponseFormat:=WebMessageFormat.Json)> Function BindBarcodeToProduct(ProductCode As String, Barcode As String, IsMasterBox As Boolean) As String
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="Lorrenix_ConvertLabel?Label={Label}&User={User}", ResponseFormat:=WebMessageFormat.Json)> Function Lorrenix_ConvertLabel(Label As String, User As String) As String
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function setBadged(Badge As Badge) As BadgeResult
        ''' <summary>
        ''' The String reply is sent as one quoted JSON value. GetPickingListDetails, which takes
        ''' the same ListKey parameter, instead returns a PickingList as a JSON object.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetPickingListDetails_STR(ListKey As Integer) As String
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetProduct(ProductCode As String) As Product
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetProductsLike(Code As String) As List(Of Product)
        ''' <summary>
        ''' With no parameters, the call is simply GET GetProductsList with no query string.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetProductsList() As List(Of Product)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetSites() As List(Of String)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetStocks(Product As String, Warehouse As String) As List(Of PickingList_Row_Stock)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetEntityList(ListType As PWKernel.FunzioniMagazzino.TipoListaMovimentazione, Filter As String) As List(Of Entity)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetEntityLoadingList() As List(Of Entity)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetEntity(Code As String) As Entity
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetWarehouses(InventoryKey As Integer) As List(Of String)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetInventoryOpen() As Result
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetAvailableQuantity(IntLotNumber As String, Site As String, ProductCode As String, EntityCode As String, Warehouse As String) As Result
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetOpenLists(Type As PWKernel.FunzioniMagazzino.TipoListaMovimentazione, Code As String) As List(Of PickingList)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetPickingListDetails(ListKey As Integer) As PickingList
        ''' <summary>
        ''' Key is a string taken as the bare body, so the body must be a quoted JSON string such as
        ''' "K1". Unquoted text is not valid JSON and is rejected before the method runs.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function AddPackage(Key As String) As Result
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function MoveSite(Item As ManualHandlingItem) As String
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function CreatePickingList(PickingList As PickingList) As Boolean
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function CreatePickingList_STR(SerializedPickingList As String) As Boolean
        ''' <summary>
        ''' ListKey must parse as an integer, while EmployeeCode is taken as text. The JSON reply is
        ''' true or false.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="LockPickingList?ListKey={ListKey}&EmployeeCode={EmployeeCode}", ResponseFormat:=WebMessageFormat.Json)> Function LockPickingList(ListKey As Integer, EmployeeCode As String) As Boolean
    End Interface
End Namespace
