' Warehouse.svc ProductionManualCorrection over HTTP with a traced component: the withdrawal for a production order, booked with the
' seed's default causale of a pick for production (behaviour 29), takes the pieces off the lot's available stock.
' The test starts from its own order, component, warehouse and lot, removed afterwards.
Public Class PrelievoProduzioneLottoTests
    Implements IDisposable

    ''' <summary>
    ''' Headers for every Send in this class: basic credentials, company 01, user pwnet and language
    ''' IT.
    ''' </summary>
    Private ReadOnly H As String() = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}

    ''' <summary>
    ''' xUnit runs this before each test; Pulisci clears rows left by an earlier run that stopped
    ''' before Dispose.
    ''' </summary>
    Public Sub New()
        Pulisci()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TPPLC', 'Componente tracciato', 'PZ', '01', CURRENT_TIMESTAMP)")
        ' GESTISCITRACCIABILITA = 1 makes TPPLC traced. Its key 99046 differs from the keys of the
        ' other tests here.
        Sql("INSERT INTO an_prod_coqu (CHIAVE, CODICEPRODOTTO, GESTISCITRACCIABILITA, DITTA) VALUES (99046, 'TPPLC', 1, '01')")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, UBICAZIONI, DITTA) VALUES ('TPPLM', 'Magazzino componenti', 'false', '01')")
        ' Order TPPLO1 is for 5 PZ in TPPLM, with STATOORDINE 'L'.
        Sql("INSERT INTO dt_ordprz (NUMEROORDINE, ANNO, CODICEPRODOTTO, DESCPROD, MAGAZZINO, UM, QUANTITA, STATOORDINE, DATAORDINE, DATACREAZIONE, DITTA) VALUES ('TPPLO1', 2026, 'TPPLC', 'Assieme', 'TPPLM', 'PZ', 5, 'L', 20261214, NOW(), '01')")
        ' The component row takes CHIAVEORDINE from the order inserted above. Its quantity 10
        ' equals coefficient 2 × the order's 5.
        Sql("INSERT INTO dt_ordprz_dis (CHIAVEORDINE, CODICEPRODOTTO, DESCRIZIONEPRODOTTO, MAGAZZINO, UM, COEFFICIENTE, QUANTITA, RECUPERO, DITTA) SELECT CHIAVE, 'TPPLC', 'Componente tracciato', 'TPPLM', 'PZ', 2, 10, 0, '01' FROM dt_ordprz WHERE NUMEROORDINE = 'TPPLO1'")
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, DATALOTTO, STATOANALISILOTTO, STATOUTILIZZO, DITTA) VALUES ('P', 'TPPLL1', 'TPPLC', 20261201, '0', '0', '01')")
        ' The lot has 10 available in TPPLM; the last assert expects 10 - 2.
        Sql("INSERT INTO dt_lotti_giac (CHIAVETESTATALOTTO, TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, MAGAZZINO, QUANTITADISPONIBILE, DITTA) SELECT CHIAVE, 'P', 'TPPLL1', 'TPPLC', 'TPPLM', 10, '01' FROM dt_lotti_head WHERE LOTTOINTERNO = 'TPPLL1'")
    End Sub

    ''' <summary>
    ''' Deletes lot withdrawals, movements and stock before the lot, and the order's components
    ''' before the order. The product goes last.
    ''' </summary>
    Private Sub Pulisci()
        Sql("DELETE FROM dt_lotti_prel WHERE CODICEPRODOTTO = 'TPPLC'")
        Sql("DELETE FROM dt_maga_mov WHERE PRODOTTO = 'TPPLC'")
        Sql("DELETE FROM dt_maga_gia WHERE PRODOTTO = 'TPPLC'")
        Sql("DELETE FROM dt_lotti_giac WHERE CODICEPRODOTTO = 'TPPLC'")
        Sql("DELETE FROM dt_lotti_head WHERE CODICEPRODOTTO = 'TPPLC'")
        Sql("DELETE FROM dt_ordprz_dis WHERE CODICEPRODOTTO = 'TPPLC'")
        Sql("DELETE FROM dt_ordprz WHERE NUMEROORDINE = 'TPPLO1'")
        Sql("DELETE FROM an_prod_coqu WHERE CODICEPRODOTTO = 'TPPLC'")
        Sql("DELETE FROM an_magazzini WHERE CODICE = 'TPPLM'")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TPPLC'")
    End Sub

    ''' <summary>
    ''' Dispose also removes what the service wrote, such as dt_lotti_prel and dt_maga_mov rows.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Pulisci()
    End Sub

    <Fact>
    Public Sub WithdrawalLowersTheLotsAvailableStock()
        ' Withdraws 2 of lot TPPLL1 from TPPLM for order TPPLO1. Unlike JobManualCorrection, the
        ' body carries no OperationType.
        Dim R = Send("POST", "Warehouse.svc/ProductionManualCorrection", "{""CodeID"":1,""OrderNumber"":""TPPLO1"",""ProductCode"":""TPPLC"",""LotNumber"":""TPPLL1"",""Quantity"":2,""Site"":"""",""Warehouse"":""TPPLM""}", H)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Assert.Equal("true", JsonValue(R.Body, "Success"))
        ' Exactly one movement of 2 with causale PRELPROD is expected in TPPLM.
        Assert.Equal(2D, CDec(Sql("SELECT QUANTITA FROM dt_maga_mov WHERE PRODOTTO = 'TPPLC' AND CAUSALE = 'PRELPROD' AND MAGAZZINO = 'TPPLM'")))
        ' 10 available - 2 withdrawn = 8.
        Assert.Equal(8D, CDec(Sql("SELECT QUANTITADISPONIBILE FROM dt_lotti_giac WHERE LOTTOINTERNO = 'TPPLL1' AND MAGAZZINO = 'TPPLM'")))
    End Sub
End Class
