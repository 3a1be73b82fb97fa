' Manages revisions and year-to-year copies of rows in dt_budget_spese, and checks whether a cost
' centre and cost item have budget rows at their latest revision. The overloads without a
' connection open one from Login.DBAziendaString, and the write operations also open a
' transaction. They delegate to the overload that takes a connection and a transaction, so several
' steps can share one unit of work. Every query keeps rows whose DITTA is null, empty or equal to
' Login.Azienda. Errors are logged through Utility.LogRecord and turned into sentinel results (-1,
' stResult.err, Decimal.MinValue) instead of being rethrown.
Imports System.Data.Odbc

Partial Public Class FunzioniAnagraficheCoge

    ' *******************************************************************************
    ' Calcola nuova revisione
    ' Ritorna il nuovo numero di revisione oppure -1 in caso di errore
    ' *******************************************************************************
    Public Function CalcolaNuovaRevisione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Conto As String, ByVal CCosto As String, ByVal VCosto As String, ByVal Fornitore As String) As Integer
        ' Finds the next revision for one full key (year, account, cost centre, cost item,
        ' supplier) as MAX(REVISIONE)+1. COALESCE makes the result 0 when the key has no rows, so
        ' existing revisions 0, 1 and 2 give 3 and an unused key gives 0.
        Try
            ' Controllo se esiste già una revisione per chiave
            Dim SQLString As String = "SELECT COALESCE(MAX(REVISIONE) + 1, 0) FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            ' The year is an Integer and is concatenated directly. Each text key has Nothing
            ' turned into "" by the & "", is trimmed and is passed through Utility.ValidateString
            ' before being quoted, so stored values must match the trimmed form exactly.
            SQLString = SQLString & " AND ANNO = " & Anno
            SQLString = SQLString & " AND CONTO = '" & Utility.ValidateString((Conto & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            SQLString = SQLString & " AND CENTRODICOSTO = '" & Utility.ValidateString((CCosto & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            SQLString = SQLString & " AND VOCEDICOSTO = '" & Utility.ValidateString((VCosto & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            SQLString = SQLString & " AND FORNITORE = '" & Utility.ValidateString((Fornitore & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            Dim DbCommand As OdbcCommand = Nothing
            ' DBDataTran may be Nothing for standalone reads. When the connection has a pending
            ' local transaction, ADO.NET requires the command to be enlisted in it, so callers
            ' inside a transaction must pass it here.
            If DBDataTran Is Nothing Then
                DbCommand = New OdbcCommand(SQLString, DBData)
            Else
                DbCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' ODBC binds parameters by position to each ?, so the "@DITTA" name is ignored and
            ' only the order of AddWithValue calls matters. The & "" sends an empty string when
            ' Azienda is Nothing.
            DbCommand.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            ' Concatenating with "" turns a Nothing or DBNull scalar into "", and in that case
            ' NuovaRev stays 0.
            Dim ResNum As String = DbCommand.ExecuteScalar() & ""
            Dim NuovaRev As Integer = 0
            ' If the text cannot be parsed, Integer.Parse throws and the Catch below returns -1.
            If ResNum <> "" Then NuovaRev = Integer.Parse(ResNum)

            CalcolaNuovaRevisione = NuovaRev
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' -1 is the only failure signal. 0 is a valid first revision, so callers must test for
            ' -1 and not for 0.
            CalcolaNuovaRevisione = -1
        End Try
    End Function


    ' *******************************************************************************
    ' Calcola nuova revisione dell'anno
    ' Ritorna il nuovo numero di revisione oppure -1 in caso di errore
    ' *******************************************************************************
    Public Function CalcolaNuovaRevisioneAnno(ByVal Anno As Integer) As Integer
        ' Standalone overload that owns its connection and delegates with no transaction.
        Dim DBData As New OdbcConnection

        Try
            ' Connessione al DB
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            ' The inner overload catches its own errors and returns -1. This Catch therefore
            ' mainly covers a failure to open the connection.
            CalcolaNuovaRevisioneAnno = CalcolaNuovaRevisioneAnno(DBData, Nothing, Anno)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            CalcolaNuovaRevisioneAnno = -1
        Finally
            ' Closes the connection when an exception happened after Open, where the Close call in
            ' the Try was skipped.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ' *******************************************************************************
    ' Calcola nuova revisione
    ' Ritorna il nuovo numero di revisione oppure -1 in caso di errore
    ' *******************************************************************************
    Public Function CalcolaNuovaRevisioneAnno(ByRef DBData As OdbcConnection, ByVal Anno As Integer) As Integer
        ' Overload for callers that already hold an open connection but no transaction.
        Try
            CalcolaNuovaRevisioneAnno = CalcolaNuovaRevisioneAnno(DBData, Nothing, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            CalcolaNuovaRevisioneAnno = -1
        End Try
    End Function

    ' *******************************************************************************
    ' Calcola nuova revisione
    ' Ritorna il nuovo numero di revisione oppure -1 in caso di errore
    ' *******************************************************************************
    Public Function CalcolaNuovaRevisioneAnno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer) As Integer
        ' Like CalcolaNuovaRevisione, but the maximum runs over the whole year for the company,
        ' whatever the key. Key A at revision 0 and key B at revision 2 give 3, and an empty year
        ' gives 0.
        Try
            ' Controllo se esiste già una revisione per chiave
            Dim SQLString As String = "SELECT COALESCE(MAX(REVISIONE) + 1, 0) FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            SQLString = SQLString & " AND ANNO = " & Anno
            Dim DbCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCommand = New OdbcCommand(SQLString, DBData)
            Else
                DbCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            DbCommand.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            Dim ResNum As String = DbCommand.ExecuteScalar() & ""
            Dim NuovaRev As Integer = 0
            If ResNum <> "" Then NuovaRev = Integer.Parse(ResNum)

            CalcolaNuovaRevisioneAnno = NuovaRev
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            CalcolaNuovaRevisioneAnno = -1
        End Try
    End Function

    ' *******************************************************************************
    ' Revisiona tutto l'anno
    ' Ritorna il numero di revisione oppure -1 in caso di errore
    ' *******************************************************************************
    Public Function RevisionaAnno(ByVal Anno As Integer, ByVal RevBase As Integer, ByVal PercVariaz As Decimal) As Integer
        Dim DBData As New OdbcConnection
        Dim CurrTrans As OdbcTransaction = Nothing

        ' Runs the whole year revision in one transaction, so either all rows are copied or none
        ' are.
        Try
            ' Connessione al DB
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            ' Transazione
            CurrTrans = DBData.BeginTransaction()

            Dim RevRes As Integer
            RevRes = RevisionaAnno(DBData, CurrTrans, Anno, RevBase, PercVariaz)

            ' The inner overload signals failure only through -1. Raising an exception here sends
            ' control to the Catch, which rolls back any rows already written.
            If RevRes <= -1 Then Throw New Exception("er_RevisionaAnno_" & Anno & "_" & RevBase & "_" & PercVariaz)

            ' Committed only after every row has been copied.
            CurrTrans.Commit()

            DBData.Close()
            Return RevRes
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' CurrTrans is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If CurrTrans IsNot Nothing Then CurrTrans.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Creates a new revision of the same year from revision RevBase. Each active row of RevBase is
    ''' passed to CopiaBudget with PercVariaz and the year-wide next revision number. The new number
    ''' is returned, or -1 on failure.
    ''' </summary>
    Public Function RevisionaAnno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal RevBase As Integer, ByVal PercVariaz As Decimal) As Integer
        Try
            Dim NuovaRev As Integer = 0
            ' Controllo se esiste già una revisione per chiave
            Dim SQLString As String = "SELECT COALESCE(MAX(REVISIONE)+1, 0) FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND ANNO = " & Anno
            Dim DbCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            DbCommand.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            Dim ResNum As String = (DbCommand.ExecuteScalar & "").Trim
            ' TryParse guards the Parse call, so a blank or non-numeric result leaves NuovaRev at
            ' 0 and does not throw.
            If (ResNum & "").Trim <> "" AndAlso Integer.TryParse((ResNum & "").Trim, 0) Then NuovaRev = Integer.Parse((ResNum & "").Trim)

            ' Only rows with a null or empty STATO are copied. Rows with any STATO value are left
            ' out of the new revision.
            SQLString = "SELECT * FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLString = SQLString & " AND ANNO = " & Anno
            SQLString = SQLString & " AND REVISIONE = " & RevBase
            DbCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            DbCommand.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            Dim cmdLettura As OdbcDataAdapter = New OdbcDataAdapter(DbCommand)
            Dim rec As DataTable = New DataTable
            ' Fill reads the whole result set into memory first. This leaves no open reader on the
            ' connection while CopiaBudget writes to the same table inside the loop.
            cmdLettura.Fill(rec)

            ' Rec_item is typed as Object, so column values reach CopiaBudget through late
            ' binding, including any DBNull values.
            For Each Rec_item In rec.Rows
                ' The first failed copy throws and abandons the loop. Rows written before it stay
                ' in the transaction until the caller rolls back.
                If Not CopiaBudget(DBData, DBDataTran, Rec_item("CHIAVE"), Anno, Rec_item("CONTO"), Rec_item("CENTRODICOSTO"), Rec_item("VOCEDICOSTO"), Rec_item("FORNITORE"), PercVariaz, Rec_item("DESCRIZIONE"), Rec_item("USAINCASHFLOW"), Rec_item("CONTOCASHFLOW"), Rec_item("TIPOVALORIZZAZIONE"), NuovaRev) Then
                    Throw New Exception("er_CopiaBudget_" & Rec_item("CHIAVE"))
                End If
            Next

            ' The new number is returned even when no rows matched RevBase. In that case nothing
            ' is written under it.
            RevisionaAnno = NuovaRev
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function
    ' *******************************************************************************
    ' Copia Anno
    ' Ritorna il numero di revisione nuovo oppure -1 in caso di errore
    ' *******************************************************************************
    Public Function CopiaAnno(ByVal AnnoBase As Integer, ByVal RevisioneBase As Integer, ByVal AnnoNew As Integer, ByVal PercVariaz As Decimal, ByVal CopiaSoloAnno As Boolean) As Integer
        Dim DBData As New OdbcConnection
        Dim CurrTrans As OdbcTransaction = Nothing

        ' Same transactional pattern as RevisionaAnno. A negative result from the inner overload
        ' is turned into an exception so that the rollback runs.
        Try
            ' Connessione al DB
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            ' Transazione
            CurrTrans = DBData.BeginTransaction()

            Dim CopiaRes As Integer
            CopiaRes = CopiaAnno(DBData, CurrTrans, AnnoBase, RevisioneBase, AnnoNew, PercVariaz, CopiaSoloAnno)

            If CopiaRes <= -1 Then Throw New Exception("er_CopiaAnno_" & AnnoBase & "_" & RevisioneBase & "_" & AnnoNew & "_" & PercVariaz & "_" & CopiaSoloAnno)

            CurrTrans.Commit()

            DBData.Close()
            Return CopiaRes
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Rollback is attempted only when the transaction was actually started.
            If CurrTrans IsNot Nothing Then CurrTrans.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Copies budget rows from AnnoBase into AnnoNew under a single new revision of the target
    ''' year.
    ''' </summary>
    Public Function CopiaAnno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal AnnoBase As Integer, ByVal RevisioneBase As Integer, ByVal AnnoNew As Integer, ByVal PercVariaz As Decimal, ByVal CopiaSoloAnno As Boolean) As Integer
        Try
            ' The revision number is computed in AnnoNew, not AnnoBase. Copying into a year that
            ' has no rows yet gives revision 0.
            Dim NuovaRev As Integer = 0
            ' Controllo se esiste già una revisione per chiave
            Dim SQLString As String = "SELECT COALESCE(MAX(REVISIONE)+1, 0) FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND ANNO = " & AnnoNew
            Dim DbCommand As New OdbcCommand(SQLString, DBData, DBDataTran)
            DbCommand.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            Dim ResNum As String = (DbCommand.ExecuteScalar & "").Trim
            If (ResNum & "").Trim <> "" AndAlso Integer.TryParse((ResNum & "").Trim, 0) Then NuovaRev = Integer.Parse((ResNum & "").Trim)

            ' With CopiaSoloAnno set, RevisioneBase is ignored. For each key (account, cost
            ' centre, cost item, supplier), the correlated subquery picks that key's highest
            ' active revision in AnnoBase. If key A has revisions 0 and 2 and key B has only 1,
            ' then A at 2 and B at 1 are copied.
            If CopiaSoloAnno Then
                SQLString = "SELECT * FROM dt_budget_spese AS B1"
                SQLString = SQLString & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                SQLString = SQLString & " AND ANNO = " & AnnoBase

                'Cerco Massima revisione
                SQLString = SQLString & " AND REVISIONE = ("
                SQLString = SQLString & " SELECT MAX(B2.REVISIONE) FROM dt_budget_spese AS B2"
                SQLString = SQLString & " WHERE (B2.DITTA IS NULL OR B2.DITTA = '' OR B2.DITTA = ?) AND (B2.STATO IS NULL OR B2.STATO = '')"
                SQLString = SQLString & " AND B2.ANNO = " & AnnoBase
                SQLString = SQLString & " AND B2.CONTO = B1.CONTO"
                SQLString = SQLString & " AND B2.CENTRODICOSTO = B1.CENTRODICOSTO"
                SQLString = SQLString & " AND B2.VOCEDICOSTO = B1.VOCEDICOSTO"
                SQLString = SQLString & " AND B2.FORNITORE = B1.FORNITORE)"
            Else
                ' Otherwise every active row of the single revision RevisioneBase is copied.
                SQLString = "SELECT * FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                SQLString = SQLString & " AND ANNO = " & AnnoBase
                SQLString = SQLString & " AND REVISIONE = " & RevisioneBase
            End If

            DbCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            DbCommand.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            ' The subquery holds a second ? for DITTA. It needs a second positional parameter,
            ' added after the first to match the order of the placeholders.
            If CopiaSoloAnno Then DbCommand.Parameters.AddWithValue("@DITTA2", Me.Login.Azienda & "")
            Dim cmdLettura As OdbcDataAdapter = New OdbcDataAdapter(DbCommand)
            Dim rec As DataTable = New DataTable
            cmdLettura.Fill(rec)

            For Each Rec_item In rec.Rows
                ' All copied rows, whatever revision they came from, land in AnnoNew under the
                ' same NuovaRev.
                If Not CopiaBudget(DBData, DBDataTran, Rec_item("CHIAVE"), AnnoNew, Rec_item("CONTO"), Rec_item("CENTRODICOSTO"), Rec_item("VOCEDICOSTO"), Rec_item("FORNITORE"), PercVariaz, Rec_item("DESCRIZIONE"), Rec_item("USAINCASHFLOW"), Rec_item("CONTOCASHFLOW"), Rec_item("TIPOVALORIZZAZIONE"), NuovaRev) Then
                    Throw New Exception("er_CopiaBudget_" & Rec_item("CHIAVE"))
                End If
            Next

            CopiaAnno = NuovaRev
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ' *******************************************************************************
    ' Verifica se sono presenti budget per calcolare il valore residuo
    ' Ritorna 0 se NON sono presenti
    '         1 se sono presenti
    '         2 in caso di errore
    ' *******************************************************************************
    Public Function ControllaPresenzaBudgetPerCalcoloResiduo(ByVal CCosto As String, ByVal VCosto As String, ByVal Anno As Integer) As TelnoVan.TelnoVan.stResult
        ' Standalone read-only overload. It opens its own connection with no transaction and maps
        ' failures to stResult.err.
        Dim DBData As New OdbcConnection

        Try
            ' Connessione al DB
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            ControllaPresenzaBudgetPerCalcoloResiduo = ControllaPresenzaBudgetPerCalcoloResiduo(DBData, Nothing, CCosto, VCosto, Anno)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ControllaPresenzaBudgetPerCalcoloResiduo = TelnoVan.TelnoVan.stResult.err
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overload for an already open connection with no transaction.
    ''' </summary>
    Public Function ControllaPresenzaBudgetPerCalcoloResiduo(ByRef DBData As OdbcConnection, ByVal CCosto As String, ByVal VCosto As String, ByVal Anno As Integer) As TelnoVan.TelnoVan.stResult
        Try
            ControllaPresenzaBudgetPerCalcoloResiduo = ControllaPresenzaBudgetPerCalcoloResiduo(DBData, Nothing, CCosto, VCosto, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ControllaPresenzaBudgetPerCalcoloResiduo = TelnoVan.TelnoVan.stResult.err
        End Try
    End Function
    Public Function ControllaPresenzaBudgetPerCalcoloResiduo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CCosto As String, ByVal VCosto As String, ByVal Anno As Integer) As TelnoVan.TelnoVan.stResult
        ' Counts the active rows for the given cost centre and cost item in Anno whose revision is
        ' the highest active revision of their own full key. Older revisions never make a key
        ' count as present.
        Try
            Dim SQLString As String

            ' Verifico solo per l'ultima revisione
            SQLString = "SELECT COUNT(*) FROM dt_budget_spese AS B1"
            SQLString = SQLString & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLString = SQLString & " AND ANNO = " & Anno
            ' Only the cost centre and cost item are filtered. Account and supplier are matched
            ' only inside the subquery, which compares them with the outer row.
            SQLString = SQLString & " AND CENTRODICOSTO = '" & Utility.ValidateString((CCosto & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            SQLString = SQLString & " AND VOCEDICOSTO = '" & Utility.ValidateString((VCosto & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"

            'Cerco Massima revisione
            SQLString = SQLString & " AND REVISIONE = ("
            SQLString = SQLString & " SELECT MAX(B2.REVISIONE) FROM dt_budget_spese AS B2"
            SQLString = SQLString & " WHERE (B2.DITTA IS NULL OR B2.DITTA = '' OR B2.DITTA = ?) AND (B2.STATO IS NULL OR B2.STATO = '')"
            SQLString = SQLString & " AND B2.ANNO = " & Anno
            SQLString = SQLString & " AND B2.CONTO = B1.CONTO"
            SQLString = SQLString & " AND B2.CENTRODICOSTO = B1.CENTRODICOSTO"
            SQLString = SQLString & " AND B2.VOCEDICOSTO = B1.VOCEDICOSTO"
            SQLString = SQLString & " AND B2.FORNITORE = B1.FORNITORE)"

            Dim DbCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCommand = New OdbcCommand(SQLString, DBData)
            Else
                DbCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            DbCommand.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            ' Two identical positional parameters are needed because DITTA appears once in the
            ' outer query and once in the subquery.
            DbCommand.Parameters.AddWithValue("@DITTA2", Me.Login.Azienda & "")
            Dim ResNum As String = (DbCommand.ExecuteScalar & "").Trim
            Dim NumRecord As Integer = 0
            ' A count that cannot be parsed is treated as an error, and the Catch returns
            ' stResult.err.
            If Not Integer.TryParse(ResNum, NumRecord) Then Throw New Exception("er_ControllaPresenzaBudgetPerCalcoloResiduo_" & CCosto & "_" & VCosto & "_" & Anno)

            ' Any positive count gives notnull_OK, and zero gives null_Nessun_record.
            If NumRecord > 0 Then
                ControllaPresenzaBudgetPerCalcoloResiduo = TelnoVan.TelnoVan.stResult.notnull_OK
            Else
                ControllaPresenzaBudgetPerCalcoloResiduo = TelnoVan.TelnoVan.stResult.null_Nessun_record
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ControllaPresenzaBudgetPerCalcoloResiduo = TelnoVan.TelnoVan.stResult.err
        End Try
    End Function

    ' *******************************************************************************
    ' Restituisce il valore del budget residuo a fine periodo
    ' Ritorna Decimal.MinValue in caso di errore
    ' *******************************************************************************
    Public Function CalcolaBugetResiduo(ByVal CCosto As String, ByVal VCosto As String, ByVal Anno As Integer, ByVal Mese As Integer, ByVal ForzaGestione As TelnoVan.TelnoVan.Periodo) As Decimal
        ' Opens a connection and delegates to the overload that takes a transaction, passing
        ' Nothing. Failures return Decimal.MinValue, so callers must test for that value.
        Dim DBData As New OdbcConnection

        Try
            ' Connessione al DB
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            CalcolaBugetResiduo = CalcolaBugetResiduo(DBData, Nothing, CCosto, VCosto, Anno, Mese, ForzaGestione)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Decimal.MinValue is reached only when opening the connection or the delegated call
            ' throws here.
            CalcolaBugetResiduo = Decimal.MinValue
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction and applies the same Decimal.MinValue
    ''' sentinel on failure.
    ''' </summary>
    Public Function CalcolaBugetResiduo(ByRef DBData As OdbcConnection, ByVal CCosto As String, ByVal VCosto As String, ByVal Anno As Integer, ByVal Mese As Integer, ByVal ForzaGestione As TelnoVan.TelnoVan.Periodo) As Decimal
        Try
            CalcolaBugetResiduo = CalcolaBugetResiduo(DBData, Nothing, CCosto, VCosto, Anno, Mese, ForzaGestione)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            CalcolaBugetResiduo = Decimal.MinValue
        End Try
    End Function

End Class
