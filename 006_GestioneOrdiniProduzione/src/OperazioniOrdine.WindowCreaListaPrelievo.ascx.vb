' Builds the window for creating a pick list from production orders. The entry sub works out the
' reference week, the reference day and the set of plants from the request, the configuration and
' the database. It then adds a toolbar, a filter header and a scrolling table to the window, in
' that order. The toolbar and the header carry the same reload request, whose quoted parts splice
' in the current client-side filter values at click time, so each refresh posts the filters back
' to be read again from Request. The week box and the date picker clear each other on the client,
' so only one of the two date sources reaches the server's priority order.
Imports System.Data.Odbc
Imports ControlliGrafici
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dizionari"
#End Region

    'Mettere una variabile booleana per decidere se mostrare o meno delle feature gatate dall'area Aziende
    'In modo da togliere il codice specifico e aarrivare all'eliminazione delle Aree Aziende.
    ''' <summary>
    ''' Builds the pick-list window from the request filters, using one connection shared with the
    ''' body builder. Errors are logged and not rethrown, so a failure leaves the window partly
    ''' built.
    ''' </summary>
    Private Sub GeneraWindowCreaListaPrelievo_Tabella(ByRef Window As WebWindow.WebWindow)
        ' The connection is declared outside the Try so the Finally block can still close it when
        ' opening or any later step fails.
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' The scroll table is created here but added to the window only after the toolbar and
            ' the filter header, so it renders below them.
            Dim CreaListaPrelievoScroll_Tabella As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollcrealistaprelievo", 367, True, Window.Width, True, True)

            Dim SettimanaSel As Integer = 0
            Dim GiornoSel As New DateTime

            ' Date source priority: an explicit week, then an explicit day, then the configured
            ' day offset, then ten days ahead. An explicit week is resolved within the current
            ' year; the others within the year of the day they fall on.
            If (Request("cercasettimana") IsNot Nothing AndAlso Request("cercasettimana").Trim() <> "") Then
                SettimanaSel = Integer.Parse(Request("cercasettimana"))
                ' The year comes from today's date, not from the week number, so an explicit week
                ' is always resolved in the current calendar year.
                GiornoSel = Utility.GetFirstDayOfWeek(Date.Now.Year, SettimanaSel)
            ElseIf Utility.IsDate(Request("cercagiorno") & "") Then
                ' cercagiorno arrives as eight digits in yyyyMMdd form, as built by the reload
                ' request; it is read as an integer both for the week number and for the date
                ' parse.
                SettimanaSel = Utility.WeekOfYear(Integer.Parse(Request("cercagiorno")))
                Dim DateProvider As New Globalization.DateTimeFormatInfo
                GiornoSel = DateTime.ParseExact(Integer.Parse(Request("cercagiorno")), "yyyyMMdd", DateProvider)
            Else
                If ListaParametriMaga.ContainsKey("AGGGIORNILISTPREL_ORDPRZ") AndAlso ListaParametriMaga("AGGGIORNILISTPREL_ORDPRZ") IsNot Nothing AndAlso ListaParametriMaga("AGGGIORNILISTPREL_ORDPRZ").Trim <> "" Then
                    ' The parameter holds a number of days added to now, converted with CDbl so it
                    ' may be fractional; for example, a value of 7 picks the week of the same
                    ' weekday one week later.
                    Dim GiornoOffset As DateTime = Date.Now.AddDays(CDbl(ListaParametriMaga("AGGGIORNILISTPREL_ORDPRZ").Trim))
                    SettimanaSel = Utility.WeekOfYear(GiornoOffset)
                    ' A late-December day can fall in week 1 of the following year; for example,
                    ' an offset day of 30 December with week 1 is resolved against the next year
                    ' rather than the start of the current one.
                    GiornoSel = Utility.GetFirstDayOfWeek(If(SettimanaSel = 1 AndAlso GiornoOffset.Month = 12, GiornoOffset.Year + 1, GiornoOffset.Year), SettimanaSel)
                Else
                    ' Without the parameter the offset defaults to ten days ahead, with the same
                    ' year correction.
                    Dim GiornoOffset As DateTime = Date.Now.AddDays(10)
                    SettimanaSel = Utility.WeekOfYear(GiornoOffset)
                    GiornoSel = Utility.GetFirstDayOfWeek(If(SettimanaSel = 1 AndAlso GiornoOffset.Month = 12, GiornoOffset.Year + 1, GiornoOffset.Year), SettimanaSel)
                End If
            End If
            ' The shift applies to every date source, so the header and the body both receive a
            ' day five days after the resolved one; for example, a resolved 3rd becomes the 8th.
            GiornoSel = GiornoSel.AddDays(5)

            'impianto selezionato 
            Dim ImpiantiSel As String = ""
            ' Plant priority: the explicit request value, then the configured default, then all
            ' plants of a requested production line, then all plants of a requested order's line.
            ' With none of these ImpiantiSel stays empty.
            If (Request("cercaimpianto") IsNot Nothing AndAlso Request("cercaimpianto").Trim() <> "") Then
                ImpiantiSel = Request("cercaimpianto")
            ElseIf (ListaFunzioni.ContainsKey("IMPIANTOSELDEFAULT") AndAlso ListaFunzioni("IMPIANTOSELDEFAULT") IsNot Nothing AndAlso ListaFunzioni("IMPIANTOSELDEFAULT") <> "") Then
                ImpiantiSel = ListaFunzioni("IMPIANTOSELDEFAULT")
            ElseIf (Request("cercalineaproduzione") IsNot Nothing AndAlso Request("cercalineaproduzione").Trim() <> "") Then
                Dim ContatoreImpianti As Integer = 0
                'recuperiamo gli impianti della linea
                Dim SqlQuery As String = "SELECT DISTINCT CODICE FROM an_prz_impianti WHERE CONCAT(',',LINEAPRODUZIONE,',') LIKE '%," & Utility.ValidateString(Request("cercalineaproduzione"), TelnoVan.TelnoVan.MatchType.Exact) & ",%'"
                Dim daListaImpianti As New OdbcDataAdapter(SqlQuery, Connessione)
                Dim dtListaImpianti As New DataTable
                daListaImpianti.Fill(dtListaImpianti)
                ' Each code is appended with a trailing comma, so plants A1 and B2 give "A1,B2,".
                Dim drListaImpianti As IDataReader = dtListaImpianti.CreateDataReader
                While drListaImpianti.Read()
                    ImpiantiSel &= drListaImpianti("CODICE") & ","
                End While
                drListaImpianti.Close()

                ' Trimming removes the outer commas, giving "A1,B2"; with no rows the result stays
                ' empty.
                ImpiantiSel = ImpiantiSel.Trim(",")

            ElseIf (Request("chiaveordine") IsNot Nothing AndAlso Request("chiaveordine").Trim() <> "") Then
                'Recupero l'ordine 
                Dim RecOrd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, CInt(Request("chiaveordine")))
                ' A missing order raises an error that the Catch only logs, so nothing further is
                ' added to the window.
                If RecOrd.Chiave <= 0 Then : Throw New Exception("er_RecuperaRigaOrdineProduzione") : End If
                Dim ContatoreImpianti As Integer = 0
                'recuperiamo gli impianti della linea
                Dim SqlQuery As String = "SELECT DISTINCT CODICE FROM an_prz_impianti WHERE CONCAT(',',LINEAPRODUZIONE,',') LIKE CONCAT('%,', ?, ',%')"
                Dim daListaImpianti As New OdbcDataAdapter(SqlQuery, Connessione)
                ' Concatenating an empty string turns a Nothing line into an empty parameter
                ' value.
                daListaImpianti.SelectCommand.Parameters.AddWithValue("@LineaProduzione", RecOrd.LineaProduzione & "")
                Dim dtListaImpianti As New DataTable
                daListaImpianti.Fill(dtListaImpianti)
                Dim drListaImpianti As IDataReader = dtListaImpianti.CreateDataReader
                While drListaImpianti.Read()
                    ImpiantiSel &= drListaImpianti("CODICE") & ","
                End While
                drListaImpianti.Close()

                ImpiantiSel = ImpiantiSel.Trim(",")
            End If

            ' The three builders receive the resolved values; they re-read the request only for
            ' the values they echo into the reload request.
            GeneraWindowCreaListaPrelievo_Tabella_ToolBar(Window, ImpiantiSel)

            GeneraWindowCreaListaPrelievo_Tabella_Intestazione(Window, SettimanaSel, GiornoSel, ImpiantiSel)

            CreaListaPrelievoScroll_Tabella.Header = GeneraWindowCreaListaPrelievo_Tabella_Header()
            ' The body shares the open connection, so it must be built before the connection is
            ' closed below.
            CreaListaPrelievoScroll_Tabella.Body = GeneraWindowCreaListaPrelievo_Tabella_Body(Connessione, GiornoSel, ImpiantiSel)

            Window.Controls.Add(CreaListaPrelievoScroll_Tabella)

            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Runs on both success and failure; the state check avoids a second close after the
            ' normal path.
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds the toolbar with a confirm button that reposts every filter plus the checked rows and
    ''' marks the request as a preview. The toolbar itself is added even when it has no button.
    ''' </summary>
    Private Sub GeneraWindowCreaListaPrelievo_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow, ImpiantiSel As String)
        Try
            'aggiungiamo la toolbar
            Dim ToolBarCrealistaprelievo1 As New ToolBar(Login, "toolwindowcrealistaprelievo", False)
            Dim TextConferma As String = ""

            Dim AzioneRicarica As String = ""
            'evitiamo di mostrare il bottone se non abbiamo selezionato l'impianto
            If TelnoVan.Extensions.StringExtensions.IsNotEmpty(ImpiantiSel) Then
                ' Values known on the server are URL-escaped now. Each part below closes the
                ' JavaScript string literal with a quote, concatenates a client-side expression
                ' evaluated on click, and reopens the literal, because the whole string is placed
                ' inside single quotes in AjaxExecute.
                AzioneRicarica = "app=" & Uri.EscapeDataString(Request("app") & "")
                AzioneRicarica &= "&page=" & Uri.EscapeDataString(Request("page") & "")
                AzioneRicarica &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
                AzioneRicarica &= "&cercaimpianto='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaImpianto_Hidden').value)+'"
                AzioneRicarica &= "&cercasettimana='+encodeURIComponent($('" & Me.ClientID & "_TextCercaSettimana').value)+'"
                ' Rebuilds the day from the three date picker fields padded to 4, 2 and 2 digits;
                ' year 2024, month 3 and day 5 give 20240305, the yyyyMMdd form parsed on the
                ' server.
                AzioneRicarica &= "&cercagiorno='+ PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Giorno').value, 2) +'"
                If (MOSTRA_COMMESSA) Then
                    AzioneRicarica &= "&filtrocommessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCommessa_Hidden').value)+'"
                End If
                ' Sends the selection from the list table's rows named programmi, the same name
                ' that the header's select and deselect buttons act on.
                AzioneRicarica &= "&programmi='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TableCreaListaPrelievo','programmi')) + '"
                ' The checkbox state travels as true or false, which the filter header reads back
                ' with Boolean.TryParse.
                AzioneRicarica &= "&raggruppalista='+ encodeURIComponent($('" & Me.ClientID & "_CheckRaggruppaLista').checked)+'"
                GeneraUrl(AzioneRicarica, True, True, False)

                If Language.ContainsKey("conferma") Then TextConferma = Language("conferma") Else TextConferma = "conferma"

                ' Appended after GeneraUrl, so only the confirm button carries the preview flag,
                ' while the header's search controls reload without it.
                AzioneRicarica &= "&confermato=preview"
                ' The container name from the request is JavaScript-encoded because it is placed
                ' inside a single-quoted string in the handler.
                ToolBarCrealistaprelievo1.AddButton("DeActivateActionKeyList('windowcrealistaprelievo');DeActivateFunctionKeyList('toolwindowcrealistaprelievo');AjaxExecute('" & AzioneRicarica & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowcrealistaprelievo');", "ButtonTick", TextConferma, KeyboardManager.KeyboardButtonsFunction.None)

            End If
            Window.Controls.Add(ToolBarCrealistaprelievo1)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a one-row title table holding an icon cell, the localized title and a wide cell that
    ''' contains the filter table.
    ''' </summary>
    Private Sub GeneraWindowCreaListaPrelievo_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, SettimanaSel As Integer, GiornoSel As DateTime, ImpiantiSel As String)
        Try
            Dim TableIntest1 As New Table
            TableIntest1.CssClass = "WhiteTable"
            TableIntest1.Width = Unit.Percentage(100)
            TableIntest1.CellPadding = 3
            TableIntest1.CellSpacing = 3

            Dim RigaIntest1 As New TableRow
            Dim CellaIntest11 As New TableCell : CellaIntest11.Width = Unit.Pixel(60)
            Dim IconaIntest11 As New HtmlGenericControl("DIV")
            IconaIntest11.Attributes.Add("Class", "IconDiv Scatolone")
            CellaIntest11.Controls.Add(IconaIntest11)
            RigaIntest1.Cells.Add(CellaIntest11)
            Dim CellaIntest12 As New TableCell : CellaIntest12.CssClass = "BlueCell"
            ' Each Language lookup falls back to the key itself when the translation is missing,
            ' and the same pattern is used for every label below.
            If Language.ContainsKey("crealistaprelievo") Then : CellaIntest12.Text = Language("crealistaprelievo") : Else : CellaIntest12.Text = "crealistaprelievo" : End If
            RigaIntest1.Cells.Add(CellaIntest12)

            Dim CellaIntest13 As New TableCell : CellaIntest13.Width = Unit.Pixel(760)
            ' The filter table receives the resolved week, day and plants, so its controls show
            ' the values actually used for the list.
            CellaIntest13.Controls.Add(GeneraWindowCreaListaPrelievo_Tabella_Intestazione_Filtri(SettimanaSel, GiornoSel, ImpiantiSel))

            RigaIntest1.Cells.Add(CellaIntest13)
            TableIntest1.Rows.Add(RigaIntest1)

            Window.Controls.Add(TableIntest1)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the filter table. Its reload request repeats the toolbar's without the row selection
    ''' and the preview flag, so searching refreshes the list without confirming it.
    ''' </summary>
    Private Function GeneraWindowCreaListaPrelievo_Tabella_Intestazione_Filtri(SettimanaSel As Integer, GiornoSel As DateTime, Impianti As String) As Table
        Try
            Dim AzioneRicarica As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            AzioneRicarica &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            AzioneRicarica &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            AzioneRicarica &= "&cercaimpianto='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaImpianto_Hidden').value)+'"
            If (MOSTRA_COMMESSA) Then
                AzioneRicarica &= "&filtrocommessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCommessa_Hidden').value)+'"
            End If
            AzioneRicarica &= "&cercasettimana='+encodeURIComponent($('" & Me.ClientID & "_TextCercaSettimana').value)+'"
            AzioneRicarica &= "&cercagiorno='+ PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataCercaGirno_Giorno').value, 2) +'"
            AzioneRicarica &= "&raggruppalista='+ encodeURIComponent($('" & Me.ClientID & "_CheckRaggruppaLista').checked)+'"
            GeneraUrl(AzioneRicarica, True, True, False)


            Dim TableIntest2 As New Table
            TableIntest2.CssClass = "WhiteTable"
            TableIntest2.CellPadding = 0
            TableIntest2.CellSpacing = 0

            Dim RigaIntest2_1 As New TableRow

            ' The checkbox cell spans all filter rows: three, or four when the order-group row is
            ' shown. The rows below it therefore start to its right.
            Dim CellaIntest2_111 As New TableCell : CellaIntest2_111.Width = Unit.Pixel(380) : CellaIntest2_111.RowSpan = If(MOSTRA_COMMESSA, 4, 3)


            Dim CheckIntest2_1111 As New CheckBox
            CheckIntest2_1111.ID = "CheckRaggruppaLista"

            Dim blockEdit As Boolean = False
            ' When this parameter is true the grouping checkbox is forced on and locked. A value
            ' that is not a boolean makes Boolean.Parse throw, which is logged and makes the
            ' function return Nothing.
            If (ListaParametriMaga.ContainsKey("CONFERMALISTA_AGGIORNADISTINTAPROD") AndAlso ListaParametriMaga("CONFERMALISTA_AGGIORNADISTINTAPROD") IsNot Nothing AndAlso ListaParametriMaga("CONFERMALISTA_AGGIORNADISTINTAPROD").Trim <> "") Then
                blockEdit = Boolean.Parse(ListaParametriMaga("CONFERMALISTA_AGGIORNADISTINTAPROD"))
            End If
            If (blockEdit) Then
                CheckIntest2_1111.Checked = True
                CheckIntest2_1111.Enabled = False
            Else
                'gestire con le url
                If Request("raggruppalista") Is Nothing Then
                    ' On the first load the default comes from DEFCREALISTASINGOLOORD. Checked is
                    ' passed ByRef and written back, so a missing or unparsable value leaves the
                    ' box unchecked.
                    Boolean.TryParse(TelnoVan.Extensions.DictionaryExtensions.GetString(ListaParametri, "DEFCREALISTASINGOLOORD", Nothing) & "", CheckIntest2_1111.Checked)
                Else
                    ' On reloads the posted value wins, which keeps the user's choice across
                    ' refreshes.
                    Boolean.TryParse(Request("raggruppalista") & "", CheckIntest2_1111.Checked)
                End If

            End If
            CheckIntest2_1111.Text = If(Language.ContainsKey("crealistapersingoloordine"), Language("crealistapersingoloordine"), "crealistapersingoloordine")
            CellaIntest2_111.Controls.Add(CheckIntest2_1111)
            RigaIntest2_1.Cells.Add(CellaIntest2_111)

            TableIntest2.Rows.Add(RigaIntest2_1)

            Dim RigaIntest2_2 As New TableRow

            Dim CellaIntest2_121 As New TableCell : CellaIntest2_121.Width = Unit.Pixel(80) : CellaIntest2_121.CssClass = "BlueCell" : If Language.ContainsKey("settimana") Then : CellaIntest2_121.Text = Language("settimana") : Else : CellaIntest2_121.Text = "settimana" : End If : RigaIntest2_2.Cells.Add(CellaIntest2_121)
            Dim CellaIntest2_122 As New TableCell : CellaIntest2_122.Width = Unit.Pixel(80)
            Dim TextCerca2_1221 As New TextBox
            TextCerca2_1221.ID = "TextCercaSettimana"
            TextCerca2_1221.Width = Unit.Percentage(90)
            TextCerca2_1221.CssClass = "InputWhite"
            TextCerca2_1221.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            ' Changing the week resets the date picker fields to zero and empties its hidden
            ' value, so the next reload sends no valid day and the week is used.
            TextCerca2_1221.Attributes.Add("onchange", "$('" & Me.ClientID & "_SelDataCercaGirno_Anno').value='0';$('" & Me.ClientID & "_SelDataCercaGirno_Mese').value='0';$('" & Me.ClientID & "_SelDataCercaGirno_Giorno').value='0';$('" & Me.ClientID & "_SelDataCercaGirno_Hidden').value='';")
            ' Shows the resolved week, which is filled even when the date came from a day or from
            ' an offset.
            TextCerca2_1221.Text = SettimanaSel
            CellaIntest2_122.Controls.Add(TextCerca2_1221)
            RigaIntest2_2.Cells.Add(CellaIntest2_122)

            Dim CellaIntest2_123 As New TableCell : CellaIntest2_123.Width = Unit.Pixel(80) : CellaIntest2_123.CssClass = "BlueCell" : If Language.ContainsKey("giorno") Then : CellaIntest2_123.Text = Language("giorno") : Else : CellaIntest2_123.Text = "giorno" : End If : RigaIntest2_2.Cells.Add(CellaIntest2_123)
            Dim CellaIntest2_124 As New TableCell : CellaIntest2_124.Width = Unit.Pixel(120)
            Dim DateCerca2_1241 As New SelezionaData.SelezionaData(Login, "SelDataCercaGirno", Me.ClientID & "_Container5", False)
            DateCerca2_1241.Width = Unit.Percentage(90)
            ' Changing the year empties the week box; because the server prefers a week over a
            ' day, the picked date would otherwise be ignored.
            DateCerca2_1241.OnChangeYear = "$('" & Me.ClientID & "_TextCercaSettimana').value='';"
            CellaIntest2_124.Controls.Add(DateCerca2_1241)
            RigaIntest2_2.Cells.Add(CellaIntest2_124)

            Dim CellaIntest2_125 As New TableCell : CellaIntest2_125.Width = Unit.Pixel(20)
            Dim ButtonCerca2_1251 As New HtmlInputButton
            ButtonCerca2_1251.ID = "ButtonCercaCarico"
            ButtonCerca2_1251.Attributes.Add("class", "ButtonSearch")
            ' The search button and both popups post the same reload request into the container
            ' named by container2.
            ButtonCerca2_1251.Attributes.Add("onclick", "DeActivateActionKeyList('windowcrealistaprelievo');DeActivateFunctionKeyList('toolwindowcrealistaprelievo');AjaxExecute('" & AzioneRicarica & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowcrealistaprelievo');")
            CellaIntest2_125.Controls.Add(ButtonCerca2_1251)
            RigaIntest2_2.Cells.Add(CellaIntest2_125)

            TableIntest2.Rows.Add(RigaIntest2_2)

            Dim RigaIntest2_3 As New TableRow

            Dim CellaIntest2_131 As New TableCell : CellaIntest2_131.CssClass = "BlueCell" : If Language.ContainsKey("impianto") Then : CellaIntest2_131.Text = Language("impianto") : Else : CellaIntest2_131.Text = "impianto" : End If : RigaIntest2_3.Cells.Add(CellaIntest2_131)
            Dim CellaIntest2_132 As New TableCell : CellaIntest2_132.ColumnSpan = 4

            Dim RicercaCercaImpianto1321 As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaImpianto", "an_prz_impianti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaCercaImpianto1321.Width = Unit.Percentage(90)
            ' Multiple selection produces the comma-separated plant list that the server reads
            ' from cercaimpianto.
            RicercaCercaImpianto1321.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If ((Impianti IsNot Nothing AndAlso Impianti.Trim() <> "")) Then

                RicercaCercaImpianto1321.Value = Impianti
            End If
            ' The filter starts empty and stays so when the user may see all lines.
            RicercaCercaImpianto1321.Filter = ""

            ' AndAlso binds tighter than OrElse, so either flag set to true skips the line
            ' restriction. A present key with non-boolean text makes Boolean.Parse throw.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE") & "") OrElse
                ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZATUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATEVISUALIZZATUTTE") & "") Then
                ' pass
            ElseIf (ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso (ListaFunzioni("LINEEAUTORIZZATE") & "").Trim() <> "") OrElse
                (ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso (ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") & "").Trim() <> "") Then
                Dim filtroLineaAutorizzate As String = ""
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Then
                    ' Each non-empty line adds an OR clause; "L1,L2" gives "(LINEAPRODUZIONE
                    ' LIKE'%L1%' OR LINEAPRODUZIONE LIKE'%L2%')" once the trailing OR is removed.
                    For Each linea As String In ListaFunzioni("LINEEAUTORIZZATE").ToString().Split(",")
                        If linea Is Nothing OrElse linea.Trim() = "" Then Continue For
                        filtroLineaAutorizzate &= "LINEAPRODUZIONE LIKE'%" & linea & "%' OR "
                    Next
                End If
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") Then
                    For Each linea As String In ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA").ToString().Split(",")
                        If linea Is Nothing OrElse linea.Trim() = "" Then Continue For
                        filtroLineaAutorizzate &= "LINEAPRODUZIONE LIKE'%" & linea & "%' OR "
                    Next
                End If
                If filtroLineaAutorizzate.EndsWith(" OR ") Then
                    ' Drops the four characters of the last " OR " so the parenthesised condition
                    ' is complete.
                    filtroLineaAutorizzate = filtroLineaAutorizzate.Remove(filtroLineaAutorizzate.Length - 4, 4)
                End If
                RicercaCercaImpianto1321.Filter = "(" & filtroLineaAutorizzate & ")"
            Else
                ' With no all-lines flag and no authorized lines, the popup is restricted to rows
                ' whose CODICE equals an empty string.
                RicercaCercaImpianto1321.Filter = "CODICE=''"
            End If

            RicercaCercaImpianto1321.OnChangeValue = "DeActivateActionKeyList('windowcrealistaprelievo');DeActivateFunctionKeyList('toolwindowcrealistaprelievo');AjaxExecute('" & AzioneRicarica & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowcrealistaprelievo');"
            CellaIntest2_132.Controls.Add(RicercaCercaImpianto1321)
            RigaIntest2_3.Cells.Add(CellaIntest2_132)

            TableIntest2.Rows.Add(RigaIntest2_3)

            If MOSTRA_COMMESSA Then
                Dim RigaIntest2_4 As New TableRow

                Dim CellaIntest2_141 As New TableCell : CellaIntest2_141.CssClass = "BlueCell"
                If Language.ContainsKey("commessa") Then : CellaIntest2_141.Text = Language("commessa") : Else : CellaIntest2_141.Text = "commessa" : End If : RigaIntest2_4.Cells.Add(CellaIntest2_141)
                Dim CellaIntest2_142 As New TableCell : CellaIntest2_142.ColumnSpan = 4

                Dim RicercaIntest2_1421 As New PopUpRicerca.PopupRicerca(Login, "RicercaCommessa", "dt_commes", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                RicercaIntest2_1421.Width = Unit.Percentage(90)
                ' The order-group value is taken trimmed from the request and is empty when
                ' absent.
                RicercaIntest2_1421.Value = If(Request("filtrocommessa") Is Nothing, "", Request("filtrocommessa").Trim())
                RicercaIntest2_1421.Filter = ""
                RicercaIntest2_1421.OnChangeValue = "DeActivateActionKeyList('windowcrealistaprelievo');DeActivateFunctionKeyList('toolwindowcrealistaprelievo');AjaxExecute('" & AzioneRicarica & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowcrealistaprelievo');"
                CellaIntest2_142.Controls.Add(RicercaIntest2_1421)
                RigaIntest2_4.Cells.Add(CellaIntest2_142)

                TableIntest2.Rows.Add(RigaIntest2_4)
            End If

            Return TableIntest2

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the caller receives Nothing in place of the filter table.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the fixed column header. The widths total 100 percent: 18+9+9+8+4+4+10+8+8+17+5 with
    ''' the order-group column, or 21+9+10+4+4+10+8+8+21+5 without it.
    ''' </summary>
    Private Function GeneraWindowCreaListaPrelievo_Tabella_Header() As Table
        Try
            Dim TableTabella_Header As New Table
            TableTabella_Header.CssClass = "CoolGrid"
            TableTabella_Header.Width = Unit.Percentage(100)
            TableTabella_Header.CellPadding = 0
            TableTabella_Header.CellSpacing = 0

            Dim RigaTabella_Header_Testata As New TableRow : RigaTabella_Header_Testata.CssClass = "HeaderRow"

            Dim CellaTabella_Header_Testata1 As New TableHeaderCell
            CellaTabella_Header_Testata1.CssClass = "BlueCell"
            ' The product column narrows from 21 to 18 percent to make room for the order-group
            ' column.
            CellaTabella_Header_Testata1.Width = If(MOSTRA_COMMESSA, Unit.Percentage(18), Unit.Percentage(21))
            If Language.ContainsKey("prodotto") Then : CellaTabella_Header_Testata1.Text = Language("prodotto") : Else : CellaTabella_Header_Testata1.Text = "prodotto" : End If
            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata1)

            Dim CellaTabella_Header_Testata2 As New TableHeaderCell
            CellaTabella_Header_Testata2.CssClass = "BlueCell"
            CellaTabella_Header_Testata2.Width = Unit.Percentage(9)
            If Language.ContainsKey("ordine") Then : CellaTabella_Header_Testata2.Text = Language("ordine") : Else : CellaTabella_Header_Testata2.Text = "ordine" : End If
            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata2)

            If MOSTRA_COMMESSA Then
                Dim CellaTabella_Header_Testata3 As New TableHeaderCell
                CellaTabella_Header_Testata3.CssClass = "BlueCell"
                CellaTabella_Header_Testata3.Width = Unit.Percentage(9)
                If Language.ContainsKey("commessa") Then : CellaTabella_Header_Testata3.Text = Language("commessa") : Else : CellaTabella_Header_Testata3.Text = "commessa" : End If
                RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata3)
            End If

            Dim CellaTabella_Header_Testata4 As New TableHeaderCell
            CellaTabella_Header_Testata4.CssClass = "BlueCell"
            CellaTabella_Header_Testata4.Width = If(MOSTRA_COMMESSA, Unit.Percentage(8), Unit.Percentage(10))
            If Language.ContainsKey("dtconsegnarichiesta") Then : CellaTabella_Header_Testata4.Text = Language("dtconsegnarichiesta") : Else : CellaTabella_Header_Testata4.Text = "dtconsegnarichiesta" : End If
            ' The short label is the cell text and the full label its tooltip; the plant column
            ' does the same.
            If Language.ContainsKey("dataconsegnarichiesta") Then : CellaTabella_Header_Testata4.ToolTip = Language("dataconsegnarichiesta") : Else : CellaTabella_Header_Testata4.ToolTip = "dataconsegnarichiesta" : End If
            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata4)

            Dim CellaTabella_Header_Testata5 As New TableHeaderCell
            CellaTabella_Header_Testata5.CssClass = "BlueCell"
            CellaTabella_Header_Testata5.Width = Unit.Percentage(4)
            If Language.ContainsKey("impi") Then : CellaTabella_Header_Testata5.Text = Language("impi") : Else : CellaTabella_Header_Testata5.Text = "impi" : End If
            If Language.ContainsKey("impianto") Then : CellaTabella_Header_Testata5.ToolTip = Language("impianto") : Else : CellaTabella_Header_Testata5.ToolTip = "impianto" : End If
            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata5)

            Dim CellaTabella_Header_Testata6 As New TableHeaderCell
            CellaTabella_Header_Testata6.CssClass = "BlueCell"
            CellaTabella_Header_Testata6.Width = Unit.Percentage(4)
            CellaTabella_Header_Testata6.Text = "L."
            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata6)

            Dim CellaTabella_Header_Testata7 As New TableHeaderCell
            CellaTabella_Header_Testata7.CssClass = "BlueCell"
            CellaTabella_Header_Testata7.Width = Unit.Percentage(10)
            If Language.ContainsKey("turno") Then : CellaTabella_Header_Testata7.Text = Language("turno") : Else : CellaTabella_Header_Testata7.Text = "turno" : End If
            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata7)

            Dim CellaTabella_Header_Testata8 As New TableHeaderCell
            CellaTabella_Header_Testata8.Width = Unit.Percentage(8)
            CellaTabella_Header_Testata8.CssClass = "BlueCell"
            If Language.ContainsKey("quantita") Then : CellaTabella_Header_Testata8.Text = Language("quantita") : Else : CellaTabella_Header_Testata8.Text = "quantita" : End If
            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata8)

            Dim CellaTabella_Header_Testata9 As New TableHeaderCell
            CellaTabella_Header_Testata9.CssClass = "BlueCell textTruncate"
            CellaTabella_Header_Testata9.Width = Unit.Percentage(8)
            If Language.ContainsKey("qresidua") Then : CellaTabella_Header_Testata9.Text = Language("qresidua") : Else : CellaTabella_Header_Testata9.Text = "qresidua" : End If
            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata9)

            Dim CellaTabella_Header_Testata10 As New TableHeaderCell
            CellaTabella_Header_Testata10.CssClass = "BlueCell"
            CellaTabella_Header_Testata10.Width = If(MOSTRA_COMMESSA, Unit.Percentage(17), Unit.Percentage(21))
            If Language.ContainsKey("mancanti") Then : CellaTabella_Header_Testata10.Text = Language("mancanti") : Else : CellaTabella_Header_Testata10.Text = "mancanti" : End If
            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata10)

            Dim CellaTabella_Header_Testata11 As New TableHeaderCell : CellaTabella_Header_Testata11.CssClass = "BlueCell" : CellaTabella_Header_Testata11.Width = Unit.Percentage(5)
            Dim InputHeaderSel114 As New HtmlInputButton
            ' Select-all and deselect-all act on the list table's rows named programmi, the same
            ' set the confirm button sends.
            InputHeaderSel114.Attributes.Add("onclick", "CheckboxSelection(true,'" & Me.ClientID & "_TableCreaListaPrelievo','programmi','STW');")
            InputHeaderSel114.Attributes.Add("class", "ButtonCheck")
            CellaTabella_Header_Testata11.Controls.Add(InputHeaderSel114)

            InputHeaderSel114 = New HtmlInputButton
            InputHeaderSel114.Attributes.Add("onclick", "CheckboxSelection(false,'" & Me.ClientID & "_TableCreaListaPrelievo','programmi','STW');")
            InputHeaderSel114.Attributes.Add("class", "ButtonUncheck")
            CellaTabella_Header_Testata11.Controls.Add(InputHeaderSel114)

            RigaTabella_Header_Testata.Cells.Add(CellaTabella_Header_Testata11)

            TableTabella_Header.Rows.Add(RigaTabella_Header_Testata)
            Return TableTabella_Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' When building fails, the scroll table's header becomes Nothing.
            Return Nothing
        End Try
    End Function

End Class
