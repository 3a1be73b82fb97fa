' 001 invoice notes tab: each note saved from its window is listed with the text written in it.
Public Class FatturaNoteTestataTestoTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, delivery note row) and FattureFinestreTests' card in edit mode.
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        ' Same reflection call as in the other invoice tests, with T choosing which test class's
        ' helpers run.
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Scheda(L As StrutturaLogin, Q As String) As String
        Return Schermo(New GestioneFattureVendita.SchedaFattura, Q, L)
    End Function

    <Fact>
    Public Sub NotesTabShowsEachNoteText()
        Dim K = 0
        Try
            For Each F In {"GESTISCINOTE", "VISUALIZZATAB_NOTE"}
                Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', ?, 'true')", F)
            Next
            Dim L = CType(Da(Of FattureAltriJobsTests)("LoginAltri"), StrutturaLogin)
            K = CInt(Da(Of FattureAltriJobsTests)("FatturaDaTransito", L, Da(Of FattureAltriJobsTests)("PreparaRigaDDT"), "FTA/4102", ""))
            Dim Tab = Scheda(L, Clic(Scheda(L, Clic(CStr(Da(Of FattureFinestreTests)("Scheda", L, K)), {"tab=note"})), {"azione=caricatabella&"}))
            ' Note is a lambda, so each call renders the notes table afresh: before each insert,
            ' so the window's link comes from the current list, and once more after both notes to
            ' read the final list.
            Dim Note = Function() Scheda(L, Clic(Tab, {"azione=caricatabellanote&"}))
            ' One note per position, each text ending with its position, so the two rows can be
            ' told apart in the list.
            For Each P In {"TESTATA", "FONDO"}
                Dim Finestra = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Note(), {"azione=inseriscinotatestata&"}), L)
                Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Finestra, {"azione=inseriscinotatestata&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNota", "Consegna all'ingresso del magazzino " & P}, {"_DropPosizione", P}}), L)
            Next
            Dim Html = Note()
            For Each P In {"TESTATA", "FONDO"}
                ' The text holds an apostrophe, so the expected cell is HTML-encoded; with the
                ' leading ">" and the trailing "</td>" the text must be a whole cell, not part of
                ' one.
                Assert.True(Html.Contains(">" & HttpUtility.HtmlEncode("Consegna all'ingresso del magazzino " & P) & "</td>"), P & Html & Log())
            Next
        Finally
            ' K is still 0 if setup failed before the invoice was made, and the delete then runs
            ' with that value.
            Sql("DELETE FROM dt_fatven_head_note WHERE CHIAVEFATTURA=?", K) : Da(Of FattureAltriJobsTests)("Pulisci")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE', 'GESTISCINOTE', 'VISUALIZZATAB_NOTE')")
        End Try
    End Sub
End Class
