Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel.Web

''' <summary>Picks the operation as .NET does where Mono's UriTemplateTable takes the first template whose path matches
''' (query ignored, literal segments not preferred): of the verb's matching templates, the one with the longest literal
''' path, then with the most query variables the request carries. Set on the operations that need it.</summary>
<AttributeUsage(AttributeTargets.Method)>
Public Class UriRouteAttribute
    Inherits Attribute
    Implements IOperationBehavior

    Private Class Selector
        Implements IDispatchOperationSelector
        Public Inner As IDispatchOperationSelector, Base As Uri, Ops As New List(Of Tuple(Of String, UriTemplate, String))

        Public Function SelectOperation(ByRef message As Message) As String Implements IDispatchOperationSelector.SelectOperation
            Dim P As Object = Nothing
            ' Mono's host answers no PATCH: nginx hands it over as a POST with the verb in X-HTTP-Method-Override (scripts/start.sh).
            If message.Properties.TryGetValue(HttpRequestMessageProperty.Name, P) Then
                Dim R = CType(P, HttpRequestMessageProperty), V = R.Headers("X-HTTP-Method-Override")
                If R.Method = "POST" AndAlso Not String.IsNullOrEmpty(V) Then R.Method = V
            End If
            Dim Name = Inner.SelectOperation(message), Best = -1, H As Object = Nothing
            If message.Headers.To Is Nothing OrElse Not message.Properties.TryGetValue(HttpRequestMessageProperty.Name, H) Then Return Name
            Dim Verb = CType(H, HttpRequestMessageProperty).Method
            For Each O In Ops
                Dim M = If(O.Item1.Equals(Verb, StringComparison.OrdinalIgnoreCase), O.Item2.Match(Base, message.Headers.To), Nothing)
                If M Is Nothing Then Continue For
                Dim S = Regex.Replace(O.Item2.ToString().Split("?"c)(0), "\{[^}]*\}", "").Length * 100
                For Each Q In O.Item2.QueryValueVariableNames
                    If M.BoundVariables(Q) IsNot Nothing Then S += 1
                Next
                If S > Best Then Best = S : Name = O.Item3
            Next
            Return Name
        End Function
    End Class

    Public Sub ApplyDispatchBehavior(od As OperationDescription, o As DispatchOperation) Implements IOperationBehavior.ApplyDispatchBehavior
        Dim d = o.Parent
        If TypeOf d.OperationSelector Is Selector Then Return
        Dim S As New Selector With {.Inner = d.OperationSelector, .Base = d.EndpointDispatcher.EndpointAddress.Uri}
        For Each Op In od.DeclaringContract.Operations
            Dim G = Op.Behaviors.Find(Of WebGetAttribute)(), I = Op.Behaviors.Find(Of WebInvokeAttribute)()
            Dim T = If(G IsNot Nothing, G.UriTemplate, I?.UriTemplate)
            If T IsNot Nothing Then S.Ops.Add(Tuple.Create(If(G IsNot Nothing, "GET", If(I.Method, "POST")), New UriTemplate(T), Op.Name))
        Next
        d.OperationSelector = S
    End Sub

    Public Sub AddBindingParameters(od As OperationDescription, p As BindingParameterCollection) Implements IOperationBehavior.AddBindingParameters
    End Sub
    Public Sub ApplyClientBehavior(od As OperationDescription, o As ClientOperation) Implements IOperationBehavior.ApplyClientBehavior
    End Sub
    Public Sub Validate(od As OperationDescription) Implements IOperationBehavior.Validate
    End Sub
End Class

''' <summary>Answers as .NET's web host does where Mono's fault path fails (web.config's "webFaults", beside webHttp): a request
''' the operation cannot read (a null structure, an empty JSON body, a non-numeric query value) answers 400, where Mono's SOAP
''' fault writer throws on the web encoder's empty namespace and ends the site's process; a fault carrying its status
''' (003's WebFaultException) answers that status with its detail as JSON, where Mono sends every fault as 500.</summary>
Public Class WebFaultsBehavior
    Inherits System.ServiceModel.Configuration.BehaviorExtensionElement
    Implements IEndpointBehavior, IErrorHandler
    ' Mono's listener asks the handlers' HandleError before ProvideFault only for a request that failed before its operation ran
    <ThreadStatic> Private Shared Unread As Exception

    Public Sub ApplyDispatchBehavior(e As ServiceEndpoint, d As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
        d.ChannelDispatcher.ErrorHandlers.Add(Me)
        d.DispatchRuntime.OperationSelector = New QuerySelector With {.Inner = d.DispatchRuntime.OperationSelector}
    End Sub

    ''' <summary>A '+' in the query string is a space, as .NET's UriTemplate reads it and HttpUtility (the 004 clients' query
    ''' strings) writes it; Mono's UriTemplate keeps the '+', so the request's address gets %20 before the operation is picked.</summary>
    Private Class QuerySelector
        Implements IDispatchOperationSelector
        Public Inner As IDispatchOperationSelector

        Public Function SelectOperation(ByRef message As Message) As String Implements IDispatchOperationSelector.SelectOperation
            Dim T = message.Headers.To
            If T IsNot Nothing AndAlso T.Query.Contains("+") Then message.Headers.To = New Uri(T.GetLeftPart(UriPartial.Path) & T.Query.Replace("+", "%20"))
            Return Inner.SelectOperation(message)
        End Function
    End Class

    Public Function HandleError(e As Exception) As Boolean Implements IErrorHandler.HandleError
        Unread = e
        Return False
    End Function

    Public Sub ProvideFault(e As Exception, v As MessageVersion, ByRef fault As Message) Implements IErrorHandler.ProvideFault
        Dim Status As Object = If(e Is Unread, Net.HttpStatusCode.BadRequest, e.GetType().GetProperty("StatusCode")?.GetValue(e))
        If Status Is Nothing Then Return
        Dim Detail As Object = If(e Is Unread, e.Message, e.GetType().GetProperty("Detail")?.GetValue(e))
        fault = Message.CreateMessage(v, Nothing, Detail, New Runtime.Serialization.Json.DataContractJsonSerializer(If(Detail?.GetType(), GetType(String))))
        fault.Properties.Add(WebBodyFormatMessageProperty.Name, New WebBodyFormatMessageProperty(WebContentFormat.Json))
        Dim H As New HttpResponseMessageProperty With {.StatusCode = Status}
        H.Headers("Content-Type") = "application/json; charset=utf-8"
        fault.Properties.Add(HttpResponseMessageProperty.Name, H)
    End Sub

    Public Overrides ReadOnly Property BehaviorType As Type
        Get
            Return GetType(WebFaultsBehavior)
        End Get
    End Property
    Protected Overrides Function CreateBehavior() As Object
        Return New WebFaultsBehavior
    End Function
    Public Sub AddBindingParameters(e As ServiceEndpoint, p As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
    End Sub
    Public Sub ApplyClientBehavior(e As ServiceEndpoint, c As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
    End Sub
    Public Sub Validate(e As ServiceEndpoint) Implements IEndpointBehavior.Validate
    End Sub
End Class
