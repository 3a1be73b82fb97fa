' Builds the Ajax window that previews and creates pick lists from production programmes, then
' creates those lists in the database. The title strip, column header and body table are built by
' separate methods, and the toolbar method builds the confirm and back buttons. The checkboxes in
' the body carry "orderKey-productCode" tokens that the confirm button reads in the browser and
' posts back as prodotti and escludiprod. ControllaDatiCreaListaPrelievo validates a request by
' its confermato value, CreaListaDaProgrammiProd creates the lists in one transaction, and on
' success a question window offers to open the new list. State between round trips travels only in
' the request parameters echoed into each generated URL.
Imports PWKernel.FunzioniAllestSatelliti
Imports PWKernel.FunzioniBarcode
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniLavorazione
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniPDC
Imports PWKernel.FunzioniPiano
Imports PWKernel.FunzioniPrenotazioneComponenti
Imports PWKernel.FunzioniSequenziamento
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Math
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports WebWindow.QuestionWindow
Imports WebWindow.PWWindow
Imports ControlliGrafici.ToolBar
Imports ControlliGrafici.KeyboardManager
Imports ControlliGrafici.DropDownList
Imports ControlliGrafici.Table

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region

#Region "FunzioniComuni"
#Region "WindowAnteprimaListaPrelievo"
    ''' <summary>
    ''' Appending "" turns Nothing into an empty string before encoding, and the encoding escapes
    ''' quotes and backslashes so the value can sit inside the single-quoted JavaScript literals
    ''' built below.
    ''' </summary>
    Private Function JsText(ByVal valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(valore & "")
    End Function

    ''' <summary>
    ''' Builds the window toolbar: a confirm button (F5) only when there are products to show, and a
    ''' back-to-selection button (F10) in every case, each posting through AjaxExecute into the
    ''' container named by container2.
    ''' </summary>
    Private Sub GeneraWindowAnteprimaListaPrelievo_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow, ByVal HashProdotti As Dictionary(Of Integer, Hashtable))
        Try

            Dim ToolbarList As New ControlliGrafici.ToolBar(Login, "toolwindowanteprimalistaprelievo", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Dim Funzione As String = ""
            Dim UrlOperation As String = ""

            ' With an empty product dictionary nothing could be confirmed, so only the back button
            ' is added.
            If HashProdotti.Count > 0 Then
                'genero la funzione di conferma
                UrlOperation = "app=" & JsText(Request("app"))
                UrlOperation += "&page=" & JsText(Request("page"))
                UrlOperation += "&azione=" & JsText(Request("azione"))
                ' The URL is the body of a single-quoted JavaScript literal in AjaxExecute('...').
                ' Each "'+ ... +'" closes the literal, appends a value computed in the browser,
                ' and reopens it. Request values are JavaScript-encoded before they are embedded
                ' (the program keys are a comma-separated list, the plant a code).
                UrlOperation += "&programmi='+ encodeURIComponent('" & JsText(Request("programmi")) & "')+'"
                ' The table ID passed to CheckedDataToString must equal the ClientID-prefixed ID
                ' of the body table built by GeneraWindowAnteprimaListaPrelievo_Tabella_Body, and
                ' 'prodotti' must match the checkbox attribute set there; renaming either side
                ' leaves the posted selection empty.
                UrlOperation += "&prodotti='+ encodeURIComponent(CheckedDataToString('" & ClientID & "_TableAnteprimaListaPrelievo','prodotti')) + '"
                ' The unchecked tokens are posted as escludiprod, which both the validation and
                ' the creation pass on to exclude those products, and which the body uses to keep
                ' them unchecked when the preview is rebuilt.
                UrlOperation += "&escludiprod='+ encodeURIComponent(UnCheckedDataToString('" & ClientID & "_TableAnteprimaListaPrelievo','prodotti')) + '"
                UrlOperation += "&cercaimpianto='+ encodeURIComponent('" & JsText(Request("cercaimpianto")) & "')+'"
                ' Week and day are filtered through Utility.ValidateString with the Number match
                ' type instead of JsText before being placed in the literal.
                UrlOperation += "&cercasettimana='+ encodeURIComponent('" & Utility.ValidateString(Request("cercasettimana") & "", TelnoVan.TelnoVan.MatchType.Number) & "')+'"
                UrlOperation += "&cercagiorno='+ encodeURIComponent('" & Utility.ValidateString(Request("cercagiorno") & "", TelnoVan.TelnoVan.MatchType.Number) & "')+'"
                UrlOperation += "&raggruppalista='+ encodeURIComponent('" & JsText(Request("raggruppalista")) & "')+'"
                If MOSTRA_COMMESSA Then UrlOperation += "&filtrocommessa='+ encodeURIComponent('" & JsText(Request("filtrocommessa")) & "')+'"
                GeneraUrl(UrlOperation, True, True, False)

                'funzione di conferma
                If Language.ContainsKey("conferma") Then Funzione = Language("conferma") Else Funzione = "conferma"
                ' confermato=true is what makes ControllaDatiCreaListaPrelievo take its "true"
                ' branch, with the product check and the list coexistence check.
                UrlOperation += "&confermato=true"
                ' Before posting, the window's action and function key lists are deactivated so
                ' the keyboard shortcuts do not fire again while the request is running.
                ToolbarList.AddButton("DeActivateActionKeyList('windowanteprimalistaprelievo');DeActivateFunctionKeyList('toolwindowanteprimalistaprelievo');AjaxExecute('" & UrlOperation & "','" & JsText(Request("container2")) & "','POST','windowanteprimalistaprelievo');", "ButtonTick", Funzione, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)
            End If

            ' The back URL carries only the search filters and grouping flag, not programmi,
            ' prodotti or escludiprod, so the selection page reopens with the same filters but no
            ' carried-over selection.
            UrlOperation = "app=" & JsText(Request("app"))
            UrlOperation += "&page=" & JsText(Request("page"))
            UrlOperation += "&azione=" & JsText(Request("azione"))
            UrlOperation += "&cercaimpianto='+ encodeURIComponent('" & JsText(Request("cercaimpianto")) & "')+'"
            UrlOperation += "&cercasettimana='+ encodeURIComponent('" & Utility.ValidateString(Request("cercasettimana") & "", TelnoVan.TelnoVan.MatchType.Number) & "')+'"
            UrlOperation += "&cercagiorno='+ encodeURIComponent('" & Utility.ValidateString(Request("cercagiorno") & "", TelnoVan.TelnoVan.MatchType.Number) & "')+'"
            UrlOperation += "&raggruppalista='+ encodeURIComponent('" & JsText(Request("raggruppalista")) & "')+'"
            If MOSTRA_COMMESSA Then UrlOperation += "&filtrocommessa='+ encodeURIComponent('" & JsText(Request("filtrocommessa")) & "')+'"
            GeneraUrl(UrlOperation, True, True, False)

            If Language.ContainsKey("tornaaselezione") Then Funzione = Language("tornaaselezione") Else Funzione = "tornaaselezione"
            ToolbarList.AddButton("DeActivateActionKeyList('windowanteprimalistaprelievo');DeActivateFunctionKeyList('toolwindowanteprimalistaprelievo');AjaxExecute('" & UrlOperation & "','" & JsText(Request("container2")) & "','POST','windowanteprimalistaprelievo');", "ButtonDesktop", Funzione, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F10Key, Nothing)
            Window.Controls.Add(ToolbarList)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the title strip: a 60-pixel icon cell and a cell with the localized title, falling back
    ''' to the dictionary key when the language has no entry.
    ''' </summary>
    Private Sub GeneraWindowAnteprimaListaPrelievo_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Dim Header As Table
        Dim RowHeader As TableRow
        Dim CellHeader As TableCell

        Try
            Header = New Table
            Header.CssClass = "WhiteTable"
            Header.Width = Unit.Percentage(100)
            Header.CellPadding = 3
            Header.CellSpacing = 3

            RowHeader = New TableRow
            ' cella icona
            CellHeader = New TableCell
            CellHeader.Width = Unit.Pixel(60)
            Dim iconContainer As New HtmlGenericControl("DIV")
            iconContainer.Attributes.Add("Class", "IconDiv Scatolone")
            CellHeader.Controls.Add(iconContainer)
            RowHeader.Cells.Add(CellHeader)
            ' cella titolo
            CellHeader = New TableCell
            CellHeader.CssClass = "BlueCell"
            If Language.ContainsKey("anteprimalistaprelievo") Then
                CellHeader.Text = Language("anteprimalistaprelievo")
            Else
                CellHeader.Text = "anteprimalistaprelievo"
            End If
            RowHeader.Cells.Add(CellHeader)
            Header.Rows.Add(RowHeader)

            Window.Controls.Add(Header)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the column header grid. The widths 55/5/15/15/10 add up to 100% and match the body
    ''' cells one by one, so a column added here must be added there with the widths rebalanced.
    ''' Returns Nothing on an exception, which callers must handle.
    ''' </summary>
    Private Function GeneraWindowAnteprimaListaPrelievo_Tabella_Header() As Table
        Dim Header As Table

        Try
            Dim CellHeader As TableHeaderCell
            Dim RowHeader As TableRow

            Header = New Table
            Header.CssClass = "CoolGrid"
            Header.Width = Unit.Percentage(100)
            Header.CellPadding = 0
            Header.CellSpacing = 0

            'riga di intestazione
            RowHeader = New TableRow
            RowHeader.CssClass = "HeaderRow"
            CellHeader = New TableHeaderCell
            CellHeader.CssClass = "BlueCell"
            CellHeader.Width = Unit.Percentage(55)
            If Language.ContainsKey("prodotto") Then CellHeader.Text = Language("prodotto") Else CellHeader.Text = "prodotto"
            RowHeader.Cells.Add(CellHeader)

            CellHeader = New TableHeaderCell
            CellHeader.CssClass = "BlueCell"
            CellHeader.Width = Unit.Percentage(5)
            If Language.ContainsKey("um") Then CellHeader.Text = Language("um") Else CellHeader.Text = "um"
            RowHeader.Cells.Add(CellHeader)

            CellHeader = New TableHeaderCell
            CellHeader.CssClass = "BlueCell"
            CellHeader.Width = Unit.Percentage(15)
            If Language.ContainsKey("quantita") Then CellHeader.Text = Language("quantita") Else CellHeader.Text = "quantita"
            RowHeader.Cells.Add(CellHeader)

            CellHeader = New TableHeaderCell
            CellHeader.CssClass = "BlueCell"
            CellHeader.Width = Unit.Percentage(15)
            If Language.ContainsKey("magazzino") Then CellHeader.Text = Language("magazzino") Else CellHeader.Text = "magazzino"
            RowHeader.Cells.Add(CellHeader)

            CellHeader = New TableHeaderCell
            CellHeader.CssClass = "BlueCell"
            CellHeader.Width = Unit.Percentage(10)
            Dim ButtonHeader As New HtmlInputButton
            With ButtonHeader
                ' Select-all and select-none act on every checkbox whose Group is "prodotti"
                ' inside container2, the group name the body gives each row checkbox.
                .Attributes.Add("onclick", "CheckboxSelection(true,'" & JsText(Request("container2")) & "','prodotti','EQU');")
                .Attributes.Add("class", "ButtonCheck")
            End With
            CellHeader.Controls.Add(ButtonHeader)
            ButtonHeader = New HtmlInputButton
            With ButtonHeader
                .Attributes.Add("onclick", "CheckboxSelection(false,'" & JsText(Request("container2")) & "','prodotti','EQU');")
                .Attributes.Add("class", "ButtonUncheck")
            End With
            CellHeader.Controls.Add(ButtonHeader)
            RowHeader.Cells.Add(CellHeader)

            Header.Rows.Add(RowHeader)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Header = Nothing
        End Try

        Return Header
    End Function


    ''' <summary>
    ''' Returns one row per ProdottoListaPrelievo found in the two nested Hashtables under each
    ''' dictionary entry. When grouping is on, each outer key is loaded as a production order and an
    ''' orange separator row with its number comes before its products. Any failure discards the
    ''' whole table and returns Nothing.
    ''' </summary>
    Private Function GeneraWindowAnteprimaListaPrelievo_Tabella_Body(ByRef DBData As OdbcConnection, ByVal HashProdotti As Dictionary(Of Integer, Hashtable), ByVal RaggruppaLista As Boolean) As Table
        Dim BodyTable As Table
        Try
            BodyTable = New Table
            BodyTable.ID = "TableAnteprimaListaPrelievo"
            BodyTable.CssClass = "CoolGridSmall"
            BodyTable.Width = Unit.Percentage(100)
            BodyTable.CellPadding = 0
            BodyTable.CellSpacing = 0

            Dim RowBody As TableRow
            Dim CellBody As TableCell
            Dim chkBox As HtmlInputCheckBox

            ' Caches warehouse descriptions by code so each distinct warehouse is read from
            ' an_magazzini once per render; for example, ten rows from the same warehouse cause
            ' one lookup and nine cache hits. Product descriptions are not cached and are looked
            ' up for every row.
            Dim hashMagdesc As New Hashtable
            For Each el As KeyValuePair(Of Integer, Hashtable) In HashProdotti

                ' Without grouping this object stays freshly constructed, so the key in each
                ' checkbox token comes from its default Chiave value.
                Dim OdpProd As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione

                If RaggruppaLista Then

                    ' recuper e controllo l'ordine di produzione
                    OdpProd = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, el.Key, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.No)
                    ' A non-positive key means the order was not found; throwing here sends
                    ' control to the catch, so the whole table becomes Nothing rather than showing
                    ' products without their order.
                    If OdpProd.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & el.Key)
                    End If

                    ' ** riga di separazione tra gli ordini
                    RowBody = New TableRow
                    RowBody.CssClass = "OrangeRow"
                    CellBody = New TableCell
                    CellBody.CssClass = "textTruncate"
                    ' Spans all five data columns so the separator row covers the full grid width.
                    CellBody.ColumnSpan = 5
                    CellBody.Text = (If(Language.ContainsKey("numeroordine"), Language("numeroordine"), "numeroordine") & ": " & OdpProd.NumeroOrdine)
                    CellBody.ToolTip = CellBody.Text
                    RowBody.Cells.Add(CellBody)
                    BodyTable.Rows.Add(RowBody)

                End If

                For Each el2 As DictionaryEntry In el.Value
                    For Each el3 As DictionaryEntry In DirectCast(el2.Value, Hashtable)
                        Dim pLP As PWKernel.FunzioniOrdiniProduzione.ProdottoListaPrelievo = CType(el3.Value, PWKernel.FunzioniOrdiniProduzione.ProdottoListaPrelievo)

                        ' creo la riga della tabella
                        RowBody = New TableRow
                        ' cella 'codice prodotto'
                        CellBody = New TableCell
                        CellBody.Width = Unit.Percentage(55)
                        CellBody.CssClass = "textTruncate"
                        CellBody.Text = pLP.CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", pLP.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                        CellBody.ToolTip = CellBody.Text
                        RowBody.Cells.Add(CellBody)

                        ' cella 'unita di misura'
                        CellBody = New TableCell
                        CellBody.Width = Unit.Percentage(5)
                        CellBody.HorizontalAlign = HorizontalAlign.Center
                        CellBody.Text = pLP.UM
                        RowBody.Cells.Add(CellBody)

                        ' cell 'quantita'
                        CellBody = New TableCell
                        CellBody.Width = Unit.Percentage(15)
                        CellBody.HorizontalAlign = HorizontalAlign.Right
                        ' Formatting with "N0" shows whole numbers with group separators for the
                        ' current culture; for example, 1234.6 shows as "1,235" under an en-US
                        ' culture.
                        CellBody.Text = Decimal.Parse(pLP.Quantita).ToString("N0")
                        RowBody.Cells.Add(CellBody)

                        ' cella 'magazzino'
                        CellBody = New TableCell
                        CellBody.Width = Unit.Percentage(15)
                        CellBody.CssClass = "textTruncate"
                        If hashMagdesc.ContainsKey(pLP.MagazzinoPrelievo) Then
                            CellBody.Text = pLP.MagazzinoPrelievo & " - " & hashMagdesc(pLP.MagazzinoPrelievo)
                        Else
                            Dim magdesc As String = (Utility.GetCodeValue(DBData, "an_magazzini", pLP.MagazzinoPrelievo, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").Trim()
                            CellBody.Text = pLP.MagazzinoPrelievo & " - " & magdesc
                            hashMagdesc.Add(pLP.MagazzinoPrelievo, magdesc)
                        End If

                        CellBody.ToolTip = CellBody.Text
                        RowBody.Cells.Add(CellBody)

                        ' cella 'check'
                        CellBody = New TableCell
                        CellBody.Width = Unit.Percentage(10)
                        CellBody.HorizontalAlign = HorizontalAlign.Center
                        chkBox = New HtmlInputCheckBox
                        ' The token "orderKey-productCode", for example "12-ABC", is what the
                        ' toolbar's browser functions collect and what escludiprod contains on a
                        ' later round trip.
                        chkBox.Attributes.Add("prodotti", OdpProd.Chiave & "-" & pLP.CodiceProdotto)
                        chkBox.Attributes.Add("Group", "prodotti")
                        'input utente
                        Dim escludiprod() As String = (Request("escludiprod") & "").Trim().Split(","c)
                        If Not escludiprod.Contains(OdpProd.Chiave & "-" & pLP.CodiceProdotto) Then
                            chkBox.Checked = True
                        End If
                        CellBody.Controls.Add(chkBox)
                        RowBody.Cells.Add(CellBody)

                        'aggiungo la riga alla tabella
                        BodyTable.Rows.Add(RowBody)

                    Next
                Next

            Next

            Return BodyTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns an empty string when the request may proceed, an "at_" key for a condition the user
    ''' must correct, or "er_ControllaDatiCreaListaPrelievo" on any exception. Only confermato
    ''' values "true" and "preview" are checked; any other value passes.
    ''' </summary>
    Private Function ControllaDatiCreaListaPrelievo() As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'lavoro solo sulle listepiu raggruppate per ordine

            Dim azioneInCorso As String = (Request("confermato") & "").Trim()
            Select Case azioneInCorso
                Case "true"
                    'primo controlo prodotti
                    If (Request("prodotti") & "").Trim() = "" Then
                        Return "at_prodotti"
                    End If

                    Dim ListChiaviOdp As New List(Of Integer)()
                    Dim listChiaveCommessa As New List(Of Integer)()
                    Dim RaggruppaLista As Boolean = False
                    ' TryParse leaves RaggruppaLista False when the parameter is missing or is not
                    ' a boolean text.
                    Boolean.TryParse(Request("raggruppalista"), RaggruppaLista)

                    ' The flag is parsed only when the parameter is present and non-blank;
                    ' Boolean.Parse throws on other text, and the catch turns that into the er_
                    ' result.
                    Dim DisabilitaControllolisteODPCommessa As Boolean = If(ListaParametri.ContainsKey("DISABILITACONTROLLOLISTE") AndAlso (ListaParametri("DISABILITACONTROLLOLISTE") & "").Trim() <> "", Boolean.Parse(ListaParametri("DISABILITACONTROLLOLISTE")), False)

                    If DisabilitaControllolisteODPCommessa Then DisabilitaControllolisteODPCommessa = ListaParametri("DISABILITACONTROLLOLISTE")

                    ' The product list is rebuilt on the server from the programme keys and the
                    ' exclusions, the same inputs the creation step uses, so the check covers what
                    ' would actually be created.
                    Dim hashListePrelievo As Dictionary(Of Integer, Hashtable) = FunzioniOrdiniProduzione.GeneraListaProdottiPerListaPrelievo(DBData, (Request("programmi") & "").Trim(), (Request("escludiprod") & "").Trim(), RaggruppaLista, DisabilitaControllolisteODPCommessa)

                    If hashListePrelievo Is Nothing Then
                        Throw New Exception("er_GeneraListaProdottiPerListaPrelievo_" & (Request("programmi") & "").Trim())
                    Else
                        For Each k As KeyValuePair(Of Integer, Hashtable) In hashListePrelievo
                            For Each ValoriPerChiave As DictionaryEntry In k.Value
                                For Each RowPerChiave As DictionaryEntry In ValoriPerChiave.Value
                                    Dim PLP As PWKernel.FunzioniOrdiniProduzione.ProdottoListaPrelievo = CType(RowPerChiave.Value, PWKernel.FunzioniOrdiniProduzione.ProdottoListaPrelievo)
                                    ' Each product carries its order keys as a comma-separated
                                    ' list, for example "5,7" adds 5 and 7. A blank or non-numeric
                                    ' element makes Integer.Parse throw, which ends in the er_
                                    ' result.
                                    ListChiaviOdp.AddRange(Array.ConvertAll(PLP.ListaChiaviDistinte.Split(","c), AddressOf Integer.Parse))
                                    ' Job detail keys are optional per product, so they are parsed
                                    ' only when present.
                                    If (PLP.ListaChiaviDettagliCommessa & "").Trim() <> "" Then
                                        listChiaveCommessa.AddRange(Array.ConvertAll(PLP.ListaChiaviDettagliCommessa.Split(","c), AddressOf Integer.Parse))
                                    End If
                                Next
                            Next
                        Next

                    End If

                    ' The same order or job detail can back several products, so duplicates are
                    ' removed before the coexistence check.
                    ListChiaviOdp = ListChiaviOdp.Distinct().ToList()
                    listChiaveCommessa = listChiaveCommessa.Distinct().ToList()

                    ' NessunDato is treated as an error and Bloccante as a user warning; OK and
                    ' any other value fall through to success.
                    Select Case FunzioniMagazzino.ControllaCoesistenzaListeODPCommessa(DBData, listChiaveCommessa, ListChiaviOdp)
                        Case stResult.NessunDato
                            Throw New Exception("er_ControllaCoesistenzaListeODPCommessa")
                        Case stResult.OK
                        Case stResult.Bloccante
                            Return "at_dettagliinaltreliste"
                    End Select

                    Exit Select

                Case "preview"
                    'primo controlo programmi
                    If (Request("programmi") & "").Trim() = "" Then
                        Return "at_programmi"
                    End If
                    Exit Select
            End Select

            ' The connection is closed on the success path; the Finally closes it as well when a
            ' Return or exception leaves it open.
            DBData.Close()
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiCreaListaPrelievo"
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates the pick lists inside a single transaction that is committed only after at least one
    ''' list has been created. On any failure it rolls back, calls
    ''' GeneraWindowAnteprimaListaPrelievo again, and then adds an error window for
    ''' er_CreaListaDaProgrammiProd.
    ''' </summary>
    Public Sub CreaListaDaProgrammiProd()
        Dim DBData As New OdbcConnection
        Dim transaction As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            transaction = DBData.BeginTransaction()

            Dim RaggruppaLista As Boolean = False
            Boolean.TryParse(Request("raggruppalista"), RaggruppaLista)

            Dim LanguageMagazzino As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneMagazzino\Dictionary"), "application")
            Dim ParametriMagazzino As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            'parametri
            If (Request("cercaimpianto") & "").Trim() = "" Then
                Throw New Exception("er_impianto")
            End If

            Dim ubicOrigine As String = ""
            Dim ubicDestinazione As String = ""

            Dim ListaMagazDefault As New PWKernel.FunzioniMagazzino.ListaMagazzinoDefault

            ' When CONFLISTPRELORDPROD names a default list configuration, it supplies the origin
            ' and destination locations and the destination warehouse; otherwise both locations
            ' stay empty and ListaMagazDefault keeps its freshly constructed values.
            If ParametriMagazzino.ContainsKey("CONFLISTPRELORDPROD") AndAlso (ParametriMagazzino("CONFLISTPRELORDPROD") & "").Trim() <> "" Then

                ListaMagazDefault = FunzioniMagazzino.RecuperaConfigurazioneListaDefault(DBData, transaction, ParametriMagazzino("CONFLISTPRELORDPROD"))
                If (ListaMagazDefault.Codice & "").Trim() = "" Then
                    Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ParametriMagazzino("CONFLISTPRELORDPROD"))
                End If
                ubicOrigine = ListaMagazDefault.UbicazioneOrigine
                ubicDestinazione = ListaMagazDefault.UbicazioneDestinazione
            End If


            ' The destination warehouse must exist, and a warehouse that manages locations also
            ' requires a destination location from the configuration.
            Dim MagazzinoDest As PWKernel.FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, transaction, ListaMagazDefault.MagazzinoDestinazione)
            If (MagazzinoDest.Codice & "").Trim() = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & ListaMagazDefault.MagazzinoDestinazione)
            ElseIf MagazzinoDest.Ubicazioni AndAlso ubicDestinazione = "" Then
                Throw New Exception("er_NoUbicazioneDestinazione_AllVen")
            End If

            ' controllo se vi sono dettagli in liste di impegno assegnate
            Dim DisabilitaControllolisteODPCommessa As Boolean = If(ListaParametri.ContainsKey("DISABILITACONTROLLOLISTE") AndAlso (ListaParametri("DISABILITACONTROLLOLISTE") & "").Trim() <> "", Boolean.Parse(ListaParametri("DISABILITACONTROLLOLISTE")), False)

            If DisabilitaControllolisteODPCommessa Then DisabilitaControllolisteODPCommessa = ListaParametri("DISABILITACONTROLLOLISTE")

            ' Returns the keys of the movement lists created; Nothing or an empty list is treated
            ' as failure, so the transaction is rolled back.
            Dim listaMovId As List(Of Integer) = FunzioniMagazzino.CreaListaMovimentazioneDaProgrammiProduzione(DBData, transaction, Request("programmi"), (Request("escludiprod") & "").Trim(), ubicOrigine, ubicDestinazione, RaggruppaLista, DisabilitaControllolisteODPCommessa, 0)
            If listaMovId Is Nothing OrElse listaMovId.Count <= 0 Then
                Throw New Exception("er_CreaListaMovimentazioneDaAllestimento_" & Request("programmi"))
            End If

            transaction.Commit()
            DBData.Close()

            ' A single created list passes its key, so the question window can open that list;
            ' several lists pass 0, which leaves chiavelista out of the URL. For example, [42]
            ' gives chiavelista=42, while [42, 43] gives no key.
            GeneraWindowRichiestaPassaggioAScheda_ListaMovimentazione(If(listaMovId.Count > 1, 0, listaMovId(0)))

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If transaction IsNot Nothing Then transaction.Rollback()
            ' GeneraWindowAnteprimaListaPrelievo runs before the error window is added, so the
            ' error window is added to Controls after anything that call adds.
            GeneraWindowAnteprimaListaPrelievo()
            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_CreaListaDaProgrammiProd", Request, "", "", "", "", "", ""))
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

