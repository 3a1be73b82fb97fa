' Over HTTP: the emergency closure of the site during an update
Public Class ChiusuraDiEmergenzaTests
    <Fact>
    Public Sub ChiusuraDiEmergenzaMostraAggiornamentoInCorso()
        ' Falls back to /srv/pwnet when PWNET_ROOT is unset. The empty file's presence alone is
        ' the signal the site reacts to.
        Dim Segnale = Path.Combine(If(Environment.GetEnvironmentVariable("PWNET_ROOT"), "/srv/pwnet"), "PWNET", "MessaggiIstantanei", "EXITAGGINCORSO")
        File.WriteAllText(Segnale, "")
        Try
            Dim S As New Sito
            Dim Pagina = Regex.Match(S.Leggi("HomePage.aspx"), "window\.location\.href='([^']+)'").Groups(1).Value
            Assert.Equal("systemUpdate.html", Pagina)
            Assert.Contains("Aggiornamento del sistema in corso", S.Leggi(Pagina))
        Finally
            ' Removed in Finally, so a failed assertion does not leave the site closed for the
            ' tests that follow.
            File.Delete(Segnale)
        End Try
    End Sub
End Class
