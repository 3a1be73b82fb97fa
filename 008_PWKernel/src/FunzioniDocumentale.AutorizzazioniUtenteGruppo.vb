' Reads and writes the rows of dt_autdoc that tie an authorization key to a user or a group, and
' turns the keys into objects through RecuperaAutorizzazioneDoc and
' RecuperaAccessoAutorizzazioneDoc. Most operations come as a chain of overloads. One opens its
' own connection from Login.DBAziendaString, one takes an open connection, and the last also takes
' an optional transaction and does the work. Group-based lookups first read memberships over a
' second connection from Login.DBString, then query dt_autdoc on the main connection. Failures are
' logged through Utility.LogRecord and reported as Nothing, -1 or False rather than rethrown.
Imports Microsoft.VisualBasic.CompilerServices
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniDocumentale

#Region "Autorizzazioni"

    ''' <summary>
    ''' Self-contained entry point. It owns the connection for the whole call and returns Nothing if
    ''' opening or querying fails.
    ''' </summary>
    Public Function RecuperaAutorizzazioniUtente(ByVal Utente As String) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Passing Nothing as the transaction makes the worker build plain commands that are
            ' not enlisted in any transaction.
            Dim Risultato As ArrayList = RecuperaAutorizzazioniUtente(DBData, Nothing, Utente)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            ' The exception is logged against the logged-in user, not against the user being
            ' looked up.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Reached after both the normal and the failing path, so the connection is closed even
            ' when an exception skipped the explicit Close.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection. That connection is neither opened nor
    ''' closed here, so its lifetime stays with the caller.
    ''' </summary>
    Public Function RecuperaAutorizzazioniUtente(ByRef DBData As Odbc.OdbcConnection, ByVal Utente As String) As ArrayList
        Try
            Return RecuperaAutorizzazioniUtente(DBData, Nothing, Utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects every CHIAVEAUTORIZ row for the user and resolves each one on the same connection
    ''' and transaction. The list has one entry per matching row, in the order the database returns
    ''' them. An unknown user yields an empty list, while Nothing means an exception was logged.
    ''' </summary>
    Public Function RecuperaAutorizzazioniUtente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Utente As String) As ArrayList
        Try
            Dim SQLString As String = "SELECT CHIAVEAUTORIZ FROM dt_autdoc WHERE UTENTE=?"
            Dim CMD As Odbc.OdbcCommand = Nothing
            ' Under ADO.NET, a command run on a connection with a pending local transaction must
            ' carry that transaction, so the two constructors cover both cases.
            If DBDataTran Is Nothing Then
                CMD = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                CMD = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' ODBC binds parameters by position to the ? marker, so the name is only a label.
            ' Appending "" turns a Nothing user into an empty string.
            CMD.Parameters.AddWithValue("@UTENTE", Utente & "")
            Dim DataAdapter As New Odbc.OdbcDataAdapter(CMD)
            Dim DataTable As New DataTable
            DataAdapter.Fill(DataTable)
            Dim objEnumerator As IEnumerator(Of DataRow) = DataTable.Rows.GetEnumerator
            Dim Risultato As New ArrayList
            Do While objEnumerator.MoveNext
                ' Each lookup issues further commands on the same connection after Fill has
                ' finished, so no reader is left open while the loop runs.
                Risultato.Add(RecuperaAutorizzazioneDoc(DBData, DBDataTran, objEnumerator.Current("CHIAVEAUTORIZ")))
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the user lookup, filtered on the GRUPPO column instead.
    ''' </summary>
    Public Function RecuperaAutorizzazioniGruppo(ByVal Gruppo As String) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As ArrayList = RecuperaAutorizzazioniGruppo(DBData, Nothing, Gruppo)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAutorizzazioniGruppo(ByRef DBData As Odbc.OdbcConnection, ByVal Gruppo As String) As ArrayList
        Try
            Return RecuperaAutorizzazioniGruppo(DBData, Nothing, Gruppo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the user worker. It returns one entry per dt_autdoc row granted to the group, or an
    ''' empty list when there are none.
    ''' </summary>
    Public Function RecuperaAutorizzazioniGruppo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Gruppo As String) As ArrayList
        Try
            Dim SQLString As String = "SELECT CHIAVEAUTORIZ FROM dt_autdoc WHERE GRUPPO=?"
            Dim CMD As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                CMD = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                CMD = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' Gruppo & "" gives an empty string for Nothing, so the query then matches rows whose
            ' GRUPPO is empty.
            CMD.Parameters.AddWithValue("@GRUPPO", Gruppo & "")
            Dim DataAdapter As New Odbc.OdbcDataAdapter(CMD)
            Dim DataTable As New DataTable
            DataAdapter.Fill(DataTable)
            Dim objEnumerator As IEnumerator(Of DataRow) = DataTable.Rows.GetEnumerator
            Dim Risultato As New ArrayList
            Do While objEnumerator.MoveNext
                Risultato.Add(RecuperaAutorizzazioneDoc(DBData, DBDataTran, objEnumerator.Current("CHIAVEAUTORIZ")))
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only the grants inherited through group membership, not those assigned to the user
    ''' directly.
    ''' </summary>
    Public Function RecuperaAutorizzazioniGruppiAppartenenzaUtente(ByVal Utente As String) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As ArrayList = RecuperaAutorizzazioniGruppiAppartenenzaUtente(DBData, Nothing, Utente)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAutorizzazioniGruppiAppartenenzaUtente(ByRef DBData As Odbc.OdbcConnection, ByVal Utente As String) As ArrayList
        Try
            Return RecuperaAutorizzazioniGruppiAppartenenzaUtente(DBData, Nothing, Utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaAutorizzazioniGruppiAppartenenzaUtente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Utente As String) As ArrayList
        ' Group memberships are read over their own connection built from Login.DBString. This
        ' method owns DBSocieta and closes it in Finally, while DBData stays open for the caller.
        Dim DBSocieta As New Odbc.OdbcConnection

        Try
            DBSocieta.ConnectionString = Login.DBString
            DBSocieta.Open()
            ' The join keeps only memberships whose group code also exists in an_gruppi, and
            ' AZIENDA limits them to Login.Azienda.
            Dim SQLString As String = "SELECT pw_accessi.GRUPPO FROM pw_accessi "
            SQLString &= " JOIN an_gruppi ON pw_accessi.GRUPPO = an_gruppi.CODICE "
            SQLString &= " WHERE UTENTE=?"
            SQLString &= " AND AZIENDA = ?"
            ' This command runs on DBSocieta, so it is never enlisted in DBDataTran, which belongs
            ' to the other connection.
            Dim CMD As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLString, DBSocieta)
            CMD.Parameters.AddWithValue("@UTENTE", Utente & "")
            CMD.Parameters.AddWithValue("@AZIENDA", Login.Azienda & "")
            Dim DataAdapter As New Odbc.OdbcDataAdapter(CMD)
            Dim DataTable As New DataTable
            DataAdapter.Fill(DataTable)
            Dim objEnumerator As IEnumerator(Of DataRow) = DataTable.Rows.GetEnumerator
            Dim Risultato As New ArrayList
            Dim QueryIn As String = ""
            Do While objEnumerator.MoveNext
                ' Null and blank group codes are skipped so they add no empty entries to the IN
                ' list.
                If (objEnumerator.Current("GRUPPO") & "").trim <> "" Then
                    ' Each code is trimmed, its single quotes are doubled, and it is quoted and
                    ' followed by a comma. For example, codes AMM and O'K produce 'AMM','O''K',
                    ' before the trailing comma is removed.
                    QueryIn &= "'" & objEnumerator.Current("GRUPPO").trim.Replace("'", "''") & "',"
                End If
            Loop
            ' Drops the trailing comma left by the last item so the IN list ends cleanly.
            If QueryIn.EndsWith(",") Then
                QueryIn = QueryIn.TrimEnd(","c)
            End If
            Dim AutorizzazioniTemp As New ArrayList
            ' With no memberships the second query is never built, so the method returns an empty
            ' list instead of sending an empty IN clause.
            If QueryIn.IsNotEmpty Then
                ' DISTINCT makes a key granted to several of the user's groups appear only once in
                ' the result.
                SQLString = "SELECT DISTINCT(CHIAVEAUTORIZ) FROM dt_autdoc WHERE GRUPPO IN (" & QueryIn & ")"
                If DBDataTran Is Nothing Then
                    CMD = New Odbc.OdbcCommand(SQLString, DBData)
                Else
                    CMD = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
                End If
                DataAdapter = New Odbc.OdbcDataAdapter(CMD)
                DataTable = New DataTable
                DataAdapter.Fill(DataTable)
                objEnumerator = DataTable.Rows.GetEnumerator
                Do While objEnumerator.MoveNext
                    AutorizzazioniTemp.Add(RecuperaAutorizzazioneDoc(DBData, DBDataTran, objEnumerator.Current("CHIAVEAUTORIZ")))
                Loop
            End If

            DBSocieta.Close()
            Return AutorizzazioniTemp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSocieta.State <> ConnectionState.Closed Then
                DBSocieta.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Combines direct grants to the user with grants through the user's groups into one
    ''' deduplicated list.
    ''' </summary>
    Public Function RecuperaAutorizzazioniUtenteEGruppiAppartenenza(ByVal Utente As String) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As ArrayList = RecuperaAutorizzazioniUtenteEGruppiAppartenenza(DBData, Nothing, Utente)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAutorizzazioniUtenteEGruppiAppartenenza(ByRef DBData As Odbc.OdbcConnection, ByVal Utente As String) As ArrayList
        Try
            Return RecuperaAutorizzazioniUtenteEGruppiAppartenenza(DBData, Nothing, Utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the same group IN list as the group-only worker, but always runs the final query so
    ''' that direct grants are found even without memberships.
    ''' </summary>
    Public Function RecuperaAutorizzazioniUtenteEGruppiAppartenenza(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Utente As String) As ArrayList
        Dim DBSocieta As New Odbc.OdbcConnection
        Try
            DBSocieta.ConnectionString = Login.DBString
            DBSocieta.Open()
            ' Like the group-only lookup, memberships are limited to the company the session is
            ' logged into.
            Dim SQLString As String = "select pw_accessi.GRUPPO from pw_accessi "
            SQLString &= " JOIN an_gruppi on pw_accessi.GRUPPO = an_gruppi.CODICE "
            SQLString &= " WHERE UTENTE=?"
            SQLString &= " AND AZIENDA = ?"
            Dim CMD As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLString, DBSocieta)
            CMD.Parameters.AddWithValue("@UTENTE", Utente & "")
            CMD.Parameters.AddWithValue("@AZIENDA", Login.Azienda & "")
            Dim DataAdapter As New Odbc.OdbcDataAdapter(CMD)
            Dim DataTable As New DataTable
            DataAdapter.Fill(DataTable)
            Dim objEnumerator As IEnumerator(Of DataRow) = DataTable.Rows.GetEnumerator
            Dim Risultato As New ArrayList
            Dim QueryIn As String = ""
            Do While objEnumerator.MoveNext
                If (objEnumerator.Current("GRUPPO") & "").trim <> "" Then
                    QueryIn &= "'" & objEnumerator.Current("GRUPPO").trim.Replace("'", "''") & "',"
                End If
            Loop
            If QueryIn.EndsWith(",") Then
                QueryIn = QueryIn.TrimEnd(","c)
            End If
            ' The user condition is always present and the groups are OR-ed onto it. For example,
            ' user U in groups A and B gives UTENTE=? OR GRUPPO IN ('A','B'), and DISTINCT merges
            ' a key granted both ways.
            SQLString = "SELECT DISTINCT(CHIAVEAUTORIZ) FROM dt_autdoc WHERE UTENTE=?"
            If QueryIn <> "" Then
                SQLString &= " OR  GRUPPO IN (" & QueryIn & ")"
            End If
            If DBDataTran Is Nothing Then
                CMD = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                CMD = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' The statement holds exactly one ? marker, so one positional parameter is bound
            ' whether or not the group list was appended.
            CMD.Parameters.AddWithValue("@UTENTE", Utente & "")
            DataAdapter = New Odbc.OdbcDataAdapter(CMD)
            DataTable = New DataTable
            DataAdapter.Fill(DataTable)
            objEnumerator = DataTable.Rows.GetEnumerator
            Dim AutorizzazioniTemp As New ArrayList
            Do While objEnumerator.MoveNext
                AutorizzazioniTemp.Add(RecuperaAutorizzazioneDoc(DBData, DBDataTran, objEnumerator.Current("CHIAVEAUTORIZ")))
            Loop
            DBSocieta.Close()
            Return AutorizzazioniTemp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBSocieta.State <> ConnectionState.Closed Then
                DBSocieta.Close()
            End If
        End Try
    End Function

