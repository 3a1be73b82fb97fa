' Date, ISO-week, calendar-period and time-formatting helpers for the TelnoVan class. Integer and
' string overloads parse "yyyyMMdd" text and hand the result to the Date overloads. Weeks run
' Monday to Sunday, and each week belongs to the year that holds its Thursday. Most methods catch
' their own exceptions, log them through LogRecord and return a fallback value instead of
' throwing: 0, Nothing, -1, Integer.MinValue or an empty string. Callers must therefore test for
' that value rather than for an exception.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Windows.Forms
Imports System.Globalization
Imports System.Web

Partial Public Class TelnoVan

#Region " Date Functions "

    ''' <summary>
    ''' ISO week-year of an integer date such as 20210101. Parse failures are logged and give 0,
    ''' which is never a real year.
    ''' </summary>
    Public Function ISO_Year(ByVal Data As Integer) As Integer
        Try
            Return ISO_Year(Date.ParseExact(Data.ToString, "yyyyMMdd", Nothing))
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Moves to the Monday of the date's week and then three days on, to its Thursday, and returns
    ''' that Thursday's year. For 2021-01-01, a Friday, the Monday is 2020-12-28 and the Thursday is
    ''' 2020-12-31, so the result is 2020.
    ''' </summary>
    Public Function ISO_Year(ByVal Data As Date) As Integer
        Try
            Dim dDate As Date = FirstDayOfWeek(Data)
            dDate = dDate.AddDays(3)
            Return dDate.Year
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' An impossible day, month or year combination makes the Date constructor throw, so the result
    ''' is 0.
    ''' </summary>
    Public Function WeekOfYear(ByVal Day As Short, ByVal Month As Short, ByVal Year As Short) As Integer
        Try
            Dim dDate As New Date(Year, Month, Day)
            Return WeekOfYear(dDate)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The integer is turned into text before "yyyyMMdd" parsing. Anything other than eight digits
    ''' forming a real date gives 0.
    ''' </summary>
    Public Function WeekOfYear(ByVal Data As Integer) As Integer
        Try
            Dim dDate As Date = Date.ParseExact(Data, "yyyyMMdd", New DateTimeFormatInfo)
            Return WeekOfYear(dDate)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' ISO week number (1 to 53): counts whole weeks from the Thursday of 4 January's week to the
    ''' Thursday of the given date's week.
    ''' </summary>
    Public Function WeekOfYear(ByVal Data As Date) As Integer
        Try

            ' (DayOfWeek + 6) Mod 7 maps Monday to 0 and Sunday to 6, so Target is the Thursday of
            ' the same Monday-based week. It may fall in the adjacent calendar year.
            Dim Target As Date = Data.AddDays(3 - (Data.DayOfWeek + 6) Mod 7)
            Dim FirstThursday As Date = New Date(Target.Year, 1, 4)
            ' Removing three days and adding 4 January's Monday offset measures the gap from 4
            ' January's Thursday, an exact multiple of 7. For 2021-01-01: Target 2020-12-31, 362
            ' days after 4 January, whose offset is 5; (362 - 3 + 5) / 7 = 52, so the week is 53.
            Return 1 + Math.Round((Target.Subtract(FirstThursday).TotalDays - 3 + (FirstThursday.DayOfWeek + 6) Mod 7) / 7)

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Monday of the date's week, keeping the time of day. A Sunday steps back six days: 2024-03-10
    ''' gives 2024-03-04.
    ''' </summary>
    Public Function FirstDayOfWeek(ByVal [Date] As Date) As Date
        Try
            Return [Date].AddDays(-((CInt([Date].DayOfWeek) + 6) Mod 7))
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the Date overload but takes and returns "yyyyMMdd" text. Unparsable input gives
    ''' Nothing.
    ''' </summary>
    Public Function FirstDayOfWeek(ByVal [Date] As String) As String
        Try
            Return FirstDayOfWeek(Date.ParseExact([Date], "yyyyMMdd", New DateTimeFormatInfo)).ToString("yyyyMMdd")
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sunday that ends the Monday-based week. VB Mod keeps the dividend's sign, so (DayOfWeek - 7)
    ''' Mod 7 runs from 0 (Sunday, unchanged) to -6 (Monday, plus six days).
    ''' </summary>
    Public Function LastDayOfWeek(ByVal [Date] As Date) As Date
        Try
            Return [Date].AddDays(-(([Date].DayOfWeek - 7) Mod 7))
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' "yyyyMMdd" wrapper for LastDayOfWeek. Bad text gives Nothing.
    ''' </summary>
    Public Function LastDayOfWeek(ByVal [Date] As String) As String
        Try
            Return LastDayOfWeek(Date.ParseExact([Date], "yyyyMMdd", New DateTimeFormatInfo)).ToString("yyyyMMdd")
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>Restituisce il numero di settimane fra due date. La data di fine viene contata opp.</summary>
    Public Function noWeeksBetweenTwoDates(ByVal dateStart As Integer, ByVal dateEnd As Integer) As Integer
        ' Both integers must be valid "yyyyMMdd" dates. Otherwise the result is Integer.MinValue,
        ' which the Date overload also uses for failure.
        Try
            Return noWeeksBetweenTwoDates(Date.ParseExact(dateStart, "yyyyMMdd", New DateTimeFormatInfo), Date.ParseExact(dateEnd, "yyyyMMdd", New DateTimeFormatInfo))
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Integer.MinValue
        End Try
    End Function

    ''' <summary>Restituisce il numero di settimane fra due date. La data di fine viene contata opp.</summary>
    Public Function noWeeksBetweenTwoDates(ByVal dateStart As Date, ByVal dateEnd As Date) As Integer
        Try

            ' Counts ISO week boundaries crossed, so two dates in the same week give 0. tmpDate
            ' doubles as a flag that stays Date.MinValue unless the inputs were swapped.
            Dim returnedValue As Integer = 0
            Dim tmpDate As Date = Date.MinValue

            'Permette di gestire casi in cui l'utente ha invertito le date
            If dateStart > dateEnd Then
                tmpDate = dateStart
                dateStart = dateEnd
                dateEnd = tmpDate
            End If

            ' Week numbers and week-years are taken together so that dates at year ends count with
            ' the ISO year their week belongs to.
            Dim weekStart As Integer = WeekOfYear(dateStart)
            Dim weekEnd As Integer = WeekOfYear(dateEnd)
            Dim yearStart As Integer = ISO_Year(dateStart)
            Dim yearEnd As Integer = ISO_Year(dateEnd)
            ' Walks every ISO year from start to end inclusive, adding one part per year.
            For y As Integer = yearStart To yearEnd

                ' Years strictly between the two ends add the full WeekInYear value for that year.
                If y <> yearEnd AndAlso y <> yearStart Then
                    returnedValue += WeekInYear(y)
                ElseIf y = yearEnd AndAlso y = yearStart Then
                    ' Both dates in one ISO year: the plain difference, e.g. week 10 to week 14
                    ' gives 4.
                    returnedValue += weekEnd - weekStart
                Else
                    ' First year adds the weeks left after weekStart; last year adds weekEnd. For
                    ' start week 53 of 2020 and end week 1 of 2021 the total is WeekInYear(2020) -
                    ' 53 + 1.
                    If y = yearStart Then returnedValue += (WeekInYear(y) - weekStart)
                    If y = yearEnd Then returnedValue += weekEnd
                End If

            Next

            ' Restores the caller's order: if the dates were swapped, the count is returned
            ' negative.
            If tmpDate <> Date.MinValue Then returnedValue *= -1
            Return returnedValue

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Integer.MinValue
        End Try
    End Function

    ''' <summary>
    ''' True only for text matching "yyyyMMdd" exactly as a real calendar date under the current
    ''' culture. Null or blank input gives False. Unlike IsDate, this shared version logs nothing.
    ''' </summary>
    Public Shared Function IsIntDate(ByVal Data As String) As Boolean
        Try
            Return Date.TryParseExact(Data, "yyyyMMdd", Nothing, Nothing, Nothing)
        Catch x As Exception
            Return False
        End Try
    End Function

    ''' <summary>Restituisce true se la stringa passata corrisponde a una data, false altrimenti.</summary>
    Public Function IsDate(ByVal Data As String) As Boolean
        ' Same check as IsIntDate. If an exception occurs, it also logs the application from
        ' Login.ApplicazioneDelTab.
        Try
            Return Date.TryParseExact(Data, "yyyyMMdd", Nothing, Nothing, Nothing)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            LogRecord("TelnoVan.IsDate", "Application: " & Login.ApplicazioneDelTab, LogLevel.Error, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>Restituisce true se una stringa contiene la rappresentazione di un numero per un anno valido, false altrimenti</summary>
    Public Function IsYear(ByVal Anno As String) As Boolean
        Try
            If (Anno Is Nothing OrElse Anno.Trim = "") Then Return False
            ' The text must come back unchanged from ValidateString with MatchType.Number. A
            ' number too large for Integer makes Integer.Parse throw, which is caught and gives
            ' False.
            If Anno <> ValidateString(Anno, MatchType.Number) Then Return False
            If Integer.Parse(Anno) <= 0 Then Return False
            ' Finally, the text must parse against the "yyyy" pattern.
            If Not Date.TryParseExact(Anno, "yyyy", New DateTimeFormatInfo, Nothing, DateTime.Now) Then Return False
            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    Public Function IsMonth(ByVal Mese As String) As Boolean
        Try
            If (Mese Is Nothing OrElse Mese.Trim = "") Then Return False
            If Mese <> ValidateString(Mese, MatchType.Number) Then Return False
            ' Accepts only 1 to 12, so "0" and "13" fail, while "07" passes if ValidateString
            ' leaves it unchanged.
            If Integer.Parse(Mese) < 1 OrElse Integer.Parse(Mese) > 12 Then Return False
            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function


    Public Function IsTime(ByVal Time As String) As Boolean
        Try
            If (Time Is Nothing OrElse Time.Trim = "") Then Return False
            ' The ValidateString check with MatchType.Time comes first. Integer.Parse then throws
            ' on non-numeric text, which the Catch turns into False.
            If Time <> ValidateString(Time, MatchType.Time) Then Return False
            If Integer.Parse(Time) < 0 Then Return False
            ' The round trip through "HHmmss" means the text must be six digits forming a real
            ' time: "093000" passes, while "246000" makes ParseExact throw and so gives False.
            If Time <> Date.ParseExact(Time, "HHmmss", New DateTimeFormatInfo).ToString("HHmmss") Then Return False
            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Monday that starts the given ISO week of Year. Jan 1 is taken from the current culture's
    ''' calendar.
    ''' </summary>
    Public Function GetFirstDayOfWeek(ByVal Year As Integer, ByVal WeekNumber As Integer) As Date
        Try
            Dim Cal As Calendar = CultureInfo.CurrentCulture.Calendar
            Dim FirstDayOfYear As Date = New Date(Year, 1, 1, Cal)
            ' Thursday of the Sunday-to-Saturday week that holds 1 January. The offset ranges from
            ' -2 (Saturday) to +4 (Sunday), so this Thursday can fall in late December.
            Dim AdjustedDayOfYear As Date = FirstDayOfYear.AddDays(CType(DayOfWeek.Thursday, Integer) - CType(FirstDayOfYear.DayOfWeek, Integer))
            ' The .NET week number of that Thursday under the FirstFourDayWeek rule with Monday as
            ' the first day. It shows whether the Thursday already lies in week 1.
            Dim FirstDayOfYearWeekNumber As Integer = Cal.GetWeekOfYear(AdjustedDayOfYear, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
            Dim AdjustedWeekNumber As Integer = WeekNumber
            ' When the Thursday is in week 1, it is the anchor for week 1 itself, so the requested
            ' week is shifted down by one.
            If (FirstDayOfYearWeekNumber <= 1) Then
                AdjustedWeekNumber -= 1
            End If
            ' Adds whole weeks and steps back three days from Thursday to Monday. For 2024,
            ' Thursday is Jan 4 and week 1 gives 2024-01-01. For 2026, Thursday is Jan 1 and week
            ' 1 gives 2025-12-29.
            Return AdjustedDayOfYear.AddDays(AdjustedWeekNumber * 7 - (CType(DayOfWeek.Thursday, Integer) - CType(DayOfWeek.Monday, Integer)))
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    Public Function GetLastDayOfWeek(ByVal Year As Integer, ByVal WeekNumber As Integer) As Date
        Try
            ' Sunday six days after GetFirstDayOfWeek's Monday.
            Return GetFirstDayOfWeek(Year, WeekNumber).AddDays(6)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    Public Function GetMonthGroup(ByVal Month As Integer, ByVal Period As Periodo) As Integer
        Try
            If Period = Periodo.Nessuno Then Throw New Exception("er_GetMonthGroup")
            ' The enum's numeric value acts as the group length in months. For a value of 3, month
            ' 8 gives Floor(7 / 3) + 1 = 3. Nessuno would divide by zero, so it is rejected above,
            ' and the failure gives -1.
            Return Math.Floor((Month - 1) / Period) + 1
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

#Region " Trimestre & Semestre "

    Public Function GetTrimester(ByVal [Date] As String) As Trimestre
        Try
            If Not IsDate([Date]) Then Throw New Exception("er_IsDate_" & [Date])
            ' Month number taken from the parsed date's "MM" text. Invalid text fails IsDate and
            ' returns -1 cast to Trimestre.
            Return GetTrimester(CInt(Date.ParseExact([Date], "yyyyMMdd", New DateTimeFormatInfo).ToString("MM")))
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    Public Function GetTrimester(ByVal [Date] As Date) As Trimestre
        Try
            Return GetTrimester([Date].Month)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    Public Function GetTrimester(ByVal Month As Integer) As Trimestre
        Try
            ' Any -1 from GetMonthGroup passes straight through as the Trimestre value.
            Return GetMonthGroup(Month, Periodo.Trimestrale)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    Public Function GetSemester(ByVal [Date] As String) As Semestre
        Try
            If Not IsDate([Date]) Then Throw New Exception("er_IsDate_" & [Date])
            ' Same flow as GetTrimester(String), grouped with Periodo.Semestrale.
            Return GetSemester(CInt(Date.ParseExact([Date], "yyyyMMdd", New DateTimeFormatInfo).ToString("MM")))
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    Public Function GetSemester(ByVal [Date] As Date) As Semestre
        Try
            Return GetSemester([Date].Month)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    Public Function GetSemester(ByVal Month As Integer) As Semestre
        Try
            ' -1 from GetMonthGroup becomes the Semestre result.
            Return GetMonthGroup(Month, Periodo.Semestrale)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

#End Region

#End Region

#Region " Periodo "
    ''' <summary>
    ''' First day of the block of months holding Data, with no return type declared, so the result
    ''' is typed as Object. Nessuno and unknown values return Data unchanged, time included. Every
    ''' other case drops the time.
    ''' </summary>
    Public Shared Function PrimoGiornoInPeriodo(ByVal Data As Date, ByVal Periodo As Periodo)
        Select Case Periodo
            Case Periodo.Nessuno : Return Data
            Case Periodo.Mensile : Return New Date(Data.Year, Data.Month, 1)
            ' Integer division snaps the month down to its block's first month: with a period
            ' value of 4, August (8) gives (7 \ 4) * 4 + 1 = 5, so May 1.
            Case Periodo.Bimestrale, Periodo.Trimestrale, Periodo.Quadrimestrale, Periodo.Semestrale : Return New Date(Data.Year, ((Data.Month - 1) \ Periodo) * Periodo + 1, 1)
            Case Periodo.Annuale : Return New Date(Data.Year, 1, 1)
            Case Else : Return Data
        End Select
    End Function

    ''' <summary>
    ''' Last day of the block of months holding Data. The cases mirror PrimoGiornoInPeriodo, and no
    ''' exception is caught.
    ''' </summary>
    Public Shared Function UltimoGiornoInPeriodo(ByVal Data As Date, ByVal Periodo As Periodo)
        Select Case Periodo
            Case Periodo.Nessuno : Return Data
            Case Periodo.Mensile : Return New Date(Data.Year, Data.Month, Date.DaysInMonth(Data.Year, Data.Month))
            ' Builds the first of the block's last month, moves ahead one month and back one day,
            ' so month length and leap years need no table. With a value of 2, February 2024 gives
            ' Feb 29.
            Case Periodo.Bimestrale, Periodo.Trimestrale, Periodo.Quadrimestrale, Periodo.Semestrale : Dim Dat = New Date(Data.Year, ((Data.Month - 1) \ Periodo) * Periodo + Periodo, 1) : Dat = Dat.AddMonths(1) : Return Dat.AddDays(-1)
            Case Periodo.Annuale : Return New Date(Data.Year, 12, 31)
            Case Else : Return Data
        End Select
    End Function

    Public Shared Function GiorniInPeriodo(ByVal Periodo As Periodo)
        Select Case Periodo
            Case Periodo.Nessuno : Return 0
            ' An approximate length: the enum value times 30 days. Annuale is 365 and Nessuno is
            ' 0, with no leap or month-length adjustment.
            Case Periodo.Mensile, Periodo.Bimestrale, Periodo.Trimestrale, Periodo.Quadrimestrale, Periodo.Semestrale : Return Periodo * 30
            Case Periodo.Annuale : Return 365
            Case Else : Return 0
        End Select
    End Function
#End Region

#Region " DateTimes "

    ''' <summary>Restituisce la Data al nuovo intervallo di tempo richiesto, arrotondata in una delle 3 direzioni possibili (minore, maggiore o nearest).</summary>
    ''' <param name="BaseDate">Timestamp da cui partire (ad es. 8.00.00. Può essere usato anche come "offset" se si sta cercando di pilotare in qualche modo gli arrotondamenti)</param>
    Public Function RoundDateTime(ByVal [date] As DateTime, ByVal minutes As Integer, ByVal direction As DateRoundDir, Optional ByVal BaseDate As Date = Nothing) As Date
        Try
            Dim TmpTimeSpan As TimeSpan
            Dim timespans_per_day As Integer ' number of timespans per day
            Dim datefloor As DateTime
            ' AutoNearest ignores BaseDate and rounds to evenly spaced slots counted from
            ' midnight.
            If direction = DateRoundDir.AutoNearest Then
                ' Slots per day. For 15 minutes that is 24 * 4 = 96. Steps that do not divide 60
                ' still make 60 \ minutes slots per hour, so a step of 7 spaces the slots 7.5
                ' minutes apart.
                timespans_per_day = 24 * Math.Floor(60 / minutes)
                datefloor = [date].Date
                ' Fraction of the day times slots, rounded, then converted back to days. For 10:08
                ' with 15 minutes, 0.4222 * 96 = 40.53 becomes 41, giving 10:15. An exact half
                ' goes to the even slot.
                Return datefloor.AddDays(Math.Round([date].Subtract([date].Date).TotalDays * (timespans_per_day)) / (timespans_per_day))
            Else
                ' The other directions measure from BaseDate. When it is left out it defaults to
                ' Date.MinValue, whose midnight keeps the steps aligned to the clock.
                Select Case direction
                    Case DateRoundDir.Up
                        ' Up adds a full step before flooring, so 08:07 with 15 minutes from 08:00
                        ' gives 22 minutes, floored to 15, which is 08:15.
                        TmpTimeSpan = [Date].Subtract(BaseDate).Add(New TimeSpan(0, minutes, 0))
                    Case DateRoundDir.Down
                        TmpTimeSpan = [Date].Subtract(BaseDate)
                    Case Else
                        ' Nearest adds half a step, rounded down to whole minutes: 08:07 gives 14
                        ' and stays at 08:00, while 08:08 gives 15 and becomes 08:15.
                        TmpTimeSpan = [Date].Subtract(BaseDate).Add(New TimeSpan(0, Math.Floor(minutes / 2), 0))
                End Select
                ' This keeps a time that is already aligned before any step is added. TotalMinutes
                ' includes seconds.
                If [Date].Subtract(BaseDate).TotalMinutes Mod minutes = 0 Then Return [Date]
                ' Floors to a whole number of steps from BaseDate. Seconds and fractions are
                ' dropped from the result.
                Return BaseDate.Add(New TimeSpan(0, Math.Floor(TmpTimeSpan.TotalMinutes / minutes) * minutes, 0))
            End If
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>Dato un TimeSpan, restituisce in formato HHCC</summary>
    Public Function ConvertToHHCC(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Integer) As String
        Try
            ' Converts to whole minutes first. Math.Round on the Double uses banker's rounding on
            ' exact halves.
            Dim totalMinutes As Decimal = Math.Round(New TimeSpan(hours, minutes, seconds).TotalMinutes, 0)
            Return ConvertToHHCC(totalMinutes)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function

    ''' <summary>Dato un TimeSpan, restituisce in formato HHCC</summary>
    Public Function ConvertToHHCC(ByVal ts As TimeSpan) As String
        Try
            ' Rounds the TimeSpan to whole minutes, then uses the decimal overload.
            Dim totalMinutes As Decimal = Math.Round(ts.TotalMinutes, 0)
            Return ConvertToHHCC(totalMinutes)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function

    ''' <summary>Dato un TimeSpan, restituisce in formato HHCC</summary>
    Public Function ConvertToHHCC(ByVal totalMinutes As Decimal) As String
        Try
            ' HHCC means hours and hundredths of an hour. 90 minutes gives 1.50, so "0150"; 500
            ' minutes gives 8.33, so "0833". "0000" is only a minimum width, so 100 hours or more
            ' yields more than four digits.
            Return (Math.Round(totalMinutes / 60, 2) * 100).ToString("0000")
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function

    ''' <summary>Dato un TimeSpan, restituisce in formato HH:MM es. 8h 30m, 3d 8h 30m</summary>
    Public Function ConvertFromHHCCToHHMM(ByVal totalHours As Decimal) As String
        ' Reads a decimal number of hours and writes it as hours and minutes. 1.5 gives "1h 30m"
        ' and 27.5 gives "27h 30m"; hours are never split into days.
        Try
            'Gestione dei valori negativi
            Dim isNegative As Boolean = totalHours < 0
            ' Works on the magnitude so that truncating and rounding behave the same for both
            ' signs. The sign is put back only in the final text.
            If isNegative Then totalHours = Math.Abs(totalHours)

            Dim hour As Integer = Convert.ToInt32(Math.Truncate(totalHours))
            ' Minutes round half away from zero, so 0.5 minute rounds up.
            Dim min As Integer = Convert.ToInt32(Math.Round((totalHours - hour) * 60, 0, MidpointRounding.AwayFromZero))
            ' Carries a rounded-up 60 minutes into the hour: 0.999 gives 59.94 minutes, rounded to
            ' 60, so the result is "1h".
            If min = 60 Then hour += 1 : min = 0

            ' Zero, and any value that rounds to no minutes, is shown as "-", even when negative.
            If hour = 0 AndAlso min = 0 Then Return "-"
            ' Empty parts are left out and Trim removes the space left after "h" when there are no
            ' minutes, so 8.0 gives "8h" and -0.5 gives "-30m".
            Return $"{If(isNegative, "-", "")}{If(hour <> 0, hour & "h ", "")}{If(min <> 0, min & "m", "")}".Trim
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Supports only the formats listed below, filling a fixed-size character array digit by digit
    ''' instead of using culture formatting. Anything else is logged under Login.Utente and gives an
    ''' empty string.
    ''' </summary>
    Public Function FormatDateTime(ByVal dt As Date, ByVal format As String) As String
        Try
            Dim buffer() As Char = Nothing
            Select Case format
                Case "dd/MM/yyyy"
                    ' ReDim sets the upper bound, so buffer(9) holds the 10 characters of
                    ' "dd/MM/yyyy".
                    ReDim buffer(9)
                    WriteDateTime_2Char(buffer, 0, dt.Day)
                    buffer(2) = "/"
                    WriteDateTime_2Char(buffer, 3, dt.Month)
                    buffer(5) = "/"
                    WriteDateTime_4Char(buffer, 6, dt.Year)
                Case "MM/dd/yyyy"
                    ReDim buffer(9)
                    WriteDateTime_2Char(buffer, 0, dt.Month)
                    buffer(2) = "/"
                    WriteDateTime_2Char(buffer, 3, dt.Day)
                    buffer(5) = "/"
                    WriteDateTime_4Char(buffer, 6, dt.Year)
                Case "MMdd"
                    ReDim buffer(3)
                    WriteDateTime_2Char(buffer, 0, dt.Month)
                    WriteDateTime_2Char(buffer, 2, dt.Day)
                Case "dd/MM/yyyy HH:mm:ss"
                    ReDim buffer(18)
                    WriteDateTime_2Char(buffer, 0, dt.Day)
                    buffer(2) = "/"
                    WriteDateTime_2Char(buffer, 3, dt.Month)
                    buffer(5) = "/"
                    WriteDateTime_4Char(buffer, 6, dt.Year)
                    buffer(10) = " "

                    WriteDateTime_2Char(buffer, 11, dt.Hour)
                    buffer(13) = ":"
                    WriteDateTime_2Char(buffer, 14, dt.Minute)
                    buffer(16) = ":"
                    WriteDateTime_2Char(buffer, 17, dt.Second)
                Case "HH:mm:ss"
                    ReDim buffer(7)
                    WriteDateTime_2Char(buffer, 0, dt.Hour)
                    buffer(2) = ":"
                    WriteDateTime_2Char(buffer, 3, dt.Minute)
                    buffer(5) = ":"
                    WriteDateTime_2Char(buffer, 6, dt.Second)
                Case "HH:mm"
                    ReDim buffer(4)
                    WriteDateTime_2Char(buffer, 0, dt.Hour)
                    buffer(2) = ":"
                    WriteDateTime_2Char(buffer, 3, dt.Minute)
                Case "yyyyMMdd"
                    ReDim buffer(7)
                    WriteDateTime_4Char(buffer, 0, dt.Year)
                    WriteDateTime_2Char(buffer, 4, dt.Month)
                    WriteDateTime_2Char(buffer, 6, dt.Day)
                Case "yyyyMMddHHmmss"
                    ReDim buffer(13)
                    WriteDateTime_4Char(buffer, 0, dt.Year)
                    WriteDateTime_2Char(buffer, 4, dt.Month)
                    WriteDateTime_2Char(buffer, 6, dt.Day)
                    WriteDateTime_2Char(buffer, 8, dt.Hour)
                    WriteDateTime_2Char(buffer, 10, dt.Minute)
                    WriteDateTime_2Char(buffer, 12, dt.Second)
                Case "yyyy-MM-dd HH:mm:ss"
                    ReDim buffer(18)
                    WriteDateTime_4Char(buffer, 0, dt.Year)
                    buffer(4) = "-"
                    WriteDateTime_2Char(buffer, 5, dt.Month)
                    buffer(7) = "-"
                    WriteDateTime_2Char(buffer, 8, dt.Day)
                    buffer(10) = " "

                    WriteDateTime_2Char(buffer, 11, dt.Hour)
                    buffer(13) = ":"
                    WriteDateTime_2Char(buffer, 14, dt.Minute)
                    buffer(16) = ":"
                    WriteDateTime_2Char(buffer, 17, dt.Second)
                Case "MMyyyy"
                    ReDim buffer(5)
                    WriteDateTime_2Char(buffer, 0, dt.Month)
                    WriteDateTime_4Char(buffer, 2, dt.Year)
                Case Else
                    ' This unsupported-format exception is caught below and turned into the
                    ' empty-string result.
                    Throw New Exception("er_FormatNotImplemented")
            End Select
            Return New String(buffer)
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes value as two zero-padded digits at offset. It assumes 0 to 99, which holds for every
    ''' date and time part passed in.
    ''' </summary>
    Private Sub WriteDateTime_2Char(ByRef buffer() As Char, ByVal offset As Integer, ByVal value As Integer)
        Try
            ' VB converts "0" to the number 0 here, so the sum is the digit itself and its text
            ' becomes the stored character: 7 gives "0" then "7".
            buffer(offset) = (Math.Floor(value / 10) + "0").ToString
            buffer(offset + 1) = ((value Mod 10) + "0").ToString
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Writes value as four zero-padded digits at offset. The Date type keeps years between 1 and
    ''' 9999.
    ''' </summary>
    Private Sub WriteDateTime_4Char(ByRef buffer() As Char, ByVal offset As Integer, ByVal value As Integer)
        Try
            ' Thousands, hundreds, tens and units in turn: 2024 gives 2, Floor(20.24) Mod 10 = 0,
            ' Floor(202.4) Mod 10 = 2 and 4.
            buffer(offset) = (Math.Floor(value / 1000) + "0").ToString
            buffer(offset + 1) = ((Math.Floor(value / 100) Mod 10) + "0").ToString
            buffer(offset + 2) = ((Math.Floor(value / 10) Mod 10) + "0").ToString
            buffer(offset + 3) = ((value Mod 10) + "0").ToString
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
