' 001 invoice card's header toolbar windows through their buttons (the onclick the screen renders, run by Jint): due dates, order
' links, down payments, self-billing supplier, accruals and the header refresh; and the attachments tab's search.
Partial Public Class FattureFinestreTests
    ' What the post of a button asks for: the card (page 6) or the operations screen; Form posts it as the form, as AjaxExecute does.
    Private Shared Function Invia(L As StrutturaLogin, Post As String, Optional Form As Boolean = False) As String
        ' Posts containing page=6& go to the card, and all others go to the operations screen. The
        ' trailing & keeps, for example, page=60 from counting as the card. CType gives both
        ' branches of If the common type Control.
        Return Schermo(If(Post.Contains("page=6&"), CType(New GestioneFattureVendita.SchedaFattura, Control), New GestioneFattureVendita.OperazioniFatture), Post, L, Form)
    End Function

    ''' <summary>
    ''' Clicks the element Chiave whose call contains Contiene, with Valori filled in, and sends its
    ''' post through Invia. Because it returns the next HTML, steps can nest inside each other.
    ''' </summary>
    Private Shared Function Passo(L As StrutturaLogin, Html As String, Chiave As String, Contiene As String, Optional Valori As Dictionary(Of String, String) = Nothing, Optional Form As Boolean = False) As String
        Return Invia(L, Clic(Html, Chiave, Contiene, Valori), Form)
    End Function

    ''' <summary>
    ''' Child rows are reached through a join on the CLTSTW invoice heads, so they are deleted
    ''' before Pulisci runs. Then the fixed rows the tests add (DOCW-7, ORW/1, FORW, FWN and the
    ''' rights) go by their codes.
    ''' </summary>
    Private Shared Sub PulisciScheda()
        Sql("DELETE s FROM dt_fatven_scad s JOIN dt_fatven_head h ON h.CHIAVE=s.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTW'") : Sql("DELETE a FROM dt_fatven_acco a JOIN dt_fatven_head h ON h.CHIAVE=a.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTW'")
        Sql("DELETE r FROM dt_fatven_ratris r JOIN dt_fatven_head h ON h.CHIAVE=r.KFATTURA WHERE h.INTESTATARIO='CLTSTW'") : Sql("DELETE a FROM dt_fatven_all a JOIN dt_fatven_head h ON h.CHIAVE=a.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTW'")
        Sql("DELETE FROM dt_arch WHERE NUMERO='DOCW-7'") : Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE='ORW/1'") : Sql("DELETE FROM an_enti WHERE CODICE='FORW'") : Sql("DELETE FROM an_causaliven WHERE CODICE='FWN'")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('VOCESPESAACCONTO','GESTISCIRATEIRISCONTI','VISUALIZZATAB_ALLEGATI')") : Sql("DELETE FROM pw_accessi_mod WHERE PROGRAMMA='Coge' AND MODULO='RATEIRISCONTI'")
        Pulisci()
    End Sub

    ' A credit note: the invoice K under a causale of kind N, whose card offers down payments and the self-billing supplier.
    Private Shared Sub NotaCredito(K As Integer)
        ' Its transmission document type is TD04; PulisciScheda removes it by the code FWN.
        Sql("INSERT INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, TIPODOCTRASM, DITTA) VALUES ('FWN', 'Nota finestre', 'N', 'FWN', 'TD04', '01')")
        Sql("UPDATE dt_fatven_head SET CAUSALE='FWN' WHERE CHIAVE=?", K)
    End Sub

    <Fact>
    Public Sub DueDatesWindowDeletesAndAddsADueDate()
        Try
            ' Each test asks Fattura for its own suffix (0051 to 0057), and the card shows the
            ' number as FTW/ plus that suffix, e.g. Fatt. FTW/0054 further down.
            Dim L = Prepara(), K = Fattura(L, "0051")
            ' Counted first, because one due date deleted and one added must leave the same count.
            Dim Prima = CInt(Sql("SELECT COUNT(*) FROM dt_fatven_scad WHERE CHIAVEFATTURA=?", K))
            ' The card's due dates button; the window's delete on a due date reloads the window, whose add opens the new due date.
            Dim Html = Passo(L, Scheda(L, K), "ButtonClock", "azione=gestionescadenzefat")
            ' After the delete, the script carried by the reply reloads the window, giving the
            ' HTML with its add button.
            Html = Passo(L, Passo(L, Html, "ButtonDelete", "azione=eliminascadenzafat"), "script", "azione=gestionescadenzefat")
            Html = Passo(L, Html, "ButtonAdd", "azione=inserisciscadenzafat")
            ' Amount 11, payment TSTWC and a date of 30 April 2099 entered in three fields, which
            ' the table stores as 20990430.
            Dim Post = Clic(Html, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_TextImporto", "11"}, {"_RicercaModPagamento_Hidden", "TSTWC"}, {"_SelDataScadenza_Anno", "2099"}, {"_SelDataScadenza_Mese", "4"}, {"_SelDataScadenza_Giorno", "30"}})
            Html = Invia(L, Post)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_scad WHERE CHIAVEFATTURA=? AND IMPORTO=11 AND DATASCADENZA=20990430 AND CODMODPAG='TSTWC'", K)) = 1, Post & vbLf & Html & Log())
            Assert.Equal(Prima, CInt(Sql("SELECT COUNT(*) FROM dt_fatven_scad WHERE CHIAVEFATTURA=?", K)))
            ' The window it reloads lists it.
            Assert.Contains("2099", Passo(L, Html, "script", "azione=gestionescadenzefat"))
        Finally
            PulisciScheda()
        End Try
    End Sub

    <Fact>
    Public Sub OrderLinksWindowLinksTheOrderAndClosesBackToAWorkingCard()
        Try
            Dim L = Prepara(), K = Fattura(L, "0052")
            ' An order of CLTSTW, not yet invoiced (N), to link.
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('ORW/1', 20240301, 'CLTSTW', 'CLTSTW', 'FW', 'N', '01')")
            ' Read as text, since CHIAVIORDINE is compared with it as text below.
            Dim Ko = CStr(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORW/1'"))
            ' ButtonCopy opens the order links window, and its add button opens the link form.
            Dim Html = Passo(L, Passo(L, Scheda(L, K), "ButtonCopy", "azione=gestionelegamiordine"), "ButtonAdd", "azione=inseriscilegameordine")
            Dim Post = Clic(Html, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaOrdine_Hidden", Ko}})
            Html = Invia(L, Post)
            Assert.True(CStr(Sql("SELECT CHIAVIORDINE FROM dt_fatven_head WHERE CHIAVE=?", K)) = Ko, Post & vbLf & Html & Log())
            ' The window reloaded by the reply's script lists the order by its number.
            Html = Passo(L, Html, "script", "azione=gestionelegamiordine")
            Assert.Contains("ORW/1", Html)
            ' Closing the window reloads the card, whose header edit still saves.
            Html = Passo(L, Invia(L, Chiudi(Html)), "script", "azione=caricatabellatestata")
            Html = Passo(L, Html, "ButtonModify", "azione=modificatestata")
            ' The payment mode is changed to TSTWC, which the check then reads back.
            Html = Passo(L, Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaModalitaPagamento_Hidden", "TSTWC"}})
            Assert.True(CStr(Sql("SELECT MODALITAPAGAMENTO FROM dt_fatven_head WHERE CHIAVE=?", K)) = "TSTWC", Html & Log())
        Finally
            PulisciScheda()
        End Try
    End Sub

    ' The down payments window from the card (or the header tab) in Html, a down payment of Valore paid in cash added from its
    ' window; returns the down payments window it reloads.
    Private Shared Function Acconto(L As StrutturaLogin, Html As String, Valore As String) As String
        ' ButtonCoins opens the down payments window from whichever HTML is passed, the card or
        ' the header tab.
        Html = Passo(L, Passo(L, Html, "ButtonCoins", "azione=gestioneacconti"), "ButtonAdd", "azione=insertaccontoscad")
        ' Value, payment TSTWC and 20 March 2024, stored as 20240320.
        Dim Post = Clic(Html, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_TextValore", Valore}, {"_RicercaTipoPagamento_Hidden", "TSTWC"}, {"_SelDataAcconto_Anno", "2024"}, {"_SelDataAcconto_Mese", "3"}, {"_SelDataAcconto_Giorno", "20"}})
        Html = Invia(L, Post)
        ' The reply must carry the script that reloads the window, and the HTML returned is that
        ' reloaded window.
        Assert.True(Html.Contains("azione=gestioneacconti"), Post & vbLf & Html & Log())
        Return Passo(L, Html, "script", "azione=gestioneacconti")
    End Function

    <Fact>
    Public Sub DownPaymentsWindowAddsDownPaymentsBeforeAndAfterItCloses()
        Try
            Dim L = Prepara(), K = Fattura(L, "0053")
            NotaCredito(K)
            ' This right holds the value TRW, not true.
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'VOCESPESAACCONTO', 'TRW')")
            Dim Html = Acconto(L, Scheda(L, K), "5")
            ' Closed, it reloads the card, from whose header tab a second one is added.
            Acconto(L, Passo(L, Invia(L, Chiudi(Html)), "script", "azione=caricatabellatestata"), "7")
            ' Both down payments appear in key order, each as value with two decimals, date and
            ' payment: 5 gives 5.00/20240320/TSTWC and 7 gives 7.00/20240320/TSTWC.
            Assert.Equal("5.00/20240320/TSTWC,7.00/20240320/TSTWC", CStr(Sql("SELECT GROUP_CONCAT(CONCAT(FORMAT(VALORE, 2), '/', DATA, '/', PAGAMENTO) ORDER BY CHIAVE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?", K)))
        Finally
            PulisciScheda()
        End Try
    End Sub

    <Fact>
    Public Sub SelfBillingSupplierWindowSavesTheSupplier()
        Try
            Dim L = Prepara(), K = Fattura(L, "0054")
            NotaCredito(K)
            ' Supplier FORW, which the window's search field takes.
            Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, DITTA) VALUES ('FORW', 'Fornitore Finestre', 'Fornitore Finestre', 'FORNITORE', '01')")
            Dim Html = Passo(L, Scheda(L, K), "ButtonUser", "azione=gestionefornautofatt")
            Dim Post = Clic(Html, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaFornitore_Hidden", "FORW"}})
            Html = Invia(L, Post)
            Assert.True(CStr(Sql("SELECT FORNITOREAUTOFATT FROM dt_fatven_head WHERE CHIAVE=?", K)) = "FORW", Post & vbLf & Html & Log())
            ' The card reloaded after the save still shows the invoice.
            Assert.Contains("Fatt. FTW/0054", Passo(L, Html, "script", "azione=caricatabella"))
        Finally
            PulisciScheda()
        End Try
    End Sub

    <Fact>
    Public Sub AccrualsWindowDeletesTheInvoicesAccruals()
        Try
            ' The accruals window is reached with both the Coge module RATEIRISCONTI and the
            ' function right GESTISCIRATEIRISCONTI, and PulisciScheda removes both.
            Sql("INSERT INTO pw_accessi_mod (AZIENDA, PROGRAMMA, GRUPPO, UTENTE, MODULO, ABILITATO) VALUES ('01', 'Coge', 'AMMINISTRAZIONE', '', 'RATEIRISCONTI', 'true')")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIRATEIRISCONTI', 'true')")
            Dim L = Prepara(), K = Fattura(L, "0055")
            ' One row of 12 EUR running from 1 January to 31 December 2024 on account CTW, linked
            ' to invoice K by KFATTURA.
            Sql("INSERT INTO dt_fatven_ratris (KFATTURA, TIPO, CONTO, DATAINICOMP, DATAFINECOMP, VALUTA, CAMBIO, IMPORTO, IMPORTOVA, DESCRIZIONE, ANALITICA, DITTA) VALUES (?, 1, 'CTW', 20240101, 20241231, 'EUR', 1, 12, 12, 'Risconto finestre', 'False', '01')", K)
            ' The window's delete asks first; its yes deletes them and reloads the card.
            Dim Html = Passo(L, Passo(L, Scheda(L, K), "ButtonCalendar", "azione=gestionerateorisconto"), "_ButtonDelete", "azione=eliminarateorisconto", Nothing, True)
            ' The question's Ok carries eliminarateorisconto again.
            Html = Passo(L, Html, "WindowQuestion_Ok", "eliminarateorisconto", Nothing, True)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_ratris WHERE KFATTURA=?", K)) = 0, Html & Log())
            Assert.Contains("Fatt. FTW/0055", Passo(L, Html, "script", "azione=caricatabella"))
        Finally
            PulisciScheda()
        End Try
    End Sub

    <Fact>
    Public Sub RefreshButtonTakesTheHeaderDataFromItsDeliveryNote()
        Try
            Dim L = Prepara(), K = Fattura(L, "0056")
            ' The delivery note now has 4 packages, and the refresh must copy that value to the
            ' invoice head.
            Sql("UPDATE dt_ddtven_head SET COLLI=4 WHERE NUMERODDT='DDTW/1'")
            Dim Html = Passo(L, Scheda(L, K), "ButtonRefresh", "azione=aggiornatestatafattura", Nothing, True)
            ' Only after the question's Ok does the head take the value.
            Html = Passo(L, Html, "WindowQuestion_Ok", "aggiornatestatafattura", Nothing, True)
            Assert.True(CDec(Sql("SELECT COLLI FROM dt_fatven_head WHERE CHIAVE=?", K)) = 4, Html & Log())
            Assert.Contains("Fatt. FTW/0056", Passo(L, Html, "script", "azione=caricatabella"))
        Finally
            PulisciScheda()
        End Try
    End Sub

    <Fact>
    Public Sub AttachmentsSearchListsTheAttachmentsOfTheTypedDescription()
        Try
            Dim L = Prepara(), K = Fattura(L, "0057")
            ' An archived PDF described as Contratto finestre, linked below to invoice K by its
            ' archive code.
            Sql("INSERT INTO dt_arch (TIPO, NUMERO, DATA, DATAORASALVATAGGIO, TIPOPERCORSO, PERCORSO, UTENTEPROPRIETARIO, MIME, DESCRIZIONE, DITTA) VALUES ('GEN', 'DOCW-7', 20240310, NOW(), 'RELATIVO', 'docw7.pdf', 'pwnet', 'application/pdf', 'Contratto finestre', '01')")
            ' MAX(CODICE) fetches the code the archive row just received.
            Sql("INSERT INTO dt_fatven_all (CHIAVEFATTURA, CODICEDOCUMENTO, DESCRIZIONE, DITTA) VALUES (?, ?, 'Contratto finestre', '01')", K, CInt(Sql("SELECT MAX(CODICE) FROM dt_arch WHERE NUMERO='DOCW-7'")))
            ' The card's attachments tab, shown where the company enables it, as its tab bar loads it.
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'VISUALIZZATAB_ALLEGATI', 'true')")
            ' Clicks the tab, then runs the script in its reply, which loads the card.
            Dim Html = Passo(L, Passo(L, Scheda(L, K), "TabBarTab", "tab=allegati"), "script", "azione=caricatabella&")
            ' The next script loads the attachments table.
            Html = Passo(L, Html, "script", "azione=caricatabellaallegati")
            ' The lowercase search contratto must find Contratto finestre, so the search does not
            ' depend on case.
            Assert.Contains("DOCW-7", Passo(L, Html, "_ButtonCerca", "azione=caricatabellaallegati", New Dictionary(Of String, String) From {{"_TextDescrizioneDoc", "contratto"}}))
            ' A description that no attachment has finds nothing.
            Assert.DoesNotContain("DOCW-7", Passo(L, Html, "_ButtonCerca", "azione=caricatabellaallegati", New Dictionary(Of String, String) From {{"_TextDescrizioneDoc", "listino"}}))
        Finally
            PulisciScheda()
        End Try
    End Sub
End Class
