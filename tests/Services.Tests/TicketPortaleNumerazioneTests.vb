' Portali.svc/support/ticket over HTTP on the started site: the support tickets a customer opens one after the other, on a topic
' with no numbering of its own, take consecutive numbers from the shipped generic ticket numbering.
Public Class TicketPortaleNumerazioneTests
    ''' <summary>
    ''' Opens one ticket for customer TTPNE on topic TTPNA and type TTPNT, sending the JSON as the
    ''' form field "data". It returns the raw reply body for JsonValue to read.
    ''' </summary>
    Private Shared Function ApriTicket(H As String()) As String
        Using C As New HttpClient(), F As New MultipartFormDataContent()
            F.Add(New StringContent("{""Company"":""01"",""Entity"":""TTPNE"",""Argument"":""TTPNA"",""Type"":""TTPNT"",""Priority"":0,""Subject"":""Stampante ferma"",""Description"":""non stampa""}"), "data")
            Dim Req As New HttpRequestMessage(HttpMethod.Post, Base & "Portali.svc/support/ticket") With {.Content = F}
            ' Headers come as name/value pairs in one array, added two at a time.
            For i = 0 To H.Length - 2 Step 2 : Req.Headers.TryAddWithoutValidation(H(i), H(i + 1)) : Next
            Return C.SendAsync(Req).Result.Content.ReadAsStringAsync().Result
        End Using
    End Function

    <Fact>
    Public Sub TwoTicketsTakeConsecutiveNumbers()
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TTPNE')")
        Sql("INSERT INTO an_enti (CODICE, TIPO, RAGIONE, DITTA) VALUES ('TTPNE', 'CLIENTE', 'Cliente ticket', '01')")
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TTPNA', 'Assistenza', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TTPNT', 'Guasto', '01')")
        ' Sets the ticket rule for this topic and type to active; it sets no numbering of its own.
        Sql("INSERT INTO dt_ticket_imp (ARGOMENTO, TIPO, ATTIVO, FUNZIONE, GRUPPO, UTENTE, DITTA) VALUES ('TTPNA', 'TTPNT', 1, 4, '', '', '01')")
        Dim H = {"Authorization", "Bearer " & MobileToken("t-ttpn1"), "pw-device", "t-ttpn1", "pw-user", "pwnet"}
        ' The tickets are opened one after the other with the same headers, so they draw from one
        ' counter in sequence.
        Dim N1 = JsonValue(ApriTicket(H), "Number")
        Dim N2 = JsonValue(ApriTicket(H), "Number")
        Assert.Matches("^\d+$", N1)
        ' If the first number is 41, the second must be 42; a number made only of digits lets both
        ' convert with CLng.
        Assert.Equal(CLng(N1) + 1, CLng(N2))
    End Sub
End Class
