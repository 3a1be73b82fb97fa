' Builds an EANCOM INVOIC message for one sales invoice or credit/debit note and writes it as a
' '+'/':'/apostrophe-separated EDIFACT file. It then stores that file in the document archive and
' links it to the invoice for the EDI flow. Control runs in a fixed order: load the invoice with
' its notes, lines, parties, causale and payment method; emit header segments (UNH, BGM, DTM, PAI,
' NAD/RFF, CUX, PAT); loop over the lines for the detail section; then write UNS, totals, per-rate
' tax and discount segments and UNT. The counter righe_In_Ditta is raised before every segment
' written so that UNT can report the segment count. Any exception in the body becomes a returned
' message string, while an empty string means success.
Imports System.Data.Odbc
Imports System.Text
Imports System.IO
Imports TelnoVan.TelnoVan

Partial Public Class ReportFileEDI

#Region " Enumerativi "

#End Region

#Region " Campi privati "

#End Region

#Region " Metodi Pubblici "

  ''' <summary>
  ''' Reads go through DBDataRead, except the company header, which comes from DBSys. DBData,
  ''' DBArchivio and their transactions are used only to save the finished file and register it.
  ''' KDoc is converted with CInt, so a non-numeric key fails into the Catch and comes back as a
  ''' message. DocConErrore is set to the invoice number only when the payment flow code or the due
  ''' dates are missing. ObjAzienda supplies the supplier party, and ObjAnagraficaFlusso.Codice the
  ''' flow used when registering.
  ''' </summary>
  Public Function GeneraFile_EANCOM_Elrelin_FatVen(ByRef DBSys As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String

    ' Declared outside the Try so the Finally block can still close the stream when an exception
    ' leaves the writer open.
    Dim MyFile As FileStream = Nothing

    Try
      Dim MyFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
      Dim MyPWFunzioni As New FunzioniPegasoWeb(Login)
      Dim MyFunzioniDDTVendita As New FunzioniDDTVendita(Login)
      Dim MyFunzioniElementi As New FunzioniElementi(Login)
      Dim MyFunzioniDocumentale As New FunzioniDocumentale(Login)
      Dim MyFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
      Dim MyFunzioniProdotti As New FunzioniProdotti(Login)
      Dim MyFunzioniFattureVendita As New FunzioniFattureVendita(Login)
      Dim MyFunzioniModalitaPagamento As New FunzioniModalitaPagamento(Login)
      Dim MyFunzioniPackingList As New FunzioniPackingList(Login)

      Dim NomeFile As String = ""
      Dim MyStreamWriter As StreamWriter = Nothing

      ' Separators used by every segment: '+' between data elements, ':' between components, and
      ' the apostrophe ends each segment; WriteLine also adds a line break after each terminator.
      Dim SepCampo As String = "+"
      Dim SepSottoCampo As String = ":"
      Dim SepRec As String = "'"

      Dim MyRiga As String = ""
      Dim sTemp As String = ""
      Dim msgErrore As String = ""
      ' Receives the archive key returned by SalvaFile; any value not greater than zero is treated
      ' as failure.
      Dim KFile As Integer = 0

      Dim MyCausaleVendita As New FunzioniAnagrafiche.CausaleVendita
      Dim MyTestataFatturaVendita As New FunzioniFattureVendita.TestataFatturaVendita
      Dim MyTestataDDTVendita As New FunzioniDDTVendita.TestataDDTVendita
      Dim MyTestataOrdineVendita As New FunzioniOrdiniVendita.TestataOrdineVendita
      Dim MyIntestatatarioOriginale As New FunzioniElementi.AnagraficaElementi
      Dim MyClienteFatturaz As New FunzioniElementi.AnagraficaElementi
      Dim MyVettore As New FunzioniElementi.AnagraficaElementi
      Dim MyConsorzio As New FunzioniElementi.AnagraficaElementi
      Dim MyNazioneCleinte As New FunzioniAnagrafiche.Nazione
      Dim MyIndirizzoCliente As New FunzioniElementi.AnagraficaIndirizzo
      Dim MyProdottoRiga As New FunzioniProdotti.Prodotto
      Dim MyUMRiga As New FunzioniAnagrafiche.UnitaMisura
      Dim MyMPag As New FunzioniModalitaPagamento.ModalitaPagamento
      Dim MyAliquota As New FunzioniAnagrafiche.AssoggettamentoFiscale

      Dim codModPagamCliente As String = ""

      Dim NoteTestataFatturaVendita As ArrayList = Nothing
      Dim RigheFatturaVendita As ArrayList = Nothing
      Dim RighePackingList As ArrayList = Nothing

      Dim hsTestateDDT As Hashtable = Nothing
      Dim indbanca As Boolean = False

      ' Tax assignments keyed by code, loaded once and reused both for each line's TAX segment and
      ' for the per-rate summary after UNS.
      Dim IvaFattura As SortedList = MyFunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBDataRead)
      Dim DatiAzienda As FunzioniPegasoWeb.IntestazioneAzienda = MyPWFunzioni.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
      ' The company header must come back with a code, otherwise the run stops with an error
      ' naming the company.
      If (DatiAzienda.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaIntestazioneAzienda_" & Login.Azienda)

      ' Local lookup tables checked before each master-data fetch; they start empty on every call.
      Dim hsRagioneSociale As New Hashtable
      Dim hsIndirizzi As New Hashtable
      Dim hsCausaleVendita As New Hashtable
      Dim hsModPagamento As New Hashtable
      Dim hsBanche As New Hashtable
      ' Segment counter, raised once before each segment written from UNH through UNT, so its
      ' final value is the count UNT carries.
      Dim righe_In_Ditta As Integer = 0

      Dim ElencoOrdini As ArrayList = Nothing
      Dim lstOrd As ArrayList = Nothing
      Dim lstDDT As ArrayList = Nothing

      ' Set True here and cleared after the first NAD+DP, so the delivery party is written once
      ' per invoice even though the check sits inside the line loop.
      Dim indspediz As Boolean = False
      Dim strddt As String = ""

      Dim cmd As OdbcCommand = Nothing
      Dim da As OdbcDataAdapter = Nothing
      Dim dtb As DataTable = Nothing

      ' Running sum of VaTot for every written line (type ProdottoNonForzato), whatever its
      ' Omaggio flag; it is emitted as MOA 66 in the summary.
      Dim totOmaggi As Decimal

      Dim banca As FunzioniAnagrafiche.Banca
      Dim VencimentiFattura As ArrayList
      Dim rigaPacking As FunzioniPackingList.RigaPackingList

      RighePackingList = Nothing

      ' These lists record the order numbers, order keys and DDT keys already referenced, so each
      ' reference pair (RFF plus DTM 171) appears only once in the file even when many lines share
      ' it.
      ElencoOrdini = New ArrayList
      lstOrd = New ArrayList
      lstDDT = New ArrayList
      indspediz = True

      righe_In_Ditta = 0

      hsTestateDDT = New Hashtable
      indbanca = False
      totOmaggi = 0

      'Recupero la fattura con note e righe
      MyTestataFatturaVendita = MyFunzioniFattureVendita.RecuperaTestataFatturaVendita(DBDataRead, CInt(KDoc))
      ' The header is the anchor for everything else; a key not greater than zero means the
      ' invoice was not found and nothing is written.
      If Not MyTestataFatturaVendita.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & KDoc)

      ' Header notes are read once here and scanned twice later: for the fixed contribution FTX
      ' and, inside the line loop, for the customer's order reference.
      NoteTestataFatturaVendita = MyFunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBDataRead, MyTestataFatturaVendita.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
      ' Lines come with their own notes, which the credit-note branch inside the loop scans for
      ' references to the original invoice.
      RigheFatturaVendita = MyFunzioniFattureVendita.RecuperaRigheFatturaVendita(DBDataRead, MyTestataFatturaVendita.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")

      'Apro il cliente per recuperare...
      If hsRagioneSociale.ContainsKey((MyTestataFatturaVendita.IntestatarioOriginale & "").Trim) Then
        MyIntestatatarioOriginale = hsRagioneSociale((MyTestataFatturaVendita.IntestatarioOriginale & "").Trim)
      Else
        ' The original holder supplies the buyer and invoicee NAD segments and the VAT number
        ' written after each; a blank Codice aborts the run.
        MyIntestatatarioOriginale = MyFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, MyTestataFatturaVendita.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
        If (MyIntestatatarioOriginale.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & MyTestataFatturaVendita.IntestatarioOriginale)
      End If

      If hsRagioneSociale.ContainsKey((MyTestataFatturaVendita.ClienteFatturazione & "").Trim) Then
        MyClienteFatturaz = hsRagioneSociale((MyTestataFatturaVendita.ClienteFatturazione & "").Trim)
      Else
        ' The billing client is needed for the fallback bank taken from its financial attributes;
        ' a blank Codice aborts the run.
        MyClienteFatturaz = MyFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, MyTestataFatturaVendita.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
        If (MyClienteFatturaz.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & MyTestataFatturaVendita.ClienteFatturazione)
      End If

      ' Optional parties (consortium and carrier) are loaded only when their code on the document
      ' is non-blank, and a code that resolves to nothing aborts the run.
      If (MyClienteFatturaz.Consorzio & "").Trim <> "" Then
        If hsRagioneSociale.ContainsKey((MyClienteFatturaz.Consorzio & "").Trim) Then
          MyConsorzio = hsRagioneSociale((MyClienteFatturaz.Consorzio & "").Trim)
        Else
          MyConsorzio = MyFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, MyClienteFatturaz.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
          If (MyConsorzio.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & MyClienteFatturaz.Consorzio)
        End If
      End If

      If (MyTestataFatturaVendita.Vettore & "").Trim <> "" Then
        If hsRagioneSociale.ContainsKey((MyTestataFatturaVendita.Vettore & "").Trim) Then
          MyVettore = hsRagioneSociale((MyTestataFatturaVendita.Vettore & "").Trim)
        Else
          MyVettore = MyFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, MyTestataFatturaVendita.Vettore, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
          If (MyVettore.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & MyTestataFatturaVendita.Vettore)
          ' Stores the carrier under its own code so a later lookup in hsRagioneSociale can reuse
          ' it.
          hsRagioneSociale.Add((MyVettore.Codice & "").Trim, MyVettore)
        End If
      End If

      ' The causale's TipoCausale decides the BGM document code, the PAI code for type B payments,
      ' whether credit-note references are written, and the tag used when registering the flow.
      If hsCausaleVendita.ContainsKey((MyTestataFatturaVendita.Causale & "").Trim) Then
        MyCausaleVendita = hsCausaleVendita((MyTestataFatturaVendita.Causale & "").Trim)
      Else
        MyCausaleVendita = MyFunzioniAnagrafiche.RecuperaCausaleVendita(DBDataRead, (MyTestataFatturaVendita.Causale & "").Trim)
        If (MyCausaleVendita.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & MyTestataFatturaVendita.Causale)
        hsCausaleVendita.Add((MyCausaleVendita.Codice & "").Trim, MyCausaleVendita)
      End If

      ' The payment method's TipologiaPagamento drives both the flow-code query and the code
      ' appended in the PAI segment below.
      If hsModPagamento.ContainsKey((MyTestataFatturaVendita.ModalitaPagamento & "").Trim) Then
        MyMPag = hsModPagamento((MyTestataFatturaVendita.ModalitaPagamento & "").Trim)
      Else
        MyMPag = MyFunzioniModalitaPagamento.RecuperaModalitaPagamento(DBDataRead, (MyTestataFatturaVendita.ModalitaPagamento & "").Trim, False)
        If (MyMPag.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" & MyTestataFatturaVendita.ModalitaPagamento)
        hsModPagamento.Add((MyMPag.Codice & "").Trim, MyMPag)
      End If

      'INIZIO creazione file EANCOM
      NomeFile = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "INVOIC_" & MyTestataFatturaVendita.NumeroFattura & ".EDI"
      ' The name is INVOIC_ plus NumeroFattura in the generic path; FileMode.Create overwrites an
      ' earlier file with the same invoice number.
      MyFile = New FileStream(NomeFile, FileMode.Create, FileAccess.Write)
      ' Text is written with the Windows code page 1252 encoding.
      MyStreamWriter = New StreamWriter(MyFile, Encoding.GetEncoding(1252))

      'INIZIO CREAZIONE RECORD EDIFACT
      '' UNH
      righe_In_Ditta += 1
      ' UNH opens the message with the invoice key as its reference; UNT at the end repeats the
      ' same key, so the two must stay in step.
      MyRiga = "UNH" & SepCampo
      MyRiga = MyRiga & MyTestataFatturaVendita.Chiave & SepCampo
      MyRiga = MyRiga & "INVOIC" & SepSottoCampo
      MyRiga = MyRiga & "D" & SepSottoCampo
      MyRiga = MyRiga & "96A" & SepSottoCampo
      MyRiga = MyRiga & "UN" & SepSottoCampo
      MyRiga = MyRiga & "EAN008"
      MyRiga = MyRiga & SepRec

      MyStreamWriter.WriteLine(MyRiga)

      '' BGM
      righe_In_Ditta += 1
      MyRiga = "BGM" & SepCampo
      ' Credit notes and debit notes each get their own document code; any other causale type
      ' falls through to 380.
      If MyCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
        MyRiga = MyRiga & "381" & SepCampo
      ElseIf MyCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaDebito Then
        MyRiga = MyRiga & "383" & SepCampo
      Else
        MyRiga = MyRiga & "380" & SepCampo
      End If
      ' The document number is the invoice number exactly as stored.
      MyRiga = MyRiga & MyTestataFatturaVendita.NumeroFattura & SepCampo
      MyRiga = MyRiga & "9" & SepRec

      MyStreamWriter.WriteLine(MyRiga)

      '' DTM
      righe_In_Ditta += 1
      MyRiga = "DTM" & SepCampo
      MyRiga = MyRiga & "137" & SepSottoCampo
      ' DataFattura is written as stored, followed by the 102 format qualifier, so the stored
      ' value must already be an eight-digit date in that format.
      MyRiga = MyRiga & MyTestataFatturaVendita.DataFattura & SepSottoCampo
      MyRiga = MyRiga & "102" & SepRec

      MyStreamWriter.WriteLine(MyRiga)

      '' PAI
      righe_In_Ditta += 1
      MyRiga = "PAI" & SepCampo
      ' Maps the internal payment type to the code set up for the EANCOM flow. Rows with a
      ' non-blank STATO are excluded, and a row with a blank DITTA applies to every company.
      sTemp = "SELECT CODMODPAGFLUSSO from an_modpag_tipoflu WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
      sTemp += " AND  CODICEFLUSSO='EANCOM' AND CODICETIPOPAG=?"

      cmd = New OdbcCommand(sTemp, DBDataRead)
      cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
      cmd.Parameters.AddWithValue("CODICETIPOPAG", (MyMPag.TipologiaPagamento & "").Trim)
      ' ExecuteScalar returns Nothing when no row matches; concatenating with "" turns that into
      ' an empty string, which the check below treats as a missing mapping.
      codModPagamCliente = cmd.ExecuteScalar & ""
      ' A missing mapping aborts the file with at_codmodpagflusso and reports the invoice number
      ' through DocConErrore, so the caller can tell which document failed.
      If (codModPagamCliente & "").Trim = "" Then
        msgErrore = "at_codmodpagflusso"
        DocConErrore = MyTestataFatturaVendita.NumeroFattura
        Throw New Exception(msgErrore)
      End If
      MyRiga = MyRiga & (codModPagamCliente & "").Trim & SepSottoCampo
      ' The second ':' leaves the middle component empty, so the code chosen below lands in the
      ' third component. Example: mapping "1" and type "A" give PAI+1::20'.
      MyRiga = MyRiga & SepSottoCampo

      ' A TipologiaPagamento not listed here appends nothing, leaving the segment as the flow code
      ' followed by two colons and the terminator.
      Select Case MyMPag.TipologiaPagamento
        '' intestazione rimessa diretta (denuncia non presente)
        Case "C"
          '' 42 pagamento per giroconto nel registro contabile del fornitore
          MyRiga = MyRiga & "42"
          '' denuncia presente
        Case "B"
          ' For type B the causale matters: a credit note gets 30, and every other document gets
          ' 31.
          If MyCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
            ' 30 pagamento per trasferimento di credito
            MyRiga = MyRiga & "30"
          Else
            'non cassa
            '31 pagamento anticipato
            MyRiga = MyRiga & "31"
          End If
        Case "R", "E"
          '74 pagamento elettronico
          MyRiga = MyRiga & "74"
        Case "I"
          '15E conto rapporto interbancario
          MyRiga = MyRiga & "15E"
        Case "G", "O"
          MyRiga = MyRiga & "10"
        Case "D", "T", "M"
          '42 pagamento per giroconto nel registro contabile del fornitore
          MyRiga = MyRiga & "42"
        Case "A"
          '20 pagamento per assegno
          MyRiga = MyRiga & "20"
      End Select
      MyRiga = MyRiga & SepRec

      MyStreamWriter.WriteLine(MyRiga)

      '' FTX per contributo ambientale
      If Not NoteTestataFatturaVendita Is Nothing AndAlso NoteTestataFatturaVendita.Count > 0 Then
        For Each notaTestata As FunzioniCommenti.Nota In NoteTestataFatturaVendita
          ' The match is a case-sensitive substring search on the trimmed note text; Exit For
          ' means only the first matching note is written.
          If (notaTestata.pa & "").Trim.ToString.IndexOf("CONTRIBUTO AMBIENTALE CONAI ASSOLTO") <> -1 Then
            righe_In_Ditta += 1
            MyRiga = "FTX" & SepCampo
            MyRiga = MyRiga & "AAI" & SepCampo
            MyRiga = MyRiga & "1" & SepCampo & SepCampo
            ' The note text is passed through ValidateString twice, first with the Listino match
            ' type and then with Note.
            MyRiga = MyRiga & Utility.ValidateString(Utility.ValidateString((notaTestata.pa & "").Trim, TelnoVan.TelnoVan.MatchType.Listino), TelnoVan.TelnoVan.MatchType.Note) & SepRec

            MyStreamWriter.WriteLine(MyRiga)
            Exit For
          End If
        Next
      End If

      '' NAD fornitore
      righe_In_Ditta += 1
      MyRiga = "NAD" & SepCampo
      ' The three '+' leave two empty elements between the SU qualifier and the company name.
      MyRiga = MyRiga & "SU" & SepCampo & SepCampo & SepCampo
      MyRiga = MyRiga & Utility.ValidateString(ObjAzienda.Descrizione, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
      MyRiga = MyRiga & Utility.ValidateString(ObjAzienda.Indirizzo.Trim, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
      MyRiga = MyRiga & Utility.ValidateString(ObjAzienda.Citta, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
      MyRiga = MyRiga & ObjAzienda.Provincia & SepCampo
      MyRiga = MyRiga & ObjAzienda.Cap & SepCampo
      ' The country code is turned into PREFISSONAZIONE2 from an_nazioni, and every returned row
      ' is appended. With a non-positive code or no matching row, the country element stays empty.
      If ObjAzienda.Nazione > 0 Then
        sTemp = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = '" & ObjAzienda.Nazione.ToString & "'"
        cmd = New OdbcCommand(sTemp, DBDataRead)
        da = New OdbcDataAdapter(cmd)
        dtb = New DataTable
        da.Fill(dtb)
        For Each row As DataRow In dtb.Rows
          MyRiga = MyRiga & row("PREFISSONAZIONE2").trim
        Next
      End If
      MyRiga = MyRiga & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      ' Each supplier reference (VAT number, fiscal code, REA, register and share capital) gets
      ' its own RFF only when its value is non-blank, and each one adds to the segment count.
      If (ObjAzienda.PartitaIva & "").Trim <> "" Then
        righe_In_Ditta += 1
        MyRiga = "RFF" & SepCampo
        MyRiga = MyRiga & "VA" & SepSottoCampo
        MyRiga = MyRiga & ObjAzienda.PartitaIva & SepRec
        MyStreamWriter.WriteLine(MyRiga)
      End If

      If (ObjAzienda.CodiceFiscale & "").Trim <> "" Then
        righe_In_Ditta += 1
        MyRiga = "RFF" & SepCampo
        MyRiga = MyRiga & "FC" & SepSottoCampo
        MyRiga = MyRiga & ObjAzienda.CodiceFiscale & SepRec
        MyStreamWriter.WriteLine(MyRiga)
      End If

      If (DatiAzienda.Rea & "").Trim <> "" Then
        righe_In_Ditta += 1
        MyRiga = "RFF" & SepCampo
        MyRiga = MyRiga & "AHO" & SepSottoCampo
        MyRiga = MyRiga & (DatiAzienda.Rea & "").Trim & SepRec
        MyStreamWriter.WriteLine(MyRiga)
      End If

      If (DatiAzienda.RegistroImp & "").Trim <> "" Then
        righe_In_Ditta += 1
        MyRiga = "RFF" & SepCampo
        MyRiga = MyRiga & "TRB" & SepSottoCampo
        MyRiga = MyRiga & (DatiAzienda.RegistroImp & "").Trim & SepRec
        MyStreamWriter.WriteLine(MyRiga)
      End If

      If (DatiAzienda.CapSociale & "").Trim <> "" Then
        righe_In_Ditta += 1
        MyRiga = "RFF" & SepCampo
        MyRiga = MyRiga & "ALV" & SepSottoCampo
        MyRiga = MyRiga & (DatiAzienda.CapSociale & "").Trim & SepRec
        MyStreamWriter.WriteLine(MyRiga)
      End If

      '' NAD acquirente
      righe_In_Ditta += 1
      MyRiga = "NAD" & SepCampo
      MyRiga = MyRiga & "BY" & SepCampo
      ' Buyer data come from the first entry of Indirizzi of the original holder, so that entity
      ' must have at least one address loaded.
      MyIndirizzoCliente = MyIntestatatarioOriginale.Indirizzi(0)
      ' The GLN goes in the party-id element only for an existing address (Codice > 0) with a
      ' non-blank GLN. Otherwise the element is left empty, but its separator is kept so later
      ' positions stay fixed.
      If MyIndirizzoCliente.Codice > 0 AndAlso (MyIndirizzoCliente.CodiceGLN & "").Trim <> "" Then
        MyRiga = MyRiga & (MyIndirizzoCliente.CodiceGLN & "").Trim & SepCampo
      Else
        MyRiga = MyRiga & SepCampo
      End If
      MyRiga = MyRiga & SepCampo
      MyRiga = MyRiga & Utility.ValidateString(MyIntestatatarioOriginale.RagioneSociale, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
      ' Street and house number are joined with a space and trimmed, so a missing number leaves no
      ' trailing blank.
      MyRiga = MyRiga & Utility.ValidateString((MyIndirizzoCliente.Via & " " & MyIndirizzoCliente.Civico).Trim, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
      MyRiga = MyRiga & Utility.ValidateString(MyIndirizzoCliente.Localita, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
      MyRiga = MyRiga & MyIndirizzoCliente.Provincia & SepCampo
      MyRiga = MyRiga & MyIndirizzoCliente.CAP & SepCampo
      If MyIndirizzoCliente.Nazione > 0 Then
        sTemp = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = '" & MyIndirizzoCliente.Nazione.ToString & "'"
        cmd = New OdbcCommand(sTemp, DBDataRead)
        da = New OdbcDataAdapter(cmd)
        dtb = New DataTable
        da.Fill(dtb)
        For Each row As DataRow In dtb.Rows
          MyRiga = MyRiga & row("PREFISSONAZIONE2").trim
        Next
      End If
      MyRiga = MyRiga & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      ' The VAT RFF follows the buyer NAD and is written again after the invoicee NAD, because
      ' both parties are built from the same holder.
      If (MyIntestatatarioOriginale.PartitaIVA & "").Trim <> "" Then
        righe_In_Ditta += 1
        MyRiga = "RFF" & SepCampo
        MyRiga = MyRiga & "VA" & SepSottoCampo
        MyRiga = MyRiga & MyIntestatatarioOriginale.PartitaIVA & SepRec
        MyStreamWriter.WriteLine(MyRiga)
      End If

      '' NAD intestatario fattura
      righe_In_Ditta += 1
      MyRiga = "NAD" & SepCampo
      MyRiga = MyRiga & "IV" & SepCampo
      ' The invoicee NAD repeats the buyer's data under qualifier IV, reading the same holder and
      ' the same first address.
      MyIndirizzoCliente = MyIntestatatarioOriginale.Indirizzi(0)
      If MyIndirizzoCliente.Codice > 0 AndAlso (MyIndirizzoCliente.CodiceGLN & "").Trim <> "" Then
        MyRiga = MyRiga & (MyIndirizzoCliente.CodiceGLN & "").Trim & SepCampo
      Else
        MyRiga = MyRiga & SepCampo
      End If
      MyRiga = MyRiga & SepCampo
      MyRiga = MyRiga & Utility.ValidateString(MyIntestatatarioOriginale.RagioneSociale, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
      MyRiga = MyRiga & Utility.ValidateString((MyIndirizzoCliente.Via & " " & MyIndirizzoCliente.Civico).Trim, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
      MyRiga = MyRiga & Utility.ValidateString(MyIndirizzoCliente.Localita, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
      MyRiga = MyRiga & MyIndirizzoCliente.Provincia & SepCampo
      MyRiga = MyRiga & MyIndirizzoCliente.CAP & SepCampo
      If MyIndirizzoCliente.Nazione > 0 Then
        sTemp = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = '" & MyIndirizzoCliente.Nazione.ToString & "'"
        cmd = New OdbcCommand(sTemp, DBDataRead)
        da = New OdbcDataAdapter(cmd)
        dtb = New DataTable
        da.Fill(dtb)
        For Each row As DataRow In dtb.Rows
          MyRiga = MyRiga & row("PREFISSONAZIONE2").trim
        Next
      End If
      MyRiga = MyRiga & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      If (MyIntestatatarioOriginale.PartitaIVA & "").Trim <> "" Then
        righe_In_Ditta += 1
        MyRiga = "RFF" & SepCampo
        MyRiga = MyRiga & "VA" & SepSottoCampo
        MyRiga = MyRiga & MyIntestatatarioOriginale.PartitaIVA & SepRec
        MyStreamWriter.WriteLine(MyRiga)
      End If

      '' BANCA PER RIMESSA DIRETTA
      '' Se è definito il codice banca nella fattura
      banca = MyFunzioniAnagrafiche.RecuperaBanca(DBDataRead, MyTestataFatturaVendita.BancaCliente)
      ' Bank resolution order: first the bank on the invoice header. Only if that is not found,
      ' the bank in the billing client's financial attributes, used when those attributes exist
      ' (Codice > 0) and name a bank.
      If (banca.Codice & "").Trim = "" Then
        '' Altrimenti prendo il codice banca pagamento dall' anagrafica cliente
        If MyClienteFatturaz.AttributiFinanziari.Codice > 0 AndAlso MyClienteFatturaz.AttributiFinanziari.Banca <> "" Then
          banca = MyFunzioniAnagrafiche.RecuperaBanca(DBDataRead, MyClienteFatturaz.AttributiFinanziari.Banca)
          ' indbanca becomes True only when the fallback lookup actually returned a bank.
          If (banca.Codice & "").Trim <> "" Then indbanca = True
        End If
      Else
        indbanca = True
      End If
      ' The bank party carries only its description; the qualifier and identifier elements are
      ' left empty.
      If indbanca Then
        '' NAD parte
        righe_In_Ditta += 1
        MyRiga = "NAD" & SepCampo
        MyRiga = MyRiga & "BF" & SepCampo

        '' qualificatore
        MyRiga = MyRiga & SepCampo

        '' identificatore parte
        MyRiga = MyRiga & SepCampo

        '' nome della parte codice interno del destinatario
        MyRiga = MyRiga & Utility.ValidateString(banca.Descrizione, TelnoVan.TelnoVan.MatchType.Note) & SepRec

        MyStreamWriter.WriteLine(MyRiga)
      End If

      '' CUX valuta
      righe_In_Ditta += 1
      MyRiga = "CUX" & SepCampo
      MyRiga = MyRiga & "2" & SepSottoCampo
      ' Both branches put the company currency in the first composite, since in the Else case
      ' Valuta already equals it.
      If MyTestataFatturaVendita.Valuta <> Login.ValutaAzienda Then
        MyRiga = MyRiga & Login.ValutaAzienda & SepSottoCampo
      Else
        MyRiga = MyRiga & MyTestataFatturaVendita.Valuta & SepSottoCampo
      End If
      MyRiga = MyRiga & "4"
      ' When the invoice currency differs, a second composite with the invoice currency and the
      ' rate (six decimals) is added, and an RFF 134 with the invoice date follows. Example:
      ' company EUR and invoice USD give CUX+2:EUR:4+3:USD+rate'.
      If MyTestataFatturaVendita.Valuta <> Login.ValutaAzienda Then
        MyRiga = MyRiga & SepCampo & "3" & SepSottoCampo
        MyRiga = MyRiga & MyTestataFatturaVendita.Valuta & SepCampo
        MyRiga = MyRiga & MyTestataFatturaVendita.Cambio.ToString("N6", FormatoDecimali) & SepRec
      Else
        MyRiga = MyRiga & SepRec
      End If
      MyStreamWriter.WriteLine(MyRiga)

      If MyTestataFatturaVendita.Valuta <> Login.ValutaAzienda Then
        righe_In_Ditta += 1
        MyRiga = "RFF" & SepCampo
        MyRiga = MyRiga & "134" & SepSottoCampo
        MyRiga = MyRiga & MyTestataFatturaVendita.DataFattura & SepSottoCampo
        MyRiga = MyRiga & "102" & SepRec
        MyStreamWriter.WriteLine(MyRiga)
      End If

      '' effetti
      VencimentiFattura = MyFunzioniFattureVendita.RecuperaListaScadenzeFattura(DBDataRead, MyTestataFatturaVendita.Chiave)
      ' At least one due date is required; if there are none, the run aborts with at_mancascad and
      ' sets DocConErrore.
      If Not VencimentiFattura Is Nothing AndAlso VencimentiFattura.Count > 0 Then
        ' A single due date is tagged PAT 10E, while several due dates are each tagged PAT 21.
        ' Each PAT is followed by its date (DTM 13) and amount (MOA 262), giving three segments
        ' per due date.
        If VencimentiFattura.Count = 1 Then
          Dim Scadenza As FunzioniFattureVendita.ScadenzaFatturaVendita = VencimentiFattura(0)

          righe_In_Ditta += 1
          MyRiga = "PAT" & SepCampo
          '' codice qualificatore condizioni di pagamento
          MyRiga = MyRiga & "10E" & SepCampo
          '' identificazione del tipo di codice
          MyRiga = MyRiga & "ZZZ" & SepCampo
          '' condizione pagamento
          MyRiga = MyRiga & "66" & SepRec
          MyStreamWriter.WriteLine(MyRiga)

          righe_In_Ditta += 1
          MyRiga = "DTM" & SepCampo
          MyRiga = MyRiga & "13" & SepSottoCampo
          MyRiga = MyRiga & Scadenza.DataScadenza & SepSottoCampo
          '' decodifica formato data ccaa/mm/gg
          MyRiga = MyRiga & "102" & SepRec
          MyStreamWriter.WriteLine(MyRiga)

          righe_In_Ditta += 1
          MyRiga = "MOA" & SepCampo
          '' importo a scadenza
          MyRiga = MyRiga & "262" & SepSottoCampo
          ' Amounts here use the "N" format with FormatoDecimali, while document totals further
          ' down use "N2".
          MyRiga = MyRiga & Scadenza.Importo.ToString("N", FormatoDecimali) & SepRec
          MyStreamWriter.WriteLine(MyRiga)
        Else
          For Each Scadenza As FunzioniFattureVendita.ScadenzaFatturaVendita In VencimentiFattura
            righe_In_Ditta += 1
            MyRiga = "PAT" & SepCampo
            MyRiga = MyRiga & "21" & SepCampo
            '' identificazione del tipo di codice
            MyRiga = MyRiga & "ZZZ" & SepCampo
            MyRiga = MyRiga & "66" & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            righe_In_Ditta += 1
            MyRiga = "DTM" & SepCampo
            MyRiga = MyRiga & "13" & SepSottoCampo
            MyRiga = MyRiga & Scadenza.DataScadenza & SepSottoCampo
            '' decodifica formato data ccaa/mm/gg
            MyRiga = MyRiga & "102" & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            righe_In_Ditta += 1
            MyRiga = "MOA" & SepCampo
            MyRiga = MyRiga & "262" & SepSottoCampo
            MyRiga = MyRiga & Scadenza.Importo.ToString("N", FormatoDecimali) & SepRec
            MyStreamWriter.WriteLine(MyRiga)
          Next
        End If
      Else
        msgErrore = "at_mancascad"
        DocConErrore = MyTestataFatturaVendita.NumeroFattura
        Throw New Exception(msgErrore)
      End If

      '' righe fattura
      If Not RigheFatturaVendita Is Nothing AndAlso RigheFatturaVendita.Count > 0 Then
        For Each rigaDocVend As FunzioniFattureVendita.RigaFattura In RigheFatturaVendita
          ' Only lines of type ProdottoNonForzato are written; every other line type is skipped
          ' and adds neither segments nor anything to totOmaggi.
          If rigaDocVend.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoNonForzato Then
            totOmaggi += rigaDocVend.VaTot

            righe_In_Ditta += 1
            MyRiga = "LIN" & SepCampo
            ' The two '+' leave one empty element between the line number (Ordinamento) and the
            ' item code.
            MyRiga = MyRiga & rigaDocVend.Ordinamento & SepCampo & SepCampo
            ' The item code is the trimmed product code with the digit returned by
            ' CalcolaEan13_checkDigit appended, qualified EN.
            MyRiga = MyRiga & (rigaDocVend.Prodotto & "").Trim & MyFunzioniProdotti.CalcolaEan13_checkDigit((rigaDocVend.Prodotto & "").Trim) & SepSottoCampo
            '' qualifica codice  EAN
            MyRiga = MyRiga & "EN" & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            righe_In_Ditta += 1
            MyRiga = "IMD" & SepCampo
            MyRiga = MyRiga & "F" & SepCampo
            MyRiga = MyRiga & "GEN" & SepCampo
            MyRiga = MyRiga & "CU" & SepSottoCampo

            MyRiga = MyRiga & SepSottoCampo

            MyRiga = MyRiga & "9" & SepSottoCampo

            ' '+' and ':' in the description are prefixed with '?', the EDIFACT release character,
            ' so they are read as text rather than as separators.
            Dim MyDescrProdotto As String = Utility.ValidateString((rigaDocVend.DescrizioneProdotto & "").Trim.Replace("+", "?+").Replace(":", "?:"), TelnoVan.TelnoVan.MatchType.Note)
            ' The cut to 70 characters happens after escaping, so it can fall between a '?' and
            ' the character it escapes.
            If MyDescrProdotto.ToString.Length > 70 Then
              MyDescrProdotto = MyDescrProdotto.Substring(0, 70)
            End If

            ' Drops a dangling '?' left by the cut. Example: if the 70th character is the '?' of
            ' an escaped '+', keeping it would escape the segment terminator.
            If (MyDescrProdotto & "").Trim.EndsWith("?") Then
              MyDescrProdotto = (MyDescrProdotto & "").Trim.TrimEnd("?"c)
            End If

            MyRiga = MyRiga & MyDescrProdotto

            MyRiga = MyRiga & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            righe_In_Ditta += 1
            ' QTY 46 and QTY 47 both carry the same line quantity with unit PCE.
            MyRiga = "QTY" & SepCampo
            MyRiga = MyRiga & "46" & SepSottoCampo
            MyRiga = MyRiga & rigaDocVend.Quantita.ToString("N", FormatoDecimali) & SepSottoCampo
            MyRiga = MyRiga & "PCE" & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            righe_In_Ditta += 1
            MyRiga = "QTY" & SepCampo
            MyRiga = MyRiga & "47" & SepSottoCampo
            MyRiga = MyRiga & rigaDocVend.Quantita.ToString("N", FormatoDecimali) & SepSottoCampo
            MyRiga = MyRiga & "PCE" & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            'Memorizzo in quanti colli è confezionato il prodotto.
            RighePackingList = MyFunzioniPackingList.RecuperaRighePackingListDaKDDT(DBDataRead, rigaDocVend.ChiaveDDT, (rigaDocVend.Prodotto & "").Trim)
            ' Packing rows are fetched for each line by DDT key and product code; when there are
            ' no rows, no QTY 59 is written.
            If Not RighePackingList Is Nothing AndAlso RighePackingList.Count > 0 Then
              Dim QtaColliTotRiga As Integer = 0

              For Each rigaPacking In RighePackingList
                ' Each packing row covers a range of package numbers, inclusive at both ends.
                ' Example: ranges 1-2, 3-3 and 4-6 give 2 + 1 + 3 = 6 packages.
                QtaColliTotRiga += rigaPacking.NumImballoA - rigaPacking.NumImballoDa + 1
              Next

              righe_In_Ditta += 1
              MyRiga = "QTY" & SepCampo
              MyRiga = MyRiga & "59" & SepSottoCampo
              ' Quantity per package, rounded up. Example: a quantity of 20 over 6 packages is
              ' 3.33, written as 4.
              MyRiga = MyRiga & Math.Ceiling(rigaDocVend.Quantita / QtaColliTotRiga).ToString("N", FormatoDecimali) & SepSottoCampo
              MyRiga = MyRiga & "PCE" & SepRec
              MyStreamWriter.WriteLine(MyRiga)
            End If

            '' FTX riga omaggio
            If rigaDocVend.Omaggio = True Then
              ' Gift lines get an extra FTX after the quantities and before the line amount.
              righe_In_Ditta += 1
              MyRiga = "FTX" & SepCampo
              MyRiga = MyRiga & "LIN" & SepCampo
              MyRiga = MyRiga & "1" & SepCampo
              '' codice appliazione
              MyRiga = MyRiga & "L03" & SepSottoCampo

              MyRiga = MyRiga & "XIN" & SepCampo
              ''testo multimediale libero
              Dim MyDescrOmaggio As String = Utility.ValidateString("O M A G G I O " & (rigaDocVend.DescrizioneProdotto & "").Trim.Replace("+", "?+").Replace(":", "?:"), TelnoVan.TelnoVan.MatchType.Note)
              ' The gift text is cut to 350 characters when longer, or right-padded with spaces to
              ' exactly 350 when shorter.
              If MyDescrOmaggio.ToString.Length > 350 Then
                MyDescrOmaggio = MyDescrOmaggio.Substring(0, 350)
              Else
                MyDescrOmaggio = (MyDescrOmaggio & "").Trim.ToString.PadRight(350, " "c)
              End If

              ' When the text ends in '?', it is trimmed, which also drops the padding, so in that
              ' case the field ends up shorter than 350.
              If (MyDescrOmaggio & "").Trim.EndsWith("?") Then
                MyDescrOmaggio = (MyDescrOmaggio & "").Trim.TrimEnd("?"c)
              End If

              MyRiga = MyRiga & MyDescrOmaggio
              MyRiga = MyRiga & SepRec
              MyStreamWriter.WriteLine(MyRiga)
            End If

            righe_In_Ditta += 1
            ' The line amount VaTot is followed by the invoice currency.
            MyRiga = "MOA" & SepCampo
            MyRiga = MyRiga & "203" & SepSottoCampo
            MyRiga = MyRiga & rigaDocVend.VaTot.ToString("N", FormatoDecimali) & SepSottoCampo
            MyRiga = MyRiga & MyTestataFatturaVendita.Valuta & SepSottoCampo
            MyRiga = MyRiga & "4" & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            righe_In_Ditta += 1
            MyRiga = "PRI" & SepCampo
            MyRiga = MyRiga & "AAA" & SepSottoCampo
            ' Net unit price from CalcolaPrezzoNettoRigaFatVen for the line key, with six
            ' decimals; the three empty components keep PCE in the same position as in PRI AAB.
            MyRiga = MyRiga & MyFunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(DBDataRead, rigaDocVend.Chiave).ToString("N6", FormatoDecimali) & SepSottoCampo
            MyRiga = MyRiga & SepSottoCampo
            MyRiga = MyRiga & SepSottoCampo
            MyRiga = MyRiga & SepSottoCampo
            MyRiga = MyRiga & "PCE" & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            righe_In_Ditta += 1
            MyRiga = "PRI" & SepCampo
            MyRiga = MyRiga & "AAB" & SepSottoCampo
            ' The gross price is the line's own Prezzo, unlike AAA above, which is recalculated
            ' from the line key.
            MyRiga = MyRiga & rigaDocVend.Prezzo.ToString("N6", FormatoDecimali) & SepSottoCampo
            MyRiga = MyRiga & SepSottoCampo
            MyRiga = MyRiga & SepSottoCampo
            MyRiga = MyRiga & SepSottoCampo
            MyRiga = MyRiga & "PCE" & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            ' Runs for every written line, but ElencoOrdini makes each order reference appear
            ' once, under the first line written.
            If Not NoteTestataFatturaVendita Is Nothing AndAlso NoteTestataFatturaVendita.Count > 0 Then
              For Each notaTestata As FunzioniCommenti.Nota In NoteTestataFatturaVendita
                ' Only notes that begin with *IAS* and contain the order-reference text are
                ' parsed; the order number is read as 11 characters at offset 34 of the trimmed
                ' note.
                If (notaTestata.pa & "").Trim.ToString.StartsWith("*IAS*") AndAlso (notaTestata.pa & "").Trim.ToString.IndexOf("RIFERIMENTO VOSTRO ORDINE") <> -1 Then
                  'estrarre il numero di ordine e data ordine.
                  Dim strnumord As String = (notaTestata.pa & "").Trim.ToString.Substring(34, 11)
                  ' The date is read as eight characters at offset 49, expected in dd/MM/yy form.
                  Dim datord As String = (notaTestata.pa & "").Trim.ToString.Substring(49, 8)
                  ' Rearranged to century plus yyMMdd, with the century taken from the current
                  ' year. Example: 15/03/24 in a year of the 2000s becomes 20240315.
                  datord = DateTime.Now.Year.ToString.Substring(0, 2) & (datord & "").Trim.Substring(6, 2) & (datord & "").Trim.Substring(3, 2) & (datord & "").Trim.Substring(0, 2)

                  If Not ElencoOrdini.Contains(strnumord) Then
                    '' RFF riferimento Ordine Cliente

                    righe_In_Ditta += 1
                    MyRiga = "RFF" & SepCampo
                    MyRiga = MyRiga & "CO" & SepSottoCampo

                    MyRiga = MyRiga & strnumord.Trim & SepRec
                    MyStreamWriter.WriteLine(MyRiga)

                    righe_In_Ditta += 1
                    MyRiga = "DTM" & SepCampo
                    MyRiga = MyRiga & "171" & SepSottoCampo
                    MyRiga = MyRiga & datord & SepSottoCampo
                    '' decodifica formato data ccaa/mm/gg
                    MyRiga = MyRiga & "102" & SepRec
                    MyStreamWriter.WriteLine(MyRiga)

                    ElencoOrdini.Add(strnumord)
                  End If
                End If
              Next
            End If


            '' ordine
            If rigaDocVend.ChiaveOrdine > 0 Then
              ' The order header is fetched for every line with an order key, even when it is
              ' already referenced; a missing order aborts the run.
              MyTestataOrdineVendita = MyFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBDataRead, rigaDocVend.ChiaveOrdine)
              If Not MyTestataOrdineVendita.Chiave > 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & rigaDocVend.ChiaveOrdine)
              ' lstOrd holds order keys, so RFF VN with the order number and DTM 171 with its date
              ' appear once per order.
              If Not lstOrd.Contains(MyTestataOrdineVendita.Chiave) Then
                righe_In_Ditta += 1
                MyRiga = "RFF" & SepCampo
                MyRiga = MyRiga & "VN" & SepSottoCampo

                MyRiga = MyRiga & MyTestataOrdineVendita.NumeroOrdine.Trim & SepRec
                MyStreamWriter.WriteLine(MyRiga)

                righe_In_Ditta += 1
                MyRiga = "DTM" & SepCampo
                MyRiga = MyRiga & "171" & SepSottoCampo
                MyRiga = MyRiga & MyTestataOrdineVendita.DataOrdine & SepSottoCampo
                '' decodifica formato data ccaa/mm/gg
                MyRiga = MyRiga & "102" & SepRec
                MyStreamWriter.WriteLine(MyRiga)

                lstOrd.Add(MyTestataOrdineVendita.Chiave)
              End If
            End If

            '' DDT
            If rigaDocVend.ChiaveDDT > 0 Then

              ' hsTestateDDT is checked before the database; a DDT key that resolves to nothing
              ' aborts the run.
              If Not hsTestateDDT.ContainsKey(rigaDocVend.ChiaveDDT) Then
                MyTestataDDTVendita = MyFunzioniDDTVendita.RecuperaTestataDDTVendita(DBDataRead, rigaDocVend.ChiaveDDT)
                If Not MyTestataDDTVendita.Chiave > 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & rigaDocVend.ChiaveDDT)
              Else
                MyTestataDDTVendita = hsTestateDDT(rigaDocVend.ChiaveDDT)
              End If

              ' lstDDT removes duplicates by DDT key in the same way: RFF AAK with the DDT number
              ' and DTM 171 with its date, once per DDT.
              If Not lstDDT.Contains(MyTestataDDTVendita.Chiave) Then
                righe_In_Ditta += 1
                MyRiga = "RFF" & SepCampo
                MyRiga = MyRiga & "AAK" & SepSottoCampo
                MyRiga = MyRiga & MyTestataDDTVendita.NumeroDDT.Trim & SepRec
                MyStreamWriter.WriteLine(MyRiga)

                righe_In_Ditta += 1
                MyRiga = "DTM" & SepCampo
                MyRiga = MyRiga & "171" & SepSottoCampo
                MyRiga = MyRiga & MyTestataDDTVendita.DataDDT & SepSottoCampo
                MyRiga = MyRiga & "102" & SepRec
                MyStreamWriter.WriteLine(MyRiga)

                lstDDT.Add(MyTestataDDTVendita.Chiave)
              End If
            End If

            'QUI LE NOTE (FTX) riga con il riferimento alla fattura
            If MyCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
              ' Only for credit notes, each line note starting with "Riferimento fattura" yields
              ' an RFF IV and a DTM 171. Nothing removes duplicates here, so a reference repeated
              ' on several lines is written each time.
              If Not rigaDocVend.ListaNote Is Nothing AndAlso rigaDocVend.ListaNote.Count > 0 Then
                For Each emennota As FunzioniCommenti.Nota In rigaDocVend.ListaNote
                  If (emennota.pa & "").Trim.ToString.StartsWith("Riferimento fattura") Then
                    'estrarre il numero e la data della fattura.
                    Dim numfatt As String = (emennota.pa & "").Trim.ToString.Substring(23, 10)
                    ' The date is read at offset 37 (the number at offset 23) and goes through the
                    ' same dd/MM/yy to century-prefixed conversion as the order reference.
                    Dim datfatt As String = (emennota.pa & "").Trim.ToString.Substring(37, 8)
                    'gg/MM/AA diventa CCAAMMgg con le prime due cifre dell'anno corrente davanti
                    datfatt = DateTime.Now.Year.ToString.Substring(0, 2) & (datfatt & "").Trim.Substring(6, 2) & (datfatt & "").Trim.Substring(3, 2) & (datfatt & "").Trim.Substring(0, 2)

                    righe_In_Ditta += 1
                    MyRiga = "RFF" & SepCampo
                    MyRiga = MyRiga & "IV" & SepSottoCampo

                    MyRiga = MyRiga & numfatt.Trim & SepRec
                    MyStreamWriter.WriteLine(MyRiga)

                    righe_In_Ditta += 1
                    MyRiga = "DTM" & SepCampo
                    MyRiga = MyRiga & "171" & SepSottoCampo
                    MyRiga = MyRiga & datfatt & SepSottoCampo
                    '' decodifica formato data ccaa/mm/gg
                    MyRiga = MyRiga & "102" & SepRec
                    MyStreamWriter.WriteLine(MyRiga)
                  End If
                Next
              End If
            End If
            'Fine NOTE

            '' IVA (TAX)
            righe_In_Ditta += 1
            MyRiga = "TAX" & SepCampo
            MyRiga = MyRiga & "7" & SepCampo
            MyRiga = MyRiga & "VAT" & SepSottoCampo
            MyRiga = MyRiga & SepSottoCampo
            MyRiga = MyRiga & "XIN" & SepCampo
            MyRiga = MyRiga & SepCampo & SepCampo
            MyRiga = MyRiga & SepSottoCampo
            MyRiga = MyRiga & SepSottoCampo
            MyRiga = MyRiga & SepSottoCampo
            ' The rate is looked up by the trimmed CodiceIva of the line.
            MyAliquota = IvaFattura((rigaDocVend.CodiceIva & "").Trim)
            ' The rate is truncated, not rounded: 22.5 is written as 22.
            MyRiga = MyRiga & Math.Truncate(MyAliquota.Aliquota) & SepCampo
            ' The order of the checks matters: natura N4 gives Z even with a zero rate, any other
            ' zero rate gives E, and everything else gives S.
            If (MyAliquota.CodNatura & "").Trim = "N4" Then
              MyRiga = MyRiga & "Z"
            ElseIf MyAliquota.Aliquota = 0 Then
              MyRiga = MyRiga & "E"
            Else
              MyRiga = MyRiga & "S"
            End If
            MyRiga = MyRiga & SepRec
            MyStreamWriter.WriteLine(MyRiga)

            '' Se la fattura ha indirizzo di spedizione
            If MyTestataFatturaVendita.IndirizzoClieSped > 0 Then
              ' The shipping address is fetched for every line with a shipping address key, but
              ' the NAD DP is written only while indspediz is still True.
              MyIndirizzoCliente = MyFunzioniElementi.PrelevaAnagraficaIndirizzo(DBDataRead, MyTestataFatturaVendita.IndirizzoClieSped)

              '' se in anagrafica ha l'indirizzo pwe oppure quello standard (il 31/10/2018 è stato deciso il non invio dell'indirizzo STD in quanto quello che risulta essere l'indirizzo utilizzato x la spedizione)
              If MyIndirizzoCliente.Codice > 0 Then
                If indspediz Then
                  ' NAD parte
                  righe_In_Ditta += 1
                  MyRiga = "NAD" & SepCampo
                  ' Unlike the buyer NAD, the GLN and the literal 9 sit as components of one
                  ' composite (GLN::9), followed by one empty element before the name.
                  MyRiga = MyRiga & "DP" & SepCampo

                  '' identificatore parte = gln
                  If MyIndirizzoCliente.Codice > 0 AndAlso (MyIndirizzoCliente.CodiceGLN & "").Trim <> "" Then
                    MyRiga = MyRiga & (MyIndirizzoCliente.CodiceGLN & "").Trim & SepSottoCampo
                  Else
                    MyRiga = MyRiga & SepSottoCampo
                  End If

                  '' qualificatore identificatore parte
                  MyRiga = MyRiga & SepSottoCampo

                  '' codice interno del destinatario
                  MyRiga = MyRiga & "9" & SepCampo & SepCampo

                  '' destinatario merce
                  MyRiga = MyRiga & Utility.ValidateString(MyIndirizzoCliente.Descrizione, TelnoVan.TelnoVan.MatchType.Note) & SepCampo

                  '' indirizzo
                  MyRiga = MyRiga & Utility.ValidateString(MyIndirizzoCliente.Via, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
                  '' localita
                  MyRiga = MyRiga & Utility.ValidateString(MyIndirizzoCliente.Localita, TelnoVan.TelnoVan.MatchType.Note) & SepCampo
                  '' PROVINCIA DEST MERCE
                  MyRiga = MyRiga & MyIndirizzoCliente.Provincia & SepCampo

                  '' cap dest merce
                  MyRiga = MyRiga & MyIndirizzoCliente.CAP & SepCampo
                  If MyIndirizzoCliente.Nazione > 0 Then
                    sTemp = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = '" & MyIndirizzoCliente.Nazione.ToString & "'"
                    cmd = New OdbcCommand(sTemp, DBDataRead)
                    da = New OdbcDataAdapter(cmd)
                    dtb = New DataTable
                    da.Fill(dtb)
                    For Each row As DataRow In dtb.Rows
                      MyRiga = MyRiga & row("PREFISSONAZIONE2").trim
                    Next
                  End If
                  MyRiga = MyRiga & SepRec
                  MyStreamWriter.WriteLine(MyRiga)

                  ' Cleared so that later lines skip the delivery party.
                  indspediz = False
                End If
              End If
            End If

          End If
        Next
      End If

      '' UNS control total
      righe_In_Ditta += 1
      ' Separates the last line from the summary; everything written after it is totals and tax
      ' data.
      MyRiga = "UNS" & SepCampo & "S" & SepRec

      MyStreamWriter.WriteLine(MyRiga)

      '' MOA totale documento
      righe_In_Ditta += 1
      MyRiga = "MOA" & SepCampo
      MyRiga = MyRiga & "9" & SepSottoCampo
      ' Document total = Totale + TotaleImposte - vaScontoPag, formatted N2. Example: 1000 + 220 -
      ' 20 gives 1200.00; MOA 86 below writes the same figure.
      MyRiga = MyRiga & (MyTestataFatturaVendita.Totale + MyTestataFatturaVendita.TotaleImposte - MyTestataFatturaVendita.vaScontoPag).ToString("N2", FormatoDecimali) & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      righe_In_Ditta += 1
      MyRiga = "MOA" & SepCampo
      MyRiga = MyRiga & "66" & SepSottoCampo
      ' The sum of VaTot over all written lines, collected in the loop.
      MyRiga = MyRiga & totOmaggi.ToString("N2", FormatoDecimali) & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      '' MOA totale documento
      righe_In_Ditta += 1
      MyRiga = "MOA" & SepCampo
      MyRiga = MyRiga & "86" & SepSottoCampo
      MyRiga = MyRiga & (MyTestataFatturaVendita.Totale + MyTestataFatturaVendita.TotaleImposte - MyTestataFatturaVendita.vaScontoPag).ToString("N2", FormatoDecimali) & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      '' MOA totale mdoc solo imponibile
      righe_In_Ditta += 1
      MyRiga = "MOA" & SepCampo
      MyRiga = MyRiga & "79" & SepSottoCampo
      ' The taxable total is written with the "N" format in both MOA 79 and MOA 125.
      MyRiga = MyRiga & MyTestataFatturaVendita.Totale.ToString("N", FormatoDecimali) & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      righe_In_Ditta += 1
      MyRiga = "MOA" & SepCampo
      MyRiga = MyRiga & "125" & SepSottoCampo
      MyRiga = MyRiga & MyTestataFatturaVendita.Totale.ToString("N", FormatoDecimali) & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      righe_In_Ditta += 1
      MyRiga = "MOA" & SepCampo
      MyRiga = MyRiga & "176" & SepSottoCampo

      ' Total taxes are written with two decimals, unlike the taxable total above.
      MyRiga = MyRiga & MyTestataFatturaVendita.TotaleImposte.ToString("N2", FormatoDecimali) & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      ' One row per tax code on the invoice, read from dt_fatven_coim, skipping rows with a blank
      ' CODIVA or a non-blank STATO.
      sTemp = "select CODIVA,IMPOSTA,IMPORTO from dt_fatven_coim WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=" & MyTestataFatturaVendita.Chiave
      sTemp += " AND CODIVA<>'' "
      cmd = New OdbcCommand(sTemp, DBDataRead)
      cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
      da = New OdbcDataAdapter(cmd)
      dtb = New DataTable
      da.Fill(dtb)
      ' Each row adds three segments: TAX with rate and category by the same rules as the lines,
      ' MOA 124 with IMPOSTA, and MOA 125 with IMPORTO.
      For Each row As DataRow In dtb.Rows
        Dim natura As String = ""
        Dim cod_imposta_ClieForn As String = ""

        ' Here the key is the CODIVA value as read from the row, not trimmed as it is for the
        ' lines.
        MyAliquota = IvaFattura(row("CODIVA"))

        righe_In_Ditta += 1
        MyRiga = "TAX" & SepCampo
        MyRiga = MyRiga & "7" & SepCampo
        MyRiga = MyRiga & "VAT" & SepSottoCampo
        MyRiga = MyRiga & SepSottoCampo
        MyRiga = MyRiga & "XIN" & SepCampo
        MyRiga = MyRiga & SepCampo & SepCampo
        MyRiga = MyRiga & SepSottoCampo
        MyRiga = MyRiga & SepSottoCampo
        MyRiga = MyRiga & SepSottoCampo

        MyRiga = MyRiga & Math.Truncate(MyAliquota.Aliquota) & SepCampo
        If (MyAliquota.CodNatura & "").Trim = "N4" Then
          MyRiga = MyRiga & "Z"
        ElseIf MyAliquota.Aliquota = 0 Then
          MyRiga = MyRiga & "E"
        Else
          MyRiga = MyRiga & "S"
        End If
        MyRiga = MyRiga & SepRec
        MyStreamWriter.WriteLine(MyRiga)

        righe_In_Ditta += 1
        MyRiga = "MOA" & SepCampo
        MyRiga = MyRiga & "124" & SepSottoCampo
        MyRiga = MyRiga & CDec(row("IMPOSTA")).ToString("N2", FormatoDecimali) & SepRec
        MyStreamWriter.WriteLine(MyRiga)

        righe_In_Ditta += 1
        MyRiga = "MOA" & SepCampo
        MyRiga = MyRiga & "125" & SepSottoCampo
        MyRiga = MyRiga & CDec(row("IMPORTO")).ToString("N", FormatoDecimali) & SepRec
        MyStreamWriter.WriteLine(MyRiga)

      Next

      '' SCONTO I DIN COMMERCIALE
      If MyTestataFatturaVendita.ScontoPagamento > 0 Then
        ' Written only when the header's ScontoPagamento is positive; the amount is vaScontoPag,
        ' the same value subtracted in the totals above.
        righe_In_Ditta += 1
        MyRiga = "ALC" & SepCampo
        MyRiga = MyRiga & "A" & SepCampo & SepCampo
        MyRiga = MyRiga & "1" & SepCampo
        MyRiga = MyRiga & "EAB" & SepRec
        MyStreamWriter.WriteLine(MyRiga)

        righe_In_Ditta += 1
        MyRiga = "MOA" & SepCampo
        MyRiga = MyRiga & "8" & SepSottoCampo
        MyRiga = MyRiga & MyTestataFatturaVendita.vaScontoPag.ToString("N", FormatoDecimali) & SepRec
        MyStreamWriter.WriteLine(MyRiga)
      End If

      ' Raised before writing, so UNT counts itself as well as UNH. Example: with 40 segments
      ' before it, the line written is UNT+41+key'.
      righe_In_Ditta += 1
      MyRiga = "UNT" & SepCampo
      MyRiga = MyRiga & righe_In_Ditta & SepCampo
      MyRiga = MyRiga & MyTestataFatturaVendita.Chiave & SepRec
      MyStreamWriter.WriteLine(MyRiga)

      ' The writer and stream are closed before SalvaFile so that the archived copy is complete.
      MyStreamWriter.Close()
      MyFile.Close()

      '' registro il file nel documentale
      KFile = MyFunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "INVOIC_" & MyTestataFatturaVendita.NumeroFattura & ".EDI", NomeFile, 0, "", "DFLU", MyTestataFatturaVendita.NumeroFattura, "", "", Login.Utente, 0, "EDI", CInt(Date.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
      ' SalvaFile stores the file as INVOIC_number.EDI with today's date as a yyyyMMdd integer,
      ' inside the transactions passed in. The returned key then links the file to the invoice
      ' through InserisciDocFlussoEDI, tagged notacredito for credit notes and fatturavendita
      ' otherwise.
      If Not KFile > 0 Then Throw New Exception("er_SalvaFile")

      '' ho creato una notaDiCredito
      If MyCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
        '' notacredito
        If Not MyFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, MyTestataFatturaVendita.Chiave, KFile, ObjAnagraficaFlusso.Codice, "notacredito") Then Throw New Exception("er_InserisciDocFlussoEDI_" & KFile)
      Else
        '' Ho creato una Fattura
        If Not MyFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, MyTestataFatturaVendita.Chiave, KFile, ObjAnagraficaFlusso.Codice, "fatturavendita") Then Throw New Exception("er_InserisciDocFlussoEDI_" & KFile)
      End If

      ' The local file is deleted only after archiving and registration succeed; if an exception
      ' occurs earlier, this line is skipped and the file stays in the generic path.
      IO.File.Delete(NomeFile)

      ' An empty string is the success signal the caller checks.
      Return ""

    Catch ex As Exception
      ' The exception is logged with the user, then turned into the return value: its message
      ' (such as an er_ or at_ code with its key), or "errore generico" when the message is blank.
      Utility.LogRecord(ex, Login.Utente)
      If (ex.Message & "").Trim <> "" Then
        Return ex.Message
      Else
        Return "errore generico"
      End If
    Finally
      ' Runs on every exit; on success the stream is already closed, and closing a FileStream
      ' again has no effect.
      If Not MyFile Is Nothing Then
        MyFile.Close()
      End If
    End Try

  End Function

#End Region

End Class
