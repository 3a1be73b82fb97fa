' 001 invoice card's tabs and windows through their buttons (the onclick the screen renders, run by Jint): the attachments tab's edit and
' delete, the rows tab's order rows.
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

    <Fact>
    Public Sub RowsTabAddsAnOpenOrderRowToTheInvoice()
        Try
            Dim L = Prepara(), K = Fattura(L, "0062")
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('ORW/1', 20240301, 'CLTSTW', 'CLTSTW', 'FW', 'TSTWB', 'EUR', 'N', '01')")
            Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, SALDATO, TIPORIGA, MAGAZZINO, DITTA) VALUES (?, 'ORW/1', 20240301, 'ART-DW1', 'Vite ordine finestre', 'PZ', 'PZ', 2, 2, 10, 10, 1, 'EUR', 'FW', 'W22', 'false', 1, 'MAGW1', '01')", CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORW/1'")))
            ' The open order's row is offered below the invoice's rows; its add inserts it and reloads the card.
            Dim Html = Passo(L, SchedaTab(L, K, "righe"), "ButtonAdd", "azione=inseriscirighe")
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND DESCRIZIONEARTICOLO='Vite ordine finestre'", K)) = 1, Html & Log())
            Assert.Contains("ok_inseriscirighe", Html)
            Assert.Contains("Vite ordine finestre", Ricarica(L, Html, "righe"))
        Finally
            Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORW/1'")
            PulisciScheda()
        End Try
    End Sub
End Class
