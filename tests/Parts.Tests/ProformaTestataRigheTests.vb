' 001 pro-forma rows and their header: a product row entered from the card in edit mode on the row window (its Conferma with
' the fields filled in) brings the header's totals along, and the rows list (page 11) finds the row by its header's holder.
Public Class ProformaTestataRigheTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    ' A pro-forma with one product row of 7 x 10 at 22%, added from its card in edit mode (the user's right to manage
    ' pro-formas given); returns its key.
    Private Shared Function ProformaConRiga(L As StrutturaLogin, Numero As String) As Integer
        Altri("PreparaRigaDDT")
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Dim K = CInt(Altri("NuovaProforma", L, Numero))
        ProformaSchedaModificaTests.RigaProdotto(L, K, "ART-DA1", "7", "10", "A22")
        Return K
    End Function

    <Fact>
    Public Sub HeaderTotalsFollowTheAddedRow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = ProformaConRiga(L, "PFA-0701")
            Assert.True(CDec(Sql("SELECT TOTALE FROM dt_fatpro_head WHERE CHIAVE=?", K)) = 70D AndAlso CDec(Sql("SELECT TOTALEIMPOSTE FROM dt_fatpro_head WHERE CHIAVE=?", K)) = 15.4D, Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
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
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub
End Class
