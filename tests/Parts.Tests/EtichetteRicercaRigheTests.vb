' 014 as a user reaches it: page 1's new label and its row menu's delete, and the labels window of a document row (its
' pending rows and its labels changed, added and removed, then all printed), each step through the screens' own scripts.
Public Class EtichetteRicercaRigheTests
    Private Shared Function Operazioni(Query As String) As String
        Return Schermo(New GestioneEtichette.OperazioniEtichette, Query, Nothing, True)
    End Function

    ' Page 1's toolbar opens the new label window; the generic type and the product chosen in its search popup draw the pieces
    ' and labels boxes, whose Conferma writes 2 labels of 3 pieces; the list's row menu then deletes one after its question.
    <Fact>
    Public Sub NewLabelIsWrittenAndDeletedFromTheSearchScreen()
        Sql("INSERT INTO an_prod (CODICE, DESCRIZIONE, UM, DITTA, PWDATA) VALUES ('ART-NE14', 'Perno nuova etichetta', 'PZ', '01', NOW())")
        Try
            Dim Lista = Schermo(New GestioneEtichette.RicercaEtichette, "app=GestioneEtichette&page=1&azione=showtable&container1=C1&container2=C2&container3=C3", Nothing, True)
            Dim Finestra = Operazioni(Clic(Lista, {"azione=inseriscietichetta&"}))
            Finestra = Operazioni(Clic(Finestra, "DropTipoEtichetta", "", New Dictionary(Of String, String) From {{"DropTipoEtichetta", "0"}}))
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Finestra, "RicercaProdotto_ButtonSearch", "app=PopupRicerca"))
            Finestra = Operazioni(FattureFinestreTests.Scegli(Finestra, Popup, "RicercaProdotto", "ART-NE14"))
            Operazioni(Clic(Finestra, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_TextPezzi", "3"}, {"_TextNumeroEtichette", "2"}}))
            Assert.True(CStr(Sql("SELECT GROUP_CONCAT(FORMAT(QUANTITA, 0)) FROM dt_label WHERE CODICEPRODOTTO='ART-NE14'")) = "3,3", Finestra & Log())
            Lista = Schermo(New GestioneEtichette.RicercaEtichette, "app=GestioneEtichette&page=1&azione=showtable&container1=C1&container2=C2&container3=C3&findprodotto=ART-NE14", Nothing, True)
            Operazioni(Clic(Operazioni(Clic(Lista, {"azione=eliminaetichetta&"})), "_Ok", "confermato=true"))
            Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM dt_label WHERE CODICEPRODOTTO='ART-NE14'")))
        Finally
            Sql("DELETE FROM dt_label WHERE CODICEPRODOTTO='ART-NE14'") : Sql("DELETE FROM an_prod WHERE CODICE='ART-NE14'")
        End Try
    End Sub

    ' An invoice row of 10: the window's tab of the generic type proposes labels of 4 (4, 4, 2 pending); a pending one changed
    ' to 3, one of 2 added, one removed, the rest confirmed as labels; then a label changed to 1, one of 5 added, one removed,
    ' and the print mode's print-all marks them printed and opens their PDF.
    <Fact>
    Public Sub DocumentRowLabelsAreEditedAndPrinted()
        Dim KF = FattureTests.NuovaFattura("TST-R14")
        FattureTests.NuovaRiga(KF, "ART-RR14", "Rondella", 10)
        Dim KR = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF))
        Sql("UPDATE dt_fatven_rows SET DATAFATTURA=20240315, NUMEROFATTURA='TST-R14', INTESTATARIO='CLTST1' WHERE CHIAVE=?", KR)
        Dim Sospese = Function() Sql("SELECT GROUP_CONCAT(FORMAT(QUANTITA, 0) ORDER BY CHIAVE) FROM dt_label_sos WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR) & ""
        Dim Etichette = Function() Sql("SELECT GROUP_CONCAT(FORMAT(QUANTITA, 0) ORDER BY CHIAVE) FROM dt_label WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR) & ""
        Dim Valore = Function(Id As String, V As String) New Dictionary(Of String, String) From {{Id, V}}
        Try
            Dim Html = Operazioni("app=GestioneEtichette&page=2&azione=generaetichetteperrigadocumento&tiporigariferimento=5&rigariferimento=" & KR & "&testatariferimento=" & KF & "&container1=C1&container2=C2&container3=C3")
            Html = Operazioni(Clic(Html, {"azione2=aggiungitab&"}, Valore("_DropTipoEtichetta", "0")))
            Html = Operazioni(Clic(Html, {"azione2=anteprima&"}, Valore("_TextEtichette", "4")))
            Assert.Equal("4,4,2", Sospese())
            Dim K = CStr(Sql("SELECT MIN(CHIAVE) FROM dt_label_sos WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR))
            Html = Operazioni(Clic(Html, "_TextEtichetta_" & K, "modificarigainsospeso", Valore("_TextEtichetta_" & K, "3")))
            Html = Operazioni(Clic(Html, {"azione2=nuovarigainsospeso&"}, Valore("_TextNuovaEtichetta", "2")))
            Assert.Equal("3,4,2,2", Sospese())
            Html = Operazioni(Clic(Html, {"azione2=eliminarigainsospeso&", "chiave=" & K & "&"}))
            Html = Operazioni(Clic(Html, {"azione2=confermaanteprima&"}))
            Assert.True(Etichette() = "4,2,2" AndAlso Sospese() = "", Html & Log())
            K = CStr(Sql("SELECT MIN(CHIAVE) FROM dt_label WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR))
            Html = Operazioni(Clic(Html, "_TextEtichetta_" & K, "modificariga", Valore("_TextEtichetta_" & K, "1")))
            Html = Operazioni(Clic(Html, {"azione2=nuovariga&"}, Valore("_TextNuovaEtichetta", "5")))
            Html = Operazioni(Clic(Html, {"azione2=eliminariga&", "chiave=" & K & "&"}))
            Assert.Equal("2,2,5", Etichette())
            Html = Operazioni("app=GestioneEtichette&page=2&azione=generaetichetteperrigadocumento&modalita=stampa&tabattuale=0&tiporigariferimento=5&rigariferimento=" & KR & "&testatariferimento=" & KF & "&container1=C1&container2=C2&container3=C3")
            Dim Stampa = Operazioni(Clic(Html, {"azione2=stampatutto&"}))
            Assert.True(Stampa.Contains("window.open('fileviewer.aspx?file=") AndAlso CInt(Sql("SELECT COUNT(*) FROM dt_label WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=? AND STAMPATO='true'", KR)) = 3, Stampa & Log())
        Finally
            Sql("DELETE FROM dt_label WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR) : Sql("DELETE FROM dt_label_sos WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR)
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub

    ' A pending label of 2,5 typed with the decimal comma, as the window's new-row box is filled in Italian, is written as 2.5.
    <Fact>
    Public Sub PendingLabelTakesADecimalComma()
        Dim KF = FattureTests.NuovaFattura("TST-R15")
        FattureTests.NuovaRiga(KF, "ART-RR15", "Rondella", 10)
        Dim KR = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF))
        Sql("UPDATE dt_fatven_rows SET DATAFATTURA=20240315, NUMEROFATTURA='TST-R15', INTESTATARIO='CLTST1' WHERE CHIAVE=?", KR)
        Try
            Dim Html = Operazioni("app=GestioneEtichette&page=2&azione=generaetichetteperrigadocumento&tiporigariferimento=5&rigariferimento=" & KR & "&testatariferimento=" & KF & "&container1=C1&container2=C2&container3=C3")
            Html = Operazioni(Clic(Html, {"azione2=aggiungitab&"}, New Dictionary(Of String, String) From {{"_DropTipoEtichetta", "0"}}))
            Html = Operazioni(Clic(Html, {"azione2=nuovarigainsospeso&"}, New Dictionary(Of String, String) From {{"_TextNuovaEtichetta", "2,5"}}))
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_label_sos WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=? AND QUANTITA=2.5", KR)) = 1, Html & Log())
        Finally
            Sql("DELETE FROM dt_label_sos WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR)
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub
End Class
