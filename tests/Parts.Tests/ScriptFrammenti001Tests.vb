' 001 buttons whose GeneraUrl fragments ('+encodeURIComponent(...)+') must run in the browser, not post as text: each through the
' screens' own onclick run by Jint, the next window's button run in turn (a fragment posted as text ends there in a script error).
Public Class ScriptFrammenti001Tests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, numbering, VAT A22, payment mode) and FattureFinestreTests'
    ' invoice card in edit mode, called as they are.
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Funzioni(ParamArray Nomi As String()) As StrutturaLogin
        For Each N In Nomi
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneFattureVendita', ?, 'true')", N)
        Next
        Return CType(Da(Of FattureAltriJobsTests)("LoginAltri"), StrutturaLogin)
    End Function
    Private Shared Sub Pulisci()
        Da(Of FattureAltriJobsTests)("Pulisci")
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneFattureVendita' AND FUNZIONE IN ('GESTISCIFATTURE', 'GESTISCIFATTUREPROFORMA', 'GESTISCINOTE', 'VISUALIZZATAB_NOTE')")
        Sql("DELETE FROM dt_fatpro_head_note WHERE NOTA LIKE 'Nota33%'") : Sql("DELETE FROM dt_fatven_head_note WHERE NOTA LIKE 'Nota33%'")
    End Sub
    Private Shared Function Proforma(L As StrutturaLogin, Q As String) As String
        Return Schermo(New GestioneFattureVendita.SchedaFatturaProforma, Q, L)
    End Function
    Private Shared Function OpProforma(L As StrutturaLogin, Q As String) As String
        Return Schermo(New GestioneFattureVendita.OperazioniFattureProforma, Q, L)
    End Function
    Private Shared Function Op(L As StrutturaLogin, Q As String) As String
        Return Schermo(New GestioneFattureVendita.OperazioniFatture, Q, L)
    End Function
    Private Shared Function Testo(T As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"_TextNota", T}}
    End Function

    ' Pro-forma K's card passed to edit mode from its toolbar: the card's HTML.
    Private Shared Function SchedaProforma(L As StrutturaLogin, K As Integer) As String
        Dim Html = Proforma(L, App & "9&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiavefattura=" & K)
        Return Proforma(L, Clic(Html, {"azione=passamodalitamodifica&"}))
    End Function

    <Fact>
    Public Sub ProformaNoteIsAddedModifiedAndDeleted()
        Try
            Da(Of FattureAltriJobsTests)("PreparaRigaDDT")
            Dim L = Funzioni("GESTISCIFATTUREPROFORMA", "GESTISCINOTE", "VISUALIZZATAB_NOTE")
            Dim K = CInt(Da(Of FattureAltriJobsTests)("NuovaProforma", L, "PFA-3301"))
            ' The notes tab posts the card's frame, whose script loads the card on it, whose script loads the notes.
            Dim Tab = Proforma(L, Clic(Proforma(L, Clic(SchedaProforma(L, K), {"tab=note"})), {"azione=caricatabella&"}))
            Dim Note = Function() Proforma(L, Clic(Tab, {"azione=caricatabellanote&"}))
            Dim Conta = Function(T As String) CInt(Sql("SELECT COUNT(*) FROM dt_fatpro_head_note WHERE CHIAVEFATTURA=? AND NOTA=?", K, T))
            Dim Finestra = OpProforma(L, Clic(Note(), {"azione=inseriscinotatestataproforma&"}))
            Dim Html = OpProforma(L, Clic(Finestra, {"azione=inseriscinotatestataproforma&", "confermato=true"}, Testo("Nota33")))
            Assert.True(Conta("Nota33") = 1, Finestra & Html & Log())
            Finestra = OpProforma(L, Clic(Note(), {"azione=modificanotatestataproforma&"}))
            Html = OpProforma(L, Clic(Finestra, {"azione=modificanotatestataproforma&", "confermato=true"}, Testo("Nota33b")))
            Assert.True(Conta("Nota33b") = 1, Finestra & Html & Log())
            Finestra = OpProforma(L, Clic(Note(), {"azione=eliminanotatestataproforma&"}))
            Html = OpProforma(L, Clic(Finestra, {"azione=eliminanotatestataproforma&", "confermato=true"}))
            Assert.True(Conta("Nota33b") = 0, Finestra & Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    ' The card's header toolbar: its edit window's Conferma saves what the user typed (the window draws its fields once
    ' dt_fatpro_head.INDIRIZZOALTERNATIVO holds the address code as text).
    <Fact>
    Public Sub ProformaHeaderEditSaves()
        Try
            Da(Of FattureAltriJobsTests)("PreparaRigaDDT")
            Dim L = Funzioni("GESTISCIFATTUREPROFORMA")
            Dim K = CInt(Da(Of FattureAltriJobsTests)("NuovaProforma", L, "PFA-3302"))
            Dim Testata = Proforma(L, Clic(SchedaProforma(L, K), {"azione=caricatabellatestata&"}))
            Dim Finestra = OpProforma(L, Clic(Testata, {"azione=modificatestataproforma&"}))
            Dim Campi As New Dictionary(Of String, String) From {{"_SelDataFattura_Anno", "2024"}, {"_SelDataFattura_Mese", "3"}, {"_SelDataFattura_Giorno", "16"}, {"_TextTempiConsegna", "Dieci giorni"}}
            Dim Html = OpProforma(L, Clic(Finestra, {"azione=modificatestataproforma&", "confermato=true"}, Campi))
            Assert.True(CStr(Sql("SELECT TEMPICONSEGNA FROM dt_fatpro_head WHERE CHIAVE=?", K)) = "Dieci giorni", Finestra & Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    ' Invoice Numero made from the staged delivery note row, and its card in edit mode (FattureFinestreTests' Scheda).
    Private Shared Function Fattura(L As StrutturaLogin, Numero As String, ByRef K As Integer) As String
        K = CInt(Da(Of FattureAltriJobsTests)("FatturaDaTransito", L, Da(Of FattureAltriJobsTests)("PreparaRigaDDT"), Numero, ""))
        Return CStr(Da(Of FattureFinestreTests)("Scheda", L, K))
    End Function
    Private Shared Function SchedaF(L As StrutturaLogin, Q As String) As String
        Return Schermo(New GestioneFattureVendita.SchedaFattura, Q, L)
    End Function

    <Fact>
    Public Sub InvoiceNoteIsAdded()
        Try
            Dim L = Funzioni("GESTISCINOTE", "VISUALIZZATAB_NOTE"), K = 0
            Dim Tab = SchedaF(L, Clic(SchedaF(L, Clic(Fattura(L, "FTA/3303", K), {"tab=note"})), {"azione=caricatabella&"}))
            Dim Finestra = Op(L, Clic(SchedaF(L, Clic(Tab, {"azione=caricatabellanote&"})), {"azione=inseriscinotatestata&"}))
            Dim Html = Op(L, Clic(Finestra, {"azione=inseriscinotatestata&", "confermato=true"}, Testo("Nota33")))
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_head_note WHERE CHIAVEFATTURA=? AND NOTA='Nota33'", K)) = 1, Finestra & Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    ' The card's delete: its question's Yes deletes the invoice, and the script it returns reloads the list.
    <Fact>
    Public Sub InvoiceDeletedReturnsToTheList()
        Try
            Dim L = Funzioni(), K = 0
            Dim Finestra = Op(L, Clic(Fattura(L, "FTA/3304", K), {"azione=annullafattura&"}))
            Dim Html = Op(L, Clic(Finestra, {"azione=annullafattura&", "confermato=true"}))
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_fatven_head WHERE CHIAVE=?", K)) = 0, Finestra & Html & Log())
            Dim Lista = Schermo(New GestioneFattureVendita.RicercaFatture, Clic(Html, {"page=5&", "azione=caricatabella&"}), L)
            Assert.True(Lista.Contains("_SEARCHNUMEROFATTURA"), Html & Lista & Log())
        Finally
            Pulisci()
        End Try
    End Sub

    ' The list's column sort keeps the search and its rows.
    <Fact>
    Public Sub InvoiceListSortedKeepsItsRows()
        Try
            Dim L = Funzioni(), K = 0
            Fattura(L, "FTA/3305", K)
            Dim Pagina = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=caricatabella&container1=C1&container2=C2&container3=C3", L)
            Dim Cerca As New Dictionary(Of String, String) From {{"_SEARCHNUMEROFATTURA", "FTA/3305"}}
            Dim Tabella = Schermo(New GestioneFattureVendita.RicercaFatture, Clic(Pagina, "ButtonCerca", "azione=showtable", Cerca), L)
            Assert.True(Tabella.Contains(">FTA/3305<"), Tabella & Log())
            Dim Post = Clic(Pagina & Tabella, "ButtonNotActiveDownArrow", "", Cerca)
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, Post, L)
            Assert.True(Html.Contains(">FTA/3305<"), Post & vbLf & Html & Log())
        Finally
            Pulisci()
        End Try
    End Sub
End Class
