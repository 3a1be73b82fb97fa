' Gathers helpers the services share: per-schema Basic credentials read from appSettings, checks
' of Authorization headers, header reading and writing, JSON conversion with Newtonsoft, and
' parsing of multipart bodies. CheckAuthentication narrows a raw header step by step: the overload
' taking a header value splits the scheme from the parameter, and the three-argument overload
' decides. Bearer is accepted on its scheme alone, while every other schema must carry a Basic
' parameter equal to the Base64 of its configured credentials.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.ServiceModel.Web
Imports Newtonsoft.Json

''' <summary>Shared helpers of the services: headers, application credentials (Basic), JSON, multipart.</summary>
Public Module TelnoVanWS

    ''' <summary>
    ''' A member's name picks its appSettings key through AuthCred, e.g. LoginPassword reads
    ''' WSAUTH_LOGINPASSWORD, so renaming a member changes the key it needs.
    ''' </summary>
    Public Enum AuthSchema
        Basic
        Bearer
        SSO
        None
        Standalone
        BasicNoRole
        XAuth
        AuthorizationWeb
        SysAuth
        LoginPassword
        MktPlatform
        Spooler
        Warehouse
    End Enum

    Public Enum OrderDirection
        Asc
        Desc
    End Enum

    ''' <summary>The schemas of the external applications, also accepted where the app's own Basic is.</summary>
    Public ReadOnly ExtAuthSchemas As New List(Of AuthSchema) From {AuthSchema.XAuth, AuthSchema.AuthorizationWeb, AuthSchema.SysAuth}

    Public Structure Credentials
        Public Username As String
        Public Password As String
        Public Sub New(user As String, pwd As String)
            Username = user : Password = pwd
        End Sub
        ''' <summary>
        ''' Gives the Basic header parameter, the Base64 of UTF-8 "user:password"; for example, user
        ''' a and password b give YTpi.
        ''' </summary>
        Public Function ToBase64() As String
            Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Username & ":" & Password))
        End Function
    End Structure

    ''' <summary>Credentials of an application schema, from appSettings WSAUTH_SCHEMA = "user:password"; empty when not set.</summary>
    Public Function AuthCred(type As AuthSchema) As Credentials
        Dim v As String = ConfigurationManager.AppSettings("WSAUTH_" & type.ToString().ToUpperInvariant())
        ' A value that is missing, has no colon or starts with one gives empty credentials, which
        ' CheckAuthentication refuses.
        If String.IsNullOrEmpty(v) OrElse v.IndexOf(":"c) <= 0 Then Return New Credentials("", "")
        Dim i = v.IndexOf(":"c)
        ' Splits at the first colon, so the password may hold colons: "u:p:q" gives user u and
        ' password p:q.
        Return New Credentials(v.Substring(0, i), v.Substring(i + 1))
    End Function

    Public Function GetDataFromHeaders(ctx As WebOperationContext, headerKey As String) As String
        ' Returns Nothing outside a web operation, where there is no context or incoming request.
        If ctx Is Nothing OrElse ctx.IncomingRequest Is Nothing Then Return Nothing
        Return ctx.IncomingRequest.Headers(headerKey)
    End Function

    Public Sub InterceptResponse(ByRef ctx As WebOperationContext, headers As Dictionary(Of String, String))
        If headers Is Nothing Then Return
        For Each kv In headers
            ' Headers.Add adds a value to an existing header rather than replacing it.
            ctx.OutgoingResponse.Headers.Add(kv.Key, kv.Value)
        Next
    End Sub

    Public Function Json_WriteFromObject(Of T)(Obj As T) As String
        Try
            Return JsonConvert.SerializeObject(Obj)
        Catch
            ' A serialization failure gives "" instead of an exception.
            Return ""
        End Try
    End Function

    ''' <summary>Reads StrJson into Obj (its runtime type, else T); False on invalid JSON.</summary>
    Public Function Json_ReadToObject(Of T)(StrJson As String, ByRef Obj As T) As Boolean
        Try
            If StrJson Is Nothing Then Return False
            ' An Obj that is already set picks the target type by its runtime type, otherwise T is
            ' used; JSON null sets Obj to Nothing and still returns True.
            Obj = CType(JsonConvert.DeserializeObject(StrJson, If(Obj IsNot Nothing, Obj.GetType(), GetType(T))), T)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function CheckAuthentication(type As AuthSchema, userpwd As AuthenticationHeaderValue) As Boolean
        If userpwd Is Nothing Then Return False
        Return CheckAuthentication(type, userpwd.Scheme, userpwd.Parameter)
    End Function

    ''' <summary>Checks an Authorization header value such as "Basic xyz" or "Bearer token".</summary>
    Public Function CheckAuthentication(type As AuthSchema, userpwd As String) As Boolean
        ' Splits only at the first space, so a header with no parameter, such as "Basic", fails.
        Dim parts = ("" & userpwd).Trim().Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length <> 2 Then Return False
        Return CheckAuthentication(type, parts(0), parts(1))
    End Function

    Public Function CheckAuthentication(type As AuthSchema, scheme As String, userpwd As String) As Boolean
        scheme = ("" & scheme).Trim() : userpwd = ("" & userpwd).Trim()
        ' Bearer needs only the scheme and a non-empty token here, and this function does not
        ' check the token's value.
        If type = AuthSchema.Bearer Then Return String.Equals(scheme, "Bearer", StringComparison.OrdinalIgnoreCase) AndAlso userpwd <> ""
        If Not String.Equals(scheme, "Basic", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim cred = AuthCred(type)
        ' An unconfigured schema has no password, so every Basic header for it is refused.
        If String.IsNullOrEmpty(cred.Password) Then Return False
        ' The scheme's case is ignored, but the parameter must equal the expected Base64 exactly,
        ' e.g. "basic YTpi" passes when the configured value is a:b.
        Return userpwd = cred.ToBase64()
    End Function

    ''' <summary>The token after "Bearer ", "" when the header is empty, Nothing for another scheme.</summary>
    Public Function GetAuthToken(authHeader As String) As String
        Dim parts = ("" & authHeader).Trim().Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
        ' A missing header, or one with no second part, gives "" rather than Nothing.
        If parts.Length < 2 Then Return ""
        ' Unlike in CheckAuthentication, the scheme must match exactly here, so "bearer x" gives
        ' Nothing.
        If parts(0) <> "Bearer" Then Return Nothing
        Return parts(1).Trim()
    End Function

    ''' <summary>Reads a multipart body: fields by name, file parts as what fileprocessor(name, stream) returns.</summary>
    Public Function ParseFiles(data As IO.Stream, contentType As String, fileprocessor As Func(Of String, IO.Stream, String)) As NameValueCollection
        Dim result As New NameValueCollection
        Dim content As New StreamContent(data)
        ' contentType must be the request's full multipart type, boundary included, or the parse
        ' fails.
        content.Headers.ContentType = MediaTypeHeaderValue.Parse(contentType)
        ' .Result blocks until the whole body has been read into parts.
        Dim provider = content.ReadAsMultipartAsync().Result
        For Each part As HttpContent In provider.Contents
            Dim cd = part.Headers.ContentDisposition
            ' Names arrive quoted in Content-Disposition, so the quotes are trimmed, and a
            ' repeated name keeps only its last value.
            Dim fieldName = ("" & cd.Name).Trim(""""c)
            If String.IsNullOrEmpty(cd.FileName) Then
                result(fieldName) = part.ReadAsStringAsync().Result
            Else
                ' The stream is disposed when fileprocessor returns, so the processor must consume
                ' it within the call; the string it returns becomes the field's value.
                Using s = part.ReadAsStreamAsync().Result
                    result(fieldName) = fileprocessor(cd.FileName.Trim(""""c), s)
                End Using
            End If
        Next
        Return result
    End Function
End Module
