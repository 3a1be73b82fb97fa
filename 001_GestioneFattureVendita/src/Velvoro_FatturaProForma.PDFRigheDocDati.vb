' Draws the item rows of the pro forma invoice PDF into a Siberix report table, and totals the
' taxable amount of each VAT code for the caller. The main routine walks the invoice lines and
' keeps those whose type matches the requested pass. For each kept line it adds a nine-column row,
' then an optional reference row, then any notes flagged for the invoice. The helper routines add
' reference, note and footer-note rows with the same column widths so the vertical borders line
' up. They also fill the table's divider. The caller owns the table, the VAT summary Hashtable and
' the first-note flag, and passes them by reference so each call builds on earlier ones.
Imports Siberix
Imports Siberix.Graphics

Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports PWReport
Imports Siberix.ReportWriter

Imports System.Data.Odbc
Imports System.Collections
Imports System.Collections.Generic

Imports PopUpRicerca.ClsGriglia
Imports WebWindow
Imports FileUpload

Partial Public Class Velvoro_FatturaProForma

#Region "Gestione Fatture Proforma PDF"
  ''' <summary>
  ''' Adds rows to Table for every line in RigheFattura that passes the type filter. Each line row
  ''' is followed by its reference row and its printable notes. ElencoIva is only added to and never
  ''' cleared, so a caller that runs this once for product lines and once for text lines sums both
  ''' passes into the same per-VAT totals.
  ''' </summary>
  Private Sub PDF_Body_Dati_RigheDoc_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ObjFatPro As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal RigheFattura As ArrayList, ByVal TipoRigaSel As TipoRigaCicloAttivo, ByVal Cliente As FunzioniElementi.AnagraficaElementi, ByRef ElencoIva As Hashtable)
    Try

      ' The 9pt style is used for ordinary cell text. The 7pt style is used only in the discount
      ' cell when two discount values have to fit into the same width.
      Dim TextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9.0F), Siberix.Graphics.Brushes.Black)
      Dim TextStyle2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7.0F), Siberix.Graphics.Brushes.Black)

      Dim cella As Siberix.Report.Table.ICell
      Dim riga As Siberix.Report.Table.IRow
      Dim testo As Siberix.Report.Text.IText

      ' Counts printed lines only, so numbering starts at 1 on every call and skips lines removed
      ' by the filter.
      Dim Progressivo As Integer = 0

      Dim TotaleImponibile As Decimal = 0


      ' An empty list adds no rows and leaves ElencoIva exactly as the caller passed it.
      If RigheFattura.Count <> 0 Then

        Dim ObjProdotto As FunzioniProdotti.Prodotto

        ' Holds the reference and reference date of the last printed line. Because it starts at an
        ' empty string and 0, the first printed line that carries any reference or a non-zero date
        ' gets a reference header.
        Dim Riferimenti As String = ""
        Dim DataRiferimenti As Integer = 0
        For Each objRigaFattura As FunzioniFattureProforma.RigaFatturaProforma In RigheFattura

          ' Filter: a Prodotto pass prints Prodotto and Servizio lines, and a Testo pass prints
          ' Testo and Calcolo lines. Any other TipoRigaSel prints nothing.
          Dim Stampa As Boolean = False
          If TipoRigaSel = TipoRigaCicloAttivo.Prodotto Then
            If objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto OrElse objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Servizio Then
              Stampa = True
            End If
          ElseIf TipoRigaSel = TipoRigaCicloAttivo.Testo Then
            If objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Testo OrElse objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Calcolo Then
              Stampa = True
            End If
          End If

          If Stampa Then

            ' A reference header row is inserted only when the reference or its date differs from
            ' the previous printed line. For example, lines referring to A, A, B get a header
            ' before the first and third lines. The tracking values are updated only for printed
            ' lines, so a filtered-out line between two A lines does not cause a second header.
            If objRigaFattura.Riferimenti <> Riferimenti OrElse objRigaFattura.DataRiferimenti <> DataRiferimenti Then
              PDF_DatiDoc_RigheDoc_Dati_Riferimenti(Table, objRigaFattura)
            End If
            Riferimenti = objRigaFattura.Riferimenti
            DataRiferimenti = objRigaFattura.DataRiferimenti

            ' VaTot is used unchanged both for the Totale cell and for the VAT summary, so the
            ' printed amount and the summed amount come from the same value.
            Dim Imponibile As Decimal = objRigaFattura.VaTot

            Progressivo += 1

            TotaleImponibile = TotaleImponibile + Imponibile

            'Inserisco una riga
            riga = Table.AddRow()

            'Progressivo
            cella = riga.AddCell()
            ' The relative widths 4, 20, 31, 4, 8, 8, 11, 11, 5 define the nine columns. The
            ' reference and note rows repeat the same sequence so their borders fall on the same
            ' vertical lines. Each cell draws only its left border, and the last cell also draws
            ' the right one, closing the grid.
            cella.Width = New Siberix.Report.RelativeWidth(4.0F)
            cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Paddings.Top = 5.0F
            cella.Paddings.Horizontal = 3.0F
            cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            testo = cella.AddText()
            testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            testo.Style = TextStyle
            ' The row number is shown only in the product pass. Text and calculation lines still
            ' get the empty cell so the columns stay in place.
            If TipoRigaSel = TipoRigaCicloAttivo.Prodotto Then
              testo.AddContent(CStr(Progressivo))
            End If

            'codice
            cella = riga.AddCell()
            cella.Width = New Siberix.Report.RelativeWidth(20.0F)
            cella.Paddings.Top = 5.0F
            cella.Paddings.Horizontal = 3.0F
            cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            testo = cella.AddText()
            testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
            testo.Style = TextStyle

            ' Each branch writes into the code cell opened above and then adds the description
            ' cell. Every line type must add exactly one description cell, otherwise the remaining
            ' cells of the row shift one column left.
            Select Case objRigaFattura.TipoRiga
              Case TipoRigaCicloAttivo.Prodotto

                ' The product master is read for every product line. A blank code is treated as a
                ' failed lookup and raised. The handler at the end logs it and passes it on, so
                ' the rest of the table is not built.
                ObjProdotto = FunzioniProdotti.PrelevaProdotto(DBData, objRigaFattura.Prodotto, True, False)

                If If(ObjProdotto.Codice, "").Trim = "" Then
                  Throw New Exception("er_PrelevaProdotto")
                End If

                'descrizione
                Dim ProdDescrizione As String = ObjProdotto.Descrizione


                ' The first English description of type Descrizione or Produttore with a non-blank
                ' value replaces the master description. If none qualifies, the master description
                ' is printed.
                For Each objDesrizione As FunzioniProdotti.DescrizioneProdotto In ObjProdotto.DescrizioniInLingua
                  If objDesrizione.Lingua = "EN" AndAlso If(objDesrizione.Valore, "").Trim <> "" AndAlso (objDesrizione.TipoDescrizione = FunzioniProdotti.TipoDesc.Descrizione OrElse objDesrizione.TipoDescrizione = FunzioniProdotti.TipoDesc.Produttore) Then
                    ProdDescrizione = objDesrizione.Valore
                    Exit For
                  End If
                Next

                ' The code column shows the product code stored on the invoice line, not the code
                ' read back from the master.
                testo.AddContent(objRigaFattura.Prodotto)

                'Descrizione
                cella = riga.AddCell()
                cella.Width = New Siberix.Report.RelativeWidth(31.0F)
                cella.Paddings.Top = 5.0F
                cella.Paddings.Horizontal = 3.0F
                cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                testo = cella.AddText()
                testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
                testo.Style = TextStyle
                testo.AddContent(ProdDescrizione)

              Case TipoRigaCicloAttivo.Servizio
                ' Service lines have no code, so a single space is written and the code cell still
                ' holds a text object.
                testo.AddContent(" ")

                'Descrizione
                cella = riga.AddCell()
                cella.Width = New Siberix.Report.RelativeWidth(31.0F)
                cella.Paddings.Top = 5.0F
                cella.Paddings.Horizontal = 3.0F
                cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                testo = cella.AddText()
                testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
                testo.Style = TextStyle
                testo.AddContent(objRigaFattura.DescrizioneProdotto)

              Case TipoRigaCicloAttivo.Testo
                testo.AddContent(" ")

                'Descrizione
                cella = riga.AddCell()
                cella.Width = New Siberix.Report.RelativeWidth(31.0F)
                cella.Paddings.Top = 5.0F
                cella.Paddings.Horizontal = 3.0F
                cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                testo = cella.AddText()
                testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
                testo.Style = TextStyle
                testo.AddContent(objRigaFattura.DescrizioneProdotto)

              Case TipoRigaCicloAttivo.Calcolo
                testo.AddContent(" ")

                'Descrizione
                cella = riga.AddCell()
                cella.Width = New Siberix.Report.RelativeWidth(31.0F)
                cella.Paddings.Top = 5.0F
                cella.Paddings.Horizontal = 3.0F
                cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                testo = cella.AddText()
                testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
                testo.Style = TextStyle
                testo.AddContent(objRigaFattura.DescrizioneProdotto)

              Case TipoRigaCicloAttivo.Descrittivo
                testo.AddContent(" ")

                'Descrizione
                cella = riga.AddCell()
                cella.Width = New Siberix.Report.RelativeWidth(31.0F)
                cella.Paddings.Top = 5.0F
                cella.Paddings.Horizontal = 3.0F
                cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cella.Alignment.Vertical = Siberix.Report.Alignment.Top
                testo = cella.AddText()
                testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
                testo.Style = TextStyle
                testo.AddContent(objRigaFattura.DescrizioneProdotto)
            End Select

            'unità di misura
            cella = riga.AddCell()
            cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Width = New Siberix.Report.RelativeWidth(4.0F)
            cella.Paddings.Top = 5.0F
            cella.Paddings.Horizontal = 3.0F
            cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            testo = cella.AddText()
            testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            testo.Style = TextStyle
            testo.AddContent(objRigaFattura.UnitaMisura)

            'Quantita 
            cella = riga.AddCell()
            cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Width = New Siberix.Report.RelativeWidth(8.0F)
            cella.Paddings.Top = 5.0F
            cella.Paddings.Horizontal = 3.0F
            cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            testo = cella.AddText()
            testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            testo.Style = TextStyle
            ' Quantity is printed for product, service and descriptive lines, while text and
            ' calculation lines leave it blank. The decimals come from NumeroDecimaliQuantita; for
            ' example 2 gives the format "N2".
            If objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Servizio OrElse objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto OrElse objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Descrittivo Then
              testo.AddContent(objRigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
            End If

            'Prezzo
            cella = riga.AddCell()
            cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Width = New Siberix.Report.RelativeWidth(8.0F)
            cella.Paddings.Top = 5.0F
            cella.Paddings.Horizontal = 3.0F
            cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            testo = cella.AddText()
            testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            testo.Style = TextStyle
            ' The price, discount, total and VAT cells all use this same condition. A line with
            ' zero price therefore shows only code, description, unit and quantity, with the
            ' remaining cells empty but bordered.
            If objRigaFattura.TipoRiga <> TipoRigaCicloAttivo.Descrittivo AndAlso objRigaFattura.Prezzo <> 0 Then
              testo.AddContent(objRigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
            End If

            'sconto
            cella = riga.AddCell()
            cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Width = New Siberix.Report.RelativeWidth(11.0F)
            cella.Paddings.Top = 5.0F
            cella.Paddings.Horizontal = 3.0F
            cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            testo = cella.AddText()
            testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Dim MostraOmaggio As Boolean = False
            ' The smaller font is chosen when the first discount is non-zero and the second is at
            ' least 1, that is, when the cell will hold a chained value.
            If objRigaFattura.Sconto1 <> 0 AndAlso objRigaFattura.Sconto2 >= 1 Then
              testo.Style = TextStyle2
            Else
              testo.Style = TextStyle
            End If

            ' Builds the chained discount text. Each later discount strips the trailing "%" and
            ' appends "+value%". With Sconto1 10, Sconto2 5, Sconto3 0 and two decimals in a
            ' dot-decimal culture, this gives "10.00%" and then "10.00+5.00%". When Sconto1 is not
            ' positive, the string is still empty, so Sconto2 starts it without a "+". Zero or
            ' negative discounts add nothing.
            Dim Sconti As String = ""
            If objRigaFattura.Sconto1 > 0 Then
              Sconti &= objRigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            If objRigaFattura.Sconto2 > 0 Then
              If Sconti.Length - 1 > 0 Then
                Sconti = Sconti.Remove(Sconti.Length - 1, 1)
                Sconti &= "+" & objRigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
              Else
                Sconti &= objRigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
              End If

            End If
            If objRigaFattura.Sconto3 > 0 Then
              If Sconti.Length - 1 > 0 Then
                Sconti = Sconti.Remove(Sconti.Length - 1, 1)
                Sconti &= "+" & objRigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
              Else
                Sconti &= objRigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
              End If
            End If

            If objRigaFattura.TipoRiga <> TipoRigaCicloAttivo.Descrittivo AndAlso objRigaFattura.Prezzo <> 0 Then
              testo.AddContent(Sconti)
            End If

            'Totale
            cella = riga.AddCell()
            cella.Width = New Siberix.Report.RelativeWidth(11.0F)
            cella.Paddings.Top = 5.0F
            cella.Paddings.Horizontal = 3.0F
            cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            testo = cella.AddText()
            testo.Alignment.Horizontal = Siberix.Report.Alignment.Far
            testo.Style = TextStyle
            If objRigaFattura.TipoRiga <> TipoRigaCicloAttivo.Descrittivo AndAlso objRigaFattura.Prezzo <> 0 Then
              ' Gift lines print the localized "omaggio" label instead of the amount. They are
              ' also kept out of ElencoIva below.
              If objRigaFattura.Omaggio Then
                testo.AddContent(Language("omaggio"))
              Else
                testo.AddContent(Imponibile.ToString("N" & NumeroDecimaliTotali))
              End If
            End If

            'Iva
            Dim CodiceIva As String = ""
            CodiceIva = objRigaFattura.CodiceIva

            ' Exemption declarations are looked up from header values only: billing customer,
            ' date, total and causale for sales. The inputs are therefore the same for every line.
            ' When any declaration comes back, the first one's AssoggettamentoFiscale replaces the
            ' line's own VAT code in both the printed cell and the ElencoIva key.
            Dim Dichiarazioni As ArrayList = FunzioniElementi.RecuperaDichiarazioniEsenzioniDisponibili(DBData, ObjFatPro.ClienteFatturazione, ObjFatPro.DataFattura, ObjFatPro.Totale, ObjFatPro.Causale, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita)

            For Each DichEse As PWKernel.FunzioniElementi.DichiarazioneEsenzione In Dichiarazioni
              CodiceIva = DichEse.AssoggettamentoFiscale
              Exit For
            Next

            ' Last column: it adds the right border that closes the row's grid.
            cella = riga.AddCell()
            cella.Width = New Siberix.Report.RelativeWidth(5.0F)
            cella.Paddings.Top = 5.0F
            cella.Paddings.Horizontal = 3.0F
            cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cella.Alignment.Vertical = Siberix.Report.Alignment.Top
            testo = cella.AddText()
            testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            testo.Style = TextStyle
            If objRigaFattura.TipoRiga <> TipoRigaCicloAttivo.Descrittivo AndAlso objRigaFattura.Prezzo <> 0 Then
              ' This cell prints the VAT code chosen above, the same key used for ElencoIva.
              testo.AddContent(CodiceIva)
            End If

            ' The reference is looked up by the line key. Its row is added right after the line
            ' row and before the line's notes, so the three kinds of row stay grouped per line.
            Dim ObjReferenza As FunzioniFattureProforma.ReferenzaRiga = FunzioniFattureProforma.RecuperaReferenzaRigaProforma(DBData, objRigaFattura.Chiave)
            If If(ObjReferenza.CodiceReferenza, "").Trim <> "" Then
              'La stampa della referenza deve seguire la riga a cui è riferita
              PDF_Body_Dati_RigheDoc_Dati_Referenza(Table, ObjReferenza)
            End If

            ' Every non-gift printed line adds its Imponibile to the bucket of its VAT code, even
            ' when the price cell was left blank. For example, two lines with code X worth 100 and
            ' 50 raise ElencoIva(X) by 150, and the first of them creates the key.
            If objRigaFattura.Omaggio = False Then
              If ElencoIva.ContainsKey(CodiceIva) Then
                ElencoIva(CodiceIva) += Imponibile
              Else
                ElencoIva.Add(CodiceIva, Imponibile)
              End If
            End If

            Dim Note As ArrayList = FunzioniFattureProforma.RecuperaNoteRigaFatturaProforma(DBData, objRigaFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Completa)

            For Each NotaRiga As PWKernel.FunzioniCommenti.Nota In Note

              ' Only notes whose RIPORTASUFATTURA field, trimmed, equals exactly lowercase "true"
              ' are printed. Appending "" turns a Nothing value into an empty string, so such
              ' notes are skipped instead of failing the comparison.
              If (NotaRiga.CampiCodice("RIPORTASUFATTURA") & "").Trim <> "true" Then

              Else
                PDF_Body_Dati_RigheDoc_Dati_NoteRiga(Table, NotaRiga)
              End If
            Next

          End If

        Next

      End If

    Catch ex As Exception
      ' Any exception is logged and passed on to the caller, so an incomplete table and
      ' ElencoIva are not used as if they were complete.
      Utility.LogRecord(ex, Login.Utente)
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Adds a reference row with the same nine column widths. Only the description cell holds text:
  ''' the localized label, a space and the reference code. Unlike the main routine, this routine
  ''' logs an exception and does not pass it on. A failure therefore leaves a partly built row, and
  ''' the caller keeps drawing.
  ''' </summary>
  Private Sub PDF_Body_Dati_RigheDoc_Dati_Referenza(ByRef Table As Siberix.Report.Table.ITable, ByVal ObjRef As FunzioniFattureProforma.ReferenzaRiga)
    Try

      Dim TextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9.0F), Siberix.Graphics.Brushes.Black)
      Dim TextStyle2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7.0F), Siberix.Graphics.Brushes.Black)

      Dim cella As Siberix.Report.Table.ICell
      Dim riga As Siberix.Report.Table.IRow
      Dim testo As Siberix.Report.Text.IText

      riga = Table.AddRow()

      'Progressivo
      cella = riga.AddCell()
      cella.Width = New Siberix.Report.RelativeWidth(4.0F)
      cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Paddings.Top = 5.0F
      cella.Paddings.Horizontal = 3.0F
      cella.Alignment.Vertical = Siberix.Report.Alignment.Top
      testo = cella.AddText()
      testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
      testo.Style = TextStyle

      'codice
      cella = riga.AddCell()
      ' The code cell gets no text object; only its left border keeps the column line.
      cella.Width = New Siberix.Report.RelativeWidth(20.0F)
      cella.Paddings.Top = 5.0F
      cella.Paddings.Horizontal = 3.0F
      cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Alignment.Vertical = Siberix.Report.Alignment.Top


      'Descrizione
      cella = riga.AddCell()
      cella.Width = New Siberix.Report.RelativeWidth(31.0F)
      cella.Paddings.Top = 5.0F
      cella.Paddings.Horizontal = 3.0F
      cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Alignment.Vertical = Siberix.Report.Alignment.Top
      testo = cella.AddText()
      testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
      testo.Style = TextStyle
      ' When the label key is missing from Language, the key itself is printed. The gap then shows
      ' on the document instead of raising on lookup.
      If Language.ContainsKey("report_yourref") Then
        testo.AddContent(Language("report_yourref"))
      Else
        testo.AddContent("report_yourref")
      End If

      testo.AddContent(" " & ObjRef.CodiceReferenza)

      'unità di misura
      cella = riga.AddCell()
      cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Width = New Siberix.Report.RelativeWidth(4.0F)
      cella.Paddings.Top = 5.0F
      cella.Paddings.Horizontal = 3.0F
      cella.Alignment.Vertical = Siberix.Report.Alignment.Top

      'Quantita 
      cella = riga.AddCell()
      cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Width = New Siberix.Report.RelativeWidth(8.0F)
      cella.Paddings.Top = 5.0F
      cella.Paddings.Horizontal = 3.0F
      cella.Alignment.Vertical = Siberix.Report.Alignment.Top

      'Prezzo
      cella = riga.AddCell()
      cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Width = New Siberix.Report.RelativeWidth(8.0F)
      cella.Paddings.Top = 5.0F
      cella.Paddings.Horizontal = 3.0F
      cella.Alignment.Vertical = Siberix.Report.Alignment.Top

      'sconto
      cella = riga.AddCell()
      cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Width = New Siberix.Report.RelativeWidth(11.0F)
      cella.Paddings.Top = 5.0F
      cella.Paddings.Horizontal = 3.0F
      cella.Alignment.Vertical = Siberix.Report.Alignment.Top

      'Totale
      cella = riga.AddCell()
      cella.Width = New Siberix.Report.RelativeWidth(11.0F)
      cella.Paddings.Top = 5.0F
      cella.Paddings.Horizontal = 3.0F
      cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Alignment.Vertical = Siberix.Report.Alignment.Top


      'Iva
      cella = riga.AddCell()
      cella.Width = New Siberix.Report.RelativeWidth(5.0F)
      cella.Paddings.Top = 5.0F
      cella.Paddings.Horizontal = 3.0F
      cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cella.Alignment.Vertical = Siberix.Report.Alignment.Top


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Adds one full-width row holding a footer note in 8pt. The row is a single cell of relative
  ''' width 100, with left and right borders so it continues the table's side edges. PrimaNota is
  ''' shared with the caller: a call with True adds 5 points of top padding and then sets the flag
  ''' to False. Only the first note of a series is spaced off, and the caller must set the flag to
  ''' True again to start a new series.
  ''' </summary>
  Private Sub PDF_Body_Dati_RigheDoc_Dati_NoteTestataFondo(ByRef Table As Siberix.Report.Table.ITable, ByVal Nota As FunzioniCommenti.Nota, ByRef PrimaNota As Boolean)
    Try

      Dim TextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F), Siberix.Graphics.Brushes.Black)

      Dim riga As Siberix.Report.Table.IRow
      Dim Cella As Siberix.Report.Table.ICell
      Dim testo As Siberix.Report.Text.IText

      riga = Table.AddRow()

      Cella = riga.AddCell()
      Cella.Width = New Siberix.Report.RelativeWidth(100)
      If PrimaNota = True Then
        Cella.Paddings.Top = 5
      End If
      Cella.Paddings.Bottom = 2
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
      Cella.Paddings.Horizontal = 3.0F

      testo = Cella.AddText()
      testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
      testo.Style = TextStyle
      testo.AddContent(Nota.Nota)

      ' Resetting the caller's flag here is what keeps later notes of the same series without the
      ' extra top padding.
      PrimaNota = False

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Adds a note row under an invoice line using the same nine widths. The note text sits in the
  ''' description column in 6pt. All other cells stay empty but bordered so the vertical grid
  ''' continues through the note. Errors are logged and not passed on.
  ''' </summary>
  Private Sub PDF_Body_Dati_RigheDoc_Dati_NoteRiga(ByRef Table As Siberix.Report.Table.ITable, ByVal Nota As FunzioniCommenti.Nota)
    Try
      Dim TextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6.0F), Siberix.Graphics.Brushes.Black)

      Dim riga As Siberix.Report.Table.IRow
      Dim Cella As Siberix.Report.Table.ICell
      Dim testo As Siberix.Report.Text.IText

      riga = Table.AddRow()

      Cella = riga.AddCell()
      Cella.Width = New Siberix.Report.RelativeWidth(4)
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
      testo = Cella.AddText()

      Cella = riga.AddCell()
      Cella.Width = New Siberix.Report.RelativeWidth(20)
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Alignment.Vertical = Siberix.Report.Alignment.Top

      Cella = riga.AddCell()
      Cella.Width = New Siberix.Report.RelativeWidth(31)
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Paddings.Top = 5.0F
      Cella.Paddings.Horizontal = 3.0F
      Cella.Alignment.Vertical = Siberix.Report.Alignment.Top
      ' The note shares the description column so it reads as part of the line above it.
      testo = Cella.AddText()
      testo.Alignment.Horizontal = Siberix.Report.Alignment.Near
      testo.Style = TextStyle

      testo.AddContent(Nota.Nota)

      Cella = riga.AddCell()
      Cella.Paddings.Vertical = 3
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Width = New Siberix.Report.RelativeWidth(4)

      Cella = riga.AddCell()
      Cella.Paddings.Vertical = 3
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Width = New Siberix.Report.RelativeWidth(8)

      Cella = riga.AddCell()
      Cella.Paddings.Vertical = 3
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Width = New Siberix.Report.RelativeWidth(8)

      Cella = riga.AddCell()
      Cella.Paddings.Vertical = 3
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Width = New Siberix.Report.RelativeWidth(11)


      Cella = riga.AddCell()
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Paddings.Vertical = 3
      Cella.Width = New Siberix.Report.RelativeWidth(11)

      Cella = riga.AddCell()
      ' The last cell carries the right border, matching the VAT column of the line rows.
      Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      Cella.Paddings.Vertical = 3
      Cella.Width = New Siberix.Report.RelativeWidth(5.0F)


    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Fills the main table's divider with one cell, sets its Inner flag, and nests a one-cell table
  ''' inside it. That cell is bordered top, left and right and shows a centered brown 8pt label. The
  ''' label comes from Language, or is the key itself when the translation is missing.
  ''' </summary>
  Private Sub PDF_Body_Dati_RigheDoc_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable)
    Try
      Dim TextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F), Siberix.Graphics.Brushes.Brown)

      Dim divider As Siberix.Report.Table.IDivider
      divider = TablePrincipale.Divider
      divider.Inner = True

      Dim TabellaDivisore As Siberix.Report.Table.ITable
      Dim Cella As Siberix.Report.Table.ICell
      Cella = divider.AddCell
      TabellaDivisore = Cella.AddTable
      ' Spacing and padding are zeroed so the nested cell fills the divider cell and its borders
      ' meet the outer table's lines without a gap.
      TabellaDivisore.Spacings.All = 0
      TabellaDivisore.Paddings.All = 0

      Dim rigaDiv As Siberix.Report.Table.IRow  'Riga tabella divisore
      Dim cellaDiv As Siberix.Report.Table.ICell
      Dim testoDiv As Siberix.Report.Text.IText

      rigaDiv = TabellaDivisore.AddRow()

      cellaDiv = rigaDiv.AddCell()
      cellaDiv.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cellaDiv.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cellaDiv.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
      cellaDiv.Alignment.Vertical = Siberix.Report.Alignment.Top

      testoDiv = cellaDiv.AddText
      testoDiv.Style = TextStyle
      testoDiv.Alignment = Siberix.Report.TextAlignment.Center
      If Language.ContainsKey("report_divider") Then
        testoDiv.AddContent(Language("report_divider"))
      Else
        testoDiv.AddContent("report_divider")
      End If

    Catch ex As Exception
      ' As in the other helpers, the error is logged and not passed on, so the rest of the
      ' document can still be drawn.
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub
#End Region

End Class
