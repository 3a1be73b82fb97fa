' Builds the popup windows and server actions for a single proforma invoice row: a window to edit
' its customs tariff code, a window listing its packaging, the transactional save of the tariff, a
' block check before an action, and XLS exports of invoice headers and rows. Every builder reads
' its inputs from Request items, picks its captions from Language (falling back to the key
' itself), and adds controls to Me.Controls or to a WebWindow. Errors are logged through
' Utility.LogRecord with Login.Utente and are not rethrown. The tariff window's confirm button
' posts the typed value back with confermato=true, and ModificaTarifDogana writes a tariff value
' inside one ODBC transaction.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl


#Region "Modifica Tarif Doganale"
    ''' <summary>
    ''' Builds the tariff edit window. The id "wdificatarifdogana" is repeated in OnCloseWindow, in
    ''' the KeyboardManager and in the button's AjaxExecute call, so all of them must change
    ''' together.
    ''' </summary>
    Private Sub GeneraWindowModificaTarifDogana()
        Try
            Dim Window As WebWindow.WebWindow
            Window = New WebWindow.WebWindow(Login, "wdificatarifdogana", True, Request.Item("container2"))
            Window.Width = 500
            Window.Height = 180
            If Language.ContainsKey("modificatarifdogana") Then
                Window.Title = Language("modificatarifdogana")
            Else
                Window.Title = "modificatarifdogana"
            End If
            ' The table is added to the window before the window is added to the page. If the row
            ' lookup fails, the window shows only the header.
            GeneraWindowModificaTarifDogana_Tabella(Window)
            ' On close, both key lists registered below are switched off by their ids: the action
            ' list "wdificatarifdogana" and the function list "toolwdificatarifdogana".
            Window.OnCloseWindow = "DeActivateActionKeyList('wdificatarifdogana');DeActivateFunctionKeyList('toolwdificatarifdogana');"
            Me.Controls.Add(Window)

            Dim AltreAzioniKeyList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the client element named Me.ClientID & "_ButtonConferma".
            AltreAzioniKeyList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardPage As New ControlliGrafici.KeyboardManager(Login, AltreAzioniKeyList, "wdificatarifdogana")
            Me.Controls.Add(KeyboardPage)

            ' An empty function key list is registered under the tool id so that the
            ' DeActivateFunctionKeyList call on close has a matching list.
            Dim ToolKeyBoardPage As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction(), "toolwdificatarifdogana")
            Me.Controls.Add(ToolKeyBoardPage)

            ' One variable is reused to add two empty DIVs, with ids Container4 and Container5.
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
    Private Sub GeneraWindowModificaTarifDogana_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowModificaTarifDogana_Tabella_Intestazione(Window)
            Dim RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma
            ' CInt on a missing or non-numeric chiaveriga throws, and the Catch below logs it. A
            ' Chiave greater than 0 means the row was found.
            RigaFattura = FunzioniFattureProforma.RecuperaRigaFatturaProforma(CInt(Request.Item("chiaveriga")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If RigaFattura.Chiave > 0 Then
                'Tabellone
                Dim Table As New System.Web.UI.WebControls.Table
                Table.CssClass = "PadTable"
                Table.Width = Web.UI.WebControls.Unit.Percentage(100)
                Dim Row As New System.Web.UI.WebControls.TableRow
                Dim Cell As New System.Web.UI.WebControls.TableCell
                Cell.CssClass = "PadCell"

                Dim InsideTable As New System.Web.UI.WebControls.Table
                InsideTable.CssClass = "WhiteTable"
                InsideTable.CellSpacing = 0
                InsideTable.CellPadding = 3
                InsideTable.Width = Web.UI.WebControls.Unit.Percentage(100)

                'Tariff Doganale 
                Dim InsideRow As New System.Web.UI.WebControls.TableRow
                Dim InsideCell As New System.Web.UI.WebControls.TableCell
                InsideCell.Width = Web.UI.WebControls.Unit.Percentage(30)
                InsideCell.CssClass = "BlueCell"
                If Language.ContainsKey("tariffadoganale") Then
                    InsideCell.Text = Language("tariffadoganale")
                Else
                    InsideCell.Text = "tariffadoganale"
                End If
                InsideCell.VerticalAlign = Web.UI.WebControls.VerticalAlign.Top
                InsideRow.Cells.Add(InsideCell)

                InsideCell = New System.Web.UI.WebControls.TableCell
                InsideCell.Width = Web.UI.WebControls.Unit.Percentage(70)
                Dim TextBox As New System.Web.UI.WebControls.TextBox
                TextBox.ID = "TextTariffaDoganale"
                TextBox.Width = Web.UI.WebControls.Unit.Percentage(80)
                TextBox.CssClass = "InputWhite"
                ' The browser input is capped at 10 characters.
                TextBox.MaxLength = 10
                ' A value sent in the request wins over the stored one, so a re-render keeps what
                ' the user typed. Concatenating with "" turns a missing item (Nothing) into "",
                ' which falls back to the stored tariff.
                If Request.Item("tariffadoganale") & "" <> "" Then
                    TextBox.Text = Request.Item("tariffadoganale")
                Else
                    TextBox.Text = RigaFattura.TariffaDoganale

                End If

                InsideCell.Controls.Add(TextBox)
                InsideRow.Cells.Add(InsideCell)
                InsideTable.Rows.Add(InsideRow)

                InsideRow = New System.Web.UI.WebControls.TableRow
                InsideCell = New System.Web.UI.WebControls.TableCell
                InsideCell.ColumnSpan = 2
                InsideCell.Text = "&nbsp;"
                InsideRow.Cells.Add(InsideCell)
                InsideTable.Rows.Add(InsideRow)


                Dim ActionString = ""
                InsideRow = New System.Web.UI.WebControls.TableRow
                InsideCell = New System.Web.UI.WebControls.TableCell
                InsideCell.ColumnSpan = 2
                InsideCell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
                Button.Attributes.Add("class", "ButtonBlue")

                ' ActionString ends up inside a single-quoted JavaScript literal in onclick, so
                ' each request value goes through JavaScriptStringEncode.
                ActionString = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("app"))
                ActionString &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("page"))
                ActionString &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("azione"))
                ActionString &= "&chiaveriga=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("chiaveriga"))
                GeneraUrl(ActionString, True, True, True)
                ' This fragment closes the JS literal, appends the text box's value as it is at
                ' click time, and reopens the literal. For example, with ClientID "ctl00_Op" the
                ' script reads $('ctl00_Op_TextTariffaDoganale').value, which matches the server
                ' ID TextTariffaDoganale under ClientID's underscore separator.
                ActionString &= "&tariffadoganale='+ encodeURIComponent($('" & Me.ClientID & "_TextTariffaDoganale').value)+'"
                ActionString &= "&confermato=true"

                If Language.ContainsKey("conferma") Then
                    Button.Value = Language("conferma")
                Else
                    Button.Value = "conferma"
                End If
                ' Both key lists are switched off before AjaxExecute posts the action, with the
                ' response going to container2.
                Button.Attributes.Add("onclick", "DeActivateActionKeyList('wdificatarifdogana');DeActivateFunctionKeyList('toolwdificatarifdogana');AjaxExecute('" & ActionString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','wdificatarifdogana');")
                InsideCell.Controls.Add(Button)
                InsideRow.Cells.Add(InsideCell)
                InsideTable.Rows.Add(InsideRow)

                Cell.Controls.Add(InsideTable)
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
                Window.Controls.Add(Table)
            Else
                ' The code-string exception is caught just below and logged. The window then keeps
                ' only the header added at the start.
                Throw New Exception("Er_RecuperaRigaFattura")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the header strip: a 60px icon cell followed by a title cell.
    ''' </summary>
    Private Sub GeneraWindowModificaTarifDogana_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New System.Web.UI.WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Web.UI.WebControls.Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0
            Dim Row As New System.Web.UI.WebControls.TableRow
            Dim Cell As New System.Web.UI.WebControls.TableCell
            Cell.Width = Web.UI.WebControls.Unit.Pixel(60)
            Dim Icon As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Icon.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell.Controls.Add(Icon)
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionemodificatarifdogana") Then
                Cell.Text = Language("intestazionemodificatarifdogana")
            Else
                Cell.Text = "intestazionemodificatarifdogana"
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Table.Rows.Add(Row)
            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the row read and the update in one transaction on a single connection, so either both
    ''' succeed or the rollback undoes the work.
    ''' </summary>
    Private Sub ModificaTarifDogana()
        Dim Cn As New OdbcConnection
        Dim Tr As OdbcTransaction = Nothing
        Try
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()
            Tr = Cn.BeginTransaction
            Dim RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma
            ' The row is reloaded inside the transaction, with True as the last argument, and is
            ' not taken from the rendered window.
            RigaFattura = FunzioniFattureProforma.RecuperaRigaFatturaProforma(Cn, Tr, CInt(Request.Item("chiaveriga")), True)
            If RigaFattura.Chiave > 0 Then

                Dim TariffaDoganale As String
                TariffaDoganale = RigaFattura.TariffaDoganale
                ' Blank or whitespace-only input keeps the stored tariff, so the field cannot be
                ' cleared this way. For example, "  " trims to "" and the old value stays. The
                ' check uses Trim, but the untrimmed request value is what gets saved.
                If (Request.Item("tariffadoganale") & "").Trim <> "" Then
                    TariffaDoganale = Request.Item("tariffadoganale")
                End If
                ' A False result is turned into an exception carrying the row key, which sends the
                ' flow to the rollback.
                If FunzioniFattureProforma.ModificaTarifDoganaRigaFatturaProforma(Cn, Tr, RigaFattura.ChiaveFattura, RigaFattura.Chiave, TariffaDoganale) = True Then

                Else
                    Throw New Exception("er_ModificaTarifDoganaRigaFatturaProforma_" & RigaFattura.Chiave)
                End If

                '********************CHIUSURA DELLA TRANSAZIONE*********************************
                Tr.Commit()
                '******************************************************************************
                Cn.Close()
                ' Commit and Close happen before the success redirect, so the saved value is final
                ' before the invoice sheet is shown.
                VaiSchedaFatturaProforma("ok_modificatarifdogana")
            Else
                Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request.Item("chiaveriga"))
            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Tr is still Nothing if Open or BeginTransaction failed, so in that case only the
            ' error redirect runs.
            If Tr IsNot Nothing Then
                Tr.Rollback()
            End If
            VaiSchedaFatturaProforma("er_modificatarifdogana")
        Finally
            ' Closes the connection on every path where the success branch did not already close
            ' it.
            If Cn.State <> ConnectionState.Closed Then
                Cn.Close()
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns "" when the action may go ahead, "controlla" when there are only warnings the
    ''' user can confirm, and "er_controllablocchi" for a complete block or any
    ''' exception. HashControlli is only replaced when the checks actually run, otherwise the
    ''' caller's value is left as it was.
    ''' </summary>
    Private Function ControllaBlocchi(ByRef HashControlli As Hashtable) As String
        Dim Errore As String
        Try
            ' When confermatoblk is "true" the checks are skipped entirely and "" is returned.
            If (Request.Item("confermatoblk") & "").Trim <> "true" Then
                Dim ChiaveFattura As Integer = 0
                ' A missing or blank chiavefattura or chiaverigaordine is passed on as 0. A
                ' non-numeric value makes CInt throw, which gives "er_controllablocchi".
                If (Request.Item("chiavefattura") & "").Trim <> "" Then
                    ChiaveFattura = CInt(Request.Item("chiavefattura"))
                End If
                Dim ChiaveRigaOrdine As Integer = 0
                If (Request.Item("chiaverigaordine") & "").Trim <> "" Then
                    ChiaveRigaOrdine = CInt(Request.Item("chiaverigaordine"))
                End If
                Dim Intestatario As String = Request.Item("intestatario")

                HashControlli = FunzioniFattureProforma.ControllaBlocchiProforma((Request.Item("azione") & "").Trim, Intestatario, (Request.Item("prodotto") & "").Trim, ChiaveRigaOrdine, ChiaveFattura, (Request.Item("tiporiga") & "").Trim)
                ' Definitivo and Errore are checked before Avvertimento, so any hard block hides
                ' the warnings. Count is read late-bound on the hashtable values, so a missing key
                ' raises and ends up in the Catch.
                If HashControlli.Item(TipoBloccoMov.Definitivo).Count > 0 OrElse HashControlli.Item(TipoBloccoMov.Errore).Count > 0 Then
                    Errore = "er_controllablocchi"
                    Return Errore
                ElseIf HashControlli.Item(TipoBloccoMov.Avvertimento).Count > 0 Then
                    Errore = "controlla"
                    Return Errore
                End If
            End If

            Errore = ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Errore = "er_controllablocchi"
        End Try
        Return Errore
    End Function

    ''' <summary>
    ''' Exports invoice headers using the find* filters and the orddettaglio/ordverso sort values
    ''' from the request. A blank returned path counts as a failure.
    ''' </summary>
    Private Sub GeneraXLSTestataFatture()
        Try
            Dim ReportXlsTestateFatture As New ReportXlsTestateProforma(Login, Language, ListaParametri, ListaFunzioni)
            Dim PathFile As String = ""
            PathFile = ReportXlsTestateFatture.GeneraXls(Request.Item("orddettaglio"), Request.Item("ordverso"), Request.Item("findnumerofattura"), Request.Item("findcausale"), Request.Item("findintestatario"), Request.Item("findclientefatturazione"), Request.Item("finddatacreazioneinizio"), Request.Item("finddatacreazionefine"))
            If (PathFile & "").Trim = "" Then
                Throw New Exception("er_GeneraXls_ReportXlsTestateFattureProforma")
            End If
            Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The file path is passed through Utility.CryptData before going into the
            ' fileviewer.aspx URL, and the inline script opens it in a new browser window.
            Script.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(PathFile) & "&mime=xls')"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as the header export, but it takes a different set of filter names (cerca*,
    ''' findcliefatt, cercaprodotto), so the client has to send exactly these names.
    ''' </summary>
    Private Sub GeneraXLSRigheFatture()
        Try
            Dim ReportXlsRigheFatture As New ReportXlsRigheProforma(Login, Language, ListaParametri, ListaFunzioni)
            Dim PathFile As String = ""
            PathFile = ReportXlsRigheFatture.GeneraXls(Request.Item("orddettaglio"), Request.Item("ordverso"), Request.Item("cercanumerofattura"), Request.Item("cercacausale"), Request.Item("findintestatario"), Request.Item("findcliefatt"), Request.Item("cercaprodotto"), Request.Item("cercadatafatturada"), Request.Item("cercadatafatturaa"))
            If (PathFile & "").Trim = "" Then
                Throw New Exception("er_GeneraXls_ReportXlsRigheFattureProforma")
            End If
            Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            Script.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(PathFile) & "&mime=xls')"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves Utility, Login and the lists unset. They have to be assigned before any method here
    ''' uses them.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Stores the shared objects that every method reads. Language is not assigned here.
    ''' </summary>
    Public Sub New(ByVal UtilityValue As TelnoVan.TelnoVan, ByVal LoginValue As StrutturaLogin, ByVal ListaFunzioniValue As Generic.Dictionary(Of String, String), ByVal ListaParametriValue As Generic.Dictionary(Of String, String))
        Utility = UtilityValue
        Login = LoginValue
        ListaFunzioni = ListaFunzioniValue
        ListaParametri = ListaParametriValue
    End Sub

#Region "Gestione Imballi Riga"

    ''' <summary>
    ''' Builds the 900x450 packaging window. On close it posts azione=chiudigestisciimballi with the
    ''' same chiaveriga to container2.
    ''' </summary>
    Private Sub GeneraWindowImballiRiga()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowimballiriga", True, Request.Item("container2"))
            If Language.ContainsKey("imballiriga") Then
                Window.Title = Language("imballiriga")
            Else
                Window.Title = "imballiriga"
            End If
            Window.Width = 900
            Window.Height = 450
            GeneraWindowImballiRiga_Tabella(Window)
            Dim impostazioniActionString As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("app"))
            impostazioniActionString &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("page"))
            impostazioniActionString &= "&azione=chiudigestisciimballi"
            impostazioniActionString &= "&chiaveriga=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("chiaveriga"))
            GeneraUrl(impostazioniActionString, False, False, True)
            Window.OnCloseWindow = "DeActivateActionKeyList('windowimballiriga');DeActivateFunctionKeyList('toolwindowimballiriga');AjaxExecute('" & impostazioniActionString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"
            Me.Controls.Add(Window)

            ' Only the action key list is registered here. The function key id
            ' "toolwindowimballiriga" is the one used by the toolbar.
            Dim KeyboardPage As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction(), "windowimballiriga")
            Me.Controls.Add(KeyboardPage)

            ' The toolbar's new-group button sends its AjaxExecute response to Me.ClientID &
            ' "_Container4", which is this DIV.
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
    Private Sub GeneraWindowImballiRiga_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try
            Dim ToolBar1 As New ControlliGrafici.ToolBar(Login, "toolwindowimballiriga", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Dim tooltip As String = ""
            ' When azione is "visualizzaimballi" the window is view-only and the toolbar has no
            ' add button.
            If ((Request.Item("azione") & "") <> "visualizzaimballi") Then
                'nuovogruppoimballi
                Dim ActionNuovo As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("app"))
                ActionNuovo &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("page"))
                ActionNuovo &= "&azione=inseriscigruppoimballi"
                ActionNuovo &= "&chiaveriga=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("chiaveriga"))
                GeneraUrl(ActionNuovo, False, False, True)
                If Language.ContainsKey("nuovogruppoimballi") Then
                    tooltip = Language("nuovogruppoimballi")
                Else
                    tooltip = "nuovogruppoimballi"
                End If
                ' The add button is also bound to F5 and posts azione=inseriscigruppoimballi for
                ' the current row.
                ToolBar1.AddButton("AjaxExecute('" & ActionNuovo & "','" & Me.ClientID & "_Container4','POST');", "ButtonAdd", tooltip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)
            End If
            Window.Controls.Add(ToolBar1)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the product code, then on a second line the unit and quantity. N0 rounds the quantity
    ''' to zero decimals with culture group separators; for example, 1234.6 shows as 1,235 under
    ''' en-US.
    ''' </summary>
    Private Sub GeneraWindowImballiRiga_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try
            Dim Table As New System.Web.UI.WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Web.UI.WebControls.Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3
            Dim Row As New System.Web.UI.WebControls.TableRow
            Dim Cell As New System.Web.UI.WebControls.TableCell
            Cell.Width = Web.UI.WebControls.Unit.Pixel(80)
            Dim Icon As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Icon.Attributes.Add("Class", "IconDiv Scatolone")
            Cell.Controls.Add(Icon)
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("imballiprodotto") Then
                Cell.Text = Language("imballiprodotto")
            Else
                Cell.Text = "imballiprodotto"
            End If
            Cell.Text &= " " & RigaFattura.Prodotto
            Cell.Text &= "<br>"
            If Language.ContainsKey("quantitaordine") Then
                Cell.Text &= Language("quantitaordine")
            Else
                Cell.Text &= "quantitaordine"
            End If
            Cell.Text &= " " & RigaFattura.UnitaMisura & " " & RigaFattura.Quantita.ToString("N0")
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Opens one connection that is shared with the body builder and closed once the body is built.
    ''' The Finally block closes it on error paths.
    ''' </summary>
    Private Sub GeneraWindowImballiRiga_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Cn As New OdbcConnection
        Try
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()
            Dim RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma
            RigaFattura = FunzioniFattureProforma.RecuperaRigaFatturaProforma(Cn, CInt(Request.Item("chiaveriga")), False)
            If RigaFattura.Chiave > 0 Then
                ' The call order sets the order of controls in the window: toolbar, then header,
                ' then scroll table.
                GeneraWindowImballiRiga_Tabella_ToolBar(Window)
                GeneraWindowImballiRiga_Tabella_Intestazione(Window, RigaFattura)
                Dim HeightGriglia As Integer = 320
                Dim WindowsHeight As Integer = Window.Height
                ' The grid height is fixed at 320 and the width follows the window's 900. The
                ' scroll table is added to the window before its Header and Body are assigned.
                Dim ScrolTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollimballiriga", HeightGriglia, True, Window.Width, True, True)
                Window.Controls.Add(ScrolTable)

                ScrolTable.Header = GeneraWindowImballiRiga_Tabella_Header()
                ScrolTable.Body = GeneraWindowImballiRiga_Tabella_Body(Cn, RigaFattura)
                Cn.Close()
            Else
                Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request.Item("chiaveriga"))
            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Cn.State <> ConnectionState.Closed Then
                Cn.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Column widths are 68+9+9+9+5 = 100% of the grid. The last column has no caption. On error
    ''' the method logs and returns Nothing as the header.
    ''' </summary>
    Private Function GeneraWindowImballiRiga_Tabella_Header() As System.Web.UI.WebControls.Table
        Try
            Dim Table As New System.Web.UI.WebControls.Table
            Table.CssClass = "CoolGrid"
            Dim Row As New System.Web.UI.WebControls.TableRow
            Row.CssClass = "HeaderRow"
            'Imballo
            Dim HeaderCell As New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Web.UI.WebControls.Unit.Percentage(68)
            If Language.ContainsKey("imballo") Then
                HeaderCell.Text = Language("imballo")
            Else
                HeaderCell.Text = "imballo"
            End If
            Row.Cells.Add(HeaderCell)
            'Capacita'
            HeaderCell = New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Web.UI.WebControls.Unit.Percentage(9)
            If Language.ContainsKey("capacita") Then
                HeaderCell.Text = Language("capacita")
            Else
                HeaderCell.Text = "capacita"
            End If
            If Language.ContainsKey("capacitaimballo") Then
                HeaderCell.Attributes.Add("title", Language("capacitaimballo"))
            Else
                HeaderCell.Attributes.Add("title", "capacitaimballo")
            End If
            Row.Cells.Add(HeaderCell)
            'Q.ta'
            HeaderCell = New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Web.UI.WebControls.Unit.Percentage(9)
            If Language.ContainsKey("qimballo") Then
                HeaderCell.Text = Language("qimballo")
            Else
                HeaderCell.Text = "qimballo"
            End If
            If Language.ContainsKey("quantitaimballo") Then
                HeaderCell.Attributes.Add("title", Language("quantitaimballo"))
            Else
                HeaderCell.Attributes.Add("title", "quantitaimballo")
            End If
            Row.Cells.Add(HeaderCell)
            'qassegnata
            HeaderCell = New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Web.UI.WebControls.Unit.Percentage(9)
            If Language.ContainsKey("qassegnata") Then
                HeaderCell.Text = Language("qassegnata")
            Else
                HeaderCell.Text = "qassegnata"
            End If
            If Language.ContainsKey("quantitaassegnata") Then
                HeaderCell.Attributes.Add("title", Language("quantitaassegnata"))
            Else
                HeaderCell.Attributes.Add("title", "quantitaassegnata")
            End If
            Row.Cells.Add(HeaderCell)
            'funcioni'
            HeaderCell = New System.Web.UI.WebControls.TableHeaderCell
            HeaderCell.Width = Web.UI.WebControls.Unit.Percentage(5)
            Row.Cells.Add(HeaderCell)
            Table.Rows.Add(Row)
            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

End Class
