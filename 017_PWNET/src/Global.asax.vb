Imports System.Web
Imports System.Web.SessionState
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Keyed by SessionID and kept in Application state so every session event sees one
            ' list.
            Dim sessioniattive As New Generic.Dictionary(Of String, System.Web.SessionState.HttpSessionState)
            Application("sessioniattive") = sessioniattive
        Catch ex As Exception
            Dim str As String
            str = ""
        End Try
        ' Si avvia all'avvio dell'applicazione
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Timeout is in minutes: 500 means 8 hours 20 minutes idle before Session_End runs.
        Session.Timeout = 500
        ' Dictionary.Add throws if this SessionID is already in the list.
        SyncLock Application("sessioniattive")
            Application("sessioniattive").add(Session.SessionID, Session)
        End SyncLock
        ' Si avvia all'avvio della sessione
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Si avvia all'inizio di ogni richiesta
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Si avvia in un tentativo di utilizzo dell'applicazione
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Si avvia quando si verifica un errore
    End Sub

    ''' <summary>
    ''' ASP.NET raises this event only for InProc session state.
    ''' </summary>
    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Si avvia quando la sessione finisce
        SyncLock Application("sessioniattive")
            Application("sessioniattive").Remove(Session.SessionID)
        End SyncLock
        Dim [oF] As PWKernel.FunzioniPegasoWeb
        ' Appending "" turns a Nothing IDLogin into "", so sessions without a login id skip the
        ' back-end close.
        If Session("PWLOGIN") IsNot Nothing AndAlso Session("PWLOGIN").IDLogin & "" <> "" Then
            [oF] = New PWKernel.FunzioniPegasoWeb(Session("PWLOGIN"))
            [oF].ChiusuraPWNET()
            Session("PWLOGIN") = Nothing
        End If

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Si avvia al termine dell'applicazione
    End Sub

End Class
