' Reads, saves and deletes the parameters and filters of statistics searches over ODBC
' connections. The read path starts from a session and program: the first overload finds the
' newest search number in st_pararicerche, the next loads that search's rows, and
' RecuperaParametriInTabellaStatistiche_Hash folds them into one Hashtable. Most operations come
' in pairs: one overload opens its own connection from Login.DBAziendaString, with a transaction
' for the writes, and passes it to an overload that works on a caller's connection. Most queries
' accept rows whose DITTA is null, empty or equal to Login.Azienda. Errors are logged with
' Utility.LogRecord and come back as Nothing or False instead of being thrown.
Imports TelnoVan

Partial Public Class FunzioniStatistiche

#Region "Variabili Private"

#End Region

#Region "Ricerca"

    ''' <summary>
    ''' Picks the highest RICERCA among rows with empty STATO for this session and program. If there
    ''' is no row, or MAX returns NULL, IDRicerca stays 0 and an empty Hashtable is returned.
    ''' Nothing is returned only when something fails.
    ''' </summary>
    Public Function RecuperaParametriInTabellaStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByVal Sessione As String, ByVal Programma As String) As Hashtable
        Try
            Dim Hasch As Hashtable = New Hashtable
            ' ODBC binds the ? markers by position, so the AddWithValue calls must follow the
            ' order of the markers in the text. The "@" names are not used for binding.
            Dim Part_sql As String = "SELECT MAX(RICERCA) FROM st_pararicerche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Part_sql &= " AND (STATO IS NULL OR STATO='')"
            Part_sql &= " AND SESSIONE=?"
            Part_sql &= " AND PROGRAMMA=?"
            Dim Command_SQL = New Odbc.OdbcCommand(Part_sql, DBdata)
            ' Appending "" turns a Nothing argument into an empty string, so no parameter is bound
            ' as null.
            Command_SQL.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            Command_SQL.Parameters.AddWithValue("@Sessione", Sessione & "")
            Command_SQL.Parameters.AddWithValue("@Programma", Programma & "")
            Dim IDRicerca As Integer = 0
            Dim Result = Command_SQL.ExecuteScalar
            If Result IsNot DBNull.Value AndAlso Result IsNot Nothing Then
                ' A scalar that does not parse as an integer throws here and ends in the Catch, so
                ' the caller gets Nothing.
                IDRicerca = Integer.Parse(Result)
            End If
            If IDRicerca > 0 Then
                ' The inner overload reports failure by returning Nothing. Turning that into an
                ' exception sends it to the log with the search number and program in the message.
                Hasch = RecuperaParametriInTabellaStatistiche(DBdata, IDRicerca, Programma)
                If Hasch Is Nothing Then
                    Throw New Exception("er_RecuperaParametriInTabellaStatistiche_" & IDRicerca & "_" & Programma)
                End If
            End If
            Return Hasch
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection for one read. The Finally closes it when an exception left it
    ''' open.
    ''' </summary>
    Public Function RecuperaParametriInTabellaStatistiche(ByVal ChiaveRicerca As Integer, ByVal Programma As String) As Hashtable
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Hasch As Hashtable = RecuperaParametriInTabellaStatistiche(DBdata, ChiaveRicerca, Programma)
            DBdata.Close()
            Return Hasch
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State = ConnectionState.Open Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads every row of one search for the program, with the same company and empty-STATO filters
    ''' as the lookup above. ChiaveRicerca is an Integer and is written into the text; the company
    ''' and program are bound in that order.
    ''' </summary>
    Public Function RecuperaParametriInTabellaStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRicerca As Integer, ByVal Programma As String) As Hashtable
        Try

            Dim Part_sql As String = "SELECT * FROM st_pararicerche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Part_sql &= " AND (STATO IS NULL OR STATO='')"
            Part_sql &= " AND RICERCA=" & ChiaveRicerca
            Part_sql &= " AND PROGRAMMA=?"

            Dim Command_SQL = New Odbc.OdbcCommand(Part_sql, DBdata)
            Command_SQL.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            Command_SQL.Parameters.AddWithValue("@Programma", Programma & "")

            Dim Adapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Command_SQL)
            Dim Temp_DataTables As DataTable = New DataTable

            Adapter.Fill(Temp_DataTables)

            Dim Hasch As Hashtable = RecuperaParametriInTabellaStatistiche_Hash(Temp_DataTables)
            Return Hasch
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each row becomes one or more entries keyed by CAMPO. For example, CAMPO "zona" with MODALITA
    ''' "daa" and VALORE "10,20" gives zona_modalita="daa", zona_valore1="10" and zona_valore2="20".
    ''' An empty table gives an empty Hashtable. Any duplicate key, in the Hashtable or in a
    ''' SortedList, makes Add throw, so the whole result becomes Nothing.
    ''' </summary>
    Public Function RecuperaParametriInTabellaStatistiche_Hash(ByRef DBTable As DataTable) As Hashtable
        Try
            Dim Hasch As Hashtable = New Hashtable
            Dim FiltroDataDett As SortedList = New SortedList
            Dim FiltroDataVal As SortedList = New SortedList
            Dim FiltroDataFor As SortedList = New SortedList
            Dim Righe = DBTable.Rows.GetEnumerator
            Do While Righe.MoveNext
                ' Only the first row's RICERCA is kept. When the rows come from the overload
                ' above, they all share one RICERCA.
                If Not Hasch.Contains("CHIAVERICERCA") Then Hasch.Add("CHIAVERICERCA", Righe.Current("RICERCA"))
                Dim Valore As String = Righe.Current("VALORE").ToString
                Dim Campo As String = Righe.Current("CAMPO").ToString
                ' The prefixes are tested in this order and may appear anywhere in the name. The
                ' key is the text between the first and second underscore, so "dettaglio_3" is
                ' stored under "3" and built by RiempiStrutturaParametro from the current row.
                If Campo.ToString.Contains("dettaglio_") Then
                    FiltroDataDett.Add(Campo.Split("_")(1), RiempiStrutturaParametro(Righe))
                ElseIf Campo.ToString.Contains("valore_") Then
                    FiltroDataVal.Add(Campo.Split("_")(1), RiempiStrutturaParametro(Righe))
                ElseIf Campo.ToString.Contains("formula_") Then
                    FiltroDataFor.Add(Campo.Split("_")(1), RiempiStrutturaParametro(Righe))
                Else
                    ' A null MODALITA gives "" through ToString and falls into the last case. Any
                    ' MODALITA not listed is skipped without adding an entry.
                    Select Case Righe.Current("MODALITA").ToString
                        Case "daa"
                            Hasch.Add(Campo & "_modalita", Righe.Current("MODALITA"))
                            ' "daa" expects two values separated by a comma. A VALORE without a
                            ' comma makes ElementAt(1) throw, and the method returns Nothing.
                            Hasch.Add(Campo & "_valore1", Valore.Split(",").ElementAt(0))
                            Hasch.Add(Campo & "_valore2", Valore.Split(",").ElementAt(1))
                        Case "like", "uguale", "multi", "escludi", "aggiungi"
                            Hasch.Add(Campo & "_modalita", Righe.Current("MODALITA"))
                            ' The single-value modes always get an empty _valore2, so readers find
                            ' the same three keys as for "daa".
                            Hasch.Add(Campo & "_valore1", Valore)
                            Hasch.Add(Campo & "_valore2", "")
                        Case ""
                            ' The row is stored under the bare CAMPO with the raw VALORE object,
                            ' which may be DBNull.
                            Hasch.Add(Campo, Righe.Current("VALORE"))
                    End Select
                End If
            Loop
            ' Each sub-list is added only when it has entries, so callers must check that the key
            ' exists before reading it.
            If FiltroDataDett.Count > 0 Then Hasch.Add("hashdettagli", FiltroDataDett)
            If FiltroDataVal.Count > 0 Then Hasch.Add("hashvalori", FiltroDataVal)
            If FiltroDataFor.Count > 0 Then Hasch.Add("hashformule", FiltroDataFor)

            Return Hasch
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own connection and transaction. The commit runs after the inner call
    ''' returns. Rollback happens only when an exception reaches this method.
    ''' </summary>
    Public Function SalvaInTabellaDatiFiltriStatistiche(ByVal Applicazione As String, ByVal Sessione As String, ByVal Ricerca As String, ByVal Stato As String, ByVal Modalita As String, ByVal Campo As String, ByVal Valore As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim Ok As Boolean = SalvaInTabellaDatiFiltriStatistiche(DBdata, DBdataTran, Applicazione, Sessione, Ricerca, Stato, Modalita, Campo, Valore)
            DBdataTran.Commit()
            DBdata.Close()
            Return Ok
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State = ConnectionState.Open Then DBdata.Close()
        End Try
    End Function

    Public Function SalvaInTabellaDatiFiltriStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                        ByVal Applicazione As String, ByVal Sessione As String, ByVal Ricerca As String, ByVal Stato As String, ByVal Modalita As String, ByVal Campo As String, ByVal Valore As String) As Boolean
        Try
            ' INUSE, USERINUSE and PRGINUSE are fixed at 0, '' and ''. The other eight values bind
            ' in order: company, session, search, state, mode, program (from Applicazione), field
            ' and value.
            Dim Part_SQL As String = "INSERT INTO tm_st_filtricerche(DITTA,INUSE,USERINUSE,PRGINUSE,SESSIONE,RICERCA,STATO,MODALITA,PROGRAMMA,CAMPO,VALORE) VALUES("
            Part_SQL &= "?,0,'','',?,?,?,?,?,?,?"
            Part_SQL &= ")"

            Dim cmd_SQL As New Odbc.OdbcCommand(Part_SQL, DBdata, DBdataTran)
            cmd_SQL.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            cmd_SQL.Parameters.AddWithValue("@Sessione", Sessione & "")
            cmd_SQL.Parameters.AddWithValue("@Ricerca", Ricerca & "")
            cmd_SQL.Parameters.AddWithValue("@Stato", Stato & "")
            cmd_SQL.Parameters.AddWithValue("@Modalita", Modalita & "")
            cmd_SQL.Parameters.AddWithValue("@Applicazione", Applicazione & "")
            cmd_SQL.Parameters.AddWithValue("@Campo", Campo & "")
            cmd_SQL.Parameters.AddWithValue("@Valore", Valore & "")

            ' The insert must affect exactly one row. Any other count is reported as a failure
            ' through the Catch.
            If cmd_SQL.ExecuteNonQuery() <> 1 Then Throw New Exception("er_SalvaInTabellaDatiParametri")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction, so the delete commits as soon as it runs.
    ''' </summary>
    Public Function EliminaRigheTabellaStatistiche(ByVal Sessione As String, ByVal Applicazione As String, ByVal Ricerca As String, ByVal EliminaSalvate As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ok As Boolean = EliminaRigheTabellaStatistiche(DBdata, Sessione, Applicazione, Ricerca, EliminaSalvate)
            DBdata.Close()
            Return ok
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Every filter after the company one is optional, and an empty argument widens the delete.
    ''' With empty Applicazione, Sessione and Ricerca and EliminaSalvate True, every row for the
    ''' company goes, including those with null or empty DITTA. A Nothing argument compares equal to
    ''' "" in VB and counts as empty.
    ''' </summary>
    Public Function EliminaRigheTabellaStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByVal Sessione As String, ByVal Applicazione As String, ByVal Ricerca As String, ByVal EliminaSalvate As Boolean) As Boolean
        Try
            Dim Part_SQL As String = "DELETE FROM st_pararicerche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            If Applicazione <> "" Then Part_SQL &= " AND PROGRAMMA=?"
            If Sessione <> "" Then Part_SQL &= " AND SESSIONE=?"
            If Ricerca <> "" Then Part_SQL &= " AND RICERCA=?"
            ' Unless EliminaSalvate is True, only rows with empty UTENTE, DATA 0 and empty
            ' NOMERICERCA are removed, which keeps searches that carry a user, date or name.
            If EliminaSalvate = False Then Part_SQL &= " AND UTENTE='' AND DATA=0 AND NOMERICERCA=''"

            Dim cmd_SQL As New Odbc.OdbcCommand(Part_SQL, DBdata)
            cmd_SQL.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            ' The parameters are added under the same conditions and in the same order as the
            ' clauses above, so the positional markers stay aligned.
            If Applicazione <> "" Then cmd_SQL.Parameters.AddWithValue("@Applicazione", Applicazione)
            If Sessione <> "" Then cmd_SQL.Parameters.AddWithValue("@Sessione", Sessione)
            If Ricerca <> "" Then cmd_SQL.Parameters.AddWithValue("@Ricerca", Ricerca)
            ' Deleting zero rows counts as success; only a negative count is treated as an error.
            If cmd_SQL.ExecuteNonQuery() < 0 Then Throw New Exception("er_EliminaRigheTabellaStatistiche")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the other transactional wrappers: the commit follows the inner call, and
    ''' rollback happens only when an exception arrives here.
    ''' </summary>
    Public Function EliminaRigheFiltriStatistiche(ByVal Sessione As String, ByVal Applicazione As String, ByVal Ricerca As String, ByVal Stato As String, ByVal Modalita As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction()
            Dim ok As Boolean = EliminaRigheFiltriStatistiche(DBdata, DBDataTran, Sessione, Applicazione, Ricerca, Stato, Modalita)
            DBDataTran.Commit()
            DBdata.Close()
            Return ok
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' SESSIONE is the only required filter, and there is no DITTA clause. Arguments that are empty
    ''' or only blanks leave their column out of the WHERE.
    ''' </summary>
    Public Function EliminaRigheFiltriStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Sessione As String, ByVal Applicazione As String, ByVal Ricerca As String, ByVal Stato As String, ByVal Modalita As String) As Boolean
        Try
            Dim Part_SQL As String = "DELETE FROM tm_st_filtricerche WHERE SESSIONE=?"
            If (Applicazione & "").Trim <> "" Then Part_SQL &= " AND PROGRAMMA=?"
            If (Ricerca & "").Trim <> "" Then Part_SQL &= " AND RICERCA=?"
            If (Stato & "").Trim <> "" Then Part_SQL &= " AND STATO=?"
            If (Modalita & "").Trim <> "" Then Part_SQL &= " AND MODALITA=?"

            Dim cmd_SQL As Odbc.OdbcCommand = Nothing
            ' The caller may pass Nothing as the transaction, and the command then runs without
            ' one.
            If DBDataTran Is Nothing Then
                cmd_SQL = New Odbc.OdbcCommand(Part_SQL, DBdata)
            Else
                cmd_SQL = New Odbc.OdbcCommand(Part_SQL, DBdata, DBDataTran)
            End If
            cmd_SQL.Parameters.AddWithValue("@Sessione", Sessione & "")
            If (Applicazione & "").Trim <> "" Then cmd_SQL.Parameters.AddWithValue("@Applicazione", Applicazione)
            If (Ricerca & "").Trim <> "" Then cmd_SQL.Parameters.AddWithValue("@Ricerca", Ricerca)
            If (Stato & "").Trim <> "" Then cmd_SQL.Parameters.AddWithValue("@Stato", Stato)
            If (Modalita & "").Trim <> "" Then cmd_SQL.Parameters.AddWithValue("@Modalita", Modalita)
            If cmd_SQL.ExecuteNonQuery() < 0 Then Throw New Exception("er_EliminaRigheTabellaStatistiche")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function RecuperaFiltriInTabellaStatistiche(ByVal ChiaveRicerca As Integer, ByVal Stato As String, ByVal Modalita As String, ByVal Programma As String) As Hashtable
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Hasch As Hashtable = RecuperaFiltriInTabellaStatistiche(DBdata, ChiaveRicerca, Stato, Modalita, Programma)
            DBdata.Close()
            Return Hasch
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State = ConnectionState.Open Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns a map of CAMPO to VALORE for one search, state, mode and program. STATO and MODALITA
    ''' are always bound, so an empty argument matches only rows with an empty value, not every row.
    ''' </summary>
    Public Function RecuperaFiltriInTabellaStatistiche(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRicerca As Integer, ByVal Stato As String, ByVal Modalita As String, ByVal Programma As String) As Hashtable
        Try
            Dim Part_sql As String = "SELECT * FROM tm_st_filtricerche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Part_sql &= " AND RICERCA=" & ChiaveRicerca
            Part_sql &= " AND STATO=?"
            Part_sql &= " AND MODALITA=?"
            Part_sql &= " AND PROGRAMMA=?"

            Dim cmd_SQL As Odbc.OdbcCommand = Nothing
            Dim Part_SelectFiltri As String = ""

            cmd_SQL = New Odbc.OdbcCommand(Part_sql, DBdata)
            cmd_SQL.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            cmd_SQL.Parameters.AddWithValue("@Stato", Stato & "")
            cmd_SQL.Parameters.AddWithValue("@Modalita", Modalita & "")
            cmd_SQL.Parameters.AddWithValue("@Programma", Programma & "")

            Dim Adapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(cmd_SQL)
            Dim Temp_DataTables As DataTable = New DataTable

            Adapter.Fill(Temp_DataTables)

            Dim Hasch As Hashtable = New Hashtable
            ' A CAMPO that appears twice makes Add throw, and the caller gets Nothing. No rows
            ' gives an empty Hashtable.
            For Each Riga In Temp_DataTables.Rows
                Hasch.Add(Riga("CAMPO"), Riga("VALORE"))
            Next
            Return Hasch
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Opens a connection and transaction around the delete from the working tables of the search.
    ''' </summary>
    Public Function EliminaRigheTabellaStatisticheTemp(ByVal Sessione As String, ByVal Applicazione As String, ByVal Ricerca As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim Ok As Boolean = EliminaRigheTabellaStatisticheTemp(DBdata, DBdataTran, Sessione, Applicazione, Ricerca)
            DBdataTran.Commit()
            DBdata.Close()
            Return Ok
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State Then DBdata.Close()
        End Try
    End Function

    Public Function EliminaRigheTabellaStatisticheTemp(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Sessione As String, ByVal Applicazione As String, ByVal Ricerca As String) As Boolean
        Try
            Dim Part_SQL As String = ""
            Dim Test_Ricerca As String = Ricerca
            If Test_Ricerca = "" Then
                Test_Ricerca = Utility.GetCodeValue(Login.DBAziendaString, "st_pararicerche_head", Sessione, "SESSIONE", "CHIAVE", True, Nothing, "")
            End If
            ' The target table comes from Applicazione, and only fixed names are possible. For
            ' example, "StatisticheMagazzino" selects tm_st_ricerche_maga, and any other value,
            ' including empty, leaves tm_st_ricerche.
            Dim Tabella As String = "tm_st_ricerche"
            Select Case Applicazione
                Case "StatisticheMagazzino"
                    Tabella = "tm_st_ricerche_maga"
                Case "StatisticheConsegnato"
                    Tabella = "tm_st_ricerche_cons"
                Case "StatSellInWeekly"
                    Tabella = "tm_stw_ricerche"
            End Select
            Part_SQL = "DELETE FROM " & Tabella
            Part_SQL &= " WHERE SESSIONE=?"
            ' With an empty Ricerca, every row of the session in that table is deleted. There is
            ' no DITTA filter.
            If Ricerca <> "" Then Part_SQL &= " AND RICERCA=?"
            Dim cmd_SQL As New Odbc.OdbcCommand(Part_SQL, DBdata, DBDataTran)
            cmd_SQL.Parameters.AddWithValue("@Sessione", Sessione & "")
            If Ricerca <> "" Then cmd_SQL.Parameters.AddWithValue("@Ricerca", Ricerca)
            If cmd_SQL.ExecuteNonQuery() < 0 Then Throw New Exception("er_EliminaRigheTabellaStatisticheTemp")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the caller's Hashtable with the pw_stat_conf rows for one type and program, keyed by
    ''' CODICE. Nothing is returned. A failure is only logged, and the table may be left partly
    ''' filled.
    ''' </summary>
    Public Sub SalvaDatiTemporanei_RiempiHashValori(ByRef DBDataLettura As Odbc.OdbcConnection, ByVal Programma As String, ByRef HashDaRiempire As Hashtable, ByVal Tipo As String)
        Try
            Dim Part_SQL As String = "SELECT * FROM pw_stat_conf WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Part_SQL &= " AND (STATO IS NULL OR STATO='')"
            Part_SQL &= " AND TIPO=?"
            Part_SQL &= " AND PROGRAMMA=?"

            Dim cmd_SQL As New Odbc.OdbcCommand(Part_SQL, DBDataLettura)
            cmd_SQL.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            cmd_SQL.Parameters.AddWithValue("@Tipo", Tipo & "")
            cmd_SQL.Parameters.AddWithValue("@Programma", Programma & "")
            Dim Da_SQL As New Odbc.OdbcDataAdapter(cmd_SQL)
            Dim Dt_SQL As New DataTable

            Da_SQL.Fill(Dt_SQL)
            Dim Temp_DataTables = Dt_SQL.Rows.GetEnumerator
            ' DETTAGLIO and FILTRODATA rows become Dettaglio objects built from the row's columns.
            ' Every other type stores the plain DESCRIZIONE. A CODICE that is already in the table
            ' makes Add throw, and filling stops.
            If Tipo = "DETTAGLIO" OrElse Tipo = "FILTRODATA" Then
                Do While Temp_DataTables.MoveNext()
                    Dim Campo As New Dettaglio
                    Campo.Codice = Temp_DataTables.Current("CODICE")
                    Campo.Descrizione = Temp_DataTables.Current("DESCRIZIONE")
                    Campo.Tabella = Temp_DataTables.Current("TABELLA")
                    Campo.DataBase = Temp_DataTables.Current("DB")
                    Campo.CampoCodice = Temp_DataTables.Current("CAMPOCODICE")
                    Campo.CampoDescrizione = Temp_DataTables.Current("CAMPODESCRIZIONE")
                    Campo.Condizione = Temp_DataTables.Current("CONDIZIONE")
                    Campo.LunghezzaMax = Temp_DataTables.Current("LUNGHEZZAMAXDESCRIZIONE")
                    HashDaRiempire.Add(Temp_DataTables.Current("CODICE"), Campo)
                Loop
            Else
                Do While Temp_DataTables.MoveNext
                    HashDaRiempire.Add(Temp_DataTables.Current("CODICE"), Temp_DataTables.Current("DESCRIZIONE"))
                Loop
            End If
            ' For STATO, the RAGGRUPPAMENTO entry holds a comma-separated list of codes and is
            ' replaced by their descriptions. For example, "A,B,X" with A→"Alfa", B→"Beta" and X
            ' absent becomes "Alfa,Beta".
            If Tipo = "STATO" Then
                ' The loop runs over a clone because writing into a Hashtable while enumerating it
                ' would invalidate the enumerator.
                Dim HashDaRiempire_Copy As Hashtable = DirectCast(HashDaRiempire.Clone, Hashtable)
                For Each chiavi As DictionaryEntry In HashDaRiempire_Copy
                    If chiavi.Key = "RAGGRUPPAMENTO" Then
                        Dim Ragg As String = chiavi.Value
                        Dim RaggDescrizione As String = ""
                        Dim ArrayRagg As String() = Ragg.Split(",")
                        For Each Itm As String In ArrayRagg
                            If HashDaRiempire.ContainsKey(Itm) Then 'Se è contenuto lo aggiungo
                                RaggDescrizione &= HashDaRiempire(Itm) & ","
                            End If
                        Next
                        ' Drops the separator left after the last description that was added.
                        If RaggDescrizione.EndsWith(",") Then RaggDescrizione = RaggDescrizione.TrimEnd(",")
                        HashDaRiempire("RAGGRUPPAMENTO") = RaggDescrizione
                    End If
                Next
            End If
            ' The check counts everything in the table, including entries the caller put there
            ' before. An empty table only produces a log record, since the Catch does not rethrow.
            If HashDaRiempire.Count <= 0 Then Throw New Exception("er_SalvaDatiTemporanei_RiempiHashValori_" & Tipo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
