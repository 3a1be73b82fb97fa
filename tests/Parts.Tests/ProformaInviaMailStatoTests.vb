' 001 pro-forma archived and sent by mail from the card ("archivia PDF e invia mail"), its document type associated with the
' documents of the program (an_tipidoc ASSOCIAZIONEINPEGASO): the document goes to the transit area and the card shows it there.
Public Class ProformaInviaMailStatoTests
    Private Const App = "app=GestioneFattureVendita&page="

    ''' <summary>
    ''' Finds the non-public shared method of FattureAltriJobsTests named Nome by reflection and
    ''' invokes it with Valori, so callers must cast the Object it returns.
    ''' </summary>
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub CardShowsTransitArea()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        ' The archive path is read from the company's own row and then created, because archiving
        ' writes the PDF under it; CreateDirectory does nothing if the folder exists.
        L.PWArchivioPath = CStr(Sql("SELECT PWARCHIVIOPATH FROM an_aziende WHERE CODICE=?", L.Azienda))
        Directory.CreateDirectory(L.PWArchivioPath)
        Try
            Altri("PreparaRigaDDT")
            Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE='FA'")
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
            ' This and the next insert enable the association and the sending module; the Finally
            ' block reverses both.
            Sql("UPDATE an_tipidoc SET ASSOCIAZIONEINPEGASO=1 WHERE CODICE='FATPRO'")
            Sql("INSERT INTO pw_accessi_mod (AZIENDA, PROGRAMMA, MODULO) VALUES ('01', 'GestioneDocumentale', 'INVIODOCUMENTI')")
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-3301"))
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=passamodalitamodifica&chiavefattura=" & K & "&container1=C1&container2=C2", L)
            ' Posts the card's archive-and-send link to the operations page and ignores the HTML,
            ' since the outcome is checked on the reloaded card.
            Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, {"azione=archiviapdfinviamail&"}), L)
            Html = Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            Assert.True(Html.Contains("class=""ButtonMailOrange"" title=""Doc. in area di transito"""), Html & Log())
        Finally
            Sql("UPDATE an_tipidoc SET ASSOCIAZIONEINPEGASO=0 WHERE CODICE='FATPRO'") : Sql("DELETE FROM pw_accessi_mod WHERE PROGRAMMA='GestioneDocumentale' AND MODULO='INVIODOCUMENTI'")
            ' The transit and filter rows are deleted before dt_arch because their subqueries find
            ' them through dt_arch.
            Sql("DELETE FROM dt_arch_doctr WHERE CODICE IN (SELECT CODICE FROM dt_arch WHERE TIPO='FATPRO')")
            Sql("DELETE FROM dt_arch_filt WHERE CODICEDOCUMENTO IN (SELECT CODICE FROM dt_arch WHERE TIPO='FATPRO')") : Sql("DELETE FROM dt_arch WHERE TIPO='FATPRO'")
            Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE='GESTISCIFATTUREPROFORMA'")
        End Try
    End Sub
End Class
