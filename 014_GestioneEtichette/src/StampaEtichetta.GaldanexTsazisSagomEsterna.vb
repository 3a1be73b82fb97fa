' Builds two label layouts and appends each one as a new section to a caller-supplied Siberix
' report. Both use an open ODBC connection, the font folder path and the class's Login. The first
' label reads the referenced sales row, chosen by Etichetta.TipoRiferimento (preparation,
' delivery-note or invoice row). It takes a net weight in proportion to the label quantity, adds
' packaging component weights to get a gross weight, and prints both. The second label resolves a
' reference code and a previous reference, then prints them with CODE128 barcodes, the product
' code and the quantity. Any error in either method is logged and rethrown to the caller.
Imports PWKernel
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniEtichette
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Drawing.Text


Partial Public Class StampaEtichetta

#Region "Dichiarazioni"

    'Dichiarazioni usate nelle stampe

#End Region

#Region "Stampa Etichetta"

    ''' <summary>
    ''' Computes the net and gross weight for the quantity on the label and prints them under a
    ''' large BOX heading. The weights come only from the row type matched in the Select Case, which
    ''' has no Else branch. For any other TipoRiferimento both weights stay 0 and the label still
    ''' prints zeros.
    ''' </summary>
    Private Sub Stampa_GALDANEX_TSAZIS_PESIESTER(ByRef DBData As OdbcConnection,
                                 ByRef Report As Siberix.Report.Report,
                                 ByVal Etichetta As FunzioniEtichette.Etichetta,
                                 ByVal IndirizzoCartellaFont As String)
        Try

            ' One product-lookup helper serves all three branches and reads the weight of each
            ' packaging component.
            Dim FunzProd As New FunzioniProdotti(Login)

            Dim DatoProdotto As FunzioniProdotti.Prodotto
            ' PesoNettoEtichetta holds the label's net weight. PesoEtichetta starts equal to it
            ' and then accumulates packaging weights, so by the end it is the gross weight.
            Dim PesoNettoEtichetta As Decimal = 0
            Dim PesoLordoEtichetta As Decimal = 0
            Dim PesoEtichetta As Decimal = 0

            ' Recupero le informazioni per l'etichetta
            Select Case Etichetta.TipoRiferimento
                ' The three branches are identical except for the row and packaging types they
                ' read. A change to the weight logic in one must be repeated in the other two, or
                ' labels will differ by document type.
                Case TipoRiferimento.tr_RigaAllestimento

                    Dim FunzAlle As New FunzioniAllestimentiVendita(Login)
                    Dim DatieAll As FunzioniAllestimentiVendita.RigaAllestimento
                    DatieAll = FunzAlle.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.mrn_Nessuna)

                    ' A key of 0 or less means the row was not found. The fixed error code is then
                    ' caught below, logged and rethrown, so nothing is printed for this label.
                    If Not DatieAll.Chiave > 0 Then
                        Throw New Exception("er_RecuperaRigaAllestimentoVendita")
                    End If

                    ' Net weight is the row's weight per unit times the label quantity. A row with
                    ' Peso 120 and Quantita 60, on a label of 25, gives 120 / 60 * 25 = 50. The
                    ' row's Quantita must be non-zero, because Decimal division by zero throws and
                    ' ends in the catch.
                    PesoNettoEtichetta = (DatieAll.Peso / DatieAll.Quantita) * Etichetta.Quantita
                    PesoEtichetta = PesoNettoEtichetta

                    Dim Imballo As FunzioniAllestimentiVendita.ImballoRigaAllestimento = Nothing

                    ' Packaging entries of the same row. Both loops below cast each item, so every
                    ' entry must be an ImballoRigaAllestimento.
                    Dim ListaImballi As ArrayList = FunzAlle.RecuperaImballiRigaAllestimento(DBData, Etichetta.ChiaveRigaRiferimento)

                    ' Prima cerco il bancale
                    For Each InfoImb In ListaImballi

                        ' The first entry with a blank component code is taken as the header
                        ' packaging. Exit For keeps the first such entry when there are several.
                        If Trim(CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).CodiceComponente) = "" Then
                            Imballo = CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento)
                            Exit For
                        End If

                    Next

                    ' Second pass: only entries that have a component code and share the header's
                    ' ChiaveImballo add weight. Entries with a blank code or with another
                    ' packaging key are skipped.
                    For Each InfoImb In ListaImballi

                        If Trim(CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).CodiceComponente) <> "" AndAlso Imballo.ChiaveImballo = CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).ChiaveImballo Then

                            ' Each component is read as a product to get its weight. A blank
                            ' Codice means the lookup found nothing, and the whole label fails
                            ' with er_PrelevaProdotto.
                            DatoProdotto = FunzProd.PrelevaProdotto(DBData, CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).CodiceComponente, False, False)

                            If Not Trim(DatoProdotto.Codice) <> "" Then
                                Throw New Exception("er_PrelevaProdotto")
                            Else
                                ' The product weight is passed with its unit to
                                ' Utility.ConversionePesoProdotti, and the result is used as the
                                ' weight of one component piece.
                                Dim DatoPesoProd As Decimal = Utility.ConversionePesoProdotti(DatoProdotto.UnitaMisuraPeso, DatoProdotto.Peso)

                                ' A secondary-packaging component is added once per label,
                                ' whatever the quantity. Every other component type is multiplied
                                ' by the number of packages the label quantity needs.
                                If CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).TipoComponente = TipoComponenteGruppoImballi.tci_ImballoSecondario Then

                                    PesoEtichetta += DatoPesoProd

                                Else

                                    ' Packages needed is the label quantity divided by the
                                    ' component capacity, and the result may be fractional: 25
                                    ' pieces with capacity 10 gives 2.5. Capacity must be non-zero
                                    ' for the same reason as the row quantity.
                                    Dim NumeroImballi As Decimal = Etichetta.Quantita / CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).CapacitaImballo

                                    ' With a rounding multiple of 0 or less the fractional count
                                    ' is kept. In that case 2.5 packages add 2.5 times the
                                    ' component weight.
                                    If CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).MultiploArrotondamento > 0 Then

                                        ' A remainder means the count is not a whole multiple, so
                                        ' it is raised to the next multiple. With multiple 1, 2.5
                                        ' becomes trunc(2.5)*1+1 = 3; with multiple 2 it becomes
                                        ' trunc(1.25)*2+2 = 4. An exact multiple, such as 4 with
                                        ' multiple 2, goes to the Else and stays 4.
                                        If NumeroImballi Mod CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).MultiploArrotondamento > 0 Then
                                            NumeroImballi = (Math.Truncate(NumeroImballi / CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).MultiploArrotondamento) * CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).MultiploArrotondamento) + CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).MultiploArrotondamento
                                        Else
                                            NumeroImballi = Math.Truncate(NumeroImballi / CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).MultiploArrotondamento) * CType(InfoImb, FunzioniAllestimentiVendita.ImballoRigaAllestimento).MultiploArrotondamento
                                        End If

                                    End If

                                    ' Continuing the example: 3 packages of a 0.2 component add
                                    ' 0.6. With a 0.4 secondary component also present, the gross
                                    ' weight becomes 50 + 0.4 + 0.6 = 51.0.
                                    PesoEtichetta += (DatoPesoProd * NumeroImballi)

                                End If

                            End If

                        End If

                    Next

                ' Same calculation as the preparation branch, reading a delivery-note row and its
                ' packaging entries. A missing row raises its own error code.
                Case TipoRiferimento.tr_RigaDDT

                    Dim FunzDDTV As New FunzioniDDTVendita(Login)
                    Dim DatiDDT As FunzioniDDTVendita.RigaDDT
                    DatiDDT = FunzDDTV.RecuperaRigaDDTVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.mrn_Nessuna)

                    If Not DatiDDT.Chiave > 0 Then
                        Throw New Exception("er_RecuperaRigaDDTVendita")
                    End If

                    PesoNettoEtichetta = (DatiDDT.Peso / DatiDDT.Quantita) * Etichetta.Quantita
                    PesoEtichetta = PesoNettoEtichetta

                    Dim Imballo As FunzioniDDTVendita.ImballoRigaDDT = Nothing

                    Dim ListaImballi As ArrayList = FunzDDTV.RecuperaImballiRigaDDT(DBData, Etichetta.ChiaveRigaRiferimento)

                    ' Prima cerco il bancale
                    For Each InfoImb In ListaImballi

                        If Trim(CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).CodiceComponente) = "" Then
                            Imballo = CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT)
                            Exit For
                        End If

                    Next

                    For Each InfoImb In ListaImballi

                        If Trim(CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).CodiceComponente) <> "" AndAlso Imballo.ChiaveImballo = CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).ChiaveImballo Then

                            DatoProdotto = FunzProd.PrelevaProdotto(DBData, CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).CodiceComponente, False, False)

                            If Not Trim(DatoProdotto.Codice) <> "" Then
                                Throw New Exception("er_PrelevaProdotto")
                            Else
                                Dim DatoPesoProd As Decimal = Utility.ConversionePesoProdotti(DatoProdotto.UnitaMisuraPeso, DatoProdotto.Peso)

                                If CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).TipoComponente = TipoComponenteGruppoImballi.tci_ImballoSecondario Then

                                    PesoEtichetta += DatoPesoProd

                                Else

                                    Dim NumeroImballi As Decimal = Etichetta.Quantita / CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).CapacitaImballo

                                    If CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).MultiploArrotondamento > 0 Then

                                        If NumeroImballi Mod CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).MultiploArrotondamento > 0 Then
                                            NumeroImballi = (Math.Truncate(NumeroImballi / CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).MultiploArrotondamento) * CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).MultiploArrotondamento) + CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).MultiploArrotondamento
                                        Else
                                            NumeroImballi = Math.Truncate(NumeroImballi / CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).MultiploArrotondamento) * CType(InfoImb, FunzioniDDTVendita.ImballoRigaDDT).MultiploArrotondamento
                                        End If

                                    End If

                                    PesoEtichetta += (DatoPesoProd * NumeroImballi)

                                End If

                            End If

                        End If

                    Next

                ' Same calculation again for an invoice row and its packaging entries, with its
                ' own error code when the row is missing.
                Case TipoRiferimento.tr_RigaFattura

                    Dim FunzFattV As New FunzioniFattureVendita(Login)
                    Dim DatiFatt As FunzioniFattureVendita.RigaFattura
                    DatiFatt = FunzFattV.RecuperaRigaFatturaVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.mrn_Nessuna)

                    If Not DatiFatt.Chiave > 0 Then
                        Throw New Exception("er_RecuperaRigaFatturaVendita")
                    End If

                    PesoNettoEtichetta = (DatiFatt.Peso / DatiFatt.Quantita) * Etichetta.Quantita
                    PesoEtichetta = PesoNettoEtichetta

                    Dim Imballo As FunzioniFattureVendita.ImballoRigaFattura = Nothing

                    Dim ListaImballi As ArrayList = FunzFattV.RecuperaImballiRigaFattura(DBData, Etichetta.ChiaveRigaRiferimento)

                    ' Prima cerco il bancale
                    For Each InfoImb In ListaImballi

                        If Trim(CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).CodiceComponente) = "" Then
                            Imballo = CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura)
                            Exit For
                        End If

                    Next

                    For Each InfoImb In ListaImballi

                        If Trim(CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).CodiceComponente) <> "" AndAlso Imballo.ChiaveImballo = CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).ChiaveImballo Then

                            DatoProdotto = FunzProd.PrelevaProdotto(DBData, CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).CodiceComponente, False, False)

                            If Not Trim(DatoProdotto.Codice) <> "" Then
                                Throw New Exception("er_PrelevaProdotto")
                            Else
                                Dim DatoPesoProd As Decimal = Utility.ConversionePesoProdotti(DatoProdotto.UnitaMisuraPeso, DatoProdotto.Peso)

                                If CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).TipoComponente = TipoComponenteGruppoImballi.tci_ImballoSecondario Then

                                    PesoEtichetta += DatoPesoProd

                                Else

                                    Dim NumeroImballi As Decimal = Etichetta.Quantita / CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).CapacitaImballo

                                    If CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).MultiploArrotondamento > 0 Then

                                        If NumeroImballi Mod CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).MultiploArrotondamento > 0 Then
                                            NumeroImballi = (Math.Truncate(NumeroImballi / CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).MultiploArrotondamento) * CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).MultiploArrotondamento) + CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).MultiploArrotondamento
                                        Else
                                            NumeroImballi = Math.Truncate(NumeroImballi / CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).MultiploArrotondamento) * CType(InfoImb, FunzioniFattureVendita.ImballoRigaFattura).MultiploArrotondamento
                                        End If

                                    End If

                                    PesoEtichetta += (DatoPesoProd * NumeroImballi)

                                End If

                            End If

                        End If

                    Next


            End Select

            ' Each call appends a new section to the shared report, so every call yields one more
            ' label. The 130 by 200 size matches the reference label below.
            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection()
            Sezione.PageSize.Height = 130
            Sezione.PageSize.Width = 200

            ' Definizione stili
            Dim SintileBarcode As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Siberix.Graphics.Brushes.Black)
            ' The 30-point bold style prints the BOX heading. The 10-point bold style prints both
            ' the weight captions and their values.
            Dim SintileCode128 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 30, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTestoInfoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)


            ' The layout is one table filling the whole section: a full-width heading row, then
            ' two rows split 60/40 between caption and value.
            Dim table As Siberix.Report.Table.ITable = Sezione.AddTable()
            table.Width = New Siberix.Report.RelativeWidth(100)
            table.Height = New Siberix.Report.RelativeHeight(100)
            Dim row As Siberix.Report.Table.IRow = table.AddRow()
            Dim cell As Siberix.Report.Table.ICell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(100)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Left = 4
            cell.Paddings.Top = 2
            ' The larger bottom padding separates the heading from the two weight rows.
            cell.Paddings.Bottom = 20
            Dim text As Siberix.Report.Text.IText = cell.AddText()
            text.Style = SintileCode128
            text.Alignment = Siberix.Report.TextAlignment.Left
            text.AddContent("BOX")

            row = table.AddRow()
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(60)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Left = 4
            cell.Paddings.Top = 2
            cell.Paddings.Bottom = 2
            text = cell.AddText()
            text.Style = StileTestoInfoBold
            text.Alignment = Siberix.Report.TextAlignment.Left
            text.AddContent("NET WEIGHT KGS")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(40)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.All = 2
            text = cell.AddText()
            text.Style = StileTestoInfoBold
            text.Alignment = Siberix.Report.TextAlignment.Left
            ' Format N uses the current culture's group separator and default decimal count, so a
            ' weight of 50 may print as 50.00, depending on the culture.
            text.AddContent(PesoNettoEtichetta.ToString("N"))

            row = table.AddRow()
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(60)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Left = 4
            cell.Paddings.Top = 2
            cell.Paddings.Bottom = 2
            text = cell.AddText()
            text.Style = StileTestoInfoBold
            text.Alignment = Siberix.Report.TextAlignment.Left
            text.AddContent("GROSS WEIGHT KGS")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(40)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.All = 2
            text = cell.AddText()
            text.Style = StileTestoInfoBold
            text.Alignment = Siberix.Report.TextAlignment.Left
            ' The gross weight printed here is the net weight plus all the packaging weight added
            ' in the loops above.
            text.AddContent(PesoEtichetta.ToString("N"))


        Catch Ecc As Exception
            ' Errors are logged and passed on to the caller.
            Utility.LogRecord(Ecc, Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Prints an identification label with a company header, the product code, a reference code and
    ''' its CODE128 barcode, a previous reference with its barcode when one exists, and the label
    ''' quantity. Unlike the weight label, only a missing preparation row raises an error. A missing
    ''' reference just leaves its field blank.
    ''' </summary>
    Private Sub Stampa_GALDANEX_SAGOM_ESTERNA(ByRef DBData As OdbcConnection,
                             ByRef Report As Siberix.Report.Report,
                             ByVal Etichetta As FunzioniEtichette.Etichetta,
                                 ByVal IndirizzoCartellaFont As String)

        'DATI ETICHETTA COMUNI
        Try
            ' Element master data is read here so that DatiElemento.Codice can be passed to the
            ' previous-reference lookup further down.
            Dim DatiElemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.mri_Nessuno, False, False, False, False, False)
            ' Today's date as an eight-digit year-month-day integer. It is used only as the date
            ' for the product reference lookup in the fallback branch.
            Dim DataCorrente As Integer = CInt(System.DateTime.Now.ToString("yyyyMMdd"))
            ' Both reference fields start empty and stay empty whenever a lookup returns a key of
            ' 0 or less.
            Dim CodiceRefOrd As String = ""
            Dim DescrizioneRefOrd As String = ""
            Dim CodiceRefOldGALDANEX As String = ""

            ' Recupero le informazioni per l'etichetta
            If Etichetta.TipoRiferimento = TipoRiferimento.tr_RigaAllestimento AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                Dim DatieAll As FunzioniAllestimentiVendita.RigaAllestimento
                DatieAll = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, FunzioniCommenti.ModalitaRestituzioneNota.mrn_Nessuna)

                If Not DatieAll.Chiave > 0 Then
                    ' Unlike the other branches, a missing preparation row stops the label. The
                    ' row key is appended to the error code so the log shows which row failed.
                    Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Etichetta.ChiaveRigaRiferimento)
                Else
                    ' A preparation row points to its sales order row, and the reference is read
                    ' from that order row. A preparation row with no order row leaves the
                    ' reference empty.
                    If DatieAll.ChiaveRigaOrdine > 0 Then
                        Dim DatiRif As FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, DatieAll.ChiaveRigaOrdine)

                        If DatiRif.Chiave > 0 Then
                            CodiceRefOrd = DatiRif.CodiceReferenza
                            DescrizioneRefOrd = DatiRif.DescrizioneReferenza
                        End If

                    End If

                End If

            ElseIf Etichetta.TipoRiferimento = TipoRiferimento.tr_RigaDDT AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                ' For delivery-note rows the reference is read directly with the label's row key.
                ' A missing reference is not treated as an error.
                Dim Datirif As FunzioniDDTVendita.ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)

                If Datirif.Chiave > 0 Then
                    CodiceRefOrd = Datirif.CodiceReferenza
                    DescrizioneRefOrd = Datirif.DescrizioneReferenza
                End If

            ElseIf Etichetta.TipoRiferimento = TipoRiferimento.tr_RigaFattura AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                ' Invoice rows are handled the same way as delivery-note rows.
                Dim Datirif As FunzioniFattureVendita.ReferenzaRiga = FunzioniFattureVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)

                If Datirif.Chiave > 0 Then
                    CodiceRefOrd = Datirif.CodiceReferenza
                    DescrizioneRefOrd = Datirif.DescrizioneReferenza
                End If

            Else

                ' Fallback when the type is none of the three, or when the row key is 0 or less.
                ' The reference is then looked up by product code and element, for the current
                ' date.
                Dim DatiRif As FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataCorrente)

                If DatiRif.Chiave > 0 Then
                    CodiceRefOrd = DatiRif.CodiceReferenzaProdotto
                    DescrizioneRefOrd = DatiRif.DescrizioneReferenzaProdotto
                End If

            End If

            ' The previous reference is looked up for every label, whatever the reference type. An
            ' empty result hides the OLD caption and its barcode further down.
            CodiceRefOldGALDANEX = FunzioniProdotti.RecuperaPenultimaReferenza(DBData, Etichetta.CodiceProdotto, DatiElemento.Codice)

            ' Same 130 by 200 page as the weight label, appended as one more section of the same
            ' report.
            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection()
            Sezione.PageSize.Height = 130
            Sezione.PageSize.Width = 200

            ' Definizione stili
            Dim CodiceSintileBarcode As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("BC C128 Narrow", 24, IndirizzoCartellaFont & "/c128n.ttf"), Siberix.Graphics.Brushes.Black)
            ' The 6-point styles print the two header lines. The 14-point pair separates captions
            ' (light) from values (bold).
            Dim StileTestoPiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTestoPiccoloLight As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim StileTestoInfolight As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 14), Siberix.Graphics.Brushes.Black)
            Dim StileTestoInfoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 14, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)


            Dim table As Siberix.Report.Table.ITable = Sezione.AddTable()
            table.Width = New Siberix.Report.RelativeWidth(100)
            table.Height = New Siberix.Report.RelativeHeight(100)
            Dim row As Siberix.Report.Table.IRow = table.AddRow()
            Dim cell As Siberix.Report.Table.ICell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(100)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Top = 4
            cell.Paddings.Left = 4
            Dim text As Siberix.Report.Text.IText = cell.AddText()
            text.Style = StileTestoPiccolo
            text.Alignment = Siberix.Report.TextAlignment.Left
            ' Two fixed header lines in small type open the label, above the code rows.
            text.AddContent("MiriVan S.r.l.")

            row = table.AddRow()
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(100)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Top = 1
            cell.Paddings.Left = 4
            cell.Paddings.Bottom = 3
            text = cell.AddText()
            text.Style = StileTestoPiccoloLight
            text.Alignment = Siberix.Report.TextAlignment.Left
            text.AddContent("Sealing Technology")

            row = table.AddRow()
            cell = row.AddCell()
            ' From here on, caption and value rows split the table width 35/65.
            cell.Width = New Siberix.Report.RelativeWidth(35)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Left = 4
            cell.Paddings.Bottom = 1
            cell.Paddings.Top = 2
            text = cell.AddText()
            text.Style = StileTestoInfolight
            text.Alignment = Siberix.Report.TextAlignment.Left
            text.AddContent("Ref. GALDANEX")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(65)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Horizontal = 2
            cell.Paddings.Bottom = 1
            cell.Paddings.Top = 2
            text = cell.AddText()
            text.Style = StileTestoInfoBold
            text.Alignment = Siberix.Report.TextAlignment.Left
            ' The product code is printed exactly as it is stored on the label, with no lookup.
            text.AddContent(Etichetta.CodiceProdotto)

            row = table.AddRow()
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(35)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Left = 4
            cell.Paddings.Vertical = 2
            text = cell.AddText()
            text.Style = StileTestoInfolight
            text.Alignment = Siberix.Report.TextAlignment.Left
            text.AddContent("Ref.")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(65)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Horizontal = 2
            cell.Paddings.Vertical = 2
            text = cell.AddText()
            text.Style = StileTestoInfoBold
            text.Alignment = Siberix.Report.TextAlignment.Left
            ' The trailing space means the cell always gets non-empty content, even when no
            ' reference was found.
            text.AddContent(CodiceRefOrd & " ")

            row = table.AddRow()
            cell = row.AddCell()
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HCenter
            ' The reference is also encoded as a CODE128 barcode with ShowText off, because the
            ' readable code is already printed in the row above.
            Dim CodBar As New OnBarcode.Barcode.Linear
            CodBar.Type = OnBarcode.Barcode.BarcodeType.CODE128
            CodBar.Data = CodiceRefOrd
            CodBar.BarcodeHeight = 5
            CodBar.BarcodeWidth = 10
            CodBar.X = 1
            CodBar.Y = 40
            CodBar.ShowText = False
            ' drawBarcode renders the barcode to an image. The image is wrapped for the report and
            ' sized to 95% of the cell width at a fixed height of 14.
            Dim image As New Siberix.Graphics.Image(CodBar.drawBarcode())
            Dim img As Siberix.Report.IImage = cell.AddImage(image)
            img.Width = New Siberix.Report.RelativeWidth(95)
            img.Height = New Siberix.Report.FixedHeight(14)


            row = table.AddRow()
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(35)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Left = 4
            cell.Paddings.Bottom = 2
            cell.Paddings.Top = 4
            text = cell.AddText()
            text.Style = StileTestoInfolight
            text.Alignment = Siberix.Report.TextAlignment.Left

            ' The OLD caption appears only when a previous reference exists. Otherwise a single
            ' space keeps the caption cell non-empty.
            If CodiceRefOldGALDANEX <> "" Then
                text.AddContent("Ref. OLD")
            Else
                text.AddContent(" ")
            End If

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(65)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Horizontal = 2
            cell.Paddings.Bottom = 2
            cell.Paddings.Top = 4
            text = cell.AddText()
            text.Style = StileTestoInfoBold
            text.Alignment = Siberix.Report.TextAlignment.Left

            ' The same trailing space as the current reference, so the value cell is never empty.
            text.AddContent(CodiceRefOldGALDANEX & " ")

            row = table.AddRow()
            cell = row.AddCell()
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HCenter
            CodBar = New OnBarcode.Barcode.Linear
            CodBar.Type = OnBarcode.Barcode.BarcodeType.CODE128
            CodBar.Data = CodiceRefOldGALDANEX
            CodBar.BarcodeHeight = 5
            CodBar.BarcodeWidth = 10
            CodBar.X = 1
            CodBar.Y = 40
            CodBar.ShowText = False
            ' A barcode is drawn only when a previous reference exists. Otherwise a blank text
            ' cell with a fixed height of 12 takes its place in the row.
            If CodiceRefOldGALDANEX <> "" Then
                image = New Siberix.Graphics.Image(CodBar.drawBarcode())
                img = cell.AddImage(image)
            Else
                cell.Height = New Siberix.Report.FixedHeight(12)
                text = cell.AddText()
                text.AddContent(" ")
            End If

            img.Width = New Siberix.Report.RelativeWidth(95)
            img.Height = New Siberix.Report.FixedHeight(14)


            row = table.AddRow()
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(35)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Left = 4
            cell.Paddings.Vertical = 2
            text = cell.AddText()
            text.Style = StileTestoInfolight
            text.Alignment = Siberix.Report.TextAlignment.Left
            text.AddContent("Quantity")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(65)
            cell.Alignment.Vertical = Siberix.Report.Alignment.VCenter
            cell.Alignment.Horizontal = Siberix.Report.Alignment.HLeft
            cell.Paddings.Horizontal = 2
            cell.Paddings.Top = 2
            text = cell.AddText()
            text.Style = StileTestoInfoBold
            text.Alignment = Siberix.Report.TextAlignment.Left
            ' Format N0 prints the quantity with no decimals and with the culture's group
            ' separator, so 1500 prints as 1,500 in an English culture.
            text.AddContent(Etichetta.Quantita.ToString("N0"))

        Catch Ecc As Exception
            ' As in the weight label, errors are logged and passed on to the caller.
            Utility.LogRecord(Ecc, Login.Utente)
            Throw
        End Try
    End Sub


#End Region

End Class
