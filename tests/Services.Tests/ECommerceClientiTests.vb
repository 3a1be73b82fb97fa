' eCommerce.svc orders of the accepted types from a profiled customer and from a guest, and eCommerceService.svc's invoice
' for a new customer, over HTTP; each test makes and removes its own rows
Public Class ECommerceClientiTests
    ''' <summary>
    ''' Builds the SendClientOrder body. Numero goes to OrdNumber, Tipo to OrdType, Codice to
    ''' Nominee.Code as a string and Fatturazione to Invoicing. The invoice and shipping addresses
    ''' are the same object, with Code 1 when Codice &gt; 0 and 0 otherwise. For example,
    ''' Ordine("TSECL02", 31, 0, 0) sends Nominee Code "0", address Code 0 and Invoicing 0. Nation
    ''' ZW is the two-letter prefix Dati gives nation 986. The body has one row: product TSECL1,
    ''' quantity 1, price 80.
    ''' </summary>
    Private Shared Function Ordine(Numero As String, Tipo As Integer, Codice As Integer, Fatturazione As Integer) As String
        Dim Addr = "{""Code"":" & If(Codice > 0, 1, 0) & ",""Address"":""Via Roma 1"",""City"":""Harare"",""Province"":"""",""ZipCode"":""00100"",""Phone"":"""",""Nation"":""ZW"",""DeliveryNotes"":""""}"
        Return "{""DocumentID"":""W1"",""OrdNumber"":""" & Numero & """,""OrdDate"":20261214,""OrdType"":" & Tipo & ",""OrdOrig"":0,""OrdCausalType"":0,""References"":"""",""ReferencesDate"":0,""PaymentType"":0," &
            """Nominee"":{""Code"":""" & Codice & """,""Name"":""Anna"",""Surname"":""Bianchi"",""TAX_VATNumber"":"""",""Email"":""a@example.com"",""Invoicing"":" & Fatturazione & ",""RecipientCode"":"""",""PecEmail"":"""",""InvoiceAddress"":" & Addr & ",""ShippingAddress"":" & Addr & "}," &
            """Rows"":[{""Key"":""1"",""ProdCode"":""TSECL1"",""ProdDesc"":"""",""Quantity"":1,""Price"":80,""FreeSample"":false}]}"
    End Function

    ''' <summary>
    ''' The payment types, the nation with prefix ZW and the ordered product that Ordine's body
    ''' refers to. Pulisci removes each of these rows by code, so a test that calls Dati must reach
    ''' Pulisci before the next one inserts them again.
    ''' </summary>
    Private Shared Sub Dati()
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, DITTA) VALUES ('CC', 'Carta di credito', '01'), ('CCMP', 'Carta di credito MTB', '01')")
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, PREFISSONAZIONE2, DITTA) VALUES ('986', 'Nazione web', 'ZW', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSECL1', 'Ruota', 'NR', '01', NOW())")
    End Sub

    ''' <summary>
    ''' Removes the queued order, every logged request whose JSON contains the order number, and the
    ''' customer with its addresses and related rows. The customer is matched by code or by the name
    ''' 'Anna Bianchi' that Ordine sends. So when Cliente is still "" because the test failed before
    ''' reading it, the customer the service made is still found. Dati's rows go last.
    ''' </summary>
    Private Shared Sub Pulisci(Numero As String, Cliente As String)
        Sql("DELETE FROM ws_ordven_ric_queue WHERE NUMEROORDINE = ?", Numero)
        ' The order number sits inside the logged JSON, so it is matched with % on both sides.
        Sql("DELETE FROM ws_request_ec WHERE JSON LIKE ?", "%" & Numero & "%")
        For Each T In {"an_enti_indi", "an_enti_pfin", "an_enti_blk"}
            ' These rows point to the customer through ELEMENTO, so they are deleted while the
            ' customer row still exists for the subquery to find.
            Sql("DELETE FROM " & T & " WHERE ELEMENTO IN (SELECT CODICE FROM an_enti WHERE CODICE = ? OR RAGIONE = 'Anna Bianchi')", Cliente)
        Next
        Sql("DELETE FROM an_enti WHERE CODICE = ? OR RAGIONE = 'Anna Bianchi'", Cliente)
        Sql("DELETE FROM an_modpag WHERE CODICE IN ('CC', 'CCMP')")
        Sql("DELETE FROM an_nazioni WHERE CODICE = '986'")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TSECL1'")
    End Sub

    <Fact>
    Public Sub ProfiledCustomerOrderGetsItsCodeAndIsQueued()
        Dati()
        ' coded on the seed's generic customer code structure: C and a running number of five digits
        Dim Codice As String = ""
        Try
            ' A profiled customer: type 30, nominee code 5501, Invoicing 1, sent with the shop's
            ' headers from CommercioTests.
            Dim R = Send("POST", "eCommerce.svc/SendClientOrder", Ordine("TSECL01", 30, 5501, 1), CommercioTests.ShopHeaders())
            Assert.Equal("true", JsonValue(R.Body, "Result"))
            ' The service picks the customer code itself. The test reads it from the queued
            ' order's INTESTATARIO and does not predict it.
            Codice = CStr(Sql("SELECT INTESTATARIO FROM ws_ordven_ric_queue WHERE NUMEROORDINE = 'TSECL01'"))
            Assert.Matches("^C\d{5}$", Codice)
            ' The stored name joins Name and Surname with a space: "Anna" and "Bianchi" give "Anna
            ' Bianchi".
            Assert.Equal("Anna Bianchi", Sql("SELECT RAGIONE FROM an_enti WHERE CODICE = ?", Codice))
        Finally
            Pulisci("TSECL01", Codice)
        End Try
    End Sub

    <Fact>
    Public Sub GuestOrderOfMountainBikeCatalogueQueued()
        Dati()
        Try
            ' A guest order: type 31, code 0, no invoicing. It must be queued on customer ECODIS
            ' with payment type CCMP.
            Dim R = Send("POST", "eCommerce.svc/SendClientOrder", Ordine("TSECL02", 31, 0, 0), CommercioTests.ShopHeaders())
            Assert.Equal("true", JsonValue(R.Body, "Result"))
            Assert.Equal("CCMP", Sql("SELECT MODPAGAMENTO FROM ws_ordven_ric_queue WHERE NUMEROORDINE = 'TSECL02' AND INTESTATARIO = 'ECODIS'"))
        Finally
            Pulisci("TSECL02", "ECODIS")
        End Try
    End Sub

    <Fact>
    Public Sub InvoiceOfNewItalianCustomerWrittenWithItsRowsAndCarrier()
        ' the installation's code structure of the web customers (R and five digits), the product and the goods' warehouse SR
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, TABELLA, DATABASE, RICERCACODICE, RICERCADESCRIZIONE, CONDIZIONE, STATO, ELEMENTI, LUNGHEZZAFISSA, SIGLA) VALUES " &
            "('01', 'ELEMENTO', 'ECOMMERCE', 1, 'Numero', 'NM', 5, '', '', '', '', '', '', '', '', '', '')")
        ' The product the invoice row names, with the same unit PZ the row sends.
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSECI1', 'Casco', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, DITTA) VALUES ('SR', 'Magazzino web', '01')")
        ' The sales causale SV with its fiscal causale and transmission type TD01. pw_causcont,
        ' pw_caustpdoc and the DOC entry NSV below hang off this code.
        Sql("INSERT INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, TIPODOCTRASM, DITTA) VALUES ('SV', 'Fattura web', 'V', 'SV', 'TD01', '01')")
        Sql("INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) VALUES ('SV', 'VA', 'Vendite web', '1', '01')")
        ' Ties causale SV to numbering NSV for sales invoices (FATVEN). The next insert defines
        ' NSV as a five-long NY element on counter CNTSV.
        Sql("INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, FATPRO, PREFAT, DITTA) VALUES (0, 'SV', '', 'NSV', '', '', '01')")
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'DOC', 'NSV', 1, 'Fatture web', 'NY', 5, 'CNTSV', '')")
        Sql("INSERT INTO pw_caustpdoc (CICLO, CODCAUSALE, FATVEN, FATPRO, DITTA) VALUES (0, 'SV', 'FTW', '', '01')")
        Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('001', 'Iva 22', 22, '', '', '01')")
        ' The payment type that the invoice's PaymentTerm names by code.
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, CODTRASM, DITTA) VALUES ('TSIBB', 'Bonifico web', 'MP05', '01')")
        ' The carrier's name equals the invoice's Carrier text. The last assertion expects its
        ' code TSECV on the invoice head.
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, DITTA) VALUES ('TSECV', 'Corriere web', 'Corriere web', 'VETTORE', '', 82, '01')")
        ' The same customer JSON is sent as both Nominee and InvoicingClient: an Italian private
        ' person with a fiscal code, no VAT code and recipient code 0000000.
        Dim Cliente = "{""Code"":4401,""BusinessName"":""Mario Verdi"",""Type"":4,""PersonType"":2,""VATCode"":"""",""RecipientCode"":""0000000"",""PecEmail"":"""",""FiscalCode"":""RSSMRA80A01H501U"",""Nation"":""IT""," &
            """Address"":{""Code"":1,""Address"":""Via Po"",""CivicNumber"":""1"",""City"":""Torino"",""Province"":""TO"",""ZipCode"":""10100"",""Nation"":""IT"",""Phone"":"""",""Email"":""m@example.com"",""Fax"":"""",""WebSite"":"""",""Mobile"":""""}}"
        Dim Fattura = "{""Company"":1,""Number"":""771"",""Date"":20261214,""Causal"":1,""Nominee"":" & Cliente & ",""InvoicingClient"":" & Cliente & ",""Value"":""EUR"",""GoodsOrigin"":""IT"",""PaymentTerm"":""TSIBB"",""Carrier"":""Corriere web""," &
            """Rows"":[{""ProductCode"":""TSECI1"",""ProductDesc"":""Casco"",""RowType"":1,""UnitOfMeasure"":""PZ"",""Quantity"":2,""Price"":50,""VATCode"":""22""}]}"
        Try
            ' Sent without extra headers. The body must be the bare JSON true.
            Assert.Equal("true", Send("POST", "eCommerceService.svc/SendInvoice", Fattura).Body)
            ' The invoice's key, used by the following queries. The expected number ends with the
            ' sent Number 771.
            Dim K = Sql("SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA = 'R2600771'")
            Assert.Equal("Mario Verdi", Sql("SELECT e.RAGIONE FROM dt_fatven_head f JOIN an_enti e ON e.CODICE = f.INTESTATARIO WHERE f.CHIAVE = ?", K))
            Assert.Equal(2D, CDec(Sql("SELECT QUANTITA FROM dt_fatven_rows WHERE CHIAVEFATTURA = ? AND CODICEARTICOLO = 'TSECI1'", K)))
            Assert.Equal("TSECV", Sql("SELECT VETTORE FROM dt_fatven_head WHERE CHIAVE = ?", K)) ' the carrier the invoice names, found by its name
        Finally
            ' Rows go before the head they reference by CHIAVEFATTURA. The customer's rows are
            ' found by name because the service assigned its code.
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA IN (SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA = 'R2600771')")
            Sql("DELETE FROM dt_fatven_head WHERE NUMEROFATTURA = 'R2600771'")
            Sql("DELETE FROM an_enti_indi WHERE ELEMENTO IN (SELECT CODICE FROM an_enti WHERE RAGIONE = 'Mario Verdi')")
            Sql("DELETE FROM an_enti_pfin WHERE ELEMENTO IN (SELECT CODICE FROM an_enti WHERE RAGIONE = 'Mario Verdi')")
            Sql("DELETE FROM an_enti_blk WHERE ELEMENTO IN (SELECT CODICE FROM an_enti WHERE RAGIONE = 'Mario Verdi')")
            Sql("DELETE FROM an_enti WHERE RAGIONE = 'Mario Verdi' OR CODICE = 'TSECV'")
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'ELEMENTO' AND CODICE = 'ECOMMERCE'")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSECI1'")
            Sql("DELETE FROM an_magazzini WHERE CODICE = 'SR'")
            Sql("DELETE FROM an_causaliven WHERE CODICE = 'SV'")
            Sql("DELETE FROM an_causalicont WHERE CODICE = 'SV'")
            Sql("DELETE FROM pw_causcont WHERE CODCAUSALE = 'SV'")
            Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE = 'SV'")
            Sql("DELETE FROM an_assogiva WHERE CODICE = '001'")
            Sql("DELETE FROM an_modpag WHERE CODICE = 'TSIBB'")
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'DOC' AND CODICE = 'NSV'")
            Sql("DELETE FROM ws_request_ec WHERE JSON LIKE '%Mario Verdi%'")
        End Try
    End Sub
End Class
