' Builds two label layouts into a Siberix report: a small external label and a taller internal
' label with a certification block. Each method first reads the element's master data and works
' out the customer's product reference from the label's reference type: a packing row through its
' order row, a delivery-note row, or the product catalogue by date. It then adds one section sized
' for that label and fills a full-page table row by row. The internal layout also loads the lot
' header, the product, and the source document's reference and date, and that date replaces
' today's date for the catalogue lookup. Both methods log and rethrow any exception, so the caller
' decides what to do with the report.
Imports System.Data.Odbc
Imports System.IO
Imports PWKernel
Imports PWKernel.FunzioniAllestimentiVendita
Imports PWKernel.FunzioniControlloQualita
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniEtichette
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniProdotti
Imports TelnoVan.TelnoVan
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Graphics
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Export

Partial Public Class StampaEtichetta

#Region "Variabili Globali"

#End Region

    ''' <summary>
    ''' Builds one external label page (200 wide, 130 high) and adds it to Report. Errors are logged
    ''' and passed on to the caller.
    ''' </summary>
    Private Sub Stampa_GALDANEX_DORSANOR_EST(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        Try
            ' Element master data is read with the Nessuno address mode and all five flags False;
            ' Sigla is the only field this method uses, for the caption of the second reference
            ' row.
            Dim AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)
            ' Today as an eight-digit year-month-day integer, the validity period passed to the
            ' catalogue lookup in the final branch; eight digits stay within Integer range for
            ' CInt.
            Dim PeriodoValidita As Integer = CInt(DateTime.Now.ToString("yyyyMMdd"))
            ' Both strings stay empty when no branch finds a reference, and the customer reference
            ' cell then prints only a space.
            Dim CodiceProdottoClienteOrdine As String = ""
            Dim DescrizioneProdottoClienteOrdine As String = ""
            ' Branch order matters. A packing or delivery-note label whose ChiaveRigaRiferimento
            ' is 0 or less skips its own branch and falls to the catalogue lookup, as does every
            ' other reference type. For example, TipoRiferimento DDTVendita with key 0 takes the
            ' Else path and looks the product up by code, element and today's date.
            If Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.AllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                ' The packing row is read without notes; only its key and its linked order row key
                ' matter here.
                Dim RigaAllestimentoVendita = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                ' A missing packing row aborts the label before AddSection, so no page is added
                ' and the error is logged and passed on.
                If Not RigaAllestimentoVendita.Chiave > 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                ' A packing row leads to a reference only when it is linked to an order row; an
                ' unlinked row leaves the reference empty without raising an error.
                If RigaAllestimentoVendita.ChiaveRigaOrdine > 0 Then
                    Dim RigaOrdine = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimentoVendita.ChiaveRigaOrdine)
                    ' Unlike a missing packing row, an order row that is not found is not an
                    ' error; the reference just stays empty.
                    If RigaOrdine.Chiave > 0 Then
                        CodiceProdottoClienteOrdine = RigaOrdine.CodiceReferenza
                        DescrizioneProdottoClienteOrdine = RigaOrdine.DescrizioneReferenza
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.DDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                ' The delivery-note branch reads the reference directly by the note row key; a
                ' result with Chiave 0 or less leaves the reference empty.
                Dim RigaDDTReferenza = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If RigaDDTReferenza.Chiave > 0 Then
                    CodiceProdottoClienteOrdine = RigaDDTReferenza.CodiceReferenza
                    DescrizioneProdottoClienteOrdine = RigaDDTReferenza.DescrizioneReferenza
                End If
            Else
                ' Catalogue reference by product code and element, valid at PeriodoValidita, which
                ' in this method is always today's date.
                Dim ReferenzaCliente = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, PeriodoValidita)
                If ReferenzaCliente.Chiave > 0 Then
                    CodiceProdottoClienteOrdine = ReferenzaCliente.CodiceReferenzaProdotto
                    DescrizioneProdottoClienteOrdine = ReferenzaCliente.DescrizioneReferenzaProdotto
                End If
            End If
            'ETICHETTE
            Dim Section = Report.AddSection
            ' The section is already in the report from here on, so an exception below leaves a
            ' partly filled page behind while the error still propagates.
            Section.PageSize.Height = 130
            Section.PageSize.Width = 200
            Dim Barcode As New Style(New Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            ' The two 6-point styles make the small header; the two 14-point ones make the field
            ' rows, plain for captions and bold for values.
            Dim StylePiccolo As New Style(New Font("Arial", 6, FontStyle.Bold), Brushes.Black)
            Dim StylePiccoloMedio As New Style(New Font("Arial", 6), Brushes.Black)
            Dim StyleMedio As New Style(New Font("Arial", 14), Brushes.Black)
            Dim StyleMedioBold As New Style(New Font("Arial", 14, FontStyle.Bold), Brushes.Black)

            ' One table covers the page. Each row holds either one full-width cell or a caption
            ' cell of 35 and a value cell of 65, so the relative widths in every row sum to 100.
            Dim Table = Section.AddTable()
            Table.Width = New RelativeWidth(100)
            Table.Height = New RelativeHeight(100)
            Dim Row As IRow = Table.AddRow()
            Dim Cell As ICell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 4
            Cell.Paddings.Left = 4
            Dim Text As IText = Cell.AddText
            Text.Style = StylePiccolo
            Text.Alignment = TextAlignment.Left
            ' The two header rows carry fixed text only, so they print the same on every label.
            Text.AddContent("MiriVan S.r.l.")

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 1
            Cell.Paddings.Left = 4
            ' A bottom padding of 6 separates the header lines from the field rows.
            Cell.Paddings.Bottom = 6
            Text = Cell.AddText
            Text.Style = StylePiccoloMedio
            Text.Alignment = TextAlignment.Left
            Text.AddContent("Sealing Technology")

            Row = Table.AddRow()
            Cell = Row.AddCell
            ' The same 35/65 caption/value split is repeated in all three field rows.
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Left = 4
            Cell.Paddings.Vertical = 4
            Text = Cell.AddText
            Text.Style = StyleMedio
            Text.Alignment = TextAlignment.Left
            Text.AddContent("Ref. GALDANEX")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Horizontal = 2
            Cell.Paddings.Vertical = 4
            Text = Cell.AddText
            Text.Style = StyleMedioBold
            Text.Alignment = TextAlignment.Left
            ' The label's own product code goes next to the fixed reference caption.
            Text.AddContent(Etichetta.CodiceProdotto)

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Left = 4
            Cell.Paddings.Vertical = 4
            Text = Cell.AddText
            Text.Style = StyleMedio
            Text.Alignment = TextAlignment.Left
            ' The caption is built from the element's Sigla; if Sigla is Nothing, VB concatenation
            ' treats it as empty and only the prefix shows.
            Text.AddContent("Ref. " & AnagraficaElementi.Sigla & "")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Horizontal = 2
            Cell.Paddings.Vertical = 4
            Text = Cell.AddText
            Text.Style = StyleMedioBold
            Text.Alignment = TextAlignment.Left
            ' The added space means the content is never an empty string, even when no reference
            ' was found.
            Text.AddContent("" & CodiceProdottoClienteOrdine & " ")

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Left = 4
            Cell.Paddings.Vertical = 4
            Text = Cell.AddText
            Text.Style = StyleMedio
            Text.Alignment = TextAlignment.Left
            Text.AddContent("Quantity")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Horizontal = 2
            Cell.Paddings.Vertical = 4
            Text = Cell.AddText
            Text.Style = StyleMedioBold
            Text.Alignment = TextAlignment.Left
            ' N0 formats with the current culture's group separator and no decimals, rounding any
            ' fraction. For example, 12500 prints as 12,500 under an English culture and 12.500
            ' under an Italian one.
            Text.AddContent(Etichetta.Quantita.ToString("N0"))

        Catch ex As Exception
            ' LogRecord receives the current user from Login. The bare Throw then rethrows the
            ' original exception with its stack trace intact.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Builds one certified internal label page (377 wide, 566 high) and adds it to Report. Any
    ''' failure is logged and passed on to the caller. A failure before AddSection adds no page. A
    ''' later one can leave a partly filled page in the report.
    ''' </summary>
    Private Sub Stampa_GALDANEX_UL_OBMEREN_INT(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        Try
            Dim AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)
            ' Starts as today's date. The Select Case below may replace it with the source
            ' document's date before the catalogue lookup uses it.
            Dim PeriodoValidita As Integer = CInt(DateTime.Now.ToString("yyyyMMdd"))
            ' A lot header with Chiave 0 means no lot. It is replaced only when the label carries
            ' a lot key, and a key that finds nothing aborts before any page is added.
            Dim TestataLotto As New FunzioniControlloQualita.TestataLotto With {.Chiave = 0}
            If Etichetta.ChiaveTestataLotto > 0 Then
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                If TestataLotto.Chiave <= 0 Then Throw New Exception("er_TestataLotto")
            End If
            ' The product must exist: a Nothing or blank code aborts before the page is added.
            ' If() turns Nothing into an empty string so that Trim has a value to work on.
            Dim Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            If (If(Prodotto.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaProdotto")
            Dim CodiceMateriale = If(Prodotto.Materiale, "")
            Dim DataDocumento As Integer = 0
            ' CodiceDocumento fills the customer order number row and stays empty for reference
            ' types the Select Case does not handle.
            Dim CodiceDocumento As String = ""
            ' Besides the order reference text, each branch replaces PeriodoValidita (today) with
            ' the document date, when the row has one. The customer reference lookup below then
            ' uses the date of the document rather than the print date. The fetched rows are not
            ' checked for Chiave > 0 here, so their fields are used as returned.
            Select Case Etichetta.TipoRiferimento
                Case FunzioniEtichette.TipoRiferimento.AllestimentoVendita
                    ' For a packing row, the document text and the packing date come from the row
                    ' itself; a date of 0 keeps today's date.
                    Dim RigaAllestimento As RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    CodiceDocumento = RigaAllestimento.Riferimenti
                    DataDocumento = RigaAllestimento.DataAllestimento
                    If DataDocumento > 0 Then PeriodoValidita = DataDocumento
                Case FunzioniEtichette.TipoRiferimento.DDTVendita
                    Dim RigaDDT As RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    CodiceDocumento = RigaDDT.Riferimenti
                    DataDocumento = RigaDDT.DataDDT
                    If DataDocumento > 0 Then PeriodoValidita = DataDocumento
                ' Invoice rows supply their invoice date the same way, with 0 keeping today's
                ' date.
                Case FunzioniEtichette.TipoRiferimento.FatturaVendita
                    Dim rigapack As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    CodiceDocumento = rigapack.Riferimenti
                    DataDocumento = rigapack.DataFattura
                    If DataDocumento > 0 Then PeriodoValidita = DataDocumento
                ' A packing-list row points either to a delivery-note row or to a packing row, and
                ' the delivery-note link is tried first. A row with neither keeps the empty
                ' document text and today's date.
                Case FunzioniEtichette.TipoRiferimento.PackingList
                    ' Unlike the other lookups here, this one goes through an instance created
                    ' with Login.
                    Dim FunzioniPackingList As New FunzioniPackingList(Login)
                    Dim rigapack As FunzioniPackingList.RigaPackingList = FunzioniPackingList.RecuperaRigaPackingList(DBData, Etichetta.ChiaveRigaRiferimento)
                    If rigapack.ChiaveRigaDDT > 0 Then
                        Dim RigaDDT As RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, rigapack.ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        CodiceDocumento = RigaDDT.Riferimenti
                        DataDocumento = RigaDDT.DataDDT
                        PeriodoValidita = DataDocumento
                    ElseIf rigapack.ChiaveRigaAllestimento > 0 Then
                        Dim RigaAllestimento As RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, rigapack.ChiaveRigaAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        CodiceDocumento = RigaAllestimento.Riferimenti
                        DataDocumento = RigaAllestimento.DataAllestimento
                        PeriodoValidita = DataDocumento
                    End If
            End Select
            '----------------------------
            Dim CodiceProdottoClienteOrdine As String = ""
            Dim DescrizioneProdottoClienteOrdine As String = ""
            ' Same resolution as on the external label. A missing packing row throws here, before
            ' AddSection, so no page is added.
            If Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.AllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim RigaAllestimentoVendita = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                If Not RigaAllestimentoVendita.Chiave > 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                If RigaAllestimentoVendita.ChiaveRigaOrdine > 0 Then
                    Dim RigaOrdine = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimentoVendita.ChiaveRigaOrdine)
                    If RigaOrdine.Chiave > 0 Then
                        CodiceProdottoClienteOrdine = RigaOrdine.CodiceReferenza
                        DescrizioneProdottoClienteOrdine = RigaOrdine.DescrizioneReferenza
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.DDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim RigaDDTReferenza = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If RigaDDTReferenza.Chiave > 0 Then
                    CodiceProdottoClienteOrdine = RigaDDTReferenza.CodiceReferenza
                    DescrizioneProdottoClienteOrdine = RigaDDTReferenza.DescrizioneReferenza
                End If
            Else
                ' PeriodoValidita may now be the document date from the Select Case. For example,
                ' an invoice label looks up the reference valid on the invoice date, not on the
                ' print date.
                Dim ReferenzaCliente = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, PeriodoValidita)
                If ReferenzaCliente.Chiave > 0 Then
                    CodiceProdottoClienteOrdine = ReferenzaCliente.CodiceReferenzaProdotto
                    DescrizioneProdottoClienteOrdine = ReferenzaCliente.DescrizioneReferenzaProdotto
                End If
            End If
            'ETICHETTE
            Dim Section = Report.AddSection
            Section.PageSize.Height = 566
            Section.PageSize.Width = 377
            Dim Barcode As New Style(New Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            ' The 28-point title style serves the company line and the blank spacer under it. The
            ' 12-point plain style serves the contact lines, the 16-point bold style every caption
            ' and value, and the 8-point style the small caption in the certification cell.
            Dim StyleTitolo As New Style(New Font("Arial", 28, FontStyle.Bold), Brushes.Black)
            Dim StyleNormale As New Style(New Font("Arial", 12), Brushes.Black)
            Dim StyleNormaleBold As New Style(New Font("Arial", 16, FontStyle.Bold), Brushes.Black)
            Dim StyleNormaleBoldGrande As New Style(New Font("Arial", 12, FontStyle.Bold), Brushes.Black)
            Dim StylePiccolo As New Style(New Font("Arial", 8), Brushes.Black)

            Dim Table = Section.AddTable()
            ' The table is set to the full width and height of the page.
            Table.Width = New RelativeWidth(100)
            Table.Height = New RelativeHeight(100)
            ' A table spacing of 5 applies in addition to the per-cell paddings set below.
            Table.Spacings.All = 5
            Dim Row As IRow = Table.AddRow() 'Intestazioni
            Dim Cell As ICell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 10
            Cell.Paddings.Left = 10
            Dim Text As IText = Cell.AddText
            Text.Style = StyleTitolo
            Text.Alignment = TextAlignment.Left
            Text.AddContent("MiriVan S.r.l.")

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 1
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 4
            Text = Cell.AddText
            Text.Style = StyleTitolo
            Text.Alignment = TextAlignment.Left
            ' A line break at the 28-point title size works as a spacer below the company line.
            Text.AddContent("" & System.Environment.NewLine & "")

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 1
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 1
            Text = Cell.AddText
            Text.Style = StyleNormale
            Text.Alignment = TextAlignment.Left
            Text.AddContent("Via Esempio 1")

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 1
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 1
            Text = Cell.AddText
            Text.Style = StyleNormale
            Text.Alignment = TextAlignment.Left
            Text.AddContent("00000 Cittadina (XX) ITALY")

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(100)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 1
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 4
            Text = Cell.AddText
            Text.Style = StyleNormale
            Text.Alignment = TextAlignment.Left
            ' The five trailing line breaks push the field rows further down the tall page, at the
            ' 12-point line height.
            Text.AddContent("Tel. +39/000/0000000           Fax +39/000/0000001" & System.Environment.NewLine & System.Environment.NewLine & System.Environment.NewLine & System.Environment.NewLine & System.Environment.NewLine)

            ' This row has four cells with relative widths of 35, 25, 15 and 25, which sum to 100
            ' like the two-cell rows below.
            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Top = 15
            Cell.Paddings.Bottom = 2
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            Text.AddContent("COMPOUND")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(25)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 15
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            Text.AddContent("S002N70A")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(15)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 4
            ' The image path is the generic images folder plus a fixed file name. When the file is
            ' absent, the cell stays empty but keeps its width of 15, so the row layout does not
            ' shift.
            Dim PathFileUL = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ImmaginiGenerico, "GENERIC", "", "", 0, "") & "ru.tif"
            If System.IO.File.Exists(PathFileUL) Then
                Dim Image = New Siberix.Graphics.Image(PathFileUL)
                Dim ImageEtichetta = Cell.AddImage(Image)
                ImageEtichetta.Width = New FixedWidth(40)
                ' Height is 40 / 209 * 129, about 24.7, which keeps a fixed 129:209 ratio to the
                ' width of 40.
                ImageEtichetta.Height = New FixedHeight(40 / 209 * 129)
            End If
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(25)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 4
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText
            Text.Style = StylePiccolo
            Text.Alignment = TextAlignment.Left
            Text.AddContent("UL File number:")
            ' A second text block in the same cell puts the bold value under the small caption.
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            Text.AddContent("MH60271")


            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Top = 15
            Cell.Paddings.Bottom = 2
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            Text.AddContent("GALDANEX REF")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 15
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            ' A trailing space, as on the other value cells, keeps the content from being an empty
            ' string.
            Text.AddContent("" & Etichetta.CodiceProdotto & " ")

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Top = 15
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            Text.AddContent("CUSTOMER" & System.Environment.NewLine & "REF")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 15
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            ' The customer reference resolved above; a blank result shows as a single space.
            Text.AddContent("" & CodiceProdottoClienteOrdine & " ")

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Top = 15
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            Text.AddContent("CUSTOMER" & System.Environment.NewLine & "ORDER NO")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 15
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            ' The reference text of the source document row; it is empty for types the Select Case
            ' does not handle, or when the packing-list row links to neither document.
            Text.AddContent(CodiceDocumento)

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Top = 15
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            Text.AddContent("BATCH NR")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 15
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            ' Without a lot key, TestataLotto is the new header with Chiave 0, so this prints that
            ' header's LottoInterno followed by a space.
            Text.AddContent("" & TestataLotto.LottoInterno & " ")

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(35)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Left = 10
            Cell.Paddings.Top = 15
            Cell.Paddings.Bottom = 2
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            Text.AddContent("QUANTITY")
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(65)
            Cell.Alignment.Vertical = Alignment.Middle
            Cell.Alignment.Horizontal = Alignment.Left
            Cell.Paddings.Top = 15
            Cell.Paddings.Bottom = 2
            Cell.Paddings.Left = 2
            Cell.Paddings.Right = 2
            Text = Cell.AddText
            Text.Style = StyleNormaleBold
            Text.Alignment = TextAlignment.Left
            ' Same culture-dependent N0 formatting as on the external label: no decimals, with
            ' group separators.
            Text.AddContent(Etichetta.Quantita.ToString("N0"))

        Catch ex As Exception
            ' Same log-and-rethrow as on the external label. Because of the bare Throw, the caller
            ' sees the original exception rather than a new one.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub


End Class
