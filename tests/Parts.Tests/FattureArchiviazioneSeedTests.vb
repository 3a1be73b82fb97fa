' 001 archiving invoices and pro-formas on the shipped configuration: a causale with no document type of its own files its documents
' under the seed's sales document types (pw_caustpdoc's generic row and its an_tipidoc rows), with no archive row of the test's own.
Public Class FattureArchiviazioneSeedTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT, delivery note row of 3 x 10), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' The causale FA as a user enters it, without a document type row of its own; the group's rights to manage invoices and pro-formas.
    Private Shared Function Prepara() As Integer
        Dim Kr = CInt(Altri("PreparaRigaDDT"))
        Sql("DELETE FROM pw_caustpdoc WHERE CODCAUSALE='FA'")
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTURE', 'true'), ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Return Kr
    End Function

    Private Shared Sub Pulisci()
        Sql("DELETE FROM dt_arch_filt WHERE CODICEDOCUMENTO IN (SELECT CODICE FROM dt_arch WHERE TIPO IN ('FATVEN', 'FATPRO'))") : Sql("DELETE FROM dt_arch WHERE TIPO IN ('FATVEN', 'FATPRO')")
        Altri("Pulisci") : Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE', 'GESTISCIFATTUREPROFORMA')")
    End Sub

    Private Shared Function LoginArchivio() As StrutturaLogin
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        L.PWArchivioPath = CStr(Sql("SELECT PWARCHIVIOPATH FROM an_aziende WHERE CODICE=?", L.Azienda))
        Directory.CreateDirectory(L.PWArchivioPath)
        Return L
    End Function

    ' A pro-forma's card switched to edit mode, with its toolbar; returns its HTML.
    Private Shared Function SchedaProforma(L As StrutturaLogin, K As Integer) As String
        Return Schermo(New GestioneFattureVendita.SchedaFatturaProforma, App & "9&azione=passamodalitamodifica&chiavefattura=" & K & "&container1=C1&container2=C2", L)
    End Function

    ' The invoice card's "archivia PDF".
    <Fact>
    Public Sub FatturaArchiviataConITipiDelSeed()
        Dim L = LoginArchivio()
        Try
            Dim Kr = Prepara()
            Dim K = CInt(Altri("FatturaDaTransito", L, Kr, "FTA/3201", ""))
            Assert.True(K > 0, Log())
            Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=passamodalitamodifica&chiavefattura=" & K & "&container2=C2", L)
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=archiviapdf&"}), L)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_arch WHERE TIPORIFERIMENTO='FATTURAVENDITA' AND RIFERIMENTO=? AND TIPO='FATVEN'", CStr(K))) = 1, Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    ' The pro-forma card's "archivia PDF".
    <Fact>
    Public Sub ProformaArchiviataConITipiDelSeed()
        Dim L = LoginArchivio()
        Try
            Prepara()
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-3202"))
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(SchedaProforma(L, K), {"azione=archiviapdf&"}), L)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_arch WHERE TIPORIFERIMENTO='FATTURAPROFORMA' AND RIFERIMENTO=? AND TIPO='FATPRO'", CStr(K))) = 1, Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    ' The pro-forma card's "crea revisione", confirmed: the PDF before the revision is archived and the revision made.
    <Fact>
    Public Sub RevisioneProformaArchiviaIlPdf()
        Dim L = LoginArchivio()
        Try
            Prepara()
            Dim K = CInt(Altri("NuovaProforma", L, "PFA-3203"))
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(SchedaProforma(L, K), "ButtonReview"), L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Html, "windowrevisioneordine_Ok"), L)
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_arch WHERE TIPORIFERIMENTO='FATTURAPROFORMA' AND RIFERIMENTO=? AND TIPO='FATPRO'", CStr(K))) = 1, Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub
End Class
