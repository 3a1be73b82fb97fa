' 006 production-order card, bill of materials in edit mode with the presses-moulds-compounds module: a component's menu opens the
' window of its lot changes, which lists them and offers the new change's form.
Public Class CambioLottoComponentiTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_accessi_mod WHERE MODULO='VISUALIZZASTAMPIPRESSEMESCOLE'")
        Base.Dispose()
    End Sub

    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub ComponentMenuOpensTheLotChangesWindow()
        Sql("INSERT INTO pw_accessi_mod (AZIENDA, PROGRAMMA, MODULO) VALUES ('01', 'GestioneOrdiniProduzione', 'VISUALIZZASTAMPIPRESSEMESCOLE')")
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990069"))
        Da(Of OrdiniVersamentiTests)("Componente", K)
        Dim Html = CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "distinta"))))
        Dim Finestra = CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Clic(Html, {"azione=gestionecambiolottocomponentihtp&"})))
        Assert.True(Clic(Finestra, {"azione=aggiungirilevazionecambiolottocomponentihtp&"}) <> "", Finestra & Log())
    End Sub
End Class
