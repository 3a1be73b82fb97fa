' Two windows tried through the screens' own posts: 006 page 13's week hours by job, and 001's cost-centre split of an invoice.
Public Class OreSettimanaAnaliticaTests

    ' 006 page 13's week window (by job), run in the login's culture (it-IT) as the site runs it: Monday's 7,5 hours of plant
    ' PRESSA1 (OrdiniTests' base data) are saved as 7 hours 30 minutes.
    <Fact>
    Public Sub WeekHoursAreSaved()
        Dim Base As New OrdiniTests, Cultura = Threading.Thread.CurrentThread.CurrentCulture
        Sql("INSERT INTO dt_commes (CODICE, DESCRIZIONE, AVANZAMENTO, DITTA) VALUES ('TAV6S', 'Commessa settimana', 'P', '01')")
        Sql("INSERT INTO dt_commes_rows (CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, DITTA, PWDATA) VALUES ('TAV6S', 'PRD-OP1', 1, '01', NOW())")
        Sql("UPDATE an_prz_impianti SET FASEASSEGNATA = 'FTST', LINEAPRODUZIONE = 'LTST' WHERE CODICE = 'PRESSA1'")
        Try
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture("it-IT")
            Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, "app=GestioneOrdiniProduzione&page=13&azione=inseriscilavorazionesettimana&modalita=xcommessa&commessa=TAV6S&container1=c1&container2=c2")
            Dim Q = Clic(Html, "ButtonConferma", "", New Dictionary(Of String, String) From {{"TextSettimana", "10"}, {"RicercaCommessa_Hidden", "TAV6S"}, {"RicercaImpianto_1_Hidden", "PRESSA1"}, {"TextOreLunedi_1", "7,5"}})
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Q, Nothing, True)
            Assert.True(Html.Contains("ok_inseriscilavorazionisettimana"), Q & vbLf & Right(Html, 400) & Log())
            Assert.Equal(7.5D, CDec(Sql("SELECT SUM(TOTALEORE) FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TAV6S' AND CENTRODILAVORO = 'PRESSA1'")))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
            For Each T In {"dt_ordprz_ril", "dt_ordprz_fasi", "dt_ordprz_dis"}
                Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE CODICECOMMESSA = 'TAV6S')")
            Next
            Sql("DELETE FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TAV6S'") : Sql("DELETE FROM dt_ordprz WHERE CODICECOMMESSA = 'TAV6S'")
            Sql("DELETE FROM dt_rich_leg WHERE CHIAVERICHIESTA IN (SELECT CHIAVE FROM dt_rich WHERE CODICECOMMESSA = 'TAV6S')") : Sql("DELETE FROM dt_rich WHERE CODICECOMMESSA = 'TAV6S'")
            Sql("DELETE FROM dt_commes_rows WHERE CODICECOMMESSA = 'TAV6S'") : Sql("DELETE FROM dt_commes WHERE CODICE = 'TAV6S'")
            Base.Dispose()
        End Try
    End Sub

    ' 001's cost-centre split window of an invoice whose 100 are on general account R33A: the account's header row names it with its
    ' description.
    <Fact>
    Public Sub CostCentreSplitNamesTheAccount()
        Sql("INSERT INTO an_contige (CODICE, DESCRIZIONE, DITTA) VALUES ('R33A', 'Ricavi vendite', '01')")
        Sql("INSERT INTO dt_fatven_head (NUMEROFATTURA, INTESTATARIO, RIFERIMENTIFATTURE, CHIAVIORDINE, DITTA) VALUES ('FTA/33', 'CLTC33', '', '', '01')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTA/33'"))
        Try
            Sql("INSERT INTO dt_fatven_coan (KFATTURA, CONTOCLIE, CONTROPARTITA, IMPORTO, DITTA) VALUES (?, '', 'R33A', 100, '01')", K)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, "app=GestioneFattureVendita&page=3&azione=gestiscicontabilitaanalitica&chiavefattura=" & K & "&container1=C1&container2=C2&container3=C3")
            Assert.True(Html.Contains("R33A - Ricavi vendite"), Html & Log())
        Finally
            Sql("DELETE FROM dt_fatven_coan WHERE KFATTURA=?", K) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K) : Sql("DELETE FROM an_contige WHERE CODICE='R33A'")
        End Try
    End Sub
End Class
