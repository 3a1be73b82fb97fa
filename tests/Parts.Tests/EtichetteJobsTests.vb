' 014 labels: the jobs of the page-2 dispatcher and of the screens 5 and 6, each on its own data.
Public Class EtichetteJobsTests
    ''' <summary>
    ''' Unlike the other page-2 helpers, this one sends only container2.
    ''' </summary>
    Private Shared Function Pagina2(Query As String) As String
        Return Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container2=C2&" & Query)
    End Function

    <Fact>
    Public Sub RowsWaitingForLabelsAreListed()
        ' The supplier note row has no head; its note key 9901 is used only for the cleanup.
        Sql("INSERT INTO dt_ddtfor_rows (CHIAVEDDT, NUMERODDT, DATADDT, PRODOTTO, DESCPRODOTTO, UM, QUANTITA, TIPORIGA, DITTA, PWDATA) VALUES (9901, 'DF-77', 20240310, 'ART-RDS1', 'Bullone zincato', 'PZ', 6, '1', '01', NOW())")
        Try
            Dim Lista = Schermo(New GestioneEtichette.RicercaRigheDaStampare, "app=GestioneEtichette&page=5&azione=caricatabella&programma=GestioneDDTFornitore&modalita=solodastampare&findprodotto=ART-RDS1")
            Assert.True(Lista.Contains("Bullone zincato") AndAlso Lista.Contains("DF-77"), Lista & Log())
        Finally
            Sql("DELETE FROM dt_ddtfor_rows WHERE CHIAVEDDT=9901")
        End Try
    End Sub

    <Fact>
    Public Sub LabelsAreCreatedForADocumentRow()
        ' The invoice gets one row for ART-LB3 with quantity 10. Its key KR is read back because
        ' it is generated.
        Dim KF = FattureTests.NuovaFattura("TST-L02")
        FattureTests.NuovaRiga(KF, "ART-LB3", "Rondella", 10)
        Dim KR = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF))
        Sql("UPDATE dt_fatven_rows SET DATAFATTURA=20240315, NUMEROFATTURA='TST-L02', INTESTATARIO='CLTST1' WHERE CHIAVE=?", KR)
        ' The preview and the confirmation share Q. tiporigariferimento=5 matches the
        ' TIPORIFERIMENTO 5 that the counts below query.
        Dim Q = "azione=generaetichetteperrigadocumento&tiporigariferimento=5&tabattuale=0&rigariferimento=" & KR & "&testatariferimento=" & KF
        Try
            ' The row's 10 pieces split by capacity 4 give 4 + 4 + 2, so the preview writes 3
            ' pending labels.
            Dim Html = Pagina2(Q & "&azione2=anteprima&capacitaetichette=4")
            Assert.True(Html.Contains("ART-LB3"), Html & Log())
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_label_sos WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR)) = 3, Log())
            ' The confirmation turns the pending labels into real ones: 3 appear in dt_label and
            ' none stay in dt_label_sos.
            Pagina2(Q & "&azione2=confermaanteprima")
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_label WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=? AND CODICEPRODOTTO='ART-LB3'", KR)) = 3, Log())
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_label_sos WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR)))
        Finally
            Sql("DELETE FROM dt_label WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR) : Sql("DELETE FROM dt_label_sos WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR)
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub

    <Fact>
    Public Sub ImportedRowsWithAnOutcomeAreShown()
        ' An imported row with an ESITO text for user pwnet must appear, together with its
        ' outcome, in the window of suspended rows.
        Sql("INSERT INTO tm_config_xstampa (CAUSALE, TIPOLOGIA, PRODOTTO, FORMATO, STAMPANTE, COPIE, ESITO, DITTA, PWUTENTE) VALUES ('CSOS1', 1, 'ART-TM1', 'F1', 'PRT-TM1', 1, 'stampante inesistente', '01', 'pwnet')")
        Try
            Dim Html = Pagina2("azione=generawindowsospese")
            Assert.True(Html.Contains("ART-TM1") AndAlso Html.Contains("stampante inesistente"), Html & Log())
        Finally
            Sql("DELETE FROM tm_config_xstampa WHERE PRODOTTO='ART-TM1'")
        End Try
    End Sub

    <Fact>
    Public Sub LabelConfigurationIsAddedListedAndDeleted()
        Try
            Pagina2("azione=aggiungiconfig&confermato=true&tipologia=1&causale=CTST9&stampante=PRT-TST9&formato=FMT9&copie=2")
            ' The configuration's key is generated, so it is found by its printer. The value is 0
            ' if the add failed.
            Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0) FROM pw_config_xstampa WHERE STAMPANTE='PRT-TST9'"))
            Assert.True(K > 0, Log())
            Dim Lista = Schermo(New GestioneEtichette.GestioneConfigurazioneEtichette, "app=GestioneEtichette&page=6&azione=caricatabella")
            Assert.True(Lista.Contains("PRT-TST9"), Lista & Log())
            Pagina2("azione=eliminaconfig&chiave=" & K)
            ' This counts rows with the key whose STATO is not 'E'. Zero passes whether the row
            ' was removed or marked 'E'.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM pw_config_xstampa WHERE CHIAVE=? AND (STATO IS NULL OR STATO<>'E')", K)))
        Finally
            Sql("DELETE FROM pw_config_xstampa WHERE STAMPANTE='PRT-TST9'")
        End Try
    End Sub

    <Fact>
    Public Sub PrinterRedirectionIsAddedAndListed()
        Try
            Pagina2("azione=aggiungistampante&confermato=true&utente=pwnet&stampanteori=PRT-ORI9&stampante=PRT-DST9")
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM pw_config_xstampa_prt WHERE STAMPANTEORI='PRT-ORI9' AND STAMPANTE='PRT-DST9'")) > 0, Log())
            ' configurastampante renders the redirection list, which must show the new
            ' destination.
            Dim Html = Pagina2("azione=configurastampante")
            Assert.True(Html.Contains("PRT-DST9"), Html & Log())
        Finally
            Sql("DELETE FROM pw_config_xstampa_prt WHERE STAMPANTEORI='PRT-ORI9'")
        End Try
    End Sub

    <Fact>
    Public Sub ConfigurationsExportToExcelAndTheImportTemplateIsWritten()
        Sql("INSERT INTO pw_config_xstampa (CAUSALE, TIPOLOGIA, PRODOTTO, FORMATO, STAMPANTE, COPIE, DITTA, STATO) VALUES ('CXLS1', 1, 'ART-XLS1', 'FX1', 'PRT-XLS1', 1, '01', '')")
        ' Inizio is one second before the export, so files written during the test count despite
        ' the coarse resolution of file timestamps.
        Dim Inizio = Now.AddSeconds(-1)
        Try
            Pagina2("azione=reportxls")
            ' Any .xls* file under Host.Root written since Inizio counts, because the export's
            ' path is not fixed here.
            Dim F = Directory.GetFiles(Host.Root, "*.xls*", SearchOption.AllDirectories).Where(Function(x) File.GetLastWriteTime(x) >= Inizio).ToList
            Assert.True(F.Count > 0, Log())
            ' The newest file by UTC write time is taken as the export.
            Using X As New OfficeOpenXml.ExcelPackage(New FileInfo(F.OrderByDescending(Function(p) File.GetLastWriteTimeUtc(p)).First))
                Assert.Contains(X.Workbook.Worksheets.First.Cells.Select(Function(c) c.Text), Function(t) t = "PRT-XLS1")
            End Using
            Pagina2("azione=generatemplateimport")
            ' The template counts only if a file named ImportConfigLabels.xlsx was written since
            ' the test began.
            Assert.Contains(Directory.GetFiles(Host.Root, "*.xlsx", SearchOption.AllDirectories), Function(x) x.EndsWith("ImportConfigLabels.xlsx") AndAlso File.GetLastWriteTime(x) >= Inizio)
        Finally
            Sql("DELETE FROM pw_config_xstampa WHERE STAMPANTE='PRT-XLS1'")
        End Try
    End Sub
End Class
