' Turns one sales credit or debit note into a METEL fixed-width text file, one record per line,
' then archives that file and links it to the EDI flow. It first reads the header, its flagged
' notes, the holder, the billing customer, the causale and the payment type, caching lookups in
' Hashtables keyed by code, and stops with an error code when a required item is missing. It then
' writes the header records: TA, TB, TC for supplier, holder and bank, and TD for the payment
' discount and the payment terms. When the document has lines, a totals pass feeds the TE records,
' a per-line pass writes RA, RB, RC, RD and RE records, and the PA and PB summaries close the
' file. Only after the writer is closed is the file saved through SalvaFile inside the caller's
' transactions, linked to the EDI flow and deleted locally, and every failure is caught, logged
' and returned as text.
Imports System.IO
Imports System.Text
Imports TelnoVan

Partial Public Class ReportFileEDI

#Region "METEL NOTE DI CREDITO"

    ''' <summary>
    ''' Writes one METEL fixed-width file for the sales credit or debit note KDoc, saves it to the
    ''' archive and links it to the EDI flow. It returns "" on success, or an error code or message
    ''' on failure, and never throws. For validation failures DocConErrore receives the document
    ''' number.
    ''' </summary>
    Function GeneraFile_METEL_NoteCr(ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByRef DBArchivio As System.Data.Odbc.OdbcConnection, ByRef DBArchivioTran As System.Data.Odbc.OdbcTransaction _
                            , ByVal KDoc As String _
                            , ByRef DocConErrore As String _
                            , ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda _
                            , ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso _
                            ) As String
        ' MioStream is declared outside the Try so the Finally block can reach it. It stays
        ' Nothing until the file is opened, which is how Finally tells whether there is anything
        ' to close.
        Dim MioStream As FileStream = Nothing

        Try
            ' Each helper receives the same Login whose Azienda and Utente also feed the raw
            ' queries, the error log and the archive save further down. All reads go through
            ' DBDataRead; only the archive save and the EDI link use DBData and DBArchivio with
            ' their transactions.
            Dim ObjDocumentale As New FunzioniDocumentale(Me.Login)
            Dim objFunzioniElementi As New FunzioniElementi(Me.Login)
            Dim ObjFunzioniDDTVendita As New FunzioniDDTVendita(Me.Login)
            Dim ObjFunzioniFatturaVendita As New FunzioniFattureVendita(Me.Login)
            Dim ObjFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Me.Login)
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim objFunzioni As New FunzioniPegasoWeb(Me.Login)
            Dim ObjFunzioniModalitaPagamento As New FunzioniModalitaPagamento(Me.Login)
            Dim objFunzioniProdotto As New FunzioniProdotti(Me.Login)

            ' MsgErrore carries the at_ validation codes. Each one is thrown as an exception
            ' message and the Catch returns that message unchanged, so the caller receives the
            ' code itself, for example at_codmodpagflusso when the payment type has no METEL
            ' mapping.
            Dim MsgErrore As String = ""
            ' Receives the archive key from SalvaFile. A value of zero or below is treated as a
            ' failed save and stops the method before the EDI link is written.
            Dim ChiaveDocumento As Integer = 0
            ' Vuoto is never assigned again, so every Vuoto.PadRight(n, " ") yields exactly n
            ' spaces and every Vuoto.PadLeft(n, "0") yields n zeros. These calls build the blank
            ' and zero-filled fields of the fixed layout.
            Dim Vuoto As String = ""
            Dim sql As String = ""
            ' tracciamento is the record buffer. Each record starts by assigning its two-letter
            ' type, grows by concatenation field after field, and is written with one WriteLine.
            ' One line of the file is therefore one record, and the position of a field depends
            ' only on the widths appended before it.
            Dim tracciamento As String = ""
            ' The command, adapter, table and enumerator are shared by every raw query in the
            ' method. Each query builds new instances into the same variables, so nothing from an
            ' earlier query survives into the next one.
            Dim sqlComm As System.Data.Odbc.OdbcCommand = Nothing
            Dim DbDataAdapter As System.Data.Odbc.OdbcDataAdapter = Nothing
            Dim DataTable As DataTable = Nothing
            Dim EnumDataAusiliaria As IEnumerator(Of DataRow) = Nothing


            ' These structures start as empty instances and are replaced by the lookups below.
            ' TestataDDT and TestataOrdine are refilled line by line from their caches, and
            ' ProdottoUsato and Iva always hold the record of the line being written.
            Dim TestataFattura As New FunzioniFattureVendita.TestataFatturaVendita
            Dim Intestatario As New FunzioniElementi.AnagraficaElementi
            Dim ClienteFatturazione As New FunzioniElementi.AnagraficaElementi
            Dim CausaleVendita As New FunzioniAnagrafiche.CausaleVendita
            Dim ProdottoUsato As New FunzioniProdotti.Prodotto
            Dim Iva As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim TestataDDT As New FunzioniDDTVendita.TestataDDTVendita
            Dim TestataOrdine As New FunzioniOrdiniVendita.TestataOrdineVendita
            Dim ClienteSped As New FunzioniElementi.AnagraficaElementi
            Dim ModalitaPagamento As New FunzioniModalitaPagamento.ModalitaPagamento


            ' Per-call caches keyed by the trimmed code, or by the integer key for DDT and order
            ' headers, so each record is read at most once per file. A lookup that returns an
            ' empty code is never cached, because the method throws before the Add.
            Dim ArrNote As ArrayList = Nothing
            Dim AlIntesta As New Hashtable
            Dim AlCausale As New Hashtable
            Dim AlProdotto As New Hashtable
            Dim AlIva As New Hashtable
            Dim AlDocumento As New Hashtable
            Dim AlOrdine As New Hashtable
            Dim AlPagam As New Hashtable

            ' ModPagFlusso holds the METEL payment code found for the payment type. The three Gia
            ' flags make the DDT reference, the invoice reference and the RD party records appear
            ' once per file, and cont numbers the RE records within one line.
            Dim ModPagFlusso As String = ""
            Dim GiaDDTRif As Boolean = False
            Dim GiaRifFattura As Boolean = False
            Dim GiaDatiTrasporto As Boolean = False
            Dim cont As Integer = 0

            GiaDDTRif = False
            GiaRifFattura = False
            GiaDatiTrasporto = False

            'Carico la testata

            TestataFattura = ObjFunzioniFatturaVendita.RecuperaTestataFatturaVendita(DBDataRead, KDoc)

            ' A missing header stops the run before any file is created.
            If Not TestataFattura.Chiave > 0 Then
                ' A key of zero or below counts as missing. The message joins the er_ prefix with
                ' KDoc, so the caller can tell which document failed.
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & KDoc)
            End If

            ' The local name is fixed per document number. FileMode.Create overwrites a file left
            ' by an earlier run for the same number.
            Dim NomeFileLocale As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "EDIFA00F_" & TestataFattura.NumeroFattura & ".txt"

            ' The stream is kept in MioStream before the writer wraps it, so a failure anywhere
            ' after this point still reaches the Close in Finally. The path is handed to SalvaFile
            ' only after both the writer and the stream have been closed.
            MioStream = New FileStream(NomeFileLocale, FileMode.Create, FileAccess.Write)
            ' Windows-1252 is a single-byte code page, so every character takes one byte and the
            ' padded widths hold in bytes as well. Characters outside the code page are not
            ' written as themselves.
            Dim MiaStreamWriter As New StreamWriter(MioStream, System.Text.Encoding.GetEncoding(1252))

            tracciamento = ""
            ModPagFlusso = ""

            ' Scontoprincipale and ScontoSecon are reused for every number written, not only for
            ' discounts. The first holds the truncated integer part and the second the first five
            ' decimal digits, and each field pads them to its own widths.
            Dim Scontoprincipale As String = ""
            Dim ScontoSecon As String = ""

            ' Notes are requested in Html mode, which is why <BR/> tags are replaced below. Tutte
            ' returns every header note, and the FATTURA flag filters them in the loop.
            ArrNote = ObjFunzioniFatturaVendita.RecuperaNoteTestataFatturaVendita(DBDataRead, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

            ' Stays empty when no note is flagged FATTURA, and an empty value suppresses the TB
            ' record later.
            Dim Noteazienda As String = ""

            ' Only notes flagged FATTURA are sent. They are joined with single spaces and their
            ' <BR/> tags are turned into spaces.
            If ArrNote.Count > 0 Then
                For Each notarow As FunzioniCommenti.Nota In ArrNote

                    ' The flag is trimmed and lowered before the test, so "True" and " TRUE " both
                    ' pass. An empty flag value becomes "" and the note is skipped.
                    If (CStr(notarow.CampiCodice("FATTURA") & "")).ToString.Trim.ToLower = "true" Then
                        ' Each note is trimmed before its tags are replaced. For notes "A" and
                        ' "B<BR/>C" the text becomes " A B C", and TrimStart below removes the
                        ' leading space.
                        Noteazienda = Noteazienda & " " & (notarow.pa & "").Trim.Replace("<BR/>", " ")
                    End If

                Next

                ' Removes the space that was put before the first note.
                Noteazienda = Noteazienda.TrimStart

                ' The note is capped at 350 characters, the width of the text field in the TB
                ' record.
                If (Noteazienda & "").Trim.Length > 350 Then
                    ' The cut works on the trimmed text, so the result is exactly 350 characters
                    ' and the TB PadRight adds nothing to it.
                    Noteazienda = (Noteazienda & "").Trim.Substring(0, 350)
                End If
            End If


            ' AlIntesta is shared by the holder, the billing customer and the delivery customer.
            ' When two of them have the same code, the record already read is reused.
            If AlIntesta.ContainsKey((TestataFattura.IntestatarioOriginale & "").Trim) Then
                ' The holder is the first entry placed in AlIntesta, and the billing and delivery
                ' customers are looked up in the same table, so a customer with the holder's code
                ' reuses this record. The Object returned by Item is assigned without a cast,
                ' which VB allows only with Option Strict off.
                Intestatario = AlIntesta.Item((TestataFattura.IntestatarioOriginale & "").Trim)
            Else
                ' The holder is read with the RecuperaDefault address mode. Its Indirizzi list
                ' supplies the first address used by the TC IV record, its ParametriFlussi supply
                ' the EDI code that opens every record, and its Nazione picks the language of the
                ' note records.
                Intestatario = objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)

                ' An empty Codice is how each lookup in this method signals not found. The
                ' exception text pairs an er_ prefix with the missing key, here
                ' er_PrelevaAnagraficaElementi_ followed by the holder code, and the Catch returns
                ' it.
                If (Intestatario.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)
                End If

                ' The cache key is the code returned by the lookup, trimmed, which is the same
                ' form used for the ContainsKey test.
                AlIntesta.Add((Intestatario.Codice & "").Trim, Intestatario)
            End If

            ' Reads the billing customer only when its code is not already cached. Example: holder
            ' and billing customer both C001 means one read, and ClienteFatturazione reuses the
            ' holder's record. The billing customer supplies the bank fallback and the NAD code of
            ' the RD CN record.
            If Not AlIntesta.ContainsKey((TestataFattura.ClienteFatturazione & "").Trim) Then
                ClienteFatturazione = objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, TestataFattura.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)

                If (ClienteFatturazione.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.ClienteFatturazione)
                End If

                ' Cached under the returned code, so the delivery customer lookup later can reuse
                ' it when the codes match.
                AlIntesta.Add((ClienteFatturazione.Codice & "").Trim, ClienteFatturazione)
            Else
                ClienteFatturazione = AlIntesta.Item((TestataFattura.ClienteFatturazione & "").Trim)
            End If

            ' The causale decides the document code in the TA record. Its lookup follows the same
            ' cache pattern as the parties and fails with er_RecuperaCausaleVendita_ when the code
            ' is unknown.
            If AlCausale.ContainsKey((TestataFattura.Causale & "").Trim) Then
                CausaleVendita = AlCausale.Item((TestataFattura.Causale & "").Trim)
            Else
                CausaleVendita = ObjFunzioniAnagrafiche.RecuperaCausaleVendita(DBDataRead, TestataFattura.Causale)

                If (CausaleVendita.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
                End If

                AlCausale.Add((CausaleVendita.Codice & "").Trim, CausaleVendita)
            End If

            If AlPagam.ContainsKey((TestataFattura.ModalitaPagamento & "").Trim) Then
                ModalitaPagamento = AlPagam.Item((TestataFattura.ModalitaPagamento & "").Trim)
            Else
                ' The payment type supplies three values: TipologiaPagamento drives the METEL code
                ' query, while Codice and Descrizione fill the payment-terms TD record.
                ModalitaPagamento = ObjFunzioniModalitaPagamento.RecuperaModalitaPagamento(DBDataRead, TestataFattura.ModalitaPagamento, False)

                If (ModalitaPagamento.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaModalitaPagamento_" & TestataFattura.ModalitaPagamento)
                End If

                AlPagam.Add((ModalitaPagamento.Codice & "").Trim, ModalitaPagamento)
            End If

            ' The TA record opens the file with type, INVOIC, EDI code (20), sender UNB address
            ' (20), document number (17), date, document code (3), invoicing marker (3), payment
            ' qualifier (3), payment code (3) and currency (3).
            tracciamento = "TA"


            tracciamento = tracciamento & "INVOIC"


            ' Every record begins with the customer's EDI code padded to 20, then the document
            ' number padded to 17. An empty EDI code is reported as at_codedinonpresente, and the
            ' document number goes to DocConErrore.
            If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                ' PadRight only adds spaces and never shortens, so a value longer than 20
                ' characters is written whole and every later field moves right by the excess. The
                ' same holds for each PadRight in this method that has no length check before it.
                tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
            Else
                MsgErrore = "at_codedinonpresente"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            ' The sender address comes from the flow registry passed in, not from the company, and
            ' an empty value fails with at_indiunbmitt.
            If (ObjAnagraficaFlusso.IndirizzoUNBMitt & "").Trim <> "" Then
                tracciamento = tracciamento & (ObjAnagraficaFlusso.IndirizzoUNBMitt & "").Trim.ToString.PadRight(20, " ")
            Else
                MsgErrore = "at_indiunbmitt"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If


            ' The document number is written untrimmed here and in every later record, always
            ' padded to 17, so all records of one file carry the same 17 characters after the EDI
            ' code.
            tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")


            ' The date is appended without padding, so its text must already have the width the
            ' layout expects. The same value appears again in the payment discount TD record.
            tracciamento = tracciamento & TestataFattura.DataFattura.ToString

            ' The causale type selects the document code: 381 for NotaAccredito and 383 for
            ' NotaDebito. Other types add no code.
            If CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                tracciamento = tracciamento & "381"
            ElseIf CausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaDebito Then
                tracciamento = tracciamento & "383"
            End If


            ' A customer that uses electronic invoicing gets "58 "; otherwise "9  " is written.
            If Intestatario.ParametriFlussi.UtilizzaFattElettronica Then
                tracciamento = tracciamento & "58 "
            Else
                tracciamento = tracciamento & "9  "
            End If

            ' Picks the METEL payment code for the payment type. Only active rows count, and only
            ' those with no company or the current one. ExecuteScalar takes the first row, and no
            ' row gives "".
            sql = "SELECT CODMODPAGFLUSSO from an_modpag_tipoflu WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND  CODICEFLUSSO='METEL' AND CODICETIPOPAG=?"
            ' ODBC fills the ? markers by position, so the parameters must be added in the order
            ' of the markers: DITTA first, then CODICETIPOPAG. The @ names are not used for
            ' matching, and every raw query in this method follows the same rule.
            sqlComm = New System.Data.Odbc.OdbcCommand(sql, DBDataRead)
            sqlComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            sqlComm.Parameters.AddWithValue("@CODICETIPOPAG", (ModalitaPagamento.TipologiaPagamento & "").Trim)

            ' ExecuteScalar returns Nothing when no row matches and DBNull for a null column.
            ' Concatenation with "" turns both into "", which the check below rejects with
            ' at_codmodpagflusso.
            ModPagFlusso = CStr(sqlComm.ExecuteScalar() & "")

            If (ModPagFlusso & "").Trim = "" Then
                MsgErrore = "at_codmodpagflusso"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            ' Payment code "10" sets the qualifier "1  ", and every other code sets "35 ".
            If (ModPagFlusso & "").Trim = "10" Then
                tracciamento = tracciamento & "1  "

            Else
                tracciamento = tracciamento & "35 "
            End If

            ' Example: payment code "10" puts "1  " followed by "10 " into the record, while code
            ' "5" gives "35 " followed by "5  ".
            tracciamento = tracciamento & (ModPagFlusso & "").Trim.ToString.PadRight(3, " ")


            'codice valuta
            tracciamento = tracciamento & TestataFattura.Valuta.ToString.PadRight(3, " ")

            ' WriteLine ends the record with the writer's newline, Environment.NewLine by default.
            ' No separator is written between fields.
            MiaStreamWriter.WriteLine(tracciamento)


            ' The TB notes record is written only when at least one flagged note has text.
            If (Noteazienda & "").Trim <> "" Then
                ' TB layout: type, EDI code (20), document number (17), qualifier "1  ", language
                ' (3) and the 350-character note text.
                tracciamento = "TB"

                If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    MsgErrore = "at_codedinonpresente"
                    DocConErrore = TestataFattura.NumeroFattura
                    Throw New Exception(MsgErrore)
                End If

                tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                tracciamento = tracciamento & "1  "

                ' A holder whose country is 0 or 82 gets "IT " as the language, and every other
                ' country gets "EN ".
                If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                    tracciamento = tracciamento & "EN "
                Else
                    tracciamento = tracciamento & "IT "
                End If

                tracciamento = tracciamento & (Noteazienda).Trim.ToString.PadRight(350, " ")

                ' The TB record sits right after TA and before any TC record, and appears at most
                ' once per file.
                MiaStreamWriter.WriteLine(tracciamento)
            End If

            ' TC record with qualifier SU: the supplier data, taken from the company. Address,
            ' city, province, postcode and country prefix are required, and any of them missing
            ' fails with at_indirizzoazienda.
            tracciamento = "TC"

            ' The EDI code check is repeated in every record builder, and each failure sets
            ' DocConErrore to the document number before throwing at_codedinonpresente.
            If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
            Else
                MsgErrore = "at_codedinonpresente"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

            ' The company VAT number is written here with any country prefix still in place,
            ' padded to 35. The prefix-free copy follows after the country field.
            tracciamento = tracciamento & "SU "
            tracciamento = tracciamento & (ObjAzienda.PartitaIva & "").Trim.PadRight(35, " ")

            Dim RagSocFlussoPrimiCar As String = ""
            Dim RagSocFlussoSecondiCar As String = ""

            ' The name is spread over two 35-character fields. For 36 to 70 characters, the second
            ' field gets what is left after removing the first 35 characters. For longer names, it
            ' gets 35 characters starting at index 35.
            If (ObjAzienda.Descrizione & "").Trim.ToString.Length > 35 Then
                RagSocFlussoPrimiCar = (ObjAzienda.Descrizione & "").Trim.ToString.Substring(0, 35)

                If (ObjAzienda.Descrizione & "").Trim.Trim.ToString.Length > 70 Then
                    RagSocFlussoSecondiCar = (ObjAzienda.Descrizione & "").Trim.ToString.Substring(35, 35)
                Else
                    RagSocFlussoSecondiCar = (ObjAzienda.Descrizione & "").Trim.ToString.Replace(RagSocFlussoPrimiCar, "")
                End If
            Else
                RagSocFlussoPrimiCar = (ObjAzienda.Descrizione & "").Trim.ToString.PadRight(35, " ")
                RagSocFlussoSecondiCar = ""
            End If

            ' Both parts are at most 35 characters by construction, so after Trim and PadRight the
            ' name always takes exactly 70. Example: a 50-character name gives its first 35
            ' characters, then the last 15 padded to 35.
            tracciamento = tracciamento & (RagSocFlussoPrimiCar & "").Trim.PadRight(35, " ")
            tracciamento = tracciamento & (RagSocFlussoSecondiCar & "").Trim.PadRight(35, " ")


            ' The company fields come from ObjAzienda, passed in by the caller; they are not read
            ' from the database here.
            Dim indirizzo As String = (ObjAzienda.Indirizzo & "").Trim

            If (indirizzo & "").Trim = "" Then
                MsgErrore = "at_indirizzoazienda"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If


            ' The address always takes 70 characters. Over 70 it is cut. From 36 to 70 the rest
            ' after 35 characters fills the second field. Up to 35, the second field is blank.
            If (indirizzo & "").Trim.Length > 70 Then
                ' Over 70 characters the cut text fills both 35-character fields at once, with no
                ' split at a word boundary.
                tracciamento = tracciamento & (indirizzo & "").Trim.ToString.Substring(0, 70)
            ElseIf (indirizzo & "").Trim.Length > 35 Then
                tracciamento = tracciamento & (indirizzo & "").Trim.ToString.Substring(0, 35)
                tracciamento = tracciamento & (indirizzo & "").Trim.ToString.Replace((indirizzo & "").Trim.ToString.Substring(0, 35), "").PadRight(35, " ")
            Else
                tracciamento = tracciamento & (indirizzo & "").Trim.ToString.PadRight(35, " ")
                tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
            End If

            ' The city, province, postcode and country prefix all fail with the same
            ' at_indirizzoazienda code as the street, so the code alone does not say which company
            ' field is empty.
            If (ObjAzienda.Citta & "").Trim = "" Then
                MsgErrore = "at_indirizzoazienda"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            ' Longer values are cut and shorter ones padded, so city keeps 35 characters and
            ' province and postcode keep 9 each.
            If (ObjAzienda.Citta & "").Trim.Length > 35 Then
                tracciamento = tracciamento & (ObjAzienda.Citta & "").Trim.ToString.Substring(0, 35)
            Else
                tracciamento = tracciamento & (ObjAzienda.Citta & "").Trim.ToString.PadRight(35, " ")
            End If

            If (ObjAzienda.Provincia & "").Trim = "" Then
                MsgErrore = "at_indirizzoazienda"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            If (ObjAzienda.Provincia & "").Trim.Length > 9 Then
                tracciamento = tracciamento & (ObjAzienda.Provincia & "").Trim.ToString.Substring(0, 9)
            Else
                tracciamento = tracciamento & (ObjAzienda.Provincia & "").Trim.ToString.PadRight(9, " ")
            End If

            If (ObjAzienda.Cap & "").Trim = "" Then
                MsgErrore = "at_indirizzoazienda"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            If (ObjAzienda.Cap & "").Trim.Length > 9 Then
                tracciamento = tracciamento & (ObjAzienda.Cap & "").Trim.ToString.Substring(0, 9)
            Else
                tracciamento = tracciamento & (ObjAzienda.Cap & "").Trim.ToString.PadRight(9, " ")
            End If

            Dim GetPaese As String = ""

            ' The two-letter country prefix comes from an_nazioni. It fills the 3-character
            ' country field and is stripped from the VAT number.
            GetPaese = Utility.GetCodeValue(DBDataRead, "an_nazioni", ObjAzienda.Nazione, "CODICE", "PREFISSONAZIONE2", False, Nothing, "", -1).ToString

            ' An empty result from the an_nazioni lookup for the company's Nazione stops the file
            ' with at_indirizzoazienda.
            If (GetPaese & "").Trim = "" Then
                MsgErrore = "at_indirizzoazienda"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            ' The prefix takes 3 characters. Example: prefix "AB" and VAT number "AB123" give "AB
            ' " followed by "123" and 17 spaces.
            tracciamento = tracciamento & (GetPaese & "").Trim.PadRight(3, " ")
            ' Replace removes every occurrence of the prefix, not just a leading one.
            tracciamento = tracciamento & (ObjAzienda.PartitaIva & "").Trim.Replace(GetPaese, "").PadRight(20, " ")


            ' With no tax code, the stripped VAT number is written again, padded to 20. Otherwise
            ' the tax code is written trimmed.
            If (ObjAzienda.CodiceFiscale & "").Trim = "" Then
                tracciamento = tracciamento & (ObjAzienda.PartitaIva & "").Trim.Replace(GetPaese, "").PadRight(20, " ")
            Else
                ' Only the tax code is written unpadded, so the trailing blank fields start right
                ' after it. A 16-character tax code puts them 4 characters earlier than the
                ' 20-character VAT fallback would.
                tracciamento = tracciamento & (ObjAzienda.CodiceFiscale & "").Trim
            End If

            ' Trailing blank fields of fixed widths. Their number and widths keep the TC layout
            ' and must not change.
            tracciamento = tracciamento & Vuoto.PadRight(20, " ")

            tracciamento = tracciamento & Vuoto.PadRight(20, " ")
            tracciamento = tracciamento & Vuoto.PadRight(20, " ")
            tracciamento = tracciamento & Vuoto.PadRight(20, " ")

            tracciamento = tracciamento & Vuoto.PadRight(20, " ")
            tracciamento = tracciamento & Vuoto.PadRight(35, " ")

            tracciamento = tracciamento & Vuoto.PadRight(11, " ")
            tracciamento = tracciamento & Vuoto.PadRight(17, " ")
            tracciamento = tracciamento & Vuoto.PadRight(70, " ")
            tracciamento = tracciamento & Vuoto.PadRight(70, " ")
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(35, " ")

            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            ' The trailing blanks add 602 characters in all: five fields of 20, then 35, 11, 17,
            ' two of 70, 3, 3, 35, 3 and 255.
            tracciamento = tracciamento & Vuoto.PadRight(255, " ")

            MiaStreamWriter.WriteLine(tracciamento)


            'inseriamo l'IVA
            tracciamento = "TC"

            ' The second TC record describes the holder with the same layout as SU: qualifier IV,
            ' VAT number, name, address, city, province, postcode, country prefix, stripped VAT
            ' number, tax code and the same trailing blanks.
            If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
            Else
                MsgErrore = "at_codedinonpresente"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

            ' The holder's VAT number is written whole, padded to 35, before the split name.
            tracciamento = tracciamento & "IV "

            tracciamento = tracciamento & (Intestatario.PartitaIVA & "").Trim.PadRight(35, " ")

            RagSocFlussoPrimiCar = ""
            RagSocFlussoSecondiCar = ""

            ' Same two-field split as the company name: up to 35 characters fill only the first
            ' field, and over 70 the second takes the characters from index 35 to 69.
            If (Intestatario.RagioneSociale & "").Trim.ToString.Length > 35 Then
                RagSocFlussoPrimiCar = (Intestatario.RagioneSociale & "").Trim.ToString.Substring(0, 35)

                If (Intestatario.RagioneSociale & "").Trim.Trim.ToString.Length > 70 Then
                    RagSocFlussoSecondiCar = (Intestatario.RagioneSociale & "").Trim.ToString.Substring(35, 35)
                Else
                    RagSocFlussoSecondiCar = (Intestatario.RagioneSociale & "").Trim.ToString.Replace(RagSocFlussoPrimiCar, "")
                End If
            Else
                RagSocFlussoPrimiCar = (Intestatario.RagioneSociale & "").Trim.ToString.PadRight(35, " ")
                RagSocFlussoSecondiCar = ""
            End If

            tracciamento = tracciamento & (RagSocFlussoPrimiCar & "").Trim.PadRight(35, " ")
            tracciamento = tracciamento & (RagSocFlussoSecondiCar & "").Trim.PadRight(35, " ")


            ' Uses the holder's first address and expects the list to hold at least one entry.
            Dim rifval As FunzioniElementi.AnagraficaIndirizzo = CType(Intestatario.Indirizzi(0), FunzioniElementi.AnagraficaIndirizzo)

            ' Street and house number are joined with a space, so two empty values give " ", which
            ' the check below trims to empty.
            indirizzo = (rifval.Via & "").Trim & " " & (rifval.Civico & "").Trim

            ' The code at_indirizzointestatario keeps holder address problems apart from company
            ' ones. If Indirizzi is empty, indexing it above throws instead, and the Catch returns
            ' that exception's text rather than this code.
            If (indirizzo & "").Trim = "" Then
                MsgErrore = "at_indirizzointestatario"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            If (indirizzo & "").Trim.Length > 70 Then
                tracciamento = tracciamento & (indirizzo & "").Trim.ToString.Substring(0, 70)
            ElseIf (indirizzo & "").Trim.Length > 35 Then
                tracciamento = tracciamento & (indirizzo & "").Trim.ToString.Substring(0, 35)
                tracciamento = tracciamento & (indirizzo & "").Trim.ToString.Replace((indirizzo & "").Trim.ToString.Substring(0, 35), "").PadRight(35, " ")
            Else
                tracciamento = tracciamento & (indirizzo & "").Trim.ToString.PadRight(35, " ")
                tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
            End If

            ' Localita plays the role of the company's Citta, with the same 35-character width and
            ' the same cut or pad.
            If (rifval.Localita & "").Trim = "" Then
                MsgErrore = "at_indirizzointestatario"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            If (rifval.Localita & "").Trim.Length > 35 Then
                tracciamento = tracciamento & (rifval.Localita & "").Trim.ToString.Substring(0, 35)
            Else
                tracciamento = tracciamento & (rifval.Localita & "").Trim.ToString.PadRight(35, " ")
            End If

            If (rifval.Provincia & "").Trim = "" Then
                MsgErrore = "at_indirizzointestatario"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            If (rifval.Provincia & "").Trim.Length > 9 Then
                tracciamento = tracciamento & (rifval.Provincia & "").Trim.ToString.Substring(0, 9)
            Else
                tracciamento = tracciamento & (rifval.Provincia & "").Trim.ToString.PadRight(9, " ")
            End If

            If (rifval.CAP & "").Trim = "" Then
                MsgErrore = "at_indirizzointestatario"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            If (rifval.CAP & "").Trim.Length > 9 Then
                tracciamento = tracciamento & (rifval.CAP & "").Trim.ToString.Substring(0, 9)
            Else
                tracciamento = tracciamento & (rifval.CAP & "").Trim.ToString.PadRight(9, " ")
            End If

            GetPaese = ""
            ' The country comes from the address, rifval.Nazione, while the TB and RB language
            ' choice uses Intestatario.Nazione, so the two can differ.
            GetPaese = Utility.GetCodeValue(DBDataRead, "an_nazioni", rifval.Nazione, "CODICE", "PREFISSONAZIONE2", False, Nothing, "", -1).ToString

            If (GetPaese & "").Trim = "" Then
                MsgErrore = "at_indirizzointestatario"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            tracciamento = tracciamento & (GetPaese & "").Trim.PadRight(3, " ")
            ' The prefix stripped from the holder's VAT number is the one of the address country.
            ' Example: prefix "AB" and VAT number "AB999" write "999" padded to 20.
            tracciamento = tracciamento & (Intestatario.PartitaIVA & "").Trim.Replace(GetPaese, "").PadRight(20, " ")

            If (Intestatario.CodiceFiscale & "").Trim = "" Then
                tracciamento = tracciamento & (Intestatario.PartitaIVA & "").Trim.Replace(GetPaese, "").PadRight(20, " ")
            Else
                ' As in the SU record, the tax code is unpadded, so its length moves the trailing
                ' blanks.
                tracciamento = tracciamento & (Intestatario.CodiceFiscale & "").Trim
            End If

            ' The same 602 trailing blank characters as in the SU record close the IV record.
            tracciamento = tracciamento & Vuoto.PadRight(20, " ")

            tracciamento = tracciamento & Vuoto.PadRight(20, " ")
            tracciamento = tracciamento & Vuoto.PadRight(20, " ")
            tracciamento = tracciamento & Vuoto.PadRight(20, " ")

            tracciamento = tracciamento & Vuoto.PadRight(20, " ")
            tracciamento = tracciamento & Vuoto.PadRight(35, " ")

            tracciamento = tracciamento & Vuoto.PadRight(11, " ")
            tracciamento = tracciamento & Vuoto.PadRight(17, " ")
            tracciamento = tracciamento & Vuoto.PadRight(70, " ")
            tracciamento = tracciamento & Vuoto.PadRight(70, " ")
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(35, " ")

            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(255, " ")

            MiaStreamWriter.WriteLine(tracciamento)

            ' Set to True only when one of the bank lookups returns a non-empty Codice. It gates
            ' the BF record and nothing else.
            Dim filetedesco As Boolean = False

            'Controllo se mandare la banca 

            Dim Banca As FunzioniAnagrafiche.Banca
            ' The bank on the document comes first. Failing that, the billing customer's bank is
            ' used when it has financial attributes. The BF record is written only when one of the
            ' two lookups finds a bank.
            Banca = ObjFunzioniAnagrafiche.RecuperaBanca(DBDataRead, TestataFattura.BancaCliente)

            If (Banca.Codice & "").Trim = "" Then

                ' The fallback needs both a positive AttributiFinanziari.Codice and a bank code.
                ' The bank code is compared untrimmed, so a value of spaces passes this test and
                ' is looked up.
                If ClienteFatturazione.AttributiFinanziari.Codice > 0 AndAlso ClienteFatturazione.AttributiFinanziari.Banca <> "" Then
                    ' This second lookup replaces the empty result of the first. If it also comes
                    ' back empty, filetedesco stays False and no BF record is written.
                    Banca = ObjFunzioniAnagrafiche.RecuperaBanca(DBDataRead, ClienteFatturazione.AttributiFinanziari.Banca)

                    If (Banca.Codice & "").Trim <> "" Then
                        filetedesco = True
                    End If

                End If

            Else
                filetedesco = True
            End If


            If filetedesco Then

                ' The BF record reuses the TC party layout with the bank in place of a company.
                tracciamento = "TC"

                If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    MsgErrore = "at_codedinonpresente"
                    DocConErrore = TestataFattura.NumeroFattura
                    Throw New Exception(MsgErrore)
                End If

                tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

                ' Qualifier BF, then the bank identifier. Example: CAB "11111" and ABI "22222"
                ' write "1111122222" followed by 25 spaces.
                tracciamento = tracciamento & "BF "

                ' CAB and ABI are joined in that order into a single 35-character identifier.
                tracciamento = tracciamento & ((Banca.Cab & "").Trim & (Banca.Abi & "").Trim).Trim.PadRight(35, " ")

                RagSocFlussoPrimiCar = ""
                RagSocFlussoSecondiCar = ""

                If (Banca.Descrizione & "").Trim.ToString.Length > 35 Then
                    RagSocFlussoPrimiCar = (Banca.Descrizione & "").Trim.ToString.Substring(0, 35)

                    If (Banca.Descrizione & "").Trim.Trim.ToString.Length > 70 Then
                        RagSocFlussoSecondiCar = (Banca.Descrizione & "").Trim.ToString.Substring(35, 35)
                    Else
                        RagSocFlussoSecondiCar = (Banca.Descrizione & "").Trim.ToString.Replace(RagSocFlussoPrimiCar, "")
                    End If
                Else
                    RagSocFlussoPrimiCar = (Banca.Descrizione & "").Trim.ToString.PadRight(35, " ")
                    RagSocFlussoSecondiCar = ""
                End If

                tracciamento = tracciamento & (RagSocFlussoPrimiCar & "").Trim.PadRight(35, " ")
                tracciamento = tracciamento & (RagSocFlussoSecondiCar & "").Trim.PadRight(35, " ")

                ' These five blanks, 35, 35, 35, 9 and 9, stand where the SU and IV records hold
                ' the two address fields, city, province and postcode, so the following fields
                ' keep the same columns.
                tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(9, " ")
                tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(9, " ")

                ' The bank country is always written as "IT ", whatever the bank's data.
                tracciamento = tracciamento & "IT "

                ' Blanks in place of the VAT and tax-code fields. Unlike the SU and IV records,
                ' the tax-code slot here is padded to 20, so the trailing blocks sit at fixed
                ' positions.
                tracciamento = tracciamento & (Vuoto & "").Trim.PadRight(20, " ")
                tracciamento = tracciamento & (Vuoto & "").Trim.PadRight(20, " ")

                ' From here the layout repeats the SU and IV trailing blanks, except that the
                ' first 70-character block carries the bank name.
                tracciamento = tracciamento & Vuoto.PadRight(20, " ")

                tracciamento = tracciamento & Vuoto.PadRight(20, " ")
                tracciamento = tracciamento & Vuoto.PadRight(20, " ")
                tracciamento = tracciamento & Vuoto.PadRight(20, " ")

                tracciamento = tracciamento & Vuoto.PadRight(20, " ")
                tracciamento = tracciamento & Vuoto.PadRight(35, " ")

                tracciamento = tracciamento & Vuoto.PadRight(11, " ")
                tracciamento = tracciamento & Vuoto.PadRight(17, " ")

                ' The bank name is written again here, in a 70-character field.
                If (Banca.Descrizione & "").Trim.ToString.Length > 70 Then
                    RagSocFlussoPrimiCar = (Banca.Descrizione & "").Trim.ToString.Substring(0, 70)
                Else
                    RagSocFlussoPrimiCar = (Banca.Descrizione & "").Trim.ToString.PadRight(70, " ")
                End If

                ' Example: a 90-character bank name is cut to 70, and a 40-character one is padded
                ' with 30 spaces.
                tracciamento = tracciamento & (RagSocFlussoPrimiCar & "").Trim.PadRight(70, " ")
                tracciamento = tracciamento & Vuoto.PadRight(70, " ")
                tracciamento = tracciamento & Vuoto.PadRight(3, " ")
                tracciamento = tracciamento & Vuoto.PadRight(3, " ")
                tracciamento = tracciamento & Vuoto.PadRight(35, " ")

                tracciamento = tracciamento & Vuoto.PadRight(3, " ")
                tracciamento = tracciamento & Vuoto.PadRight(255, " ")

                MiaStreamWriter.WriteLine(tracciamento)

            End If

            'Inseriamo lo sconto
            If TestataFattura.ScontoPagamento <> 0 Then
                ' Written only for a non-zero payment discount; a negative value also passes the
                ' test.
                tracciamento = "TD"

                If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    MsgErrore = "at_codedinonpresente"
                    DocConErrore = TestataFattura.NumeroFattura
                    Throw New Exception(MsgErrore)
                End If

                tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

                tracciamento = tracciamento & "22 "

                ' The 17-character "ZZZ" qualifier and the fixed 35-character text "SCONTO
                ' PAGAMENTO" take the places where the payment-terms TD record puts "COD" and the
                ' payment code.
                tracciamento = tracciamento & "ZZZ              "
                tracciamento = tracciamento & "SCONTO PAGAMENTO                   "

                tracciamento = tracciamento & Vuoto.Trim.ToString.PadRight(35, " ")

                ' After the four 3-character blanks, this record fills the slots that the
                ' payment-terms TD leaves blank: the date, "12 " with a 10-character percentage,
                ' then "52 " with an 18-character amount.
                tracciamento = tracciamento & "   "
                tracciamento = tracciamento & "   "
                tracciamento = tracciamento & "   "
                tracciamento = tracciamento & "   "
                tracciamento = tracciamento & TestataFattura.DataFattura


                tracciamento = tracciamento & "12 "

                ' The percentage goes into a 10-character field: five integer digits, then five
                ' decimal digits. A 3.5 percent discount becomes "00003" plus "50000".
                Scontoprincipale = CStr(System.Math.Truncate(TestataFattura.ScontoPagamento))
                ' PadLeft keeps leading zeros in the decimal part: 3.05 gives 5000, written
                ' "05000", so the field reads "00003" followed by "05000". The later PadRight adds
                ' nothing because the string already has five digits.
                ScontoSecon = Math.Truncate(Math.Abs(CDec(TestataFattura.ScontoPagamento) - Math.Truncate(CDec(TestataFattura.ScontoPagamento))) * 100000D).ToString.PadLeft(5, "0")

                If ScontoSecon.ToString.Length > 5 Then
                    ScontoSecon = ScontoSecon.Substring(0, 5)
                End If


                ' Five integer digits plus five decimal digits make the 10-character percentage
                ' field.
                tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                tracciamento = tracciamento & "52 "


                ' vaScontoPag is the discount amount, formatted like the other amounts. It also
                ' reduces the first and third PA totals.
                Scontoprincipale = CStr(System.Math.Truncate(TestataFattura.vaScontoPag))
                ScontoSecon = Math.Truncate(Math.Abs(CDec(TestataFattura.vaScontoPag) - Math.Truncate(CDec(TestataFattura.vaScontoPag))) * 100000D).ToString.PadLeft(5, "0")


                If ScontoSecon.ToString.Length > 5 Then
                    ScontoSecon = ScontoSecon.Substring(0, 5)
                End If


                ' The discount amount uses 13 integer digits and 5 decimal digits, for 18
                ' characters in all.
                tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                ' This discount TD always comes before the payment-terms TD.
                MiaStreamWriter.WriteLine(tracciamento)

            End If

            ' The payment-terms TD record is always written, with the payment code and a
            ' description cut or padded to 35 characters.
            tracciamento = "TD"

            If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
            Else
                MsgErrore = "at_codedinonpresente"
                DocConErrore = TestataFattura.NumeroFattura
                Throw New Exception(MsgErrore)
            End If

            tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

            ' Qualifier "7  " and the 17-character "COD" marker precede the payment code.
            tracciamento = tracciamento & "7  "

            tracciamento = tracciamento & "COD              "

            ' The payment code is padded but not cut, while the description below is cut to 35.
            tracciamento = tracciamento & (ModalitaPagamento.Codice & "").Trim.ToString.PadRight(35, " ")

            If (ModalitaPagamento.Descrizione & "").Trim.Length > 35 Then
                tracciamento = tracciamento & (ModalitaPagamento.Descrizione & "").Trim.Substring(0, 35)
            Else
                tracciamento = tracciamento & (ModalitaPagamento.Descrizione & "").Trim.ToString.PadRight(35, " ")
            End If

            ' Nine blank fields, 54 characters in all: 3, 3, 3, 3, 8, 3, 10, 3 and 18. They match
            ' the slots that the discount TD fills with date, "12 ", percentage, "52 " and amount.
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(8, " ")
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(10, " ")
            tracciamento = tracciamento & Vuoto.PadRight(3, " ")
            tracciamento = tracciamento & Vuoto.PadRight(18, " ")

            MiaStreamWriter.WriteLine(tracciamento)

            'variabili per note di accredito
            Dim AlCodprodVoceSpesa As New Hashtable
            ' totaleprodotto feeds the second PA amount, VaTotescOmag the gift TE and the third PA
            ' amount, and vaScontoTotaleTestata the discount TE. GiaOmaggio and GiaSconti decide
            ' whether those two TE records appear at all.
            Dim totaleprodotto As Decimal = 0
            Dim VaTotescOmag As Decimal = 0
            Dim GiaOmaggio As Boolean = False
            Dim GiaSconti As Boolean = False
            Dim vaScontoTotaleTestata As Decimal = 0
            Dim DescrizioneSconto As String = ""
            Dim VaPrezzoNetto As Boolean = False

            ' First pass over the lines, used only to gather header totals. Comment lines are
            ' summed per product and description into AlCodprodVoceSpesa and into totaleprodotto.
            ' SCONTO and LBSCONTO goods lines are summed into vaScontoTotaleTestata. Any other
            ' goods line sets VaPrezzoNetto. Gift lines of any type are summed into VaTotescOmag.
            Dim arrRighe As ArrayList = ObjFunzioniFatturaVendita.RecuperaRigheFatturaVendita(DBDataRead, TestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")

            ' With no lines, everything up to the totals is skipped: no TE, RA or RB records, and
            ' no PA or PB records. The file then holds only the header records written above.
            If arrRighe.Count > 0 Then

                ' Nothing is written during this pass; it only fills the totals and flags above.
                For Each RigaFatt As FunzioniFattureVendita.RigaFattura In arrRighe

                    ' Lines of other types, such as MARGINE, add to none of these totals, apart
                    ' from the gift total when flagged.
                    If RigaFatt.TipoRiga = TipoRigaCicloAttivo.Commento Then
                        ' Comment lines with the same product code and the same description are
                        ' merged into one charge, with their VaTot values added together.
                        If AlCodprodVoceSpesa.ContainsKey((RigaFatt.Prodotto & "").Trim & "-" & RigaFatt.DescrizioneProdotto) Then
                            ' The key joins the trimmed product code, a hyphen and the untrimmed
                            ' description. Example: two comment lines "TR" with description
                            ' "Trasporto" and VaTot 10 and 5 give one entry "TR-Trasporto" worth
                            ' 15. The += on the Object value relies on late binding.
                            AlCodprodVoceSpesa((RigaFatt.Prodotto & "").Trim & "-" & RigaFatt.DescrizioneProdotto) += RigaFatt.VaTot
                        Else
                            AlCodprodVoceSpesa.Add((RigaFatt.Prodotto & "").Trim & "-" & RigaFatt.DescrizioneProdotto, RigaFatt.VaTot)
                        End If

                        totaleprodotto = totaleprodotto + RigaFatt.VaTot

                    ElseIf RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce Then
                        ' The match is exact and case-sensitive on the trimmed code, so "sconto"
                        ' counts as an ordinary goods line.
                        If (RigaFatt.Prodotto & "").Trim = "SCONTO" OrElse (RigaFatt.Prodotto & "").Trim = "LBSCONTO" Then
                            GiaSconti = True
                            vaScontoTotaleTestata = vaScontoTotaleTestata + RigaFatt.VaTot
                            ' With several discount lines, the TE discount record carries the
                            ' description of the last one read, while the amount is the sum of all
                            ' of them.
                            DescrizioneSconto = RigaFatt.DescrizioneProdotto
                        Else
                            ' One such line is enough to make the second PA amount leave out the
                            ' comment-line total.
                            VaPrezzoNetto = True
                        End If
                    End If

                    ' Gift lines are counted whatever their type, so a discount or comment line
                    ' marked Omaggio also adds here.
                    If RigaFatt.Omaggio Then
                        GiaOmaggio = True
                        VaTotescOmag = VaTotescOmag + RigaFatt.VaTot
                    End If

                Next

                Dim ValoreScontoOrdine As Decimal

                'inseriamo lo sconto in testata
                If GiaSconti Then
                    ' One TE record carries the total of all discount lines as a deduction ("N  ",
                    ' "DI ").
                    tracciamento = "TE"

                    If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                        tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                    Else
                        MsgErrore = "at_codedinonpresente"
                        DocConErrore = TestataFattura.NumeroFattura
                        Throw New Exception(MsgErrore)
                    End If

                    tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

                    ' Every TE record shares one layout after the document number: indicator (3),
                    ' sequence "000", code (3), amount (18), 10 blanks, description (35) and 35
                    ' blanks.
                    tracciamento = tracciamento & "N  "
                    tracciamento = tracciamento & "000"
                    tracciamento = tracciamento & "DI "

                    ' The summed discount is turned into a string and parsed back in the current
                    ' culture, then made positive with Abs. The file therefore carries the
                    ' discount's size without a sign.
                    ValoreScontoOrdine = System.Math.Abs(Decimal.Parse(CStr(vaScontoTotaleTestata)))
                    ' Example: discount lines of -10 and -2.5 sum to -12.5, written as
                    ' "0000000000012" followed by "50000".
                    Scontoprincipale = CStr(System.Math.Truncate(ValoreScontoOrdine))
                    ScontoSecon = Math.Truncate(Math.Abs(CDec(ValoreScontoOrdine) - Math.Truncate(CDec(ValoreScontoOrdine))) * 100000D).ToString.PadLeft(5, "0")

                    If ScontoSecon.ToString.Length > 5 Then
                        ScontoSecon = ScontoSecon.Substring(0, 5)
                    End If

                    tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                    tracciamento = tracciamento & Vuoto.Trim.PadRight(10, " ")
                    ' DescrizioneSconto is padded but not cut, so a description over 35 characters
                    ' is written whole.
                    tracciamento = tracciamento & DescrizioneSconto.ToString.PadRight(35, " ")
                    tracciamento = tracciamento & Vuoto.PadRight(35, " ")

                    MiaStreamWriter.WriteLine(tracciamento)
                End If

                'inseriamo gli omaggi in testata
                If GiaOmaggio Then
                    tracciamento = "TE"

                    If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                        tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                    Else
                        MsgErrore = "at_codedinonpresente"
                        DocConErrore = TestataFattura.NumeroFattura
                        Throw New Exception(MsgErrore)
                    End If

                    tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

                    ' Indicator "A  " and code OMA mark the gift record, against "N  " and DI for
                    ' the discount record.
                    tracciamento = tracciamento & "A  "
                    tracciamento = tracciamento & "000"
                    tracciamento = tracciamento & "OMA"

                    ' Unlike the discount and charge TE records, the gift total is formatted
                    ' without Abs.
                    Scontoprincipale = CStr(System.Math.Truncate(VaTotescOmag))
                    ScontoSecon = Math.Truncate(Math.Abs(CDec(VaTotescOmag) - Math.Truncate(CDec(VaTotescOmag))) * 100000D).ToString.PadLeft(5, "0")

                    If ScontoSecon.ToString.Length > 5 Then
                        ScontoSecon = ScontoSecon.Substring(0, 5)
                    End If

                    tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                    tracciamento = tracciamento & Vuoto.Trim.PadRight(10, " ")
                    ' The gift TE carries no description text.
                    tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")
                    tracciamento = tracciamento & Vuoto.PadRight(35, " ")

                    MiaStreamWriter.WriteLine(tracciamento)
                End If

                Dim ElencoProVoceSpesa As IDictionaryEnumerator
                Dim VoceSpesa As DictionaryEntry
                Dim IndicatoreVoceSpesa As String
                Dim CodiceVoceSpesa As String
                Dim ValoreVoceSpesa As Decimal

                'inseriamo le voci di spesa in testata
                If AlCodprodVoceSpesa.Count > 0 Then
                    ' Hashtable enumeration order is not defined. The charge TE records therefore
                    ' come out in no guaranteed order, and two runs may order them differently.
                    ElencoProVoceSpesa = AlCodprodVoceSpesa.GetEnumerator()

                    ' One TE record per distinct key of AlCodprodVoceSpesa, in the Hashtable's own
                    ' order.
                    While ElencoProVoceSpesa.MoveNext()
                        VoceSpesa = CType(ElencoProVoceSpesa.Current, DictionaryEntry)

                        tracciamento = "TE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

                        IndicatoreVoceSpesa = ""
                        CodiceVoceSpesa = ""

                        sql = "select CODIFICAFLUSSO,INDICATORE from an_vocispesa_tipoflu WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICEFLUSSO='METEL' "

                        sql = sql & " AND CODICEVOCESPESA=?"

                        ' The mapping is queried once per charge key, with the company and the
                        ' code part of the key as parameters in marker order.
                        sqlComm = New System.Data.Odbc.OdbcCommand(sql, DBDataRead)
                        sqlComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        ' The key was built as product code, hyphen, description. Splitting on "-"
                        ' takes the code only up to the first hyphen, so a charge code containing
                        ' a hyphen would be looked up by its first segment.
                        sqlComm.Parameters.AddWithValue("@CODICEVOCESPESA", VoceSpesa.Key.ToString.Split(Chr(45))(0))
                        DbDataAdapter = New System.Data.Odbc.OdbcDataAdapter(sqlComm)
                        DataTable = New DataTable()
                        DbDataAdapter.Fill(DataTable)

                        EnumDataAusiliaria = DataTable.Rows.GetEnumerator()

                        ' When several mapping rows match, the last one wins. With none, the
                        ' indicator and code stay blank.
                        While EnumDataAusiliaria.MoveNext()
                            IndicatoreVoceSpesa = CStr((EnumDataAusiliaria.Current("INDICATORE") & "").trim)
                            CodiceVoceSpesa = CStr((EnumDataAusiliaria.Current("CODIFICAFLUSSO") & "").trim)
                        End While

                        ' Indicator and METEL charge code come from the mapping row. A charge with
                        ' no mapping writes blanks in both 3-character fields but is still sent.
                        tracciamento = tracciamento & IndicatoreVoceSpesa.Trim.ToString.PadRight(3, " ")
                        tracciamento = tracciamento & "000"
                        tracciamento = tracciamento & (CodiceVoceSpesa & "").Trim.ToString.PadRight(3, " ")

                        ' As for the discount, the summed charge is written without its sign.
                        ValoreVoceSpesa = System.Math.Abs(Decimal.Parse(CStr(VoceSpesa.Value)))
                        ' Example: a charge total of 15.25 writes "0000000000015" followed by
                        ' "25000".
                        Scontoprincipale = CStr(System.Math.Truncate(ValoreVoceSpesa))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(ValoreVoceSpesa) - Math.Truncate(CDec(ValoreVoceSpesa))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                        tracciamento = tracciamento & Vuoto.Trim.PadRight(10, " ")
                        ' Only the text between the first and second hyphen of the key is written
                        ' as the description. Anything after a further hyphen is dropped.
                        tracciamento = tracciamento & VoceSpesa.Key.ToString.Split(Chr(45))(1).ToString.PadRight(35, " ")
                        ' Every key was built with a hyphen, so the Split above always has an
                        ' index 1, and an empty description gives 35 spaces. These 35 blanks close
                        ' the TE record.
                        tracciamento = tracciamento & Vuoto.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)
                    End While
                End If

                Dim arrNoteRighe As ArrayList
                Dim NoteRiga As String

                'riga descrittiva

                For Each RigaFatt As FunzioniFattureVendita.RigaFattura In arrRighe

                    ' Only line notes flagged RIPORTASUFATTURA are sent. They are joined with
                    ' spaces and capped at 350 characters, like the header notes.
                    arrNoteRighe = ObjFunzioniFatturaVendita.RecuperaNoteRigaFattura(DBDataRead, RigaFatt.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    ' NoteRiga is reset for every line, so the notes of one line never carry into
                    ' the next line's RB record.
                    NoteRiga = ""

                    If arrNoteRighe.Count > 0 Then
                        For Each notarow As FunzioniCommenti.Nota In arrNoteRighe

                            ' Line notes use the RIPORTASUFATTURA flag, not the FATTURA flag of
                            ' the header notes, with the same trim and case-insensitive test.
                            If (CStr(notarow.CampiCodice("RIPORTASUFATTURA") & "")).ToString.Trim.ToLower = "true" Then

                                NoteRiga = NoteRiga & " " & (notarow.pa & "").Trim.Replace("<BR/>", " ")
                            End If

                        Next

                        NoteRiga = NoteRiga.TrimStart
                        If (NoteRiga & "").Trim.Length > 350 Then
                            NoteRiga = (NoteRiga & "").Trim.Substring(0, 350)
                        End If
                    End If


                    ' VAT data is cached per code. A code that cannot be found stops the file.
                    If AlIva.ContainsKey((RigaFatt.CodiceIva & "").Trim) Then
                        Iva = CType(AlIva.Item((RigaFatt.CodiceIva & "").Trim), FunzioniAnagrafiche.AssoggettamentoFiscale)
                    Else
                        ' The VAT code is trimmed before the lookup, and the record is cached
                        ' under its returned code. The rate written in RA and the PB grouping both
                        ' read from this cache.
                        Iva = ObjFunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBDataRead, (RigaFatt.CodiceIva & "").Trim)
                        If (Iva.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & RigaFatt.CodiceIva)
                        Else
                            AlIva.Add((Iva.Codice & "").Trim, Iva)
                        End If
                    End If


                    'recupero testata DDT e ordine 
                    If RigaFatt.ChiaveDDT > 0 Then


                        ' A line may carry a DDT key, an order key, both or neither; keys of zero
                        ' or below skip the lookup.
                        If AlDocumento.ContainsKey((RigaFatt.ChiaveDDT)) Then
                            TestataDDT = CType(AlDocumento.Item(RigaFatt.ChiaveDDT), FunzioniDDTVendita.TestataDDTVendita)

                        Else
                            TestataDDT = ObjFunzioniDDTVendita.RecuperaTestataDDTVendita(DBDataRead, RigaFatt.ChiaveDDT)
                            ' A set ChiaveDDT that reads back no header stops the whole file with
                            ' er_RecuperaTestataDDTVendita_ and the key.
                            If Not TestataDDT.Chiave > 0 Then
                                Throw New Exception("er_RecuperaTestataDDTVendita_" & RigaFatt.ChiaveDDT)
                            Else
                                AlDocumento.Add(TestataDDT.Chiave, TestataDDT)
                            End If
                        End If
                    End If

                    If RigaFatt.ChiaveOrdine > 0 Then


                        If AlOrdine.ContainsKey((RigaFatt.ChiaveOrdine)) Then
                            TestataOrdine = CType(AlOrdine.Item(RigaFatt.ChiaveOrdine), FunzioniOrdiniVendita.TestataOrdineVendita)

                        Else
                            TestataOrdine = ObjFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBDataRead, RigaFatt.ChiaveOrdine)
                            ' An order key that reads back no header also stops the whole file.
                            If Not TestataOrdine.Chiave > 0 Then
                                Throw New Exception("er_RecuperaTestataDDTVendita_" & RigaFatt.ChiaveOrdine)
                            Else
                                AlOrdine.Add(TestataOrdine.Chiave, TestataOrdine)
                            End If
                        End If
                    End If

                    ' Per line the records come in this order: RA, then RB for the reason code,
                    ' the line notes and the gift, the RC references, the RD parties on the first
                    ' line only, and finally the RE records numbered by cont.
                    tracciamento = "RA"

                    If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                        tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                    Else
                        MsgErrore = "at_codedinonpresente"
                        DocConErrore = TestataFattura.NumeroFattura
                        Throw New Exception(MsgErrore)
                    End If

                    tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                    ' The line number is Ordinamento, padded with zeros to 6. It ties the RB, RC,
                    ' RD and RE records to this RA record.
                    tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")

                    ' Six blanks follow the line number.
                    tracciamento = tracciamento & Vuoto.Trim.ToString.PadRight(6, " ")


                    ' SCONTO and LBSCONTO are goods lines sent as discounts. They get no product
                    ' code or EAN, but they keep the brand. The same test is repeated for the
                    ' quantity, price, unit and RE blocks below, and every copy must match or the
                    ' fields of one record will disagree.
                    If RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce AndAlso (((RigaFatt.Prodotto & "").Trim = "SCONTO") OrElse ((RigaFatt.Prodotto & "").Trim = "LBSCONTO")) Then
                        ' A discount line has a blank product code and a blank EAN, but the flow's
                        ' brand still fills the 3-character slot between them.
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")
                        tracciamento = tracciamento & (ObjAnagraficaFlusso.Marchio & "").Trim.ToString.PadRight(3, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                    Else
                        ' Goods lines take code, brand and EAN; comment lines get 73 blanks in the
                        ' same space.
                        If RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce Then
                            If AlProdotto.ContainsKey((RigaFatt.Prodotto & "").Trim) Then
                                ProdottoUsato = CType(AlProdotto.Item((RigaFatt.Prodotto & "").Trim), FunzioniProdotti.Prodotto)
                            Else
                                ' The product is read for its EAN, and an unknown product code
                                ' stops the file.
                                ProdottoUsato = objFunzioniProdotto.PrelevaProdotto(DBDataRead, (RigaFatt.Prodotto & "").Trim, False, False)
                                If (ProdottoUsato.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaPRodotto_" & RigaFatt.Prodotto)
                                Else
                                    AlProdotto.Add((ProdottoUsato.Codice & "").Trim, ProdottoUsato)
                                End If
                            End If

                            ' The product code is padded but not cut to 35.
                            tracciamento = tracciamento & (RigaFatt.Prodotto & "").Trim.ToString.PadRight(35, " ")

                            ' The brand comes from the flow registry, so every goods line of the
                            ' file carries the same brand.
                            tracciamento = tracciamento & (ObjAnagraficaFlusso.Marchio & "").Trim.ToString.PadRight(3, " ")

                            ' An empty EAN writes 35 spaces; the line is still sent.
                            tracciamento = tracciamento & (ProdottoUsato.Ean13 & "").Trim.ToString.PadRight(35, " ")

                        ElseIf RigaFatt.TipoRiga = TipoRigaCicloAttivo.Commento Then
                            tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")
                            tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")
                            tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")
                        End If
                    End If

                    ' The description is always exactly 35 characters: cut when longer, padded
                    ' when shorter.
                    If (RigaFatt.DescrizioneProdotto & "").Trim.ToString.Length > 35 Then
                        tracciamento = tracciamento & (RigaFatt.DescrizioneProdotto & "").Trim.ToString.Substring(0, 35)

                    Else
                        tracciamento = tracciamento & (RigaFatt.DescrizioneProdotto & "").Trim.ToString.PadRight(35, " ")

                    End If


                    If RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce AndAlso (((RigaFatt.Prodotto & "").Trim = "SCONTO") OrElse ((RigaFatt.Prodotto & "").Trim = "LBSCONTO")) Then
                        tracciamento = tracciamento & Vuoto.PadRight(15, " ")
                        tracciamento = tracciamento & Vuoto.PadRight(3, " ")
                        tracciamento = tracciamento & Vuoto.PadRight(6, " ")

                    ElseIf RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce Then

                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Quantita))
                        ' The decimal part is the first five decimals of the value, cut, not
                        ' rounded. For example, 2.5 becomes "0000000002" plus "50000", a
                        ' 15-character quantity.
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Quantita) - Math.Truncate(CDec(RigaFatt.Quantita))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        ' The integer part is padded to 10 digits here, against 13 for amounts,
                        ' giving a 15-character quantity.
                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(10, "0") & ScontoSecon.ToString.PadRight(5, "0")

                        Dim strumisura As String = ""


                        ' ToUpper makes the unit match case-insensitive, so "nr" and "Nr" both map
                        ' to PCE.
                        strumisura = RigaFatt.UnitaMisura.ToString.ToUpper

                        ' Units map NR to PCE, KG to KGM, MT to LM and LT to LE. Any other unit
                        ' leaves the 3-character field blank.
                        Select Case strumisura
                            Case "NR"
                                tracciamento = tracciamento & "PCE"
                            Case "KG"
                                tracciamento = tracciamento & "KGM"
                            Case "MT"
                                tracciamento = tracciamento & "LM "
                            Case "LT"
                                tracciamento = tracciamento & "LE "
                            Case Else
                                tracciamento = tracciamento & "   "
                        End Select

                        tracciamento = tracciamento & "000001" 'come campo non è riportato nel tracciato metel

                    ElseIf RigaFatt.TipoRiga = TipoRigaCicloAttivo.Commento Then
                        tracciamento = tracciamento & Vuoto.PadRight(15, " ")
                        tracciamento = tracciamento & Vuoto.PadRight(3, " ")
                        tracciamento = tracciamento & Vuoto.PadRight(6, " ")

                    End If

                    'prezzo di listino
                    If RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce AndAlso (((RigaFatt.Prodotto & "").Trim = "SCONTO") OrElse ((RigaFatt.Prodotto & "").Trim = "LBSCONTO")) Then
                        tracciamento = tracciamento & Vuoto.ToString.PadLeft(15, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadLeft(15, " ")

                    ElseIf RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce Then

                        ' Without any line discount, the first 15-character price field is blank
                        ' and the price goes in the second. With any of Sconto1 to Sconto9 or
                        ' ScontoNC set, the price goes in the first field and the second is blank.
                        If RigaFatt.Sconto1 = 0 AndAlso RigaFatt.Sconto2 = 0 AndAlso RigaFatt.Sconto3 = 0 AndAlso RigaFatt.Sconto4 = 0 AndAlso RigaFatt.Sconto5 = 0 AndAlso RigaFatt.Sconto6 = 0 AndAlso RigaFatt.Sconto7 = 0 AndAlso RigaFatt.Sconto8 = 0 AndAlso RigaFatt.Sconto9 = 0 AndAlso RigaFatt.ScontoNC = 0 Then

                            tracciamento = tracciamento & Vuoto.ToString.PadLeft(15, " ")

                            ' Example: a price of 12.34 with no line discount writes 15 spaces,
                            ' then "0000000012" followed by "34000".
                            Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Prezzo))
                            ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Prezzo) - Math.Truncate(CDec(RigaFatt.Prezzo))) * 100000D).ToString.PadLeft(5, "0")

                            If ScontoSecon.ToString.Length > 5 Then
                                ScontoSecon = ScontoSecon.Substring(0, 5)
                            End If

                            tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(10, "0") & ScontoSecon.ToString.PadRight(5, "0")

                        Else

                            ' Example: the same 12.34 price with Sconto1 at 10 writes "0000000012"
                            ' followed by "34000" first, and 15 spaces after.
                            Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Prezzo))
                            ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Prezzo) - Math.Truncate(CDec(RigaFatt.Prezzo))) * 100000D).ToString.PadLeft(5, "0")

                            If ScontoSecon.ToString.Length > 5 Then
                                ScontoSecon = ScontoSecon.Substring(0, 5)
                            End If

                            tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(10, "0") & ScontoSecon.ToString.PadRight(5, "0")
                            tracciamento = tracciamento & Vuoto.ToString.PadLeft(15, " ")


                        End If
                    ElseIf RigaFatt.TipoRiga = TipoRigaCicloAttivo.Commento Then
                        tracciamento = tracciamento & Vuoto.ToString.PadLeft(15, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadLeft(15, " ")


                    End If

                    ' A third 15-character price field is always blank.
                    tracciamento = tracciamento & Vuoto.ToString.PadLeft(15, " ")

                    'inseriamo unita di misure
                    If RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce AndAlso (((RigaFatt.Prodotto & "").Trim = "SCONTO") OrElse ((RigaFatt.Prodotto & "").Trim = "LBSCONTO")) Then
                        tracciamento = tracciamento & Vuoto.PadRight(3, " ")

                    ElseIf RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce Then


                        Dim strumisura As String = ""


                        ' Same mapping as the quantity block, so both unit fields of one RA record
                        ' always agree, and the two Select Case blocks must be changed together.
                        strumisura = RigaFatt.UnitaMisura.ToString.ToUpper

                        Select Case strumisura
                            Case "NR"
                                tracciamento = tracciamento & "PCE"
                            Case "KG"
                                tracciamento = tracciamento & "KGM"
                            Case "MT"
                                tracciamento = tracciamento & "LM "
                            Case "LT"
                                tracciamento = tracciamento & "LE "
                            Case Else
                                tracciamento = tracciamento & "   "
                        End Select

                    ElseIf RigaFatt.TipoRiga = TipoRigaCicloAttivo.Commento Then
                        tracciamento = tracciamento & Vuoto.PadRight(3, " ")

                    End If

                    ' Abs keeps the line total to digits only, so a credit line with a negative
                    ' VaTot still fills its 18-character field without a minus sign. For 12.5 the
                    ' field is "0000000000012" plus "50000".
                    Scontoprincipale = CStr(System.Math.Abs(System.Math.Truncate(RigaFatt.VaTot)))
                    ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.VaTot) - Math.Truncate(CDec(RigaFatt.VaTot))) * 100000D).ToString.PadLeft(5, "0")

                    If ScontoSecon.ToString.Length > 5 Then
                        ScontoSecon = ScontoSecon.Substring(0, 5)
                    End If

                    tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                    ' Three blanks sit between the first line total and the VAT rate.
                    tracciamento = tracciamento & "   "

                    ' The rate is truncated to whole percent before padding, so a rate of 22 is
                    ' written as "22 ".
                    tracciamento = tracciamento & System.Math.Abs(System.Math.Truncate(Iva.Aliquota)).ToString.PadRight(3, " ")

                    ' The same line total is written a second time, in the field after the VAT
                    ' rate.
                    Scontoprincipale = CStr(System.Math.Abs(System.Math.Truncate(RigaFatt.VaTot)))
                    ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.VaTot) - Math.Truncate(CDec(RigaFatt.VaTot))) * 100000D).ToString.PadLeft(5, "0")

                    If ScontoSecon.ToString.Length > 5 Then
                        ScontoSecon = ScontoSecon.Substring(0, 5)
                    End If

                    tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                    ' PadLeft with "0" on the empty string fills this 18-character amount with
                    ' zeros rather than spaces.
                    tracciamento = tracciamento & Vuoto.ToString.PadLeft(18, "0")

                    ' The VAT block is "VAT", the METEL VAT code (3) and two 35-character blank
                    ' fields, which close the RA record.
                    tracciamento = tracciamento & "VAT"

                    Dim stringiva As String = ""

                    ' The METEL VAT code comes from an_assogiva_tipoflu for the line's VAT code. A
                    ' missing mapping gives a blank 3-character field.
                    stringiva = (Utility.GetCodeValue(DBDataRead, "an_assogiva_tipoflu", RigaFatt.CodiceIva, "CODICEIVA", "CODIFICAFLUSSO", False, Nothing, "", -1) & "").ToString

                    tracciamento = tracciamento & stringiva.Trim.ToString.PadRight(3, " ")

                    tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                    tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                    ' Every line produces one RA record, whatever its type.
                    MiaStreamWriter.WriteLine(tracciamento)

                    ' The reason-code RB record is repeated under every line, because
                    ' MotivazioneDoc belongs to the header and not to the line.
                    If (TestataFattura.MotivazioneDoc & "").Trim <> "" Then
                        'Codice motivazione aggiuntivo
                        tracciamento = "RB"
                        ' Header reason RB: qualifier "LIN", the reason code padded to 3, the
                        ' fixed language "IT " and the reason text.
                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "LIN"
                        tracciamento = tracciamento & CStr((TestataFattura.MotivazioneDoc & "").Trim).ToString.PadRight(3, " ")
                        tracciamento = tracciamento & "IT "


                        Dim Motivo As String
                        ' The reason text is looked up in an_motiv_notecr and cut or padded to 350
                        ' characters.
                        Motivo = CStr(Utility.GetCodeValue(DBDataRead, "an_motiv_notecr", CStr((TestataFattura.MotivazioneDoc & "").Trim), "CODICE", "DESCRIZIONE", True, Nothing, "", -1))

                        ' If the lookup finds no text, the record is still written, with 350
                        ' blanks.
                        If (Motivo & "").Trim.ToString.Length > 350 Then
                            tracciamento = tracciamento & (Motivo & "").Trim.ToString.Substring(0, 350)
                        Else
                            tracciamento = tracciamento & (Motivo & "").Trim.ToString.PadRight(350, " ")
                        End If

                        MiaStreamWriter.WriteLine(tracciamento)

                    End If

                    If (NoteRiga & "").Trim <> "" Then
                        ' The notes RB follows the reason RB of the same line and uses the same
                        ' line number.
                        tracciamento = "RB"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "LIN"
                        ' The header reason code is repeated in this record too; without a reason
                        ' code the field is 3 blanks.
                        tracciamento = tracciamento & (TestataFattura.MotivazioneDoc & "").Trim.ToString.PadRight(3, " ")

                        'aggiunto codice paese perchè ci sta che nota è obbligatorio
                        If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                            tracciamento = tracciamento & "EN "
                        Else
                            tracciamento = tracciamento & "IT "
                        End If


                        tracciamento = tracciamento & (NoteRiga).Trim.ToString.PadRight(350, " ")

                        MiaStreamWriter.WriteLine(tracciamento)
                    End If


                    If RigaFatt.Omaggio Then
                        ' The gift RB is written after the line's notes RB, with "L03" in the slot
                        ' that the other RB records use for the reason code.
                        tracciamento = "RB"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "LIN"
                        tracciamento = tracciamento & "L03"
                        tracciamento = tracciamento & "IT "

                        ' The gift text is the spaced word followed by the product description,
                        ' capped at 350 characters.
                        Dim valoreomaggio As String = "O M A G G I O " & (RigaFatt.DescrizioneProdotto & "").Trim
                        ' Example: description "Cavo" writes "O M A G G I O Cavo" followed by 332
                        ' spaces.
                        If (valoreomaggio & "").Trim.ToString.Length > 350 Then
                            tracciamento = tracciamento & (valoreomaggio & "").Trim.ToString.Substring(0, 350)
                        Else
                            tracciamento = tracciamento & (valoreomaggio & "").Trim.ToString.PadRight(350, " ")
                        End If


                        MiaStreamWriter.WriteLine(tracciamento)

                    End If

                    ' The DDT reference is written only once, under the first line that reaches
                    ' this point. GiaDDTRif is never reset inside the loop.
                    If (TestataFattura.NumeroDDTRiferimento & "").Trim <> "" AndAlso Not GiaDDTRif Then
                        ' The DDT number comes from the header, not from the line, so one RC is
                        ' enough; it hangs on the first line's Ordinamento.
                        GiaDDTRif = True
                        'Riferimento documento
                        tracciamento = "RC"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        ' Qualifier ALQ, the referenced DDT number padded to 20, its date, then 6
                        ' blanks.
                        tracciamento = tracciamento & "ALQ"
                        tracciamento = tracciamento & (TestataFattura.NumeroDDTRiferimento & "").Trim.ToString.PadRight(20, " ")

                        ' A date that fails Utility.IsDate leaves 8 blanks, whereas the invoice
                        ' and price-list references below fill 8 zeros.
                        If Utility.IsDate((CStr(TestataFattura.DataDDTRiferimento) & "").Trim) Then
                            tracciamento = tracciamento & TestataFattura.DataDDTRiferimento
                        Else
                            tracciamento = tracciamento & "        " ' 8 blank
                        End If

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(6, " ")


                        MiaStreamWriter.WriteLine(tracciamento)
                    End If


                    ' The referenced-invoice RC is written once per file, always with line number
                    ' 000001. RiferimentiFatture must hold a single integer key, because CInt
                    ' throws on any other text and the error ends the file.
                    If (TestataFattura.RiferimentiFatture & "").Trim <> "" AndAlso Not GiaRifFattura Then
                        GiaRifFattura = True
                        Dim TestataFatturarif As FunzioniFattureVendita.TestataFatturaVendita

                        ' The referenced invoice header is read by key; it supplies the number and
                        ' date of the IV reference.
                        TestataFatturarif = ObjFunzioniFatturaVendita.RecuperaTestataFatturaVendita(DBDataRead, CInt((TestataFattura.RiferimentiFatture & "").Trim))

                        If Not TestataFatturarif.Chiave > 0 Then
                            Throw New Exception("er_RecuperaTestataFatturaVendita_" & (TestataFattura.RiferimentiFatture & "").Trim)
                        End If

                        'Riferimento documento
                        tracciamento = "RC"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & "000001"
                        ' IV marks an invoice reference, followed by the referenced number padded
                        ' to 20 and its date.
                        tracciamento = tracciamento & "IV "
                        tracciamento = tracciamento & (TestataFatturarif.NumeroFattura & "").Trim.ToString.PadRight(20, " ")

                        If Utility.IsDate(CStr(TestataFatturarif.DataFattura)) Then
                            tracciamento = tracciamento & TestataFatturarif.DataFattura
                        Else
                            tracciamento = tracciamento & "00000000"
                        End If

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(6, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                    End If

                    'es)le note non le metto

                    'es)le condizioni cliente le metto solo se merce o tutti i documenti

                    If RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce OrElse RigaFatt.TipoRiga = TipoRigaCicloAttivo.MARGINE Then
                        ' Goods lines, discount lines included, and MARGINE lines each get a PL
                        ' reference, while comment lines do not.
                        tracciamento = "RC"


                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "PL "

                        ' Price-list number and date come from the flow registry, so every PL
                        ' reference in the file is the same apart from its line number.
                        tracciamento = tracciamento & (ObjAnagraficaFlusso.NumListino & "").Trim.ToString.PadRight(20, " ")

                        If Utility.IsDate(ObjAnagraficaFlusso.DataListino) Then
                            tracciamento = tracciamento & ObjAnagraficaFlusso.DataListino
                        Else
                            tracciamento = tracciamento & "00000000"
                        End If


                        tracciamento = tracciamento & Vuoto.ToString.PadRight(6, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                    End If

                    ' The company's country prefix is read again for every line, though only the
                    ' first line's RD records use it.
                    GetPaese = ""
                    GetPaese = Utility.GetCodeValue(DBDataRead, "an_nazioni", ObjAzienda.Nazione, "CODICE", "PREFISSONAZIONE2", False, Nothing, "", -1).ToString


                    ' The three RD party records (supplier CZ, ordering customer CN, delivery
                    ' customer DP) are written once. They hang on the first line's Ordinamento,
                    ' not on every line.
                    If GiaDatiTrasporto = False Then
                        ' Set before the records are built. The three RD records always carry the
                        ' first line's Ordinamento.
                        GiaDatiTrasporto = True
                        'inviamo l'azienda come primo dato

                        tracciamento = "RD"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        ' CZ marks the supplier and VA the kind of identifier that follows.
                        tracciamento = tracciamento & "CZ "
                        tracciamento = tracciamento & "VA "

                        ' The company VAT number without its country prefix is padded to 35
                        ' characters here, instead of the 20 used in TC.
                        tracciamento = tracciamento & (ObjAzienda.PartitaIva & "").Trim.Replace(GetPaese, "").PadRight(35, " ")

                        RagSocFlussoPrimiCar = ""
                        RagSocFlussoSecondiCar = ""

                        If (ObjAzienda.Descrizione & "").Trim.ToString.Length > 35 Then
                            RagSocFlussoPrimiCar = (ObjAzienda.Descrizione & "").Trim.ToString.Substring(0, 35)

                            If (ObjAzienda.Descrizione & "").Trim.Trim.ToString.Length > 70 Then
                                RagSocFlussoSecondiCar = (ObjAzienda.Descrizione & "").Trim.ToString.Substring(35, 35)
                            Else
                                RagSocFlussoSecondiCar = (ObjAzienda.Descrizione & "").Trim.ToString.Replace(RagSocFlussoPrimiCar, "")
                            End If
                        Else
                            RagSocFlussoPrimiCar = (ObjAzienda.Descrizione & "").Trim.ToString.PadRight(35, " ")
                            RagSocFlussoSecondiCar = ""
                        End If

                        tracciamento = tracciamento & (RagSocFlussoPrimiCar & "").Trim.PadRight(35, " ")
                        tracciamento = tracciamento & (RagSocFlussoSecondiCar & "").Trim.PadRight(35, " ")

                        ' ObjAzienda has not changed since the SU record checked street, city,
                        ' province and postcode, so these values are known to be non-empty here
                        ' and no new checks are made.
                        indirizzo = (ObjAzienda.Indirizzo & "").Trim

                        If (indirizzo & "").Trim.Length > 70 Then
                            tracciamento = tracciamento & (indirizzo & "").Trim.ToString.Substring(0, 70)
                        ElseIf (indirizzo & "").Trim.Length > 35 Then
                            tracciamento = tracciamento & (indirizzo & "").Trim.ToString.Substring(0, 35)
                            tracciamento = tracciamento & (indirizzo & "").Trim.ToString.Replace((indirizzo & "").Trim.ToString.Substring(0, 35), "").PadRight(35, " ")
                        Else
                            tracciamento = tracciamento & (indirizzo & "").Trim.ToString.PadRight(35, " ")
                            tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                        End If


                        If (ObjAzienda.Citta & "").Trim.Length > 35 Then
                            tracciamento = tracciamento & (ObjAzienda.Citta & "").Trim.ToString.Substring(0, 35)
                        Else
                            tracciamento = tracciamento & (ObjAzienda.Citta & "").Trim.ToString.PadRight(35, " ")
                        End If


                        If (ObjAzienda.Provincia & "").Trim.Length > 9 Then
                            tracciamento = tracciamento & (ObjAzienda.Provincia & "").Trim.ToString.Substring(0, 9)
                        Else
                            tracciamento = tracciamento & (ObjAzienda.Provincia & "").Trim.ToString.PadRight(9, " ")
                        End If

                        If (ObjAzienda.Cap & "").Trim.Length > 9 Then
                            tracciamento = tracciamento & (ObjAzienda.Cap & "").Trim.ToString.Substring(0, 9)
                        Else
                            tracciamento = tracciamento & (ObjAzienda.Cap & "").Trim.ToString.PadRight(9, " ")
                        End If


                        ' The CZ record ends with the country prefix; unlike TC SU it has no
                        ' second VAT field, tax code or trailing blanks.
                        tracciamento = tracciamento & (GetPaese & "").Trim.PadRight(3, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        tracciamento = "RD"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        ' CN marks the ordering customer, followed by the fixed "IT " and the
                        ' billing customer's NAD code.
                        tracciamento = tracciamento & "CN "
                        tracciamento = tracciamento & "IT "

                        'nad cliente ordinante
                        If (ClienteFatturazione.ParametriFlussi.CodNad & "").Trim <> "" Then
                            ' The check trims, but the code is written as stored, so surrounding
                            ' spaces pass into the field.
                            tracciamento = tracciamento & ClienteFatturazione.ParametriFlussi.CodNad.ToString.PadRight(35, " ")
                        Else
                            MsgErrore = "at_codnadnonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        ' The blanks, five of 35, two of 9 and one of 3, take the 70 characters of
                        ' name, 70 of address, 35 of city, 9 of province, 9 of postcode and 3 of
                        ' country, so CN lines up with CZ.
                        tracciamento = tracciamento & (Vuoto & "").Trim.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(9, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(9, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.PadRight(3, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        'dati cliente spedizione 

                        tracciamento = "RD"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        ' DP marks the delivery customer, again with "IT " and a NAD code.
                        tracciamento = tracciamento & "DP "
                        tracciamento = tracciamento & "IT "

                        ' The delivery customer reuses a cached record when its code matches the
                        ' holder or the billing customer. Example: RifClieSped equal to the holder
                        ' code reuses the holder's record with no read.
                        If Not AlIntesta.ContainsKey((TestataFattura.RifClieSped & "").Trim) Then
                            ClienteSped = objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, TestataFattura.RifClieSped, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)

                            If (ClienteSped.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.RifClieSped)
                            End If

                            AlIntesta.Add((ClienteSped.Codice & "").Trim, ClienteSped)
                        Else

                            ClienteSped = AlIntesta.Item((TestataFattura.RifClieSped & "").Trim)

                        End If


                        ' Like the billing customer, the delivery customer must have a NAD code,
                        ' or the file stops with at_codnadnonpresente.
                        If (ClienteSped.ParametriFlussi.CodNad & "").Trim <> "" Then
                            tracciamento = tracciamento & ClienteSped.ParametriFlussi.CodNad.ToString.PadRight(35, " ")
                        Else
                            MsgErrore = "at_codnadnonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        ' Same blank block as the CN record, so DP lines up with CZ and CN.
                        tracciamento = tracciamento & (Vuoto & "").Trim.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(35, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(9, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.ToString.PadRight(9, " ")
                        tracciamento = tracciamento & (Vuoto & "").Trim.PadRight(3, " ")

                        MiaStreamWriter.WriteLine(tracciamento)


                    End If

                    ' cont restarts at 1 for every line. The RE records of a line are numbered
                    ' 001, 002 and so on, in this order: charge or discount-line record, Sconto1
                    ' to Sconto9, then the gift record. Only non-zero discounts take a number, so
                    ' the numbers never have gaps.
                    cont = 1

                    ' Reset for every line, so a comment line with no mapping writes 3 blanks
                    ' instead of the previous line's code.
                    Dim CodicieDescVoceSpesa As String = ""

                    ' A comment line becomes a charge RE record whose METEL code comes from
                    ' an_vocispesa_tipoflu. The product code is used as is, without the split used
                    ' for the TE records.
                    If RigaFatt.TipoRiga = TipoRigaCicloAttivo.Commento Then
                        CodicieDescVoceSpesa = ""

                        ' Only CODIFICAFLUSSO is read here; the indicator is always "N  ", whereas
                        ' the header charge TE takes its indicator from the mapping.
                        sql = "select CODIFICAFLUSSO from an_vocispesa_tipoflu WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICEFLUSSO='METEL' "

                        sql = sql & " AND CODICEVOCESPESA=?"

                        sqlComm = New System.Data.Odbc.OdbcCommand(sql, DBDataRead)
                        sqlComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        ' The product code is passed untrimmed here, while the TE lookup passes
                        ' the part of the key before the first hyphen.
                        sqlComm.Parameters.AddWithValue("@CODICEVOCESPESA", RigaFatt.Prodotto & "")
                        DbDataAdapter = New System.Data.Odbc.OdbcDataAdapter(sqlComm)
                        DataTable = New DataTable()
                        DbDataAdapter.Fill(DataTable)
                        EnumDataAusiliaria = DataTable.Rows.GetEnumerator()

                        While EnumDataAusiliaria.MoveNext()
                            CodicieDescVoceSpesa = CStr((EnumDataAusiliaria.Current("CODIFICAFLUSSO") & "").trim)
                        End While

                        ' All RE records share one layout after the line number: indicator (3),
                        ' sequence (3), code (3), percentage (10), qualifier (3), amount (18),
                        ' quantity (15), unit (3) and description (35). Each kind fills only some
                        ' of them.
                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "N  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")
                        tracciamento = tracciamento & CodicieDescVoceSpesa.Trim.ToString.PadRight(3, " ")
                        tracciamento = tracciamento & Vuoto.PadRight(10, " ")
                        'qua c'è il corrispettivo
                        If RigaFatt.Prezzo < 0 Then
                            tracciamento = tracciamento & "23 "
                        Else
                            tracciamento = tracciamento & "204"
                        End If

                        Scontoprincipale = CStr(System.Math.Abs(System.Math.Truncate(RigaFatt.VaTot)))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.VaTot) - Math.Truncate(CDec(RigaFatt.VaTot))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                        tracciamento = tracciamento & Vuoto.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.PadRight(3, " ")

                        If (RigaFatt.DescrizioneProdotto & "").Trim.ToString.Length > 35 Then
                            tracciamento = tracciamento & (RigaFatt.DescrizioneProdotto & "").Trim.ToString.Substring(0, 35)

                        Else
                            tracciamento = tracciamento & (RigaFatt.DescrizioneProdotto & "").Trim.ToString.PadRight(35, " ")

                        End If


                        MiaStreamWriter.WriteLine(tracciamento)

                        ' cont moves on only after a record is written, so the numbering has no
                        ' gaps.
                        cont = cont + 1

                    ElseIf RigaFatt.TipoRiga = TipoRigaCicloAttivo.Merce AndAlso (((RigaFatt.Prodotto & "").Trim = "SCONTO") OrElse ((RigaFatt.Prodotto & "").Trim = "LBSCONTO")) Then

                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "N  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")
                        ' A discount line's RE always uses code DI with qualifier "204", whatever
                        ' the sign of its price.
                        tracciamento = tracciamento & "DI "
                        tracciamento = tracciamento & Vuoto.PadRight(10, " ")
                        tracciamento = tracciamento & "204"


                        Scontoprincipale = CStr(System.Math.Abs(System.Math.Truncate(RigaFatt.VaTot)))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.VaTot) - Math.Truncate(CDec(RigaFatt.VaTot))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                        tracciamento = tracciamento & Vuoto.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.PadRight(3, " ")

                        If (RigaFatt.DescrizioneProdotto & "").Trim.ToString.Length > 35 Then
                            tracciamento = tracciamento & (RigaFatt.DescrizioneProdotto & "").Trim.ToString.Substring(0, 35)

                        Else
                            tracciamento = tracciamento & (RigaFatt.DescrizioneProdotto & "").Trim.ToString.PadRight(35, " ")

                        End If
                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1


                    End If

                    ' Each non-zero line discount, from Sconto1 to Sconto9, gets its own allowance
                    ' record, with the percentage in the same 5 plus 5 digit layout as the payment
                    ' discount.
                    If RigaFatt.Sconto1 <> 0 Then

                        ' Allowance record for Sconto1: indicator "A  ", the current cont, code
                        ' "TD " and the percentage. Example: Sconto1 of 10 writes "00010" followed
                        ' by "00000".
                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        tracciamento = tracciamento & "TD "
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Sconto1))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Sconto1) - Math.Truncate(CDec(RigaFatt.Sconto1))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                        ' A blank qualifier, then blanks for amount, quantity, unit and
                        ' description; only the percentage carries data.
                        tracciamento = tracciamento & "   "

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1
                    End If

                    ' Same layout as Sconto1. Because cont advances only when a record is written,
                    ' a zero Sconto1 gives this record sequence 001 when no earlier RE record was
                    ' written for the line.
                    If RigaFatt.Sconto2 <> 0 Then

                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        tracciamento = tracciamento & "TD "
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Sconto2))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Sconto2) - Math.Truncate(CDec(RigaFatt.Sconto2))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                        tracciamento = tracciamento & "   "

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1

                    End If


                    ' Example: Sconto1 10, Sconto2 0 and Sconto3 5 give sequences 001 and 002, the
                    ' second one for Sconto3.
                    If RigaFatt.Sconto3 <> 0 Then

                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        tracciamento = tracciamento & "TD "
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Sconto3))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Sconto3) - Math.Truncate(CDec(RigaFatt.Sconto3))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                        tracciamento = tracciamento & "   "

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1

                    End If

                    ' Sconto4 keeps the same layout; a percentage of 2.5 would be written "00002"
                    ' followed by "50000".
                    If RigaFatt.Sconto4 <> 0 Then


                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        tracciamento = tracciamento & "TD "
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Sconto4))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Sconto4) - Math.Truncate(CDec(RigaFatt.Sconto4))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                        tracciamento = tracciamento & "   "

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1

                    End If


                    ' Sconto5 record, identical apart from its source field, so a layout change
                    ' must be made in all nine discount blocks.
                    If RigaFatt.Sconto5 <> 0 Then

                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        tracciamento = tracciamento & "TD "
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Sconto5))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Sconto5) - Math.Truncate(CDec(RigaFatt.Sconto5))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                        tracciamento = tracciamento & "   "

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1

                    End If


                    ' Sconto6, same layout and the next free sequence number.
                    If RigaFatt.Sconto6 <> 0 Then

                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        tracciamento = tracciamento & "TD "
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Sconto6))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Sconto6) - Math.Truncate(CDec(RigaFatt.Sconto6))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                        tracciamento = tracciamento & "   "

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1


                    End If


                    ' Sconto7, same layout and the next free sequence number.
                    If RigaFatt.Sconto7 <> 0 Then

                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        tracciamento = tracciamento & "TD "
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Sconto7))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Sconto7) - Math.Truncate(CDec(RigaFatt.Sconto7))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                        tracciamento = tracciamento & "   "

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1


                    End If



                    ' Sconto8, same layout and the next free sequence number.
                    If RigaFatt.Sconto8 <> 0 Then


                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        tracciamento = tracciamento & "TD "
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Sconto8))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Sconto8) - Math.Truncate(CDec(RigaFatt.Sconto8))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                        tracciamento = tracciamento & "   "

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1


                    End If


                    ' Sconto9 is the last discount; after it only the gift record can still take a
                    ' number.
                    If RigaFatt.Sconto9 <> 0 Then

                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        tracciamento = tracciamento & "TD "
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Sconto9))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Sconto9) - Math.Truncate(CDec(RigaFatt.Sconto9))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(5, "0") & ScontoSecon.ToString.PadRight(5, "0")


                        tracciamento = tracciamento & "   "

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(15, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(3, " ")

                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1

                    End If

                    ' The gift RE record carries the quantity, always with unit PCE, whatever the
                    ' line's own unit.
                    If RigaFatt.Omaggio Then

                        ' The gift RE follows the discounts, so its sequence is one more than the
                        ' number of RE records already written for the line. Example: a gift goods
                        ' line with only Sconto1 set gets 002.
                        tracciamento = "RE"

                        If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            MsgErrore = "at_codedinonpresente"
                            DocConErrore = TestataFattura.NumeroFattura
                            Throw New Exception(MsgErrore)
                        End If

                        tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")
                        tracciamento = tracciamento & (RigaFatt.Ordinamento).ToString.PadLeft(6, "0")
                        tracciamento = tracciamento & "A  "
                        tracciamento = tracciamento & CStr(cont).PadLeft(3, "0")

                        ' Code OMA, then 10 blanks for the percentage, a blank qualifier and 18
                        ' blanks for the amount; the quantity fills the 15-character slot.
                        tracciamento = tracciamento & "OMA"
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(10, " ")
                        tracciamento = tracciamento & "   "
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")

                        ' Example: a quantity of 3 writes "0000000003" followed by "00000".
                        Scontoprincipale = CStr(System.Math.Truncate(RigaFatt.Quantita))
                        ScontoSecon = Math.Truncate(Math.Abs(CDec(RigaFatt.Quantita) - Math.Truncate(CDec(RigaFatt.Quantita))) * 100000D).ToString.PadLeft(5, "0")

                        If ScontoSecon.ToString.Length > 5 Then
                            ScontoSecon = ScontoSecon.Substring(0, 5)
                        End If

                        tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(10, "0") & ScontoSecon.ToString.PadRight(5, "0")

                        tracciamento = tracciamento & "PCE"
                        tracciamento = tracciamento & Vuoto.ToString.PadRight(35, " ")

                        MiaStreamWriter.WriteLine(tracciamento)

                        cont = cont + 1
                    End If


                Next

                ' The PA record is written once, after every line. It carries four 18-character
                ' amounts and 18 blanks.
                tracciamento = "PA"


                If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    MsgErrore = "at_codedinonpresente"
                    DocConErrore = TestataFattura.NumeroFattura
                    Throw New Exception(MsgErrore)
                End If

                tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

                ' First PA amount: document total plus taxes minus the payment discount. For
                ' Totale 100, TotaleImposte 22 and vaScontoPag 2, it writes 120 as
                ' "000000000012000000".
                Scontoprincipale = CStr(System.Math.Truncate(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag))
                ScontoSecon = Math.Truncate(Math.Abs(CDec(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag) - Math.Truncate(CDec(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag))) * 100000D).ToString.PadLeft(5, "0")


                If ScontoSecon.ToString.Length > 5 Then
                    ScontoSecon = ScontoSecon.Substring(0, 5)
                End If

                tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                ' When the document has at least one goods line that is not a discount, the second
                ' amount leaves out the sum of the comment lines. For Totale 100 with 10 of
                ' charges it writes 90; otherwise it writes the full Totale.
                If VaPrezzoNetto Then
                    Scontoprincipale = CStr(System.Math.Truncate(TestataFattura.Totale - totaleprodotto))
                    ScontoSecon = Math.Truncate(Math.Abs(CDec(TestataFattura.Totale - totaleprodotto) - Math.Truncate(CDec(TestataFattura.Totale - totaleprodotto))) * 100000D).ToString.PadLeft(5, "0")
                Else
                    Scontoprincipale = CStr(System.Math.Truncate(TestataFattura.Totale))
                    ScontoSecon = Math.Truncate(Math.Abs(CDec(TestataFattura.Totale) - Math.Truncate(CDec(TestataFattura.Totale))) * 100000D).ToString.PadLeft(5, "0")
                End If


                If ScontoSecon.ToString.Length > 5 Then
                    ScontoSecon = ScontoSecon.Substring(0, 5)
                End If

                tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                ' Third amount: total minus the payment discount, plus the gift lines back in. For
                ' Totale 100, vaScontoPag 2 and gifts 5, it writes 103.
                Scontoprincipale = CStr(System.Math.Truncate(TestataFattura.Totale - TestataFattura.vaScontoPag + VaTotescOmag))
                ScontoSecon = Math.Truncate(Math.Abs(CDec(TestataFattura.Totale - TestataFattura.vaScontoPag + VaTotescOmag) - Math.Truncate(CDec(TestataFattura.Totale - TestataFattura.vaScontoPag + VaTotescOmag))) * 100000D).ToString.PadLeft(5, "0")


                If ScontoSecon.ToString.Length > 5 Then
                    ScontoSecon = ScontoSecon.Substring(0, 5)
                End If


                tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")


                ' Fourth amount, the total taxes. Example: TotaleImposte 22 writes "0000000000022"
                ' followed by "00000".
                Scontoprincipale = CStr(System.Math.Truncate(TestataFattura.TotaleImposte))
                ScontoSecon = Math.Truncate(Math.Abs(CDec(TestataFattura.TotaleImposte) - Math.Truncate(CDec(TestataFattura.TotaleImposte))) * 100000D).ToString.PadLeft(5, "0")


                If ScontoSecon.ToString.Length > 5 Then
                    ScontoSecon = ScontoSecon.Substring(0, 5)
                End If

                tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                ' Closing blank field of 18 characters.
                tracciamento = tracciamento & Vuoto.ToString.PadRight(18, " ")


                MiaStreamWriter.WriteLine(tracciamento)


                ' Summary tables keyed by rate, hyphen, METEL code: AlTotaleImposteEsenzioni sums
                ' tax, AlTotaleImponEsenzone sums taxable amounts, and AlElenzoEsenzioni sums
                ' taxable amounts again for the codes in AlCodIvaEsenzioni. ImpoEsenzione and
                ' ImpostaEsemzone hold one key's values while its PB record is built.
                Dim ImpoEsenzione As Decimal = 0
                Dim ImpostaEsemzone As Decimal = 0
                Dim AlTotaleImponEsenzone As New Hashtable
                Dim AlTotaleImposteEsenzioni As New Hashtable
                Dim AlElenzoEsenzioni As New Hashtable
                Dim AlCodIvaEsenzioni As New ArrayList()

                ' Collects every distinct CODXOMAGGIO of the company. A line VAT code found in
                ' this list also adds its amount to AlElenzoEsenzioni.
                sql = "SELECT DISTINCT CODXOMAGGIO from an_assogiva WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODXOMAGGIO<>''"

                ' Company filter as in the other queries: rows with no company or the current one.
                sqlComm = New System.Data.Odbc.OdbcCommand(sql, DBDataRead)
                sqlComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                DbDataAdapter = New System.Data.Odbc.OdbcDataAdapter(sqlComm)
                DataTable = New DataTable()
                DbDataAdapter.Fill(DataTable)

                EnumDataAusiliaria = DataTable.Rows.GetEnumerator()

                While EnumDataAusiliaria.MoveNext()
                    ' Values are stored as trimmed strings; Contains later compares them with each
                    ' summary row's CODIVA by Equals, so the match is exact.
                    AlCodIvaEsenzioni.Add((EnumDataAusiliaria.Current("CODXOMAGGIO") & "").trim)
                End While


                'recupero gli importi a monte per poter togliere gli sconti spalmati e lo sconto totale

                sql = "select CODIVA,IMPOSTA,IMPORTO from dt_fatven_coim WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=?"
                ' Summary rows without a VAT code are skipped.
                sql = sql & " AND CODIVA<>'' "
                ' The summary rows are those of this document, selected by its key.
                sqlComm = New System.Data.Odbc.OdbcCommand(sql, DBDataRead)
                sqlComm.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                sqlComm.Parameters.AddWithValue("@KFATTURA", TestataFattura.Chiave)
                DbDataAdapter = New System.Data.Odbc.OdbcDataAdapter(sqlComm)
                DataTable = New DataTable()
                DbDataAdapter.Fill(DataTable)

                EnumDataAusiliaria = DataTable.Rows.GetEnumerator()

                ' Each matched row adds its tax and its taxable amount under the key of its rate
                ' and METEL code.
                While EnumDataAusiliaria.MoveNext()

                    Dim PercAliquota As String = ""
                    Dim stringiva As String = ""

                    ' Only VAT codes already in AlIva are summarised. AlIva holds only the codes
                    ' met on the document's lines, so a summary row whose code is on no line adds
                    ' nothing to the PB records.
                    If AlIva.ContainsKey(EnumDataAusiliaria.Current("CODIVA")) Then
                        ' AlIva holds objects, so aliquota is reached through late binding.
                        PercAliquota = System.Math.Truncate(AlIva.Item(EnumDataAusiliaria.Current("CODIVA")).aliquota).ToString
                        ' The METEL VAT code for the row; with no mapping it is empty and the key
                        ' becomes, for example, "22-".
                        stringiva = (Utility.GetCodeValue(DBDataRead, "an_assogiva_tipoflu", EnumDataAusiliaria.Current("CODIVA"), "CODICEIVA", "CODIFICAFLUSSO", False, Nothing, "", -1) & "").ToString

                        If AlCodIvaEsenzioni.Contains(EnumDataAusiliaria.Current("CODIVA")) Then
                            ' The grouping key is the truncated rate, a hyphen, then the METEL VAT
                            ' code, for example "22-" plus the code. Two VAT codes with the same
                            ' rate and METEL code fall into one PB record.
                            If AlElenzoEsenzioni.ContainsKey(PercAliquota & "-" & stringiva) Then
                                AlElenzoEsenzioni(PercAliquota & "-" & stringiva) += EnumDataAusiliaria.Current("IMPORTO")
                            Else
                                AlElenzoEsenzioni.Add(PercAliquota & "-" & stringiva, EnumDataAusiliaria.Current("IMPORTO"))
                            End If
                        End If

                        ' Every matched row adds its tax here, so AlTotaleImposteEsenzioni holds
                        ' exactly the keys that get a PB record.
                        If AlTotaleImposteEsenzioni.ContainsKey(PercAliquota & "-" & stringiva) Then
                            AlTotaleImposteEsenzioni(PercAliquota & "-" & stringiva) += EnumDataAusiliaria.Current("IMPOSTA")
                        Else
                            AlTotaleImposteEsenzioni.Add(PercAliquota & "-" & stringiva, EnumDataAusiliaria.Current("IMPOSTA"))
                        End If

                        ' The taxable amount is summed under the same key.
                        If AlTotaleImponEsenzone.ContainsKey(PercAliquota & "-" & stringiva) Then
                            AlTotaleImponEsenzone(PercAliquota & "-" & stringiva) += EnumDataAusiliaria.Current("IMPORTO")
                        Else
                            AlTotaleImponEsenzone.Add(PercAliquota & "-" & stringiva, EnumDataAusiliaria.Current("IMPORTO"))
                        End If
                    End If

                End While


                ' The same Hashtable ordering applies here, so PB records are not sorted by rate.
                Dim ElencoIva As IDictionaryEnumerator = AlTotaleImposteEsenzioni.GetEnumerator()

                ' One PB record per key, with the summed tax and the taxable base as its two
                ' amounts.
                While ElencoIva.MoveNext

                    Dim VoceIva As DictionaryEntry = CType(ElencoIva.Current, DictionaryEntry)

                    tracciamento = "PB"

                    If (Intestatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                        tracciamento = tracciamento & (Intestatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                    Else
                        MsgErrore = "at_codedinonpresente"
                        DocConErrore = TestataFattura.NumeroFattura
                        Throw New Exception(MsgErrore)
                    End If

                    tracciamento = tracciamento & (TestataFattura.NumeroFattura).ToString.PadRight(17, " ")

                    ' "VAT", then the rate and METEL code taken from the key, then tax (18) and
                    ' taxable base (18).
                    tracciamento = tracciamento & "VAT"

                    ' The key is split on the hyphen, and this relies on neither the rate nor the
                    ' METEL code holding one. The first part becomes the rate field and the second
                    ' the code field, each padded to 3 characters.
                    tracciamento = tracciamento & VoceIva.Key.ToString.Split(Chr(45))(0).ToString.PadRight(3, " ")
                    tracciamento = tracciamento & VoceIva.Key.ToString.Split(Chr(45))(1).ToString.PadRight(3, " ")

                    ' Reset for each key, so a key absent from either table contributes zero.
                    ImpoEsenzione = 0
                    ImpostaEsemzone = 0

                    ' For a CODIVA in the CODXOMAGGIO list, the amount was added to both
                    ' AlElenzoEsenzioni and AlTotaleImponEsenzone, so it is summed twice here. An
                    ' IMPORTO of 50 writes a taxable base of 100.
                    If AlElenzoEsenzioni.ContainsKey(VoceIva.Key) Then
                        ImpoEsenzione = CDec(AlElenzoEsenzioni.Item(VoceIva.Key))
                    End If

                    If AlTotaleImponEsenzone.ContainsKey(VoceIva.Key) Then
                        ImpostaEsemzone = CDec(AlTotaleImponEsenzone.Item(VoceIva.Key))
                    End If

                    'imposta
                    Scontoprincipale = CStr(System.Math.Truncate(VoceIva.Value))
                    ' The tax is parsed back from its string form in the current culture before
                    ' formatting.
                    ScontoSecon = Math.Truncate(Math.Abs(CDec(Decimal.Parse(CStr(VoceIva.Value))) - Math.Truncate(CDec(Decimal.Parse(CStr(VoceIva.Value))))) * 100000D).ToString.PadLeft(5, "0")

                    If ScontoSecon.ToString.Length > 5 Then
                        ScontoSecon = ScontoSecon.Substring(0, 5)
                    End If

                    ' Example: two rows with tax 11 each under key "22-" sum to 22, written
                    ' "0000000000022" followed by "00000".
                    tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                    Scontoprincipale = CStr(System.Math.Truncate(ImpostaEsemzone + ImpoEsenzione))
                    ScontoSecon = Math.Truncate(Math.Abs(CDec(ImpostaEsemzone + ImpoEsenzione) - Math.Truncate(CDec(ImpostaEsemzone + ImpoEsenzione))) * 100000D).ToString.PadLeft(5, "0")


                    If ScontoSecon.ToString.Length > 5 Then
                        ScontoSecon = ScontoSecon.Substring(0, 5)
                    End If

                    tracciamento = tracciamento & Scontoprincipale.ToString.PadLeft(13, "0") & ScontoSecon.ToString.PadRight(5, "0")

                    ' The PB records are the last lines of the file.
                    MiaStreamWriter.WriteLine(tracciamento)

                End While

            End If


            ' The writer must be closed before SalvaFile, so that its buffered text reaches the
            ' file and the file is released for reading.
            MiaStreamWriter.Close()
            ' StreamWriter.Close already closes the stream it wraps, so this second Close has no
            ' further effect.
            MioStream.Close()

            ' Saves inside the DBData and DBArchivio transactions passed in, so committing or
            ' rolling back is left to the caller. The date is stored as an integer in yyyyMMdd
            ' form.
            ChiaveDocumento = ObjDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "EDIFA00F_" & TestataFattura.NumeroFattura & ".txt", NomeFileLocale, 0, "", "DFLU", TestataFattura.NumeroFattura, "", "", Login.Utente, 0, "txt", CInt(DateTime.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, ObjAnagraficaFlusso.EntitaRif, 0)

            ' A key of zero or below from SalvaFile stops the method before the EDI link, and the
            ' local file is left on disk.
            If ChiaveDocumento <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If


            ' The link type is always "notacredito", for debit notes as well as credit notes.
            If Not objFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, TestataFattura.Chiave, ChiaveDocumento, ObjAnagraficaFlusso.Codice, "notacredito") Then
                ' The link ties the note's key to the new archive key and the flow code; a False
                ' result throws er_InserisciDocFlussoEDI_ with the archive key.
                Throw New Exception("er_InserisciDocFlussoEDI_" & ChiaveDocumento)
            End If


            ' The local file is deleted only after both the save and the link succeed. On any
            ' error it stays on disk.
            File.Delete(NomeFileLocale)

            ' Reached only after the delete. An empty string is the success value that callers
            ' test for.
            GeneraFile_METEL_NoteCr = ""

        Catch ex As Exception
            ' Every exception is logged with the user, the at_ validation codes included.
            Utility.LogRecord(ex, Login.Utente)
            If Not (ex.Message & "").Trim = "" Then
                ' DocConErrore is set only before the at_ codes are thrown; er_ failures and other
                ' exceptions leave it as the caller passed it.
                GeneraFile_METEL_NoteCr = ex.Message
            Else
                ' An exception with an empty message still yields a non-empty result, so an empty
                ' return always means success.
                GeneraFile_METEL_NoteCr = "errore generico"
            End If
        Finally
            ' Closing here also covers failures before the writer was closed. Closing an already
            ' closed FileStream has no effect.
            If MioStream IsNot Nothing Then
                MioStream.Close()
            End If
        End Try
    End Function

#End Region

End Class
