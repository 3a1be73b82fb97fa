' Computes and checks expense budgets stored in dt_budget_spese, and records when a budget was
' last flagged. CalcolaBugetResiduo adds up the latest revision of every matching budget row for a
' year, cost centre and cost voice. It then subtracts consumption over the month, quarter,
' half-year or year picked by the period type. The ControllaSforoBudgetAdOggi overloads go from a
' budget key to a loaded BudgetSpesa and apply the same period arithmetic to today's month.
' Overloads without a connection open their own from Login.DBAziendaString; those given a
' connection and transaction run inside the caller's unit of work. Errors are logged with
' Login.Utente and returned as -1, Errore or False, never rethrown.
Option Explicit On

Partial Public Class FunzioniAnagraficheCoge

#Region "Funzioni Budget"
    ''' <summary>
    ''' Returns budget minus consumption for the period that contains Mese. ForzaGestione sets the
    ''' minimum period type, and a larger type stored on the rows overrides it. DBDataTran may be
    ''' Nothing, in which case the query runs on DBData alone.
    ''' </summary>
    Public Function CalcolaBugetResiduo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CCosto As String, ByVal VCosto As String, ByVal Anno As Integer, ByVal Mese As Integer, ByVal ForzaGestione As TelnoVan.TelnoVan.Periodo) As Decimal
        Try
            Dim strSQL As String = ""

            strSQL = "SELECT * FROM dt_budget_spese AS B1"
            ' A row with an empty or NULL DITTA matches every company, so shared budgets add to
            ' the current company's own ones. Only rows whose STATO is NULL or empty are read.
            strSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            strSQL &= " AND ANNO = " & Anno
            strSQL &= " AND CENTRODICOSTO = '" & Utility.ValidateString((CCosto & "").Trim, TelnoVan.TelnoVan.MatchType.TuttoIntero) & "'"
            strSQL &= " AND VOCEDICOSTO = '" & Utility.ValidateString((VCosto & "").Trim, TelnoVan.TelnoVan.MatchType.TuttoIntero) & "'"
            ' The correlated subquery keeps, for each CONTO/CENTRODICOSTO/VOCEDICOSTO/FORNITORE
            ' group, only the rows at that group's highest REVISION. Different accounts and
            ' suppliers under the same cost centre and voice are all summed, each at its own
            ' latest revision.
            strSQL &= " AND REVISIONE = ("
            strSQL &= " SELECT MAX(B2.REVISIONE) FROM dt_budget_spese AS B2"
            strSQL &= " WHERE (B2.DITTA IS NULL OR B2.DITTA = '' OR B2.DITTA = ?) AND (B2.STATO IS NULL OR B2.STATO = '')"
            strSQL &= " AND B2.ANNO = " & Anno
            strSQL &= " AND B2.CONTO = B1.CONTO"
            strSQL &= " AND B2.CENTRODICOSTO = B1.CENTRODICOSTO"
            strSQL &= " AND B2.VOCEDICOSTO = B1.VOCEDICOSTO"
            strSQL &= " AND B2.FORNITORE = B1.FORNITORE)"

            Dim cmdMyCommand As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmdMyCommand = New Odbc.OdbcCommand(strSQL, DBData)
            Else
                cmdMyCommand = New Odbc.OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            ' ODBC binds the ? placeholders by position and ignores the names. The first value
            ' fills the outer DITTA test and the second fills the subquery's, so both must be
            ' added in this order.
            cmdMyCommand.Parameters.AddWithValue("@Ditta1", Login.Azienda & "")
            cmdMyCommand.Parameters.AddWithValue("@Ditta2", Login.Azienda & "")

            Dim MyDA As New Odbc.OdbcDataAdapter(cmdMyCommand)
            Dim MyDT As New DataTable

            MyDA.Fill(MyDT)

            Dim CurRigaDB As IEnumerator

            CurRigaDB = MyDT.Rows.GetEnumerator

            Dim Budget As New BudgetSpesa

            ' Each month column, the annual total and their consumed counterparts are summed over
            ' all returned rows. The items are late-bound Object values, so a NULL amount column
            ' raises an exception, which the catch turns into -1.
            Do While CurRigaDB.MoveNext
                ' Tipo keeps the numerically largest period type found among the rows, so a single
                ' row with a wider period switches the whole calculation to that period.
                Budget.Tipo = Math.Max(Budget.Tipo, CurRigaDB.Current.Item("TIPO"))

                Budget.Mese01 += CurRigaDB.Current.Item("MESE01")
                Budget.Mese02 += CurRigaDB.Current.Item("MESE02")
                Budget.Mese03 += CurRigaDB.Current.Item("MESE03")
                Budget.Mese04 += CurRigaDB.Current.Item("MESE04")
                Budget.Mese05 += CurRigaDB.Current.Item("MESE05")
                Budget.Mese06 += CurRigaDB.Current.Item("MESE06")
                Budget.Mese07 += CurRigaDB.Current.Item("MESE07")
                Budget.Mese08 += CurRigaDB.Current.Item("MESE08")
                Budget.Mese09 += CurRigaDB.Current.Item("MESE09")
                Budget.Mese10 += CurRigaDB.Current.Item("MESE10")
                Budget.Mese11 += CurRigaDB.Current.Item("MESE11")
                Budget.Mese12 += CurRigaDB.Current.Item("MESE12")
                Budget.TotaleAnnuo += CurRigaDB.Current.Item("TOTALEANNUO")
                Budget.ConsMese01 += CurRigaDB.Current.Item("CONSMESE01")
                Budget.ConsMese02 += CurRigaDB.Current.Item("CONSMESE02")
                Budget.ConsMese03 += CurRigaDB.Current.Item("CONSMESE03")
                Budget.ConsMese04 += CurRigaDB.Current.Item("CONSMESE04")
                Budget.ConsMese05 += CurRigaDB.Current.Item("CONSMESE05")
                Budget.ConsMese06 += CurRigaDB.Current.Item("CONSMESE06")
                Budget.ConsMese07 += CurRigaDB.Current.Item("CONSMESE07")
                Budget.ConsMese08 += CurRigaDB.Current.Item("CONSMESE08")
                Budget.ConsMese09 += CurRigaDB.Current.Item("CONSMESE09")
                Budget.ConsMese10 += CurRigaDB.Current.Item("CONSMESE10")
                Budget.ConsMese11 += CurRigaDB.Current.Item("CONSMESE11")
                Budget.ConsMese12 += CurRigaDB.Current.Item("CONSMESE12")
                Budget.ConsTotaleAnnuo += CurRigaDB.Current.Item("CONSTOTALEANNUO")
            Loop

            ' -1 remains the result when the period type matches no case below or Mese is outside
            ' 1 to 12. The catch block also returns -1.
            Dim Residuo As Decimal = -1

            ' The greater of the caller's forced period and the rows' own Tipo decides how many
            ' months are combined.
            ForzaGestione = CType(Math.Max(ForzaGestione, Budget.Tipo), TelnoVan.TelnoVan.Periodo)
            Select Case ForzaGestione
                Case TelnoVan.TelnoVan.Periodo.Mensile
                    ' Example: Mese = 3 with Mese03 = 1000 and ConsMese03 = 1200 gives Residuo =
                    ' -200, meaning the month is overspent by 200.
                    Select Case Mese
                        Case 1
                            Residuo = Budget.Mese01 - Budget.ConsMese01
                        Case 2
                            Residuo = Budget.Mese02 - Budget.ConsMese02
                        Case 3
                            Residuo = Budget.Mese03 - Budget.ConsMese03
                        Case 4
                            Residuo = Budget.Mese04 - Budget.ConsMese04
                        Case 5
                            Residuo = Budget.Mese05 - Budget.ConsMese05
                        Case 6
                            Residuo = Budget.Mese06 - Budget.ConsMese06
                        Case 7
                            Residuo = Budget.Mese07 - Budget.ConsMese07
                        Case 8
                            Residuo = Budget.Mese08 - Budget.ConsMese08
                        Case 9
                            Residuo = Budget.Mese09 - Budget.ConsMese09
                        Case 10
                            Residuo = Budget.Mese10 - Budget.ConsMese10
                        Case 11
                            Residuo = Budget.Mese11 - Budget.ConsMese11
                        Case 12
                            Residuo = Budget.Mese12 - Budget.ConsMese12
                    End Select
                Case TelnoVan.TelnoVan.Periodo.Trimestrale
                    ' The quarter returned for Mese selects which three months are summed on both
                    ' the budget side and the consumption side.
                    Select Case Utility.GetTrimester(Mese)
                        Case TelnoVan.TelnoVan.Trimestre.Primo
                            Residuo = (Budget.Mese01 + Budget.Mese02 + Budget.Mese03) - (Budget.ConsMese01 + Budget.ConsMese02 + Budget.ConsMese03)
                        Case TelnoVan.TelnoVan.Trimestre.Secondo
                            Residuo = (Budget.Mese04 + Budget.Mese05 + Budget.Mese06) - (Budget.ConsMese04 + Budget.ConsMese05 + Budget.ConsMese06)
                        Case TelnoVan.TelnoVan.Trimestre.Terzo
                            Residuo = (Budget.Mese07 + Budget.Mese08 + Budget.Mese09) - (Budget.ConsMese07 + Budget.ConsMese08 + Budget.ConsMese09)
                        Case TelnoVan.TelnoVan.Trimestre.Quarto
                            Residuo = (Budget.Mese10 + Budget.Mese11 + Budget.Mese12) - (Budget.ConsMese10 + Budget.ConsMese11 + Budget.ConsMese12)
                    End Select
                Case TelnoVan.TelnoVan.Periodo.Semestrale
                    ' Same pattern with six-month blocks: months 1 to 6 or months 7 to 12, chosen
                    ' by the semester Utility.GetSemester returns for Mese.
                    Select Case Utility.GetSemester(Mese)
                        Case TelnoVan.TelnoVan.Semestre.Primo
                            Residuo = (Budget.Mese01 + Budget.Mese02 + Budget.Mese03 + Budget.Mese04 + Budget.Mese05 + Budget.Mese06) - (Budget.ConsMese01 + Budget.ConsMese02 + Budget.ConsMese03 + Budget.ConsMese04 + Budget.ConsMese05 + Budget.ConsMese06)
                        Case TelnoVan.TelnoVan.Semestre.Secondo
                            Residuo = (Budget.Mese07 + Budget.Mese08 + Budget.Mese09 + Budget.Mese10 + Budget.Mese11 + Budget.Mese12) - (Budget.ConsMese07 + Budget.ConsMese08 + Budget.ConsMese09 + Budget.ConsMese10 + Budget.ConsMese11 + Budget.ConsMese12)
                    End Select
                Case TelnoVan.TelnoVan.Periodo.Annuale
                    ' The annual case uses the stored TOTALEANNUO and CONSTOTALEANNUO columns, not
                    ' a sum of the twelve month columns.
                    Residuo = Budget.TotaleAnnuo - Budget.ConsTotaleAnnuo
            End Select

            Return Residuo
        Catch ex As Exception
            ' Any failure, including a query or conversion error, is logged and reported as -1.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection from Login.DBAziendaString and runs the check outside any
    ''' transaction.
    ''' </summary>
    Public Function ControllaSforoBudgetAdOggi(ByVal ChiaveBudget As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As Decimal
            ' The stResult from the transactional overload is converted to Integer and back to the
            ' enum, so its value is passed through unchanged.
            Result = CType(ControllaSforoBudgetAdOggi(DBData, Nothing, ChiaveBudget), Integer)
            DBData.Close()
            Return CType(Convert.ToInt32(Result), TelnoVan.TelnoVan.stResult)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            ' Closes the connection when an exception skipped the Close call in the Try block.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction. The caller keeps ownership of the
    ''' connection and must close it.
    ''' </summary>
    Public Function ControllaSforoBudgetAdOggi(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveBudget As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Return ControllaSforoBudgetAdOggi(DBData, Nothing, ChiaveBudget)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

    Public Function ControllaSforoBudgetAdOggi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveBudget As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Dim ObjBudget As FunzioniAnagraficheCoge.BudgetSpesa
            ' Loads the budget row by key, inside DBDataTran when one is given, so uncommitted
            ' changes in that transaction are visible.
            ObjBudget = RecuperaBudgetSpesa(DBData, DBDataTran, ChiaveBudget)
            ' A returned Chiave of zero or less means the key was not found. The thrown exception
            ' is logged and becomes Errore.
            If ObjBudget.Chiave <= 0 Then Throw New Exception("er_RecuperaBudgetSpesa_" & ChiaveBudget)

            Return ControllaSforoBudgetAdOggi(ObjBudget)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Checks an already loaded budget against the current system month. It uses only the budget's
    ''' own Tipo, with no forced period, and returns Warning when the remainder is negative.
    ''' </summary>
    Public Function ControllaSforoBudgetAdOggi(ByVal ObjBudg As BudgetSpesa) As TelnoVan.TelnoVan.stResult
        Try
            Dim Sforo As Boolean = False

            Select Case ObjBudg.Tipo
                Case TelnoVan.TelnoVan.Periodo.Mensile
                    ' DateTime.Now.Month is always 1 to 12, so in the monthly case exactly one
                    ' branch runs.
                    Select Case DateTime.Now.Month
                        Case 1
                            Sforo = (ObjBudg.Mese01 - ObjBudg.ConsMese01) < 0
                        Case 2
                            Sforo = (ObjBudg.Mese02 - ObjBudg.ConsMese02) < 0
                        Case 3
                            Sforo = (ObjBudg.Mese03 - ObjBudg.ConsMese03) < 0
                        Case 4
                            Sforo = (ObjBudg.Mese04 - ObjBudg.ConsMese04) < 0
                        Case 5
                            Sforo = (ObjBudg.Mese05 - ObjBudg.ConsMese05) < 0
                        Case 6
                            Sforo = (ObjBudg.Mese06 - ObjBudg.ConsMese06) < 0
                        Case 7
                            Sforo = (ObjBudg.Mese07 - ObjBudg.ConsMese07) < 0
                        Case 8
                            Sforo = (ObjBudg.Mese08 - ObjBudg.ConsMese08) < 0
                        Case 9
                            Sforo = (ObjBudg.Mese09 - ObjBudg.ConsMese09) < 0
                        Case 10
                            Sforo = (ObjBudg.Mese10 - ObjBudg.ConsMese10) < 0
                        Case 11
                            Sforo = (ObjBudg.Mese11 - ObjBudg.ConsMese11) < 0
                        Case 12
                            Sforo = (ObjBudg.Mese12 - ObjBudg.ConsMese12) < 0
                    End Select
                Case TelnoVan.TelnoVan.Periodo.Trimestrale
                    ' Example: in May the quarter is the second. With Mese04 to Mese06 summing to
                    ' 3000 and consumption summing to 3100, the difference is -100 and the result
                    ' is Warning.
                    Select Case Utility.GetTrimester(DateTime.Now.Month)
                        Case TelnoVan.TelnoVan.Trimestre.Primo
                            Sforo = ((ObjBudg.Mese01 + ObjBudg.Mese02 + ObjBudg.Mese03) - (ObjBudg.ConsMese01 + ObjBudg.ConsMese02 + ObjBudg.ConsMese03)) < 0
                        Case TelnoVan.TelnoVan.Trimestre.Secondo
                            Sforo = ((ObjBudg.Mese04 + ObjBudg.Mese05 + ObjBudg.Mese06) - (ObjBudg.ConsMese04 + ObjBudg.ConsMese05 + ObjBudg.ConsMese06)) < 0
                        Case TelnoVan.TelnoVan.Trimestre.Terzo
                            Sforo = ((ObjBudg.Mese07 + ObjBudg.Mese08 + ObjBudg.Mese09) - (ObjBudg.ConsMese07 + ObjBudg.ConsMese08 + ObjBudg.ConsMese09)) < 0
                        Case TelnoVan.TelnoVan.Trimestre.Quarto
                            Sforo = ((ObjBudg.Mese10 + ObjBudg.Mese11 + ObjBudg.Mese12) - (ObjBudg.ConsMese10 + ObjBudg.ConsMese11 + ObjBudg.ConsMese12)) < 0
                    End Select
                Case TelnoVan.TelnoVan.Periodo.Semestrale
                    Select Case Utility.GetSemester(DateTime.Now.Month)
                        Case TelnoVan.TelnoVan.Semestre.Primo
                            Sforo = ((ObjBudg.Mese01 + ObjBudg.Mese02 + ObjBudg.Mese03 + ObjBudg.Mese04 + ObjBudg.Mese05 + ObjBudg.Mese06) - (ObjBudg.ConsMese01 + ObjBudg.ConsMese02 + ObjBudg.ConsMese03 + ObjBudg.ConsMese04 + ObjBudg.ConsMese05 + ObjBudg.ConsMese06)) < 0
                        Case TelnoVan.TelnoVan.Semestre.Secondo
                            Sforo = ((ObjBudg.Mese07 + ObjBudg.Mese08 + ObjBudg.Mese09 + ObjBudg.Mese10 + ObjBudg.Mese11 + ObjBudg.Mese12) - (ObjBudg.ConsMese07 + ObjBudg.ConsMese08 + ObjBudg.ConsMese09 + ObjBudg.ConsMese10 + ObjBudg.ConsMese11 + ObjBudg.ConsMese12)) < 0
                    End Select
                Case TelnoVan.TelnoVan.Periodo.Annuale
                    Sforo = (ObjBudg.TotaleAnnuo - ObjBudg.ConsTotaleAnnuo) < 0
            End Select

            ' Only a strictly negative remainder counts as overspending: a remainder of exactly
            ' zero, or a Tipo that matches no case, gives Ok.
            If Sforo Then
                Return TelnoVan.TelnoVan.stResult.Warning
            Else
                Return TelnoVan.TelnoVan.stResult.Ok
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Runs the update in its own connection and transaction, committing only when the inner
    ''' overload succeeds.
    ''' </summary>
    Public Function AggiornaDataUltimaSegnalazioneBudget(ByVal Chiave As Integer, ByVal DataSegnalazione As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' The inner overload has already logged its own failure. This throw sends control to
            ' the catch below so the transaction is rolled back and False is returned.
            If Not AggiornaDataUltimaSegnalazioneBudget(DBData, DBDataTran, Chiave, DataSegnalazione) Then _
                Throw New Exception("er_AggiornaDataUltimaSegnalazioneBudget_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if opening the connection failed, so the rollback is
            ' skipped in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes DataSegnalazione into DATAULTIMASEGNALAZIONE of the dt_budget_spese row identified by
    ''' Chiave, within the caller's connection and transaction. Committing or rolling back is left
    ''' to the caller.
    ''' </summary>
    Public Function AggiornaDataUltimaSegnalazioneBudget(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal DataSegnalazione As Integer) As Boolean
        Try
            Dim ListaParametri As New System.Collections.Specialized.StringCollection

            ' The row selector is passed to Utility.SetFlag as a COLUMN=value string.
            ListaParametri.Add("CHIAVE=" & Chiave)
            ' Any return value from SetFlag other than 1 is treated as failure, logged, and
            ' reported as False.
            If Utility.SetFlag(DBData, DBDataTran, "dt_budget_spese", DataSegnalazione, "DATAULTIMASEGNALAZIONE", ListaParametri) <> 1 Then Throw New Exception("er_AggiornaDataUltimaSegnalazioneBudget_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
