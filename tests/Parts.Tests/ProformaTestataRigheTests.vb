' 001 pro-forma rows and their header: a product row entered on the row window (page 10, with the fields its OK button posts)
' brings the header's totals along, and the rows list (page 11) finds the row by its header's holder.
Public Class ProformaTestataRigheTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    ' A pro-forma with one product row of 7 x 10 at 22%, as the row window posts it (quantitavendita repeats the quantity box); returns its key.
    Private Shared Function ProformaConRiga(L As StrutturaLogin, Numero As String) As Integer
        Altri("PreparaRigaDDT")
        Dim K = CInt(Altri("NuovaProforma", L, Numero))
        Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & K & "&tiporiga=1&prodotto=ART-DA1&quantita=7&quantitavendita=7&prezzo=10&iva=A22", L)
        Return K
    End Function

    <Fact>
    Public Sub HeaderTotalsFollowTheAddedRow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = ProformaConRiga(L, "PFA-0701")
            Assert.True(CDec(Sql("SELECT TOTALE FROM dt_fatpro_head WHERE CHIAVE=?", K)) = 70D AndAlso CDec(Sql("SELECT TOTALEIMPOSTE FROM dt_fatpro_head WHERE CHIAVE=?", K)) = 15.4D, Log())
        Finally
            Altri("Pulisci")
        End Try
    End Sub

    <Fact>
    Public Sub RowsListFindsTheRowByItsHolder()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = ProformaConRiga(L, "PFA-0702")
            Dim Html = Schermo(New GestioneFattureVendita.RicercaRigheFatturaProforma, App & "11&azione=caricatabella&findintestatario=CLTSTA&cercanumerofattura=PFA-0702", L)
            Assert.True(Html.Contains("Vite transito") AndAlso Html.Contains("chiavefattura=" & K), Html & Log())
        Finally
            Altri("Pulisci")
        End Try
    End Sub
End Class
