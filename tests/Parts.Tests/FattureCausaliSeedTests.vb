' 001 new invoices and pro-formas on the shipped causali: the new-document windows offer the seed's sales causali (FT, PF) and number
' what they make through the seed's numbering, with the test's own customer, product, VAT and payment mode and no causale of its own.
Public Class FattureCausaliSeedTests
    Private Const App = "app=GestioneFattureVendita&page="

    Private Shared Sub Pulisci()
        Sql("DELETE r FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTS'") : Sql("DELETE FROM dt_fatven_head WHERE INTESTATARIO='CLTSTS'") : Sql("DELETE FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTS'")
        Sql("DELETE r FROM dt_fatpro_rows r JOIN dt_fatpro_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTS'") : Sql("DELETE FROM dt_fatpro_head WHERE INTESTATARIO='CLTSTS'")
        Sql("DELETE FROM dt_ddtven_rows WHERE NUMERODDT='DDTS/1'") : Sql("DELETE FROM dt_ddtven_head WHERE NUMERODDT='DDTS/1'") : Sql("DELETE FROM an_enti WHERE CODICE='CLTSTS'") : Sql("DELETE FROM an_enti_indi WHERE ELEMENTO='CLTSTS'")
        Sql("DELETE FROM an_prod WHERE CODICE='ART-DS1'") : Sql("DELETE FROM an_assogiva WHERE CODICE='S22'") : Sql("DELETE FROM an_modpag WHERE CODICE='TSTSB'")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE','GESTISCIFATTUREPROFORMA')")
    End Sub

    ' The master data a user enters (VAT, payment mode, product, customer with an address), a delivery note with two rows of 3 x 10 on
    ' the seed's invoice causale and the group's rights to manage invoices and pro-formas; returns the login.
    Private Shared Function Prepara() As StrutturaLogin
        Pulisci()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-DS1', 'Vite seed', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, NATURA, DITTA) VALUES ('S22', 'Iva 22 seed', 22, '', '', '01')")
        Sql("INSERT INTO an_modpag (CODICE, DESCRIZIONE, CODTRASM, DITTA) VALUES ('TSTSB', 'Bonifico seed', 'MP05', '01')")
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, PARTITAIVA, DITTA) VALUES ('CLTSTS', 'Cliente Seed Srl', 'Cliente Seed Srl', 'CLIENTE', 'CLTSTS', 82, '01234567897', '01')")
        Sql("INSERT INTO an_enti_indi (CODICE, ELEMENTO, DESCRIZIONE, INDIRIZZO, CIVICO, CAP, LOCALITA, PROVINCIA, NAZIONE, PREDEFINITO, NOTA, DITTA) VALUES ('1', 'CLTSTS', 'Sede', 'Via Seed', '3', '10100', 'Torino', 'TO', '82', 'S', '', '01')")
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, MODALITAPAGAMENTO, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('DDTS/1', 20240310, 2024, 'CLTSTS', 'CLTSTS', 'FT', 'EUR', 'TSTSB', 'N', '01')")
        Dim Kd = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTS/1'"))
        For I = 1 To 2
            Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, AVANZAMENTOFATTURAZIONE, TIPORIGA, DITTA) VALUES (?, 'DDTS/1', 20240310, 'ART-DS1', 'Vite seed', 'PZ', 'PZ', 3, 3, 10, 10, 1, 'EUR', 'FT', 'S22', 'CLTSTS', 'CLTSTS', 'N', 1, '01')", Kd)
        Next
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Dim L = Login() : L.IVAAzienda = "S22"
        Return L
    End Function

    ' An invoice through the new-invoice window of the invoice search page (customer and the seed's causale FT chosen in their popups),
    ' one delivery note row staged and the staging window's Conferma with the number it proposes; returns the invoice's number.
    Private Shared Function Fattura(L As StrutturaLogin, Kr As Integer) As String
        Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&container1=C1&container2=C2", L)
        Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=nuoverighefatturaintransito&"}), L, True)
        Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "RicercaIntestatario_ButtonSearch", "app=PopupRicerca"), L)
        Html = Schermo(New GestioneFattureVendita.OperazioniFatture, FattureFinestreTests.Scegli(Html, Popup, "RicercaIntestatario", "CLTSTS"), L, True)
        ' The causale's popup lists the seed's causale; its accept fills the field, and Conferma (currency chosen) opens the staging area.
        Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "RicercaCausale_ButtonSearch", "app=PopupRicerca"), L)
        Assert.Contains("_RicercaCausale_Hidden&#39;).value=&#39;FT&#39;", Popup)
        Dim Q = Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaCausale_Hidden", "FT"}, {"_RicercaValuta_Hidden", "EUR"}})
        Assert.True(Q.Contains("causale=FT"), Q & vbLf & Html & Log())
        Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L, True)
        Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTS&cliefatt=CLTSTS&causale=FT&valuta=EUR&chiavirigheddt=" & Kr, L)
        Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&intestatario=CLTSTS&cliefatt=CLTSTS&causale=FT&valuta=EUR", L)
        Dim Post = Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaModalitaPagamento_Hidden", "TSTSB"}})
        Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Post, L)
        Dim N = Sql("SELECT NUMEROFATTURA FROM dt_fatven_head WHERE INTESTATARIO='CLTSTS' ORDER BY CHIAVE DESC LIMIT 1")
        Assert.True(N IsNot Nothing AndAlso CInt(Sql("SELECT COUNT(*) FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTS' AND STATO=''")) = 0, Post & vbLf & Html & Log())
        Return CStr(N)
    End Function

    <Fact>
    Public Sub DueFattureNumerateDiSeguitoConLaCausaleDelSeed()
        Try
            Dim L = Prepara()
            Dim Righe = Enumerable.Range(0, 2).Select(Function(i) CInt(Sql("SELECT CHIAVE FROM dt_ddtven_rows WHERE NUMERODDT='DDTS/1' ORDER BY CHIAVE LIMIT 1 OFFSET " & i))).ToList
            Dim N1 = Fattura(L, Righe(0)), N2 = Fattura(L, Righe(1))
            Assert.Matches("^FT-\d{5}$", N1)
            Assert.Equal(CInt(N1.Substring(3)) + 1, CInt(N2.Substring(3)))
        Finally
            Pulisci()
        End Try
    End Sub

    ' The seed's invoice number prints in a layout that names its PDF file by the number: the card's print button in MITETRO.
    <Fact>
    Public Sub FatturaDelSeedStampataNelLayoutMitetro()
        Try
            Dim L = Prepara()
            Dim N = Fattura(L, CInt(Sql("SELECT MIN(CHIAVE) FROM dt_ddtven_rows WHERE NUMERODDT='DDTS/1'")))
            L.ParametriAziendali("MODALITASTAMPA") = "MITETRO"
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & Sql("SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA=?", N) & "&container2=C2", L)
            Dim Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=anteprimapdf"}), L)
            Assert.True(TestoPdf(Inizio).Contains(N), N & vbLf & Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    ' The pro-forma search page's new pro-forma window: the customer and the seed's pro-forma causale PF chosen in their popups, its
    ' Conferma with the number it proposes makes the pro-forma numbered PF-, which the card's print button prints in VELVORO.
    <Fact>
    Public Sub ProformaNumerataConLaCausaleDelSeed()
        Try
            Dim L = Prepara()
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFattureProforma, App & "8&azione=showtable&container1=C1&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=creafatturaproforma&"}), L, True)
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "RicercaIntestatario_ButtonSearch", "app=PopupRicerca"), L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, FattureFinestreTests.Scegli(Html, Popup, "RicercaIntestatario", "CLTSTS"), L, True)
            Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "RicercaCausale_ButtonSearch", "app=PopupRicerca"), L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, FattureFinestreTests.Scegli(Html, Popup, "RicercaCausale", "PF"), L, True)
            Dim Post = Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaModalitaPagamento_Hidden", "TSTSB"}, {"_RicercaValuta_Hidden", "EUR"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Post, L, True)
            Dim N = Sql("SELECT NUMEROFATTURA FROM dt_fatpro_head WHERE INTESTATARIO='CLTSTS' AND CAUSALE='PF'") & ""
            Assert.True(Regex.IsMatch(CStr(N), "^PF-\d{5}$"), Post & vbLf & Html & Log())
            L.ParametriAziendali("MODALITASTAMPA") = "VELVORO"
            Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabella&chiavefattura=" & Sql("SELECT CHIAVE FROM dt_fatpro_head WHERE NUMEROFATTURA=?", N) & "&container2=C2", L)
            Dim Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=anteprimapdf"}), L)
            Assert.True(TestoPdf(Inizio).Contains(CStr(N)), Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub
End Class
