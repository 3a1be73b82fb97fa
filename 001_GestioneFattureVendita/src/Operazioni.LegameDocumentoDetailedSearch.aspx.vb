' Builds the popup content that lets a user link a sales invoice by hand to a sales order, a
' delivery note, another invoice or a job, and the insert and delete operations on the dt_legami
' link table, plus a detailed search window. The link form is rebuilt on each Ajax round trip from
' request values. Choosing a document type posts tipodocumento, picking a document in the search
' control adds chiavelegame, and the confirm button adds confermato=true. Generated client script
' finds child elements through ids prefixed with the control's ClientID, so the ids given to the
' dropdown, the search control and the container divs must stay in step with the script strings.
' Every method catches its own exceptions and records them with Utility.LogRecord against the
' logged-in user.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Loaders for the delivery note and sales order headers shown in the link summary; they are
    ''' used without a null check, so they must be set before a summary for those types is built.
    ''' </summary>
    Private FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    Private FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita
    Private FunzioniLegami As PWKernel.FunzioniLegami

#Region "LegaDocumento"
    ''' <summary>
    ''' Adds the link form to Window in stages: the header, then the document type dropdown, then a
    ''' search control for that type's head table once a type is posted, then a summary of the
    ''' selected document with a confirm button once a key is posted, and last an error row. Any
    ''' exception, including a non-numeric key reaching CInt, is logged and leaves Window without
    ''' the form table, because the table is added only as the final step.
    ''' </summary>
    Private Sub GeneraWindowLegaDocumento_Tabella(ByRef Window As WebWindow.WebWindow, _
                                                  ByVal Errore As String)
        Try
            ' Base query string for every Ajax call in the form; request values are
            ' JavaScript-escaped because the string ends up inside single-quoted script.
            Dim AzioneAjax As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            AzioneAjax = AzioneAjax & "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            AzioneAjax = AzioneAjax & "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' The quotes close and reopen the script literal so the dropdown's current value is
            ' read when the script runs: with a ClientID of ctl01 the string ends in
            ' tipodocumento='+ $('ctl01_DropTipoDocumento').value +'. The id matches the dropdown
            ' below because the user control prefixes child ids with its own ClientID.
            AzioneAjax = AzioneAjax & "&tipodocumento='+ $('" & Me.ClientID & "_DropTipoDocumento').value +'"
            GeneraUrl(AzioneAjax, False, False, True)
            ' Element that receives the Ajax response, taken from the container2 request value and
            ' escaped like the query string.
            Dim ContenitoreAjax As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2"))

            ' The header table goes into Window before this form's table, so it renders above it.
            GeneraWindowLegaDocumento_Tabella_Intestazione(Window)

            Dim Table As New WebControls.Table
            Table.CssClass = "InTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            Dim TRow As WebControls.TableRow
            Dim TCell As WebControls.TableCell

            ' Blank spacer row spanning both columns.
            TRow = New WebControls.TableRow
            TCell = New WebControls.TableCell
            TCell.ColumnSpan = 2
            TCell.Text = "&nbsp;"
            TRow.Cells.Add(TCell)
            Table.Rows.Add(TRow)

            ' Label column takes 35% and the control column 65%; the search row below uses the
            ' same split.
            TRow = New WebControls.TableRow
            TCell = New WebControls.TableCell
            TCell.Width = Unit.Percentage(35)
            TCell.CssClass = "BlueCell"
            ' Each Language lookup falls back to showing the key itself when no translation
            ' exists.
            If Language.ContainsKey("sceglitipodocumento") = True Then
                TCell.Text = Language("sceglitipodocumento")
            Else
                TCell.Text = "sceglitipodocumento"
            End If
            TRow.Cells.Add(TCell)
            TCell = New WebControls.TableCell
            TCell.Width = Unit.Percentage(65)

            Dim Drop As New WebControls.DropDownList
            Drop.ID = "DropTipoDocumento"
            Dim Item As WebControls.ListItem
            ' Empty first item, so no type is selected until the user picks one; posting its empty
            ' value hides the search row on the next render.
            Item = New WebControls.ListItem("", "")
            Drop.Items.Add(Item)
            Item = New WebControls.ListItem
            If Language.ContainsKey("ordinevendita") = True Then
                Item.Text = Language("ordinevendita")
            Else
                Item.Text = "ordinevendita"
            End If
            Item.Value = "ordinevendita"
            Drop.Items.Add(Item)
            Item = New WebControls.ListItem
            If Language.ContainsKey("ddtvendita") = True Then
                Item.Text = Language("ddtvendita")
            Else
                Item.Text = "ddtvendita"
            End If
            Item.Value = "ddtvendita"
            Drop.Items.Add(Item)
            Item = New WebControls.ListItem
            If Language.ContainsKey("fatturavendita") = True Then
                Item.Text = Language("fatturavendita")
            Else
                Item.Text = "fatturavendita"
            End If
            Item.Value = "fatturavendita"
            Drop.Items.Add(Item)
            Item = New WebControls.ListItem
            If Language.ContainsKey("commessa") = True Then
                Item.Text = Language("commessa")
            Else
                Item.Text = "commessa"
            End If
            Item.Value = "commessa"
            Drop.Items.Add(Item)
            ' Changing the type switches off the window's keyboard handlers and re-renders the
            ' whole form via Ajax with the new tipodocumento; chiavelegame is not part of
            ' AzioneAjax, so a document chosen earlier is dropped.
            Drop.Attributes.Add("onchange", "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');AjaxExecute('" & AzioneAjax & "','" & ContenitoreAjax & "','POST','windowlegamidocumento');")
            ' Restores the selection across round trips; a posted value that matches none of the
            ' five items makes ASP.NET throw here, and the Catch logs it.
            Drop.SelectedValue = If(Request("tipodocumento") Is Nothing, "", Request("tipodocumento"))
            TCell.Controls.Add(Drop)
            TRow.Cells.Add(TCell)
            Table.Rows.Add(TRow)

            ' The search row appears only when a type has been posted; for a value outside the
            ' four known types the label cell stays empty and no search control is added.
            If If(Request("tipodocumento") Is Nothing, "", Request("tipodocumento")) <> "" Then
                TRow = New WebControls.TableRow
                TCell = New WebControls.TableCell
                TCell.Width = Unit.Percentage(35)
                TCell.CssClass = "BlueCell"
                Select Case Request("tipodocumento")
                    Case "ordinevendita"
                        If Language.ContainsKey("ordinevendita") = True Then
                            TCell.Text = Language("ordinevendita")
                        Else
                            TCell.Text = "ordinevendita"
                        End If
                    Case "ddtvendita"
                        If Language.ContainsKey("ddtvendita") = True Then
                            TCell.Text = Language("ddtvendita")
                        Else
                            TCell.Text = "ddtvendita"
                        End If
                    Case "fatturavendita"
                        If Language.ContainsKey("fatturavendita") = True Then
                            TCell.Text = Language("fatturavendita")
                        Else
                            TCell.Text = "fatturavendita"
                        End If
                    Case "commessa"
                        If Language.ContainsKey("commessa") = True Then
                            TCell.Text = Language("commessa")
                        Else
                            TCell.Text = "commessa"
                        End If
                End Select
                TRow.Cells.Add(TCell)
                TCell = New WebControls.TableCell
                ' Each branch builds the same search control over a different head table, showing
                ' key and number for orders, delivery notes and invoices; no code or description
                ' field is set for jobs.
                Select Case Request("tipodocumento")
                    Case "ordinevendita"
                        ' Container4 and Container5 are the client ids of the divs that
                        ' GeneraWindowDetailedSearch adds to this control.
                        Dim Ricerca As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaDocumento", "dt_ordven_head", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
                        Ricerca.Width = Unit.Percentage(98)
                        Ricerca.CodeField = "CHIAVE"
                        Ricerca.DescriptionField = "NUMEROORDINE"
                        Ricerca.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                        ' Pre-fills the key chosen earlier so the selection survives the
                        ' re-render.
                        If If(Request("chiavelegame"), "").Trim <> "" Then Ricerca.Value = Request("chiavelegame")
                        Dim AzioneAjaxRicerca As String = AzioneAjax
                        ' Adds the selected key, read when the script runs from the hidden element
                        ' named after the search control, to the type already carried by
                        ' AzioneAjax.
                        AzioneAjaxRicerca = AzioneAjaxRicerca & "&chiavelegame='+ $('" & Me.ClientID & "_RicercaDocumento_Hidden').value +'"
                        Ricerca.OnChangeValue = "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');AjaxExecute('" & AzioneAjaxRicerca & "','" & ContenitoreAjax & "','POST','windowlegamidocumento');"
                        Ricerca.HighLight = True
                        TCell.Controls.Add(Ricerca)
                    Case "ddtvendita"
                        Dim Ricerca As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaDocumento", "dt_ddtven_head", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
                        Ricerca.Width = Unit.Percentage(98)
                        Ricerca.CodeField = "CHIAVE"
                        Ricerca.DescriptionField = "NUMERODDT"
                        Ricerca.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                        If If(Request("chiavelegame"), "").Trim <> "" Then Ricerca.Value = Request("chiavelegame")
                        Dim AzioneAjaxRicerca As String = AzioneAjax
                        AzioneAjaxRicerca = AzioneAjaxRicerca & "&chiavelegame='+ $('" & Me.ClientID & "_RicercaDocumento_Hidden').value +'"
                        Ricerca.OnChangeValue = "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');AjaxExecute('" & AzioneAjaxRicerca & "','" & ContenitoreAjax & "','POST','windowlegamidocumento');"
                        Ricerca.HighLight = True
                        TCell.Controls.Add(Ricerca)
                    Case "fatturavendita"
                        Dim Ricerca As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaDocumento", "dt_fatven_head", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
                        Ricerca.Width = Unit.Percentage(98)
                        Ricerca.CodeField = "CHIAVE"
                        Ricerca.DescriptionField = "NUMEROFATTURA"
                        Ricerca.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                        If If(Request("chiavelegame"), "").Trim <> "" Then Ricerca.Value = Request("chiavelegame")
                        Dim AzioneAjaxRicerca As String = AzioneAjax
                        AzioneAjaxRicerca = AzioneAjaxRicerca & "&chiavelegame='+ $('" & Me.ClientID & "_RicercaDocumento_Hidden').value +'"
                        Ricerca.OnChangeValue = "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');AjaxExecute('" & AzioneAjaxRicerca & "','" & ContenitoreAjax & "','POST','windowlegamidocumento');"
                        Ricerca.HighLight = True
                        TCell.Controls.Add(Ricerca)
                    Case "commessa"
                        Dim Ricerca As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaDocumento", "dt_commes", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
                        Ricerca.Width = Unit.Percentage(98)
                        If If(Request("chiavelegame"), "").Trim <> "" Then Ricerca.Value = Request("chiavelegame")
                        Dim AzioneAjaxRicerca As String = AzioneAjax
                        AzioneAjaxRicerca = AzioneAjaxRicerca & "&chiavelegame='+ $('" & Me.ClientID & "_RicercaDocumento_Hidden').value +'"
                        Ricerca.OnChangeValue = "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');AjaxExecute('" & AzioneAjaxRicerca & "','" & ContenitoreAjax & "','POST','windowlegamidocumento');"
                        Ricerca.HighLight = True
                        TCell.Controls.Add(Ricerca)
                End Select
                TRow.Cells.Add(TCell)
                Table.Rows.Add(TRow)
            End If

            ' Summary and confirm rows appear only for a non-blank key; if tipodocumento is
            ' missing, the summary cell stays empty but the button is still shown.
            If If(Request("chiavelegame"), "").Trim <> "" Then
                TRow = New WebControls.TableRow
                TCell = New WebControls.TableCell
                TCell.ColumnSpan = 2
                TCell.Text = "&nbsp;"
                TRow.Cells.Add(TCell)
                Table.Rows.Add(TRow)

                TRow = New WebControls.TableRow
                TCell = New WebControls.TableCell
                TCell.ColumnSpan = 2
                Select Case Request("tipodocumento")
                    Case "ordinevendita"
                        ' The key goes through CInt, so a non-numeric value throws and the whole
                        ' form is lost to the Catch.
                        Dim OrdineVendita As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(CInt(Request("chiavelegame")))
                        If Language.ContainsKey("haiselezionatolordine") = True Then
                            TCell.Text = Language("haiselezionatolordine")
                        Else
                            TCell.Text = "haiselezionatolordine"
                        End If
                        TCell.Text = TCell.Text & " <b>" & OrdineVendita.NumeroOrdine & "</b> "
                        If Language.ContainsKey("del") = True Then
                            TCell.Text = TCell.Text & Language("del")
                        Else
                            TCell.Text = TCell.Text & "del"
                        End If
                        ' The date is held as yyyyMMdd digits: it is turned into a string, parsed
                        ' with a culture-independent format info and rewritten as dd/MM/yyyy.
                        TCell.Text = TCell.Text & " " & Date.ParseExact(CStr(OrdineVendita.DataOrdine), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    Case "ddtvendita"
                        Dim DDTVendita As PWKernel.FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(CInt(Request("chiavelegame")))
                        If Language.ContainsKey("haiselezionatoladdt") = True Then
                            TCell.Text = Language("haiselezionatoladdt")
                        Else
                            TCell.Text = "haiselezionatoladdt"
                        End If
                        TCell.Text = TCell.Text & " <b>" & DDTVendita.NumeroDDT & "</b> "
                        If Language.ContainsKey("del") = True Then
                            TCell.Text = TCell.Text & Language("del")
                        Else
                            TCell.Text = TCell.Text & "del"
                        End If
                        TCell.Text = TCell.Text & " " & Date.ParseExact(CStr(DDTVendita.DataDDT), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    Case "fatturavendita"
                        ' Invoice and job loaders are created here on each call from Login, unlike
                        ' the order and delivery note loaders held in fields.
                        Dim FunzioniFattureVendita As New PWKernel.FunzioniFattureVendita(Login)
                        Dim FatturaVendita As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(CInt(Request("chiavelegame")))
                        If Language.ContainsKey("haiselezionatolafattura") = True Then
                            TCell.Text = Language("haiselezionatolafattura")
                        Else
                            TCell.Text = "haiselezionatolafattura"
                        End If
                        TCell.Text = TCell.Text & " <b>" & FatturaVendita.NumeroFattura & "</b> "
                        If Language.ContainsKey("del") = True Then
                            TCell.Text = TCell.Text & Language("del")
                        Else
                            TCell.Text = TCell.Text & "del"
                        End If
                        TCell.Text = TCell.Text & " " & Date.ParseExact(CStr(FatturaVendita.DataFattura), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    Case "commessa"
                        Dim FunzioniCommessa As New PWKernel.FunzioniCommessa(Login)
                        ' Job keys are passed as the raw string, not converted to Integer; only
                        ' the description is shown, with no date.
                        Dim Commessa As PWKernel.FunzioniCommessa.TestataCommessa = FunzioniCommessa.RecuperaTestataCommessa(Request("chiavelegame"), False)
                        If Language.ContainsKey("haiselezionatolacommessa") = True Then
                            TCell.Text = Language("haiselezionatolacommessa")
                        Else
                            TCell.Text = "haiselezionatolacommessa"
                        End If
                        TCell.Text = TCell.Text & " <b>" & Commessa.Descrizione & "</b>"
                End Select
                TRow.Cells.Add(TCell)
                Table.Rows.Add(TRow)

                ' Confirm row, right-aligned under the summary.
                TRow = New WebControls.TableRow
                TCell = New WebControls.TableCell
                TCell.ColumnSpan = 2
                TCell.HorizontalAlign = WebControls.HorizontalAlign.Right
                ' Its client id, ClientID_ButtonConferma, is the id the detailed search key
                ' manager maps the Enter key to.
                Dim ButtonSalva As New HtmlControls.HtmlInputButton
                ButtonSalva.ID = "ButtonConferma"
                ButtonSalva.Attributes.Add("class", "ButtonBlue")
                If Language.ContainsKey("conferma") = True Then
                    ButtonSalva.Value = Language("conferma")
                Else
                    ButtonSalva.Value = "conferma"
                End If
                Dim AzioneAjaxSalva As String = AzioneAjax
                AzioneAjaxSalva = AzioneAjaxSalva & "&chiavelegame='+ $('" & Me.ClientID & "_RicercaDocumento_Hidden').value +'"
                ' Same call as a search change plus confermato=true; this is the only script in
                ' the form that posts that flag.
                ButtonSalva.Attributes.Add("onclick", "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');AjaxExecute('" & AzioneAjaxSalva & "&confermato=true','" & ContenitoreAjax & "','POST','windowlegamidocumento')")
                TCell.Controls.Add(ButtonSalva)
                TRow.Cells.Add(TCell)
                Table.Rows.Add(TRow)
            End If

            ' Only whether Errore is non-empty matters; the text shown is always the
            ' er_aggiungilegamemanuale translation or that key.
            If Errore <> "" Then
                TRow = New WebControls.TableRow
                TCell = New WebControls.TableCell
                TCell.ColumnSpan = 2
                TCell.CssClass = "BoldRedCell"
                If Language.ContainsKey("er_aggiungilegamemanuale") = True Then
                    TCell.Text = Language("er_aggiungilegamemanuale")
                Else
                    TCell.Text = "er_aggiungilegamemanuale"
                End If
                TRow.Cells.Add(TCell)
                Table.Rows.Add(TRow)
            End If

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Title strip of the link window: a 60-pixel icon cell styled by the IconDiv FattureVendita
    ''' classes and the translated legamidocumento caption.
    ''' </summary>
    Private Sub GeneraWindowLegaDocumento_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim TCell As WebControls.TableCell
            Dim TRow As New WebControls.TableRow

            TCell = New WebControls.TableCell
            TCell.Width = Unit.Pixel(60)
            Dim IconDiv As New HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            TCell.Controls.Add(IconDiv)
            TRow.Cells.Add(TCell)

            TCell = New WebControls.TableCell
            If Language.ContainsKey("legamidocumento") = True Then
                TCell.Text = Language("legamidocumento")
            Else
                TCell.Text = "legamidocumento"
            End If
            TRow.Cells.Add(TCell)
            Table.Rows.Add(TRow)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one dt_legami row between the invoice in chiavefattura and the document in
    ''' chiavelegame and returns the library's result. The key order follows the type labels: for
    ''' orders and delivery notes the selected document comes first and the invoice second, and for
    ''' another invoice or a job the current invoice comes first. A missing or unknown tipodocumento
    ''' inserts nothing and returns False, and a logged exception also gives False.
    ''' </summary>
    Private Function CreaLegameDocumentoManuale() As Boolean
        Try
            ' A local instance built from Login is used here, not the class field of the same
            ' name.
            Dim FunzioniLegami As New PWKernel.FunzioniLegami(Login)
            Dim LegameInserito As Boolean = False
            Select Case Request("tipodocumento")
                Case "ordinevendita"
                    LegameInserito = FunzioniLegami.InserisciLegame(Login.DBAziendaString, "dt_legami", Request("chiavelegame"), Request("chiavefattura"), "ORDINEVENDITA", "FATTURAVENDITA", True)
                Case "ddtvendita"
                    LegameInserito = FunzioniLegami.InserisciLegame(Login.DBAziendaString, "dt_legami", Request("chiavelegame"), Request("chiavefattura"), "DDTVENDITA", "FATTURAVENDITA", True)
                Case "fatturavendita"
                    LegameInserito = FunzioniLegami.InserisciLegame(Login.DBAziendaString, "dt_legami", Request("chiavefattura"), Request("chiavelegame"), "FATTURAVENDITA", "FATTURAVENDITA", True)
                Case "commessa"
                    LegameInserito = FunzioniLegami.InserisciLegame(Login.DBAziendaString, "dt_legami", Request("chiavefattura"), Request("chiavelegame"), "FATTURAVENDITA", "COMMESSA", True)
            End Select
            Return LegameInserito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes links identified by chiavepadre, tipopadre, chiavefiglio and tipofiglio from the
    ''' request, filtered by equality. Returns True only when EliminaLegame reports more than zero,
    ''' so deleting nothing gives False, as does any logged exception.
    ''' </summary>
    Private Function EliminaLegameDocumentoManuale() As Boolean
        Try
            Dim FunzioniLegami As New PWKernel.FunzioniLegami(Login)
            If FunzioniLegami.EliminaLegame(Login.DBAziendaString, "dt_legami", Request("chiavepadre"), Request("tipopadre"), PWKernel.FunzioniLegami.TipiLegami.Padre, Request("chiavefiglio"), Request("tipofiglio"), PWKernel.FunzioniLegami.FiltroLegame.Uguaglianza, True) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "DetailedSearch"
    ''' <summary>
    ''' Creates the 800x350 detailed search window in container2, fills it through
    ''' GeneraWindowDetailedSearch_Tabella, then adds the keyboard managers and two empty divs to
    ''' this control.
    ''' </summary>
    Private Sub GeneraWindowDetailedSearch()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "detailedsearch", True, Request("container2"))
            If Language.ContainsKey("detailedsearch") Then
                Window.Title = Language("detailedsearch")
            Else
                Window.Title = "detailedsearch"
            End If
            Window.Width = 800
            Window.Height = 350
            GeneraWindowDetailedSearch_Tabella(Window)
            ' On close, the action and function key lists named below are switched off, so their
            ' keys stop reacting once the window is gone.
            Window.OnCloseWindow &= "DeActivateActionKeyList('detailedsearch');DeActivateFunctionKeyList('tooldetailedsearch');"
            Controls.Add(Window)

            ' Enter triggers the element with client id ClientID_ButtonConferma; the list name
            ' detailedsearch matches the one switched off on close.
            Dim KeysActions As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            KeysActions.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyManager As New ControlliGrafici.KeyboardManager(Login, KeysActions, "detailedsearch")
            Controls.Add(KeyManager)

            ' An empty function-key list registered under tooldetailedsearch, the name the close
            ' script switches off.
            Dim KeysFunction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            Dim KeyFManager = New ControlliGrafici.KeyboardManager(Login, KeysFunction, "tooldetailedsearch")
            Controls.Add(KeyFManager)

            ' These divs get the client ids ClientID_Container4 and ClientID_Container5, the
            ' targets passed to the search controls of the link form.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Title strip for the detailed search window: an icon cell with the IconDiv OrdiniVendita
    ''' classes and the translated detailedsearch caption.
    ''' </summary>
    Private Sub GeneraWindowDetailedSearch_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim TCell As WebControls.TableCell
            Dim TRow As New WebControls.TableRow

            TCell = New WebControls.TableCell
            TCell.Width = Unit.Pixel(60)
            Dim IconDiv As New HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv OrdiniVendita")
            TCell.Controls.Add(IconDiv)
            TRow.Cells.Add(TCell)

            TCell = New WebControls.TableCell
            If Language.ContainsKey("detailedsearch") = True Then
                TCell.Text = Language("detailedsearch")
            Else
                TCell.Text = "detailedsearch"
            End If
            TRow.Cells.Add(TCell)
            Table.Rows.Add(TRow)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
