' Warehouse.svc and WarehousePicking.svc jobs over HTTP: stocks, movements, picking lists, inventory, the handhelds' picking lists.
' Each test starts from its own product, warehouse (no locations required), two locations and list configuration, removed afterwards.
Public Class WarehouseTests
    Implements IDisposable

    ''' <summary>
    ''' Header pairs in name/value alternation for Send, as in the other service tests.
    ''' </summary>
    Private ReadOnly H As String() = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
    ''' <summary>
    ''' Starting at Integer.MaxValue makes the constructor's first Pulisci, which runs before the
    ''' snapshot, match no lot-0 row by key; the constructor then sets it to the table's highest
    ''' key.
    ''' </summary>
    Private Giacenze As Integer = Integer.MaxValue ' lot stock rows above this key are the tests' (a withdrawal without lot gets one of lot 0)

    ''' <summary>
    ''' xUnit builds a new instance per test: leftovers are cleared, the lot-stock snapshot taken,
    ''' then come the product, a warehouse of type INT with UBICAZIONI false, locations TSWHU1 and
    ''' TSWHU2, 7 unlotted pieces at TSWHU1 and the list configuration TSWHC, whose default origin
    ''' is TSWHU1 and whose counter is TSWHC.
    ''' </summary>
    Public Sub New()
        Pulisci()
        ' COALESCE gives 0 on an empty table, so every lot-stock row written later counts as the
        ' tests'.
        Giacenze = CInt(Sql("SELECT COALESCE(MAX(CHIAVE), 0) FROM dt_lotti_giac"))
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSWH1', 'Prodotto di magazzino dei test', 'NR', '01', CURRENT_TIMESTAMP)")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, TIPOMAGAZZINO, LETTORE, UBICAZIONI, DITTA) VALUES ('TSWHM', 'Magazzino dei test', 'INT', '1', 'false', '01')")
        Sql("INSERT INTO an_maga_ubi (CODICE, DESCRIZIONE, DITTA) VALUES ('TSWHU1', 'Ubicazione 1', '01'), ('TSWHU2', 'Ubicazione 2', '01')")
        Sql("INSERT INTO dt_maga_ubi_gia (MAGAZZINO, UBICAZIONE, PRODOTTO, QUANTITA, DATAULTIMAMOVIMENTAZIONEINGRESSO, DITTA) VALUES ('TSWHM', 'TSWHU1', 'TSWH1', 7, 20260101, '01')")
        Sql("INSERT INTO dt_maga_list_preset (CODICE, DESCRIZIONE, MAGAZZINOORIGINE, MAGAZZINODESTINAZIONE, UBICAZIONEORIGINEDEFAULT, CODICECONTATORE, DITTA) VALUES ('TSWHC', 'Liste dei test', 'TSWHM', 'TSWHM', 'TSWHU1', 'TSWHC', '01')")
    End Sub

    ''' <summary>
    ''' Withdrawals go through the rows of the TSWHC lists, then the rows and lists, then stock and
    ''' movements of the product, its lots, and last the master data, configurations, counter and
    ''' test inventory.
    ''' </summary>
    Private Sub Pulisci()
        Dim Liste = "SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF = 'TSWHC'"
        Sql("DELETE FROM dt_maga_list_prel WHERE CHIAVERIGALISTA IN (SELECT CHIAVE FROM dt_maga_list_rows WHERE CHIAVELISTA IN (" & Liste & "))")
        Sql("DELETE FROM dt_maga_list_rows WHERE CHIAVELISTA IN (" & Liste & ")")
        Sql("DELETE FROM dt_maga_list WHERE CODICELISTACONF = 'TSWHC'")
        For Each T In {"dt_maga_ubi_gia", "dt_maga_ubi_mov"}
            Sql("DELETE FROM " & T & " WHERE PRODOTTO = 'TSWH1'")
        Next
        ' Besides the product's rows, lot-0 rows above the snapshot go: with a snapshot of 120, a
        ' row 121 with CHIAVETESTATALOTTO 0 is removed and row 120 kept.
        Sql("DELETE FROM dt_lotti_giac WHERE CODICEPRODOTTO = 'TSWH1' OR (CHIAVE > ? AND CHIAVETESTATALOTTO = 0)", Giacenze)
        Sql("DELETE FROM dt_lotti_head WHERE CODICEPRODOTTO = 'TSWH1'")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TSWH1'")
        Sql("DELETE FROM an_magazzini WHERE CODICE = 'TSWHM'")
        Sql("DELETE FROM an_maga_ubi WHERE CODICE LIKE 'TSWHU%'")
        Sql("DELETE FROM dt_maga_list_preset WHERE CODICE = 'TSWHC'")
        Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'LISTEMAGAZZINO' AND CODICE = 'TSWHC'")
        ' Dropping the counter makes the first list numbered by TSWHC in each test start it
        ' afresh.
        Sql("DELETE FROM pw_contatori WHERE CODICE = 'TSWHC'")
        Sql("DELETE FROM dt_invent WHERE DESCRIZIONE = 'Inventario dei test'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Pulisci()
    End Sub

    <Fact>
    Public Sub StocksByLocationAndLot()
        ' Lot TSWHL1 of the product; its key is read back to place 5 pieces on TSWHU2 under that
        ' lot.
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, DATALOTTO, STATOANALISILOTTO, STATOUTILIZZO, DITTA) VALUES ('P', 'TSWHL1', 'TSWH1', 20260301, '0', '0', '01')")
        Dim Lotto = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_lotti_head WHERE LOTTOINTERNO = 'TSWHL1'"))
        Sql("INSERT INTO dt_maga_ubi_gia (MAGAZZINO, UBICAZIONE, PRODOTTO, CHIAVETESTATALOTTO, QUANTITA, DITTA) VALUES ('TSWHM', 'TSWHU2', 'TSWH1', ?, 5, '01')", Lotto)
        Dim R = Send("GET", "Warehouse.svc/GetStocks?Product=TSWH1&Warehouse=TSWHM", Nothing, H)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        ' The unlotted 7 at TSWHU1 show an empty lot number; the match relies on the exact field
        ' order of the serialized body.
        Assert.Contains("""LotNumber"":"""",""Quantity"":7.000000,""Site"":""TSWHU1""", R.Body)
        ' The lotted 5 at TSWHU2 carry the lot's number and date.
        Assert.Contains("""LotDate"":""20260301"",""LotNumber"":""TSWHL1"",""Quantity"":5.000000,""Site"":""TSWHU2""", R.Body)
    End Sub

    <Fact>
    Public Sub MovementBetweenLocations()
        ' CodeID 11 tags the row so a refusal can name it; 3 pieces move from TSWHU1 to TSWHU2.
        Dim Mov = "{""User"":""pwnet"",""ManualHandlingRows"":[{""CodeID"":11,""ProductCode"":""TSWH1"",""Quantity"":3,""OriginSite"":""TSWHU1"",""DestinationSite"":""TSWHU2"",""WarehouseCode"":""TSWHM"",""LotNumber"":""""}]}"
        Dim R = Send("POST", "Warehouse.svc/SendMovement", Mov, H)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        ' An empty JSON string means the row was accepted.
        Assert.Equal("""""", R.Body)
        ' 7 - 3 = 4 left at TSWHU1.
        Assert.Equal(4D, CDec(Sql("SELECT QUANTITA FROM dt_maga_ubi_gia WHERE PRODOTTO = 'TSWH1' AND UBICAZIONE = 'TSWHU1'")))
        ' TSWHU2 had no unlotted stock, so it now holds the 3 moved.
        Assert.Equal(3D, CDec(Sql("SELECT QUANTITA FROM dt_maga_ubi_gia WHERE PRODOTTO = 'TSWH1' AND UBICAZIONE = 'TSWHU2'")))
        ' One movement unloads the origin (TRASFSCAR) and one loads the destination (TRASFCAR).
        Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM dt_maga_ubi_mov WHERE PRODOTTO = 'TSWH1' AND CAUSALE IN ('TRASFSCAR', 'TRASFCAR')")))
        ' more than the location holds: refused, the row's code comes back
        Assert.Equal("""11""", Send("POST", "Warehouse.svc/SendMovement", Mov.Replace("""Quantity"":3", """Quantity"":9"), H).Body)
        ' a stock correction: a load of 2 on a location
        Dim Corr = "{""User"":""pwnet"",""ManualCorrectionRows"":[{""CodeID"":12,""ProductCode"":""TSWH1"",""Quantity"":2,""OriginSite"":""TSWHU2"",""LotNumber"":"""",""Warehouse"":""TSWHM""}]}"
        ' A correction row names its warehouse as Warehouse, not WarehouseCode, and its location
        ' as OriginSite.
        Assert.Equal("""""", Send("POST", "Warehouse.svc/SendMovement", Corr, H).Body)
        ' 3 + 2 = 5 at TSWHU2.
        Assert.Equal(5D, CDec(Sql("SELECT QUANTITA FROM dt_maga_ubi_gia WHERE PRODOTTO = 'TSWH1' AND UBICAZIONE = 'TSWHU2'")))
    End Sub

    <Fact>
    Public Sub PickingListCreateReadLockList()
        ' The list has configuration TSWHC and one row of 2 whose single withdrawal covers it,
        ' from TSWHU1 to TSWHU2.
        Dim Lista = "{""Number"":""TSWHL"",""ListDate"":""20261214"",""Description"":""Lista dei test"",""Type"":0,""OriginWarehouse"":""TSWHM"",""DestinationWarehouse"":""TSWHM"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":""TSWHC"",""Origin"":0," &
            """RowsList"":[{""ProductCode"":""TSWH1"",""UnitOfMeasure"":""NR"",""Quantity"":2,""OriginWarehouse"":""TSWHM"",""DestinationWarehouse"":""TSWHM"",""LotKey"":0," &
            """WithdrawalsList"":[{""WDate"":""20261214"",""Quantity"":2,""OriginSite"":""TSWHU1"",""DestinationSite"":""TSWHU2"",""SerialLabelNumber"":"""",""SerialCodeNumber"":"""",""UMWeight"":"""",""PalletCode"":"""",""BoxCode"":""""}]}]}"
        ' The reply is a bare JSON boolean.
        Assert.Equal("true", Send("POST", "Warehouse.svc/CreatePickingList", Lista, H).Body)
        ' Exactly one list of configuration TSWHC is expected, read as a single key.
        Dim K = CInt(Sql("SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF = 'TSWHC'"))
        Dim D = Send("GET", "Warehouse.svc/GetPickingListDetails?ListKey=" & K, Nothing, H)
        Assert.Equal(HttpStatusCode.OK, D.Status)
        Assert.Equal("TSWHL", JsonValue(D.Body, "Number"))
        Assert.Equal("TSWH1", JsonValue(D.Body, "ProductCode"))
        ' The details still offer the 7 at TSWHU1.
        Assert.Contains("""Quantity"":7.000000,""Site"":""TSWHU1""", D.Body)
        ' The withdrawal's destination location is reported too.
        Assert.Contains("""DestinationSite"":""TSWHU2""", D.Body)
        ' a configuration that offers only the listed origin locations (UTILIZZOUBIORI 1): TSWHU10 is listed, TSWHU1 is not
        Sql("UPDATE dt_maga_list_preset SET UTILIZZOUBIORI = 1, LISTAUBIORIGINE = 'TSWHU10' WHERE CODICE = 'TSWHC'")
        ' Only whole codes match: TSWHU1 is a prefix of the listed TSWHU10, yet it is no longer
        ' offered.
        Assert.DoesNotContain("""Site"":""TSWHU1""", Send("GET", "Warehouse.svc/GetPickingListDetails?ListKey=" & K, Nothing, H).Body)
        Assert.Equal("[]", Send("GET", "Warehouse.svc/GetOpenLists?Type=0&Code=TSWHC", Nothing, H).Body) ' complete: closed
        ' Locking names the employee holding the list.
        Assert.Equal("true", Send("POST", "Warehouse.svc/LockPickingList?ListKey=" & K & "&EmployeeCode=pwnet", Nothing, H).Body)
        Dim O = Send("GET", "Warehouse.svc/GetOpenLists?Type=0&Code=TSWHC", Nothing, H)
        ' After the lock the list appears among the open lists, under its key and with pwnet as
        ' user.
        Assert.Equal(K.ToString, JsonValue(O.Body, "Key"))
        Assert.Equal("pwnet", JsonValue(O.Body, "User"))
    End Sub

    <Fact>
    Public Sub ComplaintPickingListCreated()
        ' a list of complaint receipts (type 14) finds the complaint each withdrawal names
        Sql("INSERT INTO dt_reclami (NUMERORECLAMO, DATARECLAMO, CODICEPRODOTTO, DITTAORIGINE, DITTA) VALUES ('RCTSWH', 20261214, 'TSWH1', '01', '01')")
        Try
            ' Type 14 with ComplaintCode RCTSWH on the withdrawal; the rest mirrors the list of
            ' the test above.
            Dim Lista = "{""Number"":""TSWHR"",""ListDate"":""20261214"",""Description"":""Rientro reclamo"",""Type"":14,""OriginWarehouse"":""TSWHM"",""DestinationWarehouse"":""TSWHM"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":""TSWHC"",""Origin"":0," &
                """RowsList"":[{""ProductCode"":""TSWH1"",""UnitOfMeasure"":""NR"",""Quantity"":2,""OriginWarehouse"":""TSWHM"",""DestinationWarehouse"":""TSWHM"",""LotKey"":0," &
                """WithdrawalsList"":[{""WDate"":""20261214"",""Quantity"":2,""OriginSite"":""TSWHU1"",""DestinationSite"":""TSWHU2"",""ComplaintCode"":""RCTSWH"",""SerialLabelNumber"":"""",""SerialCodeNumber"":"""",""UMWeight"":"""",""PalletCode"":"""",""BoxCode"":""""}]}]}"
            Assert.Equal("true", Send("POST", "Warehouse.svc/CreatePickingList", Lista, H).Body)
            ' Exactly one list is stored; Pulisci removes it with the other TSWHC lists.
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_maga_list WHERE CODICELISTACONF = 'TSWHC'")))
        Finally
            ' Only the complaint needs removing here.
            Sql("DELETE FROM dt_reclami WHERE NUMERORECLAMO = 'RCTSWH'")
        End Try
    End Sub

    <Fact>
    Public Sub InventoryReadAndSend()
        ' An open inventory (A) of company 01 over warehouse TSWHM; Pulisci removes it by
        ' description.
        Sql("INSERT INTO dt_invent (DESCRIZIONE, DATAINVENTARIO, STATOINVENTARIO, MAGAZZINI, DITTA) VALUES ('Inventario dei test', 20261214, 'A', 'TSWHM', '01')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_invent WHERE DESCRIZIONE = 'Inventario dei test'"))
        Try
            ' The inventory's key comes back as a string Code, with its description as Value.
            Assert.Contains("{""Code"":""" & K & """,""Value"":""Inventario dei test""}", Send("GET", "Warehouse.svc/GetInventoryOpen", Nothing, H).Body)
            ' Each warehouse comes back as one hyphen-joined string of code, description and a
            ' boolean.
            Assert.Equal("[""TSWHM-Magazzino dei test-False""]", Send("GET", "Warehouse.svc/GetWarehouses?InventoryKey=" & K, Nothing, H).Body)
            ' Two rows: 6 of TSWH1 on label 3, and 1 of the unknown TSWHX on label 4; CodeID ties
            ' each result back to its row.
            Dim Inv = "{""Key"":""" & K & """,""Warehouse"":""TSWHM"",""User"":""pwnet"",""InventoryRows"":[{""ProductCode"":""TSWH1"",""Quantity"":6,""Site"":"""",""LotNumber"":"""",""LabelNumber"":3,""CodeID"":1,""UM"":""NR""}," &
                "{""ProductCode"":""TSWHX"",""Quantity"":1,""Site"":"""",""LotNumber"":"""",""LabelNumber"":4,""CodeID"":2,""UM"":""NR""}]}"
            Dim R = Send("POST", "Warehouse.svc/SendInventory", Inv, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' Results come per row: an empty ErrorCode for the known product, er_productnotfound
            ' for the unknown one.
            Assert.Contains("""CodeID"":1,""ErrorCode"":"""",", R.Body)
            Assert.Contains("""CodeID"":2,""ErrorCode"":""er_productnotfound"",", R.Body)
            ' Accepted rows go to a table named after the inventory key and user: key 57 and pwnet
            ' give tm_invent_rows_57_pwnet.
            Assert.Equal(6D, CDec(Sql("SELECT QUANTITA FROM tm_invent_rows_" & K & "_pwnet WHERE CODICEPRODOTTO = 'TSWH1' AND ETICHETTA = 3")))
            ' a closed inventory takes no rows
            Sql("UPDATE dt_invent SET STATOINVENTARIO = 'C' WHERE CHIAVE = ?", K)
            ' Once the inventory is closed (C), no results at all come back, not even errors.
            Assert.Equal("[]", Send("POST", "Warehouse.svc/SendInventory", Inv, H).Body)
        Finally
            ' Both per-user tables go; IF EXISTS keeps this from failing when a step before their
            ' creation failed.
            Sql("DROP TABLE IF EXISTS tm_invent_rows_" & K & "_pwnet, tm_invent_rows_all_" & K & "_pwnet")
        End Try
    End Sub

    <Fact>
    Public Sub HandheldSendsPickingList()
        ' The LISTEMAGAZZINO code row for TSWHC, of type SN with value TSWHC, alongside the preset
        ' the constructor made.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, VALORI, CONDIZIONE) VALUES ('01', 'LISTEMAGAZZINO', 'TSWHC', 1, 'Liste dei test', 'SN', 'TSWHC', '')")
        Dim Lista = "{""Key"":0,""Description"":""Lista dal lettore"",""Type"":0,""OriginWarehouse"":""TSWHM"",""DestinationWarehouse"":""TSWHM"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":""TSWHC"",""OriginSiteDefault"":"""",""DestinationSiteDefault"":""""," &
            """RowsList"":[{""Key"":0,""ProductCode"":""TSWH1"",""UnitOfMeasure"":""NR"",""Quantity"":2,""CompletedQuantity"":2,""OriginWarehouse"":""TSWHM"",""DestinationWarehouse"":""TSWHM""," &
            """WithdrawalsList"":[{""WDate"":""20261214"",""Quantity"":2,""OriginSite"":""TSWHU1"",""DestinationSite"":""TSWHU2"",""LotNumber"":"""",""SerialLabelNumber"":"""",""SerialCodeNumber"":"""",""UMWeight"":"""",""PalletCode"":"""",""BoxCode"":""""}]}]}"
        ' Only Basic credentials and company go to WarehousePicking.svc.
        Dim R = Send("POST", "WarehousePicking.svc/SendPickingList", Lista, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01")
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Assert.Equal("0", JsonValue(R.Body, "ErrorType")) ' the list's code: no error
        Dim K = CInt(Sql("SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF = 'TSWHC'"))
        ' The number comes from counter TSWHC, which Pulisci dropped, so this first list gets 1.
        Assert.Equal("1", CStr(Sql("SELECT NUMERO FROM dt_maga_list WHERE CHIAVE = ?", K)))
        ' The completed quantity the handheld sent is stored on the row.
        Assert.Equal(2D, CDec(Sql("SELECT QUANTITACOMPLETATA FROM dt_maga_list_rows WHERE CHIAVELISTA = ? AND CODICEPRODOTTO = 'TSWH1'", K)))
        ' The withdrawal keeps its destination location.
        Assert.Equal("TSWHU2", CStr(Sql("SELECT p.UBICAZIONEDESTINAZIONE FROM dt_maga_list_prel p JOIN dt_maga_list_rows r ON r.CHIAVE = p.CHIAVERIGALISTA WHERE r.CHIAVELISTA = ?", K)))
    End Sub

    <Fact>
    Public Sub HandheldSendsPickingListInSecondaryMode()
        ' the company's MODALITASECOM: the withdrawals of a row are grouped and stored as well
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, VALORI, CONDIZIONE) VALUES ('01', 'LISTEMAGAZZINO', 'TSWHC', 1, 'Liste dei test', 'SN', 'TSWHC', '')")
        ' MODALITASECOM on for GestioneMagazzino in company 01, with empty group and user; the
        ' Finally removes it.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, VALORE) VALUES ('01', '', '', 'GestioneMagazzino', '', 'MODALITASECOM', 'True')")
        Try
            ' One withdrawal of 2, sent twice under a row of 4.
            Dim Prelievo = "{""WDate"":""20261214"",""Quantity"":2,""OriginSite"":""TSWHU1"",""DestinationSite"":""TSWHU2"",""LotNumber"":"""",""SerialLabelNumber"":"""",""SerialCodeNumber"":"""",""UMWeight"":"""",""PalletCode"":"""",""BoxCode"":""""}"
            Dim Lista = "{""Key"":0,""Description"":""Lista dal lettore"",""Type"":0,""OriginWarehouse"":""TSWHM"",""DestinationWarehouse"":""TSWHM"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":""TSWHC"",""OriginSiteDefault"":"""",""DestinationSiteDefault"":""""," &
                """RowsList"":[{""Key"":0,""ProductCode"":""TSWH1"",""UnitOfMeasure"":""NR"",""Quantity"":4,""CompletedQuantity"":4,""OriginWarehouse"":""TSWHM"",""DestinationWarehouse"":""TSWHM""," &
                """WithdrawalsList"":[" & Prelievo & "," & Prelievo & "]}]}"
            Dim R = Send("POST", "WarehousePicking.svc/SendPickingList", Lista, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01")
            Assert.Equal("0", JsonValue(R.Body, "ErrorType"))
            Dim K = CInt(Sql("SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF = 'TSWHC'"))
            ' The stored withdrawals still total 4.
            Assert.Equal(4D, CDec(Sql("SELECT SUM(p.QUANTITA) FROM dt_maga_list_prel p JOIN dt_maga_list_rows r ON r.CHIAVE = p.CHIAVERIGALISTA WHERE r.CHIAVELISTA = ?", K)))
            ' Every withdrawal goes to TSWHU2, so a single matching row with a total of 4 means
            ' the two withdrawals of 2 were stored as one of 4.
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_maga_list_prel p JOIN dt_maga_list_rows r ON r.CHIAVE = p.CHIAVERIGALISTA WHERE r.CHIAVELISTA = ? AND p.UBICAZIONEDESTINAZIONE = 'TSWHU2'", K)))
        Finally
            ' Only the function row needs removing here; lists and configuration go with Pulisci.
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA = 'GestioneMagazzino' AND FUNZIONE = 'MODALITASECOM'")
        End Try
    End Sub

    <Fact>
    Public Sub SiteCheckMatchesWholeCodesOfTheList()
        ' UTILIZZOUBIDEST 0 (Escludi): a listed location is refused, as the picking list's stock leaves it out; TSWHU1 is not listed, TSWHU10 is
        Sql("UPDATE dt_maga_list_preset SET UTILIZZOUBIDEST = 0, LISTAUBIDESTINAZIONE = 'TSWHU10,TSWHU2' WHERE CODICE = 'TSWHC'")
        ' TSWHU1 is accepted: it is only a prefix of the listed TSWHU10, not a listed code.
        Assert.Equal("true", Send("GET", "Warehouse.svc/CheckSiteCode?ConfigurationCode=TSWHC&SiteCode=TSWHU1", Nothing, H).Body)
        ' TSWHU2 is listed, so with the exclusion it is refused.
        Assert.Equal("false", Send("GET", "Warehouse.svc/CheckSiteCode?ConfigurationCode=TSWHC&SiteCode=TSWHU2", Nothing, H).Body)
    End Sub
End Class
