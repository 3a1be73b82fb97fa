' Writes the DettaglioLinee elements of an electronic sales invoice into an XmlTextWriter: one for
' each non-text row and, for gift rows, a second negative reversal line unless configuration folds
' those amounts into running totals instead. A single private routine walks the rows in order. It
' reads master data through the FunzioniAnagrafiche, FunzioniDDTVendita, FunzioniElementi,
' FunzioniProdotti and quality-control helpers, and caches each lookup in dictionaries for the
' rest of the call. NumeroLinea and several dictionaries are passed by reference, so the line
' counter and the discount, gift and nature data carry back to the caller. Free text longer than
' LunghezzaNotaFattOrdinaria is word-wrapped into repeated AltriDatiGestionali entries.
Imports TelnoVan
Imports TelnoVan.Extensions
Imports Ionic.Zip
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Emits the rows of ListaRighe in list order into an element the caller has already opened on
    ''' Writer. NumeroLinea must hold the next line number and comes back one past the last line
    ''' written. Every failed lookup adds an error code to Errore, may set ParametroErrore or
    ''' ParametroEccezione, and then throws with Errore as the message, which leaves the XML half
    ''' written. HashSconti, HashNatureIva, HashOmaggioImporto and HashOmaggioImposta are filled in
    ''' place. HashAssogIva is expected to hold the IVA code of each non-text row. ObjLastAssogIva
    ''' returns the last rate holder used.
    ''' </summary>
    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Writer As XmlTextWriter, ByVal ObjConfigurazione As FunzioniPegasoWeb.ConfigFattEle, ByVal IsSanMarino As Boolean, ByVal ObjFatVen As TestataFatturaVendita, ByVal ListaRighe As ArrayList, ByRef NumeroLinea As Integer, ByVal ObjIntestatario As FunzioniElementi.AnagraficaElementi,
                                                                      ByVal ListaClieSped As ArrayList, ByVal ObjIndiClieFatt As FunzioniElementi.AnagraficaIndirizzo, ByVal ObjIndiClieSped As FunzioniElementi.AnagraficaIndirizzo, ByRef HashSconti As Dictionary(Of String, Decimal), ByRef HashOmaggioImporto As Dictionary(Of String, Decimal), ByRef HashOmaggioImposta As Dictionary(Of String, Decimal), ByVal HashAssogIva As SortedList, ByRef HashNatureIva As Hashtable,
                                                              ByRef ObjLastAssogIva As FunzioniAnagrafiche.AssoggettamentoFiscale, ByRef Errore As String, ByRef ParametroErrore As String, ByRef ParametroEccezione As String, ByVal NumeroDecimaliPrezzi As Integer)

        ' One helper object per master-data area, each built from Login. All lookups below use the
        ' DBDataRead connection except two, the header notes and the exemption declaration, which
        ' go through DBdata inside DBdataTran.
        Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
        Dim ObjFunzioniDdtVen As New FunzioniDDTVendita(Login)
        Dim ObjFunzioniElementi As New FunzioniElementi(Login)
        Dim ObjFunzioniProdotti As New FunzioniProdotti(Login)
        'Preleviamo le note della testata
        Dim ListaNoteTestata As ArrayList = RecuperaNoteTestataFatturaVendita(DBdata, DBdataTran, ObjFatVen.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
        ' Header notes are read once, as HTML, for the whole invoice. They feed both the NotaT
        ' entries on the first emitted line and the NotaF entries on the last one. A Nothing
        ' result is treated as a failure, and the invoice key goes into ParametroEccezione.
        If ListaNoteTestata Is Nothing Then
            Errore = Errore & "er_RecuperaNoteTestataFatturaVendita"
            ParametroEccezione = ObjFatVen.Chiave
            Throw New Exception(Errore)
        End If

        ' Per-call caches keyed by DDT key, trimmed product code, row key, trimmed expense code
        ' and trimmed unit code. Each is filled on its first miss and reused for later rows, so a
        ' repeated code costs one database read. Unlike the dictionaries passed in by reference,
        ' they are discarded when the method returns.
        Dim HashDdt As New Dictionary(Of Integer, FunzioniDDTVendita.TestataDDTVendita)
        Dim HashProdotti As New Dictionary(Of String, FunzioniProdotti.Prodotto)
        Dim HashReferenze As New Dictionary(Of Integer, ReferenzaRiga)
        Dim HashVociDiSpesa As New Dictionary(Of String, FunzioniAnagrafiche.VoceDiSpesa)
        Dim HashUm As New Dictionary(Of String, FunzioniAnagrafiche.UnitaMisura)
        ' The invoice's sale reason decides whether an F24 entry is added to every line, and it
        ' supplies the default EDI transfer type. An empty Codice means the lookup found nothing.
        ' This throw puts the reason code in its message and leaves Errore untouched, unlike most
        ' checks here.
        Dim ObjCausaleAzienda As FunzioniAnagrafiche.CausaleVendita = ObjFunzioniAnagrafiche.RecuperaCausaleVendita(DBDataRead, ObjFatVen.Causale)
        If (ObjCausaleAzienda.Codice & "").Trim = "" Then
            Throw New Exception("er_RecuperaCausaleVendita_" & ObjFatVen.Causale)
        End If

        ' Holders reused across rows and overwritten by each lookup. When the branch that
        ' refreshes a holder is skipped, it keeps the value from an earlier row; for example,
        ' ObjAssogIva is not refreshed for text rows.
        Dim ObjProdotto As New FunzioniProdotti.Prodotto
        Dim objVsp As New FunzioniAnagrafiche.VoceDiSpesa
        Dim ObjReferenza As New ReferenzaRiga
        Dim ObjUM As New FunzioniAnagrafiche.UnitaMisura
        Dim objNaturaIva As New FunzioniAnagrafiche.NaturaIva
        Dim objTestataDdt As New FunzioniDDTVendita.TestataDDTVendita
        Dim ObjAssogIva As New FunzioniAnagrafiche.AssoggettamentoFiscale
        Dim ObjAssogIvaOmaggio As New FunzioniAnagrafiche.AssoggettamentoFiscale

        'Non devo riportare le note testata della fattura nella fattura elettronica se hanno toni commerciali o doganali
        Dim FirstPass As Boolean = True
        ' Index of the last row that is not plain text. It is found before the main loop so that
        ' footer notes can be attached to the line that turns out to be last. If every row is text
        ' it stays -1, no index matches, and the footer notes are not written.
        Dim UltimaRigaEmessa As Integer = -1
        For i As Integer = 0 To ListaRighe.Count - 1
            If CType(ListaRighe(i), RigaFattura).TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo Then UltimaRigaEmessa = i
        Next
        ' Position of the current row within ListaRighe. Every row is counted, text rows included,
        ' so the value lines up with UltimaRigaEmessa.
        Dim IndiceRiga As Integer = -1
        For Each ObjRiga In ListaRighe
            IndiceRiga += 1
            ' Each element is cast to RigaFattura. Text rows produce no line of their own but
            ' still pass through the gift block after this If and still update ObjLastAssogIva.
            Dim ObjDatiRiga As RigaFattura = CType(ObjRiga, RigaFattura)
            'Le righe di testo non appaiono nel tracciato della fattura elettronica
            If ObjDatiRiga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo Then
                ' Payment discounts are summed per IVA code after each row is rounded to two
                ' decimals away from zero. For example, 1.005 becomes 1.01 and 2.004 becomes 2.00,
                ' so a code with these two rows adds 3.01. HashSconti is shared with the caller,
                ' so totals from earlier calls keep growing.
                If HashSconti.ContainsKey(ObjDatiRiga.CodiceIva) Then
                    HashSconti(ObjDatiRiga.CodiceIva) += Math.Round(ObjDatiRiga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero)
                Else
                    HashSconti.Add(ObjDatiRiga.CodiceIva, Math.Round(ObjDatiRiga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero))
                End If

                ' Opens the line element. It stays open while all the child tags below are written
                ' and closes only after the footer notes. NumeroLinea is written as its decimal
                ' text.
                Writer.WriteStartElement("DettaglioLinee")
                Writer.WriteStartElement("NumeroLinea")
                Writer.WriteRaw(NumeroLinea)
                Writer.WriteEndElement()

                'Solo se la causale è omaggio vado ad inserire il tag TipoCessionePrestazione=AB
                If ObjDatiRiga.Omaggio Then
                    Writer.WriteStartElement("TipoCessionePrestazione")
                    Writer.WriteRaw(Utility.ValidateString("AB", TelnoVan.TelnoVan.MatchType.NoSpecial)) ' AB Sconto in Fattura, AC Premio
                    Writer.WriteEndElement()
                Else
                    ' For a non-gift expense row, the expense item's TipoCessione becomes the
                    ' TipoCessionePrestazione when it is set, and a missing expense item is an
                    ' error. A gift row takes the fixed AB branch above instead and does not reach
                    ' this lookup.
                    If ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa Then
                        If HashVociDiSpesa.ContainsKey((ObjDatiRiga.Prodotto & "").Trim) Then
                            objVsp = HashVociDiSpesa.Item((ObjDatiRiga.Prodotto & "").Trim)
                        Else
                            'Vado a leggere la vdv associata
                            objVsp = ObjFunzioniAnagrafiche.RecuperaVoceDiSpesa(DBDataRead, (ObjDatiRiga.Prodotto & "").Trim)
                            If (objVsp.Codice & "").Trim = "" Then
                                Errore = Errore & "er_RecuperaVoceDiSpesa"
                                ParametroErrore = ObjDatiRiga.Prodotto
                                Throw New Exception(Errore)
                            End If
                            HashVociDiSpesa.Add((ObjDatiRiga.Prodotto & "").Trim, objVsp)
                        End If
                        If (objVsp.TipoCessione & "").Trim <> "" Then
                            Writer.WriteStartElement("TipoCessionePrestazione")
                            Writer.WriteRaw(Utility.ValidateString((objVsp.TipoCessione & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial)) ' AB Sconto in Fattura, AC Premio
                            Writer.WriteEndElement()
                        End If
                    End If
                End If

                'Riferimento Ordine Acquisto Cliente TAG IdOrdineAcquisto e Codice Commessa
                If ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Variabile OrElse ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa Then
                    ' Item codes are written only for variable-product and expense rows. Each
                    ' configured product setting adds at most one entry through the _Prodotto
                    ' helper, in configuration order, with objConf.Valore as the code type. Pegaso
                    ' and RiferimentoCliente settings always write an entry; the other settings
                    ' skip it when their source value is empty.
                    If ObjConfigurazione.Prodotti IsNot Nothing AndAlso ObjConfigurazione.Prodotti.Count > 0 Then
                        For Each objConf As FunzioniPegasoWeb.ConfigProdotto In ObjConfigurazione.Prodotti
                            Select Case objConf.Prodotto
                                Case FunzioniPegasoWeb.TipoProdotto.Pegaso
                                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_Prodotto(Writer, objConf.Valore, ObjDatiRiga.Prodotto)
                                Case FunzioniPegasoWeb.TipoProdotto.Ean
                                    ' EAN codes are written only for variable-product rows, so an
                                    ' expense row under an Ean setting produces nothing. The
                                    ' product record is cached by trimmed code, and a product
                                    ' without an EAN13 adds no entry.
                                    If ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Variabile Then
                                        'I prodotti variabili possono avere lo stesso codice ean13 per differenti magazzini.
                                        If HashProdotti.ContainsKey((ObjDatiRiga.Prodotto & "").Trim) Then
                                            ObjProdotto = HashProdotti.Item((ObjDatiRiga.Prodotto & "").Trim)
                                        Else
                                            ObjProdotto = ObjFunzioniProdotti.PrelevaProdotto(DBDataRead, ObjDatiRiga.Prodotto, False, False)
                                            If (ObjProdotto.Codice & "").Trim = "" Then
                                                Errore = Errore & "er_PrelevaProdotto"
                                                ParametroErrore = ObjDatiRiga.Prodotto
                                                Throw New Exception(Errore)
                                            End If
                                            HashProdotti.Add((ObjDatiRiga.Prodotto & "").Trim, ObjProdotto)
                                        End If
                                        If (ObjProdotto.Ean13 & "").Trim <> "" Then GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_Prodotto(Writer, objConf.Valore, ObjProdotto.Ean13)
                                    End If
                                Case FunzioniPegasoWeb.TipoProdotto.RiferimentoCliente
                                    ' The customer reference is keyed by the invoice row key. A
                                    ' found reference (Chiave > 0) is cached. When none exists,
                                    ' the row's product code is copied into the holder and written
                                    ' instead, and the next row with that key repeats the lookup
                                    ' because nothing was cached.
                                    If HashReferenze.ContainsKey(ObjDatiRiga.Chiave) Then
                                        ObjReferenza = HashReferenze.Item(ObjDatiRiga.Chiave)
                                    Else
                                        ObjReferenza = RecuperaReferenzaRiga(DBDataRead, ObjDatiRiga.Chiave)
                                        If ObjReferenza.Chiave > 0 Then
                                            HashReferenze.Add(ObjDatiRiga.Chiave, ObjReferenza)
                                        End If
                                    End If
                                    If ObjReferenza.Chiave <= 0 Then
                                        ObjReferenza.CodiceReferenza = ObjDatiRiga.Prodotto
                                    End If
                                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_Prodotto(Writer, objConf.Valore, ObjReferenza.CodiceReferenza)
                                ' The Commessa and Descrizione settings write the row's job code
                                ' or product description, but only when that value is non-empty
                                ' after trimming.
                                Case FunzioniPegasoWeb.TipoProdotto.Commessa
                                    If (ObjDatiRiga.Commessa & "").Trim <> "" Then GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_Prodotto(Writer, objConf.Valore, ObjDatiRiga.Commessa)
                                Case FunzioniPegasoWeb.TipoProdotto.Descrizione
                                    If (ObjDatiRiga.DescrizioneProdotto & "").Trim <> "" Then GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_Prodotto(Writer, objConf.Valore, ObjDatiRiga.DescrizioneProdotto)
                            End Select
                        Next
                    End If
                End If

                'Descrizione
                Writer.WriteStartElement("Descrizione")

                ' The description is trimmed and passed through ValidateString with NoSpecial
                ' before WriteRaw. This matters because WriteRaw copies its text into the XML
                ' without escaping.
                Writer.WriteRaw(Utility.ValidateString(ObjDatiRiga.DescrizioneProdotto.Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                Writer.WriteEndElement()

                ' By default, quantity, unit and unit price come from the sale-unit fields. When
                ' UsaUMVendita is off, all three switch together to the stock unit, its quantity
                ' and the company-currency price, so they stay consistent. PrezzoTotale below
                ' still uses VaTotVa in either case.
                Dim UnitaMisura As String = ObjDatiRiga.UMVendita
                Dim qta As Decimal = ObjDatiRiga.QuantitaVendita
                Dim PrezzoUnitario As Decimal = ObjDatiRiga.PrezzoVenVa
                If Not ObjConfigurazione.UsaUMVendita Then
                    UnitaMisura = ObjDatiRiga.UnitaMisura
                    qta = ObjDatiRiga.Quantita
                    PrezzoUnitario = ObjDatiRiga.PrezzoValAzienda
                End If
                ' Quantita and UnitaMisura are written only for variable-product and composition
                ' rows. Expense rows carry just the price, rate and totals.
                If ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Variabile OrElse ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Composizione Then
                    'Quantità
                    Writer.WriteStartElement("Quantita")
                    ' Decimals are rounded away from zero to NumeroDecimaliPrezzi places and
                    ' converted to text with the current culture, then any comma is swapped for a
                    ' dot. With two places, 3.125 becomes 3.13, and under a comma culture the text
                    ' 3,13 is written as 3.13. Decimal-to-string conversion adds no thousands
                    ' separators, so the only comma is the decimal one.
                    Writer.WriteRaw((Math.Round(qta, NumeroDecimaliPrezzi, MidpointRounding.AwayFromZero) & "").Replace(",", "."))
                    Writer.WriteEndElement()

                    'UnitaMisura
                    Writer.WriteStartElement("UnitaMisura")

                    ' The unit record is cached under the trimmed unit code chosen above. An
                    ' unknown code is an error, and the untrimmed code is reported.
                    If HashUm.ContainsKey((UnitaMisura & "").Trim) Then
                        ObjUM = HashUm.Item((UnitaMisura & "").Trim)
                    Else
                        ObjUM = ObjFunzioniAnagrafiche.RecuperaUnitaMisura(DBDataRead, (UnitaMisura & "").Trim)
                        If (ObjUM.Codice & "").Trim = "" Then
                            Errore = Errore & "er_RecuperaUnitaMisura"
                            ParametroErrore = UnitaMisura
                            Throw New Exception(Errore)
                        End If
                        HashUm.Add((UnitaMisura & "").Trim, ObjUM)
                    End If
                    ' With the EDI setting, the EDI code is written when present and the internal
                    ' code otherwise. The Pegaso setting and any other value both write the
                    ' internal code.
                    Select Case ObjConfigurazione.UM
                        Case FunzioniPegasoWeb.TipoUM.Pegaso
                            Writer.WriteRaw(Utility.ValidateString((ObjUM.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                        Case FunzioniPegasoWeb.TipoUM.EDI
                            'se codice edi è vuoto riporto il codice pegaso
                            If (ObjUM.CodiceEdi & "").Trim <> "" Then
                                Writer.WriteRaw(Utility.ValidateString((ObjUM.CodiceEdi & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                            Else
                                Writer.WriteRaw(Utility.ValidateString((ObjUM.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                            End If
                        Case Else ' FunzioniPegasoWeb.TipoUM.Pegaso
                            Writer.WriteRaw(Utility.ValidateString((ObjUM.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                    End Select
                    Writer.WriteEndElement()
                End If

                ' With CompetenzaServizi on, rows that come from a DDT get a competence period
                ' covering the whole calendar month of that DDT. Rows without a DDT key get no
                ' period. The DDT header is cached by key, and a missing one is an error.
                If ObjConfigurazione.CompetenzaServizi Then
                    If ObjDatiRiga.ChiaveDDT > 0 Then
                        If HashDdt.ContainsKey(ObjDatiRiga.ChiaveDDT) Then
                            objTestataDdt = HashDdt.Item(ObjDatiRiga.ChiaveDDT)
                        Else
                            objTestataDdt = ObjFunzioniDdtVen.RecuperaTestataDDTVendita(DBDataRead, ObjDatiRiga.ChiaveDDT)
                            If objTestataDdt.Chiave <= 0 Then
                                Errore = Errore & "er_RecuperaTestataDDTVendita_Servizi"
                                ParametroErrore = ObjDatiRiga.ChiaveDDT
                                Throw New Exception(Errore)
                            End If
                            HashDdt.Add(ObjDatiRiga.ChiaveDDT, objTestataDdt)
                        End If

                        ' DataDDT is stored as yyyyMMdd, and an invalid value skips the period
                        ' silently. The start is day 1 of the DDT month and the end comes from
                        ' DaysInMonth. So a DDT in February of a leap year gives a period from day
                        ' 1 to day 29, and one in April ends on day 30.
                        If Utility.IsDate(objTestataDdt.DataDDT) Then
                            Dim DataDdt As Date = Date.ParseExact(objTestataDdt.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                            Dim Datax As Date = Nothing
                            'DataInizioPeriodo
                            Datax = New Date(DataDdt.Year, DataDdt.Month, 1)
                            Writer.WriteStartElement("DataInizioPeriodo")
                            Writer.WriteRaw(Utility.ValidateString(Datax.ToString("yyyy-MM-dd"), TelnoVan.TelnoVan.MatchType.NoSpecial))
                            Writer.WriteEndElement()
                            'DataFinePeriodo
                            Dim FineMese As Integer = Date.DaysInMonth(DataDdt.Year, DataDdt.Month)
                            Datax = New Date(DataDdt.Year, DataDdt.Month, FineMese)
                            Writer.WriteStartElement("DataFinePeriodo")
                            Writer.WriteRaw(Utility.ValidateString(Datax.ToString("yyyy-MM-dd"), TelnoVan.TelnoVan.MatchType.NoSpecial))
                            Writer.WriteEndElement()
                        End If
                    End If
                End If

                'PrezzoUnitario
                Writer.WriteStartElement("PrezzoUnitario")
                ' The unit price is the value picked above, either the sale-currency price or the
                ' company-currency price, with the same rounding and dot separator as the
                ' quantity.
                Writer.WriteRaw((Math.Round(PrezzoUnitario, NumeroDecimaliPrezzi, MidpointRounding.AwayFromZero) & "").Replace(",", "."))
                Writer.WriteEndElement()

                'Gestione Sconti
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto1)
                ' Together with the call above, the nine slots Sconto1 to Sconto9 go through
                ' ScontoMagg in slot order, so any discount entries appear in the XML in that
                ' order. Whether a slot writes anything is decided inside that helper.
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto2)
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto3)
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto4)
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto5)
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto6)
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto7)
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto8)
                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto9)

                'PrezzoTotale
                Writer.WriteStartElement("PrezzoTotale")

                ' PrezzoTotale is the row's own VaTotVa rounded to NumeroDecimaliPrezzi places. It
                ' is not recomputed from the quantity, price and discounts written above.
                Writer.WriteRaw((Math.Round(ObjDatiRiga.VaTotVa, NumeroDecimaliPrezzi, MidpointRounding.AwayFromZero) & "").Replace(",", "."))
                Writer.WriteEndElement()

                'AliquotaIva
                ObjAssogIva = CType(HashAssogIva.Item(ObjDatiRiga.CodiceIva), FunzioniAnagrafiche.AssoggettamentoFiscale)
                ' The rate record comes straight from HashAssogIva for the row's IVA code, with no
                ' database fallback at this point. An entry whose Codice is empty stops generation
                ' and reports the IVA code.
                If (ObjAssogIva.Codice & "").Trim = "" Then
                    Errore = Errore & "er_AssoggettamentoFiscale"
                    ParametroErrore = ObjDatiRiga.CodiceIva
                    Throw New Exception(Errore)
                End If
                ' The rate is rounded to two decimals away from zero and written with a dot
                ' separator; for example, 4.005 becomes 4.01.
                Writer.WriteStartElement("AliquotaIVA")
                Writer.WriteRaw((Math.Round(ObjAssogIva.Aliquota, 2, MidpointRounding.AwayFromZero) & "").Replace(",", "."))
                Writer.WriteEndElement()

                'Ritenuta 'Si
                If (ObjDatiRiga.CodRitenuta & "").Trim <> "" Then
                    ' Any non-empty withholding code on the row marks the line with Ritenuta SI.
                    ' The code itself is not written.
                    Writer.WriteStartElement("Ritenuta")
                    Writer.WriteRaw("SI")
                    Writer.WriteEndElement()
                End If

                'Natura 
                If ObjAssogIva.Aliquota = 0 AndAlso (ObjAssogIva.CodNatura & "").Trim = "" Then
                    ' A zero-rate line needs a nature code. A missing one is an error, reported
                    ' with the rate code.
                    Errore = Errore & "er_CodiceNatura"
                    ParametroErrore = ObjAssogIva.Codice
                    Throw New Exception(Errore)
                End If

                'Se è azienda san marino posso mettere solo la natura N3.3
                If IsSanMarino AndAlso ObjAssogIva.Aliquota = 0 AndAlso (ObjAssogIva.CodNatura & "").ToUpper.Trim <> "N3.3" Then
                    Errore = Errore & "er_NaturaErrata_SanMarino"
                    ParametroErrore = ObjAssogIva.Codice
                    Throw New Exception(Errore)
                End If

                ' Natura is written only for zero-rate lines, using the Codice of the nature
                ' record rather than the raw CodNatura. HashNatureIva is shared with the caller,
                ' so a nature read here is reused by later calls.
                If (ObjAssogIva.CodNatura & "").Trim <> "" AndAlso ObjAssogIva.Aliquota = 0 Then
                    If HashNatureIva.ContainsKey((ObjAssogIva.CodNatura & "").Trim) Then
                        objNaturaIva = CType(HashNatureIva.Item((ObjAssogIva.CodNatura & "").Trim), FunzioniAnagrafiche.NaturaIva)
                    Else
                        objNaturaIva = ObjFunzioniAnagrafiche.RecuperaNaturaIva(DBDataRead, (ObjAssogIva.CodNatura & "").Trim)
                        If (objNaturaIva.Codice & "").Trim = "" Then
                            Errore = Errore & "er_RecuperaNaturaIva"
                            ParametroErrore = ObjAssogIva.CodNatura
                            Throw New Exception(Errore)
                        End If
                        HashNatureIva.Add((ObjAssogIva.CodNatura & "").Trim, objNaturaIva)
                    End If
                    Writer.WriteStartElement("Natura")
                    Writer.WriteRaw(Utility.ValidateString((objNaturaIva.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                    Writer.WriteEndElement()
                End If

                'Riferimento Amministrazione
                If ObjConfigurazione.TipoRifFattEle = FunzioniPegasoWeb.TipoRifFattEle.RifAmm AndAlso (ObjFatVen.RifFattEle & "").Trim <> "" Then
                    ' With the RifAmm setting and a non-empty invoice reference, the tag holds the
                    ' optional configured prefix, a space and the reference, cleaned and cut to 20
                    ' characters. For example, prefix ORD with reference 12345 gives ORD 12345,
                    ' and a 25-character result keeps its first 20. This branch takes precedence
                    ' over the gift and motivation cases below.
                    Dim Prefisso As String = ""
                    If (ObjConfigurazione.PrefissoRifFattEle & "").Trim <> "" Then
                        Prefisso = (ObjConfigurazione.PrefissoRifFattEle & "").Trim & " "
                    End If
                    Prefisso &= (ObjFatVen.RifFattEle & "").Trim
                    Prefisso = Utility.ValidateString((Prefisso & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial)
                    If (Prefisso & "").Trim.Length > 20 Then
                        Prefisso = (Prefisso & "").Trim.Substring(0, 20)
                    End If
                    Writer.WriteStartElement("RiferimentoAmministrazione")
                    Writer.WriteRaw((Prefisso & "").Trim)
                    Writer.WriteEndElement()
                Else
                    ' Otherwise, a gift row gets the fixed value L03, and a non-gift row gets the
                    ' document motivation when the invoice has one. With neither, no
                    ' RiferimentoAmministrazione is written.
                    If ObjDatiRiga.Omaggio Then
                        Writer.WriteStartElement("RiferimentoAmministrazione")
                        Writer.WriteRaw("L03")
                        Writer.WriteEndElement()
                    Else
                        If (ObjFatVen.MotivazioneDoc & "").Trim <> "" Then
                            Writer.WriteStartElement("RiferimentoAmministrazione")
                            Writer.WriteRaw(Utility.ValidateString((ObjFatVen.MotivazioneDoc & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                            Writer.WriteEndElement()
                        End If
                    End If
                End If
                'AltriDatiGestionali
                'Operazione senza fatturazione ai sensi dell’art.17, comma 6, lettere a) e b) del DPR 633/72 o in regime di reverse charge ai sensi dell’art.17, comma 5, DPR 633/72
                If (ObjAssogIva.CodNatura & "").Trim = "N2.1" Then
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "INVCONT", Nothing, Nothing, Nothing)
                End If

                ' When the sale reason has IvaF24 set, every emitted line gets an F24 entry.
                If ObjCausaleAzienda.IvaF24 Then
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "F24", Nothing, Nothing, Nothing)
                End If

                'Tipo di Cambio
                If (ObjFatVen.Valuta & "").Trim <> "" AndAlso (ObjFatVen.Valuta & "").Trim <> Login.ValutaAzienda Then
                    ' For an invoice in a currency other than Login.ValutaAzienda, a Cambio entry
                    ' carries the currency code as text and the row's VaTot as the number, rounded
                    ' and dot-separated. Note that this is VaTot, not the VaTotVa used for
                    ' PrezzoTotale. An empty currency counts as the company currency, so no entry
                    ' is written for it.
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "Cambio", ObjFatVen.Valuta, (Math.Round(ObjDatiRiga.VaTot, NumeroDecimaliPrezzi, MidpointRounding.AwayFromZero) & "").Replace(",", "."), Nothing)
                End If

                'A richiesta dei clienti vado a scrivere delle note calcolate da passare in tag specifico
                If ObjDatiRiga.Omaggio Then
                    ' Gift rows get an OMAGGIO entry with a fixed text. This is in addition to the
                    ' L03 reference above when RifAmm does not apply.
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "OMAGGIO", "Prodotto in omaggio", Nothing, Nothing)
                End If

                'Riferimento fattura elettronica collegata 
                If (ObjConfigurazione.TipoRifFattEle = FunzioniPegasoWeb.TipoRifFattEle.RifTesto OrElse ObjConfigurazione.TipoRifFattEle = FunzioniPegasoWeb.TipoRifFattEle.RifNum) AndAlso (ObjFatVen.RifFattEle & "").Trim <> "" Then
                    ' The entry type for the invoice reference is the configured prefix, cleaned
                    ' and cut to 10 characters, or RIF when no prefix is set. For example, a
                    ' 12-character prefix keeps its first 10.
                    Dim RifFatEle As String = ""
                    If (ObjConfigurazione.PrefissoRifFattEle & "").Trim <> "" Then
                        RifFatEle = Utility.ValidateString((ObjConfigurazione.PrefissoRifFattEle & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial)
                        If (RifFatEle & "").Trim.Length > 10 Then RifFatEle = (RifFatEle & "").Trim.Substring(0, 10)
                    Else
                        RifFatEle = "RIF"
                    End If
                    ' With RifNum, a reference that does not parse as an Integer is demoted to
                    ' text: 12345 stays numeric, while A-12 or 12.5 take the text route. The
                    ' setting is changed on ObjConfigurazione itself, so later rows of this call
                    ' also take the text route.
                    If ObjConfigurazione.TipoRifFattEle = FunzioniPegasoWeb.TipoRifFattEle.RifNum Then
                        If Not Integer.TryParse((ObjFatVen.RifFattEle & "").Trim, 0) OrElse Not Decimal.TryParse((ObjFatVen.RifFattEle & "").Trim, 0) Then
                            ObjConfigurazione.TipoRifFattEle = FunzioniPegasoWeb.TipoRifFattEle.RifTesto
                        End If
                    End If

                    Dim NotaText As String = ""
                    Dim NotaNumb As String = ""
                    ' Depending on the setting left after the demotion above, only one of the two
                    ' slots, text or number, is filled.
                    Select Case ObjConfigurazione.TipoRifFattEle
                        Case FunzioniPegasoWeb.TipoRifFattEle.RifTesto
                            NotaText = Utility.ValidateString((ObjFatVen.RifFattEle & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial)
                            ' A reference that fits within LunghezzaNotaFattOrdinaria goes out as
                            ' one entry. A longer one is wrapped into several entries that all
                            ' share the same type.
                            If (NotaText & "").Trim.Length <= LunghezzaNotaFattOrdinaria Then
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, RifFatEle, NotaText, Nothing, Nothing)
                            ElseIf (NotaText & "").Trim.Length > LunghezzaNotaFattOrdinaria Then
                                'Qui va lo spezza frasi
                                Dim LineaCorrente As String = ""
                                Dim LenLineaCorrente As Integer = 0
                                ' Before wrapping, the text is passed through AddSpaces. Text
                                ' without spaces goes through as a whole with limit
                                ' LunghezzaNotaFattOrdinaria; otherwise each word goes through
                                ' with one less than that limit and the words are rejoined with
                                ' single spaces. The result is then split on spaces for the loop
                                ' below.
                                If (NotaText & "").Trim.IndexOf(" ") = -1 Then
                                    NotaText = AddSpaces((NotaText & "").Trim, 0, LunghezzaNotaFattOrdinaria)
                                Else
                                    Dim TextLineaR As String = ""
                                    For Each Token As String In (NotaText & "").Trim.Split(" ")
                                        TextLineaR &= AddSpaces(Token, 0, LunghezzaNotaFattOrdinaria - 1) & " "
                                    Next
                                    NotaText = TextLineaR
                                End If
                                ' Greedy wrap, token by token: a token starts the line when the
                                ' line is empty and the token fits. It is appended after a space
                                ' while the joined length stays within the limit. Otherwise the
                                ' current line is flushed as one entry and the token starts a new
                                ' line. With a limit of 7 and the tokens AAA, BBB and CCC, the
                                ' entries are AAA BBB (7 characters) and then CCC.
                                For Each Token As String In (NotaText & "").Trim.Split(" ")
                                    'Verifico la lunghezza che la linea assumerebbe se aggiungessi il token corrente, lunghezzalineacor =indexof primo token della linea corrente(al momento non so se c'è già linea) + len(aggiungo il token) 
                                    LenLineaCorrente = (NotaText & "").Trim.IndexOf(LineaCorrente) + 1 + (LineaCorrente & " " & Token).Length
                                    If (LineaCorrente & "").Trim = "" AndAlso Not Token.Length > LunghezzaNotaFattOrdinaria Then
                                        LineaCorrente = Token
                                    ElseIf (LineaCorrente & " " & Token).Length <= LunghezzaNotaFattOrdinaria Then
                                        LineaCorrente = LineaCorrente & " " & Token
                                    ElseIf (LineaCorrente & " " & Token).Length > LunghezzaNotaFattOrdinaria OrElse LenLineaCorrente >= (NotaText & "").Trim.Length Then
                                        GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, RifFatEle, LineaCorrente, Nothing, Nothing)
                                        LineaCorrente = Token
                                    End If
                                Next
                                ' The last partial line is flushed after the loop, so the trailing
                                ' words are not lost.
                                If (LineaCorrente & "").Trim <> "" Then
                                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, RifFatEle, LineaCorrente, Nothing, Nothing)
                                End If
                            End If
                        Case FunzioniPegasoWeb.TipoRifFattEle.RifNum
                            NotaNumb = Utility.ValidateString((ObjFatVen.RifFattEle & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial)
                            ' Same length rules as the text branch, but each piece goes into the
                            ' number slot of the entry instead of the text slot.
                            If (NotaNumb & "").Trim.Length <= LunghezzaNotaFattOrdinaria Then
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, RifFatEle, Nothing, NotaNumb, Nothing)
                            ElseIf (NotaNumb & "").Trim.Length > LunghezzaNotaFattOrdinaria Then
                                Dim LineaCorrente As String = ""
                                Dim LenLineaCorrente As Integer = 0
                                If (NotaNumb & "").Trim.IndexOf(" ") = -1 Then
                                    NotaNumb = AddSpaces((NotaNumb & "").Trim, 0, LunghezzaNotaFattOrdinaria)
                                Else
                                    Dim TextLineaR As String = ""
                                    For Each Token As String In (NotaNumb & "").Trim.Split(" ")
                                        TextLineaR &= AddSpaces(Token, 0, LunghezzaNotaFattOrdinaria - 1) & " "
                                    Next
                                    NotaNumb = TextLineaR
                                End If
                                ' The same greedy wrap as for the text reference, with each
                                ' flushed piece placed in the number slot.
                                For Each Token As String In (NotaNumb & "").Trim.Split(" ")
                                    'Verifico la lunghezza che la linea assumerebbe se aggiungessi il token corrente, lunghezzalineacor =indexof primo token della linea corrente(al momento non so se c'è già linea) + len(aggiungo il token) 
                                    LenLineaCorrente = (NotaNumb & "").Trim.IndexOf(LineaCorrente) + 1 + (LineaCorrente & " " & Token).Length
                                    If (LineaCorrente & "").Trim = "" AndAlso Not Token.Length > LunghezzaNotaFattOrdinaria Then
                                        LineaCorrente = Token
                                    ElseIf (LineaCorrente & " " & Token).Length <= LunghezzaNotaFattOrdinaria Then
                                        LineaCorrente = LineaCorrente & " " & Token
                                    ElseIf (LineaCorrente & " " & Token).Length > LunghezzaNotaFattOrdinaria OrElse LenLineaCorrente >= (NotaNumb & "").Trim.Length Then
                                        GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, RifFatEle, Nothing, LineaCorrente, Nothing)
                                        LineaCorrente = Token
                                    End If
                                Next
                                If (LineaCorrente & "").Trim <> "" Then
                                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, RifFatEle, Nothing, LineaCorrente, Nothing)
                                End If
                            End If
                    End Select
                End If

                'Inserisco le note della riga.
                If ObjDatiRiga.ListaNote IsNot Nothing AndAlso ObjDatiRiga.ListaNote.Count > 0 Then
                    ' Row notes are written after the reference entries. Each note becomes one or
                    ' more entries, typed either Nota or by an inline type taken from the note
                    ' text itself.
                    For Each ObjNota As FunzioniCommenti.Nota In ObjDatiRiga.ListaNote
                        ' Empty notes are skipped, and so are notes whose RIPORTASUFATTURA field
                        ' parses to False. Boolean.Parse throws on any text other than true or
                        ' false in any letter case, which would abort the whole invoice.
                        If (ObjNota.pa & "").Trim = "" Then Continue For
                        'Non devo riportare le note righe che indicano il codice doganale se questo è già indicato 
                        'nella riga come vuole l'ufficio delle entrate.
                        If Not Boolean.Parse(ObjNota.CampiCodice("RIPORTASUFATTURA")) Then Continue For

                        ' HTML line breaks become spaces before cleaning. The cleaned text is
                        ' stored back into ObjNota.pa and used from here on.
                        ObjNota.pa = Utility.ValidateString(ObjNota.pa.Replace("<BR/>", " "), TelnoVan.TelnoVan.MatchType.NoSpecial)
                        Dim RifFatEle As String = ""
                        ' A note containing the *IAS* marker carries its own entry type. The first
                        ' piece returned by SplitToStrings, cut to 10 characters, becomes the
                        ' type, and the last piece becomes the text; any pieces in between are
                        ' dropped.
                        If ObjNota.pa.IndexOf("*IAS*") <> -1 Then
                            Dim Token As String() = Utility.SplitToStrings(ObjNota.pa, "*IAS*")
                            If Token.Count > 0 Then
                                RifFatEle = Token(0)
                                If (RifFatEle & "").Trim.Length > 10 Then RifFatEle = (RifFatEle & "").Trim.Substring(0, 10)
                                ObjNota.pa = Token(Token.Count - 1)
                            End If
                        End If
                        ' Notes without an inline type use Nota as the entry type, both for a
                        ' short note and for every wrapped piece of a long one.
                        If (ObjNota.pa & "").Trim.Length <= LunghezzaNotaFattOrdinaria Then
                            Dim Tipo As String = If(RifFatEle.IsEmpty, "Nota", RifFatEle)
                            GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, Tipo, ObjNota.pa.Trim, Nothing, Nothing)
                        ElseIf (ObjNota.pa & "").Trim.Length > LunghezzaNotaFattOrdinaria Then
                            'Qui va lo spezza frasi
                            Dim LineaCorrente As String = ""
                            Dim LenLineaCorrente As Integer = 0
                            ' Long notes are prepared with AddSpaces and wrapped by the same
                            ' greedy rule as the invoice reference.
                            If (ObjNota.pa & "").Trim.IndexOf(" ") = -1 Then
                                ObjNota.pa = AddSpaces((ObjNota.pa & "").Trim, 0, LunghezzaNotaFattOrdinaria)
                            Else
                                Dim TextLineaR As String = ""
                                For Each Token As String In (ObjNota.pa & "").Trim.Split(" ")
                                    TextLineaR &= AddSpaces(Token, 0, LunghezzaNotaFattOrdinaria - 1) & " "
                                Next
                                ObjNota.pa = TextLineaR
                            End If
                            For Each Token As String In (ObjNota.pa & "").Trim.Split(" ")
                                'Verifico la lunghezza che la linea assumerebbe se aggiungessi il token corrente, lunghezzalineacor =indexof primo token della linea corrente(al momento non so se c'è già linea) + len(aggiungo il token) 
                                LenLineaCorrente = (ObjNota.pa & "").Trim.IndexOf(LineaCorrente) + 1 + (LineaCorrente & " " & Token).Length
                                If (LineaCorrente & "").Trim = "" AndAlso Not Token.Length > LunghezzaNotaFattOrdinaria Then
                                    LineaCorrente = Token
                                ElseIf (LineaCorrente & " " & Token).Length <= LunghezzaNotaFattOrdinaria Then
                                    LineaCorrente = LineaCorrente & " " & Token
                                ElseIf (LineaCorrente & " " & Token).Length > LunghezzaNotaFattOrdinaria OrElse LenLineaCorrente >= (ObjNota.pa & "").Trim.Length Then
                                    Dim Tipo As String = If(RifFatEle.IsEmpty, "Nota", RifFatEle)
                                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, Tipo, LineaCorrente, Nothing, Nothing)
                                    LineaCorrente = Token
                                End If
                            Next
                            If (LineaCorrente & "").Trim <> "" Then
                                Dim Tipo As String = If(RifFatEle.IsEmpty, "Nota", RifFatEle)
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, Tipo, LineaCorrente, Nothing, Nothing)
                            End If
                        End If
                    Next
                End If

                'Qui va verificato se il cliente od il destinatario od il punto vendita necessita di un dato
                If (ObjConfigurazione.TipoDato & "").Trim <> "" Then
                    ' The per-line customer data entry pairs a text value with a number value.
                    ' Each value is chosen by its own setting, RifTesto or RifNumero, from the
                    ' same set of sources. Both values are wrapped into lists of pieces and then
                    ' written side by side under ObjConfigurazione.TipoDato.
                    Dim TipoDato As String = ""
                    Dim RifEfatDipr1 As String = ""
                    Dim RifEfatDipr2 As String = ""
                    Dim ArrTokenTest As New ArrayList
                    Dim ArrTokenNum As New ArrayList
                    Dim Delta As Integer = 0
                    Dim ObjIndirizzoDestinatario As New FunzioniElementi.AnagraficaIndirizzo
                    'Testata
                    If ObjConfigurazione.RifTesto <> 0 Then
                        ' A RifTesto of 0 means no text value. A setting outside the listed
                        ' sources leaves the value empty.
                        Select Case ObjConfigurazione.RifTesto
                            Case FunzioniPegasoWeb.RifTipoDato.Nad
                                'vado a prendere l'intestatario della fattura
                                'se l'intestazione ha un cliente di spedizione prendo il suo dato nad/edi
                                'altrimenti quello dell'intestatario
                                If ListaClieSped.Count > 0 Then
                                    ' Nad and Edi read the flow parameters of the shipping
                                    ' customers. The loop does not stop early, so the last
                                    ' customer with a positive ParametriFlussi.Codice wins, even
                                    ' when its code is empty. If that yields nothing, the invoice
                                    ' holder's code is used when its flow parameters exist.
                                    For Each objCliSped As FunzioniElementi.AnagraficaElementi In ListaClieSped
                                        If objCliSped.ParametriFlussi.Codice > 0 Then
                                            RifEfatDipr1 = (objCliSped.ParametriFlussi.CodNad & "").Trim
                                        End If
                                    Next
                                End If
                                If (RifEfatDipr1 & "").Trim = "" Then
                                    If ObjIntestatario.ParametriFlussi.Codice > 0 Then RifEfatDipr1 = (ObjIntestatario.ParametriFlussi.CodNad & "").Trim
                                End If
                            Case FunzioniPegasoWeb.RifTipoDato.Edi
                                'vado a prendere l'intestatario della fattura
                                'se l'intestazione ha un cliente di spedizione prendo il suo dato nad/edi
                                'altrimenti quello dell'intestatario
                                If ListaClieSped.Count > 0 Then
                                    For Each objCliSped As FunzioniElementi.AnagraficaElementi In ListaClieSped
                                        If objCliSped.ParametriFlussi.Codice > 0 Then
                                            RifEfatDipr1 = (objCliSped.ParametriFlussi.CodEdi & "").Trim
                                        End If
                                    Next
                                End If
                                If (RifEfatDipr1 & "").Trim = "" Then
                                    If ObjIntestatario.ParametriFlussi.Codice > 0 Then RifEfatDipr1 = (ObjIntestatario.ParametriFlussi.CodEdi & "").Trim
                                End If
                            Case FunzioniPegasoWeb.RifTipoDato.RagioneIntestatarioDDT
                                ' Uses the holder's name from the DDT. The row's DDT header is
                                ' fetched or taken from the cache, and the first shipping customer
                                ' whose code equals the DDT's IntestatarioOriginale supplies its
                                ' RagioneSociale. No match, or a row without a DDT, leaves the
                                ' value empty.
                                If ObjDatiRiga.ChiaveDDT > 0 Then
                                    If HashDdt.ContainsKey(ObjDatiRiga.ChiaveDDT) Then
                                        objTestataDdt = HashDdt.Item(ObjDatiRiga.ChiaveDDT)
                                    Else
                                        objTestataDdt = ObjFunzioniDdtVen.RecuperaTestataDDTVendita(DBDataRead, ObjDatiRiga.ChiaveDDT)
                                        If objTestataDdt.Chiave <= 0 Then
                                            Errore = Errore & "er_RecuperaTestataDDTVendita"
                                            ParametroErrore = ObjDatiRiga.ChiaveDDT
                                            Throw New Exception(Errore)
                                        End If
                                        HashDdt.Add(ObjDatiRiga.ChiaveDDT, objTestataDdt)
                                    End If
                                    For Each objCliSped As FunzioniElementi.AnagraficaElementi In ListaClieSped
                                        If (objCliSped.Codice & "").Trim = (objTestataDdt.IntestatarioOriginale & "").Trim Then
                                            RifEfatDipr1 = (objCliSped.RagioneSociale & "").Trim
                                            Exit For
                                        End If
                                    Next
                                End If
                            Case FunzioniPegasoWeb.RifTipoDato.IndirizzoDDT
                                ' Uses the delivery address of the shipping customer that matches
                                ' the DDT's IntestatarioOriginale. The DDT's alternative address
                                ' is used when it is a positive number; if it cannot be read, both
                                ' the DDT number and the address key are reported. Otherwise the
                                ' customer's first stored address is used, if there is one.
                                If ObjDatiRiga.ChiaveDDT > 0 Then
                                    If HashDdt.ContainsKey(ObjDatiRiga.ChiaveDDT) Then
                                        objTestataDdt = HashDdt.Item(ObjDatiRiga.ChiaveDDT)
                                    Else
                                        objTestataDdt = ObjFunzioniDdtVen.RecuperaTestataDDTVendita(DBDataRead, ObjDatiRiga.ChiaveDDT)
                                        If objTestataDdt.Chiave <= 0 Then
                                            Errore = Errore & "er_RecuperaTestataDDTVendita"
                                            ParametroErrore = ObjDatiRiga.ChiaveDDT
                                            Throw New Exception(Errore)
                                        End If
                                        HashDdt.Add(ObjDatiRiga.ChiaveDDT, objTestataDdt)
                                    End If
                                    If ListaClieSped.Count > 0 Then
                                        For Each objCliSped As FunzioniElementi.AnagraficaElementi In ListaClieSped
                                            If (objCliSped.Codice & "").Trim = (objTestataDdt.IntestatarioOriginale & "").Trim Then
                                                ' IndirizzoAlternativo is parsed with Integer.Parse
                                                ' after the empty check, so a non-numeric value
                                                ' throws a FormatException instead of producing an
                                                ' er_ code.
                                                If (objTestataDdt.IndirizzoAlternativo & "").Trim <> "" AndAlso Integer.Parse((objTestataDdt.IndirizzoAlternativo & "").Trim) > 0 Then
                                                    ObjIndirizzoDestinatario = ObjFunzioniElementi.PrelevaAnagraficaIndirizzo(DBDataRead, objTestataDdt.IndirizzoAlternativo)
                                                    If ObjIndirizzoDestinatario.Codice <= 0 Then
                                                        Errore = Errore & "er_prelevaanagraficaindirizzo_ddtalt"
                                                        ParametroErrore = objTestataDdt.NumeroDDT
                                                        ParametroEccezione = objTestataDdt.IndirizzoAlternativo
                                                        Throw New Exception(Errore)
                                                    End If
                                                Else
                                                    If objCliSped.Indirizzi IsNot Nothing AndAlso objCliSped.Indirizzi.Count > 0 Then
                                                        ObjIndirizzoDestinatario = objCliSped.Indirizzi.Item(0)
                                                    End If
                                                End If
                                                ' The address is flattened as Via,Civico CAP
                                                ' Localita Provincia, with a comma after the street
                                                ' and spaces elsewhere. An address holder with every
                                                ' field empty yields only the comma and spaces,
                                                ' which trims down to a single comma.
                                                RifEfatDipr1 = (ObjIndirizzoDestinatario.Via & "").Trim & "," & (ObjIndirizzoDestinatario.Civico & "").Trim & " " & (ObjIndirizzoDestinatario.CAP & "").Trim & " " & (ObjIndirizzoDestinatario.Localita & "").Trim & " " & (ObjIndirizzoDestinatario.Provincia & "").Trim
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            Case FunzioniPegasoWeb.RifTipoDato.CodiceGLN
                                ' GLN and store codes prefer the shipping address when it exists
                                ' (Codice > 0) and holds the value. Otherwise they fall back to
                                ' the billing address under the same test. If neither qualifies,
                                ' the value stays empty.
                                If ObjIndiClieSped.Codice > 0 AndAlso (ObjIndiClieSped.CodiceGLN & "").Trim <> "" Then
                                    RifEfatDipr1 = (ObjIndiClieSped.CodiceGLN & "").Trim
                                ElseIf ObjIndiClieFatt.Codice > 0 AndAlso (ObjIndiClieFatt.CodiceGLN & "").Trim <> "" Then
                                    RifEfatDipr1 = (ObjIndiClieFatt.CodiceGLN & "").Trim
                                End If
                            Case FunzioniPegasoWeb.RifTipoDato.CodiceNegozio
                                If ObjIndiClieSped.Codice > 0 AndAlso (ObjIndiClieSped.CodiceNegozio & "").Trim <> "" Then
                                    RifEfatDipr1 = (ObjIndiClieSped.CodiceNegozio & "").Trim
                                ElseIf ObjIndiClieFatt.Codice > 0 AndAlso (ObjIndiClieFatt.CodiceNegozio & "").Trim <> "" Then
                                    RifEfatDipr1 = (ObjIndiClieFatt.CodiceNegozio & "").Trim
                                End If
                        End Select
                        ' The chosen value is cleaned like the notes and collected into
                        ' ArrTokenTest. It is added as one piece if it fits the limit, skipped if
                        ' it is empty, or split into wrapped pieces otherwise.
                        RifEfatDipr1 = Utility.ValidateString(RifEfatDipr1.Replace("<BR/>", " "), TelnoVan.TelnoVan.MatchType.NoSpecial)
                        Dim LineaCorrente As String = ""
                        Dim LenLineaCorrente As Integer = 0
                        If (RifEfatDipr1 & "").Trim.Length <= LunghezzaNotaFattOrdinaria Then
                            If (RifEfatDipr1 & "").Trim <> "" Then
                                ArrTokenTest.Add((RifEfatDipr1 & "").Trim)
                            End If
                        ElseIf (RifEfatDipr1 & "").Trim.Length > LunghezzaNotaFattOrdinaria Then
                            'Qui va lo spezza frasi
                            If (RifEfatDipr1 & "").Trim.IndexOf(" ") = -1 Then
                                RifEfatDipr1 = AddSpaces((RifEfatDipr1 & "").Trim, 0, LunghezzaNotaFattOrdinaria)
                            Else
                                Dim TextLineaR As String = ""
                                For Each Token As String In (RifEfatDipr1 & "").Trim.Split(" ")
                                    TextLineaR &= AddSpaces(Token, 0, LunghezzaNotaFattOrdinaria - 1) & " "
                                Next
                                RifEfatDipr1 = TextLineaR
                            End If
                            ' Same greedy wrap as the notes, except that pieces go into
                            ' ArrTokenTest instead of the writer and empty pieces are dropped. The
                            ' final line is added after this block.
                            For Each Token As String In (RifEfatDipr1 & "").Trim.Split(" ")
                                'Verifico la lunghezza che la linea assumerebbe se aggiungessi il token corrente, lunghezzalineacor =indexof primo token della linea corrente(al momento non so se c'è già linea) + len(aggiungo il token) 
                                LenLineaCorrente = (RifEfatDipr1 & "").Trim.IndexOf(LineaCorrente) + 1 + (LineaCorrente & " " & Token).Length
                                If (LineaCorrente & "").Trim = "" AndAlso Not Token.Length > LunghezzaNotaFattOrdinaria Then
                                    LineaCorrente = Token
                                ElseIf (LineaCorrente & " " & Token).Length <= LunghezzaNotaFattOrdinaria Then
                                    LineaCorrente = LineaCorrente & " " & Token
                                ElseIf (LineaCorrente & " " & Token).Length > LunghezzaNotaFattOrdinaria OrElse LenLineaCorrente >= (RifEfatDipr1 & "").Trim.Length Then
                                    If (LineaCorrente & "").Trim <> "" Then
                                        ArrTokenTest.Add((LineaCorrente & "").Trim)
                                    End If
                                    LineaCorrente = Token
                                End If
                            Next
                        End If
                        If (LineaCorrente & "").Trim <> "" Then
                            ArrTokenTest.Add((LineaCorrente & "").Trim)
                        End If
                    End If

                    'NUMERO
                    If ObjConfigurazione.RifNumero <> 0 Then
                        ' The number value draws on the same sources as the text value; it is
                        ' chosen by RifNumero and collected into ArrTokenNum.
                        Select Case ObjConfigurazione.RifNumero
                            Case FunzioniPegasoWeb.RifTipoDato.Nad
                                'vado a prendere l'intestatario della fattura
                                'se l'intestazione ha un cliente di spedizione prendo il suo dato nad/edi
                                'altrimenti quello dell'intestatario
                                If ListaClieSped.Count > 0 Then
                                    For Each objCliSped As FunzioniElementi.AnagraficaElementi In ListaClieSped
                                        If objCliSped.ParametriFlussi.Codice > 0 Then
                                            RifEfatDipr2 = (objCliSped.ParametriFlussi.CodNad & "").Trim
                                        End If
                                    Next
                                End If
                                If (RifEfatDipr2 & "").Trim = "" Then
                                    If ObjIntestatario.ParametriFlussi.Codice > 0 Then RifEfatDipr2 = (ObjIntestatario.ParametriFlussi.CodNad & "").Trim
                                End If
                                ' On the number side, Nad and Edi codes get .00 appended, so a
                                ' code of 12345 is sent as 12345.00. The other sources are passed
                                ' on unchanged.
                                If (RifEfatDipr2 & "").Trim <> "" Then RifEfatDipr2 &= ".00"
                            Case FunzioniPegasoWeb.RifTipoDato.Edi
                                'vado a prendere l'intestatario della fattura
                                'se l'intestazione ha un cliente di spedizione prendo il suo dato nad/edi
                                'altrimenti quello dell'intestatario
                                If ListaClieSped.Count > 0 Then
                                    For Each objCliSped As FunzioniElementi.AnagraficaElementi In ListaClieSped
                                        If objCliSped.ParametriFlussi.Codice > 0 Then
                                            RifEfatDipr2 = (objCliSped.ParametriFlussi.CodEdi & "").Trim
                                        End If
                                    Next
                                End If
                                If (RifEfatDipr2 & "").Trim = "" Then
                                    If ObjIntestatario.ParametriFlussi.Codice > 0 Then RifEfatDipr2 = (ObjIntestatario.ParametriFlussi.CodEdi & "").Trim
                                End If
                                If (RifEfatDipr2 & "").Trim <> "" Then RifEfatDipr2 &= ".00"
                            Case FunzioniPegasoWeb.RifTipoDato.RagioneIntestatarioDDT
                                If ObjDatiRiga.ChiaveDDT > 0 Then
                                    If HashDdt.ContainsKey(ObjDatiRiga.ChiaveDDT) Then
                                        objTestataDdt = HashDdt.Item(ObjDatiRiga.ChiaveDDT)
                                    Else
                                        objTestataDdt = ObjFunzioniDdtVen.RecuperaTestataDDTVendita(DBDataRead, ObjDatiRiga.ChiaveDDT)
                                        If objTestataDdt.Chiave <= 0 Then
                                            Errore = Errore & "er_RecuperaTestataDDTVendita"
                                            ParametroErrore = ObjDatiRiga.ChiaveDDT
                                            Throw New Exception(Errore)
                                        End If
                                        HashDdt.Add(ObjDatiRiga.ChiaveDDT, objTestataDdt)
                                    End If
                                    For Each objCliSped As FunzioniElementi.AnagraficaElementi In ListaClieSped
                                        If (objCliSped.Codice & "").Trim = (objTestataDdt.IntestatarioOriginale & "").Trim Then
                                            RifEfatDipr2 = (objCliSped.RagioneSociale & "").Trim
                                            Exit For
                                        End If
                                    Next
                                End If
                            Case FunzioniPegasoWeb.RifTipoDato.IndirizzoDDT
                                If ObjDatiRiga.ChiaveDDT > 0 Then
                                    If HashDdt.ContainsKey(ObjDatiRiga.ChiaveDDT) Then
                                        objTestataDdt = HashDdt.Item(ObjDatiRiga.ChiaveDDT)
                                    Else
                                        objTestataDdt = ObjFunzioniDdtVen.RecuperaTestataDDTVendita(DBDataRead, ObjDatiRiga.ChiaveDDT)
                                        If objTestataDdt.Chiave <= 0 Then
                                            Errore = Errore & "er_RecuperaTestataDDTVendita"
                                            ParametroErrore = ObjDatiRiga.ChiaveDDT
                                            Throw New Exception(Errore)
                                        End If
                                        HashDdt.Add(ObjDatiRiga.ChiaveDDT, objTestataDdt)
                                    End If
                                    If ListaClieSped.Count > 0 Then
                                        For Each objCliSped As FunzioniElementi.AnagraficaElementi In ListaClieSped
                                            If (objCliSped.Codice & "").Trim = (objTestataDdt.IntestatarioOriginale & "").Trim Then
                                                ' Here the alternative address is taken whenever
                                                ' IndirizzoAlternativo is nonzero. Otherwise the
                                                ' first address of the matched customer is used when
                                                ' its list has any.
                                                If objTestataDdt.IndirizzoAlternativo <> 0 Then
                                                    ObjIndirizzoDestinatario = ObjFunzioniElementi.PrelevaAnagraficaIndirizzo(DBDataRead, objTestataDdt.IndirizzoAlternativo)
                                                    If ObjIndirizzoDestinatario.Codice <= 0 Then
                                                        Errore = Errore & "er_prelevaanagraficaindirizzo_ddtalt"
                                                        ParametroErrore = objTestataDdt.NumeroDDT
                                                        ParametroEccezione = objTestataDdt.IndirizzoAlternativo
                                                        Throw New Exception(Errore)
                                                    End If
                                                Else
                                                    If objCliSped.Indirizzi.Count > 0 Then
                                                        ObjIndirizzoDestinatario = objCliSped.Indirizzi.Item(0)
                                                    End If
                                                End If
                                                RifEfatDipr2 = (ObjIndirizzoDestinatario.Via & "").Trim & "," & (ObjIndirizzoDestinatario.Civico & "").Trim & " " & (ObjIndirizzoDestinatario.CAP & "").Trim & " " & (ObjIndirizzoDestinatario.Localita & "").Trim & " " & (ObjIndirizzoDestinatario.Provincia & "").Trim
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            Case FunzioniPegasoWeb.RifTipoDato.CodiceGLN
                                If ObjIndiClieSped.Codice > 0 AndAlso (ObjIndiClieSped.CodiceGLN & "").Trim <> "" Then
                                    RifEfatDipr2 = (ObjIndiClieSped.CodiceGLN & "").Trim
                                ElseIf ObjIndiClieFatt.Codice > 0 AndAlso (ObjIndiClieFatt.CodiceGLN & "").Trim <> "" Then
                                    RifEfatDipr2 = (ObjIndiClieFatt.CodiceGLN & "").Trim
                                End If
                            Case FunzioniPegasoWeb.RifTipoDato.CodiceNegozio
                                If ObjIndiClieSped.Codice > 0 AndAlso (ObjIndiClieSped.CodiceNegozio & "").Trim <> "" Then
                                    RifEfatDipr2 = (ObjIndiClieSped.CodiceNegozio & "").Trim
                                ElseIf ObjIndiClieFatt.Codice > 0 AndAlso (ObjIndiClieFatt.CodiceNegozio & "").Trim <> "" Then
                                    RifEfatDipr2 = (ObjIndiClieFatt.CodiceNegozio & "").Trim
                                End If
                        End Select
                        ' The number value is cleaned and split into ArrTokenNum by the same rules
                        ' as the text value.
                        RifEfatDipr2 = Utility.ValidateString(RifEfatDipr2.Replace("<BR/>", " "), TelnoVan.TelnoVan.MatchType.NoSpecial)
                        Dim LineaCorrente As String = ""
                        Dim LenLineaCorrente As Integer = 0
                        If (RifEfatDipr2 & "").Trim.Length <= LunghezzaNotaFattOrdinaria Then
                            If (RifEfatDipr2 & "").Trim <> "" Then
                                ArrTokenNum.Add((RifEfatDipr2 & "").Trim)
                            End If
                        ElseIf (RifEfatDipr2 & "").Trim.Length > LunghezzaNotaFattOrdinaria Then
                            'Qui va lo spezza frasi
                            If (RifEfatDipr2 & "").Trim.IndexOf(" ") = -1 Then
                                RifEfatDipr2 = AddSpaces((RifEfatDipr2 & "").Trim, 0, LunghezzaNotaFattOrdinaria)
                            Else
                                Dim TextLineaR As String = ""
                                For Each Token As String In (RifEfatDipr2 & "").Trim.Split(" ")
                                    TextLineaR &= AddSpaces(Token, 0, LunghezzaNotaFattOrdinaria - 1) & " "
                                Next
                                RifEfatDipr2 = TextLineaR
                            End If
                            For Each Token As String In (RifEfatDipr2 & "").Trim.Split(" ")
                                'Verifico la lunghezza che la linea assumerebbe se aggiungessi il token corrente, lunghezzalineacor =indexof primo token della linea corrente(al momento non so se c'è già linea) + len(aggiungo il token) 
                                LenLineaCorrente = (RifEfatDipr2 & "").Trim.IndexOf(LineaCorrente) + 1 + (LineaCorrente & " " & Token).Length
                                If (LineaCorrente & "").Trim = "" AndAlso Not Token.Length > LunghezzaNotaFattOrdinaria Then
                                    LineaCorrente = Token
                                ElseIf (LineaCorrente & " " & Token).Length <= LunghezzaNotaFattOrdinaria Then
                                    LineaCorrente = LineaCorrente & " " & Token
                                ElseIf (LineaCorrente & " " & Token).Length > LunghezzaNotaFattOrdinaria OrElse LenLineaCorrente >= (RifEfatDipr2 & "").Trim.Length Then
                                    If (LineaCorrente & "").Trim <> "" Then
                                        ArrTokenNum.Add((LineaCorrente & "").Trim)
                                    End If
                                    LineaCorrente = Token
                                End If
                            Next
                        End If
                        If (LineaCorrente & "").Trim <> "" Then
                            ArrTokenNum.Add((LineaCorrente & "").Trim)
                        End If
                    End If

                    'ho entrambi i token, potrei avere righe sfalsate e quindi creo due righe
                    Delta = ArrTokenTest.Count - ArrTokenNum.Count
                    ' Text and number pieces are paired by position; Delta is the text count minus
                    ' the number count. With equal counts, each pair shares one entry. With 2 text
                    ' pieces and 3 numbers, the entries are (t0,n0), (t1,n1) and (Nothing,n2).
                    ' With 3 text pieces and 1 number, they are (t0,n0), (t1,Nothing) and
                    ' (t2,Nothing). With no pieces on either side, nothing is written.
                    Dim BreakandNoData As Boolean = False
                    If ArrTokenTest.Count = 0 AndAlso ArrTokenNum.Count = 0 Then BreakandNoData = True
                    If Not BreakandNoData AndAlso Delta = 0 Then 'entrambi hanno la stessa quantità di token
                        If ArrTokenTest.Count > 0 AndAlso ArrTokenNum.Count > 0 Then
                            For x As Integer = 0 To ArrTokenTest.Count - 1
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, ObjConfigurazione.TipoDato, ArrTokenTest.Item(x).Trim, ArrTokenNum.Item(x).Trim, Nothing)
                            Next
                        End If
                    ElseIf Not BreakandNoData AndAlso Delta < 0 Then 'numero di token > test
                        If ArrTokenTest.Count > 0 Then
                            For x As Integer = 0 To ArrTokenTest.Count - 1
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, ObjConfigurazione.TipoDato, ArrTokenTest.Item(x).Trim, ArrTokenNum.Item(x).Trim, Nothing)
                            Next
                        End If
                        If ArrTokenNum.Count > 0 Then
                            'per le righe in eccedenza metto a Nothing
                            For x As Integer = ArrTokenTest.Count To ArrTokenNum.Count - 1
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, ObjConfigurazione.TipoDato, Nothing, ArrTokenNum.Item(x).Trim, Nothing)
                            Next
                        End If
                    ElseIf Not BreakandNoData AndAlso Delta > 0 Then 'Numero Num < tok
                        If ArrTokenNum.Count > 0 Then
                            For x As Integer = 0 To ArrTokenNum.Count - 1
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, ObjConfigurazione.TipoDato, ArrTokenTest.Item(x).Trim, ArrTokenNum.Item(x).Trim, Nothing)
                            Next
                        End If
                        If ArrTokenTest.Count > 0 Then
                            'riporto le righe in eccedenza tok con numr a Nothing
                            For x As Integer = ArrTokenNum.Count To ArrTokenTest.Count - 1
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, ObjConfigurazione.TipoDato, ArrTokenTest.Item(x).Trim, Nothing, Nothing)
                            Next
                        End If
                    End If
                End If

                'Qui va gestito il tipo cessione
                If (ObjConfigurazione.TipoDatoCessioneEDI & "").Trim <> "" AndAlso ObjConfigurazione.TipoCessioneEDI Then
                    ' An EDI transfer-type entry is written only when both a type name and the
                    ' TipoCessioneEDI switch are configured. The sale reason gives the default
                    ' value, and for expense rows the expense item's own value replaces it when
                    ' set. If neither is set, no entry is written.
                    Dim GenCessioneEDI As String = ""
                    If (ObjCausaleAzienda.TipoCessioneEDI & "").Trim <> "" Then GenCessioneEDI = (ObjCausaleAzienda.TipoCessioneEDI & "").Trim
                    If ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa Then
                        If HashVociDiSpesa.ContainsKey((ObjDatiRiga.Prodotto & "").Trim) Then
                            objVsp = HashVociDiSpesa.Item((ObjDatiRiga.Prodotto & "").Trim)
                        Else
                            'Vado a leggere la vdv associata
                            objVsp = ObjFunzioniAnagrafiche.RecuperaVoceDiSpesa(DBDataRead, (ObjDatiRiga.Prodotto & "").Trim)
                            If (objVsp.Codice & "").Trim = "" Then
                                Errore = Errore & "er_RecuperaVoceDiSpesa"
                                ParametroErrore = ObjDatiRiga.Prodotto
                                Throw New Exception(Errore)
                            End If
                            HashVociDiSpesa.Add((ObjDatiRiga.Prodotto & "").Trim, objVsp)
                        End If
                        If (objVsp.TipoCessioneEDI & "").Trim <> "" Then GenCessioneEDI = (objVsp.TipoCessioneEDI & "").Trim
                    End If
                    If (GenCessioneEDI & "").Trim <> "" Then GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, ObjConfigurazione.TipoDatoCessioneEDI, GenCessioneEDI.Trim, Nothing, Nothing)
                End If

                'Gestione Lotti
                If ObjConfigurazione.StampaLotti Then
                    ' Lot entries use TipoDatoLotti as their type, or LOTTI when that setting is
                    ' blank.
                    Dim TipoDatoAltriDati As String = If((ObjConfigurazione.TipoDatoLotti & "").Trim <> "", (ObjConfigurazione.TipoDatoLotti & "").Trim, "LOTTI")
                    Dim ObjCQ As New FunzioniControlloQualita(Login)
                    Dim ListaPrel As New ArrayList
                    ' Picks are read first from the originating DDT row, when the row has one. If
                    ' that gives none, they are read from the invoice row itself. A Nothing result
                    ' from either lookup is an error; an empty list is not.
                    If ObjDatiRiga.ChiaveRigaDDT > 0 Then
                        ListaPrel = ObjCQ.RecuperaPrelievi(DBDataRead, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, ObjDatiRiga.ChiaveRigaDDT, ObjDatiRiga.Magazzino, 0)
                        If ListaPrel Is Nothing Then
                            Errore = Errore & "er_RecuperaPrelievi_DDT"
                            ParametroErrore = ObjDatiRiga.ChiaveRigaDDT
                            Throw New Exception(Errore)
                        End If
                    End If
                    If ListaPrel.Count = 0 Then
                        ListaPrel = ObjCQ.RecuperaPrelievi(DBDataRead, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaFatturaVendita, ObjDatiRiga.Chiave, ObjDatiRiga.Magazzino, 0)
                        If ListaPrel Is Nothing Then
                            Errore = Errore & "er_RecuperaPrelievi_FAT"
                            ParametroErrore = ObjDatiRiga.Chiave
                            Throw New Exception(Errore)
                        End If
                    End If


                    ' The lot header of each pick is read, with no caching. Its external lot code
                    ' is kept once per distinct value, in pick order, using an exact
                    ' case-sensitive comparison.
                    Dim ListaLotti As New List(Of String)
                    If ListaPrel.Count > 0 Then
                        Dim ObjTestataLotto As New FunzioniControlloQualita.TestataLotto
                        For Each ObjPrel As FunzioniControlloQualita.Prelievo In ListaPrel
                            ObjTestataLotto = ObjCQ.RecuperaTestataLotto(DBDataRead, ObjPrel.ChiaveTestataLotto)
                            If ObjTestataLotto.Chiave <= 0 Then
                                Errore = Errore & "er_RecuperaTestataLotto"
                                ParametroErrore = ObjPrel.ChiaveTestataLotto
                                Throw New Exception(Errore)
                            End If
                            If Not ListaLotti.Contains(ObjTestataLotto.LottoEsterno) Then ListaLotti.Add(ObjTestataLotto.LottoEsterno)
                        Next
                    End If
                    Dim Spezzata As String = ""
                    Dim LenLineaCorrente As Integer = 0
                    Dim LineaCorrente As String = ""
                    ' Lots are joined with a comma and a space while the joined text fits the
                    ' limit. The first lot that would overflow flushes the text gathered so far
                    ' and starts a new piece. With a limit of 10 and the lots AB12, CD34 and EF56,
                    ' the entries are AB12, CD34 (10 characters) and then EF56. Empty lot codes
                    ' are skipped.
                    If ListaLotti.Count > 0 Then
                        For Each Lotto As String In ListaLotti
                            If Lotto.IsEmpty Then Continue For
                            If Spezzata.IsEmpty Then
                                LineaCorrente = Lotto
                            Else
                                LineaCorrente = Spezzata & ", " & Lotto
                            End If
                            If (LineaCorrente & "").Trim.Length > LunghezzaNotaFattOrdinaria Then
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, TipoDatoAltriDati, Spezzata.Trim, Nothing, Nothing)
                                Spezzata = (Lotto & "").Trim
                                LineaCorrente = (Lotto & "").Trim
                            Else
                                Spezzata = (LineaCorrente & "").Trim
                            End If
                        Next
                        If (LineaCorrente & "").Trim <> "" Then
                            GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, TipoDatoAltriDati, Spezzata.Trim, Nothing, Nothing)
                        End If
                    End If
                End If


                'Al primo giro mettiamo anche le note di testata della fatturazione standard
                If FirstPass Then
                    ' Header notes go only into the first line emitted by this call. The flag is
                    ' cleared before writing, so later lines skip this block.
                    FirstPass = False

                    For Each ObjNotaT As FunzioniCommenti.Nota In ListaNoteTestata
                        'Se è vuoto non lo stampiamo a monitor...
                        If (ObjNotaT.pa & "").Trim = "" Then
                            Continue For
                        End If
                        ' Only notes positioned at TESTATA whose type is neither customs tariff
                        ' nor commercial are written, as NotaT entries. Short notes go out whole;
                        ' long ones are wrapped by the greedy rule.
                        If (ObjNotaT.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso
                           (ObjNotaT.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.TariffaDoganale AndAlso (ObjNotaT.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.Commerciale Then
                            ObjNotaT.pa = Utility.ValidateString(If(ObjNotaT.pa.Replace("<BR/>", " "), ""), TelnoVan.TelnoVan.MatchType.NoSpecial)
                            If (ObjNotaT.pa & "").Trim.Length <= LunghezzaNotaFattOrdinaria Then
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "NotaT", ObjNotaT.pa.Trim, Nothing, Nothing)
                            ElseIf (ObjNotaT.pa & "").Trim.Length > LunghezzaNotaFattOrdinaria Then
                                Dim LineaCorrente As String = ""
                                Dim LenLineaCorrente As Integer = 0
                                ' Long header notes are prepared with AddSpaces and split on
                                ' spaces in the same way as the row notes. Each flushed piece is
                                ' trimmed before it is written.
                                If (ObjNotaT.pa & "").Trim.IndexOf(" ") = -1 Then
                                    ObjNotaT.pa = AddSpaces((ObjNotaT.pa & "").Trim, 0, LunghezzaNotaFattOrdinaria)
                                Else
                                    Dim TextLineaR As String = ""
                                    For Each Token As String In (ObjNotaT.pa & "").Trim.Split(" ")
                                        TextLineaR &= AddSpaces(Token, 0, LunghezzaNotaFattOrdinaria - 1) & " "
                                    Next
                                    ObjNotaT.pa = TextLineaR
                                End If
                                For Each Token As String In (ObjNotaT.pa & "").Trim.Split(" ")
                                    'Verifico la lunghezza che la linea assumerebbe se aggiungessi il token corrente, lunghezzalineacor =indexof primo token della linea corrente(al momento non so se c'è già linea) + len(aggiungo il token) 
                                    If (LineaCorrente & "").Trim = "" AndAlso Not Token.Length > LunghezzaNotaFattOrdinaria Then
                                        LineaCorrente = Token
                                    Else
                                        LenLineaCorrente = (ObjNotaT.pa & "").Trim.IndexOf(LineaCorrente) + 1 + (LineaCorrente & " " & Token).Length
                                        If (LineaCorrente & " " & Token).Length <= LunghezzaNotaFattOrdinaria Then
                                            LineaCorrente = LineaCorrente & " " & Token
                                        ElseIf (LineaCorrente & " " & Token).Length > LunghezzaNotaFattOrdinaria OrElse LenLineaCorrente >= (ObjNotaT.pa & "").Trim.Length Then
                                            GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "NotaT", LineaCorrente.Trim, Nothing, Nothing)
                                            LineaCorrente = Token
                                        End If
                                    End If
                                Next
                                If (LineaCorrente & "").Trim <> "" Then
                                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "NotaT", LineaCorrente.Trim, Nothing, Nothing)
                                End If
                            End If
                        End If
                    Next

                End If
                
                'NOTA INTENTO
                If ObjFatVen.EsenzioneIva > 0 Then
                    ' A declaration of intent linked to the invoice (EsenzioneIva > 0) must exist.
                    ' It is read again on every emitted line, through the transactional connection
                    ' and without caching.
                    Dim TestataEsIva As FunzioniElementi.DichiarazioneEsenzione = ObjFunzioniElementi.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, ObjFatVen.EsenzioneIva)
                    If TestataEsIva.Codice <= 0 Then
                        Errore = Errore & "er_PrelevaDichiarazioneEsenzione"
                        ParametroErrore = ObjFatVen.EsenzioneIva
                        Throw New Exception(Errore)
                    End If
                    Dim DiChiarazioneI As String = (TestataEsIva.Protocollo & "").Trim
                    ' The protocol must contain 17 digits, a dash or slash, and then 6 digits. The
                    ' pattern is not anchored, so extra characters around that sequence still
                    ' pass. On failure, both the declaration key and the raw protocol are
                    ' reported.
                    Dim check As New Regex("\d{17}([-\/])\d{6}")
                    If Not check.IsMatch(DiChiarazioneI) Then
                        Errore = Errore & "er_FormatoDichiarazioneEsenzioneErrato"
                        ParametroErrore = ObjFatVen.EsenzioneIva
                        ParametroEccezione = TestataEsIva.Protocollo
                        Throw New Exception(Errore)
                    End If
                    Dim AltraDataFatturaElettronica As String = ""
                    If Not Utility.IsDate(TestataEsIva.DataRilascio) Then
                        Errore = Errore & "er_DataRilascioDichiarazioneEsenzioneErrato"
                        ParametroErrore = ObjFatVen.EsenzioneIva
                        ParametroEccezione = TestataEsIva.DataRilascio
                        Throw New Exception(Errore)
                    End If
                    ' The release date must be a valid yyyyMMdd value. It is rewritten as
                    ' yyyy-MM-dd and placed in the date slot of every INTENTO entry, including
                    ' each wrapped piece.
                    AltraDataFatturaElettronica = Date.ParseExact(TestataEsIva.DataRilascio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyy-MM-dd")

                    ' The protocol becomes the INTENTO text. It is cleaned and, when it exceeds
                    ' the limit, wrapped with the same rules as the notes.
                    If (DiChiarazioneI & "").Trim <> "" Then
                        DiChiarazioneI = Utility.ValidateString(If(DiChiarazioneI, ""), TelnoVan.TelnoVan.MatchType.NoSpecial)
                        If (DiChiarazioneI & "").Trim.Length <= LunghezzaNotaFattOrdinaria Then
                            GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "INTENTO", DiChiarazioneI, Nothing, AltraDataFatturaElettronica)
                        ElseIf (DiChiarazioneI & "").Trim.Length > LunghezzaNotaFattOrdinaria Then
                            Dim LineaCorrente As String = ""
                            Dim LenLineaCorrente As Integer = 0
                            If (DiChiarazioneI & "").Trim.IndexOf(" ") = -1 Then
                                DiChiarazioneI = AddSpaces((DiChiarazioneI & "").Trim, 0, LunghezzaNotaFattOrdinaria)
                            Else
                                Dim TextLineaR As String = ""
                                For Each Token As String In (DiChiarazioneI & "").Trim.Split(" ")
                                    TextLineaR &= AddSpaces(Token, 0, LunghezzaNotaFattOrdinaria - 1) & " "
                                Next
                                DiChiarazioneI = TextLineaR
                            End If
                            For Each Token As String In (DiChiarazioneI & "").Trim.Split(" ")
                                'Verifico la lunghezza che la linea assumerebbe se aggiungessi il token corrente, lunghezzalineacor =indexof primo token della linea corrente(al momento non so se c'è già linea) + len(aggiungo il token) 
                                If (LineaCorrente & "").Trim = "" AndAlso Not Token.Length > LunghezzaNotaFattOrdinaria Then
                                    LineaCorrente = Token
                                Else
                                    LenLineaCorrente = (DiChiarazioneI & "").Trim.IndexOf(LineaCorrente) + 1 + (LineaCorrente & " " & Token).Length
                                    If (LineaCorrente & " " & Token).Length <= LunghezzaNotaFattOrdinaria Then
                                        LineaCorrente = LineaCorrente & " " & Token
                                    ElseIf (LineaCorrente & " " & Token).Length > LunghezzaNotaFattOrdinaria OrElse LenLineaCorrente >= (DiChiarazioneI & "").Trim.Length Then
                                        GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "INTENTO", LineaCorrente, Nothing, AltraDataFatturaElettronica)
                                        LineaCorrente = Token
                                    End If
                                End If
                            Next
                            If (LineaCorrente & "").Trim <> "" Then
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "INTENTO", LineaCorrente, Nothing, AltraDataFatturaElettronica)
                            End If
                        End If
                    End If
                End If

                'Qui vanno messe le note di fine fattura se ve ne sono, sull'ultima riga.
                If IndiceRiga = UltimaRigaEmessa Then
                    ' Footer notes go inside the line written for the last non-text row of
                    ' ListaRighe, whatever the text and reversal rows before it.
                    For Each objNota As FunzioniCommenti.Nota In ListaNoteTestata
                        'Se è vuoto non lo stampiamo a monitor...
                        If (objNota.pa & "").Trim = "" Then Continue For

                        ' Only FONDO notes outside the customs tariff and commercial types
                        ' qualify. A short note is written untrimmed as a single NotaF entry; a
                        ' long one is wrapped into several.
                        If Not objNota.pa.Trim = "" AndAlso (objNota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso
                                (objNota.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.TariffaDoganale AndAlso (objNota.CampiCodice("TIPONOTA") & "").Trim <> FunzioniCommenti.TipoNota.Commerciale Then
                            objNota.pa = Utility.ValidateString(objNota.pa.Replace("<BR/>", " "), TelnoVan.TelnoVan.MatchType.NoSpecial)
                            If (objNota.pa & "").Trim.Length <= LunghezzaNotaFattOrdinaria Then
                                GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "NotaF", objNota.pa, Nothing, Nothing)
                            ElseIf (objNota.pa & "").Trim.Length > LunghezzaNotaFattOrdinaria Then
                                Dim LineaCorrente As String = ""
                                Dim LenLineaCorrente As Integer = 0
                                If (objNota.pa & "").Trim.IndexOf(" ") = -1 Then
                                    objNota.pa = AddSpaces((objNota.pa & "").Trim, 0, LunghezzaNotaFattOrdinaria)
                                Else
                                    Dim TextLineaR As String = ""
                                    For Each Token As String In (objNota.pa & "").Trim.Split(" ")
                                        TextLineaR &= AddSpaces(Token, 0, LunghezzaNotaFattOrdinaria - 1) & " "
                                    Next
                                    objNota.pa = TextLineaR
                                End If
                                For Each Token As String In (objNota.pa & "").Trim.Split(" ")
                                    'Verifico la lunghezza che la linea assumerebbe se aggiungessi il token corrente, lunghezzalineacor =indexof primo token della linea corrente(al momento non so se c'è già linea) + len(aggiungo il token) 
                                    If (LineaCorrente & "").Trim = "" AndAlso Not Token.Length > LunghezzaNotaFattOrdinaria Then
                                        LineaCorrente = Token
                                    Else
                                        LenLineaCorrente = (objNota.pa & "").Trim.IndexOf(LineaCorrente) + 1 + (LineaCorrente & " " & Token).Length
                                        If (LineaCorrente & " " & Token).Length <= LunghezzaNotaFattOrdinaria Then
                                            LineaCorrente = LineaCorrente & " " & Token
                                        ElseIf (LineaCorrente & " " & Token).Length > LunghezzaNotaFattOrdinaria OrElse LenLineaCorrente >= (objNota.pa & "").Trim.Length Then
                                            GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "NotaF", LineaCorrente, Nothing, Nothing)
                                            LineaCorrente = Token
                                        End If
                                    End If
                                Next
                                If (LineaCorrente & "").Trim <> "" Then
                                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "NotaF", LineaCorrente, Nothing, Nothing)
                                End If
                                'Fine Spezza frasi
                            End If
                        End If
                    Next
                End If

                ' Closes the DettaglioLinee opened for this row. Every tag above must already be
                ' closed at this point, or the nesting shifts.
                Writer.WriteEndElement()

                ' The counter advances once for each written line, including reversal lines, so
                ' the caller can continue the numbering after this call.
                NumeroLinea += 1
            End If

            'QUI DEVO TRATTARE LO STORNO PER RIVALSA IVA
            'Creo una riga di storno del valore omaggio.
            'Aliquota iva = a quella dell'iva associata agli omaggi.
            If ObjDatiRiga.Omaggio Then
                ' Gift rows are handled after the main line, and this block runs for any row
                ' flagged Omaggio whatever its TipoRiga. The reversal rate starts empty and is
                ' resolved from the row's IVA code. Unlike the main line, a code missing from
                ' HashAssogIva is read from the database and added to that shared list.
                ObjAssogIvaOmaggio = New FunzioniAnagrafiche.AssoggettamentoFiscale
                If HashAssogIva.ContainsKey(ObjDatiRiga.CodiceIva) Then
                    ObjAssogIva = CType(HashAssogIva.Item(ObjDatiRiga.CodiceIva), FunzioniAnagrafiche.AssoggettamentoFiscale)
                Else
                    ObjAssogIva = ObjFunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBDataRead, ObjDatiRiga.CodiceIva)
                    If (ObjAssogIva.Codice & "").Trim = "" Then
                        Errore = Errore & "er_RecuperaAssoggettamentoFiscale"
                        ParametroErrore = ObjDatiRiga.CodiceIva
                        Throw New Exception(Errore)
                    End If
                    HashAssogIva.Add(ObjDatiRiga.CodiceIva, ObjAssogIva)
                End If
                ' Resolution order: first, the row rate's own CodXStornoOmaggio when it is set.
                ' Otherwise, the rate for CodXOmaggio replaces ObjAssogIva, and that rate's
                ' CodXStornoOmaggio is used. Each code read is cached in HashAssogIva under its
                ' trimmed value.
                If (ObjAssogIva.CodXStornoOmaggio & "").Trim <> "" Then
                    If HashAssogIva.ContainsKey((ObjAssogIva.CodXStornoOmaggio & "").Trim) Then
                        ObjAssogIvaOmaggio = CType(HashAssogIva.Item((ObjAssogIva.CodXStornoOmaggio & "").Trim), FunzioniAnagrafiche.AssoggettamentoFiscale)
                    Else
                        ObjAssogIvaOmaggio = ObjFunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBDataRead, (ObjAssogIva.CodXStornoOmaggio & "").Trim)
                        If (ObjAssogIvaOmaggio.Codice & "").Trim = "" Then
                            Errore = Errore & "er_RecuperaAssoggettamentoFiscale_StornoOmaggio"
                            ParametroErrore = ObjAssogIva.CodXStornoOmaggio
                            Throw New Exception(Errore)
                        End If
                        HashAssogIva.Add((ObjAssogIva.CodXStornoOmaggio & "").Trim, ObjAssogIvaOmaggio)
                    End If
                ElseIf (ObjAssogIva.CodXOmaggio & "").Trim <> "" Then
                    If HashAssogIva.ContainsKey((ObjAssogIva.CodXOmaggio & "").Trim) Then
                        ObjAssogIva = CType(HashAssogIva.Item((ObjAssogIva.CodXOmaggio & "").Trim), FunzioniAnagrafiche.AssoggettamentoFiscale)
                    Else
                        ObjAssogIva = ObjFunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBDataRead, (ObjAssogIva.CodXOmaggio & "").Trim)
                        If (ObjAssogIva.Codice & "").Trim = "" Then
                            Errore = Errore & "er_RecuperaAssoggettamentoFiscale_CodXOmaggio"
                            ParametroErrore = ObjAssogIva.CodXOmaggio
                            Throw New Exception(Errore)
                        End If
                        HashAssogIva.Add((ObjAssogIva.CodXOmaggio & "").Trim, ObjAssogIva)
                    End If
                    If (ObjAssogIva.CodXStornoOmaggio & "").Trim <> "" Then
                        If HashAssogIva.ContainsKey((ObjAssogIva.CodXStornoOmaggio & "").Trim) Then
                            ObjAssogIvaOmaggio = CType(HashAssogIva.Item((ObjAssogIva.CodXStornoOmaggio & "").Trim), FunzioniAnagrafiche.AssoggettamentoFiscale)
                        Else
                            ObjAssogIvaOmaggio = ObjFunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBDataRead, (ObjAssogIva.CodXStornoOmaggio & "").Trim)
                            If (ObjAssogIvaOmaggio.Codice & "").Trim = "" Then
                                Errore = Errore & "er_RecuperaAssoggettamentoFiscale_StornoOmaggio"
                                ParametroErrore = ObjAssogIva.CodXStornoOmaggio
                                Throw New Exception(Errore)
                            End If
                            HashAssogIva.Add((ObjAssogIva.CodXStornoOmaggio & "").Trim, ObjAssogIvaOmaggio)
                        End If
                    End If
                End If
                ' If neither path produced a reversal rate, the row cannot be reversed and
                ' generation stops, reporting the invoice row key.
                If (ObjAssogIvaOmaggio.Codice & "").Trim = "" Then
                    Errore = Errore & "er_CodiceIvaStornoOmaggi_RIGA"
                    ParametroErrore = ObjDatiRiga.Chiave
                    Throw New Exception(Errore)
                End If

                'se la configurazione esclude lo storno omaggi allora non metto le righe di storno...
                'in questo caso le vado a sommare, faccio in questo modo per avere un ciclo unico sulle righe.
                If ObjConfigurazione.NoStornoOmaggi Then
                    ' With NoStornoOmaggi, no line is written. Instead, the negated row total is
                    ' added to HashOmaggioImporto under the reversal rate code, and the negated
                    ' total times the rate is added to HashOmaggioImposta, for the caller to use.
                    If HashOmaggioImporto.ContainsKey((ObjAssogIvaOmaggio.Codice & "").Trim) Then
                        HashOmaggioImporto((ObjAssogIvaOmaggio.Codice & "").Trim) += (-1 * ObjDatiRiga.VaTotVa)
                    Else
                        HashOmaggioImporto.Add((ObjAssogIvaOmaggio.Codice & "").Trim, ((-1 * ObjDatiRiga.VaTotVa)))
                    End If
                    If HashOmaggioImposta.ContainsKey((ObjAssogIvaOmaggio.Codice & "").Trim) Then
                        ' The tax is the amount times Aliquota as stored, with no rounding at this
                        ' point. For example, a gift row of 50.00 at a rate stored as 22 adds
                        ' -50.00 to the amount and -1100.00 to the tax for that code.
                        HashOmaggioImposta((ObjAssogIvaOmaggio.Codice & "").Trim) += (((-1 * ObjDatiRiga.VaTotVa) * ObjAssogIvaOmaggio.Aliquota))
                    Else
                        HashOmaggioImposta.Add((ObjAssogIvaOmaggio.Codice & "").Trim, (((-1 * ObjDatiRiga.VaTotVa) * ObjAssogIvaOmaggio.Aliquota)))
                    End If
                Else
                    ' Otherwise a second DettaglioLinee with the next line number is written to
                    ' cancel the gift value. It mirrors the main line's structure, with negated
                    ' amounts and the reversal rate.
                    Writer.WriteStartElement("DettaglioLinee")
                    Writer.WriteStartElement("NumeroLinea")
                    Writer.WriteRaw(NumeroLinea)
                    Writer.WriteEndElement()

                    'Solo se la causale è omaggio vado ad inserire il tag TipoCessionePrestazione=AB
                    If ObjDatiRiga.Omaggio Then
                        ' Every row in this block is a gift, so the reversal line carries
                        ' TipoCessionePrestazione AB, just like its main line.
                        Writer.WriteStartElement("TipoCessionePrestazione")
                        Writer.WriteRaw(Utility.ValidateString("AB", TelnoVan.TelnoVan.MatchType.NoSpecial)) ' AB Sconto in Fattura, AC Premio
                        Writer.WriteEndElement()
                    ElseIf ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa Then
                        If HashVociDiSpesa.ContainsKey((ObjDatiRiga.Prodotto & "").Trim) Then
                            objVsp = HashVociDiSpesa.Item((ObjDatiRiga.Prodotto & "").Trim)
                        Else
                            'Vado a leggere la vdv associata
                            objVsp = ObjFunzioniAnagrafiche.RecuperaVoceDiSpesa(DBDataRead, (ObjDatiRiga.Prodotto & "").Trim)
                            If (objVsp.Codice & "").Trim = "" Then
                                Throw New Exception("er_RecuperaVoceDiSpesa_" & (ObjDatiRiga.Prodotto & "").Trim)
                            End If
                            HashVociDiSpesa.Add((ObjDatiRiga.Prodotto & "").Trim, objVsp)
                        End If
                        If (objVsp.TipoCessione & "").Trim <> "" Then
                            Writer.WriteStartElement("TipoCessionePrestazione")
                            Writer.WriteRaw(Utility.ValidateString((objVsp.TipoCessione & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial)) ' AB Sconto in Fattura, AC Premio
                            Writer.WriteEndElement()
                        End If
                    End If

                    'Descrizione
                    Writer.WriteStartElement("Descrizione")
                    ' The description is a fixed text rather than the product description.
                    Writer.WriteRaw(Utility.ValidateString("Storno valore omaggio per rivalsa IVA", TelnoVan.TelnoVan.MatchType.NoSpecial))
                    Writer.WriteEndElement()

                    ' Unlike the main line, the reversal always uses the sale unit and sale
                    ' quantity, whatever UsaUMVendita says.
                    If ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Variabile OrElse ObjDatiRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Composizione Then
                        'Quantità
                        'Configurabile se mettere la Quantita a 0 o no.
                        If Not ObjConfigurazione.QtaStornoOmaggiZero Then
                            ' With QtaStornoOmaggiZero, the quantity tag is left out and the whole
                            ' value moves into the unit price below.
                            Writer.WriteStartElement("Quantita")
                            Writer.WriteRaw((Math.Round(ObjDatiRiga.QuantitaVendita, NumeroDecimaliPrezzi, MidpointRounding.AwayFromZero) & "").Replace(",", "."))
                            Writer.WriteEndElement()
                        End If

                        Writer.WriteStartElement("UnitaMisura")
                        Dim Tmp1 As String = (ObjDatiRiga.UMVendita & "").Trim
                        ' The sale unit is looked up in the same cache as the main line. An
                        ' unknown unit throws with the unit in the message and leaves Errore
                        ' unchanged.
                        If HashUm.ContainsKey((ObjDatiRiga.UMVendita & "").Trim) Then
                            ObjUM = HashUm.Item((ObjDatiRiga.UMVendita & "").Trim)
                        Else
                            ObjUM = ObjFunzioniAnagrafiche.RecuperaUnitaMisura(DBDataRead, (ObjDatiRiga.UMVendita & "").Trim)
                            If (ObjUM.Codice & "").Trim = "" Then
                                Throw New Exception("er_RecuperaUnitaMisura_" & ObjDatiRiga.UMVendita)
                            End If
                            HashUm.Add((ObjDatiRiga.UMVendita & "").Trim, ObjUM)
                        End If
                        Select Case ObjConfigurazione.UM
                            Case FunzioniPegasoWeb.TipoUM.Pegaso
                                Writer.WriteRaw(Utility.ValidateString((ObjUM.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                            Case FunzioniPegasoWeb.TipoUM.EDI
                                'se codice edi è vuoto riporto il codice pegaso
                                If (ObjUM.CodiceEdi & "").Trim <> "" Then
                                    Writer.WriteRaw(Utility.ValidateString((ObjUM.CodiceEdi & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                                Else
                                    Writer.WriteRaw(Utility.ValidateString((ObjUM.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                                End If
                            Case Else ' FunzioniPegasoWeb.TipoUM.Pegaso
                                Writer.WriteRaw(Utility.ValidateString((ObjUM.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                        End Select
                        Writer.WriteEndElement()
                    End If

                    ' The competence period follows the main line's rule. A missing DDT here
                    ' throws with the key in the message and does not touch Errore.
                    If ObjConfigurazione.CompetenzaServizi Then
                        If ObjDatiRiga.ChiaveDDT > 0 Then
                            If HashDdt.ContainsKey(ObjDatiRiga.ChiaveDDT) Then
                                objTestataDdt = HashDdt.Item(ObjDatiRiga.ChiaveDDT)
                            Else
                                objTestataDdt = ObjFunzioniDdtVen.RecuperaTestataDDTVendita(DBDataRead, ObjDatiRiga.ChiaveDDT)
                                If objTestataDdt.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataDDTVendita_" & ObjDatiRiga.ChiaveDDT)
                                End If
                                HashDdt.Add(ObjDatiRiga.ChiaveDDT, objTestataDdt)
                            End If
                            If Utility.IsDate(objTestataDdt.DataDDT) Then
                                Dim DataDdt As Date = Date.ParseExact(objTestataDdt.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                                Dim Datax As Date = Nothing
                                'DataInizioPeriodo
                                Datax = New Date(DataDdt.Year, DataDdt.Month, 1)
                                Writer.WriteStartElement("DataInizioPeriodo")
                                Writer.WriteRaw(Utility.ValidateString(Datax.ToString("yyyy-MM-dd"), TelnoVan.TelnoVan.MatchType.NoSpecial))
                                Writer.WriteEndElement()
                                'DataFinePeriodo
                                Dim FineMese As Integer = Date.DaysInMonth(DataDdt.Year, DataDdt.Month)
                                Datax = New Date(DataDdt.Year, DataDdt.Month, FineMese)
                                Writer.WriteStartElement("DataFinePeriodo")
                                Writer.WriteRaw(Utility.ValidateString(Datax.ToString("yyyy-MM-dd"), TelnoVan.TelnoVan.MatchType.NoSpecial))
                                Writer.WriteEndElement()
                            End If
                        End If
                    End If

                    'PrezzoUnitario
                    Writer.WriteStartElement("PrezzoUnitario")
                    ' The unit price is the negated sale price or, when the quantity is left out,
                    ' the negated price times the sale quantity. At 2.50 for 4 units, that gives
                    ' -10.00 with no Quantita tag, or else -2.50 with Quantita 4.
                    If ObjConfigurazione.QtaStornoOmaggiZero Then
                        Writer.WriteRaw((Math.Round(((-1 * ObjDatiRiga.PrezzoVenVa) * ObjDatiRiga.QuantitaVendita), NumeroDecimaliPrezzi, MidpointRounding.AwayFromZero) & "").Replace(",", "."))
                    Else
                        Writer.WriteRaw((Math.Round((-1 * ObjDatiRiga.PrezzoVenVa), NumeroDecimaliPrezzi, MidpointRounding.AwayFromZero) & "").Replace(",", "."))
                    End If
                    Writer.WriteEndElement()

                    'Gestione Sconti
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto1)
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto2)
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto3)
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto4)
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto5)
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto6)
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto7)
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto8)
                    GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(Writer, ObjDatiRiga.Sconto9)

                    'PrezzoTotale
                    Writer.WriteStartElement("PrezzoTotale")
                    ' The reversal total is the negated VaTotVa, so together with the main line's
                    ' PrezzoTotale it sums to zero.
                    Writer.WriteRaw((Math.Round((-1 * ObjDatiRiga.VaTotVa), NumeroDecimaliPrezzi, MidpointRounding.AwayFromZero) & "").Replace(",", "."))
                    Writer.WriteEndElement()

                    'AliquotaIva
                    Writer.WriteStartElement("AliquotaIVA")
                    ' The rate written is the reversal rate's, not the rate of the row's own IVA
                    ' code.
                    Writer.WriteRaw((Math.Round(ObjAssogIvaOmaggio.Aliquota, 2, MidpointRounding.AwayFromZero) & "").Replace(",", "."))
                    Writer.WriteEndElement()

                    'Ritenuta 'Si
                    If (ObjDatiRiga.CodRitenuta & "").Trim <> "" Then
                        Writer.WriteStartElement("Ritenuta")
                        Writer.WriteRaw("SI")
                        Writer.WriteEndElement()
                    End If

                    'Natura 
                    If ObjAssogIvaOmaggio.Aliquota = 0 AndAlso (ObjAssogIvaOmaggio.CodNatura & "").Trim = "" Then
                        ' The zero-rate, San Marino and nature rules of the main line are applied
                        ' again, this time to the reversal rate.
                        Errore = Errore & "er_CodiceNatura"
                        ParametroErrore = ObjAssogIvaOmaggio.Codice
                        Throw New Exception(Errore)
                    End If

                    'Se è azienda san marino posso mettere solo la natura N3.3
                    If IsSanMarino AndAlso ObjAssogIvaOmaggio.Aliquota = 0 AndAlso (ObjAssogIvaOmaggio.CodNatura & "").ToUpper.Trim <> "N3.3" Then
                        Errore = Errore & "er_NaturaErrata_SanMarino"
                        ParametroErrore = ObjAssogIvaOmaggio.Codice
                        Throw New Exception(Errore)
                    End If

                    If (ObjAssogIvaOmaggio.CodNatura & "").Trim <> "" AndAlso ObjAssogIvaOmaggio.Aliquota = 0 Then
                        If HashNatureIva.ContainsKey((ObjAssogIvaOmaggio.CodNatura & "").Trim) Then
                            objNaturaIva = CType(HashNatureIva.Item((ObjAssogIvaOmaggio.CodNatura & "").Trim), FunzioniAnagrafiche.NaturaIva)
                        Else
                            objNaturaIva = ObjFunzioniAnagrafiche.RecuperaNaturaIva(DBDataRead, (ObjAssogIvaOmaggio.CodNatura & "").Trim)
                            If (objNaturaIva.Codice & "").Trim = "" Then
                                Throw New Exception("er_RecuperaNaturaIva_" & (ObjAssogIvaOmaggio.CodNatura & "").Trim)
                            End If
                            HashNatureIva.Add((ObjAssogIvaOmaggio.CodNatura & "").Trim, objNaturaIva)
                        End If
                        Writer.WriteStartElement("Natura")
                        Writer.WriteRaw(Utility.ValidateString((objNaturaIva.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                        Writer.WriteEndElement()
                    End If

                    'Riferimento Amministrazione
                    If ObjConfigurazione.TipoRifFattEle = FunzioniPegasoWeb.TipoRifFattEle.RifAmm AndAlso (ObjFatVen.RifFattEle & "").Trim <> "" Then
                        ' The administration reference follows the main line's rules. Since this
                        ' is a gift row, L03 is written whenever RifAmm does not apply.
                        Dim Prefisso As String = ""
                        If (ObjConfigurazione.PrefissoRifFattEle & "").Trim <> "" Then
                            Prefisso = (ObjConfigurazione.PrefissoRifFattEle & "").Trim & " "
                        End If
                        Prefisso &= (ObjFatVen.RifFattEle & "").Trim
                        Prefisso = Utility.ValidateString((Prefisso & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial)
                        If (Prefisso & "").Trim.Length > 20 Then
                            Prefisso = (Prefisso & "").Trim.Substring(0, 20)
                        End If
                        Writer.WriteStartElement("RiferimentoAmministrazione")
                        Writer.WriteRaw((Prefisso & "").Trim)
                        Writer.WriteEndElement()
                    Else
                        If ObjDatiRiga.Omaggio Then
                            Writer.WriteStartElement("RiferimentoAmministrazione")
                            Writer.WriteRaw("L03")
                            Writer.WriteEndElement()
                        Else
                            If (ObjFatVen.MotivazioneDoc & "").Trim <> "" Then
                                Writer.WriteStartElement("RiferimentoAmministrazione")
                                Writer.WriteRaw(Utility.ValidateString((ObjFatVen.MotivazioneDoc & "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecial))
                                Writer.WriteEndElement()
                            End If
                        End If
                    End If
                    'AltriDatiGestionali
                    'Operazione senza fatturazione ai sensi dell’art.17, comma 6, lettere a) e b) del DPR 633/72 o in regime di reverse charge ai sensi dell’art.17, comma 5, DPR 633/72
                    If (ObjAssogIva.CodNatura & "").Trim = "N2.1" Then
                        ' The N2.1 check reads ObjAssogIva, which holds either the row's rate or,
                        ' after the CodXOmaggio switch, the substituted rate. The reversal rate's
                        ' nature is not consulted.
                        GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(Writer, "INVCONT", Nothing, Nothing, Nothing)
                    End If
                    'chiudo dettaglio linee omaggio negativo.
                    Writer.WriteEndElement()
                    ' The reversal line takes its own number, so the next row starts one higher.
                    NumeroLinea += 1
                End If

                'END DELLO STORNO>>>>
            End If
            ' After each row, text rows included, ObjLastAssogIva receives the current rate
            ' holder. For a text row that is still the previous row's rate. For a gift row
            ' resolved through CodXOmaggio, it is the substituted rate.
            ObjLastAssogIva = ObjAssogIva
        Next

    End Sub

End Class
