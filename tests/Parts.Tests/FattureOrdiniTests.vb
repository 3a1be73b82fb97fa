' 001 invoice rows taken from sales-order rows (page 3 inseriscirighe): the order row's invoicing progress follows.
Public Class FattureOrdiniTests
    ''' <summary>
    ''' Invoice rows are deleted before their heads, and order rows before theirs. The other
    ''' fixtures are deleted by the codes the test inserts.
    ''' </summary>
    Private Shared Sub Pulisci()
        Sql("DELETE r FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.NUMEROFATTURA LIKE 'TSTQ/%'") : Sql("DELETE FROM dt_fatven_head WHERE NUMEROFATTURA LIKE 'TSTQ/%'")
        Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORDQ/1'") : Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE='ORDQ/1'") : Sql("DELETE FROM an_enti WHERE CODICE='CLTSTQ'") : Sql("DELETE FROM an_causaliven WHERE CODICE='FQ'") : Sql("DELETE FROM an_causalicont WHERE CODICE='FQ'")
        Sql("DELETE FROM pw_causcont WHERE CODCAUSALE='FQ'") : Sql("DELETE FROM an_prod WHERE CODICE='ART-OQ1'") : Sql("DELETE FROM an_nazioni WHERE CODICE='978'") : Sql("DELETE FROM an_assogiva WHERE CODICE='Q22'") : Sql("DELETE FROM an_modpag WHERE CODICE='TSTQB'")
    End Sub

    <Fact>
    Public Sub OrderRowInvoicedFromScreenIsMarked()
        Try
            ' Cleans first. The plain INSERTs below would fail on leftovers, and the INSERT IGNORE
            ' ones would silently keep old values.
            Pulisci()
            ' Company nation 978 is the same code as the an_nazioni row and the customer's NAZIONE
            ' below.
            Dim L = Login() : L.NazioneAzienda = "978"
            Sql("INSERT IGNORE INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, DITTA) VALUES ('FQ', 'Fattura ordini', 'V', 'FQ', '01')")
            Sql("INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) VALUES ('FQ', 'VQ', 'Vendite ordini', '1', '01')")
            Sql("INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, DITTA) VALUES (0, 'FQ', '', 'NFQ', '01')")
            Sql("INSERT IGNORE INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-OQ1', 'Vite ordine', 'PZ', '01', NOW())")
            Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('Q22', 'Iva 22 ordini', 22, '', '', '01')")
            Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, DITTA) VALUES ('TSTQB', 'Bonifico ordini', '01')")
            Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, CODICEVALUTA, CODICELINGUA, ISO3166, UE, PWDATA) VALUES ('978', 'Italia ordini', 'EUR', 'IT', 'IT', 1, NOW())")
            Sql("INSERT IGNORE INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, DITTA) VALUES ('CLTSTQ', 'Cliente Ordini Srl', 'Cliente Ordini Srl', 'CLIENTE', 'CLTSTQ', 978, '01')")
            ' The head is inserted directly with total 0 and empty order keys, so any link to the
            ' order row can only come from the screen.
            Sql("INSERT INTO dt_fatven_head (NUMEROFATTURA, INTESTATARIO, CLIENTEFATTURAZIONE, DATAFATTURA, ANNO, DITTA, CAUSALE, MODALITAPAGAMENTO, TOTALE, CAMBIO, VALUTA, RIFERIMENTIFATTURE, CHIAVIORDINE) VALUES ('TSTQ/0001', 'CLTSTQ', 'CLTSTQ', 20240315, 2024, '01', 'FQ', 'TSTQB', 0, 1, 'EUR', '', '')")
            Dim Kf = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='TSTQ/0001'"))
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, DITTA) VALUES ('ORDQ/1', 20240301, 'CLTSTQ', 'CLTSTQ', 'FQ', 'TSTQB', 'EUR', '01')")
            Dim Ko = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORDQ/1'"))
            ' The row has 3 ordered and 3 in QUANTITABOLLETTAZIONE, and is not settled (SALDATO
            ' false).
            Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, QUANTITABOLLETTAZIONE, SALDATO, PROMOZIONE, DITTA) VALUES (?, 'ORDQ/1', 20240301, 'ART-OQ1', 'Vite ordine', 'PZ', 'PZ', 3, 3, 10, 10, 1, 'EUR', 'FQ', 'Q22', 3, 'false', '0', '01')", Ko)
            ' Each MAX(CHIAVE) reads back the key just generated; Pulisci made these numbers
            ' unique.
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_rows WHERE CHIAVEORDINE=?", Ko))
            ' Page 3's inseriscirighe takes the order row keys in chiavirigheordine, here a single
            ' key, with the same causale and customer as the head.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, "app=GestioneFattureVendita&page=3&azione=inseriscirighe&chiavefattura=" & Kf & "&chiavirigheordine=" & Kr & "&causale=FQ&intestatario=CLTSTQ", L)
            ' Exactly one invoice row must point back to the order row.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND CHIAVERIGAORDINE=?", Kf, Kr)) = 1, Html & Log())
            ' Once the row is taken into the invoice, the order row's progress code must read C.
            Assert.Equal("C", CStr(Sql("SELECT AVANZAMENTOFATTURAZIONE FROM dt_ordven_rows WHERE CHIAVE=?", Kr)))
            ' The invoiced quantity is the whole 3 of the order row.
            Assert.Equal(3D, CDec(Sql("SELECT QUANTITAFATTURAZIONE FROM dt_ordven_rows WHERE CHIAVE=?", Kr)))
            ' The date must be the invoice's 20240315, not the order's 20240301.
            Assert.Equal(20240315, CInt(Sql("SELECT DATAFATTURAZIONE FROM dt_ordven_rows WHERE CHIAVE=?", Kr)))
        Finally
            Pulisci()
        End Try
    End Sub
End Class
