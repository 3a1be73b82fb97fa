' Warehouse.svc/setBadged over HTTP: the handheld shows the guest's entry and exit in words from the GestioneAccessiHR dictionary.
Public Class BadgeOspitiMessaggiTests
    <Fact>
    Public Sub EntryAndExitAreWorded()
        Dim H = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
        Sql("INSERT INTO an_accessi_osp_badge (CODICE, CODICEHEX, DESCRIZIONE, DATAINSERIMENTO, CODICEOSPITE, DITTA) VALUES ('380001', '5CC61', 'Badge ospiti', 20261214, 'BOM01', '01')")
        Sql("INSERT INTO dt_accessi_osp (CODICE, NOME, COGNOME, AZIENDA, VALIDITADA, VALIDITAA, NOTE, CODICEBADGE, DATAINSERIMENTO, DITTA) VALUES ('BOM01', 'Anna', 'Bianchi', 'Fornitore', 20260101, 20991231, '', '380001', NOW(), '01')")
        Dim Badge = "{""Badge"":""380001"",""UserName"":""pwnet""}"
        Dim Entrata = Send("POST", "Warehouse.svc/setBadged", Badge, H).Body
        Dim Uscita = Send("POST", "Warehouse.svc/setBadged", Badge, H).Body
        Assert.True(JsonValue(Entrata, "Message") = "Ingresso registrato" AndAlso JsonValue(Uscita, "Message") = "Uscita registrata", Entrata & Uscita)
    End Sub
End Class
