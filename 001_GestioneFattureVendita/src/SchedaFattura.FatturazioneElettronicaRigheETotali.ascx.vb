' Builds the WebForms tables for an invoice card: a grid of electronic-invoicing status records
' for the invoice whose key is in the request, and the partial-total and grand-total rows of the
' invoice lines. StampaTabellaFatturazioneElettronica_RigheDati loads the status records and calls
' the menu builder once per record, so each row ends with an action button. That builder adds its
' CascadeMenu to this user control's own Controls, not to the row. The total builders read display
' flags from ListaParametri and decimal places from NumeroDecimaliQuantita and
' NumeroDecimaliTotali. Every method catches its exceptions and logs them through
' Utility.LogRecord.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports PWKernel
Imports TelnoVan
Imports TelnoVan.Extensions
Imports ControlliGrafici


Partial Public Class SchedaFattura
	Inherits System.Web.UI.UserControl

	''' <summary>
	''' Returns the status grid, an empty table when there is nothing to show, or Nothing when any
	''' step fails, because the catch logs the error and returns Nothing.
	''' </summary>
	Private Function StampaTabellaFatturazioneElettronica_RigheDati(ByRef DBData As System.Data.Odbc.OdbcConnection) As System.Web.UI.WebControls.Table
		Try
			Dim funzioniLingue As New PWKernel.FunzioniLingue(Me.Login)
			Dim ChiaveFattura As Integer = 0
			Dim lstStatoFattura As New ArrayList

			' A missing, blank or non-integer chiavefattura skips the lookup, so the list stays
			' empty and an empty table is returned rather than Nothing.
			If If(Request("chiavefattura"), "").Trim <> "" AndAlso Integer.TryParse(If(Request("chiavefattura"), "").Trim(), ChiaveFattura) Then
				lstStatoFattura = FunzioniFattureVendita.RecuperaStatoFattElettronicaDaChiaveFattura(DBData, CStr(ChiaveFattura))
				' A Nothing result is turned into an exception so that the caller receives Nothing
				' instead of an empty grid that would look like "no records".
				If lstStatoFattura Is Nothing Then Throw New Exception("er_RecuperaStatoFattElettronicaDaChiaveFattura_" & ChiaveFattura)
			End If

			Dim Table As New Table
			Table.CssClass = "CoolGrid"
			Table.Width = Unit.Percentage(100)
			Table.CellPadding = 3
			Table.CellSpacing = 0

			' --------------------------------------------------------------------------------------
			' Dati
			' --------------------------------------------------------------------------------------
			If (lstStatoFattura IsNot Nothing AndAlso lstStatoFattura.Count > 0) Then
				' Cell widths per row are 2+5+5+21+20+5+20+20 = 98 percent, and the menu cell
				' added at the end brings the row to 100.
				For Each StatoElettronica As PWKernel.FunzioniFattureVendita.StatoFattElettronica In lstStatoFattura
					Dim Row As New TableRow

					Dim Cell As New TableCell
					Cell.Text = "&nbsp;"
					Cell.Width = Unit.Percentage(2)
					Row.Cells.Add(Cell)

					Cell = New TableCell
					Cell.HorizontalAlign = HorizontalAlign.Center
					' Shows only the text between the first underscore and the following dot, e.g.
					' "A_B01.xml" gives "B01" and "A_B_C.xml" gives "B". A name with no underscore
					' shows a blank cell.
					If StatoElettronica.NomeDocumento.IndexOf("_") <> -1 Then
						Cell.Text = StatoElettronica.NomeDocumento.Split("_"c)(1).Split("."c)(0)
					Else
						Cell.Text = "&nbsp;"
					End If
					Cell.Width = Unit.Percentage(5)
					Row.Cells.Add(Cell)

					Cell = New TableCell
					Cell.HorizontalAlign = HorizontalAlign.Center
					If If(StatoElettronica.ErrorCode, "").Trim <> "" Then
						Cell.Text = If(StatoElettronica.ErrorCode, "").Trim()
					Else
						Cell.Text = "&nbsp;"
					End If
					Cell.Width = Unit.Percentage(5)
					Row.Cells.Add(Cell)

					Cell = New TableCell
					Cell.HorizontalAlign = HorizontalAlign.Left
					Cell.CssClass = "textTruncate"
					If If(StatoElettronica.ErrorCode, "").Trim <> "" Then
						Dim Where As New Specialized.StringCollection
						' The language is validated as alphanumeric because it is concatenated
						' into the filter condition of the lookup.
						Where.Add("LINGUA='" & Utility.ValidateString(Login.Lingua, TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "'")
						' Looks up the error description in dt_fattele_err_desc by matching the
						' error code against CODICE and returning VALORE, filtered to the user's
						' language.
						Cell.Text = Utility.GetCodeValue(DBData, "dt_fattele_err_desc", If(StatoElettronica.ErrorCode, "").Trim, "CODICE", "VALORE", False, Where, "", -1)
					Else
						Cell.Text = "&nbsp;"
					End If
					Cell.Width = Unit.Percentage(21)
					Row.Cells.Add(Cell)

					Cell = New TableCell
					Cell.HorizontalAlign = HorizontalAlign.Left
					Cell.CssClass = "textTruncate"
					If If(StatoElettronica.TimeErrore, "").Trim <> "" Then
						' The timestamp must match the pattern exactly, milliseconds and trailing
						' Z included. Any other shape throws, and the whole grid becomes Nothing.
						' The parsed value has unspecified kind, which ToLocalTime treats as UTC
						' before converting it to server local time.
						Cell.Text = Date.ParseExact(StatoElettronica.TimeErrore, "yyyy-MM-dd'T'HH:mm:ss.fff'Z'", New System.Globalization.DateTimeFormatInfo).ToLocalTime().ToString("dd/MM/yyyy HH:mm:ss")
					Else
						Cell.Text = "&nbsp;"
					End If
					Cell.Width = Unit.Percentage(20)
					Row.Cells.Add(Cell)

					Cell = New TableCell
					Cell.HorizontalAlign = HorizontalAlign.Center
					If If(StatoElettronica.StatoNotifica, "").Trim <> "" Then
						Cell.Text = If(StatoElettronica.StatoNotifica, "").Trim
					Else
						Cell.Text = "&nbsp;"
					End If
					Cell.Width = Unit.Percentage(5)
					Row.Cells.Add(Cell)

					Cell = New TableCell
					Cell.HorizontalAlign = HorizontalAlign.Left
					Cell.CssClass = "textTruncate"
					If If(StatoElettronica.StatoNotifica, "").Trim <> "" Then
						' Translates the notification state code through the dt_fattele_state
						' table into the user's language.
						Cell.Text = funzioniLingue.CalcolaDescrizioneInLingua(DBData, "dt_fattele_state", If(StatoElettronica.StatoNotifica, "").Trim, Login.Lingua, False)
					Else
						Cell.Text = "&nbsp;"
					End If
					Cell.Width = Unit.Percentage(20)
					Row.Cells.Add(Cell)

					Cell = New TableCell
					Cell.HorizontalAlign = HorizontalAlign.Left
					Cell.CssClass = "textTruncate"
					If If(StatoElettronica.TimeNotifica, "").Trim <> "" Then
						Cell.Text = Date.ParseExact(StatoElettronica.TimeNotifica, "yyyy-MM-dd'T'HH:mm:ss.fff'Z'", New System.Globalization.DateTimeFormatInfo).ToLocalTime().ToString("dd/MM/yyyy HH:mm:ss")
					Else
						Cell.Text = "&nbsp;"
					End If
					Cell.Width = Unit.Percentage(20)
					Row.Cells.Add(Cell)


					' Appends the last cell to this row. If building the menu fails, the error is
					' logged inside that method and the row is added without the menu cell.
					StampaTabellaFatturazioneElettronica_CascadeMenu(DBData, Row, StatoElettronica.Chiave)

					Table.Rows.Add(Row)
				Next StatoElettronica
			End If

			Return Table
		Catch Err As Exception
			Me.Utility.LogRecord(Err, Me.Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Creates the button cell for one status record and a CascadeMenu linked to that button. The
	''' menu is added to this control, not to the cell. Button and menu IDs include Chiave, so each
	''' record needs a distinct key to get distinct IDs.
	''' </summary>
	Private Sub StampaTabellaFatturazioneElettronica_CascadeMenu(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Row As TableRow, ByVal Chiave As Integer)
		Try
			Dim CellId As New TableCell
			CellId.Width = Unit.Percentage(2)
			Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
			Button.ID = "ButtonMenu_" & Chiave
			Button.Attributes.Add("class", "ButtonDownload")

			Dim TextAzione As String = ""
			If Language.ContainsKey("azione") Then
				TextAzione = Language("azione")
			Else
				TextAzione = "azione"
			End If

			Dim CascadeMenu As New ControlliGrafici.CascadeMenu(Login, "Menu_" & Chiave, Me.ClientID, True, False, TextAzione, 0)

			Dim StrFunzione As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(If(Request("app"), ""))
			StrFunzione &= "&page=" & 3
			StrFunzione &= "&azione=" & "dettaglifattele"
			' This fragment closes the surrounding JavaScript string literal, inserts
			' encodeURIComponent of the validated key, and reopens the literal. It only works
			' because it is later embedded inside the single-quoted first argument of AjaxExecute.
			StrFunzione &= "&chiavestato='+ encodeURIComponent('" & Utility.ValidateString(CStr(Chiave) & "", TelnoVan.TelnoVan.MatchType.AlphaNumericExt) & "')+'"
			Me.GeneraUrl(StrFunzione, True, True, True, True)

			Dim TextDettaglio As String = ""
			If Language.ContainsKey("dettaglifattele") Then
				TextDettaglio = Language("dettaglifattele")
			Else
				TextDettaglio = "dettaglifattele"
			End If
			' The container name comes from the request, so it is JavaScript-encoded before going
			' into the onclick script. The button posts the dettaglifattele action for page 3 into
			' that container.
			CascadeMenu.AddButton("AjaxExecute('" & StrFunzione & "','" & System.Web.HttpUtility.JavaScriptStringEncode(If(Request("container2"), "")) & "','POST');", "ButtonInfo", TextDettaglio, ControlliGrafici.CascadeMenu.Direzione.Destra)

			CascadeMenu.LinkToControl(Button, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)
			CellId.Controls.Add(Button)
			Me.Controls.Add(CascadeMenu)

			' The cell is added only after every step above succeeds, so an exception leaves the
			' row without a menu cell.
			Row.Cells.Add(CellId)
		Catch Err As Exception
			Me.Utility.LogRecord(Err, Me.Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Appends a partial-total row to an existing table. The row is added last, so on failure the
	''' table is unchanged. Boolean.Parse throws on any flag value other than True or False, and
	''' that also drops the row.
	''' </summary>
	Private Sub StampaTabellaRighe_TotaleParziale(ByRef Table As Table, ByVal TotaleParziale As Double, ByVal NumRighe As Integer, ByVal TotQta As Dictionary(Of String, Decimal), ByVal TextTotale As String)
		Try
			Dim VisualizzaTotQta As Boolean = ListaParametri.ContainsKey("VISUALIZZATOTQTA") AndAlso Boolean.Parse(ListaParametri("VISUALIZZATOTQTA"))
			Dim CampoMagazzino As Boolean = ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO"))

			' creo la riga dei totali parziali
			Dim Row As New TableRow
			Row.CssClass = "WhiteRow"

			Dim Cell As TableCell
			Cell = New TableCell
			Cell.CssClass = "BlueCell"
			Cell.ColumnSpan = 2
			Cell.Text = (If(Language.ContainsKey("numrighe"), Language.Item("numrighe"), "numrighe") & " : ") & NumRighe
			Row.Cells.Add(Cell)

			' Column spans keep the row aligned with the lines grid. With quantity totals, 2+2+(1
			' or 2)+1+1+3+1+2 gives 13 or 14. Without them, 2+(8 or 9)+1+2 gives the same 13 or
			' 14, depending on the warehouse column.
			If (VisualizzaTotQta) Then
				Cell = New TableCell
				Cell.Text = ""
				Cell.ColumnSpan = 2
				Row.Cells.Add(Cell)

				Cell = New TableCell
				Cell.CssClass = "BlueCell"
				Cell.HorizontalAlign = HorizontalAlign.Right
				Cell.Width = Unit.Percentage(6)
				Cell.ColumnSpan = If(CampoMagazzino, 2, 1)
				Cell.Text = (If(Language.ContainsKey("totaleqta"), Language.Item("totaleqta"), "totaleqta") & " : ")
				Row.Cells.Add(Cell)

				Cell = New TableCell
				Cell.CssClass = "BlueCell"
				Cell.HorizontalAlign = HorizontalAlign.Center
				Cell.Width = Unit.Percentage(2)
				' With several units of measure, an info icon's tooltip lists one formatted
				' quantity per unit. With exactly one unit, its name is shown. With none, the cell
				' stays empty.
				If (TotQta.Count > 1) Then
					Dim span As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
					span.Attributes.Add("Class", "ButtonInfo")
					span.Attributes.Add("style", "display:inline-block")
					span.Attributes.Add("title", String.Join(Environment.NewLine, TotQta.Select(Function(k) k.Value.ToString("N" & NumeroDecimaliQuantita) & " " & CStr(k.Key))))
					Cell.Controls.Add(span)
				ElseIf (TotQta.Count = 1) Then
					Cell.Text = TotQta.Keys.ElementAtOrDefault(0)
				End If
				Row.Cells.Add(Cell)

				Cell = New TableCell
				Cell.CssClass = "BlueCell"
				Cell.Width = Unit.Percentage(6)
				Cell.HorizontalAlign = HorizontalAlign.Right
				' Adds up the quantities of every unit into a single figure with
				' NumeroDecimaliQuantita decimals. An empty dictionary gives 0.
				Cell.Text = TotQta.Values.Sum().ToString("N" & NumeroDecimaliQuantita)
				Row.Cells.Add(Cell)
			End If


			Cell = New TableCell
			Dim colspan As Integer = If(VisualizzaTotQta, 3, 8 + (If(CampoMagazzino, 1, 0)))
			Cell.HorizontalAlign = HorizontalAlign.Right
			Cell.ColumnSpan = colspan
			Cell.CssClass = "BlueCell"
			Cell.Text = TextTotale & " : "
			Row.Cells.Add(Cell)

			Cell = New TableCell
			Cell.HorizontalAlign = HorizontalAlign.Right
			Cell.CssClass = "BlueCell"
			' The total is shown with NumeroDecimaliTotali decimals and the current culture's
			' separators.
			Cell.Text &= Double.Parse(CStr(TotaleParziale)).ToString("N" & NumeroDecimaliTotali)
			Row.Cells.Add(Cell)


			Cell = New TableCell
			Cell.Text = "&nbsp;"
			Cell.ColumnSpan = 2
			Row.Cells.Add(Cell)

			Table.Rows.Add(Row)
		Catch Err As Exception
			Me.Utility.LogRecord(Err, Me.Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Builds the grand total as a separate FooterTable that sizes cells by percentage width
	''' instead of column spans. It returns Nothing on any error.
	''' </summary>
	Private Function StampaTabellaRighe_Totale(ByVal Totale As Double, ByVal NumRighe As Integer, ByVal TotQta As Dictionary(Of String, Decimal)) As Table
		Try
			' GetFlag falls back to False for a missing flag, unlike Boolean.Parse in the
			' partial-total method.
			Dim VisualizzaTotQta As Boolean = ListaParametri.GetFlag("VISUALIZZATOTQTA", False)

			Dim sumwidth As Integer = 41
			If (ListaParametri.GetFlag("VISUALIZZACAMPOMAGAZZINO", False)) Then
				sumwidth -= 10
			End If

			Dim Table As New Table
			Table.CssClass = "FooterTable"
			Table.Width = Unit.Percentage(100)
			Table.CellPadding = 1
			Table.CellSpacing = 0
			' Creo la riga dei totali parziali
			Dim Row = New TableRow With {
				.CssClass = "WhiteRow"
			}
			Dim Cell = New TableCell With {
				.CssClass = "BlueCell",
				.Width = Unit.Percentage(sumwidth),
				.Text = Language.Translate("numrighe", "") & ": " & NumRighe
			}
			Row.Cells.Add(Cell)
			' The first two cells always total 51 percent: 41+20 without the warehouse column,
			' 31+30 with it.
			sumwidth = 20
			If (ListaParametri.GetFlag("VISUALIZZACAMPOMAGAZZINO", False)) Then
				sumwidth += 10
			End If
			Cell = New TableCell With {
				.Width = Unit.Percentage(sumwidth)
			}
			Row.Cells.Add(Cell)

			If (VisualizzaTotQta) Then
				Cell = New TableCell With {
					.CssClass = "BlueCell",
					.HorizontalAlign = HorizontalAlign.Right,
					.Width = Unit.Percentage(6),
					.Text = Language.Translate("totaleqta", "") & " : "
				}
				Row.Cells.Add(Cell)

				Cell = New TableCell With {
					.CssClass = "BlueCell",
					.Width = Unit.Percentage(2),
					.HorizontalAlign = HorizontalAlign.Center
				}
				' Same unit logic as the partial row, except that a single unit name is placed in
				' a Label control.
				If (TotQta.Count > 1) Then
					Dim span = New HtmlControls.HtmlGenericControl("DIV")
					span.Attributes.Add("Class", "ButtonInfo")
					span.Attributes.Add("style", "display:inline-block;vertical-align: bottom;")
					span.Attributes.Add("title", String.Join(Environment.NewLine, TotQta.Select(Function(k) k.Value.ToString("N" & NumeroDecimaliQuantita) & " " & CStr(k.Key))))
					Cell.Controls.Add(span)
				ElseIf (TotQta.Count = 1) Then
					Cell.Controls.Add(New WebControls.Label With {
							 .Text = TotQta.Keys.ElementAtOrDefault(0)
							})
				End If
				Row.Cells.Add(Cell)

				Cell = New TableCell With {
					.CssClass = "BlueCell",
					.Width = Unit.Percentage(6),
					.HorizontalAlign = HorizontalAlign.Right,
					.Text = TotQta.Values.Sum().ToString("N" & NumeroDecimaliQuantita)
				}
				Row.Cells.Add(Cell)

			End If

			' The filler keeps the middle block at 22 percent. It is 8 when the 6+2+6 quantity
			' cells are present and 22 when they are absent.
			Cell = New TableCell With {
				.CssClass = "BlueCell",
				.Width = Unit.Percentage(If(VisualizzaTotQta, 8, 22))
			}
			Row.Cells.Add(Cell)

			Cell = New TableCell With {
				.CssClass = "BlueCell",
				.Width = Unit.Percentage(6),
				.HorizontalAlign = HorizontalAlign.Right,
				.Text = Language.Translate("totale", "") & ": "
			}
			Row.Cells.Add(Cell)
			' The currency symbol is taken from the invoice header, TestataFatturaVendita.Valuta,
			' and is shown in its own cell before the amount.
			Cell = New TableCell With {
				.CssClass = "BlueCell",
				.Width = Unit.Percentage(2),
				.HorizontalAlign = HorizontalAlign.Right,
				.Text = TestataFatturaVendita.Valuta
			}
			Row.Cells.Add(Cell)
			Cell = New TableCell With {
				.CssClass = "BlueCell",
				.Width = Unit.Percentage(4),
				.HorizontalAlign = HorizontalAlign.Right,
				.Text = Totale.ToString("N" & NumeroDecimaliTotali)
			}
			Row.Cells.Add(Cell)
			Cell = New TableCell With {
				.CssClass = "BlueCell",
				.Width = Unit.Percentage(5)
			}
			Row.Cells.Add(Cell)
			Table.Rows.Add(Row)
			Return Table
		Catch Err As Exception
			Me.Utility.LogRecord(Err, Me.Login.Utente)
			Return Nothing
		End Try
	End Function
End Class
