' PrjApproval.svc/ApproveProject over HTTP on a project that involves another user: the approval notifies him inside its
' transaction while the kernel marks the approver's own notifications of the project read on another connection; the
' approver has his answer at once (well within MariaDB's 50 s lock wait) and his notification is marked read.
Public Class ApprovazioneProgettoCoinvoltiTests
    Implements IDisposable

    Public Sub New()
        Pulisci()
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TAPCA', 'Argomento approvazioni', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, CATEGORIA, DITTA) VALUES ('TAPCT', 'Approvazione spese', 1, '01')")
        Sql("INSERT INTO an_utenti (CODICE, UTENTE, NOME, COGNOME) VALUES ('tapcu', 'tapcu', 'Paola', 'Riva')")
    End Sub

    Private Sub Pulisci()
        Sql("DELETE FROM pw_notifiche WHERE PROGRAMMAORIGINE = 'GestioneTicket' AND KORIGINE IN (SELECT CHIAVE FROM dt_ticket WHERE NUMERO = 'TAPC1')")
        Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET IN (SELECT CHIAVE FROM dt_ticket WHERE NUMERO = 'TAPC1')")
        Sql("DELETE FROM tm_ticket_sched WHERE CHIAVETICKET IN (SELECT CHIAVE FROM dt_ticket WHERE NUMERO = 'TAPC1')")
        Sql("DELETE FROM dt_ticket WHERE NUMERO = 'TAPC1'")
        Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TAPCA'")
        Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TAPCT'")
        Sql("DELETE FROM an_utenti WHERE CODICE = 'tapcu'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Pulisci()
    End Sub

    Private Function Letto(K As Integer, Utente As String) As Integer
        Return CInt(Sql("SELECT COALESCE(MAX(LETTO), -1) FROM pw_notifiche WHERE PROGRAMMAORIGINE = 'GestioneTicket' AND KORIGINE = ? AND UTENTENOTIFICA = ?", CStr(K), Utente))
    End Function

    <Fact>
    Public Sub ApprovalIsAnsweredAtOnceAndMarksTheApproversNotificationRead()
        ' a project of tapcu waiting for its approver pwnet, and pwnet's unread notification of it
        Sql("INSERT INTO dt_ticket (DITTA, DITTAORIGINE, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI, SENDMAILNOTIFICA, APPROVATO) " &
            "VALUES ('01', '01', 'TAPC1', 'NUO', 'TAPCA', 'TAPCT', 'Spesa da approvare', 'descrizione', NOW(), 'tapcu', 'pwnet', 'tapcu,pwnet', 1, -1)")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TAPC1'"))
        Sql("INSERT INTO pw_notifiche (DITTA, CHIAVE, PROGRAMMAORIGINE, KORIGINE, TITOLONOTIFICA, UTENTENOTIFICA, DATAORANOTIFICA, LETTO) " &
            "SELECT '01', COALESCE(MAX(CHIAVE), 0) + 1, 'GestioneTicket', ?, 'Progetto da approvare', 'pwnet', NOW(), 0 FROM pw_notifiche", CStr(K))

        Dim Tempo = Diagnostics.Stopwatch.StartNew()
        Dim R = Send("POST", "PrjApproval.svc/ApproveProject", "{""Key"":" & K & ",""User"":""pwnet"",""Company"":""01"",""Result"":1,""GuestCode"":"""",""AccessGroup"":""""}",
                     "Authorization", Basic("loginpassword", "loginpassword-pw"))
        Tempo.Stop()
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Assert.Equal("", JsonValue(R.Body, "Error"))
        Assert.True(Tempo.Elapsed.TotalSeconds < 40, "answered after " & Tempo.Elapsed.TotalSeconds & " s")
        Assert.Equal(1, CInt(Sql("SELECT APPROVATO FROM dt_ticket WHERE CHIAVE = ?", K)))

        ' tapcu is notified of the approval; pwnet's notification is marked read by the kernel's own background read
        Assert.Equal(0, Letto(K, "tapcu"))
        Dim Fine = Date.Now.AddSeconds(10)
        While Letto(K, "pwnet") <> 1 AndAlso Date.Now < Fine
            Threading.Thread.Sleep(200)
        End While
        Assert.Equal(1, Letto(K, "pwnet"))
    End Sub
End Class
