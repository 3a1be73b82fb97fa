' 014 page 2's printer redirection edit window confirmed after the redirection was deleted (from another window): the error
' window says in words that the configuration was not changed.
Public Class EtichetteStampanteModificaTests
    <Fact>
    Public Sub EditOfADeletedRedirectionIsWorded()
        Sql("INSERT INTO pw_config_xstampa_prt (CHIAVE, UTENTE, STAMPANTEORI, STAMPANTE, DITTA, STATO) VALUES (99151, 'pwnet', 'PRT-ORI15', 'PRT-DST15', '01', '')")
        Dim Finestra = Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container1=C1&container2=C2&azione=modificaconfigstamp&chiave=99151")
        Sql("DELETE FROM pw_config_xstampa_prt WHERE CHIAVE=99151")
        Dim Html = Schermo(New GestioneEtichette.OperazioniEtichette, Clic(Finestra, {"azione=modificaconfigstamp&", "confermato=true"}))
        Assert.True(Html.Contains("La configurazione non è stata modificata") AndAlso Not Html.Contains("er_ModificaConfigurazione"), Html & Log())
    End Sub
End Class
