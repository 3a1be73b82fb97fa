' Builds the import window for a production-planning spreadsheet. The first request shows only an
' upload control. After an upload, the file name and extension are checked, and a file that passes
' gets a confirm button. Three actions follow that screen: one saves the uploaded temp file and
' starts the import job, one starts the same job to confirm the checked rows, and one empties the
' staging table and reloads the elaboration page. A second region builds a window listing
' lot-change records for one component, with a delete button on each row. The steps pass state to
' each other only through request values: app, page, container2, tempfile, originaluploadedfile
' and chiavecomponente are carried through each AJAX round trip.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniDocumentale
Imports Siberix.ReportWriter
Imports ControlliGrafici

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' The upload method declares a local variable with this same name, so that method creates and
    ''' uses its own instance rather than this field.
    ''' </summary>
    Private FunzioniDocumentale As PWKernel.FunzioniDocumentale

    ''' <summary>
    ''' Appending "" turns a missing request value into an empty string. The result is then escaped
    ''' for JavaScript so it can sit inside the single-quoted JS string literals that the methods
    ''' below build.
    ''' </summary>
    Private Function RequestJs(ByVal Nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Me.Request(Nome) & "")
    End Function

#Region "IMPORTA PIANIFICAZIONE"

    ''' <summary>
    ''' Builds the upload area of the import window. Before a file arrives it holds only the
    ''' upload control. After an upload it also shows the validation result and, for a file
    ''' that passes it, the confirm button.
    ''' </summary>
    Private Sub GeneraWindowImportRowsXLS_Tabella(ByRef Window As WebWindow.WebWindow)
        Try


            ' This base URL repeats the current app, page and action. After GeneraUrl it is the
            ' start of the upload URL and of the confirm URL, so both post back to the same
            ' action.
            Dim cUrl As String = "app=" & Me.RequestJs("app")
            cUrl = cUrl & "&page=" & Me.RequestJs("page")
            cUrl = cUrl & "&azione=" & Me.RequestJs("azione")
            Me.GeneraUrl(cUrl, False, True, False)

            Dim ButtonConferma As HtmlControls.HtmlInputButton = Nothing

            Dim TableUpload As Table = New Table
            TableUpload.CssClass = "PadTable"
            TableUpload.Width = Unit.Percentage(100)

            Dim RowUpload As TableRow = New TableRow
            Dim CellUpload As TableCell = New TableCell
            CellUpload.CssClass = "PadCell"

            Dim TableContainer As Table = New Table
            TableContainer.CssClass = "WhiteTable"
            TableContainer.Width = Unit.Percentage(100)
            TableContainer.CellPadding = 1
            TableContainer.CellSpacing = 5

            Dim Estensione As String = ""

            Dim Row As TableRow = New TableRow
            Dim Cella As TableCell = New TableCell
            Cella.ColumnSpan = 2
            ' Set only when a file has been uploaded and fails the checks. It both adds the error
            ' row and hides the confirm button.
            Dim MostraErrori As Boolean = False

            'SE E' STATO CARICATO IL FILE ORIGINALE RICHIAMA IL CONTROLLO ALTRIMENTI SOLO LA PRIMA VOLTA
            If Me.Request("originaluploadedfile") & "" <> "" AndAlso Me.Request("originaluploadedfile") & "" <> "undefined" AndAlso Me.Request("originaluploadedfile") & "" <> "null" Then
                ' Takes the text between the last "\" and the last ".". For example,
                ' "C:\dati\piano.xlsx" gives "piano" and an extension of ".xlsx". With no
                ' backslash the start is 0. A name with no dot after the last backslash is kept
                ' whole, with an empty extension.
                Dim nomeoriginale As String = (Me.Request("originaluploadedfile") & "").ToString().Substring((Me.Request("originaluploadedfile") & "").LastIndexOf("\") + 1, If((Me.Request("originaluploadedfile") & "").LastIndexOf(".") > (Me.Request("originaluploadedfile") & "").LastIndexOf("\"), (Me.Request("originaluploadedfile") & "").LastIndexOf("."), (Me.Request("originaluploadedfile") & "").Length) - (Me.Request("originaluploadedfile") & "").LastIndexOf("\") - 1)
                ' Estensione stays empty when there is no dot after the last backslash. An empty
                ' extension then fails the ".xlsx" test below, so the extension message is shown.
                If (Me.Request("originaluploadedfile") & "").LastIndexOf(".") > (Me.Request("originaluploadedfile") & "").LastIndexOf("\") Then Estensione = (Me.Request("originaluploadedfile") & "").Substring((Me.Request("originaluploadedfile") & "").LastIndexOf("."), (Me.Request("originaluploadedfile") & "").Length - (Me.Request("originaluploadedfile") & "").LastIndexOf("."))

                ' A new name is built on every render. The GUID keeps two uploads made in the same
                ' second from sharing a temp file.
                Dim TempFileName As String = "temp_" & System.DateTime.Now.ToString("yyyMMddhhmmss") & "_" & System.Guid.NewGuid().ToString("N") & ".tmp"
                Dim cTempFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & TempFileName
                Dim cFileUpload As FileUpload.FileUpload
                cFileUpload = New FileUpload.FileUpload(Me.Login, "UpLoad", ID, TempFileName, False)
                cFileUpload.Width = 300

                Dim urlupload As String = cUrl
                ' The full temp path travels encrypted in the URL. This is how the next request,
                ' and later the upload action through tempfile, learns where the file was written.
                urlupload = urlupload & "&tempfile=" & Me.Utility.CryptData(cTempFile)
                ' The quote closes the JS literal, so the browser concatenates its own
                ' OriginalUploadedFile variable at click time. The server therefore receives the
                ' user's original file name, not the temp name.
                urlupload = urlupload & "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                ' Before posting, the keyboard handlers of the window and its tool window are
                ' switched off. The response is rendered into the container named by container2.
                cFileUpload.OnUpload = "DeActivateActionKeyList('windowimportxls');DeActivateFunctionKeyList('toolwindowimportxls');" & "AjaxExecute('" & urlupload & "','" & Me.RequestJs("container2") & "','POST','windowimportxls')"

                Cella.Controls.Add(cFileUpload)

                'CONTROLLA IL NOME E L'ESTENSIONE DEL FILE
                If nomeoriginale <> Utility.ValidateString(nomeoriginale, TelnoVan.TelnoVan.MatchType.VisibleChar) OrElse Utility.ControlloCaratteriAllegati(nomeoriginale) = False OrElse Estensione.ToLower() <> ".xlsx" Then
                    MostraErrori = True
                End If
            Else

                ' Taken on the first opening, or when the client sent "undefined" or "null". It is
                ' the same upload control as above, with no checks and no error row.
                Dim TempFileName As String = "temp_" & System.DateTime.Now.ToString("yyyMMddhhmmss") & "_" & System.Guid.NewGuid().ToString("N") & ".tmp"
                Dim cTempFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & TempFileName
                Dim cFileUpload As FileUpload.FileUpload
                cFileUpload = New FileUpload.FileUpload(Me.Login, "UpLoad", ID, TempFileName, False)
                cFileUpload.Width = 300

                Dim urlupload As String = cUrl
                urlupload = urlupload & "&tempfile=" & Me.Utility.CryptData(cTempFile)
                urlupload = urlupload & "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                cFileUpload.OnUpload = "DeActivateActionKeyList('windowimportxls');DeActivateFunctionKeyList('toolwindowimportxls');" & "AjaxExecute('" & urlupload & "','" & Me.RequestJs("container2") & "','POST','windowimportxls')"

                Cella.Controls.Add(cFileUpload)
            End If

            'Aggiunge la cella
            Row.Cells.Add(Cella)
            TableContainer.Rows.Add(Row)

            'MANDA LA RIGA CON L'ERRORE
            If MostraErrori Then
                Row = New TableRow
                Cella = New TableCell
                Cella.CssClass = "BlueCell"
                Cella.Width = Unit.Percentage(30)
                Row.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(85)
                Cella.CssClass = "RedCell"
                'CONTROLLA L'ESTENZIONE
                If Estensione.ToLower() <> ".xlsx" Then
                    ' When the language table lacks the key, the key itself is shown as the text.
                    ' Every label in this file follows that same rule.
                    If Language.ContainsKey("at_errestensione") Then Cella.Text = Language("at_errestensione") Else Cella.Text = "at_errestensione"
                Else
                    'MOSTRA UN MESSAGGIO GENERICO SE IL CONTROLLO RESTITUISCE FALSE
                    If Language.ContainsKey("at_caratterispeciali") Then Cella.Text = Language("at_caratterispeciali") Else Cella.Text = "at_caratterispeciali"
                End If
                Row.Cells.Add(Cella)
                TableContainer.Rows.Add(Row)
            End If

            'MANDA IL BOTTONE PER IMPORTARE IL FILE
            Row = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 2
            Cella.HorizontalAlign = HorizontalAlign.Right
            'SE E' CARICATO IL FILE ORIGINALE FA VEDERE IL BOTTONE DI CONFERMA
            If Not MostraErrori AndAlso Me.Request("originaluploadedfile") & "" <> "" AndAlso Me.Request("originaluploadedfile") & "" <> "undefined" AndAlso Me.Request("originaluploadedfile") & "" <> "null" Then
                ButtonConferma = New HtmlControls.HtmlInputButton
                ButtonConferma.ID = "ButtonConferma"
                ButtonConferma.Attributes.Add("class", "ButtonBlue")

                ' Here the already-encrypted tempfile from this request is reused rather than a
                ' new one. The confirmed post therefore points at the file that was just
                ' validated.
                cUrl = cUrl & "&tempfile=" & Me.RequestJs("tempfile")
                cUrl = cUrl & "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                ' After posting with confermato=true, the client variables OriginalUploadedFile
                ' and OriginalUploadedFileType are set to null. A later render then no longer sees
                ' the old upload as present.
                ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowimportxls');DeActivateFunctionKeyList('toolwindowimportxls');AjaxExecute('" & cUrl & "&confermato=true" & "','" & Me.RequestJs("container2") & "','POST','windowimportxls')" + ";if(typeof OriginalUploadedFile != 'undefined'){if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}")

                If Language.ContainsKey("importafile") Then ButtonConferma.Value = Language("importafile") Else ButtonConferma.Value = "importafile"
                Cella.Controls.Add(ButtonConferma)
            End If
            Row.Cells.Add(Cella)
            TableContainer.Rows.Add(Row)

            'MANDA UNA RISORSA DI SPAZIATURA
            Row = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 2
            Cella.Text = "&nbsp"
            Row.Cells.Add(Cella)
            TableContainer.Rows.Add(Row)

            CellUpload.Controls.Add(TableContainer)

            RowUpload.Cells.Add(CellUpload)
            TableUpload.Rows.Add(RowUpload)

            Window.Controls.Add(TableUpload)
        Catch ex As Exception
            ' Errors are only logged. The window keeps whatever rows were added before the
            ' failure, possibly none.
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Requires both originaluploadedfile and tempfile, with neither equal to "null" or
    ''' "undefined". It stores the temp file in the document archive, starts the import job for the
    ''' saved file id, and emits a script that asks for the progress view of that job. Any failure
    ''' is logged and the user is sent to the desktop with er_lanciajob.
    ''' </summary>
    Private Sub RALVONOR_UploadFileProduzione()
        Try
            Dim FunzioniDocumentale As PWKernel.FunzioniDocumentale
            Dim IdFile As Integer

            FunzioniDocumentale = New PWKernel.FunzioniDocumentale(Login)
            If (Me.Request("originaluploadedfile") & "").Trim = "" OrElse (Me.Request("tempfile") & "").Trim = "" Then
                Throw New Exception("impossibile continuare")
            End If
            If (Me.Request("originaluploadedfile") & "").Trim = "null" OrElse (Me.Request("originaluploadedfile") & "").Trim = "undefined" Then
                Throw New Exception("impossibile continuare")
            End If

            Dim TempName As String
            Dim fileestensione As String = Me.Request("originaluploadedfile") & ""
            ' Everything from the last dot is taken, so "C:\dati\piano.xlsx" gives ".xlsx". A name
            ' with no dot makes LastIndexOf return -1, Substring throws, and control goes to the
            ' catch.
            Dim Estensione As String = fileestensione.Substring(fileestensione.LastIndexOf("."), fileestensione.Length - fileestensione.LastIndexOf("."))
            ' Unlike the upload table, the name keeps its extension: "C:\dati\piano.xlsx" gives
            ' "piano.xlsx". With no backslash, the whole string is used.
            Dim NomeFileOriginale As String = fileestensione.ToString().Substring(fileestensione.LastIndexOf("\") + 1)

            ' Reverses the CryptData applied when the upload URL was built, giving back the full
            ' temp path.
            TempName = Utility.DecryptData(Me.Request("tempfile"))

            ' The extension is passed without its dot, as "xlsx", and the file is saved from the
            ' Temp path type. A returned id of 0 is treated as failure.
            IdFile = FunzioniDocumentale.SalvaFile(NomeFileOriginale, TempName, 0, "ImportPianificazione", "IMPP", "", "", "", Login.Utente, 0, Estensione.Replace(".", ""), System.DateTime.Now.ToString("yyyMMdd"), PWKernel.FunzioniDocumentale.TipoPercorso.Temp, 0, "", 0)

            If IdFile = 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            Dim Parametri As String
            Dim ChiaveJob As Integer
            'Lancio il Job
            Parametri = "true" & "-"
            Parametri = Parametri & "false" & "-"
            Parametri = Parametri & IdFile

            ChiaveJob = FunzioniPegasoWeb.LanciaJob(0, "LORVAVEL_ImportPianificazioneProduzione", PWKernel.FunzioniPegasoWeb.jobsType.ImportStandard, Login.Azienda, Login.Utente, System.DateTime.Now, Login.SessionID, Parametri, "", "", "", True, 0D, 0D)
            ' Only a negative key counts as failure, so a key of 0 is accepted and passed on.
            If ChiaveJob < 0 Then
                Throw New Exception("er_LanciaJob")
            End If

            ' The SCRIPT element runs on the client when the AJAX response is inserted. It posts
            ' aggiornaavanzamento with the job key, and operazioneorigine tells the progress view
            ' which step started the job.
            Dim Script As Web.UI.HtmlControls.HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            Script.InnerHtml &= "AjaxExecute('app=" & Me.RequestJs("app")
            Script.InnerHtml &= "&page=" & Me.RequestJs("page")
            Script.InnerHtml &= "&azione=aggiornaavanzamento"
            Script.InnerHtml &= "&lanciato=true"
            Script.InnerHtml &= "&chiavejob=" & ChiaveJob
            Script.InnerHtml &= "&operazioneorigine=importapianificazione"
            Dim Url As String = ""

            Me.GeneraUrl(Url, False, True, False)
            Script.InnerHtml &= Url

            Script.InnerHtml &= "','" & Me.RequestJs("container2") & "','POST',null,false);"

            Controls.Add(Script)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            VaiDesktop("er_lanciajob")
        End Try
    End Sub

    ''' <summary>
    ''' Starts the same job as the upload, with the first two flags swapped and the raw
    ''' listacheckbox value as the third part. It then requests the progress view with
    ''' operazioneorigine=confermapianificazione. If listacheckbox is absent, the parameters end as
    ''' "false-true-".
    ''' </summary>
    Private Sub RALVONOR_ConfermaPianificazioneProduzione()
        Try
            Dim Parametri As String
            Dim ChiaveJob As Integer

            Parametri = "false" & "-"
            Parametri = Parametri & "true" & "-"
            Parametri = Parametri & Me.Request("listacheckbox")

            ChiaveJob = FunzioniPegasoWeb.LanciaJob(0, "LORVAVEL_ImportPianificazioneProduzione", PWKernel.FunzioniPegasoWeb.jobsType.ImportStandard, Login.Azienda, Login.Utente, System.DateTime.Now, Login.SessionID, Parametri, "", "", "", True, 0D, 0D)

            If ChiaveJob < 0 Then
                Throw New Exception("er_LanciaJob")
            End If

            Dim Script As Web.UI.HtmlControls.HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            Script.InnerHtml &= "AjaxExecute('app=" & Me.RequestJs("app")
            Script.InnerHtml &= "&page=" & Me.RequestJs("page")
            Script.InnerHtml &= "&azione=aggiornaavanzamento"
            Script.InnerHtml &= "&lanciato=true"
            Script.InnerHtml &= "&chiavejob=" & ChiaveJob
            Script.InnerHtml &= "&operazioneorigine=confermapianificazione"
            Dim Url As String = ""
            Me.GeneraUrl(Url, False, True, False)
            Script.InnerHtml &= Url

            Script.InnerHtml &= "','" & Me.RequestJs("container2") & "','POST',null,false);"

            Controls.Add(Script)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            VaiDesktop("er_lanciajob")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes rows from ralvonor_importprogrammazione_temp, passing Nothing as the condition
    ''' argument. It then posts azione=elaborapianificazioneproduzione into container2.
    ''' </summary>
    Private Sub RALVONOR_ResetPianificazioneProduzione()
        Try
            Me.Utility.DeleteRecord(Me.Login.DBAziendaString, "ralvonor_importprogrammazione_temp", Nothing, True)

            Dim Script As Web.UI.HtmlControls.HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            Dim cUrl = "app=" & Me.RequestJs("app")
            cUrl = cUrl & "&page=" & Me.RequestJs("page")
            cUrl = cUrl & "&azione=elaborapianificazioneproduzione"
            Me.GeneraUrl(cUrl, False, True, False)
            Script.InnerHtml = "AjaxExecute('" & cUrl & "','" & Me.RequestJs("container2") & "','POST');"

            Controls.Add(Script)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            VaiDesktop("er_lanciajob")
        End Try
    End Sub

#End Region

#Region "CAMBIO LOTTO MATERIE PRIME GALDANEX"
    ''' <summary>
    ''' Builds the 800 by 400 lot-change window and fills it through the _Tabella method, passing
    ''' Errore on to the footer. It also registers keyboard managers whose ids match the ones
    ''' deactivated on close and by the delete buttons. The Enter key is bound to ClientID &amp;
    ''' "_ButtonConferma".
    ''' </summary>
    Private Sub GeneraWindowCambioLottoComponentiGALDANEX(Optional Errore As String = "")
        Try
            Dim Window As WebWindow.WebWindow
            Window = New WebWindow.WebWindow(Login, "windowcambiolottocomponentihtp", True, Request("container2"))
            If Me.Language.ContainsKey("cambiolottocomponentihtp") Then Window.Title = Me.Language("cambiolottocomponentihtp") Else Window.Title = "cambiolottocomponentihtp"
            Window.Width = 800
            Window.Height = 400

            Me.GeneraWindowCambioLottoComponentiGALDANEX_Tabella(Window, Errore)

            Window.OnCloseWindow &= "DeActivateActionKeyList('windowcambiolottocomponentihtp');DeActivateFunctionKeyList('toolwindowcambiolottocomponentihtp');"

            Me.Controls.Add(Window)

            Dim KeyList As KeyboardManager.KeyboardButtonsListAction
            KeyList.EnterKey = ClientID & "_ButtonConferma"
            Dim UCKeyboardManager As KeyboardManager
            UCKeyboardManager = New KeyboardManager(Login, KeyList, "windowcambiolottocomponentihtp")
            Me.Controls.Add(UCKeyboardManager)

            Dim Keylistfunction As New KeyboardManager.KeyboardButtonsListFunction
            Dim UCToolWindowKeyboardManager As KeyboardManager
            UCToolWindowKeyboardManager = New KeyboardManager(Login, Keylistfunction, "toolwindowcambiolottocomponentihtp")
            Me.Controls.Add(UCToolWindowKeyboardManager)

            ' Two empty DIVs, Container4 and Container5, are added to the control after the
            ' window.
            Dim Container4 As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' One ODBC connection is opened here and shared by the body and footer builders. The Finally
    ''' block closes it even when a builder throws.
    ''' </summary>
    Private Sub GeneraWindowCambioLottoComponentiGALDANEX_Tabella(ByRef Window As WebWindow.WebWindow, Errore As String)
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Me.Login.DBAziendaString
            Call Connessione.Open()

            Me.GeneraWindowCambioLottoComponentiGALDANEX_Tabella_Intestazione(Window)

            Dim BodyScrollTable As ControlliGrafici.ScrollTable = New ControlliGrafici.ScrollTable(Me.Login, Me.ClientID, "scrollcambiolottocomponentihtp", 230, True, 800, True, True)
            Window.Controls.Add(BodyScrollTable)

            BodyScrollTable.Header = Me.GeneraWindowCambioLottoComponentiGALDANEX_Tabella_Header()
            BodyScrollTable.Body = Me.GeneraWindowCambioLottoComponentiGALDANEX_Tabella_Body(Connessione)
            BodyScrollTable.Footer = Me.GeneraWindowCambioLottoComponentiGALDANEX_Tabella_Footer(Connessione, Errore)

            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Adds a description row above the grid: an icon cell styled by Login.Icona and a text cell
    ''' taken from the language table.
    ''' </summary>
    Private Sub GeneraWindowCambioLottoComponentiGALDANEX_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Cella As TableCell

            Tabella = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Riga = New TableRow()
            Cella = New TableCell()
            Cella.Width = Unit.Pixel(100)
            Cella.RowSpan = 4

            Dim IconDiv As HtmlGenericControl = New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(IconDiv)
            Riga.Cells.Add(Cella)

            Cella = New TableCell()
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionecambiolottocomponentihtp") Then
                Cella.Text = Language.Item("spiegazionecambiolottocomponentihtp")
            Else
                Cella.Text = "spiegazionecambiolottocomponentihtp"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Six header columns with widths of 260, 100, 140, 140, 140 and 20 pixels. The body uses the
    ''' same widths cell by cell, so a column added here must be added there too, or the two will
    ''' not line up. On error it returns Nothing.
    ''' </summary>
    Private Function GeneraWindowCambioLottoComponentiGALDANEX_Tabella_Header() As Table
        Try
            Dim Table As System.Web.UI.WebControls.Table
            Dim Riga As TableRow
            Dim Cella As TableHeaderCell

            Table = New Table
            Table.CssClass = "CoolGridSmall"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            Riga = New TableRow
            Riga.CssClass = "HeaderRow"

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(260)
            Cella.Text = "Componente"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(100)
            Cella.Text = "Lotto"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(140)
            Cella.Text = "N° stamapata"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(140)
            Cella.Text = "Utente"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(140)
            Cella.Text = "Data ora"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(20)
            Cella.Text = ""
            Riga.Cells.Add(Cella)

            Table.Rows.Add(Riga)

            Return Table
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves the component from chiavecomponente, then loads every lot-change record of that
    ''' component's order. Only records whose Componente equals the component key become rows. A key
    ''' of 0 or less throws, and the error is logged, so the method returns Nothing instead of a
    ''' table.
    ''' </summary>
    Private Function GeneraWindowCambioLottoComponentiGALDANEX_Tabella_Body(ByRef DBData As OdbcConnection) As Table
        Try
            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Cella As TableCell

            Tabella = New Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim DistintaBase As DistintaOrdine
            DistintaBase = Me.FunzioniOrdiniProduzione.RecuperaDistinta(DBData, Me.Request("chiavecomponente"))
            If DistintaBase.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinta")
            End If

            'Recupero le rilevazioni del cambio componente presenti sull'ordine stesso della componente in analisi
            Dim Rilevazioni As ArrayList
            Rilevazioni = Me.FunzioniOrdiniProduzione.RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine(DBData, DistintaBase.ChiaveOrdine)

            For Each RilevazioneCambioLottoComponenteGALDANEX As RilevazioneCambioLottoComponenteGALDANEX In Rilevazioni
                If RilevazioneCambioLottoComponenteGALDANEX.Componente = DistintaBase.Chiave Then
                    Riga = New TableRow
                    Cella = New TableCell
                    Cella.Width = Unit.Pixel(260)
                    Cella.Text = String.Concat(DistintaBase.CodiceProdotto, " - ", DistintaBase.DescrizioneProdotto)
                    Riga.Cells.Add(Cella)

                    Cella = New TableCell
                    Cella.Width = Unit.Pixel(100)
                    Cella.Text = RilevazioneCambioLottoComponenteGALDANEX.NumeroLottoInterno

                    Riga.Cells.Add(Cella)
                    Cella = New TableCell
                    Cella.Width = Unit.Pixel(140)
                    Cella.HorizontalAlign = HorizontalAlign.Right
                    Cella.Text = RilevazioneCambioLottoComponenteGALDANEX.NumeroStampata
                    Riga.Cells.Add(Cella)

                    Cella = New TableCell
                    Cella.Width = Unit.Pixel(140)
                    Cella.HorizontalAlign = HorizontalAlign.Center
                    ' A blank user skips the lookup and leaves the cell empty. Otherwise the
                    ' an_enti row whose CODICE matches supplies its RAGIONE as the text.
                    If (RilevazioneCambioLottoComponenteGALDANEX.Utente & "").Trim <> "" Then
                        Cella.Text = Me.Utility.GetCodeValue(DBData, "an_enti", RilevazioneCambioLottoComponenteGALDANEX.Utente, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                    End If
                    Riga.Cells.Add(Cella)

                    Cella = New TableCell
                    Cella.Width = Unit.Pixel(140)
                    Cella.HorizontalAlign = HorizontalAlign.Center
                    ' Uses a 24-hour clock with a dot between hour and minute, so 2:07 pm shows as
                    ' "14.07".
                    Cella.Text = RilevazioneCambioLottoComponenteGALDANEX.DataOra.ToString("dd/MM/yyyy HH.mm")
                    Riga.Cells.Add(Cella)

                    Cella = New TableCell
                    Cella.Width = Unit.Pixel(20)
                    Cella.HorizontalAlign = HorizontalAlign.Center

                    Dim ButtonDelete As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
                    ButtonDelete.Attributes.Add("class", "ButtonDelete")

                    Dim cUrl As String = "app=" & Me.RequestJs("app")
                    cUrl = cUrl & "&page=" & Me.RequestJs("page")
                    cUrl = cUrl & "&azione=eliminarilevazionecambiolottocomponentihtp"
                    ' The delete URL carries the record key and passes chiavecomponente through,
                    ' so the redrawn window shows the same component.
                    cUrl = cUrl & "&chiaverilevazione=" & RilevazioneCambioLottoComponenteGALDANEX.Chiave
                    cUrl = cUrl & "&chiavecomponente=" & Me.RequestJs("chiavecomponente")
                    Me.GeneraUrl(cUrl, True, True, False)

                    ButtonDelete.Attributes.Add("onclick", String.Concat("DeActivateActionKeyList('windowcambiolottocomponentihtp');DeActivateFunctionKeyList('toolwindowcambiolottocomponentihtp');AjaxExecute('", cUrl, "','", Me.RequestJs("container2"), "','POST','windowcambiolottocomponentihtp');"))

                    Cella.Controls.Add(ButtonDelete)
                    Riga.Cells.Add(Cella)
                    Tabella.Rows.Add(Riga)
                End If
            Next

            Return Tabella
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
