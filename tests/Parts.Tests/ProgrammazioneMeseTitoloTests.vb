' 006 page 8, the production programming by month: its header names the month shown in words.
Public Class ProgrammazioneMeseTitoloTests
    <Fact>
    Public Sub MonthHeaderNamesTheMonth()
        Dim Base As New OrdiniTests
        Try
            Dim Html = Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, "app=GestioneOrdiniProduzione&page=8&azione=caricatabella&impiantoprod=PRESSA1&anno=2026&mese=12&container1=C1&container2=C2&container3=C3")
            Assert.True(Html.Contains(" Dicembre 2026 "), Html & Log())
        Finally
            Base.Dispose()
        End Try
    End Sub
End Class
