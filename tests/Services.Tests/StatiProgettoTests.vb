' PegasoMobile.svc getStatuses over HTTP on the seed's project statuses: the statuses a project in progress can be changed to
' (changeOnly) leave the closing ones to the close button (closeOnly), which offers those alone.
Public Class StatiProgettoTests
    <Fact>
    Public Sub InProgressProjectChangesToOpenStatusesAndClosesToClosedOnes()
        Try
            Dim H = {"Authorization", "Bearer " & MobileToken("t-stp1"), "pw-device", "t-stp1", "pw-user", "pwnet"}
            Dim Codici = Function(Query As String) String.Join(" ", Text.RegularExpressions.Regex.Matches(Send("GET", "PegasoMobile.svc/getStatuses?" & Query, Nothing, H).Body, """code"":""(?<c>[A-Z]+)""").Cast(Of Text.RegularExpressions.Match).Select(Function(M) M.Groups("c").Value))
            Assert.Equal("PAU", Codici("currentState=INC&closeOnly=false&changeOnly=true"))
            Assert.Equal("CHI CPO CNE", Codici("currentState=INC&closeOnly=true&changeOnly=false"))
        Finally
            Sql("DELETE FROM pw_accessi_mobile WHERE DEVICE = 't-stp1'")
        End Try
    End Sub
End Class
