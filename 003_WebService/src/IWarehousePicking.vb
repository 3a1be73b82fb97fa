' Declares a WCF contract whose three operations are each called by POST, with JSON in both the
' request and the response body.
Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>Picking lists and inventory sent by handhelds (WarehousePicking.svc).</summary>
<ServiceContract>
Public Interface IWarehousePicking
    <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendPickingList(PickingList As PickingList) As PickingList
    ''' <summary>
    ''' Takes the picking list as a plain string instead of a typed object, but returns the same
    ''' PickingList type as SendPickingList.
    ''' </summary>
    <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendPickingList_STR(SerializedPickingList As String) As PickingList
    ''' <summary>
    ''' Answers with a list of Inventory_Row rather than the Inventory object it received.
    ''' </summary>
    <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendInventory(Inventory As Inventory) As List(Of Inventory_Row)
End Interface
