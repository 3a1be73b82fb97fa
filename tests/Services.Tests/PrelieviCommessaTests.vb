' Warehouse.svc/JobManualCorrection over HTTP on a job: further withdrawals of a product are charged to the same row of the job's one
' AGGIUNTIVI container, and a return (Load) takes back what the job was charged, on the seed's default causali. Job, product and warehouse
' are the test's own.
Public Class PrelieviCommessaTests
    Implements IDisposable

    Private ReadOnly H As String() = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}

    Public Sub New()
        Pulisci()
        Sql("INSERT INTO dt_commes (CODICE, DESCRIZIONE, AVANZAMENTO, DITTA) VALUES ('TPRJ1', 'Commessa dei prelievi', 'P', '01')")
        Sql("INSERT INTO dt_commes_rows (CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, DITTA, PWDATA) VALUES ('TPRJ1', 'TPRQ', 1, '01', NOW())")
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TPRQ', 'Prodotto prelevato', 'NR', '01', CURRENT_TIMESTAMP)")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, UBICAZIONI, DITTA) VALUES ('TPRN', 'Magazzino prelievi', 'false', '01')")
    End Sub

    Private Sub Pulisci()
        For Each T In {"dt_commes_detail", "dt_commes_rows"}
            Sql("DELETE FROM " & T & " WHERE CODICECOMMESSA = 'TPRJ1'")
        Next
        Sql("DELETE FROM dt_commes WHERE CODICE = 'TPRJ1'")
        Sql("DELETE FROM dt_maga_mov WHERE PRODOTTO = 'TPRQ'")
        Sql("DELETE FROM dt_maga_gia WHERE PRODOTTO = 'TPRQ'")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TPRQ'")
        Sql("DELETE FROM an_magazzini WHERE CODICE = 'TPRN'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Pulisci()
    End Sub

    Private Function Correzione(Quantita As Integer, Operazione As Integer) As String
        Dim R = Send("POST", "Warehouse.svc/JobManualCorrection", "{""CodeID"":1,""JobCode"":""TPRJ1"",""ProductCode"":""TPRQ"",""LotNumber"":"""",""Quantity"":" & Quantita &
                     ",""Site"":"""",""Warehouse"":""TPRN"",""OperationType"":" & Operazione & "}", H)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Return JsonValue(R.Body, "Success")
    End Function

    <Fact>
    Public Sub WithdrawalsShareOneContainerAndAReturnIsTakenBack()
        ' two withdrawals (OperationType Withdrawal)
        Assert.Equal("true", Correzione(3, 2))
        Assert.Equal("true", Correzione(2, 2))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_commes_detail WHERE CODICECOMMESSA = 'TPRJ1' AND CODICEPRODOTTO = 'AGGIUNTIVI'")))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_commes_detail WHERE CODICECOMMESSA = 'TPRJ1' AND CODICEPRODOTTO = 'TPRQ'")))
        Assert.Equal(5D, CDec(Sql("SELECT QUANTITAINCOMMESSA FROM dt_commes_detail WHERE CODICECOMMESSA = 'TPRJ1' AND CODICEPRODOTTO = 'TPRQ'")))
        ' a return of one piece (OperationType Load) is taken back from that row and loaded into the warehouse
        Assert.Equal("true", Correzione(1, 1))
        Assert.Equal(4D, CDec(Sql("SELECT QUANTITAINCOMMESSA FROM dt_commes_detail WHERE CODICECOMMESSA = 'TPRJ1' AND CODICEPRODOTTO = 'TPRQ'")))
        Assert.Equal(1D, CDec(Sql("SELECT QUANTITA FROM dt_maga_mov WHERE PRODOTTO = 'TPRQ' AND CAUSALE = 'RESOCOMMMAN' AND CODICECOMMESSA = 'TPRJ1'")))
    End Sub
End Class
