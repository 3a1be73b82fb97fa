' 001 invoice CONAI exemption: on the card in edit mode, the rows toolbar's "Imposta esenzione CONAI" draws the rows with their
' exemption boxes and the toolbar's Conferma, which stores the exemption of the rows checked.
Public Class FatturaEsenzioneConaiTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub ConaiExemptionIsConfirmedAndStored()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2836", ""))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIESENZIONECONAI', 'true')")
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.SchedaFattura, Clic(Html, {"azione=impostaesenzconai"}), L, True)
            ' The user ticks the row's box, then the toolbar's Conferma.
            Dim Kr = CInt(Sql("SELECT CHIAVE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K))
            Dim Conferma = Clic(Html.Replace("impostaesenzconai=""" & Kr & """", "impostaesenzconai=""" & Kr & """ checked=""checked"""), {"azione=impostaesenzconai", "confermato=true"})
            Assert.True(Conferma.Contains("chiavirighechecked=" & Kr), Conferma & vbLf & Html & Log())
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Conferma, L, True)
            Assert.True(CInt(Sql("SELECT ESENTECONAI FROM dt_fatven_rows WHERE CHIAVE=?", Kr)) = 1 AndAlso Html.Contains("ok_settaesenzconai"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE', 'GESTISCIESENZIONECONAI')")
        End Try
    End Sub
End Class
