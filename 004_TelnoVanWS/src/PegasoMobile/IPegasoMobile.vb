' Declares the JSON service contract of the mobile app, adding its own operations to those it
' inherits from the human-resources contract. Reads use WebGet, so their parameters arrive as
' query values named after the parameters. Changes use POST, and the operation's single argument
' is the whole JSON body. The operations cover expense notes, notifications and push tokens,
' projects with their activities, attachments and workflow actions, and lookups of users, states,
' parameters and categories. Most answers come wrapped in GetResult, but the expense-note and
' code-value operations return their bare value.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace PegasoMobile
    ''' <summary>Projects, notifications, expense notes and lookups of the mobile app (PegasoMobile.svc; Bearer token, pw-user and pw-device headers).</summary>
    <ServiceContract>
    Public Interface IPegasoMobile
        Inherits HumanResources.IHumanResourcesAPI
        ''' <summary>
        ''' With no UriTemplate the address is getCodeValueList?searchQuery=..., and the answer is a
        ''' bare searchResult, not a GetResult.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getCodeValueList(searchQuery As String) As SelnovanMobile.searchResult
        ''' <summary>
        ''' createNote answers with a notaSpesaSync, while updateNote and deleteNote take the same
        ''' shape and answer only a bare Boolean.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function createNote(note As SelnovanMobile.notaSpesaSync) As SelnovanMobile.notaSpesaSync
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function updateNote(note As SelnovanMobile.notaSpesaSync) As Boolean
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function deleteNote(note As SelnovanMobile.notaSpesaSync) As Boolean
        ''' <summary>
        ''' lastSync travels as a plain string, so no date conversion happens while the request is
        ''' bound.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getNotifications(lastSync As String) As GetResult(Of List(Of Notifica))
        ''' <summary>
        ''' Both read-state calls take the same OperazioneNotifica body and answer a wrapped
        ''' Boolean.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function markAsRead(opNotifica As OperazioneNotifica) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function markAllAsRead(opNotifica As OperazioneNotifica) As GetResult(Of Boolean)
        ''' <summary>
        ''' Id must parse as an Integer; a query such as Id=abc fails while the request is bound,
        ''' before the operation runs.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getNotification(Id As Integer, Program As String) As GetResult(Of Notifica)
        ''' <summary>
        ''' addToken and removeToken take the same OperazioneToken body.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function addToken(opToken As OperazioneToken) As GetResult(Of Boolean)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function removeToken(opToken As OperazioneToken) As GetResult(Of Boolean)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getArgument(code As String) As GetResult(Of Argomento)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getArgumentsCount() As GetResult(Of List(Of ArgumentCount))
        ''' <summary>
        ''' Boolean query values must parse, e.g.
        ''' searchProjects?query=x&amp;assignedToMe=true&amp;closed=false, and an omitted one binds
        ''' as False; Filters and argument pass through as raw strings.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function searchProjects(query As String, argument As String, assignedToMe As Boolean, closed As Boolean, Filters As String) As GetResult(Of List(Of Progetto))
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getProject(Key As Integer) As GetResult(Of Progetto)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getProjectActivities(Project As Integer) As GetResult(Of List(Of Attivita))
        ''' <summary>
        ''' Each project workflow action takes its own operation object and answers a Progetto
        ''' wrapped in GetResult.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function assignProject(assign As OperazioneAssegna) As GetResult(Of Progetto)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function involveUser(involve As OperazioneCoinvolgi) As GetResult(Of Progetto)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function commentProject(comment As OperazioneCommenta) As GetResult(Of Progetto)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function changeProjectStatus(change As OperazioneCambiaStato) As GetResult(Of Progetto)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function changeApproval(change As OperazioneCambiaApprovazione) As GetResult(Of Progetto)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getUsers(exclude As String) As GetResult(Of List(Of Utente))
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getStatuses(currentState As String, closeOnly As Boolean, changeOnly As Boolean) As GetResult(Of List(Of Stato))
        ''' <summary>
        ''' With no RequestFormat the whole request body arrives as an unparsed stream, so its
        ''' layout is left to the operation.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json)> Function uploadProjectAttachment(requestStream As IO.Stream) As GetResult(Of Boolean)
        ''' <summary>
        ''' key comes from the query string through the explicit template, while attachmentData is
        ''' the bare JSON body, e.g. POST updateProjectAttachment?key=12 with the Allegato object as
        ''' the body.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", UriTemplate:="updateProjectAttachment?key={key}", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function updateProjectAttachment(key As Integer, attachmentData As Allegato) As GetResult(Of Boolean)
        ''' <summary>
        ''' Here key is the body itself, a bare JSON number such as 12, not a query value.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function deleteProjectAttachment(key As Integer) As GetResult(Of Boolean)
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getProjectAttachments(Key As Integer) As GetResult(Of List(Of Allegato))
        ''' <summary>
        ''' With no ResponseFormat and a Stream result, the stream's bytes are sent as the response
        ''' body rather than as JSON.
        ''' </summary>
        <OperationContract, WebGet> Function getProjectAttachment(key As Integer) As IO.Stream
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetSubordinateEmployees() As GetResult(Of List(Of GenericCodeValue(Of String)))
        ''' <summary>
        ''' names and the group arguments are plain query strings, and the answers are code/value
        ''' pairs.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetAppParameters(applicaiton As String, parameterGroup As String, names As String) As GetResult(Of List(Of GenericCodeValue(Of String)))
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetAppFunctions(applicaiton As String, functionGroup As String, names As String) As GetResult(Of List(Of GenericCodeValue(Of String)))
        ''' <summary>
        ''' getPopUpConfiguration looks up by name through GET, while getPopUpdata posts a
        ''' PopUpStatoDati body and gets code/value pairs back.
        ''' </summary>
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getPopUpConfiguration(name As String) As GetResult(Of PegasoPortals.ConfigurazionePopUp)
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function getPopUpdata(data As PegasoPortals.PopUpStatoDati) As GetResult(Of List(Of GenericCodeValue(Of String)))
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function GetUnitsOfMeasure() As GetResult(Of List(Of Access.UnitOfMeasure))
        <OperationContract, WebGet(ResponseFormat:=WebMessageFormat.Json)> Function getCategories() As GetResult(Of List(Of Tipologia))
        ''' <summary>
        ''' Like the other workflow actions, the date change answers a wrapped Progetto.
        ''' </summary>
        <OperationContract, WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)> Function ChangeExpectedDates(obj As OperazioneCambiaDatePrevista) As GetResult(Of Progetto)
    End Interface
End Namespace
