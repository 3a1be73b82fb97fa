' These routines build parts of a user control for proforma invoices: an upload window for a
' signed document, actions that regenerate, preview, archive or email the invoice PDF, and a
' window that lists the invoice's due dates. Each window is built from ASP.NET Table controls.
' Buttons and close handlers carry JavaScript that calls AjaxExecute with a query string built
' from Request values and GeneraUrl, and posts the result into a container named by the request.
' The due-date window loads the invoice header and its due dates over one ODBC connection and adds
' up the amounts. It then hands header and total to the table builders, which compare the total
' with Totale + TotaleImposte - TotaleImpSplit. Every routine catches its own exceptions and logs
' them with Utility.LogRecord, so a failure leaves the output partly built instead of reaching the
' caller.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

    ''' <summary>
    ''' Escapes quotes, backslashes and control characters with HttpUtility.JavaScriptStringEncode.
    ''' No surrounding quotes are added, so callers place the result inside the single quotes
    ''' already written in their script strings.
    ''' </summary>
    Private Function EncodeJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore)
    End Function

#End Region

#Region "Archivia Documento Firmato"
    ''' <summary>
    ''' Renders the upload window in one of two states, chosen by Request("originaluploadedfile").
    ''' Before any upload it shows only the upload control. After an upload it also shows a warning
    ''' row when the file name needs it, and a confirm button that posts the uploaded file with
    ''' confirmato=true.
    ''' </summary>
    Private Sub GeneraWindowArchiviaDocFirmato_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            ' The header table goes into Window first, so it renders above the upload table added
            ' at the end.
            GeneraWindowArchiviaDocFirmato_Tabella_Intestazione(Window)
            'Costruzione Url
            Dim Url As String = "app=" & Request("app")
            ' The base query string repeats the current app, page and azione, so both the upload
            ' post and the confirm post come back to this same action.
            Url += "&page=" & Request("page")
            Url += "&azione=" & Request("azione")
            GeneraUrl(Url, False, True, True)
            'Costruzione Tabella
            Dim Tabella As New Table
            Tabella.CssClass = "SmallPadTable"
            Tabella.Width = Unit.Percentage(100)
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "PadCell"

            'Inserisco la tabella con il caricamento del file
            Dim TabellaDatiPersonali As New Table
            TabellaDatiPersonali.CssClass = "WhiteTable"
            Dim RigaPersonale As New TableRow
            Dim CellaPersonale As New TableCell


            'Carica File
            RigaPersonale = New TableRow
            CellaPersonale = New TableCell
            CellaPersonale.ColumnSpan = 2
            Dim ControlloCaratteriFileName As Boolean = False
            ' The value comes from the client variable OriginalUploadedFile through
            ' encodeURIComponent. When that variable is unset or null, it arrives as the literal
            ' text "undefined" or "null", so both count as no upload.
            If Request("originaluploadedfile") <> "" AndAlso Request("originaluploadedfile") <> "undefined" AndAlso Request("originaluploadedfile") <> "null" Then
                ' This takes the file name without its folder or extension, from the last "\" to
                ' the last ".". For example, "C:\doc\fattura.pdf" gives Substring(7, 14 - 7) =
                ' "fattura". With no "." after the last "\", the name runs to the end.
                Dim NomeOriginale As String = Request("originaluploadedfile").ToString
                Dim InizioNome As Integer = NomeOriginale.LastIndexOf("\") + 1
                Dim FineNome As Integer = NomeOriginale.LastIndexOf(".")
                If FineNome < InizioNome Then FineNome = NomeOriginale.Length
                Dim StringaFileName As String = NomeOriginale.Substring(InizioNome, FineNome - InizioNome)
                ' The timestamp is joined by a GUID in "N" format, which is 32 hex digits with no
                ' hyphens, so two uploads made in the same second still get different temporary
                ' names.
                Dim TempFileNoPath As String = "FileTemporaneo_" & Date.Now.ToString("yyyMMddhhmmss") & "_" & Guid.NewGuid().ToString("N") & ".tmp"
                ' Only the bare name is given to the FileUpload control. The full path, with the
                ' folder from CreatePath in front, travels encrypted in the URL instead.
                Dim TempFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.AbsoluteWebPath, "GENERIC") & TempFileNoPath
                Dim Upload As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, TempFileNoPath)
                Upload.Width = 300

                ' Every value here is embedded in a single-quoted JavaScript literal: Url as it is,
                ' where its GeneraUrl fragments run, the values added here encoded.
                Dim UrlAllegati As String = Url
                ' CryptData hides the path. EncodeJs then makes the encrypted text fit inside the
                ' single-quoted AjaxExecute argument. On the next request this value comes back as
                ' Request("tempfile").
                UrlAllegati &= "&tempfile=" & EncodeJs(Utility.CryptData(TempFile))
                ' The '+ ... +' closes the JavaScript literal, appends the encoded client variable
                ' and reopens the literal. The file name is therefore filled in by the browser
                ' when the upload finishes, not by the server.
                UrlAllegati &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                ' The key lists of the upload window and its toolbar are disabled before the post.
                ' The response goes to container2 with window id windowuploaddocumento.
                Upload.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & UrlAllegati & "','" & EncodeJs(Request("container2")) & "','POST','windowuploaddocumento')"
                CellaPersonale.Controls.Add(Upload)

                ' The warning is flagged when ValidateString with the Titolo match type changes
                ' the name, or when ControlloCaratteriAllegati rejects it. The check only runs
                ' after an upload, so the first render never shows the warning.
                If StringaFileName <> Utility.ValidateString(StringaFileName, TelnoVan.TelnoVan.MatchType.Titolo) OrElse Not Utility.ControlloCaratteriAllegati(StringaFileName) Then
                    ControlloCaratteriFileName = True
                End If
            Else
                ' Same upload control as above, with a fresh temporary name, but without the name
                ' check or the confirm button.
                Dim TempFileNoPath As String = "FileTemporaneo_" & Date.Now.ToString("yyyMMddhhmmss") & "_" & Guid.NewGuid().ToString("N") & ".tmp"
                Dim TempFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.AbsoluteWebPath, "GENERIC") & TempFileNoPath
                Dim Upload As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, TempFileNoPath)
                Upload.Width = 300

                Dim UrlAllegati As String = Url
                UrlAllegati &= "&tempfile=" & EncodeJs(Utility.CryptData(TempFile))
                UrlAllegati &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                Upload.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & UrlAllegati & "','" & EncodeJs(Request("container2")) & "','POST','windowuploaddocumento')"
                CellaPersonale.Controls.Add(Upload)
            End If
            RigaPersonale.Cells.Add(CellaPersonale)
            TabellaDatiPersonali.Rows.Add(RigaPersonale)

            '--------WARNING CARATTERI SPECIALI-------------------
            If ControlloCaratteriFileName Then
                ' The warning row is added under the upload row and only when the flag was set. It
                ' has a blue label cell followed by a red message cell.
                RigaPersonale = New TableRow
                CellaPersonale = New TableCell
                CellaPersonale.CssClass = "BlueCell"
                CellaPersonale.Width = Unit.Percentage(30)
                RigaPersonale.Cells.Add(CellaPersonale)

                CellaPersonale = New TableCell
                CellaPersonale.Width = Unit.Percentage(85)
                CellaPersonale.CssClass = "RedCell"
                ' Missing translations fall back to the key text itself. Every label lookup in
                ' these routines follows this pattern.
                If Language.ContainsKey("attenzionepresenticaratterinonconsentitinelnomefile") Then
                    CellaPersonale.Text = Language("attenzionepresenticaratterinonconsentitinelnomefile")
                Else
                    CellaPersonale.Text = "attenzionepresenticaratterinonconsentitinelnomefile"
                End If
                RigaPersonale.Cells.Add(CellaPersonale)
                TabellaDatiPersonali.Rows.Add(RigaPersonale)
            End If
            '--------FINE WARNING CARATTERI SPECIALI-------------------

            'Bottone Conferma
            If Request("originaluploadedfile") <> "" AndAlso Request("originaluploadedfile") <> "undefined" AndAlso Request("originaluploadedfile") <> "null" Then
                RigaPersonale = New TableRow
                CellaPersonale = New TableCell
                CellaPersonale.ColumnSpan = 2
                CellaPersonale.HorizontalAlign = HorizontalAlign.Right
                Dim Bottone As New HtmlControls.HtmlInputButton
                Bottone.ID = "ButtonConferma"
                Bottone.Attributes.Add("class", "ButtonBlue")
                Url &= "&tempfile=" & EncodeJs(Request("tempfile"))
                Url &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                ' After posting with confirmato=true, the script clears the client globals
                ' OriginalUploadedFile and OriginalUploadedFileType. The typeof tests avoid a
                ' ReferenceError when they were never declared. A later opening of the window then
                ' starts in the pre-upload state.
                Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & Url & "&confermato=true','" & EncodeJs(Request("container2")) & "','POST','windowuploaddocumento');if(typeof OriginalUploadedFile != 'undefined'){if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}")
                If Language.ContainsKey("uploaddocumento") Then
                    Bottone.Value = Language("uploaddocumento")
                Else
                    Bottone.Value = "uploaddocumento"
                End If
                CellaPersonale.Controls.Add(Bottone)
                RigaPersonale.Cells.Add(CellaPersonale)
                TabellaDatiPersonali.Rows.Add(RigaPersonale)
            End If

            ' The inner WhiteTable sits in a PadCell of the full-width SmallPadTable, which
            ' becomes the last control in Window.
            Cella.Controls.Add(TabellaDatiPersonali)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            ' Controls already added to Window before the exception remain in the output.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header of the upload window: a 60-pixel icon cell and a title cell that spans two
    ''' columns.
    ''' </summary>
    Private Sub GeneraWindowArchiviaDocFirmato_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            'Prima riga con iconcina + titolo
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)

            Dim IconDiv As New HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv Allegato")
            Cella.Controls.Add(IconDiv)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 2
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("intestazioneuploaddocumento") Then
                Cella.Text = Language("intestazioneuploaddocumento")
            Else
                Cella.Text = "intestazioneuploaddocumento"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Clears the printed flag of the invoice, then emits a script that requests page 10 with
    ''' azione=anteprimapdf. If the flag update fails, the exception is logged and no script is
    ''' emitted.
    ''' </summary>
    Private Sub RigeneraPDF_FatturaProforma()
        Try
            ' CInt throws on a blank or non-numeric chiavefattura, and that case ends in the same
            ' Catch.
            If Not (FunzioniFattureProforma.SettaFlagStampatoTestataFatturaProforma(CInt(Trim(Request("chiavefattura"))), False)) Then Throw New Exception("er_SettaFlagStampatoTestataFatturaProforma_" & Trim(Request("chiavefattura")))

            Dim Url As String = "app=" & Request("app")
            Url &= "&page=10"
            Url &= "&azione=anteprimapdf"
            GeneraUrl(Url, True, True, True)

            Dim ScriptReload As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The script reaches the browser as a SCRIPT element inside this control's output and
            ' posts into container2.
            ScriptReload.InnerHtml = "AjaxExecute('" & Url & "','" & EncodeJs(Request("container2")) & "','POST');"
            Me.Controls.Add(ScriptReload)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' GeneraPdfFattura returns the PDF file reference. A blank result opens nothing. The reference
    ''' is passed to fileviewer.aspx as returned, which is the encrypted form, as the DecryptData
    ''' call in the archive routines shows.
    ''' </summary>
    Private Sub AnteprimaPdfFattura()
        Try
            Dim FilePdf As String = GeneraPdfFattura()
            If Trim(FilePdf) <> "" Then
                Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePdf & "&mime=pdf');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub ArchiviaPdfFattura()
        Try
            Dim FilePdf As String = GeneraPdfFattura()
            If Trim(FilePdf) <> "" Then
                ' The third argument is False here and True in ArchiviaPdfInviaMailFattura, the
                ' only difference between the two routines. A key of zero or less is treated as
                ' failure and skips both the viewer and the redirect.
                Dim Chiave As Integer = FunzioniFattureProforma.ArchiviaDocFatturaProforma(Request("chiavefattura"), Utility.DecryptData(FilePdf), False, False)
                If Chiave <= 0 Then Throw New Exception("er_ArchiviaDocFatturaProforma")

                Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePdf & "&mime=pdf');"
                Me.Controls.Add(Script)
            End If

            ' The redirect to the invoice card also runs when no PDF was produced. It is skipped
            ' only when archiving throws.
            VaiSchedaFatturaProforma("", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ArchiviaPdfFattura, but it passes True as the third argument of
    ''' ArchiviaDocFatturaProforma.
    ''' </summary>
    Private Sub ArchiviaPdfInviaMailFattura()
        Try
            Dim FilePdf As String = GeneraPdfFattura()
            If Trim(FilePdf) <> "" Then
                Dim Chiave As Integer = FunzioniFattureProforma.ArchiviaDocFatturaProforma(Request("chiavefattura"), Utility.DecryptData(FilePdf), True, False)
                If Chiave <= 0 Then Throw New Exception("er_ArchiviaDocFatturaProforma")

                Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePdf & "&mime=pdf');"
                Me.Controls.Add(Script)
            End If

            VaiSchedaFatturaProforma("", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Inside one transaction, this reads the invoice header. If the invoice is printed, it fetches
    ''' its archived document of type FATTURAPROFORMA and inserts it into the transit area, then
    ''' commits and reports ok_inviamail. An unprinted invoice changes nothing and still reports
    ''' ok_inviamail.
    ''' </summary>
    Private Sub InviaMailFattura()

        Dim DBData As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Transazione = DBData.BeginTransaction

            Dim TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, Transazione, Request("chiavefattura"))
            ' A header key of zero or less means the invoice was not found, and the transaction is
            ' rolled back in Catch.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_TestataFatturaProforma")

            'Se la fattura è stampata, ci prendiamo il documento e inseriamolo in area di transito
            If TestataFattura.Stampato Then
                Dim FunzioniDoc As New PWKernel.FunzioniDocumentale(Login)
                Dim FunzioniInvio As New PWKernel.FunzioniInvioDocumenti(Login)

                Dim DatiDoc As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDoc.PrelevaDocumentoDaChiaveDoc(DBData, Transazione, TestataFattura.Chiave, "FATTURAPROFORMA")
                ' The document is looked up by the header key and the fixed type, and a code of
                ' zero or less counts as not found.
                If DatiDoc.Codice <= 0 Then Throw New Exception("er_PrelevaDocumentoDaChiaveDoc")

                Dim RisultatoInserimento As Boolean = FunzioniInvio.InserisciInDocumentiInAreaDiTransito(DBData, Transazione, DatiDoc.Codice)
                If RisultatoInserimento = False Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            End If

            Transazione.Commit()
            ' Clearing the reference right after Commit keeps the Catch from rolling back work
            ' that is already committed.
            Transazione = Nothing
            DBData.Close()

            VaiSchedaFatturaProforma("ok_inviamail", "")
        Catch ex As Exception
            ' Transazione is Nothing when Open or BeginTransaction fails, or once the commit has
            ' succeeded. In that case only the redirect and the log run. A rollback that fails,
            ' as after a commit broken off, is only logged.
            If Transazione IsNot Nothing Then
                Try
                    Transazione.Rollback()
                Catch exRollback As Exception
                    Utility.LogRecord(exRollback, Login.Utente)
                End Try
            End If
            ' The error redirect runs before logging, so the user sees er_inviamail for any
            ' failure in the block.
            VaiSchedaFatturaProforma("er_inviamail", "")
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Runs on every path and closes the connection if Close was not reached in the Try
            ' block.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Sub

#Region "Scadenze"

    ''' <summary>
    ''' Opens the due-date window of the invoice. The window cannot be closed while the due-date
    ''' total differs from Totale + TotaleImposte - TotaleImpSplit. For example, totals of 1000, 220
    ''' and 220 expect 1000: due dates of 600 and 400 make it closable, 600 alone does not. When it
    ''' can be closed, closing reloads page 9 caricatabella into container1.
    ''' </summary>
    Private Sub GeneraWindowScadenzeFat()
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Carico i dati della testata e delle scadenze attuali
            Dim TestataFatture As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, Request("chiavefattura"))
            If TestataFatture.Chiave <= 0 Then Throw New Exception("er_TestataFattura_" & Request("chiavefattura"))

            ' New Decimal is zero, the starting value of the sum.
            Dim TotaleScadenze As Decimal = New Decimal
            Dim ListaScadenze As ArrayList = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, Request("chiavefattura"))
            ' Each ArrayList item is cast to ScadenzaFatturaProforma. An item of another type
            ' throws, and that exception is logged in Catch.
            For Each Item As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma In ListaScadenze
                TotaleScadenze += Item.Importo
            Next

            Dim Window As New WebWindow.WebWindow(Login, "windowscadenzefat", True, Request("container2"))
            If Language.ContainsKey("scadenzefat") Then
                Window.Title = Language("scadenzefat")
            Else
                Window.Title = "scadenzefat"
            End If
            Window.Width = 900
            Window.Height = 450

            ' The connection is still open here because the grid looks up payment-type
            ' descriptions through DBData. The same total is passed along so the header and the
            ' closability test agree.
            GeneraWindowScadenzeFat_Tabella(Window, DBData, TestataFatture, ListaScadenze, TotaleScadenze)

            If TotaleScadenze <> TestataFatture.Totale + TestataFatture.TotaleImposte - TestataFatture.TotaleImpSplit Then
                Window.Chiudibile = False
            Else

                Dim Url As String = "app=" & Request("app")
                Url &= "&page=9"
                Url &= "&azione=caricatabella"
                GeneraUrl(Url, False, False, True)

                'Se chiudo la finestra delle scadenze, ricarico l'eventuale tabella di inserimento
                'dettaglio fatture
                Window.OnCloseWindow = "DeActivateActionKeyList('windowscadenzefat');DeActivateFunctionKeyList('toolwindowscadenzefat');AjaxExecute('" & Url & "','" & EncodeJs(Request("container1")) & "','POST');"
            End If

            ' The window is added before the keyboard manager and the empty containers, and the
            ' output keeps that order.
            Me.Controls.Add(Window)

            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowscadenzefat")
            Me.Controls.Add(KeyboardManager)

            'Control Container delle scadenze
            Dim Div As New HtmlControls.HtmlGenericControl("DIV")
            ' Container4 receives the insert form requested by the toolbar, which targets it as
            ' Me.ClientID & "_Container4".
            Div.ID = "Container4"
            Me.Controls.Add(Div)

            Div = New HtmlControls.HtmlGenericControl("DIV")
            Div.ID = "Container5"
            Me.Controls.Add(Div)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds toolbar, header and grid, in that order. The grid has column widths 20, 55, 20 and 5
    ''' percent, and one row per due date, each with a delete button.
    ''' </summary>
    Private Sub GeneraWindowScadenzeFat_Tabella(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal ListaScadenze As ArrayList, ByVal TotaleScadenze As Decimal)
        Try
            GeneraWindowScadenzeFat_Tabella_ToolBar(Window)
            GeneraWindowScadenzeFat_Tabella_Intestazione(Window, TestataFattura, TotaleScadenze)

            Dim Tabella As New Table
            Tabella.CssClass = "CoolGrid"
            Tabella.CellSpacing = 5
            Tabella.CellPadding = 0
            Tabella.Width = Unit.Percentage(100)

            'Scrivo intestazione
            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"

            Dim CellaHeader As New TableHeaderCell
            CellaHeader.Width = Unit.Percentage(20)
            If Language.ContainsKey("data") Then
                CellaHeader.Text = Language("data")
            Else
                CellaHeader.Text = "data"
            End If
            Riga.Cells.Add(CellaHeader)

            CellaHeader = New TableHeaderCell
            CellaHeader.Width = Unit.Percentage(55)
            If Language.ContainsKey("pagamento") Then
                CellaHeader.Text = Language("pagamento")
            Else
                CellaHeader.Text = "pagamento"
            End If
            Riga.Cells.Add(CellaHeader)

            CellaHeader = New TableHeaderCell
            CellaHeader.Width = Unit.Percentage(20)
            If Language.ContainsKey("valore") Then
                CellaHeader.Text = Language("valore")
            Else
                CellaHeader.Text = "valore"
            End If
            Riga.Cells.Add(CellaHeader)

            CellaHeader = New TableHeaderCell
            CellaHeader.Width = Unit.Percentage(5)
            Riga.Cells.Add(CellaHeader)

            Tabella.Rows.Add(Riga)

            'Scrivo i dati
            Dim Cella As TableCell
            For Each Item As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma In ListaScadenze
                Riga = New TableRow

                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' Due dates are stored as yyyyMMdd text and shown as dd/MM/yyyy. The "/" in that
                ' pattern is the current culture's date separator. A value that fails
                ' Utility.IsDate leaves the cell empty.
                If Utility.IsDate(Item.DataScadenza) Then
                    Cella.Text = Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                ' Shows the payment code followed by its description from the an_modpag_tipo code
                ' table, read through the open connection.
                Cella.Text = Item.Tipopagamento & " - " & Utility.GetCodeValue(DBData, "an_modpag_tipo", Item.Tipopagamento)
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Right
                ' N2 gives two decimals with group separators of the current culture.
                Cella.Text = Item.Importo.ToString("N2")
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Center

                Dim ButtonDelete As New HtmlControls.HtmlInputButton
                ButtonDelete.Attributes.Add("class", "ButtonDelete")
                Dim UrlDelete As String = "app=" & Request("app")
                UrlDelete &= "&page=" & Request("page")
                UrlDelete &= "&azione=eliminascadenzafat"
                ' The due-date key identifies the row to delete. The post goes to container2, the
                ' same container the window was created in.
                UrlDelete &= "&chiavescadenza=" & Item.Chiave
                GeneraUrl(UrlDelete, False, False, True)
                ButtonDelete.Attributes.Add("onclick", "AjaxExecute('" & UrlDelete & "','" & EncodeJs(Request("container2")) & "','POST');")
                Cella.Controls.Add(ButtonDelete)
                Riga.Cells.Add(Cella)

                Tabella.Rows.Add(Riga)
            Next

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a toolbar with one button, which requests the insert action and loads its response into
    ''' Container4.
    ''' </summary>
    Private Sub GeneraWindowScadenzeFat_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolwindowscadenzefat", False)
            Dim Titolo As String = ""

            'Inserisci
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=inserisciscadenzafat"
            GeneraUrl(Url, False, False, True)
            If Language.ContainsKey("inserisciscadenzafat") Then
                Titolo = Language("inserisciscadenzafat")
            Else
                Titolo = "inserisciscadenzafat"
            End If

            ToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST');", "ButtonAdd", Titolo)

            Window.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the window header. An icon cell spans four rows: status, invoice total, due-date
    ''' total and residual. The status cell turns red under the same comparison that makes the
    ''' window not closable.
    ''' </summary>
    Private Sub GeneraWindowScadenzeFat_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal TotaleScadenze As Decimal)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            'Prima riga con iconcina + titolo
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.RowSpan = 4
            Cella.Width = Unit.Pixel(80)

            Dim IconDiv As New HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(IconDiv)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            ' Totale + TotaleImposte - TotaleImpSplit is the amount the due dates must add up to,
            ' the same figure as in GeneraWindowScadenzeFat.
            If TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.TotaleImpSplit <> TotaleScadenze Then
                Cella.CssClass = "RedCell"
                If Language.ContainsKey("at_importoscadenzefat") Then
                    Cella.Text = Language("at_importoscadenzefat")
                Else
                    Cella.Text = "at_importoscadenzefat"
                End If
            Else
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("gestionescadenzefat") Then
                    Cella.Text = Language("gestionescadenzefat")
                Else
                    Cella.Text = "gestionescadenzefat"
                End If
            End If

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("totalefattimpacc") Then
                Cella.Text = Language("totalefattimpacc")
            Else
                Cella.Text = "totalefattimpacc"
            End If
            ' The three parts are shown separately, as total + taxes - split, so the user can
            ' check the expected amount.
            Cella.Text &= " : " & TestataFattura.Totale.ToString("N2") & " + " & TestataFattura.TotaleImposte.ToString("N2") & " - " & TestataFattura.TotaleImpSplit.ToString("N2")
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("totalescadenze") Then
                Cella.Text = Language("totalescadenze")
            Else
                Cella.Text = "totalescadenze"
            End If
            Cella.Text &= " : " & TotaleScadenze.ToString("N2")
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("residuo") Then
                Cella.Text = Language("residuo")
            Else
                Cella.Text = "residuo"
            End If
            ' The residual is the expected amount minus the due-date total. With 1000 expected and
            ' 600 of due dates it shows 400, and it turns negative when the due dates exceed the
            ' expected amount.
            Cella.Text &= " : " & (TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.TotaleImpSplit - TotaleScadenze).ToString("N2")
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
End Class
