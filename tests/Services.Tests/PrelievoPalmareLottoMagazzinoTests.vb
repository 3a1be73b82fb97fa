' WarehousePicking.svc/SendPickingList over HTTP with a traced product whose lot has no stock yet in the list's warehouse: the handheld's
' withdrawal, sent as its rows name the warehouse, is linked to the lot's stock in that warehouse (made for it) and carries the warehouse.
' Product, warehouse, lot and list configuration are the test's own.
Public Class PrelievoPalmareLottoMagazzinoTests

    <Fact>
    Public Sub WithdrawalOfALotTakesItsStockInTheRowsWarehouse()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TPLMP', 'Cavo tracciato', 'NR', '01', NOW())")
        Sql("INSERT INTO an_prod_coqu (CHIAVE, CODICEPRODOTTO, GESTISCITRACCIABILITA, DITTA) VALUES (99053, 'TPLMP', 1, '01')")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, LETTORE, UBICAZIONI, DITTA) VALUES ('TPLMM', 'Magazzino palmare', '1', 'false', '01')")
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, DATALOTTO, STATOANALISILOTTO, STATOUTILIZZO, DITTA) VALUES ('P', 'TPLML1', 'TPLMP', 20261201, '0', '0', '01')")
        Sql("INSERT INTO dt_maga_list_preset (CODICE, DESCRIZIONE, MAGAZZINOORIGINE, MAGAZZINODESTINAZIONE, CODICECONTATORE, DITTA) VALUES ('TPLMC', 'Liste palmare', 'TPLMM', 'TPLMM', 'TPLMC', '01')")
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, VALORI, CONDIZIONE) VALUES ('01', 'LISTEMAGAZZINO', 'TPLMC', 1, 'Liste palmare', 'SN', 'TPLMC', '')")
        Dim Lista = "{""Key"":0,""Description"":""Lista dal lettore"",""Type"":0,""OriginWarehouse"":""TPLMM"",""DestinationWarehouse"":""TPLMM"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":""TPLMC"",""OriginSiteDefault"":"""",""DestinationSiteDefault"":""""," &
            """RowsList"":[{""Key"":0,""ProductCode"":""TPLMP"",""UnitOfMeasure"":""NR"",""Quantity"":2,""CompletedQuantity"":2,""OriginWarehouse"":""TPLMM"",""DestinationWarehouse"":""TPLMM""," &
            """WithdrawalsList"":[{""WDate"":""20261214"",""Quantity"":2,""OriginSite"":"""",""DestinationSite"":"""",""LotNumber"":""TPLML1"",""SerialLabelNumber"":"""",""SerialCodeNumber"":"""",""UMWeight"":"""",""PalletCode"":"""",""BoxCode"":""""}]}]}"
        Dim R = Send("POST", "WarehousePicking.svc/SendPickingList", Lista, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01")
        Assert.Equal("0", JsonValue(R.Body, "ErrorType"))
        Assert.Equal("TPLMM|TPLMM|TPLML1", CStr(Sql("SELECT CONCAT(p.MAGAZZINOORIGINE, '|', g.MAGAZZINO, '|', g.LOTTOINTERNO) FROM dt_maga_list_prel p JOIN dt_lotti_giac g ON g.CHIAVE = p.CHIAVELOTTO " &
            "JOIN dt_maga_list_rows r ON r.CHIAVE = p.CHIAVERIGALISTA JOIN dt_maga_list l ON l.CHIAVE = r.CHIAVELISTA WHERE l.CODICELISTACONF = 'TPLMC'")))
    End Sub
End Class
