' The handhelds' picking list over HTTP (WarehousePicking.svc and Warehouse.svc SendPickingList) with a traced product whose lot has no
' stock yet in the list's warehouse: the withdrawal, sent as the rows name the warehouse, is linked to the lot's stock in that warehouse
' (made for it). Product, warehouse, lot and list configuration are the tests' own.
Public Class PrelievoPalmareLottoMagazzinoTests

    Private ReadOnly Lista As String = "{""Key"":0,""ListDate"":""20261214100000"",""Description"":""Lista dal lettore"",""Type"":0,""OriginWarehouse"":""TPLMM"",""DestinationWarehouse"":""TPLMM"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":""TPLMC"",""OriginSiteDefault"":"""",""DestinationSiteDefault"":""""," &
        """RowsList"":[{""Key"":0,""ProductCode"":""TPLMP"",""UnitOfMeasure"":""NR"",""Quantity"":2,""CompletedQuantity"":2,""OriginWarehouse"":""TPLMM"",""DestinationWarehouse"":""TPLMM""," &
        """WithdrawalsList"":[{""ID"":""1"",""WDate"":""20261214"",""Quantity"":2,""OriginSite"":"""",""DestinationSite"":"""",""LotNumber"":""TPLML1"",""SerialLabelNumber"":"""",""SerialCodeNumber"":"""",""UMWeight"":"""",""PalletCode"":"""",""BoxCode"":""""}]}]}"

    Private Sub Dati()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TPLMP', 'Cavo tracciato', 'NR', '01', NOW())")
        Sql("INSERT INTO an_prod_coqu (CHIAVE, CODICEPRODOTTO, GESTISCITRACCIABILITA, DITTA) VALUES (99053, 'TPLMP', 1, '01')")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, LETTORE, UBICAZIONI, DITTA) VALUES ('TPLMM', 'Magazzino palmare', '1', 'false', '01')")
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, DATALOTTO, STATOANALISILOTTO, STATOUTILIZZO, DITTA) VALUES ('P', 'TPLML1', 'TPLMP', 20261201, '0', '0', '01')")
        Sql("INSERT INTO dt_maga_list_preset (CODICE, DESCRIZIONE, MAGAZZINOORIGINE, MAGAZZINODESTINAZIONE, CODICECONTATORE, DITTA) VALUES ('TPLMC', 'Liste palmare', 'TPLMM', 'TPLMM', 'TPLMC', '01')")
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, VALORI, CONDIZIONE) VALUES ('01', 'LISTEMAGAZZINO', 'TPLMC', 1, 'Liste palmare', 'SN', 'TPLMC', '')")
    End Sub

    ''' <summary>The withdrawal's warehouse and the warehouse and lot of the lot stock it is linked to.</summary>
    Private Function Prelievo() As String
        Return CStr(Sql("SELECT CONCAT(p.MAGAZZINOORIGINE, '|', g.MAGAZZINO, '|', g.LOTTOINTERNO) FROM dt_maga_list_prel p JOIN dt_lotti_giac g ON g.CHIAVE = p.CHIAVELOTTO " &
            "JOIN dt_maga_list_rows r ON r.CHIAVE = p.CHIAVERIGALISTA JOIN dt_maga_list l ON l.CHIAVE = r.CHIAVELISTA WHERE l.CODICELISTACONF = 'TPLMC'"))
    End Function

    <Fact>
    Public Sub WithdrawalOfALotTakesItsStockInTheRowsWarehouse()
        Dati()
        Dim R = Send("POST", "WarehousePicking.svc/SendPickingList", Lista, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01")
        Assert.Equal("0", JsonValue(R.Body, "ErrorType"))
        Assert.Equal("TPLMM|TPLMM|TPLML1", Prelievo())
    End Sub

    <Fact>
    Public Sub WarehouseServiceListOfALotTakesItsStockInTheRowsWarehouse()
        Dati()
        Dim R = Send("POST", "Warehouse.svc/SendPickingList", Lista, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT")
        Assert.Equal("0", JsonValue(R.Body, "ErrorType"))
        Assert.Equal("TPLMM|TPLMM|TPLML1", Prelievo())
    End Sub

    ' two rows of two lots: each withdrawal takes its own lot's stock
    <Fact>
    Public Sub WithdrawalsOfTwoLotsTakeEachItsOwnLotsStock()
        Dati()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TPLMQ', 'Guaina tracciata', 'NR', '01', NOW())")
        Sql("INSERT INTO an_prod_coqu (CHIAVE, CODICEPRODOTTO, GESTISCITRACCIABILITA, DITTA) VALUES (99054, 'TPLMQ', 1, '01')")
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, DATALOTTO, STATOANALISILOTTO, STATOUTILIZZO, DITTA) VALUES ('P', 'TPLML2', 'TPLMQ', 20261201, '0', '0', '01')")
        Dim Riga = Lista.Substring(Lista.IndexOf("{""Key"":0,""ProductCode"""), Lista.Length - Lista.IndexOf("{""Key"":0,""ProductCode""") - 2)
        Dim Due = Lista.Replace(Riga, Riga & "," & Riga.Replace("TPLMP", "TPLMQ").Replace("TPLML1", "TPLML2"))
        Assert.Equal("0", JsonValue(Send("POST", "WarehousePicking.svc/SendPickingList", Due, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01").Body, "ErrorType"))
        Assert.Equal("TPLML1=TPLML1,TPLML2=TPLML2", CStr(Sql("SELECT GROUP_CONCAT(h.LOTTOINTERNO, '=', g.LOTTOINTERNO ORDER BY p.CHIAVE) FROM dt_maga_list_prel p JOIN dt_lotti_head h ON h.CHIAVE = p.CHIAVETESTATALOTTO " &
            "JOIN dt_lotti_giac g ON g.CHIAVE = p.CHIAVELOTTO JOIN dt_maga_list_rows r ON r.CHIAVE = p.CHIAVERIGALISTA JOIN dt_maga_list l ON l.CHIAVE = r.CHIAVELISTA WHERE l.CODICELISTACONF = 'TPLMC'")))
    End Sub

    ' Warehouse.svc: a withdrawal under the dummy lot number ("000000") followed by a row of a product not on file: the list is refused,
    ' and the dummy lot made for the first withdrawal goes with it
    <Fact>
    Public Sub RefusedListLeavesNoDummyLot()
        Dati()
        Dim Riga = Lista.Substring(Lista.IndexOf("{""Key"":0,""ProductCode"""), Lista.Length - Lista.IndexOf("{""Key"":0,""ProductCode""") - 2)
        Dim Due = Lista.Replace(Riga, Riga.Replace("TPLML1", "000000") & "," & Riga.Replace("TPLMP", "TPLMZ"))
        Dim R = Send("POST", "Warehouse.svc/SendPickingList", Due, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT")
        Assert.NotEqual("0", JsonValue(R.Body, "ErrorType"))
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_lotti_head WHERE CODICEPRODOTTO = 'TPLMP' AND TIPOLOTTO = 'X'")))
    End Sub
End Class
