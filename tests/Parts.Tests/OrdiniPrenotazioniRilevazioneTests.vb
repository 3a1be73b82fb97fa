' 006 production-order card (page 6) in edit mode, on a plant that deposits through reservations (MODALITAVERSAMENTO 1): a
' recording's menu offers its reservations, and page 2's window lists the reservation booked on it.
Public Class OrdiniPrenotazioniRilevazioneTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM dt_ordprz_ril_pren WHERE CHIAVERILEVAZIONE IN (SELECT CHIAVE FROM dt_ordprz_ril WHERE CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE NUMEROORDINE='990016'))")
        Base.Dispose()
    End Sub

    Private Shared Function Da(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(OrdiniSchedaModificaTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' A deposit reservation of 12 screws on the recording, booked by the kernel's own function.
    <Fact>
    Public Sub WindowListsTheRecordingsReservation()
        Dim KR = CType(Da("OrdineRilevato", "990016", 0), Integer()), K = KR(0), R = KR(1)
        Sql("UPDATE an_prz_impianti SET MODALITAVERSAMENTO=1 WHERE CODICE='PRESSA1'")
        Dim P = New PWKernel.FunzioniOrdiniProduzione(Login()).InserisciPrenotazioneRilevazione(PWKernel.FunzioniOrdiniProduzione.TipoPrenotazione.Versamento, R, 0, "CMP-OJ1", 12D, Now, 0, 0, 0)
        Assert.True(P > 0, Log())
        Dim Html = CStr(Da("Scheda", CStr(Da("TabInModifica", K, "dettagli"))))
        Dim Finestra = CStr(Da("Operazioni", Clic(Html, {"azione=visualizzaprenotazioni&", "kril=" & R & "&"})))
        Assert.True(Finestra.Contains("CMP-OJ1 - Vite prova") AndAlso Finestra.Contains("Versamento"), Html & Finestra & Log())
    End Sub
End Class
