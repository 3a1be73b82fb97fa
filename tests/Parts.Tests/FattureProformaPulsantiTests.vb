' 001 invoices and pro-formas through their screens' own buttons: the card's PDF preview and archive, its row windows and repricing,
' the staging area's row window, the new-invoice window, the pro-forma list's Excel export, header window and description row.
Public Class FattureProformaPulsantiTests
    ''' <summary>
    ''' Query prefix shared by the requests; each request appends its page number and action.
    ''' </summary>
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering FTA/, VAT, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        ' Uses reflection to find the private Shared method by name and calls it without an
        ' instance. Results come back as Object, so callers cast them. A name that is not found
        ' fails with NullReferenceException.
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' An invoice numbered with a slash (numbering FTA/): the card's PDF preview writes its PDF.
    <Fact>
    Public Sub InvoiceNumberedWithSlashPrintsItsPdf()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            ' The delivery-note row key from PreparaRigaDDT feeds FatturaDaTransito, which returns
            ' the key of invoice FTA/2901.
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2901", ""))
            ' Page 6 loads the card's table for K into container C2. The preview link is then
            ' taken from that page.
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            ' Set one second back so that a PDF written in the same second as the click still
            ' counts as new.
            Dim Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=anteprimapdf"}), L)
            ' The number with its slash must appear in the text of a PDF written since Inizio.
            Assert.True(TestoPdf(Inizio).Contains("FTA/2901"), Html & Log())
        Finally
            Altri("Pulisci")
        End Try
    End Sub

    ' A document type entered through the kernel's InserisciTipoDoc (the one the causale's pw_caustpdoc row names for invoices) files
    ' the invoice archived by the card's archive button.
    <Fact>
    Public Sub DocumentTypeEnteredFilesTheArchivedInvoice()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        ' The archive path is read from the company row of L.Azienda. CreateDirectory does nothing
        ' when the folder already exists.
        L.PWArchivioPath = CStr(Sql("SELECT PWARCHIVIOPATH FROM an_aziende WHERE CODICE=?", L.Azienda))
        Directory.CreateDirectory(L.PWArchivioPath)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2902", ""))
            ' Every information setting of the new type is passed as Opzionale.
            Dim O = PWKernel.FunzioniDocumentale.GestioneInformazioni.Opzionale
            Assert.True(New PWKernel.FunzioniDocumentale(L).InserisciTipoDoc("FTA", "Fatture altri lavori", "", False, False, "", False, "", False, "", False, "", "", "", "", O, O, O, O, O, O, O, "", PWKernel.FunzioniDocumentale.Pubblicazione.NonSpecificata), Log())
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            ' The returned page is discarded; only the switch to edit mode is needed before the
            ' card is loaded.
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            ' The archive link is taken from the page of the card just loaded.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=archiviapdf&"}), L)
            ' Exactly one archive row must refer to the invoice. RIFERIMENTO holds the key as
            ' text, and TIPO holds the new type FTA.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_arch WHERE TIPORIFERIMENTO='FATTURAVENDITA' AND RIFERIMENTO=? AND TIPO='FTA'", CStr(K))) = 1, Html & Log())
        Finally
            ' Filters are deleted before the archive rows they reference, and those before the
            ' document type.
            Sql("DELETE FROM dt_arch_filt WHERE CODICEDOCUMENTO IN (SELECT CODICE FROM dt_arch WHERE TIPO='FTA')") : Sql("DELETE FROM dt_arch WHERE TIPO='FTA'") : Sql("DELETE FROM an_tipidoc WHERE CODICE='FTA'")
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub

    ' The amount-only row window (kind 2): choosing an expense item recomputes the row's VAT from the item's sales VAT, not its purchase one.
    <Fact>
    Public Sub AmountRowTakesTheExpenseItemsSalesVat()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2903", ""))
            ' A10S is a 10% code used as the purchase VAT, different from the sales one, so the
            ' assertion can tell which was taken.
            Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('A10S', 'Iva 10 acquisti', 10, '', '', '01')")
            ' The item's purchase VAT is A10S and its sales VAT is A22; the row must end with A22.
            Sql("INSERT INTO an_vocidispesa (CODICE, DESCRIZIONE, ASSOGGETTAMENTOIVA, ASSOGGETTAMENTOIVAVENDITA, DITTA) VALUES ('SPTRASP', 'Trasporto', 'A10S', 'A22', '01')")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            ' Edit mode comes first; its page is not used.
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=inseriscirigalibera"}), L)
            ' Posts kind 2 through the drop-down as a change, so the window is drawn again as an
            ' amount-only row.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "2"}}), L)
            ' The VAT recompute request carries the chosen expense item in the product's hidden
            ' field. Q is kept for the failure message.
            Dim Q = Clic(Html, {"ricalcolaiva=true"}, New Dictionary(Of String, String) From {{"_RicercaProdotto_Hidden", "SPTRASP"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L)
            ' Accepts the id either before or after the value attribute, since their order in the
            ' tag is not fixed.
            Assert.True(Regex.IsMatch(Html, "id=""[^""]*_RicercaIva_Hidden""[^>]*value=""A22""|value=""A22""[^>]*id=""[^""]*_RicercaIva_Hidden"""), Q & vbLf & Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
            ' The expense item is deleted before the VAT code it names.
            Sql("DELETE FROM an_vocidispesa WHERE CODICE='SPTRASP'") : Sql("DELETE FROM an_assogiva WHERE CODICE='A10S'")
        End Try
    End Sub

    ' A description row added through the card's row window (kind 4) is shown on the card by its text alone.
    <Fact>
    Public Sub DescriptionRowShowsItsTextOnTheCard()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2904", ""))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            ' Kept as text because the rows table is loaded twice: once to open the window and
            ' once to check the result.
            Dim Righe = App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2"
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Schermo(New GestioneFattureVendita.SchedaFattura, Righe, L), {"azione=inseriscirigalibera"}), L)
            ' Kind 4 is chosen through the drop-down, as the window itself would post it.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "4"}}), L)
            ' The saved page is not used; the card is reloaded below to see the row.
            Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextProdotto", "Merce resa franco destino"}}), L)
            Html = Schermo(New GestioneFattureVendita.SchedaFattura, Righe, L)
            ' The > and < around the text require it to be the whole content of its element, not
            ' part of a longer label.
            Assert.True(Html.Contains(">Merce resa franco destino<"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub

    ' A staged row edited from the staging area's row window (its Conferma) keeps the cost centre chosen there.
    <Fact>
    Public Sub StagedRowKeepsItsCostCentre()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            ' No invoice is made here; the delivery-note row is only staged.
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            ' Stages delivery-note row Kr for customer CLTSTA, causale FA and currency EUR, with
            ' confermatomese=true in the request.
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & Kr, L)
            ' The staging area is opened for the same customer, causale and currency, so it lists
            ' the row just staged.
            Dim Html = Schermo(New GestioneFattureVendita.AreaTransitoRigheFattura, App & "4&azione=caricatabella&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=modificarigaintransito&"}), L, True)
            ' Only the cost centre is posted, with CC01 going straight into its hidden field. Q is
            ' kept for the failure message.
            Dim Q = Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_RicercaCentroDiCosto_Hidden", "CC01"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L, True)
            ' The row is read by customer, since this test stages only one row for CLTSTA.
            Assert.True(CStr(Sql("SELECT CENTRODICOSTO FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTA'")) = "CC01", Q & vbLf & Html & Log())
        Finally
            Altri("Pulisci")
        End Try
    End Sub

    ' The invoice card's row window: its cost item search lists the cost items entered.
    <Fact>
    Public Sub RowWindowListsTheCostItems()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2906", ""))
            ' Inserts the cost item the popup must list; the Finally deletes it again.
            Sql("INSERT INTO an_coan_vcost (CODICE, DESCRIZIONE, DITTA) VALUES ('VCMANUT', 'Manutenzioni impianti', '01')")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            ' The free-row window is opened from the rows table loaded in edit mode.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=inseriscirigalibera"}), L, True)
            ' The popup is requested through the search button of the cost-item field.
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "RicercaVoceDiCosto_ButtonSearch", "app=PopupRicerca"), L, True)
            Assert.True(Popup.Contains("VCMANUT") AndAlso Popup.Contains("Manutenzioni impianti"), Popup & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'") : Sql("DELETE FROM an_coan_vcost WHERE CODICE='VCMANUT'")
        End Try
    End Sub

    ' The card's "ricalcola prezzi listino" and its confirmation reprice a product row from the customer's price list.
    <Fact>
    Public Sub RepriceTakesTheCustomersListPrice()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2907", ""))
            ' Fixed key 97291 is used for both head and row. The price list belongs to customer
            ' CLTSTA, in EUR.
            Sql("INSERT INTO dt_listin_head (CHIAVE, CODICE, DESCRIZIONE, TIPOELEMENTO, CODICEELEMENTO, VALUTA, DITTA) VALUES (97291, 'LCLTSTA', 'Listino cliente', 'CLIENTE', 'CLTSTA', 'EUR', '01')")
            ' Valid from 20000101 to 29991231, so any invoice date falls inside it. Price 12
            ' differs from the delivery note's 10, so a row still at 10 shows that no repricing
            ' happened.
            Sql("INSERT INTO dt_listin_rows (CHIAVE, CHIAVELISTINO, PRODOTTO, VALIDITADA, VALIDITAA, UNITAMISURA, PREZZOUNITARIO, DITTA) VALUES (97291, 97291, 'ART-DA1', 20000101, 29991231, 'PZ', 12, '01')")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=ricalcolaprezzilistino&"}), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}), L, True)
            ' The invoice has one row, so the single value read is that row's price: 12 after
            ' repricing, 10 before.
            Assert.True(CDec(Sql("SELECT PREZZO FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K)) = 12D, Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
            ' Rows are deleted before the head they belong to.
            Sql("DELETE FROM dt_listin_rows WHERE CHIAVE=97291") : Sql("DELETE FROM dt_listin_head WHERE CHIAVE=97291")
        End Try
    End Sub

    ' The search page's "new invoice" window: choosing the customer proposes the customer's default sales causale, and its Conferma
    ' (currency chosen) opens the staging area of that customer and causale.
    <Fact>
    Public Sub NewInvoiceWindowProposesTheCustomersCausale()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            ' With LOCAEST 0 and no nation, the default causale for CLTSTA is FA.
            Sql("INSERT INTO pw_causven_def (LOCAEST, NAZIONE, CAUSALE, CLIENTE, DITTA) VALUES (0, '', 'FA', 'CLTSTA', '01')")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            ' The search page 5 in its normal mode, which holds the new-invoice link.
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&container1=C1&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=nuoverighefatturaintransito&"}), L, True)
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "RicercaIntestatario_ButtonSearch", "app=PopupRicerca"), L)
            ' Scegli fills the customer from the popup's CLTSTA row, and the window comes back
            ' with the causale proposed.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, FattureFinestreTests.Scegli(Html, Popup, "RicercaIntestatario", "CLTSTA"), L, True)
            ' EUR is posted as the currency. Q is checked before it is sent, to see that the
            ' proposed causale travels with the customer.
            Dim Q = Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaValuta_Hidden", "EUR"}})
            Assert.True(Q.Contains("intestatario=CLTSTA") AndAlso Q.Contains("causale=FA"), Q & vbLf & Html & Log())
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L, True)
            ' The answer sends the browser to page 4 with the customer passed through
            ' encodeURIComponent, which opens the staging area of CLTSTA.
            Assert.True(Html.Contains("page=4") AndAlso Html.Contains("encodeURIComponent('CLTSTA')"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'") : Sql("DELETE FROM pw_causven_def WHERE CLIENTE='CLTSTA'")
        End Try
    End Sub

    ' The pro-forma search page's Excel export lists the pro-formas found, in the layout the installation ships (testatefattprof).
    <Fact>
    Public Sub ProformaListIsExportedToExcel()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            ' The pro-forma's key is not needed here, only its number.
            Altri("NuovaProforma", L, "PFA-2908")
            ' The pro-forma search on page 8, whose page holds the export link.
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFattureProforma, App & "8&azione=showtable&container1=C1&container2=C2", L)
            Dim Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=generaxlstestateproforma&"}), L, True)
            ' Picks the newest .xlsx anywhere under Host.Root that was written since Inizio. If
            ' none is found, F stays Nothing and the next assertion fails.
            Dim F = Directory.GetFiles(Host.Root, "*.xlsx", SearchOption.AllDirectories).Select(Function(x) New FileInfo(x)).Where(Function(x) x.LastWriteTime >= Inizio).OrderByDescending(Function(x) x.LastWriteTime).FirstOrDefault
            Assert.True(F IsNot Nothing, Html & Log())
            Using X As New OfficeOpenXml.ExcelPackage(F)
                Dim S = X.Workbook.Worksheets(1)
                ' Range starts at 2 with count End.Row - 1, so it ends exactly at End.Row and
                ' skips header row 1. For example, End.Row 5 gives rows 2, 3, 4 and 5. The number
                ' must be the whole text of column 1.
                Assert.True(Enumerable.Range(2, S.Dimension.End.Row - 1).Any(Function(r) S.Cells(r, 1).Text = "PFA-2908"), Html)
            End Using
        Finally
            Altri("Pulisci")
        End Try
    End Sub

    ' The pro-forma header window (card in edit mode, header tab) shows the pro-forma's date, so its Conferma saves what was changed.
    <Fact>
    Public Sub ProformaHeaderWindowKeepsItsDate()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-2909"))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
            ' Edit mode comes first, with the pro-forma permission granted just above.
            Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabellatestata&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=modificatestataproforma&"}), L, True)
            ' Only the packages count is changed, to 4; every other field is what the window
            ' carried.
            Dim Q = Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextColli", "4"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Q, L, True)
            ' COLLI at 4 shows that the save happened. DATAFATTURA still at 20240316 shows that
            ' the date the window carried was saved back unchanged.
            Assert.True(CDec(Sql("SELECT COLLI FROM dt_fatpro_head WHERE CHIAVE=?", K)) = 4D AndAlso CInt(Sql("SELECT DATAFATTURA FROM dt_fatpro_head WHERE CHIAVE=?", K)) = 20240316, Q & vbLf & Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub

    ' The same on the pro-forma card: a description row added through its row window is shown by its text alone.
    <Fact>
    Public Sub ProformaDescriptionRowShowsItsTextOnTheCard()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-2910"))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
            ' FinestraRiga opens the pro-forma card's row window through the helpers of
            ' ProformaSchedaModificaTests.
            Dim Html = ProformaSchedaModificaTests.FinestraRiga(L, K)
            Html = ProformaSchedaModificaTests.Operazioni(L, Clic(Html, "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "4"}}))
            ProformaSchedaModificaTests.Operazioni(L, Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextProdotto", "Consegna in due colli"}}))
            ' The card is reloaded after the save, so the row is read back rather than taken from
            ' the window's answer.
            Html = ProformaSchedaModificaTests.Scheda(L, ProformaSchedaModificaTests.RigheInModifica(L, K))
            ' As on the invoice card, the > and < require the text to be the whole element
            ' content.
            Assert.True(Html.Contains(">Consegna in due colli<"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub
End Class
