' 001 staging area (page 4): after an action of page 3 the area reloads with its outcome, which it shows in words.
Public Class AreaTransitoMessaggiTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, a delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' The delivery note's rows staged from its add button, then taken out with its delete button and the question's Yes, by a user
    ' whose group asks for confirmation messages (MESSAGGIOCONFERMA).
    <Fact>
    Public Sub RemovedRowsAreReportedInWords()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'MESSAGGIOCONFERMA', 'true')")
        Try
            Altri("PreparaRigaDDT")
            Dim Area = Function(Q As String) Schermo(New GestioneFattureVendita.AreaTransitoRigheFattura, Q, L, True)
            Dim Operazioni = Function(Q As String) Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L, True)
            Dim Html = Area(App & "4&azione=caricatabella&container1=C1&container2=C2&container3=C3&cliefatt=CLTSTA&causale=FA&valuta=EUR")
            Html = Area(Clic(Operazioni(Clic(Html, {"azione=inseriscirigheintransito&"})), "script", "azione=caricatabella"))
            Html = Operazioni(Clic(Operazioni(Clic(Html, {"azione=eliminarighefatturaintransito&"})), "windoweliminarighefattura_Ok"))
            Html = Area(Clic(Html, "script", "informazioni=ok_eliminarighefattura"))
            Assert.True(Html.Contains("Righe della fattura eliminate"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='MESSAGGIOCONFERMA'")
        End Try
    End Sub
End Class
