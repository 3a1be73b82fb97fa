' 001 invoice from staged delivery note rows, on the site as the seed's user reaches it: its requests run in the user's culture
' (it-IT, as Default.aspx and ExecuteAjax.aspx set it), in which the sale-unit price the rows carry (PRZVEN) and the sale quantity a row's edit posts keep their decimals.
Public Class FatturaPrezzoVenditaTransitoTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub InvoiceRowKeepsTheNotesSalePrice()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin), Cultura = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            Sql("UPDATE dt_ddtven_rows SET PREZZO=10.5, PRZVEN=10.5 WHERE CHIAVE=?", Kr)
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(L.CultureInfo)
            Dim K = CInt(Altri("FatturaDaTransito", L, Kr, "FTA/3302", ""))
            Assert.Equal(10.5D, CDec(Sql("SELECT PRZVEN FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
            Altri("Pulisci")
        End Try
    End Sub

    ' The staged row's edit window (page 3 modificarigaintransito) posts its quantity box as the sale quantity too; typed with a
    ' dot, as the other numeric boxes take it, the row keeps 2.5 in both.
    <Fact>
    Public Sub StagedRowEditKeepsTheSaleQuantitysDecimals()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin), Cultura = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(L.CultureInfo)
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & Kr, L)
            Dim Html = Schermo(New GestioneFattureVendita.AreaTransitoRigheFattura, App & "4&azione=caricatabella&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=modificarigaintransito&"}), L, True)
            Dim Conferma = Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextModificaQuantita", "2.5"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Conferma, L, True)
            Assert.True(CDec(Sql("SELECT QUANTITA FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTA'")) = 2.5D, Conferma & vbLf & Html & Log())
            Assert.Equal(2.5D, CDec(Sql("SELECT QTAVEN FROM dt_fatven_tran WHERE INTESTATARIO='CLTSTA'")))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
            Altri("Pulisci")
        End Try
    End Sub
End Class
