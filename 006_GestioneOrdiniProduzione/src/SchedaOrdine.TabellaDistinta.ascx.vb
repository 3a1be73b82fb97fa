' Builds the two server-side tables that show a production order's bill of materials on the order
' sheet: a fixed header table and a data table with one row per component. The two are separate
' Table objects, so their columns are kept in step only by percentage widths. For example, the
' header's 34% product column covers the data row's 2% status cell plus its 32% product cell. The
' data method reads shortages, products, stock and lookup descriptions through the given ODBC
' connection, passes each row to the cascade-menu and lot-detail helpers, and closes that
' connection before returning. Both methods log any exception with the current user and return
' Nothing instead of a table.
Imports System.Data.Odbc
Imports System.Web.UI
Imports PWKernel.FunzioniOrdiniProduzione
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniControlloQualita

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Builds the single header row. Each caption is looked up in Language, and the key itself is
    ''' shown when no translation exists. The widths 34+12+10+2+4+8+6+6+6+10+2 add up to exactly
    ''' 100%.
    ''' </summary>
    Private Function StampaTabellaDistinta_Header()
        Try
            Dim table As New Table
            table.CssClass = "CoolGridSmall"
            table.Width = Unit.Percentage(100)
            table.CellPadding = 0
            table.CellSpacing = 0


            Dim row As New TableRow
            row.CssClass = "HeaderRow"

            Dim CellTipo As New TableHeaderCell
            CellTipo.Width = Unit.Percentage(34)
            If Language.ContainsKey("prodotto") = True Then
                CellTipo.Text = Language("prodotto")
            Else
                CellTipo.Text = "prodotto"
            End If
            row.Cells.Add(CellTipo)

            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(12)
            If Language.ContainsKey("magazzino") = True Then
                CellTipo.Text = Language("magazzino")
            Else
                CellTipo.Text = "magazzino"
            End If
            row.Cells.Add(CellTipo)

            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(10)
            If Language.ContainsKey("faseproduzioneassociata") = True Then
                CellTipo.Text = Language("faseproduzioneassociata")
            Else
                CellTipo.Text = "faseproduzioneassociata"
            End If
            row.Cells.Add(CellTipo)

            ' Narrow columns show a short abbreviation as text and put the translated full name in
            ' the tooltip. The quantity columns further on follow the same short-caption,
            ' long-tooltip pattern.
            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(2)
            CellTipo.Text = "R."
            If Language.ContainsKey("recuperocomponente") = True Then
                CellTipo.ToolTip = Language("recuperocomponente")
            Else
                CellTipo.ToolTip = "recuperocomponente"
            End If
            row.Cells.Add(CellTipo)

            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(4)
            CellTipo.Text = "C."
            If Language.ContainsKey("coefficiente") = True Then
                CellTipo.ToolTip = Language("coefficiente")
            Else
                CellTipo.ToolTip = "coefficiente"
            End If
            row.Cells.Add(CellTipo)

            ' This 8% header sits over two data cells: the 2% unit-of-measure cell and the 6%
            ' quantity cell.
            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(8)
            If Language.ContainsKey("quantita") = True Then
                CellTipo.Text = Language("quantita")
            Else
                CellTipo.Text = "quantita"
            End If
            row.Cells.Add(CellTipo)

            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(6)
            If Language.ContainsKey("qprelevata") = True Then
                CellTipo.Text = Language("qprelevata")
            Else
                CellTipo.Text = "qprelevata"
            End If
            If Language.ContainsKey("quantitaprelevata") = True Then
                CellTipo.ToolTip = Language("quantitaprelevata")
            Else
                CellTipo.ToolTip = "quantitaprelevata"
            End If
            row.Cells.Add(CellTipo)

            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(6)
            If Language.ContainsKey("qimpegnata") = True Then
                CellTipo.Text = Language("qimpegnata")
            Else
                CellTipo.Text = "qimpegnata"
            End If
            If Language.ContainsKey("quantitaimpegnata") = True Then
                CellTipo.ToolTip = Language("quantitaimpegnata")
            Else
                CellTipo.ToolTip = "quantitaimpegnata"
            End If
            row.Cells.Add(CellTipo)

            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(6)
            If Language.ContainsKey("mancanti") = True Then
                CellTipo.Text = Language("mancanti")
            Else
                CellTipo.Text = "mancanti"
            End If
            row.Cells.Add(CellTipo)

            ' This 10% header sits over the data row's 2% supply-line type cell and its 8%
            ' supply-line cell.
            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(10)
            If Language.ContainsKey("lineaappr") = True Then
                CellTipo.Text = Language("lineaappr")
            Else
                CellTipo.Text = "lineaappr"
            End If
            If Language.ContainsKey("lineaapprovvigionamento") = True Then
                CellTipo.ToolTip = Language("lineaapprovvigionamento")
            Else
                CellTipo.ToolTip = "lineaapprovvigionamento"
            End If
            row.Cells.Add(CellTipo)

            ' A blank trailing header cell brings the total to 100%. The data row's own cells add
            ' up to 98%, which leaves these 2% over.
            CellTipo = New TableHeaderCell
            CellTipo.Width = Unit.Percentage(2)
            CellTipo.Text = ""
            row.Cells.Add(CellTipo)

            table.Rows.Add(row)

            Return table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "stampa"
    ''' <summary>
    ''' Renders one row per DistintaOrdine, in ListaDistinta order. Missing setup data raises an
    ''' exception with an "er_" code, which is logged and turns the whole result into Nothing.
    ''' DBData is closed on both success and failure, so a caller cannot reuse it after this call.
    ''' </summary>
    Private Function StampaTabellaDistinta_Dati(ByRef DBData As OdbcConnection, ByVal ListaDistinta As ArrayList) As Table
        Try
            Dim table As New Table
            table.ID = "TableRigheDistinta"
            table.CssClass = "CoolGridSmall"
            table.Width = Unit.Percentage(100)
            table.CellPadding = 3
            table.CellSpacing = 0

            Dim FunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Login)
            Dim FunzioniMagazzino As New PWKernel.FunzioniMagazzino(Login)

            Dim CausaleMov As New PWKernel.FunzioniMagazzino.CausaliMovimentoMagazzino
            CausaleMov = Nothing

            Dim MagazzinoDefaultTransito As String = ""
            Dim BufProdotto As New Dictionary(Of String, PWKernel.FunzioniProdotti.Prodotto)
            Dim ObjProdotto As New PWKernel.FunzioniProdotti.Prodotto
            ObjProdotto = Nothing

            ' Families and subgroups are loaded once for all rows. A product whose family or
            ' subgroup appears in these tables is treated as automatically picked: it gets the
            ' stock check in the status cell and the "autoprel" caption in the committed column.
            Dim ListaFamiglie As Hashtable = FunzioniProdotti.RecuperaListaFamiglie(DBData, TelnoVan.TelnoVan.BooleanFilter.SI)
            If ListaFamiglie Is Nothing Then
                Throw New Exception("er_RecuperaListaFamiglie")
            End If
            Dim ListaSottogruppi As Hashtable = FunzioniProdotti.RecuperaListaSottogruppi(DBData, TelnoVan.TelnoVan.BooleanFilter.SI)
            If ListaSottogruppi Is Nothing Then
                Throw New Exception("er_RecuperaListaSottogruppi")
            End If

            Dim UtilizzoRigheDiDistinta As TelnoVan.TelnoVan.stResult
            ' The result decides whether the status column is filled. Err aborts the table. Ok
            ' enables the status icons and requires both a movement reason and a transit
            ' warehouse. Any other result leaves every status cell empty and the transit warehouse
            ' blank.
            UtilizzoRigheDiDistinta = FunzioniOrdiniProduzione.ControllaPresenzaFaseMovimentazioneMagazzino(DBData, Ordine.Chiave)
            If UtilizzoRigheDiDistinta = TelnoVan.TelnoVan.stResult.Err Then
                Throw New Exception("er_ControllaPresenzaFaseMovimentazioneMagazzino_" & CStr(Ordine.Chiave))
            End If

            If UtilizzoRigheDiDistinta = TelnoVan.TelnoVan.stResult.Ok Then

                ' The reason looked up for production transfer output must come back with a
                ' non-blank code, otherwise the whole table is abandoned.
                CausaleMov = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DBData, PWKernel.FunzioniMagazzino.ComportamentoCausale.OutTrasferimentoProduzione)
                If (CausaleMov.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & CStr(PWKernel.FunzioniMagazzino.ComportamentoCausale.OutTrasferimentoProduzione))
                End If

                'MagazzinoDefault
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") = True AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                    ' The company parameter MAGAZZINOTRANSITOPRODUZIONE must exist and be
                    ' non-blank. Its value is passed on to the lot-detail helper for each row.
                    MagazzinoDefaultTransito = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
                Else
                    Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
                End If
            End If

            Dim CodiceProdPrec As String = ""
            For Each objDbGrid As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In ListaDistinta
                ' Fetches the shortage record for this component, identified by production order
                ' type, row key, bill-of-materials component type and the order key. Its figures
                ' drive the row colour and the shortage and supply-line cells.
                Dim Dis As PWKernel.FunzioniLogistica.Mancante = FunzioniLogistica.RecuperaMancanteComponenteOrdine(DBData, TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione, objDbGrid.Chiave, PWKernel.FunzioniLogistica.TipoComponenteImpegno.ComponenteDistintaBase, 0, objDbGrid.ChiaveOrdine)
                ' Products are cached by code, so each distinct code is read only once per call.
                ' For example, three rows for the same component cause a single PrelevaProdotto
                ' call. A product returned with a blank code aborts the table, with the product
                ' code in the message.
                If BufProdotto.ContainsKey(objDbGrid.CodiceProdotto) = True Then
                    ObjProdotto = BufProdotto(objDbGrid.CodiceProdotto)
                Else
                    ObjProdotto = FunzioniProdotti.PrelevaProdotto(DBData, objDbGrid.CodiceProdotto, False, False)
                    If (ObjProdotto.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & objDbGrid.CodiceProdotto)
                    End If
                    BufProdotto.Add(objDbGrid.CodiceProdotto, ObjProdotto)
                End If

                Dim rowTipo As New TableRow
                ' Red takes precedence over yellow. A row with order shortage 0 and week shortage
                ' 2 turns yellow, and one with both at 0 keeps the default style.
                If Dis.QuantitaMancanteSuOrdine > 0 Then
                    rowTipo.CssClass = "RedRow"
                ElseIf Dis.QuantitaMancanteSettimana > 0 Then
                    rowTipo.CssClass = "YellowRow"
                End If

                ' Quality-control parameters are read for every row, without caching, and are used
                ' only by the cascade-menu helper.
                Dim Parametri As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, objDbGrid.CodiceProdotto)

                Dim CellTipo As New TableCell
                CellTipo.Width = Unit.Percentage(2)
                Dim QuantitaRichiesta As Decimal
                If UtilizzoRigheDiDistinta = TelnoVan.TelnoVan.stResult.Ok Then
                    ' When the line has automatic production picks, the tick for a settled row and
                    ' the stock warning are independent, so both can appear together. Example:
                    ' Quantita 10, Prelevata 4 gives 6 still required; stock of 5 then shows the
                    ' warning.
                    If ObjLinea.PrelieviAutomaticiProduzione Then
                        If objDbGrid.SaldaRigaDistinta Then
                            Dim buttonSaldaDist As New HtmlControls.HtmlInputButton
                            buttonSaldaDist.Attributes.Add("class", "ButtonTick")
                            If Language.ContainsKey("componentesaldato") = True Then
                                buttonSaldaDist.Attributes.Add("title", Language("componentesaldato"))
                            Else
                                buttonSaldaDist.Attributes.Add("title", "componentesaldato")
                            End If
                            CellTipo.Controls.Add(buttonSaldaDist)
                        End If
                        If objDbGrid.Quantita > objDbGrid.QuantitaPrelevata Then
                            QuantitaRichiesta = objDbGrid.Quantita - objDbGrid.QuantitaPrelevata
                            ' Stock is read for the row's own warehouse and product only, with the
                            ' remaining filters passed as Nothing.
                            Dim Giacenza As PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino = FunzioniMagazzino.RecuperaGiacenzaProdotto(DBData, objDbGrid.Magazzino, objDbGrid.CodiceProdotto, Nothing, Nothing, Nothing, False)
                            If Giacenza.Quantita < QuantitaRichiesta Then
                                Dim buttonError As New HtmlControls.HtmlInputButton
                                buttonError.Attributes.Add("class", "ButtonError")
                                If Language.ContainsKey("at_giacenzainsufficiente") = True Then
                                    buttonError.Attributes.Add("title", Language("at_giacenzainsufficiente"))
                                Else
                                    buttonError.Attributes.Add("title", "Attenzione: Giacenza non sufficiente")
                                End If
                                CellTipo.Controls.Add(buttonError)
                            End If
                        End If
                    Else
                        ' Otherwise a settled row shows only the tick. For automatically picked
                        ' products the stock is compared with Quantita - QuantitaPrelevata. That
                        ' difference can be zero or negative, and then a non-negative stock raises
                        ' no warning.
                        If objDbGrid.SaldaRigaDistinta Then
                            Dim buttonSaldaDist As New HtmlControls.HtmlInputButton
                            buttonSaldaDist.Attributes.Add("class", "ButtonTick")
                            If Language.ContainsKey("componentesaldato") = True Then
                                buttonSaldaDist.Attributes.Add("title", Language("componentesaldato"))
                            Else
                                buttonSaldaDist.Attributes.Add("title", "componentesaldato")
                            End If
                            CellTipo.Controls.Add(buttonSaldaDist)
                        ElseIf ListaFamiglie.ContainsKey(ObjProdotto.Famiglia) OrElse ListaSottogruppi.ContainsKey(ObjProdotto.SottoGruppo) Then
                            QuantitaRichiesta = objDbGrid.Quantita - objDbGrid.QuantitaPrelevata
                            Dim Giacenza As PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino = FunzioniMagazzino.RecuperaGiacenzaProdotto(DBData, objDbGrid.Magazzino, objDbGrid.CodiceProdotto, Nothing, Nothing, Nothing, False)
                            If Giacenza.Quantita < QuantitaRichiesta Then
                                Dim buttonError As New HtmlControls.HtmlInputButton
                                buttonError.Attributes.Add("class", "ButtonError")
                                If Language.ContainsKey("at_giacenzainsufficiente") = True Then
                                    buttonError.Attributes.Add("title", Language("at_giacenzainsufficiente"))
                                Else
                                    buttonError.Attributes.Add("title", "Attenzione: Giacenza non sufficiente")
                                End If
                                CellTipo.Controls.Add(buttonError)
                            End If
                        ElseIf objDbGrid.Quantita <> objDbGrid.QuantitaPrelevata Then
                            If objDbGrid.Quantita > (objDbGrid.QuantitaPrelevata + objDbGrid.QuantitaImpegnata) Then
                                Dim buttonError As New HtmlControls.HtmlInputButton
                                buttonError.Attributes.Add("class", "ButtonError")
                                If Language.ContainsKey("at_quantitaprelevata") = True Then
                                    buttonError.Attributes.Add("title", Language("at_quantitaprelevata"))
                                Else
                                    buttonError.Attributes.Add("title", "at_quantitaprelevata")
                                End If
                                CellTipo.Controls.Add(buttonError)
                            End If
                        End If
                    End If
                End If
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(32)
                CellTipo.CssClass = "textTruncate"
                ' Shows "code - description", with the same trimmed text as the tooltip so a
                ' truncated name can still be read in full.
                CellTipo.Text = objDbGrid.CodiceProdotto & " - " & objDbGrid.DescrizioneProdotto
                CellTipo.ToolTip = (CellTipo.Text & "").Trim()
                CellTipo.CssClass = "LinkCell"
                ' When MODALITAELCO is true the cell gets no link. A value that Boolean.Parse
                ' cannot read raises an exception, which ends in the Catch block and a Nothing
                ' result.
                If ListaParametri.ContainsKey("MODALITAELCO") = True AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                    'NONE
                Else
                    ' Double-clicking opens the product sheet in view mode, through a tab-change
                    ' script built by Utility with the product code in the query string.
                    CellTipo.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & objDbGrid.CodiceProdotto & "&modalitascheda=visualizza", ""))
                End If
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(12)
                CellTipo.CssClass = "textTruncate"
                ' The warehouse description comes from an_magazzini, matched on CODICE. Appending
                ' "" keeps the text a string even when the lookup yields nothing.
                CellTipo.Text = objDbGrid.Magazzino & " - " & Utility.GetCodeValue(DBData, "an_magazzini", objDbGrid.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                CellTipo.ToolTip = CellTipo.Text
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(10)
                CellTipo.CssClass = "textTruncate"
                ' A blank phase leaves the cell empty and skips the lookup in an_prz_fasi.
                If (objDbGrid.FaseProduzioneAssociata & "").Trim <> "" Then
                    CellTipo.Text = (Utility.GetCodeValue(DBData, "an_prz_fasi", objDbGrid.FaseProduzioneAssociata, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").Trim()
                    CellTipo.ToolTip = CellTipo.Text
                End If
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(2)
                CellTipo.HorizontalAlign = HorizontalAlign.Center
                ' Recovery components get an add-style marker in place of text, with the
                ' translated name as its title.
                If objDbGrid.Recupero Then
                    Dim SpanMath As New HtmlControls.HtmlGenericControl("DIV")
                    SpanMath.Attributes.Add("class", "ButtonMathAdd")
                    If Language.ContainsKey("recuperocomponente") Then
                        SpanMath.Attributes.Add("title", Language("recuperocomponente"))
                    Else
                        SpanMath.Attributes.Add("title", "recuperocomponente")
                    End If
                    CellTipo.Controls.Add(SpanMath)
                End If
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(4)
                CellTipo.HorizontalAlign = HorizontalAlign.Right
                ' Four decimals are shown, so a coefficient of 1.5 appears as 1.5000, using the
                ' current culture's separator.
                CellTipo.Text = Decimal.Parse(objDbGrid.Coefficiente).ToString("N4")
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(2)
                CellTipo.HorizontalAlign = HorizontalAlign.Center
                CellTipo.Text = objDbGrid.UnitaMisura
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(6)
                CellTipo.HorizontalAlign = HorizontalAlign.Right
                ' Recovery rows are negated, and only positive values are printed. A recovery
                ' component with Quantita 3 therefore becomes -3 and shows a blank cell, and a
                ' zero quantity is also left blank.
                Dim q As Decimal = objDbGrid.Quantita
                If objDbGrid.Recupero Then
                    q = -(q)
                End If
                If Decimal.Parse(q) > 0 Then
                    CellTipo.Text = Decimal.Parse(q).ToString("N2")
                End If
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(6)
                CellTipo.HorizontalAlign = HorizontalAlign.Right
                ' A zero quantity taken leaves the cell empty instead of showing 0.00.
                If Decimal.Parse(objDbGrid.QuantitaPrelevata) > 0 Then
                    CellTipo.Text = Decimal.Parse(objDbGrid.QuantitaPrelevata).ToString("N2")
                End If
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(6)
                CellTipo.HorizontalAlign = HorizontalAlign.Right
                ' A positive committed quantity takes precedence. With none, automatically picked
                ' products show the "autoprel" caption centred, with a tooltip; all other products
                ' leave the cell blank.
                If objDbGrid.QuantitaImpegnata > 0 Then
                    CellTipo.Text = objDbGrid.QuantitaImpegnata.ToString("N2")
                ElseIf ListaFamiglie.ContainsKey(ObjProdotto.Famiglia) OrElse ListaSottogruppi.ContainsKey(ObjProdotto.SottoGruppo) Then
                    CellTipo.HorizontalAlign = HorizontalAlign.Center
                    CellTipo.Text = If(Language.ContainsKey("autoprel"), Language("autoprel"), "autoprel")
                    CellTipo.ToolTip = If(Language.ContainsKey("prelieviautomaticiproduzione"), Language("prelieviautomaticiproduzione"), "prelieviautomaticiproduzione")
                End If
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(6)
                CellTipo.HorizontalAlign = HorizontalAlign.Right
                ' A shortage figure is printed only when a shortage record was returned with
                ' Chiave > 0 and the order shortage is positive.
                If Dis.Chiave > 0 Then
                    If Dis.QuantitaMancanteSuOrdine > 0 Then
                        CellTipo.Text = Dis.QuantitaMancanteSuOrdine.ToString("N2")
                    End If
                End If
                ' The tooltip is built whenever the weekly shortage is positive, regardless of
                ' Chiave. It holds two lines of label plus figure, for example the order shortage
                ' 0.00 above a week shortage of 4.00.
                If Dis.QuantitaMancanteSettimana > 0 Then
                    Dim tooltip As String = ""
                    If Language.ContainsKey("mancantesuordine") = True Then
                        tooltip = tooltip & Language("mancantesuordine")
                    Else
                        tooltip = tooltip & "mancantesuordine"
                    End If
                    tooltip = tooltip & Dis.QuantitaMancanteSuOrdine.ToString("N2")
                    tooltip = tooltip & Environment.NewLine
                    If Language.ContainsKey("mancantesusettimana") = True Then
                        tooltip = tooltip & Language("mancantesusettimana")
                    Else
                        tooltip = tooltip & "mancantesusettimana"
                    End If
                    tooltip = tooltip & Dis.QuantitaMancanteSettimana.ToString("N2")
                    CellTipo.ToolTip = tooltip
                End If
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(2)
                CellTipo.HorizontalAlign = HorizontalAlign.Center
                ' The supply-line type code is shown as it is. Only "T" and "P" get a translated
                ' tooltip; any other code shows without one.
                If Dis.Chiave > 0 Then
                    CellTipo.Text = Dis.TipoLineaApprovvigionamento
                    Select Case Dis.TipoLineaApprovvigionamento
                        Case "T"
                            If Language.ContainsKey("terzista") = True Then
                                CellTipo.ToolTip = Language("terzista")
                            Else
                                CellTipo.ToolTip = "terzista"
                            End If
                        Case "P"
                            If Language.ContainsKey("prodinterna") = True Then
                                CellTipo.ToolTip = Language("prodinterna")
                            Else
                                CellTipo.ToolTip = "prodinterna"
                            End If
                    End Select
                End If
                rowTipo.Cells.Add(CellTipo)

                CellTipo = New TableCell
                CellTipo.Width = Unit.Percentage(8)
                ' The supply-line name is shown under the same Chiave > 0 condition as the type
                ' code.
                If Dis.Chiave > 0 Then
                    CellTipo.Text = Dis.LineaApprovvigionamento
                End If
                rowTipo.Cells.Add(CellTipo)


                'CascadeMenu
                StampaTabellaDistinta_Dati_CascadeMenu(DBData, rowTipo, objDbGrid, Parametri, objDbGrid.QuantitaImpegnata)

                ' The row is added only after the cascade-menu helper has been given it, so
                ' anything that helper attaches to the row is already in place.
                table.Rows.Add(rowTipo)

                ' Lot details are added only when the request value, once trimmed, is exactly
                ' "dettagliata" (case-sensitive). The lot rows go straight after their component
                ' row and receive the transit warehouse, which is blank unless the status check
                ' returned Ok.
                If (Request("modalitavisualizza_dis") & "").Trim = "dettagliata" Then
                    'StampaDettagliLotti
                    StampaTabellaDistinta_Dati_DettagliLotti(DBData, table, objDbGrid, MagazzinoDefaultTransito)
                End If
            Next
            ' The connection is closed before the finished table is returned. The Finally block
            ' only repeats this when the state is not already Closed.
            DBData.Close()
            Return table
        Catch ex As Exception
            ' Any exception, including the coded setup failures above, is logged and discards the
            ' partly built table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' On the error path the connection may still be open, so it is closed here as well.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region

End Class
