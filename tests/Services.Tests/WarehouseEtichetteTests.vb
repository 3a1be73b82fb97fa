' Operations of several parameters, which take them in the query string (Mono reads one body parameter only), over HTTP:
' Warehouse.svc labels queued for printing, a barcode bound to a product (again too), a Lorrenix label converted;
' PegasoMobile.svc an activity report modified, its attachment renamed and removed, a project attachment renamed.
' Each test starts from its own product, configurations, report or project, removed afterwards.
Public Class WarehouseEtichetteTests
    Implements IDisposable

    ''' <summary>
    ''' Header pairs in name/value alternation for Send: Basic credentials, company 01, user pwnet
    ''' and language IT.
    ''' </summary>
    Private ReadOnly H As String() = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test: Pulisci first
    ''' drops what an aborted run left, then the product TSET1 every test uses is created.
    ''' </summary>
    Public Sub New()
        Pulisci()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSET1', 'Prodotto etichette dei test', 'NR', '01', CURRENT_TIMESTAMP)")
    End Sub

    ''' <summary>
    ''' Rows are removed dependents first: print archive entries through the keys of the product's
    ''' labels, then the labels, the print configurations and sheet format of TSETF, the product's
    ''' additional parameters, and the product.
    ''' </summary>
    Private Sub Pulisci()
        Sql("DELETE FROM dt_arch_xstampa WHERE KETICH IN (SELECT CHIAVE FROM dt_label WHERE CODICEPRODOTTO = 'TSET1')")
        Sql("DELETE FROM dt_label WHERE CODICEPRODOTTO = 'TSET1'")
        Sql("DELETE FROM pw_config_xstampa WHERE FORMATO = 'TSETF'")
        Sql("DELETE FROM an_formatifoglio WHERE CODICE = 'TSETF'")
        Sql("DELETE FROM an_prod_pa WHERE CODICE = 'TSET1'")
        Sql("DELETE FROM an_prod WHERE CODICE = 'TSET1'")
    End Sub

    ''' <summary>
    ''' Runs after each test, so no TSET rows remain even when an assertion fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Pulisci()
    End Sub

    <Fact>
    Public Sub GenerateTagQueuesLabels()
        ' The sheet format TSETF and a print configuration of type 1 that sends it to printer
        ' PRTEST on queue CODATEST.
        Sql("INSERT INTO an_formatifoglio (CODICE, DESCRIZIONE, NOMEFILE, SOFTWARE, DITTA) VALUES ('TSETF', 'Formato dei test', 'tset.lbl', 2, '01')")
        Sql("INSERT INTO pw_config_xstampa (TIPOLOGIA, FORMATO, STAMPANTE, CODASTAMPA, DITTA) VALUES (1, 'TSETF', 'PRTEST', 'CODATEST', '01')")
        ' The configuration's key, not the format code, is what GenerateTag takes as TagFormat.
        Dim Conf = CInt(Sql("SELECT MAX(CHIAVE) FROM pw_config_xstampa WHERE FORMATO = 'TSETF'"))
        ' Lot and entity are sent empty; Quantity 5 and TagNumber 3 differ so the check below can
        ' tell which one becomes the queued count.
        Dim R = Send("POST", "Warehouse.svc/GenerateTag?ProductCode=TSET1&LotNumber=&TagFormat=" & Conf & "&Quantity=5&TagNumber=3&EntityCode=", Nothing, H)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        ' The reply is a bare JSON boolean.
        Assert.Equal("true", R.Body)
        ' Exactly one label is expected for the product; its key is what the print archive refers
        ' to.
        Dim Etichetta = CInt(Sql("SELECT CHIAVE FROM dt_label WHERE CODICEPRODOTTO = 'TSET1'"))
        ' The queued entry carries the configuration's printer and queue and TagNumber 3 as the
        ' number of labels; the two ? placeholders take the label and configuration keys in order.
        Assert.Equal("PRTEST|CODATEST|3", CStr(Sql("SELECT CONCAT(STAMPANTE, '|', CODASTAMPA, '|', QUANTITAETICH) FROM dt_arch_xstampa WHERE KETICH = ? AND KCONFETICH = ?", Etichetta, Conf)))
        ' an unknown product queues nothing
        Assert.Equal("false", Send("POST", "Warehouse.svc/GenerateTag?ProductCode=TSETX&LotNumber=&TagFormat=" & Conf & "&Quantity=5&TagNumber=3&EntityCode=", Nothing, H).Body)
    End Sub

    <Fact>
    Public Sub BindBarcodeToProductFillsFreeColumn()
        ' the barcode slots are the seed's (pw_pa_conf)
        Sql("INSERT INTO an_prod_pa (CODICE, NUMRIGAVALORE, DITTA) VALUES ('TSET1', 1, '01')")
        ' An empty JSON string is the success reply; a normal barcode fills the first new-barcode
        ' column.
        Assert.Equal("""""", Send("POST", "Warehouse.svc/BindBarcodeToProduct?ProductCode=TSET1&Barcode=8000000000017&IsMasterBox=false", Nothing, H).Body)
        ' With IsMasterBox true the barcode goes to the master-box column instead, leaving the
        ' normal one as it was.
        Assert.Equal("""""", Send("POST", "Warehouse.svc/BindBarcodeToProduct?ProductCode=TSET1&Barcode=8000000000024&IsMasterBox=true", Nothing, H).Body)
        ' Both columns are read back in one value.
        Assert.Equal("8000000000017|8000000000024", CStr(Sql("SELECT CONCAT(BARCODENUOVO1, '|', BARCODENUOVOMASTERBOX1) FROM an_prod_pa WHERE CODICE = 'TSET1'")))
        ' no free column left for a further normal barcode
        Assert.Equal("""er_no_barcode_disponibili""", Send("POST", "Warehouse.svc/BindBarcodeToProduct?ProductCode=TSET1&Barcode=8000000000031&IsMasterBox=false", Nothing, H).Body)
    End Sub

    <Fact>
    Public Sub BindBarcodeToProductAgainSucceeds()
        ' The additional-parameters row exists before binding, as in the test above.
        Sql("INSERT INTO an_prod_pa (CODICE, NUMRIGAVALORE, DITTA) VALUES ('TSET1', 1, '01')")
        ' Binding the same barcode twice must succeed both times, with the same empty reply.
        For Each Volta In {1, 2}
            Assert.Equal("""""", Send("POST", "Warehouse.svc/BindBarcodeToProduct?ProductCode=TSET1&Barcode=8000000000017&IsMasterBox=false", Nothing, H).Body)
        Next
    End Sub

    <Fact>
    Public Sub Lorrenix_ConvertLabelToGs1()
        ' The label travels in the query string together with the user.
        Dim R = Send("POST", "Warehouse.svc/Lorrenix_ConvertLabel?Label=ART00000123L0004500012007&User=pwnet", Nothing, H)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        ' The expected reply splits the label into GS1 application identifiers: ART00000123 under
        ' (240), L00045 under (10), then 00012 and 007 of the input become 12 under (30) and 7
        ' under (21), leading zeros dropped.
        Assert.Equal("""(240)ART00000123(10)L00045(30)12(21)7""", R.Body)
    End Sub

    <Fact>
    Public Sub ActivityReportModifyAndAttachment()
        ' The report is dated on the day of the run, as yyyy-MM-dd with midnight appended in the
        ' request.
        Dim Oggi = Date.Today.ToString("yyyy-MM-dd")
        ' A customer, a RAPP code row, an employee and the employee's link to pwnet (element type
        ' 2) back the report; the Finally removes each.
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, DITTA) VALUES ('TSETC1', 'Cliente rapportini', 'Cliente rapportini', 'CLIENTE', '01')")
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, VALORI, CONDIZIONE) VALUES ('01', 'RAPP', 'RAPP', 1, 'Rapportini', 'V', 'RTSET1', '')")
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, DITTA) VALUES ('TSETD1', 'Mario', 'Rossi', '01')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TSETD1')")
        ' Declared before Try so the Finally can delete by them; they stay 0 if the steps that
        ' read them are not reached.
        Dim K = 0, A = 0
        Try
            ' Mobile headers for device t-set1, whose pw_accessi_mobile rows are removed at the
            ' end.
            Dim M = {"Authorization", "Bearer " & MobileToken("t-set1"), "pw-device", "t-set1", "pw-user", "pwnet"}
            ' The created report has one timetable slot for employee TSETD1 and one material,
            ' Cavo, 2 NR.
            Dim R = Send("POST", "PegasoMobile.svc/reports/CreateActivityReport", "{""date"":""" & Oggi & "T00:00:00"",""customer"":""TSETC1"",""note"":""Manutenzione"",""workOrder"":"""",""additionalNotes"":""""," &
                         """timetable"":[{""key"":0,""employee"":{""code"":""TSETD1""},""startTime"":""08:30"",""endTime"":""10:00"",""duration"":5400000000,""tripDuration"":0,""tripLength"":0,""type"":0,""urgent"":false,""warranty"":false,""project"":{""code"":0,""value"":""""},""freeExit"":false,""activityEnded"":true,""note"":""""}]," &
                         """materials"":[{""material"":""Cavo"",""selectedqty"":2,""selectedum"":""NR""}]}", M)
            ' The new report's key comes back as "key" in the reply.
            K = CInt(JsonValue(R.Body, "key"))
            ' The key goes both in the query string and in the body; the body changes the note and
            ' sends Guaina, 3 MT, as the only material.
            R = Send("POST", "PegasoMobile.svc/reports/ModifyActivityReport?StrKey=" & K, "{""key"":" & K & ",""date"":""" & Oggi & "T00:00:00"",""customer"":""TSETC1"",""note"":""Manutenzione straordinaria"",""workOrder"":"""",""additionalNotes"":""""," &
                     """materials"":[{""material"":""Guaina"",""selectedqty"":3,""selectedum"":""MT""}]}", M)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The materials are replaced, not added to: the concatenation holds Guaina alone, with
            ' no Cavo.
            Assert.Equal("Guaina", Sql("SELECT GROUP_CONCAT(MATERIALEINSERITO) FROM dt_rapportini_mat WHERE CHIAVERAPPORTINO = ?", K))
            Assert.Contains("""note"":""Manutenzione straordinaria""", R.Body)
            ' sending it by mail needs at least one address (the sending itself: PermessiRapportiniTests)
            R = Send("POST", "PegasoMobile.svc/reports/SendReportEmail?StrReportKey=" & K, "{""extra"":[]}", M)
            ' An empty extra list is refused with 400 Bad Request and the message below.
            Assert.Equal(HttpStatusCode.BadRequest, R.Status)
            Assert.Contains("Select at least one email address", R.Body)
            ' an attachment of the report (a document of the archive) renamed, then removed
            Sql("INSERT INTO an_tipidoc (CODICE, DESCRIZIONE, DITTA) VALUES ('TSETT', 'Foto dei test', '01')")
            ' The archive document the attachment will point to, referring to a report, numbered
            ' N0.
            Sql("INSERT INTO dt_arch (TIPO, NUMERO, DATA, DATAORASALVATAGGIO, PERCORSO, TIPORIFERIMENTO, UTENTEPROPRIETARIO, MIME, DESCRIZIONE, DITTA) VALUES ('TSETT', 'N0', 20261214, CURRENT_TIMESTAMP, 'tset.txt', 'RAPPORTINO', 'pwnet', 'txt', 'Foto', '01')")
            ' The newest document of type TSETT is the one just inserted.
            Dim Doc = CInt(Sql("SELECT MAX(CODICE) FROM dt_arch WHERE TIPO = 'TSETT'"))
            ' The attachment's key is computed in the insert as the table's highest CHIAVE plus
            ' one, or 1 on an empty table thanks to COALESCE: a table topping out at 41 gives 42.
            Sql("INSERT INTO dt_rapportini_all (CHIAVE, CHIAVERAPPORTINO, CODICEDOCUMENTO, DESCRIZIONE, TIPODOCUMENTO, UTENTECREAZIONE, DATACREAZIONE, DITTA) SELECT COALESCE(MAX(CHIAVE) + 1, 1), ?, ?, 'Foto', 'TSETT', 'pwnet', CURRENT_TIMESTAMP, '01' FROM dt_rapportini_all", K, Doc)
            ' Read back by report, since the computed key is not returned by the insert.
            A = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_rapportini_all WHERE CHIAVERAPPORTINO = ?", K))
            ' Report and attachment keys travel in the query string; the body sets description,
            ' type, number N1 and date, and only the description is checked.
            R = Send("POST", "PegasoMobile.svc/reports/ModifyReportAttachment?StrReportKey=" & K & "&StrKey=" & A, "{""description"":""Foto del cantiere"",""type"":""TSETT"",""number"":""N1"",""date"":20261214}", M)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("Foto del cantiere", Sql("SELECT DESCRIZIONE FROM dt_rapportini_all WHERE CHIAVE = ?", A))
            R = Send("POST", "PegasoMobile.svc/reports/DeleteReportAttachment?StrReportKey=" & K & "&StrKey=" & A, Nothing, M)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The count takes rows with empty or null STATO, so it holds whether the attachment
            ' was deleted or only marked in STATO.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_rapportini_all WHERE CHIAVERAPPORTINO = ? AND (STATO IS NULL OR STATO = '')", K)))
        Finally
            ' The archive document and attachments go first, then the document type, the report's
            ' materials, hours and head, then the code row, the employee link, the employee, the
            ' customer and the device.
            Sql("DELETE FROM dt_arch WHERE TIPO = 'TSETT'")
            Sql("DELETE FROM dt_rapportini_all WHERE CHIAVERAPPORTINO = ?", K)
            Sql("DELETE FROM an_tipidoc WHERE CODICE = 'TSETT'")
            Sql("DELETE FROM dt_rapportini_mat WHERE CHIAVERAPPORTINO = ?", K)
            Sql("DELETE FROM dt_rapportini_ore WHERE CHIAVERAPPORTINO = ?", K)
            Sql("DELETE FROM dt_rapportini_head WHERE CHIAVE = ?", K)
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'RAPP' AND VALORI = 'RTSET1'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSETD1'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE = 'TSETD1'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TSETC1'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-set1'")
        End Try
    End Sub

    <Fact>
    Public Sub ProjectAttachmentUpdate()
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TSETA', 'Argomento dei test', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TSETP', 'Tipo dei test', '01')")
        Sql("INSERT INTO an_tipidoc (CODICE, DESCRIZIONE, DITTA) VALUES ('TSETT', 'Foto dei test', '01')")
        ' A ticket in status INC entered by and assigned to pwnet, on its own topic and type.
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', 'TSETP1', 'INC', 'TSETA', 'TSETP', 'Progetto dei test', 'descrizione', NOW(), 'pwnet', 'pwnet', 'pwnet')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TSETP1'"))
        ' The archived document, referring to a ticket, that the attachment row links through
        ' CODICEDOCUMENTO.
        Sql("INSERT INTO dt_arch (TIPO, NUMERO, DATA, DATAORASALVATAGGIO, PERCORSO, TIPORIFERIMENTO, UTENTEPROPRIETARIO, MIME, DESCRIZIONE, DITTA) VALUES ('TSETT', 'N0', 20261214, CURRENT_TIMESTAMP, 'tset.txt', 'TICKET', 'pwnet', 'txt', 'Foto', '01')")
        ' The inner Sql supplies the newest TSETT document's code as the second parameter.
        Sql("INSERT INTO dt_ticket_all (CHIAVETICKET, CODICEDOCUMENTO, DESCRIZIONE, TIPODOCUMENTO, DITTA) VALUES (?, ?, 'Foto', 'TSETT', '01')", K, CInt(Sql("SELECT MAX(CODICE) FROM dt_arch WHERE TIPO = 'TSETT'")))
        ' A is the attachment link's key, the one updateProjectAttachment takes.
        Dim A = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket_all WHERE CHIAVETICKET = ?", K))
        Try
            Dim M = {"Authorization", "Bearer " & MobileToken("t-set2"), "pw-device", "t-set2", "pw-user", "pwnet"}
            ' The key in the query string names the link row, not the archive document; the body
            ' sets description and number.
            Dim R = Send("POST", "PegasoMobile.svc/updateProjectAttachment?key=" & A, "{""description"":""Foto del sopralluogo"",""type"":""TSETT"",""number"":""N2"",""date"":20261214}", M)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The description lands on the link row.
            Assert.Equal("Foto del sopralluogo", Sql("SELECT DESCRIZIONE FROM dt_ticket_all WHERE CHIAVE = ?", A))
            ' The number lands on the archived document behind it, so one call updates both
            ' tables.
            Assert.Equal("N2", Sql("SELECT NUMERO FROM dt_arch WHERE TIPO = 'TSETT'"))
        Finally
            ' The link goes before the archive document and ticket it refers to, and those before
            ' the document type, topic and type.
            Sql("DELETE FROM dt_ticket_all WHERE CHIAVETICKET = ?", K)
            Sql("DELETE FROM dt_arch WHERE TIPO = 'TSETT'")
            Sql("DELETE FROM dt_ticket WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_tipidoc WHERE CODICE = 'TSETT'")
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TSETA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TSETP'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-set2'")
        End Try
    End Sub
End Class
