' 014 label layouts: every label type StampaEtichetta dispatches on, printed through the screen's azione stampaetichetta.
Public Class LayoutEtichetteTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so this delete runs
    ''' after every test in the class; matching on both code and description removes only an FV
    ''' causale with exactly that description.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM an_causaliven WHERE CODICE='FV' AND DESCRIZIONE='Fattura vendita'")
    End Sub

    ' A kit label on a packing-list row takes the customer's reference in force on the date of the DDT row the packing row links to.
    <Fact>
    Public Sub AKitLabelOnAPackingRowPrintsTheReferenceOfItsDdtDate()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-LY3', 'Kit guarnizioni', 'PZ', '01', NOW())")
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, DITTA) VALUES ('CLTLY3', 'Cliente Kit Srl', 'Cliente Kit Srl', 'CLIENTE', '01')")
        ' The reference is valid from 20240101 to 20241231, so the DDT date 20240315 below falls
        ' inside its window.
        Sql("INSERT INTO an_prod_ref (CODICEPRODOTTO, CODICEELEMENTO, CODICEREFERENZAPRODOTTO, DESCRIZIONEREFERENZAPRODOTTO, VALIDITADA, VALIDITAA, TIPOREFERENZA, DESCRIZIONEAGGIUNTIVA, DITTA, PWDATA) VALUES ('ART-LY3', 'CLTLY3', 'REFKIT3', 'Kit cliente', '20240101', '20241231', '0', '', '01', NOW())")
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, ELEMENTO, DITTA) VALUES (99702, 'DDT-LY3', 20240315, 'ART-LY3', 'Kit guarnizioni', 'PZ', 1, 'CLTLY3', '01')")
        ' The packing row takes the key of the DDT row just inserted, found as the highest row key
        ' under DDT head 99702, so the kit label reaches the DDT date through this link.
        Sql("INSERT INTO dt_pklist_rows (CHIAVE, CHIAVERIGADDT, CODICEPRODOTTO) SELECT 99701, MAX(CHIAVE), 'ART-LY3' FROM dt_ddtven_rows WHERE CHIAVEDDT=99702")
        Try
            ' Only the packing-row key 99701 is passed as the reference, with head key 0 and no
            ' lot; the returned label key drives the print below.
            Dim K = New PWKernel.FunzioniEtichette(Login()).InserisciEtichetta(PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_KIT_INTERNA, "ART-LY3", 0, "PZ", 1D, PWKernel.FunzioniEtichette.TipoRiferimento.PackingList, 99701, 0, "CLTLY3", "", "")
            ' Taken one second before the print, this is the lower time bound given to TestoPdf to
            ' read the PDF the print writes.
            Dim Inizio = Now.AddSeconds(-1)
            Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&azione=stampaetichetta&chiave=" & K)
            Dim Pdf = TestoPdf(Inizio)
            Assert.True(Pdf.Contains("REFKIT3"), Pdf & Log())
        Finally
            ' Packing rows are deleted before the DDT rows they point to, then the registry rows.
            Sql("DELETE FROM dt_label WHERE CODICEPRODOTTO='ART-LY3'") : Sql("DELETE FROM dt_pklist_rows WHERE CHIAVE=99701") : Sql("DELETE FROM dt_ddtven_rows WHERE CHIAVEDDT=99702")
            Sql("DELETE FROM an_prod_ref WHERE CODICEPRODOTTO='ART-LY3'") : Sql("DELETE FROM an_enti WHERE CODICE='CLTLY3'") : Sql("DELETE FROM an_prod WHERE CODICE='ART-LY3'")
        End Try
    End Sub

    <Fact>
    Public Sub EveryLabelTypePrintsItsProduct()
        ' The invoice's single product row of 4 pieces is the reference for most label types
        ' below; KR is that row's key.
        Dim KF = FattureTests.NuovaFattura("TST-LY1")
        FattureTests.NuovaRiga(KF, "ART-LY1", "Anello di tenuta", 4)
        Dim KR = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF))
        Sql("INSERT INTO dt_fatven_rows_ref (CHIAVEFATTURA, CHIAVERIGAFATTURA, CODEREFPROD, DESCREFPROD, DITTA) VALUES (?, ?, 'REF445566', 'Anello cliente', '01')", KF, KR)
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-LY1', 'Anello di tenuta', 'PZ', '01', NOW())")
        ' A lot of 4 pieces of ART-LY1, dated 20240315, for the labels that print lot data.
        Sql("INSERT INTO dt_lotti_head (TIPOLOTTO, LOTTOINTERNO, LOTTOESTERNO, CODICEELEMENTO, CODICEPRODOTTO, MAGAZZINOORIGINE, DATALOTTO, DATASCADENZA, DATASCADENZARIQUALIFICATA, QUANTITAORIGINE, DESCRIZIONE, STATOANALISILOTTO, TIPORIFERIMENTOORIGINE, CHIAVERIGARIFERIMENTOORIGINE, CHIAVETESTATARIFERIMENTOORIGINE, STATOUTILIZZO, DITTA) VALUES ('P', 'LT-LY1', 'LE-LY1', '', 'ART-LY1', '', 20240315, 20261231, 0, 4, '', '0', 'PI', 0, 0, '0', '01')")
        Dim KL = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_lotti_head WHERE LOTTOINTERNO='LT-LY1'"))
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, DITTA) VALUES ('CLTLY1', 'Cliente Etichette Srl', 'Cliente Etichette Srl', 'CLIENTE', '01')")
        ' The validity window from 0 to 99991231 holds on any date, so every type that looks up
        ' the customer's reference finds this one.
        Sql("INSERT INTO an_prod_ref (CODICEPRODOTTO, CODICEELEMENTO, CODICEREFERENZAPRODOTTO, DESCRIZIONEREFERENZAPRODOTTO, VALIDITADA, VALIDITAA, TIPOREFERENZA, DESCRIZIONEAGGIUNTIVA, DITTA, PWDATA) VALUES ('ART-LY1', 'CLTLY1', 'REF445566', 'Anello cliente', '0', '99991231', '0', '', '01', NOW())")
        ' The shipment labels print a delivery note (26, 29) or a return (30) of the customer, under the company's header.
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, DITTA) VALUES ('DDT-LY1', 20240315, 'CLTLY1', 'CLTLY1', 'FV', '01')")
        Dim KD = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDT-LY1'"))
        ' dt_resi_head's key is written explicitly, as one past the highest key, or 1 when the
        ' table is empty.
        Sql("INSERT INTO dt_resi_head (CHIAVE, DATA, CLIENTE, CLIENTEFATTURAZIONE, NUMERO, DATAORARITIRO, DITTA) SELECT COALESCE(MAX(CHIAVE) + 1, 1), 20240315, 'CLTLY1', 'CLTLY1', 'RS-LY1', NOW(), '01' FROM dt_resi_head")
        Dim KS = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_resi_head WHERE NUMERO='RS-LY1'"))
        ' What a layout prints in place of the product code: the description (1), the customer's code (8, 9, 10, 33), the customer (12),
        ' box weights (13), the shipment's code (26, 29, 30); the label key (0) is added below. The barcodes drawn as images:
        Dim Atteso As New Dictionary(Of Integer, String) From {{1, "Anello di tenuta"}, {8, "REF445566"}, {9, "REF445566"}, {10, "REF445566"}, {12, "Cliente Etichette Srl"}, {13, "GROSS"}, {26, "SPED-LY1"}, {29, "SPED-LY1"}, {30, "SPED-LY1"}, {33, "REF445566"}}
        ' For these types the expected value must also be found among the PDF's barcodes, not only
        ' in its text; 34 and 35 are checked only here.
        Dim Barre As New Dictionary(Of Integer, String) From {{26, "SPED-LY1"}, {29, "SPED-LY1"}, {30, "SPED-LY1"}, {34, "REF445566"}, {35, "REF445566"}}
        ' Failures are collected so that every type is printed before the single assertion.
        Dim Mancano As New List(Of String)
        Try
            For Each T In {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 26, 29, 30, 33, 34, 35}
                ' A new FunzioniEtichette is built for each label type.
                Dim F As New PWKernel.FunzioniEtichette(Login())
                Dim Tipo = CType(T, PWKernel.FunzioniEtichette.TipoEtichetta)
                Dim K As Integer
                ' Shipment labels 26 and 29 point at the DDT head KD and 30 at the return head KS,
                ' each with quantity 1 and a shipment code; every other type points at invoice row
                ' KR of invoice KF, with lot KL and quantity 4.
                Select Case T
                    Case 26, 29 : K = F.InserisciEtichetta(Tipo, "ART-LY1", 0, "PZ", 1D, PWKernel.FunzioniEtichette.TipoRiferimento.DDTVendita, 0, KD, "CLTLY1", "", "SPED-LY1")
                    Case 30 : K = F.InserisciEtichetta(Tipo, "ART-LY1", 0, "PZ", 1D, PWKernel.FunzioniEtichette.TipoRiferimento.ResoComm, 0, KS, "CLTLY1", "", "SPED-LY1")
                    Case Else : K = F.InserisciEtichetta(Tipo, "ART-LY1", KL, "PZ", 4D, PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita, KR, KF, "CLTLY1", "", "")
                End Select
                ' Type 0 prints the label key padded to 11 digits, e.g. key 123 gives 00000000123;
                ' types in Atteso print their mapped value, all others the product code ART-LY1.
                Dim Testo = If(T = 0, CStr(K).PadLeft(11, "0"c), If(Atteso.ContainsKey(T), Atteso(T), "ART-LY1"))
                Dim Inizio = Now.AddSeconds(-1)
                Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&azione=stampaetichetta&chiave=" & K)
                Dim Pdf = TestoPdf(Inizio)
                ' Each failure records the type's name, the first 200 characters of the PDF text
                ' and the log.
                If Not Pdf.Contains(Testo) OrElse (Barre.ContainsKey(T) AndAlso Not StampeTests.BarcodePdf(Inizio).Contains(Barre(T))) Then Mancano.Add(Tipo.ToString & ": " & Left(Pdf, 200) & vbLf & Log())
            Next
            ' All failures are reported together, separated by dashed lines.
            Assert.True(Mancano.Count = 0, String.Join(vbLf & "----" & vbLf, Mancano))
        Finally
            ' Labels are deleted by product code, which covers the labels of every type inserted
            ' in the loop.
            Sql("DELETE FROM dt_label WHERE CODICEPRODOTTO='ART-LY1'") : Sql("DELETE FROM dt_lotti_head WHERE CHIAVE=?", KL) : Sql("DELETE FROM an_prod WHERE CODICE='ART-LY1'")
            Sql("DELETE FROM an_enti WHERE CODICE='CLTLY1'") : Sql("DELETE FROM an_prod_ref WHERE CODICEPRODOTTO='ART-LY1'")
            Sql("DELETE FROM dt_ddtven_head WHERE CHIAVE=?", KD) : Sql("DELETE FROM dt_resi_head WHERE CHIAVE=?", KS)
            ' Invoice references and rows go before the invoice head they belong to.
            Sql("DELETE FROM dt_fatven_rows_ref WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub

    ' A neutral label whose lot is missing cannot be drawn: the print fails and the label is not marked printed.
    <Fact>
    Public Sub ALabelThatCannotBeDrawnStaysUnprinted()
        ' The label names no lot (0), no reference keys and no customer, and ART-LY2 has no
        ' product row.
        Dim K = New PWKernel.FunzioniEtichette(Login()).InserisciEtichetta(PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_NEUTRA, "ART-LY2", 0, "PZ", 1D, PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita, 0, 0, "", "", "")
        Try
            Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&azione=stampaetichetta&chiave=" & K)
            ' The print must leave this label's STAMPATO flag unset; no row of this key may read
            ' 'true'.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_label WHERE CHIAVE=? AND STAMPATO='true'", K)))
        Finally
            ' Deleting by product code also removes any other label left for ART-LY2.
            Sql("DELETE FROM dt_label WHERE CODICEPRODOTTO='ART-LY2'")
        End Try
    End Sub
End Class
