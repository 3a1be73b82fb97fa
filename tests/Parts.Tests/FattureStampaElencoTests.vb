' The invoice list's "stampa elenco fatture" (its send-documents mode): a window of filters, then the list printed as a PDF.
Public Class FattureStampaElencoTests
    Private Const App = "app=GestioneFattureVendita&page="

    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' The window names its filters in words; its Conferma with a range of numbers prints the pre-invoice of that range (the list
    ' prints the numbers as numbers, as the pre-invoices' numbering makes them).
    <Fact>
    Public Sub ListOfInvoicesIsPrinted()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "0921", "&prefattura=true&sezione=prefatture")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&sezione=prefatture&modalita=inviodocumenti&container1=C1&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=stampafattureinblocco&", "tipo=elenco"}), L, True)
            Assert.True(Html.Contains(">Data fattura da<") AndAlso Html.Contains(">Numero a<") AndAlso Html.Contains(">Cliente intestatario<"), Html)
            Dim Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_Textnumeroda", "0921"}, {"_Textnumeroa", "0921"}}), L, True)
            Assert.True(Html.Contains("mime=pdf") AndAlso TestoPdf(Inizio).Contains("921"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub
End Class
