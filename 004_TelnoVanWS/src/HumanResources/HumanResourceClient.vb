' HTTP client for the permit endpoints under PegasoMobile.svc/HR, plus the data contracts those
' calls exchange. Every call builds a fresh HttpClient on BaseUri and sends one request with a
' bearer token and the pw-device and pw-user headers, all read from the instance fields at call
' time. It then blocks for the response and parses the body into a GetResult of the expected
' payload. The HTTP status is never inspected: whatever body comes back goes to the JSON reader,
' and only a parse failure raises er_JSON_parse. JustificativeRegistry copies an AnagraficaGiustif
' record into a serializable shape for PermitConfiguration.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.Serialization
Imports System.Web
Imports PWKernel.FunzioniHR
Imports TelnoVan.Extensions

Namespace HumanResources
''' <summary>
''' Partially implements REST web services to interface with "PegasoMobile.svc"
''' </summary>
Public Class HumanResourcesClient

    ''' <summary>
    ''' Segment placed between the service name and permits in every request path.
    ''' </summary>
    Private Const Path As String = "HR"

    ''' <summary>
    ''' Derived from BaseAddress by its setter; the requests use only this Uri, never the string.
    ''' </summary>
    Private BaseUri As Uri
    Dim _BaseAddress As String
    Public Property BaseAddress As String
        Get
            Return _BaseAddress
        End Get
        Set(value As String)
            ' New Uri throws for text that is not an absolute URI, and because this runs before
            ' the next line, the old address is kept on failure. An empty value clears BaseUri,
            ' after which sending a relative request fails because there is no base to resolve
            ' against.
            If value.IsEmpty() Then BaseUri = Nothing Else BaseUri = New Uri(value)
            _BaseAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Read anew by every call, so changing Token, Device or User affects the next request without
    ''' rebuilding the client.
    ''' </summary>
    Public Token As String
    Public Device As String, User As String

    Public Sub New(BaseAddress As String, Token As String, Device As String, User As String)
        Me.BaseAddress = BaseAddress
        Me.Token = Token
        Me.Device = Device
        Me.User = User
    End Sub

    Public Function GetPermits(query As String, Type As PermitInfoType) As GetResult(Of List(Of PermitInfo))
        ' Request paths are relative, so BaseAddress needs a trailing slash. A base ending in
        ' /app/ gives /app/PegasoMobile.svc/HR/permits, while one ending in /app loses the app
        ' segment.
        Using Client As HttpClient = HttpClientFactory.Create()
            Client.BaseAddress = BaseUri

            ' ParseQueryString on an empty string yields a collection whose ToString URL-encodes
            ' the pairs.
            Dim uriQuery As Specialized.NameValueCollection = HttpUtility.ParseQueryString("")
            uriQuery("query") = query
            ' Assigning the enum to a string slot sends its underlying number, not its name.
            uriQuery("type") = Type
            ' Both keys are always set, so the count check always passes and the path always gets
            ' a query, for example permits?query=abc&type=1.
            Using request As New HttpRequestMessage(HttpMethod.Get, "PegasoMobile.svc/" & Path & "/permits" & If(uriQuery.Count > 0, "?" & uriQuery.ToString, ""))
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Token)
                request.Headers.Add("pw-device", Device)
                request.Headers.Add("pw-user", User)

                ' .Result blocks the calling thread, and a failed send surfaces as an
                ' AggregateException rather than the inner exception.
                Dim responseMessage As HttpResponseMessage = Client.SendAsync(request).Result
                Dim contentString As String = responseMessage.Content.ReadAsStringAsync().Result
                Dim result As GetResult(Of List(Of PermitInfo)) = Nothing

                ' An error body that still parses as a GetResult is returned as is; only text the
                ' reader rejects raises er_JSON_parse.
                If Not Json_ReadToObject(Of GetResult(Of List(Of PermitInfo)))(contentString, result) Then Throw New Exception("er_JSON_parse")

                Return result
            End Using
        End Using
    End Function

    Public Function GetPermit(key As Integer) As GetResult(Of PermitInfo)
        ' Each call creates and disposes its own client, so no connection state is shared between
        ' calls.
        Using Client As HttpClient = HttpClientFactory.Create()
            Client.BaseAddress = BaseUri

            ' The integer key is appended as decimal text; key 42 gives
            ' PegasoMobile.svc/HR/permits/42.
            Using request As New HttpRequestMessage(HttpMethod.Get, "PegasoMobile.svc/" & Path & "/permits/" & key)
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Token)
                request.Headers.Add("pw-device", Device)
                request.Headers.Add("pw-user", User)

                Dim responseMessage As HttpResponseMessage = Client.SendAsync(request).Result
                Dim contentString As String = responseMessage.Content.ReadAsStringAsync().Result
                Dim result As GetResult(Of PermitInfo) = Nothing

                If Not Json_ReadToObject(Of GetResult(Of PermitInfo))(contentString, result) Then Throw New Exception("er_JSON_parse")

                Return result
            End Using
        End Using
    End Function

    Public Function DeletePermit(key As Integer) As GetResult(Of Boolean)
        Using Client As HttpClient = HttpClientFactory.Create()
            Client.BaseAddress = BaseUri

            ' Same path as GetPermit; only the DELETE verb selects removal.
            Using request As New HttpRequestMessage(HttpMethod.Delete, "PegasoMobile.svc/" & Path & "/permits/" & key)
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Token)
                request.Headers.Add("pw-device", Device)
                request.Headers.Add("pw-user", User)

                Dim responseMessage As HttpResponseMessage = Client.SendAsync(request).Result
                Dim contentString As String = responseMessage.Content.ReadAsStringAsync().Result
                Dim result As GetResult(Of Boolean) = Nothing

                If Not Json_ReadToObject(Of GetResult(Of Boolean))(contentString, result) Then Throw New Exception("er_JSON_parse")

                Return result
            End Using
        End Using
    End Function

    Public Function RequireApproval(key As Integer) As GetResult(Of Boolean)
        Using Client As HttpClient = HttpClientFactory.Create()
            Client.BaseAddress = BaseUri

            ' The request carries no body; the verb alone separates it from ChangeApproval, which
            ' sends PUT to the same /approval path.
            Using request As New HttpRequestMessage(New HttpMethod("PATCH"), "PegasoMobile.svc/" & Path & "/permits/" & key & "/approval")
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Token)
                request.Headers.Add("pw-device", Device)
                request.Headers.Add("pw-user", User)

                Dim responseMessage As HttpResponseMessage = Client.SendAsync(request).Result
                Dim contentString As String = responseMessage.Content.ReadAsStringAsync().Result
                Dim result As GetResult(Of Boolean) = Nothing

                If Not Json_ReadToObject(Of GetResult(Of Boolean))(contentString, result) Then Throw New Exception("er_JSON_parse")

                Return result
            End Using
        End Using
    End Function

    Public Function GetConfiguration() As GetResult(Of PermitConfiguration)
        Using Client As HttpClient = HttpClientFactory.Create()
            Client.BaseAddress = BaseUri

            ' The literal segment configuration sits where other calls put a permit key.
            Using request As New HttpRequestMessage(HttpMethod.Get, "PegasoMobile.svc/" & Path & "/permits/configuration")
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Token)
                request.Headers.Add("pw-device", Device)
                request.Headers.Add("pw-user", User)

                Dim responseMessage As HttpResponseMessage = Client.SendAsync(request).Result
                Dim contentString As String = responseMessage.Content.ReadAsStringAsync().Result
                Dim result As GetResult(Of PermitConfiguration) = Nothing

                If Not Json_ReadToObject(Of GetResult(Of PermitConfiguration))(contentString, result) Then Throw New Exception("er_JSON_parse")

                Return result
            End Using
        End Using
    End Function


    ''' <summary>
    ''' The response is read as a list of permits, the same shape GetPermits returns.
    ''' </summary>
    Public Function CreatePermit(permit As PermitCreate) As GetResult(Of List(Of PermitInfo))
        Using Client As HttpClient = HttpClientFactory.Create()
            Client.BaseAddress = BaseUri

            Using request As New HttpRequestMessage(HttpMethod.Post, "PegasoMobile.svc/" & Path & "/permits")
                request.Content = New StringContent(
                            Json_WriteFromObject(Of PermitCreate)(permit)
                                                )
                ' StringContent defaults to text/plain with UTF-8; this replaces the whole header
                ' with application/json, dropping the charset parameter.
                request.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")

                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Token)
                request.Headers.Add("pw-device", Device)
                request.Headers.Add("pw-user", User)

                Dim responseMessage As HttpResponseMessage = Client.SendAsync(request).Result
                Dim contentString As String = responseMessage.Content.ReadAsStringAsync().Result
                Dim result As GetResult(Of List(Of PermitInfo)) = Nothing

                If Not Json_ReadToObject(Of GetResult(Of List(Of PermitInfo)))(contentString, result) Then Throw New Exception("er_JSON_parse")

                Return result
            End Using
        End Using
    End Function

    Public Function ModifyPermit(key As Integer, permit As PermitUpdate) As GetResult(Of PermitInfo)
        Using Client As HttpClient = HttpClientFactory.Create()
            Client.BaseAddress = BaseUri

            ' Sends the PermitUpdate as JSON with PUT to the permit's own path, and the reply is
            ' read as a single permit.
            Using request As New HttpRequestMessage(HttpMethod.Put, "PegasoMobile.svc/" & Path & "/permits/" & key)
                request.Content = New StringContent(
                            Json_WriteFromObject(Of PermitUpdate)(permit)
                                                )
                request.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")

                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Token)
                request.Headers.Add("pw-device", Device)
                request.Headers.Add("pw-user", User)

                Dim responseMessage As HttpResponseMessage = Client.SendAsync(request).Result
                Dim contentString As String = responseMessage.Content.ReadAsStringAsync().Result
                Dim result As GetResult(Of PermitInfo) = Nothing

                If Not Json_ReadToObject(Of GetResult(Of PermitInfo))(contentString, result) Then Throw New Exception("er_JSON_parse")

                Return result
            End Using
        End Using
    End Function

    Public Function ChangeApproval(key As Integer, Obj As PermitApproval) As GetResult(Of Boolean)
        Using Client As HttpClient = HttpClientFactory.Create()
            Client.BaseAddress = BaseUri

            ' New HttpMethod("PUT") equals HttpMethod.Put; the body carries the approved flag and
            ' the note of PermitApproval.
            Using request As New HttpRequestMessage(New HttpMethod("PUT"), "PegasoMobile.svc/" & Path & "/permits/" & key & "/approval")
                request.Content = New StringContent(
                            Json_WriteFromObject(Of PermitApproval)(Obj)
                                                )
                request.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")

                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Token)
                request.Headers.Add("pw-device", Device)
                request.Headers.Add("pw-user", User)

                Dim responseMessage As HttpResponseMessage = Client.SendAsync(request).Result
                Dim contentString As String = responseMessage.Content.ReadAsStringAsync().Result
                Dim result As GetResult(Of Boolean) = Nothing

                If Not Json_ReadToObject(Of GetResult(Of Boolean))(contentString, result) Then Throw New Exception("er_JSON_parse")

                Return result
            End Using
        End Using
    End Function

