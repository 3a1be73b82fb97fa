' PegasoMobile.svc over HTTP: a project assigned to another user notifies him by the assigner's name, and his notifications read as words
' of the ticket management's dictionary, not as its keys
Public Class NotificaTicketAssegnatoTests
    <Fact>
    Public Sub AssignedProjectNotificationReadsAsWords()
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TNOTA', 'Argomento notifiche', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TNOTT', 'Tipo notifiche', '01')")
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME) VALUES ('tnotu', 'tnotu', 'Paola', 'Riva')")
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', 'TNOTP1', 'INC', 'TNOTA', 'TNOTT', 'Server lento', 'descrizione', NOW(), 'pwnet', 'pwnet', 'pwnet')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TNOTP1'"))
        Try
            Dim Token = MobileToken("t-ntk1")
            Assert.Equal(HttpStatusCode.OK, Send("POST", "PegasoMobile.svc/assignProject", "{""key"":" & K & ",""assignedUser"":""tnotu""}", "Authorization", "Bearer " & Token, "pw-device", "t-ntk1", "pw-user", "pwnet").Status)
            Dim R = Send("GET", "PegasoMobile.svc/getNotifications?lastSync=", Nothing, "Authorization", "Bearer " & Token, "pw-device", "t-ntk1", "pw-user", "tnotu")
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' subject "Coinvolgimento nel progetto n. TNOTP1 - Server lento", body "Attenzione: l'utente Utente PWNET le ha assegnato il progetto numero TNOTP1" (the assigner by name)
            Assert.Matches("(Coinvolgimento nel progetto n\.|Involvement in project no\.) TNOTP1 - Server lento", R.Body)
            Assert.Matches("(l'utente Utente PWNET le ha assegnato il progetto numero|user Utente PWNET has assigned you the project number) TNOTP1", R.Body)
            Assert.DoesNotContain("coinvolgimentoprojectnumero", R.Body)
            Assert.DoesNotContain("oggettodelproject", R.Body)
        Finally
            Sql("DELETE FROM pw_notifiche WHERE UTENTENOTIFICA = 'tnotu'")
            Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET = ?", K)
            Sql("DELETE FROM tm_ticket_sched WHERE CHIAVETICKET = ?", K)
            Sql("DELETE FROM dt_ticket WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TNOTA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TNOTT'")
            Sql("DELETE FROM an_utenti WHERE CODICE = 'tnotu'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-ntk1'")
        End Try
    End Sub
End Class
