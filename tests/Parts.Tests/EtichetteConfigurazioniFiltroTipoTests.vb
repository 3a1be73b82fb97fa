' 014 page 6 (label configurations): the list filtered by a type that has no causale table ("Prelievo DDT vendita") keeps its buttons.
Public Class EtichetteConfigurazioniFiltroTipoTests
    ' The type filter's change reloads the list; its search button (as every button of that list) sends its query, which lists the
    ' type's own configuration and not one of another type.
    <Fact>
    Public Sub WithdrawalTypeFilterSearches()
        Sql("INSERT INTO pw_config_xstampa (CHIAVE, TIPOLOGIA, FORMATO, STAMPANTE, COPIE, DITTA, STATO) VALUES (99611, 15, 'F', 'PRT-FT15', 1, '01', ''), (99612, 1, 'F', 'PRT-FT15', 1, '01', '')")
        Try
            Dim Schermo6 = Function(Q As String) Schermo(New GestioneEtichette.GestioneConfigurazioneEtichette, Q, Nothing, True)
            Dim Lista = Schermo6("app=GestioneEtichette&page=6&azione=showtable&container1=C1&container2=C2&container3=C3")
            Lista = Schermo6(Clic(Lista, "DropCercaTipo", "", New Dictionary(Of String, String) From {{"_DropCercaTipo", "15"}}))
            Lista = Schermo6(Clic(Lista, "ButtonCerca"))
            Assert.True(Lista.Contains("ButtonMenu_99611""") AndAlso Not Lista.Contains("ButtonMenu_99612"""), Lista & Log())
        Finally
            Sql("DELETE FROM pw_config_xstampa WHERE CHIAVE IN (99611, 99612)")
        End Try
    End Sub
End Class
