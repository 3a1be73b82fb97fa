' Builds the hidden panels of a window that acts on one simulated production load, and checks
' whether that load may be programmed. Each panel builder takes the load record and appends its
' own table to a caller-supplied cell: program load, change plant, split load, and move load. Each
' confirm button posts an Ajax URL made of JavaScript-encoded request parameters plus values read
' in the browser. The shared fields Login, Utility, Language, ListaModuli and
' FunzioniOrdiniProduzione are read without null checks, so they must be set before any of these
' methods runs. ControllaProgrammaCaricoProdSimulato returns a message key that is empty when the
' load passes every check.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.Language
Imports TelnoVan.ListaModuli
Imports TelnoVan.Email

Partial Public Class ProgrammazioneProduzione
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Current user context; its Utente is passed to every error log and its DBAziendaString is
    ''' used to open the company database and build the plant search popup.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper object used here for LogRecord in every Catch block and for IsDate when choosing
    ''' which date to show.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translation table keyed by label name; every lookup falls back to the key itself, so a
    ''' missing translation shows the raw key instead of throwing.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Module switches keyed by module name; values are read with Boolean.Parse, so they must be
    ''' "True" or "False" text.
    ''' </summary>
    Dim ListaModuli As Dictionary(Of String, String)
    ''' <summary>
    ''' Kernel object that loads loads, phases and orders and computes phase end dates.
    ''' </summary>
    Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione

