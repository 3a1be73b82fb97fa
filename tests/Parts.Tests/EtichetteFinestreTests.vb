' 014 labels as a user reaches them: the labels window of a document row, page 5's filters, quantities and print window,
' page 7's filter, the Excel import's upload through 009's page on the site (PWNET_URL, PWNET_ROOT as scripts/start.sh lays it).
Public Class EtichetteFinestreTests
    ''' <summary>
    ''' Base is the site's address, taken from PWNET_URL or else local port 8080. It must end in '/'
    ''' because paths such as "applications/" are appended to it directly.
    ''' </summary>
    Private Shared ReadOnly Base As String = If(Environment.GetEnvironmentVariable("PWNET_URL"), "http://127.0.0.1:8080/")

    ''' <summary>
    ''' This is the same page-2 prefix with both containers, rendered through OperazioniEtichette.
    ''' </summary>
    Private Shared Function Pagina2(Query As String) As String
        Return Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container1=C1&container2=C2&" & Query)
    End Function

    Private Shared Function Pagina5(Query As String) As String
        ' Pagina5 always loads page 5's table for the GestioneDDTFornitore program and appends the
        ' test's filters.
        Return Schermo(New GestioneEtichette.RicercaRigheDaStampare, "app=GestioneEtichette&page=5&azione=caricatabella&programma=GestioneDDTFornitore&container1=C1&container2=C2&container3=C3&" & Query)
    End Function

    ' The AjaxExecute call of a button as the browser sends it: each '+ encodeURIComponent($('id').value) +' takes the value of that input.
    Private Shared Function Invio(Html As String, Fine As String) As String
        ' The pattern takes the first AjaxExecute('app=…') call whose text ends in Fine. It stays
        ' on one line and never runs into a second AjaxExecute call, because of the negative
        ' lookahead. For example, AjaxExecute('app=X&q='+ encodeURIComponent($('T1').value)
        ' +'&confermato=true') with Fine "&confermato=true" yields everything from app=X up to
        ' &confermato=true. When nothing matches, the result is empty.
        Dim Url = Regex.Match(Html, "AjaxExecute\('(app=(?:(?!AjaxExecute)[^\n])*?" & Regex.Escape(Fine) & ")'").Groups(1).Value
        ' Each concatenation is replaced by the URL-encoded value attribute of the input whose id
        ' it names. The pattern needs value to come before id in the tag. For example, <input
        ' value="5" id="T1"> turns &q='+ encodeURIComponent($('T1').value) +' into &q=5, and a
        ' missing input gives an empty value.
        Return Regex.Replace(Url, "'\+ ?encodeURIComponent\(\$\('([^']*)'\)\.value\) ?\+'",
                             Function(m) HttpUtility.UrlEncode(Regex.Match(Html, "<input[^>]*value=""([^""]*)""[^>]*id=""" & Regex.Escape(m.Groups(1).Value) & """").Groups(1).Value))
    End Function

    ''' <summary>
    ''' A sales note row gets an outer packaging of capacity 6 and two pending labels. The row's
    ''' labels window must list both labels and propose that capacity.
    ''' </summary>
    <Fact>
    Public Sub SalesNoteRowWindowListsItsLabels()
        Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, DITTA) VALUES ('DDT-W20', 20240312, 'CLTW20', 'CLTW20', 'FV', '01')")
        ' The head's key is generated, so it is read back by the note number; the row key R is
        ' read back the same way.
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDT-W20'"))
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, ELEMENTO, DITTA) VALUES (?, 'DDT-W20', 20240312, 'ART-W20', 'Staffa', 'PZ', 12, 'CLTW20', '01')", K)
        Dim R = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_rows WHERE CHIAVEDDT=?", K))
        Sql("INSERT INTO dt_ddtven_rows_imb (CHIAVE, CHIAVERIGADDT, CHIAVEDDT, CODICECOMPONENTE, TIPOCOMPONENTE, CAPACITAIMBALLO, DITTA) VALUES (99201, ?, ?, 'SCAT6', 'E', 6, '01')", R, K)
        ' Both pending labels carry TIPORIFERIMENTO 3 along with the row R and head K, the same
        ' values the window request sends below.
        Sql("INSERT INTO dt_label_sos (CHIAVE, TIPOETICHETTA, CODICEPRODOTTO, UM, QUANTITA, TIPORIFERIMENTO, CHIAVERIGARIFERIMENTO, CHIAVETESTATARIFERIMENTO, DITTA) VALUES ('99211', 0, 'ART-W20', 'PZ', 6, 3, ?, ?, '01'), ('99212', 0, 'ART-W20', 'PZ', 6, 3, ?, ?, '01')", R, K, R, K)
        Try
            Dim Html = Pagina2("azione=generaetichetteperrigadocumento&tiporigariferimento=3&rigariferimento=" & R & "&testatariferimento=" & K)
            ' Each pending label gets its own input named _TextEtichetta_ followed by its key.
            Assert.True(Html.Contains("Etichetta generica") AndAlso Html.Contains("_TextEtichetta_99211") AndAlso Html.Contains("_TextEtichetta_99212"), Html & Log())
            Assert.Contains("capacitaetichette=6", Html) ' the row's outer packaging proposes its capacity
        Finally
            ' Rows that depend on the note row are deleted before the rows and the head.
            Sql("DELETE FROM dt_label_sos WHERE CHIAVERIGARIFERIMENTO=? AND TIPORIFERIMENTO=3", R) : Sql("DELETE FROM dt_ddtven_rows_imb WHERE CHIAVE=99201")
            Sql("DELETE FROM dt_ddtven_rows WHERE CHIAVEDDT=?", K) : Sql("DELETE FROM dt_ddtven_head WHERE CHIAVE=?", K)
        End Try
    End Sub

    ' Page 5's note field proposes the supplier note, its key filters the rows; page 1 names the note of a supplier label.
    <Fact>
    Public Sub SupplierNoteIsFoundByTheFilterAndNamedInTheLabelList()
        Sql("INSERT INTO dt_ddtfor_head (CHIAVE, NUMERODDT, DATADDT, CODICEFORNITORE, DITTA) VALUES (99202, 'DF-820', 20240311, 'FRN20', '01')")
        Sql("INSERT INTO dt_ddtfor_rows (CHIAVEDDT, NUMERODDT, DATADDT, PRODOTTO, DESCPRODOTTO, UM, QUANTITA, TIPORIGA, DITTA, PWDATA) VALUES (99202, 'DF-820', 20240311, 'ART-F20', 'Dado cieco', 'PZ', 4, '1', '01', NOW())")
        ' The label points at head 99202 with reference type 1, and that is how page 1 can name
        ' the note.
        Sql("INSERT INTO dt_label (CHIAVE, TIPOETICHETTA, CODICEPRODOTTO, UM, QUANTITA, TIPORIFERIMENTO, CHIAVERIGARIFERIMENTO, CHIAVETESTATARIFERIMENTO, DITTA) VALUES (99203, 0, 'ART-F20', 'PZ', 4, 1, 1, 99202, '01')")
        Try
            ' HtmlDecode turns the encoded quotes and ampersands back into raw text, so the regex
            ' below can read the script call.
            Dim Filtri = HttpUtility.HtmlDecode(Pagina5(""))
            ' This takes the third argument of the note field's AutoCompleteText call, which is
            ' the extra query string before ',500'. It then turns each
            ' '+encodeURIComponent('literal')+' into the bare literal, so
            ' &x='+encodeURIComponent('abc')+' becomes &x=abc.
            Dim Auto = Regex.Replace(Regex.Match(Filtri, "AutoCompleteText\('[^']*RicercaCercaDDT','[^']*','(.*?)',500").Groups(1).Value, "'\+encodeURIComponent\((?:'([^']*)'|[^)]*\))\)\+'", "$1")
            Assert.True(Auto <> "", Filtri & Log())
            ' This calls the generic popup's autocomplete with the typed text DF-820 plus the
            ' extracted parameters, the same request the field makes.
            Dim Proposte = HttpUtility.HtmlDecode(Schermo(New PopUpRicerca.PopupGenerico, "app=PopupRicerca&page=1&azione=autocomplete&valtext=DF-820" & Auto))
            ' The proposal shows the date 20240311 as 11/03/2024 and carries the head key in
            ' quotes, which is the value that cercaddt takes in the next request.
            Assert.True(Proposte.Contains("DF-820 del 11/03/2024") AndAlso Proposte.Contains("'99202'"), Proposte & Log())
            Assert.Contains("Dado cieco", Pagina5("modalita=solodastampare&cercaddt=99202"))
            Dim Lista = Schermo(New GestioneEtichette.RicercaEtichette, "app=GestioneEtichette&page=1&azione=showtable&container1=C1&container2=C2&findprodotto=ART-F20")
            ' The leading space and " del " check that the label list names the note by its number
            ' followed by its date.
            Assert.True(Lista.Contains(" DF-820 del "), Lista & Log())
        Finally
            Sql("DELETE FROM dt_label WHERE CHIAVE=99203") : Sql("DELETE FROM dt_ddtfor_rows WHERE CHIAVEDDT=99202") : Sql("DELETE FROM dt_ddtfor_head WHERE CHIAVE=99202")
        End Try
    End Sub

    ''' <summary>
    ''' A row of 2.5 KG must keep its decimals. The expected text uses N2 in the culture the test
    ''' runs in, for example "KG 2.50", so no decimal separator is fixed here.
    ''' </summary>
    <Fact>
    Public Sub RowsWaitingShowTheQuantityWithItsDecimals()
        ' The row has no head; page 5 finds it by product alone.
        Sql("INSERT INTO dt_ddtfor_rows (CHIAVEDDT, NUMERODDT, DATADDT, PRODOTTO, DESCPRODOTTO, UM, QUANTITA, TIPORIGA, DITTA, PWDATA) VALUES (99204, 'DF-821', 20240311, 'ART-F21', 'Granulato', 'KG', 2.5, '1', '01', NOW())")
        Try
            Dim Lista = Pagina5("modalita=solodastampare&findprodotto=ART-F21")
            Assert.True(Lista.Contains("KG " & 2.5D.ToString("N2")), Lista & Log())
        Finally
            Sql("DELETE FROM dt_ddtfor_rows WHERE CHIAVEDDT=99204")
        End Try
    End Sub

    ' Page 5's print of a row whose product code holds "-": the window lists the configuration's row, its confirmation writes
    ' the type 1 label and queues it to the printer; that label's window then shows its tab.
    <Fact>
    Public Sub ProductCodeWithADashPrints()
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, NAZIONE, DITTA) VALUES ('FRN24', 'Fornitore Trattino Srl', 'Fornitore Trattino Srl', 'FORNITORE', 82, '01')")
        Sql("INSERT INTO dt_ddtfor_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEFORNITORE, CAUSALE, PRODOTTO, DESCPRODOTTO, UM, QUANTITA, TIPORIGA, DITTA, PWDATA) VALUES (99205, 'DF-824', 20240311, 'FRN24', 'CTR24', 'H4-P1', 'Piastra H4', 'PZ', 2, '1', '01', NOW())")
        ' The row's key is generated, so it is read back by its note key 99205.
        Dim R = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtfor_rows WHERE CHIAVEDDT=99205"))
        Sql("INSERT INTO an_formatifoglio (CODICE, DESCRIZIONE, SOFTWARE, DITTA) VALUES ('FTR24', 'Etichetta 100x50', 16, '01')")
        ' The configuration matches the row through causale CTR24 with type 1.
        Sql("INSERT INTO pw_config_xstampa (CHIAVE, CAUSALE, TIPOLOGIA, FORMATO, STAMPANTE, COPIE, MODCOPIE, DITTA, STATO) VALUES (99206, 'CTR24', 1, 'FTR24', 'PRT-TR24', 1, 0, '01', '')")
        Try
            ' The page is HTML-decoded so that the '&' in the query names is raw, both for
            ' Contains and for Invio's regex.
            Dim Html = HttpUtility.HtmlDecode(Pagina2("azione=stampaetichetta_esterna&chiaveriga=" & R & "&programma=GestioneDDTFornitore&modalita=solodastampare"))
            ' The product code, with its dash kept, is part of both the quantity input's id and
            ' the query parameter that carries the number of labels.
            Assert.True(Html.Contains("_TextQuantita_H4-P1_0_99206_1") AndAlso Html.Contains("&numetichtostamp_H4-P1_0_99206=2"), Html & Log())
            ' Invio rebuilds the confirm call with the inputs' current values, and the page then
            ' runs it.
            Schermo(New GestioneEtichette.OperazioniEtichette, Invio(Html, "&confermato=true"))
            Dim Etichetta = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0) FROM dt_label WHERE TIPOETICHETTA=1 AND CODICEPRODOTTO='H4-P1' AND TIPORIFERIMENTO=1 AND CHIAVERIGARIFERIMENTO=?", R))
            Assert.True(Etichetta > 0, Log())
            ' Exactly one print-queue row must link the new label to configuration 99206.
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_arch_xstampa WHERE KETICH=? AND KCONFETICH=99206", Etichetta)))
            Html = Pagina2("azione=generaetichetteperrigadocumento&tiporigariferimento=1&rigariferimento=" & R & "&testatariferimento=99205")
            ' Reopening the row's labels window shows the written label in a tab headed "Etichetta
            ' neutra".
            Assert.True(Html.Contains("Etichetta neutra"), Html & Log())
        Finally
            ' Rows that refer to the label and the configuration are deleted first; the supplier
            ' goes last.
            Sql("DELETE FROM dt_arch_xstampa WHERE KCONFETICH=99206") : Sql("DELETE FROM dt_label WHERE CODICEPRODOTTO='H4-P1'") : Sql("DELETE FROM dt_label_sos WHERE CODICEPRODOTTO='H4-P1'")
            Sql("DELETE FROM pw_config_xstampa WHERE CHIAVE=99206") : Sql("DELETE FROM an_formatifoglio WHERE CODICE='FTR24'")
            Sql("DELETE FROM dt_ddtfor_rows WHERE CHIAVEDDT=99205") : Sql("DELETE FROM an_enti WHERE CODICE='FRN24'")
        End Try
    End Sub

    ''' <summary>
    ''' Two configurations share a causale and differ only by ELEMENTO. Page 7 filtered by
    ''' findentita=FEL1 must show only the first one's printer.
    ''' </summary>
    <Fact>
    Public Sub PrinterConfigurationsFilterByElement()
        Sql("INSERT INTO pw_config_xstampa (CHIAVE, CAUSALE, TIPOLOGIA, ELEMENTO, FORMATO, STAMPANTE, COPIE, DITTA, STATO) VALUES (99207, 'CEL25', 1, 'FEL1', 'FEL', 'PRT-EL1', 1, '01', ''), (99208, 'CEL25', 1, 'FEL2', 'FEL', 'PRT-EL2', 1, '01', '')")
        Try
            Dim Html = Schermo(New GestioneEtichette.ConfStampa, "app=GestioneEtichette&page=7&azione=caricatabella&container1=C1&container2=C2&container3=C3&findentita=FEL1")
            Assert.True(Html.Contains("PRT-EL1"), Html & Log())
            Assert.DoesNotContain("PRT-EL2", Html)
        Finally
            Sql("DELETE FROM pw_config_xstampa WHERE CHIAVE IN (99207, 99208)")
        End Try
    End Sub

    ' The import window frames 009's upload page; the workbook sent there is the one its confirmation stores for the import.
    <Fact>
    Public Sub ExcelImportReadsTheFileUploadedToTheSite()
        Dim L = Login()
        ' The site saves uploads in its own Temp folder, so the login's TempPath is pointed there,
        ' defaulting to /srv/pwnet as the root.
        L.TempPath = Path.Combine(If(Environment.GetEnvironmentVariable("PWNET_ROOT"), "/srv/pwnet"), "PWNET", "Temp") ' as Default.aspx sets it: the site's Temp
        ' Dati keeps the template's bytes, both as the upload body and as the value the stored
        ' document must match.
        Dim Dati = File.ReadAllBytes(New GestioneEtichette.TemplateImportConfigLabels(L).GeneraXls)
        Try
            Dim Html = HttpUtility.HtmlDecode(Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container1=C1&container2=C2&azione=importaxls", L))
            ' This takes the frame's src for fileuploadengine.aspx and replaces everything before
            ' /applications/ with Base, so the request reaches the running site whatever host the
            ' page wrote.
            Dim Cornice = Regex.Replace(Regex.Match(Html, "src=""([^""]*fileuploadengine\.aspx\?[^""]*)""").Groups(1).Value, "^.*?/applications/", Base & "applications/")
            ' savepathname= shows that the frame tells the upload page where to save the file.
            Assert.True(Cornice.Contains("savepathname="), Html & Log())
            Dim Pagina As String
            Using W As New Net.WebClient : Pagina = W.DownloadString(Cornice) : End Using
            Dim Modulo = Regex.Match(Pagina, "<form[^>]*action=""([^""]*)""")
            Assert.True(Modulo.Success, Pagina)
            ' A fresh GUID gives each run its own multipart boundary.
            Dim Confine = "----pwnet" & Guid.NewGuid.ToString("N"), Corpo As New MemoryStream
            ' Scrivi appends the UTF-8 bytes of a string to the request body.
            Dim Scrivi = Sub(T As String) Corpo.Write(System.Text.Encoding.UTF8.GetBytes(T), 0, System.Text.Encoding.UTF8.GetByteCount(T))
            ' Each hidden input with its attributes in name, id, value order becomes a form field
            ' carrying its HTML-decoded value.
            For Each Campo As Match In Regex.Matches(Pagina, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
                Scrivi("--" & Confine & vbCrLf & "Content-Disposition: form-data; name=""" & Campo.Groups(1).Value & """" & vbCrLf & vbCrLf & HttpUtility.HtmlDecode(Campo.Groups(2).Value) & vbCrLf)
            Next
            ' The file part uses the field name "file" and the template's file name. Its raw bytes
            ' follow, then the closing boundary that ends in "--".
            Scrivi("--" & Confine & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""ImportConfigLabels.xlsx""" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
            Corpo.Write(Dati, 0, Dati.Length) : Scrivi(vbCrLf & "--" & Confine & "--" & vbCrLf)
            Using W As New Net.WebClient
                W.Headers(Net.HttpRequestHeader.ContentType) = "multipart/form-data; boundary=" & Confine
                ' The form's action is relative, so it is posted under applications/fileupload/ on
                ' the site.
                W.UploadData(Base & "applications/fileupload/" & HttpUtility.HtmlDecode(Modulo.Groups(1).Value), Corpo.ToArray)
            End Using
            ' OriginalUploadedFile is a script variable and not an input, so Invio leaves its
            ' concatenation in place. The test then replaces it by hand with the original path.
            Dim Caricato = Invio(Html, "'+ encodeURIComponent(OriginalUploadedFile)+'").Replace("'+ encodeURIComponent(OriginalUploadedFile)+'", HttpUtility.UrlEncode("C:\dati\ImportConfigLabels.xlsx"))
            Html = HttpUtility.HtmlDecode(Schermo(New GestioneEtichette.OperazioniEtichette, Caricato, L))
            ' The confirm call gets the same substitution, and it runs with the site's TempPath
            ' login.
            Schermo(New GestioneEtichette.OperazioniEtichette, Invio(Html, "&confermato=true").Replace("'+ encodeURIComponent(OriginalUploadedFile)+'", HttpUtility.UrlEncode("C:\dati\ImportConfigLabels.xlsx")), L)
            Dim Doc = CInt(Sql("SELECT COALESCE(MAX(CODICE),0) FROM dt_arch WHERE TIPO='IMCE' AND PERCORSO='ImportConfigLabels.xlsx'"))
            Assert.True(Doc > 0, Log())
            ' The archived document must equal the uploaded bytes exactly.
            Assert.Equal(Dati, CType(Sql("SELECT DOCUMENTO FROM archiviodocumenti WHERE CHIAVE=?", Doc), Byte()))
        Finally
            Sql("DELETE FROM pw_jobmonitor WHERE CODICEJOB='ImportConfigLabel'")
            Sql("DELETE FROM archiviodocumenti WHERE CHIAVE IN (SELECT CODICE FROM dt_arch WHERE TIPO='IMCE')") : Sql("DELETE FROM dt_arch WHERE TIPO='IMCE'")
        End Try
    End Sub
End Class
