' Builds label pages into the caller's Siberix report, one section per call. The return-pickup
' routine loads the company header, the return header, the customer and the carrier's extra
' parameters. It then reuses the code stored on the label, or generates and saves one, and lays
' out a bordered table ending in a CODE128 barcode of that code. The generic routine needs only a
' lot header and a product and prints their two values. Lookups go through the caller's DBData
' connection, except the company header, which uses a second connection opened and closed inside
' the return routine. In both routines any failure is logged with the current user and rethrown.
Imports TelnoVan
Imports PWKernel
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text

Imports Siberix.Graphics
Partial Public Class StampaEtichetta


#Region " Stampa "


#Region " Popolamenti "

#End Region

#Region " Impostazione Stampa "


    ''' <summary>
    ''' Appends one return-pickup label page for the return whose key is
    ''' Etichetta.ChiaveTestataRiferimento. ContaEtich is this label's position and is printed as
    ''' "ContaEtich/total", where the total is Reso.Pallet + Reso.ColliSfusi. For example,
    ''' ContaEtich 2 with 1 pallet and 2 loose parcels prints "2/3". DBData serves the return,
    ''' customer, parameter and label calls. Connessione, built from Login.DBString, is used only
    ''' for the company header.
    ''' </summary>
    Private Sub Stampa_TORDELIX_RitiroReso(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String, ByVal ContaEtich As Integer)
        ' Created before the Try so that the Finally block can read its State even when Open or
        ' anything after it throws.
        Dim Connessione As New Odbc.OdbcConnection

        Try
            Connessione.ConnectionString = Login.DBString
            Connessione.Open()
            Dim fParAgg As New PWKernel.FunzioniParametriAggiuntivi(Login)
            Dim funzioniResi As New PWKernel.FunzioniResiComm(Login)
            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)
            Dim Reso As FunzioniResiComm.TestataReso
            ' When ChiaveTestataRiferimento is zero or negative, the return is never loaded. The
            ' customer, carrier and printed fields below then read this freshly constructed,
            ' unloaded header.
            Reso = New FunzioniResiComm.TestataReso
            Dim fPW As New PWKernel.FunzioniPegasoWeb(Login)
            Dim intestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            intestazioneAzienda = fPW.RecuperaIntestazioneAzienda(Connessione, Login.Azienda)
            ' A company code that is blank after trimming counts as a failed lookup, and the
            ' message carries the company id. This check runs before any return or customer data
            ' is read.
            If Trim(intestazioneAzienda.Codice) = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If
            If Etichetta.ChiaveTestataRiferimento > 0 Then
                Reso = funzioniResi.RecuperaTestataReso(DBData, Etichetta.ChiaveTestataRiferimento)
                ' A header key of zero or less means the return was not found. Failing here stops
                ' the run before the customer lookup uses Reso.Cliente.
                If Reso.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataReso" & Etichetta.ChiaveTestataRiferimento)
                End If
            End If
            Dim anagraficaElementi As FunzioniElementi.AnagraficaElementi
            ' The customer is loaded in billing-address mode, with the five boolean options passed
            ' as False. Only Codice is checked. A blank code aborts with the customer id in the
            ' message.
            anagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Reso.Cliente, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoFatturazione, False, False, False, False, False)
            If Trim(anagraficaElementi.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Reso.Cliente)
            End If
            Dim IndirizzoDestinazione As New FunzioniElementi.AnagraficaIndirizzo
            ' Takes the first address when the list has one, otherwise a new empty address, so
            ' indexing element 0 cannot fail on an empty list.
            IndirizzoDestinazione = If(anagraficaElementi.Indirizzi.Count > 0, anagraficaElementi.Indirizzi(0), New FunzioniElementi.AnagraficaIndirizzo)
            Dim parExtra As Hashtable
            parExtra = New Hashtable

            Dim campi As ArrayList
            campi = New ArrayList

            ' Reads the additional parameters of the "an_enti_pa" table for the return's carrier,
            ' Reso.Vettore. Each element of the resulting list is a Hashtable of field/value
            ' pairs.
            campi = fParAgg.RecuperaListaCampoValoreParametri(DBData, "an_enti_pa", 1, Reso.Vettore, True, 0, "")
            ' Each pass overwrites parExtra, so with several entries only the last one is kept.
            ' With none, parExtra stays the empty Hashtable created above and the ordering code
            ' stays blank.
            For Each campo As Hashtable In campi
                parExtra = campo
            Next
            Dim codiceOrdinante As String = ""
            If Not parExtra Is Nothing Then
                ' Enumerating a Hashtable yields DictionaryEntry items, read here late-bound
                ' through .key and .value. Appending "" turns a Nothing key or value into an empty
                ' string before trimming. If no entry matches "CODICEORDINANTE", codiceOrdinante
                ' stays "" and its cell prints empty.
                For Each key As Object In parExtra
                    If (key.key & "").trim = "CODICEORDINANTE" Then
                        codiceOrdinante = (key.value & "").trim
                        Exit For
                    End If
                Next
            End If

            ' A code already stored on the label is reused as is, so printing the same label again
            ' shows the same code. Only a blank one leads to generation from parExtra, followed by
            ' a save.
            Dim qrcode As String = Etichetta.ChiaveQr
            If Trim("" & qrcode) = "" Then
                qrcode = FunzioniEtichette.Etichetta_RitiroReso(DBData, Nothing, parExtra)
                If Trim("" & qrcode) = "" Then
                    Throw New Exception("er_Etichetta_RitiroReso_" & Reso.Chiave)
                End If
                ' The new code is written back with the label's key and quantity before any layout
                ' starts. If either generation or saving fails, the report is left untouched and
                ' the exception carries the return or label key.
                If Not FunzioniEtichette.ModificaEtichetta(DBData, Etichetta.Chiave, Etichetta.Quantita, qrcode) Then
                    Throw New Exception("er_ModificaEtichetta_" & Etichetta.Chiave)
                End If
            End If

            Dim Sezione As ISection
            Sezione = Report.AddSection
            ' The page size is set by explicit numbers in the report's units rather than a named
            ' size. Width exceeds height here even though the orientation is set to Portrait.
            Sezione.PageSize.Width = 602.8
            Sezione.PageSize.Height = 422.5
            Sezione.PageOrientation = PageOrientation.Portrait

            Dim StileBarcode As New Text.Style(New Font("BC C128 Narrow", 115,
                                                   IndirizzoCartellaFont & "/c128n.ttf"), Brushes.Black)
            ' Three styles are applied below. The 12-point bold style is for captions and the
            ' company line. The 20-point bold style is for weight and parcel total. The 20-point
            ' regular style is for the recipient, address, return number and position.
            Dim StileTesto As New Text.Style(New Font("Arial", 12, FontStyle.Bold), Brushes.Black)
            Dim StileTestoBig As New Text.Style(New Font("Arial", 20, FontStyle.Bold), Brushes.Black)
            Dim StileTestoBigNormal As New Text.Style(New Font("Arial", 20), Brushes.Black)

            Dim Tabella As ITable
            Tabella = Sezione.AddTable
            ' The table fills the whole section. The top padding of 30 pushes every row down from
            ' the page edge.
            Tabella.Width = New RelativeWidth(100)
            Tabella.Height = New RelativeHeight(100)
            Tabella.Paddings.Top = 30

            Dim Riga As Table.IRow
            Dim Cella As Table.ICell
            Dim Testo As IText

            ' Every row keeps a 5% spacer cell at each end, and the bordered cells between them
            ' add up to 90%, so the borders draw one box down the middle of the page. This first
            ' row splits the body 70/20: company name on the left, ordering code on the right.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(70)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' This cell has left, top and bottom borders, and the next cell has right, top and
            ' bottom borders. Together the two cells read as a single closed box with no divider
            ' between name and code.
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Top = New Border(Pens.Black)
            Cella.Borders.Bottom = New Border(Pens.Black)

            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent(intestazioneAzienda.RagioneSociale)
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(20)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Borders.Top = New Border(Pens.Black)
            Cella.Borders.Bottom = New Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent(codiceOrdinante)
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left


            ' Caption row for the recipient. It has only left and right borders, so it merges with
            ' the value row below, whose bottom border closes the box.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Cella = Riga.AddCell
            Cella.Paddings.Left = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(90)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Destinatario")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Top = 8
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella = Riga.AddCell
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Bottom = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(90)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 5
            Testo = Cella.AddText
            Testo.Style = StileTestoBigNormal
            Testo.Alignment = TextAlignment.Left
            ' The recipient text is a fixed literal. Nothing from the customer record loaded above
            ' is printed in this row.
            Testo.AddContent("Cliente Resi c/o Magazzino Logistico ")
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left


            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Cella = Riga.AddCell
            Cella.Paddings.Left = 3
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(90)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Località")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left


            ' Address value row. Like the recipient row, it closes its box with a bottom border
            ' under a caption row that has none.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Top = 8
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(90)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.Left = 5
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Bottom = New Border(Pens.Black)

            Testo = Cella.AddText
            Testo.Style = StileTestoBigNormal
            Testo.Alignment = TextAlignment.Left
            ' The address printed is this fixed literal rather than any address field of the
            ' return or customer.
            Testo.AddContent("Via Esempio 1/3, 00000 Loc. Esempio, Esempio (XX) Italy ")

            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            ' Caption row with column widths 5+20+20+30+20+5 = 100. The 30% column has no caption
            ' and a blank text. In the value row below it holds the "position/total" string.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTestoBigNormal
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("")
            ' Each caption cell draws only its left border, and the last one also draws its right
            ' border. This gives vertical dividers that continue into the value row, where each
            ' cell adds a bottom border.
            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Paddings.Left = 3
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(20)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Rif.Reso")

            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Paddings.Left = 3
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(20)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Peso")


            Cella = Riga.AddCell
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Paddings.Top = 5
            Cella.Width = New RelativeWidth(30)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent(" ")

            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Paddings.Left = 3
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(20)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent("Totale colli")

            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent(" ")

            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTestoBigNormal
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent(" ")
            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(20)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Borders.Bottom = New Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Style = StileTestoBigNormal
            Testo.Alignment = TextAlignment.Center
            ' The return number goes under "Rif.Reso". It comes from the unloaded header when the
            ' label has no reference key.
            Testo.AddContent(Reso.Numero)

            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(20)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Borders.Bottom = New Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Style = StileTestoBig
            Testo.Alignment = TextAlignment.Center
            ' "N2" gives two decimals with the current culture's grouping. For example, 1234.5
            ' prints "1,234.50" under an en-US culture.
            Testo.AddContent(Reso.PesoLordo.ToString("N2"))
            Cella = Riga.AddCell
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Paddings.Top = 5
            Cella.Width = New RelativeWidth(30)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Borders.Bottom = New Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Style = StileTestoBigNormal
            Testo.Alignment = TextAlignment.Center
            ' ContaEtich is not compared with the total, so a position larger than the parcel
            ' count is still printed as given. For example, 4 with 1 pallet and 2 loose parcels
            ' prints "4/3".
            Testo.AddContent(ContaEtich & "/" & (Reso.Pallet + Reso.ColliSfusi).ToString("N0"))

            Cella = Riga.AddCell
            Cella.Paddings.Top = 5
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(20)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Borders.Bottom = New Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Style = StileTestoBig
            Testo.Alignment = TextAlignment.Center
            ' The same pallet plus loose-parcel sum as the position cell, formatted "N0" with no
            ' decimals, goes under "Totale colli".
            Testo.AddContent((Reso.Pallet + Reso.ColliSfusi).ToString("N0"))
            Cella = Riga.AddCell
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo = Cella.AddText
            Testo.Style = StileTestoBigNormal
            Testo.Alignment = TextAlignment.Left
            Testo.AddContent(" ")


            ' Barcode row. The 16-point top padding separates it from the data rows. The 30-point
            ' left padding indents the image inside the 90% body.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Top = 16
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella = Riga.AddCell
            Cella.Paddings.Top = 16
            Cella.Paddings.Left = 30
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(90)

            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' A linear CODE128 symbol encoding the label code, whether reused or newly generated.
            ' The size and position values below are given in centimetres, as set by UOM.
            Dim CodBarre As New OnBarcode.Barcode.Linear()
            CodBarre.Type = OnBarcode.Barcode.BarcodeType.CODE128

            CodBarre.Data = qrcode
            CodBarre.UOM = OnBarcode.Barcode.UnitOfMeasure.CM
            CodBarre.BarcodeHeight = 3
            CodBarre.BarcodeWidth = 14.3
            CodBarre.X = 1
            CodBarre.Y = 90


            ' drawBarcode renders the symbol to an image. It is wrapped for Siberix and then given
            ' a fixed 450 by 60 size in the cell, so the printed size follows these fixed
            ' dimensions.
            Dim ImmagineCB As New Siberix.Graphics.Image(CodBarre.drawBarcode)
            Dim immagine As IImage
            immagine = Cella.AddImage(ImmagineCB)
            immagine.Width = New FixedWidth(450)
            immagine.Height = New FixedHeight(60)

            Cella = Riga.AddCell
            Cella.Paddings.Top = 16
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left


            ' Human-readable copy of the code under the barcode. Its bottom border closes the
            ' outer box that the side borders of the rows above have kept open.
            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Paddings.Top = 16
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Cella = Riga.AddCell
            Cella.Paddings.Top = 16
            Cella.Borders.Bottom = New Border(Pens.Black)
            Cella.Borders.Left = New Border(Pens.Black)
            Cella.Borders.Right = New Border(Pens.Black)
            Cella.Width = New RelativeWidth(90)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Center

            Testo = Cella.AddText
            Testo.Style = StileTesto
            Testo.Alignment = TextAlignment.Center
            Testo.AddContent(qrcode)

            Cella = Riga.AddCell
            Cella.Paddings.Top = 16
            Cella.Width = New RelativeWidth(5)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            ' Closes the side connection on the normal path. The Finally block covers the error
            ' paths.
            Connessione.Close()
        Catch ex As Exception

            ' Errors are logged with the current user and then rethrown to the caller. A failure
            ' before AddSection leaves the report without this label's section.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        Finally
            ' Checking State skips a second Close after the normal path has already closed the
            ' connection, and also covers a connection that never opened.
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Builds an A5 landscape label with two bordered rows, the product code above the external lot
    ''' number. The lot header and the product must both exist or nothing is added, and errors are
    ''' logged and rethrown.
    ''' </summary>
    Private Sub Stampa_MELLALIA_GENERICA(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)

        ' The lot is checked before the product, so a missing lot is reported even when the
        ' product code is also wrong.
        Try

            Dim LottoProduzione As FunzioniControlloQualita.TestataLotto
            ' The lot header is looked up by the label's ChiaveTestataLotto, and a key of zero or
            ' less counts as not found.
            LottoProduzione = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
            If LottoProduzione.Chiave <= 0 Then
                Throw New Exception("er_TestataLotto")
            End If
            Dim funz As New PWKernel.FunzioniProdotti(Login)
            Dim articolo As FunzioniProdotti.Prodotto
            ' The product is looked up by the label's CodiceProdotto with both options False. A
            ' code that is blank after trimming counts as missing.
            articolo = funz.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            If Trim(articolo.Codice) = "" Then
                Throw New Exception("er_PrelevaProdotto")
            End If

            Dim Sezione As ISection
            Sezione = Report.AddSection


            ' A named A5 size with landscape orientation, unlike the explicit numeric size of the
            ' return label.
            Sezione.PageSize = PageSizes.A5
            Sezione.PageOrientation = PageOrientation.Landscape

            Dim StileTesto As New Text.Style(New Font("Arial", 20, FontStyle.Bold), Brushes.Black)


            Dim Tabella As ITable
            Tabella = Sezione.AddTable
            Tabella.Width = New RelativeWidth(100)
            Tabella.Height = New RelativeHeight(100)

            Dim Riga As Table.IRow
            Dim Cella As Table.ICell
            Dim Testo As IText


            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            ' Each row holds a single cell with a fixed width of 100 and a border on every side,
            ' while the table itself spans the full page width.
            Cella.Width = New FixedWidth(100)
            Cella.Borders.All = New Border(Pens.Black)
            Testo = Cella.AddText
            ' Centering is set on the text itself rather than on the cell alignment as in the
            ' return label.
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileTesto
            Testo.AddContent(articolo.Codice)

            Riga = Tabella.AddRow
            Cella = Riga.AddCell
            Cella.Width = New FixedWidth(100)
            Cella.Borders.All = New Border(Pens.Black)
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StileTesto
            ' The second box prints the lot's external lot number.
            Testo.AddContent(LottoProduzione.LottoEsterno)


        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub



#End Region

#End Region


End Class
