' Jobs of 006 and 001 over reports, searches and invoicing data: the pallet IDs of the pallet labels (dt_label_pallet), the
' component groups of the production line report (dt_ordprz_detreport), the invoice and pro-forma rows searches (vl_fatven,
' vl_fatpro), expense rows of a pro-forma (an_vocidispesa, dt_fatpro_rows.UM), the mass invoicing list (vl_enti_pfin).
Public Class ReportRicercheFatturazioneTests
    Implements IDisposable
    Private Const Op = "app=GestioneOrdiniProduzione&page=2&azione="
    Private ReadOnly Base As New OrdiniJobsTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM dt_label_pallet WHERE PALLETID='PLT-DM1'") : Sql("DELETE FROM dt_ordprz_detreport WHERE LINEAPRODUZIONE='LTST'")
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub PalletIdReportListsTodaysPallets()
        Dim Inizio = Now.AddSeconds(-1), Oggi = Today.ToString("yyyyMMdd")
        Sql("INSERT INTO dt_label_pallet (CODICEPRODOTTO, QTA, PALLETID, SERIALE, DITTA, PWDATA) VALUES ('PRD-OP1', 12, 'PLT-DM1', 5, '01', NOW())")
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "reportpalletid&confermato=true&datainizio=" & Oggi & "&datafine=" & Oggi)
        Dim F = Directory.GetFiles(Host.Root, "ReportXLSLabelPallet.xlsx", SearchOption.AllDirectories).FirstOrDefault(Function(x) File.GetLastWriteTime(x) >= Inizio)
        Assert.True(F IsNot Nothing, Log())
        Using X As New OfficeOpenXml.ExcelPackage(New FileInfo(F))
            Dim S = X.Workbook.Worksheets(1)
            Dim Riga = Enumerable.Range(2, S.Dimension.End.Row - 1).First(Function(r) S.Cells(r, 4).Text = "PLT-DM1")
            Assert.Equal("PRD-OP1", S.Cells(Riga, 2).Text) : Assert.Equal("5", S.Cells(Riga, 5).Text)
        End Using
    End Sub

    ' A group "Viteria" (codes starting CMP) of line LTST, entered on the screen, names the order's matching components.
    <Fact>
    Public Sub LineReportWithBomReferencesNamesTheComponentGroups()
        Dim Inizio = Now.AddSeconds(-1), K = OrdiniTests.NuovoOrdine("990091")
        Sql("INSERT INTO dt_ordprz_dis (CHIAVEORDINE, CODICEPRODOTTO, DESCRIZIONEPRODOTTO, MAGAZZINO, COEFFICIENTE, UM, QUANTITA, DITTA) VALUES (?, 'CMP-OJ1', 'Vite prova', 'MAGT1', 2, 'PZ', 80, '01')", K)
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "inseriscidettreportsb&cercalineaproduzione=LTST&descrizione=Viteria&filtro=CMP")
        Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Op & "generareportlineaprod&confermato=true&opzionestampa=riferimentidistinta&cercalineaproduzione=LTST&settimana=&anno=&cercacommessa=")
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("990091") AndAlso Testo.Contains("Viteria CMP-OJ1"), Testo & Log())
    End Sub

    ' The kernel writes each row with its invoice's number and date, as the row here is given them.
    <Fact>
    Public Sub InvoiceRowsSearchFindsTheRowByInvoiceNumber()
        Dim K = FattureTests.NuovaFattura("TST-R01")
        FattureTests.NuovaRiga(K, "ART-RV1", "Dado prova", 4) : Sql("UPDATE dt_fatven_rows SET NUMEROFATTURA='TST-R01', DATAFATTURA=20240315 WHERE CHIAVEFATTURA=?", K)
        Try
            Dim Html = Schermo(New GestioneFattureVendita.RicercaRigheFattura, "app=GestioneFattureVendita&page=7&azione=caricatabella&cercanumerofattura=TST-R01")
            Assert.True(Html.Contains(">ART-RV1 - Dado prova<") AndAlso Html.Contains("chiavefattura=" & K & "&amp;provenienza=ricercaxrighe"), Log())
        Finally
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K) : Sql("DELETE FROM an_causaliven WHERE CODICE='FV' AND DESCRIZIONE='Fattura vendita'")
        End Try
    End Sub

    ' The sales setup, the login and the pro-forma header of FattureAltriJobsTests (its own helpers, reached by name).
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' An expense row (row type 2) entered on a pro-forma's row window takes the expense item's description.
    <Fact>
    Public Sub ExpenseRowIsAddedToAProforma()
        Dim L = Altri("LoginAltri")
        Try
            Altri("PreparaRigaDDT")
            Sql("INSERT INTO an_vocidispesa (CODICE, DESCRIZIONE, ASSOGGETTAMENTOIVAVENDITA, DITTA) VALUES ('TRDM', 'Trasporto prova', 'A22', '01')")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-0204"))
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, "app=GestioneFattureVendita&page=10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & K & "&tiporiga=2&prodotto=TRDM&prezzo=25&iva=A22", L)
            Assert.True(CStr(Sql("SELECT CONCAT(DESCRIZIONEARTICOLO, '|', PREZZO) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=?", K) & "") = "Trasporto prova|25.000000", Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_vocidispesa WHERE CODICE='TRDM'")
        End Try
    End Sub

    ' The mass invoicing list for March names the customer whose delivery note of 10 March is still to invoice.
    <Fact>
    Public Sub MassInvoicingListsTheCustomersToInvoice()
        Dim L = Altri("LoginAltri")
        Try
            Altri("PreparaRigaDDT")
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, "app=GestioneFattureVendita&page=3&azione=fatturazionedimassa&confermato=windowelenco&datada=20240301&dataa=20240331", L)
            Assert.True(Html.Contains("Cliente Altri Srl"), Html & Log())
        Finally
            Altri("Pulisci")
        End Try
    End Sub

    <Fact>
    Public Sub ProformaRowsSearchFindsTheRowByNumber()
        Sql("INSERT INTO dt_fatpro_head (NUMEROFATTURA, INTESTATARIO, CLIENTEFATTURAZIONE, DATAFATTURA, ANNO, CAUSALE, VALUTA, CAMBIO, TIPODDT, DITTA) VALUES ('PFT-R01', 'CLTST1', 'CLTST1', 20240315, 2024, 'FV', 'EUR', 1, '0', '01')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_head WHERE NUMEROFATTURA='PFT-R01'"))
        Sql("INSERT INTO dt_fatpro_rows (CHIAVEFATTURA, NUMEROFATTURA, DATAFATTURA, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, PREZZO, VATOT, VALUTA, CAUSALE, TIPORIGA, ELEMENTO, CLIENTEFATTURAZIONE, DITTA) VALUES (?, 'PFT-R01', 20240315, 'ART-RP1', 'Rondella prova', 'PZ', 2, 5, 10, 'EUR', 'FV', 1, 'CLTST1', 'CLTST1', '01')", K)
        Try
            Dim Html = Schermo(New GestioneFattureVendita.RicercaRigheFatturaProforma, "app=GestioneFattureVendita&page=11&azione=caricatabella&cercanumerofattura=PFT-R01")
            Assert.True(Html.Contains("Rondella prova") AndAlso Html.Contains("chiavefattura=" & K), Log())
        Finally
            Sql("DELETE FROM dt_fatpro_rows WHERE CHIAVEFATTURA=?", K) : Sql("DELETE FROM dt_fatpro_head WHERE CHIAVE=?", K)
        End Try
    End Sub
End Class
