' Code-behind for a user control that handles pro-forma sales invoices. It builds a localized text
' describing a VAT exemption and adds a title table to a window, choosing the title from the
' request's "azione" value. It checks the invoice header fields posted in the request and returns
' the key of the first error it finds. It also turns a sales set-up into a pro-forma invoice: the
' header, the lines, references, notes and the document-number counter are all written in one
' transaction on one connection, while extra reads go through a second connection. Every value is
' read from Request, so the posted field names are the contract between the form and this code.
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Helper object through which the set-up header, set-up lines and set-up line notes are read
    ''' during the transformation.
    ''' </summary>
    Private FunzioniAllestimentiVendita As PWKernel.FunzioniAllestimentiVendita

    ''' <summary>
    ''' Builds one line of text from the exemption's number, validity range, plafond and remaining
    ''' plafond. Each label is looked up in Language and falls back to its own key when missing, so
    ''' a missing translation shows the raw key instead of failing. Any exception, such as a start
    ''' or end value that does not match yyyyMMdd, makes the function return Nothing instead of
    ''' text.
    ''' </summary>
    Private Function GeneraTestoEsenzioneIVA(ByVal EsenzioneInCorso As PWKernel.FunzioniElementi.DichiarazioneEsenzione) As String
        Try
            Dim Risultato As String

            Risultato = ""
            If Language.ContainsKey("esenzionenumero") Then
                Risultato = Risultato & Language("esenzionenumero")
            Else
                Risultato = Risultato & "esenzionenumero"
            End If
            Risultato = Risultato & " " & EsenzioneInCorso.NumeroEsenzione & " "
            If Language.ContainsKey("validadal") Then
                Risultato = Risultato & Language("validadal")
            Else
                Risultato = Risultato & "validadal"
            End If
            ' DataInizio must be an eight-digit yyyyMMdd string; it is re-rendered as dd/MM/yyyy,
            ' so an input of year 2023, month 04, day 07 prints as 07/04/2023.
            Risultato = Risultato & " " & Date.ParseExact(EsenzioneInCorso.DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & " "
            If Language.ContainsKey("al") Then
                Risultato = Risultato & Language("al")
            Else
                Risultato = Risultato & "al"
            End If
            Risultato = Risultato & " " & Date.ParseExact(EsenzioneInCorso.DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & " - "
            If Language.ContainsKey("valplafond") Then
                Risultato = Risultato & Language("valplafond")
            Else
                Risultato = Risultato & "valplafond"
            End If
            Risultato = Risultato & " " & EsenzioneInCorso.ValorePlafond.ToString("N2") & " "
            If Language.ContainsKey("residuo") Then
                Risultato = Risultato & Language("residuo")
            Else
                Risultato = Risultato & "residuo"
            End If
            ' The remaining amount is plafond minus used, formatted with two decimals in the
            ' current culture. Example: plafond 10000 and used 2500.5 give 7499.50 before culture
            ' grouping. If used exceeds the plafond, the result is simply negative.
            Risultato = Risultato & " " & (EsenzioneInCorso.ValorePlafond - EsenzioneInCorso.ValoreUtilizzato).ToString("N2") & " "

            Return Risultato
        Catch Err As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a full-width, one-row table to the given window: a 60-pixel icon cell, then a cell
    ''' whose title depends on the requested action. Errors are logged and swallowed, so the window
    ''' can end up without the table.
    ''' </summary>
    Private Sub GeneraWindowDatiTestataProforma_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Cella As TableCell
            Dim DivIcona As System.Web.UI.HtmlControls.HtmlGenericControl

            'Definizione della tabella
            Tabella = New Table()
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3


            'Definizione delle intestazioni
            Riga = New TableRow()
            Cella = New TableCell()
            Cella.Width = Unit.Pixel(60)
            DivIcona = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIcona.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(DivIcona)
            Riga.Cells.Add(Cella)
            Cella = New TableCell()
            ' The create check compares the raw value, while the copy check trims it first. Any
            ' other value, including an empty one, falls through to the edit title.
            If Request("azione") = "creafatturaproforma" Then
                If Language.ContainsKey("creafatturaproforma") Then
                    Cella.Text = Language("creafatturaproforma")
                Else
                    Cella.Text = "creafatturaproforma"
                End If
            ElseIf (Request("azione") & "").Trim = "copiafatturaproforma" Then
                If Language.ContainsKey("copiafattura") Then
                    Cella.Text = Language("copiafattura")
                Else
                    Cella.Text = "copiafattura"
                End If
            Else
                If Language.ContainsKey("modificafattura") Then
                    Cella.Text = Language("modificafattura")
                Else
                    Cella.Text = "modificafattura"
                End If
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the posted header fields in a fixed order and returns the first failing message
    ''' key, or an empty string when everything passes. Parse errors, such as a non-numeric exchange
    ''' rate or date value, are caught, logged and reported as "er_ControllaDatiModificaTestata"
    ''' instead of a field-specific key.
    ''' </summary>
    Private Function ControllaDatiModificaTestataProforma() As String
        Try
            Dim ChiaveFattura As Integer

            If (Request("valuta") & "").Trim = "" Then Return "at_vuotovaluta"

            Dim Cambio As Decimal = 0
            If (Request("cambio") & "").Trim <> "" Then
                ' A comma is replaced with a dot before parsing with FormatoDecimali, so "1,25"
                ' and "1.25" both give 1.25. A missing rate stays 0 and is rejected together with
                ' negative rates.
                Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)
            End If
            If Cambio <= 0 Then Return "at_cambiofattura"

            If (Request("causale") & "").Trim = "" Then Return "at_vuotocausale"

            If (Request("modalitapagamento") & "").Trim = "" Then Return "at_modalitapagamento"

            If Not Utility.IsDate(Request("datafattura") & "") Then Return "at_datafattura"

            ' An empty invoice key stays 0, meaning no existing invoice. This key is passed to the
            ' uniqueness check along with the invoice number.
            ChiaveFattura = 0
            If (Request("chiavefattura") & "").Trim <> "" Then
                ChiaveFattura = Integer.Parse(Request("chiavefattura"))
            End If

            If Not FunzioniFattureProforma.ControllaNumeroFatturaProformaUnivoco(Request("numerofattura"), ChiaveFattura) Then _
                Return "at_numerofatturanonunivoco"

            ' The effective date is optional: empty or 0 skips both checks. Otherwise it must be a
            ' valid date and, compared as a plain integer, must not be earlier than the invoice
            ' date. With yyyyMMdd-style numbers, integer order matches calendar order.
            If (Request("datadecorrenza") & "").Trim <> "" AndAlso Int32.Parse((Request("datadecorrenza") & "").Trim) > 0 AndAlso Not Utility.IsDate(Request("datadecorrenza") & "") Then Return "at_datadecorrenza"

            If (Request("datadecorrenza") & "").Trim <> "" AndAlso Int32.Parse((Request("datadecorrenza") & "").Trim) > 0 AndAlso Int32.Parse((Request("datadecorrenza") & "").Trim) < Int32.Parse((Request("datafattura") & "").Trim) Then Return "at_datadecmindatafat"

            Return ""
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return "er_ControllaDatiModificaTestata"
        End Try
    End Function


    ''' <summary>
    ''' Creates a pro-forma invoice from the set-up identified by Request("chiaveallestimento"). Db1
    ''' carries the transaction and every write, plus the reads that must see rows written earlier
    ''' in the same run. Db serves reads outside the transaction. Any failure throws, is logged and
    ''' rolls back the whole invoice, so no partial header or lines remain.
    ''' </summary>
    Private Sub TrasformaAllestimentoInProforma()
        Dim Db As New Odbc.OdbcConnection
        Dim Db1 As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Dim RifRigaOrdine As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = Nothing
        Dim IndirizzoAlternativo As String
        Dim ContattoRifFatturazione As Integer
        Dim ContattoRifSpedizione As Integer
        Dim EsenzioneIVA As Integer
        Dim ScontoPagamento As Decimal
        Dim Cambio As Decimal
        Dim TrasfNote As Boolean
        Dim DatiTestata As PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita
        Dim ChiaveTestataProforma As Integer
        Dim AnagraficaFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi
        Dim ClienteFatturazione As String
        Dim MadeInOriginale As String
        Dim OriginePreferenziale As PWKernel.FunzioniProdotti.OriginePreferenziale
        Dim ListaRighe As ArrayList
        Dim RigaCorrente As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento
        Dim ChiaveRigaProforma As Integer
        Dim ListaReferenze As ArrayList
        Dim ReferenzaCorrente As PWKernel.FunzioniProdotti.ReferenzaProdotto
        Dim ListaNoteReferenze As ArrayList
        Dim NotaReferenzaCorrente As PWKernel.FunzioniProdotti.NoteReferenzaProdotto
        Dim ListaNote As ArrayList
        Dim NotaCorrente As PWKernel.FunzioniCommenti.Nota
        Dim RigaOrdineVendita As PWKernel.FunzioniOrdiniVendita.RigaOrdine
        Dim TipoCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita
        Dim ListaConfigurazioni As ArrayList

        Try
            Db.ConnectionString = Login.DBAziendaString
            Db.Open()
            Db1.ConnectionString = Login.DBAziendaString
            Db1.Open()
            ' The transaction is opened before any read on Db1, because every later Db1 call
            ' passes it along.
            Transazione = Db1.BeginTransaction

            'Definizione dei campi testata
            RifRigaOrdine = Nothing
            IndirizzoAlternativo = Request("indirizzoalternativo") & ""
            ContattoRifFatturazione = 0
            If (Request("contattoriffatturazione") & "").Trim <> "" Then
                ' The request string is converted implicitly to Integer, so a non-numeric value
                ' throws and aborts the whole operation.
                ContattoRifFatturazione = Request("contattoriffatturazione")
            End If
            ContattoRifSpedizione = 0
            If (Request("contattorifspedizione") & "").Trim <> "" Then
                ContattoRifSpedizione = Request("contattorifspedizione")
            End If
            EsenzioneIVA = 0
            ' Unlike the other fields, this value is not trimmed before the empty check, so a
            ' whitespace-only value reaches Int32.Parse.
            If (Request("esenzioneiva") & "") <> "" Then
                EsenzioneIVA = Int32.Parse(Request("esenzioneiva") & "")
            End If
            ScontoPagamento = 0
            If (Request("scontopagamento") & "").Trim <> "" Then
                ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            End If
            Cambio = 0
            If (Request("cambio") & "").Trim <> "" Then
                Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)
            End If
            TrasfNote = False
            If (Request("trasfnote") & "").Trim <> "" Then
                ' Boolean.Parse accepts only "True" or "False", ignoring case; any other non-empty
                ' text aborts the operation.
                TrasfNote = Boolean.Parse(Request("trasfnote") & "")
            End If

            'Creazione della testata fattura proforma
            DatiTestata = FunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita( _
             Db1, Transazione, CInt(Request("chiaveallestimento")))
            ' The set-up header is read first, so a missing set-up fails before any invoice row is
            ' written.
            If DatiTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & Request("chiaveallestimento"))

            ' An empty effective date is sent as 0, which is the same value the validation treats
            ' as absent.
            ChiaveTestataProforma = FunzioniFattureProforma.CreaTestataFatturaProforma( _
             Db1, Transazione, Request("numerofattura"), CInt(Request("datafattura")), _
             Request("intestatario"), IndirizzoAlternativo, Request("causale") & "", Request("modalitapagamento") & "", _
             Request("valuta") & "", Cambio, Request("aspettoesterioredeibeni1") & "", _
             Request("aspettoesterioredeibeni2") & "", Request("modalitaconsegna") & "", _
             Request("modalitaspedizione") & "", Request("vettore") & "", Request("vettore2") & "", _
             ContattoRifFatturazione, ContattoRifSpedizione, EsenzioneIVA, Request("bancaappoggio") & "", _
             Request("originemerce") & "", ScontoPagamento, Request("bancacliente") & "", _
             (Request("tempiconsegna") & "").Trim, _
             DatiTestata.Chiave, TrasfNote, CInt(If((Request("datadecorrenza") & "").Trim = "", "0", (Request("datadecorrenza") & "").Trim)), 0, 0, _
             TelnoVan.TelnoVan.TipoDDT.Nessuno, 0)
            If ChiaveTestataProforma <= 0 Then Throw New Exception("er_CreaTestataFatturaProforma")

            'Definizione dell'anagrafica fatturazione
            AnagraficaFatturazione = FunzioniElementi.PrelevaAnagraficaElementi( _
             Db1, Transazione, Request("intestatario"), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Qualsiasi, False, False, False, False, False)
            ' The billing party must exist. When it has no separate billing customer, its own code
            ' is used as the billing customer for every line.
            If (AnagraficaFatturazione.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Request("intestatario"))
            ClienteFatturazione = AnagraficaFatturazione.ClienteFatturazione
            If ClienteFatturazione = "" Then ClienteFatturazione = AnagraficaFatturazione.Codice

            'Inizializzazione delle variabili
            MadeInOriginale = ""
            ' -1 is the starting value for the preferential origin. Product lines overwrite it,
            ' and other lines reset it, so no line inherits origin data from the previous one.
            OriginePreferenziale = -1

            'Definizione degli articoli da inserire nella fattura proforma
            ListaRighe = FunzioniAllestimentiVendita.RecuperaRigheAllestimentoVendita( _
             Db1, Transazione, CInt(Request("chiaveallestimento")), True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaCorrente, 0, "", False)
            ' Lines are processed in the order the set-up returns them. Each line becomes one
            ' pro-forma line, and product lines also get references and notes.
            For Each RigaCorrente In ListaRighe

                'Recupero made in origine e origine preferenziale (solo per i prodotti)
                If RigaCorrente.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ' Origin data is read on Db, outside the transaction. Its two variables are
                    ' passed to the call and then used as this line's made-in and
                    ' preferential-origin values.
                    If Not FunzioniAnagrafiche.RecuperaMadeInOriPrefEU( _
                     Db, RigaCorrente.Prodotto, MadeInOriginale, OriginePreferenziale) Then _
                        Throw New Exception("er_RecuperaMadeInOriPrefEU_" & RigaCorrente.Prodotto)
                Else
                    MadeInOriginale = ""
                    OriginePreferenziale = -1
                End If

                'Inserimento articolo nella fattura proforma
                ChiaveRigaProforma = FunzioniFattureProforma.InserisciRigaFatturaProforma( _
                 Db1, Transazione, Db, ChiaveTestataProforma, Request("numerofattura"), _
                 CInt(Request("datafattura")), RigaCorrente.ChiaveRigaOrdine, _
                 RigaCorrente.ChiaveOrdine, Request("causale") & "", AnagraficaFatturazione.Codice, _
                 ClienteFatturazione, Request("valuta"), Cambio, RigaCorrente.DataConsegnaRichiesta, _
                 RigaCorrente.TipoProdotto, RigaCorrente.TipoRiga, RigaCorrente.Prodotto, _
                 RigaCorrente.UnitaMisura, RigaCorrente.Quantita, RigaCorrente.Prezzo, _
                 RigaCorrente.Sconto1, RigaCorrente.Sconto2, RigaCorrente.Sconto3, RigaCorrente.Sconto4, _
                 RigaCorrente.Sconto5, RigaCorrente.Sconto6, RigaCorrente.Sconto7, _
                 RigaCorrente.Sconto8, RigaCorrente.Sconto9, RigaCorrente.ScontoNC, _
                 RigaCorrente.Riferimenti, RigaCorrente.DataRiferimenti, RigaCorrente.CodiceIva, _
                 RigaCorrente.Peso, RigaCorrente.Colli, "", False, RigaCorrente.Omaggio, True, True, RigaCorrente.DescrizioneProdotto, "", "", "", _
                 False, RigaCorrente.UMVendita, RigaCorrente.QuantitaVendita, RigaCorrente.PrezzoVendita, 0, 0, _
                 ScontoPagamento, MadeInOriginale, OriginePreferenziale)
                If ChiaveRigaProforma <= 0 Then Throw New Exception("er_InserisciRigaFatturaProforma")

                'Trasferisce la referenza "di riga" e quelle "di prodotto" dalla riga dell'ordine alla riga della fattura
                If RigaCorrente.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    RifRigaOrdine = Nothing
                    ' When the set-up line comes from an order line, that order line's reference
                    ' is copied. Only when no such reference is found does the code fall back to
                    ' calculating references for the product.
                    If RigaCorrente.ChiaveRigaOrdine > 0 Then
                        'Reperimento referenza di riga
                        RifRigaOrdine = FunzioniOrdiniVendita.RecuperaReferenzaRiga(Db, RigaCorrente.ChiaveRigaOrdine)
                        If RifRigaOrdine.Chiave > 0 Then
                            'Trasferimento referenza di riga
                            If Not FunzioniFattureProforma.InserisciReferenzaRigaProforma( _
                             Db1, Transazione, ChiaveTestataProforma, ChiaveRigaProforma, _
                             RifRigaOrdine.CodiceReferenza, RifRigaOrdine.DescrizioneReferenza, RifRigaOrdine.Etichette, _
                             RifRigaOrdine.DescrizioneAggiuntiva) Then _
                                Throw New Exception("er_InserisciReferenzaRigaProforma_" & RigaCorrente.Chiave)

                            'Recupero della referenza di prodotto
                            ListaReferenze = FunzioniProdotti.CalcolaReferenza(Db1, Transazione, RigaCorrente.Prodotto, AnagraficaFatturazione, PWKernel.FunzioniProdotti.TipoReferenza.Vendita, CInt(Request("datafattura")))
                            ' Only the first calculated product reference is used: its notes
                            ' flagged for pro-forma sales invoices are copied, then Exit For
                            ' leaves the loop. An empty list copies nothing.
                            For Each ReferenzaCorrente In ListaReferenze
                                'Recupero delle note della referenza
                                ListaNoteReferenze = FunzioniProdotti.RecuperaListaNoteReferenza(Db1, Transazione, ReferenzaCorrente.Chiave)
                                If ListaNoteReferenze Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & ReferenzaCorrente.Chiave)
                                For Each NotaReferenzaCorrente In ListaNoteReferenze
                                    If NotaReferenzaCorrente.RiportaSuFattureProVendita Then
                                        'Inserimento della nota referenza nella riga della fattura proforma
                                        If Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma( _
                                         Db1, Transazione, ChiaveRigaProforma, ChiaveTestataProforma, NotaReferenzaCorrente.Nota, _
                                         NotaReferenzaCorrente.TipoNota, NotaReferenzaCorrente.RiportaSuFattureProVendita = TelnoVan.TelnoVan.TipoRiportoNota.Si) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma_" & NotaReferenzaCorrente.Chiave)
                                    End If
                                Next
                                Exit For
                            Next

                        End If
                    End If


                    ' This branch also runs when the line has no order line, computing the line
                    ' references from the product, the billing party and the invoice date.
                    If RifRigaOrdine.Chiave <= 0 Then
                        If Not FunzioniFattureProforma.CalcolaReferenzeRigaProforma(Db1, Transazione, RigaCorrente.Prodotto, ChiaveTestataProforma, ChiaveRigaProforma, AnagraficaFatturazione, CInt(Request("datafattura"))) Then Throw New Exception("Er_CalcolaReferenzeRigaProforma")
                    End If

                    'Reperimento delle note di riga presenti nell'allestimento
                    ListaNote = FunzioniAllestimentiVendita.PrelevaNoteRigaAllestimento(Db, RigaCorrente.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaCorrente)
                    If ListaNote Is Nothing Then Throw New Exception("er_PrelevaNoteRigaAllestimento_" & RigaCorrente.Chiave)
                    For Each NotaCorrente In ListaNote
                        ' A set-up note is copied only if its type is set-up, shipping or invoice
                        ' note and its RIPORTASUFATTURA flag is true. Each flag is stored as text
                        ' and parsed with Boolean.Parse, so a value other than True or False
                        ' aborts the operation.
                        If (NotaCorrente.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaAllestimento OrElse NotaCorrente.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaSpedizione OrElse NotaCorrente.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaFattura) AndAlso Boolean.Parse(NotaCorrente.CampiCodice.Item("RIPORTASUFATTURA")) Then
                            If Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(Db1, Transazione, ChiaveRigaProforma, ChiaveTestataProforma, NotaCorrente.Nota, CType(NotaCorrente.CampiCodice.Item("TIPONOTA"), PWKernel.FunzioniCommenti.TipoNota), True) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma")
                        End If
                    Next

                    'Reperimento delle note di riga presenti nell'ordine
                    If RigaCorrente.ChiaveRigaOrdine > 0 Then
                        'Reperimento riga ordine
                        RigaOrdineVendita = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(Db1, Transazione, RigaCorrente.ChiaveRigaOrdine, True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaCorrente)
                        ' The order line is read inside the transaction. A missing order line is
                        ' treated as an error, not as a line without notes.
                        If RigaOrdineVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & RigaCorrente.ChiaveRigaOrdine)

                        'Trasferimento delle note dell'ordine
                        For Each NotaCorrente In RigaOrdineVendita.ListaNote
                            ' Order-line notes use the same type and invoice filter, but skip
                            ' notes flagged RIPORTASUALLESTIMENTO. Those are the ones marked for
                            ' the set-up, which the earlier set-up note step already covers, so
                            ' each note is inserted only once.
                            If (NotaCorrente.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaAllestimento OrElse NotaCorrente.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaSpedizione OrElse NotaCorrente.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaFattura) AndAlso Boolean.Parse(NotaCorrente.CampiCodice.Item("RIPORTASUFATTURA")) AndAlso Not Boolean.Parse(NotaCorrente.CampiCodice.Item("RIPORTASUALLESTIMENTO")) Then
                                If Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(Db1, Transazione, ChiaveRigaProforma, ChiaveTestataProforma, NotaCorrente.Nota, NotaCorrente.CampiCodice.Item("TIPONOTA"), True) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma")
                            End If
                        Next

                        ' Offer-line notes are added only when the order line has an offer key.
                        ' They also skip notes flagged for the set-up or for the order, which
                        ' earlier steps handle.
                        If RigaOrdineVendita.ChiaveRigaOfferta > 0 Then
                            'Reperimento delle note a livello di offerta
                            ListaNote = FunzioniOfferteVendita.RecuperaNoteRigaOfferta(Db, RigaOrdineVendita.ChiaveRigaOfferta, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaCorrente)
                            If ListaNote Is Nothing Then Throw New Exception("er_RecuperaNoteRigaOfferta_" & RigaOrdineVendita.ChiaveRigaOfferta)
                            For Each NotaCorrente In ListaNote
                                If (NotaCorrente.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaAllestimento OrElse NotaCorrente.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaSpedizione OrElse NotaCorrente.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaFattura) AndAlso (Boolean.Parse(NotaCorrente.CampiCodice.Item("RIPORTASUFATTURA")) AndAlso Not Boolean.Parse(NotaCorrente.CampiCodice.Item("RIPORTASUALLESTIMENTO"))) AndAlso Not Boolean.Parse(NotaCorrente.CampiCodice.Item("RIPORTASUORDINE")) Then
                                    If Not FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(Db1, Transazione, ChiaveRigaProforma, ChiaveTestataProforma, NotaCorrente.Nota, NotaCorrente.CampiCodice.Item("TIPONOTA"), True) Then Throw New Exception("er_InserisciNotaRigaFatturaProforma")
                                End If
                            Next
                        End If

                    End If
                End If

            Next

            'Settaggio contatore del numero documento
            TipoCausale = FunzioniAnagrafiche.RecuperaCausaleVendita(Db1, Transazione, Request("causale"))
            If TipoCausale.Codice = "" Then Throw New Exception("ER_RecuperaCausaleVendita_" & Request("causale"))
            ' The numbering configuration comes from the first value of the collection returned
            ' for the "FATPRO" document and the sales reason type. An empty list stops the
            ' operation before the counter is touched.
            ListaConfigurazioni = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(Db1, Transazione, "FATPRO", PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita, TipoCausale.TipoCausale, TipoCausale.Codice).Values(0)
            If ListaConfigurazioni.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_FATPRO")
            ' The counter is updated with the posted invoice number and the year, taken as the
            ' first four characters of the invoice date, inside the same transaction as the
            ' invoice.
            If Not FunzioniFattureProforma.SettaContatoreNumeroFatturaProforma(Db1, Transazione, Request("numerofattura"), Request("datafattura").ToString.Substring(0, 4), ListaConfigurazioni) Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")

            'Chiusura connessione
            Transazione.Commit()
            Db1.Close()
            Db.Close()

            ' After a successful commit the set-up page is refreshed. A script is then added that
            ' switches the tab to the new pro-forma invoice, using page 9 and the new header key.
            VaiSchedaAllestimento("")

            'Vado alla scheda della fattura proforma
            Dim Script As System.Web.UI.HtmlControls.HtmlGenericControl
            Dim Url As String

            Script = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            Url = "app=" & Request("app")
            Url = Url & "&page=9"
            Url = Url & "&chiavefattura=" & ChiaveTestataProforma
            ' GeneraUrl receives the query string before it is embedded in the tab-change script.
            GeneraUrl(Url, True, False, False)
            Script.InnerHtml = Utility.CreaScriptCambioTab("default.aspx?" & Url, "")
            Me.Controls.Add(Script)

        Catch Err As Exception

            Utility.LogRecord(Err, Login.Utente)
            ' Rollback runs only if the transaction was opened. Failures are logged with the
            ' current user and not shown on the page, so the redirect script is simply never
            ' added.
            If Not Transazione Is Nothing Then Transazione.Rollback()

        Finally
            ' Both connections are closed here on every path, covering failures that happen before
            ' the explicit closes.
            If Db1.State <> Data.ConnectionState.Closed Then Db1.Close()
            If Db.State <> Data.ConnectionState.Closed Then Db.Close()
        End Try

    End Sub


End Class
