' 006 production orders of a product with a production cycle: the order made by the screen takes the cycle's phases
' (order 990041, removed by OrdiniJobsTests).
Public Class OrdiniCicloTests
    Implements IDisposable
    ''' <summary>
    ''' Base is an OrdiniJobsTests, so its constructor seeds the storage phase, shift, component and
    ''' causale first, and its Dispose, called last here, deletes every order numbered 9900%, 990041
    ''' included.
    ''' </summary>
    Private ReadOnly Base As New OrdiniJobsTests

    Sub New()
        ' INSERT IGNORE leaves a leftover FTS2 row as it is, so the constructor still runs after
        ' an interrupted run.
        Sql("INSERT IGNORE INTO an_prz_fasi (CODICE, DESCRIZIONE, DITTA) VALUES ('FTS2', 'Sbavatura prova', '01')")
        ' Two cycle rows for PRD-OP1, sequences 10 and 20 on PRESSA1, both valid from 20000101 to
        ' 99991231, so an order dated 20240315 falls inside both.
        Sql("INSERT INTO dt_prz_cicli (CODICEPRODOTTO, SEQUENZA, FASEPRODUZIONE, CENTRODILAVORO, DATAINIZIO, DATAFINE, DITTA) VALUES ('PRD-OP1', 10, 'FTST', 'PRESSA1', 20000101, 99991231, '01'), ('PRD-OP1', 20, 'FTS2', 'PRESSA1', 20000101, 99991231, '01')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The cycle rows that name FTS2 go before the FTS2 phase itself.
        Sql("DELETE FROM dt_prz_cicli WHERE CODICEPRODOTTO='PRD-OP1'") : Sql("DELETE FROM an_prz_fasi WHERE CODICE='FTS2'")
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub OrderTakesTheProductCyclePhases()
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=inserisciordine&confermato=true&numeroordine=990041&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=40&lineaproduzione=LTST&dataconsegnarichiesta=20240405")
        ' Only FTST and FTS2 rows of the newest order numbered 990041 are counted; expect 2, one
        ' per cycle row.
        Dim Fasi = Sql("SELECT COUNT(*) FROM dt_ordprz_fasi WHERE CODICEFASE IN ('FTST', 'FTS2') AND CHIAVEORDINE=(SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE='990041')")
        Assert.True(CInt(Fasi) = 2, Right(Html, 300) & Log())
    End Sub
End Class
