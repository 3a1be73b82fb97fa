' The invoice card's "Modifica prezzi" window (rows toolbar, card in edit mode).
Public Class FatturaModificaPrezziTests
    Private Const App = "app=GestioneFattureVendita&page="

    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' The window's Conferma posts the mode its radio buttons hold (product prices, the one checked) and sets the product's rows to the
    ' price typed.
    <Fact>
    Public Sub PriceWindowSetsTheProductsPrice()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2911", ""))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=modificaprezziprodotto&"}), L, True)
            Dim Q = Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_RicercaProdotto_Hidden", "ART-DA1"}, {"_TextPrezzo", "12,5"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L, True)
            Assert.True(CDec(Sql("SELECT PREZZO FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K)) = 12.5D, Q & vbLf & Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub
End Class
