' 006 sweep: jobs of the production-order screens and of the kernel functions they reach that stopped on a slip.
Public Class Ordini006SweepTests

    ' A supplier DDT return row of a complaint (dt_reclami_ddtfor, 5 pieces), its quantity changed to 8: the row and the
    ' complaint's received quantity take it.
    <Fact>
    Public Sub ComplaintReturnQuantityIsChanged()
        Sql("INSERT INTO an_reclami_tipo (CHIAVE, DESCRIZIONE, DITTA) VALUES (99006, 'Reclamo sweep', '01')")
        Sql("INSERT INTO dt_reclami (NUMERORECLAMO, TIPOLOGIARECLAMO, QUANTITARECLAMO, DITTA) VALUES ('RS006', 99006, 10, '01')")
        Dim R = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_reclami WHERE NUMERORECLAMO='RS006'"))
        Sql("INSERT INTO dt_reclami_ddtfor (CHIAVERECLAMO, CHIAVERIGADDT, QTA, DITTA) VALUES (?, 99006, 5, '01')", R)
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_reclami_ddtfor WHERE CHIAVERECLAMO=?", R))
        Try
            Assert.True(New PWKernel.FunzioniReclami(Login).ModificaDDTRientroReclamo(K, 8D), Log())
            Assert.Equal(8D, CDec(Sql("SELECT QTA FROM dt_reclami_ddtfor WHERE CHIAVE=?", K)))
            Assert.Equal(8D, CDec(Sql("SELECT QTARIC FROM dt_reclami WHERE CHIAVE=?", R)))
        Finally
            Sql("DELETE FROM dt_reclami_ddtfor WHERE CHIAVERECLAMO=?", R) : Sql("DELETE FROM dt_reclami WHERE CHIAVE=?", R) : Sql("DELETE FROM an_reclami_tipo WHERE CHIAVE=99006")
        End Try
    End Sub

    ' The plant's calendar parameters for the year (7 working hours every weekday, from 6:30): page 8's production day window,
    ' opened from a day of the month, proposes them for that day.
    <Fact>
    Public Sub ProductionDayWindowProposesThePlantHours()
        Dim Base As New OrdiniTests, Anno = Today.Year
        Dim Giorni = {"LUN", "MAR", "MER", "GIO", "VEN", "SAB", "DOM"}
        Sql("INSERT INTO dt_calendar_para (CHIAVE, ANNO, IMPIANTO, " & String.Join(", ", Giorni.Select(Function(g) "ORELAVORATIVE" & g & ", ORAINIZIO" & g)) & ", DITTA) VALUES (99006, ?, 'PRESSA1', " & String.Join(", ", Giorni.Select(Function(g) "7, '06:30:00'")) & ", '01')", Anno)
        Try
            Dim Pagina = Function(Query As String) Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, Query)
            Dim Html = Pagina("app=GestioneOrdiniProduzione&page=8&azione=caricatabella&impiantoprod=PRESSA1&anno=" & Anno & "&mese=" & Today.Month & "&container1=C1&container2=C2&container3=C3")
            Dim Giorno = Clic(Html, {"azione=impostagiornataproduzione&", "datainizio=" & Anno})
            Html = Pagina(Giorno)
            Assert.True(Regex.IsMatch(Html, "value=""7""[^>]*TextOreLavorative""|TextOreLavorative""[^>]*value=""7"""), Giorno & Html & Log())
        Finally
            Sql("DELETE FROM dt_calendar_para WHERE CHIAVE=99006") : Base.Dispose()
        End Try
    End Sub
End Class
