' The notification window's postpone date (azione=infonotifica): its calendar button opens the calendar in a container that the
' desktop's first load (Default.aspx) draws, behind the licence with a test login.
Public Class CalendarioRimandoNotificaTests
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
    Public Sub IlCalendarioDelRimandoSiApreNelDesktop()
        Dim U = "c" & Guid.NewGuid.ToString("N").Substring(0, 9)
        Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM pw_notifiche WHERE PROGRAMMAORIGINE='CALTEST'"))
        Sql("INSERT INTO pw_notifiche (DITTA,CHIAVE,PROGRAMMAORIGINE,TITOLONOTIFICA,DESCNOTIFICA,UTENTENOTIFICA,DATAORANOTIFICA,DATAORANOTIFICAORIGINALE,DATACREAZIONE,USERCREAZIONE) VALUES ('01',?,'CALTEST','Da rimandare','Testo',?,NOW(),NOW(),NOW(),'pwnet')", K, U)
        Try
            Dim L = Login() : L.Utente = U
            Dim Avvio = Schermo(New Scrivania With {.Accesso = L}, "")
            Dim Contenitori = Text.RegularExpressions.Regex.Match(Avvio, "container1=(\w+)&container2=(\w+)")
            Dim H = HttpUtility.HtmlDecode(Schermo(New Scrivania With {.Accesso = L}, "app=pwnetdesktop&container1=" & Contenitori.Groups(1).Value & "&container2=" & Contenitori.Groups(2).Value & "&azione=infonotifica&provenienza=windowinfo&combochiaveprog=" & K & "-CALTEST"))
            Dim Calendario = Text.RegularExpressions.Regex.Match(H, "PosizioneContainerDataPicker\('\w+_DataRimando','(\w+)'")
            Assert.True(Calendario.Success, H)
            Assert.Contains("id=""" & Calendario.Groups(1).Value & """", Avvio)
        Finally
            Sql("DELETE FROM pw_notifiche WHERE PROGRAMMAORIGINE='CALTEST'")
        End Try
    End Sub
End Class
