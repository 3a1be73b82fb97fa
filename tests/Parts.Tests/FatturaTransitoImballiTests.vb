' 001 transit area: a delivery note row staged for invoicing takes its product's packaging group, as the delivery note's own transit
' row does, and the invoice made from it carries that packaging with its capacity.
Public Class FatturaTransitoImballiTests
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub StagedRowTakesTheProductsPackagingOntoTheInvoice()
        Dim K = 0
        Try
            Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            Sql("INSERT INTO an_imballi (CODICE, DESCRIZIONE, CAPACITA, DITTA) VALUES ('GIT', 'Sacchetto transito', 1.5, '01')")
            Sql("INSERT INTO an_prod_imb (CHIAVE, CODICEPRODOTTO, GRUPPOIMBALLO, MODALITAUTILIZZO, NOTA, DITTA) VALUES (9041, 'ART-DA1', 'GIT', '0', '', '01')")
            K = CInt(Altri("FatturaDaTransito", L, Kr, "FTA/4201", ""))
            Assert.True(K > 0, Log())
            Assert.Equal("GIT/1.5/2", CStr(Sql("SELECT CONCAT(i.CODICEGRUPPOIMBALLI, '/', TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM i.CAPACITAIMBALLO)), '/', FORMAT(i.QUANTITAIMBALLI, 0)) FROM dt_fatven_rows_imb i WHERE i.CHIAVEFATTURA=?", K)))
        Finally
            Sql("DELETE FROM dt_fatven_rows_imb WHERE CHIAVEFATTURA=?", K) : Sql("DELETE FROM dt_fatven_tran_imb WHERE CODICEGRUPPOIMBALLI='GIT'")
            Sql("DELETE FROM an_prod_imb WHERE CHIAVE=9041") : Sql("DELETE FROM an_imballi WHERE CODICE='GIT'") : Altri("Pulisci")
        End Try
    End Sub
End Class
