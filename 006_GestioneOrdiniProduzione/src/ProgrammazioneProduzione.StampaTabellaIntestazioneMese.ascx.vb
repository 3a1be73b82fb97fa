' Builds the header and calendar blocks of the production-scheduling page as server-side tables: a
' plant picker, a month or week navigator, simulation facts, a Monday-first weekday header and a
' six-week month grid. Every interactive element runs AjaxExecute with a query string made from
' the request's app and page plus an azione value, passed through GeneraUrl, and targets a
' container named in the request (container1 for the calendar, container2 for the overdue-plan
' details). Labels come from the Language dictionary and fall back to the key text when a key is
' missing. Each builder catches any exception, logs it with Login.Utente and returns Nothing, so
' callers must handle a Nothing table. After the grid is built, StampaTabella_Mese adds a script
' that makes the day lists whose keys were gathered in CurrChiaviString sortable and posts each
' drop back to the server.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan

Partial Public Class ProgrammazioneProduzione
    Inherits System.Web.UI.UserControl

    'Variabili di configurazione
    Dim ListaFunzioni As Dictionary(Of String, String)

#Region "Metodi di stampa pagina HTML"
    ''' <summary>
    ''' Builds a two-row block: an icon cell beside the localized page title, then the plant label
    ''' and a search popup whose change reloads the calendar table. The popup's Filter limits which
    ''' production lines the user can pick, based on ListaFunzioni.
    ''' </summary>
    Private Function StampaTabella_Intestazione_SelImpianto(ByRef DBData As OdbcConnection, ByVal Simulazione As PWKernel.FunzioniOrdiniProduzione.SimulazioneProgProd, ByVal DataSelezionata As DateTime) As WebControls.Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim myRow As TableRow
            Dim myRowCell As TableCell
            Dim myLabel As Label
            Dim TempString As String
            Dim myPopUpRicerca As PopUpRicerca.PopupRicerca

            'Riga Titolo
            myRow = New TableRow
            myRowCell = New TableCell
            ' RowSpan 2 keeps the icon beside both the title row and the plant row. Together with
            ' ColumnSpan 2 on the title cell, the table has three columns.
            myRowCell.RowSpan = 2
            myRowCell.Width = Unit.Pixel(90)

            Dim TempImg As New HtmlGenericControl("DIV")
            TempImg.Attributes.Add("Class", "IconDiv " & Login.Icona)
            myRowCell.Controls.Add(TempImg)

            myRow.Cells.Add(myRowCell)

            myRowCell = New TableCell
            myRowCell.CssClass = "BlueCell"
            myRowCell.ColumnSpan = 2
            ' Item would throw on a missing key, so the key is checked first; a missing
            ' translation shows as the key text itself.
            If Language.ContainsKey("intestazioneprogramprod") Then
                myRowCell.Text = Language.Item("intestazioneprogramprod")
            Else
                myRowCell.Text = "intestazioneprogramprod"
            End If
            myRow.Cells.Add(myRowCell)
            Tabella.Rows.Add(myRow)

            'Riga selezione impianto
            myRow = New TableRow
            myRowCell = New TableCell
            myRowCell.CssClass = "BlueCell"
            myRowCell.Width = Unit.Pixel(100)
            If Language.ContainsKey("impianto") Then
                myRowCell.Text = Language.Item("impianto")
            Else
                myRowCell.Text = "impianto"
            End If
            myRow.Cells.Add(myRowCell)
            myRowCell = New TableCell

            myPopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaImpiantoProd", "an_prz_impianti", Request.Item("container2"), Login.DBAziendaString, Application, Request.Item("container3"), False, Nothing)
            myPopUpRicerca.Width = Unit.Pixel(250)

            ' Boolean.Parse accepts only True or False text, in any letter case. Any other value
            ' throws, and the Catch logs it and returns Nothing. When the flag is true, Filter is
            ' left untouched and no line restriction applies.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni.Item("LINEEAUTORIZZATETUTTE")) Then
                'Non fare il filtro e passa tutte le linee
            Else
                ' Example: LINEEAUTORIZZATE = "L12,L13" yields (LINEAPRODUZIONE LIKE'%L12%' OR
                ' LINEAPRODUZIONE LIKE'%L13%'). The & "" turns a Nothing value into an empty
                ' string before Trim, so an absent or blank list falls to the Else branch.
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso (ListaFunzioni.Item("LINEEAUTORIZZATE") & "").Trim <> "" Then
                    'prendo parametro lista funzioni separato da virgola es: L12,L13
                    myPopUpRicerca.Filter &= "("
                    For Each El As String In ListaFunzioni.Item("LINEEAUTORIZZATE").ToString.Split(",")
                        ' The first term is recognized by Filter still being exactly "(", so no OR
                        ' is placed before it.
                        If myPopUpRicerca.Filter <> "(" Then myPopUpRicerca.Filter &= " OR "
                        ' Single quotes in each code are doubled before the code goes into the
                        ' quoted LIKE pattern.
                        myPopUpRicerca.Filter &= "LINEAPRODUZIONE LIKE'%" + El.Replace("'", "''") + "%'"
                    Next
                    myPopUpRicerca.Filter &= ")"
                Else
                    'utente senza parametro non vede nulla anche lui non programma
                    myPopUpRicerca.Filter = "LINEAPRODUZIONE=''"
                End If
            End If

            ' A non-blank impiantoprod in the request preselects that plant. Otherwise the popup
            ' keeps the value its constructor gave it.
            If (Request.Item("impiantoprod") & "").Trim <> "" Then
                myPopUpRicerca.Value = Request.Item("impiantoprod")
            End If

            ' app and page are URI-escaped, and & "" turns a missing request key into an empty
            ' value rather than Nothing.
            Dim CurrUrl As String = "app=" & Uri.EscapeDataString(Request.Item("app") & "")
            CurrUrl = CurrUrl & "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
            CurrUrl &= "&azione=caricatabella"
            GeneraUrl(CurrUrl, True, True, True)
            ' The URL goes as it is into its single-quoted literal, where its GeneraUrl fragment runs;
            ' the container is JavaScript-encoded. Changing the plant reloads the table into container1.
            myPopUpRicerca.OnChangeValue = "AjaxExecute('" & CurrUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST');"

            myRowCell.Controls.Add(myPopUpRicerca)
            myRow.Cells.Add(myRowCell)
            Tabella.Rows.Add(myRow)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one centered row made of a back arrow, a period label and a forward arrow. When
    ''' modalita is settimana, the arrows move seven days. Any other value, including none, moves
    ''' one calendar month. Year, month and day of the target date travel as separate URL
    ''' parameters.
    ''' </summary>
    Private Function StampaTabella_Intestazione_SelMese(ByRef DBData As OdbcConnection, ByVal Simulazione As PWKernel.FunzioniOrdiniProduzione.SimulazioneProgProd, ByVal DataSelezionata As DateTime) As WebControls.Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim myRow As TableRow
            Dim myRowCell As TableCell
            Dim myButton As HtmlInputButton

            Dim CurrUrl As String
            'Riga Titolo
            myRow = New TableRow()
            myRowCell = New TableCell()
            myRowCell.HorizontalAlign = HorizontalAlign.Center

            myButton = New HtmlInputButton
            myButton.Attributes.Add("class", "IconDivSmall ArrowLeft")
            CurrUrl = "app=" & Uri.EscapeDataString(Request.Item("app") & "")
            CurrUrl = CurrUrl & "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
            CurrUrl &= "&azione=caricatabella"

            ' All three parts are read from the shifted date, so crossing a month or year boundary
            ' stays consistent. For example, seven days back from day 3 lands in the previous
            ' month. AddMonths clamps the day to the target month's length, so selected day 31
            ' moved into a 30-day month becomes day 30.
            If (Request.Item("modalita") & "") = "settimana" Then
                CurrUrl = CurrUrl & "&anno=" & DataSelezionata.AddDays(-7).Year
                CurrUrl = CurrUrl & "&mese=" & DataSelezionata.AddDays(-7).Month
                CurrUrl = CurrUrl & "&giorno=" & DataSelezionata.AddDays(-7).Day
            Else
                CurrUrl = CurrUrl & "&anno=" & DataSelezionata.AddMonths(-1).Year
                CurrUrl = CurrUrl & "&mese=" & DataSelezionata.AddMonths(-1).Month
                CurrUrl = CurrUrl & "&giorno=" & DataSelezionata.AddMonths(-1).Day
            End If
            GeneraUrl(CurrUrl, True, False, True)
            myButton.Attributes.Add("onclick", "AjaxExecute('" & CurrUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST',null,false);")

            myRowCell.Controls.Add(myButton)

            Dim myLabel As New Label
            myLabel.CssClass = "BoldBlueCell"
            myLabel.Width = Unit.Pixel(200)
            ' The leading and trailing spaces keep the label text apart from the arrow buttons on
            ' either side.
            myLabel.Text = " "
            ' Week mode shows the week number and the week's first and last days as dd/MM/yyyy,
            ' all computed by the Utility helpers. Month mode looks up a key built from the
            ' zero-padded month, so month 3 uses mese03, and then appends the year.
            If (Request.Item("modalita") & "") = "settimana" Then
                myLabel.Text &= "set " & Utility.WeekOfYear(DataSelezionata) & " dal " & Utility.FirstDayOfWeek(DataSelezionata).ToString("dd/MM/yyyy") & " al " & Utility.LastDayOfWeek(DataSelezionata).ToString("dd/MM/yyyy")
            Else
                If Language.ContainsKey("mese" & DataSelezionata.Month.ToString.PadLeft(2, "0")) Then
                    myLabel.Text &= Language.Item("mese" & DataSelezionata.Month.ToString.PadLeft(2, "0"))
                Else
                    myLabel.Text &= "mese" & DataSelezionata.Month.ToString.PadLeft(2, "0")
                End If
                myLabel.Text &= " " & DataSelezionata.Year
            End If
            myLabel.Text &= " "
            myRowCell.Controls.Add(myLabel)

            ' The forward arrow repeats the URL construction with +7 days or +1 month. The same
            ' clamping applies: day 31 moved into a 30-day month becomes day 30.
            myButton = New HtmlInputButton
            myButton.Attributes.Add("class", "IconDivSmall ArrowRight")
            CurrUrl = "app=" & Uri.EscapeDataString(Request.Item("app") & "")
            CurrUrl = CurrUrl & "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
            CurrUrl &= "&azione=caricatabella"
            If (Request.Item("modalita") & "") = "settimana" Then
                CurrUrl = CurrUrl & "&anno=" & DataSelezionata.AddDays(7).Year
                CurrUrl = CurrUrl & "&mese=" & DataSelezionata.AddDays(7).Month
                CurrUrl = CurrUrl & "&giorno=" & DataSelezionata.AddDays(7).Day
            Else
                CurrUrl = CurrUrl & "&anno=" & DataSelezionata.AddMonths(1).Year
                CurrUrl = CurrUrl & "&mese=" & DataSelezionata.AddMonths(1).Month
                CurrUrl = CurrUrl & "&giorno=" & DataSelezionata.AddMonths(1).Day
            End If
            GeneraUrl(CurrUrl, True, False, True)
            myButton.Attributes.Add("onclick", "AjaxExecute('" & CurrUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST',null,false);")

            myRowCell.Controls.Add(myButton)

            myRow.Cells.Add(myRowCell)
            Tabella.Rows.Add(myRow)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a fixed 400-pixel table of simulation facts: when it was generated, who generated it,
    ''' and optionally when production progress was last updated. A red warning row is added when
    ''' overdue schedule rows exist.
    ''' </summary>
    Private Function StampaTabella_Intestazione_DatiSimulazione(ByRef DBData As OdbcConnection, ByVal Simulazione As PWKernel.FunzioniOrdiniProduzione.SimulazioneProgProd, ByVal DataSelezionata As DateTime) As WebControls.Table
        Try
            Dim Tabella As New Table
            Tabella.Width = Unit.Pixel(400)

            Dim myRow As TableRow
            Dim myRowCell As TableCell

            'Riga Data elaborazione simulazioni
            myRow = New TableRow
            myRowCell = New TableCell
            myRowCell.Width = Unit.Pixel(200)
            myRowCell.CssClass = "BlueCell"
            If Language.ContainsKey("simulazionedel") Then
                myRowCell.Text = Language.Item("simulazionedel")
            Else
                myRowCell.Text = "simulazionedel"
            End If
            myRow.Cells.Add(myRowCell)
            myRowCell = New TableCell
            myRowCell.Width = Unit.Pixel(200)
            myRowCell.Text = Simulazione.DataOraGenerazione
            myRow.Cells.Add(myRowCell)
            Tabella.Rows.Add(myRow)

            'Riga dettaglio utente che ha caricato la simulazione 
            myRow = New TableRow
            myRowCell = New TableCell
            myRowCell.CssClass = "BlueCell"
            If Language.ContainsKey("generadadautente") Then
                myRowCell.Text = Language.Item("generadadautente")
            Else
                myRowCell.Text = "generadadautente"
            End If
            myRow.Cells.Add(myRowCell)
            myRowCell = New TableCell
            ' An empty user code leaves the cell blank and skips the lookup. Otherwise the code is
            ' looked up in an_utenti by CODICE and shown as NOME and COGNOME joined by a space.
            If Simulazione.UtenteGenerazione <> "" Then
                myRowCell.Text = Utility.GetCodeValue(Login.DBString, "an_utenti", Simulazione.UtenteGenerazione, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "")
            End If
            myRow.Cells.Add(myRowCell)
            Tabella.Rows.Add(myRow)

            'Riga dettaglio utente che ha effettuato salvataggi 
            If Simulazione.DataOraGenerazione <> Simulazione.DataOraAggProduz Then
                myRow = New TableRow
                myRowCell = New TableCell
                myRowCell.CssClass = "BlueCell"
                If Language.ContainsKey("avanzamentoprodagg") Then
                    myRowCell.Text = Language.Item("avanzamentoprodagg")
                Else
                    myRowCell.Text = "avanzamentoprodagg"
                End If
                myRow.Cells.Add(myRowCell)
                myRowCell = New TableCell
                myRowCell.Text = Simulazione.DataOraAggProduz
                myRow.Cells.Add(myRowCell)
                Tabella.Rows.Add(myRow)
            End If

            ' Counts the current company's dt_ordprz_simu_gg rows whose TIPORIGA is not OR and
            ' whose DATA is before today. Today's date is appended as an unquoted yyyyMMdd
            ' literal, while DITTA is bound through the positional ? parameter.
            Dim Query As String = "SELECT COUNT(*) FROM dt_ordprz_simu_gg WHERE DITTA=? AND TIPORIGA<>'OR' AND DATA<" & Date.Now.ToString("yyyyMMdd")
            Dim Numero As Integer
            Using MyCommand As New OdbcCommand(Query, DBData)
                MyCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
                ' ExecuteScalar returns the single COUNT value, and CInt converts it from whatever
                ' numeric type the driver supplies.
                Numero = CInt(MyCommand.ExecuteScalar())
            End Using
            ' Any positive count adds a red full-width row. Its button and its label run the same
            ' script, which loads the dettagliprogrammiscaduti action into container2.
            If Numero > 0 Then
                Dim CurrUrl As String = "app=" & Uri.EscapeDataString(Request.Item("app") & "")
                CurrUrl = CurrUrl & "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
                CurrUrl &= "&azione=dettagliprogrammiscaduti"
                GeneraUrl(CurrUrl, True, True, True)
                Dim js As String = "AjaxExecute('" & CurrUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"

                myRow = New TableRow
                myRowCell = New TableCell
                myRowCell.CssClass = "RedCell"
                myRowCell.ColumnSpan = 2

                Dim myButton As New HtmlInputButton
                myButton.Attributes.Add("class", "ButtonError")
                myButton.Attributes.Add("onclick", js)
                myRowCell.Controls.Add(myButton)

                Dim myLabel As New Label
                If Language.ContainsKey("at_programmiscaduti") Then
                    ' The translated text gets a leading space and a trailing exclamation mark;
                    ' the fallback text has no leading space.
                    myLabel.Text = " " + Language.Item("at_programmiscaduti") + "!"
                Else
                    myLabel.Text = "at_programmiscaduti!"
                End If

                myLabel.Attributes.Add("onclick", js)
                myRowCell.Controls.Add(myLabel)

                myRow.Cells.Add(myRowCell)
                Tabella.Rows.Add(myRow)
            End If

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the weekday header as one row of seven cells, Monday first, wrapped in the same
    ''' PadTable and PadCell structure that StampaTabella_Body uses. Each cell is 14% wide (98% in
    ''' total), the same width StampaTabella_Mese gives each day cell, so the header columns match
    ''' the grid's Monday-first columns.
    ''' </summary>
    Private Function StampaTabella_HerderRow() As WebControls.Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim myRow As TableRow
            Dim myRowCell As TableCell
            Dim myTable As Table
            Dim myHeaderRow As TableRow
            Dim myHeaderRowCell As TableCell

            myRow = New TableRow
            myRowCell = New TableCell
            myRowCell.CssClass = "PadCell"
            myRowCell.HorizontalAlign = HorizontalAlign.Center

            myTable = New Table
            myTable.Width = Unit.Percentage(100)
            myTable.CellPadding = 0
            myTable.CellSpacing = 0

            myHeaderRow = New TableRow
            myHeaderRowCell = New TableCell
            myHeaderRowCell.Width = Unit.Percentage(14)
            myHeaderRowCell.CssClass = "BlueCell"
            myHeaderRowCell.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("lunedi") Then
                myHeaderRowCell.Text = Language.Item("lunedi")
            Else
                myHeaderRowCell.Text = "lunedi"
            End If
            myHeaderRow.Cells.Add(myHeaderRowCell)

            myHeaderRowCell = New TableCell
            myHeaderRowCell.Width = Unit.Percentage(14)
            myHeaderRowCell.CssClass = "BlueCell"
            myHeaderRowCell.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("martedi") Then
                myHeaderRowCell.Text = Language.Item("martedi")
            Else
                myHeaderRowCell.Text = "martedi"
            End If
            myHeaderRow.Cells.Add(myHeaderRowCell)

            myHeaderRowCell = New TableCell
            myHeaderRowCell.Width = Unit.Percentage(14)
            myHeaderRowCell.CssClass = "BlueCell"
            myHeaderRowCell.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("mercoledi") Then
                myHeaderRowCell.Text = Language.Item("mercoledi")
            Else
                myHeaderRowCell.Text = "mercoledi"
            End If
            myHeaderRow.Cells.Add(myHeaderRowCell)

            myHeaderRowCell = New TableCell
            myHeaderRowCell.Width = Unit.Percentage(14)
            myHeaderRowCell.CssClass = "BlueCell"
            myHeaderRowCell.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("giovedi") Then
                myHeaderRowCell.Text = Language.Item("giovedi")
            Else
                myHeaderRowCell.Text = "giovedi"
            End If
            myHeaderRow.Cells.Add(myHeaderRowCell)

            myHeaderRowCell = New TableCell
            myHeaderRowCell.Width = Unit.Percentage(14)
            myHeaderRowCell.CssClass = "BlueCell"
            myHeaderRowCell.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("venerdi") Then
                myHeaderRowCell.Text = Language.Item("venerdi")
            Else
                myHeaderRowCell.Text = "venerdi"
            End If
            myHeaderRow.Cells.Add(myHeaderRowCell)

            myHeaderRowCell = New TableCell
            myHeaderRowCell.Width = Unit.Percentage(14)
            myHeaderRowCell.CssClass = "BlueCell"
            myHeaderRowCell.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("sabato") Then
                myHeaderRowCell.Text = Language.Item("sabato")
            Else
                myHeaderRowCell.Text = "sabato"
            End If
            myHeaderRow.Cells.Add(myHeaderRowCell)

            myHeaderRowCell = New TableCell
            myHeaderRowCell.Width = Unit.Percentage(14)
            myHeaderRowCell.CssClass = "BlueCell"
            myHeaderRowCell.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("domenica") Then
                myHeaderRowCell.Text = Language.Item("domenica")
            Else
                myHeaderRowCell.Text = "domenica"
            End If
            myHeaderRow.Cells.Add(myHeaderRowCell)

            myTable.Rows.Add(myHeaderRow)

            myRowCell.Controls.Add(myTable)
            myRow.Cells.Add(myRowCell)
            Tabella.Rows.Add(myRow)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the grid from StampaTabella_Mese in a PadTable with a single centered PadCell. All
    ''' four data arguments are passed through unchanged.
    ''' </summary>
    Private Function StampaTabella_Body(ByRef DBData As OdbcConnection, ByVal DataSelezionata As DateTime, ByVal ListaFestivita As ArrayList, ByVal ListaChiaviOrdInCorso As ArrayList) As WebControls.Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim myRow As TableRow
            Dim myRowCell As TableCell

            myRow = New TableRow
            myRowCell = New TableCell
            myRowCell.CssClass = "PadCell"
            myRowCell.HorizontalAlign = HorizontalAlign.Center

            myRowCell.Controls.Add(StampaTabella_Mese(DBData, DataSelezionata, ListaFestivita, ListaChiaviOrdInCorso))

            myRow.Cells.Add(myRowCell)
            Tabella.Rows.Add(myRow)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a grid of six rows by seven columns that starts on the Monday on or before the first
    ''' of the selected month. Forty-two cells cover any month: even a 31-day month starting on a
    ''' Sunday needs only 6 + 31 = 37. Each cell's content is filled by StampaTabella_Mese_Giorno.
    ''' </summary>
    Private Function StampaTabella_Mese(ByRef DBData As OdbcConnection, ByVal DataSelezionata As DateTime, ByVal ListaFestivita As ArrayList, ByVal ListaChiaviOrdInCorso As ArrayList) As WebControls.Table
        Try
            Dim Tabella As New Table
            Tabella.Width = Unit.Percentage(100)
            Tabella.CssClass = "calendario"
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Dim j As Integer
            Dim NumGiorniMese As Integer = DateTime.DaysInMonth(DataSelezionata.Year, DataSelezionata.Month)
            ' NumGiorno is the first of the selected month, built from the year, the zero-padded
            ' month and 01, and parsed with the yyyyMMdd pattern. For example, month 3 gives a
            ' string ending in 0301.
            Dim NumGiorno As DateTime = DateTime.ParseExact(DataSelezionata.Year & DataSelezionata.Month.ToString.PadLeft(2, "0") & "01", "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim TempData As DateTime
            Dim CurrChiaviString As String = ""

            ' FirstCicle makes the start-date calculation run only on the first row.
            Dim FirstCicle As Boolean = True
            For i As Integer = 1 To 6
                If FirstCicle Then
                    ' DayOfWeek numbers Sunday 0 through Saturday 6. For Monday to Saturday, the
                    ' offset -n + 1 goes back to Monday; a month starting on a Wednesday (3) goes
                    ' back 2 days. Sunday would give +1, so it is handled separately by going back
                    ' 6 days.
                    Select Case NumGiorno.DayOfWeek
                        Case DayOfWeek.Sunday
                            TempData = NumGiorno.AddDays(-6)
                        Case Else
                            TempData = NumGiorno.AddDays(-Integer.Parse(NumGiorno.DayOfWeek) + 1)
                    End Select
                    FirstCicle = False
                End If
                'Print Row
                Dim myRow As New TableRow
                Dim myRowCell As TableCell

                myRowCell = New TableCell
                myRowCell.Width = Unit.Percentage(14)
                ' The same TempData, NumGiorno, ListaFestivita, CurrChiaviString and
                ' ListaChiaviOrdInCorso variables go to all seven calls in every row. This method
                ' sets TempData only once and never advances it itself.
                StampaTabella_Mese_Giorno(DBData, myRowCell, TempData, NumGiorno, ListaFestivita, CurrChiaviString, ListaChiaviOrdInCorso)
                myRow.Cells.Add(myRowCell)

                myRowCell = New TableCell
                myRowCell.Width = Unit.Percentage(14)
                StampaTabella_Mese_Giorno(DBData, myRowCell, TempData, NumGiorno, ListaFestivita, CurrChiaviString, ListaChiaviOrdInCorso)
                myRow.Cells.Add(myRowCell)

                myRowCell = New TableCell
                myRowCell.Width = Unit.Percentage(14)
                StampaTabella_Mese_Giorno(DBData, myRowCell, TempData, NumGiorno, ListaFestivita, CurrChiaviString, ListaChiaviOrdInCorso)
                myRow.Cells.Add(myRowCell)

                myRowCell = New TableCell
                myRowCell.Width = Unit.Percentage(14)
                StampaTabella_Mese_Giorno(DBData, myRowCell, TempData, NumGiorno, ListaFestivita, CurrChiaviString, ListaChiaviOrdInCorso)
                myRow.Cells.Add(myRowCell)

                myRowCell = New TableCell
                myRowCell.Width = Unit.Percentage(14)
                StampaTabella_Mese_Giorno(DBData, myRowCell, TempData, NumGiorno, ListaFestivita, CurrChiaviString, ListaChiaviOrdInCorso)
                myRow.Cells.Add(myRowCell)

                myRowCell = New TableCell
                myRowCell.Width = Unit.Percentage(14)
                StampaTabella_Mese_Giorno(DBData, myRowCell, TempData, NumGiorno, ListaFestivita, CurrChiaviString, ListaChiaviOrdInCorso)
                myRow.Cells.Add(myRowCell)

                myRowCell = New TableCell
                myRowCell.Width = Unit.Percentage(14)
                StampaTabella_Mese_Giorno(DBData, myRowCell, TempData, NumGiorno, ListaFestivita, CurrChiaviString, ListaChiaviOrdInCorso)
                myRow.Cells.Add(myRowCell)

                Tabella.Rows.Add(myRow)
            Next

            ' Drops the trailing comma so the Split below yields no empty id after the last key.
            ' If no keys were gathered, the string stays empty and Split returns one empty
            ' element, so the selector is just the control prefix.
            If CurrChiaviString.EndsWith(",") Then
                CurrChiaviString = CurrChiaviString.Remove(CurrChiaviString.Length - 1, 1)
            End If

            Dim CurrUrl As String = "app=" & Uri.EscapeDataString(Request.Item("app") & "")
            CurrUrl = CurrUrl & "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
            CurrUrl &= "&azione=spostacaricoprodsim"
            ' Each '+...+' piece closes and reopens the single-quoted JavaScript literal. As a
            ' result, this.id and the id read from ui.item are joined into the URL in the browser
            ' when a drop happens, not on the server.
            CurrUrl &= "&idgiornoprog='+this.id+'"
            CurrUrl &= "&idcarico='+j(ui.item).attr('id')+'"
            GeneraUrl(CurrUrl, True, True, True)
            Dim js As String = "AjaxExecute('" & CurrUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST',null,false);"

            Dim tempScipt As New HtmlGenericControl("script")

            ' Each key becomes a selector made of #, this control's ClientID, an underscore and
            ' the key, and the selectors are joined with commas. For example, keys A,B with a
            ' ClientID of ctl give #ctl_A,#ctl_B.
            tempScipt.InnerHtml = "j(function() {j('"
            For Each id As String In CurrChiaviString.Split(",")
                tempScipt.InnerHtml &= "#" & Me.ClientID & "_" & id & ","
            Next
            If tempScipt.InnerHtml.EndsWith(",") Then
                tempScipt.InnerHtml = tempScipt.InnerHtml.Remove(tempScipt.InnerHtml.Length - 1, 1)
            End If
            ' The sortable options connect every list that carries the dragprogprod class and
            ' exclude notdragprod items from dragging. On receive, they run the
            ' spostacaricoprodsim post into container1. disableSelection prevents text selection
            ' inside the targeted lists.
            tempScipt.InnerHtml &= "').sortable({connectWith: '.dragprogprod', receive: function (event, ui) { " & js & " }, cancel: '.notdragprod' }).disableSelection();});"
            ' The script goes into this user control's own Controls collection, not into the
            ' returned table, so it renders wherever the caller places Tabella.
            Me.Controls.Add(tempScipt)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
