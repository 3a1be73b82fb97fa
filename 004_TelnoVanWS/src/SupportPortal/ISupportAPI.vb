' Declares the routes of the portal's support API with explicit templates. Ticket lists, single
' tickets, configuration, attachments and activities are read by GET, and creation, comments,
' attachments, closing and reopening go by POST. A second contract in the PegasoPortals namespace
' exposes the code-value search.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace SupportPortal
    ''' <summary>Support tickets of the customer portal (Portali.svc/support/..., see PortalSupportClient).</summary>
    <ServiceContract>
    Public Interface ISupportAPI
        ''' <summary>
        ''' Missing query values bind as Nothing, so a request to tickets without query or statuses
        ''' reaches the operation with both set to Nothing.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="tickets?query={query}&statuses={statuses}", ResponseFormat:=WebMessageFormat.Json)>
        Function GetTickets(query As String, statuses As String) As GetResult(Of List(Of TicketInfo))
        ''' <summary>
        ''' Company and Key are path segments, which in these templates must be strings, so Key
        ''' stays a String even where it holds a number.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="ticket/{Company}/{Key}", ResponseFormat:=WebMessageFormat.Json)>
        Function GetTicket(Company As String, Key As String) As GetResult(Of TicketInfo)
        <OperationContract, WebGet(UriTemplate:="configuration", ResponseFormat:=WebMessageFormat.Json)>
        Function GetConfiguration() As GetResult(Of String)
        ''' <summary>
        ''' Answers the raw stream, not JSON.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="attachment/{Company}/{Key}")>
        Function GetAttachments(Company As String, Key As String) As IO.Stream
        ''' <summary>
        ''' The query name is from while the parameter is fromDate, and the template maps one to the
        ''' other, e.g. ticket/C1/42/activities?from=...
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="ticket/{Company}/{stringKey}/activities?from={fromDate}", ResponseFormat:=WebMessageFormat.Json)>
        Function GetActivities(Company As String, stringKey As String, fromDate As String) As GetResult(Of List(Of SupportActivity))
        ''' <summary>
        ''' The raw body is handed over unread, which lets a multipart request carrying
        ''' SupportCreate's data part and files reach the operation.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="ticket", ResponseFormat:=WebMessageFormat.Json)>
        Function CreateTicket(data As IO.Stream) As GetResult(Of TicketInfo)
        ''' <summary>
        ''' content is the whole JSON body, so it is sent as a JSON string literal such as "text".
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="ticket/{Company}/{stringKey}/activity", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)>
        Function AddComment(Company As String, stringKey As String, content As String) As GetResult(Of SupportActivity)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="ticket/{Company}/{stringKey}/attachment", ResponseFormat:=WebMessageFormat.Json)>
        Function AddAttachment(Company As String, stringKey As String, data As IO.Stream) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="ticket/{Company}/{StringKey}/close", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)>
        Function CloseTicket(Company As String, StringKey As String, Data As CloseTicketData) As GetResult(Of Boolean)
        ''' <summary>
        ''' Reopening reads no body; the path alone names the ticket.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="ticket/{Company}/{StringKey}/reopen", ResponseFormat:=WebMessageFormat.Json)>
        Function ReopenTicket(Company As String, StringKey As String) As GetResult(Of Boolean)
    End Interface
End Namespace

Namespace PegasoPortals
    <ServiceContract>
    Public Interface IPegasoPortals
        ''' <summary>
        ''' The template equals the address WebGet would pick by default, and the answer is a bare
        ''' searchResult.
        ''' </summary>
        <OperationContract, WebGet(UriTemplate:="getCodeValueList?searchQuery={searchQuery}", ResponseFormat:=WebMessageFormat.Json)>
        Function getCodeValueList(searchQuery As String) As searchResult
    End Interface
End Namespace
