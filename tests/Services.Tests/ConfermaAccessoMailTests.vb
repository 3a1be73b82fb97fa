' Access.svc/requireAccess from a real address (not the demo one) over HTTP on the started site: the request is stored and its
' confirmation mail, written from the shipped PW_CONFERMA_MAIL template, goes to the SMTP server the template names
' (127.0.0.1, port 25), here the test's own receiver, and again on a resend; the mailed link, opened on the site, confirms the address
Public Class ConfermaAccessoMailTests
    <Fact>
    Public Sub AccessRequestFromARealAddressMailsTheLinkThatConfirmsIt()
        Sql("INSERT INTO pw_app_info (CODICE, DESCRIZIONE, TIPOFLUSSO) VALUES ('TSTPORM', 'Portale clienti', 2)")
        Dim H = {"Authorization", Basic("standalone", "standalone-pw"), "pw-email", "mario.rossi@example.com", "pw-device", "t-tbm", "pw-application", "TSTPORM"}
        Dim Server As New Sockets.TcpListener(IPAddress.Loopback, 25)
        Server.Start()
        Try
            Dim Posta = Task.Run(Function() Ricevi(Server))
            Dim R = Send("POST", "Access.svc/requireAccess", "{""name"":""Mario"",""surname"":""Rossi"",""email"":""mario.rossi@example.com"",""deviceId"":""t-tbm"",""model"":""Tablet"",""brand"":""Prova"",""application"":""TSTPORM""}", H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_mobile_richieste WHERE EMAILUTENTE = 'mario.rossi@example.com' AND IDDISPOSITIVO = 't-tbm' AND APPLICAZIONE = 'TSTPORM'")))
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no mail reached the SMTP server")
            ' the link carries the token stored for the address, which the verification decodes
            Dim Token = CStr(Sql("SELECT TOKEN FROM an_mobile_utenti WHERE EMAIL = 'mario.rossi@example.com'"))
            Assert.Contains("RCPT TO:<mario.rossi@example.com>", Posta.Result)
            Assert.Contains("Subject: Portale clienti: ", Posta.Result)
            Assert.Contains("Mario,", Posta.Result)
            Assert.Contains("/verify?token=" & Token & "&int=", Posta.Result)
            R = Send("GET", "Access.svc/accessRequest", Nothing, H)
            Assert.Equal("MAIL_CONFIRM", JsonValue(R.Body, "status"))
            Assert.Equal("2", JsonValue(R.Body, "attemptsLeft"))
            ' a resend (from the external apps, whose credentials it asks for) mails the link again, with the token stored for the address
            Posta = Task.Run(Function() Ricevi(Server))
            R = Send("POST", "Access.svc/resendVerification", "{""application"":""TSTPORM""}", "Authorization", Basic("xauth", "xauth-pw"), "pw-email", "mario.rossi@example.com", "pw-device", "t-tbm")
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no resent mail reached the SMTP server")
            Token = CStr(Sql("SELECT TOKEN FROM an_mobile_utenti WHERE EMAIL = 'mario.rossi@example.com'"))
            Assert.Contains("/verify?token=" & Token & "&int=", Posta.Result)
            ' the link, opened with the system app's credentials its operation asks for, confirms the address; the portal then finds
            ' no customer of the VAT number the request names (its device), refuses the request and mails why
            Dim Link = Text.RegularExpressions.Regex.Match(Posta.Result, "href=""(?<u>[^""]+)""").Groups("u").Value
            Assert.StartsWith(Base & "Access.svc/verify?token=", Link)
            Posta = Task.Run(Function() Ricevi(Server))
            R = Send("GET", Link.Substring(Base.Length), Nothing, "Authorization", Basic("sysauth", "sysauth-pw"))
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Equal(1, CInt(Sql("SELECT VERIFICATO FROM an_mobile_utenti WHERE EMAIL = 'mario.rossi@example.com'")))
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no answer mail reached the SMTP server")
            Assert.Contains("La partita IVA t-tbm", Posta.Result)
            R = Send("GET", "Access.svc/accessRequest", Nothing, H)
            Assert.Equal("DENIED", JsonValue(R.Body, "status"))
        Finally
            Server.Stop()
            Sql("DELETE FROM dt_mobile_richieste WHERE APPLICAZIONE = 'TSTPORM'")
            Sql("DELETE FROM an_mobile_utenti WHERE EMAIL = 'mario.rossi@example.com'")
            Sql("DELETE FROM an_mobile_dispositivi WHERE ID = 't-tbm'")
            Sql("DELETE FROM pw_app_info WHERE CODICE = 'TSTPORM'")
        End Try
    End Sub

    ''' <summary>Takes one SMTP session on the listener, answering as a mail server does; returns what the client wrote.</summary>
    Friend Shared Function Ricevi(Server As Sockets.TcpListener) As String
        Using C = Server.AcceptTcpClient(), S = C.GetStream(), L As New IO.StreamReader(S), W As New IO.StreamWriter(S) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim Testo As New Text.StringBuilder, Dati = False
            W.WriteLine("220 test")
            Do
                Dim Riga = L.ReadLine()
                If Riga Is Nothing Then Exit Do
                Testo.AppendLine(Riga)
                If Dati Then
                    If Riga = "." Then Dati = False : W.WriteLine("250 OK")
                ElseIf Riga.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                    Dati = True : W.WriteLine("354 Go on")
                ElseIf Riga.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                    W.WriteLine("221 Bye") : Exit Do
                Else
                    W.WriteLine("250 OK")
                End If
            Loop
            Return Testo.ToString()
        End Using
    End Function
End Class
