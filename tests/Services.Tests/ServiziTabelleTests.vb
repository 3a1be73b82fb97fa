' The 003 operations that read the tables and views they name, over HTTP on the started site: the complaint portal's documents
' and products, the app's pop-ups and push tokens, marketplace attachments and provinces, a guest web order, serial numbers,
' a portal app's access request, the warehouse sites, picking and open supplier orders, a report attachment downloaded whole;
' each test makes and removes its own rows
Public Class ServiziTabelleTests
    ''' <summary>
    ''' Builds the header list as name/value pairs in one flat array: a bearer token for the given
    ''' device, the same device in pw-device and the user pwnet in pw-user. Its even length is what
    ''' the two-step header loops elsewhere rely on.
    ''' </summary>
    Private Shared Function Mobile(Dev As String) As String()
        Return {"Authorization", "Bearer " & MobileToken(Dev), "pw-device", Dev, "pw-user", "pwnet"}
    End Function

    <Fact>
    Public Sub ComplaintPortalFindsTheDeliveryNoteRow()
        ' pwnet's customer TSTK got product TSTA1 (its reference REF-TST) on delivery note TSTB1 of order TSTO1, invoiced by TSTF1
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TSTK')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSTA1', 'Valvola', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_prod_ref (CODICEPRODOTTO, CODICEELEMENTO, CODICEREFERENZAPRODOTTO, DESCRIZIONEREFERENZAPRODOTTO, VALIDITADA, VALIDITAA, DITTA) VALUES ('TSTA1', 'TSTK', 'REF-TST', 'Valvola cliente', '20000101', '29991231', '01')")
        Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, DITTA) VALUES ('TSTO1', 20261201, 'TSTK', 'TSTK', '01')")
        ' MAX(CHIAVE) reads back the key the database generated for order TSTO1. The delivery-note
        ' row links to that order through CHIAVEORDINE, and cleanup deletes the order by it.
        Dim O = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE = 'TSTO1'"))
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CHIAVEORDINE, CODICEARTICOLO, QUANTITA, CLIENTEFATTURAZIONE, DITTA) VALUES (990261, 'TSTB1', 20261210, ?, 'TSTA1', 4, 'TSTK', '01')", O)
        ' INSERT ... SELECT takes CHIAVERIGADDT from the delivery-note row's own generated key.
        ' The invoice row therefore points at that exact row as well as at note 990261 and order
        ' O.
        Sql("INSERT INTO dt_fatven_rows (CHIAVEFATTURA, NUMEROFATTURA, DATAFATTURA, CHIAVEDDT, CHIAVERIGADDT, CHIAVEORDINE, CODICEARTICOLO, QUANTITA, CLIENTEFATTURAZIONE, DITTA) SELECT 990262, 'TSTF1', 20261215, 990261, CHIAVE, ?, 'TSTA1', 4, 'TSTK', '01' FROM dt_ddtven_rows WHERE CHIAVEDDT = 990261", O)
        Try
            Dim H = Mobile("t-tb1")
            ' The query TSTB is only the start of the note number TSTB1. Finding the note
            ' therefore shows that the lookup matches on part of the number.
            Dim R = Send("GET", "PegasoMobile.svc/complaints/documents?product=TSTA1&querydoc=TSTB&tipodoc=DDT", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("990261", JsonValue(R.Body, "deliveryNoteKey"))
            Assert.Equal("TSTO1", JsonValue(R.Body, "orderNumber"))
            Assert.Equal("TSTF1", JsonValue(R.Body, "invoiceNumber"))
            ' The second call is narrowed to delivery note 990261. It must return both the product
            ' code and the customer's own reference stored in an_prod_ref.
            R = Send("GET", "PegasoMobile.svc/complaints/products?query=TSTA&az=01&kddt=990261&kord=-1&kfat=0", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Contains("""TSTA1""", R.Body)
            Assert.Contains("""REF-TST""", R.Body)
        Finally
            ' Deletion runs from invoice rows to note rows to the order head, the reverse of the
            ' links made above. Every row goes even when an assertion fails.
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA = 990262")
            Sql("DELETE FROM dt_ddtven_rows WHERE CHIAVEDDT = 990261")
            Sql("DELETE FROM dt_ordven_head WHERE CHIAVE = ?", O)
            Sql("DELETE FROM an_prod_ref WHERE CODICEPRODOTTO = 'TSTA1'")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSTA1'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSTK'")
            ' Removes the mobile access row left for the test device by the token taken through
            ' Mobile.
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-tb1'")
        End Try
    End Sub

    <Fact>
    Public Sub PopUpConfigurationAndItsData()
        ' The pop-up TSTPOP reads codes and descriptions from an_prod, with the company and state
        ' filters switched on.
        Sql("INSERT INTO an_mobile_popup (CODICE, TABRIF, CAMPOCODICE, CAMPODESCRIZIONE, DB, FILTRADITTA, FILTRASTATO) VALUES ('TSTPOP', 'an_prod', 'CODICE', 'DESCRIZIONE', 'DBDATA', 1, 1)")
        ' Its one extra row in an_mobile_popup_agg is what the configuration reports as the filter
        ' field FAMIGLIA.
        Sql("INSERT INTO an_mobile_popup_agg (CODICE, NOMECAMPO, CAMPO, NOMECONF, TIPOFILTRO, VALORI, ORDINE) VALUES ('TSTPOP', 'FAMIGLIA', 'FAMIGLIA', 'TSTFAM', 1, '', 1)")
        ' Only TSTP1's description contains "idraulica", so the data call must return that product
        ' and leave TSTP2 out.
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSTP1', 'Pompa idraulica', 'NR', '01', NOW()), ('TSTP2', 'Cavo', 'NR', '01', NOW())")
        Try
            Dim H = Mobile("t-tb2")
            Dim R = Send("GET", "PegasoMobile.svc/getPopUpConfiguration?name=TSTPOP", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Contains("""enableAdvancedFilters"":true", R.Body)
            Assert.Equal("FAMIGLIA", JsonValue(R.Body, "fieldName"))
            ' The data request sends the pop-up name, the text to search for, a limit of 10
            ' records and an empty filter list.
            R = Send("POST", "PegasoMobile.svc/getPopUpdata", "{""name"":""TSTPOP"",""query"":""idraulica"",""recordLimit"":10,""filters"":[]}", H)
            Assert.Contains("{""code"":""TSTP1"",""value"":""Pompa idraulica""}", R.Body)
            Assert.DoesNotContain("TSTP2", R.Body)
        Finally
            ' Products and the extra filter row are removed before the pop-up header they belong
            ' to.
            Sql("DELETE FROM an_prod WHERE CODICE IN ('TSTP1', 'TSTP2')")
            Sql("DELETE FROM an_mobile_popup_agg WHERE CODICE = 'TSTPOP'")
            Sql("DELETE FROM an_mobile_popup WHERE CODICE = 'TSTPOP'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-tb2'")
        End Try
    End Sub

    <Fact>
    Public Sub PushTokenAddedThenRemoved()
        ' These calls carry no Authorization header, only the user and the application that the
        ' token rows are stored under.
        Dim H = {"pw-user", "pwnet", "pw-application", "TSTAPP"}
        Try
            Assert.Equal("true", JsonValue(Send("POST", "PegasoMobile.svc/addToken", "{""token"":""tst-push-1""}", H).Body, "result"))
            ' the same token again is kept once
            Assert.Equal("true", JsonValue(Send("POST", "PegasoMobile.svc/addToken", "{""token"":""tst-push-1""}", H).Body, "result"))
            ' After two identical adds, exactly one row must exist for this application, user and
            ' token.
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM an_utenti_token WHERE APPLICAZIONE = 'TSTAPP' AND CODICEUTENTE = 'pwnet' AND TOKEN = 'tst-push-1'")))
            Assert.Equal("true", JsonValue(Send("POST", "PegasoMobile.svc/removeToken", "{""token"":""tst-push-1""}", H).Body, "result"))
            ' The count covers every token of TSTAPP, so removing the one token must leave the
            ' application with none.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM an_utenti_token WHERE APPLICAZIONE = 'TSTAPP'")))
        Finally
            Sql("DELETE FROM an_utenti_token WHERE APPLICAZIONE = 'TSTAPP'")
        End Try
    End Sub

    <Fact>
    Public Sub MarketplaceAttachmentFollowsItsStoredInvoice()
        ' The stored supplier invoice carries the marketplace document ID in IDESTERNO. That
        ' column is how the attachment finds it.
        Sql("INSERT INTO dt_fatfor_head (NUMEROFATTURA, DATAFATTURA, IDESTERNO, DITTA) VALUES ('TSTFF1', 20261214, '9902601', '01')")
        Dim K = CInt(Sql("SELECT CHIAVE FROM dt_fatfor_head WHERE IDESTERNO = '9902601'"))
        ' Basic credentials of the marketplace user, sent as the Authorization header of both
        ' calls.
        Dim A = Basic("mktplatform", "mktplatform-pw")
        Try
            Dim R = Send("POST", "MktPlatform.svc/SendAttachment", "{""DocumentID"":""9902601"",""DocumentDate"":20261215,""Document"":""https://mkt.example/doc/9902601.pdf""}", "Authorization", A)
            ' The response body is the assertion message, so a failing status shows what the
            ' service answered.
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' The queued row with AZIONE 1 must carry the key of the invoice whose IDESTERNO
            ' equals the sent DocumentID.
            Assert.Equal(K, CInt(Sql("SELECT CHIAVEFATTURA FROM ws_fatfor_ric_queue WHERE IDDOCUMENTO = '9902601' AND AZIONE = 1")))
            ' DocumentID 9902699 matches no stored invoice, so the call must be refused with 400
            ' and "No invoice found".
            R = Send("POST", "MktPlatform.svc/SendAttachment", "{""DocumentID"":""9902699"",""DocumentDate"":20261215,""Document"":""https://mkt.example/doc/9902699.pdf""}", "Authorization", A)
            Assert.Equal(HttpStatusCode.BadRequest, R.Status)
            Assert.Contains("No invoice found", R.Body)
        Finally
            Sql("DELETE FROM ws_fatfor_ric_queue WHERE IDDOCUMENTO IN ('9902601', '9902699')")
            ' The logged requests are found by the fragment 99026 shared by both document IDs, so
            ' one statement removes both.
            Sql("DELETE FROM ws_request_mk WHERE JSON LIKE '%99026%'")
            Sql("DELETE FROM dt_fatfor_head WHERE CHIAVE = ?", K)
        End Try
    End Sub

    <Fact>
    Public Sub MarketplaceInvoiceOfAnItalianSupplierChecksItsProvince()
        ' The province ZT is made here so that the first invoice's supplier address names a known
        ' code.
        Sql("INSERT INTO an_province (CODICE, DESCRIZIONE) VALUES ('ZT', 'ZETAPROVINCIA')")
        ' The cost centre's CODICEMKT equals the row's CostCenter MK-TST.
        Sql("INSERT INTO an_coan_ccost (CODICE, DESCRIZIONE, CODICEMKT, DITTA) VALUES ('TSTCC', 'Marketing', 'MK-TST', '01')")
        Dim Inv = "{""DocumentID"":""TSTMK1"",""Number"":""F-2026-26"",""Date"":20261214,""Causal"":"""",""Currency"":""EUR"",""ExpenseDate"":20261214,""ExpertDate"":20261214,""ActivityName"":""Fiera"",""PaymentDueDate"":20270114,""Document"":""""," &
            """Bank"":{""BankName"":""Banca italiana"",""IBAN"":""IT60X0542811101000000123456"",""SwiftCode"":""BPMOIT22""}," &
            """Supplier"":{""BusinessName"":""Allestimenti Zeta"",""VATCode"":""01234567897"",""FiscalCode"":"""",""PersonType"":""G"",""Nation"":""IT"",""Currency"":""EUR"",""Address"":{""Address"":""Via del porto"",""Number"":""3"",""City"":""Zeta"",""Province"":""ZT"",""Nation"":""IT"",""Zip"":""10000""}}," &
            """Rows"":[{""ProductCode"":""S0115"",""ProductDesc"":""Stand"",""RowType"":1,""UnitOfMeasure"":""NR"",""Quantity"":1,""Price"":800,""CreditNote"":0,""FreeSample"":false,""VATCode"":""999"",""CostCenter"":""MK-TST"",""CostCenterDescription"":"""",""CostItem"":""MKT"",""Notes"":[]}]}"
        Dim A = Basic("mktplatform", "mktplatform-pw")
        Try
            Dim R = Send("POST", "MktPlatform.svc/SendInvoice", Inv, "Authorization", A)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' The copy gets its own document ID and the province ZQ, which is not in an_province.
            ' Only the supplier address holds a "Province" key, so nothing else in the invoice
            ' changes.
            R = Send("POST", "MktPlatform.svc/SendInvoice", Inv.Replace("TSTMK1", "TSTMK2").Replace("""Province"":""ZT""", """Province"":""ZQ"""), "Authorization", A)
            Assert.Equal(HttpStatusCode.BadRequest, R.Status)
            Assert.Contains("Supplier address province not valid", R.Body)
        Finally
            Sql("DELETE FROM ws_fatfor_ric_queue WHERE IDDOCUMENTO IN ('TSTMK1', 'TSTMK2')")
            Sql("DELETE FROM ws_request_mk WHERE JSON LIKE '%TSTMK%'")
            Sql("DELETE FROM an_coan_ccost WHERE CODICE = 'TSTCC'")
            ' The province is deleted last, after the queued invoices and logged requests that
            ' name it.
            Sql("DELETE FROM an_province WHERE CODICE = 'ZT'")
        End Try
    End Sub

    <Fact>
    Public Sub ECommerceGuestOrderMakesItsCustomerWithTheProvinceCode()
        ' a guest's order goes to the occasional customer ECOCC (web.config), made here with the shipping address
        Sql("DELETE FROM an_enti WHERE CODICE = 'ECOCC'")
        ' The payment method CC is deleted before it is inserted, so the insert cannot clash with
        ' a row left behind earlier.
        Sql("DELETE FROM an_modpag WHERE CODICE = 'CC'")
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, DITTA) VALUES ('CC', 'Carta di credito', '01')")
        ' The address names its province as "Zetaemme", the description in different letter case.
        ' The customer's stored address must hold the code ZE.
        Sql("INSERT INTO an_province (CODICE, DESCRIZIONE) VALUES ('ZE', 'ZETAEMME')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSTE1', 'Borraccia', 'NR', '01', NOW())")
        ' One address string serves as both the invoice and the shipping address of the guest.
        Dim Addr = "{""Code"":1,""Address"":""Via Roma 1"",""City"":""Zeta"",""Province"":""Zetaemme"",""ZipCode"":""00100"",""Phone"":"""",""Nation"":""IT"",""DeliveryNotes"":""""}"
        Dim Order = "{""DocumentID"":""W26"",""OrdNumber"":""TSTEC01"",""OrdDate"":20261214,""OrdType"":30,""OrdOrig"":0,""OrdCausalType"":0,""References"":"""",""ReferencesDate"":0,""PaymentType"":0," &
            """Nominee"":{""Code"":""0"",""Name"":""Mario"",""Surname"":""Rossi"",""TAX_VATNumber"":"""",""Email"":""m@example.com"",""Invoicing"":0,""RecipientCode"":"""",""PecEmail"":"""",""InvoiceAddress"":" & Addr & ",""ShippingAddress"":" & Addr & "}," &
            """Rows"":[{""Key"":""1"",""ProdCode"":""TSTE1"",""ProdDesc"":"""",""Quantity"":1,""Price"":12,""FreeSample"":false}]}"
        Try
            Dim R = Send("POST", "eCommerce.svc/SendClientOrder", Order, CommercioTests.ShopHeaders())
            ' The service answers Result as text, so it is compared as the string "true", with the
            ' body as the failure message.
            Assert.True(JsonValue(R.Body, "Result") = "true", R.Body)
            Assert.Equal("ZE", Sql("SELECT PROVINCIA FROM an_enti_indi WHERE ELEMENTO = 'ECOCC'"))
        Finally
            Sql("DELETE FROM ws_ordven_ric_queue WHERE NUMEROORDINE = 'TSTEC01'")
            Sql("DELETE FROM ws_request_ec WHERE JSON LIKE '%TSTEC01%'")
            ' The customer's address rows are removed before the customer made for the guest
            ' order.
            Sql("DELETE FROM an_enti_indi WHERE ELEMENTO = 'ECOCC'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'ECOCC'")
            Sql("DELETE FROM an_modpag WHERE CODICE = 'CC'")
            Sql("DELETE FROM an_province WHERE CODICE = 'ZE'")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSTE1'")
        End Try
    End Sub

    <Fact>
    Public Sub SerialNumberFoundWithItsLotAndOrder()
        ' The lot carries both an internal and an external code; the serial check must return
        ' both.
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, LOTTOESTERNO, CODICEPRODOTTO, STATOANALISILOTTO, STATOUTILIZZO, DITTA) VALUES ('P', 'TSTLI1', 'TSTLE1', 'TSTS1', '0', '0', '01')")
        Dim L = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_lotti_head WHERE LOTTOINTERNO = 'TSTLI1'"))
        ' Two serial numbers of the same product on this lot, the lot key L bound once for each
        ' placeholder.
        Sql("INSERT INTO dt_lotti_sn (CHIAVE, SERIALE, CODICEPRODOTTO, CHIAVETESTATALOTTO, DITTA) VALUES (990261, 'TSTSN1', 'TSTS1', ?, '01'), (990262, 'TSTSN2', 'TSTS1', ?, '01')", L, L)
        ' Only TSTSN1 is recorded against production order 990261.
        Sql("INSERT INTO dt_ordprz_sn (CHIAVE, CHIAVEORDINE, CODICESERIALE, DITTA) VALUES (990261, 990261, 'TSTSN1', '01')")
        Dim H = {"pw-user", "pwnet"}
        Try
            Dim R = Send("GET", "ProductionOrder.svc/CheckSerialNumber?ProductCode=TSTS1&SerialCode=TSTSN1", Nothing, H)
            Assert.Equal("TSTLI1", JsonValue(R.Body, "InternalLotCode"))
            Assert.Equal("TSTLE1", JsonValue(R.Body, "ExternalLotCode"))
            ' CheckCorrectSerialNumber answers true only for a serial tied to the given order.
            Assert.Equal("true", JsonValue(Send("GET", "ProductionOrder.svc/CheckCorrectSerialNumber?OrderKey=990261&SerialNumber=TSTSN1", Nothing, H).Body, "result"))
            ' a known serial the order never took
            Assert.Equal("false", JsonValue(Send("GET", "ProductionOrder.svc/CheckCorrectSerialNumber?OrderKey=990261&SerialNumber=TSTSN2", Nothing, H).Body, "result"))
        Finally
            ' The order's serial row and the lot's serials are deleted before the lot head they
            ' refer to.
            Sql("DELETE FROM dt_ordprz_sn WHERE CHIAVE = 990261")
            Sql("DELETE FROM dt_lotti_sn WHERE CHIAVE IN (990261, 990262)")
            Sql("DELETE FROM dt_lotti_head WHERE CHIAVE = ?", L)
        End Try
    End Sub

    <Fact>
    Public Sub AccessRequestOfAPortalAppStoredAndReadBack()
        ' an app of TIPOFLUSSO 2 (customer portal); the demo address is confirmed without a mail
        Sql("INSERT INTO pw_app_info (CODICE, DESCRIZIONE, TIPOFLUSSO) VALUES ('TSTPORT', 'Portale clienti', 2)")
        ' The standalone Basic login plus the email, device and application headers that identify
        ' the request. The body repeats the same three values.
        Dim H = {"Authorization", Basic("standalone", "standalone-pw"), "pw-email", "demo@company.example", "pw-device", "t-tb3", "pw-application", "TSTPORT"}
        Try
            Dim R = Send("POST", "Access.svc/requireAccess", "{""name"":""Demo"",""surname"":""Portale"",""email"":""demo@company.example"",""deviceId"":""t-tb3"",""model"":""Tablet"",""brand"":""Prova"",""application"":""TSTPORT""}", H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' The stored request for this email, device and application must carry 2 in
            ' UTENTEAPPROVAZIONE.
            Assert.Equal(2, CInt(Sql("SELECT UTENTEAPPROVAZIONE FROM dt_mobile_richieste WHERE EMAILUTENTE = 'demo@company.example' AND IDDISPOSITIVO = 't-tb3' AND APPLICAZIONE = 'TSTPORT'")))
            ' The same headers read the request back; its status must be MANAGER_INFO.
            R = Send("GET", "Access.svc/accessRequest", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("demo@company.example", JsonValue(R.Body, "email"))
            Assert.Equal("MANAGER_INFO", JsonValue(R.Body, "status"))
        Finally
            ' Besides the request, the user and device rows it created are removed, then the
            ' application.
            Sql("DELETE FROM dt_mobile_richieste WHERE APPLICAZIONE = 'TSTPORT'")
            Sql("DELETE FROM an_mobile_utenti WHERE EMAIL = 'demo@company.example'")
            Sql("DELETE FROM an_mobile_dispositivi WHERE ID = 't-tb3'")
            Sql("DELETE FROM pw_app_info WHERE CODICE = 'TSTPORT'")
        End Try
    End Sub

    <Fact>
    Public Sub WarehouseSitesLastPickingAndSuppliersWithOpenOrders()
        ' Basic credentials of the warehouse user, with company 01, user pwnet and language IT
        ' passed as headers.
        Dim H = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
        ' site TSTU1 is for the readers; production list 990261 was picked by list 990262, whose withdrawal took TSTW to TSTU1, where it is in stock
        Sql("INSERT INTO an_maga_ubi (CODICE, DESCRIZIONE, LETTORE, ORDINE, DITTA) VALUES ('TSTU1', 'Baia produzione', 1, 1, '01'), ('TSTU2', 'Scaffale', 0, 2, '01')")
        ' List 990262 names 990261 in LISTAORIGINE; that link lets the site lookup return the
        ' production list rather than the picking list.
        Sql("INSERT INTO dt_maga_list (CHIAVE, NUMERO, TIPO, LISTAORIGINE, CHIAVIORIGINE, DATAULTIMOAGGIORNAMENTO, PWDATA, DITTA) VALUES (990261, 'TSTL1', 23, 0, '', NOW(), NOW(), '01'), (990262, 'TSTL2', 0, 990261, '', NOW(), NOW(), '01')")
        Sql("INSERT INTO dt_maga_list_rows (CHIAVELISTA, CODICEPRODOTTO, QUANTITA, DITTA) VALUES (990262, 'TSTW', 5, '01')")
        ' INSERT ... SELECT MAX(CHIAVE) attaches the withdrawal to the row just added to list
        ' 990262 and sends it to site TSTU1.
        Sql("INSERT INTO dt_maga_list_prel (CHIAVERIGALISTA, QUANTITA, UBICAZIONEDESTINAZIONE, DITTA) SELECT MAX(CHIAVE), 5, 'TSTU1', '01' FROM dt_maga_list_rows WHERE CHIAVELISTA = 990262")
        Sql("INSERT INTO dt_maga_ubi_gia (MAGAZZINO, UBICAZIONE, PRODOTTO, QUANTITA, DITTA) VALUES ('TSTM', 'TSTU1', 'TSTW', 5, '01')")
        ' supplier TSTF has an open purchase-order row, TSTG only a received one
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TSTF', 'FORNITORE', 'Fornitore aperto', '01'), ('TSTG', 'FORNITORE', 'Fornitore evaso', '01')")
        ' The two suppliers differ only in AVANZAMETOBOLLETTAZIONE: 'P' on TSTF's row and 'C' on
        ' TSTG's.
        Sql("INSERT INTO dt_ordacq_rows (NUMEROORDINE, CODICEFORNITORE, CODICEPRODOTTO, QUANTITA, AVANZAMETOBOLLETTAZIONE, DITTA) VALUES ('TSTOA1', 'TSTF', 'TSTW', 10, 'P', '01'), ('TSTOA2', 'TSTG', 'TSTW', 10, 'C', '01')")
        Try
            Dim R = Send("GET", "Warehouse.svc/GetSites", Nothing, H)
            ' Sites are listed as code, dash and description. Only TSTU1, the one with LETTORE 1,
            ' may appear.
            Assert.Contains("""TSTU1-Baia produzione""", R.Body)
            Assert.DoesNotContain("TSTU2", R.Body)
            ' The last preparation at TSTU1 is reported as 990261, the list the picking at that
            ' site came from.
            Assert.Equal("990261", JsonValue(Send("GET", "Warehouse.svc/GetLastShipPrepInSite?SiteCode=TSTU1", Nothing, H).Body, "StrResult"))
            ' CaricoAcquisti with an empty filter must list TSTF, which has an open order row, and
            ' not TSTG.
            R = Send("GET", "Warehouse.svc/GetEntityList?ListType=CaricoAcquisti&Filter=", Nothing, H)
            Assert.Contains("""TSTF""", R.Body)
            Assert.DoesNotContain("TSTG", R.Body)
        Finally
            Sql("DELETE FROM dt_ordacq_rows WHERE NUMEROORDINE IN ('TSTOA1', 'TSTOA2')")
            Sql("DELETE FROM an_enti WHERE CODICE IN ('TSTF', 'TSTG')")
            Sql("DELETE FROM dt_maga_ubi_gia WHERE PRODOTTO = 'TSTW'")
            ' Withdrawals are found through their list rows, so they are deleted while those rows
            ' still exist.
            Sql("DELETE FROM dt_maga_list_prel WHERE CHIAVERIGALISTA IN (SELECT CHIAVE FROM dt_maga_list_rows WHERE CHIAVELISTA = 990262)")
            Sql("DELETE FROM dt_maga_list_rows WHERE CHIAVELISTA = 990262")
            Sql("DELETE FROM dt_maga_list WHERE CHIAVE IN (990261, 990262)")
            Sql("DELETE FROM an_maga_ubi WHERE CODICE IN ('TSTU1', 'TSTU2')")
        End Try
    End Sub

    <Fact>
    Public Sub ReportAttachmentDownloadedAsUploaded()
        ' K starts at 0 outside the Try, so the Finally can call Pulisci even if creating the
        ' report fails.
        Dim K = 0
        Try
            Dim H = Mobile("t-tb4")
            ' The report key is taken from PermessiRapportiniTests.Rapportino, using the same
            ' mobile headers.
            K = PermessiRapportiniTests.Rapportino(H)
            Sql("INSERT INTO an_tipidoc (CODICE, DESCRIZIONE, DITTA) VALUES ('TSPT', 'Foto dei test', '01')")
            Dim Contenuto = Text.Encoding.UTF8.GetBytes("verbale del collaudo")
            ' The upload is multipart, so it goes through its own HttpClient instead of Send.
            Using C As New HttpClient(), F As New MultipartFormDataContent()
                F.Add(New ByteArrayContent(Contenuto), "file", "collaudo.txt")
                F.Add(New StringContent("TSPT"), "type")
                F.Add(New StringContent("Verbale"), "description")
                Dim Su As New HttpRequestMessage(HttpMethod.Post, Base & "PegasoMobile.svc/reports/CreateReportAttachment?StrReportKey=" & K) With {.Content = F}
                ' The download URL ends with an empty StrKey; the attachment key returned by the
                ' upload is appended to it later.
                Dim Giu As New HttpRequestMessage(HttpMethod.Get, Base & "PegasoMobile.svc/reports/GetReportAttachment?StrReportKey=" & K & "&StrKey=")
                ' Each name/value pair is added to both requests. TryAddWithoutValidation takes
                ' values such as the bearer header exactly as given.
                For i = 0 To H.Length - 2 Step 2 : Su.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Giu.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Next
                Dim Body = C.SendAsync(Su).Result.Content.ReadAsStringAsync().Result
                ' The key read from the upload's JSON reply completes the download address.
                Giu.RequestUri = New Uri(Giu.RequestUri.ToString & JsonValue(Body, "key"))
                Dim Risposta = C.SendAsync(Giu).Result
                Assert.Equal(HttpStatusCode.OK, Risposta.StatusCode)
                ' The download must return the uploaded bytes unchanged, compared byte for byte.
                Assert.Equal(Contenuto, Risposta.Content.ReadAsByteArrayAsync().Result)
            End Using
        Finally
            PermessiRapportiniTests.Pulisci(K, "t-tb4")
        End Try
    End Sub
End Class
