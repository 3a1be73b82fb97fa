' PegasoMobile.svc/reports/GetReport over HTTP on the started site: an activity report read back names its customer
' (an_enti.RAGIONE, as the customer card stores it) and its operator (the employee's name).
Public Class RapportinoDettaglioTests
    <Fact>
    Public Sub ReportReadWithCustomerAndOperatorNames()
        Dim Oggi = Date.Today.ToString("yyyy-MM-dd")
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, TIPO, DITTA) VALUES ('TRDC1', 'Officine Rapportino', 'CLIENTE', '01')")
        ' The RAPP numbering row added here carries the value RTRD1, and the Finally block deletes
        ' it by that value, so other RAPP rows stay untouched.
        Sql("INSERT INTO pw_confcodici (DITTA, GRUPPO, CODICE, ORDINE, DESCRIZIONE, TIPO, VALORI, CONDIZIONE) VALUES ('01', 'RAPP', 'RAPP', 1, 'Rapportini', 'V', 'RTRD1', '')")
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, DITTA) VALUES ('TRDD1', 'Mario', 'Rossi', '01')")
        ' The an_utenti_leel row ties user pwnet to employee TRDD1 with element type 2, the same
        ' type the permit test uses to tie pwnet to an HR employee. It is deleted by that user and
        ' element pair.
        Sql("INSERT INTO an_utenti_leel (CODICEUTENTE, DITTA, TIPOELEMENTO, CODICEELEMENTO) VALUES ('pwnet', '01', 2, 'TRDD1')")
        ' K starts at 0 so the Finally deletes always have a key to bind, even when creation fails
        ' before a key is read back.
        Dim K = 0
        Try
            Dim H = {"Authorization", "Bearer " & MobileToken("t-trd1"), "pw-device", "t-trd1", "pw-user", "pwnet"}
            Dim R = Send("POST", "PegasoMobile.svc/reports/CreateActivityReport", "{""date"":""" & Oggi & "T00:00:00"",""customer"":""TRDC1"",""note"":""Manutenzione"",""workOrder"":"""",""additionalNotes"":""""," &
                         """timetable"":[{""key"":0,""employee"":{""code"":""TRDD1""},""startTime"":""08:30"",""endTime"":""10:00"",""duration"":5400000000,""tripDuration"":0,""tripLength"":0,""type"":0,""urgent"":false,""warranty"":false,""project"":{""code"":0,""value"":""""},""freeExit"":false,""activityEnded"":true,""note"":""""}]," &
                         """materials"":[]}", H)
            Assert.Equal(HttpStatusCode.OK, R.Status)
            ' The "key" returned by CreateActivityReport is the value GetReport takes as Key, and
            ' it is also the CHIAVE the cleanup deletes by.
            K = CInt(JsonValue(R.Body, "key"))
            R = Send("GET", "PegasoMobile.svc/reports/GetReport?Key=" & K, Nothing, H)
            Assert.True(R.Status = HttpStatusCode.OK, R.Body)
            ' The customer value must be the RAGIONE inserted above. The operator value must be
            ' the employee's NOME and COGNOME joined by one space.
            Assert.Contains("""customer"":{""code"":""TRDC1"",""value"":""Officine Rapportino""}", R.Body)
            Assert.Contains("""operator"":{""code"":""TRDD1"",""value"":""Mario Rossi""}", R.Body)
        Finally
            ' The hour and material rows point to the head through CHIAVERAPPORTINO, so they are
            ' removed before the dt_rapportini_head row itself.
            Sql("DELETE FROM dt_rapportini_mat WHERE CHIAVERAPPORTINO = ?", K)
            Sql("DELETE FROM dt_rapportini_ore WHERE CHIAVERAPPORTINO = ?", K)
            Sql("DELETE FROM dt_rapportini_head WHERE CHIAVE = ?", K)
            Sql("DELETE FROM pw_confcodici WHERE GRUPPO = 'RAPP' AND VALORI = 'RTRD1'")
            Sql("DELETE FROM an_utenti_leel WHERE CODICEUTENTE = 'pwnet' AND CODICEELEMENTO = 'TRDD1'")
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE = 'TRDD1'")
            Sql("DELETE FROM an_enti WHERE CODICE = 'TRDC1'")
            ' The pw_accessi_mobile row keyed by the device name sent in the pw-device header is
            ' removed as well.
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-trd1'")
        End Try
    End Sub
End Class
