' 001 invoice print through PWReport (MODALITASTAMPA PWREPORT, layout FattureVendita): the down payments entered on the invoice's
' advances window are printed with it (procedure FattureAcconto).
Public Class FattureAccontoStampaTests
    Private Const App = "app=GestioneFattureVendita&page=3&container2=C2&"

    ' The setup of FattureAltriJobsTests (customer, causale, numbering, VAT, delivery note row of ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub InvoicePrintedThroughPWReportCarriesItsDownPayment()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Sql("INSERT INTO an_modpag_tipo (CODICE, DESCRIZIONE, DITTA) VALUES ('BB27', 'Bonifico acconto', '01')")
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA-2701", ""))
            ' The advances window's Conferma for a payment: amount, payment type and date as its fields hold them.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "azione=insertaccontoscad&confermato=true&chiavefattura=" & K & "&valoreacconto=12,5&tipopagamentoacc=BB27&dataacconto=20240318", L)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?", K)) = 1, Right(Html, 300) & Log())
            L.ParametriAziendali("MODALITASTAMPA") = "PWREPORT"
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K, L)
            Dim M = Regex.Match(Html, "file=([^&']+)&mime=pdf")
            Assert.True(M.Success, Right(Html, 300) & Log())
            Using D = UglyToad.PdfPig.PdfDocument.Open(New TelnoVan.TelnoVan(L).DecryptData(M.Groups(1).Value))
                Dim Testo = String.Join(" ", D.GetPages().SelectMany(Function(p) p.GetWords()).Select(Function(w) w.Text))
                Assert.True(Testo.Contains("FTA-2701") AndAlso Regex.IsMatch(Testo, "FattureAcconto.*BB27.*20240318"), Testo & Log())
            End Using
        Finally
            Sql("DELETE FROM dt_fatven_acco WHERE CHIAVEFATTURA IN (SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA='FTA-2701')")
            Altri("Pulisci")
            Sql("DELETE FROM an_modpag_tipo WHERE CODICE='BB27'")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite altri lavori'")
        End Try
    End Sub
End Class
