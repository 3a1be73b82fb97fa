' Builds and processes a popup for moving a production program to another plant (impianto), or for
' giving a plant to a program that has none, plus a window listing orders without a plant. The
' request parameter azione chooses the mode throughout: "assegnaimpianto" means assign, anything
' else means change. The window builder adds the window, its keyboard managers and two popup
' containers, then the table builder fills it with order data and a plant search whose confirm
' button posts back with confermato=true and the chosen plant. The validation function returns an
' empty string or a message key, and the change routine reads on one connection while writing
' inside a transaction on another.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Imports TelnoVan
Imports PWKernel
Imports System.Drawing

Imports System.Data.Odbc

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Window di Cambia impianto"

    ''' <summary>
    ''' Builds the change-plant window and adds it, with its keyboard handlers, to this control; any
    ''' exception is logged and swallowed, so a failure leaves the page without the window instead
    ''' of raising an error.
    ''' </summary>
    Private Sub GeneraWindowCambiaImpianto()
        Try
            ' Concatenating with "" turns a missing parameter into an empty string before Trim. In
            ' assign mode the target container is container3 instead of container2; the table
            ' builder repeats this choice for the confirm button, so the two must change together.
            Dim container As String = "" & Request.Item("container2")

            If ("" & Request.Item("azione")).Trim = "assegnaimpianto" Then
                container = "" & Request.Item("container3")
            End If

            Dim ItemWindow As New WebWindow.WebWindow(Me.Login, "windowcambiaimpianto", True, container)
            ItemWindow.Width = 600
            ItemWindow.Height = 175
            GeneraWindowCambiaImpianto_Tabella(ItemWindow)
            ' The names deactivated on close must match the names given to the two keyboard
            ' managers below.
            ItemWindow.OnCloseWindow = "DeActivateActionKeyList('windowcambiaimpianto');" & _
                                       "DeActivateFunctionKeyList('toolwindowcambiaimpianto');"
            Me.Controls.Add(ItemWindow)

            Dim KeyboardActions As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction : KeyboardActions = Nothing
            ' Enter is bound to the confirm button, whose client ID is this control's ClientID
            ' plus "_ButtonConferma", matching the ID set on the button in the table builder.
            KeyboardActions.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim KBMngrAction As New ControlliGrafici.KeyboardManager(Login, KeyboardActions, "windowcambiaimpianto")
            Me.Controls.Add(KBMngrAction)

            Dim KBMngrFunction As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowcambiaimpianto")
            Me.Controls.Add(KBMngrFunction)

            ' These two empty divs are the targets that the plant search popup references as
            ' ClientID & "_ContainerPopUp_1" and "_ContainerPopUp_2", so their IDs must stay as
            ' written.
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "ContainerPopUp_1"
            Me.Controls.Add(Container4)

            Container4 = New HtmlGenericControl("DIV")
            Container4.ID = "ContainerPopUp_2"
            Me.Controls.Add(Container4)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Fills the window with a header and then a data table nested in a padded outer table. It
    ''' opens its own ODBC connection, which the Finally block closes if an exception left it open.
    ''' The data table is attached only at the end, so on any failure (bad key, missing program or
    ''' queue entry) the window shows just the header, and the error is logged.
    ''' </summary>
    Private Sub GeneraWindowCambiaImpianto_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Connessione As New System.Data.Odbc.OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' Same container choice as the window builder; it is used only in the confirm button's
            ' script.
            Dim container As String = "" & Request.Item("container2")

            If ("" & Request.Item("azione")).Trim = "assegnaimpianto" Then
                container = "" & Request.Item("container3")
            End If

            GeneraWindowCambiaImpianto_Tabella_Intestazione(Window)

            '-------------------------------------------------------------------------------------
            Dim ChiaveProgramma As Integer = 0
            ' chiave must parse to a positive integer, so "abc", "0" or a missing value all raise
            ' er_chiave.
            If Not Integer.TryParse(Request.Item("chiave"), ChiaveProgramma) OrElse ChiaveProgramma <= 0 Then
                Throw New Exception("er_chiave")
            End If

            Dim ProgrammaProduzione As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione
            ' The lookup reports a missing program through a non-positive Chiave, not through
            ' Nothing.
            ProgrammaProduzione = Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(Connessione, ChiaveProgramma)
            If ProgrammaProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaProgrammaProduzione_" & ChiaveProgramma)
            End If

            Dim OrdInCoda As PWKernel.FunzioniAnagrafiche.OrdInCoda : OrdInCoda = Nothing
            Dim ChiaveOrdine As Integer = ProgrammaProduzione.ChiaveOrdine
            ' The program's current production line, which only assign mode uses to narrow the
            ' plant search.
            Dim ImpiantoPrecedente As String = ("" & ProgrammaProduzione.LineaProduzione).Trim
            Dim Impianto As String = ""

            ' In change mode the current plant comes from the queue entry for this program
            ' (CodImp). In assign mode Impianto stays empty, so no current-plant row is shown and
            ' the search filter's CODICE <> '' excludes only empty codes.
            If ("" & Request.Item("azione")).Trim <> "assegnaimpianto" Then
                OrdInCoda = Me.FunzioniAnagrafiche.RecuperaOrdInCoda(Connessione, ChiaveProgramma)
                If OrdInCoda.KPrgPrz <= 0 Then
                    Throw New Exception("er_RecuperaOrdInCoda_" & ChiaveProgramma)
                End If
                Impianto = ("" & OrdInCoda.CodImp).Trim
            End If
            '-------------------------------------------------------------------------------------

            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            Dim Riga As New TableRow

            Dim Cella As New TableCell
            Cella.CssClass = "PadCell"

            Dim TabellaDati As New Table
            TabellaDati.CssClass = "WhiteTable"
            TabellaDati.Width = Unit.Percentage(100)
            TabellaDati.CellPadding = 0
            TabellaDati.CellSpacing = 0

            '-------------------------------------------------------------------------------------------
            Dim RigaDati As New TableRow
            ' The first row holds four cells of 20/30/20/30 percent; later rows span three or four
            ' columns to line up with them.
            Dim CellaDati As New TableCell : CellaDati.CssClass = "BlueCell" : CellaDati.Width = Unit.Percentage(20)

            ' Each label uses its translation when Language has the key, and otherwise shows the
            ' key itself.
            If Language.ContainsKey("numeroordine") Then
                CellaDati.Text = Language("numeroordine")
            Else
                CellaDati.Text = "numeroordine"
            End If

            RigaDati.Cells.Add(CellaDati)

            CellaDati = New TableCell : CellaDati.CssClass = "BlueCell" : CellaDati.Width = Unit.Percentage(30)
            ' This replaces the BlueCell class set on the line above, so the value cell is styled
            ' with textTruncate only.
            CellaDati.CssClass = "textTruncate"
            ' Reads NUMEROORDINE from dt_ordprz where CHIAVE equals the order key; appending ""
            ' keeps Nothing out of Text. The tooltip repeats the text so truncated values can
            ' still be read.
            CellaDati.Text = Me.Utility.GetCodeValue(Connessione, "dt_ordprz", ChiaveOrdine, "CHIAVE", "NUMEROORDINE", True, Nothing, "", -1) & ""
            CellaDati.ToolTip = CellaDati.Text
            RigaDati.Cells.Add(CellaDati)

            ' When the job (commessa) is hidden, two blank cells keep the four-column layout, so
            ' the ColumnSpan values below still fit.
            If MOSTRA_COMMESSA Then
                CellaDati = New TableCell : CellaDati.CssClass = "BlueCell" : CellaDati.Width = Unit.Percentage(20)
                If Language.ContainsKey("commessa") Then
                    CellaDati.Text = Language("commessa")
                Else
                    CellaDati.Text = "commessa"
                End If
                RigaDati.Cells.Add(CellaDati)

                CellaDati = New TableCell : CellaDati.Width = Unit.Percentage(30)
                CellaDati.CssClass = "textTruncate"
                CellaDati.Text = Me.Utility.GetCodeValue(Connessione, "dt_ordprz", ChiaveOrdine, "CHIAVE", "CODICECOMMESSA", True, Nothing, "", -1) & ""
                CellaDati.ToolTip = CellaDati.Text
                RigaDati.Cells.Add(CellaDati)
            Else
                CellaDati = New TableCell : CellaDati.Width = Unit.Percentage(20) : CellaDati.Text = "&nbsp;"
                RigaDati.Cells.Add(CellaDati)
                CellaDati = New TableCell : CellaDati.Width = Unit.Percentage(30) : CellaDati.Text = "&nbsp;"
                RigaDati.Cells.Add(CellaDati)
            End If

            TabellaDati.Rows.Add(RigaDati)
            '-------------------------------------------------------------------------------------------

            '-------------------------------------------------------------------------------------------
            RigaDati = New TableRow
            CellaDati = New TableCell : CellaDati.CssClass = "BlueCell"
            If Language.ContainsKey("impianto") Then
                CellaDati.Text = Language("impianto")
            Else
                CellaDati.Text = "impianto"
            End If
            RigaDati.Cells.Add(CellaDati)

            ' In change mode the current plant is shown read-only as "code - description" across
            ' three columns, and the search goes on a new row labelled nuovoimpianto. In assign
            ' mode the search sits in the same row as the impianto label.
            If ("" & Request.Item("azione")).Trim <> "assegnaimpianto" Then
                CellaDati = New TableCell
                CellaDati.CssClass = "textTruncate"
                CellaDati.ColumnSpan = 3 : CellaDati.Text = Impianto & " - " & Me.Utility.GetCodeValue(Connessione, "an_prz_impianti", Impianto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                CellaDati.ToolTip = CellaDati.Text
                RigaDati.Cells.Add(CellaDati)
                TabellaDati.Rows.Add(RigaDati)

                RigaDati = New TableRow
                CellaDati = New TableCell : CellaDati.CssClass = "BlueCell"
                If Language.ContainsKey("nuovoimpianto") Then
                    CellaDati.Text = Language("nuovoimpianto")
                Else
                    CellaDati.Text = "nuovoimpianto"
                End If
                RigaDati.Cells.Add(CellaDati)
            End If

            CellaDati = New TableCell : CellaDati.ColumnSpan = 3
            ' The search runs over an_prz_impianti and renders into the two divs added by the
            ' window builder. Its hidden field, ClientID_RicercaNuovoImpianto_Hidden, is what the
            ' confirm button reads when clicked.
            Dim Impianti As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaNuovoImpianto", "an_prz_impianti", Me.ClientID _
                                                        & "_ContainerPopUp_1", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_ContainerPopUp_2", False, Nothing)
            ' Only plants with ABILITAMES = 1 are offered, and the current plant is excluded.
            ' Quotes are doubled to keep the SQL literal intact: current plant IMP01 gives
            ' "ABILITAMES = 1 AND CODICE <> 'IMP01'".
            Impianti.Filter = "ABILITAMES = 1 AND CODICE <> '" & Impianto.Replace("'", "''") & "'"

            If ("" & Request.Item("azione")).Trim = "assegnaimpianto" AndAlso ("" & ImpiantoPrecedente).Trim <> "" Then
                ' Wrapping LINEAPRODUZIONE in commas matches whole entries of a comma-separated
                ' list. With ImpiantoPrecedente L2, a row holding "L1,L2" becomes ",L1,L2," and
                ' matches "%,L2,%", while "L22" becomes ",L22," and does not.
                Impianti.Filter += " AND CONCAT(',', LINEAPRODUZIONE, ',') LIKE '%," & ImpiantoPrecedente.Replace("'", "''") & ",%'"
            End If

            ' Pre-selects a plant when the request already carries nuovoimpianto, so a value
            ' chosen before survives a re-render.
            If ("" & Request.Item("nuovoimpianto")).Trim <> "" Then
                Impianti.Value = ("" & Request.Item("nuovoimpianto")).Trim
            End If

            CellaDati.Controls.Add(Impianti) : RigaDati.Cells.Add(CellaDati)
            TabellaDati.Rows.Add(RigaDati)


            RigaDati = New TableRow
            CellaDati = New TableCell : CellaDati.HorizontalAlign = HorizontalAlign.Right : CellaDati.ColumnSpan = 4
            Dim ButtonConferma As New HtmlControls.HtmlInputButton : ButtonConferma.ID = "ButtonConferma" : ButtonConferma.Attributes.Add("class", "ButtonBlue")

            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If

            ' Each value is JavaScript-string-encoded because the finished URL is placed inside a
            ' single-quoted literal in the onclick script.
            Dim urlConferma As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode("" & Request.Item("app"))
            urlConferma = urlConferma & "&page=" & System.Web.HttpUtility.JavaScriptStringEncode("" & Request.Item("page"))
            urlConferma = urlConferma & "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode("" & Request.Item("azione"))
            urlConferma = urlConferma & "&chiave=" & System.Web.HttpUtility.JavaScriptStringEncode("" & Request.Item("chiave"))
            ' This fragment closes the JavaScript string, appends the URL-encoded value of the
            ' search's hidden field, and reopens the string. The chosen plant is therefore read in
            ' the browser at click time, not at render time, and its quotes must balance with the
            ' ones around the AjaxExecute URL.
            urlConferma = urlConferma & "&nuovoimpianto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaNuovoImpianto_Hidden').value) +'"
            Me.GeneraUrl(urlConferma, False, False, False)
            ' On click, the key lists are switched off, then the URL with confermato=true is
            ' posted to the chosen container; the last argument names this window.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowcambiaimpianto');" & _
                                                     "DeActivateFunctionKeyList('toolwindowcambiaimpianto');" & _
                                                     "AjaxExecute('" & urlConferma & "&confermato=true', '" & System.Web.HttpUtility.JavaScriptStringEncode(container) & "', 'POST', 'windowcambiaimpianto');")
            CellaDati.Controls.Add(ButtonConferma) : RigaDati.Cells.Add(CellaDati)
            TabellaDati.Rows.Add(RigaDati)
            '-------------------------------------------------------------------------------------------

            Cella.Controls.Add(TabellaDati)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)

            ' Closed here on success; the Finally block covers the paths that leave through an
            ' exception.
            Connessione.Close()

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Sets the window title and adds a header row with an icon and an explanatory text, each
    ''' falling back to its key when untranslated; errors are only logged.
    ''' </summary>
    Private Sub GeneraWindowCambiaImpianto_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As New TableRow
            Dim Cella As New TableCell : Cella.Width = Unit.Pixel(60)

            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDivMedium Processo")
            Cella.Controls.Add(Icona)
            Riga.Cells.Add(Cella)

            Cella = New TableCell

            If Language.ContainsKey("cambiaimpianto") Then
                Window.Title = Language("cambiaimpianto")
            Else
                Window.Title = "cambiaimpianto"
            End If

            If Language.ContainsKey("spiegazionecambiaimpiantomes") Then
                Cella.Text = Language("spiegazionecambiaimpiantomes")
            Else
                Cella.Text = "spiegazionecambiaimpiantomes"
            End If

            Riga.Cells.Add(Cella) : Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Returns "" when the change may go ahead, otherwise a message key. at_nuovoimpianto means no
    ''' plant was chosen or it equals the current one, and at_ordineiniziato means the queued order
    ''' has started. Any exception, including er_chiave from a bad key, is logged and becomes
    ''' er_ControllaDatiCambiaImpianto. In assign mode only the presence of a plant is checked.
    ''' </summary>
    Private Function ControllaDatiCambiaImpianto() As String
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            '-------------------------------------------------------------------------------------
            Dim ChiaveProgramma As Integer = 0
            If Not Integer.TryParse(Request.Item("chiave"), ChiaveProgramma) OrElse ChiaveProgramma <= 0 Then
                Throw New Exception("er_chiave")
            End If
            '-------------------------------------------------------------------------------------

            Dim Nuovoimpianto As String = ("" & Request.Item("nuovoimpianto")).Trim

            '-------------------------------------------------------------------------------------
            If ("" & Nuovoimpianto).Trim = "" Then
                Return "at_nuovoimpianto"
            End If
            '-------------------------------------------------------------------------------------

            If ("" & Request.Item("azione")).Trim <> "assegnaimpianto" Then
                Dim OrdInCoda As PWKernel.FunzioniAnagrafiche.OrdInCoda
                OrdInCoda = Me.FunzioniAnagrafiche.RecuperaOrdInCoda(Connessione, ChiaveProgramma)
                If OrdInCoda.KPrgPrz <= 0 Then
                    Throw New Exception("er_RecuperaOrdInCoda_" & ChiaveProgramma)
                End If

                ' Passes only when ProdState is 0 and PlayManuale is False; for example, ProdState
                ' 1 or a manual start blocks the change.
                If OrdInCoda.ProdState <> 0 OrElse OrdInCoda.PlayManuale Then
                    Return "at_ordineiniziato"
                End If

                ' Both sides are trimmed, so "IMP01 " and "IMP01" count as the same plant.
                If ("" & Nuovoimpianto).Trim = ("" & OrdInCoda.CodImp).Trim Then
                    Return "at_nuovoimpianto"
                End If
            End If

            Connessione.Close()
            Return ""
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiCambiaImpianto"
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Applies the change. Reads go through Connessione2 outside the transaction, while every write
    ''' goes through Connessione inside Transazione. Helpers that return False are turned into
    ''' exceptions, so a failing step rolls back all earlier writes. The user is then sent on with
    ''' an ok_ or er_ message that depends on the mode.
    ''' </summary>
    Private Sub CambiaImpianto()
        Dim Connessione As New OdbcConnection
        Dim Connessione2 As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Connessione2.ConnectionString = Login.DBAziendaString
            Connessione2.Open()
            ' Only the first connection carries the transaction; each write call below receives
            ' Connessione and Transazione.
            Transazione = Connessione.BeginTransaction

            '-----------------------------------------------------------------------------------------
            Dim ChiaveProgramma As Integer = 0
            If Not Integer.TryParse(Request.Item("chiave"), ChiaveProgramma) OrElse ChiaveProgramma <= 0 Then
                Throw New Exception("er_chiave")
            End If

            Dim Nuovoimpianto As String = ("" & Request.Item("nuovoimpianto")).Trim
            Dim Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
            ' The new plant must exist, and an empty Codice means not found. This is checked
            ' before any write.
            Impianto = Me.FunzioniAnagrafiche.RecuperaImpiantoProduzione(Connessione2, Nuovoimpianto)
            If ("" & Impianto.Codice).Trim = "" Then
                Throw New Exception("er_RecuperaImpiantoProduzione_" & Nuovoimpianto)
            End If
            '-----------------------------------------------------------------------------------------

            '-----------------------------------------------------------------------------------------
            Dim ProgrammaProduzione As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione
            ProgrammaProduzione = Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(Connessione2, ChiaveProgramma)
            If ProgrammaProduzione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaProgrammaProduzione_" & ChiaveProgramma)
            End If

            Dim Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            ' The order row supplies Priorita for the assign branch and LineaProduzione for the
            ' change branch.
            Ordine = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione2, ProgrammaProduzione.ChiaveOrdine, False, Nothing)
            If Ordine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ProgrammaProduzione.ChiaveOrdine)
            End If

            ' Assign mode sets the plant on the program, then queues the program on the new plant
            ' with the program's full quantity and the order's priority.
            If ("" & Request.Item("azione")).Trim = "assegnaimpianto" Then
                If Not Me.FunzioniOrdiniProduzione.ModificaImpiantoProgrammaProduzione(Connessione2, Connessione, Transazione, ProgrammaProduzione.Chiave, Nuovoimpianto) Then
                    Throw New Exception("er_ModificaImpiantoProgrammaProduzione_" & ProgrammaProduzione.Chiave)
                End If

                If Not Me.FunzioniAnagrafiche.InserisciOrdInCoda(Connessione, Transazione, ProgrammaProduzione.Chiave, ProgrammaProduzione.ChiaveOrdine, Nuovoimpianto, ProgrammaProduzione.Quantita, Ordine.Priorita) Then
                    Throw New Exception("er_InserisciOrdInCoda_" & ChiaveProgramma)
                End If
            Else
                Dim OrdInCoda As PWKernel.FunzioniAnagrafiche.OrdInCoda
                OrdInCoda = Me.FunzioniAnagrafiche.RecuperaOrdInCoda(Connessione2, ChiaveProgramma)
                If OrdInCoda.KPrgPrz <= 0 Then
                    Throw New Exception("er_RecuperaOrdInCoda_" & ChiaveProgramma)
                End If

                ' Change mode branches on whether recordings already exist for this program. If
                ' there are some, the old queue entry is closed as Produzione_terminata with its
                ' quantity, and the remainder becomes a new program on the new plant. If there are
                ' none, the entry is simply moved to the new plant.
                Dim RilevazioneChiusura As ArrayList = Me.FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(Connessione2, OrdInCoda.KPrgPrz)
                If RilevazioneChiusura.Count > 0 Then
                    If Not Me.FunzioniAnagrafiche.AggiornaStatoOrdineInCoda(Connessione, Transazione, OrdInCoda.KPrgPrz, PWKernel.FunzioniAnagrafiche.StatoProduzione.Produzione_terminata, 0, OrdInCoda.Qta) Then
                        Throw New Exception("er_InserisciOrdInCoda_" & ChiaveProgramma)
                    End If

                    Dim FasediProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione
                    FasediProduzione = Me.FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connessione2, ProgrammaProduzione.ChiaveFase)
                    If FasediProduzione.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaProgrammaProduzione_" & ProgrammaProduzione.ChiaveFase)
                    End If

                    Dim LineaProduzione As PWKernel.FunzioniAnagrafiche.LineaProduzione
                    LineaProduzione = Me.FunzioniAnagrafiche.RecuperaLineaProduzione(Connessione2, Ordine.LineaProduzione)
                    If ("" & LineaProduzione.Codice).Trim = "" Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Ordine.LineaProduzione)
                    End If

                    ' Worked cases: Quantita 100 and QuantitaProdotta 30 give 70, so a new program
                    ' for 70 is made. Quantita 100 with 100 or 120 produced gives 0 or -20, so
                    ' none is made. Quantita 0 is forced to 0, yet a program is still inserted.
                    Dim QuantitaDaProdurre As Decimal = ProgrammaProduzione.Quantita - ProgrammaProduzione.QuantitaProdotta
                    If ProgrammaProduzione.Quantita = 0 OrElse QuantitaDaProdurre > 0 Then
                        If ProgrammaProduzione.Quantita = 0 Then QuantitaDaProdurre = 0

                        ' The new program uses the phase's product and unit, the new plant, and
                        ' the order's line and department. It starts and ends now, is created as
                        ' Sospeso, and must come back with a positive key.
                        Dim ChiaveProgramma2 As Integer = Me.FunzioniOrdiniProduzione.InserisciProgrammaProduzione(Connessione2, Connessione, Transazione, ProgrammaProduzione.ChiaveOrdine, _
                                                                                                                    FasediProduzione.Chiave, FasediProduzione.CodiceProdotto, FasediProduzione.UnitaMisura, QuantitaDaProdurre, Nuovoimpianto, _
                                                                                                                    LineaProduzione.Codice, LineaProduzione.Reparto, Date.Now, Date.Now, "", 0, 0, "", _
                                                                                                                    False, PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Sospeso, False, False, False, 1)
                        If ChiaveProgramma2 <= 0 Then
                            Throw New Exception("er_InserisciFaseDiProduzione")
                        End If
                    End If
                Else
                    ' With no recordings, the queue entry is deleted and then recreated under the
                    ' same program key on the new plant, keeping its original quantity QtaOri and
                    ' urgency Urg; the program's plant is updated in between.
                    If Not Me.FunzioniAnagrafiche.EliminaOrdInCoda(Connessione, Transazione, OrdInCoda.KPrgPrz) Then
                        Throw New Exception("er_EliminaOrdInCoda_" & ChiaveProgramma)
                    End If

                    If Not Me.FunzioniOrdiniProduzione.ModificaImpiantoProgrammaProduzione(Connessione2, Connessione, Transazione, ProgrammaProduzione.Chiave, Nuovoimpianto) Then
                        Throw New Exception("er_ModificaImpiantoProgrammaProduzione_" & ProgrammaProduzione.Chiave)
                    End If

                    If Not Me.FunzioniAnagrafiche.InserisciOrdInCoda(Connessione, Transazione, OrdInCoda.KPrgPrz, OrdInCoda.KOrd, Nuovoimpianto, OrdInCoda.QtaOri, OrdInCoda.Urg) Then
                        Throw New Exception("er_InserisciOrdInCoda_" & ChiaveProgramma)
                    End If
                End If

            End If

            '-----------------------------------------------------------------------------------------

            Transazione.Commit()
            Connessione.Close()
            Connessione2.Close()

            ' Assign mode reopens the orders-without-plant window, and change mode returns to the
            ' MES view, each with a message key.
            If ("" & Request.Item("azione")).Trim = "assegnaimpianto" Then
                RiapriWindowOrdiniSenzaImpianti("ok_assegnaimpianto")
            Else
                VaiGestioneMES("ok_cambiaimpianto")
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)

            ' Transazione is still Nothing if opening a connection failed, so there is nothing to
            ' roll back.
            If Transazione IsNot Nothing Then Transazione.Rollback()

            If ("" & Request.Item("azione")).Trim = "assegnaimpianto" Then
                RiapriWindowOrdiniSenzaImpianti("er_assegnaimpianto")
            Else
                VaiGestioneMES("er_cambiaimpianto")
            End If
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
            If Connessione2.State <> ConnectionState.Closed Then Connessione2.Close()
        End Try
    End Sub

#End Region

#Region "Window di ordini senza impianto"

    ''' <summary>
    ''' Builds the 600x350 orders-without-plant window in container2, with a header row and a
    ''' scrolling table whose header and body come from the two _Tabella functions. Errors are
    ''' logged and swallowed, leaving no window.
    ''' </summary>
    Private Sub GeneraWindowOrdiniSenzaImpianto(Optional ByVal Informazioni As String = "")
        Try
            Dim ItemWindow As New WebWindow.WebWindow(Me.Login, "windowordinisenzaimpianto", True, Request.Item("container2"))
            ItemWindow.Width = 600
            ItemWindow.Height = 350
            ItemWindow.OnCloseWindow = "DeActivateActionKeyList('windowordinisenzaimpianto');" & _
                                       "DeActivateFunctionKeyList('toolwindowordinisenzaimpianto');"
            GeneraWindowOrdiniSenzaImpianto_Tabella_Intestazione(ItemWindow)

            ' The scroll area is the window height minus 71, so 279 pixels here, leaving room for
            ' the header band.
            Dim TabellaScorrevole As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollordinisenzaimpiato", _
                                                                      ItemWindow.Height - 71, True, ItemWindow.Width, True, True)
            ItemWindow.Controls.Add(TabellaScorrevole)
            TabellaScorrevole.Header = GeneraWindowOrdiniSenzaImpianto_Tabella_Header()
            TabellaScorrevole.Body = GeneraWindowOrdiniSenzaImpianto_Tabella_Body()
            Me.Controls.Add(ItemWindow)

            Dim KeyboardActions As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction : KeyboardActions = Nothing
            ' As in the change-plant window, Enter targets ClientID plus "_ButtonConferma".
            KeyboardActions.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim KBMngrAction As New ControlliGrafici.KeyboardManager(Login, KeyboardActions, "windowordinisenzaimpianto")
            Me.Controls.Add(KBMngrAction)

            Dim KBMngrFunction As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowordinisenzaimpianto")
            Me.Controls.Add(KBMngrFunction)

            ' Two empty divs, Container4 and Container5, are added as further client-side targets.
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Container4 = New HtmlGenericControl("DIV")
            Container4.ID = "Container5"
            Me.Controls.Add(Container4)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets this window's title and adds the icon and explanation row, falling back to the keys
    ''' when untranslated.
    ''' </summary>
    Private Sub GeneraWindowOrdiniSenzaImpianto_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As New TableRow
            Dim Cella As New TableCell : Cella.Width = Unit.Pixel(60)

            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDivMedium Processo")
            Cella.Controls.Add(Icona)
            Riga.Cells.Add(Cella)

            Cella = New TableCell

            If Language.ContainsKey("ordinisenzaimpianto") Then
                Window.Title = Language("ordinisenzaimpianto")
            Else
                Window.Title = "ordinisenzaimpianto"
            End If

            If Language.ContainsKey("spiegazioneordinisenzaimpianto") Then
                Cella.Text = Language("spiegazioneordinisenzaimpianto")
            Else
                Cella.Text = "spiegazioneordinisenzaimpianto"
            End If

            Riga.Cells.Add(Cella) : Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Function GeneraWindowOrdiniSenzaImpianto_Tabella_Header() As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "HeaderTable" : Tabella.Width = Unit.Percentage(100)

            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"
            Dim Width As Integer = 55

            If MOSTRA_COMMESSA Then
                Width = Width - 20
            End If

            Dim CellaIntestazione As New TableHeaderCell : CellaIntestazione.Width = Unit.Percentage(20)
            If Language.ContainsKey("ordprz") Then
                CellaIntestazione.Text = Language("ordprz")
            Else
                CellaIntestazione.Text = "ordprz"
            End If
            If Language.ContainsKey("ordineproduzione") Then
                CellaIntestazione.ToolTip = Language("ordineproduzione")
            Else
                CellaIntestazione.ToolTip = "ordineproduzione"
            End If
            Riga.Cells.Add(CellaIntestazione)

            CellaIntestazione = New TableHeaderCell : CellaIntestazione.Width = Unit.Percentage(20)
            If Language.ContainsKey("data") Then
                CellaIntestazione.Text = Language("data")
            Else
                CellaIntestazione.Text = "data"
            End If
            Riga.Cells.Add(CellaIntestazione)

            If MOSTRA_COMMESSA Then
                CellaIntestazione = New TableHeaderCell : CellaIntestazione.Width = Unit.Percentage(20)
                If Language.ContainsKey("commessa") Then
                    CellaIntestazione.Text = Language("commessa")
                Else
                    CellaIntestazione.Text = "commessa"
                End If
                CellaIntestazione.ToolTip = CellaIntestazione.Text
                Riga.Cells.Add(CellaIntestazione)
            End If

            CellaIntestazione = New TableHeaderCell : CellaIntestazione.Width = Unit.Percentage(Width)
            If Language.ContainsKey("lineaproduzione") Then
                CellaIntestazione.Text = Language("lineaproduzione")
            Else
                CellaIntestazione.Text = "lineaproduzione"
            End If
            Riga.Cells.Add(CellaIntestazione)

            CellaIntestazione = New TableHeaderCell : CellaIntestazione.Width = Unit.Percentage(5) : CellaIntestazione.Text = ""
            Riga.Cells.Add(CellaIntestazione)

            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' On failure the header becomes Nothing, and the error has already been logged.
            Return Nothing
        End Try
    End Function

#End Region

End Class
