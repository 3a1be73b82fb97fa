' 001 pro-forma rows search (page 11): the product filter's detailed-search button opens the detailed search window, whose
' "inserisci" writes the chosen product into the filter.
Public Class ProformaRigheRicercaDettagliataTests
    Private Const App = "app=GestioneFattureVendita&page="

    <Fact>
    Public Sub DetailedSearchButtonOpensItsWindow()
        Dim Html = Schermo(New GestioneFattureVendita.RicercaRigheFatturaProforma, App & "11")
        Html = Schermo(New GestioneFattureVendita.RicercaRigheFatturaProforma, Clic(Html, "script", "azione=caricatabella"), Nothing, True)
        Dim Q = Clic(Html, "ButtonDetailedSearch", "azione=detailedsearch")
        ' The screen of the page the button posts to (an_app_conf: 3 invoice operations, 10 pro-forma operations).
        Dim Schermata As Control = If(Q.Contains("&page=3&"), New GestioneFattureVendita.OperazioniFatture, CType(New GestioneFattureVendita.OperazioniFattureProforma, Control))
        Html = Schermo(Schermata, Q, Nothing, True)
        Assert.True(HttpUtility.HtmlDecode(Html).Contains("$('RicercaRigheFatturaProforma_RicercaCercaProdotto').value=$('OperazioniFatture_FindProdotto_Hidden').value"), Q & vbLf & Html & Log())
    End Sub
End Class
