' 001 invoice list's "Stampa elenco fatture" (send-documents mode) on an invoice numbered by the seed's numbering (FT-nnnnn).
Public Class FattureStampaElencoNumeroSeedTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup and the invoice through the screens' windows of FattureCausaliSeedTests, called as they are.
    Private Shared Function Seed(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureCausaliSeedTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    ' The list print window's Conferma for that number prints it in the PDF.
    <Fact>
    Public Sub ListPrintShowsTheSeedNumberedInvoice()
        Try
            Dim L = CType(Seed("Prepara"), StrutturaLogin)
            Dim N = CStr(Seed("Fattura", L, CInt(Sql("SELECT MIN(CHIAVE) FROM dt_ddtven_rows WHERE NUMERODDT='DDTS/1'"))))
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&modalita=inviodocumenti&container1=C1&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=stampafattureinblocco&", "tipo=elenco"}), L, True)
            Dim Inizio = Now.AddSeconds(-1)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"confermato=true"}, New Dictionary(Of String, String) From {{"_Textnumeroda", N}, {"_Textnumeroa", N}}), L, True)
            Assert.True(Html.Contains("mime=pdf") AndAlso TestoPdf(Inizio).Contains(N), N & vbLf & Html & Log())
        Finally
            Seed("Pulisci")
        End Try
    End Sub
End Class
