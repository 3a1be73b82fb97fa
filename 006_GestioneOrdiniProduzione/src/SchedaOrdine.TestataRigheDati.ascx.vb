' Builds the read-only header of a production-order card as a server-side WebControls table. It is
' filled from the order held in Ordine. The rows are: order number and date, requested delivery,
' year and week, and status with warning badges. Then come product, warehouse, optional job,
' department and line, then planned and actual dates and times, and the quantity figures. Last
' come rows for linked customer-order requests and the creation and last-change audit data.
' Business lookups go through the caller's DBData connection. User names and last-change data go
' through a second connection, DatabaseUT, which the method opens and closes itself. Every caption
' is looked up in Language, and the key itself is shown when a translation is missing. Any
' exception on the way is logged and the method returns Nothing instead of a partial table, so
' callers must handle a Nothing result.
#Region "Imports"
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.Utility
Imports GestioneOrdiniProduzione.Costanti
Imports GestioneOrdiniProduzione.FunzioniOrdiniProduzione
Imports System.Web.UI.HtmlControls
Imports PWKernel.FunzioniLogistica
Imports GestioneOrdiniProduzione.FunzioniOrdiniAcquisto
Imports GestioneOrdiniProduzione.FunzioniOrdiniVendita
Imports GestioneOrdiniProduzione.FunzioniFatturazione
Imports GestioneOrdiniProduzione.FunzioniCommesse
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.PWWebUtility
Imports TelnoVan.Extensions
Imports PWKernel.RigaOrdineProduzione
Imports PWKernel

#End Region 'Imports

Partial Public Class SchedaOrdine
Inherits System.Web.UI.UserControl

