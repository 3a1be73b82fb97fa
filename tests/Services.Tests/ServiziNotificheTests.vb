' The 003 services over HTTP: a new complaint's notification names its product, a marketplace invoice sent again;
' each test makes and removes its own rows
Public Class ServiziNotificheTests
    ''' <summary>
    ''' Drives the complaint and marketplace invoice services over HTTP and checks the rows they
    ''' leave behind. A complaint created against a seeded delivery note must produce a notification
    ''' whose title comes from a template. An invoice sent twice under one document ID must leave
    ''' the first copy marked and a new pending copy. Each test builds its master data with Sql,
    ''' calls Send, asserts on database rows, and deletes its rows in a Finally block, dependents
    ''' before what they refer to.
    ''' </summary>
    <Fact>
    Public Sub ComplaintNotificationNamesProduct()
        ' the complaint type notifies pwnet, who may use the complaints application, on creation with the template of that action
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, MODULO, ABILITATO) VALUES ('01', 'AMMINISTRAZIONE', 'pwnet', 'GestioneReclami', '', 'true')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TSRNK')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TSRNK', 'CLIENTE', 'Cliente notifiche', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, DITTA) VALUES ('TSRNA1', 'Pannello laccato', '01')")
        Sql("INSERT INTO an_reclami_catdifetti (CODICE, DESCRIZIONE, DITTA) VALUES ('TSRNC', 'Estetico', '01')")
        Sql("INSERT INTO an_reclami_motivi (CODICE, DESCRIZIONE, CODCATEGORIA, INCLUDIVOCISPESA, CASISTICAOBB, DITTA) VALUES ('TSRNM', 'Graffio', 'TSRNC', 0, 0, '01')")
        Sql("INSERT INTO an_reclami_tipo (CHIAVE, DESCRIZIONE, MOTIVI, USERNOTIFICACOMM, DITTA) VALUES (990831, 'Reso notificato', 'TSRNM', 'pwnet', '01')")
        ' The placeholders %RECLAMO% and %PRODOTTO% drive the asserted title. For complaint number
        ' N and product TSRNA1, it must read "Reclamo N: TSRNA1 - Pannello laccato", with code and
        ' description joined by " - ".
        Sql("INSERT INTO pw_confrecl_notif (AZIONE, LINGUA, OGGETTO, CORPO, DITTA) VALUES ('creazionereclamo', 'IT', 'Reclamo %RECLAMO%: %PRODOTTO%', 'Quantita %QTA%', '01')")
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, DITTA) VALUES ('TSRNB/1', 20261210, 2026, 'TSRNK', 'TSRNK', '01')")
        ' The delivery note key is assigned on insert and read back. It is used by the note row
        ' and sent as deliveryNoteKey in the request.
        Dim D = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT = 'TSRNB/1'"))
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, ELEMENTO, CLIENTEFATTURAZIONE, TIPORIGA, DITTA) VALUES (?, 'TSRNB/1', 20261210, 'TSRNA1', 'Pannello', 'PZ', 4, 'TSRNK', 'TSRNK', 1, '01')", D)
        Try
            Dim Foto = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("etichetta"))
            Dim R = Send("POST", "PegasoMobile.svc/complaints/", "{""product"":""TSRNA1"",""company"":""01"",""deliveryNoteKey"":" & D & ",""invoiceKey"":0,""orderKey"":0,""quantity"":1,""category"":""TSRNC"",""reason"":""TSRNM"",""type"":""990831""," &
                         """subReason"":"""",""installation"":"""",""note"":""Graffio"",""labels"":[{""fileName"":""etichetta.jpg"",""base64Data"":""" & Foto & """}],""files"":[],""masterComplaint"":""0"",""masterComplaintIndx"":"""",""customerClaimNumber"":""""}",
                         "Authorization", "Bearer " & MobileToken("t-rn1"), "pw-device", "t-rn1", "pw-user", "pwnet")
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The test relies on this being the only complaint for TSRNK, so its number is read by
            ' element alone.
            Dim N = Sql("SELECT NUMERORECLAMO FROM dt_reclami WHERE ELEMENTO = 'TSRNK'")
            ' The title carries the product master description, not the delivery row's shorter
            ' "Pannello".
            Assert.Equal("Reclamo " & CStr(N) & ": TSRNA1 - Pannello laccato", Sql("SELECT TITOLONOTIFICA FROM pw_notifiche WHERE UTENTENOTIFICA = 'pwnet' AND PROGRAMMAORIGINE = 'GestioneReclami'"))
        Finally
            Sql("DELETE FROM pw_notifiche WHERE PROGRAMMAORIGINE = 'GestioneReclami' AND UTENTENOTIFICA = 'pwnet'")
            ' Attachment, note and archive rows are selected through dt_reclami keys, so they go
            ' before the complaint rows themselves.
            For Each T In {"dt_reclami_all", "dt_reclami_note_head"}
                Sql("DELETE FROM " & T & " WHERE CHIAVERECLAMO IN (SELECT CHIAVE FROM dt_reclami WHERE ELEMENTO = 'TSRNK')")
            Next
            Sql("DELETE FROM dt_arch WHERE TIPORIFERIMENTO = 'RECL' AND RIFERIMENTO IN (SELECT CHIAVE FROM dt_reclami WHERE ELEMENTO = 'TSRNK')")
            Sql("DELETE FROM dt_reclami WHERE ELEMENTO = 'TSRNK'")
            Sql("DELETE FROM pw_contatori WHERE CODICE = 'CNTRECL'")
            Sql("DELETE FROM dt_ddtven_rows WHERE CHIAVEDDT = ?", D)
            Sql("DELETE FROM dt_ddtven_head WHERE CHIAVE = ?", D)
            Sql("DELETE FROM pw_confrecl_notif WHERE AZIONE = 'creazionereclamo'")
            Sql("DELETE FROM an_reclami_tipo WHERE CHIAVE = 990831")
            Sql("DELETE FROM an_reclami_motivi WHERE CODICE = 'TSRNM'")
            Sql("DELETE FROM an_reclami_catdifetti WHERE CODICE = 'TSRNC'")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSRNA1'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TSRNK'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSRNK'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-rn1'")
            Sql("DELETE FROM pw_accessi_mod WHERE UTENTE = 'pwnet' AND PROGRAMMA = 'GestioneReclami'")
        End Try
    End Sub

    <Fact>
    Public Sub SupplierInvoiceSentAgainReplacesThePendingCopy()
        ' The nation and currency codes seeded here match the Nation and Currency fields of the
        ' invoice JSON. The cost center's marketplace code MK-TSRN matches the row's CostCenter.
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, ISO3166, CODICEVALUTA, DITTA) VALUES ('986', 'Nazione reinvii', 'ZG', 'ZGE', '01')")
        Sql("INSERT INTO an_coan_ccost (CODICE, DESCRIZIONE, CODICEMKT, DITTA) VALUES ('TSRNCC', 'Marketing', 'MK-TSRN', '01')")
        Dim Inv = "{""DocumentID"":""TSRNMK1"",""Number"":""F-2026-9"",""Date"":20261214,""Causal"":"""",""Currency"":""ZGE"",""ExpenseDate"":20261214,""ExpertDate"":20261214,""ActivityName"":""Fiera"",""PaymentDueDate"":20270114,""Document"":""""," &
            """Bank"":{""BankName"":""Banca reinvii"",""IBAN"":""ZG00TSRN0001"",""SwiftCode"":""ZGBKZGXX""}," &
            """Supplier"":{""BusinessName"":""Stand Reinvii"",""VATCode"":""ZG7654321"",""FiscalCode"":"""",""PersonType"":""G"",""Nation"":""ZG"",""Currency"":""ZGE"",""Address"":{""Address"":""Via del molo"",""Number"":""5"",""City"":""Porto"",""Province"":"""",""Nation"":""ZG"",""Zip"":""2000""}}," &
            """Rows"":[{""ProductCode"":""S0115"",""ProductDesc"":""Stand"",""RowType"":1,""UnitOfMeasure"":""NR"",""Quantity"":1,""Price"":500,""CreditNote"":0,""FreeSample"":false,""VATCode"":""999"",""CostCenter"":""MK-TSRN"",""CostCenterDescription"":"""",""CostItem"":""MKT"",""Notes"":[]}]}"
        Try
            Assert.Equal(HttpStatusCode.OK, Send("POST", "MktPlatform.svc/SendInvoice", Inv, "Authorization", Basic("mktplatform", "mktplatform-pw")).Status)
            ' Replace changes only the row price from 500 to 550 and keeps DocumentID TSRNMK1, so
            ' the service receives the same document a second time.
            Dim R = Send("POST", "MktPlatform.svc/SendInvoice", Inv.Replace("""Price"":500", """Price"":550"), "Authorization", Basic("mktplatform", "mktplatform-pw"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("true", JsonValue(R.Body, "result"))
            ' The copy still holding 500 must now be in state A. The 550 copy must be a separate
            ' queue entry with AZIONE 0 and an empty STATO.
            Assert.Equal("A", Sql("SELECT STATO FROM ws_fatfor_ric_queue WHERE IDDOCUMENTO = 'TSRNMK1' AND JSON LIKE '%500%'"))
            Assert.Contains("550", CStr(Sql("SELECT JSON FROM ws_fatfor_ric_queue WHERE IDDOCUMENTO = 'TSRNMK1' AND AZIONE = 0 AND STATO = ''")))
        Finally
            Sql("DELETE FROM ws_fatfor_ric_queue WHERE IDDOCUMENTO = 'TSRNMK1'")
            ' ws_request_mk rows are matched by the document ID inside their stored JSON.
            Sql("DELETE FROM ws_request_mk WHERE JSON LIKE '%TSRNMK1%'")
            Sql("DELETE FROM an_coan_ccost WHERE CODICE = 'TSRNCC'")
            Sql("DELETE FROM an_nazioni WHERE CODICE = '986'")
        End Try
    End Sub
End Class
