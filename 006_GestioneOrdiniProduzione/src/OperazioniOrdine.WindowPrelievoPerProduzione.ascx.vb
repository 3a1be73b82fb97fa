' Builds two parts of a window for picking components of a production order out of the production
' transit warehouse, and checks the request that the window posts back. The header method renders
' an icon, a localized explanation and the order number with its quantity. The bill-of-materials
' method adds one row per open component on an internal phase, plus one row per available lot for
' traceable products. Each row gets a quantity textbox, and the method appends matching query
' parameters to a caller-owned Url string. ControllaDatiPrelievoPerProduzione applies the same row
' filter to the posted request, and all three take the order key from the request "chiaveordine"
' or from the caller.
Imports System.Data.Odbc
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniContatti
Imports PWKernel.FunzioniCicliLavoro
Imports PWKernel.FunzioniProdotti
Imports PWkernel.FunzioniDocumentoStoricoContatto
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniQualitaPerProduzione
Imports PWKernel.FunzioniControlloQualita
Imports PWKernel.FunzioniOperatori
Imports PWKernel.FunzioniCalendarioLavorativo
Imports PWKernel.FunzioniWMS

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region

#Region "Funzioni Input/Output"

    ''' <summary>
    ''' Builds a one-row table with three cells: a 60-wide icon cell, the localized explanation, and
    ''' the order number with its quantity. On any exception the error is logged and the window is
    ''' left without the header.
    ''' </summary>
    Private Sub GeneraWindowPrelievoPerProduzione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, Ordine As PWkernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim TableIntestazioneCadenzario As New System.Web.UI.WebControls.Table
            TableIntestazioneCadenzario.CssClass = "WhiteTable"
            TableIntestazioneCadenzario.Width = Unit.Percentage(100)
            TableIntestazioneCadenzario.CellPadding = 3
            TableIntestazioneCadenzario.CellSpacing = 3
            Dim RigaIntestazione As New System.Web.UI.WebControls.TableRow
            Dim Cella As New System.Web.UI.WebControls.TableCell
            Cella.Width = 60
            Dim ImmagineIcona As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ImmagineIcona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(ImmagineIcona)
            RigaIntestazione.Cells.Add(Cella)
            Cella = New System.Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            ' Each label falls back to showing its raw key when the Language dictionary has no
            ' entry, so a missing translation never breaks the page.
            If Language.ContainsKey("spiegazioneprelievoperproduzione") = True Then
                Cella.Text = Language("spiegazioneprelievoperproduzione")
            Else
                Cella.Text = "spiegazioneprelievoperproduzione"
            End If
            RigaIntestazione.Cells.Add(Cella)
            Cella = New System.Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            ' The quantity uses format N0 and so shows no decimals, for example 1500 appears as
            ' 1,500 under an English culture.
            Cella.Text = " Ord. " & Ordine.NumeroOrdine & " " & Language("qta") & " <font color=#000>" & Ordine.Quantita.ToString("N0") & "</font>"
            RigaIntestazione.Cells.Add(Cella)
            TableIntestazioneCadenzario.Rows.Add(RigaIntestazione)
            Window.Controls.Add(TableIntestazioneCadenzario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the component grid into CellPrincipale and extends Url with one JavaScript string
    ''' fragment per textbox. QuantitaPrelievoPer is the quantity that each coefficient is
    ''' multiplied by. The fragments close and reopen a single-quoted string, so the caller must
    ''' embed Url inside one.
    ''' </summary>
    Private Sub GeneraWindowPrelievoPerProduzione_Tabella_Distinta(ByRef CellPrincipale As System.Web.UI.WebControls.TableCell, ByRef DBData As Odbc.OdbcConnection, ListaDistinta As System.Collections.ArrayList, QuantitaPrelievoPer As Decimal, ByRef Url As String)
        Try
            Dim Table As New System.Web.UI.WebControls.Table
            Table.CssClass = "CoolGridSmall"
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Dim Riga As New System.Web.UI.WebControls.TableRow
            Riga.CssClass = "HeaderRow"
            Dim Cella As System.Web.UI.WebControls.TableCell = New System.Web.UI.WebControls.TableHeaderCell
            Cella.Width = Unit.Percentage(38)
            If Language.ContainsKey("componente") = True Then
                Cella.Text = Language("componente")
            Else
                Cella.Text = "componente"
            End If
            Riga.Cells.Add(Cella)
            Cella = New System.Web.UI.WebControls.TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("coefficiente") = True Then
                Cella.Text = Language("coefficiente")
            Else
                Cella.Text = "coefficiente"
            End If
            Riga.Cells.Add(Cella)
            Cella = New System.Web.UI.WebControls.TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("necessaria") = True Then
                Cella.Text = Language("necessaria")
            Else
                Cella.Text = "necessaria"
            End If
            Riga.Cells.Add(Cella)
            Cella = New System.Web.UI.WebControls.TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("qprelevata") = True Then
                Cella.Text = Language("qprelevata")
            Else
                Cella.Text = "qprelevata"
            End If
            Riga.Cells.Add(Cella)
            Cella = New System.Web.UI.WebControls.TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("giacenzatr") = True Then
                Cella.Text = Language("giacenzatr")
            Else
                Cella.Text = "giacenzatr"
            End If
            Riga.Cells.Add(Cella)
            Cella = New System.Web.UI.WebControls.TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("qimpegnata") = True Then
                Cella.Text = Language("qimpegnata")
            Else
                Cella.Text = "qimpegnata"
            End If
            Riga.Cells.Add(Cella)
            Cella = New System.Web.UI.WebControls.TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("impegna") = True Then
                Cella.Text = Language("impegna")
            Else
                Cella.Text = "impegna"
            End If
            Riga.Cells.Add(Cella)
            Table.Rows.Add(Riga)

            ' The transit warehouse is a required company parameter. Throwing here jumps to the
            ' final Catch, so nothing is added to CellPrincipale.
            Dim MagazzinoProduzione As String = ""
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") = True AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").Trim <> "" Then
                MagazzinoProduzione = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            Else
                Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
            End If

            ' The default movement reason for third-party deposit picking is used only to filter
            ' movements of non-traceable products. A blank code aborts the grid the same way.
            Dim CausalePredefinita As PWKernel.FunzioniMagazzino.CausaliMovimentoMagazzino = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DBData, FunzioniMagazzino.ComportamentoCausale.MovimentoPrelievoDepositoDiTerzi)
            If (CausalePredefinita.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale")

            ' Phases are loaded once and reused for every row. The order key comes from the
            ' request, not from the ListaDistinta rows.
            Dim FasiDiProduzione As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(DBData, CInt(Request("chiaveordine")))

            For Each RigaDistinta As DistintaOrdine In ListaDistinta
                ' Closed rows (SaldaRigaDistinta) get no grid row and no Url parameter.
                If RigaDistinta.SaldaRigaDistinta = False Then
                    Dim OperazioneInterna As Boolean = True
                    ' A row counts as internal unless its phase code matches a phase flagged
                    ' external. A blank or unmatched phase stays internal.
                    ' ControllaDatiPrelievoPerProduzione uses the same rule, so the validated rows
                    ' match the rendered textboxes.
                    If (RigaDistinta.FaseProduzioneAssociata & "").Trim <> "" Then
                        For Each Fase As FasediProduzione In FasiDiProduzione
                            If Fase.CodiceFase = RigaDistinta.FaseProduzioneAssociata AndAlso Fase.OperazioneEsterna Then OperazioneInterna = False
                        Next
                    End If
                    If OperazioneInterna Then
                        ' A component missing from the product master aborts the whole grid,
                        ' including rows already built.
                        Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaDistinta.CodiceProdotto, False, False)
                        If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                        ' The stock shown in the giacenzatr column is the component's stock in the
                        ' transit warehouse.
                        Dim GiacenzaProdotto As PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino = FunzioniMagazzino.RecuperaGiacenzaProdotto(DBData, MagazzinoProduzione, RigaDistinta.CodiceProdotto, Nothing, Nothing, Nothing, False)

                        Dim ListaGiacenzeLotti As New ArrayList
                        Dim QuantitaPrelievata As Decimal = 0

                        ' For a traceable product, the quantity already picked is the sum of
                        ' recorded picks for this row key in the transit warehouse, and the lots
                        ' with available stock drive the extra lot rows.
                        If FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, RigaDistinta.CodiceProdotto).Tracciabilita Then
                            Dim ListaPrelievi As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(DBData, FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoPerProduzione, RigaDistinta.Chiave, MagazzinoProduzione, 0)
                            For Each RigaPrelievo As PWKernel.FunzioniControlloQualita.Prelievo In ListaPrelievi
                                QuantitaPrelievata += RigaPrelievo.Quantita
                            Next
                            ListaGiacenzeLotti = FunzioniControlloQualita.RecuperaGiacenzeLottiDisponibiliProdotto(DBData, Nothing, RigaDistinta.CodiceProdotto, MagazzinoProduzione)
                        Else
                            ' For a non-traceable product, the quantity is the total of movements
                            ' for this product, order key, order type P and the default reason.
                            ' The row's own picked quantity is then subtracted, so a movement
                            ' total of 30 with 10 on the row gives 20. ListaGiacenzeLotti stays
                            ' empty here, so no lot rows follow.
                            Dim ListaCondizioni As New Specialized.StringCollection
                            ListaCondizioni.Add("MAGAZZINO='" & MagazzinoProduzione & "'")
                            ListaCondizioni.Add("CAUSALE='" & CausalePredefinita.Codice & "'")
                            ListaCondizioni.Add("TIPOORDINE='P'")
                            ListaCondizioni.Add("CHIAVEORDINE=" & RigaDistinta.ChiaveOrdine)
                            Dim MovimentiMagazzino As Object = Utility.GetCodeValue(DBData, "dt_maga_mov", RigaDistinta.CodiceProdotto, "PRODOTTO", "SUM(QUANTITA)", True, ListaCondizioni, "", -1)
                            ' A Nothing, DBNull or empty total leaves the movement quantity at zero.
                            If MovimentiMagazzino IsNot Nothing AndAlso Not MovimentiMagazzino Is DBNull.Value AndAlso CStr(MovimentiMagazzino) <> "" Then QuantitaPrelievata = Decimal.Parse(MovimentiMagazzino)
                            QuantitaPrelievata -= RigaDistinta.QuantitaPrelevata
                        End If

                        Riga = New System.Web.UI.WebControls.TableRow
                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.CssClass = "CellaBordataInferiore"
                        Cella.Text = RigaDistinta.CodiceProdotto & " - " & RigaDistinta.DescrizioneProdotto
                        Riga.Cells.Add(Cella)
                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.CssClass = "CellaBordataInferiore"
                        Cella.Width = Unit.Percentage(10)
                        Cella.Text = RigaDistinta.Coefficiente.ToString("N6")
                        Riga.Cells.Add(Cella)
                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.CssClass = "CellaBordataInferiore"
                        Cella.HorizontalAlign = HorizontalAlign.Right
                        Cella.Text = RigaDistinta.Quantita.ToString("N2")
                        Riga.Cells.Add(Cella)
                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.CssClass = "CellaBordataInferiore"
                        Cella.Width = Unit.Percentage(10)
                        Cella.HorizontalAlign = HorizontalAlign.Right
                        Cella.Text = RigaDistinta.QuantitaPrelevata.ToString("N2")
                        Riga.Cells.Add(Cella)
                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.CssClass = "CellaBordataInferiore"
                        Cella.Width = Unit.Percentage(10)
                        Cella.HorizontalAlign = HorizontalAlign.Right
                        Cella.Text = GiacenzaProdotto.Quantita.ToString("N2")
                        Riga.Cells.Add(Cella)
                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.CssClass = "CellaBordataInferiore"
                        Cella.Width = Unit.Percentage(10)
                        Cella.HorizontalAlign = HorizontalAlign.Right
                        Cella.Text = RigaDistinta.QuantitaImpegnata.ToString("N2")
                        Riga.Cells.Add(Cella)

                        ' The needed quantity is coefficient times QuantitaPrelievoPer, for
                        ' example 0.25 × 100 = 25. When the technical unit differs from the stock
                        ' unit it is scaled by the ratio, so a ratio of 2 gives 50. The result is
                        ' rounded to two decimals.
                        Dim QuantitaNecessaria As Decimal = RigaDistinta.Coefficiente * QuantitaPrelievoPer
                        If Prodotto.UnitaMisuraTecnica <> Prodotto.UnitaMisura Then
                            ' The multiplication runs in Double and is converted back to Decimal
                            ' on assignment.
                            QuantitaNecessaria = Convert.ToDouble(QuantitaNecessaria) * Prodotto.RapportoUnitaMisura
                        End If

                        QuantitaNecessaria = Math.Round(QuantitaNecessaria, 2)

                        ' For a non-traceable product this sum rebuilds the movement total (20 +
                        ' 10 = 30), because that branch had subtracted the row's picked quantity
                        ' earlier.
                        Dim QuantitaPerPrelievo As Decimal = QuantitaNecessaria - (QuantitaPrelievata + RigaDistinta.QuantitaPrelevata)

                        For Each Giacenza As PWKernel.FunzioniControlloQualita.GiacenzaLotto In ListaGiacenzeLotti
                            If Giacenza.QuantitaDisponibile > QuantitaPerPrelievo Then
                                QuantitaPerPrelievo = 0
                                Exit For
                            Else
                                QuantitaPerPrelievo -= Giacenza.QuantitaDisponibile
                            End If
                        Next

                        If QuantitaPerPrelievo < 0 Then QuantitaPerPrelievo = 0

                        Cella = New System.Web.UI.WebControls.TableCell
                        Cella.CssClass = "CellaBordataInferiore"
                        Cella.Width = Unit.Percentage(12)
                        Cella.HorizontalAlign = HorizontalAlign.Center
                        Dim TextPrelievo As New System.Web.UI.WebControls.TextBox
                        ' The textbox ID embeds the row key, so the Url fragment and the posted
                        ' parameter qprelievo plus key refer to the same row.
                        TextPrelievo.ID = "TextPrelievo" & RigaDistinta.Chiave
                        TextPrelievo.CssClass = "InputRedRight"
                        TextPrelievo.Width = Unit.Percentage(80)
                        ' CheckTextBoxValue runs on each key release in 'decimal' mode on the
                        ' client.
                        TextPrelievo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                        ' The suggested pick is quantity minus picked minus committed, for example
                        ' 100 − 30 − 20 = 50. It is not floored, so an over-committed row shows a
                        ' negative value.
                        TextPrelievo.Text = Math.Round(RigaDistinta.Quantita - RigaDistinta.QuantitaPrelevata - RigaDistinta.QuantitaImpegnata, 2)
                        Cella.Controls.Add(TextPrelievo)
                        Riga.Cells.Add(Cella)

                        Table.Rows.Add(Riga)

                        ' The fragment reads the textbox by the ID ClientID_TextPrelievo plus key.
                        ' This relies on the textbox rendering with this control's ClientID and an
                        ' underscore as its prefix, and on $ returning the element by id.
                        Url &= "&qprelievo" & RigaDistinta.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextPrelievo" & RigaDistinta.Chiave & "').value)+'"

                        ' The lot suggestions restart from needed minus already picked, floored at
                        ' zero. Each lot then gets the smaller of the remainder and its available
                        ' stock. With 30 to pick and lots of 12 and 25, the boxes show 12 and 18,
                        ' and any further lot shows 0.
                        QuantitaPerPrelievo = (QuantitaNecessaria - QuantitaPrelievata)
                        If QuantitaPerPrelievo < 0 Then QuantitaPerPrelievo = 0
                        For Each Giacenza As PWKernel.FunzioniControlloQualita.GiacenzaLotto In ListaGiacenzeLotti
                            ' Each lot row repeats the seven-column layout: the external lot in
                            ' the first column, its available stock under giacenzatr, and its
                            ' textbox under impegna. The other cells are empty.
                            Riga = New System.Web.UI.WebControls.TableRow
                            Riga.CssClass = "WhiteRow"
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Text = Giacenza.LottoEsterno
                            Riga.Cells.Add(Cella)
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = Unit.Percentage(10)
                            Riga.Cells.Add(Cella)
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.HorizontalAlign = HorizontalAlign.Right
                            Riga.Cells.Add(Cella)
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = Unit.Percentage(10)
                            Cella.HorizontalAlign = HorizontalAlign.Right
                            Riga.Cells.Add(Cella)
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = Unit.Percentage(10)
                            Cella.HorizontalAlign = HorizontalAlign.Right
                            Cella.Text = Giacenza.QuantitaDisponibile.ToString("N2")
                            Riga.Cells.Add(Cella)
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = Unit.Percentage(10)
                            Cella.HorizontalAlign = HorizontalAlign.Right
                            Riga.Cells.Add(Cella)
                            Cella = New System.Web.UI.WebControls.TableCell
                            Cella.Width = Unit.Percentage(12)
                            Cella.HorizontalAlign = HorizontalAlign.Center
                            TextPrelievo = New System.Web.UI.WebControls.TextBox
                            ' The ID pairs the row key and the lot key with an underscore, which
                            ' becomes the posted parameter qprelievolotto plus rowkey_lotkey in
                            ' the fragment below.
                            TextPrelievo.ID = "TextPrelievoLotto" & RigaDistinta.Chiave & "_" & Giacenza.Chiave
                            TextPrelievo.CssClass = "InputRedRight"
                            TextPrelievo.Width = Unit.Percentage(80)
                            TextPrelievo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                            If QuantitaPerPrelievo > Giacenza.QuantitaDisponibile Then
                                TextPrelievo.Text = Math.Round(Giacenza.QuantitaDisponibile, 2)
                                QuantitaPerPrelievo -= Giacenza.QuantitaDisponibile
                            Else
                                TextPrelievo.Text = Math.Round(QuantitaPerPrelievo, 2)
                                QuantitaPerPrelievo = 0
                            End If
                            Cella.Controls.Add(TextPrelievo)
                            Riga.Cells.Add(Cella)
                            Table.Rows.Add(Riga)
                            Url &= "&qprelievolotto" & RigaDistinta.Chiave & "_" & Giacenza.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextPrelievoLotto" & RigaDistinta.Chiave & "_" & Giacenza.Chiave & "').value)+'"
                        Next
                    End If
                End If
            Next

            ' The table is attached only after every row has been built, so an exception leaves
            ' the cell empty. Url may still hold fragments for the rows processed before the
            ' failure.
            CellPrincipale.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the posted request is acceptable, otherwise a message key. It returns
    ''' at_prelievoper for a blank prelievoper and at_quantitaprelievo for the first internal open
    ''' row whose qprelievo value is blank. On any exception, such as a non-integer chiaveordine
    ''' making CInt fail, it returns er_ControllaDatiPrelievoProduzione. It checks only that each
    ''' value is present, not that it is numeric, and does not check lot parameters.
    ''' </summary>
    Private Function ControllaDatiPrelievoPerProduzione() As String
        Dim DBData As New Odbc.OdbcConnection
        Try
            ' The function opens its own connection to the company database and does not use the
            ' caller's.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The early Return still passes through Finally, which closes the connection opened
            ' above.
            If (Request("prelievoper") & "").Trim = "" Then Return "at_prelievoper"
            Dim FasiDiProduzione As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(DBData, CInt(Request("chiaveordine")))

            ' The rows are re-read from the database by the request order key, and the filter
            ' below mirrors the grid method: closed rows and rows on external phases are skipped.
            Dim ListaDistinta As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, CInt(Request("chiaveordine")), "")
            For Each RigaDistinta As DistintaOrdine In ListaDistinta
                If RigaDistinta.SaldaRigaDistinta = False Then
                    Dim OperazioneInterna As Boolean = True
                    If (RigaDistinta.FaseProduzioneAssociata & "").Trim <> "" Then
                        For Each Fase As FasediProduzione In FasiDiProduzione
                            If Fase.CodiceFase = RigaDistinta.FaseProduzioneAssociata AndAlso Fase.OperazioneEsterna Then OperazioneInterna = False
                        Next
                    End If
                    If OperazioneInterna Then
                        ' The parameter name matches the Url fragment that the grid method built
                        ' for this row key.
                        If (Request("qprelievo" & RigaDistinta.Chiave) & "").Trim = "" Then Return "at_quantitaprelievo"
                    End If
                End If
            Next

            ' Close runs only on the success path. The Finally block covers the early returns and
            ' exceptions.
            DBData.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiPrelievoProduzione"
        Finally
            ' The state check avoids a second close after the explicit Close on the success path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
