' 006 production-order card with the HTP prints module: the report tab's production sign (Cartello produzione) prints its header,
' which reads the prints' versions (galdanex_detreport), and the PDF opens once archived with the order.
Public Class CartelloProduzioneIntestazioneTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests
    Private ReadOnly Inizio As Date = Now.AddSeconds(-1)

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_accessi_mod WHERE MODULO='GESTIONESTAMPEHTP'")
        Sql("DELETE FROM galdanex_detreport WHERE CODICEMODULO='HTPCARTELLOPROD'")
        Base.Dispose()
    End Sub

    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub ProductionSignPrintsItsHeader()
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, PROGRAMMA, MODULO) VALUES ('01', 'GestioneOrdiniProduzione', 'GESTIONESTAMPEHTP')")
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990068"))
        Dim Html = CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "reportordine"))))
        ' The company's archive, as the session reads it.
        Dim L = Login() : L.PWArchivioPath = CStr(Sql("SELECT PWARCHIVIOPATH FROM an_aziende WHERE CODICE=?", L.Azienda))
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, {"azione=htpcartelloproduzione&"}), L, True)
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("PRODUZIONE") AndAlso Testo.Contains("990068") AndAlso Html.Contains("fileviewer.aspx?file="), Testo & Html & Log())
    End Sub

    ' Of the sign's versions dated before the order, the header names the latest, the one in force.
    <Fact>
    Public Sub ProductionSignHeadsWithTheVersionInForce()
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, PROGRAMMA, MODULO) VALUES ('01', 'GestioneOrdiniProduzione', 'GESTIONESTAMPEHTP')")
        Sql("INSERT INTO galdanex_detreport (CODICEMODULO, DATA, PARAMETRO1, DITTA) VALUES ('HTPCARTELLOPROD', 20200101, 'REVA2020', '01'), ('HTPCARTELLOPROD', 20240101, 'REVB2024', '01')")
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990069"))
        Dim Html = CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "reportordine"))))
        Dim L = Login() : L.PWArchivioPath = CStr(Sql("SELECT PWARCHIVIOPATH FROM an_aziende WHERE CODICE=?", L.Azienda))
        Html = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Clic(Html, {"azione=htpcartelloproduzione&"}), L, True)
        Dim Testo = TestoPdf(Inizio)
        Assert.True(Testo.Contains("REVB2024") AndAlso Not Testo.Contains("REVA2020"), Testo & Html & Log())
    End Sub
End Class
