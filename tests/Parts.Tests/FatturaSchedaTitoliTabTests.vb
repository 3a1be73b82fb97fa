' 001 invoice card (page 6): its tabs are headed by their titles in words.
Public Class FatturaSchedaTitoliTabTests
    ' The setup of FattureAltriJobsTests (customer CLTSTA, causale FA, delivery note row), called as it is.
    Private Shared Function Altri(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(FattureAltriJobsTests).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub TabsShowTheirTitles()
        Dim L = CType(Altri("LoginAltri"), StrutturaLogin)
        Try
            Dim K = CInt(Altri("FatturaDaTransito", L, CInt(Altri("PreparaRigaDDT")), "FTA/4701", ""))
            Dim Html = Schermo(New GestioneFattureVendita.SchedaFattura, "app=GestioneFattureVendita&page=6&azione=caricatabella&chiavefattura=" & K & "&container2=C2", L)
            For Each Titolo In {"Testata", "Righe", "Documenti collegati", "Fatturazione elettronica"}
                Assert.True(Html.Contains(">" & Titolo & "<"), Titolo & vbLf & Html & Log())
            Next
        Finally
            Altri("Pulisci")
        End Try
    End Sub
End Class
