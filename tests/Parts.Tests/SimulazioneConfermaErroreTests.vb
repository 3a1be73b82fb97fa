' 006 page 8, the simulation's Conferma where the installation names no program for the confirming job: the calendar reloads with
' an error window that says in words what failed.
Public Class SimulazioneConfermaErroreTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniTests

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the monitor rows of the confirming job's code. Unlike the completed case, this
        ' class inserts no an_backgroundtask row, so the installation names no program for that
        ' job.
        Sql("DELETE FROM pw_jobmonitor WHERE CODICEJOB='ConfirmProgrProduz'")
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub FailedConfirmationSaysWhatFailed()
        Dim Pagina = Function(Query As String) Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, Query, Post:=True)
        Dim Calendario = Pagina("app=GestioneOrdiniProduzione&page=8&azione=caricatabella&impiantoprod=PRESSA1&anno=" & Today.Year & "&mese=" & Today.Month & "&container1=C1&container2=C2&container3=C3")
        Dim Tasto = HttpUtility.HtmlDecode(Regex.Match(Calendario, "onclick=""([^""]*azione=confermasimulazioneprogprod&[^""]*)""").Groups(1).Value)
        ' The anchor's script first defines j as a function returning an object whose sortable
        ' gives an empty array, then runs the toolbar's own script, so Clic on "Prova" evaluates
        ' the Conferma with no day lists.
        Dim Domanda = Pagina(Clic(Calendario & "<a id=""Prova"" onclick=""" & HttpUtility.HtmlAttributeEncode("var j = function () { return { sortable: function () { return []; } }; };" & Tasto) & """></a>", "Prova"))
        Dim Html = Pagina(Clic(Pagina(Clic(Calendario & Domanda, {"azione=confermasimulazioneprogprod&", "confermato=true"})), {"azione=caricatabella&"}))
        ' Singleline lets the lazy group span line breaks, so it takes only the first Message
        ' cell, even when its text wraps.
        Dim Messaggio = Regex.Match(Html, "<td class=""Message"">(.*?)</td>", RegexOptions.Singleline).Groups(1).Value
        Assert.True(Messaggio.Contains("simulazione") AndAlso Not Messaggio.Contains("er_"), Messaggio & vbLf & Html & Log())
    End Sub
End Class