#Region "Metodi"

    ''' <summary>
    ''' Returns the finished header table, or Nothing when any step fails. DBData is used as given
    ''' for every order, product and lookup query, and it is not reassigned or closed here. The
    ''' caller must therefore pass an open connection and keep owning it.
    ''' </summary>
    Private Function StampaTabellaTestata_RigheDati(ByRef DBData As OdbcConnection) As WebControls.Table
        ' Declared outside the Try so that the Catch block can still close it when a later step
        ' throws.
        Dim DatabaseUT As New OdbcConnection
        Try
            ' This connection comes from Login.DBString and serves only the an_utenti name lookup
            ' and the last-modification query near the end. All other reads use DBData.
            DatabaseUT.ConnectionString = Login.DBString
            DatabaseUT.Open()

            ' The product is loaded up front only to supply UnitaMisura for the per-unit time
            ' labels in the time row. Its code is checked first, so a missing product aborts the
            ' whole table.
            Dim prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Ordine.CodiceProdotto, False, False)
            ' A Nothing code is turned into an empty string before trimming. Both Nothing and
            ' blank codes therefore throw, and the Catch turns the error into a Nothing result.
            If If(prodotto.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & Ordine.CodiceProdotto)
            End If

            ' This one variable is reused for whichever status icon is built in the Select below,
            ' not only the unconfirmed one. It stays Nothing for the Confermato case.
            Dim btnNonConfermato As HtmlInputButton = Nothing
            ' Most rows use eight columns of alternating caption cells (8%) and value cells (17%).
            ' Four pairs give 4 × (8 + 17) = 100% of the width.
            Dim TabellaTestataIntestazione As New Table
            TabellaTestataIntestazione.CssClass = "InTable"
            TabellaTestataIntestazione.Width = Unit.Percentage(100)
            TabellaTestataIntestazione.CellPadding = 1
            TabellaTestataIntestazione.CellSpacing = 0

            'Riga 1
            Dim NewRow As New TableRow
            Dim NewCell As New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            ' A caption comes from Language when the key exists, and otherwise the raw key is
            ' shown. Every caption and tooltip below follows this same fallback, so a missing
            ' translation shows the key instead of failing.
            If Language.ContainsKey("ordine") Then
                NewCell.Text = Language("ordine")
            Else
                NewCell.Text = "ordine"
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            ' The value reads as "N° <number> <del> <date>". The word between number and date is
            ' the translated "del" caption.
            NewCell.Text = "N° " & Ordine.NumeroOrdine & " "
            If Language.ContainsKey("del") Then
                NewCell.Text &= Language("del")
            Else
                NewCell.Text &= "del"
            End If
            ' DataOrdine must be an eight-digit yyyyMMdd string. ParseExact with a
            ' culture-independent DateTimeFormatInfo throws on any other shape, and the whole
            ' table is then lost through the Catch.
            NewCell.Text &= " " & Date.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(8)
            NewCell.CssClass = "BlueCell"
            If Language.ContainsKey("dtconsegnarichiesta") Then
                NewCell.Text = Language("dtconsegnarichiesta")
            Else
                NewCell.Text = "dtconsegnarichiesta"
            End If
            ' The short "dtconsegnarichiesta" caption is shown as text. The longer
            ' "dataconsegnarichiesta" wording goes into the HTML title attribute as a hover hint.
            If Language.ContainsKey("dataconsegnarichiesta") Then
                NewCell.Attributes.Add("title", Language("dataconsegnarichiesta"))
            Else
                NewCell.Attributes.Add("title", "dataconsegnarichiesta")
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            ' Unlike the production dates further down, this value is parsed without a
            ' Utility.IsDate guard. An empty or malformed requested-delivery date makes the method
            ' return Nothing.
            NewCell.Text = Date.ParseExact(Ordine.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("annosettimana") Then
                NewCell.Text = Language("annosettimana")
            Else
                NewCell.Text = "annosettimana"
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            ' The result is "<year> <sett> <week>", with the translated "sett" word between the
            ' two numbers from the order.
            NewCell.Text = Ordine.Anno & " "
            If Language.ContainsKey("sett") Then
                NewCell.Text &= Language("sett")
            Else
                NewCell.Text &= "sett"
            End If
            NewCell.Text &= " " & Ordine.Settimana
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("statoordine") Then
                NewCell.Text = Language("statoordine")
            Else
                NewCell.Text = "statoordine"
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            ' Each status gets an input button whose CSS class draws the icon and whose title
            ' repeats the translated status name. After it comes a label that starts with a space
            ' and is aligned to the bottom. Confermato is the only case without an icon.
            Select Case Ordine.StatoOrdine
                Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.NonConfermato
                    btnNonConfermato = New HtmlInputButton
                    btnNonConfermato.Attributes.Add("class", "ButtonHelp")

                    If Language.ContainsKey("nonconfermato") Then
                        btnNonConfermato.Attributes.Add("title", Language("nonconfermato"))
                    Else
                        btnNonConfermato.Attributes.Add("title", "nonconfermato")
                    End If
                    NewCell.Controls.Add(btnNonConfermato)
                    Dim txtNonConfermato As New Label
                    txtNonConfermato.Text = " "
                    If Language.ContainsKey("nonconfermato") Then
                        txtNonConfermato.Text &= Language("nonconfermato")
                    Else
                        txtNonConfermato.Text &= "nonconfermato"
                    End If
                    txtNonConfermato.Style.Add("vertical-align", "bottom")
                    NewCell.Controls.Add(txtNonConfermato)
                ' A confirmed order shows text only. Its label also skips the vertical-align style
                ' that the icon cases set.
                Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Confermato
                    Dim txtConfermato As New Label
                    txtConfermato.Text = " "
                    If Language.ContainsKey("confermato") Then
                        txtConfermato.Text &= Language("confermato")
                    Else
                        txtConfermato.Text &= "confermato"
                    End If
                    NewCell.Controls.Add(txtConfermato)
                Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Rilasciato
                    btnNonConfermato = New HtmlInputButton
                    btnNonConfermato.Attributes.Add("class", "ButtonLoadingGreen")

                    If Language.ContainsKey("rilasciato") Then
                        btnNonConfermato.Attributes.Add("title", Language("rilasciato"))
                    Else
                        btnNonConfermato.Attributes.Add("title", "rilasciato")
                    End If
                    NewCell.Controls.Add(btnNonConfermato)
                    Dim txtRilasciato As New Label
                    txtRilasciato.Text = " "
                    If Language.ContainsKey("rilasciato") Then
                        txtRilasciato.Text &= Language("rilasciato")
                    Else
                        txtRilasciato.Text &= "rilasciato"
                    End If
                    txtRilasciato.Style.Add("vertical-align", "bottom")
                    NewCell.Controls.Add(txtRilasciato)
                Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Incorso
                    btnNonConfermato = New HtmlInputButton
                    btnNonConfermato.Attributes.Add("class", "ButtonLoading")

                    If Language.ContainsKey("incorso") Then
                        btnNonConfermato.Attributes.Add("title", Language("incorso"))
                    Else
                        btnNonConfermato.Attributes.Add("title", "incorso")
                    End If
                    NewCell.Controls.Add(btnNonConfermato)
                    Dim txtIncorso As New Label
                    txtIncorso.Text = " "
                    If Language.ContainsKey("incorso") Then
                        txtIncorso.Text &= Language("incorso")
                    Else
                        txtIncorso.Text &= "incorso"
                    End If
                    txtIncorso.Style.Add("vertical-align", "bottom")
                    NewCell.Controls.Add(txtIncorso)
                Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Pausa
                    btnNonConfermato = New HtmlInputButton
                    btnNonConfermato.Attributes.Add("class", "ButtonPause")

                    If Language.ContainsKey("inpausa") Then
                        btnNonConfermato.Attributes.Add("title", Language("inpausa"))
                    Else
                        btnNonConfermato.Attributes.Add("title", "inpausa")
                    End If
                    NewCell.Controls.Add(btnNonConfermato)
                    Dim txtPausa As New Label
                    txtPausa.Text = " "
                    If Language.ContainsKey("inpausa") Then
                        txtPausa.Text &= Language("inpausa")
                    Else
                        txtPausa.Text &= "inpausa"
                    End If
                    txtPausa.Style.Add("vertical-align", "bottom")
                    NewCell.Controls.Add(txtPausa)
                ' The icon tooltip and the text label in this case are read from different
                ' Language keys.
                Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InProduzione
                    btnNonConfermato = New HtmlInputButton
                    btnNonConfermato.Attributes.Add("class", "ButtonLoadingRed")

                    If Language.ContainsKey("inproduzione") Then
                        btnNonConfermato.Attributes.Add("title", Language("inproduzione"))
                    Else
                        btnNonConfermato.Attributes.Add("title", "inproduzione")
                    End If
                    NewCell.Controls.Add(btnNonConfermato)
                    Dim txtInProduzione As New Label
                    txtInProduzione.Text = " "
                    If Language.ContainsKey("sospeso") Then
                        txtInProduzione.Text &= Language("sospeso")
                    Else
                        txtInProduzione.Text &= "sospeso"
                    End If
                    txtInProduzione.Style.Add("vertical-align", "bottom")
                    NewCell.Controls.Add(txtInProduzione)
                ' As in the previous case, the icon title and the label text use different
                ' Language keys.
                Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InFaseProdPrincipale
                    btnNonConfermato = New HtmlInputButton
                    btnNonConfermato.Attributes.Add("class", "ButtonLoadingBlue")

                    If Language.ContainsKey("infaseprodprincipale") Then
                        btnNonConfermato.Attributes.Add("title", Language("infaseprodprincipale"))
                    Else
                        btnNonConfermato.Attributes.Add("title", "infaseprodprincipale")
                    End If
                    NewCell.Controls.Add(btnNonConfermato)
                    Dim txtInFaseProdPrinc As New Label
                    txtInFaseProdPrinc.Text = " "
                    If Language.ContainsKey("finito") Then
                        txtInFaseProdPrinc.Text &= Language("finito")
                    Else
                        txtInFaseProdPrinc.Text &= "finito"
                    End If
                    txtInFaseProdPrinc.Style.Add("vertical-align", "bottom")
                    NewCell.Controls.Add(txtInFaseProdPrinc)
                ' The Saldato case is the only one whose label also carries the GreenCell class.
                Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Saldato
                    btnNonConfermato = New HtmlInputButton
                    btnNonConfermato.Attributes.Add("class", "ButtonTick")

                    If Language.ContainsKey("saldato") Then
                        btnNonConfermato.Attributes.Add("title", Language("saldato"))
                    Else
                        btnNonConfermato.Attributes.Add("title", "saldato")
                    End If
                    NewCell.Controls.Add(btnNonConfermato)
                    Dim txtSaldato As New Label
                    txtSaldato.CssClass = "GreenCell"
                    txtSaldato.Text = " "
                    If Language.ContainsKey("saldato") Then
                        txtSaldato.Text &= Language("saldato")
                    Else
                        txtSaldato.Text &= "saldato"
                    End If
                    txtSaldato.Style.Add("vertical-align", "bottom")
                    NewCell.Controls.Add(txtSaldato)
                ' Any status value not listed above falls here and is shown with the ButtonClose
                ' icon and the "annullato" caption.
                Case Else
                    btnNonConfermato = New HtmlInputButton
                    btnNonConfermato.Attributes.Add("class", "ButtonClose")

                    If Language.ContainsKey("annullato") Then
                        btnNonConfermato.Attributes.Add("title", Language("annullato"))
                    Else
                        btnNonConfermato.Attributes.Add("title", "annullato")
                    End If
                    NewCell.Controls.Add(btnNonConfermato)
                    Dim txtAnnullato As New Label
                    txtAnnullato.Text = " "
                    If Language.ContainsKey("annullato") Then
                        txtAnnullato.Text &= Language("annullato")
                    Else
                        txtAnnullato.Text &= "annullato"
                    End If
                    txtAnnullato.Style.Add("vertical-align", "bottom")
                    NewCell.Controls.Add(txtAnnullato)
            End Select
            'Aggiunta delle bollino rosso/giallo in caso di componenti mancanti sul magazzino
            Dim PresenzaMancanti As FunzioniLogistica.PresenzaMancanti = FunzioniLogistica.RecuperaPresenzaMancanti(DBData, TelnoVan.TelnoVan.TipoOrdine.Produzione, 0, Ordine.Chiave)
            ' A Quantita result adds the blinking red asterisk and QuantitaSettimane adds the
            ' orange one. Any other result adds no badge, and at most one of the two is ever
            ' added.
            If PresenzaMancanti = FunzioniLogistica.PresenzaMancanti.Quantita Then
                Dim btnBollinoTrattoRosso As New HtmlInputButton
                btnBollinoTrattoRosso.Attributes.Add("class", "ButtonRedAsteriskBlink")
                If Language.ContainsKey("at_componentimancantisuord") Then
                    btnBollinoTrattoRosso.Attributes.Add("title", Language.Item("at_componentimancantisuord"))
                Else
                    btnBollinoTrattoRosso.Attributes.Add("title", "at_componentimancantisuord")
                End If
                NewCell.Controls.Add(btnBollinoTrattoRosso)
            ElseIf PresenzaMancanti = FunzioniLogistica.PresenzaMancanti.QuantitaSettimane Then
                Dim btnBollinoTrattoArancione As New HtmlInputButton
                btnBollinoTrattoArancione.Attributes.Add("class", "ButtonOrangeAsteriskBlink")
                If Language.ContainsKey("at_componentimancantisusett") Then
                    btnBollinoTrattoArancione.Attributes.Add("title", Language.Item("at_componentimancantisusett"))
                Else
                    btnBollinoTrattoArancione.Attributes.Add("title", "at_componentimancantisusett")
                End If
                NewCell.Controls.Add(btnBollinoTrattoArancione)
            End If

            'se il totale della quantita prodotta non riscattata e della quantita recuperata è maggiore della quantita versata mostro il bollino di versamento non effettuato
            If Decimal.Parse(Ordine.QuantitaProdotta - Ordine.QuantitaScarti + Ordine.QuantitaRecuperata) > Ordine.QuantitaVersata Then
                Dim btnBollinoBluTratto As New HtmlInputButton
                btnBollinoBluTratto.Attributes.Add("class", "ButtonBlueAsteriskBlink")
                If Language.ContainsKey("versamentononeffettuato") Then
                    btnBollinoBluTratto.Attributes.Add("title", Language.Item("versamentononeffettuato"))
                Else
                    btnBollinoBluTratto.Attributes.Add("title", "versamentononeffettuato")
                End If
                NewCell.Controls.Add(btnBollinoBluTratto)
            End If
            ' The status cell is added to the row only after all badges, so icon, label and any
            ' badges share one cell.
            NewRow.Cells.Add(NewCell)
            TabellaTestataIntestazione.Rows.Add(NewRow)

            'Riga 2
            NewRow = New TableRow
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(8)
            NewCell.CssClass = "BlueCell"
            If Language.ContainsKey("prodotto") Then
                NewCell.Text = Language("prodotto")
            Else
                NewCell.Text = "prodotto"
            End If
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.ColumnSpan = 3
            ' Code and description come from the order record itself, not from the product loaded
            ' at the top.
            NewCell.Text = Ordine.CodiceProdotto & " - " & Ordine.DescProd
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("magazzino") Then
                NewCell.Text = Language("magazzino")
            Else
                NewCell.Text = "magazzino"
            End If
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            ' With the job shown, this value cell takes 17% and the job caption and value follow.
            ' Without it, the cell spans three columns. Either way the row fills eight columns:
            ' 1+3+1+1+1+1 or 1+3+1+3.
            If MostraCommessa Then
                NewCell.Width = Unit.Percentage(17)
            Else
                NewCell.ColumnSpan = 3
            End If
            ' The warehouse description is looked up in an_magazzini by its CODICE column, and the
            ' DESCRIZIONE column is returned.
            NewCell.Text = Ordine.Magazzino & " - " & Utility.GetCodeValue(DBData, "an_magazzini", Ordine.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            NewRow.Cells.Add(NewCell)

            If MostraCommessa Then
                NewCell = New TableCell
                NewCell.CssClass = "BlueCell"
                NewCell.Width = Unit.Percentage(8)
                If Language.ContainsKey("commessa") Then
                    NewCell.Text = Language("commessa")
                Else
                    NewCell.Text = "commessa"
                End If
                NewRow.Cells.Add(NewCell)
                NewCell = New TableCell
                NewCell.Width = Unit.Percentage(17)
                NewCell.CssClass = "textTruncate"
                ' The job code is trimmed, and Nothing becomes an empty string. A blank code
                ' leaves the cell empty, with no description lookup and no link.
                NewCell.Text = If(Ordine.CodiceCommessa, "").Trim
                If If(Ordine.CodiceCommessa, "").Trim <> "" Then
                    ' The LinkCell class is added to the existing textTruncate class. The cell
                    ' itself is then appended to with the job description read from dt_commes.
                    NewCell.CssClass &= " LinkCell"
                    NewCell.Text &= " - " & Utility.GetCodeValue(DBData, "dt_commes", If(Ordine.CodiceCommessa, "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                    ' Double-clicking opens the GestioneCommessa application on page 3 for this
                    ' job. The code is first passed through Utility.ValidateString with the Codice
                    ' match type.
                    NewCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneCommessa&page=3&commessa=" & Utility.ValidateString(If(Ordine.CodiceCommessa, "").Trim, TelnoVan.TelnoVan.MatchType.Codice), ""))
                End If
                ' The tooltip is set after the description is appended, so hovering shows the full
                ' code and description text.
                NewCell.ToolTip = NewCell.Text
                NewRow.Cells.Add(NewCell)
            End If
            TabellaTestataIntestazione.Rows.Add(NewRow)

            'Riga 3
            NewRow = New TableRow
            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("reparto") Then
                NewCell.Text = Language("reparto")
            Else
                NewCell.Text = "reparto"
            End If
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.ColumnSpan = 3
            ' A blank department leaves the value cell empty and skips the an_prz_reparti lookup.
            If If(Ordine.Reparto, "").Trim <> "" Then
                NewCell.Text = Ordine.Reparto & " - " & Utility.GetCodeValue(DBData, "an_prz_reparti", Ordine.Reparto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("lineaproduzione") Then
                NewCell.Text = Language("lineaproduzione")
            Else
                NewCell.Text = "lineaproduzione"
            End If
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.ColumnSpan = 3
            ' Unlike the department, the production line lookup in an_prz_linee runs even when the
            ' line code is empty.
            NewCell.Text = Ordine.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", Ordine.LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            NewRow.Cells.Add(NewCell)
            TabellaTestataIntestazione.Rows.Add(NewRow)

            'Riga 4
            NewRow = New TableRow
            ' This is a single eight-column spacer row between the master data and the date rows.
            NewCell = New TableCell
            NewCell.ColumnSpan = 8
            NewCell.Text = " "
            NewRow.Cells.Add(NewCell)
            TabellaTestataIntestazione.Rows.Add(NewRow)

            'Riga 4
            NewRow = New TableRow
            ' Each date caption shows a short key as text and a longer key as tooltip. This
            ' pattern repeats for all four planned and actual start and end dates in this row.
            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("dtinizioprodprevista") Then
                NewCell.Text = Language("dtinizioprodprevista")
            Else
                NewCell.Text = "dtinizioprodprevista"
            End If
            If Language.ContainsKey("datainizioprodprevista") Then
                NewCell.ToolTip = Language("datainizioprodprevista")
            Else
                NewCell.ToolTip = "datainizioprodprevista"
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            ' Utility.IsDate guards the parse, so an unset or invalid planned start date leaves
            ' the cell empty instead of throwing. The three following dates use the same guard.
            If Utility.IsDate(Ordine.DataInizioProdPrevista) Then
                NewCell.Text = Date.ParseExact(Ordine.DataInizioProdPrevista, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(8)
            NewCell.CssClass = "BlueCell"
            If Language.ContainsKey("dtfineprodprevista") Then
                NewCell.Text = Language("dtfineprodprevista")
            Else
                NewCell.Text = "dtfineprodprevista"
            End If
            If Language.ContainsKey("datafineprodprevista") Then
                NewCell.ToolTip = Language("datafineprodprevista")
            Else
                NewCell.ToolTip = "datafineprodprevista"
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            If Utility.IsDate(Ordine.DataFineProdPrevista) Then
                NewCell.Text = Date.ParseExact(Ordine.DataFineProdPrevista, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("dtinizioprodeffettiva") Then
                NewCell.Text = Language("dtinizioprodeffettiva")
            Else
                NewCell.Text = "dtinizioprodeffettiva"
            End If
            If Language.ContainsKey("datainizioprodeffettiva") Then
                NewCell.ToolTip = Language("datainizioprodeffettiva")
            Else
                NewCell.ToolTip = "datainizioprodeffettiva"
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            If Utility.IsDate(Ordine.DataInizioProdEffettiva) Then
                NewCell.Text = Date.ParseExact(Ordine.DataInizioProdEffettiva, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("dtfineprodeffettiva") Then
                NewCell.Text = Language("dtfineprodeffettiva")
            Else
                NewCell.Text = "dtfineprodeffettiva"
            End If
            If Language.ContainsKey("datafineprodeffettiva") Then
                NewCell.ToolTip = Language("datafineprodeffettiva")
            Else
                NewCell.ToolTip = "datafineprodeffettiva"
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            If Utility.IsDate(Ordine.DataFineProdEffettiva) Then
                NewCell.Text = Date.ParseExact(Ordine.DataFineProdEffettiva, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            NewRow.Cells.Add(NewCell)
            TabellaTestataIntestazione.Rows.Add(NewRow)

            'Riga 5
            NewRow = New TableRow
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(8)
            NewCell.CssClass = "BlueCell"
            If Language.ContainsKey("tempoprevisto") Then
                NewCell.Text = Language("tempoprevisto")
            Else
                NewCell.Text = "tempoprevisto"
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            ' A zero or negative planned time shows "-". Otherwise the converted time comes first
            ' and is followed by a PassThrough literal, which writes the &nbsp; entity without
            ' encoding.
            If Ordine.TempoTotalePrevisto > 0 Then
                NewCell.Controls.Add(New Literal() With {.Text = Utility.ConvertFromHHCCToHHMM(Ordine.TempoTotalePrevisto)})
                NewCell.Controls.Add(New Literal() With {.Text = "&nbsp;", .Mode = LiteralMode.PassThrough})
                ' Per-unit time, shown when the ordered quantity is above zero, is total planned
                ' hours times 3600, divided by ordered quantity, giving seconds. For example, 2.5 hours over 10 units is 9000 / 10 = 900 seconds
                ' per unit of the product's unit of measure. The product loaded at the top
                ' supplies that unit.
                If Ordine.Quantita > 0 Then NewCell.Controls.Add(New Label() With {.Text = "(" & TimeSpan.FromSeconds(CType((Ordine.TempoTotalePrevisto * 3600) / Ordine.Quantita, Double)).ToFormattedString(True, False) & " / " & prodotto.UnitaMisura & ")", .ForeColor = Colors.ColorFromHEX("#5b5b5b")})
            Else
                NewCell.Text = "-"
            End If

            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("tempoeffettivo") Then
                NewCell.Text = Language("tempoeffettivo")
            Else
                NewCell.Text = "tempoeffettivo"
            End If
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            ' The actual time follows the same layout as the planned time. Its per-unit figure
            ' divides by the produced quantity instead of the ordered one, and is skipped when
            ' nothing has been produced yet.
            If Ordine.TotaleOre > 0 Then
                NewCell.Controls.Add(New Literal() With {.Text = Utility.ConvertFromHHCCToHHMM(Ordine.TotaleOre)})
                NewCell.Controls.Add(New Literal() With {.Text = "&nbsp;", .Mode = LiteralMode.PassThrough})
                If Ordine.QuantitaProdotta > 0 Then
                    ' For example, 3 actual hours over 20 produced units give 3 × 3600 / 20 = 540
                    ' seconds per unit of the product's unit of measure.
                    NewCell.Controls.Add(New Label() With {.Text = "(" & TimeSpan.FromSeconds(CType((Ordine.TotaleOre * 3600) / Ordine.QuantitaProdotta, Double)).ToFormattedString(True, False) & " / " & prodotto.UnitaMisura & ")", .ForeColor = Colors.ColorFromHEX("#5b5b5b")})
                End If
            Else
                NewCell.Text = "-"
            End If

            NewRow.Cells.Add(NewCell)

            ' Four empty cells fill the rest of the time row so that it keeps the eight-column
            ' layout of the rows above.
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(8)
            NewCell.CssClass = "BlueCell"
            NewCell.Text = ""
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            NewCell.Text = ""
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            NewCell.Text = ""
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            NewCell.Text = ""
            NewRow.Cells.Add(NewCell)
            TabellaTestataIntestazione.Rows.Add(NewRow)

            'Riga vuota
            NewRow = New TableRow
            ' This is a separator row: a blue first cell followed by a blank cell spanning eight
            ' columns.
            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Text = "&nbsp;"
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.ColumnSpan = 8
            NewCell.Width = Unit.Percentage(100)
            NewCell.Text = " "
            NewRow.Cells.Add(NewCell)
            TabellaTestataIntestazione.Rows.Add(NewRow)

            'Riga quantità
            NewRow = New TableRow

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("quantita") Then
                NewCell.Text = Language("quantita")
            Else
                NewCell.Text = "quantita"
            End If
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            ' The "N" format string built from NumeroDecimali sets the decimal places and uses the
            ' current culture's separators. For example, with NumeroDecimali = 2, a quantity of
            ' 1234.5 shows as "1,234.50" under an en-US culture. All quantity cells below use the
            ' same format.
            NewCell.Text = (Ordine.Quantita).ToString("N" & NumeroDecimali)
            NewRow.Cells.Add(NewCell)

            'quantita programmata
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(8)
            NewCell.CssClass = "BlueCell"
            If Language.ContainsKey("qprogrammata") Then
                NewCell.Text = Language("qprogrammata")
            Else
                NewCell.Text = "qprogrammata"
            End If
            ' Here the tooltip reads the same key as the caption text, unlike the other quantity
            ' captions.
            If Language.ContainsKey("qprogrammata") Then
                NewCell.ToolTip = Language("qprogrammata")
            Else
                NewCell.ToolTip = "qprogrammata"
            End If

            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            NewCell.Text = (Ordine.QuantitaProgrammata).ToString("N" & NumeroDecimali)

            NewRow.Cells.Add(NewCell)

            'quantita prodotta
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(8)
            NewCell.CssClass = "BlueCell"
            If Language.ContainsKey("qprodotta") Then
                NewCell.Text = Language("qprodotta")
            Else
                NewCell.Text = "qprodotta"
            End If
            If Language.ContainsKey("quantitaprodotta") Then
                NewCell.ToolTip = Language("quantitaprodotta")
            Else
                NewCell.ToolTip = "quantitaprodotta"
            End If

            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            NewCell.Text = (Ordine.QuantitaProdotta).ToString("N" & NumeroDecimali)

            NewRow.Cells.Add(NewCell)

            'quantita scarti
            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("qscarti") Then
                NewCell.Text = Language("qscarti")
            Else
                NewCell.Text = "qscarti"
            End If
            If Language.ContainsKey("quantitascarti") Then
                NewCell.ToolTip = Language("quantitascarti")
            Else
                NewCell.ToolTip = "quantitascarti"
            End If

            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            NewCell.Text = (Ordine.QuantitaScarti).ToString("N" & NumeroDecimali)

            NewRow.Cells.Add(NewCell)
            TabellaTestataIntestazione.Rows.Add(NewRow)

            'riga recuperata, quantita da versare, versata e residua
            NewRow = New TableRow

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("qrecuperata") Then
                NewCell.Text = Language("qrecuperata")
            Else
                NewCell.Text = "qrecuperata"
            End If
            If Language.ContainsKey("quantitarecuperata") Then
                NewCell.ToolTip = Language("quantitarecuperata")
            Else
                NewCell.ToolTip = "quantitarecuperata"
            End If

            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            NewCell.Text = (Ordine.QuantitaRecuperata).ToString("N" & NumeroDecimali)

            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("qdaversare") Then
                NewCell.Text = Language("qdaversare")
            Else
                NewCell.Text = "qdaversare"
            End If
            If Language.ContainsKey("quantitadaversare") Then
                NewCell.ToolTip = Language("quantitadaversare")
            Else
                NewCell.ToolTip = "quantitadaversare"
            End If


            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            ' The value is produced minus scrap plus recovered, the same figure the blue badge in
            ' the status cell compares with the deposited quantity.
            NewCell.Text = Decimal.Parse(Ordine.QuantitaProdotta - Ordine.QuantitaScarti + Ordine.QuantitaRecuperata).ToString("N" & NumeroDecimali)

            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("qversata") Then
                NewCell.Text = Language("qversata")
            Else
                NewCell.Text = "qversata"
            End If
            If Language.ContainsKey("quantitaversata") Then
                NewCell.ToolTip = Language("quantitaversata")
            Else
                NewCell.ToolTip = "quantitaversata"
            End If


            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)
            NewCell.Text = (Ordine.QuantitaVersata).ToString("N" & NumeroDecimali)
            NewRow.Cells.Add(NewCell)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(8)
            ' The residual caption and value appear only while the order is not settled, its line
            ' is not flagged to be settled, and the ordered quantity exceeds what has been
            ' deposited. Otherwise both cells stay empty but are still added, which keeps the row
            ' at eight cells.
            If Ordine.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Saldato AndAlso Ordine.SaldaRigaOrdine = False AndAlso Ordine.Quantita > Ordine.QuantitaVersata Then
                If Language.ContainsKey("qresidua") Then
                    NewCell.Text = Language("qresidua")
                Else
                    NewCell.Text = "qresidua"
                End If
                If Language.ContainsKey("quantitaresidua") Then
                    NewCell.ToolTip = Language("quantitaresidua")
                Else
                    NewCell.ToolTip = "quantitaresidua"
                End If
            End If
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.Width = Unit.Percentage(17)

            If Ordine.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Saldato AndAlso Ordine.SaldaRigaOrdine = False AndAlso Ordine.Quantita > Ordine.QuantitaVersata Then
                ' For example, 100 ordered and 97 deposited show a residual of 3.
                NewCell.Text = Decimal.Parse(Ordine.Quantita - Ordine.QuantitaVersata).ToString("N" & NumeroDecimali)
            End If
            NewRow.Cells.Add(NewCell)

            TabellaTestataIntestazione.Rows.Add(NewRow)

            'visualizzo nella scheda prodotti le richieste che derivano dalla copertura c/ordine da una determinata riga.
            Dim objFunzioni As New FunzioniRichieste(Login)
            For Each Legame As FunzioniRichieste.RichiestaRigaOrdineLegame In objFunzioni.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBData, 0, Ordine.Chiave, TelnoVan.TelnoVan.TipoOrdine.Produzione)
                If Legame.ChiaveRichiesta > 0 Then
                    Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioni.RecuperaRichiesta(DBData, Legame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    ' A linked request key that cannot be loaded throws "er_RecuperaRichiesta".
                    ' The Catch then discards the whole table.
                    If Not objRichiesta.Chiave > 0 Then
                        Throw New Exception("er_RecuperaRichiesta")
                    End If
                    ' Other request types are skipped silently. Only customer-order coverage
                    ' requests add rows.
                    If objRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.CopertOrdineVendita Then
                        Dim objRigaOVendita As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, objRichiesta.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        ' A coverage request whose sales order line cannot be loaded throws
                        ' "er_RigaOrdineClie". As above, the result is a Nothing table.
                        If Not objRigaOVendita.Chiave > 0 Then
                            Throw New Exception("er_RigaOrdineClie")
                        End If
                        'riga vuota
                        NewRow = New TableRow
                        ' Each coverage request adds two rows: a blank eight-column separator,
                        ' then a row with the description and a navigation button.
                        NewCell = New TableCell
                        NewCell.CssClass = "BlueCell"
                        NewCell.ColumnSpan = 8
                        NewCell.Text = "&nbsp;"
                        NewRow.Cells.Add(NewCell)
                        TabellaTestataIntestazione.Rows.Add(NewRow)
                        'riga copertura ordpro
                        NewRow = New TableRow
                        NewCell = New TableCell
                        NewCell.CssClass = "BlueCell"
                        NewCell.ColumnSpan = 8
                        Dim txtRichiesta As New Label
                        ' This text is fixed in Italian and does not go through Language. The
                        ' sales order date must also be a valid yyyyMMdd string, or ParseExact
                        ' throws.
                        txtRichiesta.Text = "Richiesta da ordine cliente n° " & objRigaOVendita.NumeroOrdine & " del " & Date.ParseExact(objRigaOVendita.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        txtRichiesta.Text &= " "
                        NewCell.Controls.Add(txtRichiesta)
                        Dim btnVaiRigaOrdine As New HtmlControls.HtmlInputButton
                        btnVaiRigaOrdine.Attributes.Add("class", "ButtonInfo")
                        ' A single click opens the GestioneOrdiniVendita application on page 6 for
                        ' the sales order. It opens in view mode on the lines tab, with the line's
                        ' product used as the search filter.
                        btnVaiRigaOrdine.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & objRigaOVendita.ChiaveOrdine & "&modalitascheda=visualizza&tab=righe&cercaschedaproduct=" & objRigaOVendita.Prodotto, ""))
                        NewCell.Controls.Add(btnVaiRigaOrdine)

                        NewRow.Cells.Add(NewCell)
                        TabellaTestataIntestazione.Rows.Add(NewRow)
                    End If
                End If
            Next
            'Riga vuota
            NewRow = New TableRow
            ' This blank row closes the quantity and request section before the audit row.
            NewCell = New TableCell
            NewCell.ColumnSpan = 8
            NewCell.Text = "&nbsp;"
            NewRow.Cells.Add(NewCell)
            TabellaTestataIntestazione.Rows.Add(NewRow)

            'Riga 6
            NewRow = New TableRow
            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("usrcreazione") Then
                NewCell.Text = Language("usrcreazione")
            Else
                NewCell.Text = "usrcreazione"
            End If
            If Language.ContainsKey("usercreazione") Then
                NewCell.ToolTip = Language("usercreazione")
            Else
                NewCell.ToolTip = "usercreazione"
            End If
            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.ColumnSpan = 3
            ' A blank creator, one of the fixed account names, or any name containing "admin"
            ' shows only " - " with no lookup. The "admin" check is a case-sensitive IndexOf test.
            ' Other creators are shown by name from an_utenti through DatabaseUT, with NOME and
            ' COGNOME concatenated.
            If (Ordine.UserCreazione Is Nothing OrElse Ordine.UserCreazione.Trim = "" OrElse Ordine.UserCreazione.Trim = "utentesys" OrElse Ordine.UserCreazione.Trim = "import" OrElse Ordine.UserCreazione.Trim = "gestsys" OrElse Ordine.UserCreazione.Trim.ToString.IndexOf("admin") > -1) Then
                NewCell.Text = " - "
            Else
                NewCell.Text = Utility.GetCodeValue(DatabaseUT, "an_utenti", Ordine.UserCreazione, "CODICE", "CONCAT(NOME,' ',COGNOME) ", False, Nothing, "", -1) & " - "
            End If
            ' A year of 1 is the default DateTime value, so the creation timestamp is treated as
            ' unset and only a space is added.
            If Ordine.DataCreazione.Year <> 1 Then
                NewCell.Text &= Ordine.DataCreazione.ToString("dd/MM/yyyy HH:mm")
            Else
                NewCell.Text &= " "
            End If
            NewRow.Cells.Add(NewCell)

            Dim DataUlt As String = ""
            Dim UserUlt As String = ""
            ' UserUlt and DataUlt start empty and are passed here to receive the last change of
            ' this dt_ordprz row, looked up by CHIAVE. If they come back empty, the cell below
            ' shows only separators.
            FunzioniPegasoWeb.RecuperaDataUtenteUltMod(DatabaseUT, DBData, "dt_ordprz", "CHIAVE", Ordine.Chiave, UserUlt, DataUlt, True)

            NewCell = New TableCell
            NewCell.CssClass = "BlueCell"
            NewCell.Width = Unit.Percentage(10)
            ' The " - " separator is part of the caption text. The fallback text "UsrUltMod - "
            ' differs in case from the lookup key.
            If Language.ContainsKey("usrultmod") Then
                NewCell.Text = Language("usrultmod") & " - "
            Else
                NewCell.Text = "UsrUltMod - "
            End If
            If Language.ContainsKey("userultimamod") Then
                NewCell.ToolTip = Language("userultimamod")
            Else
                NewCell.ToolTip = "UsrUltMod"
            End If

            NewRow.Cells.Add(NewCell)
            NewCell = New TableCell
            NewCell.ColumnSpan = 3
            ' The order here is date then user, the reverse of the creation cell, which shows user
            ' then date.
            If If(DataUlt, "").Trim <> "" Then
                NewCell.Text = DataUlt & " - "
            Else
                NewCell.Text = " - "
            End If
            If If(UserUlt, "").Trim <> "" Then
                NewCell.Text &= UserUlt
            Else
                NewCell.Text &= " "
            End If

            NewRow.Cells.Add(NewCell)
            TabellaTestataIntestazione.Rows.Add(NewRow)

            ' On success only DatabaseUT is closed. DBData stays open for the caller.
            DatabaseUT.Close()
            Return TabellaTestataIntestazione
        Catch ex As Exception
            ' The error is logged with the current user, and DatabaseUT is closed only if it got
            ' past Open. Nothing is returned, so no partially built table ever reaches the page.
            Utility.LogRecord(ex, Login.Utente)
            If DatabaseUT.State <> ConnectionState.Closed Then
                DatabaseUT.Close()
            End If
            Return Nothing
        End Try
    End Function

#End Region 'Metodi

End Class
