' Portali.svc over HTTP: the activities of a support ticket read as words of the ticket management's dictionary
Public Class AttivitaTicketPortaleTests
    <Fact>
    Public Sub InsertedTicketActivityReadsAsWords()
        ' Topic, type, setup row and entity below are the codes the ticket insert refers to, all
        ' removed in the Finally block.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TATPE')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TATPE', 'CLIENTE', 'Cliente attività', '01')")
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TATPA', 'Assistenza', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TATPT', 'Guasto', '01')")
        Sql("INSERT INTO dt_ticket_imp (ARGOMENTO, TIPO, ATTIVO, FUNZIONE, GRUPPO, UTENTE, DITTA) VALUES ('TATPA', 'TATPT', 1, 4, '', '', '01')")
        ' Two numbering parts: the fixed value TA, then a 5-digit number from counter TATK padded
        ' to fixed length, so the first ticket is TA plus 00001, that is TA00001.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, LUNGHEZZA, VALORI, TABELLA, DATABASE, RICERCACODICE, RICERCADESCRIZIONE, CONDIZIONE, STATO, ELEMENTI, LUNGHEZZAFISSA, SIGLA) VALUES " &
            "('01', 'TICKET', 'A_TATPA', 1, 'Prefisso', 'V', 2, 'TA', '', '', '', '', '', '', '', '', ''), ('01', 'TICKET', 'A_TATPA', 2, 'Numero', 'N', 5, 'TATK', '', '', '', '', '', '', '', 'true', '')")
        Try
            Dim H = {"Authorization", "Bearer " & MobileToken("t-atp1"), "pw-device", "t-atp1", "pw-user", "pwnet"}
            Dim Body As String
            ' The ticket goes as multipart form data with its JSON in the "data" part, so
            ' HttpClient is used directly instead of Send.
            Using C As New HttpClient(), F As New MultipartFormDataContent()
                F.Add(New StringContent("{""Company"":""01"",""Entity"":""TATPE"",""Argument"":""TATPA"",""Type"":""TATPT"",""Priority"":0,""Subject"":""Stampante ferma"",""Description"":""non stampa""}"), "data")
                Dim Req As New HttpRequestMessage(HttpMethod.Post, Base & "Portali.svc/support/ticket") With {.Content = F}
                ' Steps by 2 over the name/value pairs of H; TryAddWithoutValidation keeps the
                ' custom pw- headers from being rejected.
                For i = 0 To H.Length - 2 Step 2 : Req.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Next
                Body = C.SendAsync(Req).Result.Content.ReadAsStringAsync().Result
            End Using
            Assert.Equal("TA00001", JsonValue(Body, "Number"))
            Dim R = Send("GET", "Portali.svc/support/ticket/01/" & JsonValue(Body, "Key") & "/activities?from=", Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' the insertion by the signed-in user, then when: "<b>Tu</b> hai inserito il ticket TA00001 il dd/MM/yyyy alle HH:mm"
            Assert.Matches("<b>(Tu|You)</b> (hai inserito il ticket|entered ticket) TA00001 (il|on) " & Date.Today.ToString("dd/MM/yyyy") & " (alle|at) \d\d:\d\d", R.Body.Replace("\/", "/"))
            Assert.DoesNotContain("msg", R.Body)
        Finally
            ' Activities are deleted before the tickets they belong to.
            Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET IN (SELECT CHIAVE FROM dt_ticket WHERE CODICEELEMENTO = 'TATPE')")
            Sql("DELETE FROM dt_ticket WHERE CODICEELEMENTO = 'TATPE'")
            ' Removing counter TATK lets the next run number its ticket TA00001 again.
            Sql("DELETE FROM pw_contatori WHERE CODICE = 'TATK'")
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'TICKET' AND CODICE = 'A_TATPA'")
            Sql("DELETE FROM dt_ticket_imp WHERE ARGOMENTO = 'TATPA'")
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TATPA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TATPT'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TATPE'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TATPE'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-atp1'")
        End Try
    End Sub
End Class
