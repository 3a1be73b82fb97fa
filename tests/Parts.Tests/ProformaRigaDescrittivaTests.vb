' 001 pro-forma description rows: the row window switched to "descrittiva" (kind 4, what the card and the window post for a
' description row) takes a text with no price and no VAT code, and its Conferma adds the row.
Public Class ProformaRigaDescrittivaTests
    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale, numbering, VAT, payment mode), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub DescriptionRowIsAddedFromTheRowWindow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-2801"))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
            ' The row window as the rows toolbar's "inserisci riga" of the card in edit mode opens it, then its kind list set to
            ' "descrittiva" (4).
            Dim Html = ProformaSchedaModificaTests.FinestraRiga(L, K)
            Dim Cambio = Clic(Html, "_DropTipoRiga", "", New Dictionary(Of String, String) From {{"_DropTipoRiga", "4"}})
            Assert.True(Cambio.Contains("tiporiga=4"), Html)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Cambio, L)
            Dim Conferma = Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_TextProdotto", "Consegna in due colli"}})
            Assert.True(Conferma <> "" AndAlso Not Conferma.Contains("prezzo="), Right(Html, 3000) & Log())
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Conferma, L)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_rows WHERE CHIAVEFATTURA=? AND TIPORIGA=4 AND DESCRIZIONEARTICOLO='Consegna in due colli'", K)) = 1, Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub
End Class
