' Maintains per-user printer substitutions, uploads label-configuration spreadsheets for import,
' and lists imported rows that carry an outcome. The printer-configuration methods read their
' fields from Request and call FunzioniStampe; insert and modify wrap the call in an ODBC
' transaction on the company database. The import flow runs in steps. GeneraWindowImportRowsXLS
' builds the upload window. Each upload posts back to the same action with an encrypted temp path
' and the original file name, so the window is rebuilt and shows either an error or a confirm
' button. UploadFile then stores the file, launches the "ImportConfigLabel" job with the document
' key, and emits a script for the progress action. Failures are logged through Utility.LogRecord,
' and some also add a PWWindow with an error key.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports System.Drawing
Imports System.Data.Odbc

Imports PWKernel
Imports ControlliGrafici
Imports WebWindow
Imports PWReport
Imports PopUpRicerca
Imports FileUpload
Imports Siberix.ReportWriter
Imports OnBarcode.Barcode.Windows

Imports System.Web

Imports System.IO
Imports System.IO.StringWriter

Partial Public Class OperazioniEtichette

    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Passed to every PWWindow error window built in this file.
    ''' </summary>
    Dim ListaFunzioni As Dictionary(Of String, String)


    ''' <summary>
    ''' UploadFile calls LanciaJob on this field, so it must be set before that method runs; if it
    ''' is Nothing, the call throws and the catch shows the er_uploadfile window.
    ''' </summary>
    Dim FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb


#Region "Modifica Stampante"

    ''' <summary>
    ''' Restores the printer configuration identified by the "chiave" request value. A blank key or
    ''' a False result becomes an exception that is only logged, so the user sees no message from
    ''' this method.
    ''' </summary>
    Private Sub RipristinaConfigStamp()
        Try
            ' Concatenating with "" turns a missing request value (Nothing) into "", so Trim
            ' cannot throw; the same idiom is used for every request read in this file.
            If (Request("chiave") & "").Trim = "" Then
                Throw New Exception("er_RipristinaConfigStamp_Chiave_" & (Request("chiave") & "").Trim)
            End If

            If Not FunzioniStampe.RipristinaConfigStamp((Request("chiave") & "").Trim) Then
                Throw New Exception("er_RipristinaConfigStamp")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the configuration for "chiave" with the same checks as the restore. The key is
    ''' appended to the failure message, so the log shows which row could not be deleted.
    ''' </summary>
    Private Sub EliminaConfigStamp()
        Try
            If (Request("chiave") & "").Trim = "" Then
                Throw New Exception("er_EliminaConfigStamp_Chiave_" & (Request("chiave") & "").Trim)
            End If

            If Not FunzioniStampe.EliminaConfigStamp((Request("chiave") & "").Trim) Then
                Throw New Exception("er_EliminaConfigStamp_" & (Request("chiave") & "").Trim)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Emits a SCRIPT element that, once rendered on the client, calls AjaxExecute for page 2 with
    ''' azione=configurastampante and loads the result into the container named by container2.
    ''' </summary>
    Private Sub RicaricaPrincipaleStamp()
        Try
            Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' JavaScriptStringEncode escapes quotes in the request value, because the string ends
            ' up inside the single-quoted literal AjaxExecute('...') and an unescaped quote would
            ' end that literal.
            Dim ActionAjax As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            ActionAjax &= "&page=2"
            ActionAjax &= "&azione=configurastampante"
            GeneraUrl(ActionAjax, True, True, True, False)
            Script.InnerHtml = "AjaxExecute('" & ActionAjax & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the message key of the first empty field, checked in the order utente, stampanteori,
    ''' stampante, or "" when all three are filled. Example: utente "x", stampanteori "" and
    ''' stampante "" gives "at_stampanteori". Only the first missing field is reported.
    ''' </summary>
    Private Function ControllaDatiConfigurazioneStamp() As String
        ControllaDatiConfigurazioneStamp = ""
        Try

            If ((Request("utente") & "").Trim() = "") Then
                Return "at_utente"
            End If

            If ((Request("stampanteori") & "").Trim() = "") Then
                Return "at_stampanteori"
            End If

            If ((Request("stampante") & "").Trim() = "") Then
                Return "at_stampante"
            End If

        Catch ex As Exception
            Return "er_ControllaDatiConfigurazioneStamp"
        End Try
    End Function

    ''' <summary>
    ''' Inserts a configuration from the trimmed utente, stampanteori and stampante request values
    ''' inside one transaction. It commits only when FunzioniStampe reports success. This method
    ''' does not check for empty values; ControllaDatiConfigurazioneStamp tests the same three
    ''' fields.
    ''' </summary>
    Private Sub InserisciConfigurazioneStamp()
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction()

            If Not FunzioniStampe.InserisciConfigurazioneStamp(Connessione, Transazione, (Request("utente") & "").Trim, (Request("stampanteori") & "").Trim(), (Request("stampante") & "").Trim) Then
                Throw New Exception("er_InserisciConfigurazioneStamp")
            End If

            Transazione.Commit()
            Connessione.Close()

        Catch ex As Exception
            ' The user sees the key er_InserisciConfigurazione, while the more specific exception
            ' message goes only to the log.
            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_InserisciConfigurazione", Request))
            Utility.LogRecord(ex, Login.Utente)
            ' Transazione is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
        Finally
            ' On the success path the connection is already closed, so this check stops a second
            ' Close; on every error path it releases the connection.
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Updates the configuration whose integer key comes from "chiave", with the same transaction
    ''' and cleanup pattern as the insert.
    ''' </summary>
    Private Sub ModificaConfigurazioneStamp()
        Dim ConnessioneTempiLavorazione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try

            Dim ChiaveTempiLavorazione As Integer = 0
            ' "12" parses to 12. A blank or non-numeric key such as "abc" throws before any
            ' connection is opened, and the user gets the er_ModificaConfigurazione window.
            If Not Integer.TryParse(((Request("chiave") & "").Trim()), ChiaveTempiLavorazione) Then
                Throw New Exception("er_ChiaveConfigurazione")
            End If

            ConnessioneTempiLavorazione.ConnectionString = Login.DBAziendaString
            ConnessioneTempiLavorazione.Open()
            Transazione = ConnessioneTempiLavorazione.BeginTransaction()

            If Not FunzioniStampe.ModificaConfigurazioneStamp(ConnessioneTempiLavorazione, Transazione, ChiaveTempiLavorazione, (Request("utente") & "").Trim, (Request("stampanteori") & "").Trim(), (Request("stampante") & "").Trim) Then
                Throw New Exception("er_ModificaConfigurazioneStamp")
            End If

            Transazione.Commit()
            ConnessioneTempiLavorazione.Close()

        Catch ex As Exception
            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_ModificaConfigurazione", Request))
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
        Finally
            If ConnessioneTempiLavorazione.State <> ConnectionState.Closed Then
                ConnessioneTempiLavorazione.Close()
            End If
        End Try
    End Sub

#End Region

#Region "ImportConfigurazione"

    ''' <summary>
    ''' Builds the 450x330 import window in container2, fills its body through
    ''' GeneraWindowImportRowsXLS_Tabella, and registers keyboard managers for the window and its
    ''' tool list.
    ''' </summary>
    Private Sub GeneraWindowImportRowsXLS()
        Try

            Dim Window As WebWindow.WebWindow
            Window = New WebWindow.WebWindow(Login, "windowimportxls", True, Request("container2"))
            Window.Title = If(Language.ContainsKey("importconfig"), Language("importconfig"), "importconfig")
            Window.Width = 450
            Window.Height = 330
            GeneraWindowImportRowsXLS_Tabella(Window)
            Window.OnCloseWindow = "DeActivateActionKeyList('windowimportxls');DeActivateFunctionKeyList('toolwindowimportxls');"
            ' The close script clears the client variables that hold the chosen file, so a
            ' reopened window starts with no file. The typeof test avoids a ReferenceError when a
            ' variable was never declared on the page.
            Window.OnCloseWindow += "if(typeof OriginalUploadedFile != 'undefined'){ if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}"
            Window.OnCloseWindow += "if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}"
            Me.Controls.Add(Window)

            Dim KeyboardButtonsList As KeyboardManager.KeyboardButtonsListAction
            KeyboardButtonsList = New KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the confirm button, which the table method renders only after a
            ' valid .xlsx upload.
            KeyboardButtonsList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim Tastiera As KeyboardManager = New KeyboardManager(Login, KeyboardButtonsList, "windowimportxls")
            Me.Controls.Add(Tastiera)

            ' The function-key manager has no function list; the window's close script deactivates
            ' it by the same "toolwindowimportxls" name.
            Dim ToolTastiera As KeyboardManager = New KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowimportxls")
            Me.Controls.Add(ToolTastiera)

            Dim containerdialogscript As New HtmlGenericControl("DIV")
            containerdialogscript.ID = "Container4"
            Me.Controls.Add(containerdialogscript)
            containerdialogscript = New HtmlGenericControl("DIV")
            containerdialogscript.ID = "Container5"
            Me.Controls.Add(containerdialogscript)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the window body in two states. With no uploaded file name in the request, it shows
    ''' only the upload control and the template button. After an upload it validates the name and
    ''' adds either an error row or the confirm button.
    ''' </summary>
    Private Sub GeneraWindowImportRowsXLS_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            ' Action repeats the current app, page and azione, so the upload and the confirm both
            ' post back to the action that renders this window.
            Dim Action As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Action &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Action &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            GeneraUrl(Action, True, True, False, True)

            Dim ButtonTable As HtmlInputButton = Nothing
            Dim Table As Table, Row As TableRow, Cell As TableCell

            Dim list As System.Web.UI.WebControls.ListItem
            Dim InputFiltro As TextBox
            Dim PopUpRicercaFiltro As PopUpRicerca.PopupRicerca

            Dim MainTable As Table, MainRow As TableRow, MainCell As TableCell
            MainTable = New Table
            MainTable.CssClass = "PadTable"
            MainTable.Width = Unit.Percentage(100)
            MainRow = New TableRow
            MainCell = New TableCell
            MainCell.CssClass = "PadCell"
            Table = New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 5

            'Upload
            Row = New TableRow
            Cell = New TableCell
            Dim TipoMattoni As String = ""
            Cell.ColumnSpan = 2
            Dim ErroreNelFile As Boolean = False

            ' The client sends "undefined" before OriginalUploadedFile is set and "null" after the
            ' close script resets it (encodeURIComponent yields those words), so both count as no
            ' file.
            If Not (Request("originaluploadedfile") & "" = "") AndAlso Not (Request("originaluploadedfile") & "" = "undefined") AndAlso Not (Request("originaluploadedfile") & "" = "null") Then
                ' Takes the text between the last backslash and the last dot. Example:
                ' "C:\dati\config.xlsx" gives start 8 and length 14 - 7 - 1 = 6, so "config". A
                ' name with no dot after the last backslash is kept whole, with an empty extension.
                Dim FileName As String = (Request("originaluploadedfile") & "").ToString.Substring((Request("originaluploadedfile") & "").LastIndexOf("\") + 1, If((Request("originaluploadedfile") & "").LastIndexOf(".") > (Request("originaluploadedfile") & "").LastIndexOf("\"), (Request("originaluploadedfile") & "").LastIndexOf("."), (Request("originaluploadedfile") & "").Length) - (Request("originaluploadedfile") & "").LastIndexOf("\") - 1)
                ' The extension keeps its dot. For "C:\dati\config.xlsx" the last dot is at 14 and
                ' the length is 19, so Substring(14, 5) gives ".xlsx". With no dot after the last
                ' backslash, TipoMattoni stays "" and fails the extension check below.
                If (Request("originaluploadedfile") & "").LastIndexOf(".") > (Request("originaluploadedfile") & "").LastIndexOf("\") Then TipoMattoni = (Request("originaluploadedfile") & "").Substring((Request("originaluploadedfile") & "").LastIndexOf(".") _
                                                                                               , (Request("originaluploadedfile") & "").Length - (Request("originaluploadedfile") & "").LastIndexOf("."))
                ' A name built from a second-resolution timestamp plus a 32-digit GUID in "N"
                ' format keeps two uploads in the same second apart. Each render makes a new name,
                ' so a re-upload after an error goes to a new file.
                Dim NomeTemp As String = "temp_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & ".tmp"
                ' The upload control receives only the bare name. The full path is encrypted with
                ' CryptData into the post-upload action, and UploadFile recovers it with
                ' DecryptData.
                Dim TempFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp) & NomeTemp
                Dim VirtualFile As String = NomeTemp

                Dim Carica As FileUpload.FileUpload = New FileUpload.FileUpload(Login, "UpLoad", Me.ID, VirtualFile)
                Carica.Width = 300
                Dim AzioneDopoUpload As String = Action
                AzioneDopoUpload &= "&tempfile=" & Utility.CryptData(TempFile)
                ' The quotes close and reopen the JavaScript literal inside AjaxExecute('...'), so
                ' OriginalUploadedFile is read and URI-encoded on the client when the upload
                ' finishes, not on the server.
                AzioneDopoUpload &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                Carica.OnUpload = "DeActivateActionKeyList('windowimportxls');DeActivateFunctionKeyList('toolwindowimportxls');" &
                                  "AjaxExecute('" & AzioneDopoUpload & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) &
                                  "','POST','windowimportxls')"
                Cell.Controls.Add(Carica)

                'verifico il file
                If FileName <> Utility.ValidateString(FileName, TelnoVan.TelnoVan.MatchType.WordFilename) _
                OrElse Not Utility.ControlloCaratteriAllegati(FileName) _
                OrElse TipoMattoni.ToLower <> ".xlsx" Then
                    ' An error is set if ValidateString changes the name, if
                    ' ControlloCaratteriAllegati rejects it, or if the lower-cased extension is
                    ' not ".xlsx". This means ".XLSX" passes.
                    ErroreNelFile = True
                End If
            Else
                ' First opening: the upload control and its post-upload action are built the same
                ' way as in the branch above, without any validation.
                Dim NomeTemp As String = "temp_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "_" & Guid.NewGuid().ToString("N") & ".tmp"
                Dim TempFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp) & NomeTemp
                Dim VirtualFile As String = NomeTemp

                Dim Carica As FileUpload.FileUpload = New FileUpload.FileUpload(Login, "UpLoad", Me.ID, VirtualFile)
                Carica.Width = 300

                Dim AzioneDopoUpload As String = Action
                AzioneDopoUpload &= "&tempfile=" & Utility.CryptData(TempFile)
                AzioneDopoUpload &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                Carica.OnUpload = "DeActivateActionKeyList('windowimportxls');DeActivateFunctionKeyList('toolwindowimportxls');" &
                                  "AjaxExecute('" & AzioneDopoUpload & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) &
                                  "','POST','windowimportxls')"
                Cell.Controls.Add(Carica)
            End If

            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            'Nel caso di errore mostro il messaggio
            If ErroreNelFile Then
                Row = New TableRow
                Cell = New TableCell
                Cell.CssClass = "BlueCell"
                Cell.Width = Unit.Percentage(30)
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Percentage(85)
                Cell.CssClass = "RedCell"
                ' The extension message takes precedence, so a wrongly named .csv file reports
                ' only the extension error.
                If TipoMattoni.ToLower <> ".xlsx" Then
                    Cell.Text = If(Language.ContainsKey("at_errestensione"), Language("at_errestensione"), "at_errestensione")
                Else
                    Cell.Text = If(Language.ContainsKey("at_caratterispeciali"), Language("at_caratterispeciali"), "at_caratterispeciali")
                End If
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
            End If

            'posso bottone per il template
            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 2
            Cell.HorizontalAlign = HorizontalAlign.Right
            ' The template button is always rendered and posts azione=generatemplateimport into
            ' container2.
            ButtonTable = New HtmlInputButton
            ButtonTable.ID = "ButtonTemplate"
            ButtonTable.Attributes.Add("class", "ButtonGreen")
            Dim Azione As String
            Azione = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Azione &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Azione &= "&azione=generatemplateimport"
            GeneraUrl(Azione, True, True, False, True)
            ButtonTable.Attributes.Add("onclick", "DeActivateActionKeyList('windowimportxls');" &
                                                  "DeActivateFunctionKeyList('toolwindowimportxls');" &
                                                  "AjaxExecute('" & Azione & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowimportxls')")
            ButtonTable.Value = If(Language.ContainsKey("estraitemplate"), Language("estraitemplate"), "estraitemplate")
            Cell.Controls.Add(ButtonTable)

            ' The confirm button needs both a real file name and a passed validation, so an
            ' invalid upload leaves only the upload control and the template button.
            If Not ErroreNelFile AndAlso Not (Request("originaluploadedfile") & "" = "") AndAlso Not (Request("originaluploadedfile") & "" = "undefined") AndAlso Not (Request("originaluploadedfile") & "" = "null") Then
                ButtonTable = New HtmlInputButton
                ButtonTable.ID = "ButtonConferma"
                ButtonTable.Attributes.Add("class", "ButtonBlue")
                ' The tempfile value is the encrypted path received from the upload action, passed
                ' back unchanged. Action already holds app, page and azione from the start of this
                ' method.
                Action &= "&tempfile=" & HttpUtility.JavaScriptStringEncode(Request("tempfile"))
                Action &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                ' The AjaxExecute argument, including encodeURIComponent(OriginalUploadedFile), is
                ' evaluated before the variables are set to null, so the name is sent first and
                ' the window then returns to its empty state.
                ButtonTable.Attributes.Add("onclick", "DeActivateActionKeyList('windowimportxls');DeActivateFunctionKeyList('toolwindowimportxls');" &
                                                      "AjaxExecute('" & Action & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowimportxls');" &
                                                      "if(typeof OriginalUploadedFile != 'undefined'){if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}" &
                                                      "if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}")
                ButtonTable.Value = If(Language.ContainsKey("importafile"), Language("importafile"), "importafile")
                Cell.Controls.Add(ButtonTable)
            End If
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)
            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 2
            ' The "&nbsp" text gives the spacer row some height under the buttons.
            Cell.Text = "&nbsp"
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            MainCell.Controls.Add(Table)
            MainRow.Cells.Add(MainCell)
            MainTable.Rows.Add(MainRow)
            Window.Controls.Add(MainTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the uploaded spreadsheet in the document archive and launches the import job, then
    ''' tells the client to request the job's progress view.
    ''' </summary>
    Private Sub UploadFile()
        Try
            ' Only "null" and "undefined" are rejected here. An empty name, or any name without a
            ' dot, makes the Substring call below throw with index -1, and the catch handles it
            ' the same way.
            If (Request("originaluploadedfile") & "").Trim = "null" OrElse (Request("originaluploadedfile") & "").Trim = "undefined" Then
                Throw New Exception("er_uploadfile")
            End If


            Dim FunzioniDoc As New PWKernel.FunzioniDocumentale(Login)
            Dim Filepath As String = Request("originaluploadedfile") & ""
            ' For "C:\dati\config.xlsx", Estensione is ".xlsx" and Nome is "config.xlsx". Unlike
            ' the window method, Nome keeps its extension.
            Dim Estensione As String = Filepath.Substring(Filepath.LastIndexOf("."), Filepath.Length - Filepath.LastIndexOf("."))
            Dim Nome As String = Filepath.ToString().Substring(Filepath.LastIndexOf("\") + 1)
            ' This decrypts the full temp path that the window method encrypted into the
            ' post-upload action.
            Dim TempFile As String = Utility.DecryptData(Request("tempfile"))
            ' The file is saved under the temporary path type with code "IMCE", the extension
            ' without its dot, and the current date as an integer. A key of 0 signals failure.
            Dim ChiaveDocumento As Integer = FunzioniDoc.SalvaFile(Nome, TempFile, 0, "Import configurazioni etichette",
                                                           "IMCE", , , , Login.Utente, 0, Estensione.Replace(".", ""), CInt(DateTime.Now.ToString("yyyMMdd")),
                                                           PWKernel.FunzioniDocumentale.TipoPercorso.Tempo)

            If ChiaveDocumento = 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            ' The job receives only the document key as text; for example, key 532 gives "532".
            Dim JobParams As String = ""
            JobParams &= ChiaveDocumento

            Dim ChiaveJob As Integer
            ChiaveJob = FunzioniPegasoWeb.LanciaJob(0, _
                                                    "ImportConfigLabel", _
                                                    PWKernel.FunzioniPegasoWeb.jobsType.Produzione, _
                                                    Login.Azienda, _
                                                    Login.Utente, _
                                                    Date.Now, _
                                                    Login.SessionID, _
                                                    JobParams)

            ' Only a negative job key counts as failure here; 0 passes, unlike the document key
            ' above.
            If ChiaveJob < 0 Then
                Throw New Exception("er_LanciaJob")
            End If

            ' The emitted script calls the aggiornaavanzamento action with lanciato=true and the
            ' job key, so the client shows progress for the job just launched.
            Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            Dim ActionAjax As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            ActionAjax &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            ActionAjax &= "&azione=aggiornaavanzamento"
            ActionAjax &= "&lanciato=true"
            ActionAjax &= "&chiavejob=" & ChiaveJob
            Dim AjaxParam As String = ""
            ' AjaxParam is passed to GeneraUrl empty and then appended, unlike the other builders
            ' here, which pass their whole action string.
            GeneraUrl(AjaxParam, True, True, False, True)
            ActionAjax &= AjaxParam
            Script.InnerHtml &= "AjaxExecute('" & ActionAjax & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST',null,false);"
            Me.Controls.Add(Script)

        Catch ex As Exception
            ' Any failure shows the generic er_uploadfile window, whatever the step; the exact
            ' exception goes to the log.
            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_uploadfile", Request))
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#Region "Errori Import Temp"

    ''' <summary>
    ''' Builds the 824x530 window of imported rows with an outcome. A single connection, opened
    ''' here, serves the toolbar count and the row data. It is closed as soon as the controls are
    ''' built, so all database reads must finish inside GeneraWindowRigheTemp_Tabella.
    ''' </summary>
    Private Sub GeneraWindowRigheTemp()
        Dim ConnessioneDati As New OdbcConnection

        Try
            ConnessioneDati.ConnectionString = Login.DBAziendaString
            ConnessioneDati.Open()

            Dim Window As WebWindow.WebWindow
            Window = New WebWindow.WebWindow(Login, "windowrighesospese", True, Request("container2"))
            If Language.ContainsKey("righesospese") Then
                Window.Title = Language("righesospese")
            Else
                Window.Title = "righesospese"
            End If
            Window.Width = 824
            Window.Height = 530
            ' The same open connection is passed down, so the toolbar query and the row listing
            ' read from one session.
            GeneraWindowRigheTemp_Tabella(ConnessioneDati, Window)
            Window.OnCloseWindow = "DeActivateActionKeyList('windowrighesospese');DeActivateFunctionKeyList('toolwindowrighesospese');"
            Me.Controls.Add(Window)

            Dim KeyboardButtonsList As KeyboardManager.KeyboardButtonsListAction
            KeyboardButtonsList = New KeyboardManager.KeyboardButtonsListAction
            KeyboardButtonsList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim Tastiera As KeyboardManager = New KeyboardManager(Login, KeyboardButtonsList, "windowrighesospese")
            Me.Controls.Add(Tastiera)

            Dim ToolTastiera As KeyboardManager = New KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowrighesospese")
            Me.Controls.Add(ToolTastiera)

            Dim containerdialogscript As New HtmlGenericControl("DIV")
            containerdialogscript.ID = "Container4"
            Me.Controls.Add(containerdialogscript)
            containerdialogscript = New HtmlGenericControl("DIV")
            containerdialogscript.ID = "Container5"
            Me.Controls.Add(containerdialogscript)

            ConnessioneDati.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If ConnessioneDati.State <> ConnectionState.Closed Then
                ConnessioneDati.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds the toolbar, the intro table and the scroll table to this control's Controls in that
    ''' order. The scroll table is 330 high and 824 wide. Its body comes from
    ''' GeneraWindowRigheTemp_Dati, which receives the same connection and toolbar.
    ''' </summary>
    Private Sub GeneraWindowRigheTemp_Tabella(ByRef DBData As OdbcConnection, ByVal Window As WebWindow.WebWindow)
        Try

            Dim Tool As ControlliGrafici.ToolBar
            Tool = New ControlliGrafici.ToolBar(Login, "ToolRigheSospese", False)
            GeneraWindowRigheTemp_Header_Toolbar(DBData, Tool)

            GeneraWindowRigheTemp_Intestazione()

            Dim TabellaScroll As ControlliGrafici.ScrollTable
            TabellaScroll = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerScroolSospese", 330, True, 824, True)
            Me.Controls.Add(TabellaScroll)
            ' The header can be Nothing if building it failed, because
            ' GeneraWindowRigheTemp_Header returns Nothing from its catch.
            TabellaScroll.Header = GeneraWindowRigheTemp_Header()
            TabellaScroll.Body = GeneraWindowRigheTemp_Dati(DBData, Tool)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a one-row intro table with a 60-pixel barcode icon cell and the localized heading; if
    ''' the heading key is not in Language, the key itself is shown.
    ''' </summary>
    Private Sub GeneraWindowRigheTemp_Intestazione()
        Try
            Dim Table As Table, Row As TableRow, Cell As TableCell
            Table = New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0
            Row = New TableRow
            Cell = New TableCell
            Cell.RowSpan = 4
            Cell.Width = Unit.Pixel(60)
            Dim IconDiv As HtmlGenericControl = New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv Barcode")
            Cell.Controls.Add(IconDiv)
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionerighesospese") Then
                Cell.Text = Language("intestazionerighesospese")
            Else
                Cell.Text = "intestazionerighesospese"
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Me.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the five-column header whose widths (10, 30, 15, 15, 30 percent) add up to 100. Each
    ''' label falls back to its own key, spelled as it stands, when Language lacks it.
    ''' </summary>
    Private Function GeneraWindowRigheTemp_Header() As Table
        GeneraWindowRigheTemp_Header = Nothing

        Try
            Dim Table As Table, Row As TableRow, Cell As TableHeaderCell
            Dim ButtonTable As HtmlInputButton = Nothing

            Table = New Table
            Table.CssClass = "HeaderTable"
            Table.Width = Unit.Percentage(100)
            Table.CellSpacing = 0
            Row = New TableRow
            Row.CssClass = "HeaderRow"
            'TipoEtichetta
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(10)
            Cell.CssClass = "textTruncate"
            If Language.ContainsKey("tpoetichetta") Then
                Cell.Text = Language("tpoetichetta")
            Else
                Cell.Text = "tpoetichetta"
            End If
            Row.Cells.Add(Cell)
            'Prodotto
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(30)
            Cell.CssClass = "textTruncate"
            If Language.ContainsKey("prodotto") Then
                Cell.Text = Language("prodotto")
            Else
                Cell.Text = "prodotto"
            End If
            Row.Cells.Add(Cell)
            'ModalitaCopie
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(15)
            Cell.CssClass = "textTruncate"
            If Language.ContainsKey("modcopie") Then
                Cell.Text = Language("modcopie")
            Else
                Cell.Text = "modcopie"
            End If
            Row.Cells.Add(Cell)
            'sovrascrivi
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(15)
            Cell.CssClass = "textTruncate"
            If Language.ContainsKey("sovrascrivi") Then
                Cell.Text = Language("sovrascrivi")
            Else
                Cell.Text = "sovrascrivi"
            End If
            Row.Cells.Add(Cell)
            'avviso
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(30)
            Cell.CssClass = "textTruncate"
            If Language.ContainsKey("avviso") Then
                Cell.Text = Language("avviso")
            Else
                Cell.Text = "avviso"
            End If
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows of tm_config_xstampa whose ESITO differs from ''. In SQL a NULL ESITO fails
    ''' that comparison, so such rows are not counted. The toolbar is always added, but it gets the
    ''' delete-temporary-import button only when the count is above zero.
    ''' </summary>
    Private Sub GeneraWindowRigheTemp_Header_Toolbar(ByRef DBData As OdbcConnection, ByRef Tool As ControlliGrafici.ToolBar)
        Try
            Dim Titolo As String = ""
            Dim Script As String = ""

            Dim Command As OdbcCommand = Nothing
            Dim strSql As String = ""
            strSql = "SELECT COUNT(*) FROM tm_config_xstampa WHERE ESITO <> ''"
            Command = New OdbcCommand(strSql, DBData)

            ' ExecuteScalar returns an Object, so this comparison depends on VB's late-bound
            ' conversion of the count.
            If Command.ExecuteScalar() > 0 Then
                'Pulsante Elimina Importazione Temporanea
                Script = "AjaxExecute('"
                Script &= "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                Script &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                Script &= "&azione=eliminatemp"
                GeneraUrl(Script, True, True, False, True)
                Script &= "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowrighesospese');"
                If Language.ContainsKey("eliminaimportazionetemp") Then
                    Titolo = Language("eliminaimportazionetemp")
                Else
                    Titolo = "eliminaimportazionetemp"
                End If
                ' The button posts azione=eliminatemp into container2 and has no function key
                ' (KeyboardButtonsFunction.None).
                Tool.AddButton(Script, "ButtonDelete", Titolo, KeyboardManager.KeyboardButtonsFunction.None)
            End If
            Me.Controls.Add(Tool)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
