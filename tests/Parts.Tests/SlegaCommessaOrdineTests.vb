' 006 production-order card (page 6) of an order entered with a job code, in job mode: the toolbar's "Slega commessa" asks, and its
' Sì reloads the card, whose message window says in words how the unlink went (here it fails: the order's request names the job
' and none of its details).
Public Class SlegaCommessaOrdineTests
    Implements IDisposable
    Private ReadOnly Base As New OrdiniSchedaModificaTests

    Sub New()
        For Each F In {"MODALITACOMMESSA", "MOSTRACOMMESSA"}
            Sql("INSERT INTO pw_accessi_fun (AZIENDA, GRUPPO, PROGRAMMA, FUNZIONE, VALORE) VALUES ('01', 'AMMINISTRAZIONE', 'GestioneOrdiniProduzione', ?, 'true')", F)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("DELETE FROM pw_accessi_fun WHERE PROGRAMMA='GestioneOrdiniProduzione' AND FUNZIONE IN ('MODALITACOMMESSA', 'MOSTRACOMMESSA')")
        Base.Dispose()
    End Sub

    Private Shared Function Operazioni(Query As String) As String
        Return Schermo(New GestioneOrdiniProduzione.OperazioniOrdine, Query, Nothing, True)
    End Function

    <Fact>
    Public Sub UnlinkReportsInWords()
        Operazioni("app=GestioneOrdiniProduzione&page=2&azione=inserisciordine&confermato=true&numeroordine=990102&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=100&lineaproduzione=LTST&dataconsegnarichiesta=20240405&commessa=CMTST1")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE='990102'"))
        Dim Scheda = Function(Q As String) Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Q)
        Dim Html = Scheda("app=GestioneOrdiniProduzione&page=6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiaveordine=" & K)
        Html = Scheda(Clic(Html, {"azione=passamodalitamodifica&"}))
        Dim Domanda = Operazioni(Clic(Html, {"azione=slegacommessa&"}))
        Html = Scheda(Clic(Operazioni(Clic(Domanda, "_Ok")), "script"))
        Dim Messaggio = Operazioni(Clic(Html, {"azione=informazioni&"}))
        Assert.True(Messaggio.Contains("dalla commessa"), Domanda & Messaggio & Log())
    End Sub
End Class
