' Draws three kinds of label into a shared Siberix report, and each routine adds exactly one new
' section to it: a small product label and two A4 lot placards. Each routine first reads what it
' needs through the ODBC connection: the product and its reference code, or the lot header. It
' throws on a missing required row and adds its section only after that. The layout is a single
' table that fills the section, made of caption and value cells in bold Arial. Both placards also
' add a header that holds up to two images from the common images folder. All three log any
' exception with the current user and rethrow it to the caller.
Imports System.Data.Odbc
Imports PWKernel.FunzioniEtichette
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Graphics

Partial Public Class StampaEtichetta


#Region "Stampa etichetta GALDANEX GALRENIX esterna"

    ''' <summary>
    ''' Builds the small product label: a company heading, a subtitle, then code, material and
    ''' quantity rows. All lookups run before Report.AddSection, so a missing product or preparation
    ''' row throws before any page is added. Errors are logged and rethrown, so the caller knows
    ''' that the label was skipped.
    ''' </summary>
    Private Sub Stampa_GALDANEX_GALRENIX_ESTERNA(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        ' Lookups and layout share this single Try, so a failure in any step is logged once by the
        ' handler at the end and reaches the caller as the same exception.
        Try

            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto
            ' The two False flags are passed as they stand; only Codice and Materiale are read
            ' from the result afterwards.
            Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            ' A Nothing code is coalesced to empty and then trimmed, so a missing, empty or
            ' all-blank code is treated as product not found.
            If (If(Prodotto.Codice, "").Trim = "") Then
                Throw New Exception("er_PrelevaProdotto")
            End If

            ' Coalescing here means the Materiale cell below always receives a string, even when
            ' the product has no material recorded.
            Dim Materiale As String = If(Prodotto.Materiale, "")
            ' Today's date as year, month and day digits packed into one Integer; it is only used
            ' as the reference date for the product reference lookup in the last branch.
            Dim DataOdierna As Integer = CInt(Date.Now.ToString("yyyyMMdd"))
            ' Both reference values start empty and stay so whenever no branch finds a reference
            ' with a positive key; the label still prints, with a blank code.
            Dim CodiceReferenza As String = ""
            Dim DescrizioneReferenza As String = ""

            ' The reference source depends on what the label points at. A sale preparation line
            ' goes through its order line, and a DDT line reads its own reference. Anything else,
            ' including either type with a key of 0 or less, falls back to the product's reference
            ' valid today.
            If (Etichetta.TipoRiferimento = TipoRiferimento.RigaAllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0) Then

                Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
                RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                ' A missing preparation line is an error, unlike a missing reference, which only
                ' leaves the code blank.
                If (RigaAllestimento.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)

                ' A preparation line with no order line key yields no reference, so the code stays
                ' empty without querying orders.
                If (RigaAllestimento.ChiaveRigaOrdine > 0) Then
                    Dim ReferenzaRiga As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga
                    ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimento.ChiaveRigaOrdine)
                    If (ReferenzaRiga.Chiave > 0) Then
                        CodiceReferenza = ReferenzaRiga.CodiceReferenza
                        DescrizioneReferenza = ReferenzaRiga.DescrizioneReferenza
                    End If
                End If

            ElseIf (Etichetta.TipoRiferimento = TipoRiferimento.RigaDDT AndAlso Etichetta.ChiaveRigaRiferimento > 0) Then

                Dim ReferenzaRigaDDT As PWKernel.FunzioniDDTVendita.ReferenzaRiga
                ReferenzaRigaDDT = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If (ReferenzaRigaDDT.Chiave > 0) Then
                    CodiceReferenza = ReferenzaRigaDDT.CodiceReferenza
                    DescrizioneReferenza = ReferenzaRigaDDT.DescrizioneReferenza
                End If

            Else

                Dim ReferenzaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto
                ' Elemento and the integer date narrow the product reference; with no match the
                ' Chiave check below fails and the reference fields stay empty.
                ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataOdierna)
                If (ReferenzaProdotto.Chiave > 0) Then
                    CodiceReferenza = ReferenzaProdotto.CodiceReferenzaProdotto
                    DescrizioneReferenza = ReferenzaProdotto.DescrizioneReferenzaProdotto
                End If

            End If

            ' The page is 200 wide by 130 high in the report library's page units, so it is wider
            ' than it is high.
            Dim Sezione As ISection = Report.AddSection()
            Sezione.PageSize.Height = 130
            Sezione.PageSize.Width = 200

            'dichiaro gli stili
            Dim StileBarcode As New Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            Dim StileRagioneSociale As New Text.Style(New Siberix.Graphics.Font("Arial", 12, FontStyle.Bold), Brushes.Black)
            Dim StileSottotitolo As New Text.Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StileText As New Text.Style(New Siberix.Graphics.Font("Arial", 10, FontStyle.Bold), Brushes.Black)

            Dim TabellaContenuto As ITable
            TabellaContenuto = Sezione.AddTable
            ' The table spans the full width and height of the page; rows stack from the top
            ' because each cell aligns its content top-left.
            TabellaContenuto.Width = New RelativeWidth(100)
            TabellaContenuto.Height = New RelativeHeight(100)

            Dim Riga As IRow = TabellaContenuto.AddRow
            Dim Cella As ICell = Riga.AddCell
            Cella.Width = New RelativeWidth(100)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            ' The heading cell is padded 4 on top and left; the subtitle row uses top 1 and bottom
            ' 4, so the two lines sit close together with a gap before the data rows.
            Cella.Paddings.Top = 4
            Cella.Paddings.Left = 4
            Dim Testo As Text.IText = Cella.AddText
            Testo.Style = StileRagioneSociale
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Esempio Tecnica S.r.l.")

            Riga = TabellaContenuto.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(100)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Top = 1
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 4
            Testo = Cella.AddText
            Testo.Style = StileSottotitolo
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Guarnizioni industriali")

            ' Data rows split into a 35 percent caption cell and a value cell. Caption cells keep
            ' left padding 4 to line up with the heading, and value cells use 2 on all sides.
            Riga = TabellaContenuto.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Top = 2
            Cella.Paddings.Bottom = 2
            Testo = Cella.AddText
            Testo.Style = StileText
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Cod.")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.All = 2
            Testo = Cella.AddText
            Testo.Style = StileText
            Testo.Alignment = TextAlignment.Left
            ' The trailing space gives the cell non-empty content even when no reference was
            ' found.
            Testo.AddContent(CodiceReferenza & " ")

            Riga = TabellaContenuto.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Bottom = 2
            Cella.Paddings.Top = 2
            Testo = Cella.AddText
            Testo.Style = StileText
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Materiale")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(60)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.All = 2
            Testo = Cella.AddText
            Testo.Style = StileText
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent(Materiale)

            Riga = TabellaContenuto.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(35)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 4
            Cella.Paddings.Top = 2
            Cella.Paddings.Bottom = 2
            Testo = Cella.AddText
            Testo.Style = StileText
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Quantità")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(65)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.All = 2
            Testo = Cella.AddText
            Testo.Style = StileText
            Testo.Alignment = TextAlignment.Left
            ' N0 rounds to a whole number with the current culture's group separator, so 1234.6
            ' prints as 1,235 under en-US and 1.235 under Italian settings.
            Testo.AddContent(Etichetta.Quantita.ToString("N0"))
        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its stack trace, after it
            ' has been logged for the logged-in user.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
