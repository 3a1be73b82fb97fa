' Over HTTP: after changing an expired password, the OK of the "password changed" window signs the user in with the new password
Public Class PasswordScadutaConfermaRientraTests
    <Fact>
    Public Sub OkDopoCambioPasswordApreIlDesktop()
        Dim U = Sito.NuovoUtente(30)
        Try
            Dim S As New Sito
            S.Leggi("HomePage.aspx")
            S.Ajax("app=login&container=PWNETPopUpContainer&user=" & U & "&pass=pwnet&company=01&group=AMMINISTRAZIONE")
            Dim P = S.Ajax("app=login&azione=modificapassword&confermato=true&container=PWNETPopUpContainer&oldpassword=pwnet&newpassword=Nuova.Pw9&confirmpassword=Nuova.Pw9&pwdscore=4")
            Dim Ok = Regex.Match(HttpUtility.HtmlDecode(Regex.Match(P, "id=""Login_WindowInformazioni_Ok""[^>]*onclick=""([^""]+)""").Groups(1).Value), "AjaxExecute\('([^']+)'").Groups(1).Value
            Assert.StartsWith("app=login", Ok)
            Assert.Contains("HomePage.aspx?pwazione=caricaapplicazioni", S.Ajax(Ok))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub
End Class
