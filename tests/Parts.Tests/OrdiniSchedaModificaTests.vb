' 006 production-order card (page 6) in edit mode, reached from its view mode's button as a user reaches it: a recording's
' menu offers its edit, delete and output declaration, and the declaration window's Conferma deposits the pieces; the bill of
' materials' toolbar offers adding a component, whose window's Conferma adds it, then picking and deleting components, and its
' picking window opens on the order's quantity and picks; the
' recording window's defect search proposes a defect, which its Conferma records and the card names; a deposit deleted
' from the recording's deposits window gives back the pieces in process and the card it reloads opens on its details; the
' recording's lot-recovery window shows its table.
Public Class OrdiniSchedaModificaTests
    Implements IDisposable
    Private Const App = "app=GestioneOrdiniProduzione&page="
    Private ReadOnly Base As New OrdiniVersamentiTests

    Sub New()
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'GESTISCIORDINE', 'true')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='GESTISCIORDINE'")
        Base.Dispose()
    End Sub

    ' The setup of OrdiniVersamentiTests (order of 100 on the storage phase, recordings, the transit warehouse's login), called as it is.
    Private Shared Function Versamenti(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(OrdiniVersamentiTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    Private Shared Function Scheda(Query As String) As String
        Return Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Query, CType(Versamenti("Transito"), StrutturaLogin))
    End Function
    Private Shared Function Operazioni(Query As String) As String
        Return Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Query, CType(Versamenti("Transito"), StrutturaLogin))
    End Function

    ' The card of order K opened in view mode, its edit button pressed, then the tab Tab: the URL of its data panel.
    Private Shared Function TabInModifica(K As Integer, Tab As String) As String
        Dim Html = Scheda(App & "6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiaveordine=" & K)
        Dim Modifica = Clic(Html, {"azione=passamodalitamodifica&"})
        Assert.True(Modifica <> "", Html & Log())
        Html = Scheda(Modifica)
        Html = Scheda(Clic(Scheda(Clic(Html, {"tab=" & Tab & "&"})), {"azione=caricatabella&"}))
        Return Clic(Html, {"azione=caricatabella" & Tab & "&"})
    End Function

    ' Order Numero with its storage phase subject to recordings (as the phase window posts it) and a recording of 40 pieces on
    ' it, Scarti of them defective: the order's and the recording's keys.
    Private Shared Function OrdineRilevato(Numero As String, Optional Scarti As Integer = 0) As Integer()
        Dim K = CInt(Versamenti("Ordine", Numero)), F = CInt(Versamenti("Fase", K, "FSTK")), Oggi = Today.ToString("yyyyMMdd")
        Operazioni(App & "2&azione=modificafaseproduzione&confermato=true&chiaveordine=" & K & "&chiavefase=" & F & "&codicefase=FSTK&quantita=100&datainizio=" & Oggi & "&datafine=" & Oggi & "&sequenza=20&impiantoprevisto=PRESSA1&soggettarilevazione=true&operazioneesterna=false&magazzinoprelievo=&magazzinoversamento=MAGT1&istruzioni=")
        Return {K, CInt(Versamenti("Rilevazione", K, F, 40, Scarti))}
    End Function

    <Fact>
    Public Sub RecordingMenuDeclaresTheOutput()
        Dim KR = OrdineRilevato("990061"), K = KR(0), R = KR(1)
        Dim Html = Scheda(TabInModifica(K, "dettagli"))
        Assert.True(Clic(Html, {"azione=modificarilevazione&", "chiaverilevazione=" & R & "&"}) <> "" AndAlso Clic(Html, {"azione=eliminarilevazione&"}) <> "", Html & Log())
        Dim Finestra = Operazioni(Clic(Html, {"azione=versaquantita&", "chiaverilevazione=" & R & "&"}))
        Html = Operazioni(Clic(Finestra, {"azione=versaquantita&", "confermato=true"}))
        Assert.True(CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_ordprz_vers WHERE CHIAVERILEVAZIONE=?", R)) = 40D, Finestra & Html & Log())
        Assert.Equal(40D, CDec(Versamenti("Giacenza", "QUANTITA")))
    End Sub

    <Fact>
    Public Sub BillOfMaterialsToolbarAddsAComponent()
        Dim K = CInt(Versamenti("Ordine", "990062"))
        Dim Distinta = TabInModifica(K, "distinta"), Html = Scheda(Distinta)
        Dim Finestra = Operazioni(Clic(Html, {"azione=aggiungicomponentedistintaordine&"}))
        Dim Campi As New Dictionary(Of String, String) From {{"RicercaComponente_Hidden", "CMP-OJ1"}, {"RicercaMagazzino_Hidden", "MAGT1"}, {"TextCoefficiente", "2"}}
        Html = Operazioni(Clic(Finestra, {"azione=aggiungicomponentedistintaordine&", "confermato=true"}, Campi))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_dis WHERE CHIAVEORDINE=? AND CODICEPRODOTTO='CMP-OJ1'", K)) = 1, Finestra & Html & Log())
        Html = Scheda(Distinta)
        Assert.True(Clic(Html, {"azione=prelievoperproduzione&"}) <> "" AndAlso Clic(Html, {"azione=eliminacomponentidistintamassivo&"}) <> "", Html & Log())
    End Sub

    ' The bill of materials' "Preleva componenti per produzione" opens its window on the order's quantity; its Conferma picks
    ' the component's quantity for it through the production transit warehouse (the seed's, with the default causali of the pick's
    ' behaviours, 29 read by the window, 32 and 29 written by the pick).
    <Fact>
    Public Sub PickingWindowOpensOnTheOrdersQuantityAndPicks()
        Dim K = CInt(Versamenti("Ordine", "990065"))
        Versamenti("Componente", K)
        Dim Finestra = Operazioni(Clic(Scheda(TabInModifica(K, "distinta")), {"azione=prelievoperproduzione&"}))
        Assert.True(Regex.IsMatch(Finestra, "value=""100"" name=""\w+\$TextPrelievoPer"""), Finestra & Log())
        Dim Html = Operazioni(Clic(Finestra, {"azione=prelievoperproduzione&", "confermato=true"}))
        Assert.True(CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_maga_mov WHERE PRODOTTO='CMP-OJ1' AND MAGAZZINO='TRANSITO' AND CAUSALE='PRELPROD' AND CHIAVEORDINE=?", K)) = 200D, Finestra & Html & Log())
    End Sub

    ' An order whose quantity is changed to 12.5 opens its picking window on 12.5.
    <Fact>
    Public Sub PickingWindowOpensOnAFractionalQuantity()
        Dim K = CInt(Versamenti("Ordine", "990066"))
        Versamenti("Componente", K)
        Operazioni(App & "2&azione=modificaordine&confermato=true&chiaveordine=" & K & "&magazzino=MAGT1&quantita=12.5&lineaproduzione=LTST&dataconsegnarichiesta=20240405")
        Dim Finestra = Operazioni(Clic(Scheda(TabInModifica(K, "distinta")), {"azione=prelievoperproduzione&"}))
        Assert.True(Regex.IsMatch(Finestra, "value=""12[.,]5"" name=""\w+\$TextPrelievoPer"""), Finestra & Log())
    End Sub

    ' The seed's deposit causale takes the pieces out of process (AGGQUANTITAINLAVORAZIONE -); with corrections enabled a declared
    ' recording's menu offers its deposits window, whose delete button removes the deposit and puts them back in process.
    <Fact>
    Public Sub DeletedDepositPutsThePiecesBackInProcess()
        Try
            Dim KR = OrdineRilevato("990064"), K = KR(0), R = KR(1)
            Dim Dettagli = TabInModifica(K, "dettagli"), InLavorazione = CDec(Versamenti("Giacenza", "QUANTITAINLAVORAZIONE"))
            Operazioni(Clic(Operazioni(Clic(Scheda(Dettagli), {"azione=versaquantita&", "chiaverilevazione=" & R & "&"})), {"azione=versaquantita&", "confermato=true"}))
            Assert.Equal(InLavorazione - 40D, CDec(Versamenti("Giacenza", "QUANTITAINLAVORAZIONE")))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'ABILITACORREZIONI', 'true')")
            Dim Finestra = Operazioni(Clic(Scheda(Dettagli), {"azione=modificaversamenti&", "chiaverilevazione=" & R & "&"}))
            Dim Html = Operazioni(Clic(Finestra, {"azione=eliminaversamento&"}))
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_vers WHERE CHIAVERILEVAZIONE=?", R)) = 0 AndAlso Clic(Html, "script").Contains("tab=dettagli&"), Finestra & Html & Log())
            Assert.Equal(InLavorazione, CDec(Versamenti("Giacenza", "QUANTITAINLAVORAZIONE")))
        Finally
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='ABILITACORREZIONI'")
        End Try
    End Sub

    <Fact>
    Public Sub DefectIsPickedInTheRecordingWindow()
        Sql("INSERT INTO an_prz_difetti (CODICE, DESCRIZIONE, DITTA) VALUES ('DBAVA', 'Bava sullo stampo', '01'), ('DRIGA', 'Rigatura', '01')")
        Try
            Dim KR = OrdineRilevato("990063"), K = KR(0), R = KR(1)
            Dim Dettagli = TabInModifica(K, "dettagli")
            Dim Finestra = Operazioni(Clic(Scheda(Dettagli), {"azione=modificarilevazione&", "chiaverilevazione=" & R & "&"}))
            Finestra = Operazioni(Clic(Finestra, {"azione=modificarilevazione&", "confermato=aggiungidifettosita"}))
            Dim Ricerca = Regex.Replace(Regex.Match(HttpUtility.HtmlDecode(Finestra), "AutoCompleteText\('[^']*RicercaDifettositaNuo1','[^']*','(.*?)',500").Groups(1).Value, "'\+encodeURIComponent\('([^']*)'\)\+'", "$1")
            Dim Proposte = HttpUtility.HtmlDecode(Schermo(New PopUpRicerca.PopupGenerico, "app=PopupRicerca&page=1&azione=autocomplete&valtext=bava" & Ricerca))
            Dim Scelta = Regex.Match(Proposte, "RicercaDifettositaNuo1_Hidden'\)\.value='([^']*)'").Groups(1).Value
            Assert.True(Scelta = "DBAVA" AndAlso Not Proposte.Contains("DRIGA"), Proposte & Log())
            Dim Html = Operazioni(Clic(Finestra, {"azione=modificarilevazione&", "confermato=true"}, New Dictionary(Of String, String) From {{"RicercaDifettositaNuo1_Hidden", Scelta}, {"TextNumDifNuo1", "3"}}))
            Assert.True(CInt(Sql("SELECT COALESCE(SUM(NUMERODIFETTOSITA), 0) FROM dt_ordprz_dif WHERE CHIAVERILEVAZIONE=? AND CODICEDIFETTOSITA='DBAVA'", R)) = 3, Html & Log())
            Html = Scheda(Clic(Scheda(Dettagli), {"azione=visualizzadifettosita&"}))
            Assert.True(Html.Contains("DBAVA - Bava sullo stampo"), Html & Log())
        Finally
            Sql("DELETE FROM dt_ordprz_dif WHERE CODICEDIFETTOSITA IN ('DBAVA', 'DRIGA')") : Sql("DELETE FROM an_prz_difetti WHERE CODICE IN ('DBAVA', 'DRIGA')")
        End Try
    End Sub

    ' The lot-recovery window of an order's recording shows its table: the order's lot search.
    <Fact>
    Public Sub LotRecoveryWindowShowsItsTable()
        Dim KR = OrdineRilevato("990020"), K = KR(0), R = KR(1)
        Dim Html = Operazioni(App & "2&azione=selezionalottirecupero&chiaveordine=" & K & "&chiaverilevazione=" & R & "&container2=C2")
        Assert.True(Html.Contains("Indicare i lotti da recuperare") AndAlso Html.Contains("RicercaLotto"), Html & Log())
    End Sub
End Class
