' 006 page 11, the production scheduling of a plant: its edit mode (the plant locked), and a programme of the chart moved to another
' day and hour and confirmed, through the page's own scripts (Script/schedulazione.js).
Public Class SchedulazioneProduzioneTests
    Implements IDisposable
    Private Const App = "app=GestioneOrdiniProduzione&page=11&container1=c1&container2=c2&container3=c3"
    Private ReadOnly Base As New OrdiniTests

    ' The plant's line, and the days of the general production calendar around today (08:00-16:00).
    Sub New()
        Sql("UPDATE an_prz_impianti SET LINEAPRODUZIONE='LTST', NUMEROOPERAI=1 WHERE CODICE='PRESSA1'")
        For I = -3 To 8
            Sql("INSERT INTO dt_calendar_prz (DATA, IMPIANTO, ORELAVORATIVE, PROGRESSIVO, TIPOGIORNO, ORAINIZIO, ORAFINE, PWPROGRAMMA, DITTA) VALUES (?, '', 8, ?, 'L', '08:00:00', '16:00:00', 'TEST037', '01')", CInt(Today.AddDays(I).ToString("yyyyMMdd")), 500 + I)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each T In {"dt_ordprz_prog", "dt_ordprz_fasi"} : Sql("DELETE FROM " & T & " WHERE CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE NUMEROORDINE='990371')") : Next
        Sql("DELETE FROM dt_ordprz WHERE NUMEROORDINE='990371'") : Sql("DELETE FROM dt_calendar_prz WHERE PWPROGRAMMA='TEST037'") : Sql("DELETE FROM dt_impianti_blks WHERE IMPIANTO='PRESSA1'")
        Base.Dispose()
    End Sub

    <Fact>
    Public Sub ProgrammeMovedOnTheChartIsConfirmed()
        ' An order whose phase is programmed on the press today from 08:00 to 12:00.
        Dim K = OrdiniTests.NuovoOrdine("990371")
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, QUANTITAPROGRAMMATA, LINEAPRODUZIONE, SEQUENZA, STATOFASE, DITTA) VALUES (?, 'FTST', 'PRD-OP1', 'PZ', 40, 40, 'LTST', 10, 'R', '01')", K)
        Dim KF = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K))
        Sql("INSERT INTO dt_ordprz_prog (CHIAVEORDINE, CHIAVEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, IMPIANTO, NUMEROOPERAI, EFFICIENZA, STATOPROGRAMMA, DATAINIZIO, DATAFINE, DITTA) VALUES (?, ?, 'PRD-OP1', 'PZ', 40, 'LTST', 'PRESSA1', 1, 1, 'C', ?, ?, '01')", K, KF, Today.AddHours(8), Today.AddHours(12))
        Dim KP = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_prog WHERE CHIAVEORDINE=?", K))

        ' The plant chosen, the page drawn in view mode; its edit button locks the plant and offers Conferma.
        Dim Html = Schermo(New GestioneOrdiniProduzione.SchedulazioneProduzione, App & "&azione=caricatabella&cercaimpianto=PRESSA1")
        Dim Modifica = Clic(Html, {"azione=passamodalitamodifica&"})
        Assert.True(Modifica <> "", Html & Log())
        Html = Schermo(New GestioneOrdiniProduzione.SchedulazioneProduzione, Modifica, Post:=True)
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_impianti_blks WHERE IMPIANTO='PRESSA1' AND USERINUSE='L1_0'")) = 1 AndAlso Html.Contains("azione=confermasched"), Right(Html, 600) & Log())

        ' The chart started by the page's script, the programme dropped on tomorrow at 09:00 (the days shown start yesterday), Conferma.
        Dim Pagina = Regex.Match(Html, "<script>((?:(?!</script>).)*IniziaGestioneSchedulazione\(.*?)</script>", RegexOptions.Singleline).Groups(1).Value
        Dim Conferma = HttpUtility.HtmlDecode(Regex.Match(Html, "onclick=""([^""]*azione=confermasched[^""]*)""").Groups(1).Value)
        Dim Sposta = Pagina & ";ProdSchedSposta('" & KF & "_" & KP & "', 2 * 1440 + 9 * 60);" & Conferma
        Dim Query = Clic(Html & "<a id=""Sposta"" onclick=""" & HttpUtility.HtmlAttributeEncode(Sposta) & """></a>", "Sposta")
        Html = Schermo(New GestioneOrdiniProduzione.SchedulazioneProduzione, Query, Post:=True)
        Assert.Equal(Today.AddDays(1).AddHours(9), CDate(Sql("SELECT DATAINIZIO FROM dt_ordprz_prog WHERE CHIAVE=?", KP)))
        Assert.Equal(Today.AddDays(1).AddHours(13), CDate(Sql("SELECT DATAFINE FROM dt_ordprz_prog WHERE CHIAVE=?", KP)))
    End Sub
End Class
