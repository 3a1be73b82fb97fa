' Reads giustificativo records and related keys for one employee of the current company
' (Login.Azienda) from the ODBC database. Rows must have DITTA null, empty or equal to that
' company, and STATO null or empty. Every operation except RecuperaListaGiustificativiGiorno comes
' in three overloads: one opens its own connection, one takes an open connection, and one takes a
' connection plus a transaction that may be Nothing; the first two delegate to the third, which
' builds the SQL and runs it. Row queries walk Utility.GetIEnumerator and map each row through
' RiempiStrutturaGiustificativo, while counts and keys use ExecuteScalar. Errors are logged and
' turned into Nothing, -1 or Integer.MinValue, so callers must check for these values.
Imports System.IO
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

#Region "Giustificativi"

    ''' <summary>
    ''' Returns an ArrayList of giustificativi for a single GIORNOLAV value, or Nothing on any
    ''' failure. A bad type list or sort clause also gives Nothing, because the helpers' exceptions
    ''' are caught below. An empty list means nothing matched. DBData must already be open.
    ''' DBDataTran may be Nothing.
    ''' </summary>
    Public Function RecuperaListaGiustificativiGiorno(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                      ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                      ByVal Dipendente As String, _
                                                      ByVal DataGiorno As Integer, _
                                                      ByVal IsStorico As Boolean, _
                                                      ByVal EscludiAbbuoni As Boolean, _
                                                      ByVal FiltroOrigine As OrigineGiustif, _
                                                      ByVal ApplicaFiltroTipo As Boolean, _
                                                      ByVal FiltraTipiGiust As String, _
                                                      ByVal SoloApprovati As Boolean, _
                                                      ByVal EscludiUsoInterno As Boolean, _
                                                      Optional ByVal OrderBy As String = "DATAINIZIO") As ArrayList

        Try
            ' IsStorico switches between vl_giustif and vl_giustif_sto, which must expose the same
            ' columns. Rows with a null or empty DITTA pass the company test for every company.
            Dim Query As String = "SELECT * FROM vl_giustif" & If(IsStorico, "_sto", "") & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            ' Appending "" turns a Nothing Dipendente into an empty string before Trim, so a
            ' missing employee gives an empty match value instead of a NullReferenceException.
            Query &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.AllString) & "'"

            Query &= " AND GIORNOLAV = " & DataGiorno
            If EscludiAbbuoni Then Query &= " AND ABBUONO = 0"
            ' OrigineGiustif.Nessuno disables the origin filter. Any other member is written into
            ' the SQL as its numeric value.
            If FiltroOrigine <> OrigineGiustif.Nessuno Then Query &= " AND ORIGINE = " & FiltroOrigine

            ' When the filter is on but the list is blank, the condition becomes TIPOGIUST = -1
            ' instead of being left out, so an empty selection does not widen the result to every
            ' type.
            If ApplicaFiltroTipo Then
                If (FiltraTipiGiust & "").Trim <> "" Then
                    ' ElencoTipiGiustNumerici throws on any non-integer entry. The exception lands
                    ' in the Catch below, and the method returns Nothing.
                    Query &= " AND TIPOGIUST IN (" & ElencoTipiGiustNumerici(FiltraTipiGiust) & ")"
                Else
                    Query &= " AND TIPOGIUST = -1"
                End If
            End If

            If SoloApprovati Then
                ' Only rows whose APPROVATO is 0 or 4 are kept.
                Query &= " AND APPROVATO IN (" & 0 & "," & 4 & ")"
            End If

            If EscludiUsoInterno Then
                Query &= " AND USOINTERNO = 0"
            End If

            ' A blank OrderBy leaves out ORDER BY, and row order is then up to the database. Any
            ' other value must pass ClausolaOrdinamentoColonne or the call returns Nothing.
            If (OrderBy & "").Trim <> "" Then Query &= " ORDER BY " & ClausolaOrdinamentoColonne(OrderBy)

            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Query, Nothing)
            ' A Nothing enumerator is turned into an exception whose message carries the full
            ' query, so the logged record shows the SQL that failed.
            If rs Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Query)

            Dim ris As New ArrayList

            ' Rows are appended in the order they are read, so the list keeps the ORDER BY
            ' sequence.
            While rs.MoveNext
                ris.Add(RiempiStrutturaGiustificativo(rs))
            End While
            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        ' Reached only after the Catch has logged an error.
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a private connection from Login.DBAziendaString, runs the query without a transaction
    ''' and closes the connection on every path. Returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaGiustificativiTraDate(ByVal Dipendente As String, _
                                                       ByVal DataInizio As Integer, _
                                                       ByVal DataFine As Integer, _
                                                       ByVal IsStorico As Boolean, _
                                                       ByVal EscludiAbbuoni As Boolean, _
                                                       ByVal FiltroOrigine As OrigineGiustif, _
                                                       ByVal ApplicaFiltroTipo As Boolean, _
                                                       ByVal FiltraTipiGiust As String, _
                                                       Optional ByVal OrderBy As String = "DATAINIZIO"
                                                       ) As Dictionary(Of Integer, Generic.List(Of Giustificativo))
        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The transaction overload catches and logs its own errors, so this Catch mainly sees
            ' failures to set up or open the connection.
            RecuperaListaGiustificativiTraDate = RecuperaListaGiustificativiTraDate(DBData, Nothing, Dipendente, DataInizio, DataFine, IsStorico, EscludiAbbuoni, FiltroOrigine, ApplicaFiltroTipo, FiltraTipiGiust, OrderBy)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            ' Closes the connection when Open succeeded but a later step threw. After the normal
            ' Close this check does nothing.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For a caller-owned connection with no transaction. The connection is neither opened nor
    ''' closed here, so it must already be open.
    ''' </summary>
    Public Function RecuperaListaGiustificativiTraDate(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                       ByVal Dipendente As String, _
                                                       ByVal DataInizio As Integer, _
                                                       ByVal DataFine As Integer, _
                                                       ByVal IsStorico As Boolean, _
                                                       ByVal EscludiAbbuoni As Boolean, _
                                                       ByVal FiltroOrigine As OrigineGiustif, _
                                                       ByVal ApplicaFiltroTipo As Boolean, _
                                                       ByVal FiltraTipiGiust As String, _
                                                       Optional ByVal OrderBy As String = "DATAINIZIO"
                                                       ) As Dictionary(Of Integer, Generic.List(Of Giustificativo))

        Try
            RecuperaListaGiustificativiTraDate = RecuperaListaGiustificativiTraDate(DBData, Nothing, Dipendente, DataInizio, DataFine, IsStorico, EscludiAbbuoni, FiltroOrigine, ApplicaFiltroTipo, FiltraTipiGiust, OrderBy)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Groups giustificativi between two GIORNOLAV values into a dictionary keyed by GIORNOLAV.
    ''' Days with no rows have no key. Unlike the single-day query, there is no APPROVATO or
    ''' USOINTERNO filter. Returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaGiustificativiTraDate(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                       ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                       ByVal Dipendente As String, _
                                                       ByVal DataInizio As Integer, _
                                                       ByVal DataFine As Integer, _
                                                       ByVal IsStorico As Boolean, _
                                                       ByVal EscludiAbbuoni As Boolean, _
                                                       ByVal FiltroOrigine As OrigineGiustif, _
                                                       ByVal ApplicaFiltroTipo As Boolean, _
                                                       ByVal FiltraTipiGiust As String, _
                                                       Optional ByVal OrderBy As String = "DATAINIZIO"
                                                       ) As Dictionary(Of Integer, Generic.List(Of Giustificativo))
        Try
            Dim Query As String = "SELECT * FROM vl_giustif" & If(IsStorico, "_sto", "") & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Query &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.AllString) & "'"

            ' BETWEEN includes both bounds. If DataInizio is greater than DataFine, nothing
            ' matches and an empty dictionary comes back.
            Query &= " AND GIORNOLAV BETWEEN " & DataInizio & " AND " & DataFine
            If EscludiAbbuoni Then Query &= " AND ABBUONO = 0"

            If FiltroOrigine <> OrigineGiustif.Nessuno Then Query &= " AND ORIGINE = " & FiltroOrigine

            If ApplicaFiltroTipo Then
                If (FiltraTipiGiust & "").Trim <> "" Then
                    Query &= " AND TIPOGIUST IN (" & ElencoTipiGiustNumerici(FiltraTipiGiust) & ")"
                Else
                    Query &= " AND TIPOGIUST = -1"
                End If
            End If

            If (OrderBy & "").Trim <> "" Then Query &= " ORDER BY " & ClausolaOrdinamentoColonne(OrderBy)

            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Query, Nothing)
            If rs Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Query)

            Dim ris As New Dictionary(Of Integer, Generic.List(Of Giustificativo))

            While rs.MoveNext
                ' A key's list is created the first time its day appears. For example, rows with
                ' GIORNOLAV 101, 101, 102 give key 101 with two entries and key 102 with one, each
                ' list in query order.
                If Not ris.ContainsKey(CInt(rs.Current("GIORNOLAV"))) Then ris.Add(CInt(rs.Current("GIORNOLAV")), New Generic.List(Of Giustificativo))

                ris(CInt(rs.Current("GIORNOLAV"))).Add(RiempiStrutturaGiustificativo(rs))
            End While

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-connecting form of the range query that returns a flat list. It opens and closes its
    ''' own connection and returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaGiustificativiGiorniOrigine(ByVal Dipendente As String, _
                                                             ByVal DataDa As Integer, _
                                                             ByVal DataA As Integer, _
                                                             ByVal IsStorico As Boolean, _
                                                             ByVal EscludiAbbuoni As Boolean, _
                                                             ByVal FiltroOrigine As OrigineGiustif, _
                                                             ByVal ApplicaFiltroTipo As Boolean, _
                                                             ByVal FiltraTipiGiust As String) As ArrayList

        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaListaGiustificativiGiorniOrigine = RecuperaListaGiustificativiGiorniOrigine(DBData, Nothing, Dipendente, DataDa, DataA, IsStorico, EscludiAbbuoni, FiltroOrigine, ApplicaFiltroTipo, FiltraTipiGiust)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaListaGiustificativiGiorniOrigine(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                             ByVal Dipendente As String, _
                                                             ByVal DataDa As Integer, _
                                                             ByVal DataA As Integer, _
                                                             ByVal IsStorico As Boolean, _
                                                             ByVal EscludiAbbuoni As Boolean, _
                                                             ByVal FiltroOrigine As OrigineGiustif, _
                                                             ByVal ApplicaFiltroTipo As Boolean, _
                                                             ByVal FiltraTipiGiust As String) As ArrayList


        Try
            RecuperaListaGiustificativiGiorniOrigine = RecuperaListaGiustificativiGiorniOrigine(DBData, Nothing, Dipendente, DataDa, DataA, IsStorico, EscludiAbbuoni, FiltroOrigine, ApplicaFiltroTipo, FiltraTipiGiust)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every giustificativo in the GIORNOLAV range as one flat ArrayList, with no grouping
    ''' by day. Returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaGiustificativiGiorniOrigine(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                             ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                             ByVal Dipendente As String, _
                                                             ByVal DataDa As Integer, _
                                                             ByVal DataA As Integer, _
                                                             ByVal IsStorico As Boolean, _
                                                             ByVal EscludiAbbuoni As Boolean, _
                                                             ByVal FiltroOrigine As OrigineGiustif, _
                                                             ByVal ApplicaFiltroTipo As Boolean, _
                                                             ByVal FiltraTipiGiust As String) As ArrayList

        Try
            Dim Query As String = "SELECT * FROM vl_giustif" & If(IsStorico, "_sto", "") & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            Query &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.AllString) & "'"

            ' Both bounds are included, which selects the same range as the BETWEEN used in
            ' RecuperaListaGiustificativiTraDate.
            Query &= " AND GIORNOLAV >= " & DataDa & " AND GIORNOLAV <= " & DataA
            If EscludiAbbuoni Then Query &= " AND ABBUONO = 0"

            If FiltroOrigine <> OrigineGiustif.Nessuno Then Query &= " AND ORIGINE = " & FiltroOrigine

            If ApplicaFiltroTipo Then
                If (FiltraTipiGiust & "").Trim <> "" Then
                    Query &= " AND TIPOGIUST IN (" & ElencoTipiGiustNumerici(FiltraTipiGiust) & ")"
                Else
                    Query &= " AND TIPOGIUST = -1"
                End If
            End If

            ' There is no ORDER BY, so the list order is whatever the database returns. Callers
            ' that need a sequence must sort it themselves.
            Dim rs As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Query, Nothing)
            If rs Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Query)

            Dim ris As New ArrayList

            While rs.MoveNext
                ris.Add(RiempiStrutturaGiustificativo(rs))
            End While

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to count one employee's giustificativi on one day. Returns -1 on
    ''' failure, so 0 reliably means none.
    ''' </summary>
    Public Function RecuperaPresenzaGiustificativiGiorno(ByVal Dipendente As String, _
                                                         ByVal DataGiorno As Integer, _
                                                         ByVal IsStorico As Boolean) As Integer
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaPresenzaGiustificativiGiorno = RecuperaPresenzaGiustificativiGiorno(DBData, Nothing, Dipendente, DataGiorno, IsStorico)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the count on the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaPresenzaGiustificativiGiorno(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                         ByVal Dipendente As String, _
                                                         ByVal DataGiorno As Integer, _
                                                         ByVal IsStorico As Boolean) As Integer

        Try
            RecuperaPresenzaGiustificativiGiorno = RecuperaPresenzaGiustificativiGiorno(DBData, Nothing, Dipendente, DataGiorno, IsStorico)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counts rows in the dt_giustif table, or dt_giustif_sto when IsStorico is set, rather than
    ''' the vl_giustif view used by the list queries. The count is for one employee and one
    ''' GIORNOLAV value, and -1 signals any error.
    ''' </summary>
    Public Function RecuperaPresenzaGiustificativiGiorno(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                         ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                         ByVal Dipendente As String, _
                                                         ByVal DataGiorno As Integer, _
                                                         ByVal IsStorico As Boolean) As Integer


        Try
            Dim lSQL As String = "SELECT COUNT(*) FROM dt_giustif" & If(IsStorico, "_sto", "") & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            lSQL = lSQL & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.AllString) & "'"

            lSQL = lSQL & " AND GIORNOLAV = " & DataGiorno

            Dim oDBCommand As OdbcCommand = Nothing
            ' A command run on a connection with a pending transaction must be enlisted in that
            ' transaction, or ADO.NET refuses to execute it. The command is therefore built with
            ' the transaction whenever one is passed.
            If DBDataTran Is Nothing Then
                oDBCommand = New OdbcCommand(lSQL, DBData)
            Else
                oDBCommand = New OdbcCommand(lSQL, DBData, DBDataTran)
            End If

            Dim RecStatus As Object = oDBCommand.ExecuteScalar()
            ' COUNT always yields a row, so a null or missing scalar is treated as an error
            ' instead of as zero.
            If (RecStatus Is DBNull.Value) OrElse (RecStatus Is Nothing) Then Throw New Exception("er_RecuperaPresenzaGiustificativi")

            Dim ris As Integer = 0
            ' Going through CStr accepts whatever numeric type the driver returns, so a Long 3
            ' becomes "3" and then 3. A count beyond the Integer range fails TryParse and ends as
            ' -1.
            If Not Integer.TryParse(CStr(RecStatus), ris) Then Throw New Exception("er_RecuperaPresenzaGiustificativi")
            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to count one employee's stamp rows on a date that carry a
    ''' giustificativo key. Returns -1 on failure.
    ''' </summary>
    Public Function RecuperaPresenzaGiustificativi(ByVal Dipendente As String, _
                                                   ByVal Data As Integer) As Integer
        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaPresenzaGiustificativi = RecuperaPresenzaGiustificativi(DBData, Nothing, Dipendente, Data)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the count on the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaPresenzaGiustificativi(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                   ByVal Dipendente As String, _
                                                   ByVal Data As Integer) As Integer


        Try
            RecuperaPresenzaGiustificativi = RecuperaPresenzaGiustificativi(DBData, Nothing, Dipendente, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counts dt_timbr_eff rows for the employee on the given DATA value whose KGIUSTIF is greater
    ''' than zero. Returns -1 on any error.
    ''' </summary>
    Public Function RecuperaPresenzaGiustificativi(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                   ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                   ByVal Dipendente As String, _
                                                   ByVal Data As Integer) As Integer


        Try
            Dim lSQL As String = "SELECT COUNT(*) FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA= '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            lSQL = lSQL & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.AllString) & "'"

            lSQL = lSQL & " AND DATA = " & Data

            lSQL = lSQL & " AND KGIUSTIF > 0"

            Dim oDBCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                oDBCommand = New OdbcCommand(lSQL, DBData)
            Else
                oDBCommand = New OdbcCommand(lSQL, DBData, DBDataTran)
            End If

            Dim RecStatus As Object = oDBCommand.ExecuteScalar()
            If (RecStatus Is DBNull.Value) OrElse (RecStatus Is Nothing) Then Throw New Exception("er_RecuperaPresenzaGiustificativi")

            Dim ris As Integer = 0
            If Not Integer.TryParse(CStr(RecStatus), ris) Then Throw New Exception("er_RecuperaPresenzaGiustificativi")
            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection to look up the KGIUSTIF of the stamp row with exactly these start
    ''' and end times. Returns -1 on failure.
    ''' </summary>
    Public Function RecuperaChiaveGiustif(ByVal Dipendente As String, _
                                          ByVal DataInizio As Date, _
                                          ByVal DataFine As Date) As Integer
        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaChiaveGiustif = RecuperaChiaveGiustif(DBData, Nothing, Dipendente, DataInizio, DataFine)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the key lookup on the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaChiaveGiustif(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                          ByVal Dipendente As String, _
                                          ByVal DataInizio As Date, _
                                          ByVal DataFine As Date) As Integer

        Try
            RecuperaChiaveGiustif = RecuperaChiaveGiustif(DBData, Nothing, Dipendente, DataInizio, DataFine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the KGIUSTIF of the dt_timbr_eff row whose DATAINIZIO and DATAFINE equal the given
    ''' values. Returns 0 when there is no such row or its key is null, and -1 on error.
    ''' </summary>
    Public Function RecuperaChiaveGiustif(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                          ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                          ByVal Dipendente As String, _
                                          ByVal DataInizio As Date, _
                                          ByVal DataFine As Date) As Integer

        Try
            Dim lSQL As String = "SELECT COALESCE(KGIUSTIF, 0) FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA= '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            lSQL = lSQL & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.AllString) & "'"

            ' The invariant culture keeps the date text independent of the thread's culture.
            ' Seconds are kept here, so a start of 14:30:15 only matches a stored 14:30:15, not
            ' 14:30:00.
            lSQL = lSQL & " AND DATAINIZIO = '" & DataInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            lSQL = lSQL & " AND DATAFINE = '" & DataFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

            Dim oDBCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                oDBCommand = New OdbcCommand(lSQL, DBData)
            Else
                oDBCommand = New OdbcCommand(lSQL, DBData, DBDataTran)
            End If

            ' With no matching row ExecuteScalar returns Nothing, and CInt(Nothing) is 0. With
            ' several matches only the first row's value is used.
            Dim ris As Integer = CInt(oDBCommand.ExecuteScalar())
            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to find the key of a holiday row, a festivity giustificativo, an
    ''' overlapping giustificativo or a stamp row for the given interval. Returns Integer.MinValue
    ''' on failure.
    ''' </summary>
    Public Function RecuperaGiustifDaDipendenteDate(ByVal Dipendente As String, _
                                                     ByVal DataInizio As Date, _
                                                     ByVal DataFine As Date, _
                                                     ByVal CheckFerie As Boolean, _
                                                     ByVal CheckFestiv As Boolean, _
                                                     ByVal CheckGiustif As Boolean
                                                    ) As Integer
        Dim DBData As New OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaGiustifDaDipendenteDate = RecuperaGiustifDaDipendenteDate(DBData, Nothing, Dipendente, DataInizio, DataFine, CheckFerie, CheckFestiv, CheckGiustif)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Integer.MinValue

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs the lookup on the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaGiustifDaDipendenteDate(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                    ByVal Dipendente As String, _
                                                    ByVal DataInizio As Date, _
                                                    ByVal DataFine As Date, _
                                                    ByVal CheckFerie As Boolean, _
                                                    ByVal CheckFestiv As Boolean, _
                                                    ByVal CheckGiustif As Boolean) As Integer


        Try
            RecuperaGiustifDaDipendenteDate = RecuperaGiustifDaDipendenteDate(DBData, Nothing, Dipendente, DataInizio, DataFine, CheckFerie, CheckFestiv, CheckGiustif)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Integer.MinValue
        End Try
    End Function


    ''' <summary>
    ''' Picks one source table from the flags and returns the matching key. It returns 0 when
    ''' nothing matches and Integer.MinValue on error, so -1 is not used as the error value here.
    ''' </summary>
    Public Function RecuperaGiustifDaDipendenteDate(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                    ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                    ByVal Dipendente As String, _
                                                    ByVal DataInizio As Date, _
                                                    ByVal DataFine As Date, _
                                                    ByVal CheckFerie As Boolean, _
                                                    ByVal CheckFestiv As Boolean, _
                                                    ByVal CheckGiustif As Boolean
                                                   ) As Integer


        Try
            Dim lSQL As String = ""

            ' Seconds are forced to 00 in both bounds, so an input of 10:15:42 is written as
            ' 10:15:00. Exact matches below therefore only hit rows stored on whole minutes.
            Dim DataInizioString As String = DataInizio.ToString("yyyy-MM-dd HH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
            Dim DataFineString As String = DataFine.ToString("yyyy-MM-dd HH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

            ' The flags are checked in a fixed priority. CheckFerie wins over both others, and
            ' CheckFestiv wins over CheckGiustif. With no flag set, the lookup goes to
            ' dt_timbr_eff.
            If CheckFerie Then
                lSQL = "SELECT COALESCE(KGIUSTIF, 0) FROM dt_ferie_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA= '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
                ' A row with an empty DIPENDENTE matches every employee, so a company-wide holiday
                ' row is found for anyone.
                lSQL = lSQL & " AND (DIPENDENTE = '' OR DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.AllString) & "')"

                lSQL = lSQL & " AND DATAORAINIZIO = '" & DataInizioString & "'"
                lSQL = lSQL & " AND DATAORAFINE = '" & DataFineString & "'"

            ElseIf CheckFestiv OrElse CheckGiustif Then
                lSQL = "SELECT COALESCE(CHIAVE, 0) FROM dt_giustif WHERE (DITTA IS NULL OR DITTA = '' OR DITTA= '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
                lSQL = lSQL & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.AllString) & "'"

                If CheckFestiv Then
                    lSQL = lSQL & " AND DATAINIZIO = '" & DataInizioString & "'"
                    lSQL = lSQL & " AND DATAFINE = '" & DataFineString & "'"
                    ' Festivity rows need the exact start and end and ORIGINE equal to
                    ' OrigineGiustif.Festivita.
                    lSQL = lSQL & " AND ORIGINE = " & OrigineGiustif.Festivita
                ElseIf CheckGiustif Then
                    ' The four BETWEEN tests together catch any overlap. The stored interval may
                    ' start or end inside the requested one, or contain either requested endpoint.
                    ' For a request of 09:00 to 11:00, a stored 10:00 to 12:00 matches on its
                    ' start, and a stored 08:00 to 13:00 matches because it contains 09:00.
                    ' Touching endpoints also match, because BETWEEN is inclusive.
                    lSQL &= " AND ("
                    lSQL = lSQL & "    (DATAINIZIO BETWEEN '" & DataInizioString & "' AND '" & DataFineString & "')"
                    lSQL = lSQL & " OR (DATAFINE BETWEEN '" & DataInizioString & "' AND '" & DataFineString & "')"
                    lSQL = lSQL & " OR ('" & DataInizioString & "' BETWEEN  DATAINIZIO AND DATAFINE)"
                    lSQL = lSQL & " OR ('" & DataFineString & "' BETWEEN  DATAINIZIO AND DATAFINE)"
                    lSQL &= " )"
                    ' Only the three listed origins count for the overlap check, so festivity
                    ' giustificativi are not returned by this branch.
                    lSQL = lSQL & " AND ORIGINE IN (" & OrigineGiustif.CartellinoNormale & "," & OrigineGiustif.PartiMancanti & "," & OrigineGiustif.SospesoCumulativo & ")"
                End If
            Else
                ' Same lookup as RecuperaChiaveGiustif, except that seconds are zeroed here.
                lSQL = "SELECT COALESCE(KGIUSTIF, 0) FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA= '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
                lSQL = lSQL & " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, MatchType.AllString) & "'"

                lSQL = lSQL & " AND DATAINIZIO = '" & DataInizioString & "'"
                lSQL = lSQL & " AND DATAFINE = '" & DataFineString & "'"
            End If

            Dim oDBCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                oDBCommand = New OdbcCommand(lSQL, DBData)
            Else
                oDBCommand = New OdbcCommand(lSQL, DBData, DBDataTran)
            End If

            ' No row or a null key gives 0, and with several matches the first row's key is used.
            Dim Ris As Integer = CInt(oDBCommand.ExecuteScalar())
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Integer.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated list into canonical integers for an IN clause. For example, " 3, 07
    ''' ,12" becomes "3,7,12". Any token that is not an integer throws ArgumentException, including
    ''' the empty token in "3,,4".
    ''' </summary>
    Private Function ElencoTipiGiustNumerici(ByVal FiltraTipiGiust As String) As String
        Dim Tipi As New Generic.List(Of String)
        For Each Tipo As String In (FiltraTipiGiust & "").Trim.Split(","c)
            Dim Valore As Integer
            If Not Integer.TryParse(Tipo.Trim, Valore) Then Throw New ArgumentException("FiltraTipiGiust")
            Tipi.Add(Valore.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", Tipi)
    End Function

    ''' <summary>
    ''' Lets through only a list of column names, each optionally followed by ASC or DESC, in any
    ''' letter case. "DATAINIZIO desc, t.GIORNOLAV" passes, while "DATAINIZIO DESC GIORNOLAV" throws
    ''' because a comma must come before the next column. The trimmed text is returned unchanged.
    ''' </summary>
    Private Function ClausolaOrdinamentoColonne(ByVal OrderBy As String) As String
        Dim Clausola As String = (OrderBy & "").Trim
        If Not Regex.IsMatch(Clausola, "^[A-Za-z_][A-Za-z0-9_.]*(\s+(ASC|DESC))?(\s*,\s*[A-Za-z_][A-Za-z0-9_.]*(\s+(ASC|DESC))?)*$", RegexOptions.IgnoreCase) Then Throw New ArgumentException("OrderBy")
        Return Clausola
    End Function
#End Region


End Class
