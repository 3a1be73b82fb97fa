' 001 invoice and pro-forma prints whose layout (MODALITASTAMPA) reads its words from the English dictionary, from the preview
' button: the BRATALOR invoice, and the VELVORO pro-forma of a foreign customer, head their fields and columns in English words.
Public Class StampeFattureIngleseTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, delivery note row of ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub EnglishLayoutsPrintWords()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Dim Kr = CInt(Altri("PreparaRigaDDT"))
        Sql("INSERT INTO an_nazioni (CODICE, DESCRIZIONE, CODICEVALUTA, CODICELINGUA, ISO3166, UE) VALUES ('54', 'Germania', 'EUR', 'DE', 'DE', 1)")
        Sql("UPDATE an_enti SET NAZIONE=54 WHERE CODICE='CLTSTA'")
        Dim K = CInt(Altri("FatturaDaTransito", L, Kr, "FTA-0901", ""))
        L.ParametriAziendali("MODALITASTAMPA") = "BRATALOR"
        Dim Inizio = Now.AddSeconds(-1)
        Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K, L)
        Dim Fattura = TestoPdf(Inizio)
        Dim Kp = CInt(Altri("NuovaProforma", L, "PFA-0902"))
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & Kp & "&tiporiga=1&prodotto=ART-DA1&quantita=7&quantitavendita=7&prezzo=10&iva=A22", L)
        L.ParametriAziendali("MODALITASTAMPA") = "VELVORO"
        Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabella&chiavefattura=" & Kp & "&container2=C2", L)
        Inizio = Now.AddSeconds(-1)
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=anteprimapdf"}), L)
        Dim Proforma = TestoPdf(Inizio)
        Assert.True(Fattura.Contains("Invoice number") AndAlso Fattura.Contains("Customer") AndAlso Not Fattura.Contains("htpdoc_"), Fattura & Log())
        Assert.True(Proforma.Contains("Product description") AndAlso Proforma.Contains("Appearance of goods") AndAlso Not Regex.IsMatch(Proforma, "(htpdoc|head|report)_"), Proforma & Log())
    End Sub
End Class
