' Moves cash-flow rows from the tm_cashflow staging table into dt_cashflow over ODBC, and also
' checks, flags and deletes rows in those tables. Each parameterless public function opens its own
' connection from Login.DBAziendaString, begins a transaction, calls the overload that takes a
' connection and transaction, and commits only when that overload returns True, rolling back
' otherwise. The overloads that take a connection and transaction log any exception and report
' failure through their return value instead of throwing, so callers must check the result. Every
' read, update and delete here limits DITTA to null, empty or Login.Azienda.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Partial Public Class FunzioniCashflow

    ''' <summary>
    ''' Collapses staged rows that share every descriptive column into one row, summing RESIDUO and
    ''' RESIDUOVA; for example two rows with identical keys and residuals 100 and 50 come back as
    ''' one row with 150. CHIAVE, DATACALC, CANCELLABILE and ESCLUSO are selected as constant 0 so
    ''' the row has those columns for RiempiStrutturaRecordCashflow. Returns Nothing on any
    ''' exception, which ImportaCashflow checks; an empty list is a valid result.
    ''' </summary>
    Private Function RecuperaListaRecordTMP(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As ArrayList
        Try
            Dim SQL As String
            SQL = "SELECT 0 AS CHIAVE,ENTUSC,CODGRUPPO,CONTO,TIPOCONTO,DATA,SETTIMANA,ANNO,MESE,TRIMESTRE,VALUTA,CAMBIO,CENTRODICOSTO,VOCEDICOSTO,"
            SQL &= " KDOC,NUMDOC,DATADOC,NOTA,RATE,BANCAAPP,TIPOCALCOLO, SUM(RESIDUO) RESIDUO,SUM(RESIDUOVA) RESIDUOVA, 0 AS DATACALC, 0 AS CANCELLABILE, 0 AS ESCLUSO"
            ' Only rows whose STATO is null or empty are staged for import; the same filter is
            ' used by EliminaRecordCashflowTMP, so the rows read here are the rows cleared
            ' afterwards.
            SQL &= " FROM tm_cashflow WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            SQL &= " GROUP BY ENTUSC,CODGRUPPO,CONTO,TIPOCONTO,DATA,SETTIMANA,ANNO,MESE,TRIMESTRE,VALUTA,CAMBIO,"
            SQL &= " KDOC,NUMDOC,DATADOC,NOTA,RATE,BANCAAPP,TIPOCALCOLO,CENTRODICOSTO,VOCEDICOSTO"
            Dim _CMD As Odbc.OdbcCommand = Nothing
            ' Unlike the other overloads, this one also accepts a Nothing transaction and then
            ' runs the query outside any transaction.
            If DBDataTran Is Nothing Then
                _CMD = New Odbc.OdbcCommand(SQL, DBData)
            Else
                _CMD = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            End If
            Dim _DA As New Odbc.OdbcDataAdapter(_CMD)
            Dim _DT As New DataTable
            _DA.Fill(_DT)
            ' RiempiStrutturaRecordCashflow receives the enumerator itself, positioned on the
            ' current row, so it must only read Current and not advance it.
            Dim _RCDEnum As IEnumerator = _DT.Rows.GetEnumerator
            Dim _Lst As New ArrayList()
            While _RCDEnum.MoveNext()
                _Lst.Add(RiempiStrutturaRecordCashflow(_RCDEnum))
            End While
            RecuperaListaRecordTMP = _Lst
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaRecordTMP = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own connection and transaction. The inner overload returns False
    ''' instead of throwing, so a False result is turned into an exception here to reach the
    ''' rollback.
    ''' </summary>
    Public Function InserisciRecordCashflow(EntUsc As FunzioniCashflow.InpOut, CodGruppo As String, Conto As String, TipoConto As String, Data As Integer _
                                            , Valuta As String, Cambio As Decimal, Residuo As Decimal, KDoc As Integer, NumDoc As String, DataDoc As Integer _
                                            , Nota As String, Rata As String, BancaApp As String, TipoCalcolo As TipoCalc _
                                            , CentroDiCosto As String, VoceDiCosto As String) As Boolean
        Dim _DBData As New Odbc.OdbcConnection
        Dim _DBTran As Odbc.OdbcTransaction = Nothing
        Try
            _DBData.ConnectionString = Login.DBAziendaString
            _DBData.Open()
            _DBTran = _DBData.BeginTransaction
            If InserisciRecordCashflow(_DBData, _DBTran _
                                       , EntUsc, CodGruppo, Conto, TipoConto, Data _
                                       , Valuta, Cambio, Residuo, KDoc, NumDoc, DataDoc _
                                       , Nota, Rata, BancaApp, TipoCalcolo _
                                       , CentroDiCosto, VoceDiCosto) = False Then Throw New Exception("er_InserisciRecordCashflow")
            _DBTran.Commit()
            _DBData.Close()
            InserisciRecordCashflow = True
        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection or beginning the
            ' transaction failed, so there is nothing to roll back.
            If _DBTran IsNot Nothing Then _DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            InserisciRecordCashflow = False
        Finally
            ' On success the connection is already closed; this catches the paths where an
            ' exception skipped the Close above.
            If _DBData.State <> ConnectionState.Closed Then _DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT as literal SQL. Strings are trimmed, null becomes empty, and each passes
    ''' through Utility.ValidateString with AlphaNumericExtended before quoting. Decimals are
    ''' rounded to 6 places and any comma is replaced by a dot, so a culture that prints 1,5 still
    ''' yields 1.5 in the SQL. Returns False on an invalid licence, a non-positive exchange rate,
    ''' zero affected rows or any other exception.
    ''' </summary>
    Public Function InserisciRecordCashflow(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction _
                                            , EntUsc As FunzioniCashflow.InpOut, CodGruppo As String, Conto As String, TipoConto As String, Data As Integer _
                                            , Valuta As String, Cambio As Decimal, Residuo As Decimal, KDoc As Integer, NumDoc As String, DataDoc As Integer _
                                            , Nota As String, Rata As String, BancaApp As String, TipoCalcolo As TipoCalc _
                                            , CentroDiCosto As String, VoceDiCosto As String) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            ' The company-currency amount equals Residuo when the trimmed currency matches
            ' Login.ValutaAzienda (null counts as empty); otherwise it is Residuo divided by
            ' Cambio, e.g. 110 at rate 1.1 gives 100. A rate of zero or less is rejected first,
            ' which also rules out division by zero.
            Dim _ResiduoVA As Decimal = Residuo

            ' calcolo il flusso in valuta aziendale
            If Cambio <= 0 Then Throw New Exception("er_Cambio")
            If If(Valuta, "").Trim <> If(Login.ValutaAzienda, "").Trim Then
                _ResiduoVA = Math.Round(Residuo / Cambio, 6, MidpointRounding.AwayFromZero)
            End If

            Dim _Anno As Integer = 0
            Dim _Mese As Integer = 0
            Dim _Trimestre As Trimestre = Nothing
            Dim _Settimana As Integer = 0
            ' Data is an integer in yyyyMMdd form. When Utility.IsDate rejects it, year, month and
            ' week stay 0 and the quarter keeps the enum's default, which CInt writes as 0, so the
            ' row is still inserted.
            If Utility.IsDate(Data) Then
                Dim _dData As DateTime = DateTime.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                _Anno = _dData.Year
                _Mese = _dData.Month
                _Trimestre = Utility.GetTrimester(_Mese)
                _Settimana = Utility.WeekOfYear(_dData)
            End If

            Dim SQL As String

            ' The bookkeeping columns get fixed values: INUSE 0, USERINUSE the session id,
            ' PRGINUSE empty, PWDATA the current timestamp, the user, the application, the
            ' company, and an empty STATO.
            SQL = "INSERT INTO tm_cashflow(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ENTUSC,CODGRUPPO,CONTO,TIPOCONTO,"
            SQL &= "DATA,SETTIMANA,ANNO,MESE,TRIMESTRE,VALUTA,CAMBIO,RESIDUO,RESIDUOVA,KDOC,NUMDOC,DATADOC,NOTA,RATE,BANCAAPP,TIPOCALCOLO,CENTRODICOSTO,VOCEDICOSTO) VALUES "
            SQL &= "(0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' CHIAVE is the highest key in the whole table plus one, across all companies, or 1
            ' when the table is empty; the subquery runs inside the same statement and
            ' transaction.
            SQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_cashflow AS NEWK),"
            ' The enum is concatenated as its numeric value, as are the integer date and document
            ' fields below, which go in unquoted.
            SQL &= EntUsc & "," ' EntUsc
            SQL &= "'" & Utility.ValidateString(If(CodGruppo, "").Trim, MatchType.AlphaNumericExtended) & "'," ' CodGruppo
            SQL &= "'" & Utility.ValidateString(If(Conto, "").Trim, MatchType.AlphaNumericExtended) & "'," ' Conto
            SQL &= "'" & Utility.ValidateString(If(TipoConto, "").Trim, MatchType.AlphaNumericExtended) & "'," ' TipoConto
            SQL &= Data & "," ' Data
            SQL &= _Settimana & "," ' Settimana
            SQL &= _Anno & "," ' Anno
            SQL &= _Mese & "," ' Mese
            SQL &= CInt(_Trimestre) & "," ' Trimestre
            SQL &= "'" & Utility.ValidateString(If(Valuta, "").Trim, MatchType.AlphaNumericExtended) & "'," ' Valuta
            ' The same 6-place rounding is applied in ControllaRecordCashflowNuovo, which lets
            ' that check compare these columns by exact equality.
            SQL &= Math.Round(Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "," ' Cambio
            SQL &= Math.Round(Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "," ' Residuo
            SQL &= Math.Round(_ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & "," ' ResiduoVA
            SQL &= KDoc & "," ' KDoc
            SQL &= "'" & Utility.ValidateString(If(NumDoc, "").Trim, MatchType.AlphaNumericExtended) & "'," ' NumDoc
            SQL &= DataDoc & "," ' DataDoc
            SQL &= "'" & Utility.ValidateString(If(Nota, "").Trim, MatchType.AlphaNumericExtended) & "'," ' Nota
            SQL &= "'" & Utility.ValidateString(If(Rata, "").Trim, MatchType.AlphaNumericExtended) & "'," ' Rata
            SQL &= "'" & Utility.ValidateString(If(BancaApp, "").Trim, MatchType.AlphaNumericExtended) & "'," ' BancaApp
            SQL &= CInt(TipoCalcolo) & "," ' TipoCalcolo
            SQL &= "'" & Utility.ValidateString(If(CentroDiCosto, "").Trim, MatchType.AlphaNumericExtended) & "'," ' CentroDiCosto
            SQL &= "'" & Utility.ValidateString(If(VoceDiCosto, "").Trim, MatchType.AlphaNumericExtended) & "'" ' VoceDiCosto
            SQL &= ");"

            Dim CMD As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' A count of zero or less means nothing was written and is treated as a failure.
            If CMD.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciRecordCashflow")

            InserisciRecordCashflow = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciRecordCashflow = False
        End Try
    End Function

    ''' <summary>
    ''' Counts existing rows equal to the candidate on every compared column and returns Modifica
    ''' when at least one exists, Inserimento when none, and Errore on any exception. Its residual
    ''' and period values are derived exactly as in InserisciRecordCashflow, so a row written by
    ''' that method with the same arguments matches. CODGRUPPO, CENTRODICOSTO, VOCEDICOSTO and STATO
    ''' are not compared, so rows that differ only there count as a match.
    ''' </summary>
    Public Function ControllaRecordCashflowNuovo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction _
                                            , EntUsc As FunzioniCashflow.InpOut, Conto As String, TipoConto As String, Data As Integer _
                                            , Valuta As String, Cambio As Decimal, Residuo As Decimal, KDoc As Integer, NumDoc As String, DataDoc As Integer _
                                            , Nota As String, Rata As String, BancaApp As String, TipoCalcolo As TipoCalc) As stResult
        Try
            ' This must stay identical to the insert's formula; a different rounding of RESIDUOVA
            ' would make the equality test below miss rows it should find.
            Dim _ResiduoVA As Decimal = Residuo

            ' calcolo il flusso in valuta aziendale
            If Cambio <= 0 Then Throw New Exception("er_Cambio")
            If If(Valuta, "").Trim <> If(Login.ValutaAzienda, "").Trim Then
                _ResiduoVA = Math.Round(Residuo / Cambio, 6, MidpointRounding.AwayFromZero)
            End If

            Dim _Anno As Integer = 0
            Dim _Mese As Integer = 0
            Dim _Trimestre As Trimestre = Nothing
            Dim _Settimana As Integer = 0
            ' An invalid date leaves the period values at 0, matching what the insert stores for
            ' the same input.
            If Utility.IsDate(Data) Then
                Dim _dData As DateTime = DateTime.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                _Anno = _dData.Year
                _Mese = _dData.Month
                _Trimestre = Utility.GetTrimester(_Mese)
                _Settimana = Utility.WeekOfYear(_dData)
            End If

            Dim SQL As String

            ' Decimal columns are compared by exact equality, which relies on both methods
            ' rounding to 6 places and writing a dot as the decimal point.
            SQL = "SELECT COUNT(*) FROM tm_cashflow WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND ENTUSC = " & EntUsc _
                & " AND CONTO = '" & Utility.ValidateString(If(Conto, "").Trim, MatchType.AlphaNumericExtended) & "'" _
                & " AND TIPOCONTO = '" & Utility.ValidateString(If(TipoConto, "").Trim, MatchType.AlphaNumericExtended) & "'" _
                & " AND DATA = " & Data _
                & " AND SETTIMANA = " & _Settimana _
                & " AND ANNO = " & _Anno _
                & " AND MESE = " & _Mese _
                & " AND TRIMESTRE = " & CInt(_Trimestre) _
                & " AND VALUTA = '" & Utility.ValidateString(If(Valuta, "").Trim, MatchType.AlphaNumericExtended) & "'" _
                & " AND CAMBIO = " & Math.Round(Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") _
                & " AND RESIDUO = " & Math.Round(Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") _
                & " AND RESIDUOVA = " & Math.Round(_ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") _
                & " AND KDOC = " & KDoc _
                & " AND NUMDOC = '" & Utility.ValidateString(If(NumDoc, "").Trim, MatchType.AlphaNumericExtended) & "'" _
                & " AND DATADOC = " & DataDoc _
                & " AND NOTA = '" & Utility.ValidateString(If(Nota, "").Trim, MatchType.AlphaNumericExtended) & "'" _
                & " AND RATE = '" & Utility.ValidateString(If(Rata, "").Trim, MatchType.AlphaNumericExtended) & "'" _
                & " AND BANCAAPP = '" & Utility.ValidateString(If(BancaApp, "").Trim, MatchType.AlphaNumericExtended) & "'" _
                & " AND TIPOCALCOLO = " & CInt(TipoCalcolo)

            Dim CMD As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)

            ' ExecuteScalar returns an Object, and the comparison with 0 is done at run time on
            ' the count it holds.
            ControllaRecordCashflowNuovo = If(CMD.ExecuteScalar() > 0, stResult.Modifica, stResult.Inserimento)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaRecordCashflowNuovo = stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Sets CANCELLABILE on dt_cashflow rows, the flag EliminaRecordCashflow deletes by. When
    ''' MesiDaMantenere is positive, rows calculated before the first day of the month that many
    ''' months back are flagged. Then, within each calendar month of the remaining window, rows on
    ''' the month's latest DATACALC get 0 and earlier ones get 1, so only the last calculation of
    ''' each month survives.
    ''' </summary>
    Public Function AggiornaRecordCashflowCancellabili(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, GiorniDaMantenere As Integer, MesiDaMantenere As Integer) As Boolean
        Try
            Dim SQL As String
            Dim DataSoglia As Date = Nothing
            Dim CMD As Odbc.OdbcCommand
            Dim DA As Odbc.OdbcDataAdapter
            Dim DT As DataTable

            CMD = Nothing

            SQL = ""
            If MesiDaMantenere > 0 Then
                ' Goes back to the first day of the current month, then subtracts the months; for
                ' example on the 17th, AddDays(-17 + 1) lands on the 1st, and with MesiDaMantenere
                ' 3 the threshold is the 1st of the month three months earlier.
                DataSoglia = Date.Today.AddDays(-Date.Today.Day + 1).AddMonths(-MesiDaMantenere)

                SQL = "UPDATE dt_cashflow SET CANCELLABILE = 1 "
                SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                SQL &= " AND DATACALC < " & DataSoglia.ToIntStr
                CMD = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                ' Only a negative count is an error; flagging zero rows is normal.
                If CMD.ExecuteNonQuery < 0 Then Throw New Exception("er_UPDATE CANCELLABILE")
            End If

            ' DATACALC is an integer date column, so year and month are taken with the helper's
            ' expression for integer dates and the results are grouped by month.
            SQL = "SELECT " & Utility.SQL_GetDatePart("DATACALC", DateColType.Integer, DatePart.Year) & " AS ANNO,"
            SQL &= Utility.SQL_GetDatePart("DATACALC", DateColType.Integer, DatePart.Month) & " AS MESE, "
            SQL &= " MAX(DATACALC) AS DATACALC"

            SQL &= " FROM dt_cashflow WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            ' GiorniDaMantenere of 0 or less removes the recent-days bound, and MesiDaMantenere of
            ' 0 or less removes the lower bound; the unset threshold is then never used.
            If GiorniDaMantenere > 0 Then SQL &= " AND DATACALC < " & Date.Today.AddDays(-GiorniDaMantenere).ToString("yyyyMMdd")
            If MesiDaMantenere > 0 Then SQL &= " AND DATACALC >= " & DataSoglia.ToIntStr

            SQL &= " GROUP BY " & Utility.SQL_GetDatePart("DATACALC", DateColType.Integer, DatePart.Year) & ","
            SQL &= Utility.SQL_GetDatePart("DATACALC", DateColType.Integer, DatePart.Month)

            CMD = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)

            DA = New Odbc.OdbcDataAdapter(CMD)
            DT = New DataTable
            DA.Fill(DT)

            ' One UPDATE per month found; with no rows in the window, nothing beyond the first
            ' step is changed.
            Dim _DTRwEnum As IEnumerator = DT.Rows.GetEnumerator
            While _DTRwEnum.MoveNext()
                SQL = "UPDATE dt_cashflow"
                ' Example: a month with calculations on days 5, 12 and 20, where day 20 falls
                ' inside the retained days, gives a maximum of 12, so day-5 rows get 1 and day-12
                ' and day-20 rows get 0, because the update covers the whole month and not just
                ' the window.
                SQL &= " SET CANCELLABILE = (CASE WHEN DATACALC < " & _DTRwEnum.Current("DATACALC") & " THEN 1 ELSE 0 END)"
                SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                SQL &= " AND " & Utility.SQL_GetDatePart("DATACALC", DateColType.Integer, DatePart.Year) & " = " & _DTRwEnum.Current("ANNO")
                SQL &= " AND " & Utility.SQL_GetDatePart("DATACALC", DateColType.Integer, DatePart.Month) & " = " & _DTRwEnum.Current("MESE")

                CMD = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                If CMD.ExecuteNonQuery < 0 Then Throw New Exception("er_UPDATE CANCELLABILE")
            End While

            AggiornaRecordCashflowCancellabili = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaRecordCashflowCancellabili = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the delete in its own transaction and commits only if the inner overload succeeds.
    ''' </summary>
    Public Function EliminaRecordCashflow() As Boolean
        Dim _DBData As New Odbc.OdbcConnection
        Dim _DBTran As Odbc.OdbcTransaction = Nothing
        Try
            _DBData.ConnectionString = Login.DBAziendaString
            _DBData.Open()
            _DBTran = _DBData.BeginTransaction
            If EliminaRecordCashflow(_DBData, _DBTran) = False Then Throw New Exception("er_EliminaRecordCashflow")
            _DBTran.Commit()
            _DBData.Close()

            EliminaRecordCashflow = True
        Catch ex As Exception
            If _DBTran IsNot Nothing Then _DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaRecordCashflow = False
        Finally
            If _DBData.State <> ConnectionState.Closed Then _DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes dt_cashflow rows for the company with empty STATO that were either calculated today
    ''' or flagged CANCELLABILE. Removing today's rows first means running the import again on the
    ''' same day replaces that day's data instead of duplicating it. Zero deleted rows is a success;
    ''' only a negative result from Utility.DeleteRecord fails.
    ''' </summary>
    Public Function EliminaRecordCashflow(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim WhereCollection As New Collections.Specialized.StringCollection()
            WhereCollection.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            WhereCollection.Add("(STATO IS NULL OR STATO = '')")
            WhereCollection.Add("(DATACALC = " & Date.Today.ToString("yyyyMMdd") & " OR CANCELLABILE = 1)")
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_cashflow", WhereCollection, True) < 0 Then Throw New Exception("er_Utility.DeleteRecord dt_cashflow")

            EliminaRecordCashflow = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaRecordCashflow = False
        End Try
    End Function

    ''' <summary>
    ''' Same transaction wrapper as the others, around clearing the staging table.
    ''' </summary>
    Public Function EliminaRecordCashflowTMP() As Boolean
        Dim _DBData As New Odbc.OdbcConnection
        Dim _DBTran As Odbc.OdbcTransaction = Nothing
        Try
            _DBData.ConnectionString = Login.DBAziendaString
            _DBData.Open()
            _DBTran = _DBData.BeginTransaction
            If EliminaRecordCashflowTMP(_DBData, _DBTran) = False Then Throw New Exception("er_EliminaRecordCashflowTMP")
            _DBTran.Commit()
            _DBData.Close()

            EliminaRecordCashflowTMP = True
        Catch ex As Exception
            If _DBTran IsNot Nothing Then _DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaRecordCashflowTMP = False
        Finally
            If _DBData.State <> ConnectionState.Closed Then _DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Empties the staging rows for the company with empty STATO, the same set
    ''' RecuperaListaRecordTMP reads, so it must run only after those rows have been copied.
    ''' </summary>
    Public Function EliminaRecordCashflowTMP(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim WhereCollection As New Collections.Specialized.StringCollection()
            WhereCollection.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            WhereCollection.Add("(STATO IS NULL OR STATO = '')")
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_cashflow", WhereCollection, True) < 0 Then Throw New Exception("er_Utility.DeleteRecord dt_cashflow")

            EliminaRecordCashflowTMP = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaRecordCashflowTMP = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the whole import in one transaction, so any failing step rolls back the deletions and
    ''' inserts done before it.
    ''' </summary>
    Public Function ImportaCashflow() As Boolean
        Dim _DBData As New Odbc.OdbcConnection
        Dim _DBTran As Odbc.OdbcTransaction = Nothing
        Try
            _DBData.ConnectionString = Login.DBAziendaString
            _DBData.Open()
            _DBTran = _DBData.BeginTransaction
            If ImportaCashflow(_DBData, _DBTran) = False Then Throw New Exception("er_ImportaCashflow")
            _DBTran.Commit()
            _DBData.Close()

            ImportaCashflow = True
        Catch ex As Exception
            If _DBTran IsNot Nothing Then _DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ImportaCashflow = False
        Finally
            If _DBData.State <> ConnectionState.Closed Then _DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' The step order matters. Today's and flagged rows are deleted first so the new insert does
    ''' not duplicate them; staging rows are read before anything clears them; open budget documents
    ''' are added before their temporary data is deleted; and the staging table is emptied last.
    ''' Every failure throws so that a single False is returned, and a caller that supplies its own
    ''' transaction must then roll it back.
    ''' </summary>
    Public Function ImportaCashflow(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Boolean
        Try
            ' Eliminazione dati di dt_
            If EliminaRecordCashflow(DBData, DBDataTran) = False Then Throw New Exception("er_EliminaRecordCashflow")

            ' Recupera lista regs da tm_
            Dim _Lst As ArrayList = RecuperaListaRecordTMP(DBData, DBDataTran)
            ' Nothing means the read failed; an empty list simply inserts no rows and the import
            ' continues.
            If _Lst Is Nothing Then Throw New Exception("er_RecuperaListaRecordTMP")

            ' Inserisce in dt_
            For Each _Reg As RecordCashflow In _Lst
                ' The row's Chiave is added to the exception message so the logged error
                ' identifies which row failed.
                If ImportaCashflow_InserisciRiga(DBData, DBDataTran, _Reg) = False Then Throw New Exception("er_ImportaCashflow_InserisciRiga_" & _Reg.Chiave)
            Next

            ' Inserisce in dt_ il cashflow dei documenti aperti (budget)
            If ImportaCashflow_DocumentiApertiBudget(DBData, DBDataTran) = False Then Throw New Exception("er_ImportaCashflow_DocumentiApertiBudget")

            ' Eliminazione documenti aperti
            If EliminaDocumentiApertiBudgetTMP(DBData, DBDataTran) = False Then Throw New Exception("er_EliminaDocumentiApertiBudgetTMP")

            ' Elimino da tm_
            If EliminaRecordCashflowTMP(DBData, DBDataTran) = False Then Throw New Exception("er_EliminaRecordCashflowTMP")

            ' Only reached when every step succeeded; committing is left to the caller that owns
            ' the transaction.
            ImportaCashflow = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ImportaCashflow = False
        End Try
    End Function
End Class
