' 001 invoice copy: when the payment discount typed in the copy window differs from the one of the customer's payment terms, the
' window's Conferma asks whether to go on, in the dictionary's sentence.
Public Class FatturaCopiaScontoTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT, payment mode TSTAB), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub CopyWindowAsksAboutADifferentPaymentDiscount()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2837", ""))
            Sql("UPDATE an_modpag SET SCONTO=2 WHERE CODICE='TSTAB'")
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, PAPR, MODALITAPAGAMENTO, NOTE, DITTA) VALUES (97283, 'CLIENTE', 'CLTSTA', 0, 'TSTAB', '', '01')") : Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97283, 'CLIENTE', 'CLTSTA', '', '', '', '01')")
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            Dim Finestra = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=copiafattura"}), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Finestra, {"azione=copiafattura", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextScontoPagamento", "0"}}), L, True)
            Assert.True(Html.Contains("Lo sconto pagamento è diverso da quello della modalità di pagamento del cliente. Proseguire?"), Finestra & Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_enti_pfin WHERE CODICE=97283") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97283")
        End Try
    End Sub
End Class
