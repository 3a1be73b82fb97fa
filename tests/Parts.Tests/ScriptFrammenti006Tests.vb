' 006 windows whose buttons carry a GeneraUrl query with its script fragments: the fragments run in the browser, so what the
' buttons post are values: the machine queue window saved in edit mode, the label window's Conferma after a format change, a
' bill of materials' component changed from the card's row menu, page 8's day click and simulation Yes, the mass close's
' errors window.
Public Class ScriptFrammenti006Tests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM dt_prz_imp_queue WHERE CODIMP='PRESSA33'") : Sql("DELETE FROM an_prz_impianti WHERE CODICE='PRESSA33'") : Sql("DELETE FROM dt_prz_imp_conf WHERE CODICEIMPIANTO='PRESSA33'")
        Sql("DELETE FROM dt_prz_imp_state WHERE CODICE='PRESSA33'")
        Sql("DELETE FROM dt_arch_xstampa WHERE KCONFETICH IN (SELECT CHIAVE FROM pw_config_xstampa WHERE STAMPANTE='PRT-F33')")
        Sql("DELETE FROM pw_config_xstampa WHERE STAMPANTE='PRT-F33'") : Sql("DELETE FROM an_formatifoglio WHERE CODICE LIKE 'FMT33_'")
        Base.Dispose()
    End Sub

    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Operazioni(Query As String) As String
        Return CStr(Da(Of OrdiniSchedaModificaTests)("Operazioni", Query))
    End Function
    Private Shared Function Ordine(Numero As String) As Integer
        Return CInt(Da(Of OrdiniVersamentiTests)("Ordine", Numero))
    End Function
    Private Shared Function Valori(Id As String, Valore As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{Id, Valore}}
    End Function

    ' An order released on a MES press queues it; the MES screen's queue button opens its window, whose edit mode's Conferma
    ' saves the sequence typed for it.
    <Fact>
    Public Sub QueueEntryIsSavedInEditMode()
        Sql("INSERT INTO an_prz_impianti (CODICE, DESCRIZIONE, ABILITAMES, DITTA) VALUES ('PRESSA33', 'Pressa MES 33', 1, '01')")
        Sql("INSERT INTO dt_prz_imp_conf (CODICETASK, CODICEIMPIANTO, DITTA) VALUES ('TMES', 'PRESSA33', '01')")
        ' The press's state, as the machine reports it.
        Sql("INSERT INTO dt_prz_imp_state (CODICE, STATOOPER, STATODISP, DITTA) VALUES ('PRESSA33', 0, '', '01')")
        Dim K = Ordine("990033")
        Da(Of OrdiniJobsTests)("Rilascia", K, CInt(Da(Of OrdiniJobsTests)("AggiungiFase", K)), "PRESSA33")
        Dim P = CInt(Sql("SELECT MAX(KPRGPRZ) FROM dt_prz_imp_queue WHERE CODIMP='PRESSA33' AND KORD=?", K))
        Dim Mes = Schermo(New GestioneOrdiniProduzione.GestioneMES, "app=GestioneOrdiniProduzione&page=10&azione=caricatabella&container1=C1&container2=C2&container3=C3")
        Dim Finestra = Operazioni(Clic(Operazioni(Clic(Mes, {"azione=gestiscicoda&", "codimp=PRESSA33&"})), {"modwindow=modifica"}))
        Dim Html = Operazioni(Clic(Finestra, {"azione=gestiscicoda&", "confermato=true"}, Valori("_TextOrd_" & P, "7")))
        Assert.True(CInt(Sql("SELECT ORDINE FROM dt_prz_imp_queue WHERE KPRGPRZ=?", P)) = 7, Finestra & Html & Log())
    End Sub

    ' A generic and a production label configuration (the window lists both), on formats of a label program that queues its jobs; the
    ' list's label print opens the window, a format chosen reloads it on that format, and its Conferma queues the label on it.
    <Fact>
    Public Sub LabelWindowConfirmsAfterAFormatChange()
        For Each F In {"FMT33A", "FMT33B"}
            Sql("INSERT INTO an_formatifoglio (CODICE, DESCRIZIONE, SOFTWARE, DITTA) VALUES (?, 'Etichetta ordine', 6, '01')", F)
            Schermo(New GestioneEtichette.OperazioniEtichette, "app=GestioneEtichette&page=2&container2=C2&azione=aggiungiconfig&confermato=true&tipologia=" & If(F = "FMT33B", 2, 0) & "&stampante=PRT-F33&copie=1&formato=" & F)
        Next
        Dim K = Ordine("990034")
        Dim Elenco = Schermo(New GestioneOrdiniProduzione.RicercaOrdini, "app=GestioneOrdiniProduzione&page=5&azione=caricatabella&cercalineaproduzione=LTST&cercanumeroordine=990034&modalitaetich=stampaetich&container1=C1&container2=C2&container3=C3")
        Dim Finestra = Operazioni(Clic(Operazioni(Clic(Elenco, {"azione=stampaetichetta&", "keyordini=" & K})), "DropFormato", "", Valori("_DropFormato", "FMT33B")))
        Dim Conferma = Clic(Finestra, "ButtonConferma")
        Assert.True(Conferma.Contains("&findformato=FMT33B&") AndAlso Conferma.Contains("&origine=&") AndAlso Not Conferma.Contains("encodeURIComponent"), Finestra & Log())
        Dim Html = Operazioni(Conferma), C = CInt(Sql("SELECT CHIAVE FROM pw_config_xstampa WHERE FORMATO='FMT33B'"))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_arch_xstampa WHERE KCONFETICH=? AND CHIAVEORIGINE=?", C, CStr(K))) = 1, Conferma & Html & Log())
    End Sub

    ' A component of the bill of materials, changed from its row menu on the card in edit mode: the window's Conferma saves the
    ' coefficient.
    <Fact>
    Public Sub ComponentIsChangedFromTheRowMenu()
        Dim K = Ordine("990035"), D = CInt(Da(Of OrdiniVersamentiTests)("Componente", K))
        Dim Html = CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", K, "distinta"))))
        Dim Finestra = Operazioni(Clic(Html, {"azione=modificacomponentedistintaordine&", "chiavecomponente=" & D & "&"}))
        Html = Operazioni(Clic(Finestra, {"azione=modificacomponentedistintaordine&", "confermato=true"}, Valori("TextCoefficiente", "3")))
        Assert.True(CDec(Sql("SELECT COEFFICIENTE FROM dt_ordprz_dis WHERE CHIAVE=?", D)) = 3D, Finestra & Html & Log())
    End Sub

    ' Page 8 on a press: a day's click posts the press chosen in the search, and the simulation's Yes generates it.
    <Fact>
    Public Sub PlanningDayAndSimulationPostValues()
        Dim K = Ordine("990036")
        Da(Of OrdiniJobsTests)("Rilascia", K, CInt(Da(Of OrdiniJobsTests)("AggiungiFase", K)), "PRESSA1")
        Dim Pagina = Function(Query As String) Schermo(New GestioneOrdiniProduzione.ProgrammazioneProduzione, Query)
        Dim Html = Pagina("app=GestioneOrdiniProduzione&page=8&azione=caricatabella&impiantoprod=PRESSA1&anno=" & Today.Year & "&mese=" & Today.Month & "&container1=C1&container2=C2&container3=C3")
        Dim Giorno = Clic(Html, {"azione=impostagiornataproduzione&"})
        Assert.True(Giorno.Contains("&impiantoprod=PRESSA1") AndAlso Pagina(Giorno).Contains("impostagiornataproduzione"), Giorno & Html & Log())
        Dim Domanda = Pagina(Clic(Html, {"azione=generasimulazioneprogprod&"}))
        Dim Si = Clic(Html & Domanda, {"azione=generasimulazioneprogprod&", "confermato=true"})
        Pagina(Si)
        Assert.True(Si.Contains("&impiantoprod=PRESSA1") AndAlso CInt(Sql("SELECT COUNT(*) FROM dt_ordprz_simu")) = 1, Si & Domanda & Log())
    End Sub

    ' The mass close of an order whose recording is not yet declared fails; the errors window it opens gets the order and its
    ' reason as values and lists them.
    <Fact>
    Public Sub MassCloseErrorsWindowListsTheOrder()
        Dim K = CType(Da(Of OrdiniSchedaModificaTests)("OrdineRilevato", "990037", 0), Integer())(0)
        ' Posted as AjaxExecute posts it: the question's Yes sends the form back.
        Dim Domanda = Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, "app=GestioneOrdiniProduzione&page=2&azione=chiudiordini&keyordini=" & K & "&container1=C1&container2=C2&container3=C3", Login(), True)
        Dim Html = Operazioni(Clic(Domanda, "WindowQuestion_Ok"))
        Dim Errori = Clic(Html, {"azione=erroriopmassive&"})
        Assert.True(Errori.Contains("&" & K & "=at_ordinenonsaldabile&") AndAlso Errori.Contains("&origine=&"), Errori & Html & Log())
        Dim Finestra = Operazioni(Errori)
        Assert.True(Finestra.Contains("990037"), Finestra & Log())
    End Sub
End Class
