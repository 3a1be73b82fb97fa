' One job per service over HTTP; each test makes and removes its own rows
Public Class ServicesTests
    <Fact>
    Public Sub PegasoMobileNotifications()
        ' Random.Next(99999) returns 0 to 99998, so K falls between 900000 and 999998, a range
        ' kept apart from low seeded keys.
        Dim K = 900000 + New Random().Next(99999)
        Sql("INSERT INTO pw_notifiche (DITTA, CHIAVE, PROGRAMMAORIGINE, TITOLONOTIFICA, DESCNOTIFICA, UTENTENOTIFICA, DATAORANOTIFICA, DATAORANOTIFICAORIGINALE, DATACREAZIONE, USERCREAZIONE, MOSTRATA) VALUES ('01', ?, 'PWNET', 'tsvc', 'Notifica dei test', 'pwnet', CURRENT_TIMESTAMP, CURRENT_TIMESTAMP, CURRENT_TIMESTAMP, 'pwnet', 1)", K)
        Try
            ' An empty lastSync asks for notifications with no lower time bound.
            Dim R = Send("GET", "PegasoMobile.svc/getNotifications?lastSync=", Nothing, "Authorization", "Bearer " & MobileToken("t-pm1"), "pw-device", "t-pm1", "pw-user", "pwnet")
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The trailing comma pins the whole key: for K = 900001, a notification keyed 9000012
            ' would not satisfy the match.
            Assert.Contains("""key"":" & K & ",", R.Body)
        Finally
            Sql("DELETE FROM pw_notifiche WHERE CHIAVE = ?", K)
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pm1'")
        End Try
    End Sub

    <Fact>
    Public Sub WarehouseProductLookup()
        ' Index 1 of H is the Authorization value, which is swapped later for a wrong password
        ' while the other headers stay the same.
        Dim H = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
        ' A row left over from an earlier failed run is removed first, so the insert that follows
        ' cannot collide with it.
        Sql("DELETE FROM an_prod WHERE CODICE = 'TSVCWH1'")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSVCWH1', 'Prodotto dei test', 'NR', '01', CURRENT_TIMESTAMP)")
        Try
            Dim R = Send("GET", "Warehouse.svc/GetProduct?ProductCode=TSVCWH1", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("Prodotto dei test", JsonValue(R.Body, "Description"))
            H(1) = Basic("warehouse", "no")
            ' Any status other than 200 counts here, so the check does not depend on which error
            ' code the service uses for bad credentials.
            Assert.NotEqual(HttpStatusCode.OK, Send("GET", "Warehouse.svc/GetProduct?ProductCode=TSVCWH1", Nothing, H).Status)
        Finally
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSVCWH1'")
        End Try
    End Sub

    <Fact>
    Public Sub SpoolerQueueDocument()
        Dim H = {"Authorization", Basic("basic", "basic-pw"), "pw-company", "01"}
        ' GetTempFileName creates the file on disk. Its text is what PrintingQueue/{key} must
        ' return, because the queue row stores only its path.
        Dim F = IO.Path.GetTempFileName()
        IO.File.WriteAllText(F, "documento da stampare")
        Sql("INSERT INTO an_stampanti (DESCRIZIONE, CODASTAMPA, DITTA) VALUES ('tsvc', 'TSVCQ', '01')")
        Sql("INSERT INTO dt_arch_xstampa (PERCORSODOCUMENTO, STAMPANTE, CODASTAMPA, DITTA, PARAMETRISTAMPA) VALUES (?, 'P1', 'TSVCQ', '01', '')", F)
        ' The queue row's key is read back by queue code. The listing, download and delete calls
        ' below all use it.
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_arch_xstampa WHERE CODASTAMPA = 'TSVCQ'"))
        Try
            Assert.Equal("true", JsonValue(Send("GET", "Spooler.svc/TestConnection", Nothing, H).Body, "result"))
            Assert.Contains("""TSVCQ""", Send("GET", "Spooler.svc/PrintingQueue", Nothing, H).Body)
            ' With a queue filter and max_items=5, the listing must still include this row's key.
            ' The trailing comma stops a longer key from matching.
            Assert.Contains("""Key"":" & K & ",", Send("GET", "Spooler.svc/PrintingQueue?queue=TSVCQ&max_items=5", Nothing, H).Body)
            Dim D = Send("GET", "Spooler.svc/PrintingQueue/" & K, Nothing, H)
            Assert.Equal(HttpStatusCode.OK, D.Status)
            Assert.Equal("documento da stampare", D.Body)
            Assert.Equal(HttpStatusCode.OK, Send("DELETE", "Spooler.svc/PrintingQueue/" & K, Nothing, H).Status)
            ' The HTTP DELETE must remove the row itself, so the count for its key drops to 0.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_arch_xstampa WHERE CHIAVE = ?", K)))
        Finally
            Sql("DELETE FROM dt_arch_xstampa WHERE CODASTAMPA = 'TSVCQ'")
            Sql("DELETE FROM an_stampanti WHERE CODASTAMPA = 'TSVCQ'")
            IO.File.Delete(F)
        End Try
    End Sub

    <Fact>
    Public Sub MktPlatformRejectsInvalidInvoice()
        ' Every supplier field is empty, so validation must reject the invoice; the expected
        ' message names the missing VAT code.
        Dim Inv = "{""DocumentID"":""TSVCMK1"",""Number"":"""",""Date"":0,""Causal"":"""",""Currency"":"""",""ActivityName"":"""",""Document"":"""",""Bank"":{""BankName"":"""",""IBAN"":"""",""SwiftCode"":""""},""Rows"":[]," &
            """Supplier"":{""BusinessName"":"""",""VATCode"":"""",""FiscalCode"":"""",""PersonType"":"""",""Nation"":"""",""Currency"":"""",""Address"":{""Address"":"""",""Number"":"""",""City"":"""",""Province"":"""",""Nation"":"""",""Zip"":""""}}}"
        Try
            Assert.Equal(HttpStatusCode.Unauthorized, Send("POST", "MktPlatform.svc/SendInvoice", Inv, "Authorization", Basic("mktplatform", "no")).Status)
            Dim R = Send("POST", "MktPlatform.svc/SendInvoice", Inv, "Authorization", Basic("mktplatform", "mktplatform-pw"))
            Assert.Equal(HttpStatusCode.BadRequest, R.Status)
            Assert.Contains("Supplier VAT Code not set", R.Body)
            ' Exactly one logged request carries TSVCMK1 with an er_Invoice_not_valid error. That
            ' row comes from the authorized call, since the rejected-credentials call adds no row
            ' with that error.
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM ws_request_mk WHERE JSON LIKE '%TSVCMK1%' AND ERROREPW LIKE 'er_Invoice_not_valid%'")))
        Finally
            Sql("DELETE FROM ws_request_mk WHERE JSON LIKE '%TSVCMK1%'")
        End Try
    End Sub

    ''' <summary>
    ''' pwnet is a prefix of pwnet2, so the test fails if the service allows a user whose code
    ''' merely starts inside the involved-users field. The project must still be returned, with
    ''' IsUserAllowed false.
    ''' </summary>
    <Fact>
    Public Sub PrjApprovalTellsAUserApartFromALongerCode()
        ' the project involves, and its topic shows to, pwnet2 only: pwnet is not allowed
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, UTENZEVISUALIZZAALL, DITTA) VALUES ('TSVCB', 'Argomento dei test', 'pwnet2', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TSVCU', 'Tipo dei test', '01')")
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', 'TSVCP2', 'INC', 'TSVCB', 'TSVCU', 'Progetto di altri', 'descrizione', NOW(), 'pwnet', 'pwnet2', 'pwnet2')")
        Try
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TSVCP2'"))
            Dim R = Send("GET", "PrjApproval.svc/GetProject?r=" & PrjKey(K), Nothing, "Authorization", Basic("loginpassword", "loginpassword-pw"))
            Assert.Equal(K.ToString, JsonValue(R.Body, "Key"))
            Assert.Equal("false", JsonValue(R.Body, "IsUserAllowed"))
        Finally
            Sql("DELETE FROM dt_ticket WHERE NUMERO = 'TSVCP2'")
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TSVCB'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TSVCU'")
        End Try
    End Sub

    ''' <summary>
    ''' PrjKey builds the r value: "k=K&amp;c=01&amp;u=pwnet" is encrypted with AES in its default
    ''' CBC mode with PKCS7 padding. The key is the SHA-256 hash of a fixed string (32 bytes, so
    ''' AES-256), and the random IV is prepended. For K = 42 the 17 plaintext bytes pad to 32,
    ''' giving 48 bytes with the IV and 64 Base64 characters.
    ''' </summary>
    Private Function PrjKey(K As Integer) As String
        Using A = Security.Cryptography.Aes.Create()
            A.Key = Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("<AES_PASSWORD>"))
            Dim D = Text.Encoding.UTF8.GetBytes("k=" & K & "&c=01&u=pwnet")
            ' The result is Base64url: '+' becomes '-', '/' becomes '_', and '=' padding is
            ' trimmed. For 48 bytes there is no padding to trim.
            Return Convert.ToBase64String(A.IV.Concat(A.CreateEncryptor().TransformFinalBlock(D, 0, D.Length)).ToArray()).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Using
    End Function

    <Fact>
    Public Sub PrjApprovalReadsProject()
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TSVCA', 'Argomento dei test', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TSVCT', 'Tipo dei test', '01')")
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', 'TSVCP1', 'INC', 'TSVCA', 'TSVCT', 'Progetto dei test', 'descrizione', NOW(), 'pwnet', 'pwnet', 'pwnet')")
        Try
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TSVCP1'"))
            Dim R = Send("GET", "PrjApproval.svc/GetProject?r=" & PrjKey(K), Nothing, "Authorization", Basic("loginpassword", "loginpassword-pw"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal(K.ToString, JsonValue(R.Body, "Key"))
            Assert.Equal("TSVCP1", JsonValue(R.Body, "Number"))
            Assert.Equal("Progetto dei test", JsonValue(R.Body, "Subject"))
            ' pwnet is assigned to the project and listed among the involved users, so it must be
            ' allowed.
            Assert.Equal("true", JsonValue(R.Body, "IsUserAllowed"))
        Finally
            Sql("DELETE FROM dt_ticket WHERE NUMERO = 'TSVCP1'")
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TSVCA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TSVCT'")
        End Try
    End Sub

    <Fact>
    Public Sub PrjApprovalAnswersEveryCall()
        Dim Key = PrjKey(999999)
        For i = 1 To 2 ' a ticket that is not there: an empty project, and the host keeps answering
            Dim R = Send("GET", "PrjApproval.svc/GetProject?r=" & Key, Nothing, "Authorization", Basic("loginpassword", "loginpassword-pw"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' A missing ticket comes back as a project whose Key is "0", with status 200, on every
            ' call.
            Assert.Equal("0", JsonValue(R.Body, "Key"))
        Next
    End Sub
End Class
