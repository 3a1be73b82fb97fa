' 001 pro-forma in a foreign currency: a product row entered from the card's row window is worth quantity x price in the
' pro-forma's currency (VATOT, the header's TOTALE) and that amount at the header's exchange rate in the company's (VATOTVA,
' TOTALEVALAZIENDA), as a row edited in the same window and the invoice and delivery note rows are.
Public Class ProformaValutaEsteraTotaliTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode, product ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub RowInDollarsKeepsTheProformaCurrencyInItsTotal()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Try
            Altri("PreparaRigaDDT")
            ' The header window's OK with the currency and the rate typed in.
            Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=creafatturaproforma&confermato=true&intestatario=CLTSTA&numerofattura=PFA-0901&datafattura=20240316&causale=FA&valuta=USD&cambio=2&modalitapagamento=TSTAB&datadecorrenza=0", L)
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_head WHERE NUMEROFATTURA='PFA-0901' AND INTESTATARIO='CLTSTA'"))
            ProformaSchedaModificaTests.RigaProdotto(L, K, "ART-DA1", "7", "10", "A22")
            Assert.Equal("70.00 35.00 70.00 35.00", CStr(Sql("SELECT CONCAT_WS(' ', ROUND(r.VATOT, 2), ROUND(r.VATOTVA, 2), ROUND(h.TOTALE, 2), ROUND(h.TOTALEVALAZIENDA, 2)) FROM dt_fatpro_rows r JOIN dt_fatpro_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.CHIAVE=?", K)))
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub
End Class
