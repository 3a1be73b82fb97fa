' PegasoMobile.svc changeApproval over HTTP: the approver's comment sent with the app's approval is logged on the project's
' approval activity. Project and its topic are the test's own, waiting for approval as the kernel stores it.
Public Class ProgettoApprovazioneCommentoTests
    <Fact>
    Public Sub ApprovalCommentIsLoggedOnTheProject()
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TPACA', 'Argomento approvazioni app', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TPACT', 'Tipo approvazioni app', '01')")
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI, APPROVATO) VALUES ('01', 'TPAC1', 'NUO', 'TPACA', 'TPACT', 'Acquisto banco prova', 'descrizione', NOW(), 'pwnet', 'pwnet', 'pwnet', -1)")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TPAC1'"))
        Try
            Dim H = {"Authorization", "Bearer " & MobileToken("t-tpac1"), "pw-device", "t-tpac1", "pw-user", "pwnet"}
            Dim R = Send("POST", "PegasoMobile.svc/changeApproval", "{""key"":" & K & ",""approved"":true,""comment"":""Spesa prevista a budget""}", H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            Assert.Equal("1", JsonValue(R.Body, "approvalState"))
            ' the approval activity (TipoAttivita.ApprovazioneTicket) carries it
            Assert.Equal("Spesa prevista a budget", CStr(Sql("SELECT NOTA FROM dt_ticket_att WHERE CHIAVETICKET = ? AND TIPO = 23", K)))
        Finally
            Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET = ?", K)
            Sql("DELETE FROM dt_ticket WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TPACA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TPACT'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-tpac1'")
        End Try
    End Sub
End Class
