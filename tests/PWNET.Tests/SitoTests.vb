' One test per job of the start and the login, over HTTP against the site scripts/start.sh serves (PWNET_URL)
Public Class SitoTests
    <Fact>
    Public Sub AvvioMostraLicenzaEChiedeLogin()
        ' A new Sito has no login, so the home page shows the licence notice and the button that
        ' opens the login popup.
        Dim P = New Sito().Leggi("HomePage.aspx")
        Assert.Contains("Application not registered", P)
        Assert.Contains("AjaxExecute('app=login&container=PWNETPopUpContainer'", P)
    End Sub

    <Fact>
    Public Sub LoginScriveLaSessioneEApreIlDesktop()
        Dim U = Sito.NuovoUtente()
        Try
            ' Entra returns the login key that the following queries look up.
            Dim S As New Sito, Id = S.Entra(U)
            Assert.Equal(U, Sito.Valore("SELECT UTENTE FROM pw_user WHERE CHIAVE=?", Id))
            ' The session's first tab (TAB=0) takes the company and group of the user's only
            ' access, which is also its default.
            Assert.Equal("01/AMMINISTRAZIONE", Sito.Valore("SELECT CONCAT(AZIENDA,'/',GRUPPO) FROM pw_user_session WHERE CHIAVELOGIN=? AND TAB=0", Id))
            ' Opening the desktop with that key in the same session gets as far as the licence
            ' check.
            Assert.Contains("Application not registered", S.Leggi("default.aspx?idlogin=" & Id))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub

    <Fact>
    Public Sub LoginConSceltaDiAziendaEGruppo()
        ' Az is "T" plus 6 hex digits and Gr is "G" plus Az, so both are new on each run.
        Dim Az = "T" & Guid.NewGuid().ToString("N").Substring(0, 6), Gr = "G" & Az
        ' The new company copies company 01's database settings, so it uses the same data.
        Sito.Esegui("INSERT INTO an_aziende (CODICE,DESCRIZIONE,DB,DB2,GLOBAL,DBARCHIVIO,GRUPPO,NUMMAXSCHEDE) SELECT ?,'Azienda test',DB,DB2,GLOBAL,DBARCHIVIO,GRUPPO,NUMMAXSCHEDE FROM an_aziende WHERE CODICE='01'", Az)
        Sito.Esegui("INSERT INTO an_gruppi (CODICE,DESCRIZIONE,GRUPPOAZIENDE) VALUES (?,'Gruppo test','GRP01')", Gr)
        ' Three accesses: two groups in company 01 and one in Az, with the first as the default.
        Dim U = Sito.NuovoUtente(0, "01/AMMINISTRAZIONE,01/" & Gr & "," & Az & "/AMMINISTRAZIONE")
        Try
            Dim S As New Sito
            S.Leggi("HomePage.aspx")
            ' With no company given, the answer lists the companies to choose from, Az and 01
            ' among them.
            Dim P = S.Ajax("app=login&container=PWNETPopUpContainer&user=" & U & "&pass=pwnet&company=&group=")
            Assert.Contains("<option value=""" & Az & """>Azienda test</option>", P)
            Assert.Contains("<option value=""01"">", P)
            ' With company 01 chosen but no group, the answer offers that company's groups: Gr and
            ' AMMINISTRAZIONE.
            P = S.Ajax("app=login&container=PWNETPopUpContainer&user=" & U & "&pass=pwnet&company=01&group=")
            Assert.Contains("<option value=""" & Gr & """>Gruppo test</option>", P)
            Assert.Contains("<option value=""AMMINISTRAZIONE"">", P)
            ' With both given, the login completes, and its session records 01/Gr.
            Dim Id = S.Entra(U, "pwnet", "01", Gr)
            Assert.Equal("01/" & Gr, Sito.Valore("SELECT CONCAT(AZIENDA,'/',GRUPPO) FROM pw_user_session WHERE CHIAVELOGIN=?", Id))
        Finally
            Sito.Elimina(U)
            ' The company and group rows are deleted after the user that referred to them.
            Sito.Esegui("DELETE FROM an_aziende WHERE CODICE=?", Az)
            Sito.Esegui("DELETE FROM an_gruppi WHERE CODICE=?", Gr)
        End Try
    End Sub

    <Fact>
    Public Sub PasswordErrataRifiutata()
        Dim U = Sito.NuovoUtente()
        Try
            Dim S As New Sito
            S.Leggi("HomePage.aspx")
            ' No company or group is sent; the password alone is enough to be refused.
            Dim P = S.Ajax("app=login&container=PWNETPopUpContainer&user=" & U & "&pass=sbagliata")
            Assert.Contains("Wrong user name or password", P)
            Assert.DoesNotContain("pwazione=caricaapplicazioni", P)
            ' A refused login creates no pw_user row.
            Assert.Equal(0L, CLng(Sito.Valore("SELECT COUNT(*) FROM pw_user WHERE UTENTE=?", U)))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub

    <Fact>
    Public Sub PasswordScadutaCambiata()
        ' The user gets a 30-day password validity; measured from the stored password date, that
        ' has run out, so the login asks for the old password instead of redirecting.
        Dim U = Sito.NuovoUtente(30)
        Try
            Dim S As New Sito
            S.Leggi("HomePage.aspx")
            Dim P = S.Ajax("app=login&container=PWNETPopUpContainer&user=" & U & "&pass=pwnet&company=01&group=AMMINISTRAZIONE")
            Assert.Contains("Login_TextOldPassword", P)
            Assert.DoesNotContain("pwazione=caricaapplicazioni", P)
            ' The change is posted in the same cookie session that started the login.
            P = S.Ajax("app=login&azione=modificapassword&confermato=true&container=PWNETPopUpContainer&oldpassword=pwnet&newpassword=Nuova.Pw9&confirmpassword=Nuova.Pw9&pwdscore=4")
            Assert.Contains("Password modificata", P)
            Assert.NotEqual(Sito.Hash, Sito.Valore("SELECT PASSWORD FROM an_utenti WHERE CODICE=?", U))
            ' DATAPASSWORD is stored as a yyyyMMdd integer and becomes today's date.
            Assert.Equal(CInt(Date.Today.ToString("yyyyMMdd")), CInt(Sito.Valore("SELECT DATAPASSWORD FROM an_utenti WHERE CODICE=?", U)))
            ' A fresh Sito, with no cookies, signs in with the new password.
            Assert.NotEmpty(New Sito().Entra(U, "Nuova.Pw9", "01", "AMMINISTRAZIONE"))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub

    <Fact>
    Public Sub MessaggiIstantaneiMostraNotifica()
        Dim U = Sito.NuovoUtente()
        Try
            Dim S As New Sito
            S.Entra(U)
            ' Inserted after the login as unread and not yet shown (LETTO and MOSTRATA both 0),
            ' timed a minute in the past so that it is already due.
            Sito.Esegui("INSERT INTO pw_notifiche (DITTA,CHIAVE,PROGRAMMAORIGINE,TITOLONOTIFICA,DESCNOTIFICA,UTENTENOTIFICA,DATAORANOTIFICA,DATACREAZIONE,USERCREAZIONE,LETTO,MOSTRATA) " &
                        "SELECT '01',COALESCE(MAX(CHIAVE),0)+1,'PWNETTEST','Avviso di prova','Testo di prova',?,NOW() - INTERVAL 1 MINUTE,NOW(),?,0,0 FROM pw_notifiche", U, U)
            Dim P = S.Ajax("app=controllamessaggiistantanei&containermessaggi=ContainerMessaggiIstantanei&gruppoazienda=GRP01&utente=" & U & "&gruppo=AMMINISTRAZIONE&azienda=01")
            Assert.Contains("ControllaMessaggiIstantanei_ScriviMessaggio('ContainerMessaggiIstantanei',0,'Avviso di prova'", P)
            ' Drawing the message marks it as shown.
            Assert.Equal(1, CInt(Sito.Valore("SELECT MOSTRATA FROM pw_notifiche WHERE UTENTENOTIFICA=?", U)))
            ' A second poll draws nothing, so each notification is shown once.
            Assert.DoesNotContain("ScriviMessaggio", S.Ajax("app=controllamessaggiistantanei&containermessaggi=ContainerMessaggiIstantanei&gruppoazienda=GRP01&utente=" & U & "&gruppo=AMMINISTRAZIONE&azienda=01"))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub

    <Fact>
    Public Sub HeaderBrowserTabEUscita()
        Dim U = Sito.NuovoUtente()
        Try
            Dim S As New Sito, Id = S.Entra(U)
            ' Initialising the tabs draws tab 0 as selected, with the exit link to Chiusura.aspx.
            Dim P = S.Ajax("app=headerbrowser&azione=inizializzatab&url=&titolo=&descrizione=&icona=&azienda=01&gruppo=AMMINISTRAZIONE")
            Assert.Contains("TabBrowser TabBrowserSelezionato", P)
            Assert.Contains("Chiusura.aspx", P)
            P = S.Ajax("app=headerbrowser&azione=nuovatab&url=" & Uri.EscapeDataString("default.aspx?app=GestioneEtichette&page=4"))
            Assert.Matches("ApriTab\(1,'default\.aspx\?app=GestioneEtichette(&|\\u0026)page=4(&|\\u0026)idlogin=" & Id, P)
            Assert.Equal("GestioneEtichette", Sito.Valore("SELECT APPLICAZIONE FROM pw_user_session WHERE CHIAVELOGIN=? AND TAB=1", Id))
            S.Ajax("app=headerbrowser&azione=chiuditab&tabselezionato=1")
            ' Closing tab 1 leaves only tab 0's session row.
            Assert.Equal(1L, CLng(Sito.Valore("SELECT COUNT(*) FROM pw_user_session WHERE CHIAVELOGIN=?", Id)))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub

    <Fact>
    Public Sub FileViewerMostraIlFileCifrato()
        ' The temp file name carries a new GUID, so runs never share it.
        Dim U = Sito.NuovoUtente(), F = Path.Combine(Path.GetTempPath(), "pwnet_fv_" & Guid.NewGuid().ToString("N") & ".txt")
        Try
            File.WriteAllText(F, "contenuto di prova")
            Dim S As New Sito
            S.Entra(U)
            ' FileViewer receives the path encrypted with TelnoVan's CryptData and escaped for the
            ' query.
            Dim Cifrato = New TelnoVan.TelnoVan().CryptData(F)
            Assert.Equal("contenuto di prova", S.Leggi("FileViewer.aspx?mime=download&file=" & Uri.EscapeDataString(Cifrato)))
            ' Intestazioni still holds the headers of the FileViewer response, since that was the
            ' latest Leggi.
            Assert.Contains("attachment;filename=" & Path.GetFileName(F), S.Intestazioni("Content-Disposition"))
        Finally
            File.Delete(F)
            Sito.Elimina(U)
        End Try
    End Sub

    <Fact>
    Public Sub LogoutChiudeLaSessione()
        Dim U = Sito.NuovoUtente()
        Try
            Dim S As New Sito, Id = S.Entra(U)
            Assert.Equal(1L, CLng(Sito.Valore("SELECT COUNT(*) FROM pw_user_session WHERE CHIAVELOGIN=?", Id)))
            ' A plain GET of the exit page shows its confirm button and by itself removes the
            ' login row and every session row for that key.
            Assert.Contains("ButtonConfermaChiusura", S.Leggi("Chiusura.aspx"))
            Assert.Equal(0L, CLng(Sito.Valore("SELECT COUNT(*) FROM pw_user WHERE CHIAVE=?", Id)))
            Assert.Equal(0L, CLng(Sito.Valore("SELECT COUNT(*) FROM pw_user_session WHERE CHIAVELOGIN=?", Id)))
        Finally
            Sito.Elimina(U)
        End Try
    End Sub

    <Fact>
    Public Sub FineSessioneRichiedeNuovoLogin()
        Dim U = Sito.NuovoUtente()
        Try
            Dim S As New Sito
            S.Entra(U)
            S.Leggi("Chiusura.aspx")
            ' After the exit, the same cookies no longer get any tabs drawn.
            Assert.DoesNotContain("TabBrowser", S.Ajax("app=headerbrowser&azione=inizializzatab"))
            Dim P = S.Leggi("HomePage.aspx")
            Assert.Contains("AjaxExecute('app=login&container=PWNETPopUpContainer'", P)
            ' The home page shows the login again and does not draw the first tab's browser div.
            Assert.DoesNotContain("Browser_Div_0", P)
        Finally
            Sito.Elimina(U)
        End Try
    End Sub
End Class
