' The invoice list's "Elimina fatture": its window deletes the invoices of a range of numbers.
Public Class FattureEliminaFattureTests
    Private Const App = "app=GestioneFattureVendita&page="

    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' Of two invoices in the range, the one already sent as an e-invoice stays; the other is deleted after the count's question.
    <Fact>
    Public Sub SentInvoiceIsNotDeleted()
        ' The login, the delivery note row, the invoices and the cleanup all come from
        ' FattureAltriJobsTests through Altri.
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            Dim Inviata = CInt(Altri("FatturaDaTransito", L, Kr, "FTA/2914", ""))
            ' The first invoice, FTA/2914, is marked as sent as an e-invoice (Inviato).
            Assert.True(New PWKernel.FunzioniFattureVendita(L).AggiornaStatoTestata(Inviata, PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.Inviato), Log())
            ' Setting the delivery note row's progress back to N lets the same row make the second
            ' invoice.
            Sql("UPDATE dt_ddtven_rows SET AVANZAMENTOFATTURAZIONE='N' WHERE CHIAVE=?", Kr)
            Dim Nuova = CInt(Altri("FatturaDaTransito", L, Kr, "FTA/2915", ""))
            Assert.True(Nuova > 0, Log())
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&container1=C1&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=eliminafatture&"}), L, True)
            ' The range FTA/2914 to FTA/2915 holds both invoices. confermato=true posts the range,
            ' and the next step's confermato2=true answers the count's question.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextNumeroDa", "FTA/2914"}, {"_TextNumeroA", "FTA/2915"}}), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato2=true"}), L, True)
            ' Only the unsent invoice is gone; the sent one still has its head row.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_head WHERE CHIAVE=?", Nuova)) = 0 AndAlso CInt(Sql("SELECT COUNT(*) FROM dt_fatven_head WHERE CHIAVE=?", Inviata)) = 1, Html & Log())
        Finally
            ' This also removes the right added above.
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub
End Class
