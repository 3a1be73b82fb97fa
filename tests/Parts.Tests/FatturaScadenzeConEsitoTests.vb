' 001 invoice card of an invoice whose due dates have a payment outcome (ESITOPAGAMENTO, written by the accounting side): the card's
' red "scadenze con esito" button opens an information window that says so.
Public Class FatturaScadenzeConEsitoTests
    Private Const App = "app=GestioneFattureVendita&page="

    Private Shared Function Seed(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureCausaliSeedTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub OutcomeButtonExplainsTheDueDatesOutcome()
        Try
            Dim L = CType(Seed("Prepara"), StrutturaLogin)
            Dim N = CStr(Seed("Fattura", L, CInt(Sql("SELECT MIN(CHIAVE) FROM dt_ddtven_rows WHERE NUMERODDT='DDTS/1'"))))
            ' The group's right to see information windows (MESSAGGIOCONFERMA), which the installation grants.
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'MESSAGGIOCONFERMA', 'true')")
            Sql("UPDATE dt_fatven_head SET ESITOPAGAMENTO='V' WHERE NUMEROFATTURA=?", N)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & Sql("SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA=?", N) & "&container1=C1&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=informazioni&"}), L, True)
            Assert.True(Html.Contains("esito di pagamento"), Html & Log())
        Finally
            Seed("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='MESSAGGIOCONFERMA'")
        End Try
    End Sub
End Class
