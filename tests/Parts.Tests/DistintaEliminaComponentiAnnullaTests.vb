' 006 production-order card (page 6), bill of materials tab in edit mode: "Elimina componenti" turns the list into a ticking list, and
' its "Annulla" reloads the bill of materials as it was (the card's page handles what it posts).
Public Class DistintaEliminaComponentiAnnullaTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Base.Dispose()
    End Sub

    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Scheda(Query As String) As String
        Return CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", Query))
    End Function

    <Fact>
    Public Sub CancelReloadsTheBillOfMaterials()
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990103"))
        Da(Of OrdiniVersamentiTests)("Componente", K)
        Dim Elenco = Scheda(CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "distinta")))
        Dim Spunte = Scheda(Clic(Elenco, {"azione=eliminacomponentidistintamassivo&"}))
        Dim Html = Scheda(Clic(Spunte, "ButtonCancel"))
        Assert.True(Html.Contains("CMP-OJ1") AndAlso Clic(Html, {"azione=eliminacomponentidistintamassivo&"}) <> "", Html & Log())
    End Sub
End Class
