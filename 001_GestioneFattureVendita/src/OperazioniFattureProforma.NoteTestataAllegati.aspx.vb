' Handles the header notes and the attachment upload window for a proforma invoice, inside a user
' control that works from request parameters. The note routines read request values, turn them
' into typed arguments, call the matching FunzioniFattureProforma routine and then call
' VaiSchedaFatturaProforma with an ok_ or er_ message key. Deletion first renders a confirmation
' window whose Yes and No buttons post the same action back with confermato set. The attachment
' window is rebuilt on each AjaxExecute round trip: an upload posts the temporary file and
' original name, and the re-rendered window then offers a confirm button. ControllaAllegaDocumento
' and InserisciAllegato return a message key, and an empty string means success.
Imports System.Web
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Drawing
Imports System.IO

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Adds a header note to the invoice named by chiavefattura and redirects to the invoice card
    ''' with ok_inseriscinotatestata. Any exception, including a parse failure or a false result
    ''' from the insert, is caught and redirects with er_inseriscinotatestata.
    ''' </summary>
    Private Sub InserisciNotaTestataProforma()
        Dim ComandoEseguito As Boolean
        Try
            Dim ArgomentoNota As String = If(Request("argomentonota"), "")
            Dim DataScadenza As Integer = 0
            ' A missing or invalid due date leaves DataScadenza at 0. A valid yyyyMMdd value is
            ' parsed exactly and formatted back, so the integer holds the same eight digits. Text
            ' in another layout that IsDate still accepts makes ParseExact throw, and the catch
            ' reports the failure.
            If Utility.IsDate(If(Request("datascadenza"), "")) Then
                DataScadenza = Integer.Parse(Date.ParseExact(Request("datascadenza"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"))
            End If
            Dim RiportaNotaSuFattura As Boolean = False
            ' Boolean.Parse accepts only True or False, in any letter case and with surrounding
            ' spaces. Any other non-blank text throws and ends in the error redirect.
            If (If(Request("riportanotasufattura"), "")).Trim <> "" Then
                RiportaNotaSuFattura = Boolean.Parse(Request("riportanotasufattura"))
            End If
            Dim TipoNota As PWKernel.FunzioniCommenti.TipoNota = PWKernel.FunzioniCommenti.TipoNota.NotaLibera
            Dim StampaNota As Boolean = True
            ' On the notecomm tab the note is stored as NotaCommista and is not printed. Every
            ' other tab gets a printed NotaLibera.
            If (If(Request("tab"), "")).Trim = "notecomm" Then
                TipoNota = PWKernel.FunzioniCommenti.TipoNota.NotaCommista
                StampaNota = False
            End If
            Dim Posizione As String = ""
            If (If(Request("posizione"), "")).Trim <> "" Then
                Posizione = Request("posizione")
            End If
            ' The note text is URL-decoded here because the client sends it encoded. The key comes
            ' from chiavefattura, while the modify and delete routines read chiave.
            ComandoEseguito = FunzioniFattureProforma.InserisciNotaTestataFatturaProforma(Request("chiavefattura"), HttpUtility.UrlDecode(Request("nota")), Posizione, RiportaNotaSuFattura, ArgomentoNota, DataScadenza, TipoNota, StampaNota)
            ' A false result is turned into an exception so that failures from the call and
            ' failures from parsing share one catch path.
            If ComandoEseguito = False Then
                Throw New Exception("er_InserisciNotaTestataOrdineProforma")
            End If
            VaiSchedaFatturaProforma("ok_inseriscinotatestata", "")
        Catch ex As Exception
            VaiSchedaFatturaProforma("er_inseriscinotatestata", "")
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Updates an existing note identified by chiave, using the same parsing rules as the insert.
    ''' The note type is not passed, so editing never changes whether a note is NotaCommista or
    ''' NotaLibera.
    ''' </summary>
    Private Sub ModificaNotaTestataProforma()
        Try
            Dim ComandoEseguito As Boolean
            Dim ArgomentoNota As String = If(Request("argomentonota"), "")
            Dim DataScadenza As Integer = 0
            If Utility.IsDate(If(Request("datascadenza"), "")) Then
                DataScadenza = Integer.Parse(Date.ParseExact(Request("datascadenza"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"))
            End If
            Dim RiportaNotaSuFattura As Boolean = False
            If (If(Request("riportanotasufattura"), "")).Trim <> "" Then
                RiportaNotaSuFattura = Boolean.Parse(Request("riportanotasufattura"))
            End If
            Dim StampaNota As Boolean = True
            If (If(Request("tab"), "")).Trim = "notecomm" Then
                StampaNota = False
            End If
            Dim Posizione As String = ""
            If (If(Request("posizione"), "")).Trim <> "" Then
                Posizione = Request("posizione")
            End If
            ' Posizione stays an empty string when the request value is blank or only spaces. Any
            ' non-blank value is passed exactly as received, without trimming.
            ComandoEseguito = FunzioniFattureProforma.ModificaNotaTestataFatturaProforma(Request("chiave"), HttpUtility.UrlDecode(Request("nota")), Posizione, RiportaNotaSuFattura, ArgomentoNota, DataScadenza)
            If ComandoEseguito = False Then
                Throw New Exception("er_ModificaNotaTestataFatturaProforma")
            End If
            VaiSchedaFatturaProforma("ok_modificanotatestata", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_modificanotatestata", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the delete confirmation dialog. Its Yes and No buttons repost the same app, page and
    ''' azione with the note key and a confermato flag, and the result is loaded into container2.
    ''' </summary>
    Private Sub GeneraWindowEliminaNotaTestataProforma()

        Try

            Dim ConfirmWindow As WebWindow.QuestionWindow
            ConfirmWindow = New WebWindow.QuestionWindow(Login, "windoweliminanotatestata")
            ConfirmWindow.Width = 300
            ConfirmWindow.Height = 100
            ' Each label is looked up in Language, and when the key is missing the key itself is
            ' shown. The same fallback is used for every caption in this file.
            If Language.ContainsKey("eliminanota") Then
                ConfirmWindow.Title = Language("eliminanota")
            Else
                ConfirmWindow.Title = "eliminanota"
            End If


            If Language.ContainsKey("domandaeliminanota") Then
                ConfirmWindow.Message &= Language("domandaeliminanota")
            Else
                ConfirmWindow.Message &= "domandaeliminanota"
            End If

            ' Request values are JavaScript-encoded because the URL is embedded inside a
            ' single-quoted AjaxExecute call.
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' GeneraUrl runs before chiave is appended. After that, the note key passes through
            ' ValidateString with the numeric match, so only a value filtered to that pattern
            ' reaches the script.
            GeneraUrl(Url, True, False, True)
            Url &= "&chiave=" & Utility.ValidateString(If(Request("chiavenota"), ""), TelnoVan.TelnoVan.MatchType.Numeric)

            ' Yes and No post to the same URL and differ only in confermato, so the server side
            ' decides between deleting and cancelling.
            ConfirmWindow.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & _
            "','POST');"
            ConfirmWindow.ActionOnNo = "AjaxExecute('" & Url & "&confermato=false','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & _
            "','POST');"
            Me.Controls.Add(ConfirmWindow)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the note identified by chiave, meant for the confermato=true post from the dialog. A
    ''' false result is thrown so it ends in the er_eliminanotatestata redirect.
    ''' </summary>
    Private Sub EliminaNotaTestataProforma()
        Try
            Dim ComandoEseguito As Boolean
            ComandoEseguito = FunzioniFattureProforma.EliminaNotaTestataFatturaProforma(Request("chiave"), True)
            If ComandoEseguito = False Then
                Throw New Exception("er_EliminaNotaTestataDDTProforma")
            End If
            VaiSchedaFatturaProforma("ok_eliminanotatestata", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_eliminanotatestata", "")
        End Try

    End Sub


#Region "AllegaDocumento"

    ''' <summary>
    ''' Creates the upload or edit window, which is rendered into container2. It also registers
    ''' keyboard handlers scoped to the window and to its toolbar.
    ''' </summary>
    Private Sub GeneraWindowOperazioniAllegati()
        Try
            Dim Window As WebWindow.WebWindow
            Window = New WebWindow.WebWindow(Login, "windowuploaddocumento", True, Request("container2"))
            If Language.ContainsKey("uploaddocumento") Then
                Window.Title = Language("uploaddocumento")
            Else
                Window.Title = "uploaddocumento"
            End If

            Window.Width = 600
            Window.Height = 350

            GeneraWindowOperazioniAllegati_Tabella(Window)
            ' When the window closes, the keyboard lists are deactivated and the browser globals
            ' OriginalUploadedFile and OriginalUploadedFileType are cleared, so a later opening
            ' does not reuse the last picked file.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');"
            Window.OnCloseWindow &= "if(typeof OriginalUploadedFile != 'undefined'){ if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}"
            Window.OnCloseWindow &= "if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}"

            Me.Controls.Add(Window)
            Dim KeyboardManage As ControlliGrafici.KeyboardManager
            KeyboardManage = New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction(), "windowuploaddocumento")
            Me.Controls.Add(KeyboardManage)
            Dim ToolKeyboardManage As ControlliGrafici.KeyboardManager
            ToolKeyboardManage = New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction(), "toolwindowuploaddocumento")
            Me.Controls.Add(ToolKeyboardManage)
            ' Container4 and Container5 are added as children of this control, so they render with
            ' client IDs ClientID_Container4 and ClientID_Container5. The document type popup and
            ' the date picker are given those IDs as their targets.
            Dim Container As HtmlGenericControl

            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the form fields and, depending on azione, either the upload area or a confirm
    ''' button. The same form also serves the re-render after each upload.
    ''' </summary>
    Private Sub GeneraWindowOperazioniAllegati_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowOperazioniAllegati_Tabella_Intestazione(Window)

            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' The pieces wrapped in '+ ... +' close the single-quoted script string, so the
            ' browser reads the current field values when the click happens instead of when the
            ' page is rendered. Description and number are encoded with encodeURIComponent, but
            ' the document type value is inserted without encoding.
            Url &= "&tipodocumento='+ $('" & ClientID & "_tipodocumento_Hidden').value +'"
            Url &= "&descrizione='+ encodeURIComponent($('" & ClientID & "_descrizione').value) +'"
            Url &= "&numero='+ encodeURIComponent($('" & ClientID & "_numero').value) +'"
            ' The date is rebuilt from three inputs padded to 4, 2 and 2 digits, so month 3
            ' becomes 03 and the parts join into eight yyyyMMdd digits.
            Url &= "&datadocumento='" & _
            "+PadLeftNumber($('" & ClientID & "_datadocumento_Anno').value,4)+" & _
            "PadLeftNumber($('" & ClientID & "_datadocumento_Mese').value,2)+" & _
            "PadLeftNumber($('" & ClientID & "_datadocumento_Giorno').value,2)+'"

            GeneraUrl(Url, False, False, True)

            'contiene tutta la tabella
            Dim Table As New Table
            Table.CssClass = "SmallPadTable"
            Table.Width = Unit.Percentage(100)

            'riga che contiene la tabella bianca
            Dim Row As New TableRow
            Dim CellaContenutoTabella As New TableCell
            CellaContenutoTabella.CssClass = "PadCell"
            'contiene tutto il contenuto della tabella
            Dim TableContenuto As New Table
            TableContenuto.CssClass = "WhiteTable"

            Dim RowTipoDocument As New TableRow
            Dim CellTipoDoc As New TableCell
            CellTipoDoc.CssClass = "BlueCell"
            CellTipoDoc.Width = Unit.Percentage(30)
            If Language.ContainsKey("tipodocumento") Then
                CellTipoDoc.Text = Language("tipodocumento")
            Else
                CellTipoDoc.Text = "tipodocumento"
            End If
            RowTipoDocument.Cells.Add(CellTipoDoc)

            CellTipoDoc = New TableCell

            ' The popup searches an_tipidoc and allows one selection, with autocomplete starting
            ' after one typed character. It is prefilled from the request so a re-render keeps the
            ' chosen type.
            Dim PopupTipoDocument As New PopUpRicerca.PopupRicerca(Login, "tipodocumento", "an_tipidoc", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopupTipoDocument.Width = Unit.Percentage(98)
            PopupTipoDocument.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            PopupTipoDocument.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            PopupTipoDocument.Value = Request("tipodocumento")
            CellTipoDoc.Controls.Add(PopupTipoDocument)
            RowTipoDocument.Cells.Add(CellTipoDoc)

            TableContenuto.Rows.Add(RowTipoDocument)

            Dim RowDescrizione As New TableRow
            Dim CellDescrizione As New TableCell
            CellDescrizione.CssClass = "BlueCell"
            CellDescrizione.Width = Unit.Percentage(30)
            If Language.ContainsKey("descrizione") Then
                CellDescrizione.Text = Language("descrizione")
            Else
                CellDescrizione.Text = "descrizione"
            End If
            RowDescrizione.Cells.Add(CellDescrizione)

            CellDescrizione = New TableCell
            CellDescrizione.VerticalAlign = VerticalAlign.Top
            Dim TextBoxDescrizione As New TextBox
            TextBoxDescrizione.Width = Unit.Percentage(96)
            ' Description and number are prefilled from the request so that values typed before an
            ' upload survive the round trip. Their IDs match the ClientID_descrizione and
            ' ClientID_numero elements that the URL script reads.
            TextBoxDescrizione.Text = Request("descrizione")
            TextBoxDescrizione.CssClass = "InputWhite"
            TextBoxDescrizione.ID = "descrizione"
            CellDescrizione.Controls.Add(TextBoxDescrizione)
            RowDescrizione.Cells.Add(CellDescrizione)

            TableContenuto.Rows.Add(RowDescrizione)

            Dim RowNumero As New TableRow
            Dim CellNumero As New TableCell
            CellNumero.CssClass = "BlueCell"
            CellNumero.Width = Unit.Percentage(30)
            If Language.ContainsKey("numero") Then
                CellNumero.Text = Language("numero")
            Else
                CellNumero.Text = "numero"
            End If
            RowNumero.Cells.Add(CellNumero)


            CellNumero = New TableCell
            CellNumero.VerticalAlign = VerticalAlign.Top
            Dim TextBoxNumero As New TextBox
            TextBoxNumero.Width = Unit.Percentage(96)
            TextBoxNumero.Text = Request("numero")
            TextBoxNumero.CssClass = "InputWhite"
            TextBoxNumero.ID = "numero"
            CellNumero.Controls.Add(TextBoxNumero)
            RowNumero.Cells.Add(CellNumero)

            TableContenuto.Rows.Add(RowNumero)

            Dim RowDataDocumento As New TableRow
            Dim CellDataDocumento As New TableCell
            CellDataDocumento.CssClass = "BlueCell"
            CellDataDocumento.Width = Unit.Percentage(30)
            If Language.ContainsKey("datadocumento") Then
                CellDataDocumento.Text = Language("datadocumento")
            Else
                CellDataDocumento.Text = "datadocumento"
            End If
            RowDataDocumento.Cells.Add(CellDataDocumento)

            CellDataDocumento = New TableCell
            CellDataDocumento.VerticalAlign = VerticalAlign.Top
            Dim DateControl As New SelezionaData.SelezionaData(Login, "datadocumento", Me.ClientID & "_Container5", False)
            ' A valid datadocumento from the previous round trip is kept; otherwise the picker
            ' starts at today's date in yyyyMMdd form.
            If Utility.IsDate(Request("datadocumento") & "") Then
                DateControl.Parse(Request("datadocumento"))
            Else
                DateControl.Parse(Date.Now.ToString("yyyyMMdd"))
            End If
            CellDataDocumento.Controls.Add(DateControl)
            RowDataDocumento.Cells.Add(CellDataDocumento)

            TableContenuto.Rows.Add(RowDataDocumento)

            ' Only the insert action shows the upload control. Any other azione, such as editing
            ' an existing attachment, skips straight to a confirm button that carries the
            ' attachment keys.
            If (If(Request("azione"), "") = "inserisciallegatoproforma") Then
                Dim RowUploadFile As New TableRow
                Dim CellUploadFile As New TableCell
                CellUploadFile.ColumnSpan = 2

                Dim AllegatoNonValido As Boolean = False
                ' The client sends the JavaScript global as text, so an unset file can arrive as
                ' the literal strings undefined or null as well as empty. All three are treated as
                ' meaning no file.
                If (If(Request("originaluploadedfile"), "") <> "" AndAlso If(Request("originaluploadedfile"), "") <> "undefined" AndAlso If(Request("originaluploadedfile"), "") <> "null") Then
                    ' The file name is the text between the last "\" and the last ".", so
                    ' "C:\docs\report.v2.pdf" gives "report.v2". With no "\" the start is 0. With
                    ' no "." after the last "\" the whole name is kept.
                    Dim FileName As String = (If(Request("originaluploadedfile"), "")).ToString.Substring((If(Request("originaluploadedfile"), "")).LastIndexOf("\") + 1, If((If(Request("originaluploadedfile"), "")).LastIndexOf(".") > (If(Request("originaluploadedfile"), "")).LastIndexOf("\"), (If(Request("originaluploadedfile"), "")).LastIndexOf("."), (If(Request("originaluploadedfile"), "")).Length) - (If(Request("originaluploadedfile"), "")).LastIndexOf("\") - 1)
                    ' The temporary path is passed through CryptData before it goes into the URL.
                    ' The upload then posts the encrypted path together with the browser's
                    ' OriginalUploadedFile, which makes the window render again with a file
                    ' present.
                    Dim TempFilePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TemporaryFolder, "GENERIC", "", "", 0, "") & "temp_" & System.DateTime.Now.ToString("yyyMMddhhmmss") & ".tmp"
                    Dim TempFileName = "temp_" & System.DateTime.Now.ToString("yyyMMddhhmmss") & ".tmp"
                    Dim FileUploadObject As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, TempFileName, False)
                    FileUploadObject.Width = 300
                    Dim TempUrl As String = Url

                    TempUrl &= "&tempfile=" & Utility.CryptData(TempFilePath)
                    TempUrl &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                    FileUploadObject.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');" & _
                        "DeActivateFunctionKeyList('toolwindowuploaddocumento');" & _
                        "AjaxExecute('" & TempUrl & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowuploaddocumento')"
                    CellUploadFile.Controls.Add(FileUploadObject)

                    ' The name counts as invalid when ValidateString with the file name match
                    ' changes it, or when ControlloCaratteriAllegati rejects it. In that case a
                    ' red warning row is added below the upload control.
                    If FileName <> Utility.ValidateString(FileName, TelnoVan.TelnoVan.MatchType.FileName) OrElse Not Utility.ControlloCaratteriAllegati(FileName) Then
                        AllegatoNonValido = True
                    End If
                Else
                    ' With no file picked yet, the upload control gets a FileTemporaneo_ temporary
                    ' name. The upload itself works the same way as in the branch above.
                    Dim TempFilePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TemporaryFolder, "GENERIC", "", "", 0, "") & "FileTemporaneo_" & System.DateTime.Now.ToString("yyyMMddhhmmss") & ".tmp"
                    Dim TempFileName = "FileTemporaneo_" & System.DateTime.Now.ToString("yyyMMddhhmmss") & ".tmp"
                    Dim FileUploadObject As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, TempFileName, False)
                    FileUploadObject.Width = 300
                    Dim TempUrl As String = Url

                    TempUrl &= "&tempfile=" & Utility.CryptData(TempFilePath)
                    TempUrl &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"

                    FileUploadObject.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');" & _
                        "DeActivateFunctionKeyList('toolwindowuploaddocumento');" & _
                        "AjaxExecute('" & TempUrl & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowuploaddocumento')"
                    CellUploadFile.Controls.Add(FileUploadObject)

                End If
                RowUploadFile.Cells.Add(CellUploadFile)

                TableContenuto.Rows.Add(RowUploadFile)

                If AllegatoNonValido Then
                    RowUploadFile = New TableRow
                    CellUploadFile = New TableCell
                    CellUploadFile.CssClass = "BlueCell"
                    CellUploadFile.Width = Unit.Percentage(30)
                    RowUploadFile.Cells.Add(CellUploadFile)


                    CellUploadFile = New TableCell
                    CellUploadFile.Width = Unit.Percentage(85)
                    CellUploadFile.CssClass = "RedCell"
                    CellUploadFile.Text = Language("attenzionepresenticaratterinonconsentitinelnomefile")
                    RowUploadFile.Cells.Add(CellUploadFile)

                    TableContenuto.Rows.Add(RowUploadFile)

                End If

                ' Once a file has been uploaded, a confirm button is added. Its URL reuses the
                ' tempfile value already present in the request, so the file confirmed is the one
                ' just uploaded.
                If (If(Request("originaluploadedfile"), "") <> "" AndAlso If(Request("originaluploadedfile"), "") <> "undefined" AndAlso If(Request("originaluploadedfile"), "") <> "null") Then
                    RowUploadFile = New TableRow
                    CellUploadFile = New TableCell
                    CellUploadFile.ColumnSpan = 2
                    CellUploadFile.HorizontalAlign = HorizontalAlign.Right

                    Dim ButtonOk As New HtmlInputButton
                    ButtonOk.ID = "ButtonConferma"
                    ButtonOk.Attributes.Add("class", "ButtonBlue")

                    Url &= "&tempfile=" & HttpUtility.JavaScriptStringEncode(Request("tempfile"))
                    Url &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"


                    ' After posting with confermato=true, the click also clears the browser file
                    ' globals, in the same way as closing the window.
                    ButtonOk.Attributes.Add("onclick", "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & _
                                            Url & _
                                            "&confermato=true','" & _
                                            HttpUtility.JavaScriptStringEncode(Request("container2")) & _
                                            "','POST','windowuploaddocumento');" & _
                                            "if(typeof OriginalUploadedFile != 'undefined'){" & _
                                            "if(OriginalUploadedFile != null){" & _
                                            "OriginalUploadedFile=null;}}" & _
                                            "if(typeof OriginalUploadedFileType != 'undefined'){" & _
                                            "if(OriginalUploadedFileType != null){" & _
                                            "OriginalUploadedFileType=null;}}")
                    If Language.ContainsKey("uploaddocumento") Then
                        ButtonOk.Value = Language("uploaddocumento")
                    Else
                        ButtonOk.Value = "uploaddocumento"
                    End If


                    CellUploadFile.Controls.Add(ButtonOk)
                    RowUploadFile.Cells.Add(CellUploadFile)

                    TableContenuto.Rows.Add(RowUploadFile)
                End If
            Else
                ' Outside insert mode, the confirm button posts chiaveallegato and chiavedocumento
                ' to identify the attachment being changed, and no file is sent.
                Dim RowConfermb As New TableRow
                Dim CellConferma As New TableCell
                CellConferma.ColumnSpan = 2
                CellConferma.HorizontalAlign = HorizontalAlign.Right

                Dim ButtonOk As New HtmlInputButton
                ButtonOk.ID = "ButtonConferma"
                ButtonOk.Attributes.Add("class", "ButtonBlue")

                Url = Url & "&chiaveallegato=" & HttpUtility.JavaScriptStringEncode(Request("chiaveallegato"))
                Url = Url & "&chiavedocumento=" & HttpUtility.JavaScriptStringEncode(Request("chiavedocumento"))

                ButtonOk.Attributes.Add("onclick", "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & _
                                        Url & _
                                        "&confermato=true','" & _
                                        HttpUtility.JavaScriptStringEncode(Request("container2")) & _
                                        "','POST','windowuploaddocumento');" & _
                                        "if(typeof OriginalUploadedFile != 'undefined'){" & _
                                        "if(OriginalUploadedFile != null){" & _
                                        "OriginalUploadedFile=null;}}" & _
                                        "if(typeof OriginalUploadedFileType != 'undefined'){" & _
                                        "if(OriginalUploadedFileType != null){" & _
                                        "OriginalUploadedFileType=null;}}")
                If Language.ContainsKey("conferma") Then
                    ButtonOk.Value = Language("conferma")
                Else
                    ButtonOk.Value = "conferma"
                End If


                CellConferma.Controls.Add(ButtonOk)
                RowConfermb.Cells.Add(CellConferma)

                TableContenuto.Rows.Add(RowConfermb)


            End If
            CellaContenutoTabella.Controls.Add(TableContenuto)
            Row.Cells.Add(CellaContenutoTabella)
            Table.Rows.Add(Row)

            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the header strip with the attachment icon and the title text above the form.
    ''' </summary>
    Private Sub GeneraWindowOperazioniAllegati_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim TableIntestazione As New Table
            Dim RowIntestazione As New TableRow
            Dim CellIntestazione As New TableCell
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 0

            CellIntestazione.Width = Unit.Pixel(60)
            Dim DivIcona As New HtmlGenericControl("DIV")
            DivIcona.Attributes.Add("Class", "IconDiv Allegato")
            CellIntestazione.Controls.Add(DivIcona)

            RowIntestazione.Cells.Add(CellIntestazione)

            CellIntestazione = New TableCell
            CellIntestazione.ColumnSpan = 2
            CellIntestazione.CssClass = "BlueCell"
            If Language.ContainsKey("intestazioneuploaddocumento") Then
                CellIntestazione.Text = Language("intestazioneuploaddocumento")
            Else
                CellIntestazione.Text = "intestazioneuploaddocumento"
            End If
            RowIntestazione.Cells.Add(CellIntestazione)

            TableIntestazione.Rows.Add(RowIntestazione)

            Window.Controls.Add(TableIntestazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the submitted attachment form in a fixed order and returns the first failing
    ''' message key, or an empty string when every check passes. Any exception returns
    ''' er_erroregenerico.
    ''' </summary>
    Private Function ControllaAllegaDocumento() As String
        Try
            If (If(Request("tipodocumento"), "")).Trim() = "" Then
                Return "er_tipodocumentoobbligatorio"
            End If

            ' Either a description or a number is enough; for example, a blank description with
            ' number 12 passes this check.
            If (If(Request("descrizione"), "")).Trim() = "" AndAlso (If(Request("numero"), "")).Trim() = "" Then
                Return "er_descrizioneobbligatorio"
            End If

            If Not Utility.IsDate(Request("datadocumento")) Then
                Return "er_datadocumentoobbligatorio"
            End If

            ' A missing file is checked only when inserting, and the literal strings null and
            ' undefined count as missing.
            If (If(Request("azione"), "")).Trim() = "inserisciallegatoproforma" AndAlso ((If(Request("originaluploadedfile"), "")).Trim() = "" OrElse (If(Request("originaluploadedfile"), "")).Trim() = "null" OrElse (If(Request("originaluploadedfile"), "")).Trim() = "undefined") Then
                Return "at_nessunallegato"
            End If

            ' The image extension rule applies only to the document type immagine, compared in
            ' lower case, and is skipped when modifying because no new file is sent then.
            If (If(Request("tipodocumento"), "")).ToString.ToLower = "immagine" AndAlso (If(Request("azione"), "")).Trim <> "modificaallegatoproforma" Then
                Dim OriginalFile As String = If(Request("originaluploadedfile"), "")
                ' With no "." after the last "\" the extension is empty, which gives
                ' at_immaginetipodocumento. The extension keeps its dot and is compared
                ' lower-cased, so "Photo.JPG" yields ".jpg" and passes.
                Dim Estensione As String = If(OriginalFile.LastIndexOf(".") > OriginalFile.LastIndexOf("\"), OriginalFile.Substring(OriginalFile.LastIndexOf("."), OriginalFile.Length - OriginalFile.LastIndexOf(".")), "")
                ' Only jpg, jpeg, bmp, gif and png are accepted. For example, "scan.tiff" gives
                ' ".tiff" and returns at_immaginetipodocumento.
                If Not (Estensione.ToLower = ".jpg" Or Estensione.ToLower = ".jpeg" Or Estensione.ToLower = ".bmp" Or Estensione.ToLower = ".gif" Or Estensione.ToLower = ".png") Then
                    Return "at_immaginetipodocumento"
                End If
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_erroregenerico"
        End Try
    End Function

    ''' <summary>
    ''' Stores the uploaded temporary file as an attachment of the invoice in chiavefattura and
    ''' returns an empty string on success. Every failure path, whether a missing field, a
    ''' placeholder file name, a parse error or a false result, ends as er_inserisciallegato.
    ''' </summary>
    Private Function InserisciAllegato() As String
        Try

            ' The invoice key, file name, document type and temp file must all be present,
            ' otherwise the routine returns at once without calling the insert.
            If (If(Request("chiavefattura"), "")).Trim() = "" OrElse (If(Request("originaluploadedfile"), "")).Trim() = "" OrElse (If(Request("tipodocumento"), "")).Trim() = "" OrElse (If(Request("tempfile"), "")).Trim() = "" Then
                Return "er_inserisciallegato"
            End If

            If (If(Request("originaluploadedfile"), "")).Trim() = "null" OrElse (If(Request("originaluploadedfile"), "")).Trim() = "undefined" Then
                Throw New Exception("er_inserisciallegato")
            End If
            ' When INCLUDIALLEGATI is present, its value must parse as a Boolean. Any other text
            ' throws here and the routine returns er_inserisciallegato.
            If ListaParametri.ContainsKey("INCLUDIALLEGATI") AndAlso Boolean.Parse(ListaParametri("INCLUDIALLEGATI")) AndAlso Request("tipodocumento") = "ALLEGATOOFFERTA" Then
                Dim Resp As Boolean = FunzioniFattureProforma.InserisciAllegatoProforma(Request("chiavefattura"), If(Request("descrizione"), ""), If(Request("numero"), ""),
                                                                        If(Request("datadocumento"), ""), Request("tipodocumento"),
                                                                        Request("originaluploadedfile"), Request("tempfile"))
                If Not Resp Then
                    Throw New Exception("er_inserisciallegatoproforma")
                End If
            Else
                Dim Resp As Boolean = FunzioniFattureProforma.InserisciAllegatoProforma(Request("chiavefattura"), If(Request("descrizione"), ""), If(Request("numero"), ""),
                                                       If(Request("datadocumento"), ""), Request("tipodocumento"),
                                                       Request("originaluploadedfile"), Request("tempfile"))
                If Not Resp Then
                    Throw New Exception("er_InserisciAllegatoProforma")
                End If
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_inserisciallegato"
        End Try
    End Function

#End Region

End Class
