' 006 page 11, the production scheduling of a plant: its edit mode (the plant locked), a programme of the chart moved to another
' day and hour, a to-schedule phase placed on the chart, a programme split, each confirmed, through the page's own scripts
' (Script/schedulazione.js).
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

    ' An order whose phase (of 40 pieces, Programmata of them programmed) is programmed on the press today from 08:00 to 12:00
    ' (state C: scheduled, not started): the phase's and the programme's keys.
    Friend Shared Function Programma(Optional Programmata As Integer = 40) As Integer()
        Dim K = OrdiniTests.NuovoOrdine("990371")
        Sql("INSERT INTO dt_ordprz_fasi (CHIAVEORDINE, CODICEFASE, CODICEPRODOTTO, UM, QUANTITA, QUANTITAPROGRAMMATA, LINEAPRODUZIONE, SEQUENZA, STATOFASE, TEMPOMACCHINAPREV, DATAINIZIOPREVISTA, DATAFINEPREVISTA, DITTA) VALUES (?, 'FTST', 'PRD-OP1', 'PZ', 40, ?, 'LTST', 10, 'R', '4', ?, ?, '01')", K, Programmata, CInt(Today.ToString("yyyyMMdd")), CInt(Today.ToString("yyyyMMdd")))
        Dim KF = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=?", K))
        If Programmata = 0 Then Return {KF, 0}
        Sql("INSERT INTO dt_ordprz_prog (CHIAVEORDINE, CHIAVEFASE, CODICEPRODOTTO, UM, QUANTITA, LINEAPRODUZIONE, IMPIANTO, NUMEROOPERAI, EFFICIENZA, STATOPROGRAMMA, DATAINIZIO, DATAFINE, DITTA) VALUES (?, ?, 'PRD-OP1', 'PZ', 40, 'LTST', 'PRESSA1', 1, 1, 'C', ?, ?, '01')", K, KF, Today.AddHours(8), Today.AddHours(12))
        Return {KF, CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz_prog WHERE CHIAVEORDINE=?", K))}
    End Function

    <Fact>
    Public Sub ProgrammeMovedOnTheChartIsConfirmed()
        Dim K = Programma()
        ' The programme dropped on tomorrow at 09:00 (the days shown start yesterday), Conferma.
        Conferma(Modifica(), "ProdSchedSposta('" & K(0) & "_" & K(1) & "', 2 * 1440 + 9 * 60);")
        Assert.Equal(Today.AddDays(1).AddHours(9), CDate(Sql("SELECT DATAINIZIO FROM dt_ordprz_prog WHERE CHIAVE=?", K(1))))
        Assert.Equal(Today.AddDays(1).AddHours(13), CDate(Sql("SELECT DATAFINE FROM dt_ordprz_prog WHERE CHIAVE=?", K(1))))
    End Sub

    <Fact>
    Public Sub ToScheduleProgrammePlacedOnTheChartIsConfirmed()
        ' The phase (4 hours for its 40 pieces) not programmed yet stands in the to-schedule column; dropped on the chart tomorrow at
        ' 10:00 and confirmed, it is a programme of its 40 pieces from 10:00 to 14:00.
        Dim K = Programma(0)
        Conferma(Modifica(), "ProdSchedSposta('" & K(0) & "_0', 2 * 1440 + 10 * 60);")
        Assert.Equal(Today.AddDays(1).AddHours(10), CDate(Sql("SELECT DATAINIZIO FROM dt_ordprz_prog WHERE CHIAVEFASE=? AND QUANTITA=40", K(0))))
        Assert.Equal(Today.AddDays(1).AddHours(14), CDate(Sql("SELECT DATAFINE FROM dt_ordprz_prog WHERE CHIAVEFASE=?", K(0))))
    End Sub

    <Fact>
    Public Sub ProgrammeSplitIsConfirmedAsTwo()
        ' The programme chosen on the chart, Dividi from its menu, Conferma: 20 pieces from 08:00 to 10:00, 20 more from 10:00 to 12:00.
        Dim K = Programma()
        Dim Html = Modifica()
        Dim Dividi = Regex.Match(Html, "Onclick=""(ProdDividiSched\(\);)""").Groups(1).Value
        Assert.True(Dividi <> "", Html)
        Conferma(Html, "ProdSched.sel = '" & K(0) & "_" & K(1) & "';" & Dividi)
        Assert.Equal(Today.AddHours(10), CDate(Sql("SELECT DATAFINE FROM dt_ordprz_prog WHERE CHIAVE=? AND QUANTITA=20", K(1))))
        Assert.Equal(Today.AddHours(10), CDate(Sql("SELECT DATAINIZIO FROM dt_ordprz_prog WHERE CHIAVEFASE=? AND CHIAVE<>? AND QUANTITA=20", K(0), K(1))))
    End Sub

    ' The plant chosen, the page drawn in view mode; its edit button locks the plant and draws the page in edit mode (with Conferma).
    Friend Function Modifica() As String
        Dim Html = Schermo(New GestioneOrdiniProduzione.SchedulazioneProduzione, App & "&azione=caricatabella&cercaimpianto=PRESSA1")
        Dim Query = Clic(Html, {"azione=passamodalitamodifica&"})
        Assert.True(Query <> "", Html & Log())
        Html = Schermo(New GestioneOrdiniProduzione.SchedulazioneProduzione, Query, Post:=True)
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_impianti_blks WHERE IMPIANTO='PRESSA1' AND USERINUSE='L1_0'")) = 1 AndAlso Html.Contains("azione=confermasched"), Right(Html, 600) & Log())
        Return Html
    End Function

    ' The chart started by the page's own script, Azione run on it, then Conferma posted as its button posts it.
    Friend Sub Conferma(Html As String, Azione As String)
        Dim Pagina = Regex.Match(Html, "<script>((?:(?!</script>).)*IniziaGestioneSchedulazione\(.*?)</script>", RegexOptions.Singleline).Groups(1).Value
        Dim Tasto = HttpUtility.HtmlDecode(Regex.Match(Html, "onclick=""([^""]*azione=confermasched[^""]*)""").Groups(1).Value)
        Dim Query = Clic(Html & "<a id=""Prova"" onclick=""" & HttpUtility.HtmlAttributeEncode(Pagina & ";" & Azione & Tasto) & """></a>", "Prova")
        Schermo(New GestioneOrdiniProduzione.SchedulazioneProduzione, Query, Post:=True)
    End Sub
End Class
