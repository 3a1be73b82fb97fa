' These web service operations let a mobile client mark notifications as read, fetch a
' notification or an argument with its display data, and register or remove a device token for a
' user in an_utenti_token. Each method calls FunzioniWS.InterceptRequest first and reads the user
' from the pw-user header. It opens its own ODBC connections and returns a GetResult that holds
' either the value or the error message. A failed check sets statusCode before throwing. The
' single Catch turns that status into the HTTP response code and rolls back the transaction if one
' was begun. Methods that set Login.Utente and rebuild Utility assign the values captured at entry
' back to both in Finally.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Web
Imports newton = Newtonsoft
Imports Newtonsoft.Json
Imports TelnoVanWS
Imports TelnoVanWS.PegasoMobile

Partial Public Class PegasoMobile
    Implements TelnoVanWS.PegasoMobile.IPegasoMobile

    ''' <summary>
    ''' Marks one notification as read for the header user. The read and the update run in one
    ''' transaction on the company database, so both work on the same row.
    ''' </summary>
    Public Function markAsRead(opNotifica As OperazioneNotifica) As GetResult(Of Boolean) Implements IPegasoMobile.markAsRead
        Dim statusCode As HttpStatusCode = HttpStatusCode.OK
        Dim connection As New Odbc.OdbcConnection
        Dim transaction As Odbc.OdbcTransaction = Nothing
        ' Login and Utility are captured here because the method reassigns them below. Finally
        ' writes these captured values back.
        Dim backupLogin = Login
        Dim backupUtility = Utility
        Try
            FunzioniWS.InterceptRequest(ctx)
            Dim User As String = GetDataFromHeaders(ctx, "pw-user")
            If User Is Nothing OrElse If(User, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If
            ' Login.Utente is set before Utility is rebuilt, so the new TelnoVan instance is built
            ' from the header user.
            Login.Utente = User
            Utility = New TelnoVan.TelnoVan(Login)
            connection.ConnectionString = Login.DBAziendaString
            connection.Open()
            transaction = connection.BeginTransaction
            Dim pegW As New PWKernel.FunzioniPegasoWeb(Login)
            Dim datiNotifica As PWKernel.FunzioniPegasoWeb.Notifica = pegW.RecuperaNotifica(connection, transaction, Login.Azienda, opNotifica.key, opNotifica.originProgram)
            ' A Chiave of zero or less means the notification was not retrieved. Here that answers
            ' 500, while getNotification answers NotFound for the same case.
            If datiNotifica.Chiave <= 0 Then
                statusCode = HttpStatusCode.InternalServerError
                Throw New Exception("er_recuperaNotifica_" & opNotifica.key)
            End If
            ' Only the user the notification is addressed to may mark it. Both sides are trimmed,
            ' and a missing UtenteNotifica counts as blank, so it never matches a non-blank user.
            If If(datiNotifica.UtenteNotifica, "").Trim <> If(User, "").Trim Then
                statusCode = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied")
            End If
            Dim statoInvio = datiNotifica.SendMail
            ' A notification still waiting to be mailed is switched to NonInviata. Any other mail
            ' state is passed through unchanged.
            If statoInvio = PWKernel.FunzioniPegasoWeb.SendMail.DaInviare Then statoInvio = PWKernel.FunzioniPegasoWeb.SendMail.NonInviata
            ' ModificaNotifica receives the identifying fields from the stored notification rather
            ' than from the request, plus True and the chosen mail state. A False return aborts
            ' the call and rolls back.
            If Not pegW.ModificaNotifica(connection, transaction, datiNotifica.Ditta, datiNotifica.Chiave, datiNotifica.ProgrammaOrigine, datiNotifica.DataOraNotifica, True, statoInvio, "", "") Then
                statusCode = HttpStatusCode.InternalServerError
                Throw New Exception("er_SegnaComeLettoNotifica_" & datiNotifica.Chiave)
            End If
            transaction.Commit()
            connection.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ' statusCode is still OK only when the exception came from a database call or another
            ' unexpected failure. In that case the code comes from ex.StatusCode().
            ctx.OutgoingResponse.StatusCode = If(statusCode = HttpStatusCode.OK, ex.StatusCode(), statusCode)
            If Not transaction Is Nothing Then transaction.Rollback()
            Return New GetResult(Of Boolean)(False, ex.Message)
        Finally
            ' This covers exits before the explicit Close, including a failure before the
            ' connection was opened.
            If connection.State <> ConnectionState.Closed Then connection.Close()
            Login = backupLogin
            Utility = backupUtility
        End Try
    End Function

    ''' <summary>
    ''' Marks several notifications as read with one UPDATE. The update sets LETTO and MOSTRATA to 1
    ''' and SENDMAIL to Inviata, unlike markAsRead, which keeps or downgrades the mail state.
    ''' </summary>
    Public Function markAllAsRead(opNotifica As OperazioneNotifica) As GetResult(Of Boolean) Implements IPegasoMobile.markAllAsRead
        Dim statusCode As HttpStatusCode = HttpStatusCode.OK
        Dim connection As New Odbc.OdbcConnection
        Dim transaction As Odbc.OdbcTransaction = Nothing
        Dim backupLogin = Login
        Dim backupUtility = Utility
        Try
            FunzioniWS.InterceptRequest(ctx)
            Dim User As String = GetDataFromHeaders(ctx, "pw-user")
            If User Is Nothing OrElse If(User, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If
            Login.Utente = User
            Utility = New TelnoVan.TelnoVan(Login)
            connection.ConnectionString = Login.DBAziendaString
            connection.Open()
            transaction = connection.BeginTransaction
            ' The audit columns PWDATA, PWUTENTE and PWPROGRAMMA record when and by whom the
            ' change was made.
            Dim sql As String = "UPDATE pw_notifiche SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.Exact) &
                "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            sql &= " LETTO = 1, MOSTRATA = 1, SENDMAIL = " & PWKernel.FunzioniPegasoWeb.SendMail.Inviata
            ' Only unread rows with a blank or NULL STATO that belong to the header user are
            ' touched. Keys belonging to other users, or already read, are silently skipped.
            sql &= " WHERE (STATO IS NULL OR STATO = '') AND LETTO = 0"
            sql &= " AND UTENTENOTIFICA = '" & Utility.ValidateString(User, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            Dim elencoChiavi As String = String.Join(",", opNotifica.keys)
            ' With keys {3, 7} the clause becomes "CHIAVE IN (3,7)". An empty list becomes "CHIAVE
            ' IN (NULL)", which matches no row, so the call succeeds and changes nothing.
            sql &= " AND CHIAVE IN (" & If(elencoChiavi = "", "NULL", elencoChiavi) & ")"
            Dim command As New Odbc.OdbcCommand(sql, connection, transaction)
            ' The affected row count is not checked, so zero updated rows still returns True.
            command.ExecuteNonQuery()
            transaction.Commit()
            connection.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(statusCode = HttpStatusCode.OK, ex.StatusCode(), statusCode)
            If Not transaction Is Nothing Then transaction.Rollback()
            Return New GetResult(Of Boolean)(False, ex.Message)
        Finally
            If connection.State <> ConnectionState.Closed Then connection.Close()
            Login = backupLogin
            Utility = backupUtility
        End Try
    End Function

    ''' <summary>
    ''' Read-only and without a transaction. It neither changes Login.Utente nor rebuilds Utility,
    ''' so the queries run with the Utility already set on the instance.
    ''' </summary>
    Public Function getNotification(Id As Integer, Program As String) As GetResult(Of Notifica) Implements IPegasoMobile.getNotification
        Dim statusCode As HttpStatusCode = HttpStatusCode.OK
        Dim connection As New Odbc.OdbcConnection
        Try
            FunzioniWS.InterceptRequest(ctx)
            ' This connection uses Login.DBString, not the company database. The notification
            ' itself is fetched through the RecuperaNotifica overload that takes no connection.
            connection.ConnectionString = Login.DBString
            connection.Open()
            Dim User As String = GetDataFromHeaders(ctx, "pw-user")
            If User Is Nothing OrElse If(User, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If
            ' The parameters are checked only after the connection is open. Finally closes it if
            ' they are rejected.
            If Id <= 0 OrElse If(Program, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("Parameters not set")
            End If
            Dim pegW As New PWKernel.FunzioniPegasoWeb(Login)
            Dim datiNotifica As PWKernel.FunzioniPegasoWeb.Notifica = pegW.RecuperaNotifica(Login.Azienda, Id, Program)
            If datiNotifica.Chiave <= 0 Then
                statusCode = HttpStatusCode.NotFound
                Throw New Exception("Npt found")
            End If
            ' As in markAsRead, only the addressed user may read the notification, and anyone else
            ' gets Unauthorized.
            If If(datiNotifica.UtenteNotifica, "").Trim <> If(User, "").Trim Then
                statusCode = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied")
            End If
            Dim argDict As New Dictionary(Of String, String)()
            ' The query filters on the notification's origin program, so argDict holds at most the
            ' HEX value for that one program.
            Dim sql = "SELECT PROGRAMMA, HEX FROM vl_app_argo WHERE PROGRAMMA = '" & Utility.ValidateString(datiNotifica.ProgrammaOrigine, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            Dim resDS = Utility.GetIEnumerator(connection, sql, Nothing)
            While resDS.MoveNext
                ' The ContainsKey guard keeps the first HEX when several rows share a program.
                ' Appending "" turns a NULL HEX into an empty string.
                If Not argDict.ContainsKey(resDS.Current("PROGRAMMA")) Then
                    argDict.Add(resDS.Current("PROGRAMMA"), resDS.Current("HEX") & "")
                End If
            End While
            connection.Close()
            Return New GetResult(Of Notifica)(New Notifica(datiNotifica, argDict), "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(statusCode = HttpStatusCode.OK, ex.StatusCode(), statusCode)
            Return New GetResult(Of Notifica)(Nothing, ex.Message)
        Finally
            If connection.State <> Data.ConnectionState.Closed Then connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Registers a device token for the user and application named in the headers. Adding the same
    ''' triple again succeeds without inserting a second row.
    ''' </summary>
    Public Function addToken(opToken As OperazioneToken) As GetResult(Of Boolean) Implements IPegasoMobile.addToken
        Dim statusCode As HttpStatusCode = HttpStatusCode.OK
        Dim connection As New Odbc.OdbcConnection
        Dim transaction As Odbc.OdbcTransaction = Nothing
        Dim backupLogin = Login
        Dim backupUtility = Utility
        Try
            FunzioniWS.InterceptRequest(ctx)
            Dim User As String = GetDataFromHeaders(ctx, "pw-user")
            If User Is Nothing OrElse If(User, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If
            ' The application comes from the pw-application header. Together with the user and the
            ' token it identifies a row.
            Dim Application As String = GetDataFromHeaders(ctx, "pw-application")
            If Application Is Nothing OrElse If(Application, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("Application not supported")
            End If
            If If(opToken.token, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("Token not set")
            End If
            Login.Utente = User
            Utility = New TelnoVan.TelnoVan(Login)
            connection.ConnectionString = Login.DBString
            connection.Open()
            transaction = connection.BeginTransaction

            'verifico se il record già esiste
            Dim sql = "SELECT COUNT(*) FROM an_utenti_token " &
                " WHERE APPLICAZIONE = '" & Utility.ValidateString(Application, TelnoVan.TelnoVan.MatchType.Exact) & "'" &
                " AND CODICEUTENTE = '" & Utility.ValidateString(User, TelnoVan.TelnoVan.MatchType.Exact) & "'" &
                " AND TOKEN = '" & Utility.ValidateString(opToken.token, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            ' The count and the insert run in the same transaction on the Login.DBString database.
            Dim command As New Odbc.OdbcCommand(sql, connection, transaction)
            ' An existing row with the same application, user and token skips the insert, so a
            ' repeated call still returns True.
            If command.ExecuteScalar = 0 Then
                ' The row is stored with INUSE 0, empty in-use fields and an empty STATO. Both
                ' PWDATA and DATACREAZIONE get the database's current timestamp.
                sql = "INSERT INTO an_utenti_token(" &
                    "INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, STATO, " &
                    "DATACREAZIONE, APPLICAZIONE, CODICEUTENTE, TOKEN) VALUES (" &
                    "0, '','', " &
                    "CURRENT_TIMESTAMP" &
                    ", '" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.Exact) & "'" &
                    ", '" & Login.ApplicazioneDelTab & "'" &
                    ", ''" &
                    ", CURRENT_TIMESTAMP" &
                    ", '" & Utility.ValidateString(Application, TelnoVan.TelnoVan.MatchType.Exact) & "'" &
                    ", '" & Utility.ValidateString(User, TelnoVan.TelnoVan.MatchType.Exact) & "'" &
                    ", '" & Utility.ValidateString(opToken.token, TelnoVan.TelnoVan.MatchType.Exact) & "'" &
                    " )"
                command = New Odbc.OdbcCommand(sql, connection, transaction)
                If command.ExecuteNonQuery < 0 Then Throw New Exception("er_INSERT INTO an_utenti_token " & Application & " " & User & " " & opToken.token)
            End If
            transaction.Commit()
            connection.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(statusCode = HttpStatusCode.OK, ex.StatusCode(), statusCode)
            If Not transaction Is Nothing Then transaction.Rollback()
            Return New GetResult(Of Boolean)(False, ex.Message)
        Finally
            If connection.State <> ConnectionState.Closed Then connection.Close()
            Login = backupLogin
            Utility = backupUtility
        End Try
    End Function

    ''' <summary>
    ''' Removes one registered token for the header user and application, inside a transaction that
    ''' is rolled back on any failure.
    ''' </summary>
    Public Function removeToken(opToken As OperazioneToken) As GetResult(Of Boolean) Implements IPegasoMobile.removeToken
        Dim statusCode As HttpStatusCode = HttpStatusCode.OK
        Dim connection As New Odbc.OdbcConnection
        Dim transaction As Odbc.OdbcTransaction = Nothing
        Dim backupLogin = Login
        Dim backupUtility = Utility
        Try
            FunzioniWS.InterceptRequest(ctx)
            Dim User As String = GetDataFromHeaders(ctx, "pw-user")
            If User Is Nothing OrElse If(User, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If
            Dim Application As String = GetDataFromHeaders(ctx, "pw-application")
            If Application Is Nothing OrElse If(Application, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("Application not supported")
            End If
            If If(opToken.token, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("Token not set")
            End If
            Login.Utente = User
            Utility = New TelnoVan.TelnoVan(Login)
            connection.ConnectionString = Login.DBString
            connection.Open()
            transaction = connection.BeginTransaction

            ' The three conditions identify the row by application, user and token, the same
            ' triple addToken checks before inserting.
            Dim condizione As New Collections.Specialized.StringCollection()
            condizione.Add(" APPLICAZIONE = '" & Utility.ValidateString(Application, TelnoVan.TelnoVan.MatchType.Exact) & "'")
            condizione.Add(" CODICEUTENTE = '" & Utility.ValidateString(User, TelnoVan.TelnoVan.MatchType.Exact) & "'")
            condizione.Add(" TOKEN = '" & Utility.ValidateString(opToken.token, TelnoVan.TelnoVan.MatchType.Exact) & "'")
            ' Exactly one row must be deleted. Zero rows (token not registered) or several rows
            ' fail the call and roll back, with the status taken from the exception.
            If Utility.DeleteRecord(connection, transaction, "an_utenti_token", condizione, False) <> 1 Then
                Throw New Exception("er_DeleteRecord an_utenti_token " & Application & " " & User & " " & opToken.token)
            End If
            transaction.Commit()
            connection.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(statusCode = HttpStatusCode.OK, ex.StatusCode(), statusCode)
            If Not transaction Is Nothing Then transaction.Rollback()
            Return New GetResult(Of Boolean)(False, ex.Message)
        Finally
            If connection.State <> ConnectionState.Closed Then connection.Close()
            Login = backupLogin
            Utility = backupUtility
        End Try
    End Function

    ''' <summary>
    ''' Returns an argument with its color and icon style resolved. One connection on Login.DBString
    ''' validates the request, and a second on the company database reads the data.
    ''' </summary>
    Public Function getArgument(code As String) As GetResult(Of Argomento) Implements IPegasoMobile.getArgument
        Dim statusCode As HttpStatusCode = HttpStatusCode.OK
        Dim cnMSSQL, cnMago As New Odbc.OdbcConnection
        Try
            FunzioniWS.InterceptRequest(ctx)
            cnMago.ConnectionString = Login.DBString
            cnMago.Open()
            ' ValidaRequest may return Nothing. In that case no token consistency check applies,
            ' and the header user is used as is.
            Dim mo As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(cnMago, ctx, Login)
            'recupero user da header
            Dim User As String = GetDataFromHeaders(ctx, "pw-user")
            If User Is Nothing OrElse If(User, "").Trim = "" Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If
            ' When access data is present, the header user must match its user, ignoring case. For
            ' example, "mrossi" and "MRossi" match.
            If mo IsNot Nothing AndAlso Not mo.Utente.Equals(User, StringComparison.InvariantCultureIgnoreCase) Then
                statusCode = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If
            ' With access data, the company, group and user all come from it and overwrite Login
            ' before Utility is rebuilt. Otherwise only the user is taken from the header.
            If mo IsNot Nothing Then
                Login.Azienda = mo.Azienda
                Login.Gruppo = mo.Gruppo
                Login.Utente = mo.Utente
            Else
                Login.Utente = User
            End If
            Utility = New TelnoVan.TelnoVan(Login)
            cnMSSQL.ConnectionString = Login.DBAziendaString
            cnMSSQL.Open()

            Dim funzioniTicket As New PWKernel.FunzioniTicket(Login, Nothing)
            ' RecuperaArgomento gets no transaction. A blank Codice on the result is treated as a
            ' failed retrieval and answers 500.
            Dim arg = funzioniTicket.RecuperaArgomento(cnMSSQL, Nothing, code)
            If If(arg.Codice, "").Trim = "" Then
                statusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on argument data retrieval")
            End If
            'recupero i colori
            Dim colorsDict As New Dictionary(Of Integer, String)()
            Dim sql = "SELECT CODICE, CODCOLORE FROM pw_color WHERE " & Utility.SQL_DittaStato(funzioniTicket.UsaDittaNuovo, True, "DITTA", "")
            Dim resDS = Utility.GetIEnumerator(cnMSSQL, sql, Nothing)
            If resDS Is Nothing Then
                statusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on colors retrieval")
            End If
            While resDS.MoveNext
                ' Colors are keyed by CODICE. A repeated CODICE makes Dictionary.Add throw, and
                ' the call then fails with the status taken from that exception.
                colorsDict.Add(CInt(resDS.Current("CODICE")), CType(resDS.Current("CODCOLORE"), String))
            End While
            'recupero le icone
            Dim iconsDict As New Dictionary(Of Integer, String)()
            sql = "SELECT * FROM pw_icon_big WHERE " & Utility.SQL_DittaStato(funzioniTicket.UsaDittaNuovo, True, "DITTA", "")
            resDS = Utility.GetIEnumerator(cnMSSQL, sql, Nothing)
            If resDS Is Nothing Then
                statusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on icon retrieval")
            End If
            While resDS.MoveNext
                ' Icons use CODSTILE from pw_icon_big, also keyed by CODICE, under the same
                ' company and state filter as the colors.
                iconsDict.Add(CInt(resDS.Current("CODICE")), CType(resDS.Current("CODSTILE"), String))
            End While
            cnMSSQL.Close()
            cnMago.Close()
            Dim color As String = ""
            Dim icon As String = ""
            ' Color and icon codes of zero or less mean none and leave an empty string. A positive
            ' code with no matching row also gives an empty string. For example, Colore 5 with no
            ' pw_color row 5 yields "".
            If arg.Colore > 0 Then
                If Not colorsDict.TryGetValue(arg.Colore, color) Then color = ""
            End If
            If arg.Icona > 0 Then
                If Not iconsDict.TryGetValue(arg.Icona, icon) Then icon = ""
            End If

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Argomento)(New Argomento(arg, color, icon), "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(statusCode = HttpStatusCode.OK, ex.StatusCode(), statusCode)
            Return New GetResult(Of Argomento)(Nothing, ex.Message)
        Finally
            If cnMSSQL.State <> Data.ConnectionState.Closed Then cnMSSQL.Close()
            If cnMago.State <> Data.ConnectionState.Closed Then cnMago.Close()
        End Try
    End Function
End Class
