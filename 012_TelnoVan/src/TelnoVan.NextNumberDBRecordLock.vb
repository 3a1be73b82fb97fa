' Keeps named numeric counters in the pw_contatori table, one row per code, company, element and
' year, and controls access to them through a lock held in each row's INUSE, USERINUSE and
' PRGINUSE columns. GetNextNumber reads or creates a counter and, when asked to reserve, locks it
' under the program code GETNEXTNUMBER; SetNextNumber then writes the new value and clears that
' lock, while UnlockCounter releases it without writing. The generic lock helpers work on any
' table with those three columns, matching raw key fragments and optionally the company in
' Login.Azienda. Most of them come in pairs: one overload opens its own connection and
' transaction, and the other joins the caller's. Failures are mostly logged through LogRecord and
' returned as False, -1, Nothing or stResult.er rather than rethrown. The rest sends SMTP mail,
' serializes objects and key/value tables to XML, and derives week and year numbers.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.Odbc
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Collections.Specialized
Imports System.Net
Imports System.Web.UI

Partial Public Class TelnoVan

    '------------------------------------------------
    '           CONTATORI
    '------------------------------------------------
    Public Function GetNextNumber(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal Name As String, ByVal Azienda As String, Optional ByVal AutoCreateCounter As Boolean = True, Optional ByVal ReserveNumber As Boolean = False, Optional ByVal Year As Integer = -1, Optional ByVal Element As String = "", Optional ByVal Descrizione As String = "") As Long

        ' Returns the counter's next value without writing NUMERO: NUMERO + 1 for an existing free
        ' row, 1 for a newly created row, 0 when the row is marked in use, and -1 on any error.
        ' With ReserveNumber the row is also locked inside the caller's transaction, so the caller
        ' must later call SetNextNumber or UnlockCounter to release it.
        Try

            ' A value of 0 doubles as the "counter busy" result, and the reservation step is
            ' skipped for it.
            Dim NextNumber As Long = 0
            Dim Q As String

            'Lettura del contatore
            Q = "SELECT * FROM pw_contatori WHERE CODICE = ? AND DITTA=?"
            Q &= " AND ELEMENTO = ?"
            ' Year is an Integer concatenated as a number. With the default of -1 the filter
            ' becomes ANNO = -1, and any row created below stores -1 as its year as well.
            Q &= " AND ANNO = " & Year
            Q &= ";"

            Dim cmdRead As New OdbcCommand(Q, dbData, dbDataTran)
            ' ODBC parameters are positional, so these three must be added in the same order as
            ' the ? markers: CODICE, DITTA, ELEMENTO.
            cmdRead.Parameters.AddWithValue("?", If(Name, ""))
            cmdRead.Parameters.AddWithValue("?", If(Azienda, ""))
            cmdRead.Parameters.AddWithValue("?", If(Element, ""))
            Dim Reader As OdbcDataReader = cmdRead.ExecuteReader

            If Reader.HasRows Then

                ' When several rows match, the last one read decides the result. For example,
                ' NUMERO 41 with INUSE 0 gives 42, while any INUSE that is true gives 0.
                While Reader.Read

                    If Not Reader("INUSE") Then 'Se il contatore non è in uso

                        'Aggiorno il numero (+1)
                        NextNumber = Reader("NUMERO") + 1
                    Else
                        'Non effettua aggiornamento
                        NextNumber = 0
                    End If

                End While
                Reader.Close()
            Else
                ' The reader is closed before the INSERT because the same connection is reused for
                ' the next command.
                Reader.Close()

                If AutoCreateCounter Then
                    'Insert
                    Q = "INSERT INTO pw_contatori (STATO,DITTA,INUSE,PRGINUSE,USERINUSE,ELEMENTO,DESCRIZIONE,ANNO,NUMERO,CODICE,PWPROGRAMMA,PWUTENTE)"
                    ' A new counter starts free, with NUMERO 0, so the first number handed out is
                    ' 1 even though the row itself still holds 0.
                    Q &= " VALUES ('',?,0,'','',?,?," & Year & ",0,?,'',?)"

                    cmdRead = New OdbcCommand(Q, dbData, dbDataTran)
                    ' Parameter order matches the placeholders in the VALUES list: DITTA,
                    ' ELEMENTO, DESCRIZIONE, CODICE, PWUTENTE.
                    cmdRead.Parameters.AddWithValue("?", If(Azienda, ""))
                    cmdRead.Parameters.AddWithValue("?", If(Element, ""))
                    cmdRead.Parameters.AddWithValue("?", If(Descrizione, ""))
                    cmdRead.Parameters.AddWithValue("?", If(Name, ""))
                    cmdRead.Parameters.AddWithValue("?", If(Login.Utente, ""))

                    Dim nR As Integer = cmdRead.ExecuteNonQuery

                    ' The INSERT must affect exactly one row; anything else is treated as a
                    ' failure and ends in the -1 return.
                    If nR <> 1 Then
                        Throw New Exception("er_insertcontatore")
                    End If
                    NextNumber = 1

                Else
                    ' With auto-creation disabled, a missing counter is reported as -1 rather than
                    ' 0.
                    Throw New Exception("Impossibile creare il contatore")
                End If
            End If

            If NextNumber > 0 Then

                If ReserveNumber Then

                    ' The key fragments are raw SQL conditions that LockDBRecord joins with AND,
                    ' so single quotes in the values are doubled here to keep them valid string
                    ' literals.
                    Dim KeyList As New StringCollection
                    KeyList.Add("CODICE='" & If(Name, "").Replace("'", "''") & "'")
                    KeyList.Add("DITTA='" & If(Azienda, "").Replace("'", "''") & "'")
                    KeyList.Add("ELEMENTO='" & If(Element, "").Replace("'", "''") & "'")
                    ' ANNO is compared as a quoted string here, while the SELECT above compares it
                    ' as a bare number.
                    KeyList.Add("ANNO='" & Year.ToString & "'")

                    ' Leaving sessionID and filtDitta at their defaults means the lock is taken
                    ' for Login.SessionID and restricted to rows whose DITTA is empty or equals
                    ' Login.Azienda. The GETNEXTNUMBER code is what later allows UnlockCounter and
                    ' SetNextNumber to release the row.
                    Dim check As RecordLock = LockDBRecord(dbData, dbDataTran, "pw_contatori", KeyList, , , "GETNEXTNUMBER")
                    If check.result = stResult.er Then
                        Throw New Exception("er_LockDBRecord_")
                    ElseIf check.result = stResult.no Then
                        Throw New Exception("Impossible applicare lock al contatore")
                    End If

                End If

            End If

            GetNextNumber = NextNumber

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            ' Every error inside the Try, including a failed lock, collapses into -1, which
            ' callers must tell apart from 0 ("busy") and from positive numbers.
            GetNextNumber = -1
        End Try

    End Function

    ''' <summary>
    ''' Runs the transactional UnlockCounter in its own connection opened from Login.DBGlobalString.
    ''' It commits only when the release succeeded and rolls back otherwise.
    ''' </summary>
    Public Function UnlockCounter(ByVal Name As String, Optional ByVal Year As Integer = -1, Optional ByVal Element As String = "", Optional Ditta As Boolean = True) As Boolean

        'Creo connessione
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing

        Try

            dbData.ConnectionString = Login.DBGlobalString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction

            ' The work is delegated to the overload that takes a connection and transaction, so
            ' the same rules apply whether or not the caller has its own transaction.
            Dim result As Boolean = UnlockCounter(dbData, dbDataTran, Name, Year, Element, Ditta)

            If result Then
                dbDataTran.Commit()
            Else
                dbDataTran.Rollback()
            End If

            dbData.Close()

            Return result

        Catch ex As Exception
            If dbDataTran IsNot Nothing Then dbDataTran.Rollback()
            LogRecord(ex, "PWNET")
            Return False
        Finally
            ' The Finally block closes the connection even when the commit or rollback itself
            ' throws.
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Releases a counter only when its lock was taken by GetNextNumber. A row that is free, with
    ''' no program code recorded, also counts as success; any other holder causes False to be
    ''' returned.
    ''' </summary>
    Public Function UnlockCounter(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal Name As String, Optional ByVal Year As Integer = -1, Optional ByVal Element As String = "", Optional Ditta As Boolean = True) As Boolean

        Try

            ' These keys omit DITTA because IsDBRecordLock adds its own company filter based on
            ' Login.Azienda.
            Dim KeyList As New StringCollection
            KeyList.Add("CODICE = '" & If(Name, "").Replace("'", "''") & "'")
            KeyList.Add("ELEMENTO = '" & If(Element, "").Replace("'", "''") & "'")
            KeyList.Add("ANNO = '" & Year.ToString & "'")

            ' Ditta is not passed, so the lock check always filters by company. The Ditta argument
            ' only affects the unlock call below.
            Dim counterLock As RecordLock = IsDBRecordLock(dbData, dbDataTran, KeyList, "pw_contatori")


            'Il contatore DEVE essere bloccato da getnextnumber altrimenti non puo essere sbloccato
            If counterLock.isLock = True AndAlso counterLock.ApplicationCode = "GETNEXTNUMBER" Then
                ' UnLockDBRecord is called with allSessions False and no session ID, so it clears
                ' the rows in pw_contatori whose USERINUSE equals Login.SessionID.
                Return UnLockDBRecord(dbData, dbDataTran, "pw_contatori", False, , Ditta)

            ElseIf Not counterLock.isLock AndAlso (counterLock.ApplicationCode Is Nothing OrElse counterLock.ApplicationCode.Trim = "") Then

                'Non esiste il record
                Return True
            Else
                ' This branch also catches a row that is unlocked but still carries a program
                ' code, as well as one locked by another program.
                Throw New Exception("Cannot unlock counter because it's locked by [" & counterLock.ApplicationCode & "].")
            End If

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    '------------------------------------------------
    '               SETNEXTNUMBER
    '------------------------------------------------
    Public Function SetNextNumber(ByVal Name As String, ByVal Value As Long, ByVal Azienda As String, Optional ByVal Year As Integer = -1, Optional ByVal Element As String = "") As Boolean

        ' Runs the transactional SetNextNumber in its own connection. A False result is turned
        ' into an exception so that the catch block rolls back and logs the counter name and
        ' value.
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing

        Try

            'Creo connessione
            dbData.ConnectionString = Login.DBGlobalString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction

            If Not SetNextNumber(dbData, dbDataTran, Name, Value, Azienda, Year, Element) Then
                Throw New Exception("er_SetNextNumber_" & Name & "_" & Value)
            End If


            dbDataTran.Commit()
            dbData.Close()

            Return True

        Catch ex As Exception
            If dbDataTran IsNot Nothing Then dbDataTran.Rollback()
            LogRecord(ex, "PWNET")
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes Value into NUMERO and clears the lock in the caller's transaction. It proceeds only
    ''' when the counter is free or locked under GETNEXTNUMBER; the holding session is not compared
    ''' with the current one.
    ''' </summary>
    Public Function SetNextNumber(ByRef DBGlobal As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Name As String, ByVal Value As Long, ByVal Azienda As String, Optional ByVal Year As Integer = -1, Optional ByVal Element As String = "") As Boolean

        Try

            Dim filtraDitta As Boolean = True
            ' A blank Azienda turns off the company filter on the unlock call below. The final
            ' UPDATE still matches DITTA against Azienda exactly.
            If Azienda.Trim = "" Then filtraDitta = False

            Dim KeyList As New StringCollection
            KeyList.Add("CODICE = '" & If(Name, "").Replace("'", "''") & "'")
            KeyList.Add("ELEMENTO = '" & If(Element, "").Replace("'", "''") & "'")
            KeyList.Add("ANNO = '" & Year.ToString & "'")

            ' The lock check uses its default company filter on Login.Azienda, which may differ
            ' from the Azienda argument.
            Dim RecLock As RecordLock = IsDBRecordLock(DBGlobal, DBTran, KeyList, "pw_contatori")
            If Not RecLock.isLock OrElse (RecLock.isLock AndAlso RecLock.ApplicationCode = "GETNEXTNUMBER") Then

                ' Clears the lock fields on every matching row first. Its Boolean result is not
                ' checked, so a failed release does not stop the update.
                DBRecordLock(DBGlobal, DBTran, "pw_contatori", KeyList, False, , , filtraDitta)

                Dim Q As String


                ' The UPDATE also resets INUSE, USERINUSE and PRGINUSE, so storing the number
                ' releases any reservation made by GetNextNumber.
                Q = "UPDATE pw_contatori SET NUMERO = " & Value.ToString & " , INUSE = 0 , USERINUSE='' , PRGINUSE='' WHERE CODICE = ? AND DITTA=?"
                Q &= " AND ELEMENTO = ?"
                Q &= " AND ANNO = " & Year

                Dim cmdRead As New OdbcCommand(Q, DBGlobal, DBTran)
                cmdRead.Parameters.AddWithValue("?", If(Name, ""))
                cmdRead.Parameters.AddWithValue("?", If(Azienda, ""))
                cmdRead.Parameters.AddWithValue("?", If(Element, ""))
                ' The affected-row count is not checked, so a key that matches no row still
                ' returns True.
                Dim nRec As Integer = cmdRead.ExecuteNonQuery

                Return True

            End If

            Throw New Exception("Impossibile Settare il contatore")


        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function


    '------------------------------------------------
    '           GESTIONE LOCK RECORDS
    '------------------------------------------------
    Public Function UnLockDBRecord(ByVal dbDataString As String, ByVal tableName As String, ByVal allSessions As Boolean, Optional ByVal sessionID As String = Nothing, Optional filtDitta As Boolean = True) As Boolean

        'Creo connessione
        Dim dbData As New OdbcConnection
        ' Opens a connection from the given string, runs the transactional UnLockDBRecord, and
        ' commits. A False result is rethrown so that the catch block logs it and rolls back.
        Dim dbDataTran As OdbcTransaction = Nothing

        Try
            dbData.ConnectionString = dbDataString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction

            If Not UnLockDBRecord(dbData, dbDataTran, tableName, allSessions, sessionID, filtDitta) Then
                Throw New Exception("er_dbRecordUnLock_" & tableName & "_" & sessionID & "")
            End If

            dbDataTran.Commit()
            dbData.Close()

            Return True

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Clears the lock fields on rows of tableName held by one session or, with allSessions, by
    ''' every session of the same user. It is not limited to particular keys, so all such rows in
    ''' the table are released.
    ''' </summary>
    Public Function UnLockDBRecord(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal tableName As String, ByVal allSessions As Boolean, Optional ByVal sessionID As String = Nothing, Optional filtDitta As Boolean = True) As Boolean
        Try

            Dim Query As String = "UPDATE " & tableName & " SET INUSE=0, USERINUSE='', PRGINUSE=''"
            Dim userFilter As String


            ' An empty or missing sessionID falls back to Login.SessionID, so callers can omit it
            ' to release their own locks.
            If sessionID Is DBNull.Value OrElse sessionID Is Nothing OrElse sessionID = "" Then
                sessionID = Login.SessionID
            End If

            If allSessions = True Then 'Tutti i record dell'utente, qualsiasi sessione
                ' The user part is taken as the text before the first underscore of the session
                ' ID. For example, "U01_3f" becomes the LIKE pattern "U01%", matching every
                ' session that starts with U01.
                userFilter = sessionID.Split("_")(0) & "%"
                Query &= " WHERE USERINUSE LIKE ?"
            Else
                'Solo i record appartenenti alla sessione identificata col sessionID
                userFilter = If(sessionID, "")
                Query &= " WHERE USERINUSE=?"
            End If

            If filtDitta Then
                ' Rows with no company are always included alongside those of Login.Azienda, so
                ' shared rows are released too.
                Query &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            Dim cmd As New OdbcCommand(Query, dbData, dbDataTran)
            cmd.Parameters.AddWithValue("?", userFilter)
            If filtDitta Then
                cmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            End If
            Dim count As Integer = cmd.ExecuteNonQuery

            ' An UPDATE that matches nothing returns 0 and is still a success. Only a negative
            ' count is treated as an error.
            If count < 0 Then
                Throw New Exception("er_update_" & tableName & "_" & sessionID)
            End If

            Return True

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection, runs the transactional LockDBRecord and commits. The transaction is
    ''' committed even when the result is stResult.no, because no row was changed in that case.
    ''' </summary>
    Public Function LockDBRecord(ByVal dbDataString As String, ByVal tableName As String, ByVal Keys As StringCollection, Optional ByVal sessionID As String = Nothing, Optional filtDitta As Boolean = True, Optional ByVal application As String = Nothing) As RecordLock

        Dim retVal As New RecordLock
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing

        Try
            dbData.ConnectionString = dbDataString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction

            retVal = LockDBRecord(dbData, dbDataTran, tableName, Keys, sessionID, filtDitta, application)
            dbDataTran.Commit()
            dbData.Close()

            Return retVal

        Catch ex As Exception
            ' Reaching this catch only leaves stResult.er in retVal; any lock fields already read
            ' are kept.
            retVal.result = stResult.er
            LogRecord(ex, "PWNET")
            If dbDataTran IsNot Nothing Then
                dbDataTran.Rollback()
            End If
            Return retVal
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Marks matching rows as in use by a session and program, but first asks IsDBRecordLock
    ''' whether they are held. A held row returns stResult.no with the holder's details, and a check
    ''' error returns stResult.er.
    ''' </summary>
    Public Function LockDBRecord(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal tableName As String, ByVal Keys As StringCollection, Optional ByVal sessionID As String = Nothing, Optional filtDitta As Boolean = True, Optional ByVal application As String = Nothing) As RecordLock

        Dim retVal As New RecordLock

        Try

            retVal = IsDBRecordLock(dbData, dbDataTran, Keys, tableName, filtDitta)
            If retVal.result = stResult.er Then
                Throw New Exception("er_IsDBRecordLock")
            End If

            ' When the row is already held, nothing is written, and retVal still carries the
            ' current holder's UserCode and ApplicationCode for the caller.
            If retVal.isLock Then
                retVal.result = stResult.no
                Return retVal
            End If


            Dim ses As String = sessionID
            ' Both Nothing and the literal text "sessionID" mean "use the current session".
            If sessionID Is Nothing OrElse sessionID = "sessionID" Then
                ses = Login.SessionID
            End If

            Dim Query As String = "UPDATE " & tableName & " SET INUSE=1, USERINUSE=?, PRGINUSE=?"
            ' Keys are raw SQL conditions joined with AND. The company clause is appended after
            ' them, or on its own when there are no keys; with no keys and no company filter the
            ' UPDATE reaches every row in the table.
            If Keys.Count > 0 Then

                Dim listOfKeys(Keys.Count - 1) As String
                Keys.CopyTo(listOfKeys, 0)
                Query &= " WHERE " & String.Join(" AND ", listOfKeys)

                If filtDitta Then
                    Query &= " AND "

                End If
            Else
                If filtDitta Then
                    Query &= " WHERE "
                End If
            End If

            If filtDitta Then
                Query &= " (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            Dim check As New OdbcCommand(Query, dbData, dbDataTran)
            ' Parameter order must follow the ? markers: USERINUSE, PRGINUSE, then DITTA when
            ' filtering by company.
            check.Parameters.AddWithValue("?", If(ses, ""))
            check.Parameters.AddWithValue("?", If(application, ""))
            If filtDitta Then
                check.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            End If
            Dim n As Integer = check.ExecuteNonQuery

            ' Zero rows updated still yields stResult.ok, so a key that matches no row is reported
            ' as locked.
            If n < 0 Then
                Throw New Exception("er_LockDBRecord")
            End If

            retVal.result = stResult.ok
            Return retVal

        Catch ex As Exception
            retVal.result = stResult.er
            LogRecord(ex, "PWNET")
            Return retVal
        End Try

    End Function

    ''' <summary>
    ''' Runs the lock check in a short transaction of its own. On error it returns Nothing without
    ''' logging.
    ''' </summary>
    Public Function IsDBRecordLock(ByVal DBConnString As String, ByVal Keys As StringCollection, ByVal Table As String, Optional Ditta As Boolean = True) As RecordLock

        Dim DBConn As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            DBConn.ConnectionString = DBConnString
            DBConn.Open()
            DBTran = DBConn.BeginTransaction

            Dim result As RecordLock = IsDBRecordLock(DBConn, DBTran, Keys, Table, Ditta)

            DBTran.Commit()

            DBConn.Close()

            Return result

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return Nothing
        Finally
            If DBConn.State <> ConnectionState.Closed Then
                DBConn.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Passes a Nothing transaction so the check runs as a plain command on the open connection.
    ''' </summary>
    Public Function IsDBRecordLock(ByRef DBConn As OdbcConnection, ByVal Keys As StringCollection, ByVal Table As String, Optional Ditta As Boolean = True) As RecordLock

        Try

            Dim DBTran As OdbcTransaction = Nothing
            Return IsDBRecordLock(DBConn, DBTran, Keys, Table, Ditta)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the lock columns of rows matching every key fragment and, when Ditta is set, whose
    ''' DITTA is empty or equals Login.Azienda. Keys must contain at least one condition, because
    ''' the WHERE clause is built from them alone.
    ''' </summary>
    Public Function IsDBRecordLock(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Keys As StringCollection, ByVal Table As String, Optional Ditta As Boolean = True) As RecordLock

        Try

            Dim result As New RecordLock

            Dim listOfKeys(Keys.Count - 1) As String
            Keys.CopyTo(listOfKeys, 0)

            ' DISTINCT collapses identical lock states, but if matching rows differ, the values of
            ' the last row read overwrite the earlier ones.
            Dim Q As String = "SELECT DISTINCT INUSE , USERINUSE , PRGINUSE FROM " & Table & " WHERE " & String.Join(" AND ", listOfKeys)

            If Ditta Then
                Q &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If
            Q &= ";"

            Dim cmd As OdbcCommand = Nothing
            ' The command only joins a transaction when one is given. This lets the
            ' connection-only overload work on a connection that has no open transaction.
            If DBTran Is Nothing Then
                cmd = New OdbcCommand(Q, DBConn)
            Else
                cmd = New OdbcCommand(Q, DBConn, DBTran)
            End If

            If Ditta Then
                cmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            End If

            Dim Reader As OdbcDataReader = cmd.ExecuteReader

            While Reader.Read

                ' When no row matches, the loop never runs and result keeps the values it got from
                ' New RecordLock.
                result.ApplicationCode = Reader("PRGINUSE")
                result.UserCode = Reader("USERINUSE")
                result.isLock = Reader("INUSE")

            End While
            Reader.Close()

            Return result

        Catch ex As Exception
            ' Errors are swallowed and not logged, so callers must handle a Nothing result
            ' themselves.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and transaction and runs the transactional DBRecordLock. It commits
    ''' only on success; otherwise it logs and rolls back.
    ''' </summary>
    Public Function DBRecordLock(ByVal DBConnString As String, Table As String, ByVal Keys As StringCollection, Optional ByVal Lock As Boolean = False, Optional ByVal User As String = "SessionID", Optional ByVal Application As String = "", Optional Ditta As Boolean = True) As Boolean
        Dim DBConn As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            DBConn.ConnectionString = DBConnString
            DBConn.Open()
            DBTran = DBConn.BeginTransaction

            If Not DBRecordLock(DBConn, DBTran, Table, Keys, Lock, User, Application, Ditta) Then
                Throw New Exception("er_DBRecordLock_" & Table & "_" & User)
            End If

            DBTran.Commit()
            DBConn.Close()

            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            LogRecord(ex, "PWNET")

            Return False
        Finally
            If DBConn.State <> ConnectionState.Closed Then
                DBConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears the lock fields on matching rows without checking who holds them, so Lock
    ''' True overwrites an existing holder. Lock False clears the user and program fields, and when
    ''' any rows were changed the count of updated rows must equal a prior count of matching rows.
    ''' </summary>
    Public Function DBRecordLock(ByRef DBConn As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Table As String, ByVal Keys As StringCollection, Optional ByVal Lock As Boolean = False, Optional ByVal User As String = "SessionID", Optional ByVal Application As String = "", Optional Ditta As Boolean = True) As Boolean

        Try

            Dim listOfKeys(Keys.Count - 1) As String
            Keys.CopyTo(listOfKeys, 0)

            Dim Q As String
            Dim cmd As OdbcCommand
            Dim Rec As Integer = 0
            Dim Rec2 As Integer = 0

            If Lock Then
                Rec = 1
                ' The default User is the literal text "SessionID", which stands for the current
                ' session here; any other value is written as given.
                If User = "SessionID" Then
                    User = Login.SessionID
                End If
            Else

                Rec = 0
                User = ""
                Application = ""

                ' The rows to be released are counted first, using the same company and key
                ' filters as the UPDATE, so that the number of changed rows can be checked
                ' afterwards.
                Q = "SELECT COUNT(*) FROM " & Table & " "


                If Ditta Then
                    Q &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                    If listOfKeys.Count > 0 Then
                        Q &= " AND " & String.Join(" AND ", listOfKeys)
                    End If
                Else
                    If listOfKeys.Count > 0 Then
                        Q &= " WHERE " & String.Join(" AND ", listOfKeys)
                    End If
                End If
                Q &= " ;"

                cmd = New OdbcCommand(Q, DBConn, DBTran)
                If Ditta Then
                    cmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
                End If
                Rec2 = cmd.ExecuteScalar

            End If

            ' INUSE is written as 1 or 0 from Rec, and USERINUSE and PRGINUSE are bound as
            ' parameters. For an unlock both of these are empty strings.
            Q = "UPDATE " & Table & " SET INUSE=" & Rec & ", USERINUSE=?, PRGINUSE=?"


            If Ditta Then
                Q &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                ' The company clause is placed before the key fragments here, unlike LockDBRecord,
                ' so the order of parameters stays USERINUSE, PRGINUSE, DITTA.
                If listOfKeys.Count > 0 Then
                    Q &= " AND " & String.Join(" AND ", listOfKeys)
                End If
            Else
                If listOfKeys.Count > 0 Then
                    Q &= " WHERE " & String.Join(" AND ", listOfKeys)
                End If
            End If


            cmd = New OdbcCommand(Q, DBConn, DBTran)
            cmd.Parameters.AddWithValue("?", If(User, ""))
            cmd.Parameters.AddWithValue("?", If(Application, ""))
            If Ditta Then
                cmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            End If
            Dim nR As Integer = cmd.ExecuteNonQuery

            ' For an unlock, for example, 3 counted rows and 3 updated rows succeed, while 3
            ' counted and 2 updated throw.
            If nR > 0 Then

                If Not Lock Then
                    If nR <> Rec2 Then
                        'sbLock KO
                        Throw New Exception("I record aggiornati non corrispondono a quelli aggiornati realmente")
                    End If
                End If

                Return True

            Else

                ' An unlock that matches no rows counts 0 and updates 0, so it succeeds. A lock
                ' that matches no rows fails.
                If Not Lock Then
                    If nR <> Rec2 Then
                        'sbLock KO
                        Throw New Exception("I record aggiornati non corrispondono a quelli aggiornati realmente")
                    End If
                    Return True
                Else
                    Throw New Exception("Impossibile bloccare il record")
                End If


            End If

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    '------------------------------------------------
    '           GESTIONE POSTA ELETTRONICA
    '------------------------------------------------
    Public Function SendMail(ByVal Sender As String, ByVal TORecipient As String, ByVal CCRecipient As String, ByVal BCCRecipient As String, ByVal SMTP As String, ByVal SMTPUser As String, ByVal SMTPPassword As String, ByVal SMTPPort As String, ByVal SMTPSSL As Boolean, ByVal Body As String, ByVal IsBodyHtml As Boolean, ByVal Subject As String, ByVal Attachments As ArrayList, Optional ByVal ReadConfirmation As Boolean = False, Optional ByVal DeliveryConfirmation As Boolean = False) As Boolean

        ' Builds one message from semicolon-separated recipient lists and file-path attachments,
        ' sends it through the given SMTP host, and returns False after logging any failure. The
        ' message and client are disposed in every case.
        Dim m As System.Net.Mail.MailMessage = Nothing
        Dim client As SmtpClient = Nothing

        Try

            'Determino protocollo per email
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            m = New System.Net.Mail.MailMessage

            m.From = New MailAddress(Sender)

            'To
            If TORecipient <> "" Then
                ' Empty entries, such as the one left by a trailing semicolon in "a@x;b@x;", are
                ' skipped. Any entry that MailAddress cannot parse aborts the whole send.
                For Each TORec In TORecipient.Split(";")
                    If TORec.Trim <> "" Then
                        m.[To].Add(New MailAddress(TORec))
                    End If
                Next
            End If

            'CC
            If CCRecipient <> "" Then
                For Each TORec In CCRecipient.Split(";")
                    If TORec.Trim <> "" Then
                        m.CC.Add(New MailAddress(TORec))
                    End If
                Next
            End If

            'BCC
            If BCCRecipient <> "" Then
                For Each TORec In BCCRecipient.Split(";")
                    If TORec.Trim <> "" Then
                        m.Bcc.Add(New MailAddress(TORec))
                    End If
                Next
            End If

            m.Priority = MailPriority.Normal

            ' MailMessage rejects a subject that contains line breaks, so the environment newline
            ' and the literal text "/r/n" are stripped first.
            m.Subject = If(Subject, "").Replace("/r/n", "").Replace(Environment.NewLine, "")
            m.IsBodyHtml = IsBodyHtml
            m.Body = Body

            If Attachments IsNot Nothing AndAlso Attachments.Count > 0 Then

                Dim f As String = ""
                ' Each item must be a file path string. Nothing and empty entries are skipped, and
                ' a missing file throws and cancels the send.
                For Each f In Attachments
                    If f Is Nothing Then Continue For
                    If f = "" Then Continue For

                    Dim attachment As New Attachment(f)
                    m.Attachments.Add(attachment)
                Next

            End If

            'Richiesta conferma lettura
            If ReadConfirmation Then
                ' The read receipt is requested from the sender's own address through the
                ' Disposition-Notification-To header.
                m.Headers.Add("Disposition-Notification-To", Sender)
            End If

            'Richiesta conferma consegna (funziona con server MS exchange)
            If DeliveryConfirmation Then
                m.DeliveryNotificationOptions = System.Net.Mail.DeliveryNotificationOptions.OnSuccess
            End If

            client = New SmtpClient(SMTP)

            If SMTPSSL Then
                client.EnableSsl = True
            End If

            ' Port 25 is used unless SMTPPort is given. A value that is not numeric makes CInt
            ' throw, and the send is reported as failed.
            client.Port = 25
            If (SMTPPort IsNot Nothing AndAlso SMTPPort.Trim <> "") Then
                client.Port = CInt(SMTPPort)
            End If

            ' Credentials are set only when both user and password are non-blank; otherwise the
            ' client connects without them.
            If (SMTPUser IsNot Nothing AndAlso SMTPUser.Trim <> "") AndAlso (SMTPPassword IsNot Nothing AndAlso SMTPPassword.Trim <> "") Then
                Dim basicCredential As New System.Net.NetworkCredential(SMTPUser, SMTPPassword)
                client.Credentials = basicCredential
            End If

            client.Send(m)

            Return True

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            LogRecord(ex.InnerException, "PWNET")
            Return False
        Finally
            ' Disposing the message also releases the attachment files it opened.
            If m IsNot Nothing Then m.Dispose()
            If client IsNot Nothing Then client.Dispose()
        End Try

    End Function

    '------------------------------------------------
    '           OBJECT SERIALIZE / DESERIALIZE
    '------------------------------------------------
    Public Function SerializeObject(ByVal ObjectToSave As Object, ByVal PathToSave As String) As Boolean

        ' Writes the object as XML using a serializer built for its runtime type. Success means
        ' the file ends up non-empty.
        Dim Str As StreamWriter = Nothing

        Try

            Dim xs As XmlSerializer = New XmlSerializer(ObjectToSave.GetType)

            Str = New StreamWriter(PathToSave)
            xs.Serialize(Str, ObjectToSave)
            ' The writer is closed before the size check so that the buffered XML has been flushed
            ' to disk when FileInfo reads the length.
            Str.Close()

            Dim FI As New FileInfo(PathToSave)
            Return FI.Length > 0

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            If Str IsNot Nothing Then Str.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads an XML file back into an object of the given type. It returns Nothing when the file is
    ''' missing or does not match the type, so callers must check the result before casting.
    ''' </summary>
    Public Function DeserializeObject(ByVal Type As Type, ByVal PathFromLoad As String) As Object

        Dim fs As FileStream = Nothing

        Try
            Dim xs As XmlSerializer = New XmlSerializer(Type)

            fs = New FileStream(PathFromLoad, FileMode.Open)
            DeserializeObject = xs.Deserialize(fs)
            fs.Close()

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            If fs IsNot Nothing Then fs.Close()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads key/value pairs from every element named Element in the document, such as Element
    ''' key="a" value="1". Any failure, including a missing attribute or a repeated key rejected by
    ''' Hashtable.Add, yields an empty table instead of a partial one.
    ''' </summary>
    Public Function DeserializeHash(ByVal Path As String) As Hashtable

        Try

            Dim Hash As New Hashtable
            Dim XD As New XmlDocument
            XD.Load(Path)

            Dim Els As XmlNodeList = XD.GetElementsByTagName("Element")

            For Each El As XmlNode In Els
                Hash.Add(El.Attributes("key").Value, El.Attributes("value").Value)
            Next

            Return Hash

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return New Hashtable
        End Try

    End Function

    ''' <summary>
    ''' Asks WeekOfYear for the week of 31 December, passed as the year followed by 1231 as one
    ''' integer. When that day is reported as week 1, 52 is returned instead; errors return
    ''' Int32.MinValue.
    ''' </summary>
    Public Function WeekInYear(ByVal Year As Short) As Integer

        Try

            Dim LastWeek As Integer = WeekOfYear(Integer.Parse(CInt(Year) & "1231"))
            If LastWeek = 1 Then LastWeek = 52

            Return LastWeek

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Int32.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Builds a DateTime from the three parts and defers to the DateTime overload. An invalid
    ''' combination such as day 31 in month 2 throws, is logged, and returns Nothing, which as an
    ''' Integer is 0.
    ''' </summary>
    Public Function ISO_Year(ByVal Day As Short, ByVal Month As Short, ByVal Year As Short) As Integer

        Try

            Return ISO_Year(New DateTime(Year, Month, Day))

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try

    End Function

End Class
