' Builds two popup windows for the desktop user control from database data, rendering them as
' server-side tables. The icon-management window reads the selected tab's description. It then
' fills one scroll table with the icons already on that tab and another with the applications not
' yet on it; each row has an AJAX button that removes or adds the icon. The notification-info
' window fills its body through a helper and registers keyboard handlers whose list names match
' the ones its close script deactivates. Both methods open their own ODBC connection, log any
' exception instead of rethrowing it, and close the connection in Finally.
Imports PWNET
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Global.PWNET
    Partial Public Class Desktop
        Inherits System.Web.UI.UserControl

        ''' <summary>
        ''' Translated labels keyed by label id; every lookup below tests ContainsKey and shows the
        ''' key itself when no translation exists. It must be assigned before either method runs,
        ''' otherwise the first ContainsKey throws and the Catch only logs it.
        ''' </summary>
        Private LanguageTORVOVEL As Collections.Generic.Dictionary(Of String, String)

        ''' <summary>
        ''' TabSelezionato drives both queries; an unknown tab key leaves the header description and
        ''' icon empty and, because no icons match, lists every application as available.
        ''' </summary>
        Private Sub CreaWindowGestioneIcone()
            Dim cn As New System.Data.Odbc.OdbcConnection
            Try
                cn.ConnectionString = Me.Login.DBString
                cn.Open()

                Dim w As WebWindow.WebWindow
                Dim t As Table
                Dim r As TableRow
                Dim c As TableCell
                Dim h As TableHeaderCell
                Dim sScript As String
                Dim w1 As Table
                Dim w2 As Table
                Dim w1r1 As TableRow
                Dim w1c1 As TableCell
                Dim w1c2 As TableCell
                Dim sCmd As String
                ' If several rows share the key, the read loop keeps the last one; with no row the
                ' three values stay empty strings.
                sCmd = "SELECT DESCRIZIONE,DESCRIZIONELUNGA,ICONA " & _
                       "FROM pw_dashboard_tab " & _
                       "WHERE CHIAVE=?"
                sCmd &= ";"
                Dim cmdDashTab As New System.Data.Odbc.OdbcCommand(sCmd, cn)
                ' Appending an empty string turns a Nothing tab key into "" so the parameter
                ' always carries a string; ODBC binds parameters by position to the ?, so the name
                ' is only a label.
                cmdDashTab.Parameters.AddWithValue("@CHIAVE", TabSelezionato & "")
                Dim rdTabSelezionato As System.Data.Odbc.OdbcDataReader = cmdDashTab.ExecuteReader()
                Dim TabSelezionata_Descrizione As String = ""
                Dim TabSelezionata_DescrizioneLunga As String = ""
                Dim Icona As String = ""
                While rdTabSelezionato.Read
                    TabSelezionata_Descrizione = rdTabSelezionato("DESCRIZIONE")
                    TabSelezionata_DescrizioneLunga = rdTabSelezionato("DESCRIZIONELUNGA")
                    Icona = rdTabSelezionato("ICONA")
                End While
                rdTabSelezionato.Close()

                'Crea la prima tabella delle spiegazioni e aggiungi alla window
                w1 = New Table
                w1.CssClass = "WhiteTable"

                w1r1 = New TableRow
                w1c1 = New TableCell
                w1c1.Width = Unit.Pixel(60)
                Dim hgc As New HtmlControls.HtmlGenericControl("DIV")
                ' The ICONA column is used directly as the CSS class of the header icon DIV.
                hgc.Attributes.Add("class", Icona)
                w1c1.Controls.Add(hgc)
                w1r1.Cells.Add(w1c1)
                w1c2 = New TableCell
                w1c2.CssClass = "BlueCell"
                ' The text is set as markup, so the <BR> tags become line breaks between the short
                ' and long descriptions.
                w1c2.Text = TabSelezionata_Descrizione & "<BR>" & TabSelezionata_DescrizioneLunga & "<BR><BR>"
                If LanguageTORVOVEL.ContainsKey("possibilegestireiconeattualieaggiungerenuovi") Then
                    w1c2.Text &= LanguageTORVOVEL.Item("possibilegestireiconeattualieaggiungerenuovi")
                Else
                    w1c2.Text &= "possibilegestireiconeattualieaggiungerenuovi"
                End If

                w1r1.Cells.Add(w1c2)
                w1.Rows.Add(w1r1)
                'Divisori in mezzo spazio
                w2 = New Table
                w2.Width = Unit.Percentage(100)
                w2.CellSpacing = 0
                w2.CellPadding = 0
                r = New TableRow
                'Icone inserite
                c = New TableCell
                c.Width = Unit.Percentage(50)
                ' st will list the icons already on the tab and st2 the remaining applications;
                ' both are placed in w2 now, and their Header and Body are assigned later in this
                ' method.
                Dim st As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerScrollIcone", 300, True, 600)
                c.Controls.Add(st)
                r.Cells.Add(c)
                'Icone non inserite
                c = New TableCell
                c.Width = Unit.Percentage(50)
                Dim st2 As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerScrollDisponibili", 300, True, 600)
                c.Controls.Add(st2)
                r.Cells.Add(c)
                w2.Rows.Add(r)

                'Aggiorna window
                w = New WebWindow.WebWindow(Me.Login, "windowgestioneicone", True, Request("container2"))
                If LanguageTORVOVEL.ContainsKey("gestioneicone") Then
                    w.Title = LanguageTORVOVEL.Item("gestioneicone")
                Else
                    w.Title = "gestioneicone"
                End If
                w.Height = 400
                w.Width = 1000
                w.Controls.Add(w1)
                w.Controls.Add(w2)
                ' On close, the dashboard is reloaded into container1 so any icons added or
                ' removed while the window was open are shown.
                sScript = "AjaxExecute('app=pwnetdesktop"
                sScript &= "&azione=showdashboard"
                'Generazione URL
                Me.GeneraUrl(sScript)
                ' For container1 = "c1" the script ends as ...','c1','POST'); with the container
                ' name JavaScript-escaped inside the quoted argument.
                sScript &= "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
                w.OnCloseWindow = sScript
                ' The window is attached before its grids are filled, so if a later step throws,
                ' the Catch logs the error and the partly built window stays in the control tree.
                Me.Controls.Add(w)

                t = New Table
                t.CssClass = "CoolGrid"
                t.CellPadding = 0
                t.CellSpacing = 0

                r = New TableRow
                r.CssClass = "HeaderRow"
                h = New TableHeaderCell
                h.Width = Unit.Percentage(100)
                If LanguageTORVOVEL.ContainsKey("iconeinserite") Then
                    h.Text = LanguageTORVOVEL.Item("iconeinserite")
                Else
                    h.Text = "iconeinserite"
                End If
                r.Cells.Add(h)

                t.Rows.Add(r)
                st.Header = t

                Dim w2t As Table
                w2t = New Table
                w2t.CssClass = "TabellaAnnidata"
                w2t.CellPadding = 0
                w2t.CellSpacing = 0
                'Qui ci sono le icone
                sCmd = "SELECT CHIAVE,PROGRAMMA FROM pw_dashboard_icon WHERE CHIAVETAB=? ORDER BY ORDINE"
                sCmd &= ";"
                Dim da As New System.Data.Odbc.OdbcDataAdapter(sCmd, cn)
                da.SelectCommand.Parameters.AddWithValue("@CHIAVETAB", TabSelezionato & "")
                Dim dt As New DataTable
                da.Fill(dt)
                Dim en As System.Collections.IEnumerator
                en = dt.Rows.GetEnumerator
                Dim Programmi As String = ""
                While en.MoveNext
                    ' Programmi is extended before the blank-application check below, so a program
                    ' whose module cannot be resolved is still excluded from the available list.
                    ' For PROGRAMMA values AB and ABC it becomes "AB,ABC,".
                    Programmi &= en.Current("PROGRAMMA") & ","
                    Dim ModuloApplicazione As TelnoVan.TelnoVan.ModuloApplicazione = Me.Utility.RecuperaModuloApplicazione(cn, Nothing, en.Current("PROGRAMMA"), "")
                    'CONTROllO, FORSE VUOTO FUNZIONE NON CHIAMATA...
                    If (ModuloApplicazione.Applicazione & "").Trim = "" Then
                        Continue While
                    End If
                    'Almeno la prima riga è standard, sopratutto da un ritorno dietro...
                    r = New TableRow
                    c = New TableCell
                    r = New TableRow
                    c = New TableCell
                    r.CssClass = "RigaPrincipale"
                    c.CssClass = "CellaPrincipale"

                    Dim w3t As Table
                    Dim w3r1 As TableRow
                    Dim w3c1 As TableCell
                    Dim w3c2 As TableCell
                    Dim w3c3 As TableCell
                    Dim imgCancella As HtmlControls.HtmlInputButton
                    w3t = New Table
                    w3t.Width = Unit.Percentage(100)
                    w3t.CellSpacing = 0
                    w3t.CellPadding = 0

                    w3r1 = New TableRow

                    w3c1 = New TableCell
                    w3c1.Width = Unit.Percentage(10)
                    w3c1.VerticalAlign = VerticalAlign.Middle
                    hgc = New HtmlControls.HtmlGenericControl("DIV")
                    ' Modules without their own icon class fall back to the generic "IconDiv
                    ' TORVOVEL" class.
                    If ModuloApplicazione.Icona & "" = "" Then
                        hgc.Attributes.Add("Class", "IconDiv TORVOVEL")
                    Else
                        hgc.Attributes.Add("class", "IconDiv " & ModuloApplicazione.Icona)
                    End If
                    w3c1.Controls.Add(hgc)
                    w3r1.Cells.Add(w3c1)

                    w3c2 = New TableCell
                    w3c2.Width = Unit.Percentage(85)
                    w3c2.HorizontalAlign = HorizontalAlign.Left
                    w3c2.Text = ModuloApplicazione.Descrizione
                    w3r1.Cells.Add(w3c2)

                    w3c3 = New TableCell
                    w3c3.Width = Unit.Percentage(5)
                    w3c3.HorizontalAlign = HorizontalAlign.Center
                    imgCancella = New HtmlControls.HtmlInputButton
                    imgCancella.Attributes.Add("class", "ButtonDelete")
                    ' The delete request carries the icon's CHIAVE and the current tab and targets
                    ' container2 with the window id, so the response is aimed at this same window.
                    sScript = "AjaxExecute('app=pwnetdesktop"
                    sScript &= "&azione=eliminaicona"
                    'Generazione URL
                    Me.GeneraUrl(sScript)
                    sScript &= "&chiave=" & en.Current("CHIAVE")
                    sScript &= "&tabselezionato=" & HttpUtility.JavaScriptStringEncode(TabSelezionato)
                    sScript &= "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowgestioneicone');"
                    imgCancella.Attributes.Add("onclick", sScript)
                    w3c3.Controls.Add(imgCancella)
                    w3r1.Cells.Add(w3c3)

                    w3t.Rows.Add(w3r1)
                    c.Controls.Add(w3t)

                    r.Cells.Add(c)
                    w2t.Rows.Add(r)

                End While
                st.Body = w2t

                'Icone non inserite
                t = New Table
                t.CssClass = "CoolGrid"
                t.CellPadding = 0
                t.CellSpacing = 0
                r = New TableRow
                r.CssClass = "HeaderRow"
                h = New TableHeaderCell
                h.Width = Unit.Percentage(100)
                If LanguageTORVOVEL.ContainsKey("iconedisponibili") Then
                    h.Text = LanguageTORVOVEL.Item("iconedisponibili")
                Else
                    h.Text = "iconedisponibili"
                End If
                r.Cells.Add(h)
                t.Rows.Add(r)
                st2.Header = t

                Dim w4t As Table
                w4t = New Table
                w4t.CssClass = "TabellaAnnidata"
                w4t.CellPadding = 0
                w4t.CellSpacing = 0
                Dim il As ArrayList
                ' Every application is a candidate; the test on Programmi keeps only those not
                ' already on the tab.
                il = Utility.GetApplication(Nothing, Nothing)
                Dim iApplicazione As TelnoVan.TelnoVan.ModuloApplicazione
                ' With Programmi = "AB,ABC,", application A searches ",A," in ",AB,ABC," and is
                ' listed, while AB finds ",AB," and is skipped.
                For Each iApplicazione In il

                    ' This is an exact match on the comma-joined list. An application is hidden
                    ' only when its whole code appears as an entry in Programmi.
                    If ("," & Programmi).IndexOf("," & iApplicazione.Applicazione & ",") = -1 Then

                        'Almeno la prima riga è standard, sopratutto da un ritorno dietro...
                        r = New TableRow
                        c = New TableCell
                        r = New TableRow
                        c = New TableCell
                        r.CssClass = "RigaPrincipale"
                        c.CssClass = "CellaPrincipale"

                        Dim w3t As Table
                        Dim w3r1 As TableRow

                        Dim w3c1 As TableCell
                        Dim w3c2 As TableCell
                        Dim w3c3 As TableCell
                        Dim imgAggiungi As HtmlControls.HtmlInputButton
                        w3t = New Table
                        w3t.Width = Unit.Percentage(100)
                        w3t.CellSpacing = 0
                        w3t.CellPadding = 0

                        w3r1 = New TableRow

                        w3c1 = New TableCell
                        w3c1.Width = Unit.Percentage(10)
                        w3c1.VerticalAlign = VerticalAlign.Middle
                        hgc = New HtmlControls.HtmlGenericControl("DIV")
                        If iApplicazione.Icona & "" = "" Then
                            hgc.Attributes.Add("Class", "IconDiv TORVOVEL")
                        Else
                            hgc.Attributes.Add("class", "IconDiv " & iApplicazione.Icona)
                        End If
                        w3c1.Controls.Add(hgc)
                        w3r1.Cells.Add(w3c1)

                        w3c2 = New TableCell
                        w3c2.Width = Unit.Percentage(85)
                        w3c2.HorizontalAlign = HorizontalAlign.Left
                        w3c2.Text = iApplicazione.Descrizione
                        w3r1.Cells.Add(w3c2)

                        w3c3 = New TableCell
                        w3c3.Width = Unit.Percentage(5)
                        w3c3.HorizontalAlign = HorizontalAlign.Center
                        imgAggiungi = New HtmlControls.HtmlInputButton
                        imgAggiungi.Attributes.Add("class", "ButtonAdd")
                        ' The add request passes the application code as programma together with
                        ' the current tab, and targets the same window as the delete buttons.
                        sScript = "AjaxExecute('app=pwnetdesktop"
                        sScript &= "&azione=aggiungiicona"
                        'Generazione URL
                        Me.GeneraUrl(sScript)
                        sScript &= "&programma=" & iApplicazione.Applicazione
                        sScript &= "&tabselezionato=" & HttpUtility.JavaScriptStringEncode(TabSelezionato)
                        sScript &= "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowgestioneicone');"
                        imgAggiungi.Attributes.Add("onclick", sScript)
                        w3c3.Controls.Add(imgAggiungi)
                        w3r1.Cells.Add(w3c3)

                        w3t.Rows.Add(w3r1)
                        c.Controls.Add(w3t)

                        r.Cells.Add(c)
                        w4t.Rows.Add(r)

                    End If

                Next
                st2.Body = w4t

                ' Closing here covers the success path; Finally closes the connection again only
                ' if it is still open, which covers the exception path.
                cn.Close()
            Catch ex As Exception
                ' The exception is logged with the current user and not rethrown, so the caller
                ' continues with whatever controls were already added.
                Utility.LogRecord(ex, Me.Login.Utente)
            Finally
                If cn.State <> ConnectionState.Closed Then
                    cn.Close()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Builds the notification-info window; the body table comes from
        ''' GeneraWindoWInfoNotifica_Tabella, and this method adds the title, the close behaviour
        ''' and the keyboard bindings.
        ''' </summary>
        Private Sub GeneraWindoWInfoNotifica()
            Dim cn As New System.Data.Odbc.OdbcConnection
            Try
                ' This window reads from the DBAziendaString database, not from the DBString one
                ' used for the dashboard icons.
                cn.ConnectionString = Me.Login.DBAziendaString
                cn.Open()

                Dim w As WebWindow.WebWindow
                w = New WebWindow.WebWindow(Me.Login, "windowinfonotifica", True, Request("container2"))
                w.Width = 900
                w.Height = 400

                ' The title is set only for the infonotifica action; for any other action the
                ' window keeps the title WebWindow gives it by default.
                If (Request("azione") & "").Trim = "infonotifica" Then
                    If LanguageTORVOVEL.ContainsKey("infonotifica") Then
                        w.Title = LanguageTORVOVEL.Item("infonotifica")
                    Else
                        w.Title = "infonotifica"
                    End If
                End If

                ' The helper receives the window and the open connection, so it must run before cn
                ' is closed below.
                GeneraWindoWInfoNotifica_Tabella(w, cn)
                Dim sScript As String

                sScript = "AjaxExecute('app=pwnetdesktop"
                sScript &= "&container1=" & HttpUtility.JavaScriptStringEncode(Request("container1"))
                sScript &= "&container2=" & HttpUtility.JavaScriptStringEncode(Request("container2"))
                sScript &= "&azione=bloccoricerca"
                ' The literal is closed and reopened around a client-side expression, so the
                ' search text is read from the element ClientID_FindNotifica when the window
                ' closes, not when it is built. The result reads
                ' ...&cercanotifica='+encodeURIComponent($('x_FindNotifica').value)+''.
                sScript &= "&cercanotifica='+encodeURIComponent($('" & Me.ClientID & "_FindNotifica').value)+'"
                sScript &= "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

                ' When the window was opened from the all-notifications list, closing it also
                ' reloads that list into container2 with the filter it had before.
                If (Request("windowprovenienza") & "").Trim = "windowallnotifications" Then
                    sScript &= "AjaxExecute('app=pwnetdesktop"
                    sScript &= "&container1=" & HttpUtility.JavaScriptStringEncode(Request("container1"))
                    sScript &= "&container2=" & HttpUtility.JavaScriptStringEncode(Request("container2"))
                    sScript &= "&azione=viewallnotifications"
                    sScript &= "&cercanotificaview=" & HttpUtility.JavaScriptStringEncode(Request("cercanotificaview"))
                    sScript &= "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                End If

                ' The deactivated list names match the ones given to the two KeyboardManager
                ' instances below, and these calls run before the refresh requests.
                w.OnCloseWindow = "DeActivateActionKeyList('windowinfonotifica');DeActivateFunctionKeyList('toolwindowinfonotifica');" & sScript
                Me.Controls.Add(w)

                Dim KeyFun As ControlliGrafici.KeyboardManager
                Dim KeyAct As ControlliGrafici.KeyboardManager
                Dim KeyAct2 As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
                Dim KeyFun2 As ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
                ' Enter is bound to the control's ButtonConferma element while the
                ' windowinfonotifica action list is active.
                KeyAct2.EnterKey = Me.ClientID & "_ButtonConferma"
                KeyAct = New ControlliGrafici.KeyboardManager(Me.Login, KeyAct2, "windowinfonotifica")
                Me.Controls.Add(KeyAct)
                ' KeyFun2 is passed with its default structure values, so the function-key list
                ' registers no specific buttons here.
                KeyFun = New ControlliGrafici.KeyboardManager(Me.Login, KeyFun2, "toolwindowinfonotifica")
                Me.Controls.Add(KeyFun)

                cn.Close()
            Catch ex As Exception
                Utility.LogRecord(ex, Me.Login.Utente)
            Finally
                If cn.State <> ConnectionState.Closed Then
                    cn.Close()
                End If
            End Try
        End Sub


    End Class
End Namespace
