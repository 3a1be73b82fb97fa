' Shared helpers for the web service: reading request headers and adding response headers,
' Newtonsoft.Json conversion that returns an empty string or False instead of throwing, Basic and
' Bearer Authorization parsing, and multipart upload splitting. The header and string
' CheckAuthentication overloads both funnel into the scheme-and-parameter overload. That overload
' builds a new instance so the constructor loads credentials from appSettings, then compares the
' caller's parameter with the Base64 of user:password. Each overload catches every exception and
' returns False.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.ServiceModel.Web
Imports Newtonsoft.Json

Imports TelnoVan.Extensions
Partial Public Class WSUtility

    ''' <summary>
    ''' One user name and password pair for a single AuthSchema entry.
    ''' </summary>
    Private Structure Credentials
        Sub New(ByVal _user As String, ByVal _pwd As String)
            Username = _user
            Password = _pwd
        End Sub
        Dim Username As String
        Dim Password As String
    End Structure

    ''' <summary>
    ''' This is filled per instance, so the Shared CheckAuthentication builds a new WSUtility on
    ''' every call to read it. Each schema's pair comes from appSettings WSAUTH_(SCHEMA) =
    ''' "user:password", as TelnoVanWS.AuthCred reads its own; a schema without it gets no entry.
    ''' </summary>
    Private ReadOnly AuthCred As Dictionary(Of AuthSchema, Credentials)

    Sub New()
        AuthCred = New Dictionary(Of AuthSchema, Credentials)
        For Each Schema As AuthSchema In [Enum].GetValues(GetType(AuthSchema))
            ' Prefixing "" turns a missing key, which reads as Nothing, into an empty string, so
            ' IndexOf always has text.
            Dim Pair As String = "" & ConfigurationManager.AppSettings("WSAUTH_" & Schema.ToString.ToUpperInvariant)
            Dim i As Integer = Pair.IndexOf(":"c)
            ' Splits at the first colon: "svc:a:b" gives user svc and password a:b; a value with
            ' no colon, or one starting with a colon (i = 0), adds no entry.
            If i > 0 Then AuthCred.Add(Schema, New Credentials(Pair.Substring(0, i), Pair.Substring(i + 1)))
        Next
    End Sub

    ''' <summary>
    ''' Returns the raw header text, or Nothing when the request lacks that header.
    ''' </summary>
    Public Shared Function GetDataFromHeaders(ByVal ctx As WebOperationContext, ByVal headerKey As String) As String
        Return ctx.IncomingRequest.Headers(headerKey)
    End Function

    ''' <summary>
    ''' Adds every pair to the outgoing response headers; a Nothing dictionary adds none.
    ''' </summary>
    Public Shared Sub InterceptResponse(ByRef ctx As WebOperationContext, ByVal headers As Dictionary(Of String, String))
        If (headers IsNot Nothing) Then
            For Each keyVal In headers
                ctx.OutgoingResponse.Headers.Add(keyVal.Key, keyVal.Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any serialization exception yields an empty string, which callers can take as the failure
    ''' signal.
    ''' </summary>
    Public Shared Function Json_WriteFromObject(ByVal Obj As Object) As String
        Try
            Return JsonConvert.SerializeObject(Obj)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Deserializes into Obj's current runtime type, so Obj must already hold an instance of the
    ''' wanted type; a Nothing Obj makes GetType throw, giving False. On failure Obj keeps its old
    ''' value because assignment comes after parsing.
    ''' </summary>
    Public Shared Function Json_ReadToObject(ByVal StrJson As String, ByRef Obj As Object) As Boolean
        Try
            Obj = JsonConvert.DeserializeObject(StrJson, Obj.GetType)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes the parsed header's scheme and parameter on; a Nothing header throws on access and
    ''' returns False.
    ''' </summary>
    Public Shared Function CheckAuthentication(ByVal type As AuthSchema, ByVal userpwd As AuthenticationHeaderValue) As Boolean
        Try
            Return CheckAuthentication(type, userpwd.Scheme, userpwd.Parameter)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits raw header text at spaces: the first piece is the scheme, the second the parameter.
    ''' Text with no space leaves both empty, which the final overload rejects as not Basic.
    ''' </summary>
    Public Shared Function CheckAuthentication(ByVal type As AuthSchema, ByVal userpwd As String) As Boolean
        Try
            Dim scheme = ""
            Dim param = ""
            If ("" & userpwd).Trim <> "" Then
                ' With two spaces in a row, as in "Basic  abc", the second piece is empty and the
                ' check fails.
                If (userpwd.IndexOf(" ") <> -1) Then
                    scheme = ("" & userpwd.Split(" ")(0)).Trim
                    param = ("" & userpwd.Split(" ")(1)).Trim
                End If
            End If
            Return CheckAuthentication(type, scheme, param)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function CheckAuthentication(ByVal type As AuthSchema, ByVal scheme As String, ByVal userpwd As String) As Boolean
        Try
            ' The scheme must be exactly "Basic" after trimming, compared case-sensitively;
            ' otherwise the thrown exception is caught and the result is False.
            If ("" & scheme).Trim <> "Basic" Then
                Throw New Exception("er_Scheme_" & scheme)
            End If

            ' A fresh instance is needed because AuthCred is per instance; every check rereads
            ' appSettings.
            Dim wsu As New WSUtility()
            Dim cred As Credentials = wsu.AuthCred(type)
            Dim plainTextBytes As Byte()
            Dim myencoding = Text.Encoding.UTF8
            ' Example: user u and password p encode "u:p" as UTF-8, giving Base64 dTpw, which the
            ' caller's parameter must match.
            plainTextBytes = myencoding.GetBytes(cred.Username & ":" & cred.Password)
            Dim encodedData = Convert.ToBase64String(plainTextBytes)

            ' Plain case-sensitive string equality with both sides trimmed.
            Return ("" & userpwd).Trim = ("" & encodedData).Trim
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after a "Bearer " prefix; an empty string when the header is missing or has
    ''' no space, and Nothing when the scheme is anything else (case-sensitive).
    ''' </summary>
    Public Shared Function GetAuthToken(ByVal authHeader As String) As String
        Try

            Dim token = ""
            Dim scheme = ""
            If ("" & authHeader).Trim <> "" Then
                If (authHeader.IndexOf(" ") <> -1) Then
                    scheme = ("" & authHeader.Split(" ")(0)).Trim
                    If (scheme <> "Bearer") Then
                        Throw New Exception("er_TokenScheme_" & authHeader)
                    End If
                    token = ("" & authHeader.Split(" ")(1)).Trim
                End If
            End If
            Return token
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a multipart body synchronously, blocking with Wait on each task. Each field's text, or
    ''' the string fileprocessor returns for a file part, is stored under the part's unquoted name.
    ''' A repeated name keeps the last value because the indexer assignment replaces earlier ones.
    ''' </summary>
    Public Shared Function ParseFiles(ByVal data As IO.Stream, ByVal contentType As String, ByVal fileprocessor As Func(Of String, IO.Stream, String)) As Specialized.NameValueCollection
        Dim result As New Specialized.NameValueCollection
        Dim fileContent As New StreamContent(data)
        ' The content type must carry the multipart boundary, because ReadAsMultipartAsync needs
        ' it to split the parts.
        fileContent.Headers.ContentType = MediaTypeHeaderValue.Parse(contentType)
        Dim streamProvider = fileContent.ReadAsMultipartAsync()
        streamProvider.Wait()
        For Each part As HttpContent In streamProvider.Result.Contents

            ' Read the field name (if any).
            Dim fieldName = part.Headers.ContentDisposition.Name.Trim(""""c)

            ' Read the file name (if any).
            Dim FileName = part.Headers.ContentDisposition.FileName
            Dim value = ""
            If FileName.IsEmpty Then
                ' Handle non-file field values.
                Dim task = part.ReadAsStringAsync()
                task.Wait()
                value = task.Result
            Else

                Dim temp = ""
                Dim task = part.ReadAsStreamAsync()
                task.Wait()
                Dim stream = task.Result
                Try
                    ' The file name is passed with quotes trimmed. The part stream is disposed in
                    ' Finally even when fileprocessor throws, and that exception then propagates
                    ' out of ParseFiles.
                    temp = fileprocessor.Invoke(FileName.Trim(""""c), stream)
                Finally
                    If stream IsNot Nothing Then stream.Dispose()
                End Try
                value = temp
            End If

            result(fieldName) = value
        Next
        Return result
    End Function
End Class
