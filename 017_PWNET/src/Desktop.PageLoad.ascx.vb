' Builds the notification desktop's markup for each AJAX request. Page_Init fixes the control id,
' and Page_Load reads the session login, the dictionary and the request parameters into shared
' fields. It then chooses a builder by the azione value. Each builder adds controls or SCRIPT
' elements that send the next AjaxExecute call, carrying the container ids forward.
' GeneraWindoAllNotifications_Tabella_Dati queries the user's unread notifications and turns them
' into the checkbox table that the toolbar scripts read by its TableNotify id.
Partial Public Class Desktop
    Inherits System.Web.UI.UserControl

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        ' A fixed ID keeps ClientID the same on every request, because the scripts built here
        ' concatenate ClientID into element ids such as ClientID & "_Container1".
        Me.ID = "Desktop"
    End Sub

    ''' <summary>Reads the request into the fields and runs the handler of Request("azione").</summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' These two lines run before the Try, so an exception here is not logged by the handler
        ' below.
        Login = CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            LanguagePWNET = Utility.GetDictionary(Login.Lingua, Server.MapPath("Dictionary"), "dictionary")
            ' An empty dictionary keeps the later ContainsKey lookups working, and each title then
            ' falls back to its raw key.
            If LanguagePWNET Is Nothing Then LanguagePWNET = New Dictionary(Of String, String)
            ' Both fields refer to the same dictionary object.
            LanguageTORVOVEL = LanguagePWNET
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
            ' After these assignments no field holds Nothing, so builders can compare them with ""
            ' directly.
            TabSelezionato = Request("tabselezionato") & ""
            ContainerDesktop = Request("containerdesktop") & ""
            ContainerWindowAggiungiIcona = Request("containerwindowaggiungiicona") & ""
            ModalitaDesktop = Request("modalitadesktop") & ""
            PartenzaSelezionata = Request("partenzaselezionata") & ""
            FineSelezionata = Request("fineselezionata") & ""
            TipoOggetto = Request("tipooggetto") & ""
            Widget = Request("widget") & ""
            Applicazione = Request("applicazione") & ""
            PaginaApplicazione = Request("paginaapplicazione") & ""
            ArgomentoTab = Request("argomentotab") & ""

            ' An azione value with no matching case adds nothing to the control.
            Select Case Request("azione") & ""
                Case ""
                    ' First load (Default.aspx): the containers, then showdashboard into the first two.
                    Dim C1 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
                    C1.ID = "Container1"
                    Me.Controls.Add(C1)
                    Dim C2 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
                    C2.ID = "Container2"
                    Me.Controls.Add(C2)
                    ' The postpone date's calendar (notification windows) opens in Container5.
                    Dim C5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
                    C5.ID = "Container5"
                    Me.Controls.Add(C5)
                    Dim S As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    ' The container ids are sent so that showdashboard knows where to render, and
                    ' its own response replaces Container1.
                    S.InnerHtml = "AjaxExecute('app=pwnetdesktop&azione=showdashboard&container1=" & ClientID & "_Container1&container2=" & ClientID & "_Container2','" & ClientID & "_Container1','POST');"
                    Me.Controls.Add(S)
                Case "showdashboard"
                    CreazioneDashBoard()
                Case "mostradesktop"
                    CreazioneDesktopTab()
                Case "bloccoricerca"
                    ColonnaDestra()
                Case "windowgestionetab"
                    CreaWindowGestioneTab("")
                Case "aggiungitab"
                    ' AggiungiTab runs first, and its return value is handed to the window
                    ' builder.
                    CreaWindowGestioneTab(AggiungiTab())
                Case "modificatab"
                    CreaWindowGestioneTab(ModificaTab())
                Case "eliminatab"
                    EliminaTab()
                    ' The tab is deleted before the window is rebuilt, so the window lists the
                    ' remaining tabs.
                    CreaWindowGestioneTab("")
                Case "aggiungiicona"
                    AggiungiIcona()
                    CreaWindowGestioneIcone()
                Case "eliminaicona"
                    EliminaIcona()
                    CreaWindowGestioneIcone()
                Case "scegliapplicazione"
                    CreaWindowScegliApplicazione()
                Case "salvaapplicazione"
                    ' The chosen item is placed on the grid in edit mode; salvadesktop stores it.
                    Dim S As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    Dim Url As String = "AjaxExecute('app=pwnetdesktop&azione=mostradesktop&modalitadesktop=modifica"
                    ' GeneraUrl appends container1 and container2 from the current request before
                    ' the desktop parameters.
                    GeneraUrl(Url)
                    S.InnerHtml = Url & "&tabselezionato=" & JsArg(TabSelezionato) & "&containerdesktop=" & JsArg(ContainerDesktop) & "&containerwindowaggiungiicona=" & JsArg(ContainerWindowAggiungiIcona)
                    S.InnerHtml &= "&tipooggetto=" & JsArg(TipoOggetto) & "&widget=" & JsArg(Widget) & "&applicazione=" & JsArg(Applicazione) & "&paginaapplicazione=" & JsArg(PaginaApplicazione)
                    ' The rebuilt desktop is rendered into ContainerDesktop.
                    S.InnerHtml &= "','" & JsArg(ContainerDesktop) & "','POST');"
                    Me.Controls.Add(S)
                Case "salvadesktop"
                    AggiungiWidget()
                    ' The pending selection is cleared after it is saved, so CreazioneDesktopTab
                    ' draws the desktop without it.
                    Applicazione = "" : Widget = "" : TipoOggetto = "" : PaginaApplicazione = ""
                    CreazioneDesktopTab()
                Case "eliminawidget"
                    EliminaWidget()
                    CreazioneDesktopTab()
                Case "infonotifica"
                    GeneraWindoWInfoNotifica()
                Case "segnacomeletto"
                    SegnaComeLetto()
                Case "rimanda"
                    Rimanda()
                Case "viewallnotifications"
                    GeneraWindoAllNotifications()
            End Select
        Catch ex As Exception
            ' The exception is logged and not rethrown, so the response holds whatever controls
            ' were added before the failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>Body of the all-notifications window: table TableNotify, one row per pending
    ''' notification of the user, a checkbox carrying "CHIAVE-PROGRAMMAORIGINE" in attribute notifica.</summary>
    Private Function GeneraWindoAllNotifications_Tabella_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection) As System.Web.UI.WebControls.Table
        Try
            Dim Table As New System.Web.UI.WebControls.Table
            Table.ID = "TableNotify"
            Table.CssClass = "TabellaAnnidata"
            Table.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            Table.CellSpacing = 0
            Table.CellPadding = 0
            ' ODBC binds the ? placeholders by position, so the parameters below must be added in
            ' this order: company, user, then the two LIKE values.
            Dim Sql As String = "SELECT CHIAVE,PROGRAMMAORIGINE,TITOLONOTIFICA,DESCNOTIFICA,DATAORANOTIFICA FROM vl_notifiche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND LETTO=0 AND UTENTENOTIFICA=?"
            Dim Cerca As String = (Request("cercanotificaview") & "").Trim
            ' For a search of "fattura", both added parameters become "%fattura%". An empty or
            ' blank search adds no filter.
            If Cerca <> "" Then Sql &= " AND (TITOLONOTIFICA LIKE ? OR DESCNOTIFICA LIKE ?)"
            ' ORDER BY is appended after the optional search clause so the SQL stays valid in both
            ' cases.
            Dim Cmd As New System.Data.Odbc.OdbcCommand(Sql & " ORDER BY DATAORANOTIFICA,PROGRAMMAORIGINE DESC", DBData)
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("UTENTENOTIFICA", Login.Utente & "")
            If Cerca <> "" Then
                Cmd.Parameters.AddWithValue("T", "%" & Cerca & "%")
                Cmd.Parameters.AddWithValue("D", "%" & Cerca & "%")
            End If
            Dim Dati As New DataTable
            Dim Adapter As New System.Data.Odbc.OdbcDataAdapter(Cmd)
            Adapter.Fill(Dati)
            ' windowprovenienza=windowallnotifications tells SegnaComeLetto and Rimanda, reached
            ' from the info window, to rebuild this list afterwards.
            Dim Info As String = "app=" & ValoreUrlScript(Request("app")) & "&page=" & ValoreUrlScript(Request("page")) & "&azione=infonotifica&provenienza=windowinfo&windowprovenienza=windowallnotifications&cercanotificaview=" & ValoreUrlScript(Request("cercanotificaview"))
            GeneraUrl(Info)
            For Each Riga As DataRow In Dati.Rows
                ' For CHIAVE 15 and PROGRAMMAORIGINE 3 this gives "15-3", the form SegnaComeLetto
                ' splits on "-".
                Dim Chiave As String = Riga("CHIAVE") & "-" & Riga("PROGRAMMAORIGINE")
                Dim Tr As New System.Web.UI.WebControls.TableRow
                Dim Td As New System.Web.UI.WebControls.TableCell
                Td.Width = System.Web.UI.WebControls.Unit.Percentage(5)
                Dim Check As New System.Web.UI.HtmlControls.HtmlInputCheckBox
                Check.Attributes.Add("notifica", Chiave)
                Td.Controls.Add(Check)
                Tr.Cells.Add(Td)
                ' Clicking the title or the date opens the info window for this single
                ' notification in container2.
                Dim Apri As String = "AjaxExecute('" & Info & "&combochiaveprog=" & ValoreUrlScript(Chiave) & "','" & ValoreScript(Request("container2")) & "','POST');"
                Td = New System.Web.UI.WebControls.TableCell
                Td.Width = System.Web.UI.WebControls.Unit.Percentage(75)
                Td.CssClass = "textTruncate"
                ' The title is HTML-encoded, and the trailing space keeps the cell from being
                ' empty.
                Td.Text = HttpUtility.HtmlEncode(Riga("TITOLONOTIFICA") & "") & "&nbsp;"
                Td.Attributes.Add("onclick", Apri)
                Tr.Cells.Add(Td)
                Td = New System.Web.UI.WebControls.TableCell
                Td.Width = System.Web.UI.WebControls.Unit.Percentage(20)
                ' A null date leaves the cell blank. Otherwise the date is formatted
                ' day/month/year with a 24-hour time.
                If Not IsDBNull(Riga("DATAORANOTIFICA")) Then Td.Text = CDate(Riga("DATAORANOTIFICA")).ToString("dd/MM/yyyy HH:mm")
                Td.Attributes.Add("onclick", Apri)
                Tr.Cells.Add(Td)
                Table.Rows.Add(Tr)
            Next
            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the caller receives Nothing and sets it as the scroll table body.
            Return Nothing
        End Try
    End Function

End Class
