' Jobs that rest on a table, a column type or a seeded setting: the 006 order search list's toolbar, the 006 barcode
' picking window, the 001 pro-forma header window and notes tab, the 001 invoice description row of a customer without VAT code.
Public Class TabelleSeedJobsTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' A setup function of the named test class, called as it is.
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' With GESTISCIORDINE granted, the order search list in closing mode draws its toolbar: the mass functions' menu and the desktop button.
    <Fact>
    Public Sub OrderSearchListDrawsItsToolbarWithTheMassMenu()
        Using New OrdiniTests
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'GESTISCIORDINE', 'true')")
            Try
                Dim Html = Schermo(New GestioneOrdiniProduzione.RicercaOrdini, "app=GestioneOrdiniProduzione&page=5&azione=caricatabella&modalitaricerca=perchiusuraordini&container1=C1&container2=C2&container3=C3")
                Assert.True(Html.Contains("ButtonPlugin") AndAlso Html.Contains("versaordini") AndAlso Clic(Html, {"azione=tornaadesktop&"}) <> "", Html & Log())
            Finally
                Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='GESTISCIORDINE'")
            End Try
        End Using
    End Sub

    ' A customer without VAT code of its own (no financial parameters, the company's nation): the description row takes the company's
    ' VAT code, which the login reads from an_aziende.IVA as the site's login does, and the seed names.
    <Fact>
    Public Sub DescriptionRowOfACustomerWithoutVatCodeTakesTheCompanys()
        Dim L = Login() : L.IVAAzienda = CStr(Sql("SELECT IVA FROM an_aziende WHERE CODICE=?", L.Azienda))
        Try
            Dim K = CInt(Da(Of FattureAltriJobsTests)("FatturaDaTransito", L, CInt(Da(Of FattureAltriJobsTests)("PreparaRigaDDT")), "FTA/3401", ""))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=inseriscirigalibera"}), L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "4"}}), L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextProdotto", "Trasporto a carico"}}), L)
            Assert.True(Sql("SELECT MAX(CODICEIVA) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND TIPORIGA=4", K) & "" = "22", Html & Log())
        Finally
            Da(Of FattureAltriJobsTests)("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub

    ' The pro-forma card in edit mode, its header tab: the header toolbar's edit window opens with the pro-forma's data (its alternative
    ' address a code, empty when none) and its Conferma saves a change.
    <Fact>
    Public Sub ProformaHeaderWindowSavesAChange()
        Dim L = CType(Da(Of FattureAltriJobsTests)("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Try
            Da(Of FattureAltriJobsTests)("PreparaRigaDDT")
            Dim K = CInt(Da(Of FattureAltriJobsTests)("NuovaProforma", L, "PFA-3401"))
            Dim Html = ProformaSchedaModificaTests.Scheda(L, App & "9&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & K)
            Html = ProformaSchedaModificaTests.Scheda(L, Clic(Html, {"azione=passamodalitamodifica&"}))
            Html = ProformaSchedaModificaTests.Scheda(L, Clic(ProformaSchedaModificaTests.Scheda(L, Clic(Html, {"tab=testata"})), {"azione=caricatabella&"}))
            Html = ProformaSchedaModificaTests.Scheda(L, Clic(Html, {"azione=caricatabellatestata&"}))
            Dim Finestra = ProformaSchedaModificaTests.Operazioni(L, Clic(Html, {"azione=modificatestataproforma&"}))
            Html = ProformaSchedaModificaTests.Operazioni(L, Clic(Finestra, {"azione=modificatestataproforma&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextColli", "3"}, {"_SelDataFattura_Anno", "2024"}, {"_SelDataFattura_Mese", "3"}, {"_SelDataFattura_Giorno", "16"}}))
            Assert.True(CInt(Sql("SELECT COLLI FROM dt_fatpro_head WHERE CHIAVE=?", K)) = 3, Regex.Replace(Html, "<[^>]+>", " ").Substring(Math.Max(0, Regex.Replace(Html, "<[^>]+>", " ").Length - 3000)) & Log())
        Finally
            Da(Of FattureAltriJobsTests)("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub

    ' The pro-forma card in edit mode, its notes tab: the toolbar's new note window's Conferma stores the note with its creation time,
    ' and the tab shows it.
    <Fact>
    Public Sub ProformaNoteShowsInTheNotesTab()
        Dim L = CType(Da(Of FattureAltriJobsTests)("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCINOTE', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'VISUALIZZATAB_NOTE', 'true')")
        Try
            Da(Of FattureAltriJobsTests)("PreparaRigaDDT")
            Dim K = CInt(Da(Of FattureAltriJobsTests)("NuovaProforma", L, "PFA-3402"))
            Dim Tab = Function()
                          Dim H = ProformaSchedaModificaTests.Scheda(L, App & "9&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & K)
                          Dim Modifica = Clic(H, {"azione=passamodalitamodifica&"})
                          If Modifica <> "" Then H = ProformaSchedaModificaTests.Scheda(L, Modifica)
                          H = ProformaSchedaModificaTests.Scheda(L, Clic(ProformaSchedaModificaTests.Scheda(L, Clic(H, {"tab=note"})), {"azione=caricatabella&"}))
                          Return ProformaSchedaModificaTests.Scheda(L, Clic(H, {"azione=caricatabellanote&"}))
                      End Function
            Dim Finestra = ProformaSchedaModificaTests.Operazioni(L, Clic(Tab(), {"azione=inseriscinotatestataproforma&"}))
            ProformaSchedaModificaTests.Operazioni(L, Clic(Finestra, {"azione=inseriscinotatestataproforma&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNota", "Consegna al magazzino B"}}))
            Dim Html = Tab()
            Assert.True(Html.Contains("Consegna al magazzino B"), Regex.Replace(Finestra & Html, "<[^>]+>", " ") & Log())
        Finally
            Da(Of FattureAltriJobsTests)("Pulisci") : Sql("DELETE FROM dt_fatpro_head_note WHERE NOTA='Consegna al magazzino B'")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTUREPROFORMA', 'GESTISCINOTE', 'VISUALIZZATAB_NOTE')")
        End Try
    End Sub

    ' With barcode picking on, the card's bill of materials opens the barcode picking window: a label of the component's lot, scanned,
    ' is stored as a pending scan the window lists; Conferma books it as a picking; the window opened again closes without error.
    <Fact>
    Public Sub BarcodeScanIsStoredConfirmedAndTheWindowClosed()
        Using New OrdiniSchedaModificaTests
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'ABILITAPRELIEVOBARCODE', 'true')")
            Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, DITTA) VALUES ('P', 'LTB34', 'CMP-OJ1', '01')")
            Dim Lotto = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_lotti_head WHERE LOTTOINTERNO='LTB34'"))
            Sql("INSERT INTO dt_lotti_giac (CHIAVETESTATALOTTO, TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, MAGAZZINO, QUANTITADISPONIBILE, DITTA) VALUES (?, 'P', 'LTB34', 'CMP-OJ1', 'MAGT1', 50, '01')", Lotto)
            Sql("INSERT INTO dt_label (CHIAVE, CODICEPRODOTTO, CHIAVETESTATALOTTO, UM, QUANTITA, QUANTITADISPONIBILE, DITTA) VALUES (99341, 'CMP-OJ1', ?, 'PZ', 10, 10, '01')", Lotto)
            Try
                Dim L = CType(Da(Of OrdiniVersamentiTests)("Transito"), StrutturaLogin)
                Dim Operazioni = Function(Q As String) Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Q, L)
                Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990034"))
                Dim D = CInt(Da(Of OrdiniVersamentiTests)("Componente", K))
                Dim Tab = CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "distinta"))
                Dim Distinta = Function() Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Tab, L)
                Dim Finestra = Operazioni(Clic(Distinta(), {"azione=prelievoperproduzioneconbarcode&"}))
                Finestra = Operazioni(Clic(Finestra, "_TextBarCode", "", New Dictionary(Of String, String) From {{"_TextBarCode", "99341"}}))
                Assert.True(CStr(Sql("SELECT GROUP_CONCAT(CONCAT(STATO, ':', QUANTITAPRELEVATA)) FROM dt_lotti_prel_ril WHERE CHIAVEDESTINAZIONE=? AND CHIAVEETICHETTA=99341", D)) = "S:10.000000" AndAlso Finestra.Contains("LTB34"), Regex.Replace(Finestra, "<[^>]+>", " ") & Log())
                Operazioni(Clic(Finestra, "_ButtonConferma"))
                Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_lotti_prel_ril WHERE CHIAVEDESTINAZIONE=? AND STATO='' AND CHIAVEPRELIEVO > 0", D)) = 1, Log())
                Dim Html = Operazioni(Chiudi(Operazioni(Clic(Distinta(), {"azione=prelievoperproduzioneconbarcode&"})), "windowprelievoperproduzioneconbarcode"))
                Assert.True(Not Html.Contains("er_chiusura") AndAlso Clic(Html, "script") <> "", Html & Log())
            Finally
                Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='ABILITAPRELIEVOBARCODE'")
                Sql("DELETE FROM dt_lotti_prel_ril WHERE CHIAVEETICHETTA=99341") : Sql("DELETE FROM dt_lotti_prel WHERE CODICEPRODOTTO='CMP-OJ1'") : Sql("DELETE FROM dt_label WHERE CHIAVE=99341")
                Sql("DELETE FROM dt_lotti_giac WHERE CODICEPRODOTTO='CMP-OJ1'") : Sql("DELETE FROM dt_lotti_head WHERE LOTTOINTERNO='LTB34'")
            End Try
        End Using
    End Sub
End Class
