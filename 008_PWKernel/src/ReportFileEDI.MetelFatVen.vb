' Builds one fixed-width METEL text file from a sales invoice, credit note or debit note, then
' archives it and records its link to the EDI flow. The single method reads the header, its notes,
' the parties, payment data, the lines and the per-rate tax rows through DBDataRead, and caches
' each master record only for the length of the call. Records go out in a set sequence: TA, an
' optional TB, the TC parties, the TD records and the TE totals. Each line then gets an RA record
' followed by whichever RB, RC, RD and RE records apply, and PA and PB close the file when there
' are lines. Only after the file is closed is it passed to SalvaFile and InserisciDocFlussoEDI on
' the caller's connections and transactions.
Imports System.IO
Imports TelnoVan.TelnoVan

Partial Public Class ReportFileEDI
    ''' <summary>
    ''' Builds the METEL text file for one sales document identified by KDoc and archives it. Reads
    ''' go through DBDataRead. The archived copy and the link to the EDI flow are written through
    ''' DBData/DBDataTran and DBArchivio/DBArchivioTran, and this method never commits or rolls back
    ''' those transactions. The result is an empty string on success and the exception message
    ''' otherwise, so callers must test the returned text rather than catch exceptions. DocConErrore
    ''' gets the invoice number only when a field the layout needs is missing (the at_ codes);
    ''' failed lookups (the er_ codes) leave it unchanged.
    ''' </summary>
    Public Function GeneraFile_METEL_FatVen(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String
        ' Declared outside the Try so the Finally block can reach it. It stays Nothing until the
        ' FileStream is opened, so a failure in the header or master lookups, before any file
        ' exists, leaves Finally nothing to close.
        Dim output As FileStream = Nothing
        ' Every failure below ends in the single Catch at the end, whether it is an at_ code, an
        ' er_ code or a runtime error, and the Catch turns it into the returned text. Once a throw
        ' happens no further record is written, and the partial file is never archived or linked.
        Try
            ' The helper objects are all built from the class's Login and live only for this call.
            ' Each read below is handed DBDataRead explicitly, while the archive and flow-link
            ' calls at the end are handed DBData and DBArchivio with their transactions.
            Dim ObjDocumentale As New FunzioniDocumentale(Login)
            Dim Obj As New FunzioniElementi(Login)
            Dim ObjDDTVendita As New FunzioniDDTVendita(Login)
            Dim ObjFattureVendita As New FunzioniFattureVendita(Login)
            Dim ObjOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim ObjAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim ObjFunzModPag As New FunzioniModalitaPagamento(Login)
            Dim ObjProdotti As New FunzioniProdotti(Login)
            ' Holds the at_ code being raised. It is set just before each Throw, so the code
            ' becomes the exception message and is the text the caller receives.
            Dim ErrLineElaborazione As String = ""
            ' Receives the key of the archived file from SalvaFile. That key is then passed to
            ' InserisciDocFlussoEDI, so the flow link points at this archive entry.
            Dim KFile As Integer = 0
            Dim KDocumento As Integer = 0
            Dim KC As Integer = 0
            ' Stays the empty string for the whole method. Padding it on the right with spaces
            ' gives a blank field of the chosen width, and padding it on the left with "0" gives a
            ' zero-filled field, so every empty field in the layout is built from this one value.
            Dim stringa As String = ""
            ' Holds the text of every SQL query in the method. Each query assigns it afresh before
            ' a new command is built.
            Dim myRequest As String = ""
            Dim RigaTestata As String = ""
            ' These four objects are reused by every database query below. Each query creates a
            ' new command, adapter and table, so no rows or parameters carry over from one query
            ' to the next.
            Dim Cmd As Odbc.OdbcCommand = Nothing
            Dim MyDA As Odbc.OdbcDataAdapter = Nothing
            Dim MyDT As DataTable = Nothing
            Dim CmdRow As IEnumerator(Of DataRow) = Nothing

            Dim objTestataFattura As New FunzioniFattureVendita.TestataFatturaVendita

            Dim ObjAnagElementiDEStinatario As New FunzioniElementi.AnagraficaElementi
            Dim ObjAnagElementiCliFatt As New FunzioniElementi.AnagraficaElementi

            Dim ObjAnagCausale As New FunzioniAnagrafiche.CausaleVendita
            Dim ObjAnagProdotto As New FunzioniProdotti.Prodotto
            Dim ObjAssoggettamentofiscale As New FunzioniAnagrafiche.AssoggettamentoFiscale

            Dim ObjTestataDDT As New FunzioniDDTVendita.TestataDDTVendita
            Dim ObjTestataOrdine As New FunzioniOrdiniVendita.TestataOrdineVendita
            Dim ObjModpag As New FunzioniModalitaPagamento.ModalitaPagamento
            ' Filled from the header notes right after the header is read. The same list feeds
            ' both the TB text and the exemption scan further down.
            Dim ArrayNoteFattura As ArrayList = Nothing

            ' Keyed by the trimmed subject code. The holder, the billing customer and every DDT
            ' holder read in the RD section share this table, so a subject that plays more than
            ' one role is read from the database once.
            Dim HtAnagElementi As New Hashtable
            ' The product, VAT regime, causale and payment caches are keyed by trimmed code
            ' strings, while the DDT and order caches below are keyed by the integer header key.
            Dim HtProdotti As New Hashtable
            Dim HtAssogettamentoFiscale As New Hashtable
            Dim HtCausale As New Hashtable
            Dim HtDDT As New Hashtable
            Dim HtOrd As New Hashtable
            Dim HtModPag As New Hashtable
            Dim tipodocfunzdoc As String = ""
            Dim progr As Integer = 0
            '*** Testata ******
            objTestataFattura = ObjFattureVendita.RecuperaTestataFatturaVendita(DBDataRead, KDoc)
            ' A Chiave of 0 or less means the header was not found.
            If objTestataFattura.Chiave <= 0 Then

                ' The message carries the requested key, so the caller can tell which document was
                ' not found. DocConErrore is not touched on this path.
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & KDoc)
            End If

            ' Every header note is requested through NoteDaRecuperare.Tutte. The FATTURA filter is
            ' applied by the loop below, and the same list is read again later for the POSIZIONE
            ' scan.
            ArrayNoteFattura = ObjFattureVendita.RecuperaNoteTestataFatturaVendita(DBDataRead, objTestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

            ' Header notes flagged FATTURA = true are joined into one text for the TB record.
            ' Notes come back in Html mode, so "<BR/>" breaks become spaces. The 350-character cap
            ' matches the TB note field. With no flagged note the text stays empty and no TB
            ' record is written.
            Dim NoteTestata_METEL As String = ""
            ' With an empty list the block is skipped, NoteTestata_METEL stays empty and the TB
            ' record is not written.
            If ArrayNoteFattura.Count > 0 Then
                Dim ObjNota As FunzioniCommenti.Nota
                For Each ObjNota In ArrayNoteFattura
                    ' Only the text "true" selects a note, compared after trimming and lowering.
                    ' So "True" and " TRUE " count, while "1" or "yes" do not.
                    If (ObjNota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                        ' Each selected note is added with a leading space. Example: notes
                        ' "Consegna" and "Piano<BR/>terra" give " Consegna Piano terra", and the
                        ' TrimStart below removes the first space.
                        NoteTestata_METEL = NoteTestata_METEL & " " & CStr(ObjNota.Nota & "").Trim.Replace("<BR/>", " ")
                    End If
                Next
                ' Removes only the separator placed in front of the first selected note; spaces
                ' inside the text stay.
                NoteTestata_METEL = NoteTestata_METEL.TrimStart
                ' Example: a joined text of 420 characters keeps its first 350. A text of exactly
                ' 350 is left whole, because the test is strictly greater than.
                If CStr(NoteTestata_METEL & "").Trim.Length > 350 Then
                    NoteTestata_METEL = CStr(NoteTestata_METEL & "").Trim.Substring(0, 350)
                End If
            End If


            ' The file name is EDIFA00F_ followed by the invoice number, in the generic folder.
            ' FileMode.Create overwrites any file left by an earlier run for the same number.
            Dim NomeFile As String = Utility.CreatePath(TypePath.Generic, "GENERIC", "", "", 0, "") & "EDIFA00F_" & objTestataFattura.NumeroFattura & ".txt"
            Dim write As StreamWriter
            ' The stream is stored in output before the writer is built, so Finally can close it
            ' even if creating the writer fails.
            output = New FileStream(NomeFile, IO.FileMode.Create, IO.FileAccess.Write)
            ' Code page 1252 uses one byte per character, so the character widths padded below are
            ' also byte widths in the file.
            write = New StreamWriter(output, System.Text.Encoding.GetEncoding(1252))
            myRequest = ""
            tipodocfunzdoc = ""
            stringa = ""

            Dim CodCausale As String = ""
            ' Receives the METEL payment code mapped from the payment type; an empty result stops
            ' the file.
            Dim CodModPagCliente As String = ""

            ' The caches start empty on every call, so they only save repeated lookups within this
            ' one document, for example when the holder and the billing customer are the same
            ' subject.
            If HtAnagElementi.ContainsKey(CStr(objTestataFattura.IntestatarioOriginale & "").Trim) Then
                ' On a hit the stored record is reused. Within one call this happens only when the
                ' same code was stored earlier, since the table starts empty.
                ObjAnagElementiDEStinatario = CType(HtAnagElementi(CStr(objTestataFattura.IntestatarioOriginale & "").Trim), FunzioniElementi.AnagraficaElementi)
            Else
                ' The same flags and the RecuperaDefault mode are used for every subject read in
                ' this method. The cached records of holder, billing customer and DDT holders
                ' therefore have the same shape and can be shared through HtAnagElementi.
                ObjAnagElementiDEStinatario = Obj.PrelevaAnagraficaElementi(DBDataRead, objTestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                ' An empty Codice is how a missing subject is detected. The er_ message carries
                ' the code that was asked for.
                If CStr(ObjAnagElementiDEStinatario.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & objTestataFattura.IntestatarioOriginale)
                Else
                    ' The record is stored under its own trimmed Codice, not under the code that
                    ' was requested. Later lookups test the trimmed requested code, so they hit
                    ' the cache when the two codes match.
                    HtAnagElementi.Add(CStr(ObjAnagElementiDEStinatario.Codice & "").Trim, ObjAnagElementiDEStinatario)
                End If

            End If
            ' The test is inverted compared with the holder block, but the effect is the same.
            ' Example: holder C001 and billing customer C001 give one read, and both variables
            ' then point to the same record.
            If Not HtAnagElementi.ContainsKey(CStr(objTestataFattura.ClienteFatturazione & "").Trim) Then
                ObjAnagElementiCliFatt = Obj.PrelevaAnagraficaElementi(DBDataRead, objTestataFattura.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                If CStr(ObjAnagElementiCliFatt.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & objTestataFattura.ClienteFatturazione)
                Else
                    HtAnagElementi.Add(CStr(ObjAnagElementiCliFatt.Codice & "").Trim, ObjAnagElementiCliFatt)
                End If
            Else
                ObjAnagElementiCliFatt = CType(HtAnagElementi(CStr(objTestataFattura.ClienteFatturazione & "").Trim), FunzioniElementi.AnagraficaElementi)

            End If

            ' The causale and payment method lookups each run once per call, since their caches
            ' are empty when reached. A missing code stops the file with the matching er_ message.
            If HtCausale.ContainsKey(CStr(objTestataFattura.Causale & "").Trim) Then
                ObjAnagCausale = CType(HtCausale(CStr(objTestataFattura.Causale & "").Trim), FunzioniAnagrafiche.CausaleVendita)
            Else
                ObjAnagCausale = ObjAnagrafiche.RecuperaCausaleVendita(DBDataRead, objTestataFattura.Causale)

                ' An empty Codice means the causale was not found.
                If CStr(ObjAnagCausale.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & objTestataFattura.Causale)
                Else
                    HtCausale.Add(CStr(ObjAnagCausale.Codice & "").Trim, ObjAnagCausale)
                End If
            End If


            If HtModPag.ContainsKey(CStr(objTestataFattura.ModalitaPagamento & "").Trim) Then
                ObjModpag = CType(HtModPag(CStr(objTestataFattura.ModalitaPagamento & "").Trim), FunzioniModalitaPagamento.ModalitaPagamento)
            Else
                ' The payment method supplies TipologiaPagamento for the METEL code query, and its
                ' Codice and Descrizione for the COD TD record.
                ObjModpag = ObjFunzModPag.RecuperaModalitaPagamento(DBDataRead, objTestataFattura.ModalitaPagamento, False)

                ' An empty Codice means the payment method was not found.
                If CStr(ObjModpag.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaModalitaPagamento_" & objTestataFattura.ModalitaPagamento)
                Else
                    HtModPag.Add(CStr(ObjModpag.Codice & "").Trim, ObjModpag)
                End If
            End If


            ' TA opens the file. Every record after it starts with a two-letter tag, the
            ' recipient's EDI code padded to 20 and the invoice number padded to 17, which ties
            ' the record to this document. PadRight never shortens a value, so one longer than its
            ' width widens the record and moves every later field.
            RigaTestata = "TA"
            ' The six-letter message type follows the tag directly, with no separator.
            RigaTestata = RigaTestata & "INVOIC"
            ' The EDI code of the original holder is required, since no record can be built
            ' without it. Every later record repeats the same check on the same value.
            If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                ' Example: EDI code "ABC123" becomes "ABC123" followed by 14 spaces, filling 20
                ' characters.
                RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
            Else
                ErrLineElaborazione = "at_codedinonpresente"
                ' DocConErrore is a ByRef argument. Setting it here, before the throw, leaves the
                ' invoice number with the caller even though Catch returns only the message.
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            ' The sender address comes from the flow registry and is required just like the EDI
            ' code.
            If CStr(ObjAnagraficaFlusso.IndirizzoUNBMitt & "").Trim <> "" Then
                ' The sender address fills the second 20-character field, right after the
                ' recipient's EDI code.
                RigaTestata = RigaTestata & CStr(ObjAnagraficaFlusso.IndirizzoUNBMitt & "").Trim.ToString.PadRight(20, " ")
            Else
                ErrLineElaborazione = "at_indiunbmitt"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            ' The invoice number is padded to 17 but never cut, so a longer number widens every
            ' record that carries it.
            RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
            ' The date is appended as its text with no padding, so its width in the record depends
            ' on how DataFattura renders.
            RigaTestata = RigaTestata & objTestataFattura.DataFattura.ToString

            ' The document type code is 381 for a credit note and 383 for a debit note. A plain
            ' sale writes 380 unless its transmission type is TD24 or TD25, which map to T24 and
            ' T25. Only these three causale types add a code.
            If ObjAnagCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                RigaTestata = RigaTestata & "381"
            ElseIf ObjAnagCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaDebito Then
                RigaTestata = RigaTestata & "383"
            ElseIf ObjAnagCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Vendita Then
                ' The transmission type is compared after trimming and with exact case. So "TD24"
                ' maps to T24, while any other text, an empty one included, gives 380.
                If CStr(ObjAnagCausale.TipoDocTrasm & "").Trim = "TD24" Then
                    RigaTestata = RigaTestata & "T24"
                ElseIf CStr(ObjAnagCausale.TipoDocTrasm & "").Trim = "TD25" Then
                    RigaTestata = RigaTestata & "T25"
                Else
                    RigaTestata = RigaTestata & "380"
                End If

            End If
            ' Both branches fill the same three characters: "58 " when the recipient uses
            ' electronic invoicing, "9  " otherwise.
            If ObjAnagElementiDEStinatario.ParametriFlussi.UtilizzaFattElettronica Then
                ' The truth value of UtilizzaFattElettronica on the recipient's flow parameters is
                ' all that selects between the two codes.
                RigaTestata = RigaTestata & "58" & " "
            Else
                RigaTestata = RigaTestata & "9" & "  "
            End If

            ' This maps the payment type to the METEL payment code. Rows with an empty DITTA are
            ' shared by all companies. ExecuteScalar returns the first column of the first row, so
            ' when both a shared row and a company row match, the database's row order decides
            ' which one wins. No match gives a null that & "" turns into "", and the file is
            ' rejected with at_codmodpagflusso.
            myRequest = "SELECT CODMODPAGFLUSSO from an_modpag_tipoflu WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND  CODICEFLUSSO='METEL' AND CODICETIPOPAG=?"
            ' The ODBC provider binds ? markers by position, not by name. The two AddWithValue
            ' calls must therefore stay in the same order as the markers: company first, payment
            ' type second.
            Cmd = New Odbc.OdbcCommand(myRequest, DBDataRead)
            ' Login.Azienda & "" turns a missing company into "", which then matches only the
            ' shared rows already covered by the empty-DITTA test.
            Cmd.Parameters.AddWithValue("@DITTA", CStr(Login.Azienda & ""))
            Cmd.Parameters.AddWithValue("@CODICETIPOPAG", CStr(ObjModpag.TipologiaPagamento & "").Trim)
            ' ExecuteScalar gives Nothing when no row matches and DBNull when the column is null.
            ' Appending "" turns both into the empty string that is tested next.
            CodModPagCliente = CStr(Cmd.ExecuteScalar & "")

            If CStr(CodModPagCliente & "").Trim = "" Then
                ErrLineElaborazione = "at_codmodpagflusso"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            ' Payment code "10" writes "1  " and any other code writes "35 ". Both are 3
            ' characters and are followed by the code itself in 3.
            If CStr(CodModPagCliente & "").Trim = "10" Then
                ' Example: code "10" writes "1  " and then "10 ". Code "05" writes "35 " and then
                ' "05 ".
                RigaTestata = RigaTestata & "1  "
            Else
                RigaTestata = RigaTestata & "35 "
            End If
            RigaTestata = RigaTestata & CStr(CodModPagCliente & "").Trim.ToString.PadRight(3, " ")
            ' The currency is padded to 3 characters.
            RigaTestata = RigaTestata & objTestataFattura.Valuta.ToString.PadRight(3, " ")


            ' When no value is longer than its field and a document type code was written, TA is
            ' 80 characters plus the text of DataFattura. WriteLine ends it with the writer's line
            ' terminator, which by default is Environment.NewLine.
            write.WriteLine(RigaTestata)


            'riga esente iva da note testata
            Dim Esenzioneiva As String = ""
            If ArrayNoteFattura.Count > 0 Then
                Dim ObjNota As FunzioniCommenti.Nota
                For Each ObjNota In ArrayNoteFattura
                    ' POSIZIONE is compared after trimming but with exact case, so only "TESTATA"
                    ' in capitals matches.
                    If (ObjNota.CampiCodice("POSIZIONE") & "").trim = "TESTATA" Then
                        If (ObjNota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                            If ObjNota.CampiCodice("TIPONOTA") <> FunzioniCommenti.TipoNota.TariffaDoganale Then
                                Esenzioneiva = ObjNota.Nota
                            End If
                        End If
                    End If
                Next
            End If


            ' TB is optional and is written only when at least one flagged note has text.
            If CStr(NoteTestata_METEL & "").Trim <> "" Then
                ' TB layout: tag, EDI code (20), invoice number (17), a fixed "1  ", a language
                ' code in 3, then the note in 350. When nothing overflows it is 395 characters.
                RigaTestata = "TB"
                If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    ErrLineElaborazione = "at_codedinonpresente"
                    DocConErrore = objTestataFattura.NumeroFattura
                    Throw New Exception(ErrLineElaborazione)
                End If
                RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                RigaTestata = RigaTestata & "1" & "  "
                ' Nazione 0 and 82 both give language IT; any other value gives EN.
                If ObjAnagElementiDEStinatario.Nazione <> 0 AndAlso ObjAnagElementiDEStinatario.Nazione <> 82 Then
                    RigaTestata = RigaTestata & "EN" & " "
                Else
                    RigaTestata = RigaTestata & "IT" & " "
                End If


                ' The note was already trimmed and capped at 350 above, so this padding only fills
                ' short notes with spaces. TB is always written at the same width, whatever the
                ' note length.
                RigaTestata = RigaTestata & CStr(NoteTestata_METEL & "").Trim.ToString.PadRight(350, " ")

                write.WriteLine(RigaTestata)
            End If


            ' The first TC record describes the supplier (SU), built from the company data in
            ' ObjAzienda.
            RigaTestata = "TC"
            If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
            Else
                ErrLineElaborazione = "at_codedinonpresente"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
            ' The party qualifier is two letters plus a space. SU, IV and BF all sit at this same
            ' position, and the RD records place CZ, CN and DP the same way.
            RigaTestata = RigaTestata & "SU" & " "
            ' The VAT number is written here with any country prefix it carries, padded to 35 but
            ' not cut. A later 20-character field writes it again with the prefix removed.
            RigaTestata = RigaTestata & CStr(ObjAzienda.PartitaIva & "").Trim.PadRight(35, " ")
            'se piu di 35 va a nuova riga
            Dim RagSoc1 As String = ""
            Dim RagSoc2 As String = ""
            ' A name of up to 35 characters fills the first name field and leaves the second one
            ' blank. A longer name continues in the second field.
            If CStr(ObjAzienda.Descrizione & "").Trim.ToString.Length > 35 Then
                ' Example: a 50-character name gives RagSoc1 = its first 35 characters and RagSoc2
                ' = the remaining 15. An 80-character name gives characters 1 to 35 and 36 to 70,
                ' and its last 10 characters are not written.
                RagSoc1 = CStr(ObjAzienda.Descrizione & "").Trim.ToString.Substring(0, 35)
                If CStr(ObjAzienda.Descrizione & "").Trim.Trim.ToString.Length > 70 Then
                    RagSoc2 = CStr(ObjAzienda.Descrizione & "").Trim.ToString.Substring(35, 35)
                Else
                    ' For names of 36 to 70 characters, the tail is obtained by removing the first
                    ' 35 characters with Replace rather than with Substring. What remains is the
                    ' text after those 35 characters.
                    RagSoc2 = CStr(ObjAzienda.Descrizione & "").Trim.ToString.Replace(RagSoc1, "")
                End If
            Else
                ' This padding is removed again by the Trim when RagSoc1 is appended, where the
                ' field is padded to 35 once more.
                RagSoc1 = CStr(ObjAzienda.Descrizione & "").Trim.ToString.PadRight(35, " ")
                RagSoc2 = ""
            End If
            RigaTestata = RigaTestata & CStr(RagSoc1 & "").Trim.PadRight(35, " ")
            RigaTestata = RigaTestata & CStr(RagSoc2 & "").Trim.PadRight(35, " ")
            'tutto l'indirizzo: se piu di 70 si tronca, se piu di 35 va su un'altra riga
            Dim IndirizzoRagSoc As String = CStr(ObjAzienda.Indirizzo & "").Trim
            ' Address, city, province and CAP are all required, and any empty one stops the file
            ' with at_indirizzoazienda. City is cut or padded to 35, province and CAP to 9.
            If CStr(IndirizzoRagSoc & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzoazienda"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            ' Over 70 characters the address is cut to 70 and fills both 35-character address
            ' fields at once. Example: a 90-character address keeps its first 70.
            If CStr(IndirizzoRagSoc & "").Trim.Length > 70 Then
                RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.Substring(0, 70)
            ElseIf CStr(IndirizzoRagSoc & "").Trim.Length > 35 Then
                ' Example: a 50-character address writes its first 35 characters, then the
                ' remaining 15 padded to 35, so the two fields always total 70.
                RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.Substring(0, 35)
                RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.Replace(CStr(IndirizzoRagSoc & "").Trim.ToString.Substring(0, 35), "").PadRight(35, " ")
            Else
                RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.PadRight(35, " ")
                ' A short address leaves the second address field blank.
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(35, " ")
            End If
            If CStr(ObjAzienda.Citta & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzoazienda"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            ' City, province and CAP are cut when too long, unlike the VAT number written earlier,
            ' which is only padded.
            If CStr(ObjAzienda.Citta & "").Trim.Length > 35 Then
                RigaTestata = RigaTestata & CStr(ObjAzienda.Citta & "").Trim.ToString.Substring(0, 35)
            Else
                RigaTestata = RigaTestata & CStr(ObjAzienda.Citta & "").Trim.ToString.PadRight(35, " ")
            End If
            If CStr(ObjAzienda.Provincia & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzoazienda"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            If CStr(ObjAzienda.Provincia & "").Trim.Length > 9 Then
                RigaTestata = RigaTestata & CStr(ObjAzienda.Provincia & "").Trim.ToString.Substring(0, 9)
            Else
                RigaTestata = RigaTestata & CStr(ObjAzienda.Provincia & "").Trim.ToString.PadRight(9, " ")
            End If
            If CStr(ObjAzienda.Cap & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzoazienda"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            If CStr(ObjAzienda.Cap & "").Trim.Length > 9 Then
                RigaTestata = RigaTestata & CStr(ObjAzienda.Cap & "").Trim.ToString.Substring(0, 9)
            Else
                RigaTestata = RigaTestata & CStr(ObjAzienda.Cap & "").Trim.ToString.PadRight(9, " ")
            End If
            Dim sigla As String = ""
            ' The country prefix is read from an_nazioni by country code and is required. Replace
            ' removes every occurrence of the prefix from the VAT number, not only a leading one.
            sigla = CStr(Utility.GetCodeValue(DBDataRead, "an_nazioni", ObjAzienda.Nazione, "CODICE", "PREFISSONAZIONE2", False, Nothing, "", -1)).ToString
            If CStr(sigla & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzoazienda"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            ' The prefix is trimmed and padded to 3, so a two-letter prefix is followed by one
            ' space.
            RigaTestata = RigaTestata & CStr(sigla & "").Trim.PadRight(3, " ")
            ' Example: prefix "IT" and VAT "IT01234567890" give "01234567890" padded to 20. A VAT
            ' number stored without the prefix is written unchanged.
            RigaTestata = RigaTestata & CStr(ObjAzienda.PartitaIva & "").Trim.Replace(sigla, "").PadRight(20, " ")
            ' When there is no fiscal code, the VAT number without its prefix takes its place.
            If CStr(ObjAzienda.CodiceFiscale & "").Trim = "" Then
                RigaTestata = RigaTestata & CStr(ObjAzienda.PartitaIva & "").Trim.Replace(sigla, "").PadRight(20, " ")
            Else
                RigaTestata = RigaTestata & CStr(ObjAzienda.CodiceFiscale & "").Trim.PadRight(20, " ")
            End If
            ' The remaining fields of the party record are not filled here and are written as
            ' blanks of their layout widths. The widths and their order must stay as they are so
            ' the receiver finds each field at its position.
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(11, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(17, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(70, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(70, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            ' When no value is longer than its field, each SU, IV and BF record comes to 915
            ' characters. That total is 2 for the tag, 20 and 17 for EDI code and invoice number,
            ' 3 for the qualifier, then the party fields and these trailing blanks.
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(255, " ")

            ' The supplier record always follows TB, or TA when TB is absent, and is written
            ' before the recipient record.
            write.WriteLine(RigaTestata)

            ' The second TC record describes the invoice recipient (IV), taken from the original
            ' holder fetched above.
            RigaTestata = "TC"
            If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
            Else
                ErrLineElaborazione = "at_codedinonpresente"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
            ' "IV" takes the same 3-character qualifier slot as "SU".
            RigaTestata = RigaTestata & "IV" & " "
            ' The recipient's VAT number is written here as stored, padded to 35. The prefix is
            ' removed only in the later 20-character field.
            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.PartitaIVA & "").Trim.PadRight(35, " ")
            'se piu di 35 va a nuova riga
            RagSoc1 = "" : RagSoc2 = ""
            If CStr(ObjAnagElementiDEStinatario.RagioneSociale & "").Trim.ToString.Length > 35 Then
                RagSoc1 = CStr(ObjAnagElementiDEStinatario.RagioneSociale & "").Trim.ToString.Substring(0, 35)
                If CStr(ObjAnagElementiDEStinatario.RagioneSociale & "").Trim.Trim.ToString.Length > 70 Then
                    RagSoc2 = CStr(ObjAnagElementiDEStinatario.RagioneSociale & "").Trim.ToString.Substring(35, 35)
                Else
                    RagSoc2 = CStr(ObjAnagElementiDEStinatario.RagioneSociale & "").Trim.ToString.Replace(RagSoc1, "")
                End If
            Else
                RagSoc1 = CStr(ObjAnagElementiDEStinatario.RagioneSociale & "").Trim.ToString.PadRight(35, " ")
                RagSoc2 = ""
            End If
            RigaTestata = RigaTestata & CStr(RagSoc1 & "").Trim.PadRight(35, " ")
            RigaTestata = RigaTestata & CStr(RagSoc2 & "").Trim.PadRight(35, " ")

            'tutto l'indirizzo: se piu di 70 si tronca, se piu di 35 va su un'altra riga
            Dim ObjIndirizzo As FunzioniElementi.AnagraficaIndirizzo = CType(ObjAnagElementiDEStinatario.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
            ' Street and house number are joined with a space. If both are empty, the trimmed text
            ' is empty and at_indirizzointestatario is raised.
            IndirizzoRagSoc = CStr(ObjIndirizzo.Via & "").Trim & " " & CStr(ObjIndirizzo.Civico & "").Trim

            If CStr(IndirizzoRagSoc & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzointestatario"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            ' The joined text is trimmed before its length is tested. Example: street "Via Roma"
            ' with an empty number gives "Via Roma " before trimming and "Via Roma" after, 8
            ' characters, which takes the short branch.
            If CStr(IndirizzoRagSoc & "").Trim.Length > 70 Then
                RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.Substring(0, 70)
            ElseIf CStr(IndirizzoRagSoc & "").Trim.Length > 35 Then
                RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.Substring(0, 35)
                RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.Replace(CStr(IndirizzoRagSoc & "").Trim.ToString.Substring(0, 35), "").PadRight(35, " ")
            Else
                RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.PadRight(35, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(35, " ")
            End If
            ' Localita, Provincia and CAP of the first address are each required. Any empty one
            ' raises at_indirizzointestatario, the same code as the street check.
            If CStr(ObjIndirizzo.Localita & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzointestatario"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            If CStr(ObjIndirizzo.Localita & "").Trim.Length > 35 Then
                RigaTestata = RigaTestata & CStr(ObjIndirizzo.Localita & "").Trim.ToString.Substring(0, 35)
            Else
                RigaTestata = RigaTestata & CStr(ObjIndirizzo.Localita & "").Trim.ToString.PadRight(35, " ")
            End If
            If CStr(ObjIndirizzo.Provincia & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzointestatario"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            If CStr(ObjIndirizzo.Provincia & "").Trim.Length > 9 Then
                RigaTestata = RigaTestata & CStr(ObjIndirizzo.Provincia & "").Trim.ToString.Substring(0, 9)
            Else
                RigaTestata = RigaTestata & CStr(ObjIndirizzo.Provincia & "").Trim.ToString.PadRight(9, " ")
            End If
            If CStr(ObjIndirizzo.CAP & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzointestatario"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            If CStr(ObjIndirizzo.CAP & "").Trim.Length > 9 Then
                RigaTestata = RigaTestata & CStr(ObjIndirizzo.CAP & "").Trim.ToString.Substring(0, 9)
            Else
                RigaTestata = RigaTestata & CStr(ObjIndirizzo.CAP & "").Trim.ToString.PadRight(9, " ")
            End If
            sigla = ""
            ' The recipient's country prefix comes from the country of its first address, not from
            ' a field of the subject itself. An empty prefix stops the file.
            sigla = CStr(Utility.GetCodeValue(DBDataRead, "an_nazioni", ObjIndirizzo.Nazione, "CODICE", "PREFISSONAZIONE2", False, Nothing, "", -1)).ToString
            If CStr(sigla & "").Trim = "" Then
                ErrLineElaborazione = "at_indirizzointestatario"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            RigaTestata = RigaTestata & CStr(sigla & "").Trim.PadRight(3, " ")
            ' The prefix found for the address country is removed from the recipient's VAT number,
            ' in the same way as for the supplier.
            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.PartitaIva & "").Trim.Replace(sigla, "").PadRight(20, " ")
            If CStr(ObjAnagElementiDEStinatario.CodiceFiscale & "").Trim = "" Then
                RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.PartitaIva & "").Trim.Replace(sigla, "").PadRight(20, " ")
            Else
                RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.CodiceFiscale & "").Trim.PadRight(20, " ")
            End If
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(11, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(17, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(70, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(70, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(255, " ")

            ' The IV record has the same layout and width as the SU record above.
            write.WriteLine(RigaTestata)


            '***** recupero coordinate bancarie ***
            Dim entratobf As Boolean = False

            ' The BF bank is taken first from the invoice. If that code is unknown, the bank in
            ' the billing customer's financial attributes is used instead. With neither, entratobf
            ' stays False and no BF record is written.
            Dim ObjBanche As FunzioniAnagrafiche.Banca
            ' RecuperaBanca is asked for the bank code stored on the invoice. An empty Codice in
            ' the result is treated as not found and brings in the fallback.
            ObjBanche = ObjAnagrafiche.RecuperaBanca(DBDataRead, objTestataFattura.BancaCliente)
            If CStr(ObjBanche.Codice & "").Trim = "" Then
                ' Both conditions must hold: the financial attributes must exist (Codice greater
                ' than 0) and must name a bank. CStr of a missing Banca gives the empty string,
                ' which fails the second test.
                If ObjAnagElementiCliFatt.AttributiFinanziari.Codice > 0 AndAlso CStr(ObjAnagElementiCliFatt.AttributiFinanziari.Banca) <> "" Then
                    ObjBanche = ObjAnagrafiche.RecuperaBanca(DBDataRead, ObjAnagElementiCliFatt.AttributiFinanziari.Banca)
                    If CStr(ObjBanche.Codice & "").Trim <> "" Then
                        entratobf = True
                    End If
                End If
            Else
                entratobf = True
            End If

            If entratobf Then
                RigaTestata = "TC"
                If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    ' Unlike the other EDI-code checks, this message appends the holder's code
                    ' after the at_ code.
                    ErrLineElaborazione = "at_codedinonpresente_" & ObjAnagElementiDEStinatario.Codice
                    DocConErrore = objTestataFattura.NumeroFattura
                    Throw New Exception(ErrLineElaborazione)
                End If
                RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                ' The BF qualifier takes the same slot as SU and IV.
                RigaTestata = RigaTestata & "BF" & " "
                ' CAB followed by ABI forms one identifier in a 35-character field.
                RigaTestata = RigaTestata & (CStr(ObjBanche.Cab & "").Trim & CStr(ObjBanche.Abi & "").Trim).Trim.PadRight(35, " ")
                'se piu di 35 va a nuova riga
                RagSoc1 = "" : RagSoc2 = ""
                If CStr(ObjBanche.Descrizione & "").Trim.ToString.Length > 35 Then
                    RagSoc1 = CStr(ObjBanche.Descrizione & "").Trim.ToString.Substring(0, 35)
                    If CStr(ObjBanche.Descrizione & "").Trim.Trim.ToString.Length > 70 Then
                        RagSoc2 = CStr(ObjBanche.Descrizione & "").Trim.ToString.Substring(35, 35)
                    Else
                        RagSoc2 = CStr(ObjBanche.Descrizione & "").Trim.ToString.Replace(RagSoc1, "")
                    End If
                Else
                    RagSoc1 = CStr(ObjBanche.Descrizione & "").Trim.ToString.PadRight(35, " ")
                    RagSoc2 = ""
                End If
                RigaTestata = RigaTestata & CStr(RagSoc1 & "").Trim.PadRight(35, " ")
                RigaTestata = RigaTestata & CStr(RagSoc2 & "").Trim.PadRight(35, " ")

                ' The five blank fields that follow sit where SU and IV put address, city,
                ' province and CAP (35, 35, 35, 9, 9). The bank record therefore keeps the same
                ' column positions.
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(35, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(35, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(35, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(9, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(9, " ")

                ' The bank's country is always written as IT.
                RigaTestata = RigaTestata & "IT" & " "
                ' These two 20-character fields sit where SU and IV write the VAT number without
                ' prefix and the fiscal code. For the bank both are blank.
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(20, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(20, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(20, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(11, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(17, " ")
                ' The bank name appears a second time in a 70-character field, cut at 70.
                If CStr(ObjBanche.Descrizione & "").Trim.ToString.Length > 70 Then
                    RagSoc1 = CStr(ObjBanche.Descrizione & "").Trim.ToString.Substring(0, 70)
                Else
                    RagSoc1 = CStr(ObjBanche.Descrizione & "").Trim.ToString.PadRight(70, " ")
                End If
                ' RagSoc1 was reassigned just above, so this 70-character field holds the name cut
                ' or padded to 70, apart from the earlier 35-character split.
                RigaTestata = RigaTestata & CStr(RagSoc1 & "").Trim.PadRight(70, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(70, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                ' The bank record comes to the same 915 characters as SU and IV when its values
                ' fit their fields.
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(255, " ")

                ' When neither the invoice bank nor the billing customer's bank is found, this
                ' record is skipped and the TD records follow the IV record directly.
                write.WriteLine(RigaTestata)
            End If


            ' Declared as String but assigned the numeric results of Math.Truncate, so each number
            ' becomes its current-culture text before being padded. Example: Math.Truncate(12.75)
            ' is 12, stored as "12".
            Dim totinteri, totdecimali As String
            ' The TD record for the payment discount (code 22) is written only when the header has
            ' a non-zero discount. It carries the percentage (qualifier 12, 5+5 digits) and the
            ' amount (qualifier 52, 13+5 digits).
            If objTestataFattura.ScontoPagamento <> 0 Then
                RigaTestata = "TD"
                If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    ErrLineElaborazione = "at_codedinonpresente"
                    DocConErrore = objTestataFattura.NumeroFattura
                    Throw New Exception(ErrLineElaborazione)
                End If
                RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                ' The TD code is written in the first 3 characters after the invoice number: two
                ' digits plus a space.
                RigaTestata = RigaTestata & "22" & " "
                ' The "ZZZ" and "SCONTO PAGAMENTO" literals carry their padding as typed-in
                ' spaces. Their lengths must stay as they are, or the later fields lose their
                ' columns.
                RigaTestata = RigaTestata & "ZZZ" & "              "
                RigaTestata = RigaTestata & "SCONTO PAGAMENTO" & "                   "
                RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(35, " ")
                RigaTestata = RigaTestata & "   "
                RigaTestata = RigaTestata & "   "
                RigaTestata = RigaTestata & "   "
                RigaTestata = RigaTestata & "   "
                ' As in TA, the invoice date is appended unpadded.
                RigaTestata = RigaTestata & objTestataFattura.DataFattura
                RigaTestata = RigaTestata & "12 "
                ' totinteri takes the integer part of the percentage. The Truncate drops the
                ' decimals, which the next line extracts on their own.
                totinteri = Math.Truncate(objTestataFattura.ScontoPagamento)
                ' Amounts are written as an integer part and a decimal part side by side, with no
                ' separator. The decimal part is the first five decimals of the value, cut, not
                ' rounded. Example: 2.5 gives "00002" & "50000", so the field is "0000250000".
                totdecimali = Math.Truncate(Math.Abs(CDec(objTestataFattura.ScontoPagamento) - Math.Truncate(CDec(objTestataFattura.ScontoPagamento))) * 100000D).ToString.PadLeft(5, "0")
                If totdecimali.ToString.Length > 5 Then
                    totdecimali = totdecimali.Substring(0, 5)
                End If
                ' Example: a 2% discount gives "0000200000".
                RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")

                RigaTestata = RigaTestata & "52 "
                totinteri = Math.Truncate(objTestataFattura.vaScontoPag)
                ' The decimal digits are padded on the left before being padded on the right.
                ' Example: 12.05 gives 5000 after scaling, "05000" after PadLeft, and the field
                ' "0000000000012" & "05000". Without PadLeft the same digits would read as .5.
                totdecimali = Math.Truncate(Math.Abs(CDec(objTestataFattura.vaScontoPag) - Math.Truncate(CDec(objTestataFattura.vaScontoPag))) * 100000D).ToString.PadLeft(5, "0")
                If totdecimali.ToString.Length > 5 Then
                    totdecimali = totdecimali.Substring(0, 5)
                End If
                ' The amount uses 13 integer digits, against 5 for the percentage above.
                RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")
                write.WriteLine(RigaTestata)

            End If

            ' The second TD record carries the payment method (COD). It is always written, with
            ' code and description cut or padded to 35.
            RigaTestata = "TD"
            If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
            Else
                ErrLineElaborazione = "at_codedinonpresente"
                DocConErrore = objTestataFattura.NumeroFattura
                Throw New Exception(ErrLineElaborazione)
            End If
            RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
            ' "7  " is the TD code for this record, in the slot where the payment-discount record
            ' writes "22 ".
            RigaTestata = RigaTestata & "7  "
            ' "COD" and its trailing spaces form one fixed literal, like "ZZZ" in the discount
            ' record.
            RigaTestata = RigaTestata & "COD" + "              "
            ' The payment method code is padded to 35 without a length cut, while the description
            ' next to it is cut at 35.
            RigaTestata = RigaTestata & CStr(ObjModpag.Codice & "").Trim.PadRight(35, " ")
            If CStr(ObjModpag.Descrizione & "").Trim.Length > 35 Then
                RigaTestata = RigaTestata & CStr(ObjModpag.Descrizione & "").Trim.Substring(0, 35)
            Else
                RigaTestata = RigaTestata & CStr(ObjModpag.Descrizione & "").Trim.PadRight(35, " ")
            End If
            ' The blank fields that close the COD record are written at fixed widths, so the
            ' record length depends only on the code and the description before them.
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(8, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(10, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")

            write.WriteLine(RigaTestata)

            'CARICO LE RIGHE DA RIGHE FATTURE 
            Dim ChiaveDDT_METEL As Integer = 0
            ' Key of the last order for which a VN reference was written; 0 means none yet.
            Dim ChiaveOrd_METEL As Integer = 0
            ' Text of the last customer reference written as a CO record. It starts empty, so the
            ' first non-blank reference always writes one.
            Dim appoggioRifLignefatt As String = ""
            Dim RifOrdConunaRiga As Boolean = False
            ' Maps the "code-description" key of each cost item to the summed VaTot of its lines.
            Dim htSommeVociSpesa As New Hashtable
            ' Sum of VaTot over all cost-item lines. PA subtracts it from Totale when
            ' entratoScontoChiusura is set.
            Dim SommaImponibileRitenute As Decimal = 0
            ' Sum of VaTot over all gift lines. It fills the OMA TE record and is added into the
            ' third PA amount.
            Dim SommaImponibileRitenuteOmaggi As Decimal = 0
            Dim entratosconto As Boolean = False
            Dim entratoOmaggio As Boolean = False
            ' Sum of VaTot over the discount lines, written as a magnitude in the DI TE record.
            Dim sconto As Decimal = 0
            Dim descrdelprodscontoINfattura As String = ""
            ' Set by any product line other than a discount line. It selects which taxable amount
            ' PA writes.
            Dim entratoScontoChiusura As Boolean = False


            ' Lines come sorted by order key and then by sequence, so lines of the same order sit
            ' together and each order gets one VN reference. DDTs are not part of the sort, so a
            ' DDT that comes back after another one is referenced again.
            Dim ArrayRigheFatture As ArrayList = ObjFattureVendita.RecuperaRigheFatturaVendita(DBDataRead, objTestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "CHIAVEORDINE,ORDINAMENTO")
            ' With no lines, the first pass never runs, so every flag stays false and every sum
            ' zero and no TE record is written. The second loop, PA and PB are skipped as well, so
            ' the file ends after the COD TD record.
            If ArrayRigheFatture.Count > 0 Then
                Dim ObjRFattura As FunzioniFattureVendita.RigaFattura

                ' This first pass only builds totals for the TE records. It groups cost-item
                ' amounts by code and description, sums discount lines (product SCONTO or
                ' LBSCONTO) into one amount, and sums gift amounts. Any other product line sets
                ' entratoScontoChiusura, which later changes the taxable total in PA.
                For Each ObjRFattura In ArrayRigheFatture
                    If ObjRFattura.TipoRiga = TipoRigaCicloAttivo.VoceCosto Then
                        ' The key is "code-description". It is split on "-" when the TE records
                        ' are written, so the code part ends at the first hyphen and the
                        ' description part at the second. Equal keys add up: two freight lines of
                        ' 10 and 15 with the same code and description give one TE with 25.
                        If htSommeVociSpesa.ContainsKey(CStr(ObjRFattura.Prodotto & "").Trim & "-" & ObjRFattura.DescrizioneProdotto) Then
                            ' Hashtable values are Objects, so the += relies on late-bound
                            ' addition and stores the running total back in the table. Example:
                            ' freight 10 and then freight 15 under the same key leave 25.
                            htSommeVociSpesa.Item(CStr(ObjRFattura.Prodotto & "").Trim & "-" & ObjRFattura.DescrizioneProdotto) += ObjRFattura.VaTot
                        Else
                            htSommeVociSpesa.Add(CStr(ObjRFattura.Prodotto & "").Trim & "-" & ObjRFattura.DescrizioneProdotto, ObjRFattura.VaTot)
                        End If
                        ' Every cost-item line adds its VaTot here whatever its key. Example: two
                        ' different cost items of 10 and 15 give 25.
                        SommaImponibileRitenute += ObjRFattura.VaTot
                    ElseIf ObjRFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                        ' The two discount product codes are compared after trimming and with
                        ' exact case.
                        If CStr(ObjRFattura.Prodotto & "").Trim = "SCONTO" OrElse CStr(ObjRFattura.Prodotto & "").Trim = "LBSCONTO" Then
                            entratosconto = True
                            sconto += ObjRFattura.VaTot
                            ' When there are several discount lines, only the last description is
                            ' kept for the TE record.
                            descrdelprodscontoINfattura = CStr(ObjRFattura.DescrizioneProdotto & "")
                        Else
                            entratoScontoChiusura = True
                        End If

                    End If
                    ' Gift lines are counted whatever their row type.
                    If ObjRFattura.Omaggio Then
                        ' Gifts are summed here separately from the row-type branches above. A
                        ' gift product line that is not a discount line therefore also sets
                        ' entratoScontoChiusura.
                        entratoOmaggio = True
                        SommaImponibileRitenuteOmaggi += ObjRFattura.VaTot
                    End If
                Next
            End If

            ' The document-level TE records follow: at most one for discounts, at most one for
            ' gifts, then one for each distinct cost item.
            If entratosconto Then
                ' Discount total record. With values that fit, TE records are 146 characters: tag,
                ' EDI code, invoice number, two 3-character codes, a 3-character type, the
                ' 18-character amount, 10 blanks and two 35-character texts.
                RigaTestata = "TE"
                If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    ErrLineElaborazione = "at_codedinonpresente"
                    DocConErrore = objTestataFattura.NumeroFattura
                    Throw New Exception(ErrLineElaborazione)
                End If
                RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                ' "N  " sits in the indicator slot where the gift record writes "A  " and
                ' cost-item records write the indicator from an_vocispesa_tipoflu.
                RigaTestata = RigaTestata & "N  "
                ' "000" fills the 3-character slot where RE records carry their sequence number.
                RigaTestata = RigaTestata & "000"
                RigaTestata = RigaTestata & "DI" & " "

                Dim conciasegno As Decimal
                ' The discount total is written as a magnitude, so a negative sum of discount
                ' lines gives a positive field. CStr and Decimal.Parse both use the current
                ' culture, so the value is read back unchanged.
                conciasegno = Math.Abs(Decimal.Parse(CStr(sconto)))

                totinteri = Math.Truncate(conciasegno)
                totdecimali = Math.Truncate(Math.Abs(CDec(conciasegno) - Math.Truncate(CDec(conciasegno))) * 100000D).ToString.PadLeft(5, "0")
                If totdecimali.ToString.Length > 5 Then
                    totdecimali = totdecimali.Substring(0, 5)
                End If
                RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")

                RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(10, " ")
                ' The discount description is padded to 35 but not cut.
                RigaTestata = RigaTestata & CStr(descrdelprodscontoINfattura & "").ToString.PadRight(35, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                write.WriteLine(RigaTestata)

            End If

            If entratoOmaggio Then
                RigaTestata = "TE"
                If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    ErrLineElaborazione = "at_codedinonpresente"
                    DocConErrore = objTestataFattura.NumeroFattura
                    Throw New Exception(ErrLineElaborazione)
                End If
                RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                RigaTestata = RigaTestata & "A  "
                RigaTestata = RigaTestata & "000"
                ' "OMA" takes the slot where the discount record writes "DI " and cost items write
                ' their flow code.
                RigaTestata = RigaTestata & "OMA"

                ' The gift sum is split into an integer part and five decimals, in the same 13+5
                ' layout as the discount total.
                totinteri = Math.Truncate(SommaImponibileRitenuteOmaggi)
                totdecimali = Math.Truncate(Math.Abs(CDec(SommaImponibileRitenuteOmaggi) - Math.Truncate(CDec(SommaImponibileRitenuteOmaggi))) * 100000D).ToString.PadLeft(5, "0")
                If totdecimali.ToString.Length > 5 Then
                    totdecimali = totdecimali.Substring(0, 5)
                End If
                RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")

                RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(10, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                write.WriteLine(RigaTestata)

            End If

            ' Hashtable enumeration has no defined order, so cost-item TE records can come out in
            ' any order, not in line order.
            If htSommeVociSpesa.Count > 0 Then
                Dim singlevocespesa As DictionaryEntry
                ' Each entry is a DictionaryEntry whose Key is the "code-description" text and
                ' whose Value is the summed amount.
                For Each singlevocespesa In htSommeVociSpesa

                    RigaTestata = "TE"
                    If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                        RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                    Else
                        ErrLineElaborazione = "at_codedinonpresente"
                        DocConErrore = objTestataFattura.NumeroFattura
                        Throw New Exception(ErrLineElaborazione)
                    End If
                    RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                    Dim codifica As String = ""
                    Dim indicatore As String = ""

                    ' This fetches the METEL code and indicator for the cost item. When several
                    ' rows match, the last row read is used. With no match both stay empty and
                    ' blanks are written.
                    myRequest = "select CODIFICAFLUSSO,INDICATORE from an_vocispesa_tipoflu WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICEFLUSSO='METEL' "
                    myRequest = myRequest & " AND CODICEVOCESPESA=?"

                    Cmd = New Odbc.OdbcCommand(myRequest, DBDataRead)
                    Cmd.Parameters.AddWithValue("@DITTA", CStr(Login.Azienda & ""))
                    ' Split on "-" takes the text before the first hyphen. Example: key
                    ' "TR01-Trasporto" queries code "TR01".
                    Cmd.Parameters.AddWithValue("@CODICEVOCESPESA", CStr(singlevocespesa.Key.ToString.Split("-")(0) & "").ToString)
                    MyDA = New Odbc.OdbcDataAdapter(Cmd)
                    MyDT = New DataTable
                    MyDA.Fill(MyDT)

                    CmdRow = MyDT.Rows.GetEnumerator()

                    ' Each row overwrites the two values, so after the loop they hold the last row
                    ' the database returned.
                    While CmdRow.MoveNext()

                        codifica = CStr(CmdRow.Current("CODIFICAFLUSSO") & "").trim
                        indicatore = CStr(CmdRow.Current("INDICATORE") & "").trim
                    End While
                    ' This record carries the indicator (3), "000" and the flow code (3), followed
                    ' by the amount, the blanks and the description, in the same slots as the
                    ' discount and gift records.
                    RigaTestata = RigaTestata & CStr(indicatore & "").Trim.ToString.PadRight(3, " ")
                    RigaTestata = RigaTestata & "000"
                    RigaTestata = RigaTestata & CStr(codifica & "").trim.ToString.PadRight(3, " ")

                    Dim conciasegno As Decimal
                    ' Value is an Object. Appending "" makes it text before Decimal.Parse, and
                    ' Math.Abs writes a negative sum as a magnitude.
                    conciasegno = Math.Abs(Decimal.Parse(CStr(singlevocespesa.Value & "")))

                    totinteri = Math.Truncate(conciasegno)
                    totdecimali = Math.Truncate(Math.Abs(CDec(conciasegno) - Math.Truncate(CDec(conciasegno))) * 100000D).ToString.PadLeft(5, "0")
                    If totdecimali.ToString.Length > 5 Then
                        totdecimali = totdecimali.Substring(0, 5)
                    End If
                    RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")

                    RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(10, " ")
                    ' Example: key "TR01-Trasporto" gives "Trasporto" padded to 35. The
                    ' description is padded but not cut.
                    RigaTestata = RigaTestata & singlevocespesa.Key.ToString.Split("-")(1).ToString.PadRight(35, " ")
                    RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                    write.WriteLine(RigaTestata)

                Next
            End If

            Dim ObjRigaFattura As FunzioniFattureVendita.RigaFattura
            Dim ArrayRigheNote As ArrayList
            ' Sequence counter for the RE records of the current line, reset to 1 at the start of
            ' each line.
            Dim QuantitaNoteInRiga As Integer = 1
            Dim appoggionote As String
            Dim ObjNotaRiga As FunzioniCommenti.Nota


            If ArrayRigheFatture.Count > 0 Then
                ' Second pass over the same list, in the order CHIAVEORDINE then ORDINAMENTO. Each
                ' line writes its RA record first, then its RB, RC, RD and RE records as they
                ' apply.
                For Each ObjRigaFattura In ArrayRigheFatture
                    QuantitaNoteInRiga = 1
                    ' Line notes flagged RIPORTASUFATTURA = true are joined for the RB record,
                    ' with "<BR/>" turned into spaces and the text capped at the 350-character
                    ' field.
                    ArrayRigheNote = ObjFattureVendita.RecuperaNoteRigaFattura(DBDataRead, ObjRigaFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    appoggionote = ""

                    If ArrayRigheNote.Count > 0 Then
                        For Each ObjNotaRiga In ArrayRigheNote
                            ' Only the text "true" in RIPORTASUFATTURA selects a line note,
                            ' compared after trimming and lowering.
                            If (ObjNotaRiga.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" Then
                                appoggionote &= " " & CStr(ObjNotaRiga.Nota & "").Trim.Replace("<BR/>", " ")
                            End If
                        Next
                        appoggionote = appoggionote.TrimStart
                        If CStr(appoggionote & "").Trim.Length > 350 Then
                            appoggionote = CStr(appoggionote & "").Trim.Substring(0, 350)
                        End If
                    End If
                    '***** Inizio dettaglio *****

                    RifOrdConunaRiga = False
                    ' The VAT regime of each line is cached by code. The same cache later decides
                    ' which tax rows produce PB totals.
                    If HtAssogettamentoFiscale.ContainsKey(CStr(ObjRigaFattura.CodiceIva & "").Trim) Then
                        ObjAssoggettamentofiscale = CType(HtAssogettamentoFiscale(CStr(ObjRigaFattura.CodiceIva & "").Trim), FunzioniAnagrafiche.AssoggettamentoFiscale)
                    Else
                        ' The VAT code is trimmed before the lookup. The regime supplies the rate
                        ' written in RA, and its presence in the cache later selects the tax rows
                        ' that reach PB.
                        ObjAssoggettamentofiscale = ObjAnagrafiche.RecuperaAssoggettamentoFiscale(DBDataRead, CStr(ObjRigaFattura.CodiceIva & "").Trim)

                        ' An empty Codice means the VAT regime was not found, and the whole file
                        ' stops.
                        If CStr(ObjAssoggettamentofiscale.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & ObjRigaFattura.CodiceIva)
                        Else
                            HtAssogettamentoFiscale.Add(CStr(ObjAssoggettamentofiscale.Codice & "").Trim, ObjAssoggettamentofiscale)
                        End If
                    End If

                    ' DDT and order headers are fetched once per key and kept for the reference
                    ' records below.
                    If ObjRigaFattura.ChiaveDDT > 0 Then
                        If HtDDT.ContainsKey(ObjRigaFattura.ChiaveDDT) Then
                            ObjTestataDDT = CType(HtDDT(ObjRigaFattura.ChiaveDDT), FunzioniDDTVendita.TestataDDTVendita)
                        Else
                            ObjTestataDDT = ObjDDTVendita.RecuperaTestataDDTVendita(DBDataRead, ObjRigaFattura.ChiaveDDT)
                            ' A Chiave of 0 or less means the DDT header was not found.
                            If ObjTestataDDT.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataDDTVendita_" & ObjRigaFattura.ChiaveDDT)
                            Else
                                HtDDT.Add(ObjTestataDDT.Chiave, ObjTestataDDT)
                            End If
                        End If
                    End If
                    ' As with DDTs, a line without an order leaves ObjTestataOrdine holding the
                    ' previous line's order.
                    If ObjRigaFattura.ChiaveOrdine > 0 Then
                        If HtOrd.ContainsKey(ObjRigaFattura.ChiaveOrdine) Then
                            ObjTestataOrdine = CType(HtOrd(ObjRigaFattura.ChiaveOrdine), FunzioniOrdiniVendita.TestataOrdineVendita)
                        Else
                            ObjTestataOrdine = ObjOrdiniVendita.RecuperaTestataOrdineVendita(DBDataRead, ObjRigaFattura.ChiaveOrdine)
                            If ObjTestataOrdine.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataDDTVendita_" & ObjRigaFattura.ChiaveOrdine)
                            Else
                                HtOrd.Add(ObjTestataOrdine.Chiave, ObjTestataOrdine)
                            End If
                        End If
                    End If

                    '*****************************************************************************************************
                    '*Codice     Tipo di dati                Contenuto                          Lung.Momento. Def.N. rif.*
                    '*RA         1  !stringa  ! RIGA-AT   1  !Codice fisso = "RA"             !   2  ! 1  ! 1  ! S ! 001  *
                    '*CODEDI     5  !stringa  !           3  !Cod. EDI punto vendita          !  20  ! 4  !  ..............! *
                    '*NUMDOC     8  !numerico !           4  !Numero del documento            !  17  ! N  !  ..............! *
                    '*NRIGA      9  !numerico !           A  !N. riga                          !   6  ! N  !  ..............! *
                    '*CODPRD     13 !stringa  !           B  !Codice prodotto                 !  35  ! A  !  ..............! *
                    '*DESCPRD    15 !stringa  !           C  !Descrizione prodotto            !  35  ! A  !  ..............! *
                    '******************************************************************************************************

                    RigaTestata = "RA"
                    If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                        RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                    Else
                        ErrLineElaborazione = "at_codedinonpresente"
                        DocConErrore = objTestataFattura.NumeroFattura
                        Throw New Exception(ErrLineElaborazione)
                    End If
                    RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                    ' The line number is Ordinamento left-padded with zeros to 6, so 10 becomes
                    ' "000010". It ties the RB, RC, RD and RE records to this RA.
                    RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                    ' Six blanks follow the line number, before the product fields.
                    RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(6, " ")
                    ' Discount lines carry no product code or EAN, only the flow's brand code.
                    If ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso (CStr(ObjRigaFattura.Prodotto & "").Trim = "SCONTO" OrElse CStr(ObjRigaFattura.Prodotto & "").Trim = "LBSCONTO") Then

                        ' Discount lines write a blank product code, the flow's brand code in 3
                        ' and a blank EAN in 35.
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                        RigaTestata = RigaTestata & CStr(ObjAnagraficaFlusso.Marchio & "").Trim.ToString.PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")

                    ElseIf ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                        ' The product master is read here only for the EAN. A product code that
                        ' does not resolve stops the whole file.
                        If HtProdotti.ContainsKey(CStr(ObjRigaFattura.Prodotto & "").Trim) Then
                            ObjAnagProdotto = CType(HtProdotti(CStr(ObjRigaFattura.Prodotto & "").Trim), FunzioniProdotti.Prodotto)
                        Else
                            ' A product missing from the master stops the whole file, with the er_
                            ' code naming the line's product.
                            ObjAnagProdotto = ObjProdotti.PrelevaProdotto(DBDataRead, CStr(ObjRigaFattura.Prodotto & "").Trim, False, False)
                            If CStr(ObjAnagProdotto.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaPRodotto_" & ObjRigaFattura.Prodotto)
                            Else
                                HtProdotti.Add(CStr(ObjAnagProdotto.Codice & "").Trim, ObjAnagProdotto)
                            End If
                        End If


                        ' The product code comes from the invoice line, not from the master
                        ' record, and is padded to 35 without a cut.
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Prodotto & "").Trim.ToString.PadRight(35, " ")
                        RigaTestata = RigaTestata & CStr(ObjAnagraficaFlusso.Marchio & "").Trim.ToString.PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(ObjAnagProdotto.Ean13 & "").Trim.ToString.PadRight(35, " ")
                    ElseIf ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.VoceCosto Then
                        ' Cost-item lines leave code, brand and EAN blank, keeping the same 73
                        ' characters.
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                    End If

                    ' The line description is cut at 35 here, unlike the TE descriptions, which
                    ' are only padded.
                    If CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim.ToString.Length > 35 Then
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim.ToString.Substring(0, 35)
                    Else
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim.ToString.PadRight(35, " ")
                    End If

                    '*************************
                    '*QTA         24 !numerico ! b 4   !Quantita'                     !  15  ! num. ! 5 4 ! S ! 004  *
                    '*UM         25 !stringa  ! b 5   !Unita' di misura              !   3  ! A  !( . ! S ! 005  *  
                    '*********************************************************************************************

                    If ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso (CStr(ObjRigaFattura.Prodotto & "").Trim = "SCONTO" OrElse CStr(ObjRigaFattura.Prodotto & "").Trim = "LBSCONTO") Then
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")

                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")

                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(6, " ")


                    ElseIf ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                        ' Quantity uses the same split into integer and decimal digits as the
                        ' amounts, but with 10 integer digits.
                        totinteri = Math.Truncate(ObjRigaFattura.Quantita)

                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Quantita) - Math.Truncate(CDec(ObjRigaFattura.Quantita))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        ' Quantities use 10 integer and 5 decimal digits, so 12.5 becomes
                        ' "0000000012" & "50000".
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(10, "0") & totdecimali.ToString.PadRight(5, "0")

                        ' Units are mapped to METEL units: NR to PCE, KG to KGM, MT to LM, LT to
                        ' LE.
                        Select Case ObjRigaFattura.UnitaMisura.ToString.ToUpper
                            Case "NR"
                                RigaTestata = RigaTestata & "PCE"
                            Case "KG"
                                RigaTestata = RigaTestata & "KGM"
                            Case "MT"
                                RigaTestata = RigaTestata & "LM "
                            Case "LT"
                                RigaTestata = RigaTestata & "LE "
                            Case Else
                                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        End Select
                        ' Product lines always write "000001" in the 6-character field after the
                        ' unit.
                        RigaTestata = RigaTestata & "000001"
                    ElseIf ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.VoceCosto Then
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")

                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")

                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(6, " ")

                    End If
                    '**********************************************************************************************
                    '*VUNITLIRE   26 !numerico ! b 6   !Prezzo al lordo                   !  15  ! num. ! 11-13! S ! 006  *
                    '*IMPLIRE     27 !numerico ! b 7   !Prezzo netto unitario             !  15  ! num. ! 11-13! S ! 007  *
                    '*************************


                    If ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso (CStr(ObjRigaFattura.Prodotto & "").Trim = "SCONTO" OrElse CStr(ObjRigaFattura.Prodotto & "").Trim = "LBSCONTO") Then
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadLeft(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadLeft(15, " ")

                    ElseIf ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso ObjRigaFattura.Sconto1 = 0 AndAlso ObjRigaFattura.Sconto2 = 0 AndAlso ObjRigaFattura.Sconto3 = 0 AndAlso ObjRigaFattura.Sconto4 = 0 AndAlso ObjRigaFattura.Sconto5 = 0 _
                         AndAlso ObjRigaFattura.Sconto6 = 0 AndAlso ObjRigaFattura.Sconto7 = 0 AndAlso ObjRigaFattura.Sconto8 = 0 AndAlso ObjRigaFattura.Sconto9 = 0 AndAlso ObjRigaFattura.ScontoNC = 0 Then

                        RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadLeft(15, " ")

                        totinteri = Math.Truncate(ObjRigaFattura.Prezzo)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Prezzo) - Math.Truncate(CDec(ObjRigaFattura.Prezzo))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(10, "0") & totdecimali.ToString.PadRight(5, "0")
                    ElseIf ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                        totinteri = Math.Truncate(ObjRigaFattura.Prezzo)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Prezzo) - Math.Truncate(CDec(ObjRigaFattura.Prezzo))) * 100000D).ToString.PadLeft(5, "0")

                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(10, "0") & totdecimali.ToString.PadRight(5, "0")

                        RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadLeft(15, " ")
                    ElseIf ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.VoceCosto Then
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadLeft(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadLeft(15, " ")

                    End If

                    ' One more 15-character field is always blank.
                    RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadLeft(15, " ")


                    '**********************************************************************************************
                    '*UMPRZ       29 !stringa  ! b 8   !Unita' di misura prezzi        !   3  ! A  !( . ! N ! 008  *
                    '*********************************************************************************************
                    If ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso (CStr(ObjRigaFattura.Prodotto & "").Trim = "SCONTO" OrElse CStr(ObjRigaFattura.Prodotto & "").Trim = "LBSCONTO") Then
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                    ElseIf ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto Then

                        Select Case ObjRigaFattura.UnitaMisura.ToString.ToUpper
                            Case "NR"
                                RigaTestata = RigaTestata & "PCE"
                            Case "KG"
                                RigaTestata = RigaTestata & "KGM"
                            Case "MT"
                                RigaTestata = RigaTestata & "LM "
                            Case "LT"
                                RigaTestata = RigaTestata & "LE "
                            Case Else
                                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        End Select
                    ElseIf ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.VoceCosto Then
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                    End If
                    '*****************************************************************************************
                    '*IMPTOT      30 !numerico !           A  !Importo totale riga              !   15 ! num. ! 11-13! S ! 030  *
                    '***************************************************************************************** 

                    totinteri = Math.Abs(Math.Truncate(ObjRigaFattura.VaTot))
                    totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.VaTot) - Math.Truncate(CDec(ObjRigaFattura.VaTot))) * 100000D).ToString.PadLeft(5, "0")
                    If totdecimali.ToString.Length > 5 Then
                        totdecimali = totdecimali.Substring(0, 5)
                    End If
                    RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")


                    RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                    ' Only the integer part of the VAT rate is written, left-aligned in 3
                    ' characters, so 22 becomes "22 ".
                    RigaTestata = RigaTestata & Math.Abs(Math.Truncate(ObjAssoggettamentofiscale.Aliquota)).ToString.PadRight(3, " ")
                    ' The same line amount is written a second time, after the VAT rate.
                    totinteri = Math.Abs(Math.Truncate(ObjRigaFattura.VaTot))
                    totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.VaTot) - Math.Truncate(CDec(ObjRigaFattura.VaTot))) * 100000D).ToString.PadLeft(5, "0")
                    If totdecimali.ToString.Length > 5 Then
                        totdecimali = totdecimali.Substring(0, 5)
                    End If
                    RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")

                    ' An empty string padded on the left with "0" gives eighteen zeros, which is a
                    ' zero amount in the 13+5 layout.
                    RigaTestata = RigaTestata & CStr(stringa & "").PadLeft(18, "0")

                    ' Discount lines use qualifier L12 instead of VAT.
                    If ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso (CStr(ObjRigaFattura.Prodotto & "").Trim = "SCONTO" OrElse CStr(ObjRigaFattura.Prodotto & "").Trim = "LBSCONTO") Then
                        RigaTestata = RigaTestata & "L12"
                    Else
                        RigaTestata = RigaTestata & "VAT"
                    End If
                    Dim CDIVA As String = ""

                    ' This is the VAT code as mapped for the METEL flow in an_assogiva_tipoflu. An
                    ' empty result is written as three blanks.
                    CDIVA = CStr(Utility.GetCodeValue(DBDataRead, "an_assogiva_tipoflu", ObjRigaFattura.CodiceIva, "CODICEIVA", "CODIFICAFLUSSO", False, Nothing, "", -1) & "").ToString
                    ' The mapped VAT code is trimmed and padded to 3, so a code longer than 3
                    ' widens the record.
                    RigaTestata = RigaTestata & CStr(CDIVA & "").Trim.ToString.PadRight(3, " ")
                    RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                    RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")

                    ' With values that fit their fields, an RA record is 367 characters long.
                    write.WriteLine(RigaTestata)

                    ' RB carries the line notes and is written only when a flagged note has text.
                    If CStr(appoggionote & "").Trim <> "" Then
                        RigaTestata = "RB"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")

                        ' "LIN" is followed by the header's MotivazioneDoc padded to 3, then the
                        ' language code chosen the same way as in TB.
                        RigaTestata = RigaTestata & "LIN"
                        RigaTestata = RigaTestata & CStr(objTestataFattura.MotivazioneDoc & "").Trim.ToString.PadRight(3, " ")
                        If ObjAnagElementiDEStinatario.Nazione <> 0 AndAlso ObjAnagElementiDEStinatario.Nazione <> 82 Then
                            RigaTestata = RigaTestata & "EN" & " "
                        Else
                            RigaTestata = RigaTestata & "IT" & " "
                        End If

                        ' The same 350-character note field as TB; the text was capped above.
                        RigaTestata = RigaTestata & CStr(appoggionote & "").Trim.ToString.PadRight(350, " ")
                        write.WriteLine(RigaTestata)

                    End If

                    'scrivo riga omaggio
                    If ObjRigaFattura.Omaggio Then
                        ' A gift line always gets this RB record after any note RB. It uses the
                        ' fixed "L03" and "IT " in place of the header motivation and the country
                        ' test.
                        RigaTestata = "RB"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")

                        RigaTestata = RigaTestata & "LIN"
                        RigaTestata = RigaTestata & "L03"
                        RigaTestata = RigaTestata & "IT" & " "
                        ' The letters of the word are joined with spaces and followed by the
                        ' description. Example: description "Cavo" gives "O M A G G I O Cavo".
                        Dim appogiomarchi As String = "O" + " M" + " A" + " G" + " G" + " I" + " O" + " " & CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim
                        If CStr(appogiomarchi & "").Trim.ToString.Length > 350 Then
                            RigaTestata = RigaTestata & CStr(appogiomarchi & "").Trim.ToString.Substring(0, 350)
                        Else
                            RigaTestata = RigaTestata & CStr(appogiomarchi & "").Trim.ToString.PadRight(350, " ")
                        End If
                        write.WriteLine(RigaTestata)

                    End If


                    'riferimento alla bolla quando cambia il DDT
                    Dim CambioDDT_METEL As Boolean = ObjRigaFattura.ChiaveDDT > 0 AndAlso ObjRigaFattura.ChiaveDDT <> ChiaveDDT_METEL
                    If ObjRigaFattura.ChiaveDDT > 0 AndAlso ObjRigaFattura.ChiaveDDT <> ChiaveDDT_METEL Then

                        RigaTestata = "RC"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        ' "AAK" is written with no trailing space and fills its 3 characters.
                        RigaTestata = RigaTestata & "AAK" & ""
                        ' The DDT number is padded to 20 but not cut; the DDT date follows
                        ' unpadded.
                        RigaTestata = RigaTestata & CStr(ObjTestataDDT.NumeroDDT & "").Trim.ToString.PadRight(20, " ")
                        RigaTestata = RigaTestata & ObjTestataDDT.DataDDT
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(6, " ")

                        write.WriteLine(RigaTestata)

                        ' ObjTestataDDT was fetched, or taken from the cache, for this line's
                        ' ChiaveDDT, so its Chiave equals that key.
                        ChiaveDDT_METEL = ObjTestataDDT.Chiave

                    End If


                    'riferimento all'ordine che la fattura evade
                    If ObjRigaFattura.ChiaveOrdine > 0 AndAlso ObjRigaFattura.ChiaveOrdine <> ChiaveOrd_METEL Then
                        ' The order row, looked up by ChiaveRigaOrdine, supplies the order number
                        ' and date written in the VN reference. A missing row stops the file.
                        Dim ObjRigaOrdine As FunzioniOrdiniVendita.RigaOrdine = ObjOrdiniVendita.RecuperaRigaOrdineVendita(DBDataRead, ObjRigaFattura.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If ObjRigaOrdine.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineVendita_" & ObjRigaFattura.ChiaveRigaOrdine)
                        End If
                        RigaTestata = "RC"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")

                        ' "VN " takes the qualifier slot where the DDT reference writes "AAK".
                        RigaTestata = RigaTestata & "VN" & " "
                        If CStr(ObjRigaOrdine.NumeroOrdine & "").Trim.Length > 20 Then
                            RigaTestata = RigaTestata & CStr(ObjRigaOrdine.NumeroOrdine & "").Trim.ToString.Substring(0, 20)
                        Else
                            RigaTestata = RigaTestata & CStr(ObjRigaOrdine.NumeroOrdine & "").Trim.ToString.PadRight(20, " ")
                        End If
                        ' When the stored value is not a valid date, the date field is filled with
                        ' "00000000".
                        If Utility.IsDate(CStr(ObjRigaOrdine.DataOrdine)) Then
                            RigaTestata = RigaTestata & ObjRigaOrdine.DataOrdine
                        Else
                            RigaTestata = RigaTestata & "00000000"
                        End If
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(6, " ")

                        write.WriteLine(RigaTestata)

                        ' ObjTestataOrdine was set for this line's ChiaveOrdine above.
                        ChiaveOrd_METEL = ObjTestataOrdine.Chiave

                        ' This flag is reset for every line and set only when this line wrote an
                        ' order reference. It brings in the RD party records below.
                        RifOrdConunaRiga = True

                    End If


                    ' The customer reference (CO) is written only when its text changes from the
                    ' last one written. A blank reference neither writes a record nor resets the
                    ' remembered value.
                    If CStr(ObjRigaFattura.Riferimenti & "").Trim <> "" Then
                        ' Example: references "R1", "R1", blank, "R1" on four lines write one CO
                        ' record, on the first line, because the blank one keeps "R1" as the
                        ' remembered value.
                        If CStr(ObjRigaFattura.Riferimenti & "").Trim <> CStr(appoggioRifLignefatt & "").Trim Then
                            RigaTestata = "RC"
                            If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                                RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                            Else
                                ErrLineElaborazione = "at_codedinonpresente"
                                DocConErrore = objTestataFattura.NumeroFattura
                                Throw New Exception(ErrLineElaborazione)
                            End If
                            RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                            RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                            RigaTestata = RigaTestata & "CO" & " "
                            ' References longer than 20 characters are cut to 20.
                            If CStr(ObjRigaFattura.Riferimenti & "").Trim.Length > 20 Then
                                RigaTestata = RigaTestata & CStr(ObjRigaFattura.Riferimenti & "").Trim.ToString.Substring(0, 20)
                            Else
                                RigaTestata = RigaTestata & CStr(ObjRigaFattura.Riferimenti & "").Trim.ToString.PadRight(20, " ")
                            End If

                            ' When DataRiferimenti is not a valid date, the field gets "00000000",
                            ' as for the order date.
                            If Utility.IsDate(ObjRigaFattura.DataRiferimenti) Then
                                RigaTestata = RigaTestata & ObjRigaFattura.DataRiferimenti
                            Else
                                RigaTestata = RigaTestata & "00000000"
                            End If
                            RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(6, " ")

                            write.WriteLine(RigaTestata)
                            ' The remembered value is the full trimmed reference, even when only
                            ' its first 20 characters were written.
                            appoggioRifLignefatt = CStr(ObjRigaFattura.Riferimenti & "").Trim

                        End If
                    End If
                    ' The price-list reference (PL) is written for every product line and for
                    ' lines of type 5, using the flow's list number and date.
                    If ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto OrElse ObjRigaFattura.TipoRiga = CType(5, TipoRigaCicloAttivo) Then
                        RigaTestata = "RC"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "PL" & " "
                        ' The list number comes from the flow registry, not from the line, so
                        ' every PL record of the file carries the same number and date.
                        RigaTestata = RigaTestata & CStr(ObjAnagraficaFlusso.NumListino & "").Trim.ToString.PadRight(20, " ")
                        If Utility.IsDate(ObjAnagraficaFlusso.DataListino) Then
                            RigaTestata = RigaTestata & ObjAnagraficaFlusso.DataListino
                        Else
                            RigaTestata = RigaTestata & "00000000"
                        End If
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(6, " ")

                        write.WriteLine(RigaTestata)

                    End If

                    ' Party records follow when this line wrote an order reference, or when its
                    ' DDT differs from the last DDT written. They are the supplier (CZ), the
                    ' consignee (CN) and, for lines with a DDT, the delivery party (DP).
                    If CambioDDT_METEL OrElse RifOrdConunaRiga Then

                        ' The country prefix is read again for the company and removed from the
                        ' VAT number in the CZ record. The emptiness checks for company data
                        ' already ran for the SU record.
                        sigla = ""
                        ' The supplier's prefix is looked up again for each group of RD records
                        ' rather than reused from the SU section.
                        sigla = CStr(Utility.GetCodeValue(DBDataRead, "an_nazioni", ObjAzienda.Nazione, "CODICE", "PREFISSONAZIONE2", False, Nothing, "", -1)).ToString

                        RigaTestata = "RD"

                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "CZ" & " "
                        'solo vat = partita iva
                        RigaTestata = RigaTestata & "VA" & " "
                        ' The VAT number without its prefix is padded to 35 but not cut.
                        RigaTestata = RigaTestata & CStr(ObjAzienda.PartitaIva & "").Trim.Replace(sigla, "").PadRight(35, " ")
                        'se piu di 35 va a nuova riga
                        RagSoc1 = "" : RagSoc2 = ""
                        If CStr(ObjAzienda.Descrizione & "").Trim.ToString.Length > 35 Then
                            RagSoc1 = CStr(ObjAzienda.Descrizione & "").Trim.ToString.Substring(0, 35)
                            If CStr(ObjAzienda.Descrizione & "").Trim.Trim.ToString.Length > 70 Then
                                RagSoc2 = CStr(ObjAzienda.Descrizione & "").Trim.ToString.Substring(35, 35)
                            Else
                                RagSoc2 = CStr(ObjAzienda.Descrizione & "").Trim.ToString.Replace(RagSoc1, "")
                            End If
                        Else
                            RagSoc1 = CStr(ObjAzienda.Descrizione & "").Trim.ToString.PadRight(35, " ")
                            RagSoc2 = ""
                        End If
                        RigaTestata = RigaTestata & CStr(RagSoc1 & "").Trim.PadRight(35, " ")
                        RigaTestata = RigaTestata & CStr(RagSoc2 & "").Trim.PadRight(35, " ")

                        'tutto l'indirizzo: se piu di 70 si tronca, se piu di 35 va su un'altra riga
                        IndirizzoRagSoc = CStr(ObjAzienda.Indirizzo & "").Trim
                        If CStr(IndirizzoRagSoc & "").Trim.Length > 70 Then
                            RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.Substring(0, 70)
                        ElseIf CStr(IndirizzoRagSoc & "").Trim.Length > 35 Then
                            RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.Substring(0, 35)
                            RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.Replace(CStr(IndirizzoRagSoc & "").Trim.ToString.Substring(0, 35), "").PadRight(35, " ")
                        Else
                            RigaTestata = RigaTestata & CStr(IndirizzoRagSoc & "").Trim.ToString.PadRight(35, " ")
                            RigaTestata = RigaTestata & CStr(stringa & "").Trim.ToString.PadRight(35, " ")
                        End If
                        If CStr(ObjAzienda.Citta & "").Trim.Length > 35 Then
                            RigaTestata = RigaTestata & CStr(ObjAzienda.Citta & "").Trim.ToString.Substring(0, 35)
                        Else
                            RigaTestata = RigaTestata & CStr(ObjAzienda.Citta & "").Trim.ToString.PadRight(35, " ")
                        End If
                        If CStr(ObjAzienda.Provincia & "").Trim.Length > 9 Then
                            RigaTestata = RigaTestata & CStr(ObjAzienda.Provincia & "").Trim.ToString.Substring(0, 9)
                        Else
                            RigaTestata = RigaTestata & CStr(ObjAzienda.Provincia & "").Trim.ToString.PadRight(9, " ")
                        End If
                        If CStr(ObjAzienda.Cap & "").Trim.Length > 9 Then
                            RigaTestata = RigaTestata & CStr(ObjAzienda.Cap & "").Trim.ToString.Substring(0, 9)
                        Else
                            RigaTestata = RigaTestata & CStr(ObjAzienda.Cap & "").Trim.ToString.PadRight(9, " ")
                        End If
                        ' The CZ record ends with the country prefix. With values that fit, it is
                        ' 282 characters, the same width as the CN and DP records.
                        RigaTestata = RigaTestata & CStr(sigla & "").Trim.PadRight(3, " ")

                        write.WriteLine(RigaTestata)
                        ' sede merce per metel
                        RigaTestata = "RD"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "CN" & " "
                        ' The consignee's country is always written as IT.
                        RigaTestata = RigaTestata & "IT" & " "
                        ' The CN record needs the billing customer's NAD code; a missing code
                        ' stops the file with at_codnadnonpresente.
                        If CStr(ObjAnagElementiCliFatt.ParametriFlussi.CodNad & "").Trim <> "" Then
                            ' The billing customer's NAD code is padded to 35 without a trim,
                            ' whereas the DDT holder's code below is trimmed first.
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiCliFatt.ParametriFlussi.CodNad & "").ToString.PadRight(35, " ")

                        Else
                            ErrLineElaborazione = "at_codnadnonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        ' The address fields of CN are written blank, so only the NAD code
                        ' identifies the consignee.
                        RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(35, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(35, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(9, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(9, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(3, " ")

                        write.WriteLine(RigaTestata)


                        ' The DP record is written only for lines that come from a DDT.
                        If ObjRigaFattura.ChiaveDDT > 0 Then
                            RigaTestata = "RD"

                            If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                                RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                            Else
                                ErrLineElaborazione = "at_codedinonpresente"
                                DocConErrore = objTestataFattura.NumeroFattura
                                Throw New Exception(ErrLineElaborazione)
                            End If
                            RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                            RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                            RigaTestata = RigaTestata & "DP" & " "
                            RigaTestata = RigaTestata & "IT" & " "
                            If ObjRigaFattura.ChiaveDDT > 0 Then
                                ' The DDT header was cached when this line was read, so HtDDT
                                ' already holds it here.
                                ObjTestataDDT = CType(HtDDT(ObjRigaFattura.ChiaveDDT), FunzioniDDTVendita.TestataDDTVendita)
                                If CStr(ObjTestataDDT.IntestatarioOriginale & "").Trim <> "" Then
                                    Dim ObjAnagElementiDDT As New FunzioniElementi.AnagraficaElementi
                                    If Not HtAnagElementi.ContainsKey(CStr(ObjTestataDDT.IntestatarioOriginale & "").Trim) Then
                                        ' A DDT holder not yet seen is read with the same flags as
                                        ' the invoice subjects and added to the shared cache.
                                        ObjAnagElementiDDT = Obj.PrelevaAnagraficaElementi(DBDataRead, ObjTestataDDT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                                        If CStr(ObjAnagElementiDDT.Codice & "").Trim = "" Then
                                            Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjTestataDDT.IntestatarioOriginale)
                                        Else
                                            HtAnagElementi.Add(CStr(ObjAnagElementiDDT.Codice & "").Trim, ObjAnagElementiDDT)
                                        End If

                                    Else
                                        ObjAnagElementiDDT = CType(HtAnagElementi(CStr(ObjTestataDDT.IntestatarioOriginale & "").Trim), FunzioniElementi.AnagraficaElementi)
                                    End If
                                    ' The DDT holder's NAD code is required just like the billing
                                    ' customer's.
                                    If CStr(ObjAnagElementiDDT.ParametriFlussi.CodNad & "").Trim <> "" Then
                                        ' The DDT holder's NAD code identifies the delivery party
                                        ' in DP.
                                        RigaTestata = RigaTestata & CStr(ObjAnagElementiDDT.ParametriFlussi.CodNad & "").Trim.ToString.PadRight(35, " ")

                                    Else
                                        ErrLineElaborazione = "at_codnadnonpresente"
                                        DocConErrore = objTestataFattura.NumeroFattura
                                        Throw New Exception(ErrLineElaborazione)
                                    End If


                                End If


                            End If
                            ' As in CN, the remaining DP fields are blank.
                            RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(35, " ")
                            RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(35, " ")
                            RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                            RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                            RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")
                            RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(9, " ")
                            RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(9, " ")
                            RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(3, " ")

                            write.WriteLine(RigaTestata)
                        End If

                    End If


                    ' RE records of one line are numbered by QuantitaNoteInRiga, which restarts at
                    ' 1 for each line and grows by one for each RE written. Example: a product
                    ' line with Sconto1, Sconto2 and the gift flag gives RE sequences 001, 002,
                    ' 003.
                    If ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.VoceCosto Then
                        Dim CODICEFLusso As String = ""


                        ' This is the same lookup as for the TE records, and again the last
                        ' matching row wins.
                        myRequest = "select CODIFICAFLUSSO from an_vocispesa_tipoflu WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICEFLUSSO='METEL' "
                        myRequest = myRequest & " AND CODICEVOCESPESA=?"

                        Cmd = New Odbc.OdbcCommand(myRequest, DBDataRead)
                        Cmd.Parameters.AddWithValue("@DITTA", CStr(Login.Azienda & ""))
                        ' The cost-item code queried is the line's product code, passed without
                        ' trimming.
                        Cmd.Parameters.AddWithValue("@CODICEVOCESPESA", CStr(ObjRigaFattura.Prodotto & ""))
                        MyDA = New Odbc.OdbcDataAdapter(Cmd)
                        MyDT = New DataTable
                        MyDA.Fill(MyDT)

                        CmdRow = MyDT.Rows.GetEnumerator()

                        While CmdRow.MoveNext()
                            CODICEFLusso = CStr(CmdRow.Current("CODIFICAFLUSSO") & "").trim

                        End While

                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        ' Cost-item RE records use "N  " and take their sequence number from
                        ' QuantitaNoteInRiga.
                        RigaTestata = RigaTestata & "N  "
                        ' Example: the first RE record of a line writes "001".
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        ' The flow code mapped for the cost item fills the 3-character slot where
                        ' discount records write "DI ".
                        RigaTestata = RigaTestata & CStr(CODICEFLusso & "").trim.ToString.PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(10, " ")
                        ' A positive price writes qualifier "23 "; a zero or negative price writes
                        ' "204".
                        If ObjRigaFattura.Prezzo > 0 Then
                            RigaTestata = RigaTestata & "23 "
                        Else
                            RigaTestata = RigaTestata & "204"
                        End If
                        ' Example: VaTot 8.3 gives "0000000000008" & "30000".
                        totinteri = Math.Abs(Math.Truncate(ObjRigaFattura.VaTot))
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.VaTot) - Math.Truncate(CDec(ObjRigaFattura.VaTot))) * 100000D).ToString.PadLeft(5, "0")

                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")
                        ' The 15 blanks and then 3 blanks sit where the gift RE record writes the
                        ' quantity and the unit.
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        ' The description, cut at 35, closes the record. With values that fit,
                        ' every RE record is 138 characters.
                        If CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim.ToString.Length > 35 Then
                            RigaTestata = RigaTestata & CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim.ToString.Substring(0, 35)
                        Else
                            RigaTestata = RigaTestata & CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim.ToString.PadRight(35, " ")
                        End If
                        write.WriteLine(RigaTestata)
                        ' The counter advances, so any RE record that follows on the same line
                        ' gets the next number.
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    Else
                        ' Discount lines write a DI RE record here. Other product lines write no
                        ' amount record at this point and go straight to the percentage records.
                        If ObjRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto AndAlso (CStr(ObjRigaFattura.Prodotto & "").Trim = "SCONTO" OrElse CStr(ObjRigaFattura.Prodotto & "").Trim = "LBSCONTO") Then
                            RigaTestata = "RE"
                            If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                                RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                            Else
                                ErrLineElaborazione = "at_codedinonpresente"
                                DocConErrore = objTestataFattura.NumeroFattura
                                Throw New Exception(ErrLineElaborazione)
                            End If
                            RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                            RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                            RigaTestata = RigaTestata & "N  "
                            RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                            RigaTestata = RigaTestata & "DI" & " "
                            RigaTestata = RigaTestata & CStr(stringa & "").Trim.PadRight(10, " ")
                            ' Discount records always use qualifier "204", whatever the sign of
                            ' the amount.
                            RigaTestata = RigaTestata & "204"
                            ' The discount line's amount is written as a magnitude with qualifier
                            ' 204.
                            totinteri = Math.Truncate(Math.Abs(ObjRigaFattura.VaTot))
                            totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.VaTot) - Math.Truncate(CDec(ObjRigaFattura.VaTot))) * 100000D).ToString.PadLeft(5, "0")
                            If totdecimali.ToString.Length > 5 Then
                                totdecimali = totdecimali.Substring(0, 5)
                            End If
                            RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")
                            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                            RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                            If CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim.ToString.Length > 35 Then
                                RigaTestata = RigaTestata & CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim.ToString.Substring(0, 35)
                            Else
                                RigaTestata = RigaTestata & CStr(ObjRigaFattura.DescrizioneProdotto & "").Trim.ToString.PadRight(35, " ")
                            End If

                            write.WriteLine(RigaTestata)
                            QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                        End If


                    End If

                    ' Each non-zero discount percentage from Sconto1 to Sconto9 gives its own RE
                    ' record with qualifier TD, in numeric order. The percentage uses 5+5 digits,
                    ' so 10 becomes "0001000000".
                    If ObjRigaFattura.Sconto1 <> 0 Then
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")

                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        ' Percentage records use "A  " where discount and cost-item records use "N
                        ' ".
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "TD" & " "

                        ' Example: Sconto1 at 12.5 gives "00012" & "50000".
                        totinteri = Math.Truncate(ObjRigaFattura.Sconto1)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Sconto1) - Math.Truncate(CDec(ObjRigaFattura.Sconto1))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")
                        ' Three blanks, then 18, 15, 3 and 35 blank characters fill the rest, so
                        ' the record keeps the RE width of 138.
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    End If

                    ' Example: Sconto1 at 10 and Sconto2 at 5 on one product line give RE
                    ' sequences 001 and 002. With Sconto1 at 0 and Sconto2 at 5, the single record
                    ' is numbered 001.
                    If ObjRigaFattura.Sconto2 <> 0 Then
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")

                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "TD" & " "

                        totinteri = Math.Truncate(ObjRigaFattura.Sconto2)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Sconto2) - Math.Truncate(CDec(ObjRigaFattura.Sconto2))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    End If

                    ' Sconto3 uses the same layout. Its sequence is one more than the number of RE
                    ' records already written for this line.
                    If ObjRigaFattura.Sconto3 <> 0 Then
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")

                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "TD" & " "

                        totinteri = Math.Truncate(ObjRigaFattura.Sconto3)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Sconto3) - Math.Truncate(CDec(ObjRigaFattura.Sconto3))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    End If

                    ' Example: when only Sconto2 and Sconto4 are non-zero, they get sequences 001
                    ' and 002. Zero percentages write nothing and do not advance the counter.
                    If ObjRigaFattura.Sconto4 <> 0 Then
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")

                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "TD" & " "

                        totinteri = Math.Truncate(ObjRigaFattura.Sconto4)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Sconto4) - Math.Truncate(CDec(ObjRigaFattura.Sconto4))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1


                    End If


                    ' Sconto5 uses the same 5+5 digit layout. Example: 3.333333 gives "00003" &
                    ' "33333", and the sixth decimal is dropped.
                    If ObjRigaFattura.Sconto5 <> 0 Then
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "TD" & " "

                        totinteri = Math.Truncate(ObjRigaFattura.Sconto5)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Sconto5) - Math.Truncate(CDec(ObjRigaFattura.Sconto5))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    End If


                    ' Every percentage record carries the same TD qualifier, so only the sequence
                    ' number tells them apart.
                    If ObjRigaFattura.Sconto6 <> 0 Then
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "TD" & " "

                        totinteri = Math.Truncate(ObjRigaFattura.Sconto6)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Sconto6) - Math.Truncate(CDec(ObjRigaFattura.Sconto6))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    End If

                    ' As with the other percentages, a value of 0 writes nothing for Sconto7.
                    If ObjRigaFattura.Sconto7 <> 0 Then
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "TD" & " "

                        totinteri = Math.Truncate(ObjRigaFattura.Sconto7)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Sconto7) - Math.Truncate(CDec(ObjRigaFattura.Sconto7))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    End If


                    ' Example: Sconto7 and Sconto8 both at 2 give two identical percentage fields,
                    ' told apart only by their sequence numbers.
                    If ObjRigaFattura.Sconto8 <> 0 Then
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "TD" & " "

                        totinteri = Math.Truncate(ObjRigaFattura.Sconto8)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Sconto8) - Math.Truncate(CDec(ObjRigaFattura.Sconto8))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    End If

                    ' Sconto9 is the last percentage with its own record. ScontoNC gets no RE
                    ' record, though it takes part in the choice of price fields in RA.
                    If ObjRigaFattura.Sconto9 <> 0 Then
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "TD" & " "

                        totinteri = Math.Truncate(ObjRigaFattura.Sconto9)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Sconto9) - Math.Truncate(CDec(ObjRigaFattura.Sconto9))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(5, "0") & totdecimali.ToString.PadRight(5, "0")
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(15, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(3, " ")
                        RigaTestata = RigaTestata & CStr(stringa & "").PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    End If


                    'OMAGGIO FATTO CON LE NOTE
                    If ObjRigaFattura.Omaggio Then
                        ' The gift RE record comes last for the line. It writes the line quantity
                        ' in the 15-character slot and always "PCE" as the unit, whatever the
                        ' line's unit of measure.
                        RigaTestata = "RE"
                        If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                            RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                        Else
                            ErrLineElaborazione = "at_codedinonpresente"
                            DocConErrore = objTestataFattura.NumeroFattura
                            Throw New Exception(ErrLineElaborazione)
                        End If
                        RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                        RigaTestata = RigaTestata & CStr(ObjRigaFattura.Ordinamento & "").Trim.ToString.PadLeft(6, "0")
                        RigaTestata = RigaTestata & "A  "
                        RigaTestata = RigaTestata & CInt(QuantitaNoteInRiga).ToString.PadLeft(3, "0")
                        RigaTestata = RigaTestata & "OMA"
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(10, " ")
                        RigaTestata = RigaTestata & "   "
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(18, " ")

                        ' Example: quantity 3 gives "0000000003" & "00000".
                        totinteri = Math.Truncate(ObjRigaFattura.Quantita)
                        totdecimali = Math.Truncate(Math.Abs(CDec(ObjRigaFattura.Quantita) - Math.Truncate(CDec(ObjRigaFattura.Quantita))) * 100000D).ToString.PadLeft(5, "0")
                        If totdecimali.ToString.Length > 5 Then
                            totdecimali = totdecimali.Substring(0, 5)
                        End If
                        RigaTestata = RigaTestata & totinteri.ToString.PadLeft(10, "0") & totdecimali.ToString.PadRight(5, "0")
                        RigaTestata = RigaTestata & "PCE"
                        RigaTestata = RigaTestata & CStr(stringa & "").ToString.PadRight(35, " ")

                        write.WriteLine(RigaTestata)
                        QuantitaNoteInRiga = QuantitaNoteInRiga + 1

                    End If

                Next

                ' PA totals are written only when the invoice has lines. Example: Totale 1000,
                ' TotaleImposte 220 and vaScontoPag 20 give a document total of 1200, written as
                ' "0000000001200" & "00000".
                RigaTestata = "PA"
                If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                    RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                Else
                    ErrLineElaborazione = "at_codedinonpresente"
                    DocConErrore = objTestataFattura.NumeroFattura
                    Throw New Exception(ErrLineElaborazione)
                End If
                RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                Dim totdecimali2 As String
                ' The document total is Totale + TotaleImposte - vaScontoPag.
                totinteri = Math.Truncate(objTestataFattura.Totale + objTestataFattura.TotaleImposte - objTestataFattura.vaScontoPag)
                totdecimali2 = Math.Truncate(Math.Abs(CDec(objTestataFattura.Totale + objTestataFattura.TotaleImposte - objTestataFattura.vaScontoPag) - Math.Truncate(CDec(objTestataFattura.Totale + objTestataFattura.TotaleImposte - objTestataFattura.vaScontoPag))) * 100000D).ToString.PadLeft(5, "0")
                If totdecimali2.ToString.Length > 5 Then
                    totdecimali2 = totdecimali2.Substring(0, 5)
                End If
                RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali2.ToString.PadRight(5, "0")
                ' If any ordinary product line exists, the cost-item amounts are subtracted from
                ' Totale for the taxable amount; otherwise Totale is written as it is.
                If entratoScontoChiusura = True Then
                    ' Example: Totale 1000 with cost items summing to 50 writes 950.
                    totinteri = Math.Truncate(objTestataFattura.Totale - SommaImponibileRitenute)
                    totdecimali2 = Math.Truncate(Math.Abs(CDec(objTestataFattura.Totale - SommaImponibileRitenute) - Math.Truncate(CDec(objTestataFattura.Totale - SommaImponibileRitenute))) * 100000D).ToString.PadLeft(5, "0")


                Else
                    ' With no ordinary product line, such as an invoice made only of cost items or
                    ' only of discounts, Totale is written unchanged.
                    totinteri = Math.Truncate(objTestataFattura.Totale)
                    totdecimali2 = Math.Truncate(Math.Abs(CDec(objTestataFattura.Totale) - Math.Truncate(CDec(objTestataFattura.Totale))) * 100000D).ToString.PadLeft(5, "0")
                End If

                If totdecimali2.ToString.Length > 5 Then
                    totdecimali2 = totdecimali2.Substring(0, 5)
                End If
                RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali2.ToString.PadRight(5, "0")
                ' The third amount is Totale - vaScontoPag plus the gift amounts.
                totinteri = Math.Truncate((objTestataFattura.Totale - objTestataFattura.vaScontoPag) + SommaImponibileRitenuteOmaggi)
                totdecimali2 = Math.Truncate(Math.Abs(CDec((objTestataFattura.Totale - objTestataFattura.vaScontoPag) + SommaImponibileRitenuteOmaggi) - Math.Truncate(CDec((objTestataFattura.Totale - objTestataFattura.vaScontoPag) + SommaImponibileRitenuteOmaggi))) * 100000D).ToString.PadLeft(5, "0")
                If totdecimali2.ToString.Length > 5 Then
                    totdecimali2 = totdecimali2.Substring(0, 5)
                End If
                RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali2.ToString.PadRight(5, "0")
                ' The fourth amount is the total tax.
                totinteri = Math.Truncate(objTestataFattura.TotaleImposte)
                totdecimali2 = Math.Truncate(Math.Abs(CDec(objTestataFattura.TotaleImposte) - Math.Truncate(CDec(objTestataFattura.TotaleImposte))) * 100000D).ToString.PadLeft(5, "0")
                If totdecimali2.ToString.Length > 5 Then
                    totdecimali2 = totdecimali2.Substring(0, 5)
                End If
                RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali2.ToString.PadRight(5, "0")
                RigaTestata = RigaTestata & CStr(stringa & "").PadRight(18, " ")
                write.WriteLine(RigaTestata)

                ' The three tables share the same "rate-code" keys. htImponibilimetel sums the
                ' non-gift amounts, htIVAMetel sums the gift amounts, and htSommaImponibiliMetel
                ' sums the tax of all rows.
                Dim htImponibilimetel As New Hashtable
                Dim htSommaImponibiliMetel As New Hashtable
                Dim htIVAMetel As New Hashtable

                'metel totale per aliquota iva 
                Dim acontrolloMetel As ArrayList = New ArrayList

                ' A VAT code that appears as CODXOMAGGIO on any active regime of the company is
                ' treated as a gift code when totals are grouped.
                myRequest = "SELECT DISTINCT CODXOMAGGIO from an_assogiva WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODXOMAGGIO<>''"


                Cmd = New Odbc.OdbcCommand(myRequest, DBDataRead)
                Cmd.Parameters.AddWithValue("@DITTA", CStr(Login.Azienda & ""))
                MyDA = New Odbc.OdbcDataAdapter(Cmd)
                MyDT = New DataTable
                MyDA.Fill(MyDT)

                CmdRow = MyDT.Rows.GetEnumerator()

                While CmdRow.MoveNext()

                    ' Codes are trimmed before being stored.
                    acontrolloMetel.Add(CStr(CmdRow.Current("CODXOMAGGIO") & "").trim)
                End While

                'raggruppo per aliquota iva e codifica flusso sommando imposta e importo


                myRequest = "select CODIVA,IMPOSTA,IMPORTO from dt_fatven_coim WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=" & objTestataFattura.Chiave
                ' Rows without a VAT code are left out of the totals.
                myRequest = myRequest & " AND CODIVA<>'' "


                Cmd = New Odbc.OdbcCommand(myRequest, DBDataRead)
                Cmd.Parameters.AddWithValue("@DITTA", CStr(Login.Azienda & ""))
                MyDA = New Odbc.OdbcDataAdapter(Cmd)
                MyDT = New DataTable
                MyDA.Fill(MyDT)

                CmdRow = MyDT.Rows.GetEnumerator()

                While CmdRow.MoveNext()
                    Dim AliquotametelinFatt = ""
                    Dim CodXomaggiometel = ""
                    ' A tax row whose VAT code was used by no invoice line is not in the cache, so
                    ' it is skipped and adds nothing to the PB records.
                    If HtAssogettamentoFiscale.ContainsKey(CmdRow.Current("CODIVA")) Then
                        ' The key joins the truncated rate and the flow code with "-". For
                        ' example, rate 22 gives "22-" followed by the code, and rows with the
                        ' same rate and code are summed together.
                        AliquotametelinFatt = Math.Truncate(HtAssogettamentoFiscale.Item(CmdRow.Current("CODIVA")).aliquota)

                        ' The flow code comes from the METEL mapping of the row's VAT code. An
                        ' empty mapping gives a key ending in "-".
                        CodXomaggiometel = CStr(Utility.GetCodeValue(DBDataRead, "an_assogiva_tipoflu", CmdRow.Current("CODIVA"), "CODICEIVA", "CODIFICAFLUSSO", False, Nothing, "", -1) & "").ToString


                        ' Amounts for gift codes go to htIVAMetel and all other amounts go to
                        ' htImponibilimetel. The tax of every row goes to htSommaImponibiliMetel,
                        ' whose keys drive the PB loop.
                        If acontrolloMetel.Contains(CmdRow.Current("CODIVA")) Then
                            If htIVAMetel.ContainsKey(AliquotametelinFatt & "-" & CodXomaggiometel) Then
                                ' As with the cost items, += adds to the Object stored in the
                                ' table through late binding.
                                htIVAMetel.Item(AliquotametelinFatt & "-" & CodXomaggiometel) += CmdRow.Current("IMPORTO")
                            Else
                                htIVAMetel.Add(AliquotametelinFatt & "-" & CodXomaggiometel, CmdRow.Current("IMPORTO"))
                            End If
                        Else

                            If htImponibilimetel.ContainsKey(AliquotametelinFatt & "-" & CodXomaggiometel) Then
                                htImponibilimetel.Item(AliquotametelinFatt & "-" & CodXomaggiometel) += CmdRow.Current("IMPORTO")
                            Else
                                htImponibilimetel.Add(AliquotametelinFatt & "-" & CodXomaggiometel, CmdRow.Current("IMPORTO"))
                            End If
                        End If

                        ' The tax is summed for every key, gift or not, so every key of the two
                        ' amount tables also appears here.
                        If htSommaImponibiliMetel.ContainsKey(AliquotametelinFatt & "-" & CodXomaggiometel) Then
                            htSommaImponibiliMetel.Item(AliquotametelinFatt & "-" & CodXomaggiometel) += CmdRow.Current("IMPOSTA")
                        Else
                            htSommaImponibiliMetel.Add(AliquotametelinFatt & "-" & CodXomaggiometel, CmdRow.Current("IMPOSTA"))
                        End If
                    End If
                End While


                Dim totimponibilemetel As Decimal = 0
                Dim totIvadellariga As Decimal = 0
                Dim singleIvaFatt As DictionaryEntry
                ' One PB record is written per rate/code pair, in Hashtable order. It holds the
                ' tax sum first, then the taxable amount plus the gift amount. A pair found in
                ' only one of the amount tables gets 0 for the other.
                For Each singleIvaFatt In htSommaImponibiliMetel

                    RigaTestata = "PB"
                    If CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim <> "" Then
                        RigaTestata = RigaTestata & CStr(ObjAnagElementiDEStinatario.ParametriFlussi.CodEdi & "").Trim.ToString.PadRight(20, " ")
                    Else
                        ErrLineElaborazione = "at_codedinonpresente"
                        DocConErrore = objTestataFattura.NumeroFattura
                        Throw New Exception(ErrLineElaborazione)
                    End If
                    RigaTestata = RigaTestata & objTestataFattura.NumeroFattura.ToString.PadRight(17, " ")
                    RigaTestata = RigaTestata & "VAT"
                    ' The rate and the code are written back from the two parts of the key.
                    RigaTestata = RigaTestata & singleIvaFatt.Key.ToString.Split("-")(0).ToString.PadRight(3, " ")
                    RigaTestata = RigaTestata & singleIvaFatt.Key.ToString.Split("-")(1).ToString.PadRight(3, " ")
                    totimponibilemetel = 0 : totIvadellariga = 0
                    If htImponibilimetel.ContainsKey(singleIvaFatt.Key) Then
                        totimponibilemetel = htImponibilimetel(singleIvaFatt.Key)
                    End If
                    If htIVAMetel.ContainsKey(singleIvaFatt.Key) Then
                        totIvadellariga = htIVAMetel(singleIvaFatt.Key)
                    End If

                    ' The tax sum for this pair comes first, in the 13+5 layout.
                    totinteri = Math.Truncate((singleIvaFatt.Value))
                    ' CStr followed by Decimal.Parse turns the summed value into a Decimal through
                    ' current-culture text.
                    totdecimali = Math.Truncate(Math.Abs(CDec(Decimal.Parse(CStr(singleIvaFatt.Value))) - Math.Truncate(CDec(Decimal.Parse(CStr(singleIvaFatt.Value))))) * 100000D).ToString.PadLeft(5, "0")
                    If totdecimali.ToString.Length > 5 Then
                        totdecimali = totdecimali.Substring(0, 5)
                    End If
                    RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")


                    ' Example: a non-gift amount of 1000 and a gift amount of 50 under the same
                    ' key give 1050.
                    totinteri = Math.Truncate((totimponibilemetel + totIvadellariga))
                    totdecimali = Math.Truncate(Math.Abs(CDec(totimponibilemetel + totIvadellariga) - Math.Truncate(CDec(totimponibilemetel + totIvadellariga))) * 100000D).ToString.PadLeft(5, "0")
                    If totdecimali.ToString.Length > 5 Then
                        totdecimali = totdecimali.Substring(0, 5)
                    End If
                    RigaTestata = RigaTestata & totinteri.ToString.PadLeft(13, "0") & totdecimali.ToString.PadRight(5, "0")

                    ' With values that fit, each PB record is 84 characters.
                    write.WriteLine(RigaTestata)

                Next

            End If

            ' Closing the writer flushes its buffer into the FileStream. SalvaFile then reads the
            ' file through NomeFile, so the file must be complete and released first. Closing the
            ' stream again in Finally does no harm.
            write.Close()
            output.Close()
            ' The file is archived under its own name as type DFLU, with the invoice number as
            ' reference and today's date as yyyyMMdd, linked to the flow's entity. A result of 0
            ' or less is a failure.
            KFile = ObjDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "EDIFA00F_" & objTestataFattura.NumeroFattura & ".txt", NomeFile, 0, "", "DFLU", CStr(objTestataFattura.NumeroFattura), "", "", Login.Utente, 0, "txt", Now.ToString("yyyyMMdd"), PWKernel.FunzioniDocumentale.TipoPercorso.PWArchivio, 0, ObjAnagraficaFlusso.EntitaRif, 0)
            If KFile <= 0 Then
                Throw New Exception("er_SalvaFile")
            Else

                ' Credit notes are linked as "notacredito". Every other type, debit notes
                ' included, is linked as "fatturavendita".
                If ObjAnagCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                    ' InserisciDocFlussoEDI reports failure through its Boolean result, which
                    ' becomes an er_ message carrying the archive key.
                    If Not Obj.InserisciDocFlussoEDI(DBData, DBDataTran, CInt(objTestataFattura.Chiave), KFile, ObjAnagraficaFlusso.Codice, "notacredito") Then
                        Throw New Exception("er_InserisciDocFlussoEDI_" & CInt(KFile))
                    End If
                Else

                    If Not Obj.InserisciDocFlussoEDI(DBData, DBDataTran, CInt(objTestataFattura.Chiave), KFile, ObjAnagraficaFlusso.Codice, "fatturavendita") Then
                        Throw New Exception("er_InserisciDocFlussoEDI_" & CInt(KFile))
                    End If

                End If
            End If
            ' The local file is deleted only after archiving and linking both succeed. Any
            ' exception skips this line and leaves the file in the generic folder, where the next
            ' run for the same invoice number overwrites it.
            File.Delete(NomeFile)
            ' The empty string is assigned only here, after the delete, so every earlier throw
            ' leaves a non-empty result.
            GeneraFile_METEL_FatVen = ""
        Catch ex As Exception
            ' Every error is logged for the current user before its message is returned.
            Utility.LogRecord(ex, Login.Utente)
            ' An empty message becomes "errore generico", so a failure never returns the empty
            ' string that means success.
            If CStr(ex.Message & "").Trim <> "" Then
                ' The message is returned as it is, so at_ and er_ codes reach the caller
                ' unchanged.
                GeneraFile_METEL_FatVen = ex.Message & ""
            Else
                GeneraFile_METEL_FatVen = "errore generico"

            End If

        Finally
            ' This covers the error path, where the writer was never closed. Closing a FileStream
            ' that is already closed does nothing.
            If output IsNot Nothing Then
                output.Close()
            End If

        End Try

    End Function


End Class