#End Region

#Region "Stampa etichetta GALDANEX CARTELLO"

    ''' <summary>
    ''' Builds the A4 portrait lot placard with logo, certification mark, code, lot and quantity. A
    ''' lot key greater than 0 that finds no lot header throws before any page is added. The error
    ''' is logged and rethrown, like in the other routines.
    ''' </summary>
    Private Sub Stampa_GALDANEX_CARTELLO(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        ' Same Try structure as the small label: any failure is logged and rethrown unchanged.
        Try

            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto
            ' Starts as Nothing and is only filled when the label carries a positive lot key.
            TestataLotto = Nothing

            If (Etichetta.ChiaveTestataLotto > 0) Then
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                ' A Chiave of 0 or less on the returned header is how a missing lot is detected.
                If (TestataLotto.Chiave <= 0) Then Throw New Exception("er_TestataLotto")
            End If

            Dim Sezione As ISection = Report.AddSection()
            ' Full A4 portrait page, unlike the 200 by 130 label above.
            Sezione.PageSize = Siberix.Report.PageSizes.A4
            Sezione.PageOrientation = PageOrientation.Portrait

            'dichiaro gli stili
            Dim StileBarcode As New Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 16, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            Dim StileCodice As New Text.Style(New Siberix.Graphics.Font("Arial", 40, FontStyle.Bold), Brushes.Black)
            Dim StileCodiceLungo As New Text.Style(New Siberix.Graphics.Font("Arial", 50, FontStyle.Bold), Brushes.Black)
            Dim StileText As New Text.Style(New Siberix.Graphics.Font("Arial", 35, FontStyle.Bold), Brushes.Black)

            Dim Intestazione As Siberix.Report.Section.IHeader = Sezione.AddHeader()

            ' Repeat makes the header appear on each page of the section should the table run past
            ' one page; its 80 units of height hold the images placed below.
            Intestazione.Repeat = True
            Intestazione.Height = 80
            Dim ImmagineAzienda As String
            ' Both image paths are built from the common images folder for GENERIC with the file
            ' name appended; CreatePath's result is concatenated directly, so it must already end
            ' with a separator.
            ImmagineAzienda = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Percorso_Cartella_Immagini_Comune, "GENERIC", "", "", 0, "") _
                   & "LogoAzienda.png"
            ' A missing file is skipped without error, so the placard prints with whichever images
            ' exist.
            If IO.File.Exists(ImmagineAzienda) Then
                Dim Immagine As New Siberix.Graphics.Image(ImmagineAzienda)
                Dim ImmagineReport As IImage
                ' The logo sits at offset 10,10 sized 110 by 73; the certification mark at 132,20
                ' sized 51 by 43 starts 12 units right of the logo's edge at 120.
                ImmagineReport = Intestazione.AddImage(Immagine, 10, 10)
                ImmagineReport.Width = New FixedWidth(110)
                ImmagineReport.Height = New FixedHeight(73)
            End If

            Dim ImmagineGALDANEX As String
            ImmagineGALDANEX = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Percorso_Cartella_Immagini_Comune, "GENERIC", "", "", 0, "") _
                   & "HTPcertificato.png"
            If IO.File.Exists(ImmagineGALDANEX) Then
                Dim ImmagineHTPcertificato As New Siberix.Graphics.Image(ImmagineGALDANEX)
                Dim ImmagineReport As IImage
                ImmagineReport = Intestazione.AddImage(ImmagineHTPcertificato, 132, 20)
                ImmagineReport.Width = New FixedWidth(51)
                ImmagineReport.Height = New FixedHeight(43)
            End If

            Dim TabellaContenuto As ITable
            TabellaContenuto = Sezione.AddTable
            TabellaContenuto.Width = New RelativeWidth(100)
            TabellaContenuto.Height = New RelativeHeight(100)
            ' Top padding of 40 here and vertical padding of 30 per cell space the three rows down
            ' the page; the processing variant reduces both to fit a fourth row.
            TabellaContenuto.Paddings.Top = 40

            Dim R1 As IRow = TabellaContenuto.AddRow
            Dim Cella As ICell = R1.AddCell
            ' Caption cells take 38 percent of the width and value cells 62, adding to 100 in
            ' every row.
            Cella.Width = New RelativeWidth(38)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Vertical = 30
            Cella.Paddings.Left = 20
            Dim TestoIntestazione As Text.IText = Cella.AddText
            TestoIntestazione.Alignment = TextAlignment.Left
            TestoIntestazione.Style = StileCodice
            TestoIntestazione.AddContent("CODICE")

            Cella = R1.AddCell
            Cella.Width = New RelativeWidth(62)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 30
            Dim TestoContenuto As Text.IText = Cella.AddText
            ' Longer codes get the smaller font: a code over 14 characters uses the 40 point
            ' StileCodice, one of 14 or fewer the 50 point StileCodiceLungo. A 15 character code
            ' therefore prints smaller than a 14 character one.
            If (Etichetta.CodiceProdotto.Length > 14) Then
                TestoContenuto.Style = StileCodice
            Else
                TestoContenuto.Style = StileCodiceLungo
            End If
            TestoContenuto.Alignment = TextAlignment.Left
            TestoContenuto.AddContent(Etichetta.CodiceProdotto)

            Dim R2 As IRow = TabellaContenuto.AddRow
            Cella = R2.AddCell
            Cella.Width = New RelativeWidth(38)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 30
            TestoIntestazione = Cella.AddText
            TestoIntestazione.Style = StileCodice
            TestoIntestazione.Alignment = TextAlignment.Left
            ' The lot caption and value appear only when a lot header with a positive key was
            ' loaded; otherwise both cells get a single space, so the row is still laid out with
            ' non-empty content.
            If (TestataLotto.Chiave > 0) Then
                TestoIntestazione.AddContent("LOTTO")
            Else : TestoIntestazione.AddContent(" ")
            End If

            Cella = R2.AddCell
            Cella.Width = New RelativeWidth(62)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 30
            TestoContenuto = Cella.AddText
            TestoContenuto.Style = StileCodiceLungo
            TestoContenuto.Alignment = TextAlignment.Left
            If (TestataLotto.Chiave > 0) Then
                ' The internal lot number is printed, with a trailing space appended.
                TestoContenuto.AddContent(TestataLotto.LottoInterno & " ")
            Else : TestoContenuto.AddContent(" ")
            End If

            Dim R3 As IRow = TabellaContenuto.AddRow
            Cella = R3.AddCell
            Cella.Width = New RelativeWidth(38)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 30
            TestoIntestazione = Cella.AddText
            TestoIntestazione.Style = StileCodice
            TestoIntestazione.Alignment = TextAlignment.Left
            TestoIntestazione.AddContent("QUANTITA'")

            Cella = R3.AddCell
            Cella.Width = New RelativeWidth(62)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 30
            TestoContenuto = Cella.AddText
            TestoContenuto.Style = StileCodiceLungo
            TestoContenuto.Alignment = TextAlignment.Left
            ' N2 keeps two decimals with the culture's group separator, so 12.5 prints as 12.50
            ' under en-US.
            TestoContenuto.AddContent(Etichetta.Quantita.ToString("N2"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
#End Region

#Region "Stampa etichetta GALDANEX CARTELLO lavorazione"
    ''' <summary>
    ''' Builds the same A4 portrait lot placard as Stampa_GALDANEX_CARTELLO with a fourth row
    ''' captioned LAVORAZIONE. The lot lookup, header images and logging follow the same rules, and
    ''' a positive lot key without a header throws before the section is added.
    ''' </summary>
    Private Sub Stampa_GALDANEX_CARTELLOLAVORAZ(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        Try

            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto
            TestataLotto = Nothing

            If (Etichetta.ChiaveTestataLotto > 0) Then
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                If (TestataLotto.Chiave <= 0) Then Throw New Exception("er_TestataLotto")
            End If

            Dim Sezione As ISection = Report.AddSection()
            Sezione.PageSize = Siberix.Report.PageSizes.A4
            Sezione.PageOrientation = PageOrientation.Portrait

            'dichiaro gli stili
            Dim StileBarcode As New Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 16, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            Dim StileCodice As New Text.Style(New Siberix.Graphics.Font("Arial", 40, FontStyle.Bold), Brushes.Black)
            Dim StileCodiceLungo As New Text.Style(New Siberix.Graphics.Font("Arial", 50, FontStyle.Bold), Brushes.Black)

            Dim Intestazione As Siberix.Report.Section.IHeader = Sezione.AddHeader()

            Intestazione.Repeat = True
            Intestazione.Height = 80
            Dim ImmagineAzienda As String
            ImmagineAzienda = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Percorso_Cartella_Immagini_Comune, "GENERIC", "", "", 0, "") _
                   & "LogoAzienda.png"
            If IO.File.Exists(ImmagineAzienda) Then
                Dim Immagine As New Siberix.Graphics.Image(ImmagineAzienda)
                Dim ImmagineReport As IImage
                ImmagineReport = Intestazione.AddImage(Immagine, 10, 10)
                ImmagineReport.Width = New FixedWidth(110)
                ImmagineReport.Height = New FixedHeight(73)
            End If

            Dim ImmagineGALDANEX As String
            ImmagineGALDANEX = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Percorso_Cartella_Immagini_Comune, "GENERIC", "", "", 0, "") _
                   & "HTPcertificato.png"
            If IO.File.Exists(ImmagineGALDANEX) Then
                Dim ImmagineHTPcertificato As New Siberix.Graphics.Image(ImmagineGALDANEX)
                Dim ImmagineReport As IImage
                ImmagineReport = Intestazione.AddImage(ImmagineHTPcertificato, 132, 20)
                ImmagineReport.Width = New FixedWidth(51)
                ImmagineReport.Height = New FixedHeight(43)
            End If

            Dim TabellaContenuto As ITable
            TabellaContenuto = Sezione.AddTable
            TabellaContenuto.Width = New RelativeWidth(100)
            TabellaContenuto.Height = New RelativeHeight(100)
            ' Top padding 30 and vertical cell padding 20, instead of 40 and 30, leave room on the
            ' page for the extra fourth row.
            TabellaContenuto.Paddings.Top = 30

            Dim R1 As IRow = TabellaContenuto.AddRow
            Dim Cella As ICell = R1.AddCell
            Cella.Width = New RelativeWidth(38)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Vertical = 20
            Cella.Paddings.Left = 20
            Dim TestoIntestazione As Text.IText = Cella.AddText
            TestoIntestazione.Style = StileCodice
            TestoIntestazione.Alignment = TextAlignment.Left
            TestoIntestazione.AddContent("CODICE")

            Cella = R1.AddCell
            Cella.Width = New RelativeWidth(62)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 20
            Dim TestoContenuto As Text.IText = Cella.AddText
            ' Same length rule as the plain placard: a code over 14 characters prints at 40 point,
            ' otherwise at 50.
            If (Etichetta.CodiceProdotto.Length > 14) Then
                TestoContenuto.Style = StileCodice
            Else
                TestoContenuto.Style = StileCodiceLungo
            End If

            TestoContenuto.Alignment = TextAlignment.Left
            ' Unlike the plain placard, the code value here gets a trailing space appended.
            TestoContenuto.AddContent(Etichetta.CodiceProdotto & " ")

            Dim R2 As IRow = TabellaContenuto.AddRow
            Cella = R2.AddCell
            Cella.Width = New RelativeWidth(38)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 20
            TestoIntestazione = Cella.AddText
            TestoIntestazione.Style = StileCodice
            TestoIntestazione.Alignment = TextAlignment.Left
            ' The lot caption and value print only for a loaded lot with a positive key, and
            ' single spaces otherwise.
            If (TestataLotto.Chiave > 0) Then
                TestoIntestazione.AddContent("LOTTO")
            Else : TestoIntestazione.AddContent(" ")
            End If

            Cella = R2.AddCell
            Cella.Width = New RelativeWidth(62)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 20
            TestoContenuto = Cella.AddText
            TestoContenuto.Style = StileCodiceLungo
            TestoContenuto.Alignment = TextAlignment.Left
            If (TestataLotto.Chiave > 0) Then
                TestoContenuto.AddContent(TestataLotto.LottoInterno & " ")
            Else : TestoContenuto.AddContent(" ")
            End If

            Dim R3 As IRow = TabellaContenuto.AddRow
            Cella = R3.AddCell
            Cella.Width = New RelativeWidth(38)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 20
            TestoIntestazione = Cella.AddText
            TestoIntestazione.Style = StileCodice
            TestoIntestazione.Alignment = TextAlignment.Left
            TestoIntestazione.AddContent("QUANTITA'")

            Cella = R3.AddCell
            Cella.Width = New RelativeWidth(62)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 20
            TestoContenuto = Cella.AddText
            TestoContenuto.Style = StileCodiceLungo
            TestoContenuto.Alignment = TextAlignment.Left
            ' Quantity is formatted with two decimals, as on the plain placard.
            TestoContenuto.AddContent(Etichetta.Quantita.ToString("N2"))

            Dim R4 As IRow = TabellaContenuto.AddRow
            Cella = R4.AddCell
            Cella.Width = New RelativeWidth(38)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 20
            TestoIntestazione = Cella.AddText
            TestoIntestazione.Style = StileCodice
            TestoIntestazione.Alignment = TextAlignment.Left
            ' The LAVORAZIONE value cell receives empty content, so the printed row shows only the
            ' caption with blank space beside it.
            TestoIntestazione.AddContent("LAVORAZIONE")

            Cella = R4.AddCell
            Cella.Width = New RelativeWidth(62)
            Cella.Alignment.Vertical = Alignment.Top
            Cella.Alignment.Horizontal = Alignment.Left
            Cella.Paddings.Left = 20
            Cella.Paddings.Vertical = 20
            TestoContenuto = Cella.AddText
            TestoContenuto.Style = StileCodiceLungo
            TestoContenuto.Alignment = TextAlignment.Left
            TestoContenuto.AddContent("")

        Catch ex As Exception
            ' Logged and rethrown like the other two routines.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

#End Region

End Class
