' PegasoMobile.svc/reports/CreateActivityReport over HTTP: with GestioneRapportini's UTNOTIFICACREAZIONE naming a user, the
' notification of the new report has a title and a text (GestioneRapportini dictionary) naming the customer, the author and the date.
Public Class NotificaRapportinoTests
    <Fact>
    Public Sub CreationNotificationIsWorded()
        ' Sets GestioneRapportini's UTNOTIFICACREAZIONE to pwnet, with group, user and function
        ' group left empty. The queries below look for the notification addressed to that user.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, GRUPPOFUNZIONI, FUNZIONE, VALORE) VALUES ('01', '', '', 'GestioneRapportini', '', 'UTNOTIFICACREAZIONE', 'pwnet')")
        ' RAGIONE, not the code, is what both the title and the text must show for the customer.
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, TIPO, DITTA) VALUES ('NRC01', 'Officine Avvisate', 'CLIENTE', '01')")
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, DITTA) VALUES ('NRD01', 'Mario', 'Rossi', '01')")
        Dim H = {"Authorization", "Bearer " & MobileToken("t-nr01"), "pw-device", "t-nr01", "pw-user", "pwnet"}
        ' The date is sent as ISO year-month-day with a midnight time and must come back in the
        ' text as day/month/year.
        Dim Corpo = "{""date"":""2026-03-05T00:00:00"",""customer"":""NRC01"",""note"":""Manutenzione"",""workOrder"":"""",""additionalNotes"":""""," &
                    """timetable"":[{""key"":0,""employee"":{""code"":""NRD01""},""startTime"":""08:30"",""endTime"":""10:00"",""duration"":5400000000,""tripDuration"":0,""tripLength"":0,""type"":0,""urgent"":false,""warranty"":false,""project"":{""code"":0,""value"":""""},""freeExit"":false,""activityEnded"":true,""note"":""""}]," &
                    """materials"":[]}"
        Dim R = Send("POST", "PegasoMobile.svc/reports/CreateActivityReport", Corpo, H)
        Assert.True(R.Status = HttpStatusCode.OK, R.Body)
        ' Title and text are read separately with the same filter on origin program and recipient.
        ' Each read expects the one row the report creation wrote.
        Dim Titolo = CStr(Sql("SELECT TITOLONOTIFICA FROM pw_notifiche WHERE PROGRAMMAORIGINE = 'GestioneRapportini' AND UTENTENOTIFICA = 'pwnet'"))
        Dim Testo = CStr(Sql("SELECT DESCNOTIFICA FROM pw_notifiche WHERE PROGRAMMAORIGINE = 'GestioneRapportini' AND UTENTENOTIFICA = 'pwnet'"))
        Assert.Equal("Nuovo rapportino di Officine Avvisate", Titolo)
        ' The author appears in the text by the user's display form, not by the code pwnet sent in
        ' the pw-user header.
        Assert.Equal("Utente PWNET ha inserito un rapportino del 05/03/2026 per il cliente Officine Avvisate", Testo)
    End Sub
End Class
