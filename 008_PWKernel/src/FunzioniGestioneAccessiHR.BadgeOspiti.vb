' Reads, locks and maintains access rules and guest badges in the company database over ODBC. Most
' operations come as overloads that share one pattern: the outer one opens its own connection from
' Login.DBAziendaString (plus a transaction when it writes), the middle one reuses a caller's open
' connection, and the innermost takes a connection and an optional transaction and runs the SQL.
' Every method catches its own errors, logs them with Utility.LogRecord under Login.Utente and
' returns Nothing or False, so callers must check return values rather than expect exceptions.
' Company scope comes from Login.Azienda, and caller-supplied codes are bound as positional ODBC
' parameters or passed through Utility.ValidateString.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports System.Xml.Serialization
Imports System.Web

Partial Public Class FunzioniGestioneAccessiHR

#Region "REGOLE ACCESSI"
    ''' <summary>
    ''' Returns the rules of the current company, or of no company, whose STATO is empty and whose
    ''' CODICEGRUPPO is one of the employee's groups in dt_accessi_dipendentigruppi. An empty list
    ''' means no match, while Nothing means an error was logged. The connection must already be
    ''' open; the transaction may be Nothing.
    ''' </summary>
    Public Function RecuperaListaRegoleAccessoDaDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDipendente As String) As ArrayList
        Try

            Dim Lista As New ArrayList
            Dim Istruzione As String = "SELECT * FROM dt_accessi_regole "
            ' Rules with a NULL or empty DITTA count as shared and are returned for every company.
            Istruzione &= "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            ' ODBC placeholders are positional, so the parameter name given below is ignored and
            ' parameters must be added in the order of the question marks.
            Istruzione &= " AND CODICEGRUPPO in (SELECT CODICEGRUPPO FROM dt_accessi_dipendentigruppi WHERE CODICEDIPENDENTE = ?)"

            Dim cmd As OdbcCommand
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Istruzione, DBdata)
            Else
                cmd = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            End If
            ' A Nothing code is bound as an empty string so the placeholder always has a value; it
            ' then matches only group rows with an empty CODICEDIPENDENTE.
            cmd.Parameters.AddWithValue("@CodiceDipendente", If(CodiceDipendente, ""))
            Dim DbDataAdapter As New OdbcDataAdapter(cmd)
            Dim DbDataTable As New DataTable
            DbDataAdapter.Fill(DbDataTable)
            ' The enumerator itself is handed to the filler, which reads the row it currently
            ' points at, so MoveNext must run before each call.
            Dim RigheDati As IEnumerator = DbDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                Lista.Add(RiempiStrutturaRegoleAccesso(RigheDati))
            End While

            Return Lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and transaction, delegates to the overload below and commits only
    ''' when that returns True; a False result is turned into an exception so the work is rolled
    ''' back.
    ''' </summary>
    Public Function SbloccaRecordRegolaAccesso(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not SbloccaRecordRegolaAccesso(DBData, DBDataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordMagazzino")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds conditions on USERINUSE and PRGINUSE for dt_accessi_regole and passes them to
    ''' Utility.DBRecordLock. Its result decides the return value, and exceptions become False.
    ''' </summary>
    Public Function SbloccaRecordRegolaAccesso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try

            Dim Where As New Collections.Specialized.StringCollection
            If SbloccaInteroLogin = True Then
                ' Matches every USERINUSE that begins with the login id, so records marked by any
                ' session of this login are selected, not only the current one.
                Where.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The default value "SessionID" works as a marker meaning "use the current
                ' Login.SessionID"; any other value is taken as a literal session id.
                If SessionID = "SessionID" Then
                    Where.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Where.Add("USERINUSE='" & Utility.ValidateString(SessionID) & "'")
                End If
            End If
            ' PRGINUSE is the same program name that BloccaRecordRegolaAccesso passes when it
            ' marks a rule, so only records tagged by this module match.
            Where.Add("PRGINUSE='GestioneAccessiHR'")
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_accessi_regole", Where, , , , True) Then Throw New Exception("er_BloccaRecord")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction around the overload below, committing on True and
    ''' rolling back on False or on an error.
    ''' </summary>
    Public Function BloccaRecordRegolaAccesso(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not BloccaRecordRegolaAccesso(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_BloccaRecord")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Selects the rule by CHIAVE, asks Utility.IsDBRecordLock whether it is already marked, and
    ''' calls Utility.DBRecordLock with the program name only when it is not. A True result
    ''' therefore also covers the case where the record was already marked before the call.
    ''' </summary>
    Public Function BloccaRecordRegolaAccesso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try

            Dim Where As New Collections.Specialized.StringCollection
            Where.Add("CHIAVE='" & Utility.ValidateString(Codice) & "'")

            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, Where, "dt_accessi_regole", True).isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_accessi_regole", Where, True, , "GestioneAccessiHR", True) Then Throw New Exception("er_BloccaRecord")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Badge Ospiti"
    ''' <summary>
    ''' Copies the five named columns of the row the enumerator points at into a new
    ''' AnagraficaBadgeOspite. If a column is missing or cannot be converted, the error is logged
    ''' and Nothing is returned, which callers cannot tell apart from "not found".
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaBadgeOspite(ByVal RigheDati As IEnumerator) As AnagraficaBadgeOspite
        Try

            Dim Struttura As New AnagraficaBadgeOspite
            With Struttura
                .Codice = RigheDati.Current("CODICE")
                .CodiceHEX = RigheDati.Current("CODICEHEX")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .DataInserimento = RigheDati.Current("DATAINSERIMENTO")
                .CodiceOspite = RigheDati.Current("CODICEOSPITE")
            End With
            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection of its own and no transaction; Nothing is passed for the transaction so
    ''' the inner overload builds its command without one.
    ''' </summary>
    Public Function PrelevaAnagraficaBadgeOspite(ByVal Codice As String) As AnagraficaBadgeOspite
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As AnagraficaBadgeOspite
            Dim DBDataTran As OdbcTransaction = Nothing
            Risultato = PrelevaAnagraficaBadgeOspite(DBData, DBDataTran, Codice)
            DBData.Close()

            Return Risultato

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
    Public Function PrelevaAnagraficaBadgeOspite(ByRef DBdata As OdbcConnection, ByVal Codice As String) As AnagraficaBadgeOspite
        Try

            Dim DBDataTran As OdbcTransaction = Nothing
            Return PrelevaAnagraficaBadgeOspite(DBdata, DBDataTran, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the badge whose CODICE equals the given code, with no filter on DITTA or STATO. It
    ''' returns Nothing when no row matches or on error.
    ''' </summary>
    Public Function PrelevaAnagraficaBadgeOspite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As AnagraficaBadgeOspite
        Try

            Dim Istruzione As String = "SELECT * FROM an_accessi_osp_badge "
            Istruzione &= "WHERE CODICE = ?"

            Dim cmd As OdbcCommand
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Istruzione, DBdata)
            Else
                cmd = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))
            Dim DbDataAdapter As New OdbcDataAdapter(cmd)
            Dim DbDataTable As New DataTable
            DbDataAdapter.Fill(DbDataTable)

            Dim Risultato As AnagraficaBadgeOspite = Nothing
            Dim RigheDati As IEnumerator = DbDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' Each pass overwrites Risultato, so if several rows share the code, the last row
                ' read is returned.
                Risultato = RiempiStrutturaAnagraficaBadgeOspite(RigheDati)
            End While

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the CODICE lookup, but it searches by the guest the badge is assigned to.
    ''' </summary>
    Public Function RecuperaBadgeOspiteDaCodiceOspite(ByVal CodiceOspite As String) As AnagraficaBadgeOspite
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As AnagraficaBadgeOspite
            Dim DBDataTran As OdbcTransaction = Nothing
            Risultato = RecuperaBadgeOspiteDaCodiceOspite(DBData, DBDataTran, CodiceOspite)
            DBData.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaBadgeOspiteDaCodiceOspite(ByRef DBdata As OdbcConnection, ByVal CodiceOspite As String) As AnagraficaBadgeOspite
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaBadgeOspiteDaCodiceOspite(DBdata, DBDataTran, CodiceOspite)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the badge assigned to a guest. An empty CodiceOspite matches the rows with an empty
    ''' CODICEOSPITE, which the insert below creates, and then returns the last of those rows read.
    ''' </summary>
    Public Function RecuperaBadgeOspiteDaCodiceOspite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceOspite As String) As AnagraficaBadgeOspite
        Try

            Dim Istruzione As String = "SELECT * FROM an_accessi_osp_badge "
            Istruzione &= "WHERE CODICEOSPITE = ?"

            Dim cmd As OdbcCommand
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Istruzione, DBdata)
            Else
                cmd = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@CodiceOspite", If(CodiceOspite, ""))
            Dim DbDataAdapter As New OdbcDataAdapter(cmd)
            Dim DbDataTable As New DataTable
            DbDataAdapter.Fill(DbDataTable)

            Dim Risultato As AnagraficaBadgeOspite = Nothing
            Dim RigheDati As IEnumerator = DbDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                Risultato = RiempiStrutturaAnagraficaBadgeOspite(RigheDati)
            End While

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when no badge row has this CODICE. False means either that the code is
    ''' taken or that the check failed and was logged.
    ''' </summary>
    Public Function ControllaCodiceBadgeOspiteUnivoco(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Boolean
            Risultato = ControllaCodiceBadgeOspiteUnivoco(DBData, Codice)
            DBData.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ControllaCodiceBadgeOspiteUnivoco(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Boolean
        Try

            Dim DBDataTran As OdbcTransaction = Nothing
            Return ControllaCodiceBadgeOspiteUnivoco(DBdata, DBDataTran, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function ControllaCodiceBadgeOspiteUnivoco(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try

            ' The count covers the whole table, so a code is treated as taken even when it belongs
            ' to another company.
            Dim Istruzione As String = "SELECT count(*) FROM an_accessi_osp_badge WHERE CODICE = ?"
            Dim cmd As OdbcCommand
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Istruzione, DBdata)
            Else
                cmd = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))

            Dim numero As Integer

            ' ExecuteScalar returns an Object that is converted implicitly to Integer; a
            ' conversion failure lands in the Catch and yields False.
            numero = cmd.ExecuteScalar
            If numero = 0 Then Return True

            Return False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reports whether at least one badge is still unassigned,
    ''' returning False on any error.
    ''' </summary>
    Public Function ControllaPresenzaBadgeOspitiLiberi() As Boolean
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Boolean
            Dim DBDataTran As OdbcTransaction = Nothing
            Risultato = ControllaPresenzaBadgeOspitiLiberi(DBData, DBDataTran)
            DBData.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ControllaPresenzaBadgeOspitiLiberi(ByRef DBdata As OdbcConnection) As Boolean
        Try

            Dim DBDataTran As OdbcTransaction = Nothing
            Return ControllaPresenzaBadgeOspitiLiberi(DBdata, DBDataTran)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts badges with an empty STATO and CODICEOSPITE equal to '' across all companies. A NULL
    ''' CODICEOSPITE does not satisfy = '', so such rows are not counted.
    ''' </summary>
    Public Function ControllaPresenzaBadgeOspitiLiberi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As Boolean
        Try

            Dim Istruzione As String = "SELECT COUNT(*) FROM an_accessi_osp_badge "
            ' These are the same conditions RecuperaBadgeOspiteLibero uses, except that this query
            ' has no DITTA filter.
            Istruzione &= "WHERE (STATO IS NULL OR STATO = '') AND CODICEOSPITE = ''"
            Dim cmd As OdbcCommand
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Istruzione, DBdata)
            Else
                cmd = New OdbcCommand(Istruzione, DBdata, DBdataTran)
            End If

            Dim numero As Integer

            numero = cmd.ExecuteScalar
            If numero > 0 Then Return True

            Return False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function RecuperaBadgeOspiteLibero() As AnagraficaBadgeOspite
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As AnagraficaBadgeOspite
            Dim DBDataTran As OdbcTransaction = Nothing
            Risultato = RecuperaBadgeOspiteLibero(DBData, DBDataTran)
            DBData.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaBadgeOspiteLibero(ByRef DBData As OdbcConnection) As AnagraficaBadgeOspite
        Try

            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaBadgeOspiteLibero(DBData, DBDataTran)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Picks the first unassigned badge of the current or a shared company in CODICE order, then
    ''' reloads the full row through PrelevaAnagraficaBadgeOspite in the same transaction. When no
    ''' badge is free, ExecuteScalar returns Nothing, the code becomes "", and the result is
    ''' whatever row has an empty CODICE, normally Nothing.
    ''' </summary>
    Public Function RecuperaBadgeOspiteLibero(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As AnagraficaBadgeOspite
        Try

            Dim Istruzione As String = "SELECT COALESCE(CODICE, '') FROM an_accessi_osp_badge "
            Istruzione &= "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            Istruzione &= " AND CODICEOSPITE = '' "
            Istruzione &= "ORDER BY CODICE"
            ' A Nothing transaction is accepted by this constructor, so this overload does not
            ' need the branch the other queries use.
            Dim cmd As New OdbcCommand(Istruzione, DBData, DBDataTran)

            'Recupera il primo disponibile
            Dim CodiceBadge As String = (cmd.ExecuteScalar & "").Trim
            Return PrelevaAnagraficaBadgeOspite(DBData, DBDataTran, CodiceBadge)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction. Commit runs whatever Risultato is, and Risultato is
    ''' returned unchanged, because the inner overload reports failure by returning False rather
    ''' than by throwing.
    ''' </summary>
    Public Function InserisciAnagraficaBadgeOspite(ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBdataTran = DBData.BeginTransaction
            Dim Risultato As Boolean
            Risultato = InserisciAnagraficaBadgeOspite(DBData, DBdataTran, Codice, Descrizione)
            DBdataTran.Commit()
            DBData.Close()

            Return Risultato

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Starts a transaction on the caller's connection, so the connection must not already have an
    ''' active transaction; if it does, BeginTransaction fails and False is returned.
    ''' </summary>
    Public Function InserisciAnagraficaBadgeOspite(ByRef DBdata As OdbcConnection, ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdataTran = DBdata.BeginTransaction
            Dim Risultato As Boolean
            Risultato = InserisciAnagraficaBadgeOspite(DBdata, DBdataTran, Codice, Descrizione)
            DBdataTran.Commit()

            Return Risultato

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new badge after checking Login.validLicense. The hex code is the decimal Codice
    ''' written in hexadecimal, for example "255" gives "FF" and "4096" gives "1000". A non-numeric
    ''' code makes Long.Parse throw, so nothing is inserted and False is returned.
    ''' </summary>
    Public Function InserisciAnagraficaBadgeOspite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Try

            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            ' Only the emptiness test trims the code; Long.Parse accepts surrounding spaces on its
            ' own, so " 255 " still gives "FF".
            Dim CodiceHEX As String = If(If(Codice, "").Trim <> "", Long.Parse(Codice).ToString("X"), "")

            Dim Istruzione As String = "INSERT INTO an_accessi_osp_badge (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE,DESCRIZIONE,DATAINSERIMENTO,CODICEOSPITE,CODICEHEX) VALUES"
            ' The row starts with INUSE 0, empty lock fields, DITTA set to the current company,
            ' and an empty STATO and CODICEOSPITE. A new badge therefore immediately meets the
            ' conditions used by the free-badge queries above.
            Istruzione &= "(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Utility.ValidateString(Login.Azienda) & "','',"
            Istruzione &= "'" & Utility.ValidateString(Codice) & "',"
            Istruzione &= "'" & Utility.ValidateString(Descrizione) & "',"
            ' DATAINSERIMENTO is written as an unquoted eight-digit year-month-day number taken
            ' from the local clock, not as a database date literal.
            Istruzione &= DateTime.Now.ToString("yyyyMMdd") & ","
            Istruzione &= "'',"
            Istruzione &= "'" & Utility.ValidateString(CodiceHEX) & "'"
            Istruzione &= ")"

            Dim cmd As New OdbcCommand(Istruzione, DBdata, DBdataTran)

            ' Any row count other than one is treated as a failure and ends up as a False return.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAnagraficaBadgeOspite")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the transactional modify overload inside its own transaction; a False result is turned
    ''' into an exception so the change is rolled back instead of committed.
    ''' </summary>
    Public Function ModificaAnagraficaBadgeOspite(ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBdataTran = DBData.BeginTransaction
            Dim Risultato As Boolean
            Risultato = ModificaAnagraficaBadgeOspite(DBData, DBdataTran, Codice, Descrizione)
            If Not Risultato Then Throw New Exception("er_ModificaAnagraficaBadgeOspite")
            DBdataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same rule as the overload above, but it uses the caller's open connection and leaves it
    ''' open. The connection must not already have an active transaction.
    ''' </summary>
    Public Function ModificaAnagraficaBadgeOspite(ByRef DBdata As OdbcConnection, ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdataTran = DBdata.BeginTransaction
            Dim Risultato As Boolean
            Risultato = ModificaAnagraficaBadgeOspite(DBdata, DBdataTran, Codice, Descrizione)
            If Not Risultato Then Throw New Exception("er_ModificaAnagraficaBadgeOspite")
            DBdataTran.Commit()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


End Class
