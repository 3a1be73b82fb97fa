' Creates, edits, cancels, restores and re-passwords user rows in an_utenti, and also records last
' access and checks that user names are unique. Most operations come in pairs. One overload opens
' its own ODBC connection and transaction, calls the overload that takes DBsys and DBsysTran, then
' commits on success or rolls back on failure. The inner overload runs inside the caller's
' transaction and reports failure by logging and returning False, 0 or an empty string. Password
' changes go through PWPasswordManager in a fixed order: history check, encryption, update, then
' history insert. Several overloads replace the shared Utility field with an instance built from
' their own Login argument.
Imports System.Data
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniPegasoWeb
    ''' <summary>
    ''' Inserts one user inside the caller's transaction and returns the code it used, or an empty
    ''' string on any failure. It never commits, so the caller decides whether the row and its
    ''' password-history entry are kept.
    ''' </summary>
    Function InserisciUtente(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal GruppoAziende As String, ByVal Stato As String, ByVal Codice As String, ByVal UserName As String, ByVal Password As String, ByVal Nome As String, ByVal Cognome As String, ByVal EMail As String, ByVal Lingua As String, ByVal Stampante As String, ByVal UtenteZetaFax As String, ByVal AmministratoreSito As Boolean, ByVal AbilitaEsterno As Boolean, ByVal GiorniValiditaPassword As ScadenzaPwd, ByVal DataPassword As Integer, ByVal NumMaxSchede As Integer, ByVal CultureInfo As String, ByVal Tipo As TipologiaUtente, ByVal Responsabile As String, ByVal PassComplex As Complessita, ByVal Colore As String, ByVal TipologiaLoginAbilitati As TipologiaLogin) As String
        Try
            Dim objPWPasswordManager As New PWPasswordManager.PWPasswordManager(Login)

            ' A missing license aborts before any query runs, and the caller gets an empty string.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim strSQL As String
            Dim CmdSQL As OdbcCommand

            ' The integer 1 becomes the string "1". It stays the seed when the table has no
            ' eligible codes, so the first generated code is "0000000001".
            Dim CodiceTmp As String = 1
            ' A blank or Nothing Codice asks for a generated code. Any other value is used as
            ' given, without padding.
            If (If(Codice, "")).Trim = "" Then
                'calcolo il primo codice utente libero a partire da zero
                strSQL = "SELECT MAX(CODICE) FROM an_utenti WHERE GRUPPOAZIENDE<>'' AND NOT CODICE LIKE '%admin%' AND CODICE NOT IN  (" & UtentiNascosti.StringaSQL & ")"
                CmdSQL = New OdbcCommand(strSQL, DBsys, DBsysTran)
                ' Appending "" turns a NULL or DBNull MAX result into an empty string, so an empty
                ' table skips the increment.
                Dim n As String = CmdSQL.ExecuteScalar & ""
                If n <> "" Then
                    ' MAX is taken over the stored padded strings and then parsed. For example,
                    ' "0000000041" parses to 41 and becomes 42. A non-numeric maximum throws here
                    ' and the insert fails.
                    CodiceTmp = Integer.Parse(n) + 1
                End If
                ' Pads the number to ten characters, so 42 becomes "0000000042". This matches the
                ' stored format, which the MAX string comparison depends on.
                CodiceTmp = CodiceTmp.ToString.PadLeft(10, "0")
            Else
                CodiceTmp = Codice
            End If

            'POST 3.3
            Password = objPWPasswordManager.EncryptPWD(Password)

            ' Only GRUPPOAZIENDE, STATO, CODICE, PASSWORD and CULTUREINFO are bound as parameters.
            ' Text fields are concatenated after ValidateString, and enum and integer arguments
            ' are concatenated as their numeric values.
            strSQL = "INSERT INTO an_utenti (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,GRUPPOAZIENDE,STATO,"
            strSQL = strSQL & "CODICE,UTENTE,PASSWORD,NOME,COGNOME,EMAIL,LINGUA,STAMPANTE,UTENTEZETAFAX,AMMINISTRATORESITO,ABILITAESTERNO, "
            strSQL = strSQL & "GIORNIVALIDITAPASSWORD,DATAPASSWORD,NUMMAXSCHEDE,CULTUREINFO,TIPO,RESPONSABILE,PASSCOMPLEX,WINUSER,AUTOWIN,COLORE,NUMTENTATIVILOGIN,"
            strSQL = strSQL & "LOGINABILITATI,DATAULTIMOACCESSO,APPULTIMOACCESSO,TIPOULTIMOACCESSO)"
            ' Stamps the row as free (INUSE 0) and records the creating user, this program name
            ' and the current timestamp in the audit columns.
            strSQL = strSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','GestionePegasoWeb',?,?,"
            strSQL = strSQL & "?,"
            strSQL = strSQL & "'" & Utility.ValidateString(UserName & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & "?,"
            strSQL = strSQL & "'" & Utility.ValidateString(Nome & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(Cognome & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(EMail & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(Lingua & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(Stampante & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(UtenteZetaFax & "", MatchType.Alfanumerico) & "',"
            ' Booleans are stored as the lowercase text "true" or "false", the same form
            ' ModificaUtente writes for ABILITAESTERNO.
            strSQL = strSQL & "'" & Utility.ValidateString(AmministratoreSito.ToString.ToLower, MatchType.Alfanumerico) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(AbilitaEsterno.ToString.ToLower, MatchType.Alfanumerico) & "',"
            strSQL = strSQL & GiorniValiditaPassword & ","
            strSQL = strSQL & DataPassword & ","
            strSQL = strSQL & NumMaxSchede & ","
            strSQL = strSQL & "?,"
            strSQL = strSQL & "'" & Tipo.ToStrValue & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(Responsabile & "", MatchType.Alfanumerico) & "',"
            ' WINUSER is written empty and AUTOWIN as 0 on every insert. ModificaUtente never
            ' changes either of them.
            strSQL = strSQL & PassComplex & ", '', 0,"
            ' A new user starts with zero failed login attempts. ModificaPasswordUtente resets
            ' this same counter.
            strSQL = strSQL & "'" & Utility.ValidateString(Colore & "", MatchType.Alfanumerico) & "', 0,"
            strSQL = strSQL & TipologiaLoginAbilitati & ","
            ' The three last-access columns start as NULL. ModificaUltimoAccessoUtente treats NULL
            ' as "older than any access", so the first login always fills them.
            strSQL = strSQL & "NULL,"
            strSQL = strSQL & "NULL,"
            strSQL = strSQL & "NULL"
            strSQL = strSQL & ")"

            CmdSQL = New OdbcCommand(strSQL, DBsys, DBsysTran)
            ' ODBC binds "?" markers by position, and the names given here are ignored. These five
            ' calls must therefore stay in the same order as the markers in the statement.
            CmdSQL.Parameters.AddWithValue("@GRUPPOAZIENDE", GruppoAziende & "")
            CmdSQL.Parameters.AddWithValue("@STATO", Stato & "")
            CmdSQL.Parameters.AddWithValue("@CODICE", CodiceTmp & "")
            CmdSQL.Parameters.AddWithValue("@PASSWORD", Password & "")
            CmdSQL.Parameters.AddWithValue("@CULTUREINFO", CultureInfo & "")
            ' A zero row count counts as failure, and so does any exception from the driver.
            If CmdSQL.ExecuteNonQuery <= 0 Then Throw New Exception("er_inserisciutente")

            ' The history gets the encrypted password, the same value just stored in PASSWORD. A
            ' failure here leaves the insert uncommitted in the caller's transaction.
            If Not objPWPasswordManager.InsertPWDHistory(DBsys, DBsysTran, Password, CodiceTmp, UserName) Then Throw New Exception("er_InsertPWDHistory_" & CodiceTmp)

            Return CodiceTmp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Every failure collapses into an empty string after logging, so callers must test for
            ' "" rather than catch exceptions.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs the full edit in its own connection and transaction. The profile update and any
    ''' password change commit together or are rolled back together.
    ''' </summary>
    Function ModificaUtente(ByVal Codice As String, ByVal UserName As String, ByVal GiorniValiditaPassword As ScadenzaPwd, ByVal Nome As String, ByVal Cognome As String, ByVal Password As String, ByVal Email As String, ByVal Lingua As String, ByVal Stampante As String, ByVal UtenteZetaFax As String, ByVal NumMaxSchede As Integer, ByVal AbilitaEsterno As Boolean, ByVal Tipo As TipologiaUtente, ByVal Responsabile As String, ByVal PassComplex As Complessita, ByVal Colore As String, ByVal TipologieLoginAbilitati As TipologiaLogin) As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()

            ' No DataPsw is passed, so a password change through this path gets the inner
            ' overload's default date.
            If Not ModificaUtente(DBsys, DBsysTran, Codice, UserName, GiorniValiditaPassword, Nome, Cognome, Password, Email, Lingua, Stampante, UtenteZetaFax, NumMaxSchede, AbilitaEsterno, Tipo, Responsabile, PassComplex, Colore, TipologieLoginAbilitati) Then Throw New Exception("er_ModificaUtente")

            DBsysTran.Commit()
            DBsys.Close()

            Return True
        Catch ex As Exception
            ' DBsysTran is still Nothing if opening or beginning failed, and in that case there is
            ' nothing to roll back.
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path too, since the Close in Try is skipped
            ' whenever an exception is thrown.
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the profile columns for one existing user and optionally changes the password, all
    ''' in the caller's transaction. GRUPPOAZIENDE, STATO, CODICE and CULTUREINFO are not touched.
    ''' </summary>
    Function ModificaUtente(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Codice As String, ByVal UserName As String, ByVal GiorniValiditaPassword As ScadenzaPwd, ByVal Nome As String, ByVal Cognome As String, ByVal Password As String, ByVal Email As String, ByVal Lingua As String, ByVal Stampante As String, ByVal UtenteZetaFax As String, ByVal NumMaxSchede As Integer, ByVal AbilitaEsterno As Boolean, ByVal Tipo As TipologiaUtente, ByVal Responsabile As String, ByVal PassComplex As Complessita, ByVal Colore As String, ByVal TipologieLoginAbilitati As TipologiaLogin, Optional ByVal DataPsw As DateTime = Nothing) As Boolean
        Try
            Dim strSQL As String
            strSQL = "UPDATE an_utenti"
            ' Each edit refreshes the audit columns with the current user, program name and
            ' timestamp.
            strSQL = strSQL & " SET PWUTENTE='" & Login.Utente & "',"
            strSQL = strSQL & " PWPROGRAMMA='GestionePegasoWeb',"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " UTENTE='" & Utility.ValidateString(UserName & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & " NOME='" & Utility.ValidateString(Nome & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & " COGNOME='" & Utility.ValidateString(Cognome & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & " GIORNIVALIDITAPASSWORD=" & GiorniValiditaPassword & ","
            strSQL = strSQL & " NUMMAXSCHEDE=" & NumMaxSchede & ","
            strSQL = strSQL & " ABILITAESTERNO='" & AbilitaEsterno.ToString.ToLower & "',"
            strSQL = strSQL & " EMAIL='" & Utility.ValidateString(Email & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & " LINGUA='" & Utility.ValidateString(Lingua & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & " STAMPANTE='" & Utility.ValidateString(Stampante & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & " UTENTEZETAFAX='" & Utility.ValidateString(UtenteZetaFax & "", MatchType.Alfanumerico) & "',"
            strSQL = strSQL & " TIPO='" & Tipo.ToStrValue & "',"
            strSQL = strSQL & " RESPONSABILE='" & Utility.ValidateString(Responsabile, MatchType.Alfanumerico) & "',"
            strSQL = strSQL & " PASSCOMPLEX=" & PassComplex & ","
            ' Colore is trimmed and Nothing becomes empty, so a missing colour clears the column
            ' rather than failing.
            strSQL = strSQL & " COLORE = '" & Utility.ValidateString((If(Colore, "")).Trim, MatchType.Alfanumerico) & "',"
            strSQL = strSQL & " LOGINABILITATI = " & TipologieLoginAbilitati
            strSQL = strSQL & " WHERE CODICE=?"

            Dim CmdSQL As New OdbcCommand(strSQL, DBsys, DBsysTran)
            CmdSQL.Parameters.AddWithValue("@CODICE", Codice & "")
            ' Zero affected rows means no user has this code, and the edit is treated as failed.
            If CmdSQL.ExecuteNonQuery <= 0 Then Throw New Exception("er_modificautente")

            ' A blank password leaves the stored one unchanged. A non-blank one is trimmed and
            ' goes through the full password-change path, including the history check, so a reused
            ' password makes the whole edit fail.
            If (If(Password, "")).Trim <> "" Then
                If Not ModificaPasswordUtente(DBsys, DBsysTran, Codice, (If(Password, "")).Trim, "", DataPsw) Then Throw New Exception("er_ModificaPasswordUtente_" & Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks a user as cancelled within its own transaction, committing only when exactly one row
    ''' was flagged.
    ''' </summary>
    Public Function AnnullaUtente(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal CodiceUtente As String) As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()

            If Not AnnullaUtente(DBsys, DBsysTran, Login, CodiceUtente) Then Throw New Exception("er_AnnullaUtente " & CodiceUtente)

            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    Public Function AnnullaUtente(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal CodiceUtente As String) As Boolean
        ' Replaces the shared Utility field with one tied to this Login. Later calls on this
        ' object will use it as well.
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            Dim qFilters = New Specialized.StringCollection() From {"CODICE='" & Utility.ValidateString(CodiceUtente & "", MatchType.Alfanumerico) & "'"}
            ' SetFlag writes "A" into STATO for rows matching the filter. Any count other than
            ' one, including zero for an unknown code, is a failure.
            If Utility.SetFlag(DBSys, DBSysTran, "an_utenti", "A", "STATO", qFilters) <> 1 Then Throw New Exception("er_annullautente")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores a cancelled user within its own transaction, mirroring AnnullaUtente.
    ''' </summary>
    Public Function RipristinaUtente(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal CodiceUtente As String) As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()

            If Not RipristinaUtente(DBsys, DBsysTran, Login, CodiceUtente) Then Throw New Exception("er_RipristinaUtente " & CodiceUtente)

            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    Public Function RipristinaUtente(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal CodiceUtente As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            Dim qFilters = New Specialized.StringCollection() From {"CODICE='" & Utility.ValidateString(CodiceUtente & "", MatchType.Alfanumerico) & "'"}
            ' Clears STATO back to an empty string, the reverse of the "A" set by AnnullaUtente.
            ' Exactly one row must be affected.
            If Utility.SetFlag(DBSys, DBSysTran, "an_utenti", "", "STATO", qFilters) <> 1 Then Throw New Exception("er_ripristinatente")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Draws the next value of the UTENTI counter. It returns 0 on failure, so a real code is never
    ''' 0.
    ''' </summary>
    Function RecuperaProssimoCodiceUtente(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As Integer
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            Dim pos As Integer = CInt(Utility.GetNextNumber("UTENTI", "", True, True, -1, "", "Funzioni Pegaso WEB"))
            ' A zero from the counter is treated as an error, so callers can rely on 0 meaning
            ' failure.
            If pos = 0 Then Throw New Exception("er_contatorecodiceutente")

            Return pos
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Gives a drawn counter value back by setting the UTENTI counter to one less than it. For
    ''' example, releasing 42 writes 41.
    ''' </summary>
    Public Function LiberaContatoreCodiceUtente(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal CodiceContatore As Integer) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            If Not Utility.SetNextNumber("UTENTI", CodiceContatore - 1, "", -1, "") Then Throw New Exception("er_liberacontatoreutente")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Computes the password-expiry cutoff date and the expiry setting actually applied. This may
    ''' differ from GGScadPsw when the group's default is used. It throws, rather than returning,
    ''' when the company group cannot be loaded.
    ''' </summary>
    Public Function CalcolaDataPasswordScaduta(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal GGScadPsw As ScadenzaPwd) As Tuple(Of ScadenzaPwd, DateTime)
        Dim SPWD As ScadenzaPwd = GGScadPsw

        Dim datacheck As DateTime
        Dim GruppoAziende As StrutturaGruppoAzienda = RecuperaGruppoAzienda(DBsys, DBsysTran, Login.GruppoAzienda)
        ' A blank group code means the lookup found nothing, and no cutoff can be derived without
        ' it.
        If (If(GruppoAziende.Codice, "")).Trim = "" Then Throw New Exception("er_RecuperaGruppoAzienda_" & Login.GruppoAzienda)

        ' There are three cases. A positive GGScadPsw is used directly. Otherwise a group setting
        ' of zero or less falls back to ScadenzaPwd._30gg. Otherwise the group's GGScadPass days
        ' are used and the result is tagged as ScadenzaPwd.Default.
        If SPWD > 0 Then
            Dim dataSS As New DateTime
            dataSS = Date.Now.AddDays(-SPWD)
            ' Moves back to the same weekday as today, 1 to 13 days before dataSS. For example,
            ' with 30 days on a Wednesday, dataSS is a Monday, the offset is 3 - 1 - 7 = -5, and
            ' the cutoff is the Wednesday 35 days ago. It keeps the current time of day.
            datacheck = dataSS.AddDays(DateTime.Now.DayOfWeek - dataSS.DayOfWeek - 7)
        ElseIf GruppoAziende.GGScadPass <= 0 Then
            SPWD = ScadenzaPwd._30gg
            Dim dataSS As New DateTime
            dataSS = Date.Now.AddDays(-SPWD)
            datacheck = dataSS.AddDays(DateTime.Now.DayOfWeek - dataSS.DayOfWeek - 7)
        Else
            SPWD = ScadenzaPwd.Default
            Dim dataSS As New DateTime
            dataSS = Date.Now.AddDays(-GruppoAziende.GGScadPass)
            datacheck = dataSS.AddDays(DateTime.Now.DayOfWeek - dataSS.DayOfWeek - 7)
        End If

        Return New Tuple(Of ScadenzaPwd, DateTime)(SPWD, datacheck)
    End Function

    ''' <summary>
    ''' Changes one user's password in its own transaction. All the cleanup in the inner overload
    ''' commits or rolls back as a single unit.
    ''' </summary>
    Public Function ModificaPasswordUtente(ByVal CodiceUtente As String, ByVal NewPassword As String, Optional ByVal AcessoMobileAttuale As String = "", Optional DataPsw As DateTime = Nothing) As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()
            If Not ModificaPasswordUtente(DBsys, DBsysTran, CodiceUtente, NewPassword, AcessoMobileAttuale, DataPsw) Then Throw New Exception("er_ModificaPasswordUtente")

            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets a new password inside the caller's transaction. The steps run in order: history check
    ''' on the plain text, encryption, row update, deletion of mobile tokens and pending resets,
    ''' then a history insert. Any failing step returns False, and the caller must roll back.
    ''' </summary>
    Public Function ModificaPasswordUtente(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal CodiceUtente As String, ByVal NewPassword As String, Optional ByVal AcessoMobileAttuale As String = "", Optional DataPsw As DateTime = Nothing) As Boolean
        Try
            Dim objPWPasswordManager As New PWPasswordManager.PWPasswordManager(Login)
            ' The history check runs before encryption and receives the plain password, so a
            ' reused password stops the change before anything is written.
            If Not objPWPasswordManager.CheckPWDHistory(DBsys, DBsysTran, NewPassword, CodiceUtente) Then Throw New Exception("er_CheckPWDHistory_" & CodiceUtente)

            NewPassword = objPWPasswordManager.EncryptPWD(DBsys, DBsysTran, NewPassword)

            Dim strSQL As String = "UPDATE an_utenti SET"
            strSQL = strSQL & " PWUTENTE = '" & Login.Utente & "',"
            strSQL = strSQL & " PWPROGRAMMA = 'GestionePegasoWeb',"
            strSQL = strSQL & " PWDATA = CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PASSWORD = ?,"
            ' DATAPASSWORD takes DataPsw when it passes IsValidDate and today otherwise, written
            ' in the integer form produced by ToIntStr.
            strSQL = strSQL & " DATAPASSWORD = " & (If(DataPsw.IsValidDate, DataPsw, Date.Today)).ToIntStr & ","
            ' Resets failed login attempts, so a user blocked by retries can log in with the new
            ' password.
            strSQL = strSQL & " NUMTENTATIVILOGIN = 0 "
            strSQL = strSQL & " WHERE CODICE = ?"

            Dim CmdSQL As OdbcCommand = New OdbcCommand(strSQL, DBsys, DBsysTran)
            CmdSQL.Parameters.AddWithValue("@PASSWORD", (If(NewPassword, "")).Trim())
            CmdSQL.Parameters.AddWithValue("@CODICE", CodiceUtente & "")
            ' Exactly one row must change. An unknown code gives zero rows and fails the whole
            ' change.
            If CmdSQL.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPasswordUtente")

            'cancello eventuali altri Token mobile su modifica password, compreso quello attuale x invalidare eventuali sessioni mobile attive
            If Utility.DoesTableExists(DBsys, DBsysTran, "pw_accessi_mobile") Then
                Dim qFilters = New System.Collections.Specialized.StringCollection()
                qFilters.Add("UTENTE = '" & Utility.ValidateString(CodiceUtente, MatchType.Alfanumerico) & "'")
                'era solo su tutti gli altri prima ora su tutti
                If AcessoMobileAttuale.IsNotEmpty Then qFilters.Add("TOKEN <> '" & Utility.ValidateString(CodiceUtente, MatchType.Alfanumerico) & "'")
                ' Only a negative result is an error. Deleting zero tokens is normal for users
                ' without mobile sessions.
                If Utility.DeleteRecord(DBsys, DBsysTran, "pw_accessi_mobile", qFilters) < 0 Then Throw New Exception("er_DeleteRecord_pw_accessi_mobile")
            End If

            'cancello il reset password
            Dim qFilters2 = New Specialized.StringCollection From {"UTENTE = '" & (CodiceUtente & "").Replace("'", "''") & "'"}
            ' Pending reset requests for the user are removed, so they cannot be used after the
            ' password has been set. Single quotes in the code are doubled for the literal.
            If Utility.DeleteRecord(DBsys, DBsysTran, "pw_user_pswreset", qFilters2) < 0 Then Throw New Exception("er_DeleteRecord_pw_user_pswreset_" & CodiceUtente)

            ' Reloads the user to get the UserName stored alongside the history entry. A missing
            ' user here fails the change.
            Dim StrutturaUtente As StrutturaUtente = RecuperaUtente(DBsys, DBsysTran, CodiceUtente)
            If (If(StrutturaUtente.Codice, "")).Trim = "" Then Throw New Exception("er_RecuperaUtente_" & CodiceUtente)

            If Not objPWPasswordManager.InsertPWDHistory(DBsys, DBsysTran, NewPassword, StrutturaUtente.Codice, StrutturaUtente.UserName) Then Throw New Exception("er_InsertPWDHistory_" & StrutturaUtente.Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records a login in its own transaction. The inner overload may legitimately update no row.
    ''' </summary>
    Public Function ModificaUltimoAccessoUtente(ByVal CodiceUtente As String, ByVal AppAccesso As String, ByVal TipoLogin As TipologiaLogin, Optional ByVal DataAccesso As DateTime? = Nothing) As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction()
            If Not ModificaUltimoAccessoUtente(DBsys, DBsysTran, CodiceUtente, AppAccesso, TipoLogin, DataAccesso) Then Throw New Exception("er_ModificaUltimoAccessoUtente")

            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores the time, application and login type of a user's latest access. DataAccesso defaults
    ''' to the database's CURRENT_TIMESTAMP when it has no value.
    ''' </summary>
    Public Function ModificaUltimoAccessoUtente(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal CodiceUtente As String, ByVal AppAccesso As String, ByVal TipoLogin As TipologiaLogin, Optional ByVal DataAccesso As DateTime? = Nothing) As Boolean
        Try
            Dim strSQL As String = "UPDATE an_utenti SET"
            strSQL = strSQL & " DATAULTIMOACCESSO = " & If(DataAccesso.HasValue, "'" & DataAccesso.Value.ToSQLDateTime & "'", "CURRENT_TIMESTAMP") & ","
            strSQL = strSQL & " APPULTIMOACCESSO = '" & Utility.ValidateString(AppAccesso, MatchType.Alfanumerico) & "', "
            strSQL = strSQL & " TIPOULTIMOACCESSO = " & TipoLogin
            strSQL = strSQL & " WHERE CODICE = ? "
            ' The update applies only if the stored access is NULL or not later than the new one.
            ' A late, older record therefore matches no row and leaves the newer data in place.
            strSQL = strSQL & " AND (DATAULTIMOACCESSO IS NULL OR DATAULTIMOACCESSO <= " & If(DataAccesso.HasValue, "'" & DataAccesso.Value.ToSQLDateTime & "'", "CURRENT_TIMESTAMP") & ")"

            Dim CmdSQL As OdbcCommand = New OdbcCommand(strSQL, DBsys, DBsysTran)
            CmdSQL.Parameters.AddWithValue("@CODICE", CodiceUtente & "")
            Dim upd As Integer = CmdSQL.ExecuteNonQuery
            ' Zero rows is accepted, because the time guard can legitimately skip the update. Only
            ' more than one row, or a negative count, is an error.
            If upd > 1 OrElse upd < 0 Then Throw New Exception("er_ModificaPasswordUtente")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks user name uniqueness on a fresh connection without a transaction.
    ''' </summary>
    Public Function ControllaUserNameUnivoco(ByVal UserName As String, ByVal CodiceUtenteEscludi As String) As Boolean
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            Dim result As Boolean = ControllaUserNameUnivoco(DBsys, Nothing, UserName, CodiceUtenteEscludi)
            DBsys.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with no transaction. The catch here covers only failures outside the inner
    ''' overload, which logs its own errors.
    ''' </summary>
    Public Function ControllaUserNameUnivoco(ByRef DBsys As OdbcConnection, ByVal UserName As String, ByVal CodiceUtenteEscludi As String) As Boolean
        Try
            Return ControllaUserNameUnivoco(DBsys, Nothing, UserName, CodiceUtenteEscludi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no other row has this UTENTE value, and False for a duplicate or any
    ''' error. Callers cannot tell those two cases apart.
    ''' </summary>
    Public Function ControllaUserNameUnivoco(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal UserName As String, ByVal CodiceUtenteEscludi As String) As Boolean
        Try
            Dim StrSQL = "SELECT COUNT(*) FROM an_utenti WHERE UTENTE='" & Utility.ValidateString(UserName, MatchType.Alfanumerico) & "'"
            ' A non-blank CodiceUtenteEscludi leaves that user's own row out. For example, saving
            ' user "0000000005" unchanged does not count its own name as a duplicate.
            If (If(CodiceUtenteEscludi, "")).Trim <> "" Then StrSQL = StrSQL & " AND CODICE<>'" & Utility.ValidateString(CodiceUtenteEscludi, MatchType.Alfanumerico) & "'"

            Dim cmdSQL As OdbcCommand = Nothing
            ' A transaction is attached to the command only when one was passed, which lets the
            ' two overloads without a transaction run the same query.
            If DBsysTran Is Nothing Then cmdSQL = New OdbcCommand(StrSQL, DBsys) Else cmdSQL = New OdbcCommand(StrSQL, DBsys, DBsysTran)

            Dim obj = cmdSQL.ExecuteScalar
            ' An empty or NULL scalar is treated like a count of 0, so the name is reported as
            ' free.
            If obj Is Nothing OrElse obj Is DBNull.Value OrElse Integer.Parse(obj) = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
