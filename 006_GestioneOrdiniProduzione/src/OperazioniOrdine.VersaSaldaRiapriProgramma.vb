' Builds the confirmation dialogs for, and carries out, the closing and reopening of
' bill-of-materials components and production programmes, the recording of produced quantities
' against a programme's time surveys, and the lot-recovery window of a production order. Each
' GeneraWindow routine adds a dialog to the control. Its confirm action re-posts the current app,
' page and azione, with the needed keys and confermato=true, through AjaxExecute into the element
' named by the container2 request value. The executing routines read those keys back from Request,
' call FunzioniOrdiniProduzione and end by calling VaiSchedaOrdine with an empty, ok_ or er_ code.
' The programme routines that write data open their own ODBC connection, run the work in one
' transaction, roll it back on any failure and close the connection in Finally. Apart from
' ValoreUrl, each routine catches its exceptions and logs them through Utility.LogRecord instead
' of letting them propagate.
#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports ControlliGrafici.MYPWTreeView
Imports ControlliGrafici.KeyboardManager
Imports ControlliGrafici.PageSubmitInput
Imports ControlliGrafici.ScrollTable
Imports ControlliGrafici.SingleTable
#End Region

Partial Public Class OperazioniOrdine
    Inherits UserControl

    ''' <summary>
    ''' Percent-encodes a request value for use in a query string and treats Nothing as empty. For
    ''' example, Nothing gives "" and "A 1&amp;B" gives "A%201%26B", so a missing request field
    ''' never breaks the concatenation.
    ''' </summary>
    Private Shared Function ValoreUrl(ByVal Valore As String) As String
        Return Uri.EscapeDataString(If(Valore, ""))
    End Function

#Region "Saldacomponentedistinta"
    ''' <summary>
    ''' Adds a yes/no dialog asking to close a bill-of-materials component. Nothing is changed here.
    ''' Answering yes re-posts the same request with confermato=true, and SaldaComponenteDistinta
    ''' then does the work.
    ''' </summary>
    Private Sub GeneraWindowSaldaComponenteDistinta()
        Try
            Dim WindowSaldaComponenteDistinta As New WebWindow.QuestionWindow(Login, "windowsaldacomponentedistinta")
            WindowSaldaComponenteDistinta.Width = 300
            WindowSaldaComponenteDistinta.Height = 100
            ' When Language has no entry for a key, the key text itself is shown, so a missing
            ' translation still gives a readable title and message.
            If Language.ContainsKey("saldacomponentedistinta") Then WindowSaldaComponenteDistinta.Title = Language("saldacomponentedistinta") Else WindowSaldaComponenteDistinta.Title = "saldacomponentedistinta"
            If Language.ContainsKey("domandasaldacomponentedistinta") Then WindowSaldaComponenteDistinta.Message &= Language("domandasaldacomponentedistinta") Else WindowSaldaComponenteDistinta.Message &= "domandasaldacomponentedistinta"
            Dim StrQueryString As String = "app=" & ValoreUrl(Request("app"))
            StrQueryString &= "&page=" & ValoreUrl(Request("page"))
            StrQueryString &= "&azione=" & ValoreUrl(Request("azione"))
            ' The component key is not escaped on the server like the other fields. It is filtered
            ' to alphanumeric characters by Utility.ValidateString and then wrapped so that it
            ' closes the surrounding JavaScript string literal, calls encodeURIComponent in the
            ' browser and reopens the literal.
            StrQueryString &= "&chiavecomponente='+ encodeURIComponent('" & Utility.ValidateString(If(Request("chiavecomponente"), ""), TelnoVan.TelnoVan.MatchType.Alfanumerico) & "')+'"
            StrQueryString &= "&chiaveordine=" & ValoreUrl(Request("chiaveordine"))
            ' The assembled query string goes through GeneraUrl before it is embedded in the
            ' script, and the same call pattern is used by every dialog in this control.
            GeneraUrl(StrQueryString, True, True, False)
            ' The container name sits inside a single-quoted JavaScript argument, so it is passed
            ' through JavaScriptStringEncode. confermato=true is appended only here, which keeps
            ' the dialog request itself unconfirmed.
            WindowSaldaComponenteDistinta.ActionOnYes = "AjaxExecute('" & StrQueryString & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            Controls.Add(WindowSaldaComponenteDistinta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Closes the component named by chiavecomponente. No connection or transaction is opened here;
    ''' the library call receives only the key.
    ''' </summary>
    Private Sub SaldaComponenteDistinta()
        Try
            ' A False result is turned into an exception so that success and failure each reach a
            ' single VaiSchedaOrdine call with the right code.
            If Not FunzioniOrdiniProduzione.SaldaComponenteDistintaOrdineProduzione(Request("chiavecomponente")) Then Throw New Exception("er_SaldaComponenteDistintaOrdineProduzione")

            VaiSchedaOrdine("")
        Catch ex As Exception
            ' The failure path still returns to the order sheet, but with an error code instead of
            ' the empty code used on success.
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_eliminacomponentedistinta")
        End Try
        Return
    End Sub
#End Region

#Region "Riapricomponentedistinta"
    ''' <summary>
    ''' Builds the reopen-component dialog with the same layout and query fields as the
    ''' close-component dialog; only the window name and the language keys differ.
    ''' </summary>
    Private Sub GeneraWindowRiapriComponenteDistinta()
        Try
            Dim WindowRiapriComponenteDistinta As New WebWindow.QuestionWindow(Login, "windowriapricomponentedistinta")
            WindowRiapriComponenteDistinta.Width = 300
            WindowRiapriComponenteDistinta.Height = 100
            If Language.ContainsKey("riapricomponentedistinta") Then WindowRiapriComponenteDistinta.Title = Language("riapricomponentedistinta") Else WindowRiapriComponenteDistinta.Title = "riapricomponentedistinta"
            If Language.ContainsKey("domandariapricomponentedistinta") Then WindowRiapriComponenteDistinta.Message &= Language("domandariapricomponentedistinta") Else WindowRiapriComponenteDistinta.Message &= "domandariapricomponentedistinta"
            Dim StrQueryString As String = "app=" & ValoreUrl(Request("app"))
            StrQueryString &= "&page=" & ValoreUrl(Request("page"))
            StrQueryString &= "&azione=" & ValoreUrl(Request("azione"))
            StrQueryString &= "&chiavecomponente='+ encodeURIComponent('" & Utility.ValidateString(If(Request("chiavecomponente"), ""), TelnoVan.TelnoVan.MatchType.Alfanumerico) & "')+'"
            StrQueryString &= "&chiaveordine=" & ValoreUrl(Request("chiaveordine"))
            GeneraUrl(StrQueryString, True, True, False)
            WindowRiapriComponenteDistinta.ActionOnYes = "AjaxExecute('" & StrQueryString & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            Controls.Add(WindowRiapriComponenteDistinta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return
    End Sub


    ''' <summary>
    ''' Reopens the component named by chiavecomponente. It follows the same pattern as
    ''' SaldaComponenteDistinta: a False result from the library becomes an exception, and the error
    ''' path returns to the order sheet with an error code.
    ''' </summary>
    Private Sub RiapriComponenteDistinta()
        Try
            Dim EsitoPositivo As Boolean = FunzioniOrdiniProduzione.RiapriComponenteDistintaOrdineProduzione(Request("chiavecomponente"))
            If Not EsitoPositivo Then Throw New Exception("er_RiapriComponenteDistintaOrdineProduzione")
            VaiSchedaOrdine("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_eliminacomponentedistinta")
        End Try
        Return
    End Sub

#End Region

#Region "Versamentiprogramma"
    ''' <summary>
    ''' Opens the window for entering produced quantities per time survey of the programme in
    ''' chiaveprogramma. It also registers the keyboard handlers whose scope names the window's
    ''' close action and its confirm button refer to.
    ''' </summary>
    Private Sub GeneraWindowVersaQuantitaProgramma()
        Try
            ' Unlike the question dialogs, this is a full WebWindow bound to the container2
            ' element, and its content is built by GeneraWindowVersaQuantitaProgramma_Tabella.
            Dim WindowVersaQuantita As New WebWindow.WebWindow(Login, "windowversamentiprogramma", True, Request("container2"))
            If Language.ContainsKey("versamentiprogramma") Then WindowVersaQuantita.Title = Language("versamentiprogramma") Else WindowVersaQuantita.Title = "versamentiprogramma"
            WindowVersaQuantita.Width = 600
            WindowVersaQuantita.Height = 300
            GeneraWindowVersaQuantitaProgramma_Tabella(WindowVersaQuantita)
            ' The names deactivated on close match the scopes given to the two KeyboardManager
            ' instances below, so closing the window stops their key handling.
            WindowVersaQuantita.OnCloseWindow = "DeActivateActionKeyList('windowversamentiprogramma');DeActivateFunctionKeyList('toolwindowversamentiprogramma');"
            Controls.Add(WindowVersaQuantita)
            '########################################
            Dim KeyboardListAction As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the client ID of the confirm button created in the table routine.
            ' That button's ID is "ButtonConferma", so both names must stay in step.
            KeyboardListAction.EnterKey = ClientID & "_ButtonConferma"
            Dim ActionKeyListWindowVersamentiProgramma As New ControlliGrafici.KeyboardManager(Login, KeyboardListAction, "windowversamentiprogramma")
            Controls.Add(ActionKeyListWindowVersamentiProgramma)
            Dim FunctionKeyListWindowVersamentiProgramma As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowversamentiprogramma")
            Controls.Add(FunctionKeyListWindowVersamentiProgramma)
            '########################################
            Dim ContainerScala As New HtmlControls.HtmlGenericControl("DIV")
            ' Two empty DIVs with the fixed IDs Container4 and Container5 are appended after the
            ' window and keyboard managers; nothing is placed in them here.
            ContainerScala.ID = "Container4"
            Controls.Add(ContainerScala)
            '########################################
            Dim ContainerFondo As New HtmlControls.HtmlGenericControl("DIV")
            ContainerFondo.ID = "Container5"
            Controls.Add(ContainerFondo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Renders a header, a grid with one row per completed survey (start, end, quantity, quantity
    ''' already recorded, and an editable quantity to record), then a confirm button. The button
    ''' posts every editable value back to VersaQuantitaProgramma.
    ''' </summary>
    Private Sub GeneraWindowVersaQuantitaProgramma_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowVersaQuantitaProgramma_Tabella_Intestazione(Window)
            '########################################
            Dim TableDocumenti As New Table
            TableDocumenti.CssClass = "CoolGrid"
            TableDocumenti.Width = Unit.Percentage(100)
            TableDocumenti.CellPadding = 1
            TableDocumenti.CellSpacing = 0

            Dim TableRow As TableRow
            Dim IntestazioneCell As TableHeaderCell
            Dim DescrizioneCell As TableCell
            '########################################
            'intestazione colonne
            TableRow = New TableRow
            ' The header defines five columns. The spacer and button rows below span five cells to
            ' match.
            TableRow.CssClass = "HeaderRow"

            IntestazioneCell = New TableHeaderCell
            IntestazioneCell.Width = Unit.Pixel(140)
            If Language.ContainsKey("inizio") Then
                IntestazioneCell.Text = Language("inizio")
            Else
                IntestazioneCell.Text = "inizio"
            End If
            TableRow.Cells.Add(IntestazioneCell)

            IntestazioneCell = New TableHeaderCell
            IntestazioneCell.Width = Unit.Pixel(140)
            If Language.ContainsKey("fine") Then
                IntestazioneCell.Text = Language("fine")
            Else
                IntestazioneCell.Text = "fine"
            End If
            TableRow.Cells.Add(IntestazioneCell)

            IntestazioneCell = New TableHeaderCell
            IntestazioneCell.Width = Unit.Pixel(100)
            If Language.ContainsKey("quantita") Then
                IntestazioneCell.Text = Language("quantita")
            Else
                IntestazioneCell.Text = "quantita"
            End If
            TableRow.Cells.Add(IntestazioneCell)

            IntestazioneCell = New TableHeaderCell
            IntestazioneCell.Width = Unit.Pixel(100)
            If Language.ContainsKey("versata") Then
                IntestazioneCell.Text = Language("versata")
            Else
                IntestazioneCell.Text = "versata"
            End If
            TableRow.Cells.Add(IntestazioneCell)

            IntestazioneCell = New TableHeaderCell
            IntestazioneCell.Width = Unit.Pixel(120)
            If Language.ContainsKey("daversare") Then
                IntestazioneCell.Text = Language("daversare")
            Else
                IntestazioneCell.Text = "daversare"
            End If
            TableRow.Cells.Add(IntestazioneCell)
            '-----------------------------------------
            TableDocumenti.Rows.Add(TableRow)
            '------------------------------------------
            Dim RilevazioneOre As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre
            ' The survey list is read once without a caller-supplied connection and walked twice:
            ' once for the textboxes and once for the query string. Both walks must apply the same
            ' filter.
            Dim ElencoRilevazioni As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(Request("chiaveprogramma"))
            For Each RilevazioneOre In ElencoRilevazioni
                ' Only surveys with an end time are shown. An unset DateTime has year 1, so open
                ' surveys are skipped and get no textbox and no query field.
                If RilevazioneOre.DataOraFine.Year > 1 Then
                    TableRow = New TableRow
                    DescrizioneCell = New TableCell
                    DescrizioneCell.Text = RilevazioneOre.DataOraInizio.ToString("dd/MM/yyyy HH.mm")
                    TableRow.Cells.Add(DescrizioneCell)
                    DescrizioneCell = New TableCell
                    DescrizioneCell.Text = RilevazioneOre.DataOraFine.ToString("dd/MM/yyyy HH.mm")
                    TableRow.Cells.Add(DescrizioneCell)
                    DescrizioneCell = New TableCell
                    DescrizioneCell.HorizontalAlign = HorizontalAlign.Right
                    ' Both quantities are displayed rounded to whole numbers by "N0", while the
                    ' editable remainder below keeps up to two decimals.
                    DescrizioneCell.Text = RilevazioneOre.Quantita.ToString("N0")
                    TableRow.Cells.Add(DescrizioneCell)
                    DescrizioneCell = New TableCell
                    DescrizioneCell.HorizontalAlign = HorizontalAlign.Right
                    DescrizioneCell.Text = RilevazioneOre.QuantitaVersata.ToString("N0")
                    TableRow.Cells.Add(DescrizioneCell)
                    DescrizioneCell = New TableCell
                    DescrizioneCell.HorizontalAlign = HorizontalAlign.Center
                    Dim TextQuantita As New TextBox
                    ' Each textbox ID carries the survey key. The client script and the "quantita"
                    ' & key request field in VersaQuantitaProgramma both depend on this naming.
                    TextQuantita.ID = "TextQuantita" & RilevazioneOre.Chiave
                    TextQuantita.Width = Unit.Percentage(80)
                    TextQuantita.CssClass = "InputRedRight"
                    TextQuantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    ' The proposed value is what is still left to record, rounded to two decimals.
                    ' For example, quantity 10 with 3.456 already recorded gives 6.54.
                    TextQuantita.Text = Math.Round((RilevazioneOre.Quantita - RilevazioneOre.QuantitaVersata), 2)
                    DescrizioneCell.Controls.Add(TextQuantita)
                    TableRow.Cells.Add(DescrizioneCell)
                    TableDocumenti.Rows.Add(TableRow)
                End If
            Next
            '-----------------------------------------
            TableRow = New TableRow
            DescrizioneCell = New TableCell
            DescrizioneCell.ColumnSpan = 5
            DescrizioneCell.Text = "&nbsp;"
            TableRow.Cells.Add(DescrizioneCell)
            '-----------------------------------------
            TableDocumenti.Rows.Add(TableRow)
            '------------------------------------------
            'INSERISCO IL BOTTONE DI INVIO
            '------------------------------------------
            TableRow = New TableRow
            DescrizioneCell = New TableCell
            DescrizioneCell.ColumnSpan = 5
            DescrizioneCell.HorizontalAlign = HorizontalAlign.Right
            ' The confirm button is a plain HTML input and does not submit the page. Its onclick
            ' builds the Ajax request itself.
            Dim ButtonConferma As New HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            Dim StrQueryString As String = "app=" & ValoreUrl(Request("app"))
            StrQueryString &= "&page=" & ValoreUrl(Request("page"))
            StrQueryString &= "&azione=" & ValoreUrl(Request("azione"))
            ' confermato=true is written into the string up front, because this window has no
            ' separate yes/no step.
            StrQueryString &= "&confermato=true"
            StrQueryString &= "&chiaveprogramma=" & ValoreUrl(Request("chiaveprogramma"))
            StrQueryString &= "&chiaveordine=" & ValoreUrl(Request("chiaveordine"))
            For Each RilevazioneOre In ElencoRilevazioni
                If RilevazioneOre.DataOraFine.Year > 1 Then
                    ' For each shown survey, the string breaks out of the JavaScript literal to
                    ' read that textbox's current value at click time, escape it with
                    ' encodeURIComponent and reopen the literal. The element ID is the control's
                    ' ClientID, "_TextQuantita" and the key.
                    StrQueryString &= "&quantita" & RilevazioneOre.Chiave & "='+encodeURIComponent($('" & Me.ClientID & "_TextQuantita" & RilevazioneOre.Chiave & "').value)+'"
                End If
            Next
            GeneraUrl(StrQueryString, True, True, False)
            ' Keyboard handling is switched off before the request is sent. The fourth AjaxExecute
            ' argument names this window.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowversamentiprogramma');DeActivateFunctionKeyList('toolwindowversamentiprogramma');AjaxExecute('" & StrQueryString & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowversamentiprogramma');")
            DescrizioneCell.Controls.Add(ButtonConferma)
            TableRow.Cells.Add(DescrizioneCell)
            TableDocumenti.Rows.Add(TableRow)
            '-----------------------------------------
            Window.Controls.Add(TableDocumenti)
            '#######################################
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Adds the explanatory banner above the grid: an icon cell styled from Login.Icona, the
    ''' translated explanation and a blue filler cell.
    ''' </summary>
    Private Sub GeneraWindowVersaQuantitaProgramma_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim TableIcona As New Table
            TableIcona.CssClass = "WhiteTable"
            TableIcona.Width = Unit.Percentage(100)
            TableIcona.CellPadding = 3
            TableIcona.CellSpacing = 3
            Dim RiquadroConIcona As New TableRow
            Dim CellaIcona As New TableCell
            CellaIcona.Width = Unit.Pixel(60)
            Dim ContenutoCella As New HtmlGenericControl("DIV")
            ContenutoCella.Attributes.Add("Class", "IconDiv " & Login.Icona)
            CellaIcona.Controls.Add(ContenutoCella)
            RiquadroConIcona.Cells.Add(CellaIcona)
            Dim CellaTesto As New TableCell
            If Language.ContainsKey("spiegazioneversamentiproduzione") Then
                CellaTesto.Text = Language("spiegazioneversamentiproduzione")
            Else
                CellaTesto.Text = "spiegazioneversamentiproduzione"
            End If
            RiquadroConIcona.Cells.Add(CellaTesto)
            Dim CellaBlu As New TableCell
            CellaBlu.CssClass = "BlueCell"
            RiquadroConIcona.Cells.Add(CellaBlu)
            TableIcona.Rows.Add(RiquadroConIcona)
            Window.Controls.Add(TableIcona)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Records the quantities typed for each completed survey, then updates the progress of the
    ''' programme, its phase and its order. All writes on OdbcConn share one transaction, so any
    ''' failed step leaves no partial recording.
    ''' </summary>
    Private Sub VersaQuantitaProgramma()
        Dim StrConnessione As String = Login.DBAziendaString
        Dim OdbcConn As New OdbcConnection
        Dim OdbcCommand As OdbcTransaction = Nothing
        ' A second, separate connection is opened and passed only to the order-progress update.
        ' Its work is outside the transaction on OdbcConn.
        Dim OdbcConnSaldo As New OdbcConnection(StrConnessione)
        Try
            OdbcConn.ConnectionString = StrConnessione
            OdbcConn.Open()
            OdbcCommand = OdbcConn.BeginTransaction

            OdbcConnSaldo.ConnectionString = StrConnessione
            OdbcConnSaldo.Open()

            Dim GestioneNumeroOrdinePerNumeroLotto As Boolean = False
            ' Boolean.Parse accepts only "True" or "False" (any case). Any other parameter value
            ' throws and takes the rollback path. When the parameter is absent, the flag stays
            ' False.
            If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") Then GestioneNumeroOrdinePerNumeroLotto = Boolean.Parse(ListaParametri("USANUMORDPCOMENUMLOTTO"))

            Dim ProgrammaProduzione As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(OdbcConn, OdbcCommand, Request("chiaveprogramma"))
            ' A key of zero or less is taken as "programme not found", and the operation is
            ' aborted before anything is written.
            If ProgrammaProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")

            Dim RilevazioneOre As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre
            Dim ElencoRilevazioni As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(OdbcConn, OdbcCommand, Request("chiaveprogramma"))
            For Each RilevazioneOre In ElencoRilevazioni
                If RilevazioneOre.DataOraFine.Year > 1 Then
                    ' Surveys whose field is blank, or parses to zero or less, produce no record.
                    ' Only positive quantities are written.
                    If (Request("quantita" & RilevazioneOre.Chiave) & "").Trim <> "" AndAlso Decimal.Parse(Request("quantita" & RilevazioneOre.Chiave) & "") > 0 Then
                        ' A comma typed as the decimal separator is turned into a dot before
                        ' parsing with FormatoDecimali. For example, "2,5" is parsed from "2.5".
                        Dim QuantitaVersata As Decimal = Decimal.Parse(Request("quantita" & RilevazioneOre.Chiave).Replace(",", "."), FormatoDecimali)
                        ' A return value of zero or less from the insert is treated as failure,
                        ' which aborts the loop and rolls back every record already inserted in
                        ' this request.
                        Dim RetValue As Integer = FunzioniOrdiniProduzione.InserisciVersamentoProduzione(OdbcConn, OdbcCommand, RilevazioneOre.Chiave, QuantitaVersata, 0D, 0D, New Hashtable, New Hashtable, False, False, False, GestioneNumeroOrdinePerNumeroLotto, False, Nothing)
                        If RetValue <= 0 Then Throw New Exception("er_InserisciVersamentoProduzione")
                    End If
                End If
            Next
            ' The updates run from the inner level outwards: programme, then its phase
            ' (ProgrammaProduzione.ChiaveFase), then its order (ProgrammaProduzione.ChiaveOrdine).
            ' Each one reads the quantities inserted above in the same transaction.
            If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoProgrammaProduzione(OdbcConn, OdbcCommand, Request("chiaveprogramma")) Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione")
            If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoFaseDiProduzione(OdbcConn, OdbcCommand, ProgrammaProduzione.ChiaveFase) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
            If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoOrdineProduzione(OdbcConnSaldo, OdbcConn, OdbcCommand, ProgrammaProduzione.ChiaveOrdine, False) Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")

            ' Commit comes only after all three progress updates succeed. The connections are
            ' closed before moving to the order sheet.
            OdbcCommand.Commit()
            OdbcConn.Close()
            OdbcConnSaldo.Close()
            VaiSchedaOrdine("")
        Catch ex As Exception
            ' The transaction is Nothing if opening the connection or beginning the transaction
            ' failed, so in that case there is nothing to roll back.
            If OdbcCommand IsNot Nothing Then OdbcCommand.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_versaquantitaprogramma")
        Finally
            ' Finally closes whichever connection is still open, whether the path ended in success
            ' or failure.
            If OdbcConn.State <> ConnectionState.Closed Then OdbcConn.Close()
            If OdbcConnSaldo.State <> ConnectionState.Closed Then OdbcConnSaldo.Close()
        End Try
        Return
    End Sub
#End Region

#Region "Saldaprogramma"
    ''' <summary>
    ''' Builds the close-programme dialog. Unlike the component dialogs, it passes chiaveprogramma
    ''' escaped on the server through ValoreUrl.
    ''' </summary>
    Private Sub GeneraWindowSaldaProgramma()
        Try
            Dim WindowSaldaProgramma As New WebWindow.QuestionWindow(Login, "windowsaldaprogramma")
            WindowSaldaProgramma.Width = 300
            WindowSaldaProgramma.Height = 100
            If Language.ContainsKey("saldaprogramma") Then WindowSaldaProgramma.Title = Language("saldaprogramma") Else WindowSaldaProgramma.Title = "saldaprogramma"
            If Language.ContainsKey("domandasaldaprogramma") Then WindowSaldaProgramma.Message &= Language("domandasaldaprogramma") Else WindowSaldaProgramma.Message &= "domandasaldaprogramma"
            Dim StrQueryString As String = "app=" & ValoreUrl(Request("app"))
            StrQueryString &= "&page=" & ValoreUrl(Request("page"))
            StrQueryString &= "&azione=" & ValoreUrl(Request("azione"))
            StrQueryString &= "&chiaveprogramma=" & ValoreUrl(Request("chiaveprogramma"))
            StrQueryString &= "&chiaveordine=" & ValoreUrl(Request("chiaveordine"))
            GeneraUrl(StrQueryString, True, True, False)
            WindowSaldaProgramma.ActionOnYes = "AjaxExecute('" & StrQueryString & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            Controls.Add(WindowSaldaProgramma)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return
    End Sub


    ''' <summary>
    ''' Closes the programme named by chiaveprogramma inside a single transaction and returns to the
    ''' order sheet with ok_saldaprogramma or er_saldaprogramma.
    ''' </summary>
    Private Sub SaldaProgramma()
        Dim StrConnessione As String = Login.DBAziendaString
        Dim OdbcConn As New OdbcConnection
        Dim OdbcCommand As OdbcTransaction = Nothing
        Try
            OdbcConn.ConnectionString = StrConnessione
            OdbcConn.Open()
            OdbcCommand = OdbcConn.BeginTransaction
            ' The programme key is appended to the exception message, so the logged record
            ' identifies which programme failed.
            If Not FunzioniOrdiniProduzione.SaldaProgrammaProduzione(OdbcConn, OdbcCommand, Request("chiaveprogramma")) Then Throw New Exception("er_SaldaProgrammaProduzione_" & Request("chiaveprogramma"))
            OdbcCommand.Commit()
            OdbcConn.Close()
            VaiSchedaOrdine("ok_saldaprogramma")
        Catch ex As Exception
            ' Rollback runs only once a transaction exists. Finally then closes the connection if
            ' the success path did not.
            If OdbcCommand IsNot Nothing Then OdbcCommand.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_saldaprogramma")
        Finally
            If OdbcConn.State <> ConnectionState.Closed Then OdbcConn.Close()
        End Try
        Return
    End Sub
#End Region

#Region "RiapriProgramma"
    ''' <summary>
    ''' Builds the reopen-programme dialog. It uses the same query fields as the close-programme
    ''' dialog and differs only in window name and language keys.
    ''' </summary>
    Private Sub GeneraWindowRiapriProgramma()
        Try
            Dim WindowRiapriProgramma As New WebWindow.QuestionWindow(Login, "windowriapriprogramma")
            WindowRiapriProgramma.Width = 300
            WindowRiapriProgramma.Height = 100
            If Language.ContainsKey("riapriprogramma") Then WindowRiapriProgramma.Title = Language("riapriprogramma") Else WindowRiapriProgramma.Title = "riapriprogramma"
            If Language.ContainsKey("domandariapriprogramma") Then WindowRiapriProgramma.Message &= Language("domandariapriprogramma") Else WindowRiapriProgramma.Message &= "domandariapriprogramma"
            Dim StrQueryString As String = "app=" & ValoreUrl(Request("app"))
            StrQueryString &= "&page=" & ValoreUrl(Request("page"))
            StrQueryString &= "&azione=" & ValoreUrl(Request("azione"))
            StrQueryString &= "&chiaveprogramma=" & ValoreUrl(Request("chiaveprogramma"))
            StrQueryString &= "&chiaveordine=" & ValoreUrl(Request("chiaveordine"))
            GeneraUrl(StrQueryString, True, True, False)
            WindowRiapriProgramma.ActionOnYes = "AjaxExecute('" & StrQueryString & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            Controls.Add(WindowRiapriProgramma)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Reopens the programme named by chiaveprogramma. It mirrors SaldaProgramma: one transaction,
    ''' False becomes an exception, rollback on error, and an ok_ or er_ code passed to
    ''' VaiSchedaOrdine.
    ''' </summary>
    Private Sub RiapriProgramma()
        Dim StrConnessione As String = Login.DBAziendaString
        Dim OdbcConn As New OdbcConnection
        Dim OdbcCommand As OdbcTransaction = Nothing
        Try
            OdbcConn.ConnectionString = StrConnessione
            OdbcConn.Open()
            OdbcCommand = OdbcConn.BeginTransaction
            If Not FunzioniOrdiniProduzione.RiapriProgrammaProduzione(OdbcConn, OdbcCommand, Request("chiaveprogramma")) Then Throw New Exception("er_RiapriProgrammaProduzione_" & Request("chiaveprogramma"))
            OdbcCommand.Commit()
            OdbcConn.Close()
            VaiSchedaOrdine("ok_riapriprogramma")
        Catch ex As Exception
            If OdbcCommand IsNot Nothing Then OdbcCommand.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_riapriprogramma")
        Finally
            If OdbcConn.State <> ConnectionState.Closed Then OdbcConn.Close()
        End Try
        Return
    End Sub
#End Region

#Region "Recuperolotto"

    ''' <summary>
    ''' Opens the lot-recovery window for the survey in chiaverilevazione and registers its keyboard
    ''' handlers and trailing containers in the same way as the quantity window.
    ''' </summary>
    Private Sub GeneraWindowRecuperoLotti()
        Try
            Dim WindowCambiaArticolo As New WebWindow.WebWindow(Login, "windowrecuperolotto", True, Request("container2"))
            If Language.ContainsKey("recuperolotti") Then WindowCambiaArticolo.Title = Language("recuperolotti") Else WindowCambiaArticolo.Title = "recuperolotti"
            WindowCambiaArticolo.Width = 750
            WindowCambiaArticolo.Height = 600
            GeneraWindowRecuperoLotti_Tabella(WindowCambiaArticolo)
            WindowCambiaArticolo.OnCloseWindow = "DeActivateActionKeyList('windowrecuperolotto');DeActivateFunctionKeyList('toolwindowrecuperolotto');"
            Controls.Add(WindowCambiaArticolo)
            '########################################
            Dim KeyboardListAction As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            KeyboardListAction.EnterKey = ClientID & "_ButtonConferma"
            Dim ActionKeyListWindowRecuperoLotti As New ControlliGrafici.KeyboardManager(Login, KeyboardListAction, "windowrecuperolotto")
            Controls.Add(ActionKeyListWindowRecuperoLotti)
            Dim FunctionKeyListWindowRecuperoLotti As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowrecuperolotto")
            Controls.Add(FunctionKeyListWindowRecuperoLotti)
            '########################################
            Dim ContainerScala As New HtmlControls.HtmlGenericControl("DIV")
            ContainerScala.ID = "Container4"
            Controls.Add(ContainerScala)
            '########################################
            Dim ContainerFondo As New HtmlControls.HtmlGenericControl("DIV")
            ContainerFondo.ID = "Container5"
            Controls.Add(ContainerFondo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return
    End Sub


    ''' <summary>
    ''' Loads the order and the survey, then fills a scrolling table with header, body and footer.
    ''' If either record is missing or anything fails, the error is logged and the window is left
    ''' without the table.
    ''' </summary>
    Private Sub GeneraWindowRecuperoLotti_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            ' The order is read without this method's connection. Only the survey read and the
            ' body builder use Connessione.
            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Request("chiaveordine"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Request("chiaveordine"))
            Dim Rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(Connessione, Request("chiaverilevazione"))
            If Rilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre_" & Request("chiaverilevazione"))
            ' The scroll table is added to the window before its header, body and footer are
            ' assigned.
            Dim TableComponentiDistinta As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollrecuperilotto", 350, True, 780, False, False)
            Window.Controls.Add(TableComponentiDistinta)
            TableComponentiDistinta.Header = GeneraWindowRecuperoLotti_Tabella_Header()
            ' The body builder receives the open connection, so it must run before Connessione is
            ' closed below.
            TableComponentiDistinta.Body = GeneraWindowRecuperoLotti_Tabella_Body(Connessione, Rilevazione, OrdineProduzione)
            TableComponentiDistinta.Footer = GeneraWindowRecuperoLotti_Tabella_Footer("")
            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
        Return
    End Sub

#End Region


End Class