End Class

''' <summary>
''' Serializable copy of an AnagraficaGiustif record. It has no data contract attributes, so
''' serializers see its public fields under their declared names.
''' </summary>
Public Class JustificativeRegistry

    Public Code As String
    Public Description As String

    Public AutoFestivity As Boolean
    Public AutoHoliday As Boolean
    Public AutoOverTime As Boolean

    Public Type As JustificativeType
    Public Rounding As Integer
    Public [Alias] As String
    Public ValueType As JustificativeValueType
    Public ReverseWorkingHours As Boolean
    Public RequireApproval As Boolean
    Public DaysWithoutTurn As Integer

#Region "Constructors"
    ''' <summary>
    ''' The parameterless constructor lets serializers create an empty instance before filling its
    ''' fields.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Copies each field one to one; a Nothing record fails with NullReferenceException on the
    ''' first read.
    ''' </summary>
    Public Sub New(Giust As AnagraficaGiustif)
        Code = Giust.Codice
        Description = Giust.Descrizione

        AutoFestivity = Giust.AutoFest
        AutoHoliday = Giust.AutoFerie
        AutoOverTime = Giust.AutoStraord

        Type = Giust.TipoGiust
        Rounding = Giust.Arrotondamento
        [Alias] = Giust.Alias
        ValueType = Giust.TipoValore
        ReverseWorkingHours = Giust.StornaDaOreLav
        RequireApproval = Giust.RichiestaApprovazione
        DaysWithoutTurn = Giust.GiorniSenzaTurno

    End Sub
#End Region

End Class

''' <summary>
''' Body sent by ChangeApproval.
''' </summary>
<DataContract>
Public Class PermitApproval

    <DataMember(Name:="approved")>
    Public Approved As Boolean
    <DataMember(Name:="note")>
    Public Note As String
End Class

''' <summary>
''' Keys is not created with the object, so it stays Nothing until assigned.
''' </summary>
<DataContract>
Public Class MultiPermitApproval
    <DataMember(Name:="approved")>
    Public Approved As Boolean
    <DataMember(Name:="keys")>
    Public Keys As List(Of Integer)
End Class

''' <summary>
''' Payload of GetConfiguration; its lists are not created with the object and are Nothing unless
''' the response includes them.
''' </summary>
<DataContract>
Public Class PermitConfiguration

    <DataMember(Name:="justificatives")>
    Public Justificatives As List(Of JustificativeRegistry)
    <DataMember(Name:="employees")>
    Public Employees As List(Of GenericCodeValue(Of String))
    <DataMember(Name:="subordinates")>
    Public Subordinates As List(Of String)
    <DataMember(Name:="employee")>
    Public Employee As String
    <DataMember(Name:="isHRUser")>
    Public IsHRUser As Boolean
    <DataMember(Name:="canApprove")>
    Public CanApprove As Boolean
    <DataMember(Name:="noticeDays")>
    Public NoticeDays As Integer
    <DataMember(Name:="expiringDays")>
    Public ExpiringDays As Integer
End Class
End Namespace
