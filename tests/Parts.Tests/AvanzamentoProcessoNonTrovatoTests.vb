' 002's progress window as 006 polls a job (azione=aggiornaavanzamento): a key the process monitor does not hold gets the error window.
Public Class AvanzamentoProcessoNonTrovatoTests
    <Fact>
    Public Sub ProcessoNonTrovatoMostraErrore()
        Dim Chiave = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0)+1000 FROM pw_jobmonitor"))
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&container1=C1&container2=C2&azione=aggiornaavanzamento&operazioneorigine=stampa&chiavejob=" & Chiave)
        Assert.True(Html.Contains("WindowErrore") AndAlso Html.Contains("Elaborazione non trovata nel monitor dei processi"), Html & Log())
    End Sub
End Class
