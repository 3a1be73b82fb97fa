' The web shop (eCommerce.svc), the MES devices (ProductionOrder.svc) and the portals (Portali.svc) over HTTP; each test makes and removes its own rows
Public Class CommercioTests
    ''' <summary>Crypt1/Crypt2 as the shop sends them: the UTC timestamp AES-encrypted with the first 16 characters of ECOMMERCE_PASSWORD and ECOMMERCE_SHAREDSECRET (web.config).</summary>
    Friend Shared Function ShopHeaders() As String()
        ' The timestamp has a fixed format with milliseconds and a trailing Z, 24 characters in
        ' all. InvariantCulture keeps the separators the same on every machine.
        Dim Ts = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", Globalization.CultureInfo.InvariantCulture)
        ' The first 16 ASCII characters give a 16-byte, AES-128 key; a shorter string makes
        ' Substring throw. ECB needs no IV. With the default PKCS7 padding the 24 bytes become 32,
        ' and Base64 turns them into 44 characters.
        Dim Crypt = Function(Pwd As String)
                        Using A = Security.Cryptography.Aes.Create()
                            A.Key = Text.Encoding.ASCII.GetBytes(Pwd.Substring(0, 16)) : A.Mode = Security.Cryptography.CipherMode.ECB
                            Dim B = Text.Encoding.ASCII.GetBytes(Ts)
                            Return Convert.ToBase64String(A.CreateEncryptor().TransformFinalBlock(B, 0, B.Length))
                        End Using
                    End Function
        ' Only the first 16 characters of each literal are used, so those must equal the start of
        ' the site's two settings.
        Return {"Crypt1", Crypt("ecommerce-pw-0123456789"), "Crypt2", Crypt("ecommerce-secret-0123456789")}
    End Function

    <Fact>
    Public Sub ECommerceProductByEan()
        ' Only the product row is removed beforehand; the lookup rows are removed in Finally.
        Sql("DELETE FROM an_prod WHERE CODICE = 'TSECP1'")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, DESCRIZIONEBREVE, UM, EAN13, PESO, FAMIGLIA, SOTTOGRUPPO, TARIFFADOGANALE, DITTA, PWDATA) VALUES ('TSECP1', 'Prodotto web', 'Bici da corsa', 'NR', '8009990000011', 2.5, 'TSECF', 'TSECS', 'TSECT', '01', NOW())")
        Sql("INSERT INTO an_prod_fam (CODICE, DESCRIZIONE, DITTA) VALUES ('TSECF', 'Biciclette', '01')")
        Sql("INSERT INTO an_prod_stgr (CODICE, DESCRIZIONE, DITTA) VALUES ('TSECS', 'Corsa', '01')")
        Sql("INSERT INTO an_tarifdogana (CODICE, DESCRIZIONE, DITTA) VALUES ('TSECT', 'Velocipedi', '01')")
        ' pw_pa_conf declares a DISCONTINUO column for an_prod_pa. The product's value row 1 holds
        ' 'S', which comes back as DiscontinuedProduct.
        Sql("INSERT INTO pw_pa_conf (NOMETABELLA, CAMPO, TIPO, LUNGHEZZA, ORDINE) VALUES ('an_prod_pa', 'DISCONTINUO', 's', '100', 1)")
        Sql("INSERT INTO an_prod_pa (CODICE, NUMRIGAVALORE, DISCONTINUO, DITTA) VALUES ('TSECP1', 1, 'S', '01')")
        Try
            ' The product is looked up by EAN13, not by its code.
            Dim R = Send("GET", "eCommerce.svc/GetProduct?EAN13=8009990000011", Nothing, ShopHeaders())
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("TSECP1", JsonValue(R.Body, "ProductID"))
            ' ProductName comes from DESCRIZIONEBREVE, not from DESCRIZIONE.
            Assert.Equal("Bici da corsa", JsonValue(R.Body, "ProductName"))
            ' The category, subcategory and tariff descriptions come from the family, subgroup and
            ' customs rows inserted above.
            Assert.Equal("Biciclette", JsonValue(R.Body, "CategoryName"))
            Assert.Equal("Corsa", JsonValue(R.Body, "SubcategoryName"))
            Assert.Equal("Velocipedi", JsonValue(R.Body, "CustomTariffDesc"))
            Assert.Equal("S", JsonValue(R.Body, "DiscontinuedProduct"))
            ' wrong shop keys: an empty product
            Assert.Equal("null", JsonValue(Send("GET", "eCommerce.svc/GetProduct?EAN13=8009990000011", Nothing, "Crypt1", "x", "Crypt2", "y").Body, "ProductID"))
        Finally
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSECP1'")
            Sql("DELETE FROM an_prod_pa WHERE CODICE = 'TSECP1'")
            Sql("DELETE FROM pw_pa_conf WHERE NOMETABELLA = 'an_prod_pa' AND CAMPO = 'DISCONTINUO'")
            Sql("DELETE FROM an_prod_fam WHERE CODICE = 'TSECF'")
            Sql("DELETE FROM an_prod_stgr WHERE CODICE = 'TSECS'")
            Sql("DELETE FROM an_tarifdogana WHERE CODICE = 'TSECT'")
            ' The request log keeps the EAN as the JSON of this GET, so it is matched exactly.
            Sql("DELETE FROM ws_request_ec WHERE JSON = '8009990000011'")
        End Try
    End Sub

    <Fact>
    Public Sub ECommerceOrderQueuedOnceThenPaid()
        ' Leftovers of a failed run are removed before inserting, since these codes are fixed.
        Sql("DELETE FROM an_enti WHERE CODICE = 'ECOCC'")
        Sql("DELETE FROM an_modpag WHERE CODICE IN ('CC', 'PP')")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TSECO1'")
        ' ECOCC is the INTESTATARIO the queued order is checked against below. The order's Nominee
        ' only has code "0".
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, CLIENTEFATTURAZIONE, DITTA) VALUES ('ECOCC', 'CLIENTE', 'Cliente occasionale web', 'ECOCC', '01')")
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, DITTA) VALUES ('CC', 'Carta di credito', '01'), ('PP', 'PayPal', '01')")
        ' The addresses' Nation value ZW matches this row's PREFISSONAZIONE2.
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, PREFISSONAZIONE2, DITTA) VALUES ('986', 'Nazione web', 'ZW', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSECO1', 'Casco', 'NR', '01', NOW())")
        ' The same address object is used both for invoicing and for shipping.
        Dim Addr = "{""Code"":0,""Address"":""Via Roma 1"",""City"":""Roma"",""Province"":""RM"",""ZipCode"":""00100"",""Phone"":"""",""Nation"":""ZW"",""DeliveryNotes"":""""}"
        Dim Order = "{""DocumentID"":""W1"",""OrdNumber"":""TSEC001"",""OrdDate"":20261214,""OrdType"":30,""OrdOrig"":0,""OrdCausalType"":0,""References"":"""",""ReferencesDate"":0,""PaymentType"":0," &
            """Nominee"":{""Code"":""0"",""Name"":""Mario"",""Surname"":""Rossi"",""TAX_VATNumber"":"""",""Email"":""m@example.com"",""Invoicing"":0,""RecipientCode"":"""",""PecEmail"":"""",""InvoiceAddress"":" & Addr & ",""ShippingAddress"":" & Addr & "}," &
            """Rows"":[{""Key"":""1"",""ProdCode"":""TSECO1"",""ProdDesc"":"""",""Quantity"":2,""Price"":35,""FreeSample"":false}]}"
        Try
            Dim R = Send("POST", "eCommerce.svc/SendClientOrder", Order, ShopHeaders())
            Assert.Equal("true", JsonValue(R.Body, "Result"))
            ' The queued order row carries payment term CC.
            Assert.Equal("CC", Sql("SELECT MODPAGAMENTO FROM ws_ordven_ric_queue WHERE METODO = 'SendClientOrder' AND NUMEROORDINE = 'TSEC001' AND INTESTATARIO = 'ECOCC'"))
            ' the same order again: refused, still one request in the queue
            R = Send("POST", "eCommerce.svc/SendClientOrder", Order, ShopHeaders())
            Assert.Equal("false", JsonValue(R.Body, "Result"))
            Assert.Contains("Order in processing queue", R.Body)
            ' The count is taken before SendPaymentNotify adds its own row with the same number.
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM ws_ordven_ric_queue WHERE NUMEROORDINE = 'TSEC001'")))
            ' its payment is queued with the payment term of the payment type (PayPal)
            R = Send("POST", "eCommerce.svc/SendPaymentNotify", "{""OrderNumber"":""TSEC001"",""Paid"":true,""PayPalID"":""PAY1"",""PaymentType"":3}", ShopHeaders())
            Assert.Equal("true", JsonValue(R.Body, "Result"))
            ' The notification is queued as a separate row, told apart by METODO.
            Assert.Equal("PP", Sql("SELECT MODPAGAMENTO FROM ws_ordven_ric_queue WHERE METODO = 'SendPaymentNotify' AND NUMEROORDINE = 'TSEC001'"))
        Finally
            ' Deleting by number removes the queue rows of both methods.
            Sql("DELETE FROM ws_ordven_ric_queue WHERE NUMEROORDINE = 'TSEC001'")
            Sql("DELETE FROM ws_request_ec WHERE JSON LIKE '%TSEC001%'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'ECOCC'")
            Sql("DELETE FROM an_modpag WHERE CODICE IN ('CC', 'PP')")
            Sql("DELETE FROM an_nazioni WHERE CODICE = '986'")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSECO1'")
        End Try
    End Sub

    <Fact>
    Public Sub ProductionOrderStartedOnUsersMachine()
        ' User tsecpo is linked to employee TSPOE, who is enabled on machine TSPOI. That machine
        ' has phase TSPOF on line TSPOL.
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME) VALUES ('tsecpo', 'tsecpo', 'Operatore', 'Linea')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('tsecpo', '01', 1, 'TSPOE')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TSPOE', 'DIPENDENTE', 'Operatore linea', '01')")
        Sql("INSERT INTO an_prz_impianti_daut (CODICECENTRODILAVORO, CODICEDIPENDENTE, DITTA) VALUES ('TSPOI', 'TSPOE', '01')")
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, FASEASSEGNATA, LINEAPRODUZIONE, DITTA) VALUES ('TSPOI', 'Banco avvitatura', 'TSPOF', 'TSPOL', '01')")
        Sql("INSERT INTO an_prz_fasi (CODICE, DESCRIZIONE, STOCCAGGIO, DITTA) VALUES ('TSPOF', 'Avvitatura', 1, '01')")
        Sql("INSERT INTO an_prz_linee (CODICE, DESCRIZIONE, DITTA) VALUES ('TSPOL', 'Linea motori', '01')")
        Sql("INSERT INTO dt_ordprz (NUMEROORDINE, ANNO, CODICEPRODOTTO, DESCPROD, MAGAZZINO, UM, QUANTITA, LINEAPRODUZIONE, STATOORDINE, DATAORDINE, DATACREAZIONE, DITTA) VALUES ('TSPO1', 2026, 'TSPOP', 'Motore', 'MAGT1', 'PZ', 10, 'TSPOL', 'L', 20261214, NOW(), '01')")
        ' K, the order's key, links the phase, the detection, the StartDetection body and the
        ' cleanup.
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE = 'TSPO1'"))
        ' The phase has 3 of 10 pieces produced. Its ISTRUZIONI hold the PRG entry asserted as
        ' Program below.
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, QUANTITAPRODOTTA, LINEAPRODUZIONE, CENTRODILAVOROPREVISTO, SEQUENZA, STATOFASE, ISTRUZIONI, DITTA) VALUES (?, 'TSPOF', 'TSPOP', 'PZ', 10, 3, 'TSPOL', 'TSPOI', 10, 'I', 'PRG:11;OK:12;KO:13', '01')", K)
        ' The detection takes the phase key as MAX(CHIAVE) among the order's phases. It has a
        ' start time and no end, which is what makes the order count as started on TSPOI.
        Sql("INSERT INTO dt_ordprz_ril (CHIAVEORDINE, CHIAVEFASE, CENTRODILAVORO, CODICEDIPENDENTE, DATAORAINIZIO, DITTA) SELECT ?, MAX(CHIAVE), 'TSPOI', 'TSPOE', NOW(), '01' FROM dt_ordprz_fasi WHERE CHIAVEORDINE = ?", K, K)
        Try
            ' Only the pw-user header is sent, with no Authorization.
            Dim H = {"pw-user", "tsecpo"}
            Dim R = Send("GET", "ProductionOrder.svc/GetProductionOrderStarted?userCode=tsecpo", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("false", JsonValue(R.Body, "error"))
            Assert.Equal("TSPO1", JsonValue(R.Body, "Number"))
            Assert.Equal("Linea motori", JsonValue(R.Body, "ProductionLineDescription"))
            Assert.Equal("Avvitatura", JsonValue(R.Body, "ProductionPhaseDescription"))
            Assert.Equal("11", JsonValue(R.Body, "Program"))
            ' a serial started on the phase is recorded once; starting it again is refused
            Dim S = "{""OrderKey"":" & K & ",""ProductionPhase"":""TSPOF"",""SerialNumber"":""TSSN1""}"
            Assert.Equal("false", JsonValue(Send("POST", "ProductionOrder.svc/StartDetection", S, H).Body, "error"))
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_sn WHERE CHIAVEORDINE = ? AND CODICESERIALE = 'TSSN1'", K)))
            ' The same body sent again returns error true, and the count above was taken between
            ' the two calls.
            Assert.Equal("true", JsonValue(Send("POST", "ProductionOrder.svc/StartDetection", S, H).Body, "error"))
        Finally
            ' Child rows are deleted before the order, then the lookup rows, then the user.
            Sql("DELETE FROM dt_ordprz_sn WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_ril WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_prog WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz_fasi WHERE CHIAVEORDINE = ?", K)
            Sql("DELETE FROM dt_ordprz WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_prz_linee WHERE CODICE = 'TSPOL'")
            Sql("DELETE FROM an_prz_fasi WHERE CODICE = 'TSPOF'")
            Sql("DELETE FROM an_prz_impianti WHERE CODICE = 'TSPOI'")
            Sql("DELETE FROM an_prz_impianti_daut WHERE CODICECENTRODILAVORO = 'TSPOI'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TSPOE'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'tsecpo'")
            Sql("DELETE FROM an_utenti WHERE CODICE = 'tsecpo'")
        End Try
    End Sub

    <Fact>
    Public Sub PortalsLookupList()
        ' Only TSEKM's description contains "chilometrico", so the search must return it and leave
        ' out TSEVT.
        Sql("INSERT INTO an_notespesa_tipo (CODICE, DESCRIZIONE, DITTA) VALUES ('TSEKM', 'Rimborso chilometrico', '01'), ('TSEVT', 'Vitto', '01')")
        Try
            ' The Search-Application and Search-Type headers choose the list, and searchQuery
            ' filters it by description.
            Dim R = Send("GET", "Portali.svc/getCodeValueList?searchQuery=chilometrico", Nothing, "Search-Application", "NotaSpese", "Search-Type", "TipoSpesa")
            Assert.Equal("true", JsonValue(R.Body, "success"))
            Assert.Contains("{""code"":""TSEKM"",""value"":""Rimborso chilometrico""}", R.Body)
            Assert.DoesNotContain("TSEVT", R.Body)
            ' A Search-Type that no list matches is reported as strError, not as an HTTP failure.
            R = Send("GET", "Portali.svc/getCodeValueList?searchQuery=", Nothing, "Search-Application", "NotaSpese", "Search-Type", "Nessuno")
            Assert.Equal("er_SearchTypeNotFound", JsonValue(R.Body, "strError"))
        Finally
            Sql("DELETE FROM an_notespesa_tipo WHERE CODICE IN ('TSEKM', 'TSEVT')")
        End Try
    End Sub

    <Fact>
    Public Sub SupportTicketCreatedForUsersEntity()
        ' This links pwnet to TSSPE, the entity the new ticket is created for.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TSSPE')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TSSPE', 'CLIENTE', 'Cliente assistenza', '01')")
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TSSPA', 'Assistenza', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TSSPT', 'Guasto', '01')")
        ' the portal's topic/type (ticket settings) and its numbering TK + 5 digits (attachments go under the shipped public document type)
        Sql("INSERT INTO dt_ticket_imp (ARGOMENTO, TIPO, ATTIVO, FUNZIONE, GRUPPO, UTENTE, DITTA) VALUES ('TSSPA', 'TSSPT', 1, 4, '', '', '01')")
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, TABELLA, DATABASE, RICERCACODICE, RICERCADESCRIZIONE, CONDIZIONE, STATO, ELEMENTI, LUNGHEZZAFISSA, SIGLA) VALUES " &
            "('01', 'TICKET', 'A_TSSPA', 1, 'Prefisso', 'V', 2, 'TK', '', '', '', '', '', '', '', '', ''), ('01', 'TICKET', 'A_TSSPA', 2, 'Numero', 'N', 5, 'TSTK', '', '', '', '', '', '', '', 'true', '')")
        ' This ticket belongs to entity TSSPX, which pwnet is not linked to, although pwnet
        ' entered it.
        Sql("INSERT INTO dt_ticket (DITTA, DITTAORIGINE, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DATAIMMISSIONE, UTENTEIMMISSIONE, CODICEELEMENTO) VALUES ('01', '01', 'NTSSPX', 'INC', 'TSSPA', 'TSSPT', 'Altro cliente', NOW(), 'pwnet', 'TSSPX')")
        Try
            ' Device t-hec1 gets its pw_accessi_mobile row from MobileToken, and that row is
            ' deleted in Finally.
            Dim H = {"Authorization", "Bearer " & MobileToken("t-hec1"), "pw-device", "t-hec1", "pw-user", "pwnet"}
            Dim Body As String
            ' The ticket is sent as multipart form data, with its JSON in a part named "data".
            Using C As New HttpClient(), F As New MultipartFormDataContent()
                F.Add(New StringContent("{""Company"":""01"",""Entity"":""TSSPE"",""Argument"":""TSSPA"",""Type"":""TSSPT"",""Priority"":0,""Subject"":""Stampante ferma"",""Description"":""non stampa""}"), "data")
                Dim Req As New HttpRequestMessage(HttpMethod.Post, Base & "Portali.svc/support/ticket") With {.Content = F}
                ' The loop steps through name and value pairs and stops at H.Length - 2, so H(i +
                ' 1) stays in range: 6 entries give i = 0, 2, 4. TryAddWithoutValidation lets the
                ' Bearer value and custom headers through as written.
                For i = 0 To H.Length - 2 Step 2 : Req.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Next
                Body = C.SendAsync(Req).Result.Content.ReadAsStringAsync().Result
            End Using
            Assert.Equal("false", JsonValue(Body, "error"))
            ' The number comes from the A_TSSPA numbering: prefix TK, then counter TSTK padded to
            ' 5 digits, starting at 1. Deleting TSTK in Finally makes every run start again at
            ' TK00001.
            Assert.Equal("TK00001", JsonValue(Body, "Number"))
            Assert.Contains("""Entity"":{""code"":""TSSPE"",""value"":""Cliente assistenza""}", Body)
            ' The ticket is read back by company and by the Key from the create reply.
            Dim R = Send("GET", "Portali.svc/support/ticket/01/" & JsonValue(Body, "Key"), Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("Stampante ferma", JsonValue(R.Body, "Subject"))
            ' a ticket of an entity the user is not linked to
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'NTSSPX'"))
            ' The answer is Unauthorized, so access follows the user's entity link, not who
            ' entered the ticket.
            Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "Portali.svc/support/ticket/01/" & K, Nothing, H).Status)
        Finally
            ' Attachments are deleted before their tickets, for both entities.
            Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET IN (SELECT CHIAVE FROM dt_ticket WHERE CODICEELEMENTO IN ('TSSPE', 'TSSPX'))")
            Sql("DELETE FROM dt_ticket WHERE CODICEELEMENTO IN ('TSSPE', 'TSSPX')")
            Sql("DELETE FROM pw_contatori WHERE CODICE = 'TSTK'")
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'TICKET' AND CODICE = 'A_TSSPA'")
            Sql("DELETE FROM dt_ticket_imp WHERE ARGOMENTO = 'TSSPA'")
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TSSPA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TSSPT'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TSSPE'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSSPE'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-hec1'")
        End Try
    End Sub
End Class
