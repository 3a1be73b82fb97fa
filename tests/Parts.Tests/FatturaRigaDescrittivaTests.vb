' 001 invoice description rows: on the card in edit mode, the rows toolbar's add button opens the row window, its kind list
' set to "descrittiva" (4) draws the description window, whose Conferma (no VAT field) adds the row and the header keeps its totals.
Public Class FatturaRigaDescrittivaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale, numbering, VAT, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub DescriptionRowIsAddedFromTheCardsRowWindow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2806", ""))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Dim Aggiungi = Clic(Html, {"azione=inseriscirigalibera"})
            Assert.True(Aggiungi <> "", Html & Log())
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Aggiungi, L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "4"}}), L)
            Dim Conferma = Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextProdotto", "Merce resa franco destino"}})
            Assert.True(Conferma.Contains("tiporiga=4") AndAlso Not Conferma.Contains("iva="), Conferma & vbLf & Html)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Conferma, L)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND TIPORIGA=4 AND DESCRIZIONEARTICOLO='Merce resa franco destino'", K)) = 1, Html & Log())
            Assert.Equal(30D, CDec(Sql("SELECT TOTALE FROM dt_fatven_head WHERE CHIAVE=?", K)))
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub
End Class
