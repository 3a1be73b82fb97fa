' Client functions the 001 and 006 windows call (Script/pwnet.js), run with the screens' own scripts: the cost-centre split window's
' rows and Conferma, and 006's recording quantity check.
Public Class ScriptClient001006Tests
    Implements IDisposable
    Private Const App = "app=GestioneFattureVendita&page="
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.Dispose()
    End Sub
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Operazioni(Query As String) As String
        Return CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Query))
    End Function

    ' The onclick (onchange, onkeyup) of the element whose id ends with Fine, or the onclick holding Fine, in Html.
    Private Shared Function Script(Html As String, Fine As String, Optional Evento As String = "click|change|keyup") As String
        Dim M = Regex.Match(Html, "id=""([^""]*" & Fine & ")""[^>]*?on(?:" & Evento & ")=""([^""]*)""", RegexOptions.IgnoreCase)
        If Not M.Success Then M = Regex.Match(Html, "on(click)=""([^""]*" & Regex.Escape(HttpUtility.HtmlAttributeEncode(Fine)) & "[^""]*)""", RegexOptions.IgnoreCase)
        Assert.True(M.Success, "no " & Fine & " in " & Html)
        Return HttpUtility.HtmlDecode(M.Groups(2).Value)
    End Function

    ' An invoice whose 100 on account R33 has no cost centre: its split window, 60 typed on the row, the plus adds a row with the
    ' centre and item copied and the 40 left, the user picks another centre there, and Conferma (enabled once the rows add up
    ' to 100) saves both.
    <Fact>
    Public Sub CostCentreSplitConfirmsTheRows()
        Sql("INSERT INTO dt_fatven_head (NUMEROFATTURA, INTESTATARIO, RIFERIMENTIFATTURE, CHIAVIORDINE, DITTA) VALUES ('FTC/33', 'CLTC33', '', '', '01')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTC/33'"))
        Try
            Sql("INSERT INTO dt_fatven_coan (KFATTURA, CONTOCLIE, CONTROPARTITA, IMPORTO, DITTA) VALUES (?, '', 'R33', 100, '01')", K)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=gestiscicontabilitaanalitica&chiavefattura=" & K & "&container1=C1&container2=C2&container3=C3")
            Dim C = Regex.Match(Html, "id=""(\w+)_TextVal_R33_0""").Groups(1).Value & "_"
            Dim Passi = "$('" & C & "GestCentroDiCosto_R33_0_Hidden').value = 'CDC1'; $('" & C & "GestVoceDiCosto_R33_0_Hidden').value = 'VDC1';" &
                "var t = $('" & C & "TextVal_R33_0'); t.value = '60';" & Script(Html, "_TextVal_R33_0").Replace("this", "t") &
                "if (!$('" & C & "ButtonConferma').disabled) throw 'Conferma enabled at 60';" & Script(Html, "_BtnP_R33_0") &
                "$('" & C & "GestCentroDiCosto_R33_1_Hidden').value = 'CDC2';" &
                "if (!$('" & C & "ButtonConferma').disabled) {" & Script(Html, "_ButtonConferma") & "}"
            Dim Post = Clic(Html & "<a id=""Passi"" onclick=""" & HttpUtility.HtmlAttributeEncode(Passi) & """></a>", "Passi")
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Post)
            Dim Riga = Function(Cdc As String) Sql("SELECT IMPORTO FROM dt_fatven_coan WHERE KFATTURA=? AND CENTRODICOSTO=? AND VOCEDICOSTO='VDC1'", K, Cdc)
            Assert.True(Riga("CDC1") IsNot Nothing AndAlso CDec(Riga("CDC1")) = 60D AndAlso Riga("CDC2") IsNot Nothing AndAlso CDec(Riga("CDC2")) = 40D, Post & Html & Log())
        Finally
            Sql("DELETE FROM dt_fatven_coan WHERE KFATTURA=?", K) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K)
        End Try
    End Sub

    ' Rows that do not add up to the account's total: the window comes back with the amounts typed.
    <Fact>
    Public Sub CostCentreSplitShortKeepsTheAmountTyped()
        Sql("INSERT INTO dt_fatven_head (NUMEROFATTURA, INTESTATARIO, RIFERIMENTIFATTURE, CHIAVIORDINE, DITTA) VALUES ('FTC/34', 'CLTC33', '', '', '01')")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA='FTC/34'"))
        Try
            Sql("INSERT INTO dt_fatven_coan (KFATTURA, CONTOCLIE, CONTROPARTITA, IMPORTO, DITTA) VALUES (?, '', 'R33', 100, '01')", K)
            Dim Html = Schermo(New GestioneFattureVendita.OperazioniFatture, App & "3&azione=gestiscicontabilitaanalitica&chiavefattura=" & K & "&container1=C1&container2=C2&container3=C3")
            Dim Post = Clic(Html, "ButtonConferma", "", New Dictionary(Of String, String) From {{"_TextVal_R33_0", "60"}, {"_GestCentroDiCosto_R33_0_Hidden", "CDC1"}, {"_GestVoceDiCosto_R33_0_Hidden", "VDC1"}})
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Post)
            Assert.True(Regex.IsMatch(Html, "value=""60""[^>]*id=""\w+_TextVal_R33_0"""), Post & Html & Log())
        Finally
            Sql("DELETE FROM dt_fatven_coan WHERE KFATTURA=?", K) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K)
        End Try
    End Sub

    ' A recording's window: the quantity typed is checked with the operator before its Conferma saves it.
    <Fact>
    Public Sub RecordingQuantityIsConfirmedAndSaved()
        Dim KR = CType(Da(Of OrdiniSchedaModificaTests)("OrdineRilevato", "990043", 0), Integer())
        Dim Dettagli = CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", KR(0), "dettagli"))
        Dim Finestra = Operazioni(Clic(CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", Dettagli)), {"azione=modificarilevazione&", "chiaverilevazione=" & KR(1) & "&"}))
        Dim C = Regex.Match(Finestra, "id=""(\w+)_TextQuantita""").Groups(1).Value & "_"
        Dim Passi = "var chiesto = ''; confirm = function (m) { chiesto = m; return true; }; var t = $('" & C & "TextQuantita'); t.value = '45';" &
            Script(Finestra, "_TextQuantita", "change").Replace("this", "t") & "if (chiesto.indexOf('45') >= 0) {" & Script(Finestra, "confermato=true") & "}"
        Dim Post = Clic(Finestra & "<a id=""Passi"" onclick=""" & HttpUtility.HtmlAttributeEncode(Passi) & """></a>", "Passi")
        Dim Html = Operazioni(Post)
        Assert.True(CDec(Sql("SELECT QUANTITA FROM dt_ordprz_ril WHERE CHIAVE=?", KR(1))) = 45D, Post & Html & Log())
    End Sub
End Class
