' Builds pro-forma invoice PDFs in the layout chosen by the company parameter MODALITASTAMPA, and
' renders two popup windows: print options and signed-document upload. It also archives an
' uploaded signed copy and opens the last archived PDF of a pro-forma in the file viewer. The
' options window's confirm button posts app, page and azione back with confermato=true. For
' ZALTAREN it also posts the checkbox state as sommarigheprodotto. Every method reads the shared
' Login, Language and Request objects of the control. Each method logs its errors through
' Utility.LogRecord instead of throwing them.
#Region "Imports"
Imports System.IO
Imports PWKernel

Imports ASPReportLT
Imports Siberix.ReportWriter
Imports System.Drawing.Printing

Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

Imports System.Web.UI.WebControls
#End Region

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region

    ''' <summary>
    ''' Builds the pro-forma PDF with the layout named by the company parameter MODALITASTAMPA and
    ''' returns the path of the temporary file. Any failure returns "". This includes a missing
    ''' parameter and a layout that produced no file. The cause is logged and never thrown to the
    ''' caller. SommaRigheProdotto is used only by the ZALTAREN layout.
    ''' </summary>
    Public Function CreaPDF_ArchiaviaDoc(ByVal Chiave As String, ByVal SommaRigheProdotto As Boolean, ByVal Lingua As String) As String
        Try
            Dim TempFilePath As String = ""

            ' Each branch reads MODALITASTAMPA again, appending "" so a Nothing value becomes
            ' empty and then trimming it, so " ZALTAREN " still selects the ZALTAREN layout.
            ' Branches are tested in order and the first match wins.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "CYVINOR") Then
                Dim Report As New CYVINOR_FatturaProforma(Login, Lingua)
                TempFilePath = Report.GeneraStampa(Chiave)
                ' A layout that returns an empty path becomes an exception whose code names that
                ' layout, so the log shows which layout failed while the caller still gets "".
                If TempFilePath.Trim = "" Then Throw New Exception("er_CYVINOR_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "GALDANEX") Then
                Dim Report As New GALDANEX_FatturaProforma(Login, Lingua)
                TempFilePath = Report.GeneraStampa(Chiave)
                If TempFilePath.Trim = "" Then Throw New Exception("er_GALDANEX_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "ZALTAREN") Then
                Dim Report As New ZaltaRen_FatturaProforma(Login, Lingua, ListaParametri)
                TempFilePath = Report.GeneraStampa(Chiave, SommaRigheProdotto)
                If TempFilePath.Trim = "" Then Throw New Exception("er_ZaltaRen_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "ABACOSISTEMI") Then
                Dim Report As New Jalvevio_FatturaProforma(Login, Lingua, ListaParametri)
                TempFilePath = Report.GeneraStampa(Chiave)
                If TempFilePath.Trim = "" Then Throw New Exception("er_Jalvevio_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "MELLEVIA" OrElse (Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "OLMOEC") Then
                Dim Report As New MELLEVIA_FatturaProforma(Login, Lingua, ListaParametri)
                TempFilePath = Report.GeneraStampa(Chiave)
                If TempFilePath.Trim = "" Then Throw New Exception("er_MELLEVIA_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "OLMOEC") Then
                Dim Report As New MELLEVIA_FatturaProforma(Login, Lingua, ListaParametri)
                TempFilePath = Report.GeneraStampa(Chiave)
                If TempFilePath.Trim = "" Then Throw New Exception("er_OLMOEC_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "LT") Then
                Dim Report As New LT_FatturaProforma(Login, Lingua, ListaParametri)
                TempFilePath = Report.GeneraStampa(Chiave)
                If TempFilePath.Trim = "" Then Throw New Exception("er_LT_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "TAM") Then
                Dim Report As New TAM_FatturaProforma(Login, Lingua)
                TempFilePath = Report.GeneraStampa(Chiave)
                If TempFilePath.Trim = "" Then Throw New Exception("er_TAm_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "VELVORO" OrElse (Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "ELCOCINA") Then
                Dim Report As New Velvoro_FatturaProForma(Login, Lingua, ListaParametri)
                ' This layout also receives the raw parameter value, and within this method that
                ' value is the only thing that tells VELVORO apart from ELCOCINA.
                TempFilePath = Report.GeneraStampa(Chiave, Login.ParametriAziendali("MODALITASTAMPA"))
                If TempFilePath.Trim = "" Then Throw New Exception("er_Velvoro_FatturaProForma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "ZA01") Then
                ' The ZA01 layout is built from the three decimal-count settings for quantities,
                ' values and discounts, not from ListaParametri.
                Dim Report As New Torravex_FatturaProforma(Login, Lingua, NumeroDecimaliQuantita, NumeroDecimaliValori, NumeroDecimaliSconti)
                TempFilePath = Report.GeneraStampa(Chiave)
                If TempFilePath.Trim = "" Then Throw New Exception("er_TorraVex_FatturaVendita")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "BWAY") Then
                Dim Report As New Evtebex_FatturaProforma(Login, Lingua, ListaParametri)
                TempFilePath = Report.GeneraStampa(Chiave)
                If TempFilePath.Trim = "" Then Throw New Exception("er_Evtebex_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "PWREPORT") Then
                ' The PWREPORT path loads the header itself. A key that is not positive raises a
                ' code carrying the key, for example "er_RecuperaTestataFatturaProforma_15".
                Dim Testata As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(Chiave)
                If Not Testata.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma_" & Chiave)

                ' Language and nation for this report come from the master record of the header's
                ' original holder, so the Lingua argument has no effect in this branch.
                Dim Anagrafica As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Testata.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Standard, False, False, False, False, False)
                Dim Report As New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                ' The report uses the FattureProforma.rdlc template. The output name is
                ' "FattProf_" followed by the invoice number passed through ValidateString with
                ' the file-name match type.
                TempFilePath = Report.GeneraPDF(PWReport.PWReport.TipoStampa.FatturaProforma, "FattureProforma.rdlc", Anagrafica.Lingua, Anagrafica.Nazione, Chiave, "FattProf_" & Utility.ValidateString(Testata.NumeroFattura, TelnoVan.TelnoVan.MatchType.FileName), True, Nothing, "", "")
                If TempFilePath.Trim = "" Then Throw New Exception("er_base_PWREPORT_FatturaProforma")
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") Then
                Dim Report As New Base_FatturaProforma(Login, Lingua, ListaParametri)
                TempFilePath = Report.GeneraStampa(Chiave)
                If TempFilePath.Trim = "" Then Throw New Exception("er_base_FatturaProforma")
            Else
                ' Only a missing parameter is rejected before any layout runs. The catch below
                ' turns this rejection into a logged "" like every other failure.
                Throw New Exception("er_MODALITASTAMPA")
            End If

            Return TempFilePath
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    Private Sub GeneraWindowOpzioniStampaFattura()
        Try
            ' The id "windowopzionistampafattura" is reused by the keyboard manager, the close
            ' script and the AjaxExecute call, so all of them must stay in step. The window is
            ' rendered into the container named by the request's container2 value.
            Dim Window As New WebWindow.WebWindow(Login, "windowopzionistampafattura", True, Request("container2"))
            ' When the language table lacks the key, the key itself is shown as the title. The
            ' other texts in this file follow the same pattern.
            If Language.ContainsKey("stampafattura") Then
                Window.Title = Language("stampafattura")
            Else
                Window.Title = "stampafattura"
            End If
            Window.Width = 600
            Window.Height = 250
            ' The content table is added to the window before the window joins the control tree.
            GeneraWindowOpzioniStampaFattura_Tabella(Window)
            ' Closing the window switches off the two key lists registered below, addressed by the
            ' same ids.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowopzionistampafattura');DeActivateFunctionKeyList('toolwindowopzionistampafattura');"
            Me.Controls.Add(Window)

            Dim ActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client id of the confirm button. It is built as ClientID plus
            ' "_ButtonConferma" and must match the ID assigned in
            ' GeneraWindowOpzioniStampaFattura_Tabella.
            ActionList.EnterKey = Me.ClientID & "_" & "ButtonConferma"
            Dim SelectKeyboardManager As New ControlliGrafici.KeyboardManager(Login, ActionList, "windowopzionistampafattura")
            Me.Controls.Add(SelectKeyboardManager)

            ' The tool key list is registered with an empty function list.
            Dim SelectToolKeyboardManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowopzionistampafattura")
            Me.Controls.Add(SelectToolKeyboardManager)

            ' Two empty DIVs with ids Container4 and Container5 are appended after the window, and
            ' the same variable is reused for both.
            Dim Container4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)
            Container4 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container5"
            Me.Controls.Add(Container4)
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
        End Try
    End Sub
    
    Private Sub GeneraWindowOpzioniStampaFattura_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowOpzioniStampaFattura_Tabella_Intestazione(Window)

            ' An outer PadTable wraps a WhiteTable, which holds a spacer row, the optional
            ' checkbox row, a second spacer row and the right-aligned button row.
            Dim MainTable As New System.Web.UI.WebControls.Table
            MainTable.CssClass = "PadTable"
            MainTable.Width = Unit.Percentage(100)
            Dim MainRow As New System.Web.UI.WebControls.TableRow
            Dim MainCell As New System.Web.UI.WebControls.TableCell
            MainCell.CssClass = "PadCell"

            ' The leading spacer row spans both columns so it lines up with the two-cell checkbox
            ' row.
            Dim Table2 As New System.Web.UI.WebControls.Table
            Table2.CssClass = "WhiteTable"
            Table2.Width = Unit.Percentage(100)
            Table2.CellPadding = 1
            Table2.CellSpacing = 0
            Dim Row2 As New System.Web.UI.WebControls.TableRow
            Dim Cell2 As New System.Web.UI.WebControls.TableCell
            Cell2.ColumnSpan = 2
            Cell2.Text = "&nbsp;"
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            ' The checkbox row appears only for ZALTAREN, the one layout that reads
            ' SommaRigheProdotto.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "ZALTAREN") Then
                Row2 = New System.Web.UI.WebControls.TableRow
                Cell2 = New System.Web.UI.WebControls.TableCell
                Cell2.Width = Unit.Percentage(50)
                If Language.ContainsKey("ifsommarigheprodotto") Then
                    Cell2.Text = Language("ifsommarigheprodotto")
                Else
                    Cell2.Text = "ifsommarigheprodotto"
                End If
                Row2.Cells.Add(Cell2)
                Cell2 = New System.Web.UI.WebControls.TableCell
                Cell2.Width = Unit.Percentage(50)
                Dim SommaRighe As New System.Web.UI.HtmlControls.HtmlInputCheckBox
                SommaRighe.ID = "CheckSommaRigheProdotto"
                ' The box starts ticked, so product rows are summed unless the user clears it.
                SommaRighe.Checked = True
                Cell2.Controls.Add(SommaRighe)
                Row2.Cells.Add(Cell2)
                Table2.Rows.Add(Row2)
            End If

            Row2 = New System.Web.UI.WebControls.TableRow
            Cell2 = New System.Web.UI.WebControls.TableCell
            Cell2.ColumnSpan = 2
            Cell2.Text = "&nbsp;"
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            Row2 = New System.Web.UI.WebControls.TableRow
            Cell2 = New System.Web.UI.WebControls.TableCell
            Cell2.ColumnSpan = 2
            Cell2.HorizontalAlign = HorizontalAlign.Right
            Dim SubmitButton As New System.Web.UI.HtmlControls.HtmlInputButton
            SubmitButton.ID = "ButtonConferma"
            SubmitButton.Attributes.Add("class", "ButtonBlue")
            ' Request values are passed through JavaScriptStringEncode because they end up inside
            ' a single-quoted JavaScript literal in the onclick handler.
            Dim StringaUrl As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            StringaUrl &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            StringaUrl &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' This fragment closes the surrounding JavaScript literal, concatenates the checkbox
            ' state read at click time and reopens the literal. An unticked box therefore posts
            ' sommarigheprodotto=false.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso ((Login.ParametriAziendali("MODALITASTAMPA") & "").Trim = "ZALTAREN") Then StringaUrl &= "&sommarigheprodotto='+encodeURIComponent($('" & Me.ClientID & "_CheckSommaRigheProdotto').checked)+'"
            ' GeneraUrl works on the query string built so far. The confirmation flag is appended
            ' only after that call.
            GeneraUrl(StringaUrl, True, False, True)
            StringaUrl &= "&confermato=true"
            ' On click, both key lists are switched off, and the query string is POSTed through
            ' AjaxExecute into container2 with the window id.
            SubmitButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowopzionistampafattura');DeActivateFunctionKeyList('toolwindowopzionistampafattura');AjaxExecute('" & StringaUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowopzionistampafattura');")
            If Language.ContainsKey("conferma") Then
                SubmitButton.Value = Language("conferma")
            Else
                SubmitButton.Value = "conferma"
            End If
            Cell2.Controls.Add(SubmitButton)
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            MainCell.Controls.Add(Table2)
            MainRow.Cells.Add(MainCell)
            MainTable.Rows.Add(MainRow)
            Window.Controls.Add(MainTable)
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header row: a 60-pixel cell with the IconDiv FattureVendita icon, then the
    ''' explanatory text.
    ''' </summary>
    Private Sub GeneraWindowOpzioniStampaFattura_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim MainTable As New System.Web.UI.WebControls.Table
            MainTable.CssClass = "WhiteTable"
            MainTable.Width = Unit.Percentage(100)
            MainTable.CellPadding = 3
            MainTable.CellSpacing = 3
            Dim MainRow As New System.Web.UI.WebControls.TableRow
            Dim Cell1 As New System.Web.UI.WebControls.TableCell
            Cell1.Width = Unit.Pixel(60)
            Dim IconDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell1.Controls.Add(IconDiv)
            MainRow.Cells.Add(Cell1)

            Cell1 = New System.Web.UI.WebControls.TableCell
            If Language.ContainsKey("spiegazionegenerastampafattura") Then
                Cell1.Text = Language("spiegazionegenerastampafattura")
            Else
                Cell1.Text = "spiegazionegenerastampafattura"
            End If
            MainRow.Cells.Add(Cell1)

            MainTable.Rows.Add(MainRow)
            Window.Controls.Add(MainTable)
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' 02-02-2018
    ''' Ritorno schermata e archiviazine pdf firmato
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ArchiviaDocFirmato()
        Try
            ' The client sends the literal strings "null" or "undefined" when no file was
            ' uploaded, and either one aborts with er_inserisciallegato.
            If (Request("originaluploadedfile") & "").Trim = "null" OrElse (Request("originaluploadedfile") & "").Trim = "undefined" Then Throw New Exception("er_inserisciallegato")

            'Archivia nuova versione del documento
            Dim Codice As Int32 = FunzioniFattureProforma.ArchiviaDocFatturaProforma(Request("chiavefattura"), Utility.DecryptData(Request("tempfile")), False, True, Request("originaluploadedfile"))
            If Not Codice > 0 Then Throw New Exception("er_ArchiviaDocOrdineAcquisto")

            ' Ritorno alla scheda
            VaiSchedaFatturaProforma("", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' 05-02-2018
    ''' Recupera l'ultimo PDF archiviato
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DocArchiviatoPDF()
        Try
            Dim FunzioniDocumentale As New PWKernel.FunzioniDocumentale(Login)

            ' Recupera testata 
            Dim Testata As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(Request("chiavefattura"))
            ' The header is looked up from the request's chiavefattura, and its positive key is
            ' needed to find the document.
            If Not Testata.Chiave > 0 Then Throw New Exception("Er_RecuperaTestataOrdAcquisto")

            ' The document is searched by the header key under the FATTURAPROFORMA document type,
            ' and its Codice must be positive.
            Dim DocumentProperty As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(Testata.Chiave, "FATTURAPROFORMA")
            If Not DocumentProperty.Codice > 0 Then Throw New Exception("er_DOC")

            Dim TempFileAttached As String = ""
            ' Each storage kind yields a local file path in TempFileAttached. An empty value means
            ' there is nothing to open.
            Select Case DocumentProperty.TipoPercorso
                Case PWKernel.FunzioniDocumentale.TipoPercorso.PercorsoAssolutoConNome
                    ' The name is the text after the last backslash. For example,
                    ' "D:\Arch\FP_12.pdf" gives "FP_12.pdf", which is appended to the temporary
                    ' GENERIC folder.
                    Dim tempFileName As String = DocumentProperty.File.Remove(0, DocumentProperty.File.LastIndexOf("\") + 1)
                    TempFileAttached = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & tempFileName
                    ' The copy overwrites any temporary file with the same name.
                    System.IO.File.Copy(DocumentProperty.File, TempFileAttached, True)
                Case PWKernel.FunzioniDocumentale.TipoPercorso.PercorsoRelativoConNome
                    Dim tempFileName As String = DocumentProperty.File.Remove(0, DocumentProperty.File.LastIndexOf("\") + 1)
                    TempFileAttached = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & tempFileName
                    ' Relative paths are resolved against Login.RootPath before copying.
                    System.IO.File.Copy(Login.RootPath & "\" & DocumentProperty.File, TempFileAttached, True)
                Case PWKernel.FunzioniDocumentale.TipoPercorso.Database
                    Dim Filename As String = DocumentProperty.File
                    ' An empty stored name falls back to "Doc." plus the Mime value up to its first
                    ' colon. For example, a Mime of "pdf" gives "Doc.pdf".
                    If (Filename & "").Trim = "" Then Filename = "Doc." & DocumentProperty.Mime.Split(":"c)(0)
                    TempFileAttached = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & Filename

                    ' Any temporary file with this name is removed first, so the database is
                    ' always read again.
                    If File.Exists(TempFileAttached) Then File.Delete(TempFileAttached)
                    If Not File.Exists(TempFileAttached) Then
                        ' A failed database read raises er_RecuperaFileFromDatabase, so no viewer
                        ' is opened.
                        If Not FunzioniDocumentale.RecuperaFileFromDatabase(DocumentProperty.Codice, TempFileAttached) Then Throw New Exception("er_RecuperaFileFromDatabase")
                    End If
                Case PWKernel.FunzioniDocumentale.TipoPercorso.PWDocArea
                    ' The document-area case obtains the path directly from
                    ' RecuperaFileFromPWArchivio.
                    TempFileAttached = FunzioniDocumentale.RecuperaFileFromPWArchivio(DocumentProperty)
                Case PWKernel.FunzioniDocumentale.TipoPercorso.TipoWebService 'webmethod
                    ' Web-service storage produces no local file, so no viewer is opened.
                    TempFileAttached = ""
            End Select

            ' The viewer opens only for a non-empty path that exists on disk.
            If (TempFileAttached & "").Trim <> "" AndAlso File.Exists(TempFileAttached) Then
                Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                ' The viewer receives the encrypted path and the stored Mime value in its query
                ' string.
                Script.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(TempFileAttached) & "&mime=" & DocumentProperty.Mime & "')"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub GeneraWindowArchiviaDocFirmato()
        Try
            ' The id "windowuploaddocumento" is shared with the two keyboard managers and the
            ' close script below.
            Dim Window As New WebWindow.WebWindow(Login, "windowuploaddocumento", True, Request("container2"))
            If Language.ContainsKey("uploaddocumento") Then
                Window.Title = Language("uploaddocumento")
            Else
                Window.Title = "uploaddocumento"
            End If
            Window.Width = 600
            Window.Height = 300
            GeneraWindowArchiviaDocFirmato_Tabella(Window)
            Window.OnCloseWindow = "DeActivateActionKeyList('windowuploaddocumento');DeActivateFunctionKeyList('toolwindowuploaddocumento');"
            ' Closing the window resets the client globals OriginalUploadedFile and
            ' OriginalUploadedFileType to null when they are defined.
            Window.OnCloseWindow &= "if(typeof OriginalUploadedFile != 'undefined'){ if(OriginalUploadedFile != null){OriginalUploadedFile=null;}}"
            Window.OnCloseWindow &= "if(typeof OriginalUploadedFileType != 'undefined'){if(OriginalUploadedFileType != null){OriginalUploadedFileType=null;}}"

            Me.Controls.Add(Window)

            ' Unlike the print-options window, the action list here is empty, so Enter has no
            ' bound button.
            Dim SelectKeyboardManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowuploaddocumento")
            Me.Controls.Add(SelectKeyboardManager)

            Dim SelectToolKeyboardManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowuploaddocumento")
            Me.Controls.Add(SelectToolKeyboardManager)

            ' As in the options window, two empty DIVs with ids Container4 and Container5 follow
            ' the window.
            Dim Container4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)
            Container4 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container5"
            Me.Controls.Add(Container4)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
