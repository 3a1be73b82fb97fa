' Builds the server-side table where an invoice's amounts for each general-ledger account are
' split across cost centres and cost items. The input is a dictionary that maps each account to
' its stored split rows. For each account it emits a header row with the account total, then one
' editable row per stored split, then a block of spare rows that client script reveals one at a
' time. Each row reads its values back from request parameters that the generated Url expression
' posts, so a reload keeps unsaved edits. A "blocco" request flag can force one centre and item
' onto every row.
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWKernel

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Format provider for totals pasted unquoted into the generated JavaScript calls. It is not
    ''' assigned in this code, so it must be set before the table is built. If it is Nothing,
    ''' ToString falls back to the current culture.
    ''' </summary>
    Private JSFormat As NumberFormatInfo
#Region "CENTRI DI COSTO MULTI"

    ''' <summary>
    ''' ListaRigheCoan maps an account code to its CoAnFattura rows. HashTotaliConti gives the
    ''' amount each account's rows must add up to. NMaxRighe controls how many spare rows follow
    ''' each account. ListaIDHidden is passed as-is to the client-side combination check. Url is
    ''' extended in place with one query fragment per row and returned through ByRef.
    ''' </summary>
    Private Function GeneraWindowSistemaContabilitaAnalitica_Tabella_Body(ByRef DBData As OdbcConnection, ListaRigheCoan As Dictionary(Of String, ArrayList), ByRef Url As String, HashTotaliConti As Dictionary(Of String, Decimal), NMaxRighe As Integer, ListaIDHidden As String) As Table
        ' Any exception is logged and turns into a Nothing result, so callers must expect Nothing
        ' as well as an empty table.
        Try
            Dim BtnP As HtmlInputButton = Nothing
            Dim TextVal As TextBox = Nothing
            Dim TableCostiCostoAnalitica As New Table() With {.CssClass = "CoolGridSmall"}
            Dim Row As TableRow = Nothing
            Dim Cell As TableCell = Nothing
            Dim Script As String = ""
            Dim PopAnCcost As PopUpRicerca.PopupRicerca = Nothing
            Dim DescCodice As New Dictionary(Of String, String)
            Dim DefaultCompilato As Boolean = False
            Dim RigaDefault As Integer = 0
            Dim JS As String = ""
            Dim TotaleConto As Decimal = 0
            ' A Nothing or empty dictionary skips all row building and returns a table with only
            ' its CSS class set.
            If ListaRigheCoan IsNot Nothing AndAlso ListaRigheCoan.Count > 0 Then
                For Each RigheConto As KeyValuePair(Of String, ArrayList) In ListaRigheCoan
                    ' DefaultCompilato and RigaDefault are reset for each account, so row indexes
                    ' and button states restart at zero for every account.
                    DefaultCompilato = False
                    RigaDefault = 0
                    Dim NRigaCombinazione As Integer = 0
                    ' Stays True only until the first row of this account is emitted. The
                    ' spare-row loop uses it to tell an account with no stored rows from one that
                    ' has them.
                    Dim PrimaRigaHidden As Boolean = True
                    ' The description is looked up once per trimmed account code and cached in
                    ' DescCodice, so a repeated key costs no second database read. The
                    ' concatenation with "" turns a Nothing result into an empty string.
                    If Not DescCodice.ContainsKey((RigheConto.Key & "").Trim) Then DescCodice.Add((RigheConto.Key & "").Trim, Utility.GetCodeValue(DBData, "vl_conti_coge", (RigheConto.Key & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                    'Totale
                    TotaleConto = If(HashTotaliConti.ContainsKey(RigheConto.Key), HashTotaliConti(RigheConto.Key), 0)

                    Row = New TableRow()
                    Row.CssClass = "OrangeRow"
                    Cell = New TableCell()
                    Cell.CssClass = "textTruncate"
                    Cell.ColumnSpan = 2
                    Cell.Text = (RigheConto.Key & "").Trim & " - " & DescCodice((RigheConto.Key & "").Trim)
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.CssClass = "textTruncate"
                    Cell.Width = Unit.Percentage(28)
                    Cell.HorizontalAlign = HorizontalAlign.Right
                    ' The client scripts find this cell by the "Totale_" prefix plus the account
                    ' code when they check or fill in residual amounts.
                    Cell.ID = "Totale_" & (RigheConto.Key & "").Trim
                    Cell.Text = HashTotaliConti((RigheConto.Key & "").Trim).ToString("N" & NumeroDecimaliValori)
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(6)
                    ' The hidden input's ID has the form HDC_<account>, and it is passed to
                    ' ControllaTotaleCombinazione as ClientID_HDC_<account>. It is the client-side
                    ' slot that script uses for this account's total check.
                    Dim hdCODICE As New HtmlInputHidden
                    hdCODICE.ID = "HDC_" & (RigheConto.Key & "").Trim
                    Cell.Controls.Add(hdCODICE)
                    Row.Cells.Add(Cell)

                    TableCostiCostoAnalitica.Rows.Add(Row)

                    ' Stored split rows are rendered in list order and get the indexes 0, 1, 2 and
                    ' so on. The spare rows continue from the next index.
                    For Each CoanFattura As PWKernel.FunzioniFattureVendita.CoAnFattura In RigheConto.Value
                        NRigaCombinazione += 1
                        ' The row suffix is the trimmed account code plus the 0-based RigaDefault.
                        ' For example, account "410100" with three stored rows gives suffixes
                        ' 410100_0, 410100_1 and 410100_2. NRigaCombinazione, by contrast, is
                        ' 1-based.
                        Dim Costante = (RigheConto.Key & "").Trim & "_" & RigaDefault
                        Row = New TableRow()
                        Row.ID = "Row_" & Costante

                        Cell = New TableCell()
                        Cell.Width = Unit.Percentage(33)
                        ' The popup ID GestCentroDiCosto_<suffix> becomes the client element
                        ' prefix. Its "_Hidden" companion is what the Url fragment reads.
                        PopAnCcost = New PopUpRicerca.PopupRicerca(Login, "GestCentroDiCosto_" & Costante, "an_coan_ccost", ClientID & "_Container4", Login.DBAziendaString, Me.Application, ClientID & "_Container5", False, Nothing)
                        PopAnCcost.CodeField = "CODICE"
                        PopAnCcost.DescriptionField = "DESCRIZIONE"
                        PopAnCcost.Width = Unit.Percentage(90)

                        'lettura da post Sistema Contabilita Analitica
                        If (Request("blocco") & "").Trim = "true" Then
                            ' When "blocco" is "true" and a forced centre is posted, that centre
                            ' overrides every row of every account. Only when nothing is forced
                            ' does the row's own posted value win, and then the stored value.
                            If (Request("sistcentrodicosto") & "").Trim <> "" Then
                                PopAnCcost.Value = (Request("sistcentrodicosto") & "").Trim
                            Else
                                If (Request("cdc_" & Costante) & "").Trim <> "" Then
                                    PopAnCcost.Value = (Request("cdc_" & Costante) & "").Trim
                                Else
                                    ' A row with nothing posted shows the centre saved on the
                                    ' split row.
                                    PopAnCcost.Value = (CoanFattura.CentroDiCosto & "").Trim
                                End If
                            End If
                        Else
                            If (Request("cdc_" & Costante) & "").Trim <> "" Then
                                PopAnCcost.Value = (Request("cdc_" & Costante) & "").Trim
                            Else
                                PopAnCcost.Value = (CoanFattura.CentroDiCosto & "").Trim
                            End If
                        End If

                        Cell.Controls.Add(PopAnCcost)
                        Row.Cells.Add(Cell)

                        Cell = New TableCell()
                        Cell.Width = Unit.Percentage(33)
                        PopAnCcost = New PopUpRicerca.PopupRicerca(Login, "GestVoceDiCosto_" & Costante, "an_coan_vcost", ClientID & "_Container4", Login.DBAziendaString, Me.Application, ClientID & "_Container5", False, Nothing)
                        PopAnCcost.CodeField = "CODICE"
                        PopAnCcost.DescriptionField = "DESCRIZIONE"
                        PopAnCcost.Width = Unit.Percentage(90)

                        'lettura da post Sistema Contabilita Analitica
                        If (Request("blocco") & "").Trim = "true" Then
                            ' The cost item follows the same precedence as the centre: forced item
                            ' in block mode, then the posted vdc_ value, then the stored
                            ' VoceDiCosto.
                            If (Request("sistvocedicosto") & "").Trim <> "" Then
                                PopAnCcost.Value = (Request("sistvocedicosto") & "").Trim
                            Else
                                If (Request("vdc_" & Costante) & "").Trim <> "" Then
                                    PopAnCcost.Value = (Request("vdc_" & Costante) & "").Trim
                                Else
                                    PopAnCcost.Value = (CoanFattura.VoceDiCosto & "").Trim
                                End If
                            End If
                        Else
                            If (Request("vdc_" & Costante) & "").Trim <> "" Then
                                PopAnCcost.Value = (Request("vdc_" & Costante) & "").Trim
                            Else
                                PopAnCcost.Value = (CoanFattura.VoceDiCosto & "").Trim
                            End If
                        End If
                        Cell.Controls.Add(PopAnCcost)
                        Row.Cells.Add(Cell)

                        Cell = New TableCell
                        Cell.Width = Unit.Percentage(28)
                        TextVal = New TextBox
                        TextVal.ID = "TextVal_" & Costante
                        TextVal.CssClass = "InputWhiteRight"
                        TextVal.Attributes.Add("style", "box-sizing: border-box;")
                        TextVal.Width = Unit.Percentage(100)
                        ' A posted amount is kept as typed, without parsing, so a reload shows
                        ' exactly what the user entered.
                        If (Request("val_" & Costante) & "").Trim <> "" Then
                            TextVal.Text = (Request("val_" & Costante) & "").Trim
                        Else
                            ' A stored amount is rounded to two decimals and converted with CStr,
                            ' so its decimal separator follows the current culture, not JSFormat.
                            TextVal.Text = CStr(Math.Round(CoanFattura.Importo, 2))
                        End If
                        ' On each keystroke the script validates the decimal input and rechecks
                        ' this account's rows against TotaleConto. The row count passed is the
                        ' stored rows plus NMaxRighe. It then reruns the check across all
                        ' combinations listed in ListaIDHidden.
                        TextVal.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');
                                            ControllaTotaleCombinazione('" & ClientID & "'," & RigheConto.Value.Count + NMaxRighe & ",'" & ClientID & "_HDC_" & (RigheConto.Key & "").Trim & "','TextVal_" & (RigheConto.Key & "").Trim & "','Totale_" & (RigheConto.Key & "").Trim & "'," & TotaleConto.ToString("N", JSFormat) & ");
                                            ControllaCombinazioni('" & ClientID & "','" & ListaIDHidden & "');")
                        Cell.Controls.Add(TextVal)
                        Row.Cells.Add(Cell)

                        Cell = New TableCell
                        Cell.Width = Unit.Percentage(6)

                        BtnP = New HtmlInputButton()
                        BtnP.Attributes.Add("class", "ButtonAdd")
                        BtnP.ID = "BtnP_" & Costante
                        ' The add button reveals the next row (index + 1) and hides its own add
                        ' and delete buttons. It copies this row's centre and item into the new
                        ' row and lets CompilaResiduoDaText fill that row's amount from the
                        ' account total. It then runs both checks again.
                        JS = "$('" & ClientID & "_Row_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + 1 & "').show();"
                        JS &= "if($('" & ClientID & "_BtnP_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "') != undefined){$('" & ClientID & "_BtnP_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "').hide();}"
                        JS &= "if($('" & ClientID & "_BtnM_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "') != undefined){$('" & ClientID & "_BtnM_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "').hide();}"
                        JS &= "CopiaPopUpValue('" & ClientID & "','GestCentroDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "','GestCentroDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + 1 & "');"
                        JS &= "CopiaPopUpValue('" & ClientID & "','GestVoceDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "','GestVoceDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + 1 & "');"
                        JS &= "CompilaResiduoDaText('" & ClientID & "'," & RigaDefault & "," & TotaleConto.ToString("N", JSFormat) & ",'TextVal_" & (RigheConto.Key & "").Trim & "','Totale_" & (RigheConto.Key & "").Trim & "');"
                        JS &= "ControllaTotaleCombinazione('" & ClientID & "'," & RigheConto.Value.Count + NMaxRighe & ",'" & ClientID & "_HDC_" & (RigheConto.Key & "").Trim & "','TextVal_" & (RigheConto.Key & "").Trim & "','Totale_" & (RigheConto.Key & "").Trim & "'," & TotaleConto.ToString("N", JSFormat) & ");"
                        JS &= "ControllaCombinazioni('" & ClientID & "','" & ListaIDHidden & "');"

                        BtnP.Attributes.Add("onclick", JS)
                        ' Only the last stored row shows its add button. For example, with three
                        ' rows only NRigaCombinazione = 3, suffix _2, gets display:block.
                        If NRigaCombinazione = RigheConto.Value.Count Then
                            BtnP.Attributes.Add("style", "display:block;float:left;")
                        Else
                            BtnP.Attributes.Add("style", "display:none;")
                        End If

                        Cell.Controls.Add(BtnP)

                        Dim btnM As New HtmlInputButton
                        btnM.ID = "BtnM_" & Costante
                        btnM.Attributes.Add("class", "ButtonDelete")
                        ' The delete button hides its own row, clears that row's amount and
                        ' popups, and shows the previous row's add button again. The cleared
                        ' values then post as empty, so a reload falls back to stored or blank
                        ' values.
                        JS = "$('" & ClientID & "_Row_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "').hide();"
                        JS &= "if($('" & ClientID & "_BtnP_" & (RigheConto.Key & "").Trim & "_" & RigaDefault - 1 & "') != undefined){$('" & ClientID & "_BtnP_" & (RigheConto.Key & "").Trim & "_" & RigaDefault - 1 & "').show();}"

                        ' Deleting row 1 does not bring back the delete button of row 0.
                        If RigaDefault <> 1 Then JS &= "if($('" & ClientID & "_BtnM_" & (RigheConto.Key & "").Trim & "_" & RigaDefault - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & (RigheConto.Key & "").Trim & "_" & RigaDefault - 1 & "').show();}"
                        JS &= "$('" & ClientID & "_TextVal_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "').value='';"
                        JS &= "PulisciPopUp('" & ClientID & "_GestCentroDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "');"
                        JS &= "PulisciPopUp('" & ClientID & "_GestVoceDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault & "');"
                        JS &= "ControllaTotaleCombinazione('" & ClientID & "'," & RigheConto.Value.Count + NMaxRighe & ",'" & ClientID & "_HDC_" & (RigheConto.Key & "").Trim & "','TextVal_" & (RigheConto.Key & "").Trim & "','Totale_" & (RigheConto.Key & "").Trim & "'," & TotaleConto.ToString("N", JSFormat) & ");"
                        JS &= "ControllaCombinazioni('" & ClientID & "','" & ListaIDHidden & "');"

                        btnM.Attributes.Add("onclick", JS)
                        ' DefaultCompilato is never set to True in this method, so in practice the
                        ' delete button appears only on the last stored row, next to the add
                        ' button.
                        If DefaultCompilato = False AndAlso NRigaCombinazione = RigheConto.Value.Count Then
                            btnM.Attributes.Add("style", "display:block;float:left;")
                        Else
                            btnM.Attributes.Add("style", "display:none;")
                        End If

                        Cell.Controls.Add(btnM)
                        Row.Cells.Add(Cell)

                        TableCostiCostoAnalitica.Rows.Add(Row)

                        ' Each fragment closes a JavaScript string, appends the encoded client
                        ' value and reopens the string. The caller must therefore embed Url inside
                        ' a quoted JavaScript string. The parameter names cdc_, vdc_ and val_ are
                        ' the ones read back above.
                        Url &= "&cdc_" & Costante & "='+ encodeURIComponent($('" & ClientID & "_GestCentroDiCosto_" & Costante & "_Hidden').value)+'"
                        Url &= "&vdc_" & Costante & "='+ encodeURIComponent($('" & ClientID & "_GestVoceDiCosto_" & Costante & "_Hidden').value)+'"
                        Url &= "&val_" & Costante & "='+ encodeURIComponent($('" & ClientID & "_TextVal_" & Costante & "').value)+'"
                        ' After the first stored row this turns False, which makes every spare row
                        ' of this account count as a follow-on row.
                        PrimaRigaHidden = False
                        ' RigaDefault is advanced only after every ID and script string for this
                        ' row has been built, so all of them share the same index.
                        RigaDefault += 1
                    Next

                    ' The loop runs NMaxRighe + 1 times because the bounds are inclusive. For
                    ' example, two stored rows and NMaxRighe = 3 give spare indexes 2 to 5.
                    ' ControllaTotaleCombinazione is still passed 2 + 3 = 5.
                    For k As Integer = 0 To NMaxRighe
                        ' RigaDefault now equals the number of stored rows, so spare indexes
                        ' continue without a gap.
                        Dim CostanteHidden = (RigheConto.Key & "").Trim & "_" & RigaDefault + k
                        Url &= "&cdc_" & CostanteHidden & "='+ encodeURIComponent($('" & ClientID & "_GestCentroDiCosto_" & CostanteHidden & "_Hidden').value)+'"
                        Url &= "&vdc_" & CostanteHidden & "='+ encodeURIComponent($('" & ClientID & "_GestVoceDiCosto_" & CostanteHidden & "_Hidden').value)+'"
                        Url &= "&val_" & CostanteHidden & "='+ encodeURIComponent($('" & ClientID & "_TextVal_" & CostanteHidden & "').value)+'"

                        Row = New TableRow()
                        ' If the account has stored rows, every spare row starts hidden.
                        ' Otherwise, k = 0 and k = 1 stay visible and k of 2 or more are hidden.
                        ' An empty account therefore opens with two blank rows, indexes 0 and 1.
                        If RigheConto.Value IsNot Nothing AndAlso RigheConto.Value.Count > 0 Then
                            Row.Attributes.Add("style", "display:none")
                        Else
                            If PrimaRigaHidden = False AndAlso k > 1 Then Row.Attributes.Add("style", "display:none")
                        End If
                        Row.ID = "Row_" & CostanteHidden

                        Cell = New TableCell()
                        Cell.Width = Unit.Percentage(33)
                        PopAnCcost = New PopUpRicerca.PopupRicerca(Login, "GestCentroDiCosto_" & CostanteHidden, "an_coan_ccost", ClientID & "_Container4", Login.DBAziendaString, Me.Application, ClientID & "_Container5", False, Nothing)
                        PopAnCcost.CodeField = "CODICE"
                        PopAnCcost.DescriptionField = "DESCRIZIONE"
                        PopAnCcost.Width = Unit.Percentage(90)

                        'lettura da post Sistema Contabilita Analitica
                        If (Request("blocco") & "").Trim = "true" Then
                            ' Spare rows have no stored value to fall back on. They show a forced
                            ' or posted centre, or stay empty.
                            If (Request("sistcentrodicosto") & "").Trim <> "" Then
                                PopAnCcost.Value = (Request("sistcentrodicosto") & "").Trim
                            Else
                                If (Request("cdc_" & CostanteHidden) & "").Trim <> "" Then
                                    PopAnCcost.Value = (Request("cdc_" & CostanteHidden) & "").Trim
                                End If
                            End If
                        Else
                            If (Request("cdc_" & CostanteHidden) & "").Trim <> "" Then
                                PopAnCcost.Value = (Request("cdc_" & CostanteHidden) & "").Trim
                            End If
                        End If
                        Cell.Controls.Add(PopAnCcost)
                        Row.Cells.Add(Cell)

                        Cell = New TableCell()
                        Cell.Width = Unit.Percentage(33)
                        PopAnCcost = New PopUpRicerca.PopupRicerca(Login, "GestVoceDiCosto_" & CostanteHidden, "an_coan_vcost", ClientID & "_Container4", Login.DBAziendaString, Me.Application, ClientID & "_Container5", False, Nothing)
                        PopAnCcost.CodeField = "CODICE"
                        PopAnCcost.DescriptionField = "DESCRIZIONE"
                        PopAnCcost.Width = Unit.Percentage(90)

                        'lettura da post Sistema Contabilita Analitica
                        If (Request("blocco") & "").Trim = "true" Then
                            If (Request("sistvocedicosto") & "").Trim <> "" Then
                                PopAnCcost.Value = (Request("sistvocedicosto") & "").Trim
                            Else
                                ' The item uses the same two-step lookup as the centre, again with
                                ' no stored default.
                                If (Request("vdc_" & CostanteHidden) & "").Trim <> "" Then
                                    PopAnCcost.Value = (Request("vdc_" & CostanteHidden) & "").Trim
                                End If
                            End If
                        Else
                            If (Request("vdc_" & CostanteHidden) & "").Trim <> "" Then
                                PopAnCcost.Value = (Request("vdc_" & CostanteHidden) & "").Trim
                            End If
                        End If
                        Cell.Controls.Add(PopAnCcost)
                        Row.Cells.Add(Cell)

                        Cell = New TableCell
                        Cell.Width = Unit.Percentage(28)
                        TextVal = New TextBox
                        TextVal.ID = "TextVal_" & CostanteHidden
                        TextVal.CssClass = "InputWhiteRight"
                        TextVal.Attributes.Add("style", "box-sizing: border-box;")
                        TextVal.Width = Unit.Percentage(100)
                        ' A spare amount is filled only from the posted val_ parameter, so a spare
                        ' row not yet revealed stays blank unless the user typed into it before a
                        ' reload.
                        If (Request("val_" & CostanteHidden) & "").Trim <> "" Then TextVal.Text = (Request("val_" & CostanteHidden) & "").Trim
                        TextVal.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');
                                            ControllaTotaleCombinazione('" & ClientID & "'," & RigheConto.Value.Count + NMaxRighe & ",'" & ClientID & "_HDC_" & (RigheConto.Key & "").Trim & "','TextVal_" & (RigheConto.Key & "").Trim & "','Totale_" & (RigheConto.Key & "").Trim & "'," & TotaleConto.ToString("N", JSFormat) & ");
                                            ControllaCombinazioni('" & ClientID & "','" & ListaIDHidden & "');")

                        Cell.Controls.Add(TextVal)
                        Row.Cells.Add(Cell)

                        Cell = New TableCell
                        Cell.Width = Unit.Percentage(6)

                        BtnP = New HtmlInputButton()
                        BtnP.ID = "BtnP_" & CostanteHidden
                        BtnP.Attributes.Add("class", "ButtonAdd")
                        ' The script reveals index RigaDefault + k + 1. For the last spare row
                        ' that index is one past the generated rows, and the lookup is guarded
                        ' only for the buttons, not for the row.
                        JS = "$('" & ClientID & "_Row_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k + 1 & "').show();"
                        JS &= "if($('" & ClientID & "_BtnP_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "') != undefined) {$('" & ClientID & "_BtnP_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "').hide();}"
                        ' The add button is visible except at k = 3 and on the first row of an
                        ' empty account, where PrimaRigaHidden is still True. Only when visible
                        ' does its script also hide this row's delete button.
                        If k <> 3 AndAlso PrimaRigaHidden = False Then
                            BtnP.Attributes.Add("style", "display:block;float:left;")
                            JS &= "if($('" & ClientID & "_BtnM_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "')!= undefined){$('" & ClientID & "_BtnM_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "').hide();}"
                        Else
                            BtnP.Attributes.Add("style", "display:none;")
                        End If
                        JS &= "CopiaPopUpValue('" & ClientID & "','GestCentroDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "','GestCentroDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k + 1 & "');"
                        JS &= "CopiaPopUpValue('" & ClientID & "','GestVoceDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "','GestVoceDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k + 1 & "');"
                        JS &= "CompilaResiduoDaText('" & ClientID & "'," & RigaDefault + k & "," & TotaleConto.ToString("N", JSFormat) & ",'TextVal_" & (RigheConto.Key & "").Trim & "','Totale_" & (RigheConto.Key & "").Trim & "');"
                        JS &= "ControllaTotaleCombinazione('" & ClientID & "'," & RigheConto.Value.Count + NMaxRighe & ",'" & ClientID & "_HDC_" & (RigheConto.Key & "").Trim & "','TextVal_" & (RigheConto.Key & "").Trim & "','Totale_" & (RigheConto.Key & "").Trim & "'," & TotaleConto.ToString("N", JSFormat) & ");"
                        JS &= "ControllaCombinazioni('" & ClientID & "','" & ListaIDHidden & "');"

                        BtnP.Attributes.Add("onclick", JS)
                        Cell.Controls.Add(BtnP)

                        Dim btnM As New HtmlInputButton
                        btnM.ID = "BtnM_" & CostanteHidden
                        btnM.Attributes.Add("class", "ButtonDelete")
                        JS = "$('" & ClientID & "_Row_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "').hide();"
                        JS &= "if($('" & ClientID & "_BtnP_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k - 1 & "') != undefined){$('" & ClientID & "_BtnP_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k - 1 & "').show();}"
                        ' The delete button is hidden on the first row of an empty account, so
                        ' that row cannot be removed. On later rows, deleting shows the previous
                        ' add button, and shows the previous delete button too unless this row's
                        ' index is 1.
                        If PrimaRigaHidden = False Then
                            btnM.Attributes.Add("style", "display:block;float:left;")
                            If RigaDefault + k <> 1 Then JS &= "if($('" & ClientID & "_BtnM_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k - 1 & "').show();}"
                        Else
                            btnM.Attributes.Add("style", "display:none;")
                        End If

                        ' Clearing the amount and both popups makes the hidden row post empty
                        ' values, so a reload does not bring the deleted split back.
                        JS &= "$('" & ClientID & "_TextVal_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "').value='';"
                        JS &= "PulisciPopUp('" & ClientID & "_GestCentroDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "');"
                        JS &= "PulisciPopUp('" & ClientID & "_GestVoceDiCosto_" & (RigheConto.Key & "").Trim & "_" & RigaDefault + k & "');"
                        JS &= "ControllaTotaleCombinazione('" & ClientID & "'," & RigheConto.Value.Count + NMaxRighe & ",'" & ClientID & "_HDC_" & (RigheConto.Key & "").Trim & "','TextVal_" & (RigheConto.Key & "").Trim & "','Totale_" & (RigheConto.Key & "").Trim & "'," & TotaleConto.ToString("N", JSFormat) & ");"
                        JS &= "ControllaCombinazioni('" & ClientID & "','" & ListaIDHidden & "');"
                        btnM.Attributes.Add("onclick", JS)

                        Cell.Controls.Add(btnM)
                        Row.Cells.Add(Cell)
                        TableCostiCostoAnalitica.Rows.Add(Row)
                        ' From the second spare row on, buttons and visibility follow the
                        ' follow-on rules, even for an account with no stored rows.
                        PrimaRigaHidden = False
                    Next
                Next
            End If
            ' The table holds, per account, one header row, one row per stored split and NMaxRighe
            ' + 1 spare rows.
            Return TableCostiCostoAnalitica
        Catch ex As Exception
            ' The error is logged with the current user before Nothing is returned. Url may
            ' already hold fragments for the accounts processed before the failure.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


#End Region

End Class
