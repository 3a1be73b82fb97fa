' Reads, inserts and deletes rows of the dt_ferie table for the logged-in company, turning each
' row read into an element of an ArrayList through RiempiStrutturaRichiestaFerie. Each public
' operation comes as a chain of overloads. The outermost opens its own ODBC connection, and for
' writes its own transaction, which it commits or rolls back. A middle overload reuses an open
' connection and passes Nothing as the transaction. The last does the work on whatever connection
' and transaction it is given. Errors are logged with Utility.LogRecord and reported as Nothing,
' -1 or False instead of being rethrown, so callers must check the return value.
Imports System.Globalization

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Opens a private connection on the company database string and delegates to the transaction
    ''' overload with no transaction. The Finally closes the connection even when something throws
    ''' after Open. A Nothing result means an error was logged here or in the delegate, while an
    ''' empty list means no rows matched.
    ''' </summary>
    Public Function RecuperaListaFerie(ByVal Anno As Integer, ByVal Applicazione As ApplicazioneFerie,
                                       ByVal Squadra As String, ByVal Dipendente As String,
                                       ByVal CalendarioDip As Boolean, Optional ByVal Approvazione As Approvazione = Approvazione.Nessuno) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Dim TmpArray As ArrayList
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TmpArray = RecuperaListaFerie(DBData, Nothing, Anno, Applicazione, Squadra, Dipendente, CalendarioDip, Approvazione)
            DBData.Close()
            Return TmpArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns DBData: it must already be open, and it is neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaListaFerie(ByRef DBData As Odbc.OdbcConnection, ByVal Anno As Integer, ByVal Applicazione As ApplicazioneFerie,
                                       ByVal Squadra As String, ByVal Dipendente As String,
                                       ByVal CalendarioDip As Boolean, Optional ByVal Approvazione As Approvazione = Approvazione.Nessuno) As ArrayList
        Try
            Return RecuperaListaFerie(DBData, Nothing, Anno, Applicazione, Squadra, Dipendente, CalendarioDip, Approvazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaFerie(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Anno As Integer,
                                       ByVal Applicazione As ApplicazioneFerie, ByVal Squadra As String, ByVal Dipendente As String,
                                       ByVal CalendarioDip As Boolean, Optional ByVal Approvazione As Approvazione = Approvazione.Nessuno) As ArrayList
        Try
            ' The base filter keeps rows of the current company or rows with no company, and only
            ' rows whose STATO is null or blank. Every query in this file starts from the same
            ' filter.
            Dim StrQuery As String = "SELECT * FROM dt_ferie " &
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' DATAINIZIO is compared as a yyyyMMdd number: Anno 2024 gives the bounds 20240101 and
            ' 20241231, and PadLeft keeps short years at four digits, so 987 becomes 09870101.
            ' Only the start date is tested, so a row running from 20241230 to 20250105 appears
            ' for 2024 and not for 2025.
            StrQuery += " AND DATAINIZIO >= " & Anno.ToString.PadLeft(4, "0") & "0101" &
                        " AND DATAINIZIO <= " & Anno.ToString.PadLeft(4, "0") & "1231"
            ' In calendar mode with a team or an employee given, Applicazione is ignored. A row
            ' matches when its SQUADRA is blank or equal to the team, and its DIPENDENTE is blank
            ' or equal to the employee. For example, Squadra "A" with a blank Dipendente adds "
            ' AND ( (SQUADRA = '' OR SQUADRA = 'A') )". With both blank, calendar mode falls
            ' through to the scope filter below.
            If CalendarioDip = True AndAlso ((Squadra & "").Trim <> "" OrElse (Dipendente & "").Trim <> "") Then
                StrQuery &= " AND ("
                If (Squadra & "").Trim <> "" Then
                    StrQuery &= " (SQUADRA = '' OR SQUADRA = '" & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "') "
                    ' The AND is written only when both groups are present, so the parenthesised
                    ' condition never ends on a dangling operator.
                    If (Dipendente & "").Trim <> "" Then StrQuery &= " AND "
                End If
                If (Dipendente & "").Trim <> "" Then StrQuery &= " ( DIPENDENTE = '' OR DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "')"
                StrQuery &= ")"
            Else
                ' Outside calendar mode, the scope selects APPLICAZIONE by its integer value and,
                ' for team or employee scope, the matching key column. An Applicazione value with
                ' no Case adds no scope condition at all, so every row of the year is returned.
                Select Case Applicazione
                    'Ricavo le ferie Aziendali in tutti i casi
                    Case ApplicazioneFerie.Aziendale : StrQuery &= " AND APPLICAZIONE = " & Applicazione
                    Case ApplicazioneFerie.Squadra
                        StrQuery &= " AND APPLICAZIONE = " & Applicazione
                        ' A blank Squadra becomes SQUADRA = '', which matches only rows that have
                        ' no team.
                        StrQuery &= " AND SQUADRA = '" & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "'"
                    Case ApplicazioneFerie.Dipendente
                        StrQuery &= " AND APPLICAZIONE = " & Applicazione
                        StrQuery &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "'"
                End Select
            End If
            ' Approvazione.Nessuno means no approval filter; any other value is compared by its
            ' integer.
            If (Approvazione <> Approvazione.Nessuno) Then StrQuery &= " AND APPROVAZIONE = " & Approvazione
            ' A Nothing enumerator is turned into an exception that carries the SQL text into the
            ' log, and the method then returns Nothing instead of a partial list.
            Dim myEnumerator As Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrQuery, Nothing)
            If myEnumerator Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrQuery)
            Dim TmpArray As New ArrayList
            While myEnumerator.MoveNext
                ' Each row becomes one element, in whatever order the database returns them,
                ' because the query has no ORDER BY.
                TmpArray.Add(RiempiStrutturaRichiestaFerie(myEnumerator))
            End While
            Return TmpArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection handling as the first RecuperaListaFerie: a private company-database
    ''' connection, no transaction, and closing guaranteed by the Finally.
    ''' </summary>
    Public Function RecuperaListaRichiesteFerie(ByVal Anno As Integer, ByVal ListaFunzioni As Generic.Dictionary(Of String, String),
                                                ByVal AlberoSottoposti As ArrayList, Optional ByVal Approvazione As Approvazione = Approvazione.Nessuno,
                                                Optional ByVal FiltroDipendente As String = "") As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Dim TmpArray As ArrayList
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TmpArray = RecuperaListaRichiesteFerie(DBData, Nothing, Anno, ListaFunzioni, AlberoSottoposti, Approvazione, FiltroDipendente)
            DBData.Close()
            Return TmpArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaListaRichiesteFerie(ByRef DBData As Odbc.OdbcConnection, ByVal Anno As Integer,
                                                ByVal ListaFunzioni As Generic.Dictionary(Of String, String),
                                                ByVal AlberoSottoposti As ArrayList, Optional ByVal Approvazione As Approvazione = Approvazione.Nessuno,
                                                Optional ByVal FiltroDipendente As String = "") As ArrayList
        Try
            Return RecuperaListaRichiesteFerie(DBData, Nothing, Anno, ListaFunzioni, AlberoSottoposti, Approvazione, FiltroDipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaRichiesteFerie(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Anno As Integer,
                                                ByVal ListaFunzioni As Generic.Dictionary(Of String, String),
                                                ByVal AlberoSottoposti As ArrayList, Optional ByVal Approvazione As Approvazione = Approvazione.Nessuno,
                                                Optional ByVal FiltroDipendente As String = "") As ArrayList
        Try
            ' Same company, status and start-year filter as RecuperaListaFerie, so the same
            ' single-year rule on DATAINIZIO applies.
            Dim StrQuery As String = "SELECT * FROM dt_ferie " &
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            StrQuery += " AND DATAINIZIO >= " & Anno.ToString.PadLeft(4, "0") & "0101" &
                        " AND DATAINIZIO <= " & Anno.ToString.PadLeft(4, "0") & "1231"
            If (Approvazione <> Approvazione.Nessuno) Then StrQuery &= " AND APPROVAZIONE = " & Approvazione
            ' A non-blank FiltroDipendente narrows the result to that one employee. Otherwise the
            ' result covers every code in AlberoSottoposti.
            If (FiltroDipendente & "").Trim <> "" Then
                ' ArrayList.Contains compares with Equals, so the trimmed code must match an
                ' element exactly, including case and spacing. An employee found in the tree
                ' always gets the restricted query.
                Dim StrAdded As Boolean = Not AlberoSottoposti Is Nothing AndAlso AlberoSottoposti.Contains((FiltroDipendente & "").Trim)
                ' When the employee is outside the tree, the query is restricted only if
                ' GESTISCITUTTIDIP is "False" or missing or blank. A value of "True" adds
                ' no employee condition at all. Boolean.Parse throws on any other text, and the
                ' method then returns Nothing. ListaFunzioni must not be Nothing in that case.
                Dim StrManage As Boolean = If(StrAdded = True, True, If(ListaFunzioni.ContainsKey("GESTISCITUTTIDIP") AndAlso
                                                                        (ListaFunzioni.Item("GESTISCITUTTIDIP") & "").Trim <> "",
                                                                         Not Boolean.Parse((ListaFunzioni.Item("GESTISCITUTTIDIP") & "").Trim), True))
                ' When restricted, a row passes if it applies to everyone (blank employee and
                ' blank team), if it names this employee, or if its team is the team
                ' an_hr_dip_coac records for the employee. The = comparison expects that subquery
                ' to yield one SQUADRA. An employee with no row there matches no team rows.
                If StrManage = True Then
                    StrQuery &= " AND ((DIPENDENTE = '' AND SQUADRA = '') "
                    StrQuery &= " OR DIPENDENTE = '" & Utility.ValidateString((FiltroDipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "'"
                    StrQuery &= " OR SQUADRA = (SELECT SQUADRA FROM an_hr_dip_coac WHERE " &
                                "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND " &
                                "(STATO IS NULL OR STATO = '') AND " &
                                "CODDIPENDENTE = '" & Utility.ValidateString((FiltroDipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "')"
                    StrQuery &= ")"
                End If
            Else
                ' Builds a comma-joined list of validated, trimmed codes and skips blank entries:
                ' {"A01", " ", "B02 "} gives "A01,B02".
                Dim AlberoInLineAux As String = ""
                If Not AlberoSottoposti Is Nothing Then
                    For Each Sottoposto As String In AlberoSottoposti
                        If (Sottoposto & "").Trim <> "" Then AlberoInLineAux &= Utility.ValidateString((Sottoposto & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & ","
                    Next
                    ' TrimEnd drops the trailing separator, and the Replace below turns "A01,B02"
                    ' into 'A01','B02' inside the IN parentheses.
                    If AlberoInLineAux.EndsWith(",") Then AlberoInLineAux = AlberoInLineAux.TrimEnd(",")
                End If
                ' With no tree, or a tree of only blanks, the list becomes IN (''). That matches
                ' every row whose DIPENDENTE is blank, so team-scope rows pass as well as
                ' company-wide ones.
                StrQuery &= " AND ((DIPENDENTE = '' AND SQUADRA = '') "
                StrQuery &= " OR DIPENDENTE IN ('" & AlberoInLineAux.Replace(",", "','") & "')"
                ' Team rows pass when their SQUADRA belongs to any tree member in an_hr_dip_coac,
                ' under the same company and status filter.
                StrQuery &= " OR SQUADRA IN (SELECT SQUADRA FROM an_hr_dip_coac WHERE " &
                            "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND " &
                            "(STATO IS NULL OR STATO = '') AND " &
                            "CODDIPENDENTE IN ('" & AlberoInLineAux.Replace(",", "','") & "')" &
                            ")"
                StrQuery &= ")"
            End If
            ' Failure handling is the same as in RecuperaListaFerie: a Nothing enumerator becomes
            ' a logged exception and a Nothing result.
            Dim myEnumerator As Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrQuery, Nothing)
            If myEnumerator Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrQuery)
            Dim TmpArray As New ArrayList
            While myEnumerator.MoveNext
                TmpArray.Add(RiempiStrutturaRichiestaFerie(myEnumerator))
            End While
            Return TmpArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Outer overload: opens and closes its own company-database connection, with no transaction.
    ''' </summary>
    Public Function RecuperaListaRichiesteFerieDipendente(ByVal Dipendente As String, Optional ByVal Approvazione As Approvazione = Approvazione.Nessuno) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Dim TmpArray As ArrayList
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            TmpArray = RecuperaListaRichiesteFerieDipendente(DBData, Nothing, Dipendente, Approvazione)
            DBData.Close()
            Return TmpArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection as is, passing no transaction.
    ''' </summary>
    Public Function RecuperaListaRichiesteFerieDipendente(ByRef DBData As Odbc.OdbcConnection, ByVal Dipendente As String,
                                                          Optional ByVal Approvazione As Approvazione = Approvazione.Nessuno) As ArrayList
        Try
            Return RecuperaListaRichiesteFerieDipendente(DBData, Nothing, Dipendente, Approvazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaRichiesteFerieDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                                          ByVal Dipendente As String,
                                                          Optional ByVal Approvazione As Approvazione = Approvazione.Nessuno) As ArrayList
        Try
            ' This query has no year bounds, so it returns the employee's active rows from every
            ' year. Rows scoped to a team or to the whole company are excluded, because DIPENDENTE
            ' must equal the given code. A blank Dipendente matches rows whose DIPENDENTE is
            ' blank.
            Dim StrQuery As String = "SELECT * FROM dt_ferie " &
                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            StrQuery &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            If (Approvazione <> Approvazione.Nessuno) Then StrQuery &= " AND APPROVAZIONE = " & Approvazione
            Dim myEnumerator As Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrQuery, Nothing)
            If myEnumerator Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrQuery)
            Dim TmpArray As New ArrayList
            While myEnumerator.MoveNext
                TmpArray.Add(RiempiStrutturaRichiestaFerie(myEnumerator))
            End While
            Return TmpArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections on the archive database string, not the company string the read
    ''' methods use, and begins a transaction only on DBData. Work done through DBDataRead is
    ''' therefore outside the transaction. The commit happens only when the delegate returns a
    ''' positive key.
    ''' </summary>
    Public Function InserisciRichiestaFerie(ByVal Dipendente As String, ByVal Squadra As String, ByVal DataInizio As Integer,
                                            ByVal DataFine As Integer, ByVal Descrizione As String,
                                            ByVal Applicazione As ApplicazioneFerie, ByVal Approvazione As Approvazione,
                                            ByVal Giustificativo As String) As Integer
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataRead As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim Result As Integer
        Try
            DBData.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBDataRead.ConnectionString = Login.DBArchivioString
            DBDataRead.Open()
            DBDataTran = DBData.BeginTransaction
            Result = InserisciRichiestaFerie(DBData, DBDataRead, DBDataTran, Dipendente, Squadra, DataInizio, DataFine, Descrizione, Applicazione, Approvazione, Giustificativo)
            ' The delegate logs its own errors and returns -1 instead of throwing, so this check
            ' is what turns a failure into a rollback and a -1 result.
            If Result <= 0 Then
                Throw New Exception("er_InserisciRichiestaFerie")
            Else
                DBDataTran.Commit()
                DBData.Close()
                DBDataRead.Close()
                Return Result
            End If
        Catch TmpException As Exception
            Utility.LogRecord(TmpException, Login.Utente)
            ' DBDataTran is still Nothing if opening either connection failed, so the rollback is
            ' skipped in that case.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If (DBData.State <> ConnectionState.Closed) Then DBData.Close()
            If (DBDataRead.State <> ConnectionState.Closed) Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back. It returns the new
    ''' key, or -1 after logging. The scope lookup works as validation: a failed team lookup or an
    ''' unknown employee code aborts before any row is written. An Applicazione without a Case
    ''' leaves the list empty and continues.
    ''' </summary>
    Public Function InserisciRichiestaFerie(ByRef DBData As Odbc.OdbcConnection,
                                            ByRef DBDataRead As Odbc.OdbcConnection,
                                            ByRef DBDataTran As Odbc.OdbcTransaction,
                                            ByVal Dipendente As String, ByVal Squadra As String, ByVal DataInizio As Integer,
                                            ByVal DataFine As Integer, ByVal Descrizione As String,
                                            ByVal Applicazione As ApplicazioneFerie, ByVal Approvazione As Approvazione,
                                            ByVal Giustificativo As String) As Integer
        Try
            Dim DipendentiSelezionati As New ArrayList
            Select Case Applicazione
                Case ApplicazioneFerie.Aziendale
                    DipendentiSelezionati = RecuperaListaDipendenti(DBData, DBDataTran, "", "")
                    If DipendentiSelezionati Is Nothing Then Throw New Exception("er_RecuperaListaDipendenti")
                Case ApplicazioneFerie.Squadra
                    DipendentiSelezionati = RecuperaListaDipendentiDaSquadra(DBData, DBDataTran, Squadra)
                    If DipendentiSelezionati Is Nothing Then Throw New Exception("er_RecuperaListaDipendentiDaSquadra_" & Squadra)
                Case ApplicazioneFerie.Dipendente
                    Dim DatiHrDip As DatiHrDipendente = PrelevaAnagraficaDatiHR(DBData, DBDataTran, Dipendente)
                    If (DatiHrDip.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & Dipendente)
                    DipendentiSelezionati.Add(DatiHrDip)
            End Select
            ' The Integer is converted to text and parsed as yyyyMMdd, so 20240315 becomes 15
            ' March 2024. A value such as 2024315, which is not eight valid digits, throws here,
            ' before the insert, and the method returns -1.
            Dim DataInizioTmp As DateTime = DateTime.ParseExact(DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim DataFineTmp As DateTime = DateTime.ParseExact(DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim Giorno As DateTime = Nothing
            Dim GGLavorativi As Integer = 0
            Dim GGNonLavorativi As Integer = 0
            ' The row is written only after both dates have parsed, so invalid dates never leave a
            ' partial insert inside the transaction.
            Dim ChiaveRichiesta As Integer = InserisciRichiestaFerie_Dati(DBData, DBDataTran, Dipendente, Squadra, DataInizio, DataFine, Descrizione, Applicazione, Approvazione, Giustificativo)
            ' The exception text repeats every input value, so the logged error shows exactly
            ' which insert failed.
            If ChiaveRichiesta <= 0 Then Throw New Exception("er_InserisciRichiestaFerie_Dati_" & Dipendente & "_" & Squadra & "_" & DataInizio & "_" & DataFine & "_" & Descrizione & "_" & Applicazione & "_" & Approvazione & "_" & Giustificativo)
            Dim CntrlAccessi As New DatiControlloAccessi
            Dim CalendarioTurni As New CalendarioTurni
            Dim Turni As Hashtable = RecuperaHashTurni(DBDataRead)
            Dim GeneraFlussoResult As Integer
            Dim Turno As Turno
            Return ChiaveRichiesta
        Catch TmpException As Exception
            Utility.LogRecord(TmpException, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Writes the dt_ferie row and returns its CHIAVE, or -1 after logging.
    ''' </summary>
    Private Function InserisciRichiestaFerie_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                                  ByVal Dipendente As String, ByVal Squadra As String, ByVal DataInizio As Integer,
                                                  ByVal DataFine As Integer, ByVal Descrizione As String,
                                                  ByVal Applicazione As ApplicazioneFerie, ByVal Approvazione As Approvazione,
                                                  ByVal Giustificativo As String) As Integer
        Try
            Dim StrQuery As String
            StrQuery = "INSERT INTO dt_ferie(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, " &
                         "DIPENDENTE, SQUADRA, DATAINIZIO, DATAFINE, DESCRIZIONE, APPLICAZIONE, APPROVAZIONE, GIUSTIFICATIVO" &
                         ") VALUES "
            ' Fills the audit columns (the session id in USERINUSE, the user, PWPROGRAMMA, the
            ' current time and the company) and sets STATO to blank, so the new row passes the
            ' STATO filter of the read queries.
            StrQuery &= "(0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The key is one more than the highest CHIAVE in the whole table, across all
            ' companies, or 1 when the table is empty: a maximum of 41 gives 42. The alias NEWK
            ' lets the subquery read the same table the INSERT targets.
            StrQuery &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ferie AS NEWK),"
            StrQuery &= "'" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            StrQuery &= "'" & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            ' The dates are written unquoted as yyyyMMdd numbers, which fits the numeric range
            ' comparisons in the read queries. Applicazione and Approvazione are stored as their
            ' integer values through CInt.
            StrQuery &= DataInizio & ","
            StrQuery &= DataFine & ","
            StrQuery &= "'" & Utility.ValidateString((Descrizione & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            StrQuery &= CInt(Applicazione) & ","
            StrQuery &= CInt(Approvazione) & ","
            StrQuery &= "'" & Utility.ValidateString((Giustificativo & "").Trim, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            StrQuery &= ");"
            Dim DbCommand As New Odbc.OdbcCommand(StrQuery, DBData, DBDataTran)
            If Not (DbCommand.ExecuteNonQuery > 0) Then
                Throw New Exception("er_InserisciRichiestaFerie")
            Else
                ' Reads the key back as the highest CHIAVE tagged with this session id. The query
                ' runs in the same transaction, so the row just inserted is visible to it.
                StrQuery = "SELECT MAX(CHIAVE) FROM dt_ferie WHERE USERINUSE = '" & Login.SessionID & "'"
                DbCommand = New Odbc.OdbcCommand(StrQuery, DBData, DBDataTran)
                Dim ChiaveRich As String = DbCommand.ExecuteScalar()
                Dim Chiave As Integer = 0
                ' DBNull, non-numeric text or a value of zero or less raises an error, so only a
                ' positive parsed key such as "42" → 42 is returned.
                If ChiaveRich Is System.DBNull.Value OrElse Not Integer.TryParse((ChiaveRich & "").Trim, Chiave) OrElse Chiave <= 0 Then
                    Throw New Exception("er_" & StrQuery)
                Else
                    Return Chiave
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same two-connection, one-transaction setup as the insert. Note that this overload takes the
    ''' transaction before DBDataRead in its argument order.
    ''' </summary>
    Public Function EliminaRichiestaFerie(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataRead As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim RetVal As Boolean
        Try
            DBData.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBDataRead.ConnectionString = Login.DBArchivioString
            DBDataRead.Open()
            DBDataTran = DBData.BeginTransaction
            RetVal = EliminaRichiestaFerie(DBData, DBDataTran, DBDataRead, Chiave)
            If RetVal Then
                DBDataTran.Commit()
                DBDataRead.Close()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_EliminaRichiestaFerie_" & Chiave)
            End If
        Catch TmpException As Exception
            Utility.LogRecord(TmpException, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If (DBDataRead.State <> ConnectionState.Closed) Then DBDataRead.Close()
            If (DBData.State <> ConnectionState.Closed) Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Removes every Ferie-origin giustificativo tied to the record for each affected employee and
    ''' each day, then deletes the dt_ferie row itself. Everything runs on the caller's transaction,
    ''' and any failure returns False so the caller can roll back.
    ''' </summary>
    Public Function EliminaRichiestaFerie(ByRef DBData As Odbc.OdbcConnection,
                                          ByRef DBDataTran As Odbc.OdbcTransaction,
                                          ByRef DBDataRead As Odbc.OdbcConnection,
                                          ByVal Chiave As Integer) As Boolean
        Try
            Dim RichiestaFerie As RichiestaFerie = RecuperaRichiestaFerie(DBData, DBDataTran, Chiave)
            ' A non-positive Chiave on the loaded record is taken to mean the key was not found.
            If (RichiestaFerie.Chiave <= 0) Then Throw New Exception("er_RecuperaRichiestaFerie_" & Chiave)
            ' The employees are chosen from the record's own DIPENDENTE and SQUADRA. The lookup
            ' runs on DBDataRead, outside the transaction.
            Dim DipendentiSelezionati As ArrayList = RecuperaListaDipendenti(DBDataRead, (RichiestaFerie.Dipendente & "").Trim, (RichiestaFerie.Squadra & "").Trim)
            If (DipendentiSelezionati Is Nothing) Then Throw New Exception("er_RecuperaListaDipendenti_" & (RichiestaFerie.Dipendente & "").Trim & "_" & (RichiestaFerie.Squadra & "").Trim)
            Dim ListaGiustificativi As ArrayList = Nothing
            ' The stored yyyyMMdd integers are parsed back into dates so the loop can step one day
            ' at a time.
            Dim DataInizio As DateTime = DateTime.ParseExact(RichiestaFerie.DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim DataFine As DateTime = DateTime.ParseExact(RichiestaFerie.DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim Giorno As DateTime = DataInizio
            Dim Giustificativo As Giustificativo = Nothing
            Dim Dipendente As DatiHrDipendente = Nothing
            ' Both ends are inclusive: 20240301 to 20240303 visits three days for each employee.
            ' If DataFine is earlier than DataInizio, the loop body never runs.
            While Giorno <= DataFine
                For Each Dipendente In DipendentiSelezionati
                    ListaGiustificativi = RecuperaListaGiustificativiGiorno(DBDataRead, (Dipendente.Codice & "").Trim, Giorno.ToString("yyyyMMdd"),
                                           False, False, OrigineGiustif.Ferie, False, "", False, False, "DATAINIZIO")
                    ' Any failed lookup or deletion throws, so the outer overload rolls back every
                    ' deletion already made in this call.
                    If (ListaGiustificativi Is Nothing) Then Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & (Dipendente.Codice & "").Trim & "_" & Giorno)
                    For Each Giustificativo In ListaGiustificativi
                        If Not EliminaGiustificativo(DBData, DBDataTran, Giustificativo.Chiave) Then Throw New Exception("er_EliminaGiustificativo_" & Giustificativo.Chiave)
                    Next
                Next
                Giorno = Giorno.AddDays(1)
            End While
            Dim TmpArray As Specialized.StringCollection = New Specialized.StringCollection() From {"CHIAVE = " & RichiestaFerie.Chiave}
            ' The row is deleted by key as the last step, and DeleteRecord must report exactly one
            ' affected row. Any other count is treated as failure.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_ferie", TmpArray, True) <> 1 Then Throw New Exception("er_EliminaRichiestaFerie_" & RichiestaFerie.Chiave)
            Return True
        Catch TmpException As Exception
            Utility.LogRecord(TmpException, Login.Utente)
            Return False
        End Try
    End Function

End Class
