' Reads and writes commission forecast rows in dt_cashflow_prev_prov, and reads the latest
' calculation date from dt_cashflow, over ODBC for the company held in Login.Azienda. Most
' operations come in three overloads. One opens its own connection from Login.DBAziendaString,
' plus its own transaction for writes. One takes an open connection. The last takes a connection
' and an optional transaction, and runs the SQL. The readers turn each DataTable row into a
' PrevProvv through RiempiStrutturaPrevProvv. Every method catches, logs with Utility.LogRecord
' and returns a sentinel (0, -1, Nothing or False), so callers must check return values rather
' than expect exceptions.
Imports System.IO

Partial Public Class FunzioniCashflow

#Region "Prevista Provvigione"
    ''' <summary>
    ''' Opens a dedicated connection and calls the transaction overload without a transaction; on
    ''' any failure it returns 0. The Finally block closes the connection even when Open or the
    ''' inner call throws.
    ''' </summary>
    Public Function RecuperaLastDataCalcolo() As Integer
        Dim MyDBData As New Odbc.OdbcConnection()
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()

            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            ' A Nothing transaction makes the inner overload build its command without one.
            Dim res As Integer = RecuperaLastDataCalcolo(MyDBData, DBDataTran)

            MyDBData.Close()

            Return res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Shares a connection the caller already opened; the caller keeps ownership and must close it.
    ''' </summary>
    Public Function RecuperaLastDataCalcolo(ByRef DBData As Odbc.OdbcConnection) As Integer
        Try
            Return RecuperaLastDataCalcolo(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns MAX(DATACALC) over active rows of dt_cashflow, meaning rows with an empty STATO, for
    ''' the current company or with no company at all. The inner method catches its own errors, so
    ''' the outer Try blocks of the other overloads rarely see an exception.
    ''' </summary>
    Public Function RecuperaLastDataCalcolo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Integer
        Try
            'Definizione comando SQL
            Dim strCommand As String = "SELECT MAX(DATACALC) FROM dt_cashflow WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            'Preapra il comando
            Dim DBCommand As Odbc.OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(strCommand, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(strCommand, DBData, DBDataTran)
            End If
            ' ODBC placeholders are positional, so the "@DITTA" name is only a label; appending ""
            ' turns a Nothing company into an empty string, which still matches rows whose DITTA
            ' is blank.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' MAX over no rows yields DBNull; concatenating with "" makes it an empty string,
            ' which Utility.IsDate rejects, so the method returns 0 instead of failing in CInt.
            Dim res As String = (DBCommand.ExecuteScalar() & "").Trim()
            If Utility.IsDate(res) = True Then Return CInt(res)

            Return 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The caller must already have moved the enumerator onto a row, because only Current is read.
    ''' If any column assignment throws, for example on a DBNull value, the error is logged and
    ''' Nothing is returned for that row.
    ''' </summary>
    Private Function RiempiStrutturaPrevProvv(ByVal RigheDati As IEnumerator) As PrevProvv
        Try
            Dim DatiPrevProvv As New PrevProvv

            DatiPrevProvv.Chiave = RigheDati.Current("CHIAVE")
            DatiPrevProvv.Agente = RigheDati.Current("AGENTE")
            DatiPrevProvv.DataInizio = RigheDati.Current("DATAINIZIO")
            DatiPrevProvv.DataFine = RigheDati.Current("DATAFINE")
            DatiPrevProvv.DataPrevista = RigheDati.Current("DATAPREVISTA")
            DatiPrevProvv.Importo = RigheDati.Current("IMPORTO")
            DatiPrevProvv.PercProvv = RigheDati.Current("PERCPROVV")
            DatiPrevProvv.Valore = RigheDati.Current("VALORE")
            DatiPrevProvv.Esitato = RigheDati.Current("ESITATO")
            DatiPrevProvv.RifFattura = RigheDati.Current("RIFFATTURA")
            DatiPrevProvv.DataPagamento = RigheDati.Current("DATAPAGAMENTO")

            Return DatiPrevProvv
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing both when the key is absent and when an error occurs, so callers cannot tell
    ''' the two apart.
    ''' </summary>
    Public Function RecuperaPrevProvv(ByVal Chiave As Integer) As PrevProvv
        Dim MyDBData As New Odbc.OdbcConnection()
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()

            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Dim res As PrevProvv = RecuperaPrevProvv(MyDBData, DBDataTran, Chiave)

            MyDBData.Close()

            Return res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaPrevProvv(ByRef DBData As Odbc.OdbcConnection, ByVal Chiave As Integer) As PrevProvv
        Try
            Return RecuperaPrevProvv(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Chiave is an Integer concatenated into the SQL text, so it can only add digits or a sign.
    ''' Only the company filter is a real parameter.
    ''' </summary>
    Public Function RecuperaPrevProvv(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As PrevProvv

        Try
            'Definizione comando SQL
            Dim strCommand As String = "SELECT * FROM dt_cashflow_prev_prov WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave

            'Preapra il comando
            Dim DBCommand As Odbc.OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(strCommand, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(strCommand, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            'Creo un adapter per sql per
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)

            'Creo un datatable
            Dim DBTable As New DataTable

            'Carico il datatable
            DBDataAdapter.Fill(DBTable)

            'creo una collection enumerator
            Dim dbRecords As IEnumerator = DBTable.Rows.GetEnumerator

            'Carico la struttura
            Dim DatiCashFlow As PrevProvv = Nothing
            ' Each row overwrites the previous result, so if several rows share the key the last
            ' one read wins; zero rows leave the result Nothing.
            While dbRecords.MoveNext()
                DatiCashFlow = RiempiStrutturaPrevProvv(dbRecords)
            End While

            Return DatiCashFlow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Uses -1 for failure, kept distinct from 0, which the inner overload uses for "no matching
    ''' forecast".
    ''' </summary>
    Public Function ControllaEsitazionePrevisione(ByVal Agente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer) As Integer
        Dim MyDBData As New Odbc.OdbcConnection()
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()

            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Dim res As Integer = ControllaEsitazionePrevisione(MyDBData, DBDataTran, Agente, DataInizio, DataFine)

            MyDBData.Close()

            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    Public Function ControllaEsitazionePrevisione(ByRef DBData As Odbc.OdbcConnection, ByVal Agente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer) As Integer
        Try
            Return ControllaEsitazionePrevisione(DBData, Nothing, Agente, DataInizio, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Looks for an active forecast for this agent whose period start and end match DataInizio and
    ''' DataFine exactly. The ESITATO column plays no part in the query.
    ''' </summary>
    Public Function ControllaEsitazionePrevisione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Agente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer) As Integer
        Try
            'Definizione comando SQL
            Dim strCommand As String = "SELECT CHIAVE FROM dt_cashflow_prev_prov WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' The agent code is trimmed and passed through Utility.ValidateString with the SQL
            ' match type before it is quoted into the statement text.
            strCommand &= " AND AGENTE = '" & Utility.ValidateString((Agente & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            strCommand &= " AND DATAINIZIO = " & DataInizio
            strCommand &= " AND DATAFINE = " & DataFine

            'Preapra il comando
            Dim DBCommand As Odbc.OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(strCommand, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(strCommand, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim res As Object = DBCommand.ExecuteScalar()
            ' ExecuteScalar returns the first column of the first row; with no ORDER BY, any one
            ' of several matches may come back. DBNull, no row or a key equal to 0 all map to 0.
            If res Is Nothing OrElse res Is DBNull.Value OrElse res = 0 Then Return 0
            Return Integer.Parse(res)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on failure and an empty ArrayList when nothing matches, so callers can tell
    ''' "error" from "no rows".
    ''' </summary>
    Public Function RecuperaListaPrevProvv(ByVal Agente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal FiltraEsitato As Boolean, ByVal Esistato As Boolean) As ArrayList
        Dim MyDBData As New Odbc.OdbcConnection()
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()

            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Dim res As ArrayList = RecuperaListaPrevProvv(MyDBData, DBDataTran, Agente, DataInizio, DataFine, FiltraEsitato, Esistato)

            MyDBData.Close()

            Return res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaPrevProvv(ByRef DBData As Odbc.OdbcConnection, ByVal Agente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal FiltraEsitato As Boolean, ByVal Esistato As Boolean) As ArrayList
        Try
            Return RecuperaListaPrevProvv(DBData, Nothing, Agente, DataInizio, DataFine, FiltraEsitato, Esistato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Filters on the forecast date DATAPREVISTA, not on the period columns. Each bound is added
    ''' only when Utility.IsDate accepts it, so a value it rejects leaves that side of the range
    ''' open.
    ''' </summary>
    Public Function RecuperaListaPrevProvv(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Agente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal FiltraEsitato As Boolean, ByVal Esistato As Boolean) As ArrayList

        Try
            'Definizione comando SQL
            Dim strCommand As String = "SELECT * FROM dt_cashflow_prev_prov WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            strCommand &= " AND AGENTE = '" & Utility.ValidateString((Agente & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If Utility.IsDate(DataInizio) Then strCommand &= " AND DATAPREVISTA >= " & DataInizio
            If Utility.IsDate(DataFine) Then strCommand &= " AND DATAPREVISTA <= " & DataFine
            ' The settled flag is applied only when FiltraEsitato is True. When it is False,
            ' Esistato is ignored and both settled and unsettled rows come back.
            If FiltraEsitato Then strCommand &= " AND ESITATO = " & Utility.Convert_BooleanToInt(Esistato)

            'Preapra il comando
            Dim DBCommand As Odbc.OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(strCommand, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(strCommand, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            'Creo un adapter per sql per
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)

            'Creo un datatable
            Dim DBTable As New DataTable

            'Carico il datatable
            DBDataAdapter.Fill(DBTable)

            'creo una collection enumerator
            Dim dbRecords As IEnumerator = DBTable.Rows.GetEnumerator

            'Carico la struttura
            Dim ArrReturn As New ArrayList
            ' Rows come back in whatever order the database returns them.
            Dim DatiCashFlow As PrevProvv = Nothing
            While dbRecords.MoveNext()
                DatiCashFlow = RiempiStrutturaPrevProvv(dbRecords)
                ' A row that fails mapping comes back from RiempiStrutturaPrevProvv as Nothing and
                ' is still added, so list entries can be Nothing.
                ArrReturn.Add(DatiCashFlow)
            End While

            Return ArrReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction: it commits only when the inner call returns True,
    ''' and otherwise rolls back through the catch block.
    ''' </summary>
    Public Function InserisciPrevisioneProvvigione(ByVal Agente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal DataPrevista As Integer, ByVal Importo As Decimal, ByVal PercProvv As Decimal, ByVal Valore As Decimal) As Boolean
        Dim MyDBData As New Odbc.OdbcConnection()
        Dim MyDBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            MyDBDataTran = MyDBData.BeginTransaction()

            ' The inner overload never throws, so this throw is what turns its False result into
            ' the rollback path.
            If InserisciPrevisioneProvvigione(MyDBData, MyDBDataTran, Agente, DataInizio, DataFine, DataPrevista, Importo, PercProvv, Valore) = False Then _
                Throw New Exception("er_InserisciPrevisioneProvvigione")

            MyDBDataTran.Commit()
            MyDBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If MyDBDataTran IsNot Nothing Then MyDBDataTran.Rollback()
            Return False
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Requires an open connection and a transaction, which is passed to the command as given, and
    ''' refuses to run unless Login.validLicense is set. The new row starts with INUSE 0, empty lock
    ''' user and program, empty STATO, ESITATO 0, an empty RIFFATTURA and DATAPAGAMENTO 0.
    ''' </summary>
    Public Function InserisciPrevisioneProvvigione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Agente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal DataPrevista As Integer, ByVal Importo As Decimal, ByVal PercProvv As Decimal, ByVal Valore As Decimal) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim strCommand As String = "INSERT INTO dt_cashflow_prev_prov(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, AGENTE, DATAINIZIO, DATAFINE, DATAPREVISTA, IMPORTO, PERCPROVV, VALORE, ESITATO, RIFFATTURA, DATAPAGAMENTO) VALUES "
            ' The three placeholders are PWUTENTE, PWPROGRAMMA and DITTA, in that order, and they
            ' must stay in step with the AddWithValue calls below.
            strCommand &= "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' The key is computed inside the INSERT as one more than the highest CHIAVE in the
            ' whole table, across all companies and states, or 1 when the table is empty.
            strCommand &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_cashflow_prev_prov AS NEWK), "
            strCommand &= "'" & Utility.ValidateString((Agente & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            strCommand &= DataInizio & ","
            strCommand &= DataFine & ","
            strCommand &= DataPrevista & ","
            ' Each amount is rounded to six decimals, with halves rounded away from zero, and then
            ' formatted with the current culture. The comma is swapped for a dot so the SQL
            ' literal parses. Example: 12.3456785 becomes 12.345679, shown as "12,345679" under a
            ' comma-decimal culture, and written as 12.345679.
            strCommand &= Math.Round(Importo, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            strCommand &= Math.Round(PercProvv, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            strCommand &= Math.Round(Valore, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            strCommand &= "0,"
            strCommand &= "'',"
            strCommand &= "0"
            strCommand &= ")"

            Dim DBCommand As New Odbc.OdbcCommand(strCommand, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim result As Integer = DBCommand.ExecuteNonQuery()

            ' Fewer than one affected row counts as failure, so the wrapper rolls back.
            If result <= 0 Then Throw New Exception("er_INSERT INTO dt_cashflow_prev_prov")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the update in its own transaction, and the exception message carries the key for the
    ''' log.
    ''' </summary>
    Public Function ModificaPrevisioneProvvigione(ByVal Chiave As Integer, ByVal DataPagamento As Integer, ByVal RifFattura As String, ByVal Esistato As Boolean) As Boolean
        Dim MyDBData As New Odbc.OdbcConnection()
        Dim MyDBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            MyDBDataTran = MyDBData.BeginTransaction()

            If ModificaPrevisioneProvvigione(MyDBData, MyDBDataTran, Chiave, DataPagamento, RifFattura, Esistato) = False Then _
                Throw New Exception("er_ModificaPrevisioneProvvigione_" & Chiave)

            MyDBDataTran.Commit()
            MyDBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If MyDBDataTran IsNot Nothing Then MyDBDataTran.Rollback()
            Return False
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Records payment date, invoice reference and settled flag, and refreshes the audit columns,
    ''' for one forecast. The WHERE clause matches only CHIAVE, with no company or state filter.
    ''' </summary>
    Public Function ModificaPrevisioneProvvigione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal DataPagamento As Integer, ByVal RifFattura As String, ByVal Esitato As Boolean) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim strCommand As String = "UPDATE dt_cashflow_prev_prov SET PWDATA = CURRENT_TIMESTAMP,"
            strCommand &= " PWUTENTE  = ?,"
            strCommand &= " PWPROGRAMMA  = ?,"
            strCommand &= " DATAPAGAMENTO = " & DataPagamento & ","
            ' The invoice reference is trimmed and passed through Utility.ValidateString before
            ' being quoted into the statement. A Nothing value becomes an empty string.
            strCommand &= " RIFFATTURA = '" & Utility.ValidateString((RifFattura & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            strCommand &= " ESITATO = " & Utility.Convert_BooleanToInt(Esitato)
            strCommand &= " WHERE CHIAVE = " & Chiave

            Dim DBCommand As New Odbc.OdbcCommand(strCommand, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

            Dim result As Integer = DBCommand.ExecuteNonQuery()

            ' Exactly one row must change: a missing key (0 rows) and a duplicated key (2 or more
            ' rows) both fail.
            If result <> 1 Then Throw New Exception("er_ModificaPrevisioneProvvigione_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes, inside its own transaction, every unsettled forecast of the current company or with
    ''' no company.
    ''' </summary>
    Public Function EliminaPrevisioniNonEsitate() As Boolean
        Dim MyDBData As New Odbc.OdbcConnection()
        Dim MyDBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            MyDBDataTran = MyDBData.BeginTransaction()

            If EliminaPrevisioniNonEsitate(MyDBData, MyDBDataTran) = False Then _
                Throw New Exception("er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            MyDBDataTran.Commit()
            MyDBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If MyDBDataTran IsNot Nothing Then MyDBDataTran.Rollback()
            Return False
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the filter list passed to Utility.DeleteRecord. The company code is written into the
    ''' filter text as a quoted literal, and ESITATO = 0 restricts the delete to unsettled rows.
    ''' </summary>
    Public Function EliminaPrevisioniNonEsitate(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim colFiltro As New Specialized.StringCollection
            colFiltro.Add("(DITTA IS NULL OR DITTA = '" & Login.Azienda & "' OR DITTA = '')")
            colFiltro.Add("ESITATO = 0")

            ' Only a negative result from Utility.DeleteRecord is failure, so deleting zero rows
            ' still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_cashflow_prev_prov", colFiltro, True) < 0 Then _
                Throw New Exception("er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for the agent- and date-limited delete, and it follows the same commit
    ''' or rollback rule as the other writers.
    ''' </summary>
    Public Function EliminaPrevisioniNonEsitateAgente(ByVal Agente As String, ByVal DataRicalcolo As Integer) As Boolean
        Dim MyDBData As New Odbc.OdbcConnection()
        Dim MyDBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            MyDBDataTran = MyDBData.BeginTransaction()

            If EliminaPrevisioniNonEsitateAgente(MyDBData, MyDBDataTran, Agente, DataRicalcolo) = False Then _
                Throw New Exception("er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            MyDBDataTran.Commit()
            MyDBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If MyDBDataTran IsNot Nothing Then MyDBDataTran.Rollback()
            Return False
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Narrows the unsettled-forecast delete to one agent and to periods starting on or after
    ''' DataRicalcolo.
    ''' </summary>
    Public Function EliminaPrevisioniNonEsitateAgente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Agente As String, ByVal DataRicalcolo As Integer) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim colFiltro As New Specialized.StringCollection
            colFiltro.Add("(DITTA IS NULL OR DITTA = '" & Login.Azienda & "' OR DITTA = '')")
            colFiltro.Add("ESITATO = 0")

            ' A blank agent adds no agent filter, so unsettled rows of every agent for the company
            ' are deleted.
            If (Agente & "").Trim() <> "" Then colFiltro.Add("AGENTE = '" & Utility.ValidateString((Agente & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'")
            ' The date limit applies to DATAINIZIO only when Utility.IsDate accepts DataRicalcolo;
            ' otherwise every period is included.
            If Utility.IsDate(DataRicalcolo) Then colFiltro.Add("DATAINIZIO >= " & DataRicalcolo)

            ' As in the unfiltered delete, only a negative count is failure, so removing zero rows
            ' still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_cashflow_prev_prov", colFiltro, True) < 0 Then _
                Throw New Exception("er_" & System.Reflection.MethodInfo.GetCurrentMethod.Name)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
