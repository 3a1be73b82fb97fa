' 001 pro-forma deleted from its card (page 9, edit mode): the delete window's Yes removes it and reopens the pro-forma search
' (page 8), which says in words that the pro-forma is gone.
Public Class ProformaEliminaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' By a user whose group manages pro-formas and asks for confirmation messages (MESSAGGIOCONFERMA).
    <Fact>
    Public Sub DeletedProformaIsReportedInWords()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'MESSAGGIOCONFERMA', 'true')")
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0731"))
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=passamodalitamodifica&chiavefattura=" & K & "&container1=C1&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=annullafatturaproforma&"}), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=annullafatturaproforma&", "confermato=true"}), L, True)
            Html = Schermo(New GestioneFattureVendita.RicercaFattureProforma, Clic(Html, "script", "informazioni="), L, True)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_head WHERE CHIAVE=?", K)) = 0 AndAlso Html.Contains("Fattura proforma eliminata"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTUREPROFORMA', 'MESSAGGIOCONFERMA')")
        End Try
    End Sub
End Class
