' 001 invoice card's e-invoice XML preview of a customer with no e-invoicing data of its own (private or public administration):
' the error window says in words what the XML lacks, not its key.
Public Class FatturaElettronicaErroreParoleTests
    Private Const App = "app=GestioneFattureVendita&page="

    ' The setup of FattureCausaliSeedTests (customer CLTSTS, delivery note rows on the seed's causale FT, rights), called as it is.
    Private Shared Function Seed(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureCausaliSeedTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub MissingCustomerKindIsWorded()
        Try
            Dim L = CType(Seed("Prepara"), StrutturaLogin)
            Dim N = CStr(Seed("Fattura", L, CInt(Sql("SELECT MIN(CHIAVE) FROM dt_ddtven_rows WHERE NUMERODDT='DDTS/1'"))))
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, App & "6&azione=caricatabella&chiavefattura=" & CStr(Sql("SELECT CHIAVE FROM dt_fatven_head WHERE NUMEROFATTURA=?", N)) & "&container2=C2", L)
            Html = Schermo(New GestioneFattureVendita.OperazioniFatture, Clic(Html, {"azione=anteprimaxml"}), L)
            Assert.True(Html.Contains("nei dati finanziari del cliente manca l'indicazione di soggetto privato o pubblica amministrazione") AndAlso Not Html.Contains("er_formatotrasmissione_papr"), Html & Log())
        Finally
            Seed("Pulisci")
        End Try
    End Sub
End Class
