' 001 invoice card's tabs and windows through their buttons (the onclick the screen renders, run by Jint): the attachments tab's edit and
' delete, the rows tab's order rows, a row's packaging window, the linked-documents tab, the accruals window's save and the rows'
' accounts window.
Partial Public Class FattureFinestreTests
    ' The card of K (in edit mode) on its tab Tab, as its tab bar loads it and the tab's table script fills it.
    Private Shared Function SchedaTab(L As StrutturaLogin, K As Integer, Tab As String) As String
        Return Passo(L, Passo(L, Passo(L, Scheda(L, K), "TabBarTab", "tab=" & Tab), "script", "azione=caricatabella&"), "script", "azione=caricatabella" & Tab)
    End Function

    ' The card that Html's script reloads, with the tab the reload names.
    Private Shared Function Ricarica(L As StrutturaLogin, Html As String, Tab As String) As String
        Return Passo(L, Passo(L, Html, "script", "azione=caricatabella&"), "script", "azione=caricatabella" & Tab)
    End Function

    <Fact>
    Public Sub AttachmentsTabEditsAndDeletesAnAttachment()
        Try
            Dim L = Prepara(), K = Fattura(L, "0061")
            Sql("INSERT INTO dt_arch (TIPO, NUMERO, DATA, DATAORASALVATAGGIO, TIPOPERCORSO, PERCORSO, UTENTEPROPRIETARIO, MIME, DESCRIZIONE, DITTA) VALUES ('GEN', 'DOCW-7', 20240310, NOW(), 'RELATIVO', 'docw7.pdf', 'pwnet', 'application/pdf', 'Contratto finestre', '01')")
            Dim Doc = CInt(Sql("SELECT MAX(CODICE) FROM dt_arch WHERE NUMERO='DOCW-7'"))
            Sql("INSERT INTO dt_fatven_all (CHIAVEFATTURA, CODICEDOCUMENTO, DESCRIZIONE, TIPODOCUMENTO, DITTA) VALUES (?, ?, 'Contratto finestre', 'GEN', '01')", K, Doc)
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'VISUALIZZATAB_ALLEGATI', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIALLEGATI', 'true')")
            Dim Html = SchedaTab(L, K, "allegati")
            ' The attachment's edit opens its window, whose Conferma saves the typed description and reloads the card.
            Dim Post = Browser.Clic(Passo(L, Html, "TextCell", "azione=modificaallegato"), "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_descrizione", "Contratto firmato"}})
            Dim Dopo = Invia(L, Post)
            Assert.True(CStr(Sql("SELECT DESCRIZIONE FROM dt_arch WHERE CODICE=?", Doc)) = "Contratto firmato", Post & vbLf & Dopo & Log())
            Assert.Contains("Contratto firmato", Ricarica(L, Dopo, "allegati"))
            ' Its delete removes it and reloads the card.
            Dopo = Passo(L, Html, "TextCell", "azione=eliminaallegato")
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_all WHERE CHIAVEFATTURA=?", K)) = 0, Dopo & Log())
            Assert.DoesNotContain("DOCW-7", Ricarica(L, Dopo, "allegati"))
        Finally
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIALLEGATI'")
            PulisciScheda()
        End Try
    End Sub

    ' An open order of the customer with a row of 2 x 10 of Vite ordine finestre, added to the invoice K from its rows tab, where it is
    ' offered below the invoice's rows; returns what its add sends back (the card's reload).
    Private Shared Function RigaDaOrdine(L As StrutturaLogin, K As Integer) As String
        Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('ORW/1', 20240301, 'CLTSTW', 'CLTSTW', 'FW', 'TSTWB', 'EUR', 'N', '01')")
        Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, SALDATO, TIPORIGA, MAGAZZINO, DITTA) VALUES (?, 'ORW/1', 20240301, 'ART-DW1', 'Vite ordine finestre', 'PZ', 'PZ', 2, 2, 10, 10, 1, 'EUR', 'FW', 'W22', 'false', 1, 'MAGW1', '01')", CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORW/1'")))
        Dim Html = Passo(L, SchedaTab(L, K, "righe"), "ButtonAdd", "azione=inseriscirighe")
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND DESCRIZIONEARTICOLO='Vite ordine finestre'", K)) = 1, Html & Log())
        Return Html
    End Function

    <Fact>
    Public Sub RowsTabAddsAnOpenOrderRowToTheInvoice()
        Try
            Dim L = Prepara(), K = Fattura(L, "0062")
            Dim Html = RigaDaOrdine(L, K)
            Assert.Contains("ok_inseriscirighe", Html)
            Assert.Contains("Vite ordine finestre", Ricarica(L, Html, "righe"))
        Finally
            Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORW/1'")
            PulisciScheda()
        End Try
    End Sub

    ' An open order's row of 2 x ART-DW1, a product of 0.5 KG each, offered on the rows tab shows its weight: 1 KG.
    <Fact>
    Public Sub RowsTabShowsAnOpenOrderRowsWeight()
        Try
            Dim L = Prepara(), K = Fattura(L, "0068")
            Sql("UPDATE an_prod SET PESO=0.5, UMPESO='KG' WHERE CODICE='ART-DW1'")
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('ORW/1', 20240301, 'CLTSTW', 'CLTSTW', 'FW', 'TSTWB', 'EUR', 'N', '01')")
            Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, SALDATO, TIPORIGA, MAGAZZINO, DITTA) VALUES (?, 'ORW/1', 20240301, 'ART-DW1', 'Vite ordine finestre', 'PZ', 'PZ', 2, 2, 10, 10, 1, 'EUR', 'FW', 'W22', 'false', 1, 'MAGW1', '01')", CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORW/1'")))
            Dim Html = SchedaTab(L, K, "righe")
            Assert.True(Html.Contains("Vite ordine finestre") AndAlso Regex.IsMatch(Html, ">1[.,]00 KG<"), Html & Log())
        Finally
            Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORW/1'")
            PulisciScheda()
        End Try
    End Sub

    <Fact>
    Public Sub PackagingWindowSavesAPackagingGroupOfTheRow()
        Try
            Dim L = Prepara(), K = Fattura(L, "0063")
            ' The packaging group the product is packed in (master data), managed where the company enables it.
            Sql("INSERT INTO an_imballi (CODICE, DESCRIZIONE, CAPACITA, DITTA) VALUES ('GIW', 'Scatola finestre', 10, '01')")
            Sql("INSERT INTO an_prod_imb (CHIAVE, CODICEPRODOTTO, GRUPPOIMBALLO, MODALITAUTILIZZO, NOTA, DITTA) VALUES (9031, 'ART-DW1', 'GIW', '0', '', '01')")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIIMBALLI', 'true')")
            ' The row taken from the order manages its packaging: the window's new group opens the group window, whose Conferma saves it.
            Dim Html = Passo(L, Ricarica(L, RigaDaOrdine(L, K), "righe"), "TextCell", "azione=gestisciimballi")
            Dim Post = Browser.Clic(Passo(L, Html, "ButtonAdd", "azione=inseriscigruppoimballi"), "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaGruppoImballi_Hidden", "GIW"}, {"_TextQuantitaAssegnata", "2"}})
            Dim Dopo = Invia(L, Post)
            Dim Kr = CInt(Sql("SELECT CHIAVE FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND DESCRIZIONEARTICOLO='Vite ordine finestre'", K))
            Assert.True(CStr(Sql("SELECT CONCAT(CODICEGRUPPOIMBALLI, '/', FORMAT(QUANTITAASSEGNATA, 0), '/', FORMAT(QUANTITAIMBALLI, 0)) FROM dt_fatven_rows_imb WHERE CHIAVERIGAFATTURA=?", Kr)) = "GIW/2/1", Post & vbLf & Dopo & Log())
            ' The window it reloads lists the group, whose delete removes it, and closes back to the card.
            Html = Passo(L, Dopo, "script", "azione=gestisciimballi")
            Assert.Contains("GIW - Scatola finestre", Html)
            Assert.Contains("azione=chiudigestisciimballi", Chiudi(Html))
            Html = Passo(L, Passo(L, Html, "ButtonDelete", "azione=eliminagruppoimballi"), "script", "azione=gestisciimballi")
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows_imb WHERE CHIAVERIGAFATTURA=?", Kr)))
            Assert.DoesNotContain("GIW - Scatola finestre", Html)
        Finally
            Sql("DELETE i FROM dt_fatven_rows_imb i JOIN dt_fatven_head h ON h.CHIAVE=i.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTW'")
            Sql("DELETE FROM an_imballi WHERE CODICE='GIW'") : Sql("DELETE FROM an_prod_imb WHERE CHIAVE=9031")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIIMBALLI'")
            Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORW/1'")
            PulisciScheda()
        End Try
    End Sub
    ' What choosing the row of Codice in the search popup Popup of the field Campo of Html sends: its accept run on the page, the field
    ' then holding the row's code.
    Friend Shared Function Scegli(Html As String, Popup As String, Campo As String, Codice As String) As String
        Dim Accetta = HttpUtility.HtmlDecode(Regex.Match(Popup, "ButtonAccept"" OnClick=""([^""]*_" & Campo & "_Hidden&#39;\)\.value=&#39;" & Codice & "&#39;;[^""]*)""").Groups(1).Value)
        Return Browser.Clic(Html & "<a id=""Scelta"" onclick=""" & HttpUtility.HtmlAttributeEncode(Accetta) & """></a>", "Scelta", "", New Dictionary(Of String, String) From {{"_" & Campo & "_Hidden", Codice}})
    End Function

    <Fact>
    Public Sub LinkedDocumentsTabCalculatesAndAssociatesLinks()
        Try
            Dim L = Prepara(), K = Fattura(L, "0064")
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, DITTA) VALUES ('ORW/1', 20240301, 'CLTSTW', 'CLTSTW', 'FW', 'EUR', '01')")
            Dim Ko = CStr(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORW/1'")), Kd = CStr(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTW/1'"))
            Dim Html = SchedaTab(L, K, "documentilegati")
            ' Calcola links the invoice to the delivery note its rows come from and reloads the card, whose tab lists it.
            Dim Dopo = Passo(L, Html, "ButtonRefresh", "azione=calcolalegami")
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_legami WHERE PADRE=? AND TIPOPADRE='FATTURAVENDITA' AND FIGLIO=? AND TIPOFIGLIO='DDTVENDITA' AND MANUALE='false'", CStr(K), Kd)) = 1, Dopo & Log())
            Assert.Contains("DDTW/1", Ricarica(L, Dopo, "documentilegati"))
            ' Associa opens the link window: the order chosen by its type and then in its search's popup is linked by its Conferma.
            Dim Finestra = Passo(L, Passo(L, Html, "ButtonAdd", "azione=legadocumentomanuale"), "DropTipoDocumento", "azione=legadocumentomanuale", New Dictionary(Of String, String) From {{"_DropTipoDocumento", "ordinevendita"}})
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Browser.Clic(Finestra, "RicercaDocumento_ButtonSearch", "app=PopupRicerca"), L)
            Finestra = Invia(L, Scegli(Finestra, Popup, "RicercaDocumento", Ko))
            Dopo = Passo(L, Finestra, "ButtonConferma", "confermato=true")
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_legami WHERE PADRE=? AND TIPOPADRE='ORDINEVENDITA' AND FIGLIO=? AND TIPOFIGLIO='FATTURAVENDITA' AND MANUALE='true'", Ko, CStr(K))) = 1, Finestra & vbLf & Dopo & Log())
            Html = Ricarica(L, Dopo, "documentilegati")
            Assert.Contains("ORW/1", Html)
            ' The view-mode dropdown reloads the tab in the mode chosen.
            Html = Passo(L, Html, "DropModalita", "azione=caricatabelladocumentilegati")
            Assert.Contains("ORW/1", Html)
            Assert.Contains("azione=calcolalegami", Html)
        Finally
            Sql("DELETE l FROM dt_legami l JOIN dt_fatven_head h ON l.PADRE=h.CHIAVE OR l.FIGLIO=h.CHIAVE WHERE h.INTESTATARIO='CLTSTW'")
            PulisciScheda()
        End Try
    End Sub
    <Fact>
    Public Sub AccrualsWindowSavesTheTypedAccruals()
        Try
            Sql("INSERT INTO pw_accessi_mod (AZIENDA, PROGRAMMA, GRUPPO, UTENTE, MODULO, ABILITATO) VALUES ('01', 'Coge', 'AMMINISTRAZIONE', '', 'RATEIRISCONTI', 'true')")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIRATEIRISCONTI', 'true')")
            ' The account the product is booked on (master data: a chart-of-accounts row, of the costs section the accruals ask for, named as the product's sales account).
            Sql("INSERT INTO an_contige (CODICE, DESCRIZIONE, TIPOCONTO, SEZCONTO, DITTA) VALUES ('CTW', 'Conto finestre', 1, 0, '01')")
            Dim L = Prepara(), K = Fattura(L, "0065")
            Sql("UPDATE an_prod SET CONTOSTANDARDVENDITE='CTW' WHERE CODICE='ART-DW1'") : Sql("UPDATE an_causaliven SET MAGADEFAULT='MAGW1' WHERE CODICE='FW'")
            ' The card in edit mode: the rows tab's add opens the row window (on the causale's warehouse), where the product chosen in its
            ' search popup recalculates the row's accounts; its Conferma adds the product row booked on the product's account.
            Dim Finestra = Passo(L, SchedaTab(L, K, "righe"), "", "azione=inseriscirigalibera")
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Browser.Clic(Finestra, "RicercaProdotto_ButtonSearch", "app=PopupRicerca"), L)
            Finestra = Invia(L, Scegli(Finestra, Popup, "RicercaProdotto", "ART-DW1"))
            Dim Aggiunta = Passo(L, Finestra, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_TextModificaQuantita", "1"}, {"_TextModificaPrezzo", "20"}})
            Assert.True(CStr(Sql("SELECT GROUP_CONCAT(CONTOPRODOTTO) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND CONTOPRODOTTO<>''", K)) = "CTW", Finestra & vbLf & Aggiunta & Log())
            ' The card it reloads (on the rows tab), whose header tab offers the accruals window.
            Dim Html = Passo(L, Aggiunta, "script", "azione=caricatabella&")
            Html = Passo(L, Html & Passo(L, Html, "script", "azione=caricatabellarighe"), "TabBarTab", "tab=testata")
            Html = Passo(L, Ricarica(L, Html, "testata"), "ButtonCalendar", "azione=gestionerateorisconto")
            ' The account's row of the window, typed as a deferral of 12 from January to December, saved by its Conferma.
            Dim Post = Browser.Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_DropRateoRisconto_1", "1"}, {"_TextImporto_1", "12"}, {"_TextDesc_1", "Risconto finestre"},
                {"_SelDataCompIni_1_Anno", "2024"}, {"_SelDataCompIni_1_Mese", "1"}, {"_SelDataCompIni_1_Giorno", "1"}, {"_SelDataCompFine_1_Anno", "2024"}, {"_SelDataCompFine_1_Mese", "12"}, {"_SelDataCompFine_1_Giorno", "31"}})
            Dim Dopo = Invia(L, Post)
            Assert.True(Sql("SELECT GROUP_CONCAT(CONCAT(TIPO, '/', CONTO, '/', DATAINICOMP, '-', DATAFINECOMP, '/', FORMAT(IMPORTO, 2), '/', DESCRIZIONE)) FROM dt_fatven_ratris WHERE KFATTURA=?", K) & "" = "1/CTW/20240101-20241231/12.00/Risconto finestre", Html & vbLf & Post & vbLf & Dopo & Log())
            ' The card it reloads lists it in its header.
            Assert.Contains("CTW - Conto finestre", Ricarica(L, Dopo, "testata"))
        Finally
            Sql("DELETE FROM an_contige WHERE CODICE='CTW'")
            PulisciScheda()
        End Try
    End Sub

    ' The card's expense row (kind 2, Solo valore): the expense item chosen in the row window's search popup gives the row its sales account.
    <Fact>
    Public Sub ExpenseRowIsBookedOnItsExpenseItemsAccount()
        Try
            Dim L = Prepara(), K = Fattura(L, "0066")
            Sql("UPDATE an_vocidispesa SET CONTOSTANDARDVENDITE='CTWS' WHERE CODICE='TRW'")
            Dim Finestra = Passo(L, Passo(L, SchedaTab(L, K, "righe"), "", "azione=inseriscirigalibera"), "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "2"}})
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Browser.Clic(Finestra, "RicercaProdotto_ButtonSearch", "app=PopupRicerca"), L)
            Finestra = Invia(L, Scegli(Finestra, Popup, "RicercaProdotto", "TRW"))
            Dim Aggiunta = Passo(L, Finestra, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_TextModificaPrezzo", "15"}})
            Assert.True(CStr(Sql("SELECT CONCAT(TIPORIGA, '/', CONTOPRODOTTO, '/', FORMAT(VATOT, 2)) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND CODICEARTICOLO='TRW'", K)) = "2/CTWS/15.00", Finestra & vbLf & Aggiunta & Log())
        Finally
            PulisciScheda()
        End Try
    End Sub

    ' The rows' accounts window (standard account enabled): the header's account applied to every row by its bulk-edit button, then
    ' one row given its own account and its account list refreshed; Conferma saves the row's own account.
    <Fact>
    Public Sub AccountsWindowKeepsARowsOwnAccountAfterTheBulkApply()
        Try
            Dim L = Prepara(), K = Fattura(L, "0067")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'ABILITACONTOSTANDARD', 'true')")
            Sql("INSERT INTO an_contige (CODICE, DESCRIZIONE, TIPOCONTO, SEZCONTO, DITTA) VALUES ('CTW1', 'Conto finestre uno', 1, 0, '01'), ('CTW2', 'Conto finestre due', 1, 0, '01')")
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K))
            Dim Html = Invia(L, App & "3&azione=gestiscicontabilita&chiavefattura=" & K & "&container2=C2")
            Html = Passo(L, Html, "ButtonTableEdit", "applicamodconta=true", New Dictionary(Of String, String) From {{"_GestContoStandard_Hidden", "CTW1"}}, True)
            Assert.Contains("sitcontostd_" & Kr & "=CTW1&", Clic(Html, "ButtonConferma", "confermato=true"))
            Html = Passo(L, Html, "ButtonRefresh", "reftabconto_" & Kr & "=", New Dictionary(Of String, String) From {{"_GestContoStandard_" & Kr & "_Hidden", "CTW2"}}, True)
            Dim Post = Clic(Html, "ButtonConferma", "confermato=true")
            Dim Dopo = Invia(L, Post, True)
            Assert.True(CStr(Sql("SELECT CONTOPRODOTTO FROM dt_fatven_rows WHERE CHIAVE=?", Kr)) = "CTW2", Post & vbLf & Dopo & Log())
        Finally
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='ABILITACONTOSTANDARD'") : Sql("DELETE FROM an_contige WHERE CODICE IN ('CTW1', 'CTW2')")
            PulisciScheda()
        End Try
    End Sub
End Class
