' Holds the data access for margin colour bands stored in pw_budget_margini, plus a check and a
' purge for the pending rows in tm_budget_spese. Each operation comes in up to three overloads.
' The no-connection overload opens its own ODBC connection from Login.DBAziendaString and, for
' writes, runs the work inside its own transaction. The connection-only overload passes Nothing as
' the transaction. The connection-plus-transaction overload builds and runs the SQL. Errors are
' never thrown to callers: each level logs through Utility.LogRecord and returns False, Nothing or
' stResult.Errore. Callers can therefore only tell a failure apart by that sentinel value.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Reports whether tm_budget_spese holds any row, using a connection it opens and closes
    ''' itself.
    ''' </summary>
    Public Function ControllaPresenzaBudgetInTransito() As Boolean
        Dim DBData = New Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Result As Boolean
            Dim DBDataTran As Data.Odbc.OdbcTransaction = Nothing
            ' Passes a Nothing transaction so the inner overload builds a command bound to the
            ' connection alone.
            Result = ControllaPresenzaBudgetInTransito(DBData, DBDataTran)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' A connection or query failure also ends here as False, so callers cannot tell "no
            ' rows" apart from "could not check".
            Return False
        Finally
            ' Runs on every exit path and closes the connection only when an exception left it
            ' open, since the success path has already closed it.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lets a caller reuse an open connection that has no active transaction.
    ''' </summary>
    Public Function ControllaPresenzaBudgetInTransito(ByRef DBData As Data.Odbc.OdbcConnection) As Boolean
        Try
            Return ControllaPresenzaBudgetInTransito(DBData, Nothing)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The command is enlisted in the transaction only when one is given, so the count sees
    ''' uncommitted rows written earlier in that same transaction.
    ''' </summary>
    Public Function ControllaPresenzaBudgetInTransito(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction) As Boolean
        Try
            ' Counts every row in the table with no DITTA filter, unlike the purge below, which is
            ' limited to the current company.
            Dim SQLstr As String = "SELECT COUNT(*) FROM tm_budget_spese"
            Dim iCmd As Data.Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                iCmd = New Data.Odbc.OdbcCommand(SQLstr, DBData)
            Else
                iCmd = New Data.Odbc.OdbcCommand(SQLstr, DBData, DBDataTran)
            End If
            ' A count of 0 gives False and any positive count gives True.
            Return (iCmd.ExecuteScalar() > 0)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Purges processed pending budget rows inside a transaction that it owns, so either the whole
    ''' delete commits or nothing does.
    ''' </summary>
    Public Function EliminaBudgetInTransito() As Boolean
        Dim DBData = New Data.Odbc.OdbcConnection
        Dim DBDataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' A False from the inner purge is turned into an exception so that control reaches the
            ' rollback in the Catch block.
            If Not EliminaBudgetInTransito(DBData, DBDataTran) Then Throw New Exception("er_EliminaBudgetInTransito")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' DBDataTran is still Nothing if the failure came before BeginTransaction returned, so
            ' there is nothing to roll back in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes, within the caller's transaction, the rows of the current company or of no company
    ''' that already carry an outcome in ESITO.
    ''' </summary>
    Public Function EliminaBudgetInTransito(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction) As Boolean
        Try
            Dim FiltriDelete = New Specialized.StringCollection
            ' Single quotes in the company code are doubled so the value stays inside its SQL
            ' string literal. Rows with a NULL or empty DITTA count as shared and are matched as
            ' well.
            FiltriDelete.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Me.Login.Azienda & "").Replace("'", "''") & "')")
            ' Under SQL comparison rules a NULL ESITO does not satisfy <> '', so rows whose ESITO
            ' is NULL or empty are kept.
            FiltriDelete.Add("ESITO <> ''")
            ' Only a negative return from DeleteRecord counts as failure, so deleting zero rows
            ' still returns True.
            If Me.Utility.DeleteRecord(DBData, DBDataTran, "tm_budget_spese", FiltriDelete, True) < 0 Then Throw New Exception("er_Utility.DeleteRecord tm_budget_spese")
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new ConfigurazioneMargine. The
    ''' caller must already have called MoveNext and received True. Any failure while reading or
    ''' converting a column is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaConfigurazioneMargine(ByVal RigheDati As IEnumerator(Of DataRow)) As ConfigurazioneMargine
        Try
            Dim Struttura As New ConfigurazioneMargine
            With Struttura
                ' Each column is assigned as read, with no DBNull handling here, so a NULL column
                ' must be acceptable to the matching property.
                .Chiave = RigheDati.Current("CHIAVE")
                .Tipo = RigheDati.Current("TIPO")
                .Operatore = RigheDati.Current("OPERATORE")
                .ValoreDa = RigheDati.Current("VALOREDA")
                .ValoreA = RigheDati.Current("VALOREA")
                .Colore = RigheDati.Current("COLORE")
                .PDF = RigheDati.Current("PDF")
            End With
            Return Struttura
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads one margin band by key on a connection of its own and treats a missing or invalid
    ''' result as an error.
    ''' </summary>
    Public Function RecuperaConfigurazioneMargine(ByVal Chiave As Integer) As ConfigurazioneMargine
        Dim DBData = New Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Struct As ConfigurazioneMargine
            Dim DBDataTran As Data.Odbc.OdbcTransaction = Nothing
            Struct = RecuperaConfigurazioneMargine(DBData, DBDataTran, Chiave)
            ' A key of zero or less is taken to mean no valid row came back. It is raised so the
            ' caller receives Nothing together with a log entry.
            If Struct.Chiave <= 0 Then Throw New Exception("er_RecuperaConfigurazioneMargine_" & Chiave)
            DBData.Close()
            Return Struct
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaConfigurazioneMargine(ByRef DBData As Data.Odbc.OdbcConnection, ByVal Chiave As Integer) As ConfigurazioneMargine
        Try
            Return RecuperaConfigurazioneMargine(DBData, Nothing, Chiave)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads the band with the given key, limited to the current company or to shared rows. Unlike
    ''' the list query, it does not filter on STATO.
    ''' </summary>
    Public Function RecuperaConfigurazioneMargine(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As ConfigurazioneMargine
        Try
            ' Chiave is an Integer, so it is appended without quotes. The company code has its
            ' quotes doubled.
            Dim SQLstr As String = "SELECT * FROM pw_budget_margini WHERE (DITTA IS NULL OR DITTA = '' OR DITTA  = '" & (Me.Login.Azienda & "").Replace("'", "''") & "') AND CHIAVE = " & Chiave

            Dim RigheDati As IEnumerator(Of DataRow) = Me.Utility.GetIEnumerator(DBData, DBDataTran, SQLstr, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQLstr)

            Dim Struttura As ConfigurazioneMargine
            Struttura = Nothing
            ' Only the first row is used. When no row matches, Struttura stays Nothing.
            If RigheDati.MoveNext Then
                Struttura = RiempiStrutturaConfigurazioneMargine(RigheDati)
            End If

            Return Struttura
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the active bands of one type, or of all types, on a connection it opens itself. A
    ''' Nothing result from the inner call becomes a logged error.
    ''' </summary>
    Public Function RecuperaListaConfigurazioniMargini(ByVal Tipo As TipoConfigurazione) As List(Of ConfigurazioneMargine)
        Dim DBData = New Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Lista As List(Of ConfigurazioneMargine)
            Dim DBDataTran As Data.Odbc.OdbcTransaction = Nothing
            Lista = RecuperaListaConfigurazioniMargini(DBData, DBDataTran, Tipo)
            If Lista Is Nothing Then Throw New Exception("er_RecuperaListaConfigurazioniMargini")
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaConfigurazioniMargini(ByRef DBData As Data.Odbc.OdbcConnection, ByVal Tipo As TipoConfigurazione) As List(Of ConfigurazioneMargine)
        Try
            Return RecuperaListaConfigurazioniMargini(DBData, Nothing, Tipo)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the list of active bands, meaning STATO is NULL or empty, for the current company or
    ''' shared rows. Rows come back in ascending VALOREDA order.
    ''' </summary>
    Public Function RecuperaListaConfigurazioniMargini(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction, ByVal Tipo As TipoConfigurazione) As List(Of ConfigurazioneMargine)
        Try
            Dim SQLstr As String = "SELECT * FROM pw_budget_margini WHERE (DITTA IS NULL OR DITTA = '' OR DITTA  = '" & (Me.Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
            ' TipoConfigurazione.Tutto skips the type filter. Any other value is appended as its
            ' numeric enum value.
            If Tipo <> TipoConfigurazione.Tutto Then SQLstr &= " AND TIPO = " & Tipo
            ' Sorting by the lower bound lets callers scan the bands from the smallest value up.
            SQLstr &= " ORDER BY VALOREDA"

            Dim RigheDati As IEnumerator(Of DataRow) = Me.Utility.GetIEnumerator(DBData, DBDataTran, SQLstr, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQLstr)

            Dim Lista As New List(Of ConfigurazioneMargine)
            ' Every row is appended even when RiempiStrutturaConfigurazioneMargine returned
            ' Nothing for it, so the list can contain Nothing entries.
            While RigheDati.MoveNext

                Dim Struttura As ConfigurazioneMargine = Nothing
                Struttura = RiempiStrutturaConfigurazioneMargine(RigheDati)

                Lista.Add(Struttura)
            End While

            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a proposed range for the given type collides with an existing active band.
    ''' ChiaveUpdate names the band being edited so it is not compared with itself, and 0 means a
    ''' new band.
    ''' </summary>
    Public Function ControllaSovrapposizioniMargine(ByVal Tipo As TipoConfigurazione, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, Optional ChiaveUpdate As Integer = 0) As stResult
        Dim DBData = New Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Result As stResult
            Dim DBDataTran As Data.Odbc.OdbcTransaction = Nothing
            Result = ControllaSovrapposizioniMargine(DBData, DBDataTran, Tipo, ValoreDa, ValoreA, ChiaveUpdate)
            ' Errore is turned into an exception to reach the log. The inner call has already
            ' logged its own exception, so one failure produces two log entries.
            If Result = stResult.Errore Then Throw New Exception("er_ControllaSovrapposizioniMargine_" & ValoreDa & "_" & ValoreA & "_" & "KEY:" & ChiaveUpdate)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return stResult.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction.
    ''' </summary>
    Public Function ControllaSovrapposizioniMargine(ByRef DBData As Data.Odbc.OdbcConnection, ByVal Tipo As TipoConfigurazione, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, Optional ChiaveUpdate As Integer = 0) As stResult
        Try
            Return ControllaSovrapposizioniMargine(DBData, Nothing, Tipo, ValoreDa, ValoreA, ChiaveUpdate)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return stResult.Ok
        End Try
    End Function
    ''' <summary>
    ''' Counts active bands of the same type and company whose range meets the proposed one. It
    ''' returns stResult.Ok when at least one such band exists, KO when none does, and Errore on
    ''' failure.
    ''' </summary>
    Public Function ControllaSovrapposizioniMargine(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction, ByVal Tipo As TipoConfigurazione, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, Optional ChiaveUpdate As Integer = 0) As stResult
        Try
            ' Both bounds are rounded to 6 decimals, half away from zero, and any comma decimal
            ' separator is swapped for a dot for SQL. For example, 1.2345675 becomes 1.234568, and
            ' under a comma culture its text "1,234568" becomes "1.234568".
            Dim ValoreDaStr As String = Math.Round(ValoreDa, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            Dim ValoreAStr As String = Math.Round(ValoreA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")


            Dim SQLstr As String = _
                "SELECT COUNT(*) FROM pw_budget_margini WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Me.Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"

            ' Overlap is only checked among bands of the same type, which is appended as its
            ' numeric enum value.
            SQLstr &= " AND TIPO = " & Tipo

            ' Excludes the band being updated, so editing a band does not report a collision with
            ' its own stored values.
            If ChiaveUpdate <> 0 Then
                SQLstr &= " AND CHIAVE <> " & ChiaveUpdate
            End If


            ' When only the upper bound is set, the single value ValoreA is tested against each
            ' operator. For example, with ValoreA 100, a stored '<' band with VALOREA 150 matches
            ' because 150 > 100.
            If ValoreDa = 0 AndAlso ValoreA <> 0 Then
                SQLstr &= " AND 1 =" & _
                    " CASE " & _
                    " WHEN OPERATORE = '<' AND VALOREA > " & ValoreAStr & " THEN 1" & _
                    " WHEN OPERATORE = '<=' AND VALOREA >= " & ValoreAStr & " THEN 1" & _
                    " WHEN OPERATORE = '>' AND VALOREDA < " & ValoreAStr & " THEN 1" & _
                    " WHEN OPERATORE = '>=' AND VALOREDA <= " & ValoreAStr & " THEN 1" & _
                    " WHEN OPERATORE = '><' AND (" & _
                    "                      (VALOREDA < " & ValoreAStr & " AND VALOREA > " & ValoreAStr & ")" & _
                    "                   OR (VALOREDA <> " & ValoreAStr & " AND " & ValoreAStr & "  > VALOREDA AND " & ValoreAStr & "  < VALOREA)) THEN 1" & _
                    " ELSE 0 END"
            ElseIf ValoreDa <> 0 AndAlso ValoreA = 0 Then

                ' Mirrors the branch above, testing the single value ValoreDa when only the lower
                ' bound is set. For example, with ValoreDa 40, a stored '>=' band with VALOREDA 40
                ' matches because 40 <= 40.
                SQLstr &= " AND 1 =" & _
                    " CASE " & _
                    " WHEN OPERATORE = '<' AND VALOREA > " & ValoreDaStr & " THEN 1" & _
                    " WHEN OPERATORE = '<=' AND VALOREA >= " & ValoreDaStr & " THEN 1" & _
                    " WHEN OPERATORE = '>' AND VALOREDA < " & ValoreDaStr & " THEN 1" & _
                    " WHEN OPERATORE = '>=' AND VALOREDA <= " & ValoreDaStr & " THEN 1" & _
                    " WHEN OPERATORE = '><' AND (" & _
                    "                      (VALOREDA < " & ValoreDaStr & " AND VALOREA > " & ValoreDaStr & ")" & _
                    "                   OR (VALOREDA <> " & ValoreDaStr & " AND " & ValoreDaStr & " > VALOREDA AND " & ValoreDaStr & " < VALOREA)) THEN 1" & _
                    " ELSE 0 END"
            Else

                ' Reached when both bounds are set or both are zero, and compares the whole
                ' interval. For a proposed 50–100, a stored '><' band 80–120 matches because
                ' VALOREDA 80 lies strictly between 50 and 100, and a stored '>' band with
                ' VALOREDA 30 matches because 30 < 50.
                SQLstr &= " AND 1 =" & _
                    " CASE " & _
                    " WHEN OPERATORE = '<' AND (VALOREA > " & ValoreAStr & " OR VALOREA > " & ValoreDaStr & " AND VALOREA <" & ValoreAStr & ") THEN 1" & _
                    " WHEN OPERATORE = '<=' AND (VALOREA >= " & ValoreAStr & " OR VALOREA BETWEEN " & ValoreDaStr & " AND " & ValoreAStr & ") THEN 1" & _
                    " WHEN OPERATORE = '>' AND (VALOREDA < " & ValoreDaStr & " OR VALOREDA > " & ValoreDaStr & " AND VALOREDA <" & ValoreAStr & ") THEN 1" & _
                    " WHEN OPERATORE = '>=' AND (VALOREDA <= " & ValoreDaStr & " OR VALOREDA BETWEEN " & ValoreDaStr & " AND " & ValoreAStr & ") THEN 1" & _
                    " WHEN OPERATORE = '><' AND (" & _
                    "                       VALOREDA > " & ValoreDaStr & " AND VALOREDA <" & ValoreAStr & _
                    "                    OR VALOREA  > " & ValoreDaStr & " AND VALOREA  <" & ValoreAStr & _
                    "                    OR " & ValoreDaStr & " > VALOREDA AND " & ValoreDaStr & " < VALOREA" & _
                    "                    OR " & ValoreAStr & "  > VALOREDA AND " & ValoreAStr & "  < VALOREA) THEN 1" & _
                    " ELSE 0 END"

            End If


            Dim cmd As New Data.Odbc.OdbcCommand(SQLstr, DBData, DBDataTran)
            ' ExecuteScalar returns the count as an Object, and the comparison with 0 converts it
            ' at run time.
            If cmd.ExecuteScalar > 0 Then
                Return stResult.Ok
            Else
                Return stResult.KO
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new band inside a transaction it owns, committing only when exactly one row was
    ''' written.
    ''' </summary>
    Public Function InserisciConfigurazioneMargine(ByVal Tipo As TipoConfigurazione, ByVal Operatore As String, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, ByVal Colore As String, ByVal Pdf As Boolean) As Boolean
        Dim DBData = New Data.Odbc.OdbcConnection
        Dim DBDataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' A False from the inner insert becomes an exception so the Catch block rolls the
            ' transaction back.
            If Not InserisciConfigurazioneMargine(DBData, DBDataTran, Tipo, Operatore, ValoreDa, ValoreA, Colore, Pdf) Then Throw New Exception("er_InserisciConfigurazioneMargine")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes one band row for the current company within the caller's transaction.
    ''' </summary>
    Public Function InserisciConfigurazioneMargine(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction, ByVal Tipo As TipoConfigurazione, ByVal Operatore As String, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, ByVal Colore As String, ByVal Pdf As Boolean) As Boolean
        Try
            ' STATO is written empty so the new band shows up in the list and overlap queries. The
            ' key is computed in the statement as MAX(CHIAVE)+1 across the whole table, so the
            ' first row gets 1 and a table whose highest key is 7 gets 8. Operatore and Colore are
            ' trimmed and passed through ValidateString, and the decimals are formatted the same
            ' way as in the overlap check.
            Dim SQLStr As String = _
                "INSERT INTO pw_budget_margini(" & _
                "INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,TIPO,OPERATORE,VALOREDA,VALOREA,COLORE,PDF" & _
                ") VALUES(" & _
                "0, " & _
                "'" & (Me.Login.SessionID & "").Replace("'", "''") & "', " & _
                "'', " & _
                "CURRENT_TIMESTAMP, " & _
                "'" & (Me.Login.Utente & "").Replace("'", "''") & "', " & _
                "'" & (Me.Login.ApplicazioneDelTab & "").Replace("'", "''") & "', " & _
                "'" & (Me.Login.Azienda & "").Replace("'", "''") & "', " & _
                "''," & _
                "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_budget_margini AS NEWK)," & _
                Tipo & "," & _
                "'" & Me.Utility.ValidateString((Operatore & "").Trim, MatchType.SQL) & "'," & _
                Math.Round(ValoreDa, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "," & _
                Math.Round(ValoreA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "," & _
                "'" & Me.Utility.ValidateString((Colore & "").Trim, MatchType.SQL) & "'," & _
                Me.Utility.Convert_BooleanToInt(Pdf) & _
                ")"

            Dim cmd As New Data.Odbc.OdbcCommand(SQLStr, DBData, DBDataTran)
            ' Any affected-row count other than 1 is treated as failure and reported as False.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT INTO pw_budget_margini")

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing band inside a transaction it owns, rolling back when the inner update
    ''' does not succeed.
    ''' </summary>
    Public Function ModificaConfigurazioneMargine(ByVal Chiave As Integer, ByVal Operatore As String, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, ByVal Colore As String, ByVal Pdf As Boolean) As Boolean
        Dim DBData = New Data.Odbc.OdbcConnection
        Dim DBDataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaConfigurazioneMargine(DBData, DBDataTran, Chiave, Operatore, ValoreDa, ValoreA, Colore, Pdf) Then Throw New Exception("er_ModificaConfigurazioneMargine_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the audit fields and the editable values of one band. The type, company and STATO
    ''' are left unchanged.
    ''' </summary>
    Public Function ModificaConfigurazioneMargine(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Operatore As String, ByVal ValoreDa As Decimal, ByVal ValoreA As Decimal, ByVal Colore As String, ByVal Pdf As Boolean) As Boolean
        Try
            ' The WHERE clause matches on CHIAVE alone, with no DITTA condition.
            Dim SQLStr As String = _
                "UPDATE pw_budget_margini SET " & _
                    "PWDATA = CURRENT_TIMESTAMP, " & _
                    "PWUTENTE = '" & (Me.Login.Utente & "").Replace("'", "''") & "', " & _
                    "PWPROGRAMMA = '" & (Me.Login.ApplicazioneDelTab & "").Replace("'", "''") & "', " & _
                    "OPERATORE = '" & Me.Utility.ValidateString((Operatore & "").Trim, MatchType.SQL) & "', " & _
                    "VALOREDA = " & Math.Round(ValoreDa, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ", " & _
                    "VALOREA = " & Math.Round(ValoreA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ", " & _
                    "COLORE = '" & Me.Utility.ValidateString((Colore & "").Trim, MatchType.SQL) & "', " & _
                    "PDF = " & Me.Utility.Convert_BooleanToInt(Pdf) & _
                " WHERE CHIAVE = " & Chiave

            Dim cmd As New Data.Odbc.OdbcCommand(SQLStr, DBData, DBDataTran)
            ' Zero affected rows, which happens when the key does not exist, fails here and causes
            ' the outer overload to roll back.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE pw_budget_margini " & Chiave)

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one band by key inside a transaction it owns.
    ''' </summary>
    Public Function EliminaConfigurazioneMargine(ByVal Chiave As Integer) As Boolean
        Dim DBData = New Data.Odbc.OdbcConnection
        Dim DBDataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaConfigurazioneMargine(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaConfigurazioneMargine_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the band with the given key within the caller's transaction.
    ''' </summary>
    Public Function EliminaConfigurazioneMargine(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' Unlike the budget purge, this requires exactly one deleted row, so a missing key
            ' returns False.
            If Utility.DeleteRecord(DBData, DBDataTran, "pw_budget_margini", New System.Collections.Specialized.StringCollection From {"CHIAVE=" & Chiave}, True) <> 1 Then Throw New Exception("er_DELETE pw_budget_margini " & Chiave)
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

End Class
