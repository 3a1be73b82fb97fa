' Renders the production desktop in two requests. A request without "azione" runs GeneraContainer,
' which either redirects to page 5 or emits three empty divs and a script that posts back with
' azione=caricatabella and those divs' client ids. On that second request StampaTabella builds a
' table of fieldsets whose icons either navigate or fire AjaxExecute into the forwarded
' container2. Page_Load must set Login, Utility and Language and run InizializzaValori first,
' because both paths read the flag dictionaries it fills. Every method catches and logs its own
' exceptions rather than rethrowing, so a failure leaves that part of the output unrendered.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports ControlliGrafici
Imports WebWindow
Imports PWKernel

Public Class Desktop
    Inherits System.Web.UI.UserControl

#Region "Variables"

    ''' <summary>
    ''' Session login shared by every method; all Icon controls and the lookup helpers receive it.
    ''' </summary>
    Private Login As StrutturaLogin
    Private Utility As TelnoVan.TelnoVan = Nothing
    Private Language As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Flag dictionaries for the current app and for the labels and logistics apps, filled once per
    ''' request by InizializzaValori and read through GetFlag/GetAnyFlag with a default of False.
    ''' </summary>
    Private ListaModuli As Dictionary(Of String, String)
    Private ListaModuliEtich As Dictionary(Of String, String)
    Private ListaFunzioni As Dictionary(Of String, String)
    Private ListaModuliLogistica As Dictionary(Of String, String)
    Private ListaParametri As Dictionary(Of String, String)

    Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione = Nothing

#End Region

#Region "Events"

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' A fixed ID keeps ClientID stable across both requests, so the "_Container1/2/3" ids
        ' built in GeneraContainer match the divs the browser actually has.
        Me.ID = "Desktop"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Utility is created before the Try, so a failure in its constructor escapes this handler
        ' instead of being logged.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try

            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")

            InizializzaValori()

            ' Appending "" turns a missing parameter (Nothing) into an empty string, so an absent
            ' "azione" falls through to Case Else.
            Select Case Request("azione") & ""
                Case "caricatabella"
                    StampaTabella()

                    ' The optional window is added after the table, so it sits below it in this
                    ' control's output; it receives the function list so it can apply the same
                    ' flags.
                    If Request("informazioni") <> "" Then
                        Dim Win As New PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request, "", "", "", "", "", "")
                        Controls.Add(Win)
                    End If

                Case Else
                    GeneraContainer()
            End Select

        Catch ex As Exception
            ' Logs under a fixed tag rather than Login.Utente, which the other handlers use.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
#End Region

#Region "Methods"

    Private Sub InizializzaValori()
        Try
            ' Only the module, function and parameter lists come from the request's "app"; the
            ' label and logistics module lists always use fixed application names. If any call
            ' throws, the error is logged and the fields after it stay Nothing.
            ListaModuli = Utility.GetUserModules(Request("app"), True, False)
            ListaModuliEtich = Utility.GetUserModules("GestioneEtichette", True, False)
            ListaModuliLogistica = Utility.GetUserModules("GestioneLogistica", True, False)

            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)

            ' Used only by the MES section of StampaTabella to check for orders without a plant.
            FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Login)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    Private Sub GeneraContainer()
        Try

            ' Redirects when APRIORDINIPRODUZIONE is set and "forzato" is empty or parses as
            ' False. "forzato=true" shows the desktop instead. A value Boolean.Parse rejects, such
            ' as "1", throws, and the catch logs it with nothing rendered.
            If ListaFunzioni.GetFlag("APRIORDINIPRODUZIONE", False) AndAlso ((Request("forzato") & "").Trim = "" OrElse Boolean.Parse((Request("forzato") & "").Trim) = False) Then
                Dim Desktop As New HtmlControls.HtmlGenericControl("SCRIPT")
                ' Page 5 is the same target the "ordiniproduzione" icon in StampaTabella uses.
                Desktop.InnerHtml = "window.location.href='default.aspx?app=" & JsStringa(Request("app")) & "&page=5'"
                Me.Controls.Add(Desktop)
            Else

                Dim Desktop As HtmlControls.HtmlGenericControl
                ' The three divs start empty; the AJAX call below and the icons' actions fill them
                ' on the client.
                Desktop = New HtmlControls.HtmlGenericControl("DIV")
                Desktop.ID = "Container1"
                Me.Controls.Add(Desktop)

                Desktop = New HtmlControls.HtmlGenericControl("DIV")
                Desktop.ID = "Container2"
                Me.Controls.Add(Desktop)

                Desktop = New HtmlControls.HtmlGenericControl("DIV")
                Desktop.ID = "Container3"
                Me.Controls.Add(Desktop)

                Dim Url As String

                Url = "app=" & Request("app")
                Url &= "&page=1"
                Url &= "&azione=caricatabella"
                ' ClientID plus "_" plus the child ID is the client id ASP.NET gives each div
                ' inside this naming container. Passing them lets the second request target the
                ' same elements.
                Url &= "&container1=" & Me.ClientID & "_Container1"
                Url &= "&container2=" & Me.ClientID & "_Container2"
                Url &= "&container3=" & Me.ClientID & "_Container3"

                Dim js As New HtmlControls.HtmlGenericControl("SCRIPT")

                ' The table response goes into Container1, while the icons it contains post their
                ' results into container2, so the menu stays visible beside the output.
                js.InnerHtml = "AjaxExecute('" & JsStringa(Url) & "','" & Me.ClientID & "_Container1','POST');"
                Me.Controls.Add(js)

            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub StampaTabella()
        Try
            ' Sections are appended in fixed order (production, report, labels, MES, planning),
            ' each as one row holding one cell with a fieldset. Disabled sections add no row.
            Dim Tabella As New Table
            Tabella.CssClass = "Desktop"

            Dim I As Icon
            Dim Url As String = ""
            Dim Forzatura As String = ""
            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing
            Dim Cont As HtmlControls.HtmlGenericControl = Nothing
            Dim Lbl As HtmlControls.HtmlGenericControl = Nothing

            ' The production group appears only when one of these modules is enabled. Once it is
            ' built, the programming icon is always added (page 9 or 8), so the fieldset is never
            ' empty. PROGRAMMAZIONEVALRALIN and SCHEDORDINIPRODUZIONE are not in this list, so
            ' either one on its own does not show the group.
            If ListaModuli.GetAnyFlag({"MONTAGGIOPERCOMMESSA", "MONTAGGIOPERDIPENDENTE", "ASSEGNAPARAMETRIMACCHINE", "LAVORAZIONIPERCENTRODILAVORO", "LAVORAZIONIPERCOMMESSA", "ORDINIPRODUZIONE", "APPROVVIGIONAMENTO"}, False) Then
                Riga = New TableRow
                Cella = New TableCell
                Cont = New HtmlControls.HtmlGenericControl("FieldSet")
                Lbl = New HtmlControls.HtmlGenericControl("Legend")
                Lbl.InnerText = Language.Translate("produzione", "")
                Cont.Controls.Add(Lbl)

                ' Montaggio
                If ListaModuli.GetAnyFlag({"MONTAGGIOPERCOMMESSA", "MONTAGGIOPERDIPENDENTE"}, False) Then
                    ' Both department icons open page 12 and differ only by the tipireparto value
                    ' taken from the department-type enum.
                    I = New Icon(Login, Language.Translate("montaggio", ""), "window.location.href = 'default.aspx?app=" & JsStringa(Request("app")) & "&page=12&tipireparto=" & FunzioniAnagrafiche.TipoReparto.Montaggio & "'", "FolderBlue")
                    Cont.Controls.Add(I)
                End If

                ' Lavorazioni per centro di lavoro/commessa
                If ListaModuli.GetAnyFlag({"LAVORAZIONIPERCENTRODILAVORO", "LAVORAZIONIPERCOMMESSA"}, False) Then
                    I = New Icon(Login, Language.Translate("lavorazioni", ""), "window.location.href = 'default.aspx?app=" & JsStringa(Request("app")) & "&page=12&tipireparto=" & FunzioniAnagrafiche.TipoReparto.Lavorazione & "'", "FolderBlue")
                    Cont.Controls.Add(I)
                End If

                ' Ordini di produzione
                If ListaModuli.GetFlag("ORDINIPRODUZIONE", False) Then
                    ' Uses Login.Icona rather than a named image, as do the programming and
                    ' scheduling icons.
                    I = New Icon(Login, Language.Translate("ordiniproduzione", ""), "window.location.href = 'default.aspx?app=" & JsStringa(Request("app")) & "&page=5'", Login.Icona)
                    Cont.Controls.Add(I)
                End If

                ' Assegna parametri macchine
                If ListaModuli.GetFlag("ASSEGNAPARAMETRIMACCHINE", False) Then
                    I = New Icon(Login, Language.Translate("assegnaoparametrimacchine", ""), "window.location.href = 'default.aspx?app=" & JsStringa(Request("app")) & "&page=7'", Login.IconaArgo)
                    Cont.Controls.Add(I)
                End If


                ' Programmazione produzione
                If ListaModuli.GetFlag("PROGRAMMAZIONEVALRALIN", False) Then
                    ' Programming links to page 9 when PROGRAMMAZIONEVALRALIN is enabled and to
                    ' page 8 otherwise.
                    I = New Icon(Login, Language.Translate("programmazioneproduzione", ""), "window.location.href = 'default.aspx?app=" & JsStringa(Request("app")) & "&page=9'", Login.Icona)
                    Cont.Controls.Add(I)
                Else
                    I = New Icon(Login, Language.Translate("programmazioneproduzione", ""), "window.location.href = 'default.aspx?app=" & JsStringa(Request("app")) & "&page=8'", Login.Icona)
                    Cont.Controls.Add(I)
                End If


                ' Schedulazione produzione
                If ListaModuli.GetFlag("SCHEDORDINIPRODUZIONE", False) Then
                    I = New Icon(Login, Language.Translate("schedulazioneproduzione", ""), "window.location.href = 'default.aspx?app=" & JsStringa(Request("app")) & "&page=11'", Login.Icona)
                    Cont.Controls.Add(I)
                End If

                ' Loaded here only, inside the production section, so the warehouse module list is
                ' read only when that section is built.
                Dim ListaModuliMagazzino = Utility.GetUserModules("GestioneMagazzino", True, False)

                ' crealistaprelievo
                If ListaModuliMagazzino.GetFlag("LISTEMOVIMENTAZIONI", False) Then
                    ' This and every later AJAX url repeat the container ids received from
                    ' GeneraContainer's request, so the server handler for page 2 can address the
                    ' same three divs.
                    Url = "app=" & Request("app")
                    Url &= "&page=2"
                    Url &= "&azione=crealistaprelievo"
                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")
                    ' JsStringa escapes only for the quoted JavaScript literal; it does not
                    ' URL-encode the query values. For example, a'b becomes a\'b.
                    I = New Icon(Login, Language.Translate("crealistaprelievo", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Scatolone")
                    Cont.Controls.Add(I)
                End If


                Cella.Controls.Add(Cont)
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)
            End If

            ' REPORT ------------------------------------------------------------------------------------

            If ListaModuli.GetFlag("REPORTPRODUZIONE", False) OrElse ListaModuli.GetFlag("REPORTORELAVORATE", False) Then

                Riga = New TableRow
                Cella = New TableCell
                Cont = New HtmlControls.HtmlGenericControl("FieldSet")
                Lbl = New HtmlControls.HtmlGenericControl("Legend")
                Lbl.InnerText = Language.Translate("report", "")
                Cont.Controls.Add(Lbl)

                ' The report fieldset is built if either report module is enabled, but
                ' REPORTPRODUZIONE alone adds most of its icons. REPORTORELAVORATE alone yields a
                ' fieldset with only the hours-worked icon.
                If ListaModuli.GetFlag("REPORTPRODUZIONE", False) Then
                    'REPORTRILEVAZIONI

                    Url = "app=" & Request("app")
                    Url &= "&page=2"
                    Url &= "&azione=generareportrilevazioniprod"
                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")

                    I = New Icon(Login, Language.Translate("reportproduzionegiornaliera", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Pdf")
                    Cont.Controls.Add(I)

                    'REPORTRILEVAZIONI RAGGRUPPATE PER CENTRO DI LAVORO

                    Url = "app=" & Request("app")
                    Url &= "&page=2"
                    Url &= "&azione=generareportrilevazioniprodraggr"
                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")

                    I = New Icon(Login, Language.Translate("reportproduzionegiornalieraraggr", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Pdf")
                    Cont.Controls.Add(I)

                    Url = "app=" & Request("app")
                    Url &= "&page=2"

                    ' A specific company group gets a differently named action for the same
                    ' report, and the label and icon stay the same. The same switch recurs for the
                    ' line-scrap and efficiency reports.
                    If Login.GruppoAzienda = "VELVORO" Then
                        Url &= "&azione=velvoro_generareportscartiprodimpianto"
                    Else
                        Url &= "&azione=generareportscartiprodimpianto"
                    End If

                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")

                    I = New Icon(Login, Language.Translate("reportscartiproduzioneimpianto", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Pdf")
                    Cont.Controls.Add(I)


                    Url = "app=" & Request("app")
                    Url &= "&page=2"

                    If Login.GruppoAzienda = "VELVORO" Then
                        Url &= "&azione=velvoro_generareportscartiprodlinea"
                    Else
                        Url &= "&azione=generareportscartiprodlinea"
                    End If

                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")

                    I = New Icon(Login, Language.Translate("reportscartiproduzionelinea", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Pdf")
                    Cont.Controls.Add(I)


                    'REPORTLINEA PRODUZIONE

                    Url = "app=" & Request("app")
                    Url &= "&page=2"
                    Url &= "&azione=generareportlineaprod"
                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")

                    I = New Icon(Login, Language.Translate("reportlineaproduzione", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Pdf")
                    Cont.Controls.Add(I)

                    ' report xls con dettagli riga e materiali

                    Url = "app=" & Request("app")
                    Url &= "&page=2"
                    Url &= "&azione=reportxlsordniproduzione"
                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")

                    I = New Icon(Login, Language.Translate("reportxlsordniproduzione", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Xls")
                    Cont.Controls.Add(I)

                    Url = "app=" & Request("app")
                    Url &= "&page=2"
                    Url &= "&azione=reportxlsrilevazioniproduzione"
                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")


                    ' When LINEEAUTORIZREPORTALL parses as True, no line filter is added.
                    ' Otherwise a non-empty LINEEAUTORIZREPORT is trimmed and sent as
                    ' "lineaproduzione". A stored value Boolean.Parse rejects throws, the outer
                    ' catch logs it, and no table is added.
                    If ListaFunzioni.ContainsKey("LINEEAUTORIZREPORTALL") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZREPORTALL")) Then
                    ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZREPORT") AndAlso ListaFunzioni("LINEEAUTORIZREPORT") <> "" Then
                        Url &= "&lineaproduzione=" & (ListaFunzioni("LINEEAUTORIZREPORT") & "").Trim
                    End If

                    I = New Icon(Login, Language.Translate("reportxlsrilevazioniproduzione", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Xls")
                    Cont.Controls.Add(I)

                    Url = "app=" & Request("app")
                    Url &= "&page=2"

                    If Login.GruppoAzienda = "VELVORO" Then
                        Url &= "&azione=velvoro_reportxlsefficienzeproduzione"
                    Else
                        Url &= "&azione=reportxlsefficienzeproduzione"
                    End If

                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")

                    I = New Icon(Login, Language.Translate("reportxlsefficienzeproduzione", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Xls")
                    Cont.Controls.Add(I)
                    ' The pallet-id and phase reports are enabled by the parameter list, not the
                    ' module or function lists.
                    If ListaParametri.GetFlag("ABILITA_REPORT_PALLETID", False) Then
                        If ListaParametri.GetFlag("ABILITA_REPORT_PALLETID", False) Then
                            Url = "app=" & Request("app")
                            Url &= "&page=2"
                            Url &= "&azione=reportpalletid"
                            Url &= "&container1=" & Request("container1")
                            Url &= "&container2=" & Request("container2")
                            Url &= "&container3=" & Request("container3")

                            I = New Icon(Login, Language.Translate("reportxlspalletid", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Xls")
                            Cont.Controls.Add(I)
                        End If
                    End If

                    If ListaParametri.GetFlag("ABILITA_REPORT_FASEPROD", False) Then
                        If ListaParametri.GetFlag("ABILITA_REPORT_FASEPROD", False) Then
                            Url = "app=" & Request("app")
                            Url &= "&page=2"
                            Url &= "&azione=reportproduzionefase"
                            Url &= "&container1=" & Request("container1")
                            Url &= "&container2=" & Request("container2")
                            Url &= "&container3=" & Request("container3")

                            I = New Icon(Login, Language.Translate("reportproduzionefase", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Xls")
                            Cont.Controls.Add(I)
                        End If
                    End If

                End If

                If ListaModuli.GetFlag("REPORTORELAVORATE", False) Then

                    ' Posts to a different application (HR_GestDipendenti, page 7) and asks for
                    ' xlsx output, while still targeting this desktop's containers.
                    Url = "app=HR_GestDipendenti&page=7&azione=reportorelavorate&container1=" & Request("container1") & "&container2=" & Request("container2") & "&container3=" & Request("container3") & "&format=xlsx"
                    I = New Icon(Login, Language.Translate("reportorelavorate", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Xls")
                    Cont.Controls.Add(I)
                End If

                ' Reached for either report module, so Cont already contains the legend and
                ' whichever icons the flags allowed.
                Cella.Controls.Add(Cont)
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

            End If
            'Etichette

            If ListaModuliEtich.GetFlag("ETICHDASTAMP", False) Then

                ' ETICHDASTAMP alone is not enough. The row is added only if at least one of the
                ' two print functions below sets this to True, which keeps an empty fieldset off
                ' the page.
                Dim ModuloEtichetteAttivo = False

                Riga = New TableRow
                Cella = New TableCell
                Cont = New HtmlControls.HtmlGenericControl("FieldSet")
                Lbl = New HtmlControls.HtmlGenericControl("Legend")
                Lbl.InnerText = Language.Translate("etichette", "")
                Cont.Controls.Add(Lbl)

                If ListaFunzioni.GetFlag("ABILITASTAMPAETICHORDINE", False) Then

                    Url = "app=" & Request("app")
                    Url &= "&page=2"
                    Url &= "&azione=stampaetichette"
                    ' Both label icons call the same "stampaetichette" action and differ only in
                    ' modalitastampaetich (ordine or versamenti).
                    Url &= "&modalitastampaetich=ordine"
                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")

                    I = New Icon(Login, Language.Translate("stampaetichetteordine", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Barcode")
                    Cont.Controls.Add(I)
                    ModuloEtichetteAttivo = True
                End If

                If ListaFunzioni.GetFlag("ABILITASTAMPAETICHVERS", False) Then

                    Url = "app=" & Request("app")
                    Url &= "&page=2"
                    Url &= "&azione=stampaetichette"
                    Url &= "&modalitastampaetich=versamenti"
                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")

                    ' A configured default line is trimmed and passed as "lineadef"; a missing or
                    ' empty entry sends no parameter.
                    If ListaFunzioni.ContainsKey("DEFAULTLINEASTAMP") AndAlso ListaFunzioni("DEFAULTLINEASTAMP") <> "" Then
                        Url &= "&lineadef=" & (ListaFunzioni("DEFAULTLINEASTAMP") & "").Trim
                    End If

                    I = New Icon(Login, Language.Translate("stampaetichetteversamenti", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Barcode")
                    Cont.Controls.Add(I)
                    ModuloEtichetteAttivo = True
                End If

                ' Cont, Cella and Riga are discarded unattached when neither print function is
                ' enabled.
                If ModuloEtichetteAttivo Then
                    Cella.Controls.Add(Cont)
                    Riga.Cells.Add(Cella)
                    Tabella.Rows.Add(Riga)
                End If

            End If

            ' ------------------------------------------------------------------------------------------
            ' MES
            ' ------------------------------------------------------------------------------------------

            If ListaModuli.GetFlag("MES", False) Then

                Riga = New TableRow
                Cella = New TableCell
                Cont = New HtmlControls.HtmlGenericControl("FieldSet")
                Lbl = New HtmlControls.HtmlGenericControl("Legend")
                Lbl.InnerText = Language.Translate("manexesys", "")
                Cont.Controls.Add(Lbl)

                ' The MES icon image is looked up per application instead of taken from Login.
                Dim ImgApp = Utility.GetApplicationIcon(Request("app"), "MES")
                I = New Icon(Login, Language.Translate("gestionemes", ""), "window.location.href = 'default.aspx?app=" & JsStringa(Request("app")) & "&page=10'", ImgApp)
                Cont.Controls.Add(I)
                ' Adds a warning icon, linking to the same MES page 10, when the MES check reports
                ' orders without a plant. Its label wraps the translated text in markup with the
                ' RedCell class.
                If FunzioniOrdiniProduzione.ControllaPresenzaOrdiniMESSenzaImpianto() Then
                    I = New Icon(Login, "<font class='RedCell'>" & Language.Translate("at_presenzaordinisenzaimpianto", "") & "</font>", "window.location.href = 'default.aspx?app=" & JsStringa(Request("app")) & "&page=10'", "Attenzione")
                    Cont.Controls.Add(I)
                End If

                Cella.Controls.Add(Cont)
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)
            End If

            ' ------------------------------------------------------------------------------------------
            ' LORVAVEL
            ' ------------------------------------------------------------------------------------------

            If ListaFunzioni.GetFlag("LORVAVEL_PIANIFICAZIONE", False) Then

                ' Gated by a function flag rather than a module flag. Both icons post page-2
                ' actions into container2: one produces the planning report, the other reprocesses
                ' the planning.
                Riga = New TableRow
                Cella = New TableCell
                Cont = New HtmlControls.HtmlGenericControl("FieldSet")
                Lbl = New HtmlControls.HtmlGenericControl("Legend")
                Lbl.InnerText = Language.Translate("pianificazioneproduzione", "")
                Cont.Controls.Add(Lbl)

                'Report Pianificazione

                Url = "app=" & Request("app")
                Url &= "&page=2"
                Url &= "&azione=generareportpianificazione"
                Url &= "&container1=" & Request("container1")
                Url &= "&container2=" & Request("container2")
                Url &= "&container3=" & Request("container3")

                I = New Icon(Login, Language.Translate("reportpianificazione", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Xls")
                Cont.Controls.Add(I)


                'Aggiorna pianificazione

                Url = "app=" & Request("app")
                Url &= "&page=2"
                Url &= "&azione=elaborapianificazioneproduzione"
                Url &= "&container1=" & Request("container1")
                Url &= "&container2=" & Request("container2")
                Url &= "&container3=" & Request("container3")

                I = New Icon(Login, Language.Translate("importpianificazione", ""), "AjaxExecute('" & JsStringa(Url) & "','" & JsStringa(Request("container2")) & "','POST');", "Xls")
                Cont.Controls.Add(I)

                Cella.Controls.Add(Cont)
                Riga.Cells.Add(Cella)

                Tabella.Rows.Add(Riga)

            End If


            ' Added even when no section qualified, in which case an empty table with class
            ' "Desktop" is sent.
            Me.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value escaped for use inside a quoted JavaScript string (quotes, backslashes and
    ''' control characters escaped); every value placed in generated script passes through it.
    ''' </summary>
    Private Function JsStringa(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore)
    End Function

#End Region

End Class
