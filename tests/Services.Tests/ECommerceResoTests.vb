' eCommerce.svc SendReturnsDetails over HTTP: the return of an order delivered and invoiced becomes a credit note of the order's
' negative causale (EV to EN) on the invoice's customer; the order, its delivery note and invoice are linked as the kernel links
' them (the later document as PADRE). The test makes and removes its own rows.
Public Class ECommerceResoTests
    ''' <summary>
    ''' Runs before and after the test. Rows are matched by the test's markers: numbers TSRS1 and
    ''' TSRS/1, customer TSRSC, and descriptions starting with TSRS. Because EV and EN are matched
    ''' by description too, causali with those codes but other descriptions are kept.
    ''' </summary>
    Private Shared Sub Pulisci()
        ' Links are deleted first, while the delivery note and invoice heads still exist for the
        ' subquery to find their keys.
        Sql("DELETE FROM dt_legami WHERE TIPOPADRE IN ('DDTVENDITA', 'FATTURAVENDITA') AND PADRE IN (SELECT CHIAVE FROM dt_ddtven_head WHERE NUMERODDT = 'TSRS/1' UNION SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA = 'TSRS/1')")
        ' Deletes the rows of every invoice of TSRSC, which includes the credit note the service
        ' writes. The join on the head selects them.
        Sql("DELETE r FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE = r.CHIAVEFATTURA WHERE h.INTESTATARIO = 'TSRSC'")
        Sql("DELETE FROM dt_fatven_scad WHERE CHIAVEFATTURA IN (SELECT CHIAVE FROM dt_fatven_head WHERE INTESTATARIO = 'TSRSC')")
        Sql("DELETE FROM dt_fatven_head WHERE INTESTATARIO = 'TSRSC'")
        Sql("DELETE FROM dt_ddtven_head WHERE NUMERODDT = 'TSRS/1'")
        Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE = 'TSRS1'")
        Sql("DELETE FROM an_causaliven WHERE CODICE IN ('EV', 'EN') AND DESCRIZIONE LIKE 'TSRS%'")
        Sql("DELETE FROM an_causalicont WHERE CODICE = 'EN' AND DESCRIZIONE LIKE 'TSRS%'")
        Sql("DELETE FROM pw_causcont WHERE CODCAUSALE = 'EN' AND FATVEN = 'NTSRS'")
        Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE = 'EN' AND FATVEN = 'TSRS'")
        Sql("DELETE FROM pw_confcodici WHERE CODICE = 'NTSRS'")
        ' Removing counter CNTTSRS means no count from an earlier run is left behind the NCW/
        ' numbering.
        Sql("DELETE FROM pw_contatori WHERE CODICE = 'CNTTSRS'")
        Sql("DELETE FROM an_enti WHERE CODICE IN ('TSRSC', 'VT0020')")
        Sql("DELETE FROM an_modpag WHERE CODICE = 'TSRSB'")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TSRSP'")
    End Sub

    <Fact>
    Public Sub ReturnOfAnInvoicedOrderBecomesCreditNote()
        ' Clears leftovers first, so the inserts below do not meet rows with the same codes.
        Pulisci()
        ' EV is the order's causale and EN the credit-note causale the return is expected to use.
        Sql("INSERT INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, DITTA) VALUES ('EV', 'TSRS vendita web', 'V', 'EV', '01'), ('EN', 'TSRS nota di credito web', 'V', 'EN', '01')")
        Sql("INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) VALUES ('EN', 'VA', 'TSRS note di credito web', '1', '01')")
        Sql("INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, FATPRO, PREFAT, DITTA) VALUES (0, 'EN', '', 'NTSRS', '', '', '01')")
        Sql("INSERT INTO pw_caustpdoc (CICLO, CODCAUSALE, FATVEN, FATPRO, DITTA) VALUES (0, 'EN', 'TSRS', '', '01')")
        ' Numbering NTSRS has two elements: the fixed text 'NCW/' (order 1) and counter CNTTSRS
        ' four long (order 2). The first note is expected as 'NCW/' + '0001' = 'NCW/0001'.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'DOC', 'NTSRS', 1, 'Note web', 'V', 4, 'NCW/', ''), ('01', 'DOC', 'NTSRS', 2, 'Note web', 'NY', 4, 'CNTTSRS', '')")
        ' The customer bills to itself (CLIENTEFATTURAZIONE TSRSC). Carrier VT0020 is removed by
        ' Pulisci as well.
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, DITTA) VALUES ('TSRSC', 'Cliente web', 'Cliente web', 'CLIENTE', 'TSRSC', 82, '01'), ('VT0020', 'Vettore web', 'Vettore web', 'VETTORE', '', 82, '01')")
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, CODTRASM, DITTA) VALUES ('TSRSB', 'Bonifico', 'MP05', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSRSP', 'Casco', 'NR', '01', NOW())")
        Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, DITTA) VALUES ('TSRS1', 20261201, 'TSRSC', 'EV', 'EUR', '01')")
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, DITTA) VALUES ('TSRS/1', 20261205, 2026, 'TSRSC', 'TSRSC', 'EV', 'EUR', '01')")
        Sql("INSERT INTO dt_fatven_head (NUMEROFATTURA, DATAFATTURA, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, MODALITAPAGAMENTO, RIFERIMENTIFATTURE, CHIAVIORDINE, DITTA) VALUES ('TSRS/1', 20261206, 'TSRSC', 'TSRSC', 'EV', 'EUR', 'TSRSB', '', '', '01')")
        ' The keys that the row and the links below refer to.
        Dim O = CInt(Sql("SELECT CHIAVE FROM dt_ordven_head WHERE NUMEROORDINE = 'TSRS1'"))
        Dim D = CInt(Sql("SELECT CHIAVE FROM dt_ddtven_head WHERE NUMERODDT = 'TSRS/1'"))
        Dim F = CInt(Sql("SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA = 'TSRS/1'"))
        ' The invoiced row: quantity 2 of TSRSP at 80. The return takes back 1 of them.
        Sql("INSERT INTO dt_fatven_rows (CHIAVEFATTURA, NUMEROFATTURA, DATAFATTURA, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, PREZZO, CAUSALE, CODICEIVA, TIPORIGA, RIFERIMENTICLIENTE, DITTA) VALUES (?, 'TSRS/1', 20261206, 'TSRSP', 'Casco', 'NR', 2, 80, 'EV', '22', 1, '', '01')", F)
        ' Parameters go in pairs (PADRE, FIGLIO): the delivery note is parent of the order, and
        ' the invoice is parent of the delivery note. This chain leads from the order number to
        ' the invoice.
        Sql("INSERT INTO dt_legami (PADRE, TIPOPADRE, FIGLIO, TIPOFIGLIO, DITTA, STATO) VALUES (?, 'DDTVENDITA', ?, 'ORDINEVENDITA', '01', ''), (?, 'FATTURAVENDITA', ?, 'DDTVENDITA', '01', '')", D, O, F, D)
        Try
            Dim R = Send("POST", "eCommerce.svc/SendReturnsDetails", "{""OrderNumber"":""TSRS1"",""ReturnDate"":20261214,""Rows"":[{""ProdCode"":""TSRSP"",""Quantity"":1,""Price"":80,""Weight"":0,""Packings"":0}]}", CommercioTests.ShopHeaders())
            Assert.Equal("true", R.Body)
            ' CInt fails if the service wrote no EN invoice for the customer.
            Dim N = CInt(Sql("SELECT CHIAVE FROM dt_fatven_head WHERE INTESTATARIO = 'TSRSC' AND CAUSALE = 'EN'"))
            ' The note takes the first number of NTSRS and the ReturnDate of the request as its
            ' date.
            Assert.Equal("NCW/0001|20261214", CStr(Sql("SELECT CONCAT(NUMEROFATTURA, '|', DATAFATTURA) FROM dt_fatven_head WHERE CHIAVE = ?", N)))
            ' CONCAT prints the decimals with six places, so 1 and 80 read 1.000000 and 80.000000.
            Assert.Equal("TSRSP|1.000000|80.000000", CStr(Sql("SELECT CONCAT(CODICEARTICOLO, '|', QUANTITA, '|', PREZZO) FROM dt_fatven_rows WHERE CHIAVEFATTURA = ?", N)))
        Finally
            Pulisci()
        End Try
    End Sub
End Class
