' 001 pro-formas through the windows page 10 draws: the blocks' confirm window for a customer with a warning and a row taken
' from a sales order (a product row from the card's row window: ProformaSchedaModificaTests).
Public Class ProformaFlussoTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale, numbering, VAT, payment mode), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Operazioni(L As StrutturaLogin, Query As String) As String
        Return Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&" & Query, L)
    End Function
    Private Shared Function Chiave(Numero As String) As Integer
        Dim K = Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_head WHERE NUMEROFATTURA=? AND INTESTATARIO='CLTSTA'", Numero)
        Return If(IsDBNull(K), 0, CInt(K))
    End Function
    ' The header window's fields as its OK button posts them.
    Private Shared Function Testata(Numero As String) As String
        Return "azione=creafatturaproforma&intestatario=CLTSTA&numerofattura=" & Numero & "&datafattura=20240316&causale=FA&valuta=EUR&cambio=1&modalitapagamento=TSTAB&datadecorrenza=0&confermato=true"
    End Function

    ' A customer whose pro-formas carry an automatic block (a warning): the header window's OK draws the confirm window, its Yes makes the pro-forma.
    <Fact>
    Public Sub ProformaOfACustomerWithAWarningIsMadeAtTheConfirmWindowsYes()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Dim Html = Operazioni(L, "azione=creafatturaproforma")
            Assert.True(Html.Contains("azione=creafatturaproforma") AndAlso Html.Contains("confermato=true"), Html)
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, NOTE, DITTA) VALUES (97601, 'CLIENTE', 'CLTSTA', '', '01')")
            Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, BLKFATPRO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97601, 'CLIENTE', 'CLTSTA', ?, 'Fido superato', '', '', '01')", CInt(TipoBloccoMov.Bloccato_Automatico))
            Html = Operazioni(L, Testata("PFA-0602"))
            Assert.True(Chiave("PFA-0602") = 0 AndAlso Html.Contains("confermatoblk=true"), Html & Log())
            Html = Operazioni(L, Testata("PFA-0602") & "&confermatoblk=true")
            Assert.True(Chiave("PFA-0602") > 0, Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_enti_pfin WHERE CODICE=97601") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97601")
        End Try
    End Sub

    ' The card's add button on a sales order row (page 10 inseriscirigafatturadaordine) passes the product block check and adds the row.
    <Fact>
    Public Sub SalesOrderRowIsAddedToTheProforma()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Operazioni(L, Testata("PFA-0603"))
            Dim K = Chiave("PFA-0603")
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, DITTA) VALUES ('ORDPF/1', 20240301, 'CLTSTA', 'CLTSTA', 'FA', 'TSTAB', 'EUR', '01')")
            Dim Ko = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORDPF/1'"))
            Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, TIPORIGA, SALDATO, PROMOZIONE, DITTA) VALUES (?, 'ORDPF/1', 20240301, 'ART-DA1', 'Vite transito', 'PZ', 'PZ', 4, 4, 10, 10, 1, 'EUR', 'FA', 'A22', 1, 'false', '0', '01')", Ko)
            Dim Kr = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_rows WHERE CHIAVEORDINE=?", Ko))
            Dim Html = Operazioni(L, "azione=inseriscirigafatturadaordine&chiaverigaordine=" & Kr & "&chiavefattura=" & K)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=? AND CODICEARTICOLO='ART-DA1'", K)) = 1, Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORDPF/1'") : Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE='ORDPF/1'")
        End Try
    End Sub
End Class
