Imports TelnoVan.TelnoVan

' Printed documents: a 014 label with its barcode, a 013 PWReport document, the Excel export.
Public Class StampeTests
    ' The barcodes ZXing finds in the images of the newest PDF written since Dopo.
    Private Shared Function BarcodePdf(Dopo As Date) As List(Of String)
        Dim F = Directory.GetFiles(Host.Root, "*.pdf", SearchOption.AllDirectories).Where(Function(x) File.GetLastWriteTime(x) >= Dopo).OrderBy(Function(x) File.GetLastWriteTime(x)).Last
        Dim Letti As New List(Of String)
        Using D = UglyToad.PdfPig.PdfDocument.Open(F)
            For Each I In D.GetPages().SelectMany(Function(p) p.GetImages())
                Dim Png As Byte() = Nothing
                If Not I.TryGetPng(Png) Then Continue For
                Using B As New System.Drawing.Bitmap(New MemoryStream(Png))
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
        Sql("INSERT INTO dt_fatven_rows_ref (CHIAVEFATTURA, CHIAVERIGAFATTURA, CODEREFPROD, DESCREFPROD, DITTA) VALUES (?, ?, 'REF778899', 'Guarnizione cliente', '01')", KF, KR)
        Dim K = New PWKernel.FunzioniEtichette(Login()).InserisciEtichetta(PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_SAGOM_ESTERNA, "ART-LB2", 0, "PZ", 4D, PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita, KR, KF, "", "", "")
        Dim Inizio = Now.AddSeconds(-1)
        Try
            Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&azione=stampaetichetta&chiave=" & K)
            Dim Testo = TestoPdf(Inizio)
            Assert.True(Testo.Contains("ART-LB2"), Testo & Log())
            Assert.Contains("REF778899", BarcodePdf(Inizio))
        Finally
            Sql("DELETE FROM dt_label WHERE CHIAVE=?", K) : Sql("DELETE FROM dt_fatven_rows_ref WHERE CHIAVEFATTURA=?", KF)
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub
End Class
