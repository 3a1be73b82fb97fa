' 001 pro-forma card (page 9) of a pro-forma that another session holds in edit mode: the view's toolbar offers, in place of
' the edit button, the notice that names the user of that session.
Public Class ProformaElementoInUsoTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' The other session is tab 0 of login L2 of user pwnet ("Utente PWNET"), as the sign-in records it.
    <Fact>
    Public Sub NoticeNamesTheUserEditingTheProforma()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Sql("INSERT INTO pw_user_session (CHIAVE, CHIAVELOGIN, TAB, UTENTE, AZIENDA, GRUPPO, APPLICAZIONE) VALUES ('L2_0', 'L2', 0, 'pwnet', '01', 'AMMINISTRAZIONE', 'GestioneFattureVendita')")
        Try
            Altri("PreparaRigaDDT")
            Dim Carica = App & "9&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & CInt(Altri("NuovaProforma", L, "PFA-0721"))
            Dim Altra = CType(Altri("LoginAltri"), StrutturaLogin)
            Altra.IDLogin = "L2" : Altra.SessionID = "L2_0"
            Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Clic(Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Carica, Altra), {"azione=passamodalitamodifica&"}), Altra)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Carica, L)
            ' The page holds no key of the other session: the button carries it sealed to this browser session.
            Assert.DoesNotContain("L2_0", Html)
            Dim Q = Clic(Html, {"azione=informazionirecordlock&", "usercode="})
            ' The screen of the page the button posts to (an_app_conf: 2 rows to invoice, 10 pro-forma operations).
            Dim Schermata As Control = If(Q.Contains("&page=10&"), New GestioneFattureVendita.OperazioniFattureProforma, CType(New GestioneFattureVendita.IngressoAreaTransitoRigheFattura, Control))
            Dim Avviso = HttpUtility.HtmlDecode(Schermo(Schermata, Q, L, True))
            Assert.True(Avviso.Contains("Elemento in uso dall'utente Utente PWNET"), Q & vbLf & Avviso & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_user_session WHERE CHIAVE='L2_0'") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub

    ' The search list (page 8) of the same pro-forma: the row's lock icon carries no key of the other session, and the notice of
    ' page 3 it opens names the user of that session.
    <Fact>
    Public Sub ListLockNamesTheUserEditingTheProforma()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Sql("INSERT INTO pw_user_session (CHIAVE, CHIAVELOGIN, TAB, UTENTE, AZIENDA, GRUPPO, APPLICAZIONE) VALUES ('L2_0', 'L2', 0, 'pwnet', '01', 'AMMINISTRAZIONE', 'GestioneFattureVendita')")
        Try
            Altri("PreparaRigaDDT")
            Dim Carica = App & "9&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & CInt(Altri("NuovaProforma", L, "PFA-0722"))
            Dim Altra = CType(Altri("LoginAltri"), StrutturaLogin)
            Altra.IDLogin = "L2" : Altra.SessionID = "L2_0"
            Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Clic(Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Carica, Altra), {"azione=passamodalitamodifica&"}), Altra)
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFattureProforma, App & "8&azione=showtable&container1=C1&container2=C2&container3=C3", L)
            Assert.DoesNotContain("L2_0", Html)
            Dim Avviso = HttpUtility.HtmlDecode(Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=informazionirecordlock&", "usercode="}), L, True))
            Assert.True(Avviso.Contains("Elemento in uso dall'utente Utente PWNET"), Html & vbLf & Avviso & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_user_session WHERE CHIAVE='L2_0'") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub
End Class
