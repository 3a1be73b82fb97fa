' Reads, inserts and updates the rows of warehouse movement lists in dt_maga_list_rows for the
' logged-in company, as one part of the FunzioniMagazzino class. Most operations come as
' overloads: one opens its own connection (and, for writes, a transaction) from
' Login.DBAziendaString, one takes a caller's connection without a transaction, and one takes both
' connection and transaction and does the SQL work. Each overload catches its own exceptions, logs
' them with Utility.LogRecord and returns a failure marker instead of throwing: Nothing for lists,
' -1 for keys, False for updates. The owning wrappers turn a failure marker back into an exception
' so that the catch block rolls back. Every query keeps rows whose STATO is NULL or empty and
' whose DITTA is NULL, empty or Login.Azienda.
Imports System.Data.SqlClient
Imports TelnoVan.TelnoVan
Imports System.Globalization


Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Same query as the transactional overload below, run on the caller's connection with no
    ''' transaction. On failure it returns Nothing rather than an empty list, so callers must test
    ''' for Nothing before iterating.
    ''' </summary>
    Public Function RecuperaRigheListeMovimentazioneAperte(ByRef DBdata As Odbc.OdbcConnection, _
                                                           ByVal SoloConResiduo As Boolean, _
                                                           Optional ByVal OrderBy As String = "CHIAVE", _
                                                           Optional ByVal WhereConditions As Specialized.StringCollection = Nothing) As ArrayList
        Try
            ' Passing Nothing as the transaction makes Utility.GetIEnumerator run the query
            ' outside any transaction the caller may have open.
            Return RecuperaRigheListeMovimentazioneAperte(DBdata, Nothing, SoloConResiduo, OrderBy, WhereConditions)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a SELECT on the view vl_maga_list_rows_open, adds optional filters, and maps every
    ''' returned row through RiempiStrutturaRigaListaMovimentazione into an ArrayList. An empty
    ''' result gives an empty ArrayList; any error gives Nothing.
    ''' </summary>
    Public Function RecuperaRigheListeMovimentazioneAperte(ByRef DBdata As Odbc.OdbcConnection, _
                                                           ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                           ByVal SoloConResiduo As Boolean, _
                                                           Optional ByVal OrderBy As String = "CHIAVE", _
                                                           Optional ByVal WhereConditions As Specialized.StringCollection = Nothing) As ArrayList

        Try

            ' Rows with a NULL or empty DITTA pass the company filter for every company, so they
            ' appear alongside the rows of Login.Azienda.
            Dim strSQL As String = "SELECT * FROM vl_maga_list_rows_open WHERE (STATO IS NULL OR STATO='')" & _
                                   " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            ' Keeps only rows still short of their target: QUANTITA 10 with QUANTITACOMPLETATA 4
            ' is returned, while 10 with 10 (or 12) is dropped.
            If SoloConResiduo Then
                strSQL = strSQL & " AND QUANTITA>QUANTITACOMPLETATA"
            End If

            ' Each collection entry is pasted in verbatim as a SQL fragment joined with AND, so it
            ' must be a complete boolean expression, for example a column comparison with its own
            ' quoting.
            If WhereConditions IsNot Nothing Then
                Dim en As Specialized.StringEnumerator = WhereConditions.GetEnumerator
                Dim whereCondition As String
                Do While en.MoveNext
                    whereCondition = en.Current
                    strSQL = strSQL & " AND " & whereCondition
                Loop
            End If

            ' OrderBy is also inserted verbatim; the default "CHIAVE" orders by row key, and any
            ' value must name columns that the view exposes.
            strSQL = strSQL & " ORDER BY " & OrderBy

            Dim en1 As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
            ' A Nothing enumerator is turned into an exception carrying the SQL text, so the log
            ' shows the exact statement that failed; the catch below then returns Nothing.
            If en1 Is Nothing Then Throw New System.Exception("er_GetIEnumerator " & strSQL)

            Dim lRowsListaMovimentazione As New ArrayList
            Do While en1.MoveNext

                ' The enumerator itself, positioned on the current row, is handed to the mapper,
                ' which reads the fields of that row.
                lRowsListaMovimentazione.Add(RiempiStrutturaRigaListaMovimentazione(en1))

            Loop

            Return lRowsListaMovimentazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and returns the rows of the derived list
    ''' whose product code is absent from the origin list. The result is Nothing on any error,
    ''' including a failed connection open.
    ''' </summary>
    Public Function RecuperaRigheNonPresentiInListaOrigine(ByVal ChiaveListaOrigine As Integer, _
                                                           ByVal ChiaveListaDerivata As Integer) As List(Of RigaListaMovimentazione)

        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString() = Login.DBAziendaString
            DBdata.Open()

            Dim lRowsListaMovimentazione As List(Of RigaListaMovimentazione)

            lRowsListaMovimentazione = Me.RecuperaRigheNonPresentiInListaOrigine(DBdata, Nothing, _
                                                                                   ChiaveListaOrigine, ChiaveListaDerivata)
            ' Closed here on success; the Finally block below covers the paths where an exception
            ' left the connection open.
            DBdata.Close()

            Return lRowsListaMovimentazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The check avoids closing twice after the success path has already closed the
            ' connection.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Caller-owned connection, no transaction; delegates to the four-argument overload with
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRigheNonPresentiInListaOrigine(ByRef DBdata As Odbc.OdbcConnection, _
                                                           ByVal ChiaveListaOrigine As Integer, _
                                                           ByVal ChiaveListaDerivata As Integer) As List(Of RigaListaMovimentazione)

        Try

            Return RecuperaRigheNonPresentiInListaOrigine(DBdata, Nothing, _
                                                          ChiaveListaOrigine, ChiaveListaDerivata)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Compares two lists by product code: with origin rows for products A and B and derived rows
    ''' for A and C, only the derived row for C comes back. Both sides use the same STATO and DITTA
    ''' filters, so rows filtered out of the origin list do not count as present.
    ''' </summary>
    Public Function RecuperaRigheNonPresentiInListaOrigine(ByRef DBdata As Odbc.OdbcConnection, _
                                                           ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                           ByVal ChiaveListaOrigine As Integer, _
                                                           ByVal ChiaveListaDerivata As Integer) As List(Of RigaListaMovimentazione)

        Try

            Dim lRowsListaMovimentazione As New List(Of RigaListaMovimentazione)

            ' Under standard SQL NOT IN rules, a NULL CODICEPRODOTTO among the origin rows makes
            ' the test unknown for every derived row, and the result is then empty.
            Dim strSQL As String = "SELECT LRD.* FROM dt_maga_list_rows AS LRD WHERE (LRD.STATO IS NULL OR LRD.STATO='')" & _
                                   " AND (LRD.DITTA IS NULL OR LRD.DITTA='' OR LRD.DITTA='" & Login.Azienda & "')" & _
                                   " AND LRD.CHIAVELISTA=" & ChiaveListaDerivata & _
                                   " AND LRD.CODICEPRODOTTO NOT IN (SELECT CODICEPRODOTTO FROM dt_maga_list_rows AS LRO WHERE (LRO.STATO IS NULL OR LRO.STATO='')" & _
                                   " AND (LRO.DITTA IS NULL OR LRO.DITTA='' OR LRO.DITTA='" & Login.Azienda & "')" & _
                                   " AND LRO.CHIAVELISTA=" & ChiaveListaOrigine & ")"

            Dim en As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
            ' Same failure handling as the open-lists query: the SQL is placed in the exception
            ' text and the catch returns Nothing.
            If en Is Nothing Then Throw New System.Exception("er_GetIEnumerator " & strSQL)

            Do While en.MoveNext

                lRowsListaMovimentazione.Add(RiempiStrutturaRigaListaMovimentazione(en))

            Loop

            Return lRowsListaMovimentazione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds the key of the row that follows ChiaveRigaAttuale in the same list, using its own
    ''' connection. Result: the next key, 0 when there is no later row, -1 on error.
    ''' </summary>
    Public Function RecuperaChiaveProssimaRiga(ByVal ChiaveLista As Integer, _
                                   ByVal ChiaveRigaAttuale As Integer) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim Chiave As Integer = -1

        Try

            DBdata.ConnectionString() = Login.DBAziendaString
            DBdata.Open()

            ' The connection-only overload is skipped; Nothing is passed straight to the
            ' transactional overload as the transaction.
            Chiave = RecuperaChiaveProssimaRiga(DBdata, Nothing, ChiaveLista, ChiaveRigaAttuale)
            DBdata.Close()

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 signals an error and stays distinct from 0, which the query itself returns when
            ' no row follows.
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection with no transaction; same result codes as the other overloads.
    ''' </summary>
    Public Function RecuperaChiaveProssimaRiga(ByRef DBdata As Odbc.OdbcConnection, _
                                   ByVal ChiaveLista As Integer, _
                                   ByVal ChiaveRigaAttuale As Integer) As Integer

        Try
            Return RecuperaChiaveProssimaRiga(DBdata, Nothing, ChiaveLista, ChiaveRigaAttuale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Works with the smallest key above the current one within the list, so the order is by
    ''' CHIAVE, not by insertion time. Example: a list with keys 5, 8 and 12 gives 12 for current
    ''' key 8, 0 for current key 12, and 5 for current key 0.
    ''' </summary>
    Public Function RecuperaChiaveProssimaRiga(ByRef DBdata As Odbc.OdbcConnection, _
                                   ByRef DBdataTran As Odbc.OdbcTransaction, _
                                   ByVal ChiaveLista As Integer, _
                                   ByVal ChiaveRigaAttuale As Integer) As Integer

        Try
            Dim strSQL As String
            ' COALESCE turns the NULL from a MIN over no rows into 0, so ExecuteScalar always
            ' yields a number when the query succeeds.
            strSQL = "SELECT COALESCE(MIN(CHIAVE),0) FROM dt_maga_list_rows" & _
                     " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" & _
                     " AND (STATO IS NULL OR STATO='')"

            strSQL = strSQL & " AND CHIAVELISTA = " & ChiaveLista

            strSQL = strSQL & " AND CHIAVE > " & ChiaveRigaAttuale

            Dim cmd As Odbc.OdbcCommand = Nothing
            ' OdbcCommand needs the transaction set explicitly when the connection has one open,
            ' so the command is built with or without it.
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' ODBC parameters are positional; this single value fills the one ? in the DITTA test.
            ' Concatenating with "" turns a Nothing company into an empty string.
            cmd.Parameters.AddWithValue("@Azienda", Login.Azienda & "")

            ' The scalar is converted implicitly to Integer.
            Dim Chiave As Integer = cmd.ExecuteScalar

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Self-contained insert: opens a connection and transaction, adds the row through the
    ''' transactional overload, and commits only when a positive key comes back. It returns the new
    ''' row key or -1; on -1 nothing is written, because the transaction has been rolled back.
    ''' </summary>
    Public Function InserisciRigaListaMovimentazione(ByVal ChiaveLista As Integer, _
                               ByVal CodiceProdotto As String, _
                               ByVal UM As String, _
                               ByVal Quantita As Decimal, _
                               ByVal TipoLista As TipoListaMovimentazione, _
                               ByVal ChiaveOrigine As Integer, _
                               ByVal ListaChiaviRigheOrigine As String, _
                               ByVal ChiaveTestataLotto As Integer, _
                               ByVal ChiaveLotto As Integer, _
                               ByVal AggiornaDataUltimoAggiornamentoLista As Boolean, _
                               ByVal UbicazioneOrigine As String, _
                               ByVal UbicazioneDestinazione As String, _
                               ByVal MagazzinoOrigine As String, _
                               ByVal TipoListaChiaviOrigine As TipoListaChiaviOrigine) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim Chiave As Integer = -1

        Try

            DBdata.ConnectionString() = Login.DBAziendaString
            DBdata.Open()
            ' The transaction groups the row insert with the optional update of the list's
            ' last-update date, so either both persist or neither does.
            DBdataTran = DBdata.BeginTransaction

            Chiave = InserisciRigaListaMovimentazione(DBdata, DBdataTran, _
                                                      ChiaveLista, CodiceProdotto, UM, Quantita, TipoLista, _
                                                      ChiaveOrigine, ListaChiaviRigheOrigine, ChiaveTestataLotto, ChiaveLotto, _
                                                      AggiornaDataUltimoAggiornamentoLista, _
                                                      UbicazioneOrigine, UbicazioneDestinazione, MagazzinoOrigine, TipoListaChiaviOrigine)
            ' The inner overload reports failure as -1 rather than throwing, so the failure is
            ' raised here to reach the catch block and its rollback.
            If Chiave <= 0 Then
                Throw New System.Exception("er_InserisciRigaListaMovimentazione")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran stays Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Loads the list header first, because the row's DATA and MAGAZZINODESTINAZIONE come from the
    ''' header, while MagazzinoOrigine, locations and quantities come from the caller.
    ''' TipoListaChiaviOrigine defaults to Nessuna when omitted. It runs inside the caller's
    ''' transaction and never commits, so the caller decides whether to commit or roll back after a
    ''' -1.
    ''' </summary>
    Public Function InserisciRigaListaMovimentazione(ByRef DBdata As Odbc.OdbcConnection, _
                               ByRef DBdataTran As Odbc.OdbcTransaction, _
                               ByVal ChiaveLista As Integer, _
                               ByVal CodiceProdotto As String, _
                               ByVal UM As String, _
                               ByVal Quantita As Decimal, _
                               ByVal TipoLista As TipoListaMovimentazione, _
                               ByVal ChiaveOrigine As Integer, _
                               ByVal ListaChiaviRigheOrigine As String, _
                               ByVal ChiaveTestataLotto As Integer, _
                               ByVal ChiaveLotto As Integer, _
                               ByVal AggiornaDataUltimoAggiornamentoLista As Boolean, _
                               ByVal UbicazioneOrigine As String, _
                               ByVal UbicazioneDestinazione As String, _
                               ByVal MagazzinoOrigine As String, _
                               Optional ByVal TipoListaChiaviOrigine As TipoListaChiaviOrigine = TipoListaChiaviOrigine.Nessuna) As Integer

        Dim Chiave As Integer

        Try

            Dim lettura As ListaMovimentazione = RecuperaListaMovimentazione(DBdata, DBdataTran, ChiaveLista)

            ' A header whose Chiave is not positive is treated as a missing list, and no row is
            ' inserted.
            If lettura.Chiave <= 0 Then
                Throw New System.Exception("er_RecuperaListaMovimentazione")
            End If

            ' Only the header's Data and MagazzinoDestinazione are used; no other header field
            ' reaches the new row.
            Chiave = InserisciRigaListaMovimentazione_Dati(DBdata, DBdataTran, ChiaveLista, _
                                                           lettura.Data, _
                                                           MagazzinoOrigine, lettura.MagazzinoDestinazione, _
                                                           CodiceProdotto, UM, Quantita, _
                                                           TipoLista, ChiaveOrigine, ListaChiaviRigheOrigine, _
                                                           ChiaveTestataLotto, ChiaveLotto, _
                                                           AggiornaDataUltimoAggiornamentoLista, _
                                                           UbicazioneOrigine, UbicazioneDestinazione, _
                                                           TipoListaChiaviOrigine)
            If Chiave <= 0 Then
                Throw New System.Exception("er_InserisciRigaListaMovimentazione")
            End If

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Writes one new row, reads back its key, and optionally updates the list's last-update date.
    ''' It returns the new key, or -1 on any failure, including a failed date update.
    ''' </summary>
    Private Function InserisciRigaListaMovimentazione_Dati(ByRef DBdata As Odbc.OdbcConnection, _
                                ByRef DBdataTran As Odbc.OdbcTransaction, _
                                ByVal ChiaveLista As Integer, _
                                ByVal Data As Integer, _
                                ByVal MagazzinoOrigine As String, _
                                ByVal MagazzinoDestinazione As String, _
                                ByVal CodiceProdotto As String, _
                                ByVal UM As String, _
                                ByVal Quantita As Decimal, _
                                ByVal ListaTipo As TipoListaMovimentazione, _
                                ByVal ChiaveOrigine As Integer, _
                                ByVal ListaChiaviRigheOrigine As String, _
                                ByVal ChiaveTestataLotto As Integer, _
                                ByVal ChiaveLotto As Integer, _
                                ByVal AggiornaDataUltimoAggiornamentoLista As Boolean, _
                                ByVal UbicazioneOrigine As String, _
                                ByVal UbicazioneDestinazione As String, _
                                ByVal TipoListaChiaviOrigine As TipoListaChiaviOrigine) As Integer

        Try

            ' 0 is kept when the read-back finds no row, and the caller treats 0 as a failure.
            Dim chiave As Integer = 0
            Dim strSQL As String
            ' The INSERT lists 27 columns. The nine ? markers are bound in column order:
            ' USERINUSE, PWUTENTE, PWPROGRAMMA, MAGAZZINOORIGINE, MAGAZZINODESTINAZIONE, UM,
            ' LISTACHIAVIRIGHEORIGINE, UBICAZIONEORIGINE, UBICAZIONEDESTINAZIONE. Adding or moving
            ' a ? requires the same change to the AddWithValue calls below.
            strSQL = "INSERT INTO dt_maga_list_rows" & _
                     " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            strSQL = strSQL & "CHIAVELISTA,DATA,MAGAZZINOORIGINE,MAGAZZINODESTINAZIONE,CODICEPRODOTTO,UM,QUANTITA,QUANTITACOMPLETATA,TIPO,"
            strSQL = strSQL & "CHIAVEORIGINE,LISTACHIAVIRIGHEORIGINE,CHIAVETESTATALOTTO,CHIAVELOTTO,STATOLISTA,DATACREAZIONE,UBICAZIONEORIGINE,UBICAZIONEDESTINAZIONE,TIPOLISTACHIAVIORIGINE)"
            ' INUSE is 0 and PRGINUSE empty, but USERINUSE receives the session id; the key
            ' read-back below relies on that value.
            strSQL = strSQL & " VALUES(0,?,'',"
            strSQL = strSQL & "CURRENT_TIMESTAMP,?,?,"
            ' Unlike the UPDATE statements, which match DITTA with NULL or empty as well, the new
            ' row always carries the current company explicitly.
            strSQL = strSQL & "'" & Utility.ValidateString(Login.Azienda, MatchType.Alphanumeric) & "','',"
            ' The key is computed inside the INSERT over the whole table, not per list or company:
            ' an empty table gives 1, and a highest existing key of 41 gives 42.
            strSQL = strSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_maga_list_rows AS NEWK),"
            strSQL = strSQL & ChiaveLista & ","
            strSQL = strSQL & Data & ","
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            ' A Nothing product code is turned into an empty string before validation, so the
            ' column never receives NULL from this path.
            strSQL = strSQL & "'" & Utility.ValidateString(If(CodiceProdotto Is Nothing, "", CodiceProdotto), MatchType.Alphanumeric) & "',"
            strSQL = strSQL & "?,"
            ' Rounds to six decimals and then swaps the decimal comma for a point, because
            ' ToString follows the current culture and the SQL literal needs a point: 2.1234567
            ' becomes 2.123457, written as 2.123457 even under a comma-decimal culture.
            strSQL = strSQL & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & "0,"
            strSQL = strSQL & ListaTipo & ","
            strSQL = strSQL & ChiaveOrigine & ","
            strSQL = strSQL & "?,"
            strSQL = strSQL & ChiaveTestataLotto & ","
            strSQL = strSQL & ChiaveLotto & ","
            ' STATOLISTA starts at 0 and DATACREAZIONE gets today's date as an eight-digit
            ' yyyyMMdd number. QUANTITACOMPLETATA was set to 0 just above.
            strSQL = strSQL & 0 & "," & DateTime.Now.ToString("yyyyMMdd") & ","
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            strSQL = strSQL & TipoListaChiaviOrigine & ")"

            ' Built with the caller's transaction so the insert and the following SELECT MAX see
            ' the same uncommitted data.
            Dim cmd As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' The parameter names are labels only; ODBC binds by position, so this call order must
            ' match the ? order in the statement.
            cmd.Parameters.AddWithValue("@SessionID", Login.SessionID & "")
            cmd.Parameters.AddWithValue("@Utente", Login.Utente & "")
            cmd.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@MagazzinoOrigine", MagazzinoOrigine & "")
            cmd.Parameters.AddWithValue("@MagazzinoDestinazione", MagazzinoDestinazione & "")
            cmd.Parameters.AddWithValue("@UM", UM & "")
            cmd.Parameters.AddWithValue("@ListaChiaviRigheOrigine", ListaChiaviRigheOrigine & "")
            cmd.Parameters.AddWithValue("@UbicazioneOrigine", UbicazioneOrigine & "")
            cmd.Parameters.AddWithValue("@UbicazioneDestinazione", UbicazioneDestinazione & "")

            ' Any row count other than one aborts with an exception, which the catch turns into
            ' -1.
            If (cmd.ExecuteNonQuery() <> 1) Then Throw New System.Exception("er_InserisciListaMovimentazione")

            chiave = 0
            ' The new row is found again by the session id stored in USERINUSE. The highest key
            ' carrying that id is taken to be the row just inserted in this transaction.
            strSQL = "SELECT MAX(CHIAVE) FROM dt_maga_list_rows WHERE USERINUSE = ?"

            cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@SessionID", Login.SessionID & "")
            ' Concatenating with "" turns a NULL MAX into an empty string, so the key stays 0
            ' instead of failing in Integer.Parse.
            Dim strChiave As String = cmd.ExecuteScalar & ""
            If strChiave <> "" Then chiave = Integer.Parse(strChiave)

            ' The date update runs in the same transaction, so when it fails the method returns -1
            ' and the owning wrapper rolls back the inserted row too.
            If AggiornaDataUltimoAggiornamentoLista Then
                If Not AggiornaDataAggiornamentoListaMovimentazione(DBdata, DBdataTran, _
                                                                    ChiaveLista, _
                                                                    DateTime.Now) Then
                    Throw New System.Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & ChiaveLista)
                End If
            End If

            ' Assigning to the function name sets the return value; the method then leaves
            ' normally with the new key.
            InserisciRigaListaMovimentazione_Dati = chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Self-contained update of every editable field of one row, in its own transaction. The
    ''' transaction is committed only when the transactional overload returns True; otherwise it is
    ''' rolled back and False returned.
    ''' </summary>
    Public Function ModificaRigaListaMovimentazione(ByVal Chiave As Integer, _
                               ByVal ChiaveLista As Integer, _
                               ByVal Data As Integer, _
                               ByVal MagazzinoOrigine As String, _
                               ByVal MagazzinoDestinazione As String, _
                               ByVal CodiceProdotto As String, _
                               ByVal UM As String, _
                               ByVal Quantita As Decimal, _
                               ByVal TipoLista As TipoListaMovimentazione, _
                               ByVal ChiaveOrigine As Integer, _
                               ByVal ListaChiaviRigheOrigine As String, _
                               ByVal ChiaveTestataLotto As Integer, _
                               ByVal ChiaveLotto As Integer, _
                               ByVal AggiornaDataUltimoAggiornamentoLista As Boolean, _
                               ByVal UbicazioneOrigine As String, _
                               ByVal UbicazioneDestinazione As String, _
                               ByVal TipoListaChiaviOrigine As TipoListaChiaviOrigine) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString() = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload returns False instead of throwing, so the failure is raised here
            ' to reach the rollback in the catch.
            If Not ModificaRigaListaMovimentazione(DBdata, DBdataTran, _
                                                   Chiave, ChiaveLista, Data, _
                                                   MagazzinoOrigine, MagazzinoDestinazione, _
                                                   CodiceProdotto, UM, _
                                                   Quantita, TipoLista, _
                                                   ChiaveOrigine, ListaChiaviRigheOrigine, _
                                                   ChiaveTestataLotto, ChiaveLotto, _
                                                   AggiornaDataUltimoAggiornamentoLista, _
                                                   UbicazioneOrigine, UbicazioneDestinazione, _
                                                   TipoListaChiaviOrigine) Then
                Throw New System.Exception("er_ModificaRigaListaMovimentazione_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran stays Nothing when Open or BeginTransaction failed, and then only logging
            ' and the Finally close take place.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try


    End Function

    ''' <summary>
    ''' Overwrites the row's warehouses, product, unit, quantity, type, origin references, lot keys
    ''' and locations, and stamps PWDATA, PWUTENTE and PWPROGRAMMA. It then calls
    ''' AggiornaQuantitaCompletataRigaListaMovimentazione for the same row within the caller's
    ''' transaction. It returns False if the row was not updated exactly once or the follow-up call
    ''' fails.
    ''' </summary>
    Public Function ModificaRigaListaMovimentazione(ByRef DBdata As Odbc.OdbcConnection, _
                               ByRef DBdataTran As Odbc.OdbcTransaction, _
                               ByVal Chiave As Integer, _
                               ByVal ChiaveLista As Integer, _
                               ByVal Data As Integer, _
                               ByVal MagazzinoOrigine As String, _
                               ByVal MagazzinoDestinazione As String, _
                               ByVal CodiceProdotto As String, _
                               ByVal UM As String, _
                               ByVal Quantita As Decimal, _
                               ByVal TipoLista As TipoListaMovimentazione, _
                               ByVal ChiaveOrigine As Integer, _
                               ByVal ListaChiaviRigheOrigine As String, _
                               ByVal ChiaveTestataLotto As Integer, _
                               ByVal ChiaveLotto As Integer, _
                               ByVal AggiornaDataUltimoAggiornamentoLista As Boolean, _
                               ByVal UbicazioneOrigine As String, _
                               ByVal UbicazioneDestinazione As String, _
                               ByVal TipoListaChiaviOrigine As TipoListaChiaviOrigine) As Boolean

        Try

            Dim strSQL As String

            ' The ? markers are bound by position: PWUTENTE, PWPROGRAMMA, LISTACHIAVIRIGHEORIGINE,
            ' then DITTA in the WHERE clause; the four AddWithValue calls below follow that order.
            strSQL = "UPDATE dt_maga_list_rows"
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            ' Warehouse, product, unit and location values are embedded as quoted literals after
            ' passing through Utility.ValidateString, while the origin key list goes through a
            ' parameter.
            strSQL = strSQL & " MAGAZZINOORIGINE='" & Utility.ValidateString(MagazzinoOrigine, MatchType.Alphanumeric) & "',"
            strSQL = strSQL & " MAGAZZINODESTINAZIONE='" & Utility.ValidateString(MagazzinoDestinazione, MatchType.Alphanumeric) & "',"
            strSQL = strSQL & " CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, MatchType.Alphanumeric) & "',"
            strSQL = strSQL & " UM='" & Utility.ValidateString(UM, MatchType.Alphanumeric) & "',"
            ' Same rounding and decimal-point rewrite as in the insert, so the literal uses a
            ' point whatever the current culture.
            strSQL = strSQL & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TIPO=" & TipoLista & ","
            strSQL = strSQL & " CHIAVEORIGINE=" & ChiaveOrigine & ","
            strSQL = strSQL & " LISTACHIAVIRIGHEORIGINE=?,"
            strSQL = strSQL & " CHIAVETESTATALOTTO=" & ChiaveTestataLotto & ","
            strSQL = strSQL & " CHIAVELOTTO=" & ChiaveLotto & ","
            strSQL = strSQL & " UBICAZIONEORIGINE='" & Utility.ValidateString(UbicazioneOrigine, MatchType.Alphanumeric) & "',"
            strSQL = strSQL & " UBICAZIONEDESTINAZIONE='" & Utility.ValidateString(UbicazioneDestinazione, MatchType.Alphanumeric) & "',"
            strSQL = strSQL & " TIPOLISTACHIAVIORIGINE=" & TipoListaChiaviOrigine
            ' The company test lets a row with NULL or empty DITTA be updated by any company; rows
            ' of other companies match nothing.
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strSQL = strSQL & " AND CHIAVE=" & Chiave

            Dim cmdUpdateListaMovimentazione As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdUpdateListaMovimentazione.Parameters.AddWithValue("@Utente", Login.Utente & "")
            cmdUpdateListaMovimentazione.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            cmdUpdateListaMovimentazione.Parameters.AddWithValue("@ListaChiaviRigheOrigine", ListaChiaviRigheOrigine & "")
            cmdUpdateListaMovimentazione.Parameters.AddWithValue("@Azienda", Login.Azienda & "")

            ' A missing key or a row of another company updates zero rows, and that is reported as
            ' failure.
            If (cmdUpdateListaMovimentazione.ExecuteNonQuery() <> 1) Then
                Throw New System.Exception("er_ModificaRigaListaMovimentazione_" & Chiave)
            End If

            ' The current time and the caller's flag go to the follow-up call; if it fails, the
            ' whole method returns False, so the owning wrapper rolls back this UPDATE as well.
            If Not AggiornaQuantitaCompletataRigaListaMovimentazione(DBdata, DBdataTran, Chiave, _
                                                                     AggiornaDataUltimoAggiornamentoLista, DateTime.Now) Then
                Throw New System.Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained variant that changes only unit, quantity and origin references of one row, in
    ''' its own transaction, committed only on success.
    ''' </summary>
    Public Function ModificaQtaOrigineRigaListaMovimentazione(ByVal Chiave As Integer, _
                           ByVal UM As String, _
                           ByVal Quantita As Decimal, _
                           ByVal TipoListaChiaviOrigine As TipoListaChiaviOrigine, _
                           ByVal ListaChiaviRigheOrigine As String, _
                           ByVal AggiornaDataUltimoAggiornamentoLista As Boolean) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString() = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The False result of the inner overload is turned into an exception so that the catch
            ' performs the rollback.
            If Not ModificaQtaOrigineRigaListaMovimentazione(DBdata, DBdataTran, _
                                                             Chiave, UM, Quantita, _
                                                             TipoListaChiaviOrigine, ListaChiaviRigheOrigine, _
                                                             AggiornaDataUltimoAggiornamentoLista) Then
                Throw New System.Exception("er_ModificaQtaOrigineRigaListaMovimentazione_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try


    End Function

    ''' <summary>
    ''' Narrower update than ModificaRigaListaMovimentazione: warehouses, product, type, lot keys
    ''' and locations are left as they are. The same follow-up call on the row runs afterwards in
    ''' the caller's transaction.
    ''' </summary>
    Public Function ModificaQtaOrigineRigaListaMovimentazione(ByRef DBdata As Odbc.OdbcConnection, _
                           ByRef DBdataTran As Odbc.OdbcTransaction, _
                           ByVal Chiave As Integer, _
                           ByVal UM As String, _
                           ByVal Quantita As Decimal, _
                           ByVal TipoListaChiaviOrigine As TipoListaChiaviOrigine, _
                           ByVal ListaChiaviRigheOrigine As String, _
                           ByVal AggiornaDataUltimoAggiornamentoLista As Boolean) As Boolean

        Try

            Dim strSQL As String

            ' Parameter order: PWUTENTE, PWPROGRAMMA, LISTACHIAVIRIGHEORIGINE, DITTA, matching the
            ' AddWithValue calls below.
            strSQL = "UPDATE dt_maga_list_rows"
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            ' The unit is embedded as a validated literal; the quantity uses the same six-decimal
            ' rounding with a point as decimal separator.
            strSQL = strSQL & " UM='" & Utility.ValidateString(UM, MatchType.Alphanumeric) & "',"
            strSQL = strSQL & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " LISTACHIAVIRIGHEORIGINE=?,"
            ' TIPOLISTACHIAVIORIGINE is written together with LISTACHIAVIRIGHEORIGINE so that both
            ' origin fields change in the same statement.
            strSQL = strSQL & " TIPOLISTACHIAVIORIGINE=" & TipoListaChiaviOrigine
            strSQL = strSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strSQL = strSQL & " AND CHIAVE=" & Chiave

            Dim cmdUpdateListaMovimentazione As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdUpdateListaMovimentazione.Parameters.AddWithValue("@Utente", Login.Utente & "")
            cmdUpdateListaMovimentazione.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            cmdUpdateListaMovimentazione.Parameters.AddWithValue("@ListaChiaviRigheOrigine", ListaChiaviRigheOrigine & "")
            cmdUpdateListaMovimentazione.Parameters.AddWithValue("@Azienda", Login.Azienda & "")

            ' Zero rows updated, from an unknown key or a row of another company, makes the method
            ' return False.
            If (cmdUpdateListaMovimentazione.ExecuteNonQuery() <> 1) Then
                Throw New System.Exception("er_ModificaQtaOrigineRigaListaMovimentazione_" & Chiave)
            End If

            ' If the follow-up call fails, the caller's transaction must be rolled back; the
            ' owning wrapper does this by throwing.
            If Not AggiornaQuantitaCompletataRigaListaMovimentazione(DBdata, DBdataTran, Chiave, _
                                                                     AggiornaDataUltimoAggiornamentoLista, DateTime.Now) Then
                Throw New System.Exception("er_AggiornaQuantitaCompletataRigaListaMovimentazione_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection and transaction, updates the origin key and origin key list of one row
    ''' through the overload that takes a connection and transaction, and commits only when it
    ''' returns True. It returns False after rolling back on any failure.
    ''' </summary>
    Public Function ModificaListaChiaviOrigineRigaLista(ByVal Chiave As Integer, _
                           ByVal ChiaveOrigine As Integer, _
                           ByVal ListaChiaviRigheOrigine As String, _
                           ByVal TipoListaChiaviOrigine As TipoListaChiaviOrigine) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString() = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The overload called here reports failure as False, so the failure is raised here to
            ' reach the rollback in the catch.
            If Not ModificaListaChiaviOrigineRigaLista(DBdata, DBdataTran, _
                                                       Chiave, ChiaveOrigine, ListaChiaviRigheOrigine, TipoListaChiaviOrigine) Then
                Throw New System.Exception("er_ModificaListaChiaviOrigineRigaLista_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try


    End Function

End Class
