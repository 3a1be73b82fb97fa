' 001 print layouts: every MODALITASTAMPA value GeneraPdfFattura (invoices) and the pro-forma preview dispatch on
' writes, through the screen's anteprimapdf, a PDF holding the document's number and its row's product.
Public Class LayoutFattureTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer, causale, numbering, VAT, delivery note row of ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Screen(Nome As String) As Control
        If Nome = "Operazioni" Then Return New GestioneFattureVendita.OperazioniFatture
        Return New GestioneFattureVendita.OperazioniFattureProforma
    End Function

    ' The PDF the preview opens (fileviewer.aspx?file=<encrypted path>&mime=pdf), as text.
    Private Shared Function Anteprima(L As StrutturaLogin, Nome As String, Query As String) As String
        Dim M = Text.RegularExpressions.Regex.Match(Schermo(Screen(Nome), Query, L), "file=([^&']+)&mime=pdf")
        If Not M.Success Then Return ""
        Dim F = New TelnoVan.TelnoVan(L).DecryptData(M.Groups(1).Value)
        If Not File.Exists(F) Then F = Path.Combine(L.RootPath, F.TrimStart("\"c, "/"c))
        If Not File.Exists(F) Then Return "(no file " & F & ")"
        Using D = UglyToad.PdfPig.PdfDocument.Open(F)
            Return String.Join(" ", D.GetPages().Select(Function(p) p.Text))
        End Using
    End Function

    ' Log lines since line Da (the cause a layout logged); Da < 0 gives the count.
    Private Shared Function Nuove(Da As Integer) As String
        Dim D = Path.Combine(Host.Root, "LOG")
        Dim Righe = If(Directory.Exists(D), Directory.GetFiles(D).SelectMany(Function(f) File.ReadAllLines(f)).ToList, New List(Of String))
        If Da < 0 Then Return CStr(Righe.Count)
        Return String.Join(" / ", Righe.Skip(CInt(Da)).Select(Function(l) Left(l, 400)))
    End Function

    ' Each layout with the row type it prints as a product row (code - description); the document's rows take that type.
    Private Shared Function Stampa(L As StrutturaLogin, Layout As Dictionary(Of String, TipoRigaCicloAttivo), Nome As String, Query As String, Righe As String, K As Integer, Numero As String) As List(Of String)
        Dim Errori As New List(Of String)
        For Each Modo In Layout.Keys
            L.ParametriAziendali("MODALITASTAMPA") = Modo
            Sql("UPDATE " & Righe & " SET TIPORIGA=? WHERE CHIAVEFATTURA=?", CInt(Layout(Modo)), K)
            Dim Testo = "", Da = Nuove(-1)
            Try
                Testo = Anteprima(L, Nome, Query)
            Catch ex As Exception
                Testo = ex.ToString
            End Try
            If Not (Testo.Contains(Numero) AndAlso (Testo.Contains("ART-DA1") OrElse Testo.Contains("Vite transito"))) Then Errori.Add(Modo & ": " & If(Testo = "", "no PDF", If(Testo.Contains(Numero), "no product", "no number")) & " | " & Nuove(Da))
        Next
        Return Errori
    End Function

    ' Left out: the invoice layouts SB, MELLEVIA, OLMOEC, BRATALOR, ZALTAREN, MITETRO, WELNOLIO, BELNEZA print the product only for
    ' their own row type, which the kernel's invoice row reader never gives (it maps TIPORIGA 1-5, else Prodotto); ZA01 (both) appends an EAN
    ' check digit to numeric product codes; PELSAVIASPAGNA prints with a Spanish dictionary (application.es) the installation does not hold.
    <Fact>
    Public Sub EveryLayoutPrintsTheInvoiceAndTheProforma()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        ' The VAT register the causale names.
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, Altri("PreparaRigaDDT"), "FTA-0401", ""))
            Dim Errori = Stampa(L, {"BASE", "MELVERIX", "TAM", "WELDAREL", "DORDAVIO", "GERM", "GARROREL", "VALL", "BWAY", "BWEU", "BWIN", "BWSV", "BWDH", "GUMM",
                "DORVAVIA", "EVNELIN", "PELSAVIA", "DALLEVAN", "CYVINOR", "AIR", "CHRI", "CHDE", "PWREPORT", "LT", "GALDANEX"}.ToDictionary(Function(m) m, Function(m) TipoRigaCicloAttivo.Prodotto),
                "Operazioni", App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K, "dt_fatven_rows", K, "FTA-0401")
            Dim Kp = CInt(Altri("NuovaProforma", L, "PFA-0402"))
            Sql("INSERT INTO dt_fatpro_rows (CHIAVEFATTURA, NUMEROFATTURA, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, PREZZOVALAZIENDA, PREZZOVENVA, VATOT, VATOTVA, CAMBIO, VALUTA, CAUSALE, CODICEIVA, INTESTATARIO, CLIENTEFATTURAZIONE, DITTA, RIFERIMENTICLIENTE) VALUES (?, 'PFA-0402', 'ART-DA1', 'Vite transito', 'PZ', 'PZ', 3, 3, 10, 10, 10, 10, 30, 30, 1, 'EUR', 'FA', 'A22', 'CLTSTA', 'CLTSTA', '01', '')", Kp)
            Errori.AddRange(Stampa(L, New Dictionary(Of String, TipoRigaCicloAttivo) From {{"BASE", TipoRigaCicloAttivo.ServizioABrevePeriodo}, {"CYVINOR", TipoRigaCicloAttivo.Prodotto}, {"GALDANEX", TipoRigaCicloAttivo.Prodotto},
                {"ZALTAREN", TipoRigaCicloAttivo.Prodotto}, {"ABACOSISTEMI", TipoRigaCicloAttivo.RCA_Normale}, {"MELLEVIA", TipoRigaCicloAttivo.Articolo}, {"OLMOEC", TipoRigaCicloAttivo.Articolo}, {"LT", TipoRigaCicloAttivo.Prodotto_fatturazione},
                {"TAM", TipoRigaCicloAttivo.Standard}, {"VELVORO", TipoRigaCicloAttivo.Prodotto}, {"ELCOCINA", TipoRigaCicloAttivo.Prodotto}, {"BWAY", TipoRigaCicloAttivo.Prodotto},
                {"CHRI", TipoRigaCicloAttivo.Prodotto}, {"CHDE", TipoRigaCicloAttivo.Prodotto}, {"PWREPORT", TipoRigaCicloAttivo.Prodotto}},
                "OperazioniProforma", App & "10&azione=anteprimapdf&confermato=true&chiavefattura=" & Kp, "dt_fatpro_rows", Kp, "PFA-0402").Select(Function(x) "proforma " & x))
            Assert.True(Errori.Count = 0, String.Join(vbLf, Errori))
        Finally
            Altri("Pulisci")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite altri lavori'")
        End Try
    End Sub
End Class
