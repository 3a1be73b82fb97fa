' 001 pro-forma card (page 9): after an action of page 10 the card reopens with its outcome and asks page 10 to show it in words.
Public Class ProformaMessaggiSchedaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode, product ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' A row's "pesi e colli" window of the card in edit mode, confirmed by a user whose group asks for confirmation messages
    ' (MESSAGGIOCONFERMA): the reopened card's message window says so.
    <Fact>
    Public Sub WeightsWindowsOutcomeIsShownInWords()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'MESSAGGIOCONFERMA', 'true')")
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0711"))
            ProformaSchedaModificaTests.RigaProdotto(L, K, "ART-DA1", "7", "10", "A22")
            Dim Html = ProformaSchedaModificaTests.Scheda(L, ProformaSchedaModificaTests.RigheInModifica(L, K))
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=modificapesicolli&"}), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextPeso", "2,5"}}), L, True)
            Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Clic(Html, "script", "informazioni=ok_modificapesicolli"), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=informazioni&"}), L, True)
            Assert.True(Html.Contains("Pesi e colli modificati"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTUREPROFORMA', 'MESSAGGIOCONFERMA')")
        End Try
    End Sub
End Class
