' Access.svc/GetLogin over HTTP on the started site: the sign-in of the older apps answers the session it opens and the user's name
Public Class AccessoGetLoginTests
    <Fact>
    Public Sub GetLoginAnswersTheUsersName()
        Dim R = Send("GET", "Access.svc/GetLogin?User=pwnet&Password=pwnet&Azienda=01", Nothing, "Authorization", Basic("basic", "basic-pw"))
        Try
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("pwnet", JsonValue(R.Body, "UserCode"))
            Assert.Equal("Utente PWNET", JsonValue(R.Body, "UserDescription"))
        Finally
            Sql("DELETE FROM pw_user WHERE CHIAVE = ?", If(JsonValue(R.Body, "IDLogin"), ""))
        End Try
    End Sub
End Class
