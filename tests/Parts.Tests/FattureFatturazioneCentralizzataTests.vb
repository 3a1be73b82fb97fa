' The invoice list's "fatturazione centralizzata": a window of filters, then the list of what the chosen consortium invoices.
Public Class FattureFatturazioneCentralizzataTests
    Private Const App = "app=GestioneFattureVendita&page="

    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' A customer whose financial data ask for centralised invoicing passes the window's check and its list opens.
    <Fact>
    Public Sub CentralisedCustomerIsListed()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            ' Only the customer CLTSTA and its data are needed here; the row's key is not used.
            Altri("PreparaRigaDDT")
            ' FATTCENTRALIZ=1 on CLTSTA's financial data is what the window checks. The fixed code
            ' 97003 lets the Finally remove this row.
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, FATTCENTRALIZ, NOTE, DITTA) VALUES (97003, 'CLIENTE', 'CLTSTA', 1, '', '01')")
            ' A row with empty notes in an_enti_blk for the same customer, under the same code.
            Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97003, 'CLIENTE', 'CLTSTA', '', '', '', '01')")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&container1=C1&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=fatturazionecentralizzata&"}), L, True)
            ' The date filter runs from 1 to 31 March 2024, each date split into year, month and
            ' day fields, with CLTSTA as the element.
            Dim Date_ As New Dictionary(Of String, String) From {{"_SelDataDa_Anno", "2024"}, {"_SelDataDa_Mese", "03"}, {"_SelDataDa_Giorno", "01"}, {"_SelDataA_Anno", "2024"}, {"_SelDataA_Mese", "03"}, {"_SelDataA_Giorno", "31"}, {"_RicercaElemento_Hidden", "CLTSTA"}}
            ' confermato=windowelenco sends the filters and opens the list.
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=windowelenco"}, Date_), L, True)
            ' The list window is there, and its caption names CLTSTA with its company name.
            Assert.True(Html.Contains("windowfatturazione_elenco") AndAlso Html.Contains("Elemento: CLTSTA - Cliente Altri Srl"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
            ' Rows keyed 97003 are removed by that code.
            Sql("DELETE FROM an_enti_pfin WHERE CODICE=97003") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97003")
        End Try
    End Sub
End Class
