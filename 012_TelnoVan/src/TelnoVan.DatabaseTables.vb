' Collects general helpers for the partial class: loading a login structure from application
' settings and the company table, an EAN check digit, Excel column letters, whole-word regex
' replacement, RTF-to-text conversion, and ODBC schema work such as existence checks, table
' listing, renaming and cloning, and reading query results into DataTables. Most database helpers
' come as overloads that chain from a connection string, to an open connection, to a core that
' takes a connection and a transaction. Dialect-specific SQL is picked from the shared
' Login.DBType, so Login must be set before the schema helpers run. Exceptions are caught and
' turned into fallback returns such as False, Nothing, -1 or 0, in most cases after LogRecord.
#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.IO.Compression
Imports System.Threading.Thread
Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Data.Odbc
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.ControlChars
Imports System.Drawing.Imaging
Imports System.Data.SqlClient
Imports System.Text.Encoding

#End Region

Partial Public Class TelnoVan

#Region "Class Property"

#End Region

    ''' <summary>
    ''' Builds a StrutturaLogin for a service caller with the fixed user "WCFUser". Connection and
    ''' path data come from AppSettings, and company data comes from the an_aziende row whose CODICE
    ''' equals Azienda. Any exception is logged and gives Nothing, so callers must check for Nothing
    ''' before using the result.
    ''' </summary>
    Public Function CaricaLoginWebConfigDaAzienda(ByVal AppSettings As System.Collections.Specialized.NameValueCollection, ByVal Azienda As String) As StrutturaLogin

        Dim LoginReturn As StrutturaLogin
        Dim SQLString As String
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DB As New Odbc.OdbcConnection
        Dim DBCmd As Odbc.OdbcCommand
        Dim rsXAzienda As Odbc.OdbcDataReader

        Try

            LoginReturn = New StrutturaLogin
            LoginReturn.Utente = "WCFUser"
            LoginReturn.ApplicazioneDelTab = "WCFService"
            ' A missing DBTYPE, or any value other than the exact upper-case strings after Trim,
            ' falls back to MySQL. For example, "oracle" in lower case ends up as MySQL.
            If AppSettings("DBTYPE") Is Nothing OrElse AppSettings("DBTYPE") Is DBNull.Value Then
                LoginReturn.DBType = DBType.MySQL
            Else
                Select Case (AppSettings("DBTYPE") & "").Trim
                    Case "MYSQL"
                        LoginReturn.DBType = DBType.MySQL
                    Case "ORACLE"
                        LoginReturn.DBType = DBType.Oracle
                    Case "SQLSERVER"
                        LoginReturn.DBType = DBType.SQLServer
                    Case Else
                        LoginReturn.DBType = DBType.MySQL
                End Select
            End If

            ' The main connection string is stored in PWDB and passed through DecryptData. That
            ' connection is used for the an_aziende lookup and for caricaParametriAziendali below.
            LoginReturn.DBString = DecryptData(AppSettings("PWDB"))

            LoginReturn.RootPath = AppSettings("ROOTPATH")
            LoginReturn.Image = AppSettings("IMAGES")
            LoginReturn.Storage = AppSettings("STORAGE")
            LoginReturn.SMTP = AppSettings("SMTP")
            LoginReturn.SMTPUser = AppSettings("SMTPUSER")
            LoginReturn.SMTPPassword = AppSettings("SMTPPASSWORD")
            Dim SMTPSSL As String = AppSettings("SMTPSSL")
            ' The null check turns a missing key into "". TryParse then leaves SMTPSSL False for
            ' anything that is not "true" or "false" in any casing.
            If SMTPSSL Is Nothing Then SMTPSSL = ""
            Boolean.TryParse(SMTPSSL, LoginReturn.SMTPSSL)
            Dim SMTPPORT As String = AppSettings("SMTPPORT")
            If SMTPPORT Is Nothing Then SMTPPORT = ""
            ' An absent or non-numeric SMTPPORT leaves SMTPPort at 0, because TryParse writes 0
            ' when it fails.
            Integer.TryParse(SMTPPORT, LoginReturn.SMTPPort)
            LoginReturn.MAILSender = If(AppSettings("MAILSENDER"), "")
            LoginReturn.TempPath = AppSettings("TEMP")
            LoginReturn.Azienda = Azienda
            LoginReturn.Lingua = "IT"

            DB.ConnectionString = LoginReturn.DBString
            DB.Open()

            ' The company code goes through ValidateString with MatchType.SQL before it is placed
            ' inside the quoted literal.
            SQLString = "SELECT * FROM an_aziende WHERE CODICE='" & ValidateString(LoginReturn.Azienda, MatchType.SQL) & "'"
            DBCmd = New Odbc.OdbcCommand(SQLString, DB)
            rsXAzienda = DBCmd.ExecuteReader
            ' If several rows match, each one overwrites the previous values, so the last row read
            ' wins. If no row matches, the company fields keep their defaults and DBAziendaString
            ' stays empty.
            While rsXAzienda.Read
                ' Appending "" turns a DBNull column into an empty string before DecryptData is
                ' called on these four connection strings.
                LoginReturn.DBAziendaString = DecryptData(rsXAzienda("DB") & "")
                LoginReturn.DBAzienda2String = DecryptData(rsXAzienda("DB2") & "")
                LoginReturn.DBGlobalString = DecryptData(rsXAzienda("GLOBAL") & "")
                LoginReturn.DBArchivioString = DecryptData(rsXAzienda("DBARCHIVIO") & "")
                LoginReturn.DocPath = rsXAzienda("DOCPATH")
                LoginReturn.ImagePath = rsXAzienda("IMAGESPATH")
                LoginReturn.TemplatePath = rsXAzienda("TEMPLATEPATH")
                LoginReturn.AliasAzienda = rsXAzienda("ALIAS")
                LoginReturn.PWArchivioPath = rsXAzienda("PWARCHIVIOPATH")
                LoginReturn.ValutaAzienda = rsXAzienda("VALUTA")
                LoginReturn.IVAAzienda = rsXAzienda("IVA")
                LoginReturn.NazioneAzienda = rsXAzienda("NAZIONE")
                LoginReturn.GruppoAzienda = rsXAzienda("GRUPPO")
            End While
            ' The reader is closed before DB is used again by caricaParametriAziendali.
            rsXAzienda.Close()
            ' The company database is opened only when its decrypted connection string is
            ' non-blank. CaricaMagazziniNonAutorizzatiUtente receives both the company connection
            ' and the main one.
            If (LoginReturn.DBAziendaString & "").Trim <> "" Then

                DBAzienda = New Odbc.OdbcConnection
                DBAzienda.ConnectionString = LoginReturn.DBAziendaString
                DBAzienda.Open()
                LoginReturn.MagazziniNonAutorizzati = CaricaMagazziniNonAutorizzatiUtente(DBAzienda, DB, LoginReturn.Azienda, LoginReturn.Utente)
                DBAzienda.Close()

            End If
            LoginReturn.ParametriAziendali = caricaParametriAziendali(DB, LoginReturn.Azienda)

            DB.Close()

            Return LoginReturn

        Catch ex As Exception
            LogRecord(ex, "TelnoVan")
            Return Nothing
        Finally
            ' DBAzienda is created at its declaration, so checking its State is valid even when
            ' the company database was never opened.
            If DB.State <> ConnectionState.Closed Then DB.Close()
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Function


