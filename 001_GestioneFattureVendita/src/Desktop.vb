' Renders the sales-invoice management desktop as a user control, in two requests. A request
' without "azione" gets only an empty container DIV and a script that calls AjaxExecute to POST
' back with azione=showdesktop into that DIV. On that second request the session's invoice record
' locks are released and CreazioneDesktop builds a table of fieldsets holding navigation icons.
' Labels come from the Language dictionary. Which sections appear depends on text flags in the
' function, parameter and module lists that InizializzaValori loads, so Page_Load runs it before
' CreazioneDesktop. Each stage catches and logs its own errors instead of letting them reach the
' page.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Public Class Desktop
    Inherits System.Web.UI.UserControl

    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label translations keyed by code; every lookup in CreazioneDesktop falls back to showing the
    ''' key itself when no translation exists.
    ''' </summary>
    Dim Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Filled by InizializzaValori; CreazioneDesktop parses these values with Boolean.Parse, so any
    ''' flag that gates a section must read True or False in any letter case.
    ''' </summary>
    Dim ListaFunzioni As Generic.Dictionary(Of String, String)
    Dim ListaParametri As Generic.Dictionary(Of String, String)
    Dim ListaModuli As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Read from the session in Page_Load; supplies the language, icons, session ID and user name
    ''' used for logging.
    ''' </summary>
    Dim Login As StrutturaLogin

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' A fixed ID keeps ClientID predictable, and Page_Load builds the AJAX container id from
        ' it.
        Me.ID = "Desktop"
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' These two steps run outside the Try, so their failures are not logged here.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")

            InizializzaValori()
            ' Appending "" turns a missing parameter into "", so any non-empty azione value, not
            ' only showdesktop, takes the Else branch.
            Dim Azione As String = Request("azione") & ""
            If Azione = "" Then
                Dim idDestinazione As New HtmlGenericControl("DIV")
                idDestinazione.ID = "ContainerDesktop"
                Me.Controls.Add(idDestinazione)

                Dim jscript As New HtmlGenericControl("SCRIPT")
                Dim ParStringa As String = "app=" & ParametroApp()
                ParStringa &= "&page=1"
                ParStringa &= "&azione=showdesktop"
                ' If ClientID is "Desktop", container becomes "Desktop_ContainerDesktop", the same
                ' id passed as AjaxExecute's target, so the response lands in the DIV added above.
                ParStringa &= "&container=" & Me.ClientID & "_" & idDestinazione.ID
                jscript.InnerHtml = "AjaxExecute('" & ParStringa & "','" & Me.ClientID & "_" & idDestinazione.ID & "','POST')"
                Me.Controls.Add(jscript)
            Else
                ' Locks are released before drawing, so records held for this session are freed
                ' every time the desktop is shown.
                Dim ff As New PWKernel.FunzioniFattureVendita(Login)
                'Sblocca righe in transito
                ff.SbloccaRecordFattureInTransito(False, "SessionID")

                'Sblocca record fattura
                ff.SbloccaRecordFattureVendita(False, Login.SessionID)
                CreazioneDesktop()
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Function ParametroApp() As String
        ' The value ends up inside a URL inside a single-quoted script string, so it is
        ' URL-encoded first and then escaped for JavaScript; "a b" becomes "a+b".
        Return HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(Request("app") & "") & "")
    End Function

    Private Sub InizializzaValori()
        Try
            'Load configuration
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            ListaModuli = Utility.GetUserModules(Request("app"), True, False)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub CreazioneDesktop()
        Try
            Dim jScript As New HtmlGenericControl("SCRIPT")
            ' Added before the table, so if a later step throws the page keeps only this script.
            jScript.InnerHtml = Utility.CreaScriptAggirnaTab("Fatt Vendita", "Gestione Fatture Vendita", "")
            Me.Controls.Add(jScript)

            Dim wTable As New Table
            wTable.CssClass = "Desktop"

            Dim Parola As String = ""
            Dim wRow As New TableRow
            Dim wCell As New TableCell

            Dim wFieldSet As New HtmlGenericControl("FieldSet")
            Dim wLegend As New HtmlGenericControl("Legend")
            ' Same lookup pattern for every legend and icon label: the translation when present,
            ' otherwise the raw key.
            If Language.ContainsKey("GestioneFattureVendita") Then
                wLegend.InnerText = Language("GestioneFattureVendita")
            Else
                wLegend.InnerText = "GestioneFattureVendita"
            End If
            wFieldSet.Controls.Add(wLegend)

            If Language.ContainsKey("gestionefatture") Then
                Parola = Language("gestionefatture")
            Else
                Parola = "gestionefatture"
            End If
            Dim Icon As New ControlliGrafici.Icon(Login, Parola, "window.location.href = 'default.aspx?app=" & ParametroApp() & "&page=5'", Login.Icona)
            wFieldSet.Controls.Add(Icon)

            ' The flag must be present and True in both the parameters and the functions. A
            ' missing key short-circuits to False, but an empty value reaches Boolean.Parse as ""
            ' and throws, which ends the whole build.
            Dim GestisciFatture As Boolean = (ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso _
                                              Boolean.Parse(ListaParametri("GESTISCIFATTURE") & "") AndAlso _
                                              ListaFunzioni.ContainsKey("GESTISCIFATTURE") AndAlso _
                                              Boolean.Parse(ListaFunzioni("GESTISCIFATTURE") & ""))
            If GestisciFatture Then
                If Language.ContainsKey("gestionerighesospesefatture") Then
                    Parola = Language("gestionerighesospesefatture")
                Else
                    Parola = "gestionerighesospesefatture"
                End If
                ' Page 2 is the only link that uses Login.IconaArgo instead of Login.Icona.
                Icon = New ControlliGrafici.Icon(Login, Parola, "window.location.href = 'default.aspx?app=" & ParametroApp() & "&page=2'", Login.IconaArgo)
                wFieldSet.Controls.Add(Icon)
            End If

            If Language.ContainsKey("ricercarighefattura") Then
                Parola = Language("ricercarighefattura")
            Else
                Parola = "ricercarighefattura"
            End If
            Icon = New ControlliGrafici.Icon(Login, Parola, "window.location.href='default.aspx?app=" & ParametroApp() & "&page=7'", Login.Icona)
            wFieldSet.Controls.Add(Icon)

            wCell.Controls.Add(wFieldSet)
            wRow.Cells.Add(wCell)
            wTable.Rows.Add(wRow)

            ' Unlike the check above, an empty value is tested before parsing here, so it simply
            ' hides the prefatture row.
            If ListaFunzioni.ContainsKey("GESTISCIPREFATTURE") AndAlso
                ListaFunzioni("GESTISCIPREFATTURE") <> "" AndAlso
                Boolean.Parse(ListaFunzioni("GESTISCIPREFATTURE")) Then
                wRow = New TableRow
                wCell = New TableCell

                wFieldSet = New HtmlGenericControl("FieldSet")
                wLegend = New HtmlGenericControl("Legend")
                If Language.ContainsKey("gestioneprefatture") Then
                    wLegend.InnerText = Language("gestioneprefatture")
                Else
                    wLegend.InnerText = "gestioneprefatture"
                End If
                wFieldSet.Controls.Add(wLegend)

                If Language.ContainsKey("prefatture") Then
                    Parola = Language("prefatture")
                Else
                    Parola = "prefatture"
                End If
                ' Reuses the same pages 5 and 7 as the invoice row, told apart only by
                ' sezione=prefatture.
                Icon = New ControlliGrafici.Icon(Login, Parola, "window.location.href = 'default.aspx?app=" & ParametroApp() & "&page=5&sezione=prefatture'", Login.Icona)
                wFieldSet.Controls.Add(Icon)

                If Language.ContainsKey("ricercarigheprefattura") Then
                    Parola = Language("ricercarigheprefattura")
                Else
                    Parola = "ricercarigheprefattura"
                End If
                Icon = New ControlliGrafici.Icon(Login, Parola, "window.location.href='default.aspx?app=" & ParametroApp() & "&page=7&sezione=prefatture'", Login.Icona)
                wFieldSet.Controls.Add(Icon)

                wCell.Controls.Add(wFieldSet)
                wRow.Cells.Add(wCell)
                wTable.Rows.Add(wRow)
            End If

            ' No empty-value check: the module value must parse as a Boolean or the build stops in
            ' the catch.
            If ListaModuli.ContainsKey("FATTUREPROFORMA") AndAlso Boolean.Parse(ListaModuli("FATTUREPROFORMA")) Then
                wRow = New TableRow
                wCell = New TableCell

                wFieldSet = New HtmlGenericControl("FieldSet")
                wLegend = New HtmlGenericControl("Legend")
                If Language.ContainsKey("gestionefattureproforma") Then
                    wLegend.InnerText = Language("gestionefattureproforma")
                Else
                    wLegend.InnerText = "gestionefattureproforma"
                End If
                wFieldSet.Controls.Add(wLegend)

                If Language.ContainsKey("fattureproforma") Then
                    Parola = Language("fattureproforma")
                Else
                    Parola = "fattureproforma"
                End If
                Icon = New ControlliGrafici.Icon(Login, Parola, "window.location.href='default.aspx?app=" & ParametroApp() & "&page=8'", Login.Icona)
                wFieldSet.Controls.Add(Icon)

                If Language.ContainsKey("ricercarighefattureproforma") Then
                    Parola = Language("ricercarighefattureproforma")
                Else
                    Parola = "ricercarighefattureproforma"
                End If
                Icon = New ControlliGrafici.Icon(Login, Parola, "window.location.href='default.aspx?app=" & ParametroApp() & "&page=11'", Login.Icona)
                wFieldSet.Controls.Add(Icon)

            End If
            wCell.Controls.Add(wFieldSet)
            wRow.Cells.Add(wCell)
            wTable.Rows.Add(wRow)


            ' The table joins the control only at the end, so an exception anywhere above leaves
            ' no table on the page.
            Me.Controls.Add(wTable)
        Catch ex As Exception
            ' Logs under the user's name, while Page_Load's own catch logs under "PWNET".
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
