' The document store (FileManager stand-in) as the kernel's FunzioniDocumentale drives it.
Public Class StandInTests
    ''' <summary>
    ''' The document is saved under an encrypting type, its stored bytes are read raw, and then it
    ''' is read back through the kernel.
    ''' </summary>
    <Fact>
    Public Sub DocumentStoreEncryptsAndReadsBack()
        ' CRIPTA 1 marks documents of type TSTCRYPT as encrypted.
        Sql("INSERT INTO an_tipidoc (CODICE, DESCRIZIONE, CRIPTA, DITTA) VALUES ('TSTCRYPT', 'Riservati', 1, '01')")
        Dim Orig = Path.Combine(Host.Root, "riservato.txt") : File.WriteAllText(Orig, "contenuto riservato 123")
        Dim F As New PWKernel.FunzioniDocumentale(Login())
        Dim K = 0
        Try
            ' With TipoPercorso.Database the content goes into archiviodocumenti.DOCUMENTO. The
            ' returned key K is used by every later step.
            K = F.SalvaFile("riservato.txt", Orig, 0, "Documento riservato", "TSTCRYPT", "N1", TipoPercorso:=PWKernel.FunzioniDocumentale.TipoPercorso.Database)
            Assert.True(K > 0, Log())
            ' A separate connection reads the stored bytes directly, so the check sees what is
            ' actually in the table.
            Using C As New OdbcConnection(TestDb.ConnString)
                C.Open()
                Dim Salvato = CType(New OdbcCommand("SELECT DOCUMENTO FROM archiviodocumenti WHERE CHIAVE=" & K, C).ExecuteScalar(), Byte())
                ' The plain word must not appear in the stored bytes.
                Assert.DoesNotContain("riservato", Text.Encoding.UTF8.GetString(Salvato))
            End Using
            Dim Doc = F.ProprietaDocumento(K)
            Assert.True(Doc.Criptato)
            Dim Nome = ""
            ' RecuperaFileStream must return the original text. Nome is filled by reference with
            ' the file's name.
            Assert.Equal("contenuto riservato 123", New StreamReader(F.RecuperaFileStream(Doc, Nome)).ReadToEnd())
        Finally
            ' K is still 0 if SalvaFile threw, so these deletes then target key 0.
            Sql("DELETE FROM archiviodocumenti WHERE CHIAVE=?", K) : Sql("DELETE FROM dt_arch WHERE CODICE=?", K) : Sql("DELETE FROM an_tipidoc WHERE CODICE='TSTCRYPT'")
        End Try
    End Sub
End Class

