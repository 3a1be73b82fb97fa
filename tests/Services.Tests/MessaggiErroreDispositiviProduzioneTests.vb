' ProductionOrder.svc over HTTP: what the production line's devices show when a request cannot be served is the message of the
' production orders' dictionary, in words.
Public Class MessaggiErroreDispositiviProduzioneTests
    <Fact>
    Public Sub ErroriInParole()
        Dim H = {"pw-user", "pwnet"}
        Dim R = Send("GET", "ProductionOrder.svc/CheckSerialNumber?ProductCode=TSMEP&SerialCode=TSMESN", Nothing, H)
        Assert.Equal("true", JsonValue(R.Body, "error"))
        Assert.Contains("""errorDescription"":[""Errore: seriale non trovato""]", R.Body)
        ' the seed user is linked to no employee, so no production plant is found for it
        R = Send("GET", "ProductionOrder.svc/GetProductionOrderStarted?userCode=pwnet", Nothing, H)
        Assert.Contains("""errorDescription"":[""Errore: nessun dipendente collegato all'utente""]", R.Body)
    End Sub
End Class
