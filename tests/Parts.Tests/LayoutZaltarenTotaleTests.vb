' 001 ZALTAREN invoice layout: an amount-only row (kind 3, free description) is printed with the product row and its VAT
' enters the printed total.
Public Class LayoutZaltarenTotaleTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests and the preview reader of LayoutFattureTests, called as they are.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Anteprima(L As StrutturaLogin, Query As String) As String
        Return CStr(GetType(LayoutFattureTests).GetMethod("Anteprima", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {L, "Operazioni", Query}))
    End Function

    <Fact>
    Public Sub AmountOnlyRowIsInThePrintedTotal()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite ZALTAREN', '01')")
        Try
            ' The delivery note's product row (3 x 10) and an amount-only row of 20, both at 22%: 50 + 11 = 61.00.
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, AVANZAMENTOFATTURAZIONE, TIPORIGA, DITTA) SELECT CHIAVEDDT, NUMERODDT, DATADDT, '', 'Spese di incasso', '', 1, 1, 20, 20, 1, 'EUR', 'FA', 'A22', 'CLTSTA', 'CLTSTA', 'N', 3, '01' FROM dt_ddtven_rows WHERE CHIAVE=?", Kr)
            Dim Kr2 = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_rows WHERE NUMERODDT='DDTA/1'"))
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=inseriscirigheintransito&confermatomese=true&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR&chiavirigheddt=" & Kr & "," & Kr2, L)
            Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=trasformarighefatturaintransito&confermato=true&intestatario=CLTSTA&cliefatt=CLTSTA&rifcliesped=CLTSTA&causale=FA&valuta=EUR&numerofattura=FTA/2804&datafattura=20240315&modalitapagamento=TSTAB&cambio=1&datadecorrenza=0", L)
            Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTA/2804'"))
            Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", K)))
            L.ParametriAziendali("MODALITASTAMPA") = "ZALTAREN"
            Dim Testo = Anteprima(L, App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K)
            Assert.True(Testo.Contains("Spese di incasso") AndAlso Testo.Contains("61.00"), Testo & Log())
        Finally
            Altri("Pulisci")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite ZALTAREN'")
        End Try
    End Sub

    ' A product row whose product was deleted from the registry after invoicing is printed with its stored description, and its
    ' VAT (3 x 10 at 22% = 6.60) enters the VAT summary.
    <Fact>
    Public Sub RowOfADeletedProductIsInTheVatSummary()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Sql("INSERT INTO an_registriiva (CODICE, DESCRIZIONE, DITTA) VALUES ('VA', 'Vendite ZALTAREN', '01')")
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/2805", ""))
            Sql("DELETE FROM an_prod WHERE CODICE='ART-DA1'")
            L.ParametriAziendali("MODALITASTAMPA") = "ZALTAREN"
            Dim Testo = Anteprima(L, App & "3&azione=anteprimapdf&confermato=true&confermato3=true&chiavefattura=" & K)
            Assert.True(Testo.Contains("ART-DA1 - Vite transito") AndAlso Regex.IsMatch(Testo, "(?<![\d.,])6\.60"), Testo & Log())
        Finally
            Altri("Pulisci")
            Sql("DELETE FROM an_registriiva WHERE CODICE='VA' AND DESCRIZIONE='Vendite ZALTAREN'")
        End Try
    End Sub
End Class
