' PegasoMobile.svc/reports/CreateActivityReport over HTTP on the started site: the activity reports the app makes one after
' the other take consecutive numbers from the shipped RAPP numbering.
Public Class RapportiniNumerazioneTests
    ''' <summary>
    ''' Setup adds only a customer and an employee, then posts the same body twice, so both reports
    ''' draw on whatever RAPP numbering row the database already holds.
    ''' </summary>
    <Fact>
    Public Sub TwoReportsTakeConsecutiveNumbers()
        Sql("INSERT INTO an_enti (CODICE, RAGIONE, TIPO, DITTA) VALUES ('TRNC1', 'Officine Numerate', 'CLIENTE', '01')")
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, DITTA) VALUES ('TRND1', 'Mario', 'Rossi', '01')")
        Dim H = {"Authorization", "Bearer " & MobileToken("t-trn1"), "pw-device", "t-trn1", "pw-user", "pwnet"}
        ' The single timetable row runs from 08:30 to 10:00, and its duration of 5400000000 is
        ' those 90 minutes in 100-nanosecond TimeSpan ticks (90 × 60 × 10,000,000).
        Dim Corpo = "{""date"":""" & Date.Today.ToString("yyyy-MM-dd") & "T00:00:00"",""customer"":""TRNC1"",""note"":""Manutenzione"",""workOrder"":"""",""additionalNotes"":""""," &
                    """timetable"":[{""key"":0,""employee"":{""code"":""TRND1""},""startTime"":""08:30"",""endTime"":""10:00"",""duration"":5400000000,""tripDuration"":0,""tripLength"":0,""type"":0,""urgent"":false,""warranty"":false,""project"":{""code"":0,""value"":""""},""freeExit"":false,""activityEnded"":true,""note"":""""}]," &
                    """materials"":[]}"
        Dim R1 = Send("POST", "PegasoMobile.svc/reports/CreateActivityReport", Corpo, H)
        Assert.True(R1.Status = HttpStatusCode.OK, R1.Body)
        Dim R2 = Send("POST", "PegasoMobile.svc/reports/CreateActivityReport", Corpo, H)
        Assert.True(R2.Status = HttpStatusCode.OK, R2.Body)
        ' Only the step between the two numbers is checked, so any starting value passes: if the
        ' first report got N, the second must get N + 1. Both are read as Long from the "number"
        ' field.
        Assert.Equal(CLng(JsonValue(R1.Body, "number")) + 1, CLng(JsonValue(R2.Body, "number")))
    End Sub
End Class
