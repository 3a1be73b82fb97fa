' 001 pro-forma of a foreign customer printed from the card's button in the seed's layout (MODALITASTAMPA BASE), which reads its
' words from the English dictionary: the header prints the number, date and customer under English titles, and the rows and totals
' their titles, none as a key.
Public Class ProformaClienteEsteroStampaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering PFA-, VAT A22, product ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub HeaderAndTitlesInEnglish()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Altri("PreparaRigaDDT")
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, CODICEVALUTA, CODICELINGUA, ISO3166, UE) VALUES ('54', 'Germania', 'EUR', 'DE', 'DE', 1)")
        Sql("UPDATE an_enti SET NAZIONE=54 WHERE CODICE='CLTSTA'")
        Dim K = CInt(Altri("NuovaProforma", L, "PFA-0903"))
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & K & "&tiporiga=1&prodotto=ART-DA1&quantita=7&quantitavendita=7&prezzo=10&iva=A22", L)
        Assert.Equal("BASE", CStr(L.ParametriAziendali("MODALITASTAMPA")))
        Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
        Dim Inizio = Now.AddSeconds(-1)
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=anteprimapdf"}), L)
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("PFA-0903") AndAlso Testo.Contains("Cliente Altri Srl") AndAlso Testo.Contains("Invoice number") AndAlso Testo.Contains("Total") AndAlso Not Testo.ToLower.Contains("jalvevio_"), Testo & Log())
    End Sub
End Class
