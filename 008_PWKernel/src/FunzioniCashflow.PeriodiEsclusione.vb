' Reads cash-flow data for budgets and exclusions. It sums open documents into twelve value
' columns per budget key and origin, and it loads exclusion periods for cash-flow records. Each
' public function has overloads: where present, one opens and closes its own connection, one takes
' a connection and passes Nothing as the transaction, and the last runs the query on the given
' connection and transaction. Query rows are turned into structures by private Riempi functions,
' which read the Current row of a shared enumerator. Every function catches its own errors, logs
' them with the logged-in user and returns Nothing instead of throwing.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.Odbc
Imports Ionic.Zip
Imports TelnoVan.Extensions

Partial Public Class FunzioniCashflow


#Region "Funzioni Documenti Aperti Raggruppati"
    ''' <summary>
    ''' Convenience overload that runs the grouped query without a transaction. On any error the
    ''' caller gets Nothing, never an exception.
    ''' </summary>
    Public Function RecuperaListaDocApertiRaggrPerBudget(ByRef DBData As OdbcConnection,
                                                         ByVal AnnoBudget As Integer,
                                                         ByVal ChiaveBudget As Integer,
                                                         ByVal PeriodoBudget As TelnoVan.TelnoVan.Periodo,
                                                         Optional ByVal ChiaviBudgetXTotale As List(Of Integer) = Nothing,
                                                         Optional ByVal DaTabellaTemp As Boolean = False) As List(Of DocApertiRaggrBudget)
        Try
            RecuperaListaDocApertiRaggrPerBudget = RecuperaListaDocApertiRaggrPerBudget(DBData, Nothing, AnnoBudget, ChiaveBudget, PeriodoBudget, ChiaviBudgetXTotale, DaTabellaTemp)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDocApertiRaggrPerBudget = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one DocApertiRaggrBudget per budget key and origin for the year AnnoBudget. The
    ''' twelve VALOREnn columns hold sums bucketed by PeriodoBudget. A ChiaveBudget of 0 asks for a
    ''' total across budget keys instead of a single key.
    ''' </summary>
    Public Function RecuperaListaDocApertiRaggrPerBudget(ByRef DBData As OdbcConnection,
                                                         ByRef DBDataTran As OdbcTransaction,
                                                         ByVal AnnoBudget As Integer,
                                                         ByVal ChiaveBudget As Integer,
                                                         ByVal PeriodoBudget As TelnoVan.TelnoVan.Periodo,
                                                         Optional ByVal ChiaviBudgetXTotale As List(Of Integer) = Nothing,
                                                         Optional ByVal DaTabellaTemp As Boolean = False) As List(Of DocApertiRaggrBudget)
        Try
            ' Datepart is picked per period, and DatepartVal becomes the SQL expression that maps
            ' a row's DATA to one of the month slots 01 to 12.
            Dim Datepart As TelnoVan.TelnoVan.DatePart = TelnoVan.TelnoVan.DatePart.MESE
            Dim DatepartVal As String = ""
            Select Case PeriodoBudget
                Case TelnoVan.TelnoVan.Periodo.Mensile
                    Datepart = TelnoVan.TelnoVan.DatePart.MESE
                    ' Monthly: the month number of DATA (read as an integer-like date column) is
                    ' used directly, so March values land in VALORE03.
                    DatepartVal = Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.IntLike, Datepart)
                Case TelnoVan.TelnoVan.Periodo.Trimestrale
                    Datepart = TelnoVan.TelnoVan.DatePart.TRIMESTRE
                    ' Quarterly: the quarter is scaled to the last month of that quarter. For
                    ' quarter 2, 12 * 2 / 4 = 6, so the total goes to VALORE06; quarters 1, 3 and
                    ' 4 fill VALORE03, VALORE09 and VALORE12, and the other columns stay 0.
                    DatepartVal = "(12 * " & Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.IntLike, Datepart) & " / 4)"
                Case TelnoVan.TelnoVan.Periodo.Quadrimestrale
                    Datepart = TelnoVan.TelnoVan.DatePart.QUADRIMESTRE
                    ' Four-month periods: 12 * q / 3 gives 4, 8 and 12, so only VALORE04, VALORE08
                    ' and VALORE12 can be non-zero.
                    DatepartVal = "(12 * " & Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.IntLike, Datepart) & " / 3)"
                Case TelnoVan.TelnoVan.Periodo.Semestrale
                    Datepart = TelnoVan.TelnoVan.DatePart.SEMESTRE
                    ' Half-year periods: 12 * s / 2 gives 6 and 12, so values fall in VALORE06 and
                    ' VALORE12.
                    DatepartVal = "(12 * " & Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.IntLike, Datepart) & " / 2)"
                Case TelnoVan.TelnoVan.Periodo.Annuale
                    Datepart = TelnoVan.TelnoVan.DatePart.ANNO
                    ' Yearly: the literal 12 matches only i = 12 in the loop below, so the whole
                    ' year's value is summed into VALORE12.
                    DatepartVal = "12"
                ' Weekly and ten-day periods set no expression here, so DatepartVal keeps its
                ' initial value.
                Case TelnoVan.TelnoVan.Periodo.Settimanale
                Case TelnoVan.TelnoVan.Periodo.Decadale
            End Select
            Dim query As String = ""
            ' Builds twelve conditional sums, VALORE01 to VALORE12. Each adds VALORE only when the
            ' slot expression equals that column's number, and adds 0 otherwise. The trailing
            ' comma is trimmed when the select list is assembled.
            For i = 1 To 12
                query &= "SUM(CASE WHEN " & DatepartVal & " = " & i.ToString("00") & " THEN VALORE ELSE 0 END) AS VALORE" & i.ToString("00") & ","
            Next
            Dim SQLQuery As String = ""
            ' DaTabellaTemp switches the source between the working table tm_cashflow_docs and
            ' dt_cashflow_docs. The trailing space keeps the following WHERE separated.
            Dim DatiTable As String = If(DaTabellaTemp, "tm_cashflow_docs ", "dt_cashflow_docs ")
            ' Total mode: every row with a non-zero CHIAVEBUDGET is grouped by ORIGINE only, and
            ' each result row carries CHIAVEBUDGET 0. The optional list narrows which keys enter
            ' the total.
            If ChiaveBudget = 0 Then
                ' The year filter relies on DATA being stored as a yyyymmdd number. For AnnoBudget
                ' 2024 it becomes BETWEEN 20240101 AND 20241231.
                SQLQuery = "SELECT 0 AS CHIAVEBUDGET, ORIGINE, " & query.TrimEnd(","c) & " FROM " & DatiTable & " WHERE " &
                    Utility.SQL_DittaStato(True, True, "DITTA") & " AND CHIAVEBUDGET <> 0" &
                    If(ChiaviBudgetXTotale IsNot Nothing, " AND CHIAVEBUDGET IN (" & ChiaviBudgetXTotale.Concat(",") & ")", "") &
                    " AND DATA BETWEEN " & AnnoBudget & "0101 AND " & AnnoBudget & "1231" &
                    " GROUP BY ORIGINE ORDER BY ORIGINE"
            Else
                ' Single-key mode keeps CHIAVEBUDGET in the grouping, so the result has one row
                ' per origin for that key.
                SQLQuery = "SELECT CHIAVEBUDGET, ORIGINE, " & query.TrimEnd(","c) & " FROM " & DatiTable & " WHERE " &
                    Utility.SQL_DittaStato(True, True, "DITTA") & " AND CHIAVEBUDGET = " & ChiaveBudget &
                    " AND DATA BETWEEN " & AnnoBudget & "0101 AND " & AnnoBudget & "1231" &
                    " GROUP BY CHIAVEBUDGET, ORIGINE ORDER BY CHIAVEBUDGET, ORIGINE"
            End If
            ' DBDataTran may be Nothing. The command then runs outside any transaction on DBData.
            Dim cmdSQL As New OdbcCommand(SQLQuery, DBData, DBDataTran)
            Dim adpSQL As New OdbcDataAdapter(cmdSQL)
            Dim dtbDati As New DataTable
            adpSQL.Fill(dtbDati)
            ' RiempiStrutturaDocApertiRaggrBudget takes the enumerator itself and reads its
            ' current row. MoveNext must therefore be called before each mapping.
            Dim rowsEnum As IEnumerator(Of DataRow) = dtbDati.Rows.GetEnumerator
            Dim Dati As New List(Of DocApertiRaggrBudget)
            While rowsEnum.MoveNext()
                Dati.Add(RiempiStrutturaDocApertiRaggrBudget(rowsEnum))
            End While
            RecuperaListaDocApertiRaggrPerBudget = Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDocApertiRaggrPerBudget = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a dedicated connection from Login.DBAziendaString and closes it in every path.
    ''' </summary>
    Public Function RecuperaListaDocApertiRaggrDaInfoBudget(ByVal Anno As Integer,
                                                            ByVal Revisione As Integer,
                                                            ByVal CentroDiCosto As String,
                                                            ByVal VoceDiCosto As String,
                                                            ByVal Elemento As String,
                                                            ByVal Conto As String,
                                                            ByVal PeriodoBudget As TelnoVan.TelnoVan.Periodo) As List(Of DocApertiRaggrBudget)
        Dim Connessione As New OdbcConnection(Login.DBAziendaString)
        Try
            Connessione.Open()
            RecuperaListaDocApertiRaggrDaInfoBudget = RecuperaListaDocApertiRaggrDaInfoBudget(Connessione, Nothing, Anno, Revisione, CentroDiCosto, VoceDiCosto, Elemento, Conto, PeriodoBudget)
            ' A Nothing result from the inner overload is turned into an exception that names the
            ' budget filters. The failure is then logged here too, and the caller still receives
            ' Nothing.
            If RecuperaListaDocApertiRaggrDaInfoBudget Is Nothing Then Throw New Exception("er_RecuperaListaDocApertiRaggrPerBudget_" & Anno & "_" & Revisione & "_" & CentroDiCosto & "_" & VoceDiCosto & "_" & Elemento & "_" & Conto)
            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDocApertiRaggrDaInfoBudget = Nothing
        Finally
            ' Closes the connection even when the query or the check above failed.
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function
    ''' <summary>
    ''' Connection-only overload; it passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaListaDocApertiRaggrDaInfoBudget(ByRef DBData As OdbcConnection,
                                                            ByVal Anno As Integer,
                                                            ByVal Revisione As Integer,
                                                            ByVal CentroDiCosto As String,
                                                            ByVal VoceDiCosto As String,
                                                            ByVal Elemento As String,
                                                            ByVal Conto As String,
                                                            ByVal PeriodoBudget As TelnoVan.TelnoVan.Periodo) As List(Of DocApertiRaggrBudget)
        Try
            RecuperaListaDocApertiRaggrDaInfoBudget = RecuperaListaDocApertiRaggrDaInfoBudget(DBData, Nothing, Anno, Revisione, CentroDiCosto, VoceDiCosto, Elemento, Conto, PeriodoBudget)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDocApertiRaggrDaInfoBudget = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same twelve-slot grouping as RecuperaListaDocApertiRaggrPerBudget, always on
    ''' dt_cashflow_docs. Here the budget keys are not passed in; they are found in dt_budget_spese
    ''' by year, revision and optional cost attributes.
    ''' </summary>
    Public Function RecuperaListaDocApertiRaggrDaInfoBudget(ByRef DBData As OdbcConnection,
                                                            ByRef DBDataTran As OdbcTransaction,
                                                            ByVal Anno As Integer,
                                                            ByVal Revisione As Integer,
                                                            ByVal CentroDiCosto As String,
                                                            ByVal VoceDiCosto As String,
                                                            ByVal Elemento As String,
                                                            ByVal Conto As String,
                                                            ByVal PeriodoBudget As TelnoVan.TelnoVan.Periodo) As List(Of DocApertiRaggrBudget)
        Try
            Dim Datepart As TelnoVan.TelnoVan.DatePart = TelnoVan.TelnoVan.DatePart.MESE
            Dim DatepartVal As String = ""
            Select Case PeriodoBudget
                Case TelnoVan.TelnoVan.Periodo.Mensile
                    Datepart = TelnoVan.TelnoVan.DatePart.MESE
                    DatepartVal = Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.IntLike, Datepart)
                Case TelnoVan.TelnoVan.Periodo.Trimestrale
                    Datepart = TelnoVan.TelnoVan.DatePart.TRIMESTRE
                    DatepartVal = "(12 * " & Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.IntLike, Datepart) & " / 4)"
                Case TelnoVan.TelnoVan.Periodo.Quadrimestrale
                    Datepart = TelnoVan.TelnoVan.DatePart.QUADRIMESTRE
                    DatepartVal = "(12 * " & Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.IntLike, Datepart) & " / 3)"
                Case TelnoVan.TelnoVan.Periodo.Semestrale
                    Datepart = TelnoVan.TelnoVan.DatePart.SEMESTRE
                    DatepartVal = "(12 * " & Utility.SQL_GetDatePart("DATA", TelnoVan.TelnoVan.DateColType.IntLike, Datepart) & " / 2)"
                Case TelnoVan.TelnoVan.Periodo.Annuale
                    Datepart = TelnoVan.TelnoVan.DatePart.ANNO
                    DatepartVal = "12"
                Case TelnoVan.TelnoVan.Periodo.Settimanale
                Case TelnoVan.TelnoVan.Periodo.Decadale
            End Select
            Dim query As String = ""
            For i = 1 To 12
                query &= "SUM(CASE WHEN " & DatepartVal & " = " & i.ToString("00") & " THEN VALORE ELSE 0 END) AS VALORE" & i.ToString("00") & ","
            Next
            ' The subquery picks the budget keys (CHIAVE) whose row matches Anno and Revisione.
            ' Each text filter is added only when its argument is not Nothing, so passing Nothing
            ' for all four matches every key of that year and revision.
            Dim SQLQuery As String = "SELECT CHIAVEBUDGET, ORIGINE, " & query.TrimEnd(","c) &
                " FROM dt_cashflow_docs WHERE " &
                Utility.SQL_DittaStato(True, True, "DITTA") &
                " AND CHIAVEBUDGET IN (" &
                "   SELECT CHIAVE FROM dt_budget_spese WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") &
                "   AND ANNO = " & Anno &
                "   AND REVISIONE = " & Revisione &
                If(CentroDiCosto IsNot Nothing, "   AND CENTRODICOSTO = '" & Utility.ValidateSQL(CentroDiCosto) & "'", "") &
                If(VoceDiCosto IsNot Nothing, "   AND VOCEDICOSTO = '" & Utility.ValidateSQL(VoceDiCosto) & "'", "") &
                If(Elemento IsNot Nothing, "   AND FORNITORE = '" & Utility.ValidateSQL(Elemento) & "'", "") &
                If(Conto IsNot Nothing, "   AND CONTO = '" & Utility.ValidateSQL(Conto) & "'", "") &
                " )" &
                " AND DATA BETWEEN " & Anno & "0101 AND " & Anno & "1231" &
                " GROUP BY CHIAVEBUDGET, ORIGINE ORDER BY CHIAVEBUDGET, ORIGINE"
            Dim cmdSQL As New OdbcCommand(SQLQuery, DBData, DBDataTran)
            Dim adpSQL As New OdbcDataAdapter(cmdSQL)
            Dim dtbDati As New DataTable
            adpSQL.Fill(dtbDati)
            Dim rowsEnum As IEnumerator(Of DataRow) = dtbDati.Rows.GetEnumerator
            Dim Dati As New List(Of DocApertiRaggrBudget)
            While rowsEnum.MoveNext()
                Dati.Add(RiempiStrutturaDocApertiRaggrBudget(rowsEnum))
            End While
            RecuperaListaDocApertiRaggrDaInfoBudget = Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDocApertiRaggrDaInfoBudget = Nothing
        End Try
    End Function
#End Region

#Region "Esclusione"
    ''' <summary>
    ''' Maps one row of dt_cashflow_escl into an EsclusioneRecordCashflow by column name. Each
    ''' conversion expects a non-null value of the right type; any failing column makes the whole
    ''' row come back as Nothing after logging.
    ''' </summary>
    Private Function RiempiStrutturaEsclusioneRecordCashflow(ByVal RigheDati As IEnumerator(Of DataRow)) As EsclusioneRecordCashflow
        Try
            Dim strReturn As New EsclusioneRecordCashflow
            ' The enum casts (EntUsc, Trimestre, TipoCalcolo) go through CInt first, so the stored
            ' values must be integers matching those enums.
            strReturn.Chiave = CInt(RigheDati.Current.Item("CHIAVE"))
            strReturn.ChiaveEsclusione = CInt(RigheDati.Current.Item("CHIAVEESCLUSIONE"))
            strReturn.EntUsc = CType(CInt(RigheDati.Current.Item("ENTUSC")), InpOut)
            strReturn.CodGruppo = CStr(RigheDati.Current.Item("CODGRUPPO"))
            strReturn.Conto = CStr(RigheDati.Current.Item("CONTO"))
            strReturn.TipoConto = CStr(RigheDati.Current.Item("TIPOCONTO"))
            strReturn.Data = CInt(RigheDati.Current.Item("DATA"))
            strReturn.Settimana = CInt(RigheDati.Current.Item("SETTIMANA"))
            strReturn.Mese = CInt(RigheDati.Current.Item("MESE"))
            strReturn.Trimestre = CType(CInt(RigheDati.Current.Item("TRIMESTRE")), TelnoVan.TelnoVan.Trimestre)
            strReturn.Anno = CInt(RigheDati.Current.Item("ANNO"))
            strReturn.Valuta = CStr(RigheDati.Current.Item("VALUTA"))
            strReturn.Cambio = CDec(RigheDati.Current.Item("CAMBIO"))
            strReturn.Residuo = CDec(RigheDati.Current.Item("RESIDUO"))
            strReturn.ResiduoVA = CDec(RigheDati.Current.Item("RESIDUOVA"))
            strReturn.KDoc = CInt(RigheDati.Current.Item("KDOC"))
            strReturn.NumDoc = CStr(RigheDati.Current.Item("NUMDOC"))
            strReturn.DataDoc = CInt(RigheDati.Current.Item("DATADOC"))
            strReturn.Nota = CStr(RigheDati.Current.Item("NOTA"))
            strReturn.Rate = CStr(RigheDati.Current.Item("RATE"))
            strReturn.BancaApp = CStr(RigheDati.Current.Item("BANCAAPP"))
            strReturn.TipoCalcolo = CType(CInt(RigheDati.Current.Item("TIPOCALCOLO")), TipoCalc)
            strReturn.CentroDiCosto = CStr(RigheDati.Current.Item("CENTRODICOSTO"))
            strReturn.VoceDiCosto = CStr(RigheDati.Current.Item("VOCEDICOSTO"))
            ' ESCLUSO is read as a Boolean flag and DATAESCLUSIONE as an integer date, in the same
            ' yyyymmdd form as DATA.
            strReturn.Escluso = CBool(RigheDati.Current.Item("ESCLUSO"))
            strReturn.DataEsclusione = CInt(RigheDati.Current.Item("DATAESCLUSIONE"))
            RiempiStrutturaEsclusioneRecordCashflow = strReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaEsclusioneRecordCashflow = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps one row of vl_cashflow_escl into a PeriodoEsclusione. The fields are the same as the
    ''' record mapper's, without Chiave and Escluso, plus the period bounds.
    ''' </summary>
    Private Function RiempiStrutturaPeriodoEsclusione(ByVal RigheDati As IEnumerator(Of DataRow)) As PeriodoEsclusione
        Try
            Dim strReturn As New PeriodoEsclusione
            strReturn.ChiaveEsclusione = CInt(RigheDati.Current.Item("CHIAVEESCLUSIONE"))
            strReturn.EntUsc = CType(CInt(RigheDati.Current.Item("ENTUSC")), InpOut)
            strReturn.CodGruppo = CStr(RigheDati.Current.Item("CODGRUPPO"))
            strReturn.Conto = CStr(RigheDati.Current.Item("CONTO"))
            strReturn.TipoConto = CStr(RigheDati.Current.Item("TIPOCONTO"))
            strReturn.Data = CInt(RigheDati.Current.Item("DATA"))
            strReturn.Settimana = CInt(RigheDati.Current.Item("SETTIMANA"))
            strReturn.Mese = CInt(RigheDati.Current.Item("MESE"))
            strReturn.Trimestre = CType(CInt(RigheDati.Current.Item("TRIMESTRE")), TelnoVan.TelnoVan.Trimestre)
            strReturn.Anno = CInt(RigheDati.Current.Item("ANNO"))
            strReturn.Valuta = CStr(RigheDati.Current.Item("VALUTA"))
            strReturn.Cambio = CDec(RigheDati.Current.Item("CAMBIO"))
            strReturn.Residuo = CDec(RigheDati.Current.Item("RESIDUO"))
            strReturn.ResiduoVA = CDec(RigheDati.Current.Item("RESIDUOVA"))
            strReturn.KDoc = CInt(RigheDati.Current.Item("KDOC"))
            strReturn.NumDoc = CStr(RigheDati.Current.Item("NUMDOC"))
            strReturn.DataDoc = CInt(RigheDati.Current.Item("DATADOC"))
            strReturn.Nota = CStr(RigheDati.Current.Item("NOTA"))
            strReturn.Rate = CStr(RigheDati.Current.Item("RATE"))
            strReturn.BancaApp = CStr(RigheDati.Current.Item("BANCAAPP"))
            strReturn.TipoCalcolo = CType(CInt(RigheDati.Current.Item("TIPOCALCOLO")), TipoCalc)
            strReturn.CentroDiCosto = CStr(RigheDati.Current.Item("CENTRODICOSTO"))
            strReturn.VoceDiCosto = CStr(RigheDati.Current.Item("VOCEDICOSTO"))
            ' The start and end of the exclusion may be null in the view. They become 0, which
            ' callers can tell apart from a real yyyymmdd date.
            strReturn.DataInizioEsclusione = CInt(If(RigheDati.Current.Item("INIZIOESCLUSIONE") Is DBNull.Value, 0, RigheDati.Current.Item("INIZIOESCLUSIONE")))
            strReturn.DataFineEsclusione = CInt(If(RigheDati.Current.Item("FINEESCLUSIONE") Is DBNull.Value, 0, RigheDati.Current.Item("FINEESCLUSIONE")))
            RiempiStrutturaPeriodoEsclusione = strReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaPeriodoEsclusione = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection to read one exclusion period by key.
    ''' </summary>
    Public Function RecuperaPeriodoEsclusioneRecord(ByVal ChiaveEsclusione As Integer) As PeriodoEsclusione
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            RecuperaPeriodoEsclusioneRecord = RecuperaPeriodoEsclusioneRecord(Connessione, Nothing, ChiaveEsclusione)
            ' When no rows match, the inner overload returns an empty PeriodoEsclusione whose
            ' ChiaveEsclusione is 0. This check turns that case into a logged error, so the caller
            ' gets Nothing.
            If RecuperaPeriodoEsclusioneRecord.ChiaveEsclusione <= 0 Then Throw New Exception("er_RecuperaPeriodoEsclusioneRecord_" & ChiaveEsclusione)
            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPeriodoEsclusioneRecord = Nothing
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function
    ''' <summary>
    ''' Connection-only overload; it passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaPeriodoEsclusioneRecord(ByRef DBData As OdbcConnection,
                                                    ByVal ChiaveEsclusione As Integer) As PeriodoEsclusione
        Try
            RecuperaPeriodoEsclusioneRecord = RecuperaPeriodoEsclusioneRecord(DBData, Nothing, ChiaveEsclusione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPeriodoEsclusioneRecord = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Collapses all dt_cashflow_escl rows sharing ChiaveEsclusione into one PeriodoEsclusione. The
    ''' first row supplies every field; later rows only fill in a start or end date the result still
    ''' lacks.
    ''' </summary>
    Public Function RecuperaPeriodoEsclusioneRecord(ByRef DBData As OdbcConnection,
                                                    ByRef DBDataTran As OdbcTransaction,
                                                    ByVal ChiaveEsclusione As Integer) As PeriodoEsclusione
        Try
            RecuperaPeriodoEsclusioneRecord = Nothing
            Dim Periodo As New PeriodoEsclusione
            ' All columns are read because RiempiStrutturaEsclusioneRecordCashflow looks them up
            ' by name.
            Dim cmdSQL As String = "SELECT * FROM dt_cashflow_escl WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND CHIAVEESCLUSIONE = " & ChiaveEsclusione
            Dim IteratoreDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, cmdSQL, Nothing)
            ' Utility.GetIEnumerator signals failure by returning Nothing. Throwing with the SQL
            ' text puts the failing query in the log.
            If IteratoreDati Is Nothing Then Throw New Exception("er_GetIEnumerator " & cmdSQL)
            While IteratoreDati.MoveNext
                Dim Esclusione As EsclusioneRecordCashflow = RiempiStrutturaEsclusioneRecordCashflow(IteratoreDati)
                Dim TempPeriodo As PeriodoEsclusione = PeriodoEsclusione.FromEsclusione(Esclusione)
                ' While ChiaveEsclusione is still 0, no row has been taken yet, so the first
                ' converted row becomes the result as a whole.
                If Periodo.ChiaveEsclusione = 0 Then
                    Periodo = TempPeriodo
                Else
                    ' A date is replaced only if the current one fails Utility.IsDate and the new
                    ' one passes. For example, a start of 0 from the first row is taken from a
                    ' later row holding 20240115, while a valid start already found is never
                    ' overwritten.
                    If Not Utility.IsDate(CStr(Periodo.DataInizioEsclusione)) AndAlso Utility.IsDate(CStr(TempPeriodo.DataInizioEsclusione)) Then Periodo.DataInizioEsclusione = TempPeriodo.DataInizioEsclusione
                    If Not Utility.IsDate(CStr(Periodo.DataFineEsclusione)) AndAlso Utility.IsDate(CStr(TempPeriodo.DataFineEsclusione)) Then Periodo.DataFineEsclusione = TempPeriodo.DataFineEsclusione
                End If
            End While
            ' With no matching rows this returns the new, empty instance rather than Nothing.
            RecuperaPeriodoEsclusioneRecord = Periodo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPeriodoEsclusioneRecord = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection to list every exclusion period for the current company filter.
    ''' </summary>
    Public Function RecuperaListaPeriodiEsclusioneRecord() As List(Of PeriodoEsclusione)
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            RecuperaListaPeriodiEsclusioneRecord = RecuperaListaPeriodiEsclusioneRecord(Connessione, Nothing)
            ' A Nothing list from the inner overload is logged with its own marker before Nothing
            ' is returned. An empty list is a valid result and passes this check.
            If RecuperaListaPeriodiEsclusioneRecord Is Nothing Then Throw New Exception("er_RecuperaListaPeriodiEsclusioneRecord")
            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaPeriodiEsclusioneRecord = Nothing
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function
    ''' <summary>
    ''' Connection-only overload; it passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaListaPeriodiEsclusioneRecord(ByRef DBData As OdbcConnection) As List(Of PeriodoEsclusione)
        Try
            RecuperaListaPeriodiEsclusioneRecord = RecuperaListaPeriodiEsclusioneRecord(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaPeriodiEsclusioneRecord = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads every exclusion period from the view, one PeriodoEsclusione per row, with no merging
    ''' of rows by key.
    ''' </summary>
    Public Function RecuperaListaPeriodiEsclusioneRecord(ByRef DBData As OdbcConnection,
                                                         ByRef DBDataTran As OdbcTransaction) As List(Of PeriodoEsclusione)
        Try
            RecuperaListaPeriodiEsclusioneRecord = Nothing
            ' The view supplies INIZIOESCLUSIONE and FINEESCLUSIONE, which the base table mapper
            ' does not read.
            Dim cmdSQL As String = "SELECT * FROM vl_cashflow_escl WHERE " & Utility.SQL_DittaStato(True, True, "DITTA")
            Dim IteratoreDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, cmdSQL, Nothing)
            If IteratoreDati Is Nothing Then Throw New Exception("er_GetIEnumerator " & cmdSQL)
            Dim Periodi As New List(Of PeriodoEsclusione)
            While IteratoreDati.MoveNext()
                ' A row that fails to map is added as Nothing, so the list can hold Nothing
                ' entries while still being returned.
                Periodi.Add(RiempiStrutturaPeriodoEsclusione(IteratoreDati))
            End While
            RecuperaListaPeriodiEsclusioneRecord = Periodi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaPeriodiEsclusioneRecord = Nothing
        End Try
    End Function

#End Region
End Class
