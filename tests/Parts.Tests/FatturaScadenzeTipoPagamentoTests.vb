' 001 invoice due dates: each due date the invoice gets from its payment mode keeps the mode's payment type (a code of the payment
' types, an_modpag_tipo) and its sign, which the card's due dates and the customer's ledger show and carry on.
Public Class FatturaScadenzeTipoPagamentoTests
    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT, payment mode TSTAB, delivery note row of 3 x 10).
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub DueDateKeepsThePaymentTypeOfItsMode()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            ' The payment type of the payment mode, as a user enters them.
            Sql("INSERT INTO an_modpag_tipo (CODICE, DESCRIZIONE, DITTA) VALUES ('BBA', 'Bonifico bancario altri', '01')") : Sql("UPDATE an_modpag SET TIPOLOGIAPAGAMENTO='BBA' WHERE CODICE='TSTAB'")
            Dim K = CInt(Altri("FatturaDaTransito", L, Kr, "FTA/3303", ""))
            Assert.Equal("BBA/+", CStr(Sql("SELECT GROUP_CONCAT(CONCAT(TIPOPAGAMENTO, '/', SEGNO)) FROM dt_fatven_scad WHERE CHIAVEFATTURA=?", K)))
        Finally
            Sql("DELETE s FROM dt_fatven_scad s JOIN dt_fatven_head h ON h.CHIAVE=s.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTA'")
            Altri("Pulisci") : Sql("DELETE FROM an_modpag_tipo WHERE CODICE='BBA'")
        End Try
    End Sub
End Class
