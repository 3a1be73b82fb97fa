' 001 pro-forma made from a sales order (page 10 creafatturaproformadaordinevendita): the header window's OK copies the order's rows.
Public Class ProformaDaOrdineVenditaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale, numbering, VAT, payment mode), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Operazioni(L As StrutturaLogin, Query As String) As String
        ' Adds App and page 10 to every query, so callers pass only the action and its fields.
        Return Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&" & Query, L)
    End Function

    ' The order row reads its offer row's notes on the way (dt_offven_rows_note).
    <Fact>
    Public Sub SalesOrderBecomesAProformaWithItsRow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, DITTA) VALUES ('ORDPF/2', 20240301, 'CLTSTA', 'CLTSTA', 'FA', 'TSTAB', 'EUR', '01')")
            ' MAX picks the newest head with this number if an earlier run left another one.
            Dim Ko = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORDPF/2'"))
            Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, TIPORIGA, SALDATO, PROMOZIONE, DITTA) VALUES (?, 'ORDPF/2', 20240301, 'ART-DA1', 'Vite transito', 'PZ', 'PZ', 4, 4, 10, 10, 1, 'EUR', 'FA', 'A22', 1, 'false', '0', '01')", Ko)
            ' The first call carries only the order key and answers with the header window, which
            ' still names the action.
            Dim Html = Operazioni(L, "azione=creafatturaproformadaordinevendita&chiaveordine=" & Ko)
            Assert.True(Html.Contains("creafatturaproformadaordinevendita"), Html & Log())
            ' Second post with the header's fields and confirmation; the number PFA-0806 is how
            ' the assertion finds the head.
            Html = Operazioni(L, "azione=creafatturaproformadaordinevendita&chiaveordine=" & Ko & "&intestatario=CLTSTA&numerofattura=PFA-0806&datafattura=20240316&causale=FA&valuta=EUR&cambio=1&modalitapagamento=TSTAB&datadecorrenza=0&confermato=true")
            ' The count must be exactly 1, so both a missing row and a doubled copy fail.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_rows r JOIN dt_fatpro_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.NUMEROFATTURA='PFA-0806' AND r.CODICEARTICOLO='ART-DA1'")) = 1, Html & Log())
        Finally
            ' Removes the order rows before the order head, both found by the order number.
            Altri("Pulisci") : Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORDPF/2'") : Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE='ORDPF/2'")
        End Try
    End Sub
End Class
