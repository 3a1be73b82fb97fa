' Client jobs run with the site's scripts on a page whose elements keep what the scripts set on them: the date selector (020), the
' document block (010), the result window, the invoice list's print of the selected invoices, 006's job hours row and picking list preview.
Public Class ScriptClientElementiTests
    ' Script run in a page whose elements (made on first use) keep their values and styles; returns the engine to read them back.
    Private Shared Function Pagina(Script As String) As Jint.Engine
        ' A new engine per call, so nothing one test's scripts set carries into another's.
        Dim E As New Jint.Engine()
        ' getElementById makes an element with an empty value and style on its first lookup and
        ' then returns that same object, kept in elementi, so what the site scripts write can be
        ' read back; window is the global object, so the scripts' window globals are plain
        ' globals.
        E.Execute("var window = this, elementi = {}, document = { addEventListener: function () { }, getElementById: function (id) { return elementi[id] || (elementi[id] = { id: id, value: '', style: {} }); } };")
        ' Every .js under 017_PWNET/src/Script is run, in the order Directory.GetFiles lists them,
        ' so any site function a rendered onclick calls is already defined.
        For Each F In Directory.GetFiles(Path.Combine(Repo, "017_PWNET", "src", "Script"), "*.js") : E.Execute(File.ReadAllText(F)) : Next
        ' The test's script runs last, so it can replace site functions such as AjaxExecute or
        ' querySelectorAll with recorders before the onclick calls them.
        E.Execute(Script)
        Return E
    End Function

    <Fact>
    Public Sub CalendarDayFillsTheDateFields()
        Dim Campo As New SelezionaData.SelezionaData(Login(), "Dt", "DP")
        Campo.Year = 2024 : Campo.Month = 3 : Campo.Day = 5
        ' The field, set to 5 March 2024, is rendered, its _Picker click is posted to the
        ' DatePicker, and the calendar is HTML-decoded so the regex sees quotes in plain form.
        Dim Calendario = HttpUtility.HtmlDecode(Schermo(New SelezionaData.DatePicker, Clic(Schermo(Campo, ""), "_Picker"), Post:=True))
        Dim Giorno = Regex.Match(Calendario, "OnClick=""(SelectCalendarDay\('Dt', this, '2024', '3', '12'\);[^""]*)""").Groups(1).Value
        Assert.True(Giorno <> "", Calendario)
        Dim E = Pagina(Giorno)
        ' Day 12 clicked: Dt_Giorno 12, Dt_Mese 3 (no leading zero), Dt_Anno 2024, joined as
        ' "12/3/2024".
        Assert.Equal("12/3/2024", E.Evaluate("elementi.Dt_Giorno.value + '/' + elementi.Dt_Mese.value + '/' + elementi.Dt_Anno.value").ToString())
        ' The picker's container, DP as given to the field, is hidden after the pick.
        Assert.Equal("none", E.Evaluate("elementi.DP.style.display").ToString())
    End Sub

    <Fact>
    Public Sub DocumentBlockMenuOpensAtTheMouse()
        Host.Pagina(Of Host.Sito)()
        Dim Doc As New PWKernel.FunzioniDocumentale.DocumentProperty With {.Codice = 78, .Descrizione = "Disegno tecnico", .TipoDocumento = "DIS", .Data = 20240301}
        Dim Blocco As New UIRenderer.BloccoDocumento(Login(), "Sch", ModalitaScheda.Modifica, New Dictionary(Of String, String))
        Using Db As New OdbcConnection(TestDb.ConnString)
            Db.Open()
            ' in its card, whose client id is the ContainerID the block was given
            Dim Scheda As New UserControl With {.ID = "Sch"}
            ' GeneraBlocco gets the open connection, the document and its modify, delete and open
            ' scripts; the card's ID Sch is the prefix of the ids it writes.
            Scheda.Controls.Add(Blocco.GeneraBlocco(Db, Doc, "Modifica(78);", "Elimina(78);", "Apri(78);"))
            Dim Html = Host.Render(Scheda)
            ' The menu's id is the container, MenuAll and the document's code: Sch_MenuAll_78.
            Assert.Contains("id=""Sch_MenuAll_78""", Html)
            Dim Apri = HttpUtility.HtmlDecode(Regex.Match(Html, "onclick=""(VisualizzaMenuMouse\([^""]*)""").Groups(1).Value)
            ' With event at clientX 40 and clientY 60, the menu is expected at exactly left 40px
            ' and top 60px, shown as block.
            Dim E = Pagina("var event = { clientX: 40, clientY: 60 }; " & Apri)
            Assert.Equal("block|40px|60px", E.Evaluate("[elementi.Sch_MenuAll_78.style.display, elementi.Sch_MenuAll_78.style.left, elementi.Sch_MenuAll_78.style.top].join('|')").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ResultWindowOpensOnItsErrors()
        Dim P = Host.Pagina(Of Host.Sito)()
        ' The login is put in the page's session before the window renders.
        P.Session("PWLOGIN") = Login()
        ' Two rows: an error first, then an info.
        Dim Righe As New List(Of jobResultInfo) From {New jobResultInfo With {.Tipo = jobResultType.Err, .Codice = "er_prova"}, New jobResultInfo With {.Tipo = jobResultType.Info, .Codice = "info_prova"}}
        Dim Html = Host.Render(New WebWindow.ResultWindow(Login(), New Dictionary(Of String, String), "Ops", "windowresult", "C2", P.Request, New Dictionary(Of String, String)) With {.JobResultInfo = Righe}, P)
        ' Only the inline script beginning with querySelectorAll('.ButtonToggle') is taken, across
        ' lines.
        Dim Script = Regex.Match(Html, "<script>(document\.querySelectorAll\('\.ButtonToggle'\).*?)</script>", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
        Assert.True(Script <> "", Html)
        ' querySelectorAll finds nothing; querySelector returns an object whose click records the
        ' selector asked for.
        Dim E = Pagina("var cliccati = []; document.querySelectorAll = function () { return []; }; document.querySelector = function (s) { return { click: function () { cliccati.push(s); } }; }; " & Script)
        ' Exactly one click, on data-target "0", the error row's toggle.
        Assert.Equal(".ButtonToggle[data-target=""0""]", E.Evaluate("cliccati.join()").ToString())
    End Sub

    ' The invoice list's print of the selected invoices posts their keys once encoded, as the comma list the print splits.
    <Fact>
    Public Sub SelectedInvoicesPostTheirKeys()
        Dim Html = HttpUtility.HtmlDecode(Schermo(New GestioneFattureVendita.RicercaFatture, "app=GestioneFattureVendita&page=5&azione=showtable&modalita=inviodocumenti&container1=C1&container2=C2&container3=C3"))
        Dim Stampa = Regex.Match(Html, "onclick=""(AjaxExecute\('[^""]*tipo=docselezionati[^""]*)""").Groups(1).Value
        Assert.True(Stampa <> "", Html)
        ' A checkbox whose getAttribute returns key k whatever attribute is asked.
        Dim Spunta = "function (k, v) { return { checked: v, getAttribute: function () { return k; } }; }"
        ' Invoices 11 and 13 checked, 12 not, in the list's container C1; AjaxExecute records the
        ' query instead of posting.
        Dim E = Pagina("var inviato, spunta = " & Spunta & "; AjaxExecute = function (q) { inviato = q; }; document.getElementById('C1').querySelectorAll = function () { return [spunta('11', true), spunta('12', false), spunta('13', true)]; }; " & Stampa)
        ' The keys join as "11,13" and the comma is encoded once to %2C; encoded twice it would
        ' read %252C.
        Assert.EndsWith("&chiavifatture=11%2C13", E.Evaluate("inviato").ToString())
    End Sub

    ' 006 page 13's job hours window (several rows, INSERISCIMULTILAVORAZIONI): a row's delete empties its employee, plant, date, hours and notes.
    <Fact>
    Public Sub JobHoursRowIsEmptied()
        ' The function, granted to AMMINISTRAZIONE, makes the window draw its several rows;
        ' Finally removes it.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'INSERISCIMULTILAVORAZIONI', 'true')")
        Try
            Dim Html = HttpUtility.HtmlDecode(Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, "app=GestioneOrdiniProduzione&page=13&azione=inseriscilavorazione&container1=c1&container2=c2"))
            ' Row 1's delete is found by its PulisciPopUp call on the _RicercaDip1 field.
            Dim Elimina = Regex.Match(Html, "onclick=""(PulisciPopUp\([^""]*_RicercaDip1'\)[^""]*)""").Groups(1).Value
            Assert.True(Elimina <> "", Html & Log())
            Dim Campi = {"RicercaDip1_Text", "RicercaDip1_Hidden", "RicercaImp1_Hidden", "SelData1_Giorno", "SelData1_Mese", "SelData1_Anno", "TextOre1", "TextNote1"}
            ' The row's id prefix is the PulisciPopUp argument without _RicercaDip1.
            Dim Riga = Regex.Match(Elimina, "PulisciPopUp\('(\w+)_RicercaDip1'\)").Groups(1).Value & "_"
            ' Each of the eight fields is set to 'x' before the delete runs, so an empty value
            ' proves it was cleared.
            Dim E = Pagina(String.Join("", Campi.Select(Function(c) "$('" & Riga & c & "').value = 'x';")) & Elimina)
            Assert.Equal("", String.Join("", Campi.Select(Function(c) E.Evaluate("elementi['" & Riga & c & "'].value").ToString())))
        Finally
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='INSERISCIMULTILAVORAZIONI'")
        End Try
    End Sub

    ' 006's picking list preview from a programme: its Conferma posts the checked products to pick and the unchecked ones to leave out.
    <Fact>
    Public Sub PickingListPreviewPostsCheckedAndExcludedProducts()
        ' OrdiniJobsTests' constructor prepares the data, and its Dispose in Finally clears it.
        Dim Base As New OrdiniJobsTests
        Try
            ' The unit PZ, found later by its description 'Pezzi lista' for cleanup.
            Sql("INSERT INTO an_unitmisura (CODICE, DESCRIZIONE, DITTA) VALUES ('PZ', 'Pezzi lista', '01')")
            Dim K = OrdiniTests.NuovoOrdine("990098")
            Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, SEQUENZA, DITTA) VALUES (?, 'FTST', 'PRD-OP1', 'PZ', 40, 'LTST', 10, '01')", K)
            ' The programme points at the phase just inserted, through MAX(CHIAVE) on that order.
            Sql("INSERT INTO dt_ordprz_prog (CHIAVEORDINE, CHIAVEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, IMPIANTO, NUMEROOPERAI, DATAINIZIO, DATAFINE, DITTA) SELECT ?, MAX(CHIAVE), 'PRD-OP1', 'PZ', 40, 'LTST', 'PRESSA1', 1, NOW(), NOW(), '01' FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K, K)
            ' One component, coefficient 2 on the 40 pieces: 80.
            Sql("INSERT INTO dt_ordprz_dis (CHIAVEORDINE, CODICEPRODOTTO, DESCRIZIONEPRODOTTO, MAGAZZINO, COEFFICIENTE, UM, QUANTITA, RECUPERO, DITTA) VALUES (?, 'CMP-OJ1', 'Vite prova', 'MAGT1', 2, 'PZ', 80, 0, '01')", K)
            Dim Programma = Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_prog WHERE CHIAVEORDINE=?", K)
            ' confermato=preview draws the preview of the programme's list instead of creating it.
            Dim Html = HttpUtility.HtmlDecode(Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=crealistaprelievo&confermato=preview&container1=C1&container2=C2&programmi=" & Programma))
            Dim Conferma = Regex.Match(Html, "onclick=""([^""]*escludiprod=[^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value
            Assert.True(Conferma <> "", Html & Log())
            ' The products table's id, read from the UnCheckedDataToString argument in the
            ' Conferma onclick.
            Dim Tabella = Regex.Match(Conferma, "UnCheckedDataToString\('(\w+)'").Groups(1).Value
            Dim E = Pagina("var inviato, spunta = function (k, v) { return { checked: v, getAttribute: function () { return k; } }; }; AjaxExecute = function (q) { inviato = q; }; " &
                           "document.getElementById('" & Tabella & "').querySelectorAll = function () { return [spunta('0-CMP-OJ1', true), spunta('0-CMP-OJ2', false)]; }; " & Conferma)
            ' Checked 0-CMP-OJ1 goes in prodotti, unchecked 0-CMP-OJ2 in escludiprod, in that
            ' order and adjacent.
            Assert.Contains("&prodotti=0-CMP-OJ1&escludiprod=0-CMP-OJ2&", E.Evaluate("inviato").ToString())
        Finally
            Sql("DELETE FROM an_unitmisura WHERE DESCRIZIONE='Pezzi lista'") : Base.Dispose()
        End Try
    End Sub
End Class
