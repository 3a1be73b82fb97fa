' The PDFs the layouts write (PdfPig reads them back; kept out of Ambiente.vb, which tests/PWNET.Tests links too).
Friend Module Pdf
    ' The text of the newest PDF written under the site root since Dopo.
    Function TestoPdf(Dopo As Date) As String
        ' Keeps only PDFs written at or after Dopo and takes the one with the latest write time.
        ' Callers pass Now minus one second, read just before printing. A file stamped at 10:00:05
        ' still counts when the print started at 10:00:05.4, since Dopo is then 10:00:04.4.
        Dim F = Directory.GetFiles(Host.Root, "*.pdf", SearchOption.AllDirectories).Select(Function(x) New FileInfo(x)).Where(Function(x) x.LastWriteTime >= Dopo).OrderBy(Function(x) x.LastWriteTime).LastOrDefault
        ' When no PDF was written since Dopo, the result is empty text, so the caller's assert
        ' fails and shows its log instead of an exception.
        If F Is Nothing Then Return ""
        Using D = UglyToad.PdfPig.PdfDocument.Open(F.FullName)
            ' Page texts are joined with a space, so one Contains check covers every page.
            Return String.Join(" ", D.GetPages().Select(Function(p) p.Text))
        End Using
    End Function
End Module

' Printed documents: a 014 label with its barcode, a 013 PWReport document, the Excel export.
Public Class StampeTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the row matching both code and description is removed; an FV causale with another
        ' description stays.
        Sql("DELETE FROM an_causaliven WHERE CODICE='FV' AND DESCRIZIONE='Fattura vendita'")
    End Sub
    ' The barcodes ZXing finds in the images of the newest PDF written since Dopo.
    Friend Shared Function BarcodePdf(Dopo As Date) As List(Of String)
        ' Last, unlike the LastOrDefault in TestoPdf, throws when no PDF has been written since
        ' Dopo.
        Dim F = Directory.GetFiles(Host.Root, "*.pdf", SearchOption.AllDirectories).Where(Function(x) File.GetLastWriteTime(x) >= Dopo).OrderBy(Function(x) File.GetLastWriteTime(x)).Last
        Dim Letti As New List(Of String)
        Using D = UglyToad.PdfPig.PdfDocument.Open(F)
            For Each I In D.GetPages().SelectMany(Function(p) p.GetImages())
                Dim Png As Byte() = Nothing
                ' Images that cannot be turned into PNG bytes are skipped rather than decoded.
                If Not I.TryGetPng(Png) Then Continue For
                Using B As New System.Drawing.Bitmap(New MemoryStream(Png))
                    ' Decode reads at most one barcode per image and returns Nothing when it finds
                    ' none, so an image without a code adds nothing.
                    Dim R = New ZXing.BarcodeReader().Decode(B)
                    If R IsNot Nothing Then Letti.Add(R.Text)
                End Using
            Next
        End Using
        Return Letti
    End Function

    <Fact>
    Public Sub LabelPrintsToPdfWithItsBarcode()
        Dim KF = FattureTests.NuovaFattura("TST-L01")
        FattureTests.NuovaRiga(KF, "ART-LB2", "Guarnizione", 4)
        Dim KR = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF))
        ' Attaches the customer's product reference REF778899 to the invoice row. The test expects
        ' to find it back as a barcode in the label.
        Sql("INSERT INTO dt_fatven_rows_ref (CHIAVEFATTURA, CHIAVERIGAFATTURA, CODEREFPROD, DESCREFPROD, DITTA) VALUES (?, ?, 'REF778899', 'Guarnizione cliente', '01')", KF, KR)
        ' The label names product ART-LB2, 4 PZ, and points at the invoice row KR and invoice KF.
        ' K is the key that both the print query and the cleanup use.
        Dim K = New PWKernel.FunzioniEtichette(Login()).InserisciEtichetta(PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_SAGOM_ESTERNA, "ART-LB2", 0, "PZ", 4D, PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita, KR, KF, "", "", "")
        Dim Inizio = Now.AddSeconds(-1)
        Try
            Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&azione=stampaetichetta&chiave=" & K)
            Dim Testo = TestoPdf(Inizio)
            Assert.True(Testo.Contains("ART-LB2"), Testo & Log())
            ' Checks that the reference was drawn as a readable barcode image, not only as text.
            Assert.Contains("REF778899", BarcodePdf(Inizio))
        Finally
            ' Cleanup deletes the label first, then the references, rows and header that it and
            ' each other point at.
            Sql("DELETE FROM dt_label WHERE CHIAVE=?", K) : Sql("DELETE FROM dt_fatven_rows_ref WHERE CHIAVEFATTURA=?", KF)
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub

    <Fact>
    Public Sub ReportPrintsADeliveryNoteFromTheDatabase()
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, DITTA) VALUES ('DDT-T77', 20240320, 'CLTST2', 'CLTST2', 'FV', '01')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDT-T77'"))
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, DITTA) VALUES (?, 'ART-DD1', 'Molla a spirale', 'PZ', 12, '01')", K)
        ' The customer row is added after the note, before the report runs; the report reads the
        ' note's name from it.
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, DITTA) VALUES ('CLTST2', 'Ferramenta Test Snc', 'Ferramenta Test Snc', 'CLIENTE', '01')")
        Dim Inizio = Now.AddSeconds(-1)
        Try
            Dim R As New PWReport.PWReport(Login(), New Dictionary(Of String, String), New Dictionary(Of String, String))
            ' F is the path GeneraPDF returns. The test checks that it is not empty and also reads
            ' the newest PDF's text.
            Dim F = R.GeneraPDF(PWReport.PWReport.TipoStampa.DDTVendita, "DDTVendita.rdlc", "it", 0, K, "DDT_T77", False, Nothing)
            Dim Testo = TestoPdf(Inizio)
            Assert.True(F <> "" AndAlso Testo.Contains("DDT-T77") AndAlso Testo.Contains("Molla a spirale") AndAlso Testo.Contains("Ferramenta Test Snc") AndAlso Testo.Contains("Azienda di prova"), Testo & Log())
        Finally
            Sql("DELETE FROM dt_ddtven_rows WHERE CHIAVEDDT=?", K) : Sql("DELETE FROM dt_ddtven_head WHERE CHIAVE=?", K) : Sql("DELETE FROM an_enti WHERE CODICE='CLTST2'")
        End Try
    End Sub

    <Fact>
    Public Sub ExcelExportListsTheFoundInvoices()
        Dim KF = FattureTests.NuovaFattura("TST-X01")
        ' The ORDINE 0 row, with an empty CAMPO, heads the report. Rows 1 and 2 become columns A
        ' and B, so the header sits in cell (1,1) and the first invoice in row 2.
        Sql("INSERT INTO pw_report_xls (CHIAVELINGUA, NOMEREPORT, CAMPO, DESCRIZIONE, TIPO, ORDINE) VALUES (990, 'testatefattven', '', 'Fatture', '', 0), (991, 'testatefattven', 'NUMEROFATTURA', 'Numero', 'testo', 1), (992, 'testatefattven', 'INTESTATARIO', 'Cliente', 'testo', 2)")
        ' The Italian description of key 990 names the worksheet that the test opens by that name.
        Sql("INSERT INTO pw_report_xls_desc (CODICE, LINGUA, VALORE) VALUES (990, 'IT', 'ElencoFatture')")
        Try
            Dim Vuoto As New Dictionary(Of String, String)
            Dim F = New GestioneFattureVendita.ReportXlsTestateFattura(Login(), Vuoto, Vuoto, Vuoto, Vuoto).GeneraXls("NUMEROFATTURA", "crescente", "TST-X01", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            Assert.True(File.Exists(F), Log())
            Using X As New OfficeOpenXml.ExcelPackage(New FileInfo(F))
                Dim S = X.Workbook.Worksheets("ElencoFatture")
                Assert.Equal("Numero", S.Cells(1, 1).Text) : Assert.Equal("TST-X01", S.Cells(2, 1).Text) : Assert.Equal("CLTST1", S.Cells(2, 2).Text)
            End Using
        Finally
            Sql("DELETE FROM pw_report_xls WHERE NOMEREPORT='testatefattven' AND CHIAVELINGUA BETWEEN 990 AND 992") : Sql("DELETE FROM pw_report_xls_desc WHERE CODICE=990")
            Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub

    ' A user who sees only the elements authorized to him (linked to customer CLTST1) exports that customer's invoices, not another's.
    <Fact>
    Public Sub ExcelExportOfARestrictedUserListsOnlyItsCustomersInvoices()
        Dim K1 = FattureTests.NuovaFattura("TST-X02"), K2 = FattureTests.NuovaFattura("TST-X03")
        ' Moves the second invoice to customer CLTST7, which is not the user's linked customer.
        Sql("UPDATE dt_fatven_head SET INTESTATARIO='CLTST7', CLIENTEFATTURAZIONE='CLTST7' WHERE CHIAVE=?", K2)
        Sql("INSERT IGNORE INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, DITTA) VALUES ('CLTST1', 'Officine Prova Srl', 'Officine Prova Srl', 'CLIENTE', 'CLTST1', '01')")
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'VISUALIZZASOLOAUTORIZZATI', 'true')")
        ' The Numero column now names the program and function pair that restricts it to
        ' authorized elements.
        Sql("INSERT INTO pw_report_xls (CHIAVELINGUA, NOMEREPORT, CAMPO, DESCRIZIONE, TIPO, ORDINE, AUTORIZZAZIONI) VALUES (990, 'testatefattven', '', 'Fatture', '', 0, ''), (991, 'testatefattven', 'NUMEROFATTURA', 'Numero', 'testo', 1, 'GestioneFattureVendita,VISUALIZZASOLOAUTORIZZATI'), (992, 'testatefattven', 'INTESTATARIO', 'Cliente', 'testo', 2, '')")
        Sql("INSERT INTO pw_report_xls_desc (CODICE, LINGUA, VALORE) VALUES (990, 'IT', 'ElencoFatture')")
        Try
            Dim L = Login()
            ' Links the user to customer CLTST1, the customer of the first invoice.
            L.ElementoCollegato = "CLTST1"
            Dim Vuoto As New Dictionary(Of String, String)
            Dim F = New GestioneFattureVendita.ReportXlsTestateFattura(L, Vuoto, Vuoto, Vuoto, Vuoto).GeneraXls("NUMEROFATTURA", "crescente", "TST-X0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            Assert.True(File.Exists(F), Log())
            Using X As New OfficeOpenXml.ExcelPackage(New FileInfo(F))
                Dim S = X.Workbook.Worksheets("ElencoFatture")
                ' An empty row 3 shows that the CLTST7 invoice was left out, although its number
                ' also starts with the searched TST-X0.
                Assert.Equal("TST-X02", S.Cells(2, 1).Text) : Assert.Equal("CLTST1", S.Cells(2, 2).Text) : Assert.Equal("", S.Cells(3, 1).Text)
            End Using
        Finally
            Sql("DELETE FROM pw_report_xls WHERE NOMEREPORT='testatefattven' AND CHIAVELINGUA BETWEEN 990 AND 992") : Sql("DELETE FROM pw_report_xls_desc WHERE CODICE=990")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='VISUALIZZASOLOAUTORIZZATI'") : Sql("DELETE FROM an_enti WHERE CODICE='CLTST1'")
            Sql("DELETE FROM dt_fatven_head WHERE CHIAVE IN (?, ?)", K1, K2)
        End Try
    End Sub
End Class
