' Access.svc, the entry point of every client: login with the app's Basic credentials, company access, token renewal, logout
Public Class AccessTests
    ''' <summary>
    ''' No Authorization header is sent: the connection check answers OK with the body "true" before
    ''' any credential is needed.
    ''' </summary>
    <Fact>
    Public Sub TestConnection()
        Dim R = Send("GET", "Access.svc/testConnection", Nothing)
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Assert.Equal("true", R.Body)
    End Sub

    <Fact>
    Public Sub LoginRefusesWrongAppCredentialsAndPassword()
        ' Right user and password but a wrong app secret in the Basic header gives 401, so the app
        ' credentials are checked on their own.
        Assert.Equal(HttpStatusCode.Unauthorized, Send("POST", "Access.svc/login", "{""username"":""pwnet"",""password"":""pwnet""}", "Authorization", Basic("basic", "no"), "pw-device", "t-acc0").Status)
        ' With the right app credentials but a wrong password, any non-OK status passes, as long
        ' as no token is handed out.
        Dim R = Send("POST", "Access.svc/login", "{""username"":""pwnet"",""password"":""wrong""}", "Authorization", Basic("basic", "basic-pw"), "pw-device", "t-acc0")
        Assert.NotEqual(HttpStatusCode.OK, R.Status)
        Assert.Null(JsonValue(R.Body, "token"))
    End Sub

    <Fact>
    Public Sub LoginAccessTokenLoginLogout()
        Try
            Dim T = MobileToken("t-acc1")
            Assert.False(String.IsNullOrEmpty(T))
            ' Headers are a flat array of name/value pairs; index 1 holds the Authorization value,
            ' which is swapped below for the renewed token.
            Dim H = {"Authorization", "Bearer " & T, "pw-device", "t-acc1", "pw-user", "pwnet"}
            Dim R = Send("POST", "Access.svc/tokenLogin", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("pwnet", JsonValue(R.Body, "username"))
            ' tokenLogin hands back a new token, and the logout must carry that one, not the
            ' first.
            Dim T2 = JsonValue(R.Body, "token")
            H(1) = "Bearer " & T2
            Assert.Equal(HttpStatusCode.OK, Send("POST", "Access.svc/logout", Nothing, H).Status)
            ' Logout deletes the token's row from pw_accessi_mobile, so the same token is refused
            ' by tokenLogin afterwards.
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM pw_accessi_mobile WHERE TOKEN = ?", T2)))
            Assert.NotEqual(HttpStatusCode.OK, Send("POST", "Access.svc/tokenLogin", Nothing, H).Status)
        Finally
            ' Deleting by device clears the rows of both logins even when an assert fails midway.
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-acc1'")
        End Try
    End Sub

    <Fact>
    Public Sub AccessEnablesTheJobListOfAPresetList()
        ' the handheld's preset lists of the company: a load onto a job, named after a comma and a space
        Sql("INSERT INTO dt_maga_list_preset (CODICE, DESCRIZIONE, TIPOLISTA, DITTA) VALUES ('TSAJC', 'Carico su commessa', 12, '01')")
        ' VALORE lists preset codes separated by a comma and a space; TSAJX has no preset row, so
        ' only TSAJC, type 12, can be enabled.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, VALORE) VALUES ('01', '', '', 'GestioneMagazzino', '', 'ABILITAZIONELISTEPRECONFIGURATE', 'TSAJX, TSAJC')")
        Try
            Dim L = Send("POST", "Access.svc/login", "{""username"":""pwnet"",""password"":""pwnet""}", "Authorization", Basic("basic", "basic-pw"), "pw-device", "t-acc3")
            Dim A = Send("POST", "Access.svc/access", "{""company"":""01"",""group"":""AMMINISTRAZIONE""}", "Authorization", "Bearer " & JsonValue(L.Body, "token"), "pw-device", "t-acc3", "pw-user", "pwnet")
            Assert.Equal(HttpStatusCode.OK, A.Status)
            Assert.Equal("true", JsonValue(A.Body, "enableLoadingJobList"))
            ' Picking stays false because no enabled preset has a picking list type.
            Assert.Equal("false", JsonValue(A.Body, "enablePickingJobList"))
        Finally
            ' The delete matches the exact value inserted, so other configuration rows of the
            ' function stay.
            Sql("DELETE FROM pw_accessi_fun WHERE FUNZIONE = 'ABILITAZIONELISTEPRECONFIGURATE' AND VALORE = 'TSAJX, TSAJC'")
            Sql("DELETE FROM dt_maga_list_preset WHERE CODICE = 'TSAJC'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-acc3'")
        End Try
    End Sub

    <Fact>
    Public Sub ChangePassword()
        Sql("DELETE FROM an_utenti WHERE CODICE = 'tsvcpwd'")
        ' The new user copies pwnet's stored password, so "pwnet" is its old password for the
        ' change below.
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME, PASSWORD, DATAPASSWORD, LINGUA, GIORNIVALIDITAPASSWORD, GRUPPOAZIENDE) SELECT 'tsvcpwd', 'tsvcpwd', 'T', 'P', PASSWORD, DATAPASSWORD, LINGUA, 0, 'GRP01' FROM an_utenti WHERE CODICE = 'pwnet'")
        Try
            Dim R = Send("POST", "Access.svc/changePassword", "{""username"":""tsvcpwd"",""oldPassword"":""pwnet"",""newPassword"":""Nuova#2026xy"",""token"":""""}", "Authorization", Basic("xauth", "xauth-pw"), "pw-user", "tsvcpwd")
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' After the change the two stored passwords must differ, proving the new password was
            ' written.
            Assert.NotEqual(Sql("SELECT PASSWORD FROM an_utenti WHERE CODICE = 'pwnet'"), Sql("SELECT PASSWORD FROM an_utenti WHERE CODICE = 'tsvcpwd'"))
        Finally
            Sql("DELETE FROM an_utenti WHERE CODICE = 'tsvcpwd'")
            ' Any password history rows the change wrote for the test user are removed too.
            Sql("DELETE FROM an_utenti_pwhist WHERE CODICE = 'tsvcpwd'")
        End Try
    End Sub
End Class
