' Builds label pages in a Siberix report. Each private method appends one section to the report it
' is given and creates its helper objects from the shared Login, which also names the user when
' errors are logged. The kit label checks the element and product, loads the sales document row
' the label points to, picks the customer's reference for the item and prints it centered on a
' small square page. The delivery-note label loads the note header, the original holder and the
' destination address, reuses or generates and saves the label's code, then prints the name, the
' address, a Code 128 barcode and the code as text. Both methods log any exception and rethrow it.
Imports System.Data.Odbc
Imports PWKernel
Imports TelnoVan.TelnoVan
Imports Siberix.Report

Partial Public Class StampaEtichetta

#Region "Stampa Eticheta - KIT - GALDANEX Interna"
    ''' <summary>
    ''' Works in three steps. It validates the inputs, finds the date of the referenced document
    ''' row, and picks a customer reference. Only then does it lay out a page with a blank spacer
    ''' row above one centered line holding that reference.
    ''' </summary>
    Private Sub Stampa_GALDANEX_KIT_INTERNA(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        ' Every failure, including the explicit "er_" exceptions, ends in the catch below. The
        ' error is logged and passed on to the caller. A label that fails before AddSection
        ' adds no page to the report.
        Try
            ' Preleva le informazioni aggiuntive dell'etichetta kit 
            Dim FunzioneAllestimentiVendita As New PWKernel.FunzioniAllestimentiVendita(Login)
            ' One helper per kind of document that TipoRiferimento can name. Only the helper that
            ' matches the label's type is called below.
            Dim FunzioneDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
            Dim FunzioniFattureVendita As New PWKernel.FunzioniFattureVendita(Login)
            Dim FunzioniPackingList As New PWKernel.FunzioniPackingList(Login)
            ' Preleva l'anagrafica dell'elemento
            Dim AnagraficaElemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.PredefinitoVendita, False, False, False, False, False)
            ' A code that trims to empty means the element lookup found nothing, so the label is
            ' aborted before any page is added.
            If Trim(AnagraficaElemento.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Etichetta.Elemento)
            End If

            ' Today's date as a yyyyMMdd integer is the fallback validity date for the product
            ' reference. The Select Case replaces it with the date of the referenced row.
            ' Reference types with no Case, and packing-list rows that link to neither a DDT row
            ' nor a preparation row, keep today's date.
            Dim DataValiditaReferenzaProdotto As Integer = CInt(DateTime.Now.ToString("yyyyMMdd"))
            ' The product must exist for the label to print, even though only the label's own
            ' product code is passed on to the reference lookup.
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            'Preleva il prodotto dalla tabella
            If Trim(Prodotto.Codice) = "" Then
                Throw New Exception("er_PrelevaProdotto_" & Etichetta.CodiceProdotto)
            End If

            ' Recupera la riga allestimento
            Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = Nothing
            ' Recupera la riga ddt
            Dim RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT = Nothing
            ' Recupera la riga fattura
            Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura = Nothing
            ' Recupera la riga packing list
            Dim RigaPackingList As PWKernel.FunzioniPackingList.RigaPackingList = Nothing

            ' Both stay empty when no reference row is found. The printed text then falls back to
            ' a single space.
            Dim ReferenzaCliente As String = ""
            Dim DescrizioneCliente As String = ""

            ' Each case loads the row the label points to and takes that row's document date. A
            ' row key of zero or less after loading is treated as not found and raises an "er_"
            ' exception.
            Select Case Etichetta.TipoRiferimento
                Case PWKernel.FunzioniEtichette.TipoRiferimento.AllestimentoVendita
                    RigaAllestimento = FunzioneAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                    DataValiditaReferenzaProdotto = RigaAllestimento.DataAllestimento
                Case PWKernel.FunzioniEtichette.TipoRiferimento.DDTVendita
                    RigaDDT = FunzioneDDTVendita.RecuperaRigaDDTVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_" & Etichetta.ChiaveRigaRiferimento)
                    DataValiditaReferenzaProdotto = RigaDDT.DataDDT
                Case PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita
                    RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_" & Etichetta.ChiaveRigaRiferimento)
                    DataValiditaReferenzaProdotto = RigaFattura.DataFattura
                Case PWKernel.FunzioniEtichette.TipoRiferimento.PackingList
                    ' A packing-list row is resolved through the document it came from. The DDT
                    ' row wins when both keys are set, and the preparation row is used only when
                    ' there is no DDT row.
                    RigaPackingList = FunzioniPackingList.RecuperaRigaPackingList(DBData, Etichetta.ChiaveRigaRiferimento)
                    If RigaPackingList.ChiaveRigaDDT > 0 Then
                        RigaDDT = FunzioneDDTVendita.RecuperaRigaDDTVendita(DBData, RigaPackingList.ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        ' The message reports the label's packing-list row key, not the DDT row
                        ' key that failed to load.
                        If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_" & Etichetta.ChiaveRigaRiferimento)
                        DataValiditaReferenzaProdotto = RigaDDT.DataDDT
                    ElseIf RigaPackingList.ChiaveRigaAllestimento > 0 Then
                        RigaAllestimento = FunzioneAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, RigaPackingList.ChiaveRigaAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RigaAllestimento_" & Etichetta.ChiaveRigaRiferimento)
                        DataValiditaReferenzaProdotto = RigaAllestimento.DataAllestimento
                    End If
            End Select

            ' The source of the reference depends on the label type. Preparation rows use the
            ' reference stored on their sales order row, and DDT rows use the reference stored on
            ' the DDT row itself. Every other type uses the product's reference for this element,
            ' valid at the date found above.
            If Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.AllestimentoVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                ' A preparation row with no order row, or an order row with no reference, leaves
                ' the reference empty. It does not fall back to the product reference in the Else
                ' branch.
                If RigaAllestimento.ChiaveRigaOrdine > 0 Then
                    Dim RefProdotto As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimento.ChiaveRigaOrdine)
                    If RefProdotto.Chiave > 0 Then
                        ReferenzaCliente = RefProdotto.CodiceReferenza
                        DescrizioneCliente = RefProdotto.DescrizioneReferenza
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.DDTVendita AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim RefProdotto As PWKernel.FunzioniDDTVendita.ReferenzaRiga = FunzioneDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If RefProdotto.Chiave > 0 Then
                    ReferenzaCliente = RefProdotto.CodiceReferenza
                    DescrizioneCliente = RefProdotto.DescrizioneReferenza
                End If
            Else
                ' For a packing list that came from a DDT with date D, the product reference valid
                ' at D is used. If the packing list has no linked rows, today's date is used
                ' instead.
                Dim RefProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataValiditaReferenzaProdotto)
                If RefProdotto.Chiave > 0 Then
                    ReferenzaCliente = RefProdotto.CodiceReferenzaProdotto
                    DescrizioneCliente = RefProdotto.DescrizioneReferenzaProdotto
                End If
            End If

            ' Crea la sezione della etichetta
            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection()
            ' The page is square, with the same value for height and width, in the report
            ' library's page units.
            Sezione.PageSize.Height = 113
            Sezione.PageSize.Width = 113

            ' Crea lo stile per i testi
            Dim StyleGALDANEX As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' Crea una tabella
            Dim Tabella As Siberix.Report.Table.ITable
            Dim Riga As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText 

            ' The table fills the whole section. Its first row takes 42% of the height, which
            ' pushes the reference line down the page.
            Tabella = Sezione.AddTable
            Tabella.Width = New Siberix.Report.RelativeWidth(100)
            Tabella.Height = New Siberix.Report.RelativeHeight(100)

            ' Aggiunge una riga per inserire un po di spazio
            ' prima della tabella del codice prodotto/articolo
            Riga = Tabella.AddRow()

            ' Aggiunge una cella alla riga
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Height = New Siberix.Report.RelativeHeight(42)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.All = 3

            ' Aggiunge e crea un testo per andare a capo rispetto
            ' al codice della tabella sotto
            Testo = Cella.AddText()
            Testo.Style = StyleGALDANEX
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            ' A single space gives the spacer cell some content, so the row is laid out with its
            ' text style.
            Testo.AddContent(" ")

            ' Aggiunge una riga per la visualizzazione del riferimento del cliente
            Riga = Tabella.AddRow()

            ' Aggiunge una cella alla riga
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Cella.Paddings.All = 3

            ' Aggiunge il testo alla cella per la visualizzazione delle informazioni del
            ' riferimento del cliente
            Testo = Cella.AddText()
            Testo.Style = StyleGALDANEX
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            ' The trailing space keeps the content non-empty even when no reference was found.
            Testo.AddContent(ReferenzaCliente & " ")

        Catch ex As Exception
            ' Logging happens before the bare Throw, which rethrows the same exception to the
            ' caller with its original stack trace.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
#End Region

#Region "Stampa Eticheta - Brivanix - DDTVEN"
    ''' <summary>
    ''' Resolves the DDT header, holder, address, carrier parameters and code in that order, because
    ''' each step feeds the next. The page is built only after the code exists and is saved on the
    ''' label.
    ''' </summary>
    Private Sub Stampa_Lorrenix_DDTVEN(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        Try
            ' Preleva le informazioni aggiuntive dell'etichetta deposito
            Dim FunzioneDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
            Dim FunzioneElementi As New PWKernel.FunzioniElementi(Login)
            Dim FunzioniParametriAggiuntivi As New PWKernel.FunzioniParametriAggiuntivi(Login)
            ' Recupera l'anagrafica della testata
            Dim TestataDDTVendita As New PWKernel.FunzioniDDTVendita.TestataDDTVendita
            ' With no header key, the header stays a freshly constructed default. The holder
            ' lookup below then reads that default's fields.
            If Etichetta.ChiaveTestataRiferimento > 0 Then
                TestataDDTVendita = FunzioneDDTVendita.RecuperaTestataDDTVendita(DBData, Etichetta.ChiaveTestataRiferimento)
                If TestataDDTVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & Etichetta.ChiaveTestataRiferimento)
            End If
            ' Recupera l'anagrafica dell'intestatario dell'elemento
            Dim IntestatarioOriginale As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioneElementi.PrelevaAnagraficaElementi(DBData, TestataDDTVendita.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Destinazione, False, False, False, False, False)
            ' The holder must resolve to a non-empty code. Its company name is printed on the
            ' first row.
            If Trim(IntestatarioOriginale.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataDDTVendita.IntestatarioOriginale)
            End If
            'recupera l'indirizzo di destinazione utilizzato in testata
            Dim AnagraficaIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Nothing
            ' IndirizzoAlternativo holds a numeric address key as a string. A non-numeric value
            ' makes CInt throw, and the catch below logs and rethrows it.
            If TestataDDTVendita.IndirizzoAlternativo <> "" Then
                AnagraficaIndirizzo = FunzioneElementi.PrelevaAnagraficaIndirizzo(DBData, CInt(TestataDDTVendita.IndirizzoAlternativo))
            Else
                ' With no alternative address, the holder's first stored address is used. If the
                ' holder has no addresses, the result is Nothing.
                AnagraficaIndirizzo = If(IntestatarioOriginale.Indirizzi.Count <= 0, CType(Nothing, PWKernel.FunzioniElementi.AnagraficaIndirizzo), CType(IntestatarioOriginale.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo))
            End If
            If Trim(IntestatarioOriginale.Codice) = "" Then Throw New Exception("er_Indirizzo_" & TestataDDTVendita.Chiave)

            ' Preleva la lista dei parametri aggiuntivi per il vettore
            Dim Vettore As New Hashtable
            ' The New ArrayList is replaced at once by the list returned from the parameter lookup
            ' for the DDT's carrier.
            Dim ListaParametri As New ArrayList
            ListaParametri = FunzioniParametriAggiuntivi.RecuperaListaCampoValoreParametri(DBData, "an_enti_pa", PWKernel.FunzioniParametriAggiuntivi.keyType.Elemento, TestataDDTVendita.Vettore, True, 0, "")
            ' The empty loop leaves Vettore bound to the last element of the list. If the list is
            ' empty, it stays the new empty Hashtable. Any element that is not a Hashtable makes
            ' the loop throw an InvalidCastException.
            For Each Vettore In ListaParametri
            Next

            ' Qr eticchetta deposito
            Dim QrEtichetta As String = Etichetta.ChiaveQr
            ' A code already stored on the label is reused as is. This means a reprint shows the
            ' same code, and generation happens only on the first print.
            If Trim(QrEtichetta) = "" Then
                ' genera codice qr
                QrEtichetta = FunzioniEtichette.Etichetta_DDTVEN(TestataDDTVendita, Vettore)
                If Trim(QrEtichetta) = "" Then
                    Throw New Exception("er_Lorrenix_Etichetta_DDTVEN_" & TestataDDTVendita.Chiave)
                End If
                ' inserisce il codice QR sulla etichetta
                If FunzioniEtichette.ModificaEtichetta(DBData, Etichetta.Chiave, Etichetta.Quantita, QrEtichetta) = False Then
                    ' The generated code is written back to the label with its quantity unchanged.
                    ' If the write fails, the exception is raised before the page is added, so
                    ' nothing is printed with a code that was not stored.
                    Throw New Exception("er_ModificaEtichetta_" & Etichetta.Chiave)
                End If
            End If


            ' Crea la sezione della pagina
            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection()
            ' The page is wider than it is tall, even though the orientation is set to Portrait.
            ' The size is given explicitly in the report library's units.
            Sezione.PageSize.Width = 602.8
            Sezione.PageSize.Height = 422.5
            Sezione.PageOrientation = PageOrientation.Portrait
            ' Font del barcode
            Dim StyleBarcode As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("BC C128 Narrow", 115, IndirizzoCartellaFont & "/c128n.ttf"), Siberix.Graphics.Brushes.Black)
            ' Font testi
            Dim StyleTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 26), Siberix.Graphics.Brushes.Black)
            Dim StyleTestoGrassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 26, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' intestazione
            Dim Head As Siberix.Report.Section.IHeader = Sezione.AddHeader()
            ' Repeat makes the header appear on every page of this section if the content runs
            ' past one page.
            Head.Repeat = True
            Head.Height = 80

            ' The logo is optional. When the file is missing, the header stays empty and keeps its
            ' reserved height.
            Dim FileLogoAzienda As String = Utility.CreatePath(TypePath.Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If System.IO.File.Exists(FileLogoAzienda) Then
                Dim LogoAzienda = New Siberix.Graphics.Image(FileLogoAzienda)
                ' Inserisce l'immagine all'interno dell'header spostata a destra per lasciare spazio al titolo della pagina
                Dim LImage As Siberix.Report.IImage = Head.AddImage(LogoAzienda, 400, 25)
                ' The logo is placed at offset 400,25 inside the header and forced to 110 by 55,
                ' whatever the image file's own size.
                LImage.Width = New Siberix.Report.FixedWidth(110)
                LImage.Height = New Siberix.Report.FixedHeight(55)
            End If

            Dim Tabella As Siberix.Report.Table.ITable
            Dim Riga As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText
            Dim Immagine As Siberix.Report.IImage

            ' The top padding of 30 leaves room below the header before the first text row.
            Tabella = Sezione.AddTable()
            Tabella.Width = New Siberix.Report.RelativeWidth(100)
            Tabella.Height = New Siberix.Report.RelativeHeight(100)
            Tabella.Paddings.Top = 30

            ' -----------------------------
            ' rag soc 1
            ' -----------------------------

            ' Aggiunge una riga
            Riga = Tabella.AddRow()

            'Cella margine sn
            Cella = Riga.AddCell()
            ' Each row starts with an empty cell that acts as a left margin, and the two widths
            ' always add up to 100. Here they are 10 and 90; the barcode row uses 15 and 85, and
            ' the code text row uses 25 and 75.
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            'Cella rag soc
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(90)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Aggiunge un testo
            Testo = Cella.AddText()
            Testo.Style = StyleTestoGrassetto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' The company name comes from the original holder of the DDT, not from the destination
            ' address.
            Testo.AddContent(IntestatarioOriginale.RagioneSociale)

            ' -----------------------------
            ' indirizzo
            ' -----------------------------

            ' Aggiunge una riga
            Riga = Tabella.AddRow()
            Riga.Spacings.Top = 16

            'Cella margine sn
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            'Cella rag soc
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(90)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Aggiunge un testo
            Testo = Cella.AddText()
            Testo.Style = StyleTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' The street comes from the address chosen above: the alternative address when the
            ' header has one, otherwise the holder's first address.
            Testo.AddContent(AnagraficaIndirizzo.Via)

            ' -----------------------------
            ' CAP città Provincia
            ' -----------------------------

            ' Aggiundi una riga
            Riga = Tabella.AddRow()
            Riga.Spacings.Top = 16

            'Cella margine sn
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(10)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            'Cella rag soc
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(90)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Aggiunge un testo
            Testo = Cella.AddText()
            Testo.Style = StyleTestoGrassetto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' The postcode, locality and province are joined with single spaces into one bold
            ' line.
            Testo.AddContent(AnagraficaIndirizzo.CAP & " " & AnagraficaIndirizzo.Localita & " " & AnagraficaIndirizzo.Provincia)


            ' -----------------------------
            ' codice a barre DDT
            ' -----------------------------

            ' Aggiunge una riga
            Riga = Tabella.AddRow()
            Riga.Spacings.Top = 16

            'Cella margine sn
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(15)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            'Cella rag soc
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(85)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            ' genera il codice a barre
            Dim Bc As New OnBarcode.Barcode.Linear()
            ' Although the variable is named QR, the code is drawn as a linear Code 128 barcode.
            ' Its data is the same string that is stored on the label and printed as text below
            ' it.
            Bc.Type = OnBarcode.Barcode.BarcodeType.CODE128
            Bc.Data = QrEtichetta
            Bc.UOM = OnBarcode.Barcode.UnitOfMeasure.CM
            ' The barcode is generated at 14.3 by 3.0 centimeters, as set by UOM.
            Bc.BarcodeHeight = 3.0
            Bc.BarcodeWidth = 14.3
            Bc.X = 1
            Bc.Y = 90
            ' The bitmap from drawBarcode is wrapped as a Siberix image. On the page it is forced
            ' to a fixed 450 by 90, so the generated size does not decide the printed size.
            Dim BarCode As New Siberix.Graphics.Image(Bc.drawBarcode())
            Immagine = Cella.AddImage(BarCode)
            Immagine.Width = New Siberix.Report.FixedWidth(450)
            Immagine.Height = New Siberix.Report.FixedHeight(90)

            ' Aggiunge il testo codice qr
            Riga = Tabella.AddRow()
            Riga.Spacings.Top = 16

            'Cella margine sn
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(25)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left

            'Cella rag soc
            Cella = Riga.AddCell()
            Cella.Width = New Siberix.Report.RelativeWidth(75)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            Cella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Aggiunge un testo
            Testo = Cella.AddText()
            Testo.Style = StyleTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            ' The code is repeated in plain text under the barcode, in regular weight.
            Testo.AddContent(QrEtichetta)

        Catch ex As Exception
            ' As in the kit label, the exception is logged with the current user and rethrown
            ' unchanged.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub
#End Region

End Class
