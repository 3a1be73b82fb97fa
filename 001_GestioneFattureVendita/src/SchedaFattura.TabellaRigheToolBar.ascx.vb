' Builds the invoice-lines area of the sales invoice form: a toolbar of actions and view filters,
' then a scrolling table of the lines with header, body and totals, and an Enter-key binding.
' StampaTabellaRighe loads the lines using the request's filters. It also checks the orders behind
' those lines for a service line marked for proportioning and picks the view mode, then passes
' these results to the toolbar and table builders. StampaTabellaRighe_ToolBar chooses its buttons
' from the sheet mode, the azione and modalitavisualizza request values, edit rights and company
' settings, and most buttons post through AjaxExecute to page 3 or reload the table container.
' StampaTabellaRighe_ToolBar_Caption adds three dropdowns that reload the table with their
' combined choices. TestoJs encodes request values before they are spliced into script text.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl

#Region "Variabili generiche della scheda"

#End Region


#Region "Stampa tabella righe"
    ''' <summary>
    ''' Renders the toolbar, the scrolling lines table and the keyboard manager into Me.Controls, in
    ''' that order. DBData is the caller's connection and is only passed on. Any exception is logged
    ''' with the current user, and controls already added stay on the page.
    ''' </summary>
    Private Sub StampaTabellaRighe(ByRef DBData As OdbcConnection)
        Try
            '------------------------------------------------------------------------------------------------------------
            'Apro il form
            '------------------------------------------------------------------------------------------------------------
            Dim FindTipoRiga As String = ""
            ' findtiporiga restricts the lines to one line type. A blank or missing value leaves
            ' FindTipoRiga empty, which is the same value the blank first item of the line-type
            ' dropdown posts.
            If (Request("findtiporiga") & "").Trim() <> "" Then FindTipoRiga = Request("findtiporiga")

            ' Lines are fetched for the current invoice key, filtered by the cercaschedaproduct
            ' search text and by FindTipoRiga. The search text is empty when absent because of the
            ' & "".
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFatturaVendita.Chiave, Request("cercaschedaproduct") & "", True, FunzioniCommenti.ModalitaRestituzioneNota.SoloTesto, FindTipoRiga, "")

            '************************************************************************************************************
            'Questa pezza è per capire se ci sono righe da proporzionare sull'importo del servizio
            '************************************************************************************************************
            Dim ListaOrdini As New ArrayList
            Dim ListaRigheOrdini As ArrayList = Nothing
            ' Becomes True as soon as any order behind these lines has a service line with
            ' ProporzionaValoreSuFatt set. It controls the riproporzionaspese button and is also
            ' passed to the body builder.
            Dim trovatoRigaDaProporzionare As Boolean = False
            ' nrTotRighe starts at zero and ListaValySpeseServizio starts empty; both are handed
            ' to the body and then to the footer.
            Dim nrTotRighe As Integer = 0
            Dim ListaValySpeseServizio As New Dictionary(Of String, Decimal)
            If Not ListaRighe Is Nothing AndAlso ListaRighe.Count > 0 Then
                For Each Riga As FunzioniFattureVendita.RigaFattura In ListaRighe
                    ' Each order key above zero is queried once, because ListaOrdini records the
                    ' keys already seen. For example, lines on orders 7, 7 and 9 cause two order
                    ' lookups, one for 7 and one for 9. Lines with an order key of 0 or less are
                    ' skipped.
                    If Not ListaOrdini.Contains(Riga.ChiaveOrdine) AndAlso Riga.ChiaveOrdine > 0 Then
                        ' Only the order's lines of type Servizio are loaded, so the flag reflects
                        ' service lines alone.
                        ListaRigheOrdini = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBData, Riga.ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.SoloTesto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio, "", "", "", 0, 0)
                        If Not ListaRigheOrdini Is Nothing AndAlso ListaRigheOrdini.Count > 0 Then
                            For Each RigaOrdine As FunzioniOrdiniVendita.RigaOrdine In ListaRigheOrdini
                                ' The inner loop stops at the first marked line of this order.
                                If Convert.ToBoolean(RigaOrdine.ProporzionaValoreSuFatt) Then
                                    trovatoRigaDaProporzionare = True
                                    Exit For
                                End If
                            Next
                        End If
                        ListaOrdini.Add(Riga.ChiaveOrdine)
                    End If
                    ' Once a marked line is found, no further orders are examined, since one match
                    ' is enough to show the button.
                    If trovatoRigaDaProporzionare = True Then
                        Exit For
                    End If
                Next
            End If
            '************************************************************************************************************

            '------------------------------------------------------------------------------------------------------------
            'Comunico la modalità di visualizzazione delle righe (agisce sulle note e sulle descrizioni libere)
            '------------------------------------------------------------------------------------------------------------
            Dim TipoVisual As String = ""
            ' The view mode comes from the tipovisual request value, else from the
            ' TIPOVISUALDEFAULTRICERCAFATTURA function setting, else "all". "all" is the blank
            ' first item of the DropTipoVisual dropdown.
            If (Request("tipovisual") & "").Trim() <> "" Then
                TipoVisual = Request("tipovisual")
            ElseIf ListaFunzioni.ContainsKey("TIPOVISUALDEFAULTRICERCAFATTURA") AndAlso (ListaFunzioni("TIPOVISUALDEFAULTRICERCAFATTURA") & "").Trim() <> "" Then
                TipoVisual = (ListaFunzioni("TIPOVISUALDEFAULTRICERCAFATTURA") & "").Trim()
            Else
                TipoVisual = "all"
            End If
            '------------------------------------------------------------------------------------------------------------
            'Stampo anche la toolbar
            '------------------------------------------------------------------------------------------------------------
            StampaTabellaRighe_ToolBar(DBData, TipoVisual, trovatoRigaDaProporzionare)


            ' The toolbar was added to Me.Controls inside the call above, so it renders before
            ' this table.
            Dim ScrollTable As New ScrollTable(Login, Me.ClientID, "ScroolRigheFattura", 100, False, 0, True, True)

            Me.Controls.Add(ScrollTable)

            Dim ImportoMerce As Decimal = 0
            ScrollTable.Header = StampaTabellaRighe_Header()
            ' The body is built before the footer because the footer receives the same
            ' ImportoMerce, nrTotRighe and ListaValySpeseServizio. The dictionary is a single
            ' shared object, so entries the body adds are visible to the footer.
            ScrollTable.Body = StampaTabellaRighe_Dati(DBData, ListaRighe, ImportoMerce, TipoVisual, trovatoRigaDaProporzionare, nrTotRighe, ListaValySpeseServizio)
            ScrollTable.Footer = StampaTabellaRighe_Totale(ImportoMerce, nrTotRighe, ListaValySpeseServizio)


            '------------------------------------------------------------------------------------------------------------
            'Aggiungo un keyboardmanager per gestire l'invio della ricerca
            '------------------------------------------------------------------------------------------------------------
            Dim ActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Pressing Enter in the area this manager watches triggers the control whose id is
            ' this control's ClientID followed by _ButtonCercaR.
            ActionList.EnterKey = Me.ClientID & "_ButtonCercaR"
            Dim ManageKey As New KeyboardManager(Login, ActionList, "tabrigheddt")

            Me.Controls.Add(ManageKey)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the toolbar in one of two forms: a short select/confirm/cancel set, or the normal set
    ''' of actions with a funzioni submenu. The caption is attached last, and the toolbar is added
    ''' to Me.Controls only if nothing throws. So any failure, such as a setting that Boolean.Parse
    ''' rejects, leaves the page without a toolbar.
    ''' </summary>
    Private Sub StampaTabellaRighe_ToolBar(ByRef DBData As OdbcConnection, ByVal TipoVisual As String, ByVal trovatoRigaDaProporzionare As Boolean)
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolschedafattura_righe", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim JsAjax As String = ""
            Dim UrlAjax As String = ""

            ' The reduced form applies in ModificaQuantita mode or when azione is
            ' impostaesenzconai. In ModificaQuantita mode with any other azione, neither inner
            ' branch runs and the toolbar holds only its caption.
            If Me.ModalitaScheda = ModalitaScheda.ModificaQuantita OrElse (Request("azione") & "") = "impostaesenzconai" Then
                If (Request("azione") & "") = "ordinarighefattura" Then
                    ' Confirming the line order reloads the table with azione=caricatabellarighe
                    ' into this control's ContainerTableDati, on the same app and page.
                    UrlAjax = "app=" & TestoJs(Request("app"))
                    UrlAjax &= "&page=" & TestoJs(Request("page"))
                    UrlAjax &= "&azione=caricatabellarighe"
                    GeneraUrl(UrlAjax, True, True, False, True)
                    ToolBar.AddButton("AjaxExecute('" & UrlAjax & "','" & Me.ClientID & "_ContainerTableDati','POST');", "ButtonMoveRow", Language.Translate("confermaordinarighefattura", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
                ElseIf (Request("azione") & "") = "impostaesenzconai" Then
                    ' The CONAI action name and EQU are passed to CheckboxSelection together with
                    ' the table id, so these buttons act on that action's checkboxes in
                    ' _TabellaRighe.
                    ToolBar.AddButton("CheckboxSelection(true,'" & Me.ClientID & "_TabellaRighe','" & Request("azione") & "','EQU');", "ButtonCheck", Language.Translate("selezionatutte", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)
                    ToolBar.AddButton("CheckboxSelection(false,'" & Me.ClientID & "_TabellaRighe','" & Request("azione") & "','EQU');", "ButtonUncheck", Language.Translate("deselezionatutte", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                    UrlAjax = "app=" & TestoJs(Request("app"))
                    UrlAjax &= "&page=3"
                    UrlAjax &= "&azione=" & Request("azione")
                    UrlAjax &= "&confermato=true"
                    ' The quote marks close and reopen the JavaScript string that AjaxExecute
                    ' receives. This way the checked and unchecked row keys are computed in the
                    ' browser at click time and URI-encoded into the posted query.
                    UrlAjax &= "&chiavirighechecked='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TabellaRighe','" & Request("azione") & "')) + '"
                    UrlAjax &= "&chiavirigheunchecked='+ encodeURIComponent(UnCheckedDataToString('" & Me.ClientID & "_TabellaRighe','" & Request("azione") & "')) + '"
                    GeneraUrl(UrlAjax, True, True, True, True)
                    ' The confirmation posts to page 3 with confirmato=true and places the
                    ' response in the container named by the container2 request value.
                    ToolBar.AddButton("AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST')", "ButtonAccept", Language.Translate("conferma", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                    ' Cancelling reloads the table with azione=caricatabellarighe, so the
                    ' exemption buttons are not built again unless the sheet is in
                    ' ModificaQuantita mode.
                    UrlAjax = "app=" & TestoJs(Request("app"))
                    UrlAjax &= "&page=" & TestoJs(Request("page"))
                    UrlAjax &= "&azione=caricatabellarighe"
                    GeneraUrl(UrlAjax, True, True, True, True)
                    ToolBar.AddButton("AjaxExecute('" & UrlAjax & "','" & Me.ClientID & "_ContainerTableDati','POST');", "ButtonCancel", Language.Translate("annulla", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                End If
            Else

                Dim ListaToolVoci As New ArrayList
                Dim ToolVoci As ControlliGrafici.ToolBar.OpzioniToolItem
                ' Line-changing actions appear only when AbilitaModifica is stResult.Pieno. The
                ' accounting, analytic accounting, commessa and ordering entries further down do
                ' not depend on it.
                If AbilitaModifica = stResult.Pieno Then
                    ' The withholding view offers only the selection buttons and settaritenuta.
                    ' settaritenuta posts the keys of the checked rows, gathered under the
                    ' righeritenuta name.
                    If (Request("modalitavisualizza") & "").Trim() = "ritenute" Then
                        ToolBar.AddButton("CheckboxSelection(true,'" & Me.ClientID & "_TabellaRighe');", "ButtonCheck", Language.Translate("selezionatutti", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)
                        ToolBar.AddButton("CheckboxSelection(false,'" & Me.ClientID & "_TabellaRighe');", "ButtonUncheck", Language.Translate("deselezionatutti", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F8Key, Nothing)

                        UrlAjax = "app=" & TestoJs(Request("app"))
                        UrlAjax &= "&page=3"
                        UrlAjax &= "&azione=settaritenuta"
                        UrlAjax &= "&chiavifatt='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TabellaRighe','righeritenuta')) +'"
                        GeneraUrl(UrlAjax, True, True, True, True)
                        ToolBar.AddButton("AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST')", "ButtonAccept", Language.Translate("settaritenuta", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F9Key, Nothing)

                    Else
                        UrlAjax = "app=" & TestoJs(Request("app"))
                        UrlAjax &= "&page=3"
                        UrlAjax &= "&azione=inseriscirigalibera"
                        ' A new free line gets type ValoreConClassificazioneLibera for a SoloMerce
                        ' causale. Otherwise its type follows TIPORIGADEFAULT: CODICE gives
                        ' Classico, DESCRITTIVA gives Descrittiva, LIBERA gives
                        ' ValoreConClassificazioneLibera, and any other value or a missing
                        ' parameter gives Classico.
                        If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.SoloMerce Then
                            UrlAjax &= "&tiporiga=" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ValoreConClassificazioneLibera
                        Else
                            If ListaParametri.ContainsKey("TIPORIGADEFAULT") Then
                                Select Case ListaParametri("TIPORIGADEFAULT")
                                    Case "CODICE"
                                        UrlAjax &= "&tiporiga=" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Classico
                                    Case "DESCRITTIVA"
                                        UrlAjax &= "&tiporiga=" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva
                                    Case "LIBERA"
                                        UrlAjax &= "&tiporiga=" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ValoreConClassificazioneLibera
                                    Case Else
                                        UrlAjax &= "&tiporiga=" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Classico
                                End Select
                            Else
                                UrlAjax &= "&tiporiga=" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Classico
                            End If
                        End If
                        GeneraUrl(UrlAjax, True, True, True, True)
                        ToolBar.AddButton("AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST');", "ButtonAdd", Language.Translate("inserisciriga", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)


                        ' Shown only when StampaTabellaRighe found an order service line marked
                        ' for proportioning.
                        If trovatoRigaDaProporzionare Then
                            UrlAjax = "app=" & TestoJs(Request("app"))
                            UrlAjax &= "&page=3"
                            UrlAjax &= "&azione=riproporzionaspese"
                            GeneraUrl(UrlAjax, True, True, True, True)
                            ToolBar.AddButton("AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST')", "ButtonError", Language.Translate("riproporzionaspese", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
                        End If


                        'Fatto x errore cache per regime prof `7/7/2011` codice (9471+1734)
                        If Utility.GetUserModules(Login.Azienda, Login.Gruppo, Login.Utente, "GestioneCampagnePromozionali", True, False).Keys.Count > 0 Then

                            ' The promotion entries need the GestioneCampagnePromozionali module
                            ' among the user's modules for the current company and group. Here the
                            ' AjaxExecute call text is built directly in UrlAjax, and GeneraUrl
                            ' runs on it before the container and method arguments are appended.
                            UrlAjax = "AjaxExecute('app=" & TestoJs(Request("app"))
                            UrlAjax &= "&page=3"
                            UrlAjax &= "&azione=inseriscipromozione"
                            GeneraUrl(UrlAjax, True, True, True, True)
                            UrlAjax &= "','" & TestoJs(Request("container2")) & "','POST');"
                            ToolBar.AddButton(UrlAjax, "ButtonAdd", Language.Translate("inseriscipromozione", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key, Nothing)

                            ' applicapromozione is offered only when
                            ' ControllaPossibilitaPromozioni reports promotions for this invoice's
                            ' detail.
                            If FunzioniCampagnePromozionali.ControllaPossibilitaPromozioni(DBData, PWKernel.FunzioniCampagnePromozionali.TipoDocumento.FatturaVenditaDettaglio, TestataFatturaVendita.Chiave, "", "", "", 0) Then
                                UrlAjax = "app=" & TestoJs(Request("app"))
                                UrlAjax &= "&page=3"
                                UrlAjax &= "&azione=applicapromozione"
                                GeneraUrl(UrlAjax, True, True, True, True)
                                ToolBar.AddButton("AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST')", "ButtonInfo", Language.Translate("promozionidisponibili", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F8Key, Nothing)
                            End If
                        End If
                        ' Submenu entries are collected in ListaToolVoci and shown together under
                        ' the funzioni button further down.
                        ToolVoci = New ControlliGrafici.ToolBar.OpzioniToolItem
                        ToolVoci.Descrizione = Language.Translate("modificaprezziprodotto", "")
                        ToolVoci.Icona = "Refresh"

                        UrlAjax = "app=" & TestoJs(Request("app"))
                        UrlAjax &= "&page=3"
                        UrlAjax &= "&azione=modificaprezziprodotto"
                        GeneraUrl(UrlAjax, True, True, True, True)
                        ToolVoci.JavaScripts = "AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST');"
                        ListaToolVoci.Add(ToolVoci)

                        ToolVoci = New ControlliGrafici.ToolBar.OpzioniToolItem
                        ToolVoci.Descrizione = Language.Translate("ricalcolaprezzilistino", "")
                        ToolVoci.Icona = "Refresh"

                        UrlAjax = "app=" & TestoJs(Request("app"))
                        UrlAjax &= "&page=3"
                        UrlAjax &= "&azione=ricalcolaprezzilistino"
                        GeneraUrl(UrlAjax, True, True, True, True)
                        ToolVoci.JavaScripts = "AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST');"
                        ListaToolVoci.Add(ToolVoci)


                    End If


                    ' Boolean.Parse accepts only True or False text, in any case; any other value
                    ' throws and the whole toolbar is lost. The CONAI entry is hidden in the
                    ' withholding view. Choosing it reloads the table with
                    ' azione=impostaesenzconai, which brings this method into the first branch.
                    If ListaFunzioni.ContainsKey("GESTISCIESENZIONECONAI") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIESENZIONECONAI")) AndAlso (Request("modalitavisualizza") & "").Trim() <> "ritenute" Then
                        ToolVoci = New ControlliGrafici.ToolBar.OpzioniToolItem
                        ToolVoci.Descrizione = Language.Translate("impostaesenzconai", "")
                        ToolVoci.Icona = "ButtonCONAIExemption"

                        UrlAjax = "app=" & TestoJs(Request("app"))
                        UrlAjax &= "&page=" & TestoJs(Request("page"))
                        UrlAjax &= "&azione=impostaesenzconai"
                        GeneraUrl(UrlAjax, True, True, True, True)
                        ToolVoci.JavaScripts = "AjaxExecute('" & UrlAjax & "','" & Me.ClientID & "_ContainerTableDati','POST');"
                        ListaToolVoci.Add(ToolVoci)
                    End If



                End If

                ' The accounting entry depends on MODIFICACOGERIGA. The analytic entry
                ' additionally needs the ABILITAVOCE_CENTRODICOSTO parameter to be True.
                If ListaFunzioni.ContainsKey("MODIFICACOGERIGA") AndAlso Boolean.Parse(ListaFunzioni("MODIFICACOGERIGA")) Then
                    ToolVoci = New ControlliGrafici.ToolBar.OpzioniToolItem
                    ToolVoci.Descrizione = Language.Translate("gestiscicontabilita", "")
                    ToolVoci.Icona = "Modify"

                    UrlAjax = "app=" & TestoJs(Request("app"))
                    UrlAjax &= "&page=3"
                    UrlAjax &= "&azione=gestiscicontabilita"
                    GeneraUrl(UrlAjax, True, True, True, True)
                    ToolVoci.JavaScripts = "AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST');"
                    ListaToolVoci.Add(ToolVoci)

                    If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
                        ToolVoci = New ControlliGrafici.ToolBar.OpzioniToolItem
                        ToolVoci.Descrizione = Language.Translate("gestiscicontabilitaanalitica", "")
                        ToolVoci.Icona = "Modify"

                        UrlAjax = "app=" & TestoJs(Request("app"))
                        UrlAjax &= "&page=3"
                        UrlAjax &= "&azione=gestiscicontabilitaanalitica"
                        GeneraUrl(UrlAjax, True, True, True, True)
                        ToolVoci.JavaScripts = "AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST');"
                        ListaToolVoci.Add(ToolVoci)
                    End If
                End If

                ' The commessa entry reads its switch from ListaFunzioniCommessa, not from
                ' ListaFunzioni.
                If ListaFunzioniCommessa.ContainsKey("GESTIONECOMMESSA") AndAlso Boolean.Parse(ListaFunzioniCommessa("GESTIONECOMMESSA")) Then
                    ToolVoci = New ControlliGrafici.ToolBar.OpzioniToolItem
                    ToolVoci.Descrizione = Language.Translate("gestiscicommesse", "")
                    ToolVoci.Icona = "Progetto"

                    UrlAjax = "app=" & TestoJs(Request("app"))
                    UrlAjax &= "&page=3"
                    UrlAjax &= "&azione=gestionecommesse"
                    GeneraUrl(UrlAjax, True, True, True, True)
                    ToolVoci.JavaScripts = "AjaxExecute('" & UrlAjax & "','" & TestoJs(Request("container2")) & "','POST');"
                    ListaToolVoci.Add(ToolVoci)

                End If

                ' The funzioni button is added only when at least one submenu entry was collected,
                ' and it has no script of its own.
                If ListaToolVoci.Count > 0 Then
                    ToolBar.AddButton("", "ButtonPlugin", Language.Translate("funzioni", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, ListaToolVoci)
                End If

                ' Line ordering is offered in this form whatever the edit rights. It reloads the
                ' table with azione=ordinarighefattura, and the confirm button for that action is
                ' built in the first branch.
                UrlAjax = "app=" & TestoJs(Request("app"))
                UrlAjax &= "&page=" & TestoJs(Request("page"))
                UrlAjax &= "&azione=ordinarighefattura"
                GeneraUrl(UrlAjax, True, True, False, True)
                ToolBar.AddButton("AjaxExecute('" & UrlAjax & "','" & Me.ClientID & "_ContainerTableDati','POST');", "ButtonMoveRow", Language.Translate("ordinarighefattura", ""), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)

            End If

            StampaTabellaRighe_ToolBar_Caption(ToolBar, TipoVisual)
            Me.Controls.Add(ToolBar)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the toolbar a one-row, right-aligned caption with three dropdowns: display mode, line
    ''' type and fulfilment state. Any change reloads the table with all three current choices. If
    ''' an exception occurs, the caption is not set.
    ''' </summary>
    Private Sub StampaTabellaRighe_ToolBar_Caption(ByRef ToolBar As ControlliGrafici.ToolBar, ByVal TipoVisual As String)
        Try
            Dim JsAjax As String = ""

            'Caption della toolbar
            Dim TabCaption As New Table
            TabCaption.Width = Unit.Percentage(100)
            Dim Riga As New TableRow

            Dim Cella As New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right

            Dim Text As New Label
            If Language.ContainsKey("modalita") Then
                Text.Text = Language("modalita")
            Else
                Text.Text = "modalita"
            End If
            Cella.Controls.Add(Text)

            Dim DropDown As New DropDownList
            DropDown.ID = "DropModalita"
            DropDown.CssClass = "InputWhite"
            Dim DropVoci As New ListItem
            DropVoci.Value = "classica"
            If Language.ContainsKey("visualclassica") Then
                DropVoci.Text = Language("visualclassica")
            Else
                DropVoci.Text = "visualclassica"
            End If
            DropDown.Items.Add(DropVoci)
            ' The withholding mode is left out during CONAI exemption, and the detailed mode is
            ' left out while ordering lines.
            If (Request("azione") & "").Trim() <> "impostaesenzconai" Then
                DropVoci = New ListItem
                DropVoci.Value = "ritenute"
                If Language.ContainsKey("visualritenute") Then
                    DropVoci.Text = Language("visualritenute")
                Else
                    DropVoci.Text = "visualritenute"
                End If
                DropDown.Items.Add(DropVoci)
            End If
            If Request("azione") & "" <> "ordinarighefattura" Then
                DropVoci = New ListItem
                DropVoci.Value = "dettagliata"
                If Language.ContainsKey("visualdettagliata") Then
                    DropVoci.Text = Language("visualdettagliata")
                Else
                    DropVoci.Text = "visualdettagliata"
                End If
                DropDown.Items.Add(DropVoci)
            End If
            ' The selected mode comes from modalitavisualizza, else from the MODALITARIGHE
            ' setting, else classica. A value missing from the list makes DropDownList throw, and
            ' the caption is then skipped. For example, this happens with ritenute while azione is
            ' impostaesenzconai.
            If (Request("modalitavisualizza") & "").Trim <> "" Then
                DropDown.SelectedValue = (Request("modalitavisualizza") & "").Trim()
            Else
                If ListaFunzioni.ContainsKey("MODALITARIGHE") AndAlso (ListaFunzioni("MODALITARIGHE") & "").Trim <> "" Then
                    DropDown.SelectedValue = (ListaFunzioni("MODALITARIGHE") & "").Trim()
                Else
                    DropDown.SelectedValue = "classica"
                End If
            End If
            JsAjax = "app=" & TestoJs(Request("app"))
            JsAjax &= "&page=" & TestoJs(Request("page"))
            JsAjax &= "&azione=caricatabellarighe"
            JsAjax &= "&tab=" & TestoJs(Request("tab"))

            ' Each dropdown's value is read in the browser by its client id, so changing one
            ' dropdown keeps the other two choices in the reload.
            JsAjax &= "&modalitavisualizza='+ $('" & Me.ClientID & "_DropModalita').value +'"
            JsAjax &= "&findtiporiga='+ $('" & Me.ClientID & "_DropFindTipoRiga').value +'"
            JsAjax &= "&tipovisual='+ $('" & Me.ClientID & "_DropTipoVisual').value +'"
            GeneraUrl(JsAjax, True, False, True, False)
            DropDown.Attributes.Add("onchange", "AjaxExecute('" & JsAjax & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            Cella.Controls.Add(DropDown)

            Dim FindTipoRiga As String = ""
            If (Request("findtiporiga") & "").Trim() <> "" Then FindTipoRiga = Request("findtiporiga")

            Text = New Label
            If Language.ContainsKey("tiporiga") Then
                Text.Text = Language("tiporiga")
            Else
                Text.Text = "tiporiga"
            End If
            Cella.Controls.Add(Text)

            DropDown = New DropDownList
            DropDown.ID = "DropFindTipoRiga"
            DropDown.CssClass = "InputWhite"

            ' The blank first item clears the line-type filter. The other values are the
            ' TipoRigaCicloAttivo members that StampaTabellaRighe passes to the line query.
            DropDown.Items.Add(New ListItem("", ""))
            DropDown.Items.Add(New ListItem(If(Language.ContainsKey("classica"), Language("classica"), "classica"), TelnoVan.TelnoVan.TipoRigaCicloAttivo.Classico))
            DropDown.Items.Add(New ListItem(If(Language.ContainsKey("classicalibera"), Language("classicalibera"), "classicalibera"), TelnoVan.TelnoVan.TipoRigaCicloAttivo.ValoreConClassificazioneLibera))
            DropDown.Items.Add(New ListItem(If(Language.ContainsKey("solovalore"), Language("solovalore"), "solovalore"), TelnoVan.TelnoVan.TipoRigaCicloAttivo.SoloValore))
            DropDown.Items.Add(New ListItem(If(Language.ContainsKey("solovalorelibera"), Language("solovalorelibera"), "solovalorelibera"), TelnoVan.TelnoVan.TipoRigaCicloAttivo.SoloValoreConClassificazioneLibera))
            DropDown.Items.Add(New ListItem(If(Language.ContainsKey("descrittiva"), Language("descrittiva"), "descrittiva"), TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva))

            ' FindTipoRiga must be blank or one of these item values, otherwise this assignment
            ' throws like the mode selection above.
            DropDown.SelectedValue = FindTipoRiga
            DropDown.Attributes.Add("onchange", "AjaxExecute('" & JsAjax & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            Cella.Controls.Add(DropDown)


            Text = New Label
            If Language.ContainsKey("tipovisual") Then
                Text.Text = Language("tipovisual")
            Else
                Text.Text = "tipovisual"
            End If
            If Language.ContainsKey("tipovisualizzazione") Then
                Text.ToolTip = Language("tipovisualizzazione")
            Else
                Text.ToolTip = "tipovisualizzazione"
            End If
            Cella.Controls.Add(Text)

            DropDown = New DropDownList
            DropDown.ID = "DropTipoVisual"
            DropDown.CssClass = "InputWhite"
            ' "all" has blank text. It is the value StampaTabellaRighe uses when neither the
            ' request nor TIPOVISUALDEFAULTRICERCAFATTURA sets a view.
            DropVoci = New ListItem
            DropVoci.Value = "all"
            DropVoci.Text = ""
            DropDown.Items.Add(DropVoci)

            DropVoci = New ListItem
            DropVoci.Value = "evase"
            If Language.ContainsKey("evase") Then
                DropVoci.Text = Language("evase")
            Else
                DropVoci.Text = "evase"
            End If
            DropDown.Items.Add(DropVoci)

            DropVoci = New ListItem
            DropVoci.Value = "nonevase"
            If Language.ContainsKey("nonevase") Then
                DropVoci.Text = Language("nonevase")
            Else
                DropVoci.Text = "nonevase"
            End If
            DropDown.Items.Add(DropVoci)

            ' TipoVisual comes from StampaTabellaRighe, so a configured default other than all,
            ' evase or nonevase makes this assignment throw.
            DropDown.SelectedValue = TipoVisual
            DropDown.Attributes.Add("onchange", "AjaxExecute('" & JsAjax & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            Cella.Controls.Add(DropDown)


            Riga.Cells.Add(Cella)
            TabCaption.Rows.Add(Riga)
            ToolBar.Caption = TabCaption
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Function TestoJs(ByVal Valore As String) As String
        Return HttpUtility.JavaScriptStringEncode(Valore & "").Replace("\""", "\u0022")
    End Function
#End Region

End Class
