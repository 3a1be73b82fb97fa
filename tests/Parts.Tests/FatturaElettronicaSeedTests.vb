' 001 the invoice card's e-invoice XML on the shipped configuration: the seed's pw_conf_fattele row and company data, no row of the test's own.
Public Class FatturaElettronicaSeedTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering FTA/, VAT, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' The card's "anteprima XML" writes the XML of a plain Italian invoice to an Italian private customer.
    <Fact>
    Public Sub AnteprimaXmlConLaConfigurazioneDelSeed()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/3101", ""))
            ' The product's unit and the customer's e-invoice data (private subject, recipient code): master data as their cards hold them.
            Sql("INSERT INTO an_unitmisura (CODICE, DESCRIZIONE, DITTA) VALUES ('PZ', 'Pezzi', '01')")
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, PAPR, CODDESTFATEL, NOTE, DITTA) VALUES (97311, 'CLIENTE', 'CLTSTA', 0, 'ABC1234', '', '01')") : Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97311, 'CLIENTE', 'CLTSTA', '', '', '', '01')")
            ' The group's right to manage invoices, which draws the card's e-invoice menu.
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            Dim Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=anteprimaxml"}), L)
            Dim F = Directory.GetFiles(Host.Root, "*.xml", SearchOption.AllDirectories).Select(Function(x) New FileInfo(x)).Where(Function(x) x.LastWriteTime >= Inizio).OrderBy(Function(x) x.LastWriteTime).LastOrDefault
            Assert.True(F IsNot Nothing AndAlso Html.Contains("mime=xml"), Html & Log())
            Dim Xml = File.ReadAllText(F.FullName)
            Assert.True(Xml.Contains("<Numero>FTA/3101</Numero>") AndAlso Xml.Contains("<ImportoTotaleDocumento>36.60</ImportoTotaleDocumento>") AndAlso Xml.Contains("<IdCodice>12345678903</IdCodice>") AndAlso Xml.Contains("<RegimeFiscale>RF01</RegimeFiscale>"), Xml)
        Finally
            Altri("Pulisci") : Sql("DELETE FROM an_enti_pfin WHERE CODICE=97311") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97311") : Sql("DELETE FROM an_unitmisura WHERE CODICE='PZ' AND DESCRIZIONE='Pezzi'")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
        End Try
    End Sub
End Class
