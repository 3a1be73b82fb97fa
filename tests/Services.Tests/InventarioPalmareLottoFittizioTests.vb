' WarehousePicking.svc SendInventory over HTTP: a handheld counts a traced product under the dummy lot number ("000000"), and the
' inventory row is stored on a new dummy lot numbered by the seed's lot counter. The test starts from its own product, warehouse
' and open inventory, removed afterwards.
Public Class InventarioPalmareLottoFittizioTests
    Implements IDisposable

    ''' <summary>
    ''' Deletes child rows before their parents: inventory rows, then the inventory header, lot
    ''' stock and lot headers, then the product's traceability row, the product and the warehouse.
    ''' The constructor also runs it first, so rows left by an aborted run cannot clash with the
    ''' inserts that follow.
    ''' </summary>
    Private Sub Pulisci()
        Sql("DELETE FROM dt_invent_rows WHERE CODICEPRODOTTO = 'TSIPF'")
        Sql("DELETE FROM dt_invent WHERE DESCRIZIONE = 'Inventario del palmare'")
        Sql("DELETE FROM dt_lotti_giac WHERE CODICEPRODOTTO = 'TSIPF'")
        Sql("DELETE FROM dt_lotti_head WHERE CODICEPRODOTTO = 'TSIPF'")
        Sql("DELETE FROM an_prod_coqu WHERE CODICEPRODOTTO = 'TSIPF'")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TSIPF'")
        Sql("DELETE FROM an_magazzini WHERE CODICE = 'TSIPM'")
    End Sub

    Public Sub New()
        Pulisci()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSIPF', 'Prodotto tracciato', 'NR', '01', CURRENT_TIMESTAMP)")
        Sql("INSERT INTO an_prod_coqu (CHIAVE, CODICEPRODOTTO, GESTISCITRACCIABILITA, DITTA) VALUES (99301, 'TSIPF', 1, '01')")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, LETTORE, UBICAZIONI, DITTA) VALUES ('TSIPM', 'Magazzino del palmare', '1', 'false', '01')")
        ' The inventory is open ('A') on TSIPM and carries the description Pulisci deletes by, so
        ' SendInventory has an inventory of this warehouse to write into.
        Sql("INSERT INTO dt_invent (DESCRIZIONE, DATAINVENTARIO, STATOINVENTARIO, MAGAZZINI, DITTA) VALUES ('Inventario del palmare', 20261214, 'A', 'TSIPM', '01')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Pulisci()
    End Sub

    <Fact>
    Public Sub ProdottoTracciatoContatoSulLottoFittizio()
        Dim Inv = "{""Key"":""0"",""Warehouse"":""TSIPM"",""User"":""pwnet"",""InventoryRows"":[{""ProductCode"":""TSIPF"",""Quantity"":4,""Site"":"""",""LotNumber"":""000000"",""LabelNumber"":9,""CodeID"":1,""UM"":""NR""}]}"
        Dim R = Send("POST", "WarehousePicking.svc/SendInventory", Inv, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01")
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Assert.Equal("", JsonValue(R.Body, "ErrorCode"))
        ' The count under the dummy number must create a lot header of type 'X' for the product.
        ' Its key ties together the two checks below.
        Dim Lotto = CInt(Sql("SELECT CHIAVE FROM dt_lotti_head WHERE CODICEPRODOTTO = 'TSIPF' AND TIPOLOTTO = 'X'"))
        ' The new lot's internal number must be six digits, the same shape as the number the
        ' handheld sent.
        Assert.Matches("^[0-9]{6}$", CStr(Sql("SELECT LOTTOINTERNO FROM dt_lotti_head WHERE CHIAVE = ?", Lotto)))
        ' The stored row keeps the sent quantity 4 and label 9, and reaches the new lot through
        ' CHIAVETESTATALOTTOESISTENTE.
        Assert.Equal(4D, CDec(Sql("SELECT QUANTITA FROM dt_invent_rows WHERE CODICEPRODOTTO = 'TSIPF' AND CHIAVETESTATALOTTOESISTENTE = ? AND ETICHETTA = 9", Lotto)))
    End Sub
End Class
