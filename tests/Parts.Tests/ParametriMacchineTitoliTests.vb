' 006 machine parameters (page 7): the combination window is headed by its own job, as the page's add button opens it.
Public Class ParametriMacchineTitoliTests

    <Fact>
    Public Sub InsertWindowIsHeadedAsTheCombinationOfMachineParameters()
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, "app=GestioneOrdiniProduzione&page=7&azione=inserisciabbinamento&container2=c2")
        Assert.True(Html.Contains(">Abbina parametri macchine<"), Right(Html, 400) & Log())
        Assert.DoesNotContain("Copia abbinamento", Html)
    End Sub
End Class
