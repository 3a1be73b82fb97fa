' Builds the server-side controls of a window for editing the variants of a production phase: a
' body table of variant rows, a footer with a confirm button, and a check function. The body first
' emits one filled row per variant in the supplied list. It then adds NumVariantiMax blank rows
' numbered after them, each with a text box for the variant and three decimal boxes bound to
' Quantita, QuantitaVersata and QuantitaScarti. The posted field hdrighe is read as a
' comma-separated list of row numbers, and it decides which rows and which add/delete buttons
' start visible. Each button's onclick script shows or hides rows in the browser and reports the
' change through CostruisciHiddenRighe, while blank rows are refilled from posted fields such as
' qta_3 so a redisplay keeps what was typed.
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web
Imports Newtonsoft
Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Varianti Fase Sezione"

    ''' <summary>
    ''' Returns a full-width outer table whose single cell holds the inner variant table, or Nothing
    ''' after logging if anything throws. ObjFase is read only for Chiave, which names the client
    ''' control passed to CostruisciHiddenRighe. NumVarAtt is the row number whose buttons are the
    ''' candidates to be shown on first display. Row numbering runs through both loops: existing
    ''' variants take 1..Count, and blank rows continue from Count + 1.
    ''' </summary>
    Private Function GeneraWindowVariantiFase_Tabella_Body(ByRef DBData As OdbcConnection, ByVal ListaVarianti As ArrayList, ByVal NumVariantiMax As Integer, ByVal ObjFase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione, ByVal NumVarAtt As Integer) As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "PadCell"
            Dim NomeFunzione As String = ""
            Dim ButtonAction As HtmlControls.HtmlInputButton = Nothing
            Dim TextBoxControl As TextBox = Nothing
            Dim TabellaVariante As New Table
            TabellaVariante.CssClass = "WhiteTable"
            Dim RigaVariante As TableRow = Nothing
            Dim CellaVariante As TableCell = Nothing
            Dim NumeroRigaVar As Integer = 0
            ' False until the first row has been added, then true for the rest of the call. In the
            ' variant loop it keeps row 1 from ever showing a delete button. In the blank-row loop
            ' with an empty list it is already true from I = 2 on.
            Dim LastRighecondizionate As Boolean = False
            Dim NumeroRiga As Integer = 0
            Dim VarianteFase As PWKernel.FunzioniOrdiniProduzione.VarianteFaseDiProduzione
            ' A null or empty list skips this loop, so NumeroRigaVar stays 0 and the blank rows
            ' are numbered from 1.
            If ListaVarianti IsNot Nothing AndAlso ListaVarianti.Count > 0 Then
                For Each RigaListaVariante As PWKernel.FunzioniOrdiniProduzione.VarianteFaseDiProduzione In ListaVarianti
                    VarianteFase = RigaListaVariante
                    NumeroRigaVar += 1
                    RigaVariante = New TableRow
                    ' The client scripts below rebuild each element id as Me.ClientID, an
                    ' underscore and this server ID. The prefixes Row_, TextVar_, TextQta_,
                    ' TextQtaVers_, TextQtaSc_, BtnP_ and BtnM_ must therefore match the script
                    ' strings exactly.
                    RigaVariante.ID = "Row_" & NumeroRigaVar
                    CellaVariante = New TableCell
                    CellaVariante.CssClass = "BlueCell textTruncate"
                    CellaVariante.Width = Unit.Percentage(10)
                    ' Every label is looked up in Language, and the key itself is shown as text
                    ' when no translation exists.
                    If Language.ContainsKey("variante") Then
                        CellaVariante.Text = Language("variante")
                    Else
                        CellaVariante.Text = "variante"
                    End If
                    RigaVariante.Cells.Add(CellaVariante)
                    CellaVariante = New TableCell
                    CellaVariante.CssClass = "BlueCell textTruncate"
                    CellaVariante.Width = Unit.Percentage(15)
                    TextBoxControl = New TextBox
                    TextBoxControl.ID = "TextVar_" & NumeroRigaVar
                    TextBoxControl.CssClass = "InputWhite"
                    TextBoxControl.Width = Unit.Percentage(90)
                    TextBoxControl.Text = VarianteFase.Variante
                    CellaVariante.Controls.Add(TextBoxControl)
                    RigaVariante.Cells.Add(CellaVariante)
                    CellaVariante = New TableCell
                    CellaVariante.CssClass = "BlueCell textTruncate"
                    CellaVariante.Width = Unit.Percentage(13)
                    ' Empty spacer cell that keeps the column widths in line with the blank rows.
                    CellaVariante.Text = " "
                    RigaVariante.Cells.Add(CellaVariante)
                    CellaVariante = New TableCell
                    CellaVariante.Width = Unit.Percentage(6)
                    CellaVariante.CssClass = "BlueCell textTruncate"
                    If Language.ContainsKey("qta") Then
                        CellaVariante.Text = Language("qta")
                    Else
                        CellaVariante.Text = "qta"
                    End If
                    RigaVariante.Cells.Add(CellaVariante)
                    CellaVariante = New TableCell
                    CellaVariante.Width = Unit.Percentage(10)
                    TextBoxControl = New TextBox
                    TextBoxControl.ID = "TextQta_" & NumeroRigaVar
                    ' CheckTextBoxValue runs in the browser on each key release; blank rows are
                    ' still parsed on the server below.
                    TextBoxControl.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextBoxControl.CssClass = "InputWhiteRight"
                    TextBoxControl.Width = Unit.Percentage(90)
                    ' The rounded number becomes text through VB's implicit conversion, so its
                    ' decimal separator follows the current culture. For example, 1.256 with two
                    ' decimals is shown as 1.26.
                    TextBoxControl.Text = Math.Round(VarianteFase.Quantita, NumeroDecimaliQuantita)
                    CellaVariante.Controls.Add(TextBoxControl)
                    RigaVariante.Cells.Add(CellaVariante)
                    CellaVariante = New TableCell
                    CellaVariante.Width = Unit.Percentage(10)
                    CellaVariante.CssClass = "BlueCell textTruncate"
                    If Language.ContainsKey("qtavers") Then
                        CellaVariante.Text = Language("qtavers")
                    Else
                        CellaVariante.Text = "qtavers"
                    End If
                    RigaVariante.Cells.Add(CellaVariante)
                    CellaVariante = New TableCell
                    CellaVariante.Width = Unit.Percentage(10)
                    TextBoxControl = New TextBox
                    TextBoxControl.ID = "TextQtaVers_" & NumeroRigaVar
                    TextBoxControl.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextBoxControl.CssClass = "InputWhiteRight"
                    TextBoxControl.Width = Unit.Percentage(90)
                    TextBoxControl.Text = Math.Round(VarianteFase.QuantitaVersata, NumeroDecimaliQuantita)
                    CellaVariante.Controls.Add(TextBoxControl)
                    RigaVariante.Cells.Add(CellaVariante)
                    CellaVariante = New TableCell
                    CellaVariante.Width = Unit.Percentage(10)
                    CellaVariante.CssClass = "BlueCell textTruncate"
                    If Language.ContainsKey("qscarti") Then
                        CellaVariante.Text = Language("qscarti")
                    Else
                        CellaVariante.Text = "qscarti"
                    End If
                    RigaVariante.Cells.Add(CellaVariante)
                    CellaVariante = New TableCell
                    CellaVariante.Width = Unit.Percentage(10)
                    TextBoxControl = New TextBox
                    TextBoxControl.ID = "TextQtaSc_" & NumeroRigaVar
                    TextBoxControl.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextBoxControl.CssClass = "InputWhiteRight"
                    TextBoxControl.Width = Unit.Percentage(90)
                    TextBoxControl.Text = Math.Round(VarianteFase.QuantitaScarti, NumeroDecimaliQuantita)
                    CellaVariante.Controls.Add(TextBoxControl)
                    RigaVariante.Cells.Add(CellaVariante)
                    CellaVariante = New TableCell
                    CellaVariante.Width = Unit.Percentage(6)
                    ButtonAction = New HtmlControls.HtmlInputButton
                    ButtonAction.Attributes.Add("class", "ButtonAdd")
                    ButtonAction.ID = "BtnP_" & NumeroRigaVar
                    ' In VB, & binds more loosely than +, so NumeroRigaVar + 1 is added before
                    ' concatenation: on row 3 this targets Row_4. The script opens the next row,
                    ' registers it as open, and then hides this row's own add and delete buttons.
                    NomeFunzione = "$('" & Me.ClientID & "_Row_" & NumeroRigaVar + 1 & "').show();"
                    NomeFunzione += "CostruisciHiddenRighe('" & Me.ClientID & "_HD_" & ObjFase.Chiave & "',true,'" & NumeroRigaVar + 1 & "');"
                    NomeFunzione += "if($('" & Me.ClientID & "_BtnP_" & NumeroRigaVar & "') != undefined){$('" & Me.ClientID & "_BtnP_" & NumeroRigaVar & "').hide();}"
                    NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar & "').hide();}"
                    ButtonAction.Attributes.Add("onclick", NomeFunzione)
                    ' The add button on an existing row is visible only on row NumVarAtt, and only
                    ' when nothing was posted in hdrighe. After a post that carries hdrighe, the
                    ' add button that shows comes from the blank-row loop instead.
                    If NumeroRigaVar = NumVarAtt AndAlso (Request("hdrighe") Is Nothing OrElse Request("hdrighe").Trim = "") Then
                        ButtonAction.Attributes.Add("style", "display:block;float:left;")
                    Else
                        ButtonAction.Attributes.Add("style", "display:none;")
                    End If
                    CellaVariante.Controls.Add(ButtonAction)
                    ButtonAction = New HtmlControls.HtmlInputButton
                    ButtonAction.ID = "BtnM_" & NumeroRigaVar
                    ButtonAction.Attributes.Add("class", "ButtonDelete")
                    ' The delete script hides this row, registers it as closed, and hands the add
                    ' button back to the previous row.
                    NomeFunzione = "$('" & Me.ClientID & "_Row_" & NumeroRigaVar & "').hide();"
                    NomeFunzione += "CostruisciHiddenRighe('" & Me.ClientID & "_HD_" & ObjFase.Chiave & "',false,'" & NumeroRigaVar & "');"
                    NomeFunzione += "if($('" & Me.ClientID & "_BtnP_" & NumeroRigaVar - 1 & "') != undefined){$('" & Me.ClientID & "_BtnP_" & NumeroRigaVar - 1 & "').show();}"
                    ' Deleting row 2 does not re-show row 1's delete button, so the first row
                    ' always stays open.
                    If NumeroRigaVar <> 2 Then
                        NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar - 1 & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar - 1 & "').show();}"
                    End If
                    ' Clearing the four boxes means a row that is deleted and later reopened
                    ' starts empty.
                    NomeFunzione += "$('" & Me.ClientID & "_TextVar_" & NumeroRigaVar & "').value='';"
                    NomeFunzione += "$('" & Me.ClientID & "_TextQta_" & NumeroRigaVar & "').value='';"
                    NomeFunzione += "$('" & Me.ClientID & "_TextQtaSc_" & NumeroRigaVar & "').value='';"
                    NomeFunzione += "$('" & Me.ClientID & "_TextQtaVers_" & NumeroRigaVar & "').value='';"
                    ButtonAction.Attributes.Add("onclick", NomeFunzione)
                    ' The delete button shows only from row 2 on, on row NumVarAtt, and only while
                    ' hdrighe does not list the next row. For example, with NumVarAtt 3 and
                    ' hdrighe "4,5", row 4 is open, so row 3's delete stays hidden.
                    If LastRighecondizionate AndAlso NumeroRigaVar = NumVarAtt AndAlso Not ("," & If(Request("hdrighe"), "").Trim & ",").Contains("," & NumeroRigaVar + 1 & ",") Then
                        ButtonAction.Attributes.Add("style", "display:block;float:left;")
                    Else
                        ButtonAction.Attributes.Add("style", "display:none;")
                    End If

                    CellaVariante.Controls.Add(ButtonAction)
                    RigaVariante.Cells.Add(CellaVariante)
                    TabellaVariante.Rows.Add(RigaVariante)
                    LastRighecondizionate = True
                Next
            End If
            ' Blank rows carry numbers NumeroRigaVar + I. With two existing variants and
            ' NumVariantiMax 3, they are Row_3, Row_4 and Row_5.
            For I As Integer = 1 To NumVariantiMax
                RigaVariante = New TableRow
                ' When variants exist, a blank row is displayed only if hdrighe lists its number,
                ' so none appear on a first display.
                If ListaVarianti IsNot Nothing AndAlso ListaVarianti.Count > 0 Then
                    ' Wrapping both the list and the number in commas makes the match exact per
                    ' item. ",3,12," contains ",12," but not ",1,". Items are matched as written,
                    ' so a space after a comma stops that item from matching.
                    If ("," & If(Request("hdrighe"), "").Trim & ",").Contains("," & NumeroRigaVar + I & ",") Then
                        RigaVariante.Attributes.Add("style", "display:table-row")
                    Else
                        RigaVariante.Attributes.Add("style", "display:none")
                    End If
                Else
                    ' With no variants and nothing posted, rows 1 and 2 get no style and display.
                    ' Rows from 3 on are hidden, because LastRighecondizionate is already true by
                    ' then.
                    If (Request("hdrighe") Is Nothing OrElse Request("hdrighe").Trim = "") Then
                        If LastRighecondizionate AndAlso I > 2 Then
                            RigaVariante.Attributes.Add("style", "display:none")
                        End If
                    Else
                        ' With no variants but a posted list, visibility follows hdrighe alone, as
                        ' in the branch above.
                        If ("," & If(Request("hdrighe"), "").Trim & ",").Contains("," & NumeroRigaVar + I & ",") Then
                            RigaVariante.Attributes.Add("style", "display:table-row")
                        Else
                            RigaVariante.Attributes.Add("style", "display:none")
                        End If
                    End If
                End If
                RigaVariante.ID = "Row_" & NumeroRigaVar + I
                CellaVariante = New TableCell
                CellaVariante.CssClass = "BlueCell textTruncate"
                CellaVariante.Width = Unit.Percentage(10)
                If Language.ContainsKey("variante") Then
                    CellaVariante.Text = Language("variante")
                Else
                    CellaVariante.Text = "variante"
                End If
                RigaVariante.Cells.Add(CellaVariante)
                CellaVariante = New TableCell
                CellaVariante.CssClass = "BlueCell textTruncate"
                CellaVariante.Width = Unit.Percentage(15)
                TextBoxControl = New TextBox
                TextBoxControl.ID = "TextVar_" & NumeroRigaVar + I
                TextBoxControl.CssClass = "InputWhite"
                TextBoxControl.Width = Unit.Percentage(90)
                ' Blank rows are refilled from posted fields keyed as variante_, qta_, qtavers_
                ' and qtasc_ plus the row number, not from the control IDs. A missing or blank
                ' value leaves the box empty.
                If (Request("variante_" & NumeroRigaVar + I) Is Nothing OrElse Request("variante_" & NumeroRigaVar + I).Trim = "") = False Then
                    TextBoxControl.Text = If(Request("variante_" & NumeroRigaVar + I), "").Trim
                End If
                CellaVariante.Controls.Add(TextBoxControl)
                RigaVariante.Cells.Add(CellaVariante)
                CellaVariante = New TableCell
                CellaVariante.CssClass = "BlueCell textTruncate"
                CellaVariante.Width = Unit.Percentage(13)
                CellaVariante.Text = " "
                RigaVariante.Cells.Add(CellaVariante)
                CellaVariante = New TableCell
                CellaVariante.Width = Unit.Percentage(6)
                CellaVariante.CssClass = "BlueCell textTruncate"
                If Language.ContainsKey("qta") Then
                    CellaVariante.Text = Language("qta")
                Else
                    CellaVariante.Text = "qta"
                End If
                RigaVariante.Cells.Add(CellaVariante)
                CellaVariante = New TableCell
                CellaVariante.Width = Unit.Percentage(10)
                TextBoxControl = New TextBox
                TextBoxControl.ID = "TextQta_" & NumeroRigaVar + I
                TextBoxControl.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextBoxControl.CssClass = "InputWhiteRight"
                TextBoxControl.Width = Unit.Percentage(90)
                If (Request("qta_" & NumeroRigaVar + I) Is Nothing OrElse Request("qta_" & NumeroRigaVar + I).Trim = "") = False Then
                    ' Commas are turned into dots before parsing with FormatoDecimali, so "1,256"
                    ' becomes "1.256" and, if that format reads the dot as decimal separator,
                    ' rounds to 1.26 at two decimals. Text that cannot be parsed throws, and the
                    ' catch below then makes the whole method return Nothing. The same parsing
                    ' applies to qtavers_ and qtasc_ below.
                    TextBoxControl.Text = Math.Round(Decimal.Parse(If(Request("qta_" & NumeroRigaVar + I), "").Trim.Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
                End If
                CellaVariante.Controls.Add(TextBoxControl)
                RigaVariante.Cells.Add(CellaVariante)
                CellaVariante = New TableCell
                CellaVariante.Width = Unit.Percentage(10)
                CellaVariante.CssClass = "BlueCell textTruncate"
                If Language.ContainsKey("qtavers") Then
                    CellaVariante.Text = Language("qtavers")
                Else
                    CellaVariante.Text = "qtavers"
                End If
                RigaVariante.Cells.Add(CellaVariante)
                CellaVariante = New TableCell
                CellaVariante.Width = Unit.Percentage(10)
                TextBoxControl = New TextBox
                TextBoxControl.ID = "TextQtaVers_" & NumeroRigaVar + I
                TextBoxControl.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextBoxControl.CssClass = "InputWhiteRight"
                TextBoxControl.Width = Unit.Percentage(90)
                If (Request("qtavers_" & NumeroRigaVar + I) Is Nothing OrElse Request("qtavers_" & NumeroRigaVar + I).Trim = "") = False Then
                    TextBoxControl.Text = Math.Round(Decimal.Parse(If(Request("qtavers_" & NumeroRigaVar + I), "").Trim.Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
                End If
                CellaVariante.Controls.Add(TextBoxControl)
                RigaVariante.Cells.Add(CellaVariante)
                CellaVariante = New TableCell
                CellaVariante.Width = Unit.Percentage(10)
                CellaVariante.CssClass = "BlueCell textTruncate"
                If Language.ContainsKey("qscarti") Then
                    CellaVariante.Text = Language("qscarti")
                Else
                    CellaVariante.Text = "qscarti"
                End If
                RigaVariante.Cells.Add(CellaVariante)
                CellaVariante = New TableCell
                CellaVariante.Width = Unit.Percentage(10)
                TextBoxControl = New TextBox
                TextBoxControl.ID = "TextQtaSc_" & NumeroRigaVar + I
                TextBoxControl.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TextBoxControl.CssClass = "InputWhiteRight"
                TextBoxControl.Width = Unit.Percentage(90)
                If (Request("qtasc_" & NumeroRigaVar + I) Is Nothing OrElse Request("qtasc_" & NumeroRigaVar + I).Trim = "") = False Then
                    TextBoxControl.Text = Math.Round(Decimal.Parse(If(Request("qtasc_" & NumeroRigaVar + I), "").Trim.Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
                End If
                CellaVariante.Controls.Add(TextBoxControl)
                RigaVariante.Cells.Add(CellaVariante)
                CellaVariante = New TableCell
                CellaVariante.Width = Unit.Percentage(6)
                ButtonAction = New HtmlControls.HtmlInputButton
                ButtonAction.ID = "BtnP_" & NumeroRigaVar + I
                ButtonAction.Attributes.Add("class", "ButtonAdd")
                ' The add script opens the next row and hides this row's own add button. The lines
                ' after the visibility choice also hide this row's delete button and register the
                ' next row as open.
                NomeFunzione = "$('" & Me.ClientID & "_Row_" & NumeroRigaVar + I + 1 & "').show();"
                NomeFunzione += "if($('" & Me.ClientID & "_BtnP_" & NumeroRigaVar + I & "') != undefined) {$('" & Me.ClientID & "_BtnP_" & NumeroRigaVar + I & "').hide();}"


                ' The add button is hidden outright only on the last blank row, and only when
                ' hdrighe lists that row. Otherwise it is hidden whenever the next row is already
                ' listed, because that row carries the live button.
                If I <> NumVariantiMax OrElse Not ("," & If(Request("hdrighe"), "").Trim & ",").Contains("," & NumeroRigaVar + I & ",") Then
                    ' With NumVarAtt 0, the first blank row never shows add. Take an empty list,
                    ' NumVariantiMax 5 and nothing posted: rows 1 and 2 display, row 2 shows add,
                    ' and the block style on rows 3 to 5 stays unseen because those rows are
                    ' hidden.
                    If NumVarAtt = 0 Then
                        If ("," & If(Request("hdrighe"), "").Trim & ",").Contains("," & NumeroRigaVar + I + 1 & ",") Then
                            ButtonAction.Attributes.Add("style", "display:none;")
                        Else
                            If I >= 2 Then
                                ButtonAction.Attributes.Add("style", "display:block;float:left;")
                            Else
                                ButtonAction.Attributes.Add("style", "display:none;")
                            End If
                        End If

                    Else
                        ' With a non-zero NumVarAtt, the first blank row can also show add, which
                        ' continues the chain from the last existing variant.
                        If ("," & If(Request("hdrighe"), "").Trim & ",").Contains("," & NumeroRigaVar + I + 1 & ",") Then
                            ButtonAction.Attributes.Add("style", "display:none;")
                        Else
                            ButtonAction.Attributes.Add("style", "display:block;float:left;")
                        End If
                    End If
                Else
                    ' The last row has no following row to open, so its add button stays hidden.
                    ButtonAction.Attributes.Add("style", "display:none;")
                End If

                ' Hiding this row's delete button while the next row opens leaves only the newest
                ' row able to be removed.
                NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I & "')!= undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I & "').hide();}"
                NomeFunzione += "CostruisciHiddenRighe('" & Me.ClientID & "_HD_" & ObjFase.Chiave & "',true,'" & NumeroRigaVar + I + 1 & "');"
                ButtonAction.Attributes.Add("onclick", NomeFunzione)
                CellaVariante.Controls.Add(ButtonAction)

                ButtonAction = New HtmlControls.HtmlInputButton
                ButtonAction.ID = "BtnM_" & NumeroRigaVar + I
                ButtonAction.Attributes.Add("class", "ButtonDelete")
                ' The delete script hides this row and gives the add button back to the previous
                ' row. Depending on the branch below, it may also re-show the previous row's
                ' delete button.
                NomeFunzione = "$('" & Me.ClientID & "_Row_" & NumeroRigaVar + I & "').hide();"
                NomeFunzione += "if($('" & Me.ClientID & "_BtnP_" & NumeroRigaVar + I - 1 & "') != undefined){$('" & Me.ClientID & "_BtnP_" & NumeroRigaVar + I - 1 & "').show();}"
                ' This tests hdrighe for the value NumVariantiMax itself, not for the row number
                ' NumeroRigaVar + I. The two are the same only when the variant list is empty.
                If I <> NumVariantiMax OrElse Not ("," & If(Request("hdrighe"), "").Trim & ",").Contains("," & NumVariantiMax & ",") Then
                    If NumVarAtt = 0 Then
                        If Request("hdrighe") IsNot Nothing AndAlso Request("hdrighe").Trim <> "" Then
                            If ("," & If(Request("hdrighe"), "").Trim & ",").Contains("," & NumeroRigaVar + I + 1 & ",") Then
                                ButtonAction.Attributes.Add("style", "display:none;")
                                ' I - 1 > 1 re-shows the previous delete button only when that row
                                ' is not blank row 1. With NumVarAtt 0, blank row 1 therefore can
                                ' never be removed.
                                If I - 1 > 1 Then
                                    NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "').show();}"

                                End If
                            Else
                                If I > 1 Then
                                    ButtonAction.Attributes.Add("style", "display:block;float:left;")
                                Else
                                    ButtonAction.Attributes.Add("style", "display:none;")
                                End If
                                If I - 1 > 1 Then
                                    NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "').show();}"
                                End If
                            End If
                        Else
                            ' With nothing posted, delete shows from the second blank row on,
                            ' matching the rows 1 and 2 that start displayed.
                            If I > 1 Then
                                ButtonAction.Attributes.Add("style", "display:block;float:left;")
                            Else
                                ButtonAction.Attributes.Add("style", "display:none;")
                            End If
                            If I - 1 > 1 Then
                                NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "').show();}"
                            End If
                        End If
                    Else
                        If ("," & If(Request("hdrighe"), "").Trim & ",").Contains("," & NumeroRigaVar + I + 1 & ",") Then
                            ButtonAction.Attributes.Add("style", "display:none;")
                            ' The previous row's delete button is re-shown unless that row is row
                            ' 1 and NumVarAtt is 1. For example, with NumVarAtt 1, deleting row 2
                            ' re-shows add on row 1 but not delete.
                            If NumeroRigaVar + I - 1 <> NumVarAtt Then
                                NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "').show();}"
                            Else
                                If NumVarAtt <> 1 Then
                                    NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "').show();}"
                                End If

                            End If

                        Else
                            ButtonAction.Attributes.Add("style", "display:block;float:left;")
                            If NumeroRigaVar + I - 1 <> NumVarAtt Then
                                NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "').show();}"
                            Else
                                If NumVarAtt <> 1 Then
                                    NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "').show();}"
                                End If

                            End If
                        End If
                    End If
                Else
                    ' On the last blank row, when hdrighe lists NumVariantiMax, delete shows, and
                    ' removing the row always re-shows the previous delete button.
                    ButtonAction.Attributes.Add("style", "display:block;float:left;")
                    NomeFunzione += "if($('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "') != undefined){$('" & Me.ClientID & "_BtnM_" & NumeroRigaVar + I - 1 & "').show();}"
                End If

                ' Every blank-row delete script clears the row's boxes and then ends by
                ' registering the row as closed.
                NomeFunzione += "$('" & Me.ClientID & "_TextVar_" & NumeroRigaVar + I & "').value='';"
                NomeFunzione += "$('" & Me.ClientID & "_TextQta_" & NumeroRigaVar + I & "').value='';"
                NomeFunzione += "$('" & Me.ClientID & "_TextQtaSc_" & NumeroRigaVar + I & "').value='';"
                NomeFunzione += "$('" & Me.ClientID & "_TextQtaVers_" & NumeroRigaVar + I & "').value='';"
                NomeFunzione += "CostruisciHiddenRighe('" & Me.ClientID & "_HD_" & ObjFase.Chiave & "',false,'" & NumeroRigaVar + I & "');"

                ButtonAction.Attributes.Add("onclick", NomeFunzione)
                CellaVariante.Controls.Add(ButtonAction)
                RigaVariante.Cells.Add(CellaVariante)
                TabellaVariante.Rows.Add(RigaVariante)
                LastRighecondizionate = True
            Next
            ' The inner table is wrapped in one padded cell of the full-width outer table.
            Cella.Controls.Add(TabellaVariante)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            ' The error is logged against the logged-in user. Callers must handle a Nothing table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try



    End Function
    ''' <summary>
    ''' Builds a one-row table with a right-aligned confirm button, or returns Nothing after logging
    ''' a failure. Url is only read here.
    ''' </summary>
    Private Function GeneraWindowVariantiFase_Tabella_Footer(ByRef Url As String) As Table
        Try
            Dim TextBoxControl As TextBox = Nothing
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonAction As New HtmlControls.HtmlInputButton
            ButtonAction.ID = "ButtonConferma"
            ButtonAction.Attributes.Add("class", "ButtonBlue")
            ' The confirm button turns off the window's action and function keys, then posts Url
            ' with "&confermato=true" appended into the container named by Request("container2").
            ' Url must already contain a query string. For example, "page.aspx?op=1" becomes
            ' "page.aspx?op=1&confermato=true". Url goes as it is into its single-quoted literal,
            ' where its fragments run; container2 goes through JavaScriptStringEncode, and a
            ' missing one becomes an empty string.
            ButtonAction.Attributes.Add("onclick", "DeActivateActionKeyList('" & "windowvarfasi" & "');DeActivateFunctionKeyList('toolwindowvarfasi');AjaxExecute('" & Url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','" & "windowvarfasi" & "');")
            ' The button caption comes from Language, and the key is used as the caption when no
            ' translation exists.
            If Language.ContainsKey("conferma") Then
                ButtonAction.Value = Language("conferma")
            Else
                ButtonAction.Value = "conferma"
            End If
            Cella.Controls.Add(ButtonAction)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            ' A failure is logged and the footer becomes Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An empty string means no problem to report. When an exception is caught, it logs it and
    ''' returns the fixed code "er_controlladativariantifase", so callers should treat any non-empty
    ''' result as an error.
    ''' </summary>
    Private Function ControllaDatiVariantiFase() As String
        Try
            Dim MessaggioErrore As String = ""
            Return MessaggioErrore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlladativariantifase"
        End Try
    End Function


#End Region


End Class
