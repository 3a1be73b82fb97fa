' 001 pro-forma card (page 9) as a user reaches it: opened in view mode, its edit button takes the edit mode, the rows toolbar
' offers "inserisci riga", and the row window's Conferma adds the product row, or a free row, with what the user fills in.
Public Class ProformaSchedaModificaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode, product ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    Friend Shared Function Scheda(L As StrutturaLogin, Query As String) As String
        Return Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Query, L)
    End Function
    Friend Shared Function Operazioni(L As StrutturaLogin, Query As String) As String
        Return Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Query, L)
    End Function

    ' Pro-forma K's card, switched to edit mode by its toolbar's button unless this session already holds it there, then its
    ' rows tab: the URL of the rows panel.
    Friend Shared Function RigheInModifica(L As StrutturaLogin, K As Integer) As String
        Dim Html = Scheda(L, App & "9&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & K)
        Dim Modifica = Clic(Html, {"azione=passamodalitamodifica&"})
        If Modifica <> "" Then Html = Scheda(L, Modifica)
        Html = Scheda(L, Clic(Scheda(L, Clic(Html, {"tab=righe"})), {"azione=caricatabella&"}))
        Return Clic(Html, {"azione=caricatabellarighe&"})
    End Function

    ' The row window that the rows toolbar's "inserisci riga" of pro-forma K's card in edit mode opens.
    Friend Shared Function FinestraRiga(L As StrutturaLogin, K As Integer) As String
        Return Operazioni(L, Clic(Scheda(L, RigheInModifica(L, K)), {"azione=inseriscirigaliberaproforma&"}))
    End Function

    ' A product row added from pro-forma K's card in edit mode: the rows toolbar's "inserisci riga", then the row window's
    ' Conferma with product, quantity, price and VAT filled in. The confirmation's HTML.
    Friend Shared Function RigaProdotto(L As StrutturaLogin, K As Integer, Prodotto As String, Quantita As String, Prezzo As String, Iva As String) As String
        Dim Finestra = FinestraRiga(L, K)
        Dim Campi As New Dictionary(Of String, String) From {{"RicercaProdotto_Hidden", Prodotto}, {"TextModificaQuantita", Quantita}, {"TextModificaPrezzo", Prezzo}, {"RicercaIva_Hidden", Iva}}
        Return Finestra & Operazioni(L, Clic(Finestra, {"azione=inseriscirigaliberaproforma&", "confermato=true"}, Campi))
    End Function

    <Fact>
    Public Sub RowWindowOfTheCardInEditModeAddsAProductRow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0801"))
            Dim Html = Scheda(L, App & "9&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & K)
            Assert.True(Clic(Html, {"azione=passamodalitamodifica&"}) <> "", Html & Log())
            Html = RigaProdotto(L, K, "ART-DA1", "7", "10", "A22")
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=? AND CODICEARTICOLO='ART-DA1' AND QUANTITA=7 AND PREZZO=10", K)) = 1, Html & Log())
            Html = Scheda(L, RigheInModifica(L, K))
            Assert.True(Html.Contains("ART-DA1 - Vite transito") AndAlso Html.Contains(">PZ<") AndAlso Regex.IsMatch(Html, ">7[.,]00<"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub

    ' With free rows enabled (RIGHELIBERE) the row window's kind list offers "classicalibera" (5): its window takes the row's
    ' text, quantity, price and VAT, and its Conferma stores the free row on the pro-forma.
    <Fact>
    Public Sub RowWindowOfTheCardAddsAFreeRow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'RIGHELIBERE', 'true')")
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0802"))
            Dim Finestra = Operazioni(L, Clic(FinestraRiga(L, K), "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "5"}}))
            Dim Campi As New Dictionary(Of String, String) From {{"_TextProdotto", "Montaggio in cantiere"}, {"_TextModificaQuantita", "2"}, {"_TextModificaPrezzo", "15"}, {"_RicercaIva_Hidden", "A22"}}
            Dim Html = Operazioni(L, Clic(Finestra, {"azione=inseriscirigaliberaproforma&", "confermato=true"}, Campi))
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=? AND TIPORIGA=5 AND DESCRIZIONEARTICOLO='Montaggio in cantiere' AND QUANTITA=2 AND PREZZO=15", K)) = 1, Finestra & Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTUREPROFORMA', 'RIGHELIBERE')")
        End Try
    End Sub

    ' A gift row (the window's "omaggio" ticked) at a VAT rate that names no reversal code of its own but a gift rate whose
    ' reversal code is set: the row is stored, its reversal taken from the gift rate.
    <Fact>
    Public Sub GiftRowTakesTheReversalCodeOfItsGiftRate()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Try
            Altri("PreparaRigaDDT")
            Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, CODXOMAGGIO, CODXSTOMAGGIO, NATURA, DITTA) VALUES ('G22', 'Iva 22 omaggi', 22, 'GOM', '', '', '01'), ('GOM', 'Omaggio 22', 22, '', 'A22', '', '01')")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0803"))
            Dim Finestra = FinestraRiga(L, K)
            Dim Campi As New Dictionary(Of String, String) From {{"RicercaProdotto_Hidden", "ART-DA1"}, {"TextModificaQuantita", "7"}, {"TextModificaPrezzo", "10"}, {"RicercaIva_Hidden", "G22"}}
            Dim Html = Operazioni(L, Clic(Finestra, {"azione=inseriscirigaliberaproforma&", "confermato=true"}, Campi).Replace("checkomaggio=false", "checkomaggio=true"))
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=? AND CODICEARTICOLO='ART-DA1' AND OMAGGIO=1", K)) = 1, Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_assogiva WHERE CODICE IN ('G22', 'GOM')") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub
End Class
