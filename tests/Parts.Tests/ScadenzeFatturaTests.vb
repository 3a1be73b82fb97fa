' 001 an invoice's due dates (dt_fatven_scad) as the invoice made from staged rows writes them: they add up to its taxable plus VAT.
Public Class ScadenzeFatturaTests
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub DueDatesAddUpToTaxablePlusVat()
        Dim K = 0
        Try
            K = CInt(Altri("FatturaDaTransito", Altri("LoginAltri"), Altri("PreparaRigaDDT"), "FTA-0701", ""))
            Assert.Equal(36.6D, CDec(Sql("SELECT TOTALE + TOTALEIMPOSTE FROM dt_fatven_head WHERE CHIAVE=?", K)))
            Assert.Equal(36.6D, CDec(Sql("SELECT SUM(IMPORTO) FROM dt_fatven_scad WHERE CHIAVEFATTURA=?", K)))
        Finally
            Sql("DELETE FROM dt_fatven_scad WHERE CHIAVEFATTURA=?", K) : Altri("Pulisci")
        End Try
    End Sub
End Class
