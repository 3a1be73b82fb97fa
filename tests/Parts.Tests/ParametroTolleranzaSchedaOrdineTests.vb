' 006 a machine parameter entered on a press-mould-compound combination (page 7) with the "-" tolerance of its window, the
' combination assigned to an order (page 2): the order card's combination tab (page 6) shows the parameter's tolerance as "-".
Public Class ParametroTolleranzaSchedaOrdineTests
    Implements IDisposable
    ''' <summary>
    ''' Query prefix for page 7, the combinations screen.
    ''' </summary>
    Private Const Pm = "app=GestioneOrdiniProduzione&page=7&azione="
    ''' <summary>
    ''' Provides the products and PTEMP and removes the combination and order rows afterwards.
    ''' </summary>
    Private ReadOnly Base As New ParametriMacchineTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub MinusToleranceIsShownOnTheOrderCard()
        Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Pm & "inserisciabbinamento&confermato=true&prodotto=PRD-OP1&stampo=STM-PM1&pressa=PRESSA1&mescola=MSC-PM1")
        ' Returns 0 if the insert above wrote no row.
        Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_stamppresmesc WHERE STAMPO='STM-PM1' AND PRESSA='PRESSA1'"))
        Dim Finestra = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Pm & "gestioneabbinamento_parametri&chiavecombinazione=" & K & "&parametro=PTEMP&container2=c2")
        ' Value of the "-" option in the tolerance-type dropdown, or empty if no such option
        ' exists. The assert checks it is not empty.
        Dim Meno = Regex.Match(Finestra, "<option value=""(\d+)"">-</option>").Groups(1).Value
        Dim Valori As New Dictionary(Of String, String) From {{"TextValore1", "180,5"}, {"TextTolleranza", "2"}, {"DropTipoTolleranza", Meno}, {"RicercaParametro_Hidden", "PTEMP"}}
        ' The page's search boxes, outside the window, hold nothing.
        For Each Campo In {"CercaProdotto", "CercaStampo", "CercaPressa", "CercaMescola", "CercaFornitore"} : Valori.Add("Ricerca" & Campo & "_Hidden", "") : Next
        ' The window's own confirm button posts 180,5 with tolerance 2 and tolerance type "-".
        Dim Html = Schermo(New GestioneOrdiniProduzione.AssegnaParametriMacchine, Clic(Finestra, "ButtonConferma", "", Valori))
        Dim O = OrdiniTests.NuovoOrdine("990093")
        ' Order 990093 receives the combination, and with it the parameter just saved.
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=inseriscicombinazione&azione2=inseriscicombinazione&chiavecombinazione=" & K & "&stampo=STM-PM1&chiavedettaglio=1&risposta1=true&risposta2=true&risposta3=false&chiaveordine=" & O)
        Dim Scheda = Schermo(New GestioneOrdiniProduzione.SchedaOrdine, "app=GestioneOrdiniProduzione&page=6&azione=caricatabellastampipressemescole&chiaveordine=" & O)
        Assert.True(Meno <> "" AndAlso Scheda.Contains("Temperatura stampo"), Right(Html, 300) & Right(Scheda, 600) & Log())
        ' The "-" tolerance type appears before the value 2.
        Assert.Contains(" - 2", Scheda)
    End Sub
End Class
