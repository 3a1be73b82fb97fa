' Renders the packaging part of a user control for a proforma invoice row: a grid of the row's
' packaging groups and components, and a popup window form to insert or edit a packaging group.
' Data is read over an ODBC connection through FunzioniFattureProforma and FunzioniProdotti, and
' descriptions are looked up through Utility.GetCodeValue. Every action button carries a query
' string built from the current request values. Its onclick passes that string to AjaxExecute with
' the control's "_Container4" element and POST. Request("azione") picks the mode:
' "visualizzaimballi" hides all action buttons, and "modificagruppoimballi" preloads an existing
' record. The fields Login, Utility, Language, FunzioniFattureProforma and FunzioniProdotti must
' be assigned before any of these methods run.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports System.Xml.XPath

Partial Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region "Dichiarazione variabili"
    ''' <summary>
    ''' Supplies the company connection string (DBAziendaString), the user for error logging
    ''' (Utente), and the login passed to WebWindow, KeyboardManager and PopupRicerca.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Used for code-to-description lookups (GetCodeValue), for the script that opens another tab,
    ''' and for logging every caught exception.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translation table; each label checks ContainsKey and falls back to the key itself, so a
    ''' missing translation shows the raw key, e.g. "gruppoimballi".
    ''' </summary>
    Dim Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Source of the invoice row and of its packaging records (RecuperaRigaFatturaProforma,
    ''' RecuperaImballiRigaFattura, RecuperaComponenteImballoRigaFattura).
    ''' </summary>
    Dim FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
    ''' <summary>
    ''' Used only to read the packaging configurations of the row's product.
    ''' </summary>
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti
#End Region

#Region "Gestione tabella imballi riga"

    ''' <summary>
    ''' Restituisce il valore del parametro della richiesta codificato per l'inserimento in una query string
    ''' </summary>
    ''' <param name="Nome">Nome del parametro</param>
    Private Function ValoreRichiestaUrl(ByVal Nome As String) As String
        ' Appending "" turns a missing parameter (Nothing) into an empty string, because
        ' Uri.EscapeDataString throws on Nothing; escaping keeps a value such as "a&b" from
        ' splitting the query string ("a%26b").
        Return Uri.EscapeDataString(Request(Nome) & "")
    End Function


    ''' <summary>
    ''' Genera la tabella degli imballi della riga
    ''' </summary>
    ''' <param name="DBData">Database di lavoro</param>
    ''' <param name="RigaFattura">Oggetto RigaFattura contenente le info della riga</param>
    ''' <returns>Tabella generata dalla funzione</returns>
    ''' <remarks>La funzione dovrà essere utilizzata per creare la tabella degli imballi da visualizzare nella window 
    ''' degli allegati</remarks>
    Private Function GeneraWindowImballiRiga_Tabella_Body(ByRef DBData As OdbcConnection, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma) As Table

        ' On any exception the error is logged and Nothing is returned, so a caller must cope with
        ' a Nothing table.
        Try


            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Colonna As TableCell

            Tabella = New Table
            Tabella.CssClass = "CoolGridSmall"

            Riga = Nothing
            Colonna = Nothing

            ' Key of the previous record's group, 0 before the first record. An "add component"
            ' row is emitted whenever this key changes, so each group gets one add row only when
            ' its records are adjacent in the list.
            Dim ChiaveGruppoImballi As Integer = 0
            Dim ListaImballi As ArrayList = FunzioniFattureProforma.RecuperaImballiRigaFattura(DBData, RigaFattura.Chiave)
            ' A record with an empty component code is a group header (orange row); any other
            ' record is a component belonging to its group.
            For Each ImballoRiga As PWKernel.FunzioniFattureProforma.ImballoRigaFattura In ListaImballi

                ' Verifico se il gruppo imballi è differente rispetto a quello trattato
                If ChiaveGruppoImballi > 0 AndAlso ChiaveGruppoImballi <> ImballoRiga.ChiaveImballo _
                                        AndAlso Request("azione") & "" <> "visualizzaimballi" Then

                    ' Serve per creare la riga che permetterà di aggiungere dei gruppi di imballi

                    ' ------------------- 
                    Riga = New TableRow
                    ' This white row closes the group just finished. Example: records with keys 5
                    ' (header), 5 (component), 8 (header) give rows header 5, component 5, add(5),
                    ' header 8, then add(8) after the loop.
                    Riga.CssClass = "WhiteRow"

                    ' Colonna per l' icona
                    Colonna = New TableCell
                    ' The widths 2+66+9+9+9+5 add up to 100 percent; the header row replaces the
                    ' first two cells with one 68 percent cell spanning 2, so the column layout
                    ' must be changed in all three row types together.
                    Colonna.Width = Unit.Percentage(2)
                    Riga.Cells.Add(Colonna)

                    ' Colonna che conterrà le informazioni del componente
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(66)
                    Colonna.CssClass = "BlueCell"

                    ' METTO IN LINGUA IL TESTO 
                    If Language.ContainsKey("spiegazioneinseriscicomponente") Then Colonna.Text = Language("spiegazioneinseriscicomponente") Else Colonna.Text = "spiegazioneinseriscicomponente"

                    Riga.Cells.Add(Colonna)

                    ' Colonna che conterrà le informazioni sul numero di prodotti trattabili per singolo gruppo di imballaggio
                    Colonna = New TableCell
                    ' These three right-aligned cells stay empty; they only keep the add row
                    ' aligned with the capacity, group count and assigned quantity columns.
                    Colonna.Width = Unit.Percentage(9)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    Riga.Cells.Add(Colonna)

                    ' Colonna che conterrà le informazioni sul numero di gruppi utilizzati
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(9)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    Riga.Cells.Add(Colonna)

                    ' Aggiungo colonna agli allegati assegnati
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(9)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    Riga.Cells.Add(Colonna)

                    ' Allegato
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(5)
                    Colonna.HorizontalAlign = HorizontalAlign.Right

                    ' Pulsante aggiunta allegato
                    Dim PulsanteInserisci As New HtmlInputButton
                    PulsanteInserisci.Attributes.Add("class", "ButtonAdd")
                    ' The group key in this query string is ChiaveGruppoImballi, the previous
                    ' record's key, not the current record's, because the add row belongs to the
                    ' group that just ended.
                    Dim Script As String = "app=" & ValoreRichiestaUrl("app")
                    Script &= "&page=" & ValoreRichiestaUrl("page")
                    Script &= "&azione=inseriscicomponenteimballo"
                    Script &= "&chiaveriga=" & ValoreRichiestaUrl("chiaveriga")
                    Script &= "&chiavegruppoimballi=" & ChiaveGruppoImballi

                    ' Each action query string in this file goes through GeneraUrl with the same
                    ' three flags before it is placed in an onclick.
                    GeneraUrl(Script, False, False, True)
                    ' The query string sits inside single quotes of a JavaScript call; the target
                    ' "_Container4" is the same element that hosts the packaging group window.
                    PulsanteInserisci.Attributes.Add("onclick", "AjaxExecute('" & Script & "','" & Me.ClientID & "_Container4','POST');")
                    Colonna.Controls.Add(PulsanteInserisci)
                    Riga.Cells.Add(Colonna)

                    Tabella.Rows.Add(Riga)


                End If


                ' Appending "" makes a Nothing code behave like an empty one before Trim, so both
                ' count as a group header.
                If (ImballoRiga.CodiceComponente & "").Trim = "" Then

                    Riga = New TableRow
                    Riga.CssClass = "OrangeRow"

                    ' N.B.: QUI' NON SERVE INSERIRE LA COLONNA DI ICONA 

                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(68)
                    Colonna.ColumnSpan = 2
                    ' The description comes from an_imballi by CODICE; appending "" keeps the text
                    ' valid when the lookup returns Nothing.
                    Colonna.Text = ImballoRiga.CodiceGruppoImballi & " - " _
                                                        & Utility.GetCodeValue(DBData, "an_imballi", ImballoRiga.CodiceGruppoImballi, "CODICE", "DESCRIZIONE") _
                                                        & ""
                    Riga.Cells.Add(Colonna)


                    ' Colonna che conterrà le informazioni sul numero di prodotti trattabili per singolo gruppo di imballaggio
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(9)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    ' "N0" prints no decimals with group separators, e.g. 1234.6 becomes "1,235"
                    ' under an en-US culture; the separator follows the current culture.
                    Colonna.Text = ImballoRiga.CapacitaImballo.ToString("N0")
                    Riga.Cells.Add(Colonna)

                    ' Colonna che conterrà le informazioni sul numero di gruppi utilizzati
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(9)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    Colonna.Text = ImballoRiga.QuantitaImballi.ToString("N0")
                    Riga.Cells.Add(Colonna)

                    ' Aggiungo colonna agli allegati assegnati
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(9)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    Colonna.Text = ImballoRiga.QuantitaAssegnata.ToString("N0")
                    Riga.Cells.Add(Colonna)

                    ' Allegato
                    Colonna = New TableCell()
                    Colonna.Width = Unit.Percentage(5)
                    ' In view mode the cell is still added empty, so the row keeps six logical
                    ' columns.
                    If Request("azione") & "" <> "visualizzaimballi" Then
                        Dim PulsanteModifica As New HtmlInputButton

                        PulsanteModifica.Attributes.Add("class", "ButtonModify")
                        Dim ScriptModifica As String = "app=" & ValoreRichiestaUrl("app")
                        ScriptModifica &= "&page=" & ValoreRichiestaUrl("page")
                        ' Editing a group sends both the record key and the group key, which the
                        ' window later copies into its confirm request.
                        ScriptModifica &= "&azione=modificagruppoimballi"
                        ScriptModifica &= "&chiaveriga=" & ValoreRichiestaUrl("chiaveriga")
                        ScriptModifica &= "&chiavecomponenteimballo=" & ImballoRiga.Chiave
                        ScriptModifica &= "&chiavegruppoimballi=" & ImballoRiga.ChiaveImballo

                        GeneraUrl(ScriptModifica, False, False, True)
                        PulsanteModifica.Attributes.Add("onclick", "AjaxExecute('" & ScriptModifica & "','" & Me.ClientID & "_Container4','POST');")

                        Colonna.Controls.Add(PulsanteModifica)

                        Dim PulsanteElimina As New HtmlInputButton

                        PulsanteElimina.Attributes.Add("class", "ButtonDelete")
                        Dim ScriptElimina As String = "app=" & ValoreRichiestaUrl("app")
                        ScriptElimina &= "&page=" & ValoreRichiestaUrl("page")
                        ScriptElimina &= "&azione=eliminagruppoimballi"
                        ' The delete request already carries confermato=true, the same flag the
                        ' window's confirm button sends.
                        ScriptElimina &= "&confermato=true"
                        ScriptElimina &= "&chiaveriga=" & ValoreRichiestaUrl("chiaveriga")
                        ScriptElimina &= "&chiavecomponenteimballo=" & ImballoRiga.Chiave
                        ScriptElimina &= "&chiavegruppoimballi=" & ImballoRiga.ChiaveImballo

                        GeneraUrl(ScriptElimina, False, False, True)
                        PulsanteElimina.Attributes.Add("onclick", "AjaxExecute('" & ScriptElimina & "','" & Me.ClientID & "_Container4','POST');")

                        Colonna.Controls.Add(PulsanteElimina)
                    End If

                    Riga.Cells.Add(Colonna)

                    Tabella.Rows.Add(Riga)

                Else

                    ' A component row has no CSS class of its own, unlike the orange header and
                    ' white add rows.
                    Riga = New TableRow

                    ' Colonna per l' icona
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(2)
                    Riga.Cells.Add(Colonna)

                    ' Colonna che conterrà le informazioni del componente
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(66)
                    Colonna.CssClass = "LinkCell textTruncate"
                    ' Component descriptions come from an_prod, not an_imballi as for headers.
                    Colonna.Text = ImballoRiga.CodiceComponente & " - " _
                                                    & Utility.GetCodeValue(DBData, "an_prod", ImballoRiga.CodiceComponente, "CODICE", "DESCRIZIONE") _
                                                    & ""
                    ' The cell is styled with textTruncate, and the tooltip keeps the full code
                    ' and description readable.
                    Colonna.ToolTip = Colonna.Text
                    ' Double-clicking opens the product card of GestioneProdotti (page 3) in view
                    ' mode through Utility.CreaScriptCambioTab.
                    Colonna.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & ImballoRiga.CodiceComponente & "&modalitascheda=visualizza"))
                    Riga.Cells.Add(Colonna)

                    ' Colonna che conterrà le informazioni sul numero di prodotti trattabili per singolo gruppo di imballaggio
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(9)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    Colonna.Text = ImballoRiga.CapacitaImballo.ToString("N0")
                    Riga.Cells.Add(Colonna)

                    ' Colonna che conterrà le informazioni sul numero di gruppi utilizzati
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(9)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    Colonna.Text = ImballoRiga.QuantitaImballi.ToString("N0")
                    Riga.Cells.Add(Colonna)

                    ' Aggiungo colonna agli allegati assegnati
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(9)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    Colonna.Text = ImballoRiga.QuantitaAssegnata.ToString("N0")
                    Riga.Cells.Add(Colonna)

                    ' Allegato
                    Colonna = New TableCell()
                    Colonna.Width = Unit.Percentage(5)
                    If Request("azione") & "" <> "visualizzaimballi" Then
                        Dim PulsanteModifica As New HtmlInputButton

                        PulsanteModifica.Attributes.Add("class", "ButtonModify")
                        Dim ScriptModifica As String = "app=" & ValoreRichiestaUrl("app")
                        ScriptModifica &= "&page=" & ValoreRichiestaUrl("page")
                        ' Component edit and delete pass only the component record key; unlike
                        ' group actions they send no chiavegruppoimballi.
                        ScriptModifica &= "&azione=modificacomponenteimballo"
                        ScriptModifica &= "&chiaveriga=" & ValoreRichiestaUrl("chiaveriga")
                        ScriptModifica &= "&chiavecomponenteimballo=" & ImballoRiga.Chiave

                        GeneraUrl(ScriptModifica, False, False, True)
                        PulsanteModifica.Attributes.Add("onclick", "AjaxExecute('" & ScriptModifica & "','" & Me.ClientID & "_Container4','POST');")

                        Colonna.Controls.Add(PulsanteModifica)

                        Dim PulsanteElimina As New HtmlInputButton

                        PulsanteElimina.Attributes.Add("class", "ButtonDelete")
                        Dim ScriptElimina As String = "app=" & ValoreRichiestaUrl("app")
                        ScriptElimina &= "&page=" & ValoreRichiestaUrl("page")
                        ScriptElimina &= "&azione=eliminacomponenteimballo"
                        ScriptElimina &= "&confermato=true"
                        ScriptElimina &= "&chiaveriga=" & ValoreRichiestaUrl("chiaveriga")
                        ScriptElimina &= "&chiavecomponenteimballo=" & ImballoRiga.Chiave

                        GeneraUrl(ScriptElimina, False, False, True)
                        PulsanteElimina.Attributes.Add("onclick", "AjaxExecute('" & ScriptElimina & "','" & Me.ClientID & "_Container4','POST');")

                        Colonna.Controls.Add(PulsanteElimina)
                    End If

                    Riga.Cells.Add(Colonna)
                    Tabella.Rows.Add(Riga)


                End If

                ' Assegno il valore corrente della chiave imballo
                ChiaveGruppoImballi = ImballoRiga.ChiaveImballo

            Next

            ' Serve per creare la riga che permetterà di aggiungere dei gruppi di imballi
            ' Verifico se il gruppo imballi è differente rispetto a quello trattato
            If ChiaveGruppoImballi > 0 AndAlso Request("azione") & "" <> "visualizzaimballi" Then

                ' ------------------- 
                Riga = New TableRow
                ' The trailing add row serves the last group. With an empty list
                ' ChiaveGruppoImballi stays 0, so no add row is written and the table has no rows.
                Riga.CssClass = "WhiteRow"

                ' Colonna per l' icona
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(2)
                Riga.Cells.Add(Colonna)

                ' Colonna che conterrà le informazioni del componente
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(66)
                Colonna.CssClass = "BlueCell"

                ' METTO IN LINGUA IL TESTO 
                If Language.ContainsKey("spiegazioneinseriscicomponente") Then Colonna.Text = Language("spiegazioneinseriscicomponente") Else Colonna.Text = "spiegazioneinseriscicomponente"

                Riga.Cells.Add(Colonna)

                ' Colonna che conterrà le informazioni sul numero di prodotti trattabili per singolo gruppo di imballaggio
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(9)
                Colonna.HorizontalAlign = HorizontalAlign.Right
                Riga.Cells.Add(Colonna)

                ' Colonna che conterrà le informazioni sul numero di gruppi utilizzati
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(9)
                Colonna.HorizontalAlign = HorizontalAlign.Right
                Riga.Cells.Add(Colonna)

                ' Aggiungo colonna agli allegati assegnati
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(9)
                Colonna.HorizontalAlign = HorizontalAlign.Right
                Riga.Cells.Add(Colonna)

                ' Allegato
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(5)
                Colonna.HorizontalAlign = HorizontalAlign.Right

                ' Pulsante aggiunta allegato
                Dim PulsanteInserisci As New HtmlInputButton
                PulsanteInserisci.Attributes.Add("class", "ButtonAdd")
                Dim ScriptNuovo As String = "app=" & ValoreRichiestaUrl("app")
                ScriptNuovo &= "&page=" & ValoreRichiestaUrl("page")
                ScriptNuovo &= "&azione=inseriscicomponenteimballo"
                ScriptNuovo &= "&chiaveriga=" & ValoreRichiestaUrl("chiaveriga")
                ' After the loop ChiaveGruppoImballi holds the last record's group key.
                ScriptNuovo &= "&chiavegruppoimballi=" & ChiaveGruppoImballi

                GeneraUrl(ScriptNuovo, False, False, True)
                PulsanteInserisci.Attributes.Add("onclick", "AjaxExecute('" & ScriptNuovo & "','" & Me.ClientID & "_Container4','POST');")
                Colonna.Controls.Add(PulsanteInserisci)
                Riga.Cells.Add(Colonna)

                Tabella.Rows.Add(Riga)


            End If

            Return Tabella


        Catch ex As Exception
            ' The user from Login.Utente is logged with the exception; the Nothing returned tells
            ' the caller that the table failed.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Genera la window che permetterà di modificare il gruppo di imballaggio 
    ''' </summary>
    ''' <remarks>Non necessita di parametri</remarks>
    Private Sub GeneraWindowGruppoImballi()

        Try
            ' The id "windowgruppoimballi" must match the names used in OnCloseWindow, in the
            ' keyboard manager below and in the confirm button's script; the window lives in
            ' "_Container4", where the grid's buttons send their requests.
            Dim Window As New WebWindow.WebWindow(Login, "windowgruppoimballi", True, Me.ClientID & "_Container4")
            If Language.ContainsKey("gruppoimballi") Then Window.Title = Language("gruppoimballi") Else Window.Title = "gruppoimballi"

            Window.Width = 700
            Window.Height = 300

            ' The form is filled before the window is added to the control tree.
            GeneraWindowGruppoImballi_Tabella(Window)
            ' Closing the window deactivates the two key lists registered below, found by these
            ' exact names.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowgruppoimballi');DeActivateFunctionKeyList('toolwindowgruppoimballi');"
            Me.Controls.Add(Window)

            ' The typed Nothing chooses the KeyboardManager constructor overload; one instance is
            ' registered for the window's action list and one for "toolwindowgruppoimballi".
            Dim Toolbar As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowgruppoimballi")
            Me.Controls.Add(Toolbar)

            Dim ToolbarActionKey As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowgruppoimballi")
            Me.Controls.Add(ToolbarActionKey)

            'temp linea 6
            Dim LineaNuovaNota As New HtmlGenericControl("DIV")
            ' The group search popup is created with container Me.ClientID & "_Container6", which
            ' matches this div's client id inside the user control.
            LineaNuovaNota.ID = "Container6"
            Me.Controls.Add(LineaNuovaNota)

            'temp linea 7
            Dim LineaNuovaNota7 As New HtmlGenericControl("DIV")
            LineaNuovaNota7.ID = "Container7"
            Me.Controls.Add(LineaNuovaNota7)

        Catch ex As Exception
            ' A failure is only logged; controls added before the error stay on the page.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


    ''' <summary>
    ''' Builds the window content. It loads the invoice row and, in edit mode, the existing
    ''' packaging record, then adds the header and a form with the group selector, both quantities,
    ''' the auto-recalculation checkbox and the confirm button.
    ''' </summary>
    Private Sub GeneraWindowGruppoImballi_Tabella(ByRef Window As WebWindow.WebWindow)

        ' The connection is created outside the Try so the Finally block can always check it and
        ' close it.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'CARICO LA RIGA DI RIFERIMENTO
            Dim RigaProd As PWKernel.FunzioniFattureProforma.RigaFatturaProforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(DBData, Request("chiaveriga"))
            ' A key of 0 or less means the row was not found; the exception message carries the
            ' requested key into the log and the window is left without its form.
            If Not RigaProd.Chiave > 0 Then
                Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request("chiaveriga"))
            End If

            Dim ImballoRiga As New PWKernel.FunzioniFattureProforma.ImballoRigaFattura
            ' Only edit mode loads an existing record; in insert mode ImballoRiga stays a new
            ' empty object and its values are never shown.
            If (Request("azione") & "").Trim = "modificagruppoimballi" Then

                ImballoRiga = FunzioniFattureProforma.RecuperaComponenteImballoRigaFattura(DBData, Request("chiavecomponenteimballo"))
                If Not ImballoRiga.Chiave > 0 Then
                    Throw New Exception("er_RecuperaComponenteImballoRigaFattura")
                End If

            End If



            ' The header is added to the window before the form table, so it appears above it.
            GeneraWindowGruppoImballi_Tabella_Intestazione(Window)

            Dim Tabella As New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As TableRow
            Dim Colonna As TableCell
            Dim Testo As TextBox
            Dim Etichetta As Label

            ' A blank row spanning all 4 columns adds vertical space above the fields.
            Riga = New TableRow
            Colonna = New TableCell
            Colonna.ColumnSpan = 4
            Colonna.Text = "&nbsp;"
            Riga.Cells.Add(Colonna)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Colonna = New TableCell
            If Language.ContainsKey("gruppoimballi") Then Colonna.Text = Language("gruppoimballi") Else Colonna.Text = "gruppoimballi"
            Riga.Cells.Add(Colonna)
            Colonna = New TableCell
            Colonna.ColumnSpan = 3

            ' Serve per caricare la lista dei gruppi di imballaggio disponibili
            ' Qui sarà possibile gestire la politica di assegnazione gruppo di imballaggio
            ' Grazie a questa sezione è possibile definire che tipo di imballi potrà essere descritto alla riga
            If (Request("azione") & "").Trim = "modificagruppoimballi" Then

                ' In edit mode the group is shown as read-only text, so an existing record's group
                ' cannot be changed from here.
                Colonna.Text = ImballoRiga.CodiceGruppoImballi & " - " _
                                                        & Utility.GetCodeValue(DBData, "an_imballi", ImballoRiga.CodiceGruppoImballi, "CODICE", "DESCRIZIONE") _
                                                        & ""


            Else


                Dim GruppoImballo As String = ""
                Dim TipoGruppoImballo As String = ""

                ' The two lists returned by RecuperaImballiProdotto for the row's product with
                ' second argument 0 and 4 are merged into one.
                Dim ListaGruppiImballaggio As ArrayList = FunzioniProdotti.RecuperaImballiProdotto(DBData, RigaProd.Prodotto, 0)
                Dim ListaTipoGruppiImballaggio As ArrayList = FunzioniProdotti.RecuperaImballiProdotto(DBData, RigaProd.Prodotto, 4)
                ListaGruppiImballaggio.AddRange(ListaTipoGruppiImballaggio)

                ' Each entry feeds at most one list: a group code when present, otherwise its
                ' group type; entries with neither are skipped.
                For Each LineaGruppo As PWKernel.FunzioniProdotti.ImballoProdotto In ListaGruppiImballaggio

                    If (LineaGruppo.GruppoImballo & "").Trim <> "" Then
                        GruppoImballo &= LineaGruppo.GruppoImballo & ","
                    ElseIf (LineaGruppo.TipoGruppoImballo & "").Trim <> "" Then
                        TipoGruppoImballo &= LineaGruppo.TipoGruppoImballo & ","
                    End If

                Next

                ' The trailing comma is dropped, e.g. "A,B," becomes "A,B"; a string with no comma
                ' is left as it is.
                If GruppoImballo.EndsWith(",") Then GruppoImballo = GruppoImballo.Remove(GruppoImballo.Length - 1, 1)
                If TipoGruppoImballo.EndsWith(",") Then TipoGruppoImballo = TipoGruppoImballo.Remove(TipoGruppoImballo.Length - 1, 1)

                ' The popup searches an_imballi and shows its results in "_Container6"; its hidden
                ' field "_RicercaGruppoImballi_Hidden" is read by the confirm script.
                Dim RicercaGruppoImballi As New PopUpRicerca.PopupRicerca(Login, "RicercaGruppoImballi", "an_imballi", Me.ClientID & "_Container6", Login.DBAziendaString, Application)
                RicercaGruppoImballi.Width = Unit.Percentage(90)
                ' Each comma becomes "','", e.g. groups "A,B" and type "T1" give ((CODICE
                ' IN('A','B') AND TIPOGRUPPOIMBALLI='') OR (CODICE='' AND TIPOGRUPPOIMBALLI
                ' IN('T1'))); records with a code match by code, records without one match by
                ' type.
                RicercaGruppoImballi.Filter = "((CODICE IN(" _
                        & "'" & GruppoImballo.Replace(",", "','") & "'" _
                        & ") AND TIPOGRUPPOIMBALLI='')" _
                        & " OR (CODICE='' AND TIPOGRUPPOIMBALLI IN(" _
                        & "'" & TipoGruppoImballo.Replace(",", "','") & "'" _
                        & ")))"

                Colonna.Controls.Add(RicercaGruppoImballi)

            End If

            Riga.Cells.Add(Colonna)
            Tabella.Rows.Add(Riga)


            Riga = New TableRow
            Colonna = New TableCell
            Colonna.Width = Unit.Pixel(120)
            If Language.ContainsKey("qtaassegnata") Then Colonna.Text = Language("qtaassegnata") Else Colonna.Text = "qtaassegnata"
            Riga.Cells.Add(Colonna)

            Colonna = New TableCell
            Colonna.Width = Unit.Pixel(120)
            Testo = New TextBox
            ' The confirm script reads this box through Me.ClientID & "_TextQuantitaAssegnata", so
            ' the ID and that script must change together.
            Testo.ID = "TextQuantitaAssegnata"
            Testo.CssClass = "InputRedRight"
            ' Math.Round with 0 digits rounds halves to even (2.5 gives 2, 3.5 gives 4), and the
            ' result is converted implicitly to text.
            If Request("azione") & "" = "modificagruppoimballi" Then Testo.Text = Math.Round(ImballoRiga.QuantitaAssegnata, 0)
            Colonna.Controls.Add(Testo)
            Riga.Cells.Add(Colonna)


            Colonna = New TableCell
            Colonna.Width = Unit.Pixel(120)
            Colonna.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("qtaimballi") Then Colonna.Text = Language("qtaimballi") Else Colonna.Text = "qtaimballi"
            Riga.Cells.Add(Colonna)

            Colonna = New TableCell
            Colonna.Width = Unit.Pixel(340)
            Testo = New TextBox
            Testo.ID = "TextQuantitaImballi"
            Testo.CssClass = "InputWhiteRight"
            ' Typing a quantity checks it as a decimal and unticks the auto-recalculation box, so
            ' a typed value is sent with ricalcoloauto=false.
            Testo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');$('" & Me.ClientID & "_CheckRicalcolaQIAuto').checked=false;")
            If Request("azione") & "" = "modificagruppoimballi" Then Testo.Text = Math.Round(ImballoRiga.QuantitaImballi, 0)
            Colonna.Controls.Add(Testo)

            Etichetta = New Label
            Etichetta.Text = " "
            If Language.ContainsKey("ricalcoloauto") Then Etichetta.Text &= Language("ricalcoloauto") Else Etichetta.Text &= "ricalcoloauto"
            Etichetta.Text &= " "
            Colonna.Controls.Add(Etichetta)


            ' Di default il campo di spunta è abilitato e permette di definire se ricalcolare la quantità imballi
            Dim CheckboxQIAuto As New HtmlInputCheckBox
            CheckboxQIAuto.ID = "CheckRicalcolaQIAuto"
            ' A new group starts with auto-recalculation ticked; in edit mode the box starts
            ' unticked, so the loaded quantity is kept.
            If Request("azione") & "" <> "modificagruppoimballi" Then CheckboxQIAuto.Checked = True

            ' Questa parte di script permette di resettare il campo di testo delle quantà imballi per dare spazio al ricalcolo automatico
            ' Qualora viene digita un valore verifica quale di questo dovrà essere preso in considerazione
            CheckboxQIAuto.Attributes.Add("onclick", "$('" & Me.ClientID & "_TextQuantitaImballi').value='';")
            Colonna.Controls.Add(CheckboxQIAuto)

            Riga.Cells.Add(Colonna)
            Tabella.Rows.Add(Riga)


            ' Spacer row before the confirm button, again spanning all 4 columns.
            Riga = New TableRow
            Colonna = New TableCell
            Colonna.ColumnSpan = 4
            Colonna.Text = "&nbsp;"
            Riga.Cells.Add(Colonna)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Colonna = New TableCell
            Colonna.ColumnSpan = 4
            Colonna.HorizontalAlign = HorizontalAlign.Right
            Dim Bottone As New HtmlInputButton
            Bottone.ID = "ButtonConferma"
            Bottone.Attributes.Add("class", "ButtonBlue")
            ' The confirm request repeats the current azione, so the same form and button serve
            ' both insert and edit.
            Dim Script As String = "app=" & ValoreRichiestaUrl("app")
            Script &= "&page=" & ValoreRichiestaUrl("page")
            Script &= "&azione=" & ValoreRichiestaUrl("azione")
            Script &= "&confermato=true"
            Script &= "&chiaveriga=" & ValoreRichiestaUrl("chiaveriga")
            Script &= "&chiavecomponenteimballo=" & ValoreRichiestaUrl("chiavecomponenteimballo")
            Script &= "&chiavegruppoimballi=" & ValoreRichiestaUrl("chiavegruppoimballi")

            ' Only insert mode adds the selected group, read from the popup's hidden field; in
            ' edit mode the group is not sent, because no popup is shown.
            If (Request("azione") & "").Trim = "inseriscigruppoimballi" Then
                Script &= "&gruppoimballi='+encodeURIComponent($('" & Me.ClientID & "_RicercaGruppoImballi_Hidden" & "').value)+'"
            End If

            ' The '+...+' pieces close and reopen the single-quoted string inside
            ' AjaxExecute('...'), so the field values are read and URI-encoded in the browser at
            ' click time, not when the page is built.
            Script &= "&quantitaimballi='+encodeURIComponent($('" & Me.ClientID & "_TextQuantitaImballi').value)+'"
            Script &= "&quantitaassegnata='+encodeURIComponent($('" & Me.ClientID & "_TextQuantitaAssegnata').value)+'"
            Script &= "&ricalcoloauto='+encodeURIComponent($('" & Me.ClientID & "_CheckRicalcolaQIAuto').checked)+'"

            GeneraUrl(Script, False, False, True)
            If Language.ContainsKey("conferma") Then Bottone.Value = Language("conferma") Else Bottone.Value = "conferma"
            ' The key lists are deactivated before the request, as on window close, and
            ' AjaxExecute also receives the window id "windowgruppoimballi".
            Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowgruppoimballi');DeActivateFunctionKeyList('toolwindowgruppoimballi');AjaxExecute('" & Script & "','" & Me.ClientID & "_Container4','POST','windowgruppoimballi');")
            Colonna.Controls.Add(Bottone)
            Riga.Cells.Add(Colonna)

            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)

            ' The connection is closed on success here; on failure the Finally block closes it.
            DBData.Close()


        Catch ex As Exception
            ' Errors are only logged, so a failed lookup leaves the window without its form.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' The state check skips closing a connection that never opened or was already closed.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Sub



#End Region


End Class
