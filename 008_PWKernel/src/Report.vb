' Reads and writes report configuration kept in pw_report_xls and its description table
' pw_report_xls_desc over ODBC. It uses the login given to the constructor for the connection
' string, for the company, group and user filters, and for error logging. Most operations come in
' three overloads: one that opens its own connection (and, for writes, its own transaction), one
' that takes an open connection, and one that also takes a transaction. The outer overloads
' delegate inward, so the SQL lives only in the innermost one. One private mapper turns rows into
' confReportXls objects, and every method logs its exceptions and returns Nothing or False instead
' of throwing.
Imports System.Data.Odbc

Partial Public Class Report
    ''' <summary>
    ''' Built in the constructor from the same login; every method sends its strings through
    ''' Utility.ValidateString before concatenating them into SQL, and logs exceptions through
    ''' Utility.LogRecord.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Read by every method: DBString for connections, Azienda, Gruppo and Utente for filtering,
    ''' and Utente for logging and for the USERINUSE column.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Both fields are set only here and every method depends on them, so the instance is unusable
    ''' until this constructor has run with a valid login.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
    ''' <summary>
    ''' Opens a private connection, lists report names and closes it; the Finally block closes it
    ''' again only when an exception left it open.
    ''' </summary>
    Public Function recuperaElencoReport() As ArrayList
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim elenco As ArrayList = recuperaElencoReport(DBsys)
            DBsys.Close()
            Return elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing means an error was logged, while an empty list means the table holds no
            ' reports, so callers must check for both.
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    Public Function recuperaElencoReport(ByRef DBSys As OdbcConnection) As ArrayList
        Try
            ' Passing Nothing as the transaction makes the innermost overload build its command
            ' without one.
            Return recuperaElencoReport(DBSys, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns each distinct NOMEREPORT once, in the order the database sorts them, as raw column
    ''' values.
    ''' </summary>
    Public Function recuperaElencoReport(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction) As ArrayList
        Try
            Dim array As New ArrayList
            Dim Dbcommand As OdbcCommand = Nothing
            Dim SQString As String = "SELECT DISTINCT NOMEREPORT FROM pw_report_xls ORDER BY NOMEREPORT"

            ' A supplied transaction must belong to DBSys; while a connection has a pending local
            ' transaction, commands on it have to be enlisted in that transaction.
            If DBSysTran Is Nothing Then
                Dbcommand = New OdbcCommand(SQString, DBSys)
            Else
                Dbcommand = New OdbcCommand(SQString, DBSys, DBSysTran)
            End If
            Dim dbread As OdbcDataReader = Dbcommand.ExecuteReader
            While dbread.Read
                array.Add(dbread("NOMEREPORT"))
            End While
            dbread.Close()
            Return array
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The reader must already sit on a row and expose every column read below, which a SELECT * on
    ''' pw_report_xls does. A missing column or a number that will not parse is logged, and the row
    ''' maps to Nothing.
    ''' </summary>
    Private Function riempiObjConfReportXls(ByVal dbRead As OdbcDataReader) As confReportXls
        Try
            Dim config As New confReportXls
            config.Filtri = New Specialized.StringCollection
            config.ChiaveLingua = Integer.Parse(dbRead("CHIAVELINGUA"))
            config.Ditta = dbRead("DITTA")
            config.Gruppo = dbRead("GRUPPO")
            config.Utente = dbRead("UTENTE")
            config.NomeReport = dbRead("NOMEREPORT")
            config.Campo = dbRead("CAMPO")
            config.Descrizione = dbRead("DESCRIZIONE")
            config.Lunghezza = Integer.Parse(dbRead("LUNGHEZZA"))
            config.Tipo = dbRead("TIPO")
            config.Ordine = Integer.Parse(dbRead("ORDINE"))
            config.Tabella = dbRead("TABELLA")
            config.CampoCodice = dbRead("CAMPOCODICE")
            config.CampoDescrizione = dbRead("CAMPODESCRIZIONE")
            ' A non-empty FILTRI is added as one item, not split: the value 'A,B' that
            ' aggiungiNuovoCampo writes for items A and B reads back as the single item 'A,B'. An
            ' empty FILTRI leaves Filtri as Nothing, not an empty collection.
            If dbRead("FILTRI") <> "" Then
                config.Filtri.Add(dbRead("FILTRI"))
            Else
                config.Filtri = Nothing
            End If
            config.Autorizzazioni = dbRead("AUTORIZZAZIONI")
            ' A NULL MATCHTYPE becomes 0, and ControllaMatchType below records whether the column
            ' held a value, so a 0 from NULL can be told apart from a stored 0.
            config.MatchType = If(dbRead("MATCHTYPE") IsNot DBNull.Value, dbRead("MATCHTYPE"), 0)
            config.NascondiZeroValore = dbRead("NASCONDIZEROVALORE")
            config.SoloExport = dbRead("SOLOEXPORT")
            config.UsaValoreInLingua = dbRead("USALINGUE")
            config.FiltraDitta = dbRead("FILTRADITTA")
            config.ControllaMatchType = Not (dbRead("MATCHTYPE") Is DBNull.Value)
            Return config
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection handling as recuperaElencoReport, with the query delegated to the overload
    ''' that takes a transaction.
    ''' </summary>
    Public Function recuperaConfReport(ByVal report As String) As Dictionary(Of Integer, confReportXls)
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim elenco As Dictionary(Of Integer, confReportXls) = recuperaConfReport(DBsys, Nothing, report)
            DBsys.Close()
            Return elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    Public Function recuperaConfReport(ByRef DBSys As OdbcConnection, ByVal report As String) As Dictionary(Of Integer, confReportXls)
        Try
            Return recuperaConfReport(DBSys, Nothing, report)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Chooses the single configuration level that best fits the logged-in company, group and user,
    ''' then returns that level's fields.
    ''' </summary>
    Public Function recuperaConfReport(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal report As String) As Dictionary(Of Integer, confReportXls)
        Try
            Dim array As New Dictionary(Of Integer, confReportXls)
            Dim Dbcommand As OdbcCommand = Nothing
            Dim ditta As String = ""
            Dim gruppo As String = ""
            Dim utente As String = ""

            'recupero la corretta configurazione (DITTA, GRUPPO, UTENTE)
            Dim SQString As String = "SELECT DISTINCT DITTA, GRUPPO, UTENTE FROM pw_report_xls WHERE "
            ' A blank DITTA, GRUPPO or UTENTE acts as a wildcard level, so only rows whose values
            ' are blank or equal to the login's values qualify.
            SQString &= "(NOMEREPORT = '" & Utility.ValidateString((report & "").Trim) & "') AND "
            SQString &= "((DITTA = '' OR DITTA = '" & Utility.ValidateString(Login.Azienda) & "') AND "
            SQString &= "(GRUPPO = '' OR GRUPPO = '" & Utility.ValidateString(Login.Gruppo) & "') AND "
            SQString &= "(UTENTE = '' OR UTENTE = '" & Utility.ValidateString(Login.Utente) & "')) "
            ' Descending order puts non-blank values before blanks, by user first, then group,
            ' then company, so the most specific level comes first. For example, for user U1 in
            ' group G1 the level ('', 'G1', 'U1') sorts ahead of ('', '', '').
            SQString &= "ORDER BY UTENTE DESC, GRUPPO DESC,  DITTA DESC "

            If DBSysTran Is Nothing Then
                Dbcommand = New OdbcCommand(SQString, DBSys)
            Else
                Dbcommand = New OdbcCommand(SQString, DBSys, DBSysTran)
            End If
            Dim dbread As OdbcDataReader = Dbcommand.ExecuteReader
            ' Only the first row is read. If no row matches, ditta, gruppo and utente stay blank
            ' and the second query asks for the all-blank level.
            While dbread.Read
                ditta = dbread("DITTA")
                gruppo = dbread("GRUPPO")
                utente = dbread("UTENTE")
                Exit While
            End While
            dbread.Close()

            ' Loads every field of the chosen level. Blank parts are written as '' so they match
            ' only blank columns instead of acting as wildcards, and rows with ORDINE 0 are left
            ' out.
            SQString = "SELECT * FROM pw_report_xls WHERE "
            SQString &= "NOMEREPORT='" & Utility.ValidateString((report & "").Trim) & "'"
            SQString &= "AND DITTA ='"
            If (ditta & "").Trim <> "" Then
                SQString &= Utility.ValidateString((ditta & "").Trim)
            End If
            SQString &= "' AND GRUPPO='"
            If (gruppo & "").Trim <> "" Then
                SQString &= Utility.ValidateString((gruppo & "").Trim)
            End If
            SQString &= "' AND UTENTE='"
            If (utente & "").Trim <> "" Then
                SQString &= Utility.ValidateString((utente & "").Trim)
            End If
            SQString &= "' AND ORDINE <> 0 "
            SQString &= "ORDER BY ORDINE"
            Dbcommand = Nothing

            If DBSysTran Is Nothing Then
                Dbcommand = New OdbcCommand(SQString, DBSys)
            Else
                Dbcommand = New OdbcCommand(SQString, DBSys, DBSysTran)
            End If
            dbread = Dbcommand.ExecuteReader
            ' index grows on every row, so the keys are positions 0, 1, 2 in ORDINE order, not
            ' ORDINE values: rows with ORDINE 5, 10 and 20 get keys 0, 1 and 2.
            Dim index As Integer = 0
            While dbread.Read
                If Not array.ContainsKey(index) Then
                    ' A row the mapper cannot read is stored as Nothing under its key, so callers
                    ' may meet Nothing values in the dictionary.
                    Dim config As confReportXls = riempiObjConfReportXls(dbread)
                    array.Add(index, config)
                End If
                index += 1
            End While
            dbread.Close()
            Return array
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens and closes its own connection around the overload that takes a transaction, passing
    ''' Nothing for it.
    ''' </summary>
    Public Function recuperaConfSpecificaReport(ByVal report As String, ByVal ditta As String, ByVal gruppo As String, ByVal utente As String) As Dictionary(Of Integer, confReportXls)
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim elenco As Dictionary(Of Integer, confReportXls) = recuperaConfSpecificaReport(DBsys, Nothing, report, ditta, gruppo, utente)
            DBsys.Close()
            Return elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    Public Function recuperaConfSpecificaReport(ByRef DBSys As OdbcConnection, ByVal report As String, ByVal ditta As String, ByVal gruppo As String, ByVal utente As String) As Dictionary(Of Integer, confReportXls)
        Try
            Return recuperaConfSpecificaReport(DBSys, Nothing, report, ditta, gruppo, utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The level is given exactly, with no fallback to blank levels, and rows with ORDINE 0 are
    ''' included. Blank or Nothing arguments match only blank columns, because Nothing &amp; ""
    ''' becomes "".
    ''' </summary>
    Public Function recuperaConfSpecificaReport(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal report As String, ByVal ditta As String, ByVal gruppo As String, ByVal utente As String) As Dictionary(Of Integer, confReportXls)
        Try
            Dim array As New Dictionary(Of Integer, confReportXls)

            Dim SQString As String = "SELECT * FROM pw_report_xls "
            SQString &= " WHERE NOMEREPORT='" & Utility.ValidateString((report & "").Trim) & "'"
            SQString &= " AND DITTA ='" & Utility.ValidateString((ditta & "").Trim) & "'"
            SQString &= " AND GRUPPO='" & Utility.ValidateString((gruppo & "").Trim) & "'"
            SQString &= " AND UTENTE='" & Utility.ValidateString((utente & "").Trim) & "'"
            SQString &= " ORDER BY ORDINE"

            Dim Dbcommand As OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                Dbcommand = New OdbcCommand(SQString, DBSys)
            Else
                Dbcommand = New OdbcCommand(SQString, DBSys, DBSysTran)
            End If
            Dim dbread As OdbcDataReader = Dbcommand.ExecuteReader
            ' Keys again run 0, 1, 2 in ORDINE order, one for each row read.
            Dim index As Integer = 0
            While dbread.Read()
                If Not array.ContainsKey(index) Then
                    Dim config As confReportXls = riempiObjConfReportXls(dbread)
                    array.Add(index, config)
                    index += 1
                End If
            End While
            dbread.Close()
            Return array
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "INSERT INTO pw_report_xls"
    ''' <summary>
    ''' Runs the description insert and the field insert inside one Serializable transaction, so
    ''' both rows are committed together or both are rolled back.
    ''' </summary>
    Public Function inserisciConfigurazione(ByRef Config As confReportXls, ByVal descrizioneENG As String) As Boolean
        Dim resp As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBTran = DBsys.BeginTransaction(IsolationLevel.Serializable)

            resp = inserisciConfigurazione(DBsys, DBTran, Config, descrizioneENG)

            ' A False result is turned into an exception so that the Catch block rolls back
            ' whatever was already written.
            If Not resp Then Throw New Exception("er_inserisciConfigurazione_" & Config.Campo)
            DBTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTran is still Nothing only when the failure came before BeginTransaction, for
            ' example in Open.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    ''' <summary>
    ''' Both commands are built with DBSysTran, so this overload needs an open connection and its
    ''' transaction. It inserts the English description, reads back its key, stores the key in
    ''' Config.ChiaveLingua (Config is ByRef, so the caller sees it) and then writes the field row.
    ''' </summary>
    Public Function inserisciConfigurazione(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByRef Config As confReportXls, ByVal descrizioneENG As String) As Boolean
        Try
            Dim CMD As String
            CMD = "INSERT INTO pw_report_xls_desc (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, "
            CMD &= "DITTA, STATO, CODICE, LINGUA, VALORE) VALUES "
            CMD &= "(0, '" & Utility.ValidateString(Login.Utente) & "', '',CURRENT_TIMESTAMP, '', '', '" & Utility.ValidateString((Config.Ditta & "").Trim) & "', '',"
            ' The new CODICE is one above the current maximum, or 1 on an empty table: with a
            ' maximum of 41 the row gets 42.
            CMD &= "(SELECT COALESCE(MAX(CODICE)+1,1) FROM pw_report_xls_desc AS NEWK), "
            'prendo la chiave
            CMD &= "'" & "EN" & "', "
            CMD &= "'" & Utility.ValidateString((descrizioneENG & "").Trim) & "'); "
            Dim dbCommand As New OdbcCommand(CMD, DBSys, DBSysTran)
            If dbCommand.ExecuteNonQuery <> 1 Then Throw New Exception()
            Dim idLingua As Integer = 0
            ' The key is read back as the highest CODICE among rows whose USERINUSE is the current
            ' user, the column the insert above fills with Login.Utente. An empty or NULL result
            ' leaves idLingua at 0, which is treated as a failure.
            CMD = "SELECT MAX(CODICE) FROM pw_report_xls_desc WHERE USERINUSE='" & Utility.ValidateString(Login.Utente) & "';"
            dbCommand = New OdbcCommand(CMD, DBSys, DBSysTran)
            Dim chiave As String
            chiave = dbCommand.ExecuteScalar & ""
            If chiave <> "" Then
                idLingua = Integer.Parse(chiave)
            End If
            If idLingua = 0 Then Throw New Exception("er_ImpossibileRecuperareChiaveDescrizione")
            Config.ChiaveLingua = idLingua
            ' The field row is written in the same transaction, so when the caller rolls back
            ' after a failure here, the description row is removed too.
            If Not inserisciConfigurazioneCampo(DBSys, DBSysTran, Config) Then Throw New Exception("er_inserisciConfigurazioneCampo_" & Config.Campo)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike inserisciConfigurazione, this opens its transaction with the provider's default
    ''' isolation level, then commits only when the inner insert reports success.
    ''' </summary>
    Public Function aggiungiNuovoCampo(ByRef config As confReportXls) As Boolean 'aggiungi nuovo campo nel XLS
        Dim resp As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBTran = DBsys.BeginTransaction

            resp = aggiungiNuovoCampo(DBsys, DBTran, config)

            If Not resp Then Throw New Exception("er_aggiungiNuovoCampo")

            DBTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    ''' <summary>
    ''' The transaction is optional in this overload; with Nothing the insert runs directly on the
    ''' connection.
    ''' </summary>
    Public Function aggiungiNuovoCampo(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByRef config As confReportXls) As Boolean 'aggiungi nuovo campo nel XLS
        Try
            Dim filtri As String = ""
            ' Filtri items are joined with commas and the trailing comma is trimmed, so items A
            ' and B become 'A,B'; a Nothing or empty collection gives ''.
            If config.Filtri IsNot Nothing Then
                Dim enumerator As Specialized.StringEnumerator = config.Filtri.GetEnumerator()
                While enumerator.MoveNext()
                    filtri &= enumerator.Current & ","
                End While
                filtri = filtri.TrimEnd(",")
            End If
            Dim CMD As String = ""
            Dim dbCommand As OdbcCommand = Nothing
            CMD = "INSERT INTO pw_report_xls (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, GRUPPO, "
            CMD &= "UTENTE, NOMEREPORT, CAMPO, DESCRIZIONE, LUNGHEZZA, TIPO, ORDINE, TABELLA, CAMPOCODICE, CAMPODESCRIZIONE, "
            CMD &= "FILTRI, AUTORIZZAZIONI, USALINGUE) VALUES"
            CMD &= "(0,'" & Utility.ValidateString(Login.Utente) & "', '', CURRENT_TIMESTAMP, '', '','"
            CMD &= Utility.ValidateString((config.Ditta & "").Trim) & "','"
            CMD &= Utility.ValidateString((config.Gruppo & "").Trim) & "','"
            CMD &= Utility.ValidateString((config.Utente & "").Trim) & "','"
            CMD &= Utility.ValidateString((config.NomeReport & "").Trim) & "','"
            CMD &= Utility.ValidateString((config.Campo & "").Trim) & "','"
            CMD &= Utility.ValidateString((config.Descrizione & "").Trim) & "','"
            ' Lunghezza and Ordine are concatenated inside quotes, while UsaValoreInLingua at the
            ' end is concatenated without quotes.
            CMD &= config.Lunghezza & "','"
            CMD &= Utility.ValidateString((config.Tipo & "").Trim) & "','"
            CMD &= config.Ordine & "','"
            CMD &= Utility.ValidateString((config.Tabella & "").Trim) & "','"
            CMD &= Utility.ValidateString((config.CampoCodice & "").Trim) & "','"
            CMD &= Utility.ValidateString((config.CampoDescrizione & "").Trim) & "','"
            CMD &= Utility.ValidateString((filtri & "").Trim) & "','"
            CMD &= Utility.ValidateString((config.Autorizzazioni & "").Trim) & "', "
            CMD &= config.UsaValoreInLingua & ")"
            If DBSysTran Is Nothing Then
                dbCommand = New OdbcCommand(CMD, DBSys)
            Else
                dbCommand = New OdbcCommand(CMD, DBSys, DBSysTran)
            End If
            ' Exactly one row must be inserted; any other count is logged as a failure and returns
            ' False.
            If dbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserimentoNuovaConfigurazione")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and transaction and delegates to the overload that takes them.
    ''' </summary>
    Public Function inserisciConfigurazioneCampo(ByRef config As confReportXls) As Boolean
        Dim resp As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBTran = DBsys.BeginTransaction

            resp = inserisciConfigurazioneCampo(DBsys, DBTran, config)

            ' A False result becomes an exception so that the Catch block rolls back and the
            ' method returns False.
            If Not resp Then Throw New Exception("er_inserisciConfigurazioneCampo")

            DBTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

#End Region 'INSERT

End Class
