' Declares a WCF contract with one JSON GET operation and two JSON POST operations, and both POST
' operations report their outcome as a Boolean.
Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>Sales invoices imported from the web shop (eCommerceService.svc).</summary>
<ServiceContract>
Public Interface IeCommerceService
    <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetTest(Company As Company) As String
    <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendInvoice(Invoice As InvoiceHeader) As Boolean
    ''' <summary>
    ''' Returns the same Boolean result as SendInvoice, but the invoice arrives as a plain string
    ''' instead of a typed InvoiceHeader.
    ''' </summary>
    <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendInvoice_STR(SerializedInvoice As String) As Boolean
End Interface
