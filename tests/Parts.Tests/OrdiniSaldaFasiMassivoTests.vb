' 006 production-order card (page 6) in edit mode: the phases toolbar's "Salda fasi" opens the window of the order's phases to
' settle; its Conferma, with a phase ticked whose produced quantity is short of its quantity, warns and names the phase.
Public Class OrdiniSaldaFasiMassivoTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.Dispose()
    End Sub

    ' A setup function of the named test class, called as it is.
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' Order of 100 pieces on the storage phase (FSTK, "Stoccaggio prova"), none produced.
    <Fact>
    Public Sub ConfirmWarnsOfThePhaseWithTooLittleProduced()
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990095")), F = CInt(Da(Of OrdiniVersamentiTests)("Fase", K, "FSTK"))
        Dim Html = CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "dettagli"))))
        Dim Apri = Clic(Html, {"azione=saldafasimassivo&"}), Finestra = CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Apri))
        ' The window, drawn in the container its query names, with the phase's box ticked.
        Dim Conferma = Clic("<div id=""" & HttpUtility.ParseQueryString(Apri)("container2") & """>" & Finestra.Replace("kfase=""" & F & """", "kfase=""" & F & """ checked=""checked""") & "</div>", "ButtonConferma")
        Html = HttpUtility.HtmlDecode(CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Conferma)))
        Assert.True(Html.Contains("Attenzione: quantità prodotta insufficiente per saldare la fase Stoccaggio prova"), Finestra & Conferma & Html & Log())
    End Sub
End Class
