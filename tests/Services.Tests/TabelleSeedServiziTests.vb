' Services that rest on a table, a column default or a seeded setting, over HTTP on the started site: a portal access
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

    ' A profiled web customer (code 34, invoicing) sent with a customer order of the registration kind: the customer is created with
    ' its financial parameters, its standard account the company's default for customers (pw_contstd_ele) followed by its code.
    <Fact>
    Public Sub ProfiledCustomerCreatedWithTheDefaultStandardAccount()
        Sql("INSERT INTO pw_contstd_ele (TIPOELEMENTO, NAZIONE, LOCAEST, UE, CONTOSTANDARD, DITTA) VALUES ('CLIENTE', '', 0, 0, '1234', '01')")
        Dim Addr = "{""Code"":1,""Address"":""Via Po 3"",""City"":""Torino"",""Province"":"""",""ZipCode"":""10100"",""Phone"":"""",""Nation"":""IT"",""DeliveryNotes"":""""}"
        Dim Order = "{""DocumentID"":""W34"",""OrdNumber"":""TSEC34"",""OrdDate"":20261214,""OrdType"":31,""OrdOrig"":0,""OrdCausalType"":0,""References"":"""",""ReferencesDate"":0,""PaymentType"":0," &
            """Nominee"":{""Code"":""34"",""Name"":""Luca"",""Surname"":""Bianchi"",""TAX_VATNumber"":"""",""Email"":""l@example.com"",""Invoicing"":1,""RecipientCode"":""0000000"",""PecEmail"":"""",""InvoiceAddress"":" & Addr & ",""ShippingAddress"":" & Addr & "}," &
            """Rows"":[]}"
        Try
            Dim R = Send("POST", "eCommerce.svc/SendClientOrder", Order, CommercioTests.ShopHeaders())
            Assert.True(CStr(Sql("SELECT MAX(CONTOSTANDARD) FROM vl_enti_pfin WHERE CODICE = 'E000000034'") & "") = "1234E000000034", R.Body)
        Finally
            For Each T In {"an_enti_indi WHERE ELEMENTO", "an_enti_pfin WHERE ELEMENTO", "an_enti_blk WHERE ELEMENTO", "an_enti WHERE CODICE"} : Sql("DELETE FROM " & T & " = 'E000000034'") : Next
            Sql("DELETE FROM pw_contstd_ele WHERE CONTOSTANDARD = '1234'")
            Sql("DELETE FROM ws_request_ec WHERE JSON LIKE '%TSEC34%'")
        End Try
    End Sub
End Class
