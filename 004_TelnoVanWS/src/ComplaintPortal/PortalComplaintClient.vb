' Wraps the complaints REST service in blocking calls, each of which builds a relative request
' path under the service prefix, resolves it against BaseUri, sends it and then either
' deserializes a JSON GetResult envelope or returns the body as a file stream. Every request goes
' through AddHeaders, so the token, device, user and language fields set in the constructor travel
' with all calls. GetComplaints and SearchDocuments also read paging headers back into ByRef
' arguments. GetConfiguration unwraps a second JSON layer. A body that does not deserialize, or a
' failed file download, surfaces as an exception whose message is a short error key.
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports TelnoVan.Extensions

Namespace ComplaintPortal
Public Class PortalComplaintClient
    Private Const Path As String = "complaints"
    Private Const BasePath As String = "PegasoMobile.svc/complaints/"
    ''' <summary>
    ''' Kept in step with BaseAddress by its setter. Each call copies it into a new HttpClient, so
    ''' relative paths resolve against it: a base ending in /app/ sends GetComplaint(5) to
    ''' /app/PegasoMobile.svc/complaints/5, while a base without the trailing slash drops the app
    ''' segment.
    ''' </summary>
    Private BaseUri As Uri
    Public Property BaseAddress As String
        Get
            Return _BaseAddress
        End Get
        Set(value As String)
            ' An empty value (as judged by IsEmpty) clears BaseUri. Any other value must be an
            ' absolute URI, or the Uri constructor throws and neither field changes.
            If value.IsEmpty Then
                BaseUri = Nothing
            Else
                BaseUri = New Uri(value)
            End If
            _BaseAddress = value
        End Set
    End Property
    Private _BaseAddress As String
    Public Token As String
    Public Device As String
    Public User As String
    Public Lang As String
    ''' <summary>
    ''' Lang defaults to Italian. An explicit Nothing becomes an empty string, so AddHeaders never
    ''' adds a null Accept-Language value.
    ''' </summary>
    Sub New(BaseAddress As String, Token As String, Device As String, User As String, Optional Lang As String = "it-IT")
        Me.BaseAddress = BaseAddress
        Me.Token = Token
        Me.Device = Device
        Me.User = User
        Me.Lang = If(Lang, "")
    End Sub

    ''' <summary>
    ''' All four flags default to True and every caller in this class uses the defaults, so each
    ''' request carries the bearer token, pw-device, pw-user and Accept-Language headers.
    ''' </summary>
    Private Sub AddHeaders(ByRef msg As System.Net.Http.HttpRequestMessage,
                           Optional Auth As Boolean = True,
                           Optional Device As Boolean = True,
                           Optional User As Boolean = True,
                           Optional Lang As Boolean = True)
        If Auth Then msg.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Me.Token)
        If Device Then msg.Headers.Add("pw-device", Me.Device)
        If User Then msg.Headers.Add("pw-user", Me.User)
        If Lang Then msg.Headers.Add("Accept-Language", Me.Lang)
    End Sub

    ''' <summary>
    ''' Supports paging. LastID is sent as pw-last-id when it is not empty and is overwritten from
    ''' the response header of the same name, and Finisehd is set from the finished header. When a
    ''' header is missing the caller's value is left untouched, so the caller should reset Finisehd
    ''' before each loop.
    ''' </summary>
    Public Function GetComplaints(query As String, Stati As List(Of ComplaintState), ByRef LastID As String, ByRef Finisehd As Boolean) As GetResult(Of List(Of ComplaintInfo))
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Dim queryString = HttpUtility.ParseQueryString("")
            queryString("query") = query
            ' The states are sent as their integer values joined by commas. For example, states
            ' with values 1 and 3 become "1,3", which the collection URL-encodes. Stati must not
            ' be Nothing, because Select would throw.
            queryString("statuses") = String.Join(",", Stati.Select(Function(S) CInt(S)))
            ' Both keys were just assigned, so Count is above zero here and the query string is
            ' always appended.
            Using req As New HttpRequestMessage(HttpMethod.Get, BasePath & If(queryString.Count > 0, "?" & queryString.ToString(), ""))
                AddHeaders(req)
                If LastID.IsNotEmpty Then req.Headers.Add("pw-last-id", LastID)
                Dim respMSG = client.SendAsync(req).Result
                Dim headerVals As IEnumerable(Of String) = Nothing
                If respMSG.Headers.TryGetValues("VND.raldefen.finished", headerVals) Then
                    ' Finisehd becomes True only when the first header value equals "true". Any
                    ' other text sets it to False.
                    If headerVals.Any Then Finisehd = (headerVals.First = "true")
                End If
                headerVals = Nothing
                If respMSG.Headers.TryGetValues("pw-last-id", headerVals) Then
                    If headerVals.Any Then LastID = headerVals.First
                End If
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of List(Of ComplaintInfo)) = Nothing
                ' The body is parsed whatever the HTTP status code, so server-side errors are
                ' expected inside the envelope's error fields. Only a body that cannot be
                ' deserialized becomes an exception.
                If Json_ReadToObject(DataRead, result) Then
                    Return result
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function
    Public Function GetComplaint(key As Integer) As GetResult(Of ComplaintInfo)
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            ' The integer key is concatenated straight onto the prefix, e.g. 42 gives
            ' PegasoMobile.svc/complaints/42.
            Using req As New HttpRequestMessage(HttpMethod.Get, BasePath & key)
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of ComplaintInfo) = Nothing
                If Json_ReadToObject(DataRead, result) Then
                    Return result
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reports the finished header through Finisehd like GetComplaints, but it sends and reads no
    ''' last-id header, so it has no cursor to continue from.
    ''' </summary>
    Public Function SearchDocuments(Prodotto As String, QueryDoc As String, TipoDoc As String, ByRef Finisehd As Boolean) As GetResult(Of List(Of ComplaintDocumentInfo))
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Dim queryString = HttpUtility.ParseQueryString("")
            queryString("product") = Prodotto
            queryString("querydoc") = QueryDoc
            queryString("tipodoc") = TipoDoc
            Using req As New HttpRequestMessage(HttpMethod.Get, "PegasoMobile.svc/complaints//documents" & If(queryString.Count > 0, "?" & queryString.ToString(), ""))
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                Dim headerVals As IEnumerable(Of String) = Nothing
                If respMSG.Headers.TryGetValues("VND.raldefen.finished", headerVals) Then
                    If headerVals.Any Then Finisehd = (headerVals.First = "true")
                End If
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of List(Of ComplaintDocumentInfo)) = Nothing
                If Json_ReadToObject(DataRead, result) Then
                    Return result
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function
    Public Function GetProducts(query As String, Azienda As String, chiaveDDT As Integer, chiaveOrdine As Integer, chiaveFattura As Integer) As GetResult(Of List(Of PortalProduct))
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Dim queryString = HttpUtility.ParseQueryString("")
            queryString("query") = query
            queryString("az") = Azienda
            ' The three document keys are always sent, including zero, which goes out as "0".
            queryString("kddt") = CStr(chiaveDDT)
            queryString("kord") = CStr(chiaveOrdine)
            queryString("kfat") = CStr(chiaveFattura)
            Using req As New HttpRequestMessage(HttpMethod.Get, "PegasoMobile.svc/complaints//products" & If(queryString.Count > 0, "?" & queryString.ToString(), ""))
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of List(Of PortalProduct)) = Nothing
                If Json_ReadToObject(DataRead, result) Then
                    Return result
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Returns the raw response stream instead of a JSON envelope. The response must carry a
    ''' Content-Type header, because its ToString is taken unconditionally.
    ''' </summary>
    Public Function GetAttachment(chiaveAllegato As Integer) As FileResult
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Using req As New HttpRequestMessage(HttpMethod.Get, BasePath & chiaveAllegato & "/pdf")
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                If respMSG.IsSuccessStatusCode Then
                    Return New FileResult With {.Stream = respMSG.Content.ReadAsStreamAsync.Result,
                                                .ContentType = respMSG.Content.Headers.ContentType.ToString,
                                                .ContentDisposition = respMSG.Content.Headers.ContentDisposition}
                Else
                    ' The message includes the key, so attachment 7 fails with
                    ' "er_GetAttachment_7".
                    Throw New Exception("er_GetAttachment_" & chiaveAllegato)
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Uses DELETE and reads a Boolean result from the envelope. As with the other JSON calls, a
    ''' non-success status only throws if the body fails to deserialize.
    ''' </summary>
    Public Function DeleteComplaint(key As Integer) As GetResult(Of Boolean)
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Using req As New HttpRequestMessage(HttpMethod.Delete, "PegasoMobile.svc/complaints//" & key)
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of Boolean) = Nothing
                If Json_ReadToObject(DataRead, result) Then
                    Return result
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function
    Public Function GetLabel(chiaveReclamo As Integer, Quantities As List(Of Tuple(Of Integer, Decimal))) As FileResult
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            ' A missing list is treated as empty, which sends q as an empty value instead of
            ' failing in Select.
            If Quantities Is Nothing Then Quantities = New List(Of Tuple(Of Integer, Decimal))
            Dim queryString = HttpUtility.ParseQueryString("")
            ' Each pair becomes Item1:Item2 with the English culture, so the decimal point is a
            ' dot whatever the thread culture. For example, (12, 2.5) and (15, 1) give
            ' "12:2.5|15:1".
            queryString("q") = String.Join("|", Quantities.Select(Function(Q) Q.Item1 & ":" & Q.Item2.ToString(New CultureInfo("en"))))
            Using req As New HttpRequestMessage(HttpMethod.Get, "PegasoMobile.svc/complaints//" & chiaveReclamo & "/label" & If(queryString.Count > 0, "?" & queryString.ToString(), ""))
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                If respMSG.IsSuccessStatusCode Then
                    Return New FileResult With {.Stream = respMSG.Content.ReadAsStreamAsync.Result,
                                                .ContentType = respMSG.Content.Headers.ContentType.ToString,
                                                .ContentDisposition = respMSG.Content.Headers.ContentDisposition}
                Else
                    ' Reuses the attachment error prefix, with the complaint key appended.
                    Throw New Exception("er_GetAttachment_" & chiaveReclamo)
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' The service returns the configuration as a JSON string inside the envelope's result, so
    ''' parsing happens in two passes: first into GetResult(Of String), then that string into a
    ''' ComplaintConfiguration.
    ''' </summary>
    Public Function GetConfiguration() As GetResult(Of ComplaintConfiguration)
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Using req As New HttpRequestMessage(HttpMethod.Get, "PegasoMobile.svc/complaints/configuration")
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of String) = Nothing
                If Json_ReadToObject(DataRead, result) Then
                    Dim ret As New GetResult(Of ComplaintConfiguration)
                    ret.error = result.error
                    ret.errorDescription = result.errorDescription
                    ' The inner string is parsed only when the envelope reports no error and no
                    ' description. Otherwise the error fields are copied and the result is left
                    ' unset, so callers must check error before reading it.
                    If Not ret.error AndAlso ret.errorDescription Is Nothing Then
                        ret.result = New ComplaintConfiguration
                        ' A well-formed envelope whose inner string is not valid configuration
                        ' JSON still throws the same parse error key.
                        If Not Json_ReadToObject(result.result, ret.result) Then
                            Throw New Exception("er_JSON_parse")
                        End If
                    End If
                    Return ret
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' POSTs the serialized complaint to the collection path and expects a list of ComplaintInfo
    ''' back.
    ''' </summary>
    Public Function CreateComplaint(complaint As ComplaintCreate) As GetResult(Of List(Of ComplaintInfo))
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Using req As New HttpRequestMessage(HttpMethod.Post, BasePath)
                req.Content = New StringContent(Json_WriteFromObject(complaint))
                ' StringContent defaults to text/plain with a UTF-8 charset. This replaces it with
                ' a bare application/json type, which carries no charset parameter.
                req.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of List(Of ComplaintInfo)) = Nothing
                If Json_ReadToObject(DataRead, result) Then
                    Return result
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function
    Public Function AddComment(ChiaveReclamo As Integer, Nota As String) As GetResult(Of ComplaintComment)
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Using req As New HttpRequestMessage(HttpMethod.Post, BasePath & ChiaveReclamo & "/comments")
                ' Only the note itself is serialized as the body, not wrapped in an object with a
                ' named field.
                req.Content = New StringContent(Json_WriteFromObject(Nota))
                req.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of ComplaintComment) = Nothing
                If Json_ReadToObject(DataRead, result) Then
                    Return result
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' The whole list of attachments goes in a single JSON body to the attachment sub-path, and the
    ''' reply is a Boolean envelope.
    ''' </summary>
    Public Function AddAttachments(ChiaveReclamo As Integer, Files As List(Of ComplaintCreateAttachment)) As GetResult(Of Boolean)
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Using req As New HttpRequestMessage(HttpMethod.Post, BasePath & ChiaveReclamo & "/attachment")
                req.Content = New StringContent(Json_WriteFromObject(Files))
                req.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of Boolean) = Nothing
                If Json_ReadToObject(DataRead, result) Then
                    Return result
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function

    Public Function GetComments(ChiaveReclamo As Integer, Optional DataDa As DateTime? = Nothing) As GetResult(Of List(Of ComplaintComment))
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri
            Dim queryString = HttpUtility.ParseQueryString("")
            ' The separators are quoted literals, so the output does not depend on culture. The
            ' time is written as given, with no conversion, followed by a literal Z, and FFF omits
            ' trailing zero fractions.
            If DataDa IsNot Nothing Then queryString("from") = DataDa.Value.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
            ' With no DataDa the collection stays empty and no "?" is appended, so the request
            ' asks for all comments. With a date the request is limited by the from parameter.
            Using req As New HttpRequestMessage(HttpMethod.Get, BasePath & ChiaveReclamo & "/comments" & If(queryString.Count > 0, "?" & queryString.ToString(), ""))
                AddHeaders(req)
                Dim respMSG = client.SendAsync(req).Result
                Dim DataRead = respMSG.Content.ReadAsStringAsync.Result
                Dim result As GetResult(Of List(Of ComplaintComment)) = Nothing
                If Json_ReadToObject(DataRead, result) Then
                    Return result
                Else
                    Throw New Exception("er_JSON_parse")
                End If
            End Using
        End Using
    End Function
End Class
End Namespace
