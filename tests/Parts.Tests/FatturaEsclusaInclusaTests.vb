' 001 invoice card's e-invoice menu: an invoice excluded from e-invoicing is offered inclusion, which takes it back to the state
' its notifications give (none: Nessuno) and offers exclusion again.
Public Class FatturaEsclusaInclusaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' FatturaCardVociTests' invoice in edit mode (FattureAltriJobsTests' setup, e-invoicing managed) and the setup's own login.
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub ExcludedInvoiceIsIncludedBack()
        Dim L = CType(Da(Of FattureAltriJobsTests)("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Da(Of FatturaCardVociTests)("FatturaInModifica", L, "FTA/4102"))
            Dim Scheda = Function() Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            Dim Conferma = Function(Q As String) Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L, True), "WindowQuestion_Ok"), L, True)
            Dim Html = Conferma(Clic(Scheda(), {"azione=escludifattele"}))
            Dim Card = Scheda()
            Assert.True(Html.Contains("ok_escludifattele") AndAlso Clic(Card, {"azione=escludifattele"}) = "", Html & Card & Log())
            Html = Conferma(Clic(Card, {"azione=includifattele"}))
            Assert.True(Html.Contains("ok_includifattele") AndAlso CInt(Sql("SELECT STATOFATTELETTRONICA FROM dt_fatven_head WHERE CHIAVE=?", K)) = PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.Nessuno, Html & Log())
            Assert.True(Clic(Scheda(), {"azione=escludifattele"}) <> "", Log())
        Finally
            Da(Of FattureAltriJobsTests)("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub
End Class
