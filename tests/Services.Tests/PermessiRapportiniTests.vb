' PegasoMobile.svc over HTTP on the started site: the employee's release of an HR permit (PATCH), an activity report's
' attachment uploaded as multipart, the report sent by mail (printed with the shipped Rapportino layout, archived, queued).
Public Class PermessiRapportiniTests
    Private Shared Function Mobile(Dev As String) As String()
        ' Headers for the seed user pwnet on device Dev, as name/value pairs in order. Send takes
        ' them as they are, and the multipart test copies them two at a time.
        Return {"Authorization", "Bearer " & MobileToken(Dev), "pw-device", Dev, "pw-user", "pwnet"}
    End Function

    <Fact>
    Public Sub PermitReleasedByItsEmployee()
        ' pwnet is the employee TSPD2, whose requests go to his manager TSPD1 (user tspu1)
        Dim D1 = Date.Today.AddDays(7), D2 = Date.Today.AddDays(8)
        ' TSPD2's RESPONSABILE is TSPD1, so a request by TSPD2 goes to TSPD1. Both have
        ' APPROVAZIONEPERMESSI set to 1.
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TSPD1', 'Anna', 'Verdi', '', 1, '01'), ('TSPD2', 'Luca', 'Bianchi', 'TSPD1', 1, '01')")
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME) VALUES ('tspu1', 'tspu1', 'Anna', 'Verdi')")
        ' pwnet acts as TSPD2 and the manager has a user of his own, tspu1, through the same kind
        ' of link.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TSPD2'), ('tspu1', '01', 2, 'TSPD1')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, TIPOGIUST, DITTA) VALUES ('TSPG', 'Ferie', 1, 2, '01')")
        ' Puts TSPD2 in team TSPQ in an_hr_dip_coac, which is also removed in Finally.
        Sql("INSERT INTO an_hr_dip_coac (CODDIPENDENTE, SQUADRA, DITTA) VALUES ('TSPD2', 'TSPQ', '01')")
        Try
            Dim H = Mobile("t-pp1")
            ' The employee creates the request for two future days, a week ahead, with
            ' justification TSPG.
            Dim R = Send("POST", "PegasoMobile.svc/HR/permits", "{""employee"":""TSPD2"",""justificative"":""TSPG"",""startDate"":""" & D1.ToString("yyyy-MM-dd") & """,""endDate"":""" & D2.ToString("yyyy-MM-dd") & """,""note"":""Ferie""}", H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' K stays the JSON text of the key and is concatenated into the URLs that follow.
            Dim K = JsonValue(R.Body, "key")
            ' A request that has just been created reads as "In attesa".
            Assert.Equal("In attesa", JsonValue(Send("GET", "PegasoMobile.svc/HR/permits/" & K, Nothing, H).Body, "approvalStateDesc"))
            ' A PATCH with no body is the employee's release of the request.
            R = Send("PATCH", "PegasoMobile.svc/HR/permits/" & K & "/approval", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("true", JsonValue(R.Body, "result"))
            R = Send("GET", "PegasoMobile.svc/HR/permits/" & K, Nothing, H)
            ' After the release the state reads as "Rilasciata". The body is shown on failure.
            Assert.True(JsonValue(R.Body, "approvalStateDesc") = "Rilasciata", R.Body)
            ' a released request is not released again
            Assert.Equal(HttpStatusCode.Forbidden, Send("PATCH", "PegasoMobile.svc/HR/permits/" & K & "/approval", Nothing, H).Status)
        Finally
            ' The request is deleted by employee, because its key is only known as text inside the
            ' Try.
            Sql("DELETE FROM dt_giustif_rich WHERE DIPENDENTE = 'TSPD2'")
            Sql("DELETE FROM an_hr_dip_coac WHERE CODDIPENDENTE = 'TSPD2'")
            Sql("DELETE FROM an_hr_giustif WHERE CODICE = 'TSPG'")
            ' Links are deleted by element code, which covers both pwnet's and tspu1's.
            Sql("DELETE FROM an_utenti_leel WHERE CODICEELEMENTO IN ('TSPD1', 'TSPD2')")
            Sql("DELETE FROM an_utenti WHERE CODICE = 'tspu1'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE IN ('TSPD1', 'TSPD2')")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pp1'")
        End Try
    End Sub

    <Fact>
    Public Sub PermitOfATopEmployeeWhoIsHisOwnManager()
        ' pwnet is TSPD5, top of the chain, whose RESPONSABILE is his own code: he approves his own request
        Dim D1 = Date.Today.AddDays(7), D2 = Date.Today.AddDays(8)
        ' RESPONSABILE is the employee's own code, so he is the top of his own chain.
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TSPD5', 'Anna', 'Verdi', 'TSPD5', 1, '01')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TSPD5')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, TIPOGIUST, DITTA) VALUES ('TSPG', 'Ferie', 1, 2, '01')")
        Sql("INSERT INTO an_hr_dip_coac (CODDIPENDENTE, SQUADRA, DITTA) VALUES ('TSPD5', 'TSPQ', '01')")
        Try
            Dim R = Send("POST", "PegasoMobile.svc/HR/permits", "{""employee"":""TSPD5"",""justificative"":""TSPG"",""startDate"":""" & D1.ToString("yyyy-MM-dd") & """,""endDate"":""" & D2.ToString("yyyy-MM-dd") & """,""note"":""Ferie""}", Mobile("t-pp4"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The stored request takes TSPD5 himself as its manager.
            Assert.Equal("TSPD5", Sql("SELECT RESPONSABILE FROM dt_giustif_rich WHERE DIPENDENTE = 'TSPD5'"))
        Finally
            Sql("DELETE FROM dt_giustif_rich WHERE DIPENDENTE = 'TSPD5'")
            Sql("DELETE FROM an_hr_dip_coac WHERE CODDIPENDENTE = 'TSPD5'")
            Sql("DELETE FROM an_hr_giustif WHERE CODICE = 'TSPG'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEELEMENTO = 'TSPD5'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE = 'TSPD5'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pp4'")
        End Try
    End Sub

    ' An activity report of customer TSPC1 made by the app (operator TSPD3, pwnet's employee): its key.
    Friend Shared Function Rapportino(H As String()) As Integer
        ' Inserts the customer, numbering, operator and link the report needs. The caller's
        ' Pulisci deletes them by the same codes.
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, DITTA) VALUES ('TSPC1', 'Cliente rapportini', 'Cliente rapportini', 'CLIENTE', '01')")
        ' Configures group RAPP with VALORI RTSP1 for the report's number.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, VALORI, CONDIZIONE) VALUES ('01', 'RAPP', 'RAPP', 1, 'Rapportini', 'V', 'RTSP1', '')")
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, DITTA) VALUES ('TSPD3', 'Mario', 'Rossi', '01')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TSPD3')")
        ' Creates today's report for TSPC1 with one timetable row for TSPD3 and one material.
        Dim R = Send("POST", "PegasoMobile.svc/reports/CreateActivityReport", "{""date"":""" & Date.Today.ToString("yyyy-MM-dd") & "T00:00:00"",""customer"":""TSPC1"",""note"":""Manutenzione"",""workOrder"":"""",""additionalNotes"":""""," &
                     """timetable"":[{""key"":0,""employee"":{""code"":""TSPD3""},""startTime"":""08:30"",""endTime"":""10:00"",""duration"":5400000000,""tripDuration"":0,""tripLength"":0,""type"":0,""urgent"":false,""warranty"":false,""project"":{""code"":0,""value"":""""},""freeExit"":false,""activityEnded"":true,""note"":""""}]," &
                     """materials"":[{""material"":""Cavo"",""selectedqty"":2,""selectedum"":""NR""}]}", H)
        ' This asserts inside the helper, so on failure the caller's K is still 0 when its Finally
        ' runs Pulisci.
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Return CInt(JsonValue(R.Body, "key"))
    End Function

    ''' <summary>
    ''' Deletes the mail documents before their mails, and the archive rows before the attachments,
    ''' because each of those deletes finds its rows through a subquery on the table deleted next.
    ''' Report children go before the head, and the master data and the device come last.
    ''' </summary>
    Friend Shared Sub Pulisci(K As Integer, Dev As String)
        Sql("DELETE FROM dt_arch_mailxinv_doc WHERE CHIAVEMAIL IN (SELECT CHIAVE FROM dt_arch_mailxinv WHERE CODICEINTESTATARIO = 'TSPC1')")
        Sql("DELETE FROM dt_arch_mailxinv WHERE CODICEINTESTATARIO = 'TSPC1'")
        ' Archive rows are matched either as the report's attachments or by reference type RAPP or
        ' RAPPORTINO and customer TSPC1. The second match covers the archived PDF of the mail.
        Sql("DELETE FROM dt_arch WHERE CODICE IN (SELECT CODICEDOCUMENTO FROM dt_rapportini_all WHERE CHIAVERAPPORTINO = ?) OR (TIPORIFERIMENTO IN ('RAPP', 'RAPPORTINO') AND ELEINTESTATARIO = 'TSPC1')", K)
        Sql("DELETE FROM dt_rapportini_all WHERE CHIAVERAPPORTINO = ?", K)
        ' TSPT is inserted only by the attachment test. For the mail test this matches no row.
        Sql("DELETE FROM an_tipidoc WHERE CODICE = 'TSPT'")
        Sql("DELETE FROM dt_rapportini_mat WHERE CHIAVERAPPORTINO = ?", K)
        Sql("DELETE FROM dt_rapportini_ore WHERE CHIAVERAPPORTINO = ?", K)
        Sql("DELETE FROM dt_rapportini_head WHERE CHIAVE = ?", K)
        Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'RAPP' AND VALORI = 'RTSP1'")
        Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TSPD3'")
        Sql("DELETE FROM an_hr_dipendenti WHERE CODICE = 'TSPD3'")
        Sql("DELETE FROM an_enti WHERE CODICE = 'TSPC1'")
        Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = ?", Dev)
    End Sub

    <Fact>
    Public Sub AttachmentUploadedToAReportIsListed()
        ' K starts at 0 so Pulisci can run even when the report was never created.
        Dim K = 0
        Try
            Dim H = Mobile("t-pp2")
            K = Rapportino(H)
            Sql("INSERT INTO an_tipidoc (CODICE, DESCRIZIONE, DITTA) VALUES ('TSPT', 'Foto dei test', '01')")
            Dim Body As String
            ' The upload is multipart, so it does not go through Send. Using disposes the client
            ' and the form, and the form disposes the parts added to it.
            Using C As New HttpClient(), F As New MultipartFormDataContent()
                ' The file part is posted under the field name "file" with a file name and UTF-8
                ' text bytes as its content.
                F.Add(New ByteArrayContent(Text.Encoding.UTF8.GetBytes("foto del cantiere")), "file", "cantiere.txt")
                F.Add(New StringContent("TSPT"), "type")
                F.Add(New StringContent("Foto del cantiere"), "description")
                ' The form is the content of a POST to the same base URL Send uses, with the
                ' report key in StrReportKey.
                Dim Req As New HttpRequestMessage(HttpMethod.Post, Base & "PegasoMobile.svc/reports/CreateReportAttachment?StrReportKey=" & K) With {.Content = F}
                ' Copies the header pairs: for six entries i takes 0, 2 and 4.
                ' TryAddWithoutValidation adds the Bearer value and the pw- headers as given.
                For i = 0 To H.Length - 2 Step 2 : Req.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Next
                ' .Result waits synchronously for the response, and below for its body.
                Dim Risposta = C.SendAsync(Req).Result
                Body = Risposta.Content.ReadAsStringAsync().Result
                Assert.True(Risposta.StatusCode = HttpStatusCode.OK, Body)
            End Using
            Dim R = Send("GET", "PegasoMobile.svc/reports/GetReportAttachments?StrReportKey=" & K, Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Contains("Foto del cantiere", R.Body)
            ' The key in the upload's response must equal the stored attachment row of type TSPT
            ' for this report.
            Assert.Equal(JsonValue(Body, "key"), CStr(Sql("SELECT CHIAVE FROM dt_rapportini_all WHERE CHIAVERAPPORTINO = ? AND TIPODOCUMENTO = 'TSPT'", K)))
        Finally
            Pulisci(K, "t-pp2")
        End Try
    End Sub

    <Fact>
    Public Sub ReportSentByMailIsQueued()
        Dim K = 0
        Try
            Dim H = Mobile("t-pp3")
            K = Rapportino(H)
            ' extra lists the address the mail goes to besides the report's own recipients.
            Dim R = Send("POST", "PegasoMobile.svc/reports/SendReportEmail?StrReportKey=" & K, "{""extra"":[""cliente@example.com""]}", H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Contains("cliente@example.com", R.Body)
            ' the mail of template RAPP to the address, with the report's PDF archived as its document
            Dim Mail = Sql("SELECT CHIAVE FROM dt_arch_mailxinv WHERE CODICEINTESTATARIO = 'TSPC1' AND INDIRIZZODESTINATARIO = 'cliente@example.com' AND MODELLOMAIL = 'RAPP'")
            Assert.NotNull(Mail)
            ' The mail's document joins the archive by code, and the archive row must refer to
            ' RAPP.
            Assert.Equal("RAPP", CStr(Sql("SELECT a.TIPORIFERIMENTO FROM dt_arch_mailxinv_doc d JOIN dt_arch a ON a.CODICE = d.CODICEDOCUMENTO WHERE d.CHIAVEMAIL = ?", Mail)))
            ' Sending marks the report head as sent with INVIATO = 1.
            Assert.Equal(1, CInt(Sql("SELECT INVIATO FROM dt_rapportini_head WHERE CHIAVE = ?", K)))
        Finally
            Pulisci(K, "t-pp3")
        End Try
    End Sub
End Class
