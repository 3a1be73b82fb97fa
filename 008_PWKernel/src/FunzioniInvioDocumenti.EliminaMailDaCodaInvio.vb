' Works out when a queued email may be sent and removes queued emails or their document rows, all
' through ODBC. Each public method that takes only a key opens a connection from
' Login.DBAziendaString, begins a transaction, calls its overload that takes the connection and
' transaction, and commits only if that overload returns True. The inner overloads catch their own
' errors, log them and return False. The wrapper turns that False into an exception, so Commit is
' skipped and the Finally block closes the connection. The send-time calculator takes the caller's
' connection and transaction so its counts see rows the caller has not yet committed.
Imports System.Data.Odbc

Partial Public Class FunzioniInvioDocumenti

#Region "Accodamento documenti e invio email"

    ''' <summary>
    ''' Sets DataOraInvio to the first allowed send time. It starts from the configured time of day,
    ''' moves to tomorrow if that time has passed, then skips any day whose sent and queued rows
    ''' already reach nMaxDailyMail. Returns False only when an exception is caught and logged, and
    ''' DataOraInvio may then hold a partly computed value.
    ''' </summary>
    Private Function AccodaMailXInvio_CalcOraInvio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codeModello As String, ByVal codeComunicazione As Integer, ByVal oraMinInvMail As Decimal, ByVal nMaxDailyMail As Integer, ByRef DataOraInvio As DateTime) As Boolean
        Try
            ' The one-minute margin is the fallback time when no minimum hour is configured.
            Dim DateTimeNow As DateTime = (DateTime.Now.AddMinutes(1))
            Dim ora As Integer = DateTimeNow.Hour
            Dim minuto As Integer = DateTimeNow.Minute
            If oraMinInvMail > 0 Then
                ' oraMinInvMail holds hour and minute as a decimal, split on a comma, so it
                ' depends on a culture whose decimal separator is a comma. For example 8.30
                ' becomes "8,30", which gives ora 8 and minuto 30. A zero or negative value keeps
                ' the hour and minute of now plus one minute.
                ora = Integer.Parse(oraMinInvMail.ToString.Split(","c)(0))
                If oraMinInvMail.ToString.Split(","c).Length > 1 Then
                    minuto = Integer.Parse(oraMinInvMail.ToString.Split(","c)(1))
                End If
            End If
            ' Today's date is combined with the chosen hour and minute, and the seconds are set to
            ' 59, so the slot covers the whole minute.
            DataOraInvio = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, ora, minuto, 59, 59)
            ' If the configured time has already passed today, the slot moves to tomorrow at the
            ' same time. For example, at 14:00 with 8.30 configured, the result is tomorrow at
            ' 08:30:59. When the value is zero this step is skipped.
            If oraMinInvMail <> 0 AndAlso DateTimeNow > DataOraInvio Then
                Dim DateTimeNowPiuUno As DateTime = DateTime.Now.AddDays(1)
                DataOraInvio = New DateTime(DateTimeNowPiuUno.Year, DateTimeNowPiuUno.Month, DateTimeNowPiuUno.Day, ora, minuto, 59)
            End If
            ' The daily cap applies only when it is positive. A non-blank model code counts by
            ' model, otherwise a positive communication code counts by communication, and with
            ' neither set there is no cap.
            If nMaxDailyMail > 0 Then
                If If(codeModello, "").Trim <> "" Then
                    Dim trovata As Boolean = False
                    While trovata = False
                        Dim nCurrent As Integer = 0
                        ' The day's total is the already-archived documents plus the still-queued
                        ' mails for the same model, matched on the calendar date written as a
                        ' yyyyMMdd literal.
                        Dim sSql As String = "SELECT COUNT(*) from dt_arch_docinv WHERE MODELLOMAIL=? AND " & Utility.SQL_DateTimeToDate("DATAORAINVIO") & "=" & DataOraInvio.ToString("yyyyMMdd")
                        Dim DBcommand As New OdbcCommand(sSql, DBdata, DBdataTran)
                        DBcommand.Parameters.AddWithValue("@MODELLOMAIL", codeModello)
                        Dim objTmp As Object = DBcommand.ExecuteScalar
                        ' If the count comes back as Nothing or DBNull, it is treated as zero.
                        If Not objTmp Is Nothing AndAlso objTmp IsNot DBNull.Value Then
                            nCurrent = Integer.Parse(CStr(objTmp))
                        End If
                        sSql = "SELECT COUNT(*) from dt_arch_mailxinv WHERE MODELLOMAIL=? AND " & Utility.SQL_DateTimeToDate("DATAORAINVIO") & "=" & DataOraInvio.ToString("yyyyMMdd")
                        DBcommand = New OdbcCommand(sSql, DBdata, DBdataTran)
                        DBcommand.Parameters.AddWithValue("@MODELLOMAIL", codeModello)
                        objTmp = DBcommand.ExecuteScalar
                        If Not objTmp Is Nothing AndAlso objTmp IsNot DBNull.Value Then
                            nCurrent = nCurrent + Integer.Parse(CStr(objTmp))
                        End If
                        ' A day is passed over when its count has reached the cap. Each
                        ' skip adds one day and keeps the time of day, so a run of full days is
                        ' walked one query pair per day.
                        If nCurrent >= nMaxDailyMail Then
                            DataOraInvio = DataOraInvio.AddDays(1)
                        Else
                            trovata = True
                        End If

                    End While
                ElseIf codeComunicazione > 0 Then
                    Dim trovata As Boolean = False
                    While trovata = False
                        Dim nCurrent As Integer = 0
                        ' codeComunicazione is an Integer, so it is written directly into the SQL
                        ' text instead of being passed as a parameter.
                        Dim sSql As String = "SELECT COUNT(*) from dt_arch_docinv WHERE MODELLOMAIL='' AND COMUNICAZIONE=" & CStr(codeComunicazione) & " AND " & Utility.SQL_DateTimeToDate("DATAORAINVIO") & "=" & DataOraInvio.ToString("yyyyMMdd")
                        Dim DBcommand As New OdbcCommand(sSql, DBdata, DBdataTran)
                        Dim objTmp As Object = DBcommand.ExecuteScalar
                        If Not objTmp Is Nothing AndAlso objTmp IsNot DBNull.Value Then
                            nCurrent = Integer.Parse(CStr(objTmp))
                        End If
                        sSql = "SELECT COUNT(*) from dt_arch_mailxinv WHERE MODELLOMAIL='' AND COMUNICAZIONE=" & CStr(codeComunicazione) & " AND " & Utility.SQL_DateTimeToDate("DATAORAINVIO") & "=" & DataOraInvio.ToString("yyyyMMdd")
                        DBcommand = New OdbcCommand(sSql, DBdata, DBdataTran)
                        objTmp = DBcommand.ExecuteScalar
                        If Not objTmp Is Nothing AndAlso objTmp IsNot DBNull.Value Then
                            nCurrent = nCurrent + Integer.Parse(CStr(objTmp))
                        End If
                        If nCurrent >= nMaxDailyMail Then
                            DataOraInvio = DataOraInvio.AddDays(1)
                        Else
                            trovata = True
                        End If

                    End While
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone form that runs the deletion in its own transaction on the company database.
    ''' </summary>
    Public Function EliminaMailDaCodaInvio(ByVal ChiaveMail As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload reports failure by returning False, so this throw is what
            ' prevents the Commit below.
            If Not EliminaMailDaCodaInvio(DBdata, DBdataTran, ChiaveMail) Then
                Throw New Exception("er_EliminaMailDaCodaInvio")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes the document rows linked to the mail before the mail's header row, so no child row
    ''' is left pointing at a missing header. At least one document row and exactly one header row
    ''' must be deleted. Any other count throws, the method returns False, and the caller must not
    ''' commit.
    ''' </summary>
    Public Function EliminaMailDaCodaInvio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMail As Integer) As Boolean
        Try
            Dim whereRecord As New Specialized.StringCollection
            whereRecord.Add("CHIAVEMAIL=" & CStr(ChiaveMail))
            ' A mail with no document rows counts as a failure, and its header row is left
            ' untouched.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_arch_mailxinv_doc", whereRecord, True) <= 0 Then
                Throw New Exception("er_delete_dt_arch_mailxinv_doc_" & CStr(ChiaveMail))
            End If
            whereRecord = New Specialized.StringCollection
            whereRecord.Add("CHIAVE=" & CStr(ChiaveMail))
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_arch_mailxinv", whereRecord, True) <> 1 Then
                Throw New Exception("er_delete_dt_maildainviare_" & CStr(ChiaveMail))
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone form of the single-document deletion. It reuses the same error text as the mail
    ''' wrapper, so the log alone does not tell the two apart.
    ''' </summary>
    Public Function EliminaDocMailDaCodaInvio(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaDocMailDaCodaInvio(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaMailDaCodaInvio")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Removes only the document row whose own CHIAVE matches, and leaves the mail header in
    ''' dt_arch_mailxinv. Zero deleted rows counts as a failure.
    ''' </summary>
    Public Function EliminaDocMailDaCodaInvio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim whereRecord As New Specialized.StringCollection
            whereRecord.Add("CHIAVE=" & CStr(Chiave))
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_arch_mailxinv_doc", whereRecord, True) <= 0 Then
                Throw New Exception("er_delete_dt_arch_mailxinv_doc_" & CStr(Chiave))
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens both the company and archive databases without a transaction and passes the maximum
    ''' number of mails to send to the overload that takes both connections.
    ''' </summary>
    Public Function InviaMail(ByVal NumeroMaxMailDaInviare As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBarch As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBarch.ConnectionString = Login.DBArchivioString
            DBarch.Open()
            If Not Me.InviaMail(DBdata, DBarch, NumeroMaxMailDaInviare) Then
                Throw New Exception("er_InviaMail")
            End If
            DBdata.Close()
            DBarch.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on the error path too, closing whichever connection is still open, for example
            ' when the inner call fails after both were opened.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBarch.State <> ConnectionState.Closed Then
                DBarch.Close()
            End If
        End Try
    End Function

#End Region

End Class
