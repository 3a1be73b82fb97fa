' 001 pro-forma print in the VELVORO layout (MODALITASTAMPA), from the card's print button: a pro-forma whose rows run past the
' first page prints its rows table's divider at the break in words.
Public Class ProformaStampaVelvoroTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering PFA-, VAT A22, product ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub RowsPastThePagePrintTheDividerInWords()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        L.ParametriAziendali("MODALITASTAMPA") = "VELVORO"
        Altri("PreparaRigaDDT")
        Dim K = CInt(Altri("NuovaProforma", L, "PFA-0501"))
        For i = 1 To 70
            Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & K & "&tiporiga=1&prodotto=ART-DA1&quantita=7&quantitavendita=7&prezzo=10&iva=A22", L)
        Next
        Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
        Dim Inizio = Now.AddSeconds(-1)
        Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=anteprimapdf"}), L)
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("Segue") AndAlso Not Testo.Contains("report_divider"), Html & Testo & Log())
    End Sub
End Class
