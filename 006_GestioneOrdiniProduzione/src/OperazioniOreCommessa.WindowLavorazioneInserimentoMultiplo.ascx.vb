' Builds the server-side markup for a work-entry window: a grid of input rows, each with an
' employee, a work center, a date with either start/end times or total hours, and notes, plus
' header tables with an icon and an explanation. Every input is refilled from posted request
' fields named with the row index, such as dip1, imp1 and data1, so the whole grid is rebuilt from
' the request on each Ajax round trip. Changing an employee, or pressing an add button, posts back
' to the given Url with cambiodip or azione2. The rebuilt grid then works out the work-center
' filter and default from that employee's HR data. The popups and date pickers point to
' Container4, Container5 and Container6 by ClientID, and the edit window creates those divs.
' Errors are logged, and the failing method then returns Nothing or adds nothing.
Option Explicit On

Imports PWKernel
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports ControlliGrafici
Imports ControlliGrafici.KeyboardManager
Imports TelnoVan.Extensions
Imports PopUpRicerca
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl


#Region "Window Lavorazione"


    ''' <summary>
    ''' Returns a Table with a header row and NumeroRighe input rows, or Nothing if any step throws.
    ''' Dettagliato picks the layout: start and end date-times per row, or a single date plus total
    ''' hours. In both layouts the header widths add up to 100 percent: 20+20+20+20+15+5 in detailed
    ''' mode and 25+25+15+10+20+5 otherwise.
    ''' </summary>
    Private Function GeneraWindowLavorazione_Tabella_InserimentoMultiplo(ByRef DBData As OdbcConnection, ByVal NumeroRighe As Integer, ByVal Url As String, ByVal Dettagliato As Boolean) As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0
            Dim TableRow As TableRow
            Dim TableCell As TableHeaderCell
            TableRow = New TableRow
            TableRow.CssClass = "HeaderRow"
            If Dettagliato Then
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(20)
                TableCell.Text = Language.Translate("dipendente")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(20)
                TableCell.Text = Language.Translate("centrodilavoro")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(20)
                TableCell.Text = Language.Translate("inizio")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(20)
                TableCell.Text = Language.Translate("fine")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(15)
                TableCell.Text = Language.Translate("note")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(5)
                TableCell.Text = "&nbsp;"
                TableRow.Cells.Add(TableCell)
                Tabella.Rows.Add(TableRow)
            Else
                ' Summary layout: the third column holds the date and the fourth holds a decimal
                ' total of hours rather than an end time.
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(25)
                TableCell.Text = Language.Translate("dipendente")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(25)
                TableCell.Text = Language.Translate("centrodilavoro")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(15)
                TableCell.Text = Language.Translate("data")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(10)
                TableCell.Text = Language.Translate("totore")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(20)
                TableCell.Text = Language.Translate("note")
                TableRow.Cells.Add(TableCell)
                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(5)
                TableCell.Text = "&nbsp;"
                TableRow.Cells.Add(TableCell)
                Tabella.Rows.Add(TableRow)
            End If
            Dim TableCellCtrl As TableCell = Nothing
            Dim DettagliCtrl As PopUpRicerca.PopupRicerca = Nothing
            Dim DataCtrl As SelezionaData.SelezionaData = Nothing
            Dim OreCtrl As TextBox = Nothing
            Dim PulsanteCtrl As HtmlInputButton = Nothing
            ' Keeps only the tipireparto entries that parse as integers, trimmed. For example, "1,
            ' 3,x" becomes "1,3". This list is used unquoted in the employee filter and quoted in
            ' the work-center filter.
            Dim TipiReparto As String = String.Join(",", From Tipo In CStr(Request("tipireparto") & "").Split(","c) Let TipoPulito = Tipo.Trim Where Integer.TryParse(TipoPulito, Nothing) Select TipoPulito)
            ' Rows are numbered from 1, so every request field and control ID suffix starts at 1.
            ' A NumeroRighe of zero yields only the header row.
            For IndiceRiga As Integer = 1 To NumeroRighe
                TableRow = New TableRow
                TableCellCtrl = New TableCell
                ' The row index is part of the popup ID. The clear button further down rebuilds
                ' the client element ID from ClientID, this name and the same index.
                DettagliCtrl = New PopUpRicerca.PopupRicerca(Login, "RicercaDip" & IndiceRiga, "an_hr_dipendenti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5")
                DettagliCtrl.Width = Unit.Percentage(99)
                DettagliCtrl.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
                DettagliCtrl.DescriptionField = "CONCAT(NOME, ' ', COGNOME)"
                DettagliCtrl.Value = CStr(Request("dip" & IndiceRiga) & "").Trim
                ' Lists an employee when their production department has a requested type, or when
                ' any code in their comma-separated REPARTIABILITATI names such a department. Both
                ' sides are wrapped in commas: "A1,B2" becomes ",A1,B2,", which matches "%,B2,%"
                ' but not "%,B,%", so partial codes never match.
                DettagliCtrl.Filter = "( REPARTOPROD IN (" &
                    "   SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, , "DITTA") & " AND TIPO IN (" & TipiReparto & ")" &
                    " ) OR EXISTS (" &
                    "   SELECT 1 FROM an_prz_reparti" &
                    "   WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") &
                    "   AND CONCAT(',', an_hr_dipendenti.REPARTIABILITATI ,',') LIKE CONCAT('%,', an_prz_reparti.CODICE, ',%')" &
                    "   AND TIPO IN (" & TipiReparto & ")" &
                    " ))"

                ' Unless every employee may be managed, the list is narrowed to the logged-in
                ' user's HR employee and the full tree of employees under them. If the user has no
                ' HR employee code, the list stays empty.
                If Not GESTISCI_TUTTI_DIPENDENTI Then
                    Dim FunzioniHR = New FunzioniHR(Login)
                    Dim ListaDipendentiSottoposti As New ArrayList
                    If Login.DipendenteHR.IsNotEmpty Then
                        ListaDipendentiSottoposti = FunzioniHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(Login.DipendenteHR)
                        ' A Nothing result aborts the whole grid. The catch block logs it and the
                        ' function returns Nothing.
                        If ListaDipendentiSottoposti Is Nothing Then Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & Login.DipendenteHR)
                        If Not ListaDipendentiSottoposti.Contains(Login.DipendenteHR) Then ListaDipendentiSottoposti.Add(Login.DipendenteHR)
                    End If
                    With DettagliCtrl
                        ' Each employee code goes through ValidateString before it is quoted into
                        ' the IN list.
                        .Filter &= " AND CODICE IN ('" & String.Join("','", (From Dipendente In ListaDipendentiSottoposti.Cast(Of Object)() Select Utility.ValidateString(CStr(Dipendente), MatchType.DirectMatch)).ToArray()) & "')"
                    End With
                End If
                ' Changing the employee posts back with cambiodip set to this row's index, so the
                ' rebuilt grid can preset this row's work center from the employee's default. The
                ' key lists are deactivated first, and the container id is JavaScript-encoded
                ' inside its quoted argument.
                DettagliCtrl.OnChangeValue = "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Url & "&cambiodip=" & IndiceRiga & "','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Request("container2") & "")) & "','POST','windowlavorazione');"
                TableCellCtrl.Controls.Add(DettagliCtrl)
                TableRow.Cells.Add(TableCellCtrl)

                TableCellCtrl = New TableCell
                DettagliCtrl = New PopUpRicerca.PopupRicerca(Login, "RicercaImp" & IndiceRiga, "an_prz_impianti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5")
                DettagliCtrl.Width = Unit.Percentage(99)
                DettagliCtrl.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
                DettagliCtrl.Value = CStr(Request("imp" & IndiceRiga) & "").Trim
                ' Limits work centers to departments of the requested types. Here each type is
                ' quoted, so "1,3" becomes "'1','3'".
                DettagliCtrl.Filter = "REPARTO IN ( SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, , "DITTA") & " AND TIPO IN ('" & TipiReparto.Replace(",", "','") & "'))"
                DettagliCtrl.AutocompleteIfSingleEntry = True

                Dim ImpiantoDefault As String = ""
                Dim DatiHR_Dip As FunzioniHR.DatiHrDipendente = Nothing
                ' Narrowing by employee happens only when this row already has an employee posted.
                ' Without one, the work center keeps only the department-type filter.
                If CStr(Request("dip" & IndiceRiga) & "").Trim.IsNotEmpty Then
                    DatiHR_Dip = FunzioniHR.PrelevaAnagraficaDatiHR(CStr(Request("dip" & IndiceRiga) & "").Trim)
                    ' An empty Codice means the posted employee was not found. The exception ends
                    ' the whole grid build.
                    If DatiHR_Dip.Codice.IsEmpty Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & CStr(Request("dip" & IndiceRiga) & "").Trim & "")
                    ' Work centers are restricted to the employee's main production department
                    ' plus their enabled departments, with blank entries dropped. For example,
                    ' RepartoProd "R1" with RepartiAbilitati "R2,R3" allows R1, R2 and R3.
                    If DatiHR_Dip.RepartiAbilitati.IsNotEmpty OrElse DatiHR_Dip.RepartoProd.IsNotEmpty Then
                        Dim RepartiDipendente As New List(Of String)
                        If DatiHR_Dip.RepartoProd.IsNotEmpty Then RepartiDipendente.Add(DatiHR_Dip.RepartoProd)
                        If DatiHR_Dip.RepartiAbilitati.IsNotEmpty Then RepartiDipendente.AddRange(DatiHR_Dip.RepartiAbilitati.Split(","c))
                        With DettagliCtrl
                            .Filter &= " AND REPARTO IN ('" & (From r In RepartiDipendente Where r.IsNotEmpty Select Utility.ValidateString(r, MatchType.DirectMatch)).Concat("','") & "')"
                        End With
                    End If
                    ' With site filtering on, work centers with an empty site or the employee's
                    ' own site stay selectable.
                    If FILTRA_SEDE_IMPIANTI AndAlso DatiHR_Dip.Sede.IsNotEmpty Then
                        With DettagliCtrl
                            .Filter &= " AND (SEDE = '' OR SEDE = '" & Utility.ValidateString(DatiHR_Dip.Sede, MatchType.DirectMatch) & "')"
                        End With
                    End If

                    ' The employee's default work center is kept only if it belongs to a
                    ' department whose type was requested. Otherwise it is cleared and no preset
                    ' happens.
                    ImpiantoDefault = DatiHR_Dip.ImpiantoDefault
                    If ImpiantoDefault.IsNotEmpty Then
                        Dim ImpiantoProduzione = Me.FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, ImpiantoDefault)
                        ' A default that points to a missing work center or department throws,
                        ' which ends the grid build.
                        If ImpiantoProduzione.Codice.IsEmpty Then Throw New Exception("er_RecuperaImpiantoProduzione_" & ImpiantoDefault)
                        If ImpiantoProduzione.Reparto.IsEmpty Then
                            ImpiantoDefault = ""
                        Else
                            Dim RepartoProduzione = Me.FunzioniAnagrafiche.RecuperaRepartoProduzione(DBData, ImpiantoProduzione.Reparto)
                            If RepartoProduzione.Codice.IsEmpty Then Throw New Exception("er_RecuperaRepartoProduzione_" & ImpiantoProduzione.Reparto)

                            ' Compares the department type, as an integer string, against the raw
                            ' tipireparto entries. Only the whole string is trimmed, not each
                            ' entry. For example, with tipireparto "1,3" and Tipo 3, "3" is found
                            ' and the default is kept.
                            If Not CStr(Request("tipireparto") & "").Trim.Split(","c).Contains(CStr(CInt(RepartoProduzione.Tipo))) Then
                                ImpiantoDefault = ""
                            ElseIf SOLO_IMPIANTO_DEFAULT Then
                                With DettagliCtrl
                                    .Filter &= " AND CODICE = '" & Utility.ValidateString(ImpiantoDefault, MatchType.DirectMatch) & "'"
                                End With
                            End If
                        End If
                    End If
                End If
                ' Only the row whose employee just changed gets the default work center. If there
                ' is no default, the posted value is kept. Every other row keeps its posted imp
                ' value.
                If CStr(Request("cambiodip") & "").Trim.IsNotEmpty AndAlso CStr(Request("cambiodip") & "").Trim = IndiceRiga.ToString Then
                    If ImpiantoDefault.IsNotEmpty Then
                        DettagliCtrl.Value = ImpiantoDefault
                    ElseIf Request("imp" & IndiceRiga) IsNot Nothing Then
                        DettagliCtrl.Value = Request("imp" & IndiceRiga)
                    End If
                ElseIf Request("imp" & IndiceRiga) IsNot Nothing Then
                    DettagliCtrl.Value = Request("imp" & IndiceRiga)
                End If
                TableCellCtrl.Controls.Add(DettagliCtrl)
                TableRow.Cells.Add(TableCellCtrl)
                TableCellCtrl.Controls.Add(DettagliCtrl)
                TableRow.Cells.Add(TableCellCtrl)

                ' The date control is prefilled only when the posted value passes Utility.IsDate.
                ' Anything else leaves it at its own initial state.
                TableCellCtrl = New TableCell
                TableCellCtrl.HorizontalAlign = HorizontalAlign.Center
                DataCtrl = New SelezionaData.SelezionaData(Login, "SelData" & IndiceRiga, ClientID & "_Container6")
                If Utility.IsDate(CStr(Request("data" & IndiceRiga) & "").Trim) Then DataCtrl.Parse(CStr(Request("data" & IndiceRiga) & "").Trim)
                If Dettagliato Then DataCtrl.CssClass = "SelezionaDataInLine" & " " & "TextBottomAlign"
                TableCellCtrl.Controls.Add(DataCtrl)
                ' Detailed mode adds hour and minute boxes after the start date. The client-side
                ' CheckTextBoxValue checks them as 'hour' and 'minute' while the user types.
                If Dettagliato Then
                    'Ora
                    OreCtrl = New TextBox()
                    OreCtrl.ID = "TextOra" & IndiceRiga
                    OreCtrl.Width = Unit.Percentage(10)
                    OreCtrl.CssClass = "InputWhiteRight"
                    OreCtrl.Style.Add("margin-left", "5%")
                    OreCtrl.Attributes.Add("onkeyup", "CheckTextBoxValue(this, 'hour')")
                    ' A posted hour is echoed back only if it parses as a decimal. Non-numeric
                    ' input comes back empty.
                    If Decimal.TryParse(CStr(Request("ora" & IndiceRiga) & "").Trim, 0) Then OreCtrl.Text = CStr(Request("ora" & IndiceRiga) & "").Trim
                    TableCellCtrl.Controls.Add(OreCtrl)
                    TableCellCtrl.Controls.Add(New Literal With {.Text = "&nbsp;:&nbsp;"})
                    'Min
                    OreCtrl = New TextBox()
                    OreCtrl.ID = "TextMin" & IndiceRiga
                    OreCtrl.Width = Unit.Percentage(10)
                    OreCtrl.CssClass = "InputWhiteRight"
                    OreCtrl.Attributes.Add("onkeyup", "CheckTextBoxValue(this, 'minute')")
                    If Decimal.TryParse(CStr(Request("min" & IndiceRiga) & "").Trim, 0) Then OreCtrl.Text = CStr(Request("min" & IndiceRiga) & "").Trim
                    TableCellCtrl.Controls.Add(OreCtrl)
                End If
                TableRow.Cells.Add(TableCellCtrl)
                TableCellCtrl = New TableCell
                TableCellCtrl.HorizontalAlign = HorizontalAlign.Center
                ' In detailed mode the fourth column holds the end date, hour and minute, using
                ' IDs SelDataF, TextOraF and TextMinF. In summary mode it holds the TextOre total.
                If Dettagliato Then
                    DataCtrl = New SelezionaData.SelezionaData(Login, "SelDataF" & IndiceRiga, ClientID & "_Container6")
                    If Utility.IsDate(CStr(Request("dataf" & IndiceRiga) & "").Trim) Then DataCtrl.Parse(CStr(Request("dataf" & IndiceRiga) & "").Trim)
                    DataCtrl.CssClass = "SelezionaDataInLine" & " " & "TextBottomAlign"
                    TableCellCtrl.Controls.Add(DataCtrl)
                    'Ora
                    OreCtrl = New TextBox()
                    OreCtrl.ID = "TextOraF" & IndiceRiga
                    OreCtrl.Width = Unit.Percentage(10)
                    OreCtrl.CssClass = "InputWhiteRight"
                    OreCtrl.Style.Add("margin-left", "5%")
                    OreCtrl.Attributes.Add("onkeyup", "CheckTextBoxValue(this, 'hour')")
                    If Decimal.TryParse(CStr(Request("oraf" & IndiceRiga) & "").Trim, 0) Then OreCtrl.Text = CStr(Request("oraf" & IndiceRiga) & "").Trim
                    TableCellCtrl.Controls.Add(OreCtrl)
                    TableCellCtrl.Controls.Add(New Literal With {.Text = "&nbsp;:&nbsp;"})
                    'Min
                    OreCtrl = New TextBox()
                    OreCtrl.ID = "TextMinF" & IndiceRiga
                    OreCtrl.Width = Unit.Percentage(10)
                    OreCtrl.CssClass = "InputWhiteRight"
                    OreCtrl.Attributes.Add("onkeyup", "CheckTextBoxValue(this, 'minute')")
                    If Decimal.TryParse(CStr(Request("minf" & IndiceRiga) & "").Trim, 0) Then OreCtrl.Text = CStr(Request("minf" & IndiceRiga) & "").Trim
                    TableCellCtrl.Controls.Add(OreCtrl)
                Else
                    OreCtrl = New TextBox()
                    OreCtrl.ID = "TextOre" & IndiceRiga
                    OreCtrl.CssClass = "InputWhiteRight"
                    OreCtrl.Attributes.Add("onkeyup", "CheckTextBoxValue(this, 'decimal')")
                    ' Total hours are echoed back only when they parse as a decimal. On the client
                    ' they are checked as 'decimal'.
                    If Decimal.TryParse(CStr(Request("ore" & IndiceRiga) & "").Trim, 0) Then OreCtrl.Text = CStr(Request("ore" & IndiceRiga) & "").Trim
                    OreCtrl.Width = Unit.Percentage(75)
                    TableCellCtrl.Controls.Add(OreCtrl)
                End If
                TableRow.Cells.Add(TableCellCtrl)
                TableCellCtrl = New TableCell
                TableCellCtrl.HorizontalAlign = HorizontalAlign.Center

                'Note
                OreCtrl = New TextBox()
                OreCtrl.ID = "TextNote" & IndiceRiga
                OreCtrl.Width = Unit.Percentage(98)
                OreCtrl.CssClass = "InputWhite"
                ' Notes are echoed back as trimmed free text whenever they are not blank.
                If CStr(Request("nota" & IndiceRiga) & "").Trim <> "" Then OreCtrl.Text = CStr(Request("nota" & IndiceRiga) & "").Trim
                TableCellCtrl.Controls.Add(OreCtrl)
                TableRow.Cells.Add(TableCellCtrl)
                TableCellCtrl = New TableCell
                TableCellCtrl.HorizontalAlign = HorizontalAlign.Right
                PulsanteCtrl = New HtmlInputButton
                PulsanteCtrl.Attributes.Add("class", "ButtonAdd")
                ' The add-row button posts azione2=aggiungiriga back to the same URL.
                ' The URL goes as it is into its quoted script string, where its GeneraUrl fragments
                ' run; JavaScriptStringEncode keeps the container id inside its own.
                PulsanteCtrl.Attributes.Add("onclick", "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');AjaxExecute('" & Url & "&azione2=aggiungiriga','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Request("container2") & "")) & "','POST','windowlavorazione');")
                TableCellCtrl.Controls.Add(PulsanteCtrl)
                TableRow.Cells.Add(TableCellCtrl)
                PulsanteCtrl = New HtmlInputButton
                PulsanteCtrl.Attributes.Add("class", "ButtonDelete")
                ' Clears the row in the browser only, with no postback. The element IDs here must
                ' match those given to RicercaDip, RicercaImp, SelData, TextOra, TextMin, SelDataF,
                ' TextOraF, TextMinF, TextOre and TextNote above.
                PulsanteCtrl.Attributes.Add("onclick", "PulisciPopUp('" & ClientID & "_RicercaDip" & IndiceRiga & "');PulisciPopUp('" & ClientID & "_RicercaImp" & IndiceRiga & "');PulisciSelData('" & ClientID & "', 'SelData" & IndiceRiga & "');" & If(Dettagliato, "$('" & ClientID & "_TextOra" & IndiceRiga & "').value='';$('" & ClientID & "_TextMin" & IndiceRiga & "').value='';PulisciSelData('" & ClientID & "', 'SelDataF" & IndiceRiga & "');$('" & ClientID & "_TextOraF" & IndiceRiga & "').value='';$('" & ClientID & "_TextMinF" & IndiceRiga & "').value='';", "$('" & ClientID & "_TextOre" & IndiceRiga & "').value='';") & "$('" & ClientID & "_TextNote" & IndiceRiga & "').value='';")
                TableCellCtrl.Controls.Add(PulsanteCtrl)

                TableRow.Cells.Add(TableCellCtrl)
                Tabella.Rows.Add(TableRow)
            Next
            Return Tabella
        Catch ex As Exception
            ' Any failure in building the rows or filters is logged, and the caller gets Nothing
            ' instead of a partial table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a one-row table to the window: an icon chosen from Login.Icona, and an explanation
    ''' picked by the azione request value. Values other than the two listed leave the text cell
    ''' empty.
    ''' </summary>
    Private Sub GeneraWindowLavorazione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        'Corpo della griglia
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3
            Dim TableRow As TableRow

            TableRow = New TableRow
            Dim TableCell As TableCell
            'Icona
            TableCell = New TableCell
            TableCell.Width = Unit.Pixel(60)
            Dim IconDiv As HtmlGenericControl = New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDivMedium " & Login.Icona)
            TableCell.Controls.Add(IconDiv)
            TableRow.Cells.Add(TableCell)

            'Descrizione azione
            TableCell = New TableCell
            If CStr(Request("azione") & "") = "inseriscilavorazione" Then
                TableCell.Text = Language.Translate("spiegazioneinseriscilavorazione")
            ElseIf CStr(Request("azione") & "") = "modificalavorazione" Then
                TableCell.Text = Language.Translate("spiegazionemodificalavorazione")
            End If
            TableRow.Cells.Add(TableCell)
            Tabella.Rows.Add(TableRow)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Modifica Lavorazione"
    ''' <summary>
    ''' Builds the edit window and adds it to this control together with its keyboard managers and
    ''' the container divs. Errors are logged and nothing more is added.
    ''' </summary>
    Private Sub GeneraWindowModificaLavorazione()
        Try
            ' The window is named "windowlavorazione", the same name the key-list calls and Ajax
            ' targets in the grid scripts use.
            Dim Window As New WebWindow.WebWindow(Login, "windowlavorazione", True, Request("container2"))
            ' Falls back to the plain key "modifica" when the language table has no translation
            ' for it.
            Window.Title = IIf(Language.ContainsKey("modifica"), Language("modifica"), "modifica")
            Window.Width = 650
            GeneraWindowModificaLavorazione_Tabella(Window)
            With Window
                ' Closing the window deactivates both key lists, whose names match the two
                ' KeyboardManager instances created below.
                .OnCloseWindow &= "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');"
            End With
            Controls.Add(Window)
            Dim KeyboardManager As KeyboardManager
            Dim KeyboardButtons As New KeyboardButtonsListAction
            ' Enter activates the element with ID ClientID_ButtonConferma inside this control.
            KeyboardButtons.EnterKey = Me.ClientID & "_" & "ButtonConferma"
            KeyboardManager = New KeyboardManager(Login, KeyboardButtons, "windowlavorazione")
            Me.Controls.Add(KeyboardManager)
            Dim KeyboardManagerTool As New KeyboardManager(Login, New KeyboardButtonsListFunction, "toolwindowlavorazione")
            Me.Controls.Add(KeyboardManagerTool)

            ' These divs become ClientID_Container4, _Container5 and _Container6, the containers
            ' that the grid's popups and date pickers are given.
            Dim ContainerCtrl As HtmlGenericControl
            ContainerCtrl = New HtmlGenericControl("DIV")
            ContainerCtrl.ID = "Container4"
            Me.Controls.Add(ContainerCtrl)
            ContainerCtrl = New HtmlGenericControl("DIV")
            ContainerCtrl.ID = "Container5"
            Me.Controls.Add(ContainerCtrl)
            ContainerCtrl = New HtmlGenericControl("DIV")
            ContainerCtrl.ID = "Container6"
            Me.Controls.Add(ContainerCtrl)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header for the edit window: the same icon layout as the work-entry header, but always
    ''' showing the modify explanation, or its raw key when no translation exists.
    ''' </summary>
    Private Sub GeneraWindowModificaLavorazione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        'Corpo della griglia
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3
            Dim TableRow As TableRow

            TableRow = New TableRow
            Dim TableCell As TableCell
            'Icona
            TableCell = New TableCell
            TableCell.Width = Unit.Pixel(60)
            Dim IconDiv As HtmlGenericControl = New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDivMedium " & Login.Icona)
            TableCell.Controls.Add(IconDiv)
            TableRow.Cells.Add(TableCell)

            'Descrizione azione
            TableCell = New TableCell
            TableCell.Text = IIf(Language.ContainsKey("spiegazionemodificalavorazione"), Language("spiegazionemodificalavorazione"), "spiegazionemodificalavorazione")
            TableRow.Cells.Add(TableCell)
            Tabella.Rows.Add(TableRow)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
