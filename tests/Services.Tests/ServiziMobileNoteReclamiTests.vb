' Over HTTP on the started site: expense note update and delete, permits approved together, a complaint deleted,
' the activity report configuration, a portal ticket's attachment, a customer's forwarding address.
Public Class ServiziMobileNoteReclamiTests
    ''' <summary>
    ''' Exercises the mobile and portal HTTP services against the running site. Each test seeds its
    ''' own rows with Sql, calls an endpoint, checks both the response and the database, and removes
    ''' what it made in a Finally block. Mobile builds the header name/value pairs that every call
    ''' here sends: a bearer token for a device name, the device itself and the user pwnet. Nota
    ''' creates a one-row expense note through createNote and returns its pwKey for the two note
    ''' tests. Each test uses its own device name and code prefix, so their rows do not overlap.
    ''' </summary>
    Private Shared Function Mobile(Dev As String) As String()
        Return {"Authorization", "Bearer " & MobileToken(Dev), "pw-device", Dev, "pw-user", "pwnet"}
    End Function

    ' A note of the app (its key K) made by createNote with one row: the note's pwKey.
    Private Shared Function Nota(K As Integer, Numero As String, H As String()) As String
        ' The header carries the app key K and the single row repeats K as noteKey. The tests
        ' later find and delete the rows by noteId equal to that key, not by the returned pwKey.
        Dim R = Send("POST", "PegasoMobile.svc/createNote", "{""header"":{""key"":" & K & ",""number"":""" & Numero & """,""date"":20261214,""description"":""Trasferta"",""paymentState"":0,""total"":12.5,""approvedTotal"":0,""paidTotal"":0,""user"":""pwnet""}," &
                     """rows"":[{""key"":1,""noteKey"":" & K & ",""type"":0,""date"":20261214,""description"":""Pranzo"",""expenceType"":""VITTO"",""location"":""Milano"",""quantity"":1,""unitPrice"":12.5,""currency"":""EUR"",""exchangeRate"":1,""value"":12.5}]}", H)
        ' A failed create stops the test here, instead of passing an empty pwKey on to the update
        ' or delete call.
        Assert.Equal("true", JsonValue(R.Body, "result"))
        Return JsonValue(R.Body, "pwKey")
    End Function

    ''' <summary>
    ''' Creates note 938001 with total 12.5, then sends updateNote with its pwKey and a new date,
    ''' description, total 40 and one replacement row. A plain true body, plus a header row found by
    ''' id together with the new date and total, shows the header was changed in place.
    ''' </summary>
    <Fact>
    Public Sub ExpenseNoteUpdatedAndReadBack()
        Try
            Dim H = Mobile("t-m38a")
            Dim P = Nota(938001, "NS38A", H)
            Dim R = Send("POST", "PegasoMobile.svc/updateNote", "{""header"":{""pwKey"":" & P & ",""key"":938001,""number"":""NS38A"",""date"":20261215,""description"":""Trasferta Torino"",""total"":40,""user"":""pwnet""}," &
                         """rows"":[{""key"":2,""noteKey"":938001,""type"":0,""date"":20261215,""description"":""Treno"",""expenceType"":""VIAGGIO"",""location"":""Torino"",""quantity"":1,""unitPrice"":40,""currency"":""EUR"",""exchangeRate"":1,""value"":40}]}", H)
            Assert.Equal("true", R.Body)
            Assert.Equal("Trasferta Torino", Sql("SELECT description FROM dt_notaspesa WHERE id = ? AND date = 20261215 AND total = 40", P))
            ' GROUP_CONCAT over every row of the note gives exactly VIAGGIO only if the original
            ' VITTO row was replaced. If the old row had been kept beside the new one, the result
            ' would hold both values.
            Assert.Equal("VIAGGIO", Sql("SELECT GROUP_CONCAT(expenceType) FROM dt_notaspesa_rows WHERE noteId = 938001"))
        Finally
            ' Cleanup keys on the note number and the app key, so it still works when creation
            ' failed before any pwKey existed.
            Sql("DELETE FROM dt_notaspesa WHERE number = 'NS38A'")
            Sql("DELETE FROM dt_notaspesa_rows WHERE noteId = 938001")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-m38a'")
        End Try
    End Sub

    ''' <summary>
    ''' The same body, holding pwKey and key with no rows, is sent twice. The first call must answer
    ''' true and leave neither the header nor its rows behind. The second must answer false.
    ''' </summary>
    <Fact>
    Public Sub ExpenseNoteDeletedWithItsRows()
        Try
            Dim H = Mobile("t-m38b")
            Dim Corpo = "{""header"":{""pwKey"":" & Nota(938002, "NS38B", H) & ",""key"":938002},""rows"":[]}"
            Assert.Equal("true", Send("POST", "PegasoMobile.svc/deleteNote", Corpo, H).Body)
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_notaspesa WHERE number = 'NS38B'")))
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_notaspesa_rows WHERE noteId = 938002")))
            ' a note no longer there
            Assert.Equal("false", Send("POST", "PegasoMobile.svc/deleteNote", Corpo, H).Body)
        Finally
            Sql("DELETE FROM dt_notaspesa WHERE number = 'NS38B'")
            Sql("DELETE FROM dt_notaspesa_rows WHERE noteId = 938002")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-m38b'")
        End Try
    End Sub

    ''' <summary>
    ''' Requests 993801 and 993802 are stored with approval state 2 and 993803 with state 1, one per
    ''' day on the three dates seeded below.
    ''' </summary>
    <Fact>
    Public Sub ReleasedPermitsApprovedTogether()
        ' pwnet is the manager T38D1 of T38D2 (team T38Q, a shift each day): two released requests and one never released
        Dim G = Enumerable.Range(7, 3).Select(Function(i) Date.Today.AddDays(i)).ToArray
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('T38D1', 'Anna', 'Verdi', '', 1, '01'), ('T38D2', 'Luca', 'Bianchi', 'T38D1', 0, '01')")
        ' Element type 2 ties user pwnet to employee code T38D1. The complaint and ticket tests
        ' use type 1 with customer codes instead.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'T38D1')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, TIPOGIUST, DITTA) VALUES ('T38G', 'Permesso', 1, 2, '01')")
        Sql("INSERT INTO an_hr_dip_coac (CODDIPENDENTE, SQUADRA, DITTA) VALUES ('T38D2', 'T38Q', '01')")
        Sql("INSERT INTO an_turni (CODICE, DESCRIZIONE, ORAINIZIOTURNO, ORAFINETURNO, ORAINIZIOPAUSA, ORAFINEPAUSA, DITTA) VALUES ('T38T', 'Giornata', '08:00', '17:00', '12:00', '13:00', '01')")
        For i = 0 To 2
            Sql("INSERT INTO an_turni_calend (ANNO, GIORNO, CODICETURNO, SQUADRA, DIPENDENTE, DITTA) VALUES (?, ?, 'T38T', 'T38Q', '', '01')", G(i).Year, CInt(G(i).ToString("yyyyMMdd")))
            ' Each request runs from 08:00 to 10:00, inside the 08:00–17:00 shift of that day.
            ' If(i < 2, 2, 1) yields the states 2, 2 and 1 for keys 993801 to 993803.
            Sql("INSERT INTO dt_giustif_rich (CHIAVE, DIPENDENTE, DATARICHIESTA, CODGIUSTIF, DATAINIZIO, DATAFINE, NOTA, RESPONSABILE, STATOAPPROVAZIONE, DITTA) VALUES (?, 'T38D2', 20261214, 'T38G', ?, ?, '', 'T38D1', ?, '01')",
                993801 + i, G(i).AddHours(8), G(i).AddHours(10), If(i < 2, 2, 1))
        Next
        Try
            ' All three keys are sent even though only two were released. The result array must
            ' list just 993801 and 993802, so the unreleased key is left out instead of failing
            ' the whole call.
            Dim R = Send("PUT", "PegasoMobile.svc/HR/permits/approval", "{""approved"":true,""keys"":[993801,993802,993803]}", Mobile("t-m38c"))
            Assert.True(R.Body.Contains("""result"":[993801,993802]"), R.Body)
            ' ORDER BY CHIAVE fixes the concatenation order, so the exact string 4,4,1 means both
            ' released requests moved to state 4 and the third kept state 1.
            Assert.Equal("4,4,1", Sql("SELECT GROUP_CONCAT(STATOAPPROVAZIONE ORDER BY CHIAVE) FROM dt_giustif_rich WHERE CHIAVE IN (993801, 993802, 993803)"))
        Finally
            ' The test never fills dt_giustif itself, so this clears whatever rows the approval
            ' wrote for T38D2.
            Sql("DELETE FROM dt_giustif WHERE DIPENDENTE = 'T38D2'")
            Sql("DELETE FROM dt_giustif_rich WHERE CHIAVE IN (993801, 993802, 993803)")
            Sql("DELETE FROM an_turni_calend WHERE CODICETURNO = 'T38T'")
            Sql("DELETE FROM an_turni WHERE CODICE = 'T38T'")
            Sql("DELETE FROM an_hr_dip_coac WHERE CODDIPENDENTE = 'T38D2'")
            Sql("DELETE FROM an_hr_giustif WHERE CODICE = 'T38G'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'T38D1'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE IN ('T38D1', 'T38D2')")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-m38c'")
        End Try
    End Sub

    <Fact>
    Public Sub ComplaintDeleted()
        ' Type 1 links pwnet to customer code T38C2, which is the ELEMENTO of the complaint
        ' inserted next.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'T38C2')")
        Sql("INSERT INTO dt_reclami (NUMERORECLAMO, DATARECLAMO, TIPOLOGIARECLAMO, ELEMENTO, STATORECLAMO, QUANTITARECLAMO, SEGNALAZIONECLIENTE, DITTAORIGINE, DITTA, DATACREAZIONE, USERCREAZIONE) VALUES ('RC38A', 20261214, 1, 'T38C2', 0, 2, 'Pezzo rotto', '01', '01', 20261214, 'pwnet')")
        ' The insert gives no CHIAVE, so the key is read back by complaint number. It is needed
        ' for the cost row and the DELETE URL.
        Dim K = CInt(Sql("SELECT CHIAVE FROM dt_reclami WHERE NUMERORECLAMO = 'RC38A'"))
        ' A dependent cost row lets the test check that deleting the complaint also removes rows
        ' that point at it.
        Sql("INSERT INTO dt_reclami_cost (CHIAVERECLAMO, COSTOFISSO, DITTA) VALUES (?, 10, '01')", K)
        Try
            ' The key travels in the path and no body is sent. The status assert uses the reply
            ' body as its message.
            Dim R = Send("DELETE", "PegasoMobile.svc/complaints/" & K, Nothing, Mobile("t-m38d"))
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_reclami WHERE CHIAVE = ?", K)))
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM dt_reclami_cost WHERE CHIAVERECLAMO = ?", K)))
        Finally
            ' K is read before Try, so it is set whenever this block runs. Cost rows are deleted
            ' before the complaint they reference.
            Sql("DELETE FROM dt_reclami_cost WHERE CHIAVERECLAMO = ?", K)
            Sql("DELETE FROM dt_reclami WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'T38C2'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-m38d'")
        End Try
    End Sub

    ''' <summary>
    ''' Operator T38D3 gets two configuration rows: one for customer T38C3 with argument T38A and
    ''' type T38T, and one with an empty customer and argument T38B. Only T38A has a description
    ''' row, so the expected pair can only come from the customer-specific row.
    ''' </summary>
    <Fact>
    Public Sub ActivityReportConfigurationRead()
        ' the customer's own row wins over the operator's generic one
        Sql("INSERT INTO an_rapp_conf (CLIENTE, OPERATORE, ARGOMENTO, TIPOLOGIA, DITTA) VALUES ('T38C3', 'T38D3', 'T38A', 'T38T', '01'), ('', 'T38D3', 'T38B', '', '01')")
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('T38A', 'Manutenzione', '01')")
        Try
            Dim R = Send("GET", "PegasoMobile.svc/reports/GetActReportConfiguration?employee=T38D3&customer=T38C3", Nothing, Mobile("t-m38e"))
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' projectType is checked by code alone, because no description row is seeded for T38T.
            Assert.Contains("""projectArgument"":{""code"":""T38A"",""value"":""Manutenzione""}", R.Body)
            Assert.Contains("""projectType"":{""code"":""T38T""", R.Body)
        Finally
            ' Deleting by operator removes both configuration rows at once.
            Sql("DELETE FROM an_rapp_conf WHERE OPERATORE = 'T38D3'")
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'T38A'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-m38e'")
        End Try
    End Sub

    ''' <summary>
    ''' A ticket for customer T38E, reachable by pwnet through the type-1 link, receives a text
    ''' attachment sent as multipart form data. The attachment is then downloaded by its own key,
    ''' and the bytes must come back unchanged.
    ''' </summary>
    <Fact>
    Public Sub PortalTicketAttachmentUploadedAndDownloaded()
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'T38E')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('T38E', 'CLIENTE', 'Cliente assistenza', '01')")
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('T38PA', 'Assistenza', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('T38PT', 'Guasto', '01')")
        Sql("INSERT INTO dt_ticket (DITTA, DITTAORIGINE, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DATAIMMISSIONE, UTENTEIMMISSIONE, CODICEELEMENTO) VALUES ('01', '01', 'NT38', 'INC', 'T38PA', 'T38PT', 'Stampante', NOW(), 'pwnet', 'T38E')")
        ' MAX(CHIAVE) returns a single key even if more than one ticket has number NT38.
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'NT38'"))
        Try
            Dim H = Mobile("t-m38f")
            Dim Contenuto = Text.Encoding.UTF8.GetBytes("registro della stampante")
            ' The upload uses HttpClient directly, with a form field k holding the ticket key and
            ' a file part named file_0 with file name registro.txt.
            Using C As New HttpClient(), F As New MultipartFormDataContent()
                F.Add(New StringContent(CStr(K)), "k")
                F.Add(New ByteArrayContent(Contenuto), "file_0", "registro.txt")
                Dim Req As New HttpRequestMessage(HttpMethod.Post, Base & "Portali.svc/support/ticket/01/" & K & "/attachment") With {.Content = F}
                ' Copies the header pairs, names at even positions and values at odd ones. With
                ' six entries, i takes the values 0, 2 and 4. TryAddWithoutValidation adds the pw-
                ' headers and Authorization without parsing them.
                For i = 0 To H.Length - 2 Step 2 : Req.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Next
                Dim Risposta = C.SendAsync(Req).Result
                Assert.True(Risposta.StatusCode = HttpStatusCode.OK, Risposta.Content.ReadAsStringAsync().Result)
                ' With one upload there is one attachment row for the ticket, and its key forms
                ' the download URL.
                Dim A = Sql("SELECT CHIAVE FROM dt_ticket_all WHERE CHIAVETICKET = ?", K)
                Req = New HttpRequestMessage(HttpMethod.Get, Base & "Portali.svc/support/attachment/01/" & CStr(A))
                ' The headers belong to each request message rather than the client, so the new
                ' request needs them added again.
                For i = 0 To H.Length - 2 Step 2 : Req.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Next
                Risposta = C.SendAsync(Req).Result
                Assert.Equal(HttpStatusCode.OK, Risposta.StatusCode)
                ' Assert.Equal on two byte arrays compares them element by element, so the
                ' download must match the uploaded UTF-8 bytes exactly.
                Assert.Equal(Contenuto, Risposta.Content.ReadAsByteArrayAsync().Result)
            End Using
        Finally
            ' Archive rows are found through the document codes in dt_ticket_all, so they must be
            ' deleted before those attachment rows go.
            Sql("DELETE FROM dt_arch WHERE CODICE IN (SELECT CODICEDOCUMENTO FROM dt_ticket_all WHERE CHIAVETICKET = ?)", K)
            Sql("DELETE FROM dt_ticket_all WHERE CHIAVETICKET = ?", K)
            Sql("DELETE FROM dt_ticket WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'T38PA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'T38PT'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'T38E'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'T38E'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-m38f'")
        End Try
    End Sub

    <Fact>
    Public Sub CustomerForwardingAddressListed()
        ' customer T38C6 forwards its reports (RAPP) to its billing customer T38F6, whose contact takes them
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, CLIENTEFATTURAZIONE, DITTA) VALUES ('T38C6', 'CLIENTE', 'Cliente', 'T38F6', '01'), ('T38F6', 'CLIENTE', 'Sede fatture', '', '01')")
        Sql("INSERT INTO an_enti_rinv (CODICEELEMENTO, INOLTROCLIENTEFATTURAZIONE, DITTA) VALUES ('T38C6', 'RAPP', '01')")
        ' Contact 93806 belongs to T38F6, and its assigned documents value RAPP matches the
        ' forwarding row of T38C6.
        Sql("INSERT INTO an_enti_cont (CODICE, ELEMENTO, DESCRIZIONE, EMAIL, DOCUMENTIASSEGNATI, DITTA) VALUES ('93806', 'T38F6', 'Ufficio fatture', 'fatture@example.com', 'RAPP', '01')")
        Try
            ' Only T38C6 is asked for, and it has no contact of its own. The email and description
            ' can appear only by following its CLIENTEFATTURAZIONE link to T38F6.
            Dim R = Send("GET", "PegasoMobile.svc/reports/GetCustomerEmailArresses?customer=T38C6", Nothing, Mobile("t-m38g"))
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Contains("fatture@example.com", R.Body)
            Assert.Contains("Ufficio fatture", R.Body)
        Finally
            Sql("DELETE FROM an_enti_cont WHERE CODICE = '93806'")
            Sql("DELETE FROM an_enti_rinv WHERE CODICEELEMENTO = 'T38C6'")
            Sql("DELETE FROM an_enti WHERE CODICE IN ('T38C6', 'T38F6')")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-m38g'")
        End Try
    End Sub
End Class
