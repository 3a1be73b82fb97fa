' Defines the shapes of data the web service exchanges, each a plain holder with no behaviour,
' marked for data-contract serialization. User nests its companies and their groups, plus an
' active UserAccess. UserAccess in turn carries a BarcodeOptions bundle and the AvailableApp menu,
' each entry listing App routes. The Structure types describe access devices and their users,
' cards, access points and errors, as well as device log events, job and notification payloads,
' and order headers. No type holds shared state or needs calls in a given order; the caller or the
' serializer fills every member.
Imports System.Runtime.Serialization

''' <summary>
''' Members without a Name argument are serialized under their field names, so the lowercase
''' spelling here is what clients see, and renaming a field changes the contract.
''' </summary>
<DataContract()>
Public Class User
    <DataMember()>
    Public code As String
    <DataMember()>
    Public username As String
    <DataMember()>
    Public name As String
    <DataMember()>
    Public surname As String
    <DataMember()>
    Public color As String
    <DataMember()>
    Public passwordExpired As Boolean
    <DataMember()>
    Public userLocked As Boolean
    <DataMember()>
    Public language As String
    <DataMember()>
    Public webServiceVersion As String
    <DataMember()>
    Public companies As List(Of AccessCompany)
    <DataMember()>
    Public activeAccess As UserAccess
End Class

''' <summary>
''' This class has no DataContract attribute, so the DataContract serializers treat it as a plain
''' type and include every public field; the DataMember marks do not decide which members go out.
''' </summary>
Public Class AccessCompany
    <DataMember>
    Public code As String
    <DataMember>
    Public description As String
    <DataMember>
    Public color As String
    <DataMember>
    Public groups As List(Of AccessGroup)
End Class

''' <summary>
''' Like AccessCompany, this class has no DataContract attribute, so it is serialized as a plain
''' type with all its public fields.
''' </summary>
Public Class AccessGroup
    <DataMember>
    Public code As String
    <DataMember>
    Public description As String
    ''' <summary>
    ''' The brackets only escape the keyword; the serialized member name is default.
    ''' </summary>
    <DataMember>
    Public [default] As Boolean
End Class

''' <summary>
''' Company and group are held as flat code, description and colour strings, not as AccessCompany or
''' AccessGroup references.
''' </summary>
<DataContract()>
Public Class UserAccess
    <DataMember()>
    Public token As String
    <DataMember()>
    Public company As String
    <DataMember()>
    Public companyDescription As String
    <DataMember()>
    Public companyColor As String
    <DataMember()>
    Public [group] As String
    <DataMember()>
    Public groupDescription As String
    <DataMember()>
    Public barcodeScannerOpt As BarcodeOptions
    <DataMember()>
    Public availableApps As List(Of AvailableApp)
End Class

''' <summary>
''' This class is also serialized as a plain type. Any flag missing from incoming data stays False,
''' and any missing list stays Nothing.
''' </summary>
Public Class BarcodeOptions
    <DataMember()>
    Public enablePickingList As Boolean
    <DataMember()>
    Public enableLoadingList As Boolean
    <DataMember()>
    Public enablePickingJobList As Boolean
    <DataMember()>
    Public enableLoadingJobList As Boolean
    <DataMember()>
    Public enableExternalLogistic As Boolean
    <DataMember()>
    Public enableCheckList As Boolean
    <DataMember()>
    Public enableManualCorrection As Boolean
    <DataMember()>
    Public enableAssetManualCorrection As Boolean
    <DataMember()>
    Public enablePickJobManualCorrection As Boolean
    <DataMember()>
    Public enableLoadJobManualCorrection As Boolean
    <DataMember()>
    Public enableManualMovimentation As Boolean
    <DataMember()>
    Public enableInventory As Boolean
    <DataMember()>
    Public enableProductSearch As Boolean
    <DataMember()>
    Public enableCreationTag As Boolean
    <DataMember()>
    Public enableSaleSetUp As Boolean
    <DataMember()>
    Public enableProductionOrders As Boolean
    <DataMember()>
    Public enableThirdPartyOrders As Boolean
    <DataMember()>
    Public enableWarehouse As Boolean
    <DataMember()>
    Public enableLoadThirdParty As Boolean
    <DataMember()>
    Public enableLoadingPurchases As Boolean
    <DataMember()>
    Public mandatorySite As Boolean
    <DataMember()>
    Public enableWarehouseStockCorrection As Boolean
    <DataMember()>
    Public useWithdrawalPassword As Boolean
    <DataMember()>
    Public withdrawalPassword As String
    <DataMember()>
    Public additionalOptionList As List(Of AdditionalOption)
    <DataMember()>
    Public baseUnitOfMeasure As String
    <DataMember()>
    Public unitOfMeasure As List(Of UnitOfMeasure)
    <DataMember()>
    Public enableCommercialReturns As Boolean
    <DataMember()>
    Public enableShowRoom As Boolean
    <DataMember()>
    Public requireInventoryPhoto As RequireInventoryPhoto
    <DataMember()>
    Public inventoryNotResetSite As Boolean
    ''' <summary>
    ''' This Integer defaults to 0 when unset, and this class checks no range on it.
    ''' </summary>
    <DataMember()>
    Public inventoryMaxProductLength As Integer
    <DataMember()>
    Public inventoryRequireUM As Boolean
