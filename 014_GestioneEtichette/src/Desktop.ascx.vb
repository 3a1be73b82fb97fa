' Renders a menu panel in two requests. The first request has no "azione" value, so
' GeneraContainer adds three empty divs and a script that passes AjaxExecute a query string
' containing azione=caricatabella and the div client IDs. A request that carries
' azione=caricatabella makes Page_Load call StampaTabella, which builds a fieldset of navigation
' icons. Page_Load fills the login, utility and dictionary fields before either branch runs, and
' both branches depend on them.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports ControlliGrafici
Imports System.Net.Mail

Public Class Desktop
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"
    ''' <summary>
    ''' Read from the "PWLOGIN" session entry. It is passed to the utility and the icons, and
    ''' Login.Utente is used when logging errors.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Maps keys to display text. StampaTabella uses the key itself wherever an entry is missing.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    Dim ListaFunzioni As Dictionary(Of String, String)
    Dim ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Values are parsed with Boolean.Parse, so text other than "True" or "False" throws. The catch
    ''' in StampaTabella then logs it, and the table is not added.
    ''' </summary>
    Dim ListaModuli As Dictionary(Of String, String)
#End Region

#Region "PageLoad"
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' A fixed ID keeps ClientID stable, so the "_Container" IDs built in GeneraContainer match
        ' the divs it renders.
        Me.ID = "Desktop"
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            ' All dictionaries load before the branch. An exception here is logged under "PWNET"
            ' rather than the user name, and neither view is rendered.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneEtichette\Dictionary"), "application")
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            ListaModuli = Utility.GetUserModules(Request("app"), True, False)
            ' A missing "azione" becomes an empty string and falls through to GeneraContainer. The
            ' comparison is case-sensitive.
            If (If(Request("azione"), "")) = "caricatabella" Then
                StampaTabella()
            Else
                GeneraContainer()
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
#End Region

#Region "GeneraContainer"
    ''' <summary>
    ''' Adds the three divs first, so their client IDs exist when the script names them as targets.
    ''' </summary>
    Private Sub GeneraContainer()
        Try
            Dim div As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")

            div.ID = "Container1"
            Me.Controls.Add(div)

            div = New HtmlControls.HtmlGenericControl("DIV")
            div.ID = "Container2"
            Me.Controls.Add(div)

            div = New HtmlControls.HtmlGenericControl("DIV")
            div.ID = "Container3"
            Me.Controls.Add(div)

            ' Produces, for example,
            ' "app=A&page=2&azione=caricatabella&container1=<ClientID>_Container1&container2=…&container3=…".
            Dim MyValue As String = "app=" & Request("app")
            MyValue = MyValue & "&page=" & Request("page")
            MyValue = MyValue & "&azione=caricatabella"
            MyValue = MyValue & "&container1=" & Me.ClientID & "_Container1"
            MyValue = MyValue & "&container2=" & Me.ClientID & "_Container2"
            MyValue = MyValue & "&container3=" & Me.ClientID & "_Container3"

            Dim script As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")
            ' JavaScriptStringEncode escapes quotes, so each value stays inside its single-quoted
            ' JavaScript literal. Container1 is passed as the target element.
            script.InnerHtml = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(MyValue) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Me.ClientID & "_Container1") & "','POST');"
            Me.Controls.Add(script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "StampaTabella"
    Private Sub StampaTabella()
        Try
            Dim tabellaprincipale As New WebControls.Table
            tabellaprincipale.CssClass = "Desktop"
            Dim UrlPage As String = ""
            Dim riga1 As New WebControls.TableRow
            Dim cella11 As New WebControls.TableCell
            Dim fieldset As New HtmlControls.HtmlGenericControl("FieldSet")
            Dim legend As New HtmlControls.HtmlGenericControl("Legend")
            ' Labels use the localized text when present and the raw key otherwise. The same
            ' fallback is repeated for every icon.
            If Language.ContainsKey("gestioneetichette") Then
                legend.InnerText = Language("gestioneetichette")
            Else
                legend.InnerText = "gestioneetichette"
            End If
            fieldset.Controls.Add(legend)

            If Language.ContainsKey("ricercaetichette") Then
                UrlPage = Language("ricercaetichette")
            Else
                UrlPage = "ricercaetichette"
            End If
            ' This icon, which goes to page 1, is added unconditionally. The icons for page 5 and
            ' page 6 depend on module flags.
            Dim menuitem As New ControlliGrafici.Icon(Login, UrlPage, "window.location.href = 'default.aspx?app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app")) & "&page=1'", "FolderBlue")
            fieldset.Controls.Add(menuitem)

            ' AndAlso skips Boolean.Parse when the key is absent, so a missing module hides its
            ' icon instead of throwing.
            If ListaModuli.ContainsKey("ETICHDASTAMP") AndAlso Boolean.Parse(ListaModuli("ETICHDASTAMP")) Then
                If Language.ContainsKey("ricercarighedastampare") Then
                    UrlPage = Language("ricercarighedastampare")
                Else
                    UrlPage = "ricercarighedastampare"
                End If
                menuitem = New ControlliGrafici.Icon(Login, UrlPage, "window.location.href='default.aspx?app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app")) & "&page=5'", "FolderBlue")
                fieldset.Controls.Add(menuitem)
            End If

            If ListaModuli.ContainsKey("CONFETICH") AndAlso Boolean.Parse(ListaModuli("CONFETICH")) Then
                If Language.ContainsKey("confetichette") Then
                    UrlPage = Language("confetichette")
                Else
                    UrlPage = "confetichette"
                End If
                menuitem = New ControlliGrafici.Icon(Login, UrlPage, "window.location.href = 'default.aspx?app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app")) & "&page=6'", "FolderBlue")
                fieldset.Controls.Add(menuitem)
            End If

            cella11.Controls.Add(fieldset)
            riga1.Cells.Add(cella11)
            tabellaprincipale.Rows.Add(riga1)
            ' The whole menu sits in one cell of a single-row table with CSS class "Desktop".
            Me.Controls.Add(tabellaprincipale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region


End Class
