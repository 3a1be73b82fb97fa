' 001 pro-forma with rows at an ordinary VAT rate and at a split-payment rate (the public body pays that VAT itself): each rate's
' VAT is its own, so the header's TOTALEIMPOSTE holds the ordinary rate's VAT whole and TOTALEIMPSPLIT the split-payment one.
Public Class ProformaSplitPaymentImposteTests
    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode, product ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub SplitPaymentRateLeavesTheOtherRatesVatWhole()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Try
            Altri("PreparaRigaDDT")
            Sql("INSERT INTO an_assogiva (CODICE, DESCRIZIONE, ALIQUOTA, SPLITPAYMENT, CODXOMAGGIO, NATURA, DITTA) VALUES ('S22', 'Iva 22 scissione', 22, 100, '', '', '01')")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0911"))
            ProformaSchedaModificaTests.RigaProdotto(L, K, "ART-DA1", "7", "10", "A22")
            ProformaSchedaModificaTests.RigaProdotto(L, K, "ART-DA1", "10", "1", "S22")
            ' 70 at 22% gives 15.40 of VAT; 10 at 22% gives 2.20, all of it split.
            Assert.Equal("80.00 15.40 2.20", CStr(Sql("SELECT CONCAT_WS(' ', ROUND(TOTALE, 2), ROUND(TOTALEIMPOSTE, 2), ROUND(TOTALEIMPSPLIT, 2)) FROM dt_fatpro_head WHERE CHIAVE=?", K)))
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_assogiva WHERE CODICE='S22'") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub
End Class
