' 001 invoice card's commercial notes tab: the note window's topic popup (an_argomentinote) lists the user's topic, and the
' window's confirm stores the chosen topic on the note.
Public Class FatturaNotaArgomentoTests
    ''' <summary>
    ''' Da looks up a non-public Shared method of T by name through reflection and invokes it with
    ''' Valori as its arguments; the result comes back as Object, so callers cast it, and a name
    ''' with no match leaves GetMethod returning Nothing, which fails on Invoke.
    ''' </summary>
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    ''' <summary>
    ''' Each call renders the query on a new SchedaFattura for user L, so no page state carries over
    ''' between calls.
    ''' </summary>
    Private Shared Function Scheda(L As StrutturaLogin, Q As String) As String
        Return Schermo(New GestioneFattureVendita.SchedaFattura, Q, L)
    End Function

    <Fact>
    Public Sub TopicPopupListsTheTopicAndTheNoteKeepsIt()
        ' K is declared before Try so the Finally can delete by it even if the invoice was never
        ' made.
        Dim K = 0
        Try
            For Each F In {"GESTISCINOTE", "VISUALIZZATAB_NOTE"}
                Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', ?, 'true')", F)
            Next
            ' The topic the popup must list, for company 01; its code SOLTST is what the note's
            ' confirm posts later.
            Sql("INSERT INTO an_argomentinote (CODICE, DESCRIZIONE, DITTA) VALUES ('SOLTST', 'Sollecito pagamento', '01')")
            Dim L = CType(Da(Of FattureAltriJobsTests)("LoginAltri"), StrutturaLogin)
            K = CInt(Da(Of FattureAltriJobsTests)("FatturaDaTransito", L, Da(Of FattureAltriJobsTests)("PreparaRigaDDT"), "FTA/4201", ""))
            ' Read inside out: the card from FattureFinestreTests, its notecomm tab link clicked
            ' and rendered, then that tab's caricatabella link clicked and rendered.
            Dim Tab = Scheda(L, Clic(Scheda(L, Clic(CStr(Da(Of FattureFinestreTests)("Scheda", L, K)), {"tab=notecomm"})), {"azione=caricatabella&"}))
            Dim Finestra = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Scheda(L, Clic(Tab, {"azione=caricatabellanote&"})), {"azione=inseriscinotatestata&"}), L)
            ' The topic search button's request is rendered by PopupRicerca's generic popup, not
            ' by the invoice pages.
            Dim Popup = Schermo(New PopUpRicerca.PopupGenerico, Clic(Finestra, "RicercaArgomentoNota_ButtonSearch", "app=PopupRicerca"), L)
            Assert.True(Popup.Contains("Sollecito pagamento"), Popup & Log())
            Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Finestra, {"azione=inseriscinotatestata&", "confermato=true"}, New Dictionary(Of String, String) From {{"_TextNota", "Da sollecitare"}, {"_RicercaArgomentoNota_Hidden", "SOLTST"}}), L)
            Assert.True(CStr(Sql("SELECT ARGOMENTONOTA FROM dt_fatven_head_note WHERE CHIAVEFATTURA=?", K)) = "SOLTST", Finestra & Log())
        Finally
            ' The notes go first, then the invoice setup, then the topic and all three rights.
            Sql("DELETE FROM dt_fatven_head_note WHERE CHIAVEFATTURA=?", K) : Da(Of FattureAltriJobsTests)("Pulisci")
            Sql("DELETE FROM an_argomentinote WHERE CODICE='SOLTST'")
            Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE', 'GESTISCINOTE', 'VISUALIZZATAB_NOTE')")
        End Try
    End Sub
End Class
