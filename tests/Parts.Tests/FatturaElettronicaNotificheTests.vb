' 001 invoice card's e-invoicing tab: the SDI's notification on a sent invoice, as the sending program records it, is listed with its
' words, and the row's details window names it (the notification kinds' descriptions, dt_fattele_state_desc).
Public Class FatturaElettronicaNotificheTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureCausaliSeedTests (customer CLTSTS, delivery note rows on the seed's causale FT, rights), called as it is.
    Private Shared Function Seed(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureCausaliSeedTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub RejectionNoticeIsListedInWords()
        Try
            Dim L = CType(Seed("Prepara"), StrutturaLogin)
            Dim N = CStr(Seed("Fattura", L, CInt(Sql("SELECT MIN(CHIAVE) FROM dt_ddtven_rows WHERE NUMERODDT='DDTS/1'"))))
            Dim K = CInt(Sql("SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA=?", N))
            Assert.True(New PWKernel.FunzioniFattureVendita(L).InserisciFattEleStato(K, TipoFattura.Fattura, "IT01234567897_00001.xml", "", True, "2024-03-16T10:00:00.000Z", "", "00200", "2024-03-16T10:00:00.000Z", "", "NS",
                                                                                  0, "4711", "IT01234567897_00001_NS_001.xml", "", "", "", "", 0, "", 0, Net.HttpStatusCode.OK) > 0, Log())
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & K & "&container2=C2&tab=fatturazioneelettronica", L)
            Dim Inizio = Log()
            Html = Schermo(New GestioneFattureVendita.SchedaFattura, Clic(Html, {"azione=caricatabellafattelettronica"}), L, True)
            Assert.True(Html.Contains(">Notifica di scarto<") AndAlso Log() = Inizio, Html & Log())
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=dettaglifattele"}), L, True)
            Assert.True(Html.Contains("NS - Notifica di scarto") AndAlso Log() = Inizio, Html & Log())
        Finally
            Sql("DELETE FROM dt_fattele_state WHERE NOMEDOCUMENTO='IT01234567897_00001.xml'")
            Seed("Pulisci")
        End Try
    End Sub
End Class
