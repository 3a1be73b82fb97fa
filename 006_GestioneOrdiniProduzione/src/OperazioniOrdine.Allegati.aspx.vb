' Builds and runs the attachment dialog for an order. GeneraWindowOperazioniAllegati creates a
' popup window, its two keyboard managers and two empty DIVs that the document-type search and the
' date picker are pointed at. It then hands the form content to
' GeneraWindowOperazioniAllegati_Tabella, which draws a header table and the field rows. The
' form's buttons post back through AjaxExecute with a URL that carries the field values read on
' the client, and each render refills the fields from request parameters. ControllaAllegaDocumento
' validates those parameters and returns a message key or an empty string, while
' InserisciAllegato, ModificaAllegato and EliminaAllegato pass them to FunzioniOrdiniProduzione.
' VisualizzaAllegato turns a stored attachment into a file path and opens it through
' fileviewer.aspx in a new browser window.
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl


#Region "Allegati"

    ''' <summary>
    ''' The names 'windowuploaddocumento' and 'toolwindowuploaddocumento' tie together the window,
    ''' its OnCloseWindow script and the two keyboard managers, so they must be changed together.
    ''' Any exception is logged and the rest of the dialog is not added.
    ''' </summary>
    Private Sub GeneraWindowOperazioniAllegati()
        Try
            ' The window is placed in the client element named by the container2 request
            ' parameter, and the button scripts send their AJAX results to that same container.
            Dim Window As New WebWindow.WebWindow(Login, "windowuploaddocumento", True, Request("container2"))
            ' A missing translation falls back to the raw key, a pattern repeated for every label
            ' in this file.
            If Language.ContainsKey("uploaddocumento") Then
                Window.Title = Language.Item("uploaddocumento")
            Else
                Window.Title = "uploaddocumento"
            End If
            Window.Width = 600
            Window.Height = 230
            ' The form is filled before the window is added to Controls, so the table is already a
            ' child when the window renders.
            GeneraWindowOperazioniAllegati_Tabella(Window)
            ' Closing the window switches off both key lists that are registered below under the
            ' same IDs.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');"
            Me.Controls.Add(Window)

            ' Nothing is cast to the list type only to select the constructor overload, so no
            ' buttons are passed in.
            Dim KeyboardManagerAction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowuploaddocumento")
            Me.Controls.Add(KeyboardManagerAction)
            Dim KeyboardManagerFunction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowuploaddocumento")
            Me.Controls.Add(KeyboardManagerFunction)

            ' Container4 and Container5 are empty DIVs whose client IDs, prefixed with this
            ' control's ClientID, are passed to PopupRicerca and SelezionaData in the form, so
            ' both must exist in the page even though they hold nothing here.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            ' The variable is reused for the second DIV, and the first one stays on the page
            ' because it was already added.
            Container4 = New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container5"
            Me.Controls.Add(Container4)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the form: the header, rows for document type, description, number and date, and then
    ''' either the upload row with an optional confirm button (insert) or a confirm button that
    ''' carries the attachment keys (edit).
    ''' </summary>
    Private Sub GeneraWindowOperazioniAllegati_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowOperazioniAllegati_Tabella_Intestazione(Window)

            ' Url is half server text and half JavaScript: each '+ ... +' piece closes and reopens
            ' a single-quoted JS string, so it only works when embedded inside AjaxExecute('...')
            ' as done below. Server values are escaped with ParametroUrl, and client values are
            ' read at click time from the field IDs created in this method.
            Dim Url As String = "app=" & ParametroUrl(Request("app"))
            Url &= "&page=" & ParametroUrl(Request("page"))
            Url &= "&azione=" & ParametroUrl(Request("azione"))
            Url &= "&tipodocumento='+ $('" & Me.ClientID & "_tipodocumento_Hidden').value +'"
            Url &= "&descrizione='+ encodeURIComponent($('" & Me.ClientID & "_descrizione').value) +'"
            Url &= "&numero='+ encodeURIComponent($('" & Me.ClientID & "_numero').value) +'"
            ' The date is rebuilt as yyyyMMdd from the picker's three parts, each padded by
            ' PadLeftNumber, so month 3 becomes "03" and day 7 becomes "07".
            Url &= "&datadocumento='+PadLeftNumber($('" & Me.ClientID & "_datadocumento_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_datadocumento_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_datadocumento_Giorno').value,2)+'"
            Url &= "&chiaveordine=" & ParametroUrl(Request("chiaveordine"))
            GeneraUrl(Url, True, True, False)

            Dim Table As New Table
            Table.CssClass = "SmallPadTable"
            Table.Width = Unit.Percentage(100)
            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.CssClass = "PadCell"
            Dim Table2 As New Table
            Table2.CssClass = "WhiteTable"
            Dim Row2 As New TableRow
            Dim Cell2 As New TableCell
            Cell2.CssClass = "BlueCell"
            Cell2.Width = Unit.Percentage(30)
            If Language.ContainsKey("tipodocumento") Then
                Cell2.Text = Language.Item("tipodocumento")
            Else
                Cell2.Text = "tipodocumento"
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New TableCell
            ' The client URL reads the selected value from <ClientID>_tipodocumento_Hidden, so the
            ' name given here must stay 'tipodocumento'.
            Dim TipoDocumento As New PopUpRicerca.PopupRicerca(Login, "tipodocumento", "an_tipidoc", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            TipoDocumento.Width = Unit.Percentage(98)
            TipoDocumento.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            TipoDocumento.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            ' Prefilled from the request so the choice survives each AJAX reload of the window.
            TipoDocumento.Value = Request("tipodocumento")
            Cell2.Controls.Add(TipoDocumento)
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            Row2 = New TableRow
            Cell2 = New TableCell
            Cell2.CssClass = "BlueCell"
            Cell2.Width = Unit.Percentage(30)
            If Language.ContainsKey("descrizione") Then
                Cell2.Text = Language.Item("descrizione")
            Else
                Cell2.Text = "descrizione"
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New TableCell
            Cell2.VerticalAlign = VerticalAlign.Top
            Dim TextDescrizione As New TextBox
            TextDescrizione.Width = Unit.Percentage(96)
            TextDescrizione.Text = Request("descrizione")
            TextDescrizione.CssClass = "InputWhite"
            ' The IDs 'descrizione' and 'numero' are what the client URL reads as
            ' <ClientID>_descrizione and <ClientID>_numero.
            TextDescrizione.ID = "descrizione"
            Cell2.Controls.Add(TextDescrizione)
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            Row2 = New TableRow
            Cell2 = New TableCell
            Cell2.CssClass = "BlueCell"
            Cell2.Width = Unit.Percentage(30)
            If Language.ContainsKey("numero") Then
                Cell2.Text = Language.Item("numero")
            Else
                Cell2.Text = "numero"
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New TableCell
            Cell2.VerticalAlign = VerticalAlign.Top
            Dim TextNumero As New TextBox
            TextNumero.Width = Unit.Percentage(96)
            TextNumero.Text = Request("numero")
            TextNumero.CssClass = "InputWhite"
            TextNumero.ID = "numero"
            Cell2.Controls.Add(TextNumero)
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            Row2 = New TableRow
            Cell2 = New TableCell
            Cell2.CssClass = "BlueCell"
            Cell2.Width = Unit.Percentage(30)
            If Language.ContainsKey("datadocumento") Then
                Cell2.Text = Language.Item("datadocumento")
            Else
                Cell2.Text = "datadocumento"
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New TableCell
            Cell2.VerticalAlign = VerticalAlign.Top
            Dim SelezionaData As New SelezionaData.SelezionaData(Login, "datadocumento", Me.ClientID & "_Container5", False)
            ' Appending an empty string turns a missing parameter into "" before the check, and
            ' when the value is not a valid date the picker starts on today's date in yyyyMMdd
            ' form.
            If Utility.IsDate(Request("datadocumento") & "") Then
                SelezionaData.Parse(Request("datadocumento"))
            Else
                SelezionaData.Parse(Date.Now.ToString("yyyyMMdd"))
            End If
            Cell2.Controls.Add(SelezionaData)
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            ' Only the insert action shows the file upload, and every other action takes the else
            ' branch with the edit confirm button.
            If Request("azione") & "" = "inserisciallegato" Then
                Row2 = New TableRow
                Cell2 = New TableCell
                Cell2.ColumnSpan = 2
                Dim mostrasplittacaratteri As Boolean = False
                ' The client can send the literal text 'undefined' or 'null' when its
                ' OriginalUploadedFile variable is unset, so those count as no file, just like an
                ' empty value.
                If Request("originaluploadedfile") & "" <> "" AndAlso Request("originaluploadedfile") & "" <> "undefined" AndAlso Request("originaluploadedfile") & "" <> "null" Then
                    ' Nomefile is the base name without folder or extension. It starts after the
                    ' last backslash and ends at the last dot only if that dot follows the
                    ' backslash. Example: C:\docs\report.v2.pdf gives start 8 and length 17-7-1=9,
                    ' so "report.v2". C:\my.dir\file gives "file", because its dot comes before
                    ' the last backslash and the end becomes the full length.
                    Dim Nomefile As String = (Request("originaluploadedfile") & "").ToString.Substring((Request("originaluploadedfile") & "").LastIndexOf("\") + 1, If((Request("originaluploadedfile") & "").LastIndexOf(".") > (Request("originaluploadedfile") & "").LastIndexOf("\"), (Request("originaluploadedfile") & "").LastIndexOf("."), (Request("originaluploadedfile") & "").Length) - (Request("originaluploadedfile") & "").LastIndexOf("\") - 1)
                    ' The temp file name comes from the current time: the full server path is
                    ' encrypted into the reload URL, while IdFile, the bare name, goes to the
                    ' upload control.
                    Dim PathFileTemp As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERICO, "GENERIC", "", "", 0, "") & "temp_" & Date.Now.ToString("yyyMMddhhmmss") & ".tmp"
                    Dim IdFile As String = "temp_" & Date.Now.ToString("yyyMMddhhmmss") & ".tmp"
                    Dim Upload As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, IdFile, False)
                    Upload.Width = 300
                    Dim UrlReload As String = Url
                    UrlReload &= "&tempfile=" & Utility.CryptData(PathFileTemp)
                    UrlReload &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                    ' After an upload the window's key lists are switched off and the form is
                    ' posted again to the same container with the encrypted temp path and the
                    ' client's original file name, so the next render takes the branch that has a
                    ' file name and adds the confirm button.
                    Upload.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & UrlReload & "','" & ParametroScript("container2") & "','POST','windowuploaddocumento')"
                    Cell2.Controls.Add(Upload)

                    ' The warning row is flagged when ValidateString in mode 9 changes the name or
                    ' when ControlloCaratteriAllegati rejects it. The confirm button is still
                    ' built.
                    If (Nomefile <> Utility.ValidateString(Nomefile, 9) OrElse Not Utility.ControlloCaratteriAllegati(Nomefile)) Then
                        mostrasplittacaratteri = True
                    End If

                Else
                    ' With no file yet, the same upload control is built but no name check runs,
                    ' so the warning row cannot appear.
                    Dim PathFileTemp As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERICO, "GENERIC", "", "", 0, "") & "temp_" & Date.Now.ToString("yyyMMddhhmmss") & ".tmp"
                    Dim IdFile As String = "temp_" & Date.Now.ToString("yyyMMddhhmmss") & ".tmp"
                    Dim Upload As New FileUpload.FileUpload(Login, "UpLoad", Me.ID, IdFile, False)
                    Upload.Width = 300
                    Dim UrlReload As String = Url
                    UrlReload &= "&tempfile=" & Utility.CryptData(PathFileTemp)
                    UrlReload &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                    Upload.OnUpload = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & UrlReload & "','" & ParametroScript("container2") & "','POST','windowuploaddocumento')"
                    Cell2.Controls.Add(Upload)
                End If
                Row2.Cells.Add(Cell2)
                Table2.Rows.Add(Row2)

                ' The warning row has an empty label cell that keeps the two-column layout,
                ' followed by the red message.
                If mostrasplittacaratteri = True Then
                    Dim RowRED As New TableRow
                    Dim Cell2white As New TableCell
                    Cell2white.CssClass = "BlueCell"
                    Cell2white.Width = Unit.Percentage(30)
                    RowRED.Cells.Add(Cell2white)
                    Dim Cell2RED As New TableCell
                    Cell2RED.Width = Unit.Percentage(85)
                    Cell2RED.CssClass = "RedCell"
                    If Language.ContainsKey("at_caratterispeciali") Then
                        Cell2RED.Text = Language.Item("at_caratterispeciali")
                    Else
                        Cell2RED.Text = "at_caratterispeciali"
                    End If
                    RowRED.Cells.Add(Cell2RED)
                    Table2.Rows.Add(RowRED)
                End If

                ' This is the same three-way test as above, so the confirm button is offered only
                ' after a file name has come back from the upload.
                If Request("originaluploadedfile") & "" <> "" AndAlso Request("originaluploadedfile") & "" <> "undefined" AndAlso Request("originaluploadedfile") & "" <> "null" Then
                    Row2 = New TableRow
                    Cell2 = New TableCell
                    Cell2.ColumnSpan = 2
                    Cell2.HorizontalAlign = HorizontalAlign.Right
                    Dim Conferma As New HtmlControls.HtmlInputButton
                    Conferma.ID = "ButtonConferma"
                    Conferma.Attributes.Add("class", "ButtonBlue")
                    ' tempfile is taken from the request as the upload reload already encrypted
                    ' it, then escaped for the URL. OriginalUploadedFile is read from the client
                    ' variable at click time.
                    Url &= "&tempfile=" & ParametroUrl(Request("tempfile"))
                    Url &= "&originaluploadedfile='+ encodeURIComponent(OriginalUploadedFile)+'"
                    ' The click sends confermato=true and then clears the client's
                    ' OriginalUploadedFile and OriginalUploadedFileType. The typeof checks keep
                    ' this from failing when those variables were never declared.
                    Conferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & Url & "&confermato=true" & "','" & ParametroScript("container2") & "','POST','windowuploaddocumento');if(typeof OriginalUploadedFile != 'undefined'){if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}")
                    If Language.ContainsKey("uploaddocumento") Then
                        Conferma.Value = Language.Item("uploaddocumento")
                    Else
                        Conferma.Value = "uploaddocumento"
                    End If
                    Cell2.Controls.Add(Conferma)
                    Row2.Cells.Add(Cell2)
                    Table2.Rows.Add(Row2)
                End If
            Else
                ' In edit mode there is no upload, and the confirm button carries the existing
                ' attachment and document keys that ModificaAllegato requires.
                Row2 = New TableRow
                Cell2 = New TableCell
                Cell2.ColumnSpan = 2
                Cell2.HorizontalAlign = HorizontalAlign.Right
                Dim Conferma As New HtmlControls.HtmlInputButton
                Conferma.ID = "ButtonConferma"
                Conferma.Attributes.Add("class", "ButtonBlue")
                Url &= "&chiaveallegato=" & ParametroUrl(Request("chiaveallegato"))
                Url &= "&chiavedocumento=" & ParametroUrl(Request("chiavedocumento"))
                Conferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');AjaxExecute('" & Url & "&confermato=true" & "','" & ParametroScript("container2") & "','POST','windowuploaddocumento');if(typeof OriginalUploadedFile != 'undefined'){if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}")
                If Language.ContainsKey("conferma") Then
                    Conferma.Value = Language.Item("conferma")
                Else
                    Conferma.Value = "conferma"
                End If
                Cell2.Controls.Add(Conferma)
                Row2.Cells.Add(Cell2)
                Table2.Rows.Add(Row2)
            End If

            ' The form table is added to the window only at the end, so an exception partway
            ' through leaves the window with just its header.
            Cell.Controls.Add(Table2)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Header table with a 60-pixel icon cell and a localized title cell, added to the window
    ''' before the form table.
    ''' </summary>
    Private Sub GeneraWindowOperazioniAllegati_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New System.Web.UI.WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0
            Dim Row As New System.Web.UI.WebControls.TableRow
            Dim Cell As New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Pixel(60)
            Dim Div As New HtmlControls.HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDiv Allegato")
            Cell.Controls.Add(Div)
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.ColumnSpan = 2
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("intestazioneuploaddocumento") Then
                Cell.Text = Language.Item("intestazioneuploaddocumento")
            Else
                Cell.Text = "intestazioneuploaddocumento"
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the language key of the first failed check, or an empty string when all checks pass,
    ''' and any exception yields er_erroregenerico. The order is type, description, date, then a
    ''' file for inserts, then the image extension.
    ''' </summary>
    Private Function ControllaAllegaDocumento() As String
        Try

            If (Request("tipodocumento") & "").Trim = "" Then Return "er_tipodocumentoobbligatorio"
            If (Request("descrizione") & "").Trim = "" Then Return "er_descrizioneobbligatorio"
            If Not Utility.IsDate(Request("datadocumento")) Then Return "er_datadocumentoobbligatorio"
            If (Request("azione") & "").Trim = "inserisciallegato" Then
                If (Request("originaluploadedfile") & "").Trim <> "" AndAlso (Request("originaluploadedfile") & "").Trim <> "null" AndAlso (Request("originaluploadedfile") & "").Trim <> "undefined" Then
                Else
                    Return "at_nessunallegato"
                End If
            End If

            ' For type 'immagine', matched without regard to case, the file must end in jpg, jpeg,
            ' bmp, gif or png. The edit action skips this check.
            If (Request("tipodocumento") & "").ToString.ToLower = "immagine" Then
                If (Request("azione") & "").Trim <> "modificaallegato" Then
                    Dim file As String = (Request("originaluploadedfile") & "")
                    ' The extension keeps its dot and is taken only when the last dot follows the
                    ' last backslash. C:\a\photo.PNG gives ".PNG", which is accepted after
                    ' lowering, and C:\a.b\photo gives "" and is rejected.
                    Dim estensione As String = If(file.LastIndexOf(".") > file.LastIndexOf("\"), file.Substring(file.LastIndexOf("."), file.Length - file.LastIndexOf(".")), "")
                    If Not (estensione.ToLower = ".jpg" Or estensione.ToLower = ".jpeg" Or estensione.ToLower = ".bmp" Or estensione.ToLower = ".gif" Or estensione.ToLower = ".png") Then
                        Return "at_immaginetipodocumento"
                    End If
                End If
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_erroregenerico"
        End Try
    End Function


    ''' <summary>
    ''' Requires order key, original file name, type and temp file. A missing one returns
    ''' er_inserisciallegato without logging, while a client failure ('null' or 'undefined') or a
    ''' False result is thrown, logged and mapped to the same key.
    ''' </summary>
    Private Function InserisciAllegato() As String
        Try
            If (Request("chiaveordine") & "").Trim = "" OrElse (Request("originaluploadedfile") & "").Trim = "" OrElse (Request("tipodocumento") & "").Trim = "" OrElse (Request("tempfile") & "").Trim = "" Then Return "er_inserisciallegato"

            If (Request("originaluploadedfile") & "").Trim = "null" OrElse (Request("originaluploadedfile") & "").Trim = "undefined" Then
                ' operazione passata lato client non riuscita
                Throw New Exception("er_inserisciallegato")
            Else
                ' INCLUDIALLEGATI goes through Boolean.Parse, so a value other than true or false
                ' (in any case) throws and ends in the catch. The ALLEGATOOFFERTA comparison is
                ' case-sensitive.
                If ListaParametri.ContainsKey("INCLUDIALLEGATI") AndAlso Boolean.Parse(ListaParametri.Item("INCLUDIALLEGATI")) AndAlso Request("tipodocumento") = "ALLEGATOOFFERTA" Then
                    Dim Operazione As Boolean = FunzioniOrdiniProduzione.InserisciAllegato(Request("chiaveordine"), Request("descrizione") & "", Request("numero") & "", Request("datadocumento") & "", Request("tipodocumento"), Request("originaluploadedfile"), Request("tempfile"))
                    If Operazione = False Then
                        ' operazione passata non riuscita
                        Throw New Exception("er_inserisciallegato")
                    End If
                Else
                    Dim Operazione As Boolean = FunzioniOrdiniProduzione.InserisciAllegato(Request("chiaveordine"), Request("descrizione") & "", Request("numero") & "", Request("datadocumento") & "", Request("tipodocumento"), Request("originaluploadedfile"), Request("tempfile"))
                    If Operazione = False Then
                        ' operazione passata non riuscita
                        Throw New Exception("er_inserisciallegato")
                    End If
                End If

            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_inserisciallegato"
        End Try
    End Function

    ''' <summary>
    ''' Order, attachment and document keys and the type are required. Description, number and date
    ''' may be empty, because appending "" turns a missing value into an empty string. Returns "" on
    ''' success or er_modificaallegato.
    ''' </summary>
    Private Function ModificaAllegato() As String
        Try
            If (Request("chiaveordine") & "").Trim = "" OrElse (Request("chiaveallegato") & "").Trim = "" OrElse (Request("chiavedocumento") & "").Trim = "" OrElse (Request("tipodocumento") & "").Trim = "" Then Return "er_modificaallegato"

            Dim Operazione As Boolean = FunzioniOrdiniProduzione.ModificaAllegato(Request("chiaveordine"), Request("chiaveallegato"), Request("chiavedocumento"), Request("descrizione") & "", Request("numero") & "", Request("datadocumento") & "", Request("tipodocumento"))
            If Operazione = False Then
                ' operazione modificaallegato non riuscita
                Throw New Exception("er_modificaallegato")
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_modificaallegato"
        End Try
    End Function


    ''' <summary>
    ''' Unlike insert and edit, nothing is returned: success and failure both go back to the order
    ''' sheet through VaiSchedaOrdine with an ok_ or er_ key. The key is read from the 'chiave'
    ''' parameter.
    ''' </summary>
    Private Sub EliminaAllegato()
        Try
            If (Request("chiave") & "").Trim = "" Then Throw New Exception("er_eliminaallegato")

            Dim Operazione As Boolean = FunzioniOrdiniProduzione.EliminaAllegato(Request("chiave"))
            If Operazione = False Then
                ' operazione eliminaallegato non riuscita
                Throw New Exception("er_eliminaallegato")
            End If
            VaiSchedaOrdine("ok_eliminaallegato")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_eliminaallegato")
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the attachment and then its document properties, and emits a script that opens
    ''' fileviewer.aspx with the encrypted path and the MIME type. How the path is obtained depends
    ''' on TipoPercorso. Failures are only logged, so no viewer opens.
    ''' </summary>
    Private Sub VisualizzaAllegato()
        Try
            Dim FunzioniDocumentale As New PWKernel.FunzioniDocumentale(Login)
            Dim AllegatoOrdine As PWKernel.FunzioniOrdiniProduzione.AllegatoOrdine = FunzioniOrdiniProduzione.RecuperaAllegato(Request("chiaveallegato"))
            ' A key of zero or less means the lookup found no attachment.
            If AllegatoOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato")
            Dim docprop As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(AllegatoOrdine.CodiceDocumento)
            If docprop.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento")
            ' For PWDBImmagini the content is first written from the database into the generic
            ' folder. The file takes the stored name, or "Allegato " plus the code, a dot and the
            ' Mime value when that name is blank, and an existing file with that name is deleted
            ' first.
            If docprop.TipoPercorso = FunzioniDocumentale.TipoPercorso.PWDBImmagini Then
                Dim filename As String = docprop.File
                If (filename & "").Trim = "" Then filename = "Allegato " & CStr(docprop.Codice) & "." & docprop.Mime
                Dim path As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERICO, "GENERIC", "", "", 0, "") & filename
                If IO.File.Exists(path) Then IO.File.Delete(path)
                If FunzioniDocumentale.RecuperaFileFromDatabase(docprop.Codice, path) = False Then Throw New Exception("er_RecuperaFileFromDatabase")
                Dim scr As New HtmlControls.HtmlGenericControl("SCRIPT")
                scr.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(path) & "&mime=" & docprop.Mime & "');"
                Me.Controls.Add(scr)
            ElseIf docprop.TipoPercorso = FunzioniDocumentale.TipoPercorso.File Then
                If docprop.File <> "" Then
                    Dim scr As New HtmlControls.HtmlGenericControl("SCRIPT")
                    scr.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(docprop.File.ToString.Trim) & "&mime=" & docprop.Mime & "');"
                    Me.Controls.Add(scr)
                End If
            ElseIf docprop.TipoPercorso = FunzioniDocumentale.TipoPercorso.PWDBMedia Then
                Dim path As String = FunzioniDocumentale.RecuperaFileFromPWArchivio(docprop)
                If (path & "").Trim = "" Then Throw New Exception("er_RecuperaFileFromPWArchivio_" & docprop.Codice)
                Dim scr As New HtmlControls.HtmlGenericControl("SCRIPT")
                scr.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(path) & "&mime=" & docprop.Mime & "');"
                Me.Controls.Add(scr)
            ElseIf docprop.TipoPercorso = FunzioniDocumentale.TipoPercorso.PWDB Then
                If docprop.File <> "" Then
                    Dim path As String = Login.RootPath & "\" & docprop.File
                    Dim scr As New HtmlControls.HtmlGenericControl("SCRIPT")
                    scr.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(path) & "&mime=" & docprop.Mime & "');"
                    Me.Controls.Add(scr)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes a value for a query string, and appending "" turns Nothing into an empty value,
    ''' since Uri.EscapeDataString throws on null.
    ''' </summary>
    Private Function ParametroUrl(ByVal Valore As String) As String
        Return Uri.EscapeDataString(Valore & "")
    End Function

#End Region

End Class
