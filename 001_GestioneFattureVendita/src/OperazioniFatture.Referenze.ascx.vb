' Builds the popup windows for a sales invoice: one to insert, edit or delete a line reference,
' one to pick a product or expense item, and one to edit weights and parcels. It also runs the
' insert, update and delete actions for a line reference. Each Genera method creates a WebWindow
' and fills it through its _Tabella helper. It then registers keyboard managers and adds the
' Container4 and Container5 divs that the PopupRicerca controls target through Me.ClientID. Form
' buttons post their values through AjaxExecute as query parameters, and the action methods read
' the same names back from Request. Each action then reports an ok_ or er_ message key to
' VaiSchedaFattura.
#Region "Imports"

Imports System.Data
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports PWKernel.PWKernel
Imports PWKernel.FunzioniFattureAcquisto
Imports PWKernel.FunzioniFattureVendita
Imports ControlliGrafici.ControlliGrafici
Imports ControlliGrafici.KeyboardManager
Imports WebWindow.WebWindow
Imports FileUpload.PWFileUpload

#End Region

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"


#End Region

#Region "Generazione pagina"

    ''' <summary>
    ''' Adds the header and then a two-row table to the given window. Each row has a label, a
    ''' single-selection search popup and an insert button. Clicking the button closes the
    ''' 'detailedsearch' popup and copies the popup's hidden selected value into the client element
    ''' whose id arrived in the "id" request parameter.
    ''' </summary>
    Private Sub GeneraWindowDetailedSearch_Tabella(ByRef Window As WebWindow.WebWindow)

        Try

            ' The header is added to the window first, so it renders above the search rows.
            GeneraWindowDetailedSearch_Intestazione(Window)

            Dim TableContainer As New Table
            TableContainer.CssClass = "InTable"
            TableContainer.CellPadding = 0
            TableContainer.CellSpacing = 0

            Dim TempRow As TableRow

            Dim TempCell As TableCell

            TempRow = New TableRow

            TempCell = New TableCell
            TempCell.Width = Unit.Percentage(20)
            TempCell.CssClass = "BlueCell"
            TempCell.Text = Language.Item("articolo")
            TempRow.Cells.Add(TempCell)

            TempCell = New TableCell
            TempCell.Width = Unit.Percentage(60)
            ' The control name "FindProdotto" must match the hidden field that the button below
            ' reads ("_FindProdotto_Hidden"); renaming one without the other breaks the copy of
            ' the selected value.
            Dim TempPopUpRicerca As New PopUpRicerca.PopupRicerca(Login, "FindProdotto", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            TempPopUpRicerca.WidthWindow = 800
            TempPopUpRicerca.Width = Unit.Percentage(98)
            TempPopUpRicerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            TempPopUpRicerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            TempCell.Controls.Add(TempPopUpRicerca)
            TempRow.Cells.Add(TempCell)

            TempCell = New TableCell
            TempCell.Width = Unit.Percentage(20)
            Dim TempButtonEsegui As New HtmlInputButton
            TempButtonEsegui.Attributes.Add("class", "ButtonBlue")
            TempButtonEsegui.Value = Language.Item("inserisci")
            ' Request values are escaped because they are embedded inside single-quoted JavaScript
            ' literals. For example, a container name like a'b becomes a\'b and no longer ends the
            ' string early.
            Dim AzioneButton As String = "ChiudiPopup('detailedsearch','" & TestoJavaScript(Request("container2")) & "');"
            AzioneButton = AzioneButton & "DeActivateActionKeyList('detailedsearch');DeActivateFunctionKeyList('tooldetailedsearch');"
            ' Runs on the client at click time, so it copies whatever the user has picked in the
            ' popup at that moment, not a value fixed at render time.
            AzioneButton = AzioneButton & "$('" & TestoJavaScript(Request("id")) & "').value=$('" & Me.ClientID & "_FindProdotto_Hidden').value;"
            TempButtonEsegui.Attributes.Add("onclick", AzioneButton)
            TempCell.Controls.Add(TempButtonEsegui)
            TempRow.Cells.Add(TempCell)

            TableContainer.Rows.Add(TempRow)

            TempRow = New TableRow

            TempCell = New TableCell
            TempCell.Width = Unit.Percentage(20)
            TempCell.Text = Language.Item("vocidispesa")
            TempCell.CssClass = "BlueCell"
            TempRow.Cells.Add(TempCell)

            TempCell = New TableCell
            TempCell.Width = Unit.Percentage(60)
            ' The variable is reused, but the first popup is already inside the first row's cell,
            ' so this creates an independent second control.
            TempPopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "FindVoceSpesa", "an_vocidispesa", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            TempPopUpRicerca.WidthWindow = 800
            TempPopUpRicerca.Width = Unit.Percentage(98)
            TempPopUpRicerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            TempPopUpRicerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            TempCell.Controls.Add(TempPopUpRicerca)
            TempRow.Cells.Add(TempCell)

            TempCell = New TableCell
            TempCell.Width = Unit.Percentage(20)
            TempButtonEsegui = New HtmlInputButton
            TempButtonEsegui.Attributes.Add("class", "ButtonBlue")
            TempButtonEsegui.Value = Language.Item("inserisci")
            ' The script is reassigned rather than appended, so the second button only carries its
            ' own close-and-copy actions.
            AzioneButton = "ChiudiPopup('detailedsearch','" & TestoJavaScript(Request("container2")) & "');"
            AzioneButton = AzioneButton & "DeActivateActionKeyList('detailedsearch');DeActivateFunctionKeyList('tooldetailedsearch');"
            AzioneButton = AzioneButton & "$('" & TestoJavaScript(Request("id")) & "').value=$('" & Me.ClientID & "_FindVoceSpesa_Hidden').value;"
            TempButtonEsegui.Attributes.Add("onclick", AzioneButton)
            TempCell.Controls.Add(TempButtonEsegui)
            TempRow.Cells.Add(TempCell)

            TableContainer.Rows.Add(TempRow)

            Window.Controls.Add(TableContainer)

        Catch ex As Exception

            ' The error is only logged and not rethrown, so the page still renders without this
            ' window's table or with only part of it.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Mostra la finestra di inserimento / modifica delle referenze
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowOperazioniReferenze()

        Try

            ' The id "windowreferenze" is repeated in OnCloseWindow, in the keyboard managers and
            ' in every AjaxExecute call of the form; all of these strings must stay identical.
            Dim TempWindow As New WebWindow.WebWindow(Login, "windowreferenze", True, Request("container2"))
            TempWindow.Width = 750
            TempWindow.Height = 225

            Dim Referenza As ReferenzaRiga = Nothing

            ' A non-numeric "chiaveriga" makes CInt throw; the catch below logs it and no window
            ' is added.
            Referenza = FunzioniFattureVendita.RecuperaReferenzaRiga(CInt(Request("chiaveriga")))

            ' A positive Chiave means an existing reference, so the window opens in edit mode; any
            ' other value means a new reference is being inserted.
            If Referenza.Chiave > 0 Then
                ' When the key is missing from Language, the raw key is used as the title instead
                ' of failing.
                If Language.ContainsKey("modifica") Then
                    TempWindow.Title = Language.Item("modifica")
                Else
                    TempWindow.Title = "modifica"
                End If
            Else
                If Language.ContainsKey("inserisci") Then
                    TempWindow.Title = Language.Item("inserisci")
                Else
                    TempWindow.Title = "inserisci"
                End If
            End If

            GeneraWindowOperazioniReferenze_Tabella(TempWindow, Referenza)

            ' Closing the window deactivates the two key lists registered below under the same
            ' names, so Enter stops triggering this form once it is gone.
            TempWindow.OnCloseWindow = "DeActivateActionKeyList('windowreferenze');DeActivateFunctionKeyList('toolwindowreferenze');"

            Controls.Add(TempWindow)

            Dim TempKeyboardList As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction = Nothing
            ' Enter is bound to the confirm button by its expected client id, which relies on the
            ' ID "ButtonConferma" set in the form table.
            TempKeyboardList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim TempKeyboardAction As New ControlliGrafici.KeyboardManager(Login, TempKeyboardList, "windowreferenze")
            Me.Controls.Add(TempKeyboardAction)

            ' The tool key list is registered with no function buttons, so it only gives
            ' OnCloseWindow a named list to deactivate.
            Dim TempKeyboardActionTool As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowreferenze")
            Me.Controls.Add(TempKeyboardActionTool)

            Dim TempContainer As HtmlGenericControl

            ' These divs get the ids the PopupRicerca controls were constructed with
            ' (ClientID_Container4 and ClientID_Container5). Without them the search popups have
            ' no place to render their windows and options.
            TempContainer = New HtmlGenericControl("DIV")
            TempContainer.ID = "Container4"
            Controls.Add(TempContainer)

            TempContainer = New HtmlGenericControl("DIV")
            TempContainer.ID = "Container5"
            Controls.Add(TempContainer)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the reference form inside a padded outer table. Each field is prefilled from the
    ''' request parameter the confirm button posts; when that parameter is absent or empty, it falls
    ''' back to the stored reference in edit mode. Request values therefore take precedence over
    ''' database values.
    ''' </summary>
    Private Sub GeneraWindowOperazioniReferenze_Tabella(ByRef Window As WebWindow.WebWindow, _
                                                        ByVal Referenza As ReferenzaRiga)


        Try

            GeneraWindowOperazioniReferenze_Tabella_Intestazione(Window)

            Dim TableContainer As New Table
            TableContainer.CssClass = "PadTable"
            TableContainer.Width = Unit.Percentage(100)

            Dim TempRow As TableRow

            Dim TempCell As TableCell

            TempRow = New TableRow

            TempCell = New TableCell
            TempCell.CssClass = "PadCell"

            Dim TableRef As New Table
            TableRef.CssClass = "WhiteTable"
            TableRef.CellSpacing = 0
            TableRef.CellPadding = 3

            TableRef.Width = Unit.Percentage(100)

            Dim RowRef As TableRow
            Dim CellRef As TableCell

            'codice
            RowRef = New TableRow

            CellRef = New TableCell
            CellRef.Width = Unit.Percentage(20)
            CellRef.CssClass = "BlueCell"
            If Language.ContainsKey("codice") Then
                CellRef.Text = Language.Item("codice")
            Else
                CellRef.Text = "codice"
            End If
            CellRef.VerticalAlign = VerticalAlign.Top
            RowRef.Cells.Add(CellRef)

            CellRef = New TableCell
            CellRef.Width = Unit.Percentage(80)

            Dim TempTextBox As New TextBox
            ' The IDs TextCodeRefProd, TextDescRefProd and TextDescrizioneAggiuntiva are read back
            ' by the confirm button's script as ClientID plus an underscore plus the ID, so they
            ' must not be renamed alone.
            TempTextBox.ID = "TextCodeRefProd"
            TempTextBox.Width = Unit.Percentage(90)
            TempTextBox.CssClass = "InputRed"
            ' MaxLength only limits typing in the browser; the actions below pass the request
            ' value on as received.
            TempTextBox.MaxLength = 50

            ' The code field tests for an empty string without trimming. The labels and extra-text
            ' fields below trim first, so for them a value of only spaces, such as "  ", counts as
            ' empty and the stored value is shown instead.
            If Request("coderefprod") Is Nothing = False AndAlso Request("coderefprod") <> "" Then
                TempTextBox.Text = Request("coderefprod")
            ElseIf Referenza.Chiave > 0 Then
                TempTextBox.Text = Referenza.CodiceReferenza
            End If

            CellRef.Controls.Add(TempTextBox)

            RowRef.Cells.Add(CellRef)

            TableRef.Rows.Add(RowRef)

            'descrizione
            RowRef = New TableRow

            CellRef = New TableCell
            CellRef.Width = Unit.Percentage(20)
            CellRef.CssClass = "BlueCell"
            If Language.ContainsKey("descrizione") Then
                CellRef.Text = Language.Item("descrizione")
            Else
                CellRef.Text = "descrizione"
            End If
            CellRef.VerticalAlign = VerticalAlign.Top
            RowRef.Cells.Add(CellRef)

            CellRef = New TableCell
            CellRef.Width = Unit.Percentage(80)

            TempTextBox = New TextBox
            TempTextBox.ID = "TextDescRefProd"
            TempTextBox.Width = Unit.Percentage(90)
            TempTextBox.CssClass = "InputWhite"
            TempTextBox.MaxLength = 255

            If Request("descrefprod") Is Nothing = False AndAlso Request("descrefprod") <> "" Then
                TempTextBox.Text = Request("descrefprod")
            ElseIf Referenza.Chiave > 0 Then
                TempTextBox.Text = Referenza.DescrizioneReferenza
            End If

            CellRef.Controls.Add(TempTextBox)

            RowRef.Cells.Add(CellRef)

            TableRef.Rows.Add(RowRef)


            'etichette
            RowRef = New TableRow

            CellRef = New TableCell
            CellRef.CssClass = "BlueCell"
            If Language.ContainsKey("etichette") Then
                CellRef.Text = Language.Item("etichette")
            Else
                CellRef.Text = "etichette"
            End If
            RowRef.Cells.Add(CellRef)

            CellRef = New TableCell

            ' Multiple selection lets several labels be chosen. The joined selection travels
            ' through the hidden field RicercaEtichette_Hidden, which the confirm button reads.
            Dim TempPopupRicercaEtichette As New PopUpRicerca.PopupRicerca(Login, "RicercaEtichette", "an_formatifoglio", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            TempPopupRicercaEtichette.Width = Unit.Percentage(90)
            TempPopupRicercaEtichette.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            TempPopupRicercaEtichette.WidthWindow = 800

            If (Request("etichette") Is Nothing = False AndAlso Request("etichette").Trim() <> "") Then
                TempPopupRicercaEtichette.Value = Request("etichette")
            ElseIf Referenza.Chiave > 0 Then
                TempPopupRicercaEtichette.Value = Referenza.Etichette
            End If

            CellRef.Controls.Add(TempPopupRicercaEtichette)

            RowRef.Cells.Add(CellRef)

            TableRef.Rows.Add(RowRef)

            'Testo aggiuntivo
            RowRef = New TableRow

            CellRef = New TableCell
            CellRef.CssClass = "BlueCell"
            If Language.ContainsKey("descraggiuntiva") Then
                CellRef.Text = Language.Item("descraggiuntiva")
            Else
                CellRef.Text = "descraggiuntiva"
            End If
            If Language.ContainsKey("descrizioneaggiuntiva") Then
                CellRef.ToolTip = Language.Item("descrizioneaggiuntiva")
            Else
                CellRef.ToolTip = "descrizioneaggiuntiva"
            End If
            RowRef.Cells.Add(CellRef)

            CellRef = New TableCell

            TempTextBox = New TextBox
            TempTextBox.ID = "TextDescrizioneAggiuntiva"
            TempTextBox.Width = Unit.Percentage(90)
            TempTextBox.CssClass = "InputWhite"
            TempTextBox.MaxLength = 255

            If (Request("descrizioneaggiuntiva") Is Nothing = False AndAlso Request("descrizioneaggiuntiva").Trim() <> "") Then
                TempTextBox.Text = Request("descrizioneaggiuntiva")
            ElseIf Referenza.Chiave > 0 Then
                TempTextBox.Text = Referenza.DescrizioneAggiuntiva
            End If

            CellRef.Controls.Add(TempTextBox)

            RowRef.Cells.Add(CellRef)

            TableRef.Rows.Add(RowRef)


            ' Empty row spanning both columns, used only as vertical space before the buttons.
            RowRef = New TableRow

            CellRef = New TableCell
            CellRef.ColumnSpan = 2
            CellRef.Text = "&nbsp;"

            RowRef.Cells.Add(CellRef)

            TableRef.Rows.Add(RowRef)

            Dim Url As String = ""
            RowRef = New TableRow

            CellRef = New TableCell
            CellRef.HorizontalAlign = HorizontalAlign.Left

            ' The delete button appears only for an existing reference, because the delete action
            ' needs a chiavereferenza.
            If Referenza.Chiave > 0 Then

                Url = "app=" & TestoJavaScript(Request("app"))
                Url = Url & "&page=" & TestoJavaScript(Request("page"))
                Url = Url & "&azione=" & TestoJavaScript(Request("azione"))
                Url = Url & "&chiaveriga=" & TestoJavaScript(Request("chiaveriga"))
                GeneraUrl(Url, True, True, True)

                Dim TempButtonEsegui As New HtmlInputButton
                TempButtonEsegui.Attributes.Add("class", "ButtonRed")
                If Language.ContainsKey("elimina") Then
                    TempButtonEsegui.Value = Language.Item("elimina")
                Else
                    TempButtonEsegui.Value = "Elimina"
                End If
                ' EliminaReferenza reads chiavereferenza, so the key is written into the URL here
                ' at render time.
                Url = Url & "&confermato=elimina"
                Url = Url & "&chiavereferenza=" & Referenza.Chiave
                ' Deactivates the window's key lists before posting, then sends the request to the
                ' container named by "container2" so the response replaces the window's content.
                TempButtonEsegui.Attributes.Add("onclick", "DeActivateActionKeyList('windowreferenze');DeActivateFunctionKeyList('toolwindowreferenze');AjaxExecute('" & Url & "','" & TestoJavaScript(Request("container2")) & "','POST','windowreferenze');")
                CellRef.Controls.Add(TempButtonEsegui)

            End If

            RowRef.Cells.Add(CellRef)

            CellRef = New TableCell
            CellRef.HorizontalAlign = HorizontalAlign.Right

            Dim TempButton As New HtmlInputButton
            TempButton.ID = "ButtonConferma"
            TempButton.Attributes.Add("class", "ButtonBlue")
            ' The URL is rebuilt from scratch because the variable still holds the delete
            ' parameters appended above.
            Url = "app=" & TestoJavaScript(Request("app"))
            Url = Url & "&page=" & TestoJavaScript(Request("page"))
            Url = Url & "&azione=" & TestoJavaScript(Request("azione"))
            Url = Url & "&chiaveriga=" & TestoJavaScript(Request("chiaveriga"))
            GeneraUrl(Url, True, True, True)
            ' The fragment closes the JavaScript literal with a quote, concatenates the field
            ' value read at click time, and reopens the literal. encodeURIComponent keeps
            ' characters such as & intact; for example, A&B is sent as A%26B instead of starting a
            ' new parameter.
            Url = Url & "&coderefprod='+ encodeURIComponent($('" & Me.ClientID & "_TextCodeRefProd').value)+'"
            Url = Url & "&descrefprod='+ encodeURIComponent($('" & Me.ClientID & "_TextDescRefProd').value)+'"
            Url = Url & "&etichette='+ encodeURIComponent($('" & Me.ClientID & "_RicercaEtichette_Hidden').value) +'"
            Url = Url & "&descrizioneaggiuntiva='+ encodeURIComponent($('" & Me.ClientID & "_TextDescrizioneAggiuntiva').value) +'"
            ' Edit mode sends confermato=modifica with the reference key; insert mode sends
            ' confermato=inserisci and no key, so InserisciReferenza works from chiavefattura and
            ' chiaveriga instead.
            If Referenza.Chiave > 0 Then
                If Language.ContainsKey("modifica") Then
                    TempButton.Value = Language.Item("modifica")
                Else
                    TempButton.Value = "modifica"
                End If
                Url = Url & "&confermato=modifica"
                Url = Url & "&chiavereferenza=" & Referenza.Chiave
            Else
                If Language.ContainsKey("inserisci") Then
                    TempButton.Value = Language.Item("inserisci")
                Else
                    TempButton.Value = "inserisci"
                End If
                Url = Url & "&confermato=inserisci"
            End If
            TempButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowreferenze');DeActivateFunctionKeyList('toolwindowreferenze');AjaxExecute('" & Url & "','" & TestoJavaScript(Request("container2")) & "','POST','windowreferenze');")
            CellRef.Controls.Add(TempButton)

            RowRef.Cells.Add(CellRef)

            TableRef.Rows.Add(RowRef)

            TempCell.Controls.Add(TableRef)
            TempRow.Cells.Add(TempCell)

            TableContainer.Rows.Add(TempRow)

            Window.Controls.Add(TableContainer)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the window's top band: a 60-pixel cell holding the sales invoice icon div, and a
    ''' title cell whose text comes from the "intestazionereferenze" key, or the key itself when it
    ''' is missing.
    ''' </summary>
    Private Sub GeneraWindowOperazioniReferenze_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try

            Dim TableHeader As New Table
            TableHeader.CssClass = "WhiteTable"
            TableHeader.Width = Unit.Percentage(100)
            TableHeader.CellPadding = 3
            TableHeader.CellSpacing = 0

            Dim TempRow As New TableRow
            Dim TempCell As TableCell

            TempCell = New TableCell
            TempCell.Width = Unit.Pixel(60)

            Dim TempContainer As New HtmlGenericControl("DIV")
            TempContainer.Attributes.Add("Class", "IconDiv FattureVendita")
            TempCell.Controls.Add(TempContainer)

            TempRow.Cells.Add(TempCell)

            TempCell = New TableCell

            TempCell.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionereferenze") Then
                TempCell.Text = Language.Item("intestazionereferenze")
            Else
                TempCell.Text = "intestazionereferenze"
            End If

            TempRow.Cells.Add(TempCell)

            TableHeader.Rows.Add(TempRow)
            Window.Controls.Add(TableHeader)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Escapes a value for use inside a JavaScript string literal, handling quotes, backslashes and
    ''' control characters, so request data cannot break the generated onclick scripts.
    ''' </summary>
    Private Function TestoJavaScript(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore)
    End Function

    ''' <summary>
    ''' Returns an empty string when the reference data is acceptable. Otherwise it returns a
    ''' message key: "at_coderefprod" when the code is missing or only whitespace, or an er_ key
    ''' when the check itself throws. Only the code is required; description, labels and extra text
    ''' may be empty.
    ''' </summary>
    Private Function ControllaDatiReferenza() As String

        Try

            If Request("coderefprod") Is Nothing OrElse Request("coderefprod").Trim() = "" Then
                Return "at_coderefprod"
            End If

            Return ""

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiReferenza"

        End Try

    End Function

    ''' <summary>
    ''' Azione di inserimento della referenza
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InserisciReferenza()

        ' The connection is created outside the Try so the Finally block can still close it when
        ' Open or any later step fails.
        Dim ConnessioneAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try

            ConnessioneAzienda.ConnectionString = Login.DBAziendaString

            ConnessioneAzienda.Open()
            Transazione = ConnessioneAzienda.BeginTransaction()

            ' The raw request strings are passed straight through. A False result is turned into
            ' an exception so that failure takes the same rollback-and-report path as a thrown
            ' error.
            If FunzioniFattureVendita.InserisciReferenzaRiga(ConnessioneAzienda, Transazione, Request("chiavefattura"), Request("chiaveriga"), Request("coderefprod"), Request("descrefprod"), Request("etichette"), Request("descrizioneaggiuntiva")) = False Then
                Throw New Exception("er_InserisciReferenzaRiga")
            End If

            ' The commit happens before the connection is closed and before the invoice card is
            ' shown, so the card can display the newly saved reference.
            Transazione.Commit()
            ConnessioneAzienda.Close()

            VaiSchedaFattura("ok_inseriscireferenza")


        Catch ex As Exception

            ' Transazione stays Nothing when Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If Transazione Is Nothing = False Then
                Transazione.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_inseriscireferenza")

        Finally

            ' Closes the connection on every path that left it open, including failures before the
            ' explicit Close calls.
            If Not ConnessioneAzienda.State = ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Azione di modifica della referenza
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ModificaReferenza()

        Dim ConnessioneAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try

            ConnessioneAzienda.ConnectionString = Login.DBAziendaString

            ConnessioneAzienda.Open()
            Transazione = ConnessioneAzienda.BeginTransaction()

            ' The update is identified only by chiavereferenza. The key is also put into the
            ' exception text so the log shows which reference failed.
            If FunzioniFattureVendita.ModificaReferenzaRiga(ConnessioneAzienda, Transazione, Request("chiavereferenza"), Request("coderefprod"), Request("descrefprod"), Request("etichette"), Request("descrizioneaggiuntiva")) = False Then
                Throw New Exception("er_ModificaReferenzaRiga_" & Request("chiavereferenza"))
            End If

            Transazione.Commit()
            ConnessioneAzienda.Close()

            VaiSchedaFattura("ok_modificareferenza")


        Catch ex As Exception

            If Transazione Is Nothing = False Then
                Transazione.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_modificareferenza")

        Finally

            If Not ConnessioneAzienda.State = ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Azione di eliminazione della referenza
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EliminaReferenza()

        Dim ConnessioneAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try

            ConnessioneAzienda.ConnectionString = Login.DBAziendaString

            ConnessioneAzienda.Open()
            Transazione = ConnessioneAzienda.BeginTransaction()

            ' Deletion needs only chiavereferenza. The same commit, rollback and close pattern as
            ' insert and update applies, and ok_eliminareferenza or er_eliminareferenza is
            ' reported.
            If FunzioniFattureVendita.EliminaReferenzaRiga(ConnessioneAzienda, Transazione, Request("chiavereferenza")) = False Then
                Throw New Exception("er_EliminaReferenzaRiga_" & Request("chiavereferenza"))
            End If

            Transazione.Commit()
            ConnessioneAzienda.Close()

            VaiSchedaFattura("ok_eliminareferenza")

        Catch ex As Exception

            If Transazione Is Nothing = False Then
                Transazione.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_eliminareferenza")

        Finally

            If Not ConnessioneAzienda.State = ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Checks weight before parcels and returns at the first problem, so if both are empty only
    ''' "at_vuotopeso" is returned. Only emptiness is checked; a non-numeric value passes and
    ''' returns "".
    ''' </summary>
    Private Function ControllaDatiModificaPesiColli() As String

        Try

            'controllo se i valori del peso sono vuoti
            If Request("peso") Is Nothing OrElse Trim(Request("peso")) = "" Then
                Return "at_vuotopeso"
            End If

            'controllo se i valori dei colli sono vuoti
            If Request("colli") Is Nothing OrElse Trim(Request("colli")) = "" Then
                Return "at_vuotocolli"
            End If

            Return ""

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaPesiColli"

        End Try

    End Function

    ''' <summary>
    ''' Mostra la finestra di modifica di pesi e colli
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowModificaPesiColli()

        Try

            ' The id "windowmodificapesicolli" must match the names used in OnCloseWindow and in
            ' the two keyboard managers below.
            Dim TempWindow As New WebWindow.WebWindow(Login, "windowmodificapesicolli", True, Request("container2"))
            TempWindow.Width = 520
            TempWindow.Height = 220

            If Language.ContainsKey("modificapesicolli") Then
                TempWindow.Title = Language.Item("modificapesicolli")
            Else
                TempWindow.Title = "modificapesicolli"
            End If

            GeneraWindowModificaPesiColli_Tabella(TempWindow)

            TempWindow.OnCloseWindow = "DeActivateActionKeyList('windowmodificapesicolli');DeActivateFunctionKeyList('toolwindowmodificapesicolli');"

            Controls.Add(TempWindow)

            Dim TempKeyboardList As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction = Nothing
            ' Relies on a confirm button with ID "ButtonConferma" existing in this window as well,
            ' so that Enter submits the weights and parcels form.
            TempKeyboardList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim TempKeyboardAction As New ControlliGrafici.KeyboardManager(Login, TempKeyboardList, "windowmodificapesicolli")
            Me.Controls.Add(TempKeyboardAction)

            Dim TempKeyboardActionTool As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowmodificapesicolli")
            Me.Controls.Add(TempKeyboardActionTool)

            Dim TempContainer As HtmlGenericControl

            ' Same Container4 and Container5 divs as in the references window, added for any
            ' search popups the weights and parcels table creates with these ids.
            TempContainer = New HtmlGenericControl("DIV")
            TempContainer.ID = "Container4"
            Controls.Add(TempContainer)

            TempContainer = New HtmlGenericControl("DIV")
            TempContainer.ID = "Container5"
            Controls.Add(TempContainer)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region

End Class
