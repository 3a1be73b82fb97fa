' Builds the pop-up window for a pro forma invoice line's notes, and also deletes a whole pro
' forma invoice. GeneraWindowNoteRigaProforma creates the window and its keyboard handlers, then
' delegates the content to GeneraWindowNoteRigaProforma_Tabella. That method loads the line and
' stacks a summary header above a scroll table, whose header, note rows and insert footer come
' from the helper functions. The request value "azione" selects the mode throughout: view is
' read-only, manage shows per-note modify and delete buttons, and modify hides the note being
' edited from the list. Every builder catches its own exceptions and logs them with the current
' user, so a failure leaves that part empty or Nothing instead of stopping the page.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Collections.Generic
Imports TelnoVan
Imports ControlliGrafici
Imports PWKernel
Imports WebWindow

#End Region

Partial Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region " Variabili Generali "

#End Region

#Region " SCHEDA "

#Region " ELIMINA FATTURA PROFORMA "

    ''' <summary>
    ''' Deletes the invoice named by the "chiavefattura" request value and redirects to the search
    ''' page with either a success or an error message key.
    ''' </summary>
    Private Sub EliminaFatturaProforma()
        Try

            ' A False result from the delete is turned into an exception, so the success and
            ' failure paths both end in the same redirect pattern.
            If Not FunzioniFattureProforma.EliminaFatturaProforma(Request("chiavefattura")) Then Throw New Exception("er_EliminaFatturaProforma")

            Dim ModificaScheda As New TelnoVan.TelnoVan.RecordLock
            ' Sets the invoice's mode back to "visualizza", using a new RecordLock, before the
            ' redirect. The returned mode is kept in a local variable only.
            Dim Impostazione_Modalita As TelnoVan.TelnoVan.ModalitaScheda = FunzioniFattureProforma.ImpostaModalitaFattureProforma(Request("chiavefattura"), ModificaScheda, "visualizza")
            Call VaiRicercaFatturaProforma("ok_eliminaddt")

        Catch ex As Exception
            ' Any failure, including the False result above, is logged and then reported as
            ' "er_eliminaddt" instead of propagating.
            Utility.LogRecord(ex, Login.Utente)
            Call VaiRicercaFatturaProforma("er_eliminaddt")
        End Try
    End Sub

#End Region

#End Region

