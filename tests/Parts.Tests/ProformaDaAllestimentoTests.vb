' 001 pro-forma made from a sales picking (page 10 creafatturaproformadaallestimento): the header window's OK copies the picking's rows.
Public Class ProformaDaAllestimentoTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale, numbering, VAT, payment mode), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Operazioni(L As StrutturaLogin, Query As String) As String
        ' Adds App and page 10 to every query, so callers pass only the action and its fields.
        Return Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&" & Query, L)
    End Function

    ' Each picking row's notes are read on the way (dt_allven_rows_note).
    <Fact>
    Public Sub PickingBecomesAProformaWithItsRow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Sql("INSERT INTO dt_allven_head (NUMEROALLESTIMENTO, DATAALLESTIMENTO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, DATACREAZIONE, DITTA) VALUES ('ALLPF/1', 20240301, 'CLTSTA', 'CLTSTA', 'FA', 'TSTAB', 'EUR', NOW(), '01')")
            ' MAX picks the newest head with this number if an earlier run left another one.
            Dim Ka = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_allven_head WHERE NUMEROALLESTIMENTO='ALLPF/1'"))
            Sql("INSERT INTO dt_allven_rows (CHIAVE, CHIAVEALLESTIMENTO, NUMEROALLESTIMENTO, DATAALLESTIMENTO, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, VALUTA, CAUSALE, CODICEIVA, TIPORIGA, ELEMENTO, CLIENTEFATTURAZIONE, DITTA) VALUES (979001, ?, 'ALLPF/1', 20240301, 'ART-DA1', 'Vite transito', 'PZ', 'PZ', 4, 4, 10, 10, 'EUR', 'FA', 'A22', 1, 'CLTSTA', 'CLTSTA', '01')", Ka)
            ' Without confermato the action answers with its header window, whose markup still
            ' names the action, as the next assertion checks.
            Dim Html = Operazioni(L, "azione=creafatturaproformadaallestimento&chiaveallestimento=" & Ka & "&intestatario=CLTSTA")
            Assert.True(Html.Contains("creafatturaproformadaallestimento"), Html & Log())
            ' Second post with the header's fields and confermato=true; the number PFA-0911 is
            ' what the assertion then finds the new head by.
            Html = Operazioni(L, "azione=creafatturaproformadaallestimento&chiaveallestimento=" & Ka & "&intestatario=CLTSTA&numerofattura=PFA-0911&datafattura=20240316&causale=FA&valuta=EUR&cambio=1&modalitapagamento=TSTAB&datadecorrenza=0&confermato=true")
            ' Exactly one ART-DA1 row under that number: a missing copy gives 0 and a doubled one
            ' 2, and both fail.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_rows r JOIN dt_fatpro_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.NUMEROFATTURA='PFA-0911' AND r.CODICEARTICOLO='ART-DA1'")) = 1, Html & Log())
        Finally
            ' Pulisci first, then the picking's rows before its head, each found by the picking
            ' number.
            Altri("Pulisci") : Sql("DELETE FROM dt_allven_rows WHERE NUMEROALLESTIMENTO='ALLPF/1'") : Sql("DELETE FROM dt_allven_head WHERE NUMEROALLESTIMENTO='ALLPF/1'")
        End Try
    End Sub
End Class
