' Builds two goods-receipt label layouts on a shared Siberix report, each as a new section
' appended to the caller's Report object. Both methods follow the same sequence: load the
' quality-control batch header, pick a reference date, resolve a product reference code, then lay
' out a table of caption/value rows that ends with a Code 39 barcode of the label key. The first
' method draws a small fixed-size label with a two-column table. The second draws a full A4
' landscape sheet with a repeating header holding images from the picture folder. Any exception is
' logged against the current user and rethrown, so the caller sees the failure after this class
' has recorded it.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO
Imports System.Web.HttpContext
Imports PWKernel
Imports Siberix.Report
Imports Siberix.Graphics

Partial Public Class StampaEtichetta
#Region "GALDANEX Fase X"
    ''' <summary>
    ''' Adds one small label section to Report. Data lookups run first, then drawing. The batch
    ''' lookup, the date and the reference lookup all run before any section is added, so a failure
    ''' there leaves Report untouched. The element record is loaded with every optional flag set to
    ''' False. Only its Codice and Sigla are read further down.
    ''' </summary>
    Private Sub Stampa_GALDANEX_RICEZ_MERCE(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        Try

            Dim AnagraficaElemento As PWKernel.FunzioniElementi.AnagraficaElementi
            AnagraficaElemento = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Standard, False, False, False, False, False)

            ' The current date becomes an eight-digit yyyyMMdd number through an implicit
            ' String-to-Integer conversion. It is the default reference date for the
            ' product-reference lookup below.
            Dim DataRiferimento As Integer = DateTime.Now.ToString("yyyyMMdd")

            '*** Recupera testata controllo qualità
            Dim TestataControlloQualita As PWKernel.FunzioniControlloQualita.TestataLotto = New PWKernel.FunzioniControlloQualita.TestataLotto
            ' A batch header is optional here. With ChiaveTestataLotto of zero or less, the
            ' freshly constructed empty TestataLotto is kept, and the Batch row prints whatever
            ' its LottoInterno defaults to. With a positive key that matches no record, the lookup
            ' returns Chiave not above zero and the label aborts.
            If Etichetta.ChiaveTestataLotto > 0 Then
                TestataControlloQualita = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                If Not TestataControlloQualita.Chiave > 0 Then
                    Throw New Exception("er_TestataLotto")
                End If
                ' The batch date replaces today's date only when Utility.IsDate accepts it. A
                ' blank or malformed batch date silently keeps today as the reference date.
                If Utility.IsDate(TestataControlloQualita.DataLotto) Then
                    DataRiferimento = TestataControlloQualita.DataLotto
                End If
            End If

            '*** Referenza prodotto o referenza da allestimento
            Dim CodiceReferenzaProdotto As String = ""
            Dim DescrizioneReferezanProdotto As String = ""
            ' The reference code comes from one of three sources, checked in order. A sales
            ' fitting row is followed through to its order row. A delivery-note row is used
            ' directly. Anything else falls back to the product's own reference for this element
            ' and reference date. A reference type with a non-positive row key also falls through
            ' to the product lookup.
            If Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
                RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.CollassataStringaContenutoNota)
                ' A missing fitting row is fatal and the message carries the key. A missing
                ' order-row reference only leaves the code empty.
                If Not RigaAllestimento.Chiave > 0 Then
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                End If
                ' A fitting row that is not linked to an order row leaves both reference strings
                ' empty, with no error.
                If RigaAllestimento.ChiaveRigaOrdine > 0 Then
                    Dim ReferenzaRiga As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga
                    ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimento.ChiaveRigaOrdine)
                    If ReferenzaRiga.Chiave > 0 Then
                        CodiceReferenzaProdotto = ReferenzaRiga.CodiceReferenza
                        DescrizioneReferezanProdotto = ReferenzaRiga.DescrizioneReferenza
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.RigaDDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim ReferenzaRiga As PWKernel.FunzioniDDTVendita.ReferenzaRiga
                ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                ' A delivery-note reference that is not found is not an error. The strings stay
                ' empty.
                If ReferenzaRiga.Chiave > 0 Then
                    CodiceReferenzaProdotto = ReferenzaRiga.CodiceReferenza
                    DescrizioneReferezanProdotto = ReferenzaRiga.DescrizioneReferenza
                End If
            Else
                Dim ReferenzaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto
                ' Only in this branch does DataRiferimento matter: the product reference is looked
                ' up as of that yyyyMMdd date.
                ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataRiferimento)
                If ReferenzaProdotto.Chiave > 0 Then
                    CodiceReferenzaProdotto = ReferenzaProdotto.CodiceReferenzaProdotto
                    DescrizioneReferezanProdotto = ReferenzaProdotto.DescrizioneReferenzaProdotto
                End If
            End If

            ' Each call adds its own section, so several labels printed into one Report become
            ' consecutive pages. The page is a fixed 200 wide by 130 high in the report's units.
            Dim MySection As Section.ISection = Report.AddSection()
            MySection.PageSize.Height = 130.0F
            MySection.PageSize.Width = 200.0F
            ' The barcode style loads its font file from IndirizzoCartellaFont, joined with a
            ' forward slash. The folder path is expected without a trailing separator.
            Dim BarcodeStyle As New Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 11, String.Concat(IndirizzoCartellaFont, "/IDAutomationHC39M.ttf")), Siberix.Graphics.Brushes.Black)
            Dim StyleDescrizione As New Text.Style(New Siberix.Graphics.Font("Arial", 6, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleTitolo As New Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim StyleValore As New Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            Dim StyleValoreBOLD As New Text.Style(New Siberix.Graphics.Font("Arial", 10, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' The table fills the whole section. The first two rows are single full-width cells
            ' with fixed header text. The later rows split 35/65 into a caption on the left and a
            ' bold value on the right.
            Dim MyTable As Table.ITable = MySection.AddTable()
            MyTable.Width = New RelativeWidth(100.0F)
            MyTable.Height = New RelativeHeight(100.0F)
            Dim MyRow As Table.IRow = MyTable.AddRow()
            Dim MyCell As Table.ICell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(100.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Top = 4
            MyCell.Paddings.Left = 4
            Dim MyText As Text.IText = MyCell.AddText()
            MyText.Style = StyleDescrizione
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("MiriVan S.r.l.")
            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(100.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Top = 1
            MyCell.Paddings.Left = 4
            MyCell.Paddings.Bottom = 4
            MyText = MyCell.AddText()
            MyText.Style = StyleTitolo
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("Sealing Technology")
            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(35.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 4
            MyCell.Paddings.Top = 2
            MyCell.Paddings.Bottom = 2
            MyText = MyCell.AddText()
            MyText.Style = StyleValore
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("Ref. GALDANEX")
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(65.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.All = 2
            MyText = MyCell.AddText()
            MyText.Style = StyleValoreBOLD
            MyText.Alignment = TextAlignment.Left
            ' The product code is written with a trailing space appended, so an empty code still
            ' adds a one-character text item.
            MyText.AddContent(String.Concat(Etichetta.CodiceProdotto, " "))
            ' This row appears only when the element has a non-blank Codice. The caption uses the
            ' element's Sigla, and the value is the reference code resolved above, which may be
            ' empty. The second cell is 60 wide here, against 65 in the other rows.
            If Trim(AnagraficaElemento.Codice) <> "" Then
                MyRow = MyTable.AddRow()
                MyCell = MyRow.AddCell()
                MyCell.Width = New RelativeWidth(35.0F)
                MyCell.Alignment.Vertical = Alignment.Vertical.Center
                MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
                MyCell.Paddings.Left = 4
                MyCell.Paddings.Bottom = 2
                MyCell.Paddings.Top = 2
                MyText = MyCell.AddText()
                MyText.Style = StyleValore
                MyText.Alignment = TextAlignment.Left
                MyText.AddContent(String.Concat("Ref. ", AnagraficaElemento.Sigla) & "")
                MyCell = MyRow.AddCell()
                MyCell.Width = New RelativeWidth(60.0F)
                MyCell.Alignment.Vertical = Alignment.Vertical.Center
                MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
                MyCell.Paddings.All = 2
                MyText = MyCell.AddText()
                MyText.Style = StyleValoreBOLD
                MyText.Alignment = TextAlignment.Left
                MyText.AddContent(String.Concat(CodiceReferenzaProdotto, " "))
            End If
            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(35.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 4
            MyCell.Paddings.Top = 2
            MyCell.Paddings.Bottom = 2
            MyText = MyCell.AddText()
            MyText.Style = StyleValore
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("Quantity")
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(65.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.All = 2
            MyText = MyCell.AddText()
            MyText.Style = StyleValoreBOLD
            MyText.Alignment = TextAlignment.Left
            ' N0 rounds to a whole number and inserts the current culture's group separator, so
            ' 1234.6 prints as 1,235 under an English culture. The output therefore depends on the
            ' thread culture.
            MyText.AddContent(Etichetta.Quantita.ToString("N0"))
            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(35.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 4
            MyCell.Paddings.Bottom = 2
            MyCell.Paddings.Top = 2
            MyText = MyCell.AddText()
            MyText.Style = StyleValore
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("Batch")
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(65.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.All = 2
            MyText = MyCell.AddText()
            MyText.Style = StyleValoreBOLD
            MyText.Alignment = TextAlignment.Left
            ' When no batch header was requested, this reads LottoInterno from the empty default
            ' instance created above.
            MyText.AddContent(String.Concat(TestataControlloQualita.LottoInterno, " "))
            MyRow = MyTable.AddRow()
            ' This last row has one cell with no width set, and it holds only the barcode text.
            MyCell = MyRow.AddCell()
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 4
            MyCell.Paddings.Top = 2
            MyCell.Paddings.Bottom = 2
            MyText = MyCell.AddText()
            MyText.Style = BarcodeStyle
            MyText.Alignment = TextAlignment.Center
            ' The label key is left-padded with zeros to 11 digits and wrapped in asterisks, the
            ' Code 39 start and stop character the barcode font renders. Chiave 4521 gives
            ' *00000004521*. Keys longer than 11 digits are not cut, so the barcode just gets
            ' longer.
            MyText.AddContent(String.Concat("*", (Etichetta.Chiave).ToString().PadLeft(11, "0"c), "*"))

        Catch ex As Exception
            ' Errors are logged with the user and rethrown, so the caller knows that this label
            ' failed.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Prints a full-page compound label. Unlike the small label, it always requires a valid batch
    ''' header, because the batch number and both dates on the sheet come from it. The page layout
    ''' is started before the product is validated, and the reference lookup runs in between.
    ''' </summary>
    Private Sub Stampa_GALDANEX_RICEZ_MESCOLE(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        Try

            Dim TestataControlloQualita As PWKernel.FunzioniControlloQualita.TestataLotto
            ' The batch key is used as given, even when zero or negative. Any result without a
            ' positive Chiave aborts before anything is added to Report.
            TestataControlloQualita = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
            If Not TestataControlloQualita.Chiave > 0 Then
                Throw New Exception("er_RecuperaTestataLotto")
            End If
            ' Same rule as the small label: today as a yyyyMMdd integer, replaced by the batch
            ' date only when that date is valid. Here it feeds only the fallback product-reference
            ' lookup.
            Dim DataRiferimento As Integer = DateTime.Now.ToString("yyyyMMdd")
            If Utility.IsDate(TestataControlloQualita.DataLotto) Then
                DataRiferimento = TestataControlloQualita.DataLotto
            End If

            'foglio A4 orizzontale
            Dim MySection As Section.ISection = Report.AddSection()
            ' The page size is set first and the orientation second, giving an A4 sheet turned to
            ' landscape.
            MySection.PageSize = Siberix.Report.PageSizes.A4
            MySection.PageOrientation = PageOrientation.Landscape
            ' The barcode here uses the same font file at size 16. The caption style and the value
            ' style are both Arial 30 bold, so captions and values look the same even though they
            ' have separate style objects.
            Dim ImmagineBarcode As New Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 16, String.Concat(IndirizzoCartellaFont, "/IDAutomationHC39M.ttf")), Siberix.Graphics.Brushes.Black)
            Dim ETICHETTEtitolo_T As New Text.Style(New Siberix.Graphics.Font("Arial", 30, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ETICHETTEtitolo As New Text.Style(New Siberix.Graphics.Font("Arial", 30, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim MyHeader As Section.IHeader = MySection.AddHeader()
            ' Repeat makes the 80-high header print on every page if the table overflows. The
            ' images are positioned inside this header band.
            MyHeader.Repeat = True
            MyHeader.Height = 80.0F
            'Logo azienda
            Dim ImageName As String = String.Concat(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.SoloCartellaPicture, "GENERIC", "", "", 0, ""), "LogoAzienda.png")
            If File.Exists(ImageName) Then
                Dim myImage As New Image(ImageName)
                ' The logo goes at offset 10,10 and is forced to 110 by 73 whatever its pixel
                ' size. That puts it inside the 80-high header.
                Dim Immagine As Siberix.Report.IImage = MyHeader.AddImage(myImage, 10, 10)
                Immagine.Width = New Siberix.Report.FixedWidth(110.0F)
                Immagine.Height = New Siberix.Report.FixedHeight(73.0F)
            End If
            'certificato GALDANEX
            Dim ImageCertificateName As String = String.Concat(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.SoloCartellaPicture, "GENERIC", "", "", 0, ""), "HTPcertificato.png")
            If File.Exists(ImageCertificateName) Then
                Dim myImage As New Image(ImageCertificateName)
                ' The certificate image starts at x 132, just right of the logo's 10+110 span, and
                ' is forced to 51 by 43.
                Dim Immagine As Siberix.Report.IImage = MyHeader.AddImage(myImage, 132, 20)
                Immagine.Width = New Siberix.Report.FixedWidth(51)
                Immagine.Height = New Siberix.Report.FixedHeight(43)
            End If
            ' Every row splits 45/55 into caption and value with large paddings, except the final
            ' full-width barcode row.
            Dim MyTable As Table.ITable = MySection.AddTable()
            MyTable.Width = New RelativeWidth(100.0F)
            MyTable.Height = New RelativeHeight(100.0F)
            Dim MyRow As Table.IRow = MyTable.AddRow()
            Dim MyCell As Table.ICell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(45.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Top = 26
            MyCell.Paddings.Bottom = 13
            MyCell.Paddings.Left = 20
            Dim MyText As Text.IText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo_T
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("CODICE MESCOLA")
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(55.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 13
            MyCell.Paddings.Bottom = 13
            MyCell.Paddings.Top = 26
            MyCell.Paddings.Right = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent(String.Concat(Etichetta.CodiceProdotto, " "))

            ' The product is loaded with both optional flags off. Only Codice and Descrizione are
            ' used: Codice to confirm that the product exists, Descrizione as the fallback text.
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            ' This check comes after the section, header and first row were added. If it throws,
            ' those stay in the report and the Catch logs and rethrows.
            If Trim(Prodotto.Codice) = "" Then
                Throw New Exception("er_PrelevaProdotto")
            End If

            '*** Referenza prodotto o referenza da allestimento
            Dim CodiceReferenzaProdotto As String = ""
            Dim DescrizioneReferezanProdotto As String = ""
            ' This is the same three-way reference resolution as the small label. Only the
            ' description is used on this sheet. The code is resolved but not printed.
            If Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
                RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.CollassataStringaContenutoNota)
                If Not RigaAllestimento.Chiave > 0 Then
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                End If
                If RigaAllestimento.ChiaveRigaOrdine > 0 Then
                    Dim ReferenzaRiga As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga
                    ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimento.ChiaveRigaOrdine)
                    If ReferenzaRiga.Chiave > 0 Then
                        CodiceReferenzaProdotto = ReferenzaRiga.CodiceReferenza
                        DescrizioneReferezanProdotto = ReferenzaRiga.DescrizioneReferenza
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = FunzioniEtichette.TipoRiferimento.RigaDDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim ReferenzaRiga As PWKernel.FunzioniDDTVendita.ReferenzaRiga
                ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If ReferenzaRiga.Chiave > 0 Then
                    CodiceReferenzaProdotto = ReferenzaRiga.CodiceReferenza
                    DescrizioneReferezanProdotto = ReferenzaRiga.DescrizioneReferenza
                End If
            Else
                Dim ReferenzaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto
                ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataRiferimento)
                If ReferenzaProdotto.Chiave > 0 Then
                    CodiceReferenzaProdotto = ReferenzaProdotto.CodiceReferenzaProdotto
                    DescrizioneReferezanProdotto = ReferenzaProdotto.DescrizioneReferenzaProdotto
                End If
            End If

            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(45.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 20
            MyCell.Paddings.Bottom = 13
            MyCell.Paddings.Top = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo_T
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("DESCRIZIONE")
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(55.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.All = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo
            MyText.Alignment = TextAlignment.Left
            ' A non-empty reference description wins. Otherwise the product's master description
            ' is printed with a trailing space.
            If DescrizioneReferezanProdotto <> "" Then
                MyText.AddContent(DescrizioneReferezanProdotto)
            Else
                MyText.AddContent(String.Concat(Prodotto.Descrizione, " "))
            End If

            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(45.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 20
            MyCell.Paddings.Bottom = 13
            MyCell.Paddings.Top = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo_T
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("LOTTO")
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(55.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.All = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo
            MyText.Alignment = TextAlignment.Left
            ' The internal batch number always comes from the validated header here, unlike the
            ' small label.
            MyText.AddContent(String.Concat(TestataControlloQualita.LottoInterno, " "))

            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(45.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 20
            MyCell.Paddings.Top = 13
            MyCell.Paddings.Bottom = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo_T
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("QUANTITA")
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(55.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.All = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo
            MyText.Alignment = TextAlignment.Left
            ' The unit of measure comes before the amount. N2 keeps two decimals with
            ' culture-specific separators, so KG and 1500.5 print as KG 1,500.50 under an English
            ' culture.
            MyText.AddContent(String.Concat(Etichetta.UM, " ", Etichetta.Quantita.ToString("N2")))

            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(45.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 20
            MyCell.Paddings.Top = 13
            MyCell.Paddings.Bottom = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo_T
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("DATA RICEZIONE")
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(55.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.All = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo
            MyText.Alignment = TextAlignment.Left
            ' The stored yyyyMMdd value is parsed exactly and reprinted as dd/MM/yyyy. A new
            ' DateTimeFormatInfo gives culture-neutral parsing. If IsDate rejects the value, the
            ' cell is left with no content.
            If Utility.IsDate(TestataControlloQualita.DataLotto) Then
                MyText.AddContent(DateTime.ParseExact(TestataControlloQualita.DataLotto, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            End If

            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(45.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.Left = 20
            MyCell.Paddings.Top = 13
            MyCell.Paddings.Bottom = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo_T
            MyText.Alignment = TextAlignment.Left
            MyText.AddContent("DATA SCADENZA")
            MyCell = MyRow.AddCell()
            MyCell.Width = New RelativeWidth(55.0F)
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Left
            MyCell.Paddings.All = 13
            MyText = MyCell.AddText()
            MyText.Style = ETICHETTEtitolo
            MyText.Alignment = TextAlignment.Left
            ' A requalified expiry date takes precedence over the original one. If neither passes
            ' IsDate, the expiry cell stays empty.
            If Utility.IsDate(TestataControlloQualita.DataScadenzaRiqualificata) Then
                MyText.AddContent(DateTime.ParseExact(TestataControlloQualita.DataScadenzaRiqualificata, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            ElseIf Utility.IsDate(TestataControlloQualita.DataScadenza) Then
                MyText.AddContent(DateTime.ParseExact(TestataControlloQualita.DataScadenza, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            End If

            MyRow = MyTable.AddRow()
            MyCell = MyRow.AddCell()
            MyCell.Alignment.Vertical = Alignment.Vertical.Center
            MyCell.Alignment.Horizontal = Alignment.Horizontal.Center
            MyCell.Width = New RelativeWidth(100.0F)
            ' The 50-point top padding separates the barcode from the data rows. The centred
            ' alignment on both the cell and the text keeps the barcode in the middle of the
            ' landscape page.
            MyCell.Paddings.Top = 50
            MyText = MyCell.AddText()
            MyText.Style = ImmagineBarcode
            MyText.Alignment = TextAlignment.Center
            ' Same encoding as the small label: key zero-padded to 11 digits between asterisks for
            ' Code 39, drawn at the larger font size.
            MyText.AddContent(String.Concat("*", (Etichetta.Chiave).ToString().PadLeft(11, "0"c), "*"))
        Catch ex As Exception
            ' Logging happens here, inside the method, before the rethrow. Throw without an
            ' argument keeps the original stack trace for the caller.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
#End Region
End Class
