' Services that stood on a table, a column default or a seeded setting (issue 34), over HTTP on the started site: a portal access
' request naming a customer, a serial number of a lot stored with the schema's defaults, a profiled customer from the web shop.
Public Class TabelleSeedServiziTests

    ' A portal request whose device is a customer's VAT number, its address confirmed by the mailed link: the 'system' login opens
    ' the company's ticket from the model the seed names (MODELLOTICKETAUTH) and the seeded acknowledgement mail goes out.
    <Fact>
    Public Sub VerifiedPortalRequestOfACustomerOpensTheTicketAndMailsTheAcknowledgement()
        Sql("INSERT INTO pw_app_info (CODICE, DESCRIZIONE, TIPOFLUSSO) VALUES ('TSTPOR34', 'Portale clienti', 2)")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, CLIENTEFATTURAZIONE, PARTITAIVA, DITTA) VALUES ('TSTC34', 'CLIENTE', 'Cliente portale', 'TSTC34', '03403403401', '01')")
        Dim H = {"Authorization", Basic("standalone", "standalone-pw"), "pw-email", "anna.verdi@example.com", "pw-device", "03403403401", "pw-application", "TSTPOR34"}
        Dim Server As New Sockets.TcpListener(IPAddress.Loopback, 25)
        Server.Start()
        Try
            Dim Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            Dim R = Send("POST", "Access.svc/requireAccess", "{""name"":""Anna"",""surname"":""Verdi"",""email"":""anna.verdi@example.com"",""deviceId"":""03403403401"",""model"":""Tablet"",""brand"":""Prova"",""application"":""TSTPOR34""}", H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no mail reached the SMTP server")
            Dim Link = Text.RegularExpressions.Regex.Match(Posta.Result, "href=""(?<u>[^""]+)""").Groups("u").Value
            Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            R = Send("GET", Link.Substring(Base.Length), Nothing, "Authorization", Basic("sysauth", "sysauth-pw"))
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_ticket WHERE ARGOMENTO = 'ACCPORT' AND TIPO = 'RICHACC' AND UTENTEIMMISSIONE = 'system'")))
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no acknowledgement reached the SMTP server")
            Assert.Contains("RCPT TO:<anna.verdi@example.com>", Posta.Result)
            Assert.Contains("Subject: Portale clienti: richiesta di accesso presa in carico", Posta.Result)
        Finally
            Server.Stop()
            Sql("DELETE FROM dt_ticket WHERE ARGOMENTO = 'ACCPORT'")
            Sql("DELETE FROM pw_contatori WHERE CODICE = 'CNTACCPORT'")
            Sql("DELETE FROM dt_mobile_richieste WHERE APPLICAZIONE = 'TSTPOR34'")
            Sql("DELETE FROM an_mobile_utenti WHERE EMAIL = 'anna.verdi@example.com'")
            Sql("DELETE FROM an_mobile_dispositivi WHERE ID = '03403403401'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TSTC34'")
            Sql("DELETE FROM pw_app_info WHERE CODICE = 'TSTPOR34'")
        End Try
    End Sub

    ' A lot stored with the schema's defaults for its states (not in use, analysis not done): its serial number is found.
    <Fact>
    Public Sub SerialNumberFoundOnALotWithDefaultStates()
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, DITTA) VALUES ('P', 'TSTLI34', 'TSTS34', '01')")
        Dim L = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_lotti_head WHERE LOTTOINTERNO = 'TSTLI34'"))
        Sql("INSERT INTO dt_lotti_sn (CHIAVE, SERIALE, CODICEPRODOTTO, CHIAVETESTATALOTTO, DITTA) VALUES (990341, 'TSTSN34', 'TSTS34', ?, '01')", L)
        Try
            Dim R = Send("GET", "ProductionOrder.svc/CheckSerialNumber?ProductCode=TSTS34&SerialCode=TSTSN34", Nothing, "pw-user", "pwnet")
            Assert.True(JsonValue(R.Body, "InternalLotCode") = "TSTLI34", R.Body)
        Finally
            Sql("DELETE FROM dt_lotti_sn WHERE CHIAVE = 990341")
            Sql("DELETE FROM dt_lotti_head WHERE CHIAVE = ?", L)
        End Try
    End Sub
End Class
