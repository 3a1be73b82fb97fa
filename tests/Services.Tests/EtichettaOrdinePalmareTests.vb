' Warehouse.svc GenerateTag on a configuration of the production order label that the seed's format names (ETICHETTAORDINE):
' the handheld's labels are laid out as that label's PDF and queued to the configuration's printer.
Public Class EtichettaOrdinePalmareTests
    <Fact>
    Public Sub GenerateTagPrintsTheOrderLabelOfTheSeedFormat()
        Dim H = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSEO1', 'Staffa ordine', 'NR', '01', CURRENT_TIMESTAMP)")
        Sql("INSERT INTO pw_config_xstampa (TIPOLOGIA, FORMATO, STAMPANTE, COPIE, DITTA) VALUES (2, 'ETICHETTAORDINE', 'PRTEO', 1, '01')")
        Dim Conf = CInt(Sql("SELECT MAX(CHIAVE) FROM pw_config_xstampa WHERE STAMPANTE = 'PRTEO'"))
        Try
            Dim R = Send("POST", "Warehouse.svc/GenerateTag?ProductCode=TSEO1&LotNumber=&TagFormat=" & Conf & "&Quantity=5&TagNumber=2&EntityCode=", Nothing, H)
            Assert.Equal("true", R.Body)
            Dim Pdf = CStr(Sql("SELECT GROUP_CONCAT(PERCORSODOCUMENTO) FROM dt_arch_xstampa WHERE KCONFETICH = ?", Conf))
            Assert.Equal(2, Pdf.Split(","c).Length)
            Assert.EndsWith(".pdf", Pdf.ToLower)
        Finally
            Sql("DELETE FROM dt_arch_xstampa WHERE KCONFETICH = ?", Conf) : Sql("DELETE FROM dt_label WHERE CODICEPRODOTTO = 'TSEO1'")
            Sql("DELETE FROM pw_config_xstampa WHERE CHIAVE = ?", Conf) : Sql("DELETE FROM an_prod WHERE CODICE = 'TSEO1'")
        End Try
    End Sub
End Class
