' 001 pro-forma made from a sales picking (page 10 creafatturaproformadaallestimento) with the window's "transfer notes" ticked, as it is drawn.
Public Class ProformaDaAllestimentoNoteTests
    ''' <summary>
    ''' Prefix of every query the test builds: the page number and then the action's fields follow
    ''' it directly.
    ''' </summary>
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale, numbering, VAT, payment mode), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        ' Finds the named non-public shared method by reflection, so the name must match exactly;
        ' a wrong name makes GetMethod return Nothing and the call fail.
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Operazioni(L As StrutturaLogin, Query As String) As String
        ' Unlike the sibling pro-forma tests, the query is passed through whole, so callers add
        ' App and the page themselves.
        Return Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Query, L)
    End Function

    <Fact>
    Public Sub PickingHeadNotesGoOntoTheProforma()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        ' Declared outside the Try so the Finally can delete the picking's notes by key; it stays
        ' 0 if the setup fails before the key is read.
        Dim Ka = 0
        Try
            Altri("PreparaRigaDDT")
            Sql("INSERT INTO dt_allven_head (NUMEROALLESTIMENTO, DATAALLESTIMENTO, INTESTATARIO, CLIENTEFATTURAZIONE, CAUSALE, MODALITAPAGAMENTO, VALUTA, DATACREAZIONE, DITTA) VALUES ('ALLPF/2', 20240301, 'CLTSTA', 'CLTSTA', 'FA', 'TSTAB', 'EUR', NOW(), '01')")
            ' MAX picks the newest head with this number, in case an earlier run left another one
            ' behind.
            Ka = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_allven_head WHERE NUMEROALLESTIMENTO='ALLPF/2'"))
            ' The row's fixed key 979002 differs from the 979001 used by the other picking test.
            Sql("INSERT INTO dt_allven_rows (CHIAVE, CHIAVEALLESTIMENTO, NUMEROALLESTIMENTO, DATAALLESTIMENTO, CODICEARTICOLO, DESCRIZIONEARTICOLO, UM, UMVEN, QUANTITA, QTAVEN, PREZZO, PRZVEN, VALUTA, CAUSALE, CODICEIVA, TIPORIGA, ELEMENTO, CLIENTEFATTURAZIONE, DITTA) VALUES (979002, ?, 'ALLPF/2', 20240301, 'ART-DA1', 'Vite transito', 'PZ', 'PZ', 4, 4, 10, 10, 'EUR', 'FA', 'A22', 1, 'CLTSTA', 'CLTSTA', '01')", Ka)
            ' A head note at position FONDO, which the assertion later looks for on the
            ' pro-forma's own head notes.
            Sql("INSERT INTO dt_allven_head_note (CHIAVEALLESTIMENTO, ALLESTIMENTO, POSIZIONE, TIPONOTA, NOTA, DITTA) VALUES (?, 'true', 'FONDO', 1, 'Scaricare dal retro', '01')", Ka)
            Dim Html = Operazioni(L, App & "10&azione=creafatturaproformadaallestimento&chiaveallestimento=" & Ka & "&intestatario=CLTSTA")
            ' The Conferma posts the window's fields as the page drew them, so the ticked notes
            ' option and header values come from the window's own defaults.
            Html = Operazioni(L, Clic(Html, "ButtonConferma"))
            ' Kept as Object: with no pro-forma for CLTSTA the query yields DBNull, which the next
            ' assertion checks before the key is used.
            Dim Kp = Sql("SELECT MAX(CHIAVE) FROM dt_fatpro_head WHERE INTESTATARIO='CLTSTA'")
            Assert.False(IsDBNull(Kp), Html & Log())
            Assert.Equal("Scaricare dal retro", CStr(Sql("SELECT NOTA FROM dt_fatpro_head_note WHERE CHIAVEFATTURA=? AND POSIZIONE='FONDO'", Kp)))
        Finally
            ' The join reaches the notes through their CLTSTA pro-forma heads, so it must run
            ' while those heads still exist.
            Sql("DELETE n FROM dt_fatpro_head_note n JOIN dt_fatpro_head h ON h.CHIAVE=n.CHIAVEFATTURA WHERE h.INTESTATARIO='CLTSTA'") : Altri("Pulisci")
            Sql("DELETE FROM dt_allven_head_note WHERE CHIAVEALLESTIMENTO=?", Ka) : Sql("DELETE FROM dt_allven_rows WHERE NUMEROALLESTIMENTO='ALLPF/2'") : Sql("DELETE FROM dt_allven_head WHERE NUMEROALLESTIMENTO='ALLPF/2'")
        End Try
    End Sub
End Class
