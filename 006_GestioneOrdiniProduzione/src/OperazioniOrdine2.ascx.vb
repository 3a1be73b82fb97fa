' Builds the production-load window: a toolbar, a filter header and a scrolling table, all added
' in that order to the WebWindow passed in. The main routine opens one ODBC connection, works out
' a week number, a reference day and a list of selected plant codes from the request, then passes
' them to the toolbar, header and body builders. The refresh button, the search button and the
' plant picker all post the same query string, which reads the week box, the day selector and the
' picker's hidden field by client ID at click time. Each routine logs its exceptions through
' Utility.LogRecord and does not rethrow, so a failure leaves the window with whatever was added
' before it.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ControlliGrafici


Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl



#Region "Windows"
    ''' <summary>
    ''' Reads the filters from the request, then adds the toolbar, the filter header and the
    ''' ScrollTable to Window, in that order. One connection is opened here and shared by the order
    ''' lookup and the body builder, so it must stay open until the body is built.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaCaricoProd_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim ConnectionProduzione As New OdbcConnection
        Try
            ConnectionProduzione.ConnectionString = Login.DBAziendaString
            ConnectionProduzione.Open()

            'Recupero le varibile di ricerca
            Dim SettimanaGradfico As Integer = 0
            ' Holds Date's default value only until one of the three branches below sets it.
            Dim GiornoGradfico As Date = CDate(Nothing)

            Dim CercheSettimana As String = (Request("cercasettimana") & "").Trim
            ' An explicit week comes first, then a valid day, then today. The week is always taken
            ' in the current year, even when the day selector shows another year. Non-numeric text
            ' makes Integer.Parse throw; the exception is logged and nothing is added to the
            ' window.
            If CercheSettimana <> "" Then
                SettimanaGradfico = Integer.Parse(Request("cercasettimana") & "")
                GiornoGradfico = Utility.GetFirstDayOfWeek(Now.Year, SettimanaGradfico)

            ElseIf Utility.IsDate(Request("cercagiorno") & "") Then
                ' cercagiorno is a yyyyMMdd digit string, as the client scripts build it. It goes
                ' through Integer.Parse and CStr before ParseExact, so surrounding whitespace is
                ' removed. The four-digit year means no leading zeros are lost.
                SettimanaGradfico = Utility.WeekOfYear(Integer.Parse(Request("cercagiorno")))
                GiornoGradfico = Date.ParseExact(CStr(Integer.Parse(Request("cercagiorno"))), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            Else
                ' With no filters, the view opens on the current date and its week.
                SettimanaGradfico = Utility.WeekOfYear(Now)
                GiornoGradfico = Now

            End If

            'Recupero gli impianti selezionati
            Dim ImpiantiSelezionati As New List(Of String)
            ' The three plant sources are tried in order, and only the first non-empty one is
            ' used. If none is given, the list stays empty.
            Dim CercaImpianto As String = (Request("cercaimpianto") & "").Trim
            Dim CercaLineaProduzione As String = (Request("cercalineaproduzione") & "").Trim
            Dim ChiaveOrdine As String = (Request("chiaveordine") & "").Trim
            If CercaImpianto <> "" Then '200519 cerchi impiant di una linea o seleziono l impianto
                ' The picker's comma-separated codes are used as they are, without trimming each
                ' element.
                ImpiantiSelezionati = Request("cercaimpianto").Split(",").ToList
            ElseIf CercaLineaProduzione <> "" Then '200519 cerchi impiant di una linea o seleziono l impianto
                Dim CountImpianti As Integer = 0
                Dim CodImp As String = ""
                ' The LIKE pattern is wrapped in % below, so any line whose name contains the text
                ' matches.
                Dim CmdRecuperoImp As String = "SELECT CODICE FROM an_prz_impianti WHERE LINEAPRODUZIONE LIKE ?"
                Dim adpRecupImp As OdbcDataAdapter = New OdbcDataAdapter(CmdRecuperoImp, ConnectionProduzione)
                adpRecupImp.SelectCommand.Parameters.AddWithValue("@lineaproduzione", "%" & Request("cercalineaproduzione") & "%")
                Dim dtRecupImp As DataTable = New DataTable
                adpRecupImp.Fill(dtRecupImp)

                Dim drRecupImp As IDataReader = dtRecupImp.CreateDataReader
                While drRecupImp.Read
                    ' A code is counted only when it differs from the previous row's code. Rows A,
                    ' A, B give a count of 2, while A, B, A give 3.
                    If CodImp <> drRecupImp("CODICE") Then '191409
                        CountImpianti = CountImpianti + 1
                    End If
                    CodImp = drRecupImp("CODICE")
                End While
                drRecupImp.Close()

                ' A plant is selected only when exactly one code was counted. With zero or several
                ' codes, the list stays empty.
                If CountImpianti = 1 Then
                    ImpiantiSelezionati = New List(Of String)(New String() {CodImp})
                End If
            ElseIf ChiaveOrdine <> "" Then
                ' CInt throws on a non-numeric key, and the exception is caught and logged below.
                Dim RiagaOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ConnectionProduzione, CInt(Request("chiaveordine")), False, Nothing)
                If RiagaOrdine.Chiave > 0 Then
                    'recupero linea produzione
                    Dim CountImpianti As Integer = 0
                    Dim CodImp As String = ""
                    ' Here the line must match exactly, and every row is counted. Two rows with
                    ' the same code give 2, so no plant is selected.
                    Dim CmdRecuperoImp As String = "SELECT CODICE FROM an_prz_impianti WHERE LINEAPRODUZIONE=?"
                    Dim adpRecupImp As OdbcDataAdapter = New OdbcDataAdapter(CmdRecuperoImp, ConnectionProduzione)
                    adpRecupImp.SelectCommand.Parameters.AddWithValue("@lineaproduzione", RiagaOrdine.LineaProduzione & "")
                    Dim dtRecupImp As DataTable = New DataTable
                    adpRecupImp.Fill(dtRecupImp)

                    Dim drRecupImp As IDataReader = dtRecupImp.CreateDataReader
                    While drRecupImp.Read
                        CodImp = drRecupImp("CODICE")
                        CountImpianti = CountImpianti + 1
                    End While
                    drRecupImp.Close()

                    If CountImpianti = 1 Then
                        ImpiantiSelezionati = New List(Of String)(New String() {CodImp})
                    End If
                Else
                    ' The order is unknown, so the exception skips every builder below, and the
                    ' window receives no controls.
                    Throw New Exception("er_RecuperaRigaOrdineProduzione")
                End If
            End If

            GeneraWindowVisualizzaCaricoProd_Tabella_ToolBar(Window)

            GeneraWindowVisualizzaCaricoProd_Tabella_Intestazione(Window, SettimanaGradfico, GiornoGradfico, ImpiantiSelezionati)

            ' The body is filled from the same day and plant list that the header shows, using the
            ' connection that is still open.
            Dim ST_Avanzamenti As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollcaricoprod", 380, True, 1200, True, True)
            ST_Avanzamenti.Header = GeneraWindowVisualizzaCaricoProd_Tabella_Header()
            ST_Avanzamenti.Body = GeneraWindowVisualizzaCaricoProd_Tabella_Body(ConnectionProduzione, GiornoGradfico, ImpiantiSelezionati)
            Window.Controls.Add(ST_Avanzamenti)

            ' Closed on success. The Finally block covers the exception path.
            ConnectionProduzione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If ConnectionProduzione.State <> ConnectionState.Closed Then ConnectionProduzione.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds three buttons: refresh, PDF and XLS. All three post the same filter values and differ
    ''' only in the action and the target container. Request values are JavaScript-encoded because
    ''' the whole Url is placed inside a single-quoted JavaScript string.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaCaricoProd_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolwindowvisualizzacaricoprod", False, Nothing)

            Dim TestoTooLTip As String = ""

            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' The '+...+' fragments close the JavaScript string, join the live value of the
            ' picker's hidden field, and reopen the string. This way the filters are read when the
            ' button is clicked, not when the page is rendered.
            Url &= "&cercaimpianto='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaImpianto_Hidden').value)+'"
            Url &= "&cercasettimana='+encodeURIComponent($('" & Me.ClientID & "_TextCercaSettimana').value)+'"
            ' PadLeftNumber pads the year to 4 digits and the month and day to 2, giving the
            ' yyyyMMdd digits that the main routine's day branch parses.
            Url &= "&cercagiorno='+ PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Giorno').value, 2) +'"
            GeneraUrl(Url, True, True, False)
            ' When a translation key is missing, the key itself is shown as the tooltip. The same
            ' fallback is used for every label below.
            If Language.ContainsKey("ricaricaprog") Then
                TestoTooLTip = Language.Item("ricaricaprog")
            Else
                TestoTooLTip = "ricaricaprog"
            End If
            ' Deactivates the key lists of the window and of this toolbar, then re-posts the
            ' current action into container2. This is the same call made by the search button and
            ' by the plant picker.
            ToolBar.AddButton("DeActivateActionKeyList('windowvisualizzacaricoprod');DeActivateFunctionKeyList('toolwindowvisualizzacaricoprod');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowvisualizzacaricoprod');", _
                              "ButtonRefresh", _
                              TestoTooLTip, _
                              ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, _
                              Nothing)

            Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            ' The action is fixed here instead of being taken from the request, so the PDF is
            ' built from the same filters as the table.
            Url &= "&azione=stampacaricoprod"
            Url &= "&cercaimpianto='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaImpianto_Hidden').value)+'"
            Url &= "&cercasettimana='+encodeURIComponent($('" & Me.ClientID & "_TextCercaSettimana').value)+'"
            Url &= "&cercagiorno='+ PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Giorno').value, 2) +'"
            GeneraUrl(Url, True, True, False)
            If Language.ContainsKey("generapdf") Then
                TestoTooLTip = Language.Item("generapdf")
            Else
                TestoTooLTip = "generapdf"
            End If
            ' The PDF and XLS buttons both use F7Key.
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container3")) & "','POST');", "ButtonFilePdf", TestoTooLTip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)

            Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            ' Differs from the PDF URL only in its action. Both post into container3.
            Url &= "&azione=stampacaricoprodxls"
            Url &= "&cercaimpianto='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaImpianto_Hidden').value)+'"
            Url &= "&cercasettimana='+encodeURIComponent($('" & Me.ClientID & "_TextCercaSettimana').value)+'"
            Url &= "&cercagiorno='+ PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Giorno').value, 2) +'"
            GeneraUrl(Url, True, True, False)
            If Language.ContainsKey("generaxls") Then
                TestoTooLTip = Language.Item("generaxls")
            Else
                TestoTooLTip = "generaxls"
            End If
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container3")) & "','POST');", "ButtonFileXls", TestoTooLTip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)


            ' Added only after all buttons are in place. The main routine calls this before the
            ' header, so the toolbar appears above the filters.
            Window.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Adds one row of three cells: the user's icon, a localized explanation and the filter table.
    ''' The fixed widths are 60, 820 and 380 pixels.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaCaricoProd_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal SettimanaSel As Integer, ByVal GiornoSel As Date, ByVal ImpiantiSel As List(Of String))
        Try
            Dim TabellaFiltri As New Table
            TabellaFiltri.CssClass = "WhiteTable"
            TabellaFiltri.Width = Unit.Percentage(100)
            TabellaFiltri.CellPadding = 3
            TabellaFiltri.CellSpacing = 3

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim ImgProcess As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ImgProcess.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(ImgProcess)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Pixel(820)
            'add controll
            If Language.ContainsKey("spiegazionecaricosettimanale") Then
                Cella.Text = Language.Item("spiegazionecaricosettimanale")
            Else
                Cella.Text = "spiegazionecaricosettimanale"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Pixel(380)
            ' Returns Nothing if the filter builder logged an error.
            Dim Filtri As Table = GeneraWindowVisualizzaCaricoProd_Tabella_Intestazione_Filtri(SettimanaSel, GiornoSel, ImpiantiSel)
            Cella.Controls.Add(Filtri)
            Riga.Cells.Add(Cella)
            TabellaFiltri.Rows.Add(Riga)

            Window.Controls.Add(TabellaFiltri)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a two-row table. The first row holds the week box, the day selector and the search
    ''' button. The second row holds the plant picker, spanning the other four columns. The control
    ''' IDs set here, prefixed with ClientID, are the element IDs read by every URL script in this
    ''' control.
    ''' </summary>
    Private Function GeneraWindowVisualizzaCaricoProd_Tabella_Intestazione_Filtri(ByVal SettimanaSel As Integer, ByVal GiornoSel As Date, ByVal ImpiantiSel As List(Of String)) As Table
        Try
            ' This is the same query string as the refresh button, so searching, changing the
            ' plant and refreshing all reload the same action.
            Dim UrlApp As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            UrlApp &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            UrlApp &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            UrlApp &= "&cercaimpianto='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaImpianto_Hidden').value)+'"
            UrlApp &= "&cercasettimana='+encodeURIComponent($('" & Me.ClientID & "_TextCercaSettimana').value)+'"
            UrlApp &= "&cercagiorno='+ PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Giorno').value, 2) +'"
            GeneraUrl(UrlApp, True, True, False)

            Dim TableFiltriInterniIntestazione As New Table
            TableFiltriInterniIntestazione.CssClass = "WhiteTable"
            TableFiltriInterniIntestazione.CellPadding = 0
            TableFiltriInterniIntestazione.CellSpacing = 0

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            'add text
            Cella.Width = Unit.Pixel(80)
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("settimana") Then
                Cella.Text = Language.Item("settimana")
            Else
                Cella.Text = "settimana"
            End If
            Riga.Cells.Add(Cella)
            'Scelta settimana
            Cella = New TableCell
            Cella.Width = Unit.Pixel(80)
            Dim CampoSettimana As New TextBox
            ' Rendered as ClientID_TextCercaSettimana, the element the URL scripts read.
            CampoSettimana.ID = "TextCercaSettimana"
            CampoSettimana.Width = Unit.Percentage(90)
            CampoSettimana.CssClass = "InputWhite"
            CampoSettimana.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            CampoSettimana.Attributes.Add("oncahnge", "$('" & Me.ClientID & "_SelDataCercaGirno_Anno').value='0';$('" & Me.ClientID & "_SelDataCercaGirno_Mese').value='0';$('" & Me.ClientID & "_SelDataCercaGirno_Giorno').value='0';$('" & Me.ClientID & "_SelDataCercaGirno_Hidden').value='';")
            ' Always filled with the resolved week. A later search therefore sends a week, which
            ' takes precedence over the day unless the client clears the box.
            CampoSettimana.Text = CStr(SettimanaSel)
            Cella.Controls.Add(CampoSettimana)
            Riga.Cells.Add(Cella)
            'Add testo giorno
            Cella = New TableCell
            Cella.Width = Unit.Pixel(80)
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("giorno") Then
                Cella.Text = Language.Item("giorno")
            Else
                Cella.Text = "giorno"
            End If
            Riga.Cells.Add(Cella)
            'Scelta giorno
            Cella = New TableCell
            Cella.Width = Unit.Pixel(120)
            ' The day selector is not given GiornoSel, so only the week box reflects the resolved
            ' date.
            Dim CampoGiorno As New SelezionaData.SelezionaData(Login, "SelDataCercaGirno", Me.ClientID & "_Container5", False)
            CampoGiorno.Width = Unit.Percentage(90)
            ' Changing the year empties the week box, so the next search falls through to the day
            ' branch.
            CampoGiorno.OnChangeYear = "$('" & Me.ClientID & "_TextCercaSettimana').value='';"
            Cella.Controls.Add(CampoGiorno)
            Riga.Cells.Add(Cella)
            'Add button
            Cella = New TableCell
            Cella.Width = Unit.Pixel(20)
            Dim ButtonCerca As New HtmlInputButton
            ButtonCerca.ID = "ButtonCercaCarico"

            ButtonCerca.Attributes.Add("class", "ButtonSearch")
            ' Deactivates the window and toolbar key lists before the same AJAX reload that
            ' refresh uses.
            ButtonCerca.Attributes.Add("onclick", "DeActivateActionKeyList('windowvisualizzacaricoprod');DeActivateFunctionKeyList('toolwindowvisualizzacaricoprod');AjaxExecute('" & UrlApp & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowvisualizzacaricoprod');")
            Cella.Controls.Add(ButtonCerca)
            Riga.Cells.Add(Cella)
            TableFiltriInterniIntestazione.Rows.Add(Riga)

            'Filtro impianto
            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("impianto") Then
                Cella.Text = Language.Item("impianto")
            Else
                Cella.Text = "impianto"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 4
            ' The picker searches an_prz_impianti and renders the hidden field
            ' RicercaCercaImpianto_Hidden that the URL scripts read.
            Dim CampoImpianti As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaImpianto", "an_prz_impianti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            CampoImpianti.Width = Unit.Percentage(90)
            ' With no selected plant, no value is set, and the picker starts empty.
            If Not ImpiantiSel Is Nothing AndAlso ImpiantiSel.Count > 0 Then
                CampoImpianti.Value = String.Join(",", ImpiantiSel)
            End If
            ' Reset to empty here, then narrowed below only for users without full access.
            CampoImpianti.Filter = ""
            CampoImpianti.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            '190611 aggiunto controllolineeautorizzteutte
            'verifico le autorizzazioni
            Dim lineeautorizzateTutte As Boolean = If(ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni.Item("LINEEAUTORIZZATETUTTE") & ""), True, If(ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZATUTTE"), Boolean.Parse(ListaFunzioni.Item("LINEEAUTORIZZATEVISUALIZZATUTTE") & ""), False))

            ' With full access, the filter stays empty and every plant is listed.
            If lineeautorizzateTutte Then
            Else
                ' Restricted access applies when either line list holds non-blank text.
                Dim lineeautorizzate As Boolean = If(ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso (ListaFunzioni.Item("LINEEAUTORIZZATE") & "").Trim <> "", True, If(ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA"), (ListaFunzioni.Item("LINEEAUTORIZZATEVISUALIZZA") & "").Trim <> "", False))

                If lineeautorizzate Then
                    '181209 controllo se lutente puo accedere solo a certe linee di produzione
                    Dim SQLwhere As String = ""
                    If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Then
                        ' Each non-blank entry adds a LIKE clause, joined by OR, and both lists
                        ' are combined. The setting "L1,,L2" gives "LINEAPRODUZIONE LIKE'%L1%' OR
                        ' LINEAPRODUZIONE LIKE'%L2%'" once the trailing OR is removed.
                        For Each li As String In ListaFunzioni.Item("LINEEAUTORIZZATE").ToString.Split(",")
                            If (li & "").Trim <> "" Then
                                SQLwhere &= "LINEAPRODUZIONE LIKE'%" & li & "%' OR "
                            End If
                        Next
                    End If
                    If ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") Then
                        For Each li As String In ListaFunzioni.Item("LINEEAUTORIZZATEVISUALIZZA").ToString.Split(",")
                            If (li & "").Trim <> "" Then
                                SQLwhere &= "LINEAPRODUZIONE LIKE'%" & li & "%' OR "
                            End If
                        Next
                    End If
                    ' Removes the four characters of the last " OR " so the clause closes properly
                    ' inside the parentheses.
                    If SQLwhere.EndsWith(" OR ") Then
                        SQLwhere = SQLwhere.Remove(SQLwhere.Length - 4, 4)
                    End If
                    CampoImpianti.Filter = "(" & SQLwhere & ")"
                Else
                    ' With no authorized lines, the filter keeps only plants whose code equals the
                    ' empty string.
                    CampoImpianti.Filter = "CODICE=''"
                End If
            End If
            ' Picking a plant reloads the window right away with the new selection.
            CampoImpianti.OnChangeValue = "DeActivateActionKeyList('windowvisualizzacaricoprod');DeActivateFunctionKeyList('toolwindowvisualizzacaricoprod');AjaxExecute('" & UrlApp & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowvisualizzacaricoprod');"
            Cella.Controls.Add(CampoImpianti)

            Riga.Cells.Add(Cella)
            TableFiltriInterniIntestazione.Rows.Add(Riga)

            Return TableFiltriInterniIntestazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The caller adds this return value to its cell as it is.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the header row of 14 columns. Their pixel widths add up to 1260, but the table itself
    ''' is set to 100% width. The first column and the last two have no caption.
    ''' </summary>
    Private Function GeneraWindowVisualizzaCaricoProd_Tabella_Header() As Table
        Try

            Dim TabellaHeader As New Table
            TabellaHeader.CssClass = "CoolGrid"
            TabellaHeader.Width = Unit.Percentage(100)
            TabellaHeader.CellPadding = 0
            TabellaHeader.CellSpacing = 0
            Dim Riga As TableRow

            Riga = New TableRow
            Riga.CssClass = "HeaderRow"

            Dim cella As New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(70)
            cella.Text = ""
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(440)
            If Language.ContainsKey("prodotto") Then
                cella.Text = Language.Item("prodotto")
            Else
                cella.Text = "prodotto"
            End If
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(100)
            If Language.ContainsKey("ordine") Then
                cella.Text = Language.Item("ordine")
            Else
                cella.Text = "ordine"
            End If
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(90)
            ' Uses a fixed abbreviation as the caption. Only the tooltip is localized.
            cella.Text = "Dt.cons.ric." ' "Data di consegna Richiesta"
            If Language.ContainsKey("dataconsegnarichiesta") Then
                cella.ToolTip = Language.Item("dataconsegnarichiesta")
            Else
                cella.ToolTip = "dataconsegnarichiesta"
            End If
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(40)
            ' The short caption and the full tooltip use separate translation keys, each with its
            ' own fallback.
            If Language.ContainsKey("impi") Then
                cella.Text = Language.Item("impi")
            Else
                cella.Text = "impi"
            End If
            If Language.ContainsKey("impianto") Then
                cella.ToolTip = Language.Item("impianto")
            Else
                cella.ToolTip = "impianto"
            End If
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(30)
            ' A fixed caption with no tooltip and no translation key.
            cella.Text = "L."
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(120)
            If Language.ContainsKey("turno") Then
                cella.Text = Language.Item("turno")
            Else
                cella.Text = "turno"
            End If
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.Width = Unit.Pixel(70)
            cella.CssClass = "BlueCell"
            If Language.ContainsKey("quantita") Then
                cella.Text = Language.Item("quantita")
            Else
                cella.Text = "quantita"
            End If
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(70)
            If Language.ContainsKey("qprodotta") Then
                cella.Text = Language.Item("qprodotta")
            Else
                cella.Text = "qprodotta"
            End If
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(70)
            If Language.ContainsKey("qscarti") Then
                cella.Text = Language.Item("qscarti")
            Else
                cella.Text = "qscarti"
            End If
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(70)
            If Language.ContainsKey("qversata") Then
                cella.Text = Language.Item("qversata")
            Else
                cella.Text = "qversata"
            End If
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(50)
            ' Uses a fixed caption, with the localized tooltip giving the full meaning.
            cella.Text = "N° per." ' Numero operai presenti
            If Language.ContainsKey("numerooperai") Then
                cella.ToolTip = Language.Item("numerooperai")
            Else
                cella.ToolTip = "numerooperai"
            End If
            Riga.Cells.Add(cella)

            ' Two 20-pixel columns with no caption close the row.
            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(20)
            cella.Text = ""
            Riga.Cells.Add(cella)

            cella = New TableCell
            cella.CssClass = "BlueCell"
            cella.Width = Unit.Pixel(20)
            cella.Text = ""
            Riga.Cells.Add(cella)

            TabellaHeader.Rows.Add(Riga)


            Return TabellaHeader


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error, Nothing is returned as the ScrollTable header after the error is logged.
            Return Nothing
        End Try
    End Function

#End Region

End Class