' 011 search popup, 019 code editor, 010 document block.
Public Class WebPartsTests
    ''' <summary>
    ''' Replaces each '+encodeURIComponent('x')+' with x. For example,
    ''' "a='+encodeURIComponent('01')+'&amp;b" becomes "a=01&amp;b". When the argument is not
    ''' quoted, $1 is empty and the whole call is dropped.
    ''' </summary>
    Private Shared Function Pulisci(Js As String) As String
        Return Regex.Replace(Js, "'\+encodeURIComponent\((?:'([^']*)'|[^)]*\))\)\+'", "$1")
    End Function

    <Fact>
    Public Sub PopupSearchListsAndFiltersTheGivenTable()
        ' Throwaway lookup table with CODICE, DESCRIZIONE and DITTA. It is dropped in Finally.
        Sql("CREATE TABLE IF NOT EXISTS t_popup_prova (CODICE VARCHAR(20), DESCRIZIONE VARCHAR(100), DITTA VARCHAR(10), STATO VARCHAR(1) DEFAULT '')")
        Sql("INSERT INTO t_popup_prova VALUES ('P001','Vite inox','01',''),('P002','Dado ottone','01','')")
        Try
            ' The search field is bound to t_popup_prova. Its list opens into container CntPr.
            Dim Campo As New PopUpRicerca.PopupRicerca(Login(), "Pr", "t_popup_prova", "CntPr", TestDb.ConnString, Nothing, "CntAuto")
            Dim Html = HttpUtility.HtmlDecode(Schermo(Campo, ""))
            ' This is the request the field's search button sends into CntPr, with its inlined
            ' values resolved.
            Dim Ricerca = Pulisci(Regex.Match(Html, "AjaxExecute\('(app=PopupRicerca.*?)','CntPr'").Groups(1).Value)
            Assert.True(Ricerca <> "", Html & Log())
            Dim Lista = Schermo(New PopUpRicerca.PopupGenerico, Ricerca)
            Assert.Contains("P001", Lista) : Assert.Contains("Dado ottone", Lista)
            ' The autocomplete arguments are the third argument of the field's AutoCompleteText
            ' call, which the 500 follows.
            Dim Auto = Pulisci(Regex.Match(Html, "AutoCompleteText\('[^']*','[^']*','(.*?)',500").Groups(1).Value)
            ' "ott" matches only P002's description, "Dado ottone".
            Dim Proposte = Schermo(New PopUpRicerca.PopupGenerico, "app=PopupRicerca&page=1&azione=autocomplete&valtext=ott" & Auto)
            Assert.Contains("P002", Proposte) : Assert.DoesNotContain("P001", Proposte)
        Finally
            Sql("DROP TABLE t_popup_prova")
        End Try
    End Sub

    <Fact>
    Public Sub PopupAutocompleteWithoutDescriptionField()
        Sql("CREATE TABLE IF NOT EXISTS t_popup_codici (CODICE VARCHAR(20), DITTA VARCHAR(10), STATO VARCHAR(1) DEFAULT '')")
        Sql("INSERT INTO t_popup_codici VALUES ('P001','01',''),('P002','01','')")
        Try
            ' With DescriptionField empty, autocomplete must work on the code alone. "002" matches
            ' P002 but not P001.
            Dim Campo As New PopUpRicerca.PopupRicerca(Login(), "Pr", "t_popup_codici", "CntPr", TestDb.ConnString, Nothing, "CntAuto") With {.DescriptionField = ""}
            Dim Auto = Pulisci(Regex.Match(HttpUtility.HtmlDecode(Schermo(Campo, "")), "AutoCompleteText\('[^']*','[^']*','(.*?)',500").Groups(1).Value)
            Dim Proposte = Schermo(New PopUpRicerca.PopupGenerico, "app=PopupRicerca&page=1&azione=autocomplete&valtext=002" & Auto)
            Assert.Contains("P002", Proposte) : Assert.DoesNotContain("P001", Proposte)
        Finally
            Sql("DROP TABLE t_popup_codici")
        End Try
    End Sub

    <Fact>
    Public Sub CodeEditorChecksTheComposedCode()
        Sql("CREATE TABLE IF NOT EXISTS t_codici_prova (CODICE VARCHAR(20), DITTA VARCHAR(10), STATO VARCHAR(1) DEFAULT '')")
        Sql("INSERT INTO t_codici_prova VALUES ('ABC07','01','')")
        ' The group's head row (ORDINE 0) points to t_codici_prova.CODICE. Part P1 is 3 characters
        ' of type S, and part P2 is 2 characters of type N.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, TIPO, LUNGHEZZA, TABELLA, `DATABASE`, RICERCACODICE) VALUES ('01','TSTCOD','',0,'','0','t_codici_prova','PWDB','CODICE'), ('01','TSTCOD','P1',1,'S','3','','',''), ('01','TSTCOD','P2',2,'N','2','','','')")
        Try
            Dim Q = "app=RicercaAvanzataCodice&codicegruppo=TSTCOD&idpadre=Cod&parte1=ABC&parte2="
            ' Parts ABC and 7 compose ABC07, the code present in the table. With 8 instead, ABC08
            ' is not found and the reply offers ButtonClose.
            Dim Ok = Schermo(New RicercaAvanzataCodice.OperazioniRicercaAvanzataCodice, Q & "7")
            Assert.Contains("$('Cod_Hidden').value='ABC07'", Ok) : Assert.Contains("ButtonTick", Ok)
            Assert.Contains("ButtonClose", Schermo(New RicercaAvanzataCodice.OperazioniRicercaAvanzataCodice, Q & "8"))
        Finally
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO='TSTCOD'") : Sql("DROP TABLE t_codici_prova")
        End Try
    End Sub

    ' The code editor's change event, one with a quoted argument: without the check the fields' handler holds it whole; with the check
    ' the check runs it once the composed code is found.
    <Fact>
    Public Sub CodeEditorRunsItsChangeEvent()
        Sql("CREATE TABLE IF NOT EXISTS t_codici_prova (CODICE VARCHAR(20), DITTA VARCHAR(10), STATO VARCHAR(1) DEFAULT '')")
        Sql("INSERT INTO t_codici_prova VALUES ('ABC07','01','')")
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, TIPO, LUNGHEZZA, TABELLA, `DATABASE`, RICERCACODICE) VALUES ('01','TSTCOD','',0,'','0','t_codici_prova','PWDB','CODICE'), ('01','TSTCOD','P1',1,'S','3','','',''), ('01','TSTCOD','P2',2,'N','2','','','')")
        Try
            ' The field is rendered twice, first without the code check and then with it.
            For Each Controlla In {False, True}
                Dim Campo As New RicercaAvanzataCodice.RicercaAvanzataCodice(Login(), "Cod", "TSTCOD", Nothing) With {.OnChangeValue = "Aggiorna('Cod');", .AbilitaControllaCodice = Controlla}
                Dim Html = HttpUtility.HtmlDecode(Schermo(Campo, "app=Ordini"))
                ' Takes the sixth argument of AggiornaHiddenRicercaAvanzataCodice, allowing
                ' backslash-escaped quotes. Regex.Unescape then turns \' back into '.
                Dim Evento = Regex.Unescape(Regex.Match(Html, "AggiornaHiddenRicercaAvanzataCodice\('TSTCOD',2,'Cod',1,'Cod_Text1','((?:[^'\\]|\\.)*)'").Groups(1).Value)
                If Controlla Then
                    ' The event is sent as funzione, and it must run right after ButtonTick once
                    ' ABC07 is found.
                    Assert.Contains("ButtonTick';Aggiorna('Cod');", Schermo(New RicercaAvanzataCodice.OperazioniRicercaAvanzataCodice, "app=RicercaAvanzataCodice&codicegruppo=TSTCOD&idpadre=Cod&parte1=ABC&parte2=7&funzione=" & HttpUtility.UrlEncode(Evento)))
                Else
                    Assert.Equal("Aggiorna('Cod');", Evento)
                End If
            Next
        Finally
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO='TSTCOD'") : Sql("DROP TABLE t_codici_prova")
        End Try
    End Sub

    <Fact>
    Public Sub DocumentBlockRendersAnAttachment()
        Host.Pagina(Of Host.Sito)()
        Dim Doc As New PWKernel.FunzioniDocumentale.DocumentProperty With {.Codice = 77, .Descrizione = "Certificato collaudo", .Numero = "CC-12", .TipoDocumento = "CERT", .Data = 20240301}
        Dim Blocco As New UIRenderer.BloccoDocumento(Login(), "Sch", ModalitaScheda.Visualizzazione, New Dictionary(Of String, String))
        Using Db As New OdbcConnection(TestDb.ConnString)
            Db.Open()
            ' The document block is rendered with the open connection, given three script strings
            ' for edit, delete and open.
            Dim Html = Host.Render(Blocco.GeneraBlocco(Db, Doc, "Modifica(77);", "Elimina(77);", "Apri(77);"))
            Assert.Contains("Certificato collaudo", Html) : Assert.Contains("CC-12", Html)
        End Using
    End Sub
End Class

' 014 labels: a label for a document row, created by the kernel and found by the search screen.
Public Class ScreensTests
    <Fact>
    Public Sub LabelForADocumentRowIsCreatedAndFound()
        Dim F As New PWKernel.FunzioniEtichette(Login())
        ' The label is of type 1, for product ART-LBL9, quantity 5 PZ, on row 31 of a sales
        ' invoice. It returns the new key.
        Dim K = F.InserisciEtichetta(CType(1, PWKernel.FunzioniEtichette.TipoEtichetta), "ART-LBL9", 0, "PZ", 5D, PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita, 31, 30, "", "", "")
        Try
            Assert.True(K > 0, Log())
            ' RecuperaEtichetta takes the key as a string.
            Dim E = F.RecuperaEtichetta(CStr(K))
            Assert.Equal("ART-LBL9", E.CodiceProdotto) : Assert.Equal(31, E.ChiaveRigaRiferimento)
            Dim Lista = Schermo(New GestioneEtichette.RicercaEtichette, "app=GestioneEtichette&page=1&azione=showtable&findprodotto=ART-LBL9")
            Assert.True(Lista.Contains("ART-LBL9"), Lista & Log())
        Finally
            ' If InserisciEtichetta threw, K was never assigned and the delete runs with 0.
            Sql("DELETE FROM dt_label WHERE CHIAVE=?", K)
        End Try
    End Sub
End Class
