' Warehouse.svc/CorrectionSite over HTTP with a traced product: a load of a lot onto a location where the lot has no stock yet books
' the lot's stock in the warehouse, so a later move of part of it to another location leaves the rest on the first (as the handheld's
' stock list shows). Product, warehouse, locations and lot are the test's own.
Public Class CorrezioneUbicazioneLottoTests

    <Fact>
    Public Sub LoadOfALotOnANewLocationMovesTheLotsStock()
        Dim H = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TCULP', 'Cavo tracciato', 'NR', '01', NOW())")
        Sql("INSERT INTO an_prod_coqu (CHIAVE, CODICEPRODOTTO, GESTISCITRACCIABILITA, DITTA) VALUES (99052, 'TCULP', 1, '01')")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, UBICAZIONI, DITTA) VALUES ('TCULM', 'Scaffalature', 'true', '01')")
        Sql("INSERT INTO an_maga_ubi (CODICE, DESCRIZIONE, DITTA) VALUES ('TCULU1', 'Scaffale 1', '01'), ('TCULU2', 'Scaffale 2', '01')")
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, DATALOTTO, STATOANALISILOTTO, STATOUTILIZZO, DITTA) VALUES ('P', 'TCULL1', 'TCULP', 20261201, '0', '0', '01')")
        Assert.Equal("""""", Send("POST", "Warehouse.svc/CorrectionSite?IntLotNumber=TCULL1&ProductCode=TCULP&Quantity=4&OriginSite=TCULU1&EmployeeCode=pwnet&WarehouseStockCorrection=true&Warehouse=TCULM", Nothing, H).Body)
        Assert.Equal(4D, CDec(Sql("SELECT QUANTITADISPONIBILE FROM dt_lotti_giac WHERE LOTTOINTERNO = 'TCULL1' AND MAGAZZINO = 'TCULM'")))
        Assert.Equal("""""", Send("POST", "Warehouse.svc/MoveSite", "{""CodeID"":1,""ProductCode"":""TCULP"",""Quantity"":3,""OriginSite"":""TCULU1"",""DestinationSite"":""TCULU2"",""WarehouseCode"":""TCULM"",""LotNumber"":""TCULL1""}", H).Body)
        Dim R = Send("GET", "Warehouse.svc/GetStocks?Product=TCULP&Warehouse=TCULM", Nothing, H).Body
        Assert.Contains("""LotNumber"":""TCULL1"",""Quantity"":1.000000,""Site"":""TCULU1""", R)
        Assert.Contains("""LotNumber"":""TCULL1"",""Quantity"":3.000000,""Site"":""TCULU2""", R)
    End Sub
End Class
