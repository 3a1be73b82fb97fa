' Declares the web-shop service as a WCF web contract that answers in JSON. Lookups are GET calls
' on query-string keys, and the other operations are POSTs whose bare JSON body is the single
' parameter. Each of the four object payloads comes in two forms: the typed object, and an _STR
' twin that takes the same data as one JSON string value.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace eCommerce
    ''' <summary>Web shop: products, orders, payments, shipping and returns (eCommerce.svc; Crypt1/Crypt2 or Authorization headers).</summary>
    <ServiceContract>
    Public Interface IeCommerce
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetProduct(EAN13 As String) As ERPProduct
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetLastUpdatedProducts(since As String) As List(Of ERPProduct)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetClientOrderList(ClientCode As Integer) As List(Of OrderHeader)
        ''' <summary>
        ''' DateFrom and DateTo are integers and OrderType is an enum, all parsed from the query
        ''' string. The reply is a bare JSON number.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetNumberOfOrders(DateFrom As Integer, DateTo As Integer, OrderType As OrderType) As Integer
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendClientOrder(ClientOrder As OrderHeaderInsert) As OperationResult
        ''' <summary>
        ''' The order arrives as a JSON string literal that must be quoted and escaped inside the
        ''' body. The reply is an OperationResult object, as with SendClientOrder.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendClientOrder_STR(SerializedClientOrder As String) As OperationResult
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendPaymentNotify(Notify As PaymentNotify) As OperationResult
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendPaymentNotify_STR(SerializedNotify As String) As OperationResult
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendShippingDetails(ShippingPreparation As ShippingPreparationHead) As Boolean
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendShippingDetails_STR(SerializedShippingPreparation As String) As Boolean
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendReturnsDetails(ReturnsDetails As ReturnDetail) As Boolean
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendReturnsDetails_STR(SerializedReturnsDetails As String) As Boolean
        ''' <summary>
        ''' KAll is the whole body, so the body is a bare JSON number such as 42, not an object.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendShippingPreparationToWarehouse(KAll As Integer) As Boolean
        ''' <summary>
        ''' The body is a JSON array of integers such as [1,2,3], and the reply is again a JSON
        ''' array of integers.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendShippingPreparationsToWarehouse(PrepKey As List(Of Integer)) As List(Of Integer)
    End Interface
End Namespace
