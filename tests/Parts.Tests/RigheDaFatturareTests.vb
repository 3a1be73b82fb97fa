' 001 rows waiting to be invoiced: page 2 lists the customer of a delivery note whose causale has a type (V, a sales
' causale), the pro-forma card in edit mode lists a sales order's product row of a new order (no delivery block), and the
' staging area (page 4) lists an open order's row with its weight.
Public Class RigheDaFatturareTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA of type V, delivery note row of ART-DA1), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub PageTwoListsTheCustomerOfATypedCausale()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Dim Html = Schermo(New GestioneFattureVendita.IngressoAreaTransitoRigheFattura, App & "2&azione=showtable", L)
            Assert.True(Html.Contains("Cliente Altri Srl"), Html & Log())
        Finally
            Altri("Pulisci")
        End Try
    End Sub

    <Fact>
    Public Sub ProformaInEditModeListsAnOrdersProductRow()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-2811"))
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
            ' A new order as the program writes its header: approved, BLKCONSEGNE 0.
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, APPROVATO, BLKCONSEGNE, DITTA) VALUES ('ORDPF/28', 20240301, 'CLTSTA', 'CLTSTA', 'FA', 'TSTAB', 'EUR', 1, 0, '01')")
            Dim Ko = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORDPF/28'"))
            Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, TIPORIGA, SALDATO, DITTA) VALUES (?, 'ORDPF/28', 20240301, 'ART-DA1', 'Vite ordinata', 'PZ', 'PZ', 4, 4, 10, 10, 1, 'EUR', 'FA', 'A22', 'CLTSTA', 'CLTSTA', 1, 'false', '01')", Ko)
            Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=passamodalitamodifica&chiavefattura=" & K, L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabellarighe&chiavefattura=" & K, L)
            Assert.True(Html.Contains("Vite ordinata") AndAlso Html.Contains("ORDPF/28"), Html & Log())
        Finally
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
            Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORDPF/28'") : Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE='ORDPF/28'")
        End Try
    End Sub

    ' An open order's row of kind 5 (free classification) of 4 x ART-DA1, a product of 0.5 KG each: the staging area shows 2 KG.
    <Fact>
    Public Sub StagingAreaShowsAnOrderRowsWeight()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Altri("PreparaRigaDDT")
            Sql("UPDATE an_prod SET PESO=0.5, UMPESO='KG' WHERE CODICE='ART-DA1'")
            Sql("INSERT INTO dt_ordven_head (NUMEROORDINE, DATAORDINE, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, AVANZAMENTOFATTURAZIONE, DITTA) VALUES ('ORDPF/29', 20240301, 'CLTSTA', 'CLTSTA', 'FA', 'TSTAB', 'EUR', 'N', '01')")
            Dim Ko = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordven_head WHERE NUMEROORDINE='ORDPF/29'"))
            Sql("INSERT INTO dt_ordven_rows (CHIAVEORDINE, NUMEROORDINE, DATAORDINE, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, CAMBIO, VALUTA, CAUSALE, CODICEIVA, ELEMENTO, CLIENTEFATTURAZIONE, TIPORIGA, SALDATO, DITTA) VALUES (?, 'ORDPF/29', 20240301, 'ART-DA1', 'Vite pesata', 'PZ', 'PZ', 4, 4, 10, 10, 1, 'EUR', 'FA', 'A22', 'CLTSTA', 'CLTSTA', 5, 'false', '01')", Ko)
            Dim Html = Schermo(New GestioneFattureVendita.AreaTransitoRigheFattura, App & "4&azione=caricatabella&intestatario=CLTSTA&cliefatt=CLTSTA&causale=FA&valuta=EUR", L)
            Assert.True(Regex.IsMatch(Html, ">2[.,]00 KG<"), Html & Log())
        Finally
            Altri("Pulisci")
            Sql("DELETE FROM dt_ordven_rows WHERE NUMEROORDINE='ORDPF/29'") : Sql("DELETE FROM dt_ordven_head WHERE NUMEROORDINE='ORDPF/29'")
        End Try
    End Sub
End Class
