' 006 page 10 (MES plants): a queued order's change-plant button opens its window, whose Enter key confirms the plant chosen
' there: the order moves to that plant's queue.
Public Class CodaMesCambioImpiantoTests

    ''' <summary>
    ''' Calls T's non-public static method by name through reflection, with Valori as its arguments.
    ''' </summary>
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub QueuedOrderMovesToTheChosenPlant()
        ' Only its Dispose is used, in the Finally block, after this test's own rows are deleted.
        Dim Base As New OrdiniSchedaModificaTests
        For Each P In {"PRESSA35", "PRESSA36"}
            ' Both plants are MES-enabled and each has a configuration row, so the order can sit
            ' in either plant's queue.
            Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, ABILITAMES, DITTA) VALUES (?, 'Pressa MES', 1, '01')", P)
            Sql("INSERT INTO dt_prz_imp_conf (CODICEIMPIANTO, DITTA) VALUES (?, '01')", P)
        Next
        Try
            Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990059"))
            ' A new phase is released on PRESSA35, the queue the order starts in before the move.
            Da(Of OrdiniJobsTests)("Rilascia", K, CInt(Da(Of OrdiniJobsTests)("AggiungiFase", K)), "PRESSA35")
            Dim Op = Function(Query As String) Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Query, Nothing, True)
            Dim Mes = Schermo(New GestioneOrdiniProduzione.GestioneMES, "app=GestioneOrdiniProduzione&page=10&azione=caricatabella&container1=C1&container2=C2&container3=C3")
            Dim Finestra = Op(Clic(Mes, {"azione=cambiaimpianto&"}))
            ' The window names, under EnterKey, the control the Enter key fires; Clic is then
            ' handed that id.
            Dim Invio = Regex.Match(Finestra, "'EnterKey':'([^']+)'").Groups(1).Value
            ' The hidden field of the plant lookup carries the chosen plant's code.
            Dim Html = Op(Clic(Finestra, Invio, "", New Dictionary(Of String, String) From {{"RicercaNuovoImpianto_Hidden", "PRESSA36"}}))
            Assert.True(CStr(Sql("SELECT CODIMP FROM dt_prz_imp_queue WHERE KORD=?", K)) = "PRESSA36", Finestra & Html & Log())
        Finally
            ' Queue, configuration and state rows go before the plants they belong to.
            Sql("DELETE FROM dt_prz_imp_queue WHERE CODIMP IN ('PRESSA35', 'PRESSA36')") : Sql("DELETE FROM dt_prz_imp_conf WHERE CODICEIMPIANTO IN ('PRESSA35', 'PRESSA36')")
            Sql("DELETE FROM dt_prz_imp_state WHERE CODICE IN ('PRESSA35', 'PRESSA36')") : Sql("DELETE FROM an_prz_impianti WHERE CODICE IN ('PRESSA35', 'PRESSA36')")
            Base.Dispose()
        End Try
    End Sub
End Class
