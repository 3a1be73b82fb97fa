' Rebuilds the current request's list, filter and paging parameters into a query string and emits
' a script that reloads a table through AjaxExecute. VaiGestioneLavorazioni starts the URL with
' app, page, action and informazioni, then hands it to GeneraUrl to append the carried-over
' request values. The finished URL is placed inside a single-quoted JavaScript string literal,
' which is why every value is script-encoded.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWKernel.FuncProxy
Imports System.IO

Partial Public Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl


#Region "PRIVATE"

    ''' <summary>
    ''' Url is ByRef and is extended in place; the caller supplies the leading parameters.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String,
                          ByVal TabSel As Boolean)
        Try
            Url &= "&container1=" & ValoreScript(Request("container1"))
            Url &= "&container2=" & ValoreScript(Request("container2"))
            Url &= "&container3=" & ValoreScript(Request("container3"))
            ' The quotes close the surrounding JavaScript literal and splice in
            ' encodeURIComponent, so the browser URL-encodes the validated value at run time;
            ' origine=abc becomes '...&origine='+encodeURIComponent('abc')+'...'.
            Url &= "&origine='+encodeURIComponent('" & Utility.ValidateString(Request("origine") & "", TelnoVan.TelnoVan.MatchType.JavaScript) & "')+'"
            ' The tab parameter is carried over only when TabSel is True.
            If TabSel Then Url &= "&tab='+encodeURIComponent('" & Utility.ValidateString(Request("tab") & "", TelnoVan.TelnoVan.MatchType.JavaScript) & "')+'"
            Url &= "&cercacodicecommessa='+encodeURIComponent('" & Utility.ValidateString(Request("cercacodicecommessa") & "", TelnoVan.TelnoVan.MatchType.JavaScript) & "')+'"
            Url &= "&cercastazione='+encodeURIComponent('" & Utility.ValidateString(Request("cercastazione") & "", TelnoVan.TelnoVan.MatchType.JavaScript) & "')+'"
            Url &= "&cercadipendente='+encodeURIComponent('" & Utility.ValidateString(Request("cercadipendente") & "", TelnoVan.TelnoVan.MatchType.JavaScript) & "')+'"
            Url &= "&cercacentrodilavoro='+encodeURIComponent('" & Utility.ValidateString(Request("cercacentrodilavoro") & "", TelnoVan.TelnoVan.MatchType.JavaScript) & "')+'"
            Url &= "&cercadatada='+encodeURIComponent('" & Utility.ValidateString(Request("cercadatada") & "", TelnoVan.TelnoVan.MatchType.JavaScript) & "')+'"
            Url &= "&cercadataa='+encodeURIComponent('" & Utility.ValidateString(Request("cercadataa") & "", TelnoVan.TelnoVan.MatchType.JavaScript) & "')+'"
            Url &= "&actualpage=" & ValoreScript(Request("actualpage"))
            Url &= "&totalpage=" & ValoreScript(Request("totalpage"))
            Url &= "&orddettaglio=" & ValoreScript(Request("orddettaglio"))
            Url &= "&ordverso=" & ValoreScript(Request("ordverso"))
            Url &= "&tipireparto=" & ValoreScript(Request("tipireparto"))
        Catch ex As Exception
            ' On failure the exception is logged and swallowed, so the caller continues with
            ' whatever parameters were already appended.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Function ValoreScript(ByVal Valore As String) As String
        ' Appending an empty string turns a missing request value (Nothing) into an empty string
        ' before encoding.
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function

    Private Sub VaiGestioneLavorazioni(ByVal Informazioni As String)
        Try
            Dim sc As New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & ValoreScript(Request("app"))
            Url &= "&page=12"
            Url &= "&azione=caricatabella"
            Url &= "&informazioni=" & ValoreScript(Informazioni)
            GeneraUrl(Url, True)
            ' The URL and container1 both land inside single-quoted script arguments, and the
            ' reply is posted into container1.
            sc.InnerHtml = "AjaxExecute('" & Url & "','" & ValoreScript(Request("container1")) & "','POST');"
            Me.Controls.Add(sc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region

End Class
