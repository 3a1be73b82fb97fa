' The handheld's picking of an open list over HTTP: it takes the list (Warehouse.svc LockPickingList), sends part of its picks
' (WarehousePicking.svc SendPickingList) and finds the list again among the open ones, now waiting for confirmation, to finish it.
' Product, warehouse and list configuration are the test's own; the list is made through Warehouse.svc CreatePickingList.
Public Class PrelievoPalmareParzialeTests

    <Fact>
    Public Sub PartlyPickedListStaysOpenWaitingForConfirmation()
        ' Headers for the Warehouse.svc calls. The WarehousePicking.svc call below sends only
        ' Authorization and Company.
        Dim H = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TPPP1', 'Staffa', 'NR', '01', NOW())")
        ' TPPM serves as both origin and destination of the list and of its row.
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, LETTORE, UBICAZIONI, DITTA) VALUES ('TPPM', 'Magazzino palmare', '1', 'false', '01')")
        ' Configuration TPPC names TPPM as origin and destination and TPPC as its counter code.
        ' GetOpenLists below filters on this same code.
        Sql("INSERT INTO dt_maga_list_preset (CODICE, DESCRIZIONE, MAGAZZINOORIGINE, MAGAZZINODESTINAZIONE, CODICECONTATORE, DITTA) VALUES ('TPPC', 'Liste palmare', 'TPPM', 'TPPM', 'TPPC', '01')")
        ' The list to create has one row for 2 TPPP1 and no withdrawals yet.
        Dim Lista = "{""Number"":""TPPL"",""ListDate"":""20261214"",""Description"":""Lista da prelevare"",""Type"":0,""OriginWarehouse"":""TPPM"",""DestinationWarehouse"":""TPPM"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":""TPPC"",""Origin"":0," &
            """RowsList"":[{""ProductCode"":""TPPP1"",""UnitOfMeasure"":""NR"",""Quantity"":2,""OriginWarehouse"":""TPPM"",""DestinationWarehouse"":""TPPM"",""LotKey"":0,""WithdrawalsList"":[]}]}"
        ' CreatePickingList answers with the bare body true, not a JSON object.
        Assert.Equal("true", Send("POST", "Warehouse.svc/CreatePickingList", Lista, H).Body)
        ' The key is read by configuration code, which assumes TPPC has just this one list.
        Dim K = CInt(Sql("SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF = 'TPPC'"))
        ' The list is locked for employee pwnet before any picks are sent.
        Assert.Equal("true", Send("POST", "Warehouse.svc/LockPickingList?ListKey=" & K & "&EmployeeCode=pwnet", Nothing, H).Body)
        ' The details are split at "RowsList" and only the part after it is kept, so JsonValue
        ' reads the first row's Key instead of the list's own Key.
        Dim Riga = JsonValue(Send("GET", "Warehouse.svc/GetPickingListDetails?ListKey=" & K, Nothing, H).Body.Split({"""RowsList"""}, StringSplitOptions.None)(1), "Key")
        ' The picks resend the list under its Key and the row's Key. CompletedQuantity 1 out of
        ' Quantity 2, with a single unlotted withdrawal of 1, leaves the row half done.
        Dim Prelievi = "{""Key"":" & K & ",""Description"":""Lista da prelevare"",""Type"":0,""OriginWarehouse"":""TPPM"",""DestinationWarehouse"":""TPPM"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":""TPPC"",""OriginSiteDefault"":"""",""DestinationSiteDefault"":""""," &
            """RowsList"":[{""Key"":" & Riga & ",""ProductCode"":""TPPP1"",""UnitOfMeasure"":""NR"",""Quantity"":2,""CompletedQuantity"":1,""OriginWarehouse"":""TPPM"",""DestinationWarehouse"":""TPPM""," &
            """WithdrawalsList"":[{""WDate"":""20261214"",""Quantity"":1,""OriginSite"":"""",""DestinationSite"":"""",""LotNumber"":"""",""SerialLabelNumber"":"""",""SerialCodeNumber"":"""",""UMWeight"":"""",""PalletCode"":"""",""BoxCode"":""""}]}]}"
        ' ErrorType 0 means the service accepted the picks.
        Assert.Equal("0", JsonValue(Send("POST", "WarehousePicking.svc/SendPickingList", Prelievi, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01").Body, "ErrorType"))
        Dim Aperte = Send("GET", "Warehouse.svc/GetOpenLists?Type=0&Code=TPPC", Nothing, H).Body
        ' The first open list of type 0 for TPPC must be the one just picked.
        Assert.Equal(K.ToString, JsonValue(Aperte, "Key"))
        Assert.Equal("2", JsonValue(Aperte, "State")) ' DaConfermare
    End Sub
End Class
