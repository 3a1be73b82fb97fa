' Warehouse.svc/setBadged over HTTP: the handheld shows the guest's entry and exit in words from the GestioneAccessiHR dictionary,
' and lets out a guest whose validity has no end date.
Public Class BadgeOspitiMessaggiTests
    <Fact>
    Public Sub EntryAndExitAreWorded()
        ' H lists request headers as alternating name and value entries; the Italian messages
        ' asserted below go with the Language value IT.
        Dim H = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
        ' The badge row points to guest BOM01 through CODICEOSPITE, and the guest row points back
        ' through CODICEBADGE. Both links are in place before the first call.
        Sql("INSERT INTO an_accessi_osp_badge (CODICE, CODICEHEX, DESCRIZIONE, DATAINSERIMENTO, CODICEOSPITE, DITTA) VALUES ('380001', '5CC61', 'Badge ospiti', 20261214, 'BOM01', '01')")
        ' Validity runs from 20260101 to 20991231, so the guest is within validity when the test
        ' runs.
        Sql("INSERT INTO dt_accessi_osp (CODICE, NOME, COGNOME, AZIENDA, VALIDITADA, VALIDITAA, NOTE, CODICEBADGE, DATAINSERIMENTO, DITTA) VALUES ('BOM01', 'Anna', 'Bianchi', 'Fornitore', 20260101, 20991231, '', '380001', NOW(), '01')")
        Dim Badge = "{""Badge"":""380001"",""UserName"":""pwnet""}"
        Dim Entrata = Send("POST", "Warehouse.svc/setBadged", Badge, H).Body
        ' The same badge is posted twice in a row: the first call records the entry and the second
        ' records the exit. Both bodies go into the failure message.
        Dim Uscita = Send("POST", "Warehouse.svc/setBadged", Badge, H).Body
        Assert.True(JsonValue(Entrata, "Message") = "Ingresso registrato" AndAlso JsonValue(Uscita, "Message") = "Uscita registrata", Entrata & Uscita)
    End Sub

    <Fact>
    Public Sub GuestWithoutValidityEndIsLetOut()
        Dim H = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}
        Sql("INSERT INTO an_accessi_osp_badge (CODICE, CODICEHEX, DESCRIZIONE, DATAINSERIMENTO, CODICEOSPITE, DITTA) VALUES ('380002', '5CC62', 'Badge ospiti', 20261214, 'BOM02', '01')")
        ' VALIDITAA is left out of the column list, so this guest has no validity end.
        Sql("INSERT INTO dt_accessi_osp (CODICE, NOME, COGNOME, AZIENDA, VALIDITADA, NOTE, CODICEBADGE, DATAINSERIMENTO, DITTA) VALUES ('BOM02', 'Anna', 'Bianchi', 'Fornitore', 20260101, '', '380002', NOW(), '01')")
        Dim Badge = "{""Badge"":""380002"",""UserName"":""pwnet""}"
        ' This first post records the entry; its reply is not checked here.
        Send("POST", "Warehouse.svc/setBadged", Badge, H)
        Dim Uscita = Send("POST", "Warehouse.svc/setBadged", Badge, H).Body
        Assert.Equal("Uscita registrata", JsonValue(Uscita, "Message"))
        ' Exactly one register row for BOM02 has an exit date, so the exit was stored as well as
        ' worded.
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_accessi_regospiti WHERE CODICEOSPITE = 'BOM02' AND DATAUSCITA IS NOT NULL")))
    End Sub
End Class
