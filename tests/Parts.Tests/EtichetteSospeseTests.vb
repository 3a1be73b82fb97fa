' 014: closing the labels window of a document row posts what the window's close step holds (eliminasospesi with the row's kind).
Public Class EtichetteSospeseTests

    ''' <summary>
    ''' An invoice row of 8 is opened straight in preview on tab 0 with a label capacity of 4, which
    ''' writes pending labels for it; the close step read from that page must then leave the row
    ''' with none.
    ''' </summary>
    <Fact>
    Public Sub ClosingTheWindowOfAnInvoiceRowDropsItsPendingLabels()
        Dim KF = FattureTests.NuovaFattura("TST-L03")
        FattureTests.NuovaRiga(KF, "ART-LB4", "Dado esagonale", 8)
        Dim KR = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF))
        Sql("UPDATE dt_fatven_rows SET DATAFATTURA=20240315, NUMEROFATTURA='TST-L03', INTESTATARIO='CLTST1' WHERE CHIAVE=?", KR)
        Try
            Dim Html = Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container2=C2&azione=generaetichetteperrigadocumento&tiporigariferimento=5&tabattuale=0&rigariferimento=" & KR & "&testatariferimento=" & KF & "&azione2=anteprima&capacitaetichette=4")
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_label_sos WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=?", KR)) > 0, Log())
            ' The quote may come raw or HTML-encoded as &#39;, and the lazy group takes the first
            ' AjaxExecute argument that holds eliminasospesi, so the posted URL is the one the
            ' page itself carries.
            Dim Chiusura = Regex.Match(Html, "AjaxExecute\((?:'|&#39;)([^']*?eliminasospesi.*?)(?:'|&#39;),")
            Assert.True(Chiusura.Success, Html)
            ' HtmlDecode undoes the attribute encoding first, then Regex.Unescape turns escaped
            ' characters of the script string back into plain ones.
            Dim Url = Regex.Unescape(HttpUtility.HtmlDecode(Chiusura.Groups(1).Value))
            Schermo(New GestioneEtichette.OperazioniEtichette, Url)
            ' Counts by row key alone, so pending labels of any kind left on the row fail the
            ' assertion.
            Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_label_sos WHERE CHIAVERIGARIFERIMENTO=?", KR)) = 0, Url & Log())
        Finally
            Sql("DELETE FROM dt_label_sos WHERE CHIAVERIGARIFERIMENTO=?", KR)
            Sql("DELETE FROM dt_fatven_rows WHERE CHIAVEFATTURA=?", KF) : Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", KF)
        End Try
    End Sub
End Class
