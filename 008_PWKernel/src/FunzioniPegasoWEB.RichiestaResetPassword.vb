' Handles password-reset requests and the cleanup of a PW-NET login. CreaRichiestaResetPassword
' finds the user by mail or user name and looks up the existing row in pw_user_pswreset. It then
' either inserts a new row or refreshes that row's token, reads the row back, and mails a link
' carrying the token. The reset helpers share the caller's connection and transaction, and report
' failure through stResult values or an empty token rather than by throwing. The parameterless
' ChiusuraPWNET opens its own connection and transaction, hands them to the overload that closes
' the login's applications and deletes its rows, and commits only if every step succeeds.
Imports System.IO
Imports System.Data.Odbc
Imports System.Net.Mail
Imports System.Web
Imports System.Xml.XPath
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions


Imports PWKernel.FunzioniPegasoWeb.FunzioniTrasferimento

Imports PWKernel.FunzioniDB
Imports PWKernel.FunzioniWS

Partial Public Class FunzioniPegasoWeb
#Region "Recupero Password"
    ''' <summary>
    ''' Template code passed to RecuperaModelloMailSistema to load the reset mail's subject, body
    ''' and SMTP settings.
    ''' </summary>
    Const CodiceModelloMailResetPsw As String = "PW_RESET_PSW_MAIL"
    ''' <summary>
    ''' On success returns an empty result object, and Richiesta receives the row reread with the
    ''' new token; every failure path returns ErroreInterno plus a localized MessaggioErrore instead
    ''' of throwing.
    ''' </summary>
    Public Function CreaRichiestaResetPassword(
                        ByVal DBSys As OdbcConnection, ByVal DBSysTran As OdbcTransaction,
                        ByVal Utente As String, ByVal Mail As String, ByVal UserId As String, ByVal ApplicazioneOrigine As PWApplication,
                        ByVal LinkResetPassword As String, ByVal LinguaRichiesta As String,
                        ByRef Richiesta As RichiestaResetPassword
    ) As EistoCreaRichiestaResetPassword
        ' Wait required before another request, indexed by the stored SEQUENZA clamped to 0..5:
        ' sequence 0 waits 1 minute, 3 waits 15 minutes, and 9 is clamped to 5 and waits 1 hour.
        Static RetryLimitDuration As TimeSpan() = {TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(2), TimeSpan.FromMinutes(5), TimeSpan.FromMinutes(15), TimeSpan.FromMinutes(30), TimeSpan.FromHours(1)}
        ' Declared outside the Try so the Catch can reuse whichever dictionary was already loaded.
        Dim Dizionario As Dictionary(Of String, String) = Nothing

        Try
            If ApplicazioneOrigine Is Nothing Then ApplicazioneOrigine = New PWApplication

            Dim Utent As StrutturaUtente = Nothing

            ' The mail lookup runs first; the user name is tried only when that lookup left no
            ' user code.
            If Mail.IsNotEmpty AndAlso Utility.IsEMail(Mail) Then Utent = RecuperaUtenteDaMail(DBSys, DBSysTran, Mail)
            If Utent.Codice.IsEmpty AndAlso Utente.IsNotEmpty Then Utent = RecuperaUtenteDaUserName(DBSys, DBSysTran, Utility.ValidateString(Utente))

            ' The Then branch is empty: the code continues only for a found user who is not in
            ' UtentiNascosti and is not a DB-connection user, and every other case returns the
            ' "user not found" text.
            If Not Utent.Codice.IsEmpty AndAlso Not UtentiNascosti.Contiene(Utent.UserName) AndAlso Utent.Tipo <> TelnoVan.TelnoVan.TipologiaUtente.se_UtenteConnessioneDB Then
            Else
                Dizionario = Utility.GetDictionary(LinguaRichiesta, Login.RootPath & "\PWNET\Dictionary", "errors")
                Return New EistoCreaRichiestaResetPassword() With {.ErroreInterno = String.Format("er_RecuperoUtente Ut: '{0}' Mail:'{1}'", Utente, Mail),
                                                                    .MessaggioErrore = If(Dizionario.ContainsKey("er_utenteNonTrovato"), Dizionario("er_utenteNonTrovato"), "No user found with the specified data")}
            End If

            Dim FileLinguaTrovata As String = Nothing
            ' Languages are tried in order: requested, the user's own, then English.
            ' FileLinguaTrovata receives the one found, and it later chooses the mail template
            ' language.
            Dizionario = Utility.GetDictionaryWithFallBack({LinguaRichiesta.ToLower, Utent.Lingua.ToLower, "en"}, Login.RootPath & "\PWNET\Dictionary", FileLinguaTrovata, "errors")
            ' Guarantees a dictionary, so the ContainsKey lookups below can fall back to the
            ' English literals.
            If Dizionario Is Nothing Then Dizionario = New Dictionary(Of String, String)

            ' The mail is sent to the address stored on the user record, not to the Mail argument.
            If Utent.EMail.IsEmpty OrElse Not Utility.IsEMail(Utent.EMail) Then
                Return New EistoCreaRichiestaResetPassword() With {.ErroreInterno = String.Format("er_MailUtente Utente: '{0}'", Utent.Codice),
                                                                    .MessaggioErrore = If(Dizionario.ContainsKey("er_noMailUtente"), Dizionario("er_noMailUtente"), "No email address set for this user")}
            End If

            Dim RichiestaPwd As RichiestaResetPassword = Nothing
            ' Only a lookup error aborts; no_Esito leaves RichiestaPwd as Nothing, which leads to
            ' case 1 (a new row).
            Select Case RecuperaRichiestaResetPasswordDaUtente(DBSys, DBSysTran, Utent.Codice, RichiestaPwd)
                Case stResult.er_Nessun_Esito : Throw New Exception("er_RecuperaRichiestaResetPasswordDaUtente_" & Utent.Codice)
            End Select

            Dim Token As String = ""
            If RichiestaPwd IsNot Nothing Then   'Caso 2 della richiesta
                ' Example: Sequenza 2 selects 5 minutes; a negative value is clamped to index 0 (1
                ' minute).
                Dim TEMPOBLOCCOPASSWORD As TimeSpan = RetryLimitDuration(Math.Min(5, Math.Max(0, RichiestaPwd.Sequenza)))
                Dim TempoRichiesPrecedente As TimeSpan = DateTime.Now - RichiestaPwd.DataInserimento
                ' Example: with Sequenza 2 and the previous request 3 minutes old, the request is
                ' refused and the remaining 2 minutes are passed as decimal hours (about 0.033) to
                ' ConvertFromHHCCToHHMM for the message.
                If TempoRichiesPrecedente < TEMPOBLOCCOPASSWORD Then 'Caso 4
                    Return New EistoCreaRichiestaResetPassword() With {.ErroreInterno = String.Format("er_TempoLimiteResetPassword Utente: '{0}'", Utent.Codice),
                                                                        .MessaggioErrore = String.Format(If(Dizionario.ContainsKey("er_TempoLimiteResetPassword"), Dizionario("er_TempoLimiteResetPassword"), "Before creating another request wait at least {0}"), Utility.ConvertFromHHCCToHHMM(CDec((TEMPOBLOCCOPASSWORD - TempoRichiesPrecedente).TotalHours)))}

                ElseIf TempoRichiesPrecedente > TimeSpan.FromHours(2) Then
                    ' After more than two hours a new token is issued but SEQUENZA is not
                    ' increased, so the next wait stays at the same step.
                    Token = AggiornaRichiestaResetPassword(DBSys, DBSysTran, RichiestaPwd.Token, False)  'Caso 3 della richiesta
                    If Token.IsEmpty Then Throw New Exception("er_AggiornaRichiestaResetPassword_" & RichiestaPwd.Token)
                Else
                    ' Between the wait and two hours, SEQUENZA is increased, so the next wait
                    ' grows, e.g. from 5 to 15 minutes.
                    Token = AggiornaRichiestaResetPassword(DBSys, DBSysTran, RichiestaPwd.Token, True)  'Caso 5 della richiesta
                    If Token.IsEmpty Then Throw New Exception("er_AggiornaRichiestaResetPassword_" & RichiestaPwd.Token)
                End If
            Else 'Caso 1
                ' A new row starts at SEQUENZA 0, so the first repeat is allowed after 1 minute.
                Token = InserisciRichiestaResetPassword(DBSys, DBSysTran, Utent.Codice, Utent.EMail, ApplicazioneOrigine.Code, UserId)
                If Token.IsEmpty Then Throw New Exception("er_InserisciRichiestaResetPassword_" & Utent.Codice)
            End If
            ' The row is read back by the new token, so Richiesta reflects what was just written,
            ' and the mail is sent only after that read succeeds.
            Select Case RecuperaRichiestaResetPassword(DBSys, DBSysTran, Token, Richiesta)
                Case stResult.er_Nessun_Esito : Throw New Exception("er_RecuperaRichiestaResetPassword_" & Token)
                Case stResult.no_Esito : Throw New Exception("no_RecuperaRichiestaResetPassword_" & Token)
                Case Else
                    InviaMailResetPasswordConfermaUtente(DBSys, DBSysTran, Utente, Utent.EMail, Token, ApplicazioneOrigine, LinkResetPassword, FileLinguaTrovata)
                    Return New EistoCreaRichiestaResetPassword
            End Select
        Catch ex As Exception
            ' Every throw lands here, including a failed send from
            ' InviaMailResetPasswordConfermaUtente. Rows already written in DBSysTran are not
            ' rolled back here; committing or rolling back is left to the caller.
            Utility.LogRecord(ex, Login.Utente)
            If Dizionario Is Nothing Then Dizionario = New Dictionary(Of String, String)
            Return New EistoCreaRichiestaResetPassword() With {.ErroreInterno = "er_CreaRichiestaResetPassword",
                                                                .MessaggioErrore = If(Dizionario.ContainsKey("er_CreaRichiestaResetPassword"), Dizionario("er_CreaRichiestaResetPassword"), "Error creating reset password request, try again later")}
        End Try
    End Function
    ''' <summary>
    ''' Throws instead of returning a status, so the caller's Catch turns any template, lookup or
    ''' send failure into its generic error.
    ''' </summary>
    Public Sub InviaMailResetPasswordConfermaUtente(
                    ByVal DBSys As OdbcConnection, ByVal DBSysTran As OdbcTransaction,
                    ByVal Utente As String, ByVal IndirizzoMail As String, ByVal Token As String,
                    ByVal ApplicazioneOrigine As PWApplication, ByVal linkResetPassword As String,
                    ByVal LinguaUtente As String)

        Dim Mail As New ModelloMailSistema
        ' Loads the template in LinguaUtente, with "EN" passed as the fallback language.
        Select Case RecuperaModelloMailSistema(DBSys, DBSysTran, CodiceModelloMailResetPsw, LinguaUtente, "EN", Mail)
            Case stResult.er_Nessun_Esito : Throw New Exception("er_RecuperaModelloMailSistema_" & CodiceModelloMailResetPsw & "_" & LinguaUtente)
            Case stResult.no_Esito : Throw New Exception("no_RecuperaModelloMailSistema_" & CodiceModelloMailResetPsw & "_" & LinguaUtente)
            Case Else
                Dim FunzioniLingue As New FunzioniLingue(Login)
                ' Looks up the origin application's description by its code in the template's
                ' language, and uses ApplicazioneOrigine.Description when none is found.
                Dim Provenienza As String = FunzioniLingue.RecuperaSingoloValore(DBSys, DBSysTran, "pw_app_info_desc", ApplicazioneOrigine.Code, Mail.Lingua, False)
                If Provenienza.IsEmpty Then Provenienza = ApplicazioneOrigine.Description
                Dim Oggetto As String = Mail.Oggetto.Replace("%provenienza%", Provenienza)
                Dim Corpo As String = CreaCorpoMailResetPasswordConfermaUtente(Mail, Utente, Token, Provenienza, linkResetPassword, LinguaUtente)
                ' CUInt throws on a negative or out-of-range port; a False result from SendMail is
                ' also turned into an exception.
                If Not Utility.SendMail(Mail.SMTP.Sender, IndirizzoMail, Mail.CC, Mail.CCN, Mail.SMTP.Server, Mail.SMTP.User, Mail.SMTP.Password,
                                        CStr(CUInt(Mail.SMTP.Port)), Mail.SMTP.SSL, Corpo, True, Oggetto,
                                        Nothing, Mail.ConfermaLettura) Then Throw New Exception("er_Utility.SendMail_" & IndirizzoMail)
        End Select
    End Sub
    ''' <summary>
    ''' Puts the token into the reset link's query string and fills the %provenienza% and
    ''' %linkResetPassword% placeholders of the template body.
    ''' </summary>
    Private Function CreaCorpoMailResetPasswordConfermaUtente(ByVal Mail As ModelloMailSistema, ByVal Utente As String, ByVal Token As String, ByVal Provenienza As String, ByVal linkResetPassword As String, ByVal LinguaUtente As String) As String
        ' Example: a link whose query is lang=it comes out with query lang=it&t= followed by the
        ' token; the other query parameters are kept.
        Dim UriCnfig As New UriBuilder(linkResetPassword)

        Dim queryCnfig As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(UriCnfig.Query)

        ' Set replaces an existing t parameter instead of adding a second one.
        queryCnfig.[Set]("t", Token)

        UriCnfig.Query = queryCnfig.ToString()

        Return Mail.Corpo.Replace("%provenienza%", Provenienza).Replace("%linkResetPassword%", UriCnfig.ToString())
    End Function
    Public Function RecuperaRichiestaResetPassword(ByVal DBSys As OdbcConnection, ByVal DBSysTran As OdbcTransaction, ByVal Token As String,
                                                   ByRef Richiesta As RichiestaResetPassword) As stResult
        Try
            ' Tokens are GUIDs, so at most the first matching row is used.
            Dim SQL As String = "SELECT * FROM pw_user_pswreset WHERE TOKEN = '" & Utility.ValidateString(Token) & "'"
            Dim Reader As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBSys, DBSysTran, SQL)
            If Reader.MoveNext Then
                Richiesta = RiempiStrutturaRichiestaResetPassword(Reader)
                Return stResult.Esito_OK
            Else
                Return stResult.no_Esito
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.er_Nessun_Esito
        End Try
    End Function
    Public Function RecuperaRichiestaResetPasswordDaUtente(ByVal DBSys As OdbcConnection, ByVal DBSysTran As OdbcTransaction, ByVal Utente As String,
                                                           ByRef Richiesta As RichiestaResetPassword) As stResult
        Try
            ' Only the first row for the user is read; any further rows for the same user are
            ' ignored.
            Dim SQL As String = "SELECT * FROM pw_user_pswreset WHERE UTENTE = '" & Utility.ValidateString(Utente) & "'"
            Dim Reader As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBSys, DBSysTran, SQL)
            If Reader.MoveNext Then
                Richiesta = RiempiStrutturaRichiestaResetPassword(Reader)
                Return stResult.Esito_OK
            Else
                Return stResult.no_Esito
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.er_Nessun_Esito
        End Try
    End Function
    ''' <summary>
    ''' Returns the new token, or Nothing after any failure; callers test the result with IsEmpty.
    ''' </summary>
    Public Function AggiornaRichiestaResetPassword(ByVal DBSys As OdbcConnection, ByVal DBSysTran As OdbcTransaction, ByVal Token As String, ByVal AumentaSequenza As Boolean) As String
        Try
            ' The stored token is overwritten, so a link mailed earlier no longer matches any row.
            Dim NuovoToken As String = GeneraNuovoTokenRichiestaResetPassword()
            Dim SQL As String = "UPDATE pw_user_pswreset SET "
            SQL &= " TOKEN = '" & NuovoToken & "',"
            If AumentaSequenza Then SQL &= " SEQUENZA = SEQUENZA + 1,"
            ' Expiry is reset to two hours from now, the same span CreaRichiestaResetPassword uses
            ' to decide whether to increase SEQUENZA.
            SQL &= " DATASCADENZA = '" & DateTime.Now.AddHours(2).ToSQLDateTime & "',"
            SQL &= " DATACREAZIONE = '" & DateTime.Now.ToSQLDateTime & "'"
            SQL &= " WHERE TOKEN = '" & Utility.ValidateString(Token) & "'"
            Dim Command As New OdbcCommand(SQL, DBSys, DBSysTran)
            ' Exactly one row must change; if the old token matched no row, or more than one, the
            ' method throws and returns Nothing.
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaRichiestaResetPassword_" & Token)
            Return NuovoToken
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function InserisciRichiestaResetPassword(
                        ByVal DBSys As OdbcConnection, ByVal DBSysTran As OdbcTransaction,
                        ByVal Utente As String, ByVal Mail As String, ByVal Provenienza As String, ByVal UserId As String) As String
        Try
            ' Inserts a fresh row with an expiry two hours from now and SEQUENZA 0, and returns
            ' its token, or Nothing after any failure.
            Dim NuovoToken As String = GeneraNuovoTokenRichiestaResetPassword()
            Dim SQL As String = "INSERT INTO pw_user_pswreset (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,UTENTE,MAIL,PROVENIENZA,TOKEN,DATASCADENZA,DATACREAZIONE,SEQUENZA,USERID)"
            SQL &= "VALUES (0,'','',CURRENT_TIMESTAMP,'','','',"
            SQL &= "'" & Utility.ValidateString(Utente) & "',"
            SQL &= "'" & Utility.ValidateString(Mail) & "',"
            SQL &= "'" & Utility.ValidateString(Provenienza) & "',"
            SQL &= "'" & NuovoToken & "',"
            SQL &= "'" & DateTime.Now.AddHours(2).ToSQLDateTime & "',"
            SQL &= "'" & DateTime.Now.ToSQLDateTime & "',"
            SQL &= "0,"
            SQL &= "?);"
            Dim Command As New OdbcCommand(SQL, DBSys, DBSysTran)
            ' Only USERID is bound as an ODBC positional parameter (the single ?); Nothing is
            ' stored as an empty string.
            Command.Parameters.AddWithValue("USERID", If(UserId, ""))
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRichiestaResetPassword_" & NuovoToken & "_" & Utente)
            Return NuovoToken
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function GeneraNuovoTokenRichiestaResetPassword() As String
        ' A random GUID in its default 36-character hyphenated form.
        Return Guid.NewGuid.ToString()
    End Function

