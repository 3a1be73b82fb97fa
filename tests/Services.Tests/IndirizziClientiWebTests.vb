' eCommerce.svc SendClientOrder over HTTP from a profiled customer when the company already holds ten addresses: the customer's
' invoice and shipping addresses each get a key of their own (FunzioniElementi.InserisciIndirizzo), and the queued order names them
Public Class IndirizziClientiWebTests
    <Fact>
    Public Sub OrderNamesTheNewAddressesBeyondTheTenth()
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, DITTA) VALUES ('CCMP', 'Carta di credito MTB', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSIW1', 'Ruota', 'NR', '01', NOW())")
        ' The customer already on file, holding the addresses coded 9 and 10.
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TSIWC', 'CLIENTE', 'Cliente con sedi', '01')")
        ' Existing addresses keyed 9 and 10. The addresses written for the order must come out
        ' under keys of their own.
        Sql("INSERT INTO an_enti_indi (CODICE, ELEMENTO, DESCRIZIONE, INDIRIZZO, NAZIONE, DITTA) VALUES (9, 'TSIWC', 'Sede', 'Via Nove', '82', '01'), (10, 'TSIWC', 'Filiale', 'Via Dieci', '82', '01')")
        ' Address JSON with the given Code and street, in Torino, Italy.
        Dim Addr = Function(Codice As Integer, Via As String) "{""Code"":" & Codice & ",""Address"":""" & Via & """,""City"":""Torino"",""Province"":"""",""ZipCode"":""10100"",""Phone"":"""",""Nation"":""IT"",""DeliveryNotes"":""""}"
        ' A profiled nominee coded 7701 with Invoicing 1. Its invoice address has Code 1 and its
        ' shipping address Code 2.
        Dim Ordine = "{""DocumentID"":""W1"",""OrdNumber"":""TSIW01"",""OrdDate"":20261214,""OrdType"":31,""OrdOrig"":0,""OrdCausalType"":0,""References"":"""",""ReferencesDate"":0,""PaymentType"":0," &
            """Nominee"":{""Code"":""7701"",""Name"":""Anna"",""Surname"":""Bianchi"",""TAX_VATNumber"":"""",""Email"":""a@example.com"",""Invoicing"":1,""RecipientCode"":"""",""PecEmail"":""""," &
            """InvoiceAddress"":" & Addr(1, "Via Po 1") & ",""ShippingAddress"":" & Addr(2, "Via Dora 2") & "}," &
            """Rows"":[{""Key"":""1"",""ProdCode"":""TSIW1"",""ProdDesc"":"""",""Quantity"":1,""Price"":80,""FreeSample"":false}]}"
        Try
            Assert.Equal("true", JsonValue(Send("POST", "eCommerce.svc/SendClientOrder", Ordine, CommercioTests.ShopHeaders()).Body, "Result"))
            ' The queued order keeps the keys of its invoice and shipping addresses, which are
            ' looked up in an_enti_indi.
            Dim Fatt = Sql("SELECT KINDFATT FROM ws_ordven_ric_queue WHERE NUMEROORDINE = 'TSIW01'")
            Dim Sped = Sql("SELECT KINDSPED FROM ws_ordven_ric_queue WHERE NUMEROORDINE = 'TSIW01'")
            ' The key must hold exactly one address, of the customer coded E000007701, with
            ' CODAS400 formed from nominee code and address Code: 7701 and 1 give 7701_1.
            Assert.Equal("E000007701|7701_1|Via Po 1", Sql("SELECT GROUP_CONCAT(CONCAT(ELEMENTO, '|', CODAS400, '|', INDIRIZZO)) FROM an_enti_indi WHERE CODICE = ?", Fatt))
            Assert.Equal("E000007701|7701_2|Via Dora 2", Sql("SELECT GROUP_CONCAT(CONCAT(ELEMENTO, '|', CODAS400, '|', INDIRIZZO)) FROM an_enti_indi WHERE CODICE = ?", Sped))
        Finally
            ' Deletes by order number and by both customer codes, the service's E000007701 as well
            ' as TSIWC.
            Sql("DELETE FROM ws_ordven_ric_queue WHERE NUMEROORDINE = 'TSIW01'")
            Sql("DELETE FROM ws_request_ec WHERE JSON LIKE '%TSIW01%'")
            For Each T In {"an_enti_indi", "an_enti_pfin", "an_enti_blk"}
                Sql("DELETE FROM " & T & " WHERE ELEMENTO IN ('TSIWC', 'E000007701')")
            Next
            Sql("DELETE FROM an_enti WHERE CODICE IN ('TSIWC', 'E000007701')")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSIW1'")
            Sql("DELETE FROM an_modpag WHERE CODICE = 'CCMP'")
        End Try
    End Sub
End Class
