' Builds and handles the sales-invoice print, preview and archive steps of this user control: an
' options window whose confirm button posts the same action back with the checkbox states and
' confermato=true, a preview step that may apply the virtual stamp and then opens the generated
' PDF, and a two-phase upload window whose first post carries the encrypted temp path and original
' file name and whose confirm step archives the file. Archived documents are reopened by resolving
' their storage type to a local file and passing it to fileviewer.aspx. All methods read the
' request, Login, Language and ListaParametri of the control. Each method catches every exception
' and logs it with Utility.LogRecord instead of rethrowing it.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports System.IO
Imports PWKernel.FunzioniFattureVendita
Imports System.Data.OleDb
Imports Siberix.ReportWriter
Imports PWKernel.FunzioniSpedizione
Imports PWKernel.FunzioniDdT
Imports System.Web.UI
Imports PWKernel.FunzioniOrdiniAcquisto

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Chiusura Mese"
    ''' <summary>
    ''' Builds the body of the print-options window: an optional packing-print checkbox, an optional
    ''' letterhead checkbox and a confirm button. The click script looks the checkboxes up as this
    ''' control's ClientID, an underscore and the IDs set here, so renaming either side breaks the
    ''' lookup. An exception at any point is logged and the window gets no body table.
    ''' </summary>
    Private Sub GeneraWindowOpzioniStampaFattura_Tabella(ByRef Window As WebWindow.WebWindow, ByVal ObjCausaleVen As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try
            GeneraWindowOpzioniStampaFattura_Tabella_Intestazione(Window)

            Dim Table As New Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)

            Dim TableRow As TableRow
            Dim TableCell As TableCell

            TableRow = New TableRow

            TableCell = New TableCell
            TableCell.CssClass = "PadCell"

            Dim TableSubCommessa As New Table
            TableSubCommessa.CssClass = "WhiteTable"
            TableSubCommessa.Width = Unit.Percentage(100)
            TableSubCommessa.CellPadding = 1
            TableSubCommessa.CellSpacing = 0

            'space
            Dim TableSubCommessaRow As New TableRow
            Dim TableSubCommessaCell As New TableCell
            ' The spacer spans both columns so the label/checkbox rows below keep their 50/50
            ' split.
            TableSubCommessaCell.ColumnSpan = 2
            TableSubCommessaCell.Text = "&nbsp;"
            TableSubCommessaRow.Cells.Add(TableSubCommessaCell)
            TableSubCommessa.Rows.Add(TableSubCommessaRow)

            ' A missing value (Nothing) becomes "", and the comparison with "GALDANEX" is
            ' case-sensitive after trimming.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "GALDANEX" Then
                'stampaimballi
                TableSubCommessaRow = New TableRow
                TableSubCommessaCell = New TableCell
                TableSubCommessaCell.Width = Unit.Percentage(50)
                If Language.ContainsKey("stampaimballi") Then
                    TableSubCommessaCell.Text = Language("stampaimballi")
                Else
                    TableSubCommessaCell.Text = "stampaimballi"
                End If
                TableSubCommessaRow.Cells.Add(TableSubCommessaCell)

                TableSubCommessaCell = New TableCell
                TableSubCommessaCell.Width = Unit.Percentage(50)

                Dim CheckStampaImballi As New HtmlInputCheckBox
                CheckStampaImballi.ID = "CheckStampaImballi"
                ' Both checkboxes start checked, so confirming without touching them sends true.
                CheckStampaImballi.Checked = True
                TableSubCommessaCell.Controls.Add(CheckStampaImballi)
                TableSubCommessaRow.Cells.Add(TableSubCommessaCell)

                TableSubCommessa.Rows.Add(TableSubCommessaRow)
            End If

            ' Boolean.Parse accepts only "True" or "False" (any case, surrounding whitespace
            ' ignored); any other value throws, and the catch below then leaves the window without
            ' its body.
            If ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA")) Then
                'stampa su carta intestata
                TableSubCommessaRow = New TableRow
                TableSubCommessaCell = New TableCell
                TableSubCommessaCell.Width = Unit.Percentage(50)
                If Language.ContainsKey("usacartaintestata") Then
                    TableSubCommessaCell.Text = Language("usacartaintestata")
                Else
                    TableSubCommessaCell.Text = "usacartaintestata"
                End If
                TableSubCommessaRow.Cells.Add(TableSubCommessaCell)

                TableSubCommessaCell = New TableCell
                TableSubCommessaCell.Width = Unit.Percentage(50)

                Dim CheckStampaSuCartaIntestata As New HtmlInputCheckBox
                CheckStampaSuCartaIntestata.ID = "CheckStampaSuCartaIntestata"
                CheckStampaSuCartaIntestata.Checked = True
                TableSubCommessaCell.Controls.Add(CheckStampaSuCartaIntestata)
                TableSubCommessaRow.Cells.Add(TableSubCommessaCell)

                TableSubCommessa.Rows.Add(TableSubCommessaRow)
            End If

            'space
            TableSubCommessaRow = New TableRow
            TableSubCommessaCell = New TableCell
            TableSubCommessaCell.ColumnSpan = 2
            TableSubCommessaCell.Text = "&nbsp;"
            TableSubCommessaRow.Cells.Add(TableSubCommessaCell)
            TableSubCommessa.Rows.Add(TableSubCommessaRow)


            TableSubCommessaRow = New TableRow
            'conferma
            TableSubCommessaCell = New TableCell
            TableSubCommessaCell.ColumnSpan = 2
            TableSubCommessaCell.HorizontalAlign = HorizontalAlign.Right
            Dim OrdinaFattureImmediateButtonConferma As New HtmlInputButton
            OrdinaFattureImmediateButtonConferma.ID = "ButtonConferma"
            OrdinaFattureImmediateButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' The query string reposts the same app, page and azione values, each URI-escaped so
            ' that an ampersand in them cannot start a new parameter.
            Dim OrdinaFattureImmediateButtonConfermaClick As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            OrdinaFattureImmediateButtonConfermaClick += "&page=" & Uri.EscapeDataString(Request("page") & "")
            OrdinaFattureImmediateButtonConfermaClick += "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            ' This repeats the condition that added the checkbox above; the two must stay
            ' identical, or the script refers to an element that was never rendered.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim = "GALDANEX" Then
                ' The fragment closes the single-quoted JavaScript literal, appends the checkbox
                ' state read at click time and reopens the literal, so a checked box sends
                ' "&stampaimballi=true".
                OrdinaFattureImmediateButtonConfermaClick += "&stampaimballi='+encodeURIComponent($('" & Me.ClientID & "_CheckStampaImballi').checked)+'"
            End If
            If ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA")) Then
                OrdinaFattureImmediateButtonConfermaClick += "&usacartaintestata='+encodeURIComponent($('" & Me.ClientID & "_CheckStampaSuCartaIntestata').checked)+'"
            End If
            GeneraUrl(OrdinaFattureImmediateButtonConfermaClick, True, False, True)
            ' confermato=true is appended after GeneraUrl, so it is the last parameter of the
            ' posted request.
            OrdinaFattureImmediateButtonConfermaClick += "&confermato=true"
            ' The key lists of the window and of its tool window are switched off before posting.
            ' The target container is JavaScript-escaped because it sits inside a single-quoted
            ' literal.
            OrdinaFattureImmediateButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowopzionistampafattura');DeActivateFunctionKeyList('toolwindowopzionistampafattura');" & _
                                                                "AjaxExecute('" & OrdinaFattureImmediateButtonConfermaClick & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowopzionistampafattura');")
            If Language.ContainsKey("conferma") Then
                OrdinaFattureImmediateButtonConferma.Value = Language("conferma")
            Else
                OrdinaFattureImmediateButtonConferma.Value = "conferma"
            End If
            TableSubCommessaCell.Controls.Add(OrdinaFattureImmediateButtonConferma)
            TableSubCommessaRow.Cells.Add(TableSubCommessaCell)
            TableSubCommessa.Rows.Add(TableSubCommessaRow)

            TableCell.Controls.Add(TableSubCommessa)
            TableRow.Cells.Add(TableCell)
            Table.Rows.Add(TableRow)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header row of the options window: a 60-pixel icon cell and the explanatory text. As
    ''' elsewhere in this control, a missing Language key shows the key itself.
    ''' </summary>
    Private Sub GeneraWindowOpzioniStampaFattura_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3


            Dim TableRow As New TableRow
            Dim TableCell As New TableCell
            TableCell.Width = Unit.Pixel(60)

            Dim DivIcon As New HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("Class", "IconDiv FattureVendita")
            TableCell.Controls.Add(DivIcon)
            TableRow.Cells.Add(TableCell)

            TableCell = New TableCell
            If Language.ContainsKey("spiegazionegenerastampafattura") Then
                TableCell.Text = Language("spiegazionegenerastampafattura")
            Else
                TableCell.Text = "spiegazionegenerastampafattura"
            End If
            TableRow.Cells.Add(TableCell)

            Table.Rows.Add(TableRow)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the printed flag of the invoice (second argument False), then emits a script that
    ''' posts azione=anteprimapdf so the PDF is built again. An empty or non-numeric chiavefattura
    ''' makes CInt throw; the error is logged and no script is emitted.
    ''' </summary>
    Private Sub RigeneraPDF_Fattura()
        Try
            If Not FunzioniFattureVendita.SettaFlagStampatoTestataFatturaVendita(CInt((Request("chiavefattura") & "").Trim), False) Then
                Throw New Exception("er_SettaFlagStampatoTestataFatturaVendita_" & (Request("chiavefattura") & "").Trim)
            End If

            Dim Href As String
            Href = "app=" & Uri.EscapeDataString(Request("app") & "")
            Href = Href & "&page=" & Uri.EscapeDataString(Request("page") & "")
            Href = Href & "&azione=anteprimapdf"

            GeneraUrl(Href, True, False, True)
            Dim Script As New HtmlGenericControl("SCRIPT")
            Script.InnerHtml = "AjaxExecute('" & Href & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the preview action. It reads the print options from the request, applies the virtual
    ''' stamp when the invoice is listed in kfattbollo, generates the PDF and opens it in a new
    ''' window.
    ''' </summary>
    Private Sub AnteprimaPdfFattura()
        Try
            Dim StampaImballi As String = False
            ' A missing or blank value keeps the default. The options script sends "true" or
            ' "false", which Boolean.Parse reads.
            If (Request("stampaimballi") & "").Trim <> "" Then
                StampaImballi = Boolean.Parse(Request("stampaimballi") & "")
            End If

            Dim UsaCartaIntestata As Boolean = False
            ' The request's letterhead value counts only while the company parameter is enabled;
            ' otherwise the flag stays False whatever the client sent.
            If ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso _
                Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA")) Then
                If (Request("usacartaintestata") & "").Trim <> "" Then
                    UsaCartaIntestata = Boolean.Parse(Request("usacartaintestata") & "")
                End If
            End If

            ' kfattbollo is a comma-separated list of invoice keys. Wrapping both sides in commas
            ' makes the test match whole keys only: with "12,125" the search ",25," fails against
            ' ",12,125," and ",12," succeeds. Integer.Parse also turns a key such as "012" into 12
            ' before the search.
            If ("," & (Request("kfattbollo") & "").Trim & ",").Contains("," & Integer.Parse((Request("chiavefattura") & "").Trim) & ",") Then
                If Not FunzioniFattureVendita.ApplicaBolloVirtuale(Request("chiavefattura"), True) Then
                    Throw New Exception("er_ApplicaBolloVirtuale_" & Request("chiavefattura"))
                End If
            End If

            ' GeneraPdfFattura returns the file reference already in the form fileviewer.aspx
            ' expects. ArchiviaPdfFattura passes the same value through Utility.DecryptData, so it
            ' is an encrypted path. A blank result opens nothing.
            Dim File As String = GeneraPdfFattura(Request("chiavefattura"), StampaImballi, ListaParametri, UsaCartaIntestata)
            If (File & "").Trim <> "" Then
                Dim Script As New HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "window.open('fileviewer.aspx?file=" & File & "&mime=pdf');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Confirm step of the upload window. The client sends the JavaScript variable
    ''' OriginalUploadedFile through encodeURIComponent, so an unset variable arrives as the text
    ''' "null" or "undefined" and is rejected. The tempfile value is the encrypted path built when
    ''' the upload control was rendered, decrypted here. A result of 0 or less counts as failure.
    ''' VaiSchedaFattura is reached only after success.
    ''' </summary>
    Private Sub ArchiviaDocFirmato()
        Try
            If (Request("originaluploadedfile") & "").Trim = "null" OrElse (Request("originaluploadedfile") & "").Trim = "undefined" Then
                Throw New Exception("er_inserisciallegato")
            End If
            If Not FunzioniFattureVendita.ArchiviaDocFatturaVendita(Request("chiavefattura"), Utility.DecryptData(Request("tempfile")), False, True, Request("originaluploadedfile")) > 0 Then
                Throw New Exception("er_ArchiviaDocOrdineAcquisto")
            End If
            VaiSchedaFattura("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Doc Archiviato"
    ''' <summary>
    ''' Opens the archived document of an invoice. A header key of 0 or less means the invoice was
    ''' not found, and a document code of 0 or less means no document is stored under type
    ''' "FATTURAVENDITA". The viewer is opened only when the resolved path is non-blank and exists
    ''' on disk. The path is encrypted for the query string, and the stored MIME value is passed
    ''' along.
    ''' </summary>
    Private Sub DocArchiviatoPDF()
        Try
            Dim Test As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Request("chiavefattura"))
            If Test.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
            End If
            Dim Doc As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(Test.Chiave, "FATTURAVENDITA")
            If Doc.Codice <= 0 Then
                Throw New Exception("er_DOC")
            End If
            Dim NomeFile As String = DocArchiviatoPDF_IndirizzoFile(FunzioniDocumentale, Doc)
            If (NomeFile & "").Trim <> "" AndAlso IO.File.Exists(NomeFile) Then
                Dim ScriptFunction As New HtmlGenericControl("SCRIPT")
                ScriptFunction.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(NomeFile) & "&mime=" & Doc.Mime & "')"
                Me.Controls.Add(ScriptFunction)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a stored document into a local file path according to its storage type. File-based
    ''' types are copied into the temp folder under their own name, overwriting any earlier copy.
    ''' Database content is written to a temp file, and archive-folder documents use the path
    ''' returned by the archive call. Nessuno, and any type not listed, give "". On an exception the
    ''' function returns Nothing; the caller's (NomeFile &amp; "") test treats that like "".
    ''' </summary>
    Private Function DocArchiviatoPDF_IndirizzoFile(ByVal FunzioniDocumentale As PWKernel.FunzioniDocumentale, ByVal Doc As PWKernel.FunzioniDocumentale.DocumentProperty) As String
        Try
            Dim Ritorno As String = ""
            Select Case Doc.TipoPercorso
                Case PWKernel.FunzioniDocumentale.TipoPercorso.PercorsoRelativo
                    ' Keeps only the part after the last backslash: "C:\a\b.pdf" gives "b.pdf".
                    ' With no backslash LastIndexOf returns -1, Remove(0, 0) removes nothing and
                    ' the whole name is kept.
                    Dim FileName As String = Doc.File.Remove(0, Doc.File.LastIndexOf("\") + 1)
                    Ritorno = Utility.CreatePath(TypePath.FolderTemp, , , , , ) & FileName
                    File.Copy(Doc.File, Ritorno, True)
                Case PWKernel.FunzioniDocumentale.TipoPercorso.PercorsoRitornato
                    Dim FileName As String = Doc.File.Remove(0, Doc.File.LastIndexOf("\") + 1)
                    Ritorno = Utility.CreatePath(TypePath.FolderTemp, , , , , ) & FileName
                    ' For this type the stored path is relative to Login.RootPath and is joined to
                    ' it with a backslash before copying.
                    File.Copy(Login.RootPath & "\" & Doc.File, Ritorno, True)
                Case PWKernel.FunzioniDocumentale.TipoPercorso.Database
                    Dim FileName As String = Doc.File
                    If (FileName & "").Trim = "" Then
                        ' A document with no stored name gets "Doc." plus its MIME value up to
                        ' the first colon, so a MIME of "pdf" gives "Doc.pdf".
                        FileName = "Doc." & Doc.Mime.Split(":"c)(0)
                    End If
                    Ritorno = Utility.CreatePath(TypePath.FolderTemp, , , , , ) & FileName
                    ' A temp file with this name is replaced by the content read from the database.
                    If IO.File.Exists(Ritorno) Then IO.File.Delete(Ritorno)
                    If Not IO.File.Exists(Ritorno) Then
                        ' RecuperaFileFromDatabase writes the stored content to the temp path. A
                        ' False result is turned into an exception, so the caller receives Nothing
                        ' instead of a path to a missing file.
                        If Not FunzioniDocumentale.RecuperaFileFromDatabase(Doc.Codice, Ritorno) Then
                            Throw New Exception("er_RecuperaFileFromDatabase")
                        End If
                    End If
                Case PWKernel.FunzioniDocumentale.TipoPercorso.DirectoriesPath
                    ' The returned path is used as it is, with no copy into the temp folder.
                    Ritorno = FunzioniDocumentale.RecuperaFileFromPWArchivio(Doc)
                Case PWKernel.FunzioniDocumentale.TipoPercorso.Nessuno
                    Ritorno = ""
            End Select


            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Archivia Doc Firmato Nuova Versione IE11"
    ''' <summary>
    ''' Builds the 600×300 upload window and the two keyboard managers. Their names match the
    ''' DeActivate calls in the window scripts. Closing the window resets the global
    ''' OriginalUploadedFile and OriginalUploadedFileType, so a later upload window does not post a
    ''' stale name. Two empty divs, Container4 and Container5, are appended after the window.
    ''' </summary>
    Private Sub GeneraWindowArchiviaDocFirmato()
        Try
            Dim WindowUploadDocumento As New WebWindow.WebWindow(Login, "windowuploaddocumento", True, Request("container2"))
            If Language.ContainsKey("uploaddocumento") Then
                WindowUploadDocumento.Title = Language("uploaddocumento")
            Else
                WindowUploadDocumento.Title = "uploaddocumento"
            End If
            WindowUploadDocumento.Width = 600
            WindowUploadDocumento.Height = 300
            GeneraWindowArchiviaDocFirmato_Tabella(WindowUploadDocumento)
            WindowUploadDocumento.OnCloseWindow = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');"
            WindowUploadDocumento.OnCloseWindow += "if(typeof OriginalUploadedFile != 'undefined'){ if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}"
            WindowUploadDocumento.OnCloseWindow += "if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}"
            Me.Controls.Add(WindowUploadDocumento)

            Dim KeyManagerKeyboardWindowUploadDocumento As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowuploaddocumento")
            Me.Controls.Add(KeyManagerKeyboardWindowUploadDocumento)

            Dim KeyManagerKeyboardToolWindowUploadDocumento As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowuploaddocumento")
            Me.Controls.Add(KeyManagerKeyboardToolWindowUploadDocumento)

            Dim ContainerDiv As HtmlGenericControl
            ContainerDiv = New HtmlGenericControl("DIV")
            ContainerDiv.ID = "Container4"
            Me.Controls.Add(ContainerDiv)

            ContainerDiv = New HtmlGenericControl("DIV")
            ContainerDiv.ID = "Container5"
            Me.Controls.Add(ContainerDiv)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Renders in two phases. At first no originaluploadedfile is present, and only the upload
    ''' control is shown. After an upload, OnUpload reposts the same action with tempfile and
    ''' originaluploadedfile, and this method runs again, adding the file-name check and the confirm
    ''' button.
    ''' </summary>
    Private Sub GeneraWindowArchiviaDocFirmato_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowArchiviaDocFirmato_Tabella_Intestazione(Window)

            Dim Href As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            Href = Href & "&page=" & Uri.EscapeDataString(Request("page") & "")
            Href = Href & "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            ' GeneraUrl is called here with different flags from the options window (False, True,
            ' True rather than True, False, True).
            GeneraUrl(Href, False, True, True)

            Dim Table As New Table
            Table.CssClass = "SmallPadTable"
            Table.Width = Unit.Percentage(100)

            Dim TableRow As TableRow
            Dim TableCell As TableCell

            TableRow = New TableRow
            TableCell = New TableCell
            TableCell.CssClass = "PadCell"

            Dim TableSubCommessa As New Table
            TableSubCommessa.CssClass = "WhiteTable"

            'UPLOAD ALLEGATO
            Dim TableSubCommessaRow As New TableRow
            Dim TableSubCommessaCell As New TableCell

            'upload file
            TableSubCommessaRow = New TableRow
            TableSubCommessaCell = New TableCell
            TableSubCommessaCell.ColumnSpan = 2

            Dim Attenzione As Boolean = False
            ' A value of "undefined" or "null" is the JavaScript text of an unset client variable
            ' and counts as no upload.
            If Request("originaluploadedfile") & "" <> "" AndAlso Request("originaluploadedfile") & "" <> "undefined" AndAlso Request("originaluploadedfile") & "" <> "null" Then
                ' Takes the file name without its folder and extension. For "C:\docs\fattura.pdf"
                ' the last backslash is at index 7 and the last dot at 15, so Substring(8, 7)
                ' gives "fattura". A name with no dot gives a negative length, Substring throws,
                ' and the catch logs it, leaving the window without its table.
                Dim FileName As String = (Request("originaluploadedfile") & "").ToString.Substring((Request("originaluploadedfile") & "").LastIndexOf("\") + 1, (Request("originaluploadedfile") & "").LastIndexOf(".") - (Request("originaluploadedfile") & "").LastIndexOf("\") - 1)

                ' The GUID in "N" format (32 hex digits, no hyphens) keeps temp names of
                ' concurrent uploads apart. The FileUpload control gets this same name, and
                ' Percorso is the same name inside the temp folder.
                Dim NomeTemp As String = "temp_" & System.DateTime.Now.ToString("yyyMMddhhmmss") & "_" & System.Guid.NewGuid().ToString("N") & ".tmp"
                Dim Percorso As String = Utility.CreatePath(TypePath.FolderTemp, , , , , ) & NomeTemp

                Dim FileUploadArchiviaAllegato As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, NomeTemp, False)
                FileUploadArchiviaAllegato.Width = 300
                Dim FileUploadArchiviaAllegatoonUpload As String = Href
                ' The full temp path travels encrypted in tempfile, and ArchiviaDocFirmato
                ' decrypts it with Utility.DecryptData. The original name is spliced in at upload
                ' time through the same close-and-reopen literal technique as the options window.
                FileUploadArchiviaAllegatoonUpload += "&tempfile=" & Utility.CryptData(Percorso)
                FileUploadArchiviaAllegatoonUpload += "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                FileUploadArchiviaAllegato.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');" & _
                                            "AjaxExecute('" & FileUploadArchiviaAllegatoonUpload & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowuploaddocumento')"

                TableSubCommessaCell.Controls.Add(FileUploadArchiviaAllegato)

                ' The name is flagged when alphanumeric validation would change it or
                ' ControlloCaratteriAllegati rejects it. The flag only adds the red warning row
                ' below; the confirm button is still shown.
                If Not FileName = Utility.ValidateString(FileName, MatchType.AlphaNumeric) OrElse Not Utility.ControlloCaratteriAllegati(FileName) Then
                    Attenzione = True
                End If
            Else
                ' Same upload control as the branch above, without a file name to check.
                Dim NomeTemp As String = "temp_" & System.DateTime.Now.ToString("yyyMMddhhmmss") & "_" & System.Guid.NewGuid().ToString("N") & ".tmp"
                Dim Percorso As String = Utility.CreatePath(TypePath.FolderTemp, , , , , ) & NomeTemp

                Dim FileUploadArchiviaAllegato As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, NomeTemp, False)
                FileUploadArchiviaAllegato.Width = 300
                Dim FileUploadArchiviaAllegatoonUpload As String = Href
                FileUploadArchiviaAllegatoonUpload += "&tempfile=" & Utility.CryptData(Percorso)
                FileUploadArchiviaAllegatoonUpload += "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                FileUploadArchiviaAllegato.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');" & _
                                            "AjaxExecute('" & FileUploadArchiviaAllegatoonUpload & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowuploaddocumento')"

                TableSubCommessaCell.Controls.Add(FileUploadArchiviaAllegato)
            End If


            TableSubCommessaRow.Cells.Add(TableSubCommessaCell)
            TableSubCommessa.Rows.Add(TableSubCommessaRow)

            'LEGENDA
            If Attenzione Then
                TableSubCommessaRow = New TableRow
                TableSubCommessaCell = New TableCell
                TableSubCommessaCell.CssClass = "BlueCell"
                TableSubCommessaCell.Width = Unit.Percentage(30)
                TableSubCommessaRow.Cells.Add(TableSubCommessaCell)
                TableSubCommessaCell = New TableCell
                TableSubCommessaCell.Width = Unit.Percentage(85)
                TableSubCommessaCell.CssClass = "RedCell"
                ' Language is indexed directly here, without the ContainsKey fallback used
                ' elsewhere; a missing key throws and is logged by the catch.
                TableSubCommessaCell.Text = Language("attenzionepresenticaratterinonconsentitinelnomefile")
                TableSubCommessaRow.Cells.Add(TableSubCommessaCell)
                TableSubCommessa.Rows.Add(TableSubCommessaRow)
            End If

            'BOTTONE CONFERMA
            If Request("originaluploadedfile") & "" <> "" AndAlso Request("originaluploadedfile") & "" <> "undefined" AndAlso Request("originaluploadedfile") & "" <> "null" Then
                TableSubCommessaRow = New TableRow
                TableSubCommessaCell = New TableCell
                TableSubCommessaCell.ColumnSpan = 2
                TableSubCommessaCell.HorizontalAlign = HorizontalAlign.Right
                Dim ButtonConferma As New HtmlInputButton
                ButtonConferma.ID = "ButtonConferma"
                ButtonConferma.Attributes.Add("class", "ButtonBlue")
                ' The confirm button carries the tempfile of the current request, the file already
                ' uploaded, not the new Percorso generated for the re-rendered upload control. It
                ' is URI-escaped here because it is already in its encrypted form.
                Href += "&tempfile=" & Uri.EscapeDataString(Request("tempfile") & "")
                Href += "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"

                ' After posting confermato=true, the script clears the globals holding the
                ' uploaded name and type, as closing the window does.
                ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');" & _
                                            "AjaxExecute('" & Href & "&confermato=true" & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowuploaddocumento');" & _
                                              "if(typeof OriginalUploadedFile != 'undefined'){if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}" & _
                                              "if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}")
                If Language.ContainsKey("uploaddocumento") Then
                    ButtonConferma.Value = Language("uploaddocumento")
                Else
                    ButtonConferma.Value = "uploaddocumento"
                End If
                TableSubCommessaCell.Controls.Add(ButtonConferma)
                TableSubCommessaRow.Cells.Add(TableSubCommessaCell)
                TableSubCommessa.Rows.Add(TableSubCommessaRow)
            End If

            TableCell.Controls.Add(TableSubCommessa)
            TableRow.Cells.Add(TableCell)
            Table.Rows.Add(TableRow)
            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header row of the upload window: an icon cell and a blue text cell spanning two columns.
    ''' </summary>
    Private Sub GeneraWindowArchiviaDocFirmato_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0

            Dim TableRow As New TableRow
            Dim TableCell As New TableCell
            TableCell.Width = Unit.Pixel(60)

            Dim DivIcon As New HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("Class", "IconDiv Utenti")
            TableCell.Controls.Add(DivIcon)
            TableRow.Cells.Add(TableCell)

            TableCell = New TableCell
            TableCell.ColumnSpan = 2
            TableCell.CssClass = "BlueCell"
            If Language.ContainsKey("intestazioneuploaddocumento") Then
                TableCell.Text = Language("intestazioneuploaddocumento")
            Else
                TableCell.Text = "intestazioneuploaddocumento"
            End If
            TableRow.Cells.Add(TableCell)

            Table.Rows.Add(TableRow)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region

