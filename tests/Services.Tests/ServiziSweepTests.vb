' The 003 operations mended in the services sweep, over HTTP on the started site; each test makes and removes its own rows
Public Class ServiziSweepTests
    ' An app whose access a manager approves (TIPOFLUSSO 1): the confirmed user names the manager (requireApproval), whose app
    ' configuration is on file; the approval mail goes to the manager from the site's sender, the request waits for the manager,
    ' and resendAccessApproval mails the manager again.
    <Fact>
    Public Sub ManagerApprovalRequestedAndResent()
        Sql("INSERT INTO pw_app_info (CODICE, DESCRIZIONE, TIPOFLUSSO) VALUES ('TSWAPP', 'App dei test', 1)")
        Sql("INSERT INTO an_mobile_configurazioni (RESPONSABILE, APIURL, MOBILEURL, LUNGHEZZALOTTO) VALUES ('capo.sw@example.com', 'http://127.0.0.1:8080/', 'http://127.0.0.1:8080/', 8)")
        Dim Dati = {"pw-email", "luca.sw@example.com", "pw-device", "t-sw1", "pw-application", "TSWAPP"}
        Dim Server As New Sockets.TcpListener(IPAddress.Loopback, 25)
        Server.Start()
        Try
            Dim Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            Dim R = Send("POST", "Access.svc/requireAccess", "{""name"":""Luca"",""surname"":""Neri"",""email"":""luca.sw@example.com"",""deviceId"":""t-sw1"",""model"":""Tablet"",""brand"":""Prova"",""application"":""TSWAPP""}", {"Authorization", Basic("standalone", "standalone-pw")}.Concat(Dati).ToArray())
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no confirmation mail")
            Dim Link = Text.RegularExpressions.Regex.Match(Posta.Result, "href=""(?<u>[^""]+)""").Groups("u").Value
            Assert.Equal(HttpStatusCode.OK, Send("GET", Link.Substring(Base.Length), Nothing, "Authorization", Basic("sysauth", "sysauth-pw")).Status)
            Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            R = Send("POST", "Access.svc/requireApproval", "{""email"":""capo.sw@example.com""}", {"Authorization", Basic("xauth", "xauth-pw")}.Concat(Dati).ToArray())
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no approval mail")
            Assert.Contains("MAIL FROM:<pwnet@localhost>", Posta.Result)
            Assert.Contains("RCPT TO:<capo.sw@example.com>", Posta.Result)
            Assert.Contains("Subject: Neri Luca - Richiesta accesso Pegaso", Posta.Result)
            R = Send("GET", "Access.svc/accessRequest", Nothing, {"Authorization", Basic("standalone", "standalone-pw")}.Concat(Dati).ToArray())
            Assert.Equal("WAIT_MANAGER_APPROVAL", JsonValue(R.Body, "status"))
            Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            R = Send("POST", "Access.svc/resendAccessApproval", Nothing, {"Authorization", Basic("basic", "basic-pw")}.Concat(Dati).ToArray())
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no resent approval mail")
            Assert.Contains("RCPT TO:<capo.sw@example.com>", Posta.Result)
        Finally
            Server.Stop()
            Sql("DELETE FROM dt_mobile_richieste WHERE APPLICAZIONE = 'TSWAPP'")
            Sql("DELETE FROM an_mobile_utenti WHERE EMAIL = 'luca.sw@example.com'")
            Sql("DELETE FROM an_mobile_dispositivi WHERE ID = 't-sw1'")
            Sql("DELETE FROM an_mobile_configurazioni WHERE RESPONSABILE = 'capo.sw@example.com'")
            Sql("DELETE FROM pw_app_info WHERE CODICE = 'TSWAPP'")
        End Try
    End Sub

    ' The complaint portal's products go out under their contract's names, with the full description ("desc").
    <Fact>
    Public Sub ComplaintPortalProductsUnderTheirContractNames()
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TSWK')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSWA1', 'Valvola', 'PZ', '01', NOW())")
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, QUANTITA, CLIENTEFATTURAZIONE, DITTA) VALUES (990971, 'TSWB1', 20261210, 'TSWA1', 4, 'TSWK', '01')")
        Try
            Dim R = Send("GET", "PegasoMobile.svc/complaints/products?query=TSWA&az=01&kddt=990971&kord=-1&kfat=0", Nothing, "Authorization", "Bearer " & MobileToken("t-sw2"), "pw-device", "t-sw2", "pw-user", "pwnet")
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Equal("TSWA1", JsonValue(R.Body, "key"))
            Assert.Equal("TSWA1 - Valvola", JsonValue(R.Body, "desc"))
        Finally
            Sql("DELETE FROM dt_ddtven_rows WHERE CHIAVEDDT = 990971")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSWA1'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEELEMENTO = 'TSWK'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-sw2'")
        End Try
    End Sub
End Class
