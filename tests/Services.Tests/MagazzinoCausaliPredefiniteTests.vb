' Warehouse.svc over HTTP on the shipped seed's default causali (an_causalimaga_default): the handheld's moves between locations, stock
' corrections, job withdrawals and returns and asset moves book their movements with the causali the seed names for their behaviours.
' Products, warehouses, locations and the job are the tests' own; no causale or default is.
Public Class MagazzinoCausaliPredefiniteTests

    Private ReadOnly H As String() = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}

    <Fact>
    Public Sub LocationMoveAndCorrectionsUseTheSeededCausali()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TCPP1', 'Staffa', 'NR', '01', NOW())")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, UBICAZIONI, DITTA) VALUES ('TCPM', 'Scaffalature', 'true', '01')")
        Sql("INSERT INTO an_maga_ubi (CODICE, DESCRIZIONE, DITTA) VALUES ('TCPU1', 'Scaffale 1', '01'), ('TCPU2', 'Scaffale 2', '01')")
        Sql("INSERT INTO dt_maga_ubi_gia (MAGAZZINO, UBICAZIONE, PRODOTTO, QUANTITA, DATAULTIMAMOVIMENTAZIONEINGRESSO, DITTA) VALUES ('TCPM', 'TCPU1', 'TCPP1', 5, 20260101, '01')")
        Assert.Equal("""""", Send("POST", "Warehouse.svc/MoveSite", "{""CodeID"":1,""ProductCode"":""TCPP1"",""Quantity"":2,""OriginSite"":""TCPU1"",""DestinationSite"":""TCPU2"",""WarehouseCode"":""TCPM"",""LotNumber"":""""}", H).Body)
        Assert.Equal("TRASFSCAR-", CStr(Sql("SELECT CONCAT(CAUSALE, SEGNO) FROM dt_maga_ubi_mov WHERE PRODOTTO = 'TCPP1' AND UBICAZIONE = 'TCPU1'")))
        Assert.Equal("TRASFCAR+", CStr(Sql("SELECT CONCAT(CAUSALE, SEGNO) FROM dt_maga_ubi_mov WHERE PRODOTTO = 'TCPP1' AND UBICAZIONE = 'TCPU2'")))
        ' an unload of 1 and a load of 3 on the second location, booked on the warehouse's stock too
        For Each Q In {-1, 3}
            Assert.Equal("""""", Send("POST", "Warehouse.svc/CorrectionSite?IntLotNumber=&ProductCode=TCPP1&Quantity=" & Q & "&OriginSite=TCPU2&EmployeeCode=pwnet&WarehouseStockCorrection=true&Warehouse=TCPM", Nothing, H).Body)
        Next
        Assert.Equal("RETTSCAR-1.000000,RETTCAR+3.000000", CStr(Sql("SELECT GROUP_CONCAT(CAUSALE, SEGNO, QUANTITA ORDER BY CHIAVE) FROM dt_maga_mov WHERE PRODOTTO = 'TCPP1'")))
        Assert.Equal(4D, CDec(Sql("SELECT QUANTITA FROM dt_maga_ubi_gia WHERE PRODOTTO = 'TCPP1' AND UBICAZIONE = 'TCPU2'")))
        Assert.Equal(2D, CDec(Sql("SELECT QUANTITA FROM dt_maga_gia WHERE PRODOTTO = 'TCPP1' AND MAGAZZINO = 'TCPM'")))
    End Sub

    <Fact>
    Public Sub JobWithdrawalAndReturnUseTheSeededCausali()
        Sql("INSERT INTO dt_commes (CODICE, DESCRIZIONE, AVANZAMENTO, DITTA) VALUES ('TCPJ1', 'Commessa dei prelievi', 'P', '01')")
        Sql("INSERT INTO dt_commes_rows (CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, DITTA, PWDATA) VALUES ('TCPJ1', 'TCPQ', 1, '01', NOW())")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TCPQ', 'Prodotto di commessa', 'NR', '01', NOW())")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, UBICAZIONI, DITTA) VALUES ('TCPN', 'Magazzino commesse', 'false', '01')")
        ' a withdrawal of 3 (OperationType Withdrawal) and a return of 1 (Load)
        For Each Corr In {"3,""OperationType"":2", "1,""OperationType"":1"}
            Dim R = Send("POST", "Warehouse.svc/JobManualCorrection", "{""CodeID"":1,""JobCode"":""TCPJ1"",""ProductCode"":""TCPQ"",""LotNumber"":"""",""Site"":"""",""Warehouse"":""TCPN"",""Quantity"":" & Corr & "}", H)
            Assert.Equal("true", JsonValue(R.Body, "Success"))
        Next
        Assert.Equal("PRELCOMMMAN-3.000000,RESOCOMMMAN+1.000000", CStr(Sql("SELECT GROUP_CONCAT(CAUSALE, SEGNO, QUANTITA ORDER BY CHIAVE) FROM dt_maga_mov WHERE PRODOTTO = 'TCPQ' AND CODICECOMMESSA = 'TCPJ1'")))
        Assert.Equal(-2D, CDec(Sql("SELECT QUANTITA FROM dt_maga_gia WHERE PRODOTTO = 'TCPQ' AND MAGAZZINO = 'TCPN'")))
    End Sub

    <Fact>
    Public Sub AssetMoveAndCorrectionUseTheSeededCausali()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, CESPITE, DITTA, PWDATA) VALUES ('TCPA1', 'Avvitatore', 'NR', 1, '01', NOW())")
        Sql("INSERT INTO an_prod_cesp (CODICEPRODOTTO, DESCCESPITE, DITTA) VALUES ('TCPA1', 'Avvitatore', '01')")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, UBICAZIONI, CESPITI, DITTA) VALUES ('TCPV', 'Cespiti da assegnare', 'false', 'true', '01'), ('TCPF', 'Reparto', 'false', 'false', '01')")
        Sql("INSERT INTO dt_maga_gia (MAGAZZINO, PRODOTTO, QUANTITA, DITTA) VALUES ('TCPV', 'TCPA1', 1, '01')")
        ' the asset leaves the warehouse that holds it and is loaded into the one the handheld names
        Dim R = Send("POST", "Warehouse.svc/AssetManualCorrection", "{""ProductCode"":""TCPA1"",""LotNumber"":"""",""Quantity"":1,""Site"":"""",""Warehouse"":""TCPF"",""Employee"":"""",""OperationType"":1}", H)
        Assert.Equal("false", JsonValue(R.Body, "error"))
        Assert.Equal("TCPV:TRASFSCARCESP-,TCPF:TRASFCARCESP+", CStr(Sql("SELECT GROUP_CONCAT(MAGAZZINO, ':', CAUSALE, SEGNO ORDER BY CHIAVE) FROM dt_maga_mov WHERE PRODOTTO = 'TCPA1'")))
        ' a correction of the asset's stock on a location (a load of 1)
        Sql("INSERT INTO an_maga_ubi (CODICE, DESCRIZIONE, DITTA) VALUES ('TCPU3', 'Armadio cespiti', '01')")
        Assert.Equal("""""", Send("POST", "Warehouse.svc/CorrectionSite?IntLotNumber=&ProductCode=TCPA1&Quantity=1&OriginSite=TCPU3&EmployeeCode=pwnet&WarehouseStockCorrection=true&Warehouse=TCPF", Nothing, H).Body)
        Assert.Equal("RETTCARCESP+", CStr(Sql("SELECT CONCAT(CAUSALE, SEGNO) FROM dt_maga_ubi_mov WHERE PRODOTTO = 'TCPA1' AND UBICAZIONE = 'TCPU3'")))
    End Sub
End Class
