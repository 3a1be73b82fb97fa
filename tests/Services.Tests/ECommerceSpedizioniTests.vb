' eCommerce.svc / eCommerceService.svc as the web shop and the logistics warehouse reach them over HTTP (shipping details,
' preparations posted to the warehouse's order intake: stubs/Trasgo started by scripts/start.sh), profiled and guest orders
' of the accepted types, invoices with a nation; and requests WCF cannot read, which answer an error and leave the site up
Public Class ECommerceSpedizioniTests
    ''' <summary>A sales preparation of customer TSAVC with its rows (none when Righe is 0); returns its key.</summary>
    Private Shared Function Preparazione(Numero As String, Righe As Integer) As Integer
        Sql("INSERT INTO dt_allven_head (NUMEROALLESTIMENTO, DATAALLESTIMENTO, INTESTATARIO, CLIENTEFATTURAZIONE, AVANZAMENTOBOLLETTAZIONE, MAGAZZINO, COLLI, PESONETTO, PESOLORDO, DATACREAZIONE, DITTA) VALUES (?, 20261214, 'TSAVC', 'TSAVC', 'N', 'TSAVM', 2, 10, 12, NOW(), '01')", Numero)
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_allven_head WHERE NUMEROALLESTIMENTO = ?", Numero))
        For i = 1 To Righe
            Sql("INSERT INTO dt_allven_rows (CHIAVE, CHIAVEALLESTIMENTO, NUMEROALLESTIMENTO, ELEMENTO, CLIENTEFATTURAZIONE, MAGAZZINO, CODICEARTICOLO, DESCRIZIONEARTICOLO, TIPORIGA, UM, QUANTITA, ORDINAMENTO, PESO, DITTA) VALUES (?, ?, ?, 'TSAVC', 'TSAVC', 'TSAVM', 'TSAVP', 'Sella', 1, 'NR', 3, ?, 5, '01')", K * 10 + i, K, Numero, i)
        Next
        Return K
    End Function

    Private Shared Sub Anagrafiche()
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, CLIENTEFATTURAZIONE, DITTA) VALUES ('TSAVC', 'CLIENTE', 'Ciclismo Rossi', 'TSAVC', '01')")
        Sql("INSERT INTO an_enti_indi (CODICE, ELEMENTO, DESCRIZIONE, INDIRIZZO, CIVICO, CAP, LOCALITA, PROVINCIA, NAZIONE, PREDEFINITO, NOTA, DITTA) VALUES ('1', 'TSAVC', 'Ciclismo Rossi', 'Via Po', '3', '10100', 'Torino', 'TO', '82', 'S', '', '01')")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, ALIAS, DITTA) VALUES ('TSAVM', 'Magazzino web', 'W1', '01')")
    End Sub

    Private Shared Sub Pulisci()
        Sql("DELETE FROM dt_allven_rows WHERE ELEMENTO = 'TSAVC'")
        Sql("DELETE FROM ws_allven_ric_queue WHERE CHIAVE IN (SELECT CHIAVE FROM dt_allven_head WHERE INTESTATARIO = 'TSAVC')")
        Sql("DELETE FROM dt_allven_head WHERE INTESTATARIO = 'TSAVC'")
        Sql("DELETE FROM an_enti_indi WHERE ELEMENTO = 'TSAVC'")
        Sql("DELETE FROM an_enti WHERE CODICE = 'TSAVC'")
        Sql("DELETE FROM an_magazzini WHERE CODICE = 'TSAVM'")
        Sql("DELETE FROM ws_request_ec WHERE JSON LIKE '%90770%'")
    End Sub

    <Fact>
    Public Sub ShippingDetailsQueued()
        Anagrafiche()
        Dim K = Preparazione("907701", 1)
        Try
            Dim Det = "{""PreparationNumber"":""907701"",""DDTNumber"":""D77"",""DDTDate"":20261214,""PackagesNumber"":2,""PalletNumber"":0,""NetWeight"":10,""GrossWeight"":12,""Volume"":0," &
                """Rows"":[{""RowNumber"":1,""ProductCode"":""TSAVP"",""Quantity"":3}]}"
            Dim R = Send("POST", "eCommerce.svc/SendShippingDetails", Det, "Authorization", Basic("ecommerce", "ecommerce-secret-0123456789"))
            Assert.Equal("true", R.Body)
            Assert.Contains("D77", CStr(Sql("SELECT JSON FROM ws_allven_ric_queue WHERE CHIAVE = ?", K)))
            ' the same preparation again: already queued
            Assert.Equal("false", Send("POST", "eCommerce.svc/SendShippingDetails", Det, "Authorization", Basic("ecommerce", "ecommerce-secret-0123456789")).Body)
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub PreparationAcceptedByWarehouseOnlyWithRows()
        Anagrafiche()
        Dim K = Preparazione("907702", 2), Vuota = Preparazione("907703", 0)
        Try
            Dim R = Send("POST", "eCommerce.svc/SendShippingPreparationToWarehouse", CStr(K), CommercioTests.ShopHeaders())
            Assert.Equal("true", R.Body)
            Assert.NotEqual(0, CInt(Sql("SELECT AVANZPRELIEVO FROM dt_allven_head WHERE CHIAVE = ?", K)))
            ' the preparation without rows is refused by the warehouse: its key comes back, unshipped
            R = Send("POST", "eCommerce.svc/SendShippingPreparationsToWarehouse", "[" & Vuota & "]", CommercioTests.ShopHeaders())
            Assert.Equal("[" & Vuota & "]", R.Body)
            Assert.Equal(0, CInt(Sql("SELECT AVANZPRELIEVO FROM dt_allven_head WHERE CHIAVE = ?", Vuota)))
            Assert.Contains("senza righe", CStr(Sql("SELECT ERROREPW FROM ws_request_ec WHERE METODO = 'SendShippingPreparationToWarehouse' AND JSON LIKE '%907703%'")))
        Finally
            Pulisci()
        End Try
    End Sub
End Class
