' 001 pro-forma print from the card's button once its stored instalment is deleted in the card's instalments window: the layouts
' compute the due dates from the payment mode on the taxable amount and its VAT, and print the one instalment of the total.
Public Class ProformaScadenzeCalcolateStampaTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering PFA-, VAT A22, payment mode TSTAB), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub DueDateOfTheTotalAfterTheStoredOneIsDeleted()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Altri("PreparaRigaDDT")
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', 'GESTISCIFATTUREPROFORMA', 'true')")
        Dim Errori As New List(Of String)
        For Each Modo In {"CYVINOR", "VELVORO"}
            L.ParametriAziendali("MODALITASTAMPA") = Modo
            Dim K = CInt(Altri("NuovaProforma", L, If(Modo = "CYVINOR", "PFA-0701", "PFA-0702")))
            ' 7 x 12.50 at 22%: 87.50 + 19.25, due on the pro-forma's date.
            Schermo(New GestioneFattureVendita.OperazioniFattureProforma, App & "10&azione=inseriscirigaliberaproforma&confermato=true&chiavefattura=" & K & "&tiporiga=1&prodotto=ART-DA1&quantita=7&quantitavendita=7&prezzo=12.5&iva=A22", L)
            ' The card in edit mode (its toolbar's button), whose header panel's toolbar opens the instalments window.
            Dim Scheda = ProformaSchedaModificaTests.Scheda(L, App & "9&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & K)
            Scheda = ProformaSchedaModificaTests.Scheda(L, Clic(Scheda, {"azione=passamodalitamodifica&"}))
            Dim Testata = ProformaSchedaModificaTests.Scheda(L, Clic(Scheda, {"azione=caricatabellatestata&"}))
            Dim Finestra = Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Testata, {"azione=gestionescadenzefat"}), L, True)
            Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Finestra, {"azione=eliminascadenzafat"}), L, True)
            Dim Inizio = Now.AddSeconds(-1)
            Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Clic(Scheda, {"azione=anteprimapdf"}), L)
            Dim Testo = TestoPdf(Inizio)
            If CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_scad WHERE CHIAVEFATTURA=?", K)) <> 0 OrElse Not Regex.IsMatch(Testo, "16/03/2024\s*106[.,]75") Then Errori.Add(Modo & ": " & Testo & Log())
        Next
        Assert.True(Errori.Count = 0, String.Join(vbLf, Errori))
    End Sub
End Class
