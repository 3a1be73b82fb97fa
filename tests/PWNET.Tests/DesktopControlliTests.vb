' The desktop's tab deletion (behind the licence, hosted as Default.aspx hosts it), and over HTTP on the started site
' the password change's messages at login and 020's date picker as its calendar button calls it.
Public Class DesktopControlliTests
    ' Desktop as its markup makes it (AutoEventWireup false) with the test login put in the session before its Page_Load reads it.
    Private Class Scrivania : Inherits PWNET.Desktop
        ''' <summary>
        ''' Set through With on every new instance, so each simulated request runs on a fresh page
        ''' that carries the login.
        ''' </summary>
        Public Accesso As StrutturaLogin
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property
        Protected Overrides Sub OnLoad(e As EventArgs)
            Session("PWLOGIN") = Accesso
            MyBase.OnLoad(e)
        End Sub
    End Class

    <Fact>
    Public Sub NewTabAfterADeletionIsEmpty()
        ' U is "e" plus 9 hex characters of a new Guid, so each run gets its own user and rows
        ' left by another run cannot collide. App prefixes it with "TE", e.g. "e1a2b3c4d5" gives
        ' "TEe1a2b3c4d5".
        Dim U = "e" & Guid.NewGuid.ToString("N").Substring(0, 9), App = "TE" & U
        ' The dictionary files are copied from the repository's 017_PWNET sources only when the
        ' folder is missing under Host.Root. A folder that already exists is left untouched.
        Dim D = Path.Combine(Host.Root, "Dictionary")
        If Not Directory.Exists(D) Then
            Directory.CreateDirectory(D)
            For Each F In Directory.GetFiles(Path.Combine(Repo, "017_PWNET", "src", "Dictionary")) : File.Copy(F, Path.Combine(D, Path.GetFileName(F))) : Next
        End If
        Dim L = Login() : L.Utente = U
        ' Every call builds a new Scrivania with the fixed containers C1 and C2, so no page state
        ' carries from one action to the next. Only the database links them.
        Dim Desktop = Function(Q As String) HttpUtility.HtmlDecode(Schermo(New Scrivania With {.Accesso = L}, "app=pwnetdesktop&container1=C1&container2=C2&" & Q))
        ' The description row gives the application a URL on page 3, which the desktop link must
        ' reproduce. The access row enables it for this user, group AMMINISTRAZIONE and company
        ' '01'.
        Sql("INSERT INTO an_app_desc (PROGRAMMA,MODULO,LINGUA,VALORE,ICONA,URL,ARGOMENTO) VALUES (?,'','IT','Applicazione di prova','Fatture',?,'')", App, "Default.aspx?app=" & App & "&page=3")
        Sql("INSERT INTO pw_accessi_mod (AZIENDA,GRUPPO,UTENTE,PROGRAMMA,MODULO,ABILITATO) VALUES ('01','AMMINISTRAZIONE',?,?,'','true')", U, App)
        Try
            Desktop("azione=aggiungitab&valore=Vendite&colonne=6&righe=3")
            ' U is fresh, so the tab that aggiungitab just wrote is the user's only tab and this
            ' scalar read returns its key.
            Dim Tab = CInt(Sql("SELECT CHIAVE FROM pw_dashboard_tab WHERE UTENTE=?", U))
            Sql("INSERT INTO pw_dashboard_gri (CHIAVETAB,COORDINATA,DIMENSIONE,TIPOOGGETTO,OGGETTO,PAGINAAPPLICAZIONE,DITTA) VALUES (?,'0,0','1,1','link',?,'3','01')", Tab, App)
            Sql("INSERT INTO pw_dashboard_icon (CHIAVE,ORDINE,CHIAVETAB,PROGRAMMA,DITTA) SELECT COALESCE(MAX(CHIAVE),0)+1,0,?,?,'01' FROM pw_dashboard_icon", Tab, App)
            ' Confirming the link shows before the deletion means the DoesNotContain at the end
            ' proves the deletion, not a link that never appeared.
            Assert.Contains("Default.aspx?app=" & App & "&page=3", Desktop("azione=mostradesktop&tabselezionato=" & Tab))
            Desktop("azione=eliminatab&chiave=" & Tab)
            Desktop("azione=aggiungitab&valore=Acquisti&colonne=6&righe=3")
            ' The new tab is expected to reuse the deleted key. Any grid or icon row left by the
            ' old tab would then belong to the new one, which the next two checks rule out.
            Assert.Equal(Tab, CInt(Sql("SELECT CHIAVE FROM pw_dashboard_tab WHERE UTENTE=? AND DESCRIZIONE='Acquisti'", U))) ' the deleted tab's key
            Assert.Equal(0L, CLng(Sql("SELECT (SELECT COUNT(*) FROM pw_dashboard_gri WHERE CHIAVETAB=?) + (SELECT COUNT(*) FROM pw_dashboard_icon WHERE CHIAVETAB=?)", Tab, Tab)))
            Assert.DoesNotContain("app=" & App, Desktop("azione=mostradesktop&tabselezionato=" & Tab))
        Finally
            ' Child rows are deleted through the user's tabs before the tabs themselves, because
            ' the subquery needs the tab rows still present.
            For Each T In {"pw_dashboard_gri", "pw_dashboard_icon"} : Sql("DELETE FROM " & T & " WHERE CHIAVETAB IN (SELECT CHIAVE FROM pw_dashboard_tab WHERE UTENTE=?)", U) : Next
            Sql("DELETE FROM pw_dashboard_tab WHERE UTENTE=?", U) : Sql("DELETE FROM pw_accessi_mod WHERE UTENTE=?", U) : Sql("DELETE FROM an_app_desc WHERE PROGRAMMA=?", App)
        End Try
    End Sub

    ' An expired password: the change window says what is missing or wrong in the words of the check that fails.
    <Fact>
    Public Sub PasswordChangeSaysWhatItChecks()
        Dim U = Sito.NuovoUtente(30)
        Try
            Dim S As New Sito
            S.Leggi("HomePage.aspx")
            ' Logging in with an expired password makes the answer the change window, recognised
            ' here by its old-password field.
            Assert.Contains("Login_TextOldPassword", S.Ajax("app=login&container=PWNETPopUpContainer&user=" & U & "&pass=pwnet&company=01&group=AMMINISTRAZIONE"))
            ' Every attempt repeats the old password, confermato=true and pwdscore=4. Only the new
            ' and confirm values vary, so each message is tied to one failing check.
            Dim Cambia = Function(Nuova As String, Conferma As String) S.Ajax("app=login&azione=modificapassword&confermato=true&container=PWNETPopUpContainer&oldpassword=pwnet&newpassword=" & Nuova & "&confirmpassword=" & Conferma & "&pwdscore=4")
            ' Both empty: the first check, on the new password, is the one reported.
            Assert.Contains("Inserisci la nuova password", Cambia("", ""))
            Assert.Contains("Inserisci la conferma della nuova password", Cambia("Nuova.Pw9", ""))
            ' Two different values: the mismatch message.
            Assert.Contains("La conferma deve coincidere con la nuova password, che deve essere diversa dalla vecchia", Cambia("Nuova.Pw9", "Altra.Pw9"))
            ' After three rejected attempts the stored value still equals Sito.Hash, so none of
            ' the failures changed the password.
            Assert.Equal(Sito.Hash, Sito.Valore("SELECT PASSWORD FROM an_utenti WHERE CODICE=?", U))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub

    <Fact>
    Public Sub DatePickerAnswersTheCalendarButton()
        Dim U = Sito.NuovoUtente()
        Try
            Dim S As New Sito, Id = S.Entra(U)
            Dim P = S.Ajax("app=SelezionaData&pwfactory=01&loginid=" & Id & "&sessionid=" & Id & "_0&id=Dt&container=DP&selectedyear=2024&selectedmonth=3&selectedday=5&year=2024&month=3&day=5&evonchange=")
            ' The error text is checked first so that a failed load is told apart from a picker
            ' drawn without its month list.
            Assert.DoesNotContain("Error loading application!", P)
            Assert.Contains("id=""Dt_MonthList""", P)
            ' The id and container passed in come back in the decoded markup, so the picker's own
            ' follow-up requests address the same field and container.
            Assert.Contains("&id=Dt&container=DP", HttpUtility.HtmlDecode(P))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub
End Class
