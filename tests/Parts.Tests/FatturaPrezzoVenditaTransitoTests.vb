' 001 invoice from staged delivery note rows, on the site as the seed's user reaches it: its requests run in the user's culture
' (it-IT, as Default.aspx and ExecuteAjax.aspx set it), in which the sale-unit price the rows carry (PRZVEN) keeps its decimals.
Public Class FatturaPrezzoVenditaTransitoTests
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
End Class
