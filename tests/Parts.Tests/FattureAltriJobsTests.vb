' 001 jobs beyond the invoice card: the staging area, a delivery note's invoice, pro-formas, the e-invoice XML, confirming pre-invoices.
Public Class FattureAltriJobsTests
    ''' <summary>
    ''' The page number follows this prefix, so "3&amp;azione=..." addresses page 3.
    ''' </summary>
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' Every delete targets fixed test codes. This runs at the start of PreparaRigaDDT and again in
    ''' each Finally, so data left by an aborted run is cleared before the next insert.
    ''' </summary>
    Private Shared Sub Pulisci()
        ' Rows are deleted through a join with their head, because only the head holds
        ' INTESTATARIO; deleting the heads first would leave those rows unreachable.
        Sql("DELETE r FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTA'") : Sql("DELETE FROM dt_fatven_head WHERE INTESTATARIO='CLTSTA'") : Sql("DELETE FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTA'") : Sql("DELETE r FROM dt_fatpro_rows r JOIN dt_fatpro_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTA'") : Sql("DELETE FROM dt_fatpro_head WHERE INTESTATARIO='CLTSTA'")
        Sql("DELETE FROM dt_ddtven_rows WHERE NUMERODDT='DDTA/1'") : Sql("DELETE FROM dt_ddtven_head WHERE NUMERODDT='DDTA/1'") : Sql("DELETE FROM an_enti WHERE CODICE='CLTSTA'") : Sql("DELETE FROM an_enti_indi WHERE ELEMENTO='CLTSTA'") : Sql("DELETE FROM an_causaliven WHERE CODICE='FA'") : Sql("DELETE FROM an_causalicont WHERE CODICE='FA'")
        Sql("DELETE FROM pw_causcont WHERE CODCAUSALE='FA'") : Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE='FA'") : Sql("DELETE FROM an_prod WHERE CODICE='ART-DA1'") : Sql("DELETE FROM an_assogiva WHERE CODICE='A22'") : Sql("DELETE FROM pw_confcodici WHERE CODICE IN ('NFA','NPA','NRA')") : Sql("DELETE FROM pw_contatori WHERE CODICE IN ('CNTFTA','CNTPFA','CNTPRA')") : Sql("DELETE FROM an_modpag WHERE CODICE='TSTAB'")
    End Sub

    ' The sales setup an invoice needs (causale, numbering, VAT, nation, payment mode, customer) and a delivery note row of 3 x 10; returns the row's key.
    Private Shared Function PreparaRigaDDT() As Integer
        ' Without this first clean-up, the inserts of the fixed codes below could collide with
        ' rows left by a failed run.
        Pulisci()
        Sql("INSERT INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, CAUSALEFISCALE, TIPODOCTRASM, DITTA) VALUES ('FA', 'Fattura altri lavori', 'V', 'FA', 'TD01', '01')")
        Sql("INSERT INTO an_causalicont (CODICE, CODREGIVA, DESCRIZIONE, TIPO, DITTA) VALUES ('FA', 'VA', 'Vendite altri lavori', '1', '01')")
        Sql("INSERT INTO pw_causcont (CICLO, CODCAUSALE, TIPOCAUSALE, FATVEN, FATPRO, PREFAT, DITTA) VALUES (0, 'FA', '', 'NFA', 'NPA', 'NRA', '01')")
        ' NFA builds invoice numbers from the literal "FTA/" and a 4-digit counter, so a typed
        ' counter of 0101 gives FTA/0101. NPA uses "PFA-" in the same way. NRA has only a counter,
        ' which is why the pre-invoice number is passed as a bare "0301".
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, CONDIZIONE) VALUES ('01', 'DOC', 'NFA', 1, 'Fatture altri lavori', 'V', 4, 'FTA/', ''), ('01', 'DOC', 'NFA', 2, 'Fatture altri lavori', 'NY', 4, 'CNTFTA', ''), ('01', 'DOC', 'NPA', 1, 'Proforma altri lavori', 'V', 4, 'PFA-', ''), ('01', 'DOC', 'NPA', 2, 'Proforma altri lavori', 'NY', 4, 'CNTPFA', ''), ('01', 'DOC', 'NRA', 1, 'Prefatture altri lavori', 'NY', 4, 'CNTPRA', '')")
        Sql("INSERT INTO pw_caustpdoc (CICLO, CODCAUSALE, FATVEN, FATPRO, DITTA) VALUES (0, 'FA', 'FTA', 'PFA', '01')")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-DA1', 'Vite transito', 'PZ', '01', NOW())")
        ' At 22%, the delivery note's net 30 carries VAT of 6.60, for a total of 36.60; the
        ' e-invoice test checks that total.
        Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('A22', 'Iva 22 altri', 22, '', '', '01')")
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, CODTRASM, DITTA) VALUES ('TSTAB', 'Bonifico altri', 'MP05', '01')")
        ' The PARTITAIVA value is the one the e-invoice test expects in IdCodice.
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, PARTITAIVA, DITTA) VALUES ('CLTSTA', 'Cliente Altri Srl', 'Cliente Altri Srl', 'CLIENTE', 'CLTSTA', 82, '01234567897', '01')")
        Sql("INSERT INTO an_enti_indi (CODICE, ELEMENTO, DESCRIZIONE, INDIRIZZO, CIVICO, CAP, LOCALITA, PROVINCIA, NAZIONE, PREDEFINITO, NOTA, DITTA) VALUES ('1', 'CLTSTA', 'Sede', 'Via Milano', '5', '10100', 'Torino', 'TO', '82', 'S', '', '01')")
        ' The note starts with AVANZAMENTOFATTURAZIONE 'N'; RowInvoicedBeyondItsQuantityIsComplete
        ' expects it to become 'C'.
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('DDTA/1', 20240310, 2024, 'CLTSTA', 'CLTSTA', 'FA', 'EUR', 'N', '01')")
        ' The key is assigned by the database, so it is read back with MAX.
        Dim Kd = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTA/1'"))
        ' Quantity 3 at price 10 gives the 30 that the invoice tests check.
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, AVANZAMENTOFATTURAZIONE, TIPORIGA, DITTA) VALUES (?, 'DDTA/1', 20240310, 'ART-DA1', 'Vite transito', 'PZ', 'PZ', 3, 3, 10, 10, 1, 'EUR', 'FA', 'A22', 'CLTSTA', 'CLTSTA', 'N', 1, '01')", Kd)
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_rows WHERE CHIAVEDDT=?", Kd))
    End Function

    ' A pro-forma made through its header window's OK; returns its key.
    Private Shared Function NuovaProforma(L As StrutturaLogin, Numero As String) As Integer
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=creafatturaproforma&confermato=true&intestatario=CLTSTA&numerofattura=" & Numero & "&datafattura=20240316&causale=FA&valuta=EUR&cambio=1&modalitapagamento=TSTAB&datadecorrenza=0", L)
        Dim K = Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_head WHERE NUMEROFATTURA=? AND INTESTATARIO='CLTSTA'", Numero)
        ' MAX returns NULL when the header window created no pro-forma; 0 is returned then, and
        ' callers assert a value above 0.
        Return If(IsDBNull(K), 0, CInt(K))
    End Function

    Private Shared Function LoginAltri() As StrutturaLogin
        ' The company VAT code is set to A22, the VAT record PreparaRigaDDT inserts.
        Dim L = Login() : L.IVAAzienda = "A22"
        Return L
    End Function

    ' Staged rows (page 3 inseriscirigheintransito from the delivery note row) turned into invoice Numero by the screen; returns its key.
    Private Shared Function FatturaDaTransito(L As StrutturaLogin, Kr As Integer, Numero As String, Optional Extra As String = "") As Integer
        ' The delivery note row is staged first; the transform that follows only has staged rows
        ' to invoice.
        Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & Kr, L)
        ' With confermato=true and every header field in the URL, the window's form is skipped.
        ' Extra is appended last, so it can add further flags, as the pre-invoice test does.
        Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&confermato=true&intestatario=CLTSTA&cliefatt=CLTSTA&rifcliesped=CLTSTA&causale=FA&valuta=EUR&numerofattura=" & Numero & "&datafattura=20240315&modalitapagamento=TSTAB&cambio=1&datadecorrenza=0" & Extra, L)
        Dim K = Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA=?", Numero)
        ' 0 means no invoice with that number was created.
        Return If(IsDBNull(K), 0, CInt(K))
    End Function

    <Fact>
    Public Sub StagedRowsBecomeAnInvoice()
        Try
            Dim L = LoginAltri(), Kr = PreparaRigaDDT()
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & Kr, L)
            ' After staging, there is exactly one open staged row, that is, one with an empty
            ' STATO.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTA' AND STATO=''")) = 1, Html & Log())
            ' Page 4 lists the staged rows; the product shows as code, dash and description.
            Html = Schermo(New GestioneFattureVendita.AreaTransitoRigheFattura, App & "4&azione=caricatabella&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR", L)
            Assert.True(Html.Contains("ART-DA1 - Vite transito"), Html & Log())
            ' The staging window's Conferma, with the number's counter typed in.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR", L)
            ' The counter 0101 typed into _concod2 becomes invoice number FTA/0101 through the NFA
            ' numbering.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", "0101"}, {"_RicercaModalitaPagamento_Hidden", "TSTAB"}}), L)
            Dim Kf = Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTA/0101'")
            Assert.True(Not IsDBNull(Kf), Html & Log())
            ' The invoice rows must total 3 x 10 = 30.
            Assert.Equal(30D, CDec(Sql("SELECT SUM(QUANTITA * PREZZO) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", Kf)))
            ' No open staged row may remain once it has been invoiced.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTA' AND STATO=''")))
        Finally
            Pulisci()
        End Try
    End Sub

    ' A staged row raised in its edit window above the delivery note row's 3 invoices the whole row: the row and the note are complete.
    <Fact>
    Public Sub RowInvoicedBeyondItsQuantityIsComplete()
        Try
            Dim L = LoginAltri(), Kr = PreparaRigaDDT()
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & Kr, L)
            Dim Html = Schermo(New GestioneFattureVendita.AreaTransitoRigheFattura, App & "4&azione=caricatabella&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=modificarigaintransito&"}), L, True)
            ' The staged quantity is raised to 5, above the 3 on the delivery note row.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextModificaQuantita", "5"}}), L, True)
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&confermato=true&intestatario=CLTSTA&cliefatt=CLTSTA&rifcliesped=CLTSTA&causale=FA&valuta=EUR&numerofattura=FTA/0103&datafattura=20240315&modalitapagamento=TSTAB&cambio=1&datadecorrenza=0", L)
            ' The delivery note row records the 5 as invoiced. Even though 5 is more than 3, the
            ' row and its head are then expected to read 'C'.
            Assert.True(CDec(Sql("SELECT QUANTITAFATTURAZIONE FROM dt_ddtven_rows WHERE CHIAVE=?", Kr)) = 5D, Html & Log())
            Assert.Equal("C", CStr(Sql("SELECT AVANZAMENTOFATTURAZIONE FROM dt_ddtven_rows WHERE CHIAVE=?", Kr)))
            Assert.Equal("C", CStr(Sql("SELECT AVANZAMENTOFATTURAZIONE FROM dt_ddtven_head WHERE NUMERODDT='DDTA/1'")))
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub EInvoiceXmlIsWritten()
        Try
            Dim L = LoginAltri()
            Dim K = FatturaDaTransito(L, PreparaRigaDDT(), "FTA/0102")
            ' The unit PZ must exist for the e-invoice to write UnitaMisura PZ.
            Sql("INSERT INTO an_unitmisura (CODICE, DESCRIZIONE, DITTA) VALUES ('PZ', 'Pezzi altri', '01')")
            ' The pfin row carries the recipient code CODDESTFATEL that the e-invoice uses; the
            ' blk row with the same code 97001 is removed in Finally.
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, PAPR, CODDESTFATEL, NOTE, DITTA) VALUES (97001, 'CLIENTE', 'CLTSTA', 0, 'ABC1234', '', '01')") : Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97001, 'CLIENTE', 'CLTSTA', '', '', '', '01')")
            ' The start time is taken one second early, so a file written within the same second
            ' still passes the LastWriteTime filter.
            Dim Inizio = Now.AddSeconds(-1)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=anteprimaxml&confermato3=true&chiavefattura=" & K, L)
            ' The newest XML file written under Host.Root since the start time is taken as the one
            ' this request produced.
            Dim F = Directory.GetFiles(Host.Root, "*.xml", SearchOption.AllDirectories).Select(Function(x) New FileInfo(x)).Where(Function(x) x.LastWriteTime >= Inizio).OrderBy(Function(x) x.LastWriteTime).LastOrDefault
            Assert.True(F IsNot Nothing AndAlso Html.Contains("mime=xml"), Html & Log())
            Dim Xml = File.ReadAllText(F.FullName)
            ' 36.60 is the net 30 plus 6.60 of VAT at 22%.
            Assert.True(Xml.Contains("<IdCodice>01234567897</IdCodice>") AndAlso Xml.Contains("<Descrizione>Vite transito</Descrizione>") AndAlso Xml.Contains("<ImportoTotaleDocumento>36.60</ImportoTotaleDocumento>") AndAlso Xml.Contains("<Numero>FTA/0102</Numero>"), Xml)
            Assert.True(Regex.IsMatch(Xml, "<Quantita>3(\.0+)?</Quantita>") AndAlso Xml.Contains("<UnitaMisura>PZ</UnitaMisura>"), Xml) ' the product row's quantity and unit
        Finally
            Pulisci()
            Sql("DELETE FROM an_enti_pfin WHERE CODICE=97001") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97001") : Sql("DELETE FROM an_unitmisura WHERE CODICE='PZ' AND DESCRIZIONE='Pezzi altri'")
        End Try
    End Sub

    <Fact>
    Public Sub DeliveryNoteInDollarsIsInvoicedAtTheRateTypedWithAComma()
        Try
            Dim L = LoginAltri(), Kr = PreparaRigaDDT()
            ' A stored USD rate of 1.2 is inserted, so the test can tell it apart from the 1,25
            ' typed in the window.
            Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, DITTA) VALUES ('MAGTD', 'Magazzino dollari', '01')") : Sql("INSERT INTO an_cambi (VALUTA, DATA, CAMBIO) VALUES ('USD', 20240101, 1.2)")
            ' Both the head and the row are switched to USD; the row's warehouse is set to MAGTD.
            Sql("UPDATE dt_ddtven_head SET VALUTA='USD' WHERE NUMERODDT='DDTA/1'") : Sql("UPDATE dt_ddtven_rows SET VALUTA='USD', MAGAZZINO='MAGTD' WHERE CHIAVE=?", Kr)
            Dim Kd = CInt(Sql("SELECT CHIAVEDDT FROM dt_ddtven_rows WHERE CHIAVE=?", Kr))
            ' The delivery note's invoice window, its rate typed as an Italian user writes it, and its Conferma.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=creafatturadaddt&chiaveddt=" & Kd & "&intestatario=CLTSTA&cliefatt=CLTSTA&rifcliesped=CLTSTA&causale=FA&valuta=USD", L)
            Dim Post = Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", "0103"}, {"_RicercaModalitaPagamento_Hidden", "TSTAB"}, {"_TextCambio", "1,25"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Post, L)
            ' A result of "1.25" shows that the comma was read as a decimal separator; read any
            ' other way, the value would differ.
            Assert.True(CStr(Sql("SELECT ROUND(CAMBIO, 2) FROM dt_fatven_head WHERE NUMEROFATTURA='FTA/0103'")) = "1.25", Post & vbLf & Html & Log())
        Finally
            Pulisci() : Sql("DELETE FROM an_cambi WHERE VALUTA='USD' AND DATA=20240101") : Sql("DELETE FROM an_magazzini WHERE CODICE='MAGTD'")
        End Try
    End Sub

    <Fact>
    Public Sub ProformaIsCreatedFromItsHeaderWindow()
        Try
            Dim L = LoginAltri() : PreparaRigaDDT()
            ' The delivery note row is not used here; PreparaRigaDDT only provides the causale,
            ' numbering, payment mode and customer.
            Assert.True(NuovaProforma(L, "PFA-0201") > 0, Log())
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub ProformaHeaderIsEditedAndShownOnItsCard()
        Try
            Dim L = LoginAltri() : PreparaRigaDDT()
            Dim K = NuovaProforma(L, "PFA-0202")
            ' The date changes from the 20240316 given at creation to 20240318, and TEMPICONSEGNA
            ' is set.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=modificatestataproforma&confermato=true&chiavefattura=" & K & "&intestatario=CLTSTA&numerofattura=PFA-0202&datafattura=20240318&causale=FA&valuta=EUR&cambio=1&modalitapagamento=TSTAB&datadecorrenza=0&tempiconsegna=Entro 10 giorni", L)
            Assert.True(CStr(Sql("SELECT TEMPICONSEGNA FROM dt_fatpro_head WHERE CHIAVE=?", K)) = "Entro 10 giorni", Html & Log())
            Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabellatestata&chiavefattura=" & K, L)
            ' The card must show the edited date in day/month/year form, so 20240318 appears as
            ' 18/03/2024.
            Assert.True(Html.Contains("PFA-0202") AndAlso Html.Contains("18/03/2024"), Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub ProformaIsFoundAndPrinted()
        Dim L = LoginAltri()
        Try
            PreparaRigaDDT()
            Dim K = NuovaProforma(L, "PFA-0203")
            ' The search on page 8 must find the number and link to the pro-forma's key.
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFattureProforma, App & "8&azione=showtable&findnumerofattura=PFA-0203", L)
            Assert.True(Html.Contains("PFA-0203") AndAlso Html.Contains("chiavefattura=" & K), Html & Log())
            ' The start time is taken one second early and then passed to TestoPdf with the print
            ' request.
            Dim Inizio = Now.AddSeconds(-1)
            Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=anteprimapdf&confermato=true&chiavefattura=" & K, L)
            Dim Testo = TestoPdf(Inizio)
            Assert.True(Testo.Contains("PFA-0203") AndAlso Testo.Contains("Cliente Altri Srl"), Testo & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    <Fact>
    Public Sub PreInvoiceIsConfirmed()
        Try
            Dim L = LoginAltri()
            ' The pre-invoice is created under the bare number 0301, with Extra setting
            ' prefattura=true.
            Dim K = FatturaDaTransito(L, PreparaRigaDDT(), "0301", "&prefattura=true&sezione=prefatture")
            Assert.True(K > 0 AndAlso CInt(Sql("SELECT PREFATTURA FROM dt_fatven_head WHERE CHIAVE=?", K)) = 1, Log())
            ' The pre-invoice's key is passed in listachiavifatt, together with a new date of
            ' 20240320.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=confermaprefatture&confermato=true&listachiavifatt=" & K & "&datanuovafattura=20240320", L)
            ' The same key must now carry an FTA/ number, the new date and PREFATTURA 0, which
            ' shows the record was converted in place.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_head WHERE CHIAVE=? AND DATAFATTURA=20240320 AND NUMEROFATTURA LIKE 'FTA/%' AND PREFATTURA=0", K)) = 1, Html & Log())
        Finally
            ' This clean-up removes the confirmed invoice along with the rest of the CLTSTA data.
            Pulisci()
        End Try
    End Sub
End Class
