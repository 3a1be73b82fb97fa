' PegasoMobile.svc, the mobile app: projects, expense notes, activity reports, complaints and HR permits, one job each
Public Class PegasoMobileTests
    ''' <summary>Bearer token, device and user headers of the seed user logged in from device Dev.</summary>
    Private Shared Function Mobile(Dev As String) As String()
        ' Each test passes its own device id, so MobileToken's login leaves a pw_accessi_mobile
        ' row that the test's Finally removes by that device.
        Return {"Authorization", "Bearer " & MobileToken(Dev), "pw-device", Dev, "pw-user", "pwnet"}
    End Function

    <Fact>
    Public Sub ProjectStatusChange()
        ' The ticket below refers to these topic and type codes, so they are created first and
        ' deleted last.
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TPMA', 'Argomento mobile', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TPMT', 'Tipo mobile', '01')")
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES ('01', 'TPMP1', 'INC', 'TPMA', 'TPMT', 'Progetto mobile', 'descrizione', NOW(), 'pwnet', 'pwnet', 'pwnet')")
        ' MAX(CHIAVE) picks the newest ticket with this number, so a row left by an earlier run
        ' cannot stand in for the one just inserted.
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = 'TPMP1'"))
        Try
            ' Moves the ticket from INC to PAU with a comment. The body's key is the numeric
            ' CHIAVE read above.
            Dim R = Send("POST", "PegasoMobile.svc/changeProjectStatus", "{""key"":" & K & ",""statusCode"":""PAU"",""comment"":""In attesa del cliente""}", Mobile("t-pm2"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The response returns the new state as an object whose code is PAU.
            Assert.Contains("""state"":{""code"":""PAU""", R.Body)
            Assert.Equal("PAU", Sql("SELECT STATOTICKET FROM dt_ticket WHERE CHIAVE = ?", K))
            ' The comment is stored on the activity row that records the move from INC to PAU, not
            ' on the ticket.
            Assert.Equal("In attesa del cliente", Sql("SELECT NOTA FROM dt_ticket_att WHERE CHIAVETICKET = ? AND STATOTICKETORIGINE = 'INC' AND STATOTICKET = 'PAU'", K))
        Finally
            ' Activity and schedule rows go before the ticket they refer to. The test inserts no
            ' tm_ticket_sched rows, so this removes whatever the status change wrote there.
            Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET = ?", K)
            Sql("DELETE FROM tm_ticket_sched WHERE CHIAVETICKET = ?", K)
            Sql("DELETE FROM dt_ticket WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TPMA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TPMT'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pm2'")
        End Try
    End Sub

    <Fact>
    Public Sub ProjectSearchByDescriptionInAscendingOrder()
        ' The two tickets share the word 'tetto' only in DESCRIZIONE, and TPMS2 has the smaller
        ' DATAFINEPREVISTA value.
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TPMA', 'Argomento mobile', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, DITTA) VALUES ('TPMT', 'Tipo mobile', '01')")
        Sql("INSERT INTO dt_ticket (DITTA, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAFINEPREVISTA, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI) VALUES " &
            "('01', 'TPMS1', 'INC', 'TPMA', 'TPMT', 'Progetto uno', 'rifare il tetto del capannone', 20261220, NOW(), 'pwnet', 'pwnet', 'pwnet'), " &
            "('01', 'TPMS2', 'INC', 'TPMA', 'TPMT', 'Progetto due', 'rifare il tetto della palazzina', 20261210, NOW(), 'pwnet', 'pwnet', 'pwnet')")
        ' The Filters parameter is URL-escaped JSON. It orders by DATAFINEPREVISTA with
        ' orderDirection 0, which the assertion below expects to be ascending.
        Try
            ' the words stand only inside the descriptions; the earliest expected end comes first
            Dim R = Send("GET", "PegasoMobile.svc/searchProjects?query=tetto&argument=&assignedToMe=false&closed=false&Filters=" &
                         Uri.EscapeDataString("{""orderDetail"":""DATAFINEPREVISTA"",""orderDirection"":0}"), Nothing, Mobile("t-pm9"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' If TPMS1 were missing, IndexOf would give -1 and the second comparison would fail,
            ' so both tickets must be present with TPMS2 first. The body is shown on failure.
            Assert.True(R.Body.IndexOf("TPMS2") >= 0 AndAlso R.Body.IndexOf("TPMS2") < R.Body.IndexOf("TPMS1"), R.Body)
        Finally
            ' The ticket keys are not known here, so schedule rows are found through the ticket
            ' numbers before the tickets themselves go.
            Sql("DELETE FROM tm_ticket_sched WHERE CHIAVETICKET IN (SELECT CHIAVE FROM dt_ticket WHERE NUMERO IN ('TPMS1', 'TPMS2'))")
            Sql("DELETE FROM dt_ticket WHERE NUMERO IN ('TPMS1', 'TPMS2')")
            Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TPMA'")
            Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TPMT'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pm9'")
        End Try
    End Sub

    <Fact>
    Public Sub ExpenseNoteCreate()
        Try
            ' The header uses the fixed key 900071 and the row's noteKey repeats it. The row value
            ' 12.5 is quantity 1 times unitPrice 12.5, and it equals the header total.
            Dim R = Send("POST", "PegasoMobile.svc/createNote", "{""header"":{""key"":900071,""number"":""NSTPM1"",""date"":20261214,""description"":""Trasferta Milano"",""paymentState"":0,""total"":12.5,""approvedTotal"":0,""paidTotal"":0,""user"":""pwnet""}," &
                         """rows"":[{""key"":1,""noteKey"":900071,""type"":0,""date"":20261214,""description"":""Pranzo"",""expenceType"":""VITTO"",""location"":""Milano"",""quantity"":1,""unitPrice"":12.5,""currency"":""EUR"",""exchangeRate"":1,""value"":12.5}]}", Mobile("t-pm3"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("true", JsonValue(R.Body, "result"))
            ' The service returns the stored id as pwKey. ToString lets it be compared with the
            ' JSON text.
            Assert.Equal(Sql("SELECT id FROM dt_notaspesa WHERE number = 'NSTPM1'").ToString, JsonValue(R.Body, "pwKey"))
            ' The row is found by the noteKey sent, not by the id the database gave the header.
            Assert.Equal(12.5D, CDec(Sql("SELECT value FROM dt_notaspesa_rows WHERE noteId = 900071 AND expenceType = 'VITTO'")))
        Finally
            ' Header and rows are deleted by the number and noteKey the test chose.
            Sql("DELETE FROM dt_notaspesa WHERE number = 'NSTPM1'")
            Sql("DELETE FROM dt_notaspesa_rows WHERE noteId = 900071")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pm3'")
        End Try
    End Sub

    <Fact>
    Public Sub ActivityReportCreateAndList()
        ' Today's ISO date serves both as the report's date and as both ends of the GetReports
        ' range, so the new report falls inside it.
        Dim Oggi = Date.Today.ToString("yyyy-MM-dd")
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, DITTA) VALUES ('TPMC1', 'Cliente rapportini', 'Cliente rapportini', 'CLIENTE', '01')")
        ' Configures group RAPP with VALORI RTPM1. The number returned for the report must be
        ' RTPM1.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, VALORI, CONDIZIONE) VALUES ('01', 'RAPP', 'RAPP', 1, 'Rapportini', 'V', 'RTPM1', '')")
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, DITTA) VALUES ('TPMD1', 'Mario', 'Rossi', '01')")
        ' TIPOELEMENTO 2 links pwnet to employee TPMD1, the operator named in the timetable.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TPMD1')")
        ' K starts at 0 so the Finally block can use it even when creation fails before a key is
        ' read.
        Dim K = 0
        Try
            Dim H = Mobile("t-pm4")
            Dim R = Send("POST", "PegasoMobile.svc/reports/CreateActivityReport", "{""date"":""" & Oggi & "T00:00:00"",""customer"":""TPMC1"",""note"":""Manutenzione"",""workOrder"":"""",""additionalNotes"":""""," &
                         """timetable"":[{""key"":0,""employee"":{""code"":""TPMD1""},""startTime"":""08:30"",""endTime"":""10:00"",""duration"":5400000000,""tripDuration"":0,""tripLength"":0,""type"":0,""urgent"":false,""warranty"":false,""project"":{""code"":0,""value"":""""},""freeExit"":false,""activityEnded"":true,""note"":""""}]," &
                         """materials"":[{""material"":""Cavo"",""selectedqty"":2,""selectedum"":""NR""}]}", H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("RTPM1", JsonValue(R.Body, "number"))
            ' The new report's key from the response drives the material check, the list check and
            ' the cleanup.
            K = CInt(JsonValue(R.Body, "key"))
            Assert.Equal("Cavo", Sql("SELECT MATERIALEINSERITO FROM dt_rapportini_mat WHERE CHIAVERAPPORTINO = ?", K))
            ' Searches for 'rapportini' with mineOnly=true over a single day.
            R = Send("GET", "PegasoMobile.svc/reports/GetReports?query=rapportini&mineOnly=true&DateFrom=" & Oggi & "&DateTo=" & Oggi, Nothing, H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The comma after the key keeps a longer key that begins with the same digits from
            ' matching.
            Assert.Contains("""key"":" & K & ",", R.Body)
            Assert.Contains("""startTime"":""08:30""", R.Body)
        Finally
            ' Materials and hours go before the report head. The configuration, link, employee and
            ' customer go afterwards.
            Sql("DELETE FROM dt_rapportini_mat WHERE CHIAVERAPPORTINO = ?", K)
            Sql("DELETE FROM dt_rapportini_ore WHERE CHIAVERAPPORTINO = ?", K)
            Sql("DELETE FROM dt_rapportini_head WHERE CHIAVE = ?", K)
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'RAPP' AND VALORI = 'RTPM1'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TPMD1'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE = 'TPMD1'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TPMC1'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pm4'")
        End Try
    End Sub

    <Fact>
    Public Sub ComplaintComment()
        ' TIPOELEMENTO 1 links pwnet to TPMC2, the ELEMENTO of the complaint inserted next.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 1, 'TPMC2')")
        Sql("INSERT INTO dt_reclami (NUMERORECLAMO, DATARECLAMO, TIPOLOGIARECLAMO, ELEMENTO, STATORECLAMO, QUANTITARECLAMO, SEGNALAZIONECLIENTE, DITTAORIGINE, DITTA, DATACREAZIONE, USERCREAZIONE) VALUES ('RCTPM1', 20261214, 1, 'TPMC2', 0, 2, 'Pezzo rotto', '01', '01', 20261214, 'pwnet')")
        Dim K = CInt(Sql("SELECT CHIAVE FROM dt_reclami WHERE NUMERORECLAMO = 'RCTPM1'"))
        Try
            Dim H = Mobile("t-pm5")
            ' The body is a JSON string literal, which is why the text is wrapped in escaped
            ' quotes.
            Dim R = Send("POST", "PegasoMobile.svc/complaints/" & K & "/comments", """Merce arrivata rotta""", H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            Assert.Equal("Merce arrivata rotta", Sql("SELECT NOTA FROM dt_reclami_note WHERE CHIAVERECLAMO = ?", K))
            R = Send("GET", "PegasoMobile.svc/complaints/" & K, Nothing, H)
            Assert.Equal("RCTPM1", JsonValue(R.Body, "number"))
            ' The comments are listed with an empty from, and the first content must be the
            ' comment just posted.
            R = Send("GET", "PegasoMobile.svc/complaints/" & K & "/comments?from=", Nothing, H)
            Assert.Equal("Merce arrivata rotta", JsonValue(R.Body, "content"))
        Finally
            Sql("DELETE FROM dt_reclami_note WHERE CHIAVERECLAMO = ?", K)
            ' dt_reclami_note_accessi is not inserted by the test, so this removes what posting or
            ' reading the comment wrote.
            Sql("DELETE FROM dt_reclami_note_accessi WHERE CHIAVERECLAMO = ?", K)
            Sql("DELETE FROM dt_reclami WHERE CHIAVE = ?", K)
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TPMC2'")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pm5'")
        End Try
    End Sub

    <Fact>
    Public Sub PermitRejectedByManager()
        ' pwnet is the manager (TPMD3, top of the chain) of TPMD4, whose released request he rejects
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TPMD3', 'Anna', 'Verdi', '', 1, '01'), ('TPMD4', 'Luca', 'Bianchi', 'TPMD3', 0, '01')")
        ' pwnet is linked to TPMD3, the RESPONSABILE of TPMD4 and of the request below.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TPMD3')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, DITTA) VALUES ('TPMG', 'Permesso', 1, '01')")
        ' The request has fixed key 990901, manager TPMD3 and STATOAPPROVAZIONE 2, the released
        ' state that this PUT acts on.
        Sql("INSERT INTO dt_giustif_rich (CHIAVE, DIPENDENTE, DATARICHIESTA, CODGIUSTIF, DATAINIZIO, DATAFINE, NOTA, RESPONSABILE, STATOAPPROVAZIONE, DITTA) VALUES (990901, 'TPMD4', 20261214, 'TPMG', '2026-12-21 08:00:00', '2026-12-21 12:00:00', 'Visita medica', 'TPMD3', 2, '01')")
        Try
            Dim H = Mobile("t-pm6")
            ' approved false carries the rejection, with the note as its reason.
            Dim R = Send("PUT", "PegasoMobile.svc/HR/permits/990901/approval", "{""approved"":false,""note"":""Periodo di chiusura""}", H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' A rejection sets STATOAPPROVAZIONE to 3 and records the acting user in
            ' USERAPPROVAZIONE. If either is missing, the query returns no row.
            Assert.Equal("pwnet", Sql("SELECT USERAPPROVAZIONE FROM dt_giustif_rich WHERE CHIAVE = 990901 AND STATOAPPROVAZIONE = 3"))
            R = Send("GET", "PegasoMobile.svc/HR/permits/990901", Nothing, H)
            ' State 3 is described as "Non approvata".
            Assert.Equal("Non approvata", JsonValue(R.Body, "approvalStateDesc"))
            ' The employee description is name and surname joined by one space.
            Assert.Equal("Luca Bianchi", JsonValue(R.Body, "employeeDesc"))
        Finally
            ' The request goes first, then the justification code, the link and the employees it
            ' refers to.
            Sql("DELETE FROM dt_giustif_rich WHERE CHIAVE = 990901")
            Sql("DELETE FROM an_hr_giustif WHERE CODICE = 'TPMG'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TPMD3'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE IN ('TPMD3', 'TPMD4')")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pm6'")
        End Try
    End Sub
    <Fact>
    Public Sub NightPermitApproved()
        ' pwnet (TPMD3, top of the chain) approves TPMD4's permit from 03:00 to 05:00 on the 22nd, inside the
        ' 22:00-06:00 night shift that began on the 21st
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, RESPONSABILE, APPROVAZIONEPERMESSI, DITTA) VALUES ('TPMD3', 'Anna', 'Verdi', '', 1, '01'), ('TPMD4', 'Luca', 'Bianchi', 'TPMD3', 0, '01')")
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TPMD3')")
        Sql("INSERT INTO an_hr_giustif (CODICE, DESCRIZIONE, RICHIESTAAPPROVAZIONE, DITTA) VALUES ('TPMG', 'Permesso', 1, '01')")
        ' Gives TPMD4 a row in an_hr_dip_coac, as NightPermitApproved needs for the shift-based
        ' approval.
        Sql("INSERT INTO an_hr_dip_coac (CODDIPENDENTE, DITTA) VALUES ('TPMD4', '01')")
        ' The shift runs from 22:00 to 06:00, crossing midnight. Its eight theoretical hours are
        ' 22:00 to 24:00 plus 00:00 to 06:00, with an empty break.
        Sql("INSERT INTO an_turni (CODICE, ORAINIZIOTURNO, ORAFINETURNO, ORAINIZIOPAUSA, ORAFINEPAUSA, ORETEORICHE, DITTA) VALUES ('TPMT', '22:00', '06:00', '00:00', '00:00', 8, '01')")
        ' The shift is assigned to TPMD4 on two consecutive GIORNO values: the day it begins and
        ' the day the permit falls on.
        Sql("INSERT INTO an_turni_calend (ANNO, GIORNO, CODICETURNO, DIPENDENTE, DITTA) VALUES (2026, 20261221, 'TPMT', 'TPMD4', '01'), (2026, 20261222, 'TPMT', 'TPMD4', '01')")
        Sql("INSERT INTO dt_giustif_rich (CHIAVE, DIPENDENTE, DATARICHIESTA, CODGIUSTIF, DATAINIZIO, DATAFINE, NOTA, RESPONSABILE, STATOAPPROVAZIONE, DITTA) VALUES (990902, 'TPMD4', 20261214, 'TPMG', '2026-12-22 03:00:00', '2026-12-22 05:00:00', 'Visita medica', 'TPMD3', 2, '01')")
        Try
            ' approved true with an empty note approves the released request 990902.
            Dim R = Send("PUT", "PegasoMobile.svc/HR/permits/990902/approval", "{""approved"":true,""note"":""""}", Mobile("t-pm7"))
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' GROUP_CONCAT over all of TPMD4's justifications must give a single pair that equals
            ' the requested start and end. A row that is split, shifted onto the shift's first day
            ' or duplicated changes the string.
            Assert.Equal("2026-12-22 03:00:00 2026-12-22 05:00:00", Sql("SELECT GROUP_CONCAT(CONCAT(DATAINIZIO, ' ', DATAFINE)) FROM dt_giustif WHERE DIPENDENTE = 'TPMD4'"))
        Finally
            ' The justification written by the approval is deleted before the request, calendar,
            ' shift and employees.
            Sql("DELETE FROM dt_giustif WHERE DIPENDENTE = 'TPMD4'")
            Sql("DELETE FROM dt_giustif_rich WHERE CHIAVE = 990902")
            Sql("DELETE FROM an_turni_calend WHERE DIPENDENTE = 'TPMD4'")
            Sql("DELETE FROM an_turni WHERE CODICE = 'TPMT'")
            Sql("DELETE FROM an_hr_dip_coac WHERE CODDIPENDENTE = 'TPMD4'")
            Sql("DELETE FROM an_hr_giustif WHERE CODICE = 'TPMG'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TPMD3'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE IN ('TPMD3', 'TPMD4')")
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-pm7'")
        End Try
    End Sub
End Class
