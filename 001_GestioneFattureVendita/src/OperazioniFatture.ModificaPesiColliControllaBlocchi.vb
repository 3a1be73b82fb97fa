' Builds the window for editing an invoice line's weight, parcels, customs tariff and, when
' enabled, made-in country and EU preferential origin, then saves those edits and runs the block
' checks that come before invoice actions. GeneraWindowModificaPesiColli_Tabella draws the heading
' and the form. Its confirm button posts the browser field values back with confermato=true, and
' ModificaPesiColli reads them from the request and writes them in one transaction. The
' GESTISCIMADE parameter is read twice, once when drawing and once when building the post, so the
' two extra fields are only posted when they were drawn. The ControllaBlocchi overload without a
' connection opens its own transaction and delegates to the overload that takes one.
Imports System.Web.UI.WebControls
Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Number of decimals used to round the stored parcels value when the form shows it.
    ''' </summary>
    Dim NumeroDecimaliValori As Integer

#Region "WINDOW MODIFICA PESI E COLLI"

    ''' <summary>
    ''' Values already in the request take precedence over the stored line for every field, so a
    ''' form redrawn after a failed confirm keeps what the user typed. Any exception, including a
    ''' line that is not found, replaces the form with an error label after the heading.
    ''' </summary>
    Private Sub GeneraWindowModificaPesiColli_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura
            Dim Tabella As System.Web.UI.WebControls.Table
            Dim TabellaRigaPad As System.Web.UI.WebControls.TableRow
            Dim TabellaCellaPad As System.Web.UI.WebControls.TableCell
            Dim TabellaRiga As System.Web.UI.WebControls.TableRow
            Dim TabellaCella As System.Web.UI.WebControls.TableCell
            Dim TabellaTextBox As System.Web.UI.WebControls.TextBox
            Dim TabellaInput As System.Web.UI.HtmlControls.HtmlInputButton
            Dim StringaComando As String
            Dim TabellaDropDownList As System.Web.UI.WebControls.DropDownList
            Dim TabellaListItem As System.Web.UI.WebControls.ListItem
            Dim Popup As PopUpRicerca.PopupRicerca
            Dim BloccoButton As Boolean

            GeneraWindowModificaPesiColli_Tabella_Intestazione(Window)

            ' A key of zero or less means the line was not found. Throwing sends control to the
            ' error label.
            RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(Request("chiaveriga"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloTestoBase)
            If RigaFattura.Chiave <= 0 Then Throw New Exception("Er_RecuperaRigaFattura")

            Tabella = New System.Web.UI.WebControls.Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = System.Web.UI.WebControls.Unit.Percentage(100)

            TabellaRigaPad = New TableRow
            TabellaCellaPad = New TableCell
            TabellaCellaPad.CssClass = "PadCell"

            Dim TabellaTestata As System.Web.UI.WebControls.Table
            TabellaTestata = New System.Web.UI.WebControls.Table
            TabellaTestata.CssClass = "WhiteTable"
            TabellaTestata.CellSpacing = 0
            TabellaTestata.CellPadding = 3
            TabellaTestata.Width = System.Web.UI.WebControls.Unit.Percentage(100)

            'PESO
            TabellaRiga = New TableRow
            TabellaCella = New TableCell
            TabellaCella.Width = Unit.Percentage(20)
            TabellaCella.CssClass = "BlueCell"
            ' Each caption is looked up in the Language table, and the key itself is shown when no
            ' translation exists. The same pattern repeats for every label below.
            If Language.ContainsKey("peso") Then
                TabellaCella.Text = Language.Item("peso")
            Else
                TabellaCella.Text = "peso"
            End If
            TabellaCella.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Top
            TabellaRiga.Cells.Add(TabellaCella)

            TabellaCella = New TableCell
            TabellaCella.Width = Unit.Percentage(30)
            TabellaTextBox = New System.Web.UI.WebControls.TextBox
            TabellaTextBox.ID = "TextPeso"
            TabellaTextBox.Width = Unit.Percentage(80)
            TabellaTextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TabellaTextBox.CssClass = "InputRedRight"
            ' A missing request value compares equal to "" in Visual Basic, so both absent and
            ' empty fall back to the stored weight.
            If Request("peso") <> "" Then
                TabellaTextBox.Text = Request("peso")
            Else
                ' Weight is rounded with NumeroDecimaliQuantita, while parcels use
                ' NumeroDecimaliValori. For example, 12.3456 with two decimals shows as 12.35.
                TabellaTextBox.Text = Math.Round(RigaFattura.Peso, NumeroDecimaliQuantita)
            End If
            TabellaCella.Controls.Add(TabellaTextBox)
            TabellaRiga.Cells.Add(TabellaCella)

            'COLLI
            TabellaCella = New TableCell
            TabellaCella.Width = Unit.Percentage(20)
            TabellaCella.CssClass = "BlueCell"
            If Language.ContainsKey("colli") Then
                TabellaCella.Text = Language.Item("colli")
            Else
                TabellaCella.Text = "colli"
            End If
            TabellaCella.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Top
            TabellaRiga.Cells.Add(TabellaCella)

            TabellaCella = New TableCell
            TabellaCella.Width = Unit.Percentage(30)
            TabellaTextBox = New System.Web.UI.WebControls.TextBox
            TabellaTextBox.ID = "TextColli"
            TabellaTextBox.Width = Unit.Percentage(80)
            TabellaTextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            TabellaTextBox.CssClass = "InputRedRight"
            If Request("colli") <> "" Then
                TabellaTextBox.Text = Request("colli")
            Else
                TabellaTextBox.Text = Math.Round(RigaFattura.Colli, NumeroDecimaliValori)
            End If
            TabellaCella.Controls.Add(TabellaTextBox)
            TabellaRiga.Cells.Add(TabellaCella)

            TabellaTestata.Rows.Add(TabellaRiga)

            ' Boolean.Parse accepts only true or false, in any letter case. Any other text throws
            ' and ends in the error label, and a missing or blank parameter hides the two fields.
            If ListaParametri.ContainsKey("GESTISCIMADE") AndAlso (ListaParametri.Item("GESTISCIMADE") & "").Trim <> "" Then
                BloccoButton = Boolean.Parse((ListaParametri.Item("GESTISCIMADE") & "").Trim())
            Else
                BloccoButton = False
            End If
            If BloccoButton Then
                'MADE IN
                TabellaRiga = New TableRow
                TabellaCella = New TableCell
                TabellaCella.Width = Unit.Percentage(20)
                TabellaCella.CssClass = "BlueCell"
                If Language.ContainsKey("madein") Then
                    TabellaCella.Text = Language.Item("madein")
                Else
                    TabellaCella.Text = "madein"
                End If
                TabellaCella.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Top
                TabellaRiga.Cells.Add(TabellaCella)

                TabellaCella = New TableCell
                TabellaCella.Width = Unit.Percentage(30)
                ' The control ID RicercaMadeIn matters, because the confirm command reads the
                ' element built from it with the _Hidden suffix.
                Popup = New PopUpRicerca.PopupRicerca(Login, "RicercaMadeIn", "an_nazioni", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                Popup.Width = Unit.Percentage(84)
                Popup.CodeField = "ISO3166"
                Popup.DescriptionField = "DESCRIZIONE"
                Popup.FiltraDitta = False
                ' Countries with an empty ISO3166 code are excluded from the search.
                Popup.Filter = "ISO3166<>''"
                If (Request("madein") & "").Trim <> "" Then
                    Popup.Value = Request("madein")
                Else
                    Popup.Value = RigaFattura.MadeIn
                End If
                TabellaCella.Controls.Add(Popup)

                TabellaRiga.Cells.Add(TabellaCella)

                'ORIGINE PREFERENZIALE
                TabellaCella = New TableCell
                TabellaCella.Width = Unit.Percentage(20)
                TabellaCella.CssClass = "BlueCell"
                If Language.ContainsKey("oriprefeu") Then
                    TabellaCella.Text = Language.Item("oriprefeu")
                Else
                    TabellaCella.Text = "oriprefeu"
                End If
                If Language.ContainsKey("oripreferenzialeeu") Then
                    TabellaCella.ToolTip = Language.Item("oripreferenzialeeu")
                Else
                    TabellaCella.ToolTip = "oripreferenzialeeu"
                End If
                TabellaCella.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Top
                TabellaRiga.Cells.Add(TabellaCella)

                TabellaCella = New TableCell
                TabellaCella.Width = Unit.Percentage(30)
                TabellaDropDownList = New System.Web.UI.WebControls.DropDownList
                TabellaDropDownList.ID = "DropOriPrefEu"
                TabellaDropDownList.Width = Unit.Percentage(84)
                TabellaDropDownList.CssClass = "InputWhite"
                TabellaListItem = New System.Web.UI.WebControls.ListItem
                ' The options are -1 for blank, 0 for no and 1 for yes. The selected value below
                ' must be one of these, or setting SelectedValue throws and the error label is
                ' shown instead.
                TabellaListItem.Value = -1
                TabellaListItem.Text = " "
                TabellaDropDownList.Items.Add(TabellaListItem)
                TabellaListItem = New System.Web.UI.WebControls.ListItem
                TabellaListItem.Value = 0
                If Language.ContainsKey("no") Then
                    TabellaListItem.Text = Language.Item("no")
                Else
                    TabellaListItem.Text = "no"
                End If
                TabellaDropDownList.Items.Add(TabellaListItem)
                TabellaListItem = New System.Web.UI.WebControls.ListItem
                TabellaListItem.Value = 1
                If Language.ContainsKey("si") Then
                    TabellaListItem.Text = Language.Item("si")
                Else
                    TabellaListItem.Text = "si"
                End If
                TabellaDropDownList.Items.Add(TabellaListItem)
                If (Request("oriprefeu") & "").Trim <> "" Then
                    TabellaDropDownList.SelectedValue = Request("oriprefeu")
                Else
                    ' The stored origin is converted to its number text so it can match an option
                    ' value.
                    TabellaDropDownList.SelectedValue = RigaFattura.OriPrefEu
                End If
                TabellaCella.Controls.Add(TabellaDropDownList)
                TabellaRiga.Cells.Add(TabellaCella)

                TabellaTestata.Rows.Add(TabellaRiga)
            End If

            'TARIFFA DOGANALE
            TabellaRiga = New TableRow
            TabellaCella = New TableCell
            TabellaCella.Width = Unit.Percentage(20)
            TabellaCella.CssClass = "BlueCell"
            If Language.ContainsKey("tariffadoganale") Then
                TabellaCella.Text = Language.Item("tariffadoganale")
            Else
                TabellaCella.Text = "tariffadoganale"
            End If
            TabellaCella.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Top
            TabellaRiga.Cells.Add(TabellaCella)

            TabellaCella = New TableCell
            TabellaCella.Width = Unit.Percentage(30)
            TabellaTextBox = New System.Web.UI.WebControls.TextBox
            TabellaTextBox.ID = "TextTariffaDoganale"
            TabellaTextBox.Width = Unit.Percentage(80)
            TabellaTextBox.CssClass = "InputWhite"
            ' This limit applies only to typing in the browser. ModificaPesiColli takes the posted
            ' text as it is.
            TabellaTextBox.MaxLength = 10
            If Request("tariffadoganale") <> "" Then
                TabellaTextBox.Text = Request("tariffadoganale")
            Else
                TabellaTextBox.Text = RigaFattura.TariffaDoganale
            End If
            TabellaCella.Controls.Add(TabellaTextBox)
            TabellaRiga.Cells.Add(TabellaCella)

            ' This empty cell spans the two remaining columns, so the row has four columns like
            ' the weight row.
            TabellaCella = New TableCell
            TabellaCella.Width = Unit.Percentage(50)
            TabellaCella.ColumnSpan = 2
            TabellaRiga.Cells.Add(TabellaCella)

            TabellaTestata.Rows.Add(TabellaRiga)

            'RIGA SPAZIO
            TabellaRiga = New TableRow
            TabellaCella = New TableCell
            TabellaCella.ColumnSpan = 2
            TabellaCella.Text = "&nbsp;"
            TabellaRiga.Cells.Add(TabellaCella)
            TabellaTestata.Rows.Add(TabellaRiga)

            'INPUT CONFERMA
            StringaComando = ""

            TabellaRiga = New TableRow
            TabellaCella = New TableCell
            TabellaCella.ColumnSpan = 4
            TabellaCella.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right

            TabellaInput = New System.Web.UI.HtmlControls.HtmlInputButton
            TabellaInput.Attributes.Add("class", "ButtonBlue")

            ' Server values are JavaScript-encoded because the whole command ends up inside a
            ' single-quoted literal in the onclick handler.
            StringaComando = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            StringaComando += "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            StringaComando += "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            StringaComando += "&chiaveriga=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))

            GeneraUrl(StringaComando, True, True, True)

            ' Each fragment closes the quoted literal, concatenates the field's current value and
            ' reopens it, so values are read at click time. With ClientID ctl1, the first one
            ' reads $('ctl1_TextPeso').value.
            StringaComando += "&peso='+ encodeURIComponent($('" & Me.ClientID & "_TextPeso" & "').value)+'"
            StringaComando += "&colli='+ encodeURIComponent($('" & Me.ClientID & "_TextColli" & "').value)+'"
            StringaComando += "&tariffadoganale='+ encodeURIComponent($('" & Me.ClientID & "_TextTariffaDoganale" & "').value)+'"

            ' This repeats the check made while drawing. If the two disagreed, the script would
            ' look up elements that were never rendered.
            If ListaParametri.ContainsKey("GESTISCIMADE") AndAlso (ListaParametri.Item("GESTISCIMADE") & "").Trim <> "" Then
                BloccoButton = Boolean.Parse((ListaParametri.Item("GESTISCIMADE") & "").Trim())
            Else
                BloccoButton = False
            End If
            If BloccoButton Then
                StringaComando += "&madein='+ encodeURIComponent($('" & Me.ClientID & "_RicercaMadeIn_Hidden" & "').value)+'"
                StringaComando += "&oriprefeu='+ encodeURIComponent($('" & Me.ClientID & "_DropOriPrefEu" & "').value)+'"
            End If

            ' Appended last, this marks the post as the confirmed submission.
            StringaComando += "&confermato=true"

            If Language.ContainsKey("conferma") Then
                TabellaInput.Value = Language.Item("conferma")
            Else
                TabellaInput.Value = "conferma"
            End If
            ' The container name is encoded separately because it is placed in its own quoted
            ' argument.
            TabellaInput.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificapesicolli');DeActivateFunctionKeyList('toolwindowmodificapesicolli');AjaxExecute('" & StringaComando & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificapesicolli');")
            TabellaCella.Controls.Add(TabellaInput)
            TabellaRiga.Cells.Add(TabellaCella)

            TabellaTestata.Rows.Add(TabellaRiga)

            TabellaCellaPad.Controls.Add(TabellaTestata)
            TabellaRigaPad.Cells.Add(TabellaCellaPad)

            Tabella.Rows.Add(TabellaRigaPad)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Dim LabelErrore As New System.Web.UI.WebControls.Label
            If Language.ContainsKey("er_modificapesicolli") Then
                LabelErrore.Text = Language.Item("er_modificapesicolli")
            Else
                LabelErrore.Text = "er_modificapesicolli"
            End If
            Window.Controls.Add(LabelErrore)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the icon and the translated title above the form. Errors are only logged, so the form
    ''' can still be drawn after it.
    ''' </summary>
    Private Sub GeneraWindowModificaPesiColli_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As System.Web.UI.WebControls.Table
            Dim TabellaRiga As System.Web.UI.WebControls.TableRow
            Dim TabellaCella As System.Web.UI.WebControls.TableCell

            Dim Div As System.Web.UI.HtmlControls.HtmlGenericControl

            Tabella = New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            TabellaRiga = New TableRow
            TabellaCella = New TableCell
            TabellaCella.Width = Unit.Pixel(60)

            Div = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDiv FattureVendita")
            TabellaCella.Controls.Add(Div)

            TabellaRiga.Cells.Add(TabellaCella)

            TabellaCella = New TableCell
            TabellaCella.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionemodificapesicolli") Then
                TabellaCella.Text = Language.Item("intestazionemodificapesicolli")
            Else
                TabellaCella.Text = "intestazionemodificapesicolli"
            End If
            TabellaRiga.Cells.Add(TabellaCella)

            Tabella.Rows.Add(TabellaRiga)
            Tabella.Rows.Add(TabellaRiga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the line and writes the new values on the same connection and transaction, so the read
    ''' and the update commit or roll back together. The result is shown through VaiSchedaFattura
    ''' with either an ok code or an error code.
    ''' </summary>
    Private Sub ModificaPesiColli()
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura
        Dim colli As Integer
        Dim Peso As Decimal
        Dim Tariffa As String
        Dim OriPrefEu As PWKernel.FunzioniProdotti.OriginePreferenziale
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' Unlike the form, the line is read inside the transaction with the AggiornaTotaleRiga
            ' note mode.
            RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, DBDataTran, Request("chiaveriga"), True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.AggiornaTotaleRiga)
            If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")

            ' Commas become dots before parsing, and the result is rounded to a whole number. For
            ' example, "3,6" gives 4, and "2,5" gives 2 because Decimal rounding goes to even. A
            ' missing value makes Replace throw, which rolls the transaction back.
            colli = Convert.ToInt32(Math.Round(Decimal.Parse(Request("colli").Replace(",", "."), FormatoDecimali), 0))
            Peso = Decimal.Parse(Request("peso").Replace(",", "."), FormatoDecimali)
            ' A blank tariff or origin keeps the stored value. The origin text must convert to the
            ' enum, so "1" works while non-numeric text throws.
            Tariffa = RigaFattura.TariffaDoganale
            If (Request("tariffadoganale") & "").Trim <> "" Then Tariffa = Request("tariffadoganale")
            OriPrefEu = RigaFattura.OriPrefEu
            If (Request("oriprefeu") & "").Trim <> "" Then OriPrefEu = (Request("oriprefeu") & "").Trim
            ' The made-in value is passed as the trimmed request value, and it is empty when the
            ' field was not posted.
            If FunzioniFattureVendita.ModificaPesiColliRigaFatturaVendita(DBData, DBDataTran, RigaFattura.ChiaveFattura, RigaFattura.Chiave, colli, Peso, Tariffa, (Request("madein") & "").Trim, OriPrefEu, True) = False Then _
                Throw New Exception("er_ModificaPesiColliRigaFatturaVendita")

            DBDataTran.Commit()

            ' Closing here before the redirect leaves nothing for Finally to close on success.
            DBData.Close()

            VaiSchedaFattura("ok_modificapesicolli")
        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only after a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_modificapesicolli")
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

#End Region

#Region "CONTROLLO BLOCCHI"

    ''' <summary>
    ''' Wraps the main check in its own connection and transaction. It commits whatever result the
    ''' inner call returns, and any exception rolls back and returns er_controllablocchi.
    ''' </summary>
    Private Overloads Function ControllaBlocchi(ByRef HashControlli As Hashtable) As String
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim Risultato As String
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Risultato = ControllaBlocchi(DBData, DBDataTran, HashControlli)

            DBDataTran.Commit()

            DBData.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return "er_controllablocchi"
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the action may proceed, "controlla" when credit or availability warnings
    ''' were found, and er_controllablocchi for hard blocks or any failure. HashControlli is filled
    ''' with the detailed results by category.
    ''' </summary>
    Private Overloads Function ControllaBlocchi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef HashControlli As Hashtable) As String
        Dim TipoBlocchiFidoTempoReale As TelnoVan.TelnoVan.TipoBloccoMov
        Dim SWBlocchiFidoTempoReale As String
        Dim Causale As String
        Dim StringaCliente As String
        Dim ErroreValDagg As String
        Dim TotaleRiga As Decimal
        Dim ChiaveFattura As Integer
        Dim ChiaveDDT As Integer

        Try
            ' A post with confermatoblk=true skips every check and leaves HashControlli untouched.
            If (Request("confermatoblk") & "").Trim = "true" Then Return ""

            TipoBlocchiFidoTempoReale = 0
            ' The computed credit setting is handed to each action-specific helper below.
            SWBlocchiFidoTempoReale = FunzioniElementi.CalcolaTipiDocFidoTempoReale(DBData, DBDataTran, PWKernel.FunzioniPegasoWeb.BloccoMov_Funzione.MovimentazioneMagazzino, TipoBlocchiFidoTempoReale)

            ErroreValDagg = ""
            TotaleRiga = 0

            ' The action name selects one helper. Any other action leaves both the error text and
            ' TotaleRiga at their starting values of "" and 0.
            Select Case (Request("azione") & "").Trim
                Case "inseriscirigalibera" : ErroreValDagg = ControllaBlocchi_ValDaAgg_InserisciRiga(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "aggiungirighedachiaveddt" : ErroreValDagg = ControllaBlocchi_ValDaAgg_InserisciRigheDaDDT(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "inseriscirighe" : ErroreValDagg = ControllaBlocchi_ValDaAgg_InserisciRigheOrdine(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "inseriscipromozione" : ErroreValDagg = ControllaBlocchi_ValDaAgg_InserisciPromozione(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "modificaprezziprodotto" : ErroreValDagg = ControllaBlocchi_ValDaAgg_ModificaPrezziProdotto(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "ricalcolaprezzilistino", "ricalcolaprezzilistinoriga" : ErroreValDagg = ControllaBlocchi_ValDaAgg_RicalcolaPrezziListino(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "modificariga" : ErroreValDagg = ControllaBlocchi_ValDaAgg_ModificaRiga(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "eliminarigalibera" : ErroreValDagg = ControllaBlocchi_ValDaAgg_EliminaRiga(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "eliminarighedachiaveddt" : ErroreValDagg = ControllaBlocchi_ValDaAgg_EliminaRigheDDT(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "annullafattura" : ErroreValDagg = ControllaBlocchi_ValDaAgg_AnnullaFattura(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "copiafattura" : ErroreValDagg = ControllaBlocchi_ValDaAgg_CopiaFattura(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "trasformarighefatturaintransito" : ErroreValDagg = ControllaBlocchi_ValDaAgg_TrasformaTransito(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "modificatestata" : ErroreValDagg = ControllaBlocchi_ValDaAgg_ModificaTestata(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "creafatturadaddt" : ErroreValDagg = ControllaBlocchi_ValDaAgg_CreaFatturaDaDDT(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "creafatturadaallestimento" : ErroreValDagg = ControllaBlocchi_ValDaAgg_CreaFatturaDaAllestimento(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
                Case "riproporzionaspese" : ErroreValDagg = ControllaBlocchi_ValDaAgg_RiproporzionaSpese(DBData, DBDataTran, SWBlocchiFidoTempoReale, TotaleRiga)
            End Select

            ' The helper's error text is thrown so it reaches the log, but the caller only ever
            ' sees er_controllablocchi.
            If ErroreValDagg <> "" Then Throw New Exception(ErroreValDagg)

            ChiaveFattura = 0
            ' These assignments convert request text implicitly, so non-numeric keys throw and end
            ' in er_controllablocchi.
            If (Request("chiavefattura") & "").Trim <> "" Then ChiaveFattura = Request("chiavefattura")
            ChiaveDDT = 0
            If (Request("chiaveddt") & "").Trim <> "" Then ChiaveDDT = Request("chiaveddt")

            Causale = (Request("causale") & "").Trim

            StringaCliente = ""

            ' The customer string is taken from a different request field depending on the action.
            ' For actions not listed, it stays empty and the causal comes from the request.
            Select Case (Request("azione") & "").Trim
                Case "creanotacdareclamo", "nuoverighefatturaintransito"
                    StringaCliente = Request("intestatario")
                Case "trasformarighefatturaintransito", "inseriscirigheintransito", "creafatturadaddt", "copiafattura"
                    StringaCliente = Request("cliefatt")
                Case "fatturazionedimassa"
                    ' The combination is split on underscores. For example, "C001_FV" gives
                    ' customer C001 and causal FV. A value with no underscore makes index 1 throw,
                    ' which ends in er_controllablocchi.
                    If (Request("tipoconferma") & "").Trim = "singola" AndAlso (Request("combinazione") & "").Trim <> "" Then
                        StringaCliente = Request("combinazione").Split("_")(0)
                        Causale = Request("combinazione").Trim.Split("_")(1)
                    End If
            End Select

            HashControlli = FunzioniFattureVendita.ControllaBlocchi((Request("azione") & "").Trim, StringaCliente, Causale, (Request("prodotto") & "").Trim, (Request("chiavirigheordine") & "").Trim, (Request("chiavirigheddt") & "").Trim, ChiaveFattura, ChiaveDDT, (Request("tiporiga") & "").Trim, _
                                                                             (Request("tipoconferma") & "").Trim, TotaleRiga)

            ' Hard blocks are filed under key -1 and are checked first, so they win over warnings.
            ' A missing key returns Nothing from the Hashtable, and Count then throws into the
            ' catch.
            If HashControlli(CType(-1, TelnoVan.TelnoVan.TipoBloccoMov)).Count > 0 Then Return "er_controllablocchi"

            ' Only these two categories turn into a "controlla" result. Entries under any other
            ' key do not change the outcome.
            If HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.FIDODOCUMENTO).Count > 0 OrElse HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.QUANTITADISPONIBILITA).Count > 0 Then Return "controlla"

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi"
        End Try
    End Function


#End Region

End Class
