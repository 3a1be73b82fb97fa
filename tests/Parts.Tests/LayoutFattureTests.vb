' 001 print layouts: every MODALITASTAMPA value GeneraPdfFattura (invoices) and the pro-forma preview dispatch on
' writes, through the screen's anteprimapdf, a PDF holding the document's number and its row's product.
Public Class LayoutFattureTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer, causale, numbering, VAT, delivery note row of ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    ' FattureFinestreTests' card in edit mode and its buttons' posts, called as they are.
    Private Shared Function Finestre(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureFinestreTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Screen(Nome As String) As Control
        If Nome = "Operazioni" Then Return New GestioneFattureVendita.OperazioniFatture
        Return New GestioneFattureVendita.OperazioniFattureProforma
    End Function

    ' The PDF the preview opens (fileviewer.aspx?file=<encrypted path>&mime=pdf), as text: each page's text, then its words apart (adjacent cells' numbers).
    Private Shared Function Anteprima(L As StrutturaLogin, Nome As String, Query As String) As String
        Dim M = Text.RegularExpressions.Regex.Match(Schermo(Screen(Nome), Query, L), "file=([^&']+)&mime=pdf")
        If Not M.Success Then Return ""
        Dim F = New TelnoVan.TelnoVan(L).DecryptData(M.Groups(1).Value)
        If Not File.Exists(F) Then F = Path.Combine(L.RootPath, F.TrimStart("\"c, "/"c))
        If Not File.Exists(F) Then Return "(no file " & F & ")"
        Using D = UglyToad.PdfPig.PdfDocument.Open(F)
            Return String.Join(" ", D.GetPages().Select(Function(p) p.Text & " " & String.Join(" ", p.GetWords().Select(Function(w) w.Text))))
        End Using
    End Function

    ' Log lines since line Da (the cause a layout logged); Da < 0 gives the count.
    Private Shared Function Nuove(Da As Integer) As String
        Dim D = Path.Combine(Host.Root, "LOG")
        Dim Righe = If(Directory.Exists(D), Directory.GetFiles(D).SelectMany(Function(f) File.ReadAllLines(f)).ToList, New List(Of String))
        If Da < 0 Then Return CStr(Righe.Count)
        Return String.Join(" / ", Righe.Skip(CInt(Da)).Select(Function(l) Left(l, 400)))
    End Function

    ' Each layout prints the document's product row (a row of the kind the program writes) with its code and its quantity 7.
    Private Shared Function Stampa(L As StrutturaLogin, Layout As String(), Nome As String, Query As String, Numero As String) As List(Of String)
        Dim Errori As New List(Of String)
        For Each Modo In Layout
            L.ParametriAziendali("MODALITASTAMPA") = Modo
            Dim Testo = "", Da = Nuove(-1)
            Try
                Testo = Anteprima(L, Nome, Query)
            Catch ex As Exception
                Testo = ex.ToString
            End Try
            If Not (Testo.Contains(Numero) AndAlso Testo.Contains("ART-DA1") AndAlso Regex.IsMatch(Testo, "(?<![\d.,])7([.,]0+)?(?![\d.,])")) Then Errori.Add(Modo & ": " & If(Testo = "", "no PDF", If(Testo.Contains(Numero), "no product code or quantity", "no number")) & " | " & Nuove(Da))
        Next
        Return Errori
    End Function

    ' Left out: ZA01 (both) appends an EAN check digit to numeric product codes.
    <Fact>
    Public Sub EveryLayoutPrintsTheInvoiceAndTheProforma()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        ' The VAT register the causale names.
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Try
            ' The delivery note row invoiced and the pro-forma's row entered on its row window ("classica", tiporiga=1): 7 pieces.
            Dim Kr = CInt(Altri("PreparaRigaDDT")) : Sql("UPDATE dt_ddtven_rows SET QUANTITA=7, QTAVEN=7 WHERE CHIAVE=?", Kr)
            Dim K = CInt(Altri("FatturaDaTransito", L, Kr, "FTA-0401", ""))
            Dim Errori = Stampa(L, {"BASE", "SB", "LT", "MELLEVIA", "OLMOEC", "BRATALOR", "ZALTAREN", "MITETRO", "GALDANEX", "MELVERIX", "TAM", "WELDAREL", "DORDAVIO", "WELNOLIO", "GERM", "GARROREL", "VALL",
                "BWAY", "BWEU", "BWIN", "BWSV", "BWDH", "BELNEZA", "GUMM", "DORVAVIA", "EVNELIN", "PELSAVIA", "DALLEVAN", "CYVINOR", "PELSAVIASPAGNA", "AIR", "CHRI", "CHDE", "PWREPORT"},
                "Operazioni", App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K, "FTA-0401")
            Dim Kp = CInt(Altri("NuovaProforma", L, "PFA-0402"))
            Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & Kp & "&tiporiga=1&prodotto=ART-DA1&quantita=7&quantitavendita=7&prezzo=10&iva=A22", L)
            Errori.AddRange(Stampa(L, {"BASE", "CYVINOR", "GALDANEX", "ZALTAREN", "ABACOSISTEMI", "MELLEVIA", "OLMOEC", "LT", "TAM", "VELVORO", "ELCOCINA", "BWAY", "CHRI", "CHDE", "PWREPORT"},
                "OperazioniProforma", App & "10&azione=anteprimapdf&confermato=true&chiavefattura=" & Kp, "PFA-0402").Select(Function(x) "proforma " & x))
            Assert.True(Errori.Count = 0, String.Join(vbLf, Errori))
        Finally
            Altri("Pulisci")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite altri lavori'")
        End Try
    End Sub

    ' A customer with no stored address: the layouts of StampaFattura print the header's number and customer and the product row.
    <Fact>
    Public Sub CustomerWithoutAddressPrintsTheHeader()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA-0404", ""))
            Sql("DELETE FROM an_enti_indi WHERE ELEMENTO='CLTSTA'")
            Dim Errori As New List(Of String)
            For Each Modo In {"DORVAVIA", "EVNELIN", "PELSAVIA", "DALLEVAN", "CYVINOR", "PELSAVIASPAGNA"}
                L.ParametriAziendali("MODALITASTAMPA") = Modo
                Dim Testo = Anteprima(L, "Operazioni", App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K)
                If Not (Testo.Contains("FTA-0404") AndAlso Testo.Contains("Cliente Altri Srl") AndAlso Testo.Contains("ART-DA1")) Then Errori.Add(Modo & ": " & Left(Testo, 300))
            Next
            Assert.True(Errori.Count = 0, String.Join(vbLf, Errori) & Log())
        Finally
            Altri("Pulisci")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite altri lavori'")
        End Try
    End Sub

    ' WELDAREL's Siberix layout (the print dispatch now takes its RDLC report; reached here by its type name) prints the customer's
    ' default address and VAT number in the header.
    <Fact>
    Public Sub WeldarelSiberixLayoutPrintsTheCustomersAddress()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA-0407", ""))
            Dim T = GetType(GestioneFattureVendita.OperazioniFatture).Assembly.GetType("GestioneFattureVendita.WELDAREL_FatturaVendita")
            Dim Percorso = CStr(T.GetMethod("GeneraStampa").Invoke(Activator.CreateInstance(T, L, L.RootPath & "\PWNET\Applications\GestioneFattureVendita\Dictionary"), New Object() {K}))
            Dim F = New TelnoVan.TelnoVan(L).DecryptData(Percorso)
            Dim Testo = ""
            Using D = UglyToad.PdfPig.PdfDocument.Open(F)
                Testo = String.Join(" ", D.GetPages().Select(Function(p) p.Text))
            End Using
            Assert.True(Testo.Contains("FTA-0407") AndAlso Testo.Contains("Via Milano") AndAlso Testo.Contains("01234567897"), Testo & Log())
        Finally
            Altri("Pulisci")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite altri lavori'")
        End Try
    End Sub

    ' PELSAVIASPAGNA, an invoice of 60 delivery note rows: the footer at each page break is its own, in Spanish, not another layout's.
    <Fact>
    Public Sub PelsaviaSpagnaPageBreakFooterIsItsOwn()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            For i = 2 To 60
                Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, AVANZAMENTOFATTURAZIONE, TIPORIGA, DITTA) SELECT CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, AVANZAMENTOFATTURAZIONE, TIPORIGA, DITTA FROM dt_ddtven_rows WHERE CHIAVE=?", Kr)
            Next
            ' The other 59 rows staged first, then the invoice made from the staged rows as FatturaDaTransito makes it.
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & CStr(Sql("SELECT GROUP_CONCAT(CHIAVE) FROM dt_ddtven_rows WHERE NUMERODDT='DDTA/1' AND CHIAVE<>?", Kr)), L)
            Dim K = CInt(Altri("FatturaDaTransito", L, Kr, "FTA-0405", ""))
            L.ParametriAziendali("MODALITASTAMPA") = "PELSAVIASPAGNA"
            Dim Testo = Anteprima(L, "Operazioni", App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K)
            Assert.True(Testo.Contains("FTA-0405") AndAlso Testo.Contains("siguiente") AndAlso Not Testo.Contains("ANNOTAZIONI / ANNOTATIONS"), Testo & Log())
        Finally
            Altri("Pulisci")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite altri lavori'")
        End Try
    End Sub

    ' WELNOLIO's VAT summary prints a code's additional description and its description on two lines, with no markup.
    <Fact>
    Public Sub WelnolioVatSummaryBreaksTheLine()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA-0406", ""))
            Sql("UPDATE an_assogiva SET DESCRIZIONEAGGIUNTIVA='Aliquota ordinaria' WHERE CODICE='A22'")
            L.ParametriAziendali("MODALITASTAMPA") = "WELNOLIO"
            Dim Testo = Anteprima(L, "Operazioni", App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K)
            Assert.True(Testo.Contains("ordinaria") AndAlso Not Testo.Contains("<br"), Testo & Log())
        Finally
            Altri("Pulisci")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite altri lavori'")
        End Try
    End Sub

    ' With the invoice's due date deleted in the card's due dates window, GARROREL computes it from the payment mode on the taxable
    ' amount and its VAT: 3 x 10 at 22% falls due as 36.60.
    <Fact>
    Public Sub GarrorelComputedDueDateHoldsTheVat()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite altri lavori', '01')")
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA-0403", ""))
            Dim Html = CStr(Finestre("Passo", L, Finestre("Scheda", L, K), "ButtonClock", "azione=gestionescadenzefat", Nothing, False))
            Finestre("Passo", L, Html, "ButtonDelete", "azione=eliminascadenzafat", Nothing, False)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_scad WHERE CHIAVEFATTURA=?", K)) = 0, Html & Log())
            L.ParametriAziendali("MODALITASTAMPA") = "GARROREL"
            Dim Testo = Anteprima(L, "Operazioni", App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K)
            Assert.True(Regex.IsMatch(Testo, "15/03/2024\s*36[.,]60"), Testo & Log())
        Finally
            Sql("DELETE s FROM dt_fatven_scad s JOIN dt_fatven_head h ON h.CHIAVE=s.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTA'")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
            Altri("Pulisci")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite altri lavori'")
        End Try
    End Sub
End Class
