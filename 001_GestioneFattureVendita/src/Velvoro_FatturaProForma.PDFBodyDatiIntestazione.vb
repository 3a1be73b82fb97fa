' Builds the repeating page header of a pro forma invoice PDF inside the header of the table
' passed in, filling it from the invoice header object, the already loaded billing party and
' database lookups. The header holds one cell with a nested table. Its first row splits 40/60: on
' the left are the title, number, date, client code and delivery mode; on the right are the
' billing party's address, an optional second address and a contact. Its second row spans the full
' width and holds shipping, carrier, delivery times, origin, appearance of goods, payment,
' currency, packaging, bank and two note lines. Every label comes from the Language dictionary,
' falling back to the key itself. Any exception is logged and swallowed, so the caller gets
' whatever part of the header was built before the failure.
Partial Public Class Velvoro_FatturaProForma

    ''' <summary>
    ''' Writes into TablePrincipale.Header and returns nothing. DBData is only passed on to the
    ''' lookup helpers. Cliente must already hold its addresses, because only the first one is
    ''' printed here. ModalitaStampa only changes how the bank block is laid out. If any lookup or
    ''' check fails, the header is left incomplete and the error goes to the log.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable,
                                           ByVal ObjFatPro As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Cliente As PWKernel.FunzioniElementi.AnagraficaElementi,
                                           ByVal ModalitaStampa As String)
        ' Everything sits inside one Try, so a failed lookup, a failed Integer.Parse or any of the
        ' explicit Throw statements below ends the header at that point and goes straight to the
        ' Catch at the end.
        Try

            ' Seven local styles, all Arial black: a 12 pt bold title, 10 pt bold section names, 8
            ' pt bold and plain, 10 pt body text, and 6 and 5 pt captions used for the small
            ' labels above each boxed value.
            Dim StyleTitoli As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleSezioni As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleMedio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StyleTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            Dim StylePiccolo6 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim StylePiccolo5 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Table.IHeader
            Dim Cell As Siberix.Report.Table.ICell
            Dim TableIntestazione As Siberix.Report.Table.ITable
            Dim NewRow As Siberix.Report.Table.IRow
            Dim Cell2 As Siberix.Report.Table.ICell
            Dim TableIntestazione2 As Siberix.Report.Table.ITable
            Dim NewRow2 As Siberix.Report.Table.IRow
            Dim Cell3 As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText
            Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo

            ' Repeat is set on the header of the main table, so this whole block is drawn again at
            ' the top of each page the table runs onto, not only on the first.
            Header = TablePrincipale.Header
            Header.Repeat = True

            ' The header gets a single cell holding TableIntestazione. Every later row and column
            ' is nested inside that one table, so its two rows together make up the whole header.
            Cell = Header.AddCell()
            TableIntestazione = Cell.AddTable
            NewRow = TableIntestazione.AddRow()
            TableIntestazione.Spacings.Top = 10
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Cell2 = NewRow.AddCell
            ' Relative widths 40 and 60 (the right cell is added further down) give the left block
            ' two fifths and the right block three fifths of the header row.
            Cell2.Width = New Siberix.Report.RelativeWidth(40)
            Cell2.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            ' The left inner table holds five rows in this order: title, field captions, field
            ' values, delivery caption and delivery value.
            TableIntestazione2 = Cell2.AddTable
            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell3.Paddings.Vertical = 1
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(40)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTitoli
            ' Label pattern used throughout: if Language holds the key, its text is printed, here
            ' upper-cased; otherwise the raw key is printed, so a missing translation shows up on
            ' the page instead of failing.
            If Language.ContainsKey("htpdoc_fatturaproforma") Then
                Text.AddContent(Language.Item("htpdoc_fatturaproforma").ToString.ToUpper)
            Else
                Text.AddContent("htpdoc_fatturaproforma")
            End If

            ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Horizontal = 3
            Cell3.Paddings.Vertical = 2
            ' Boxes are made by splitting borders across rows. Caption cells carry the top, left
            ' and right lines, and the value cells below keep the sides, so each caption/value
            ' pair reads as one framed field.
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Captions use widths 34/33/33, which add up to 100. The value row below repeats
            ' exactly these widths so each value sits under its own caption.
            Cell3.Width = New Siberix.Report.RelativeWidth(34)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("velvoro_numerofattura") Then
                Text.AddContent(Language.Item("velvoro_numerofattura").ToString.ToUpper)
            Else
                Text.AddContent("velvoro_numerofattura")
            End If


            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Horizontal = 3
            Cell3.Paddings.Vertical = 2
            Cell3.Width = New Siberix.Report.RelativeWidth(33)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("velvoro_datafattura") Then
                Text.AddContent(Language.Item("velvoro_datafattura").ToString.ToUpper)
            Else
                Text.AddContent("velvoro_datafattura")
            End If


            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Horizontal = 3
            Cell3.Paddings.Vertical = 2
            Cell3.Width = New Siberix.Report.RelativeWidth(33)
            Cell3.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("htpdoc_cliente") Then
                Text.AddContent(Language.Item("htpdoc_cliente").ToString.ToUpper)
            Else
                Text.AddContent("htpdoc_cliente")
            End If
            Text.Style = StylePiccolo5
            ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Horizontal = 3
            Cell3.Paddings.Vertical = 2
            Cell3.Width = New Siberix.Report.RelativeWidth(34)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTitoli
            ' A Nothing or blank number prints a single space to keep the row height. Otherwise
            ' the revision is appended after a slash, so number 45 with revision 2 prints as
            ' "45/2".
            If (ObjFatPro.NumeroFattura Is Nothing) OrElse (ObjFatPro.NumeroFattura).Trim = "" Then
                Text.AddContent(" ")
            Else
                Text.AddContent(ObjFatPro.NumeroFattura & "/" & ObjFatPro.Revisione)
            End If

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Horizontal = 3
            Cell3.Paddings.Vertical = 2
            Cell3.Width = New Siberix.Report.RelativeWidth(33)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTitoli
            ' DataFattura is stored as an eight-digit yyyyMMdd string and is turned into
            ' day/month/year, so the four year digits move from the front to the end. The slash in
            ' the output pattern is the current culture's date separator. If Utility.IsDate
            ' rejects the value, a blank is printed.
            If Utility.IsDate(ObjFatPro.DataFattura) Then
                Text.AddContent(Date.ParseExact(ObjFatPro.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                Text.AddContent(" ")
            End If
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Horizontal = 3
            Cell3.Paddings.Vertical = 2
            Cell3.Width = New Siberix.Report.RelativeWidth(33)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTitoli
            ' The client cell prints ClienteFatturazione as stored, without a description lookup,
            ' and a blank when it is empty.
            If (ObjFatPro.ClienteFatturazione Is Nothing) OrElse (ObjFatPro.ClienteFatturazione).Trim = "" Then
                Text.AddContent(" ")
            Else
                Text.AddContent(ObjFatPro.ClienteFatturazione)
            End If

            ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(100)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            ' Unlike the three captions above, this caption and the ones that follow are printed
            ' without upper-casing.
            If Language.ContainsKey("report_modalitaconsegna") Then
                Text.AddContent(Language.Item("report_modalitaconsegna"))
            Else
                Text.AddContent("report_modalitaconsegna")
            End If

            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(100)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If (ObjFatPro.ModalitaConsegna Is Nothing) OrElse (ObjFatPro.ModalitaConsegna).Trim = "" Then
                Text.AddContent(" ")
            Else
                ' Appending "" to the GetCodeValue result turns a Nothing result into an empty
                ' string before ToString, so an unknown delivery code prints an empty cell instead
                ' of raising an error.
                Text.AddContent((Utility.GetCodeValue(DBData, "an_modcons", ObjFatPro.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If

            'CELLA DI DESTRA
            Cell2 = NewRow.AddCell()
            ' This is the second cell of the first header row, the 60 part of the 40/60 split, and
            ' it holds the address block.
            Cell2.Width = New Siberix.Report.RelativeWidth(60)
            ' TableIntestazione2 is reused for a new inner table. The left-hand table is complete
            ' at this point and is not touched again.
            TableIntestazione2 = Cell2.AddTable()
            NewRow2 = TableIntestazione2.AddRow
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            ' In the first row, the left caption has horizontal padding 7 and the name and address
            ' cells below have 12, so the address text is set further in than its caption.
            Cell3.Paddings.Horizontal = 7
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Text = Cell3.AddText
            Text.Style = StylePiccolo6
            If Language.ContainsKey("htpdoc_intestatario") Then
                Text.AddContent(Language.Item("htpdoc_intestatario"))
            Else
                Text.AddContent("htpdoc_intestatario")
            End If

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            ' The delivery address caption appears when an alternative address code is set or when
            ' the billing client differs from the original holder. The cell under it has a
            ' stricter first test (see below), so this caption can appear above a blank cell.
            If ObjFatPro.IndirizzoAlternativo <> "" OrElse ObjFatPro.ClienteFatturazione <> ObjFatPro.IntestatarioOriginale Then
                If Language.ContainsKey("htpdoc_indirizzoconsegna") Then
                    Text.AddContent(Language.Item("htpdoc_indirizzoconsegna"))
                Else
                    Text.AddContent("htpdoc_indirizzoconsegna")
                End If
            Else
                Text.AddContent(" ")
            End If


            NewRow2 = TableIntestazione2.AddRow
            ' The address row has two 50/50 cells: the left one is the billing party, the right
            ' one is the alternative or original holder address followed by the contact.
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 12
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleSezioni
            ' The company name goes in its own bold text block. The address lines go in a second
            ' block with the body style added to the same cell.
            Text.AddContent(Cliente.RagioneSociale)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTesto
            ' With no addresses, two blank lines stand in for the street and city lines so the row
            ' keeps roughly the same height. Indirizzo is then not assigned on this path.
            If Cliente.Indirizzi.Count = 0 Then
                Text.AddContent(" ")
                Text.AddContent(System.Environment.NewLine & " ")
            Else
                ' Only the first entry of Cliente.Indirizzi is used; any further addresses are
                ' ignored. It prints as street and number, then postcode, place and province in
                ' brackets.
                Indirizzo = Cliente.Indirizzi.Item(0)
                Text.AddContent(Indirizzo.Via & ", " & Indirizzo.Civico)
                Text.AddContent(System.Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " (" & Indirizzo.Provincia & ")")
                ' Nazione is a numeric code. Only a value above zero is looked up in an_nazioni
                ' for its description; zero or negative prints a blank line, so the block always
                ' has three address lines.
                If Indirizzo.Nazione > 0 Then
                    Text.AddContent(System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString)
                Else
                    Text.AddContent(System.Environment.NewLine & " ")
                End If
            End If


            ' Cell for the second address. Exactly one of the three branches below fills it: an
            ' explicit alternative address, the original holder's address, or blank placeholders.
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 12
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            ' AndAlso short-circuits, so Integer.Parse runs only on a non-empty code, and the
            ' primary address is compared only after the code parses above zero. The last test
            ' skips the alternative when it is the same record already printed on the left.
            If ObjFatPro.IndirizzoAlternativo <> "" AndAlso Integer.Parse(ObjFatPro.IndirizzoAlternativo) > 0 AndAlso ObjFatPro.IndirizzoAlternativo <> Indirizzo.Codice.ToString Then
                Text = Cell3.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleSezioni
                ' Indirizzo is overwritten with the alternative address. The primary one has
                ' already been printed, so the variable can be reused here.
                Indirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CInt(ObjFatPro.IndirizzoAlternativo))
                ' The name shown above the alternative address is the RAGIONE of the entity that
                ' owns that address, looked up in an_enti by Indirizzo.Elemento, not the billing
                ' party's name.
                Text.AddContent((Utility.GetCodeValue(DBData, "an_enti", Indirizzo.Elemento, "CODICE", "RAGIONE", False, Nothing, "", -1)).ToString)
                Text = Cell3.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleTesto
                Text.AddContent(Indirizzo.Via & ", " & Indirizzo.Civico)
                Text.AddContent(System.Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " (" & Indirizzo.Provincia & ")")
                If Indirizzo.Nazione > 0 Then
                    Text.AddContent(System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString)
                Else
                    Text.AddContent(System.Environment.NewLine & " ")
                End If
            ElseIf ObjFatPro.ClienteFatturazione <> ObjFatPro.IntestatarioOriginale Then
                Text = Cell3.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleSezioni
                Dim ClienteAlternativo As PWKernel.FunzioniElementi.AnagraficaElementi
                ' The original holder is loaded with only its primary billing address, so
                ' Indirizzi holds at most that one entry. The five False flags are passed as they
                ' are.
                ClienteAlternativo = FunzioniElementi.PrelevaAnagraficaElementi(DBData, ObjFatPro.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SoloPrimarioFatturazione, False, False, False, False, False)
                ' A blank Codice means the holder could not be loaded. The exception carries the
                ' holder code in its message and is caught by the outer handler, which stops the
                ' rest of the header.
                If (ClienteAlternativo.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjFatPro.IntestatarioOriginale)
                If ClienteAlternativo.Indirizzi.Count > 0 Then
                    Indirizzo = ClienteAlternativo.Indirizzi.Item(0)
                Else
                    ' If the holder has no address, an empty address object is used, so the lines
                    ' still print with their separators (", ", brackets), and the country test
                    ' falls to the blank branch when Nazione is zero.
                    Indirizzo = New PWKernel.FunzioniElementi.AnagraficaIndirizzo
                End If
                Text.AddContent((Utility.GetCodeValue(DBData, "an_enti", Indirizzo.Elemento, "CODICE", "RAGIONE", False, Nothing, "", -1)).ToString)
                Text = Cell3.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleTesto
                Text.AddContent(Indirizzo.Via & ", " & Indirizzo.Civico)
                Text.AddContent(System.Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " (" & Indirizzo.Provincia & ")")
                If Indirizzo.Nazione > 0 Then
                    Text.AddContent(System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString)
                Else
                    Text.AddContent(System.Environment.NewLine & " ")
                End If
            Else
                ' No second address: three blank lines hold the space so the contact block below
                ' starts at a similar height in every case.
                Text = Cell3.AddText
                Text.AddContent(" ")
                Text.AddContent(System.Environment.NewLine & " ")
                Text.AddContent(System.Environment.NewLine & " ")
            End If

            ' The contact is appended to the same right-hand cell, under whichever address branch
            ' ran above. It is printed only when ContattoRiFSpedizione is a positive code.
            If ObjFatPro.ContattoRiFSpedizione > 0 Then
                Dim ContattoRif As PWKernel.FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, ObjFatPro.ContattoRiFSpedizione)
                ' A fetched contact whose Codice is zero or less counts as not found and raises an
                ' exception, which ends header building through the Catch below.
                If ContattoRif.Codice <= 0 Then Throw New Exception("er_PrelevaContatto_" & ObjFatPro.ContattoRiFSpedizione)
                Text = Cell3.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleSezioni
                ' The contact prints as a bold "Attn:" line with the description, then phone and
                ' fax on two body-style lines. An empty phone or fax still prints its prefix.
                Text.AddContent("Attn: " & ContattoRif.Descrizione)
                Text = Cell3.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleTesto
                Text.AddContent("Tel: " & ContattoRif.Telefono)
                Text.AddContent(System.Environment.NewLine & "Fax: " & ContattoRif.Fax)
            Else
                ' With no contact, a blank bold line and two blank body lines match the three
                ' lines of the contact block, keeping the cell height steady.
                Text = Cell3.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleSezioni
                Text.AddContent(" ")
                Text = Cell3.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleTesto
                Text.AddContent(" ")
                Text.AddContent(System.Environment.NewLine & " ")
            End If


            'RIGA 4  FINE TABLEA DI INDIRIZZI TRASPORTO  E DI SPEDIZIONE
            NewRow = TableIntestazione.AddRow
            ' Second row of the header table: one cell spanning the full width whose inner table
            ' holds the shipping, payment and bank fields, each row's relative widths adding up to
            ' 100.
            Cell2 = NewRow.AddCell
            Cell2.Width = New Siberix.Report.RelativeWidth(100)
            TableIntestazione2 = Cell2.AddTable()
            NewRow2 = TableIntestazione2.AddRow()

            ' The caption row is split 50/50: shipping method on the left, carrier on the right,
            ' both with top borders starting a new framed band.
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("htpdoc_modalitaspedizione") Then
                Text.AddContent(Language.Item("htpdoc_modalitaspedizione"))
            Else
                Text.AddContent("htpdoc_modalitaspedizione")
            End If


            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("htpdoc_vettore") Then
                Text.AddContent(Language.Item("htpdoc_vettore"))
            Else
                Text.AddContent("htpdoc_vettore")
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            NewRow2 = TableIntestazione2.AddRow()

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Bottom borders on this value row close the shipping and carrier boxes.
            Cell3.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If (ObjFatPro.ModalitaSpedizione Is Nothing) OrElse (ObjFatPro.ModalitaSpedizione).Trim = "" Then
                Text.AddContent(" ")
            Else
                ' The shipping method code is shown through its description from an_modsped. As
                ' elsewhere, appending "" turns a Nothing result into an empty cell.
                Text.AddContent((Utility.GetCodeValue(DBData, "an_modsped", ObjFatPro.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If (ObjFatPro.Vettore Is Nothing) OrElse (ObjFatPro.Vettore).Trim = "" Then
                ' A missing carrier prints the placeholder "T.B.A " instead of a blank. Otherwise
                ' the carrier code is looked up in an_enti and its RAGIONE is printed.
                Text.AddContent("T.B.A ")
            Else
                Text.AddContent((Utility.GetCodeValue(DBData, "an_enti", ObjFatPro.Vettore, "CODICE", "RAGIONE", True, Nothing, "", -1) & "").ToString)
            End If

            NewRow2 = TableIntestazione2.AddRow()
            ' This caption row is split 25/25/50: delivery times, origin of goods and appearance
            ' of goods. The value row below uses the same widths so the columns line up.
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(25)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("report_tempiconsegna") Then
                Text.AddContent(Language.Item("report_tempiconsegna"))
            Else
                Text.AddContent("report_tempiconsegna")
            End If


            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(25)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("report_originemerce") Then
                Text.AddContent(Language.Item("report_originemerce"))
            Else
                Text.AddContent("report_originemerce")
            End If

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("htpdoc_aspettobeni") Then
                Text.AddContent(Language.Item("htpdoc_aspettobeni"))
            Else
                Text.AddContent("htpdoc_aspettobeni")
            End If


            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(25)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If (ObjFatPro.TempiConsegna Is Nothing) OrElse (ObjFatPro.TempiConsegna).Trim = "" Then
                Text.AddContent(" ")
            Else
                ' Delivery times are free text printed as stored.
                Text.AddContent(ObjFatPro.TempiConsegna)
            End If


            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(25)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If (ObjFatPro.OrigineMerce Is Nothing) OrElse (ObjFatPro.OrigineMerce).Trim = "" Then
                Text.AddContent(" ")
            Else
                ' Origin of goods is matched on the ISO3166 column of an_nazioni rather than
                ' CODICE, so OrigineMerce holds that country code, not the numeric Nazione used
                ' for addresses.
                Text.AddContent((Utility.GetCodeValue(DBData, "an_nazioni", ObjFatPro.OrigineMerce, "ISO3166", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString)
            End If

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If (ObjFatPro.AspettoEsterioreDeiBeni1 Is Nothing) OrElse (ObjFatPro.AspettoEsterioreDeiBeni1).Trim = "" Then
                Text.AddContent(" ")
            Else
                ' Only AspettoEsterioreDeiBeni1 is printed, and a bottom border closes this box
                ' while the two narrower boxes on its left stay open below.
                Text.AddContent(ObjFatPro.AspettoEsterioreDeiBeni1)
            End If


            ' The payment band is split 50/10/40 for payment method, currency and packaging. The
            ' value row below repeats these widths.
            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("htpdoc_modalitapagamento") Then
                Text.AddContent(Language.Item("htpdoc_modalitapagamento"))
            Else
                Text.AddContent("htpdoc_modalitapagamento")
            End If

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(10)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("report_valuta") Then
                Text.AddContent(Language.Item("report_valuta"))
            Else
                Text.AddContent("report_valuta")
            End If

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(40)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("htpdoc_imballo") Then
                Text.AddContent(Language.Item("htpdoc_imballo"))
            Else
                Text.AddContent("htpdoc_imballo")
            End If

            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If (ObjFatPro.ModalitaPagamento Is Nothing) OrElse (ObjFatPro.ModalitaPagamento).Trim = "" Then
                Text.AddContent(" ")
            Else
                ' The payment method code is printed through its description from an_modpag.
                Text.AddContent((Utility.GetCodeValue(DBData, "an_modpag", ObjFatPro.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(10)
            Cell3.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If (ObjFatPro.Valuta Is Nothing) OrElse (ObjFatPro.Valuta).Trim = "" Then
                Text.AddContent(" ")
            Else
                ' Currency prints the stored value as it is, with no lookup.
                Text.AddContent(ObjFatPro.Valuta)
            End If

            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(40)
            Cell3.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio


            ' The bank band takes the full width: a caption row with side borders, then a value
            ' row closed on three sides.
            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(100)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StylePiccolo5
            If Language.ContainsKey("report_banca") Then
                Text.AddContent(Language.Item("report_banca"))
            Else
                Text.AddContent("report_banca")
            End If

            NewRow2 = TableIntestazione2.AddRow()
            Cell3 = NewRow2.AddCell
            Cell3.Paddings.Vertical = 2
            Cell3.Paddings.Horizontal = 3
            Cell3.Width = New Siberix.Report.RelativeWidth(100)
            Cell3.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell3.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            ' Bank details are looked up only when BancaAppoggio is set. A blank code leaves one
            ' space and skips the helper entirely.
            If (ObjFatPro.BancaAppoggio Is Nothing) OrElse (ObjFatPro.BancaAppoggio).Trim = "" Then
                Text.AddContent(" ")
            Else
                ' The bank helper is built from the class's Login. RecuperaBancaAzienda is called
                ' with the stored bank code and True, and its result supplies every bank line
                ' below.
                Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Me.Login)
                Dim BancaAzienda As PWKernel.FunzioniPegasoWeb.StrutturaBancaAzienda
                BancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(ObjFatPro.BancaAppoggio, True)
                'RIF CASSA CENTRALE SOLO PER MODIFICA IL 19/08/2011
                If (ModalitaStampa & "").Trim = "ELCOCINA" Then
                    ' For this one print mode the bank block is four lines: name, address with
                    ' place, IBAN with BIC, and the account number. Any other mode, including
                    ' Nothing, which the & "" turns into an empty string, gets the two-line form
                    ' below.
                    Dim StrBanca As String
                    StrBanca = BancaAzienda.Descrizione & System.Environment.NewLine
                    StrBanca = StrBanca & BancaAzienda.Indirizzo & " ," & BancaAzienda.Localita & System.Environment.NewLine
                    StrBanca = StrBanca & "IBAN: " & BancaAzienda.Iban & "  --  BIC-SWIFT: " & BancaAzienda.Bic & System.Environment.NewLine
                    StrBanca = StrBanca & "Account no: " & BancaAzienda.ContoCorrente
                    Text.AddContent(StrBanca)
                Else
                    ' Default two-line bank form: bank name, then IBAN and BIC on one line
                    ' separated by a double dash.
                    Text.AddContent(BancaAzienda.Descrizione & System.Environment.NewLine & "IBAN: " & BancaAzienda.Iban & "  --  BIC-SWIFT: " & BancaAzienda.Bic)
                End If
                'FINE RIF CASSA CENTRALE
                If (BancaAzienda.Riferimento Is Nothing) OrElse (BancaAzienda.Riferimento).Trim = "" Then
                Else
                    ' Runs only when Riferimento is non-blank, because the Then branch above is
                    ' empty and acts as a negation. A translated caption is framed with spaces and
                    ' a colon, and the reference itself follows in the same text block.
                    If Language.ContainsKey("report_cassacentrale") Then
                        Text.AddContent(" " & Language.Item("report_cassacentrale") & ": ")
                    Else
                        Text.AddContent("report_cassacentrale")
                    End If
                    Text.AddContent(BancaAzienda.Riferimento)
                End If
            End If


            'ULTIME DUE RIGHE SU TUTTA LA TABELLA
            ' RIGA 5 
            NewRow2 = TableIntestazione2.AddRow()
            ' The last row has two unbordered 50/50 cells of fixed note text from Language,
            ' printed below the framed fields.
            Cell3 = NewRow2.AddCell()
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Paddings.Vertical = 3
            Cell3.Paddings.Horizontal = 3
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If Language.ContainsKey("report_noteintestazione") Then
                Text.AddContent(Language.Item("report_noteintestazione"))
            Else
                Text.AddContent("report_noteintestazione")
            End If


            Cell3 = NewRow2.AddCell()
            Cell3.Width = New Siberix.Report.RelativeWidth(50)
            Cell3.Paddings.Vertical = 3
            Cell3.Paddings.Horizontal = 3
            Text = Cell3.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleMedio
            If Language.ContainsKey("report_notevalidita") Then
                Text.AddContent(Language.Item("report_notevalidita"))
            Else
                Text.AddContent("report_notevalidita")
            End If

        Catch ex As Exception
            ' The error is logged with the current user and not rethrown, so the caller carries on
            ' with a partly built header.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


End Class
