' Access.svc/forgottenPassword over HTTP on the started site: the request is stored and the reset mail, written from the shipped
' PW_RESET_PSW_MAIL template in the user's language, goes to the SMTP server the template names (127.0.0.1, port 25), here the test's own receiver; the
' token its link carries (web.config URL_RESET_PASSWORD with t=) is the one resetPasswordInfo and resetPassword then take
Public Class ResetPasswordMailTests
    <Fact>
    Public Sub ForgottenPasswordMailsTheTokenThatResetsIt()
        Dim H = {"Authorization", Basic("basicnorole", "basicnorole-pw")}
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME, PASSWORD, DATAPASSWORD, LINGUA, GIORNIVALIDITAPASSWORD, GRUPPOAZIENDE, EMAIL) SELECT 'tsrpm', 'tsrpm', 'Rosa', 'Reset', PASSWORD, DATAPASSWORD, LINGUA, 0, 'GRP01', 'rosa.reset@example.com' FROM an_utenti WHERE CODICE = 'pwnet'")
        Dim Server As New Sockets.TcpListener(IPAddress.Loopback, 25)
        Server.Start()
        Try
            Dim Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            Dim R = Send("POST", "Access.svc/forgottenPassword", "{""user"":""tsrpm"",""origin"":""PEGASOAPP""}", H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no mail reached the SMTP server")
            Assert.Contains("RCPT TO:<rosa.reset@example.com>", Posta.Result)
            Assert.Contains("Subject: Pegaso App: reimposta la tua password", Posta.Result) ' the user's language (IT) has its words (errors.it)
            Dim Link = Text.RegularExpressions.Regex.Match(Posta.Result, "href=""(?<u>[^""]+)""").Groups("u").Value
            Assert.StartsWith("http://127.0.0.1:8080/resetPassword?t=", Link)
            Dim Token = Link.Substring(Link.IndexOf("?t=") + 3)
            Assert.Equal(Sql("SELECT TOKEN FROM pw_user_pswreset WHERE UTENTE = 'tsrpm'"), Token)
            R = Send("GET", "Access.svc/resetPasswordInfo?token=" & Token, Nothing, H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Equal("tsrpm", JsonValue(R.Body, "code"))
            R = Send("POST", "Access.svc/resetPassword", "{""token"":""" & Token & """,""newPassword"":""Nuova#Pw2026r""}", H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.NotEqual(Sql("SELECT PASSWORD FROM an_utenti WHERE CODICE = 'pwnet'"), Sql("SELECT PASSWORD FROM an_utenti WHERE CODICE = 'tsrpm'"))
        Finally
            Server.Stop()
            Sql("DELETE FROM pw_user_pswreset WHERE UTENTE = 'tsrpm'")
            Sql("DELETE FROM an_utenti_pwhist WHERE CODICE = 'tsrpm'")
            Sql("DELETE FROM an_utenti WHERE CODICE = 'tsrpm'")
        End Try
    End Sub
End Class
