' 001 invoice with a payment discount taken on the rows: the staging window's discount kind "Righe", then a product row from the
' card's row window; the row carries its share of the discount and the invoice's VAT is worked out on the rows net of theirs.
Public Class FatturaScontoPagamentoRigheTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode TSTAB, product ART-DA1).
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub RowsDiscountLowersTheVat()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            ' The delivery note's row staged, then the staging window's Conferma with 2% of payment discount of the kind "Righe".
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & Kr, L)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR", L)
            Dim Righe = Regex.Match(Html, "<option[^>]*value=""(-?\d+)""[^>]*>Righe</option>").Groups(1).Value
            Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", "0301"}, {"_RicercaModalitaPagamento_Hidden", "TSTAB"}, {"_TextScontoPagamento", "2"}, {"_DropTipoScontoPagamento", Righe}}), L)
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTA/0301'"))
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabellarighe&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=inseriscirigalibera"}), L)
            Dim Campi As New Dictionary(Of String, String) From {{"RicercaProdotto_Hidden", "ART-DA1"}, {"TextModificaQuantita", "7"}, {"TextModificaPrezzo", "10"}, {"RicercaIva_Hidden", "A22"}}
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}, Campi), L)
            ' The new row: 70 less 2% is 68.60; the VAT at 22% is taken on every row net of its discount.
            Assert.Equal("70.00 1.40", CStr(Sql("SELECT CONCAT_WS(' ', ROUND(VATOT, 2), ROUND(VASCONTOPAG, 2)) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND QUANTITA=7", K)))
            Assert.Equal(CDec(Sql("SELECT ROUND(SUM(VATOT - VASCONTOPAG) * 0.22, 2) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K)), CDec(Sql("SELECT TOTALEIMPOSTE FROM dt_fatven_head WHERE CHIAVE=?", K)))
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub

    <Fact>
    Public Sub RowsDiscountLowersTheCustomerPosting()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & Kr, L)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR", L)
            Dim Righe = Regex.Match(Html, "<option[^>]*value=""(-?\d+)""[^>]*>Righe</option>").Groups(1).Value
            Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_concod2", "0301"}, {"_RicercaModalitaPagamento_Hidden", "TSTAB"}, {"_TextScontoPagamento", "2"}, {"_DropTipoScontoPagamento", Righe}}), L)
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTA/0301'"))
            ' The customer owes the rows net of their discount plus the VAT, as the revenue and VAT postings say.
            Assert.Equal(CDec(Sql("SELECT ROUND(SUM(VATOT - VASCONTOPAG), 2) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K)) + CDec(Sql("SELECT TOTALEIMPOSTE FROM dt_fatven_head WHERE CHIAVE=?", K)),
                         CDec(Sql("SELECT ROUND(IMPORTO, 2) FROM dt_fatven_coge WHERE KFATTURA=? AND CONTROPARTITA='' AND CODIVA=''", K)))
        Finally
            Altri("Pulisci")
        End Try
    End Sub
End Class
