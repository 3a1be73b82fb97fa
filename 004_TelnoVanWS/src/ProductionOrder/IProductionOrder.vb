' Declares the JSON contract used by production-line devices. GET operations read the started
' order, its serial numbers, detections and device setup, while POST operations start and end
' detections and record screw data. Every answer is wrapped in GetResult.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace ProductionOrder
    ''' <summary>MES devices on the production line (ProductionOrder.svc).</summary>
    <ServiceContract>
    Public Interface IProductionOrder
        ''' <summary>
        ''' With no templates, each GET parameter is a query value of the same name, e.g.
        ''' GetSerialNumbers?OrderKey=5&amp;ProductionPhase=P1; an Integer key that does not parse
        ''' fails before the operation runs.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetProductionOrderStarted(userCode As String) As GetResult(Of Order)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetSerialNumbers(OrderKey As Integer, ProductionPhase As String) As GetResult(Of List(Of SerialNumber))
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetDetenctionStarted(OrderKey As Integer, ProductionPhase As String, SerialNumber As String) As GetResult(Of SerialNumber)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetSerialInfo(DetenctionKey As Integer, SerialCode As String) As GetResult(Of SerialNumber)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function CheckSerialNumber(ProductCode As String, SerialCode As String) As GetResult(Of SerialNumberInformation)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function CheckCorrectSerialNumber(OrderKey As Integer, SerialNumber As String) As GetResult(Of Boolean)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetDeviceInfo(UserCode As String) As GetResult(Of MESConfig)
        ''' <summary>
        ''' StartDetection answers an Integer and EndDetection a Boolean, and both take the same
        ''' Search body.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function StartDetection(Search As Search) As GetResult(Of Integer)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function EndDetection(Search As Search) As GetResult(Of Boolean)
        ''' <summary>
        ''' SaveScrewInfo and WriteAlrorenEOL post the same ScrewInfo body, while
        ''' SetSuccessfulReworking posts a Temp object.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SaveScrewInfo(ScrewInfo As ScrewInfo) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SetSuccessfulReworking(ScrewInfo As Temp) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function WriteAlrorenEOL(ScrewInfo As ScrewInfo) As GetResult(Of Boolean)
    End Interface
End Namespace
