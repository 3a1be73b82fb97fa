' 001 pro-forma print in the ZA01 layout (MODALITASTAMPA), from the card's print button: a pro-forma whose rows run past the
' first page repeats the company heading on every page.
Public Class ProformaStampaTorravexTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering PFA-, VAT A22), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub RowsPastThePageRepeatTheCompanyHeading()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        L.ParametriAziendali("MODALITASTAMPA") = "ZA01"
        Altri("PreparaRigaDDT")
        Dim K = CInt(Altri("NuovaProforma", L, "PFA-0502"))
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('4006381', 'Vite numerata', 'PZ', '01', NOW())") ' the layout prints a check digit of the code
        For i = 1 To 70
            Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & K & "&tiporiga=1&prodotto=4006381&quantita=7&quantitavendita=7&prezzo=10&iva=A22", L)
        Next
        Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
        Dim Inizio = Now.AddSeconds(-1)
        Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=anteprimapdf"}), L)
        Dim F = Directory.GetFiles(Host.Root, "*.pdf", SearchOption.AllDirectories).Where(Function(x) File.GetLastWriteTime(x) >= Inizio).OrderBy(Function(x) File.GetLastWriteTime(x)).LastOrDefault
        Assert.True(F IsNot Nothing, Html & Log())
        Using D = UglyToad.PdfPig.PdfDocument.Open(F)
            Dim Pagine = D.GetPages().Select(Function(p) p.Text).ToList
            Assert.True(Pagine.Count > 1 AndAlso Pagine.All(Function(t) t.Contains("Azienda di prova")), String.Join(" | ", Pagine) & Log())
        End Using
    End Sub
End Class
