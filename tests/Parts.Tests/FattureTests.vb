Imports TelnoVan.TelnoVan

' 001 sales invoices: the jobs of GestioneFattureVendita through its screens and the kernel they call.
Public Class FattureTests
    Private Const App = "app=GestioneFattureVendita&page="

    Friend Shared Function NuovaFattura(Numero As String) As Integer
        Sql("INSERT IGNORE INTO an_causaliven (CODICE, DESCRIZIONE, TIPOCAUSALE, DITTA) VALUES ('FV', 'Fattura vendita', 'FV', '01')")
        Sql("INSERT INTO dt_fatven_head (NUMEROFATTURA, INTESTATARIO, CLIENTEFATTURAZIONE, DATAFATTURA, ANNO, DITTA, CAUSALE, TOTALE) VALUES (?, 'CLTST1', 'CLTST1', 20240315, 2024, '01', 'FV', 122)", Numero)
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE NUMEROFATTURA=?", Numero))
    End Function

    <Fact>
    Public Sub SearchFindsTheInvoiceByNumber()
        Dim K = NuovaFattura("TST/0001")
        Try
            Dim Html = Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&findnumerofattura=TST/0001")
            Assert.True(Html.Contains("TST/0001") AndAlso Html.Contains("chiavefattura=" & K), Log())
            Assert.DoesNotContain("TST/0001", Schermo(New GestioneFattureVendita.RicercaFatture, App & "5&azione=showtable&findnumerofattura=ZZZ9"))
        Finally
            Sql("DELETE FROM dt_fatven_head WHERE CHIAVE=?", K)
        End Try
    End Sub
End Class
