' Services on the shipped schema and seed, over HTTP: users listed, a guest's badge registered, a new picking list
' numbered by the seeded counter, the dashboard's permissions with their kinds, a project shown to its approver. Each test removes its data.
Public Class UtentiBadgePrelieviPermessiTests
    ''' <summary>
    ''' Header names and values in alternation, passed whole as Send's trailing arguments; the calls
    ''' to WarehousePicking.svc and PrjApproval.svc spell out a shorter list instead.
    ''' </summary>
    Private ReadOnly H As String() = {"Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01", "UserCode", "pwnet", "Language", "IT"}

    <Fact>
    Public Sub UsersWithTicketsAccessAreListed()
        ' Gives pwnet access to the GestioneTicket program in company 01, with empty group and
        ' module, so getUsers has a user to list; the Finally removes this same row by program and
        ' user.
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, MODULO, ABILITATO) VALUES ('01', '', 'pwnet', 'GestioneTicket', '', 'true')")
        Try
            ' The mobile service is reached with a bearer token from MobileToken for device
            ' t-i37u, with the same device and user in the pw-device and pw-user headers; the
            ' Finally clears the pw_accessi_mobile rows of that device.
            Dim R = Send("GET", "PegasoMobile.svc/getUsers", Nothing, "Authorization", "Bearer " & MobileToken("t-i37u"), "pw-device", "t-i37u", "pw-user", "pwnet")
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' A plain text match, so it relies on the body serializing key and value with no
            ' whitespace between them.
            Assert.Contains("""code"":""pwnet""", R.Body)
        Finally
            Sql("DELETE FROM pw_accessi_mod WHERE PROGRAMMA = 'GestioneTicket' AND UTENTE = 'pwnet'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-i37u'")
        End Try
    End Sub

    <Fact>
    Public Sub GuestBadgeEntersThenLeaves()
        ' The badge row names the guest in CODICEOSPITE and the guest row names the badge in
        ' CODICEBADGE, so the two point at each other; the guest's validity range is wide enough
        ' to hold the swipe.
        Sql("INSERT INTO an_accessi_osp_badge (CODICE, CODICEHEX, DESCRIZIONE, DATAINSERIMENTO, CODICEOSPITE, DITTA) VALUES ('370001', '5A4B1', 'Badge ospiti', 20261214, 'TI37O', '01')")
        Sql("INSERT INTO dt_accessi_osp (CODICE, NOME, COGNOME, AZIENDA, VALIDITADA, VALIDITAA, NOTE, CODICEBADGE, DATAINSERIMENTO, DITTA) VALUES ('TI37O', 'Anna', 'Bianchi', 'Fornitore', 20260101, 20991231, '', '370001', NOW(), '01')")
        Try
            Dim Badge = "{""Badge"":""370001"",""UserName"":""pwnet""}"
            ' The first swipe must open a register row: one row for this guest and badge, with no
            ' exit yet.
            Dim R = Send("POST", "Warehouse.svc/setBadged", Badge, H)
            Assert.Equal("true", JsonValue(R.Body, "Success"))
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_accessi_regospiti WHERE CODICEOSPITE = 'TI37O' AND CODICEBADGE = '370001' AND DATAUSCITA IS NULL")))
            ' the second swipe of the day records the exit on the same row
            Assert.Equal("true", JsonValue(Send("POST", "Warehouse.svc/setBadged", Badge, H).Body, "Success"))
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_accessi_regospiti WHERE CODICEOSPITE = 'TI37O' AND DATAUSCITA IS NOT NULL")))
        Finally
            ' Register rows go first, then the guest, then the badge, each removal clearing what
            ' refers to the next.
            Sql("DELETE FROM dt_accessi_regospiti WHERE CODICEOSPITE = 'TI37O'")
            Sql("DELETE FROM dt_accessi_osp WHERE CODICE = 'TI37O'")
            Sql("DELETE FROM an_accessi_osp_badge WHERE CODICE = '370001'")
        End Try
    End Sub

    <Fact>
    Public Sub NewPickingListWithoutConfigurationIsNumbered()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('TI37P', 'Prodotto liste', 'NR', '01', CURRENT_TIMESTAMP)")
        Sql("INSERT INTO an_magazzini (CODICE, DESCRIZIONE, LETTORE, UBICAZIONI, DITTA) VALUES ('TI37M', 'Magazzino liste', '1', 'false', '01')")
        Sql("INSERT INTO an_maga_ubi (CODICE, DESCRIZIONE, DITTA) VALUES ('TI37U1', 'Ubicazione 1', '01'), ('TI37U2', 'Ubicazione 2', '01')")
        Sql("INSERT INTO dt_maga_ubi_gia (MAGAZZINO, UBICAZIONE, PRODOTTO, QUANTITA, DATAULTIMAMOVIMENTAZIONEINGRESSO, DITTA) VALUES ('TI37M', 'TI37U1', 'TI37P', 7, 20260101, '01')")
        ' The list is found by its description, since it carries no configuration code to search
        ' on; this text is reused as a subquery in the numbering check and in the cleanup.
        Dim Liste = "SELECT CHIAVE FROM dt_maga_list WHERE DESCRIZIONE = 'Lista senza configurazione'"
        Try
            ' Key 0 and an empty ConfigurationCode are the case under test; the single row takes 2
            ' of the 7 stocked at TI37U1 and moves them to TI37U2 of the same warehouse.
            Dim Lista = "{""Key"":0,""Description"":""Lista senza configurazione"",""Type"":0,""OriginWarehouse"":""TI37M"",""DestinationWarehouse"":""TI37M"",""User"":""pwnet"",""Entity"":"""",""ConfigurationCode"":"""",""OriginSiteDefault"":"""",""DestinationSiteDefault"":""""," &
                """RowsList"":[{""Key"":0,""ProductCode"":""TI37P"",""UnitOfMeasure"":""NR"",""Quantity"":2,""CompletedQuantity"":2,""OriginWarehouse"":""TI37M"",""DestinationWarehouse"":""TI37M""," &
                """WithdrawalsList"":[{""WDate"":""20261214"",""Quantity"":2,""OriginSite"":""TI37U1"",""DestinationSite"":""TI37U2"",""LotNumber"":"""",""SerialLabelNumber"":"""",""SerialCodeNumber"":"""",""UMWeight"":"""",""PalletCode"":"""",""BoxCode"":""""}]}]}"
            ' Only the Basic credentials and the company go along here, not the UserCode and
            ' Language headers of H.
            Dim R = Send("POST", "WarehousePicking.svc/SendPickingList", Lista, "Authorization", Basic("warehouse", "warehouse-pw"), "Company", "01")
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' ErrorType 0 is the reply without error.
            Assert.Equal("0", JsonValue(R.Body, "ErrorType"))
            Dim Numero = CStr(Sql("SELECT NUMERO FROM dt_maga_list WHERE CHIAVE = (" & Liste & ")"))
            ' With no configuration to name a counter, the list takes its number from the seeded
            ' CNTLISTEMAG counter: the number stored must equal the counter's highest NUMERO after
            ' the call, both compared as text.
            Assert.Equal(CStr(Sql("SELECT MAX(NUMERO) FROM pw_contatori WHERE CODICE = 'CNTLISTEMAG'")), Numero)
        Finally
            ' Withdrawals go first through the rows of the list, then the rows, then the list
            ' itself, then the product's stock and any movements, and last the locations,
            ' warehouse and product they refer to.
            Sql("DELETE FROM dt_maga_list_prel WHERE CHIAVERIGALISTA IN (SELECT CHIAVE FROM dt_maga_list_rows WHERE CHIAVELISTA IN (" & Liste & "))")
            Sql("DELETE FROM dt_maga_list_rows WHERE CHIAVELISTA IN (" & Liste & ")")
            Sql("DELETE FROM dt_maga_list WHERE DESCRIZIONE = 'Lista senza configurazione'")
            Sql("DELETE FROM dt_maga_ubi_gia WHERE PRODOTTO = 'TI37P'")
            Sql("DELETE FROM dt_maga_ubi_mov WHERE PRODOTTO = 'TI37P'")
            Sql("DELETE FROM an_maga_ubi WHERE CODICE LIKE 'TI37U%'")
            Sql("DELETE FROM an_magazzini WHERE CODICE = 'TI37M'")
            Sql("DELETE FROM an_prod WHERE CODICE = 'TI37P'")
        End Try
    End Sub

    <Fact>
    Public Sub DashboardPermissionsCarryTheirKinds()
        ' function rows as InsertFunctionRegistry writes them: a list of values (c), a table's codes (rs, rm)
        Sql("INSERT INTO an_app_funz (PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, TIPO, VALORI, DB, CONDIZIONE, RICERCACODICE, RICERCADESCRIZIONE, COMMENTO, STATO) VALUES " &
            "('Dashboard', '', 'TI37LIVELLO', 'c', 'BASE,AVANZATO', '', '', '', '', '', ''), ('Dashboard', '', 'TI37MAGAZZINO', 'rs', 'an_magazzini', 'dbdata', 'CODICE = ''SEDE''', '', '', '', ''), " &
            "('Dashboard', '', 'TI37UTENTI', 'rm', 'an_utenti', 'dbsys', 'CODICE = ''pwnet''', '', 'NOME', '', '')")
        Try
            ' The approval service takes the company in the query string and is reached with the
            ' loginpassword Basic credentials.
            Dim R = Send("GET", "PrjApproval.svc/GetDashboarDapprovalInfo?Company=01", Nothing, "Authorization", Basic("loginpassword", "loginpassword-pw"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' Extra is a string holding JSON, hence the escaped quotes; for the value list (c)
            ' each comma-separated value becomes one entry whose value and description are the
            ' same, and the kind comes back as Type 2.
            Assert.Contains("""Code"":""TI37LIVELLO"",""Description"":""TI37LIVELLO"",""Extra"":""[{\""v\"":\""BASE\"",\""d\"":\""BASE\""},{\""v\"":\""AVANZATO\"",\""d\"":\""AVANZATO\""}]"",""Type"":2", R.Body)
            ' The rs row also comes back as Type 2; its one entry is the seed's warehouse SEDE,
            ' picked by the row's CONDIZIONE on an_magazzini, with the seed's description.
            Assert.Contains("""Code"":""TI37MAGAZZINO"",""Description"":""TI37MAGAZZINO"",""Extra"":""[{\""v\"":\""SEDE\"",\""d\"":\""Magazzino sede\""}]"",""Type"":2", R.Body)
            ' The rm row comes back as Type 3; RICERCADESCRIZIONE names NOME, so the entry's
            ' description is the seeded user's name.
            Assert.Contains("""Code"":""TI37UTENTI"",""Description"":""TI37UTENTI"",""Extra"":""[{\""v\"":\""pwnet\"",\""d\"":\""Utente\""}]"",""Type"":3", R.Body)
        Finally
            ' The TI37 prefix takes all three function rows at once.
            Sql("DELETE FROM an_app_funz WHERE PROGRAMMA = 'Dashboard' AND FUNZIONE LIKE 'TI37%'")
        End Try
    End Sub

    <Fact>
    Public Sub ProjectRequestedBySomeoneElseIsShownToItsApprover()
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TI37A', 'Argomento approvazione', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TI37T', 'Tipo approvazione', '01')")
        ' The ticket is entered by another user and both assigned to and involving pwnet, in
        ' status NUO: the approver is not the requester.
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', 'TI37P1', 'NUO', 'TI37A', 'TI37T', 'Progetto da approvare', 'descrizione', NOW(), 'richiedente', 'pwnet', 'pwnet')")
        Try
            ' MAX picks the newest ticket, should leftovers with the same number remain.
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TI37P1'"))
            ' The encrypted payload from PrjKey names pwnet as user, the one the ticket is
            ' assigned to, while the Basic credentials are loginpassword's.
            Dim R = Send("GET", "PrjApproval.svc/GetProject?r=" & PrjKey(K), Nothing, "Authorization", Basic("loginpassword", "loginpassword-pw"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' pwnet is allowed although another user entered the ticket.
            Assert.Equal("true", JsonValue(R.Body, "IsUserAllowed"))
            Assert.Equal("Progetto da approvare", JsonValue(R.Body, "Subject"))
        Finally
            ' The ticket goes before the topic and type it refers to.
            Sql("DELETE FROM dt_ticket WHERE NUMERO = 'TI37P1'")
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TI37A'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TI37T'")
        End Try
    End Sub

    ''' <summary>The approval link's key as the approval mail carries it (the key, company and user AES-encrypted).</summary>
    Private Function PrjKey(K As Integer) As String
        ' Aes.Create gives CBC with PKCS7 padding by default and a random IV for each instance, so
        ' two calls for the same key give different strings.
        Using A = Security.Cryptography.Aes.Create()
            ' The 32-byte SHA-256 digest of the passphrase is the key, which makes this AES-256.
            A.Key = Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("<AES_PASSWORD>"))
            ' The payload is query-string text: K = 42 gives "k=42&c=01&u=pwnet", 17 bytes.
            Dim D = Text.Encoding.UTF8.GetBytes("k=" & K & "&c=01&u=pwnet")
            ' The 16-byte IV is prepended to the ciphertext, then the Base64 is made fit for a
            ' URL: padding dropped, + and / replaced by - and _. For the 17-byte payload above
            ' PKCS7 pads to 32 bytes, so the 48 bytes encode to exactly 64 characters, with no
            ' padding to strip.
            Return Convert.ToBase64String(A.IV.Concat(A.CreateEncryptor().TransformFinalBlock(D, 0, D.Length)).ToArray()).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Using
    End Function
End Class
