' 001 invoices as a user reaches them: the card's edit mode, the preview buttons, the header window, pro-forma row edit, mass invoicing,
' staged order rows, the creation time, the pro-forma rows export.
Public Class FattureSchermiTests
    ''' <summary>
    ''' Prefix of the query string that every screen call gets: callers append the page number and
    ''' the action, so App &amp; "3&amp;azione=modificatestata" asks page 3 of
    ''' GestioneFattureVendita for that action.
    ''' </summary>
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' Removes everything the tests create for customer CLTSTU and for the U-marked codes. It runs
    ''' at the start of Prepara and in every test's Finally, so a run that failed halfway leaves
    ''' nothing for the next inserts to collide with.
    ''' </summary>
    Private Shared Sub Pulisci()
        ' Rows go before their heads because the rows are found through a join on the head, which
        ' would find nothing once the head is gone. dt_fatven_tran holds the staged rows that
        ' Fattura leaves behind.
        Sql("DELETE r FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTU'") : Sql("DELETE FROM dt_fatven_head WHERE INTESTATARIO='CLTSTU'") : Sql("DELETE FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTU'")
        Sql("DELETE r FROM dt_fatpro_rows r JOIN dt_fatpro_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTU'") : Sql("DELETE FROM dt_fatpro_head WHERE INTESTATARIO='CLTSTU'")
        Sql("DELETE FROM dt_ddtven_rows WHERE NUMERODDT='DDTU/1'") : Sql("DELETE FROM dt_ddtven_head WHERE NUMERODDT='DDTU/1'") : Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORDU/1'") : Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE='ORDU/1'")
        Sql("DELETE FROM an_enti WHERE CODICE='CLTSTU'") : Sql("DELETE FROM an_enti_indi WHERE ELEMENTO='CLTSTU'") : Sql("DELETE FROM an_causaliven WHERE CODICE='FU'") : Sql("DELETE FROM an_causalicont WHERE CODICE='FU'") : Sql("DELETE FROM pw_causcont WHERE CODCAUSALE='FU'") : Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE='FU'")
        Sql("DELETE FROM an_prod WHERE CODICE='ART-DU1'") : Sql("DELETE FROM an_nazioni WHERE CODICE='976'") : Sql("DELETE FROM an_assogiva WHERE CODICE='U22'") : Sql("DELETE FROM pw_confcodici WHERE CODICE IN ('NFU','NPU','NRU')") : Sql("DELETE FROM pw_contatori WHERE CODICE IN ('CNTFTU','CNTPFU','CNTPRU')") : Sql("DELETE FROM an_modpag WHERE CODICE='TSTUB'") : Sql("DELETE FROM an_magazzini WHERE CODICE='MAGU1'")
        ' Removes the access rights that Proforma and CardsInEditModeOfferRowEdit grant, so that
        ' no later test runs with them.
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE','GESTISCIFATTUREPROFORMA')")
    End Sub

    ' The sales setup an invoice needs (causale, numbering, VAT, nation, payment mode, customer with an address) and a delivery note row of 3 x 10; returns the row's key.
    Private Shared Function Prepara() As Integer
        ' Cleans first, so that MAX(CHIAVE) lookups on DDTU/1 below and in the tests find only the
        ' rows inserted here.
        Pulisci()
        Sql("INSERT INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, TIPODOCTRASM, DITTA) VALUES ('FU', 'Fattura schermi', 'V', 'FU', 'TD01', '01')")
        Sql("INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) VALUES ('FU', 'VU', 'Vendite schermi', '1', '01')")
        ' Causale FU points its invoice, pro-forma and pre-invoice numbering at the codes NFU, NPU
        ' and NRU, which are defined in the next statement.
        Sql("INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, FATPRO, PREFAT, DITTA) VALUES (0, 'FU', '', 'NFU', 'NPU', 'NRU', '01')")
        ' Each numbering code is built from its parts in ORDINE order. NFU is the fixed 'FTU-'
        ' followed by the 4-long counter CNTFTU. That makes numbers such as FTU-0101, whose last
        ' four characters are typed into the confirmation window's _concod2.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'DOC', 'NFU', 1, 'Fatture schermi', 'V', 4, 'FTU-', ''), ('01', 'DOC', 'NFU', 2, 'Fatture schermi', 'NY', 4, 'CNTFTU', ''), ('01', 'DOC', 'NPU', 1, 'Proforma schermi', 'V', 4, 'PFU-', ''), ('01', 'DOC', 'NPU', 2, 'Proforma schermi', 'NY', 4, 'CNTPFU', ''), ('01', 'DOC', 'NRU', 1, 'Prefatture schermi', 'NY', 4, 'CNTPRU', '')")
        Sql("INSERT INTO pw_caustpdoc (CICLO, CODCAUSALE, FATVEN, FATPRO, DITTA) VALUES (0, 'FU', 'FTU', 'PFU', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-DU1', 'Vite schermi', 'PZ', '01', NOW())") : Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, DITTA) VALUES ('MAGU1', 'Magazzino schermi', '01')")
        Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('U22', 'Iva 22 schermi', 22, '', '', '01')")
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, CODTRASM, DITTA) VALUES ('TSTUB', 'Bonifico schermi', 'MP05', '01')")
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, CODICEVALUTA, CODICELINGUA, ISO3166, PREFISSONAZIONE2, UE, PWDATA) VALUES ('976', 'Italia schermi', 'EUR', 'IT', 'IT', 'IT', 1, NOW())")
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, PARTITAIVA, DITTA) VALUES ('CLTSTU', 'Cliente Schermi Srl', 'Cliente Schermi Srl', 'CLIENTE', 'CLTSTU', 976, '01234567897', '01')")
        Sql("INSERT INTO an_enti_indi (CODICE, ELEMENTO, DESCRIZIONE, INDIRIZZO, CIVICO, CAP, LOCALITA, PROVINCIA, NAZIONE, PREDEFINITO, NOTA, DITTA) VALUES ('1', 'CLTSTU', 'Sede', 'Via Schermi', '9', '10100', 'Torino', 'TO', '976', 'S', '', '01')")
        ' AVANZAMENTOFATTURAZIONE 'N' on the head and on the row leaves the note open to
        ' invoicing. StagedOrderRowsBecomeAnInvoice sets both to 'C' to take it out.
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, MODALITAPAGAMENTO, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('DDTU/1', 20240310, 2024, 'CLTSTU', 'CLTSTU', 'FU', 'EUR', 'TSTUB', 'N', '01')")
        Dim Kd = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTU/1'"))
        ' A single row of 3 x 10, so any invoice made from it totals 30, which is the sum
        ' MassInvoicingMakesTheInvoice checks.
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, MAGAZZINO, AVANZAMENTOFATTURAZIONE, TIPORIGA, DITTA) VALUES (?, 'DDTU/1', 20240310, 'ART-DU1', 'Vite schermi', 'PZ', 'PZ', 3, 3, 10, 10, 1, 'EUR', 'FU', 'U22', 'CLTSTU', 'CLTSTU', 'MAGU1', 'N', 1, '01')", Kd)
        ' Callers pass this key as chiavirigheddt when they stage the row in Fattura.
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_rows WHERE CHIAVEDDT=?", Kd))
    End Function

    ''' <summary>
    ''' The login of Login with the company's nation and VAT set to the '976' nation and the 'U22'
    ''' VAT code that Prepara inserts.
    ''' </summary>
    Private Shared Function LoginU() As StrutturaLogin
        Dim L = Login() : L.NazioneAzienda = "976" : L.IVAAzienda = "U22"
        Return L
    End Function

    ' Staged rows (page 3 inseriscirigheintransito) turned into invoice Numero (FTU- and the counter typed in) by the staging window's
    ' Conferma; returns its key.
    Private Shared Function Fattura(L As StrutturaLogin, Righe As String, Numero As String) As Integer
        ' Stages the rows named by Righe (for example chiavirigheddt=<key> or
        ' chiavirigheordine=<key>) for customer CLTSTU, causale FU and EUR. The next call opens
        ' the window that turns the staged rows into an invoice.
        Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTU&cliefatt=CLTSTU&causale=FU&valuta=EUR&" & Righe, L)
        Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&intestatario=CLTSTU&cliefatt=CLTSTU&causale=FU&valuta=EUR", L)
        ' Numero.Substring(4) drops the 4-character prefix, so "FTU-0105" types "0105" into
        ' _concod2, the counter part of the number. This only works for numbers with a 4-character
        ' prefix.
        Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", Numero.Substring(4)}}), L)
        ' MAX gives NULL when no invoice got this number, and the method then returns 0.
        ' StagedOrderRowsBecomeAnInvoice asserts Kf > 0 for that reason.
        Dim K = Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA=?", Numero)
        Return If(IsDBNull(K), 0, CInt(K))
    End Function

    ' A pro-forma made through its header window, with one product row of 2 x 5 from its card in edit mode (the user's right
    ' to manage pro-formas given; both past the blocks' confirmation); returns its key.
    Private Shared Function Proforma(L As StrutturaLogin, Numero As String, Data As Integer) As Integer
        ' Creates the header in one request: confermato=true is already on the query, so no
        ' confirmation window is stepped through.
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=creafatturaproforma&confermato=true&intestatario=CLTSTU&numerofattura=" & Numero & "&datafattura=" & Data & "&causale=FU&valuta=EUR&cambio=1&modalitapagamento=TSTUB&datadecorrenza=0", L)
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_head WHERE NUMEROFATTURA=? AND INTESTATARIO='CLTSTU'", Numero))
        ' Grants the right to manage pro-formas after the header exists and before the row is
        ' added. Pulisci removes it again.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        ' Adds one product row of 2 x 5 on VAT U22 through the pro-forma card helpers. The
        ' assertion below requires exactly one row on the pro-forma.
        Dim Html = ProformaSchedaModificaTests.RigaProdotto(L, K, "ART-DU1", "2", "5", "U22")
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=?", K)) = 1, Html & Log())
        Return K
    End Function

    <Fact>
    Public Sub CardsInEditModeOfferRowEdit()
        Try
            ' Prepara runs while Fattura's argument is being built, so the setup exists before the
            ' staging. The delivery note's row key becomes the staged row.
            Dim L = LoginU(), K = Fattura(L, "chiavirigheddt=" & Prepara(), "FTU-0101"), Kp = Proforma(L, "PFU-0101", 20240316)
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
            ' Switching the card to edit mode must come first: the assertion below expects
            ' modificariga actions in the rows table only after this switch.
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K, L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K, L)
            ' Accepts the action link with an HTML-encoded ampersand or with a plain one.
            Assert.True(Html.Contains("azione=modificariga&amp;tiporiga") OrElse Html.Contains("azione=modificariga&tiporiga"), Html & Log())
            ' The pro-forma card in edit mode: its amount-only row window offers Conferma.
            Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=passamodalitamodifica&chiavefattura=" & Kp, L)
            ' tiporiga=2 opens the window for a row of amount only.
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&tiporiga=2&chiavefattura=" & Kp, L)
            Assert.True(Html.Contains("ButtonConferma"), Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub PreviewButtonsWriteXmlAndPdf()
        Try
            Dim L = LoginU()
            Dim K = Fattura(L, "chiavirigheddt=" & Prepara(), "FTU-0102")
            ' Gives the customer an e-invoicing destination code and a block row, both under key
            ' 97011, which the Finally deletes.
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, PAPR, CODDESTFATEL, NOTE, DITTA) VALUES (97011, 'CLIENTE', 'CLTSTU', 0, 'ABC1234', '', '01')") : Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97011, 'CLIENTE', 'CLTSTU', '', '', '', '01')")
            ' Starting one second back allows for the file timestamp's precision. The preview is
            ' taken to be the newest .xml file under Host.Root written since then.
            Dim Inizio = Now.AddSeconds(-1)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=anteprimaxml&chiavefattura=" & K, L)
            Dim F = Directory.GetFiles(Host.Root, "*.xml", SearchOption.AllDirectories).Select(Function(x) New FileInfo(x)).Where(Function(x) x.LastWriteTime >= Inizio).OrderBy(Function(x) x.LastWriteTime).LastOrDefault
            ' The XML must carry the invoice number inside its Numero element.
            Assert.True(F IsNot Nothing AndAlso File.ReadAllText(F.FullName).Contains("<Numero>FTU-0102</Numero>"), Html & Log())
            ' The window is reset so that TestoPdf searches only from the PDF request onward.
            Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=anteprimapdf&chiavefattura=" & K, L)
            Assert.True(TestoPdf(Inizio).Contains("FTU-0102"), Html & Log())
        Finally
            Pulisci()
            Sql("DELETE FROM an_enti_pfin WHERE CODICE=97011") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97011")
        End Try
    End Sub

    <Fact>
    Public Sub HeaderEditWindowOpens()
        Try
            Dim L = LoginU(), K = Fattura(L, "chiavirigheddt=" & Prepara(), "FTU-0103")
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=modificatestata&chiavefattura=" & K, L)
            ' The header window must show the invoice number and the street of the address that
            ' Prepara inserts for the customer.
            Assert.True(Html.Contains("FTU-0103") AndAlso Html.Contains("Via Schermi"), Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub ProformaRowEditKeepsDecimals()
        Try
            Dim L = LoginU() : Prepara()
            ' Kr is the one row that Proforma adds, priced at 5.
            Dim K = Proforma(L, "PFU-0201", 20240316), Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=?", K))
            ' The row's edit button in the card's rows (edit mode), then its window's Conferma with the new price typed.
            Dim Finestra = ProformaSchedaModificaTests.Operazioni(L, Clic(ProformaSchedaModificaTests.Scheda(L, ProformaSchedaModificaTests.RigheInModifica(L, K)), {"azione=modificarigaproforma&", "chiaveriga=" & Kr & "&"}))
            ' The window's HTML is joined with the confirmation's response so that both show if
            ' the assertion fails.
            Dim Html = Finestra & ProformaSchedaModificaTests.Operazioni(L, Clic(Finestra, {"azione=modificarigaproforma&", "confermato=true"}, New Dictionary(Of String, String) From {{"TextModificaPrezzo", "3.10"}}))
            ' Typed as "3.10", the price must be stored as exactly 3.1.
            Assert.True(CDec(Sql("SELECT PREZZO FROM dt_fatpro_rows WHERE CHIAVE=?", Kr)) = 3.1D, Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    ' The quantity typed with a decimal comma, which the window also posts as the sales quantity: the row's sales quantity
    ' and its total follow it, as its quantity does.
    <Fact>
    Public Sub ProformaRowEditReadsACommaQuantity()
        Try
            Dim L = LoginU() : Prepara()
            Dim K = Proforma(L, "PFU-0202", 20240316), Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=?", K))
            Dim Finestra = ProformaSchedaModificaTests.Operazioni(L, Clic(ProformaSchedaModificaTests.Scheda(L, ProformaSchedaModificaTests.RigheInModifica(L, K)), {"azione=modificarigaproforma&", "chiaveriga=" & Kr & "&"}))
            Dim Html = Finestra & ProformaSchedaModificaTests.Operazioni(L, Clic(Finestra, {"azione=modificarigaproforma&", "confermato=true"}, New Dictionary(Of String, String) From {{"TextModificaQuantita", "2,5"}}))
            ' "2,5" has to be read as 2.5 for the quantity and for the sales quantity. The total
            ' then follows: 2.5 x 5 = 12.50.
            Assert.Equal("2.50 2.50 12.50", CStr(Sql("SELECT CONCAT(FORMAT(QUANTITA, 2), ' ', FORMAT(QTAVEN, 2), ' ', FORMAT(VATOT, 2)) FROM dt_fatpro_rows WHERE CHIAVE=?", Kr)))
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub MassInvoicingMakesTheInvoice()
        Try
            Dim L = LoginU() : Prepara()
            ' The date range 20240301 to 20240331 takes in the delivery note dated 20240310.
            Dim Q = App & "3&azione=fatturazionedimassa&datada=20240301&dataa=20240331&cliefatt=CLTSTU"
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q & "&confermato=windowelenco", L)
            ' The list window's create button posts its combination with confermato=windowdati (the header window), whose Conferma posts confermato=true.
            Dim C = Regex.Match(Html, "combinazione=(CLTSTU[^&'\\]*)")
            Assert.True(C.Success, Html & Log())
            Q &= "&combinazione=" & C.Groups(1).Value & "&tipoconferma=singola"
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q & "&confermato=windowdati", L)
            Assert.True(Html.Contains("Via Schermi"), Html & Log())
            ' "0104" fills the counter part, which gives the number FTU-0104.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", "0104"}}), L)
            Dim Kf = Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE INTESTATARIO='CLTSTU'")
            Assert.True(Not IsDBNull(Kf), Html & Log())
            ' GROUP_CONCAT returning only FTU-0104 shows that mass invoicing made a single invoice
            ' for the customer.
            Assert.Equal("FTU-0104", CStr(Sql("SELECT GROUP_CONCAT(NUMEROFATTURA) FROM dt_fatven_head WHERE INTESTATARIO='CLTSTU'")))
            ' The delivery note's row gives 3 x 10 = 30.
            Assert.Equal(30D, CDec(Sql("SELECT SUM(QUANTITA * PREZZO) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", Kf)))
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub StagedOrderRowsBecomeAnInvoice()
        Try
            Dim L = LoginU() : Prepara()
            ' The delivery note is invoiced already, so page 2 can list the customer only from its order.
            Sql("UPDATE dt_ddtven_rows SET AVANZAMENTOFATTURAZIONE='C' WHERE NUMERODDT='DDTU/1'") : Sql("UPDATE dt_ddtven_head SET AVANZAMENTOFATTURAZIONE='C' WHERE NUMERODDT='DDTU/1'")
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, DITTA) VALUES ('ORDU/1', 20240301, 'CLTSTU', 'CLTSTU', 'FU', 'TSTUB', 'EUR', '01')")
            Dim Ko = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORDU/1'"))
            ' An open row of 4 x 10, not settled (SALDATO 'false') and with no quantity delivered
            ' yet (QUANTITABOLLETTAZIONE 0).
            Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, TIPORIGA, QUANTITABOLLETTAZIONE, SALDATO, DITTA) VALUES (?, 'ORDU/1', 20240301, 'ART-DU1', 'Vite ordine', 'PZ', 'PZ', 4, 4, 10, 10, 1, 'EUR', 'FU', 'U22', 'CLTSTU', 'CLTSTU', 1, 0, 'false', '01')", Ko)
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_rows WHERE CHIAVEORDINE=?", Ko))
            ' Page 2 must list the customer, which here can come only from the order.
            Dim Html = Schermo(New GestioneFattureVendita.IngressoAreaTransitoRigheFattura, App & "2&azione=showtable&findcliefatt=CLTSTU", L)
            Assert.True(Html.Contains("CLTSTU"), Html & Log())
            Dim Kf = Fattura(L, "chiavirigheordine=" & Kr, "FTU-0105")
            Assert.True(Kf > 0, Log())
            ' The CHIAVERIGAORDINE filter counts only invoice rows that come from the order row: 4
            ' x 10 = 40.
            Assert.Equal(40D, CDec(Sql("SELECT SUM(QUANTITA * PREZZO) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND CHIAVERIGAORDINE=?", Kf, Kr)))
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub CardShowsTheCreationTime()
        Try
            Dim L = LoginU(), K = Fattura(L, "chiavirigheddt=" & Prepara(), "FTU-0106")
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellatestata&chiavefattura=" & K, L)
            ' Matches today's date as dd/MM/yyyy followed by a hh:mm:ss time, so the card must
            ' show the creation moment and not just the date.
            Assert.Matches(Now.ToString("dd/MM/yyyy") & " \d\d:\d\d:\d\d", Html)
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub ProformaRowsExportMatchesTheListForTheDates()
        Try
            Dim L = LoginU() : Prepara()
            ' The two pro-formas are dated 16 and 20 March, both inside the filter range below.
            Proforma(L, "PFU-0301", 20240316) : Proforma(L, "PFU-0302", 20240320)
            ' The same filters go to the list (page 11) and to the export (page 10), so both must
            ' select the same rows.
            Dim Filtri = "&findcliefatt=CLTSTU&cercadatafatturada=20240310&cercadatafatturaa=20240325"
            Dim Lista = Schermo(New GestioneFattureVendita.RicercaRigheFatturaProforma, App & "11&azione=caricatabella" & Filtri, L)
            Assert.True(Lista.Contains("PFU-0301") AndAlso Lista.Contains("PFU-0302"), Lista & Log())
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=generaxlsrigheproforma&report=ricercarighe" & Filtri, L)
            ' Takes the first RigheProforma.xlsx found anywhere under Host.Root.
            Dim F = Directory.GetFiles(Host.Root, "RigheProforma.xlsx", SearchOption.AllDirectories).FirstOrDefault
            Assert.True(F IsNot Nothing, Html & Log())
            Using X As New OfficeOpenXml.ExcelPackage(New FileInfo(F))
                ' Enumerable.Range(2, 2) yields rows 2 and 3, so the two numbers are read from
                ' column A just below the first row.
                Dim S = X.Workbook.Worksheets("RigheProforma"), Numeri = Enumerable.Range(2, 2).Select(Function(r) S.Cells(r, 1).Text).ToList
                Assert.Contains("PFU-0301", Numeri) : Assert.Contains("PFU-0302", Numeri)
            End Using
        Finally
            Pulisci()
        End Try
    End Sub
End Class