#Region "Preferiti Utente"
#End Region

#Region "Funzioni legate alla gestione stringhe"
#End Region

#Region "Funzioni Classe Globale"
    ''' <summary>
    ''' Computes a check digit with weights 1 and 3, where the weight depends on each character's
    ''' index from the left: even index gets weight 1 and odd index gets weight 3. The weighted sum
    ''' is then rounded up to the next multiple of 10. For "12": index 1 gives B=6, index 0 gives
    ''' A=1, so S=7, which rounds up to 10, and the result is 3. An empty string gives 0. A
    ''' non-digit character makes Integer.Parse throw, and the function returns -1.
    ''' </summary>
    Public Function CarattereControlloEan16(ByVal Ean16 As String) As Integer

        Dim A, B, S, I, k, Result As Integer

        Try

            A = 0
            B = 0
            For I = Ean16.Length - 1 To 0 Step -1
                If I Mod 2 = 0 Then
                    A = A + Integer.Parse(Ean16.Substring(I, 1))
                Else
                    B = B + (Integer.Parse(Ean16.Substring(I, 1)) * 3)
                End If
            Next
            S = A + B

            ' Adds 1 at a time until the sum is a multiple of 10. The difference from the original
            ' sum is the check digit, which is always between 0 and 9.
            Do
                k = S Mod 10
                If k = 0 Then Exit Do
                S = S + 1
            Loop
            Result = S - (A + B)

            Return Result

        Catch ex As Exception
            LogRecord(ex, "TelnoVan")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Converts a 1-based column number to spreadsheet letters, in a numbering that has no zero
    ''' digit. For 28: (27 Mod 26)=1 gives "B" and iCol becomes 27\26=1; then (0 Mod 26)=0 gives
    ''' "A", so the result is "AB". Zero or a negative number gives "".
    ''' </summary>
    Public Function GetExcelColumn(ByVal iCol As Integer) As String

        Try

            Dim sCol As String = ""

            Do While iCol > 0
                sCol = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"((iCol - 1) Mod 26) + sCol
                ' Subtracting 1 before both the Mod and the division is what makes 26 map to "Z"
                ' rather than to "A" followed by a zero digit.
                iCol = (iCol - 1) \ 26
            Loop

            Return sCol

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' wordToFind is placed into the pattern as it is, so any regex metacharacters in it keep their
    ''' regex meaning. \b limits matches to word boundaries. A null argument or a pattern that fails
    ''' to parse is logged and gives Nothing.
    ''' </summary>
    Public Function ReplaceWholeWord(ByVal original As String, ByVal wordToFind As String, ByVal replacement As String, Optional ByVal regexOptions As RegexOptions = RegexOptions.None) As String

        Try
            Return Regex.Replace(original, "\b" & wordToFind & "\b", replacement, regexOptions)
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lets a WinForms RichTextBox parse the RTF and returns its plain Text. Input that the control
    ''' rejects as RTF is logged and gives Nothing.
    ''' </summary>
    Public Function ConvertFromRTF(ByVal rtfText As String) As String
        Try
            Dim tmpRTB As New RichTextBox()
            tmpRTB.Rtf = rtfText
            Return tmpRTB.Text
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Verifica che una tabella esista
    Public Function DoesTableExists(ByVal ConnString As String, ByVal TableName As String, Optional ByVal IncludiViste As Boolean = False) As Boolean

        ' This overload opens its own connection from ConnString and closes it in Finally, whether
        ' the check succeeds or fails.
        Dim DB As New OdbcConnection

        Try

            DB.ConnectionString = ConnString
            DB.Open()

            DoesTableExists = DoesTableExists(DB, Nothing, TableName, IncludiViste)

            DB.Close()

            Return DoesTableExists

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function DoesTableExists(ByRef DB As OdbcConnection, ByVal TableName As String, Optional ByVal IncludiViste As Boolean = False) As Boolean

        Try

            Return DoesTableExists(DB, Nothing, TableName, IncludiViste)

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function
    Public Function DoesTableExists(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal TableName As String, Optional ByVal IncludiViste As Boolean = False) As Boolean

        Try

            Dim Filter As String
            Dim DBCmd As OdbcCommand

            Filter = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = ? "

            Select Case Login.DBType
                Case DBType.MySQL
                    Filter &= " AND TABLE_SCHEMA = '" & DB.Database & "'"
                Case DBType.SQLServer
                    Filter &= " AND TABLE_CATALOG = '" & DB.Database & "'"
            End Select
            ' Without IncludiViste, rows whose TABLE_TYPE is 'VIEW' are excluded, so a view with
            ' the requested name is not reported as a table.
            If Not IncludiViste Then
                Filter &= " AND TABLE_TYPE <> 'VIEW'"
            End If

            DBCmd = Nothing
            ' A command that runs on a connection with an open transaction must be given that
            ' transaction. That is why the core overload takes DBTran and the wrappers pass
            ' Nothing.
            If DBTran Is Nothing Then
                DBCmd = New OdbcCommand(Filter, DB)
            Else
                DBCmd = New OdbcCommand(Filter, DB, DBTran)
            End If
            DBCmd.Parameters.AddWithValue("@TableName", TableName & "")

            ' ExecuteScalar returns the first column of the first row, or Nothing when there are
            ' no rows. Appending "" turns Nothing into "", so the check reduces to whether any
            ' name came back.
            DoesTableExists = ((DBCmd.ExecuteScalar & "").Trim <> "")

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    'Verifica che una view esista
    Public Function DoesViewExists(ByVal ConnString As String, ByVal ViewName As String) As Boolean

        ' Opens and closes its own connection from ConnString, in the same way as the
        ' DoesTableExists string overload.
        Dim DB As New OdbcConnection

        Try

            DB.ConnectionString = ConnString
            DB.Open()

            DoesViewExists = DoesViewExists(DB, Nothing, ViewName)

            DB.Close()

            Return DoesViewExists

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function
    Public Function DoesViewExists(ByRef DB As OdbcConnection, ByVal ViewName As String) As Boolean

        Try

            Return DoesViewExists(DB, Nothing, ViewName)

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as DoesTableExists, but it reads INFORMATION_SCHEMA.VIEWS, so only views match.
    ''' There is no TABLE_TYPE filter here.
    ''' </summary>
    Public Function DoesViewExists(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal ViewName As String) As Boolean

        Try

            Dim Filter As String
            Dim DBCmd As OdbcCommand

            Filter = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_NAME = ? "

            Select Case Login.DBType
                Case DBType.MySQL
                    Filter &= " AND TABLE_SCHEMA = '" & DB.Database & "'"
                Case DBType.SQLServer
                    Filter &= " AND TABLE_CATALOG = '" & DB.Database & "'"
            End Select

            DBCmd = Nothing
            If DBTran Is Nothing Then
                DBCmd = New OdbcCommand(Filter, DB)
            Else
                DBCmd = New OdbcCommand(Filter, DB, DBTran)
            End If
            DBCmd.Parameters.AddWithValue("@ViewName", ViewName & "")

            DoesViewExists = ((DBCmd.ExecuteScalar & "").Trim <> "")

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    'Verifica che una colonna esista
    Public Function DoesColumnExists(ByVal ConnString As String, ByVal TableName As String, ByVal ColumnName As String) As Boolean

        Dim DB As New OdbcConnection

        Try

            DB.ConnectionString = ConnString
            DB.Open()

            DoesColumnExists = DoesColumnExists(DB, Nothing, TableName, ColumnName)

            DB.Close()

            Return DoesColumnExists

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function
    Public Function DoesColumnExists(ByRef DB As OdbcConnection, ByVal TableName As String, ByVal ColumnName As String) As Boolean

        Try

            Return DoesColumnExists(DB, Nothing, TableName, ColumnName)

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Unlike the table and view checks, any DBType other than SQL Server falls back to a
    ''' TABLE_SCHEMA filter. The two ? placeholders are bound in the order the parameters are added:
    ''' table first, then column.
    ''' </summary>
    Public Function DoesColumnExists(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal TableName As String, ByVal ColumnName As String) As Boolean

        Try

            Dim Filter As String
            Dim DBCmd As OdbcCommand

            Filter = "SELECT COLUMN_NAME FROM information_schema.columns "

            Select Case Login.DBType
                Case DBType.MySQL
                    Filter &= " WHERE TABLE_SCHEMA = '" & DB.Database & "'"
                Case DBType.SQLServer
                    Filter &= " WHERE TABLE_CATALOG = '" & DB.Database & "'"
                Case Else
                    Filter &= " WHERE TABLE_SCHEMA = '" & DB.Database & "'"
            End Select
            Filter &= " AND TABLE_NAME = ?"
            Filter &= " AND COLUMN_NAME = ?"

            DBCmd = Nothing
            If DBTran Is Nothing Then
                DBCmd = New OdbcCommand(Filter, DB)
            Else
                DBCmd = New OdbcCommand(Filter, DB, DBTran)
            End If
            DBCmd.Parameters.AddWithValue("@TableName", TableName & "")
            DBCmd.Parameters.AddWithValue("@ColumnName", ColumnName & "")

            DoesColumnExists = ((DBCmd.ExecuteScalar & "").Trim <> "")

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the names of tables whose name contains TableName as a substring. An empty or null
    ''' TableName produces '%%', which lists every table in the current database. No match gives an
    ''' empty list, while a failure gives Nothing.
    ''' </summary>
    Public Function GetTableList(ByVal ConnString As String, ByVal TableName As String, Optional ByVal IncludiViste As Boolean = False) As List(Of String)

        Dim DB As New OdbcConnection

        Try

            DB.ConnectionString = ConnString
            DB.Open()

            GetTableList = GetTableList(DB, Nothing, TableName, IncludiViste)

            DB.Close()

            Return GetTableList

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function
    Public Function GetTableList(ByRef DB As OdbcConnection, ByVal TableName As String, Optional ByVal IncludiViste As Boolean = False) As List(Of String)

        Try

            Return GetTableList(DB, Nothing, TableName, IncludiViste)

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try

    End Function
    Public Function GetTableList(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal TableName As String, Optional ByVal IncludiViste As Boolean = False) As List(Of String)

        Try

            Dim DER As IEnumerator(Of DataRow)
            Dim Filter As String

            GetTableList = New List(Of String)

            ' The name is put into a quoted LIKE literal, so single quotes are doubled. On MySQL
            ' backslashes are doubled as well, because MySQL treats them as escape characters in
            ' string literals. The characters % and _ are not escaped and still act as LIKE
            ' wildcards.
            Dim NomeTabella As String = (TableName & "").Replace("'", "''")
            If Login.DBType = DBType.MySQL Then NomeTabella = NomeTabella.Replace("\", "\\")

            Filter = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME LIKE '%" & NomeTabella & "%' "

            Select Case Login.DBType
                Case DBType.MySQL
                    Filter &= " AND TABLE_SCHEMA = '" & DB.Database & "'"
                Case DBType.SQLServer
                    Filter &= " AND TABLE_CATALOG = '" & DB.Database & "'"
            End Select
            If Not IncludiViste Then
                Filter &= " AND TABLE_TYPE <> 'VIEW'"
            End If

            DER = GetIEnumerator(DB, DBTran, Filter)
            ' GetIEnumerator returns Nothing when it fails. That case is turned into an exception
            ' here, so the failing SQL text is logged.
            If DER Is Nothing Then Throw New Exception("er_GetIEnumerator " & Filter)

            While DER.MoveNext
                GetTableList.Add(DER.Current("TABLE_NAME"))
            End While

            Return GetTableList

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Both existence checks run inside the caller's transaction before the rename. A missing
    ''' source or an existing target raises an exception that is logged and turns into False. The
    ''' statement is built only for MySQL (RENAME TABLE) and SQL Server (sp_rename); for other types
    ''' the command text stays empty.
    ''' </summary>
    Public Function RenameTable(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal OldTableName As String, ByVal NewTableName As String, Optional ByVal TimeOut As Int32 = 0) As Boolean

        Try

            Dim SQLString As String
            Dim DBCmd As OdbcCommand

            If Not DoesTableExists(DB, DBTran, OldTableName, False) Then Throw New Exception("er_OldTableNotExists " & OldTableName)
            If DoesTableExists(DB, DBTran, NewTableName, False) Then Throw New Exception("er_NewTableAlreadyExists " & NewTableName)

            SQLString = ""
            Select Case Login.DBType
                Case DBType.MySQL
                    SQLString = " RENAME TABLE " & OldTableName & " TO " & NewTableName & ";"
                Case DBType.SQLServer
                    SQLString = " sp_rename '" & OldTableName & "','" & NewTableName & "';"
            End Select

            DBCmd = New OdbcCommand(SQLString, DB, DBTran)
            ' A TimeOut of 0 leaves the command's default timeout in place.
            If TimeOut <> 0 Then DBCmd.CommandTimeout = TimeOut
            DBCmd.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies a table in two steps inside the caller's transaction. SQL_CopyTableStructure creates
    ''' newTable with oldTable's layout, then INSERT ... SELECT * copies the rows. Because the
    ''' insert lists no columns, it depends on both tables having the same column order.
    ''' </summary>
    Public Function CloneTable(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal oldTable As String, ByVal newTable As String, Optional ByVal QTimeout As Int32 = 0) As Boolean

        Dim Filter As String = ""
        Dim DBCmd As OdbcCommand = Nothing

        Try

            If Not DoesTableExists(DB, DBTran, oldTable, False) Then Throw New Exception("er_table not exists " & oldTable)
            If DoesTableExists(DB, DBTran, newTable, False) Then Throw New Exception("er_table already exists " & newTable)

            If Not SQL_CopyTableStructure(DB, DBTran, oldTable, newTable, False, QTimeout) Then Throw New Exception("er_SQL_CopyTableStructure")

            Filter = "INSERT INTO " & newTable & " SELECT * FROM " & oldTable
            DBCmd = New OdbcCommand(Filter, DB, DBTran)
            If QTimeout <> 0 Then DBCmd.CommandTimeout = QTimeout
            ' The exception message carries the full INSERT statement, so the logged error shows
            ' which copy failed.
            If DBCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_" & Filter)

            Return True

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Population standard deviation: the squared deviations are divided by the element count n,
    ''' not by n-1. For {2, 4}: the mean is 3, the sum of squares is 1+1=2, and the result is
    ''' Sqrt(2/2)=1. An empty array gives 0/0 in Double arithmetic, so the result is NaN. A null
    ''' array throws inside the Try and gives 0.
    ''' </summary>
    Public Function StandardDeviation(ByVal data() As Double) As Double

        Try

            Dim mean As Double = 0
            Dim sum As Double = 0
            Dim l As Integer = data.Length
            Dim i As Integer

            For i = 0 To l - 1
                mean += data(i)
            Next

            mean /= l

            For i = 0 To l - 1
                sum = sum + (data(i) - mean) * (data(i) - mean)
            Next

            Return Sqrt(sum / l)

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload with no transaction.
    ''' </summary>
    Public Function GetIEnumerable(ByRef DB As Odbc.OdbcConnection, ByVal StrSql As String) As IEnumerable(Of DataRow)
        Try
            Return GetIEnumerable(DB, Nothing, StrSql)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the whole result into a DataTable with a data adapter, then returns a LINQ sequence
    ''' over its rows. The rows are already in memory when the sequence is enumerated. Failures give
    ''' Nothing.
    ''' </summary>
    Public Function GetIEnumerable(ByRef DB As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal StrSql As String) As IEnumerable(Of DataRow)
        Try

            Dim Cmd As Odbc.OdbcCommand = Nothing
            If DBTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(StrSql, DB)
            Else
                Cmd = New Odbc.OdbcCommand(StrSql, DB, DBTran)
            End If
            Dim DA As New Odbc.OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            DA.Fill(DT)
            Return From R As DataRow In DT.Rows Select R
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The shorter overloads all forward to the core below, supplying a throwaway RowCount or a
    ''' Nothing transaction. An omitted Timeout is the default TimeSpan, which is zero and so leaves
    ''' the command timeout unchanged.
    ''' </summary>
    Public Function GetIEnumerator(ByRef DB As Odbc.OdbcConnection, ByVal StrSql As String, Optional ByVal Timeout As TimeSpan = Nothing) As IEnumerator(Of DataRow)
        Try
            Dim RowCount As Integer = 0
            Return GetIEnumerator(DB, Nothing, StrSql, RowCount, Timeout)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function
    Public Function GetIEnumerator(ByRef DB As Odbc.OdbcConnection, ByVal StrSql As String, ByRef RowCount As Integer, ByVal Timeout As TimeSpan) As IEnumerator(Of DataRow)
        Try
            Return GetIEnumerator(DB, Nothing, StrSql, RowCount, Timeout)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function
    Public Function GetIEnumerator(ByRef DB As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal StrSql As String, Optional ByVal Timeout As TimeSpan = Nothing) As IEnumerator(Of DataRow)
        Try
            Dim RowCount As Integer = 0
            Return GetIEnumerator(DB, DBTran, StrSql, RowCount, Timeout)
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fills a DataTable, reports its row count through the ByRef RowCount, and returns an
    ''' enumerator over the rows. The enumerator starts before the first row, so callers must call
    ''' MoveNext before reading Current. Failures are logged and give Nothing, and RowCount is left
    ''' as the caller passed it.
    ''' </summary>
    Public Function GetIEnumerator(ByRef DB As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal StrSql As String, ByRef RowCount As Integer, ByVal Timeout As TimeSpan) As IEnumerator(Of DataRow)
        Try

            Dim Cmd As Odbc.OdbcCommand = Nothing
            If DBTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(StrSql, DB)
            Else
                Cmd = New Odbc.OdbcCommand(StrSql, DB, DBTran)
            End If

            ' Only a positive Timeout changes CommandTimeout. CInt rounds to the nearest whole
            ' second, so 90.6 seconds becomes 91.
            If Timeout > TimeSpan.Zero Then
                Cmd.CommandTimeout = CInt(Timeout.TotalSeconds)
            End If

            Dim DA As New Odbc.OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            Dim DER As IEnumerator(Of DataRow)
            DA.Fill(DT)
            ' The enumerator is taken before the adapter, the table and the command are disposed
            ' below, and it is returned after those calls.
            DER = DT.Rows.Cast(Of DataRow)().GetEnumerator()
            RowCount = DT.Rows.Count
            DA.Dispose()
            DT.Dispose()
            Cmd.Dispose()
            Return DER

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function


#End Region

End Class
