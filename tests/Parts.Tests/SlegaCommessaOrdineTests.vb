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

    ' Two requests on the order: the first names a job detail and is unlinked, the second names none and fails the unlink;
    ' the failure leaves the first request's link in place, as nothing of a failed unlink is kept.
    <Fact>
    Public Sub FailedUnlinkKeepsTheLinksItRemoved()
        Operazioni("app=GestioneOrdiniProduzione&page=2&azione=inserisciordine&confermato=true&numeroordine=990102&dataordine=20240315&prodotto=PRD-OP1&magazzino=MAGT1&quantita=100&lineaproduzione=LTST&dataconsegnarichiesta=20240405&commessa=CMTST1")
        Dim K = CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ordprz WHERE NUMEROORDINE='990102'"))
        Dim R = CInt(Sql("SELECT CHIAVERICHIESTA FROM dt_rich_leg WHERE CHIAVEORDINE=? AND TIPOORDINE='P'", K))
        Sql("INSERT INTO dt_commes_detail (CODICECOMMESSA, CODICEPRODOTTO, DITTA) VALUES ('CMTST1', 'PRD-OP1', '01')")
        Sql("UPDATE dt_rich SET CHIAVEDETTAGLIORIGACOMMESSA=(SELECT MAX(CHIAVE) FROM dt_commes_detail WHERE CODICECOMMESSA='CMTST1') WHERE CHIAVE=?", R)
        Dim R2 = CInt(Sql("SELECT MAX(CHIAVE) + 1 FROM dt_rich"))
        Sql("INSERT INTO dt_rich (CHIAVE, PRODOTTO, QUANTITA, TIPORICHIESTA, CODICECOMMESSA, DITTA) VALUES (?, 'PRD-OP1', 5, 'C', 'CMTST1', '01')", R2)
        Sql("INSERT INTO dt_rich_leg (CHIAVERICHIESTA, CHIAVEORDINE, TIPOORDINE, COMPETENZA) VALUES (?, ?, 'P', 5)", R2, K)
        Dim Scheda = Function(Q As String) Schermo(New GestioneOrdiniProduzione.SchedaOrdine, Q)
        Dim Html = Scheda("app=GestioneOrdiniProduzione&page=6&azione=caricatabella&container1=C1&container2=C2&container3=C3&chiaveordine=" & K)
        Html = Scheda(Clic(Html, {"azione=passamodalitamodifica&"}))
        Dim Domanda = Operazioni(Clic(Html, {"azione=slegacommessa&"}))
        Html = Scheda(Clic(Operazioni(Clic(Domanda, "_Ok")), "script"))
        Assert.True(CInt(Sql("SELECT COUNT(*) FROM dt_rich_leg WHERE CHIAVERICHIESTA=? AND CHIAVEORDINE=?", R, K)) = 1, Log())
    End Sub
End Class
