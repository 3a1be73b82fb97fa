' 006 order label (the seed's format ETICHETTAORDINE) printed from the orders list's label window: its order number cell is
' headed in words (Numero ordine), not with its dictionary key cut into pieces.
Public Class EtichettaOrdineDidascalieTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests
    ''' <summary>
    ''' Taken one second before the test starts; it is the time handed to TestoPdf.
    ''' </summary>
    Private ReadOnly Inizio As Date = Now.AddSeconds(-1)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The archived prints refer to the configuration, so they are deleted first.
        Sql("DELETE FROM dt_arch_xstampa WHERE KCONFETICH IN (SELECT CHIAVE FROM pw_config_xstampa WHERE STAMPANTE='PRT-EOD')")
        Sql("DELETE FROM pw_config_xstampa WHERE STAMPANTE='PRT-EOD'")
        Base.Dispose()
    End Sub

    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Operazioni(Query As String) As String
        Return CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Query))
    End Function

    <Fact>
    Public Sub OrderLabelHeadsTheOrderNumberInWords()
        ' A label configuration on printer PRT-EOD, one copy, with the seed's order format, so the
        ' label window has a format to print.
        Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container2=C2&azione=aggiungiconfig&confermato=true&tipologia=2&stampante=PRT-EOD&copie=1&formato=ETICHETTAORDINE")
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990037"))
        ' The list is filtered to line LTST and order 990037 in label-printing mode, which gives
        ' its rows the print-label links.
        Dim Elenco = Schermo(New GestioneOrdiniProduzione.RicercaOrdini, "app=GestioneOrdiniProduzione&page=5&azione=caricatabella&cercalineaproduzione=LTST&cercanumeroordine=990037&modalitaetich=stampaetich&container1=C1&container2=C2&container3=C3")
        ' The link must both print a label and carry this order's key.
        Dim Finestra = Operazioni(Clic(Elenco, {"azione=stampaetichetta&", "keyordini=" & K}))
        Dim Html = Operazioni(Clic(Finestra, "ButtonConferma"))
        Dim Testo = TestoPdf(Inizio)
        ' The printed text must hold the order number and the word Numero, and never "report".
        Assert.True(Testo.Contains("990037") AndAlso Testo.Contains("Numero") AndAlso Not Testo.Contains("report"), Testo & Html & Log())
    End Sub
End Class
