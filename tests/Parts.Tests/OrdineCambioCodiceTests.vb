' 006 production-order card (page 6) in edit mode: a released phase named by the company's CREAORDINECAMBIOCODICE offers "Crea
' ordine cambio codice", whose window's Conferma creates the new order confirmed.
Public Class OrdineCambioCodiceTests
    Implements IDisposable
    ''' <summary>
    ''' The fixture this class builds on. Dispose deletes this class's right first and then hands
    ''' over to the fixture's own cleanup.
    ''' </summary>
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Sub New()
        ' Names FSTK, for the AMMINISTRAZIONE group of company 01, as the value of
        ' CREAORDINECAMBIOCODICE.
        Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', 'CREAORDINECAMBIOCODICE', 'FSTK')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE='CREAORDINECAMBIOCODICE'")
        Base.Dispose()
    End Sub

    ''' <summary>
    ''' Calls a private Shared method of T by reflection. An unknown name makes GetMethod return
    ''' Nothing, so Invoke throws. Exceptions raised inside the method arrive wrapped in
    ''' TargetInvocationException.
    ''' </summary>
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function

    <Fact>
    Public Sub CodeChangeCreatesTheNewOrderConfirmed()
        ' Only the first item of the array OrdineRilevato returns is used here, as the order key.
        Dim K = CType(Da(Of OrdiniSchedaModificaTests)("OrdineRilevato", "990181", 0), Integer())(0)
        Dim Html = CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "dettagli"))))
        ' Finestra is the window drawn for the card's creaordinecambiocodice call. Its confirming
        ' call is clicked below with the fields filled in.
        Dim Finestra = CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Clic(Html, {"azione=creaordinecambiocodice&"})))
        ' The new order's header as a user would type it: number 990182, line, product, warehouse,
        ' both quantities, and two dates split into year, month and day selectors.
        Dim Campi As New Dictionary(Of String, String) From {{"_RicercaLineaProduzione_Hidden", "LTST"}, {"_TextNumeroOrdine", "990182"}, {"_RicercaProdotto_Hidden", "PRD-OP1"},
            {"_RicercaMagazzino_Hidden", "MAGT1"}, {"_TextQuantita", "10"}, {"_TextQtaDaPrel", "10"}, {"_SelDataOrdine_Anno", "2024"}, {"_SelDataOrdine_Mese", "03"},
            {"_SelDataOrdine_Giorno", "15"}, {"_SelDataConsegnaRichiesta_Anno", "2024"}, {"_SelDataConsegnaRichiesta_Mese", "04"}, {"_SelDataConsegnaRichiesta_Giorno", "05"}}
        Html = CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Clic(Finestra, {"azione=creaordinecambiocodice&", "confermato=true"}, Campi)))
        ' COALESCE turns a missing order into 'none'. The assertion therefore fails both when
        ' order 990182 was not written and when it was written in a state other than C.
        Assert.True(CStr(Sql("SELECT COALESCE(MAX(STATOORDINE), 'none') FROM dt_ordprz WHERE NUMEROORDINE='990182'")) = "C", Finestra & Html & Log())
    End Sub
End Class
