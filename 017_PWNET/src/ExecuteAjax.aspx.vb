' Answers an AJAX request with one DIV of content that the request's "app" value picks: a user
' control, a script element, an error label, or the control named in an application page
' configuration. Page_Load builds the DIV and fills it. Page_PreRender then adds it to AjaxForm.
' The ExecuteAjaxResult field is the only state the two handlers share. The login object in
' Session("PWLOGIN") controls access, culture and language.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan
Imports System.Xml.Serialization
Imports WebWindow


Public Class ExecuteAjax
    Inherits System.Web.UI.Page


    Private Utility As TelnoVan.TelnoVan
    Private Language As Dictionary(Of String, String)
    Private ExecuteAjaxResult As HtmlGenericControl

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        Utility = New TelnoVan.TelnoVan(Session("PWLOGIN"))
        Try

            Response.Cache.SetCacheability(HttpCacheability.NoCache)
            ExecuteAjaxResult = New HtmlGenericControl("DIV")
            ExecuteAjaxResult.ID = "ExecuteAjaxResult"

            ' Appending "" turns a Nothing CultureInfo into an empty string, so the culture is
            ' only switched for a logged-in user with a non-blank culture name.
            If Not Session("PWLOGIN").IDLogin Is Nothing AndAlso (Session("PWLOGIN").CultureInfo & "").Trim <> "" Then
                Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture(Session("PWLOGIN").CultureInfo)
            End If

            ' Only the "login" app is served without a login. Any other request returns after
            ' logging, leaving the DIV empty for PreRender.
            If Session("PWLOGIN").IDLogin Is Nothing AndAlso String.Concat(Request("app"), "") <> "login" Then
                Utility.LogRecord("ExecuteAjax.Page_Load()", "Login non effettuato!", 2, "PWNET")
                Exit Sub
            End If

            ' A missing "app" parameter becomes "", which falls through to Case Else.
            Select Case String.Concat(Request("app"), "")
                Case "login"
                    ExecuteAjaxResult.Controls.Add(Me.Page.LoadControl("Login.ascx"))
                Case "headerbrowser"
                    ExecuteAjaxResult.Controls.Add(Me.Page.LoadControl("HeaderBrowser.ascx"))
                Case "onchangepopupricerca"
                    Dim script As New HtmlGenericControl("SCRIPT")
                    script.InnerHtml = String.Concat(Request("funzione"), "")
                    ExecuteAjaxResult.Controls.Add(script)
                Case "pwnetdesktop"
                    ExecuteAjaxResult.Controls.Add(Me.Page.LoadControl("Desktop.ascx"))
                ' These two cases, like "login", load Login.ascx.
                Case "controllamessaggiistantanei"
                    ExecuteAjaxResult.Controls.Add(Me.Page.LoadControl("Login.ascx"))
                Case "controllaavanzamentoprocessi"
                    ExecuteAjaxResult.Controls.Add(Me.Page.LoadControl("Login.ascx"))
                Case Else

                    ' The dictionary is loaded only for configured applications.
                    Language = Utility.GetDictionary(Session("PWLOGIN").Lingua, Server.MapPath("Dictionary"), "application")

                    Dim numeroPagina As Integer
                    ' A missing or empty "page" value defaults to page 1. A non-numeric value
                    ' makes Integer.Parse throw, which is logged below and leaves the DIV empty.
                    If Request("page") Is Nothing OrElse Request("page") = "" Then
                        numeroPagina = 1
                    Else
                        numeroPagina = Integer.Parse(Request("page"))
                    End If

                    Dim pagina As TelnoVan.TelnoVan.ApplicationPageConfiguration = Utility.GetApplicationPageConfiguration(Request("app"), numeroPagina)
                    ' A blank Applicazione is treated as a failed lookup. An error label is shown
                    ' instead of a control.
                    If String.Concat(pagina.Applicazione, "").Trim = "" Then

                        Dim etichetta As New Label
                        etichetta.CssClass = "LabelBlue"
                        etichetta.Text = "Error loading application!"
                        ExecuteAjaxResult.Controls.Add(etichetta)

                        Exit Sub
                    End If

                    ExecuteAjaxResult.Controls.Add(Me.Page.LoadControl(pagina.Ascx))
            End Select

        Catch ex As Exception
            ' Errors are logged, not rethrown, so the page still renders with whatever was added
            ' to the DIV.
            Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Runs after Load, so the DIV already holds everything Load put into it.
        AjaxForm.Controls.Add(ExecuteAjaxResult)
    End Sub

End Class
