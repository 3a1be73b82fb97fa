' Confirms pre-invoices and builds the popup windows used by the sales-invoice operations user
' control. ConfermaPreFatture reads filter values from the request, fetches the matching
' pre-invoices and confirms each one in its own transaction, optionally archiving a PDF. It then
' navigates to the invoice card or the search page with an "ok_" or "er_" outcome code. The window
' builders each create a WebWindow whose id is shared with its KeyboardManager instances and its
' OnCloseWindow script, fill it with a header table and a body table, and add it to Me.Controls.
' They read Login, Language and Request, and log any exception through Utility.LogRecord instead
' of rethrowing it.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports ControlliGrafici
Imports TelnoVan
Imports PWKernel
Imports Siberix.ReportWriter
Imports System.Drawing.Printing
Partial Public Class OperazioniFatture
	Inherits System.Web.UI.UserControl

#Region "Funzioni Associate all'elemento HTML"
	Private Sub ConfermaPreFatture()
		Dim Connessione As New OdbcConnection
		Dim Transazione As OdbcTransaction = Nothing
		Try
			Connessione.ConnectionString = Login.DBAziendaString
			Connessione.Open()
			' Zero and the empty string remain when a parameter is absent or invalid, and are
			' passed unchanged to RecuperaListaPreFatture.
			Dim DataFatturaDa As Integer = 0
			Dim DataFatturaA As Integer = 0
			Dim NumeroDa As String = ""
			Dim NumeroA As String = ""
			Dim DataNuovaFattura As Integer = 0
			' The date range takes precedence. If at least one date is valid, numeroda and numeroa
			' are never read, so a valid datafatturada together with numeroda=5 filters by date
			' alone.
			If Utility.IsDate((Request("datafatturada") & "").Trim) OrElse Utility.IsDate((Request("datafatturaa") & "").Trim) Then
				If Utility.IsDate((Request("datafatturada") & "").Trim) Then
					' Implicit conversion of the request string to Integer expects the digit form
					' yyyyMMdd, which is the form the accounting-file button composes.
					DataFatturaDa = Request("datafatturada")
				End If
				If Utility.IsDate((Request("datafatturaa") & "").Trim) Then
					DataFatturaA = Request("datafatturaa")
				End If
			Else
				If (Request("numeroda") & "").Trim <> "" Then
					NumeroDa = Request("numeroda")
				End If
				If (Request("numeroa") & "").Trim <> "" Then
					NumeroA = Request("numeroa")
				End If
			End If
			Dim Agente As String = (Request("agente") & "").Trim
			Dim ListaChiaviFatture As String = (Request("listachiavifatt") & "").Trim
            ' Boolean.Parse accepts only "true" or "false", in any case. Any other non-empty text
            ' throws before any pre-invoice is fetched, so the request ends on the error path.
            Dim IfStampaFatture As Boolean = False
            If (Request("ifstampafatture") & "").Trim <> "" Then
                IfStampaFatture = Boolean.Parse((Request("ifstampafatture") & "").Trim)
            End If
			If Utility.IsDate((Request("datanuovafattura") & "").Trim) Then
				DataNuovaFattura = Request("datanuovafattura")
			End If

			Dim ListaPreFatture As ArrayList = FunzioniFattureVendita.RecuperaListaPreFatture(Connessione, ListaChiaviFatture, DataFatturaDa, DataFatturaA, NumeroDa, NumeroA, Agente)
			' Nothing signals a failed retrieval, and the exception text carries every filter
			' value so that the log shows what was asked for.
			If ListaPreFatture Is Nothing Then
				Throw New Exception("ER_RecuperaListaPreFatture_" & ListaChiaviFatture & "_" & DataFatturaDa & "_" & DataFatturaA & "_" & NumeroDa & "_" & NumeroA & "_" & Agente)
			End If
			For Each TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita In ListaPreFatture

				' Each pre-invoice gets its own transaction, so a failure on the third leaves the
				' first two committed; the catch block can only roll back the last transaction
				' begun.
				Transazione = Connessione.BeginTransaction
				If Not (FunzioniFattureVendita.ConfermaPreFattura(Connessione, Transazione, TestataFattura, DataNuovaFattura)) Then
					Throw New Exception("Er_ConfermaPreFattura_" & TestataFattura.Chiave)
				End If
				Transazione.Commit()

                ' Archiving runs after the commit, so an exception here stops the loop without
                ' undoing the confirmation just committed.
                If IfStampaFatture Then
                    ArchiviaPdfFattura(TestataFattura.Chiave, True, False, True, ListaParametri)
                End If
			Next

			Connessione.Close()
			' The presence of chiavefattura decides whether the user returns to a single invoice
			' card or to the search page. The same rule is applied on the error path.
			If (Request("chiavefattura") & "").Trim <> "" Then
				VaiSchedaFattura("ok_confermaprefatture")
			Else
				VaiRicercaFattura("ok_confermaprefatture", "")
			End If
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If (Request("chiavefattura") & "").Trim <> "" Then
				VaiSchedaFattura("er_confermaprefatture")
			Else
				VaiRicercaFattura("er_confermaprefatture", "")
			End If
			If Not Transazione Is Nothing Then
				Transazione.Rollback()
			End If
		Finally
			' On the success path the connection is already closed; this closes it when an
			' exception skipped that step.
			If Connessione.State <> ConnectionState.Closed Then
				Connessione.Close()
			End If
		End Try

	End Sub

	''' <summary>
	''' Builds the accounting-file popup that asks for a from/to invoice date range. The id
	''' "windowfilecontaelos" must match the KeyboardManager ids and the OnCloseWindow script, and
	''' the button script built in the table method deactivates the same lists.
	''' </summary>
	Private Sub GeneraWindowEmettiFileContabilitaMellaliaInBlocco()
		Try
			Dim Window As New WebWindow.WebWindow(Login, "windowfilecontaelos", True, Request("container2"))
			' When no translation exists, the key itself is shown as the title; the header method
			' uses the same fallback.
			If Language.ContainsKey("filecontabilita") Then
				Window.Title = Language("filecontabilita")
			Else
				Window.Title = "filecontabilita"
			End If
			Window.Width = 400
			Window.Height = 250
			GeneraWindowEmettiFileContabilitaMellaliaInBlocco_Tabella(Window)
			Window.OnCloseWindow = "DeActivateActionKeyList('windowfilecontaelos');" & _
			"DeActivateFunctionKeyList('toolwindowfilecontaelos');"
			Me.Controls.Add(Window)
			Dim WindowKey As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListAction, "windowfilecontaelos")
			Me.Controls.Add(WindowKey)
			Dim ToolBarKey As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowfilecontaelos")
			Me.Controls.Add(ToolBarKey)
			'Contenitore messaggi di errore
			Dim Container4 As New HtmlGenericControl("DIV")
			' Container5's client id is what the date pickers receive as their message target
			' (Me.ClientID & "_Container5").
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
	''' Composes the window body: the header table first, then one row per date and the confirm
	''' button.
	''' </summary>
	Private Sub GeneraWindowEmettiFileContabilitaMellaliaInBlocco_Tabella(ByRef Window As WebWindow.WebWindow)
		Try
			'Genera tabella introduzione...
			GeneraWindowEmettiFileContabilitaMellaliaInBlocco_Tabella_Intestazione(Window)
			'Genera tabella ricerca...
			Dim Table As New Table
			Table.CssClass = "InTable"
			Table.CellSpacing = 0
			Table.CellPadding = 0
			Table.Width = Unit.Percentage(100)
			Dim TableRow As New TableRow
			Dim TableCell As New TableCell

			TableCell.Width = Unit.Percentage(30)
			TableCell.CssClass = "BlueCell"
			TableCell.Text = Language("fattureda")
			TableRow.Cells.Add(TableCell)
			TableCell = New TableCell
			Dim InputDate As New SelezionaData.SelezionaData(Login, "DataFattureDa", Me.ClientID & "_Container5", False)
			' The start date defaults to the first day of the current month. The month is padded
			' to two digits, so month 3 yields year & "03" & "01".
			InputDate.Parse(Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "01")
			TableCell.Controls.Add(InputDate)
			TableCell.Width = Unit.Percentage(70)
			TableRow.Cells.Add(TableCell)
			Table.Rows.Add(TableRow)

			TableRow = New TableRow
			TableCell = New TableCell
			TableCell.Width = Unit.Percentage(30)
			TableCell.CssClass = "BlueCell"
			TableCell.Text = Language("fatturea")
			TableRow.Cells.Add(TableCell)
			TableCell = New TableCell
			InputDate = New SelezionaData.SelezionaData(Login, "DataFattureA", Me.ClientID & "_Container5", False)
			' The end date defaults to today in yyyyMMdd form.
			InputDate.Parse(Date.Now.ToString("yyyyMMdd"))
			TableCell.Controls.Add(InputDate)
			TableCell.Width = Unit.Percentage(70)
			TableRow.Cells.Add(TableCell)
			Table.Rows.Add(TableRow)

			' TableRow is not replaced here, so the button cell becomes the third cell of the
			' "fatturea" row, and that row is added to the table a second time.
			TableCell = New TableCell
			TableCell.Width = Unit.Percentage(10)
			Dim Button As New HtmlControls.HtmlInputButton
			Button.Value = "Continua"
			Button.Attributes.Add("class", "ButtonBlue")

			Dim OnClick As String = ""
			' The query string ends up inside a single-quoted JavaScript literal, so each request
			' value is escaped with JavaScriptStringEncode.
			OnClick = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
			OnClick &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
			OnClick &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
			OnClick &= "&confermato=true"
			' The "'+ ... +'" fragments close the literal and splice in the browser-side year,
			' month and day fields. These are padded to 4, 2 and 2 digits, so month "3" becomes
			' "03" and the result reads yyyyMMdd.
			OnClick &= "&datafatturada='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Giorno').value, 2) +'"
			OnClick &= "&datafatturaa='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Giorno').value, 2) +'"
			' GeneraUrl is applied to the query before it is wrapped in the AjaxExecute call.
			GeneraUrl(OnClick, False, False, False)
			' On click, the window's key lists are deactivated and the query is posted into
			' container2, with the window id passed as the last argument.
			OnClick = "DeActivateActionKeyList('windowfilecontaelos');DeActivateFunctionKeyList('toolwindowfilecontaelos');" & _
			"AjaxExecute('" & OnClick & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowfilecontaelos')"
			Button.Attributes.Add("onclick", OnClick)
			TableCell.Controls.Add(Button)
			TableRow.Cells.Add(TableCell)
			Table.Rows.Add(TableRow)
			Window.Controls.Add(Table)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub
	''' <summary>
	''' Header with a fixed 60-pixel icon cell and a title cell using the translated
	''' "filecontabilita" text or the key itself.
	''' </summary>
	Private Sub GeneraWindowEmettiFileContabilitaMellaliaInBlocco_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
		Try
			'Genera tabella di intestazione...
			Dim Table As New Table
			Table.CssClass = "WhiteTable"
			Table.Width = Unit.Percentage(100)
			Table.CellPadding = 3
			Table.CellSpacing = 0
			Dim TableRow As New TableRow
			Dim TableCell As New TableCell
			TableCell.Width = Unit.Pixel(60)
			Dim DivIcon As New HtmlGenericControl("DIV")
			DivIcon.Attributes.Add("Class", "IconDiv FattureVendita")
			TableCell.Controls.Add(DivIcon)
			TableRow.Cells.Add(TableCell)

			TableCell = New TableCell
			TableCell.CssClass = "BlueCell"
			If Language.ContainsKey("filecontabilita") Then
				TableCell.Text = Language("filecontabilita")
			Else
				TableCell.Text = "filecontabilita"
			End If

			TableRow.Cells.Add(TableCell)
			Table.Rows.Add(TableRow)
			Window.Controls.Add(Table)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub
	''' <summary>
	''' Shows an error popup whose body is the given message, 600 by 400 pixels. Unlike the other
	''' windows, it registers no keyboard managers and no close script.
	''' </summary>
	Private Sub GeneraWindowErroreFileContabileMellalia(ByVal Errore As String)
		Try
			Dim Window As New WebWindow.WebWindow(Login, "windowerrorefile", True, Request("container2"))
			If Language.ContainsKey("erroregenerazionefilecontabilita") Then
				Window.Title = Language("erroregenerazionefilecontabilita")
			Else
				Window.Title = "erroregenerazionefilecontabilita"
			End If
			Window.Height = 400
			Window.Width = 600
			GeneraWindowErroreFileContabileMellalia_Tabella(Window, Errore)
			Me.Controls.Add(Window)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub
	''' <summary>
	''' The message fills a single RedCell under the header; it is assigned to Text as given.
	''' </summary>
	Private Sub GeneraWindowErroreFileContabileMellalia_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Errore As String)
		Try
			'Genera tabella introduzione...
			GeneraWindowErroreFileContabileMellalia_Tabella_Intestazione(Window)
			Dim Table As New Table
			Table.CssClass = "WhiteTable"
			Table.Width = Unit.Percentage(100)
			Table.CellPadding = 1
			Table.CellSpacing = 0
			Dim TableRow As New TableRow
			Dim TableCell As New TableCell
			TableCell.CssClass = "RedCell"
			TableCell.Text = Errore
			TableRow.Cells.Add(TableCell)
			Table.Rows.Add(TableRow)
			Window.Controls.Add(Table)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub
	Private Sub GeneraWindowErroreFileContabileMellalia_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
		Try
			'Genera tabella di intestazione...
			Dim Table As New Table
			Table.CssClass = "WhiteTable"
			Table.Width = Unit.Percentage(100)
			Table.CellPadding = 3
			Table.CellSpacing = 0
			Dim TableRow As New TableRow
			Dim TableCell As New TableCell
			TableCell.Width = Unit.Pixel(60)
			Dim DivIcon As New HtmlGenericControl("DIV")
			DivIcon.Attributes.Add("Class", "IconDiv FattureVendita")
			TableCell.Controls.Add(DivIcon)
			TableRow.Cells.Add(TableCell)

			TableCell = New TableCell
			TableCell.CssClass = "BlueCell"
			If Language.ContainsKey("erroregenerazionefilecontabilita") Then
				TableCell.Text = Language("erroregenerazionefilecontabilita")
			Else
				TableCell.Text = "erroregenerazionefilecontabilita"
			End If

			TableRow.Cells.Add(TableCell)
			Table.Rows.Add(TableRow)
			Window.Controls.Add(Table)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Builds the popup for adding in-transit invoice lines, with its keyboard managers and message
	''' containers.
	''' </summary>
	Private Sub GeneraWindowNuoveRigheFatturaInTransito()
		Try
			Dim Window As New WebWindow.WebWindow(Login, "windownuoverighefattura", True, Request("container2"))
			If Language.ContainsKey("nuoverighefattura") Then
				Window.Title = Language("nuoverighefattura")
			Else
				Window.Title = "nuoverighefattura"
			End If
			Window.Width = 700
			Window.Height = 400
			GeneraWindowNuoveRigheFatturaInTransito_Tabella(Window)
			Window.OnCloseWindow = "DeActivateActionKeyList('windownuoverighefattura');DeActivateFunctionKeyList('toolwindownuoverighefattura');"
			' Focus goes to the first empty field in the order intestatario, causale, magazzino.
			' When all three are filled, AttivaFocus is left unset.
			If (Request("intestatario") & "").Trim = "" Then
				Window.AttivaFocus = Me.ClientID & "_RicercaIntestatario_Text"
			ElseIf (Request("causale") & "").Trim = "" Then
				Window.AttivaFocus = Me.ClientID & "_RicercaCausale_Text"
			ElseIf (Request("magazzino") & "").Trim = "" Then
				Window.AttivaFocus = Me.ClientID & "_RicercaMagazzino_Text"
			End If
			Me.Controls.Add(Window)
			Dim ListaAction As New KeyboardManager.KeyboardButtonsListAction
			' Enter is bound to the element with id ClientID_ButtonConferma, so that button must
			' exist in the body built for this window.
			With ListaAction
				.EnterKey = Me.ClientID & "_ButtonConferma"

			End With
			Dim WindowKey As New KeyboardManager(Login, ListaAction, "windownuoverighefattura")
			Me.Controls.Add(WindowKey)
			Dim ToolBarKey As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindownuoverighefattura")
			Me.Controls.Add(ToolBarKey)
			'Contenitore messaggi di errore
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
	''' Header whose second cell holds explanatory text rather than a title. It uses CellSpacing 3
	''' where the other headers use 0.
	''' </summary>
	Private Sub GeneraWindowNuoveRigheFatturaInTransito_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
		Try
			'Genera tabella di intestazione...
			Dim Table As New Table
			Table.CssClass = "WhiteTable"
			Table.Width = Unit.Percentage(100)
			Table.CellPadding = 3
			Table.CellSpacing = 3
			Dim TableRow As New TableRow
			Dim TableCell As New TableCell
			TableCell.Width = Unit.Pixel(60)
			Dim DivIcon As New HtmlGenericControl("DIV")
			DivIcon.Attributes.Add("Class", "IconDiv FattureVendita")
			TableCell.Controls.Add(DivIcon)
			TableRow.Cells.Add(TableCell)

			TableCell = New TableCell
			If Language.ContainsKey("spiegazionenuoverighefatturaintransito") Then
				TableCell.Text = Language("spiegazionenuoverighefatturaintransito")
			Else
				TableCell.Text = "spiegazionenuoverighefatturaintransito"
			End If

			TableRow.Cells.Add(TableCell)
			Table.Rows.Add(TableRow)
			Window.Controls.Add(Table)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub
#End Region

End Class
