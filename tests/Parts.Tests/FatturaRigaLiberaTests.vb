' 001 invoice free rows: with free rows enabled (RIGHELIBERE), the row window's kind list offers "classicalibera" (5); its window
' takes the row's text in the description box (the free row of the Classica window, RigaManodopera) and its Conferma adds the row;
' so does "Solo valore libera" (3), the free amount-only row of the Solo valore window; a product row of a product with no minimum
' lot but the multiples flag set is added as any other.
Public Class FatturaRigaLiberaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale, numbering, VAT A22, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        ' Invokes a non-public Shared helper of FattureAltriJobsTests by name through reflection;
        ' the result is Object and the caller casts it.
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub FreeRowIsAddedFromTheCardsRowWindow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            ' Each test makes its own invoice number (FTA/2812, FTA/2835, FTA/2861) from a freshly
            ' staged delivery note row.
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2812", ""))
            ' Both rights go in one insert; without RIGHELIBERE the kind list would not offer the
            ' free kinds this test picks.
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'RIGHELIBERE', 'true')")
            ' The card is switched to edit mode first; the rows table rendered next is the one
            ' whose toolbar holds the add link.
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=inseriscirigalibera"}), L)
            ' Clic with the control's name and value 5 stands for changing the kind list, and the
            ' window comes back drawn for that kind.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "5"}}), L)
            ' Description, quantity 2 and price 15 typed; the description box carries the free
            ' row's text, with no product code.
            Dim Digitati As New Dictionary(Of String, String) From {{"_TextProdotto", "Montaggio in cantiere"}, {"_TextModificaQuantita", "2"}, {"_TextModificaPrezzo", "15"}}
            Dim Conferma = Clic(Html, {"confermato=true"}, Digitati)
            ' Checks the confirm's query before it is sent, so a failure here points at the
            ' window's form rather than the save.
            Assert.True(Conferma.Contains("tiporiga=5") AndAlso Conferma.Contains("prodotto=Montaggio"), Conferma & vbLf & Html)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Conferma, L)
            ' Exactly one row of kind 5 with that text; a duplicate save would fail the count.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND TIPORIGA=5 AND DESCRIZIONEARTICOLO='Montaggio in cantiere'", K)) = 1, Conferma & vbLf & Html & Log())
        Finally
            ' Removes the rows setup through Pulisci and both rights granted above.
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE', 'RIGHELIBERE')")
        End Try
    End Sub

    <Fact>
    Public Sub FreeAmountRowIsAddedFromTheCardsRowWindow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2835", ""))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'RIGHELIBERE', 'true')")
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=inseriscirigalibera"}), L)
            ' Kind 3 redraws the window for the amount-only row.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "3"}}), L)
            ' Only a description and a price of 12, no quantity, as an amount-only row takes.
            Dim Conferma = Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextProdotto", "Contributo trasporto"}, {"_TextModificaPrezzo", "12"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Conferma, L)
            ' Exactly one row of kind 3 with the typed description.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND TIPORIGA=3 AND DESCRIZIONEARTICOLO='Contributo trasporto'", K)) = 1, Conferma & vbLf & Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE', 'RIGHELIBERE')")
        End Try
    End Sub

    <Fact>
    Public Sub ProductRowWithNoMinimumLotIsAddedWithMultiplesOn()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2861", ""))
            ' The product has no minimum lot (0) but the flag for multiples of it set: any quantity is allowed.
            Sql("UPDATE an_prod SET LOTTOMINIMO=0, UTILIZZAMULTIPLILOTTOMIN='True' WHERE CODICE='ART-DA1'")
            ' Only GESTISCIFATTURE here: the kind list is not changed, so the window posts its
            ' default kind.
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=inseriscirigalibera"}), L)
            ' Quantity 7, price 10 and VAT code A22 for product ART-DA1; 7 would fail a multiples
            ' check on any lot above 1.
            Dim Conferma = Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"RicercaProdotto_Hidden", "ART-DA1"}, {"TextModificaQuantita", "7"}, {"TextModificaPrezzo", "10"}, {"RicercaIva_Hidden", "A22"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Conferma, L)
            ' The row is saved with the quantity as typed, 7, not rounded to a lot.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND CODICEARTICOLO='ART-DA1' AND QUANTITA=7", K)) = 1, Conferma & vbLf & Html & Log())
        Finally
            ' Clears the setup with Pulisci and the one right granted.
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub
End Class
