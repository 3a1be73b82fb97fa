' Builds the two-row header table for the label-printing grid of the order operations control. The
' trimmed request parameter "modalitastampaetich" picks the layout. When it equals "versamenti",
' the order, product and printed-flag columns are dropped, and the Boolean argument adds two
' pallet columns; the shared columns then get different widths. Captions come from the shared
' Language dictionary, and the key itself is the fallback text. The second row repeats the first
' row's widths with blank cells, except under the "stampa" column, which holds client-side
' select-all and deselect-all buttons.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports TelnoVan
Imports WebWindow

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Fogli"
    ''' <summary>
    ''' Returns the finished table, or Nothing if any step throws, so callers must check for Nothing
    ''' before adding the result to a page. The flag only matters in "versamenti" mode. In every
    ''' combination the widths total 100%: default mode is 10+18+10+10+15+10+10+13+2+2, "versamenti"
    ''' without the flag is 10+20+20+10+19+19+2, and with the flag it is 10+10+15+5+14+14+10+20+2.
    ''' </summary>
    Private Function GeneraWindowStampaEtichetta_HeaderRow(ByVal TrovatoUtilizzaPalletID As Boolean) As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0


            Dim RigaTable As New TableRow
            RigaTable.CssClass = "HeaderRow"

            Dim NewCell As TableHeaderCell = Nothing

            ' Appending "" turns a missing parameter (Nothing) into an empty string, so Trim
            ' cannot fail. Any value other than "versamenti", including an absent one, gives the
            ' default layout with the order and product columns.
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell = New TableHeaderCell
                NewCell.Width = Unit.Percentage(10)
                ' Every caption follows the same pattern: look up the key in Language and fall
                ' back to the raw key, so a missing translation shows the key instead of raising a
                ' KeyNotFoundException.
                If Language.ContainsKey("ordine") Then
                    NewCell.Text = Language("ordine")
                Else
                    NewCell.Text = "ordine"
                End If
                RigaTable.Cells.Add(NewCell)

                NewCell = New TableHeaderCell
                NewCell.Width = Unit.Percentage(18)
                If Language.ContainsKey("prodotto") Then
                    NewCell.Text = Language("prodotto")
                Else
                    NewCell.Text = "prodotto"
                End If
                RigaTable.Cells.Add(NewCell)
            End If

            ' This column is 10% wide in every layout, so it has no mode-dependent width.
            NewCell = New TableHeaderCell
            NewCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("mcopie") Then
                NewCell.Text = Language("mcopie")
            Else
                NewCell.Text = "mcopie"
            End If
            RigaTable.Cells.Add(NewCell)


            ' Example: in "versamenti" mode with the flag false, this column widens from 10% to
            ' 20%. That takes up part of the 28% freed by dropping the order and product columns.
            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(10)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(20)
                Else
                    NewCell.Width = Unit.Percentage(10)
                End If
            End If
            If Language.ContainsKey("formato") Then
                NewCell.Text = Language("formato")
            Else
                NewCell.Text = "formato"
            End If
            RigaTable.Cells.Add(NewCell)

            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(15)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(20)
                Else
                    NewCell.Width = Unit.Percentage(15)
                End If
            End If
            If Language.ContainsKey("stampante") Then
                NewCell.Text = Language("stampante")
            Else
                NewCell.Text = "stampante"
            End If
            RigaTable.Cells.Add(NewCell)

            ' The narrowest column in the pallet layout (5%) leaves room for the two pallet
            ' columns, which take 30% between them.
            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(10)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(10)
                Else
                    NewCell.Width = Unit.Percentage(5)
                End If
            End If
            If Language.ContainsKey("stampa") Then
                NewCell.Text = Language("stampa")
            Else
                NewCell.Text = "stampa"
            End If
            RigaTable.Cells.Add(NewCell)

            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(10)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(19)
                Else
                    NewCell.Width = Unit.Percentage(14)
                End If
            End If
            If Language.ContainsKey("quantita") Then
                NewCell.Text = Language("quantita")
            Else
                NewCell.Text = "quantita"
            End If
            RigaTable.Cells.Add(NewCell)

            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(13)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(19)
                Else
                    NewCell.Width = Unit.Percentage(14)
                End If
            End If
            If Language.ContainsKey("netichette") Then
                NewCell.Text = Language("netichette")
            Else
                NewCell.Text = "netichette"
            End If
            RigaTable.Cells.Add(NewCell)

            ' The pallet columns exist only when both conditions hold. The second row repeats this
            ' same check so the column counts of the two rows match.
            If (Request("modalitastampaetich") & "").Trim() = "versamenti" Then
                If TrovatoUtilizzaPalletID Then
                    NewCell = New TableHeaderCell
                    NewCell.Width = Unit.Percentage(10)
                    If Language.ContainsKey("azpid") Then
                        NewCell.Text = Language("azpid")
                    Else
                        NewCell.Text = "azpid"
                    End If
                    RigaTable.Cells.Add(NewCell)

                    NewCell = New TableHeaderCell
                    NewCell.Width = Unit.Percentage(20)
                    If Language.ContainsKey("palletid") Then
                        NewCell.Text = Language("palletid")
                    Else
                        NewCell.Text = "palletid"
                    End If
                    RigaTable.Cells.Add(NewCell)
                End If
            End If

            ' In default mode a narrow printed-flag column shows the short caption "S." and puts
            ' the full wording in the tooltip, since 2% cannot fit a whole word.
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell = New TableHeaderCell
                NewCell.Width = Unit.Percentage(2)
                If Language.ContainsKey("stamp") Then
                    NewCell.Text = Language("stamp")
                Else
                    NewCell.Text = "S."
                End If
                If Language.ContainsKey("stampato") Then
                    NewCell.ToolTip = Language("stampato")
                Else
                    NewCell.ToolTip = "stampato"
                End If
                RigaTable.Cells.Add(NewCell)
            End If

            ' This trailing 2% blank column is added in every mode and closes both rows.
            NewCell = New TableHeaderCell
            NewCell.Width = Unit.Percentage(2)
            NewCell.Text = " "
            RigaTable.Cells.Add(NewCell)

            Tabella.Rows.Add(RigaTable)

            ' The second row must have exactly as many cells as the first, in the same order and
            ' with the same widths, or the header columns would misalign. Any column added to or
            ' removed from the first row needs a matching change here.
            RigaTable = New TableRow
            RigaTable.CssClass = "HeaderRow"

            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell = New TableHeaderCell
                NewCell.Width = Unit.Percentage(10)
                NewCell.Text = " "
                RigaTable.Cells.Add(NewCell)

                NewCell = New TableHeaderCell
                NewCell.Width = Unit.Percentage(18)
                NewCell.Text = " "
                RigaTable.Cells.Add(NewCell)
            End If

            NewCell = New TableHeaderCell
            NewCell.Width = Unit.Percentage(10)
            NewCell.Text = " "
            RigaTable.Cells.Add(NewCell)

            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(10)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(20)
                Else
                    NewCell.Width = Unit.Percentage(10)
                End If
            End If
            NewCell.Text = " "
            RigaTable.Cells.Add(NewCell)

            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(15)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(20)
                Else
                    NewCell.Width = Unit.Percentage(15)
                End If
            End If
            NewCell.Text = " "
            RigaTable.Cells.Add(NewCell)

            ' This cell sits under the "stampa" caption and uses the same mode-dependent widths as
            ' that column. It holds buttons instead of blank text.
            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(10)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(10)
                Else
                    NewCell.Width = Unit.Percentage(5)
                End If
            End If

            ' Both buttons call the client-side CheckboxSelection function. They pass true to
            ' check or false to uncheck, plus the control's ClientID joined to "_TableEtich" as
            ' the target id, so the script acts only on this control's instance even when several
            ' are on the page.
            Dim Button As New HtmlControls.HtmlInputButton
            Button.Attributes.Add("onclick", "CheckboxSelection(true,'" + Me.ClientID + "_TableEtich');")
            Button.Attributes.Add("class", "ButtonCheck")

            NewCell.Controls.Add(Button)

            Button = New HtmlControls.HtmlInputButton
            Button.Attributes.Add("onclick", "CheckboxSelection(false,'" + Me.ClientID + "_TableEtich');")
            Button.Attributes.Add("class", "ButtonUncheck")
            NewCell.Controls.Add(Button)
            RigaTable.Cells.Add(NewCell)

            ' From here on the blank cells copy the first row's widths for the quantity and
            ' label-count columns, including the same 19%/14% split in "versamenti" mode.
            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(10)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(19)
                Else
                    NewCell.Width = Unit.Percentage(14)
                End If
            End If
            NewCell.Text = " "
            RigaTable.Cells.Add(NewCell)

            NewCell = New TableHeaderCell
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell.Width = Unit.Percentage(13)
            Else
                If Not TrovatoUtilizzaPalletID Then
                    NewCell.Width = Unit.Percentage(19)
                Else
                    NewCell.Width = Unit.Percentage(14)
                End If
            End If
            NewCell.Text = " "
            RigaTable.Cells.Add(NewCell)

            ' The blank cells under the pallet columns follow the same rule as their captions
            ' above, so both rows gain two cells together.
            If (Request("modalitastampaetich") & "").Trim() = "versamenti" Then
                If TrovatoUtilizzaPalletID Then
                    NewCell = New TableHeaderCell
                    NewCell.Width = Unit.Percentage(10)
                    NewCell.Text = " "
                    RigaTable.Cells.Add(NewCell)

                    NewCell = New TableHeaderCell
                    NewCell.Width = Unit.Percentage(20)
                    NewCell.Text = " "
                    RigaTable.Cells.Add(NewCell)
                End If
            End If

            ' This is the spacer under the printed-flag column and is added only in default mode,
            ' matching the first row.
            If (Request("modalitastampaetich") & "").Trim() <> "versamenti" Then
                NewCell = New TableHeaderCell
                NewCell.Width = Unit.Percentage(2)
                NewCell.Text = " "
                RigaTable.Cells.Add(NewCell)
            End If

            NewCell = New TableHeaderCell
            NewCell.Width = Unit.Percentage(2)
            NewCell.Text = " "
            RigaTable.Cells.Add(NewCell)

            Tabella.Rows.Add(RigaTable)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

#End Region

End Class
