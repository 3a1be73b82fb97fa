' 006 production order made by the screen on the shipped seed: its cycle ends with the company's default storage phase, the seed's.
Public Class OrdineFaseStoccaggioSeedTests

    <Fact>
    Public Sub OrderIsMadeOnTheSeedsStoragePhase()
        ' Supplies the product, warehouse and line the order needs. Finally disposes it even when
        ' the assertion fails.
        Dim Base As New OrdiniTests
        Try
            Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=inserisciordine&confermato=true&numeroordine=990052&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=40&lineaproduzione=LTST&dataconsegnarichiesta=20240405")
            ' GROUP_CONCAT joins all of the order's phase codes. The lone value STOCCAGGIO means
            ' the cycle holds only that phase; an order with no phases gives NULL, which becomes
            ' an empty string below.
            Dim Fasi = Sql("SELECT GROUP_CONCAT(F.CODICEFASE) FROM dt_ordprz_fasi F JOIN dt_ordprz O ON O.CHIAVE = F.CHIAVEORDINE WHERE O.NUMEROORDINE = '990052'")
            Assert.True(CStr(If(IsDBNull(Fasi), "", Fasi)) = "STOCCAGGIO", Right(Html, 600) & Log())
        Finally
            For Each T In {"dt_ordprz_prog", "dt_ordprz_fasi", "dt_ordprz_dis"}
                Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE NUMEROORDINE = '990052')")
            Next
            ' Also deletes ORDINEPRODUZIONE counter rows numbered 990000 or above, so the number
            ' the screen used does not carry over into other tests.
            Sql("DELETE FROM dt_ordprz WHERE NUMEROORDINE = '990052'") : Sql("DELETE FROM pw_contatori WHERE CODICE='ORDINEPRODUZIONE' AND NUMERO>=990000") : Base.Dispose()
        End Try
    End Sub
End Class
