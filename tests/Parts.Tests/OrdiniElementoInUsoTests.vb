' 006 production-order card (page 6) of an order that another session holds in edit mode: the view's toolbar offers, in place of
' the edit button, the notice of page 2 that names the user of that session.
Public Class OrdiniElementoInUsoTests
    Implements IDisposable
    Private Const App = "app=GestioneOrdiniProduzione&page="
    Private ReadOnly Base As New OrdiniVersamentiTests

    ' The other session, tab 0 of login L2 of user pwnet ("Utente PWNET"), as the sign-in records it.
    Sub New()
        Sql("INSERT INTO pw_user_session (CHIAVE, CHIAVELOGIN, TAB, UTENTE, AZIENDA, GRUPPO, APPLICAZIONE) VALUES ('L2_0', 'L2', 0, 'pwnet', '01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_user_session WHERE CHIAVE='L2_0'")
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub NoticeNamesTheUserEditingTheOrder()
        Dim K = CInt(GetType(OrdiniVersamentiTests).GetMethod("Ordine", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {"990014"}))
        Dim Carica = App & "6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiaveordine=" & K
        Dim Altra = Login()
        Altra.IDLogin = "L2" : Altra.SessionID = "L2_0"
        Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Clic(Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Carica, Altra), {"azione=passamodalitamodifica&"}), Altra)
        Dim Html = Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Carica)
        ' The page holds no key of the other session: the button carries it sealed to this browser session.
        Assert.DoesNotContain("L2_0", Html)
        Dim Avviso = HttpUtility.HtmlDecode(Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, {"azione=informazionirecordlock&", "usercode="})))
        Assert.True(Avviso.Contains("Elemento in uso dall'utente Utente PWNET per motivi di sicurezza"), Html & Avviso & Log())
    End Sub
End Class