#Region "CARICO PRODUZIONE SIMULATO"

    ''' <summary>
    ''' Appends the hidden "program load" panel to CellP: an explanation row, a single/whole-phase
    ''' choice, a spacer and a confirm button that posts azione=programmacaricoprodsim with the
    ''' chosen option.
    ''' </summary>
    Private Sub GeneraWindowCaricoProduzioneSimulato_Tabella_ProgrammaCarico(ByRef CellP As TableCell, ByVal CaricoProduzione As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione)
        Try
            Dim TablePadre As New Table
            ' The client script written by the move-load panel hides this table by ClientID plus
            ' "_TableProgrammaCarico", so this ID must stay in step with that script.
            TablePadre.ID = "TableProgrammaCarico"
            TablePadre.CssClass = "WhiteTable"
            TablePadre.Width = Unit.Percentage(100)
            TablePadre.CellPadding = 1
            TablePadre.CellSpacing = 0
            ' The panel starts hidden and is only shown by client-side code; the move-load panel
            ' is the only one in this region that can render visible.
            TablePadre.Attributes.Add("style", "display:none")

            Dim Row As New TableRow
            Dim Cell As New TableCell

            'SPIEGAZIONE
            Cell.ColumnSpan = 4

            ' Colour and explanation key depend on the row type: a phase row gets blue and
            ' "spiegazioneprogrammacarico", any other type gets green and the separate key
            ' "spiegazionesprogrammacarico".
            If CaricoProduzione.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.RigaFase Then
                Cell.CssClass = "BlueCell"
                If Language.ContainsKey("spiegazioneprogrammacarico") Then
                    Cell.Text = Language("spiegazioneprogrammacarico")
                Else
                    Cell.Text = "spiegazioneprogrammacarico"
                End If
            Else
                Cell.CssClass = "GreenCell"
                If Language.ContainsKey("spiegazionesprogrammacarico") Then
                    Cell.Text = Language("spiegazionesprogrammacarico")
                Else
                    Cell.Text = "spiegazionesprogrammacarico"
                End If
            End If

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)


            'PROGRAMMA CARICO SINGOLO / INTERA FASE
            Row = New TableRow
            ' The confirm URL reads the selection through ClientID plus "_rowprogrammacarico", so
            ' this row ID and that string must match.
            Row.ID = "rowprogrammacarico"

            Cell = New TableCell
            Cell.Width = Unit.Percentage(30)
            If Language.ContainsKey("caricosingolo") Then
                Cell.Text = Language("caricosingolo")
            Else
                Cell.Text = "caricosingolo"
            End If

            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(20)
            Dim RadioButtonSingolo As New HtmlInputRadioButton
            RadioButtonSingolo.Value = "singolo"
            Cell.Controls.Add(RadioButtonSingolo)

            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(30)
            If Language.ContainsKey("interafase") Then
                Cell.Text = Language("interafase")
            Else
                Cell.Text = "interafase"
            End If

            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(20)
            Dim RadioButtonFase As New HtmlInputRadioButton
            RadioButtonFase.Value = "interafase"
            ' The whole-phase option is preselected, so confirming without touching the radios
            ' sends "interafase".
            RadioButtonFase.Checked = True
            Cell.Controls.Add(RadioButtonFase)

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 4
            Cell.Text = "&nbsp;"

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 4
            Cell.HorizontalAlign = HorizontalAlign.Right

            Dim button As New HtmlInputButton
            button.ID = "ButtonConferma"
            button.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                button.Value = Language("conferma")
            Else
                button.Value = "conferma"
            End If

            ' The URL is spliced into a single-quoted JavaScript string inside onclick;
            ' ParametroScript escapes the request values so quotes in them cannot end that string
            ' early.
            Dim url As String = "app=" & ParametroScript("app")
            url &= "&page=" & ParametroScript("page")
            url &= "&azione=programmacaricoprodsim"
            url &= "&chiavecarico=" & ParametroScript("chiavecarico")
            ' The "'+ ... +'" pieces close the JavaScript literal, call encodeURIComponent on what
            ' CheckedDataToString returns for the row, and reopen it, so the selection is taken at
            ' click time and not at render time.
            url &= "&selezione='+encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_rowprogrammacarico','value'))+'"
            GeneraUrl(url, True, True, True)

            ' On click, the window's action and function key lists are switched off first, then
            ' the URL plus confermato=true is posted to the container named by the request's
            ' container2 parameter.
            button.Attributes.Add("onclick", "DeActivateActionKeyList('windowcaricoprodsim');DeActivateFunctionKeyList('toolwindowcaricoprodsim');AjaxExecute('" & url & "&confermato=true','" & ParametroScript("container2") & "','POST','windowcaricoprodsim');")

            Cell.Controls.Add(button)

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            ' Adding the table to CellP is the last step, so if any earlier step throws, the
            ' caller's cell receives nothing from this method.
            CellP.Controls.Add(TablePadre)
        Catch ex As Exception
            ' Errors are logged and swallowed; the caller gets no signal that the panel was not
            ' built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the hidden "change plant" panel: an explanation, a plant search popup, the
    ''' single/whole-phase choice and a confirm button that posts azione=cambiaimpiantoprodsim with
    ''' the selection and the chosen plant.
    ''' </summary>
    Private Sub GeneraWindowCaricoProduzioneSimulato_Tabella_CambiaImpianto(ByRef CellP As TableCell, ByVal CaricoProduzione As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione)
        Try
            Dim TablePadre As New Table
            TablePadre.ID = "TableCambiaImpianto"
            TablePadre.CssClass = "WhiteTable"
            TablePadre.Width = Unit.Percentage(100)
            TablePadre.CellPadding = 1
            TablePadre.CellSpacing = 0
            TablePadre.Attributes.Add("style", "display:none")

            Dim Row As New TableRow
            Dim Cell As New TableCell

            'SPIEGAZIONE
            Cell.ColumnSpan = 4
            ' Red marks this panel apart from the blue/green program panel and the orange split
            ' panel.
            Cell.CssClass = "RedCell"
            If Language.ContainsKey("spiegazionecambiaimpianto") Then
                Cell.Text = Language("spiegazionecambiaimpianto")
            Else
                Cell.Text = "spiegazionecambiaimpianto"
            End If
            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.Width = Unit.Percentage(30)

            If Language.ContainsKey("impiantodestinazione") Then
                Cell.Text = Language("impiantodestinazione")
            Else
                Cell.Text = "impiantodestinazione"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.ColumnSpan = 3

            ' The popup is given the ID "RicercaImpianto"; the confirm URL reads the element
            ' ClientID plus "_RicercaImpianto_Hidden", so the popup's ID and that name must agree.
            Dim PopUp As New PopUpRicerca.PopupRicerca(Login, "RicercaImpianto", "an_prz_impianti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopUp.Width = Unit.Percentage(90)

            Cell.Controls.Add(PopUp)
            Row.Cells.Add(Cell)
            TablePadre.Rows.Add(Row)

            'PROGRAMMA CARICO SINGOLO / INTERA FASE
            Row = New TableRow
            ' Row ID read by the confirm URL as ClientID plus "_rowcambiaimpianto"; it differs
            ' from the program panel's row so the two selections stay apart.
            Row.ID = "rowcambiaimpianto"

            Cell = New TableCell
            Cell.Width = Unit.Percentage(30)
            If Language.ContainsKey("caricosingolo") Then
                Cell.Text = Language("caricosingolo")
            Else
                Cell.Text = "caricosingolo"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(20)
            Dim RadioButtonSingolo As New HtmlInputRadioButton
            RadioButtonSingolo.Value = "singolo"
            Cell.Controls.Add(RadioButtonSingolo)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(30)
            If Language.ContainsKey("interafase") Then
                Cell.Text = Language("interafase")
            Else
                Cell.Text = "interafase"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(20)
            Dim RadioButtonFase As New HtmlInputRadioButton
            RadioButtonFase.Value = "interafase"
            ' Same default as the program panel: whole phase is preselected.
            RadioButtonFase.Checked = True
            Cell.Controls.Add(RadioButtonFase)
            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            'bottone conferma
            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 4
            Cell.Text = "&nbsp;"

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 4
            Cell.HorizontalAlign = HorizontalAlign.Right

            Dim button As New HtmlInputButton
            button.ID = "ButtonConferma"
            button.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                button.Value = Language("conferma")
            Else
                button.Value = "conferma"
            End If

            Dim url As String = "app=" & ParametroScript("app")
            url &= "&page=" & ParametroScript("page")
            url &= "&azione=cambiaimpiantoprodsim"
            url &= "&chiavecarico=" & ParametroScript("chiavecarico")
            url &= "&selezione='+encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_rowcambiaimpianto','value'))+'"
            ' The plant value is taken in the browser when the button is clicked and URL-encoded,
            ' like the selection one line above.
            url &= "&impianto='+encodeURIComponent($('" & Me.ClientID & "_RicercaImpianto_Hidden').value)+'"
            GeneraUrl(url, True, True, True)

            ' Same click sequence as the program panel; only azione and the extra parameters
            ' differ.
            button.Attributes.Add("onclick", "DeActivateActionKeyList('windowcaricoprodsim');DeActivateFunctionKeyList('toolwindowcaricoprodsim');AjaxExecute('" & url & "&confermato=true','" & ParametroScript("container2") & "','POST','windowcaricoprodsim');")

            Cell.Controls.Add(button)

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            CellP.Controls.Add(TablePadre)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the hidden "split load" panel, which has two rows (hours and quantity). In each row
    ''' the user types part 1 and the browser shows part 2 as total minus part 1. The confirm button
    ''' posts azione=dividicaricoprodsim with both part-1 values.
    ''' </summary>
    Private Sub GeneraWindowCaricoProduzioneSimulato_Tabella_DividiCarico(ByRef CellP As TableCell, ByVal CaricoProduzione As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione)
        Try
            Dim TablePadre As New Table
            TablePadre.ID = "TableDividiCarico"
            TablePadre.CssClass = "WhiteTable"
            TablePadre.Width = Unit.Percentage(100)
            TablePadre.CellPadding = 1
            TablePadre.CellSpacing = 0
            TablePadre.Attributes.Add("style", "display:none")

            Dim Row As New TableRow
            Dim Cell As New TableCell

            'SPIEGAZIONE
            Cell.ColumnSpan = 5
            Cell.CssClass = "OrangeCell"
            If Language.ContainsKey("spiegazionedividicarico") Then
                Cell.Text = Language("spiegazionedividicarico")
            Else
                Cell.Text = "spiegazionedividicarico"
            End If
            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            'DIVIDI CARICO ORE
            Row = New TableRow

            Cell = New TableCell
            Cell.Width = Unit.Percentage(30)
            If Language.ContainsKey("totaleore") Then
                Cell.Text = Language("totaleore")
            Else
                Cell.Text = "totaleore"
            End If
            ' The total is shown next to the label with the "N" format, so it follows the server
            ' culture's separators and decimals.
            Cell.Text &= " (" & CaricoProduzione.TempoTotale.ToString("N") & ")"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(20)
            If Language.ContainsKey("parte1") Then
                Cell.Text = Language("parte1")
            Else
                Cell.Text = "parte1"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(15)
            Dim TextBox As New TextBox
            TextBox.CssClass = "InputWhite"
            TextBox.ID = "TotaleOre1"
            TextBox.Width = Unit.Percentage(80)
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")

            ' After a round trip the part-1 hours are restored from the request; a blank or
            ' missing value leaves the box empty.
            If (Request("totaleore") & "").Trim <> "" Then TextBox.Text = Request("totaleore")

            ' The total is rounded to 2 decimals and any comma becomes a dot so JavaScript can
            ' read it as a number. Example: total 12.5 and input "4,25" become 12.5-4.25, shown as
            ' "8.25" by toFixed(2). Only the first comma in the input is replaced.
            TextBox.Attributes.Add("onchange", "$('" & Me.ClientID & "_TotaleOre2').innerText=(" & Math.Round(CaricoProduzione.TempoTotale, 2).ToString.Replace(",", ".") & "-$('" & Me.ClientID & "_TotaleOre1').value.replace(',', '.')).toFixed(2)")

            Cell.Controls.Add(TextBox)

            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(20)
            If Language.ContainsKey("parte2") Then
                Cell.Text = Language("parte2")
            Else
                Cell.Text = "parte2"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(15)
            Dim Label As New System.Web.UI.WebControls.Label
            ' Filled only by the onchange handler above, so it stays empty until part 1 is edited,
            ' even when part 1 was restored from the request.
            Label.ID = "TotaleOre2"
            Cell.Controls.Add(Label)
            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            'DIVIDI CARICO QUANTITA
            Row = New TableRow

            Cell = New TableCell
            If Language.ContainsKey("quantita") Then
                Cell.Text = Language("quantita")
            Else
                Cell.Text = "quantita"
            End If
            Cell.Text &= " (" & CaricoProduzione.Quantita.ToString("N") & ")"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            If Language.ContainsKey("parte1") Then
                Cell.Text = Language("parte1")
            Else
                Cell.Text = "parte1"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            TextBox = New TextBox
            TextBox.CssClass = "InputWhite"
            TextBox.ID = "Quantita1"
            TextBox.Width = Unit.Percentage(80)
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")

            ' Same restore rule as the hours box, read from the "quantita" parameter.
            If (Request("quantita") & "").Trim <> "" Then TextBox.Text = Request("quantita")

            ' Same client-side subtraction as for hours, using the load quantity rounded to 2
            ' decimals.
            TextBox.Attributes.Add("onchange", "$('" & Me.ClientID & "_Quantita2').innerText=(" & Math.Round(CaricoProduzione.Quantita, 2).ToString.Replace(",", ".") & "-$('" & Me.ClientID & "_Quantita1').value.replace(',', '.')).toFixed(2)")

            Cell.Controls.Add(TextBox)

            Row.Cells.Add(Cell)

            Cell = New TableCell
            If Language.ContainsKey("parte2") Then
                Cell.Text = Language("parte2")
            Else
                Cell.Text = "parte2"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Label = New System.Web.UI.WebControls.Label
            Label.ID = "Quantita2"
            Cell.Controls.Add(Label)
            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            'bottone conferma
            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 5
            Cell.Text = "&nbsp;"

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 5
            Cell.HorizontalAlign = HorizontalAlign.Right

            Dim button As New HtmlInputButton
            button.ID = "ButtonConferma"
            button.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                button.Value = Language("conferma")
            Else
                button.Value = "conferma"
            End If

            Dim url As String = "app=" & ParametroScript("app")
            url &= "&page=" & ParametroScript("page")
            url &= "&azione=dividicaricoprodsim"
            url &= "&chiavecarico=" & ParametroScript("chiavecarico")

            ' Only the two part-1 textbox values are sent; the part-2 labels are display only and
            ' are not part of the URL.
            url &= "&totaleore='+encodeURIComponent($('" & Me.ClientID & "_TotaleOre1').value)+'"
            url &= "&quantita='+encodeURIComponent($('" & Me.ClientID & "_Quantita1').value)+'"
            GeneraUrl(url, True, True, True)

            button.Attributes.Add("onclick", "DeActivateActionKeyList('windowcaricoprodsim');DeActivateFunctionKeyList('toolwindowcaricoprodsim');AjaxExecute('" & url & "&confermato=true','" & ParametroScript("container2") & "','POST','windowcaricoprodsim');")

            Cell.Controls.Add(button)

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            CellP.Controls.Add(TablePadre)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the "move load" panel, where the user picks new start and end dates for the load's
    ''' phase. A refresh button posts the chosen start date back so the end date can be recomputed
    ''' from it. DBData is used only for that recomputation and is opened and closed by the caller.
    ''' </summary>
    Private Sub GeneraWindowCaricoProduzioneSimulato_Tabella_SpostaCarico(ByRef CellP As TableCell, ByVal CaricoProduzione As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione, ByRef DBData As OdbcConnection)
        Try
            ' Phase dates and quantity supply the default dates and the input for the end-date
            ' calculation.
            Dim FaseProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(CaricoProduzione.ChiaveFase)


            ' SubUrl is shared by the refresh button and the confirm button; the refresh button
            ' adds azione and confermato itself, and the confirm button appends more keys later.
            Dim SubUrl As String = "app=" & ParametroScript("app")
            SubUrl &= "&page=" & ParametroScript("page")
            SubUrl &= "&chiavecarico=" & ParametroScript("chiavecarico")
            ' Each date is built in the browser as a plain digit string: year padded to 4, month
            ' and day to 2, so month 3 becomes "03". The server then reads it with IsDate and as
            ' an Integer.
            SubUrl &= "&datainizio='+PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Giorno').value, 2)+'"
            SubUrl &= "&datafine='+PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Giorno').value, 2)+'"

            GeneraUrl(SubUrl, True, True, True)

            Dim TablePadre As New Table
            TablePadre.ID = "TableSpostaCarico"
            TablePadre.CssClass = "WhiteTable"
            TablePadre.Width = Unit.Percentage(100)
            TablePadre.CellPadding = 1
            TablePadre.CellSpacing = 0

            ' The panel renders visible only when the request comes from the refresh button, so
            ' the user stays on it after the end date is recomputed.
            If (Request("confermato") & "") <> "ricalcoladatafine" Then TablePadre.Attributes.Add("style", "display:none")

            Dim Row As New TableRow
            Dim Cell As New TableCell

            ' On a refresh round trip this script resets the other three panel buttons to gray,
            ' hides their tables, shows this table and marks its own button green, restoring the
            ' view the user was on.
            If (Request("confermato") & "").Trim = "ricalcoladatafine" Then
                Dim Script As New HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "$('" & Me.ClientID & "_ButtonProgrammaCarico').className='ButtonGray';" &
                    "$('" & Me.ClientID & "_ButtonDividiCarico').className='ButtonGray';" &
                    "$('" & Me.ClientID & "_ButtonCambiaImpianto').className='ButtonGray';" &
                    "$('" & Me.ClientID & "_TableProgrammaCarico').hide();" &
                    "$('" & Me.ClientID & "_TableCambiaImpianto').hide();" &
                    "$('" & Me.ClientID & "_TableDividiCarico').hide();" &
                    "$('" & Me.ClientID & "_TableSpostaCarico').show();" &
                    "$('" & Me.ClientID & "_ButtonSpostaCarico').className='ButtonGreen';"
                ' The script goes into the control itself, not into CellP, so it is emitted even
                ' though it sits outside the panel's table.
                Me.Controls.Add(Script)
            End If

            'SPIEGAZIONE
            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 4
            Cell.CssClass = "GreenCell"
            If Language.ContainsKey("spiegazionespostacarico") Then
                Cell.Text = Language("spiegazionespostacarico")
            Else
                Cell.Text = "spiegazionespostacarico"
            End If
            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            'INIZIO - FINE AI QUALI SPOSTARE IL CARICO - DATE copiate da Riga Fase
            Row = New TableRow
            Cell = New TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("datainizio") Then
                Cell.Text = Language("datainizio")
            Else
                Cell.Text = "datainizio"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(30)
            'data inizio
            Dim SelezionaData As New SelezionaData.SelezionaData(Login, "SelDataInizio", Me.ClientID & "_Container5", False)
            SelezionaData.Width = Unit.Percentage(80)
            ' Start date priority: the value posted from the browser, then the phase's programmed
            ' start, then its planned start; if none is a date, the selector keeps its own
            ' default.
            If Utility.IsDate(Request("datainizio") & "") Then
                SelezionaData.Parse(Request("datainizio"))
            ElseIf Utility.IsDate(FaseProduzione.DataInizioProgr & "") Then
                SelezionaData.Parse(FaseProduzione.DataInizioProgr)
            ElseIf Utility.IsDate(FaseProduzione.DataInizioPrevista & "") Then
                SelezionaData.Parse(FaseProduzione.DataInizioPrevista)
            End If
            Cell.Controls.Add(SelezionaData)

            'bottone ricalcoladatafine
            Dim ButtonRicalcolaDataFine As New HtmlInputButton
            ButtonRicalcolaDataFine.Attributes.Add("class", "ButtonRefresh")
            If Language.ContainsKey("ricalcoladatafine") Then
                ButtonRicalcolaDataFine.Attributes.Add("title", Language("ricalcoladatafine"))
            Else
                ButtonRicalcolaDataFine.Attributes.Add("title", "ricalcoladatafine")
            End If

            ' Posts the current dates with the request's own azione and
            ' confermato=ricalcoladatafine, which makes the server take the recalculation branch
            ' below.
            ButtonRicalcolaDataFine.Attributes.Add("onclick", "DeActivateActionKeyList('windowcaricoprodsim');DeActivateFunctionKeyList('toolwindowcaricoprodsim');AjaxExecute('" & SubUrl & "&azione=" & ParametroScript("azione") & "&confermato=ricalcoladatafine','" & ParametroScript("container2") & "','POST','windowcaricoprodsim');")
            Cell.Controls.Add(ButtonRicalcolaDataFine)

            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("datafine") Then
                Cell.Text = Language("datafine")
            Else
                Cell.Text = "datafine"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(30)
            Dim SelezionaData3 As New SelezionaData.SelezionaData(Login, "SelDataFine", Me.ClientID & "_Container5", False)
            SelezionaData3.Width = Unit.Percentage(80)
            ' The end date is recomputed only on a refresh round trip that carries a valid start
            ' date; otherwise it follows the same priority as the start date.
            If (Request("confermato") & "").ToString.Trim = "ricalcoladatafine" AndAlso Utility.IsDate(Request("datainizio")) Then
                ' The yyyyMMdd string is converted implicitly to an Integer, which is the form the
                ' kernel's date calculation takes.
                Dim DataInizio As Integer = Request("datainizio")
                Dim DataFine As Integer = 0
                Dim Quantita As Decimal = FaseProduzione.Quantita

                ' A "quantita" request value overrides the phase quantity and is parsed with the
                ' server culture, so its decimal separator must match that culture or
                ' Decimal.Parse throws.
                If (Request("quantita") & "").Trim <> "" Then
                    Quantita = Decimal.Parse(Request("quantita") & "")
                Else
                    Quantita = FaseProduzione.Quantita
                End If


                ' DataFine is filled by the call from the product, quantity, phase code and start
                ' date. A False result throws, which lands in the Catch, so the whole panel is
                ' left out of CellP.
                If Not FunzioniOrdiniProduzione.CalcolaDataInizioFineFaseProdDaDataInizio(DBData, Nothing, FaseProduzione.CodiceProdotto, Quantita, FaseProduzione.CodiceFase, DataInizio, DataFine) Then Throw New Exception("er_CalcolaDataInizioFineFaseProdDaDataInizio")

                'riporto la data nella classe data
                SelezionaData3.Parse(DataFine)

            ElseIf Utility.IsDate(Request("datafine") & "") Then
                ' Without a recalculation the end date priority is: the posted value, then the
                ' phase's programmed end, then its planned end.
                SelezionaData3.Parse(Request("datafine"))
            ElseIf Utility.IsDate(FaseProduzione.DataFineProgr & "") Then
                SelezionaData3.Parse(FaseProduzione.DataFineProgr)
            ElseIf Utility.IsDate(FaseProduzione.DataFinePrevista & "") Then
                SelezionaData3.Parse(FaseProduzione.DataFinePrevista)
            End If
            Cell.Controls.Add(SelezionaData3)
            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            'bottone conferma
            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 4
            Cell.Text = "&nbsp;"

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 4
            Cell.HorizontalAlign = HorizontalAlign.Right

            Dim button As New HtmlInputButton
            button.ID = "ButtonConferma"
            button.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                button.Value = Language("conferma")
            Else
                button.Value = "conferma"
            End If


            ' The phase and program keys are added only for the confirm button; the refresh
            ' button's onclick was already built without them.
            SubUrl &= "&chiavefase=" & CaricoProduzione.ChiaveFase
            SubUrl &= "&chiaveprogramma=" & CaricoProduzione.ChiaveProgramma

            ' The action depends on the row type: a program row maps to modificaprogprod and a
            ' phase row to modificafaseprod; any other type adds no azione.
            If CaricoProduzione.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.RigaProgramma Then
                SubUrl &= "&azione=modificaprogprod"
            ElseIf CaricoProduzione.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.RigaFase Then
                SubUrl &= "&azione=modificafaseprod"
            End If

            ' The confirm button also sends confermato=ricalcoladatafine, so on return this panel
            ' is shown again by the visibility rule above.
            button.Attributes.Add("onclick", "DeActivateActionKeyList('windowcaricoprodsim');DeActivateFunctionKeyList('toolwindowcaricoprodsim');AjaxExecute('" & SubUrl & "&confermato=ricalcoladatafine','" & ParametroScript("container2") & "','POST','windowcaricoprodsim');")

            Cell.Controls.Add(button)

            Row.Cells.Add(Cell)

            TablePadre.Rows.Add(Row)

            CellP.Controls.Add(TablePadre)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a request parameter escaped for use inside a JavaScript string literal; a missing
    ''' parameter gives an empty string. Example: a value a'b becomes a\'b, so it cannot end the
    ''' surrounding '...' early.
    ''' </summary>
    Private Function ParametroScript(ByVal Nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Request(Nome) & "")
    End Function

    ''' <summary>
    ''' Returns "" when the simulated load may be programmed, an "at_" key when a business rule
    ''' blocks it, or "er_control" when any step throws. Example: a load whose order is not
    ''' confirmed returns "at_ordinenonconfermato".
    ''' </summary>
    Private Function ControllaProgrammaCaricoProdSimulato() As String
        Dim DBData As New OdbcConnection
        Try
            ' All checks apply only when this module switch is on; a missing key or "False" skips
            ' them and returns "". A value that is not valid Boolean text throws and gives
            ' "er_control".
            If ListaModuli.ContainsKey("VISUALIZZASTAMPIPRESSEMESCOLE") AndAlso Boolean.Parse(ListaModuli("VISUALIZZASTAMPIPRESSEMESCOLE")) = True Then
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()

                Dim CaricoProduzione As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione = FunzioniOrdiniProduzione.RecuperaCaricoProduzioneSimulato(DBData, Request("chiavecarico"))

                ' A load that cannot be found comes back with a key of zero or less; throwing here
                ' turns that into "er_control" and logs the key that was asked for.
                If CaricoProduzione.Chiave <= 0 Then Throw New Exception("er_CaricoProduzione_" & Request("chiavecarico"))
                Dim CombinazionePresseStampiMescole As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, CaricoProduzione.ChiaveOrdine)
                ' A missing press/mold/compound combination on the order is a warning, not an
                ' error, so it returns a message key instead of throwing.
                If CombinazionePresseStampiMescole.Chiave <= 0 Then
                    Return "at_combinazionestampopressamescola"
                End If

                Dim OrdinePrz As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, CaricoProduzione.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
                If OrdinePrz.Chiave <= 0 Then Throw New Exception("er_OrdPrz_" & CaricoProduzione.ChiaveOrdine)

                'CONTROLLO SUL CHIUSO SU ORDINE CONFERMATO
                If OrdinePrz.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Confermato Then
                    Return "at_ordinenonconfermato"
                End If
                DBData.Close()
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_control"
        Finally
            ' The early returns skip the Close above, so Finally is what closes the connection on
            ' every path that opened it.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
#End Region

End Class
