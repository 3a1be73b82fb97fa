' Working-time calculations over a production calendar that is read one day at a time through
' RecuperaGiornoCalendarioProduzioneDaData, with each day keyed as a yyyyMMdd integer. Each
' operation comes in up to three overloads. The first opens its own ODBC connection from
' Login.DBAziendaString, the second takes an open connection, and the third also takes an optional
' transaction and does the actual work; the other two only delegate to it. A day counts as working
' when its Chiave is positive and its TipoGiorno is Lavorativo, usually also requiring
' OreLavorative above zero. A day with no positive Chiave raises an exception whose message names
' that date. Failures are logged with Login.Utente; the day count rethrows, while the other
' operations return 0, Nothing, TimeSpan.MinValue or False.
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports TelnoVan.TelnoVan
Imports PWKernel.Administrator

Partial Public Class FunzioniCalendario

    ''' <summary>
    ''' Delegates with no transaction. The worker logs and rethrows, so a failure here is logged
    ''' twice before it reaches the caller.
    ''' </summary>
    Public Function RecuperaGGlavorativiTraDate(ByRef DBdata As OdbcConnection,
                                                  ByVal DataPartenza As Date,
                                                  ByVal DataFine As Date) As Integer
        Try
            Return RecuperaGGlavorativiTraDate(DBdata, Nothing, DataPartenza, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Counts working days in the half-open range (DataInizio, DataFine] by date only. It returns 0
    ''' when either date is Date.MinValue or when DataFine is not after DataInizio, because the day
    ''' difference is then zero or negative and the loop never runs. Example: from Friday to the
    ''' next Monday it checks Saturday, Sunday and Monday; with a non-working weekend the result is
    ''' 1.
    ''' </summary>
    Public Function RecuperaGGlavorativiTraDate(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByVal DataInizio As Date,
                                                  ByVal DataFine As Date) As Integer
        Try
            Dim NumberOfDay As Integer = 0
            If DataInizio > Date.MinValue AndAlso DataFine > Date.MinValue Then
                ' The day difference is taken between the dates, times ignored. The loop then walks from the
                ' end date back to the day after the start. The start day is excluded and the end
                ' day is included: Mon to Fri checks Tue, Wed, Thu and Fri.
                Dim tempGGtraDate As Integer = CInt(DataFine.Date.Subtract(DataInizio.Date).TotalDays)
                Dim DayCounter As Integer = 0
                Dim ExpCal As GiornoCalendarioProduzione
                ExpCal = New GiornoCalendarioProduzione
                ' One calendar lookup is made per day in the span, so the cost grows linearly with
                ' the distance between the dates.
                While tempGGtraDate > 0
                    ExpCal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran,
                                                         CInt(DataInizio.AddDays(tempGGtraDate).ToString("yyyyMMdd")), "")
                    ' A day typed Lavorativo but with zero OreLavorative is skipped without error;
                    ' only a missing day (Chiave not positive) aborts the count.
                    If ExpCal.Chiave > 0 AndAlso ExpCal.TipoGiorno = TipoGiornoCalendario.Lavorativo AndAlso ExpCal.OreLavorative > 0 Then
                        DayCounter += 1
                    ElseIf ExpCal.Chiave <= 0 Then
                        ' The message suffix is the yyyyMMdd of the day that has no calendar
                        ' record. Because this is thrown inside the Try, it is logged and then
                        ' rethrown by the Catch.
                        Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataInizio.AddDays(tempGGtraDate).ToString("yyyyMMdd"))
                    End If
                    tempGGtraDate -= 1
                End While
                NumberOfDay = DayCounter
            End If
            Return NumberOfDay
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for one calculation. Finally closes it if Open or the
    ''' calculation failed, and the state check prevents a second Close after the normal path has
    ''' already closed it. Any error yields 0.
    ''' </summary>
    Public Function RecuperaHHLavorativeTraDate(ByVal DataPartenza As Date,
                                                ByVal DataFine As Date,
                                                ByVal CalcOreLavorate As Boolean) As Decimal
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RisultatoFunzione As Decimal
            RisultatoFunzione = RecuperaHHLavorativeTraDate(DBData, Nothing, DataPartenza, DataFine, CalcOreLavorate)

            DBData.Close()
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction; errors give 0, so a zero result cannot be told apart from a
    ''' range with no working hours.
    ''' </summary>
    Public Function RecuperaHHLavorativeTraDate(ByRef DBdata As OdbcConnection,
                                                ByVal DataPartenza As Date,
                                                ByVal DataFine As Date,
                                                ByVal CalcOreLavorate As Boolean) As Decimal
        Try
            Return RecuperaHHLavorativeTraDate(DBdata, Nothing, DataPartenza, DataFine, CalcOreLavorate)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sums OreLavorative for every working day from DataInizio to DataFine, both ends included.
    ''' Comparisons keep the time of day because DataInizio is advanced with AddDays(1): a start at
    ''' 10:00 and an end at 08:00 on a later date stops before the end date. Returns 0 for
    ''' Date.MinValue inputs, for an empty range, or on any error, including a missing calendar day.
    ''' </summary>
    Public Function RecuperaHHLavorativeTraDate(ByRef DBdata As OdbcConnection,
                                                ByRef DBdataTran As OdbcTransaction,
                                                ByVal DataInizio As Date,
                                                ByVal DataFine As Date,
                                                ByVal CalcOreLavorate As Boolean) As Decimal
        Try
            Dim NumberOfHour As Decimal = 0
            If DataInizio > Date.MinValue AndAlso DataFine > Date.MinValue Then
                Dim ExpCal As GiornoCalendarioProduzione = New GiornoCalendarioProduzione
                Dim DataFineCalc As Date = DataFine
                ' With CalcOreLavorate set and today inside the range, the walk stops at today's
                ' midnight, so only hours already worked are counted and future days are ignored.
                If CalcOreLavorate AndAlso
                   Date.Today >= DataInizio AndAlso
                   Date.Today <= DataFine Then DataFineCalc = Date.Today
                While DataInizio <= DataFineCalc
                    ExpCal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran,
                                                                          CInt(DataInizio.ToString("yyyyMMdd")), "")
                    If ExpCal.Chiave > 0 AndAlso
                       ExpCal.TipoGiorno = TipoGiornoCalendario.Lavorativo AndAlso
                       ExpCal.OreLavorative > 0 Then
                        ' The partial-today branch is reached only when DataInizio has reached
                        ' exactly Date.Today, which requires the start to carry no time of day.
                        If CalcOreLavorate AndAlso
                       DataInizio = Date.Today Then
                            ' Current time at minute precision; seconds are dropped before
                            ' comparing with the shift bounds.
                            Dim OraAttuale As TimeSpan = New TimeSpan(Date.Now.Hour, Date.Now.Minute, 0)
                            ' Before the shift starts, today adds nothing. After OraFine it adds
                            ' the full OreLavorative. In between it adds the hours elapsed since
                            ' OraInizio: with OraInizio 08:00 and a current time of 10:30, that is
                            ' 2.5.
                            If OraAttuale < ExpCal.OraInizio Then
                            ElseIf OraAttuale > ExpCal.OraFine Then
                                NumberOfHour += ExpCal.OreLavorative
                            Else
                                ' TotalHours is a Double and is widened implicitly into the
                                ' Decimal total.
                                NumberOfHour += OraAttuale.Subtract(ExpCal.OraInizio).TotalHours
                            End If
                        Else
                            NumberOfHour += ExpCal.OreLavorative
                        End If
                    ElseIf ExpCal.Chiave <= 0 Then
                        ' Unlike the day counter, this message concatenates the date in its
                        ' default string form, not as yyyyMMdd.
                        Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataInizio)
                    End If
                    DataInizio = DataInizio.AddDays(1)
                End While
            End If
            Return NumberOfHour
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, which is a zero TimeSpan, both on error and for invalid input, so the
    ''' caller cannot distinguish the two.
    ''' </summary>
    Public Function RecuperaHHLavorativeTraDateOra(ByVal DataPartenza As Date,
                                                   ByVal DataFine As Date) As Timespan
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RisultatoFunzione As Timespan
            RisultatoFunzione = RecuperaHHLavorativeTraDateOra(DBData, Nothing, DataPartenza, DataFine)

            DBData.Close()
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaHHLavorativeTraDateOra(ByRef DBdata As OdbcConnection,
                                                   ByVal DataPartenza As Date,
                                                   ByVal DataFine As Date) As Timespan
        Try
            Return RecuperaHHLavorativeTraDateOra(DBdata, Nothing, DataPartenza, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns working time between two date-times as a TimeSpan whose Days part counts full
    ''' working days strictly between the dates and whose hours part holds the partial time of the
    ''' first and last day. Returns Nothing when either date is Date.MinValue or DataFine is not
    ''' after DataInizio. Example with an 08:00–17:00 shift on every weekday: Monday 14:00 to
    ''' Wednesday 10:00 gives 3 h + 1 day + 2 h, which is 1.05:00:00.
    ''' </summary>
    Public Function RecuperaHHLavorativeTraDateOra(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ByVal DataInizio As Date,
                                                   ByVal DataFine As Date) As Timespan
        Try
            Dim hhLavorate As Decimal = 0

            If DataInizio.Date <= Date.MinValue OrElse
                DataFine.Date <= Date.MinValue Then Return Nothing

            If DataFine <= DataInizio Then Return Nothing

            Dim tempDate As Date = DataInizio.Date
            Dim NumberOFDays As Integer = 0
            Dim ExpCal As GiornoCalendarioProduzione = New GiornoCalendarioProduzione


            ' Same-day case: the start is raised to the shift start and the end is lowered to the
            ' shift end. With an 08:00–17:00 shift, 07:00–12:00 gives 4 h. For 18:00–19:00 the
            ' clamped end is 17:00 and the difference is negative, so Math.Max yields 0.
            If DataInizio.Date = DataFine.Date Then
                ExpCal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran,
                                                         CInt(tempDate.ToString("yyyyMMdd")), "")
                If ExpCal.Chiave <= 0 Then Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & tempDate)
                If ExpCal.TipoGiorno = TipoGiornoCalendario.Lavorativo Then
                    Dim DataInizioOraInizio As TimeSpan = If(tempDate.Date = DataInizio.Date AndAlso ExpCal.OraInizio > DataInizio.TimeOfDay, ExpCal.OraInizio, DataInizio.TimeOfDay)
                    Dim DataInizioOraFine As TimeSpan = If(tempDate.Date = DataFine.Date AndAlso ExpCal.OraFine < DataFine.TimeOfDay, ExpCal.OraFine, DataFine.TimeOfDay)


                    hhLavorate += Math.Max(0, (DataInizioOraFine - DataInizioOraInizio).TotalHours)
                End If
            Else
                ' First day of a multi-day range: only the start time is clamped; the end is
                ' always the shift's OraFine.
                ExpCal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran,
                                                                CInt(tempDate.ToString("yyyyMMdd")), "")
                If ExpCal.Chiave <= 0 Then Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & tempDate)
                'Primo giorno
                If ExpCal.TipoGiorno = TipoGiornoCalendario.Lavorativo Then
                    Dim DataInizioOraInizio As TimeSpan = If(ExpCal.OraInizio > DataInizio.TimeOfDay, ExpCal.OraInizio, DataInizio.TimeOfDay)
                    Dim DataInizioOraFine As TimeSpan = ExpCal.OraFine

                    hhLavorate += Math.Max(0, (DataInizioOraFine - DataInizioOraInizio).TotalHours)
                End If

                'Ultimo Giorno
                Dim CompleteOraInizio, CompleteOraFine As String
                If Login.DBType = TelnoVan.TelnoVan.DBType.DB2 Then
                    CompleteOraInizio = "TIMESTAMP(TIME(ORAINIZIO))"
                    CompleteOraFine = "TIMESTAMP(TIME(ORAFINE))"
                Else
                    CompleteOraInizio = "CAST(ORAINIZIO AS TIME)"
                    CompleteOraFine = "CAST(ORAFINE AS TIME)"
                End If
                ' Counts working days strictly between the two dates by comparing DATA with
                ' yyyyMMdd literals. When DataFine is the day after DataInizio the BETWEEN bounds
                ' are inverted, so no rows match and the count is 0. These days also need
                ' ORELAVORATIVE > 0, while the first and last day only test TipoGiorno.
                Dim SQL As String = "SELECT COUNT(*) " & _
                             " FROM dt_calendar_prz" & _
                             " WHERE DATA BETWEEN " & DataInizio.AddDays(1).ToString("yyyyMMdd") & " AND " & DataFine.AddDays(-1).ToString("yyyyMMdd") & _
                             " AND TIPOGIORNO = 'L' AND ORELAVORATIVE > 0"
                Dim SqlCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
                ' The scalar COUNT is converted implicitly to Integer.
                NumberOFDays = SqlCommand.ExecuteScalar

                ExpCal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran,
                                                   CInt(DataFine.Date.ToString("yyyyMMdd")), "")
                If ExpCal.Chiave <= 0 Then Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataFine.Date)

                ' Last day: time is counted from the shift start up to the earlier of OraFine and
                ' DataFine's time of day. An end before the shift start contributes 0.
                If ExpCal.TipoGiorno = TipoGiornoCalendario.Lavorativo Then
                    Dim DataFineOraInizio As TimeSpan = ExpCal.OraInizio
                    Dim DataFineOraFine As TimeSpan = If(ExpCal.OraFine < DataFine.TimeOfDay, ExpCal.OraFine, DataFine.TimeOfDay)

                    hhLavorate += Math.Max(0, (DataFineOraFine - DataFineOraInizio).TotalHours)


                End If

            End If

            ' The day count becomes whole 24-hour days of the TimeSpan. TimeSpan.Add carries any
            ' partial total of 24 hours or more over into Days.
            Return (New TimeSpan(NumberOFDays, 0, 0, 0)).Add(TimeSpan.FromHours(hhLavorate))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Error returns TimeSpan.MinValue, which separates a failure from the zero TimeSpan that the
    ''' worker returns for invalid or empty ranges.
    ''' </summary>
    Public Function RecuperaHHLavorativeEffettiveTraDateOra(ByVal DataPartenza As Date,
                                                   ByVal DataFine As Date) As Timespan
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RisultatoFunzione As Timespan
            RisultatoFunzione = RecuperaHHLavorativeEffettiveTraDateOra(DBData, Nothing, DataPartenza, DataFine)

            DBData.Close()
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TimeSpan.MinValue
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction; errors give TimeSpan.MinValue.
    ''' </summary>
    Public Function RecuperaHHLavorativeEffettiveTraDateOra(ByRef DBdata As OdbcConnection,
                                                   ByVal DataPartenza As Date,
                                                   ByVal DataFine As Date) As Timespan
        Try
            Return RecuperaHHLavorativeEffettiveTraDateOra(DBdata, Nothing, DataPartenza, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TimeSpan.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Same structure as RecuperaHHLavorativeTraDateOra, but the middle days add their actual shift
    ''' length instead of a day count, so the result is pure working time. Same example: 3 h + 9 h +
    ''' 2 h = 14 h. The MinValue check here compares full date-times rather than dates.
    ''' </summary>
    Public Function RecuperaHHLavorativeEffettiveTraDateOra(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ByVal DataInizio As Date,
                                                   ByVal DataFine As Date) As Timespan
        Try
            Dim hhLavorate As Timespan = Nothing

            If DataInizio <= Date.MinValue OrElse
                DataFine <= Date.MinValue Then Return Nothing

            If DataFine <= DataInizio Then Return Nothing

            Dim tempDate As Date = DataInizio.Date
            Dim ExpCal As GiornoCalendarioProduzione = New GiornoCalendarioProduzione


            If DataInizio.Date = DataFine.Date Then
                ExpCal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran,
                                                         CInt(tempDate.ToString("yyyyMMdd")), "")
                If ExpCal.Chiave <= 0 Then Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & tempDate)
                If ExpCal.TipoGiorno = TipoGiornoCalendario.Lavorativo Then
                    Dim DataInizioOraInizio As TimeSpan = If(tempDate.Date = DataInizio.Date AndAlso ExpCal.OraInizio > DataInizio.TimeOfDay, ExpCal.OraInizio, DataInizio.TimeOfDay)
                    Dim DataInizioOraFine As TimeSpan = If(tempDate.Date = DataFine.Date AndAlso ExpCal.OraFine < DataFine.TimeOfDay, ExpCal.OraFine, DataFine.TimeOfDay)


                    ' Built from Ticks so sub-minute precision survives; negative spans are
                    ' clamped to zero.
                    hhLavorate += New TimeSpan(Math.Max(0, (DataInizioOraFine - DataInizioOraInizio).Ticks))
                End If
            Else
                ExpCal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran,
                                                                CInt(tempDate.ToString("yyyyMMdd")), "")
                If ExpCal.Chiave <= 0 Then Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & tempDate)
                'Primo giorno
                If ExpCal.TipoGiorno = TipoGiornoCalendario.Lavorativo Then
                    Dim DataInizioOraInizio As TimeSpan = If(ExpCal.OraInizio > DataInizio.TimeOfDay, ExpCal.OraInizio, DataInizio.TimeOfDay)
                    Dim DataInizioOraFine As TimeSpan = ExpCal.OraFine

                    hhLavorate += New TimeSpan(Math.Max(0, (DataInizioOraFine - DataInizioOraInizio).Ticks))
                End If

                'Ultimo Giorno
                Dim CompleteOraInizio, CompleteOraFine As String
                ' DB2 and the other database types need different SQL to turn ORAINIZIO and
                ' ORAFINE into comparable time values before Utility.SQL_DateDiff takes their
                ' difference in minutes.
                If Login.DBType = TelnoVan.TelnoVan.DBType.DB2 Then
                    CompleteOraInizio = "TIMESTAMP(TIME(ORAINIZIO))"
                    CompleteOraFine = "TIMESTAMP(TIME(ORAFINE))"
                Else
                    CompleteOraInizio = "CAST(ORAINIZIO AS TIME)"
                    CompleteOraFine = "CAST(ORAFINE AS TIME)"
                End If

                ' Sums the shift length in hours for every day typed 'L' strictly between the
                ' dates; days typed 'L' with zero ORELAVORATIVE still add their ORAINIZIO–ORAFINE
                ' span. COALESCE turns the empty set, for example on consecutive dates, into 0.0,
                ' and dividing by 60.0 keeps fractional hours. The scalar is cast to Double before
                ' FromHours.
                hhLavorate += TimeSpan.FromHours(CType(New OdbcCommand("SELECT COALESCE(" &
                                             "SUM(" & Utility.SQL_DateDiff(CompleteOraInizio, DateColType.Time, CompleteOraFine, DateColType.Time, TelnoVan.TelnoVan.DatePart.Minute) & "/60.0" &
                                             "),0.0) " & _
                                             " FROM DT_CALENDAR_PRZ WHERE DATA BETWEEN " & DataInizio.AddDays(1).ToString("yyyyMMdd") & " AND " & DataFine.AddDays(-1).ToString("yyyyMMdd") & " AND TIPOGIORNO = 'L'", DBdata, DBdataTran).ExecuteScalar, Double))

                ExpCal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran,
                                                   CInt(DataFine.Date.ToString("yyyyMMdd")), "")
                If ExpCal.Chiave <= 0 Then Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & DataFine.Date)

                If ExpCal.TipoGiorno = TipoGiornoCalendario.Lavorativo Then
                    Dim DataFineOraInizio As TimeSpan = ExpCal.OraInizio
                    Dim DataFineOraFine As TimeSpan = If(ExpCal.OraFine < DataFine.TimeOfDay, ExpCal.OraFine, DataFine.TimeOfDay)

                    hhLavorate += New TimeSpan(Math.Max(0, (DataFineOraFine - DataFineOraInizio).Ticks))
                End If

            End If

            Return hhLavorate
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TimeSpan.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection. On error it returns Nothing, which for a Date is Date.MinValue.
    ''' </summary>
    Public Function RecuperaProssimoGiornoLavorativo(ByVal DataPartenza As Date) As Date
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RisultatoFunzione As Date
            RisultatoFunzione = RecuperaProssimoGiornoLavorativo(DBData, Nothing, DataPartenza)

            DBData.Close()
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaProssimoGiornoLavorativo(ByRef DBData As OdbcConnection, ByVal DataPartenza As Date) As Date
        Try
            Return RecuperaProssimoGiornoLavorativo(DBData, Nothing, DataPartenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the first working day strictly after DataPartenza, keeping its time of day because
    ''' AddDays only moves the date. Example: from a Friday with a non-working weekend, it returns
    ''' the following Monday. The loop ends only on a working day or on a missing calendar day; the
    ''' latter throws, is logged, and yields Date.MinValue. A Date.MinValue input is returned
    ''' unchanged.
    ''' </summary>
    Public Function RecuperaProssimoGiornoLavorativo(ByRef DBdata As OdbcConnection,
                                                     ByRef DBdataTran As OdbcTransaction,
                                                       ByVal DataPartenza As Date) As Date
        Try
            Dim RisultatoFunzione As Date = DataPartenza
            Dim cal As GiornoCalendarioProduzione = New GiornoCalendarioProduzione
            If DataPartenza > Date.MinValue Then
                Do
                    RisultatoFunzione = RisultatoFunzione.AddDays(1)
                    cal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, Integer.Parse(RisultatoFunzione.ToString("yyyyMMdd")), "")

                    If cal.Chiave > 0 AndAlso
                    cal.TipoGiorno = TipoGiornoCalendario.Lavorativo AndAlso cal.OreLavorative > 0 Then Exit Do
                    If cal.Chiave <= 0 Then Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & RisultatoFunzione.ToString("yyyyMMdd"))
                Loop

            End If
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    Public Function RecuperaGiornoLavorativoOPrecedente(ByVal DataPartenza As Date) As Date
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RisultatoFunzione As Date
            RisultatoFunzione = RecuperaGiornoLavorativoOPrecedente(DBData, Nothing, DataPartenza)

            DBData.Close()
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaGiornoLavorativoOPrecedente(ByRef DBData As OdbcConnection, ByVal DataPartenza As Date) As Date
        Try
            Return RecuperaGiornoLavorativoOPrecedente(DBData, Nothing, DataPartenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns DataPartenza itself when it is a working day; otherwise it steps back one day at a
    ''' time. Example: a working Wednesday returns that Wednesday, and a Sunday returns the previous
    ''' Friday when Saturday is not working.
    ''' </summary>
    Public Function RecuperaGiornoLavorativoOPrecedente(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction,
                                                        ByVal DataPartenza As Date) As Date
        Try
            Dim RisultatoFunzione As Date = DataPartenza
            Dim cal As GiornoCalendarioProduzione = New GiornoCalendarioProduzione
            If DataPartenza > Date.MinValue Then
                Do
                    cal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, Integer.Parse(RisultatoFunzione.ToString("yyyyMMdd")), "")

                    If cal.Chiave > 0 AndAlso
                    cal.TipoGiorno = TipoGiornoCalendario.Lavorativo AndAlso cal.OreLavorative > 0 Then Exit Do
                    If cal.Chiave <= 0 Then Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & RisultatoFunzione.ToString("yyyyMMdd"))
                    ' The step back happens only after the current day has been checked, which is
                    ' what makes the start date eligible, unlike
                    ' RecuperaGiornoLavorativoPrecedente.
                    RisultatoFunzione = RisultatoFunzione.AddDays(-1)
                Loop

            End If
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaGiornoLavorativoPrecedente(ByVal DataPartenza As Date) As Date
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RisultatoFunzione As Date
            RisultatoFunzione = RecuperaGiornoLavorativoPrecedente(DBData, Nothing, DataPartenza)

            DBData.Close()
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaGiornoLavorativoPrecedente(ByRef DBData As OdbcConnection, ByVal DataPartenza As Date) As Date
        Try
            Return RecuperaGiornoLavorativoPrecedente(DBData, Nothing, DataPartenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the first working day strictly before DataPartenza: the date is decremented before
    ''' each lookup, so even a working start date is skipped. A missing calendar day ends the search
    ''' with Date.MinValue.
    ''' </summary>
    Public Function RecuperaGiornoLavorativoPrecedente(ByRef DBdata As OdbcConnection,
                                                       ByRef DBdataTran As OdbcTransaction,
                                                       ByVal DataPartenza As Date) As Date
        Try
            Dim RisultatoFunzione As Date = DataPartenza
            Dim cal As GiornoCalendarioProduzione = New GiornoCalendarioProduzione
            If DataPartenza > Date.MinValue Then
                Do
                    RisultatoFunzione = RisultatoFunzione.AddDays(-1)
                    cal = RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, Integer.Parse(RisultatoFunzione.ToString("yyyyMMdd")), "")

                    If cal.Chiave > 0 AndAlso
                    cal.TipoGiorno = TipoGiornoCalendario.Lavorativo AndAlso cal.OreLavorative > 0 Then Exit Do
                    If cal.Chiave <= 0 Then Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & RisultatoFunzione.ToString("yyyyMMdd"))
                Loop

            End If
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a connection and a
    ''' transaction, passing no transaction. Data is a yyyyMMdd integer. Any error is logged and
    ''' reported as False.
    ''' </summary>
    Public Function EsisteGiornoCalendarioProduzione(ByVal Data As Integer, ByVal Impianto As String) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RisultatoFunzione As Boolean
            RisultatoFunzione = EsisteGiornoCalendarioProduzione(DBData, Nothing, Data, Impianto)

            DBData.Close()
            Return RisultatoFunzione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

End Class
