' Builds the HTML table that the SchedaOrdine user control shows for one production phase of an
' order. The table has a title row, an optional warehouse row, an optional row of planned and
' scheduled dates with work center and instructions, and a quantities row whose last cell can host
' a cascade menu. Which rows, colours and labels appear depends on three properties of the phase:
' OperazioneEsterna, SoggettaRilevazione, and whether a pick or deposit warehouse is set. Captions
' come from the Language dictionary when it has the key, otherwise from fixed Italian text, and
' code descriptions are looked up through Utility.GetCodeValue on the ODBC connection passed in.
' Any exception is logged and the method returns Nothing instead of a table.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Drawing.Color
Imports ExcelMaker
Imports Siberix.ReportWriter
Imports System.Drawing

Imports TelnoVan
Imports System.Globalization
Imports System.Web.Configuration
Imports PWKernel

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Number of decimal digits passed to the "N" format for every quantity; with 2, a value of
    ''' 1234.5 renders as 1,234.50 under an English culture, and at the default of 0 quantities show
    ''' as whole numbers with group separators.
    ''' </summary>
    Private NumeroDecimali As Integer

#Region "Tabella Fasi Produzione"
    ''' <summary>
    ''' Returns one self-contained table per phase, or Nothing when anything fails, so callers must
    ''' check for Nothing before adding it to the page; PrimaFaseRil and ObjAnagFaseProd are only
    ''' forwarded to the cascade menu builder in view mode.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati_Fase(ByRef DBData As OdbcConnection, ByVal FaseProd As PWKernel.FunzioniOrdiniProduzione.FasediProduzione, ByVal PrimaFaseRil As PWKernel.FunzioniOrdiniProduzione.FasediProduzione, ByVal ObjAnagFaseProd As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione) As WebControls.Table
        Try
            Dim TblFaseProduzione As New WebControls.Table
            TblFaseProduzione.CssClass = "OrangeTable"
            TblFaseProduzione.Width = Unit.Percentage(100)
            TblFaseProduzione.CellPadding = 0
            TblFaseProduzione.CellSpacing = 0

            ' Recupero impianto
            Dim ObjImpianto As New PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
            ' A blank work center skips the lookup and leaves an empty ObjImpianto, which is
            ' harmless because the work center label further down is filled only when the center
            ' is set.
            If (FaseProd.CentroDiLavoroPrevisto Is Nothing) OrElse (FaseProd.CentroDiLavoroPrevisto.Trim = "") Then
                ' Non devo fare nulla
            Else
                ObjImpianto = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, FaseProd.CentroDiLavoroPrevisto)
                ' A center code that does not resolve to a record raises here; the Catch at the
                ' end turns that into a logged error and a Nothing result, so the whole phase is
                ' dropped rather than shown with an unknown center.
                If (ObjImpianto.Codice Is Nothing) OrElse (ObjImpianto.Codice.Trim = "") Then
                    Throw New Exception("er_RecuperaCentroDiLavoro_" & FaseProd.CentroDiLavoroPrevisto)
                End If
            End If

            Dim Riga As New WebControls.TableRow
            Dim Cella As WebControls.TableCell
            Dim Lbl As WebControls.Label

            Cella = New WebControls.TableCell
            Cella.Width = Unit.Percentage(96)
            Cella.CssClass = "BoldBlueCell"
            ' Concatenating with an empty string turns a Nothing result from the lookup into an
            ' empty string, so HtmlEncode and the tooltip always receive a string.
            Dim CodeAnagFase As String = Utility.GetCodeValue(DBData, "an_prz_fasi", FaseProd.CodiceFase, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            Cella.Text = HttpUtility.HtmlEncode(CodeAnagFase)
            Cella.ToolTip = FaseProd.CodiceFase & " - " & CodeAnagFase

            ' Controllo se è soggetta o meno a rilevazione
            If FaseProd.OperazioneEsterna Then
                ' External operations take precedence: they get the orange style and their own
                ' suffix, and the green untracked test below is not evaluated for them.
                Cella.CssClass = "BoldOrangeCell"
                If Language.ContainsKey("operazioneesterna") Then
                    Cella.Text &= " (" & Language("operazioneesterna") & ")"
                Else
                    Cella.Text &= " (Operazione Esterna)"
                End If
            Else
                ' Untracked test that recurs in the dates and quantities sections: the phase is
                ' not SoggettaRilevazione and has neither warehouse set. Such phases get a green
                ' title, no normal quantities and, unless external, no dates row.
                If (Not FaseProd.SoggettaRilevazione) AndAlso ((FaseProd.MagazzinoPrelievo Is Nothing) OrElse (FaseProd.MagazzinoPrelievo.Trim = "")) AndAlso ((FaseProd.MagazzinoVersamento Is Nothing) OrElse (FaseProd.MagazzinoVersamento.Trim = "")) Then
                    Cella.CssClass = "BoldGreenCell"
                    If Language.ContainsKey("nonsogettaarilev") Then
                        Cella.Text &= " (" & Language("nonsogettaarilev") & ")"
                    Else
                        Cella.Text &= " (Non soggetta a rilevazione)"
                    End If
                End If
            End If

            Riga.Cells.Add(Cella)

            ' Narrow right column left empty in the title row; every later row also appends a
            ' second cell so the table keeps two columns, the last of which may receive the menu.
            Cella = New WebControls.TableCell
            Cella.Width = Unit.Percentage(4)
            Riga.Cells.Add(Cella)

            TblFaseProduzione.Rows.Add(Riga)

            ' Magazzini
            If ((FaseProd.MagazzinoPrelievo Is Nothing) OrElse (FaseProd.MagazzinoPrelievo.Trim = "")) AndAlso ((FaseProd.MagazzinoVersamento Is Nothing) OrElse (FaseProd.MagazzinoVersamento.Trim = "")) Then
                ' Se sono entrambi Nothing o Vuoti allora non faccio nulla, la scheda non verrà stampata
            Else
                ' Si stampa la riga solo se c'è qualcosa
                Riga = New WebControls.TableRow

                ' Reached when at least one warehouse is set; both captions are always written,
                ' but a code and description follow only the warehouse that is actually filled.
                Cella = New WebControls.TableCell

                Lbl = New WebControls.Label
                Lbl.CssClass = "BlueCell"
                Lbl.Width = Unit.Pixel(400)

                If Language.ContainsKey("magaprelievo") Then
                    Lbl.Text &= " " & Language("magaprelievo") & ": "
                Else
                    Lbl.Text &= " Maga. prelievo: "
                End If

                If Not ((FaseProd.MagazzinoPrelievo Is Nothing) OrElse (FaseProd.MagazzinoPrelievo.Trim = "")) Then
                    ' Label.Text is rendered as raw HTML, so only the warehouse code and
                    ' description are encoded while the font tags stay literal markup.
                    Lbl.Text &= "<font color=#000>" & HttpUtility.HtmlEncode(FaseProd.MagazzinoPrelievo & " - " & _
                                Utility.GetCodeValue(DBData, "an_magazzini", FaseProd.MagazzinoPrelievo, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)) & _
                                "</font> "
                End If
                Cella.Controls.Add(Lbl)

                Lbl = New WebControls.Label
                Lbl.CssClass = "BlueCell"
                Lbl.Width = Unit.Pixel(400)
                If Language.ContainsKey("magaversamento") Then
                    Lbl.Text &= " " & Language("magaversamento") & ": "
                Else
                    Lbl.Text &= " Maga. versamento: "
                End If
                If Not ((FaseProd.MagazzinoVersamento Is Nothing) OrElse (FaseProd.MagazzinoVersamento.Trim = "")) Then
                    Lbl.Text &= "<font color=#000>" & HttpUtility.HtmlEncode(FaseProd.MagazzinoVersamento & " - " & _
                                Utility.GetCodeValue(DBData, "an_magazzini", FaseProd.MagazzinoVersamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)) & _
                                "</font> "
                End If
                Cella.Controls.Add(Lbl)

                Riga.Cells.Add(Cella)

                Cella = New WebControls.TableCell
                Riga.Cells.Add(Cella)

                TblFaseProduzione.Rows.Add(Riga)
            End If

            ' Date previste e programmate
            If (Not FaseProd.OperazioneEsterna) AndAlso ((FaseProd.MagazzinoPrelievo Is Nothing) OrElse (FaseProd.MagazzinoPrelievo.Trim = "")) AndAlso ((FaseProd.MagazzinoVersamento Is Nothing) OrElse (FaseProd.MagazzinoVersamento.Trim = "")) AndAlso (Not FaseProd.SoggettaRilevazione) Then
                ' Non stamo le date previste e programmate nelle fasi non esterne, non soggette a rilevazione e senza il movimento di prelievo e versamento
                ' (Di solito capita nel montante)
            Else
                ' Shown for every external operation and for any internal phase that is tracked or
                ' moves stock; only the untracked internal case skips this row.
                Riga = New WebControls.TableRow

                Cella = New WebControls.TableCell

                Lbl = New WebControls.Label
                Lbl.CssClass = "BlueCell"
                Lbl.Width = Unit.Pixel(400)
                If Language.ContainsKey("datepreviste") Then
                    Lbl.Text &= " " & Language("datepreviste") & ": "
                Else
                    Lbl.Text &= " Date previste: "
                End If
                ' Each date is printed only when Utility.IsDate accepts it; ParseExact then
                ' requires exactly the eight-digit year-month-day layout, and any other string
                ' raises and ends in the Catch below.
                If Utility.IsDate(FaseProd.DataInizioPrevista) Then
                    If Language.ContainsKey("inizio") Then
                        Lbl.Text &= " " & Language("inizio") & " "
                    Else
                        Lbl.Text &= " inizio "
                    End If
                    Dim datanonformattata As String = FaseProd.DataInizioPrevista
                    Dim Data As Date
                    Dim datanuova As String = ""

                    ' Reverses the stored year-month-day digits into day/month/year with slashes,
                    ' using an explicit pattern so the output does not depend on the server
                    ' culture.
                    Data = DateTime.ParseExact(datanonformattata, "yyyyMMdd", New DateTimeFormatInfo())
                    datanuova = Data.ToString("dd/MM/yyyy")

                    Lbl.Text &= "<font color=#000>" & datanuova & "</font>"
                End If
                If Utility.IsDate(FaseProd.DataFinePrevista) Then
                    If Language.ContainsKey("fine") Then
                        Lbl.Text &= " " & Language("fine") & " "
                    Else
                        Lbl.Text &= " fine "
                    End If

                    Dim datanonformattata As String = FaseProd.DataFinePrevista
                    Dim Data As Date
                    Dim datanuova As String = ""

                    Data = DateTime.ParseExact(datanonformattata, "yyyyMMdd", New DateTimeFormatInfo())
                    datanuova = Data.ToString("dd/MM/yyyy")

                    Lbl.Text &= "<font color=#000>" & datanuova & "</font>"
                End If
                Cella.Controls.Add(Lbl)

                Lbl = New WebControls.Label
                Lbl.CssClass = "BlueCell"
                Lbl.Width = Unit.Pixel(400)
                If Language.ContainsKey("dateprogrammate") Then
                    Lbl.Text &= " " & Language("dateprogrammate") & ": "
                Else
                    Lbl.Text &= " Date programmate: "
                End If
                ' Scheduled dates follow the same gate and conversion as the planned ones above,
                ' each bound added only when present.
                If Utility.IsDate(FaseProd.DataInizioProgr) Then
                    If Language.ContainsKey("inizio") Then
                        Lbl.Text &= " " & Language("inizio") & " "
                    Else
                        Lbl.Text &= " inizio "
                    End If

                    Dim datanonformattata As String = FaseProd.DataInizioProgr
                    Dim Data As Date
                    Dim datanuova As String = ""

                    Data = DateTime.ParseExact(datanonformattata, "yyyyMMdd", New DateTimeFormatInfo())
                    datanuova = Data.ToString("dd/MM/yyyy")

                    Lbl.Text &= "<font color=#000>" & datanuova & "</font>"
                End If
                If Utility.IsDate(FaseProd.DataFineProgr) Then
                    If Language.ContainsKey("fine") Then
                        Lbl.Text &= " " & Language("fine") & " "
                    Else
                        Lbl.Text &= " fine "
                    End If

                    Dim datanonformattata As String = FaseProd.DataFineProgr
                    Dim Data As Date
                    Dim datanuova As String = ""

                    Data = DateTime.ParseExact(datanonformattata, "yyyyMMdd", New DateTimeFormatInfo())
                    datanuova = Data.ToString("dd/MM/yyyy")

                    Lbl.Text &= "<font color=#000>" & datanuova & "</font>"
                End If
                Cella.Controls.Add(Lbl)

                ' The label is added even when the phase has no work center, so the empty
                ' fixed-width slot keeps the following labels in the same position.
                Lbl = New WebControls.Label
                Lbl.CssClass = "BlueCell"
                Lbl.Width = Unit.Pixel(200)
                ' The tooltip pairs the code with the description from the record fetched at the
                ' top of the method, the only place ObjImpianto is read.
                If (Not (FaseProd.CentroDiLavoroPrevisto Is Nothing)) AndAlso (Not (FaseProd.CentroDiLavoroPrevisto.Trim = "")) Then
                    If Language.ContainsKey("impiantoprevisto") Then
                        Lbl.Text &= " " & Language("impiantoprevisto") & ": "
                    Else
                        Lbl.Text &= " Impianto previsto: "
                    End If

                    Lbl.Text &= "<font color=#000>" & HttpUtility.HtmlEncode(FaseProd.CentroDiLavoroPrevisto) & "</font>"
                    Lbl.ToolTip = FaseProd.CentroDiLavoroPrevisto & " - " & ObjImpianto.Descrizione
                End If
                Cella.Controls.Add(Lbl)

                Lbl = New WebControls.Label
                Lbl.CssClass = "BlueCell"
                Lbl.Width = Unit.Pixel(200)
                ' Instructions are encoded for the label text but passed raw to the tooltip.
                If (Not (FaseProd.Istruzioni Is Nothing)) AndAlso (Not (FaseProd.Istruzioni.Trim = "")) Then
                    If Language.ContainsKey("istruzioni") Then
                        Lbl.Text &= " " & Language("istruzioni") & ": "
                    Else
                        Lbl.Text &= " istruzioni: "
                    End If

                    Lbl.Text &= "<font color=#000>" & HttpUtility.HtmlEncode(FaseProd.Istruzioni) & "</font>"
                    Lbl.ToolTip = FaseProd.Istruzioni
                End If
                Cella.Controls.Add(Lbl)

                Riga.Cells.Add(Cella)

                Cella = New WebControls.TableCell
                Riga.Cells.Add(Cella)

                TblFaseProduzione.Rows.Add(Riga)
            End If


            'Quantità:
            '1 - Se è esterna: q operaz, q prog e q ric
            '2 - Se è soggetta a rilevazione o ha un magazzino si stampano rec, scarti, prel...
            '3- Altrimenti si stampano le prodotte/versate
            Riga = New WebControls.TableRow

            ' Three layouts: external operations show quantity to work, ordered and received;
            ' tracked phases or phases with a warehouse show the normal quantities; untracked
            ' internal phases leave this cell empty.
            Cella = New WebControls.TableCell
            If FaseProd.OperazioneEsterna Then
                'q operaz, q prog e q ric

                Lbl = New WebControls.Label
                Lbl.Width = Unit.Pixel(200)
                Lbl.CssClass = "BlueCell"
                If Language.ContainsKey("qtadalavorare") Then
                    Lbl.Text &= Language("qtadalavorare")
                Else
                    Lbl.Text &= "qtadalavorare"
                End If
                Lbl.Text &= " <font color=#000>"
                ' Decimal.Parse reads the value in the current culture before formatting, so a
                ' value that is not a number raises and the method returns Nothing.
                Lbl.Text &= Decimal.Parse(FaseProd.Quantita).ToString("N" & NumeroDecimali)
                Lbl.Text &= "</font> "
                Cella.Controls.Add(Lbl)

                ' Blank spacer label that keeps the ordered and received quantities aligned with
                ' the columns of the other layouts.
                Lbl = New WebControls.Label
                Lbl.Width = Unit.Pixel(200)
                Lbl.CssClass = "BlueCell"
                Lbl.Text &= " "
                Cella.Controls.Add(Lbl)

                Lbl = New WebControls.Label
                Lbl.Width = Unit.Pixel(200)
                Lbl.CssClass = "BlueCell"
                If Language.ContainsKey("qtaordinata") Then
                    Lbl.Text &= Language("qtaordinata")
                Else
                    Lbl.Text &= "qtaordinata"
                End If
                Lbl.Text &= "  <font color=#000>"
                Lbl.Text &= Decimal.Parse(FaseProd.QuantitaProgrammata).ToString("N" & NumeroDecimali)
                Lbl.Text &= "</font> "
                Cella.Controls.Add(Lbl)

                Lbl = New WebControls.Label
                Lbl.Width = Unit.Pixel(200)
                Lbl.CssClass = "BlueCell"
                If Language.ContainsKey("qtaricevuta") Then
                    Lbl.Text &= Language("qtaricevuta")
                Else
                    Lbl.Text &= "qtaricevuta"
                End If
                Lbl.Text &= "  <font color=#000>"
                ' For external operations the received quantity is the phase's QuantitaVersata.
                Lbl.Text &= Decimal.Parse(FaseProd.QuantitaVersata).ToString("N" & NumeroDecimali)
                Lbl.Text &= "</font> "
                Cella.Controls.Add(Lbl)

            Else
                If (Not FaseProd.SoggettaRilevazione) AndAlso ((FaseProd.MagazzinoPrelievo Is Nothing) OrElse (FaseProd.MagazzinoPrelievo.Trim = "")) AndAlso ((FaseProd.MagazzinoVersamento Is Nothing) OrElse (FaseProd.MagazzinoVersamento.Trim = "")) Then
                    ' Non devo stampare le quantità "normali"
                Else
                    ' The extended layout is used only when the MODALITAELCO parameter exists and
                    ' parses as True; Boolean.Parse accepts only true or false text in any case,
                    ' so any other value raises and the table is dropped. Its captions are fixed
                    ' and bypass Language.
                    If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(140)
                        Lbl.CssClass = "BlueCell"

                        Lbl.Text &= " Q. da prod. " & _
                                         "<font color=#000>" & Decimal.Parse(FaseProd.Quantita).ToString("N" & NumeroDecimali) & "</font> "
                        Cella.Controls.Add(Lbl)

                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(140)
                        Lbl.CssClass = "BlueCell"

                        Lbl.Text &= " Q. program. " & _
                                         "<font color=#000>" & Decimal.Parse(FaseProd.QuantitaProgrammata).ToString("N" & NumeroDecimali) & "</font> "
                        Cella.Controls.Add(Lbl)

                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(140)
                        Lbl.CssClass = "BlueCell"

                        Lbl.Text &= " Q. prodotta " & _
                                        "<font color=#000>" & Decimal.Parse(FaseProd.QuantitaProdotta).ToString("N" & NumeroDecimali) & "</font> "
                        Cella.Controls.Add(Lbl)

                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(140)
                        Lbl.CssClass = "BlueCell"

                        Lbl.Text &= " Q. scarti " & _
                                        "<font color=#000>" & Decimal.Parse(FaseProd.QuantitaScarti).ToString("N" & NumeroDecimali) & "</font> "
                        Cella.Controls.Add(Lbl)

                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(140)
                        Lbl.CssClass = "BlueCell"

                        Lbl.Text &= " Q. recuperata " & _
                                        "<font color=#000>" & Decimal.Parse(FaseProd.QuantitaRecuperata).ToString("N" & NumeroDecimali) & "</font> "
                        Cella.Controls.Add(Lbl)

                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(140)
                        Lbl.CssClass = "BlueCell"

                        Lbl.Text &= " Q.non recuperata " & _
                                        "<font color=#000>" & Decimal.Parse(FaseProd.QuantitaNonRecuperata).ToString("N" & NumeroDecimali) & "</font> "
                        Cella.Controls.Add(Lbl)

                        ' Calcolo qtà effettivamente prodotta
                        Dim QtaProdTrasf As Decimal = FaseProd.QuantitaProdotta - FaseProd.QuantitaScarti + FaseProd.QuantitaRecuperata
                        ' Quantity to deposit is produced minus scrap plus recovered; for example,
                        ' 100 produced, 8 scrap and 3 recovered gives 95.
                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(140)
                        Lbl.CssClass = "BlueCell"

                        ' The decimal is converted to text and parsed back before formatting, so
                        ' it goes through the current culture twice but keeps its value.
                        Lbl.Text &= " Q. da vers. " & _
                                        "<font color=#000>" & Decimal.Parse(QtaProdTrasf).ToString("N" & NumeroDecimali) & "</font> "
                        Cella.Controls.Add(Lbl)

                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(140)
                        Lbl.CssClass = "BlueCell"

                        Lbl.Text &= " vers. " & _
                                        "<font color=#000>" & Decimal.Parse(FaseProd.QuantitaVersata).ToString("N" & NumeroDecimali) & "</font> "
                        Cella.Controls.Add(Lbl)

                    Else
                        ' Qtà solo per le fasi non esterne
                        Lbl = New WebControls.Label
                        ' Default layout: four labels for quantity to produce, scheduled, produced
                        ' and deposited, each caption localized when Language has the key.
                        Lbl.Width = Unit.Pixel(200)
                        Lbl.CssClass = "BlueCell"
                        If Language.ContainsKey("qtadaprodurre") Then
                            Lbl.Text &= Language("qtadaprodurre")
                        Else
                            Lbl.Text &= "qtadaprodurre"
                        End If
                        Lbl.Text &= " <font color=#000>"
                        Lbl.Text &= Decimal.Parse(FaseProd.Quantita).ToString("N" & NumeroDecimali)
                        Lbl.Text &= "</font> "
                        Cella.Controls.Add(Lbl)

                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(200)
                        Lbl.CssClass = "BlueCell"
                        If Language.ContainsKey("qtaprogrammata") Then
                            Lbl.Text &= Language("qtaprogrammata")
                        Else
                            Lbl.Text &= "qtaprogrammata"
                        End If
                        Lbl.Text &= " <font color=#000>"
                        Lbl.Text &= Decimal.Parse(FaseProd.QuantitaProgrammata).ToString("N" & NumeroDecimali)
                        Lbl.Text &= "</font> "
                        Cella.Controls.Add(Lbl)

                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(200)
                        Lbl.CssClass = "BlueCell"
                        If Language.ContainsKey("qtaprodotta") Then
                            Lbl.Text &= Language("qtaprodotta")
                        Else
                            Lbl.Text &= "qtaprodotta"
                        End If
                        Lbl.Text &= " <font color=#000>"
                        Lbl.Text &= Decimal.Parse(FaseProd.QuantitaProdotta).ToString("N" & NumeroDecimali)
                        Lbl.Text &= "</font> "
                        Cella.Controls.Add(Lbl)

                        Lbl = New WebControls.Label
                        Lbl.Width = Unit.Pixel(200)
                        Lbl.CssClass = "BlueCell"
                        If Language.ContainsKey("qtaversata") Then
                            Lbl.Text &= Language("qtaversata")
                        Else
                            Lbl.Text &= "qtaversata"
                        End If
                        Lbl.Text &= " <font color=#000>"
                        Lbl.Text &= Decimal.Parse(FaseProd.QuantitaVersata).ToString("N" & NumeroDecimali)
                        Lbl.Text &= "</font> "
                        Cella.Controls.Add(Lbl)

                    End If
                End If
            End If
            ' The quantity cell is added even when it stayed empty, so every phase table ends with
            ' this row.
            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.HorizontalAlign = WebControls.HorizontalAlign.Right
            Cella.VerticalAlign = VerticalAlign.Top
            Dim FunzioneOnClick As String = ""

            ' The cascade menu is built into the right-aligned, top-aligned cell only in view
            ' mode; in any other mode the cell stays empty.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.VediScheda Then
                StampaTabellaFasiProduzione_RigheDati_Fase_CascadeMenu(DBData, Cella, FaseProd, PrimaFaseRil, ObjAnagFaseProd)
            End If
            Riga.Cells.Add(Cella)

            TblFaseProduzione.Rows.Add(Riga)

            Return TblFaseProduzione
        Catch ex As Exception
            ' Logging uses the current login user; the caller sees only Nothing and never the
            ' exception itself.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
