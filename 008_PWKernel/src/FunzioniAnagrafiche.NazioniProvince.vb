' Loads country and province records from the company database over ODBC and turns each row into a
' Nazione or Provincia object. Each public lookup comes in three overloads: one opens and closes
' its own connection from Login.DBAziendaString, one takes an open connection and passes no
' transaction, and the fullest builds the command and enlists it in the transaction when one is
' given. The full versions load the result into a DataTable, read it back through a data reader,
' and hand each row to a private filler. Any exception is logged with Login.Utente and becomes a
' Nothing return, so callers must test for Nothing rather than catch.
Imports System.Data.Odbc

Partial Public Class FunzioniAnagrafiche

#Region "Nazioni"

    ''' <summary>
    ''' RIEMPIE LA STRUTTURA DATI PER LE NAZIONI DAL DATA READER
    ''' </summary>
    ''' <param name="DBRead">READER DAL DB</param>
    ''' <returns>STRUTTURA DNAZIONI</returns>
    Private Function RiempiStrutturaNazione(ByVal DBRead As System.Data.IDataReader) As Nazione
        ' Appending & "" turns a DBNull column into an empty string instead of failing. CODICE and
        ' UE get no such guard, so a null or unparsable code sends the row to the catch and the
        ' caller receives Nothing.
        Try
            Dim Sottoconto As New Nazione
            With Sottoconto
                ' Integer.Parse accepts surrounding blanks, so " 12 " gives 12. Text such as "IT"
                ' throws and ends in the catch below.
                .Codice = Integer.Parse(DBRead("CODICE"))
                .Descrizione = DBRead("DESCRIZIONE") & ""
                .DescrizioneLunga = DBRead("DESCRIZIONELUNGA") & ""
                .Capitale = DBRead("CAPITALE") & ""
                .CodiceValuta = DBRead("CODICEVALUTA") & ""
                .NomeValuta = DBRead("NOMEVALUTA") & ""
                .CodiceLingua = DBRead("CODICELINGUA") & ""
                .NomeLingua = DBRead("NOMELINGUA") & ""
                .UE = DBRead("UE")

                .PrefissoNazione2 = DBRead("PREFISSONAZIONE2") & ""

                .ISO3166 = DBRead("ISO3166") & ""
                .continente = DBRead("CODICECONTINENTE") & ""
                .areaGeo = DBRead("CODICEAREA") & ""
                .IvaDefault = DBRead("IVADEFAULT") & ""
            End With
            Return Sottoconto
        Catch ex As Exception
            ' A failing row yields Nothing, not a partly filled object. The loops that call this
            ' filler receive that Nothing as the current result.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The Finally closes the connection even when the nested call throws. After the explicit Close
    ''' on success, its State check makes it do nothing.
    ''' </summary>
    Public Function RecuperaNazione(ByVal Codice As Integer) As Nazione
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As Nazione
            ris = RecuperaNazione(DBData, Nothing, Codice)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaNazione(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As Integer) As Nazione
        Try
            Return RecuperaNazione(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty Nazione when no row matches and Nothing only after an error, so callers can
    ''' tell "not found" from "failed".
    ''' </summary>
    Public Function RecuperaNazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal Codice As Integer) As Nazione
        Try

            Dim ris As New Nazione
            Dim SQLString As String
            ' Codice is an Integer, so concatenation always puts a plain number into the query.
            ' For example, 380 gives "WHERE CODICE=380".
            SQLString = "SELECT * FROM vl_nazioni WHERE CODICE=" & Codice
            Dim DBCommand As Odbc.OdbcCommand = Nothing
            ' An OdbcCommand on a connection with a pending local transaction must carry that
            ' transaction or it fails when executed. The branch therefore enlists it only when a
            ' transaction is passed.
            If DBTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBTran)
            Else
                DBCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            End If

            ' Fill loads every matching row into memory. CreateDataReader then walks that copy, so
            ' mapping no longer needs the connection.
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTable As New DataTable
            DBAdapter.Fill(DTable)

            Dim DBRead As System.Data.IDataReader
            DBRead = DTable.CreateDataReader

            ' If several rows share the code, each overwrites the previous one and the last row
            ' read is returned.
            Do While DBRead.Read
                ris = RiempiStrutturaNazione(DBRead)
            Loop
            DBRead.Close()

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as the code lookup above, for a lookup by the PREFISSONAZIONE2
    ''' column.
    ''' </summary>
    Public Function RecuperaNazioneDaPrefisso2(ByVal Prefisso As String) As Nazione
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As Nazione = RecuperaNazioneDaPrefisso2(DBData, Prefisso)
            DBData.Close()

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaNazioneDaPrefisso2(ByRef DBData As Odbc.OdbcConnection, ByVal Prefisso As String) As Nazione
        Try
            Return RecuperaNazioneDaPrefisso2(DBData, Nothing, Prefisso)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaNazioneDaPrefisso2(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Prefisso As String) As Nazione
        Try
            Dim SQLString As String
            ' Only rows with a null or empty STATO take part. LIKE lets any wildcard in the prefix
            ' match several rows, and ORDER BY CODICE makes the lowest code come first.
            SQLString = "SELECT * FROM vl_nazioni WHERE (STATO IS NULL OR STATO = '') " &
                "AND PREFISSONAZIONE2 LIKE '" & Utility.ValidateString(Prefisso, 4) & "' " &
                "ORDER BY CODICE ASC"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            Else
                DBCommand = New Odbc.OdbcCommand(SQLString, DBData)
            End If

            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTable As New DataTable
            DBAdapter.Fill(DTable)

            Dim DBRead As System.Data.IDataReader = DTable.CreateDataReader
            ' Starts as an empty Nazione, so an empty result returns an object with default fields
            ' rather than Nothing.
            Dim Nazione As New Nazione
            Do While DBRead.Read
                Nazione = RiempiStrutturaNazione(DBRead)
                ' Stops at the first row with a positive code. With codes 0, 5 and 7 in that
                ' order, the loop returns 5. If no code is above zero, the last row read is
                ' returned. If the filler returned Nothing, reading Codice throws and the outer
                ' catch returns Nothing.
                If Nazione.Codice > 0 Then Exit Do
            Loop
            DBRead.Close()

            Return Nazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes no transaction, so the command is created on the connection alone.
    ''' </summary>
    Public Function RecuperaNazioneDaISO3166(ByRef DBData As Odbc.OdbcConnection, ByVal ISO As String) As Nazione
        Try
            Return RecuperaNazioneDaISO3166(DBData, Nothing, ISO)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNazioneDaISO3166(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ISO As String) As Nazione
        Try
            Dim SQLString As String
            ' Same filter and ordering as the prefix lookup, applied to the ISO3166 column, so the
            ' lowest positive code among active rows wins.
            SQLString = "SELECT * FROM vl_nazioni WHERE (STATO IS NULL OR STATO = '') " &
                "AND ISO3166 LIKE '" & Utility.ValidateString(ISO, 4) & "' " &
                "ORDER BY CODICE ASC"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            Else
                DBCommand = New Odbc.OdbcCommand(SQLString, DBData)
            End If

            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTable As New DataTable
            DBAdapter.Fill(DTable)

            Dim DBRead As System.Data.IDataReader = DTable.CreateDataReader
            ' Empty Nazione when nothing matches. The loop below follows the same
            ' first-positive-code rule as the prefix lookup.
            Dim Nazione As New Nazione
            Do While DBRead.Read
                Nazione = RiempiStrutturaNazione(DBRead)
                If Nazione.Codice > 0 Then Exit Do
            Loop
            DBRead.Close()

            Return Nazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' RECUPERA L'HASHTABLE DELLE NAZIONI
    ''' </summary>
    Public Function RecuperaHashNazioni() As SortedList
        ' Opens its own connection and closes it in every path, returning Nothing if the open or
        ' the load fails.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As SortedList
            ris = RecuperaHashNazioni(DBData, Nothing)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' RECUPERA L'HASHTABLE DELLE NAZIONI
    ''' </summary>
    Public Function RecuperaHashNazioni(ByRef DBdata As Odbc.OdbcConnection) As SortedList
        ' Passes no transaction, so the command is created on the connection alone.
        Try
            Return RecuperaHashNazioni(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashNazioni(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction) As SortedList
        Try
            ' SortedList keeps its entries ordered by key, so iteration follows the CODICE values
            ' rather than the database row order.
            Dim ris As New SortedList
            Dim SQLstring As String = "SELECT * FROM vl_nazioni"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQLstring, DBdata, DBTran)
            Else
                DBCommand = New Odbc.OdbcCommand(SQLstring, DBdata)
            End If

            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTable As New DataTable
            DBAdapter.Fill(DTable)

            Dim DBRead As System.Data.IDataReader = DTable.CreateDataReader

            Do While DBRead.Read
                ' Rows with a blank code are skipped. The key is the raw column value, not the
                ' parsed Integer. SortedList.Add throws on a duplicate key, which makes the whole
                ' method return Nothing instead of a partial list.
                If (DBRead("CODICE") & "").TRIM <> "" Then ris.Add(DBRead("CODICE"), RiempiStrutturaNazione(DBRead))
            Loop
            DBRead.Close()

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaPrefissiNazione() As ArrayList
        ' Opens its own connection and closes it in every path, returning Nothing on failure.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As ArrayList
            ris = RecuperaPrefissiNazione(DBData, Nothing)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes no transaction, so the command is created on the connection alone.
    ''' </summary>
    Public Function RecuperaPrefissiNazione(ByRef DBdata As Odbc.OdbcConnection) As ArrayList
        Try
            Return RecuperaPrefissiNazione(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaPrefissiNazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction) As ArrayList
        Try
            Dim ris As New ArrayList
            ' NULL prefixes drop out too, because NULL<>'' is never true in SQL. There is no ORDER
            ' BY, so list order follows whatever order the database returns.
            Dim SQLstring As String = "SELECT DISTINCT PREFISSONAZIONE2 FROM vl_nazioni WHERE PREFISSONAZIONE2<>'' "

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQLstring, DBdata, DBTran)
            Else
                DBCommand = New Odbc.OdbcCommand(SQLstring, DBdata)
            End If

            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTable As New DataTable
            DBAdapter.Fill(DTable)

            Dim DBRead As System.Data.IDataReader = DTable.CreateDataReader

            Do While DBRead.Read
                ' The Contains check runs on the trimmed text, so values that DISTINCT kept apart
                ' only by surrounding blanks, such as "39" and " 39", end up as one entry.
                If Not ris.Contains((DBRead("PREFISSONAZIONE2") & "").trim) Then
                    ris.Add((DBRead("PREFISSONAZIONE2") & "").trim)
                End If
            Loop
            DBRead.Close()

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaHashISONazioni() As Generic.Dictionary(Of String, Nazione)
        ' Opens its own connection and closes it in every path, returning Nothing on failure.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As Generic.Dictionary(Of String, Nazione)
            ris = RecuperaHashISONazioni(DBData, Nothing)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes no transaction through to the reader helper.
    ''' </summary>
    Public Function RecuperaHashISONazioni(ByRef DBData As Odbc.OdbcConnection) As Generic.Dictionary(Of String, Nazione)
        Try
            Return RecuperaHashISONazioni(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashISONazioni(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Generic.Dictionary(Of String, Nazione)
        Try
            Dim SQLString As String = "SELECT * FROM vl_nazioni"

            ' Reads through Utility.GetIDataReader instead of the DataTable pattern. A Nothing
            ' reader is turned into an exception so the log records the failing query text.
            Dim DBRead As System.Data.IDataReader = Utility.GetIDataReader(DBData, DBDataTran, SQLString)
            If DBRead Is Nothing Then Throw New Exception("er_GetIDataReader " & SQLString)

            Dim ris As New Generic.Dictionary(Of String, Nazione)
            Do While DBRead.Read
                ' Rows without an ISO3166 code are skipped, so only countries with a code can be
                ' looked up this way.
                If DBRead("ISO3166") & "" <> "" Then
                    ' Unlike the SortedList build above, a repeated ISO code does not fail: the
                    ' first row read keeps the key and later ones are ignored. The default string
                    ' comparer is case sensitive, so "it" and "IT" become separate keys.
                    If Not ris.ContainsKey(DBRead("ISO3166")) Then
                        ris.Add(DBRead("ISO3166"), RiempiStrutturaNazione(DBRead))
                    End If
                End If
            Loop
            DBRead.Close()

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "PROVINCE"

    ''' <summary>
    ''' RIEMPIE LA STRUTTURA DATI PER LE PROVINCE DAL DATA READER
    ''' </summary>
    ''' <param name="DBRead">READER DAL DB</param>
    ''' <returns>STRUTTURA DELLE PROVINCE</returns>
    Private Function RiempiStrutturaProvincia(ByVal DBRead As System.Data.IDataReader) As Provincia
        ' Unlike the country filler, columns are copied without appending "". A null column
        ' therefore reaches the property as DBNull, and if that conversion throws, the row maps to
        ' Nothing.
        Try
            Dim Sottoconto As New Provincia
            With Sottoconto
                .Codice = DBRead("CODICE")
                .Descrizione = DBRead("DESCRIZIONE")
                .Regione = DBRead("CODICEREGIONE")
                .QuadroVa = DBRead("QUADROVA")
            End With
            Return Sottoconto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' RECUPERA UNA PROVINERA DAL CODICE
    ''' </summary>
    ''' <param name="Codice">CODICE</param>
    ''' <returns>STRTTURA PROVINCE</returns>
    Public Function RecuperaProvincia(ByVal Codice As String) As Provincia
        ' Opens its own connection and closes it in every path, returning Nothing on failure.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As Provincia
            ris = RecuperaProvincia(DBData, Nothing, Codice)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes no transaction, so the command is created on the connection alone.
    ''' </summary>
    Public Function RecuperaProvincia(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As Provincia
        Try
            Return RecuperaProvincia(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaProvincia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal Codice As String) As Provincia
        Try
            ' An empty Provincia is returned when no row matches. Nothing signals an error only.
            Dim ris As New Provincia
            Dim SQLString As String
            ' Matches provinces shared by all companies, where DITTA is null or empty, as well as
            ' those of the current company.
            SQLString = "SELECT * FROM an_province WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE=?"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQLString, DBdata, DBTran)
            Else
                DBCommand = New Odbc.OdbcCommand(SQLString, DBdata)
            End If
            ' ODBC binds ? markers by position and ignores the names. These two parameters must
            ' stay in the same order as the markers: company first, then code.
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' & "" turns a Nothing code into an empty string, so the query looks for an empty
            ' CODICE instead of binding a null.
            DBCommand.Parameters.AddWithValue("CODICE", Codice & "")

            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DTable As New DataTable
            DBAdapter.Fill(DTable)

            Dim DBRead As System.Data.IDataReader
            DBRead = DTable.CreateDataReader

            ' When both a shared row and a company row match, the one read last wins. Without an
            ' ORDER BY, which one that is depends on the database.
            Do While DBRead.Read
                ris = RiempiStrutturaProvincia(DBRead)
            Loop
            DBRead.Close()

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' RECUPERA LA TABELLA DELLE PROVINCE
    ''' </summary>
    ''' <returns>ASTABLE PROVINCE</returns>
    Public Function RecuperaHashProvince() As Generic.Dictionary(Of String, Provincia)
        ' Opens its own connection, delegates the load, and closes the connection in every path,
        ' returning Nothing on failure.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ris As Generic.Dictionary(Of String, Provincia)
            ris = RecuperaHashProvince(DBData, Nothing)
            DBData.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' RECUPERA LA TABELLA DELLE PROVINCE
    ''' </summary>
    ''' <returns>ASTABLE PROVINCE</returns>
    Public Function RecuperaHashProvince(ByRef DBdata As Odbc.OdbcConnection) As Generic.Dictionary(Of String, Provincia)
        ' Delegates with no transaction to the overload that builds the dictionary, and logs any
        ' failure as Nothing.
        Try
            Return RecuperaHashProvince(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
