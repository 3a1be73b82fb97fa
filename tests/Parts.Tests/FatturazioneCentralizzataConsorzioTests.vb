' 001 centralised invoicing from the invoice list: a consortium member's delivery note is listed under the consortium's payment mode
' (an_modpag_grpele, else the consortium's own), and the list row's header window makes its invoice.
Public Class FatturazioneCentralizzataConsorzioTests
    ''' <summary>
    ''' Every request here starts with this prefix, and the page number is appended directly after
    ''' it, so "5&amp;..." opens page 5.
    ''' </summary>
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' The private shared member of FattureAltriJobsTests is found by name through reflection; a
    ''' misspelled name makes GetMethod return Nothing, and the Invoke then fails at run time rather
    ''' than at compile time.
    ''' </summary>
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub ConsortiumMemberIsInvoicedFromTheList()
        ' The login is made before the Try, so if it fails, the cleanup in Finally is never
        ' reached.
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            ' The returned row key is not needed here; the call still empties any earlier CLTSTA
            ' data first and creates the delivery note DDTA/1 dated 20240310.
            Altri("PreparaRigaDDT")
            ' A consortium and its member CLTSTA (in euro), both invoiced centrally, each with its payment mode; the delivery note's warehouse.
            Sql("INSERT INTO an_enti (CODICE, RAGIONE, RAGIONESOCIALE, TIPO, CLIENTEFATTURAZIONE, NAZIONE, VALUTA, DITTA) VALUES ('CNSTSA', 'Consorzio Altri', 'Consorzio Altri', 'CONSORZIO', 'CNSTSA', 82, 'EUR', '01')")
            ' CLTSTA becomes a member of CNSTSA; Pulisci later deletes CLTSTA outright, which also
            ' undoes this change.
            Sql("UPDATE an_enti SET CONSORZIO='CNSTSA', VALUTA='EUR' WHERE CODICE='CLTSTA'")
            ' The fixed codes 97004 and 97005 key these rows so that Finally can delete exactly
            ' them; both entities have FATTCENTRALIZ set to 1.
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, MODALITAPAGAMENTO, FATTCENTRALIZ, NOTE, DITTA) VALUES (97004, 'CLIENTE', 'CLTSTA', 'TSTAB', 1, '', '01'), (97005, 'CONSORZIO', 'CNSTSA', 'TSTAB', 1, '', '01')")
            Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97004, 'CLIENTE', 'CLTSTA', '', '', '', '01'), (97005, 'CONSORZIO', 'CNSTSA', '', '', '', '01')")
            Sql("UPDATE dt_ddtven_head SET MODALITAPAGAMENTO='TSTAB' WHERE NUMERODDT='DDTA/1'") : Sql("UPDATE dt_ddtven_rows SET MAGAZZINO='SEDE' WHERE NUMERODDT='DDTA/1'")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'MESSAGGIOCONFERMA', 'true')")
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&container1=C1&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=fatturazionecentralizzata&"}), L, True)
            ' The range 2024-03-01 to 2024-03-31 takes in the delivery note of 20240310, and the
            ' element filter names the consortium, not the member.
            Dim Filtri As New Dictionary(Of String, String) From {{"_SelDataDa_Anno", "2024"}, {"_SelDataDa_Mese", "03"}, {"_SelDataDa_Giorno", "01"}, {"_SelDataA_Anno", "2024"}, {"_SelDataA_Mese", "03"}, {"_SelDataA_Giorno", "31"}, {"_RicercaElemento_Hidden", "CNSTSA"}}
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=windowelenco"}, Filtri), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=windowdati", "tipoconferma=singola"}), L, True)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}), L, True)
            ' Exactly one invoice row for ART-DA1 under CLTSTA shows that the member's note was
            ' invoiced once.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_rows r JOIN dt_fatven_head h ON h.CHIAVE=r.CHIAVEFATTURA WHERE h.CLIENTEFATTURAZIONE='CLTSTA' AND r.CODICEARTICOLO='ART-DA1'")) = 1, Html & Log())
            ' Back on the list, the completion message in words.
            Html = Schermo(New GestioneFattureVendita.RicercaFatture, Clic(Html, {"page=5&", "informazioni=ok_fatturazionecentralizzata&"}), L, True)
            Assert.True(Html.Contains("Fatturazione centralizzata completata"), Html)
        Finally
            ' Pulisci does not touch the consortium, its pfin and blk rows, or the access rights,
            ' so each is deleted here by its own code.
            Altri("Pulisci") : Sql("DELETE FROM an_enti WHERE CODICE='CNSTSA'") : Sql("DELETE FROM an_enti_pfin WHERE CODICE IN (97004, 97005)") : Sql("DELETE FROM an_enti_blk WHERE CODICE IN (97004, 97005)")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE', 'MESSAGGIOCONFERMA')")
        End Try
    End Sub
End Class
