' 006 production-order card (page 6), details tab: a phase's arrow opens the phase and shows its recordings also on a card where no
' phase has production specifications (the field of the open specifications, which the arrow sends, is drawn once for the card);
' with specifications on every phase the field stays one, and the specification left open goes with the arrow and stays open.
Public Class OrdineSchedaFrecciaFaseTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM dt_ordprz_fasi_spec WHERE CODICESPECIFICA='SPFRC'") : Sql("DELETE FROM an_spetec WHERE CODICE='SPFRC'")
        Base.Dispose()
    End Sub

    ' A setup function of the named test class, called as it is.
    Private Shared Function Da(Of T)(Nome As String, ParamArray Valori As Object()) As Object
        Return GetType(T).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Valori)
    End Function
    Private Shared Function Scheda(Query As String) As String
        Return CStr(Da(Of OrdiniSchedaModificaTests)("Scheda", Query))
    End Function

    ' Order Numero with a recording on its storage phase (F, recording R) and a phase before it, so that neither opens by itself,
    ' each with specification Specifica if named (as the phase menu's window posts it): its card's details tab in edit mode.
    Private Shared Function Dettagli(Numero As String, ByRef F As Integer, ByRef R As Integer, Optional Specifica As String = "") As String
        Dim KR = CType(Da(Of OrdiniSchedaModificaTests)("OrdineRilevato", Numero, 0), Integer()), Oggi = Today.ToString("yyyyMMdd"), Op = "app=GestioneOrdiniProduzione&page=2&azione="
        Da(Of OrdiniSchedaModificaTests)("Operazioni", Op & "aggiungifaseproduzione&confermato=true&chiaveordine=" & KR(0) & "&codicefase=FTST&quantita=100&datainizio=" & Oggi & "&datafine=" & Oggi & "&sequenza=10&impiantoprevisto=PRESSA1&soggettarilevazione=true&operazioneesterna=false&magazzinoprelievo=&magazzinoversamento=&istruzioni=")
        F = CInt(Da(Of OrdiniVersamentiTests)("Fase", KR(0), "FSTK")) : R = KR(1)
        For Each Fase In If(Specifica = "", New Integer() {}, {F, CInt(Da(Of OrdiniVersamentiTests)("Fase", KR(0), "FTST"))})
            Da(Of OrdiniSchedaModificaTests)("Operazioni", Op & "aggiungispecifica&confermato=true&chiavefase=" & Fase & "&codicespecifica=" & Specifica & "&valore=60&sequenza=1")
        Next
        Return CStr(Da(Of OrdiniSchedaModificaTests)("TabInModifica", KR(0), "dettagli"))
    End Function

    <Fact>
    Public Sub PhaseArrowOpensThePhaseWithoutSpecifications()
        Dim F = 0, R = 0, Html = Scheda(Dettagli("990044", F, R))
        Dim Rilevazione = {"azione=modificarilevazione&", "chiaverilevazione=" & R & "&"}
        Assert.True(Clic(Html, Rilevazione) = "", Html)
        Dim Card = Scheda(Clic(Html, {"azione=aprivisualizzafase&", "chiavefase=" & F & "&"}))
        Assert.True(Clic(Card, Rilevazione) <> "" AndAlso Regex.IsMatch(Card, "_HiddenFasiAperte'\)\.value='[^']*\b" & F & ",'"), Card & Log())
    End Sub

    <Fact>
    Public Sub OpenSpecificationStaysOpenThroughThePhaseArrow()
        Sql("INSERT INTO an_spetec (CODICE, DESCRIZIONE, DESCRIZIONELUNGA, VALORIPREDEFINITI, CONDIZIONETABELLA, CONDIZIONEEREDITATO, DITTA) VALUES ('SPFRC', 'Durezza', '', '', '', '', '01')")
        Dim F = 0, R = 0, Html = Scheda(Dettagli("990045", F, R, "SPFRC"))
        Dim Campi = Function(Pagina As String) Regex.Matches(Pagina, "id=""\w+_HiddenSpecOpen""").Count
        Assert.True(Campi(Html) = 1 AndAlso Regex.Matches(Html, "id=""\w+_ButtonToggleSpec\d+""").Count = 2, Html & Log())
        ' The specification's button opened leaves its phase's key in the field.
        Dim Query = Clic(Html, {"azione=aprivisualizzafase&", "chiavefase=" & F & "&"}, New Dictionary(Of String, String) From {{"_HiddenSpecOpen", "," & F}})
        Dim Card = Scheda(Query)
        Assert.True(Campi(Card) = 1 AndAlso Regex.IsMatch(Card, "ButtonToggleSpec" & F & """[^>]*ButtonMinus"), Query & Card & Log())
    End Sub
End Class
