' Handles the invoice line-note actions and the attachment window of the OperazioniFatture user
' control, reading every input from Request. Note operations call FunzioniFattureVendita. On
' success they add a SCRIPT control that reloads the notes window through AjaxExecute; on failure
' they log the error and move to the invoice card or the transit area with an error key.
' GeneraWindowOperazioniAllegati renders the attachment window and hands the form to
' GeneraWindowOperazioniAllegati_Tabella and its header builder. Client script in the form
' re-posts the field values, the encrypted temp path and the client variable OriginalUploadedFile.
' ControllaAllegaDocumento checks those posted values and InserisciAllegato stores the attachment;
' both return an empty string on success and a message key otherwise.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.web.UI.HTMLControls

Imports TelnoVan
Imports ControlliGrafici

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Builds the AJAX query string for the gestiscinoteriga action and emits it as an inline
    ''' SCRIPT that reloads the notes window into the container named by container2. Request values
    ''' are JavaScript-string-encoded because the whole url ends up inside a single-quoted JS
    ''' literal. Informazioni is appended as passed; every caller here passes "".
    ''' </summary>
    Private Sub RicaricaWindowNoteRiga(ByVal Informazioni As String, ByVal RicaricaNota As Boolean)
        Try
            Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")

            Dim url As String

            url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            url = url & "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))

            url = url & "&azione=gestiscinoteriga"
            url = url & "&chiaveriga=" & HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
            url = url & "&informazioni=" & Informazioni
            ' When RicaricaNota is set and a non-blank nota was posted, the text is sent again.
            ' The fragment closes the JS literal, calls encodeURIComponent in the browser on the
            ' escaped text and reopens the literal. For example, nota a&b becomes &nota='+
            ' encodeURIComponent('a&b') +', so the ampersand is encoded on the client and does not
            ' split the query string.
            If RicaricaNota AndAlso (Request("nota") & "").Trim <> "" Then
                url = url & "&nota='+ encodeURIComponent('" & HttpUtility.JavaScriptStringEncode((Request("nota") & "").Trim) & "') +'"
            End If
            ' GeneraUrl receives the finished url before it is embedded. This method passes the
            ' flags True, False, True, while the in-transit variant passes True, True, False.
            GeneraUrl(url, True, False, True)

            ' The url is wrapped in single quotes here, which is why the spliced fragments above
            ' begin and end with a quote.
            Script.InnerHtml = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            Me.Controls.Add(Script)

        Catch ex As Exception
            ' Errors are only logged; no script is added, so the window is not refreshed.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors RicaricaWindowNoteRiga but targets the gestiscinoterigaintransito action and passes
    ''' a different flag set to GeneraUrl. When the query string changes, the two methods must be
    ''' kept in step.
    ''' </summary>
    Private Sub RicaricaWindowNoteRigaInTransito(ByVal Informazioni As String, ByVal RicaricaNota As Boolean)
        Try
            Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")

            Dim url As String

            url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            url = url & "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))

            url = url & "&azione=gestiscinoterigaintransito"
            url = url & "&chiaveriga=" & HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
            url = url & "&informazioni=" & Informazioni
            If RicaricaNota AndAlso (Request("nota") & "").Trim <> "" Then
                url = url & "&nota='+ encodeURIComponent('" & HttpUtility.JavaScriptStringEncode((Request("nota") & "").Trim) & "') +'"
            End If
            GeneraUrl(url, True, True, False)

            Script.InnerHtml = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            Me.Controls.Add(Script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a note to a line held in the transit area. riportanotasufattura goes through
    ''' Boolean.Parse, so a missing or non-Boolean value throws and ends in the Catch, just like a
    ''' failed insert.
    ''' </summary>
    Private Sub InserisciNotaRigaInTransito()
        Try
            If Not FunzioniFattureVendita.InserisciNotaRigaInTransito(Request("chiaveriga"), HttpUtility.UrlDecode(Request("nota")), PWKernel.FunzioniCommenti.TipoNota.Fattura, Boolean.Parse(Request("riportanotasufattura"))) Then
                ' The thrown key only reaches the log. The user is redirected with
                ' er_inseriscinotariga by the Catch below.
                Throw New Exception("er_InserisciNotaRigaInTransito")
            Else
                ' An empty Informazioni and RicaricaNota False reload the window without echoing
                ' the saved text back into the request.
                RicaricaWindowNoteRigaInTransito("", False)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_inseriscinotariga")
        End Try
    End Sub

    ''' <summary>
    ''' Updates the transit note identified by chiavenota. riportanotasufattura is parsed as in the
    ''' insert, so an invalid value also leads to the er_modificanotariga redirect.
    ''' </summary>
    Private Sub ModificaNotaRigaInTransito()
        Try
            If Not FunzioniFattureVendita.ModificaNotaRigaInTransito(Request("chiavenota"), Request("nota"), Boolean.Parse(Request("riportanotasufattura"))) Then
                Throw New Exception("er_ModificaNotaRigaInTransito")
            Else
                RicaricaWindowNoteRigaInTransito("", False)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_modificanotariga")
        End Try
    End Sub

    Private Sub EliminaNotaRigaInTransito()
        Try

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_eliminanotariga")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a note on a line of a saved invoice, tied to both chiaveriga and chiavefattura. The
    ''' note text is URL-decoded first. On failure the user returns to the invoice card through
    ''' VaiSchedaFattura rather than to the transit area.
    ''' </summary>
    Private Sub InserisciNotaRiga()
        Try
            If Not FunzioniFattureVendita.InserisciNotaRigaFattura(Request("chiaveriga"), Request("chiavefattura"), HttpUtility.UrlDecode(Request("nota")), PWKernel.FunzioniCommenti.TipoNota.Fattura, Request("riportanotasufattura")) Then
                Throw New Exception("er_InserisciNotaRigaOrdine")
            Else
                RicaricaWindowNoteRiga("", False)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_inseriscinotariga")
        End Try
    End Sub

    ''' <summary>
    ''' Edits a saved invoice line note by chiavenota, decoding the URL-encoded text first. Success
    ''' and failure follow the same reload-or-redirect pattern as the insert.
    ''' </summary>
    Private Sub ModificaNotaRiga()
        Try
            If Not FunzioniFattureVendita.ModificaNotaRigaFattura(Request("chiavenota"), HttpUtility.UrlDecode(Request("nota")), Request("riportanotasufattura")) Then
                Throw New Exception("er_ModificaNotaRigaFattura")
            Else
                RicaricaWindowNoteRiga("", False)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_modificanotariga")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a saved note by chiavenota, passing True as the second argument to
    ''' EliminaNotaRigaFattura. It then reloads the notes window so the list reflects the deletion.
    ''' </summary>
    Private Sub EliminaNotaRiga()
        Try
            If Not FunzioniFattureVendita.EliminaNotaRigaFattura(Request("chiavenota"), True) Then
                Throw New Exception("er_EliminaNotaRigaFattura")
            Else
                RicaricaWindowNoteRiga("", False)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_eliminanotariga")
        End Try
    End Sub


#Region "Allegati"
    ''' <summary>
    ''' Assembles the attachment window. It adds the window, two keyboard managers and two container
    ''' DIVs, in that order, as children of this control.
    ''' </summary>
    Private Sub GeneraWindowOperazioniAllegati()
        Try
            ' The id windowuploaddocumento is shared with the keyboard manager, the close script
            ' and every AjaxExecute call in the form, so all of them must change together.
            Dim Window As New WebWindow.WebWindow(Login, "windowuploaddocumento", True, Request("container2"))

            If Language.ContainsKey("uploaddocumento") Then
                Window.Title = Language("uploaddocumento")
            Else
                Window.Title = "uploaddocumento"
            End If
            Window.Width = 600
            Window.Height = 350
            GeneraWindowOperazioniAllegati_Tabella(Window)
            ' On close, the window switches off the action and function key lists registered
            ' below. It also resets the client globals OriginalUploadedFile and
            ' OriginalUploadedFileType when they exist, so a later opening does not see a
            ' previously chosen file.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');"
            Window.OnCloseWindow &= "if(typeof OriginalUploadedFile != 'undefined'){ if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}"
            Window.OnCloseWindow &= "if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}"

            Me.Controls.Add(Window)

            Dim KeyboardWindow As New ControlliGrafici.KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListAction, "windowuploaddocumento")
            Me.Controls.Add(KeyboardWindow)

            Dim KeyboardTool As New ControlliGrafici.KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowuploaddocumento")
            Me.Controls.Add(KeyboardTool)

            ' Container4 and Container5 are the targets that the document-type popup and the date
            ' picker address as ClientID_Container4 and ClientID_Container5. Renaming these IDs
            ' detaches those controls.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the form body. Url is assembled once and reused by the upload control and the confirm
    ''' button. Its quote-delimited fragments are JavaScript evaluated at click time, so the posted
    ''' values are whatever the fields hold then, not the values at render time.
    ''' </summary>
    Private Sub GeneraWindowOperazioniAllegati_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowOperazioniAllegati_Tabella_Intestazione(Window)

            Dim Url As String
            Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url = Url & "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url = Url & "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' Reads the popup's hidden field and the descrizione and numero text boxes by the
            ' ClientID_ prefix, matching the IDs given to those controls further down. descrizione
            ' and numero are URI-encoded; the type is not.
            Url = Url & "&tipodocumento='+ $('" & Me.ClientID & "_tipodocumento_Hidden').value +'"
            Url = Url & "&descrizione='+ encodeURIComponent($('" & Me.ClientID & "_descrizione').value) +'"
            Url = Url & "&numero='+ encodeURIComponent($('" & Me.ClientID & "_numero').value) +'"
            ' GetValueRequest supplies a JS expression for the date picker's current value,
            ' spliced in the same way as the other fields.
            Url = Url & "&datadocumento='+ " & SelezionaData.SelezionaData.GetValueRequest(Me.ClientID, "datadocumento") & " +'"

            GeneraUrl(Url, False, False, True)

            Dim Tabella As New Table
            Tabella.CssClass = "SmallPadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "PadCell"

            Dim TabellaCampi As New Table
            TabellaCampi.CssClass = "WhiteTable"

            Dim RigaCampi As New TableRow
            Dim CellaCampi As New TableCell
            CellaCampi.CssClass = "BlueCell"
            CellaCampi.Width = Unit.Percentage(30)
            If Language.ContainsKey("tipodocumento") Then
                CellaCampi.Text = Language("tipodocumento")
            Else
                CellaCampi.Text = "tipodocumento"
            End If
            RigaCampi.Cells.Add(CellaCampi)

            CellaCampi = New TableCell
            ' Autocomplete starts after one character and allows a single selection. The current
            ' value comes from the request, so the choice survives the round trip after an upload.
            Dim ControlloTipoDocumento As New PopUpRicerca.PopupRicerca(Login, "tipodocumento", "an_tipidoc", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            ControlloTipoDocumento.Width = Unit.Percentage(98)
            ControlloTipoDocumento.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            ControlloTipoDocumento.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            ControlloTipoDocumento.Value = Request("tipodocumento")
            CellaCampi.Controls.Add(ControlloTipoDocumento)
            RigaCampi.Cells.Add(CellaCampi)

            TabellaCampi.Rows.Add(RigaCampi)

            RigaCampi = New TableRow
            CellaCampi = New TableCell
            CellaCampi.CssClass = "BlueCell"
            CellaCampi.Width = Unit.Percentage(30)
            If Language.ContainsKey("descrizione") Then
                CellaCampi.Text = Language("descrizione")
            Else
                CellaCampi.Text = "descrizione"
            End If
            RigaCampi.Cells.Add(CellaCampi)
            CellaCampi = New TableCell
            CellaCampi.VerticalAlign = VerticalAlign.Top
            Dim txtdescrizione As New TextBox
            txtdescrizione.Width = Unit.Percentage(96)
            txtdescrizione.Text = Request("descrizione")
            txtdescrizione.CssClass = "InputWhite"
            txtdescrizione.ID = "descrizione"
            CellaCampi.Controls.Add(txtdescrizione)
            RigaCampi.Cells.Add(CellaCampi)
            TabellaCampi.Rows.Add(RigaCampi)

            RigaCampi = New TableRow
            CellaCampi = New TableCell
            CellaCampi.CssClass = "BlueCell"
            CellaCampi.Width = Unit.Percentage(30)
            If Language.ContainsKey("numero") Then
                CellaCampi.Text = Language("numero")
            Else
                CellaCampi.Text = "numero"
            End If
            RigaCampi.Cells.Add(CellaCampi)
            CellaCampi = New TableCell
            CellaCampi.VerticalAlign = VerticalAlign.Top
            Dim txtnumero As New TextBox
            txtnumero.Width = Unit.Percentage(96)
            txtnumero.Text = Request("numero")
            txtnumero.CssClass = "InputWhite"
            txtnumero.ID = "numero"
            CellaCampi.Controls.Add(txtnumero)
            RigaCampi.Cells.Add(CellaCampi)
            TabellaCampi.Rows.Add(RigaCampi)

            RigaCampi = New TableRow
            CellaCampi = New TableCell
            CellaCampi.CssClass = "BlueCell"
            CellaCampi.Width = Unit.Percentage(30)
            If Language.ContainsKey("datadocumento") Then
                CellaCampi.Text = Language("datadocumento")
            Else
                CellaCampi.Text = "datadocumento"
            End If
            RigaCampi.Cells.Add(CellaCampi)
            CellaCampi = New TableCell
            CellaCampi.VerticalAlign = VerticalAlign.Top
            Dim sd As New SelezionaData.SelezionaData(Login, "datadocumento", Me.ClientID & "_Container5", False)
            ' A valid posted date is kept; otherwise the picker starts at today, formatted as
            ' yyyyMMdd.
            If Utility.IsDate(Request("datadocumento") & "") Then
                sd.Parse(Request("datadocumento"))
            Else
                sd.Parse(Date.Now.ToString("yyyyMMdd"))
            End If
            CellaCampi.Controls.Add(sd)
            RigaCampi.Cells.Add(CellaCampi)
            TabellaCampi.Rows.Add(RigaCampi)

            ' Only the inserisciallegato action shows the upload control. Any other action gets
            ' just a confirm button that carries the attachment keys.
            If (Request("azione") & "" = "inserisciallegato") Then
                RigaCampi = New TableRow
                CellaCampi = New TableCell
                CellaCampi.ColumnSpan = 2

                Dim CaratteriValidi As Boolean = False

                ' A file name is present only after an upload round. The browser can send the
                ' literal text undefined or null from an unset JS variable, so both count as
                ' absent.
                If Request("originaluploadedfile") & "" <> "" AndAlso Request("originaluploadedfile") & "" <> "undefined" AndAlso Request("originaluploadedfile") & "" <> "null" Then
                    ' Temp is the bare file name without folder or extension. For
                    ' C:\docs\fattura.pdf, the last backslash is at 7 and the last dot at 15, so
                    ' Substring(8, 15-7-1) gives fattura. With no dot after the last backslash,
                    ' the end falls back to the full length; with no backslash, the start is 0.
                    Dim Temp As String = (Request("originaluploadedfile") & "").ToString.Substring((Request("originaluploadedfile") & "").LastIndexOf("\") + 1, If((Request("originaluploadedfile") & "").LastIndexOf(".") > (Request("originaluploadedfile") & "").LastIndexOf("\"), (Request("originaluploadedfile") & "").LastIndexOf("."), (Request("originaluploadedfile") & "").Length) - (Request("originaluploadedfile") & "").LastIndexOf("\") - 1)

                    ' Each render creates a fresh temp name from a timestamp and a 32-hex-digit
                    ' GUID, so repeated uploads get distinct file names.
                    Dim TempFileNameURL As String = "temp_" & Date.Now.ToString("yyyMMddhhmmss") & "_" & System.Guid.NewGuid().ToString("N") & ".tmp"
                    Dim TempFileName As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.FatturePATH, "GENERIC", "", "", 0, "") & TempFileNameURL
                    Dim UpLoadFile As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, TempFileNameURL, False)
                    UpLoadFile.Width = 300
                    Dim Url__1 As String = Url
                    ' The full server path reaches the client only after encryption by CryptData
                    ' and comes back as tempfile. OriginalUploadedFile is the client global that
                    ' holds the chosen file name.
                    Url__1 = Url__1 & "&tempfile=" & Utility.CryptData(TempFileName)
                    Url__1 = Url__1 & "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                    ' The upload callback posts the same azione with the encrypted path and the
                    ' file name but without confermato. Only the confirm button adds
                    ' confermato=true.
                    UpLoadFile.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & Url__1 & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowuploaddocumento')"
                    CellaCampi.Controls.Add(UpLoadFile)
                    ' CaratteriValidi becomes True when ValidateString with NON_ACCETTATI changes
                    ' the name or when ControlloCaratteriAllegati rejects it. True adds the red
                    ' warning row below; it does not remove the confirm button.
                    If Temp <> Utility.ValidateString(Temp, TelnoVan.TelnoVan.MatchType.NON_ACCETTATI) OrElse Not Utility.ControlloCaratteriAllegati(Temp) Then
                        CaratteriValidi = True
                    End If
                Else
                    ' With no file chosen yet, the same upload control is built, but without the
                    ' character check and without the confirm button.
                    Dim TempFileNameURL As String = "temp_" & Date.Now.ToString("yyyMMddhhmmss") & "_" & System.Guid.NewGuid().ToString("N") & ".tmp"
                    Dim TempFileName As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.FatturePATH, "GENERIC", "", "", 0, "") & TempFileNameURL
                    Dim UpLoadFile As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, TempFileNameURL, False)
                    UpLoadFile.Width = 300
                    Dim Url__1 As String = Url
                    Url__1 = Url__1 & "&tempfile=" & Utility.CryptData(TempFileName)
                    Url__1 = Url__1 & "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                    UpLoadFile.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & Url__1 & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowuploaddocumento')"
                    CellaCampi.Controls.Add(UpLoadFile)
                End If
                RigaCampi.Cells.Add(CellaCampi)
                TabellaCampi.Rows.Add(RigaCampi)

                If CaratteriValidi Then
                    RigaCampi = New TableRow
                    CellaCampi = New TableCell
                    CellaCampi.CssClass = "BlueCell"
                    CellaCampi.Width = Unit.Percentage(30)
                    RigaCampi.Cells.Add(CellaCampi)
                    CellaCampi = New TableCell
                    CellaCampi.Width = Unit.Percentage(85)
                    CellaCampi.CssClass = "RedCell"
                    If Language.ContainsKey("attenzionepresenticaratterinonconsentitinelnomefile") Then
                        CellaCampi.Text = Language("attenzionepresenticaratterinonconsentitinelnomefile")
                    Else
                        CellaCampi.Text = "attenzionepresenticaratterinonconsentitinelnomefile"
                    End If
                    RigaCampi.Cells.Add(CellaCampi)

                    TabellaCampi.Rows.Add(RigaCampi)
                End If

                ' The confirm button appears only once a file name is known. It forwards the
                ' tempfile already received instead of creating a new one.
                If Request("originaluploadedfile") & "" <> "" AndAlso Request("originaluploadedfile") & "" <> "undefined" AndAlso Request("originaluploadedfile") & "" <> "null" Then
                    RigaCampi = New TableRow
                    CellaCampi = New TableCell
                    CellaCampi.ColumnSpan = 2
                    CellaCampi.HorizontalAlign = HorizontalAlign.Right
                    Dim ButtonConferma As New HtmlControls.HtmlInputButton
                    ButtonConferma.ID = "ButtonConferma"
                    ButtonConferma.Attributes.Add("class", "ButtonBlue")
                    Url &= "&tempfile=" & HttpUtility.JavaScriptStringEncode(Request("tempfile"))
                    Url &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                    ' The button posts with confermato=true and then clears the
                    ' OriginalUploadedFile globals, mirroring the window's close script.
                    ButtonConferma.Attributes.Add("onclick", ("DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & Url & "&confermato=true','" _
                                & (HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowuploaddocumento');") _
                                & ("if(typeof OriginalUploadedFile != 'undefined'){") _
                                & ("if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}") _
                                & ("if(typeof OriginalUploadedFileType != 'undefined'){") _
                                & ("if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}")))
                    If Language.ContainsKey("uploaddocumento") Then
                        ButtonConferma.Value = Language("uploaddocumento")
                    Else
                        ButtonConferma.Value = "uploaddocumento"
                    End If
                    CellaCampi.Controls.Add(ButtonConferma)
                    RigaCampi.Cells.Add(CellaCampi)

                    TabellaCampi.Rows.Add(RigaCampi)
                End If
            Else
                ' Edit branch: no file is uploaded. chiaveallegato and chiavedocumento identify
                ' the record, and the button is labelled conferma.
                RigaCampi = New TableRow
                CellaCampi = New TableCell
                CellaCampi.ColumnSpan = 2
                CellaCampi.HorizontalAlign = HorizontalAlign.Right
                Dim ButtonConferma As New HtmlControls.HtmlInputButton
                ButtonConferma.ID = "ButtonConferma"
                ButtonConferma.Attributes.Add("class", "ButtonBlue")
                Url &= "&chiaveallegato=" & HttpUtility.JavaScriptStringEncode(Request("chiaveallegato"))
                Url &= "&chiavedocumento=" & HttpUtility.JavaScriptStringEncode(Request("chiavedocumento"))
                ButtonConferma.Attributes.Add("onclick", ("DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & Url & "&confermato=true','" _
                            & (HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowuploaddocumento');") _
                            & ("if(typeof OriginalUploadedFile != 'undefined'){") _
                            & ("if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}") _
                            & ("if(typeof OriginalUploadedFileType != 'undefined'){") _
                            & ("if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}")))
                If Language.ContainsKey("conferma") Then
                    ButtonConferma.Value = Language("conferma")
                Else
                    ButtonConferma.Value = "conferma"
                End If
                CellaCampi.Controls.Add(ButtonConferma)
                RigaCampi.Cells.Add(CellaCampi)

                TabellaCampi.Rows.Add(RigaCampi)
            End If
            Cella.Controls.Add(TabellaCampi)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header row: a 60-pixel icon cell and a title cell spanning two columns. It is
    ''' added to the window before the form table, so it renders above it.
    ''' </summary>
    Private Sub GeneraWindowOperazioniAllegati_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim Riga As New TableRow
            Dim Cella As New TableCell

            Cella.Width = Unit.Pixel(60)

            Dim Immagine As New HtmlControls.HtmlGenericControl("DIV")
            Immagine.Attributes.Add("Class", "IconDiv Allegato")
            Cella.Controls.Add(Immagine)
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

    ''' <summary>
    ''' Checks the posted attachment fields in a fixed order and returns the first failing message
    ''' key, or "" when all checks pass. Any exception yields er_erroregenerico.
    ''' </summary>
    Private Function ControllaAllegaDocumento() As String
        Try

            If (Request("tipodocumento") & "").Trim = "" Then
                Return "er_tipodocumentoobbligatorio"
            End If
            ' Either descrizione or numero is enough; the check fails only when both are blank.
            If (Request("descrizione") & "").Trim = "" AndAlso (Request("numero") & "").Trim = "" Then
                Return "er_descrizioneobbligatorio"
            End If
            If Not Utility.IsDate(Request("datadocumento")) Then
                Return "er_datadocumentoobbligatorio"
            End If

            ' A file is required only when inserting. The literals null and undefined count as
            ' missing, as in the form builder.
            If (Request("azione") & "").Trim = "inserisciallegato" Then
                If (Request("originaluploadedfile") & "").Trim = "" OrElse (Request("originaluploadedfile") & "").Trim = "null" OrElse (Request("originaluploadedfile") & "").Trim = "undefined" Then
                    Return "at_nessunallegato"
                End If
            End If

            ' The extension check runs for type immagine, compared case-insensitively, on every
            ' action except modificaallegato. For example, C:\img\logo.png gives .png, and png
            ' goes to IsImage. A name with no dot after the last backslash yields "", and that
            ' empty string is what gets checked.
            If (Request("tipodocumento") & "").ToString.ToLower = "immagine" AndAlso (Request("azione") & "").Trim <> "modificaallegato" Then
                Dim Temp As String = Request("originaluploadedfile") & ""
                Dim Estensione As String = If(Temp.LastIndexOf(".") > Temp.LastIndexOf("\"), Temp.Substring(Temp.LastIndexOf("."), Temp.Length - Temp.LastIndexOf(".")), "")
                If Not TelnoVan.TelnoVan.IsImage(Estensione.TrimStart("."c)) Then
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
    ''' Stores the uploaded attachment for invoice chiavefattura from the temp file and returns ""
    ''' on success. Missing fields return er_inserisciallegato directly. Names equal to null or
    ''' undefined, and a failed store, throw instead; the Catch logs them and returns the same key.
    ''' </summary>
    Private Function InserisciAllegato() As String
        Try
            If (Request("chiavefattura") & "").Trim = "" OrElse (Request("originaluploadedfile") & "").Trim = "" OrElse (Request("tipodocumento") & "").Trim = "" OrElse (Request("tempfile") & "").Trim = "" Then
                Return "er_inserisciallegato"
            End If

            If (Request("originaluploadedfile") & "").Trim = "null" OrElse (Request("originaluploadedfile") & "").Trim = "undefined" Then
                Throw New Exception("er_inserisciallegato")
            End If


            ' INCLUDIALLEGATI is read through Boolean.Parse, so any text other than a Boolean
            ' literal raises an exception and ends in er_inserisciallegato. tipodocumento is
            ' compared case-sensitively with ALLEGATOOFFERTA.
            If ListaParametri.ContainsKey("INCLUDIALLEGATI") AndAlso Boolean.Parse(ListaParametri("INCLUDIALLEGATI")) AndAlso Request("tipodocumento") = "ALLEGATOOFFERTA" Then
                If Not FunzioniFattureVendita.InserisciAllegato(Request("chiavefattura"), Request("descrizione") & "", Request("numero") & "", Request("datadocumento") & "", Request("tipodocumento"), Request("originaluploadedfile"), Request("tempfile")) Then
                    Throw New Exception("er_inserisciallegato")
                End If
            Else
                If Not FunzioniFattureVendita.InserisciAllegato(Request("chiavefattura"), Request("descrizione") & "", Request("numero") & "", Request("datadocumento") & "", Request("tipodocumento"), Request("originaluploadedfile"), Request("tempfile")) Then
                    Throw New Exception("er_inserisciallegato")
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
