' 014 as a user reaches it: page 6's go-to-page box, and the labels window's add-labels button in print mode.
Public Class EtichettePaginaPulsantiTests

    ' Page 6's list of 45 configurations has three pages; typing 3 in the pager's box and pressing go shows page 3.
    <Fact>
    Public Sub ConfigurationListGoesToTheTypedPage()
        For I = 1 To 45
            Sql("INSERT INTO pw_config_xstampa (CHIAVE, CAUSALE, TIPOLOGIA, FORMATO, STAMPANTE, COPIE, DITTA, STATO) VALUES (?, '', 0, ?, 'PRT-PG14', 1, '01', '')", 99400 + I, "FPG" & I.ToString("00"))
        Next
        Try
            Dim Lista = Schermo(New GestioneEtichette.GestioneConfigurazioneEtichette, "app=GestioneEtichette&page=6&azione=caricatabella&cercastampante=PRT-PG14&container1=C1&container2=C2&container3=C3")
            Dim Q = Clic(Lista, "ButtonGo", "", New Dictionary(Of String, String) From {{"_InputPage", "3"}, {"_RicercaStampante_Hidden", "PRT-PG14"}})
            Lista = Schermo(New GestioneEtichette.GestioneConfigurazioneEtichette, Q, Nothing, True)
            Assert.True(Regex.IsMatch(Lista, "<input[^>]*value=""3""[^>]*_InputPage""") AndAlso Lista.Contains("FPG01"), Q & vbLf & Lista & Log())
        Finally
            Sql("DELETE FROM pw_config_xstampa WHERE STAMPANTE='PRT-PG14'")
        End Try
    End Sub

    ' An invoice row of 10 with labels for 8: in print mode its add-labels button runs and queues the missing 2.
    <Fact>
    Public Sub AddLabelsButtonWorksInPrintMode()
        Dim KF = FattureTests.NuovaFattura("TST-L14")
        FattureTests.NuovaRiga(KF, "ART-LB14", "Rondella", 10)
        Dim KR = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF))
        Sql("UPDATE dt_fatven_rows SET DATAFATTURA=20240315, NUMEROFATTURA='TST-L14', INTESTATARIO='CLTST1' WHERE CHIAVE=?", KR)
        Sql("INSERT INTO dt_label (CHIAVE, TIPOETICHETTA, CODICEPRODOTTO, UM, QUANTITA, TIPORIFERIMENTO, CHIAVERIGARIFERIMENTO, CHIAVETESTATARIFERIMENTO, DITTA) VALUES (99481, 0, 'ART-LB14', 'PZ', 4, 5, ?, ?, '01'), (99482, 0, 'ART-LB14', 'PZ', 4, 5, ?, ?, '01')", KR, KF, KR, KF)
        Try
            Dim Html = Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container1=C1&container2=C2&azione=generaetichetteperrigadocumento&modalita=stampa&tabattuale=0&tiporigariferimento=5&rigariferimento=" & KR & "&testatariferimento=" & KF)
            Dim Q = Clic(Html, {"azione2=aggiungietichette"})
            Assert.True(Q <> "", Html & Log())
            Schermo(New GestioneEtichette.OperazioniEtichette, Q, Nothing, True)
            Assert.Equal(10D, CDec(Sql("SELECT SUM(QUANTITA) FROM dt_label WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR)))
        Finally
            Sql("DELETE FROM dt_label WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR)
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub
End Class