#Region "GeneraPdfFattura"
    ''' <summary>
    ''' Generates the invoice PDF, archives it on the invoice and optionally opens it. It returns
    ''' the file reference from GeneraPdfFattura, which is blank when generation produced nothing;
    ''' in that case nothing is archived. Any exception returns "". The ListaParametri parameter
    ''' hides the member of the same name, so the letterhead check uses the dictionary passed in.
    ''' </summary>
    Public Function ArchiviaPdfFattura(ByVal ChiaveFattura As Integer, ByVal InviaMail As Boolean, _
                                  ByVal ApriPDF As Boolean, ByVal StampaImballi As Boolean, _
                                  ByVal ListaParametri As Dictionary(Of String, String)) As String
        Try
            ' A local FunzioniFattureVendita built from Login hides the member used by the other
            ' methods of this control.
            Dim FunzioniFattureVendita As New PWKernel.FunzioniFattureVendita(Login)
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

            Dim UsaCartaIntestata As Boolean = False
            If ListaParametri.ContainsKey("ATT_MODALITACARTAINTESTATA") AndAlso Boolean.Parse(ListaParametri("ATT_MODALITACARTAINTESTATA")) Then
                If (Request("usacartaintestata") & "").Trim <> "" Then
                    UsaCartaIntestata = Boolean.Parse(Request("usacartaintestata") & "")
                End If
            End If

            ' Same whole-key comma match as in AnteprimaPdfFattura; ChiaveFattura is already an
            ' Integer, so no parsing is needed.
            If ("," & (Request("kfattbollo") & "").Trim & ",").Contains("," & ChiaveFattura & ",") Then
                If Not FunzioniFattureVendita.ApplicaBolloVirtuale(ChiaveFattura, True) Then
                    Throw New Exception("er_ApplicaBolloVirtuale_" & ChiaveFattura)
                End If
            End If

            Dim File As String = GeneraPdfFattura(ChiaveFattura, StampaImballi, ListaParametri, UsaCartaIntestata)
            If (File & "").Trim <> "" Then
                ' The archive call receives the decrypted path. Its last two arguments are False
                ' and "", while ArchiviaDocFirmato passes True and the uploaded file's original
                ' name.
                Dim Ritorno As Integer = FunzioniFattureVendita.ArchiviaDocFatturaVendita(ChiaveFattura, Utility.DecryptData(File), InviaMail, False, "")
                If Not Ritorno > 0 Then
                    Throw New Exception("er_ArchiviaDocFatturaVendita")
                End If

                ' Opening the viewer and calling VaiSchedaFattura happen only on request;
                ' archiving has already succeeded at this point.
                If ApriPDF Then
                    Dim Script As New HtmlGenericControl("SCRIPT")
                    Script.InnerHtml = "window.open('fileviewer.aspx?file=" & File & "&mime=pdf');"
                    Me.Controls.Add(Script)

                    VaiSchedaFattura("")
                End If
            End If

            Return File
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

End Class
