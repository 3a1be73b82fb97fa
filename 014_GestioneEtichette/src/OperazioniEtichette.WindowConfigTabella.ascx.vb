' Renders the form inside a pop-up window for adding or editing a label printing configuration: a
' five-column table of fields (type, reason, product, country, element, sheet format, printer,
' print queue, logos, copies and print options) with a confirm button. Field values come first
' from the request, then, in "modificaconfig" mode, from the stored configuration loaded by key,
' and otherwise stay blank. Every change of type, country or printer, and the confirm button,
' posts back through AjaxExecute with a refresh URL. That URL is built once and mixes fixed server
' values with JavaScript that reads the live field values in the browser, so the window is rebuilt
' from the request each time. One ODBC connection to the company database is opened for the whole
' build and closed in the Finally block; any exception is logged and the table is not added to the
' window.
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Serialization

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region " Window Config Tabelle"

    ''' <summary>
    ''' Prepares a request value for a fixed part of the refresh URL that sits inside a
    ''' single-quoted JavaScript string in an HTML attribute. The value is URL-encoded first and
    ''' then JavaScript-escaped, so a stray quote or ampersand can neither end the script string nor
    ''' split the query. For example "a b&amp;c" becomes "a+b%26c". Appending "" turns Nothing into
    ''' an empty string before encoding.
    ''' </summary>
    Private Shared Function ParametroUrlScript(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Valore & ""))
    End Function

    ''' <summary>
    ''' JavaScript-escapes a value that goes into a script string literal as plain text and is not
    ''' part of a URL. Here that is the container name passed as the second argument of AjaxExecute.
    ''' Appending "" turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function TestoScript(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function

    ''' <summary>
    ''' Adds the configuration table to Window and changes nothing else on it. The state comes from
    ''' the request: "azione", "chiave", the field values, and the flags "cambiatotipologia" and
    ''' "cambiatostampante" that mark which field caused the refresh.
    ''' </summary>
    Private Sub GeneraWindowConfig_Tabella(ByRef Window As WebWindow.WebWindow)
        ' prendo anagrafica associata alla tabella

        Dim ConnectionMastro As New OdbcConnection

        ' Every throw below, including a failed CInt, Boolean.Parse or SelectedValue assignment,
        ' lands in the Catch. Window.Controls.Add runs only at the end, so after an error the
        ' window gets no table.
        Try
            ' definizione variabili
            ConnectionMastro.ConnectionString = Login.DBAziendaString
            ' The open connection is used for the configuration lookup, the printer lookup and the
            ' header. The search pop-ups receive connection strings rather than this connection.
            ConnectionMastro.Open()

            ' Declared without a value. If neither the request nor a loaded configuration sets it,
            ' it keeps the enum's default value, and the Select Case blocks below branch on that.
            Dim Tipologia As PWKernel.FunzioniStampe.Tipologia

            ' These variables are reused. DropTipologia later holds the copy-mode, overwrite and
            ' auto-print lists, PopupRicercaCausale holds every search pop-up, and
            ' TextBoxCodaStampa also holds the logos and copies boxes. Each new instance is
            ' created after the previous one has already been added to its cell.
            Dim DropTipologia As WebControls.DropDownList = Nothing
            Dim PopupRicercaCausale As PopUpRicerca.PopupRicerca = Nothing
            Dim TextBoxCodaStampa As WebControls.TextBox = Nothing
            Dim LastRow As WebControls.TableRow = Nothing
            Dim LastCell As WebControls.TableCell = Nothing

            ' Recupera Configurazione da Modificare
            Dim Configurazione As New PWKernel.FunzioniStampe.ConfigurazioneStampa
            ' Only edit mode loads a stored record. Otherwise Configurazione stays the freshly
            ' built object, and its fields are read only by the fallbacks that check edit mode or
            ' a key above zero.
            If (Request("azione") & "").Trim = "modificaconfig" Then
                Configurazione = FunzioniStampe.RecuperaConfigurazioneDaChiave(ConnectionMastro, (Request("chiave") & "").Trim)
                ' A key of zero or less means no record matched the requested "chiave". The thrown
                ' message carries that key so the log shows which lookup failed.
                If Configurazione.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaConfigurazioneDaChiave_" & (Request("chiave") & "").Trim)
                End If
            End If

            ' Precedence is the request value, then the stored value in edit mode, then 0. After a
            ' country change the refresh URL carries the new country, so it overrides the stored
            ' one. CInt throws on non-numeric text.
            Dim Nazione As Integer = 0
            If (Request("nazione") & "").Trim <> "" Then
                Nazione = CInt((Request("nazione") & "").Trim)
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                Nazione = Configurazione.Nazione
            End If
            ' Same precedence as the country: the request "tipologia" wins over the stored type.
            ' That way a type changed in the drop-down replaces the saved one while editing.
            If (Request("tipologia") & "").Trim <> "" Then
                Tipologia = CInt((Request("tipologia") & "").Trim)
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                Tipologia = Configurazione.Tipologia
            End If
            ' Stays Nothing when no printer is given in the request or in the stored
            ' configuration. A printer whose lookup returns an empty Chiave counts as not found
            ' and aborts the build.
            Dim Stampante As PWKernel.FunzioniStampe.Stampante = Nothing
            If (Request("stampante") & "").Trim <> "" Then
                Stampante = FunzioniStampe.RecuperaStampante(ConnectionMastro, (Request("stampante") & "").Trim)
                If (Stampante.Chiave & "").Trim = "" Then
                    Throw New Exception("er_RecuperaStampante_" & (Request("stampante") & "").Trim)
                End If
            ElseIf (Request("azione") & "").Trim = "modificaconfig" AndAlso Configurazione.Stampante <> "" Then
                Stampante = FunzioniStampe.RecuperaStampante(ConnectionMastro, Configurazione.Stampante)
                If (Stampante.Chiave & "").Trim = "" Then
                    Throw New Exception("er_RecuperaStampante_" & Configurazione.Stampante)
                End If
            End If

            ' definizione url di aggiornamento pagina
            Dim UrlAggiorna As String = "app=" & ParametroUrlScript(Request("app"))
            ' The app, page and action values are fixed now through ParametroUrlScript. They keep
            ' the same page and mode on every refresh.
            UrlAggiorna &= "&page=" & ParametroUrlScript(Request("page"))
            UrlAggiorna &= "&azione=" & ParametroUrlScript(Request("azione"))
            ' From here each fragment closes the JavaScript string, concatenates a live element
            ' value and reopens the string. With ClientID "X" this yields tipologia='+
            ' $('X_DropTipologia').value +'. The element ids are ClientID plus the control IDs set
            ' below, so renaming a control means changing its fragment here too.
            UrlAggiorna &= "&tipologia='+ $('" & ClientID & "_DropTipologia').value +'"
            ' Free-text and search values go through encodeURIComponent in the browser. The three
            ' drop-down values are appended raw because their option values are set by this code.
            UrlAggiorna &= "&prodotto='+ encodeURIComponent($('" & ClientID & "_RicercaProdotto_Hidden').value)+'"
            UrlAggiorna &= "&formato='+ encodeURIComponent($('" & ClientID & "_SearchFormato_Hidden').value)+'"
            UrlAggiorna &= "&stampante='+ encodeURIComponent($('" & ClientID & "_RicercaStampante_Hidden').value)+'"
            UrlAggiorna &= "&loghi='+ encodeURIComponent($('" & ClientID & "_TextLoghi').value)+'"
            UrlAggiorna &= "&copie='+ encodeURIComponent($('" & ClientID & "_TextCopie').value)+'"
            UrlAggiorna &= "&utente='+ encodeURIComponent($('" & ClientID & "_RicercaUtente_Hidden').value)+'"
            UrlAggiorna &= "&modcopie='+ $('" & ClientID & "_DropModCopie').value +'"
            UrlAggiorna &= "&sovrascrivi='+ $('" & ClientID & "_DropSovrascrivi').value +'"
            UrlAggiorna &= "&autostampa='+ $('" & ClientID & "_DropAutoStampa').value +'"
            UrlAggiorna &= "&codastampa='+ encodeURIComponent($('" & ClientID & "_TextCodaStampa').value)+'"
            ' A checkbox's checked property becomes the text "true" or "false". This sends the
            ' state explicitly even when unchecked, and Boolean.Parse reads it back on the next
            ' build.
            UrlAggiorna &= "&incrementaetich='+encodeURIComponent($('" & ClientID & "_CheckIncrementaEtich').checked)+'"
            UrlAggiorna &= "&utilizzapalletid='+encodeURIComponent($('" & ClientID & "_CheckUtilizzaPalletID').checked)+'"
            UrlAggiorna &= "&richiedielemento='+encodeURIComponent($('" & ClientID & "_CheckRichiediElemento').checked)+'"
            ' The causale parameter is added only for types outside this list. The list must match
            ' the one at the causale row below, or the URL would read a hidden field that was
            ' never rendered.
            Select Case Tipologia
                Case Is = PWKernel.FunzioniStampe.Tipologia.Generica, PWKernel.FunzioniStampe.Tipologia.OrdineProduzione, PWKernel.FunzioniStampe.Tipologia.ProduzioneInterna, PWKernel.FunzioniStampe.Tipologia.Ubicazioni, PWKernel.FunzioniStampe.Tipologia.PKL, PWKernel.FunzioniStampe.Tipologia.TrasportoMerci, PWKernel.FunzioniStampe.Tipologia.CespiteAmmortizzabile, PWKernel.FunzioniStampe.Tipologia.EtichettaOspite, PWKernel.FunzioniStampe.Tipologia.EtichettaReclamo, PWKernel.FunzioniStampe.Tipologia.TavolaProdotto, PWKernel.FunzioniStampe.Tipologia.DistintaOrdineProduzione
                Case Else
                    UrlAggiorna &= "&causale='+ encodeURIComponent($('" & ClientID & "_RicercaCausale_Hidden').value)+'"
            End Select
            ' Ubicazioni and TavolaProdotto have no country and element row, so their fields are
            ' left out of the URL. This must match the Select Case that renders those rows.
            Select Case Tipologia
                Case Is = PWKernel.FunzioniStampe.Tipologia.Ubicazioni
                Case Is = PWKernel.FunzioniStampe.Tipologia.TavolaProdotto
                Case Else
                    UrlAggiorna &= "&nazione='+ encodeURIComponent($('" & ClientID & "_RicercaNazione_Hidden').value)+'"
                    UrlAggiorna &= "&elemento='+ encodeURIComponent($('" & ClientID & "_RicercaElemento_Hidden').value)+'"
            End Select
            ' Carries the record key so every refresh and the confirm click stay on the same
            ' configuration in edit mode.
            If (Request("azione") & "").Trim = "modificaconfig" Then
                UrlAggiorna &= "&chiave=" & ParametroUrlScript(Request("chiave"))
            End If
            ' Receives the finished refresh URL before it is placed in any handler below.
            GeneraUrl(UrlAggiorna, True, True, True, True)

            ' carica intestazione
            GeneraWindowConfig_Tabella_Intestazione(Window, ConnectionMastro)

            ' tabella pagina
            Dim Table As New WebControls.Table
            ' Every row fills five columns: label 15%, field 33%, spacer 2%, label 15%, field 33%.
            ' Rows with fewer fields pad with ColumnSpan so the columns stay aligned.
            Table.CssClass = "WhiteTable"
            Table.CellPadding = 2
            Table.CellSpacing = 2

            ' tipo etichetta
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            ' Labels are looked up in the Language dictionary. A missing key shows the key itself,
            ' so an untranslated label is still visible.
            LastCell.Text = If(Language.ContainsKey("tpoetichetta"), Language("tpoetichetta"), "tpoetichetta")
            LastRow.Cells.Add(LastCell)

            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            DropTipologia = New WebControls.DropDownList
            DropTipologia.ID = "DropTipologia"
            DropTipologia.CssClass = "InputRed"
            DropTipologia.Width = Unit.Percentage(98)

            ' The blank first item lets a new configuration start with no type. The causale pop-up
            ' checks for this empty value to stay disabled.
            DropTipologia.Items.Add(New ListItem("", ""))

            ' Each option's value is the type enum member, rendered as its numeric text. That text
            ' is what the browser sends back as "tipologia" and what CInt parses above.
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("generica"), Language("generica"), "generica"), PWKernel.FunzioniStampe.Tipologia.Generica))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("ddtfornitore"), Language("ddtfornitore"), "ddtfornitore"), PWKernel.FunzioniStampe.Tipologia.DDTFornitore))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("produzioneinterna"), Language("produzioneinterna"), "produzioneinterna"), PWKernel.FunzioniStampe.Tipologia.ProduzioneInterna))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("ordineproduzione"), Language("ordineproduzione"), "ordineproduzione"), PWKernel.FunzioniStampe.Tipologia.OrdineProduzione))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("ordineterzista"), Language("ordineterzista"), "ordineterzista"), PWKernel.FunzioniStampe.Tipologia.Terzista))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("docallestimento"), Language("docallestimento"), "docallestimento"), PWKernel.FunzioniStampe.Tipologia.DocAllestimento))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("docddtven"), Language("docddtven"), "docddtven"), PWKernel.FunzioniStampe.Tipologia.DocDDTven))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("docordter"), Language("docordter"), "docordter"), PWKernel.FunzioniStampe.Tipologia.DocOrdTer))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("docfatven"), Language("docfatven"), "docfatven"), PWKernel.FunzioniStampe.Tipologia.DocFatVen))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("etichvettore"), Language("etichvettore"), "etichvettore"), PWKernel.FunzioniStampe.Tipologia.etichetteVettori))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("ubicazioni"), Language("ubicazioni"), "ubicazioni"), PWKernel.FunzioniStampe.Tipologia.Ubicazioni))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("etichpklist"), Language("etichpklist"), "etichpklist"), PWKernel.FunzioniStampe.Tipologia.PKL))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("ordineacquisto"), Language("ordineacquisto"), "ordineacquisto"), PWKernel.FunzioniStampe.Tipologia.OrdineAcquisto))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("trasportomerci"), Language("trasportomerci"), "trasportomerci"), PWKernel.FunzioniStampe.Tipologia.TrasportoMerci))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("prelddtven"), Language("prelddtven"), "prelddtven"), PWKernel.FunzioniStampe.Tipologia.PrelievoPallet))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("etichettaospite"), Language("etichettaospite"), "etichettaospite"), PWKernel.FunzioniStampe.Tipologia.EtichettaOspite))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("etichettareclamo"), Language("etichettareclamo"), "etichettareclamo"), PWKernel.FunzioniStampe.Tipologia.EtichettaReclamo))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("tavolaprodotto"), Language("tavolaprodotto"), "tavolaprodotto"), PWKernel.FunzioniStampe.Tipologia.TavolaProdotto))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("distintaordineproduzione"), Language("distintaordineproduzione"), "distintaordineproduzione"), PWKernel.FunzioniStampe.Tipologia.DistintaOrdineProduzione))

            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("cespite"), Language("cespite"), "cespite"), PWKernel.FunzioniStampe.Tipologia.CespiteAmmortizzabile))

            ' Same precedence as the Tipologia variable, so the list shows what the branches below
            ' are rendering. Setting SelectedValue to text that matches no item throws and ends
            ' the build.
            If (Request("tipologia") & "").Trim <> "" Then
                DropTipologia.SelectedValue = Request("tipologia") & ""
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                DropTipologia.SelectedValue = Configurazione.Tipologia
            End If

            ' Changing the type posts with cambiatotipologia=true. The causale search table
            ' depends on the type, so that flag makes the reason field below start empty. The two
            ' DeActivate calls for the window run before the request is sent.
            DropTipologia.Attributes.Add("OnChange", "DeActivateActionKeyList('windowaggiungiconfig');DeActivateFunctionKeyList('toolwindowaggiungiconfig');AjaxExecute('" & UrlAggiorna & "&cambiatotipologia=true','" & TestoScript(Request("container2")) & "','POST',windowaggiungiconfig);")
            LastCell.Controls.Add(DropTipologia)
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(2)
            LastCell.Text = "&nbsp;"
            LastRow.Cells.Add(LastCell)
            ' Types in this list get an empty two-column pad instead of a reason field, keeping
            ' the row at five columns.
            Select Case Tipologia
                Case Is = PWKernel.FunzioniStampe.Tipologia.Generica, PWKernel.FunzioniStampe.Tipologia.OrdineProduzione, PWKernel.FunzioniStampe.Tipologia.ProduzioneInterna, PWKernel.FunzioniStampe.Tipologia.Ubicazioni, PWKernel.FunzioniStampe.Tipologia.PKL, PWKernel.FunzioniStampe.Tipologia.TrasportoMerci, PWKernel.FunzioniStampe.Tipologia.CespiteAmmortizzabile, PWKernel.FunzioniStampe.Tipologia.EtichettaOspite, PWKernel.FunzioniStampe.Tipologia.EtichettaReclamo, PWKernel.FunzioniStampe.Tipologia.TavolaProdotto, PWKernel.FunzioniStampe.Tipologia.DistintaOrdineProduzione
                    LastCell = New WebControls.TableCell
                    LastCell.ColumnSpan = 2
                    LastCell.Text = "&nbsp;"
                    LastRow.Cells.Add(LastCell)
                Case Else
                    LastCell = New WebControls.TableCell
                    LastCell.Width = Unit.Percentage(15)
                    LastCell.CssClass = "BlueCell"
                    LastCell.Text = If(Language.ContainsKey("causale"), Language("causale"), "causale")
                    LastRow.Cells.Add(LastCell)
                    LastCell = New WebControls.TableCell
                    LastCell.VerticalAlign = VerticalAlign.Top
                    LastCell.Width = Unit.Percentage(33)
                    Dim TabellaCausale As String = ""
                    ' The reason table is taken from the list's selected value, which already
                    ' reflects the request or stored type. A type change therefore switches the
                    ' table that the pop-up searches.
                    TabellaCausale = FunzioniStampe.recuperaTabellaCausaleDaTipologia(DropTipologia.SelectedValue)
                    ' This pop-up and most of the others search the company database through
                    ' DBAziendaString. The user pop-up further down is the one exception.
                    PopupRicercaCausale = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaCausale", TabellaCausale, Me.ClientID & "_container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_container5", False, Nothing)
                    PopupRicercaCausale.Width = Unit.Percentage(98)
                    PopupRicercaCausale.HeightWindow = 500
                    PopupRicercaCausale.WidthWindow = 700
                    PopupRicercaCausale.DescriptionField = "DESCRIZIONE"
                    PopupRicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
                    ' With no type chosen there is no meaningful reason table, so the search is
                    ' disabled until a type is picked.
                    If DropTipologia.SelectedValue = "" Then
                        PopupRicercaCausale.Enable = False
                    End If
                    ' The reset after a type change wins over any reason still present in the
                    ' request. That request value was read from the old type's hidden field.
                    If (Request("cambiatotipologia") & "").Trim = "true" Then
                        PopupRicercaCausale.Value = ""
                    ElseIf (Request("causale") & "").Trim <> "" Then
                        PopupRicercaCausale.Value = (Request("causale") & "").Trim
                    ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                        PopupRicercaCausale.Value = Configurazione.Causale
                    End If
                    LastCell.Controls.Add(PopupRicercaCausale)
                    LastRow.Cells.Add(LastCell)
            End Select
            Table.Rows.Add(LastRow)

            ' prodotto
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("prodotto"), Language("prodotto"), "prodotto")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            ' The product search keys on CODICE and shows the code. Its value follows the usual
            ' precedence of request, then stored product.
            PopupRicercaCausale = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaProdotto", "an_prod", Me.ClientID & "_container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_container5", False, Nothing)
            PopupRicercaCausale.Width = Unit.Percentage(98)
            PopupRicercaCausale.HeightWindow = 500
            PopupRicercaCausale.WidthWindow = 700
            PopupRicercaCausale.CodeField = "CODICE"
            PopupRicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
            If (Request("prodotto") & "").Trim <> "" Then
                PopupRicercaCausale.Value = Request("prodotto") & ""
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                PopupRicercaCausale.Value = Configurazione.Prodotto
            End If
            LastCell.Controls.Add(PopupRicercaCausale)
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(2)
            LastCell.Text = "&nbsp;"
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Text = "&nbsp;"
            LastCell.ColumnSpan = 2
            LastRow.Cells.Add(LastCell)
            Table.Rows.Add(LastRow)

            ' Country and element are rendered for every type except Ubicazioni and
            ' TavolaProdotto, matching the URL fragments added earlier.
            Select Case Tipologia
                Case Is = PWKernel.FunzioniStampe.Tipologia.Ubicazioni
                Case Is = PWKernel.FunzioniStampe.Tipologia.TavolaProdotto
                Case Else

                    ' nazione
                    LastRow = New WebControls.TableRow
                    LastCell = New WebControls.TableCell
                    LastCell.Width = Unit.Percentage(15)
                    LastCell.CssClass = "BlueCell"
                    LastCell.Text = If(Language.ContainsKey("nazione"), Language("nazione"), "nazione")
                    LastRow.Cells.Add(LastCell)
                    LastCell = New WebControls.TableCell
                    LastCell.VerticalAlign = VerticalAlign.Top
                    LastCell.Width = Unit.Percentage(33)
                    PopupRicercaCausale = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaNazione", "an_nazioni", Me.ClientID & "_container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_container5", False, Nothing)
                    PopupRicercaCausale.Width = Unit.Percentage(98)
                    PopupRicercaCausale.HeightWindow = 500
                    PopupRicercaCausale.WidthWindow = 700
                    PopupRicercaCausale.CodeField = "CODICE"
                    PopupRicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
                    PopupRicercaCausale.FiltraDitta = False
                    ' Nazione already holds the request-or-stored country. Changing it refreshes
                    ' the window, so the element filter below is rebuilt with the new country.
                    PopupRicercaCausale.Value = Nazione
                    PopupRicercaCausale.OnChangeValue = "DeActivateActionKeyList('windowaggiungiconfig');DeActivateFunctionKeyList('toolwindowaggiungiconfig');AjaxExecute('" & UrlAggiorna & "','" & TestoScript(Request("container2")) & "','POST',windowaggiungiconfig);"
                    LastCell.Controls.Add(PopupRicercaCausale)
                    LastRow.Cells.Add(LastCell)
                    LastCell = New WebControls.TableCell
                    LastCell.Width = Unit.Percentage(2)
                    LastCell.Text = "&nbsp;"
                    LastRow.Cells.Add(LastCell)
                    LastCell = New WebControls.TableCell
                    LastCell.Width = Unit.Percentage(15)
                    LastCell.CssClass = "BlueCell"
                    LastCell.Text = If(Language.ContainsKey("elemento"), Language("elemento"), "elemento")
                    LastRow.Cells.Add(LastCell)
                    LastCell = New WebControls.TableCell
                    LastCell.VerticalAlign = VerticalAlign.Top
                    LastCell.Width = Unit.Percentage(33)
                    ' The element search ("an_enti") shows the code, with RAGIONE as its
                    ' description field.
                    PopupRicercaCausale = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaElemento", "an_enti", Me.ClientID & "_container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_container5", False, Nothing)
                    PopupRicercaCausale.Width = Unit.Percentage(98)
                    PopupRicercaCausale.HeightWindow = 500
                    PopupRicercaCausale.WidthWindow = 700
                    PopupRicercaCausale.DescriptionField = "RAGIONE"
                    PopupRicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
                    ' The element search is narrowed only when a country above zero is known.
                    ' Nazione is an Integer, so the filter text is digits only; for example 5
                    ' gives " NAZIONE=5".
                    If Nazione > 0 Then
                        PopupRicercaCausale.Filter = " NAZIONE=" & Nazione
                    End If
                    If (Request("elemento") & "").Trim <> "" Then
                        PopupRicercaCausale.Value = Request("elemento") & ""
                    ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                        PopupRicercaCausale.Value = Configurazione.Elemento
                    End If
                    LastCell.Controls.Add(PopupRicercaCausale)
                    LastRow.Cells.Add(LastCell)
                    Table.Rows.Add(LastRow)
            End Select

            ' formato
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("formato"), Language("formato"), "formato")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            ' The format search keys on CODICE and shows the description. No pop-up window size is
            ' set here, unlike the other searches.
            PopupRicercaCausale = New PopUpRicerca.PopupRicerca(Me.Login, "SearchFormato", "an_formatifoglio", Me.ClientID & "_container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_container5", False, Nothing)
            PopupRicercaCausale.Width = Unit.Percentage(98)
            PopupRicercaCausale.CodeField = "CODICE"
            PopupRicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            If (Request("formato") & "").Trim <> "" Then
                PopupRicercaCausale.Value = Request("formato") & ""
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                PopupRicercaCausale.Value = Configurazione.Formato
            End If
            PopupRicercaCausale.HighLight = True
            LastCell.Controls.Add(PopupRicercaCausale)
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.ColumnSpan = 3
            LastCell.Text = "&nbsp;"
            LastRow.Cells.Add(LastCell)
            Table.Rows.Add(LastRow)

            ' stampante
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("stampante"), Language("stampante"), "stampante")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            PopupRicercaCausale = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaStampante", "an_stampanti", Me.ClientID & "_container4", Me.Login.DBAziendaString, Application, Me.ClientID & "_container5", False, Nothing)
            PopupRicercaCausale.Width = Unit.Percentage(98)
            PopupRicercaCausale.HeightWindow = 500
            PopupRicercaCausale.WidthWindow = 700
            ' The printer search keys on CHIAVE, the same field checked after RecuperaStampante.
            ' The value set here is therefore the key the next refresh looks up.
            PopupRicercaCausale.CodeField = "CHIAVE"
            PopupRicercaCausale.DescriptionField = "DESCRIZIONE"
            PopupRicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            PopupRicercaCausale.Value = Stampante.Chiave
            ' A printer change posts with cambiatostampante=true. On the rebuild that flag
            ' replaces the print queue with the new printer's own queue.
            PopupRicercaCausale.OnChangeValue = "DeActivateActionKeyList('windowaggiungiconfig');DeActivateFunctionKeyList('toolwindowaggiungiconfig');AjaxExecute('" & UrlAggiorna & "&cambiatostampante=true','" & TestoScript(Request("container2")) & "','POST',windowaggiungiconfig);"
            LastCell.Controls.Add(PopupRicercaCausale)
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(2)
            LastCell.Text = "&nbsp;"
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            If Language.ContainsKey("codastampa") Then
                LastCell.Text = Language("codastampa")
            Else
                LastCell.Text = "codastampa"
            End If
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(33)
            TextBoxCodaStampa = New WebControls.TextBox
            TextBoxCodaStampa.ID = "TextCodaStampa"
            TextBoxCodaStampa.CssClass = "InputWhite"
            TextBoxCodaStampa.Width = Unit.Percentage(98)
            ' After a printer change the queue comes from the printer record even if the request
            ' holds a typed queue. Otherwise the request queue wins, then the stored one.
            If (Request("cambiatostampante") & "").Trim = "true" Then
                TextBoxCodaStampa.Text = Stampante.CodaStampa
            Else

                If (Request("codastampa") & "").Trim <> "" Then
                    TextBoxCodaStampa.Text = Request("codastampa") & ""
                ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                    TextBoxCodaStampa.Text = Configurazione.CodaStampa
                End If
            End If
            LastCell.Controls.Add(TextBoxCodaStampa)
            LastRow.Cells.Add(LastCell)
            Table.Rows.Add(LastRow)

            ' loghi
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("loghi"), Language("loghi"), "loghi")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            ' The logos box has no CssClass, unlike the queue and copies boxes. Its value follows
            ' the usual request-then-stored precedence.
            TextBoxCodaStampa = New WebControls.TextBox
            TextBoxCodaStampa.Width = Unit.Percentage(96)
            TextBoxCodaStampa.ID = "TextLoghi"
            If (Request("loghi") & "").Trim <> "" Then
                TextBoxCodaStampa.Text = Request("loghi") & ""
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                TextBoxCodaStampa.Text = Configurazione.Loghi
            End If
            LastCell.Controls.Add(TextBoxCodaStampa)
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(2)
            LastCell.Text = "&nbsp;"
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.ColumnSpan = 2
            LastCell.CssClass = "BlueCell"
            LastCell.Text = ""
            LastRow.Cells.Add(LastCell)
            Table.Rows.Add(LastRow)

            ' copie
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("copie"), Language("copie"), "copie")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            TextBoxCodaStampa = New WebControls.TextBox
            TextBoxCodaStampa.Width = Unit.Percentage(96)
            TextBoxCodaStampa.ID = "TextCopie"
            TextBoxCodaStampa.CssClass = "InputRed"
            ' The client-side number check runs on every key release. The server still copies the
            ' request value into the box unparsed.
            TextBoxCodaStampa.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            If (Request("copie") & "").Trim <> "" Then
                TextBoxCodaStampa.Text = Request("copie") & ""
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                TextBoxCodaStampa.Text = Configurazione.Copie
            End If
            LastCell.Controls.Add(TextBoxCodaStampa)
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(2)
            LastCell.Text = "&nbsp;"
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("modcopie"), Language("modcopie"), "modcopie")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            ' From here DropTipologia no longer refers to the type list. Code further down must
            ' not read it expecting the selected type.
            DropTipologia = New WebControls.DropDownList
            DropTipologia.Width = Unit.Percentage(98)
            DropTipologia.ID = "DropModCopie"
            ' The blank first item leaves copy mode unset for a new configuration. The other
            ' options carry the modCopie enum values as their numeric text.
            DropTipologia.Items.Add(New ListItem("", ""))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("nessuno"), Language("nessuno"), "nessuno"), PWKernel.FunzioniStampe.modCopie.nessuno))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("perpezzo"), Language("perpezzo"), "perpezzo"), PWKernel.FunzioniStampe.modCopie.perpezzo))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("perimballo"), Language("perimballo"), "perimballo"), PWKernel.FunzioniStampe.modCopie.perimballo))
            If (Request("modcopie") & "").Trim <> "" Then
                DropTipologia.SelectedValue = Request("modcopie") & ""
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                DropTipologia.SelectedValue = Configurazione.modCopie
            End If
            LastCell.Controls.Add(DropTipologia)
            LastRow.Cells.Add(LastCell)
            Table.Rows.Add(LastRow)

            ' utente
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("utente"), Language("utente"), "utente")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            ' Users are searched through DBString, not the company database connection string used
            ' by the other pop-ups. Company filtering is turned off.
            PopupRicercaCausale = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaUtente", "an_utenti", Me.ClientID & "_container4", Me.Login.DBString, Application, Me.ClientID & "_container5", False, Nothing)
            PopupRicercaCausale.Width = Unit.Percentage(98)
            PopupRicercaCausale.HeightWindow = 300
            PopupRicercaCausale.WidthWindow = 500
            ' The description is a SQL expression joining first and last name, not a single
            ' column.
            PopupRicercaCausale.DescriptionField = "CONCAT(NOME,' ',COGNOME)"
            PopupRicercaCausale.FiltraDitta = False
            PopupRicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
            If (Request("utente") & "").Trim <> "" Then
                PopupRicercaCausale.Value = Request("utente") & ""
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                PopupRicercaCausale.Value = Configurazione.utente
            End If
            LastCell.Controls.Add(PopupRicercaCausale)
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(2)
            LastCell.Text = "&nbsp;"
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("sovrascrivi"), Language("sovrascrivi"), "sovrascrivi")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            DropTipologia = New WebControls.DropDownList
            DropTipologia.Width = Unit.Percentage(98)
            DropTipologia.ID = "DropSovrascrivi"
            DropTipologia.Items.Add(New ListItem("", ""))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("usadefault"), Language("usadefault"), "usadefault"), PWKernel.FunzioniStampe.Sovrascrivi.usadefault))
            ' The overwrite option reuses the "sovrascrivi" label key that also names this row.
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("sovrascrivi"), Language("sovrascrivi"), "sovrascrivi"), PWKernel.FunzioniStampe.Sovrascrivi.sovrascrivi))
            If (Request("sovrascrivi") & "").Trim <> "" Then
                DropTipologia.SelectedValue = Request("sovrascrivi") & ""
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                DropTipologia.SelectedValue = Configurazione.Sovrascrivi
            End If
            LastCell.Controls.Add(DropTipologia)
            LastRow.Cells.Add(LastCell)
            Table.Rows.Add(LastRow)

            ' autostampa
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("autostampa"), Language("autostampa"), "autostampa")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            DropTipologia = New WebControls.DropDownList
            DropTipologia.Width = Unit.Percentage(98)
            DropTipologia.ID = "DropAutoStampa"
            ' This list has no blank item. A new configuration with no request value therefore
            ' shows the first option ("nessuno") as selected.
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("nessuno"), Language("nessuno"), "nessuno"), PWKernel.FunzioniStampe.AutoStampa.nulla))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("stampa"), Language("stampa"), "stampa"), PWKernel.FunzioniStampe.AutoStampa.stampa))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("invia"), Language("invia"), "invia"), PWKernel.FunzioniStampe.AutoStampa.invia))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("stampainvia"), Language("stampainvia"), "stampainvia"), PWKernel.FunzioniStampe.AutoStampa.stampainvia))
            DropTipologia.Items.Add(New ListItem(If(Language.ContainsKey("archiviastampa"), Language("archiviastampa"), "archiviastampa"), PWKernel.FunzioniStampe.AutoStampa.archiviastampa))
            If (Request("autostampa") & "").Trim <> "" Then
                DropTipologia.SelectedValue = Request("autostampa") & ""
            ElseIf (Request("azione") & "").Trim = "modificaconfig" Then
                DropTipologia.SelectedValue = Configurazione.AutoStampa
            End If
            LastCell.Controls.Add(DropTipologia)
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(2)
            LastCell.Text = "&nbsp;"
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("incrementaetich"), Language("incrementaetich"), "incrementaetich")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            Dim CheckBox As New System.Web.UI.HtmlControls.HtmlInputCheckBox
            CheckBox.ID = "CheckIncrementaEtich"
            ' Boolean.Parse accepts only "true" or "false" (case-insensitive), which is what the
            ' refresh URL sends. Any other text throws. Without a request value, the stored flag
            ' is used only when a record with a positive key was loaded.
            If (Request("incrementaetich") & "").Trim <> "" Then
                CheckBox.Checked = Boolean.Parse(Request("incrementaetich"))
            ElseIf Configurazione.Chiave > 0 Then
                CheckBox.Checked = Configurazione.IncrementaEtich
            End If
            LastCell.Controls.Add(CheckBox)
            LastRow.Cells.Add(LastCell)
            Table.Rows.Add(LastRow)

            ' utilizza palletID espositore
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            LastCell.Text = If(Language.ContainsKey("utilizzapalletid"), Language("utilizzapalletid"), "utilizzapalletid")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            CheckBox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
            CheckBox.ID = "CheckUtilizzaPalletID"
            ' Same rule as the increment flag: a request value is parsed strictly, otherwise the
            ' stored value is used only for a loaded record.
            If (Request("utilizzapalletid") & "").Trim <> "" Then
                CheckBox.Checked = Boolean.Parse(Request("utilizzapalletid"))
            ElseIf Configurazione.Chiave > 0 Then
                CheckBox.Checked = Configurazione.UtilizzaPalletID
            End If
            LastCell.Controls.Add(CheckBox)
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(2)
            LastCell.Text = "&nbsp;"
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.Width = Unit.Percentage(15)
            LastCell.CssClass = "BlueCell"
            ' The label and its tooltip use two different language keys, so the tooltip can hold
            ' longer text than the cell.
            LastCell.Text = If(Language.ContainsKey("ricelelettore"), Language("ricelelettore"), "ricelelettore")
            LastCell.ToolTip = If(Language.ContainsKey("richiedielelettore"), Language("richiedielelettore"), "richiedielelettore")
            LastRow.Cells.Add(LastCell)
            LastCell = New WebControls.TableCell
            LastCell.VerticalAlign = VerticalAlign.Top
            LastCell.Width = Unit.Percentage(33)
            CheckBox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
            CheckBox.ID = "CheckRichiediElemento"
            ' Same request-then-loaded-record rule as the other two checkboxes.
            If (Request("richiedielemento") & "").Trim <> "" Then
                CheckBox.Checked = Boolean.Parse(Request("richiedielemento"))
            ElseIf Configurazione.Chiave > 0 Then
                CheckBox.Checked = Configurazione.RichiediElemento
            End If
            LastCell.Controls.Add(CheckBox)
            LastRow.Cells.Add(LastCell)
            Table.Rows.Add(LastRow)

            ' messaggio di conferma e bottone
            LastRow = New WebControls.TableRow
            LastCell = New WebControls.TableCell
            ' Spans all five columns so the button aligns to the right edge of the table.
            LastCell.ColumnSpan = 5
            LastCell.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' The caption follows the mode, edit or add. The button posts the same way in both
            ' modes.
            If (Request("azione") & "").Trim = "modificaconfig" Then
                ButtonConferma.Value = If(Language.ContainsKey("modificaconfig"), Language("modificaconfig"), "modificaconfig")
            Else
                ButtonConferma.Value = If(Language.ContainsKey("aggiungiconfig"), Language("aggiungiconfig"), "aggiungiconfig")
            End If
            ' The confirm click sends the same refresh URL plus confermato=true. That flag marks a
            ' confirmation and sets it apart from the refreshes triggered by type, country or
            ' printer changes.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowaggiungiconfig');DeActivateFunctionKeyList('toolwindowaggiungiconfig');AjaxExecute('" & UrlAggiorna & "&confermato=true','" & TestoScript(Request("container2")) & "','POST',windowaggiungiconfig);")
            LastCell.Controls.Add(ButtonConferma)
            LastRow.Cells.Add(LastCell)
            Table.Rows.Add(LastRow)

            ' The table is attached only after every row has been built. Any exception above means
            ' nothing from this table reaches the window.
            Window.Controls.Add(Table)

            ' chiude la connessione
            ConnectionMastro.Close()

        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown. The caller receives
            ' the window without the table.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection when an exception skipped the normal Close above. The state
            ' check avoids closing it a second time after a successful build.
            If ConnectionMastro.State <> ConnectionState.Closed Then
                ConnectionMastro.Close()
            End If
        End Try

    End Sub

#End Region


End Class