#End Region

#Region "Funzioni Chiusura PW-NET"

    ''' <summary>
    ''' Logs out the current login on a connection it owns: it deletes the generic directory, closes
    ''' applications and sessions, then commits; any failure rolls back and returns False.
    ''' </summary>
    Public Function ChiusuraPWNET() As Boolean
        Dim DBSys As New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction
            ' A blank IDLogin skips all work, and the empty transaction is still committed with
            ' True returned.
            If (If(Login.IDLogin, "")).Trim <> "" Then
                'Cancellazione directory generica
                Dim DirGenerica As String = Utility.CreatePath(TypePath.po_PathGenerico, "GENERIC")
                ' The directory delete is outside the database transaction, so a later rollback
                ' does not restore it.
                If (If(DirGenerica, "")).Trim <> "" AndAlso Directory.Exists(DirGenerica) Then Directory.Delete(DirGenerica, True)
                'ChiusuraPWNET
                If Not ChiusuraPWNET(DBSys, DBSysTran, Login.IDLogin) Then Throw New Exception("er_ChiusuraPWNET_" & Login.IDLogin)
            End If
            DBSysTran.Commit()
            DBSys.Close()
            Return True
        Catch ex As Exception
            If DBSysTran IsNot Nothing Then DBSysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally 'Chiusura della connessione al db
            ' Covers the Catch path, where Close was never reached.
            If DBSys.State <> System.Data.ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and never commits; returns False after logging any
    ''' failure, so the caller can roll back.
    ''' </summary>
    Public Function ChiusuraPWNET(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal IDLogin As String) As Boolean
        Dim Command As OdbcCommand
        Dim DataAda As OdbcDataAdapter
        Dim Rec As DataTable
        Dim Numero As Integer
        Try
            If (If(IDLogin, "")).Trim <> "" Then
                'RecuperaApplicazioni
                Dim SQL As String = "SELECT * FROM pw_user_session WHERE CHIAVELOGIN=?"
                Command = New OdbcCommand(SQL, DBsys, DBsysTran)
                Command.Parameters.AddWithValue("CHIAVELOGIN", IDLogin)
                DataAda = New OdbcDataAdapter(Command)
                Rec = New DataTable
                DataAda.Fill(Rec)
                For Each Riga In Rec.Rows
                    'recupero i dati di login
                    Dim DatiSessione As StrutturaLogin = RecuperaDatiSessione(DBsys, DBsysTran, Riga("CHIAVE"))
                    ' The first failure throws: the remaining rows are skipped and the deletions
                    ' below are never reached.
                    If (If(DatiSessione.IDLogin, "")).Trim = "" Then Throw New Exception("er_RecuperaDatiSessione_" & Riga("CHIAVE"))
                    'Setto semaforo di chiusura applicazione attiva
                    If Not Utility.SettaSemaforoImportazioniApplicazioneInChiusura(DBsys, DBsysTran, Riga("APPLICAZIONE")) Then Throw New Exception("er_SettaSemaforoImportazioniApplicazioneInChiusura_" & Riga("APPLICAZIONE"))
                    'Chiusura delle applicazioni
                    If Not ChiusuraApplicazione(TelnoVan.TelnoVan.ProvenienzaChiusura.ch_ChiudiApplicazioniAlRipristinoConnessione, Riga("APPLICAZIONE"), DatiSessione) Then Throw New Exception("er_ChiusuraApplicazione_" & Riga("APPLICAZIONE"))
                Next
                'Cancellazione utenti
                SQL = "DELETE FROM pw_user WHERE CHIAVE=?"
                ' The user row is deleted by CHIAVE and the sessions by CHIAVELOGIN, both equal to
                ' IDLogin; the counts in Numero are not checked, so deleting zero rows still
                ' succeeds.
                Command = New OdbcCommand(SQL, DBsys, DBsysTran)
                Command.Parameters.AddWithValue("CHIAVE", IDLogin)
                Numero = Command.ExecuteNonQuery
                'Cancellazione sessione
                SQL = "DELETE FROM pw_user_session WHERE CHIAVELOGIN=?"
                Command = New OdbcCommand(SQL, DBsys, DBsysTran)
                Command.Parameters.AddWithValue("CHIAVELOGIN", IDLogin)
                Numero = Command.ExecuteNonQuery
            End If
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
