' 001 pre-invoicing from the rows to invoice: a customer's row of page 2's pre-invoice section opens page 4 in that section, whose
' button makes a pre-invoice (the seed's numbering PR-) of the staged rows, not an invoice.
Public Class PrefattureDaRigheDaFatturareTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureCausaliSeedTests (customer CLTSTS, delivery note rows on the seed's causale FT, rights), called as it is.
    Private Shared Function Seed(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureCausaliSeedTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub RowOfThePreInvoiceSectionBecomesAPreInvoice()
        Try
            Dim L = CType(Seed("Prepara"), StrutturaLogin)
            Dim Kr = CInt(Sql("SELECT MIN(CHIAVE) FROM dt_ddtven_rows WHERE NUMERODDT='DDTS/1'"))
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTS&cliefatt=CLTSTS&causale=FT&valuta=EUR&chiavirigheddt=" & Kr, L)
            Dim Html = Schermo(New GestioneFattureVendita.IngressoAreaTransitoRigheFattura, App & "2&azione=showtable&sezione=prefatture&container1=C1&container2=C2&container3=C3", L)
            Dim Q = Clic(Html, {"page=4", "cliefatt=CLTSTS"})
            Html = Schermo(New GestioneFattureVendita.AreaTransitoRigheFattura, Q.Substring(Q.IndexOf("app=")), L)
            Html = Schermo(New GestioneFattureVendita.AreaTransitoRigheFattura, Clic(Html, {"azione=showtable"}), L, True)
            ' The toolbar's button of the section: its window's Conferma with the number it proposes.
            Q = Clic(Html, {"azione=trasformarighefatturaintransito"})
            Assert.True(Q.Contains("&prefattura=true"), Q & vbLf & Html)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaModalitaPagamento_Hidden", "TSTSB"}}), L, True)
            Dim N = Sql("SELECT NUMEROFATTURA FROM dt_fatven_head WHERE INTESTATARIO='CLTSTS' AND PREFATTURA=1") & ""
            Assert.True(Regex.IsMatch(N, "^PR-\d{5}$"), N & vbLf & Html & Log())
        Finally
            Seed("Pulisci")
        End Try
    End Sub
End Class
