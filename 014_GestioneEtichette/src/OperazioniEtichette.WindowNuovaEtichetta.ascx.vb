' Builds the "new label" window of the labels user control and checks the data it posts before a
' label is generated. GeneraWindowNuovaEtichetta creates the window, fills it through
' GeneraWindowNuovaEtichetta_Tabella (which first adds the header from
' GeneraWindowNuovaEtichetta_Tabella_Intestazione), and then adds keyboard managers and two
' autocomplete divs. The form is progressive: each choice (label type, product, lot) posts back
' through AjaxExecute and the window is rebuilt from the request values, showing more rows each
' time. The confirm button adds confermato=true to the post, and ControllaDatiEtichetta validates
' those same request keys, returning a message key or an empty string.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel
Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl
    'Dichiarazione dei campi condivisi dalle procedure della pagina
    Dim NumeroRigheAutocompletamento As Integer

#Region "Gestione Finestra Nuova Etichetta"
    ''' <summary>
    ''' Builds the whole window in a fixed order: window, form content, then keyboard managers and
    ''' autocomplete divs. Any exception is logged and swallowed, so the caller gets no signal and
    ''' the page may be left with only the controls added before the failure.
    ''' </summary>
    Private Sub GeneraWindowNuovaEtichetta()
        Try
            'Generazione della window contenitore, le impostazioni quali le dimensioni assolute ed
            'il posizionamento rimangono possono essere sovrascritte
            Dim Window As New WebWindow.WebWindow(Login, "windownuovaetichetta", True, Request("container2"))
            ' When a translation key is missing from Language, the key itself is shown as the
            ' text. Every label in this file follows this same fallback.
            If Language.ContainsKey("nuovaetichetta") = True Then
                Window.Title = Language.Item("nuovaetichetta")
            Else
                Window.Title = "nuovaetichetta"
            End If
            ' Fixed size in pixels. Per the comment above, size and position may still be
            ' overridden.
            Window.Width = 600
            Window.Height = 400
            ' The form is built into the window before the window is added to Me.Controls, so the
            ' header and main tables end up inside it.
            GeneraWindowNuovaEtichetta_Tabella(Window)

            'Aggiunta della window contenitore all'oggetto
            Me.Controls.Add(Window)

            'Generazione della keyboard manager
            'impostazione dei comandi associati alla tastiera
            Dim KeyboardList As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client id of ButtonConferma. That button is rendered only in
            ' some form states (see GeneraWindowNuovaEtichetta_Tabella). The keyboard manager ids
            ' "windownuovaetichetta" and "toolwindownuovaetichetta" are the same names passed to
            ' DeActivateActionKeyList and DeActivateFunctionKeyList before every Ajax post below.
            KeyboardList = New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            KeyboardList.EnterKey = Me.ClientID + "_ButtonConferma"

            'Generazione dell'oggeto
            Dim KeyBoard As New ControlliGrafici.KeyboardManager(Login, KeyboardList, "windownuovaetichetta")

            'Aggiunta dell'oggetto agli elementi della pagina
            Me.Controls.Add(KeyBoard)

            'Generazione della keyboard manager
            Dim FunctionKeyBoard As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindownuovaetichetta")

            'Aggiunta dell'oggetto agli elementi della pagina
            Me.Controls.Add(FunctionKeyBoard)

            'Generazione del div per la visualizzazione dell'autocompletamento iniziale del codice prodotto
            Dim Container01 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' Every PopupRicerca built below is given Me.ClientID & "_Container4" and
            ' "_Container5" for its autocomplete output, so these IDs must stay in step with those
            ' constructor arguments.
            Container01.ID = "Container4"
            Me.Controls.Add(Container01)

            'Generazione del div per la visualizzazione dell'autocompletamento iniziale della descrizione prodotto
            Container01 = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container01.ID = "Container5"
            Me.Controls.Add(Container01)

        Catch ex As Exception
            ' Only logs. The exception is not rethrown.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a one-row table above the form, with an icon cell 60 pixels wide and a cell holding the
    ''' translated explanation text. It is called only from GeneraWindowNuovaEtichetta_Tabella, so
    ''' it runs before the main table is added.
    ''' </summary>
    Private Sub GeneraWindowNuovaEtichetta_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As System.Web.UI.WebControls.Table
            Dim Riga As System.Web.UI.WebControls.TableRow
            Dim Cella As System.Web.UI.WebControls.TableCell
            Dim Container As System.Web.UI.HtmlControls.HtmlGenericControl

            'Dichiarazione della tabella
            Tabella = New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            'Generazione della riga
            Riga = New System.Web.UI.WebControls.TableRow

            'Generazione della colonna
            Cella = New System.Web.UI.WebControls.TableCell
            Cella.Width = System.Web.UI.WebControls.Unit.Pixel(60)

            'Generazione del div contenente il logo
            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' The icon comes purely from CSS classes. The div has no content of its own.
            Container.Attributes.Add("Class", "IconDiv Barcode")
            Cella.Controls.Add(Container)
            Riga.Cells.Add(Cella)

            'Generazione della colonna
            Cella = New System.Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionenuovaetichetta") = True Then
                Cella.Text = Language.Item("spiegazionenuovaetichetta")
            Else
                Cella.Text = "spiegazionenuovaetichetta"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            ' The header is added straight to the window, so it stays visible even if building the
            ' main form fails afterwards.
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the main form table from the current request values, using one ODBC connection for
    ''' all lookups. The label type drop-down always comes first. If the selected type needs no
    ''' product, it adds holder and/or period rows and a confirm button. Otherwise it adds a product
    ''' search and, once a product is chosen, optional lot, stock, holder, period and quantity rows.
    ''' Client scripts find controls by Me.ClientID plus "_" plus the IDs set here, so renaming an
    ''' ID means changing the matching script strings as well.
    ''' </summary>
    Private Sub GeneraWindowNuovaEtichetta_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim cn As New Odbc.OdbcConnection
        Try
            ' The connection is opened before any lookup. The Finally block closes it on every
            ' path, including exceptions.
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            ' The header goes in before the main table. Because the main table is added only at
            ' the end, a failure in between leaves the header alone in the window.
            GeneraWindowNuovaEtichetta_Tabella_Intestazione(Window)

            Dim Tabella As System.Web.UI.WebControls.Table
            Dim Riga As System.Web.UI.WebControls.TableRow
            Dim Cella As System.Web.UI.WebControls.TableCell
            Dim CellaIcona As System.Web.UI.WebControls.TableCell
            Dim Container As System.Web.UI.HtmlControls.HtmlGenericControl

            'Dichiarazione della tabella
            Tabella = New System.Web.UI.WebControls.Table
            Tabella.CssClass = "InTable"
            Tabella.CellPadding = 2
            Tabella.CellSpacing = 2

            'Generazione della riga
            Riga = New System.Web.UI.WebControls.TableRow

            'Generazione della cella che conterrà il tipo di etichetta da generare
            Cella = New System.Web.UI.WebControls.TableCell()
            Cella.CssClass = "BlueCell"
            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
            If Language.ContainsKey("tipoetichetta") = True Then
                Cella.Text = Language.Item("tipoetichetta")
            Else
                Cella.Text = "tipoetichetta"
            End If
            Riga.Cells.Add(Cella)

            'Genero la cella che conterrà la dropdownlist
            Cella = New System.Web.UI.WebControls.TableCell()
            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
            Dim DropTipoEtichetta As New System.Web.UI.WebControls.DropDownList
            ' The ID DropTipoEtichetta is read client-side as Me.ClientID_DropTipoEtichetta in
            ' every Ajax URL built below.
            DropTipoEtichetta.ID = "DropTipoEtichetta"

            'Creo la lista opzionale dalle anagrafiche etichette
            Dim OpzioneVuota As New System.Web.UI.WebControls.ListItem("", "")
            ' A blank first entry with an empty value means "no type selected". Re-rendering with
            ' that value skips the whole detail section below.
            DropTipoEtichetta.Items.Add(OpzioneVuota)
            ' Reads every label type. Rows become options with DESCRIZIONE as the text and CODICE
            ' as the value, in the order the query returns them.
            Dim StringaSql As String = "SELECT * FROM an_etichette"
            Dim cmd As New System.Data.Odbc.OdbcCommand(StringaSql, cn)
            Dim Dac As New System.Data.Odbc.OdbcDataAdapter(cmd)
            Dim Dt As New DataTable
            Dac.Fill(Dt)
            For Each Riga1 In Dt.Rows
                OpzioneVuota = New System.Web.UI.WebControls.ListItem(Riga1.Item("DESCRIZIONE"), Riga1.Item("CODICE"))
                DropTipoEtichetta.Items.Add(OpzioneVuota)
            Next
            'Se è stata già selezionata un'etichetta rimetto inalterata la selezione
            If (Request("tipoetichetta") & "").Trim() <> "" Then
                ' Restores the earlier choice after an Ajax re-render. Setting SelectedValue to a
                ' value not among the loaded options makes ASP.NET throw, which lands in the Catch
                ' and leaves the main table unrendered.
                DropTipoEtichetta.SelectedValue = Request("tipoetichetta") & ""
            End If
            Cella.Controls.Add(DropTipoEtichetta)
            ' Server-side parameters app, page and azione are URL-encoded and carried through each
            ' re-render so the request reaches the same page and action.
            Dim ParametriAggiuntiviUrl As String = "app=" + System.Web.HttpUtility.UrlEncode(Request("app"))
            ParametriAggiuntiviUrl += "&page=" + System.Web.HttpUtility.UrlEncode(Request("page"))
            ParametriAggiuntiviUrl += "&azione=" + System.Web.HttpUtility.UrlEncode(Request("azione"))
            ' The fragment closes the JavaScript string literal, concatenates the drop-down's live
            ' value, and reopens the literal. It therefore works only once the string is embedded
            ' between the single quotes of AjaxExecute('...') below.
            ParametriAggiuntiviUrl += "&tipoetichetta='+ $('" + Me.ClientID + "_DropTipoEtichetta').value +'"
            ' GeneraUrl is called on the parameter string before it is embedded in the script
            ' below. The same call, with the same flags, precedes every AjaxExecute in this
            ' method.
            Me.GeneraUrl(ParametriAggiuntiviUrl, True, True, True, False)
            ' On change, the keyboard lists are deactivated and the window is re-posted into the
            ' container named by Request("container2"). The rebuilt form then shows the fields for
            ' the new type. The container name is JavaScript-escaped because it sits inside a
            ' quoted script argument.
            DropTipoEtichetta.Attributes.Add("onchange", "DeActivateActionKeyList('windownuovaetichetta');DeActivateFunctionKeyList('toolwindownuovaetichetta');AjaxExecute('" + ParametriAggiuntiviUrl + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windownuovaetichetta',false);")
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            'Se è stato selezionato un tipo di etichetta mostro le varie proprietà utili alla compilazione del form
            If Request("tipoetichetta") & "" <> "" Then
                Dim AnagraficaEtichetta As FunzioniEtichette.AnagraficaEtichetta
                ' CInt on a non-numeric tipoetichetta throws. The error is caught and logged, and
                ' the window keeps only the header.
                AnagraficaEtichetta = FunzioniEtichette.RecuperaAnagraficaEtichetta(
                    cn,
                    CInt((Request("tipoetichetta") & "").Trim()))
                ' An empty Codice means no label type was found. Throwing here skips the rest of
                ' the form, and only the header remains.
                If (AnagraficaEtichetta.Codice & "").Trim() = "" Then
                    Throw New Exception("er_RecuperaAnagraficaEtichetta")
                End If

                'Se l'anagrafica contiene l'informazione sull'intestatario generico mostro la form per la selzione di un'intestatario generico
                If AnagraficaEtichetta.NecessitaProdotto = False Then
                    'Non mostro i dati prodotto
                    'Mostro i dati legati all'etichetta, intestatario o chiave generica 
                    If AnagraficaEtichetta.NecessitaIntestatario = True Then
                        'Inserisco l'opzione eneria di riferimento soltanto se richiesto altrimenti no
                        Riga = New System.Web.UI.WebControls.TableRow
                        ' Holder row for types without a product. It is shown only when the type
                        ' asks for a holder.
                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
                        Cella.CssClass = "BlueCell"
                        If Language.ContainsKey("intestatario") = True Then
                            Cella.Text = Language.Item("intestatario")
                        Else
                            Cella.Text = "intestatario"
                        End If
                        Riga.Cells.Add(Cella)

                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
                        ' Searches an_enti and shows RAGIONE as the description. The ID
                        ' "RicercaIntestatario" is what the confirm script reads back as
                        ' Me.ClientID_RicercaIntestatario_Hidden.
                        Dim PopUpRicercaEnteriIntestatario As New PopUpRicerca.PopupRicerca(Login, "RicercaIntestatario", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                        PopUpRicercaEnteriIntestatario.Width = System.Web.UI.WebControls.Unit.Percentage(95)
                        PopUpRicercaEnteriIntestatario.DescriptionField = "RAGIONE"
                        ' Restores the chosen holder on re-render only when a non-blank value was
                        ' posted.
                        If (Request("intestatario") & "").Trim() <> "" Then
                            PopUpRicercaEnteriIntestatario.Value = Request("intestatario")
                        End If
                        Cella.Controls.Add(PopUpRicercaEnteriIntestatario)
                        Riga.Cells.Add(Cella)
                        Tabella.Rows.Add(Riga)
                    End If

                    ' Period is plain free text. No format is enforced here or in
                    ' ControllaDatiEtichetta, which only checks that it is not empty.
                    If AnagraficaEtichetta.NecessitaPeriodo = True Then
                        Riga = New System.Web.UI.WebControls.TableRow
                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
                        Cella.CssClass = "BlueCell"
                        If Language.ContainsKey("periodo") = True Then
                            Cella.Text = Language.Item("periodo")
                        Else
                            Cella.Text = "periodo"
                        End If
                        Riga.Cells.Add(Cella)

                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
                        Dim TextboxPeriodo As New System.Web.UI.WebControls.TextBox
                        TextboxPeriodo.ID = "TextPeriodo"
                        TextboxPeriodo.Width = System.Web.UI.WebControls.Unit.Percentage(95)
                        TextboxPeriodo.CssClass = "InputWhite"
                        If (Request("periodo") & "").Trim() <> "" Then
                            TextboxPeriodo.Text = Request("periodo")
                        End If
                        Cella.Controls.Add(TextboxPeriodo)
                        Riga.Cells.Add(Cella)
                        Tabella.Rows.Add(Riga)
                    End If
                    ' An empty full-width row spaces the confirm button away from the fields.
                    Riga = New System.Web.UI.WebControls.TableRow
                    Cella = New System.Web.UI.WebControls.TableCell
                    Cella.ColumnSpan = 2
                    Cella.Text = "&nbsp;"
                    Riga.Cells.Add(Cella)
                    Tabella.Rows.Add(Riga)
                    Riga = New System.Web.UI.WebControls.TableRow
                    Cella = New System.Web.UI.WebControls.TableCell
                    Cella.ColumnSpan = 2
                    Cella.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right
                    ' The ID ButtonConferma matches the Enter binding set in
                    ' GeneraWindowNuovaEtichetta. Without this button, Enter has no target.
                    Dim Button = New System.Web.UI.HtmlControls.HtmlInputButton
                    Button.ID = "ButtonConferma"
                    Button.Attributes.Add("class", "ButtonBlue")
                    If Language.ContainsKey("conferma") = True Then
                        Button.Value = Language.Item("conferma")
                    Else
                        Button.Value = "conferma"
                    End If
                    ParametriAggiuntiviUrl = "app=" + System.Web.HttpUtility.UrlEncode(Request("app"))
                    ParametriAggiuntiviUrl += "&page=" + System.Web.HttpUtility.UrlEncode(Request("page"))
                    ParametriAggiuntiviUrl += "&azione=" + System.Web.HttpUtility.UrlEncode(Request("azione"))
                    ' confermato=true marks this post as a confirmation rather than a re-render.
                    ' The product-less path always sends an empty prodotto and numpezzi=0, and no
                    ' numeroetichette.
                    ParametriAggiuntiviUrl += "&confermato=true"
                    ParametriAggiuntiviUrl += "&tipoetichetta='+ $('" + Me.ClientID + "_DropTipoEtichetta').value +'"
                    ' Holder and period values are appended only when their controls were rendered
                    ' above, so the script never reads an element that does not exist.
                    If AnagraficaEtichetta.NecessitaIntestatario Then
                        ParametriAggiuntiviUrl += "&intestatario='+ $('" + Me.ClientID + "_RicercaIntestatario_Hidden').value +'"
                    End If
                    If AnagraficaEtichetta.NecessitaPeriodo Then
                        ParametriAggiuntiviUrl += "&periodo='+ $('" + Me.ClientID + "_TextPeriodo').value +'"
                    End If
                    ParametriAggiuntiviUrl += "&prodotto="
                    ParametriAggiuntiviUrl += "&numpezzi=0"
                    Me.GeneraUrl(ParametriAggiuntiviUrl, True, True, True, False)
                    ' Same post pattern as the drop-down, but it carries the confirmation flag and
                    ' every field value shown for this type.
                    Button.Attributes.Add("OnClick", "DeActivateActionKeyList('windownuovaetichetta');DeActivateFunctionKeyList('toolwindownuovaetichetta');AjaxExecute('" + ParametriAggiuntiviUrl + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windownuovaetichetta');")
                    Cella.Controls.Add(Button)
                    Riga.Cells.Add(Cella)
                    Tabella.Rows.Add(Riga)
                Else
                    'L'etichetta è soggetta alla presenza di un prodotto
                    'Genero il popup di ricerca del prodotto
                    Riga = New System.Web.UI.WebControls.TableRow
                    ' Product branch: the product search is always shown first. The other rows
                    ' depend on whether a product was already posted.
                    Cella = New System.Web.UI.WebControls.TableCell
                    Cella.CssClass = "BlueCell"
                    Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
                    If Language.ContainsKey("prodotto") = True Then
                        Cella.Text = Language.Item("prodotto")
                    Else
                        Cella.Text = "prodotto"
                    End If
                    Riga.Cells.Add(Cella)

                    Cella = New System.Web.UI.WebControls.TableCell
                    Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
                    ' Searches an_prod with a large results window of 1200 by 500 pixels.
                    Dim PopUpRicercaProdotto As New PopUpRicerca.PopupRicerca(Login, "RicercaProdotto", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    PopUpRicercaProdotto.Width = System.Web.UI.WebControls.Unit.Percentage(95)
                    PopUpRicercaProdotto.HeightWindow = 500
                    PopUpRicercaProdotto.WidthWindow = 1200
                    ' Uses the shared field NumeroRigheAutocompletamento as the limit on
                    ' autocomplete rows. As an Integer field, it is 0 unless assigned.
                    PopUpRicercaProdotto.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    ' If() turns a missing prodotto into an empty string, so the popup starts
                    ' blank on the first render of this type.
                    PopUpRicercaProdotto.Value = If(Request("prodotto"), "")
                    ParametriAggiuntiviUrl = "app=" + System.Web.HttpUtility.UrlEncode(Request("app"))
                    ParametriAggiuntiviUrl += "&page=" + System.Web.HttpUtility.UrlEncode(Request("page"))
                    ParametriAggiuntiviUrl += "&azione=" + System.Web.HttpUtility.UrlEncode(Request("azione"))
                    ParametriAggiuntiviUrl += "&tipoetichetta='+ $('" + Me.ClientID + "_DropTipoEtichetta').value +'"
                    ' Only the type and product are re-posted when the product changes. Lot,
                    ' quantity, holder and period rows are rebuilt from whatever the request
                    ' carries, which here is none of them.
                    ParametriAggiuntiviUrl += "&prodotto='+ $('" + Me.ClientID + "_RicercaProdotto_Hidden').value +'"
                    Me.GeneraUrl(ParametriAggiuntiviUrl, True, True, True, False)
                    PopUpRicercaProdotto.OnChangeValue = "DeActivateActionKeyList('windownuovaetichetta');DeActivateFunctionKeyList('toolwindownuovaetichetta');AjaxExecute('" + ParametriAggiuntiviUrl + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windownuovaetichetta',false);"
                    Cella.Controls.Add(PopUpRicercaProdotto)
                    Riga.Cells.Add(Cella)
                    Tabella.Rows.Add(Riga)

                    'Se è stato selezionato un prodotto mostro le ulteriori opzioni
                    If If(Request("prodotto"), "") <> "" Then
                        Dim ParametriProdotto As FunzioniProdotti.ParametriControlloQualita
                        ParametriProdotto = New FunzioniProdotti.ParametriControlloQualita
                        ' Looks up the product's quality-control settings by product code. Only
                        ' Tracciabilita is used below, to decide whether a lot is needed.
                        ParametriProdotto = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(
                            cn,
                            Request("prodotto"))

                        ' The flag is true only when both the label type is lot-bound and the
                        ' product is traceable. It drives the lot row, the stock row, the quantity
                        ' rows and the chiavelotto parameter of the confirm script.
                        Dim VisualizzaOpzioniLotto As Boolean = False
                        If AnagraficaEtichetta.SoggettoALotto = True AndAlso
                           ParametriProdotto.Tracciabilita = True Then
                            VisualizzaOpzioniLotto = True
                            ' L'etichetta necessita di un identificativo di lotto
                            ' Visualizzo la popup di ricerca del lotto
                            ' e controllo la quantità disponibile prima di produrre belveno
                            ' il popup di ricerca deve filtrare solo il codice prodotto che è stato selezionato dalla ditta e soltanto
                            ' i lotti che hanno giacenza positiva
                            Riga = New System.Web.UI.WebControls.TableRow
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
                            Cella.CssClass = "BlueCell"
                            If Language.ContainsKey("lotto") = True Then
                                Cella.Text = Language.Item("lotto")
                            Else
                                Cella.Text = "lotto"
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
                            ' The variable PopUpRicercaProdotto is reused for the lot search. The
                            ' product popup is already in its cell, so reassigning the variable
                            ' does not remove it.
                            PopUpRicercaProdotto = New PopUpRicerca.PopupRicerca(Login, "RicercaLotto", "dt_lotti_giac", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                            ' The lot's CHIAVE is the value posted as chiavelotto and later passed
                            ' to RecuperaGiacenzaLotto.
                            PopUpRicercaProdotto.CodeField = "CHIAVE"
                            PopUpRicercaProdotto.DescriptionField = "DESCRIZIONE"
                            ' Restricts lots to the selected product that have stock above zero.
                            ' Request("prodotto") cannot be empty here because of the enclosing
                            ' check, and single quotes are doubled to keep the SQL literal intact.
                            ' For example, A'1 becomes CODICEPRODOTTO='A''1'.
                            PopUpRicercaProdotto.Filter = "CODICEPRODOTTO='" + Request("prodotto").Replace("'", "''") + "' AND QUANTITADISPONIBILE>0"
                            PopUpRicercaProdotto.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                            PopUpRicercaProdotto.Width = System.Web.UI.WebControls.Unit.Percentage(95)
                            ' Request("chiavelotto") may be Nothing on the first render after a
                            ' product is chosen.
                            PopUpRicercaProdotto.Value = Request("chiavelotto")
                            ParametriAggiuntiviUrl = "app=" + System.Web.HttpUtility.UrlEncode(Request("app"))
                            ParametriAggiuntiviUrl += "&page=" + System.Web.HttpUtility.UrlEncode(Request("page"))
                            ParametriAggiuntiviUrl += "&azione=" + System.Web.HttpUtility.UrlEncode(Request("azione"))
                            ParametriAggiuntiviUrl += "&tipoetichetta='+ $('" + Me.ClientID + "_DropTipoEtichetta').value +'"
                            ParametriAggiuntiviUrl += "&prodotto='+ $('" + Me.ClientID + "_RicercaProdotto_Hidden').value +'"
                            ' The lot change re-posts type, product and lot, so the next render
                            ' shows the lot's stock and the quantity fields.
                            ParametriAggiuntiviUrl += "&chiavelotto='+ $('" + Me.ClientID + "_RicercaLotto_Hidden').value +'"
                            Me.GeneraUrl(ParametriAggiuntiviUrl, True, True, True, False)
                            PopUpRicercaProdotto.OnChangeValue = "DeActivateActionKeyList('windownuovaetichetta');DeActivateFunctionKeyList('toolwindownuovaetichetta');AjaxExecute('" + ParametriAggiuntiviUrl + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windownuovaetichetta',false);"
                            Cella.Controls.Add(PopUpRicercaProdotto)
                            Riga.Cells.Add(Cella)
                            Tabella.Rows.Add(Riga)
                        End If

                        ' The available stock is shown only once a lot has actually been chosen on
                        ' a lot-bound, traceable label.
                        If VisualizzaOpzioniLotto AndAlso
                           If(Request("chiavelotto"), "") <> "" Then
                            Dim GiacLotto As FunzioniControlloQualita.GiacenzaLotto
                            GiacLotto = FunzioniControlloQualita.RecuperaGiacenzaLotto(
                                cn,
                                Request("chiavelotto"))
                            ' A zero Chiave means no stock record was found for the posted lot
                            ' key. Throwing here drops the whole main table.
                            If GiacLotto.Chiave = 0 Then
                                Throw New Exception("er_RecuraGiacenzaLotto")
                            End If

                            Riga = New System.Web.UI.WebControls.TableRow
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
                            Cella.CssClass = "BlueCell"
                            If Language.ContainsKey("qtalotto") = True Then
                                Cella.Text = Language.Item("qtalotto")
                            Else
                                Cella.Text = "qtalotto"
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
                            ' Quantity is shown as read-only text with two decimals in the current
                            ' culture's number format.
                            Cella.Text = GiacLotto.QuantitaDisponibile.ToString("N2")
                            Riga.Cells.Add(Cella)
                            Tabella.Rows.Add(Riga)
                        End If

                        'Mostro i dati legati all'etichetta, intestatario o chiave generica 
                        If AnagraficaEtichetta.NecessitaIntestatario = True Then
                            'Inserisco l'opzione eneria di riferimento soltanto se richiesto altrimenti no
                            Riga = New System.Web.UI.WebControls.TableRow
                            ' Same holder row as in the product-less branch. It appears after the
                            ' product and lot rows, once a product is chosen.
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
                            Cella.CssClass = "BlueCell"
                            If Language.ContainsKey("intestatario") = True Then
                                Cella.Text = Language.Item("intestatario")
                            Else
                                Cella.Text = "intestatario"
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
                            Dim PopUpRicercaEnteriIntestatario As New PopUpRicerca.PopupRicerca(Login, "RicercaIntestatario", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                            PopUpRicercaEnteriIntestatario.Width = System.Web.UI.WebControls.Unit.Percentage(95)
                            PopUpRicercaEnteriIntestatario.DescriptionField = "RAGIONE"
                            If (Request("intestatario") & "").Trim() <> "" Then
                                PopUpRicercaEnteriIntestatario.Value = Request("intestatario")
                            End If
                            Cella.Controls.Add(PopUpRicercaEnteriIntestatario)
                            Riga.Cells.Add(Cella)
                            Tabella.Rows.Add(Riga)
                        End If

                        If AnagraficaEtichetta.NecessitaPeriodo = True Then
                            ' Same period row as in the product-less branch.
                            Riga = New System.Web.UI.WebControls.TableRow
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
                            Cella.CssClass = "BlueCell"
                            If Language.ContainsKey("periodo") = True Then
                                Cella.Text = Language.Item("periodo")
                            Else
                                Cella.Text = "periodo"
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
                            Dim TextboxPeriodo As New System.Web.UI.WebControls.TextBox
                            TextboxPeriodo.ID = "TextPeriodo"
                            TextboxPeriodo.Width = System.Web.UI.WebControls.Unit.Percentage(95)
                            TextboxPeriodo.CssClass = "InputWhite"
                            If (Request("periodo") & "").Trim() <> "" Then
                                TextboxPeriodo.Text = Request("periodo")
                            End If
                            Cella.Controls.Add(TextboxPeriodo)
                            Riga.Cells.Add(Cella)
                            Tabella.Rows.Add(Riga)
                        End If

                        'Se è necessario il lotto mostro il campo di inserimento della quantità solo se il lotto è già stato scelto
                        If (VisualizzaOpzioniLotto AndAlso If(Request("chiavelotto"), "") <> "") OrElse
                            Not VisualizzaOpzioniLotto Then
                            'Genero la textbox per l'inserimento della quanitità di pezzi da stampare in etichetta
                            Riga = New System.Web.UI.WebControls.TableRow
                            ' Reached when no lot is required, or when one is required and already
                            ' chosen. The quantity fields and the confirm button stay hidden until
                            ' a needed lot is picked.
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
                            Cella.CssClass = "BlueCell"
                            If Language.ContainsKey("qtaetichetta") = True Then
                                Cella.Text = Language.Item("qtaetichetta")
                            Else
                                Cella.Text = "qtaetichetta"
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
                            ' Pieces per label. The onkeyup check allows decimals, and
                            ' ControllaDatiEtichetta later multiplies this value by the label
                            ' count.
                            Dim TextBoxPezzi As New System.Web.UI.WebControls.TextBox
                            TextBoxPezzi.ID = "TextPezzi"
                            TextBoxPezzi.Width = System.Web.UI.WebControls.Unit.Percentage(95)
                            TextBoxPezzi.CssClass = "InputWhiteRight"
                            If (Request("numpezzi") & "").Trim() <> "" Then
                                TextBoxPezzi.Text = Request("numpezzi")
                            End If
                            TextBoxPezzi.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                            Cella.Controls.Add(TextBoxPezzi)
                            Riga.Cells.Add(Cella)
                            Tabella.Rows.Add(Riga)

                            'Genero la textbox per l'inserimento della quanitità di etichette da generare a partire dalla quantità sovrariportata
                            Riga = New System.Web.UI.WebControls.TableRow
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
                            Cella.CssClass = "BlueCell"
                            ' Unlike the other labels, this text is fixed and not looked up in
                            ' Language.
                            Cella.Text = "Genera n° etichette"
                            Riga.Cells.Add(Cella)

                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(70)
                            TextBoxPezzi = New System.Web.UI.WebControls.TextBox
                            ' Number of labels to generate. It is checked as a whole number on
                            ' each key press.
                            TextBoxPezzi.ID = "TextNumeroEtichette"
                            TextBoxPezzi.Width = System.Web.UI.WebControls.Unit.Percentage(95)
                            TextBoxPezzi.CssClass = "InputWhiteRight"
                            TextBoxPezzi.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                            If (Request("numeroetichette") & "").Trim() <> "" Then
                                TextBoxPezzi.Text = Request("numeroetichette")
                            Else
                                ' Defaults to one label when nothing was posted. The integer is
                                ' converted implicitly to the text "1".
                                TextBoxPezzi.Text = 1
                            End If
                            Cella.Controls.Add(TextBoxPezzi)
                            Riga.Cells.Add(Cella)
                            Tabella.Rows.Add(Riga)

                            Riga = New System.Web.UI.WebControls.TableRow
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.ColumnSpan = 2
                            Cella.Text = "&nbsp;"
                            Riga.Cells.Add(Cella)
                            Tabella.Rows.Add(Riga)
                            Riga = New System.Web.UI.WebControls.TableRow
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.ColumnSpan = 2
                            Cella.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right
                            Dim Button = New System.Web.UI.HtmlControls.HtmlInputButton
                            ' Same ButtonConferma ID as the product-less branch. Only one of the
                            ' two buttons can be rendered per request.
                            Button.ID = "ButtonConferma"
                            Button.Attributes.Add("class", "ButtonBlue")
                            If Language.ContainsKey("conferma") = True Then
                                Button.Value = Language.Item("conferma")
                            Else
                                Button.Value = "conferma"
                            End If
                            ParametriAggiuntiviUrl = "app=" + System.Web.HttpUtility.UrlEncode(Request("app"))
                            ParametriAggiuntiviUrl += "&page=" + System.Web.HttpUtility.UrlEncode(Request("page"))
                            ParametriAggiuntiviUrl += "&azione=" + System.Web.HttpUtility.UrlEncode(Request("azione"))
                            ' The confirmation post carries product, pieces and label count. Lot,
                            ' holder and period are added only when their controls exist on this
                            ' render.
                            ParametriAggiuntiviUrl += "&confermato=true"
                            ParametriAggiuntiviUrl += "&tipoetichetta='+ $('" + Me.ClientID + "_DropTipoEtichetta').value +'"
                            ParametriAggiuntiviUrl += "&prodotto='+ $('" + Me.ClientID + "_RicercaProdotto_Hidden').value +'"
                            ParametriAggiuntiviUrl += "&numpezzi='+ $('" + Me.ClientID + "_TextPezzi').value +'"
                            ParametriAggiuntiviUrl += "&numeroetichette='+ $('" + Me.ClientID + "_TextNumeroEtichette').value +'"
                            If VisualizzaOpzioniLotto Then
                                ParametriAggiuntiviUrl += "&chiavelotto='+ $('" + Me.ClientID + "_RicercaLotto_Hidden').value +'"
                            End If
                            If AnagraficaEtichetta.NecessitaIntestatario Then
                                ParametriAggiuntiviUrl += "&intestatario='+ $('" + Me.ClientID + "_RicercaIntestatario_Hidden').value +'"
                            End If
                            If AnagraficaEtichetta.NecessitaPeriodo Then
                                ParametriAggiuntiviUrl += "&periodo='+ $('" + Me.ClientID + "_TextPeriodo').value +'"
                            End If
                            Me.GeneraUrl(ParametriAggiuntiviUrl, True, True, True, False)
                            Button.Attributes.Add("OnClick", "DeActivateActionKeyList('windownuovaetichetta');DeActivateFunctionKeyList('toolwindownuovaetichetta');AjaxExecute('" + ParametriAggiuntiviUrl + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windownuovaetichetta');")
                            Cella.Controls.Add(Button)
                            Riga.Cells.Add(Cella)
                            Tabella.Rows.Add(Riga)
                        End If
                    End If
                End If
            End If
            ' The main table is added only after every row was built without error. Any earlier
            ' exception leaves it out entirely.
            Window.Controls.Add(Tabella)
            cn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection when an exception skipped the normal close above.
            If cn.State <> Data.ConnectionState.Closed Then
                cn.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Validates the request posted by a confirm button. Returns "" when the data is acceptable, an
    ''' "at_" key naming the first missing or insufficient field, or "er_controlladati" when
    ''' anything throws. Checks run in a fixed order and stop at the first failure, so only one
    ''' message is returned per call. The keys mirror those built into the confirm URLs of
    ''' GeneraWindowNuovaEtichetta_Tabella.
    ''' </summary>
    Private Function ControllaDatiEtichetta() As String
        Dim cn As New Odbc.OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            Dim AnagraficaEtichetta As FunzioniEtichette.AnagraficaEtichetta
            ' A missing or non-numeric tipoetichetta makes CInt throw, which returns
            ' "er_controlladati".
            AnagraficaEtichetta = FunzioniEtichette.RecuperaAnagraficaEtichetta(
                    cn,
                    CInt((Request("tipoetichetta") & "").Trim()))
            ' An unknown label type is reported as a generic error, not as a validation message.
            If (AnagraficaEtichetta.Codice & "").Trim() = "" Then
                Throw New Exception("er_RecuperaAnagraficaEtichetta")
            End If
            If AnagraficaEtichetta.NecessitaProdotto = True Then
                ' In Visual Basic, = treats Nothing as equal to "", so a parameter that was never
                ' sent fails this check the same way an empty one does.
                If Request("numpezzi") = "" Then
                    Return "at_numpezzinecessario"
                End If
                ' The label count is checked before the product, so a post with no product but
                ' with both counts gets past these two checks.
                If Request("numeroetichette") = "" Then
                    Return "at_numeroetichette"
                End If
                If If(Request("prodotto"), "") <> "" Then
                    Dim VisualizzaOpzioniLotto As Boolean = False
                    ' Lot checks mirror the render rule: they apply only when the type is
                    ' lot-bound and the product is traceable.
                    If AnagraficaEtichetta.SoggettoALotto = True Then
                        Dim ParametriProdotto As FunzioniProdotti.ParametriControlloQualita
                        ParametriProdotto = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(
                                    cn,
                                    Request("prodotto"))
                        If ParametriProdotto.Tracciabilita = True Then
                            ' A traceable product on a lot-bound label cannot be confirmed without
                            ' a chosen lot.
                            If Request("chiavelotto") = "" Then
                                Return "at_lottonecessario"
                            Else
                                'Lotto selezionato
                                Dim GiacLotto As FunzioniControlloQualita.GiacenzaLotto
                                GiacLotto = FunzioniControlloQualita.RecuperaGiacenzaLotto(
                                    cn,
                                    Request("chiavelotto"))
                                ' A lot key with no stock record is treated as an error, not as a
                                ' validation message.
                                If GiacLotto.Chiave = 0 Then
                                    Throw New Exception("er_RecuraGiacenzaLotto")
                                End If
                                Dim QtaDaBelveno As Decimal
                                ' The quantity needed is pieces per label times number of labels.
                                ' For example, numpezzi 3 and numeroetichette 4 need 12. Commas
                                ' are turned into dots before both values are parsed with
                                ' FormatoDecimali, and a value that fails to parse throws, which
                                ' returns "er_controlladati".
                                QtaDaBelveno = Decimal.Parse(Request("numpezzi").Replace(",", "."), FormatoDecimali) * Decimal.Parse(Request("numeroetichette").Replace(",", "."), FormatoDecimali)

                                ' With 12 needed and 10 available, this returns
                                ' "at_quantitalottonondisponibile". An exact match of 12 available
                                ' passes.
                                If GiacLotto.QuantitaDisponibile < QtaDaBelveno Then
                                    Return "at_quantitalottonondisponibile"
                                End If
                            End If
                        End If
                    End If

                    ' For types that need a product, the holder and period checks run only
                    ' when a product code was sent.
                    If AnagraficaEtichetta.NecessitaIntestatario = True Then
                        If Request("intestatario") = "" Then
                            Return "at_intestatario"
                        End If
                    End If

                    If AnagraficaEtichetta.NecessitaPeriodo = True Then
                        If Request("periodo") = "" Then
                            Return "at_periodo"
                        End If
                    End If
                End If
            Else
                ' Types without a product need only the holder and period, each checked only when
                ' the type asks for it. The counts are not checked, consistent with the fixed
                ' numpezzi=0 that branch posts.
                If AnagraficaEtichetta.NecessitaIntestatario = True AndAlso Request("intestatario") = "" Then
                    Return "at_intestatario"
                End If
                If AnagraficaEtichetta.NecessitaPeriodo = True AndAlso Request("periodo") = "" Then
                    Return "at_periodo"
                End If
            End If
            cn.Close()
            ' Every required check passed. An empty string is the success result.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, including parse errors and failed lookups, is logged and reported
            ' with this single generic key.
            Return "er_controlladati"
        Finally
            If cn.State <> Data.ConnectionState.Closed Then
                cn.Close()
            End If
        End Try
    End Function
#End Region

End Class
