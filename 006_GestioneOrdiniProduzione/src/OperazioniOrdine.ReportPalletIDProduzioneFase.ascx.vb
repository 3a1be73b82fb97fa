' Builds the pop-up windows for two filtered reports and produces, archives and opens printed
' documents for production orders and quality controls, all inside this user control. Each window
' method creates a WebWindow, fills it through its _Tabella method (which first adds the
' _Intestazione header), registers keyboard handlers and adds the Container4/Container5 divs that
' the pickers target. The confirm button re-requests the same app, page and azione with
' confermato=true and the chosen filters. ReportXlsPalletID and ControllaDatiReportProduzioneFase
' then read those same request keys. Every method catches its own exceptions and logs them through
' Utility.LogRecord.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniControlloQualita

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    '   Login e funzioni di utilità 

#Region "Html Template"
    ''' <summary>
    ''' Generates the production sign document for the order in the chiaveordine request value,
    ''' archives it against that order and opens it in the viewer. Any failure ends in the log only:
    ''' no script is emitted, so the user gets no document and no message.
    ''' </summary>
    Private Sub GALDANEXCartelloProduzione_GeneraStampa()
        Try
            '   Genero il document
            Dim Carttello As New GALDANEX_CartellloProduzione(Login, Language)
            ' A chiaveordine value that CInt cannot convert throws here, and the catch at the end
            ' logs it.
            Dim ChiaveOrdine As Integer = CInt(Request("chiaveordine"))
            ' The returned name is used two ways below: it goes into the viewer URL unchanged, and
            ' it goes to the archive after passing through Utility.DecryptData.
            Dim filename As String = Carttello.GeneraStampa(ChiaveOrdine)

            '   Controlla la corretta generazione del file
            If filename.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            '   Archivio il documento e lo visualizzo
            If (filename Is Nothing OrElse filename.Trim = "") = False Then
                ' The order key is passed as the raw request text, not the parsed ChiaveOrdine.
                ' The last argument is the document type code the archive files the document
                ' under, and each generator in this file passes its own code.
                Dim result As Integer = FunzioniOrdiniProduzione.ArchiviaDocOrdineProduzione(Request("chiaveordine"), Utility.DecryptData(filename), "HTPCARTELLOPROD")
                ' A result of zero or less counts as a failed archive. Throwing here skips the
                ' viewer script, so a document is only shown once it has been archived.
                If result <= 0 Then Throw New Exception("er_ArchiviaDocContrManuten")

                ' The script runs when the control's output reaches the browser and opens
                ' fileviewer.aspx with the generated name and a pdf mime hint.
                Dim script As New HtmlGenericControl("SCRIPT")
                script.InnerHtml = "window.open('fileviewer.aspx?file=" & filename & "&mime=pdf');"
                Me.Controls.Add(script)
            End If

        Catch ex As Exception
            ' Exception messages in this method are message keys such as er_GeneraReportPDF, but
            ' they are only logged with the current user, never shown.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Controllo Qualita Template"
    ''' <summary>
    ''' Same generate, archive and open sequence as the order sign, but for a quality control: the
    ''' key comes from chiavecontrollo and archiving goes through FunzioniControlloQualita.
    ''' </summary>
    Private Sub GALDANEXModuloControlloResponsabile()
        Try
            '   Genero il document
            Dim ControlloResponsabile As New GALDANEX_ModuloControlloResponsabile(Login)
            Dim FileName As String = ControlloResponsabile.GeneraStampa(CInt(Request("chiavecontrollo")))

            '   Controlla la corretta generazione del file
            If FileName.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            '   Archivio il documento e lo visualizzo
            If (FileName Is Nothing OrElse FileName.Trim = "") = False Then
                ' The control key is passed as raw request text. HTPMODRESPCONTROL is the type
                ' code this module is filed under in the quality-control archive.
                Dim result As Integer = FunzioniControlloQualita.ArchiviaDocControlloQualita(Request("chiavecontrollo"), Utility.DecryptData(FileName), "HTPMODRESPCONTROL")
                If result <= 0 Then Throw New Exception("er_ArchiviaDocControlloQualita")

                Dim script As New HtmlGenericControl("SCRIPT")
                script.InnerHtml = "window.open('fileviewer.aspx?file=" & FileName & "&mime=pdf');"
                Me.Controls.Add(script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Identical flow to the responsible module; only the generator class and the archive type code
    ''' differ.
    ''' </summary>
    Private Sub GALDANEXModuloControlloOperatore()
        Try
            '   Genero il document
            Dim ControlloOperatore As New GALDANEX_ModuloControlloOperatore(Login)
            Dim FileName As String = ControlloOperatore.GeneraStampa(CInt(Request("chiavecontrollo")))

            '   Controlla la corretta generazione del file
            If FileName.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            '   Archivio il documento e lo visualizzo
            If (FileName Is Nothing OrElse FileName.Trim = "") = False Then
                ' The operator module is archived under its own type code against the same
                ' chiavecontrollo key.
                Dim result As Integer = FunzioniControlloQualita.ArchiviaDocControlloQualita(Request("chiavecontrollo"), Utility.DecryptData(FileName), "HTPMODCONTROPERA")
                If result <= 0 Then Throw New Exception("er_ArchiviaDocControlloQualita")

                Dim script As New HtmlGenericControl("SCRIPT")
                script.InnerHtml = "window.open('fileviewer.aspx?file=" & FileName & "&mime=pdf');"
                Me.Controls.Add(script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Identical flow again, with its own generator class and type code HTPMODCONTRCONTR.
    ''' </summary>
    Private Sub GALDANEXModuloControlloControllo()
        Try
            '   Genero il document
            Dim ControlloControllo As New GALDANEX_ModuloControlloControllo(Login)
            Dim FileName As String = ControlloControllo.GeneraStampa(CInt(Request("chiavecontrollo")))

            '   Controlla la corretta generazione del file
            If FileName.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            '   Archivio il documento e lo visualizzo
            If (FileName Is Nothing OrElse FileName.Trim = "") = False Then
                Dim result As Integer = FunzioniControlloQualita.ArchiviaDocControlloQualita(Request("chiavecontrollo"), Utility.DecryptData(FileName), "HTPMODCONTRCONTR")
                If result <= 0 Then Throw New Exception("er_ArchiviaDocControlloQualita")

                Dim script As New HtmlGenericControl("SCRIPT")
                script.InnerHtml = "window.open('fileviewer.aspx?file=" & FileName & "&mime=pdf');"
                Me.Controls.Add(script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Report"

    ''' <summary>
    ''' Opens the filter window for the pallet ID Excel report: a 600x200 WebWindow placed in the
    ''' container named by the container2 request value.
    ''' </summary>
    Private Sub GeneraWindowReportXlsPalletID()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowreportxlspalletid", True, Request("container2"))

            ' When the language table lacks the key, the raw key is shown as the title. The same
            ' fallback is used for the labels below.
            If Language.ContainsKey("reportxlspalletid") Then Window.Title = Language("reportxlspalletid") Else Window.Title = "reportxlspalletid"
            Window.Width = 600
            Window.Height = 200

            GeneraWindowReportXlsPalletID_Tabella(Window)
            ' Appended, not assigned, to whatever close script the window already has. It switches
            ' off the two key lists registered below under the same names, so Enter stops firing
            ' the confirm button once the window is gone.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowreportxlspalletid');" _
                                            & "DeActivateFunctionKeyList('toolwindowreportxlspalletid');"
            Me.Controls.Add(Window)

            ' Enter is bound to the confirm button by the ID the table gives it (ButtonConferma
            ' under this control's ClientID). Renaming either one breaks the shortcut.
            Dim TBKeyAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            TBKeyAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyActionInterno As New ControlliGrafici.KeyboardManager(Login, TBKeyAction, "windowreportxlspalletid")
            Me.Controls.Add(KeyActionInterno)

            ' An empty function-key list still has to be registered under the toolwindow name,
            ' because the close and confirm scripts deactivate it by that name.
            Dim TBKeyFunction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            Dim KeyFunctionInterno As New ControlliGrafici.KeyboardManager(Login, TBKeyFunction, "toolwindowreportxlspalletid")
            Me.Controls.Add(KeyFunctionInterno)

            ' The date pickers are created with Me.ClientID & "_Container5" as their container, so
            ' these divs must keep exactly these IDs.
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the window body: the header first, then a white table with an explanation row, the
    ''' start and end date row, and the confirm button row, all wrapped in a padded outer table.
    ''' </summary>
    Private Sub GeneraWindowReportXlsPalletID_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowReportXlsPalletID_Tabella_Intestazione(Window)

            Dim Table As New Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)

            Dim Row As New TableRow
            Dim Cell As New TableCell

            Cell.CssClass = "PadCell"
            Dim TableInterna As New Table
            TableInterna.CssClass = "WhiteTable"
            TableInterna.Width = Unit.Percentage(100)
            TableInterna.CellPadding = 1
            TableInterna.CellSpacing = 0

            Dim RowInterna As New TableRow
            Dim CellInterna As New TableCell
            CellInterna.Width = Unit.Percentage(100)
            ' Spans the four columns of the date row below (label 20%, picker 30%, label 20%,
            ' picker 30%).
            CellInterna.ColumnSpan = 4
            CellInterna.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionefiltri") Then CellInterna.Text = Language("spiegazionefiltri") Else CellInterna.Text = "spiegazionefiltri"
            RowInterna.Cells.Add(CellInterna)
            TableInterna.Rows.Add(RowInterna)

            RowInterna = New TableRow
            CellInterna = New TableCell
            CellInterna.Width = Unit.Percentage(20)
            CellInterna.CssClass = "BlueCell"
            If Language.ContainsKey("datada") Then CellInterna.Text = Language("datada") Else CellInterna.Text = "datada"
            RowInterna.Cells.Add(CellInterna)

            CellInterna = New TableCell
            CellInterna.Width = Unit.Percentage(30)
            ' The start-date picker is pre-filled from datainizio when that request value passes
            ' Utility.IsDate, so reopening the window keeps the previous choice.
            Dim SelDataInizio As New SelezionaData.SelezionaData(Login, "SelDataInizio", Me.ClientID & "_Container5", False)
            SelDataInizio.Width = Unit.Percentage(80)
            SelDataInizio.HighLight = False
            If Utility.IsDate(Request("datainizio") & "") Then SelDataInizio.Parse(Request("datainizio"))
            CellInterna.Controls.Add(SelDataInizio)
            RowInterna.Cells.Add(CellInterna)

            CellInterna = New TableCell
            CellInterna.Width = Unit.Percentage(20)
            CellInterna.CssClass = "BlueCell"
            If Language.ContainsKey("dataa") Then CellInterna.Text = Language("dataa") Else CellInterna.Text = "dataa"
            RowInterna.Cells.Add(CellInterna)

            CellInterna = New TableCell
            CellInterna.Width = Unit.Percentage(30)
            ' The variable is reused, but the control ID SelDataFine is what the confirm script
            ' reads, so the two pickers stay distinct.
            SelDataInizio = New SelezionaData.SelezionaData(Login, "SelDataFine", Me.ClientID & "_Container5", False)
            SelDataInizio.Width = Unit.Percentage(80)
            SelDataInizio.HighLight = False
            If Utility.IsDate(Request("datafine") & "") Then SelDataInizio.Parse(Request("datafine"))
            CellInterna.Controls.Add(SelDataInizio)
            RowInterna.Cells.Add(CellInterna)
            TableInterna.Rows.Add(RowInterna)


            '   Bottoni
            RowInterna = New TableRow
            CellInterna = New TableCell
            CellInterna.ColumnSpan = 4
            CellInterna.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonConferma As New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ' Request values are JavaScript-encoded because Url ends up inside a single-quoted
            ' string in the onclick handler.
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&confermato=true"
            ' The quote-plus pairs close the JavaScript string and concatenate the picker's live
            ' field values at click time. Year 2, month 3, day 4 gives "0002"+"03"+"04" =
            ' 00020304, a fixed-width yyyyMMdd number that can be compared as an integer.
            Url &= "&datainizio='+ PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Giorno').value, 2)+'"
            Url &= "&datafine='+ PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Giorno').value, 2)+'"
            GeneraUrl(Url, True, True, False)
            ' Deactivates both key lists before AjaxExecute posts Url into the container2 element,
            ' the same element the window was created in.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportxlspalletid');DeActivateFunctionKeyList('toolwindowreportxlspalletid');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowreportxlspalletid')")
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ButtonConferma.Value = Language("conferma")
            CellInterna.Controls.Add(ButtonConferma)

            RowInterna.Cells.Add(CellInterna)
            TableInterna.Rows.Add(RowInterna)
            Cell.Controls.Add(TableInterna)

            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the header row: a 100-pixel icon cell styled by the user's Login.Icona class, next to
    ''' the report explanation text.
    ''' </summary>
    Private Sub GeneraWindowReportXlsPalletID_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(100)
            Dim Icon As New HtmlGenericControl("DIV")
            Icon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(Icon)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            ' As elsewhere, a missing translation falls back to showing the key itself.
            If Language.ContainsKey("spiegazionereportxlspalletid") Then Cell.Text = Language("spiegazionereportxlspalletid") Else Cell.Text = "spiegazionereportxlspalletid"
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Runs after confirmation: builds the pallet ID Excel file for the submitted date range and
    ''' opens it for download.
    ''' </summary>
    Private Sub ReportXlsPalletID()
        Try
            Dim Report As New ReportXlsPalletID(Login, Language, ListaFunzioni, ListaParametri)
            ' The raw datainizio and datafine request strings are passed on as received; this
            ' method does no checking of its own.
            Dim Download As String = Report.GeneraStampa(Request("datainizio"), Request("datafine"))
            ' An empty result is raised as er_GeneraReportExcel and only logged, so no download
            ' window opens.
            If Download.Trim = "" Then Throw New Exception("er_GeneraReportExcel")

            Dim script As New HtmlGenericControl("SCRIPT")
            ' Turns the file path into a URL. With RootPath D:\site and Download
            ' D:\site\PWNET\tmp\r.xlsx, removing D:\site\PWNET leaves \tmp\r.xlsx, slashes give
            ' /tmp/r.xlsx, and Login.AliasWeb is prefixed. The window name 'Download' makes
            ' repeated reports reuse one browser window.
            script.InnerHtml = "window.open('" & Login.AliasWeb & Download.Replace(IO.Path.Combine(Login.RootPath, "PWNET"), "").Replace("\", "/").Replace("\", "/") & "','Download');"
            Me.Controls.Add(script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Filter window for the production-by-phase report. It has the same structure as the pallet ID
    ''' window, but is 250 pixels tall for the extra phase, product and order filter rows.
    ''' </summary>
    Private Sub GeneraWindowReportProduzioneFase()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowreportproduzionefase", True, Request("container2")) With
            {
                .Title = Language.Translate("reportproduzionefase", ""),
                .Width = 600,
                .Height = 250,
                .OnCloseWindow = "DeActivateActionKeyList('windowreportproduzionefase');DeActivateFunctionKeyList('toolwindowreportproduzionefase');"
            }

            ' The body has to be built before the window is added, so the controls exist when it
            ' renders.
            GeneraWindowReportProduzioneFase_Tabella(Window)
            Me.Controls.Add(Window)

            Dim TBKeyAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            TBKeyAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyActionInterno As New ControlliGrafici.KeyboardManager(Login, TBKeyAction, "windowreportproduzionefase")
            Me.Controls.Add(KeyActionInterno)

            Dim TBKeyFunction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            Dim KeyFunctionInterno As New ControlliGrafici.KeyboardManager(Login, TBKeyFunction, "toolwindowreportproduzionefase")
            Me.Controls.Add(KeyFunctionInterno)

            ' The search pop-ups use Container4 and the date pickers use Container5, both by these
            ' exact IDs under this control's ClientID.
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the filter form: date range, multi-select phases, multi-select products and a single
    ''' order. Each control is pre-filled from the request keys the confirm button sends.
    ''' </summary>
    Private Sub GeneraWindowReportProduzioneFase_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowReportProduzioneFase_Tabella_Intestazione(Window)

            Dim Table As New Table With
            {
                .CssClass = "PadTable",
                .Width = Unit.Percentage(100)
            }

            Dim Row As New TableRow
            Dim Cell As New TableCell With
            {
                .CssClass = "PadCell"
            }

            Dim TableInterna As New Table With
            {
                .CssClass = "WhiteTable",
                .Width = Unit.Percentage(100),
                .CellPadding = 1,
                .CellSpacing = 0
            }

            Dim RowInterna As New TableRow
            Dim CellInterna As New TableCell With
            {
                .Width = Unit.Percentage(100),
                .ColumnSpan = 4,
                .CssClass = "BlueCell",
                .Text = Language.Translate("spiegazionefiltri", "")
            }

            RowInterna.Cells.Add(CellInterna)
            TableInterna.Rows.Add(RowInterna)

            RowInterna = New TableRow
            CellInterna = New TableCell With
            {
                .Width = Unit.Percentage(20),
                .CssClass = "BlueCell",
                .Text = Language.Translate("datada", "")
            }

            RowInterna.Cells.Add(CellInterna)
            CellInterna = New TableCell With
            {
                .Width = Unit.Percentage(30)
            }

            ' The date pickers here have HighLight set to True; in the pallet ID form it is False.
            Dim SelDataInizio As New SelezionaData.SelezionaData(Login, "SelDataInizio", Me.ClientID & "_Container5", False) With
            {
                .Width = Unit.Percentage(80),
                .HighLight = True
            }

            If Utility.IsDate(Request("datainizio") & "") Then SelDataInizio.Parse(Request("datainizio"))
            CellInterna.Controls.Add(SelDataInizio)
            RowInterna.Cells.Add(CellInterna)

            CellInterna = New TableCell With
            {
                .Width = Unit.Percentage(20),
                .CssClass = "BlueCell",
                .Text = Language.Translate("dataa", "")
            }

            RowInterna.Cells.Add(CellInterna)
            CellInterna = New TableCell With
            {
                .Width = Unit.Percentage(30)
            }

            SelDataInizio = New SelezionaData.SelezionaData(Login, "SelDataFine", Me.ClientID & "_Container5", False) With
            {
                .Width = Unit.Percentage(80),
                .HighLight = True
            }

            If Utility.IsDate(Request("datafine") & "") Then SelDataInizio.Parse(Request("datafine"))
            CellInterna.Controls.Add(SelDataInizio)
            RowInterna.Cells.Add(CellInterna)
            TableInterna.Rows.Add(RowInterna)

            RowInterna = New TableRow
            CellInterna = New TableCell With
            {
                .CssClass = "BlueCell",
                .Text = Language.Translate("filtrofasi", "")
            }

            RowInterna.Cells.Add(CellInterna)
            CellInterna = New TableCell With
            {
                .ColumnSpan = 3
            }

            ' Phase search over an_prz_fasi with multiple selection. The value is restored from
            ' the fasi request key, and a missing key becomes an empty string.
            Dim RicercaFase As New PopUpRicerca.PopupRicerca(Login, "RicercaFase", "an_prz_fasi", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing) With
            {
                .Width = Unit.Percentage(90),
                .Value = If((Request("fasi") & "").Trim <> "", Request("fasi"), ""),
                .SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            }

            CellInterna.Controls.Add(RicercaFase)
            RowInterna.Cells.Add(CellInterna)
            TableInterna.Rows.Add(RowInterna)
            RowInterna = New TableRow

            CellInterna = New TableCell With
            {
                .CssClass = "BlueCell",
                .Text = Language.Translate("filtroprodotti", "")
            }

            RowInterna.Cells.Add(CellInterna)
            CellInterna = New TableCell With
            {
                .ColumnSpan = 3
            }

            ' The variable is reused for the product search on an_prod; its ID RicercaProdotto is
            ' what the confirm script reads.
            RicercaFase = New PopUpRicerca.PopupRicerca(Login, "RicercaProdotto", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing) With
            {
                .Width = Unit.Percentage(90),
                .Value = If((Request("prodotto") & "").Trim <> "", Request("prodotto"), ""),
                .SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            }

            CellInterna.Controls.Add(RicercaFase)
            RowInterna.Cells.Add(CellInterna)
            TableInterna.Rows.Add(RowInterna)
            RowInterna = New TableRow

            CellInterna = New TableCell With
            {
                .CssClass = "BlueCell",
                .Text = Language.Translate("filtroordine", "")
            }

            RowInterna.Cells.Add(CellInterna)
            CellInterna = New TableCell With
            {
                .ColumnSpan = 3
            }

            ' Order search on dt_ordprz: CHIAVE is stored as the value, and the description is a
            ' database expression joining order number, product code and description with " - ".
            ' Both are displayed together.
            RicercaFase = New PopUpRicerca.PopupRicerca(Login, "RicercaOrdine", "dt_ordprz", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing) With
            {
                .Width = Unit.Percentage(90),
                .CodeField = "CHIAVE",
                .DescriptionField = "CONCAT(NUMEROORDINE, ' - ', CODICEPRODOTTO, ' - ', DESCPROD)",
                .Value = If((Request("ordine") & "").Trim <> "", Request("ordine"), ""),
                .VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            }

            CellInterna.Controls.Add(RicercaFase)
            RowInterna.Cells.Add(CellInterna)
            TableInterna.Rows.Add(RowInterna)

            RowInterna = New TableRow
            CellInterna = New TableCell With
            {
                .ColumnSpan = 4,
                .HorizontalAlign = HorizontalAlign.Right
            }

            Dim ButtonConferma As New HtmlInputButton With
            {
                .ID = "ButtonConferma"
            }

            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&confermato=true"

            ' Each GetRequest call appends the query fragment for one control, using the same
            ' control IDs and request names (datainizio, datafine, prodotto, fasi, ordine) that
            ' the pre-fill code above reads.
            Url &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataInizio", "datainizio")
            Url &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataFine", "datafine")

            Url &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaProdotto", "prodotto", False)
            Url &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaFase", "fasi", False)
            Url &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaOrdine", "ordine", False)

            GeneraUrl(Url, True, True, False)
            ' Same confirm pattern as the pallet ID window: it clears both key lists, then posts
            ' into container2.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportproduzionefase');DeActivateFunctionKeyList('toolwindowreportproduzionefase');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowreportproduzionefase')")
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ButtonConferma.Value = Language("conferma")
            CellInterna.Controls.Add(ButtonConferma)
            RowInterna.Cells.Add(CellInterna)
            TableInterna.Rows.Add(RowInterna)
            Cell.Controls.Add(TableInterna)

            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header row for this window: the user's icon next to the explanation text.
    ''' </summary>
    Private Sub GeneraWindowReportProduzioneFase_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table With
            {
                .CssClass = "WhiteTable",
                .Width = Unit.Percentage(100),
                .CellPadding = 3,
                .CellSpacing = 3
            }

            Dim Row As New TableRow

            Dim Cell As New TableCell With
            {
                .Width = Unit.Pixel(100)
            }

            Dim Icon As New HtmlGenericControl("DIV")
            Icon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(Icon)
            Row.Cells.Add(Cell)

            Cell = New TableCell With
            {
                .CssClass = "BlueCell",
                .Text = Language.Translate("spiegazionereportproduzionefase", "")
            }

            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The caller receives a message key, so callers compare against "" rather than a Boolean.
    ''' </summary>
    Private Function ControllaDatiReportProduzioneFase() As String
        '   La funzione restituisce "" se tutto va bene,
        '   altrimenti la chiave del messaggio di errore da visualizzare
        Try
            ' Both dates must pass Utility.IsDate before being parsed. A missing start is reported
            ' before a missing end.
            If Utility.IsDate(Request("datainizio")) = False Then Return "at_datainiziovuota"
            If Utility.IsDate(Request("datafine")) = False Then Return "at_datafinevuota"

            ' Parsing as Integer assumes the yyyyMMdd digit form built by the confirm script. The
            ' fixed widths make numeric order equal date order, so 00020304 compared with 00020229
            ' shows a later start.
            Dim DataInizio As Integer = Integer.Parse(Request("datainizio"))
            Dim DataFine As Integer = Integer.Parse(Request("datafine"))

            ' Equal dates pass, so a single-day range is allowed.
            If DataInizio > DataFine Then Return "at_datenonvalide"

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any parse or other exception is logged and turned into this error key instead of
            ' propagating.
            Return "er_ControllaDatiEliminaCompletati"
        End Try
    End Function

#End Region

End Class
