' Renders a production-line report dialog inside a user control and produces the report PDF.
' GeneraWindowReportLineaProduzione_Tabella builds the form. It has a header, a line search, radio
' buttons for the print option, year and week dropdowns, an optional commessa search, and a grid
' of report details when the option is "riferimentidistinta". Each interactive element posts the
' form's current client-side values back through AjaxExecute, so the dialog re-renders with the
' user's choices. GeneraReportLineaProduzione reads the same request parameters, picks a report
' class and opens the resulting PDF. Each method logs its exceptions through Utility.LogRecord and
' does not rethrow them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Declare"
#End Region

#Region "GeneraWindowReportLineaProduzione"
    ''' <summary>
    ''' The company parameter MODALITASTAMPA chooses the report class. "LT" and "VELVORO" each have
    ''' their own class, which gets no commessa. Any other value goes to a generic report picked by
    ''' opzionestampa, and the trimmed mode is passed to its constructor. StampaReportPDF returns a
    ''' file path. An empty path raises an exception whose message is a resource key, so no viewer
    ''' window is opened.
    ''' </summary>
    Private Sub GeneraReportLineaProduzione()
        Try
            Dim FilePath As String = ""
            ' Appending "" turns a Nothing value into an empty string before Trim, and Trim lets a
            ' stored value such as " LT " still match.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "LT" Then
                Dim ctrLTReport As LT_ReportLineaProduzione = New LT_ReportLineaProduzione(Login, Me.ListaParametri, Me.ListaFunzioni, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"))
                FilePath = ctrLTReport.StampaReportPDF(Request("cercalineaproduzione") & "", Request("settimana") & "", Request("anno") & "")
                If FilePath.Trim() = "" Then
                    Throw New Exception("er_GeneraReportPDF")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() = "VELVORO" Then
                Dim ctrVELVOROReport As VELVORO_ReportLineaProduzione = New VELVORO_ReportLineaProduzione(Login, Me.ListaParametri, Me.ListaFunzioni, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"))
                FilePath = ctrVELVOROReport.StampaReportPDF(Request("cercalineaproduzione") & "", Request("settimana") & "", Request("anno") & "")
                If FilePath.Trim() = "" Then
                    Throw New Exception("er_GeneraReportPDF")
                End If

            Else
                Dim Modalitastampa As String = ""
                ' Modalitastampa stays empty when the key is missing or holds only blanks.
                If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali("MODALITASTAMPA") & "").trim() <> "" Then
                    Modalitastampa = (Login.ParametriAziendali("MODALITASTAMPA") & "").trim()
                End If

                ' Only the exact values "riferimentidistinta" and "mancanti" pick the special
                ' reports. "classica", a missing parameter or any other text falls to the standard
                ' ReportLineaProduzione.
                If Request("opzionestampa") & "" = "riferimentidistinta" Then
                    Dim ctrReport As ReportLineaProduzioneConRifDistinta = New ReportLineaProduzioneConRifDistinta(Login, Me.ListaParametri, Me.ListaFunzioni, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), Modalitastampa)
                    ' Only the generic report classes receive the commessa. It is passed as it
                    ' came in the request, without appending "".
                    FilePath = ctrReport.StampaReportPDF(Request("cercalineaproduzione") & "", Request("settimana") & "", Request("anno") & "", Request("cercacommessa"))
                    If FilePath.Trim() = "" Then
                        Throw New Exception("er_GeneraReportPDF")
                    End If

                ElseIf Request("opzionestampa") & "" = "mancanti" Then
                    Dim ctrReport As ReportLineaProduzioneConMancanti = New ReportLineaProduzioneConMancanti(Login, Me.ListaParametri, Me.ListaFunzioni, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), Modalitastampa)
                    FilePath = ctrReport.StampaReportPDF(Request("cercalineaproduzione") & "", Request("settimana") & "", Request("anno") & "", Request("cercacommessa"))
                    If FilePath.Trim() = "" Then
                        ' This branch uses its own error key, so its log entry can be told apart
                        ' from the other report failures.
                        Throw New Exception("er_ReportLineaProduzioneConMancanti")
                    End If
                Else
                    Dim ctrReport As ReportLineaProduzione = New ReportLineaProduzione(Login, Me.ListaParametri, Me.ListaFunzioni, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), Modalitastampa)
                    FilePath = ctrReport.StampaReportPDF(Request("cercalineaproduzione") & "", Request("settimana") & "", Request("anno") & "", Request("cercacommessa"))
                    If FilePath.Trim() = "" Then
                        Throw New Exception("er_GeneraReportPDF")
                    End If
                End If
            End If

            If ("" & FilePath).Trim() <> "" Then
                ' Adds an inline SCRIPT element to the control's output. The script opens
                ' fileviewer.aspx in a new window, with the file path encrypted by
                ' Utility.CryptData and the mime set to pdf.
                Dim objService As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
                objService.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(FilePath) & "&mime=pdf');"
                Me.Controls.Add(objService)
            End If
        Catch ex As Exception
            ' The error is logged with the current user and then swallowed, so the caller gets no
            ' signal that the report failed.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the whole dialog into Window: the header table first, then an outer PadTable whose
    ''' single cell holds the WhiteTable form. The ODBC connection is opened here only so the
    ''' details grid can read from it. Any exception stops the build before the outer table is
    ''' added, so Window then holds only the header.
    ''' </summary>
    Private Sub GeneraWindowReportLineaProduzione_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            GeneraWindowReportLineaProduzione_Tabella_Intestazione(Window)
            Dim Tutto As Table = New Table
            Tutto.CssClass = "PadTable"
            Tutto.Width = Unit.Percentage(100)
            Dim TRTutto As TableRow = New TableRow
            Dim CellPrincipale As TableCell = New TableCell
            CellPrincipale.CssClass = "PadCell"
            Dim Tabella As Table = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            ' MyUrl is a JavaScript string fragment, not a plain URL. Server values are escaped by
            ' ValoreRichiestaJs. Client values are spliced in as '+expression+' pieces. For
            ' example, "&anno='+ encodeURIComponent($('X_DropAnno').value)+'" closes the literal,
            ' concatenates the dropdown's current value, and reopens the literal. The string is
            ' therefore only valid inside the single-quoted first argument of AjaxExecute.
            Dim MyUrl As String = "app=" & ValoreRichiestaJs("app")
            MyUrl = MyUrl & "&page=" & ValoreRichiestaJs("page")
            MyUrl &= "&azione=generareportlineaprod"
            ' The client element ids are Me.ClientID plus "_" plus the server IDs assigned further
            ' down (CellOpzioneStampa, DropAnno, DropSettimana). Renaming any of those IDs breaks
            ' the request.
            MyUrl = MyUrl & "&opzionestampa='+CheckedDataToString('" & Me.ClientID & "_CellOpzioneStampa','value')+'"
            MyUrl = MyUrl & "&anno='+ encodeURIComponent($('" & Me.ClientID & "_DropAnno').value)+'"
            MyUrl = MyUrl & "&settimana='+ encodeURIComponent($('" & Me.ClientID & "_DropSettimana').value)+'"
            MyUrl = MyUrl & "&cercalineaproduzione='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaLineaProduzione_Hidden').value)+'"

            ' The commessa parameter is added only when the commessa search row is also rendered.
            ' This keeps the hidden field that the script reads present on the page.
            If MOSTRA_COMMESSA Then
                MyUrl = MyUrl & "&cercacommessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCommessa_Hidden').value)+'"
            End If

            GeneraUrl(MyUrl, True, False, False)
            Dim TR As TableRow = New TableRow
            Dim Cella As TableCell = New TableCell
            Cella.Width = Unit.Percentage(20)
            ' The same lookup pattern is used for every label: take the Language entry when it
            ' exists, otherwise show the raw key.
            If Language.ContainsKey("lineaproduzione") Then
                Cella.Text = Language("lineaproduzione")
            Else
                Cella.Text = "lineaproduzione"
            End If

            TR.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(80)
            ' The line search looks up an_prz_linee. Its value is read on the client from the
            ' element whose id ends in RicercaCercaLineaProduzione_Hidden.
            Dim CtrRicerca As PopUpRicerca.PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaLineaProduzione", "an_prz_linee", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            CtrRicerca.Width = Unit.Percentage(55)
            ' Either "all lines" function flag limits the search to TIPOLINEA 'P'. Boolean.Parse
            ' throws on any text other than True or False, which aborts the whole dialog through
            ' the Catch.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) = True Then
                CtrRicerca.Filter &= "TIPOLINEA='P' "
            ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZATUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATEVISUALIZZATUTTE")) = True Then
                CtrRicerca.Filter &= "TIPOLINEA='P' "
            ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Or ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") Then
                Dim LineeFiltrate As String = ""
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso ListaFunzioni("LINEEAUTORIZZATE") <> "" Then
                    LineeFiltrate &= ListaFunzioni("LINEEAUTORIZZATE")
                    If ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                        LineeFiltrate &= "," & ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                    End If
                ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                    LineeFiltrate &= ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                End If
                CtrRicerca.Filter = "CODICE IN('" & LineeFiltrate.Replace(",", "','") & "')"
            Else
                ' With no authorisation functions at all, the filter only admits an empty CODICE.
                CtrRicerca.Filter = "CODICE=''"
                CtrRicerca.Filter &= " AND TIPOLINEA='P' "
            End If
            ' Re-selecting the posted line keeps the choice across the AJAX re-render.
            If (Request("cercalineaproduzione") & "").Trim() <> "" Then CtrRicerca.Value = Request("cercalineaproduzione")
            ' Changing the line re-renders the dialog into container2. When the details grid is
            ' shown, this reloads it for the new line.
            CtrRicerca.OnChangeValue = "DeActivateActionKeyList('windowreportlineaprod');DeActivateFunctionKeyList('toolwindowreportlineaprod');AjaxExecute('" & MyUrl & "','" & ValoreRichiestaJs("container2") & "','POST','windowreportlineaprod');"
            CtrRicerca.HighLight = True
            Cella.ColumnSpan = 2
            Cella.Controls.Add(CtrRicerca)
            TR.Cells.Add(Cella)
            Tabella.Rows.Add(TR)

            ' The year and week defaults point one week ahead of today. If that week falls in the
            ' next year, the year default is the next year too.
            Dim DatainCorso As Date = System.DateTime.Now.AddDays(7)


            TR = New TableRow
            Cella = New TableCell
            Dim CellLabel As Label = New Label
            Cella.ColumnSpan = 3
            ' This ID is what CheckedDataToString in MyUrl targets to read the chosen print
            ' option.
            Cella.ID = "CellOpzioneStampa"
            Dim Radio As HtmlInputRadioButton = New HtmlInputRadioButton
            Radio.ID = "RadioClassica"
            Radio.Name = "OpzioneStampa"
            Radio.Value = "classica"
            ' Classica is checked for any value other than the two special options, including the
            ' first load when no opzionestampa is posted.
            If (Request("opzionestampa") & "") <> "riferimentidistinta" AndAlso (Request("opzionestampa") & "") <> "mancanti" Then
                Radio.Checked = True
            End If
            Radio.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportlineaprod');DeActivateFunctionKeyList('toolwindowreportlineaprod');AjaxExecute('" & MyUrl & "','" & ValoreRichiestaJs("container2") & "','POST','windowreportlineaprod');")
            Cella.Controls.Add(Radio)
            CellLabel = New Label
            CellLabel.Width = Unit.Pixel(100)
            If Language.ContainsKey("classica") Then
                CellLabel.Text = Language("classica")
            Else
                CellLabel.Text = "classica"
            End If

            Cella.Controls.Add(CellLabel)

            Radio = New HtmlInputRadioButton
            ' The ID says Completa, but the value sent is "mancanti", which is what
            ' GeneraReportLineaProduzione tests.
            Radio.ID = "RadioCompleta"
            Radio.Name = "OpzioneStampa"
            Radio.Value = "mancanti"
            If (Request("opzionestampa") & "") = "mancanti" Then
                Radio.Checked = True
            End If
            Radio.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportlineaprod');DeActivateFunctionKeyList('toolwindowreportlineaprod');AjaxExecute('" & MyUrl & "','" & ValoreRichiestaJs("container2") & "','POST','windowreportlineaprod');")
            Cella.Controls.Add(Radio)
            CellLabel = New Label
            CellLabel.Width = Unit.Pixel(200)
            If Language.ContainsKey("conmancanti") Then
                CellLabel.Text = Language("conmancanti")
            Else
                CellLabel.Text = "con mancanti"
            End If
            Cella.Controls.Add(CellLabel)

            Radio = New HtmlInputRadioButton
            Radio.ID = "RadioRiferimentiDistinta"
            Radio.Name = "OpzioneStampa"
            Radio.Value = "riferimentidistinta"
            If Request("opzionestampa") & "" = "riferimentidistinta" Then
                Radio.Checked = True
            End If
            Radio.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportlineaprod');DeActivateFunctionKeyList('toolwindowreportlineaprod');AjaxExecute('" & MyUrl & "','" & ValoreRichiestaJs("container2") & "','POST','windowreportlineaprod');")
            Cella.Controls.Add(Radio)
            CellLabel = New Label
            CellLabel.Width = Unit.Pixel(200)
            If Language.ContainsKey("conriferimentidistinta") Then
                CellLabel.Text = Language("conriferimentidistinta")
            Else
                CellLabel.Text = "conriferimentidistinta"
            End If
            Cella.Controls.Add(CellLabel)

            CellLabel = New Label
            CellLabel.Width = Unit.Pixel(130)
            If Language.ContainsKey("finoasettimana") Then
                CellLabel.Text = Language("finoasettimana")
            Else
                CellLabel.Text = "finoasettimana"
            End If
            CellLabel.Text &= " "
            Cella.Controls.Add(CellLabel)
            Dim DropAnno As DropDownList = New DropDownList()
            DropAnno.CssClass = "InputWhite"
            DropAnno.ID = "DropAnno"
            ' Offers three years centred on the default year: N-1, N and N+1.
            Dim AnnoUscita As Integer = Year(DatainCorso) - 1
            For i As Integer = AnnoUscita To (AnnoUscita + 2)
                DropAnno.Items.Add(i)
            Next
            ' The selection always comes from DatainCorso, not from the posted anno. Week handling
            ' below works the same way.
            DropAnno.SelectedValue = Year(DatainCorso)
            Cella.Controls.Add(DropAnno)
            CellLabel = New Label
            CellLabel.Text = "&nbsp;"
            Cella.Controls.Add(CellLabel)
            ' The DropAnno variable is reused for the week list. Only the ID DropSettimana
            ' identifies it on the client.
            DropAnno = New DropDownList()
            DropAnno.CssClass = "InputWhite"
            DropAnno.ID = "DropSettimana"
            ' The list holds weeks 1 to 52 only.
            For i As Integer = 1 To 52
                DropAnno.Items.Add(i)
            Next
            DropAnno.SelectedValue = Utility.WeekOfYear(DatainCorso)
            Cella.Controls.Add(DropAnno)
            TR.Cells.Add(Cella)
            Tabella.Rows.Add(TR)
            If MOSTRA_COMMESSA Then
                TR = New TableRow
                Cella = New TableCell
                If Language.ContainsKey("commessa") Then
                    Cella.Text = Language("commessa")
                Else
                    Cella.Text = "commessa"
                End If
                TR.Cells.Add(Cella)

                Cella = New TableCell
                Cella.ColumnSpan = 2
                ' The commessa search reuses CtrRicerca against dt_commes, with no filter and no
                ' OnChangeValue. Changing it does not re-render the dialog; its value is only read
                ' when another control posts.
                CtrRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCommessa", "dt_commes", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                CtrRicerca.Width = Unit.Percentage(55)

                If (Request("cercacommessa") & "").Trim() <> "" Then CtrRicerca.Value = Request("cercacommessa")
                Cella.Controls.Add(CtrRicerca)
                TR.Cells.Add(Cella)
                Tabella.Rows.Add(TR)
            End If

            ' The details grid appears only for the riferimentidistinta option. It sits in the
            ' middle of three cells: an empty left cell, the grid, and a 20% right cell.
            If Request("opzionestampa") & "" = "riferimentidistinta" Then
                'FILTRO FAKE CELLA DI SPAZIO
                TR = New TableRow
                Cella = New TableCell
                Cella.ColumnSpan = 3
                Cella.Text = "&nbsp;"
                TR.Cells.Add(Cella)
                Tabella.Rows.Add(TR)

                TR = New TableRow
                Cella = New TableCell
                TR.Cells.Add(Cella)
                Cella = New TableCell
                ' The connection opened above is handed over still open. This method closes it
                ' afterwards.
                GeneraWindowReportLineaProduzione_Tabella_DettagliReport(DBData, Cella)
                TR.Cells.Add(Cella)
                Cella = New TableCell
                Cella.Width = Unit.Percentage(20)
                TR.Cells.Add(Cella)
                Tabella.Rows.Add(TR)
            End If


            TR = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.Text = "&nbsp;"
            TR.Cells.Add(Cella)
            Tabella.Rows.Add(TR)
            TR = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As HtmlInputButton = New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            ' "&confermato=true" is appended after the final +' of MyUrl, so it lands inside the
            ' reopened string literal. It is the only difference between this request and the
            ' refresh requests.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportlineaprod');DeActivateFunctionKeyList('toolwindowreportlineaprod');AjaxExecute('" & MyUrl & "&confermato=true','" & ValoreRichiestaJs("container2") & "','POST','windowreportlineaprod');")
            Cella.Controls.Add(ButtonConferma)
            TR.Cells.Add(Cella)
            Tabella.Rows.Add(TR)
            CellPrincipale.Controls.Add(Tabella)
            TRTutto.Cells.Add(CellPrincipale)
            Tutto.Rows.Add(TRTutto)
            Window.Controls.Add(Tutto)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' A State of 0 is ConnectionState.Closed. This covers the exception path, where the
            ' Close above was skipped.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Appends a grid to CellPrincipale. The grid has a header row, one row per dt_ordprz_detreport
    ''' record of the selected line with a delete button, and a final input row with an add button.
    ''' Every button posts the full dialog state, so the dialog re-renders with the same selections
    ''' after the change.
    ''' </summary>
    Private Sub GeneraWindowReportLineaProduzione_Tabella_DettagliReport(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef CellPrincipale As TableCell)
        Try
            Dim TableDettagli As Table = New Table
            TableDettagli.CssClass = "CoolGridSmall"

            Dim TRDettagli As TableRow = New TableRow
            TRDettagli.CssClass = "HeaderRow"
            Dim CellaDett As TableHeaderCell = New TableHeaderCell
            CellaDett.Width = Unit.Pixel(250)
            CellaDett.Text = "Descrizione"
            TRDettagli.Cells.Add(CellaDett)
            CellaDett = New TableHeaderCell
            CellaDett.Width = Unit.Pixel(280)
            CellaDett.Text = "Filtro"
            TRDettagli.Cells.Add(CellaDett)
            CellaDett = New TableHeaderCell
            CellaDett.Width = Unit.Pixel(20)
            CellaDett.Text = ""
            TRDettagli.Cells.Add(CellaDett)
            TableDettagli.Rows.Add(TRDettagli)
            Dim CellaDettaglio As TableCell
            Dim IconButton As HtmlInputButton
            Dim MyUrl As String = ""
            ' ODBC uses positional ? markers, so only the order of the added parameters matters,
            ' not the name "@LINEAPRODUZIONE".
            Dim cmd As String = "SELECT * FROM dt_ordprz_detreport WHERE LINEAPRODUZIONE=?"
            Dim DBDetAdapter As System.Data.Odbc.OdbcDataAdapter = New System.Data.Odbc.OdbcDataAdapter(cmd, DBData)
            ' With no line selected, the parameter is an empty string and the query matches only
            ' rows whose LINEAPRODUZIONE is empty.
            DBDetAdapter.SelectCommand.Parameters.AddWithValue("@LINEAPRODUZIONE", Request("cercalineaproduzione") & "")
            Dim DBDetDataSet As DataTable = New DataTable
            DBDetAdapter.Fill(DBDetDataSet)
            For Each riga As DataRow In DBDetDataSet.Rows
                TRDettagli = New TableRow
                CellaDettaglio = New TableCell
                ' Cell Text is written out without encoding, so the stored values are HTML-encoded
                ' here.
                CellaDettaglio.Text = System.Web.HttpUtility.HtmlEncode(riga("DESCRIZIONE") & "")
                TRDettagli.Cells.Add(CellaDettaglio)

                CellaDettaglio = New TableCell
                CellaDettaglio.Text = System.Web.HttpUtility.HtmlEncode(riga("FILTRO") & "")
                TRDettagli.Cells.Add(CellaDettaglio)


                CellaDettaglio = New TableCell
                IconButton = New HtmlInputButton
                IconButton.Attributes.Add("class", "ButtonDelete")
                MyUrl = "app=" & ValoreRichiestaJs("app")
                MyUrl = MyUrl & "&page=" & ValoreRichiestaJs("page")
                MyUrl &= "&azione=eliminadettreportsb"
                MyUrl = MyUrl & "&opzionestampa='+CheckedDataToString('" & Me.ClientID & "_CellOpzioneStampa','value')+'"
                MyUrl = MyUrl & "&anno='+ encodeURIComponent($('" & Me.ClientID & "_DropAnno').value)+'"
                MyUrl = MyUrl & "&settimana='+ encodeURIComponent($('" & Me.ClientID & "_DropSettimana').value)+'"

                ' CHIAVE identifies which detail row the eliminadettreportsb request targets.
                MyUrl &= "&chiavedett=" & riga("CHIAVE")
                MyUrl = MyUrl & "&cercalineaproduzione='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaLineaProduzione_Hidden').value)+'"
                If MOSTRA_COMMESSA Then
                    MyUrl = MyUrl & "&cercacommessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCommessa_Hidden').value)+'"
                End If

                GeneraUrl(MyUrl, True, False, False)
                IconButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportlineaprod');DeActivateFunctionKeyList('toolwindowreportlineaprod');AjaxExecute('" & MyUrl & "','" & ValoreRichiestaJs("container2") & "','POST','windowreportlineaprod');")
                CellaDettaglio.Controls.Add(IconButton)
                TRDettagli.Cells.Add(CellaDettaglio)

                TableDettagli.Rows.Add(TRDettagli)
            Next
            TRDettagli = New TableRow
            CellaDettaglio = New TableCell
            Dim CtrlText As TextBox = New TextBox
            ' TextDescrizione and TextFiltro are read by id in the add button's URL, so those IDs
            ' must stay in step with it.
            CtrlText.ID = "TextDescrizione"
            CtrlText.Width = Unit.Percentage(90)
            CtrlText.CssClass = "InputWhite"
            CellaDettaglio.Controls.Add(CtrlText)
            TRDettagli.Cells.Add(CellaDettaglio)

            CellaDettaglio = New TableCell
            CtrlText = New TextBox
            CtrlText.ID = "TextFiltro"
            CtrlText.Width = Unit.Percentage(90)
            CtrlText.CssClass = "InputWhite"
            CellaDettaglio.Controls.Add(CtrlText)
            TRDettagli.Cells.Add(CellaDettaglio)


            CellaDettaglio = New TableCell
            IconButton = New HtmlInputButton
            IconButton.Attributes.Add("class", "ButtonAdd")
            MyUrl = "app=" & ValoreRichiestaJs("app")
            MyUrl = MyUrl & "&page=" & ValoreRichiestaJs("page")
            MyUrl &= "&azione=inseriscidettreportsb"
            MyUrl = MyUrl & "&opzionestampa='+CheckedDataToString('" & Me.ClientID & "_CellOpzioneStampa','value')+'"
            MyUrl = MyUrl & "&anno='+ encodeURIComponent($('" & Me.ClientID & "_DropAnno').value)+'"
            MyUrl = MyUrl & "&settimana='+ encodeURIComponent($('" & Me.ClientID & "_DropSettimana').value)+'"
            ' Description and filter are read from the text boxes at click time and URI-encoded
            ' into the request.
            MyUrl = MyUrl & "&descrizione='+ encodeURIComponent($('" & Me.ClientID & "_TextDescrizione').value)+'"
            MyUrl = MyUrl & "&filtro='+ encodeURIComponent($('" & Me.ClientID & "_TextFiltro').value)+'"
            MyUrl = MyUrl & "&cercalineaproduzione='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaLineaProduzione_Hidden').value)+'"
            If MOSTRA_COMMESSA Then
                MyUrl = MyUrl & "&cercacommessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCommessa_Hidden').value)+'"
            End If

            GeneraUrl(MyUrl, True, False, False)
            IconButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportlineaprod');DeActivateFunctionKeyList('toolwindowreportlineaprod');AjaxExecute('" & MyUrl & "','" & ValoreRichiestaJs("container2") & "','POST','windowreportlineaprod');")
            CellaDettaglio.Controls.Add(IconButton)
            TRDettagli.Cells.Add(CellaDettaglio)
            TableDettagli.Rows.Add(TRDettagli)


            CellPrincipale.Controls.Add(TableDettagli)
        Catch ex As Exception
            ' The grid is added to the cell only at the end, so after an error the cell stays
            ' empty.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes a request value for use inside a JavaScript string literal. A missing parameter
    ''' gives an empty string.
    ''' </summary>
    Private Function ValoreRichiestaJs(ByVal Nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Request(Nome) & "")
    End Function

    ''' <summary>
    ''' Adds the dialog's header table: an icon div whose class combines IconDivSmall with
    ''' Login.Icona, followed by the localized explanation text.
    ''' </summary>
    Private Sub GeneraWindowReportLineaProduzione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As Table = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3
            Dim TR As TableRow = New TableRow
            Dim Cella As TableCell = New TableCell
            Cella.Width = Unit.Pixel(80)
            Dim Div As HtmlGenericControl = New HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDivSmall " & Login.Icona)
            Cella.Controls.Add(Div)
            TR.Cells.Add(Cella)
            Cella = New TableCell
            If Language.ContainsKey("spiegazionereportlineaprod") Then
                Cella.Text = Language("spiegazionereportlineaprod")
            Else
                Cella.Text = "spiegazionereportlineaprod"
            End If
            TR.Cells.Add(Cella)
            Tabella.Rows.Add(TR)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
