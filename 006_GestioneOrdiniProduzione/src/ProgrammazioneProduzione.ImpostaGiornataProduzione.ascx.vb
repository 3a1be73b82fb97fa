' Sets one production-calendar day's type and hours from posted form fields, then reloads the
' calendar. ControllaDatiImpostaGiornataProduzione returns an empty string when the fields are
' valid, otherwise a message key. ImpostaGiornataProduzione reads the same fields again with CInt
' and does no checks of its own. TornaADesktop redirects the browser by adding a script element to
' the control.
Imports System.Web.UI.HtmlControls
Imports PWKernel.FunzioniCalendario

Partial Public Class ProgrammazioneProduzione
    Inherits System.Web.UI.UserControl

#Region "Calendario"
    Private Function ControllaDatiImpostaGiornataProduzione() As String

        Try
            ' Hour fields are only required for a working day; holidays and vacation pass with
            ' just the type.
            If If(Request("tipogiorno"), "").Trim() = "" Then Return "at_tipogiorno"
            If If(Request("tipogiorno"), "").Trim() = "lavorativo" Then
                If If(Request("orelavorative"), "").Trim() = "" Then Return "at_orelavorative"
                If If(Request("orainizio"), "").Trim() = "" OrElse If(Request("mininizio"), "").Trim() = "" Then Return "at_orainizio"
                If If(Request("orafine"), "").Trim() = "" OrElse If(Request("minfine"), "").Trim() = "" Then Return "at_orafine"
                Dim Inizio As New TimeSpan(CInt(Request("orainizio")), CInt(Request("mininizio")), 0)
                Dim Fine As New TimeSpan(CInt(Request("orafine")), CInt(Request("minfine")), 0)
                Dim OreLavorative As Integer = CInt(Request("orelavorative"))
                ' The span must hold the declared hours: 08:00 to 12:00 gives 240 minutes, so 5
                ' hours (300 minutes) returns at_orari.
                If (Fine.TotalMinutes - Inizio.TotalMinutes) < (OreLavorative * 60) Then Return "at_orari"
            End If
            Return ""
        Catch ex As Exception
            ' Non-numeric input makes CInt throw, which ends up here as an error key rather than a
            ' validation key.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiImpostaGiornataProduzione"
        End Try
    End Function

    Private Sub ImpostaGiornataProduzione()
        Try
            ' An unrecognised type leaves the enum at its default value with zero hours and
            ' midnight times.
            Dim TipoGiorno As TipoGiornoCalendario = Nothing
            Dim OreLavorative As Integer = 0
            Dim OraInizio As New TimeSpan(0, 0, 0)
            Dim OraFine As New TimeSpan(0, 0, 0)
            If If(Request("tipogiorno"), "").Trim() = "festa" Then
                TipoGiorno = TipoGiornoCalendario.Festa
            ElseIf If(Request("tipogiorno"), "").Trim() = "ferie" Then
                TipoGiorno = TipoGiornoCalendario.Ferie
            ElseIf If(Request("tipogiorno"), "").Trim = "lavorativo" Then
                TipoGiorno = TipoGiornoCalendario.Lavorativo
                OreLavorative = CInt(Request("orelavorative"))
                OraInizio = New TimeSpan(CInt(Request("orainizio")), CInt(Request("mininizio")), 0)
                OraFine = New TimeSpan(CInt(Request("orafine")), CInt(Request("minfine")), 0)
            End If
            Dim Ris As Boolean = FunzioniCalendario.ModificaGGCalendarioProduzione(CInt(Request("datainizio")), If(Request("impiantoprod"), ""), TipoGiorno, OreLavorative, OraInizio, OraFine)
            If Ris = False Then Throw New Exception("er_GeneraCalendarioProduzione")
            ' An empty key reloads the calendar without an error message.
            RicaricaCalendario("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_calendario")
        End Try
    End Sub
#End Region

    Private Sub TornaADesktop()
        Try
            Dim LiteralControl As New HtmlGenericControl("SCRIPT")
            ' The app value is escaped so it cannot end the single-quoted JavaScript string.
            LiteralControl.InnerHtml = "window.location.href = 'default.aspx?app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app")) & "&page=1&forzato=true'"
            Controls.Add(LiteralControl)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
