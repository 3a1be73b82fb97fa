' 006 scrap reports of a plant (ReportScartiProd and VELVORO_ReportScartiProd) asked from OperazioniOrdine as its window posts them.
Public Class ReportScartiTests

    ''' <summary>
    ''' The same plant figures go into both the standard and the VELVORO tables, so each of the two
    ''' report actions reads identical data.
    ''' </summary>
    <Fact>
    Public Sub PlantScrapReportsCarryTheirCharts()
        ' The plant row is removed in Finally, like every row this test adds.
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, DITTA) VALUES ('IMP-SC1', 'Pressa scarti', '01')")
        For Each T In {"st_ordprz_scarti", "velvoro_st_ordprz"}
            ' Two months of 2024: March scraps 45 of 15000 produced, April 60 of 12000; in each
            ' row recovered plus not recovered equals scrap (20+25=45, 30+30=60).
            Sql("INSERT INTO " & T & " (DATA, ANNO, SETTIMANA, CENTRODILAVORO, LINEAPRODUZIONE, QUANTITAPRODOTTA, QUANTITACONTROLLATA, QUANTITASCARTI, QUANTITARECUPERATA, QUANTITANONRECUPERATA, DITTA) VALUES ('2024-03-12', 2024, 11, 'IMP-SC1', 'LTST', 15000, 15000, 45, 20, 25, '01'), ('2024-04-09', 2024, 15, 'IMP-SC1', 'LTST', 12000, 12000, 60, 30, 30, '01')")
        Next
        For Each T In {"st_difprz", "velvoro_st_difprz"}
            ' Defects per month; the April defect Cricca is the text the PDF is checked for.
            Sql("INSERT INTO " & T & " (DATA, ANNO, SETTIMANA, CENTRODILAVORO, LINEAPRODUZIONE, CODICEDIFETTO, DESCRIZIONEDIFETTO, QUANTITA, QUANTITANONRECUPERATA, DITTA) VALUES ('2024-03-12', 2024, 11, 'IMP-SC1', 'LTST', 'D1', 'Bava stampo', 70, 40, '01'), ('2024-04-09', 2024, 15, 'IMP-SC1', 'LTST', 'D2', 'Cricca', 35, 15, '01')")
        Next
        ' The Try begins after the inserts, so the Finally deletions also run when an assertion or
        ' a report call fails.
        Try
            For Each Azione In {"generareportscartiprodimpianto", "velvoro_generareportscartiprodimpianto"}
                ' The file name is fixed per plant and year, so a PDF from an earlier run could
                ' remain; only files written from one second before this call count.
                Dim Inizio = Now.AddSeconds(-1)
                Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&container2=C2&azione=" & Azione & "&confermato=pdf&anno=2024&impianto=IMP-SC1")
                ' The name ScartiProd_IMP-SC1_2024.pdf matches the anno and impianto posted above.
                Dim F = Directory.GetFiles(Host.Root, "ScartiProd_IMP-SC1_2024.pdf", SearchOption.AllDirectories).Where(Function(x) File.GetLastWriteTime(x) >= Inizio).FirstOrDefault
                Assert.True(F IsNot Nothing, Azione & Log())
                Using D = UglyToad.PdfPig.PdfDocument.Open(F)
                    ' Each image is listed by its pixel size; the test expects one of 580x300 and
                    ' one of 300x300 among them.
                    Dim Immagini = D.GetPages().SelectMany(Function(p) p.GetImages()).Select(Function(i) i.WidthInSamples & "x" & i.HeightInSamples).ToList
                    Assert.True(Immagini.Contains("580x300") AndAlso Immagini.Contains("300x300"), Azione & ": " & String.Join(",", Immagini) & Log())
                    ' The text of all pages is joined, so the defect name is found on whichever
                    ' page it lands.
                    Assert.True(String.Join(" ", D.GetPages().Select(Function(p) p.Text)).Contains("Cricca"), Azione & Log())
                End Using
            Next
        Finally
            ' Deleting by CENTRODILAVORO clears the rows of both months from all four tables.
            For Each T In {"st_ordprz_scarti", "velvoro_st_ordprz", "st_difprz", "velvoro_st_difprz"}
                Sql("DELETE FROM " & T & " WHERE CENTRODILAVORO='IMP-SC1'")
            Next
            Sql("DELETE FROM an_prz_impianti WHERE CODICE='IMP-SC1'")
        End Try
    End Sub

    ' A month (May) with scrap recorded but nothing produced: both reports still carry their charts and the defects' table.
    <Fact>
    Public Sub MonthWithNothingProducedKeepsTheReportWhole()
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, DITTA) VALUES ('IMP-SC1', 'Pressa scarti', '01')")
        For Each T In {"st_ordprz_scarti", "velvoro_st_ordprz"}
            ' May has 0 produced and 0 checked but 10 scrapped; the report must still come out
            ' with both chart sizes.
            Sql("INSERT INTO " & T & " (DATA, ANNO, SETTIMANA, CENTRODILAVORO, LINEAPRODUZIONE, QUANTITAPRODOTTA, QUANTITACONTROLLATA, QUANTITASCARTI, QUANTITARECUPERATA, QUANTITANONRECUPERATA, DITTA) VALUES ('2024-03-12', 2024, 11, 'IMP-SC1', 'LTST', 15000, 15000, 45, 20, 25, '01'), ('2024-05-14', 2024, 20, 'IMP-SC1', 'LTST', 0, 0, 10, 5, 5, '01')")
        Next
        For Each T In {"st_difprz", "velvoro_st_difprz"}
            ' Here the only defect row is May's Cricca, so the text asserted below can only come
            ' from the month with nothing produced.
            Sql("INSERT INTO " & T & " (DATA, ANNO, SETTIMANA, CENTRODILAVORO, LINEAPRODUZIONE, CODICEDIFETTO, DESCRIZIONEDIFETTO, QUANTITA, QUANTITANONRECUPERATA, DITTA) VALUES ('2024-05-14', 2024, 20, 'IMP-SC1', 'LTST', 'D2', 'Cricca', 10, 5, '01')")
        Next
        Try
            For Each Azione In {"generareportscartiprodimpianto", "velvoro_generareportscartiprodimpianto"}
                Dim Inizio = Now.AddSeconds(-1)
                Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&container2=C2&azione=" & Azione & "&confermato=pdf&anno=2024&impianto=IMP-SC1")
                ' The same fixed file name as in the other test, which is why the write-time
                ' filter is kept here too.
                Dim F = Directory.GetFiles(Host.Root, "ScartiProd_IMP-SC1_2024.pdf", SearchOption.AllDirectories).Where(Function(x) File.GetLastWriteTime(x) >= Inizio).FirstOrDefault
                Assert.True(F IsNot Nothing, Azione & Log())
                Using D = UglyToad.PdfPig.PdfDocument.Open(F)
                    Dim Immagini = D.GetPages().SelectMany(Function(p) p.GetImages()).Select(Function(i) i.WidthInSamples & "x" & i.HeightInSamples).ToList
                    ' Both sizes must still be present with the zero-production month in the data.
                    Assert.True(Immagini.Contains("580x300") AndAlso Immagini.Contains("300x300"), Azione & ": " & String.Join(",", Immagini) & Log())
                    Assert.True(String.Join(" ", D.GetPages().Select(Function(p) p.Text)).Contains("Cricca"), Azione & Log())
                End Using
            Next
        Finally
            For Each T In {"st_ordprz_scarti", "velvoro_st_ordprz", "st_difprz", "velvoro_st_difprz"}
                Sql("DELETE FROM " & T & " WHERE CENTRODILAVORO='IMP-SC1'")
            Next
            ' Plant removed last, after the rows that name it.
            Sql("DELETE FROM an_prz_impianti WHERE CODICE='IMP-SC1'")
        End Try
    End Sub
End Class
