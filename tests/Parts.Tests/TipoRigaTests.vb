' The row kinds of sales documents as the program numbers them (TipoRigaCicloAttivo): a product row is 1, the value that
' the row windows post for "classica" and that the readers filtering TIPORIGA=1 look for.
Public Class TipoRigaTests
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' A product row entered on a pro-forma's row window (tiporiga=1) is shown by the pro-forma rows search as a product row.
    <Fact>
    Public Sub ProductRowOfAProformaIsAProductRowForTheRowsSearch()
        Dim L = Altri("LoginAltri")
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0205"))
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, "app=GestioneFattureVendita&page=10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & K & "&tiporiga=1&prodotto=ART-DA1&quantita=2&quantitavendita=2&prezzo=10&iva=A22", L)
            Html = Schermo(New GestioneFattureVendita.RicercaRigheFatturaProforma, "app=GestioneFattureVendita&page=11&azione=caricatabella&cercanumerofattura=PFA-0205", L)
            Assert.True(Html.Contains("ART-DA1 - Vite transito") AndAlso Html.Contains("codice=ART-DA1"), Html & Log())
        Finally
            Altri("Pulisci")
        End Try
    End Sub
End Class
