' Builds the packaging windows of a pro forma invoice row inside a user control and handles the
' requests they send back. It covers the header of the packaging-group window, the insert/edit
' form for a packaging component, and handlers that insert, modify or delete a packaging group or
' insert a component. Each of the four handlers reads its inputs from Request and passes them to
' FunzioniFattureProforma. Whether that call succeeds or throws, the handler then calls
' RicaricaWindowImballiRiga, which emits a script that reloads the row's packaging window through
' AjaxExecute. The component form posts back with the same azione plus confermato=true into
' ClientID_Container4, reading its values from controls whose client IDs are built from the IDs
' set here. The two ControllaDati functions check the same Request fields the handlers read and
' return an error code instead of throwing.
Imports TelnoVan
Imports PWKernel
Imports System.Data.Odbc
Imports System.Data.Common
Imports System.Math
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl


#Region " Variables "

#End Region

#Region " Gestione Window Gruppo Imballi "

    ''' <summary>
    ''' Adds a one-row header table to the given window: a fixed 80 px icon cell and a text cell
    ''' with the localized explanation. When Language has no entry, the text falls back to the bare
    ''' key, the same pattern used for every label in this control. Any exception is logged and
    ''' swallowed, so the window is then rendered without a header.
    ''' </summary>
    Private Sub GeneraWindowGruppoImballi_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim TableInt As New Table
            TableInt.CssClass = "WhiteTable"
            TableInt.Width = Unit.Percentage(100)
            TableInt.CellPadding = 3
            TableInt.CellSpacing = 3

            Dim Row1 As New TableRow
            Dim Cell1 As New TableCell
            Cell1.Width = Unit.Pixel(80)

            Dim DivIcon As New HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("Class", "IconDiv Scatolone")
            Cell1.Controls.Add(DivIcon)
            Row1.Cells.Add(Cell1)

            Cell1 = New TableCell
            Cell1.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionegruppoimballi") Then
                Cell1.Text = Language("spiegazionegruppoimballi")
            Else
                Cell1.Text = "spiegazionegruppoimballi"
            End If
            Row1.Cells.Add(Cell1)

            TableInt.Rows.Add(Row1)

            Window.Controls.Add(TableInt)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'codice errore se esiste, altrimenti stringa vuota
    Private Function ControllaDatiGruppoImballi() As String
        ' Returns the first missing required field as an 'at_' code, checking in order. The group
        ' is required only when azione is inseriscigruppoimballi, since ModificaGruppoImballi
        ' never reads it, while the assigned quantity is required for every action. An empty
        ' string means the input passed. Appending an empty string to each Request value turns a
        ' missing parameter (Nothing) into an empty string, so Trim cannot fail.
        Try
            'Controllo campi obbligatori
            If (Request("azione") & "").Trim = "inseriscigruppoimballi" Then
                'Gruppo imballi
                If (Request("gruppoimballi") & "").Trim = "" Then
                    Return "at_gruppoimballi"
                End If
            End If
            'Quantita assegnata
            If (Request("quantitaassegnata") & "").Trim = "" Then
                Return "at_quantitaassegnata"
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An unexpected error is reported as a code rather than rethrown, so the caller always
            ' receives a string.
            Return "er_ControllaDatiGruppoImballi"
        End Try
    End Function

    ''' <summary>
    ''' Inserts a packaging group on an invoice row. The row named by chiaveriga is read first so
    ''' that its invoice number, date and holder code can be passed, along with the group code and
    ''' both quantities, to InserisciGruppoImballiRigaFattura. A missing or non-numeric chiaveriga
    ''' or chiavefattura makes CInt throw, which lands in the catch like any other failure.
    ''' </summary>
    Private Sub InserisciGruppoImballi()
        Try
            'Importo la riga fattura, leggendo i dati che mi interessano
            Dim RigaFattura As FunzioniFattureProforma.RigaFatturaProforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(CInt(Request("chiaveriga")), False, FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto)
            ' A key of zero or less is treated as row not found; the thrown message ends with the
            ' requested key, so the log shows which row failed.
            If RigaFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request("chiaveriga"))
            End If

            'Quantita asseganta
            Dim QuantitaAssegnata As Decimal = 0
            If (Request("quantitaassegnata") & "").Trim <> "" Then
                ' Commas are replaced with dots before parsing with FormatoDecimali, so a value
                ' typed as '12,5' reaches the parser as '12.5'. A blank field leaves the quantity
                ' at 0, and text that does not parse throws and aborts the insert.
                QuantitaAssegnata = Decimal.Parse(Request("quantitaassegnata").Replace(",", "."), FormatoDecimali)
            End If

            'Quantita imballi (casse, pallet)
            Dim QuantitaImballi As Decimal = 0
            If (Request("quantitaimballi") & "").Trim <> "" Then
                ' Same rule for the number of packages: blank means 0, and unparsable text ends in
                ' the catch.
                QuantitaImballi = Decimal.Parse(Request("quantitaimballi").Replace(",", "."), FormatoDecimali)
            End If
            'Inserisco un gruppo di imballi nella proforma
            If Not FunzioniFattureProforma.InserisciGruppoImballiRigaFattura(CInt(Request("chiaveriga")), CInt(Request("chiavefattura")), Request("gruppoimballi"), QuantitaAssegnata, QuantitaImballi, RigaFattura.NumeroFattura, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, True, True) Then
                Throw New Exception("er_InserisciGruppoImballiRigaFattura")
            End If

            'Ricarico le window con qualche test per vedere che tutto sia andato OK
            Call RicaricaWindowImballiRiga()
        Catch ex As Exception
            ' After logging, the window is still reloaded, so the row's packaging window is
            ' refreshed whether or not the insert took effect.
            Utility.LogRecord(ex, Login.Utente)
            'Ricarico le window con il form di inserimento svuotato non avendo mandato a buon fine la modifica 
            Call RicaricaWindowImballiRiga()
        End Try
    End Sub

    ''' <summary>
    ''' Updates the two quantities of the existing group named by chiavegruppoimballi. The group
    ''' code and row are not resent, which is why the group field is validated only on insert.
    ''' Parsing, the blank-means-0 rule and failure handling match InserisciGruppoImballi.
    ''' </summary>
    Private Sub ModificaGruppoImballi()
        Try
            'Quantita asseganta
            Dim QuantitaAssegnata As Decimal = 0
            If (Request("quantitaassegnata") & "").Trim <> "" Then
                QuantitaAssegnata = Decimal.Parse(Request("quantitaassegnata").Replace(",", "."), FormatoDecimali)
            End If

            'Quantita imballi (casse, pallet)
            Dim QuantitaImballi As Decimal = 0
            If (Request("quantitaimballi") & "").Trim <> "" Then
                QuantitaImballi = Decimal.Parse(Request("quantitaimballi").Replace(",", "."), FormatoDecimali)
            End If

            If Not FunzioniFattureProforma.ModificaGruppoImballiRigaFattura(CInt(Request("chiavegruppoimballi")), QuantitaAssegnata, QuantitaImballi, True, True) Then
                Throw New Exception("er_ModificaGruppoImballiRigaFattura")
            End If

            'Ricarico le window con qualche test per vedere che tutto sia andato OK
            Call RicaricaWindowImballiRiga()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'Ricarico le window con il form di inserimento svuotato non avendo mandato a buon fine la modifica 
            Call RicaricaWindowImballiRiga()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the group named by chiavegruppoimballi. The reload runs in both branches, so after a
    ''' failed delete the refreshed window still lists the group.
    ''' </summary>
    Private Sub EliminaGruppoImballi()
        Try
            If Not FunzioniFattureProforma.EliminaGruppoImballiRigaFattura(CInt(Request("chiavegruppoimballi")), True, True) Then
                Throw New Exception("er_EliminaGruppoImballiRigaFattura")
            End If

            Call RicaricaWindowImballiRiga()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Call RicaricaWindowImballiRiga()
        End Try
    End Sub

    ''' <summary>
    ''' Emits a SCRIPT element that first deactivates the action and function key lists of the
    ''' packaging window. It then has AjaxExecute POST azione=gestisciimballi for the same
    ''' chiaveriga and place the response in the element named by the container2 request value. Only
    ''' app, page and chiaveriga are carried over, so other parameters of the current request do not
    ''' reach the reload.
    ''' </summary>
    Private Sub RicaricaWindowImballiRiga()
        Try
            'Ricarico la window imballi della riga
            Dim Scriptblock As New HtmlGenericControl("SCRIPT")
            ' Each request value is URL-escaped before being joined. A missing value becomes an
            ' empty parameter; for example, no chiaveriga gives a trailing 'chiaveriga='.
            Dim UrlControl As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            UrlControl &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            UrlControl &= "&azione=gestisciimballi"
            UrlControl &= "&chiaveriga=" & Uri.EscapeDataString(Request("chiaveriga") & "")
            GeneraUrl(UrlControl, False, False, True)
            ' Both values are inserted into single-quoted JavaScript literals: "container2" is
            ' JavaScript-encoded, the URL goes as it is, where its GeneraUrl fragments run.
            Scriptblock.InnerHtml = "DeActivateActionKeyList('windowimballiriga');DeActivateFunctionKeyList('toolwindowimballiriga');AjaxExecute('" & UrlControl & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowimballiriga');"
            ' Adding the block to this control's Controls collection is what makes it part of the
            ' rendered output.
            Me.Controls.Add(Scriptblock)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region " Gestione Window Componente imballi "

    ''' <summary>
    ''' Crea la window relativa al componente imballo
    ''' </summary>
    Private Sub GeneraWindowComponenteImballo()
        Try
            'Generazione della window
            Dim Window As New WebWindow.WebWindow(Login, "windowcomponenteimballo", True, Me.ClientID & "_Container4")
            If Language.ContainsKey("gruppoimballi") Then
                Window.Title = Language("gruppoimballi")
            Else
                Window.Title = "gruppoimballi"
            End If
            Window.Width = 720
            Window.Height = 300
            Call GeneraWindowComponenteImballo_Tabella(Window)
            ' Closing deactivates the two keyboard lists created below. Their IDs,
            ' windowcomponenteimballo and toolwindowcomponenteimballo, must stay identical to
            ' those given to the KeyboardManager instances and used in the confirm button's
            ' onclick.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowcomponenteimballo');DeActivateFunctionKeyList('toolwindowcomponenteimballo');"
            Me.Controls.Add(Window)
            'Generazione ActionKeyList della Window 
            Dim ActionKeyList As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowcomponenteimballo")
            Me.Controls.Add(ActionKeyList)
            'Generazione FunctionKeyList della Window 
            Dim FunctionKeyList As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowcomponenteimballo")
            Me.Controls.Add(FunctionKeyList)

            'Generazione div per il popup ricerca componente imballo
            Dim DivAccount As New HtmlGenericControl("DIV")
            DivAccount.ID = "Container6"
            Me.Controls.Add(DivAccount)

            'Generazione div (vuoto)
            DivAccount = New HtmlGenericControl("DIV")
            DivAccount.ID = "Container7"
            Me.Controls.Add(DivAccount)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Crea la tabella dentro la window componente imballo
    ''' </summary>
    Private Sub GeneraWindowComponenteImballo_Tabella(ByRef Window As WebWindow.WebWindow)
        ' Builds a six-column form: spacer, component, a row with quantity plus discharge and type
        ' dropdowns, spacer, and the confirm button. One ODBC connection serves the whole build
        ' and is closed on both the success and error paths.
        Dim DbConn As New OdbcConnection

        Try
            DbConn.ConnectionString = Login.DBAziendaString
            DbConn.Open()

            'Se è una modifica recupero i valori da settare
            Dim Componente As FunzioniFattureProforma.ImballoRigaFattura
            ' In edit mode the existing component is loaded first. A key of zero or less throws
            ' before any content is added, so the window then shows only its title, with no header
            ' or form. Componente is read later only under this same azione test, so in insert
            ' mode it is never used.
            If (Request("azione") & "").Trim = "modificacomponenteimballo" Then
                Componente = FunzioniFattureProforma.RecuperaComponenteImballoRigaFattura(DbConn, CInt(Request("chiavecomponenteimballo")))
                If Componente.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaComponenteImballoRigaFattura")
                End If
            End If

            'Intestazione
            GeneraWindowComponenteImballo_Tabella_Intestazione(Window)

            Dim TableImballi As New Table
            TableImballi.CssClass = "InTable"
            TableImballi.Width = Unit.Percentage(100)
            TableImballi.CellPadding = 3
            TableImballi.CellSpacing = 3

            'Aggiunta Spazio 
            Dim Row1 As New TableRow
            Dim Cell1 As New TableCell
            ' Spacer and button rows span all six columns of the widest row (three label/input
            ' pairs).
            Cell1.ColumnSpan = 6
            Cell1.Text = "&nbsp;"
            Row1.Cells.Add(Cell1)
            TableImballi.Rows.Add(Row1)

            'Aggiunta Componente Imballo
            Row1 = New TableRow
            Cell1 = New TableCell
            If Language.ContainsKey("componente") Then
                Cell1.Text = Language("componente")
            Else
                Cell1.Text = "componente"
            End If
            Row1.Cells.Add(Cell1)
            Cell1 = New TableCell
            ' Together with the label cell, a span of 5 fills the same six columns.
            Cell1.ColumnSpan = 5
            ' In edit mode the component cannot be changed and is shown as 'code - description',
            ' with the description looked up in an_prod by CODICE over the open connection. In
            ' insert mode a search popup is offered instead, and the confirm URL reads its hidden
            ' field ClientID_RicercaComponenteImballo_Hidden.
            If (Request("azione") & "").Trim = "modificacomponenteimballo" Then
                Cell1.Text = Componente.CodiceComponente & " - " & Utility.GetCodeValue(DbConn, "an_prod", Componente.CodiceComponente, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            Else
                'Valore componente
                Dim RicercaComponente As New PopUpRicerca.PopupRicerca(Login, "RicercaComponenteImballo", "an_prod", Me.ClientID & "_Container6", Login.DBAziendaString, Application)
                RicercaComponente.Width = Unit.Percentage(90)
                Cell1.Controls.Add(RicercaComponente)
            End If
            Row1.Cells.Add(Cell1)

            TableImballi.Rows.Add(Row1)

            Row1 = New TableRow
            Cell1 = New TableCell
            Cell1.Width = Unit.Pixel(120)
            If Language.ContainsKey("qtaimballi") Then
                Cell1.Text = Language("qtaimballi")
            Else
                Cell1.Text = "qtaimballi"
            End If
            Row1.Cells.Add(Cell1)
            Cell1 = New TableCell
            Cell1.Width = Unit.Pixel(120)
            Dim TextQuantitaImballi As New TextBox
            ' This ID must match the ClientID_TextQuantitaImballi lookup in the confirm URL;
            ' renaming one without the other breaks the read of the quantity on click.
            TextQuantitaImballi.ID = "TextQuantitaImballi"
            TextQuantitaImballi.CssClass = "InputWhiteRight"

            If Request("azione") & "" = "modificacomponenteimballo" Then
                ' The quantity is shown in full, in the same decimal format used to read it back.
                TextQuantitaImballi.Text = Componente.QuantitaImballi.ToString(FormatoDecimali)
            End If

            Cell1.Controls.Add(TextQuantitaImballi)
            Row1.Cells.Add(Cell1)

            'Imballo -> Gestione vuoti -> Scarico componente
            Cell1 = New TableCell
            Cell1.Width = Unit.Pixel(120)
            Cell1.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("scarico") Then
                Cell1.Text = Language("scarico")
            Else
                Cell1.Text = "scarico"
            End If
            If Language.ContainsKey("descscaricocomponente") Then
                Cell1.ToolTip = Language("descscaricocomponente")
            Else
                Cell1.ToolTip = "descscaricocomponente"
            End If
            Row1.Cells.Add(Cell1)
            Cell1 = New TableCell
            Cell1.Width = Unit.Pixel(120)
            ' Discharge-mode dropdown. InserisciComponenteImballo maps the letters N, S and V back
            ' to ModalitaScaricoComponenteGruppoImballi, so any new option needs a matching Case
            ' there.
            Dim DropDownListScaricoComponente As New DropDownList()
            DropDownListScaricoComponente.ID = "DropScarico"
            DropDownListScaricoComponente.CssClass = "InputWhite"
            DropDownListScaricoComponente.Width = Unit.Percentage(90)

            Dim ListItemScaricoComponenteNonGestito As New ListItem
            ListItemScaricoComponenteNonGestito.Value = "N"
            If Language.ContainsKey("nongestito") Then
                ListItemScaricoComponenteNonGestito.Text = Language("nongestito")
            Else
                ListItemScaricoComponenteNonGestito.Text = "nongestito"
            End If
            DropDownListScaricoComponente.Items.Add(ListItemScaricoComponenteNonGestito)

            Dim ListItemScaricoComponenteSpedizione As New ListItem
            ListItemScaricoComponenteSpedizione.Value = "S"
            If Language.ContainsKey("spedizione") Then
                ListItemScaricoComponenteSpedizione.Text = Language("spedizione")
            Else
                ListItemScaricoComponenteSpedizione.Text = "spedizione"
            End If
            If Language.ContainsKey("descscaricospedizione") Then
                ListItemScaricoComponenteSpedizione.Attributes.Add("title", Language("descscaricospedizione"))
            Else
                ListItemScaricoComponenteSpedizione.Attributes.Add("title", "descscaricospedizione")
            End If
            DropDownListScaricoComponente.Items.Add(ListItemScaricoComponenteSpedizione)

            Dim ListItemScaricoComponenteVersamento As New ListItem
            ListItemScaricoComponenteVersamento.Value = "V"
            If Language.ContainsKey("versamento") Then
                ListItemScaricoComponenteVersamento.Text = Language("versamento")
            Else
                ListItemScaricoComponenteVersamento.Text = "versamento"
            End If
            If Language.ContainsKey("descscaricoversamento") Then
                ListItemScaricoComponenteVersamento.Attributes.Add("title", Language("descscaricoversamento"))
            Else
                ListItemScaricoComponenteVersamento.Attributes.Add("title", "descscaricoversamento")
            End If

            DropDownListScaricoComponente.Items.Add(ListItemScaricoComponenteVersamento)

            Dim ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
            ' Edit mode selects the stored mode. A stored value outside the three cases leaves the
            ' first item, N, selected. New components start on S.
            If Request("azione") & "" = "modificacomponenteimballo" Then
                ScaricoComponente = Componente.ScaricoComponente
                Select Case ScaricoComponente
                    Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                        DropDownListScaricoComponente.SelectedValue = "N"
                    Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                        DropDownListScaricoComponente.SelectedValue = "S"
                    Case FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
                        DropDownListScaricoComponente.SelectedValue = "V"
                End Select
            Else
                DropDownListScaricoComponente.SelectedValue = "S"
            End If
            Cell1.Controls.Add(DropDownListScaricoComponente)
            Row1.Cells.Add(Cell1)

            'Imballo -> Gestione vuoti -> Tipo componente
            Cell1 = New TableCell
            Cell1.Width = Unit.Pixel(120)
            Cell1.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("tipocomp") Then
                Cell1.Text = Language("tipocomp")
            Else
                Cell1.Text = "tipocomp"
            End If
            If Language.ContainsKey("tipocomponente") Then
                Cell1.ToolTip = Language("tipocomponente")
            Else
                Cell1.ToolTip = "tipocomponente"
            End If
            Row1.Cells.Add(Cell1)

            Cell1 = New TableCell
            Cell1.Width = Unit.Pixel(120)

            Dim DropDownListTipoComponente As New DropDownList()
            DropDownListTipoComponente.ID = "DropTipoComponente"
            DropDownListTipoComponente.CssClass = "InputWhite"
            DropDownListTipoComponente.Width = Unit.Percentage(90)

            Dim ListItemTipoComponenteNonGestito As New ListItem
            ListItemTipoComponenteNonGestito.Value = "N"
            If Language.ContainsKey("nongestito") Then
                ListItemTipoComponenteNonGestito.Text = Language("nongestito")
            Else
                ListItemTipoComponenteNonGestito.Text = "nongestito"
            End If
            DropDownListTipoComponente.Items.Add(ListItemTipoComponenteNonGestito)

            Dim ListItemTipoComponenteEsterno As New ListItem
            ListItemTipoComponenteEsterno.Value = "E"
            If Language.ContainsKey("esterno") Then
                ListItemTipoComponenteEsterno.Text = Language("esterno")
            Else
                ListItemTipoComponenteEsterno.Text = "esterno"
            End If
            If Language.ContainsKey("desccomponenteesterno") Then
                ListItemTipoComponenteEsterno.Attributes.Add("title", Language("desccomponenteesterno"))
            Else
                ListItemTipoComponenteEsterno.Attributes.Add("title", "desccomponenteesterno")
            End If
            DropDownListTipoComponente.Items.Add(ListItemTipoComponenteEsterno)

            Dim ListItemTipoComponenteInterno As New ListItem
            ListItemTipoComponenteInterno.Value = "I"
            If Language.ContainsKey("interno") Then
                ListItemTipoComponenteInterno.Text = Language("interno")
            Else
                ListItemTipoComponenteInterno.Text = "interno"
            End If
            If Language.ContainsKey("desccomponenteinterno") Then
                ListItemTipoComponenteInterno.Attributes.Add("title", Language("desccomponenteinterno"))
            Else
                ListItemTipoComponenteInterno.Attributes.Add("title", "desccomponenteinterno")
            End If
            DropDownListTipoComponente.Items.Add(ListItemTipoComponenteInterno)

            Dim TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
            If Request("azione") & "" = "modificacomponenteimballo" Then

                TipoComponente = Componente.TipoComponente
                Select Case TipoComponente
                    Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Nessuna
                        DropDownListTipoComponente.SelectedValue = "N"
                    Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                        DropDownListTipoComponente.SelectedValue = "E"
                    Case FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
                        DropDownListTipoComponente.SelectedValue = "I"
                End Select
            Else
                DropDownListTipoComponente.SelectedValue = "N"
            End If
            Cell1.Controls.Add(DropDownListTipoComponente)
            Row1.Cells.Add(Cell1)

            TableImballi.Rows.Add(Row1)

            'Aggiunta Spazio
            Row1 = New TableRow
            Cell1 = New TableCell
            Cell1.ColumnSpan = 6
            Cell1.Text = "&nbsp;"
            Row1.Cells.Add(Cell1)
            TableImballi.Rows.Add(Row1)


            'Aggiunta Button
            Row1 = New TableRow
            Cell1 = New TableCell
            Cell1.ColumnSpan = 6
            Cell1.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonImballo As New HtmlControls.HtmlInputButton
            ButtonImballo.ID = "ButtonConferma"
            ButtonImballo.Attributes.Add("class", "ButtonBlue")

            ' The confirm URL repeats azione, so the post carries the same insert or edit action,
            ' and it adds confermato=true. It also carries the row, component and group keys, each
            ' URL-escaped at render time.
            Dim UrlControl As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            UrlControl &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            UrlControl &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            UrlControl &= "&confermato=true"
            UrlControl &= "&chiaveriga=" & Uri.EscapeDataString(Request("chiaveriga") & "")
            UrlControl &= "&chiavecomponenteimballo=" & Uri.EscapeDataString(Request("chiavecomponenteimballo") & "")
            UrlControl &= "&chiavegruppoimballi=" & Uri.EscapeDataString(Request("chiavegruppoimballi") & "")

            'faccio l'encoding dei paramentri passati perchØ potrebbero esserci caratteri speciali
            If (Request("azione") & "").Trim = "inseriscicomponenteimballo" Then
                ' Each fragment opens with a quote and a plus, which closes the single-quoted
                ' JavaScript string the URL sits in inside onclick. Each value is therefore read
                ' from its control and URI-encoded at click time rather than at render time. The
                ' component code is sent only on insert, where the search popup exists.
                UrlControl &= "&componenteimballo='+encodeURIComponent($('" & Me.ClientID & "_RicercaComponenteImballo_Hidden').value)+'"
            End If
            UrlControl &= "&quantitacomponente='+encodeURIComponent($('" & Me.ClientID & "_TextQuantitaImballi').value)+'"
            UrlControl &= "&scarico='+ encodeURIComponent($('" & Me.ClientID & "_DropScarico').value) +'"
            UrlControl &= "&tipocomponente='+ encodeURIComponent($('" & Me.ClientID & "_DropTipoComponente').value) +'"
            GeneraUrl(UrlControl, False, False, True)
            If Language.ContainsKey("conferma") Then
                ButtonImballo.Value = Language("conferma")
            Else
                ButtonImballo.Value = "conferma"
            End If
            ' On click, the window's keyboard lists are deactivated and the form POSTs into
            ' ClientID_Container4, the element this window lives in.
            ButtonImballo.Attributes.Add("onclick", "DeActivateActionKeyList('windowcomponenteimballo');DeActivateFunctionKeyList('toolwindowcomponenteimballo');AjaxExecute('" & UrlControl & "','" & Me.ClientID & "_Container4','POST','windowcomponenteimballo');")
            Cell1.Controls.Add(ButtonImballo)
            Row1.Cells.Add(Cell1)

            TableImballi.Rows.Add(Row1)

            Window.Controls.Add(TableImballi)

            ' Closed here on success; the Finally block covers paths where an exception skipped
            ' this line, checking State first.
            DbConn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbConn.State <> ConnectionState.Closed Then
                DbConn.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Puts the same header as the packaging-group window, including the spiegazionegruppoimballi
    ''' text, into the component window. Errors are logged and the header is omitted.
    ''' </summary>
    Private Sub GeneraWindowComponenteImballo_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim TableInt As New Table
            TableInt.CssClass = "WhiteTable"
            TableInt.Width = Unit.Percentage(100)
            TableInt.CellPadding = 3
            TableInt.CellSpacing = 3

            Dim Row1 As New TableRow
            Dim Cell1 As New TableCell
            Cell1.Width = Unit.Pixel(80)

            Dim DivIcon As New HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("Class", "IconDiv Scatolone")
            Cell1.Controls.Add(DivIcon)
            Row1.Cells.Add(Cell1)

            Cell1 = New TableCell
            Cell1.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionegruppoimballi") Then
                Cell1.Text = Language("spiegazionegruppoimballi")
            Else
                Cell1.Text = "spiegazionegruppoimballi"
            End If
            Row1.Cells.Add(Cell1)

            TableInt.Rows.Add(Row1)

            Window.Controls.Add(TableInt)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    'codice errore se esiste, altrimenti stringa vuota
    Private Function ControllaDatiComponenteImballo() As String
        ' Mirrors ControllaDatiGruppoImballi for components. The component code is required only
        ' on insert, since the edit form does not send it, and the quantity is always required. It
        ' returns the first missing field's 'at_' code, or an empty string when both are present.
        Try
            'Controllo campi obbligatori
            If (Request("azione") & "").Trim = "inseriscicomponenteimballo" Then
                'Componente imballo
                If (Request("componenteimballo") & "").Trim = "" Then
                    Return "at_componenteimballo"
                End If
            End If
            'Quantita componente
            If (Request("quantitacomponente") & "").Trim = "" Then
                Return "at_quantitacomponente"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiGruppoImballi"
        End Try
    End Function

    ''' <summary>
    ''' Inserts a component into the group named by chiavegruppoimballi, using the values sent by
    ''' the component form's confirm button. Success and failure both end in a reload of the row's
    ''' packaging window.
    ''' </summary>
    Private Sub InserisciComponenteImballo()
        Try
            'Componente imballi
            Dim QuantitaComponente As Decimal = 0
            If (Request("quantitacomponente") & "").Trim <> "" Then
                ' Unlike the group quantities, this value is parsed as a Double after the
                ' comma-to-dot swap and then converted to Decimal. A blank field gives 0.
                QuantitaComponente = New Decimal(Double.Parse(Request("quantitacomponente").Replace(",", "."), FormatoDecimali))
            End If
            ' Any scarico value other than N, S or V keeps the NonGestito default set in this
            ' declaration.
            Dim ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            Select Case Request("scarico") & ""
                Case "N"
                    ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case "S"
                    ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "V"
                    ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento
            End Select

            Dim TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
            Select Case Request("tipocomponente") & ""
                Case "N"
                    TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Nessuna
                Case "E"
                    TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno
                Case "I"
                    TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno
            End Select

            ' A missing componenteimballo is passed as an empty string rather than Nothing. A
            ' False result is turned into an exception, so it follows the logged reload path.
            If Not FunzioniFattureProforma.InserisciComponenteImballoRigaFattura(CInt(Request("chiavegruppoimballi")), _
                                                                     Request("componenteimballo") & "", _
                                                                     QuantitaComponente, ScaricoComponente, TipoComponente) Then
                Throw New Exception("er_InserisciComponenteImballoRigaFattura")
            End If

            'Ricarico le window con qualche test per vedere che tutto sia andato OK
            Call RicaricaWindowImballiRiga()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'Ricarico le window con il form di inserimento svuotato non avendo mandato a buon fine la modifica 
            Call RicaricaWindowImballiRiga()
        End Try
    End Sub


#End Region

End Class
