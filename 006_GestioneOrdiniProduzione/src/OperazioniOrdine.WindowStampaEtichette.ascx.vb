' Builds the pop-up window for choosing production orders whose labels are to be printed: a filter
' header, a scrolling list with a fixed column header, keyboard handling and two empty container
' divs. GeneraWindowStampaEtichette drives the sequence, and the filter and header builders add to
' or return tables for the same control tree. Filter values arrive in the request; every filter
' change re-posts them through AjaxExecute into the container named by the container2 request
' value. The date, lot and line pickers open in the Container4 and Container5 divs that the main
' method adds to the control tree.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Opens the company database connection once and passes it to the list body builder, so every
    ''' row is read over the same open connection. Any exception is logged and not rethrown, so the
    ''' caller gets a partly built control tree instead of an error. The Finally block closes the
    ''' connection on every path; a second Close on an already closed connection has no effect.
    ''' </summary>
    Private Sub GeneraWindowStampaEtichette()
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' The id windowlistastamp must match the id that the client handlers below pass to
            ' AjaxExecute and DeActivateActionKeyList, and the toolwindow prefix used for the
            ' function key list.
            Dim Window As New WebWindow.WebWindow(Login, "windowlistastamp", True, Request("container2"))
            Window.Width = 800
            Window.Height = 550
            If Language.ContainsKey("etichette") Then
                Window.Title = Language("etichette")
            Else
                Window.Title = "etichette"
            End If

            ' Controls render in the order they are added, so the filter header goes in before the
            ' list table and the window.
            GeneraWindowStampaEtichette_Intestazione()

            Dim TableDatiListaConsegne As New ControlliGrafici.ScrollTable(Login, Me.ClientID, Window.ID, 360, True, Window.Width, True, True)
            Me.Controls.Add(TableDatiListaConsegne)
            'leggo l'header della tabella
            TableDatiListaConsegne.Header = GeneraWindowStampaEtichette_HeaderRow()
            'Leggo i dati
            TableDatiListaConsegne.Body = GeneraWindowStampaEtichette_Dati(Connessione)

            ' Closing the window turns off the same action and function key lists that each filter
            ' handler turns off before it reloads.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');  "
            Me.Controls.Add(Window)

            Dim Toolbar As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the search button's client id, built from the ID ButtonCerca
            ' inside this control's naming container, so Enter runs the same reload as clicking
            ' the button.
            Toolbar.EnterKey = Me.ClientID & "_ButtonCerca"

            Dim KeyboardManager1 As New ControlliGrafici.KeyboardManager(Login, Toolbar, "etich")
            Me.Controls.Add(KeyboardManager1)

            ' These two divs get the ids Container4 and Container5, which the client ids of the
            ' form ClientID_Container4 and ClientID_Container5 given to the pickers point to.
            Dim HtmlDivPopUP As HtmlControls.HtmlGenericControl
            HtmlDivPopUP = New HtmlControls.HtmlGenericControl("DIV")
            HtmlDivPopUP.ID = "Container4"
            Me.Controls.Add(HtmlDivPopUP)

            HtmlDivPopUP = New HtmlControls.HtmlGenericControl("DIV")
            HtmlDivPopUP.ID = "Container5"
            Me.Controls.Add(HtmlDivPopUP)

            ' Focus starts on the order number box, whose client id comes from the ID
            ' TextFindNumeroOrdine given in the filter builder.
            Window.AttivaFocus = Me.ClientID & "_TextFindNumeroOrdine"

            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            Connessione.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Lays out a single full-width row: a 10% cell with the barcode icon and a 90% cell that holds
    ''' the filter table, then adds the row to this control's children.
    ''' </summary>
    Private Sub GeneraWindowStampaEtichette_Intestazione()
        Try
            Dim HtmlIconDiv As HtmlControls.HtmlGenericControl
            Dim Lotto As String = ""


            Dim Table1 As New Table
            Table1.CssClass = "WhiteTable"
            Table1.Width = Unit.Percentage(100)
            Table1.CellPadding = 5
            Table1.CellSpacing = 0

            Dim Row As New TableRow
            Dim Cell As New TableCell

            Cell.Width = Unit.Percentage(10)
            HtmlIconDiv = New HtmlControls.HtmlGenericControl("DIV")
            HtmlIconDiv.Attributes.Add("Class", "IconDiv Barcode")
            Cell.Controls.Add(HtmlIconDiv)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(90)
            Cell.Controls.Add(GeneraWindowStampaEtichette_Intestazione_Filtri())
            Row.Cells.Add(Cell)

            Table1.Rows.Add(Row)

            Me.Controls.Add(Table1)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the filter table and rebuilds each field from the request values, so the filters
    ''' persist across reloads. If anything throws, such as a non-numeric week or a stampatoetich
    ''' value that matches no list item, the error is logged and Nothing is returned.
    ''' </summary>
    Private Function GeneraWindowStampaEtichette_Intestazione_Filtri() As Table
        Try
            Dim MyPopup As PopUpRicerca.PopupRicerca
            Dim Settimana As String = ""
            Dim Giorno As Date = Nothing

            ' A week takes priority over a day. Giorno becomes the first day of that week in the
            ' current year, so both filters show a matching value.
            If (If(Request("cercasettimana"), "").Trim() <> "") Then
                Settimana = Integer.Parse(If(Request("cercasettimana"), ""))
                Giorno = Utility.GetFirstDayOfWeek(Date.Now.Year, Settimana)
            ElseIf Utility.IsDate(If(Request("cercagiorno"), "")) Then 'cerca per giorno
                ' cercagiorno is expected in the compact form yyyyMMdd. It is parsed as an integer
                ' to get the week number, and then as an exact date to fill the day picker.
                Settimana = Utility.WeekOfYear(Integer.Parse(Request("cercagiorno")))
                Giorno = Date.ParseExact(Integer.Parse(Request("cercagiorno")), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            End If

            Dim ParametriRitorno As String
            ' The static values go inside a single-quoted JavaScript string, so they are
            ' JavaScript-string encoded and not URL encoded.
            ParametriRitorno = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            ParametriRitorno &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            ParametriRitorno &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            Dim Container2Js As String = HttpUtility.JavaScriptStringEncode(Request("container2"))
            ' From here on, each fragment closes the JavaScript string, adds a live expression and
            ' reopens it. Embedded as
            ' AjaxExecute('app=..&cercalineaprod='+encodeURIComponent($('X_RicercaLineaProd_Hidden').value)+'...'),
            ' the value is read from the page when the event fires, not when the page is rendered.
            ParametriRitorno &= "&cercalineaprod='+encodeURIComponent($('" & Me.ClientID & "_RicercaLineaProd_Hidden').value)+'"
            ParametriRitorno &= "&cercasettimana='+encodeURIComponent($('" & Me.ClientID & "_TextCercaSettimana').value)+'"
            ' The date picker supplies its own client-side expression for the chosen day, which is
            ' added without encodeURIComponent. The picker id keeps the spelling SelDataCercaGirno
            ' everywhere.
            ParametriRitorno &= "&cercagiorno='+ " & SelezionaData.SelezionaData.GetValueRequest(Me.ClientID, "SelDataCercaGirno") & " +'"
            ParametriRitorno &= "&stampatoetich='+ encodeURIComponent($('" & Me.ClientID & "_DropTipoRicerca').value) +'"
            ParametriRitorno &= "&findnumeroordine='+encodeURIComponent($('" & Me.ClientID & "_TextFindNumeroOrdine').value)+'"
            ParametriRitorno &= "&findprodotto='+encodeURIComponent($('" & Me.ClientID & "_TextFindProdotto').value)+'"
            ParametriRitorno &= "&findlotto='+encodeURIComponent($('" & Me.ClientID & "_FindLotto_Hidden').value)+'"
            GeneraUrl(ParametriRitorno, True, True, False)

            Dim Table1 As New Table
            Table1.CssClass = "WhiteTable"
            Table1.CellPadding = 0
            Table1.CellSpacing = 0

            Dim Row As TableRow
            Row = New TableRow
            Dim Cell As TableCell

            Cell = New TableCell
            Cell.ColumnSpan = 2
            Dim Lbl As New Label
            Lbl.CssClass = "BlueCell"
            If Language.ContainsKey("tiporicercaetich") Then
                Lbl.Text = Language("tiporicercaetich") & "  "
            Else
                Lbl.Text = "tiporicercaetich  "
            End If
            Cell.Controls.Add(Lbl)

            Dim MyDropList_TipoRic As New DropDownList
            MyDropList_TipoRic.ID = "DropTipoRicerca"
            MyDropList_TipoRic.CssClass = "InputWhite"
            MyDropList_TipoRic.Width = Unit.Percentage(65)
            Dim Item As ListItem = New ListItem

            ' The codes are -1 for all, 0 for not printed and 1 for printed. They go back to the
            ' server as stampatoetich.
            Item.Value = -1
            If Language.ContainsKey("all") Then
                Item.Text = Language("all")
            Else
                Item.Text = "all"
            End If
            MyDropList_TipoRic.Items.Add(Item)

            Item = New ListItem
            Item.Value = 0
            If Language.ContainsKey("notprint") Then
                Item.Text = Language("notprint")
            Else
                Item.Text = "notprint"
            End If
            MyDropList_TipoRic.Items.Add(Item)

            Item = New ListItem
            Item.Value = 1
            If Language.ContainsKey("print") Then
                Item.Text = Language("print")
            Else
                Item.Text = "print"
            End If
            MyDropList_TipoRic.Items.Add(Item)

            ' With no stampatoetich in the request, the list defaults to not printed (0).
            ' Assigning a value missing from the three items makes SelectedValue throw, which ends
            ' up in this function's Catch.
            If If(Request("stampatoetich"), "").Trim <> "" Then
                MyDropList_TipoRic.SelectedValue = If(Request("stampatoetich"), "").Trim
            Else
                MyDropList_TipoRic.SelectedValue = 0
            End If

            ' Every filter control shares this handler: it turns off the key lists, then posts the
            ' rebuilt query into the container2 target, so the whole window is regenerated with
            ' the new filter values.
            MyDropList_TipoRic.Attributes.Add("onchange", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & ParametriRitorno & "','" & Container2Js & "','POST','windowlistastamp');")
            Cell.Controls.Add(MyDropList_TipoRic)

            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Percentage(15)
            If Language.ContainsKey("lineaprod") Then
                Cell.Text = Language("lineaprod")
            Else
                Cell.Text = "lineaprod"
            End If

            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(33)
            'serve per filtrare solo le linee autorizzate per l utente
            MyPopup = New PopUpRicerca.PopupRicerca(Login, "RicercaLineaProd", "an_prz_linee", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            MyPopup.Width = Unit.Percentage(90)
            MyPopup.Filter = ""
            ' Either all-lines flag allows every line of type P. Otherwise, the comma-separated
            ' authorized codes, from either key or both joined, become an IN list. For example,
            ' L1,L2 plus L3 gives CODICE IN('L1','L2','L3'), with no TIPOLINEA condition.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) = True Then
                MyPopup.Filter &= "TIPOLINEA='P' "
            ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZATUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATEVISUALIZZATUTTE")) = True Then
                MyPopup.Filter &= "TIPOLINEA='P' "
            ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Or ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") Then
                Dim lineautorizzate As String = ""
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso ListaFunzioni("LINEEAUTORIZZATE") <> "" Then
                    lineautorizzate &= ListaFunzioni("LINEEAUTORIZZATE")
                    If ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                        lineautorizzate &= "," & ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                    End If
                ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                    lineautorizzate &= ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                End If
                MyPopup.Filter = "CODICE IN('" & lineautorizzate.Replace(",", "','") & "')"
            Else

                ' With none of the permission keys present, only lines with an empty code and type
                ' P can match.
                MyPopup.Filter = "CODICE='' AND TIPOLINEA='P' "
            End If
            ' An explicit cercalineaprod from a reload wins. lineadef is used only as the initial
            ' value when no line filter has been posted yet.
            If If(Request("cercalineaprod"), "").Trim() = "" Then
                If If(Request("lineadef"), "").Trim() <> "" Then
                    MyPopup.Value = If(Request("lineadef"), "").Trim
                End If
            Else
                MyPopup.Value = Request("cercalineaprod")
            End If
            MyPopup.OnChangeValue = "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & ParametriRitorno & "','" & Container2Js & "','POST','windowlistastamp');"

            Cell.Controls.Add(MyPopup)
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(2)
            Cell.Text = " "
            Row.Cells.Add(Cell)
            Table1.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 2
            Lbl = New Label
            Lbl.CssClass = "BlueCell"
            If Language.ContainsKey("settimana") Then
                Lbl.Text = Language("settimana") & "  "
            Else
                Lbl.Text = "settimana  "
            End If
            Cell.Controls.Add(Lbl)
            Dim TextBoxRicerca As New TextBox
            TextBoxRicerca.ID = "TextCercaSettimana"
            TextBoxRicerca.Width = Unit.Percentage(35)
            TextBoxRicerca.CssClass = "InputWhite"
            ' Typing a week clears the day picker, and changing the picker's year clears the week
            ' box, so normally only one of the two reaches the server. If both arrive, the week is
            ' used.
            TextBoxRicerca.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'week');")
            TextBoxRicerca.Attributes.Add("onchange", "PulisciSelData('" & Me.ClientID & "', 'SelDataCercaGirno');")
            TextBoxRicerca.Text = Settimana
            Cell.Controls.Add(TextBoxRicerca)
            Row.Cells.Add(Cell)

            ' The day label and picker go into the same two-column cell as the week box, not into
            ' a cell of their own.
            Lbl = New Label
            Lbl.CssClass = "BlueCell"
            If Language.ContainsKey("giorno") Then
                Lbl.Text = Language("giorno")
            Else
                Lbl.Text = "giorno"
            End If
            Cell.Controls.Add(Lbl)

            Dim FindGiorno = New SelezionaData.SelezionaData(Login, "SelDataCercaGirno", Me.ClientID & "_Container5", False)
            FindGiorno.OnChangeYear = "$('" & Me.ClientID & "_TextCercaSettimana').value='';"
            FindGiorno.CssClass = "SelezionaDataInLine TextBottomAlign"
            FindGiorno.Width = Unit.Percentage(30)
            ' Giorno keeps its default when neither a week nor a day came in the request.
            If Utility.IsDate(Giorno) Then
                FindGiorno.Parse(Giorno)
            End If
            Cell.Controls.Add(FindGiorno)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Percentage(15)
            If Language.ContainsKey("ordine") Then
                Cell.Text = Language("ordine")
            Else
                Cell.Text = "ordine"
            End If
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(33)
            TextBoxRicerca = New TextBox
            TextBoxRicerca.ID = "TextFindNumeroOrdine"
            TextBoxRicerca.CssClass = "InputWhite"
            TextBoxRicerca.Width = Unit.Percentage(90)
            If If(Request("findnumeroordine"), "").Trim <> "" Then
                TextBoxRicerca.Text = Request("findnumeroordine")
            End If
            Cell.Controls.Add(TextBoxRicerca)
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(2)
            Cell.Text = " "
            Row.Cells.Add(Cell)
            Table1.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.Width = Unit.Percentage(9)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("lotto") Then
                Cell.Text = Language("lotto") & "  "
            Else
                Cell.Text = "lotto  "
            End If
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(35)
            Cell.CssClass = "BlueCell"

            ' Lots are looked up in dt_lotti_head by CHIAVE, filtered to lot type P, and shown as
            ' code plus description. The chosen key is posted as findlotto through
            ' FindLotto_Hidden.
            MyPopup = New PopUpRicerca.PopupRicerca(Login, "FindLotto", "dt_lotti_head", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            MyPopup.Width = Unit.Percentage(98)
            MyPopup.CodeField = "CHIAVE"
            MyPopup.DescriptionField = "DESCRIZIONE"
            MyPopup.Filter = "TIPOLOTTO='P'"

            If If(Request("findlotto"), "").Trim <> "" Then
                MyPopup.Value = Request("findlotto")
            End If
            MyPopup.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            Cell.Controls.Add(MyPopup)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Percentage(15)
            If Language.ContainsKey("prodotto") Then
                Cell.Text = Language("prodotto")
            Else
                Cell.Text = "prodotto"
            End If
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(33)
            TextBoxRicerca = New TextBox
            TextBoxRicerca.ID = "TextFindProdotto"
            TextBoxRicerca.CssClass = "InputWhite"
            TextBoxRicerca.Width = Unit.Percentage(90)
            If If(Request("findprodotto"), "").Trim <> "" Then
                TextBoxRicerca.Text = Request("findprodotto")
            End If
            Cell.Controls.Add(TextBoxRicerca)
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(2)
            Dim HtmlCerca As New HtmlControls.HtmlInputButton
            ' This ID is the target of the Enter key mapping set up in
            ' GeneraWindowStampaEtichette.
            HtmlCerca.ID = "ButtonCerca"
            HtmlCerca.Attributes.Add("class", "ButtonSearch")
            HtmlCerca.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & ParametriRitorno & "','" & Container2Js & "','POST','windowlistastamp');")
            Cell.Controls.Add(HtmlCerca)
            Row.Cells.Add(Cell)
            Table1.Rows.Add(Row)

            Return Table1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the fixed header for the scrolling list. The column widths 15, 20, 46, 15 and 4 add
    ''' up to 100%, and the body rows need to follow them to stay aligned.
    ''' </summary>
    Private Function GeneraWindowStampaEtichette_HeaderRow() As Table
        Try
            Dim Tabella As New Table
            Dim Row As TableRow
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Row = New TableRow
            Row.CssClass = "HeaderRow"
            Dim Cell As TableHeaderCell = Nothing

            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(15)
            If Language.ContainsKey("ordine") Then
                Cell.Text = Language("ordine")
            Else
                Cell.Text = "ordine"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(20)
            ' When modalitastampaetich is versamenti, the date column is labelled as the deposit
            ' date; any other value, or none, shows the order date.
            If If(Request("modalitastampaetich"), "").Trim() = "versamenti" Then
                If Language.ContainsKey("datavers") Then
                    Cell.Text = Language("datavers")
                Else
                    Cell.Text = "datavers"
                End If
            Else
                If Language.ContainsKey("dataordine") Then
                    Cell.Text = Language("dataordine")
                Else
                    Cell.Text = "dataordine"
                End If
            End If
            Row.Cells.Add(Cell)

            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(46)
            If Language.ContainsKey("prodotto") Then
                Cell.Text = Language("prodotto")
            Else
                Cell.Text = "prodotto"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(15)
            If Language.ContainsKey("quantita") Then
                Cell.Text = Language("quantita")
            Else
                Cell.Text = "quantita"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableHeaderCell
            ' This narrow blank column sits above the last column of the body rows.
            Cell.Width = Unit.Percentage(4)
            Cell.Text = " "
            Row.Cells.Add(Cell)

            Tabella.Rows.Add(Row)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
