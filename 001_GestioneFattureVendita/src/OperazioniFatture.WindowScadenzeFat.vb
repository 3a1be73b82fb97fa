' Renders the windows for managing the due-date installments of a sales invoice: a list window and
' an insert window for a new installment. The list entry point adds three things to the caller's
' window, in order: a toolbar, a summary header and a grid with one row per installment. All three
' compute the same residual, which is the invoice total plus taxes, minus split-payment tax,
' withholding and the installments already entered. The insert window opens its own ODBC
' connection and reads the invoice key from the request. Its confirm button posts the entered
' values back with AJAX into the control's Container4. Every label is looked up in Language, and
' the key itself is used as the text when no translation exists. Exceptions are logged with the
' current user and not rethrown.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Collections.Generic
Imports System.Globalization
Imports PWKernel

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Declarations"

#End Region

#Region "Scadenze Fatture"

    ''' <summary>
    ''' Builds the installment list into Window using the caller's open connection. ListaScadenze is
    ''' expected to hold only ScadenzaFatturaVendita items, because For Each casts each element.
    ''' TotaleScadenze is taken as given and is not recomputed from the list.
    ''' </summary>
    Private Sub GeneraWindowScadenzeFat_Tabella(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ListaScadenze As ArrayList, ByVal TotaleScadenze As Decimal)
        Try
            ' The toolbar and the header are added to Window before the grid, so they render above
            ' it.
            Call GeneraWindowScadenzeFat_Tabella_ToolBar(Window, TestataFattura, TotaleScadenze)

            Call GeneraWindowScadenzeFat_Tabella_Intestazione(Window, DBData, TestataFattura, TotaleScadenze)

            Dim Tabella As New Table
            Tabella.CssClass = "CoolGrid"
            Tabella.CellSpacing = 5
            Tabella.CellPadding = 0
            Tabella.Width = Unit.Percentage(100)


            Dim Riga As TableRow
            Dim Cella As TableCell
            Dim Intestazione As TableHeaderCell

            Riga = New TableRow
            Riga.CssClass = "HeaderRow"

            ' There are five header columns at 20/30/25/20/5 percent, which adds up to 100. The
            ' last column has no text and sits above the delete buttons.
            Intestazione = New TableHeaderCell
            Intestazione.Width = Unit.Percentage(20)
            If Language.ContainsKey("data") = True Then
                Intestazione.Text = Language("data")
            Else
                Intestazione.Text = "data"
            End If
            Riga.Cells.Add(Intestazione)

            Intestazione = New TableHeaderCell
            Intestazione.Width = Unit.Percentage(30)
            If Language.ContainsKey("modpagrif") = True Then
                Intestazione.Text = Language("modpagrif")
            Else
                Intestazione.Text = "modpagrif"
            End If
            Riga.Cells.Add(Intestazione)

            Intestazione = New TableHeaderCell
            Intestazione.Width = Unit.Percentage(25)
            If Language.ContainsKey("pagamento") = True Then
                Intestazione.Text = Language("pagamento")
            Else
                Intestazione.Text = "pagamento"
            End If
            Riga.Cells.Add(Intestazione)

            Intestazione = New TableHeaderCell
            Intestazione.Width = Unit.Percentage(20)
            If Language.ContainsKey("valore") = True Then
                Intestazione.Text = Language("valore")
            Else
                Intestazione.Text = "valore"
            End If
            Riga.Cells.Add(Intestazione)

            Intestazione = New TableHeaderCell
            Intestazione.Width = Unit.Percentage(5)
            Riga.Cells.Add(Intestazione)

            Tabella.Rows.Add(Riga)

            ' These per-call caches map a trimmed code to its description. Each distinct
            ' payment-mode or rate-type code hits the database once per render, however many
            ' installments share it.
            Dim TabellaModPag As New Hashtable
            Dim TabellaTipoRata As New Hashtable
            Dim ButtonElimina As HtmlInputButton = Nothing
            Dim UrlEliminaScadenza As String = ""

            For Each Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita In ListaScadenze
                Riga = New TableRow

                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' DataScadenza is a yyyyMMdd string and is shown as dd/MM/yyyy. When
                ' Utility.IsDate rejects it, the cell is left empty, so ParseExact is never
                ' reached with a bad value.
                If Utility.IsDate(Scadenza.DataScadenza) = True Then
                    Cella.Text = Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                ' Appending an empty string turns a Nothing code into an empty one. A blank code
                ' therefore shows a space instead of failing on Trim.
                If (Scadenza.CodModPag & "").Trim <> "" Then
                    If TabellaModPag.ContainsKey((Scadenza.CodModPag & "").Trim) = False Then
                        ' The cache key is trimmed but the lookup gets the raw code. A description
                        ' that is not found is stored as an empty string, so the cell shows "CODE
                        ' - ".
                        TabellaModPag.Add((Scadenza.CodModPag & "").Trim, Utility.GetCodeValue(DBData, "an_modpag", Scadenza.CodModPag, "CODICE", "DESCRIZIONE") & "")
                    End If
                    Cella.Text = (Scadenza.CodModPag & "").Trim & " - " & TabellaModPag((Scadenza.CodModPag & "").Trim).Trim
                Else
                    Cella.Text = " "
                End If
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                If (Scadenza.Tipopagamento & "").Trim <> "" Then
                    If TabellaTipoRata.ContainsKey((Scadenza.Tipopagamento & "").Trim) = False Then
                        TabellaTipoRata.Add((Scadenza.Tipopagamento & "").Trim, Utility.GetCodeValue(DBData, "an_modpag_tipo", Scadenza.Tipopagamento, "CODICE", "DESCRIZIONE") & "")
                    End If
                    Cella.Text = (Scadenza.Tipopagamento & "").Trim & " - " & TabellaTipoRata((Scadenza.Tipopagamento & "").Trim).Trim
                Else
                    Cella.Text = " "
                End If
                Riga.Cells.Add(Cella)


                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Right
                ' N2 formats with the current culture, giving two decimals and group separators.
                Cella.Text = Scadenza.Importo.ToString("N2")
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Center

                ' Each row gets its own delete button. The installment key travels in
                ' chiavescadenza with the action eliminascadenzafat.
                ButtonElimina = New HtmlInputButton
                ButtonElimina.Attributes.Add("class", "ButtonDelete")
                UrlEliminaScadenza = "app=" & Request("app")
                UrlEliminaScadenza = UrlEliminaScadenza & "&page=" & Request("page")
                UrlEliminaScadenza = UrlEliminaScadenza & "&azione=" & "eliminascadenzafat"
                UrlEliminaScadenza = UrlEliminaScadenza & "&chiavescadenza=" & Scadenza.Chiave
                ' GeneraUrl receives the query string before it is embedded in the onclick script.
                ' The flags passed here are the same ones used by the toolbar and insert URLs.
                Call GeneraUrl(UrlEliminaScadenza, False, False, True)
                ' The AJAX response replaces the container named by the request's container2
                ' value. That value is JavaScript-encoded because it is placed inside a quoted
                ' script literal.
                ButtonElimina.Attributes.Add("onclick", "AjaxExecute('" & UrlEliminaScadenza & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');")
                Cella.Controls.Add(ButtonElimina)

                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

            Next

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            ' When this fails partway, the toolbar and header may already be in Window while the
            ' grid is not.
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The add-installment toolbar is created only while something is still left to schedule.
    ''' </summary>
    Private Sub GeneraWindowScadenzeFat_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal TotaleScadenze As Decimal)
        Try
            ' Residual example: 1000 + 220 - 0 - 200 - 900 = 120, which is above zero, so the
            ' button appears. A residual of zero or less, including overscheduling, hides it.
            If (TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.TotaleImpSplit - TestataFattura.TotRitenuta - TotaleScadenze) > 0 Then
                Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolwindowscadenzefat", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
                Dim Descrizione As String = ""
                Dim UrlRinominaCartella As String = "app=" & Request("app")

                UrlRinominaCartella = UrlRinominaCartella & "&page=" & Request("page")
                UrlRinominaCartella = UrlRinominaCartella & "&azione=" & "inserisciscadenzafat"

                ' GeneraUrl is passed the query string before it is put into the button script.
                Call GeneraUrl(UrlRinominaCartella, False, False, True)

                If Language.ContainsKey("inserisciscadenzafat") = True Then
                    Descrizione = Language("inserisciscadenzafat")
                Else
                    Descrizione = "inserisciscadenzafat"
                End If
                ' The target Me.ClientID & "_Container4" is the same container the insert window
                ' is created in, so clicking the button loads that window there.
                ToolBar.AddButton("AjaxExecute('" & UrlRinominaCartella & "','" & Me.ClientID & "_Container4','POST');", "ButtonAdd", Descrizione, , Nothing)

                Window.Controls.Add(ToolBar)
            End If
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the summary block above the grid. It holds an icon and a title with a recalculate
    ''' button, then four rows: payment mode, invoice total breakdown, installment total and
    ''' residual.
    ''' </summary>
    Private Sub GeneraWindowScadenzeFat_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal TotaleScadenze As Decimal)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim IconDiv As HtmlGenericControl
            Dim Riga As TableRow
            Dim Cella As TableCell

            Riga = New TableRow
            Cella = New TableCell
            ' RowSpan 5 lets the icon cell cover the title row plus the four information rows
            ' added below.
            Cella.RowSpan = 5
            Cella.Width = Unit.Percentage(10)
            IconDiv = New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(IconDiv)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(80)
            ' Any non-zero residual, positive or negative, switches the title to the red warning
            ' text. Only an exact match with the installments shows the blue management title.
            If (TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.TotaleImpSplit - TestataFattura.TotRitenuta - TotaleScadenze) <> 0 Then
                Cella.CssClass = "BoldRedCell"
                If Language.ContainsKey("at_importoscadenzefat") = True Then
                    Cella.Text = Language("at_importoscadenzefat")
                Else
                    Cella.Text = "at_importoscadenzefat"
                End If
            Else
                Cella.CssClass = "BoldBlueCell"
                If Language.ContainsKey("gestionescadenzefat") = True Then
                    Cella.Text = Language("gestionescadenzefat")
                Else
                    Cella.Text = "gestionescadenzefat"
                End If
            End If
            Riga.Cells.Add(Cella)


            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(10)
            Dim LabelRicalcola As New Label
            LabelRicalcola.CssClass = "BlueCell"
            If Language.ContainsKey("ricalcola") = True Then
                LabelRicalcola.Text = Language("ricalcola")
            Else
                LabelRicalcola.Text = "ricalcola"
            End If
            Cella.Controls.Add(LabelRicalcola)

            ' The recalculate button sends the action ricalcolascadauto. Unlike the other URLs
            ' here, it passes True for the first two GeneraUrl flags.
            Dim ButtonCont As New HtmlInputButton
            Dim Url As String = "app=" & Request("app")
            Url = Url & "&page=" & Request("page")
            Url = Url & "&azione=" & "ricalcolascadauto"
            Call GeneraUrl(Url, True, True, True)
            ButtonCont.Attributes.Add("class", "ButtonRefresh")
            ' The window's action and function key lists are deactivated before the AJAX call is
            ' made. The response goes to the container2 container, and windowscadenzefat is passed
            ' as the fourth argument.
            ButtonCont.Attributes.Add("onclick", "DeActivateActionKeyList('windowscadenzefat');DeActivateFunctionKeyList('toolwindowscadenzefat');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowscadenzefat')")
            Cella.Controls.Add(ButtonCont)

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("modalitapagamentofatt") = True Then
                Cella.Text = Language("modalitapagamentofatt")
            Else
                Cella.Text = "modalitapagamentofatt"
            End If
            ' The payment-mode description is read straight from the database here, without the
            ' cache used by the grid.
            Cella.Text &= " : " & TestataFattura.ModalitaPagamento & " - " & Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE") & " "
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("totalefattimpacc") = True Then
                Cella.Text = Language("totalefattimpacc")
            Else
                Cella.Text = "totalefattimpacc"
            End If
            ' The breakdown adds the advances back to Totale and then subtracts them. For example,
            ' with Totale 800 and advances 200 it shows 1000 + taxes - 200 - split - withholding.
            ' The net amount is the same base used by the residual.
            Cella.Text &= " : " & (TestataFattura.Totale + TestataFattura.TotaleAcconti).ToString("N2") & " + " & TestataFattura.TotaleImposte.ToString("N2") & " - " & TestataFattura.TotaleAcconti.ToString("N2") & " - " & TestataFattura.TotaleImpSplit.ToString("N2") & " - " & TestataFattura.TotRitenuta.ToString("N2")
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("totalescadenze") = True Then
                Cella.Text = Language("totalescadenze")
            Else
                Cella.Text = "totalescadenze"
            End If
            Cella.Text &= " : " & TotaleScadenze.ToString("N2")
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("residuo") = True Then
                Cella.Text = Language("residuo")
            Else
                Cella.Text = "residuo"
            End If
            ' Same residual formula as the toolbar and the title colour. Keep all three in step if
            ' the formula changes.
            Cella.Text &= " : " & (TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.TotaleImpSplit - TestataFattura.TotRitenuta - TotaleScadenze).ToString("N2")
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the insert window in Container4, together with its keyboard manager and the two
    ''' helper containers used by the lookup and date controls. It owns its connection and closes it
    ''' in Finally, even when building fails.
    ''' </summary>
    Private Sub GeneraWindowInserisciScadenzaFat()
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Container4 is the target named by the toolbar button. The confirm button later posts
            ' back into it as well.
            Dim Window As New WebWindow.WebWindow(Login, "windowinserisciscadenzafat", True, Me.ClientID & "_Container4")
            If Language.ContainsKey("inserisciscadenzafat") = True Then
                Window.Title = Language("inserisciscadenzafat")
            Else
                Window.Title = "inserisciscadenzafat"
            End If
            Window.Width = 600
            Window.Height = 300

            Call GeneraWindowInserisciScadenzaFat_Tabella(Window, DBData)

            ' Closing the window turns off the key lists registered for it, the same way the
            ' confirm button does before it posts.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowinserisciscadenzafat');DeActivateFunctionKeyList('toolwindowinserisciscadenzafat');"

            Me.Controls.Add(Window)

            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowinserisciscadenzafat")
            Me.Controls.Add(KeyboardManager)

            ' Container6 and Container7 are added after the window. They are the targets passed to
            ' the lookup popup and the date selector in the insert table.
            Dim Output As New HtmlGenericControl("DIV")
            Output.ID = "Container6"
            Me.Controls.Add(Output)

            Output = New HtmlGenericControl("DIV")
            Output.ID = "Container7"
            Me.Controls.Add(Output)

            ' This Close runs on success. The Finally block covers the exception path, and its
            ' state check avoids a second close.
            DBData.Close()
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the insert form. It needs chiavefattura in the request to load the invoice, and it
    ''' fills each field from the request when that field is already there, so a re-render keeps
    ''' what the user typed.
    ''' </summary>
    Private Sub GeneraWindowInserisciScadenzaFat_Tabella(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection)
        Try
            ' The header is added before the invoice is loaded. If loading fails, the window still
            ' shows its title but has no form.
            Call GeneraWindowInserisciScadenzaFat_Tabella_Intestazione(Window)

            ' Integer.Parse throws on a blank or non-numeric key. The exception is caught below
            ' and logged, and the form is not built.
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, Integer.Parse((Request("chiavefattura") & "").Trim))
            ' A key of zero or less is treated as "invoice not found". The thrown message includes
            ' the requested key.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_recuperaTestataFatturaVendita_" & Request("chiavefattura"))
            End If

            ' The invoice's payment mode must exist. It supplies the mode shown at the top and the
            ' default mode for the new installment.
            Dim ModPag As PWKernel.FunzioniModalitaPagamento.ModalitaPagamento = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBData, TestataFattura.ModalitaPagamento, False)
            If (ModPag.Codice & "").Trim = "" Then
                Throw New Exception("er_reupera_modalitapag_" & TestataFattura.ModalitaPagamento)
            End If

            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"

            Dim Riga As TableRow
            Dim CellaPad As TableCell

            Riga = New TableRow
            CellaPad = New TableCell
            CellaPad.CssClass = "PadCell"

            ' The form is an inner two-column table, 40 percent label and 60 percent field, nested
            ' inside a padded single-cell outer table.
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellSpacing = 5
            Table.CellPadding = 0

            Dim Row As TableRow
            Dim CellA As TableCell

            Row = New TableRow
            CellA = New TableCell
            CellA.ColumnSpan = 2
            If Language.ContainsKey("modalitapagamentofatt") = True Then
                CellA.Text = Language("modalitapagamentofatt")
            Else
                CellA.Text = "modalitapagamentofatt"
            End If
            CellA.Text &= " : " & ModPag.Codice & " - " & ModPag.Descrizione
            Row.Cells.Add(CellA)
            Table.Rows.Add(Row)

            Row = New TableRow
            CellA = New TableCell
            CellA.ColumnSpan = 2
            CellA.Text = " "
            Row.Cells.Add(CellA)
            Table.Rows.Add(Row)

            Row = New TableRow
            CellA = New TableCell
            CellA.Width = Unit.Percentage(40)
            If Language.ContainsKey("data") = True Then
                CellA.Text = Language("data")
            Else
                CellA.Text = "data"
            End If
            Row.Cells.Add(CellA)

            CellA = New TableCell
            CellA.Width = Unit.Percentage(60)
            ' The date selector writes into Container7. It is pre-set only when the request
            ' carries a date that Utility.IsDate accepts.
            Dim CampoDataScadenza As New SelezionaData.SelezionaData(Login, "SelDataScadenza", Me.ClientID & "_Container7", False)
            CampoDataScadenza.HighLight = True
            If Utility.IsDate(Request("datascadenza") & "") = True Then
                Call CampoDataScadenza.Parse(Request("datascadenza"))
            End If
            CellA.Controls.Add(CampoDataScadenza)
            Row.Cells.Add(CellA)
            Table.Rows.Add(Row)

            Row = New TableRow
            CellA = New TableCell
            CellA.Width = Unit.Percentage(40)
            If Language.ContainsKey("modalitapagamento") = True Then
                CellA.Text = Language("modalitapagamento")
            Else
                CellA.Text = "modalitapagamento"
            End If
            Row.Cells.Add(CellA)

            CellA = New TableCell
            CellA.Width = Unit.Percentage(60)
            Dim RicercaModPag As New PopUpRicerca.PopupRicerca(Login, "RicercaModPagamento", "an_modpag", Me.ClientID & "_Container6", Login.DBAziendaString, Application, Me.ClientID & "_Container7", False)
            RicercaModPag.Width = Unit.Percentage(90)
            RicercaModPag.HighLight = True
            ' Default mode order: the request value first; then, for an installment-based mode,
            ' the first rate's mode; otherwise the invoice's own mode. An installment-based mode
            ' with no rates leaves the field empty.
            If (Request("codmodpag") & "").Trim() <> "" Then
                RicercaModPag.Value = Request("codmodpag")
            Else
                If ModPag.TipoRate = PWKernel.FunzioniModalitaPagamento.TipoRate.ConRate Then
                    If ModPag.ListaRate IsNot Nothing AndAlso ModPag.ListaRate.Count > 0 Then
                        RicercaModPag.Value = ModPag.ListaRate(0).CodModPagRata
                    End If
                Else
                    RicercaModPag.Value = ModPag.Codice
                End If
            End If
            CellA.Controls.Add(RicercaModPag)
            Row.Cells.Add(CellA)
            Table.Rows.Add(Row)

            Row = New TableRow
            CellA = New TableCell
            If Language.ContainsKey("importo") = True Then
                CellA.Text = Language("importo")
            Else
                CellA.Text = "importo"
            End If
            Row.Cells.Add(CellA)

            CellA = New TableCell
            Dim TextBoxImporto As New TextBox
            TextBoxImporto.CssClass = "InputRedRight"
            TextBoxImporto.Width = Unit.Pixel(110)
            ' The client-side check runs on every key release to keep the amount field decimal.
            TextBoxImporto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' The rendered id becomes Me.ClientID & "_TextImporto", which is the id the confirm
            ' script reads. Renaming this ID means changing that script too.
            TextBoxImporto.ID = "TextImporto"
            If (Request("importo") & "").Trim() <> "" Then
                TextBoxImporto.Text = Request("importo")
            End If
            CellA.Controls.Add(TextBoxImporto)
            Row.Cells.Add(CellA)
            Row.Cells.Add(CellA)
            Table.Rows.Add(Row)

            Row = New TableRow
            CellA = New TableCell
            If Language.ContainsKey("note") = True Then
                CellA.Text = Language("note")
            Else
                CellA.Text = "note"
            End If
            Row.Cells.Add(CellA)

            CellA = New TableCell
            Dim TextBoxNote As New TextBox
            TextBoxNote.CssClass = "InputWhite"
            TextBoxNote.Width = Unit.Percentage(90)
            TextBoxNote.ID = "TextNote"
            ' MaxLength limits only what the browser accepts. The note is still sent in the query
            ' string.
            TextBoxNote.MaxLength = 8000
            If (Request("note") & "").Trim() <> "" Then
                TextBoxNote.Text = Request("note")
            End If
            CellA.Controls.Add(TextBoxNote)
            Row.Cells.Add(CellA)
            Table.Rows.Add(Row)

            Row = New TableRow
            CellA = New TableCell
            CellA.ColumnSpan = 2
            CellA.Text = "&nbsp;"
            Row.Cells.Add(CellA)
            Table.Rows.Add(Row)

            Row = New TableRow
            CellA = New TableCell
            CellA.ColumnSpan = 2
            CellA.HorizontalAlign = HorizontalAlign.Right

            Dim Button As HtmlInputButton = New HtmlInputButton
            If Language.ContainsKey("conferma") = True Then
                Button.Value = Language("conferma")
            Else
                Button.Value = "conferma"
            End If
            Button.Attributes.Add("class", "ButtonBlue")

            ' Request values are JavaScript-encoded because the whole URL ends up inside a
            ' single-quoted script literal.
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app") & "")
            Url = Url & "&page=" & HttpUtility.JavaScriptStringEncode(Request("page") & "")
            Url = Url & "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione") & "")
            ' The confirmato=true flag tells the handler to save the installment rather than
            ' redisplay the form.
            Url = Url & "&confermato=true"
            ' The single quotes break out of the script literal, so each field's value is read
            ' when the button is clicked, not when the page is rendered.
            Url = Url & "&importo='+ $('" & Me.ClientID & "_TextImporto').value +'"
            Url = Url & "&codmodpag='+ $('" & Me.ClientID & "_RicercaModPagamento_Hidden').value +'"
            ' Year, month and day are padded to 4, 2 and 2 digits and joined. This gives the
            ' yyyyMMdd form that the list parses with ParseExact.
            Url = Url & "&datascadenza='+PadLeftNumber($('" & Me.ClientID & "_SelDataScadenza_Anno').value, 4)+PadLeftNumber($('" & Me.ClientID & "_SelDataScadenza_Mese').value, 2)+PadLeftNumber($('" & Me.ClientID & "_SelDataScadenza_Giorno').value, 2) +'"
            Url = Url & "&note='+ encodeURIComponent($('" & Me.ClientID & "_TextNote').value) +'"
            Call GeneraUrl(Url, False, False, True)

            ' The key lists are deactivated first, and then the response replaces Container4, the
            ' same container that holds this window.
            Url = "DeActivateActionKeyList('windowinserisciscadenzafat');DeActivateFunctionKeyList('toolwindowinserisciscadenzafat');AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST','windowinserisciscadenzafat')"

            Button.Attributes.Add("onclick", Url)
            CellA.Controls.Add(Button)

            Row.Cells.Add(CellA)
            Table.Rows.Add(Row)

            CellaPad.Controls.Add(Table)
            ' The outer pad table gets its single row and cell only after the inner form is
            ' complete.
            Riga.Controls.Add(CellaPad)
            Tabella.Controls.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the insert window's title block: a fixed 80-pixel icon cell next to the localized
    ''' title.
    ''' </summary>
    Private Sub GeneraWindowInserisciScadenzaFat_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim IconDiv As HtmlGenericControl
            Dim Riga As TableRow
            Dim Cella As TableCell

            Riga = New TableRow
            Cella = New TableCell
            Cella.RowSpan = 4
            Cella.Width = Unit.Pixel(80)
            IconDiv = New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(IconDiv)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("inserisciscadenzafat") = True Then
                Cella.Text = Language("inserisciscadenzafat")
            Else
                Cella.Text = "inserisciscadenzafat"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
