' Declares two JSON contracts with explicit URI templates. The first reads a project by its r
' query value, gives a company's dashboard approval setup and takes an approval; the second
' receives supplier invoices and their attachments from the marketplace.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace PrjApproval
    ''' <summary>Project approval by an external approver (Basic LoginPassword credentials).</summary>
    <ServiceContract>
    Public Interface IPrjApproval
        ''' <summary>
        ''' The templates fix the addresses as GetProject?r=... and
        ''' GetDashboarDapprovalInfo?Company=..., so the query names are the template's, not the
        ''' method's.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="GetProject?r={r}", ResponseFormat:=WebMessageFormat.Json)>
        Function GetProject(r As String) As Project
        <OperationContract, WebGet(UriTemplate:="GetDashboarDapprovalInfo?Company={Company}", ResponseFormat:=WebMessageFormat.Json)>
        Function GetDashboarDapprovalInfo(Company As String) As DashboardApprovalInfo
        ''' <summary>
        ''' Bare body style: the JSON body is the ApproveProject object itself, not wrapped in a
        ''' property named after the parameter.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="ApproveProject", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)>
        Function ApproveProject(ApprovePrj As ApproveProject) As ApproveResult
    End Interface
End Namespace

Namespace MktPlatform
    ''' <summary>Supplier invoices and attachments queued from the marketplace (Basic MktPlatform credentials).</summary>
    <ServiceContract>
    Public Interface IMktPlatform
        ''' <summary>
        ''' Invoice and attachment are each posted as a separate request, with the object as the
        ''' whole body.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="SendInvoice", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)>
        Function SendInvoice(Invoice As PWKernel.FunzioniFattureFornitore.MktInvoice) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="SendAttachment", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)>
        Function SendAttachment(Attachment As PWKernel.FunzioniFattureFornitore.MktAttachment) As GetResult(Of Boolean)
    End Interface
End Namespace
