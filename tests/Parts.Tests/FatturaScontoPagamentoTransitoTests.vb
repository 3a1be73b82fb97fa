' 001 invoice made from staged rows with a payment discount on the rows (the staging window's kind "Righe"): each staged row
' carries its share of the discount, and the invoice's VAT is worked out on the rows net of it.
Public Class FatturaScontoPagamentoTransitoTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode TSTAB, a delivery note row of 3 x 10).
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub StagedRowTakesItsPaymentDiscount()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & Kr, L)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR", L)
            Dim Righe = Regex.Match(Html, "<option[^>]*value=""(-?\d+)""[^>]*>Righe</option>").Groups(1).Value
            Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", "0302"}, {"_RicercaModalitaPagamento_Hidden", "TSTAB"}, {"_TextScontoPagamento", "2"}, {"_DropTipoScontoPagamento", Righe}}), L)
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTA/0302'"))
            ' 30 less 2% is 29.40, whose VAT at 22% is 6.47.
            Assert.Equal("0.60 6.47", CStr(Sql("SELECT CONCAT_WS(' ', ROUND(r.VASCONTOPAG, 2), ROUND(h.TOTALEIMPOSTE, 2)) FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.CHIAVE=?", K)))
        Finally
            Altri("Pulisci")
        End Try
    End Sub
End Class
