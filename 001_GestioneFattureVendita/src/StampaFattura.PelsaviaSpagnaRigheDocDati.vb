' Builds the body rows of the sales-invoice PDF table with the Siberix report library. It reads
' print notes, invoice lines, delivery-note headers, product descriptions and advance payments
' through the PWKernel helpers and the ODBC connection passed in. The main routine walks these in
' a fixed order and appends seven-cell rows to the caller's table. While doing so it also adds
' each line's rounded amount, per VAT code, into the caller's hashtable. After each line's own row
' it calls EvneLin helpers: one for product lines only, one for every line. The second routine
' adds one row per line note that is flagged for the invoice, rendering the note as rich content.
Imports Siberix.Report.Text
Partial Public Class StampaFattura

	''' <summary>
	''' Adds the body rows of the invoice table in this order: header notes, then each line preceded
	''' by its delivery-note reference, then footer notes, then advance payments. Every row has
	''' seven cells with relative widths 50/5/10/10/10/10/5. Any exception is logged and then passed
	''' on to the caller, so a partially built table is never taken as complete.
	''' </summary>
	Private Sub PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable)
		Try
			' Used only to load product records for the description of Prodotto lines.
			Dim FunzioniProdotto As New PWKernel.FunzioniProdotti(Login)
			' A single Arial 8 black style is shared by every text cell this routine writes.
			Dim StDefault As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
			Dim Rga As Siberix.Report.Table.IRow
			Dim Cella As Siberix.Report.Table.ICell
			Dim Nota As Siberix.Report.Text.IText
			' The notes are fetched once, as print-only notes, and scanned twice: here for TESTATA
			' notes and later for FONDO notes.
			Dim ElencoNoteTesta As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.FacsiqualeVioVariabili, PWKernel.FunzioniCommenti.NoteDaRecuperare.SoloStampa)
			For Each NotaSaliente As PWKernel.FunzioniCommenti.Nota In ElencoNoteTesta
				' Appending "" turns a Nothing field into an empty string before Trim. The FATTURA
				' test is case-sensitive, so a value of "True" skips the note, whereas the
				' line-note filter further down lowercases its flag first.
				If (NotaSaliente.CampiCodice.Item("POSIZIONE") & "").Trim = "TESTATA" AndAlso (NotaSaliente.CampiCodice.Item("FATTURA") & "").Trim = "true" Then
					' Only the first cell carries text and the left border. The six cells after it
					' stay empty with a right border alone, so the vertical rules line up with the
					' columns of the line rows.
					Rga = Table.AddRow()
					Cella = Rga.AddCell()
					Cella.Width = New Siberix.Report.RelativeWidth(50)
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Paddings.Vertical = 3
					Cella.Paddings.Horizontal = 3
					Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
					Nota = Cella.AddText()
					Nota.Alignment.Horizontal = Siberix.Report.Alignment.Left
					Nota.Style = StDefault
					Nota.AddContent(NotaSaliente.Nota)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(5)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Width = New Siberix.Report.RelativeWidth(5)
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				End If
			Next

			Dim FunzDDT As New PWKernel.FunzioniDDTVendita(Login)
			' Holds the delivery-note key of the previous line. Because it starts empty, the first
			' line always counts as a change of key.
			Dim ChvDDTObj As String = ""
			Dim ElencoRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.FacsiqualeVioVariabili, "", "")
			For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In ElencoRighe
				' A reference row is written only when the key differs from the previous line's
				' key. For example, keys 5,5,7,0,7 give reference rows for 5, for 7, and again for
				' the second 7, because the 0 in between reset the tracked key.
				If ChvDDTObj <> Riga.ChiaveDDT.ToString Then
					ChvDDTObj = Riga.ChiaveDDT.ToString
					Dim TestataDDT As New PWKernel.FunzioniDDTVendita.TestataDDTVendita
					' A key of zero or less means the line has no delivery note: no reference row
					' is written, but the tracked key is still updated.
					If ChvDDTObj > 0 Then
						TestataDDT = FunzDDT.RecuperaTestataDDTVendita(DBData, ChvDDTObj)
						' A failed header lookup aborts the whole table: the exception is caught
						' below, logged and rethrown, and no further rows are added.
						If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")
						Rga = Table.AddRow()
						Cella = Rga.AddCell()
						Cella.Width = New Siberix.Report.RelativeWidth(50)
						Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
						Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
						Cella.Paddings.Vertical = 3
						Cella.Paddings.Horizontal = 3
						Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
						Nota = Cella.AddText()
						Nota.Alignment.Horizontal = Siberix.Report.Alignment.Left
						Nota.Style = StDefault
						Dim TestoNota As String
						TestoNota = "Riferimento "
						' When a translation is missing, the lookup key itself is printed in its
						' place.
						If Language.ContainsKey("numddt") Then
							TestoNota += Language.Item("numddt")
						Else
							TestoNota += "numddt"
						End If
						TestoNota += " " & TestataDDT.NumeroDDT & " "
						If Language.ContainsKey("dataddt") Then
							TestoNota += Language.Item("dataddt")
						Else
							TestoNota += "dataddt"
						End If
						' DataDDT must be a yyyyMMdd string. Any other format makes ParseExact
						' throw, which aborts the table.
						TestoNota += " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
						Nota.AddContent(TestoNota)
						' Unlike the note rows, these empty cells also get horizontal padding and
						' bottom alignment.
						Cella = Rga.AddCell()
						Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
						Cella.Width = New Siberix.Report.RelativeWidth(5)
						Cella.Paddings.Vertical = 3
						Cella.Paddings.Horizontal = 3
						Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
						Cella = Rga.AddCell()
						Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
						Cella.Width = New Siberix.Report.RelativeWidth(10)
						Cella.Paddings.Vertical = 3
						Cella.Paddings.Horizontal = 3
						Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
						Cella = Rga.AddCell()
						Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
						Cella.Width = New Siberix.Report.RelativeWidth(10)
						Cella.Paddings.Vertical = 3
						Cella.Paddings.Horizontal = 3
						Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
						Cella = Rga.AddCell()
						Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
						Cella.Width = New Siberix.Report.RelativeWidth(10)
						Cella.Paddings.Vertical = 3
						Cella.Paddings.Horizontal = 3
						Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
						Cella = Rga.AddCell()
						Cella.Width = New Siberix.Report.RelativeWidth(10)
						Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
						Cella.Paddings.Vertical = 3
						Cella.Paddings.Horizontal = 3
						Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
						Cella = Rga.AddCell()
						Cella.Width = New Siberix.Report.RelativeWidth(5)
						Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
						Cella.Paddings.Vertical = 3
						Cella.Paddings.Horizontal = 3
						Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
					End If
				End If

				' Line types not named in either Case leave this empty, so the row shows only the
				' product code.
				Dim DescrizProd As String = ""
				Select Case Riga.TipoRiga

					Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
						' The first description whose language matches the login language,
						' ignoring case, and whose type is Fatture or Comuni wins. The order of
						' DescrizioniInLingua therefore decides between several matches, and with
						' no match the description stays empty.
						Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DBData, Riga.Prodotto, True, True)
						If Not Prodotto.DescrizioniInLingua Is Nothing Then
							For Each DescrProd As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
								If DescrProd.Lingua.ToLower = Login.Lingua.ToLower AndAlso (DescrProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Fatture OrElse DescrProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Comuni) Then
									DescrizProd = DescrProd.Valore
									Exit For
								End If
							Next
						End If
					' These types print the description stored on the invoice line itself rather
					' than looking up the product.
					Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Distinta, _
							TelnoVan.TelnoVan.TipoRigaCicloAttivo.ScontoProvvisorio, _
							TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, _
							TelnoVan.TelnoVan.TipoRigaCicloAttivo.TempoListino
						DescrizProd = Riga.DescrizioneProdotto
				End Select

				Rga = Table.AddRow()
				Cella = Rga.AddCell()
				Cella.Width = New Siberix.Report.RelativeWidth(50)
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
				Nota = Cella.AddText()
				Nota.Alignment.Horizontal = Siberix.Report.Alignment.Left
				Nota.Style = StDefault
				' Code and description are joined by a space, so an empty description still leaves
				' the code followed by a space.
				Nota.AddContent(Riga.Prodotto & " " & DescrizProd)
				Cella = Rga.AddCell()
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Width = New Siberix.Report.RelativeWidth(5)
				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
				Nota = Cella.AddText()
				Nota.Alignment.Horizontal = Siberix.Report.Alignment.Center
				Nota.Style = StDefault
				' Unit and quantity (below) are shown only for these three types and only when the
				' quantity is positive; a zero or negative quantity leaves both cells blank.
				If (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TempoListino OrElse _
						Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse _
						Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento) AndAlso Riga.Quantita > 0 Then
					Nota.AddContent(Riga.UnitaMisura)
				End If
				Cella = Rga.AddCell()
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
				Nota = Cella.AddText()
				Nota.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Nota.Style = StDefault
				If (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TempoListino OrElse _
						Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse _
						Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento) AndAlso Riga.Quantita > 0 Then
					' "N" with no precision uses the current culture's default number of decimals
					' and group separators.
					Nota.AddContent(Riga.Quantita.ToString("N"))
				End If
				Cella = Rga.AddCell()
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
				Nota = Cella.AddText()
				Nota.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Nota.Style = StDefault
				' The price is shown with four decimals and is hidden for comment lines and for a
				' zero price.
				If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento AndAlso Riga.Prezzo <> 0 Then
					Nota.AddContent(Riga.Prezzo.ToString("N4"))
				End If
				Cella = Rga.AddCell()
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
				Nota = Cella.AddText()
				Nota.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Nota.Style = StDefault
				' The non-zero discounts are joined by commas in the order 1, 2, 3. For example,
				' with Sconto1=10, Sconto2=0 and Sconto3=5 in a culture with two default decimals,
				' the cell reads "10.00%,5.00%"; with no discounts it is empty.
				Dim temp As String = ""
				If Riga.Sconto1 <> 0 Then
					temp &= Riga.Sconto1.ToString("N") & "%"
				End If
				If Riga.Sconto2 <> 0 Then
					temp &= If(temp = "", "", ",") & Riga.Sconto2.ToString("N") & "%"
				End If
				If Riga.Sconto3 <> 0 Then
					temp &= If(temp = "", "", ",") & Riga.Sconto3.ToString("N") & "%"
				End If
				Nota.AddContent(temp)
				Cella = Rga.AddCell()
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
				Nota = Cella.AddText()
				Nota.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Nota.Style = StDefault
				' The amount is rounded to two decimals for display. Comment lines show nothing
				' here, yet their amount is still added to the VAT totals below.
				If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
					Nota.AddContent(Math.Round(Riga.VaTot, 2).ToString("N"))
				End If
				Cella = Rga.AddCell()
				Cella.Width = New Siberix.Report.RelativeWidth(5)
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
				Nota = Cella.AddText()
				Nota.Alignment.Horizontal = Siberix.Report.Alignment.Right
				Nota.Style = StDefault
				Dim DescrEsenzIva As String = ""
				' A blank VAT code skips the lookup of the exemption text from an_assogiva by
				' CODICE.
				If (Riga.CodiceIva & "").Trim <> "" Then
					DescrEsenzIva = Utility.GetCodeValue(DBData, "an_assogiva", Riga.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
				End If
				' If no exemption text is found, the raw VAT code is printed instead.
				If (DescrEsenzIva & "").ToString.Trim <> "" Then
					Nota.AddContent(DescrEsenzIva)
				Else
					Nota.AddContent(Riga.CodiceIva)
				End If

				' The taxable total for each VAT code is the sum of already rounded line amounts.
				' For example, lines of 100.456 and 50.004 under one code add 100.46 + 50.00 =
				' 150.46. The key is the raw CodiceIva, so an empty code also gets its own entry.
				If ElencoImponibili.ContainsKey(Riga.CodiceIva) Then
					Dim ImportoImponibile As Decimal = ElencoImponibili.Item(Riga.CodiceIva)
					ImportoImponibile += Math.Round(Riga.VaTot, 2)
					ElencoImponibili.Item(Riga.CodiceIva) = ImportoImponibile
				Else
					Dim ImportoImponibile As Decimal = 0
					ImportoImponibile = Math.Round(Riga.VaTot, 2)
					ElencoImponibili.Add(Riga.CodiceIva, ImportoImponibile)
				End If
				' The bill-of-materials rows for product lines come first, then every line's
				' detail rows, so both sit directly under the line they belong to.
				If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
					EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, Riga)
				End If
				EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, Riga)

			Next

			' The second pass over the same notes emits the FONDO notes after all invoice lines.
			For Each NotaSaliente As PWKernel.FunzioniCommenti.Nota In ElencoNoteTesta
				If (NotaSaliente.CampiCodice.Item("POSIZIONE") & "").Trim = "FONDO" AndAlso (NotaSaliente.CampiCodice.Item("FATTURA") & "").Trim = "true" Then
					Rga = Table.AddRow()
					Cella = Rga.AddCell()
					Cella.Width = New Siberix.Report.RelativeWidth(50)
					Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Paddings.Vertical = 3
					Cella.Paddings.Horizontal = 3
					Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
					Nota = Cella.AddText()
					Nota.Alignment.Horizontal = Siberix.Report.Alignment.Left
					Nota.Style = StDefault
					Nota.AddContent(NotaSaliente.Nota)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(5)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Paddings.Vertical = 3
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Paddings.Vertical = 3
					Cella.Width = New Siberix.Report.RelativeWidth(5)
				End If
			Next

			' Advance payments recorded for this invoice are printed after the footer notes. ODBC
			' binds "?" markers by position, so the parameter name below only labels the value.
			Dim Query1 As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
			Dim MyCommand As New System.Data.Odbc.OdbcCommand(Query1, DBData)
			MyCommand.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
			Dim DAdapter As System.Data.Odbc.OdbcDataAdapter
			DAdapter = New System.Data.Odbc.OdbcDataAdapter(MyCommand)
			Dim Tabella As New System.Data.DataTable
			' Fill loads every row into memory, so command and adapter are disposed before the
			' rows are rendered.
			DAdapter.Fill(Tabella)
			DAdapter.Dispose()
			MyCommand.Dispose()
			For Each dRow As DataRow In Tabella.Rows

				Rga = Table.AddRow()
				Cella = Rga.AddCell()
				Cella.Width = New Siberix.Report.RelativeWidth(50)
				Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Paddings.Vertical = 3
				Cella.Paddings.Horizontal = 3
				Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
				Nota = Cella.AddText()
				Nota.Alignment.Horizontal = Siberix.Report.Alignment.Left
				Nota.Style = StDefault
				' DATA must be a yyyyMMdd string, and VALORE is parsed with the current culture.
				' The label is fixed Italian text, not taken from Language.
				Nota.AddContent("Già pagato con acconto in data " & Date.ParseExact(dRow.Item("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(dRow.Item("VALORE")).ToString("N"))
				Cella = Rga.AddCell()
				Cella.Paddings.Vertical = 3
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Width = New Siberix.Report.RelativeWidth(5)
				Cella = Rga.AddCell()
				Cella.Paddings.Vertical = 3
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella = Rga.AddCell()
				Cella.Paddings.Vertical = 3
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella = Rga.AddCell()
				Cella.Paddings.Vertical = 3
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella = Rga.AddCell()
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Paddings.Vertical = 3
				Cella.Width = New Siberix.Report.RelativeWidth(10)
				Cella = Rga.AddCell()
				Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
				Cella.Paddings.Vertical = 3
				Cella.Width = New Siberix.Report.RelativeWidth(5)

			Next


		Catch ex As Exception
			' Logged and rethrown, so the caller knows the table is incomplete.
			Utility.LogRecord(ex, Login.Utente)
			Throw
		End Try
	End Sub

	''' <summary>
	''' Adds one table row per note of a single invoice line, using the same seven-column layout,
	''' and places the note text in the wide first cell.
	''' </summary>
	Private Sub PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
		Try

			Dim StDefault As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
			' Only notes attached to this invoice line are considered; the order of ListaNote is
			' the order of the rows.
			For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
				' A note is printed only when RIPORTASUFATTURA reads "true" in any letter case and
				' its type differs from NotaStampaTermini. Prefixing "0" turns a missing TIPONOTA
				' into "0" before the comparison.
				If (Nota.CampiCodice.Item("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice.Item("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.NotaStampaTermini Then
					Dim Rga As Siberix.Report.Table.IRow = Table.AddRow()
					Dim Cella As Siberix.Report.Table.ICell
					Cella = Rga.AddCell()
					Cella.Width = New Siberix.Report.RelativeWidth(50)
					Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Paddings.Vertical = 3
					Cella.Paddings.Horizontal = 3
					Cella.Alignment.Vertical = Siberix.Report.Alignment.Bottom
					Dim NotaCella As Siberix.Report.Text.IText = Cella.AddText()
					NotaCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
					NotaCella.Style = StDefault
					' AddRichContent interprets formatting in the note text, whereas the main
					' routine adds its texts with plain AddContent.
					NotaCella.AddRichContent(Nota.Nota)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(5)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Paddings.Vertical = 3
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Paddings.Vertical = 3
					Cella.Width = New Siberix.Report.RelativeWidth(10)
					Cella = Rga.AddCell()
					Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
					Cella.Paddings.Vertical = 3
					Cella.Width = New Siberix.Report.RelativeWidth(5)
				End If
			Next

		Catch ex As Exception
			' Here the exception is only logged and not rethrown, so rows added before the failure
			' stay in the table and the caller carries on.
			Utility.LogRecord(ex, Login.Utente)
		End Try

	End Sub

End Class
