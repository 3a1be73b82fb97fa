' Builds two pieces of the proforma invoice line table: the menu cell for each line and a subtotal
' row. The menu cell depends on ModalitaScheda and the "azione" request value. In edit mode with
' "ordinarighefattura" requested, it shows up and down arrow buttons that post move actions.
' Otherwise it attaches a cascade menu of AJAX actions to a single button. Every action URL starts
' with the app value and page=10, passes through GeneraUrl, and is embedded in an AjaxExecute
' call. Both methods catch and log any exception, so a failure leaves the cell or row out.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports PWKernel.PWKernel
Imports PWKernel
Imports PWReport.PWReport
Imports PWReport

Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl

#Region "Funzioni specifiche"
    ''' <summary>
    ''' Appends one menu cell to Row. MaxOrdinamento must be the highest Ordinamento among the lines
    ''' being printed, because the down arrow is disabled only on the line whose Ordinamento equals
    ''' it.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_Riga_CascadeMenu(ByRef Row As TableRow, ByVal RigaFatturaProforma As PWKernel.FunzioniFattureProforma.RigaFatturaProforma, ByVal MaxOrdinamento As Integer)
        Try
            'colonnamenu
            Dim Applicazione As String = Utility.ValidateString(Request("app") & "", TelnoVan.TelnoVan.MatchType.Javascript)
            Dim Container2 As String = Utility.ValidateString(Request("container2") & "", TelnoVan.TelnoVan.MatchType.Javascript)
            Dim ColumnMenu As New TableCell()
            ColumnMenu.Width = Unit.Percentage(2)
            ' When sales units are enabled for the company and a product line's UnitaMisura
            ' differs from UMVendita, the cell spans two table rows. The blank check keeps
            ' Boolean.Parse from receiving an empty value.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso RigaFatturaProforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso RigaFatturaProforma.UnitaMisura <> RigaFatturaProforma.UMVendita Then
                ColumnMenu.RowSpan = 2
            End If
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                ' Reorder mode shows only up and down arrows instead of the action menu.
                If (Request("azione") & "") = "ordinarighefattura" Then
                    ' This is the shared base URL for both arrows: the line key plus the id of the
                    ' data container that the response replaces. Each button appends its own
                    ' azione.
                    Dim Url As String = "app=" & Applicazione
                    Url &= "&page=10"
                    Url &= "&chiaveriga=" & RigaFatturaProforma.Chiave
                    Url &= "&containerdatirighe=" & Me.ClientID & "_ContainerTableDati"
                    GeneraUrl(Url, True, True, True)
                    'RIGA SU
                    Dim Button As HtmlInputButton = New HtmlInputButton()
                    Button.ID = "VersoAlto_" & RigaFatturaProforma.Chiave
                    If RigaFatturaProforma.Ordinamento = 1 Then
                        Button.Attributes.Add("class", "ButtonNotActiveUpArrow")
                    Else
                        Button.Attributes.Add("class", "ButtonActiveUpArrow")
                        Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "&azione=spostainalto" & "','" & Me.ClientID & "_ContainerTableDati" & "','POST');")
                    End If
                    ColumnMenu.Controls.Add(Button)

                    'RIGA GIU
                    Button = New HtmlInputButton()
                    ' The ID is set the same way in both branches. Only the class and the presence
                    ' of onclick differ.
                    If RigaFatturaProforma.Ordinamento = MaxOrdinamento Then
                        Button.ID = "VersoBasso_" & RigaFatturaProforma.Chiave
                        Button.Attributes.Add("class", "ButtonNotActiveDownArrow")
                    Else
                        Button.ID = "VersoBasso_" & RigaFatturaProforma.Chiave
                        Button.Attributes.Add("class", "ButtonActiveDownArrow")
                        Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "&azione=spostainbasso" & "','" & Me.ClientID & "_ContainerTableDati" & "','POST');")
                    End If
                    ColumnMenu.Controls.Add(Button)
                Else
                    ' Normal edit mode uses one button per line that opens the cascade menu. The
                    ' class changes when the line has notes, so the button itself shows that notes
                    ' exist.
                    Dim Button As HtmlInputButton = New HtmlInputButton()
                    Button.ID = "ButtonMenu_" & RigaFatturaProforma.Chiave
                    If RigaFatturaProforma.ListaNote.Count > 0 Then
                        Button.Attributes.Add("class", "ButtonDownloadWithNote")
                    Else
                        Button.Attributes.Add("class", "ButtonDownload")
                    End If

                    Dim Testo As String = ""
                    ' The menu id includes the line key so each line gets its own menu. The menu
                    ' is added to this control's Controls rather than to the cell.
                    Dim CascadeMenu As New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigaFatturaProforma.Chiave, Me.ClientID, True, False, "azione", 0)

                    ' Note lines have no edit-line entry. All other line types get one.
                    If RigaFatturaProforma.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota Then
                        Dim Url As String = "app=" & Applicazione
                        Url &= "&page=10"
                        Url &= "&azione=modificarigaproforma"
                        Url &= "&tiporiga=" & RigaFatturaProforma.TipoRiga
                        Url &= "&chiaveriga=" & RigaFatturaProforma.Chiave
                        GeneraUrl(Url, True, True, True)
                        ' Each label is looked up in Language, and the key itself is used as the
                        ' text when no translation exists.
                        If Language.ContainsKey("modificariga") Then
                            Testo = Language("modificariga")
                        Else
                            Testo = "modificariga"
                        End If
                        CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Container2 & "','POST');", "ButtonModify", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                    End If

                    ' The description-edit entry is hidden only when NOMODDESCPROD is present,
                    ' non-empty and true. A missing or empty parameter leaves it visible.
                    If Not (ListaParametri.ContainsKey("NOMODDESCPROD") AndAlso ListaParametri("NOMODDESCPROD") <> "" AndAlso Boolean.Parse(ListaParametri("NOMODDESCPROD"))) Then
                        Dim Url As String = "app=" & Applicazione
                        Url &= "&page=10"
                        Url &= "&azione=modificadescrizioneriga"
                        ' The key is spliced in as JavaScript text that closes the string literal,
                        ' calls encodeURIComponent at click time and reopens it. This only works
                        ' because the URL is later wrapped in AjaxExecute('...').
                        Url &= "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFatturaProforma.Chiave & "", TelnoVan.TelnoVan.MatchType.Javascript) & "')+'" 'non uso encodeurl perchè leva gli spazi mentre encodeuricomponent li trasforma in %20
                        GeneraUrl(Url, True, True, True)
                        If Language.ContainsKey("modificadescrizione") Then
                            Testo = Language("modificadescrizione")
                        Else
                            Testo = "modificadescrizione"
                        End If
                        CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Container2 & "','POST');", "ButtonModify", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                    End If

                    ' Only product lines get the references, customs tariff and weights/packages
                    ' entries.
                    If RigaFatturaProforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                        Dim Url As String = "app=" & Applicazione
                        Url &= "&page=10"
                        Url &= "&azione=gestiscireferenze"
                        Url &= "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFatturaProforma.Chiave & "", TelnoVan.TelnoVan.MatchType.Javascript) & "')+'" 'non uso encodeurl perchè leva gli spazi mentre encodeuricomponent li trasforma in %20
                        GeneraUrl(Url, True, True, True)
                        If Language.ContainsKey("gestiscireferenze") Then
                            Testo = Language("gestiscireferenze")
                        Else
                            Testo = "gestiscireferenze"
                        End If
                        CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Container2 & "','POST');", "ButtonPackage", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)

                        Dim Url2 As String = "app=" & Applicazione
                        Url2 &= "&page=10"
                        Url2 &= "&azione=modificatarifdogana"
                        Url2 &= "&chiaveriga=" & RigaFatturaProforma.Chiave
                        GeneraUrl(Url2, True, True, True)
                        If Language.ContainsKey("modificatarifdogana") Then
                            Testo = Language("modificatarifdogana")
                        Else
                            Testo = "modificatarifdogana"
                        End If
                        CascadeMenu.AddButton("AjaxExecute('" & Url2 & "','" & Container2 & "','POST');", "ButtonTableEdit", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                        ' Weights and packages can be edited only when the line has no linked
                        ' offer line and the header has no DDT, that is, when both keys are zero
                        ' or negative.
                        If RigaFatturaProforma.ChiaveRigaOfferta <= 0 AndAlso TestataFatturaProforma.ChiaveDDT <= 0 Then
                            ' The Url variable from the references entry is reused here because
                            ' that entry has already been added.
                            Url = "app=" & Applicazione
                            Url &= "&page=10"
                            Url &= "&azione=modificapesicolli"
                            Url &= "&chiaveriga=" & RigaFatturaProforma.Chiave
                            GeneraUrl(Url, True, True, True)
                            If Language.ContainsKey("modificapesicolli") Then
                                Testo = Language("modificapesicolli")
                            Else
                                Testo = "modificapesicolli"
                            End If
                            CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Container2 & "','POST');", "ButtonTableEdit", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                        End If
                    End If

                    ' The notes entry is added for every line type in edit mode, regardless of the
                    ' branches above.
                    Dim NoteUrl As String = "app=" & Applicazione
                    NoteUrl &= "&page=10"
                    NoteUrl &= "&azione=gestiscinoterigaproforma"
                    NoteUrl &= "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFatturaProforma.Chiave & "", TelnoVan.TelnoVan.MatchType.Javascript) & "')+'" 'non uso encodeurl perchè leva gli spazi mentre encodeuricomponent li trasforma in %20
                    GeneraUrl(NoteUrl, True, True, True)
                    If Language.ContainsKey("gestiscinoteriga") Then
                        Testo = Language("gestiscinoteriga")
                    Else
                        Testo = "gestiscinoteriga"
                    End If
                    CascadeMenu.AddButton("AjaxExecute('" & NoteUrl & "','" & Container2 & "','POST');", "ButtonNote", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)

                    ' Packaging entries depend on GESTISCIIMBALLI. A missing key means no entry,
                    ' but a present key is parsed directly, with no blank check.
                    If ListaParametri.ContainsKey("GESTISCIIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTISCIIMBALLI")) Then
                        If RigaFatturaProforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                            Dim Url As String = "app=" & Applicazione
                            Url &= "&page=10"
                            ' A line linked to an order line only views its packaging, while an
                            ' unlinked line can manage it. Both cases use the "gestisciimballi"
                            ' label.
                            If RigaFatturaProforma.ChiaveRigaOrdine <> 0 Then
                                Url &= "&azione=visualizzaimballi"
                            Else
                                Url &= "&azione=gestisciimballi"
                            End If
                            Url &= "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFatturaProforma.Chiave & "", TelnoVan.TelnoVan.MatchType.Javascript) & "')+'" 'non uso encodeurl perchè leva gli spazi mentre encodeuricomponent li trasforma in %20
                            GeneraUrl(Url, True, True, True)
                            If Language.ContainsKey("gestisciimballi") Then
                                Testo = Language("gestisciimballi")
                            Else
                                Testo = "gestisciimballi"
                            End If
                            CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Container2 & "','POST');", "ButtonPackage", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                        End If
                    End If

                    ' The delete entry is added for every line in edit mode and comes after all
                    ' the other AddButton calls.
                    Dim Url3 As String = "app=" & Applicazione
                    Url3 &= "&page=10"
                    Url3 &= "&azione=eliminarigaproforma"
                    Url3 &= "&chiaveriga=" & RigaFatturaProforma.Chiave
                    GeneraUrl(Url3, True, True, True)
                    If Language.ContainsKey("eliminariga") Then
                        Testo = Language("eliminariga")
                    Else
                        Testo = "eliminariga"
                    End If
                    CascadeMenu.AddButton("AjaxExecute('" & Url3 & "','" & Container2 & "','POST');", "ButtonDelete", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)

                    ' The menu is bound to a left click on the button and opens to the right. The
                    ' button goes into the cell, while the menu itself was registered on this
                    ' control.
                    CascadeMenu.LinkToControl(Button, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)
                    ColumnMenu.Controls.Add(Button)
                    Me.Controls.Add(CascadeMenu)
                End If
            Else
                ' Any mode other than Modifica is read-only. The menu then offers only viewing
                ' notes and, when packaging is enabled, viewing packaging.
                Dim Button As HtmlInputButton = New HtmlInputButton()
                Button.ID = "ButtonMenu_" & RigaFatturaProforma.Chiave
                If RigaFatturaProforma.ListaNote.Count > 0 Then
                    Button.Attributes.Add("class", "ButtonDownloadWithNote")
                Else
                    Button.Attributes.Add("class", "ButtonDownload")
                End If

                Dim Testo As String = ""
                Dim CascadeMenu As New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigaFatturaProforma.Chiave, Me.ClientID, True, False, "azione", 0)

                ' The read-only notes URL uses the same encodeURIComponent splice as in edit mode,
                ' so it also depends on being placed inside single quotes.
                Dim Url As String = "app=" & Applicazione
                Url &= "&page=10"
                Url &= "&azione=visualizzanoterigaproforma"
                Url &= "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFatturaProforma.Chiave & "", TelnoVan.TelnoVan.MatchType.Javascript) & "')+'" 'non uso encodeurl perchè leva gli spazi mentre encodeuricomponent li trasforma in %20
                GeneraUrl(Url, True, True, True)
                If Language.ContainsKey("visualizzanoteriga") Then
                    Testo = Language("visualizzanoteriga")
                Else
                    Testo = "visualizzanoteriga"
                End If
                CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Container2 & "','POST');", "ButtonNote", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)

                ' Unlike edit mode, this entry is not restricted to product lines or to lines
                ' linked to an order. Every line gets view-only packaging when the parameter is
                ' true.
                If ListaParametri.ContainsKey("GESTISCIIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTISCIIMBALLI")) Then
                    Url = "app=" & Applicazione
                    Url &= "&page=10"
                    Url &= "&azione=visualizzaimballi"
                    Url &= "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFatturaProforma.Chiave & "", TelnoVan.TelnoVan.MatchType.Javascript) & "')+'" 'non uso encodeurl perchè leva gli spazi mentre encodeuricomponent li trasforma in %20
                    GeneraUrl(Url, True, True, True)
                    If Language.ContainsKey("visualizzaimballi") Then
                        Testo = Language("visualizzaimballi")
                    Else
                        Testo = "visualizzaimballi"
                    End If
                    CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Container2 & "','POST');", "ButtonPackage", Testo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                End If
                CascadeMenu.LinkToControl(Button, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)
                ColumnMenu.Controls.Add(Button)
                Me.Controls.Add(CascadeMenu)

            End If
            ' The cell is added only after it has been fully built. An exception above skips this
            ' line, so the row is left without a menu cell.
            Row.Cells.Add(ColumnMenu)
        Catch ex As Exception
            ' Errors are logged with the current user and swallowed, so the caller carries on
            ' building the table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Appends one subtotal row to Table. It shows NumRighe, optionally the quantity totals in
    ''' TotQta, and TotaleParziale with the caption TextTotale. TotQta keys are the labels shown
    ''' next to each quantity.
    ''' </summary>
    Private Sub StampaTabellaRighe_TotaleParziale(ByRef Table As Table, ByVal TotaleParziale As Double, ByVal NumRighe As Integer, ByVal TotQta As Dictionary(Of String, Decimal), ByVal TextTotale As String)
        Try
            'totale parziale
            Dim VisualizzaTotQta As Boolean = ListaParametri.ContainsKey("VISUALIZZATOTQTA") AndAlso Boolean.Parse(ListaParametri("VISUALIZZATOTQTA"))
            Dim Row As New TableRow
            Row.CssClass = "WhiteRow"
            Dim Cell As New TableCell
            Cell.CssClass = "BlueCell"
            Cell.ColumnSpan = 2
            ' The line-count cell spans 2 columns. Its label falls back to the key "numrighe" when
            ' there is no translation.
            Cell.Text = (If(Language.ContainsKey("numrighe"), Language("numrighe"), "numrighe") & " : ") & NumRighe
            Row.Cells.Add(Cell)
            ' The quantity block uses four single cells: blank, label, key or info icon, and sum.
            ' This matches the ColumnSpan of 4 in the else branch, so both layouts cover 2+4+3+1+2
            ' = 12 columns.
            If VisualizzaTotQta AndAlso TotQta.Count > 0 Then
                Cell = New TableCell
                Cell.Text = ""
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.CssClass = "BlueCell"
                Cell.HorizontalAlign = HorizontalAlign.Right
                Cell.Text = (If(Language.ContainsKey("totaleqta"), Language("totaleqta"), "totaleqta") & " : ")
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.CssClass = "BlueCell"
                Cell.HorizontalAlign = HorizontalAlign.Center
                ' With several keys, the info icon's tooltip lists each total as "value key" on
                ' its own line. For example, {A: 3, B: 2.5} with NumeroDecimaliQuantita = 2 gives
                ' the lines "3.00 A" and "2.50 B", with separators depending on the current
                ' culture.
                If TotQta.Count > 1 Then
                    Dim Div As New HtmlGenericControl("DIV")
                    Div.Attributes.Add("Class", "ButtonInfo")
                    Div.Attributes.Add("style", "display:inline-block")
                    Div.Attributes.Add("title", String.Join(Environment.NewLine, TotQta.Select(Function(k) k.Value.ToString("N" & NumeroDecimaliQuantita) & " " & k.Key)))
                    Cell.Controls.Add(Div)
                ElseIf TotQta.Count = 1 Then
                    ' With exactly one key, the key text itself is shown in this cell.
                    Cell.Text = TotQta.Keys(0)
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.CssClass = "BlueCell"
                Cell.HorizontalAlign = HorizontalAlign.Right
                ' The sum adds the values of all keys together. In the example above it shows
                ' 5.50.
                Cell.Text = TotQta.Select(Function(k) k.Value).Sum.ToString("N" & NumeroDecimaliQuantita)
                Row.Cells.Add(Cell)
            Else
                Cell = New TableCell
                Cell.ColumnSpan = 4
                Row.Cells.Add(Cell)
            End If
            ' The caption cell spans 3 columns, with " : " appended to TextTotale.
            Cell = New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Right
            Cell.ColumnSpan = 3
            Cell.CssClass = "BlueCell"
            Cell.Text = TextTotale
            Cell.Text &= " : "
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Right
            Cell.CssClass = "BlueCell"
            ' The total is formatted with NumeroDecimaliTotali decimals in the current culture.
            ' For example, 1234.5 with 2 decimals renders as 1,234.50 under an English culture.
            Cell.Text &= Double.Parse(TotaleParziale).ToString("N" & NumeroDecimaliTotali)
            Row.Cells.Add(Cell)
            ' The trailing 2-column filler completes the 12 columns, aligned with the line rows.
            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Cell.ColumnSpan = 2
            Row.Cells.Add(Cell)
            ' The row is added only after all its cells have been built. If an exception occurs
            ' earlier, nothing is added to the table.
            Table.Rows.Add(Row)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
