' 001 credit note from a commercial return (creanotaaccreditodaresocommerciale): the header window opened for the return, with the
' seed's credit-note causale NC, credits the quantity received back of each row of the return (dt_resi_rows), numbered NC-.
Public Class NotaCreditoResoCommercialeTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureCausaliSeedTests (customer CLTSTS, product ART-DS1, VAT, payment mode, rights), called as it is.
    Private Shared Function Seed(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureCausaliSeedTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub ReturnRowBecomesACreditNoteRow()
        Try
            Dim L = CType(Seed("Prepara"), StrutturaLogin)
            ' The return as its program writes it (received in the main warehouse), one row of 2 pieces and their receipt.
            Sql("INSERT INTO dt_resi_head (CHIAVE, DATA, CLIENTE, CLIENTEFATTURAZIONE, NUMERO, CAUSALE, VALUTA, MAGARICE, DATAORARITIRO, DITTA) SELECT COALESCE(MAX(CHIAVE) + 1, 1), 20240312, 'CLTSTS', 'CLTSTS', 'RS-NCS', 'NC', 'EUR', 'SEDE', NOW(), '01' FROM dt_resi_head")
            Dim Kr = CInt(Sql("SELECT CHIAVE FROM dt_resi_head WHERE NUMERO='RS-NCS'"))
            Sql("INSERT INTO dt_resi_rows (CHIAVERIGA, CHIAVERESO, CODICEPRODOTTO, UM, QUANTITA, QUANTITARICEVUTA, NOTA, PREZZO, DITTA) SELECT COALESCE(MAX(CHIAVERIGA) + 1, 1), ?, 'ART-DS1', 'PZ', 2, 2, '', 10, '01' FROM dt_resi_rows", Kr)
            Dim Kriga = CInt(Sql("SELECT CHIAVERIGA FROM dt_resi_rows WHERE CHIAVERESO=?", Kr))
            Sql("INSERT INTO dt_ddtfor_rows (PRODOTTO, UM, QUANTITA, CHIAVERIGARESO, DITTA) VALUES ('ART-DS1', 'PZ', 2, ?, '01')", Kriga)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=creanotaaccreditodaresocommerciale&causale=NC&valuta=EUR&chiavereso=" & Kr & "&intestatario=CLTSTS&cliefatt=CLTSTS&container1=C1&container2=C2&container3=C3", L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaModalitaPagamento_Hidden", "TSTSB"}}), L, True)
            Dim K = Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE INTESTATARIO='CLTSTS' AND CAUSALE='NC' AND NUMEROFATTURA LIKE 'NC-%'")
            Assert.True(Not IsDBNull(K), Html & Log())
            Assert.Equal(2D, CDec(Sql("SELECT SUM(QUANTITA) FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND CODICEARTICOLO='ART-DS1'", K)))
        Finally
            Sql("DELETE FROM dt_ddtfor_rows WHERE CHIAVERIGARESO IN (SELECT r.CHIAVERIGA FROM dt_resi_rows r JOIN dt_resi_head h ON h.CHIAVE=r.CHIAVERESO WHERE h.NUMERO='RS-NCS')")
            Sql("DELETE r FROM dt_resi_rows r JOIN dt_resi_head h ON h.CHIAVE=r.CHIAVERESO WHERE h.NUMERO='RS-NCS'") : Sql("DELETE FROM dt_resi_head WHERE NUMERO='RS-NCS'")
            Seed("Pulisci")
        End Try
    End Sub
End Class
