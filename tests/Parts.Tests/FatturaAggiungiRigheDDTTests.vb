' 001 invoice card in edit mode: a delivery note only partly invoiced shows, in the rows tab, the button that adds its remaining
' rows to the invoice (page 3 aggiungirighedachiaveddt); on the seed's causale FT, with the test's own master data.
Public Class FatturaAggiungiRigheDDTTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureCausaliSeedTests (customer CLTSTS, product, VAT, payment mode, delivery note DDTS/1 of two rows), called as it is.
    Private Shared Function Seed(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureCausaliSeedTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Scheda(L As StrutturaLogin, Query As String) As String
        Return Schermo(New GestioneFattureVendita.SchedaFattura, Query, L)
    End Function

    <Fact>
    Public Sub PartlyInvoicedDeliveryNoteAddsItsOtherRow()
        Try
            Dim L = CType(Seed("Prepara"), StrutturaLogin)
            Sql("UPDATE dt_ddtven_rows SET MAGAZZINO='SEDE' WHERE NUMERODDT='DDTS/1'") ' its rows leave the seed's warehouse
            Dim N = CStr(Seed("Fattura", L, CInt(Sql("SELECT MIN(CHIAVE) FROM dt_ddtven_rows WHERE NUMERODDT='DDTS/1'"))))
            Dim K = CInt(Sql("SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA=?", N))
            ' The card, its edit button, the rows tab and its rows panel.
            Dim Html = Scheda(L, App & "6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & K)
            Html = Scheda(L, Clic(Html, {"azione=passamodalitamodifica&"}))
            Html = Scheda(L, Clic(Scheda(L, Clic(Html, {"tab=righe"})), {"azione=caricatabella&"}))
            Html = Scheda(L, Clic(Html, {"azione=caricatabellarighe&"}))
            Dim Q = Clic(Html, {"azione=aggiungirighedachiaveddt&"})
            Assert.True(Q <> "", Html & Log())
            ' The delivery note is of another month than the invoice: the question's Yes adds the row.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "WindowQuestion_Ok", "confermatomese"), L, True)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND CODICEARTICOLO='ART-DS1'", K)) = 2, Html & Log())
            Assert.Equal("C", CStr(Sql("SELECT AVANZAMENTOFATTURAZIONE FROM dt_ddtven_head WHERE NUMERODDT='DDTS/1'")))
        Finally
            Seed("Pulisci")
        End Try
    End Sub
End Class
