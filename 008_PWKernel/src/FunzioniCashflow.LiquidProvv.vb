' Manages the settlement periods stored in an_liquid_provv and reads cash-flow rows from
' dt_cashflow, always for the company in Login.Azienda. A period counts only when its DITTA is
' null, empty or the current company and its STATO is null or empty. Most operations come in
' pairs: a public overload opens its own connection from Login.DBAziendaString and, for writes, a
' transaction, then calls the overload that takes a connection and transaction, so callers can
' also join a transaction they already hold. Period bounds are compared as four-character
' month-day strings, which are cut from yyyyMMdd dates with Substring(4, 4).
' CalcolaDataSpostamentoLiquidazione takes the period found by RecuperaLiquidProvvDaData and moves
' an invoice date to that period's settlement day.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Environment
Imports System.Math
Imports TelnoVan
Imports System.IO.Compression
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter.TTX
Imports Siberix.ReportWriter
Imports FileManager.TTXFileManager


Partial Public Class FunzioniCashflow

#Region " LiquidProvv "

    ''' <summary>
    ''' Finds the active period that contains the invoice's month and day. If DataFattura is not a
    ''' valid date, no date filter is applied and any active period for the company can match. The
    ''' loop overwrites Struttura for each row, so the last row returned wins. With no rows the
    ''' caller gets a new, unfilled LiquidProvv, and on error it gets Nothing.
    ''' </summary>
    Public Function RecuperaLiquidProvvDaData(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataFattura As Integer) As LiquidProvv
        Try
            Dim SQLString As String = "SELECT * FROM an_liquid_provv"
            SQLString &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            If Utility.IsDate(DataFattura) Then
                ' Example: DataFattura 20240315 gives "0315", so the filter becomes DATADA <= 0315
                ' AND DATAA >= 0315, written into the SQL without quotes.
                SQLString &= "  AND DATADA <= " & DataFattura.ToString.Substring(4, 4)
                SQLString &= "  AND DATAA  >= " & DataFattura.ToString.Substring(4, 4)
            End If

            Dim cmd As OdbcCommand = Nothing
            ' A Nothing transaction means the query runs on the connection alone; otherwise it is
            ' enlisted so it sees uncommitted rows of the caller's transaction.
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(SQLString, DBData)
            Else
                cmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            Dim AnLP As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable()
            AnLP.Fill(dt)
            ' RiempiStrutturaLiquidProvv receives the enumerator itself and reads the row it is
            ' positioned on, so it must be called only after MoveNext returns True.
            Dim righe As IEnumerator = dt.Rows.GetEnumerator
            Dim Struttura As New LiquidProvv
            While righe.MoveNext
                Struttura = RiempiStrutturaLiquidProvv(righe)
            End While

            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Standalone insert: opens a connection, starts a transaction, delegates to the transactional
    ''' overload and commits only when that returns True. The error path returns Nothing, which
    ''' converts to False for a Boolean.
    ''' </summary>
    Public Function InserisciLiquidProvv( _
                                ByVal DataDa As String, _
                                ByVal DataA As String, _
                                ByVal DataLiquid As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' Turning a False result into an exception sends control to the Catch, which rolls
            ' back, so nothing half-written is committed.
            If Not InserisciLiquidProvv(DBData, DBDataTran, DataDa, DataA, DataLiquid) Then Throw New Exception("er_InserisciLiquidProvv")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing when Open or BeginTransaction failed, so there is nothing
            ' to roll back then.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return Nothing
        Finally
            ' Runs after both paths; on success the connection is already closed, so this only
            ' matters after an exception.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one active period under the caller's transaction; the caller commits or rolls back.
    ''' Without a valid license it fails before touching the database. Null date strings are stored
    ''' as empty strings.
    ''' </summary>
    Public Function InserisciLiquidProvv( _
                         ByRef DBData As OdbcConnection, _
                         ByRef DBDataTran As OdbcTransaction, _
                         ByVal DataDa As String, _
                         ByVal DataA As String, _
                         ByVal DataLiquid As String) As Boolean
        Try
            If (Not Login.validLicense) Then _
                Throw New Exception("er_validLicense")

            Dim SQLString As String = "INSERT INTO an_liquid_provv (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DATADA, DATAA, DATALIQUID) VALUES"
            ' INUSE 0 with empty lock fields and STATO '' make the new row active, so the lookups,
            ' updates and deletes in this file can see it.
            SQLString &= "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '', "
            ' The key is computed inside the same statement as the highest existing CHIAVE plus
            ' one, or 1 when the table is empty. For example, keys 1 to 7 give 8. The subquery
            ' covers all companies, so keys are unique across the whole table.
            SQLString &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_liquid_provv AS NEWK), "
            SQLString &= "?,"
            SQLString &= "?,"
            SQLString &= "?)"
            Dim cmd As New OdbcCommand(SQLString, DBData, DBDataTran)
            ' ODBC binds by position, so these must follow the order of the ? marks: user,
            ' program, company, then DATADA, DATAA and DATALIQUID.
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, String.Empty))
            cmd.Parameters.AddWithValue("@DATADA", If(DataDa, String.Empty))
            cmd.Parameters.AddWithValue("@DATAA", If(DataA, String.Empty))
            cmd.Parameters.AddWithValue("@DATALIQUID", If(DataLiquid, String.Empty))
            ' A count of zero or less means nothing was written, and this is reported as a failure
            ' so the standalone overload rolls back.
            If cmd.ExecuteNonQuery() <= 0 Then Throw New Exception("er_INSERT an_liquid_provv")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Standalone update with its own connection and transaction; it commits only when the inner
    ''' update succeeds. The key is added to the error text so the log shows which record failed.
    ''' </summary>
    Public Function ModificaLiquidProvv( _
                                ByVal Chiave As Integer, _
                                ByVal DataDa As String, _
                                ByVal DataA As String, _
                                ByVal DataLiquid As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaLiquidProvv(DBData, DBDataTran, Chiave, DataDa, DataA, DataLiquid) Then Throw New Exception("er_ModificaLiquidProvv_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the dates and audit fields of one active period of the current company. Exactly one
    ''' affected row is required. A missing key, a row of another company or a row with STATO set
    ''' gives zero rows and so a failure.
    ''' </summary>
    Public Function ModificaLiquidProvv( _
                                ByRef DBData As OdbcConnection, _
                                ByRef DBDataTran As OdbcTransaction, _
                                ByVal Chiave As Integer, _
                                ByVal DataDa As String, _
                                ByVal DataA As String, _
                                ByVal DataLiquid As String) As Boolean
        Try
            If (Not Login.validLicense) Then _
                Throw New Exception("er_validLicense")

            Dim SQLString As String = "UPDATE an_liquid_provv SET"
            SQLString &= " PWDATA = CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE = ?,"
            SQLString &= " PWPROGRAMMA = ?,"
            SQLString &= " DATADA = ?,"
            SQLString &= " DATAA = ?,"
            SQLString &= " DATALIQUID = ?"
            SQLString &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' Chiave is an Integer, so it is concatenated as a number rather than bound.
            SQLString &= " AND CHIAVE = " & Chiave
            Dim cmd As New OdbcCommand(SQLString, DBData, DBDataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, String.Empty))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, String.Empty))
            cmd.Parameters.AddWithValue("@DATADA", If(DataDa, String.Empty))
            cmd.Parameters.AddWithValue("@DATAA", If(DataA, String.Empty))
            cmd.Parameters.AddWithValue("@DATALIQUID", If(DataLiquid, String.Empty))
            ' DITTA is bound last because its ? sits in the WHERE clause after the five SET
            ' placeholders. Moving this line would shift every value by one position.
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, String.Empty))
            If Not cmd.ExecuteNonQuery() = 1 Then Throw New Exception("er_UPDATE an_liquid_provv")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete in its own transaction; unlike the insert and update wrappers, its error
    ''' path returns False explicitly.
    ''' </summary>
    Public Function EliminaLiquidProvv( _
                              ByVal Chiave As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaLiquidProvv(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaLiquidProvv_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one active period of the current company through Utility.DeleteRecord, passing the
    ''' company, state and key conditions separately. Only a result of exactly 1 counts as success.
    ''' </summary>
    Public Function EliminaLiquidProvv( _
                         ByRef DBData As OdbcConnection, _
                         ByRef DBDataTran As OdbcTransaction, _
                         ByVal Chiave As Integer) As Boolean
        Try
            If (Not Login.validLicense) Then _
                Throw New Exception("er_validLicense")

            Dim Condizione As New StringCollection
            Condizione.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            Condizione.Add("(STATO IS NULL OR STATO = '')")
            Condizione.Add("CHIAVE = " & Chiave)

            If Not Utility.DeleteRecord(DBData, DBDataTran, "an_liquid_provv", Condizione, True) = 1 Then Throw New Exception("er_DELETE an_liquid_provv")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves an invoice date to the settlement day of the given period, in the same year or the
    ''' next one. If the period has no positive key, the invoice date is returned unchanged. An
    ''' invalid date, a Nothing period or an unparsable DataLiquid is logged and gives
    ''' Date.MinValue.
    ''' </summary>
    Public Function CalcolaDataSpostamentoLiquidazione(ByVal DataFattura As Integer, _
                                                       ByVal ObjLiqProv As LiquidProvv) As Date
        Try
            If Not Utility.IsDate(DataFattura) Then Throw New Exception("er_DataFattura")
            ' The Integer is converted to text and parsed strictly as yyyyMMdd, so 20240315
            ' becomes 15 March 2024.
            Dim DataLiquid_DatElab As Date = Date.ParseExact(DataFattura, "yyyyMMdd", New Globalization.DateTimeFormatInfo())
            If ObjLiqProv.Chiave <= 0 Then
                Return DataLiquid_DatElab
            End If
            ' DataLiquid holds month and day only. Year 2000 is a leap year, so "0229" parses here
            ' even when the target year has no 29 February.
            Dim DataLiquid_DatLiquid As Date = Date.ParseExact("2000" & ObjLiqProv.DataLiquid, "yyyyMMdd", New Globalization.DateTimeFormatInfo())

            ' The months are compared first. If the invoice month is later than the settlement
            ' month, payment falls in the next year. For example, an invoice of 20241120 with
            ' DataLiquid "0131" gives 2025-01-31, and an invoice of 20240315 with "0610" gives
            ' 2024-06-10. Within the same month, payment falls in the next year only when the
            ' invoice day is later than the settlement day.
            If DataLiquid_DatElab.Month > DataLiquid_DatLiquid.Month OrElse _
               (DataLiquid_DatElab.Month = DataLiquid_DatLiquid.Month AndAlso DataLiquid_DatElab.Day > DataLiquid_DatLiquid.Day) Then
                DataLiquid_DatElab = DataLiquid_DatElab.AddYears(1)
            End If


            ' Keeps the year chosen above, takes the settlement month and limits the day to that
            ' month's length. For example, "0229" with a target year of 2025 becomes 28 February
            ' 2025.
            DataLiquid_DatElab = New Date(DataLiquid_DatElab.Year, DataLiquid_DatLiquid.Month, Min(DataLiquid_DatLiquid.Day, Date.DaysInMonth(DataLiquid_DatElab.Year, DataLiquid_DatLiquid.Month)))
            Return DataLiquid_DatElab
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Standalone overlap check on its own connection, without a transaction. It returns the
    ''' conflicting key, 0 when there is none, or -1 on error.
    ''' </summary>
    Public Function ControllaOverlapDate(ByVal DataIni As String, _
                                         ByVal DataFine As String, _
                                         Optional ByVal ChiaveDaEscludere As Integer = 0) As Integer
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim res As Integer = ControllaOverlapDate(DBData, DataIni, DataFine, ChiaveDaEscludere)
            DBData.Close()
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same check on a caller's open connection. Passing Nothing as the transaction runs the query
    ''' outside any transaction.
    ''' </summary>
    Public Function ControllaOverlapDate(ByRef DBData As OdbcConnection, _
                                         ByVal DataIni As String, _
                                         ByVal DataFine As String, _
                                         Optional ByVal ChiaveDaEscludere As Integer = 0) As Integer
        Try
            Return ControllaOverlapDate(DBData, Nothing, DataIni, DataFine, ChiaveDaEscludere)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the CHIAVE of the first active period that contains either DataIni or DataFine,
    ''' or that lies entirely between them.
    ''' It returns 0 when there is none, because ExecuteScalar gives Nothing and that converts
    ''' to 0, and it returns -1 on error.
    ''' </summary>
    Public Function ControllaOverlapDate( _
                        ByRef DBData As OdbcConnection, _
                        ByRef DBDataTran As OdbcTransaction, _
                        ByVal DataIni As String, _
                        ByVal DataFine As String, _
                        Optional ByVal ChiaveDaEscludere As Integer = 0) As Integer
        Try
            Dim SQLString As String = "SELECT CHIAVE FROM an_liquid_provv "
            SQLString &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLString &= " AND ("
            Dim ValoreIni As String
            ' A full yyyyMMdd date is reduced to its month-day part, so "20240315" gives "0315".
            ' Any other value is passed through unchanged, so callers can pass month-day strings
            ' directly.
            If Utility.IsDate(DataIni) Then ValoreIni = DataIni.Substring(4, 4) _
            Else ValoreIni = DataIni
            ' First case: an existing period contains the new start.
            SQLString &= " (DATADA <= ? AND DATAA >= ?)"

            Dim ValoreFine As String
            If Utility.IsDate(DataFine) Then ValoreFine = DataFine.Substring(4, 4) _
            Else ValoreFine = DataFine
            ' Second case: an existing period contains the new end.
            SQLString &= " OR (DATADA <= ? AND DATAA >= ?)"
            ' Third case: an existing period lies wholly inside the new range. For example, an
            ' existing 0401–0430 against a new 0301–0531 contains neither endpoint but is still
            ' caught here.
            SQLString &= " OR (DATADA >= ? AND DATAA <= ?)"

            SQLString &= " )"
            ' When a record is being edited, its own key is excluded so it cannot be reported as
            ' overlapping itself. Zero or a negative value disables this filter.
            If ChiaveDaEscludere > 0 Then SQLString &= " AND CHIAVE <> " & ChiaveDaEscludere

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(SQLString, DBData)
            Else
                cmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' ODBC parameters are positional, so the names are ignored. The order must match
            ' the ? placeholders: DITTA, start twice, end twice, then start and end.
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, String.Empty))
            cmd.Parameters.AddWithValue("@DATADA_INI", ValoreIni)
            cmd.Parameters.AddWithValue("@DATAA_INI", ValoreIni)
            cmd.Parameters.AddWithValue("@DATADA_FINE", ValoreFine)
            cmd.Parameters.AddWithValue("@DATAA_FINE", ValoreFine)
            cmd.Parameters.AddWithValue("@DATADA_DENTRO", ValoreIni)
            cmd.Parameters.AddWithValue("@DATAA_DENTRO", ValoreFine)
            ' ExecuteScalar gives the first column of the first row. With several overlaps, which
            ' key is returned depends on the row order the database returns, because there is no
            ' ORDER BY.
            Dim Chiave As Integer = cmd.ExecuteScalar()
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region


#Region " Riempimento strutture"


    ''' <summary>
    ''' Copies every dt_cashflow column of the enumerator's current row into a new RecordCashflow.
    ''' Any failed column read or value conversion is logged and gives Nothing instead of a partly
    ''' filled record.
    ''' </summary>
    Private Function RiempiStrutturaRecordCashflow(ByVal RigheDati As IEnumerator(Of DataRow)) As RecordCashflow
        Try
            Return New RecordCashflow With { _
               .Chiave = RigheDati.Current("CHIAVE"), _
               .EntUsc = RigheDati.Current("ENTUSC"), _
               .CodGruppo = RigheDati.Current("CODGRUPPO"), _
               .Conto = RigheDati.Current("CONTO"), _
               .TipoConto = RigheDati.Current("TIPOCONTO"), _
               .Data = RigheDati.Current("DATA"), _
               .Settimana = RigheDati.Current("SETTIMANA"), _
               .Mese = RigheDati.Current("MESE"), _
               .Trimestre = RigheDati.Current("TRIMESTRE"), _
               .Anno = RigheDati.Current("ANNO"), _
               .Valuta = RigheDati.Current("VALUTA"), _
               .Cambio = RigheDati.Current("CAMBIO"), _
               .Residuo = RigheDati.Current("RESIDUO"), _
               .ResiduoVA = RigheDati.Current("RESIDUOVA"), _
               .KDoc = RigheDati.Current("KDOC"), _
               .NumDoc = RigheDati.Current("NUMDOC"), _
               .DataDoc = RigheDati.Current("DATADOC"), _
               .Nota = RigheDati.Current("NOTA"), _
               .Rate = RigheDati.Current("RATE"), _
               .BancaApp = RigheDati.Current("BANCAAPP"), _
               .TipoCalcolo = RigheDati.Current("TIPOCALCOLO"), _
               .DataCalc = RigheDati.Current("DATACALC"), _
               .Cancellabile = RigheDati.Current("CANCELLABILE"), _
               .CentroDiCosto = RigheDati.Current("CENTRODICOSTO"), _
               .VoceDiCosto = RigheDati.Current("VOCEDICOSTO"), _
               .Escluso = RigheDati.Current("ESCLUSO")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads one cash-flow record without a transaction. It returns
    ''' Nothing on error.
    ''' </summary>
    Public Function RecuperaRecordCashflow(ByVal Chiave As Integer) As RecordCashflow
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim strutt As RecordCashflow = RecuperaRecordCashflow(DBData, Nothing, Chiave)
            DBData.Close()
            Return strutt
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads on the caller's connection by passing Nothing as the transaction to the full overload.
    ''' </summary>
    Public Function RecuperaRecordCashflow(ByRef DBData As OdbcConnection, _
                                ByVal Chiave As Integer) As RecordCashflow
        Try
            Return RecuperaRecordCashflow(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects by company and key only, with no STATO filter, unlike the period queries. As in
    ''' RecuperaLiquidProvvDaData, the last row read wins, no match gives a new, unfilled
    ''' RecordCashflow, and an error gives Nothing.
    ''' </summary>
    Public Function RecuperaRecordCashflow(ByRef DBData As OdbcConnection, _
                                ByRef DBDataTran As OdbcTransaction, _
                                ByVal Chiave As Integer) As RecordCashflow
        Try
            ' The company value and key are concatenated into the SQL, not bound as parameters.
            Dim SQLString As String = "SELECT * FROM dt_cashflow" _
                & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CHIAVE = " & Chiave
            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(SQLString, DBData)
            Else
                cmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            Dim AnLP As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable()
            AnLP.Fill(dt)
            Dim righe As IEnumerator = dt.Rows.GetEnumerator
            Dim Struttura As New RecordCashflow
            While righe.MoveNext
                Struttura = RiempiStrutturaRecordCashflow(righe)
            End While

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and forwards every grouping and filter argument unchanged to the
    ''' connection overload. It returns Nothing on error and closes the connection in every case.
    ''' </summary>
    Public Function RecuperaHashRecordCashflow(ByVal TipoTotale As TipoTotale, _
                                               ByVal TipoRaggr As TipoRaggr, _
                                               ByVal CodGruppo As String, _
                                               ByVal Livello As Integer, _
                                               ByVal OrdineVis As String, _
                                               ByVal ListaBanche As String, _
                                               ByVal DataCalc As Integer) As Hashtable
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim hst As Hashtable = RecuperaHashRecordCashflow(DBData, TipoTotale, TipoRaggr, CodGruppo, Livello, OrdineVis, ListaBanche, DataCalc)
            DBData.Close()
            Return hst
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the overload that also takes a transaction, passing Nothing so the read runs
    ''' outside any transaction. The argument order is kept as received.
    ''' </summary>
    Public Function RecuperaHashRecordCashflow(ByRef DBData As OdbcConnection, _
                                               ByVal TipoTotale As TipoTotale, _
                                               ByVal TipoRaggr As TipoRaggr, _
                                               ByVal CodGruppo As String, _
                                               ByVal Livello As Integer, _
                                               ByVal OrdineVis As String, _
                                               ByVal ListaBanche As String, _
                                               ByVal DataCalc As Integer) As Hashtable
        Try
            Return RecuperaHashRecordCashflow(DBData, Nothing, TipoTotale, TipoRaggr, CodGruppo, Livello, OrdineVis, ListaBanche, DataCalc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
