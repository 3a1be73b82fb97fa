' Builds the input grid of a pop-up window where the user picks how many external labels to print
' for one document row of a supplier (ObjRigaDDtForn), with one block of rows for each print
' configuration found for that row. On the first visit each block proposes a quantity per label
' and a label count; in per-package mode it splits the row quantity by the packaging capacity. The
' only state kept between round trips is the request. Each button posts back through AjaxExecute a
' URL that carries every block's row count and client-side fragments reading each textbox's
' current value, so the next render rebuilds the same rows with what was typed.
Imports System.Data.Odbc
Imports TelnoVan


Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Localized captions keyed by lowercase words such as "nessuna", "perimballo" or "conferma";
    ''' every lookup checks ContainsKey first and falls back to the key itself, so a missing entry
    ''' shows the raw key instead of throwing.
    ''' </summary>
    Dim Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Helpers read by the method without null checks: FunzioniStampe gives the print
    ''' configurations, FunzioniProdotti the product's packaging and FunzioniAnagrafiche the
    ''' packaging group with its capacity; if one is Nothing the Catch returns Nothing.
    ''' </summary>
    Dim FunzioniStampe As PWKernel.FunzioniStampe
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti
    Dim FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Dim FunzioniElementi As PWKernel.FunzioniElementi
    ''' <summary>
    ''' Decimal places that Math.Round applies to every proposed or echoed quantity; with 2,
    ''' Math.Round(12.3456, 2) gives 12.35.
    ''' </summary>
    Dim NumeroDecimaliQuantita As Integer

