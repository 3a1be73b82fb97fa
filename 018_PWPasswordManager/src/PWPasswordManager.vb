' Produces, verifies and records password hashes that depend on a weekday. The weekday's Italian
' name, as CRC-32 hex, is appended to a base seed, and the SHA-256 of that seed is the AES key for
' the password. The stored hash is the Base64 SHA-256 of the ciphertext. Encryption uses today's
' weekday, verification uses the weekday of the user's stored password date, and the history check
' tries all seven. Each public operation has overloads that open their own ODBC connection, reuse
' the caller's, or also join a transaction. Errors are logged and become an empty string or False.
Imports System.IO
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Text
Imports System.Security.Cryptography

Imports TelnoVan

''' <summary>
''' Libreria di gestione della Abilitazione delle password a tempo
''' La possibilità di abilitare le password a tempo è basata su una Password Fittizia (Seed)
''' definita nella tabella anagrafica del gestionale.
''' La password Fittizia comprende il Giorno della settimana.
''' In base alla password nel db viene generata una hash usando l'algoritmo AES
''' In base alla Hash la Password di input (dell'utente) Viene criptata e confornata 
''' con la Hash corrente
''' La password viene salvata criptata nello storico delle password
''' </summary>
''' <remarks></remarks>
Public Class PWPasswordManager

    ''' <summary>
    ''' Login data that supplies the connection string and the user name written to logs and history
    ''' rows.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from Login, used for error logging and for filtering values spliced into SQL
    ''' text.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Passaggio dati al costruttore
    ''' Il costruttore prende in ingresso 1 parametri
    ''' </summary>
    ''' <param name="LoginValue">TelnoVan.TelnoVan.StrutturaLogin</param>
    ''' <remarks></remarks>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        ' A missing login is rejected at once, because every method reads Login and logs through
        ' Utility.
        If LoginValue Is Nothing Then
            Throw New ArgumentNullException("LoginValue")
        Else
            Login = LoginValue
            Utility = New TelnoVan.TelnoVan(Login)
        End If
    End Sub

    ''' <summary>
    ''' Opens a dedicated connection, delegates without a transaction and closes the connection. On
    ''' error it logs and returns an empty string.
    ''' </summary>
    Private Function RecuperaGiornoSettimanaPWD(ByVal Utente As String) As String
        Dim DBSys As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Result As String = RecuperaGiornoSettimanaPWD(DBSys, Nothing, Utente)
            DBSys.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    Private Function RecuperaGiornoSettimanaPWD(ByRef DBSys As OdbcConnection, ByVal Utente As String) As String
        Try
            Return RecuperaGiornoSettimanaPWD(DBSys, Nothing, Utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the hex CRC seed for the weekday of the user's stored password date. The user is
    ''' matched by CODICE or UTENTE among active rows, meaning STATO is null or empty. Any failure,
    ''' including no matching row, is logged and yields an empty string.
    ''' </summary>
    Private Function RecuperaGiornoSettimanaPWD(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Utente As String) As String
        Try
            Dim Query As String = "SELECT DATAPASSWORD FROM an_utenti WHERE (STATO IS NULL OR STATO = '') AND "
            Query &= " ( CODICE = '" & Utility.ValidateString(String.Concat(Utente, "").Trim, TelnoVan.TelnoVan.MatchType.fullPatternWSpace) & "'"
            Query &= " OR UTENTE = '" & Utility.ValidateString(String.Concat(Utente, "").Trim, TelnoVan.TelnoVan.MatchType.fullPatternWSpace) & "')"
            Dim dbUSer As OdbcCommand = Nothing
            If DBSysTran Is Nothing Then
                dbUSer = New OdbcCommand(Query, DBSys)
            Else
                dbUSer = New OdbcCommand(Query, DBSys, DBSysTran)
            End If
            Dim dbUReader As Object
            Dim uDay As Integer = 0
            dbUReader = dbUSer.ExecuteScalar
            ' ExecuteScalar gives Nothing when no row matches, which fails TryParse, and DBNull
            ' when the column is empty. Both are reported as errors, as are non-integer and
            ' negative values.
            If dbUReader Is DBNull.Value OrElse Not Integer.TryParse(dbUReader, uDay) OrElse dbUReader < 0 Then
                Throw New Exception("er_RecuperaGiornoSettimanaPWD_" & Utente)
            End If
            Dim dpwd As DateTime = Nothing
            ' DATAPASSWORD holds the date as a yyyyMMdd number. The integer is turned back into
            ' text and parsed exactly with a culture-neutral DateTimeFormatInfo.
            If Not DateTime.TryParseExact(uDay, "yyyyMMdd", New DateTimeFormatInfo, DateTimeStyles.None, dpwd) Then
                Throw New Exception("er_Date.TryParseExact_" & uDay)
            End If
            Return CryptDay(dpwd.DayOfWeek)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Maps a weekday to its Italian name and returns that name's CRC-32 in uppercase hex. X2 only
    ''' sets a minimum of two digits, so a checksum of &amp;H0000ABCD yields "ABCD", and the result
    ''' is at most eight characters.
    ''' </summary>
    Private Function CryptDay(Day As DayOfWeek) As String
        Try
            Dim seed As String = ""
            ' Every DayOfWeek value has a case, so the seed text is never left empty.
            Select Case Day
                Case DayOfWeek.Monday
                    seed = "LUNEDI"
                Case DayOfWeek.Tuesday
                    seed = "MARTEDI"
                Case DayOfWeek.Wednesday
                    seed = "MERCOLEDI"
                Case DayOfWeek.Thursday
                    seed = "GIOVEDI"
                Case DayOfWeek.Friday
                    seed = "VENERDI"
                Case DayOfWeek.Saturday
                    seed = "SABATO"
                Case DayOfWeek.Sunday
                    seed = "DOMENICA"
            End Select
            Dim crc = Crc32.ComputeChecksum(System.Text.Encoding.UTF8.GetBytes(seed))
            Return crc.ToString("X2")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Hashes pwd on a dedicated connection. The connection is used only when FromVerify requires
    ''' the user's stored weekday.
    ''' </summary>
    Public Function EncryptPWD(pwd As String, Optional FromVerify As Boolean = False, Optional User As String = "") As String
        Dim DBSys As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Result As String = EncryptPWD(DBSys, Nothing, pwd, FromVerify, User)
            DBSys.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same as above, on the caller's connection and without a transaction.
    ''' </summary>
    Public Function EncryptPWD(ByRef DBSys As OdbcConnection, pwd As String, Optional FromVerify As Boolean = False, Optional User As String = "") As String
        Try
            Return EncryptPWD(DBSys, Nothing, pwd, FromVerify, User)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Forwards with Forced set to False. The weekday is therefore today's, unless FromVerify is
    ''' set; then User must name the account whose stored date supplies it.
    ''' </summary>
    Public Function EncryptPWD(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, pwd As String, Optional FromVerify As Boolean = False, Optional User As String = "") As String
        Try
            Return EncryptPWD(DBSys, DBSysTran, pwd, False, DayOfWeek.Sunday, FromVerify, User)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' 1) Cripta la password passata prendendo il Seme del giorno pare corrente (o Forzato)
    ''' 2) In base alla Password Seme Calcola la Hash
    ''' 3) Cripta la Password passata in base alla Hash
    ''' </summary>
    ''' <param name="DBSys"></param>
    ''' <param name="DBSysTran"></param>
    ''' <param name="pwd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EncryptPWD(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, pwd As String, Optional Forced As Boolean = False, Optional ForcedDoW As DayOfWeek = DayOfWeek.Sunday, Optional FromVerify As Boolean = False, Optional User As String = "") As String
        Try
            Dim Res As String = ""
            Dim Encrypted As Byte() = Nothing
            ' Base seed text. The weekday hex is appended to it, and the combined string is hashed
            ' into the AES key.
            Dim seed As String = "SEED_PLACEHOLDER"
            ' Fixed 16-byte IV, the AES block size. Because the key is also fixed for each
            ' weekday, the same password and weekday always give the same hash, which is what
            ' VerifyPWD and CheckPWDHistory compare.
            Dim IV As Byte() = {&HD8, &HD2, &H14, &H34, &HC0, &H6E, &H4C, &HF1, _
                                &HD6, &HE8, &H5E, &H8C, &H86, &HB8, &H95, &H84}
            ' Precedence: Forced uses ForcedDoW. Otherwise FromVerify reads the user's stored
            ' weekday. Otherwise today's weekday stays.
            Dim SeedDay As String = CryptDay(DateTime.Now.DayOfWeek)
            If Forced = False Then
                If FromVerify = True Then
                    ' Verification needs a user to look up, so an empty user fails before any
                    ' query runs.
                    If String.Concat(User, "").Trim = "" Then Throw New Exception("er_UserCode")
                    SeedDay = RecuperaGiornoSettimanaPWD(DBSys, DBSysTran, User)
                End If
            Else
                SeedDay = CryptDay(ForcedDoW)
            End If
            seed &= SeedDay
            Dim hash As Byte()
            ' SHA-256 yields 32 bytes, so AES runs with a 256-bit key.
            Using sha256Hash As SHA256 = SHA256.Create()
                ' ComputeHash - returns byte array  
                hash = sha256Hash.ComputeHash(Encoding.UTF8.GetBytes(seed))
            End Using
            ' An empty or whitespace-only pwd makes AES_Encrypt throw, and the catch below turns
            ' that into an empty result.
            Encrypted = AESCrypto.AES_Encrypt(pwd, hash, IV)
            Using sha256Hash As SHA256 = SHA256.Create()
                ' Only the digest of the ciphertext is kept: 32 bytes, which encode to 44 Base64
                ' characters.
                Res = Convert.ToBase64String(sha256Hash.ComputeHash(Encrypted))
            End Using
            Return Res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection for the stored-date lookup. Any error reads as a failed match.
    ''' </summary>
    Public Function VerifyPWD(pwd As String, hash As String, user As String) As Boolean
        Dim DBSys As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Result As Boolean = VerifyPWD(DBSys, Nothing, pwd, hash, user)
            DBSys.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function VerifyPWD(ByRef DBSys As OdbcConnection, pwd As String, hash As String, user As String) As Boolean
        Try
            Return VerifyPWD(DBSys, Nothing, pwd, hash, user)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function VerifyPWD(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, pwd As String, hash As String, user As String) As Boolean
        Try
            ' This argument list matches the public overload, so True is FromVerify and user is
            ' User. The seed weekday therefore comes from the user's stored password date, not
            ' from today.
            Dim cpwd = EncryptPWD(DBSys, DBSysTran, pwd, True, user)
            ' A failed encryption gives an empty string, which matches only an empty hash.
            Return cpwd = hash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when pwd is not in the user's active history. Errors are logged and also return
    ''' False.
    ''' </summary>
    Public Function CheckPWDHistory(pwd As String, user As String) As Boolean
        Dim DBSys As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim Result As Boolean = CheckPWDHistory(DBSys, Nothing, pwd, user)
            DBSys.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function CheckPWDHistory(ByRef DBSys As OdbcConnection, pwd As String, user As String) As Boolean
        Try
            Return CheckPWDHistory(DBSys, Nothing, pwd, user)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function CheckPWDHistory(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, pwd As String, user As String) As Boolean
        Try
            Dim Res = False

            ' A stored hash depends on the weekday it was made with, and that weekday is not known
            ' here. The password is therefore hashed under each of the seven weekdays, and the
            ' loop stops at the first match.
            For scanday As Integer = CInt(DayOfWeek.Sunday) To CInt(DayOfWeek.Saturday)
                Dim cpwd = EncryptPWD(DBSys, DBSysTran, pwd, True, CType(scanday, DayOfWeek), False, user)
                Dim Query As String = "SELECT COUNT(*) FROM an_utenti_pwhist WHERE (STATO IS NULL OR STATO = '') "
                ' ODBC binds ? markers by position, so the two parameters below must stay in
                ' UTENTE, CODICE order. Both receive the same user value.
                Query &= " AND ( UTENTE = ? OR CODICE = ?)"
                Query &= " AND PASSWORD = '" & Utility.ValidateString(String.Concat(cpwd, "").Trim, TelnoVan.TelnoVan.MatchType.fullPatternWSpace) & "'"
                Dim dbUSer As OdbcCommand = Nothing
                If DBSysTran Is Nothing Then
                    dbUSer = New OdbcCommand(Query, DBSys)
                Else
                    dbUSer = New OdbcCommand(Query, DBSys, DBSysTran)
                End If
                dbUSer.Parameters.AddWithValue("@UTENTE", String.Concat(user, ""))
                dbUSer.Parameters.AddWithValue("@CODICE", String.Concat(user, ""))
                Dim dbUReader As Object
                dbUReader = dbUSer.ExecuteScalar

                Dim uUtente As Integer = 0
                ' COUNT(*) returns a single value, so DBNull or a non-integer is treated as a
                ' query failure.
                If dbUReader Is DBNull.Value OrElse Not Integer.TryParse(dbUReader, uUtente) Then
                    Throw New Exception("er_SELECT COUNT(*) FROM an_utenti_hist " & user)
                End If
                If uUtente > 0 Then
                    Res = True
                    Exit For
                End If
            Next
            ' The result is inverted: True means no weekday variant was found in history.
            Return Not Res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns the connection and a transaction. It commits after the inner insert returns, rolls back
    ''' if an exception reaches here, and closes the connection in Finally.
    ''' </summary>
    Public Function InsertPWDHistory(hash As String, userCode As String, user As String) As Boolean
        Dim DBSys As New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction()
            Dim Result As Boolean = InsertPWDHistory(DBSys, DBSysTran, hash, userCode, user)
            DBSysTran.Commit()
            DBSys.Close()
            Return Result
        Catch ex As Exception
            If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBSys.State = ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one active history row with the hash, the user code and the user name. The
    ''' bookkeeping columns get fixed values, and PWPROGRAMMA gets the library name.
    ''' </summary>
    Public Function InsertPWDHistory(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, hash As String, userCode As String, user As String) As Boolean
        Try
            Dim Query As String = "INSERT INTO an_utenti_pwhist (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,CODICE,UTENTE,PASSWORD,DATAPASSWORD)"
            Query &= " VALUES(0,'','',null,?,'PWPasswordManager','',"
            Query &= "'" & Utility.ValidateString(String.Concat(userCode, ""), TelnoVan.TelnoVan.MatchType.fullPatternWSpace) & "',"
            Query &= "'" & Utility.ValidateString(String.Concat(user, ""), TelnoVan.TelnoVan.MatchType.fullPatternWSpace) & "',"
            Query &= "?,"
            ' Today's date goes in as an unquoted yyyyMMdd number, the same format
            ' RecuperaGiornoSettimanaPWD parses.
            Query &= DateTime.Now.ToString("yyyyMMdd") & ");"
            Dim dbUSerAdd As New OdbcCommand(Query, DBSys, DBSysTran)
            ' The ? markers are positional, so PWUTENTE (the logged-in user) must be added before
            ' PASSWORD.
            dbUSerAdd.Parameters.AddWithValue("@PWUTENTE", String.Concat(Login.Utente, ""))
            dbUSerAdd.Parameters.AddWithValue("@PASSWORD", String.Concat(hash, ""))
            ' Zero affected rows counts as failure and, like any other error, returns False after
            ' logging.
            If dbUSerAdd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_inserisci_spassword_history_" & user)
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
