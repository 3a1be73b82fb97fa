' The 003 operations the app and the handheld reach, over HTTP on the started site: a manager's access approval, a password reset,
' the complaint portal's products, a serialized picking list, the permit lists; each test makes and removes its own rows
Public Class ServiziAppPalmareTests
    ' An app whose access a manager approves (TIPOFLUSSO 1): the confirmed user names the manager (requireApproval), whose app
    ' configuration is on file; the approval mail goes to the manager from the site's sender, the request waits for the manager,
    ' and resendAccessApproval mails the manager again.
    <Fact>
    Public Sub ManagerApprovalRequestedAndResent()
        ' TIPOFLUSSO 1 is the manager-approval flow that this test exercises. The code TSWAPP is
        ' reused as the pw-application header in Dati and as the key the cleanup deletes requests
        ' by.
        Sql("INSERT INTO pw_app_info (CODICE, DESCRIZIONE, TIPOFLUSSO) VALUES ('TSWAPP', 'App dei test', 1)")
        ' RESPONSABILE must be the same address that is later posted to requireApproval. The
        ' cleanup finds this row again by that address.
        Sql("INSERT INTO an_mobile_configurazioni (RESPONSABILE, APIURL, MOBILEURL, LUNGHEZZALOTTO) VALUES ('capo.sw@example.com', 'http://127.0.0.1:8080/', 'http://127.0.0.1:8080/', 8)")
        ' Header names and values alternate in one flat array. Each request puts its Authorization
        ' pair first and then appends these, so every call addresses the same user, device and
        ' app.
        Dim Dati = {"pw-email", "luca.sw@example.com", "pw-device", "t-sw1", "pw-application", "TSWAPP"}
        ' Listening on loopback port 25 lets the mails the site sends arrive here. The port must
        ' be free, and Start must run before the first request that sends a mail.
        Dim Server As New Sockets.TcpListener(IPAddress.Loopback, 25)
        Server.Start()
        Try
            ' The receiver task starts before the request that triggers the mail, so a connection
            ' is already being awaited when the site sends. Its result is the received text that
            ' the assertions search.
            Dim Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            ' The email and deviceId in the body repeat the pw-email and pw-device headers in
            ' Dati.
            Dim R = Send("POST", "Access.svc/requireAccess", "{""name"":""Luca"",""surname"":""Neri"",""email"":""luca.sw@example.com"",""deviceId"":""t-sw1"",""model"":""Tablet"",""brand"":""Prova"",""application"":""TSWAPP""}", {"Authorization", Basic("standalone", "standalone-pw")}.Concat(Dati).ToArray())
            ' Passing R.Body as the message shows the server's reply whenever the status is not
            ' OK.
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' Wait returns False after 30 seconds without a mail, so the test fails with a message
            ' instead of hanging.
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no confirmation mail")
            ' The named group u captures the URL between the quotes of the first href in the
            ' received text.
            Dim Link = Text.RegularExpressions.Regex.Match(Posta.Result, "href=""(?<u>[^""]+)""").Groups("u").Value
            ' The link is absolute. Removing Base.Length characters from its start leaves the path
            ' Send expects, which holds only if the link begins with Base. The user is confirmed
            ' here, before requireApproval.
            Assert.Equal(HttpStatusCode.OK, Send("GET", Link.Substring(Base.Length), Nothing, "Authorization", Basic("sysauth", "sysauth-pw")).Status)
            ' A new receiver task is started before each request that should send a mail, since
            ' the previous task has already completed with its result.
            Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            ' The posted email is the manager's and matches RESPONSABILE in the configuration row
            ' inserted above.
            R = Send("POST", "Access.svc/requireApproval", "{""email"":""capo.sw@example.com""}", {"Authorization", Basic("xauth", "xauth-pw")}.Concat(Dati).ToArray())
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no approval mail")
            Assert.Contains("MAIL FROM:<pwnet@localhost>", Posta.Result)
            Assert.Contains("RCPT TO:<capo.sw@example.com>", Posta.Result)
            ' The subject puts the surname first: name Luca and surname Neri give "Neri Luca".
            Assert.Contains("Subject: Neri Luca - Richiesta accesso Pegaso", Posta.Result)
            R = Send("GET", "Access.svc/accessRequest", Nothing, {"Authorization", Basic("standalone", "standalone-pw")}.Concat(Dati).ToArray())
            ' accessRequest reads back the request's status under the same Dati headers.
            Assert.Equal("WAIT_MANAGER_APPROVAL", JsonValue(R.Body, "status"))
            Posta = Task.Run(Function() ConfermaAccessoMailTests.Ricevi(Server))
            ' resendAccessApproval takes no body; the user, device and app come only from the Dati
            ' headers.
            R = Send("POST", "Access.svc/resendAccessApproval", Nothing, {"Authorization", Basic("basic", "basic-pw")}.Concat(Dati).ToArray())
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.True(Posta.Wait(TimeSpan.FromSeconds(30)), "no resent approval mail")
            Assert.Contains("RCPT TO:<capo.sw@example.com>", Posta.Result)
        Finally
            ' The listener is stopped first, so port 25 is freed even when an assertion failed.
            ' Each row is deleted by the test's own codes, so other rows are left alone.
            Server.Stop()
            Sql("DELETE FROM dt_mobile_richieste WHERE APPLICAZIONE = 'TSWAPP'")
            Sql("DELETE FROM an_mobile_utenti WHERE EMAIL = 'luca.sw@example.com'")
            Sql("DELETE FROM an_mobile_dispositivi WHERE ID = 't-sw1'")
            Sql("DELETE FROM an_mobile_configurazioni WHERE RESPONSABILE = 'capo.sw@example.com'")
            Sql("DELETE FROM pw_app_info WHERE CODICE = 'TSWAPP'")
        End Try
    End Sub

    ' The complaint portal's products go out under their contract's names, with the full description ("desc").
    <Fact>
    Public Sub ComplaintPortalProductsUnderTheirContractNames()
        ' TIPOELEMENTO 1 links pwnet, the user sent in pw-user, to element TSWK. TSWK is the same
        ' code as the delivery row's CLIENTEFATTURAZIONE.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TSWK')")
        ' The expected desc is code, " - " and DESCRIZIONE: TSWA1 and Valvola give "TSWA1 -
        ' Valvola".
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSWA1', 'Valvola', 'PZ', '01', NOW())")
        ' CHIAVEDDT 990971 is the value passed as kddt in the query, and the cleanup deletes by
        ' it.
        Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, QUANTITA, CLIENTEFATTURAZIONE, DITTA) VALUES (990971, 'TSWB1', 20261210, 'TSWA1', 4, 'TSWK', '01')")
        Try
            ' The query TSWA is a prefix of TSWA1. The bearer token and pw-device both name device
            ' t-sw2, whose pw_accessi_mobile rows the cleanup removes.
            Dim R = Send("GET", "PegasoMobile.svc/complaints/products?query=TSWA&az=01&kddt=990971&kord=-1&kfat=0", Nothing, "Authorization", "Bearer " & MobileToken("t-sw2"), "pw-device", "t-sw2", "pw-user", "pwnet")
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Equal("TSWA1", JsonValue(R.Body, "key"))
            Assert.Equal("TSWA1 - Valvola", JsonValue(R.Body, "desc"))
        Finally
            Sql("DELETE FROM dt_ddtven_rows WHERE CHIAVEDDT = 990971")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSWA1'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEELEMENTO = 'TSWK'")
            ' Rows left in pw_accessi_mobile for the token's device are removed by the device
            ' code.
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-sw2'")
        End Try
    End Sub

    ' A password reset request on file (as forgottenPassword stores it): its link's token reads the request back under the contract's
    ' names, the new password posted with it replaces the user's, and an unknown token is not found.
    <Fact>
    Public Sub PasswordResetThroughItsToken()
        ' H is the complete header list here: one Authorization name/value pair.
        Dim H = {"Authorization", Basic("basicnorole", "basicnorole-pw")}
        ' The new user copies pwnet's PASSWORD, DATAPASSWORD and LINGUA, so both start with the
        ' same stored password. The last assertion relies on this: after the reset the two must
        ' differ.
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME, PASSWORD, DATAPASSWORD, LINGUA, GIORNIVALIDITAPASSWORD, GRUPPOAZIENDE, EMAIL) SELECT 'tswrst', 'tswrst', 'Rita', 'Reset', PASSWORD, DATAPASSWORD, LINGUA, 0, 'GRP01', 'rita@example.com' FROM an_utenti WHERE CODICE = 'pwnet'")
        ' The token expires one hour after insertion, so it is still valid while the test runs.
        Sql("INSERT INTO pw_user_pswreset (UTENTE, MAIL, PROVENIENZA, TOKEN, DATASCADENZA, DATACREAZIONE, SEQUENZA) VALUES ('tswrst', 'rita@example.com', 'PEGASOAPP', 'tswtok1', NOW() + INTERVAL 1 HOUR, NOW(), 0)")
        Try
            ' An unknown token must give NotFound, checked before the valid token is used.
            Assert.Equal(HttpStatusCode.NotFound, Send("GET", "Access.svc/resetPasswordInfo?token=tswnone", Nothing, H).Status)
            Dim R = Send("GET", "Access.svc/resetPasswordInfo?token=tswtok1", Nothing, H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Equal("tswrst", JsonValue(R.Body, "code"))
            Assert.Equal("PEGASOAPP", JsonValue(R.Body, "origin"))
            ' Posting with an unknown token must also give NotFound, and it comes before the real
            ' reset.
            Assert.Equal(HttpStatusCode.NotFound, Send("POST", "Access.svc/resetPassword", "{""token"":""tswnone"",""newPassword"":""Nuova#Pw2026x""}", H).Status)
            R = Send("POST", "Access.svc/resetPassword", "{""token"":""tswtok1"",""newPassword"":""Nuova#Pw2026x""}", H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' Because tswrst started with pwnet's stored value, a difference shows that the reset
            ' wrote a new password. The stored value itself is not checked.
            Assert.NotEqual(Sql("SELECT PASSWORD FROM an_utenti WHERE CODICE = 'pwnet'"), Sql("SELECT PASSWORD FROM an_utenti WHERE CODICE = 'tswrst'"))
        Finally
            Sql("DELETE FROM pw_user_pswreset WHERE UTENTE = 'tswrst'")
            ' Any password-history rows left for the user are removed before the user itself.
            Sql("DELETE FROM an_utenti_pwhist WHERE CODICE = 'tswrst'")
            Sql("DELETE FROM an_utenti WHERE CODICE = 'tswrst'")
        End Try
    End Sub

    ' The handheld's picking list sent serialized (WarehousePicking.svc SendPickingList_STR) is stored as the plain one is.
    <Fact>
    Public Sub HandheldSendsSerializedPickingList()
        ' This is master data for the list. Warehouse TSWSM has LETTORE '1' and UBICAZIONI
        ' 'false', and it has two sites.
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TSWSP1', 'Prodotto lista', 'NR', '01', CURRENT_TIMESTAMP)")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, LETTORE, UBICAZIONI, DITTA) VALUES ('TSWSM', 'Magazzino palmare', '1', 'false', '01')")
        Sql("INSERT INTO an_maga_ubi (CODICE, DESCRIZIONE, DITTA) VALUES ('TSWSU1', 'Ubicazione 1', '01'), ('TSWSU2', 'Ubicazione 2', '01')")
        ' There are 7 pieces on hand at TSWSU1, more than the 2 the list withdraws from there.
        Sql("INSERT INTO dt_maga_ubi_gia (MAGAZZINO, UBICAZIONE, PRODOTTO, QUANTITA, DITTA) VALUES ('TSWSM', 'TSWSU1', 'TSWSP1', 7, '01')")
        ' The preset code TSWSC is also its CODICECONTATORE, and it equals the list's
        ' ConfigurationCode. The cleanup removes the pw_contatori row by that code.
        Sql("INSERT INTO dt_maga_list_preset (CODICE, DESCRIZIONE, MAGAZZINOORIGINE, MAGAZZINODESTINAZIONE, CODICECONTATORE, DITTA) VALUES ('TSWSC', 'Liste palmare', 'TSWSM', 'TSWSM', 'TSWSC', '01')")
        ' The LISTEMAGAZZINO code row uses the same TSWSC code as the preset.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, VALORI, CONDIZIONE) VALUES ('01', 'LISTEMAGAZZINO', 'TSWSC', 1, 'Liste palmare', 'SN', 'TSWSC', '')")
        ' The list's quotes are already escaped as \" (VB writes \"" for that). When the text is
        ' wrapped in quotes at the post, the body becomes one JSON string holding the whole list.
        ' The single row completes 2 of 2, withdrawn from TSWSU1 to TSWSU2.
        Dim Lista = "{\""Key\"":0,\""Description\"":\""Lista serializzata\"",\""Type\"":0,\""OriginWarehouse\"":\""TSWSM\"",\""DestinationWarehouse\"":\""TSWSM\"",\""User\"":\""pwnet\"",\""Entity\"":\""\"",\""ConfigurationCode\"":\""TSWSC\""," &
            "\""RowsList\"":[{\""Key\"":0,\""ProductCode\"":\""TSWSP1\"",\""UnitOfMeasure\"":\""NR\"",\""Quantity\"":2,\""CompletedQuantity\"":2,\""OriginWarehouse\"":\""TSWSM\"",\""DestinationWarehouse\"":\""TSWSM\""," &
            "\""WithdrawalsList\"":[{\""WDate\"":\""20261214\"",\""Quantity\"":2,\""OriginSite\"":\""TSWSU1\"",\""DestinationSite\"":\""TSWSU2\"",\""LotNumber\"":\""\""}]}]}"
        Try
            ' Lista is wrapped in quotes, so the body is a JSON string literal and not an object.
            Dim R = Send("POST", "WarehousePicking.svc/SendPickingList_STR", """" & Lista & """", "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01")
            ' ErrorType "0" in the reply is the expected outcome of the call.
            Assert.Equal("0", JsonValue(R.Body, "ErrorType"))
            ' The stored row is found through its list's CODICELISTACONF. Its QUANTITACOMPLETATA
            ' must equal the CompletedQuantity of 2 that was sent.
            Assert.Equal(2D, CDec(Sql("SELECT r.QUANTITACOMPLETATA FROM dt_maga_list_rows r JOIN dt_maga_list l ON l.CHIAVE = r.CHIAVELISTA WHERE l.CODICELISTACONF = 'TSWSC' AND r.CODICEPRODOTTO = 'TSWSP1'")))
        Finally
            ' The list-key subquery is shared by the deletes below. They must run withdrawals
            ' first, then rows, then lists: each subquery reads the table deleted next, so a
            ' reversed order would leave the earlier rows behind.
            Dim Liste = "SELECT CHIAVE FROM dt_maga_list WHERE CODICELISTACONF = 'TSWSC'"
            Sql("DELETE FROM dt_maga_list_prel WHERE CHIAVERIGALISTA IN (SELECT CHIAVE FROM dt_maga_list_rows WHERE CHIAVELISTA IN (" & Liste & "))")
            Sql("DELETE FROM dt_maga_list_rows WHERE CHIAVELISTA IN (" & Liste & ")")
            Sql("DELETE FROM dt_maga_list WHERE CODICELISTACONF = 'TSWSC'")
            ' Stock and movement rows for the product are both removed, including any the list's
            ' withdrawal wrote.
            For Each T In {"dt_maga_ubi_gia", "dt_maga_ubi_mov"} : Sql("DELETE FROM " & T & " WHERE PRODOTTO = 'TSWSP1'") : Next
            Sql("DELETE FROM dt_lotti_giac WHERE CODICEPRODOTTO = 'TSWSP1'")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TSWSP1'")
            Sql("DELETE FROM an_magazzini WHERE CODICE = 'TSWSM'")
            Sql("DELETE FROM an_maga_ubi WHERE CODICE LIKE 'TSWSU%'")
            Sql("DELETE FROM dt_maga_list_preset WHERE CODICE = 'TSWSC'")
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'LISTEMAGAZZINO' AND CODICE = 'TSWSC'")
            Sql("DELETE FROM pw_contatori WHERE CODICE = 'TSWSC'")
        End Try
    End Sub

    ' The app's permit lists by type: 1 the employee's own open requests, 3 the requests of the employees the user approves for.
    <Fact>
    Public Sub PermitListsOfTheEmployeeAndOfTheManager()
        ' TSWD1 approves permits (APPROVAZIONEPERMESSI 1) and has no manager. TSWD2 reports to
        ' TSWD1.
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TSWD1', 'Anna', 'Capo', '', 1, '01'), ('TSWD2', 'Luca', 'Sotto', 'TSWD1', 0, '01')")
        ' TIPOELEMENTO 2 links pwnet to employee TSWD1, so the requests are read as TSWD1's.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TSWD1')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, DITTA) VALUES ('TSWG', 'Permesso', 1, '01')")
        ' 991951 is TSWD1's own request in state 1. 991952 belongs to TSWD2, with RESPONSABILE
        ' TSWD1 and state 2. Type 1 must return only the first and type 3 only the second.
        Sql("INSERT INTO dt_giustif_rich (CHIAVE, DIPENDENTE, DATARICHIESTA, CODGIUSTIF, DATAINIZIO, DATAFINE, NOTA, RESPONSABILE, STATOAPPROVAZIONE, DITTA) VALUES " &
            "(991951, 'TSWD1', 20261214, 'TSWG', '2026-12-21 08:00:00', '2026-12-21 12:00:00', 'Mia', '', 1, '01'), (991952, 'TSWD2', 20261214, 'TSWG', '2026-12-22 08:00:00', '2026-12-22 12:00:00', 'Del collaboratore', 'TSWD1', 2, '01')")
        Try
            Dim H = {"Authorization", "Bearer " & MobileToken("t-sw3"), "pw-device", "t-sw3", "pw-user", "pwnet"}
            Dim R = Send("GET", "PegasoMobile.svc/HR/permits?query=&type=1", Nothing, H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' The raw body is searched, so the key must be written as a bare number right after
            ' "key": with no space.
            Assert.Contains("""key"":991951", R.Body)
            Assert.DoesNotContain("""key"":991952", R.Body)
            R = Send("GET", "PegasoMobile.svc/HR/permits?query=&type=3", Nothing, H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Contains("""key"":991952", R.Body)
            Assert.DoesNotContain("""key"":991951", R.Body)
        Finally
            Sql("DELETE FROM dt_giustif_rich WHERE CHIAVE IN (991951, 991952)")
            Sql("DELETE FROM an_hr_giustif WHERE CODICE = 'TSWG'")
            ' Only pwnet's link to TSWD1 is deleted, so pwnet's other links stay.
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSWD1'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE IN ('TSWD1', 'TSWD2')")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-sw3'")
        End Try
    End Sub

    ' The employee's closed requests (type 2) come last approved first, a page of one at a time (pw-max-elements) after the key the
    ' previous page ended on (pw-last-id): the pages hold every request once, also when a later request was approved before an earlier one.
    <Fact>
    Public Sub ClosedPermitsPageByApprovalDate()
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TSWD1', 'Anna', 'Capo', '', 1, '01')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TSWD1')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, DITTA) VALUES ('TSWG', 'Permesso', 1, '01')")
        ' Approval dates give the expected order 991961 (10th), 991963 (5th), 991962 (3rd), while
        ' the keys and request dates run 61, 62, 63. Paging after 991963 must therefore return
        ' 991962, whose key is lower.
        Sql("INSERT INTO dt_giustif_rich (CHIAVE, DIPENDENTE, DATARICHIESTA, CODGIUSTIF, DATAINIZIO, DATAFINE, NOTA, RESPONSABILE, STATOAPPROVAZIONE, DATAAPPROVAZIONE, USERAPPROVAZIONE, DITTA) VALUES " &
            "(991961, 'TSWD1', 20261201, 'TSWG', '2026-12-21 08:00:00', '2026-12-21 12:00:00', 'Prima', '', 4, '2026-12-10 09:00:00', 'pwnet', '01'), " &
            "(991962, 'TSWD1', 20261202, 'TSWG', '2026-12-22 08:00:00', '2026-12-22 12:00:00', 'Seconda', '', 3, '2026-12-03 09:00:00', 'pwnet', '01'), " &
            "(991963, 'TSWD1', 20261203, 'TSWG', '2026-12-23 08:00:00', '2026-12-23 12:00:00', 'Terza', '', 4, '2026-12-05 09:00:00', 'pwnet', '01')")
        Try
            Dim Token = MobileToken("t-sw4")
            Dim Chiavi As New List(Of String)
            Dim Ultima = ""
            ' Five pages are the limit. With three requests at one per page, the fourth page is
            ' empty and ends the loop. A repeating page would add extra keys and fail the final
            ' assertion.
            For Pagina = 1 To 5
                ' pw-last-id is empty on the first page and then holds the last key of the page
                ' before.
                Dim R = Send("GET", "PegasoMobile.svc/HR/permits?query=&type=2", Nothing, "Authorization", "Bearer " & Token, "pw-device", "t-sw4", "pw-user", "pwnet", "pw-max-elements", "1", "pw-last-id", Ultima)
                Assert.True(R.Status = HttpStatusCode.OK, R.Body)
                ' Every "key": followed by digits is collected in the order it appears in the
                ' body.
                Dim Pag = Text.RegularExpressions.Regex.Matches(R.Body, """key"":(\d+)").Cast(Of Text.RegularExpressions.Match)().Select(Function(M) M.Groups(1).Value).ToList()
                If Pag.Count = 0 Then Exit For
                Chiavi.AddRange(Pag)
                Ultima = Pag.Last()
            Next
            ' The exact sequence requires each request exactly once, from the latest approval to
            ' the earliest.
            Assert.Equal({"991961", "991963", "991962"}, Chiavi)
        Finally
            Sql("DELETE FROM dt_giustif_rich WHERE CHIAVE IN (991961, 991962, 991963)")
            Sql("DELETE FROM an_hr_giustif WHERE CODICE = 'TSWG'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSWD1'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE = 'TSWD1'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-sw4'")
        End Try
    End Sub
End Class