#End Region

#Region "AccessiAutorizzazioni"

    ''' <summary>
    ''' Lists every access row recorded for one authorization key, resolving each through its own
    ''' CHIAVE.
    ''' </summary>
    Public Function RecuperaAccessiAutorizzazioni_DaChiaveAutoriz(ByVal ChiaveAutoriz As Integer) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As ArrayList = RecuperaAccessiAutorizzazioni_DaChiaveAutoriz(DBData, Nothing, ChiaveAutoriz)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAccessiAutorizzazioni_DaChiaveAutoriz(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveAutoriz As Integer) As ArrayList
        Try
            Return RecuperaAccessiAutorizzazioni_DaChiaveAutoriz(DBData, Nothing, ChiaveAutoriz)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaAccessiAutorizzazioni_DaChiaveAutoriz(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAutoriz As Integer) As ArrayList
        Try
            ' The key is an Integer, so it is written straight into the SQL text instead of being
            ' bound as a parameter.
            Dim SQLString As String = "SELECT CHIAVE FROM dt_autdoc WHERE CHIAVEAUTORIZ=" & ChiaveAutoriz
            Dim CMD As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                CMD = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                CMD = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            Dim DataAdapter As New Odbc.OdbcDataAdapter(CMD)
            Dim DataTable As New DataTable
            DataAdapter.Fill(DataTable)
            Dim objEnumerator As IEnumerator(Of DataRow) = DataTable.Rows.GetEnumerator
            Dim Risultato As New ArrayList
            Do While objEnumerator.MoveNext
                ' Each dt_autdoc row's own CHIAVE is resolved, so the result has one entry per
                ' user or group holding this authorization.
                Risultato.Add(RecuperaAccessoAutorizzazioneDoc(DBData, DBDataTran, objEnumerator.Current("CHIAVE")))
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper that returns the new row's CHIAVE, or -1 after rolling back.
    ''' </summary>
    Public Function InserisciAccessoAutorizzazioneDoc(ByVal ChiaveAutoriz As Integer, ByVal Utente As String, ByVal Gruppo As String) As Integer
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' One transaction spans both the insert and the read-back of its key, so either both
            ' take effect or neither does.
            DBDataTran = DBData.BeginTransaction
            Dim ChiaveInserita As Integer = InserisciAccessoAutorizzazioneDoc(DBData, DBDataTran, ChiaveAutoriz, Utente, Gruppo)
            ' The worker reports failure as -1 instead of throwing. Converting that to an
            ' exception routes it to the rollback in Catch.
            If ChiaveInserita <= 0 Then
                Throw New Exception("er_InserisciAccessoAutorizzazioneDoc")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveInserita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if the connection failed to open, and in that case there
            ' is nothing to roll back.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one grant row and returns its CHIAVE, or -1. Committing is left to the caller that
    ''' owns DBDataTran.
    ''' </summary>
    Public Function InserisciAccessoAutorizzazioneDoc(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAutoriz As Integer, ByVal Utente As String, ByVal Gruppo As String) As Integer
        Try
            Dim SQLString As String = "INSERT INTO dt_autdoc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEAUTORIZ,UTENTE,GRUPPO)"
            ' The bookkeeping columns are filled from the session. USERINUSE receives
            ' Login.SessionID, which the read-back below relies on to find this row.
            SQLString &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' The new CHIAVE is computed inside the INSERT as the current maximum plus one, or 1
            ' when the table is empty. For example, a maximum of 41 gives 42.
            SQLString &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_autdoc AS NEWK),"
            SQLString &= ChiaveAutoriz & ","
            ' The user and group values pass through Utility.ValidateString before being placed in
            ' quotes.
            SQLString &= "'" & Utility.ValidateString(Utente & "", TelnoVan.TelnoVan.MatchType.NotSqlWriteable) & "',"
            SQLString &= "'" & Utility.ValidateString(Gruppo & "", TelnoVan.TelnoVan.MatchType.NotSqlWriteable) & "'"
            SQLString &= ")"
            Dim CMD As New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            Dim Righeinserite As Integer = CMD.ExecuteNonQuery
            ' Exactly one affected row is accepted. Any other count becomes an exception, which
            ' the Catch turns into -1.
            If Righeinserite <> 1 Then
                Throw New Exception("Er_InserisciAccessoAutorizzazioneDoc")
            End If
            ' Stays 1 when the read-back is empty. Both Nothing and DBNull from ExecuteScalar
            ' become "" through & "".
            Dim Chiave As Integer = 1
            ' Reads back the key as the highest CHIAVE tagged with this session's ID. Running
            ' inside the same transaction makes the uncommitted row visible.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_autdoc WHERE USERINUSE = '" & Login.SessionID & "'"
            CMD = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            Dim ReaderS As String = CMD.ExecuteScalar & ""
            If ReaderS.Trim <> "" Then
                ' Integer.Parse throws on non-numeric text, and the Catch then returns -1.
                Chiave = Integer.Parse(ReaderS)
            End If
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper that returns True only after the delete has been committed.
    ''' </summary>
    Public Function EliminaAccessoAutorizzazione(ByVal ChiaveAutorizzazione As Integer, ByVal Utente As String, ByVal Gruppo As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction
            ' A False result from the worker is turned into an exception so that the Catch rolls
            ' back before returning False.
            If Not EliminaAccessoAutorizzazione(DBData, DBdataTran, ChiaveAutorizzazione, Utente, Gruppo) Then
                Throw New Exception("er_EliminaAutorizzazioneUtente")
            End If
            DBdataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the key conditions passed to Utility.DeleteRecord. CHIAVEAUTORIZ is always included,
    ''' a non-blank user takes precedence, and the group is used only when the user is blank.
    ''' </summary>
    Public Function EliminaAccessoAutorizzazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAutorizzazione As Integer, ByVal Utente As String, ByVal Gruppo As String) As Boolean
        Try
            Dim KeyFields As New Collections.Specialized.StringCollection
            KeyFields.Add("CHIAVEAUTORIZ=" & ChiaveAutorizzazione)
            ' If both user and group are blank, only the CHIAVEAUTORIZ condition is passed.
            If (Utente & "").Trim <> "" Then
                ' Single quotes in the value are doubled because it is embedded as an SQL string
                ' literal.
                KeyFields.Add("UTENTE='" & Utente.Replace("'", "''") & "'")
            ElseIf (Gruppo & "").Trim <> "" Then
                KeyFields.Add("GRUPPO='" & Gruppo.Replace("'", "''") & "'")
            End If
            Dim Righe As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_autdoc", KeyFields, True)
            ' Zero affected rows counts as failure, so removing a grant that does not exist
            ' returns False and makes the wrapper roll back.
            If Righe <= 0 Then
                Throw New Exception("er_EliminaAccessoAutorizzazione_" & ChiaveAutorizzazione)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Copies CODICE and DESCRIZIONE from the row the enumerator currently points at, so the caller
    ''' must already have advanced it with MoveNext. A missing column or an unconvertible value
    ''' makes it return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAnagGruppoDoc(ByVal RigheDati As IEnumerator(Of DataRow)) As AnagGruppoDoc
        Try
            Dim Risultato As New AnagGruppoDoc
            With Risultato
                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
            End With
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a transaction, passing
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaAnagGruppoDoc(ByVal Codice As String) As AnagGruppoDoc
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As AnagGruppoDoc = RecuperaAnagGruppoDoc(DBData, Nothing, Codice)
            DBData.Close()
            Return Risultato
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
    ''' Uses the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaAnagGruppoDoc(ByRef DBData As Odbc.OdbcConnection, ByVal Codice As String) As AnagGruppoDoc
        Try
            Return RecuperaAnagGruppoDoc(DBData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
