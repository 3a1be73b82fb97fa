' Writes parts of an Italian electronic invoice (FatturaPA) as XML through an XmlTextWriter that
' the caller has already placed inside the right parent element: product lines, discount and
' weight lines, VAT summaries, payment terms and transport data. The line writers share a line
' counter passed ByRef, so numbering stays continuous across calls. Lookups of VAT codes, payment
' modes, company banks and nations are cached in dictionaries that the caller passes in, and these
' fill as they go. When a lookup is unusable, an error key is appended to Errore, the code is put
' in ParametroErrore, and an exception is thrown. Every amount is formatted through FEDec.
Imports System.Xml

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Rounds away from zero to Dec places and always shows at least two decimals, with a point as
    ''' separator. The extra places are optional digits, so with Dec 3, 12.345 gives "12.345" but
    ''' 12.5 gives "12.50". With Dec 0, 3 gives "3.00".
    ''' </summary>
    Private Shared Function FEDec(ByVal V As Decimal, Optional ByVal Dec As Integer = 2) As String
        Return Math.Round(V, Dec, MidpointRounding.AwayFromZero).ToString("0.00" & New String("#"c, Math.Max(0, Dec - 2)), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' TipoDato is always written, trimmed and cut to 10 characters, even when blank. The other
    ''' three children appear only when non-blank, and commas in RiferimentoNumero become points, so
    ''' "12,5" gives "12.5".
    ''' </summary>
    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_AltriDatiGestionali(ByRef Writer As XmlTextWriter, ByVal TipoDato As String, ByVal RiferimentoTesto As String, ByVal RiferimentoNumero As String, ByVal RiferimentoData As String)
        Writer.WriteStartElement("AltriDatiGestionali")
        Writer.WriteElementString("TipoDato", Left((TipoDato & "").Trim, 10))
        If (RiferimentoTesto & "").Trim <> "" Then Writer.WriteElementString("RiferimentoTesto", Left(RiferimentoTesto.Trim, 60))
        If (RiferimentoNumero & "").Trim <> "" Then Writer.WriteElementString("RiferimentoNumero", RiferimentoNumero.Trim.Replace(",", "."))
        If (RiferimentoData & "").Trim <> "" Then Writer.WriteElementString("RiferimentoData", RiferimentoData.Trim)
        Writer.WriteEndElement()
    End Sub

    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_Prodotto(ByRef Writer As XmlTextWriter, ByVal CodiceTipo As String, ByVal CodiceValore As String)
        ' A blank value writes no CodiceArticolo at all, but a blank CodiceTipo is still written
        ' as an empty element.
        If (CodiceValore & "").Trim = "" Then Exit Sub
        Writer.WriteStartElement("CodiceArticolo")
        Writer.WriteElementString("CodiceTipo", Left((CodiceTipo & "").Trim, 35))
        Writer.WriteElementString("CodiceValore", Left(CodiceValore.Trim, 35))
        Writer.WriteEndElement()
    End Sub

    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Righe_ScontoMagg(ByRef Writer As XmlTextWriter, ByVal Sconto As Decimal)
        ' The sign picks the kind. A positive value is a discount (SC) and a negative one is a
        ' surcharge (MG), and the percentage is written unsigned, so -5 gives MG with "5.00".
        If Sconto = 0 Then Exit Sub
        Writer.WriteStartElement("ScontoMaggiorazione")
        Writer.WriteElementString("Tipo", If(Sconto > 0, "SC", "MG"))
        Writer.WriteElementString("Percentuale", FEDec(Math.Abs(Sconto)))
        Writer.WriteEndElement()
    End Sub

    ' One DettaglioLinee per VAT code with the payment discount of its rows, as a negative line.
    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinario_BeniServizi_Sconti(ByRef Writer As XmlTextWriter, ByVal ObjFatVen As TestataFatturaVendita, ByVal HashSconti As Dictionary(Of String, Decimal), ByVal HashAssogIva As SortedList, ByRef NumeroLinea As Integer, ByVal NumDecimali As Integer)
        For Each Kv As KeyValuePair(Of String, Decimal) In HashSconti
            ' Codes missing from HashAssogIva are skipped here, not fetched. The lines are written
            ' only for codes already cached by earlier steps.
            If Kv.Value = 0 OrElse Not HashAssogIva.ContainsKey(Kv.Key) Then Continue For
            Dim A As FunzioniAnagrafiche.AssoggettamentoFiscale = CType(HashAssogIva(Kv.Key), FunzioniAnagrafiche.AssoggettamentoFiscale)
            ' The discount is negated, so a discount of 12.50 becomes a line priced -12.50.
            ' NumeroLinea advances inside FEScriviLinea.
            FEScriviLinea(Writer, NumeroLinea, "Sconto pagamento", -Kv.Value, A, NumDecimali)
        Next
    End Sub

    ''' <summary>
    ''' Writes a single-quantity line: the unit and total prices are both the given amount. The
    ''' shared counter goes up by one after each line.
    ''' </summary>
    Private Sub FEScriviLinea(ByRef Writer As XmlTextWriter, ByRef NumeroLinea As Integer, ByVal Descrizione As String, ByVal Importo As Decimal, ByVal A As FunzioniAnagrafiche.AssoggettamentoFiscale, ByVal NumDecimali As Integer)
        Writer.WriteStartElement("DettaglioLinee")
        Writer.WriteElementString("NumeroLinea", NumeroLinea.ToString)
        Writer.WriteElementString("Descrizione", Left(Descrizione, 1000))
        Writer.WriteElementString("PrezzoUnitario", FEDec(Importo, NumDecimali))
        Writer.WriteElementString("PrezzoTotale", FEDec(Importo, NumDecimali))
        Writer.WriteElementString("AliquotaIVA", FEDec(A.Aliquota))
        ' Natura is written only for a zero rate and only when the VAT code has one.
        If A.Aliquota = 0 AndAlso (A.CodNatura & "").Trim <> "" Then Writer.WriteElementString("Natura", A.CodNatura.Trim)
        Writer.WriteEndElement()
        NumeroLinea += 1
    End Sub

    ' Descriptive line with the gross and net weights, at the VAT code of the last row.
    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinaria_BeneServizi_RigaPesi(ByRef Writer As XmlTextWriter, ByVal ObjFatVen As TestataFatturaVendita, ByVal ObjAssogIva As FunzioniAnagrafiche.AssoggettamentoFiscale, ByRef NumeroLinea As Integer)
        ' The line carries a zero price at the given VAT code. The weights use three optional
        ' places here, while DatiTrasporto prints them with two.
        FEScriviLinea(Writer, NumeroLinea, "Peso lordo Kg " & FEDec(ObjFatVen.PesoLordo, 3) & " - Peso netto Kg " & FEDec(ObjFatVen.PesoNetto, 3), 0, ObjAssogIva, 2)
    End Sub

    ' DatiRiepilogo: one block per VAT code, taxable amount summed as the lines were written.
    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinaria_BeneServizi_Imposte(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Writer As XmlTextWriter, ByVal ObjFatVen As TestataFatturaVendita, ByVal ObjConfigurazione As FunzioniPegasoWeb.ConfigFattEle, ByVal ListaRighe As ArrayList, ByVal HashOmaggioImporto As Dictionary(Of String, Decimal), ByVal HashOmaggioImposta As Dictionary(Of String, Decimal), ByVal HashAssogIva As SortedList, ByVal HashNatureIva As Hashtable, ByRef Errore As String, ByRef ParametroErrore As String, ByRef ParametroEccezione As String)
        Dim ObjAna As New FunzioniAnagrafiche(Login)
        Dim DBR As Odbc.OdbcConnection = DBdataRead
        Dim Imponibili As New Dictionary(Of String, Decimal)
        ' The lambda fills HashAssogIva as a side effect. Because it is the caller's SortedList,
        ' later steps see the codes fetched here.
        Dim Assog As Func(Of String, FunzioniAnagrafiche.AssoggettamentoFiscale) =
            Function(C As String)
                C = (C & "").Trim
                If Not HashAssogIva.ContainsKey(C) Then HashAssogIva.Add(C, ObjAna.RecuperaAssoggettamentoFiscale(DBR, C))
                Return CType(HashAssogIva(C), FunzioniAnagrafiche.AssoggettamentoFiscale)
            End Function
        ' Keys are trimmed, and Nothing becomes an empty key, which the output loop later skips.
        Dim Somma As Action(Of String, Decimal) = Sub(C As String, V As Decimal)
                                                      C = (C & "").Trim
                                                      If Imponibili.ContainsKey(C) Then Imponibili(C) += V Else Imponibili.Add(C, V)
                                                  End Sub
        If ListaRighe IsNot Nothing Then
            For Each R As RigaFattura In ListaRighe
                If R.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo Then Continue For
                Dim Cod As String = (R.CodiceIva & "").Trim
                ' The payment discount is taken off the row's own code, rounded to two places away
                ' from zero, before any gift redirection below.
                Somma(Cod, -Math.Round(R.VaScontoPagVa, 2, MidpointRounding.AwayFromZero))
                If R.Omaggio AndAlso (Assog(Cod).CodXOmaggio & "").Trim <> "" Then
                    Cod = Assog(Cod).CodXOmaggio.Trim
                    ' Cod already holds the gift code, so the reversal code is read from the gift
                    ' code's record. For example, a row of 100 on code A with gift code G and
                    ' reversal code S gives G +100 and S -100, unless NoStornoOmaggi is set.
                    If Not ObjConfigurazione.NoStornoOmaggi Then Somma(Assog(Cod).CodXStornoOmaggio, -R.VaTotVa)
                End If
                Somma(Cod, R.VaTotVa)
            Next
        End If
        ' Gift amounts from the caller are added on top of the row sums under their own codes.
        If HashOmaggioImporto IsNot Nothing Then
            For Each Kv As KeyValuePair(Of String, Decimal) In HashOmaggioImporto
                Somma(Kv.Key, Kv.Value)
            Next
        End If
        For Each Kv As KeyValuePair(Of String, Decimal) In Imponibili
            If Kv.Key = "" Then Continue For
            Dim A As FunzioniAnagrafiche.AssoggettamentoFiscale = Assog(Kv.Key)
            ' A code whose record has no Codice stops the whole summary. Errore keeps any earlier
            ' text because the key is appended.
            If (A.Codice & "").Trim = "" Then
                Errore &= "er_RecuperaAssoggettamentoFiscale_Riepilogo"
                ParametroErrore = Kv.Key
                Throw New Exception(Errore)
            End If
            Writer.WriteStartElement("DatiRiepilogo")
            Writer.WriteElementString("AliquotaIVA", FEDec(A.Aliquota))
            Dim Natura As String = (A.CodNatura & "").Trim
            If A.Aliquota = 0 AndAlso Natura <> "" Then Writer.WriteElementString("Natura", Natura)
            Writer.WriteElementString("ImponibileImporto", FEDec(Kv.Value))
            ' The tax comes from the summed taxable amount, not line by line. For example, 1234.56
            ' at 22 gives 271.6032, written as "271.60".
            Writer.WriteElementString("Imposta", FEDec(Kv.Value * A.Aliquota / 100))
            ' Split payment gives "S" and anything else gives "I". The element is written only for
            ' a positive rate.
            If A.Aliquota > 0 Then Writer.WriteElementString("EsigibilitaIVA", If(A.SplitPayment > 0, "S", "I"))
            If A.Aliquota = 0 Then
                ' For a zero rate, the reference defaults to the VAT code's description. The
                ' nature's RifAmminis replaces it when that nature is in HashNatureIva, and the
                ' result is cut to 100 characters.
                Dim Rif As String = (A.Descrizione & "").Trim
                If HashNatureIva IsNot Nothing AndAlso HashNatureIva.ContainsKey(Natura) Then
                    Dim N As FunzioniAnagrafiche.NaturaIva = CType(HashNatureIva(Natura), FunzioniAnagrafiche.NaturaIva)
                    If (N.RifAmminis & "").Trim <> "" Then Rif = N.RifAmminis.Trim
                End If
                If Rif <> "" Then Writer.WriteElementString("RiferimentoNormativo", Left(Rif, 100))
            End If
            Writer.WriteEndElement()
        Next
    End Sub

    ' DatiPagamento from the invoice's due dates (dt_scad rows of the invoice).
    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinaria_Scadenze(ByRef DBdataFatt As Odbc.OdbcConnection, ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Writer As XmlTextWriter, ByVal ObjFatVen As TestataFatturaVendita, ByVal ObjIntestatario As FunzioniElementi.AnagraficaElementi, ByVal ObjConfigurazione As FunzioniPegasoWeb.ConfigFattEle, ByRef HashModPag As Dictionary(Of String, FunzioniModalitaPagamento.ModalitaPagamento), ByRef HashBancheAzienda As Dictionary(Of String, FunzioniPegasoWeb.StrutturaBancaAzienda), ByRef Errore As String, ByRef ParametroErrore As String, ByRef ParametroEccezione As String)
        Dim Scad As New List(Of ScadenzaFatturaVendita)
        For Each S As ScadenzaFatturaVendita In RecuperaListaScadenzeFattura(DBdata, DBdataTran, ObjFatVen.Chiave)
            ' Zero-amount due dates are kept unless IgnoraScadenzeZero is set.
            If S.Importo <> 0 OrElse Not ObjConfigurazione.IgnoraScadenzeZero Then Scad.Add(S)
        Next
        ' No due dates means no DatiPagamento element at all.
        If Scad.Count = 0 Then Exit Sub
        Writer.WriteStartElement("DatiPagamento")
        ' Several due dates give TP01 (instalments) and a single one gives TP02 (full payment).
        Writer.WriteElementString("CondizioniPagamento", If(Scad.Count > 1, "TP01", "TP02"))
        For Each S As ScadenzaFatturaVendita In Scad
            ' A due date without its own payment mode falls back to the invoice header's mode.
            Dim CodMP As String = If((S.CodModPag & "").Trim <> "", S.CodModPag.Trim, (ObjFatVen.ModalitaPagamento & "").Trim)
            If Not HashModPag.ContainsKey(CodMP) Then HashModPag.Add(CodMP, FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBdataRead, CodMP, True))
            Dim MP As FunzioniModalitaPagamento.ModalitaPagamento = HashModPag(CodMP)
            If (MP.CodTrasm & "").Trim = "" Then
                Errore &= "er_CodTrasm_ModalitaPagamento"
                ParametroErrore = CodMP
                Throw New Exception(Errore)
            End If
            Writer.WriteStartElement("DettaglioPagamento")
            Writer.WriteElementString("ModalitaPagamento", MP.CodTrasm.Trim)
            ' DataScadenza holds the date as a yyyyMMdd integer and is rewritten as yyyy-MM-dd. A
            ' value of zero or less omits it, and a malformed value makes ParseExact throw.
            If S.DataScadenza > 0 Then Writer.WriteElementString("DataScadenzaPagamento", Date.ParseExact(CStr(S.DataScadenza), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd"))
            Writer.WriteElementString("ImportoPagamento", FEDec(S.Importo))
            ' The header's bank wins over the payment mode's bank.
            Dim Banca As String = If((ObjFatVen.BancaAppoggio & "").Trim <> "", ObjFatVen.BancaAppoggio.Trim, (MP.BancaAppoggio & "").Trim)
            ' For transmission code MP12, no institute or IBAN is written even when a bank is
            ' known.
            If Banca <> "" AndAlso MP.CodTrasm.Trim <> "MP12" Then
                If Not HashBancheAzienda.ContainsKey(Banca) Then HashBancheAzienda.Add(Banca, New FunzioniPegasoWeb(Login).RecuperaBancaAzienda(DBdataFatt, Banca))
                Dim B As FunzioniPegasoWeb.StrutturaBancaAzienda = HashBancheAzienda(Banca)
                If (B.Descrizione & "").Trim <> "" Then Writer.WriteElementString("IstitutoFinanziario", Left(B.Descrizione.Trim, 80))
                ' Spaces are removed and letters uppercased before the IBAN is written.
                If (B.Iban & "").Trim <> "" Then Writer.WriteElementString("IBAN", B.Iban.Replace(" ", "").Trim.ToUpper)
            End If
            Writer.WriteEndElement()
        Next
        Writer.WriteEndElement()
    End Sub

    ' DatiTrasporto: carrier (when configured), packages, goods appearance and weights.
    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinario_DatiGenerali_DatiTrasporto(ByRef DBdataRead As Odbc.OdbcConnection, ByRef Writer As XmlTextWriter, ByVal ObjConfigurazione As FunzioniPegasoWeb.ConfigFattEle, ByVal ObjFatVen As TestataFatturaVendita, ByVal HashDDT As Dictionary(Of Integer, FunzioniDDTVendita.TestataDDTVendita), ByVal ListaClieSped As ArrayList, ByVal ObjIndiClieSped As FunzioniElementi.AnagraficaIndirizzo, ByRef HashNazioni As Dictionary(Of String, FunzioniAnagrafiche.Nazione), ByRef Errore As String, ByRef ParametroErrore As String, ByRef ParametroEccezione As String)
        Dim Vett As New FunzioniElementi.AnagraficaElementi
        ' The carrier is loaded only when the configuration enables it and the header names one.
        ' Otherwise Vett stays empty.
        If ObjConfigurazione.Vettore AndAlso (ObjFatVen.Vettore & "").Trim <> "" Then Vett = New FunzioniElementi(Login).PrelevaAnagraficaElementi(DBdataRead, ObjFatVen.Vettore.Trim)
        ' A carrier counts only when it has both a code and a VAT number.
        Dim HaVett As Boolean = (Vett.Codice & "").Trim <> "" AndAlso (Vett.PartitaIVA & "").Trim <> ""
        ' The block is skipped entirely when there is no carrier, packages, weight or goods
        ' description to write.
        If Not HaVett AndAlso ObjFatVen.Colli <= 0 AndAlso ObjFatVen.PesoLordo <= 0 AndAlso ObjFatVen.PesoNetto <= 0 AndAlso (ObjFatVen.AspettoEsterioreDeiBeni1 & "").Trim = "" Then Exit Sub
        Writer.WriteStartElement("DatiTrasporto")
        If HaVett Then
            ' The country defaults to IT and is replaced by the nation's ISO 3166 code when the
            ' carrier has a nation that carries one.
            Dim Paese As String = "IT"
            If Vett.Nazione > 0 Then
                If Not HashNazioni.ContainsKey(CStr(Vett.Nazione)) Then HashNazioni.Add(CStr(Vett.Nazione), New FunzioniAnagrafiche(Login).RecuperaNazione(DBdataRead, Vett.Nazione))
                If (HashNazioni(CStr(Vett.Nazione)).ISO3166 & "").Trim <> "" Then Paese = HashNazioni(CStr(Vett.Nazione)).ISO3166.Trim
            End If
            Writer.WriteStartElement("DatiAnagraficiVettore")
            Writer.WriteStartElement("IdFiscaleIVA")
            Writer.WriteElementString("IdPaese", Paese)
            ' Replace strips every occurrence of the country code, not only a leading one. With
            ' "IT", "it0123" becomes "0123" after ToUpper.
            Writer.WriteElementString("IdCodice", Vett.PartitaIVA.Trim.ToUpper.Replace(Paese, ""))
            Writer.WriteEndElement()
            Writer.WriteStartElement("Anagrafica")
            Writer.WriteElementString("Denominazione", Left((Vett.RagioneSociale & "").Trim, 80))
            Writer.WriteEndElement()
            Writer.WriteEndElement()
        End If
        ' Fractional package counts round up, so 2.3 gives 3.
        If ObjFatVen.Colli > 0 Then Writer.WriteElementString("NumeroColli", CInt(Math.Ceiling(ObjFatVen.Colli)).ToString)
        If (ObjFatVen.AspettoEsterioreDeiBeni1 & "").Trim <> "" Then Writer.WriteElementString("Descrizione", Left(ObjFatVen.AspettoEsterioreDeiBeni1.Trim, 100))
        ' The unit is written only when at least one weight is positive. The children follow the
        ' schema order: packages, description, unit, gross weight, net weight.
        If ObjFatVen.PesoLordo > 0 OrElse ObjFatVen.PesoNetto > 0 Then
            Writer.WriteElementString("UnitaMisuraPeso", "KG")
            If ObjFatVen.PesoLordo > 0 Then Writer.WriteElementString("PesoLordo", FEDec(ObjFatVen.PesoLordo))
            If ObjFatVen.PesoNetto > 0 Then Writer.WriteElementString("PesoNetto", FEDec(ObjFatVen.PesoNetto))
        End If
        Writer.WriteEndElement()
    End Sub

End Class
