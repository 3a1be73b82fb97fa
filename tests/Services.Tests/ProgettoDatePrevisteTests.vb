' PegasoMobile.svc ChangeExpectedDates over HTTP: the app moves a project's expected dates, and the activity this logs, which
' the project's other users get as a notification, reads in the ticket management's words. Project, topic and user are the test's own.
Public Class ProgettoDatePrevisteTests
    <Fact>
    Public Sub ExpectedDatesChangeIsNotifiedInWords()
        ' The project's ARGOMENTO and TIPO must name rows of these two tables.
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TPDPA', 'Argomento date', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TPDPT', 'Tipo date', '01')")
        ' tpdpu is the other user who should receive the notification.
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME) VALUES ('tpdpu', 'tpdpu', 'Gino', 'Neri')")
        ' The project is in state INC, entered by pwnet and assigned to pwnet, and involves pwnet
        ' and tpdpu.
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', 'TPDP1', 'INC', 'TPDPA', 'TPDPT', 'Nuovo impianto', 'descrizione', NOW(), 'pwnet', 'pwnet', 'pwnet,tpdpu')")
        ' MAX(CHIAVE) picks the newest project numbered TPDP1.
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TPDP1'"))
        ' The Finally block runs the cleanup even when an assert fails.
        Try
            ' One token for device t-tpdp1 serves both calls: first as pwnet, then as tpdpu.
            Dim Token = MobileToken("t-tpdp1")
            ' The dates are sent in ISO form with a Z suffix and are expected back as 20/12/2026
            ' and 22/12/2026.
            Dim R = Send("POST", "PegasoMobile.svc/ChangeExpectedDates", "{""key"":" & K & ",""startDate"":""2026-12-20T08:00:00.000Z"",""endDate"":""2026-12-22T17:00:00.000Z""}", "Authorization", "Bearer " & Token, "pw-device", "t-tpdp1", "pw-user", "pwnet")
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' Notifications are read as tpdpu with an empty lastSync. Escaped \/ in the JSON
            ' becomes / again, so the dd/MM/yyyy dates can be matched.
            Dim Note = Send("GET", "PegasoMobile.svc/getNotifications?lastSync=", Nothing, "Authorization", "Bearer " & Token, "pw-device", "t-tpdp1", "pw-user", "tpdpu").Body.Replace("\/", "/")
            ' The pattern accepts Italian or English labels. The start and end parts are joined by
            ' &nbsp;.
            Assert.Matches("(Data inizio prevista|Expected start date): 20/12/2026&nbsp;(Data fine prevista|Expected end date): 22/12/2026", Note)
            ' Neither raw key may appear in place of words.
            Assert.DoesNotContain("havariatodatecompletamentoprev", Note)
            Assert.DoesNotContain("nuovivalori", Note)
        Finally
            ' Notifications and activities go before the project; the registry rows and the
            ' device's access row go after it.
            Sql("DELETE FROM pw_notifiche WHERE UTENTENOTIFICA = 'tpdpu'")
            Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET = ?", K)
            Sql("DELETE FROM dt_ticket WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TPDPA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TPDPT'")
            Sql("DELETE FROM an_utenti WHERE CODICE = 'tpdpu'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-tpdp1'")
        End Try
    End Sub

    <Fact>
    Public Sub DatesChangeInvolvesTheUserBesideALongerCode()
        ' pwnet2 is involved, pwnet (the project's author) not yet: the change involves pwnet too
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TPDPA', 'Argomento date', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TPDPT', 'Tipo date', '01')")
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME) VALUES ('pwnet2', 'pwnet2', 'Gino', 'Neri')")
        ' UTENTICOINVOLTI holds only pwnet2, which contains pwnet as a prefix, so a plain text
        ' search would already find pwnet in it.
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', 'TPDP2', 'INC', 'TPDPA', 'TPDPT', 'Nuovo impianto', 'descrizione', NOW(), 'pwnet', 'pwnet2', 'pwnet2')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TPDP2'"))
        Try
            ' The change is sent as pwnet, the project's author, with its own device t-tpdp2.
            Dim R = Send("POST", "PegasoMobile.svc/ChangeExpectedDates", "{""key"":" & K & ",""startDate"":""2026-12-20T08:00:00.000Z"",""endDate"":""2026-12-22T17:00:00.000Z""}", "Authorization", "Bearer " & MobileToken("t-tpdp2"), "pw-device", "t-tpdp2", "pw-user", "pwnet")
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' The stored list is split on commas and checked for an exact element, so pwnet counts
            ' only as a separate entry, never as part of pwnet2.
            Assert.Contains("pwnet", CStr(Sql("SELECT UTENTICOINVOLTI FROM dt_ticket WHERE CHIAVE = ?", K)).Split(","c))
        Finally
            ' Same cleanup order as the first test, keyed to pwnet2 and t-tpdp2.
            Sql("DELETE FROM pw_notifiche WHERE UTENTENOTIFICA = 'pwnet2'")
            Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET = ?", K)
            Sql("DELETE FROM dt_ticket WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TPDPA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TPDPT'")
            Sql("DELETE FROM an_utenti WHERE CODICE = 'pwnet2'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-tpdp2'")
        End Try
    End Sub
End Class
