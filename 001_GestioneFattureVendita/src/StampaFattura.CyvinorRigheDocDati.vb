' Fills the body of an invoice PDF table with one row per printable item, using seven bordered
' cells whose relative widths (50, 4, 10, 11, 8, 12, 5) add up to 100. Each row holds a
' description, unit, quantity, price, discounts, amount and VAT code. The main method first writes
' header notes, then each invoice line, then footer notes, and finally any VAT exemption text.
' Around each line it may call the DDT and reference helpers with the same table, then the
' detail-note method below. While walking the lines it adds taxable amounts per VAT code into the
' caller's ElencoImponibili.
Imports PWKernel
Imports Siberix.Report
Imports Siberix.Report.BarCode
Imports Siberix.Graphics
Imports PdfSharp.Pdf
Imports System

Partial Public Class StampaFattura

#Region "Aggiunta dati righe fattura su tabella fact.Report"
    ''' <summary>
    ''' Rows are appended to Table in a fixed order: header notes, invoice lines with their
    ''' references and notes, footer notes, then the exemption note. ElencoImponibili is never
    ''' cleared here, so any entries the caller already holds are added to rather than replaced. The
    ''' helper objects are built from the class's Login, which also supplies the language used to
    ''' choose product descriptions.
    ''' </summary>
    Private Sub Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        Try
            Dim FunzioneProdotti As New FunzioniProdotti(Login)

            ' StyleStandard is used for almost all text; StyleTitolo (bold) is used only for the
            ' VAT exemption note at the end.
            Dim StyleStandard As New Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim StyleTitolo As New Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)

            Dim Riga As Table.IRow
            Dim Cella As Table.ICell
            Dim Testo As Text.IText

            'Preleva note di testata (poste in fondo alle righe prodotti) da riportare su fattura
            Dim ListaNoteTestata As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TestoSemplice, FunzioniCommenti.NoteDaRecuperare.Nessuno)

            ' A note is printed before the lines only when POSIZIONE is exactly "TESTATA" and
            ' FATTURA is "true" in any case. Appending "" turns a missing field into an empty
            ' string, so such notes are skipped instead of failing. The POSIZIONE test is
            ' case-sensitive, while the FATTURA test is not.
            For Each NotaTesta As FunzioniCommenti.Nota In ListaNoteTestata
                If (NotaTesta.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" Then
                    If (NotaTesta.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                        ''aggiungo una riga di dati
                        Riga = Table.AddRow

                        ' The note text occupies only the wide first cell. The six cells after it
                        ' stay empty but keep their right borders, so the table's vertical column
                        ' lines run unbroken through note rows.
                        Cella = Riga.AddCell
                        Cella.Width = New RelativeWidth(50)
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Bottom

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Alignment.Left
                        Testo.Style = StyleStandard
                        Testo.AddContent(NotaTesta.Nota)

                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(4)

                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(11)

                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(8)


                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(12)
                        Cella.Borders.Right = New Border(Pens.Black)

                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(5)
                        Cella.Borders.Right = New Border(Pens.Black)

                    End If
                End If
            Next


            ''esegui la query per prelevare le righe della fattura
            Dim DDTLetto As String = ""
            ' DDTLetto and the four variables below remember the group printed by the previous
            ' line. They are compared only with the line just before, so a DDT or reference that
            ' comes back after an interruption is printed again.
            Dim CommessaLetta As String = ""
            Dim OffertaLetta As String = ""
            Dim Riferimenti As String = ""
            Dim DataRiferimento As Integer = 0
            ' The loop keeps the order in which the lines are returned, and all grouping decisions
            ' depend on that order.
            Dim ListaRigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Nessuno, "", "")
            Dim FunzioneOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim FunzioneLegami As New FunzioniLegami(Login)
            Dim FunzioneOfferteVendita As New FunzioniOfferteVendita(Login)
            For Each Riga_Fattura As FunzioniFattureVendita.RigaFattura In ListaRigheFattura
                ' When the DDT key changes, the remembered reference values are reset. The first
                ' line of the new DDT therefore prints its reference block unless its own
                ' references are empty, its reference date is 0, and it has no order data.
                If DDTLetto <> Riga_Fattura.ChiaveDDT.ToString Then
                    DDTLetto = Riga_Fattura.ChiaveDDT.ToString
                    Riferimenti = ""
                    DataRiferimento = 0
                    CommessaLetta = ""
                    OffertaLetta = ""
                    ' The key is compared as a string and parsed back to an integer. A key of 0 or
                    ' less means the line has no DDT, and the DDT reference helper is not called.
                    If Integer.Parse(DDTLetto) > 0 Then Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RiferimentiDDT(DBData, Table, CInt(DDTLetto))
                End If

                '' In presenza di riferimento ad ordine scrivo sotto la data e il numero dell'offerta collegata
                Dim Commessa As String = ""
                Dim DataOfferta As String = ""
                ' Only lines linked to an order get a commessa and an offer. For other lines, both
                ' stay empty, and that empty value still counts in the change test below.
                If Riga_Fattura.ChiaveOrdine <> 0 Then
                    Commessa = FunzioneOrdiniVendita.RecuperaRigaOrdineVendita(DBData, Riga_Fattura.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuno).Commessa
                    Dim TestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = FunzioneOrdiniVendita.RecuperaTestataOrdineVendita(DBData, Riga_Fattura.ChiaveOrdine)

                    ''recupero l'eventuale offerta
                    Dim LegamiOrdineInOfferta As ArrayList = FunzioneLegami.RecuperaLegame(DBData, "dt_legami", TestataOrdine.Chiave, "ORDINEVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "OFFERTAVENDITA")
                    ' Each linked offer overwrites DataOfferta, so when several offers are linked,
                    ' the last one returned is the one shown.
                    If LegamiOrdineInOfferta.Count > 0 Then
                        For Each AppoLegame As FunzioniLegami.Legame In LegamiOrdineInOfferta
                            '' recupero l'offerta da cui il carico deriva
                            Dim TestataOfferta As FunzioniOfferteVendita.TestataOffertaVendita = FunzioneOfferteVendita.RecuperaTestataOffertaVendita(DBData, AppoLegame.Codice)
                            ' The text is the offer number, a backslash, and the first four
                            ' characters of the offer date's string form. A string form shorter
                            ' than four characters makes Substring throw, and the whole method
                            ' then fails through the Catch below.
                            DataOfferta = TestataOfferta.NumeroOfferta & "\" & TestataOfferta.DataOfferta.ToString.Substring(0, 4)
                        Next
                    End If
                End If


                ' A reference block is written whenever any one of the four values differs from
                ' the previous line's. For example, two consecutive lines with the same references
                ' but different commesse produce two blocks.
                If Riga_Fattura.Riferimenti <> Riferimenti OrElse Riga_Fattura.DataRiferimenti <> DataRiferimento OrElse Commessa <> CommessaLetta OrElse DataOfferta <> OffertaLetta Then
                    Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_Riferimenti(Table, Riga_Fattura, Commessa, DataOfferta)
                End If
                Riferimenti = Riga_Fattura.Riferimenti
                DataRiferimento = Riga_Fattura.DataRiferimenti
                CommessaLetta = Commessa
                OffertaLetta = DataOfferta

                Dim DescrizioneProdotto As String = ""


                ' For products, the code uses the first translated description whose language
                ' matches Login.Lingua (ignoring case) and whose type is Stampa or
                ' DescrizioneVendita. If none is found, or the match is blank, it falls back to
                ' the description stored on the invoice line.
                Select Case Riga_Fattura.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        Dim ProdottoDescrizione As FunzioniProdotti.Prodotto = FunzioneProdotti.PrelevaProdotto(DBData, Riga_Fattura.Prodotto, True, True)
                        If Not ProdottoDescrizione.DescrizioniInLingua Is Nothing Then
                            For Each AppoDescrizione As FunzioniProdotti.DescrizioneProdotto In ProdottoDescrizione.DescrizioniInLingua
                                If AppoDescrizione.Lingua.ToLower() = Login.Lingua.ToLower() AndAlso (AppoDescrizione.TipoDescrizione = FunzioniProdotti.TipoDesc.Stampa OrElse AppoDescrizione.TipoDescrizione = FunzioniProdotti.TipoDesc.DescrizioneVendita) Then
                                    DescrizioneProdotto = AppoDescrizione.Valore
                                    Exit For
                                End If
                            Next
                        End If
                        ''Se non sono riuscito a prelevare una descrizione con il filtro precedente allora mi accontento di quello che trovo
                        If If(DescrizioneProdotto, "").Trim = "" Then DescrizioneProdotto = Riga_Fattura.DescrizioneProdotto
                    ' This is a range over the enum's numeric values, so it covers every line type
                    ' from Descrizione to Servizio inclusive. A type outside that range and other
                    ' than Prodotto leaves the description empty.
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrizione To TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio
                        DescrizioneProdotto = Riga_Fattura.DescrizioneProdotto
                End Select

                ''aggiungo una riga di dati
                Riga = Table.AddRow

                Cella = Riga.AddCell
                Cella.Width = New RelativeWidth(50)
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = StyleStandard
                ' Description-only lines show just the text. All other types put the product code
                ' and a space first, so a line with an empty description still prints its code.
                If Riga_Fattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrizione Then
                    Testo.AddContent(DescrizioneProdotto)
                Else : Testo.AddContent(Riga_Fattura.Prodotto & " " & DescrizioneProdotto)
                End If

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(4)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Center
                Testo.Style = StyleStandard
                Testo.AddContent(Riga_Fattura.UnitaMisura)

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = StyleStandard
                ' The double negative reduces to this: the quantity appears only when it is above
                ' zero and the line is a Servizio, Prodotto or Sconto. The "N" format prints it
                ' with the culture's separators and two decimals.
                If Riga_Fattura.Quantita > 0 AndAlso (Not (Riga_Fattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio AndAlso Riga_Fattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto) OrElse Riga_Fattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto) Then Testo.AddContent(Riga_Fattura.Quantita.ToString("N"))

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(11)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = StyleStandard
                ' A zero price leaves the price cell blank. Non-zero prices are shown with four
                ' decimals.
                If Riga_Fattura.Prezzo <> 0 Then
                    Testo.AddContent(Riga_Fattura.Prezzo.ToString("N4"))
                End If

                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(8)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = StyleStandard
                ' Each non-zero discount is appended without decimals, and every one after the
                ' first is preceded by a comma. For example, 10 and 5 give "10%,5%", and Sconto1 =
                ' 0 with Sconto2 = 5 gives "5%".
                Dim Sconti As String = ""
                If Riga_Fattura.Sconto1 <> 0 Then
                    Sconti = Sconti & Riga_Fattura.Sconto1.ToString("N0") & "%"
                End If
                If Riga_Fattura.Sconto2 <> 0 Then
                    Sconti = Sconti & If(Sconti = "", "", ",") & Riga_Fattura.Sconto2.ToString("N0") & "%"
                End If
                If Riga_Fattura.Sconto3 <> 0 Then
                    Sconti = Sconti & If(Sconti = "", "", ",") & Riga_Fattura.Sconto3.ToString("N0") & "%"
                End If
                Testo.AddContent(Sconti)

                Cella = Riga.AddCell
                Cella.Width = New RelativeWidth(12)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = StyleStandard
                ''Aggiunto il controllo del prezzo non uguale a zero in modo da poter gestire le righe zero come testo dall'interno della fattura
                If Riga_Fattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto AndAlso Riga_Fattura.Prezzo <> 0 Then
                    If Riga_Fattura.Omaggio Then
                        Testo.AddContent(Language("omaggio"))
                    Else
                        Testo.AddContent(Math.Round(Riga_Fattura.VaTot, 2).ToString("N"))
                    End If
                End If

                Cella = Riga.AddCell
                Cella.Width = New RelativeWidth(5)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Top = 5
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Center
                Testo.Style = StyleStandard
                Testo.AddContent(Riga_Fattura.CodiceIva)

                ''Aggiorno le variabili degli imponibili
                ''Ripristinato il controllo del prezzo non uguale a zero in modo da poter gestire le righe zero come testo dall'interno della fattura
                If Riga_Fattura.Prezzo <> 0 AndAlso Riga_Fattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto Then
                    ''Gestione imponibili per Iva
                    If ElencoImponibili.ContainsKey(Riga_Fattura.CodiceIva) Then
                        ' The Hashtable stores boxed values. Reading one back into a Decimal
                        ' relies on VB's implicit conversion.
                        Dim ImponibileAggiornato As Decimal = ElencoImponibili(Riga_Fattura.CodiceIva)
                        ImponibileAggiornato = ImponibileAggiornato + Riga_Fattura.VaTot
                        ElencoImponibili(Riga_Fattura.CodiceIva) = ImponibileAggiornato
                    Else
                        Dim NewImponibile As Decimal = New Decimal
                        NewImponibile = Riga_Fattura.VaTot
                        ElencoImponibili.Add(Riga_Fattura.CodiceIva, NewImponibile)
                    End If
                End If


                ' The notes that belong to this line are written straight after its row, before
                ' the next line's DDT or reference blocks.
                Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(DBData, Table, Riga_Fattura)

            Next

            ''Inserisco le righe di fondo fattura
            Dim Primo As Boolean = True
            For Each NotaTesta As FunzioniCommenti.Nota In ListaNoteTestata
                ' The filter is the same as for header notes, but POSIZIONE must be "FONDO".
                If (NotaTesta.CampiCodice("POSIZIONE") & "").Trim = "FONDO" Then
                    If (NotaTesta.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                        ''aggiungo una riga di dati
                        Riga = Table.AddRow

                        Cella = Riga.AddCell
                        Cella.Width = New RelativeWidth(50)
                        Cella.Borders.Left = New Border(Pens.Black)
                        Cella.Borders.Right = New Border(Pens.Black)
                        If Primo Then
                            Cella.Paddings.Top = 50
                            Cella.Paddings.Bottom = 3
                            Primo = False
                        Else
                            Cella.Paddings.Vertical = 3
                        End If
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Bottom

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Alignment.Left
                        Testo.Style = StyleStandard
                        Testo.AddContent(NotaTesta.Nota)

                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(4)

                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)

                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(11)

                        Cella = Riga.AddCell
                        Cella.Paddings.Vertical = 3
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(8)


                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(12)


                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Paddings.Vertical = 3
                        Cella.Width = New RelativeWidth(5)
                    End If
                End If
            Next


            ''Se la fattura è in esenzione IVA scrivo la motivazione dell'esenzione in calce alle righe della fattura
            Dim DichiarazioneEsenzione As New FunzioniElementi.DichiarazioneEsenzione
            Dim FunzioneElementi As New FunzioniElementi(Login)
            ' An exemption declaration is fetched only for a positive EsenzioneIva. The -1 branch
            ' does nothing, so in every other case the declaration keeps the value it was created
            ' with.
            If TestataFattura.EsenzioneIva > 0 Then
                DichiarazioneEsenzione = FunzioneElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf TestataFattura.EsenzioneIva = -1 Then
            End If

            ' The exemption row is written only when the declaration has a positive Codice and a
            ' non-empty Nota.
            If DichiarazioneEsenzione.Codice > 0 AndAlso DichiarazioneEsenzione.Nota <> "" Then

                ''aggiungo una riga di nota a fine fattura
                Riga = Table.AddRow

                Cella = Riga.AddCell
                Cella.Width = New RelativeWidth(50)
                Cella.Borders.Left = New Border(Pens.Black)
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Bottom

                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = StyleTitolo
                ' The leading line break puts an empty line above the bold exemption text inside
                ' the same cell.
                Testo.AddContent(Environment.NewLine & DichiarazioneEsenzione.Nota)


                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(4)

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(10)

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(11)


                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Width = New RelativeWidth(8)


                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(12)


                Cella = Riga.AddCell
                Cella.Borders.Right = New Border(Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Width = New RelativeWidth(5)

            End If

        Catch Err As Exception
            ' Any exception is logged and passed on to the caller. Rows already added stay in the
            ' table, so the body built so far is incomplete.
            Utility.LogRecord(Err, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row for each note on the line that has RIPORTASUFATTURA set to "true" (any case)
    ''' and whose TIPONOTA is not the invoice-header note type. Each row has the same seven columns,
    ''' so the table borders stay aligned.
    ''' </summary>
    Private Sub Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal RigaFattura As FunzioniFattureVendita.RigaFattura)
        Try
            Dim StyleStandardPiccolo As New Text.Style(New Font("Arial", 7, FontStyle.Italic), Brushes.Black)
            Dim StyleStandard As New Text.Style(New Font("Arial", 8), Brushes.Black)
            For Each NotaRiga As FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Prefixing "0" turns a missing or empty TIPONOTA into "0" without changing a
                ' numeric code (for example, "5" becomes "05"). The result is then compared with
                ' the enum through implicit conversion.
                If (NotaRiga.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & NotaRiga.CampiCodice("TIPONOTA")).Trim <> FunzioniCommenti.TipoNota.NotaTestaFattura Then

                    ''aggiungo una riga di dati
                    Dim Riga As Table.IRow = Table.AddRow

                    Dim Cella As Table.ICell = Riga.AddCell
                    Cella.Width = New RelativeWidth(50)
                    Cella.Borders.Left = New Border(Pens.Black)
                    Cella.Borders.Right = New Border(Pens.Black)
                    ' Notes on discount lines with a quantity above zero look like normal rows,
                    ' with standard padding and the 8-point style. All other notes are indented 8
                    ' points on the left and set in 7-point italic.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto AndAlso RigaFattura.Quantita > 0 Then
                        Cella.Paddings.Horizontal = 3
                    Else
                        Cella.Paddings.Right = 3
                        Cella.Paddings.Left = 8
                    End If
                    Cella.Alignment.Vertical = Alignment.Bottom

                    Dim Testo As Text.IText = Cella.AddText
                    Testo.Alignment.Horizontal = Alignment.Left
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto AndAlso RigaFattura.Quantita > 0 Then
                        Testo.Style = StyleStandard
                    Else
                        Testo.Style = StyleStandardPiccolo
                    End If

                    ' The note is added with AddRichContent, unlike the plain AddContent used for
                    ' every other cell in this file.
                    Testo.AddRichContent(NotaRiga.Nota)

                    ' Only for discount lines with a positive quantity, the note row also shows
                    ' the unit and the quantity without decimals. Otherwise those two cells are
                    ' left empty but bordered.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto AndAlso RigaFattura.Quantita > 0 Then
                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(4)
                        Cella.Paddings.Top = 5
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Bottom

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Alignment.Center
                        Testo.Style = StyleStandard
                        Testo.AddContent(RigaFattura.UnitaMisura)

                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)
                        Cella.Paddings.Top = 5
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Bottom

                        Testo = Cella.AddText
                        Testo.Alignment.Horizontal = Alignment.Right
                        Testo.Style = StyleStandard
                        Testo.AddContent(RigaFattura.Quantita.ToString("N0"))
                    Else
                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(4)

                        Cella = Riga.AddCell
                        Cella.Borders.Right = New Border(Pens.Black)
                        Cella.Width = New RelativeWidth(10)
                    End If

                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(11)

                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(8)


                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(12)

                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Border(Pens.Black)
                    Cella.Width = New RelativeWidth(5)

                End If
            Next

        Catch Err As Exception
            ' Unlike the main method, this handler logs the error and does not rethrow it. A
            ' failing note leaves its row half-built, and the caller goes on with the next invoice
            ' line.
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
#End Region

End Class
