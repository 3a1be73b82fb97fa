' Builds exclusion lists for consolidating spending budgets: codes that other active budget rows
' of the same year and company already use, so that a consolidated budget can leave them out. The
' connection-opening overloads open a connection from Login.DBAziendaString and hand it to the
' transaction-aware overloads, and the connection-only overloads pass a Nothing transaction. The
' key-based path loads the budget through RecuperaBudgetSpesa, and the object-based path reads its
' fields; both end in the Anno/Conto/CCosto/VCosto/Fornitore overload, which runs the queries.
' CalcolaListeEsclusioneXCashflow instead builds an OR-joined SQL filter over column names the
' caller supplies. The public methods log exceptions through Utility.LogRecord and return False
' instead of throwing.
Imports System.Data.Odbc
Imports PWKernel.FunzioniPW
Imports TelnoVan.TelnoVan.StringaHTML
Imports TelnoVan.TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports System.IO
Imports System.Linq


Partial Public Class FunzioniAnagraficheCoge
#Region "Sezione Budget Consolidati"


#Region "Calcola Liste Esclusione"
    ''' <summary>
    ''' Opens and owns its own connection with no transaction. The four lists are ByRef and are
    ''' appended to, so pass initialised strings, either empty or an existing comma list. A list
    ''' whose section is skipped stays as passed, and a Nothing list that reaches the trailing-comma
    ''' step raises an exception that ends in False.
    ''' </summary>
    Public Function CalcolaListeEsclusioneConsolidati(ByVal ChiaveBudget As Integer, ByRef ListaContiEsclusi As String, ByRef ListaCCostoEsclusi As String, ByRef ListaVCostoEsclusi As String, ByRef ListaFornitorisEsclusi As String) As Boolean
        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            ' Turns a False from the inner call into an exception carrying the budget key, so this
            ' level also logs it. The inner call has already logged its own cause.
            If CalcolaListeEsclusioneConsolidati(DB, DBTran, ChiaveBudget, ListaContiEsclusi, ListaCCostoEsclusi, ListaVCostoEsclusi, ListaFornitorisEsclusi) = False Then Throw New Exception("er_CalcolaListeEsclusioneConsolidati_" & ChiaveBudget)
            DB.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception was thrown after Open succeeded but before
            ' the explicit Close.
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same as the key-based wrapper, but it takes an already loaded budget, so no lookup query
    ''' runs.
    ''' </summary>
    Public Function CalcolaListeEsclusioneConsolidati(ByVal ObjBudg As BudgetSpesa, ByRef ListaContiEsclusi As String, ByRef ListaCCostoEsclusi As String, ByRef ListaVCostoEsclusi As String, ByRef ListaFornitorisEsclusi As String) As Boolean
        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            If CalcolaListeEsclusioneConsolidati(DB, DBTran, ObjBudg, ListaContiEsclusi, ListaCCostoEsclusi, ListaVCostoEsclusi, ListaFornitorisEsclusi) = False Then Throw New Exception("er_CalcolaListeEsclusioneConsolidati_" & ObjBudg.Chiave)
            DB.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Wrapper for callers that have only the raw dimension values rather than a budget record.
    ''' </summary>
    Public Function CalcolaListeEsclusioneConsolidati(ByVal Anno As Integer, ByVal Conto As String, ByVal CCosto As String, ByVal VCosto As String, ByVal Fornitore As String, ByRef ListaContiEsclusi As String, ByRef ListaCCostoEsclusi As String, ByRef ListaVCostoEsclusi As String, ByRef ListaFornitorisEsclusi As String) As Boolean
        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            If CalcolaListeEsclusioneConsolidati(DB, DBTran, Anno, Conto, CCosto, VCosto, Fornitore, ListaContiEsclusi, ListaCCostoEsclusi, ListaVCostoEsclusi, ListaFornitorisEsclusi) = False Then Throw New Exception("er_CalcolaListeEsclusioneConsolidati")
            DB.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection and leaves it open. The caller owns its lifetime, and the
    ''' commands run without a transaction.
    ''' </summary>
    Public Function CalcolaListeEsclusioneConsolidati(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveBudget As Integer, ByRef ListaContiEsclusi As String, ByRef ListaCCostoEsclusi As String, ByRef ListaVCostoEsclusi As String, ByRef ListaFornitorisEsclusi As String) As Boolean
        Try
            Return CalcolaListeEsclusioneConsolidati(DBData, Nothing, ChiaveBudget, ListaContiEsclusi, ListaCCostoEsclusi, ListaVCostoEsclusi, ListaFornitorisEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function CalcolaListeEsclusioneConsolidati(ByRef DBData As Odbc.OdbcConnection, ByVal ObjBudg As BudgetSpesa, ByRef ListaContiEsclusi As String, ByRef ListaCCostoEsclusi As String, ByRef ListaVCostoEsclusi As String, ByRef ListaFornitorisEsclusi As String) As Boolean
        Try
            Return CalcolaListeEsclusioneConsolidati(DBData, Nothing, ObjBudg, ListaContiEsclusi, ListaCCostoEsclusi, ListaVCostoEsclusi, ListaFornitorisEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function CalcolaListeEsclusioneConsolidati(ByRef DBData As Odbc.OdbcConnection, ByVal Anno As Integer, ByVal Conto As String, ByVal CCosto As String, ByVal VCosto As String, ByVal Fornitore As String, ByRef ListaContiEsclusi As String, ByRef ListaCCostoEsclusi As String, ByRef ListaVCostoEsclusi As String, ByRef ListaFornitorisEsclusi As String) As Boolean
        Try
            Return CalcolaListeEsclusioneConsolidati(DBData, Nothing, Anno, Conto, CCosto, VCosto, Fornitore, ListaContiEsclusi, ListaCCostoEsclusi, ListaVCostoEsclusi, ListaFornitorisEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The only path that reads the budget from the database. It runs inside the caller's
    ''' transaction, if one is given, so rows not yet committed in that transaction are visible.
    ''' </summary>
    Public Function CalcolaListeEsclusioneConsolidati(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveBudget As Integer, ByRef ListaContiEsclusi As String, ByRef ListaCCostoEsclusi As String, ByRef ListaVCostoEsclusi As String, ByRef ListaFornitorisEsclusi As String) As Boolean
        Try
            'Recupera Budget
            Dim BudgetToEsample As BudgetSpesa = RecuperaBudgetSpesa(DBData, DBDataTran, ChiaveBudget)
            ' A key of zero or less on the returned object is treated as "budget not found", and
            ' the method ends in False.
            If BudgetToEsample.Chiave <= 0 Then Throw New Exception("er_RecuperaBudgetSpesa_" & ChiaveBudget)
            'Calcola Lista Esclusione
            Return CalcolaListeEsclusioneConsolidati(DBData, DBDataTran, BudgetToEsample.Anno, BudgetToEsample.Conto, BudgetToEsample.CentroDiCosto, BudgetToEsample.VoceDiCosto, BudgetToEsample.Fornitore, ListaContiEsclusi, ListaCCostoEsclusi, ListaVCostoEsclusi, ListaFornitorisEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passing Nothing for ObjBudg raises an exception on the field access, which is logged and
    ''' returns False.
    ''' </summary>
    Public Function CalcolaListeEsclusioneConsolidati(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ObjBudg As BudgetSpesa, ByRef ListaContiEsclusi As String, ByRef ListaCCostoEsclusi As String, ByRef ListaVCostoEsclusi As String, ByRef ListaFornitorisEsclusi As String) As Boolean
        Try
            'Calcola Lista Esclusione
            Return CalcolaListeEsclusioneConsolidati(DBData, DBDataTran, ObjBudg.Anno, ObjBudg.Conto, ObjBudg.CentroDiCosto, ObjBudg.VoceDiCosto, ObjBudg.Fornitore, ListaContiEsclusi, ListaCCostoEsclusi, ListaVCostoEsclusi, ListaFornitorisEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each of the four dimensions the budget leaves blank, collects the distinct values that
    ''' active budgets of the same year use in that dimension while matching the dimensions the
    ''' budget does fill. Example: with only Conto 'A1' filled and stored rows (A1, CC1, -, -) and
    ''' (A1, CC2, V1, -), the results are ListaCCostoEsclusi "CC1,CC2", ListaVCostoEsclusi "V1", and
    ''' an unchanged supplier list. The budget's own row returns a blank in the queried column,
    ''' which the non-blank test skips.
    ''' </summary>
    Public Function CalcolaListeEsclusioneConsolidati(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Anno As Integer, ByVal Conto As String, ByVal CCosto As String, ByVal VCosto As String, ByVal Fornitore As String, ByRef ListaContiEsclusi As String, ByRef ListaCCostoEsclusi As String, ByRef ListaVCostoEsclusi As String, ByRef ListaFornitorisEsclusi As String) As Boolean
        Try
            'Recupera Lista codici da escludere
            Dim QryBudget As String = "SELECT DISTINCT(%CAMPO%) FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND ANNO = " & Anno
            ' Fragments are prebuilt but appended only when that dimension is filled. The <> ''
            ' test excludes rows whose matching column is blank.
            Dim WhereConto As String = " AND CONTO <> '' AND CONTO = '" & Utility.ValidateString((Conto & "").Trim, MatchType.NormalText) & "'"
            Dim WhereCCosto As String = " AND CENTRODICOSTO <> '' AND CENTRODICOSTO = '" & Utility.ValidateString((CCosto & "").Trim, MatchType.NormalText) & "'"
            Dim WhereVCosto As String = " AND VOCEDICOSTO <> '' AND VOCEDICOSTO = '" & Utility.ValidateString((VCosto & "").Trim, MatchType.NormalText) & "'"
            Dim WhereFornitore As String = " AND FORNITORE <> '' AND FORNITORE = '" & Utility.ValidateString((Fornitore & "").Trim, MatchType.NormalText) & "'"
            Dim QryToExec As String = ""
            Dim Campo As String = ""
            Dim Cmd As OdbcCommand = Nothing
            Dim RDR As OdbcDataReader = Nothing
            '1 Recupera Lista Budget da ESCLUDERE per CONTO
            If (Conto & "").Trim = "" Then
                Campo = "CONTO"
                QryToExec = QryBudget.Replace("%CAMPO%", Campo)
                If (CCosto & "").Trim <> "" Then QryToExec = QryToExec & WhereCCosto
                If (VCosto & "").Trim <> "" Then QryToExec = QryToExec & WhereVCosto
                If (Fornitore & "").Trim <> "" Then QryToExec = QryToExec & WhereFornitore
                ' When the caller supplies a transaction, the command must be enlisted in it.
                ' ADO.NET rejects commands on a connection with a pending transaction otherwise.
                If DBDataTran Is Nothing Then
                    Cmd = New Odbc.OdbcCommand(QryToExec, DBData)
                Else
                    Cmd = New Odbc.OdbcCommand(QryToExec, DBData, DBDataTran)
                End If
                RDR = Cmd.ExecuteReader
                Do While RDR.Read
                    ' Skips blank or null values and adds each code only once. Wrapping both the
                    ' list and the value in commas makes the test match whole tokens: for the list
                    ' "A1,B2,", ",A1,B2,,," contains ",B2," but a value "B" is not falsely
                    ' matched. Each code is stored trimmed, followed by a comma.
                    If (RDR.Item(Campo) & "").Trim <> "" AndAlso ("," & ListaContiEsclusi & ",").Contains("," & (RDR.Item(Campo) & "").Trim & ",") = False Then ListaContiEsclusi = ListaContiEsclusi & (RDR.Item(Campo) & "").Trim & ","
                Loop
                ' Each reader is closed before the next section creates a command on the same
                ' connection.
                RDR.Close()
            End If
            '2 Recupera Lista Budget da ESCLUDERE per CCOSTO
            If (CCosto & "").Trim = "" Then
                Campo = "CENTRODICOSTO"
                QryToExec = QryBudget.Replace("%CAMPO%", Campo)
                If (Conto & "").Trim <> "" Then QryToExec = QryToExec & WhereConto
                If (VCosto & "").Trim <> "" Then QryToExec = QryToExec & WhereVCosto
                If (Fornitore & "").Trim <> "" Then QryToExec = QryToExec & WhereFornitore
                If DBDataTran Is Nothing Then
                    Cmd = New Odbc.OdbcCommand(QryToExec, DBData)
                Else
                    Cmd = New Odbc.OdbcCommand(QryToExec, DBData, DBDataTran)
                End If
                RDR = Cmd.ExecuteReader
                Do While RDR.Read
                    If (RDR.Item(Campo) & "").Trim <> "" AndAlso ("," & ListaCCostoEsclusi & ",").Contains("," & (RDR.Item(Campo) & "").Trim & ",") = False Then ListaCCostoEsclusi = ListaCCostoEsclusi & (RDR.Item(Campo) & "").Trim & ","
                Loop
                RDR.Close()
            End If
            '3 Recupera Lista Budget da ESCLUDERE per VOCEDICOSTO
            If (VCosto & "").Trim = "" Then
                Campo = "VOCEDICOSTO"
                QryToExec = QryBudget.Replace("%CAMPO%", Campo)
                If (Conto & "").Trim <> "" Then QryToExec = QryToExec & WhereConto
                If (CCosto & "").Trim <> "" Then QryToExec = QryToExec & WhereCCosto
                If (Fornitore & "").Trim <> "" Then QryToExec = QryToExec & WhereFornitore
                If DBDataTran Is Nothing Then
                    Cmd = New Odbc.OdbcCommand(QryToExec, DBData)
                Else
                    Cmd = New Odbc.OdbcCommand(QryToExec, DBData, DBDataTran)
                End If
                RDR = Cmd.ExecuteReader
                Do While RDR.Read
                    If (RDR.Item(Campo) & "").Trim <> "" AndAlso ("," & ListaVCostoEsclusi & ",").Contains("," & (RDR.Item(Campo) & "").Trim & ",") = False Then ListaVCostoEsclusi = ListaVCostoEsclusi & (RDR.Item(Campo) & "").Trim & ","
                Loop
                RDR.Close()
            End If
            '4 Recupera Lista Budget da ESCLUDERE per FORNITORE
            If (Fornitore & "").Trim = "" Then
                Campo = "FORNITORE"
                QryToExec = QryBudget.Replace("%CAMPO%", Campo)
                If (Conto & "").Trim <> "" Then QryToExec = QryToExec & WhereConto
                If (CCosto & "").Trim <> "" Then QryToExec = QryToExec & WhereCCosto
                If (VCosto & "").Trim <> "" Then QryToExec = QryToExec & WhereVCosto
                If DBDataTran Is Nothing Then
                    Cmd = New Odbc.OdbcCommand(QryToExec, DBData)
                Else
                    Cmd = New Odbc.OdbcCommand(QryToExec, DBData, DBDataTran)
                End If
                RDR = Cmd.ExecuteReader
                Do While RDR.Read
                    If (RDR.Item(Campo) & "").Trim <> "" AndAlso ("," & ListaFornitorisEsclusi & ",").Contains("," & (RDR.Item(Campo) & "").Trim & ",") = False Then ListaFornitorisEsclusi = ListaFornitorisEsclusi & (RDR.Item(Campo) & "").Trim & ","
                Loop
                RDR.Close()
            End If
            'Correzione
            If ListaContiEsclusi.EndsWith(",") Then ListaContiEsclusi = ListaContiEsclusi.TrimEnd(CType(",", Char))
            If ListaCCostoEsclusi.EndsWith(",") Then ListaCCostoEsclusi = ListaCCostoEsclusi.TrimEnd(CType(",", Char))
            If ListaVCostoEsclusi.EndsWith(",") Then ListaVCostoEsclusi = ListaVCostoEsclusi.TrimEnd(CType(",", Char))
            If ListaFornitorisEsclusi.EndsWith(",") Then ListaFornitorisEsclusi = ListaFornitorisEsclusi.TrimEnd(CType(",", Char))
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a SQL condition in which each matching budget row becomes a parenthesised AND group,
    ''' with the groups joined by OR. The CampoX arguments are the column names to write into that
    ''' condition; a blank CampoX drops that dimension from both the SELECT and the output. A
    ''' positive ChiaveBudget leaves that budget's own row out. ListaEsclusioni is overwritten, not
    ''' appended.
    ''' </summary>
    Public Function CalcolaListeEsclusioneXCashflow(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveBudget As Integer, ByVal Anno As Integer, ByVal Conto As String, ByVal CCosto As String, ByVal VCosto As String, ByVal Fornitore As String,
                                                ByVal CampoConto As String, ByVal CampoCCosto As String, ByVal CampoVCosto As String, ByVal CampoFornitore As String,
                                                ByRef ListaEsclusioni As String) As Boolean
        Try

            ' Holds one AND group per returned row, in reader order.
            Dim ListaCodiciArray As New ArrayList
            'Recupera Lista codici da escludere
            Dim QryBudget As String = "SELECT DISTINCT "
            If (CampoConto & "").Trim <> "" Then QryBudget = QryBudget & " CONTO,"
            If (CampoCCosto & "").Trim <> "" Then QryBudget = QryBudget & " CENTRODICOSTO,"
            If (CampoVCosto & "").Trim <> "" Then QryBudget = QryBudget & " VOCEDICOSTO,"
            If (CampoFornitore & "").Trim <> "" Then QryBudget = QryBudget & " FORNITORE,"
            ' Removes the comma after the last selected column, giving for example "SELECT
            ' DISTINCT  CONTO, CENTRODICOSTO".
            If QryBudget.EndsWith(",") Then QryBudget = QryBudget.TrimEnd(CType(",", Char))
            QryBudget = QryBudget & " FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND ANNO = " & Anno
            If ChiaveBudget > 0 Then QryBudget = QryBudget & " AND CHIAVE <> " & ChiaveBudget
            ' Each filled dimension narrows the rows to that exact value. Unlike the consolidated
            ' method, there is no separate non-blank column test here.
            If (Conto & "").Trim <> "" Then QryBudget = QryBudget & " AND CONTO = '" & Utility.ValidateString((Conto & "").Trim, MatchType.NormalText) & "'"
            If (CCosto & "").Trim <> "" Then QryBudget = QryBudget & " AND CENTRODICOSTO = '" & Utility.ValidateString((CCosto & "").Trim, MatchType.NormalText) & "'"
            If (VCosto & "").Trim <> "" Then QryBudget = QryBudget & " AND VOCEDICOSTO = '" & Utility.ValidateString((VCosto & "").Trim, MatchType.NormalText) & "'"
            If (Fornitore & "").Trim <> "" Then QryBudget = QryBudget & " AND FORNITORE = '" & Utility.ValidateString((Fornitore & "").Trim, MatchType.NormalText) & "'"

            ' A Nothing enumerator is treated as a query failure, and the exception text includes
            ' the query.
            Dim RDR As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, QryBudget, Nothing)
            If RDR Is Nothing Then Throw New Exception("er_GetIEnumerator_" & QryBudget)
            Dim StringaEsclusioniOR As String = ""
            Do While RDR.MoveNext = True
                ' Reset for each row, so a group only ever holds the values of a single row.
                StringaEsclusioniOR = ""
                ' A blank column value adds no term, so that row's group constrains fewer columns.
                ' Example: with CampoConto "C" and CampoCCosto "CC", a row (A1, X) gives "( C =
                ' 'A1' AND  CC = 'X')" and a row (A2, blank) gives "( C = 'A2')".
                If (CampoConto & "").Trim <> "" AndAlso ((RDR.Current.Item("CONTO") & "").Trim <> "") Then
                    StringaEsclusioniOR = StringaEsclusioniOR & (If((StringaEsclusioniOR.Trim = ""), "", " AND ") & " " & (CampoConto & "").Trim & " = '" & ValoreLetteraleEsclusione(RDR.Current.Item("CONTO")) & "'")
                End If
                If (CampoCCosto & "").Trim <> "" AndAlso ((RDR.Current.Item("CENTRODICOSTO") & "").Trim <> "") Then
                    StringaEsclusioniOR = StringaEsclusioniOR & (If((StringaEsclusioniOR.Trim = ""), "", " AND ") & " " & (CampoCCosto & "").Trim & " = '" & ValoreLetteraleEsclusione(RDR.Current.Item("CENTRODICOSTO")) & "'")
                End If
                If (CampoVCosto & "").Trim <> "" AndAlso ((RDR.Current.Item("VOCEDICOSTO") & "").Trim <> "") Then
                    StringaEsclusioniOR = StringaEsclusioniOR & (If((StringaEsclusioniOR.Trim = ""), "", " AND ") & " " & (CampoVCosto & "").Trim & " = '" & ValoreLetteraleEsclusione(RDR.Current.Item("VOCEDICOSTO")) & "'")
                End If
                If (CampoFornitore & "").Trim <> "" AndAlso ((RDR.Current.Item("FORNITORE") & "").Trim <> "") Then
                    StringaEsclusioniOR = StringaEsclusioniOR & (If((StringaEsclusioniOR.Trim = ""), "", " AND ") & " " & (CampoFornitore & "").Trim & " = '" & ValoreLetteraleEsclusione(RDR.Current.Item("FORNITORE")) & "'")
                End If
                ' Rows whose relevant columns are all blank produce no group at all.
                If (StringaEsclusioniOR & "").Trim <> "" Then
                    StringaEsclusioniOR = "(" & StringaEsclusioniOR & ")"
                    ListaCodiciArray.Add(StringaEsclusioniOR)
                End If
            Loop
            ' Example output: "( C = 'A1' AND  CC = 'X') OR ( C = 'A2')". When no groups were
            ' built, the result is an empty string.
            ListaEsclusioni = String.Join(" OR ", ListaCodiciArray.ToArray)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal. Nothing and
    ''' DBNull become an empty string through the concatenation.
    ''' </summary>
    Private Function ValoreLetteraleEsclusione(ByVal Valore As Object) As String
        Return (Valore & "").Replace("'", "''")
    End Function

#End Region


#End Region

End Class
