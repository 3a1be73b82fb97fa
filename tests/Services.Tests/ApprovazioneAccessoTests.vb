' The manager's answer to a mobile access request (TIPOFLUSSO 1) over HTTP on the started site: the confirmed user names the manager,
' whose approval mail carries the approve and reject links; the link the manager follows (approveAccess) stores the answer, mails it
' to the user, and accessRequest answers it. Each test makes and removes its own rows.
Public Class ApprovazioneAccessoTests
    <Fact>
    Public Sub ApprovedByTheManagerAnswersApprovedAndMailsIt()
        Dim Esito = Rispondi("t-apr1", 0)
        Assert.Contains("Subject: APPROVATA - Richiesta accesso Pegaso", Esito.Mail)
        Assert.Equal("APPROVED", Esito.Stato)
    End Sub

    ' The reject link answers denied and mails the attempts left (one of three used).
    <Fact>
    Public Sub RejectedByTheManagerAnswersDeniedAndMailsIt()
        Dim Esito = Rispondi("t-apr2", 1)
        Assert.Contains("Subject: RIFIUTATA - Richiesta accesso Pegaso", Esito.Mail)
        Assert.Contains("<b>2 tentativi</b>", Esito.Mail)
        Assert.Equal("DENIED", Esito.Stato)
    End Sub

    ''' <summary>Requests access from Device, confirms the address, names the manager and follows the mailed link number Link
    ''' (0 approve, 1 reject); returns the outcome mail the user gets and the status accessRequest then answers.</summary>
    Private Function Rispondi(Device As String, Link As Integer) As (Mail As String, Stato As String)
        Sql("INSERT INTO pw_app_info (CODICE, DESCRIZIONE, TIPOFLUSSO) VALUES ('TAPRAPP', 'App dei test', 1)")
        Sql("INSERT INTO an_mobile_configurazioni (RESPONSABILE, APIURL, MOBILEURL, LUNGHEZZALOTTO) VALUES ('capo.apr@example.com', 'http://127.0.0.1:8080/', 'http://127.0.0.1:8080/', 8)")
        Dim Dati = {"pw-email", "luca.apr@example.com", "pw-device", Device, "pw-application", "TAPRAPP"}
        Dim Server As New Sockets.TcpListener(IPAddress.Loopback, 25)
        Server.Start()
        Try
            Dim Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            Dim R = Send("POST", "Access.svc/requireAccess", "{""name"":""Luca"",""surname"":""Neri"",""email"":""luca.apr@example.com"",""deviceId"":""" & Device & """,""model"":""Tablet"",""brand"":""Prova"",""application"":""TAPRAPP""}", {"Authorization", Basic("standalone", "standalone-pw")}.Concat(Dati).ToArray())
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no confirmation mail")
            Dim Conferma = Text.RegularExpressions.Regex.Match(Posta.Result, "href=""(?<u>[^""]+)""").Groups("u").Value
            Assert.Equal(HttpStatusCode.OK, Send("GET", Conferma.Substring(Base.Length), Nothing, "Authorization", Basic("sysauth", "sysauth-pw")).Status)
            Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            R = Send("POST", "Access.svc/requireApproval", "{""email"":""capo.apr@example.com""}", {"Authorization", Basic("xauth", "xauth-pw")}.Concat(Dati).ToArray())
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no approval mail")
            ' the manager's mail: Approva, then Respingi, each a link to the app's /access page, which hands its r on to approveAccess
            Dim Token = Text.RegularExpressions.Regex.Matches(Corpo(Posta.Result), "/access\?r=(?<t>[^""]+)""")(Link).Groups("t").Value
            Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            R = Send("GET", "Access.svc/approveAccess?token=" & Token, Nothing, "Authorization", Basic("basic", "basic-pw"))
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no outcome mail")
            Assert.Contains("RCPT TO:<luca.apr@example.com>", Posta.Result)
            R = Send("GET", "Access.svc/accessRequest", Nothing, {"Authorization", Basic("standalone", "standalone-pw")}.Concat(Dati).ToArray())
            Return (Posta.Result & Corpo(Posta.Result), JsonValue(R.Body, "status"))
        Finally
            Server.Stop()
            Sql("DELETE FROM dt_mobile_richieste WHERE APPLICAZIONE = 'TAPRAPP'")
            Sql("DELETE FROM an_mobile_utenti WHERE EMAIL = 'luca.apr@example.com'")
            Sql("DELETE FROM an_mobile_dispositivi WHERE ID = ?", Device)
            Sql("DELETE FROM an_mobile_configurazioni WHERE RESPONSABILE = 'capo.apr@example.com'")
            Sql("DELETE FROM pw_app_info WHERE CODICE = 'TAPRAPP'")
        End Try
    End Function

    ''' <summary>The HTML of a mail the site sends (base64 after the headers).</summary>
    Private Shared Function Corpo(Mail As String) As String
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(Text.RegularExpressions.Regex.Match(Mail, "\n\s*\n(?<b>[A-Za-z0-9+/=\s]+?)\n\.\s*\n").Groups("b").Value))
    End Function
End Class
