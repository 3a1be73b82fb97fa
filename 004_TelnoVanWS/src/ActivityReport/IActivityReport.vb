' Declares the WCF REST contract for work reports. All but one operation wrap their answer in a
' GetResult envelope serialized as JSON. WebGet operations without a UriTemplate take their
' arguments from query string parameters of the same name. WebInvoke POST operations without one
' read their argument from the JSON body. Attachment upload and download exchange raw streams
' instead of JSON, so the keys for those operations travel in the UriTemplate.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace ActivityReport
    ''' <summary>Work reports of the mobile app (PegasoMobile.svc/reports).</summary>
    <ServiceContract>
    Public Interface IActivityReport
        ''' <summary>
        ''' DateFrom and DateTo arrive as plain strings; WCF does not parse them as dates.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetReports(query As String, mineOnly As Boolean, DateFrom As String, DateTo As String) As GetResult(Of List(Of ActivityReport))
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetReport(Key As String) As GetResult(Of ActivityReport)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function CreateActivityReport(obj As CreateActivityReportObject) As GetResult(Of ActivityReport)
        ''' <summary>
        ''' StrKey comes from the query string and obj from the JSON body, so one request both names
        ''' the report and carries its changes.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="ModifyActivityReport?StrKey={StrKey}", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function ModifyActivityReport(StrKey As String, obj As UpdateActivityReportObject) As GetResult(Of ActivityReport)
        ''' <summary>
        ''' With no UriTemplate and a single parameter, Key is read from the request body, not from
        ''' the URL.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function DeleteActivityReport(Key As String) As GetResult(Of Boolean)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetActReportConfiguration(employee As String, customer As String) As GetResult(Of ActivityReportConfiguration)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetActReportOptions() As GetResult(Of ActivityReportOptions)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetProjectCustomer(StrProjectKey As String) As GetResult(Of GenericCodeValue(Of String))
        ''' <summary>
        ''' projectKey and date are integers, so a query value that does not parse as one is refused
        ''' before the method runs.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function SearchForWorkorder(query As String, customer As String, projectKey As Integer, [date] As Integer) As GetResult(Of List(Of String))
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetCustomerEmailArresses(customer As String) As GetResult(Of List(Of CustomerContact))
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetReportAttachments(StrReportKey As String) As GetResult(Of List(Of AllegatoRapportino))
        ''' <summary>
        ''' Returns the file bytes themselves instead of a GetResult envelope, so there is no JSON
        ''' wrapper around the answer.
        ''' </summary>
        <OperationContract, WebGet> Function GetReportAttachment(StrReportKey As String, StrKey As String) As IO.Stream
        ''' <summary>
        ''' The stream parameter takes the entire request body, so the report key has to come from
        ''' the URL.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="CreateReportAttachment?StrReportKey={StrReportKey}", ResponseFormat:=WebMessageFormat.Json)> Function CreateReportAttachment(StrReportKey As String, data As IO.Stream) As GetResult(Of AllegatoRapportino)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="ModifyReportAttachment?StrReportKey={StrReportKey}&StrKey={StrKey}", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function ModifyReportAttachment(StrReportKey As String, StrKey As String, objAll As AllegatoRapportino) As GetResult(Of AllegatoRapportino)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="DeleteReportAttachment?StrReportKey={StrReportKey}&StrKey={StrKey}", ResponseFormat:=WebMessageFormat.Json)> Function DeleteReportAttachment(StrReportKey As String, StrKey As String) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="SendReportEmail?StrReportKey={StrReportKey}", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function SendReportEmail(StrReportKey As String, Info As SendMailInfo) As GetResult(Of List(Of String))
    End Interface
End Namespace
