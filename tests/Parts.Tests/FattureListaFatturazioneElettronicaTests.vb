' The invoice list in its e-invoicing mode (the mode drop-down's "Fatturazione elettronica").
Public Class FattureListaFatturazioneElettronicaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' Finds a private Shared method of FattureAltriJobsTests by its name and invokes it with no
    ''' instance, so these tests reuse that class's setup and cleanup. The result comes back as
    ''' Object, and each caller casts it with CType or CInt. A name that is not found makes
    ''' GetMethod return Nothing, and the call then fails with NullReferenceException. The arguments
    ''' must match the target's parameters in count and type.
    ''' </summary>
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    Private Shared Function Lista(L As StrutturaLogin) As String
        ' Renders the search list afresh on each call, in e-invoicing mode, into containers C1 and
        ' C2. The tests call it again after a change to see the new state instead of reusing an
        ' older page.
        Return Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&modalita=fatturazioneelettronica&container1=C1&container2=C2", L)
    End Function

    ' A new invoice is ticked and its "fattura elettronica" with the questions' Yes queues it for sending; the queue window lists it.
    <Fact>
    Public Sub TickedInvoiceIsQueuedForSending()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            ' PreparaRigaDDT runs first because the invoice is built from the delivery-note row
            ' key it returns. K is the new invoice's key.
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2912", ""))
            ' Grants the invoice-management function to group AMMINISTRAZIONE of company 01. The
            ' Finally deletes this row again.
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Dim Html = Lista(L)
            ' The rows' boxes, in the list's container, ticked.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic("<div id=""C1"">" & Html.Replace("type=""checkbox""", "type=""checkbox"" checked=""checked""") & "</div>", {"azione=fattelettronica&"}), L, True)
            ' The number of questions is not fixed. Each page that still offers a "confermato"
            ' target is answered with Yes until none is left, and a question that kept coming back
            ' would keep the loop running.
            While Clic(Html, {"confermato"}) <> ""
                Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato"}), L, True)
            End While
            ' The failure message joins the last page with the log, so a failed run shows where
            ' the questions stopped.
            Assert.True(CInt(Sql("SELECT STATOFATTELETTRONICA FROM dt_fatven_head WHERE CHIAVE=?", K)) = PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.InCoda, Html & Log())
            ' A fresh list is loaded because the earlier page was rendered before the queueing.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Lista(L), {"azione=codainvio&"}), L, True)
            Assert.True(Html.Contains("FTA/2912"), Html & Log())
        Finally
            ' Empties the whole dt_fattele_queue table, not only this test's row.
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'") : Sql("DELETE FROM dt_fattele_queue")
        End Try
    End Sub

    ' The toolbar's "coda invio" turns red only for a queued invoice whose sending failed.
    <Fact>
    Public Sub QueueButtonIsRedOnlyForAFailedSending()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2913", ""))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Dim F As New PWKernel.FunzioniFattureVendita(L)
            Using C As New OdbcConnection(TestDb.ConnString)
                C.Open()
                ' The invoice key is passed as text, and Nothing is passed for the transaction, so
                ' no commit follows this insert.
                Assert.True(F.InserisciFattureInCodaInvio(C, Nothing, CStr(K), ""), Log())
                ' Checked before the failure is recorded, so a red button seen later can only come
                ' from that change.
                Assert.DoesNotContain("ButtonRedAsteriskBlink", Lista(L))
                ' Marks the queued invoice with False and the state "er_invio", which this test
                ' treats as a failed sending.
                Assert.True(F.ModificaFatturaInCodaInvio(C, K, False, "er_invio", ""), Log())
            End Using
            ' Called after the Using has closed the connection; the list reads the queue state by
            ' its own means.
            Assert.Contains("ButtonRedAsteriskBlink", Lista(L))
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'") : Sql("DELETE FROM dt_fattele_queue")
        End Try
    End Sub

    ' The queue window's delete on a queued invoice, with its question's Yes, takes it out of the queue and back to be sent.
    <Fact>
    Public Sub QueuedInvoiceIsTakenOutOfTheQueue()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2916", ""))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Using C As New OdbcConnection(TestDb.ConnString)
                C.Open()
                ' Queues through the kernel rather than through the list, so the only step under
                ' test is the queue window's delete.
                Assert.True(New PWKernel.FunzioniFattureVendita(L).InserisciFattureInCodaInvio(C, Nothing, CStr(K), ""), Log())
            End Using
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Lista(L), {"azione=codainvio&"}), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=eliminaincoda"}), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}), L, True)
            ' Both conditions must hold: no queue row is left for K, and the header is back at
            ' DaInviare.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fattele_queue WHERE KFATT=?", K)) = 0 AndAlso CInt(Sql("SELECT STATOFATTELETTRONICA FROM dt_fatven_head WHERE CHIAVE=?", K)) = PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.DaInviare, Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'") : Sql("DELETE FROM dt_fattele_queue")
        End Try
    End Sub

    ' The toolbar's zip window takes a range of invoice numbers: an invoice outside it is left out and the zip is offered.
    <Fact>
    Public Sub ZipTakesARangeOfNumbers()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            ' The returned key is not needed. Only the number FTA/2917 matters, because it lies
            ' outside the range posted below.
            Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2917", "")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Lista(L), {"azione=generazip&"}), L, True)
            ' The range FTA/2918 to FTA/2919 leaves FTA/2917 out. The assertion only checks that a
            ' zip link is offered.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_CercaNumeroDa", "FTA/2918"}, {"_CercaNumeroA", "FTA/2919"}}), L, True)
            Assert.True(Html.Contains("mime=zip"), Html & Log())
        Finally
            ' Nothing was queued in this test, so dt_fattele_queue is not cleared.
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub
End Class
