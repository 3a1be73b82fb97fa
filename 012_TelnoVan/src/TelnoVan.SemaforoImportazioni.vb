' Stores dictionary rows, lists enum names, manages import lock ("semaforo") rows in pw_lock,
' inserts generic table rows and draws counter numbers, all over ODBC. Most operations come as
' overload pairs or trios: an outer one opens a connection from Login.DBString (or a given
' string), usually begins a transaction, calls the inner overload, commits on success, and on an
' exception rolls back and logs. The inner overloads build SQL by concatenation and run it on the
' caller's connection and transaction. Every method wraps its body in Try/Catch, logs through
' LogRecord and returns a failure value (False, "", Nothing, -1 or OccupatoDaImportazioni) instead
' of throwing.
Imports System.Data.Odbc

Partial Public Class TelnoVan

#Region " DB Dictionary Functions "

    ''' <summary>
    ''' Gives the single-row insert its own connection and transaction, so the row is committed only
    ''' when the inner overload reports success.
    ''' </summary>
    Public Function InsertDBDictionaryElement(ByVal Applicazione As String, ByVal NomeDiz As String, ByVal Lingua As String, ByVal Codice As String, ByVal Valore As String, ByVal CreatePath As String) As Boolean
        Dim DBSys As New OdbcConnection()
        Dim DBSysTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString

            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction()

            ' A False from the inner call is turned into an exception carrying every argument, so
            ' the Catch logs the full input and rolls back.
            If Not Me.InsertDBDictionaryElement(DBSys, DBSysTran, Applicazione, NomeDiz, Lingua, Codice, Valore, CreatePath) Then Throw New Exception("er_InserisciRigaDizionario_" & Applicazione & "_" & NomeDiz & "_" & Lingua & "_" & Codice & "_" & Valore & "_" & CreatePath)
            DBSysTran.Commit()
            DBSys.Close()

            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            ' DBSysTran stays Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists; Finally closes the connection on every
            ' path.
            If Not DBSysTran Is Nothing Then DBSysTran.Rollback()
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes one pw_dictionary row on the caller's connection and transaction without committing,
    ''' with GRUPPOAZ always empty. Each argument has &amp; "" appended so Nothing becomes an empty
    ''' string before ValidateString; a Nothing Valore ends up as '' in the statement.
    ''' </summary>
    Public Function InsertDBDictionaryElement(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Applicazione As String, ByVal NomeDiz As String, ByVal Lingua As String, ByVal Codice As String, ByVal Valore As String, ByVal CreatePath As String) As Boolean

        ' Q is declared outside the Try so the Catch can log the exact statement that failed.
        Dim Q As String = ""

        Try
            Dim DbCmd As OdbcCommand
            Dim rValue As Integer

            Q = "INSERT INTO pw_dictionary(GRUPPOAZ, APPLICAZIONE, NOMEDIZ, LINGUA, CODICE, VALORE, CREATEPATH) VALUES"

            Q &= "('', '" & Me.ValidateString((Applicazione & ""), TelnoVan.MatchType.SQL) & "',"
            Q &= "'" & Me.ValidateString((NomeDiz & ""), TelnoVan.MatchType.SQL) & "',"
            Q &= "'" & Me.ValidateString((Lingua & ""), TelnoVan.MatchType.SQL) & "',"
            Q &= "'" & Me.ValidateString((Codice & ""), TelnoVan.MatchType.SQL) & "',"
            Q &= "'" & Me.ValidateString((Valore & ""), TelnoVan.MatchType.SQL) & "',"
            Q &= "'" & Me.ValidateString((CreatePath & ""), TelnoVan.MatchType.SQL) & "')"

            DbCmd = New OdbcCommand(Q, DBSys, DBSysTran)

            rValue = DbCmd.ExecuteNonQuery
            ' Only a negative count is treated as failure; a count of 0 passes this check and the
            ' method returns True.
            If rValue < 0 Then Throw New Exception("er_INSERT INTO pw_dictionary")

            Return True

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            ' Logs the SQL text at Error level alongside the exception logged on the line above.
            LogRecord("SQL", Q, TelnoVan.LogLevel.Error, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps each enum value to its name by walking Enum.GetValues and asking GetName for each
    ''' value. The Integer loop variable converts every value, so a value that cannot become an
    ''' Integer raises an exception, which is logged and makes the result Nothing. When two names
    ''' share a value (A = 1, B = 1), ContainsKey keeps only the first entry for 1.
    ''' </summary>
    Function RecuperaDizEnum(ByVal EnumType As Type) As Generic.Dictionary(Of Integer, String)
        Try
            Dim rVal As New Generic.Dictionary(Of Integer, String)
            Dim Key As String = ""

            For Each EnumValue As Integer In System.Enum.GetValues(EnumType)
                Key = System.Enum.GetName(EnumType, EnumValue)
                ' A blank or Nothing name aborts the whole map; the caller gets Nothing rather
                ' than a partial dictionary.
                If (Key & "").Trim = "" Then Throw New System.Exception("er_System.Enum.GetName_" & EnumType.ToString() & "_" & EnumValue)

                If Not rVal.ContainsKey(EnumValue) Then rVal.Add(EnumValue, Key)
            Next

            Return rVal
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

#Region " DB Semaphore Functions "

    ''' <summary>
    ''' Opens a connection without a transaction for a read-only lock check; any failure here also
    ''' reports OccupatoDaImportazioni, so a caller never sees Libero after an error.
    ''' </summary>
    Public Function ControllaSemaforoImportazioni(ByVal CodiceSemaforo As String) As StatoSemaforo
        Dim DB As New OdbcConnection

        Try
            DB.ConnectionString = Login.DBString

            DB.Open()
            Dim rValue As StatoSemaforo = ControllaSemaforoImportazioni(DB, CodiceSemaforo)
            DB.Close()

            Return rValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return StatoSemaforo.OccupatoDaImportazioni
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Decides the lock state with up to three GetCodeValue lookups of LIBERO on pw_lock by CODICE,
    ''' in priority order: owner Importazioni or Import, then the current IDLogin, then any owner.
    ''' The first lookup returning something other than Nothing or DBNull decides. If both an Import
    ''' row and a row of the current login exist, the result is OccupatoDaImportazioni. The LIBERO
    ''' value itself is not inspected; only its presence counts.
    ''' </summary>
    Public Function ControllaSemaforoImportazioni(ByRef DB As OdbcConnection, ByVal CodiceSemaforo As String) As StatoSemaforo
        Try
            Dim rVal As StatoSemaforo = StatoSemaforo.Libero
            Dim fields As New Specialized.StringCollection

            ' The parentheses keep the two owner names together as a single OR condition.
            fields.Add("(PROPRIETARIO='Importazioni' OR PROPRIETARIO='Import')")

            Dim rValue As Object = GetCodeValue(DB, "pw_lock", CodiceSemaforo, "CODICE", "LIBERO", True, fields, "", -1)
            If Not (rValue Is Nothing) AndAlso rValue IsNot DBNull.Value Then
                rVal = StatoSemaforo.OccupatoDaImportazioni
            Else
                fields = New Specialized.StringCollection
                ' Reached only when no import-owned row matched, so this pass can report only the
                ' current login's own hold.
                fields.Add("PROPRIETARIO='" & ValidateString(Login.IDLogin, MatchType.SQL) & "'")
                rValue = GetCodeValue(DB, "pw_lock", CodiceSemaforo, "CODICE", "LIBERO", True, fields, "", -1)
                If Not (rValue Is Nothing) AndAlso rValue IsNot DBNull.Value Then
                    rVal = StatoSemaforo.OccupatoDaUtenteCorrente
                Else
                    ' Nothing passes no owner condition, so any remaining row with this code
                    ' counts as held by another user.
                    rValue = GetCodeValue(DB, "pw_lock", CodiceSemaforo, "CODICE", "LIBERO", True, Nothing, "", -1)
                    If Not (rValue Is Nothing) AndAlso rValue IsNot DBNull.Value Then
                        rVal = StatoSemaforo.OccupatoDaAltroUtente
                    End If
                End If
            End If

            Return rVal
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            ' Any failure reports the lock as held by imports, so callers do not proceed on an
            ' error.
            Return StatoSemaforo.OccupatoDaImportazioni
        End Try
    End Function

    ''' <summary>
    ''' Runs the transaction-taking overload in its own connection and transaction and commits. The
    ''' default Proprietario "IDLogin" is a marker that the inner code replaces with Login.IDLogin.
    ''' </summary>
    Public Function SettaSemaforoImportazioni(ByVal Codice As String, ByVal Libero As Boolean, Optional ByVal Proprietario As String = "IDLogin") As Boolean
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBString

            DB.Open()
            DBTran = DB.BeginTransaction

            ' Turning a False into an exception sends control to the Catch, which rolls back the
            ' DELETE and any INSERT together.
            If Not SettaSemaforoImportazioni(DB, DBTran, Codice, Libero, Proprietario) Then Throw New Exception("er_SettaSemaforoImportazioni")

            DBTran.Commit()
            DB.Close()

            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Begins, commits or rolls back its own transaction on the caller's open connection. Unlike
    ''' the overload that takes a transaction, its DELETE also matches DITTA against Login.Azienda,
    ''' so only this company's row for the owner is removed before any new row is inserted.
    ''' </summary>
    Public Function SettaSemaforoImportazioni(ByRef DB As OdbcConnection, ByVal Codice As String, ByVal Libero As Boolean, Optional ByVal Proprietario As String = "IDLogin") As Boolean
        Dim DBTran As OdbcTransaction = Nothing

        Try
            Dim Q As String
            Dim DBC As OdbcCommand
            Dim rValue As Integer

            'Transazione
            DBTran = DB.BeginTransaction

            'Sblocco occupato senza controllo se sia occupato o meno
            Q = "DELETE FROM pw_lock"
            Q &= " WHERE DITTA='" & ValidateString(Login.Azienda, MatchType.SQL) & "' AND CODICE='" & ValidateString(Codice, MatchType.SQL) & "'"
            ' "IDLogin" selects the current login as owner; any other string is used as the owner
            ' name as given.
            If Proprietario = "IDLogin" Then
                Q &= " AND PROPRIETARIO='" & ValidateString(Login.IDLogin, MatchType.SQL) & "'"
            Else
                Q &= " AND PROPRIETARIO='" & ValidateString(Proprietario, MatchType.SQL) & "'"
            End If

            DBC = New OdbcCommand(Q, DB, DBTran)

            ' The delete count is not checked; zero rows is a normal outcome when nothing was
            ' held.
            rValue = DBC.ExecuteNonQuery

            ' Libero True only releases. Libero False takes the lock by inserting a fresh row with
            ' INUSE 0, empty user and program fields, the current company and LIBERO 'false'.
            If Libero = False Then
                'Inizio inserimento occupato
                Q = "INSERT INTO pw_lock (INUSE,USERINUSE,PRGINUSE,DITTA,CODICE,PROPRIETARIO,LIBERO)"
                Q &= " VALUES(0,'','',"
                Q &= "'" & Me.ValidateString(Login.Azienda, MatchType.SQL) & "',"
                Q &= "'" & Me.ValidateString((Codice), MatchType.SQL) & "',"
                If Proprietario = "IDLogin" Then
                    Q &= "'" & Me.ValidateString(Login.IDLogin, MatchType.SQL) & "',"
                Else
                    Q &= "'" & Me.ValidateString(Proprietario, MatchType.SQL) & "',"
                End If
                Q &= "'false')"

                DBC = New OdbcCommand(Q, DB, DBTran)

                rValue = DBC.ExecuteNonQuery
                ' Anything other than exactly one inserted row throws, and the rollback in the
                ' Catch also undoes the DELETE above.
                If rValue <> 1 Then Throw New Exception("er_SettaSemaforoImportazioni")
            End If

            DBTran.Commit()

            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back; the caller must do
    ''' that. Its DELETE matches only CODICE and owner, so rows for that code and owner in every
    ''' DITTA are removed, while the INSERT writes Login.Azienda.
    ''' </summary>
    Public Function SettaSemaforoImportazioni(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String, ByVal Libero As Boolean, Optional ByVal Proprietario As String = "IDLogin") As Boolean
        Try
            Dim Q As String
            Dim DBC As OdbcCommand
            Dim rValue As Integer

            'Sblocco occupato senza controllo se sia occupato o meno
            Q = "DELETE FROM pw_lock"
            Q &= " WHERE CODICE='" & ValidateString(Codice, MatchType.SQL) & "'"
            If Proprietario = "IDLogin" Then
                Q &= " AND PROPRIETARIO='" & ValidateString(Login.IDLogin, MatchType.SQL) & "'"
            Else
                Q &= " AND PROPRIETARIO='" & ValidateString(Proprietario, MatchType.SQL) & "'"
            End If

            DBC = New OdbcCommand(Q, DB, DBTran)

            ' As in the other overload, the number of deleted rows is ignored.
            rValue = DBC.ExecuteNonQuery

            If Libero = False Then
                'Inizio inserimento occupato
                Q = "INSERT INTO pw_lock (INUSE,USERINUSE,PRGINUSE,DITTA,CODICE,PROPRIETARIO,LIBERO)"
                Q &= " VALUES(0,'','',"
                Q &= "'" & Me.ValidateString(Login.Azienda, MatchType.SQL) & "',"
                Q &= "'" & Me.ValidateString((Codice), MatchType.SQL) & "',"
                If Proprietario = "IDLogin" Then
                    Q &= "'" & Me.ValidateString(Login.IDLogin, MatchType.SQL) & "',"
                Else
                    Q &= "'" & Me.ValidateString(Proprietario, MatchType.SQL) & "',"
                End If
                Q &= "'false')"

                DBC = New OdbcCommand(Q, DB, DBTran)

                rValue = DBC.ExecuteNonQuery
                ' Throws on any count other than 1, and the Catch returns False; undoing the
                ' delete is left to whoever owns DBTran.
                If rValue <> 1 Then Throw New Exception("er_SettaSemaforoImportazioni")
            End If

            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the owner on a fresh connection without a transaction; "" means no row, an empty owner
    ''' or an error.
    ''' </summary>
    Public Function RecuperaProprietarioSemaforo(ByVal Codice As String) As String
        Dim DB As New OdbcConnection

        Try
            DB.ConnectionString = Login.DBString

            DB.Open()
            Dim rValue As String = RecuperaProprietarioSemaforo(DB, Nothing, Codice)
            DB.Close()

            Return rValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing for the transaction, so the command runs outside any transaction on DBSys.
    ''' </summary>
    Public Function RecuperaProprietarioSemaforo(ByRef DBSys As OdbcConnection, ByVal Codice As String) As String
        Try
            Return RecuperaProprietarioSemaforo(DBSys, Nothing, Codice)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the owner of the lock row for Codice. Rows with a null or empty DITTA match as well
    ''' as rows for the current company. ExecuteScalar gives the first column of the first row, or
    ''' Nothing when no row matches, so with several matches only the first owner is returned.
    ''' </summary>
    Public Function RecuperaProprietarioSemaforo(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Codice As String) As String
        Try
            Dim Q As String = "SELECT PROPRIETARIO FROM pw_lock WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & ValidateString(Login.Azienda, MatchType.SQL) & "') AND CODICE = '" & ValidateString(Codice, MatchType.SQL) & "'"
            Dim DBCmd As OdbcCommand = Nothing

            ' The command joins the caller's transaction only when one is supplied.
            If DBSysTran Is Nothing Then
                DBCmd = New OdbcCommand(Q, DBSys)
            Else
                DBCmd = New OdbcCommand(Q, DBSys, DBSysTran)
            End If

            ' Appending "" turns a Nothing result into an empty string before Trim removes
            ' padding.
            Return ((DBCmd.ExecuteScalar & "").Trim())
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Releases the lock bound to an application in its own connection and transaction, committing
    ''' only when the inner call succeeds; failures are logged under Login.Utente.
    ''' </summary>
    Public Function SettaSemaforoImportazioniApplicazioneInChiusura(ByVal Applicazione As String)
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBString

            DB.Open()
            DBTran = DB.BeginTransaction

            If Not SettaSemaforoImportazioniApplicazioneInChiusura(DB, DBTran, Applicazione) Then Throw New Exception("er_SettaSemaforoImportazioniApplicazioneInChiusura")

            DBTran.Commit()
            DB.Close()

            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the lock code stored for the application in an_app_semaforo and releases it through
    ''' the transaction overload with Libero True and the default owner. Only the current login's
    ''' row for that code is deleted, and the caller's transaction is left open. No row or a blank
    ''' code means nothing to release, and the result is still True.
    ''' </summary>
    Public Function SettaSemaforoImportazioniApplicazioneInChiusura(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Applicazione As String)
        Try
            Dim Q As String = "SELECT SEMAFORO FROM an_app_semaforo WHERE APPLICAZIONE='" & ValidateString(Applicazione, MatchType.SQL) & "'"
            Q &= ";"

            Dim DBC As New OdbcCommand(Q, DB, DBTran)

            ' ExecuteScalar reads only the first row's SEMAFORO, so one lock code per application
            ' is released.
            Dim rValue As String = ((DBC.ExecuteScalar) & "")
            If (rValue & "").Trim <> "" Then
                If Not SettaSemaforoImportazioni(DB, DBTran, rValue, True) Then Throw New Exception("er_SettaSemaforoImportazioniApplicazioneInChiusura")
            End If

            Return True
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for the group check and reports OccupatoDaImportazioni on any exception.
    ''' </summary>
    Public Function ControllaSemaforoGruppoImportazioni(ByVal CodiceGruppo As String) As StatoSemaforo
        Dim DB As New OdbcConnection

        Try
            DB.ConnectionString = Login.DBString

            DB.Open()
            Dim rValue As StatoSemaforo = ControllaSemaforoGruppoImportazioni(DB, CodiceGruppo)
            DB.Close()

            Return rValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            ' On error the group check reports the group as held by imports, as the single-code
            ' check does.
            Return StatoSemaforo.OccupatoDaImportazioni
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks every CODICE listed for the group in an_backgroundtask and keeps the most severe
    ''' state, ranked Libero, OccupatoDaUtenteCorrente, OccupatoDaAltroUtente,
    ''' OccupatoDaImportazioni. Codes A free, B held by the current login and C held by another user
    ''' give Libero, then OccupatoDaUtenteCorrente, then OccupatoDaAltroUtente. A group with no rows
    ''' returns Libero.
    ''' </summary>
    Public Function ControllaSemaforoGruppoImportazioni(ByRef DB As OdbcConnection, ByVal CodiceGruppo As String) As StatoSemaforo
        Try
            Dim rVal As StatoSemaforo = StatoSemaforo.Libero

            Dim Q As String = "SELECT CODICE FROM an_backgroundtask WHERE GRUPPO='" & ValidateString(CodiceGruppo, MatchType.SQL) & "'"
            Q &= ";"

            Dim DA As New OdbcDataAdapter(Q, DB)
            Dim DT As New DataTable
            ' The adapter is built with the connection alone, so this read uses no transaction.
            DA.Fill(DT)

            'Partendo dal presupposto che lo stato sia libero, per ogni semaforo non libero passo a OccupatoDaUtenteCorrente/OccupatoDaAltroUtente/OccupatoDaImportazioni
            For Each rowOrdini As Object In DT.Rows
                Select Case ControllaSemaforoImportazioni(DB, rowOrdini("CODICE"))
                    Case StatoSemaforo.Libero
                        If rVal = StatoSemaforo.Libero Then rVal = StatoSemaforo.Libero
                    Case StatoSemaforo.OccupatoDaUtenteCorrente
                        ' Raises Libero to OccupatoDaUtenteCorrente but never lowers an
                        ' OccupatoDaAltroUtente already found.
                        If rVal = StatoSemaforo.Libero OrElse rVal = StatoSemaforo.OccupatoDaUtenteCorrente Then rVal = StatoSemaforo.OccupatoDaUtenteCorrente
                    Case StatoSemaforo.OccupatoDaAltroUtente
                        If rVal <> StatoSemaforo.OccupatoDaImportazioni Then rVal = StatoSemaforo.OccupatoDaAltroUtente
                    Case StatoSemaforo.OccupatoDaImportazioni
                        ' The most severe state returns at once, because no later code could
                        ' change the result.
                        Return StatoSemaforo.OccupatoDaImportazioni
                End Select
            Next

            Return rVal
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return StatoSemaforo.OccupatoDaImportazioni
        End Try
    End Function

