' Warehouse.svc GetAssetInfo over HTTP: the asset a handheld reads, and the messages (GestioneMagazzino dictionary) it shows for a product that is no asset or does not exist.
' The test makes its own asset product and plain product, removed afterwards.
Public Class CespitiMagazzinoTests
    Implements IDisposable

    ''' <summary>
    ''' These header pairs are shared by both tests, since the class is rebuilt for each test.
    ''' </summary>
    Private ReadOnly H As String() = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}

    Public Sub New()
        ' Cleaning before inserting removes TSCS rows left by an interrupted run, so the inserts
        ' below do not collide. xUnit builds a new instance per test, so each test starts from
        ' these rows.
        Pulisci()
        ' TSCS1 is flagged CESPITE 1 and gets an an_prod_cesp row. TSCS2 has CESPITE 0 and none,
        ' which gives the "not an asset" case.
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, CESPITE, DITTA, PWDATA) VALUES ('TSCS1', 'Trapano a colonna', 'NR', 1, '01', NOW()), ('TSCS2', 'Punta da trapano', 'NR', 0, '01', NOW())")
        Sql("INSERT INTO an_prod_cesp (CODICEPRODOTTO, DESCCESPITE, DITTA) VALUES ('TSCS1', 'Trapano a colonna', '01')")
    End Sub

    Private Sub Pulisci()
        ' The TSCS% pattern also covers TSCS3 from the second test, so Dispose removes it too.
        Sql("DELETE FROM an_prod_cesp WHERE CODICEPRODOTTO LIKE 'TSCS%'")
        Sql("DELETE FROM an_prod WHERE CODICE LIKE 'TSCS%'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose runs after every test, whether it passed or failed.
        Pulisci()
    End Sub

    <Fact>
    Public Sub AssetInfoAndItsMessages()
        Dim R = Send("GET", "Warehouse.svc/GetAssetInfo?AssetCode=TSCS1&AssetLot=", Nothing, H)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Assert.Equal("false", JsonValue(R.Body, "error"))
        Assert.Equal("TSCS1", JsonValue(R.Body, "ProductCode"))
        Assert.Contains("""errorDescription"":[""Il prodotto non è un cespite""]", Send("GET", "Warehouse.svc/GetAssetInfo?AssetCode=TSCS2&AssetLot=", Nothing, H).Body)
        ' TSCSX matches no an_prod row, so the reply is the "not present" message rather than "not
        ' an asset".
        Assert.Contains("""errorDescription"":[""Prodotto non presente""]", Send("GET", "Warehouse.svc/GetAssetInfo?AssetCode=TSCSX&AssetLot=", Nothing, H).Body)
    End Sub

    <Fact>
    Public Sub AssetSharedByAllCompanies()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, CESPITE, DITTA, PWDATA) VALUES ('TSCS3', 'Carrello elevatore', 'NR', 1, '01', NOW())")
        ' The asset row has DITTA NULL, yet the request sent with Company 01 still finds it.
        Sql("INSERT INTO an_prod_cesp (CODICEPRODOTTO, DESCCESPITE, DITTA) VALUES ('TSCS3', 'Carrello elevatore', NULL)")
        Dim R = Send("GET", "Warehouse.svc/GetAssetInfo?AssetCode=TSCS3&AssetLot=", Nothing, H)
        Assert.Equal("false", JsonValue(R.Body, "error"))
        Assert.Equal("TSCS3", JsonValue(R.Body, "ProductCode"))
    End Sub
End Class
