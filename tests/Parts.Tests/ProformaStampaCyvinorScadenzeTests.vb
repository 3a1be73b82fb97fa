' 001 pro-forma print in the CYVINOR layout (MODALITASTAMPA), from the card's print button: the footer prints the pro-forma's stored
' instalments (date and amount) and the total to pay.
Public Class ProformaStampaCyvinorScadenzeTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering PFA-, VAT A22, payment mode TSTAB), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub FooterPrintsTheStoredInstalmentsAndTheTotal()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        L.ParametriAziendali("MODALITASTAMPA") = "CYVINOR"
        Altri("PreparaRigaDDT")
        Dim K = CInt(Altri("NuovaProforma", L, "PFA-0601"))
        ' 7 x 12.50 at 22%: 87.50 + 19.25, one instalment of 106.75 on the pro-forma's date.
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & K & "&tiporiga=1&prodotto=ART-DA1&quantita=7&quantitavendita=7&prezzo=12.5&iva=A22", L)
        Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
        Dim Inizio = Now.AddSeconds(-1)
        Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=anteprimapdf"}), L)
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Regex.IsMatch(Testo, "16/03/2024\s*106[.,]75") AndAlso Regex.IsMatch(Testo, "EUR\s*106[.,]75"), Html & Testo & Log())
    End Sub
End Class