End Class

''' <summary>
''' Each entry holds its own routeName and colour next to the nested App list, so a menu entry and
''' its applications carry separate routes.
''' </summary>
<DataContract()>
Public Class AvailableApp
    <DataMember()>
    Public argument As String
    <DataMember()>
    Public color As String
    <DataMember()>
    Public singleApp As Boolean
    <DataMember()>
    Public routeName As String
    <DataMember()>
    Public applications As List(Of App)
End Class

<DataContract()>
Public Class App
    <DataMember()>
    Public title As String
    <DataMember()>
    Public routeName As String
End Class

''' <summary>
''' Because this is a Structure, it is copied on assignment; changing a copy read out of a list
''' leaves the element in the list unchanged. Properties without a modifier are Public in VB.
''' </summary>
<DataContract()>
Public Structure AccessDevice
    <DataMember()>
    Property Code As String
    <DataMember()>
    Property Description As String
    <DataMember()>
    Property IPAddress As String
    <DataMember()>
    Property DeviceState As PWKernel.FunzioniGestioneAccessiHR.StatoDispositivo
    <DataMember()>
    Public Property SerialNumber As String
    <DataMember()>
    Public Property MacAddress As String
End Structure


''' <summary>
''' The Name argument makes this serialize under the contract name Access instead of
''' AccessDeviceConf.
''' </summary>
<DataContract(Name:="Access")>
Public Structure AccessDeviceConf
    <DataMember()>
    Property card As List(Of String)
    <DataMember()>
    Property accessPoints As List(Of AccessPoint)
End Structure

<DataContract()>
Public Structure AccessPoint
    <DataMember()>
    Property enabled As Boolean
    <DataMember()>
    Property profiles As String
End Structure

''' <summary>
''' This serializes under the contract name User, the same name the User class carries.
''' </summary>
<DataContract(Name:="User")>
Public Structure AccessDeviceUser
    <DataMember()>
    Property uuid As String
    <DataMember()>
    Property name As String
    <DataMember()>
    Property email As String
    <DataMember()>
    Property access As AccessDeviceConf
    <DataMember()>
    Property errors As List(Of [Error])
End Structure


''' <summary>
''' Error is a VB keyword, hence the brackets; the contract name stays Error.
''' </summary>
<DataContract()>
Public Structure [Error]
    <DataMember()>
    Property code As String
    <DataMember()>
    Property description As String
End Structure

''' <summary>
''' This pairs the LogEvento records with the code of the device they belong to.
''' </summary>
<DataContract()>
Public Structure RispostaEvents
    'Risposta Logs
    <DataMember()>
    Property events As List(Of LogEvento)
    <DataMember()>
    Property deviceCode As String
End Structure

''' <summary>
''' The three time values are carried as raw Long numbers, and this type does no conversion between
''' utcTime, tzShift and upTime.
''' </summary>
<DataContract()>
Public Structure LogEvento
    <DataMember()>
    Property id As Long
    <DataMember()>
    Property tzShift As Long
    <DataMember()>
    Property utcTime As Long
    <DataMember()>
    Property upTime As Long
    <DataMember()>
    Property [event] As String
    <DataMember()>
    Property params As LogParam
End Structure


<DataContract()>
Public Structure LogParam
    <DataMember()>
    Property ap As Long
    <DataMember()>
    Property session As Long
    <DataMember()>
    Property name As String
    <DataMember()>
    Property uuid As String
    <DataMember()>
    Property uid As String
End Structure

<DataContract()>
Public Structure PegasoParameters
    <DataMember()>
    Property code As String
    ''' <summary>
    ''' Because this is declared As Object, the runtime type of value must be a primitive or a known
    ''' type, or data-contract serialization of it fails.
    ''' </summary>
    <DataMember()>
    Property value As Object
End Structure

<DataContract()>
Public Structure PegasoJob
    <DataMember()>
    Property taskKey As String
    <DataMember()>
    Property jobState As PWKernel.FunzioniPegasoWeb.jobsState
End Structure

<DataContract()>
Public Structure Notify
    <DataMember()>
    Property title As String
    <DataMember()>
    Property body As String
    <DataMember()>
    Property users As String
End Structure

''' <summary>
''' Unlike the classes above, these members are PascalCase, so the serialized names are PascalCase
''' too; the brackets are escapes and do not change the names.
''' </summary>
<DataContract()>
Public Structure OrderHeader
    <DataMember>
    Public Property [Key] As Integer
    <DataMember>
    Public Property [DocumentID] As String
    <DataMember>
    Public Property [State] As String
    <DataMember>
    Public Property [OrdNumber] As String
    <DataMember>
    Public Property [OrdDate] As Integer
    <DataMember>
    Public Property [Nominee] As String
    <DataMember>
    Public Property [ShippAddr] As String
    <DataMember>
    Public Property [ShippProgress] As ShippingProgress
    <DataMember>
    Public Property TrackingNumber As String
    <DataMember>
    Public Property [Carrier] As String
    ''' <summary>
    ''' In a default OrderHeader, Rows is Nothing rather than an empty list, and it serializes as
    ''' null until a list is assigned.
    ''' </summary>
    <DataMember>
    Public Property [Rows] As List(Of OrderRow)
End Structure
