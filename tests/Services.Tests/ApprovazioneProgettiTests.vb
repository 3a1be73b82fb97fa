' PrjApproval.svc/ApproveProject over HTTP on projects stored as the kernel's InserisciTicket stores them (APPROVATO -1, waiting for
' approval): the approver's approval or refusal is applied once, a decided project is refused, a linked supplier invoice follows the approval.
Public Class ApprovazioneProgettiTests
    Implements IDisposable

    Public Sub New()
        Pulisci()
        Sql("INSERT INTO an_ticket_argo (CODICE, DESCRIZIONE, DITTA) VALUES ('TAPPA', 'Argomento approvazioni', '01')")
        Sql("INSERT INTO an_ticket_tipologia (CODICE, DESCRIZIONE, CATEGORIA, DITTA) VALUES ('TAPPT', 'Approvazione spese', 1, '01')")
    End Sub

    Private Sub Pulisci()
        Sql("DELETE FROM dt_fatfor_head WHERE NUMEROFATTURA = 'TAPPF1'")
        Sql("DELETE FROM dt_ticket_att WHERE CHIAVETICKET IN (SELECT CHIAVE FROM dt_ticket WHERE NUMERO LIKE 'TAPP%')")
        Sql("DELETE FROM dt_ticket WHERE NUMERO LIKE 'TAPP%'")
        Sql("DELETE FROM an_ticket_argo WHERE CODICE = 'TAPPA'")
        Sql("DELETE FROM an_ticket_tipologia WHERE CODICE = 'TAPPT'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Pulisci()
    End Sub

    ''' <summary>A project waiting for its approver pwnet, with the columns InserisciTicket writes.</summary>
    Private Function Progetto(Numero As String) As Integer
        Sql("INSERT INTO dt_ticket (DITTA, DITTAORIGINE, NUMERO, STATOTICKET, ARGOMENTO, TIPO, OGGETTO, DESCRIZIONE, DATAIMMISSIONE, UTENTEIMMISSIONE, UTENTEASSEGNATO, UTENTICOINVOLTI, SENDMAILNOTIFICA, APPROVATO) " &
            "VALUES ('01', '01', ?, 'NUO', 'TAPPA', 'TAPPT', 'Spesa da approvare', 'descrizione', NOW(), 'pwnet', 'pwnet', 'pwnet', 1, -1)", Numero)
        Return CInt(Sql("SELECT MAX(CHIAVE) FROM dt_ticket WHERE NUMERO = ?", Numero))
    End Function

    ''' <summary>The approver's answer (1 approved, 0 refused); the error the service gives back, "" when it was applied.</summary>
    Private Function Esito(K As Integer, Result As Integer) As String
        Dim R = Send("POST", "PrjApproval.svc/ApproveProject", "{""Key"":" & K & ",""User"":""pwnet"",""Company"":""01"",""Result"":" & Result & ",""GuestCode"":"""",""AccessGroup"":""""}",
                     "Authorization", Basic("loginpassword", "loginpassword-pw"))
        Assert.Equal(HttpStatusCode.OK, R.Status)
        Return JsonValue(R.Body, "Error")
    End Function

    Private Function Approvato(K As Integer) As Integer
        Return CInt(Sql("SELECT APPROVATO FROM dt_ticket WHERE CHIAVE = ?", K))
    End Function

    <Fact>
    Public Sub ApproverApprovesOrRefusesAWaitingProjectOnce()
        Dim A = Progetto("TAPP1"), R = Progetto("TAPP2")
        Assert.Equal("", Esito(A, 1))
        Assert.Equal(1, Approvato(A))
        Assert.Equal("", Esito(R, 0))
        Assert.Equal(0, Approvato(R))
        ' a decided project is not decided again
        Assert.Equal("er_ProjectGiaEsitato_" & A, Esito(A, 0))
        Assert.Equal(1, Approvato(A))
    End Sub

    <Fact>
    Public Sub ApprovedProjectMarksItsSupplierInvoiceApproved()
        Dim K = Progetto("TAPP3")
        ' the invoice waiting for this project's approval (StatoApprovazioneDoc.InAttesa)
        Sql("INSERT INTO dt_fatfor_head (NUMEROFATTURA, DATAFATTURA, CODICEELEMENTO, STATOAPPROVAZIONE, KTICKETCOSTAPP, DITTA) VALUES ('TAPPF1', 20261201, 'FORNAPP', 1, ?, '01')", K)
        Assert.Equal("", Esito(K, 1))
        ' StatoApprovazioneDoc.Approvato
        Assert.Equal(2, CInt(Sql("SELECT STATOAPPROVAZIONE FROM dt_fatfor_head WHERE NUMEROFATTURA = 'TAPPF1'")))
    End Sub
End Class
