' The instant messages of the started site (app=controllamessaggiistantanei): beyond the first two notifications due, one message counts the others.
Public Class MessaggiIstantaneiAltreNotificheTests
    <Fact>
    Public Sub OltreDueNotificheContaLeAltre()
        Dim U = Sito.NuovoUtente()
        Try
            Dim S As New Sito
            S.Entra(U)
            ' Five notifications, unread and not yet shown, due a minute ago. Each key is MAX+1
            ' over the whole table, computed inside its own insert.
            For Each T In {"Prima", "Seconda", "Terza", "Quarta", "Quinta"}
                Sito.Esegui("INSERT INTO pw_notifiche (DITTA,CHIAVE,PROGRAMMAORIGINE,TITOLONOTIFICA,DESCNOTIFICA,UTENTENOTIFICA,DATAORANOTIFICA,DATACREAZIONE,USERCREAZIONE,LETTO,MOSTRATA) " &
                            "SELECT '01',COALESCE(MAX(CHIAVE),0)+1,'PWNETTEST',?,'Testo di prova',?,NOW() - INTERVAL 1 MINUTE,NOW(),?,0,0 FROM pw_notifiche", T, U, U)
            Next
            ' Asks for the messages of this user, group AMMINISTRAZIONE and company 01, writing
            ' into ContainerMessaggiIstantanei.
            Dim P = S.Ajax("app=controllamessaggiistantanei&containermessaggi=ContainerMessaggiIstantanei&gruppoazienda=GRP01&utente=" & U & "&gruppo=AMMINISTRAZIONE&azienda=01")
            ' Five notifications are due and two are shown on their own, so the remaining message
            ' counts 5 - 2 = 3 as "Altre 3 notifiche".
            Assert.Contains("ControllaMessaggiIstantanei_ScriviMessaggio('ContainerMessaggiIstantanei',2,'Altre 3 notifiche','');", P)
        Finally
            Sito.Elimina(U)
        End Try
    End Sub
End Class
