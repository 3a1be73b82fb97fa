' Client for a support-ticket REST API that lists, reads, creates, comments on, attaches files to,
' closes and reopens tickets, and reads attachments and configuration. Each public method builds a
' fresh HttpClient on BaseUri and stamps the request through AddHeaders. It then blocks on the
' response and parses the JSON body into a GetResult. The token, device, user and language are
' public fields read when each request is built, so changing them affects the next call. Uploads
' are sent as multipart form data with numbered file parts, and GetAttachment alone returns a raw
' stream instead of JSON.
Imports System.Web
Imports TelnoVan.Extensions
Namespace SupportPortal
Public Class PortalSupportClient
    Private Const Path As String = "support"

    '/tickets[?statuses=ost,ost,ost]
    '/ticket/<ditta>/<key>
    '/attachment/<ditta>/<key>

    Private Const BasePath As String = "Portali.svc/support/"

    ''' <summary>
    ''' Kept in step with _BaseAddress by the property setter, and Nothing while the address is
    ''' empty.
    ''' </summary>
    Private BaseUri As Uri
    Private _BaseAddress As String
    ''' <summary>
    ''' Read by AddHeaders on every request rather than captured at construction.
    ''' </summary>
    Public Token As String
    Public Device As String
    Public User As String
    Public Lang As String

    Public Property BaseAddress() As String
        Get
            Return _BaseAddress
        End Get
        Set(value As String)
            ' An empty address clears BaseUri. A value that is not an absolute URI throws in New
            ' Uri and leaves _BaseAddress unchanged.
            If value.IsEmpty() Then
                BaseUri = Nothing
            Else
                BaseUri = New Uri(value)
            End If

            _BaseAddress = value
        End Set
    End Property

    Public Sub New(BaseAddress As String, Token As String, Device As String, User As String, Optional Lang As String = "it-IT")
        Me.BaseAddress = BaseAddress
        Me.Token = Token
        Me.Device = Device
        Me.User = User
        ' Only an explicit Nothing reaches this replacement, since omitting the argument gives the
        ' default language.
        Me.Lang = If(Lang, "")
    End Sub

    ''' <summary>
    ''' Each flag switches one header. Every caller in this class uses the defaults, so the Bearer
    ''' token, pw-device, pw-user and Accept-Language are all sent each time.
    ''' </summary>
    Private Sub AddHeaders(ByRef msg As Net.Http.HttpRequestMessage, Optional Auth As Boolean = True, Optional Device As Boolean = True, Optional User As Boolean = True, Optional Lang As Boolean = True)
        If (Auth) Then msg.Headers.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", Token)
        If (Device) Then msg.Headers.Add("pw-device", Me.Device)
        If (User) Then msg.Headers.Add("pw-user", Me.User)
        If (Lang) Then msg.Headers.Add("Accept-Language", Me.Lang)
    End Sub


    Public Function GetTickets(query As String, Stati As List(Of SupportState)) As GetResult(Of List(Of TicketInfo))

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            ' Both keys are always set, so Count is 2 and the query string is always appended.
            ' State codes are joined and then URL-encoded, so codes A and B give statuses=A%2cB.
            ' Stati must not be Nothing because Select runs on it.
            Dim Params = HttpUtility.ParseQueryString("")
            Params("query") = query
            Params("statuses") = String.Join(",", Stati.Select(Function(S) S.Code))

            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, ($"Portali.svc/support//tickets{If(Params.Count > 0, "?" + Params.ToString(), "")}"))
                AddHeaders(msg)
                Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                Dim jstring As String = response.Content.ReadAsStringAsync().Result
                Dim jsonRes As New GetResult(Of List(Of TicketInfo))()
                If Not Json_ReadToObject(jstring, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If

                Return jsonRes
            End Using
        End Using
    End Function

    Public Function GetTicket(Company As String, key As Integer) As GetResult(Of TicketInfo)

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, ($"Portali.svc/support//ticket/{Company}/{key}"))
                AddHeaders(msg)
                Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                Dim jstring As String = response.Content.ReadAsStringAsync().Result
                Dim jsonRes As New GetResult(Of TicketInfo)()
                If Not Json_ReadToObject(jstring, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If

                Return jsonRes
            End Using
        End Using
    End Function


    ''' <summary>
    ''' No JSON is parsed here. On success the response stream, content type and content disposition
    ''' are handed back directly. Any other status throws an exception that carries the key, so key
    ''' 42 gives er_GetAttachment_42.
    ''' </summary>
    Public Function GetAttachment(Company As String, key As Integer) As FileResult

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, ($"Portali.svc/support//attachment/{Company}/{key}"))
                AddHeaders(msg)
                Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                If response.IsSuccessStatusCode Then
                    Return New FileResult() With {
                                    .Stream = response.Content.ReadAsStreamAsync().Result(),
                                    .ContentType = response.Content.Headers.ContentType.ToString(),
                                    .ContentDisposition = response.Content.Headers.ContentDisposition
                                }
                Else
                    Throw New Exception("er_GetAttachment_" & key)
                End If
            End Using
        End Using
    End Function

    Public Function GetConfiguration() As GetResult(Of SupportConfiguration)

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, ($"Portali.svc/support//configuration"))
                AddHeaders(msg)
                Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                Dim jstring As String = response.Content.ReadAsStringAsync().Result
                ' The configuration arrives double-encoded. The outer body is first read as a
                ' GetResult whose result is a JSON string, and that string is then parsed again
                ' into SupportConfiguration. The error flag and description are copied across
                ' before that second parse.
                Dim jresult As New GetResult(Of String)()
                If Not Json_ReadToObject(jstring, jresult) Then
                    Throw New Exception("er_JSON_parse")
                End If

                Dim jsonRes As New GetResult(Of SupportConfiguration)() With {
                    .error = jresult.error,
                    .errorDescription = jresult.errorDescription
                }

                ' The inner parse runs only when there is no error flag and no description.
                ' Otherwise result stays Nothing and the caller sees only the error fields.
                If (Not jsonRes.error AndAlso jsonRes.errorDescription Is Nothing) Then
                    jsonRes.result = New SupportConfiguration()
                    If Not Json_ReadToObject(jresult.result, jsonRes.result) Then
                        Throw New Exception("er_JSON_parse")
                    End If
                End If

                Return jsonRes
            End Using
        End Using
    End Function

    Public Function CreateTicket(ticket As SupportCreate) As GetResult(Of TicketInfo)

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, ($"Portali.svc/support//ticket"))
                ' The multipart body holds a "data" part with the whole ticket serialized as JSON.
                ' Files follow as file_0, file_1 and so on, each carrying its own file name, so
                ' three files give the parts data, file_0, file_1 and file_2.
                Using formData As New Net.Http.MultipartFormDataContent()
                    AddHeaders(msg)
                    formData.Add(New Net.Http.StringContent(Json_WriteFromObject(ticket)), "data")
                    Dim i As Integer = 0

                    ' ticket.Files must not be Nothing. Each stream is read when SendAsync sends
                    ' the form. StreamContent disposes its stream when formData is disposed, so
                    ' the caller's streams are closed after this call.
                    For Each f As Tuple(Of String, IO.Stream) In ticket.Files
                        formData.Add(New Net.Http.StreamContent(f.Item2), "file_" & i, f.Item1)
                        i += 1
                    Next

                    msg.Content = formData

                    Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                    Dim jstring As String = response.Content.ReadAsStringAsync().Result
                    Dim jsonRes As New GetResult(Of TicketInfo)()
                    If Not Json_ReadToObject(jstring, jsonRes) Then
                        Throw New Exception("er_JSON_parse")
                    End If

                    Return jsonRes
                End Using
            End Using
        End Using
    End Function

    Public Function AddComment(Company As String, ticketKey As Integer, Nota As String) As GetResult(Of SupportActivity)

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, ($"Portali.svc/support//ticket/{Company}/{ticketKey}/activity"))
                ' The note is serialized to JSON as a single string value. The content type is
                ' then replaced with application/json, overriding the text/plain default of
                ' StringContent.
                msg.Content = New Net.Http.StringContent(Json_WriteFromObject(Nota))
                msg.Content.Headers.ContentType = New Net.Http.Headers.MediaTypeHeaderValue("application/json")
                AddHeaders(msg)
                Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                Dim jstring As String = response.Content.ReadAsStringAsync().Result
                Dim jsonRes As New GetResult(Of SupportActivity)()
                If Not Json_ReadToObject(jstring, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If
                Return jsonRes

            End Using
        End Using
    End Function

    Public Function AddAttachments(Company As String, TicketKey As Integer, Files As List(Of Tuple(Of String, IO.Stream))) As GetResult(Of Boolean)

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, ($"Portali.svc/support/ticket/{Company}/{TicketKey}/attachment"))
                Using formData As New Net.Http.MultipartFormDataContent()
                    AddHeaders(msg)
                    ' Besides the path segment, the ticket key is also sent as the form field "k",
                    ' ahead of the file parts named file_0, file_1 and so on.
                    formData.Add(New Net.Http.StringContent(CStr(TicketKey)), "k")
                    Dim i As Integer = 0

                    ' As in CreateTicket, Files must not be Nothing, and the supplied streams are
                    ' disposed together with formData once the request completes.
                    For Each f As Tuple(Of String, IO.Stream) In Files
                        formData.Add(New Net.Http.StreamContent(f.Item2), "file_" & i, f.Item1)
                        i += 1
                    Next

                    msg.Content = formData

                    Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                    Dim jstring As String = response.Content.ReadAsStringAsync().Result
                    Dim jsonRes As New GetResult(Of Boolean)()
                    If Not Json_ReadToObject(jstring, jsonRes) Then
                        Throw New Exception("er_JSON_parse")
                    End If

                    Return jsonRes
                End Using
            End Using
        End Using
    End Function

    Public Function GetActivities(Company As String, TicketKey As Integer, Optional DateFrom? As Date = Nothing) As GetResult(Of List(Of SupportActivity))

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Dim Params = HttpUtility.ParseQueryString("")
            ' The "from" parameter is added only when a date is given, and otherwise no query
            ' string is appended. The value is written without time-zone conversion and suffixed
            ' with a literal Z. FFF drops trailing zero digits, so 250 milliseconds prints as .25.
            If DateFrom IsNot Nothing Then
                Params("from") = DateFrom.Value.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")
            End If
            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, ($"Portali.svc/support//ticket/{Company}/{TicketKey}/activities{If(Params.Count > 0, "?" + Params.ToString(), "")}"))
                AddHeaders(msg)
                Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                Dim jstring As String = response.Content.ReadAsStringAsync().Result
                Dim jsonRes As New GetResult(Of List(Of SupportActivity))()
                If Not Json_ReadToObject(jstring, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If
                Return jsonRes
            End Using
        End Using
    End Function

    Public Function CloseTicket(Company As String, key As Integer, data As CloseTicketData) As GetResult(Of Boolean)

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            ' The close data travels as a JSON body with an application/json content type.
            ' ReopenTicket below posts to its own path with no body at all.
            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, ($"Portali.svc/support//ticket/{Company}/{key}/close"))
                AddHeaders(msg)
                msg.Content = New Net.Http.StringContent(Json_WriteFromObject(data))
                msg.Content.Headers.ContentType = New Net.Http.Headers.MediaTypeHeaderValue("application/json")
                Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                Dim jstring As String = response.Content.ReadAsStringAsync().Result
                Dim jsonRes As New GetResult(Of Boolean)()
                If Not Json_ReadToObject(jstring, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If

                Return jsonRes
            End Using
        End Using
    End Function

    Public Function ReopenTicket(Company As String, key As Integer) As GetResult(Of Boolean)

        Using client As Net.Http.HttpClient = Net.Http.HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            ' This is a POST with no content, so only the headers from AddHeaders accompany it.
            Using msg As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, ($"Portali.svc/support//ticket/{Company}/{key}/reopen"))
                AddHeaders(msg)
                Dim response As Net.Http.HttpResponseMessage = client.SendAsync(msg).Result
                Dim jstring As String = response.Content.ReadAsStringAsync().Result
                Dim jsonRes As New GetResult(Of Boolean)()
                If Not Json_ReadToObject(jstring, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If

                Return jsonRes
            End Using
        End Using
    End Function

End Class
End Namespace
