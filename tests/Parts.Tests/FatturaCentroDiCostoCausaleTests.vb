' 001 invoice from staged delivery note rows: a row's cost centre comes from the first of its sources that names one (the product,
' the customer, the warehouse, the causale, the defaults); a warehouse with no cost centre of its own names none.
Public Class FatturaCentroDiCostoCausaleTests
    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub RowTakesTheCausalesCostCentreWhenItsWarehouseHasNone()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            ' The warehouse the goods left from and the causale's cost centre, as a user enters them.
            Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, DITTA) VALUES ('MAGCC', 'Magazzino centri', '01')")
            Sql("UPDATE dt_ddtven_rows SET MAGAZZINO='MAGCC' WHERE CHIAVE=?", Kr) : Sql("UPDATE an_causaliven SET CENTRODICOSTO='CCA' WHERE CODICE='FA'")
            Dim K = CInt(Altri("FatturaDaTransito", L, Kr, "FTA/3301", ""))
            Assert.Equal("CCA", CStr(Sql("SELECT CENTRODICOSTO FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K)))
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_magazzini WHERE CODICE='MAGCC'")
        End Try
    End Sub
End Class
