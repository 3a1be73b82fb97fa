' Builds the server-side table for a production-deposit variants window. For each entry of
' HashVarianti it loads the deposit by its key and writes a header row with the deposit quantity.
' It then writes one editable row per stored variant, followed by NMaxVarianti spare rows that are
' refilled from posted form values. Each row has a variant text box, deposited-quantity and
' scrap-quantity boxes, and plus/minus buttons; their inline scripts show or hide neighbouring
' rows, clear fields and call CostruisciHiddenRighe. Initial visibility of rows and buttons comes
' from the active row in HashVarAtt and the posted comma-separated list hdrighe_{key}, so rows
' listed there stay open across a postback. Any exception is logged and the function returns
' Nothing.
Imports PWKernel
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "VersamentoProduzione"

#Region "Varianti"
    ''' <summary>
    ''' HashVarianti maps a deposit key to an ArrayList of VarianteVersProduzione. HashVarAtt maps a
    ''' deposit key to its active row index. NMaxVarianti is the number of spare rows appended after
    ''' the stored variants of each deposit.
    ''' </summary>
    Private Function GeneraWindowVariantiVers_Tabella_Body(ByRef DBData As OdbcConnection, HashVarianti As Hashtable, NMaxVarianti As Integer, HashVarAtt As Hashtable) As WebControls.Table
        Try

            Dim TableBody As New Table
            TableBody.CssClass = "PadTable"
            TableBody.Width = Unit.Percentage(100)

            Dim RowBody As New TableRow
            Dim CellBody As New TableCell
            CellBody.CssClass = "PadCell"

            ' Reused for every button's onclick script; each button rebuilds it from scratch with
            ' a plain assignment before appending more statements.
            Dim ActionUp As String = ""

            Dim btnP As HtmlControls.HtmlInputButton = Nothing
            Dim txt As WebControls.TextBox = Nothing

            Dim dettaglio As New WebControls.Table
            dettaglio.CssClass = "WhiteTable"

            Dim Rowdettaglio As WebControls.TableRow = Nothing
            Dim Celldettaglio As WebControls.TableCell = Nothing

            Dim VersProd As FunzioniOrdiniProduzione.VersamentoProduzione = Nothing

            Dim ListaVarianti As ArrayList = Nothing
            Dim RigheVar As Integer = 0
            ' Becomes True after the first row of the whole call is built and is never reset
            ' inside the outer loop, so for every later deposit entry it is already True at that
            ' entry's first row.
            Dim hideplus As Boolean = False
            Dim k As Integer = 0
            ' Active row index for the current deposit; it decides which row initially shows its
            ' plus/minus buttons.
            Dim attiva As Integer = 0

            ' RigheVar counts the stored variant rows of this deposit, so the spare rows that
            ' follow are numbered from RigheVar + 1 onwards.
            For Each h As DictionaryEntry In HashVarianti
                RigheVar = 0
                ' A non-positive Chiave is treated as "not found". The exception thrown here is
                ' caught by the outer Catch, so one bad key discards the whole table and the
                ' caller receives Nothing.
                VersProd = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(DBData, h.Key)
                If VersProd.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaVersamentoProduzione_" & h.Key)
                End If
                ' Converting the Hashtable value to Integer turns a missing key (Nothing) into 0.
                ' The lookup uses VersProd.Chiave, so the stored keys must have the same boxed
                ' type to match.
                attiva = HashVarAtt(VersProd.Chiave)
                Rowdettaglio = New WebControls.TableRow
                Celldettaglio = New WebControls.TableCell
                ' Spans the eight cells of a variant row, whose widths 19+15+15+15+10+10+10+6 add
                ' up to 100 percent.
                Celldettaglio.ColumnSpan = 8
                Celldettaglio.CssClass = "BoldCell"
                ' Each label is read from the Language dictionary and falls back to the lookup key
                ' itself when no translation exists.
                If Language.ContainsKey("quantita") Then
                    Celldettaglio.Text = Language.Item("quantita")
                Else
                    Celldettaglio.Text = "quantita"
                End If
                ' N0 formats with group separators and no decimals under the current culture; for
                ' example, 1234.6 shows as 1,235 with an English culture.
                Celldettaglio.Text &= " " & VersProd.Quantita.ToString("N0")
                Rowdettaglio.Cells.Add(Celldettaglio)
                dettaglio.Rows.Add(Rowdettaglio)

                ' A Nothing or empty list skips the stored-row loop and leaves RigheVar at 0, so
                ' the spare rows are numbered 1 to NMaxVarianti.
                ListaVarianti = h.Value

                If Not ListaVarianti Is Nothing AndAlso ListaVarianti.Count > 0 Then
                    For Each Var As FunzioniOrdiniProduzione.VarianteVersProduzione In ListaVarianti
                        RigheVar += 1
                        Rowdettaglio = New WebControls.TableRow
                        ' In VB, + binds tighter than &, so the index is added before
                        ' concatenation. With KVersamento 10 and RigheVar 3 the ID is Row_10_3.
                        ' The client scripts find elements as ClientID & "_" & this ID, so the
                        ' Row_/TextVar_/TextQtaVers_/TextQtaSc_/BtnP_/BtnM_ key_index pattern must
                        ' stay consistent everywhere.
                        Rowdettaglio.ID = "Row_" & Var.KVersamento & "_" & RigheVar

                        Celldettaglio = New WebControls.TableCell
                        Celldettaglio.CssClass = "BlueCell textTruncate"
                        Celldettaglio.Width = Unit.Percentage(19)
                        If Language.ContainsKey("variante") Then
                            Celldettaglio.Text = Language.Item("variante")
                        Else
                            Celldettaglio.Text = "variante"
                        End If
                        Rowdettaglio.Cells.Add(Celldettaglio)

                        Celldettaglio = New WebControls.TableCell
                        Celldettaglio.CssClass = "BlueCell textTruncate"
                        Celldettaglio.Width = Unit.Percentage(15)
                        txt = New TextBox
                        ' Stored rows take their values from the VarianteVersProduzione object
                        ' rather than from posted fields, so edits to them are not re-read here on
                        ' postback.
                        txt.ID = "TextVar_" & Var.KVersamento & "_" & RigheVar
                        txt.CssClass = "InputWhite"
                        txt.Width = Unit.Percentage(90)
                        txt.Text = Var.Variante
                        Celldettaglio.Controls.Add(txt)
                        Rowdettaglio.Cells.Add(Celldettaglio)

                        Celldettaglio = New WebControls.TableCell
                        Celldettaglio.CssClass = "BlueCell textTruncate"
                        Celldettaglio.Width = Unit.Percentage(15)
                        Celldettaglio.Text = " "
                        Rowdettaglio.Cells.Add(Celldettaglio)

                        Celldettaglio = New WebControls.TableCell
                        Celldettaglio.Width = Unit.Percentage(15)
                        Celldettaglio.CssClass = "BlueCell textTruncate"
                        If Language.ContainsKey("qtavers") Then
                            Celldettaglio.Text = Language.Item("qtavers")
                        Else
                            Celldettaglio.Text = "qtavers"
                        End If

                        Rowdettaglio.Cells.Add(Celldettaglio)

                        Celldettaglio = New WebControls.TableCell
                        Celldettaglio.Width = Unit.Percentage(10)
                        txt = New TextBox
                        txt.ID = "TextQtaVers_" & Var.KVersamento & "_" & RigheVar
                        ' The keyup handler restricts typing to decimal input on the client; the
                        ' server still parses spare-row values itself further down.
                        txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                        txt.CssClass = "InputWhiteRight"
                        txt.Width = Unit.Percentage(90)
                        ' The rounded number is converted to text implicitly, so the shown decimal
                        ' separator follows the current culture.
                        txt.Text = Math.Round(Var.QuantitaVersata, NumeroDecimaliQuantita)
                        Celldettaglio.Controls.Add(txt)
                        Rowdettaglio.Cells.Add(Celldettaglio)

                        Celldettaglio = New WebControls.TableCell
                        Celldettaglio.Width = Unit.Percentage(10)
                        Celldettaglio.CssClass = "BlueCell textTruncate"
                        If Language.ContainsKey("qscarti") Then
                            Celldettaglio.Text = Language.Item("qscarti")
                        Else
                            Celldettaglio.Text = "qscarti"
                        End If

                        Rowdettaglio.Cells.Add(Celldettaglio)

                        Celldettaglio = New WebControls.TableCell
                        Celldettaglio.Width = Unit.Percentage(10)
                        txt = New TextBox
                        txt.ID = "TextQtaSc_" & Var.KVersamento & "_" & RigheVar
                        txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                        txt.CssClass = "InputWhiteRight"
                        txt.Width = Unit.Percentage(90)
                        txt.Text = Math.Round(Var.QuantitaScarti, NumeroDecimaliQuantita)
                        Celldettaglio.Controls.Add(txt)
                        Rowdettaglio.Cells.Add(Celldettaglio)

                        Celldettaglio = New WebControls.TableCell
                        Celldettaglio.Width = Unit.Percentage(6)

                        btnP = New HtmlControls.HtmlInputButton
                        btnP.Attributes.Add("class", "ButtonAdd")
                        ' The plus button's client ID is ClientID_BtnP_key_n. The scripts of the
                        ' neighbouring rows' minus buttons look for exactly this ID to show it
                        ' again.
                        btnP.ID = "BtnP_" & Var.KVersamento & "_" & RigheVar
                        ' Plus reveals the next row, n+1, and passes true and n+1 to
                        ' CostruisciHiddenRighe for the HD_ element of this key. It then hides its
                        ' own plus and minus, so only the newly opened row keeps the controls. For
                        ' the last stored row, n+1 is the first spare row, but only if KVersamento
                        ' equals VersProd.Chiave, because spare rows are named with the latter.
                        ActionUp = "$('" & ClientID & "_Row_" & Var.KVersamento & "_" & RigheVar + 1 & "').show();" & _
                            "CostruisciHiddenRighe('" & ClientID & "_HD_" & Var.KVersamento & "',true,'" & RigheVar + 1 & "');"
                        ActionUp &= "if($('" & ClientID & "_BtnP_" & Var.KVersamento & "_" & RigheVar & "') != undefined){" & _
                            "$('" & ClientID & "_BtnP_" & Var.KVersamento & "_" & RigheVar & "').hide();}"

                        ActionUp &= "if($('" & ClientID & "_BtnM_" & Var.KVersamento & "_" & RigheVar & "') != undefined){" & _
                            "$('" & ClientID & "_BtnM_" & Var.KVersamento & "_" & RigheVar & "').hide();}"

                        btnP.Attributes.Add("onclick", ActionUp)
                        ' On a first render (no hdrighe posted), only the row whose index equals
                        ' attiva shows its plus. For example, with attiva 2 and three variants,
                        ' only row 2 shows it. Once hdrighe is posted, every stored row's plus
                        ' starts hidden.
                        If RigheVar = attiva AndAlso (Request.Item("hdrighe_" & Var.KVersamento) & "").Trim = "" Then
                            btnP.Attributes.Add("style", "display:block;float:left;")
                        Else
                            btnP.Attributes.Add("style", "display:none;")
                        End If
                        Celldettaglio.Controls.Add(btnP)

                        ' The btnP variable is reused for the minus button, after the plus button
                        ' has already been added to the cell.
                        btnP = New HtmlControls.HtmlInputButton
                        btnP.ID = "BtnM_" & Var.KVersamento & "_" & RigheVar
                        btnP.Attributes.Add("class", "ButtonDelete")
                        ' Minus hides its own row, passes false and its own index to
                        ' CostruisciHiddenRighe, and restores the previous row's plus.
                        ActionUp = "$('" & ClientID & "_Row_" & Var.KVersamento & "_" & RigheVar & "').hide();" & _
                            "CostruisciHiddenRighe('" & ClientID & "_HD_" & Var.KVersamento & "',false,'" & RigheVar & "');"
                        ActionUp &= "if($('" & ClientID & "_BtnP_" & Var.KVersamento & "_" & RigheVar - 1 & "') != undefined){" & _
                            "$('" & ClientID & "_BtnP_" & Var.KVersamento & "_" & RigheVar - 1 & "').show();}"
                        ' Removing row 2 does not re-show row 1's minus, so the first row can
                        ' never lose its minus-less state by this route.
                        If RigheVar <> 2 Then
                            ActionUp &= "if($('" & ClientID & "_BtnM_" & Var.KVersamento & "_" & RigheVar - 1 & "') != undefined){" & _
                                "$('" & ClientID & "_BtnM_" & Var.KVersamento & "_" & RigheVar - 1 & "').show();}"
                        End If
                        ' The three inputs of a removed row are blanked so that hidden rows carry
                        ' no values back to the server.
                        ActionUp &= "$('" & ClientID & "_TextVar_" & Var.KVersamento & "_" & RigheVar & "').value='';"
                        ActionUp &= "$('" & ClientID & "_TextQtaSc_" & Var.KVersamento & "_" & RigheVar & "').value='';"
                        ActionUp &= "$('" & ClientID & "_TextQtaVers_" & Var.KVersamento & "_" & RigheVar & "').value='';"
                        btnP.Attributes.Add("onclick", ActionUp)
                        ' The minus starts visible only if an earlier row was already built in
                        ' this call (hideplus), this row is the active one, and the next index is
                        ' not in the posted list. For example, hdrighe "4,5" becomes ",4,5,",
                        ' which contains ",4," but not ",14,", so the commas prevent partial
                        ' matches.
                        If hideplus AndAlso RigheVar = attiva AndAlso Not ("," & (Request.Item("hdrighe_" & Var.KVersamento) & "").Trim & ",").Contains("," & RigheVar + 1 & ",") Then
                            btnP.Attributes.Add("style", "display:block;float:left;")
                        Else
                            btnP.Attributes.Add("style", "display:none;")
                        End If

                        Celldettaglio.Controls.Add(btnP)

                        Rowdettaglio.Cells.Add(Celldettaglio)

                        dettaglio.Rows.Add(Rowdettaglio)

                        ' Set after the row is added, so the first row built in the call sees
                        ' hideplus False in its minus-visibility test.
                        hideplus = True
                    Next

                End If

                'Va aggiunta qualche riga?

                For r As Integer = 1 To NMaxVarianti
                    ' Spare rows are always emitted for every deposit up to NMaxVarianti; whether
                    ' each one starts hidden is decided below.
                    Rowdettaglio = New WebControls.TableRow
                    ' When stored variants exist, a spare row is visible only if its index is in
                    ' the posted hdrighe list. With no list, every spare row starts hidden.
                    If Not ListaVarianti Is Nothing AndAlso ListaVarianti.Count > 0 Then
                        If ("," & (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim & ",").Contains("," & RigheVar + r & ",") Then
                            Rowdettaglio.Attributes.Add("style", "display:table-row")
                        Else
                            Rowdettaglio.Attributes.Add("style", "display:none")
                        End If
                    Else
                        ' With no stored variants and nothing posted, only the rows with r > 2 get
                        ' display:none, so spare rows 1 and 2 start visible. By r = 2, hideplus is
                        ' always True, because it is set at the end of each iteration.
                        If (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim = "" Then
                            If hideplus AndAlso r > 2 Then
                                Rowdettaglio.Attributes.Add("style", "display:none")
                            End If
                        Else
                            ' After a postback with no stored variants, the posted list alone
                            ' decides visibility. RigheVar is 0 here, so the tested index is
                            ' simply r.
                            If ("," & (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim & ",").Contains("," & RigheVar + r & ",") Then
                                Rowdettaglio.Attributes.Add("style", "display:table-row")
                            Else
                                Rowdettaglio.Attributes.Add("style", "display:none")
                            End If
                        End If
                    End If
                    ' The index is RigheVar + r. For example, with three stored variants and r =
                    ' 2, the ID is Row_key_5, which continues the numbering of the stored rows.
                    Rowdettaglio.ID = "Row_" & VersProd.Chiave & "_" & RigheVar + r

                    Celldettaglio = New WebControls.TableCell
                    Celldettaglio.CssClass = "BlueCell textTruncate"
                    Celldettaglio.Width = Unit.Percentage(19)
                    If Language.ContainsKey("variante") Then
                        Celldettaglio.Text = Language.Item("variante")
                    Else
                        Celldettaglio.Text = "variante"
                    End If

                    Rowdettaglio.Cells.Add(Celldettaglio)

                    Celldettaglio = New WebControls.TableCell
                    Celldettaglio.CssClass = "BlueCell textTruncate"
                    Celldettaglio.Width = Unit.Percentage(15)
                    txt = New TextBox
                    txt.ID = "TextVar_" & VersProd.Chiave & "_" & RigheVar + r
                    txt.CssClass = "InputWhite"
                    txt.Width = Unit.Percentage(90)
                    ' The spare inputs are refilled from posted fields named
                    ' variante_/qtavers_/qtasc_ key_index, whose names differ from these controls'
                    ' IDs. Blank or whitespace-only values leave the box empty.
                    If (Request.Item("variante_" & VersProd.Chiave & "_" & RigheVar + r) & "").Trim <> "" Then
                        txt.Text = (Request.Item("variante_" & VersProd.Chiave & "_" & RigheVar + r) & "").Trim
                    End If

                    Celldettaglio.Controls.Add(txt)
                    Rowdettaglio.Cells.Add(Celldettaglio)

                    Celldettaglio = New WebControls.TableCell
                    Celldettaglio.CssClass = "BlueCell textTruncate"
                    Celldettaglio.Width = Unit.Percentage(15)
                    Celldettaglio.Text = " "
                    Rowdettaglio.Cells.Add(Celldettaglio)

                    Celldettaglio = New WebControls.TableCell
                    Celldettaglio.Width = Unit.Percentage(15)
                    Celldettaglio.CssClass = "BlueCell textTruncate"
                    If Language.ContainsKey("qtavers") Then
                        Celldettaglio.Text = Language.Item("qtavers")
                    Else
                        Celldettaglio.Text = "qtavers"
                    End If
                    Rowdettaglio.Cells.Add(Celldettaglio)

                    Celldettaglio = New WebControls.TableCell
                    Celldettaglio.Width = Unit.Percentage(10)
                    txt = New TextBox
                    txt.ID = "TextQtaVers_" & VersProd.Chiave & "_" & RigheVar + r
                    txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    txt.CssClass = "InputWhiteRight"
                    txt.Width = Unit.Percentage(90)
                    If (Request.Item("qtavers_" & VersProd.Chiave & "_" & RigheVar + r) & "").Trim <> "" Then
                        ' Commas are replaced by dots before Decimal.Parse with FormatoDecimali,
                        ' so "2,125" is parsed from "2.125". Decimal Math.Round rounds half to
                        ' even, so with NumeroDecimaliQuantita 2 it gives 2.12. Unparseable text
                        ' throws, and the whole table comes back as Nothing.
                        txt.Text = Math.Round(Decimal.Parse((Request.Item("qtavers_" & VersProd.Chiave & "_" & RigheVar + r) & "").Trim.Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
                    End If
                    Celldettaglio.Controls.Add(txt)
                    Rowdettaglio.Cells.Add(Celldettaglio)

                    Celldettaglio = New WebControls.TableCell
                    Celldettaglio.Width = Unit.Percentage(10)
                    Celldettaglio.CssClass = "BlueCell textTruncate"
                    If Language.ContainsKey("qscarti") Then
                        Celldettaglio.Text = Language.Item("qscarti")
                    Else
                        Celldettaglio.Text = "qscarti"
                    End If

                    Rowdettaglio.Cells.Add(Celldettaglio)

                    Celldettaglio = New WebControls.TableCell
                    Celldettaglio.Width = Unit.Percentage(10)
                    txt = New TextBox
                    txt.ID = "TextQtaSc_" & VersProd.Chiave & "_" & RigheVar + r
                    txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    txt.CssClass = "InputWhiteRight"
                    txt.Width = Unit.Percentage(90)
                    ' Same parsing and rounding as the deposited quantity, applied to the posted
                    ' scrap value.
                    If (Request.Item("qtasc_" & VersProd.Chiave & "_" & RigheVar + r) & "").Trim <> "" Then
                        txt.Text = Math.Round(Decimal.Parse((Request.Item("qtasc_" & VersProd.Chiave & "_" & RigheVar + r) & "").Trim.Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
                    End If
                    Celldettaglio.Controls.Add(txt)
                    Rowdettaglio.Cells.Add(Celldettaglio)

                    Celldettaglio = New WebControls.TableCell
                    Celldettaglio.Width = Unit.Percentage(6)
                    btnP = New HtmlControls.HtmlInputButton
                    ' The spare-row plus uses VersProd.Chiave in its ID, matching the spare row
                    ' IDs above.
                    btnP.ID = "BtnP_" & VersProd.Chiave & "_" & RigheVar + r

                    btnP.Attributes.Add("class", "ButtonAdd")
                    ' Spare-row plus reveals row RigheVar + r + 1. On the last spare row this
                    ' targets an index beyond the rows built for this deposit.
                    ActionUp = "$('" & ClientID & "_Row_" & VersProd.Chiave & "_" & RigheVar + r + 1 & "').show();"
                    ActionUp &= "if($('" & ClientID & "_BtnP_" & VersProd.Chiave & "_" & RigheVar + r & "') != undefined)" & _
                        "{$('" & ClientID & "_BtnP_" & VersProd.Chiave & "_" & RigheVar + r & "').hide();}"
                    ' The last spare row's plus stays hidden once the posted list contains
                    ' that row. Otherwise plus is hidden when the next row is already listed
                    ' as shown. With attiva 0 it also stays hidden on the first spare row.
                    If r <> NMaxVarianti OrElse Not ("," & (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim & ",").Contains("," & RigheVar + r & ",") Then
                        If attiva = 0 Then
                            If ("," & (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim & ",").Contains("," & RigheVar + r + 1 & ",") Then
                                btnP.Attributes.Add("style", "display:none;")
                            Else
                                If r >= 2 Then
                                    btnP.Attributes.Add("style", "display:block;float:left;")
                                Else
                                    btnP.Attributes.Add("style", "display:none;")
                                End If
                            End If
                        Else

                            If ("," & (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim & ",").Contains("," & RigheVar + r + 1 & ",") Then
                                btnP.Attributes.Add("style", "display:none;")
                            Else
                                btnP.Attributes.Add("style", "display:block;float:left;")
                            End If
                        End If
                    Else
                        btnP.Attributes.Add("style", "display:none;")
                    End If

                    ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r & "')!= undefined){$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r & "').hide();}"
                    ' The call passes true and the newly revealed index. It comes after the hide
                    ' statements, so the script order differs from the stored-row plus, which
                    ' calls it first.
                    ActionUp &= "CostruisciHiddenRighe('" & ClientID & "_HD_" & VersProd.Chiave & "',true,'" & RigheVar + r + 1 & "');"
                    btnP.Attributes.Add("onclick", ActionUp)

                    Celldettaglio.Controls.Add(btnP)

                    btnP = New HtmlControls.HtmlInputButton
                    ' Minus on a spare row hides that row and shows the previous row's plus. For r
                    ' = 1 the previous index is RigheVar, which is the last stored row, or 0 when
                    ' there are none.
                    btnP.ID = "BtnM_" & VersProd.Chiave & "_" & RigheVar + r

                    btnP.Attributes.Add("class", "ButtonDelete")
                    ActionUp = "$('" & ClientID & "_Row_" & VersProd.Chiave & "_" & RigheVar + r & "').hide();"
                    ActionUp &= "if($('" & ClientID & "_BtnP_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined)" & _
                        "{$('" & ClientID & "_BtnP_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                    ' This test looks for NMaxVarianti itself in the posted list, not the row's
                    ' own index RigheVar + r. The two coincide only when RigheVar is 0 and r is
                    ' the last spare row.
                    If r <> NMaxVarianti OrElse Not ("," & (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim & ",").Contains("," & NMaxVarianti & ",") Then
                        If attiva = 0 Then

                            ' When attiva is 0 and a list was posted, the minus is hidden if the
                            ' next row is listed. Otherwise it is shown from r = 2 onwards. The
                            ' previous minus is re-shown only when r - 1 > 1, so spare row 1's
                            ' minus is never restored by this script.
                            If (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim <> "" Then
                                If ("," & (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim & ",").Contains("," & RigheVar + r + 1 & ",") Then
                                    btnP.Attributes.Add("style", "display:none;")
                                    If r - 1 > 1 Then
                                        ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                                    End If
                                Else
                                    If r > 1 Then
                                        btnP.Attributes.Add("style", "display:block;float:left;")
                                    Else
                                        btnP.Attributes.Add("style", "display:none;")
                                    End If
                                    If r - 1 > 1 Then
                                        ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                                    End If
                                End If
                            Else
                                ' With attiva 0 and nothing posted, the minus starts visible.
                                ' Because attiva is 0, the nested test below appends the
                                ' show-previous-minus script in both of its arms.
                                btnP.Attributes.Add("style", "display:block;float:left;")

                                ' Re-showing the previous minus is skipped only when the previous
                                ' index is the active row and that row is row 1.
                                If RigheVar + r - 1 <> attiva Then
                                    ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                                Else
                                    If attiva <> 1 Then
                                        ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                                    End If
                                End If
                            End If
                        Else

                            ' With a non-zero attiva, the minus is hidden when the next row is
                            ' already listed and shown otherwise. Both arms apply the same
                            ' "previous is active row 1" exception to re-showing the previous
                            ' minus.
                            If ("," & (Request.Item("hdrighe_" & VersProd.Chiave) & "").Trim & ",").Contains("," & RigheVar + r + 1 & ",") Then
                                btnP.Attributes.Add("style", "display:none;")
                                If RigheVar + r - 1 <> attiva Then
                                    ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                                Else
                                    If attiva <> 1 Then
                                        ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                                    End If
                                End If
                            Else
                                btnP.Attributes.Add("style", "display:block;float:left;")
                                If RigheVar + r - 1 <> attiva Then
                                    ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                                Else
                                    If attiva <> 1 Then
                                        ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' On the last spare row, when NMaxVarianti is listed, the minus is always
                        ' visible and always re-shows the previous row's minus.
                        btnP.Attributes.Add("style", "display:block;float:left;")
                        ActionUp &= "if($('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "') != undefined)" & _
                            "{$('" & ClientID & "_BtnM_" & VersProd.Chiave & "_" & RigheVar + r - 1 & "').show();}"
                    End If
                    ' Clearing the inputs and then passing false with this row's index mirrors the
                    ' plus script, which passes true with the next index.
                    ActionUp &= "$('" & ClientID & "_TextVar_" & VersProd.Chiave & "_" & RigheVar + r & "').value='';"
                    ActionUp &= "$('" & ClientID & "_TextQtaSc_" & VersProd.Chiave & "_" & RigheVar + r & "').value='';"
                    ActionUp &= "$('" & ClientID & "_TextQtaVers_" & VersProd.Chiave & "_" & RigheVar + r & "').value='';"
                    ' This call comes last in the minus script, after the fields are blanked,
                    ' unlike the stored-row minus, which calls it right after hiding the row.
                    ActionUp &= "CostruisciHiddenRighe('" & ClientID & "_HD_" & VersProd.Chiave & "',false,'" & RigheVar + r & "');"
                    btnP.Attributes.Add("onclick", ActionUp)
                    Celldettaglio.Controls.Add(btnP)

                    Rowdettaglio.Cells.Add(Celldettaglio)

                    dettaglio.Rows.Add(Rowdettaglio)
                    hideplus = True
                Next


            Next

            ' All deposits share the single dettaglio table, which is wrapped in a one-cell
            ' PadTable to give the window body.
            CellBody.Controls.Add(dettaglio)
            RowBody.Cells.Add(CellBody)
            TableBody.Rows.Add(RowBody)

            Return TableBody
        Catch ex As Exception
            ' The error is logged with the current user, and Nothing is returned instead of a
            ' partial table, so callers must check for Nothing before adding the result.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

End Class
