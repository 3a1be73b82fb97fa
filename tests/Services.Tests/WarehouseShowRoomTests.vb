' Warehouse.svc GetShowRoomInfo over HTTP: the handheld's showroom card of a product carries its carton weight and sizes,
' kept in the product's additional parameters (an_prod_pa CARTON_*). The test makes and removes its own product.
Public Class WarehouseShowRoomTests
    <Fact>
    Public Sub ShowRoomCardCarriesCartonWeightAndSizes()
        Sql("DELETE FROM an_prod_pa WHERE CODICE = 'TSSR1'") : Sql("DELETE FROM an_prod WHERE CODICE = 'TSSR1'")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSSR1', 'Lampada da esposizione', 'NR', '01', NOW())")
        Sql("INSERT INTO an_prod_pa (CODICE, NUMRIGAVALORE, CARTON_NETTO, CARTON_L, CARTON_W, CARTON_H, DITTA) VALUES ('TSSR1', 1, 4.5, 60, 40, 30, '01')")
        Try
            Dim R = Send("GET", "Warehouse.svc/GetShowRoomInfo?Product=TSSR1", Nothing, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT")
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("Lampada da esposizione", JsonValue(R.Body, "Description"))
            Assert.Equal("4.500000", JsonValue(R.Body, "BoxWeight"))
            Assert.Equal("60.000000|40.000000|30.000000", JsonValue(R.Body, "BoxSizeLength") & "|" & JsonValue(R.Body, "BoxSizeWidth") & "|" & JsonValue(R.Body, "BoxSizeHeight"))
        Finally
            Sql("DELETE FROM an_prod_pa WHERE CODICE = 'TSSR1'") : Sql("DELETE FROM an_prod WHERE CODICE = 'TSSR1'")
        End Try
    End Sub
End Class
