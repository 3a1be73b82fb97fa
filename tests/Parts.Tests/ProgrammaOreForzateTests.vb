' 006 a production programme's hours set by hand from the order card (the programme's row menu): they stay on the programme.
Public Class ProgrammaOreForzateTests
    Implements IDisposable
    ''' <summary>
    ''' Constructed with each test instance; its Dispose runs last, after this class has removed the
    ''' order's own rows.
    ''' </summary>
    Private ReadOnly Base As New OrdiniTests
    ''' <summary>
    ''' Order key set by the test and read by Dispose, so cleanup finds the phases, programmes and
    ''' header to delete.
    ''' </summary>
    Private K As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Phase and programme rows go before the order header they point to by CHIAVEORDINE.
        For Each T In {"dt_ordprz_prog", "dt_ordprz_fasi"} : Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE=?", K) : Next
        Sql("DELETE FROM dt_ordprz WHERE CHIAVE=?", K)
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub HoursSetByHandStayOnTheProgramme()
        K = OrdiniTests.NuovoOrdine("OPT-OF1")
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, SEQUENZA, SOGGETTARILEVAZIONE, MAGAZZINOVERSAMENTO, DITTA) VALUES (?, 'FTST', 'PRD-OP1', 'PZ', 40, 'LTST', 10, 'true', 'MAGT1', '01')", K)
        ' The phase is inserted first because the programme row carries its key; MAX(CHIAVE) picks
        ' the row just inserted for this order.
        Dim F = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K))
        Sql("INSERT INTO dt_ordprz_prog (CHIAVEORDINE, CHIAVEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, IMPIANTO, NUMEROOPERAI, DATAINIZIO, DATAFINE, DITTA) VALUES (?, ?, 'PRD-OP1', 'PZ', 40, 'LTST', 'PRESSA1', 1, 20240320, 20240321, '01')", K, F)
        Dim P = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_prog WHERE CHIAVEORDINE=?", K))
        ' The action gets totore=5 and an ordinary pause of 0.5; the asserts expect TOTALEORE to
        ' keep the typed 5 and OREFORZATE to be 1.
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=impostaorelavorazione&confermato=true&chiaveordine=" & K & "&chiaveprogramma=" & P & "&totore=5&pausaord=0.5&pausast=0")
        Assert.True(CDec(Sql("SELECT TOTALEORE FROM dt_ordprz_prog WHERE CHIAVE=?", P)) = 5D, Left(Html, 300) & Log())
        Assert.Equal(1, CInt(Sql("SELECT OREFORZATE FROM dt_ordprz_prog WHERE CHIAVE=?", P)))
    End Sub
End Class
