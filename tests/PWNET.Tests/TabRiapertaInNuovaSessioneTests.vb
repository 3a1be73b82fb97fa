' Over HTTP: a tab (default.aspx?idlogin=N) opened in a new browser session, as after the site restarted, gets its login back from the
' stored session and stops at the licence check as the signed-in session does
Public Class TabRiapertaInNuovaSessioneTests
    <Fact>
    Public Sub TabRiapertaRecuperaIlLogin()
        Dim U = Sito.NuovoUtente()
        Try
            Dim Id = New Sito().Entra(U)
            Dim Nuova As New Sito
            Assert.Contains("Application not registered", Nuova.Leggi("default.aspx?idlogin=" & Id))
            Assert.Contains("TabBrowser TabBrowserSelezionato", Nuova.Ajax("app=headerbrowser&azione=inizializzatab"))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub
End Class
