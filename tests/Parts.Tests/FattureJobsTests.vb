' 001 jobs beyond search/card/PDF: invoice from a delivery note, editing, deleting, pro-formas.
Public Class FattureJobsTests
    ''' <summary>
    ''' Removes what PreparaDDT and the kernel create: invoices numbered TSTJ/..., the note DDTJ/1
    ''' and the J-coded setup rows. Rows are deleted through their head before the heads.
    ''' </summary>
    Private Shared Sub Pulisci()
        Sql("DELETE r FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.NUMEROFATTURA LIKE 'TSTJ/%'") : Sql("DELETE FROM dt_fatven_head WHERE NUMEROFATTURA LIKE 'TSTJ/%'")
        Sql("DELETE FROM dt_ddtven_rows WHERE NUMERODDT='DDTJ/1'") : Sql("DELETE FROM dt_ddtven_head WHERE NUMERODDT='DDTJ/1'") : Sql("DELETE FROM an_enti WHERE CODICE='CLTSTJ'") : Sql("DELETE FROM an_causaliven WHERE CODICE='FJ'") : Sql("DELETE FROM an_causalicont WHERE CODICE='FJ'")
        Sql("DELETE FROM pw_causcont WHERE CODCAUSALE='FJ'") : Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE='FJ'") : Sql("DELETE FROM an_prod WHERE CODICE='ART-DJ1'") : Sql("DELETE FROM an_nazioni WHERE CODICE='979'") : Sql("DELETE FROM an_assogiva WHERE CODICE='J22'") : Sql("DELETE FROM pw_confcodici WHERE CODICE='NFJ'") : Sql("DELETE FROM pw_contatori WHERE CODICE='CNTFTJ'") : Sql("DELETE FROM an_modpag WHERE CODICE='TSTJB'")
    End Sub

    ' The sales setup a real invoice needs (causale, numbering, VAT code, nation, payment mode), a delivery note of 3 x 10 and the invoice made from it by the kernel.
    Private Shared Function FatturaDaDDT(L As StrutturaLogin, Kd As Integer) As Integer
        ' Three connections: C and A each carry a transaction, while R has none. All three are
        ' handed to the kernel.
        Using C As New OdbcConnection(L.DBString), A As New OdbcConnection(L.DBString), R As New OdbcConnection(L.DBString)
            C.Open() : A.Open() : R.Open()
            Dim T = C.BeginTransaction, TA = A.BeginTransaction
            ' The literal values repeat the setup: number TSTJ/0001, date 20240315, causale FJ,
            ' customer CLTSTJ, currency EUR, payment mode TSTJB.
            Dim Kf = New PWKernel.FunzioniFattureVendita(L).CreaFatturaDaDDTVendita(C, T, A, TA, R, Kd, False, "TSTJ/0001", 20240315, "FJ", "FJ", "", "CLTSTJ", "CLTSTJ", 0, "CLTSTJ", 0, "EUR", "TSTJB", "", "", "", "", "", "", False, 0, 0, 0, "", "", "", 0D, 0, 0, 0, 0, 1D, 0, "", "", "", "", False, 0)
            ' Both transactions are committed only when a positive key comes back, A's before C's.
            ' Otherwise nothing is committed before the connections are disposed at End Using.
            If Kf > 0 Then TA.Commit() : T.Commit()
            Return Kf
        End Using
    End Function

    ''' <summary>
    ''' Builds the setup and the delivery note, and returns the note's head key for FatturaDaDDT.
    ''' </summary>
    Private Shared Function PreparaDDT() As Integer
        Pulisci()
        ' INSERT IGNORE skips the row if one with the same key already exists.
        Sql("INSERT IGNORE INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, DITTA) VALUES ('FJ', 'Fattura lavori', 'V', 'FJ', '01')")
        Sql("INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) VALUES ('FJ', 'VJ', 'Vendite lavori', '1', '01')")
        Sql("INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, DITTA) VALUES (0, 'FJ', '', 'NFJ', '01')")
        ' Prefix "TSTJ/" and a counter part, so the numbers Pulisci deletes by the TSTJ/ pattern.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'DOC', 'NFJ', 1, 'Fatture lavori', 'V', 5, 'TSTJ/', ''), ('01', 'DOC', 'NFJ', 2, 'Fatture lavori', 'NY', 4, 'CNTFTJ', '')")
        Sql("INSERT INTO pw_caustpdoc (CICLO, CODCAUSALE, FATVEN, DITTA) VALUES (0, 'FJ', 'FTJ', '01')")
        Sql("INSERT IGNORE INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-DJ1', 'Vite DDT', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('J22', 'Iva 22 prova', 22, '', '', '01')")
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, DITTA) VALUES ('TSTJB', 'Bonifico lavori', '01')")
        ' Nation 979 is used both for the customer and, in each test, for L.NazioneAzienda.
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, CODICEVALUTA, CODICELINGUA, ISO3166, UE, PWDATA) VALUES ('979', 'Italia prova', 'EUR', 'IT', 'IT', 1, NOW())")
        Sql("INSERT IGNORE INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, DITTA) VALUES ('CLTSTJ', 'Cliente Lavori Srl', 'Cliente Lavori Srl', 'CLIENTE', 'CLTSTJ', 979, '01')")
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, DITTA) VALUES ('DDTJ/1', 20240310, 2024, 'CLTSTJ', 'CLTSTJ', 'FJ', 'EUR', '01')")
        Dim Kd = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTJ/1'"))
        ' One row of 3 x 10 = 30, the amount the first test expects on the invoice.
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, DITTA) VALUES (?, 'DDTJ/1', 20240310, 'ART-DJ1', 'Vite DDT', 'PZ', 'PZ', 3, 3, 10, 10, 1, 'EUR', 'FJ', 'J22', '01')", Kd)
        ' Returns the same key as Kd.
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTJ/1'"))
    End Function

    <Fact>
    Public Sub InvoiceIsCreatedFromDeliveryNote()
        Try
            ' The company nation is set to the test nation 979 created in PreparaDDT.
            Dim L = Login() : L.NazioneAzienda = "979"
            Dim Kf = FatturaDaDDT(L, PreparaDDT())
            Assert.True(Kf > 0, Log())
            Assert.Equal(30D, CDec(Sql("SELECT SUM(QUANTITA * PREZZO) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", Kf)))
            ' The invoice row keeps the delivery note's article.
            Assert.Equal("ART-DJ1", CStr(Sql("SELECT CODICEARTICOLO FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", Kf)))
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub InvoiceHeaderIsEditedFromItsScreen()
        Try
            Dim L = Login() : L.NazioneAzienda = "979"
            Dim Kf = FatturaDaDDT(L, PreparaDDT())
            Assert.True(Kf > 0, Log())
            ' The header window's Conferma with the date and the references changed.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, "app=GestioneFattureVendita&page=3&azione=modificatestata&chiavefattura=" & Kf, L)
            ' Day 20 moves the date from 20240315 to 20240320; the references are set through the
            ' hidden search field.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {
                {"_SelDataFattura_Giorno", "20"}, {"_RicercaRiferimentiFatture_Hidden", "RIF-J7"}}), L)
            Assert.True(CStr(Sql("SELECT RIFERIMENTIFATTURE FROM dt_fatven_head WHERE CHIAVE=?", Kf)) = "RIF-J7", Html & Log())
            Assert.Equal(20240320, CInt(Sql("SELECT DATAFATTURA FROM dt_fatven_head WHERE CHIAVE=?", Kf)))
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub InvoiceRowIsEditedFromItsScreen()
        Try
            Dim L = Login() : L.NazioneAzienda = "979"
            Dim Kf = FatturaDaDDT(L, PreparaDDT())
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", Kf))
            ' Edits the row to quantity 4 at price 12, so 4 x 12 = 48.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, "app=GestioneFattureVendita&page=3&azione=modificariga&confermato=true&confermatolotto=true&chiavefattura=" & Kf & "&chiaveriga=" & Kr &
                "&tiporiga=1&prodotto=ART-DJ1&quantita=4&quantitavendita=4&prezzo=12&iva=J22&umvend=PZ&um=PZ&sconto1=0&sconto2=0&sconto3=0&sconto4=0&sconto5=0&sconto6=0&sconto7=0&sconto8=0&sconto9=0&scontonc=0", L)
            Assert.True(CDec(Sql("SELECT QUANTITA * PREZZO FROM dt_fatven_rows WHERE CHIAVE=?", Kr)) = 48D, Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    ' A row of its own (no delivery note, so its quantity box is editable), edited in the user's culture (it-IT, as Default.aspx sets it) with
    ' a quantity typed with a dot, which the screen posts again as the sale quantity when the row has no sale unit.
    <Fact>
    Public Sub InvoiceRowKeepsTheTypedSaleQuantity()
        ' Saved so the Finally can restore the thread's culture for later tests.
        Dim Cultura = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Dim L = Login() : L.NazioneAzienda = "979"
            Dim Kf = FatturaDaDDT(L, PreparaDDT())
            ' No CHIAVEDDT, so the row is not tied to a delivery note.
            Sql("INSERT INTO dt_fatven_rows (CHIAVEFATTURA, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, DITTA, RIFERIMENTICLIENTE, TIPORIGA, CLIENTESPEDIZIONE) VALUES (?, 'ART-DJ1', 'Vite DDT', 'PZ', 'PZ', 3, 3, 10, 10, 1, 'EUR', 'FJ', 'J22', '01', '', 1, 'CLTSTJ')", Kf)
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", Kf))
            ' From here on, parsing follows L.CultureInfo, where the comma, not the dot, is the
            ' decimal separator.
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(L.CultureInfo)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, "app=GestioneFattureVendita&page=3&azione=modificariga&confermato=true&confermatolotto=true&chiavefattura=" & Kf & "&chiaveriga=" & Kr &
                "&tiporiga=1&prodotto=ART-DJ1&quantita=2.5&quantitavendita=2.5&prezzo=12&iva=J22&umvend=PZ&um=PZ&sconto1=0&sconto2=0&sconto3=0&sconto4=0&sconto5=0&sconto6=0&sconto7=0&sconto8=0&sconto9=0&scontonc=0", L)
            ' 2.5 typed with a dot must be stored as 2.5 in QTAVEN.
            Assert.True(CDec(Sql("SELECT QTAVEN FROM dt_fatven_rows WHERE CHIAVE=?", Kr)) = 2.5D, Html & Log())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub InvoiceRowIsDeletedFromItsScreen()
        Try
            Dim L = Login() : L.NazioneAzienda = "979"
            Dim Kf = FatturaDaDDT(L, PreparaDDT())
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", Kf))
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, "app=GestioneFattureVendita&page=3&azione=eliminarigafattura&confermato=true&chiavefattura=" & Kf & "&chiavirighefatturavendita=" & Kr, L)
            ' A row counts as live only with an empty or null STATO, so the test passes whether
            ' the row is removed or marked.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVE=? AND (STATO IS NULL OR STATO='')", Kr)) = 0, Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub InvoiceIsDeletedFromItsScreen()
        ' Created outside the Try with FattureTests' helpers, and not covered by this class's
        ' Pulisci.
        Dim K = FattureTests.NuovaFattura("TSTJ/0002")
        FattureTests.NuovaRiga(K, "ART-DJ2", "Dado", 5)
        Try
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, "app=GestioneFattureVendita&page=3&azione=annullafattura&confermato=true&chiavefattura=" & K)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_head WHERE CHIAVE=? AND (STATO IS NULL OR STATO='')", K)) = 0, Html & Log())
            ' None of the invoice's rows may remain live either.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND (STATO IS NULL OR STATO='')", K)))
        Finally
            ' Cleans up by key, rows first, because Pulisci is not used here.
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K)
        End Try
    End Sub
End Class
