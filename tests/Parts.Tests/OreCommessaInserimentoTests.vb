' 006 page 13's job hours window on a job with a row of product PRD-OP1 (OrdiniTests' base data) and plant PRESSA1, which
' belongs to no department: hours entered in it are saved.
Public Class OreCommessaInserimentoTests
    Implements IDisposable
    ''' <summary>
    ''' Page 13's insert action with two container ids; tests append extra parameters or follow the
    ''' buttons of its response.
    ''' </summary>
    Private Const Pagina13 = "app=GestioneOrdiniProduzione&page=13&azione=inseriscilavorazione&container1=c1&container2=c2"
    ''' <summary>
    ''' Constructed first, so line LTST, product PRD-OP1, press PRESSA1 and phase FTST exist before
    ''' job TOCI is made.
    ''' </summary>
    Private ReadOnly Base As New OrdiniTests

    Sub New()
        Sql("INSERT INTO dt_commes (CODICE, DESCRIZIONE, AVANZAMENTO, DITTA) VALUES ('TOCI', 'Commessa ore', 'P', '01')")
        Sql("INSERT INTO dt_commes_rows (CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, DITTA, PWDATA) VALUES ('TOCI', 'PRD-OP1', 1, '01', NOW())")
        ' Gives PRESSA1 phase FTST and line LTST; the line-less test clears the line again.
        Sql("UPDATE an_prz_impianti SET FASEASSEGNATA = 'FTST', LINEAPRODUZIONE = 'LTST' WHERE CODICE = 'PRESSA1'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each T In {"dt_ordprz_ril", "dt_ordprz_fasi", "dt_ordprz_dis"}
            ' Removes recordings, phases and BOM rows of every order created for job TOCI before
            ' the orders themselves.
            Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE CODICECOMMESSA = 'TOCI')")
        Next
        ' Also removes recordings tied to TOCI by job code only, then the orders.
        Sql("DELETE FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TOCI'") : Sql("DELETE FROM dt_ordprz WHERE CODICECOMMESSA = 'TOCI'")
        ' Links are deleted before the requests they point to.
        Sql("DELETE FROM dt_rich_leg WHERE CHIAVERICHIESTA IN (SELECT CHIAVE FROM dt_rich WHERE CODICECOMMESSA = 'TOCI')") : Sql("DELETE FROM dt_rich WHERE CODICECOMMESSA = 'TOCI'")
        Sql("DELETE FROM dt_commes_rows WHERE CODICECOMMESSA = 'TOCI'") : Sql("DELETE FROM dt_commes WHERE CODICE = 'TOCI'")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE IN ('INSERISCIMULTILAVORAZIONI', 'GESTISCITUTTIDIPENDENTI')")
        Base.Dispose()
    End Sub

    ' With several rows (INSERISCIMULTILAVORAZIONI): 2 hours of today on the first row, the row added after it left blank.
    <Fact>
    Public Sub BlankRowAfterAFilledOneIsSkipped()
        ' Enables the multi-row window, which offers ButtonAdd.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'INSERISCIMULTILAVORAZIONI', 'true')")
        Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Pagina13)
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Clic(Html, "ButtonAdd"), Nothing, True)
        ' Fills only row 1: job TOCI, PRESSA1, today's day, month and year, and 2 hours.
        Dim Q = Clic(Html, "ButtonConferma", "", New Dictionary(Of String, String) From {{"RicercaCommessa_Hidden", "TOCI"}, {"RicercaImp1_Hidden", "PRESSA1"},
            {"SelData1_Giorno", Today.Day.ToString}, {"SelData1_Mese", Today.Month.ToString}, {"SelData1_Anno", Today.Year.ToString}, {"TextOre1", "2"}})
        ' The confirmation URL must report two rows even though row 2 is blank.
        Assert.Contains("numeroriga=2&", Q)
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Q, Nothing, True)
        Assert.True(Html.Contains("ok_inseriscilavorazione"), Q & vbLf & Right(Html, 400) & Log())
        ' Only the 2 hours of row 1 may be saved on PRESSA1.
        Assert.Equal(2D, CDec(Sql("SELECT SUM(TOTALEORE) FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TOCI' AND CENTRODILAVORO = 'PRESSA1'")))
    End Sub

    ' PRESSA1 with no line list, so its order rows go on the default line 001: hours entered twice on the job go on one order row.
    <Fact>
    Public Sub HoursEnteredTwiceOnAPlantWithNoLineShareOneOrderRow()
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'INSERISCIMULTILAVORAZIONI', 'true')")
        Sql("UPDATE an_prz_impianti SET LINEAPRODUZIONE = '' WHERE CODICE = 'PRESSA1'")
        Sql("INSERT INTO an_prz_linee (CODICE, DESCRIZIONE, DITTA) VALUES ('001', 'Linea predefinita', '01')")
        Try
            ' The same 2 hours are entered in two separate windows.
            For Volta = 1 To 2
                Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Pagina13)
                Dim Q = Clic(Html, "ButtonConferma", "", New Dictionary(Of String, String) From {{"RicercaCommessa_Hidden", "TOCI"}, {"RicercaImp1_Hidden", "PRESSA1"},
                    {"SelData1_Giorno", Today.Day.ToString}, {"SelData1_Mese", Today.Month.ToString}, {"SelData1_Anno", Today.Year.ToString}, {"TextOre1", "2"}})
                Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Q, Nothing, True)
                Assert.True(Html.Contains("ok_inseriscilavorazione"), Q & vbLf & Right(Html, 400) & Log())
            Next
            ' 2 + 2 = 4 hours must be recorded in total.
            Assert.Equal(4D, CDec(Sql("SELECT SUM(TOTALEORE) FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TOCI' AND CENTRODILAVORO = 'PRESSA1'")))
            ' Both entries must reuse a single order of job TOCI.
            Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM dt_ordprz WHERE CODICECOMMESSA = 'TOCI'")))
        Finally
            Sql("DELETE FROM an_prz_linee WHERE CODICE = '001'")
        End Try
    End Sub

    ' An employee of a machining department whose default plant is PRESSA1, chosen in the window of machining hours by a user who
    ' manages every employee (GESTISCITUTTIDIPENDENTI): the window comes back with his entry.
    <Fact>
    Public Sub EmployeeWithADefaultPlantOfNoDepartmentEntersHours()
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'GESTISCITUTTIDIPENDENTI', 'true')")
        ' A department of type 2, matching tipireparto=2 in the request below.
        Sql("INSERT INTO an_prz_reparti (CODICE, DESCRIZIONE, TIPO, DITTA) VALUES ('TOCIR', 'Lavorazione ore', 2, '01')")
        Sql("INSERT INTO an_hr_dipendenti (CODICE, NOME, COGNOME, REPARTOPROD, IMPIANTODEFAULT, DITTA) VALUES ('TOCIDIP', 'Mario', 'Rossi', 'TOCIR', 'PRESSA1', '01')")
        Try
            Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Pagina13 & "&tipireparto=2")
            ' Follows the link whose URL holds cambiodip=true with the employee field set to
            ' TOCIDIP, as a change of employee.
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Clic(Html, {"cambiodip=true"}, New Dictionary(Of String, String) From {{"RicercaDipendente_Hidden", "TOCIDIP"}}), Nothing, True)
            ' The hours run from 8:00 to 10:30, so 2 hours 30 minutes, which is 2.5 in total.
            Dim Q = Clic(Html, "ButtonConferma", "", New Dictionary(Of String, String) From {{"RicercaCommessa_Hidden", "TOCI"}, {"RicercaCentroDiLavoro_Hidden", "PRESSA1"}, {"TextOraInizio", "8"}, {"TextMinutiInizio", "0"}, {"TextOraFine", "10"}, {"TextMinutiFine", "30"}})
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Q, Nothing, True)
            Assert.True(Html.Contains("ok_inseriscilavorazione"), Q & vbLf & Right(Html, 400) & Log())
            ' The 2.5 hours must be saved under the chosen employee TOCIDIP.
            Assert.Equal(2.5D, CDec(Sql("SELECT SUM(TOTALEORE) FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TOCI' AND CODICEDIPENDENTE = 'TOCIDIP'")))
        Finally
            ' Removes the employee before his department.
            Sql("DELETE FROM an_hr_dipendenti WHERE CODICE = 'TOCIDIP'") : Sql("DELETE FROM an_prz_reparti WHERE CODICE = 'TOCIR'")
        End Try
    End Sub
End Class
