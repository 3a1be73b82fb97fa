' 006 production-order card (page 6) with the warehouse file (REI_INVIAFILEAMAGA) on: an order with a programme is sent to the
' warehouse queue from the toolbar, the card then offers its removal from the queue, and the removal empties it.
Public Class OrdiniCodaMagazzinoTests
    Implements IDisposable
    Private Const App = "app=GestioneOrdiniProduzione&page="
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Sub New()
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'REI_INVIAFILEAMAGA', 'true')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM dt_ordprz_queue WHERE CHIAVE IN (SELECT CHIAVE FROM dt_ordprz WHERE NUMEROORDINE='990015')")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='REI_INVIAFILEAMAGA'")
        Base.Dispose()
    End Sub

    ' The order released on the press (OrdiniSchedaModificaTests' order with a recording).
    <Fact>
    Public Sub QueuedOrderIsOfferedRemovalFromTheQueue()
        Dim K = CType(GetType(OrdiniSchedaModificaTests).GetMethod("OrdineRilevato", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {"990015", 0}), Integer())(0)
        Dim Carica = App & "6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiaveordine=" & K
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Carica), {"azione=inviaordineamaga&"}))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_queue WHERE CHIAVE=? AND INVIATO=0", K)) = 1, Html & Log())
        Dim Scheda = Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Carica)
        Dim Rimuovi = Clic(Scheda, {"azione=rimuovidacoda&"})
        Assert.True(Rimuovi <> "" AndAlso Clic(Scheda, {"azione=inviaordineamaga&"}) = "", Scheda & Log())
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Rimuovi)
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_queue WHERE CHIAVE=?", K)) = 0 AndAlso Html.Contains("ok_eliminainvioamaga"), Html & Log())
    End Sub
End Class
