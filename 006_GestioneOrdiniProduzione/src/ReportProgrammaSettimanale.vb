' Builds a weekly production-schedule report for one or more plants, either as a landscape A4 PDF
' with the Siberix report library or as an XLSX workbook with EPPlus (OfficeOpenXml). Both public
' entry points open their own ODBC connection from the login's company connection string, take the
' week from Utility.FirstDayOfWeek of the chosen day and write the file into the temp folder under
' a name built from the plant codes and that day. They return the path passed through
' Utility.CryptData, or an empty string after logging an exception. The PDF path draws a repeated
' header and footer, then one table: a column header, then for each of the seven days a day
' banner, one row per programme line and a daily total, then weekly totals overall and per
' production line. The XLSX path writes a title row, one row per programme line of the whole week
' and a closing totals row, sharing a row counter passed ByRef so each step continues where the
' previous one stopped.
Imports System.Data.Odbc
Imports Siberix.Graphics
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports TelnoVan.Extensions

''' <summary>
''' An instance holds the login, the two helpers and the two dictionaries; each report call opens
''' and closes its own connection, so nothing database-related is kept between calls.
''' </summary>
Public Class ReportProgrammaSettimanale

	''' <summary>
	''' Supplies the company connection string, the user name passed to every error log and the root
	''' path.
	''' </summary>
	Private Login As TelnoVan.TelnoVan.StrutturaLogin
	Private Utility As TelnoVan.TelnoVan
	''' <summary>
	''' Maps label keys to translated text; every lookup checks ContainsKey first and otherwise
	''' falls back to the key itself or a fixed text, so a missing entry never throws.
	''' </summary>
	Private Language As Dictionary(Of String, String)
	''' <summary>
	''' Supplies the production-programme rows for a plant list and a date range, and the production
	''' order behind each programme line.
	''' </summary>
	Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
	''' <summary>
	''' Read only by GeneraXLS_Stile, for the NUMERODECIMALIQUANTITA setting that sets the decimal
	''' places of quantity cells.
	''' </summary>
	Private ListaParametri As Dictionary(Of String, String)

	''' <summary>
	''' Both helpers are built from the same login, so the schedule and order lookups use the same
	''' company data as the connection opened by each report method.
	''' </summary>
	Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaParametriValue As Dictionary(Of String, String))
		Login = LoginValue
		Utility = New TelnoVan.TelnoVan(Login)
		Language = LanguageValue
		FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
		ListaParametri = ListaParametriValue
	End Sub

	''' <summary>
	''' Returns the encrypted path of the published PDF, or an empty string when this method itself
	''' throws. The section builders catch and log their own exceptions, so a failure inside one of
	''' them does not stop Publish and the PDF is returned without that part.
	''' </summary>
	Public Function GeneraReportPDF(ByVal GiornoSel As Date, ByVal ImpiantiSel As List(Of String)) As String
		Dim DBData As New Data.Odbc.OdbcConnection

		Try
			' The connection is opened once and handed to the header and data builders; it has to
			' stay open until GeneraReportPDF_Dati returns, because every day and every programme
			' line queries it.
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' The name joins the plant codes with underscores and appends the selected day as
			' yyyyMMdd, so the same plants and day always target the same file name. A Nothing
			' plant list makes String.Join throw, which lands in the Catch below and yields an
			' empty string.
			Dim NomeFile As String = "ProgSet_" & String.Join("_", ImpiantiSel) & "_" & GiornoSel.ToString("yyyyMMdd") & ".pdf"
			Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & NomeFile

			Dim DocumentoPDF As New Siberix.Report.Report
			Dim Sezione As ISection = DocumentoPDF.AddSection()
			Sezione.PageSize = PageSizes.A4
			Sezione.PageOrientation = PageOrientation.Landscape

			' Header and footer are attached to the section before the data container; the header
			' needs the open connection to look up the description of a single plant.
			GeneraReportPDF_Header(Sezione, DBData, GiornoSel, ImpiantiSel)
			GeneraReportPDF_Footer(Sezione)
			' The main table is placed inside this container rather than directly in the section;
			' GeneraReportPDF_Dati adds it.
			Dim Container As IContainer = Sezione.AddContainer("ContainerDati")
			GeneraReportPDF_Dati(DBData, Container, GiornoSel, ImpiantiSel)

			' Publishing happens only after every builder has returned, so all rows, totals and
			' the divider are already in the report model.
			DocumentoPDF.Publish(PathFile, FileFormat.PDF)

			' Closing here before encrypting the path releases the connection on the success path;
			' the Finally block covers the exception path.
			DBData.Close()
			Return Utility.CryptData(PathFile)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return ""
		Finally
			' Runs on success and failure alike; after the explicit Close above the state is
			' already Closed, so this only acts when an exception was thrown after Open.
			If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
		End Try

	End Function

#Region "Report PDF"

	''' <summary>
	''' Draws the page header: an optional logo and a bold title with the week number from
	''' Utility.WeekOfYear and the selected plants. Any exception is logged here and the section
	''' keeps whatever header parts were added before it.
	''' </summary>
	Private Sub GeneraReportPDF_Header(ByRef Section As ISection, ByRef DBData As OdbcConnection, ByVal GiornoSel As Date, ByVal ImpiantiSel As List(Of String))
		Try
			Dim StileTitolo As New Text.Style(New Siberix.Graphics.Font("Arial", 18, FontStyle.Bold), Brushes.Black)

			Dim Header As IHeader = Section.AddHeader
			' The logo is optional; when the file is not in the images folder the header has only
			' the title.
			Dim PathFileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Images, "GENERIC", "", "", 0, "") & "LogoVelvoro.jpg"
			If System.IO.File.Exists(PathFileLogo) Then
				Dim Img As System.Drawing.Image = System.Drawing.Image.FromFile(PathFileLogo)

				' The source image is stretched into a fixed 105 x 70 bitmap whatever its own
				' proportions, using high-quality bicubic interpolation and pixel offset so the
				' downscaled logo stays smooth.
				Dim ImgResized As System.Drawing.Image = New System.Drawing.Bitmap(105, 70)
				Dim gr_dest As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(ImgResized)
				gr_dest.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
				gr_dest.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
				gr_dest.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
				Dim Rettangolo As New System.Drawing.Rectangle(0, 0, 105, 70)
				gr_dest.DrawImage(Img, Rettangolo)
				' The GDI+ graphics and the source image are released once drawn; only the resized
				' bitmap is passed on to Siberix.
				gr_dest.Dispose()
				Img.Dispose()

				Dim ImageBike As New Siberix.Graphics.Image(ImgResized)
				' Flate compression is set on the embedded image before it is added at position
				' 10, 10 of the header.
				ImageBike.Preferences.Compressor = New Siberix.Graphics.Image.Compressors.FlateCompressor
				Header.AddImage(ImageBike, 10, 10)
			End If

			'Table: Descrizione documento
			Dim TableDescrizione As ITable = Header.AddTable(150, 20)
			' The title table starts at x 150, to the right of the 105-wide logo placed at x 10,
			' and its width is sized automatically.
			TableDescrizione.Width = New AutoWidth
			TableDescrizione.Spacings.All = 0
			Dim RowDescrizione As IRow = TableDescrizione.AddRow
			Dim CellDescrizione As ICell = RowDescrizione.AddCell
			CellDescrizione.Width = New RelativeWidth(100)
			CellDescrizione.Paddings.Vertical = 1
			CellDescrizione.Paddings.Horizontal = 0
			CellDescrizione.Alignment.Vertical = Alignment.Bottom
			Dim MyText As IText = CellDescrizione.AddText
			MyText.Alignment.Horizontal = Alignment.Left
			MyText.Style = StileTitolo
			' With exactly one plant the title adds its description read from an_prz_impianti
			' (CODICE to DESCRIZIONE); concatenating an empty string turns a missing description
			' into empty text. With no plants or several plants only the codes are listed,
			' comma-separated, on a second line.
			If ImpiantiSel.Count = 1 Then
				MyText.AddContent("Programma della settimana " & Utility.WeekOfYear(GiornoSel) & " impianto " & ImpiantiSel(0) & " - " & (Utility.GetCodeValue(DBData, "an_prz_impianti", ImpiantiSel(0), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
			Else
				MyText.AddContent("Programma della settimana " & Utility.WeekOfYear(GiornoSel) & " impianti:" & Environment.NewLine & String.Join(", ", ImpiantiSel))
			End If
			' Repeat makes the header appear on every page of the section, so the title and logo
			' head each page of a long table.
			Header.Repeat = True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Sets the section's page numbering and a repeated footer showing when the PDF was printed;
	''' failures are logged and leave the section without them.
	''' </summary>
	Private Sub GeneraReportPDF_Footer(ByRef Section As ISection)
		Try
			Dim StileData As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

			'NumerazionePagine setting
			Dim Numerazione As New PageNumbering
			Numerazione.Template = "Pagina {0} di {2}"
			Numerazione.Style = StileData
			' The vertical offset of 13 equals the footer height set below.
			Numerazione.OffsetY = 13
			Numerazione.Continue = False
			Numerazione.SkipFirst = False
			Section.PageNumbering = Numerazione

			'Aggiungo Data e ora di stampa.
			Dim FooterData As IFooter = Section.AddFooter
			' Repeat puts the print date on every page, like the header.
			FooterData.Repeat = True
			FooterData.Height = 13
			Dim DataOra As IText = FooterData.AddText(15, 0)
			DataOra.Style = StileData
			DataOra.Alignment = TextAlignment.Left
			' The date and time come from the clock at build time, formatted dd/MM/yyyy and HH:mm,
			' not from the selected day.
			DataOra.AddContent("Stampato il " & Date.Now.ToString("dd/MM/yyyy") & " alle " & Date.Now.ToString("HH:mm"))
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Fills the main table and computes every total. Daily sums are reset for each day and then
	''' added into the weekly sums, while GruppoLinee collects planned quantity per production line
	''' over the whole week. Rows are appended in a fixed order: column header, then per day its
	''' banner, detail rows and daily total, then the weekly rows and the divider. An exception here
	''' is logged and leaves the rows already added.
	''' </summary>
	Private Sub GeneraReportPDF_Dati(ByRef DBData As OdbcConnection, ByVal Container As IContainer, ByVal GiornoSel As Date, ByVal ImpiantiSel As List(Of String))
		Try
			Dim Stile As Text.Style = New Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

			Dim TablePrincipale As ITable = Container.AddTable()
			TablePrincipale.Spacings.Top = 70
			TablePrincipale.Spacings.Bottom = 20
			TablePrincipale.Spacings.Horizontal = 20

			' The column header must be the first row, because the rows that follow repeat its
			' twelve widths.
			GeneraReportPDF_Dati_Header(TablePrincipale)

			' Key is the production line code, value the running sum of planned Quantita for that
			' line over the seven days; programme lines with an empty or blank line code are left
			' out.
			Dim GruppoLinee As New Hashtable
			Dim TotQuantita As Decimal = 0
			Dim TotQuantitaProd As Decimal = 0
			Dim TotQuantitaScarti As Decimal = 0
			Dim TotQuantitaVersata As Decimal = 0
			' The loop covers seven days starting at Utility.FirstDayOfWeek of the chosen day, so
			' any day of a given week produces the same report.
			Dim PrimoGiornoSett As Date = Utility.FirstDayOfWeek(GiornoSel)
			For ciclo As Integer = 0 To 6
				Dim GiornoProg As Date = PrimoGiornoSett.AddDays(ciclo)

				Dim ListaProgrammaProd As New List(Of PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione)
				' Schedules are fetched one day at a time with the same start and end date, giving
				' seven queries per report. With no plants selected the list stays empty, yet the
				' day banner and a blank total row are still drawn.
				If ImpiantiSel.Count > 0 Then
					ListaProgrammaProd = FunzioniOrdiniProduzione.RecuperaProgrammadiProduzioneDaImpiantiDate(DBData, ImpiantiSel, GiornoProg, GiornoProg)
				End If
				GeneraReportPDF_Dati_Giorno(TablePrincipale, GiornoProg)

				Dim TotQuantitaGiorno As Decimal = 0
				Dim TotQuantitaProdGiorno As Decimal = 0
				Dim TotQuantitaScartiGiorno As Decimal = 0
				Dim TotQuantitaVersataGiorno As Decimal = 0

				Dim ContaRiga As Integer = 0
				' Each programme line first feeds its four quantities into the daily sums and only
				' then draws its detail row; if GeneraReportPDF_Dati_Fasi fails for a line, that
				' line still counts in the daily, weekly and per-line totals.
				For Each RigaProgrammaProd In ListaProgrammaProd
					TotQuantitaGiorno += RigaProgrammaProd.Quantita
					TotQuantitaProdGiorno += RigaProgrammaProd.QuantitaProdotta
					TotQuantitaScartiGiorno += RigaProgrammaProd.QuantitaScarti
					TotQuantitaVersataGiorno += RigaProgrammaProd.QuantitaVersata

					' If(..., "") turns a Nothing line code into an empty string before Trim, so
					' Nothing and blank codes are treated the same and skipped.
					If If(RigaProgrammaProd.LineaProduzione, "").Trim <> "" Then
						' Example: line L1 with 100 planned on Monday and 50 on Wednesday ends as
						' L1 = 150; the first occurrence adds the key, later ones add to it. The
						' key is the untrimmed code, so codes that differ only by spaces form
						' separate groups.
						If GruppoLinee.ContainsKey(RigaProgrammaProd.LineaProduzione) Then
							GruppoLinee(RigaProgrammaProd.LineaProduzione) += RigaProgrammaProd.Quantita
						Else
							GruppoLinee.Add(RigaProgrammaProd.LineaProduzione, RigaProgrammaProd.Quantita)
						End If
					End If

					GeneraReportPDF_Dati_Fasi(TablePrincipale, DBData, GiornoProg, RigaProgrammaProd)

					ContaRiga += 1
				Next

				' Daily sums are added to the weekly sums only after the day's loop, so each
				' weekly figure equals the sum of the seven daily total rows.
				TotQuantita += TotQuantitaGiorno
				TotQuantitaProd += TotQuantitaProdGiorno
				TotQuantitaScarti += TotQuantitaScartiGiorno
				TotQuantitaVersata += TotQuantitaVersataGiorno

				' An empty day passes zeros, which the total row prints as blank cells because it
				' writes only values above zero.
				If ListaProgrammaProd.Count = 0 Then
					GeneraReportPDF_Dati_Totali(TablePrincipale, 0, 0, 0, 0)
				Else
					GeneraReportPDF_Dati_Totali(TablePrincipale, TotQuantitaGiorno, TotQuantitaProdGiorno, TotQuantitaScartiGiorno, TotQuantitaVersataGiorno)
				End If
			Next

			' Styles for the weekly section: the label row reuses the beige banner look of the day
			' rows, the figures the brown style of the daily totals.
			Dim Sfondo As New SolidColorBrush(New Color(Drawing.Color.Beige))
			Dim StileColTot As Text.Style = New Text.Style(New Siberix.Graphics.Font("Arial", 10, FontStyle.Bold), Brushes.Navy)
			Dim StileTotTotali As Text.Style = New Text.Style(New Siberix.Graphics.Font("Arial", 9), Brushes.Brown)

			' First weekly row: a single full-width cell with bordered top and bottom holding the
			' localized week label.
			Dim TotaleRow1 As IRow = TablePrincipale.AddRow
			Dim TotaleCell1 As ICell = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(100)
			TotaleCell1.Borders.Horizontal = New Border(Pens.Black)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 5
			TotaleCell1.Background.Brush = Sfondo
			Dim MyText As IText = TotaleCell1.AddText
			MyText.Style = StileColTot
			MyText.Alignment = TextAlignment.Left
			Dim Testo As String = ""
			If Language.ContainsKey("settimana") Then
				Testo &= Language("settimana")
			Else
				Testo &= "settimana"
			End If
			MyText.AddContent(Testo)

			' Second weekly row repeats the twelve widths of the column header (37, 8, 8, 5, 4,
			' 13, 6, 6, 6, 6, 4, 2), so its four totals sit under the planned, produced, scrap and
			' delivered columns and the other cells are blank spacers.
			Dim TotaleRow2 As IRow = TablePrincipale.AddRow
			Dim TotaleCell2 As ICell = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(37)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Borders.Left = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			MyText.AddContent(" Totale Settimanale (Generale)")

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(8)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(8)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(5)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(4)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(13)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(6)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			' Each weekly total is printed with N0, using the current culture's thousands
			' separator and rounding to whole units, only when positive; a zero or negative sum
			' leaves the cell blank.
			If TotQuantita > 0 Then
				MyText.AddContent(TotQuantita.ToString("N0"))
			Else
				MyText.AddContent(" ")
			End If

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(6)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			If TotQuantitaProd > 0 Then
				MyText.AddContent(TotQuantitaProd.ToString("N0"))
			Else
				MyText.AddContent(" ")
			End If

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(6)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			If TotQuantitaScarti > 0 Then
				MyText.AddContent(TotQuantitaScarti.ToString("N0"))
			Else
				MyText.AddContent(" ")
			End If

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(6)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			If TotQuantitaVersata > 0 Then
				MyText.AddContent(TotQuantitaVersata.ToString("N0"))
			Else
				MyText.AddContent(" ")
			End If

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(4)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell2 = TotaleRow2.AddCell
			TotaleCell2.Width = New RelativeWidth(2)
			TotaleCell2.Borders.Bottom = New Border(Pens.Black)
			TotaleCell2.Borders.Right = New Border(Pens.Black)
			TotaleCell2.Alignment.Vertical = Alignment.Center
			TotaleCell2.Paddings.Vertical = 1
			TotaleCell2.Paddings.Horizontal = 2
			MyText = TotaleCell2.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			' One more row per production line found during the week. Hashtable order is not
			' sorted, but its Keys and Values enumerate in matching order, so the same index pairs
			' each line code with its own sum.
			For IndiceLinea As Integer = 0 To GruppoLinee.Count - 1
				TotaleRow2 = TablePrincipale.AddRow
				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(37)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Borders.Left = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Right
				MyText.AddContent(" Totale Settimanale (Per Linea)")

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(8)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Center
				MyText.AddContent(" ")

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(8)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Center
				MyText.AddContent(" ")

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(5)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Center
				MyText.AddContent(" ")

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(4)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Center
				' The line code goes into the 4-wide column headed L., the same column where
				' detail rows show the line.
				MyText.AddContent(GruppoLinee.Keys.Cast(Of Object).ElementAtOrDefault(IndiceLinea).ToString)

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(13)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Center

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(6)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Right
				' The stored sum is turned into text with CStr and parsed back to Decimal before
				' N0 formatting, both with the current culture. Unlike the general totals, a line
				' whose sum is zero still prints 0 here.
				MyText.AddContent(Decimal.Parse(CStr(GruppoLinee.Values.Cast(Of Object).ElementAtOrDefault(IndiceLinea))).ToString("N0"))

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(6)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Right
				MyText.AddContent(" ")

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(6)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Right
				MyText.AddContent(" ")

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(6)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Right
				MyText.AddContent(" ")

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(4)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Center
				MyText.AddContent(" ")

				TotaleCell2 = TotaleRow2.AddCell
				TotaleCell2.Width = New RelativeWidth(2)
				TotaleCell2.Borders.Bottom = New Border(Pens.Black)
				TotaleCell2.Borders.Right = New Border(Pens.Black)
				TotaleCell2.Alignment.Vertical = Alignment.Center
				TotaleCell2.Paddings.Vertical = 1
				TotaleCell2.Paddings.Horizontal = 2
				MyText = TotaleCell2.AddText
				MyText.Style = StileTotTotali
				MyText.Alignment = TextAlignment.Center
				MyText.AddContent(" ")
			Next

			' The divider is set only after all rows are in the table.
			GeneraDocumentoPDF_Dati_Divider(TablePrincipale)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Builds the column header row: a fixed-height row with a bisque background whose twelve
	''' relative widths define the layout every later row repeats. Product, order, times and three
	''' quantity columns take translated labels; the remaining titles are fixed abbreviations.
	''' </summary>
	Private Sub GeneraReportPDF_Dati_Header(ByRef Table As Table.ITable)
		Try
			Dim Sfondo As New SolidColorBrush(New Color(Drawing.Color.Bisque))
			Dim StileTitolo As New Text.Style(New Siberix.Graphics.Font("Arial", 10, FontStyle.Bold), Brushes.Black)

			Dim TabHeader As IRow = Table.AddRow
			TabHeader.Height = New FixedHeight(20)
			'Intestazione
			Dim CellaHeader As ICell = TabHeader.AddCell
			' The product column is 37 wide here; detail and daily total rows split the same space
			' into 3 + 34.
			CellaHeader.Width = New RelativeWidth(37)
			CellaHeader.Borders.All = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			Dim MyTextHeader As IText = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			If Language.ContainsKey("prodotto") Then
				MyTextHeader.AddContent(Language("prodotto"))
			Else
				MyTextHeader.AddContent("prodotto")
			End If

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(8)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			If Language.ContainsKey("ordine") Then
				MyTextHeader.AddContent(Language("ordine"))
			Else
				MyTextHeader.AddContent("ordine")
			End If

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(8)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			MyTextHeader.AddContent("Dt.cons.ric.")

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(5)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			MyTextHeader.AddContent("Imp.")

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(4)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			MyTextHeader.AddContent("L.")

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(13)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			If Language.ContainsKey("orario") Then
				MyTextHeader.AddContent(Language("orario"))
			Else
				' Unlike the other lookups, the fallback for the orario key is the text Orari
				' rather than the key itself.
				MyTextHeader.AddContent("Orari")
			End If

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(6)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			If Language.ContainsKey("quantita") Then
				MyTextHeader.AddContent(Language("quantita"))
			Else
				MyTextHeader.AddContent("quantita")
			End If

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(6)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			If Language.ContainsKey("qprodotta") Then
				MyTextHeader.AddContent(Language("qprodotta"))
			Else
				MyTextHeader.AddContent("qprodotta")
			End If

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(6)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			If Language.ContainsKey("qscarti") Then
				MyTextHeader.AddContent(Language("qscarti"))
			Else
				MyTextHeader.AddContent("qscarti")
			End If

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(6)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			MyTextHeader.AddContent("Q. Vers.")

			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(4)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			MyTextHeader.AddContent("N. p.")

			' The last 2-wide column has no title and stays blank in every row.
			CellaHeader = TabHeader.AddCell
			CellaHeader.Width = New RelativeWidth(2)
			CellaHeader.Borders.Vertical = New Border(Pens.Black)
			CellaHeader.Borders.Right = New Border(Pens.Black)
			CellaHeader.Alignment.Vertical = Alignment.Center
			CellaHeader.Background.Brush = Sfondo
			CellaHeader.Paddings.Vertical = 1
			CellaHeader.Paddings.Horizontal = 2
			MyTextHeader = CellaHeader.AddText
			MyTextHeader.Style = StileTitolo
			MyTextHeader.Alignment = TextAlignment.Center
			MyTextHeader.AddContent(" ")
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Draws one day banner: a beige row whose first cell holds the localized weekday name followed
	''' by the date as dd/MM/yyyy. The other eleven cells are blank spacers with the header widths;
	''' only the first and last carry the left and right borders that close the row.
	''' </summary>
	Private Sub GeneraReportPDF_Dati_Giorno(ByRef Table As Table.ITable, ByVal Giorno As Date)
		Try
			Dim Sfondo As New SolidColorBrush(New Color(Drawing.Color.Beige))
			Dim StileTitolo As New Text.Style(New Siberix.Graphics.Font("Arial", 10, FontStyle.Bold), Brushes.Navy)

			Dim TabDettaglio As IRow = Table.AddRow
			'Intestazione
			Dim CellaDettaglio As ICell = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(37)
			CellaDettaglio.Borders.Left = New Border(Pens.Black)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 5
			CellaDettaglio.Background.Brush = Sfondo
			Dim MyTextDettaglio As IText = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Left
			Dim Testo As String = ""
			' DayOfWeek is a fixed enum, independent of culture, so the name comes from the
			' Language keys lunedi to domenica, or from those keys themselves when no translation
			' exists.
			Select Case Giorno.DayOfWeek
				Case DayOfWeek.Monday
					If Language.ContainsKey("lunedi") Then
						Testo &= Language("lunedi")
					Else
						Testo &= "lunedi"
					End If
				Case DayOfWeek.Tuesday
					If Language.ContainsKey("martedi") Then
						Testo &= Language("martedi")
					Else
						Testo &= "martedi"
					End If
				Case DayOfWeek.Wednesday
					If Language.ContainsKey("mercoledi") Then
						Testo &= Language("mercoledi")
					Else
						Testo &= "mercoledi"
					End If
				Case DayOfWeek.Thursday
					If Language.ContainsKey("giovedi") Then
						Testo &= Language("giovedi")
					Else
						Testo &= "giovedi"
					End If
				Case DayOfWeek.Friday
					If Language.ContainsKey("venerdi") Then
						Testo &= Language("venerdi")
					Else
						Testo &= "venerdi"
					End If
				Case DayOfWeek.Saturday
					If Language.ContainsKey("sabato") Then
						Testo &= Language("sabato")
					Else
						Testo &= "sabato"
					End If
				Case DayOfWeek.Sunday
					If Language.ContainsKey("domenica") Then
						Testo &= Language("domenica")
					Else
						Testo &= "domenica"
					End If
			End Select
			' Example: a Monday gives the Monday label, a space and the date written as
			' day/month/year with leading zeros.
			Testo &= " " & Giorno.ToString("dd/MM/yyyy")
			MyTextDettaglio.AddContent(Testo)

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(8)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(8)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(5)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(4)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(13)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(6)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(6)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(6)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(6)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(4)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")

			CellaDettaglio = TabDettaglio.AddCell
			CellaDettaglio.Width = New RelativeWidth(2)
			CellaDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellaDettaglio.Borders.Right = New Border(Pens.Black)
			CellaDettaglio.Alignment.Vertical = Alignment.Center
			CellaDettaglio.Paddings.Vertical = 1
			CellaDettaglio.Paddings.Horizontal = 2
			CellaDettaglio.Background.Brush = Sfondo
			MyTextDettaglio = CellaDettaglio.AddText
			MyTextDettaglio.Style = StileTitolo
			MyTextDettaglio.Alignment = TextAlignment.Center
			MyTextDettaglio.AddContent(" ")
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Draws one detail row for a programme line. Product, order number and requested delivery date
	''' come from the production order loaded for the line; plant, line, times, quantities and
	''' worker count come from the programme line itself.
	''' </summary>
	Private Sub GeneraReportPDF_Dati_Fasi(ByRef Table As Table.ITable, ByRef DBData As OdbcConnection, ByVal Giorno As Date, ByVal ProgrammaProd As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione)
		Try
			Dim StileData As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
			Dim StileLinee As New Text.Style(New Siberix.Graphics.Font("Arial", 7), Brushes.Black)

			' One order lookup per programme line; a key of zero or less means no order came back,
			' and the thrown exception is caught at the end of this method before the row is
			' added, so that line has no row in the PDF.
			Dim Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ProgrammaProd.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
			If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

			Dim RigaTab As IRow = Table.AddRow

			'Prodotto
			Dim CellDettaglio As ICell = RigaTab.AddCell
			' The product space is split into a 3-wide indent cell and a 34-wide text cell, so
			' detail rows appear set in under the day banner.
			CellDettaglio.Width = New RelativeWidth(3)
			CellDettaglio.Borders.Horizontal = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			Dim TextData As IText = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Left
			TextData.AddContent(" ")

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(34)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Left
			TextData.AddContent(Ordine.CodiceProdotto & " - " & Ordine.DescProd)

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(8)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Center
			' Order number in the 8-wide ordine column.
			TextData.AddContent(Ordine.NumeroOrdine)

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(8)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Center
			' The requested delivery date is held as yyyyMMdd text; it is reformatted as
			' dd/MM/yyyy only when Utility.IsDate accepts its string form, otherwise the cell
			' stays empty.
			If Utility.IsDate(CType(Ordine.DataConsegnaRichiesta, String)) Then TextData.AddContent(Date.ParseExact(CStr(Ordine.DataConsegnaRichiesta), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(5)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Center
			' Plant and line come from the programme line, so with several plants each row shows
			' which one it belongs to.
			TextData.AddContent(ProgrammaProd.Impianto)

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(4)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Center
			TextData.AddContent(ProgrammaProd.LineaProduzione)

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(13)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Left
			' Times are clipped to the day being drawn: a start on an earlier day counts as 00:00
			' and an end on a later day counts as 24 hours. Example: a line running from 22:00 to
			' 06:00 the next morning, when listed on its first day, shows 22:00 - 00:00 with a
			' 2-hour duration, because a full day prints as 00:00 under hh\:mm but still subtracts
			' as 24 hours.
			Dim OrarioInizio As TimeSpan = If(ProgrammaProd.DataInizio.Date = Giorno.Date, ProgrammaProd.DataInizio.TimeOfDay, TimeSpan.Zero)
			Dim OrarioFine As TimeSpan = If(ProgrammaProd.DataFine.Date = Giorno.Date, ProgrammaProd.DataFine.TimeOfDay, TimeSpan.FromDays(1))
			Dim Testo As String = ""
			Testo &= OrarioInizio.ToString("hh\:mm")
			Testo &= " - "
			Testo &= OrarioFine.ToString("hh\:mm")
			' The duration is end minus start of the clipped times, formatted by the
			' ToFormattedString extension from TelnoVan.Extensions.
			Dim DurataFormattata As String = (OrarioFine - OrarioInizio).ToFormattedString(True, False)
			Testo &= " (" & DurataFormattata & ")"
			TextData.AddContent(Testo)

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(6)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Right
			' Planned quantity is always printed, even when zero; the produced, scrap and
			' delivered columns below stay empty unless their value is above zero.
			TextData.AddContent(ProgrammaProd.Quantita.ToString("N0"))

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(6)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Right
			If ProgrammaProd.QuantitaProdotta > 0 Then
				TextData.AddContent(ProgrammaProd.QuantitaProdotta.ToString("N0"))
			End If

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(6)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Right
			If ProgrammaProd.QuantitaScarti > 0 Then
				TextData.AddContent(ProgrammaProd.QuantitaScarti.ToString("N0"))
			End If

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(6)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Right
			If ProgrammaProd.QuantitaVersata > 0 Then
				TextData.AddContent(ProgrammaProd.QuantitaVersata.ToString("N0"))
			End If

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(4)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			TextData = CellDettaglio.AddText
			TextData.Style = StileData
			TextData.Alignment = TextAlignment.Center
			' Worker count is printed with N0 in the 4-wide N. p. column.
			TextData.AddContent(ProgrammaProd.NumeroOperai.ToString("N0"))

			CellDettaglio = RigaTab.AddCell
			CellDettaglio.Width = New RelativeWidth(2)
			CellDettaglio.Borders.Bottom = New Border(Pens.Black)
			CellDettaglio.Borders.Right = New Border(Pens.Black)
			CellDettaglio.Alignment.Vertical = Alignment.Center
			CellDettaglio.Paddings.Vertical = 1
			CellDettaglio.Paddings.Horizontal = 2
			Dim PathImgTick As String = Login.RootPath & "\PWNET\Images\Button\tick.png"
			If System.IO.File.Exists(PathImgTick) Then
			Else
				TextData = CellDettaglio.AddText
				TextData.AddContent(" ")
			End If
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Draws the total row under a day's detail rows, using the same 3 + 34 split with a
	''' right-aligned totale label; each of the four sums appears in its quantity column only when
	''' above zero.
	''' </summary>
	Private Sub GeneraReportPDF_Dati_Totali(ByRef Table As Table.ITable, ByVal TotQuantita As Decimal, ByVal TotQuantitaProd As Decimal, ByVal TotQuantitaScarti As Decimal, ByVal TotQuantitaVersata As Decimal)
		Try
			Dim StileTotTotali As Text.Style = New Text.Style(New Siberix.Graphics.Font("Arial", 9), Brushes.Brown)

			'Totale: ROW 1
			Dim TotaleRow1 As IRow = Table.AddRow
			Dim TotaleCell1 As ICell = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(3)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Horizontal = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			Dim MyText As IText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			MyText.AddContent(" ")

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(34)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			MyText.AddContent(" totale ")

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(8)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(8)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(5)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(4)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(13)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(6)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			If TotQuantita > 0 Then
				MyText.AddContent(TotQuantita.ToString("N0"))
			Else
				MyText.AddContent(" ")
			End If

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(6)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			If TotQuantitaProd > 0 Then
				MyText.AddContent(TotQuantitaProd.ToString("N0"))
			Else
				MyText.AddContent(" ")
			End If

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(6)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			If TotQuantitaScarti > 0 Then
				MyText.AddContent(TotQuantitaScarti.ToString("N0"))
			Else
				MyText.AddContent(" ")
			End If

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(6)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Right
			If TotQuantitaVersata > 0 Then
				MyText.AddContent(TotQuantitaVersata.ToString("N0"))
			Else
				MyText.AddContent(" ")
			End If

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(4)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")

			TotaleCell1 = TotaleRow1.AddCell
			TotaleCell1.Width = New RelativeWidth(2)
			TotaleCell1.Borders.Bottom = New Border(Pens.Black)
			TotaleCell1.Borders.Right = New Border(Pens.Black)
			TotaleCell1.Alignment.Vertical = Alignment.Center
			TotaleCell1.Paddings.Vertical = 1
			TotaleCell1.Paddings.Horizontal = 2
			MyText = TotaleCell1.AddText
			MyText.Style = StileTotTotali
			MyText.Alignment = TextAlignment.Center
			MyText.AddContent(" ")
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' Configures the main table's divider: a 20-high inner row holding a nested single-cell table
	''' with a top border and the brown text announcing that the table continues on the next page.
	''' </summary>
	Private Sub GeneraDocumentoPDF_Dati_Divider(ByRef TablePrincipale As Table.ITable)
		Try
			Dim StileTestoDivider As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Brown)

			Dim Divisore As IDivider = TablePrincipale.Divider
			Divisore.Height = New FixedHeight(20)
			Divisore.Inner = True

			Dim Cella As ICell = Divisore.AddCell
			Dim Tabella As ITable = Cella.AddTable

			Tabella.Spacings.All = 0
			Dim Riga As IRow = Tabella.AddRow
			Dim CellaDivisore As ICell = Riga.AddCell
			CellaDivisore.Borders.Top = New Border(Pens.Black)
			CellaDivisore.Alignment.Vertical = Alignment.Center

			Dim TestoDivisore1 As IText = CellaDivisore.AddText
			TestoDivisore1.Style = StileTestoDivider
			TestoDivisore1.Alignment = TextAlignment.Center
			TestoDivisore1.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

#End Region

#Region "Report XLS"

	''' <summary>
	''' Accumulator for the XLSX totals row. Being a class, the single instance passed ByVal to
	''' GeneraXLS_Body is the same object later read by GeneraXLS_BodyTotale, so the body's
	''' additions reach the totals row.
	''' </summary>
	Private Class Totali
		Public Quantita As Decimal
		Public QuantitaProd As Decimal
		Public QuantitaScarti As Decimal
		Public QuantitaVersata As Decimal
	End Class

	''' <summary>
	''' Returns the encrypted path of the XLSX, or an empty string after logging. Unlike the PDF
	''' builders, the XLSX helpers catch nothing themselves, so a failure in any of them abandons
	''' the whole workbook.
	''' </summary>
	Public Function GeneraReportXLS(ByVal GiornoSel As Date, ByVal ImpiantiSel As List(Of String)) As String
		Dim DBData As New Data.Odbc.OdbcConnection

		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' Same naming rule as the PDF with an .xlsx extension, so both formats for the same
			' plants and day sit side by side in the temp folder.
			Dim NomeFile As String = "ProgSet_" & String.Join("_", ImpiantiSel) & "_" & GiornoSel.ToString("yyyyMMdd") & ".xlsx"
			Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp, "GENERIC", "", "", 0, "") & NomeFile
			' A file left from an earlier run with the same name is deleted first, so the package
			' starts from an empty workbook instead of loading the old one.
			If IO.File.Exists(PathFile) Then IO.File.Delete(PathFile)

			Dim Excel As New IO.FileInfo(PathFile)
			' Using disposes the package even when an exception escapes; content reaches the file
			' only through Save at the end.
			Using Pck As New OfficeOpenXml.ExcelPackage(Excel)

				' Named styles must exist before cells refer to them through StyleName in the body
				' and totals.
				GeneraXLS_Stile(Pck.Workbook)

				' ContaRighe is the next worksheet row to write; each helper receives it ByRef and
				' advances it, so the title ends on row 1 and data start on row 2.
				Dim ContaRighe As Integer = 1
				'FOGLIO
				Dim Foglio As OfficeOpenXml.ExcelWorksheet = Pck.Workbook.Worksheets.Add(If(Language.ContainsKey("programmazioni"), Language("programmazioni"), "programmazioni"))
				'Intestazione
				GeneraXLS_Header(Foglio, ContaRighe, New String() {"datainizio", "datafine", "stato", "prodotto", "descrizione", "ordine", "dataconsrich", "impianto", "lineaprod", "turno", "quantita", "quantitaprodotta", "quantitascarti", "quantitaversata", "numpersone", "quantitadaversare"})
				'Body
				Dim TotaleTipiMaterialiGen As New Totali
				' The sixteen header keys fix the column order: GeneraXLS_Body writes its cells in
				' exactly that order and GeneraXLS_BodyTotale skips to the same positions, so
				' adding or moving a column means changing all three together.
				GeneraXLS_Body(DBData, Foglio, ContaRighe, TotaleTipiMaterialiGen, GiornoSel, ImpiantiSel)
				'Body Totale
				GeneraXLS_BodyTotale(DBData, Foglio, ContaRighe, TotaleTipiMaterialiGen)

				' AutoFit runs after the totals row is written, so column widths match the final
				' content.
				Foglio.Cells.AutoFitColumns()

				' Save writes the workbook to the FileInfo path given to the package.
				Pck.Save()
			End Using
			' The connection is closed before encrypting the path; the Finally block closes it
			' when an exception skipped this line.
			DBData.Close()
			Return Utility.CryptData(PathFile)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return ""
		Finally
			If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
		End Try
	End Function

	''' <summary>
	''' Creates the named styles used by the sheet; the decimal places for quantity cells come from
	''' the NUMERODECIMALIQUANTITA parameter.
	''' </summary>
	Private Sub GeneraXLS_Stile(ByVal Workbook As OfficeOpenXml.ExcelWorkbook)
		Dim NumeroDecimali As Integer
		' A missing, Nothing or non-numeric parameter falls back to 2 decimal places.
		If Not ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") OrElse Not Integer.TryParse(If(ListaParametri("NUMERODECIMALIQUANTITA"), ""), NumeroDecimali) Then NumeroDecimali = 2
		' Example: 3 decimals gives #,##0.000; zero or a negative count gives #,##0 with no
		' decimal part, since Repeat is reached only when the count is above zero.
		Dim PatternDecimali As String = "#,##0" & If(NumeroDecimali > 0, "." & String.Join("", Enumerable.Repeat("0", NumeroDecimali)), "")
		' The pattern is then repeated as three Excel sections for positive, negative and zero
		' values, so with 2 decimals it becomes #,##0.00;#,##0.00;- and a zero quantity displays
		' as a dash.
		PatternDecimali &= ";" & PatternDecimali & ";-"

		'Percentuale
		With Workbook.Styles.CreateNamedStyle("Percentuale").Style
			.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
			.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
			.Numberformat.Format = "0.00%"
			.Border = Nothing
		End With

		'Header
		With Workbook.Styles.CreateNamedStyle("Header").Style
			' Title cells: centered both ways, bold, with a medium bottom border separating them
			' from the data.
			.HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment.Center
			.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
			.Font.Bold = True
			.Border.Bottom.Style = OfficeOpenXml.Style.ExcelBorderStyle.Medium
		End With

		'Numero
		With Workbook.Styles.CreateNamedStyle("Numero").Style
			' Quantity cells use the configurable pattern built above.
			.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
			.Numberformat.Format = PatternDecimali
			.Border = Nothing
		End With

		'Intero
		With Workbook.Styles.CreateNamedStyle("Intero").Style
			' Whole-number format used for the worker count.
			.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Center
			.Numberformat.Format = "#,##0"
			.Border = Nothing
		End With

	End Sub

	''' <summary>
	''' Writes one title per key into the current row, translated when the key exists, styles the
	''' written span as Header, freezes the rows above the next one and advances the row counter by
	''' one.
	''' </summary>
	Private Sub GeneraXLS_Header(ByRef WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer, ByVal Dizionari As String())
		Dim ColonnaExcel As Integer = 1
		For Each Tmp As String In Dizionari
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = If(Language.ContainsKey(Tmp), Language(Tmp), Tmp)

			ColonnaExcel += 1
		Next

		' After the loop ColonnaExcel is one past the last written column, hence the minus one;
		' with 16 keys the style covers columns 1 to 16.
		WorkSheet.Cells(ContaRighe, 1, ContaRighe, ColonnaExcel - 1).StyleName = "Header"
		' Freezing at the next row keeps the title row visible while scrolling through the data.
		WorkSheet.View.FreezePanes(ContaRighe + 1, 1)

		ContaRighe += 1
	End Sub

	''' <summary>
	''' Writes one row per programme line of the whole week, fetched in a single call from the first
	''' to the seventh day rather than day by day as in the PDF, and adds each line's four
	''' quantities into Totali.
	''' </summary>
	Private Sub GeneraXLS_Body(ByRef DBData As OdbcConnection, ByVal WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer, ByVal Totali As Totali, ByVal GiornoSel As Date, ByVal ImpiantiSel As List(Of String))
		Dim PrimoGiornoSett As Date = Utility.FirstDayOfWeek(GiornoSel)
		Dim UltimoGiornoSett As Date = PrimoGiornoSett.AddDays(6)
		Dim ColonnaExcel As Integer = 1

		Dim ListaProgrammaProd As New List(Of PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione)
		' Without plants the list stays empty, no data rows are written and the totals row shows
		' zeros right under the titles.
		If ImpiantiSel IsNot Nothing AndAlso ImpiantiSel.Count > 0 Then
			ListaProgrammaProd = FunzioniOrdiniProduzione.RecuperaProgrammadiProduzioneDaImpiantiDate(DBData, ImpiantiSel, PrimoGiornoSett, UltimoGiornoSett)
		End If
		For Each RigaProgrammaProd In ListaProgrammaProd
			'QTA
			Dim Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, RigaProgrammaProd.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
			If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

			' Totals are accumulated before any cell of the row is written.
			Totali.Quantita += RigaProgrammaProd.Quantita
			Totali.QuantitaProd += RigaProgrammaProd.QuantitaProdotta
			Totali.QuantitaScarti += RigaProgrammaProd.QuantitaScarti
			Totali.QuantitaVersata += RigaProgrammaProd.QuantitaVersata

			'Data Inizio
			ColonnaExcel = 1
			' A start or end equal to Date.MinValue counts as unset and leaves the cell empty; set
			' values are written as yyyy-MM-dd HH:mm text, not as Excel dates.
			If Date.Compare(RigaProgrammaProd.DataInizio, Date.MinValue) <> 0 Then
				WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.DataInizio.ToString("yyyy-MM-dd HH:mm")
			End If
			ColonnaExcel += 1
			'Data Fine
			If Date.Compare(RigaProgrammaProd.DataFine, Date.MinValue) <> 0 Then
				WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.DataFine.ToString("yyyy-MM-dd HH:mm")
			End If
			ColonnaExcel += 1
			'Stato
			Dim Stato As String = ""
			' Seven states have their own label; every other value falls into Case Else and is
			' labeled with the annullato key.
			Select Case RigaProgrammaProd.StatoProgramma
				Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Confermato
					Stato = If(Language.ContainsKey("confermato"), Language("confermato"), "confermato")
				Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Rilasciato
					Stato = If(Language.ContainsKey("rilasciato"), Language("rilasciato"), "rilasciato")
				Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InCorso
					Stato = If(Language.ContainsKey("incorso"), Language("incorso"), "incorso")
				Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InPausa
					Stato = If(Language.ContainsKey("inpausa"), Language("inpausa"), "inpausa")
				Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InProduzione
					Stato = If(Language.ContainsKey("inproduzione"), Language("inproduzione"), "inproduzione")
				Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InFaseProduzionePrincipale
					Stato = If(Language.ContainsKey("infaseprodprincipale"), Language("infaseprodprincipale"), "infaseprodprincipale")
				Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Completato
					Stato = If(Language.ContainsKey("completato"), Language("completato"), "completato")
				Case Else 'Annullato
					Stato = If(Language.ContainsKey("annullato"), Language("annullato"), "annullato")
			End Select
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = Stato
			ColonnaExcel += 1
			'Codice
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = Ordine.CodiceProdotto
			ColonnaExcel += 1
			'Descrizione
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = Ordine.DescProd
			ColonnaExcel += 1
			'Ordine
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = Ordine.NumeroOrdine
			ColonnaExcel += 1
			'DataConsegnaRichiesta
			If Utility.IsDate(CType(Ordine.DataConsegnaRichiesta, String)) Then
				WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = Date.ParseExact(CStr(Ordine.DataConsegnaRichiesta), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
			End If
			ColonnaExcel += 1
			'Impianto
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.Impianto
			ColonnaExcel += 1
			'LineaProduzione
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.LineaProduzione
			ColonnaExcel += 1
			'Turno
			If Not String.IsNullOrEmpty(RigaProgrammaProd.Turno) Then WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = (RigaProgrammaProd.Turno & " - ") & Utility.GetCodeValue(DBData, "an_prz_turni", RigaProgrammaProd.Turno, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
			ColonnaExcel += 1
			'Quantita
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.Quantita
			WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Numero"
			ColonnaExcel += 1
			'Quantita Prodotta
			WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Numero"
			' Produced above planned is marked in dark red; example: planned 100 and produced 120.
			' Equal or lower production keeps the default color.
			If RigaProgrammaProd.QuantitaProdotta > RigaProgrammaProd.Quantita Then
				WorkSheet.Cells(ContaRighe, ColonnaExcel).Style.Font.Color.SetColor(Drawing.Color.DarkRed)
			End If
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.QuantitaProdotta
			ColonnaExcel += 1
			'Quantita Scarti
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.QuantitaScarti
			WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Numero"
			ColonnaExcel += 1
			'Versato
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.QuantitaVersata
			WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Numero"
			ColonnaExcel += 1
			'Numero persone
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.NumeroOperai
			WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Intero"
			ColonnaExcel += 1
			'Totale qt prodotta = Qt Prodotta - Qt Scarti + Q.ta recuperata - Q.ta versata
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = RigaProgrammaProd.QuantitaProdotta - RigaProgrammaProd.QuantitaScarti + RigaProgrammaProd.QuantitaRecuperata - RigaProgrammaProd.QuantitaVersata
			WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Numero"
			WorkSheet.Cells(ContaRighe, ColonnaExcel).Style.Font.Color.SetColor(Drawing.Color.DarkBlue)
			ColonnaExcel += 1

			' One worksheet row per programme line; after the loop ContaRighe points to the first
			' free row, where the totals go.
			ContaRighe += 1
		Next

	End Sub

	''' <summary>
	''' Writes the totals row on the first free row after the data, in bold under the four quantity
	''' columns; it does not advance ContaRighe.
	''' </summary>
	Private Sub GeneraXLS_BodyTotale(ByRef DBData As OdbcConnection, ByVal WorkSheet As OfficeOpenXml.ExcelWorksheet, ByRef ContaRighe As Integer, ByVal Totali As Totali)
		Dim ColonnaExcel As Integer = 1
		' The ten increments skip the text columns, leaving ColonnaExcel at 11, the
		' planned-quantity column.
		ColonnaExcel += 1 'datainizio
		ColonnaExcel += 1 'datafine
		ColonnaExcel += 1 'stato
		ColonnaExcel += 1 'prodotto
		ColonnaExcel += 1 'descrizione
		ColonnaExcel += 1 'ordine
		ColonnaExcel += 1 'dataconsrich
		ColonnaExcel += 1 'impianto
		ColonnaExcel += 1 'lineaprod
		ColonnaExcel += 1 'turno
		'Quantita
		WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = Totali.Quantita
		WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Numero"
		WorkSheet.Cells(ContaRighe, ColonnaExcel).Style.Font.Bold = True
		ColonnaExcel += 1
		'Quantita Prodotta
		WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = Totali.QuantitaProd
		WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Numero"
		WorkSheet.Cells(ContaRighe, ColonnaExcel).Style.Font.Bold = True
		ColonnaExcel += 1
		'Quantita Scarti
		WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = Totali.QuantitaScarti
		WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Numero"
		WorkSheet.Cells(ContaRighe, ColonnaExcel).Style.Font.Bold = True
		ColonnaExcel += 1
		'Versato
		WorkSheet.Cells(ContaRighe, ColonnaExcel).Value = Totali.QuantitaVersata
		WorkSheet.Cells(ContaRighe, ColonnaExcel).StyleName = "Numero"
		WorkSheet.Cells(ContaRighe, ColonnaExcel).Style.Font.Bold = True
		ColonnaExcel += 1
		' After this skip ColonnaExcel is 16, so the thin top border below spans columns 1 to 16,
		' the full table width, and separates the totals from the data.
		ColonnaExcel += 1 'Numero persone

		WorkSheet.Cells(ContaRighe, 1, ContaRighe, ColonnaExcel).Style.Border.Top.Style = OfficeOpenXml.Style.ExcelBorderStyle.Thin

	End Sub

#End Region

End Class
