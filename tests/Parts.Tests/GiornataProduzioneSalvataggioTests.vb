' Page 8's production day window on a working day of 4 hours of the plant's calendar: its Conferma (the Enter key) of 8 hours,
' 6:00 to 14:00, stores that day in the plant's calendar, where releases and simulations place their daily loads.
Public Class GiornataProduzioneSalvataggioTests

    <Fact>
    Public Sub WorkingDayIsSavedOnThePlantCalendar()
        Dim Base As New OrdiniTests
        Dim Oggi = CInt(Today.ToString("yyyyMMdd"))
        Try
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, TIPOGIORNO, ORELAVORATIVE, PROGRESSIVO, ANNO) VALUES (?, 'PRESSA1', 'L', 4, 1, ?)", Oggi, Today.Year)
            Dim Pagina = Function(Query As String) Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, Query)
            Dim Calendario = Pagina("app=GestioneOrdiniProduzione&page=8&azione=caricatabella&impiantoprod=PRESSA1&anno=" & Today.Year & "&mese=" & Today.Month & "&container1=C1&container2=C2&container3=C3")
            Dim Finestra = Pagina(Clic(Calendario, {"azione=impostagiornataproduzione&", "datainizio=" & Oggi & "&"}))
            Dim Valori As New Dictionary(Of String, String) From {{"TextOreLavorative", "8"}, {"TextOraInizio", "6"}, {"TextMinutiInizio", "0"}, {"TextOraFine", "14"}, {"TextMinutiFine", "0"}}
            Dim Invio = Regex.Match(Finestra, "'EnterKey':'([^']+)'").Groups(1).Value
            Dim Html = Pagina(Clic(Calendario & Finestra, Invio, "", Valori))
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_calendar_prz WHERE IMPIANTO='PRESSA1' AND DATA=? AND TIPOGIORNO='L' AND ORELAVORATIVE=8 AND ORAINIZIO='06:00:00'", Oggi)) = 1, Html & Log())
        Finally
            Sql("DELETE FROM dt_calendar_prz WHERE IMPIANTO='PRESSA1' AND DATA=?", Oggi) : Base.Dispose()
        End Try
    End Sub

    ' The same window on a day that the plant's calendar holds as a holiday: the working-day choice, 8 hours from 6:00 to 14:00 and
    ' Conferma make it a working day again.
    <Fact>
    Public Sub HolidayIsSavedBackAsAWorkingDay()
        Dim Base As New OrdiniTests
        Dim Oggi = CInt(Today.ToString("yyyyMMdd"))
        Try
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, TIPOGIORNO, ORELAVORATIVE, PROGRESSIVO, ANNO) VALUES (?, 'PRESSA1', 'V', 0, 1, ?)", Oggi, Today.Year)
            Dim Pagina = Function(Query As String) Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, Query)
            Dim Calendario = Pagina("app=GestioneOrdiniProduzione&page=8&azione=caricatabella&impiantoprod=PRESSA1&anno=" & Today.Year & "&mese=" & Today.Month & "&container1=C1&container2=C2&container3=C3")
            Dim Finestra = Pagina(Clic(Calendario, {"azione=impostagiornataproduzione&", "datainizio=" & Oggi & "&"}))
            ' The user's click on the working-day choice.
            Finestra = Regex.Replace(Finestra.Replace(" checked=""checked""", ""), "(id=""\w+_RadioLavorativo"")", "$1 checked=""checked""")
            Dim Valori As New Dictionary(Of String, String) From {{"TextOreLavorative", "8"}, {"TextOraInizio", "6"}, {"TextMinutiInizio", "0"}, {"TextOraFine", "14"}, {"TextMinutiFine", "0"}}
            Dim Invio = Regex.Match(Finestra, "'EnterKey':'([^']+)'").Groups(1).Value
            Dim Html = Pagina(Clic(Calendario & Finestra, Invio, "", Valori))
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_calendar_prz WHERE IMPIANTO='PRESSA1' AND DATA=? AND TIPOGIORNO='L' AND ORELAVORATIVE=8", Oggi)) = 1, Html & Log())
        Finally
            Sql("DELETE FROM dt_calendar_prz WHERE IMPIANTO='PRESSA1' AND DATA=?", Oggi) : Base.Dispose()
        End Try
    End Sub

    ' The same window on a working day of no hours between two working days (numbers 5 and 6): 8 hours make it a day that counts,
    ' so it takes number 6 after the day before and the next day moves on to 7.
    <Fact>
    Public Sub DayGivenHoursIsNumberedAfterThePreviousDay()
        Dim Base As New OrdiniTests
        Dim Oggi = CInt(Today.ToString("yyyyMMdd")), Ieri = CInt(Today.AddDays(-1).ToString("yyyyMMdd")), Domani = CInt(Today.AddDays(1).ToString("yyyyMMdd"))
        Try
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, TIPOGIORNO, ORELAVORATIVE, PROGRESSIVO, ANNO) VALUES (?, 'PRESSA1', 'L', 8, 5, ?)", Ieri, Today.Year)
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, TIPOGIORNO, ORELAVORATIVE, PROGRESSIVO, ANNO) VALUES (?, 'PRESSA1', 'L', 0, 5, ?)", Oggi, Today.Year)
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, TIPOGIORNO, ORELAVORATIVE, PROGRESSIVO, ANNO) VALUES (?, 'PRESSA1', 'L', 8, 6, ?)", Domani, Today.Year)
            Dim Pagina = Function(Query As String) Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, Query)
            Dim Calendario = Pagina("app=GestioneOrdiniProduzione&page=8&azione=caricatabella&impiantoprod=PRESSA1&anno=" & Today.Year & "&mese=" & Today.Month & "&container1=C1&container2=C2&container3=C3")
            Dim Finestra = Pagina(Clic(Calendario, {"azione=impostagiornataproduzione&", "datainizio=" & Oggi & "&"}))
            Dim Valori As New Dictionary(Of String, String) From {{"TextOreLavorative", "8"}, {"TextOraInizio", "6"}, {"TextMinutiInizio", "0"}, {"TextOraFine", "14"}, {"TextMinutiFine", "0"}}
            Dim Invio = Regex.Match(Finestra, "'EnterKey':'([^']+)'").Groups(1).Value
            Dim Html = Pagina(Clic(Calendario & Finestra, Invio, "", Valori))
            Dim Numeri = Sql("SELECT CONCAT(MAX(CASE WHEN DATA=? THEN PROGRESSIVO END), ' ', MAX(CASE WHEN DATA=? THEN PROGRESSIVO END)) FROM dt_calendar_prz WHERE IMPIANTO='PRESSA1'", Oggi, Domani) & ""
            Assert.True(Numeri = "6 7", Numeri & Html & Log())
        Finally
            Sql("DELETE FROM dt_calendar_prz WHERE IMPIANTO='PRESSA1' AND DATA IN (?, ?, ?)", Ieri, Oggi, Domani) : Base.Dispose()
        End Try
    End Sub
End Class
