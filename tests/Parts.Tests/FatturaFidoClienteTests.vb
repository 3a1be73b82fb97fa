' 001 invoice card (page 6): for a customer with a credit limit, the header sums the customer's open exposure (vl_fidi_calc)
' and warns when it goes beyond the limit.
Public Class FatturaFidoClienteTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub CardWarnsOfACustomerBeyondItsCreditLimit()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2851", ""))
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, VALFRANCHIGIA, NOTE, DITTA) VALUES (97285, 'CLIENTE', 'CLTSTA', 20, '', '01')") : Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97285, 'CLIENTE', 'CLTSTA', '', '', '', '01')")
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            Assert.True(K > 0 AndAlso Html.Contains("cliente fuori fido"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_enti_pfin WHERE CODICE=97285") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97285")
        End Try
    End Sub
End Class
