' Screens that run on the shipped schema and seed: a job-hours row added on 006 page 13, Play on a MES plant with no
' order flagged for manual play (page 10's Play button and its confirm), the invoice rows exported by 001 page 7's Excel button.
Public Class OreCommessaMesEsportazioneTests
    Private Const Prod = "app=GestioneOrdiniProduzione&page="

    ' A job with a row of product PRD-OP1 (OrdiniTests' base data), hours of plant PRESSA1 (phase FTST, line LTST) entered in the window's fields.
    <Fact>
    Public Sub JobHoursRowIsAdded()
        Dim Base As New OrdiniTests
        Sql("INSERT INTO dt_commes (CODICE, DESCRIZIONE, AVANZAMENTO, DITTA) VALUES ('TI37H', 'Commessa ore', 'P', '01')")
        Sql("INSERT INTO dt_commes_rows (CODICECOMMESSA, CODICEPRODOTTO, QUANTITA, DITTA, PWDATA) VALUES ('TI37H', 'PRD-OP1', 1, '01', NOW())")
        Sql("UPDATE an_prz_impianti SET FASEASSEGNATA = 'FTST', LINEAPRODUZIONE = 'LTST' WHERE CODICE = 'PRESSA1'")
        Try
            Dim Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Prod & "13&azione=inseriscilavorazione&container1=c1&container2=c2")
            Dim Q = Clic(Html, "ButtonConferma", "", New Dictionary(Of String, String) From {{"RicercaCommessa_Hidden", "TI37H"}, {"RicercaCentroDiLavoro_Hidden", "PRESSA1"}, {"TextOraInizio", "8"}, {"TextMinutiInizio", "0"}, {"TextOraFine", "10"}, {"TextMinutiFine", "30"}})
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOreCommessa, Q, Nothing, True)
            Assert.True(Html.Contains("ok_inseriscilavorazione"), Q & vbLf & Right(Html, 400) & Log())
            Assert.Equal(2.5D, CDec(Sql("SELECT SUM(TOTALEORE) FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TI37H' AND CENTRODILAVORO = 'PRESSA1'")))
        Finally
            For Each T In {"dt_ordprz_ril", "dt_ordprz_fasi", "dt_ordprz_dis"}
                Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE CODICECOMMESSA = 'TI37H')")
            Next
            Sql("DELETE FROM dt_ordprz_ril WHERE CODICECOMMESSA = 'TI37H'") : Sql("DELETE FROM dt_ordprz WHERE CODICECOMMESSA = 'TI37H'")
            Sql("DELETE FROM dt_rich_leg WHERE CHIAVERICHIESTA IN (SELECT CHIAVE FROM dt_rich WHERE CODICECOMMESSA = 'TI37H')") : Sql("DELETE FROM dt_rich WHERE CODICECOMMESSA = 'TI37H'")
            Sql("DELETE FROM dt_commes_rows WHERE CODICECOMMESSA = 'TI37H'") : Sql("DELETE FROM dt_commes WHERE CODICE = 'TI37H'")
            Base.Dispose()
        End Try
    End Sub

    ' A stopped MES plant with a ready order in its queue, none flagged for manual play: page 10's Play, confirmed, sets the plant playing and flags that order for manual play.
    <Fact>
    Public Sub PlayWithNothingWaitingStartsTheQueue()
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, ABILITAMES, DITTA) VALUES ('TI37IMP', 'Pressa MES', '1', '01')")
        Sql("INSERT INTO dt_prz_imp_conf (CODICEIMPIANTO, LANCIAXCOMANDO, DITTA) VALUES ('TI37IMP', 0, '01')")
        Sql("INSERT INTO dt_prz_imp_state (CODICE, STATOOPER, STATODISP, MODOPER, DITTA) VALUES ('TI37IMP', 0, '', ?, '01')", CInt(PWKernel.FunzioniAnagrafiche.ModalitaOperativa.StopQueue))
        Sql("INSERT INTO dt_prz_imp_queue (CODIMP, KPRGPRZ, PRODSTATE, INSTIME, PLAYMANUALE, ORDINE, DITTA) VALUES ('TI37IMP', 1, 0, NOW(), '0', 1, '01')")
        Try
            Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneMES, Prod & "10&azione=caricatabella&container2=c2", Nothing, True)
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, {"newmodoper=play"}), Nothing, True)
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, "WindowQuestion_Ok"), Nothing, True)
            Assert.True(Html.Contains("ok_playqueue"), Right(Html, 400) & Log())
            Assert.Equal(CInt(PWKernel.FunzioniAnagrafiche.ModalitaOperativa.PlayQueue), CInt(Sql("SELECT MODOPER FROM dt_prz_imp_state WHERE CODICE = 'TI37IMP'")))
            Assert.Equal(1, CInt(Sql("SELECT PLAYMANUALE FROM dt_prz_imp_queue WHERE CODIMP = 'TI37IMP'")))
        Finally
            Sql("DELETE FROM dt_prz_imp_queue WHERE CODIMP = 'TI37IMP'") : Sql("DELETE FROM dt_prz_imp_state WHERE CODICE = 'TI37IMP'") : Sql("DELETE FROM dt_prz_imp_conf WHERE CODICEIMPIANTO = 'TI37IMP'") : Sql("DELETE FROM an_prz_impianti WHERE CODICE = 'TI37IMP'")
        End Try
    End Sub

    ' An invoice of FattureTests with one row: page 7's Excel button writes it into the seeded righefattven layout.
    <Fact>
    Public Sub InvoiceRowsAreExported()
        Dim Inizio = Now.AddSeconds(-1), K = FattureTests.NuovaFattura("TI37/0001")
        FattureTests.NuovaRiga(K, "ART-I37", "Articolo esportato", 4)
        Sql("UPDATE dt_fatven_rows SET NUMEROFATTURA = 'TI37/0001', DATAFATTURA = 20240315, CLIENTEFATTURAZIONE = 'CLTST1' WHERE CHIAVEFATTURA = ?", K) ' as the invoice's rows carry its number
        Try
            Dim Html = Schermo(New GestioneFattureVendita.RicercaRigheFattura, "app=GestioneFattureVendita&page=7&container2=c2&cercanumerofattura=TI37/0001")
            Html = Schermo(New GestioneFattureVendita.RicercaRigheFattura, Clic(Html, "script"), Nothing, True)
            Dim Q = Clic(Html, {"azione=generastamparighefatture"})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Q, Nothing, True)
            Dim F = Directory.GetFiles(Host.Root, "RigheFatture.xlsx", SearchOption.AllDirectories).FirstOrDefault(Function(x) File.GetLastWriteTime(x) >= Inizio)
            Assert.True(F IsNot Nothing, Q & vbLf & Right(Html, 300) & Log())
            Using X As New OfficeOpenXml.ExcelPackage(New FileInfo(F))
                Dim S = X.Workbook.Worksheets(1)
                Assert.Equal("Numero fattura", S.Cells(1, 1).Text)
                Dim Riga = Enumerable.Range(2, S.Dimension.End.Row - 1).First(Function(r) S.Cells(r, 1).Text = "TI37/0001")
                Assert.Equal("ART-I37", S.Cells(Riga, 5).Text)
                Assert.Equal(4D, CDec(S.Cells(Riga, 8).Value))
            End Using
        Finally
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K)
            Sql("DELETE FROM an_causaliven WHERE CODICE='FV' AND DESCRIZIONE='Fattura vendita'")
        End Try
    End Sub
End Class
