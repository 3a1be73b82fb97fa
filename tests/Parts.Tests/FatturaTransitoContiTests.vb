' 001 invoice rows from the staging area (page 4): a delivery note row staged and made an invoice carries the standard account,
' cost centre and cost item that the invoice made from the delivery note itself gives the same row (the product's, here).
Public Class FatturaTransitoContiTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT, delivery note DDTA/1 with a row of ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub StagedRowCarriesTheAccountsOfTheDeliveryNotesInvoice()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim Kr = CInt(Altri("PreparaRigaDDT"))
            Sql("INSERT IGNORE INTO an_magazzini (CODICE, DESCRIZIONE, DITTA) VALUES ('MAGTA', 'Magazzino conti', '01')") : Sql("UPDATE dt_ddtven_rows SET MAGAZZINO='MAGTA' WHERE NUMERODDT='DDTA/1'")
            Sql("UPDATE an_prod SET CONTOSTANDARDVENDITE='CTA', CENTRODICOSTO='CDA', VOCEDICOSTO='VDA' WHERE CODICE='ART-DA1'")
            ' A second delivery note like the first (same number, so the setup's cleanup removes it), invoiced as a whole.
            Sql("INSERT INTO dt_ddtven_head (NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, AVANZAMENTOFATTURAZIONE, DITTA) SELECT NUMERODDT, DATADDT, ANNO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, VALUTA, AVANZAMENTOFATTURAZIONE, DITTA FROM dt_ddtven_head WHERE NUMERODDT='DDTA/1'")
            Dim Kd = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ddtven_head WHERE NUMERODDT='DDTA/1'"))
            Sql("INSERT INTO dt_ddtven_rows (CHIAVEDDT, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, AVANZAMENTOFATTURAZIONE, TIPORIGA, MAGAZZINO, DITTA) SELECT ?, NUMERODDT, DATADDT, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, AVANZAMENTOFATTURAZIONE, TIPORIGA, MAGAZZINO, DITTA FROM dt_ddtven_rows WHERE CHIAVE=?", Kd, Kr)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=creafatturadaddt&confermato=true&chiaveddt=" & Kd & "&intestatario=CLTSTA&cliefatt=CLTSTA&rifcliesped=CLTSTA&causale=FA&valuta=EUR&numerofattura=FTA/2839&datafattura=20240315&modalitapagamento=TSTAB&cambio=1&datadecorrenza=0", L)
            Dim Conti = "SELECT GROUP_CONCAT(CONCAT(r.CONTOPRODOTTO, '/', r.CENTRODICOSTO, '/', r.VOCEDICOSTO)) FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.NUMEROFATTURA=?"
            Dim DaDDT = Sql(Conti, "FTA/2839") & ""
            Assert.True(DaDDT = "CTA/CDA/VDA", DaDDT & vbLf & Html & Log())
            Altri("FatturaDaTransito", L, Kr, "FTA/2838", "")
            Assert.Equal(DaDDT, Sql(Conti, "FTA/2838") & "")
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_magazzini WHERE CODICE='MAGTA'")
        End Try
    End Sub
End Class
