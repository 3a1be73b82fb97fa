' 006 page 2, a production order's phase window: its withdrawal warehouse popup offers the company's own warehouses
' (TIPOMAGAZZINO 'INT') and not a subcontractor's external deposit ('EST').
Public Class OrdineFaseMagazziniInterniTests
    <Fact>
    Public Sub PhaseWarehousePopupLeavesOutExternalDeposits()
        Dim Base As New OrdiniJobsTests
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, TIPOMAGAZZINO, DITTA) VALUES ('MAGFI', 'Magazzino interno fase', 'INT', '01'), ('MAGFE', 'Deposito terzista fase', 'EST', '01')")
        Try
            Dim K = CInt(GetType(OrdiniJobsTests).GetMethod("Crea", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {"990061"}))
            Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=aggiungifaseproduzione&chiaveordine=" & K)
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Html, "RicercaMagazzinoPrelievo_ButtonSearch", "app=PopupRicerca"))
            Assert.True(Popup.Contains("Magazzino interno fase") AndAlso Not Popup.Contains("Deposito terzista fase"), Popup & Log())
        Finally
            Sql("DELETE FROM an_magazzini WHERE CODICE IN ('MAGFI', 'MAGFE')")
            Base.Dispose()
        End Try
    End Sub
End Class
