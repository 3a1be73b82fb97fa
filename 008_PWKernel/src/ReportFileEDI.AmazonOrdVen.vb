' Builds an EANCOM/EDIFACT ORDRSP order-response text file for one sales order, stores it in the
' document archive, links it to the EDI flow and then deletes the local copy.
' GeneraFile_AMAZON_OrdVen loads the order header and lines and resolves parties, payment terms,
' causale, products, expense items and tax classes through lookup caches. It then writes segments
' in a fixed order: UNB, UNH, BGM, DTM, one RFF/DTM pair per reference, two NAD, CUX, a LIN…TAX
' group per line, and finally UNS, CNT, UNT and UNZ. EscapeSeparatoriEDI protects free text from
' the separator characters. HashElementi and HashProdotti are supplied by the caller and filled
' here, so their entries outlive the call, while the other caches last for one call only. Option
' Strict Off is what allows the late-bound .trim calls on DataRow values.
Option Strict Off
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.IO
Imports System.Text

Partial Public Class ReportFileEDI


  ''' <summary>
  ''' Returns "" when the file was written and registered, and also when KDoc is missing, "null" or
  ''' not positive. Otherwise it returns the exception message, or "errore generico" if that message
  ''' is blank. Reads go through DBDataRead and writes through DBData/DBArchivio with the given
  ''' transactions, which this method passes on but never commits or rolls back.
  ''' </summary>
  Public Function GeneraFile_AMAZON_OrdVen(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal HashElementi As Generic.Dictionary(Of String, FunzioniElementi.AnagraficaElementi), ByVal HashProdotti As Generic.Dictionary(Of String, FunzioniProdotti.Prodotto), ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String
    ' Declared outside the Try so the Finally block can close the stream when a failure happens
    ' after the file was opened.
    Dim FS As System.IO.FileStream = Nothing
    Try
      Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
      Dim ObjFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
      Dim objFunzioniElementi As New FunzioniElementi(Login)
      Dim objFunzioniDocumentale As New FunzioniDocumentale(Login)
      Dim objFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
      Dim objFunzioniProdotti As New FunzioniProdotti(Login)
      Dim ObjFunzioniMdPag As New FunzioniModalitaPagamento(Login)
      Dim ObjFunzioniListini As New FunzioniListini(Login)
      ' "+" separates data elements, ":" separates components and "'" ends a segment;
      ' EscapeSeparatoriEDI escapes exactly these characters plus the release character "?".
      Dim PlusEDI As String = "+"
      Dim PuntiEDI As String = ":"
      Dim ApiceEDI As String = "'"
      Dim NewLinEDI As String = ""
      Dim LineaEDI As String = ""
      Dim IdDocRicezione As Integer = 0
      Dim TestataEDI As New FunzioniOrdiniVendita.TestataOrdineVendita
      Dim AnagraficaIntestatario As New FunzioniElementi.AnagraficaElementi
      Dim AnagraficaFatturazione As New FunzioniElementi.AnagraficaElementi
      Dim AnagraficaIndirizzo As New FunzioniElementi.AnagraficaIndirizzo
      Dim ReferenzaProdottoClienteFornitore As New FunzioniProdotti.ReferenzaProdotto
      Dim ModalitaPagamento As New FunzioniModalitaPagamento.ModalitaPagamento
      Dim HashModPag As New Hashtable
      Dim CodMdPag As String = ""
      Dim objCausaleVendita As New FunzioniAnagrafiche.CausaleVendita
      Dim HashCausali As New Hashtable
      Dim ReferenzaRiga As New FunzioniOrdiniVendita.ReferenzaRiga
      Dim Scaglione As New FunzioniListini.Scaglione
      Dim ListinoDettagliato As New FunzioniListini.ListinoDettagliato
      Dim PrezzoNettoCalcolato As Decimal = 0
      Dim Prodotto As New FunzioniProdotti.Prodotto
      Dim CodeAmazon As String = ""
      Dim VoceSpesa As New FunzioniAnagrafiche.VoceDiSpesa
      Dim arrOrdini As ArrayList = Nothing
      Dim arrRif As ArrayList = Nothing
      Dim arrNoteTestata As ArrayList = Nothing
      Dim CodiceCliente As String = ""
      Dim SW As System.IO.StreamWriter = Nothing
      Dim Assoggettamento As New FunzioniAnagrafiche.AssoggettamentoFiscale
      Dim dicAssoggettamenti As New Generic.Dictionary(Of String, FunzioniAnagrafiche.AssoggettamentoFiscale)
      Dim SqlString As String = ""
      Dim DbCommand As Odbc.OdbcCommand = Nothing
      Dim da As Odbc.OdbcDataAdapter = Nothing
      Dim dt As DataTable = Nothing
      Dim drow As System.Data.DataRow = Nothing


      Dim HashServizi As New Hashtable
      ' Counter written into UNT. Most increments come just before the segment they count, the
      ' increment after UNB and the missing one for the first DTM cancel out, so the final value
      ' equals the segments from UNH through UNT. With one reference pair and one line carrying
      ' only QTY, PRI and TAX, the result is 15.
      Dim NumeroSegmenti As Integer = 0
      Dim IdDocumento As String = ""
      ' OrElse short-circuits, so Integer.Parse only sees non-blank text. "0" or "-3" skip the
      ' export and return "", while a non-numeric value such as "abc" throws FormatException,
      ' whose message the Catch returns.
      If (KDoc Is Nothing OrElse KDoc.Trim = "" OrElse KDoc.Trim = "null" OrElse Integer.Parse(KDoc.Trim) <= 0) = False Then
        NumeroSegmenti = 0
        CodMdPag = ""
        NewLinEDI = ""
        arrRif = New ArrayList

        ' A header whose Chiave is <= 0 means the order was not found; this and every "er_…" code
        ' thrown below becomes the method's return value.
        TestataEDI = objFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBDataRead, KDoc)
        If TestataEDI.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & KDoc)
        arrNoteTestata = objFunzioniOrdiniVendita.RecuperaNoteTestataOrdineVendita(DBDataRead, TestataEDI.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
        arrOrdini = objFunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBDataRead, TestataEDI.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Html, 1 & "," & 5 & "," & 2 & "," & 3, "", "", "", 0, 0)

        ' A cache miss stores whatever PrelevaAnagraficaElementi returns, so the Codice check
        ' afterwards is what rejects an unknown party, and the cached result is reused on later
        ' calls without a new query.
        If Not HashElementi.ContainsKey((TestataEDI.IntestatarioOriginale & "").Trim) Then
          HashElementi.Add((TestataEDI.IntestatarioOriginale & "").Trim, objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, TestataEDI.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False))
        End If
        AnagraficaIntestatario = HashElementi.Item((TestataEDI.IntestatarioOriginale & "").Trim)
        If (AnagraficaIntestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & TestataEDI.IntestatarioOriginale)
        If Not HashElementi.ContainsKey((TestataEDI.ClienteFatturazione & "").Trim) Then
          HashElementi.Add((TestataEDI.ClienteFatturazione & "").Trim, objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, TestataEDI.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False))
        End If
        AnagraficaFatturazione = HashElementi.Item((TestataEDI.ClienteFatturazione & "").Trim)
        If (AnagraficaFatturazione.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & TestataEDI.ClienteFatturazione)

        ' Payment terms and causale are cached for this call only; an empty Codice on the
        ' looked-up record aborts the export with an error code.
        If HashModPag.ContainsKey((TestataEDI.ModalitaPagamento & "").Trim) = False Then
          ModalitaPagamento = ObjFunzioniMdPag.RecuperaModalitaPagamento(DBDataRead, (TestataEDI.ModalitaPagamento & "").Trim, False)
          HashModPag.Add((ModalitaPagamento.Codice & "").Trim, ModalitaPagamento)
        End If
        ModalitaPagamento = HashModPag.Item((TestataEDI.ModalitaPagamento & "").Trim)
        If (ModalitaPagamento.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" & TestataEDI.ModalitaPagamento)

        If HashCausali.ContainsKey((TestataEDI.Causale & "").Trim) = False Then
          objCausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(DBDataRead, (TestataEDI.Causale & "").Trim)
          HashCausali.Add((objCausaleVendita.Codice & "").Trim, objCausaleVendita)
        End If
        objCausaleVendita = HashCausali.Item((TestataEDI.Causale & "").Trim)
        If (objCausaleVendita.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataEDI.Causale)

        ' Collects distinct "reference;date" pairs in order of first appearance. For example,
        ' lines with A/d1, A/d1, B/d2 give ["A;d1", "B;d2"]. The first pair's reference also
        ' becomes the interchange control reference in UNB and UNZ.
        For Each RigaOrdine As FunzioniOrdiniVendita.RigaOrdine In arrOrdini
          If Not arrRif.Contains(RigaOrdine.Riferimenti & ";" & RigaOrdine.DataRiferimenti) Then arrRif.Add(RigaOrdine.Riferimenti & ";" & RigaOrdine.DataRiferimenti)
        Next

        'Apertura file
        Dim NomefileRel As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PWOSDocumenti, "GENERIC", "", "", 0, "") & "ORDSP_" & TestataEDI.NumeroOrdine & ".txt"
        ' FileMode.Create truncates an existing file of the same name, so exporting the same order
        ' again overwrites the earlier temporary file; the text is written in code page 1252.
        FS = New FileStream(NomefileRel, FileMode.Create, FileAccess.Write)
        SW = New StreamWriter(FS, Encoding.GetEncoding(1252))


        ' The interchange header takes the syntax identifier, the sender address from the flow
        ' record with qualifier ZZ, a fixed identifier with qualifier 14, and the local clock's
        ' date (yyMMdd) and time (HHmm).
        LineaEDI = "UNB" & PlusEDI
        LineaEDI &= "UNOA:2" & PlusEDI
        LineaEDI &= ObjAnagraficaFlusso.IndirizzoUNBMitt & ":ZZ" & PlusEDI
        Dim CodPaeseAzienda As String = ""

        AnagraficaIndirizzo = AnagraficaFatturazione.Indirizzi(0)
        LineaEDI &= "5450534000000" & PuntiEDI & "14" 'ID mittente
        LineaEDI = LineaEDI & PlusEDI
        LineaEDI = LineaEDI & System.DateTime.Now.ToString("yyMMdd") & PuntiEDI
        LineaEDI = LineaEDI & System.DateTime.Now.ToString("HHmm")
        ' The control reference is added only when references exist; UNZ applies the same
        ' condition, so both carry the same value or neither does.
        If arrRif IsNot Nothing AndAlso arrRif.Count > 0 Then LineaEDI = LineaEDI & PlusEDI & arrRif(0).ToString.Split(";"c)(0)

        ' The five "+" leave four empty elements before "EANCOM".
        LineaEDI &= PlusEDI & PlusEDI & PlusEDI & PlusEDI & PlusEDI & "EANCOM"
        LineaEDI = LineaEDI & ApiceEDI
        SW.WriteLine(LineaEDI)
        NumeroSegmenti = NumeroSegmenti + 1


        LineaEDI = "UNH" & PlusEDI
        ' The message reference is the order key, and UNT repeats it, so the UNH/UNT pair always
        ' matches.
        LineaEDI = LineaEDI & TestataEDI.Chiave & PlusEDI

        LineaEDI &= "ORDRSP" & PuntiEDI 'conferma ordine fornitore
        LineaEDI &= "D" & PuntiEDI 'versione
        LineaEDI &= "96A" & PuntiEDI 'release
        LineaEDI &= "UN" & PuntiEDI 'associazione responsabile
        LineaEDI &= "EAN005" 'codice applicativo messaggio
        LineaEDI = LineaEDI & ApiceEDI
        SW.WriteLine(LineaEDI)
        NumeroSegmenti = NumeroSegmenti + 1


        LineaEDI = "BGM" & PlusEDI
        LineaEDI = LineaEDI & "231" & PlusEDI
        LineaEDI = LineaEDI & TestataEDI.NumeroOrdine & PlusEDI
        Select Case TestataEDI.Variazioni
          Case FunzioniOrdiniVendita.VariazioniOrdine.IsOriginale
            LineaEDI &= "29" & ApiceEDI 'ordine originale
          Case FunzioniOrdiniVendita.VariazioniOrdine.DescrizioneProdotto, FunzioniOrdiniVendita.VariazioniOrdine.Prodotto, FunzioniOrdiniVendita.VariazioniOrdine.Quantita
            LineaEDI &= "4" & ApiceEDI 'ordine variato
        End Select

        SW.WriteLine(LineaEDI)
        NumeroSegmenti = NumeroSegmenti + 1

        ' Controllare, data ordine
        LineaEDI = "DTM" & PlusEDI
        ' Uses the export day from Date.Today, not a date stored on the order.
        LineaEDI = LineaEDI & "137" & PuntiEDI
        LineaEDI = LineaEDI & Date.Today.ToString("yyyyMMdd") & PuntiEDI
        LineaEDI &= "102" & ApiceEDI 'formato (yyyMMdd)

        SW.WriteLine(LineaEDI)
        ' Each pair is split on ";". Part 0 is validated and becomes RFF+ON, while part 1 goes
        ' unchanged into DTM 171, so DataRiferimenti must already be in yyyyMMdd form for
        ' qualifier 102 to hold.
        If arrRif IsNot Nothing AndAlso arrRif.Count > 0 Then
          For Each Riferimenti As String In arrRif
            NumeroSegmenti = NumeroSegmenti + 1

            LineaEDI = "RFF" & PlusEDI
            LineaEDI &= "ON" & PuntiEDI  'riferimento dell'ordine fornitore
            LineaEDI = LineaEDI & Utility.ValidateString(Riferimenti.ToString.Split(";"c)(0), TelnoVan.TelnoVan.MatchType.UniCode) & ApiceEDI

            SW.WriteLine(LineaEDI)
            NumeroSegmenti = NumeroSegmenti + 1

            LineaEDI = "DTM" & PlusEDI
            LineaEDI &= "171" & PuntiEDI 'data ordine
            LineaEDI = LineaEDI & Riferimenti.ToString.Split(";"c)(1) & PuntiEDI  'data (yyyyMMdd)
            LineaEDI &= "102" & ApiceEDI 'formato (yyyMMdd)

            SW.WriteLine(LineaEDI)
          Next
        End If


        NumeroSegmenti = NumeroSegmenti + 1
        LineaEDI = "NAD" & PlusEDI
        LineaEDI = LineaEDI & "SU" & PlusEDI
        ' The supplier party is the company VAT number, with qualifier 9. Replace strips every
        ' occurrence of the country prefix read from an_nazioni, so prefix "IT" turns
        ' "IT01234567890" into "01234567890". When Nazione <= 0 or no row is found, the VAT number
        ' is written unchanged.
        If ObjAzienda.Nazione > 0 Then
          SqlString = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
          DbCommand = New Odbc.OdbcCommand(SqlString, DBDataRead)
          DbCommand.Parameters.AddWithValue("CODICE", ObjAzienda.Nazione.ToString)
          da = New Odbc.OdbcDataAdapter(DbCommand)
          dt = New DataTable()
          da.Fill(dt)
          For Each drow In dt.Rows
            ' Late-bound .trim on the Object value; if several rows match, the last one wins.
            CodPaeseAzienda = drow("PREFISSONAZIONE2").trim
          Next
        End If
        If CodPaeseAzienda <> "" Then
          LineaEDI &= ObjAzienda.PartitaIva.Replace(CodPaeseAzienda, "") & PuntiEDI & PuntiEDI & "9"
        Else
          LineaEDI &= ObjAzienda.PartitaIva & PuntiEDI & PuntiEDI & "9"
        End If
        LineaEDI &= ApiceEDI

        SW.WriteLine(LineaEDI)

        NumeroSegmenti = NumeroSegmenti + 1
        LineaEDI = "NAD" & PlusEDI
        LineaEDI = LineaEDI & "DP" & PlusEDI

        ' The delivery address is the header's alternative address when one is set; otherwise it
        ' is the holder's first address, so Indirizzi must contain at least one entry.
        If TestataEDI.IndirizzoAlternativo <> "" Then
          AnagraficaIndirizzo = objFunzioniElementi.PrelevaAnagraficaIndirizzo(DBDataRead, TestataEDI.IndirizzoAlternativo)
        Else
          AnagraficaIndirizzo = AnagraficaIntestatario.Indirizzi(0)
        End If

        ' With a GLN the composite is "GLN::9". Without one, the bare "::" keeps an empty party-id
        ' composite so the name and address elements stay in their positions.
        If AnagraficaIndirizzo.Codice > 0 AndAlso (AnagraficaIndirizzo.CodiceGLN & "").Trim <> "" Then
          LineaEDI = LineaEDI & (AnagraficaIndirizzo.CodiceGLN & "").Trim & PuntiEDI & PuntiEDI & "9" & PlusEDI
        Else ' per evitare NAD senza gln
          LineaEDI &= PuntiEDI & PuntiEDI & PlusEDI
        End If
        LineaEDI &= PlusEDI
        ' The name is validated, cut to 35 characters and only then escaped, so each separator in
        ' the kept part adds one character; a 35-character name containing one "+" comes out at
        ' 36.
        If Utility.ValidateString(AnagraficaIntestatario.RagioneSociale, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Length > 35 Then
          LineaEDI = LineaEDI & EscapeSeparatoriEDI(Utility.ValidateString(AnagraficaIntestatario.RagioneSociale, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Substring(0, 35)) & PlusEDI
        Else
          LineaEDI = LineaEDI & EscapeSeparatoriEDI(Utility.ValidateString(AnagraficaIntestatario.RagioneSociale, TelnoVan.TelnoVan.MatchType.UniCode).ToString) & PlusEDI
        End If
        ' Street (Via plus Civico, trimmed), Localita, Provincia and CAP fill consecutive
        ' elements; each is escaped, none is truncated.
        LineaEDI = LineaEDI & EscapeSeparatoriEDI(Utility.ValidateString((AnagraficaIndirizzo.Via & " " & AnagraficaIndirizzo.Civico).Trim(), TelnoVan.TelnoVan.MatchType.UniCode).ToString) & PlusEDI
        LineaEDI = LineaEDI & EscapeSeparatoriEDI(Utility.ValidateString(AnagraficaIndirizzo.Localita, TelnoVan.TelnoVan.MatchType.UniCode).ToString) & PlusEDI
        LineaEDI = LineaEDI & EscapeSeparatoriEDI(Utility.ValidateString(AnagraficaIndirizzo.Provincia, TelnoVan.TelnoVan.MatchType.UniCode).ToString) & PlusEDI
        LineaEDI = LineaEDI & EscapeSeparatoriEDI(AnagraficaIndirizzo.CAP & "") & PlusEDI

        ' The country code is appended as the last element; if no row is found the element stays
        ' empty, and if several rows match, all of them are concatenated.
        If AnagraficaIndirizzo.Nazione > 0 Then
          SqlString = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
          DbCommand = New Odbc.OdbcCommand(SqlString, DBDataRead)
          DbCommand.Parameters.AddWithValue("CODICE", AnagraficaIndirizzo.Nazione.ToString)
          da = New Odbc.OdbcDataAdapter(DbCommand)
          dt = New DataTable()
          da.Fill(dt)
          For Each drow In dt.Rows
            LineaEDI = LineaEDI & drow("PREFISSONAZIONE2").trim
          Next
        End If
        LineaEDI = LineaEDI & ApiceEDI
        SW.WriteLine(LineaEDI)

        NumeroSegmenti = NumeroSegmenti + 1
        LineaEDI = "CUX" & PlusEDI
        LineaEDI = LineaEDI & "2" & PuntiEDI
        ' Both branches produce Login.ValutaAzienda: when the header currency differs, the company
        ' currency is written directly, and when they are equal the header value is the same
        ' string. CUX therefore always carries the company currency.
        If TestataEDI.Valuta <> Login.ValutaAzienda Then
          LineaEDI = LineaEDI & Login.ValutaAzienda & PuntiEDI
        Else
          LineaEDI = LineaEDI & TestataEDI.Valuta & PuntiEDI
        End If
        LineaEDI = LineaEDI & "9"
        LineaEDI = LineaEDI & ApiceEDI
        SW.WriteLine(LineaEDI)
        Dim Riga As Integer = 0

        ' Product lines must resolve through HashProdotti and expense lines through HashServizi,
        ' or the export aborts; other line types skip both lookups.
        For Each RigaOrdine As FunzioniOrdiniVendita.RigaOrdine In arrOrdini
          Dim PrezzoFinale As Decimal = 0
          If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
            If Not HashProdotti.ContainsKey((RigaOrdine.Prodotto & "").Trim) Then
              HashProdotti.Add((RigaOrdine.Prodotto & "").Trim, objFunzioniProdotti.PrelevaProdotto(DBDataRead, (RigaOrdine.Prodotto & "").Trim, False, False))
            End If
            Prodotto = HashProdotti.Item((RigaOrdine.Prodotto & "").Trim)
            If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (RigaOrdine.Prodotto & "").Trim)
          ElseIf RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa Then
            If Not HashServizi.ContainsKey((RigaOrdine.Prodotto & "").Trim) Then HashServizi.Add((RigaOrdine.Prodotto & "").Trim, objFunzioniAnagrafiche.RecuperaVoceDiSpesa(DBDataRead, (RigaOrdine.Prodotto & "").Trim))
            VoceSpesa = HashServizi.Item((RigaOrdine.Prodotto & "").Trim)
            If (VoceSpesa.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & (RigaOrdine.Prodotto & "").Trim)
          End If

          ' Riga numbers every line type consecutively from 1, and its final value is the LIN
          ' count written into CNT.
          Riga += 1
          NumeroSegmenti = NumeroSegmenti + 1
          LineaEDI = "LIN" & PlusEDI
          LineaEDI = LineaEDI & Riga & PlusEDI
          Select Case RigaOrdine.Variazioni
            Case FunzioniOrdiniVendita.VariazioniOrdine.IsOriginale
              LineaEDI = LineaEDI & "5" & PlusEDI 'UNA RIGA ORIGINALE
            Case FunzioniOrdiniVendita.VariazioniOrdine.DescrizioneProdotto, FunzioniOrdiniVendita.VariazioniOrdine.Prodotto, FunzioniOrdiniVendita.VariazioniOrdine.Quantita
              LineaEDI = LineaEDI & "3" & PlusEDI 'LINEA VARIATA
          End Select

          Select Case RigaOrdine.TipoRiga
            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
              ' The item id depends on the flow's TipoCodiceProdotto. The product code (max 35
              ' chars) is tagged UP. The EAN13 is tagged EN and falls back to the product code,
              ' still tagged EN, when empty. Any other setting behaves like the product code.
              Select Case ObjAnagraficaFlusso.TipoCodiceProdotto
                Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceProdotto
                  If Utility.ValidateString((RigaOrdine.Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Length > 35 Then
                    LineaEDI = LineaEDI & Utility.ValidateString((RigaOrdine.Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Substring(0, 35)
                  Else
                    LineaEDI = LineaEDI & Utility.ValidateString((RigaOrdine.Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString
                  End If
                  LineaEDI = LineaEDI & PuntiEDI & "UP"
                Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceEAN
                  If (Prodotto.Ean13 & "").Trim.IsNotEmpty Then
                    LineaEDI = LineaEDI & Utility.ValidateString((Prodotto.Ean13 & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString
                  Else
                    If Utility.ValidateString((RigaOrdine.Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Length > 35 Then
                      LineaEDI = LineaEDI & Utility.ValidateString((RigaOrdine.Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Substring(0, 35)
                    Else
                      LineaEDI = LineaEDI & Utility.ValidateString((RigaOrdine.Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString
                    End If
                  End If
                  LineaEDI = LineaEDI & PuntiEDI & "EN"
                Case Else
                  If Utility.ValidateString((RigaOrdine.Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Length > 35 Then
                    LineaEDI = LineaEDI & Utility.ValidateString((RigaOrdine.Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Substring(0, 35)
                  Else
                    LineaEDI = LineaEDI & Utility.ValidateString((RigaOrdine.Prodotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString
                  End If
                  LineaEDI = LineaEDI & PuntiEDI & "UP"
              End Select
            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Magazzino, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota
              ' Plus and colon in the validated description are prefixed with the EDIFACT release
              ' character "?" so they are not read as separators, e.g. "A+B" becomes "A?+B".
              ' Apostrophe and "?" itself are escaped the same way.
              CodeAmazon = EscapeSeparatoriEDI(Utility.ValidateString((RigaOrdine.DescrizioneProdotto & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode))
              If CodeAmazon.ToString.Length > 35 Then CodeAmazon = CodeAmazon.Substring(0, 35)
              ' Truncation runs after escaping, so the cut can split an escape pair and leave a
              ' lone "?" that would release the closing apostrophe. For example, text ending
              ' "AB?+" cut after the "?" becomes "AB".
              If (CodeAmazon & "").Trim.EndsWith("?") Then CodeAmazon = (CodeAmazon & "").Trim.TrimEnd("?"c)
              LineaEDI = LineaEDI & CodeAmazon & PuntiEDI & "UP"
          End Select

          LineaEDI = LineaEDI & ApiceEDI
          SW.WriteLine(LineaEDI)

          ' PIA is written only for product lines that have a stored referenza; it is queried once
          ' per line and not cached.
          If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
            ReferenzaRiga = objFunzioniOrdiniVendita.RecuperaReferenzaRiga(DBDataRead, RigaOrdine.Chiave)
            If (ReferenzaRiga.CodiceReferenza & "").Trim <> "" Then
              NumeroSegmenti = NumeroSegmenti + 1
              LineaEDI = "PIA" & PlusEDI
              LineaEDI = LineaEDI & "1" & PlusEDI

              If Utility.ValidateString((ReferenzaRiga.CodiceReferenza & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Length > 35 Then
                LineaEDI = LineaEDI & Utility.ValidateString((ReferenzaRiga.CodiceReferenza & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString.Substring(0, 35) & PuntiEDI
              Else
                LineaEDI = LineaEDI & Utility.ValidateString((ReferenzaRiga.CodiceReferenza & "").Trim, TelnoVan.TelnoVan.MatchType.UniCode).ToString & PuntiEDI
              End If
              LineaEDI &= "BP" & ApiceEDI
              SW.WriteLine(LineaEDI)
            End If
          End If

          NumeroSegmenti = NumeroSegmenti + 1
          LineaEDI = "QTY" & PlusEDI
          ' Free-goods lines use qualifier 192 and the others use 12. Math.Truncate drops any
          ' fraction before formatting, so 12.75 is written as 12.
          If RigaOrdine.Omaggio Then
            LineaEDI &= "192" & PuntiEDI 'omaggi
          Else
            LineaEDI &= "12" & PuntiEDI
          End If
          LineaEDI = LineaEDI & Math.Truncate(RigaOrdine.Quantita).ToString("N", FormatoDecimali) & ApiceEDI
          SW.WriteLine(LineaEDI)

          ' Year > 1 means the header shipping date was set, since the default DateTime is year 1.
          ' When set, it is used for every line ahead of the line's DataXAppr, which is otherwise
          ' written unchanged.
          If TestataEDI.DataOraSpedizione.Year > 1 Then
            NumeroSegmenti = NumeroSegmenti + 1
            LineaEDI = "DTM" & PlusEDI
            LineaEDI = LineaEDI & "11" & PuntiEDI 'data consegna
            LineaEDI = LineaEDI & TestataEDI.DataOraSpedizione.ToString("yyyyMMdd") & PuntiEDI
            LineaEDI = LineaEDI & "102" & ApiceEDI 'formato (yyyMMdd)
            SW.WriteLine(LineaEDI)
          ElseIf Utility.IsDate(RigaOrdine.DataXAppr) Then
            NumeroSegmenti = NumeroSegmenti + 1
            LineaEDI = "DTM" & PlusEDI
            LineaEDI = LineaEDI & "11" & PuntiEDI 'data consegna
            LineaEDI = LineaEDI & RigaOrdine.DataXAppr & PuntiEDI
            LineaEDI = LineaEDI & "102" & ApiceEDI 'formato (yyyMMdd)
            SW.WriteLine(LineaEDI)
          End If

          If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
            ' For product lines, a price-list bracket is looked up for the order date, quantity,
            ' currency, customer, UM and the header's list. The net price is also computed from
            ' the line price and its discount fields, so the two can be compared for the PRI
            ' qualifier. Non-product lines reset all three values so nothing carries over from a
            ' previous line.
            Scaglione = ObjFunzioniListini.RecuperaScaglioneValiditaAl(DBDataRead, Nothing, RigaOrdine.Prodotto, RigaOrdine.DataOrdine, RigaOrdine.Quantita, RigaOrdine.Valuta, AnagraficaIntestatario.Tipo, TelnoVan.TelnoVan.TipoOrdine.OrdineVendita, AnagraficaIntestatario.Codice, "", False, "", RigaOrdine.UMVendita, TestataEDI.ChiaveListino)
            ListinoDettagliato = ObjFunzioniListini.CalcolaListinoDettagliato(Scaglione)
            PrezzoNettoCalcolato = ObjFunzioniListini.CalcolaPrezzoScontatoListinoConScontoNonConsiderato(RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ScontoNC)
          Else
            Scaglione = Nothing
            ListinoDettagliato = Nothing
            PrezzoNettoCalcolato = 0
          End If

          NumeroSegmenti = NumeroSegmenti + 1
          LineaEDI = "PRI" & PlusEDI
          LineaEDI &= "AAA" & PuntiEDI
          ' The written price comes from CalcolaPrezzoScontatoRigaOrdine by line key, not from
          ' PrezzoNettoCalcolato.
          LineaEDI = LineaEDI & objFunzioniOrdiniVendita.CalcolaPrezzoScontatoRigaOrdine(DBDataRead, RigaOrdine.Chiave).ToString("N", FormatoDecimali) & PuntiEDI
          If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
            ' "CT" is added only when the line's net price equals the list's
            ' ValoreFinaleConNonConsiderato. Otherwise, and always for non-product lines, the
            ' component stays empty: "price:CT:NTP" versus "price::NTP".
            If PrezzoNettoCalcolato <> ListinoDettagliato.ValoreFinaleConNonConsiderato Then LineaEDI &= PuntiEDI Else LineaEDI &= "CT" & PuntiEDI
          Else
            LineaEDI &= PuntiEDI
          End If

          LineaEDI &= "NTP" & ApiceEDI
          SW.WriteLine(LineaEDI)

          ' Tax classes are cached per call by CodiceIva, and an empty Codice aborts the export.
          If Not dicAssoggettamenti.ContainsKey(RigaOrdine.CodiceIva) Then dicAssoggettamenti.Add(RigaOrdine.CodiceIva, objFunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBDataRead, RigaOrdine.CodiceIva))
          Assoggettamento = dicAssoggettamenti.Item(RigaOrdine.CodiceIva)
          If Assoggettamento.Codice.IsEmpty Then Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & RigaOrdine.CodiceIva)
          NumeroSegmenti = NumeroSegmenti + 1
          LineaEDI = "TAX" & PlusEDI
          LineaEDI &= "7" & PlusEDI
          LineaEDI &= "VAT" & PlusEDI & PlusEDI & PlusEDI
          ' After VAT come three empty elements, then three empty components, so the rate sits in
          ' the fourth component; "N0" writes it without decimals.
          LineaEDI &= PuntiEDI & PuntiEDI & PuntiEDI
          LineaEDI &= Assoggettamento.Aliquota.ToString("N0", FormatoDecimali) & ApiceEDI
          SW.WriteLine(LineaEDI)
        Next

        NumeroSegmenti = NumeroSegmenti + 1
        ' UNS+S closes the detail section, so it must follow the last line group and precede CNT.
        LineaEDI = "UNS" & PlusEDI & "S" & ApiceEDI
        SW.WriteLine(LineaEDI)

        NumeroSegmenti = NumeroSegmenti + 1
        ' CNT qualifier 2 carries Riga, the number of LIN segments written.
        LineaEDI = "CNT" & PlusEDI & "2" & PuntiEDI & Riga & ApiceEDI
        SW.WriteLine(LineaEDI)

        NumeroSegmenti = NumeroSegmenti + 1
        LineaEDI = "UNT" & PlusEDI
        ' The increment just above counts UNT itself before the total is written.
        LineaEDI = LineaEDI & NumeroSegmenti & PlusEDI
        LineaEDI = LineaEDI & TestataEDI.Chiave & ApiceEDI
        SW.WriteLine(LineaEDI)

        ' "1" is the single UNH message in this interchange.
        LineaEDI = "UNZ" & PlusEDI & "1"
        If arrRif IsNot Nothing AndAlso arrRif.Count > 0 Then
          LineaEDI = LineaEDI & PlusEDI & arrRif(0).ToString.Split(";"c)(0) & ApiceEDI
        Else
          LineaEDI = LineaEDI & ApiceEDI
        End If
        SW.WriteLine(LineaEDI)

        ' Closing the writer flushes buffered text to disk; this has to happen before SalvaFile
        ' reads the file.
        SW.Close()
        FS.Close()

        'registrazione file nel documentale
        IdDocRicezione = objFunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "ORDRSP_" & TestataEDI.NumeroOrdine & ".edi", NomefileRel, 0, "", "DFLU", TestataEDI.NumeroOrdine, "", "", Login.Utente, 0, "edi", CType(System.DateTime.Now.ToString("yyyyMMdd"), Integer), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
        If Not IdDocRicezione > 0 Then Throw New Exception("er_SalvaFile")

        ' Links the archived document to the order key and the flow code under "ordinevendita"; a
        ' False result aborts before the local file is deleted.
        If Not objFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, TestataEDI.Chiave, IdDocRicezione, ObjAnagraficaFlusso.Codice, "ordinevendita") Then Throw New Exception("er_InserisciDocFlussoEDI_" & IdDocRicezione)

        '*****il documento è stato caricato correttamente si cancellano i file temporanei
        System.IO.File.Delete(NomefileRel)
      End If

      Return ""
    Catch ex As Exception
      ' Every exception is logged with the current user before its message is returned.
      Utility.LogRecord(ex, Login.Utente)
      If (ex.Message & "").Trim <> "" Then
        Return ex.Message
      Else
        Return "errore generico"
      End If
    Finally
      ' Runs on every path; on success the stream was already closed above.
      If FS IsNot Nothing Then FS.Close()
    End Try
  End Function

  ''' <summary>
  ''' Nothing becomes "" through the concatenation. "?" is doubled first, because replacing it last
  ''' would double the release characters just inserted for "+", ":" and "'". For example, "A?+B"
  ''' becomes "A??+B" and then "A???+B".
  ''' </summary>
  Private Function EscapeSeparatoriEDI(ByVal Testo As String) As String
    Return (Testo & "").Replace("?", "??").Replace("+", "?+").Replace(":", "?:").Replace("'", "?'")
  End Function


End Class
