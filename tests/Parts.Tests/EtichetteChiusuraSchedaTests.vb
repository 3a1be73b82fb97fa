' 014 labels window opened from a document card: closing it drops the pending labels and takes the browser back to the card
' of the same document (the card's key travels in the window's links).
Public Class EtichetteChiusuraSchedaTests

    ' An invoice card's labels tab opens a row's labels window; its close reloads page 6 on that invoice.
    <Fact>
    Public Sub ClosingTheLabelsWindowReturnsToTheInvoiceCard()
        Dim KF = FattureTests.NuovaFattura("TST-C14")
        FattureTests.NuovaRiga(KF, "ART-C14", "Rondella", 10)
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, MODULO, ABILITATO) VALUES ('01', 'AMMINISTRAZIONE', '', 'GestioneFattureVendita', 'GESTIONEETICHETTE', 'true')")
        Dim Scheda = Function(Q As String) Schermo(New GestioneFattureVendita.SchedaFattura, Q, Nothing, True)
        Try
            Dim Html = Scheda("app=GestioneFattureVendita&page=6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & KF)
            Html = Scheda(Clic(Scheda(Clic(Html, {"tab=etichette&"})), {"azione=caricatabella&"}))
            Dim Tab = Schermo(New GestioneEtichette.GestioneEtichette, Clic(Html, {"app=GestioneEtichette&"}), Nothing, True)
            Dim Finestra = Schermo(New GestioneEtichette.OperazioniEtichette, Clic(Tab, {"azione=generaetichetteperrigadocumento&"}), Nothing, True)
            Dim Ritorno = Chiudi(Finestra, "windownuovaetichettaperrigadocumento")
            Assert.True(Ritorno.StartsWith("app=GestioneFattureVendita&page=6&") AndAlso Ritorno.Contains("&chiavefattura=" & KF & "&"), Ritorno)
            Dim SchedaRicaricata = Scheda(Clic(Schermo(New GestioneFattureVendita.SchedaFattura, Ritorno), {"azione=caricatabella&"}))
            Assert.True(SchedaRicaricata.Contains("TST-C14"), Ritorno & vbLf & SchedaRicaricata & Log())
        Finally
            Sql("DELETE FROM pw_accessi_mod WHERE PROGRAMMA='GestioneFattureVendita' AND MODULO='GESTIONEETICHETTE'")
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub
End Class
