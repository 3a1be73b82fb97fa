' Reads and writes the an_enti_sto history table. Each row links an ORIGINE code to a NUOVO code
' and also holds ULTIMO and the FATT* counterparts. Every query keeps only rows with a blank STATO
' and a DITTA that is blank, null or Login.Azienda. The readers walk those links in different
' ways: the whole connected chain in both directions, direct successors only, successors forward
' up to a competence date, or predecessors backward into a comma list. Most public operations come
' in pairs: a short form opens its own connection from Login.DBAziendaString (plus a transaction
' for writes) and hands it to the form that takes an existing connection and optional transaction.
' Caught errors go to Utility.LogRecord and come back as False, -1 or Nothing, never rethrown.
Imports System.IO
Imports System.Data.Odbc
Imports System.Collections.Specialized

Imports Ionic.Zip

Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi
    ''' <summary>
    ''' Fills Storico with every history row reachable from Codice, following links in both
    ''' directions. Each row found is added and the code at its other end is queried next, so A→B
    ''' and B→C both end up in Storico whether the call starts from A, B or C. Storico is shared
    ''' across the recursion and keyed by string, so entries are ordered by the text of DATA_CHIAVE.
    ''' The result is True only if every nested call succeeded.
    ''' </summary>
    Public Function RecuperaStoricoCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String, ByRef Storico As SortedList) As Boolean
        Try
            Dim sSQL As String
            Dim DBcomm As OdbcCommand
            Dim DBadapter As OdbcDataAdapter
            Dim TabStorico As DataTable

            ' A row matches when Codice sits on either side of the link; the same value is bound
            ' to both NUOVO and ORIGINE.
            sSQL = "SELECT * FROM an_enti_sto WHERE"
            sSQL &= " (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA=?)"
            sSQL &= " AND (NUOVO=? OR ORIGINE=?)"
            sSQL &= " ORDER BY DATA"

            DBcomm = Nothing
            If DBdataTran Is Nothing Then
                DBcomm = New OdbcCommand(sSQL, DBdata)
            Else
                DBcomm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            ' ODBC parameters are bound by position, not by name, so these three must be added in
            ' the order of the ? marks: DITTA, NUOVO, ORIGINE.
            DBcomm.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBcomm.Parameters.AddWithValue("NUOVO", Codice & "")
            DBcomm.Parameters.AddWithValue("ORIGINE", Codice & "")
            DBadapter = New OdbcDataAdapter(DBcomm)
            TabStorico = New DataTable
            DBadapter.Fill(TabStorico)

            Dim rows As IEnumerator = TabStorico.Rows.GetEnumerator()
            While rows.MoveNext
                ' The DATA_CHIAVE key stops the walk from looping. Starting at A, row A→B (DATA
                ' 20170101, CHIAVE 5) is stored as "20170101_5" and B is queried. B's query
                ' returns the same row, finds that key already present, and does not recurse back
                ' to A.
                If Not Storico.ContainsKey(rows.Current("DATA") & "_" & rows.Current("CHIAVE")) Then
                    Storico.Add(rows.Current("DATA") & "_" & rows.Current("CHIAVE"), RiempiStrutturaStoricoCliente(rows))
                    Dim CodSuccessivo As String = ""
                    ' The next code is the end of the link that is not Codice: forward to NUOVO
                    ' when Codice is the origin, back to ORIGINE when Codice is the new code.
                    If rows.Current("ORIGINE") = Codice Then
                        CodSuccessivo = rows.Current("NUOVO")
                    ElseIf rows.Current("NUOVO") = Codice Then
                        CodSuccessivo = rows.Current("ORIGINE")
                    End If
                    ' A failure deep in the chain is rethrown here so the whole call returns
                    ' False, not a partly filled list reported as success.
                    If Not RecuperaStoricoCliente(DBdata, DBdataTran, CodSuccessivo, Storico) Then Throw New Exception("er_RecuperaStoricoCliente_" & CodSuccessivo)
                End If
            End While
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a dedicated connection and runs the query outside any transaction. A Nothing result
    ''' from the inner call is turned into an exception so it gets logged. The caller still receives
    ''' Nothing in that case.
    ''' </summary>
    Public Function RecuperaStoricoClienteDaOrigine(ByVal Origine As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim result As ArrayList
            result = RecuperaStoricoClienteDaOrigine(DBdata, Nothing, Origine)
            If result Is Nothing Then Throw New Exception("er_RecuperaStoricoClienteDaOrigine_" & Origine)
            DBdata.Close()

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' A State other than 0 (ConnectionState.Closed) means the connection is still open
            ' after an error, so it is closed here.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works like the overload above but uses the caller's connection, which stays open, with no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaStoricoClienteDaOrigine(ByRef DBdata As OdbcConnection, ByVal Origine As String) As ArrayList
        Try
            Dim result As ArrayList
            result = RecuperaStoricoClienteDaOrigine(DBdata, Nothing, Origine)
            If result Is Nothing Then Throw New Exception("er_RecuperaStoricoClienteDaOrigine_" & Origine)

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns only the rows whose ORIGINE is exactly Origine, ordered by DATA, one level deep with
    ''' no recursion. The list is empty when no row matches and Nothing on error.
    ''' </summary>
    Public Function RecuperaStoricoClienteDaOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Origine As String) As ArrayList
        Try
            Dim sSQL As String
            Dim DBcomm As OdbcCommand
            Dim DBAdapter As OdbcDataAdapter
            Dim DBTable As DataTable

            sSQL = "SELECT * FROM an_enti_sto WHERE"
            sSQL = sSQL & " (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA=?) AND ORIGINE=?"
            sSQL = sSQL & " ORDER BY DATA"

            DBcomm = Nothing
            If DBdataTran Is Nothing Then
                DBcomm = New OdbcCommand(sSQL, DBdata)
            Else
                DBcomm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            DBcomm.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBcomm.Parameters.AddWithValue("ORIGINE", Origine & "")
            DBAdapter = New OdbcDataAdapter(DBcomm)
            DBTable = New DataTable
            DBAdapter.Fill(DBTable)

            Dim rows As IEnumerator
            rows = DBTable.Rows.GetEnumerator()

            Dim result As New ArrayList

            While rows.MoveNext
                result.Add(RiempiStrutturaStoricoCliente(rows))
            End While

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaStoricoClieAttxStat(ByRef DBdata As OdbcConnection, ByVal clieOrigine As String, ByVal dataComp As Integer) As StoricoCliente
        'recupera l'ultimo record del cliente inserito prima della data di stat es: 20170915
        Try
            ' Runs the lookup on the given connection without a transaction.
            Return RecuperaStoricoClieAttxStat(DBdata, Nothing, clieOrigine, dataComp)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaStoricoClieAttxStat(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal clieOrigine As String, ByVal dataComp As Integer) As StoricoCliente
        ' Starts the forward walk with an empty visited list, so each top-level call tracks loops
        ' on its own.
        Return RecuperaStoricoClieAttxStat(DBdata, DBdataTran, clieOrigine, dataComp, New ArrayList)
    End Function
    ''' <summary>
    ''' Finds the latest row (by DATA, then CHIAVE) for clieOrigine whose DATACOMPETENZA is not
    ''' after dataComp. When that row points to a different code, it follows that code forward and
    ''' keeps the deepest row found. If no row matches, it returns a new, unfilled StoricoCliente.
    ''' </summary>
    Private Function RecuperaStoricoClieAttxStat(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal clieOrigine As String, ByVal dataComp As Integer, ByVal Visitati As ArrayList) As StoricoCliente
        Try
            'valorizza l'ultimo record inserito in an_enti_sto,
            Dim TeStorico As New StoricoCliente
            ' Codes already visited in this walk end it with an unfilled result, so a chain like
            ' A→B→A cannot recurse forever. Codes are trimmed before they are compared and stored.
            If Visitati.Contains((clieOrigine & "").Trim) Then Return TeStorico
            Visitati.Add((clieOrigine & "").Trim)

            Dim sSQL As String
            sSQL = "SELECT * FROM an_enti_sto"
            sSQL = sSQL & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND (STATO='' OR STATO IS NULL)"
            sSQL = sSQL & " AND ORIGINE=?"
            sSQL = sSQL & " AND DATACOMPETENZA<=" & dataComp
            ' Descending order puts the most recent row first, and CHIAVE breaks ties between rows
            ' with the same DATA. Only that first row is used below.
            sSQL = sSQL & " ORDER BY DATA DESC,CHIAVE DESC"

            Dim DBcomm As OdbcCommand
            DBcomm = Nothing
            If DBdataTran Is Nothing Then
                DBcomm = New OdbcCommand(sSQL, DBdata)
            Else
                DBcomm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            DBcomm.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBcomm.Parameters.AddWithValue("ORIGINE", clieOrigine & "")
            Dim DBadapter As New OdbcDataAdapter(DBcomm)
            Dim TabStorico As New DataTable
            DBadapter.Fill(TabStorico)

            Dim rows As IEnumerator = TabStorico.Rows.GetEnumerator()
            Dim ListaClieSucc As New ArrayList
            While rows.MoveNext
                TeStorico = RiempiStrutturaStoricoCliente(rows)

                'prenderà solo la prima riga
                If (TeStorico.Nuovo & "").Trim <> clieOrigine Then
                    ' Example with dataComp 20170915, rows A→B (competence 20170101) and B→C
                    ' (competence 20170301): A yields A→B and recurses on B. B yields B→C and
                    ' recurses on C, which has no rows. B keeps B→C, and so A returns B→C.
                    Dim nextStoricoCliente As StoricoCliente = RecuperaStoricoClieAttxStat(DBdata, DBdataTran, TeStorico.Nuovo, dataComp, Visitati)
                    ' A result with a blank Nuovo means the next step found nothing usable, so the
                    ' current row is kept.
                    If (nextStoricoCliente.Nuovo & "").Trim <> "" Then
                        TeStorico = nextStoricoCliente
                    End If
                End If
                Exit While
            End While

            Return TeStorico
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the comma list of codes produced by the Sub below, or
    ''' Nothing on error.
    ''' </summary>
    Public Function RecuperaStoricoIntestatarioCliente(ByVal codiceIntestatario As String) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim result As String
            result = RecuperaStoricoIntestatarioCliente(DBdata, codiceIntestatario)
            DBdata.Close()

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' The list starts empty and is filled through the ByRef argument.
    ''' </summary>
    Public Function RecuperaStoricoIntestatarioCliente(ByRef DBdata As OdbcConnection, ByVal codiceIntestatario As String) As String
        Try
            Dim result As String = ""
            RecuperaStoricoIntestatarioCliente(DBdata, Nothing, codiceIntestatario, result)

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks backward from codiceIntestatario through rows whose NUOVO is that code, adding each
    ''' code once to ListaIntestatario. Example with rows B→C and A→B, starting from C: the list
    ''' becomes "C,", then "C,B," while B is visited, then "C,B,A" when A has no rows. Any trailing
    ''' comma is then removed.
    ''' </summary>
    Public Sub RecuperaStoricoIntestatarioCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codiceIntestatario As String, ByRef ListaIntestatario As String)
        Try
            Dim sSQL As String
            Dim DBcomm As OdbcCommand
            Dim DBAdapter As OdbcDataAdapter
            Dim DBTable As DataTable

            sSQL = "SELECT distinct ORIGINE,NUOVO FROM an_enti_sto WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            sSQL = sSQL & " AND NUOVO=?"

            If DBdataTran IsNot Nothing Then
                DBcomm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Else
                DBcomm = New OdbcCommand(sSQL, DBdata)
            End If
            DBcomm.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBcomm.Parameters.AddWithValue("NUOVO", codiceIntestatario & "")

            DBAdapter = New OdbcDataAdapter(DBcomm)
            DBTable = New DataTable
            DBAdapter.Fill(DBTable)

            Dim rows As IEnumerator
            rows = DBTable.Rows.GetEnumerator()

            ' A code with no predecessors ends its branch, so no comma is added after it.
            If DBTable.Rows.Count = 0 Then
                ListaIntestatario &= codiceIntestatario
            Else
                ' The comma added here is removed at the end if no predecessor gets appended after
                ' it.
                ListaIntestatario &= codiceIntestatario & ","
                While rows.MoveNext
                    ' A row whose ORIGINE equals its NUOVO, or is already in the list, is not
                    ' followed, otherwise the recursion would reach the same code again.
                    If (rows.Current("NUOVO") & "").trim <> "" AndAlso (rows.Current("NUOVO") & "").trim <> (rows.Current("ORIGINE") & "").trim AndAlso Not CodiceGiaInLista(ListaIntestatario, rows.Current("ORIGINE") & "") Then
                        ' When one origin has already been appended without a trailing comma, a
                        ' separator is added before the next origin is walked.
                        If Not ListaIntestatario.EndsWith(",") Then ListaIntestatario &= ","
                        RecuperaStoricoIntestatarioCliente(DBdata, DBdataTran, rows.Current("ORIGINE"), ListaIntestatario)
                    End If
                End While
            End If

            ' Removes the separator left when none of the rows led to a new code. The same step
            ' runs at each level of the recursion.
            If ListaIntestatario.EndsWith(",") Then ListaIntestatario = CType(ListaIntestatario & "", String).Trim.TrimEnd(",")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Matches whole comma-separated entries after trimming, so a search for "12" does not match an
    ''' entry "123".
    ''' </summary>
    Private Function CodiceGiaInLista(ByVal Lista As String, ByVal Codice As String) As Boolean
        For Each c As String In (Lista & "").Split(","c)
            If c.Trim = (Codice & "").Trim Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Inserts the row inside its own transaction. It commits only when the inner call returns a
    ''' positive key and returns -1 after a rollback otherwise.
    ''' </summary>
    Public Function InserisciStoricoCliente(ByVal Data As Integer, ByVal DataCompetenza As Integer, ByVal Origine As String, ByVal Nuovo As String, ByVal Ultimo As String, ByVal FattOrigine As String, ByVal FattNuovo As String, ByVal FattUltimo As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Result As Integer
            Result = InserisciStoricoCliente(DBdata, DBdataTran, Data, DataCompetenza, Origine, Nuovo, Ultimo, FattOrigine, FattNuovo, FattUltimo)
            ' The inner call returns -1 on any failure. That becomes an exception here so the
            ' catch rolls back the insert and both updates together.
            If Result <= 0 Then Throw New Exception("er_InserisciStoricoCliente")
            DBdataTran.Commit()
            DBdata.Close()

            Return Result
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one history row, then points the ULTIMO and FATTULTIMO columns of existing rows at
    ''' the new codes. It returns the highest CHIAVE in the table, read in the same transaction.
    ''' DBdataTran is always passed to the commands, so this form expects a transaction from the
    ''' caller.
    ''' </summary>
    Public Function InserisciStoricoCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Data As Integer, ByVal DataCompetenza As Integer, ByVal Origine As String, ByVal Nuovo As String, ByVal Ultimo As String, ByVal FattOrigine As String, ByVal FattNuovo As String, ByVal FattUltimo As String) As Integer
        Try
            Dim sSQL As String
            Dim DbComm As OdbcCommand
            Dim Result As Integer


            ' INUSE, PRGINUSE, USERINUSE and STATO are written as 0 or empty, and PWDATA takes the
            ' server's timestamp. Only PWUTENTE, PWPROGRAMMA and UTENTE are bound as parameters;
            ' the other values are put into the text.
            sSQL = "INSERT INTO an_enti_sto (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,UTENTE,DATA,DATACOMPETENZA,ORIGINE,NUOVO,ULTIMO,FATTORIGINE,FATTNUOVO,FATTULTIMO)"
            sSQL &= "VALUES(0,'','',"
            sSQL = sSQL & "CURRENT_TIMESTAMP,?,?,"
            sSQL = sSQL & "'" & Utility.ValidateString(Login.Azienda, MatchType.SqlString) & "',"
            sSQL &= "'',"
            sSQL = sSQL & "?,"
            sSQL = sSQL & Data & ","
            sSQL = sSQL & DataCompetenza & ","
            sSQL = sSQL & "'" & Utility.ValidateString(Origine, MatchType.SqlString) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(Nuovo, MatchType.SqlString) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(Ultimo, MatchType.SqlString) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(FattOrigine, MatchType.SqlString) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(FattNuovo, MatchType.SqlString) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(FattUltimo, MatchType.SqlString) & "')"

            DbComm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' These three values fill the ? marks by position: PWUTENTE, then PWPROGRAMMA, then
            ' UTENTE.
            DbComm.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DbComm.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DbComm.Parameters.AddWithValue("UTENTE", Login.Utente & "")
            ' The insert must touch exactly one row; any other count aborts the whole operation.
            If DbComm.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciStoricoCliente")

            'aggiorno i successivi 
            sSQL = "UPDATE an_enti_sto SET ULTIMO=? WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND ULTIMO=?"
            ' Every row whose ULTIMO was the origin code is moved to the new code. Example: for
            ' rows with ULTIMO 'A', inserting A→B sets them to 'B'. Zero matching rows is
            ' accepted.
            DbComm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Bound by position, whatever the labels say: the first value is the new code for SET,
            ' the second is the company, the third is the old code matched in WHERE.
            DbComm.Parameters.AddWithValue("NUOVO", Nuovo & "")
            DbComm.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DbComm.Parameters.AddWithValue("ORIGINE", Origine & "")
            If DbComm.ExecuteNonQuery < 0 Then Throw New Exception("er_InserisciStoricoCliente_updateUltimo")

            ' Same forward move for the billing chain: FATTULTIMO equal to FattOrigine becomes
            ' FattNuovo, with values bound in that positional order.
            sSQL = "UPDATE an_enti_sto SET FATTULTIMO=? WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND FATTULTIMO=?"
            DbComm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            DbComm.Parameters.AddWithValue("FATTNUOVO", FattNuovo & "")
            DbComm.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DbComm.Parameters.AddWithValue("FATTORIGINE", FattOrigine & "")
            If DbComm.ExecuteNonQuery < 0 Then Throw New Exception("er_InserisciStoricoCliente_updateFattUltimo")

            ' The value comes from the same transaction, so it sees the row inserted above. The
            ' wrapper treats a result of zero or less as failure.
            DbComm = New OdbcCommand("SELECT MAX(CHIAVE) FROM an_enti_sto", DBdata, DBdataTran)
            Result = DbComm.ExecuteScalar

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates one row in its own transaction and rolls back whenever the inner call reports False.
    ''' </summary>
    Public Function ModificaStoricoCliente(ByVal Chiave As Integer, ByVal Data As Integer, ByVal DataCompetenza As Integer, ByVal Origine As String, ByVal Nuovo As String, ByVal Ultimo As String, ByVal FattOrigine As String, ByVal FattNuovo As String, ByVal FattUltimo As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaStoricoCliente(DBdata, DBdataTran, Chiave, Data, DataCompetenza, Origine, Nuovo, Ultimo, FattOrigine, FattNuovo, FattUltimo) Then Throw New Exception("er_ModificaStoricoCliente_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every editable field of the row identified by Chiave and stamps PWDATA, PWUTENTE
    ''' and PWPROGRAMMA. Unlike the insert, it does not rewrite ULTIMO or FATTULTIMO on any other
    ''' row.
    ''' </summary>
    Public Function ModificaStoricoCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Data As Integer, ByVal DataCompetenza As Integer, ByVal Origine As String, ByVal Nuovo As String, ByVal Ultimo As String, ByVal FattOrigine As String, ByVal FattNuovo As String, ByVal FattUltimo As String) As Boolean
        Try
            Dim sSQL As String
            Dim DBcomm As OdbcCommand

            sSQL = "UPDATE an_enti_sto"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL = sSQL & " PWUTENTE=?,"
            sSQL = sSQL & " PWPROGRAMMA=?,"
            sSQL = sSQL & " DATA=" & Data & ","
            sSQL = sSQL & " DATACOMPETENZA=" & DataCompetenza & ","
            sSQL = sSQL & " ORIGINE='" & Utility.ValidateString(CType(Origine & "", String), MatchType.SqlString) & "',"
            sSQL = sSQL & " NUOVO='" & Utility.ValidateString(CType(Nuovo & "", String), MatchType.SqlString) & "',"
            sSQL = sSQL & " ULTIMO='" & Utility.ValidateString(CType(Ultimo & "", String), MatchType.SqlString) & "',"
            sSQL = sSQL & " FATTORIGINE='" & Utility.ValidateString(CType(FattOrigine & "", String), MatchType.SqlString) & "',"
            sSQL = sSQL & " FATTNUOVO='" & Utility.ValidateString(CType(FattNuovo & "", String), MatchType.SqlString) & "',"
            sSQL = sSQL & " FATTULTIMO='" & Utility.ValidateString(CType(FattUltimo & "", String), MatchType.SqlString) & "'"
            sSQL = sSQL & " WHERE CHIAVE=" & Chiave

            DBcomm = New OdbcCommand(sSQL, DBdata, DBdataTran)
            DBcomm.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBcomm.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' A Chiave that matches no row counts as failure, so the transactional wrapper rolls
            ' back.
            If DBcomm.ExecuteNonQuery <= 0 Then Throw New Exception("ER_ModificaStoricoCliente_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes in its own transaction and commits only when exactly one row was removed.
    ''' </summary>
    Public Function EliminaStoricoCliente(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaStoricoCliente(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaStoricoCliente_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the WHERE conditions as a StringCollection for Utility.DeleteRecord. The company
    ''' condition accepts DITTA equal to Login.Azienda or empty, but not NULL.
    ''' </summary>
    Public Function EliminaStoricoCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim sWhere As New Collections.Specialized.StringCollection
            sWhere.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            sWhere.Add("CHIAVE=" & Chiave)
            ' Any count other than 1 is treated as failure, so the caller can roll back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_sto", sWhere, True) <> 1 Then Throw New Exception("er_delete_an_enti_sto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and transaction and passes all arguments to the overload that takes them.
    ''' It commits when that overload returns True; otherwise it rolls back and returns False.
    ''' </summary>
    Public Function VariazioneRuolo(ByVal TipoVariazione As String, ByVal Data As Integer, ByVal DataCompetenza As Integer,
                                     ByVal CodiceOri As String, ByVal CodiceNew As String, ByVal ClieFattNew As String, ByVal ListaClieSpedDaAgg As String, ByVal ListaCampiDaModificare As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not VariazioneRuolo(DBdata, DBdataTran, TipoVariazione, Data, DataCompetenza, CodiceOri, CodiceNew, ClieFattNew, ListaClieSpedDaAgg, ListaCampiDaModificare) Then Throw New Exception("er_VariazioneRuolo_" & CodiceOri & "_" & CodiceNew)
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
End Class
