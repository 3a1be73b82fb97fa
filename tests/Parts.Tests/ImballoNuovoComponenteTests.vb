' 006 production-order card (page 6), packaging tab in edit mode: the toolbar's "Inserisci imballo" opens the component window headed
' as a new component, and its Conferma adds the packaging component to the order.
Public Class ImballoNuovoComponenteTests
    Implements IDisposable
    ''' <summary>
    ''' Its Dispose runs from this class's Dispose, after the packaging permission is removed.
    ''' </summary>
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    ''' <summary>
    ''' Grants GESTIONEIMBALLI to the test group before each test, and Dispose deletes it.
    ''' </summary>
    Sub New()
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'GESTIONEIMBALLI', 'true')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='GESTIONEIMBALLI'")
        Base.Dispose()
    End Sub

    ''' <summary>
    ''' Calls a non-public Shared method of T by name. Any other kind of method leaves GetMethod
    ''' returning Nothing, and the call then fails.
    ''' </summary>
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub NewPackagingComponentWindowAddsTheComponent()
        Dim K = CInt(Da(Of OrdiniVersamentiTests)("Ordine", "990101"))
        ' The card's packaging tab, opened in edit mode for order K.
        Dim Tab = CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "imballi"))))
        Dim Finestra = CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Clic(Tab, {"azione=inserisciimballo&"})))
        Assert.True(Finestra.Contains(">Nuovo componente<"), Finestra & Log())
        ' The Conferma link carries both the action and confermato=true, and posts component
        ' CMP-OJ1 with quantity 4.
        Dim Html = CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Clic(Finestra, {"azione=inserisciimballo&", "confermato=true"}, New Dictionary(Of String, String) From {{"RicercaComponente_Hidden", "CMP-OJ1"}, {"_TextQuantita", "4"}})))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_imb WHERE CHIAVEORDINE=? AND CODICECOMPONENTE='CMP-OJ1'", K)) = 1, Html & Log())
    End Sub
End Class