#End Region

#Region " Replocazione di Funzioni C5"

    ''' <summary>
    ''' Uses the given connection string instead of Login.DBString and runs the insert without a
    ''' transaction.
    ''' </summary>
    Public Function AddGenericTableRow(ByVal DBConnString As String, ByVal Table As String, ByVal Values As Hashtable, Optional ByVal State As String = "", Optional ByVal Company As Boolean = True) As Boolean
        Dim DB As New OdbcConnection

        Try
            DB.ConnectionString = DBConnString

            DB.Open()
            Dim rValue As Boolean = AddGenericTableRow(DB, Table, Values, State, Company)
            DB.Close()

            Return rValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Needs a non-empty table name, at least one value and an already open connection. It inserts
    ''' one row with fixed columns STATO, DITTA (the current company, or empty when Company is
    ''' False), INUSE 0 and empty USERINUSE and PRGINUSE, then one column per Hashtable entry.
    ''' Column and value are appended in the same pass, so they stay aligned whatever order the
    ''' Hashtable yields.
    ''' </summary>
    Public Function AddGenericTableRow(ByRef DBConn As OdbcConnection, ByVal Table As String, ByVal Values As Hashtable, Optional ByVal State As String = "", Optional ByVal Company As Boolean = True) As Boolean
        Try
            If Table.Trim = "" Then Throw New Exception("TABLE field cannot be empty!")
            If Values Is Nothing OrElse Values.Count <= 0 Then Throw New Exception("VALUES field cannot be nothing or empty!")
            If DBConn Is Nothing OrElse DBConn.State <> ConnectionState.Open Then Throw New Exception("Database connection must to be open!")

            Dim q As String = "INSERT INTO " & Table
            Dim qF As String = "STATO,DITTA,INUSE,USERINUSE,PRGINUSE"
            Dim qV As String = "'" & ValidateString(State, TelnoVan.MatchType.SQL) & "',"
            If Company Then
                qV &= "'" & ValidateString(Login.Azienda, TelnoVan.MatchType.SQL) & "',"
            Else
                qV &= "'',"
            End If
            qV &= "0,'',''"

            Dim pars As New Generic.List(Of Object)
            For Each v As Object In Values
                qF &= "," & v.key
                ' A Nothing value makes GetType throw, so the whole call logs and returns False.
                If v.value.GetType Is GetType(String) Then
                    qV &= ",'" & ValidateString(v.value, TelnoVan.MatchType.SQL) & "'"
                ElseIf v.value.GetType Is GetType(Integer) OrElse v.value.GetType Is GetType(Decimal) OrElse v.value.GetType Is GetType(Double) Then
                    ' Decimal separators become dots, so 2.5D formatted as "2,5" under a comma
                    ' culture is written as 2.5. Long, Single and other types fall to the
                    ' parameter branch below.
                    qV &= "," & v.value.ToString().Replace(",", ".")
                Else
                    ' Values of any other type (a Date, say) become ? markers, and pars keeps them
                    ' in the same order.
                    qV &= ",?"
                    pars.Add(v.value)
                End If
            Next

            q &= " (" & qF & ") VALUES (" & qV & ")"

            Dim DbCmd As New OdbcCommand(q, DBConn)
            For Each p As Object In pars
                ' ODBC binds ? markers by position, so the generated names @p0, @p1 are only
                ' labels; the order of pars is what matches each value to its marker.
                DbCmd.Parameters.AddWithValue("@p" & DbCmd.Parameters.Count, p)
            Next
            Dim rValue As Integer = DbCmd.ExecuteNonQuery

            ' Exactly one inserted row counts as success; any other count is logged and returns
            ' False.
            If rValue <> 1 Then Throw New Exception("er_AddGenericTableRow")

            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Draws the next CODICEPROVVISORIO number for Elemento and Anno, keyed by Login.Azienda, or by
    ''' an empty company when Ditta is False, then writes it back with SetNextNumber in the caller's
    ''' transaction. A result of 0 or less counts as failure, and any failure returns -1 after
    ''' logging; committing or rolling back is left to the caller.
    ''' </summary>
    Public Function GetNextTemporaryNumber(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Elemento As String, Optional ByVal Anno As Integer = -1, Optional ByVal Ditta As Boolean = True) As Long

        Try
            Dim Azienda As String = ""
            If Ditta Then Azienda = Login.Azienda
            Dim rValue As Long = GetNextNumber(DBConn, DBTran, "CODICEPROVVISORIO", Azienda, True, False, Anno, Elemento, "")
            If rValue > 0 Then
                If Not SetNextNumber(DBConn, DBTran, "CODICEPROVVISORIO", rValue, Azienda, Anno, Elemento) Then Throw New Exception("Error setting a temporary number for [" & Elemento & "]")
            Else
                Throw New Exception("Error retrieving a temporary number for [" & Elemento & "]")
            End If

            Return rValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the transaction-taking GetNextNumber on a connection built from Login.DBGlobalString.
    ''' It commits for any result other than -1 and rolls back on -1. The Long result passes through
    ''' CInt, so a value above Integer.MaxValue raises an overflow that is logged and returns -1.
    ''' </summary>
    Public Function GetNextNumber(ByVal Name As String, ByVal Azienda As String, Optional ByVal AutoCreateCounter As Boolean = True, Optional ByVal ReserveNumber As Boolean = False, Optional ByVal Year As Integer = -1, Optional ByVal Element As String = "", Optional ByVal Descrizione As String = "") As Long
        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing


        Try
            Dim newNum As Integer = 0

            DB.ConnectionString = Login.DBGlobalString

            DB.Open()
            DBTran = DB.BeginTransaction

            newNum = CInt(GetNextNumber(DB, DBTran, Name, Azienda, AutoCreateCounter, ReserveNumber, Year, Element, Descrizione))

            If newNum <> -1 Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If

            DB.Close()

            Return newNum
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

#End Region

End Class
