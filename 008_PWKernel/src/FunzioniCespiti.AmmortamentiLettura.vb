' Reads depreciation records from the an_prod_cesp_ammo table and depreciation percentages from
' the an_ces_catco table over ODBC. Matching rows become Ammortamento objects through
' RiempiStrutturaAmmortamento. Most lookups come as a chain of overloads: one opens and closes its
' own connection from Login.DBAziendaString, one takes an open connection, and one takes the
' connection plus an optional transaction and runs the query, with the first two delegating down
' the chain. Every method catches its exceptions and logs them through Utility.LogRecord with
' Login.Utente, then returns Nothing or leaves its ByRef outputs untouched instead of rethrowing.
' When UsaDitta is True, each query also matches rows whose DITTA is null, empty or equal to
' Login.Azienda.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCespiti

#Region "AMMORTAMENTI"
    ''' <summary>
    ''' Delegates with a Nothing transaction, so the worker overload builds a command without one;
    ''' there is no by-key overload that opens its own connection.
    ''' </summary>
    Public Function RecuperaAmmortamento(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Try
            Return RecuperaAmmortamento(DBdata, Nothing, Chiave, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the row with the given CHIAVE, or Nothing when no row matches or an error was
    ''' logged.
    ''' </summary>
    Public Function RecuperaAmmortamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Try
            ' Chiave is an Integer, so only digits and a sign can be concatenated into the text;
            ' for example, Chiave=15 gives "WHERE CHIAVE=15".
            Dim _sqlQuery As String = "SELECT * FROM an_prod_cesp_ammo WHERE CHIAVE=" & Chiave
            If UsaDitta Then
                ' The "?" is an ODBC positional placeholder, filled by the single DITTA parameter
                ' added below, so no other "?" may be placed before it. Rows with null or empty
                ' DITTA count as shared by all companies.
                _sqlQuery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim sqlCommand As OdbcCommand = Nothing
            ' A command that runs on a connection with a pending local transaction must carry that
            ' transaction, so the three-argument constructor is used whenever one is supplied.
            If DBdataTran Is Nothing Then
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata)
            Else
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                ' A Nothing Login.Azienda is bound as an empty string, so the filter then matches
                ' only rows with null or empty DITTA.
                sqlCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If

            Dim sqlDataAdapter As New OdbcDataAdapter(sqlCommand)
            Dim dataTable As New DataTable
            ' Fill opens the connection itself if it is closed and restores the closed state
            ' afterwards.
            sqlDataAdapter.Fill(dataTable)

            Dim myenumerator As System.Collections.IEnumerator = dataTable.Rows.GetEnumerator()
            Dim _Ammortamento As Ammortamento = Nothing
            ' No Exit While here: if several rows match, each is converted and the last one is
            ' returned. With zero rows the result stays Nothing.
            While (myenumerator.MoveNext())
                _Ammortamento = RiempiStrutturaAmmortamento(myenumerator)
            End While

            Return _Ammortamento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, delegates to the transaction overload and closes it. The inner
    ''' call logs its own errors, so this Catch mainly sees failures in setting the connection
    ''' string or opening.
    ''' </summary>
    Public Function RecuperaAmmortamentoDaAmmortamentoOrigine(ByVal ChiaveAmmortamentoOrigine As Integer, ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim x As Ammortamento = RecuperaAmmortamentoDaAmmortamentoOrigine(DBdata, Nothing, ChiaveAmmortamentoOrigine, Anno, UsaDitta)

            DBdata.Close()
            Return x
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            ' Runs on every path, including when Open failed or the inner call returned early, so
            ' the connection is never left open.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same as the own-connection overload, but the caller keeps ownership of the open connection
    ''' and must close it.
    ''' </summary>
    Public Function RecuperaAmmortamentoDaAmmortamentoOrigine(ByRef DBdata As OdbcConnection, ByVal ChiaveAmmortamentoOrigine As Integer, ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Try
            Return RecuperaAmmortamentoDaAmmortamentoOrigine(DBdata, Nothing, ChiaveAmmortamentoOrigine, Anno, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the record derived from a given origin record for one year. There is no ORDER BY,
    ''' so when several rows share the origin and year, which one comes first depends on the
    ''' database.
    ''' </summary>
    Public Function RecuperaAmmortamentoDaAmmortamentoOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAmmortamentoOrigine As Integer, ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Try
            Dim _sqlQuery As String = "SELECT * FROM an_prod_cesp_ammo WHERE CHIAVEAMMOORIGINE=" & ChiaveAmmortamentoOrigine & " AND ANNO=" & Anno

            If UsaDitta Then
                _sqlQuery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim sqlCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata)
            Else
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                sqlCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If

            Dim sqlDataAdapter As New OdbcDataAdapter(sqlCommand)
            Dim dataTable As New DataTable
            sqlDataAdapter.Fill(dataTable)

            Dim myenumerator As System.Collections.IEnumerator = dataTable.Rows.GetEnumerator()
            Dim _Ammortamento As Ammortamento = Nothing
            While (myenumerator.MoveNext())
                _Ammortamento = RiempiStrutturaAmmortamento(myenumerator)
                ' Stops after the first row. This differs from RecuperaAmmortamento, which keeps
                ' the last row.
                Exit While
            End While

            Return _Ammortamento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a private connection for the lookup by invoice cost key and year, and closes it in
    ''' Finally whatever the outcome.
    ''' </summary>
    Public Function RecuperaAmmortamentoDaChiaveCostoFattura(ByVal ChiaveCostoFattura As Integer, ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim x As Ammortamento = RecuperaAmmortamentoDaChiaveCostoFattura(DBdata, Nothing, ChiaveCostoFattura, Anno, UsaDitta)

            DBdata.Close()
            Return x
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAmmortamentoDaChiaveCostoFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveCostoFattura As Integer, ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Try
            Return RecuperaAmmortamentoDaChiaveCostoFattura(DBdata, Nothing, ChiaveCostoFattura, Anno, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the origin lookup, filtered on CHIAVECOSTOFATTURA and ANNO. It returns the
    ''' first matching row or Nothing.
    ''' </summary>
    Public Function RecuperaAmmortamentoDaChiaveCostoFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCostoFattura As Integer, ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Try
            Dim _sqlQuery As String = "SELECT * FROM an_prod_cesp_ammo WHERE CHIAVECOSTOFATTURA=" & ChiaveCostoFattura & " AND ANNO=" & Anno
            If UsaDitta Then
                _sqlQuery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim sqlCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata)
            Else
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                sqlCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If

            Dim sqlDataAdapter As New OdbcDataAdapter(sqlCommand)
            Dim dataTable As New DataTable
            sqlDataAdapter.Fill(dataTable)

            Dim myenumerator As System.Collections.IEnumerator = dataTable.Rows.GetEnumerator()
            Dim _Ammortamento As Ammortamento = Nothing
            While (myenumerator.MoveNext())
                ' Only the first row is converted, even if several rows for the same cost key and
                ' year exist.
                _Ammortamento = RiempiStrutturaAmmortamento(myenumerator)
                Exit While
            End While

            Return _Ammortamento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection for the lookup by grouping key and year, and closes it in
    ''' Finally.
    ''' </summary>
    Public Function RecuperaAmmortamentoDaChiaveRaggruppamento(ByVal ChiaveRaggruppamento As Integer, ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim x As Ammortamento = RecuperaAmmortamentoDaChiaveRaggruppamento(DBdata, Nothing, ChiaveRaggruppamento, Anno, UsaDitta)

            DBdata.Close()
            Return x
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    Public Function RecuperaAmmortamentoDaChiaveRaggruppamento(ByRef DBdata As OdbcConnection, ByVal ChiaveRaggruppamento As Integer, ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Try
            Return RecuperaAmmortamentoDaChiaveRaggruppamento(DBdata, Nothing, ChiaveRaggruppamento, Anno, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Filters on CHIAVERAGGRUPPAMENTO and ANNO. Like the other keyed lookups, the integers go
    ''' straight into the text and only DITTA is bound.
    ''' </summary>
    Public Function RecuperaAmmortamentoDaChiaveRaggruppamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRaggruppamento As Integer, ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Ammortamento
        Try
            Dim _sqlQuery As String = "SELECT * FROM an_prod_cesp_ammo WHERE CHIAVERAGGRUPPAMENTO=" & ChiaveRaggruppamento & " AND ANNO=" & Anno
            If UsaDitta Then
                _sqlQuery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim sqlCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata)
            Else
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                sqlCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If

            Dim sqlDataAdapter As New OdbcDataAdapter(sqlCommand)
            Dim dataTable As New DataTable
            sqlDataAdapter.Fill(dataTable)

            Dim myenumerator As System.Collections.IEnumerator = dataTable.Rows.GetEnumerator()
            Dim _Ammortamento As Ammortamento = Nothing
            While (myenumerator.MoveNext())
                ' The first returned row wins, with no ORDER BY to decide it.
                _Ammortamento = RiempiStrutturaAmmortamento(myenumerator)
                Exit While
            End While

            Return _Ammortamento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Optional Integer parameters defaulting to Nothing are 0 and the Boolean is False, so by
    ''' default the year, cost-key and origin filters are all off and origin rows are excluded only
    ''' if an origin key is given.
    ''' </summary>
    Public Function RecuperaListaAmmortamenti(ByVal Cespite As String, ByVal UsaDitta As Boolean, Optional ByVal Anno As Integer = Nothing, Optional ByVal OperatoreConfrontoAnno As String = "", Optional ByVal ChiaveCostoFattura As Integer = Nothing, Optional ByVal ChiaveAmmoOrigine As Integer = Nothing, Optional ByVal PrelevaOrigine As Boolean = Nothing) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim x As System.Collections.ArrayList = RecuperaListaAmmortamenti(DBdata, Nothing, Cespite, UsaDitta, Anno, OperatoreConfrontoAnno, ChiaveCostoFattura, ChiaveAmmoOrigine, PrelevaOrigine)

            DBdata.Close()
            Return x
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaAmmortamenti(ByRef DBdata As OdbcConnection, ByVal Cespite As String, ByVal UsaDitta As Boolean, Optional ByVal Anno As Integer = Nothing, Optional ByVal OperatoreConfrontoAnno As String = "", Optional ByVal ChiaveCostoFattura As Integer = Nothing, Optional ByVal ChiaveAmmoOrigine As Integer = Nothing, Optional ByVal PrelevaOrigine As Boolean = Nothing) As System.Collections.ArrayList
        Try
            Return RecuperaListaAmmortamenti(DBdata, Nothing, Cespite, UsaDitta, Anno, OperatoreConfrontoAnno, ChiaveCostoFattura, ChiaveAmmoOrigine, PrelevaOrigine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE clause piece by piece. The text holds up to two "?" placeholders, DITTA
    ''' then CESPITE, and the parameters must be added in that same order.
    ''' </summary>
    Public Function RecuperaListaAmmortamenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Cespite As String, ByVal UsaDitta As Boolean, Optional ByVal Anno As Integer = Nothing, Optional ByVal OperatoreConfrontoAnno As String = "", Optional ByVal ChiaveCostoFattura As Integer = Nothing, Optional ByVal ChiaveAmmoOrigine As Integer = Nothing, Optional ByVal PrelevaOrigine As Boolean = Nothing) As System.Collections.ArrayList
        Try
            ' The DITTA clause ends with " AND ", so it can be followed directly by the mandatory
            ' STATO and CESPITE conditions. Every later filter starts with " AND ".
            Dim _sqlQuery As String = "SELECT * FROM  an_prod_cesp_ammo WHERE "

            If UsaDitta Then
                _sqlQuery = _sqlQuery & " (DITTA='' OR DITTA IS NULL OR DITTA=?) AND "
            End If

            ' Only rows with empty or null STATO are returned. The asset code is always required,
            ' and a Nothing Cespite is bound as an empty string.
            _sqlQuery = _sqlQuery & " (STATO='' OR STATO IS NULL) AND CESPITE=?"

            ' The year filter applies only when Anno > 0. OperatoreConfrontoAnno is placed between
            ' ANNO and the number, so it must be a comparison operator, and an empty one means "=".
            ' For example, Anno=2020 with "<=" gives " AND ANNO<=2020".
            If Anno > 0 Then
                _sqlQuery = _sqlQuery & " AND ANNO" & If(OperatoreConfrontoAnno = "", "=", OperatoreConfrontoAnno) & Anno
            End If

            ' Three cases: a positive key matches that key exactly, a negative key selects only
            ' rows with CHIAVECOSTOFATTURA=0, and zero adds no filter. For example, -1 appends "
            ' AND CHIAVECOSTOFATTURA=0".
            If ChiaveCostoFattura > 0 Then
                _sqlQuery = _sqlQuery & " AND CHIAVECOSTOFATTURA=" & ChiaveCostoFattura
            ElseIf ChiaveCostoFattura < 0 Then
                _sqlQuery &= " AND CHIAVECOSTOFATTURA=0"
            End If

            ' With ChiaveAmmoOrigine=40 and PrelevaOrigine False, this returns rows with
            ' CHIAVEAMMOORIGINE=40 except the one whose CHIAVE is 40. PrelevaOrigine has no effect
            ' when the origin key is 0 or negative.
            If ChiaveAmmoOrigine > 0 Then
                _sqlQuery = _sqlQuery & " AND CHIAVEAMMOORIGINE=" & ChiaveAmmoOrigine
                If PrelevaOrigine = False Then
                    _sqlQuery &= " AND CHIAVE<>CHIAVEAMMOORIGINE"
                End If
            End If

            ' The list comes back with the earliest year first. Rows with the same year have no
            ' defined relative order.
            _sqlQuery &= " ORDER BY ANNO ASC"

            Dim sqlCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata)
            Else
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata, DBdataTran)
            End If
            ' Parameter order mirrors placeholder order in the text, with DITTA before CESPITE,
            ' because ODBC binds by position, not by name.
            If UsaDitta Then
                sqlCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If
            sqlCommand.Parameters.AddWithValue("CESPITE", If(Cespite, ""))

            Dim sqlDataAdapter As New OdbcDataAdapter(sqlCommand)
            Dim dataTable As New DataTable
            sqlDataAdapter.Fill(dataTable)

            Dim myenumerator As System.Collections.IEnumerator = dataTable.Rows.GetEnumerator()
            Dim _Ammortamento As Ammortamento = Nothing
            ' No matching rows yield an empty list, while an error yields Nothing. Callers can
            ' tell the two apart.
            Dim _listaAmmortamenti As New System.Collections.ArrayList
            While (myenumerator.MoveNext())
                _Ammortamento = RiempiStrutturaAmmortamento(myenumerator)

                _listaAmmortamenti.Add(_Ammortamento)
            End While

            Return _listaAmmortamenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection for the lookup by KregCont and closes it in Finally.
    ''' </summary>
    Public Function RecuperaListaAmmortamentiDaKregCont(ByVal KregCont As String, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim x As System.Collections.ArrayList = RecuperaListaAmmortamentiDaKregCont(DBdata, Nothing, KregCont, UsaDitta)

            DBdata.Close()
            Return x
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaAmmortamentiDaKregCont(ByRef DBdata As OdbcConnection, ByVal KregCont As String, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Try
            Return RecuperaListaAmmortamentiDaKregCont(DBdata, Nothing, KregCont, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every current record (empty or null STATO) with the given KREGCONT. There is no year
    ''' or key filter, and no ORDER BY, so the list follows database order.
    ''' </summary>
    Public Function RecuperaListaAmmortamentiDaKregCont(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KregCont As String, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Try
            Dim _sqlQuery As String = "SELECT * FROM  an_prod_cesp_ammo WHERE "

            If UsaDitta Then
                _sqlQuery = _sqlQuery & " (DITTA='' OR DITTA IS NULL OR DITTA=?) AND "
            End If

            _sqlQuery = _sqlQuery & " (STATO='' OR STATO IS NULL) AND KREGCONT=?"

            ' Always uses the three-argument constructor. When DBdataTran is Nothing the command
            ' simply has no transaction, the same as the two-argument form used elsewhere.
            Dim sqlCommand As OdbcCommand = New OdbcCommand(_sqlQuery, DBdata, DBdataTran)
            If UsaDitta Then
                sqlCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If
            ' Bound after DITTA to match placeholder order. A Nothing KregCont is bound as an
            ' empty string.
            sqlCommand.Parameters.AddWithValue("KREGCONT", If(KregCont, ""))

            Dim sqlDataAdapter As New OdbcDataAdapter(sqlCommand)
            Dim dataTable As New DataTable
            sqlDataAdapter.Fill(dataTable)

            Dim myenumerator As System.Collections.IEnumerator = dataTable.Rows.GetEnumerator()
            Dim _listaAmmortamenti As New System.Collections.ArrayList
            While (myenumerator.MoveNext())
                _listaAmmortamenti.Add(RiempiStrutturaAmmortamento(myenumerator))
            End While

            Return _listaAmmortamenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

#End Region

#Region "PERCENTUALE AMMORTAMENTO"

    ''' <summary>
    ''' Fills the two ByRef percentages using a private connection. On any failure they keep
    ''' whatever values the caller passed in.
    ''' </summary>
    Public Sub RecuperaPercentualeAmmortamento(ByVal CategoriaContabile As String, ByVal UsaDitta As Boolean, ByRef PercAmmoBase As Decimal, ByRef PercAmmoPrimoAnno As Decimal)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaPercentualeAmmortamento(DBdata, Nothing, CategoriaContabile, UsaDitta, PercAmmoBase, PercAmmoPrimoAnno)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Sub

    Public Sub RecuperaPercentualeAmmortamento(ByRef DBdata As OdbcConnection, ByVal CategoriaContabile As String, ByVal UsaDitta As Boolean, ByRef PercAmmoBase As Decimal, ByRef PercAmmoPrimoAnno As Decimal)
        Try
            ' Passes the caller's connection with a Nothing transaction. The caller owns and
            ' closes the connection.
            RecuperaPercentualeAmmortamento(DBdata, Nothing, CategoriaContabile, UsaDitta, PercAmmoBase, PercAmmoPrimoAnno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Recupera la percentuale di ammortamento base della categoria contabile, OBLIGATORIA 20170808
    ''' </summary>
    Public Sub RecuperaPercentualeAmmortamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CategoriaContabile As String, ByVal UsaDitta As Boolean, ByRef PercAmmoBase As Decimal, ByRef PercAmmoPrimoAnno As Decimal)

        Try
            ' In VB a Nothing string also equals "", so both null and empty categories throw here.
            ' The message is caught just below and logged, and neither output changes.
            If CategoriaContabile = "" Then
                Dim mExStr As String = "er_CategoriaContabile_RecuperaPercentualeAmmortamento"
                Throw New Exception(mExStr)
            End If

            ' The text ends in WHERE and is followed either by the DITTA clause, which ends with "
            ' AND ", or directly by CODICE, so the placeholders are DITTA then CODICE.
            Dim _sqlQuery As String = "SELECT PERCENTUALEAMMORTAMENTO,PERCAMMOPRIMOANNO FROM an_ces_catco WHERE"
            If UsaDitta Then
                _sqlQuery &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
            End If
            _sqlQuery &= " CODICE=?"

            Dim sqlCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata)
            Else
                sqlCommand = New OdbcCommand(_sqlQuery, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                sqlCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If
            ' Bound without a Nothing fallback, since the empty check above has already rejected
            ' Nothing.
            sqlCommand.Parameters.AddWithValue("CODICE", CategoriaContabile)

            Dim sqlDataAdapter As New OdbcDataAdapter(sqlCommand)
            Dim dataTable As New DataTable
            sqlDataAdapter.Fill(dataTable)

            Dim myenumerator As System.Collections.IEnumerator = dataTable.Rows.GetEnumerator()
            Dim _Ammortamento As Ammortamento = Nothing
            ' Each row overwrites both outputs, so the last row wins, and with no row both keep
            ' their incoming values. A DBNull column fails the conversion to Decimal and is
            ' logged. If only the second column is null, PercAmmoBase has already been updated by
            ' then.
            While (myenumerator.MoveNext())
                PercAmmoBase = myenumerator.Current.Item("PERCENTUALEAMMORTAMENTO")
                PercAmmoPrimoAnno = myenumerator.Current.Item("PERCAMMOPRIMOANNO")
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Recupera la percentuale di ammortamento dell'oggetto cespite
    ''' </summary>
    ''' <param name="CodCespite">Obbligatorio, cos? si va a recuperare l'oggetto cespite senza dover ricrearlo</param>
    Public Sub RecuperaPercentualeAmmortamentoDaCespite(ByVal CodCespite As String, ByVal UsaDitta As Boolean, ByRef PercAmmoBase As Decimal, ByRef PercAmmoPrimoAnno As Decimal)
        ' Opens a private connection, resolves the asset and its percentages through the
        ' transaction overload, and closes the connection in Finally.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaPercentualeAmmortamentoDaCespite(DBdata, Nothing, CodCespite, UsaDitta, PercAmmoBase, PercAmmoPrimoAnno)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Sub

    Public Sub RecuperaPercentualeAmmortamentoDaCespite(ByRef DBdata As OdbcConnection, ByVal CodCespite As String, ByVal UsaDitta As Boolean, ByRef PercAmmoBase As Decimal, ByRef PercAmmoPrimoAnno As Decimal)
        Try
            ' Delegates with a Nothing transaction on the caller's open connection.
            RecuperaPercentualeAmmortamentoDaCespite(DBdata, Nothing, CodCespite, UsaDitta, PercAmmoBase, PercAmmoPrimoAnno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Recupera la percentuale di ammortamento dell'oggetto cespite 20170808
    ''' </summary>
    Public Sub RecuperaPercentualeAmmortamentoDaCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodCespite As String, ByVal UsaDitta As Boolean, ByRef PercAmmoBase As Decimal, ByRef PercAmmoPrimoAnno As Decimal)
        Try
            ' Loads the asset on the same connection and transaction so the category read sees
            ' uncommitted changes, then delegates to the overload that takes the loaded object.
            Dim objCespite As Cespite = PrelevaCespite(DBdata, DBdataTran, CodCespite, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            RecuperaPercentualeAmmortamentoDaCespite(DBdata, DBdataTran, objCespite, CodCespite, UsaDitta, PercAmmoBase, PercAmmoPrimoAnno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Recupera la percentuale di ammortamento dell'oggetto cespite 20170808
    ''' </summary>
    ''' <param name="ObjCespite">Deve essere stato precedentemente recuperato con la funzione PrelevaCespite</param>
    Public Sub RecuperaPercentualeAmmortamentoDaCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjCespite As Cespite, ByVal CodCespite As String, ByVal UsaDitta As Boolean, ByRef PercAmmoBase As Decimal, ByRef PercAmmoPrimoAnno As Decimal)
        Try
            ' If PrelevaCespite returned Nothing, this access throws NullReferenceException, which
            ' is logged like the explicit errors. CodCespite is used only in the error messages.
            If ObjCespite.CodiceProdotto = "" Then
                Throw New Exception("FLAGGATO COME CESPITE, MA SENZA DATI CESPITE: " & CodCespite & "_Da RecuperaPercentualeAmmortamentoDaCespite")
            End If
            ' Checked after the product code, so an asset without product data reports that fault
            ' first. Both checks leave the outputs unchanged.
            If ObjCespite.CategoriaContabile = "" Then
                Throw New Exception("IL CESPITE NON HA LA CATEGORIA CONTABILE " & CodCespite & "_Da RecuperaPercentualeAmmortamentoDaCespite")
            End If

            ' The category lookup writes directly into the caller's ByRef variables, since they
            ' are passed on by reference.
            RecuperaPercentualeAmmortamento(DBdata, DBdataTran, ObjCespite.CategoriaContabile, UsaDitta, PercAmmoBase, PercAmmoPrimoAnno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
