' 006 page 11, the production scheduling's Legenda button: its window says what the chart's warning icon marks (an order with a
' linked picking list), not its dictionary key cut into pieces.
Public Class LegendaSchedulazioneParoleTests

    <Fact>
    Public Sub LegendNamesTheLinkedPickingListIcon()
        Dim Html = Schermo(New GestioneOrdiniProduzione.SchedulazioneProduzione, "app=GestioneOrdiniProduzione&page=11&container1=c1&container2=c2&container3=c3&azione=caricatabella")
        Dim Finestra = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, {"azione=legendaschedulazione&"}), Post:=True)
        Assert.True(Finestra.Contains("CartelloAttenzione") AndAlso Finestra.Contains("lista di prelievo collegata") AndAlso Not Finestra.Contains("Legenda lista"), Finestra & Log())
    End Sub
End Class
