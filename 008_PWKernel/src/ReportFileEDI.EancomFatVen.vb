' Builds an EANCOM INVOIC interchange for one sales invoice, credit note or debit note, writes it
' to a temporary .EDI file, archives that file and links it to the invoice as an EDI flow
' document. The header, notes and lines are loaded first, then the parties, causal and payment
' mode; any lookup that returns an empty code stops the run with an "er_..." message. Segments are
' then written in a fixed order: interchange and message headers, dates and payment, parties,
' currency, due dates, a group per invoice line, and the summary totals, with progKey feeding the
' UNT trailer. Archiving uses the caller's DBData and DBArchivio transactions, and the function
' returns an empty string on success or the error text on failure.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class ReportFileEDI
    ''' <summary>
    ''' Every read goes through DBDataRead, DBSys is used only for the company heading, and the
    ''' transactional connections are touched only when the finished file is archived and linked.
    ''' KDoc must convert with CInt, because a non-numeric value raises inside the Try and comes
    ''' back as the error text. DocConErrore receives the invoice number only for the missing
    ''' payment-flow code and missing due-date errors; other failures leave it as the caller passed
    ''' it.
    ''' </summary>
    Public Function GeneraFile_EANCOM_FatVen(ByRef DBSys As OdbcConnection, ByRef DBDataRead As OdbcConnection,
                               ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                               ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                               ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String
        ' Result of the call: set to "" just before the Try ends successfully, or to the exception
        ' message (or a generic text) in the Catch.
        Dim ris As String
        ' Declared outside the Try so the Finally block can still close the file handle when an
        ' exception stops the writing halfway.
        Dim Sw_File As System.IO.FileStream = Nothing
        Try
            Dim ObjAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim ObjParamPw As New FunzioniPegasoWeb(Me.Login)
            Dim ObjDDT As New FunzioniDDTVendita(Me.Login)
            Dim ObjElementi As New FunzioniElementi(Me.Login)
            Dim ObjDocu As New FunzioniDocumentale(Me.Login)
            Dim ObjOrdini As New FunzioniOrdiniVendita(Me.Login)
            Dim ObjProdotti As New FunzioniProdotti(Me.Login)
            Dim ObjFatture As New FunzioniFattureVendita(Me.Login)
            Dim ObjModPag As New FunzioniModalitaPagamento(Me.Login)
            Dim ObjPackingList As New FunzioniPackingList(Me.Login)
            Dim ObjListini As New FunzioniListini(Me.Login)
            Dim pathfile As String = ""
            Dim Writer_file As System.IO.StreamWriter = Nothing
            ' These three separators match the UNA service string written first: "+" between data
            ' elements, ":" between components and the apostrophe as segment terminator. Changing
            ' one here without changing UNA makes the file unreadable to the receiver.
            Dim separationItem As String = "+"
            Dim sepHours As String = ":"
            Dim apexa As String = "'"
            Dim stringa As String = ""
            Dim LineaSeparazione As String = ""
            Dim Errore As String = ""
            ' Key returned by SalvaFile for the archived copy. It is also the key linked to the
            ' invoice as its EDI flow document.
            Dim ChiaveFile As Integer = 0

            Dim Causale As New FunzioniAnagrafiche.CausaleVendita()
            Dim TestataFattura As New FunzioniFattureVendita.TestataFatturaVendita
            Dim TestataDDT As New FunzioniDDTVendita.TestataDDTVendita()
            Dim TestataOrdine As New FunzioniOrdiniVendita.TestataOrdineVendita()
            Dim IntestatarioFattura As New FunzioniElementi.AnagraficaElementi
            Dim ClienteFatturazione As New FunzioniElementi.AnagraficaElementi
            Dim ConsorzioFatturazione As New FunzioniElementi.AnagraficaElementi
            Dim Vettore As New FunzioniElementi.AnagraficaElementi
            Dim Nazione As New FunzioniAnagrafiche.Nazione
            Dim Indirizzo As New FunzioniElementi.AnagraficaIndirizzo
            Dim Prodotto As New FunzioniProdotti.Prodotto
            Dim UM_PrezzoUnitario As New FunzioniAnagrafiche.UnitaMisura
            Dim ModPag As New FunzioniModalitaPagamento.ModalitaPagamento
            Dim AssFiscale As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim cod_mod_pag As String = ""
            Dim NoteTestata As ArrayList = Nothing
            Dim LineeFattura As ArrayList = Nothing
            Dim LstRighePackingListDaKRif As ArrayList = Nothing
            Dim ListIntUtilizzati As Hashtable = Nothing
            ' Becomes True only when a bank record with a non-empty code is found. It gates the
            ' NAD+BF beneficiary-bank segment.
            Dim innpb As Boolean = False
            ' VAT subjection records, indexed by VAT code. The per-line TAX segment looks them up
            ' by the line's CodiceIva, and the VAT summary looks them up by the CODIVA column.
            Dim ListAssFisc As SortedList = ObjAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBDataRead)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = ObjParamPw.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If Trim(Intestazione.Codice) = "" Then
                Throw New Exception("er_RecuperaIntestazioneAzienda_" & Login.Azienda)
            End If
            ' Per-call cache of party records keyed by trimmed code. Only the carrier and the
            ' delivery party are added to it, so any later lookup of the same code reuses the
            ' loaded record instead of querying again.
            Dim ListIntAlternativi As New Hashtable
            Dim ListProdotti As New Hashtable
            Dim ListVDS As New Hashtable
            Dim VoceDiSpesa As New FunzioniAnagrafiche.VoceDiSpesa
            ' Causal and payment-mode caches, keyed by trimmed code, and local to this call like
            ' the other Hashtables.
            Dim ListCausali As New Hashtable
            Dim ListModPag As New Hashtable
            Dim ListVoceDiSpesaUtilizzati As New Hashtable
            ' Segment counter. It is increased as segments are written and its final value goes
            ' into the UNT trailer, so a new segment should come with its own increment.
            Dim progKey As Integer = 0
            Dim ListOrdini As ArrayList = Nothing
            Dim ListOrdiniSpeseAccessorie As ArrayList = Nothing
            Dim ListDDTSpeseAccessorie As ArrayList = Nothing
            ' Guards the NAD+DP delivery-point segment. It is written at most once, for the first
            ' invoice line whose delivery address resolves to a code greater than zero.
            Dim PrimaVolta As Boolean = False
            Dim ScaglioneListino As New FunzioniListini.Scaglione
            Dim ListinoDettagliato As New FunzioniListini.ListinoDettagliato
            Dim PrezzoScontatoCalcolato As Decimal = 0
            Dim ListDDT As ArrayList = Nothing
            Dim strInsQuery As String = ""
            Dim dbOdbCmd As OdbcCommand = Nothing
            Dim dbOdbDtrTable As OdbcDataAdapter = Nothing
            Dim resultTable As DataTable = Nothing
            Dim resultTableEnum As IEnumerator = Nothing
            ' Sum of VaTot over Normale lines only; expense, transport and discount lines are left
            ' out. The total is written as MOA+66 in the summary.
            Dim ImportoTotDocLordo As Decimal = 0
            ' Country prefix read from an_nazioni.PREFISSONAZIONE2 and stripped from VAT numbers.
            ' Each nation lookup that assigns it overwrites the previous value, so every RFF+VA
            ' uses the prefix from the most recent lookup above it.
            Dim prefissoNazioneExtraPiva As String = ""

            LstRighePackingListDaKRif = Nothing
            ListOrdini = New ArrayList
            ListOrdiniSpeseAccessorie = New ArrayList
            ListDDTSpeseAccessorie = New ArrayList
            PrimaVolta = True
            ListDDT = New ArrayList
            progKey = 0
            ListIntUtilizzati = New Hashtable
            innpb = False
            ImportoTotDocLordo = 0

            ' Only a header with a key greater than zero is accepted; otherwise the invoice key is
            ' embedded in the error text.
            TestataFattura = ObjFatture.RecuperaTestataFatturaVendita(DBDataRead, CInt(KDoc))
            If Not TestataFattura.Chiave > 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & KDoc)
            End If
            ' Notes and lines come back in HTML mode. That is why text taken from them goes
            ' through Utility.ValidateString with the InnerText match before it is written.
            NoteTestata = ObjFatture.RecuperaNoteTestataFatturaVendita(DBDataRead, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
            LineeFattura = ObjFatture.RecuperaRigheFatturaVendita(DBDataRead, TestataFattura.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")

            Dim Banca As FunzioniAnagrafiche.Banca
            Dim ListScadenze As ArrayList
            Dim RigaRif As FunzioniFattureVendita.RigaFattura

            'elenco riferimenti delle righe
            For Each RigaRif In LineeFattura
                If Not ListDDT.Contains(RigaRif.Riferimenti & ";" & RigaRif.DataRiferimenti) Then
                    ListDDT.Add(RigaRif.Riferimenti & ";" & RigaRif.DataRiferimenti)
                End If
            Next

            ' The invoice holder and the billing client are loaded with their default addresses.
            ' An empty Codice means the party was not found and ends the run.
            If ListIntAlternativi.ContainsKey(Trim(TestataFattura.IntestatarioOriginale)) Then
                IntestatarioFattura = ListIntAlternativi.Item(Trim(TestataFattura.IntestatarioOriginale))
            Else
                IntestatarioFattura = ObjElementi.PrelevaAnagraficaElementi(DBDataRead, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                If Trim(IntestatarioFattura.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagaraficaElementi_" & TestataFattura.IntestatarioOriginale)
                End If
            End If

            If ListIntAlternativi.ContainsKey(Trim(TestataFattura.ClienteFatturazione)) Then
                ClienteFatturazione = ListIntAlternativi.Item(Trim(TestataFattura.ClienteFatturazione))
            Else
                ClienteFatturazione = ObjElementi.PrelevaAnagraficaElementi(DBDataRead, TestataFattura.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                If Trim(ClienteFatturazione.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagaraficaElementi_" & TestataFattura.ClienteFatturazione)
                End If
            End If

            ' The consortium is loaded only when the billing client names one, and a missing
            ' record is treated as an error.
            If Trim(ClienteFatturazione.Consorzio) <> "" Then
                If ListIntAlternativi.ContainsKey(Trim(ClienteFatturazione.Consorzio)) Then
                    ConsorzioFatturazione = ListIntAlternativi.Item(Trim(ClienteFatturazione.Consorzio))
                Else
                    ConsorzioFatturazione = ObjElementi.PrelevaAnagraficaElementi(DBDataRead, ClienteFatturazione.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                    If Trim(ConsorzioFatturazione.Codice) = "" Then
                        Throw New Exception("er_PrelevaAnagaraficaElementi_" & ClienteFatturazione.Consorzio)
                    End If
                End If
            End If

            ' The carrier is optional; when present it is loaded without the flag passed as True
            ' for the other parties and then cached.
            If Trim(TestataFattura.Vettore) <> "" Then
                If ListIntAlternativi.ContainsKey(Trim(TestataFattura.Vettore)) Then
                    Vettore = ListIntAlternativi.Item(Trim(TestataFattura.Vettore))
                Else
                    Vettore = ObjElementi.PrelevaAnagraficaElementi(DBDataRead, TestataFattura.Vettore, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
                    If Trim(Vettore.Codice) = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.Vettore)
                    End If
                    ListIntAlternativi.Add(Trim(Vettore.Codice), Vettore)
                End If
            End If

            ' The causal's TipoCausale decides the BGM document code, the means code for bills,
            ' whether original-invoice references are written and the flow type used when linking
            ' the file.
            If ListCausali.ContainsKey(Trim(TestataFattura.Causale)) Then
                Causale = ListCausali.Item(Trim(TestataFattura.Causale))
            Else
                Causale = ObjAnagrafiche.RecuperaCausaleVendita(DBDataRead, Trim(TestataFattura.Causale))
                If Trim(Causale.Codice) = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
                End If
                ListCausali.Add(Trim(Causale.Codice), Causale)
            End If

            ' The payment mode's TipologiaPagamento selects both the EANCOM payment code read from
            ' the database and the means code appended to PAI.
            If ListModPag.ContainsKey(Trim(TestataFattura.ModalitaPagamento)) Then
                ModPag = ListModPag.Item(Trim(TestataFattura.ModalitaPagamento))
            Else
                ModPag = ObjModPag.RecuperaModalitaPagamento(DBDataRead, Trim(TestataFattura.ModalitaPagamento), False)
                If Trim(ModPag.Codice) = "" Then
                    Throw New Exception("er_RecuperaModalitaPagamento_" & TestataFattura.ModalitaPagamento)
                End If
                ListModPag.Add(Trim(ModPag.Codice), ModPag)
            End If

            ' The file name is built only from the invoice number. FileMode.Create overwrites any
            ' leftover file with the same name in that folder.
            pathfile = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.AreaGenerale, "GENERIC", "", "", 0, "") & "INVOIC_" & TestataFattura.NumeroFattura & ".EDI"
            Sw_File = New System.IO.FileStream(pathfile, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            ' Text is written in the Windows-1252 code page; characters outside it cannot be
            ' represented in the file.
            Writer_file = New System.IO.StreamWriter(Sw_File, System.Text.Encoding.GetEncoding(1252))
            'riga1
            stringa = "UNA:+.? '"
            Writer_file.WriteLine(stringa)
            'riga2
            stringa = "UNB" & separationItem
            stringa += "UNOA:3" & separationItem
            If Trim(ObjAnagraficaFlusso.Modalita) = "standard" Then
                stringa += Trim(ObjAnagraficaFlusso.IndirizzoUNBMitt) & ":ZZ" & separationItem
            Else
                stringa += Trim(ObjAnagraficaFlusso.IndirizzoUNBMitt) & ":14" & separationItem
            End If
            prefissoNazioneExtraPiva = ""

            ' The billing client's first address supplies the nation used to strip the country
            ' prefix from the recipient VAT number.
            Indirizzo = ClienteFatturazione.Indirizzi(0)
            If (Indirizzo.Nazione > 0) Then
                ' The loop keeps the last row's value, and no matching row leaves the prefix empty
                ' so the VAT number is used as stored. Replace removes every occurrence, not only
                ' a leading one: prefix "XX" turns "XX12XX" into "12".
                strInsQuery = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                dbOdbCmd = New OdbcCommand(strInsQuery, DBDataRead)
                dbOdbCmd.Parameters.AddWithValue("@CODICE", Indirizzo.Nazione.ToString)
                dbOdbDtrTable = New OdbcDataAdapter(dbOdbCmd)
                resultTable = New DataTable
                dbOdbDtrTable.Fill(resultTable)
                resultTableEnum = resultTable.Rows.GetEnumerator
                While resultTableEnum.MoveNext
                    prefissoNazioneExtraPiva = resultTableEnum.Current("PREFISSONAZIONE2").trim
                End While
            End If

            ' The recipient identification is the VAT number without prefix in "standard" mode. In
            ' other modes it is the client's CodEdi when set, and the VAT number otherwise.
            If Trim(ObjAnagraficaFlusso.Modalita) = "standard" Then
                stringa += If(prefissoNazioneExtraPiva <> "", ClienteFatturazione.PartitaIVA.Replace(prefissoNazioneExtraPiva, ""), ClienteFatturazione.PartitaIVA) & ":ZZ" & separationItem
            Else
                If TelnoVan.Extensions.StringExtensions.IsNotEmpty(ClienteFatturazione.ParametriFlussi.CodEdi) Then
                    stringa += ClienteFatturazione.ParametriFlussi.CodEdi & ":ZZ" & separationItem
                Else
                    stringa += If(prefissoNazioneExtraPiva <> "", ClienteFatturazione.PartitaIVA.Replace(prefissoNazioneExtraPiva, ""), ClienteFatturazione.PartitaIVA) & ":ZZ" & separationItem
                End If
            End If
            ' Preparation date and time come from the local clock as yyMMdd:HHmm. The invoice key
            ' becomes the interchange control reference, which UNZ repeats at the end.
            stringa += System.DateTime.Now.ToString("yyMMdd") & sepHours
            stringa += System.DateTime.Now.ToString("HHmm")
            stringa += separationItem & TestataFattura.Chiave & apexa
            Writer_file.WriteLine(stringa)
            progKey = progKey + 1

            'riga3 inizio testata
            stringa = "UNH" & separationItem
            stringa += TestataFattura.Chiave & separationItem
            stringa += "INVOIC" & sepHours
            stringa += "D" & sepHours
            stringa += "96A" & sepHours
            stringa += "UN" & sepHours
            stringa += "EAN008"
            stringa += apexa
            Writer_file.WriteLine(stringa)
            progKey = progKey + 1

            'riga 4
            stringa = "BGM" & separationItem

            ' Document name code: 381 for a credit-note causal, 383 for a debit-note causal and
            ' 380 for any other causal.
            If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                stringa += "381" & separationItem
            Else
                If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaDebito Then
                    stringa += "383" & separationItem
                Else
                    stringa += "380" & separationItem
                End If
            End If
            ' The invoice number follows as document number, with message function 9.
            stringa += TestataFattura.NumeroFattura & separationItem
            stringa += "9" & apexa
            Writer_file.WriteLine(stringa)
            progKey = progKey + 1

            'riga5 
            stringa = "DTM" & separationItem
            ' DataFattura is written as stored, with format qualifier 102; no date formatting
            ' happens here, so the stored value must already be in that layout.
            stringa += "137" & sepHours
            stringa += TestataFattura.DataFattura & sepHours
            stringa += "102" & apexa
            Writer_file.WriteLine(stringa)
            progKey = progKey + 1

            'riga 6
            stringa = "PAI" & separationItem

            ' The EANCOM payment code comes from an_modpag_tipoflu for the mode's
            ' TipologiaPagamento, active rows only and either company-wide or for this company.
            ' ExecuteScalar & "" turns a missing row into an empty string, which stops the run
            ' with at_codmodpagflusso.
            strInsQuery = "SELECT CODMODPAGFLUSSO from an_modpag_tipoflu WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strInsQuery += " AND  CODICEFLUSSO='EANCOM' AND CODICETIPOPAG=?"
            dbOdbCmd = New OdbcCommand(strInsQuery, DBDataRead)
            dbOdbCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            dbOdbCmd.Parameters.AddWithValue("@CODICETIPOPAG", Trim(ModPag.TipologiaPagamento))
            cod_mod_pag = dbOdbCmd.ExecuteScalar & ""
            If Trim(cod_mod_pag) = "" Then
                Errore = "at_codmodpagflusso"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(Errore)
            End If
            stringa += Trim(cod_mod_pag) & sepHours
            ' The second colon leaves an empty component between the flow code and the payment
            ' means code.
            stringa += sepHours
            ' Payment means by payment type letter; a bill ("B") gets 30 on a credit note and 31
            ' otherwise. A letter not listed adds nothing, so the segment ends as "PAI+code::'".
            ' Example: type "R" with flow code K gives "PAI+K::74'".
            Select Case ModPag.TipologiaPagamento
                Case "C" ' bonifico bancario
                    stringa += "42"
                Case "B" ' cambiale
                    If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                        stringa += "30"
                    Else
                        stringa += "31"
                    End If
                Case "R", "E" ' r.b. e effetto 
                    stringa += "74"
                Case "I" 'mav
                    stringa += "15E"
                Case "G", "O"
                    stringa += "10"
                Case "D", "T", "M"
                    stringa += "42"
                Case "A" 'paypal
                    stringa += "20"
            End Select
            stringa += apexa
            Writer_file.WriteLine(stringa)

            Dim Nota As FunzioniCommenti.Nota

            ' riga 7
            If Not NoteTestata Is Nothing Then
                If NoteTestata.Count > 0 Then
                    For Each Nota In NoteTestata
                        If Trim(Nota.pa).ToString.IndexOf("CONTRIBUTO AMBIENTALE CONAI ASSOLTO") <> -1 Then
                            progKey = progKey + 1
                            stringa = "FTX" & separationItem
                            stringa += "AAI" & separationItem
                            stringa += "1" & separationItem & separationItem
                            stringa += Utility.ValidateString(Utility.ValidateString(Trim(Nota.pa), TelnoVan.TelnoVan.MatchType.Editor), TelnoVan.TelnoVan.MatchType.InnerText) & apexa
                            Writer_file.WriteLine(stringa)
                            Exit For
                        End If
                    Next
                End If
            End If

            'riga 8
            progKey = progKey + 1
            ' In "standard" mode NAD+SU carries the company name, street (cut to 35 characters),
            ' city, province, CAP and country prefix. Other modes write only the UNB sender
            ' identification followed by "::9".
            stringa = "NAD" & separationItem
            stringa += "SU" & separationItem
            If Trim(ObjAnagraficaFlusso.Modalita) = "standard" Then
                stringa += separationItem & separationItem
                stringa += Utility.ValidateString(ObjAzienda.Descrizione, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem
                ' Only the street is cut: a 40-character cleaned address keeps its first 35
                ' characters. Name and city go out at full length.
                If Utility.ValidateString(ObjAzienda.Indirizzo.Trim, TelnoVan.TelnoVan.MatchType.InnerText).ToString.Length > 35 Then
                    stringa += Utility.ValidateString(ObjAzienda.Indirizzo.Trim, TelnoVan.TelnoVan.MatchType.InnerText).Substring(0, 35) & separationItem
                Else
                    stringa += Utility.ValidateString(ObjAzienda.Indirizzo.Trim, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem
                End If

                stringa += Utility.ValidateString(ObjAzienda.Citta, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem
                stringa += ObjAzienda.Provincia & separationItem
                stringa += ObjAzienda.Cap & separationItem

                ' Besides appending the company's nation prefix, this lookup replaces
                ' prefissoNazioneExtraPiva, so the supplier RFF+VA below strips the company's own
                ' prefix in "standard" mode.
                If (ObjAzienda.Nazione) > 0 Then
                    strInsQuery = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                    dbOdbCmd = New OdbcCommand(strInsQuery, DBDataRead)
                    dbOdbCmd.Parameters.AddWithValue("@CODICE", ObjAzienda.Nazione.ToString)
                    dbOdbDtrTable = New OdbcDataAdapter(dbOdbCmd)
                    resultTable = New DataTable
                    dbOdbDtrTable.Fill(resultTable)
                    resultTableEnum = resultTable.Rows.GetEnumerator
                    While resultTableEnum.MoveNext
                        prefissoNazioneExtraPiva = resultTableEnum.Current("PREFISSONAZIONE2").trim
                        stringa += resultTableEnum.Current("PREFISSONAZIONE2").trim
                    End While
                End If
            Else
                stringa += Trim(ObjAnagraficaFlusso.IndirizzoUNBMitt) & sepHours & sepHours & "9"
            End If
            stringa += apexa
            Writer_file.WriteLine(stringa)

            'Riga 8/1 
            If Trim(ObjAzienda.PartitaIva) <> "" Then
                progKey = progKey + 1
                stringa = "RFF" & separationItem
                stringa += "VA" & sepHours
                stringa += If(prefissoNazioneExtraPiva <> "", ObjAzienda.PartitaIva.Replace(prefissoNazioneExtraPiva, ""), ObjAzienda.PartitaIva) & apexa
                Writer_file.WriteLine(stringa)
            End If

            'Riga 8/2
            If Trim(ObjAzienda.CodiceFiscale) <> "" Then
                progKey = progKey + 1
                stringa = "RFF" & separationItem
                stringa += "FC" & sepHours
                stringa += ObjAzienda.CodiceFiscale & apexa
                Writer_file.WriteLine(stringa)
            End If

            'riga 8/3
            If Trim(Intestazione.Rea) <> "" Then
                progKey = progKey + 1
                stringa = "RFF" & separationItem
                stringa += "AHO" & sepHours
                stringa += Trim(Intestazione.Rea) & apexa
                Writer_file.WriteLine(stringa)
            End If

            'riga 8/4
            If Trim(Intestazione.RegistroImp) <> "" Then
                progKey = progKey + 1
                stringa = "RFF" & separationItem
                stringa += "TRB" & sepHours
                stringa += Trim(Intestazione.RegistroImp) & apexa
                Writer_file.WriteLine(stringa)
            End If

            'mettiamo la ULTIMA RF
            If Trim(Intestazione.CapSociale) <> "" Then
                progKey = progKey + 1
                stringa = "RFF" & separationItem
                stringa += "ALV" & sepHours
                stringa += Trim(Intestazione.CapSociale) & apexa
                Writer_file.WriteLine(stringa)
            End If

            'riga 9
            progKey = progKey + 1
            ' NAD+BY describes the invoice holder from its first address.
            stringa = "NAD" & separationItem
            stringa += "BY" & separationItem

            Indirizzo = IntestatarioFattura.Indirizzi(0)

            ' With Marchio "GLN" the address GLN is used only when the address record exists
            ' (Codice > 0) and has a GLN; otherwise the element stays empty. "PIVA" always leaves
            ' it empty, and any other Marchio adds no element, which shifts every following
            ' element one place left.
            If Trim(ObjAnagraficaFlusso.Marchio) = "GLN" Then
                If Indirizzo.Codice > 0 AndAlso Trim(Indirizzo.CodiceGLN) <> "" Then
                    stringa += Trim(Indirizzo.CodiceGLN) & separationItem 'codice gln
                Else
                    stringa += separationItem 'codice gln
                End If
            ElseIf Trim(ObjAnagraficaFlusso.Marchio) = "PIVA" Then
                stringa += separationItem 'codice gln
            End If

            ' Leaves the party-code element empty and puts the holder's company name in the name
            ' element.
            stringa += separationItem 'lascio codice destinatario vuoto
            stringa += Utility.ValidateString(IntestatarioFattura.RagioneSociale, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem 'destinatario

            ' Street and house number are joined with a space, trimmed, cleaned and then cut to 35
            ' characters when longer.
            If Utility.ValidateString((Indirizzo.Via & " " & Indirizzo.Civico).Trim, TelnoVan.TelnoVan.MatchType.InnerText).ToString.Length > 35 Then
                stringa += Utility.ValidateString((Indirizzo.Via & " " & Indirizzo.Civico).Trim, TelnoVan.TelnoVan.MatchType.InnerText).ToString.Substring(0, 35) & separationItem
            Else
                stringa += Utility.ValidateString((Indirizzo.Via & " " & Indirizzo.Civico).Trim, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem 'indirizzo
            End If

            stringa += Utility.ValidateString(Indirizzo.Localita, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem 'città
            stringa += Indirizzo.Provincia & separationItem
            stringa += Indirizzo.CAP & separationItem

            ' The nation lookup appends the holder's country prefix and also sets
            ' prefissoNazioneExtraPiva, so the RFF+VA that follows strips the holder's prefix.
            If (Indirizzo.Nazione) > 0 Then
                strInsQuery = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                dbOdbCmd = New OdbcCommand(strInsQuery, DBDataRead)
                dbOdbCmd.Parameters.AddWithValue("@CODICE", Indirizzo.Nazione.ToString)
                dbOdbDtrTable = New OdbcDataAdapter(dbOdbCmd)
                resultTable = New DataTable
                dbOdbDtrTable.Fill(resultTable)
                resultTableEnum = resultTable.Rows.GetEnumerator
                While resultTableEnum.MoveNext
                    prefissoNazioneExtraPiva = resultTableEnum.Current("PREFISSONAZIONE2").trim
                    stringa += resultTableEnum.Current("PREFISSONAZIONE2").trim
                End While
            End If
            stringa += apexa
            Writer_file.WriteLine(stringa)

            'riga 9/1
            If Trim(IntestatarioFattura.PartitaIVA) <> "" Then
                progKey = progKey + 1
                stringa = "RFF" & separationItem
                stringa += "VA" & sepHours
                stringa += If(prefissoNazioneExtraPiva <> "", IntestatarioFattura.PartitaIVA.Replace(prefissoNazioneExtraPiva, ""), IntestatarioFattura.PartitaIVA) & apexa 'partita iva fatturato
                Writer_file.WriteLine(stringa)
            End If

            'riga 10
            progKey = progKey + 1
            ' NAD+IV repeats the same holder and first-address data as NAD+BY, including the
            ' nation lookup. The invoicee therefore always equals the buyer in this file.
            stringa = "NAD" & separationItem
            stringa += "IV" & separationItem

            Indirizzo = IntestatarioFattura.Indirizzi(0)

            If Trim(ObjAnagraficaFlusso.Marchio) = "GLN" Then
                If Indirizzo.Codice > 0 AndAlso Trim(Indirizzo.CodiceGLN) <> "" Then
                    stringa += Trim(Indirizzo.CodiceGLN) & separationItem 'codice gln
                Else
                    stringa += separationItem 'codice gln
                End If
            ElseIf Trim(ObjAnagraficaFlusso.Marchio) = "PIVA" Then
                stringa += separationItem 'codice gln
            End If

            stringa += separationItem 'lascio codice destinatario vuoto
            stringa += Utility.ValidateString(IntestatarioFattura.RagioneSociale, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem 'destinatario

            If Utility.ValidateString((Indirizzo.Via & " " & Indirizzo.Civico).Trim, TelnoVan.TelnoVan.MatchType.InnerText).ToString.Length > 35 Then
                stringa += Utility.ValidateString((Indirizzo.Via & " " & Indirizzo.Civico).Trim, TelnoVan.TelnoVan.MatchType.InnerText).ToString.Substring(0, 35) & separationItem
            Else
                stringa += Utility.ValidateString((Indirizzo.Via & " " & Indirizzo.Civico).Trim, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem 'indirizzo
            End If

            stringa += Utility.ValidateString(Indirizzo.Localita, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem 'città
            stringa += Indirizzo.Provincia & separationItem
            stringa += Indirizzo.CAP & separationItem

            If (Indirizzo.Nazione) > 0 Then
                strInsQuery = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                dbOdbCmd = New OdbcCommand(strInsQuery, DBDataRead)
                dbOdbCmd.Parameters.AddWithValue("@CODICE", Indirizzo.Nazione.ToString)
                dbOdbDtrTable = New OdbcDataAdapter(dbOdbCmd)
                resultTable = New DataTable
                dbOdbDtrTable.Fill(resultTable)
                resultTableEnum = resultTable.Rows.GetEnumerator
                While resultTableEnum.MoveNext
                    prefissoNazioneExtraPiva = resultTableEnum.Current("PREFISSONAZIONE2").trim
                    stringa += resultTableEnum.Current("PREFISSONAZIONE2").trim
                End While
            End If
            stringa += apexa
            Writer_file.WriteLine(stringa)

            'riga 10/1
            If Trim(IntestatarioFattura.PartitaIVA) <> "" Then
                progKey = progKey + 1
                stringa = "RFF" & separationItem
                stringa += "VA" & sepHours
                stringa += If(prefissoNazioneExtraPiva <> "", IntestatarioFattura.PartitaIVA.Replace(prefissoNazioneExtraPiva, ""), IntestatarioFattura.PartitaIVA) & apexa 'partita iva fatturato
                Writer_file.WriteLine(stringa)
            End If

            'banca
            Banca = ObjAnagrafiche.RecuperaBanca(DBDataRead, TestataFattura.BancaCliente)
            If Trim(Banca.Codice) = "" Then
                If ClienteFatturazione.AttributiFinanziari.Codice > 0 AndAlso ClienteFatturazione.AttributiFinanziari.Banca <> "" Then
                    Banca = ObjAnagrafiche.RecuperaBanca(DBDataRead, ClienteFatturazione.AttributiFinanziari.Banca)
                    If Trim(Banca.Codice) <> "" Then
                        innpb = True
                    End If
                End If
            Else
                innpb = True
            End If

            If innpb = True Then
                'riga 10/2
                progKey = progKey + 1
                stringa = "NAD" & separationItem
                stringa += "BF" & separationItem
                stringa += separationItem 'codice gln vuoto
                stringa += separationItem 'codice destinatario vuoto mittente
                ' Dots are removed from the bank name before cleaning. The segment stops after the
                ' name, with no address elements.
                stringa += Utility.ValidateString(Banca.Descrizione.Replace(".", ""), TelnoVan.TelnoVan.MatchType.InnerText) & apexa 'nome banca
                Writer_file.WriteLine(stringa)
            End If

            'riga 11
            progKey = progKey + 1
            ' For a foreign-currency invoice, CUX carries the company currency with qualifier 4,
            ' then 3 with the invoice currency and the exchange rate. Example: company EUR and
            ' invoice USD give "CUX+2:EUR:4+3:USD+rate'"; a company-currency invoice gives
            ' "CUX+2:EUR:4'".
            stringa = "CUX" & separationItem
            stringa += "2" & sepHours
            If TestataFattura.Valuta <> Login.ValutaAzienda Then
                stringa += Login.ValutaAzienda & sepHours
            Else
                stringa += TestataFattura.Valuta & sepHours
            End If
            stringa += "4"
            If TestataFattura.Valuta <> Login.ValutaAzienda Then
                stringa += separationItem & "3" & sepHours
                stringa += TestataFattura.Valuta & separationItem
                stringa += TestataFattura.Cambio.ToString("N", FormatoDecimali) & apexa
            Else
                stringa += apexa
            End If
            Writer_file.WriteLine(stringa)

            ' Only a foreign-currency invoice gets RFF+134, dated with the invoice date.
            If TestataFattura.Valuta <> Login.ValutaAzienda Then
                progKey = progKey + 1
                stringa = "RFF" & separationItem
                stringa += "134" & sepHours
                stringa += TestataFattura.DataFattura & sepHours
                stringa += "102" & apexa
                Writer_file.WriteLine(stringa)
            End If

            ' At least one due date is required; none stops the run with at_mancascad and the
            ' invoice number in DocConErrore. A single due date is written with payment terms 10E,
            ' several with 21 each, and every PAT is followed by DTM+13 and MOA+262 for that
            ' instalment.
            ListScadenze = ObjFatture.RecuperaListaScadenzeFattura(DBDataRead, TestataFattura.Chiave)
            Dim Scadenza As FunzioniFattureVendita.ScadenzaFatturaVendita
            Dim Scadenza1 As FunzioniFattureVendita.ScadenzaFatturaVendita

            If Not ListScadenze Is Nothing AndAlso ListScadenze.Count > 0 Then
                If ListScadenze.Count = 1 Then
                    Scadenza = ListScadenze(0)
                    'a37 
                    progKey = progKey + 1
                    stringa = "PAT" & separationItem
                    stringa += "10E" & separationItem
                    stringa += "ZZZ" & separationItem
                    stringa += "66" & apexa
                    Writer_file.WriteLine(stringa)
                    progKey = progKey + 1
                    stringa = "DTM" & separationItem
                    stringa += "13" & sepHours
                    stringa += Scadenza.DataScadenza & sepHours
                    stringa += "102" & apexa
                    Writer_file.WriteLine(stringa)
                    'a39
                    progKey = progKey + 1
                    stringa = "MOA" & separationItem
                    stringa += "262" & sepHours
                    stringa += Scadenza.Importo.ToString("N", FormatoDecimali) & apexa
                    Writer_file.WriteLine(stringa)
                Else
                    For Each Scadenza1 In ListScadenze
                        'a37 
                        progKey = progKey + 1
                        stringa = "PAT" & separationItem
                        stringa += "21" & separationItem
                        stringa += "ZZZ" & separationItem
                        stringa += "66" & apexa
                        Writer_file.WriteLine(stringa)
                        progKey = progKey + 1
                        stringa = "DTM" & separationItem
                        stringa += "13" & sepHours
                        stringa += Scadenza1.DataScadenza & sepHours
                        stringa += "102" & apexa
                        Writer_file.WriteLine(stringa)
                        'a39
                        progKey = progKey + 1
                        stringa = "MOA" & separationItem
                        stringa += "262" & sepHours
                        stringa += Scadenza1.Importo.ToString("N", FormatoDecimali) & apexa
                        Writer_file.WriteLine(stringa)
                    Next
                End If
            Else
                Errore = "at_mancascad"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(Errore)
            End If

            Dim RigaFattura As FunzioniFattureVendita.RigaFattura
            Dim Destinatario As FunzioniElementi.AnagraficaElementi
            Dim Indirizzo2 As FunzioniElementi.AnagraficaIndirizzo

            'inizio ciclo
            If Not LineeFattura Is Nothing Then
                If LineeFattura.Count > 0 Then
                    ' Each line produces, in this order, LIN, IMD, three or four QTY, an optional
                    ' gift FTX, MOA+203, two PRI, the references, TAX and possibly the one-off
                    ' NAD+DP.
                    For Each RigaFattura In LineeFattura

                        'prendo l'anagrafica
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then

                            If Not ListProdotti.ContainsKey(Trim(RigaFattura.Prodotto)) Then
                                ListProdotti.Add(Trim(RigaFattura.Prodotto), ObjProdotti.PrelevaProdotto(DBDataRead, Trim(RigaFattura.Prodotto), False, False))
                            End If
                            Prodotto = ListProdotti.Item(Trim(RigaFattura.Prodotto))
                            If Trim(Prodotto.Codice) = "" Then
                                Throw New Exception("er_PrelevaProdotto_" & Trim(RigaFattura.Prodotto))
                            End If
                        ElseIf RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseAccessorie Then

                            If Not ListVDS.ContainsKey(Trim(RigaFattura.Prodotto)) Then
                                ListVDS.Add(Trim(RigaFattura.Prodotto), ObjAnagrafiche.RecuperaVoceDiSpesa(DBDataRead, Trim(RigaFattura.Prodotto)))
                            End If
                            VoceDiSpesa = ListVDS.Item(Trim(RigaFattura.Prodotto))
                            If Trim(VoceDiSpesa.Codice) = "" Then
                                Throw New Exception("er_RecuperaVoceDiSpesa_" & Trim(RigaFattura.Prodotto))
                            End If
                        End If

                        ' Only Normale lines add their VaTot to the gross total written later as
                        ' MOA+66.
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                            ImportoTotDocLordo = ImportoTotDocLordo + RigaFattura.VaTot
                        End If

                        'riga articolo number 1
                        progKey = progKey + 1
                        ' LIN uses Ordinamento as line number. The item number is the product code
                        ' with an EAN-13 check digit appended by CalcolaEan13_checkDigit, except
                        ' in CodiceEAN mode when the product has its own Ean13.
                        stringa = "LIN" & separationItem
                        stringa += RigaFattura.Ordinamento & separationItem & separationItem
                        Select Case ObjAnagraficaFlusso.TipoCodiceProdotto
                            Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceProdotto
                                stringa += Trim(RigaFattura.Prodotto) & ObjProdotti.CalcolaEan13_checkDigit(Trim(RigaFattura.Prodotto)) & sepHours
                            Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceEAN
                                If TelnoVan.Extensions.StringExtensions.IsNotEmpty(Trim(Prodotto.Ean13)) Then
                                    stringa += Trim(Prodotto.Ean13) & sepHours
                                Else
                                    stringa += Trim(RigaFattura.Prodotto) & ObjProdotti.CalcolaEan13_checkDigit(Trim(RigaFattura.Prodotto)) & sepHours
                                End If
                            Case Else
                                stringa += Trim(RigaFattura.Prodotto) & ObjProdotti.CalcolaEan13_checkDigit(Trim(RigaFattura.Prodotto)) & sepHours
                        End Select
                        stringa += "EN" & apexa
                        Writer_file.WriteLine(stringa)

                        'codice articolo descrizione
                        progKey = progKey + 1
                        stringa = "IMD" & separationItem
                        ' IMD description type is B for Normale lines and F for expense, transport
                        ' and discount lines. Any other line type adds nothing before the colons.
                        Select Case RigaFattura.TipoRiga
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale
                                stringa += "B" & separationItem & separationItem
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseAccessorie, TelnoVan.TelnoVan.TipoRigaCicloAttivo.SpeseTrasporto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto
                                stringa += "F" & separationItem & separationItem
                        End Select
                        stringa += sepHours & sepHours & sepHours
                        ' The release character '?' escapes '?', '+', ':' and the apostrophe in the
                        ' validated description, so the receiver does not read them as separators. The escaping happens before
                        ' truncation, so the 35-character limit counts the added '?' characters.
                        ' For example, a description of 40 characters with two '+' becomes 42
                        ' characters and is then cut to 35.
                        Dim sDescrProd As String = Utility.ValidateString(Trim(RigaFattura.DescrizioneProdotto), TelnoVan.TelnoVan.MatchType.InnerText).Replace("?", "??").Replace("+", "?+").Replace(":", "?:").Replace("'", "?'")
                        If sDescrProd.ToString.Length > 35 Then
                            sDescrProd = sDescrProd.Substring(0, 35)
                        End If
                        ' A cut can split an escape pair and leave a lone "?" at the end, which
                        ' would escape the segment terminator. Trailing "?" characters are
                        ' therefore removed, which also trims the string.
                        If Trim(sDescrProd).EndsWith("?") Then
                            sDescrProd = Trim(sDescrProd).TrimEnd("?"c)
                        End If
                        stringa += sDescrProd
                        stringa += apexa
                        Writer_file.WriteLine(stringa)

                        ' Invoiced (46) and delivered (47) quantities are both the line's
                        ' Quantita.
                        progKey = progKey + 1
                        stringa = "QTY" & separationItem
                        stringa += "46" & sepHours
                        stringa += RigaFattura.Quantita.ToString("N", FormatoDecimali) & sepHours
                        stringa += "PCE" & apexa
                        Writer_file.WriteLine(stringa)

                        progKey = progKey + 1
                        stringa = "QTY" & separationItem
                        stringa += "47" & sepHours
                        stringa += RigaFattura.Quantita.ToString("N", FormatoDecimali) & sepHours
                        stringa += "PCE" & apexa
                        Writer_file.WriteLine(stringa)

                        'carico le righe packing list da Kddt Riga
                        LstRighePackingListDaKRif = ObjPackingList.RecuperaRighePackingListDaKDDT(DBDataRead, RigaFattura.ChiaveDDT, Trim(RigaFattura.Prodotto))
                        If Not LstRighePackingListDaKRif Is Nothing AndAlso LstRighePackingListDaKRif.Count > 0 Then
                            Dim QtaColli As Integer = 0
                            Dim RighePackingList As FunzioniPackingList.RigaPackingList
                            For Each RighePackingList In LstRighePackingListDaKRif
                                QtaColli = QtaColli + (RighePackingList.NumImballoA - RighePackingList.NumImballoDa + 1)
                            Next

                            progKey = progKey + 1
                            stringa = "QTY" & separationItem
                            stringa += "59" & sepHours
                            stringa += Math.Ceiling(CDec((RigaFattura.Quantita / QtaColli))).ToString("N", FormatoDecimali) & sepHours
                            stringa += "PCE" & apexa
                            Writer_file.WriteLine(stringa)
                        Else
                            progKey = progKey + 1
                            stringa = "QTY" & separationItem
                            stringa += "59" & sepHours
                            stringa += Prodotto.LottoMinimo.ToString("N", FormatoDecimali) & sepHours
                            stringa += "PCE" & apexa
                            Writer_file.WriteLine(stringa)
                        End If

                        ' Gift lines get a free-text segment of exactly 350 characters: longer
                        ' text is cut, shorter text is padded with spaces. When the trimmed text
                        ' ends with "?", the assignment keeps the trimmed value, so that value
                        ' loses its padding as well as the "?".
                        If RigaFattura.Omaggio = True Then
                            progKey = progKey + 1
                            stringa = "FTX" & separationItem
                            stringa += "LIN" & separationItem
                            stringa += "1" & separationItem
                            stringa += "L03" & sepHours
                            stringa += "XIN" & separationItem
                            Dim cdpd As String = Utility.ValidateString("O M A G G I O " & Trim(RigaFattura.DescrizioneProdotto).Replace("+", "?+").Replace(":", "?:"), TelnoVan.TelnoVan.MatchType.InnerText)
                            If cdpd.ToString.Length > 350 Then
                                cdpd = cdpd.Substring(0, 350)
                            Else
                                cdpd = Trim(cdpd).ToString.PadRight(350, " "c)
                            End If
                            If Trim(cdpd).EndsWith("?") Then
                                cdpd = Trim(cdpd).TrimEnd("?"c)
                            End If
                            stringa += cdpd
                            stringa += apexa
                            Writer_file.WriteLine(stringa)
                        End If

                        'riga 13
                        'totale di riga
                        progKey = progKey + 1
                        ' MOA+203 is the line total VaTot in the invoice currency, with qualifier
                        ' 4.
                        stringa = "MOA" & separationItem
                        stringa += "203" & sepHours
                        stringa += RigaFattura.VaTot.ToString("N", FormatoDecimali) & sepHours
                        stringa += TestataFattura.Valuta & sepHours
                        stringa += "4" & apexa
                        Writer_file.WriteLine(stringa)

                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                            ' TestataOrdine is loaded here for this line's order, or left as an
                            ' empty header when the line has no order, so the price list key
                            ' belongs to the current line.
                            If RigaFattura.ChiaveOrdine > 0 Then
                                TestataOrdine = ObjOrdini.RecuperaTestataOrdineVendita(DBDataRead, RigaFattura.ChiaveOrdine)
                            Else
                                TestataOrdine = New FunzioniOrdiniVendita.TestataOrdineVendita()
                            End If
                            ' For Normale lines, the price-list tier valid on the line date for
                            ' this product, quantity, currency, customer and unit is looked up
                            ' with the order's price list. Its detailed value is compared with the
                            ' line price recomputed from Prezzo, the nine discounts and ScontoNC.
                            ScaglioneListino = ObjListini.RecuperaScaglioneValiditaAl(DBDataRead, Nothing, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.Quantita, RigaFattura.Valuta, IntestatarioFattura.Tipo, TelnoVan.TelnoVan.TipoOrdine.Fattura, IntestatarioFattura.Codice, "", False, "", RigaFattura.UMVendita, TestataOrdine.ChiaveListino)
                            ListinoDettagliato = ObjListini.CalcolaListinoDettagliato(ScaglioneListino)
                            PrezzoScontatoCalcolato = ObjListini.CalcolaPrezzoScontatoListinoConScontoNonConsiderato(RigaFattura.Prezzo, RigaFattura.Sconto1, RigaFattura.Sconto2, RigaFattura.Sconto3, RigaFattura.Sconto4, RigaFattura.Sconto5, RigaFattura.Sconto6, RigaFattura.Sconto7, RigaFattura.Sconto8, RigaFattura.Sconto9, RigaFattura.ScontoNC)
                        Else
                            ScaglioneListino = New FunzioniListini.Scaglione
                            ListinoDettagliato = New FunzioniListini.ListinoDettagliato
                            PrezzoScontatoCalcolato = 0
                        End If

                        ' price
                        progKey = progKey + 1
                        stringa = "PRI" & separationItem
                        stringa += "AAA" & sepHours
                        ' PRI+AAA carries the net price computed from the line key. "CT" is added
                        ' only for a Normale line whose recomputed discounted price equals the
                        ' price list's ValoreFinaleConNonConsiderato; otherwise that component
                        ' stays empty.
                        stringa += ObjFatture.CalcolaPrezzoNettoRigaFatVen(DBDataRead, RigaFattura.Chiave).ToString("N", FormatoDecimali) & sepHours
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                            If PrezzoScontatoCalcolato <> ListinoDettagliato.ValoreFinaleConNonConsiderato Then
                                stringa += sepHours
                            Else
                                stringa += "CT" & sepHours
                            End If
                        Else
                            stringa += sepHours
                        End If
                        stringa += sepHours
                        stringa += sepHours
                        stringa += "PCE" & apexa
                        Writer_file.WriteLine(stringa)

                        progKey = progKey + 1
                        ' PRI+AAB is the gross unit price Prezzo before discounts.
                        stringa = "PRI" & separationItem
                        stringa += "AAB" & sepHours
                        stringa += RigaFattura.Prezzo.ToString("N", FormatoDecimali) & sepHours
                        stringa += sepHours
                        stringa += sepHours
                        stringa += sepHours
                        stringa += "PCE" & apexa
                        Writer_file.WriteLine(stringa)

                        'INSERIMENTO DOC OF SALE
                        If Not ListDDT Is Nothing AndAlso ListDDT.Count > 0 Then
                            Dim NumeroDDT As String = ""
                            For Each DDT As String In ListDDT
                                NumeroDDT = DDT.ToString.Split(";"c)(0)
                                If Not ListOrdini.Contains(NumeroDDT) Then
                                    ListOrdini.Add(NumeroDDT)
                                    progKey = progKey + 1
                                    stringa = "RFF" & separationItem
                                    stringa += "CO" & sepHours
                                    stringa += Utility.ValidateString(NumeroDDT, TelnoVan.TelnoVan.MatchType.InnerText) & apexa
                                    Writer_file.WriteLine(stringa)
                                    progKey = progKey + 1
                                    stringa = "DTM" & separationItem
                                    stringa += "171" & sepHours
                                    stringa += DDT.ToString.Split(";"c)(1) & sepHours
                                    stringa += "102" & apexa
                                    Writer_file.WriteLine(stringa)
                                End If
                            Next
                        End If

                        'carico riferimenti ordine
                        If RigaFattura.ChiaveOrdine > 0 Then
                            TestataOrdine = ObjOrdini.RecuperaTestataOrdineVendita(DBDataRead, RigaFattura.ChiaveOrdine)
                            If Not TestataOrdine.Chiave > 0 Then
                                Throw New Exception("er_RecuperaTestataOrdineVendita_" & RigaFattura.ChiaveOrdine)
                            End If
                            If Not ListOrdiniSpeseAccessorie.Contains(TestataOrdine.Chiave) Then
                                progKey = progKey + 1
                                stringa = "RFF" & separationItem
                                stringa += "VN" & sepHours
                                stringa += TestataOrdine.NumeroOrdine.Trim & apexa
                                Writer_file.WriteLine(stringa)
                                progKey = progKey + 1
                                stringa = "DTM" & separationItem
                                stringa += "171" & sepHours
                                stringa += TestataOrdine.DataOrdine & sepHours
                                stringa += "102" & apexa
                                Writer_file.WriteLine(stringa)
                                ListOrdiniSpeseAccessorie.Add(TestataOrdine.Chiave)
                            End If
                        End If

                        ' The delivery note is loaded by the line's ChiaveDDT and must exist.
                        ' RFF+AAK with its date is written once per DDT key, tracked in
                        ' ListDDTSpeseAccessorie.
                        If RigaFattura.ChiaveDDT > 0 Then
                            If Not ListIntUtilizzati.ContainsKey(RigaFattura.ChiaveDDT) Then
                                TestataDDT = ObjDDT.RecuperaTestataDDTVendita(DBDataRead, RigaFattura.ChiaveDDT)
                                If Not TestataDDT.Chiave > 0 Then
                                    Throw New Exception("er_RecuperaTestataDDTVendita_" & RigaFattura.ChiaveDDT)
                                End If
                            Else
                                TestataDDT = ListIntUtilizzati.Item(RigaFattura.ChiaveDDT)
                            End If

                            If Not ListDDTSpeseAccessorie.Contains(TestataDDT.Chiave) Then
                                progKey = progKey + 1
                                stringa = "RFF" & separationItem
                                stringa += "AAK" & sepHours
                                stringa += TestataDDT.NumeroDDT.Trim & apexa
                                Writer_file.WriteLine(stringa)
                                progKey = progKey + 1
                                stringa = "DTM" & separationItem
                                stringa += "171" & sepHours
                                stringa += TestataDDT.DataDDT & sepHours
                                stringa += "102" & apexa
                                Writer_file.WriteLine(stringa)
                                ListDDTSpeseAccessorie.Add(TestataDDT.Chiave)
                            End If
                        End If

                        ' On credit notes, RiferimentiFatture is split on commas and each
                        ' non-blank part is read with CInt as an invoice key. A key with no header
                        ' is skipped silently. Nothing records what was written, so these
                        ' RFF+IV/DTM pairs repeat under every line.
                        If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                            'carico dati fattura originale dai riferimenti
                            Dim FatturaOrig As New FunzioniFattureVendita.TestataFatturaVendita
                            If Trim(TestataFattura.RiferimentiFatture) <> "" Then
                                Dim diviso() As String = Trim(TestataFattura.RiferimentiFatture).Split(","c)
                                For Each ric As String In diviso
                                    If Trim(ric) <> "" Then
                                        FatturaOrig = ObjFatture.RecuperaTestataFatturaVendita(DBDataRead, CInt(Trim(ric)))
                                        If FatturaOrig.Chiave > 0 Then
                                            progKey = progKey + 1
                                            stringa = "RFF" & separationItem
                                            stringa += "IV" & sepHours
                                            stringa += FatturaOrig.NumeroFattura.Trim & apexa
                                            Writer_file.WriteLine(stringa)
                                            progKey = progKey + 1
                                            stringa = "DTM" & separationItem
                                            stringa += "171" & sepHours
                                            stringa += FatturaOrig.DataFattura & sepHours
                                            stringa += "102" & apexa
                                            Writer_file.WriteLine(stringa)
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        progKey = progKey + 1
                        ' The line's TAX segment comes from the line's VAT code: the rate is
                        ' truncated to a whole number (10.5 becomes 10). The category is Z when
                        ' CodNatura is N4, E for a zero rate and S otherwise.
                        stringa = "TAX" & separationItem
                        stringa += "7" & separationItem
                        stringa += "VAT" & sepHours
                        stringa += sepHours
                        stringa += "XIN" & separationItem
                        stringa += separationItem & separationItem
                        stringa += sepHours
                        stringa += sepHours
                        stringa += sepHours
                        AssFiscale = ListAssFisc.Item(Trim(RigaFattura.CodiceIva))
                        stringa += Math.Truncate(AssFiscale.Aliquota) & separationItem
                        If Trim(AssFiscale.CodNatura) = "N4" Then
                            stringa += "Z"
                        ElseIf AssFiscale.Aliquota = 0 Then
                            stringa += "E"
                        Else
                            stringa += "S"
                        End If
                        stringa += apexa
                        Writer_file.WriteLine(stringa)

                        'destinatario indirizzo
                        Destinatario = New FunzioniElementi.AnagraficaElementi
                        If Not ListIntAlternativi.ContainsKey(Trim(TestataFattura.RifClieSped)) Then
                            Destinatario = ObjElementi.PrelevaAnagraficaElementi(DBDataRead, TestataFattura.RifClieSped, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaTutti, False, True, False, True, False)
                            If Trim(Destinatario.Codice) = "" Then
                                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.RifClieSped)
                            End If
                            ListIntAlternativi.Add(Trim(Destinatario.Codice), Destinatario)
                        Else
                            Destinatario = ListIntAlternativi.Item(Trim(TestataFattura.RifClieSped))
                        End If

                        Indirizzo2 = New FunzioniElementi.AnagraficaIndirizzo
                        ' Address priority: the header's IndirizzoClieSped when set, which must
                        ' exist; otherwise the delivery party's first address; otherwise the
                        ' invoice holder's first address. A result with code 0 writes no NAD+DP.
                        If TestataFattura.IndirizzoClieSped > 0 Then
                            Indirizzo2 = ObjElementi.PrelevaAnagraficaIndirizzo(DBDataRead, TestataFattura.IndirizzoClieSped)
                            If Not Indirizzo2.Codice > 0 Then
                                Throw New Exception("er_IndirizzoAlternativo")
                            End If
                        Else
                            If Not Destinatario.Indirizzi Is Nothing AndAlso Destinatario.Indirizzi.Count > 0 Then
                                Indirizzo2 = Destinatario.Indirizzi(0)
                            Else
                                If IntestatarioFattura.Indirizzi.Count > 0 Then
                                    Indirizzo2 = IntestatarioFattura.Indirizzi(0)
                                End If
                            End If
                        End If

                        If Indirizzo2.Codice > 0 Then
                            If PrimaVolta = True Then
                                progKey = progKey + 1
                                stringa = "NAD" & separationItem
                                stringa += "DP" & separationItem
                                ' In "standard" mode the party id is the GLN (possibly empty) with
                                ' qualifier 9. Other modes prefer the shop code with qualifier 92,
                                ' then the GLN with 9, then an empty id with 9.
                                If Trim(ObjAnagraficaFlusso.Modalita) = "standard" Then
                                    If Trim(Indirizzo2.CodiceGLN) <> "" Then
                                        stringa += Trim(Indirizzo2.CodiceGLN) & sepHours 'codice gln
                                    Else
                                        stringa += sepHours 'codice gln
                                    End If
                                    stringa += sepHours 'codice destinatario vuoto
                                    stringa += "9" & separationItem & separationItem
                                Else
                                    If TelnoVan.Extensions.StringExtensions.IsNotEmpty(Indirizzo2.CodiceNegozio) Then
                                        stringa += Trim(Indirizzo2.CodiceNegozio) & sepHours 'codice negozio
                                        stringa += sepHours 'codice destinatario vuoto
                                        stringa += "92" & separationItem & separationItem
                                    ElseIf TelnoVan.Extensions.StringExtensions.IsNotEmpty(Indirizzo2.CodiceGLN) Then
                                        stringa += Trim(Indirizzo2.CodiceGLN) & sepHours 'codice gln
                                        stringa += sepHours 'codice destinatario vuoto
                                        stringa += "9" & separationItem & separationItem
                                    Else
                                        stringa += sepHours 'codice gln
                                        stringa += sepHours 'codice destinatario vuoto
                                        stringa += "9" & separationItem & separationItem
                                    End If
                                End If
                                ' Unlike the buyer's address, only Via is written here, without
                                ' the house number and without the 35-character cut. The country
                                ' prefix is appended but does not replace
                                ' prefissoNazioneExtraPiva.
                                stringa += Utility.ValidateString(Indirizzo2.Descrizione, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem 'destinatario
                                stringa += Utility.ValidateString(Indirizzo2.Via, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem 'indirizzo
                                stringa += Utility.ValidateString(Indirizzo2.Localita, TelnoVan.TelnoVan.MatchType.InnerText) & separationItem 'città
                                stringa += Indirizzo2.Provincia & separationItem
                                stringa += Indirizzo2.CAP & separationItem
                                If (Indirizzo2.Nazione) > 0 Then
                                    strInsQuery = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                                    dbOdbCmd = New OdbcCommand(strInsQuery, DBDataRead)
                                    dbOdbCmd.Parameters.AddWithValue("@CODICE", Indirizzo2.Nazione.ToString)
                                    dbOdbDtrTable = New OdbcDataAdapter(dbOdbCmd)
                                    resultTable = New DataTable
                                    dbOdbDtrTable.Fill(resultTable)
                                    resultTableEnum = resultTable.Rows.GetEnumerator
                                    While resultTableEnum.MoveNext
                                        stringa += resultTableEnum.Current("PREFISSONAZIONE2").trim
                                    End While
                                End If
                                stringa += apexa
                                Writer_file.WriteLine(stringa)
                                PrimaVolta = False
                            End If

                        End If
                    Next
                End If
            End If

            progKey = progKey + 1
            ' UNS+S separates the line detail from the summary section.
            stringa = "UNS" & separationItem & "S" & apexa
            Writer_file.WriteLine(stringa)

            ' importo totale
            progKey = progKey + 1
            ' MOA+9 (and MOA+86 below) is Totale + TotaleImposte - vaScontoPag with two decimals.
            ' For example 100 + 22 - 2 gives 120.00.
            stringa = "MOA" & separationItem
            stringa += "9" & sepHours
            stringa += Double.Parse(((TestataFattura.Totale + TestataFattura.TotaleImposte) - TestataFattura.vaScontoPag)).ToString("N2", FormatoDecimali) & apexa
            Writer_file.WriteLine(stringa)

            ' totale lordo
            progKey = progKey + 1
            ' The gross amount summed from Normale lines only, with two decimals.
            stringa = "MOA" & separationItem
            stringa += "66" & sepHours
            stringa += ImportoTotDocLordo.ToString("N2", FormatoDecimali) & apexa
            Writer_file.WriteLine(stringa)

            progKey = progKey + 1
            stringa = "MOA" & separationItem
            stringa += "86" & sepHours
            stringa += Double.Parse(((TestataFattura.Totale + TestataFattura.TotaleImposte) - TestataFattura.vaScontoPag)).ToString("N2", FormatoDecimali) & apexa
            Writer_file.WriteLine(stringa)

            ' MOA+79 and MOA+125 both carry the header's Totale, and MOA+176 carries TotaleImposte
            ' with two decimals.
            progKey = progKey + 1
            stringa = "MOA" & separationItem
            stringa += "79" & sepHours
            stringa += TestataFattura.Totale.ToString("N", FormatoDecimali) & apexa
            Writer_file.WriteLine(stringa)

            progKey = progKey + 1
            stringa = "MOA" & separationItem
            stringa += "125" & sepHours
            stringa += TestataFattura.Totale.ToString("N", FormatoDecimali) & apexa
            Writer_file.WriteLine(stringa)

            progKey = progKey + 1
            stringa = "MOA" & separationItem
            stringa += "176" & sepHours
            stringa += TestataFattura.TotaleImposte.ToString("N2", FormatoDecimali) & apexa
            Writer_file.WriteLine(stringa)

            ' The invoice's VAT summary rows with a non-empty CODIVA are read for this company.
            ' Each row writes a TAX segment built like the line one, followed by MOA+124 with the
            ' tax (IMPOSTA) and MOA+125 with the taxable amount (IMPORTO).
            strInsQuery = "select CODIVA,IMPOSTA,IMPORTO from dt_fatven_coim WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=?"
            strInsQuery += " AND CODIVA<>'' "
            dbOdbCmd = New OdbcCommand(strInsQuery, DBDataRead)
            dbOdbCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            dbOdbCmd.Parameters.AddWithValue("@KFATTURA", TestataFattura.Chiave)
            dbOdbDtrTable = New OdbcDataAdapter(dbOdbCmd)
            resultTable = New DataTable
            dbOdbDtrTable.Fill(resultTable)
            resultTableEnum = resultTable.Rows.GetEnumerator
            While resultTableEnum.MoveNext
                Dim leggiamoIvaDocuelt As String = ""
                Dim lettoAliqDocuelt As String = ""

                AssFiscale = ListAssFisc.Item(resultTableEnum.Current("CODIVA"))
                progKey = progKey + 1
                stringa = "TAX" & separationItem
                stringa += "7" & separationItem
                stringa += "VAT" & sepHours
                stringa += sepHours
                stringa += "XIN" & separationItem
                stringa += separationItem & separationItem
                stringa += sepHours
                stringa += sepHours
                stringa += sepHours
                stringa += Math.Truncate(AssFiscale.Aliquota) & separationItem
                If Trim(AssFiscale.CodNatura) = "N4" Then
                    stringa += "Z"
                ElseIf AssFiscale.Aliquota = 0 Then
                    stringa += "E"
                Else
                    stringa += "S"
                End If
                stringa += apexa
                Writer_file.WriteLine(stringa)
                progKey = progKey + 1
                stringa = "MOA" & separationItem
                stringa += "124" & sepHours
                stringa += Decimal.Parse(resultTableEnum.Current("IMPOSTA")).ToString("N", FormatoDecimali) & apexa
                Writer_file.WriteLine(stringa)

                progKey = progKey + 1
                stringa = "MOA" & separationItem
                stringa += "125" & sepHours
                stringa += Decimal.Parse(resultTableEnum.Current("IMPORTO")).ToString("N", FormatoDecimali) & apexa
                Writer_file.WriteLine(stringa)

            End While

            ' A payment discount adds an allowance segment ALC+A with code EAB and its amount
            ' vaScontoPag as MOA+8. It is written only when ScontoPagamento is positive.
            If TestataFattura.ScontoPagamento > 0 Then
                progKey = progKey + 1
                stringa = "ALC" & separationItem
                stringa += "A" & separationItem & separationItem
                stringa += "1" & separationItem
                stringa += "EAB" & apexa
                Writer_file.WriteLine(stringa)

                progKey = progKey + 1
                stringa = "MOA" & separationItem
                stringa += "8" & sepHours
                stringa += TestataFattura.vaScontoPag.ToString("N", FormatoDecimali) & apexa
                Writer_file.WriteLine(stringa)
            End If

            progKey = progKey + 1
            ' UNT carries the progKey count and the invoice key used in UNH. UNZ then closes the
            ' interchange with a message count of 1 and the control reference given in UNB.
            stringa = "UNT" & separationItem
            stringa += progKey & separationItem
            stringa += TestataFattura.Chiave & apexa
            Writer_file.WriteLine(stringa)

            stringa = "UNZ" & separationItem & "1"
            stringa += separationItem & TestataFattura.Chiave & apexa
            Writer_file.WriteLine(stringa)

            ' Both streams are closed before SalvaFile so the file on disk is complete when it is
            ' archived. The Finally block closes Sw_File again, which a FileStream allows.
            Writer_file.Close()
            Sw_File.Close()

            ' The file is archived under its own name with category "DFLU", the invoice number,
            ' the current user and today's date as a yyyyMMdd integer. A key of zero or less is
            ' treated as failure.
            ChiaveFile = ObjDocu.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "INVOIC_" & TestataFattura.NumeroFattura & ".EDI", pathfile, 0, "", "DFLU", TestataFattura.NumeroFattura, "", "", Login.Utente, 0, "EDI", CInt(System.DateTime.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If ChiaveFile <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If
            ' The archived file is linked to the invoice under this flow code as "notacredito" for
            ' credit notes. Every other causal, debit notes included, is linked as
            ' "fatturavendita".
            If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                If Not ObjElementi.InserisciDocFlussoEDI(DBData, DBDataTran, TestataFattura.Chiave, ChiaveFile, ObjAnagraficaFlusso.Codice, "notacredito") Then
                    Throw New Exception("er_InserisciDocFlussoEDI_" & ChiaveFile)
                End If
            Else
                If Not ObjElementi.InserisciDocFlussoEDI(DBData, DBDataTran, TestataFattura.Chiave, ChiaveFile, ObjAnagraficaFlusso.Codice, "fatturavendita") Then
                    Throw New Exception("er_InserisciDocFlussoEDI_" & ChiaveFile)
                End If
            End If

            ' The temporary file is deleted only after a successful archive and link. Any
            ' exception before this point leaves it in the general area folder.
            System.IO.File.Delete(pathfile)
            ris = ""
        Catch ex As Exception
            ' The exception is logged and its message returned, or "errore generico" when the
            ' message is blank. No rollback happens here, so the caller decides what to do with
            ' its transactions.
            Utility.LogRecord(ex, Login.Utente)
            If Trim(ex.Message) <> "" Then
                ris = ex.Message
            Else
                ris = "errore generico"
            End If
        Finally
            ' Closes the file handle even when an exception left the writer open, so the file is
            ' not left locked.
            If Not (Sw_File Is Nothing) Then
                Sw_File.Close()
            End If
        End Try
        Return ris
    End Function
End Class
