' Builds database-specific SQL for MySQL, SQL Server and Oracle, copies a table's structure over
' ODBC, looks up column data types, checks attachment file names and assembles a login structure
' from web application settings. Nearly every SQL helper picks its syntax from Login.DBType, so
' that value must be set before they are called. CaricaLoginWebConfig builds its result in a local
' variable also named Login, which shadows the one the other methods read; a caller has to store
' the returned structure where those methods look. Errors are logged through LogRecord and
' returned as an empty string, False or Nothing rather than rethrown, so callers must test for
' those values.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Web
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.VisualBasic.FileIO
Imports System.Media
Imports System.Windows.Forms
Partial Public Class TelnoVan

#Region "Database, paginazione, varie"
    ''' <summary>
    ''' Returns only a clause to append to an existing query. Pages are 1-based, and page N skips
    ''' (N-1) times the page size. For example, ActualPage 3 with 20 rows gives " LIMIT 40, 20" on
    ''' MySQL and " OFFSET 40 ROWS FETCH NEXT 20 ROWS ONLY" on SQL Server and Oracle. A page of zero
    ''' or less yields the first page, and any other DBType yields an empty string. On SQL Server,
    ''' OFFSET is only accepted after an ORDER BY, so the query must supply one.
    ''' </summary>
    Public Function SQL_Paginate(ByVal ActualPage As Integer, ByVal NumeroRighePerPagina As Integer) As String
        Try
            Dim StrSQLPaginate As String = ""
            Select Case Login.DBType
                Case DBType.MySQL
                    If ActualPage > 0 Then
                        ' ActualPage * N - N is the same as (ActualPage - 1) * N, the number of
                        ' rows already shown on earlier pages.
                        StrSQLPaginate &= " LIMIT " & CStr(ActualPage * NumeroRighePerPagina - NumeroRighePerPagina) & ", " & NumeroRighePerPagina
                    Else
                        StrSQLPaginate &= " LIMIT 0, " & NumeroRighePerPagina
                    End If
                ' Oracle shares the OFFSET/FETCH form with SQL Server, so both take this branch.
                Case DBType.SQLServer, DBType.Oracle
                    If ActualPage > 0 Then
                        StrSQLPaginate &= " OFFSET " & CStr(ActualPage * NumeroRighePerPagina - NumeroRighePerPagina) & " ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    Else
                        StrSQLPaginate &= " OFFSET 0 ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    End If
            End Select
            Return StrSQLPaginate
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Builds the statement text but does not run it. Each WhereConditions entry is raw SQL
    ''' inserted as written, and the entries are joined with AND in collection order. For example,
    ''' {"A=1", "B='x'"} appends " WHERE A=1 AND B='x'". A null or empty collection copies every
    ''' row.
    ''' </summary>
    Public Function SQL_CopyTableWithData(ByVal OldTable As String, ByVal NewTable As String, Optional ByVal WhereConditions As Specialized.StringCollection = Nothing) As String
        Try
            Dim StrSql As String = ""
            Select Case Login.DBType
                Case DBType.MySQL
                    ' Both forms create the new table and fill it with the source rows. Indexes
                    ' and keys are not carried over; SQL_CopyTableStructure rebuilds those for SQL
                    ' Server.
                    StrSql = "CREATE TABLE " & NewTable & " SELECT * FROM " & OldTable
                Case DBType.SQLServer
                    StrSql = "SELECT * INTO " & NewTable & " FROM " & OldTable
            End Select
            If Not WhereConditions Is Nothing AndAlso WhereConditions.Count > 0 Then
                StrSql &= " WHERE "
                Dim clausola As String
                ' The flag keeps the first clause from getting an AND prefix, so the text after
                ' WHERE never starts with AND.
                Dim primaClausola As Boolean = True
                For Each clausola In WhereConditions
                    If primaClausola Then
                        StrSql = StrSql & clausola
                        primaClausola = False
                    Else
                        StrSql = StrSql & " AND " & clausola
                    End If
                Next clausola
            End If
            Return StrSql
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Creates NewTable empty with the same shape as OldTable. It returns True on success, and also
    ''' returns True at once when NewTable already exists and RicreaEsistente is False. It returns
    ''' False after logging any failure; statements that ran before the failure are only undone if
    ''' the caller rolls back its transaction. A QTimeout of 0 keeps the driver's default command
    ''' timeout.
    ''' </summary>
    Public Function SQL_CopyTableStructure(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal OldTable As String, ByVal NewTable As String, Optional ByVal RicreaEsistente As Boolean = False, Optional ByVal QTimeout As Integer = 0) As Boolean
        Try
            Dim QTabellaNuovaEsiste As Boolean = False
            QTabellaNuovaEsiste = DoesTableExists(DB, DBTran, NewTable, False)
            If QTabellaNuovaEsiste AndAlso Not RicreaEsistente Then
                Return True
            End If

            ' A missing source table raises an exception whose message carries a key plus the
            ' table name; the Catch below turns it into False.
            If Not DoesTableExists(DB, DBTran, OldTable, False) Then Throw New Exception("er_TabellaOrigineNonEsiste_" & OldTable)

            Dim Sql As String = ""
            Dim Sql2 As String = ""
            Dim Dbc As OdbcCommand = Nothing
            Dim dbcmd As OdbcDataAdapter = Nothing
            Dim dbDT As DataTable = Nothing
            Dim dbDT2 As DataTable = Nothing
            Dim dbEnum As IEnumerator = Nothing
            Dim dbEnum2 As IEnumerator = Nothing
            ' The drop happens only in the exists-and-recreate case, because the exists-and-keep
            ' case has already returned True.
            If QTabellaNuovaEsiste AndAlso RicreaEsistente Then
                Sql = "DROP TABLE " & NewTable
                ' Each command here is bound to DBTran when one is passed, because an ADO.NET
                ' command on a connection with an open local transaction must carry that
                ' transaction or it fails.
                If DBTran Is Nothing Then
                    Dbc = New OdbcCommand(Sql, DB)
                Else
                    Dbc = New OdbcCommand(Sql, DB, DBTran)
                End If
                If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                Dbc.ExecuteNonQuery()
            End If
            'creiamo la tabella nuova senza dati NewTable
            Select Case Login.DBType
                Case DBType.MySQL
                    ' MySQL's CREATE TABLE ... LIKE copies the column definitions and the indexes,
                    ' so the MySQL branch needs no separate index step.
                    Sql = "CREATE TABLE " & NewTable & " LIKE " & OldTable
                    If DBTran Is Nothing Then
                        Dbc = New OdbcCommand(Sql, DB)
                    Else
                        Dbc = New OdbcCommand(Sql, DB, DBTran)
                    End If
                    If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                    If Dbc.ExecuteNonQuery() < 0 Then Throw New Exception("er_CreateTable MYSQL " & NewTable & " LIKE " & OldTable)
                Case DBType.SQLServer
                    ' SELECT TOP 0 ... INTO creates the columns with no rows but copies no keys or
                    ' indexes, so the rest of this branch rebuilds them from the catalog views.
                    Sql = "SELECT TOP 0 * INTO " & NewTable & " FROM " & OldTable
                    If DBTran Is Nothing Then
                        Dbc = New OdbcCommand(Sql, DB)
                    Else
                        Dbc = New OdbcCommand(Sql, DB, DBTran)
                    End If
                    If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                    If Dbc.ExecuteNonQuery() < 0 Then Throw New Exception("er_CreateTable SQLSERVER " & NewTable & " LIKE " & OldTable)
                    'prima recuperiamo e costruiamo le primary keys
                    Sql = "SELECT TOP 1 CONSTRAINT_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS WHERE TABLE_CATALOG = '" & DB.Database & "' AND TABLE_NAME = '" & OldTable & "' AND CONSTRAINT_TYPE = 'PRIMARY KEY'"
                    If DBTran Is Nothing Then
                        Dbc = New OdbcCommand(Sql, DB)
                    Else
                        Dbc = New OdbcCommand(Sql, DB, DBTran)
                    End If
                    If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                    ' Appending "" turns a Nothing or DBNull scalar into an empty string, so a
                    ' table without a primary key skips the whole key block.
                    Dim PKName As String = (Dbc.ExecuteScalar & "").Trim
                    If If(PKName, "").Trim <> "" Then
                        'prendiamo i campi della chiave
                        Sql = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE"
                        Sql &= " WHERE TABLE_NAME = '" & OldTable & "' AND TABLE_CATALOG = '" & DB.Database & "' AND CONSTRAINT_NAME= '" & If(PKName, "").Trim & "'"
                        ' Sorting by ORDINAL_POSITION keeps a composite key's column order. For
                        ' example, a key on DITTA then CODICE is rebuilt as "DITTA,CODICE".
                        Sql &= " ORDER BY ORDINAL_POSITION"
                        If DBTran Is Nothing Then
                            Dbc = New OdbcCommand(Sql, DB)
                        Else
                            Dbc = New OdbcCommand(Sql, DB, DBTran)
                        End If
                        If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                        dbcmd = New OdbcDataAdapter(Dbc)
                        dbDT = New DataTable()
                        dbcmd.Fill(dbDT)
                        dbEnum = dbDT.Rows.GetEnumerator()
                        Dim StrPK As String = ""
                        While dbEnum.MoveNext
                            StrPK &= dbEnum.Current("COLUMN_NAME") & ","
                        End While
                        ' Each column was added with a trailing comma, so the final one is removed
                        ' before the list goes inside the parentheses.
                        If StrPK.EndsWith(",") Then StrPK = StrPK.TrimEnd(","c)
                        If If(StrPK, "").Trim = "" Then Throw New Exception("er_CampiPerPK " & OldTable)
                        Sql = "ALTER TABLE " & NewTable & " ADD PRIMARY KEY(" & StrPK & ")"
                        If DBTran Is Nothing Then
                            Dbc = New OdbcCommand(Sql, DB)
                        Else
                            Dbc = New OdbcCommand(Sql, DB, DBTran)
                        End If
                        If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                        ' ExecuteScalar is used here only to run the DDL, and its result is
                        ' ignored.
                        Dbc.ExecuteScalar()
                    End If
                    'poi costruiamo i restanti indici NON Cluster
                    Sql = "SELECT index_id, name, is_unique, is_unique_constraint, filter_definition FROM sys.indexes WHERE type = 2 AND object_id = object_id('" & OldTable & "')"
                    If DBTran Is Nothing Then
                        Dbc = New OdbcCommand(Sql, DB)
                    Else
                        Dbc = New OdbcCommand(Sql, DB, DBTran)
                    End If
                    If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                    dbcmd = New OdbcDataAdapter(Dbc)
                    dbDT = New DataTable()
                    dbcmd.Fill(dbDT)
                    dbEnum = dbDT.Rows.GetEnumerator()
                    Dim StrKey As String = ""
                    Dim StrInclude As String = ""
                    Dim StrIndexName As String = ""
                    While dbEnum.MoveNext
                        StrKey = ""
                        StrInclude = ""
                        ' Each occurrence of the old table name inside the index name is replaced
                        ' with the new one. For example, IX_ORDINI_DATA copied to ORDINI_BK
                        ' becomes IX_ORDINI_BK_DATA. This keeps constraint names, which must be
                        ' unique within a schema, from colliding with the source's names.
                        StrIndexName = (dbEnum.Current("name") & "").Replace(OldTable, NewTable)
                        'recuperiamo le key
                        Sql = "SELECT CONCAT(c.name, ' ', CASE WHEN is_descending_key = 1 THEN 'DESC' ELSE '' END) AS COLONNA FROM sys.index_columns ic"
                        Sql &= " INNER JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id"
                        Sql &= " WHERE index_id = " & dbEnum.Current("index_id") & " AND ic.object_id = object_id('" & OldTable & "') AND key_ordinal > 0"
                        ' Ordering by index_column_id keeps the columns in the order the index
                        ' defines them.
                        Sql &= " ORDER BY index_column_id"
                        If DBTran Is Nothing Then
                            Dbc = New OdbcCommand(Sql, DB)
                        Else
                            Dbc = New OdbcCommand(Sql, DB, DBTran)
                        End If
                        If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                        dbcmd = New OdbcDataAdapter(Dbc)
                        dbDT2 = New DataTable()
                        dbcmd.Fill(dbDT2)
                        dbEnum2 = dbDT2.Rows.GetEnumerator()
                        While dbEnum2.MoveNext
                            StrKey &= dbEnum2.Current("COLONNA") & ","
                        End While
                        If StrKey.EndsWith(",") Then StrKey = StrKey.TrimEnd(","c)
                        'recuperiamo gli include
                        Sql = "SELECT c.name AS COLONNA FROM sys.index_columns ic"
                        Sql &= " INNER JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id"
                        Sql &= " WHERE index_id = " & dbEnum.Current("index_id") & " AND ic.object_id = object_id('" & OldTable & "') AND key_ordinal = 0"
                        Sql &= " ORDER BY index_column_id"
                        If DBTran Is Nothing Then
                            Dbc = New OdbcCommand(Sql, DB)
                        Else
                            Dbc = New OdbcCommand(Sql, DB, DBTran)
                        End If
                        If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                        dbcmd = New OdbcDataAdapter(Dbc)
                        dbDT2 = New DataTable()
                        dbcmd.Fill(dbDT2)
                        dbEnum2 = dbDT2.Rows.GetEnumerator()
                        While dbEnum2.MoveNext
                            StrInclude &= dbEnum2.Current("COLONNA") & ","
                        End While
                        If StrInclude.EndsWith(",") Then StrInclude = StrInclude.TrimEnd(","c)
                        Sql2 = ""
                        ' Unique constraints are rebuilt with ALTER TABLE ... ADD CONSTRAINT, and
                        ' all other indexes with CREATE INDEX. For example, is_unique 1, key "DATA
                        ' DESC" and include "IMPORTO" give "CREATE UNIQUE  NONCLUSTERED INDEX ...
                        ' ON NewTable(DATA DESC ) INCLUDE (IMPORTO)".
                        If Not dbEnum.Current("is_unique_constraint") Then
                            Sql2 = "CREATE " & If(CBool(dbEnum.Current("is_unique")), "UNIQUE ", "") & " NONCLUSTERED INDEX " & StrIndexName & " ON " & NewTable & "(" & StrKey & ")"
                            If If(StrInclude, "").Trim <> "" Then
                                Sql2 &= " INCLUDE (" & StrInclude & ")"
                            End If
                            ' filter_definition is DBNull for unfiltered indexes; appending ""
                            ' makes it empty, so no WHERE is added.
                            If (dbEnum.Current("filter_definition") & "").Trim <> "" Then
                                Sql2 &= " WHERE " & (dbEnum.Current("filter_definition") & "").Trim
                            End If
                        Else
                            ' In this constraint form, INCLUDE columns and filters are not
                            ' reproduced; only the key columns are.
                            Sql2 = "ALTER TABLE " & NewTable & " ADD CONSTRAINT " & StrIndexName & " UNIQUE NONCLUSTERED " & "(" & StrKey & ")"
                        End If
                        If DBTran Is Nothing Then
                            Dbc = New OdbcCommand(Sql2, DB)
                        Else
                            Dbc = New OdbcCommand(Sql2, DB, DBTran)
                        End If
                        If QTimeout <> 0 Then Dbc.CommandTimeout = QTimeout
                        Dbc.ExecuteScalar()
                    End While
            End Select
            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection of its own from ConnString and delegates to the five-argument overload
    ''' with no transaction. It returns an empty string on any failure.
    ''' </summary>
    Public Function SQL_getColumnDataType(ByVal ConnString As String, ByVal dbName As String, ByVal table As String, ByVal column As String) As String
        Dim DB As OdbcConnection = New OdbcConnection()
        Try
            DB.ConnectionString = ConnString
            DB.Open()
            Dim TipodiDato As String = SQL_getColumnDataType(DB, Nothing, dbName, table, column)
            DB.Close()
            Return If(TipodiDato, "").Trim
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Uses a connection the caller has already opened, with no transaction.
    ''' </summary>
    Public Function SQL_getColumnDataType(ByRef DB As OdbcConnection, ByVal dbName As String, ByVal table As String, ByVal column As String) As String
        Try
            Return SQL_getColumnDataType(DB, Nothing, dbName, table, column)
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' OdbcCommand binds the "?" markers by position and ignores parameter names, so the three
    ''' AddWithValue calls must stay in the same order as the markers. A column that is not found
    ''' makes ExecuteScalar return Nothing, which comes back as an empty string.
    ''' </summary>
    Public Function SQL_getColumnDataType(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal dbName As String, ByVal table As String, ByVal column As String) As String
        Try
            Dim StrSql As String = "SELECT DATA_TYPE FROM information_schema.columns "
            Select Case Login.DBType
                Case DBType.MySQL
                    ' On MySQL a database is a schema, so dbName is matched against TABLE_SCHEMA;
                    ' SQL Server keeps the database name in TABLE_CATALOG.
                    StrSql &= " WHERE TABLE_SCHEMA = ?"
                Case DBType.SQLServer
                    StrSql &= " WHERE TABLE_CATALOG = ?"
                Case Else
                    StrSql &= " WHERE TABLE_SCHEMA = ?"
            End Select
            StrSql &= " AND TABLE_NAME = ?"
            StrSql &= " AND COLUMN_NAME = ?"
            Dim Dbc As OdbcCommand = Nothing
            If DBTran Is Nothing Then
                Dbc = New OdbcCommand(StrSql, DB)
            Else
                Dbc = New OdbcCommand(StrSql, DB, DBTran)
            End If
            ' Null inputs are sent as empty strings, which match no row, so the method returns an
            ' empty string.
            Dbc.Parameters.AddWithValue("@dbName", If(dbName, ""))
            Dbc.Parameters.AddWithValue("@table", If(table, ""))
            Dbc.Parameters.AddWithValue("@column", If(column, ""))
            Dim RitornoDaOdbc As String = (Dbc.ExecuteScalar & "").trim
            Return RitornoDaOdbc
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Wraps a column name in the quoting used by the current database, so reserved words work as
    ''' identifiers. For example, ORDER becomes `ORDER` on MySQL and [ORDER] on SQL Server; other
    ''' database types get the name unchanged.
    ''' </summary>
    Public Function SQL_ValidateColName(ByVal column As String) As String
        Try
            Select Case Login.DBType
                Case DBType.MySQL
                    Return "`" & column & "`"
                Case DBType.SQLServer
                    Return "[" & column & "]"
                Case Else
                    Return column
            End Select
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Builds a filter with no leading AND that keeps rows whose company field is empty, null or
    ''' equal to Login.Azienda, and rows whose STATO is empty or null. For example, with the
    ''' defaults, Tabella "A" and company X, it yields " (A.DITTA IS NULL OR A.DITTA = '' OR A.DITTA
    ''' = 'X') AND (A.STATO IS NULL OR A.STATO = '')".
    ''' </summary>
    Public Function SQL_DittaStato(Optional ByVal Ditta As Boolean = True, Optional ByVal Stato As Boolean = True, Optional ByVal CampoDitta As String = "DITTA", Optional ByVal Tabella As String = "") As String
        ' This early return is needed because Substring(4) below would throw on an empty string.
        If Not Ditta AndAlso Not Stato Then Return ""
        Dim TableStr As String = ""
        If Tabella <> "" Then TableStr = Tabella & "."

        Dim StrSql As String = ""
        ' Single quotes in the company code are doubled so the code stays inside its SQL literal.
        If Ditta Then StrSql &= " AND (" & TableStr & CampoDitta & " IS NULL OR " & TableStr & CampoDitta & " = '' OR " & TableStr & CampoDitta & " = '" & If(Login.Azienda, "").Replace("'", "''") & "')"
        If Stato Then StrSql &= " AND (" & TableStr & "STATO IS NULL OR " & TableStr & "STATO = '')"
        ' Removes the first four characters, " AND", and leaves a leading space.
        StrSql = StrSql.Substring(4)
        Return StrSql
    End Function

#End Region

    ''' <summary>
    ''' Returns False when the name contains any of the listed accented vowels or an ampersand, and
    ''' True otherwise. A Nothing name throws in IndexOf, which is logged and also gives False.
    ''' </summary>
    Public Function ControlloCaratteriAllegati(ByVal NomeFileAllegato As String) As Boolean
        'Esegue un controllo sui caraterri non ammessi nei nomi allegati.
        'Dato che vengono creati automaticamente utilizzando combo di GUID è sufficiente controllare la presenza di caraterri accentati
        Try
            'Controlla la presenza di caraterri non accettabili
            If (NomeFileAllegato.IndexOf("ì") <> -1 OrElse NomeFileAllegato.IndexOf("è") <> -1 OrElse NomeFileAllegato.IndexOf("é") <> -1 OrElse _
                NomeFileAllegato.IndexOf("ò") <> -1 OrElse NomeFileAllegato.IndexOf("à") <> -1 OrElse NomeFileAllegato.IndexOf("ù") <> -1) OrElse _
                NomeFileAllegato.IndexOf("&") <> -1 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            LogRecord(ex, "TelnoVan.ControlloCaratteriAllegati_" & NomeFileAllegato)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Carica in automatico la struttura di login all'interno dell'API WCF
    ''' </summary>
    ''' <param name="AppSettings">
    ''' Necessario passare a questa funzione l'AppSetting presente nel Web.config,
    ''' dato che TelnoVan è un progetto separato, e quindi non è possibile
    ''' accede direttamente all'AppSetting della web application
    ''' </param>
    ''' <returns>
    ''' Struttura di login caricata in automatico dai dati presente nel <see cref="AppSettings"/>
    ''' </returns>
    Public Function CaricaLoginWebConfig(ByVal AppSettings As Specialized.NameValueCollection) As StrutturaLogin
        ' Both connections are created before the Try so the Finally block can check their state
        ' on every path.
        Dim CnnAD As New OdbcConnection
        Dim CnnAzienda As New OdbcConnection
        Try
            ' This local Login is a new structure that shadows the Login read by the other methods
            ' of the class.
            Dim Login As New StrutturaLogin
            Login.Utente = "WCFUser"
            Login.ApplicazioneDelTab = "WCFService"
            ' The comparison is case-sensitive. A missing DBTYPE, or any other text such as
            ' "sqlserver" in lower case, falls back to MySQL.
            If Not AppSettings("DBTYPE") Is Nothing AndAlso Not AppSettings("DBTYPE") Is System.DBNull.Value Then
                'se AppSettings è definito pe il tipo di database
                Select Case (AppSettings("DBTYPE") & "").Trim
                    Case "MYSQL" : Login.DBType = DBType.MySQL
                    Case "ORACLE" : Login.DBType = DBType.Oracle
                    Case "SQLSERVER" : Login.DBType = DBType.SQLServer
                    Case Else : Login.DBType = DBType.MySQL
                End Select
            Else
                Login.DBType = DBType.MySQL
            End If
            Login.DBString = DecryptData(AppSettings("PWDB"))
            Login.RootPath = AppSettings("ROOTPATH")
            Login.Image = AppSettings("IMAGES")
            Login.Storage = AppSettings("STORAGE")
            Login.SMTP = AppSettings("SMTP")
            Login.SMTPUser = AppSettings("SMTPUSER")
            Login.SMTPPassword = AppSettings("SMTPPASSWORD")
            Login.SMTPSSL = AppSettings("SMTPSSL")
            Login.SMTPPort = AppSettings("SMTPPORT")
            ' MAILSENDER is optional and defaults to empty. The other keys become Nothing when
            ' absent, because the NameValueCollection indexer returns null for a missing key.
            Login.MAILSender = If(AppSettings.AllKeys.Contains("MAILSENDER"), AppSettings("MAILSENDER"), "")
            Login.TempPath = AppSettings("TEMP")
            Login.Azienda = AppSettings("AZIENDA")
            Login.Lingua = "IT"
            Login.validLicense = True

            'Mi connetto e carico le info sulla connessione
            CnnAD.ConnectionString = Login.DBString
            CnnAD.Open()

            ' The company code is passed as a positional ODBC parameter rather than concatenated
            ' into the SQL text.
            Dim Stringa As String = "SELECT * FROM an_aziende WHERE CODICE=?"
            Dim Comando As New OdbcCommand(Stringa, CnnAD)
            Comando.Parameters.AddWithValue("@codice", If(Login.Azienda, ""))
            Dim Lettore As OdbcDataReader = Comando.ExecuteReader()
            ' If several rows match CODICE, the last one read wins. If none matches, the company
            ' fields stay unset and DBAziendaString stays empty, so the warehouse step below is
            ' skipped.
            While Lettore.Read
                ' Appending "" turns DBNull into an empty string before DecryptData. The CType
                ' casts below have no such guard, so a DBNull in those columns throws and the
                ' method returns Nothing.
                Login.DBAziendaString = DecryptData(Lettore("DB") & "")
                Login.DBAzienda2String = DecryptData(Lettore("DB2") & "")
                Login.DBGlobalString = DecryptData(Lettore("GLOBAL") & "")
                Login.DBArchivioString = DecryptData(Lettore("DBARCHIVIO") & "")
                Login.DocPath = CType(Lettore("DOCPATH"), String)
                Login.ImagePath = CType(Lettore("IMAGESPATH"), String)
                Login.TemplatePath = CType(Lettore("TEMPLATEPATH"), String)
                Login.AliasAzienda = CType(Lettore("ALIAS"), String)
                Login.PWArchivioPath = CType(Lettore("PWARCHIVIOPATH"), String)
                Login.ValutaAzienda = CType(Lettore("VALUTA"), String)
                Login.IVAAzienda = CType(Lettore("IVA"), String)
                Login.NazioneAzienda = CType(Lettore("NAZIONE"), String)
                Login.GruppoAzienda = CType(Lettore("GRUPPO"), String)
            End While
            Lettore.Close()

            'Carica i magazzini non autorizzati dall'utente
            If If(Login.DBAziendaString, "").Trim() <> "" Then
                CnnAzienda = New OdbcConnection()
                CnnAzienda.ConnectionString = Login.DBAziendaString
                CnnAzienda.Open()
                Login.MagazziniNonAutorizzati = CaricaMagazziniNonAutorizzatiUtente(CnnAzienda, CnnAD, Login.Azienda, Login.Utente)
                CnnAzienda.Close()
            End If
            'Carica parametri aziendali
            Login.ParametriAziendali = caricaParametriAziendali(CnnAD, Login.Azienda)

            CnnAD.Close()

            Return Login

        Catch ex As Exception
            LogRecord(ex, "TelnoVan")
            Return Nothing
        Finally
            ' Closes whichever connection an exception left open; on the success path both are
            ' already closed and these checks do nothing.
            If CnnAD.State <> System.Data.ConnectionState.Closed Then CnnAD.Close()
            If CnnAzienda.State <> System.Data.ConnectionState.Closed Then CnnAzienda.Close()
        End Try
    End Function
End Class
