' 006 production picking window on the seed's transit warehouse and default causali of its pick (behaviours 29 and 32):
' its Conferma picks the component's 200 pieces out of the transit warehouse
' for the order; the window opened again draws the component with them, and its already-picked sum (transit movements of
' the causale of behaviour 29 on the production order) reads them.
Public Class PrelievoProduzioneGiaPrelevatoTests
    <Fact>
    Public Sub ReopenedPickingWindowCountsThePick()
        Using New OrdiniSchedaModificaTests
            Dim Da = Function(Tipo As Type, Nome As String, Valori As Object()) Tipo.GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
            Dim Operazioni = Function(Query As String) CStr(Da(GetType(OrdiniSchedaModificaTests), "Operazioni", {Query}))
            Dim K = CInt(Da(GetType(OrdiniVersamentiTests), "Ordine", {"990094"}))
            Da(GetType(OrdiniVersamentiTests), "Componente", {K})
            Dim Distinta = CStr(Da(GetType(OrdiniSchedaModificaTests), "TabInModifica", {K, "distinta"}))
            Dim Apri = Function() Operazioni(Clic(CStr(Da(GetType(OrdiniSchedaModificaTests), "Scheda", {Distinta})), {"azione=prelievoperproduzione&"}))
            Dim Html = Operazioni(Clic(Apri(), {"azione=prelievoperproduzione&", "confermato=true"}))
            Dim Finestra = Apri()
            Assert.True(Regex.IsMatch(Regex.Match(Finestra, "CMP-OJ1 - Vite prova</td>.*?</tr>", RegexOptions.Singleline).Value, ">200[.,]00<"), Finestra & Html & Log())
            Assert.Equal(200D, CDec(Sql("SELECT COALESCE(SUM(QUANTITA), 0) FROM dt_maga_mov WHERE MAGAZZINO='TRANSITO' AND CAUSALE='PRELPROD' AND TIPOORDINE='P' AND CHIAVEORDINE=?", K)))
        End Using
    End Sub
End Class
