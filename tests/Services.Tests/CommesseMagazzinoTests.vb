' Warehouse.svc on jobs (dt_commes with the columns the kernel reads and writes), over HTTP: a manual withdrawal charged to a job
' and the handheld's job search, on the seed's default causali. Each test starts from its own job, product and warehouse, removed afterwards.
Public Class CommesseMagazzinoTests
    Implements IDisposable

    ''' <summary>
    ''' Headers sent with every request in this class: basic credentials of the warehouse user,
    ''' company 01, user code pwnet and Italian language.
    ''' </summary>
    Private ReadOnly H As String() = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test gets these rows and Dispose removes
    ''' them afterwards.
    ''' </summary>
    Public Sub New()
        ' Clearing first removes rows left by a run that stopped before Dispose, so the inserts
        ' below do not meet rows with the same codes.
        Pulisci()
        ' Two jobs with the same prefix: TI37J1 with AVANZAMENTO 'P' and TI37J2 with 'C'. The
        ' search test tells them apart only by this state and the closing date set next.
        Sql("INSERT INTO dt_commes (CODICE, DESCRIZIONE, AVANZAMENTO, DITTA) VALUES ('TI37J1', 'Commessa aperta dei test', 'P', '01'), ('TI37J2', 'Commessa chiusa dei test', 'C', '01')")
        Sql("UPDATE dt_commes SET DATACHIUSURA = 20260101 WHERE CODICE = 'TI37J2'")
        ' The product is listed on the open job before any withdrawal is charged to it.
        Sql("INSERT INTO dt_commes_rows (CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, DITTA, PWDATA) VALUES ('TI37J1', 'TI37Q', 1, '01', NOW())")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TI37Q', 'Prodotto di commessa', 'NR', '01', CURRENT_TIMESTAMP)")
        ' The warehouse is written with UBICAZIONI 'false', and the withdrawal request leaves Site
        ' empty.
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, UBICAZIONI, DITTA) VALUES ('TI37N', 'Magazzino commesse', 'false', '01')")
    End Sub

    ''' <summary>
    ''' Deletes by the test's own codes. 'TI37J%' matches both jobs. The job's detail and rows go
    ''' before the job itself, and the movement and stock the withdrawal writes go before the
    ''' product.
    ''' </summary>
    Private Sub Pulisci()
        For Each T In {"dt_commes_detail", "dt_commes_rows"}
            Sql("DELETE FROM " & T & " WHERE CODICECOMMESSA LIKE 'TI37J%'")
        Next
        Sql("DELETE FROM dt_commes WHERE CODICE LIKE 'TI37J%'")
        Sql("DELETE FROM dt_maga_mov WHERE PRODOTTO = 'TI37Q'")
        Sql("DELETE FROM dt_maga_gia WHERE PRODOTTO = 'TI37Q'")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TI37Q'")
        Sql("DELETE FROM an_magazzini WHERE CODICE = 'TI37N'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Pulisci()
    End Sub

    <Fact>
    Public Sub WithdrawalIsChargedToTheJob()
        Dim R = Send("POST", "Warehouse.svc/JobManualCorrection", "{""CodeID"":1,""JobCode"":""TI37J1"",""ProductCode"":""TI37Q"",""LotNumber"":"""",""Quantity"":3,""Site"":"""",""Warehouse"":""TI37N"",""OperationType"":2}", H)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Assert.Equal("true", JsonValue(R.Body, "Success"))
        ' The movement must carry the seed's manual job withdrawal causale and the job code. The
        ' same quantity 3 must then appear as QUANTITAINCOMMESSA on the job detail.
        Assert.Equal(3D, CDec(Sql("SELECT QUANTITA FROM dt_maga_mov WHERE PRODOTTO = 'TI37Q' AND CAUSALE = 'PRELCOMMMAN' AND CODICECOMMESSA = 'TI37J1'")))
        Assert.Equal(3D, CDec(Sql("SELECT QUANTITAINCOMMESSA FROM dt_commes_detail WHERE CODICECOMMESSA = 'TI37J1' AND CODICEPRODOTTO = 'TI37Q'")))
        ' a job that is not there is refused with its message
        Assert.Equal("false", JsonValue(Send("POST", "Warehouse.svc/JobManualCorrection", "{""CodeID"":1,""JobCode"":""TI37JX"",""ProductCode"":""TI37Q"",""LotNumber"":"""",""Quantity"":3,""Site"":"""",""Warehouse"":""TI37N"",""OperationType"":2}", H).Body, "Success"))
    End Sub

    <Fact>
    Public Sub JobSearchListsTheOpenJobs()
        ' The prefix TI37J matches both jobs' codes, so leaving out TI37J2 comes from its state
        ' and not from the search text.
        Dim R = Send("GET", "Warehouse.svc/GetCodeValueList?SearchOperationType=1&StrSearch=TI37J", Nothing, H)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Assert.Contains("""Code"":""TI37J1""", R.Body)
        Assert.DoesNotContain("TI37J2", R.Body)
    End Sub
End Class
