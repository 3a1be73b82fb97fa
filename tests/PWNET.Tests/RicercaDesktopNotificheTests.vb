' The desktop's search block (behind the licence, hosted as Default.aspx hosts it): after a search through its button, the
' notification center it redraws still opens a notification's window in the dashboard's second container.
Public Class RicercaDesktopNotificheTests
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
    Public Sub DopoLaRicercaLaNotificaSiApreNellaFinestra()
        Dim U = "r" & Guid.NewGuid.ToString("N").Substring(0, 9)
        Dim D = Path.Combine(Host.Root, "Dictionary")
        If Not Directory.Exists(D) Then
            Directory.CreateDirectory(D)
            For Each F In Directory.GetFiles(Path.Combine(Repo, "017_PWNET", "src", "Dictionary")) : File.Copy(F, Path.Combine(D, Path.GetFileName(F))) : Next
        End If
        Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM pw_notifiche WHERE PROGRAMMAORIGINE='RICTEST'"))
        Sql("INSERT INTO pw_notifiche (DITTA,CHIAVE,PROGRAMMAORIGINE,TITOLONOTIFICA,DESCNOTIFICA,UTENTENOTIFICA,DATAORANOTIFICA,DATAORANOTIFICAORIGINALE,DATACREAZIONE,USERCREAZIONE) VALUES ('01',?,'RICTEST','Ordine da approvare','Testo',?,NOW(),NOW(),NOW(),'pwnet')", K, U)
        Try
            Dim L = Login() : L.Utente = U
            Dim Desktop = Function(Q As String) HttpUtility.HtmlDecode(Schermo(New Scrivania With {.Accesso = L}, Q))
            ' The dashboard loads the search block; its search button posts what the user typed.
            Dim Blocco = Regex.Match(Desktop("app=pwnetdesktop&container1=C1&container2=C2&azione=showdashboard"), "AjaxExecute\('(app=pwnetdesktop[^']*azione=bloccoricerca)'").Groups(1).Value
            Dim Cerca = Regex.Match(Desktop(Blocco), "AjaxExecute\('([^']*)'\+ \$\('Desktop_Ricerca'\)\.value \+'([^']*)','[^']*','POST'\)")
            Assert.True(Cerca.Success)
            Dim H = Desktop(Cerca.Groups(1).Value & "fatture" & Cerca.Groups(2).Value)
            Assert.Contains("&container2=C2&combochiaveprog=" & K & "-RICTEST','C2','POST');", H)
        Finally
            Sql("DELETE FROM pw_notifiche WHERE PROGRAMMAORIGINE='RICTEST'")
        End Try
    End Sub
End Class
