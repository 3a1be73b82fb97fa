' 006 page 10 (MES plants): Power On of a MES plant that has never been switched (no state row yet), its button and its confirm;
' of a plant launched by command whose job cannot start, the stored mode and the error message.
Public Class ImpiantoMesAccensioneTests
    Private Const Prod = "app=GestioneOrdiniProduzione&page="

    <Fact>
    Public Sub PowerOnOfANewPlantStartsItInManual()
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, ABILITAMES, DITTA) VALUES ('TPWON', 'Pressa MES nuova', '1', '01')")
        Sql("INSERT INTO dt_prz_imp_conf (CODICEIMPIANTO, LANCIAXCOMANDO, DITTA) VALUES ('TPWON', 0, '01')")
        Try
            Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneMES, Prod & "10&azione=caricatabella&container2=c2", Nothing, True)
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, {"codimp=TPWON", "newmodoper=poweron"}), Nothing, True)
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, "WindowQuestion_Ok"), Nothing, True)
            Assert.True(Html.Contains("ok_poweronqueue"), Right(Html, 400) & Log())
            Assert.Equal(CInt(PWKernel.FunzioniAnagrafiche.ModalitaOperativa.Manuale), CInt(Sql("SELECT MODOPER FROM dt_prz_imp_state WHERE CODICE = 'TPWON'")))
        Finally
            Sql("DELETE FROM dt_prz_imp_state WHERE CODICE = 'TPWON'") : Sql("DELETE FROM dt_prz_imp_conf WHERE CODICEIMPIANTO = 'TPWON'") : Sql("DELETE FROM an_prz_impianti WHERE CODICE = 'TPWON'")
        End Try
    End Sub

    ' The plant's task names no job definition: the launch after the commit fails, the mode stays saved and the error is shown.
    <Fact>
    Public Sub PowerOnWhoseJobDoesNotStartShowsTheError()
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, ABILITAMES, DITTA) VALUES ('TPWCM', 'Pressa MES a comando', '1', '01')")
        Sql("INSERT INTO dt_prz_imp_conf (CODICETASK, CODICEIMPIANTO, LANCIAXCOMANDO, DITTA) VALUES ('TSKNESSUNO', 'TPWCM', 1, '01')")
        Try
            Dim Html = Schermo(New GestioneOrdiniProduzione.GestioneMES, Prod & "10&azione=caricatabella&container2=c2", Nothing, True)
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, {"codimp=TPWCM", "newmodoper=poweron"}), Nothing, True)
            Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, "WindowQuestion_Ok"), Nothing, True)
            Assert.True(Html.Contains("er_poweronqueue"), Right(Html, 400) & Log())
            Assert.Equal(CInt(PWKernel.FunzioniAnagrafiche.ModalitaOperativa.Manuale), CInt(Sql("SELECT MODOPER FROM dt_prz_imp_state WHERE CODICE = 'TPWCM'")))
        Finally
            Sql("DELETE FROM dt_prz_imp_state WHERE CODICE = 'TPWCM'") : Sql("DELETE FROM dt_prz_imp_conf WHERE CODICEIMPIANTO = 'TPWCM'") : Sql("DELETE FROM an_prz_impianti WHERE CODICE = 'TPWCM'")
        End Try
    End Sub
End Class
