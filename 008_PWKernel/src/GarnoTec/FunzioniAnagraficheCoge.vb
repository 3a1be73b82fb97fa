' Reads yearly balance-index values for a set of index codes, one year and a cost-center filter
' from dt_indicidibilancio_valori or dt_indicidibilancio_valori_sammo, and folds each index's rows
' into one SaldoAnnualeIndice keyed by code. The overloads that take a transaction build the
' query, run it and fold the rows. The shorter overloads only supply a connection, either opened
' from Login.DBAziendaString or passed in by the caller, and pass Nothing as the transaction.
' Every method logs failures through Utility.LogRecord and returns Nothing instead of throwing, so
' callers must check for Nothing.
Option Explicit On
Imports PWKernel
Imports System.Data.Odbc

Namespace Global.PWKernel
Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Returns, per index, the no-cost-center value plus each cost-center row's deviation from it,
    ''' as worked out in the loops below.
    ''' </summary>
    Public Function RecuperaValoriIndici(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codici As HashSet(Of String), ByVal Anno As Integer, ByVal CentroDiCosto As String) As Dictionary(Of String, SaldoAnnualeIndice)
        Try

            Dim Parametri As New List(Of String)
            Dim SQLstring As String = "SELECT INDICE,CENTRODICOSTO,ANNO,VALORE01,VALORE02,VALORE03,VALORE04,VALORE05,VALORE06,VALORE07,VALORE08,VALORE09,VALORE10,VALORE11,VALORE12"
            ' ODBC placeholders are positional, so Parametri must follow the order of the "?"
            ' marks: company first, then the index codes. Rows with a NULL or empty company match
            ' every company.
            SQLstring = SQLstring + " FROM dt_indicidibilancio_valori WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            Parametri.Add(If(Login.Azienda, ""))
            ' An empty set becomes a single "" code, so the IN list is never "IN ()", which is
            ' invalid SQL. It then matches only rows whose code is empty.
            Dim ListaCodici As List(Of String) = If(Codici.Count = 0, New List(Of String) From {""}, Codici.ToList)
            ' Anno is an Integer, so it is concatenated into the text rather than bound as a
            ' parameter.
            SQLstring = SQLstring + " AND INDICE IN (" & String.Join(",", ListaCodici.Select(Function(Codice) "?")) & ") AND ANNO = " & Anno
            Parametri.AddRange(ListaCodici)
            ' All three branches keep rows with a NULL cost center, because the folding below uses
            ' that row as the base.
            If CentroDiCosto Is Nothing Then 'Senza centro di costo
                SQLstring = SQLstring + " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO = '')"
            Else
                If CentroDiCosto = "" Then 'Qualsiasi centro di costo
                    ' "" means any cost center: NULL rows plus every non-empty one. Rows whose
                    ' center is an empty string are excluded.
                    SQLstring = SQLstring + " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO <> '')"
                Else 'Particolare centro di costo
                    ' The validated text is inlined, not bound, and each comma starts a new quoted
                    ' item: if ValidateString returns "CC1,CC2", the clause becomes IN
                    ' ('CC1','CC2').
                    SQLstring = SQLstring + " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO IN ('" & Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.AlphaNumericCustom).Replace(",", "','") & "'))"
                End If
            End If

            Dim DBCommand As New OdbcCommand(SQLstring, DBData, DBDataTran)
            For Each Parametro As String In Parametri
                DBCommand.Parameters.AddWithValue("?", Parametro)
            Next
            Dim DBReader As New OdbcDataAdapter(DBCommand)
            Dim DatoLetto As New DataTable

            DBReader.Fill(DatoLetto)
            ' The enumerator is untyped, so Riga.Current("...") is late-bound, and
            ' RiempiStrutturaSaldoAnnualeIndice receives the enumerator positioned on the current
            ' row.
            Dim Riga As IEnumerator = DatoLetto.Rows.GetEnumerator

            'Determino la media se ci sono più valori senza centro di costo
            Dim SommaScostamento As New Dictionary(Of String, SaldoAnnualeIndice)
            Dim SommeMultiple As New Dictionary(Of String, Integer)
            Dim media As New Dictionary(Of String, SaldoAnnualeIndice)
            While Riga.MoveNext()
                If Not SommaScostamento.ContainsKey(Riga.Current("INDICE")) Then
                    ' The result entry takes its year and cost center from the first row read for
                    ' that index. Later rows only add to it.
                    SommaScostamento.Add(Riga.Current("INDICE"), New SaldoAnnualeIndice(Riga.Current("INDICE"), Riga.Current("ANNO"), If(DBNull.Value.Equals(Riga.Current("CENTRODICOSTO")), Nothing, Riga.Current("CENTRODICOSTO").ToString)))
                End If
                If Not SommeMultiple.ContainsKey(Riga.Current("INDICE")) Then
                    SommeMultiple.Add(Riga.Current("INDICE"), 0)
                    ' The base starts as the value built with 0, so an index with no NULL-center
                    ' row has that subtracted instead of a real base.
                    media.Add(Riga.Current("INDICE"), New SaldoAnnualeIndice(Riga.Current("INDICE"), 0))
                End If
                If DBNull.Value.Equals(Riga.Current("CENTRODICOSTO")) Then 'Separo la riga senza centro di costo
                    ' Only a NULL center marks the base row. If several are read, the last one
                    ' wins.
                    media(Riga.Current("INDICE")) = RiempiStrutturaSaldoAnnualeIndice(Riga)
                End If
                ' Every row, including the base row, is added to the sum.
                SommaScostamento(Riga.Current("INDICE")) += RiempiStrutturaSaldoAnnualeIndice(Riga)
                ' Only non-NULL, non-empty centers are counted. A row with an empty-string center
                ' is summed but is neither counted nor used as the base.
                If Not DBNull.Value.Equals(Riga.Current("CENTRODICOSTO")) AndAlso Riga.Current("CENTRODICOSTO") <> "" Then
                    SommeMultiple(Riga.Current("INDICE")) += 1
                End If
            End While
            For Each RigaConCdC In SommeMultiple.Keys
                ' Subtracting count times base from the sum leaves the base plus each center's
                ' deviation. For one value: base 100, centers 120 and 90 give 310 − 2×100 = 110,
                ' which is 100 + 20 − 10. With no center rows the count is 0, so the sum is
                ' returned unchanged.
                SommaScostamento(RigaConCdC) -= media(RigaConCdC) * SommeMultiple(RigaConCdC)
            Next

            Return SommaScostamento


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaValoriindiciAmmo(ByVal Codici As HashSet(Of String), ByVal Anno As Integer, ByVal CentroDiCosto As String) As Dictionary(Of String, SaldoAnnualeIndice)
        ' This overload owns the connection, so it must close it on every path.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Array As Dictionary(Of String, SaldoAnnualeIndice) = RecuperaValoriindiciAmmo(DBData, Nothing, Codici, Anno, CentroDiCosto)
            DBData.Close()
            Return Array
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            ' The Finally block closes the connection only if an earlier path left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaValoriindiciAmmo(ByRef DBData As OdbcConnection, ByVal Codici As HashSet(Of String), ByVal Anno As Integer, ByVal CentroDiCosto As String) As Dictionary(Of String, SaldoAnnualeIndice)
        Try
            ' Uses the caller's connection with no transaction. The caller opens the connection
            ' beforehand and closes it afterwards.
            Return RecuperaValoriindiciAmmo(DBData, Nothing, Codici, Anno, CentroDiCosto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same query building and folding as RecuperaValoriIndici, run against the _sammo table; keep
    ''' the two in step when changing the filters or the arithmetic.
    ''' </summary>
    Public Function RecuperaValoriindiciAmmo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codici As HashSet(Of String), ByVal Anno As Integer, ByVal CentroDiCosto As String) As Dictionary(Of String, SaldoAnnualeIndice)
        Try

            Dim Parametri As New List(Of String)
            Dim SQLstring As String = "SELECT INDICE,CENTRODICOSTO,ANNO,VALORE01,VALORE02,VALORE03,VALORE04,VALORE05,VALORE06,VALORE07,VALORE08,VALORE09,VALORE10,VALORE11,VALORE12"
            ' The table name is the only difference from RecuperaValoriIndici.
            SQLstring = SQLstring + " FROM dt_indicidibilancio_valori_sammo WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            Parametri.Add(If(Login.Azienda, ""))
            Dim ListaCodici As List(Of String) = If(Codici.Count = 0, New List(Of String) From {""}, Codici.ToList)
            SQLstring = SQLstring + " AND INDICE IN (" & String.Join(",", ListaCodici.Select(Function(Codice) "?")) & ") AND ANNO = " & Anno
            Parametri.AddRange(ListaCodici)
            If CentroDiCosto Is Nothing Then 'Senza centro di costo
                SQLstring = SQLstring + " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO = '')"
            Else
                If CentroDiCosto = "" Then 'Qualsiasi centro di costo
                    SQLstring = SQLstring + " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO <> '')"
                Else 'Particolare centro di costo
                    SQLstring = SQLstring + " AND (CENTRODICOSTO IS NULL OR CENTRODICOSTO IN ('" & Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.AlphaNumericCustom).Replace(",", "','") & "'))"
                End If
            End If

            Dim DBCommand As New OdbcCommand(SQLstring, DBData, DBDataTran)
            For Each Parametro As String In Parametri
                DBCommand.Parameters.AddWithValue("?", Parametro)
            Next
            Dim DBReader As New OdbcDataAdapter(DBCommand)
            Dim DatoLetto As New DataTable

            DBReader.Fill(DatoLetto)
            Dim Riga As IEnumerator = DatoLetto.Rows.GetEnumerator

            'Determino la media se ci sono più valori senza centro di costo
            Dim SommaScostamento As New Dictionary(Of String, SaldoAnnualeIndice)
            Dim SommeMultiple As New Dictionary(Of String, Integer)
            Dim media As New Dictionary(Of String, SaldoAnnualeIndice)
            While Riga.MoveNext()
                If Not SommaScostamento.ContainsKey(Riga.Current("INDICE")) Then
                    SommaScostamento.Add(Riga.Current("INDICE"), New SaldoAnnualeIndice(Riga.Current("INDICE"), Riga.Current("ANNO"), If(DBNull.Value.Equals(Riga.Current("CENTRODICOSTO")), Nothing, Riga.Current("CENTRODICOSTO").ToString)))
                End If
                If Not SommeMultiple.ContainsKey(Riga.Current("INDICE")) Then
                    SommeMultiple.Add(Riga.Current("INDICE"), 0)
                    media.Add(Riga.Current("INDICE"), New SaldoAnnualeIndice(Riga.Current("INDICE"), 0))
                End If
                If DBNull.Value.Equals(Riga.Current("CENTRODICOSTO")) Then 'Separo la riga senza centro di costo
                    media(Riga.Current("INDICE")) = RiempiStrutturaSaldoAnnualeIndice(Riga)
                End If
                SommaScostamento(Riga.Current("INDICE")) += RiempiStrutturaSaldoAnnualeIndice(Riga)
                If Not DBNull.Value.Equals(Riga.Current("CENTRODICOSTO")) AndAlso Riga.Current("CENTRODICOSTO") <> "" Then
                    SommeMultiple(Riga.Current("INDICE")) += 1
                End If
            End While
            For Each RigaConCdC In SommeMultiple.Keys
                SommaScostamento(RigaConCdC) -= media(RigaConCdC) * SommeMultiple(RigaConCdC)
            Next

            Return SommaScostamento


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaValoriindiciRatRis(ByVal Codici As HashSet(Of String), ByVal Anno As Integer, ByVal CentroDiCosto As String) As Dictionary(Of String, SaldoAnnualeIndice)
        ' Same ownership pattern as the parameterless-connection RecuperaValoriindiciAmmo: open,
        ' delegate with no transaction, then close.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Array As Dictionary(Of String, SaldoAnnualeIndice) = RecuperaValoriindiciRatRis(DBData, Nothing, Codici, Anno, CentroDiCosto)
            DBData.Close()
            Return Array
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaValoriindiciRatRis(ByRef DBData As OdbcConnection, ByVal Codici As HashSet(Of String), ByVal Anno As Integer, ByVal CentroDiCosto As String) As Dictionary(Of String, SaldoAnnualeIndice)
        Try
            ' Delegates with a Nothing transaction; the caller keeps ownership of DBData.
            Return RecuperaValoriindiciRatRis(DBData, Nothing, Codici, Anno, CentroDiCosto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
