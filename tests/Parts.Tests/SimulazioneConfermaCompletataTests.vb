' 006 page 8, the simulation's Conferma: the confirming job launched (the installation's program, here one that does nothing), its
' progress polled; once the job has ended, the completion window's OK reloads the page's calendar.
Public Class SimulazioneConfermaCompletataTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniTests

    Sub New()
        Sql("INSERT INTO an_backgroundtask (CODICE, DESCRIZIONE, PERCORSO) VALUES ('ConfirmProgrProduz', 'Conferma simulazione', '/bin/true')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_jobmonitor WHERE CODICEJOB='ConfirmProgrProduz'") : Sql("DELETE FROM an_backgroundtask WHERE CODICE='ConfirmProgrProduz'")
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub CompletedConfirmationReloadsTheCalendar()
        Dim Pagina = Function(Query As String) Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, Query, Post:=True)
        Dim Calendario = Pagina("app=GestioneOrdiniProduzione&page=8&azione=caricatabella&impiantoprod=PRESSA1&anno=" & Today.Year & "&mese=" & Today.Month & "&container1=C1&container2=C2&container3=C3")
        ' The toolbar's Conferma (its day lists read by jQuery UI's sortable, here empty), then the question's Yes.
        Dim Tasto = HttpUtility.HtmlDecode(Regex.Match(Calendario, "onclick=""([^""]*azione=confermasimulazioneprogprod&[^""]*)""").Groups(1).Value)
        Dim Domanda = Pagina(Clic(Calendario & "<a id=""Prova"" onclick=""" & HttpUtility.HtmlAttributeEncode("var j = function () { return { sortable: function () { return []; } }; };" & Tasto) & """></a>", "Prova"))
        Dim Lancio = Pagina(Clic(Calendario & Domanda, {"azione=confermasimulazioneprogprod&", "confermato=true"}))
        Dim Avanzamento = Clic(Lancio, {"azione=confermasimulazioneprogprod_agg&"})
        Assert.True(Avanzamento <> "", Lancio & Log())
        ' The job's program has ended: the next poll draws the completion window.
        Sql("UPDATE pw_jobmonitor SET STATOJOB=2 WHERE CODICEJOB='ConfirmProgrProduz'")
        Dim Completato = Pagina(Avanzamento)
        Dim Ok = Clic(Calendario & Completato, "WindowProcessoCompletato_Ok")
        Dim Html = Pagina(Ok)
        Assert.True(Clic(Html, {"azione=caricatabella&", "container1=C1&"}) <> "", Ok & vbLf & Html & Log())
    End Sub
End Class
