' The job-progress poll of the site (ExecuteAjax app=controllaavanzamentoprocessi, served by 017 Login.ascx) behind the licence:
' the progress message a background job leaves for the user (MessaggiIstantanei\<user>.msg) is written into the poll's container.
Public Class AvanzamentoProcessiTests
    <Fact>
    Public Sub ProgressMessageGoesIntoThePollsContainer()
        Dim L = Login(), U = "a" & Guid.NewGuid.ToString("N").Substring(0, 9)
        L.MessaggiIstantaneiPath = Path.Combine(Host.Root, "MessaggiIstantanei")
        Directory.CreateDirectory(L.MessaggiIstantaneiPath)
        Dim F = Path.Combine(L.MessaggiIstantaneiPath, U & ".msg")
        File.WriteAllLines(F, {"0", "Importazione listino", Now.ToString("yyyy-MM-dd HH:mm"), "job", "Righe elaborate 50 di 100"})
        Dim Html = Schermo(New PWNET.Login, "app=controllaavanzamentoprocessi&containeravanzamentoprocessi=ContainerAvanzamentoProcessi&gruppoazienda=GRP01&utente=" & U & "&gruppo=AMMINISTRAZIONE&azienda=01", L)
        Assert.Contains("ControllaAvanzamentoProcessi_ScriviProcesso('ContainerAvanzamentoProcessi','Importazione listino','Righe elaborate 50 di 100')", Html)
        Assert.False(File.Exists(F))
    End Sub
End Class
