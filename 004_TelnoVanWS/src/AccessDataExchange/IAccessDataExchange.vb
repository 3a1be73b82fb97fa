' Declares a WCF REST service contract in which each operation becomes an HTTP endpoint at the
' relative path in its UriTemplate, exchanging JSON in both directions. The GET operations take
' either nothing or one query-string value. The PUT operations and most POST operations take a
' single object deserialized from the request body. Every operation returns its payload inside
' GetResult(Of T), so clients unpack one envelope shape whatever the data type is. Bare body style
' means the request body is the parameter object itself and the response is the GetResult
' serialized directly, with no wrapper element around either.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace AccessDataExchange
<ServiceContract()>
Public Interface IAccessDataExchange

    ''' <summary>
    ''' Takes no input; the list of parameters comes back inside the GetResult envelope at the fixed
    ''' path GetParameters.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="GET",
                 ResponseFormat:=WebMessageFormat.Json,
                 RequestFormat:=WebMessageFormat.Json,
                 UriTemplate:="GetParameters",
                 BodyStyle:=WebMessageBodyStyle.Bare)>
    Function GetParameters() As GetResult(Of List(Of PegasoParameters))

    <OperationContract()>
    <WebInvoke(Method:="GET",
        ResponseFormat:=WebMessageFormat.Json,
        RequestFormat:=WebMessageFormat.Json,
        UriTemplate:="GetAccessDevices",
        BodyStyle:=WebMessageBodyStyle.Bare)>
    Function GetAccessDevices() As GetResult(Of List(Of AccessDevice))

    ''' <summary>
    ''' The {DeviceCode} placeholder binds the query-string value to the parameter, so a call looks
    ''' like GetUserToUpload?DeviceCode=X; if the query value is omitted, the argument arrives as
    ''' Nothing.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="GET",
     ResponseFormat:=WebMessageFormat.Json,
     RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="GetUserToUpload?DeviceCode={DeviceCode}",
     BodyStyle:=WebMessageBodyStyle.Bare)>
    Function GetUserToUpload(ByVal DeviceCode As String) As GetResult(Of List(Of AccessDeviceUser))

    <OperationContract()>
    <WebInvoke(Method:="GET",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
    UriTemplate:="GetFilterEvent",
    BodyStyle:=WebMessageBodyStyle.Bare)>
    Function GetFilterEvent() As GetResult(Of String)

    ''' <summary>
    ''' The answer is a single Boolean wrapped in the envelope, not a list.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="GET",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
    UriTemplate:="CheckLastChanges",
    BodyStyle:=WebMessageBodyStyle.Bare)>
    Function CheckLastChanges() As GetResult(Of Boolean)

    ''' <summary>
    ''' Because the body style is Bare, the JSON body must be the AccessDevice object itself, not an
    ''' object with an AccessDevice property holding it.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="PUT",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
    UriTemplate:="UpdateDeviceInfo",
    BodyStyle:=WebMessageBodyStyle.Bare)>
    Function UpdateDeviceInfo(ByVal AccessDevice As AccessDevice) As GetResult(Of Boolean)

    ''' <summary>
    ''' Uses the same Bare PUT pattern as UpdateDeviceInfo, with one AccessDeviceUser as the whole
    ''' body.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="PUT",
     ResponseFormat:=WebMessageFormat.Json,
     RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="UpdateUsersInfo",
     BodyStyle:=WebMessageBodyStyle.Bare)>
    Function UpdateUsersInfo(ByVal User As AccessDeviceUser) As GetResult(Of Boolean)

    <OperationContract()>
    <WebInvoke(Method:="PUT",
     ResponseFormat:=WebMessageFormat.Json,
     RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="UpdateJobMonitor",
     BodyStyle:=WebMessageBodyStyle.Bare)>
    Function UpdateJobMonitor(ByVal PegasoJob As PegasoJob) As GetResult(Of Boolean)

    ''' <summary>
    ''' This POST declares no parameter, so nothing from the request body is bound to an argument.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
    UriTemplate:="ManageVisitorBadge",
    BodyStyle:=WebMessageBodyStyle.Bare)>
    Function ManageVisitorBadge() As GetResult(Of Boolean)

    ''' <summary>
    ''' The request body deserializes directly into one RispostaEvents object.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST",
     ResponseFormat:=WebMessageFormat.Json,
     RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="ManageLogEvents",
     BodyStyle:=WebMessageBodyStyle.Bare)>
    Function ManageLogEvents(ByVal Events As RispostaEvents) As GetResult(Of Boolean)


    ''' <summary>
    ''' Like ManageVisitorBadge, this is a POST with no bound body parameter.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
    UriTemplate:="ManageVisitorAccess",
    BodyStyle:=WebMessageBodyStyle.Bare)>
    Function ManageVisitorAccess() As GetResult(Of Boolean)


    ''' <summary>
    ''' Returns an Integer in the envelope, unlike the insert and update operations here that return
    ''' Boolean.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST",
     ResponseFormat:=WebMessageFormat.Json,
     RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="InsertJobMonitor",
     BodyStyle:=WebMessageBodyStyle.Bare)>
    Function InsertJobMonitor() As GetResult(Of Integer)

    <OperationContract()>
    <WebInvoke(Method:="POST",
  ResponseFormat:=WebMessageFormat.Json,
  RequestFormat:=WebMessageFormat.Json,
  UriTemplate:="InsertNotify",
  BodyStyle:=WebMessageBodyStyle.Bare)>
    Function InsertNotify(ByVal Notify As Notify) As GetResult(Of Boolean)

    ''' <summary>
    ''' Clients must call this literal path, spelled GetConctactPersons, since routing matches the
    ''' UriTemplate text.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="GET",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
    UriTemplate:="GetConctactPersons",
    BodyStyle:=WebMessageBodyStyle.Bare)>
    Function GetConctactPersons() As GetResult(Of List(Of String))


    ''' <summary>
    ''' SearchString is taken from the query string in the same way as DeviceCode above.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="GET",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
    UriTemplate:="GetVisitorPresent?SearchString={SearchString}",
    BodyStyle:=WebMessageBodyStyle.Bare)>
    Function GetVisitorPresent(ByVal SearchString As String) As GetResult(Of List(Of VisitorData))

    ''' <summary>
    ''' Shares its parameter binding and return type with GetVisitorPresent and differs only in
    ''' route.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="GET",
    ResponseFormat:=WebMessageFormat.Json,
    RequestFormat:=WebMessageFormat.Json,
    UriTemplate:="GetValidVisitor?SearchString={SearchString}",
    BodyStyle:=WebMessageBodyStyle.Bare)>
    Function GetValidVisitor(ByVal SearchString As String) As GetResult(Of List(Of VisitorData))


    <OperationContract()>
    <WebInvoke(Method:="POST",
     ResponseFormat:=WebMessageFormat.Json,
     RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="InsertNewEntry",
     BodyStyle:=WebMessageBodyStyle.Bare)>
    Function InsertNewEntry(ByVal VisitorEntry As VisitorEntry) As GetResult(Of Boolean)

    ''' <summary>
    ''' EntryValidation, ExitValidation and setBadged each take a VisitorData body and return a
    ''' VisitorData in the envelope rather than a flag.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST",
     ResponseFormat:=WebMessageFormat.Json,
     RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="EntryValidation",
     BodyStyle:=WebMessageBodyStyle.Bare)>
    Function EntryValidation(ByVal VisitorData As VisitorData) As GetResult(Of VisitorData)

    <OperationContract()>
    <WebInvoke(Method:="POST",
     ResponseFormat:=WebMessageFormat.Json,
     RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="ExitValidation",
     BodyStyle:=WebMessageBodyStyle.Bare)>
    Function ExitValidation(ByVal VisitorData As VisitorData) As GetResult(Of VisitorData)


    <OperationContract()>
    <WebInvoke(Method:="POST",
     ResponseFormat:=WebMessageFormat.Json,
     RequestFormat:=WebMessageFormat.Json,
     UriTemplate:="setBadged",
     BodyStyle:=WebMessageBodyStyle.Bare)>
    Function setBadged(ByVal VisitorData As VisitorData) As GetResult(Of VisitorData)

End Interface
End Namespace
