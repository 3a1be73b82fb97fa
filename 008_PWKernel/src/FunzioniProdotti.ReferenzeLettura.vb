' Reads product reference rows from the an_prod_ref table over ODBC and turns each row into a
' ReferenzaProdotto through RiempiStrutturaReferenzaProdotto. Apart from RecuperaReferenza, each
' lookup comes in three overloads. One opens its own connection from Login.DBAziendaString, one
' borrows a caller's open connection without a transaction, and one takes a connection plus an
' optional transaction and runs the query. Every query keeps rows whose DITTA is null, empty or
' equal to Login.Azienda, which is bound as the single positional ODBC parameter, while the other
' filters are concatenated into the SQL text. Results are buffered in a DataTable and read back
' through an IDataReader, and any exception is logged with Login.Utente and becomes Nothing.
Imports System.Data.Odbc

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Ritorna l'oggetto ReferenzaProdotto con Codice Referenza specificato, ed eventuale codice elemento in accordo con le date (la ricerca è fatta in cascata dal codice elemento pieno se presente a vuoto)
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="DBdataTran">Eventuale transazione attiva. Se non ci sono transazioni: NULL</param>
    Public Function RecuperaReferenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceElemento As String, ByVal ValiditaDa As Integer, ByVal ValiditaAl As Integer) As ReferenzaProdotto
        ' Looks up in two passes: first the row for the exact CodiceElemento, then, only when that
        ' finds nothing, the row with an empty element code, so a product-wide reference acts as
        ' the fallback for element-specific ones.
        Try
            ' Starts as an empty object, which is what the caller gets back when neither pass
            ' finds a row; Nothing is returned only on an exception.
            Dim RefTrovata As New ReferenzaProdotto

            Dim strSQL As String
            strSQL = "SELECT * FROM an_prod_ref"
            ' The ? is an ODBC positional marker filled by the one parameter added below; rows
            ' with a null or empty DITTA are shared across companies and always qualify alongside
            ' the current company's rows.
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strSQL = strSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
            strSQL = strSQL & " AND CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento) & "'"
            ' The row's validity range must enclose the requested one: for ValiditaDa 120 and
            ' ValiditaAl 150, a row valid from 100 to 200 matches, while one from 130 to 200 does
            ' not because 130 > 120. Unlike the list methods, zero is not treated as "no date
            ' filter" here, and the STATO column is not checked.
            strSQL = strSQL & " AND VALIDITADA<=" & ValiditaDa
            strSQL = strSQL & " AND VALIDITAA>=" & ValiditaAl
            Dim cmd As OdbcCommand = Nothing
            ' With a pending transaction the command has to be enlisted in it, because an ODBC
            ' command on a connection with an open transaction fails to execute when it is not
            ' given that transaction.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, so the name @DITTA is only a label; a Nothing
            ' company is replaced with an empty string, which then matches only rows whose DITTA
            ' is null or empty.
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            ' The table is filled in full before reading, so the row count can decide whether the
            ' fallback pass is needed.
            If dt.Rows.Count > 0 Then
                Dim reader As IDataReader
                reader = dt.CreateDataReader
                While reader.Read
                    ' Only the first row is kept; there is no ORDER BY, so when several rows
                    ' match, which one comes first depends on the order the database returns them.
                    RefTrovata = RiempiStrutturaReferenzaProdotto(reader)
                    Exit While
                End While
                reader.Close()
            Else
                'Cerco eventuale riga senza codice elemento
                strSQL = "SELECT * FROM an_prod_ref"
                strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                strSQL = strSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
                ' Same company, product and date filters as the first pass, with the element code
                ' forced to empty.
                strSQL = strSQL & " AND CODICEELEMENTO=''"
                strSQL = strSQL & " AND VALIDITADA<=" & ValiditaDa
                strSQL = strSQL & " AND VALIDITAA>=" & ValiditaAl
                If DBdataTran Is Nothing Then
                    cmd = New OdbcCommand(strSQL, DBdata)
                Else
                    cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
                End If
                cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                da = New Odbc.OdbcDataAdapter(cmd)
                dt = New DataTable
                da.Fill(dt)

                ' If this pass also returns no rows, the loop body never runs and RefTrovata stays
                ' the empty object created at the start.
                Dim reader As IDataReader
                reader = dt.CreateDataReader
                While reader.Read
                    RefTrovata = RiempiStrutturaReferenzaProdotto(reader)
                    Exit While
                End While
                reader.Close()
            End If

            Return RefTrovata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing here, while the no-match path returns an empty object, lets
            ' callers tell a failed query apart from a missing reference.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per il prodotto generico
    ''' </summary>
    Public Function RecuperaListaReferenzeProdotto(ByVal CodiceProdotto As String, ByVal DataValidita As Integer) As ArrayList
        Dim Collection As ArrayList

        Dim DBData As New OdbcConnection()
        Try
            ' Self-contained overload: it opens a connection of its own on the company database,
            ' delegates to the transaction-aware overload with no transaction, and closes the
            ' connection before returning.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The inner overload catches its own errors and returns Nothing, so a failed query
            ' reaches the caller as Nothing rather than as an exception.
            Collection = RecuperaListaReferenzeProdotto(DBData, Nothing, CodiceProdotto, DataValidita)

            DBData.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per il prodotto generico
    ''' </summary>
    Public Function RecuperaListaReferenzeProdotto(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal DataValidita As Integer) As ArrayList
        Try
            Dim Collection As ArrayList

            ' The caller's connection must already be open; it is neither opened nor closed here,
            ' and Nothing is passed as the transaction.
            Collection = RecuperaListaReferenzeProdotto(DBdata, Nothing, CodiceProdotto, DataValidita)

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per Codice Prodotto generico
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="DBdataTran">Eventuale transazione attiva. Se non ci sono transazioni: NULL</param>
    Public Function RecuperaListaReferenzeProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal DataValidita As Integer) As ArrayList
        Try
            Dim Collection As New ArrayList

            Dim strSQL As String
            strSQL = "SELECT * FROM an_prod_ref"
            ' Unlike RecuperaReferenza, the list queries also drop rows whose STATO is set,
            ' keeping only those where STATO is null or empty.
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL = strSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
            ' A DataValidita of zero means no date filter, so every reference of the product is
            ' returned whatever its period. Otherwise the single value must fall inside the row's
            ' range, inclusive at both ends: 150 matches a row valid from 100 to 200, and so do
            ' 100 and 200.
            If DataValidita <> 0 Then
                strSQL = strSQL & " AND VALIDITADA<=" & DataValidita & " AND VALIDITAA>=" & DataValidita
            End If
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim reader As IDataReader
            ' Rows are handed to RiempiStrutturaReferenzaProdotto through an IDataReader over the
            ' buffered table, in the table's own row order.
            reader = dt.CreateDataReader
            While reader.Read
                ' Each matching row adds one object, so no rows gives an empty list rather than
                ' Nothing, and callers can tell "none found" from an error.
                Collection.Add(RiempiStrutturaReferenzaProdotto(reader))
            End While
            reader.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per le entità elencate stringa
    ''' </summary>
    Public Function RecuperaListaReferenzeProdottoEntita(ByVal CodiceProdotto As String, ByVal ElencoCodEntita As String, ByVal DataValidita As Integer) As ArrayList
        Dim Collection As ArrayList

        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Delegates with no transaction; the connection opened above is closed only after the
            ' inner call has returned.
            Collection = RecuperaListaReferenzeProdottoEntita(DBData, Nothing, CodiceProdotto, ElencoCodEntita, DataValidita)

            DBData.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per le entità elencate stringa
    ''' </summary>
    Public Function RecuperaListaReferenzeProdottoEntita(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal ElencoCodEntita As String, ByVal DataValidita As Integer) As ArrayList
        Try
            Dim Collection As ArrayList

            ' Borrows the caller's already open connection without a transaction and leaves it
            ' open.
            Collection = RecuperaListaReferenzeProdottoEntita(DBdata, Nothing, CodiceProdotto, ElencoCodEntita, DataValidita)

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per le entità elencate stringa
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="DBdataTran">Eventuale transazione attiva. Se non ci sono transazioni: NULL</param>
    Public Function RecuperaListaReferenzeProdottoEntita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, _
                                                         ByVal ElencoCodEntita As String, ByVal DataValidita As Integer) As ArrayList
        Try
            Dim Collection As New ArrayList

            Dim strSQL As String
            strSQL = "SELECT * FROM an_prod_ref"
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL = strSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
            ' ElencoCodEntita is a comma-separated list, turned into an IN list by replacing each
            ' comma with quote-comma-quote, so "A,B" becomes IN('A','B'). Spaces are not trimmed,
            ' so "A, B" yields ' B' with a leading space. An empty list yields IN(''), which
            ' matches only rows with an empty element code. The replacement runs after
            ' ValidateString, so the quotes it adds do not pass through it.
            strSQL = strSQL & " AND CODICEELEMENTO IN('" & Utility.ValidateString(ElencoCodEntita).Replace(",", "','") & "')"
            ' Same rule as the other lists: zero skips the date condition entirely.
            If DataValidita <> 0 Then
                strSQL = strSQL & " AND VALIDITADA<=" & DataValidita & " AND VALIDITAA>=" & DataValidita
            End If
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim reader As IDataReader
            reader = dt.CreateDataReader
            While reader.Read
                Collection.Add(RiempiStrutturaReferenzaProdotto(reader))
            End While
            reader.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per Codice Prodotto generico
    ''' </summary>
    Public Function RecuperaListaReferenzeProdottoEntitaTipo(ByVal CodiceProdotto As String, ByVal codEntita As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer, Optional ByVal OrderBy As String = "") As ArrayList
        Dim Collection As ArrayList

        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Opens and closes its own connection around the transaction-aware overload,
            ' forwarding OrderBy unchanged.
            Collection = RecuperaListaReferenzeProdottoEntitaTipo(DBData, Nothing, CodiceProdotto, codEntita, TipoRef, DataValidita, OrderBy)

            DBData.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per Codice Prodotto generico
    ''' </summary>
    Public Function RecuperaListaReferenzeProdottoEntitaTipo(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal codEntita As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer, Optional ByVal OrderBy As String = "") As ArrayList
        Try
            Dim Collection As ArrayList

            ' Uses the caller's open connection with no transaction, forwarding OrderBy unchanged.
            Collection = RecuperaListaReferenzeProdottoEntitaTipo(DBdata, Nothing, CodiceProdotto, codEntita, TipoRef, DataValidita, OrderBy)

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per Codice Prodotto generico
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="DBdataTran">Eventuale transazione attiva. Se non ci sono transazioni: NULL</param>
    Public Function RecuperaListaReferenzeProdottoEntitaTipo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal codEntita As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer, Optional ByVal OrderBy As String = "") As ArrayList
        Try
            Dim Collection As New ArrayList

            Dim strSQL As String
            strSQL = "SELECT * FROM an_prod_ref"
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL = strSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
            ' Filters on both the reference type and an exact element code; unlike
            ' RecuperaReferenza, no fallback to an empty element code is tried.
            strSQL = strSQL & " AND TIPOREFERENZA=" & TipoRef
            strSQL = strSQL & " AND CODICEELEMENTO='" & Utility.ValidateString(codEntita) & "'"
            If DataValidita <> 0 Then
                strSQL = strSQL & " AND VALIDITADA<=" & DataValidita & " AND VALIDITAA>=" & DataValidita
            End If
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' Sorting is optional: a Nothing or blank OrderBy keeps the order the database
            ' returned. OrderBy uses DataView.Sort syntax, such as "VALIDITADA DESC" or several
            ' comma-separated columns; an unknown column raises an exception, which is logged and
            ' turns the result into Nothing.
            If (If(OrderBy, "")).Trim <> "" Then
                dt.DefaultView.Sort = OrderBy
                ' ToTable copies the rows in view order; this step is needed because
                ' CreateDataReader reads the table's own row order and would ignore the sort set
                ' on the view.
                dt = dt.DefaultView.ToTable()
            End If

            Dim reader As IDataReader
            reader = dt.CreateDataReader
            While reader.Read
                Collection.Add(RiempiStrutturaReferenzaProdotto(reader))
            End While
            reader.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per Codice Prodotto generico
    ''' </summary>
    Public Function RecuperaListaReferenzeProdottoTipo(ByVal CodiceProdotto As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ArrayList
        Dim Collection As ArrayList

        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Opens and closes its own connection around the transaction-aware overload.
            Collection = RecuperaListaReferenzeProdottoTipo(DBData, Nothing, CodiceProdotto, TipoRef, DataValidita)

            DBData.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per Codice Prodotto generico
    ''' </summary>
    Public Function RecuperaListaReferenzeProdottoTipo(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ArrayList
        Try
            Dim Collection As ArrayList

            ' Delegates with no transaction on the caller's already open connection.
            Collection = RecuperaListaReferenzeProdottoTipo(DBdata, Nothing, CodiceProdotto, TipoRef, DataValidita)

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna una collection di tutte le Referenze prodotto registrate per Codice Prodotto generico
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="DBdataTran">Eventuale transazione attiva. Se non ci sono transazioni: NULL</param>
    Public Function RecuperaListaReferenzeProdottoTipo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ArrayList
        Try
            Dim Collection As New ArrayList

            Dim strSQL As String
            strSQL = "SELECT * FROM an_prod_ref"
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL = strSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
            ' Same as the entity-type list but with no element filter, so rows for every element
            ' code of the product, including the empty one, are returned together.
            strSQL = strSQL & " AND TIPOREFERENZA=" & TipoRef
            If DataValidita <> 0 Then
                strSQL = strSQL & " AND VALIDITADA<=" & DataValidita & " AND VALIDITAA>=" & DataValidita
            End If
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim reader As IDataReader
            reader = dt.CreateDataReader
            While reader.Read
                Collection.Add(RiempiStrutturaReferenzaProdotto(reader))
            End While
            reader.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la referenza prodotto per Prodotto Generico, Entita e Tipo Referenza specifici
    ''' </summary>
    ''' <param name="CodRef">Codice assegnato alla referenza prodotto</param>
    Public Function RecuperaReferenzaProdottoRefEntitaTipo(ByVal CodiceProdotto As String, ByVal CodRef As String, ByVal codEntita As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ReferenzaProdotto
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passes the inner result through unchanged: an empty ReferenzaProdotto when nothing
            ' matches, and Nothing only after an error.
            Dim RefTrovata As ReferenzaProdotto = RecuperaReferenzaProdottoRefEntitaTipo(DBData, Nothing, CodiceProdotto, CodRef, codEntita, TipoRef, DataValidita)

            DBData.Close()

            Return RefTrovata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la referenza prodotto per Prodotto Generico, Entita e Tipo Referenza specifici
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="CodRef">Codice assegnato alla referenza prodotto</param>
    Public Function RecuperaReferenzaProdottoRefEntitaTipo(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal CodRef As String, ByVal codEntita As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ReferenzaProdotto
        Try
            ' Uses the caller's open connection and passes Nothing as the transaction.
            Dim RefTrovata As ReferenzaProdotto = RecuperaReferenzaProdottoRefEntitaTipo(DBdata, Nothing, CodiceProdotto, CodRef, codEntita, TipoRef, DataValidita)

            Return RefTrovata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la referenza prodotto per Prodotto Generico, Entita e Tipo Referenza specifici
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="DBdataTran">Eventuale transazione attiva. Se non ci sono transazioni: NULL</param>
    ''' <param name="CodRef">Codice assegnato alla referenza prodotto</param>
    Public Function RecuperaReferenzaProdottoRefEntitaTipo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodRef As String, ByVal codEntita As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ReferenzaProdotto
        Try
            ' Created up front so that a search with no match returns an empty object instead of
            ' Nothing.
            Dim RefTrovata As New ReferenzaProdotto

            Dim strSQL As String
            strSQL = "SELECT * FROM an_prod_ref"
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL = strSQL & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto) & "'"
            ' Narrowest lookup here: product, reference code, type and element code must all match
            ' exactly, besides the company, STATO and optional date conditions.
            strSQL = strSQL & " AND CODICEREFERENZAPRODOTTO='" & Utility.ValidateString(CodRef) & "'"
            strSQL = strSQL & " AND TIPOREFERENZA=" & TipoRef
            strSQL = strSQL & " AND CODICEELEMENTO='" & Utility.ValidateString(codEntita) & "'"
            If DataValidita <> 0 Then
                strSQL = strSQL & " AND VALIDITADA<=" & DataValidita & " AND VALIDITAA>=" & DataValidita
            End If
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim reader As IDataReader
            reader = dt.CreateDataReader
            While reader.Read
                ' The loop has no Exit While, so when several rows match, each one overwrites the
                ' previous and the last row read is returned; RecuperaReferenza, by contrast,
                ' keeps the first.
                RefTrovata = RiempiStrutturaReferenzaProdotto(reader)
            End While
            reader.Close()

            Return RefTrovata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  Ritorna una collection di tutte le Referenze prodotto registrate per Codice referenza
    ''' </summary>
    ''' <param name="CodRef">Codice assegnato alla referenza prodotto</param>
    Public Function RecuperaListaReferenzeDaCodRefEntitaTipo(ByVal CodRef As String, ByVal codEntita As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ArrayList
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Opens its own connection, delegates without a transaction and closes the connection
            ' after the inner call.
            Dim Collection As ArrayList = RecuperaListaReferenzeDaCodRefEntitaTipo(DBData, Nothing, CodRef, codEntita, TipoRef, DataValidita)

            DBData.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  Ritorna una collection di tutte le Referenze prodotto registrate per Codice referenza
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="CodRef">Codice assegnato alla referenza prodotto</param>
    Public Function RecuperaListaReferenzeDaCodRefEntitaTipo(ByRef DBdata As OdbcConnection, ByVal CodRef As String, ByVal codEntita As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ArrayList
        Try
            ' Uses the caller's open connection and leaves it open.
            Dim Collection As ArrayList = RecuperaListaReferenzeDaCodRefEntitaTipo(DBdata, Nothing, CodRef, codEntita, TipoRef, DataValidita)

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  Ritorna una collection di tutte le Referenze prodotto registrate per Codice referenza
    ''' </summary>
    ''' <param name="DBdata">Puntatore al database</param>
    ''' <param name="DBdataTran">Eventuale transazione attiva. Se non ci sono transazioni: NULL</param>
    ''' <param name="CodRef">Codice assegnato alla referenza prodotto</param>
    Public Function RecuperaListaReferenzeDaCodRefEntitaTipo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodRef As String, ByVal codEntita As String, ByVal TipoRef As TipoReferenza, ByVal DataValidita As Integer) As ArrayList
        Try
            Dim Collection As New ArrayList

            Dim strSQL As String
            strSQL = "SELECT * FROM an_prod_ref"
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' There is no CODICEPRODOTTO condition, so one list can hold rows of several products
            ' that share this reference code, type and element code.
            strSQL = strSQL & " AND CODICEREFERENZAPRODOTTO='" & Utility.ValidateString(CodRef) & "'"
            strSQL = strSQL & " AND TIPOREFERENZA=" & TipoRef
            strSQL = strSQL & " AND CODICEELEMENTO='" & Utility.ValidateString(codEntita) & "'"
            If DataValidita <> 0 Then
                strSQL = strSQL & " AND VALIDITADA<=" & DataValidita & " AND VALIDITAA>=" & DataValidita
            End If
            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(strSQL, DBdata)
            Else
                cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            Dim reader As IDataReader
            reader = dt.CreateDataReader
            While reader.Read
                ' An empty list means no match; Nothing is returned only from the catch below.
                Collection.Add(RiempiStrutturaReferenzaProdotto(reader))
            End While
            reader.Close()

            Return Collection
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
