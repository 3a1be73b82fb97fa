' Renders a one-month date-picker calendar and rebuilds it from request values on every call.
' Page_Load reads the month to show and the currently selected date, then calls ClassicCalendar.
' ClassicCalendar builds a table with four parts: a header row with previous/next buttons and
' month and year drop-downs, a row of weekday names, one row per week headed by its week number,
' and a close button. Navigation controls call AjaxExecute to request the control again with new
' parameters. Clicking a day calls SelectCalendarDay, hides the container and then runs any extra
' script decrypted from evonchange. Errors are logged through Utility.LogRecord and not rethrown.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports System.Web.UI.HtmlControls

Public Class DatePicker
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Built per request from Session("PWLOGIN"). Supplies the dictionary, date validation,
    ''' decryption, week numbers and logging used throughout.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Labels keyed by "mese01".."mese12", weekday names, "week" and "closecalendar". Every lookup
    ''' falls back to showing the key itself when it is missing.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Year and Month select the month drawn. Day is only echoed back in the drop-down requests and
    ''' does not affect the grid.
    ''' </summary>
    Private Year, Month, Day As Integer
    ''' <summary>
    ''' Keeps DateTime's default (MinValue) when the selected parts fail validation, so no cell
    ''' between MinYear and MaxYear can match it.
    ''' </summary>
    Private SelectedDate As DateTime
    ''' <summary>
    ''' MinYear and MaxYear bound the year drop-down and decide when the previous and next buttons
    ''' are left out.
    ''' </summary>
    Private MinYear As Integer = 1980
    Private MaxYear As Integer = 2100

    ''' <summary>
    ''' Gives a fixed ID before load. Page_Load replaces it with the request's id, and Me.ClientID,
    ''' used in the client-side element lookups, derives from that ID.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        Me.ID = "DatePicker"
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Built outside the Try so the Catch can log with it. An exception on this line is not
        ' caught here.
        Utility = New TelnoVan.TelnoVan(Session("PWLOGIN"))

        Try
            ' The dictionary is chosen by the session's Lingua value and read from the
            ' application's Dictionary folder.
            Language = Utility.GetDictionary(Session("PWLOGIN").Lingua, Server.MapPath("Applications\SelezionaData\Dictionary"), "application")

            Me.ID = Request("id")

            ' Missing, empty, "0" or "9999" means the current year. Month and day use "99" as
            ' their sentinel instead. Non-numeric input makes Integer.Parse throw, which is
            ' logged, and no calendar is rendered.
            If Request("year") Is Nothing OrElse Request("year") = "" OrElse Request("year") = "0" OrElse Request("year") = "9999" Then
                Year = Date.Today.Year
            Else
                Year = Integer.Parse(Request("year"))
            End If
            If Request("month") Is Nothing OrElse Request("month") = "" OrElse Request("month") = "0" OrElse Request("month") = "99" Then
                Month = Date.Today.Month
            Else
                Month = Integer.Parse(Request("month"))
            End If
            If Request("day") Is Nothing OrElse Request("day") = "" OrElse Request("day") = "0" OrElse Request("day") = "99" Then
                Day = Date.Today.Day
            Else
                Day = Integer.Parse(Request("day"))
            End If

            ' Builds a yyyyMMdd string by left-padding each part, e.g. selectedyear=2024,
            ' selectedmonth=3, selectedday=7 gives "20240307". If any of the three values is
            ' absent, calling PadLeft on Nothing throws, and the exception lands in the Catch.
            Dim StringOfSelectedDate As String = Request("selectedyear").PadLeft(4, "0") & Request("selectedmonth").PadLeft(2, "0") & Request("selectedday").PadLeft(2, "0")
            ' A result of "0" from ValidateString is treated as an invalid date, so nothing is
            ' highlighted.
            If Utility.ValidateString(StringOfSelectedDate, MatchType.Date) = "0" Then
                SelectedDate = Nothing
            Else
                ' Parsed with a culture-independent DateTimeFormatInfo, so the fixed digit format
                ' does not depend on the server culture.
                SelectedDate = DateTime.ParseExact(StringOfSelectedDate, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            End If

            ClassicCalendar()

        Catch ex As Exception
            Utility.LogRecord(ex, "SelezionaData")
        End Try
    End Sub

    ''' <summary>
    ''' Looks up "mese" plus the two-digit month, e.g. 3 gives "mese03", and returns the key itself
    ''' if it is missing. Returns Nothing after logging if the lookup throws, for instance when
    ''' Language was never loaded.
    ''' </summary>
    Private Function GetMonthName(ByVal Month As Integer) As String
        Try
            Return If(Language.ContainsKey("mese" & Month.ToString.PadLeft(2, "0")), Language("mese" & Month.ToString.PadLeft(2, "0")), "mese" & Month.ToString.PadLeft(2, "0"))
        Catch ex As Exception
            Utility.LogRecord(ex, "SelezionaData")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Escapes quotes, backslashes and control characters so request values can sit inside the
    ''' single-quoted JavaScript literals built below.
    ''' </summary>
    Private Function ScriptText(ByVal Value As String) As String
        Return HttpUtility.JavaScriptStringEncode(Value)
    End Function

    ''' <summary>
    ''' Needs Year, Month, SelectedDate and Language set by Page_Load. The table is attached to the
    ''' control only at the end, so any exception leaves nothing rendered.
    ''' </summary>
    Private Sub ClassicCalendar()
        Try
            ' Throws for a month outside 1–12, and that is caught below. Later the variable is
            ' reused as the cursor for each day of the month.
            Dim StartOfMonth As New DateTime(Year, Month, 1)
            Dim Table As New Table
            Table.ID = "TableCalendar"
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "TableDatePicker"

            Dim CalendarOnClickHandlers As String = ""
            ' The decrypted script is appended verbatim to every day cell's click. The
            ' still-encrypted value is what gets forwarded in the AJAX parameters, so the next
            ' render can decrypt it again.
            If ("" & Request("evonchange")).Trim <> "" Then CalendarOnClickHandlers &= Utility.DecryptData(("" & Request("evonchange")).Trim)
            Dim ButtonAvantiIndietro As String = ""
            Dim r As New TableRow
            r.CssClass = "MonthAndYear"
            Dim c As New TableHeaderCell

            c = New TableHeaderCell
            ' Left out only for January of MinYear. The empty cell is still added so the header
            ' keeps its column count.
            If Year > MinYear OrElse (Year = MinYear And Month > 1) Then
                Dim btnavanti As New HtmlInputButton
                btnavanti.Attributes.Add("Class", "ButtonLeftWhite")
                Dim PreviousMonth As DateTime = StartOfMonth.AddMonths(-1)
                ' Forwards the request's context values so the re-rendered control targets the
                ' same container, id, style and close action.
                ButtonAvantiIndietro = "app=" & ScriptText(Request("app"))
                ButtonAvantiIndietro &= "&id=" & ScriptText(Request("id"))
                ButtonAvantiIndietro &= "&container=" & ScriptText(Request("container"))
                ButtonAvantiIndietro &= "&closeaction=" & ScriptText(Request("closeaction"))
                ButtonAvantiIndietro &= "&style=" & ScriptText(Request("style"))
                ' The '+...+' pieces close and reopen the JavaScript string, so the browser
                ' concatenates the current values of the id_Anno, id_Mese and id_Giorno elements
                ' at click time.
                ButtonAvantiIndietro &= "&selectedyear='+$('" & ScriptText(Request("id")) & "_Anno').value+'"
                ButtonAvantiIndietro &= "&selectedmonth='+$('" & ScriptText(Request("id")) & "_Mese').value+'"
                ButtonAvantiIndietro &= "&selectedday='+$('" & ScriptText(Request("id")) & "_Giorno').value+'"
                ' PreviousMonth is computed from day 1, so AddMonths never clamps a day: March
                ' 2024 gives 2024-02-01, and day=1 is sent.
                ButtonAvantiIndietro &= "&year=" & PreviousMonth.Year.ToString
                ButtonAvantiIndietro &= "&month=" & PreviousMonth.Month.ToString
                ButtonAvantiIndietro &= "&day=" & PreviousMonth.Day.ToString
                ButtonAvantiIndietro &= "&evonchange=" & ScriptText(Request("evonchange"))
                ' The handler sits on the header cell, not the button, so a click anywhere in the
                ' cell navigates.
                c.Attributes.Add("OnClick", "AjaxExecute('" & ButtonAvantiIndietro & "','" & ScriptText(Request("container")) & "','POST');")
                c.Controls.Add(btnavanti)
            End If
            r.Cells.Add(c)

            c = New TableHeaderCell
            ' Spans 1 + 3 + 3 + 1 = 8 columns, matching the week-number column plus seven day
            ' columns.
            c.ColumnSpan = 3
            Dim MonthList As New DropDownList
            MonthList.CssClass = "InputWhite"
            For i1 As Integer = 1 To 12
                Dim swap As String = i1.ToString.PadLeft(2, "0")
                ' Item text comes from the dictionary, with values 1–12.
                MonthList.Items.Add(New ListItem(If(Language.ContainsKey("mese" & swap), Language("mese" & swap), "mese" & swap), i1))
            Next
            MonthList.SelectedValue = Month
            MonthList.ID = "MonthList"
            ButtonAvantiIndietro = "app=" & ScriptText(Request("app"))
            ButtonAvantiIndietro &= "&id=" & ScriptText(Request("id"))
            ButtonAvantiIndietro &= "&container=" & ScriptText(Request("container"))
            ButtonAvantiIndietro &= "&closeaction=" & ScriptText(Request("closeaction"))
            ButtonAvantiIndietro &= "&style=" & ScriptText(Request("style"))
            ButtonAvantiIndietro &= "&selectedyear='+$('" & ScriptText(Request("id")) & "_Anno').value+'"
            ButtonAvantiIndietro &= "&selectedmonth='+$('" & ScriptText(Request("id")) & "_Mese').value+'"
            ButtonAvantiIndietro &= "&selectedday='+$('" & ScriptText(Request("id")) & "_Giorno').value+'"
            ButtonAvantiIndietro &= "&year=" & Year.ToString
            ' Reads the month from the element whose id is the control's ClientID plus
            ' "_MonthList", where "MonthList" is the drop-down's ID. The year and day already
            ' shown are kept.
            ButtonAvantiIndietro &= "&month='+$('" & ScriptText(Me.ClientID) & "_MonthList').value +'"
            ButtonAvantiIndietro &= "&day=" & Day.ToString
            ButtonAvantiIndietro &= "&evonchange=" & ScriptText(Request("evonchange"))
            MonthList.Attributes.Add("OnChange", "AjaxExecute('" & ButtonAvantiIndietro & "','" & ScriptText(Request("container")) & "','POST');")
            c.Controls.Add(MonthList)
            r.Cells.Add(c)

            c = New TableHeaderCell
            c.ColumnSpan = 3
            Dim YearList As New DropDownList
            YearList.CssClass = "InputWhite"
            ' Offers MinYear..MaxYear inclusive, i.e. 121 entries with the defaults.
            For YearItem As Integer = MinYear To MaxYear
                YearList.Items.Add(New ListItem(YearItem.ToString, YearItem))
            Next
            YearList.SelectedValue = Year
            YearList.ID = "YearList"
            ButtonAvantiIndietro = "app=" & ScriptText(Request("app"))
            ButtonAvantiIndietro &= "&id=" & ScriptText(Request("id"))
            ButtonAvantiIndietro &= "&container=" & ScriptText(Request("container"))
            ButtonAvantiIndietro &= "&closeaction=" & ScriptText(Request("closeaction"))
            ButtonAvantiIndietro &= "&style=" & ScriptText(Request("style"))
            ButtonAvantiIndietro &= "&selectedyear='+$('" & ScriptText(Request("id")) & "_Anno').value+'"
            ButtonAvantiIndietro &= "&selectedmonth='+$('" & ScriptText(Request("id")) & "_Mese').value+'"
            ButtonAvantiIndietro &= "&selectedday='+$('" & ScriptText(Request("id")) & "_Giorno').value+'"
            ' Only the year is read from the client. The shown month and day are sent unchanged.
            ButtonAvantiIndietro &= "&year='+$('" & ScriptText(Me.ClientID) & "_YearList').value +'"
            ButtonAvantiIndietro &= "&month=" & Month.ToString
            ButtonAvantiIndietro &= "&day=" & Day.ToString
            ButtonAvantiIndietro &= "&evonchange=" & ScriptText(Request("evonchange"))
            YearList.Attributes.Add("OnChange", "AjaxExecute('" & ButtonAvantiIndietro & "','" & ScriptText(Request("container")) & "','POST');")
            c.Controls.Add(YearList)
            r.Cells.Add(c)

            c = New TableHeaderCell
            ' Left out only for December of MaxYear. The empty cell still keeps eight columns.
            If Year < MaxYear OrElse (Year = MaxYear And Month < 12) Then
                Dim btnindietro As New HtmlInputButton
                btnindietro.Attributes.Add("Class", "ButtonRightWhite")
                ' December 2024 gives 2025-01-01, so the year rolls over correctly.
                Dim NextMonth As DateTime = StartOfMonth.AddMonths(1)
                ButtonAvantiIndietro = "app=" & ScriptText(Request("app"))
                ButtonAvantiIndietro &= "&id=" & ScriptText(Request("id"))
                ButtonAvantiIndietro &= "&container=" & ScriptText(Request("container"))
                ButtonAvantiIndietro &= "&closeaction=" & ScriptText(Request("closeaction"))
                ButtonAvantiIndietro &= "&style=" & ScriptText(Request("style"))
                ButtonAvantiIndietro &= "&selectedyear='+$('" & ScriptText(Request("id")) & "_Anno').value+'"
                ButtonAvantiIndietro &= "&selectedmonth='+$('" & ScriptText(Request("id")) & "_Mese').value+'"
                ButtonAvantiIndietro &= "&selectedday='+$('" & ScriptText(Request("id")) & "_Giorno').value+'"
                ButtonAvantiIndietro &= "&year=" & NextMonth.Year.ToString
                ButtonAvantiIndietro &= "&month=" & NextMonth.Month.ToString
                ButtonAvantiIndietro &= "&day=" & NextMonth.Day.ToString
                ButtonAvantiIndietro &= "&evonchange=" & ScriptText(Request("evonchange"))
                c.Attributes.Add("OnClick", "AjaxExecute('" & ButtonAvantiIndietro & "','" & ScriptText(Request("container")) & "','POST');")
                c.Controls.Add(btnindietro)
            End If
            r.Cells.Add(c)
            Table.Rows.Add(r)

            r = New TableRow
            r.CssClass = "DaysHeader"
            c = New TableHeaderCell
            ' The header row has eight cells: the week label followed by Monday through Sunday.
            c.CssClass = "WeekNumberHeader"
            If Language.ContainsKey("week") Then
                c.Text = Language("week")
            Else
                c.Text = "week"
            End If
            r.Cells.Add(c)
            c = New TableHeaderCell
            If Language.ContainsKey("monday") Then
                c.Text = Language("monday")
            Else
                c.Text = "monday"
            End If
            r.Cells.Add(c)
            c = New TableHeaderCell
            If Language.ContainsKey("tuesday") Then
                c.Text = Language("tuesday")
            Else
                c.Text = "tuesday"
            End If
            r.Cells.Add(c)
            c = New TableHeaderCell
            If Language.ContainsKey("wednesday") Then
                c.Text = Language("wednesday")
            Else
                c.Text = "wednesday"
            End If
            r.Cells.Add(c)
            c = New TableHeaderCell
            If Language.ContainsKey("thursday") Then
                c.Text = Language("thursday")
            Else
                c.Text = "thursday"
            End If
            r.Cells.Add(c)
            c = New TableHeaderCell
            If Language.ContainsKey("friday") Then
                c.Text = Language("friday")
            Else
                c.Text = "friday"
            End If
            r.Cells.Add(c)
            c = New TableHeaderCell
            If Language.ContainsKey("saturday") Then
                c.Text = Language("saturday")
            Else
                c.Text = "saturday"
            End If
            r.Cells.Add(c)
            c = New TableHeaderCell
            If Language.ContainsKey("sunday") Then
                c.Text = Language("sunday")
            Else
                c.Text = "sunday"
            End If
            r.Cells.Add(c)
            Table.Rows.Add(r)

            ' Maps DayOfWeek (Sunday = 0) onto Monday = 1 .. Sunday = 7, so that Monday-first
            ' column positions can be counted.
            Dim firstWeekday As Integer
            If StartOfMonth.DayOfWeek = DayOfWeek.Sunday Then
                firstWeekday = 7
            Else
                firstWeekday = StartOfMonth.DayOfWeek
            End If

            ' A month starting on Monday gets no leading row, because the loop opens one on day 1.
            ' Otherwise firstWeekday - 1 blanks pad the first row: a Wednesday start gives 3, so
            ' two blanks.
            If StartOfMonth.DayOfWeek <> DayOfWeek.Monday Then
                r = New TableRow
                ' WeekOfYear takes day, month and year in that order, here the week holding day 1.
                Dim CurrentWeek As Integer = Utility.WeekOfYear(1, StartOfMonth.Month, StartOfMonth.Year)
                Dim cell1 As New TableCell
                cell1.Text = CurrentWeek.ToString
                cell1.CssClass = "WeekNumber"
                r.Cells.Add(cell1)
                For EmptyDay As Integer = 2 To firstWeekday
                    Dim cell As New TableCell
                    cell.Text = ""
                    r.Cells.Add(cell)
                Next
            End If

            ' The variable is reassigned to day i each pass. After the loop it holds the month's
            ' last day, which the trailing padding relies on.
            For i As Integer = 1 To DateTime.DaysInMonth(StartOfMonth.Year, StartOfMonth.Month)
                StartOfMonth = New DateTime(StartOfMonth.Year, StartOfMonth.Month, i)
                ' The row is added to the table before the Sunday cell is appended. Because the
                ' row object is shared, the Sunday cell still ends up in that row.
                If StartOfMonth.DayOfWeek = DayOfWeek.Sunday Then Table.Rows.Add(r)
                ' Each Monday opens a new row headed by that day's week number.
                If StartOfMonth.DayOfWeek = DayOfWeek.Monday Then
                    r = New TableRow
                    Dim CurrentWeek As Integer = Utility.WeekOfYear(i, StartOfMonth.Month, StartOfMonth.Year)
                    Dim cell1 As New TableCell
                    cell1.Text = CurrentWeek.ToString
                    cell1.CssClass = "WeekNumber"
                    r.Cells.Add(cell1)
                End If
                Dim c1 As New TableCell
                c1.Text = i.ToString
                c1.CssClass = "WorkingDay"
                c1.Attributes.Add("OriginalCSS", "WorkingDay")
                ' OriginalCSS records the cell's base class for client scripts. The weekend class
                ' replaces the working-day class.
                If StartOfMonth.DayOfWeek = DayOfWeek.Saturday OrElse StartOfMonth.DayOfWeek = DayOfWeek.Sunday Then
                    c1.CssClass = "NotWorkingDay"
                    c1.Attributes("OriginalCSS") = "NotWorkingDay"
                End If
                ' SelectedDay is applied before ToDay, so a selected date that is also today ends
                ' up with class "ToDay" but keeps the SelectedCell ID.
                If StartOfMonth = SelectedDate Then
                    c1.CssClass = "SelectedDay"
                    c1.ID = "SelectedCell"
                    ' Emits a script that stores the selected cell in the client variable
                    ' SelectedDay.
                    Dim calendarScript As New HtmlGenericControl("SCRIPT")
                    calendarScript.InnerHtml = "SelectedDay = $('" & ScriptText(Me.ClientID) & "_SelectedCell');"
                    Me.Controls.Add(calendarScript)
                End If
                If StartOfMonth = DateTime.Today Then
                    c1.CssClass = "ToDay"
                    c1.Attributes("OriginalCSS") = "ToDay"
                End If
                ' The hover class is saved in the shared client variable oldClass and restored on
                ' mouse out.
                c1.Attributes.Add("OnMouseOver", "oldClass = this.className;this.className='OverDay';")
                c1.Attributes.Add("OnMouseOut", "this.className=oldClass;")

                ' Passes unpadded year, month and day strings to SelectCalendarDay. It then hides
                ' the container and clears its position before the extra handlers run.
                Dim PostBackOnClick As String = "SelectCalendarDay('" & ScriptText(Request("id")) & "', this, '" & StartOfMonth.Year.ToString & "', '" & StartOfMonth.Month.ToString & "', '" & StartOfMonth.Day.ToString & "');$('" & ScriptText(Request("container")) & "').setStyle({ display: 'none',left:'' ,top:'' });"
                PostBackOnClick &= ("" & CalendarOnClickHandlers).Trim
                c1.Attributes.Add("OnClick", PostBackOnClick)
                r.Cells.Add(c1)
            Next

            ' Pads the last row up to Sunday. A month ending on Thursday (4) gets blanks at
            ' positions 5, 6 and 7, and positions 6 and 7 are styled NotWorkingDay.
            If StartOfMonth.DayOfWeek <> DayOfWeek.Sunday Then
                firstWeekday = StartOfMonth.DayOfWeek + 1
                For WeekDayNumber As Integer = firstWeekday To 7
                    Dim cell As New TableCell
                    cell.Text = ""
                    Select Case WeekDayNumber
                        Case 6, 7
                            cell.CssClass = "NotWorkingDay"
                    End Select
                    r.Cells.Add(cell)
                Next
            End If

            Table.Rows.Add(r)
            r = New TableRow
            Dim CloseCell As New TableCell
            ' Spans all eight columns.
            CloseCell.ColumnSpan = 8

            Dim btn As New HtmlInputButton

            ' Only hides the container and resets its position. It neither selects a date nor runs
            ' the evonchange script.
            btn.Attributes.Add("OnClick", "$('" & ScriptText(Request("container")) & "').setStyle({ display: 'none',left:'' ,top:'' });")
            btn.Attributes.Add("Class", "ButtonBlue")
            If Language.ContainsKey("closecalendar") Then
                btn.Value = Language("closecalendar")
            Else
                btn.Value = "closecalendar"
            End If
            btn.Style.Add("width", "100%")
            CloseCell.Controls.Add(btn)
            r.Cells.Add(CloseCell)

            Table.Rows.Add(r)
            Me.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, "SelezionaData")
        End Try
    End Sub
End Class
