' 001 pro-forma card's rows tab (page 9, its windows on page 10) with packaging managed: a product row's packaging window takes a new
' packaging group, whose Conferma stores it on the row, and the window it reloads lists it.
Public Class ProformaImballiRigaTests
    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode, product ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub PackagingWindowSavesAPackagingGroupOfTheRow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIIMBALLI', 'true')")
        Try
            Altri("PreparaRigaDDT")
            ' The packaging group the product is packed in (master data).
            Sql("INSERT INTO an_imballi (CODICE, DESCRIZIONE, CAPACITA, DITTA) VALUES ('GIA', 'Scatola altri', 10, '01')")
            Sql("INSERT INTO an_prod_imb (CHIAVE, CODICEPRODOTTO, GRUPPOIMBALLO, MODALITAUTILIZZO, NOTA, DITTA) VALUES (9771, 'ART-DA1', 'GIA', '0', '', '01')")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-3501"))
            ProformaSchedaModificaTests.RigaProdotto(L, K, "ART-DA1", "7", "10", "A22")
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=?", K))
            Dim Righe = ProformaSchedaModificaTests.Scheda(L, ProformaSchedaModificaTests.RigheInModifica(L, K))
            Dim Finestra = ProformaSchedaModificaTests.Operazioni(L, Clic(Righe, {"azione=gestisciimballi&"}))
            Finestra = ProformaSchedaModificaTests.Operazioni(L, Clic(Finestra, "ButtonAdd", "azione=inseriscigruppoimballi"))
            Dim Post = Clic(Finestra, "ButtonBlue", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaGruppoImballi_Hidden", "GIA"}, {"_TextQuantitaAssegnata", "2"}})
            Dim Dopo = ProformaSchedaModificaTests.Operazioni(L, Post)
            Assert.True(CStr(Sql("SELECT CONCAT(CODICEGRUPPOIMBALLI, '/', FORMAT(QUANTITAASSEGNATA, 0), '/', FORMAT(QUANTITAIMBALLI, 0)) FROM dt_fatpro_rows_imb WHERE CHIAVERIGAFATTURA=?", Kr)) = "GIA/2/1", Post & vbLf & Dopo & Log())
            Assert.Contains("GIA - Scatola altri", ProformaSchedaModificaTests.Operazioni(L, Clic(Dopo, "script", "azione=gestisciimballi")))
        Finally
            Sql("DELETE i FROM dt_fatpro_rows_imb i JOIN dt_fatpro_rows r ON r.CHIAVE=i.CHIAVERIGAFATTURA JOIN dt_fatpro_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTA'")
            Sql("DELETE FROM an_imballi WHERE CODICE='GIA'") : Sql("DELETE FROM an_prod_imb WHERE CHIAVE=9771")
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTUREPROFORMA', 'GESTISCIIMBALLI')")
        End Try
    End Sub
End Class
