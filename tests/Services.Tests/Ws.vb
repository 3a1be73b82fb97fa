' Calls to the 003 services of the started site (scripts/start.sh; PWNET_URL overrides http://127.0.0.1:8080/) and test data helpers
Public Module Ws
    Public ReadOnly Base As String = If(Environment.GetEnvironmentVariable("PWNET_URL"), "http://127.0.0.1:8080/")
    Private ReadOnly Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(120)}

    ''' <summary>Sends a request; headers as name, value pairs. Returns the status and the body.</summary>
    Public Function Send(Method As String, Path As String, Body As String, ParamArray Headers As String()) As (Status As HttpStatusCode, Body As String)
        Dim Req As New HttpRequestMessage(New HttpMethod(Method), Base & Path)
        If Body IsNot Nothing Then Req.Content = New StringContent(Body, Text.Encoding.UTF8, "application/json")
        For i = 0 To Headers.Length - 2 Step 2
            Req.Headers.TryAddWithoutValidation(Headers(i), Headers(i + 1))
        Next
        Using R = Client.SendAsync(Req).Result
            Return (R.StatusCode, R.Content.ReadAsStringAsync().Result)
        End Using
    End Function

    Public Function Basic(User As String, Pwd As String) As String
        Return "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(User & ":" & Pwd))
    End Function

    ''' <summary>The value of "name":"value" (or a bare value) in a JSON answer.</summary>
    Public Function JsonValue(Json As String, Name As String) As String
        Dim M = Text.RegularExpressions.Regex.Match(Json, """" & Name & """:(""(?<v>[^""]*)""|(?<v>[^,}\]]*))")
        Return If(M.Success, M.Groups("v").Value, Nothing)
    End Function

    ''' <summary>Logs the seed user pwnet in from device Dev and opens company 01: the mobile token.</summary>
    Public Function MobileToken(Dev As String) As String
        Dim L = Send("POST", "Access.svc/login", "{""username"":""pwnet"",""password"":""pwnet""}", "Authorization", Basic("basic", "basic-pw"), "pw-device", Dev)
        Assert.Equal(HttpStatusCode.OK, L.Status)
        Dim A = Send("POST", "Access.svc/access", "{""company"":""01"",""group"":""AMMINISTRAZIONE""}", "Authorization", "Bearer " & JsonValue(L.Body, "token"), "pw-device", Dev, "pw-user", "pwnet")
        Assert.Equal(HttpStatusCode.OK, A.Status)
        Return JsonValue(A.Body, "token")
    End Function

    Public Function Sql(Query As String, ParamArray Values As Object()) As Object
        Using DB As New OdbcConnection(TestDb.ConnString)
            DB.Open()
            Dim Cmd As New OdbcCommand(Query, DB)
            For Each V In Values : Cmd.Parameters.AddWithValue("?", V) : Next
            Return Cmd.ExecuteScalar()
        End Using
    End Function
End Module
