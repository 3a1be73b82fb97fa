' 006 production-order windows and the kernel functions they reach: a complaint's return row quantity, page 8's production day
' window, the card's picking-for-production window (a component, a traced lot).
Public Class OrdiniFinestreTests

    ' A supplier DDT return row of a complaint (dt_reclami_ddtfor, 5 pieces), its quantity changed to 8: the row and the
    ' complaint's received quantity take it.
    <Fact>
    Public Sub ComplaintReturnQuantityIsChanged()
        Sql("INSERT INTO an_reclami_tipo (CHIAVE, DESCRIZIONE, DITTA) VALUES (99006, 'Reclamo reso', '01')")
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

    ' A supplier DDT returning one complaint's goods (movements of 15 March 2024): refreshing its references dates that
    ' complaint's return, while a complaint it does not return keeps its own return date.
    <Fact>
    Public Sub DeliveryNoteReferencesDateOnlyItsComplaints()
        Sql("INSERT INTO dt_ddtfor_head (CHIAVE, NUMERODDT, DATADDT, DATAMOVIMENTI, DITTA) VALUES (99007, 'DF007', 20240314, 20240315, '01')")
        Sql("INSERT INTO dt_reclami (NUMERORECLAMO, QUANTITARECLAMO, DATARIC, DITTA) VALUES ('RS007A', 5, 0, '01'), ('RS007B', 5, 20240101, '01')")
        Dim R = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_reclami WHERE NUMERORECLAMO='RS007A'"))
        Sql("INSERT INTO dt_reclami_ddtfor (CHIAVERECLAMO, CHIAVEDDT, QTA, DITTA) VALUES (?, 99007, 5, '01')", R)
        Try
            Assert.True(New PWKernel.FunzioniReclami(Login).AggiornaRiferimentiDDTRientro(99007), Log())
            Assert.Equal(20240315, CInt(Sql("SELECT DATARIC FROM dt_reclami WHERE CHIAVE=?", R)))
            Assert.Equal(20240101, CInt(Sql("SELECT DATARIC FROM dt_reclami WHERE NUMERORECLAMO='RS007B'")))
        Finally
            Sql("DELETE FROM dt_reclami_ddtfor WHERE CHIAVEDDT=99007") : Sql("DELETE FROM dt_reclami WHERE NUMERORECLAMO IN ('RS007A', 'RS007B')") : Sql("DELETE FROM dt_ddtfor_head WHERE CHIAVE=99007")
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

    ' The card's bill of materials in edit mode: its picking-for-production button opens the window, which proposes the component's
    ' need (coefficient 2 on 100 pieces); its Conferma books the component into its warehouse and out of the transit warehouse (the
    ' seed's default causali for behaviours 29 and 32).
    <Fact>
    Public Sub ProductionPickingWindowBooksTheComponent()
        Dim Base As New OrdiniSchedaModificaTests
        Try
            Dim Da = Function(Tipo As Type, Nome As String, Valori As Object()) Tipo.GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
            Dim K = CInt(Da(GetType(OrdiniVersamentiTests), "Ordine", {"990098"}))
            Da(GetType(OrdiniVersamentiTests), "Componente", {K})
            Dim Html = CStr(Da(GetType(OrdiniSchedaModificaTests), "Scheda", {Da(GetType(OrdiniSchedaModificaTests), "TabInModifica", {K, "distinta"})}))
            Dim Finestra = CStr(Da(GetType(OrdiniSchedaModificaTests), "Operazioni", {Clic(Html, {"azione=prelievoperproduzione&"})}))
            Html = CStr(Da(GetType(OrdiniSchedaModificaTests), "Operazioni", {Clic(Finestra, "ButtonConferma")}))
            Assert.True(CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_maga_mov WHERE PRODOTTO='CMP-OJ1' AND MAGAZZINO='TRANSITO' AND CHIAVEORDINE=?", K)) = 200D, Finestra & Html & Log())
        Finally
            Base.Dispose()
        End Try
    End Sub

    ' A traced component (quality parameters with traceability) with a lot in the transit warehouse: the picking window lists the lot
    ' with its available quantity; its Conferma records the lot's picking and hands the pickings over to the label sequence window
    ' with values (its GeneraUrl fragments run).
    <Fact>
    Public Sub ProductionPickingBooksTheTracedLot()
        Dim Base As New OrdiniSchedaModificaTests
        Sql("INSERT INTO an_prod_coqu (CHIAVE, CODICEPRODOTTO, GESTISCITRACCIABILITA, DITTA) VALUES (99006, 'CMP-OJ1', 1, '01')")
        Sql("INSERT INTO dt_lotti_giac (TIPOLOTTO, LOTTOINTERNO, LOTTOESTERNO, CODICEPRODOTTO, MAGAZZINO, QUANTITADISPONIBILE, DITTA) VALUES ('A', 'LI006', 'LOTTO-SW006', 'CMP-OJ1', 'TRANSITO', 150, '01')")
        Try
            Dim Da = Function(Tipo As Type, Nome As String, Valori As Object()) Tipo.GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
            Dim K = CInt(Da(GetType(OrdiniVersamentiTests), "Ordine", {"990099"}))
            Da(GetType(OrdiniVersamentiTests), "Componente", {K})
            Dim Html = CStr(Da(GetType(OrdiniSchedaModificaTests), "Scheda", {Da(GetType(OrdiniSchedaModificaTests), "TabInModifica", {K, "distinta"})}))
            Dim Finestra = CStr(Da(GetType(OrdiniSchedaModificaTests), "Operazioni", {Clic(Html, {"azione=prelievoperproduzione&"})}))
            Assert.True(Finestra.Contains("LOTTO-SW006") AndAlso Finestra.Contains("150"), Finestra & Log())
            Html = CStr(Da(GetType(OrdiniSchedaModificaTests), "Operazioni", {Clic(Finestra, "ButtonConferma")}))
            Assert.True(CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_lotti_prel WHERE CHIAVEDESTINAZIONE IN (SELECT CHIAVE FROM dt_ordprz_dis WHERE CHIAVEORDINE=?)", K)) = 150D, Html & Log())
            Dim Sequenza = Clic(Html, {"azione=gestioneprelievisequenza&"})
            Assert.True(Sequenza.Contains("&origine=&") AndAlso Not Sequenza.Contains("encodeURIComponent"), Sequenza & Html)
        Finally
            Sql("DELETE FROM dt_lotti_prel WHERE CHIAVEDESTINAZIONE IN (SELECT CHIAVE FROM dt_ordprz_dis WHERE CODICEPRODOTTO='CMP-OJ1')") : Sql("DELETE FROM dt_lotti_giac WHERE LOTTOINTERNO='LI006'") : Sql("DELETE FROM an_prod_coqu WHERE CHIAVE=99006")
            Base.Dispose()
        End Try
    End Sub
End Class
