' 006 production-order card (page 6) in edit mode: the buttons that open its windows post their queries as values (their
' GeneraUrl fragments run in the browser), so the windows' own buttons run and do their job: the header toolbar's order edit,
' references, product description and descriptions' realignment; the notes tab's new note, its edit and delete; the
' presses-moulds-compounds tab's press of a new combination, combination delete, notes, alert level, default parameters, and its
' parameters' edit and delete.
Public Class OrdiniSchedaPulsantiTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests
    Private Macchine As ParametriMacchineTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM dt_ordprz_ref WHERE CODEREFPROD='REF-PUL'") : Sql("DELETE FROM dt_ordprz_note WHERE NOTA LIKE 'Nota pulsanti%'")
        Sql("DELETE FROM dt_ordprz_prstme_note WHERE NOTA='Controllare le bave'") : Sql("DELETE FROM pw_accessi_mod WHERE MODULO='VISUALIZZASTAMPIPRESSEMESCOLE'")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='ABILITACORREZIONI'")
        Sql("DELETE FROM an_prod_detsta WHERE CODICEPRODOTTO='STM-PM1'") : Sql("DELETE FROM an_tipostampo WHERE CODICE='TSPM'")
        If Macchine IsNot Nothing Then Macchine.Dispose()
        Base.Dispose()
    End Sub

    ' A setup function of the named test class, called as it is.
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Scheda(Query As String) As String
        Return CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", Query))
    End Function
    Private Shared Function Operazioni(Query As String) As String
        Return CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Query))
    End Function

    ' Order Numero (100 pieces on the storage phase) and its card's tab Nome in edit mode, as the card draws it.
    Private Shared Function Tab(Numero As String, Nome As String) As String
        Return Scheda(CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", CInt(Da(Of OrdiniVersamentiTests)("Ordine", Numero)), Nome)))
    End Function
    Private Shared Function Ordine(Numero As String) As Integer
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE=?", Numero))
    End Function

    <Fact>
    Public Sub HeaderToolbarChangesTheQuantity()
        Dim Finestra = Operazioni(Clic(Tab("990081", "testata"), {"azione=modificaordine&"}))
        Dim Html = Operazioni(Clic(Finestra, {"azione=modificaordine&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextQuantita", "120"}}))
        Assert.True(CDec(Sql("SELECT QUANTITA FROM dt_ordprz WHERE CHIAVE=?", Ordine("990081"))) = 120D, Finestra & Html & Log())
    End Sub

    <Fact>
    Public Sub HeaderToolbarAddsAReference()
        Dim Finestra = Operazioni(Clic(Tab("990082", "testata"), {"azione=gestiscireferenze&"}))
        Dim Html = Operazioni(Clic(Finestra, {"azione=gestiscireferenze&", "confermato=inserisci"}, New Dictionary(Of String, String) From {{"_TextCodeRefProd", "REF-PUL"}}))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_ref WHERE CHIAVEORDINE=? AND CODEREFPROD='REF-PUL'", Ordine("990082"))) = 1, Finestra & Html & Log())
    End Sub

    <Fact>
    Public Sub HeaderToolbarChangesTheProductDescription()
        Dim Finestra = Operazioni(Clic(Tab("990083", "testata"), {"azione=modificadescrizioneprodotto&"}))
        Dim Html = Operazioni(Clic(Finestra, {"azione=modificadescrizioneprodotto&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextDescrizione", "Supporto motore rinforzato"}}))
        Assert.True(CStr(Sql("SELECT DESCPROD FROM dt_ordprz WHERE CHIAVE=?", Ordine("990083"))) = "Supporto motore rinforzato", Finestra & Html & Log())
    End Sub

    ' The realignment gives the order back its product's description, and the card it reloads opens.
    <Fact>
    Public Sub HeaderToolbarRealignsTheDescription()
        Dim Html = Tab("990084", "testata"), K = Ordine("990084"), Descrizione = CStr(Sql("SELECT DESCPROD FROM dt_ordprz WHERE CHIAVE=?", K))
        Sql("UPDATE dt_ordprz SET DESCPROD='Descrizione a mano' WHERE CHIAVE=?", K)
        Html = Operazioni(Clic(Html, {"azione=riallineadescrizioni&"}))
        Assert.True(CStr(Sql("SELECT DESCPROD FROM dt_ordprz WHERE CHIAVE=?", K)) = Descrizione AndAlso Clic(Html, "script").Contains("tab=testata&"), Html & Log())
    End Sub

    ' A note added from the notes tab's toolbar; the card it reloads draws the note, whose menu changes it and deletes it.
    <Fact>
    Public Sub NotesTabAddsChangesAndDeletesANote()
        Dim Finestra = Operazioni(Clic(Tab("990085", "note"), {"azione=inseriscinotatestata&"}))
        Dim Html = Operazioni(Clic(Finestra, {"azione=inseriscinotatestata&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNota", "Nota pulsanti"}}))
        Dim Conta = "SELECT COUNT(*) FROM dt_ordprz_note WHERE CHIAVEORDINE=? AND NOTA=?"
        Assert.True(CInt(Sql(Conta, Ordine("990085"), "Nota pulsanti")) = 1, Finestra & Html & Log())
        Html = Scheda(Clic(Scheda(Clic(Html, "script")), {"azione=caricatabellanote&"}))
        Finestra = Operazioni(Clic(Html, {"azione=modificanotatestata&"}))
        Html = Operazioni(Clic(Finestra, {"azione=modificanotatestata&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNota", "Nota pulsanti rivista"}}))
        Assert.True(CInt(Sql(Conta, Ordine("990085"), "Nota pulsanti rivista")) = 1, Finestra & Html & Log())
        Html = Scheda(Clic(Scheda(Clic(Html, "script")), {"azione=caricatabellanote&"}))
        Finestra = Operazioni(Clic(Html, {"azione=eliminanotatestata&"}))
        Html = Operazioni(Clic(Finestra, {"azione=eliminanotatestata&", "confermato=true"}))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_note WHERE CHIAVEORDINE=?", Ordine("990085"))) = 0, Finestra & Html & Log())
    End Sub

    ' With corrections enabled, a declared recording's deposits window, closed, reloads the card, whose script loads its details tab.
    <Fact>
    Public Sub DepositsWindowClosedReloadsTheCard()
        Dim KR = CType(Da(Of OrdiniSchedaModificaTests)("OrdineRilevato", "990097"), Integer()), R = KR(1)
        Dim Dettagli = CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", KR(0), "dettagli"))
        Operazioni(Clic(Operazioni(Clic(Scheda(Dettagli), {"azione=versaquantita&", "chiaverilevazione=" & R & "&"})), {"azione=versaquantita&", "confermato=true"}))
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'ABILITACORREZIONI', 'true')")
        Dim Finestra = Operazioni(Clic(Scheda(Dettagli), {"azione=modificaversamenti&", "chiaverilevazione=" & R & "&"}))
        Dim Chiudi = Regex.Match(Finestra, "new Window\('windowversameti'.*?onClose: function\(\) \{(.*?)win\.unsetAlertOnClose").Groups(1).Value
        Dim Html = Scheda(Clic(Finestra & "<a id=""Chiudi"" onclick=""" & HttpUtility.HtmlAttributeEncode(Chiudi) & """></a>", "Chiudi"))
        Assert.True(Clic(Html, {"azione=caricatabelladettagli&"}) <> "", Finestra & Html & Log())
    End Sub

    ' Order Numero with a moulding phase (the storage phase FSTK marked so) and the module that shows the presses tab, with the
    ' combination of ParametriMacchineTests (press PRESSA1, mould STM-PM1, compound MSC-PM1, PTEMP at 180.5) chosen for it when
    ' Combinazione: the tab in edit mode.
    Private Function Presse(Numero As String, Optional Combinazione As Boolean = True) As String
        Macchine = New ParametriMacchineTests
        Sql("UPDATE an_prz_fasi SET STAMPAGGIO=1 WHERE CODICE='FSTK'")
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, PROGRAMMA, MODULO) VALUES ('01', 'GestioneOrdiniProduzione', 'VISUALIZZASTAMPIPRESSEMESCOLE')")
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", Numero))
        If Combinazione Then Da(Of ParametriMacchineTests)("Assegna", K, "")
        Return Scheda(CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "stampipressemescole")))
    End Function

    ' With no combination, the new combination's window asks for the press of the moulding phase, and its Conferma sets it.
    <Fact>
    Public Sub PressesToolbarSetsThePressOfANewCombination()
        Dim Finestra = Operazioni(Clic(Presse("990086", False), {"azione=inseriscicombinazione&"}))
        Dim Html = Operazioni(Clic(Finestra, {"azione2=inseriscipressacombinazione&"}, New Dictionary(Of String, String) From {{"_RicercaPressa_Hidden", "PRESSA1"}}))
        Assert.True(CStr(Sql("SELECT CENTRODILAVOROPREVISTO FROM dt_ordprz_fasi WHERE CHIAVEORDINE=? AND CODICEFASE='FSTK'", Ordine("990086"))) = "PRESSA1", Finestra & Html & Log())
    End Sub

    ' The combination deleted, the tab it redraws offers a new one, whose window asks for the press.
    <Fact>
    Public Sub PressesToolbarDeletesTheCombination()
        Dim Html = Scheda(Clic(Presse("990096"), {"azione2=eliminacombinazione&"}))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_prstme WHERE CHIAVEORDINE=?", Ordine("990096"))) = 0, Html & Log())
        Dim Finestra = Operazioni(Clic(Html, {"azione=inseriscicombinazione&"}))
        Assert.True(Clic(Finestra, {"azione2=inseriscipressacombinazione&"}) <> "", Finestra & Log())
    End Sub

    <Fact>
    Public Sub PressesToolbarAddsANoteToTheCombination()
        Dim Finestra = Operazioni(Clic(Presse("990087"), {"azione=gestionenotecombinazione&"}))
        Dim Html = Operazioni(Clic(Finestra, {"azione2=inseriscinota&"}, New Dictionary(Of String, String) From {{"_TextNota", "Controllare le bave"}}))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_prstme_note WHERE NOTA='Controllare le bave'")) = 1, Finestra & Html & Log())
    End Sub

    <Fact>
    Public Sub PressesToolbarSetsTheAlertLevel()
        Dim Finestra = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Clic(Presse("990088"), {"azione=livellosegnalazioni&"}))
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Clic(Finestra, {"azione=livellosegnalazioni&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNumeroEsitiNegativi", "3"}}))
        Assert.True(CInt(Sql("SELECT NUMEROESITINEGATIVI FROM dt_ordprz_prstme WHERE CHIAVEORDINE=?", Ordine("990088"))) = 3, Finestra & Html & Log())
    End Sub

    ' The order's parameters, answered yes, become the combination's defaults.
    <Fact>
    Public Sub PressesToolbarMakesTheOrderParametersTheDefaults()
        Dim Html = Presse("990089")
        Sql("UPDATE dt_ordprz_prstme_para SET VALORENUMERICO1=195 WHERE CODICEPARAMETRO='PTEMP'")
        Dim Finestra = Operazioni(Clic(Html, {"azione=sostituisciparametridefault&"}))
        Html = Operazioni(Clic(Finestra, {"azione=sostituisciparametridefault&", "confermato=true"}, New Dictionary(Of String, String) From {{"_HiddenParametri", "true"}}))
        Assert.True(CDec(Sql("SELECT COALESCE(MAX(VALORENUMERICO1), 0) FROM dt_stamppresmesc_para WHERE CODICEPARAMETRO='PTEMP'")) = 195D, Finestra & Html & Log())
    End Sub

    ' The tab's summary names the combination's mould details (type, number), then a parameter is changed.
    <Fact>
    Public Sub PressesTabChangesAParameter()
        Sql("INSERT INTO an_tipostampo (CODICE, DESCRIZIONE) VALUES ('TSPM', 'Stampo a iniezione')")
        Sql("INSERT INTO an_prod_detsta (CHIAVE, CODICEPRODOTTO, NUMEROSTAMPO, TIPOSTAMPO, NUMEROPOSIZIONI) VALUES (1, 'STM-PM1', 'N-77', 'TSPM', 4)")
        Dim Html = Presse("990090")
        Assert.True(Html.Contains("Stampo a iniezione") AndAlso Html.Contains("N-77"), Html & Log())
        Html = Scheda(Clic(Html, {"azione2=modificaparametro&"}))
        Html = Scheda(Clic(Html, {"azione2=modificaparametro&", "confermato2=true"}, New Dictionary(Of String, String) From {{"_TextValore1", "190"}}))
        Assert.True(CDec(Sql("SELECT VALORENUMERICO1 FROM dt_ordprz_prstme_para WHERE CODICEPARAMETRO='PTEMP' AND CHIAVECOMBINAZIONE IN (SELECT CHIAVE FROM dt_ordprz_prstme WHERE CHIAVEORDINE=?)", Ordine("990090"))) = 190D, Html & Log())
    End Sub

    ' A parameter deleted, the tab it redraws takes it again: picked in its search, typed and confirmed.
    <Fact>
    Public Sub PressesTabDeletesAParameterAndTakesItAgain()
        Dim Html = Scheda(Clic(Presse("990093"), {"azione2=eliminaparametro&"}))
        Dim Conta = "SELECT COUNT(*) FROM dt_ordprz_prstme_para WHERE CODICEPARAMETRO='PTEMP' AND CHIAVECOMBINAZIONE IN (SELECT CHIAVE FROM dt_ordprz_prstme WHERE CHIAVEORDINE=?)"
        Assert.True(CInt(Sql(Conta, Ordine("990093"))) = 0, Html & Log())
        Dim Ricerca = Regex.Replace(Regex.Match(HttpUtility.HtmlDecode(Html), "AutoCompleteText\('[^']*RicercaParametro','[^']*','(.*?)',500").Groups(1).Value, "'\+encodeURIComponent\('([^']*)'\)\+'", "$1")
        Dim Proposte = HttpUtility.HtmlDecode(Schermo(New PopUpRicerca.PopupGenerico, "app=PopupRicerca&page=1&azione=autocomplete&valtext=PTEMP" & Ricerca))
        Dim Scelta As New Dictionary(Of String, String) From {{"_RicercaParametro_Hidden", "PTEMP"}, {"_TextValore1", "181"}, {"_TextTolleranza", "2"}}
        ' The proposal's accept, run on the tab with the site's search script.
        Dim Accetta = File.ReadAllText(Path.Combine(Repo, "017_PWNET", "src", "Script", "ricerca.js")) & vbLf & Regex.Match(Proposte, "(\$\('[^']*RicercaParametro_Text'\)\.value=[^""]*)""").Groups(1).Value
        Html = Scheda(Clic(Html & "<a id=""Scelta"" onclick=""" & HttpUtility.HtmlAttributeEncode(Accetta) & """></a>", "Scelta", "", Scelta))
        Html = Scheda(Clic(Html, {"azione2=inserisciparametro&"}, Scelta))
        Assert.True(CInt(Sql(Conta, Ordine("990093"))) = 1, Proposte & Html & Log())
    End Sub
End Class
