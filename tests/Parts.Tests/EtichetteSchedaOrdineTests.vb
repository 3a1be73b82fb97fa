' 014 labels window from a document: the production order card's labels tab (page 3 for a production order) on the shipped seed.
Public Class EtichetteSchedaOrdineTests
    Private Shared Function Versamenti(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(OrdiniVersamentiTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Scheda(Query As String) As String
        Return Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Query, Nothing, True)
    End Function

    ' An order made by the screen ends with the seed's default storage phase; a deposit of 40 on it (released, recorded and
    ' deposited as OrdiniVersamentiTests' steps post them) is listed by the card's labels tab, opened as AjaxExecute posts it,
    ' whose row menu opens the labels window of that deposit.
    <Fact>
    Public Sub OrderCardLabelsTabListsTheDepositOfTheSeedsStoragePhase()
        Dim Base As New OrdiniTests
        Sql("INSERT IGNORE INTO an_prz_turni (CODICE, DESCRIZIONE, DITTA) VALUES ('TTST', 'Turno prova', '01')")
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, GRUPPO, UTENTE, PROGRAMMA, MODULO, ABILITATO) VALUES ('01', 'AMMINISTRAZIONE', '', 'GestioneOrdiniProduzione', 'GESTIONEETICHETTE', 'true')")
        Try
            Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=inserisciordine&confermato=true&numeroordine=990914&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=40&lineaproduzione=LTST&dataconsegnarichiesta=20240405")
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE='990914'"))
            Dim F = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=? AND CODICEFASE='STOCCAGGIO'", K))
            Versamenti("Versa", K, Versamenti("Rilevazione", K, F, 40, 0), 40, 0)
            Dim V = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_vers WHERE CHIAVEFASE=?", F))
            Dim Html = Scheda("app=GestioneOrdiniProduzione&page=6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiaveordine=" & K)
            Html = Scheda(Clic(Scheda(Clic(Html, {"tab=etichette&"})), {"azione=caricatabella&"}))
            Dim Tab = Schermo(New GestioneEtichette.GestioneEtichette, Clic(Html, {"app=GestioneEtichette&"}), Nothing, True)
            Dim Finestra = Schermo(New GestioneEtichette.OperazioniEtichette, Clic(Tab, {"azione=generaetichetteperrigadocumento&", "rigariferimento=" & V & "&"}), Nothing, True)
            Assert.True(Tab.Contains("PRD-OP1 - Supporto motore") AndAlso Finestra.Contains("windownuovaetichettaperrigadocumento"), Html & Tab & Log())
        Finally
            For Each T In {"dt_ordprz_vers", "dt_ordprz_ril", "dt_ordprz_prog", "dt_ordprz_prog_gg", "dt_ordprz_fasi", "dt_ordprz_dis"}
                Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE NUMEROORDINE='990914')")
            Next
            Sql("DELETE FROM dt_ordprz WHERE NUMEROORDINE='990914'") : Sql("DELETE FROM pw_contatori WHERE CODICE='ORDINEPRODUZIONE' AND NUMERO>=990000")
            Sql("DELETE FROM pw_accessi_mod WHERE PROGRAMMA='GestioneOrdiniProduzione' AND MODULO='GESTIONEETICHETTE'") : Sql("DELETE FROM an_prz_turni WHERE CODICE='TTST'")
            Base.Dispose()
        End Try
    End Sub
End Class
