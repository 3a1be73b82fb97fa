' 006 production-order card (page 6) in edit mode: the buttons that open its windows post their queries as values (their
' GeneraUrl fragments run in the browser), so the windows' own buttons run and do their job: the header toolbar's order edit,
' references, product description and descriptions' realignment; the notes tab's new note, its edit and delete; the
' presses-moulds-compounds tab's press of a new combination, combination delete, notes, alert level, default parameters, and its
' parameters' edit, delete and a new one's lookup of values. The windows that reload the card or the list do it with their GeneraUrl fragments run: the deposits,
' additional quantities, forced deposit, order (new, copy, line change), recording, release and barcode picking windows.
Public Class OrdiniSchedaPulsantiTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests
    Private Macchine As ParametriMacchineTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM dt_ordprz_ref WHERE CODEREFPROD='REF-PUL'") : Sql("DELETE FROM dt_ordprz_note WHERE NOTA LIKE 'Nota pulsanti%'")
        Sql("DELETE FROM dt_ordprz_prstme_note WHERE NOTA='Controllare le bave'") : Sql("DELETE FROM pw_accessi_mod WHERE MODULO='VISUALIZZASTAMPIPRESSEMESCOLE'")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE IN ('ABILITACORREZIONI', 'ABILITAQTAAGG', 'ABILITACOPIAORDINE', 'PROGRAMMAPRODSINGOLAGIORNATA', 'ABILITAPRELIEVOBARCODE')")
        Sql("DELETE FROM an_prz_linee WHERE CODICE='LTS2'")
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
        Return Tab(CInt(Da(Of OrdiniVersamentiTests)("Ordine", Numero)), Nome)
    End Function
    Private Shared Function Tab(K As Integer, Nome As String) As String
        Return Scheda(CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, Nome)))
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

    ' An order of 12.4 pieces: its edit window, confirmed with the quantity it shows, keeps the 12.4.
    <Fact>
    Public Sub HeaderToolbarKeepsAFractionalQuantity()
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990079"))
        Sql("UPDATE dt_ordprz SET QUANTITA=12.4 WHERE CHIAVE=?", K)
        Dim Finestra = Operazioni(Clic(Tab(K, "testata"), {"azione=modificaordine&"}))
        Dim Html = Operazioni(Clic(Finestra, {"azione=modificaordine&", "confermato=true"}))
        Assert.True(CDec(Sql("SELECT QUANTITA FROM dt_ordprz WHERE CHIAVE=?", K)) = 12.4D, Finestra & Html & Log())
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
        Dim K = CStr(Sql("SELECT CHIAVE FROM dt_ordprz_note WHERE CHIAVEORDINE=? AND NOTA=?", Ordine("990085"), "Nota pulsanti")) ' the order may hold other jobs' notes
        Html = Scheda(Clic(Scheda(Clic(Html, "script")), {"azione=caricatabellanote&"}))
        Finestra = Operazioni(Clic(Html, {"azione=modificanotatestata&", "chiavenota=" & K & "&"}))
        Html = Operazioni(Clic(Finestra, {"azione=modificanotatestata&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNota", "Nota pulsanti rivista"}}))
        Assert.True(CInt(Sql(Conta, Ordine("990085"), "Nota pulsanti rivista")) = 1, Finestra & Html & Log())
        Html = Scheda(Clic(Scheda(Clic(Html, "script")), {"azione=caricatabellanote&"}))
        Finestra = Operazioni(Clic(Html, {"azione=eliminanotatestata&", "chiavenota=" & K & "&"}))
        Html = Operazioni(Clic(Finestra, {"azione=eliminanotatestata&", "confermato=true"}))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_note WHERE CHIAVE=?", K)) = 0, Finestra & Html & Log())
    End Sub

    ' A note whose text holds "<" is drawn by the notes tab as it was typed.
    <Fact>
    Public Sub NotesTabDrawsTheNoteAsTyped()
        Dim Finestra = Operazioni(Clic(Tab("990085", "note"), {"azione=inseriscinotatestata&"}))
        Dim Html = Operazioni(Clic(Finestra, {"azione=inseriscinotatestata&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNota", "Nota pulsanti: foro A<B"}}))
        Html = Scheda(Clic(Scheda(Clic(Html, "script")), {"azione=caricatabellanote&"}))
        Assert.True(Html.Contains("Nota pulsanti: foro A&lt;B"), Html & Log())
    End Sub

    Private Shared Sub Abilita(Funzione As String)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', ?, 'true')", Funzione)
    End Sub
    ' Order Numero with its storage phase subject to recordings and a recording of 40 pieces (Scarti of them defective), and the
    ' query of its card's details tab in edit mode: the recording's key.
    Private Shared Function Rilevato(Numero As String, Scarti As Integer, ByRef Dettagli As String) As Integer
        Dim KR = CType(Da(Of OrdiniSchedaModificaTests)("OrdineRilevato", Numero, Scarti), Integer())
        Dettagli = CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", KR(0), "dettagli"))
        Return KR(1)
    End Function

    ' With corrections enabled, a declared recording's deposits window, closed, reloads the card, whose script loads its details tab.
    <Fact>
    Public Sub DepositsWindowClosedReloadsTheCard()
        Dim Dettagli = "", R = Rilevato("990097", 0, Dettagli)
        Operazioni(Clic(Operazioni(Clic(Scheda(Dettagli), {"azione=versaquantita&", "chiaverilevazione=" & R & "&"})), {"azione=versaquantita&", "confermato=true"}))
        Abilita("ABILITACORREZIONI")
        Dim Finestra = Operazioni(Clic(Scheda(Dettagli), {"azione=modificaversamenti&", "chiaverilevazione=" & R & "&"}))
        Dim Html = Scheda(Chiudi(Finestra, "windowversameti"))
        Assert.True(Clic(Html, {"azione=caricatabelladettagli&"}) <> "", Finestra & Html & Log())
    End Sub

    ' With additional quantities on, the declaration of a recording with defects goes through their window: closed, it reloads the
    ' card; its back button gives the declaration window again, whose Conferma runs; its Conferma deposits the pieces and the card
    ' it reloads loads its details tab.
    <Fact>
    Public Sub AdditionalQuantitiesWindowDepositsThePieces()
        Abilita("ABILITAQTAAGG")
        Dim Dettagli = "", R = Rilevato("990071", 5, Dettagli)
        Dim Versa = Operazioni(Clic(Scheda(Dettagli), {"azione=versaquantita&", "chiaverilevazione=" & R & "&"}))
        Dim Finestra = Operazioni(Clic(Versa, {"azione=richiediqtaagg&"}, New Dictionary(Of String, String) From {{"_TextQuantitaVersata", "30"}}))
        Assert.True(Clic(Scheda(Chiudi(Finestra, "windowqtaagg")), {"azione=caricatabelladettagli&"}) <> "", Finestra & Log())
        Assert.True(Clic(Operazioni(Clic(Finestra, {"azione=versaquantita&"})), {"azione=richiediqtaagg&"}) <> "", Finestra & Log())
        Dim Html = Operazioni(Clic(Operazioni(Clic(Finestra, {"azione=richiediqtaagg&", "confermato=true"})), "script"))
        Assert.True(CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_ordprz_vers WHERE CHIAVERILEVAZIONE=?", R)) = 30D, Html & Log())
        Assert.True(Clic(Scheda(Clic(Html, "script")), {"azione=caricatabelladettagli&"}) <> "", Html & Log())
    End Sub

    ' With an earlier phase subject to recordings and nothing deposited on it, a declaration asks whether to force it; yes deposits
    ' the pieces and the card it reloads loads its details tab.
    <Fact>
    Public Sub ForcedDepositPastThePreviousPhase()
        Dim Dettagli = "", R = Rilevato("990072", 0, Dettagli), K = Ordine("990072"), Oggi = Today.ToString("yyyyMMdd")
        Operazioni("app=GestioneOrdiniProduzione&page=2&azione=aggiungifaseproduzione&confermato=true&chiaveordine=" & K & "&codicefase=FTST&quantita=100&datainizio=" & Oggi & "&datafine=" & Oggi & "&sequenza=10&impiantoprevisto=PRESSA1&soggettarilevazione=true&operazioneesterna=false&magazzinoprelievo=&magazzinoversamento=&istruzioni=")
        Dim F = CInt(Da(Of OrdiniVersamentiTests)("Fase", K, "FSTK"))
        Dim Card = Scheda(Clic(Scheda(Dettagli), {"azione=aprivisualizzafase&", "chiavefase=" & F & "&"}, New Dictionary(Of String, String) From {{"_HiddenFasiAperte", ""}, {"_HiddenSpecOpen", ""}}))
        Dim Domanda = Operazioni(Clic(Operazioni(Clic(Card, {"azione=versaquantita&", "chiaverilevazione=" & R & "&"})), {"azione=versaquantita&", "confermato=true"}))
        Dim Html = Operazioni(Clic(Domanda, {"forzaversafaseprec=true"}))
        Assert.True(CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_ordprz_vers WHERE CHIAVERILEVAZIONE=?", R)) = 40D, Domanda & Html & Log())
        Assert.True(Clic(Scheda(Clic(Html, "script")), {"azione=caricatabelladettagli&"}) <> "", Html & Log())
    End Sub

    ' The order window's outcomes open the order's card, whose script passes it to edit mode: a new order; its copy from the card's
    ' toolbar; the copy moved to another line from the header's order edit, which makes it anew.
    <Fact>
    Public Sub OrderWindowOpensTheOrderInEditMode()
        Abilita("ABILITACOPIAORDINE")
        Sql("INSERT INTO an_prz_linee (CODICE, DESCRIZIONE, DITTA) VALUES ('LTS2', 'Linea due', '01')")
        Dim Apri = Function(Html As String) Scheda(Clic(Scheda(Clic(Html, "script")), {"azione=passamodalitamodifica&"}))
        Dim Card = Apri(Operazioni("app=GestioneOrdiniProduzione&page=2&azione=inserisciordine&confermato=true&numeroordine=990073&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=100&lineaproduzione=LTST&dataconsegnarichiesta=20240405&container1=C1&container2=C2&container3=C3"))
        Dim Finestra = Operazioni(Clic(Card, {"azione=copiaordine&"}))
        Card = Apri(Operazioni(Clic(Finestra, {"azione=copiaordine&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNumeroOrdine", "990074"}, {"_SelDataConsegnaRichiesta_Giorno", "05"}, {"_SelDataConsegnaRichiesta_Mese", "04"}, {"_SelDataConsegnaRichiesta_Anno", "2027"}})))
        Assert.True(Ordine("990074") > 0 AndAlso Clic(Card, {"azione=copiaordine&"}) <> "", Finestra & Card & Log())
        Dim Testata = Scheda(Clic(Scheda(Clic(Scheda(Clic(Card, {"tab=testata&"})), {"azione=caricatabella&"})), {"azione=caricatabellatestata&"}))
        Finestra = Operazioni(Clic(Testata, {"azione=modificaordine&"}))
        Card = Apri(Operazioni(Clic(Finestra, {"azione=modificaordine&", "confermato=true"}, New Dictionary(Of String, String) From {{"_RicercaLineaProduzione_Hidden", "LTS2"}})))
        Assert.True(CStr(Sql("SELECT LINEAPRODUZIONE FROM dt_ordprz WHERE CHIAVE=?", Ordine("990074"))) = "LTS2" AndAlso Clic(Card, {"azione=copiaordine&"}) <> "", Finestra & Card & Log())
    End Sub

    ' A recording's window: its Conferma saves it and reloads the card; a new recording, added from the program's row, opens it, and
    ' closed it removes the recording and reloads the card.
    <Fact>
    Public Sub RecordingWindowReloadsTheCard()
        Dim Dettagli = "", R = Rilevato("990077", 0, Dettagli)
        Dim Html = Operazioni(Clic(Operazioni(Clic(Scheda(Dettagli), {"azione=modificarilevazione&", "chiaverilevazione=" & R & "&"})), {"azione=modificarilevazione&", "confermato=true"}))
        Assert.True(Html.Contains("ok_modificarilevazione") AndAlso Clic(Scheda(Clic(Html, "script")), {"azione=caricatabelladettagli&"}) <> "", Html & Log())
        Dim Finestra = Operazioni(Clic(Operazioni(Clic(Scheda(Dettagli), {"azione=inseriscirilevazione&"}, New Dictionary(Of String, String) From {{"_HiddenFasiAperte", ""}, {"_HiddenSpecOpen", ""}})), "script"))
        Html = Operazioni(Chiudi(Finestra, "windowmodificarilevazione"))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_ril WHERE CHIAVEORDINE=?", Ordine("990077"))) = 1, Finestra & Html & Log())
        Assert.True(Clic(Scheda(Clic(Html, "script")), {"azione=caricatabelladettagli&"}) <> "", Html & Log())
    End Sub

    ' The release window, opened from the card's phase, closed reloads the card; opened from the list's row (single-day planning),
    ' closed reloads the list with its search.
    <Fact>
    Public Sub ReleaseWindowClosedReloadsWhereItCameFrom()
        Dim Dettagli = "", R = Rilevato("990078", 0, Dettagli), K = Ordine("990078")
        Dim Finestra = Operazioni(Clic(Scheda(Dettagli), {"azione=rilasciaordine&"}))
        Assert.True(Clic(Scheda(Chiudi(Finestra, "windowrilasciaordine")), {"azione=caricatabelladettagli&"}) <> "", Finestra & Log())
        Abilita("PROGRAMMAPRODSINGOLAGIORNATA")
        Dim Elenco = Function(Query As String) Schermo(New GestioneOrdiniProduzione.RicercaOrdini, Query, CType(Da(Of OrdiniVersamentiTests)("Transito"), StrutturaLogin))
        Dim Html = Elenco("app=GestioneOrdiniProduzione&page=5&azione=caricatabella&cercalineaproduzione=LTST&container1=C1&container2=C2&container3=C3")
        Finestra = Operazioni(Clic(Operazioni(Clic(Html, {"azione=rilasciaordinedaelenco&", "chiaveordine=" & K & "&"})), "script"))
        Html = Elenco(Chiudi(Finestra, "windowrilasciaordine"))
        Assert.True(Clic(Html, {"azione=rilasciaordinedaelenco&", "chiaveordine=" & K & "&"}) <> "", Finestra & Html & Log())
    End Sub

    ' With barcode picking on, the bill of materials' barcode picking window, closed, reloads the card on its bill of materials.
    <Fact>
    Public Sub BarcodePickingWindowClosedReloadsTheCard()
        Abilita("ABILITAPRELIEVOBARCODE")
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990080"))
        Da(Of OrdiniVersamentiTests)("Componente", K)
        Dim Finestra = Operazioni(Clic(Tab(K, "distinta"), {"azione=prelievoperproduzioneconbarcode&"}))
        Dim Html = Operazioni(Chiudi(Finestra, "windowprelievoperproduzioneconbarcode"))
        Assert.True(Clic(Scheda(Clic(Html, "script")), {"azione=caricatabelladistinta&"}) <> "", Finestra & Html & Log())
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
        ' The proposal's accept, run on the tab.
        Dim Accetta = Regex.Match(Proposte, "(\$\('[^']*RicercaParametro_Text'\)\.value=[^""]*)""").Groups(1).Value
        Html = Scheda(Clic(Html & "<a id=""Scelta"" onclick=""" & HttpUtility.HtmlAttributeEncode(Accetta) & """></a>", "Scelta", "", Scelta))
        Html = Scheda(Clic(Html, {"azione2=inserisciparametro&"}, Scelta))
        Assert.True(CInt(Sql(Conta, Ordine("990093"))) = 1, Proposte & Html & Log())
    End Sub

    ' A new parameter of lookup type whose values are in the global database (DB PWGLOBAL): its values' search opens that database.
    <Fact>
    Public Sub PressesTabLooksUpAGlobalParameterInTheGlobalDatabase()
        Sql("INSERT INTO an_spetec (CODICE, DESCRIZIONE, TIPO, DB, TABELLA, COLONNACODICE, COLONNADESCRIZIONE, VALORIPREDEFINITI, CONDIZIONETABELLA, DESCRIZIONELUNGA, CONDIZIONEEREDITATO, DITTA) VALUES ('PGLOB', 'Turno di stampaggio', 4, 'PWGLOBAL', 'an_prz_turni', 'CODICE', 'DESCRIZIONE', '', '', '', '', '01')")
        Try
            Dim Html = Presse("990019")
            Dim L = Login()
            L.DBGlobalString = TestDb.ConnString.Replace("Database=", "DATABASE=")
            Dim Ricerca = Regex.Replace(Regex.Match(HttpUtility.HtmlDecode(Html), "AutoCompleteText\('[^']*RicercaParametro','[^']*','(.*?)',500").Groups(1).Value, "'\+encodeURIComponent\('([^']*)'\)\+'", "$1")
            Dim Proposte = HttpUtility.HtmlDecode(Schermo(New PopUpRicerca.PopupGenerico, "app=PopupRicerca&page=1&azione=autocomplete&valtext=PGLOB" & Ricerca))
            Dim Accetta = Regex.Match(Proposte, "(\$\('[^']*RicercaParametro_Text'\)\.value=[^""]*)""").Groups(1).Value
            Html = Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Clic(Html & "<a id=""Scelta"" onclick=""" & HttpUtility.HtmlAttributeEncode(Accetta) & """></a>", "Scelta", "", New Dictionary(Of String, String) From {{"_RicercaParametro_Hidden", "PGLOB"}}), L)
            Dim Cerca = HttpUtility.ParseQueryString(Clic(Html, "RicercaValori_ButtonSearch"))
            Assert.Equal(L.DBGlobalString, New TelnoVan.TelnoVan(L).DecryptData(Cerca("dbconn")))
        Finally
            Sql("DELETE FROM an_spetec WHERE CODICE='PGLOB'")
        End Try
    End Sub
End Class
