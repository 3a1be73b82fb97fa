' 001 the card's e-invoice XML of an invoice whose header names a document reason: the customer's own e-invoice wording of the
' reason (an_motiv_fattele) goes into the XML's Causale.
Public Class FatturaElettronicaMotivazioneTests
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' Calls the named non-public shared method of FattureAltriJobsTests by reflection; a misspelt
    ''' name makes GetMethod return Nothing, so Invoke fails with a NullReferenceException.
    ''' </summary>
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub AnteprimaXmlScriveLaMotivazioneDelCliente()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/3102", ""))
            Sql("INSERT INTO an_unitmisura (CODICE, DESCRIZIONE, DITTA) VALUES ('PZ', 'Pezzi', '01')")
            ' The customer's e-invoice data (private subject, recipient code); without a row here
            ' the preview stops on the missing private or public administration indication instead
            ' of writing the XML.
            Sql("INSERT INTO an_enti_pfin (CODICE, TIPOELEMENTO, ELEMENTO, PAPR, CODDESTFATEL, NOTE, DITTA) VALUES (97312, 'CLIENTE', 'CLTSTA', 0, 'ABC1234', '', '01')") : Sql("INSERT INTO an_enti_blk (CODICE, TIPOELEMENTO, ELEMENTO, NOTABLK, NOTAIMP, NOTABLKAUTO, DITTA) VALUES (97312, 'CLIENTE', 'CLTSTA', '', '', '', '01')")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true')")
            ' The reason and the customer's e-invoice wording of it: master data as their tables hold them.
            Sql("INSERT INTO an_motiv_notecr (CODICE, DESCRIZIONE, DITTA) VALUES ('RESOE', 'Reso', '01')")
            Sql("INSERT INTO an_motiv_fattele (CODICE, ELEMENTO, DESCRIZIONE, DITTA) VALUES ('RESOE', 'CLTSTA', 'Reso merce contratto quadro', '01')")
            ' The header window sets the reason, as its Conferma posts it.
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=modificatestata&chiavefattura=" & K, L)
            Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, "ButtonConferma", "confermato=true", New Dictionary(Of String, String) From {{"_RicercaMotivazioneDoc_Hidden", "RESOE"}}), L)
            ' Checks the stored reason before any XML is built, so a failure here points at the
            ' header window rather than the XML.
            Assert.True(CStr(Sql("SELECT MOTIVAZIONEDOC FROM dt_fatven_head WHERE CHIAVE=?", K)) = "RESOE", Log())
            Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            ' One second back, so a file written within the same second still passes the >= filter
            ' below.
            Dim Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=anteprimaxml"}), L)
            ' Takes the newest .xml written anywhere under Host.Root since Inizio; LastOrDefault
            ' gives Nothing when none was written.
            Dim F = Directory.GetFiles(Host.Root, "*.xml", SearchOption.AllDirectories).Select(Function(x) New FileInfo(x)).Where(Function(x) x.LastWriteTime >= Inizio).OrderBy(Function(x) x.LastWriteTime).LastOrDefault
            Assert.True(F IsNot Nothing AndAlso Html.Contains("mime=xml"), Html & Log())
            Dim Xml = File.ReadAllText(F.FullName)
            ' Causale must carry the customer's wording from an_motiv_fattele, not the reason's
            ' own description 'Reso'.
            Assert.True(Xml.Contains("<Causale>Reso merce contratto quadro</Causale>"), Xml & Log())
        Finally
            ' Codes 97312 differ from 97311 of the seed XML test, so each test deletes only its
            ' own rows.
            Altri("Pulisci") : Sql("DELETE FROM an_enti_pfin WHERE CODICE=97312") : Sql("DELETE FROM an_enti_blk WHERE CODICE=97312") : Sql("DELETE FROM an_unitmisura WHERE CODICE='PZ' AND DESCRIZIONE='Pezzi'")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTURE'")
            Sql("DELETE FROM an_motiv_notecr WHERE CODICE='RESOE'") : Sql("DELETE FROM an_motiv_fattele WHERE CODICE='RESOE'")
        End Try
    End Sub
End Class
