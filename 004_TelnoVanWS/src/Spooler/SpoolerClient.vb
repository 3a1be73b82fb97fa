' Wraps a remote spooler REST service that lists print queues, fetches queued items, downloads and
' deletes documents, and tests the connection. Each public method opens its own HttpClient on
' BaseUri, adds Basic credentials and a company header, and blocks until the response arrives. The
' methods that return JSON parse the body into a GetResult wrapper. GetPrintingDocument instead
' returns the raw bytes buffered in memory, plus a file name taken from the response headers.
' Calls need a non-empty base address because every request path is relative.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports TelnoVan.Extensions
Imports PWKernel
Namespace Spooler
Public Class SpoolerClient
    Private Const svc As String = "Spooler.svc"
    ''' <summary>
    ''' Kept in step with _BaseAddress by the property setter, and Nothing while the address is
    ''' empty.
    ''' </summary>
    Private BaseUri As Uri
    Private _BaseAddress As String
    Private _Company As String
    Private AppCredentials As Credentials

    Public Property BaseAddress() As String
        Get
            Return _BaseAddress
        End Get
        Set(value As String)
            ' An empty address clears BaseUri instead of throwing. Any other value must parse as
            ' an absolute URI or New Uri throws, and then _BaseAddress keeps its old value because
            ' the assignment below is never reached.
            If value.IsEmpty() Then
                BaseUri = Nothing
            Else
                BaseUri = New Uri(value)
            End If

            _BaseAddress = value
        End Set
    End Property

    Public Sub New(BaseAddress As String, Company As String)

        Me.BaseAddress = BaseAddress
        _Company = Company

        ' Credentials are looked up once per instance and reused for every request.
        AppCredentials = AuthCred(AuthSchema.Spooler)
    End Sub

    Public Function TestConnection() As GetResult(Of Boolean)

        ' A new client is created for each call and disposed when the method returns.
        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Using msg As New HttpRequestMessage(HttpMethod.Get, "Spooler.svc/TestConnection")
                msg.Headers.Authorization = New AuthenticationHeaderValue("Basic", AppCredentials.ToBase64())
                msg.Headers.Add("pw-company", _Company)

                ' Result blocks the calling thread. The status code is not checked, so an error
                ' response body is still parsed and raises er_JSON_parse if it does not fit the
                ' wrapper.
                Dim response As HttpResponseMessage = client.SendAsync(msg).Result
                Dim result As String = response.Content.ReadAsStringAsync().Result

                Dim jsonRes As New GetResult(Of Boolean)()

                ' Json_ReadToObject fills jsonRes in place and reports success. A False return
                ' becomes an exception rather than an empty result.
                If Not Json_ReadToObject(result, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If

                Return jsonRes
            End Using
        End Using
    End Function

    Public Function GetAvailableQueues() As GetResult(Of List(Of String))

        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Using msg As New HttpRequestMessage(HttpMethod.Get, "Spooler.svc/PrintingQueue")
                msg.Headers.Authorization = New AuthenticationHeaderValue("Basic", AppCredentials.ToBase64())
                msg.Headers.Add("pw-company", _Company)

                Dim response As HttpResponseMessage = client.SendAsync(msg).Result
                Dim result As String = response.Content.ReadAsStringAsync().Result

                Dim jsonRes As New GetResult(Of List(Of String))()

                If Not Json_ReadToObject(result, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If

                Return jsonRes
            End Using
        End Using
    End Function

    Public Function GetPrintingQueue(Queue As String, MaxItems As Integer) As GetResult(Of List(Of PrintableDocument))

        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            ' ParseQueryString("") gives an empty collection whose ToString URL-encodes the
            ' values, so queue "A B" with MaxItems 10 becomes "queue=A+B&max_items=10".
            Dim Params = HttpUtility.ParseQueryString("")
            Params("queue") = Queue
            Params("max_items") = CStr(MaxItems)

            Using msg As New HttpRequestMessage(HttpMethod.Get, $"Spooler.svc/PrintingQueue?{Params.ToString()}")
                msg.Headers.Authorization = New AuthenticationHeaderValue("Basic", AppCredentials.ToBase64())
                msg.Headers.Add("pw-company", _Company)

                Dim response As HttpResponseMessage = client.SendAsync(msg).Result
                Dim result As String = response.Content.ReadAsStringAsync().Result

                Dim jsonRes As New GetResult(Of List(Of PrintableDocument))()

                If Not Json_ReadToObject(result, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If

                Return jsonRes
            End Using
        End Using
    End Function

    Public Function GetPrintingDocument(Id As Integer, ByRef FileName As String) As Stream

        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            Using msg As New HttpRequestMessage(HttpMethod.Get, $"Spooler.svc/PrintingQueue/{Id}")
                msg.Headers.Authorization = New AuthenticationHeaderValue("Basic", AppCredentials.ToBase64())
                msg.Headers.Add("pw-company", _Company)

                Dim response As HttpResponseMessage = client.SendAsync(msg).Result
                ' Unlike the JSON calls, a non-success status throws HttpRequestException here.
                response.EnsureSuccessStatusCode()

                ' The fallback name comes from the current local time to the second. It is kept
                ' only when the server sends no Content-Disposition header.
                FileName = "file_" & DateTime.Now.ToString("yyyyMMddHHmmss")
                ' When the header exists, its filename replaces the fallback even if it is absent,
                ' which gives an empty string. Surrounding double quotes are then trimmed, so
                ' "report.pdf" in quotes becomes report.pdf.
                If (response.Content.Headers.ContentDisposition IsNot Nothing) Then
                    FileName = response.Content.Headers.ContentDisposition.FileName
                    If (FileName Is Nothing) Then
                        FileName = ""
                    End If
                    FileName = FileName.Trim(""""c)
                End If

                ' The content is copied into a MemoryStream and rewound so the caller gets a
                ' readable stream that does not depend on the network stream this Using closes.
                ' The caller owns the returned stream.
                Using strm As Stream = response.Content.ReadAsStreamAsync().Result()
                    Dim memoryStream = New MemoryStream()
                    strm.CopyTo(memoryStream)
                    memoryStream.Position = 0
                    Return memoryStream
                End Using
            End Using
        End Using
    End Function

    Public Function RemovePrintingDocument(Id As Integer) As GetResult(Of Boolean)

        Using client As HttpClient = HttpClientFactory.Create()
            client.BaseAddress = BaseUri

            ' Sends a DELETE to the same resource path that GetPrintingDocument downloads, and
            ' parses the reply like the other JSON calls.
            Using msg As New HttpRequestMessage(HttpMethod.Delete, $"Spooler.svc/PrintingQueue/{Id}")
                msg.Headers.Authorization = New AuthenticationHeaderValue("Basic", AppCredentials.ToBase64())
                msg.Headers.Add("pw-company", _Company)

                Dim response As HttpResponseMessage = client.SendAsync(msg).Result
                Dim result As String = response.Content.ReadAsStringAsync().Result

                Dim jsonRes As New GetResult(Of Boolean)()

                If Not Json_ReadToObject(result, jsonRes) Then
                    Throw New Exception("er_JSON_parse")
                End If

                Return jsonRes
            End Using
        End Using
    End Function

End Class
End Namespace
