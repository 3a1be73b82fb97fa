' Builds the pieces of a popup window in which the user splits additional component quantities of
' a production order across specific lots, and the script that continues the versaquantita action.
' The data table walks the order components and skips recovered ones. A component with
' traceability gets a stack of lot drop-down and quantity rows, with candidate lots taken from
' production withdrawals or, when there are none, from warehouse stock. Any other component gets a
' single quantity box. While building rows it appends JavaScript fragments to a url string, and
' the footer's confirm button posts that string with confermato=true. The quality-parameter,
' lot-header and warehouse dictionaries are filled in place, so callers can share them across
' calls.
#Region "Imports"
Imports System.IO.File
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Drawing

#End Region

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region

#Region "Query Aggiunte"
    ''' <summary>
    ''' Returns the component Table, typed as Object because no return type is declared. The url
    ''' argument must already sit inside a JavaScript single-quoted string: each appended fragment
    ''' closes the quote, concatenates element values read at click time, and reopens it. The
    ''' ObjMagazzino argument is overwritten whenever a warehouse lookup is needed.
    ''' </summary>
    Private Function GeneraWindowQuantitaAggiuntive_Tabella_Dati(ByRef DBData As OdbcConnection, ByVal ListaComponenti As ArrayList, ByVal ObjMagazzino As PWKernel.FunzioniMagazzino.Magazzino, ByVal MagazzinoTransitoProduz As String, ByRef HashCoqu As Dictionary(Of String, PWKernel.FunzioniProdotti.ParametriControlloQualita), ByRef HashLotti As Dictionary(Of Integer, PWKernel.FunzioniControlloQualita.TestataLotto), ByRef HashMagazzini As Dictionary(Of String, PWKernel.FunzioniMagazzino.Magazzino), ByRef url As String)

        ' This instance is replaced by TryGetValue or by the database lookup on every component,
        ' so its initial value is never used.
        Dim ParametriCoqu As New PWKernel.FunzioniProdotti.ParametriControlloQualita

        '' Creo la tabellla
        Dim ObjTable As New Table
        ObjTable.CssClass = "CoolGridSmall"
        ObjTable.Width = Unit.Percentage(100)
        ObjTable.CellPadding = 1
        ObjTable.CellSpacing = 0

        '' Incomincio ad analizzare i componenti 
        For Each item As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In ListaComponenti

            '' Se componente in recupero esco
            If item.Recupero Then Continue For

            ' Quality parameters are fetched from the database only the first time a product code
            ' appears, then served from HashCoqu for later components with the same code.
            If Not HashCoqu.TryGetValue(item.CodiceProdotto, ParametriCoqu) Then
                ParametriCoqu = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, item.CodiceProdotto)
                HashCoqu.Add(item.CodiceProdotto, ParametriCoqu)
            End If

            ' Traceable products get the lot-selection rows; all others fall to the Else branch
            ' with a single quantity box.
            If ParametriCoqu.Tracciabilita Then
                ' Keyed by lot header key, so a lot that appears in several withdrawals or stock
                ' lines yields one option only.
                Dim ListaLottiComponente As New Dictionary(Of Integer, PWKernel.FunzioniControlloQualita.TestataLotto)
                ' The option list always starts with a blank entry (value -1) and a localized
                ' fictitious entry (value 0), with the Language key itself shown when no
                ' translation exists. With 3 lots the list holds 5 items, which yields 5 rows
                ' below.
                Dim ListaItem As New List(Of ListItem)({New ListItem("", Convert.ToString(-1)), New ListItem(If(Language.ContainsKey("fittizio"), Language.Item("fittizio"), "fittizio"), Convert.ToString(0))})

                ' First source of lots: withdrawals destined to production for this order line
                ' from the production transit warehouse.
                Dim ListaPrelievi As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(DBData, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.Produzione, item.Chiave, MagazzinoTransitoProduz, 0)
                For Each Prelievo As PWKernel.FunzioniControlloQualita.Prelievo In ListaPrelievi
                    '' Controllo se ho già aggiunto questo lotto se non l'ho fatto lo aggiungo
                    If Not ListaLottiComponente.ContainsKey(Prelievo.ChiaveTestataLotto) Then
                        Dim ObjTestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Prelievo.ChiaveTestataLotto)
                        ' A header key that is zero or negative means the lot was not found, and
                        ' the exception aborts the whole table.
                        If Not ObjTestataLotto.Chiave > 0 Then Throw New Exception("er_RecuperaTestataLotto_" & Prelievo.ChiaveTestataLotto)

                        ' Another component may already have cached the same lot, so the check
                        ' avoids a duplicate-key exception from Add.
                        If Not HashLotti.ContainsKey(ObjTestataLotto.Chiave) Then
                            HashLotti.Add(ObjTestataLotto.Chiave, ObjTestataLotto)
                        End If

                        ' Adds the lot to this component's own list, which drives the drop-down
                        ' options and the K attributes below.
                        ListaLottiComponente.Add(Prelievo.ChiaveTestataLotto, ObjTestataLotto)
                    End If
                Next

                '' Non ho lotti di prelievo nella distinta bache sulla distinta
                '' Devo recuperare la giacenza del prodotto in produzione
                If ListaLottiComponente.Count = 0 Then

                    '' Recupero le informazioni sul magazzino
                    If Not HashMagazzini.ContainsKey(item.Magazzino) Then
                        ' Warehouse details are read once per warehouse code and kept in
                        ' HashMagazzini; a blank or missing code counts as not found.
                        ObjMagazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, item.Magazzino)
                        If If(ObjMagazzino.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & item.Magazzino)

                        HashMagazzini.Add(item.Magazzino, ObjMagazzino)
                    End If

                    '' Leggo l'oggetto dentro l'hash
                    ObjMagazzino = HashMagazzini(item.Magazzino)

                    ' A warehouse that manages locations and has a default production location
                    ' reads stock at that location only. Otherwise the available lot stock of the
                    ' product in the whole warehouse is used.
                    If ObjMagazzino.Ubicazioni AndAlso If(ObjMagazzino.UbicazioneDefaultProduzione, "").Trim <> "" Then

                        ' A Nothing result is treated as a failed read, while an empty list simply
                        ' leaves the component with only the blank and fictitious options.
                        Dim ListaLottiMagazzino As ArrayList = FunzioniMagazzino.RecuperaGiacenzaUbicazioneDaListaProdotti(DBData, ObjMagazzino.Codice, ObjMagazzino.UbicazioneDefaultProduzione, item.CodiceProdotto)
                        If ListaLottiMagazzino Is Nothing Then Throw New Exception("er_RecuperaGiacenzaUbicazioneDaListaProdotti_" & ObjMagazzino.Codice & "_" & ObjMagazzino.UbicazioneDefaultProduzione & "_" & item.CodiceProdotto)

                        '' scorro i lotti nel magazzino
                        For Each LottiMagazzino As PWKernel.FunzioniMagazzino.GiacenzaUbicazione In ListaLottiMagazzino

                            '' controllo se lotto è gestito dal controllo qualità
                            If Not ListaLottiComponente.ContainsKey(LottiMagazzino.ChiaveTestataLotto) Then
                                ' Same dedupe-and-cache step as for withdrawals, so each lot key
                                ' is fetched and added once.
                                Dim ObjTestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, LottiMagazzino.ChiaveTestataLotto)
                                If Not ObjTestataLotto.Chiave > 0 Then Throw New Exception("er_RecuperaTestataLotto_" & LottiMagazzino.ChiaveTestataLotto)

                                If Not HashLotti.ContainsKey(ObjTestataLotto.Chiave) Then
                                    HashLotti.Add(ObjTestataLotto.Chiave, ObjTestataLotto)
                                End If

                                ListaLottiComponente.Add(LottiMagazzino.ChiaveTestataLotto, ObjTestataLotto)
                            End If
                        Next

                    Else

                        ' Stock read for warehouses without a usable default production location.
                        Dim ListaLottiMagazzino As ArrayList = FunzioniControlloQualita.RecuperaGiacenzeLottiDisponibiliProdotto(DBData, item.CodiceProdotto, ObjMagazzino.Codice)
                        If ListaLottiMagazzino Is Nothing Then Throw New Exception("er_RecuperaGiacenzeLottiDisponibiliProdotto_" & item.CodiceProdotto & "_" & ObjMagazzino.Codice)

                        '' scorro i lotti nel magazzino
                        For Each LottiMagazzino As PWKernel.FunzioniControlloQualita.GiacenzaLotto In ListaLottiMagazzino

                            '' controllo se lotto è gestito dal controllo qualità
                            If Not ListaLottiComponente.ContainsKey(LottiMagazzino.ChiaveTestataLotto) Then
                                ' Same dedupe-and-cache step as above, applied to the available
                                ' lot stock.
                                Dim ObjTestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, LottiMagazzino.ChiaveTestataLotto)
                                If Not ObjTestataLotto.Chiave > 0 Then Throw New Exception("er_RecuperaTestataLotto_" & LottiMagazzino.ChiaveTestataLotto)

                                If Not HashLotti.ContainsKey(ObjTestataLotto.Chiave) Then
                                    HashLotti.Add(ObjTestataLotto.Chiave, ObjTestataLotto)
                                End If

                                ListaLottiComponente.Add(LottiMagazzino.ChiaveTestataLotto, ObjTestataLotto)
                            End If
                        Next
                    End If
                End If

                '' ***********************
                '' CREAZIONE INTESTAZIONE
                ''************************
                Dim ObjTableRow As New TableRow
                ' Header row for the component; it spans all four columns.
                ObjTableRow.CssClass = "OrangeRow"

                Dim ObjTableCell As New TableCell
                ObjTableCell.ColumnSpan = 4
                ' The cell ID is the product code, so the client onchange script can find this
                ' cell as ClientID_code and read its K attributes.
                ObjTableCell.ID = item.CodiceProdotto
                ObjTableCell.Text = (If(Language.ContainsKey("componente"), Language.Item("componente"), "componente")) & ": " & item.CodiceProdotto & " - " & item.DescrizioneProdotto
                ' K-1 and K0 cover the blank and fictitious options, so looking up the K attribute
                ' of the selected drop-down value always finds an attribute.
                ObjTableCell.Attributes.Add("K-1", "")
                ObjTableCell.Attributes.Add("K0", "1")

                '' prendo i lotti e creo le lista item
                For Each KeyValue As KeyValuePair(Of Integer, PWKernel.FunzioniControlloQualita.TestataLotto) In ListaLottiComponente

                    '' Recupero i dati del lotto solo se necessario
                    Dim ObjTestataLotto As New PWKernel.FunzioniControlloQualita.TestataLotto
                    ' Reads the lot from the shared cache, querying the database only when the key
                    ' is not there yet.
                    If Not (HashLotti.ContainsKey(KeyValue.Key)) Then

                        '' Recupero le informazioni sul lotto
                        ObjTestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, KeyValue.Key)
                        If Not ObjTestataLotto.Chiave > 0 Then Throw New Exception("er_RecuperaTestataLotto_" & KeyValue.Key)

                        '' Inserisco le informazioni nell' hash
                        HashLotti.Add(KeyValue.Key, ObjTestataLotto)
                    End If

                    '' Leggo l'oggetto dentro l'hash
                    ObjTestataLotto = HashLotti(KeyValue.Key)

                    '' Creo il listitem associato al lotto
                    ListaItem.Add(New ListItem(ObjTestataLotto.LottoInterno, Convert.ToString(ObjTestataLotto.Chiave)))

                    '' Aggiungo l'attributo 
                    ObjTableCell.Attributes.Add("K" & Convert.ToString(ObjTestataLotto.Chiave), 1)
                Next

                ' The header row is added before the selection rows, so it renders above them.
                ObjTableRow.Cells.Add(ObjTableCell)
                ObjTable.Rows.Add(ObjTableRow)

                '' Incomincio a creare le summry
                For i = 0 To ListaItem.Count - 1

                    ' One row per option: a component with N lots gets N+2 rows. Client scripts
                    ' address rows as ClientID_Row_code_i, which assumes the rendered id is this
                    ' control's ClientID, an underscore and the ID.
                    ObjTableRow = New TableRow
                    ObjTableRow.ID = "Row_" & item.CodiceProdotto & "_" & Convert.ToString(i)

                    '' Nascondo le summry con indice diverso da 0
                    If i <> 0 Then
                        ' Only row 0 starts visible; the Add buttons reveal the others one at a
                        ' time.
                        ObjTableRow.Style.Add("display", "none")
                    End If

                    ObjTableCell = New TableCell
                    ObjTableCell.HorizontalAlign = HorizontalAlign.Center
                    Dim ObjDrop As New DropDownList
                    ' Each drop-down gets its own ListItem copies, because setting SelectedValue
                    ' marks the item instance as Selected, and shared instances would carry that
                    ' selection into every drop-down.
                    For Each ObjListItem As ListItem In ListaItem
                        ObjDrop.Items.Add(New ListItem(ObjListItem.Text, ObjListItem.Value))
                    Next
                    ObjDrop.Width = Unit.Percentage(95)
                    ObjDrop.ID = "Drop_" & item.CodiceProdotto & "_" & Convert.ToString(i)
                    ' The confirm posts each row as qtlt_<code>_<i> = "lot;quantity", read back here
                    ' when the window is drawn again.
                    Dim Scelta As String() = (Request("qtlt_" & item.CodiceProdotto & "_" & Convert.ToString(i)) & ";").Split(";"c)
                    ' Appending ";" before Split guarantees at least two elements even when the
                    ' parameter is absent: Nothing becomes ";" and splits into two empty strings.
                    ' A posted lot value that is not among the options makes SelectedValue throw.
                    If Scelta(0).Trim <> "" Then
                        ObjDrop.SelectedValue = Scelta(0)
                    End If

                    ' On change, $ is used as an id lookup. The script copies the header cell's
                    ' attribute K followed by the chosen value into the element
                    ' ClientID_Max<code>_<i>; for example, choosing lot 57 reads attribute K57.
                    ObjDrop.Attributes.Add("onchange", "ChangeDropDownList('" & Me.ClientID & "_Drop_" & item.CodiceProdotto & "_', '" & Me.ClientID & "_" & ObjDrop.ID & "');$('" & Me.ClientID & "_Max" & item.CodiceProdotto & "_" & Convert.ToString(i) & "').innerHTML= $('" & Me.ClientID & "_" & item.CodiceProdotto & "').attributes['K' + $('" & Me.ClientID & "_" & ObjDrop.ID & "').value].value ")
                    ObjTableCell.Controls.Add(ObjDrop)
                    ObjTableRow.Cells.Add(ObjTableCell)

                    ObjTableCell = New TableCell
                    Dim ObjText As New TextBox
                    ObjText.ID = "Qta_" & item.CodiceProdotto & "_" & Convert.ToString(i)
                    ObjText.Width = Unit.Percentage(90)
                    ObjText.CssClass = "InputRedRight"
                    ' The decimal check runs only in the browser on key release; this code does
                    ' not validate the value.
                    ObjText.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    If Scelta(1).Trim <> "" Then
                        ObjText.Text = Scelta(1)
                    End If
                    ObjTableCell.Controls.Add(ObjText)
                    ObjTableRow.Cells.Add(ObjTableCell)

                    ObjTableCell = New TableCell
                    ' Add appears only while i < Count - 2, so at most Count - 1 rows can be
                    ' revealed, one per non-blank option. With 3 lots, Count is 5, Add sits on
                    ' rows 0 to 2, and rows 0 to 3 can be shown.
                    If i < ListaItem.Count - 2 Then
                        Dim ObjInputControl As New HtmlInputButton
                        ObjInputControl.ID = "Add_" & item.CodiceProdotto & "_" & Convert.ToString(i)
                        ObjInputControl.Attributes.Add("class", "ButtonAdd")
                        ' Shows the next row, hides this row's Add and, from row 1 on, this row's
                        ' Rem, so the buttons stay only on the last visible row.
                        ObjInputControl.Attributes.Add("onclick", "$('" & Me.ClientID & "_Row_" & item.CodiceProdotto & "_" & Convert.ToString(i + 1) & "').show();$('" & Me.ClientID & "_Add_" & item.CodiceProdotto & "_" & Convert.ToString(i) & "').hide();" & If(i > 0, "$('" & Me.ClientID & "_Rem_" & item.CodiceProdotto & "_" & Convert.ToString(i) & "').hide();", ""))
                        ObjTableCell.Controls.Add(ObjInputControl)
                    End If

                    ' Row 0 never gets a Remove button, so at least one row always stays visible.
                    If i > 0 Then
                        Dim ObjInputControl As New HtmlInputButton
                        ObjInputControl.ID = "Rem_" & item.CodiceProdotto & "_" & Convert.ToString(i)
                        ObjInputControl.Attributes.Add("class", "ButtonDelete")
                        ' Hides this row, resets its drop-down to the blank value -1 and clears
                        ' its quantity, so a removed row posts as empty. It then shows the
                        ' previous row's Add, and that row's Rem only if the row is not row 0.
                        ObjInputControl.Attributes.Add("onclick", "$('" & Me.ClientID & "_Row_" & item.CodiceProdotto & "_" & Convert.ToString(i) & "').hide();$('" & Me.ClientID & "_Drop_" & item.CodiceProdotto & "_" & Convert.ToString(i) & "').value = -1;$('" & Me.ClientID & "_Qta_" & item.CodiceProdotto & "_" & Convert.ToString(i) & "').value = '';$('" & Me.ClientID & "_Add_" & item.CodiceProdotto & "_" & Convert.ToString(i - 1) & "').show();" & If((i - 1) > 0, "$('" & Me.ClientID & "_Rem_" & item.CodiceProdotto & "_" & Convert.ToString(i - 1) & "').show();", ""))
                        ObjTableCell.Controls.Add(ObjInputControl)
                    End If

                    ObjTableRow.Cells.Add(ObjTableCell)
                    ObjTable.Rows.Add(ObjTableRow)

                    ' Every row adds a fragment, hidden rows included, and each posts drop
                    ' value;quantity, both URI-encoded. For product ABC row 1, this adds
                    ' &qtlt_ABC_1=' + encoded lot + ';' + encoded quantity + '.
                    url &= "&qtlt_" & item.CodiceProdotto & "_" & Convert.ToString(i) & "='+ encodeURIComponent($('" & Me.ClientID & "_" & ObjDrop.ID & "').value)+';'+ encodeURIComponent($('" & Me.ClientID & "_" & ObjText.ID & "').value)+'"

                Next

            Else

                ' Non-traceable components use the single index 0, so their parameter is
                ' qtlt_<code>_0.
                Dim i As Integer = 0

                '' ***********************
                '' CREAZIONE INTESTAZIONE
                ''************************
                Dim ObjTableRow As New TableRow
                ObjTableRow.CssClass = "OrangeRow"

                Dim ObjTableCell As New TableCell
                ObjTableCell.ColumnSpan = 4
                ' No K attributes are added here because this branch has no drop-down to look them
                ' up.
                ObjTableCell.ID = item.CodiceProdotto
                ObjTableCell.Text = (If(Language.ContainsKey("componente"), Language.Item("componente"), "componente")) & ": " & item.CodiceProdotto & " - " & item.DescrizioneProdotto

                ObjTableRow.Cells.Add(ObjTableCell)
                ObjTable.Rows.Add(ObjTableRow)

                ObjTableRow = New TableRow

                ObjTableCell = New TableCell
                ObjTableCell.HorizontalAlign = HorizontalAlign.Center
                ' Widths 60/35/5 mirror the column widths of the header table.
                ObjTableCell.Width = Unit.Percentage(60)
                ObjTableRow.Cells.Add(ObjTableCell)

                ObjTableCell = New TableCell
                ObjTableCell.Width = Unit.Percentage(35)
                Dim ObjText As New TextBox
                ObjText.ID = "Qta_" & item.CodiceProdotto & "_" & Convert.ToString(i)
                ObjText.Width = Unit.Percentage(90)
                ObjText.CssClass = "InputRedRight"
                ObjText.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                ' Only the quantity part of the posted value is reused; the lot part is ignored
                ' for this branch.
                Dim Scelta As String() = (Request("qtlt_" & item.CodiceProdotto & "_" & Convert.ToString(i)) & ";").Split(";"c)
                If Scelta(1).Trim <> "" Then
                    ObjText.Text = Scelta(1)
                End If
                ObjTableCell.Controls.Add(ObjText)
                ObjTableRow.Cells.Add(ObjTableCell)

                ObjTableCell = New TableCell
                ObjTableCell.Width = Unit.Percentage(5)
                ObjTableRow.Cells.Add(ObjTableCell)
                ObjTable.Rows.Add(ObjTableRow)

                ' The lot part is fixed at 0, the same value as the fictitious option in traceable
                ' rows.
                url &= "&qtlt_" & item.CodiceProdotto & "_" & Convert.ToString(i) & "=0;'+ encodeURIComponent($('" & Me.ClientID & "_" & ObjText.ID & "').value)+'"

            End If

        Next

        Return ObjTable

    End Function

    ''' <summary>
    ''' Builds the button bar, typed as Object because no return type is declared. Back re-posts the
    ''' action without the quantities, while Confirm posts the url built by the data table.
    ''' </summary>
    Private Function GeneraWindowQuantitaAggiuntive_Tabella_Footer(ByVal url As String)
        Dim ObjTable As New Table
        ObjTable.CssClass = "WhiteTable"
        ObjTable.Width = Unit.Percentage(100)
        ObjTable.CellPadding = 1
        ObjTable.CellSpacing = 0

        Dim ObjTableRow As New TableRow

        ' The Back URL is rebuilt from the current request parameters and carries no qtlt values
        ' and no confermato flag.
        Dim StUrl As String = "app=" & Request("app")
        StUrl &= "&page=" & Request("page")
        StUrl &= "&azione=versaquantita"

        StUrl &= "&chiaveordine=" & Request("chiaveordine")
        StUrl &= "&chiaverilevazione=" & Request("chiaverilevazione")

        StUrl &= "&quantitaversata=" & Request("quantitaversata")
        StUrl &= "&quantitarecuperata=" & Request("quantitarecuperata")
        StUrl &= "&quantitanonrecuperata=" & Request("quantitanonrecuperata")
        GeneraUrl(StUrl, True, True, False)

        Dim ObjTableCell As New TableCell
        ObjTableCell.HorizontalAlign = HorizontalAlign.Right

        '' bottone di Torna
        Dim ObjInputControl As New HtmlInputButton

        ObjInputControl.Attributes.Add("class", "ButtonRed")
        If Language.ContainsKey("torna") Then
            ObjInputControl.Value = Language.Item("torna")
        Else
            ObjInputControl.Value = "torna"
        End If

        ' The container id is JavaScript-encoded because it is placed inside a single-quoted
        ' script argument.
        ObjInputControl.Attributes.Add("onclick", "DeActivateActionKeyList('windowqtaagg');DeActivateFunctionKeyList('windowqtaagg');AjaxExecute('" & StUrl & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowqtaagg');")
        ObjTableCell.Controls.Add(ObjInputControl)

        '' bottone di Conferma
        ObjInputControl = New HtmlInputButton
        ObjInputControl.Attributes.Add("class", "ButtonBlue")
        If Language.ContainsKey("conferma") Then
            ObjInputControl.Value = Language.Item("conferma")
        Else
            ObjInputControl.Value = "conferma"
        End If

        ' Because url contains the data table's fragments, the lot and quantity values are read
        ' from the page when Confirm is clicked, not when the markup is generated.
        ObjInputControl.Attributes.Add("onclick", "DeActivateActionKeyList('windowqtaagg');DeActivateFunctionKeyList('windowqtaagg');AjaxExecute('" & url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowqtaagg');")
        ObjTableCell.Controls.Add(ObjInputControl)

        ObjTableRow.Cells.Add(ObjTableCell)
        ObjTable.Rows.Add(ObjTableRow)

        Return ObjTable

    End Function

    ''' <summary>
    ''' Column captions for the lot/quantity grid, localized with the key as fallback, typed as
    ''' Object because no return type is declared.
    ''' </summary>
    Private Function GeneraWindowQuantitaAggiuntive_Tabella_Header()
        Dim ObjTable As New Table
        ObjTable.CssClass = "InTable"
        ObjTable.Width = Unit.Percentage(100)
        ObjTable.CellPadding = 1
        ObjTable.CellSpacing = 0

        Dim ObjTableRow As New TableRow
        ObjTableRow.CssClass = "HeaderRow"

        Dim ObjTableHeaderCell As New TableHeaderCell
        ObjTableHeaderCell.Width = Unit.Percentage(60)
        If Language.ContainsKey("numerolotto") Then
            ObjTableHeaderCell.Text = Language.Item("numerolotto")
        Else
            ObjTableHeaderCell.Text = "numerolotto"
        End If

        ObjTableRow.Cells.Add(ObjTableHeaderCell)

        ObjTableHeaderCell = New TableHeaderCell
        ObjTableHeaderCell.Width = Unit.Percentage(35)
        If Language.ContainsKey("quantita") Then
            ObjTableHeaderCell.Text = Language.Item("quantita")
        Else
            ObjTableHeaderCell.Text = "quantita"
        End If
        ObjTableRow.Cells.Add(ObjTableHeaderCell)

        ObjTableHeaderCell = New TableHeaderCell
        ObjTableHeaderCell.Width = Unit.Percentage(5)
        ObjTableHeaderCell.Text = ""
        ObjTableRow.Cells.Add(ObjTableHeaderCell)
        ObjTable.Rows.Add(ObjTableRow)

        Return ObjTable

    End Function

    ''' <summary>
    ''' Adds the top band of the window: the user's icon, a localized explanation and an empty
    ''' styled cell. Any exception is logged and swallowed, leaving the window without this band.
    ''' </summary>
    Private Sub GeneraWindowQuantitaAggiuntive_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try

            '' Creo la tabellla
            Dim ObjTable As New Table
            ObjTable.CssClass = "WhiteTable"
            ObjTable.Width = Unit.Percentage(100)
            ObjTable.CellPadding = 3
            ObjTable.CellSpacing = 3

            '' Creazione intestazione

            '' Intestazione icona
            Dim ObjTableRow As New TableRow
            Dim ObjTableCell As New TableCell
            ObjTableCell.Width = Unit.Pixel(60)
            Dim ObjDiv As New HtmlGenericControl("DIV")
            ' The icon comes from the CSS class stored on the login; only the class is set here.
            ObjDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            ObjTableCell.Controls.Add(ObjDiv)
            ObjTableRow.Cells.Add(ObjTableCell)

            'Spiegazione situazione componente
            ObjTableCell = New TableCell

            If Language.ContainsKey("spiegazioneprelievocompagg") Then
                ObjTableCell.Text = Language.Item("spiegazioneprelievocompagg")
            Else
                ObjTableCell.Text = "spiegazioneprelievocompagg"
            End If
            ObjTableRow.Cells.Add(ObjTableCell)

            'Situazione componente
            ObjTableCell = New TableCell
            ' This cell gets only its style here and no content.
            ObjTableCell.CssClass = "BlueCell"
            ObjTableRow.Cells.Add(ObjTableCell)

            ObjTable.Rows.Add(ObjTableRow)

            'Aggiungo le tabelle alla finestra
            Window.Controls.Add(ObjTable)

        Catch Ex As Exception

            ' Errors are logged with the current user and not rethrown, so the caller continues
            ' building the window.
            Utility.LogRecord(Ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Emits a script that immediately posts the versaquantita action as already confirmed, reusing
    ''' the order, detection and quantity parameters of the current request. Unlike the window's
    ''' Confirm button, it sends no qtlt lot values.
    ''' </summary>
    Private Sub ContinuaInserimentoVersamento()
        Try
            Dim ObjHTMLElement As New HtmlGenericControl("SCRIPT")

            Dim url As String = "app=" & Request("app")
            url &= "&page=" & Request("page")
            url &= "&azione=versaquantita"
            url &= "&confermato=true"

            url &= "&chiaveordine=" & Request("chiaveordine")
            url &= "&chiaverilevazione=" & Request("chiaverilevazione")

            url &= "&quantitaversata=" & Request("quantitaversata")
            url &= "&quantitarecuperata=" & Request("quantitarecuperata")
            url &= "&quantitanonrecuperata=" & Request("quantitanonrecuperata")

            ' Here the last flag passed to GeneraUrl is True, whereas the footer's Back URL uses
            ' False.
            GeneraUrl(url, True, True, True)
            ' Unlike the footer buttons, this call passes no window name as a fourth argument.
            ObjHTMLElement.InnerHtml = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"

            ' The script element is added to this control, so it is rendered in this control's
            ' output.
            Me.Controls.Add(ObjHTMLElement)

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)

        End Try
    End Sub

#End Region

End Class