#Region " Modulo Etichette Esterne"

    ''' <summary>
    ''' Returns the finished table, or Nothing after logging when any step throws, so callers must
    ''' test for Nothing. ObjRigaDDtForn supplies product, lot key, cause, supplier and quantity;
    ''' ObjElemento is used only for its nation when selecting configurations.
    ''' </summary>
    Private Function GeneraWindowStampaEtichette_Esterne_Dati_DDTForn(ByRef DBData As OdbcConnection, ByVal ObjRigaDDtForn As PWKernel.FunzioniDDTFornitore.RigaDDT, ByVal ObjElemento As PWKernel.FunzioniElementi.AnagraficaElementi) As System.Web.UI.WebControls.Table
        Try
            Dim TableInput As System.Web.UI.WebControls.Table
            ' Base query string copied from the current request so that the postback reaches the
            ' same page and action; each value goes through JavaScriptStringEncode because the
            ' whole string is later placed inside a single-quoted JavaScript literal in the
            ' buttons' onclick.
            Dim ParamUrl As String = ""
            TableInput = New System.Web.UI.WebControls.Table
            TableInput.CssClass = "CoolGridSmall"
            TableInput.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            TableInput.CellSpacing = 0
            TableInput.CellPadding = 0

            'Dichiarazione e inizializzazione delle variabili
            Dim TableRow As System.Web.UI.WebControls.TableRow = Nothing
            Dim TableCell As System.Web.UI.WebControls.TableCell = Nothing
            Dim TextBoxInput As System.Web.UI.WebControls.TextBox = Nothing
            ' Collects one "&numetichtostamp_<product>_<lot>_<config>=<rows>" pair per block,
            ' giving how many rows each block shows; the confirm button posts it unchanged, and
            ' each add button posts a copy with only its own pair raised by one.
            Dim ParamUrlDeleteRow As String = ""
            Dim ButttonDeleteRow As System.Web.UI.HtmlControls.HtmlInputButton = Nothing
            ' Add buttons keyed "product_lot_config-rowcount"; their onclick is written only after
            ' all blocks exist. Being a SortedList, a repeated key makes Add throw, which the
            ' Catch turns into a Nothing result.
            Dim ListButton As New System.Collections.SortedList

            'Generazione della string url base e concatenazione dei parametri
            ParamUrl = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            ParamUrl = ParamUrl & "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            ParamUrl = ParamUrl & "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ParamUrl = ParamUrl & "&chiaveriga=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
            ParamUrl = ParamUrl & "&programma=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("programma"))
            ParamUrl = ParamUrl & "&modalita=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("modalita"))
            GeneraUrl(ParamUrl, True, True, True, False)

            'Recupero delle configurazioni da visualizzare
            Dim ListConfigurazioniStampa As ArrayList
            ' Configurations are chosen by document type, cause, product, the element's nation,
            ' supplier and current user; each one becomes its own block of rows, in the order the
            ' list returns them.
            ListConfigurazioniStampa = FunzioniStampe.RecuperaConfigurazioni(DBData, PWKernel.FunzioniStampe.Tipologia.DDTFornitore, ObjRigaDDtForn.Causale, ObjRigaDDtForn.Prodotto, ObjElemento.Nazione, ObjRigaDDtForn.Fornitore, Login.Utente, "", "")
            Dim ConfigurazioneStampa As PWKernel.FunzioniStampe.ConfigurazioneStampa

            'Generazione delle variabili per evidenziare la visualizzazione solo al primo livello
            Dim DescModCopiePrec As String = ""
            ' Mode and format captions appear only on a row whose value differs from the row
            ' above, across blocks too: with configurations (PerImballo, A4) then (PerImballo,
            ' A5), the second block's first row shows a blank mode and A5, and every later row
            ' inside a block is blank in both columns.
            Dim DescFormatoPrec As String = ""
            Dim Vis_DescModCopie As Boolean = False
            Dim Vis_DescFormato As Boolean = False
            ' Rows per block. The value 1 means the first visit, when quantities are proposed from
            ' the document row; a larger value comes from numetichtostamp_ in the request, and
            ' then textboxes are filled only from posted values.
            Dim NumEtichetteToStamp As Integer = 1

            'Recupero dell'imballo di default
            Dim ImballoDF As PWKernel.FunzioniProdotti.ImballoProdotto = Nothing
            ' Default packaging: the first one registered for the supplier usage mode, otherwise
            ' the first for the purchase usage mode; the result is read only in per-package mode.
            Dim ListImballidF As ArrayList
            ListImballidF = FunzioniProdotti.RecuperaImballiProdottoDaModUtilizzo(DBData, ObjRigaDDtForn.Prodotto, PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.Fornitore, ObjRigaDDtForn.Fornitore, False)
            If Not ListImballidF Is Nothing AndAlso Not ListImballidF Is System.DBNull.Value AndAlso ListImballidF.Count > 0 Then
                ImballoDF = ListImballidF.Item(0)
            Else
                ' Reached only when the supplier-mode list is missing or empty.
                Dim ListImballi As ArrayList = FunzioniProdotti.RecuperaImballiProdottoDaModUtilizzo(DBData, ObjRigaDDtForn.Prodotto, PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.Acquisto, ObjRigaDDtForn.Fornitore, False)
                If Not ListImballi Is Nothing AndAlso Not ListImballi Is System.DBNull.Value AndAlso ListImballi.Count > 0 Then
                    ImballoDF = ListImballi.Item(0)
                End If
            End If

            'Generazione delle textbox da inserire sulle celle
            For Each ConfigurazioneStampa In ListConfigurazioniStampa
                ' The block's row count comes from the request key
                ' numetichtostamp_<product>_<lot>_<config>; a non-numeric value makes Int32.Parse
                ' throw, and the whole table comes back Nothing.
                If Not If(Request("numetichtostamp_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave), "").Trim = "" Then
                    NumEtichetteToStamp = System.Int32.Parse(If(Request("numetichtostamp_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave), "").Trim)
                End If
                ' Split for this block: QtaEtich is the quantity on each label, NumeroCopie how
                ' many such labels, and QtaResiduaCopie with NumeroCopieResidue describe the one
                ' leftover label, if any.
                Dim QtaEtich As Decimal = 0
                Dim NumeroCopie As Integer
                Dim QtaResiduaCopie As Decimal = 0
                Dim NumeroCopieResidue As Integer = 0
                Dim ImballoPz As Integer = 0
                ' The split is computed only on the first visit and only in PerImballo mode; the
                ' Nessuna and PerPezzo defaults below come straight from the row quantity.
                If NumEtichetteToStamp = 1 Then
                    If ConfigurazioneStampa.modCopie = PWKernel.FunzioniStampe.enumModalitaCopie.PerImballo Then
                        If ImballoDF.Chiave > 0 Then
                            ' The capacity counts only when the packaging group has a non-blank
                            ' code and a positive capacity; otherwise ImballoPz stays 0 and the
                            ' whole quantity falls through to a single label.
                            Dim ObjGI As PWKernel.FunzioniAnagrafiche.GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(DBData, ImballoDF.GruppoImballo)
                            If (ObjGI.Codice & "").Trim <> "" AndAlso ObjGI.Capacita > 0 Then
                                ImballoPz = ImballoPz + ObjGI.Capacita
                            End If
                            ' Quantity 30 with capacity 10: 30 Mod 10 = 0, so 3 labels of 10 and
                            ' no leftover.
                            If ImballoPz > 0 AndAlso ObjRigaDDtForn.Quantita Mod ImballoPz = 0 Then
                                QtaEtich = ImballoPz
                                NumeroCopie = ObjRigaDDtForn.Quantita / ImballoPz
                                QtaResiduaCopie = 0
                                NumeroCopieResidue = 0
                            Else
                                ' Quantity 25 with capacity 10: integer division gives 2 labels of
                                ' 10, and QtaResiduaCopie = 25 - 2 * 10 = 5 goes on one extra
                                ' label shown in its own row further down.
                                If ImballoPz > 0 AndAlso ObjRigaDDtForn.Quantita > ImballoPz Then
                                    QtaEtich = ImballoPz
                                    NumeroCopie = ObjRigaDDtForn.Quantita \ ImballoPz
                                    QtaResiduaCopie = ObjRigaDDtForn.Quantita - (NumeroCopie * QtaEtich)
                                    NumeroCopieResidue = 1
                                Else
                                    ' Quantity not above the capacity, such as 8 with capacity 10,
                                    ' or no usable capacity at all: one label carries the whole
                                    ' quantity.
                                    QtaEtich = ObjRigaDDtForn.Quantita
                                    NumeroCopie = 1
                                    QtaResiduaCopie = 0
                                    NumeroCopieResidue = 0
                                End If
                            End If
                        Else
                            ' Without a default packaging key above zero, one label carries the
                            ' whole quantity.
                            QtaEtich = ObjRigaDDtForn.Quantita
                            NumeroCopie = 1
                            QtaResiduaCopie = 0
                            NumeroCopieResidue = 0
                        End If
                    End If
                End If
                ' Each i yields one table row whose control IDs and request keys end in _i, so
                ' posted values land back on the same row at the next render.
                For i As Integer = 1 To NumEtichetteToStamp
                    Vis_DescModCopie = False
                    Vis_DescFormato = False
                    ' Compared against the previous row, including the last row of the previous
                    ' block, so repeated captions are left blank.
                    If Not DescModCopiePrec = ConfigurazioneStampa.modCopie.ToString Then
                        Vis_DescModCopie = True
                        DescModCopiePrec = ConfigurazioneStampa.modCopie.ToString
                    End If
                    If Not DescFormatoPrec = ConfigurazioneStampa.Formato Then
                        Vis_DescFormato = True
                        DescFormatoPrec = ConfigurazioneStampa.Formato
                    End If
                    TableRow = New System.Web.UI.WebControls.TableRow
                    TableCell = New System.Web.UI.WebControls.TableCell
                    TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(25)
                    TableCell.CssClass = "textTruncate"
                    If Vis_DescModCopie Then
                        ' Each mode shows the same Language entry as text and tooltip, with the
                        ' key itself as fallback.
                        Select Case ConfigurazioneStampa.modCopie
                            Case PWKernel.FunzioniStampe.enumModalitaCopie.Nessuna
                                If Language.ContainsKey("nessuna") Then
                                    TableCell.Text = Language.Item("nessuna")
                                Else
                                    TableCell.Text = "nessuna"
                                End If
                                If Language.ContainsKey("nessuna") Then
                                    TableCell.ToolTip = Language.Item("nessuna")
                                Else
                                    TableCell.ToolTip = "nessuna"
                                End If
                            Case PWKernel.FunzioniStampe.enumModalitaCopie.PerPezzo
                                If Language.ContainsKey("perpezzo") Then
                                    TableCell.Text = Language.Item("perpezzo")
                                Else
                                    TableCell.Text = "perpezzo"
                                End If
                                If Language.ContainsKey("perpezzo") Then
                                    TableCell.ToolTip = Language.Item("perpezzo")
                                Else
                                    TableCell.ToolTip = "perpezzo"
                                End If
                            Case PWKernel.FunzioniStampe.enumModalitaCopie.PerImballo
                                If Language.ContainsKey("perimballo") Then
                                    TableCell.Text = Language.Item("perimballo")
                                Else
                                    TableCell.Text = "perimballo"
                                End If
                                If Language.ContainsKey("perimballo") Then
                                    TableCell.ToolTip = Language.Item("perimballo")
                                Else
                                    TableCell.ToolTip = "perimballo"
                                End If
                        End Select
                    Else
                        TableCell.Text = ""
                    End If
                    TableRow.Cells.Add(TableCell)
                    If Vis_DescFormato Then
                        TableCell = New System.Web.UI.WebControls.TableCell
                        TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(25)
                        TableCell.CssClass = "textTruncate"
                        TableCell.Text = ConfigurazioneStampa.Formato
                        TableCell.ToolTip = ConfigurazioneStampa.Formato
                        TableRow.Cells.Add(TableCell)
                    Else
                        TableCell = New System.Web.UI.WebControls.TableCell
                        TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(25)
                        TableCell.Text = " "
                        TableRow.Cells.Add(TableCell)
                    End If
                    'Inserimento cella Quantità
                    TableCell = New System.Web.UI.WebControls.TableCell
                    TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(25)
                    TextBoxInput = New System.Web.UI.WebControls.TextBox
                    TextBoxInput.Width = System.Web.UI.WebControls.Unit.Percentage(60)
                    ' This ID pattern must match the client-side fragment added to ParamUrl, which
                    ' looks the element up by this control's ClientID, an underscore and this ID.
                    TextBoxInput.ID = "TextQuantita_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i
                    TextBoxInput.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'" & "decimal" & "');")
                    TextBoxInput.CssClass = "InputWhiteRight"
                    ' A posted value takes priority: commas become dots before Decimal.Parse with
                    ' FormatoDecimali, then the result is rounded to NumeroDecimaliQuantita
                    ' places.
                    If Not If(Request("qtanew_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i), "").Trim = "" Then
                        TextBoxInput.Text = Math.Round(Decimal.Parse(Request("qtanew_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i).Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
                    Else
                        ' Without a posted value, defaults exist only on the first visit: Nessuna
                        ' proposes the whole quantity, PerPezzo 1 per label and PerImballo the
                        ' package-sized QtaEtich; rows added later start empty.
                        If NumEtichetteToStamp = 1 Then
                            If ConfigurazioneStampa.modCopie = PWKernel.FunzioniStampe.enumModalitaCopie.Nessuna Then
                                TextBoxInput.Text = Math.Round(ObjRigaDDtForn.Quantita, NumeroDecimaliQuantita)
                            ElseIf ConfigurazioneStampa.modCopie = PWKernel.FunzioniStampe.enumModalitaCopie.PerPezzo Then
                                TextBoxInput.Text = 1
                            ElseIf ConfigurazioneStampa.modCopie = PWKernel.FunzioniStampe.enumModalitaCopie.PerImballo Then
                                TextBoxInput.Text = Math.Round(QtaEtich, NumeroDecimaliQuantita)
                            End If
                        End If
                    End If
                    TableCell.Controls.Add(TextBoxInput)
                    TableRow.Cells.Add(TableCell)
                    'Inserimento cella Numero Etichette
                    TableCell = New System.Web.UI.WebControls.TableCell
                    TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(18)
                    TextBoxInput = New System.Web.UI.WebControls.TextBox
                    TextBoxInput.Width = System.Web.UI.WebControls.Unit.Percentage(60)
                    TextBoxInput.ID = "TextQuantitaEtich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i
                    TextBoxInput.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'" & "number" & "');")
                    TextBoxInput.CssClass = "InputWhiteRight"
                    If Not If(Request("qtaetich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i), "").Trim = "" Then
                        ' NumberStyles.None accepts digits only, after Trim removes outer spaces,
                        ' so a typed -1 or 1.5 makes Parse throw and the method return Nothing.
                        TextBoxInput.Text = System.Int32.Parse(Trim(Request("qtaetich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i)), System.Globalization.NumberStyles.None)
                    Else
                        ' Paired with the quantity defaults: with quantity 12, Nessuna gives one
                        ' label of 12, PerPezzo 12 labels of 1, and PerImballo NumeroCopie labels
                        ' of QtaEtich.
                        If NumEtichetteToStamp = 1 Then
                            If ConfigurazioneStampa.modCopie = PWKernel.FunzioniStampe.enumModalitaCopie.Nessuna Then
                                TextBoxInput.Text = 1
                            ElseIf ConfigurazioneStampa.modCopie = PWKernel.FunzioniStampe.enumModalitaCopie.PerPezzo Then
                                TextBoxInput.Text = Math.Round(ObjRigaDDtForn.Quantita, 0)
                            ElseIf ConfigurazioneStampa.modCopie = PWKernel.FunzioniStampe.enumModalitaCopie.PerImballo Then
                                TextBoxInput.Text = Math.Round(NumeroCopie, 0)
                            End If
                        End If
                    End If
                    TableCell.Controls.Add(TextBoxInput)
                    TableRow.Cells.Add(TableCell)
                    'Inserimento Button per il cambio riga
                    If QtaResiduaCopie = 0 AndAlso NumeroCopieResidue = 0 Then
                        ParamUrl = ParamUrl & "&qtanew_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i & "').value) +'"
                        ParamUrl = ParamUrl & "&qtaetich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaEtich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i & "').value) +'"
                        ' Only the last row of a block gets the add button, and only that row's
                        ' index is written as the block's row count.
                        If Not i = NumEtichetteToStamp Then
                            TableCell = New System.Web.UI.WebControls.TableCell
                            TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(2)
                            TableCell.Text = "&nbsp;"
                            TableRow.Cells.Add(TableCell)
                            TableInput.Rows.Add(TableRow)
                        Else
                            TableCell = New System.Web.UI.WebControls.TableCell
                            TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(2)
                            ButttonDeleteRow = New System.Web.UI.HtmlControls.HtmlInputButton
                            ButttonDeleteRow.Attributes.Add("class", "ButtonAdd")
                            ParamUrlDeleteRow = ParamUrlDeleteRow & "&numetichtostamp_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "=" & i
                            ' The key is split back into block key and row count in the button
                            ' loop below.
                            ListButton.Add(ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "-" & i, ButttonDeleteRow)
                            TableCell.Controls.Add(ButttonDeleteRow)
                            TableRow.Cells.Add(TableCell)
                            TableInput.Rows.Add(TableRow)
                        End If
                    Else
                        ' Leftover case, reachable only on the first visit. Row 1 is closed with a
                        ' spacer, and a second row with index i + 1 carries QtaResiduaCopie as
                        ' quantity and NumeroCopieResidue as label count. With 25 and capacity 10
                        ' the block shows 10 on 2 labels, then 5 on 1 label.
                        TableCell = New System.Web.UI.WebControls.TableCell
                        TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(2)
                        TableCell.Text = "&nbsp;"
                        TableRow.Cells.Add(TableCell)
                        TableInput.Rows.Add(TableRow)
                        TableRow = New System.Web.UI.WebControls.TableRow
                        TableCell = New System.Web.UI.WebControls.TableCell
                        TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(25)
                        TableCell.CssClass = "textTruncate"
                        TableCell.Text = ""
                        TableRow.Cells.Add(TableCell)
                        TableCell = New System.Web.UI.WebControls.TableCell
                        TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(25)
                        TableCell.Text = " "
                        TableRow.Cells.Add(TableCell)
                        TableCell = New System.Web.UI.WebControls.TableCell
                        TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(25)
                        TextBoxInput = New System.Web.UI.WebControls.TextBox
                        TextBoxInput.Width = System.Web.UI.WebControls.Unit.Percentage(60)
                        TextBoxInput.ID = "TextQuantita_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i + 1
                        TextBoxInput.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'" & "decimal" & "');")
                        TextBoxInput.CssClass = "InputWhiteRight"
                        TextBoxInput.Text = Math.Round(QtaResiduaCopie, NumeroDecimaliQuantita)
                        TableCell.Controls.Add(TextBoxInput)
                        TableRow.Cells.Add(TableCell)
                        TableCell = New System.Web.UI.WebControls.TableCell
                        TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(18)
                        TextBoxInput = New System.Web.UI.WebControls.TextBox
                        TextBoxInput.Width = System.Web.UI.WebControls.Unit.Percentage(60)
                        TextBoxInput.ID = "TextQuantitaEtich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i + 1
                        TextBoxInput.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'" & "number" & "');")
                        TextBoxInput.CssClass = "InputWhiteRight"
                        TextBoxInput.Text = Math.Round(NumeroCopieResidue, NumeroDecimaliQuantita)
                        TableCell.Controls.Add(TextBoxInput)
                        TableRow.Cells.Add(TableCell)
                        ' The textboxes of both rows go into ParamUrl, so neither value is lost
                        ' whichever button posts back.
                        ParamUrl = ParamUrl & "&qtanew_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i & "').value) +'"
                        ParamUrl = ParamUrl & "&qtaetich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaEtich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i & "').value) +'"
                        ParamUrl = ParamUrl & "&qtanew_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i + 1 & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i + 1 & "').value) +'"
                        ParamUrl = ParamUrl & "&qtaetich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i + 1 & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaEtich_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "_" & i + 1 & "').value) +'"
                        TableCell = New System.Web.UI.WebControls.TableCell
                        TableCell.Width = System.Web.UI.WebControls.Unit.Percentage(2)
                        ButttonDeleteRow = New System.Web.UI.HtmlControls.HtmlInputButton
                        ButttonDeleteRow.Attributes.Add("class", "ButtonAdd")
                        ' The block's row count is written as i + 1 = 2, so the next render
                        ' rebuilds both rows from posted values instead of computing the split
                        ' again.
                        ParamUrlDeleteRow = ParamUrlDeleteRow & "&numetichtostamp_" & ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "=" & i + 1
                        ListButton.Add(ObjRigaDDtForn.Prodotto & "_" & ObjRigaDDtForn.ChiaveTestataLotto & "_" & ConfigurazioneStampa.Chiave & "-" & i + 1, ButttonDeleteRow)
                        TableCell.Controls.Add(ButttonDeleteRow)
                        TableRow.Cells.Add(TableCell)
                        TableInput.Rows.Add(TableRow)
                    End If
                Next
            Next


            'Generazione dei button
            For Each Button As Collections.DictionaryEntry In ListButton
                Dim itmButton As System.Web.UI.HtmlControls.HtmlInputButton = Button.Value
                ' The key is product_lot_configuration-row: split at the last "-", which a product code such as H4-P1 may also hold.
                Dim Chiave As String = Button.Key.ToString.Remove(Button.Key.ToString.LastIndexOf("-")), Indice As String = Button.Key.ToString.Substring(Button.Key.ToString.LastIndexOf("-") + 1)
                ' Raises only this block's count by one: for key P_L_7-2 the pair
                ' "&numetichtostamp_P_L_7=2" becomes "=3", while the pairs of other blocks stay as
                ' they are.
                Dim ParamUrlDeleteRow_itm As String = ParamUrlDeleteRow.Replace("&numetichtostamp_" & Chiave & "=" & Indice, "&numetichtostamp_" & Chiave & "=" & CDbl(Indice) + 1)
                ' Deactivates the window's key lists, then passes the rebuilt URL to AjaxExecute
                ' with the encoded container2 request value, POST and the windowlistastamp window
                ' name.
                itmButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & ParamUrl & ParamUrlDeleteRow_itm & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlistastamp');")
            Next

            'Generazione del button di submit
            TableRow = New System.Web.UI.WebControls.TableRow
            TableCell = New System.Web.UI.WebControls.TableCell
            ' Spans the five cells of each row: mode, format, quantity, label count and the spacer
            ' or add-button cell.
            TableCell.ColumnSpan = 5
            TableCell.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right
            'Inserimento cella bottone
            Dim ButtonSubmit As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonSubmit.ID = "ButtonConferma"
            ButtonSubmit.Attributes.Add("class", "ButtonBlue")
            ' Posts the same URL as the add buttons, but with the row counts unchanged and
            ' confermato=true appended.
            ButtonSubmit.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & ParamUrl & ParamUrlDeleteRow & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlistastamp');")
            If Language.ContainsKey("conferma") Then
                ButtonSubmit.Value = Language.Item("conferma")
            Else
                ButtonSubmit.Value = "conferma"
            End If
            TableCell.Controls.Add(ButtonSubmit)
            TableRow.Cells.Add(TableCell)
            TableInput.Rows.Add(TableRow)

            Return TableInput
        Catch ex As Exception
            ' Any failure, including the parse errors above, is logged with the current user and
            ' yields Nothing instead of a partly built table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