#End Region

#Region "Window Richiesta passaggio a Scheda (Lista Movimentazione)"
    ''' <summary>
    ''' Asks whether to move to the card of the movement list. Yes posts azione
    ''' richiestapassaggioascheda with confermato=true into container2, adding chiavelista only for
    ''' a positive key.
    ''' </summary>
    Private Sub GeneraWindowRichiestaPassaggioAScheda_ListaMovimentazione(ByVal chiavelista As Integer)
        Try
            Dim Window As New WebWindow.QuestionWindow(Login, "windowrichiestapassaggioascheda")
            Window.Width = 300
            Window.Height = 100
            If Language.ContainsKey("richiestapassaggioascheda") Then Window.Title = Language("richiestapassaggioascheda") Else Window.Title = "richiestapassaggioascheda"
            If Language.ContainsKey("domandarichiestapassaggioascheda") Then Window.Message += Language("domandarichiestapassaggioascheda") Else Window.Message += "domandarichiestapassaggioascheda"

            Dim UrlYes As String = ""
            UrlYes = "app=" & JsText(Request("app"))
            UrlYes += "&page=" & JsText(Request("page"))
            UrlYes += "&azione=" & "richiestapassaggioascheda"
            If chiavelista > 0 Then
                ' The key is filtered as a number and URI-encoded in the browser before it joins
                ' the posted URL.
                UrlYes += "&chiavelista='+ encodeURIComponent('" & Utility.ValidateString(chiavelista & "", TelnoVan.TelnoVan.MatchType.Number) & "')+'"
            End If
            Window.ActionOnYes = "AjaxExecute('" & UrlYes & "&confermato=true','" & JsText(Request("container2")) & "','POST');"

            ' Only when the request came from scheduling does closing the window post annullasched
            ' for page 11 into container1; from elsewhere, closing does nothing extra.
            If Request("provenienza") = "schedulazione" Then
                UrlYes = "app=" & JsText(Request("app"))
                UrlYes += "&page=11"
                UrlYes += "&azione=" & "annullasched"
                UrlYes += "&confermato=true"
                GeneraUrl(UrlYes, False, True, False)
                Window.OnCloseWindow = "AjaxExecute('" & UrlYes & "','" & JsText(Request("container1")) & "','POST');"
            End If

            Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
#End Region


End Class
