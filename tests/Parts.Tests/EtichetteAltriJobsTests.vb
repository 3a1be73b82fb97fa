' 014 labels: the other jobs of the page-2 dispatcher (Excel import, configuration states, printer redirections, job progress).
Public Class EtichetteAltriJobsTests
    ''' <summary>
    ''' Pagina2 puts the page-2 dispatcher's fixed query (app, page and both containers) in front of
    ''' the test's own parameters and renders OperazioniEtichette through Schermo. Every test in
    ''' this class goes through it, so a change to the prefix changes all of their requests.
    ''' </summary>
    Private Shared Function Pagina2(Query As String) As String
        Return Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container1=C1&container2=C2&" & Query)
    End Function

    ' The upload of a workbook made from the template is stored as an IMCE document and the ImportConfigLabel job is launched
    ' with its key (the job's program is the installation's: here one that does nothing); the page then polls the job.
    <Fact>
    Public Sub ExcelImportStoresTheWorkbookAndLaunchesTheImportJob()
        Dim L = Login()
        Dim Temp = Path.Combine(L.TempPath, "temp_etichette_import.tmp")
        ' The temp folder is created before the copy because File.Copy throws when the target
        ' directory is missing. Overwrite True lets a rerun replace a file left by an earlier run.
        Directory.CreateDirectory(L.TempPath)
        File.Copy(New GestioneEtichette.TemplateImportConfigLabels(L).GeneraXls, Temp, True)
        ' The Finally block deletes this registry row again, so it exists only while the test
        ' runs.
        Sql("INSERT INTO an_backgroundtask (CODICE, DESCRIZIONE, PERCORSO) VALUES ('ImportConfigLabel', 'Import configurazioni etichette', '/bin/true')")
        ' Doc0 is the highest archive code before the upload, so the later check proves that a new
        ' document was stored and not one left by an earlier run. COALESCE gives 0 when dt_arch is
        ' empty.
        Dim Doc0 = CInt(Sql("SELECT COALESCE(MAX(CODICE),0) FROM dt_arch"))
        Try
            ' The temp path is passed encrypted with TelnoVan's CryptData, then URL-encoded. The
            ' original name is a Windows path, yet the query below expects PERCORSO to hold only
            ' 'ImportConfigLabels.xlsx'.
            Dim Html = Pagina2("azione=importaxls&confermato=true&tempfile=" & HttpUtility.UrlEncode(New TelnoVan.TelnoVan(L).CryptData(Temp)) & "&originaluploadedfile=" & HttpUtility.UrlEncode("C:\dati\ImportConfigLabels.xlsx"))
            Dim Doc = CInt(Sql("SELECT COALESCE(MAX(CODICE),0) FROM dt_arch WHERE TIPO='IMCE' AND MIME='xlsx' AND PERCORSO='ImportConfigLabels.xlsx'"))
            Assert.True(Doc > Doc0, Log())
            ' The stored bytes are read back by the dt_arch code and opened with EPPlus. A first
            ' sheet named Config shows that the archived blob is the template workbook.
            Using X As New OfficeOpenXml.ExcelPackage(New MemoryStream(CType(Sql("SELECT DOCUMENTO FROM archiviodocumenti WHERE CHIAVE=?", Doc), Byte())))
                Assert.Equal("Config", X.Workbook.Worksheets.First.Name)
            End Using
            ' The job is matched both by its code and by PARAMETRI holding the document code as
            ' text, which ties the launched job to this upload. The result is 0 when no such job
            ' exists.
            Dim Job = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0) FROM pw_jobmonitor WHERE CODICEJOB='ImportConfigLabel' AND PARAMETRI=?", CStr(Doc)))
            Assert.True(Job > 0, Log())
            ' The page must carry the polling request for exactly this job key.
            Assert.Contains("azione=aggiornaavanzamento&lanciato=true&chiavejob=" & Job, Html)
        Finally
            ' The cleanup removes every ImportConfigLabel job, not only this test's, along with
            ' the registry row inserted above.
            Sql("DELETE FROM pw_jobmonitor WHERE CODICEJOB='ImportConfigLabel'") : Sql("DELETE FROM an_backgroundtask WHERE CODICE='ImportConfigLabel'")
            ' Archive contents go before their dt_arch rows, because the subquery finds them
            ' through dt_arch.
            Sql("DELETE FROM archiviodocumenti WHERE CHIAVE IN (SELECT CODICE FROM dt_arch WHERE TIPO='IMCE')") : Sql("DELETE FROM dt_arch WHERE TIPO='IMCE'")
        End Try
    End Sub

    ' A file named without a dot is not a workbook: the import window shows its wrong-extension row and no import button.
    <Fact>
    Public Sub ImportWindowRefusesAFileNamedWithoutExtension()
        ' There is no confermato flag, so only the import window is rendered. tempfile=x is enough
        ' because the file name alone decides the case under test.
        Dim Html = Pagina2("azione=importaxls&tempfile=x&originaluploadedfile=ImportConfigLabels")
        ' RedCell marks the error row. The missing confirm-button id shows that no import can be
        ' started from this window.
        Assert.True(Html.Contains("RedCell") AndAlso Not Html.Contains("id=""ctl00_ButtonConferma"""), Html & Log())
    End Sub

    ' A running job shows its progress (done-total) and asks again; a failed one shows the closing window.
    <Fact>
    Public Sub ImportProgressIsShownWhileTheJobRuns()
        ' The two jobs have fixed keys: 99801 has progress '30-120', and 99802 has an empty
        ' progress string.
        Sql("INSERT INTO pw_jobmonitor (CHIAVE, CODICEJOB, DATAORAIMMISSIONE, STATOJOB, AVANZAMENTO, DITTA) VALUES (99801, 'ImportConfigLabel', NOW(), 1, '30-120', '01'), (99802, 'ImportConfigLabel', NOW(), 3, '', '01')")
        Try
            Dim Html = Pagina2("azione=aggiornaavanzamento&chiavejob=99801")
            ' Progress '30-120' is 30 of 120, so 30/120 = 0.25 and the page shows 25%. setTimeout
            ' together with the job key shows that the page schedules another request for the same
            ' job.
            Assert.True(Html.Contains(">25%<") AndAlso Html.Contains("setTimeout") AndAlso Html.Contains("chiavejob=99801"), Html & Log())
            Html = Pagina2("azione=aggiornaavanzamento&chiavejob=99802")
            ' The closing window appears and no setTimeout is present, so polling stops for this
            ' job.
            Assert.True(Html.Contains("windowstampacompletata") AndAlso Not Html.Contains("setTimeout"), Html & Log())
        Finally
            Sql("DELETE FROM pw_jobmonitor WHERE CHIAVE IN (99801, 99802)")
        End Try
    End Sub

    ' The edit window opens on the stored values; confirmed, the configuration takes the new ones.
    <Fact>
    Public Sub LabelConfigurationIsModified()
        Sql("INSERT INTO an_stampanti (DESCRIZIONE, INDIRIZZO, DITTA) VALUES ('Stampante modifica', 'PRT-MOD7', '01')")
        ' The printer's key is generated, so it is read back by its address. The configuration
        ' then stores that key as text in STAMPANTE.
        Dim P = CInt(Sql("SELECT MAX(CHIAVE) FROM an_stampanti WHERE INDIRIZZO='PRT-MOD7'"))
        Sql("INSERT INTO pw_config_xstampa (CHIAVE, CAUSALE, TIPOLOGIA, FORMATO, STAMPANTE, COPIE, DITTA, STATO) VALUES (99701, 'CMOD7', 1, 'FMOD7', ?, 1, '01', '')", CStr(P))
        ' FMOD7 needs a format row so that the edit window can show its description.
        Sql("INSERT INTO an_formatifoglio (CODICE, DESCRIZIONE, DITTA) VALUES ('FMOD7', 'Etichetta 100x50', '01')")
        Try
            Dim Html = Pagina2("azione=modificaconfig&chiave=99701")
            Assert.True(Html.Contains("windowaggiungiconfig") AndAlso Html.Contains("Etichetta 100x50"), Html & Log())
            ' The confirmation sends every field, changing the format from FMOD7 to FMOD8 and the
            ' copies from 1 to 3. No an_formatifoglio row exists for FMOD8, so only the stored
            ' values are checked.
            Html = Pagina2("azione=modificaconfig&chiave=99701&confermato=true&tipologia=1&causale=CMOD7&formato=FMOD8&stampante=" & P & "&copie=3")
            ' Filtering on both key and FORMATO proves that the format and the copy count were
            ' saved in the same row.
            Assert.Equal(3, CInt(Sql("SELECT COPIE FROM pw_config_xstampa WHERE CHIAVE=99701 AND FORMATO='FMOD8'")))
            ' After the confirmation the response points the browser to page 6.
            Assert.Contains("page=6", Html)
        Finally
            ' The printer is deleted by the key P generated above, because its address alone is
            ' not its key.
            Sql("DELETE FROM pw_config_xstampa WHERE CHIAVE=99701") : Sql("DELETE FROM an_stampanti WHERE CHIAVE=?", P) : Sql("DELETE FROM an_formatifoglio WHERE CODICE='FMOD7'")
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling sets STATO to 'A', and restoring brings it back to the empty string the row was
    ''' inserted with. The same row serves both steps, so their order matters.
    ''' </summary>
    <Fact>
    Public Sub LabelConfigurationIsCancelledAndRestored()
        ' The row holds only what the state actions touch; no printer or format row is inserted
        ' for it.
        Sql("INSERT INTO pw_config_xstampa (CHIAVE, CAUSALE, TIPOLOGIA, FORMATO, STAMPANTE, COPIE, DITTA, STATO) VALUES (99702, 'CANN7', 1, 'FANN7', 'PRT-ANN7', 1, '01', '')")
        Try
            Pagina2("azione=annullaconfig&chiave=99702")
            Assert.Equal("A", CStr(Sql("SELECT STATO FROM pw_config_xstampa WHERE CHIAVE=99702")))
            Pagina2("azione=ripristinaconfig&chiave=99702")
            Assert.Equal("", CStr(Sql("SELECT STATO FROM pw_config_xstampa WHERE CHIAVE=99702")))
        Finally
            Sql("DELETE FROM pw_config_xstampa WHERE CHIAVE=99702")
        End Try
    End Sub

    ' A printer redirection is changed, cancelled, restored, cancelled again and deleted, the list reloading each time.
    <Fact>
    Public Sub PrinterRedirectionIsModifiedCancelledRestoredAndDeleted()
        Sql("INSERT INTO pw_config_xstampa_prt (CHIAVE, UTENTE, STAMPANTEORI, STAMPANTE, DITTA, STATO) VALUES (99703, 'pwnet', 'PRT-ORI7', 'PRT-DST7', '01', '')")
        ' COALESCE(MAX(STATO),'-') returns '-' once the row is gone, so one query tells a state
        ' apart from a deletion.
        Dim Stato = Function() CStr(Sql("SELECT COALESCE(MAX(STATO),'-') FROM pw_config_xstampa_prt WHERE CHIAVE=99703"))
        Try
            ' The confirmed edit changes only the destination, from PRT-DST7 to PRT-DST8, and
            ' keeps the user and the original printer.
            Dim Html = Pagina2("azione=modificaconfigstamp&chiave=99703&confermato=true&utente=pwnet&stampanteori=PRT-ORI7&stampante=PRT-DST8")
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM pw_config_xstampa_prt WHERE CHIAVE=99703 AND STAMPANTE='PRT-DST8'")))
            ' The response reloads the redirection list.
            Assert.Contains("azione=configurastampante", Html)
            Pagina2("azione=annullaconfigstamp&chiave=99703")
            Assert.Equal("A", Stato())
            Pagina2("azione=ripristinaconfigstamp&chiave=99703")
            Assert.Equal("", Stato())
            ' The row is cancelled again before the deletion, so the delete acts on a cancelled
            ' redirection.
            Pagina2("azione=annullaconfigstamp&chiave=99703")
            Pagina2("azione=eliminaconfigstamp&chiave=99703")
            ' A result of '-' means no row with this key remains, rather than a row marked with a
            ' state.
            Assert.Equal("-", Stato())
        Finally
            ' This delete also removes the row when an assertion stops the test before its own
            ' deletion.
            Sql("DELETE FROM pw_config_xstampa_prt WHERE CHIAVE=99703")
        End Try
    End Sub
End Class
