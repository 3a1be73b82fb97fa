' 001 down-payment invoice from a sales order (creafatturaaccontodaordinevendita): the header window takes the seed's down-payment
' causale AC (kind A) and its Conferma makes the down-payment invoice on it, numbered with the invoices (FT-).
Public Class FatturaAccontoCausaleSeedTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureCausaliSeedTests (customer CLTSTS, VAT, payment mode, rights), called as it is.
    Private Shared Function Seed(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureCausaliSeedTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub DownPaymentInvoiceOnTheSeedCausale()
        Try
            Dim L = CType(Seed("Prepara"), StrutturaLogin)
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, APPROVATO, BLKCONSEGNE, DITTA) VALUES ('ORDACS/1', 20240301, 'CLTSTS', 'CLTSTS', 'FT', 'TSTSB', 'EUR', 1, 0, '01')")
            Dim Ko = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORDACS/1'"))
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=creafatturaaccontodaordinevendita&chiaveordine=" & Ko & "&intestatario=CLTSTS&cliefatt=CLTSTS&container1=C1&container2=C2&container3=C3", L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaModalitaPagamento_Hidden", "TSTSB"}}), L, True)
            Dim N = Sql("SELECT NUMEROFATTURA FROM dt_fatven_head WHERE INTESTATARIO='CLTSTS' AND CAUSALE='AC'") & ""
            Assert.True(Regex.IsMatch(N, "^FT-\d{5}$"), N & vbLf & Html & Log())
        Finally
            Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE='ORDACS/1'")
            Seed("Pulisci")
        End Try
    End Sub
End Class