#Region " WINDOW NOTE FATTURA PROFORMA "

    ''' <summary>
    ''' Builds the notes window and adds it to the control tree, along with two empty containers and
    ''' two keyboard managers.
    ''' </summary>
    Private Sub GeneraWindowNoteRigaProforma()
        Try

            ' Two empty DIVs with the fixed IDs Container4 and Container5 are added to the control
            ' first, ahead of the window.
            Dim ContenitoreAsincrono4 As New HtmlGenericControl("DIV")
            ContenitoreAsincrono4.ID = "Container4"
            Me.Controls.Add(ContenitoreAsincrono4)

            Dim ContenitoreAsincrono5 As New HtmlGenericControl("DIV")
            ContenitoreAsincrono5.ID = "Container5"
            Me.Controls.Add(ContenitoreAsincrono5)

            ' The window gets the id "windownoteriga", which the close script and the keyboard
            ' managers below refer to; the "container2" request value is passed to it as well.
            Dim WindowNoteRiga As New WebWindow.WebWindow(Login, "windownoteriga", True, Request("container2"))
            If Language.ContainsKey("gestionenote") Then WindowNoteRiga.Title = Language("gestionenote") Else WindowNoteRiga.Title = "gestionenote"
            WindowNoteRiga.Height = 400
            WindowNoteRiga.Width = 800
            ' Content is built before the close script is set, so the window already holds its
            ' tables when it is added to the page.
            Call GeneraWindowNoteRigaProforma_Tabella(WindowNoteRiga)
            ' Closing first disables the action and function key lists registered below under the
            ' same names, so they stop reacting after the window is gone.
            WindowNoteRiga.OnCloseWindow = "DeActivateActionKeyList('windownoteriga');" &
                                     "DeActivateFunctionKeyList('toolwindownoteriga');"

            ' The return call always carries the current app; the page and the "caricatabella"
            ' action are added only in the three note modes.
            Dim PaginaDiRitorno As String = "app=" & Request("app")
            If Request("azione") = "visualizzanoterigaproforma" OrElse Request("azione") = "gestiscinoterigaproforma" OrElse Request("azione") = "modificanotarigaproforma" Then
                PaginaDiRitorno &= "&page=9"
                PaginaDiRitorno &= "&azione=caricatabella"
                ' GeneraUrl receives the partial string before the close script is built, so the
                ' script posts whatever the string holds after that call.
                Call GeneraUrl(PaginaDiRitorno, True, False, True)
            End If
            ' On close, the return call is posted into the "container1" element. Only that
            ' container name is JavaScript-encoded, because it is embedded inside quotes.
            WindowNoteRiga.OnCloseWindow &= "AjaxExecute('" & PaginaDiRitorno & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

            Me.Controls.Add(WindowNoteRiga)

            Dim FunctionKeyAction As New KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the element whose id is this control's ClientID followed by
            ' "_ButtonConferma", except in view mode, where nothing is confirmed.
            If Request("azione") <> "visualizzanoterigaproforma" Then FunctionKeyAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KS_EventiTastiera As New KeyboardManager(Login, FunctionKeyAction, "windownoteriga")
            Me.Controls.Add(KS_EventiTastiera)

            ' A second manager with an empty function-key list is registered under
            ' "toolwindownoteriga", the name the close script deactivates.
            Dim KS_ToolEventiTastiera As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindownoteriga")
            Me.Controls.Add(KS_ToolEventiTastiera)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the window: the line summary, then a scroll table holding the notes header, the note
    ''' rows and, outside view mode, an insert form.
    ''' </summary>
    Private Sub GeneraWindowNoteRigaProforma_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DB_NoteRigaProforma As New OdbcConnection

        Try

            ' The company database connection is opened with the login's connection string and
            ' closed again at the end of the Try.
            DB_NoteRigaProforma.ConnectionString = Login.DBAziendaString
            DB_NoteRigaProforma.Open()

            Dim RigaProforma As New PWKernel.FunzioniFattureProforma.RigaFatturaProforma
            ' Outside the three note modes the line stays a new, empty RigaFatturaProforma, so the
            ' builders below receive an object with no loaded data.
            If Request("azione") = "visualizzanoterigaproforma" OrElse Request("azione") = "gestiscinoterigaproforma" OrElse Request("azione") = "modificanotarigaproforma" Then RigaProforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(Request("chiaveriga"), True)

            Call GeneraWindowNoteRigaProforma_Tabella_Intestazione(Window, RigaProforma)

            Dim TableNoteRiga As ScrollTable
            ' View mode gets a 300-pixel-high table, other modes 200. Only the non-view modes add
            ' the insert footer below.
            If Request("azione") = "visualizzanoterigaproforma" Then
                TableNoteRiga = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "TabellaNoteRiga", 300, True, 700, True, True)
            Else
                TableNoteRiga = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "TabellaNoteRiga", 200, True, 700, True, True)
            End If
            Window.Controls.Add(TableNoteRiga)
            ' Header, body and footer are assigned after the table is added to the window. Each
            ' builder returns Nothing if it fails.
            TableNoteRiga.Header = GeneraWindowNoteRigaProforma_Tabella_Header()
            TableNoteRiga.Body = GeneraWindowNoteRigaProforma_Tabella_Dati(RigaProforma)
            If Request("azione") <> "visualizzanoterigaproforma" Then TableNoteRiga.Footer = GeneraWindowNoteRigaProforma_Tabella_Inserisci()

            DB_NoteRigaProforma.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' The connection is closed here when an exception skipped the Close call above, so it
            ' is not left open on error.
            If DB_NoteRigaProforma.State <> ConnectionState.Closed Then DB_NoteRigaProforma.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a two-row summary table to the window: an icon and a translated explanation on the
    ''' first row, the line's data on the second.
    ''' </summary>
    Private Sub GeneraWindowNoteRigaProforma_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try

            Dim TableIntestazione As New Table()
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 0

            Dim RowIntestazione As New TableRow()

            Dim CellIcona As New TableCell()
            CellIcona.Width = Unit.Pixel(60)
            ' The icon cell is set to span five rows, while this table creates two.
            CellIcona.RowSpan = 5
            Dim IconDiv As New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            CellIcona.Controls.Add(IconDiv)
            RowIntestazione.Cells.Add(CellIcona)

            Dim CellSpiegazione As New TableCell()
            CellSpiegazione.CssClass = "BlueCell"
            ' Missing translations fall back to the key itself, the same pattern used for every
            ' label in this file.
            If Language.ContainsKey("spiegazionegestionenoteriga") Then CellSpiegazione.Text = Language("spiegazionegestionenoteriga") Else CellSpiegazione.Text = "spiegazionegestionenoteriga"
            RowIntestazione.Cells.Add(CellSpiegazione)

            TableIntestazione.Rows.Add(RowIntestazione)

            RowIntestazione = New TableRow()

            Dim CellDatiRiga As New TableCell()
            Call GeneraWindowNoteRigaProforma_Tabella_Intestazione_DatiRiga(CellDatiRiga, RigaFattura)
            RowIntestazione.Cells.Add(CellDatiRiga)
            TableIntestazione.Rows.Add(RowIntestazione)
            Window.Controls.Add(TableIntestazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the given cell with a nested two-row table: product on the first row, then quantity
    ''' and creation date on the second.
    ''' </summary>
    Private Sub GeneraWindowNoteRigaProforma_Tabella_Intestazione_DatiRiga(ByRef CellPrincipale As TableCell, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try
            Dim TableDatiTesta As New Table
            TableDatiTesta.CssClass = "WhiteTable"
            TableDatiTesta.Width = Unit.Percentage(100)
            TableDatiTesta.CellPadding = 3
            TableDatiTesta.CellSpacing = 0

            Dim RowDatiTesta As New TableRow

            Dim CellDatiTesta As New TableCell
            CellDatiTesta.CssClass = "BlueCell"
            CellDatiTesta.Width = Unit.Percentage(15)
            If Language.ContainsKey("prodotto") Then CellDatiTesta.Text = Language("prodotto") Else CellDatiTesta.Text = "prodotto"
            RowDatiTesta.Cells.Add(CellDatiTesta)

            CellDatiTesta = New TableCell
            ' Line values are shown only when a line was loaded, in the three note modes;
            ' otherwise the value cells stay empty next to their labels.
            If (Request("azione") = "visualizzanoterigaproforma") OrElse (Request("azione") = "gestiscinoterigaproforma") OrElse (Request("azione") = "modificanotarigaproforma") Then
                ' Product and expense lines show code and description, for example "A1" and
                ' "Screw" become "A1 - Screw". Comment, description-only and imputation-note lines
                ' show only the description, and any other type leaves the cell empty.
                Select Case RigaFattura.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Spesa
                        CellDatiTesta.Text = RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Solo_Descrizione, TelnoVan.TelnoVan.TipoRigaCicloAttivo.NoteImputazione
                        CellDatiTesta.Text = RigaFattura.DescrizioneProdotto
                End Select
            End If
            RowDatiTesta.Cells.Add(CellDatiTesta)

            TableDatiTesta.Rows.Add(RowDatiTesta)


            RowDatiTesta = New TableRow

            CellDatiTesta = New TableCell
            CellDatiTesta.Width = Unit.Percentage(15)
            CellDatiTesta.CssClass = "BlueCell"
            If Language.ContainsKey("quantita") Then CellDatiTesta.Text = Language("quantita") Else CellDatiTesta.Text = "quantita"
            RowDatiTesta.Cells.Add(CellDatiTesta)

            CellDatiTesta = New TableCell
            CellDatiTesta.Width = Unit.Percentage(53)
            ' The quantity uses the "N" format with NumeroDecimaliQuantita decimals, so with 3
            ' decimals 1234.5 shows as 1,234.500 under a culture that uses a comma for thousands.
            If (Request("azione") = "visualizzanoterigaproforma") OrElse (Request("azione") = "gestiscinoterigaproforma") OrElse (Request("azione") = "modificanotarigaproforma") Then CellDatiTesta.Text = RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita)
            RowDatiTesta.Cells.Add(CellDatiTesta)

            CellDatiTesta = New TableCell
            CellDatiTesta.Width = Unit.Percentage(2)
            ' A narrow spacer cell separates the quantity value from the creation-date label.
            CellDatiTesta.Text = "&nbsp;"
            RowDatiTesta.Cells.Add(CellDatiTesta)

            CellDatiTesta = New TableCell
            CellDatiTesta.CssClass = "BlueCell"
            CellDatiTesta.Width = Unit.Percentage(15)
            If Language.ContainsKey("datacreazione") Then CellDatiTesta.Text = Language("datacreazione") Else CellDatiTesta.Text = "datacreazione"
            RowDatiTesta.Cells.Add(CellDatiTesta)

            CellDatiTesta = New TableCell
            CellDatiTesta.Width = Unit.Percentage(15)
            ' DataCreazione holds the date as a yyyyMMdd number, where 0 means no date and leaves
            ' the cell empty. Otherwise it is parsed exactly and shown as dd/MM/yyyy.
            If (Request("azione") = "visualizzanoterigaproforma") OrElse (Request("azione") = "gestiscinoterigaproforma") OrElse (Request("azione") = "modificanotarigaproforma") Then If RigaFattura.DataCreazione <> 0 Then CellDatiTesta.Text = Date.ParseExact(RigaFattura.DataCreazione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            RowDatiTesta.Cells.Add(CellDatiTesta)

            TableDatiTesta.Rows.Add(RowDatiTesta)

            CellPrincipale.Controls.Add(TableDatiTesta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the column header of the notes table: note text at 90%, the R.F. flag at 4% and an
    ''' unlabeled 6% column for the row buttons. These widths match the cells of each note row.
    ''' </summary>
    Private Function GeneraWindowNoteRigaProforma_Tabella_Header() As Table
        Try

            Dim TableHeader As New Table
            TableHeader.CssClass = "HeaderTable"
            TableHeader.Width = Unit.Percentage(100)
            TableHeader.CellSpacing = 0
            TableHeader.CellSpacing = 0

            Dim RowHeader As New TableRow
            RowHeader.CssClass = "HeaderRow"

            Dim CellHead As New TableCell
            CellHead.Width = Unit.Percentage(90)
            ' The note heading cell spans five columns.
            CellHead.ColumnSpan = 5
            If Language.ContainsKey("noteriga") Then CellHead.Text = Language("noteriga") Else CellHead.Text = "noteriga"
            RowHeader.Cells.Add(CellHead)

            CellHead = New TableCell
            CellHead.Width = Unit.Percentage(4)
            CellHead.Text = "R.F."
            RowHeader.Cells.Add(CellHead)

            CellHead = New TableCell
            CellHead.Width = Unit.Percentage(6)
            CellHead.Text = ""
            RowHeader.Cells.Add(CellHead)

            TableHeader.Rows.Add(RowHeader)
            Return TableHeader

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one row per note of the loaded line: text, R.F. flag and, in manage mode, modify and
    ''' delete buttons. Any error returns Nothing for the whole body.
    ''' </summary>
    Private Function GeneraWindowNoteRigaProforma_Tabella_Dati(ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try
            Dim DatiTable As New Table
            DatiTable.CssClass = "CoolGrid"
            DatiTable.Width = Unit.Percentage(100)
            DatiTable.CellPadding = 0
            DatiTable.CellSpacing = 0

            Dim ListaNote As ArrayList = Nothing
            ' Outside the three note modes ListaNote stays Nothing.
            If Request("azione") = "visualizzanoterigaproforma" OrElse Request("azione") = "gestiscinoterigaproforma" OrElse Request("azione") = "modificanotarigaproforma" Then ListaNote = RigaFattura.ListaNote

            Dim DatiRow As TableRow = Nothing
            Dim DatiCell As TableCell = Nothing
            Dim DivStato As HtmlGenericControl = Nothing
            Dim ButtonAzioneRiga As HtmlInputButton = Nothing
            Dim chiamata As String = ""

            For Each Nota As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' In modify mode the note whose key equals "chiavenota" is skipped, so it no
                ' longer appears in the list while it is edited. The key is parsed as an Integer
                ' for each note in that mode.
                If Request("azione") <> "modificanotarigaproforma" OrElse Nota.Chiave <> Integer.Parse(Request("chiavenota")) Then

                    DatiRow = New TableRow

                    DatiCell = New TableCell
                    DatiCell.Width = Unit.Percentage(90)
                    DatiCell.Text = Nota.Nota
                    DatiRow.Cells.Add(DatiCell)

                    DatiCell = New TableCell
                    DatiCell.Width = Unit.Percentage(4)
                    DatiCell.HorizontalAlign = HorizontalAlign.Center
                    ' Appending an empty string turns a missing field value into an empty one, so
                    ' notes without the field get an empty cell instead of an icon.
                    If (Nota.CampiCodice("RIPORTASUFATTURA") & "").trim <> "" Then
                        DivStato = New HtmlGenericControl("DIV")
                        ' The field text must parse as a Boolean: "True" gives a tick and "False"
                        ' a cross. Any other text throws, and the whole body becomes Nothing.
                        If Boolean.Parse(CStr(Nota.CampiCodice("RIPORTASUFATTURA"))) Then
                            DivStato.Attributes.Add("class", "ButtonTick")
                        Else
                            DivStato.Attributes.Add("class", "ButtonClose")
                        End If
                        DatiCell.Controls.Add(DivStato)
                    Else
                        DatiCell.Text = ""
                    End If
                    DatiRow.Cells.Add(DatiCell)

                    DatiCell = New TableCell
                    DatiCell.Width = Unit.Percentage(6)
                    DatiCell.HorizontalAlign = HorizontalAlign.Center

                    ' Buttons are built only outside modify and view mode. In any such mode other
                    ' than manage, the call string carries no "azione" value.
                    If Request("azione") <> "modificanotarigaproforma" AndAlso Request("azione") <> "visualizzanoterigaproforma" Then
                        ButtonAzioneRiga = New HtmlInputButton
                        ButtonAzioneRiga.Attributes.Add("class", "ButtonModify")
                        ' The modify call carries app, page, the modify action, the line key and
                        ' this note's key. Its response is posted into "container2" under the
                        ' window id.
                        chiamata = "app=" & Request("app")
                        chiamata &= "&page=" & Request("page")
                        If Request("azione") = "gestiscinoterigaproforma" Then
                            chiamata &= "&azione=modificanotarigaproforma"
                            Call GeneraUrl(chiamata, True, False, True)
                        End If
                        chiamata &= "&chiaveriga=" & Request("chiaveriga")
                        chiamata &= "&chiavenota=" & Nota.Chiave
                        ' Both key lists are deactivated before the call, the same way the
                        ' window's close script does it.
                        ButtonAzioneRiga.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');" &
                                                               "DeActivateFunctionKeyList('toolwindownoteriga');" &
                                                               "AjaxExecute('" & chiamata & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
                        DatiCell.Controls.Add(ButtonAzioneRiga)

                        ButtonAzioneRiga = New HtmlInputButton
                        ' The delete button is built the same way as the modify button, with the
                        ' delete action in place of the modify action.
                        ButtonAzioneRiga.Attributes.Add("class", "ButtonDelete")
                        chiamata = "app=" & Request("app")
                        chiamata &= "&page=" & Request("page")
                        If Request("azione") = "gestiscinoterigaproforma" Then
                            chiamata &= "&azione=eliminanotarigaproforma"
                            Call GeneraUrl(chiamata, True, False, True)
                        End If
                        chiamata &= "&chiaveriga=" & Request("chiaveriga")
                        chiamata &= "&chiavenota=" & Nota.Chiave
                        ButtonAzioneRiga.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');" &
                                                               "DeActivateFunctionKeyList('toolwindownoteriga');" &
                                                               "AjaxExecute('" & chiamata & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
                        DatiCell.Controls.Add(ButtonAzioneRiga)

                    End If

                    DatiRow.Cells.Add(DatiCell)

                    DatiTable.Rows.Add(DatiRow)

                End If

            Next

            Return DatiTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the footer: a single-column table whose first row holds the insert header and whose
    ''' second row holds the insert form from GeneraWindowNoteRigaProforma_Tabella_Inserisci_Dati.
    ''' </summary>
    Private Function GeneraWindowNoteRigaProforma_Tabella_Inserisci() As Table
        Try

            Dim TableInserisci As New Table
            TableInserisci.Width = Unit.Percentage(100)
            TableInserisci.CellPadding = 0
            TableInserisci.CellSpacing = 0

            Dim RowTitolo As New TableRow
            Dim CellTitolo As New TableCell
            CellTitolo.Controls.Add(GeneraWindowNoteRigaProforma_Tabella_Inserisci_Header())
            RowTitolo.Cells.Add(CellTitolo)
            TableInserisci.Rows.Add(RowTitolo)

            Dim RowDati As New TableRow
            Dim CellDati As New TableCell
            CellDati.Controls.Add(GeneraWindowNoteRigaProforma_Tabella_Inserisci_Dati())
            RowDati.Cells.Add(CellDati)
            TableInserisci.Rows.Add(RowDati)

            Return TableInserisci

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the notes header with the same 90/4/6 widths, but with the "nota" label in one cell
    ''' and TableHeaderCell cells, which render as th elements.
    ''' </summary>
    Private Function GeneraWindowNoteRigaProforma_Tabella_Inserisci_Header() As Table
        Try

            Dim TableHeader As New Table
            TableHeader.CssClass = "HeaderTable"
            TableHeader.Width = Unit.Percentage(100)
            TableHeader.CellPadding = 0
            TableHeader.CellSpacing = 0

            Dim RowHeader As New TableRow
            RowHeader.CssClass = "HeaderRow"

            Dim CellHead As New TableHeaderCell
            CellHead.Width = Unit.Percentage(90)
            If Language.ContainsKey("nota") Then CellHead.Text = Language("nota") Else CellHead.Text = "nota"
            RowHeader.Cells.Add(CellHead)

            CellHead = New TableHeaderCell
            CellHead.Width = Unit.Percentage(4)
            CellHead.Text = "R.F."
            RowHeader.Cells.Add(CellHead)

            CellHead = New TableHeaderCell
            CellHead.Width = Unit.Percentage(6)
            CellHead.Text = ""
            RowHeader.Cells.Add(CellHead)

            TableHeader.Rows.Add(RowHeader)

            Return TableHeader

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
