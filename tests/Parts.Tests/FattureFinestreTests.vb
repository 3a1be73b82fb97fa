' 001 windows through their buttons: the onclick the screen renders, run by a script engine (Jint) as a browser runs it,
' and what it sends posted to the screen: the staging window, the card's header edit and copy, the pro-forma rows reload and row window.
Public Class FattureFinestreTests
    ''' <summary>
    ''' Prefix of every screen query: the page number and the action's parameters are appended, so
    ''' App &amp; "3&amp;azione=..." gives "app=GestioneFattureVendita&amp;page=3&amp;azione=...".
    ''' </summary>
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' Removes every row the setup and the tests create, found by the test codes (customer CLTSTW,
    ''' causale FW, article ART-DW1 and so on). It runs at the start of Prepara and in each test's
    ''' Finally, so a run starts clean even after an earlier one stopped halfway.
    ''' </summary>
    Private Shared Sub Pulisci()
        ' Rows are deleted through a join on their head before the heads go, since a row is only
        ' found by its head's INTESTATARIO.
        Sql("DELETE r FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTW'") : Sql("DELETE FROM dt_fatven_head WHERE INTESTATARIO='CLTSTW'") : Sql("DELETE FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTW'")
        Sql("DELETE r FROM dt_fatpro_rows r JOIN dt_fatpro_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTW'") : Sql("DELETE FROM dt_fatpro_head WHERE INTESTATARIO='CLTSTW'")
        Sql("DELETE FROM dt_ddtven_rows WHERE NUMERODDT='DDTW/1'") : Sql("DELETE FROM dt_ddtven_head WHERE NUMERODDT='DDTW/1'")
        Sql("DELETE FROM an_enti WHERE CODICE='CLTSTW'") : Sql("DELETE FROM an_enti_indi WHERE ELEMENTO='CLTSTW'") : Sql("DELETE FROM an_causaliven WHERE CODICE='FW'") : Sql("DELETE FROM an_causalicont WHERE CODICE='FW'") : Sql("DELETE FROM pw_causcont WHERE CODCAUSALE='FW'") : Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE='FW'")
        Sql("DELETE FROM an_prod WHERE CODICE='ART-DW1'") : Sql("DELETE FROM an_vocidispesa WHERE CODICE='TRW'") : Sql("DELETE FROM an_assogiva WHERE CODICE='W22'") : Sql("DELETE FROM pw_confcodici WHERE CODICE IN ('NFW','NPW','NRW')") : Sql("DELETE FROM pw_contatori WHERE CODICE IN ('CNTFTW','CNTPFW','CNTPRW')") : Sql("DELETE FROM an_modpag WHERE CODICE IN ('TSTWB','TSTWC')") : Sql("DELETE FROM an_magazzini WHERE CODICE='MAGW1'")
        ' Drops the function grants that Scheda and Proforma insert, so each test inserts them
        ' afresh.
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE','GESTISCIFATTUREPROFORMA')")
    End Sub

    ' The sales setup (causale, a numbering whose counter the user types, VAT, payment mode, customer with an address) and a delivery
    ' note row of 3 x 10 staged for invoicing; returns the login.
    Private Shared Function Prepara() As StrutturaLogin
        ' Cleans first so leftovers from an interrupted run cannot make the MAX(CHIAVE) lookups
        ' below pick an old row.
        Pulisci()
        Sql("INSERT INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, TIPODOCTRASM, DITTA) VALUES ('FW', 'Fattura finestre', 'V', 'FW', 'TD01', '01')")
        Sql("INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) VALUES ('FW', 'VW', 'Vendite finestre', '1', '01')")
        ' Ties causale FW to three numberings: NFW for invoices, NPW for pro-formas and NRW for
        ' pre-invoices.
        Sql("INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, FATPRO, PREFAT, DITTA) VALUES (0, 'FW', '', 'NFW', 'NPW', 'NRW', '01')")
        ' Each numbering is built from its parts in ORDINE: a fixed 'V' part (the prefix "FTW/" or
        ' "PFW-") and an 'NY' part naming a counter. The invoice tests type the counter in
        ' _concod2, so "0042" gives "FTW/0042". NRW has only the counter part.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'DOC', 'NFW', 1, 'Fatture finestre', 'V', 4, 'FTW/', ''), ('01', 'DOC', 'NFW', 2, 'Fatture finestre', 'NY', 4, 'CNTFTW', ''), ('01', 'DOC', 'NPW', 1, 'Proforma finestre', 'V', 4, 'PFW-', ''), ('01', 'DOC', 'NPW', 2, 'Proforma finestre', 'NY', 4, 'CNTPFW', ''), ('01', 'DOC', 'NRW', 1, 'Prefatture finestre', 'NY', 4, 'CNTPRW', '')")
        Sql("INSERT INTO pw_caustpdoc (CICLO, CODCAUSALE, FATVEN, FATPRO, DITTA) VALUES (0, 'FW', 'FTW', 'PFW', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-DW1', 'Vite finestre', 'PZ', '01', NOW())") : Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, DITTA) VALUES ('MAGW1', 'Magazzino finestre', '01')")
        Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('W22', 'Iva 22 finestre', 22, '', '', '01')")
        Sql("INSERT INTO an_vocidispesa (CODICE, DESCRIZIONE, ASSOGGETTAMENTOIVAVENDITA, DITTA) VALUES ('TRW', 'Trasporto finestre', 'W22', '01')")
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, CODTRASM, DITTA) VALUES ('TSTWB', 'Bonifico finestre', 'MP05', '01'), ('TSTWC', 'Contanti finestre', 'MP01', '01')")
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, PARTITAIVA, DITTA) VALUES ('CLTSTW', 'Cliente Finestre Srl', 'Cliente Finestre Srl', 'CLIENTE', 'CLTSTW', 82, '01234567897', '01')")
        ' The customer's single address, marked PREDEFINITO 'S'.
        Sql("INSERT INTO an_enti_indi (CODICE, ELEMENTO, DESCRIZIONE, INDIRIZZO, CIVICO, CAP, LOCALITA, PROVINCIA, NAZIONE, PREDEFINITO, NOTA, DITTA) VALUES ('1', 'CLTSTW', 'Sede', 'Via Finestre', '9', '10100', 'Torino', 'TO', '82', 'S', '', '01')")
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, MODALITAPAGAMENTO, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('DDTW/1', 20240310, 2024, 'CLTSTW', 'CLTSTW', 'FW', 'EUR', 'TSTWB', 'N', '01')")
        ' The insert does not return the key, so it is read back by the note number and used as
        ' the rows' CHIAVEDDT.
        Dim Kd = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTW/1'"))
        ' One product row of quantity 3 at price 10, a total of 30, which the copy test checks on
        ' the copied invoice.
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, MAGAZZINO, AVANZAMENTOFATTURAZIONE, TIPORIGA, DITTA) VALUES (?, 'DDTW/1', 20240310, 'ART-DW1', 'Vite finestre', 'PZ', 'PZ', 3, 3, 10, 10, 1, 'EUR', 'FW', 'W22', 'CLTSTW', 'CLTSTW', 'MAGW1', 'N', 1, '01')", Kd)
        ' The company VAT code is set to the same W22 code the row carries.
        Dim L = Login() : L.IVAAzienda = "W22"
        ' Stages the delivery note row, passed by key in chiavirigheddt, for this customer,
        ' causale and currency. Fattura and the pre-invoice test then transform the staged row
        ' with the same parameters.
        Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTW&cliefatt=CLTSTW&causale=FW&valuta=EUR&chiavirigheddt=" & CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_rows WHERE CHIAVEDDT=?", Kd)), L)
        Return L
    End Function

    ' The staging window's Conferma with the counter typed in; returns the invoice's key.
    Private Shared Function Fattura(L As StrutturaLogin, Contatore As String) As Integer
        ' Same customer, billing customer, causale and currency as the staging in Prepara, so the
        ' staged row is the one transformed.
        Dim Q = App & "3&azione=trasformarighefatturaintransito&intestatario=CLTSTW&cliefatt=CLTSTW&causale=FW&valuta=EUR"
        Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L)
        ' Fills the counter field _concod2 in the rendered window, then runs the Conferma onclick
        ' to get what it posts.
        Dim Post = Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", Contatore}})
        Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Post, L)
        ' MAX picks the newest head for the test customer; after Pulisci that can only be the
        ' invoice just made.
        Dim K = Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE INTESTATARIO='CLTSTW'")
        ' On failure the message carries the post, the resulting screen and the log.
        Assert.True(Not IsDBNull(K), Post & vbLf & Html & Log())
        Return CInt(K)
    End Function

    <Fact>
    Public Sub StagingConfermaMakesTheInvoiceWithTheTypedNumber()
        Try
            ' Counter "0042" after the prefix "FTW/" must give the number "FTW/0042".
            Dim K = Fattura(Prepara(), "0042")
            Assert.Equal("FTW/0042", CStr(Sql("SELECT NUMEROFATTURA FROM dt_fatven_head WHERE CHIAVE=?", K)))
        Finally
            Pulisci()
        End Try
    End Sub

    ' The invoice card (page 6) of K as its script loads it, put in edit mode from its toolbar, with its header tab.
    Private Shared Function Scheda(L As StrutturaLogin, K As Integer) As String
        ' The grant row for GESTISCIFATTURE; Pulisci deletes it.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
        ' The card is loaded in the same steps a browser takes: the page, then its script's table
        ' load, then the toolbar's modify, then the script's header-tab load.
        Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&chiavefattura=" & K & "&tab=testata", L)
        Html = Schermo(New GestioneFattureVendita.SchedaFattura, Clic(Html, "script", "azione=caricatabella"), L)
        Html = Schermo(New GestioneFattureVendita.SchedaFattura, Clic(Html, "ButtonModify", "azione=passamodalitamodifica"), L)
        ' Returns the edit-mode page followed by the header tab, so Clic can find a button in
        ' either part.
        Return Html & Schermo(New GestioneFattureVendita.SchedaFattura, Clic(Html, "script", "azione=caricatabellatestata"), L)
    End Function

    <Fact>
    Public Sub HeaderEditKeepsTheNumberAndSavesTheChange()
        Try
            Dim L = Prepara(), K = Fattura(L, "0043")
            ' The header tab's modify posts modificatestata, which OperazioniFatture answers with
            ' the header window.
            Dim Post = Clic(Scheda(L, K), "ButtonModify", "azione=modificatestata")
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Post, L)
            ' Switches the payment mode from TSTWB, carried over from the delivery note, to TSTWC.
            Post = Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaModalitaPagamento_Hidden", "TSTWC"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Post, L)
            Assert.True(CStr(Sql("SELECT MODALITAPAGAMENTO FROM dt_fatven_head WHERE CHIAVE=?", K)) = "TSTWC", Post & vbLf & Html & Log())
            ' The header edit must leave the number given by the counter unchanged.
            Assert.Equal("FTW/0043", CStr(Sql("SELECT NUMEROFATTURA FROM dt_fatven_head WHERE CHIAVE=?", K)))
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub CopyWindowMakesTheCopy()
        Try
            Dim L = Prepara(), K = Fattura(L, "0044")
            ' The card's copy button posts with no extra parameter and opens the copy window.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Scheda(L, K), "ButtonCopy"), L)
            ' The copy gets its own typed counter: "0045" gives "FTW/0045", which the next query
            ' looks for.
            Dim Post = Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", "0045"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Post, L)
            Dim Kc = Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTW/0045'")
            Assert.True(Not IsDBNull(Kc), Post & vbLf & Html & Log())
            ' The copy must carry the single row of 3 x 10 = 30.
            Assert.Equal(30D, CDec(Sql("SELECT SUM(QUANTITA * PREZZO) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", Kc)))
        Finally
            Pulisci()
        End Try
    End Sub

    ' A pro-forma (its header posted as its window posts it); returns its key.
    Private Shared Function Proforma(L As StrutturaLogin) As Integer
        ' The grant for GESTISCIFATTUREPROFORMA; Pulisci deletes it.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        ' Creates the pro-forma directly with confermato=true. Its number PFW-0001 has the NPW
        ' prefix, and the search in the reload test looks it up by that number.
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=creafatturaproforma&confermato=true&intestatario=CLTSTW&numerofattura=PFW-0001&datafattura=20240316&causale=FW&valuta=EUR&cambio=1&modalitapagamento=TSTWB&datadecorrenza=0", L)
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_head WHERE INTESTATARIO='CLTSTW'"))
    End Function

    ' What the user types in the row window: a product (or expense), quantity 2, price 5 and the VAT.
    Private Shared Function Riga(Prodotto As String) As Dictionary(Of String, String)
        ' The hidden fields of the search boxes carry the codes. Quantity 2 at price 5 makes a row
        ' worth 10.
        Return New Dictionary(Of String, String) From {{"_RicercaProdotto_Hidden", Prodotto}, {"_TextModificaQuantita", "2"}, {"_TextModificaPrezzo", "5"}, {"_RicercaIva_Hidden", "W22"}}
    End Function

    ' The free-row window of kind Tipo that the rows toolbar's insert opens on pro-forma K.
    Private Shared Function FinestraRiga(L As StrutturaLogin, K As Integer, Tipo As Integer) As String
        ' Tipo 1 opens the product row window (used with ART-DW1); tipo 2 opens the amount row
        ' window (used with the expense TRW).
        Return Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&tiporiga=" & Tipo & "&chiavefattura=" & K, L)
    End Function

    <Fact>
    Public Sub FreeRowWindowQuantityChangeKeepsItsProforma()
        Try
            Dim L = Prepara(), K = Proforma(L)
            ' The product row window: a quantity change posts the window again, which needs its pro-forma.
            Dim Post = Clic(FinestraRiga(L, K, 1), "_TextModificaQuantita", "confermato=cambioqt", Riga("ART-DW1"))
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Post, L)
            ' Passes if the reposted window still shows quantity 2; the pattern accepts the id and
            ' value attributes in either order.
            Assert.True(Regex.IsMatch(Html, "id=""\w+_TextModificaQuantita""[^>]*value=""2""|value=""2""[^>]*id=""\w+_TextModificaQuantita"""), Post & vbLf & Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub ProformaRowsReloadListsItsRows()
        Try
            Dim L = Prepara(), K = Proforma(L)
            ' The pro-forma list row menu's modify opens the card in edit mode, as its script loads it.
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFattureProforma, App & "8&azione=showtable&findnumerofattura=PFW-0001", L)
            ' The row cell's click with modalitascheda=modifica opens the card.
            Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Clic(Html, "TextCell", "modalitascheda=modifica"), L)
            Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Clic(Html, "script", "azione=passamodalitamodifica"), L)
            ' An amount row from the window of the rows toolbar's insert.
            Dim Post = Clic(FinestraRiga(L, K, 2), "ButtonConferma", "confermato=true", Riga("TRW"))
            Dim Esito = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Post, L)
            ' Exactly one row must now belong to the pro-forma.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=?", K)) = 1, Post & vbLf & Esito & Log())
            ' Back to view mode from the card's toolbar: its rows tab, and the rows toolbar's reload, list the row.
            Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Clic(Html, "ButtonRefresh", "azione=passamodalitavisualizza"), L)
            Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Clic(Html, "script", "azione=caricatabellarighe"), L)
            ' The rows tab reports its count as "Num. righe : 1".
            Assert.True(Html.Contains("Num. righe : 1"), Html & Log())
            ' A change in DropModalita also posts caricatabellarighe and must list the same single
            ' row.
            Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Clic(Html, "DropModalita", "azione=caricatabellarighe"), L)
            Assert.True(Html.Contains("Num. righe : 1"), Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub
End Class

' A pre-invoice (no payment outcome yet) on the card in edit mode: the header toolbar's confirm and its window's Conferma.
Partial Public Class FattureFinestreTests
    <Fact>
    Public Sub PreInvoiceCardConfirmsThePreInvoice()
        Try
            Dim L = Prepara()
            ' prefattura=true and sezione=prefatture make the transform of the staged row produce
            ' a pre-invoice, with counter "0007".
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&intestatario=CLTSTW&cliefatt=CLTSTW&causale=FW&valuta=EUR&prefattura=true&sezione=prefatture", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", "0007"}}), L)
            ' PREFATTURA=1 tells the pre-invoice apart from any ordinary invoice of the customer.
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE INTESTATARIO='CLTSTW' AND PREFATTURA=1"))
            ' On the card in edit mode, the accept button posts confermaprefatture and opens the
            ' confirm window.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Scheda(L, K), "ButtonAccept", "azione=confermaprefatture"), L)
            Dim Post = Clic(Html, "ButtonBlue", "confermato=true")
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Post, L)
            ' The same key must now be an ordinary invoice (PREFATTURA=0) numbered with the
            ' invoice prefix FTW/.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_head WHERE CHIAVE=? AND PREFATTURA=0 AND NUMEROFATTURA LIKE 'FTW/%'", K)) = 1, Post & vbLf & Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub
End Class
