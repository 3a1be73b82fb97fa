' The desktop's notification window (azione=infonotifica) names who created the notification, behind the licence with a test login.
Public Class InfoNotificaCreatoreTests
    ' Desktop as its markup makes it (AutoEventWireup false) with the test login put in the session before its Page_Load reads it.
    Private Class Scrivania : Inherits PWNET.Desktop
        Public Accesso As StrutturaLogin
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property
        Protected Overrides Sub OnLoad(e As EventArgs)
            Session("PWLOGIN") = Accesso
            MyBase.OnLoad(e)
        End Sub
    End Class

    <Fact>
    Public Sub FinestraNotificaMostraChiLHaCreata()
        Dim U = "n" & Guid.NewGuid.ToString("N").Substring(0, 9)
        Dim D = Path.Combine(Host.Root, "Dictionary")
        If Not Directory.Exists(D) Then
            Directory.CreateDirectory(D)
            For Each F In Directory.GetFiles(Path.Combine(Repo, "017_PWNET", "src", "Dictionary")) : File.Copy(F, Path.Combine(D, Path.GetFileName(F))) : Next
        End If
        Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM pw_notifiche WHERE PROGRAMMAORIGINE='INFOTEST'"))
        Sql("INSERT INTO pw_notifiche (DITTA,CHIAVE,PROGRAMMAORIGINE,TITOLONOTIFICA,DESCNOTIFICA,UTENTENOTIFICA,DATAORANOTIFICA,DATAORANOTIFICAORIGINALE,DATACREAZIONE,USERCREAZIONE) VALUES ('01',?,'INFOTEST','Ordine da approvare','Testo',?,NOW(),NOW(),NOW(),'pwnet')", K, U)
        Try
            Dim L = Login() : L.Utente = U
            Dim H = HttpUtility.HtmlDecode(Schermo(New Scrivania With {.Accesso = L}, "app=pwnetdesktop&container1=C1&container2=C2&azione=infonotifica&provenienza=windowinfo&combochiaveprog=" & K & "-INFOTEST"))
            Assert.Matches("Creato da: </td><td[^>]*>Utente PWNET</td>", H)
        Finally
            Sql("DELETE FROM pw_notifiche WHERE PROGRAMMAORIGINE='INFOTEST'")
        End Try
    End Sub
End Class
