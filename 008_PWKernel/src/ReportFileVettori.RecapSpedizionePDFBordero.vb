' Builds a carrier's shipment recap as an archived text file and a delivery-note list as a PDF.
' The text path filters a comma-separated list of DDT keys through ControllaPresenzaEtichette and
' sums the totals from each DDT header. It then writes a temporary ASCII file, stores it with
' FunzioniDocumentale.SalvaFile and deletes the temporary copy. The PDF path loads the shared
' Language dictionary and creates one A4 report section. It calls the footer helper first, then a
' container builder, publishes the report to a fixed path and returns that path encrypted. The
' section and container builders log and rethrow, while the footer helper only logs.
#Region " Imports "

Imports System.Data.Odbc
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Web.UI
Imports System.Drawing
Imports System.Linq

#End Region

Partial Public Class ReportFileVettori


#Region " Generazione file di testo "

	''' <summary>
	''' Returns True only when the recap has been written and archived, and CodiceDoc then holds the
	''' positive archive code. Any exception is logged and turned into False. Archiving runs on the
	''' transactions passed in, so committing is left to the caller.
	''' </summary>
	Public Function GeneraFileRecapSpedizione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ListaKddt As String, VettoreRif As String, ByRef CodiceDoc As Integer) As Boolean

		Dim fileReader As FileStream = Nothing
		Dim streamWriter As StreamWriter = Nothing
		Try
			Dim FunzioniDoc As New FunzioniDocumentale(Login)
			Dim FunzioniDDTVendita As New FunzioniDDTVendita(Login)
			Dim FunzioniParametriAggiuntivi As New FunzioniParametriAggiuntivi(Login)

			' Both values are extra parameters on the carrier's record in an_enti_pa, keyed by
			' VettoreRif. CODCLIEMITTENTE is printed in the recap header, and TIPODOCRECAP is the
			' document type given to SalvaFile.
			Dim CodClienteMittente As String = FunzioniParametriAggiuntivi.recuperaValoreParametro(DBdataRead, "an_enti_pa", FunzioniParametriAggiuntivi.keyType.codice, VettoreRif, "CODCLIEMITTENTE", 1)
			Dim TipoDOCRecap As String = FunzioniParametriAggiuntivi.recuperaValoreParametro(DBdataRead, "an_enti_pa", FunzioniParametriAggiuntivi.keyType.codice, VettoreRif, "TIPODOCRECAP", 1)

			Dim NumeroColli As Integer = 0
			Dim ListaKddtValidi As String = ""
			Dim ListaKddtAppoggio As String = ""
			Dim ListaKddtScarto As String = ""

			Dim TestataDDT As New FunzioniDDTVendita.TestataDDTVendita
			' The name changes only once a day, so a second recap for the same carrier on the same
			' day reuses this path. For example, VettoreRif "V1" gives "RecapSpedizione_V1_" plus
			' the yyyyMMdd stamp plus ".txt".
			Dim NomeFile As String = "RecapSpedizione_" & VettoreRif & "_" & Date.Now.ToString("yyyyMMdd") & ".txt"
			Dim PercorsoFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PWDesktop, "GENERIC", "", "", 0, "") & NomeFile

			Dim DocumentPropertyVett As New FunzioniDocumentale.DocumentProperty
			Dim DocumentPropertyDDts_ As New FunzioniDocumentale.DocumentProperty

			' FileMode.Create truncates an existing file of the same name. Both streams are
			' declared outside the Try so that the Catch block can close them.
			fileReader = New FileStream(PercorsoFile, IO.FileMode.Create, FileAccess.Write)
			' ASCII encoding replaces any character outside 7-bit ASCII, such as accented letters,
			' with '?'.
			streamWriter = New StreamWriter(fileReader, Encoding.ASCII)

			Dim TotaleColli As Decimal = 0
			Dim TotalePallet As Decimal = 0
			Dim TotalePesoNetto As Decimal = 0
			Dim TotalePesoLordo As Decimal = 0
			Dim TotalePesoPallet As Decimal = 0
			Dim TotaleVolume As Decimal = 0


			Dim ListaNumeroDDT As String = ""

			' A list like "12,,15," yields empty items, which the check below skips. A non-numeric
			' item such as "12a" makes Integer.Parse throw, and the whole recap then returns
			' False.
			Dim ListaKddt_Split() As String = ListaKddt.Trim.Split(",")
			For Each kddt As String In ListaKddt_Split
				If (kddt & "").Trim <> "" AndAlso Integer.Parse((kddt & "").Trim) > 0 Then
					' Only the label check is requested here, with no phone or e-mail check. A DDT
					' that fails is dropped silently and left out of every total.
					If ControllaPresenzaEtichette(DBdataRead, kddt, False, False, True) Then
						ListaKddtValidi += (kddt & "").Trim & ","
					End If
				End If
			Next

			' Strips the trailing separator, so "12,15," becomes "12,15". If no DDT passed, the
			' list is empty and Split returns one empty item. CInt on that item throws, and the
			' method logs and returns False.
			If (ListaKddtValidi & "").Trim.EndsWith(",") Then ListaKddtValidi = (ListaKddtValidi & "").Trim.TrimEnd(",")
			Dim ListaKddtValidi_Split() As String = ListaKddtValidi.Trim.Split(",")
			For Each kddt As String In ListaKddtValidi_Split
				' A header with Chiave 0 is treated as not found. The whole recap then fails
				' rather than skipping that DDT.
				TestataDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBdataRead, CInt(kddt))
				If Not TestataDDT.Chiave > 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & kddt)

				TotalePesoLordo += TestataDDT.PesoLordo
				TotalePesoNetto += TestataDDT.PesoNetto
				TotalePesoPallet += TestataDDT.PesoPallet
				TotalePallet += TestataDDT.Pallet
				' Packages are converted with CInt, so any fractional value is rounded to the
				' nearest integer, with halves going to even.
				TotaleColli += CInt(TestataDDT.ColliSfusi)
				TotaleVolume += TestataDDT.TotaleVolume

				' Each number is followed by " -", so DDT numbers 101 and 102 give " 101 - 102 -".
				' The TrimEnd below removes only the final dash.
				ListaNumeroDDT &= " " & TestataDDT.NumeroDDT & " -"
			Next

			'Scrittura righe sul file
			streamWriter.WriteLine("Spedizione del " & Date.Now.ToString("dd/MM/yyyy"))
			streamWriter.WriteLine("Cod. cliente mittente: " & CodClienteMittente)
			streamWriter.WriteLine("Lista ddt: " & ListaNumeroDDT.TrimEnd("-"))
			' N2 formats with the current culture's separators and always two decimals, so 1234.5
			' prints as "1,234.50" under en-US.
			streamWriter.WriteLine("COLLI:" & TotaleColli.ToString("N2"))
			streamWriter.WriteLine("PALLET:" & TotalePallet.ToString("N2"))
			streamWriter.WriteLine("PESONETTO:" & TotalePesoNetto.ToString("N2"))
			streamWriter.WriteLine("PESOLORDO:" & TotalePesoLordo.ToString("N2"))
			streamWriter.WriteLine("PESOPALLET:" & TotalePesoPallet.ToString("N2"))
			streamWriter.WriteLine("VOLUME:" & TotaleVolume.ToString("N2"))

			' Closing flushes the buffered lines and releases the file handle. Both are needed
			' before SalvaFile reads the file and before File.Delete removes it.
			streamWriter.Close()

			' The archived title follows the pattern "RSped_" plus the carrier plus the day stamp,
			' with extension "txt" and archive path type PWArchivio. A non-positive return is
			' treated as failure.
			CodiceDoc = FunzioniDoc.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, NomeFile, PercorsoFile, 0, "", TipoDOCRecap, "RSped_" & VettoreRif & "_" & Date.Now.ToString("yyyyMMdd"), "", "", Login.Utente, 0, "txt", Date.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, VettoreRif, 0)
			If Not CodiceDoc > 0 Then Throw New Exception("er_SalvaFile")
			' The temporary file is removed only after a successful save. On any exception it
			' stays at PercorsoFile.
			File.Delete(PercorsoFile)

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			' Closing the writer also closes the stream under it. The separate stream close covers
			' a failure that happened before the writer was created.
			If streamWriter IsNot Nothing Then streamWriter.Close()
			If fileReader IsNot Nothing Then fileReader.Close()
			Return False
		End Try

	End Function

#End Region

#Region " File Bordero "

	''' <summary>
	''' Errors are logged and rethrown, so a partial section is not published.
	''' </summary>
	Private Sub GeneraDocumentoPDFBordero(ByRef Report As Siberix.Report.Report, ListaBolle As ArrayList, Note As String)
		Try
			'Aggiungo la sezione
			Dim Section As Siberix.Report.Section.ISection = Report.AddSection()
			'Imposto il tipo di pagina
			Section.PageSize = Siberix.Report.PageSizes.A4
			' This builder uses portrait A4, while the other section builder uses landscape. The
			' footer is attached before the data container is added.
			Section.PageOrientation = Siberix.Report.PageOrientation.Portrait
			'Imposto il footer
			GeneraDocumentoPDF_Footer(Section)
			'Aggiungo il container al report
			Dim container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
			'Aggiungo le informazioni
			GeneraContainerPDFBordero(container, ListaBolle, Note)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Throw
		End Try
	End Sub

	''' <summary>
	''' Each ListaBolle item must be an ArrayList with at least six entries, in this order: number,
	''' date as a yyyyMMdd string, customer, address, packages and weight. The outer table holds the
	''' logo in its repeating header. Its body rows hold the title and list, then the totals, then
	''' the notes and signature.
	''' </summary>
	Public Sub GeneraContainerPDFBordero(ByRef container As Siberix.Report.IContainer, ListaBolle As ArrayList, Note As String)
		Try
			Dim totColli As Integer = 0
			Dim totPeso As Decimal = 0

			'creo i tipi di carattere
			Dim Normal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
			' Light background for the column headings, given as RGB 235, 234, 219.
			Dim LightGray As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(235, 234, 219))

			Dim NormalTitle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Black)

			'tabella di divisione
			'inserisco l'intestazione
			Dim tableHeader As Siberix.Report.Table.ITable = container.AddTable()
			tableHeader.Paddings.Horizontal = 20
			tableHeader.Paddings.Bottom = 5
			' Repeating the outer header puts the logo at the top of every page.
			tableHeader.Header.Repeat = True
			tableHeader.Header.Spacings.Top = 10
			tableHeader.Header.Spacings.Bottom = 5
			Dim cellH As Siberix.Report.Table.ICell
			cellH = tableHeader.Header.AddCell()
			cellH.Width = New Siberix.Report.RelativeWidth(100)

			'se presente inserisco il logo
			Dim PathLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.modello, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
			' The logo is optional. If the file is missing the header cell stays empty, and
			' otherwise the image is drawn at a fixed 100 by 50.
			If File.Exists(PathLogo) Then
				Dim rLogo As New Siberix.Graphics.Image(PathLogo)
				Dim img As Siberix.Report.IImage = cellH.AddImage(rLogo)
				img.Width = New Siberix.Report.FixedWidth(100)
				img.Height = New Siberix.Report.FixedHeight(50)
			End If

			'creo una riga
			'********** Titolo ************
			Dim row As Siberix.Report.Table.IRow = tableHeader.AddRow()
			'creo una cella
			Dim cell As Siberix.Report.Table.ICell
			cell = row.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(100)
			Dim tableBorderoTitolo As Siberix.Report.Table.ITable
			tableBorderoTitolo = cell.AddTable()

			row = tableBorderoTitolo.AddRow()
			row.Height = New Siberix.Report.FixedHeight(80)
			Dim cellTitolo As Siberix.Report.Table.ICell = row.AddCell()
			Dim text As Siberix.Report.Text.IText = cellTitolo.AddText()
			text.Style = NormalTitle
			text.AddContent("Elenco bolle in invio " & Date.Now.ToString("dd/MM/yyyy"))
			'********** Titolo ************

			Dim tableHeaderBorderoHeader As Siberix.Report.Table.ITable = cell.AddTable()
			tableHeaderBorderoHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			tableHeaderBorderoHeader.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			tableHeaderBorderoHeader.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			'devo inserire l'header della tabella
			'creo una divisione
			Dim divider2 As Siberix.Report.Table.IDivider
			' The divider row carries the "continues on next page" notice, framed by borders on
			' every side.
			divider2 = tableHeaderBorderoHeader.Divider
			divider2.Height = New Siberix.Report.FixedHeight(15)
			divider2.Inner = True
			cell = divider2.AddCell
			cell.Borders = New Siberix.Report.Borders(Siberix.Graphics.Pens.Black)
			cell.Alignment.Vertical = Siberix.Report.Alignment.Center
			text = cell.AddText()
			text.Style = Normal
			text.Alignment = Siberix.Report.TextAlignment.Center
			text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

			'tabella del bordero
			Dim tableBordero As Siberix.Report.Table.ITable
			' tableBordero is only a second name for the same bordered table, so the headings and
			' data rows below are added to it.
			tableBordero = tableHeaderBorderoHeader
			tableBordero.Header.Repeat = True
			cell = tableBordero.Header.AddCell()
			' The column widths are 8, 12, 26, 46 and 8, which sum to 100. The data rows reuse the
			' same values so the columns line up.
			cell.Width = New Siberix.Report.RelativeWidth(8)
			cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Background.Brush = LightGray
			cell.Paddings.All = 5
			cell.Alignment.Vertical = Siberix.Report.Alignment.Center
			text = cell.AddText()
			text.Style = Normal
			text.AddContent("Bolla")
			text.Alignment = Siberix.Report.TextAlignment.Center

			cell = tableBordero.Header.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(12)
			cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Background.Brush = LightGray
			cell.Paddings.All = 5
			cell.Alignment.Vertical = Siberix.Report.Alignment.Center
			text = cell.AddText()
			text.Style = Normal
			text.AddContent("Data")
			text.Alignment = Siberix.Report.TextAlignment.Center

			cell = tableBordero.Header.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(26)
			cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Background.Brush = LightGray
			cell.Paddings.All = 5
			cell.Alignment.Vertical = Siberix.Report.Alignment.Center
			text = cell.AddText()
			text.Style = Normal
			text.AddContent("Cliente")
			text.Alignment = Siberix.Report.TextAlignment.Center

			cell = tableBordero.Header.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(46)
			cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Background.Brush = LightGray
			cell.Paddings.All = 5
			cell.Alignment.Vertical = Siberix.Report.Alignment.Center
			text = cell.AddText()
			text.Style = Normal
			text.AddContent("Indirizzo")
			text.Alignment = Siberix.Report.TextAlignment.Center

			cell = tableBordero.Header.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(8)
			cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Background.Brush = LightGray
			cell.Paddings.All = 5
			cell.Alignment.Vertical = Siberix.Report.Alignment.Center
			text = cell.AddText()
			text.Style = Normal
			text.AddContent("N.Colli")
			text.Alignment = Siberix.Report.TextAlignment.Center

			For Each riga As ArrayList In ListaBolle
				row = tableBordero.AddRow()

				cell = row.AddCell()
				cell.Width = New Siberix.Report.RelativeWidth(8)
				cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Paddings.All = 2
				cell.Alignment.Vertical = Siberix.Report.Alignment.Top
				text = cell.AddText()
				text.Style = Normal
				text.Alignment.Horizontal = Siberix.Report.Alignment.Left
				text.AddContent(riga(0).ToString())

				cell = row.AddCell()
				cell.Width = New Siberix.Report.RelativeWidth(12)
				cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Paddings.All = 2
				cell.Alignment.Vertical = Siberix.Report.Alignment.Top
				text = cell.AddText()
				text.Style = Normal
				text.Alignment.Horizontal = Siberix.Report.Alignment.Left

				Dim Formato As String = "yyyyMMdd"
				' The date must match yyyyMMdd exactly, or ParseExact throws a FormatException.
				' That exception is logged and rethrown, which aborts the report.
				Dim DataValore As DateTime = DateTime.ParseExact(CStr(riga(1)), Formato, New System.Globalization.DateTimeFormatInfo)
				Dim DataSwap As String = DataValore.ToString("dd/MM/yyyy")

				text.AddContent(DataSwap)


				cell = row.AddCell()
				cell.Width = New Siberix.Report.RelativeWidth(26)
				cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Paddings.All = 2
				cell.Alignment.Vertical = Siberix.Report.Alignment.Top
				text = cell.AddText()
				text.Style = Normal
				text.Alignment.Horizontal = Siberix.Report.Alignment.Left
				text.AddContent(riga(2).ToString())

				cell = row.AddCell()
				cell.Width = New Siberix.Report.RelativeWidth(46)
				cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Paddings.All = 2
				cell.Alignment.Vertical = Siberix.Report.Alignment.Top
				text = cell.AddText()
				text.Style = Normal
				text.Alignment.Horizontal = Siberix.Report.Alignment.Left
				text.AddContent(riga(3).ToString())

				cell = row.AddCell()
				cell.Width = New Siberix.Report.RelativeWidth(8)
				cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				cell.Paddings.All = 2
				cell.Alignment.Vertical = Siberix.Report.Alignment.Top
				text = cell.AddText()
				text.Style = Normal
				text.Alignment.Horizontal = Siberix.Report.Alignment.Left
				text.AddContent(riga(4).ToString())

				' Entries 4 and 5 are Objects added through implicit conversion. A value that
				' cannot be converted throws, and a fractional package count is rounded into the
				' Integer total.
				totColli += riga(4)
				totPeso += riga(5)
			Next

			'tabella di separazione
			row = tableHeader.AddRow()
			cell = row.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(100)

			Dim tableNumerico As Siberix.Report.Table.ITable
			tableNumerico = cell.AddTable()
			tableNumerico.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

			row = tableNumerico.AddRow()
			cell = row.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(100)
			cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Paddings.All = 2
			cell.Alignment.Vertical = Siberix.Report.Alignment.Top
			text = cell.AddText()
			text.Style = Normal
			text.Alignment.Horizontal = Siberix.Report.Alignment.Left
			text.AddContent("Numero colli : " & totColli)

			row = tableNumerico.AddRow()
			cell = row.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(100)
			cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
			cell.Paddings.All = 2
			cell.Alignment.Vertical = Siberix.Report.Alignment.Top
			text = cell.AddText()
			text.Style = Normal
			text.Alignment.Horizontal = Siberix.Report.Alignment.Left
			' "N" uses the current culture with two decimals, so a total weight of 1234.5 prints
			' as "1,234.50 KG" under en-US.
			text.AddContent("Peso della spedizione : " & totPeso.ToString("N") & " KG")

			row = tableHeader.AddRow()
			cell = row.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(100)

			Dim tableNoteData As Siberix.Report.Table.ITable
			tableNoteData = cell.AddTable()

			row = tableNoteData.AddRow()
			cell = row.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(100)
			cell.Paddings.All = 2
			cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
			text = cell.AddText()
			text.Style = Normal
			text.Alignment.Horizontal = Siberix.Report.Alignment.Left
			' The notes text is placed as given, so an empty Note leaves a blank row.
			text.AddContent(Note)

			row = tableNoteData.AddRow()
			cell = row.AddCell()
			' Two half-width cells of fixed height 30 sit side by side, bottom-aligned. The pickup
			' date goes on the left and the signature label on the right.
			cell.Width = New Siberix.Report.RelativeWidth(50)
			cell.Height = New Siberix.Report.FixedHeight(30)
			cell.Paddings.All = 2
			cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
			text = cell.AddText()
			text.Style = Normal
			text.Alignment.Horizontal = Siberix.Report.Alignment.Left
			text.AddContent("Data Ritiro merce : " & Date.Now.ToString("dd/MM/yyyy"))

			cell = row.AddCell()
			cell.Width = New Siberix.Report.RelativeWidth(50)
			cell.Height = New Siberix.Report.FixedHeight(30)
			cell.Paddings.All = 2
			cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
			text = cell.AddText()
			text.Style = Normal
			text.Alignment.Horizontal = Siberix.Report.Alignment.Right
			text.AddContent("Firma")
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Throw
		End Try
	End Sub

	Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
		Try
			'creo i tipi di carattere
			Dim Normal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

			'imposto la numerazione delle pagine
			Dim ImpPagine As New Siberix.Report.Section.PageNumbering
			' The report library fills the two placeholders with page numbers, and the style and
			' offset set the position of the line in the footer area.
			ImpPagine.Template = "Pagina {0} di {1}"
			ImpPagine.Style = Normal
			ImpPagine.OffsetY = 13
			ImpPagine.Continue = False
			ImpPagine.SkipFirst = False
			Section.PageNumbering = ImpPagine

			Dim footer As Siberix.Report.Section.IFooter
			footer = Section.AddFooter
			footer.Repeat = True
			' The footer height of 13 matches the page numbering OffsetY of 13 set above.
			footer.Height = 13

			Dim text As Siberix.Report.Text.IText
			' The date text is placed at offset 15, 0 inside the footer.
			text = footer.AddText(15, 0)
			text.Style = Normal
			text.Alignment = Siberix.Report.TextAlignment.Left
			' The month name comes from the Language dictionary with a two-digit key, so March
			' looks up "mese03". Language must be loaded before this runs, and
			' GeneraFileBordero_LORRENIX loads it. A missing key throws, and the footer text is
			' left out. The weekday name uses the current culture instead.
			text.AddContent(Date.Now.ToString("dddd") & ", " & Date.Now.Day & " " & Language("mese" & Date.Now.Month.ToString().PadLeft(2, "0")) & " " & Date.Now.Year)
		Catch ex As Exception
			' Nothing is rethrown here, so the calling section builder carries on. The section
			' keeps whatever page numbering and footer had been set before the failure.
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	''' <summary>
	''' La funzione serve a verificare che sulla DDT esista almeno un'etichetta per poter procedere all'invio delle informazioni sulla bolla
	''' </summary>
	Public Function ControllaPresenzaEtichette(ByRef DBdataRead As OdbcConnection, KDDT As Integer, AggTelDestinatario As Boolean, AggMailDestxAlert As Boolean, ControllaEtich As Boolean) As Boolean
		' Returns True only when every requested check passes. A failed lookup is logged and also
		' returns False, so callers cannot tell it apart from a missing label or contact.
		Try
			Dim FunzioniEtichette As New FunzioniEtichette(Login)
			Dim FunzioniDDTVendita As New FunzioniDDTVendita(Login)
			Dim FunzioniElementi As New FunzioniElementi(Login)


			Dim tipoEtich As FunzioniEtichette.TipoEtichetta = FunzioniEtichette.TipoEtichetta.Lorrenix_DDTVEN
			' One specific company group switches the label type, and every other group uses the
			' default type.
			If Login.GruppoAzienda = "TORDELIX" Then
				tipoEtich = FunzioniEtichette.TipoEtichetta.TORDELIX_DDTVen
			End If

			Dim TestataDDT As FunzioniDDTVendita.TestataDDTVendita
			TestataDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBdataRead, KDDT)
			' The header is needed even when the label check is off, because the address lookup
			' below reads it.
			If Not TestataDDT.Chiave > 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & KDDT)


			'recupero le etichette se e solo se è richiesto
			If ControllaEtich Then
				Dim ListaEtichette As ArrayList = FunzioniEtichette.RecuperaEtichette_DaRiferimento_ConTipoEtichetta(DBdataRead, FunzioniEtichette.TipoRiferimento.DDTVendita, KDDT, 0, tipoEtich, "")
				' At least one label of the chosen type, linked to this DDT as a sales-DDT
				' reference, is required.
				If Not ListaEtichette Is Nothing AndAlso Not ListaEtichette Is System.DBNull.Value AndAlso ListaEtichette.Count > 0 Then
					'almeno 1 etichetta me la posso fare
				Else
					Return False
				End If
			End If


			'controllo l'indirizzo che mi serve 
			Dim Indirizzo As New FunzioniElementi.AnagraficaIndirizzo
			' A non-empty alternate address code takes priority. Otherwise the first address of
			' the DDT's original holder is used, retrieved in default mode.
			If Not TestataDDT.IndirizzoAlternativo = "" Then
				Indirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdataRead, TestataDDT.IndirizzoAlternativo)
				If Not Indirizzo.Codice > 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & TestataDDT.IndirizzoAlternativo)
			Else
				Dim Elemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdataRead, TestataDDT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
				If (Elemento.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataDDT.IntestatarioOriginale)
				' If the holder has no addresses, Indirizzo keeps its new value with Codice not
				' above zero. The next check then throws, and the method returns False.
				If Not Elemento.Indirizzi Is Nothing AndAlso Elemento.Indirizzi.Count > 0 Then Indirizzo = Elemento.Indirizzi(0)
				If Not Indirizzo.Codice > 0 Then Throw New Exception("er_Indirizzo_" & Elemento.Codice)
			End If

			'qui dovrebbe controllare se è presente o meno il tel dell'indirizzo di destinazione della DDT
			If AggTelDestinatario Then
				' An empty or blank phone number fails the check only when the caller asks for it.
				' The recap path does not ask for it.
				If (Indirizzo.Telefono & "").Trim = "" Then
					Return False
				End If
			End If

			If AggMailDestxAlert Then
				' A blank e-mail fails the check only when the caller asks for it.
				If (Indirizzo.EMail & "").Trim = "" Then
					Return False
				End If
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Returns the encrypted path of the published PDF, or an empty string if anything fails. The
	''' file name is fixed, so each call overwrites the previous ElencoBolle.pdf in the same folder.
	''' </summary>
	Public Function GeneraFileBordero_LORRENIX(ListaBolle As ArrayList, Note As String, IndirizzoDictionary As String, RigheLibere As ArrayList) As String
		Try
			' The Italian dictionary at the given location is stored in the shared Language
			' member. The footer helper reads it, so this load must happen before the layout is
			' built.
			Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
			Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PWDesktop, "GENERIC", "", "", 0, "") & "ElencoBolle.pdf"

			Dim Report As New Siberix.Report.Report()

			GeneraDocumentoPDFBordero_LORRENIX(Report, ListaBolle, Note, RigheLibere)

			' Publish must come after the layout is built; errors inside the layout methods are
			' rethrown, so a partial report is not published.
			Report.Publish(PathFile)

			' The caller receives the output of Utility.CryptData on the file path, not the raw
			' path.
			Return Utility.CryptData(PathFile)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return ""
		End Try
	End Function

	Private Sub GeneraDocumentoPDFBordero_LORRENIX(ByRef Report As Siberix.Report.Report, ListaBolle As ArrayList, Note As String, RigheLibere As ArrayList)
		Try
			'Aggiungo la sezione
			Dim Section As Siberix.Report.Section.ISection = Report.AddSection()
			'Imposto il tipo di pagina
			Section.PageSize = Siberix.Report.PageSizes.A4
			' Landscape A4. The container content, including RigheLibere, is handled by the
			' separate container builder called below.
			Section.PageOrientation = Siberix.Report.PageOrientation.Landscape
			'Imposto il footer
			GeneraDocumentoPDF_Footer(Section)
			'Aggiungo il container al report
			Dim container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
			'Aggiungo le informazioni
			GeneraContainerPDFBordero_LOMB(container, ListaBolle, Note, RigheLibere)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Throw
		End Try
	End Sub

#End Region

End Class
