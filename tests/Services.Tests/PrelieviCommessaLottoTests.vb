' Warehouse.svc/JobManualCorrection over HTTP with a traced product: the lot the handheld names is withdrawn for the job and
' taken back on a return, so its available stock in the warehouse follows. Job, product, warehouse and lot are the test's own.
Public Class PrelieviCommessaLottoTests
    Implements IDisposable

    ''' <summary>
    ''' Headers for every Send in this class, as name/value pairs in order: basic credentials, then
    ''' company 01, user pwnet and language IT.
    ''' </summary>
    Private ReadOnly H As String() = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this setup runs before every test. Pulisci
    ''' comes first so that rows left by a run that stopped before Dispose don't clash with these
    ''' inserts.
    ''' </summary>
    Public Sub New()
        Pulisci()
        Sql("INSERT INTO dt_commes (CODICE, DESCRIZIONE, AVANZAMENTO, DITTA) VALUES ('TPCLJ', 'Commessa dei lotti', 'P', '01')")
        Sql("INSERT INTO dt_commes_rows (CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, DITTA, PWDATA) VALUES ('TPCLJ', 'TPCLP', 1, '01', NOW())")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TPCLP', 'Cavo tracciato', 'NR', '01', CURRENT_TIMESTAMP)")
        ' The an_prod_coqu row with GESTISCITRACCIABILITA = 1 is the product's traced setting. Its
        ' fixed CHIAVE 99047 differs from the keys the other tests in this folder use.
        Sql("INSERT INTO an_prod_coqu (CHIAVE, CODICEPRODOTTO, GESTISCITRACCIABILITA, DITTA) VALUES (99047, 'TPCLP', 1, '01')")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, UBICAZIONI, DITTA) VALUES ('TPCLM', 'Magazzino cantiere', 'false', '01')")
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, DATALOTTO, STATOANALISILOTTO, STATOUTILIZZO, DITTA) VALUES ('P', 'TPCLL1', 'TPCLP', 20261201, '0', '0', '01')")
        ' The lot's stock row takes CHIAVETESTATALOTTO from the head inserted just above and
        ' starts with 10 available in TPCLM. The final asserts count from this 10.
        Sql("INSERT INTO dt_lotti_giac (CHIAVETESTATALOTTO, TIPOLOTTO, LOTTOINTERNO, CODICEPRODOTTO, MAGAZZINO, QUANTITADISPONIBILE, DITTA) SELECT CHIAVE, 'P', 'TPCLL1', 'TPCLP', 'TPCLM', 10, '01' FROM dt_lotti_head WHERE LOTTOINTERNO = 'TPCLL1'")
    End Sub

    ''' <summary>
    ''' Deletes children before parents: the job's detail and rows before the job, then movements
    ''' and stock before the lot, and the lot before the product. Each delete is filtered on the
    ''' test's own codes, so other data stays as it is.
    ''' </summary>
    Private Sub Pulisci()
        For Each T In {"dt_commes_detail", "dt_commes_rows"}
            Sql("DELETE FROM " & T & " WHERE CODICECOMMESSA = 'TPCLJ'")
        Next
        Sql("DELETE FROM dt_commes WHERE CODICE = 'TPCLJ'")
        Sql("DELETE FROM dt_maga_mov WHERE PRODOTTO = 'TPCLP'")
        Sql("DELETE FROM dt_maga_gia WHERE PRODOTTO = 'TPCLP'")
        Sql("DELETE FROM dt_lotti_giac WHERE CODICEPRODOTTO = 'TPCLP'")
        Sql("DELETE FROM dt_lotti_head WHERE CODICEPRODOTTO = 'TPCLP'")
        Sql("DELETE FROM an_prod_coqu WHERE CODICEPRODOTTO = 'TPCLP'")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TPCLP'")
        Sql("DELETE FROM an_magazzini WHERE CODICE = 'TPCLM'")
    End Sub

    ''' <summary>
    ''' Dispose runs after each test and also removes what the service wrote, such as the job detail
    ''' rows, movements and dt_maga_gia stock.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Pulisci()
    End Sub

    <Fact>
    Public Sub WithdrawalAndReturnMoveTheLotsAvailableStock()
        ' The two bodies differ only in these fields and are sent in order: a withdrawal of 3
        ' (OperationType 2), then a return of 1 (OperationType 1).
        For Each Op In {"""Quantity"":3,""OperationType"":2", """Quantity"":1,""OperationType"":1"}
            Dim R = Send("POST", "Warehouse.svc/JobManualCorrection", "{""CodeID"":1,""JobCode"":""TPCLJ"",""ProductCode"":""TPCLP"",""LotNumber"":""TPCLL1"",""Site"":"""",""Warehouse"":""TPCLM""," & Op & "}", H)
            Assert.Equal("true", JsonValue(R.Body, "Success"))
        Next
        ' Available stock is 10 - 3 + 1 = 8.
        Assert.Equal(8D, CDec(Sql("SELECT QUANTITADISPONIBILE FROM dt_lotti_giac WHERE LOTTOINTERNO = 'TPCLL1' AND MAGAZZINO = 'TPCLM'")))
        ' Each call leaves one movement linked to the lot head through CHIAVETESTATALOTTO, so
        ' there are 2 in all.
        Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM dt_maga_mov m JOIN dt_lotti_head l ON l.CHIAVE = m.CHIAVETESTATALOTTO WHERE m.PRODOTTO = 'TPCLP' AND l.LOTTOINTERNO = 'TPCLL1'")))
    End Sub
End Class
