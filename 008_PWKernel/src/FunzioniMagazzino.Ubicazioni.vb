' Reads and creates warehouse location rows in table an_maga_ubi for the current company, turning
' each result row into an Ubicazione through RiempiStrutturaUbicazione. Most public operations
' come in three overloads: one opens its own connection from Login.DBAziendaString, one takes an
' already open connection, and both delegate to the one taking a connection plus an optional
' transaction, which builds the query, fills a DataTable and walks its rows. Reads only see rows
' whose DITTA is null, empty or equal to Login.Azienda, so rows without a company are shared by
' all companies. Each method catches its own errors, logs them with Utility.LogRecord and returns
' Nothing, an empty string or False instead of throwing. Writes run inside a transaction that the
' self-connecting overloads begin and then commit or roll back.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Copies one row into a new Ubicazione; the enumerator must already be on a row (after a
    ''' successful MoveNext), because Current is read late-bound as a DataRow and indexed by column
    ''' name. If a column is missing or a value cannot be converted to its property, the error is
    ''' logged and Nothing is returned, so the list-building callers can receive Nothing entries.
    ''' </summary>
    Private Function RiempiStrutturaUbicazione(ByRef RigheDati As System.Collections.IEnumerator) As Ubicazione
        Try
            Return New Ubicazione With { _
                .Stato = RigheDati.Current("STATO"), _
                .Codice = RigheDati.Current("CODICE"), _
                .Descrizione = RigheDati.Current("DESCRIZIONE"), _
                .Dimensioni = RigheDati.Current("DIMENSIONI"), _
                .DimensioniLun = RigheDati.Current("DIMENSIONILUN"), _
                .DimensioniLar = RigheDati.Current("DIMENSIONILAR"), _
                .DimensioniAlt = RigheDati.Current("DIMENSIONIALT"), _
                .Volume = RigheDati.Current("VOLUME"), _
                .CodiceArea = RigheDati.Current("CODICEAREA"), _
                .CodiceScaffale = RigheDati.Current("CODICESCAFFALE"), _
                .Colonna = RigheDati.Current("COLONNA"), _
                .Altezza = RigheDati.Current("ALTEZZA"), _
                .Posizione = RigheDati.Current("POSIZIONE"), _
                .XDa = RigheDati.Current("XDA"), _
                .XA = RigheDati.Current("XA"), _
                .YDa = RigheDati.Current("YDA"), _
                .YA = RigheDati.Current("YA"), _
                .Lettore = RigheDati.Current("LETTORE"), _
                .UbiMobile = RigheDati.Current("UBIMOBILE")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-connecting overload: opens a connection, runs the lookup with no transaction and closes
    ''' it. The inner overload already traps query errors, so this Catch mostly sees failures to
    ''' open the connection.
    ''' </summary>
    Public Function RecuperaUbicazione(ByVal Codice As String) As Ubicazione
        Dim DBData As New OdbcConnection, U As Ubicazione

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            U = RecuperaUbicazione(DBData, CType(Nothing, OdbcTransaction), Codice)
            DBData.Close()
            Return U
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            ' ConnectionState.Closed is 0, so this closes the connection whenever it is still in
            ' any other state after an early exit.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for a caller that owns an open connection but has no transaction; the caller keeps
    ''' ownership and must close the connection itself.
    ''' </summary>
    Public Function RecuperaUbicazione(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Ubicazione
        Try
            Return RecuperaUbicazione(DBdata, CType(Nothing, OdbcTransaction), Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaUbicazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Ubicazione
        Try
            Dim SDati As String, Cmd As OdbcCommand, TB As New DataTable, Dati As OdbcDataAdapter, U As Ubicazione
            Dim RigheDati As IEnumerator

            U = Nothing
            ' The code is bound through the ODBC placeholder, while the company value is written
            ' into the text.
            SDati = "SELECT * FROM an_maga_ubi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICE=?"
            Cmd = Nothing
            ' A transaction is attached only when one is supplied, so the same method works both
            ' inside and outside a caller's transaction.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(SDati, DBdata)
            Else
                Cmd = New OdbcCommand(SDati, DBdata, DBdataTran)
            End If
            ' ODBC parameters are positional, so the name given here is not what matches the ?
            ' placeholder. Appending an empty string turns a Nothing code into an empty one.
            Cmd.Parameters.AddWithValue("CODICE", Codice & "")
            Dati = New OdbcDataAdapter(Cmd)
            Dati.Fill(TB)
            RigheDati = TB.Rows.GetEnumerator
            ' Each matching row overwrites U, so with several matches the result is the last row
            ' the adapter returned; with no match U stays Nothing.
            While RigheDati.MoveNext
                U = RiempiStrutturaUbicazione(RigheDati)
            End While

            Return U
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Self-connecting overload of the location list; see the full overload for the filtering
    ''' rules.
    ''' </summary>
    Public Function RecuperaUbicazioni(ByVal System As BooleanFilter) As ArrayList
        Dim DBData As New OdbcConnection, AL As ArrayList

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            AL = RecuperaUbicazioni(DBData, CType(Nothing, OdbcTransaction), System)
            DBData.Close()
            Return AL
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for a caller that owns an open connection; no transaction is used.
    ''' </summary>
    Public Function RecuperaUbicazioni(ByRef DBdata As OdbcConnection, ByVal System As BooleanFilter) As ArrayList
        Try
            Return RecuperaUbicazioni(DBdata, CType(Nothing, OdbcTransaction), System)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaUbicazioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal System As BooleanFilter) As ArrayList
        Try
            Dim SDati As String, Cmd As OdbcCommand, TB As New DataTable, Dati As OdbcDataAdapter, AL As New ArrayList
            Dim RigheDati As IEnumerator

            ' Only rows with an empty or null STATO are listed, so any row whose STATO has been
            ' set is left out.
            SDati = "SELECT * FROM an_maga_ubi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' BooleanFilter.Si keeps rows with LETTORE=1 and BooleanFilter.No keeps LETTORE=0; any
            ' other value adds no LETTORE condition.
            If System = BooleanFilter.Si Then SDati &= " AND LETTORE=1" Else If System = BooleanFilter.No Then SDati &= " AND LETTORE=0"
            ' The result follows the ORDINE column; rows created by InserisciUbicazione get ORDINE
            ' 0.
            SDati &= " ORDER BY ORDINE"
            Cmd = Nothing
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(SDati, DBdata)
            Else
                Cmd = New OdbcCommand(SDati, DBdata, DBdataTran)
            End If
            Dati = New OdbcDataAdapter(Cmd)
            Dati.Fill(TB)
            RigheDati = TB.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' The filler's result is added as is, so a row that fails conversion leaves a
                ' Nothing entry in the list.
                AL.Add(RiempiStrutturaUbicazione(RigheDati))
            End While

            Return AL
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-connecting overload that lists every row at one column and height of a shelf.
    ''' </summary>
    Public Function RecuperaListaSottoUbicazioni(ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal Colonna As Integer, ByVal Altezza As Integer) As ArrayList
        Dim DBData As New OdbcConnection, AL As ArrayList

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            AL = RecuperaListaSottoUbicazioni(DBData, CType(Nothing, OdbcTransaction), CodiceArea, CodiceScaffale, Colonna, Altezza)
            DBData.Close()
            Return AL
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for a caller that owns an open connection; no transaction is used.
    ''' </summary>
    Public Function RecuperaListaSottoUbicazioni(ByRef DBData As OdbcConnection, ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal Colonna As Integer, ByVal Altezza As Integer) As ArrayList

        Try
            Return RecuperaListaSottoUbicazioni(DBData, CType(Nothing, OdbcTransaction), CodiceArea, CodiceScaffale, Colonna, Altezza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the lookups above, every value is written into the SQL text: area and shelf codes are
    ''' trimmed and passed through Utility.ValidateString, while Colonna and Altezza are appended as
    ''' integers.
    ''' </summary>
    Public Function RecuperaListaSottoUbicazioni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal Colonna As Integer, ByVal Altezza As Integer) As ArrayList
        Dim SQLString As String

        Try
            SQLString = "SELECT * FROM an_maga_ubi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            SQLString &= " AND CODICEAREA = '" & Utility.ValidateString((CodiceArea & "").Trim, MatchType.Start) & "'"
            SQLString &= " AND CODICESCAFFALE = '" & Utility.ValidateString((CodiceScaffale & "").Trim, MatchType.Start) & "'"
            SQLString &= " AND COLONNA = " & Colonna
            SQLString &= " AND ALTEZZA = " & Altezza
            ' Ordering by POSIZIONE gives the list in position order within the chosen slot.
            SQLString &= " ORDER BY POSIZIONE ASC"

            Dim Cmd As OdbcCommand

            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(SQLString, DBData)
            Else
                Cmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If

            Dim da As New OdbcDataAdapter(Cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim RigheDati As IEnumerator = dt.Rows.GetEnumerator

            Dim AL As New ArrayList()

            Do While RigheDati.MoveNext
                AL.Add(RiempiStrutturaUbicazione(RigheDati))
            Loop
            Return AL
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-connecting overload returning the locations of one shelf in an area, keyed by column
    ''' and height.
    ''' </summary>
    Public Function RecuperaUbicazioniScaffale(ByVal CodiceScaffale As String, ByVal CodiceArea As String) As Hashtable
        Dim DBData As New Odbc.OdbcConnection, H As Hashtable

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            H = RecuperaUbicazioniScaffale(DBData, CType(Nothing, OdbcTransaction), CodiceScaffale, CodiceArea)
            DBData.Close()
            Return H
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for a caller that owns an open connection; no transaction is used.
    ''' </summary>
    Public Function RecuperaUbicazioniScaffale(ByRef DBdata As OdbcConnection, ByVal CodiceScaffale As String, ByVal CodiceArea As String) As Hashtable
        Try
            Return RecuperaUbicazioniScaffale(DBdata, CType(Nothing, OdbcTransaction), CodiceScaffale, CodiceArea)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaUbicazioniScaffale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceScaffale As String, ByVal CodiceArea As String) As Hashtable
        Try
            Dim SDati As String, Cmd As OdbcCommand, TB As New DataTable, Dati As OdbcDataAdapter
            Dim H As New Hashtable, U As Ubicazione
            Dim RigheDati As IEnumerator

            SDati = "SELECT * FROM an_maga_ubi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            ' The two placeholders are matched by position, so the parameters below must be added
            ' in this same order, shelf first and then area.
            SDati &= " AND CODICESCAFFALE=?"
            SDati &= " AND CODICEAREA=?"

            Cmd = Nothing
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(SDati, DBdata)
            Else
                Cmd = New OdbcCommand(SDati, DBdata, DBdataTran)
            End If
            Cmd.Parameters.AddWithValue("CODICESCAFFALE", CodiceScaffale & "")
            Cmd.Parameters.AddWithValue("CODICEAREA", CodiceArea & "")
            Dati = New OdbcDataAdapter(Cmd)
            Dati.Fill(TB)
            RigheDati = TB.Rows.GetEnumerator
            U = Nothing
            While RigheDati.MoveNext
                ' The key joins column and height with a comma, e.g. COLONNA 3 and ALTEZZA 2 give
                ' "3,2". Only the first row seen for each pair is kept; the query has no ORDER BY,
                ' so which position wins depends on the order the database returns.
                If Not H.ContainsKey(RigheDati.Current("COLONNA") & "," & RigheDati.Current("ALTEZZA")) Then
                    U = RiempiStrutturaUbicazione(RigheDati)
                    H.Add(RigheDati.Current("COLONNA") & "," & RigheDati.Current("ALTEZZA"), U)
                End If
            End While

            Return H
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-connecting overload returning the positions at one column and height, keyed by
    ''' Posizione.
    ''' </summary>
    Public Function RecuperaHashSottoUbicazioni(ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal Colonna As Integer, ByVal Altezza As Integer) As Hashtable
        Dim DBData As New OdbcConnection, AL As Hashtable

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            AL = RecuperaHashSottoUbicazioni(DBData, CType(Nothing, OdbcTransaction), CodiceArea, CodiceScaffale, Colonna, Altezza)
            DBData.Close()
            Return AL
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for a caller that owns an open connection; no transaction is used.
    ''' </summary>
    Public Function RecuperaHashSottoUbicazioni(ByRef DBData As OdbcConnection, ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal Colonna As Integer, ByVal Altezza As Integer) As Hashtable
        Try
            Return RecuperaHashSottoUbicazioni(DBData, CType(Nothing, OdbcTransaction), CodiceArea, CodiceScaffale, Colonna, Altezza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaHashSottoUbicazioni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal Colonna As Integer, ByVal Altezza As Integer) As Hashtable
        Dim SQLString As String

        Try
            ' Same query as RecuperaListaSottoUbicazioni; only the shape of the result differs.
            SQLString = "SELECT * FROM an_maga_ubi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            SQLString &= " AND CODICEAREA = '" & Utility.ValidateString((CodiceArea & "").Trim, MatchType.Start) & "'"
            SQLString &= " AND CODICESCAFFALE = '" & Utility.ValidateString((CodiceScaffale & "").Trim, MatchType.Start) & "'"
            SQLString &= " AND COLONNA = " & Colonna
            SQLString &= " AND ALTEZZA = " & Altezza
            SQLString &= " ORDER BY POSIZIONE ASC"

            Dim Cmd As OdbcCommand

            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(SQLString, DBData)
            Else
                Cmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If

            Dim da As New OdbcDataAdapter(Cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim RigheDati As IEnumerator = dt.Rows.GetEnumerator

            Dim H As New Hashtable
            Dim U As Ubicazione

            U = Nothing
            Do While RigheDati.MoveNext
                ' If the filler returns Nothing, reading U.Posizione throws and the whole call
                ' logs and returns Nothing.
                U = RiempiStrutturaUbicazione(RigheDati)
                ' Rows are in ascending POSIZIONE order, so for a repeated position the first row
                ' read is kept and later ones are dropped.
                If Not H.ContainsKey(U.Posizione) Then
                    H.Add(U.Posizione, U)
                End If
            Loop
            Return H
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-connecting insert: opens a connection, begins a transaction, inserts and commits only
    ''' when a non-empty code comes back; otherwise it rolls back and returns an empty string.
    ''' </summary>
    Public Function InserisciUbicazione(ByVal Descrizione As String, ByVal Dimensioni As String, ByVal DimensioniLun As Decimal, ByVal DimensioniLar As Decimal, ByVal DimensioniAlt As Decimal, ByVal Volume As Decimal, ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal Colonna As Integer, ByVal Altezza As Integer, ByVal Posizione As Integer, ByVal XDa As Integer, ByVal XA As Integer, ByVal YDa As Integer, ByVal YA As Integer) As String
        Dim DBData As New Odbc.OdbcConnection, DBDataTran As Odbc.OdbcTransaction = Nothing, ubi As String
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ubi = InserisciUbicazione(DBData, DBDataTran, Descrizione, Dimensioni, DimensioniLun, DimensioniLar, DimensioniAlt, Volume, CodiceArea, CodiceScaffale, Colonna, Altezza, Posizione, XDa, XA, YDa, YA)
            ' The inner overload reports failure with an empty string instead of throwing, so this
            ' turns that into an exception to reach the rollback.
            If (ubi & "").Trim = "" Then Throw New Exception("er_InserisciUbicazione")
            DBDataTran.Commit()
            DBData.Close()
            Return ubi
        Catch Ex As Exception
            ' The transaction is still Nothing only if opening the connection or beginning the
            ' transaction failed, in which case there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one location in the caller's transaction and returns its generated code, or an empty
    ''' string if anything fails.
    ''' </summary>
    Public Function InserisciUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Descrizione As String, ByVal Dimensioni As String, ByVal DimensioniLun As Decimal, ByVal DimensioniLar As Decimal, ByVal DimensioniAlt As Decimal, ByVal Volume As Decimal, ByVal CodiceArea As String, ByVal CodiceScaffale As String, ByVal Colonna As Integer, ByVal Altezza As Integer, ByVal Posizione As Integer, ByVal XDa As Integer, ByVal XA As Integer, ByVal YDa As Integer, ByVal YA As Integer) As String
        Dim Query As String, Cmd As OdbcCommand, CodUbi As String
        Try
            ' The code is area, shelf, then column and height padded to two digits, e.g. area "A",
            ' shelf "S1", column 3, height 2 give "AS10302". PadLeft never truncates, so a column
            ' of 123 stays "123".
            CodUbi = CodiceArea & CodiceScaffale & Colonna.ToString.PadLeft(2, "0"c) & Altezza.ToString.PadLeft(2, "0"c)
            ' A position above zero adds two more digits, e.g. position 5 turns "AS10302" into
            ' "AS1030205"; position 0 or less leaves the code without a position part.
            If Posizione > 0 Then CodUbi &= Posizione.ToString.PadLeft(2, "0"c)

            ' The lock fields INUSE, USERINUSE and PRGINUSE start cleared, and PWDATA, PWUTENTE
            ' and PWPROGRAMMA record the time, the user and the program of the insert.
            Query = "INSERT INTO an_maga_ubi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Query &= "CODICE,DESCRIZIONE,DIMENSIONI,DIMENSIONILUN,DIMENSIONILAR,DIMENSIONIALT,VOLUME,CODICEAREA,CODICESCAFFALE,COLONNA,ALTEZZA,POSIZIONE,XDA,XA,YDA,YA,LETTORE,ORDINE,UBIMOBILE,NODISPMAGA)"
            Query &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' STATO is written as an empty string, so the new row passes the STATO filter of
            ' RecuperaUbicazioni.
            Query &= "'" & Utility.ValidateString(Login.Azienda, MatchType.Start) & "','',"
            ' Only CODICE is sent as a parameter; it is the single placeholder, so its position is
            ' fixed.
            Query &= "?,"
            Query &= "'" & Utility.ValidateString(Descrizione, MatchType.Start) & "',"
            Query &= "'" & Utility.ValidateString(Dimensioni, MatchType.Start) & "',"
            ' Decimals are rounded to six places and a comma separator is swapped for a dot, so a
            ' culture that prints 1,5 still yields the SQL literal 1.5.
            Query &= Math.Round(DimensioniLun, 6).ToString.Replace(",", ".") & ","
            Query &= Math.Round(DimensioniLar, 6).ToString.Replace(",", ".") & ","
            Query &= Math.Round(DimensioniAlt, 6).ToString.Replace(",", ".") & ","
            Query &= Math.Round(Volume, 6).ToString.Replace(",", ".") & ","
            Query &= "'" & Utility.ValidateString(CodiceArea, MatchType.Start) & "',"
            Query &= "'" & Utility.ValidateString(CodiceScaffale, MatchType.Start) & "',"
            Query &= Colonna & ","
            Query &= Altezza & ","
            Query &= Posizione & ","
            Query &= XDa & ","
            Query &= XA & ","
            Query &= YDa & ","
            Query &= YA & ","
            ' LETTORE, ORDINE, UBIMOBILE and NODISPMAGA start at 0, so a new row appears in
            ' RecuperaUbicazioni when filtering with BooleanFilter.No.
            Query &= "0,0,0,0)"

            ' The command always takes the supplied transaction, which must belong to the same
            ' connection.
            Cmd = New OdbcCommand(Query, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("CODICE", CodUbi & "")

            ' Anything other than exactly one inserted row counts as failure and ends in an empty
            ' return.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciMovimentoUbicazioni")

            Return CodUbi
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs the cancel step in its own transaction and returns True only after a commit; a False
    ''' from the inner call becomes an exception carrying the code, so the work is rolled back and
    ''' False is returned.
    ''' </summary>
    Public Function AnnullaUbicazione(ByVal Codice As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection, DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not AnnullaUbicazione(DBData, DBDataTran, Codice) Then Throw New Exception("er_AnnullaUbicazione_" & Codice)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

End Class
