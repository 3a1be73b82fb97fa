' Builds an EANCOM ORDRSP order-response interchange for one sales order and writes it, segment by
' segment, to a temporary Windows-1252 text file. It then registers that file in the document
' archive, links the archived document to the order and the EDI flow, and deletes the temporary
' copy. The order header, notes and rows come from the order helpers on the read connection, while
' parties, products, expense items and price-list data come from the registry, product and list
' helpers. Output runs in a fixed order: service and header segments, parties, currency, one group
' per order row, then trailer segments whose counts depend on a counter kept through the whole
' run. Success returns an empty string; any exception is logged and its message becomes the return
' value.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports Ionic.Zip
Imports System.IO
Imports System.Text

Partial Public Class ReportFileEDI

    ''' <summary>
    ''' DBDataRead serves every lookup, including the inline nation-prefix queries. DBData and
    ''' DBArchivio, with their transactions, are used only at the end to save and link the file, and
    ''' nothing here commits or rolls them back, so the caller decides the outcome. ObjAzienda
    ''' supplies the supplier party, and ObjAnagraficaFlusso supplies the flow settings read below
    ''' (Modalita, Marchio, TipoCodiceProdotto, the sender address and the flow code).
    ''' </summary>
    Public Function GeneraFile_EANCOM_OrdVen(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String
        ' ********************************************************************************************
        ' Funzione che genera il file EANCOM per l'ordine cliente passato per parametro, creandolo sulla cartella Temp del server.
        ' Struttura delle date: AAAAMMGG.
        '
        ' Ritorno:
        '   vuoto se non ci sono stati errori, altrimenti il messaggio di errore.
        ' ********************************************************************************************
        Dim stream As FileStream = Nothing

        ' All work runs inside this Try, including the early exit. Every "er_..." exception thrown
        ' below becomes the returned string in the Catch, and the Finally closes the file stream
        ' even when writing stops partway through.
        Try
            Dim RisultatoSalvataggio As Integer
            Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim FunzioneElementi As New FunzioniElementi(Me.Login)
            Dim FunzioniDoc As New FunzioniDocumentale(Me.Login)
            Dim FunzioniOrdini As New FunzioniOrdiniVendita(Me.Login)
            Dim FunzioniProd As New FunzioniProdotti(Me.Login)
            Dim FunzioniPagamento As New FunzioniModalitaPagamento(Me.Login)
            Dim FunzioneListini As New FunzioniListini(Me.Login)

            ' Dichiarazione variabili
            Dim Separatore1 As String = "+"
            ' Together with the "+" above, these must match the separators declared by the UNA
            ' string written first: "+" between data elements, ":" between components, and the
            ' apostrophe ending each segment. Changing one here without changing UNA would make
            ' the file unreadable.
            Dim Separatore2 As String = ":"
            Dim Separatore3 As String = "'"
            Dim Riga As String = ""
            Dim Struttura As String = ""
            Dim TestataOrdine As New FunzioniOrdiniVendita.TestataOrdineVendita
            Dim DestinazionePerFatturazione As New FunzioniElementi.AnagraficaElementi
            Dim ClienteFatturazione As New FunzioniElementi.AnagraficaElementi
            Dim IndirizzoDestinatario As New FunzioniElementi.AnagraficaIndirizzo
            Dim Referenze As FunzioniProdotti.ReferenzaProdotto
            Dim Causale As FunzioniAnagrafiche.CausaleVendita
            Dim DizionarioCausali As New Hashtable
            Dim RiferimentiLinea As New FunzioniOrdiniVendita.ReferenzaRiga
            Dim RigaScaglione As New FunzioniListini.Scaglione
            Dim Listino As New FunzioniListini.ListinoDettagliato
            ' Reset to zero for every row and used only to choose the PRI qualifier, by comparing
            ' it with the price-list value. The price actually written comes from a separate call.
            Dim PrezzoFinale As Decimal
            Dim RefProdotto As New FunzioniProdotti.Prodotto
            Dim DettaglioVoceDiSpesa As FunzioniAnagrafiche.VoceDiSpesa
            Dim RigheOrdine As ArrayList = Nothing
            Dim RiferimentiOrdine As ArrayList = Nothing
            Dim Note As ArrayList = Nothing
            Dim FilePath As String = ""
            Dim FileWriter As IO.StreamWriter = Nothing
            Dim queryQte As String = ""
            Dim comandoQté As Odbc.OdbcCommand = Nothing
            ' One command, adapter and table are rebuilt for each of the nation-prefix queries
            ' below, and each one replaces the previous one.
            Dim dataAdapterSocietaClientpiFatturazione As OdbcDataAdapter = Nothing
            Dim datatableClientpiFatturazione As DataTable = Nothing
            Dim datarowClientpiFatturazione As DataRow
            ' These caches are keyed by trimmed codes and live only for this call. A product or
            ' expense item repeated on many rows is therefore fetched once.
            Dim DizionarioAnagraficheElementi As New Hashtable
            Dim DizionarioProdotti As New Hashtable
            Dim DizionarioVociDiSpesa As New Hashtable
            ' Written into UNT as the segment count. UNB increments it and the DTM 137 segment
            ' does not, so the final value equals the number of segments from UNH to UNT
            ' inclusive. Example: one product row with no notes, VAT numbers, reference code,
            ' delivery date or discounts gives UNH, BGM, DTM, RFF, DTM, four NAD, CUX, LIN, PIA,
            ' IMD, three QTY, PRI, UNS and UNT, which is 19.
            Dim ContaSegmentiEans As Integer = 0
            ' Shared by all the party blocks. Each nation query overwrites it, and the VAT numbers
            ' written in UNB and the RFF VA segments have this prefix removed.
            Dim PrefissoNazione As String = ""

            ' A blank KDoc or the literal text "null" jumps straight to Esci and returns an empty
            ' string without creating a file. A number of zero or less does the same. Non-numeric
            ' text makes Integer.Parse throw, so the caller receives the parse error message
            ' instead.
            If Not (Trim(KDoc) = "" OrElse Trim(KDoc) = "null") Then
                If Not Integer.Parse(Trim(KDoc)) > 0 Then
                    GoTo Esci
                End If
            Else
                GoTo Esci
            End If
            ' The counter starts at zero here. Every later increment adds one segment to the UNT
            ' total.
            ContaSegmentiEans = 0
            ' ************************************************************************
            ' Preparo i dati.
            ' ************************************************************************
            Struttura = ""

            ' Holds the distinct "reference;date" pairs taken from the rows. The first entry also
            ' becomes the interchange reference in UNB and UNZ.
            RiferimentiOrdine = New ArrayList

            ' A Chiave of zero or less means the header was not found. The key is reused as the
            ' UNH/UNT message reference and as the order key in the final EDI flow link.
            TestataOrdine = FunzioniOrdini.RecuperaTestataOrdineVendita(DBDataRead, CInt(KDoc))
            If TestataOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineVendita_" & KDoc)
            End If

            ' Header notes are returned in Html mode, and each becomes one FTX PUR segment. The
            ' rows fetched next are restricted to the product, comment, expense-item and transport
            ' types, so the row loop only has to handle those four.
            Note = FunzioniOrdini.RecuperaNoteTestataOrdineVendita(DBDataRead, TestataOrdine.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' Recupero le righe composte
            RigheOrdine = FunzioniOrdini.RecuperaRigheOrdineVendita(DBDataRead, TestataOrdine.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Html, CStr(TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto) & "," & CStr(TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento) & "," & CStr(TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa) & "," & CStr(TelnoVan.TelnoVan.TipoRigaCicloAttivo.Trasporto), "", "", "", 0, 0)

            ' Devo recuperare il dettaglio del destinatario merci
            If DizionarioAnagraficheElementi.ContainsKey(Trim(TestataOrdine.IntestatarioOriginale)) Then
                ' A cache hit skips the registry query; on a miss the record is fetched and
                ' checked below.
                DestinazionePerFatturazione = DizionarioAnagraficheElementi(Trim(TestataOrdine.IntestatarioOriginale))
            Else
                ' Loads the original holder with its default addresses. A blank Codice means the
                ' record is missing and ends the run. This record supplies the NAD DP name, the
                ' fallback delivery address, and the customer type and code used for the
                ' price-list lookup.
                DestinazionePerFatturazione = FunzioneElementi.PrelevaAnagraficaElementi(DBDataRead, TestataOrdine.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                If Trim(DestinazionePerFatturazione.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagaraficaElementi_" & TestataOrdine.IntestatarioOriginale)
                End If
            End If

            If DizionarioAnagraficheElementi.ContainsKey(Trim(TestataOrdine.ClienteFatturazione)) Then
                ClienteFatturazione = DizionarioAnagraficheElementi(Trim(TestataOrdine.ClienteFatturazione))
            Else
                ' The billing customer feeds the UNB recipient, NAD BY, NAD IV and their RFF VA
                ' segments. All of these read its first address, Indirizzi(0), so the record must
                ' have at least one address or indexing fails into the Catch.
                ClienteFatturazione = FunzioneElementi.PrelevaAnagraficaElementi(DBDataRead, TestataOrdine.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                If Trim(ClienteFatturazione.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagaraficaElementi_" & TestataOrdine.ClienteFatturazione)
                End If
            End If

            If DizionarioCausali.ContainsKey(Trim(TestataOrdine.Causale)) Then
                Causale = DizionarioCausali(Trim(TestataOrdine.Causale))
            Else
                ' A sales reason with a blank Codice aborts the run. A valid one is cached under
                ' its own trimmed code.
                Causale = FunzioneAnagrafiche.RecuperaCausaleVendita(DBDataRead, Trim(TestataOrdine.Causale))
                If Trim(Causale.Codice) = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & TestataOrdine.Causale)
                End If
                DizionarioCausali.Add(Trim(Causale.Codice), Causale)
            End If

            ' Preparo solo i riferimenti ordine
            For Each RigaRiferimento As FunzioniOrdiniVendita.RigaOrdine In RigheOrdine
                ' ArrayList.Contains compares strings by value, so duplicates collapse and
                ' first-seen order is kept. Example: rows carrying R1;D1, R1;D1 and R2;D1 yield
                ' two entries, and later two RFF ON plus two DTM 171 segments. Every row adds at
                ' least ";", so a non-empty row list never leaves this list empty.
                If Not RiferimentiOrdine.Contains(RigaRiferimento.Riferimenti & ";" & RigaRiferimento.DataRiferimenti) Then
                    ' Aggiorno
                    RiferimentiOrdine.Add(RigaRiferimento.Riferimenti & ";" & RigaRiferimento.DataRiferimenti)
                End If
            Next

            ' Creo il file
            FilePath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaTemp, "GENERIC", "", "", 0, "") & "ORDSP_" & TestataOrdine.NumeroOrdine & ".txt"

            ' The path is the temp folder plus ORDSP_ and the order number with a .txt extension.
            ' FileMode.Create overwrites any file left there by an earlier run for the same order.
            stream = New FileStream(FilePath, FileMode.Create, IO.FileAccess.Write)

            ' Code page 1252 fixes the bytes written for accented characters; the writer owns the
            ' stream from here on.
            FileWriter = New IO.StreamWriter(stream, System.Text.Encoding.GetEncoding(1252))


            ' -------------------------------------------------------------------------------------------------
            Riga = "UNA" & ":+.? '"
            ' UNA declares the separators used for the rest of the file: ":" component, "+" data,
            ' "." decimal, "?" release, space reserved and apostrophe terminator. It is not part
            ' of the UNT count.
            FileWriter.WriteLine(Riga)
            ' -------------------------------------------------------------------------------------------------
            Riga = "UNB" & Separatore1
            ' UNOA:3 gives the syntax identifier and version. The sender then takes
            ' IndirizzoUNBMitt, qualified ZZ in "standard" mode and 14 in any other mode.
            Riga = Riga & "UNOA:3" & Separatore1
            If Trim(ObjAnagraficaFlusso.Modalita) = "standard" Then
                Riga = Riga & Trim(ObjAnagraficaFlusso.IndirizzoUNBMitt) & ":ZZ" & Separatore1
            Else
                Riga = Riga & Trim(ObjAnagraficaFlusso.IndirizzoUNBMitt) & ":14" & Separatore1
            End If

            PrefissoNazione = ""

            ' First address of the billing customer. Its nation code drives the prefix lookup used
            ' for the UNB recipient VAT number.
            IndirizzoDestinatario = ClienteFatturazione.Indirizzi(0)
            ' Only a positive nation code triggers the query. The code is bound through the
            ' positional "?" marker, so the parameter name does not matter to ODBC. If no row
            ' comes back, the prefix stays empty; if several do, the last one wins.
            If IndirizzoDestinatario.Nazione > 0 Then
                queryQte = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                comandoQté = New Odbc.OdbcCommand(queryQte, DBDataRead)
                comandoQté.Parameters.AddWithValue("@CODICE", IndirizzoDestinatario.Nazione.ToString)
                dataAdapterSocietaClientpiFatturazione = New OdbcDataAdapter(comandoQté)
                datatableClientpiFatturazione = New DataTable()

                dataAdapterSocietaClientpiFatturazione.Fill(datatableClientpiFatturazione)
                For Each datarowClientpiFatturazione In datatableClientpiFatturazione.Rows
                    PrefissoNazione = datarowClientpiFatturazione("PREFISSONAZIONE2").trim
                Next
            End If

            ' In "standard" mode the recipient is the billing VAT number with the prefix removed.
            ' Example: prefix "XX" and VAT "XX12345" give "12345". Replace removes every
            ' occurrence of the prefix, not only a leading one.
            If Trim(ObjAnagraficaFlusso.Modalita) = "standard" Then
                ' Piva Fatturazione + Codice vat
                Riga = Riga & If(PrefissoNazione <> "", ClienteFatturazione.PartitaIVA.Replace(PrefissoNazione, ""), ClienteFatturazione.PartitaIVA) & ":ZZ" & Separatore1
            Else
                ' Codice CE dell'agente
                If ClienteFatturazione.ParametriFlussi.CodEdi.IsNotEmpty() Then
                    ' Outside "standard" mode a non-empty CodEdi is preferred. Otherwise the code
                    ' falls back to the same prefix-stripped VAT number.
                    Riga = Riga & ClienteFatturazione.ParametriFlussi.CodEdi & ":ZZ" & Separatore1
                Else
                    Riga = Riga & If(PrefissoNazione <> "", ClienteFatturazione.PartitaIVA.Replace(PrefissoNazione, ""), ClienteFatturazione.PartitaIVA) & ":ZZ" & Separatore1
                End If
            End If
            ' Date and time come from the server clock as yyMMdd:HHmm.
            Riga = Riga & Date.Now.ToString("yyMMdd") & Separatore2
            Riga = Riga & Date.Now.ToString("HHmm")
            ' The first reference's code (the text before ";") closes UNB. UNZ at the end repeats
            ' it, and the two must stay in step. With no references, the segment ends right after
            ' the time.
            If Not RiferimentiOrdine Is Nothing AndAlso RiferimentiOrdine.Count > 0 Then
                Riga = Riga & Separatore1 & RiferimentiOrdine(0).ToString.Split(";")(0) & Separatore3
            Else
                Riga = Riga & Separatore3
            End If

            FileWriter.WriteLine(Riga)
            ContaSegmentiEans = ContaSegmentiEans + 1
            ' -------------------------------------------------------------------------------------------------
            Riga = "UNH" & Separatore1
            ' The order key is the message reference, and UNT writes the same value back, so both
            ' must come from TestataOrdine.Chiave.
            Riga = Riga & CStr(TestataOrdine.Chiave) & Separatore1
            Riga = Riga & "ORDRSP" & Separatore2
            Riga = Riga & "D" & Separatore2
            Riga = Riga & "96A" & Separatore2
            Riga = Riga & "UN" & Separatore2
            Riga = Riga & "EAN005"
            Riga = Riga & Separatore3
            FileWriter.WriteLine(Riga)
            ContaSegmentiEans = ContaSegmentiEans + 1

            ' -------------------------------------------------------------------------------------------------
            Riga = "BGM" & Separatore1
            ' BGM carries code 231 and the order number. Its status is 29 when the order has no
            ' variation, and 4 when any row was added, cancelled or had its quantity changed.
            Riga = Riga & "231" & Separatore1
            Riga = Riga & TestataOrdine.NumeroOrdine & Separatore1
            Select Case TestataOrdine.Variazioni
                Case FunzioniOrdiniVendita.VariazioniOrdine.SenzaVariazione
                    Riga = Riga & "29" & Separatore3
                Case FunzioniOrdiniVendita.VariazioniOrdine.LineaAggiunta, FunzioniOrdiniVendita.VariazioniOrdine.LineaCancellata, FunzioniOrdiniVendita.VariazioniOrdine.QuantitaModificata
                    Riga = Riga & "4" & Separatore3
            End Select
            FileWriter.WriteLine(Riga)
            ContaSegmentiEans = ContaSegmentiEans + 1

            ' -------------------------------------------------------------------------------------------------
            Riga = "DTM" & Separatore1
            ' DTM 137 carries today's date in format 102 (century, year, month, day). No increment
            ' precedes this segment, which is what makes the earlier UNB increment balance the
            ' count.
            Riga = Riga & "137" & Separatore2
            Riga = Riga & Date.Now.ToString("yyyyMMdd") & Separatore2
            Riga = Riga & "102" & Separatore3
            FileWriter.WriteLine(Riga)

            ' Each header note becomes one FTX PUR. Its text is trimmed, then run through
            ' ValidateString twice, first with maxLenghtEAN and then with Miglioria.
            If Not Note Is Nothing AndAlso Note.Count > 0 Then
                For Each nota As FunzioniCommenti.Nota In Note
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "FTX" & Separatore1
                    Riga = Riga & "PUR" & Separatore1
                    Riga = Riga & "1" & Separatore1 & Separatore1
                    Riga = Riga & Utility.ValidateString(Utility.ValidateString(Trim(nota.pa), TelnoVan.TelnoVan.MatchType.maxLenghtEAN), TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore3
                    FileWriter.WriteLine(Riga)
                Next
            End If

            ' The pickup details are written as FTX DIN text, trimmed and validated like the notes.
            If Trim(TestataOrdine.DettagliRitiro) <> "" Then
                ' The pickup-details FTX is counted only when the text is not blank, which keeps
                ' UNT in step with what was written.
                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "FTX" & Separatore1
                Riga = Riga & "DIN" & Separatore1
                Riga = Riga & "1" & Separatore1 & Separatore1
                Riga = Riga & Utility.ValidateString(Utility.ValidateString(Trim(TestataOrdine.DettagliRitiro), TelnoVan.TelnoVan.MatchType.maxLenghtEAN), TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore3
                FileWriter.WriteLine(Riga)
            End If

            ' DTM 69 is written only when Utility.IsDate accepts the confirmed delivery date. The
            ' value goes out in its string form without any reformatting.
            If Utility.IsDate(CStr(TestataOrdine.DataConsegnaConfermata)) Then
                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "DTM" & Separatore1
                Riga = Riga & "69" & Separatore2
                Riga = Riga & CStr(TestataOrdine.DataConsegnaConfermata) & Separatore2
                Riga = Riga & "102" & Separatore3
                FileWriter.WriteLine(Riga)
            End If

            ' Each distinct pair produces RFF ON with the validated reference and DTM 171 with the
            ' date part. Example: two pairs add four segments and four to the counter. Index 1 of
            ' the split always exists because every entry was built with ";".
            If Not RiferimentiOrdine Is Nothing AndAlso RiferimentiOrdine.Count > 0 Then
                For Each riferimentoImmesso As String In RiferimentiOrdine
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "RFF" & Separatore1
                    Riga = Riga & "ON" & Separatore2
                    Riga = Riga & Utility.ValidateString(riferimentoImmesso.ToString.Split(";")(0), TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "DTM" & Separatore1
                    Riga = Riga & "171" & Separatore2
                    Riga = Riga & riferimentoImmesso.ToString.Split(";")(1) & Separatore2
                    Riga = Riga & "102" & Separatore3
                    FileWriter.WriteLine(Riga)
                Next
            End If

            ' *************************************************************************************************
            ' Fornitore
            ' *************************************************************************************************
            ContaSegmentiEans = ContaSegmentiEans + 1
            ' The supplier party. Both branches below end with the shared terminator.
            Riga = "NAD" & Separatore1
            Riga = Riga & "SU" & Separatore1

            If Trim(ObjAnagraficaFlusso.Modalita) = "standard" Then
                ' In "standard" mode the party identification is left empty. Name and street are
                ' cut to 35 characters after validation; for example, a 40-character name keeps
                ' its first 35. City and province are validated but not cut, and the postcode is
                ' written as stored.
                Riga = Riga & Separatore1 & Separatore1
                If Utility.ValidateString(ObjAzienda.Descrizione, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                    Riga = Riga & (Utility.ValidateString(ObjAzienda.Descrizione, TelnoVan.TelnoVan.MatchType.Miglioria).Substring(0, 35)) & Separatore1
                Else
                    Riga = Riga & Utility.ValidateString(ObjAzienda.Descrizione, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
                End If
                If Utility.ValidateString(ObjAzienda.Indirizzo.Trim, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                    Riga = Riga & (Utility.ValidateString(ObjAzienda.Indirizzo.Trim, TelnoVan.TelnoVan.MatchType.Miglioria).Substring(0, 35)) & Separatore1
                Else
                    Riga = Riga & Utility.ValidateString(ObjAzienda.Indirizzo.Trim, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
                End If
                Riga = Riga & Utility.ValidateString(ObjAzienda.Citta, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
                Riga = Riga & Utility.ValidateString(ObjAzienda.Provincia, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
                Riga = Riga & ObjAzienda.Cap & Separatore1
                ' This query stores the company's own prefix in PrefissoNazione and appends it as
                ' the country element of NAD SU.
                If ObjAzienda.Nazione > 0 Then
                    queryQte = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                    comandoQté = New Odbc.OdbcCommand(queryQte, DBDataRead)
                    comandoQté.Parameters.AddWithValue("@CODICE", ObjAzienda.Nazione.ToString)
                    dataAdapterSocietaClientpiFatturazione = New OdbcDataAdapter(comandoQté)
                    datatableClientpiFatturazione = New DataTable()

                    dataAdapterSocietaClientpiFatturazione.Fill(datatableClientpiFatturazione)
                    For Each datarowClientpiFatturazione In datatableClientpiFatturazione.Rows
                        PrefissoNazione = datarowClientpiFatturazione("PREFISSONAZIONE2").trim
                        Riga = Riga & datarowClientpiFatturazione("PREFISSONAZIONE2").trim
                    Next
                End If
            Else
                ' Outside "standard" mode the party is identified only by the UNB sender address
                ' with code-list agency 9, written after two colons. No name or address follows.
                Riga = Riga & Trim(ObjAnagraficaFlusso.IndirizzoUNBMitt) & Separatore2 & Separatore2 & "9"
            End If
            Riga = Riga & Separatore3
            FileWriter.WriteLine(Riga)

            ' The supplier VAT number is stripped of whatever prefix is current. In "standard"
            ' mode that is the company's, set just above. In any other mode it is still the
            ' billing customer's prefix from the UNB step, or empty.
            If Trim(ObjAzienda.PartitaIva) <> "" Then
                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "RFF" & Separatore1
                Riga = Riga & "VA" & Separatore2
                Riga = Riga & If(PrefissoNazione <> "", ObjAzienda.PartitaIva.Replace(PrefissoNazione, ""), ObjAzienda.PartitaIva) & Separatore3
                FileWriter.WriteLine(Riga)
            End If

            ' *************************************************************************************************
            ' Committente
            ' *************************************************************************************************
            ContaSegmentiEans = ContaSegmentiEans + 1
            ' The buyer party is built from the billing customer and its first address.
            Riga = "NAD" & Separatore1
            Riga = Riga & "BY" & Separatore1

            ' Same first address as for UNB, reloaded because IndirizzoDestinatario is reused for
            ' every party.
            IndirizzoDestinatario = ClienteFatturazione.Indirizzi(0)
            ' Marchio "GLN" writes the address's GLN when the address has a positive Codice and a
            ' non-blank GLN, and otherwise leaves the element empty. "PIVA" always leaves it
            ' empty. Any other value adds nothing at this point.
            If Trim(ObjAnagraficaFlusso.Marchio) = "GLN" Then
                If IndirizzoDestinatario.Codice > 0 AndAlso Trim(IndirizzoDestinatario.CodiceGLN) <> "" Then
                    Riga = Riga & Trim(IndirizzoDestinatario.CodiceGLN) & Separatore1
                Else
                    Riga = Riga & Separatore1
                End If
            ElseIf Trim(ObjAnagraficaFlusso.Marchio) = "PIVA" Then
                Riga = Riga & Separatore1
            End If

            ' Testo Ragione Sociale
            Riga = Riga & Separatore1

            ' Company name validated and cut to 35 characters when longer, the same rule used for
            ' every name and street in the NAD segments.
            If Utility.ValidateString(ClienteFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                Riga = Riga & Utility.ValidateString(ClienteFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore1
            Else
                Riga = Riga & Utility.ValidateString(ClienteFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            End If

            ' Testo indirizzo
            If Utility.ValidateString((IndirizzoDestinatario.Via & " " & IndirizzoDestinatario.Civico).Trim, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                ' Street and house number are joined with a space and trimmed before validation.
                ' The 35-character cut applies to the joined text.
                Riga = Riga & Utility.ValidateString((IndirizzoDestinatario.Via & " " & IndirizzoDestinatario.Civico).Trim, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore1
            Else
                Riga = Riga & Utility.ValidateString((IndirizzoDestinatario.Via & " " & IndirizzoDestinatario.Civico).Trim, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            End If

            Riga = Riga & Utility.ValidateString(IndirizzoDestinatario.Localita, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            Riga = Riga & Utility.ValidateString(IndirizzoDestinatario.Provincia, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            ' Postcode is written unvalidated; locality and province above pass through
            ' ValidateString only.
            Riga = Riga & IndirizzoDestinatario.CAP & Separatore1
            ' Refreshes PrefissoNazione from the buyer's nation, which is the prefix the following
            ' RFF VA removes.
            If IndirizzoDestinatario.Nazione > 0 Then
                queryQte = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                comandoQté = New Odbc.OdbcCommand(queryQte, DBDataRead)
                comandoQté.Parameters.AddWithValue("@CODICE", IndirizzoDestinatario.Nazione.ToString)
                dataAdapterSocietaClientpiFatturazione = New OdbcDataAdapter(comandoQté)
                datatableClientpiFatturazione = New DataTable()

                dataAdapterSocietaClientpiFatturazione.Fill(datatableClientpiFatturazione)
                For Each datarowClientpiFatturazione In datatableClientpiFatturazione.Rows
                    PrefissoNazione = datarowClientpiFatturazione("PREFISSONAZIONE2").trim
                    Riga = Riga & datarowClientpiFatturazione("PREFISSONAZIONE2").trim
                Next
            End If
            Riga = Riga & Separatore3
            FileWriter.WriteLine(Riga)

            ' Written only for a non-blank VAT number, and counted only then.
            If Trim(ClienteFatturazione.PartitaIVA) <> "" Then
                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "RFF" & Separatore1
                Riga = Riga & "VA" & Separatore2
                Riga = Riga & If(PrefissoNazione <> "", ClienteFatturazione.PartitaIVA.Replace(PrefissoNazione, ""), ClienteFatturazione.PartitaIVA) & Separatore3
                FileWriter.WriteLine(Riga)
            End If

            ' *************************************************************************************************
            ' Destinatario merci
            ' *************************************************************************************************
            ContaSegmentiEans = ContaSegmentiEans + 1
            ' The delivery party. Its address and its name can come from different records.
            Riga = "NAD" & Separatore1
            Riga = Riga & "DP" & Separatore1

            If TestataOrdine.IndirizzoAlternativo <> "" Then
                ' A non-empty IndirizzoAlternativo is converted with CInt and loaded as a
                ' standalone address. Non-numeric text throws into the Catch.
                IndirizzoDestinatario = FunzioneElementi.PrelevaAnagraficaIndirizzo(DBDataRead, CInt(TestataOrdine.IndirizzoAlternativo))
            Else
                ' Without an alternative address, the original holder's first address is used.
                IndirizzoDestinatario = DestinazionePerFatturazione.Indirizzi(0)
            End If

            ' A known GLN is written with agency 9 after two colons. Without one, the two colons
            ' are still written so that the element count stays the same.
            If IndirizzoDestinatario.Codice > 0 AndAlso Trim(IndirizzoDestinatario.CodiceGLN) <> "" Then
                Riga = Riga & Trim(IndirizzoDestinatario.CodiceGLN) & Separatore2 & Separatore2 & "9" & Separatore1
            Else
                Riga = Riga & Separatore2 & Separatore2 & Separatore1
            End If
            Riga = Riga & Separatore1
            ' The name always comes from the original holder's record, even when the address is
            ' the alternative one.
            If Utility.ValidateString(DestinazionePerFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                Riga = Riga & Utility.ValidateString(DestinazionePerFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore1
            Else
                Riga = Riga & Utility.ValidateString(DestinazionePerFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            End If
            If Utility.ValidateString((IndirizzoDestinatario.Via & " " & IndirizzoDestinatario.Civico).Trim, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                Riga = Riga & Utility.ValidateString((IndirizzoDestinatario.Via & " " & IndirizzoDestinatario.Civico).Trim, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore1
            Else
                Riga = Riga & Utility.ValidateString((IndirizzoDestinatario.Via & " " & IndirizzoDestinatario.Civico).Trim, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            End If
            Riga = Riga & Utility.ValidateString(IndirizzoDestinatario.Localita, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            Riga = Riga & Utility.ValidateString(IndirizzoDestinatario.Provincia, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            Riga = Riga & IndirizzoDestinatario.CAP & Separatore1
            If IndirizzoDestinatario.Nazione > 0 Then
                queryQte = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                comandoQté = New Odbc.OdbcCommand(queryQte, DBDataRead)
                comandoQté.Parameters.AddWithValue("@CODICE", IndirizzoDestinatario.Nazione.ToString)
                dataAdapterSocietaClientpiFatturazione = New OdbcDataAdapter(comandoQté)
                datatableClientpiFatturazione = New DataTable()

                dataAdapterSocietaClientpiFatturazione.Fill(datatableClientpiFatturazione)
                For Each datarowClientpiFatturazione In datatableClientpiFatturazione.Rows
                    ' This query only appends the prefix and does not store it, so PrefissoNazione
                    ' still holds the buyer's value when the invoicee block starts.
                    Riga = Riga & datarowClientpiFatturazione("PREFISSONAZIONE2").trim
                Next
            End If
            Riga = Riga & Separatore3
            FileWriter.WriteLine(Riga)

            ' *************************************************************************************************
            ' Cliente in nota debito/credito
            ' *************************************************************************************************
            ContaSegmentiEans = ContaSegmentiEans + 1
            ' The invoicee party repeats the buyer block: same record, first address and Marchio
            ' rules.
            Riga = "NAD" & Separatore1
            Riga = Riga & "IV" & Separatore1

            IndirizzoDestinatario = ClienteFatturazione.Indirizzi(0)
            If Trim(ObjAnagraficaFlusso.Marchio) = "GLN" Then
                If IndirizzoDestinatario.Codice > 0 AndAlso Trim(IndirizzoDestinatario.CodiceGLN) <> "" Then
                    Riga = Riga & Trim(IndirizzoDestinatario.CodiceGLN) & Separatore1
                Else
                    Riga = Riga & Separatore1
                End If
            ElseIf Trim(ObjAnagraficaFlusso.Marchio) = "PIVA" Then
                Riga = Riga & Separatore1
            End If

            ' Testo Ragione Sociale
            Riga = Riga & Separatore1
            If Utility.ValidateString(ClienteFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                Riga = Riga & Utility.ValidateString(ClienteFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore1
            Else
                Riga = Riga & Utility.ValidateString(ClienteFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            End If
            ' Testo indirizzo
            If Utility.ValidateString((IndirizzoDestinatario.Via & " " & IndirizzoDestinatario.Civico).Trim, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                Riga = Riga & Utility.ValidateString((IndirizzoDestinatario.Via & " " & IndirizzoDestinatario.Civico).Trim, TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore1
            Else
                Riga = Riga & Utility.ValidateString((IndirizzoDestinatario.Via & " " & IndirizzoDestinatario.Civico).Trim, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            End If
            Riga = Riga & Utility.ValidateString(IndirizzoDestinatario.Localita, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            Riga = Riga & Utility.ValidateString(IndirizzoDestinatario.Provincia, TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore1
            Riga = Riga & IndirizzoDestinatario.CAP & Separatore1
            If IndirizzoDestinatario.Nazione > 0 Then
                queryQte = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                comandoQté = New Odbc.OdbcCommand(queryQte, DBDataRead)
                comandoQté.Parameters.AddWithValue("@CODICE", IndirizzoDestinatario.Nazione.ToString)
                dataAdapterSocietaClientpiFatturazione = New OdbcDataAdapter(comandoQté)
                datatableClientpiFatturazione = New DataTable()

                dataAdapterSocietaClientpiFatturazione.Fill(datatableClientpiFatturazione)
                For Each datarowClientpiFatturazione In datatableClientpiFatturazione.Rows
                    ' Stores the invoicee's nation prefix for the RFF VA right after.
                    PrefissoNazione = datarowClientpiFatturazione("PREFISSONAZIONE2").trim
                    Riga = Riga & datarowClientpiFatturazione("PREFISSONAZIONE2").trim
                Next
            End If
            Riga = Riga & Separatore3
            FileWriter.WriteLine(Riga)

            ' Same VAT rule as for the buyer, using the prefix just refreshed.
            If Trim(ClienteFatturazione.PartitaIVA) <> "" Then
                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "RFF" & Separatore1
                Riga = Riga & "VA" & Separatore2
                Riga = Riga & If(PrefissoNazione <> "", ClienteFatturazione.PartitaIVA.Replace(PrefissoNazione, ""), ClienteFatturazione.PartitaIVA) & Separatore3
                FileWriter.WriteLine(Riga)
            End If

            ' *************************************************************************************************
            ' Valute
            ' *************************************************************************************************
            ContaSegmentiEans = ContaSegmentiEans + 1
            ' CUX begins with qualifier 2; the currency follows, then 4.
            Riga = "CUX" & Separatore1
            Riga = Riga & "2" & Separatore2
            ' Both branches write the company currency. When the two differ the company's is
            ' chosen, and when they are equal the order's value is the same string.
            If TestataOrdine.Valuta <> Login.ValutaAzienda Then
                Riga = Riga & Login.ValutaAzienda & Separatore2
            Else
                Riga = Riga & TestataOrdine.Valuta & Separatore2
            End If

            Riga = Riga & "4"
            Riga = Riga & Separatore3
            FileWriter.WriteLine(Riga)

            ' -------------------------------------------------------------------------------------------------
            Dim NumeroRigaEdi As Integer = 0

            ' Every row fetched, including comment, expense and transport rows, gets its own LIN
            ' group. NumeroRigaEdi therefore numbers the LIN segments 1..n with no gaps.
            For Each RigaOrdine As FunzioniOrdiniVendita.RigaOrdine In RigheOrdine
                PrezzoFinale = 0

                If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    If Not DizionarioProdotti.ContainsKey(Trim(RigaOrdine.Prodotto)) Then
                        ' The lookup result is cached even when empty. The check below then aborts
                        ' on the first row that names a missing product.
                        DizionarioProdotti.Add(Trim(RigaOrdine.Prodotto), FunzioniProd.PrelevaProdotto(DBDataRead, Trim(RigaOrdine.Prodotto), False, False))
                    End If
                    ' RefProdotto keeps its value until the next product row and is read again for
                    ' the EAN code and the minimum lot.
                    RefProdotto = DizionarioProdotti(Trim(RigaOrdine.Prodotto))
                    If Trim(RefProdotto.Codice) = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & Trim(RigaOrdine.Prodotto))
                    End If
                ElseIf RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa Then
                    If Not DizionarioVociDiSpesa.ContainsKey(Trim(RigaOrdine.Prodotto)) Then
                        ' Expense items are cached the same way. Their details are only checked
                        ' for existence and are not written.
                        DizionarioVociDiSpesa.Add(Trim(RigaOrdine.Prodotto), FunzioneAnagrafiche.RecuperaVoceDiSpesa(DBDataRead, Trim(RigaOrdine.Prodotto)))
                    End If
                    DettaglioVoceDiSpesa = DizionarioVociDiSpesa(Trim(RigaOrdine.Prodotto))
                    If Trim(DettaglioVoceDiSpesa.Codice) = "" Then
                        Throw New Exception("er_RecuperaVoceDiSpesa_" & Trim(RigaOrdine.Prodotto))
                    End If
                End If

                ' ---------------------------------------------------------------------------------------------------
                NumeroRigaEdi = NumeroRigaEdi + 1
                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "LIN" & Separatore1
                ' LIN carries the row number and a status: 5 for an unchanged row, 6 for an added,
                ' cancelled or changed one.
                Riga = Riga & NumeroRigaEdi & Separatore1
                Select Case RigaOrdine.Variazioni
                    Case FunzioniOrdiniVendita.VariazioniOrdine.SenzaVariazione
                        Riga = Riga & "5" & Separatore3
                    Case FunzioniOrdiniVendita.VariazioniOrdine.LineaAggiunta, FunzioniOrdiniVendita.VariazioniOrdine.LineaCancellata, FunzioniOrdiniVendita.VariazioniOrdine.QuantitaModificata
                        Riga = Riga & "6" & Separatore3
                End Select
                FileWriter.WriteLine(Riga)

                ' Iniziano i dati del prodotto: codice e descrizione
                ContaSegmentiEans = ContaSegmentiEans + 1
                ' PIA 1 identifies the item. Its code depends on the row type and, for products,
                ' on the flow's TipoCodiceProdotto setting.
                Riga = "PIA" & Separatore1
                Riga = Riga & "1" & Separatore1
                Select Case RigaOrdine.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        Select Case ObjAnagraficaFlusso.TipoCodiceProdotto
                            Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceProdotto
                                ' With the product-code setting, the row's product code is
                                ' written, cut to 35 characters.
                                If Utility.ValidateString(Trim(RigaOrdine.Prodotto), TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                                    Riga = Riga & Utility.ValidateString(Trim(RigaOrdine.Prodotto), TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore2
                                Else
                                    Riga = Riga & Utility.ValidateString(Trim(RigaOrdine.Prodotto), TelnoVan.TelnoVan.MatchType.Miglioria).ToString() & Separatore2
                                End If
                            Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceEAN
                                ' With the EAN setting, a non-empty Ean13 is written uncut. A
                                ' product without one falls back to its own code, cut to 35
                                ' characters.
                                If Trim(RefProdotto.Ean13).IsNotEmpty Then
                                    Riga = Riga & Utility.ValidateString(Trim(RefProdotto.Ean13), TelnoVan.TelnoVan.MatchType.Miglioria).ToString() & Separatore2
                                Else
                                    If Utility.ValidateString(Trim(RigaOrdine.Prodotto), TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                                        Riga = Riga & Utility.ValidateString(Trim(RigaOrdine.Prodotto), TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore2
                                    Else
                                        Riga = Riga & Utility.ValidateString(Trim(RigaOrdine.Prodotto), TelnoVan.TelnoVan.MatchType.Miglioria).ToString() & Separatore2
                                    End If
                                End If
                            Case Else
                                ' Any other setting behaves like the product-code case.
                                If Utility.ValidateString(Trim(RigaOrdine.Prodotto), TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                                    Riga = Riga & Utility.ValidateString(Trim(RigaOrdine.Prodotto), TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore2
                                Else
                                    Riga = Riga & Utility.ValidateString(Trim(RigaOrdine.Prodotto), TelnoVan.TelnoVan.MatchType.Miglioria).ToString() & Separatore2
                                End If
                        End Select
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Trasporto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento
                        ' Non-product rows use their description instead of a code. "+" and ":"
                        ' are prefixed with the release character "?" so that the receiver does
                        ' not read them as separators. Example: "A+B:C" becomes "A?+B?:C".
                        Dim sDesc As String = Utility.ValidateString(Trim(RigaOrdine.DescrizioneProdotto).Replace("+", "?+").Replace(":", "?:"), TelnoVan.TelnoVan.MatchType.Miglioria)
                        If sDesc.ToString().Length > 35 Then sDesc = sDesc.Substring(0, 35)
                        ' A cut at 35 characters can split "?+" and leave a lone "?" at the end,
                        ' which would escape the following separator. The text is trimmed and
                        ' every trailing "?" removed.
                        If Trim(sDesc).EndsWith("?") Then sDesc = Trim(sDesc).TrimEnd("?")
                        Riga = Riga & sDesc & Separatore2
                End Select
                ' Every PIA 1 ends with qualifier SA.
                Riga = Riga & "SA" & Separatore3
                FileWriter.WriteLine(Riga)

                If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ' Verifico se l'articolo ha o meno il codice modificato
                    ' ---------------------------------------------------------------------------------------------------
                    RiferimentiLinea = FunzioniOrdini.RecuperaReferenzaRiga(DBDataRead, RigaOrdine.Chiave)
                    ' Product rows whose stored line reference has a code get a second PIA (5)
                    ' with that code, cut to 35 characters and qualified IN. This costs one query
                    ' per product row.
                    If Trim(RiferimentiLinea.CodiceReferenza) <> "" Then
                        ContaSegmentiEans = ContaSegmentiEans + 1
                        Riga = "PIA" & Separatore1
                        Riga = Riga & "5" & Separatore1
                        If Utility.ValidateString(Trim(RiferimentiLinea.CodiceReferenza), TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Length > 35 Then
                            Riga = Riga & Utility.ValidateString(Trim(RiferimentiLinea.CodiceReferenza), TelnoVan.TelnoVan.MatchType.Miglioria).ToString().Substring(0, 35) & Separatore2
                        Else
                            Riga = Riga & Utility.ValidateString(Trim(RiferimentiLinea.CodiceReferenza), TelnoVan.TelnoVan.MatchType.Miglioria).ToString() & Separatore2
                        End If
                        Riga = Riga & "IN" & Separatore3
                        FileWriter.WriteLine(Riga)
                    End If
                End If

                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "IMD" & Separatore1
                Select Case RigaOrdine.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        ' IMD uses B for products and F for the other row types. It then writes CU
                        ' and two empty components, giving for example "IMD+B++CU:::text'".
                        Riga = Riga & "B" & Separatore1 & Separatore1
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceDiSpesa, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Trasporto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento
                        Riga = Riga & "F" & Separatore1 & Separatore1
                End Select
                Riga = Riga & "CU" & Separatore2
                ' Qualifier 7081
                Riga = Riga & Separatore2

                Riga = Riga & Separatore2

                ' Same escaping, 35-character cut and trailing "?" removal as the non-product PIA
                ' text.
                Dim sFreeText As String = Utility.ValidateString(Trim(RigaOrdine.DescrizioneProdotto).Replace("+", "?+").Replace(":", "?:"), TelnoVan.TelnoVan.MatchType.Miglioria)
                If sFreeText.ToString().Length > 35 Then sFreeText = sFreeText.Substring(0, 35)
                If Trim(sFreeText).EndsWith("?") Then sFreeText = Trim(sFreeText).TrimEnd("?")

                Riga = Riga & sFreeText

                Riga = Riga & Separatore3
                FileWriter.WriteLine(Riga)

                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "QTY" & Separatore1
                Riga = Riga & "21" & Separatore2
                ' QTY 21 uses the first requested quantity with its fraction dropped before
                ' formatting. Example: 12.75 is written as 12.
                Riga = Riga & Math.Truncate(RigaOrdine.QtaPrimaRichiesta).ToString("N", FormatoDecimali) & Separatore2
                Riga = Riga & "PCE" & Separatore3
                FileWriter.WriteLine(Riga)

                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "QTY" & Separatore1
                Riga = Riga & "170" & Separatore2
                ' QTY 170 uses the row's current quantity, also truncated.
                Riga = Riga & Math.Truncate(RigaOrdine.Quantita).ToString("N", FormatoDecimali) & Separatore2
                Riga = Riga & "PCE" & Separatore3
                FileWriter.WriteLine(Riga)

                If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "QTY" & Separatore1
                    Riga = Riga & "59" & Separatore2
                    ' QTY 59, written for product rows only, carries the product's minimum lot.
                    ' This value is formatted without truncation.
                    Riga = Riga & RefProdotto.LottoMinimo.ToString("N", FormatoDecimali) & Separatore2
                    Riga = Riga & "PCE" & Separatore3
                    FileWriter.WriteLine(Riga)
                End If

                ' Row notes follow the same FTX PUR rule as the header notes.
                If Not RigaOrdine.ListaNote Is Nothing AndAlso RigaOrdine.ListaNote.Count > 0 Then
                    For Each nota As FunzioniCommenti.Nota In RigaOrdine.ListaNote
                        ContaSegmentiEans = ContaSegmentiEans + 1
                        Riga = "FTX" & Separatore1
                        Riga = Riga & "PUR" & Separatore1
                        Riga = Riga & "1" & Separatore1 & Separatore1
                        Riga = Riga & Utility.ValidateString(Utility.ValidateString(Trim(nota.pa), TelnoVan.TelnoVan.MatchType.maxLenghtEAN), TelnoVan.TelnoVan.MatchType.Miglioria) & Separatore3
                        FileWriter.WriteLine(Riga)
                    Next
                End If

                If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ' The price-list bracket is looked up with the row's product, date, quantity,
                    ' currency and unit, the original holder's type and code, and the header's
                    ' price-list key. PrezzoFinale applies the row's nine discounts and ScontoNC
                    ' to the row price.
                    RigaScaglione = FunzioneListini.RecuperaScaglioneValiditaAl(DBDataRead, Nothing, RigaOrdine.Prodotto, RigaOrdine.DataOrdine, RigaOrdine.Quantita, RigaOrdine.Valuta, DestinazionePerFatturazione.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, DestinazionePerFatturazione.Codice, "", False, "", RigaOrdine.UMVendita, TestataOrdine.ChiaveListino)
                    Listino = FunzioneListini.CalcolaListinoDettagliato(RigaScaglione)
                    PrezzoFinale = FunzioneListini.CalcolaPrezzoScontatoListinoConScontoNonConsiderato(RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ScontoNC)
                Else
                    ' Non-product rows get empty structures and a zero price. They never reach the
                    ' list comparison, because the PRI branch below checks the row type first.
                    RigaScaglione = New FunzioniListini.Scaglione
                    Listino = New FunzioniListini.ListinoDettagliato
                    PrezzoFinale = 0
                End If

                ContaSegmentiEans = ContaSegmentiEans + 1
                Riga = "PRI" & Separatore1
                Riga = Riga & "AAA" & Separatore2
                ' The written price comes from the order helper's discounted row price, read again
                ' by row key. PrezzoFinale does not appear in the output.
                Riga = Riga & FunzioniOrdini.CalcolaPrezzoScontatoRigaOrdine(DBDataRead, RigaOrdine.Chiave).ToString("N", FormatoDecimali) & Separatore2
                If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ' When PrezzoFinale equals the list's final value, the qualifier CT is
                    ' written; otherwise it is left empty. Example: 9.50 against 9.50 gives "CT",
                    ' while 9.00 against 9.50 gives an empty component. Non-product rows always
                    ' get the empty component.
                    If PrezzoFinale <> Listino.ValoreFinaleConNonConsiderato Then
                        Riga = Riga & Separatore2
                    Else
                        Riga = Riga & "CT" & Separatore2
                    End If
                Else
                    Riga = Riga & Separatore2
                End If
                Riga = Riga & Separatore2
                Riga = Riga & Separatore2
                ' The fixed run of colons keeps PCE in the same component position whether or not
                ' CT was written.
                Riga = Riga & "PCE" & Separatore3
                FileWriter.WriteLine(Riga)

                ' Gestisco gli sconti
                ' ---------------------------------------------------------------
                If RigaOrdine.Sconto1 <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "1" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.Sconto1.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If

                If RigaOrdine.Sconto2 <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "2" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.Sconto2.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If

                If RigaOrdine.Sconto3 <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "3" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.Sconto3.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If

                If RigaOrdine.Sconto4 <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "4" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.Sconto4.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If

                If RigaOrdine.Sconto5 <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "5" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.Sconto5.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If

                If RigaOrdine.Sconto6 <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "6" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.Sconto6.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If

                If RigaOrdine.Sconto7 <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "7" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.Sconto7.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If

                If RigaOrdine.Sconto8 <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "8" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.Sconto8.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If

                If RigaOrdine.Sconto9 <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "9" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.Sconto9.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If
                ' The ScontoNC discount always takes sequence number 10, after the nine numbered
                ' discounts.
                If RigaOrdine.ScontoNC <> 0 Then
                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "ALC" & Separatore1
                    Riga = Riga & "A" & Separatore1 & Separatore1
                    Riga = Riga & "10" & Separatore3
                    FileWriter.WriteLine(Riga)

                    ContaSegmentiEans = ContaSegmentiEans + 1
                    Riga = "PCD" & Separatore1
                    Riga = Riga & "3" & Separatore2
                    Riga = Riga & RigaOrdine.ScontoNC.ToString("N", FormatoDecimali) & Separatore3
                    FileWriter.WriteLine(Riga)
                End If
            Next

            ' -------------------------------------------------------------------------------------------------
            ContaSegmentiEans = ContaSegmentiEans + 1
            ' UNS S closes the detail section and is counted like the other message segments.
            Riga = "UNS" & Separatore1 & "S" & Separatore3
            FileWriter.WriteLine(Riga)

            ' -------------------------------------------------------------------------------------------------
            ContaSegmentiEans = ContaSegmentiEans + 1
            ' UNT must come after every counted segment, since it writes the counter's final
            ' value, followed by the same message reference as UNH.
            Riga = "UNT" & Separatore1
            Riga = Riga & ContaSegmentiEans & Separatore1
            Riga = Riga & CStr(TestataOrdine.Chiave) & Separatore3
            FileWriter.WriteLine(Riga)

            ' -------------------------------------------------------------------------------------------------
            Riga = "UNZ" & Separatore1 & "1"

            ' UNZ reports one message and repeats the UNB reference. It is not counted, because it
            ' lies outside the message.
            If Not RiferimentiOrdine Is Nothing AndAlso RiferimentiOrdine.Count > 0 Then
                Riga = Riga & Separatore1 & RiferimentiOrdine(0).ToString.Split(";")(0) & Separatore3
            Else
                Riga = Riga & Separatore3
            End If

            FileWriter.WriteLine(Riga)
            ' Closing the writer flushes its buffer, so the file is complete on disk before
            ' SalvaFile reads it from FilePath. The stream is closed again here and once more in
            ' the Finally.
            FileWriter.Close()

            stream.Close()

            '*****************************************
            ' Registrazione documento nel Database
            '*****************************************
            RisultatoSalvataggio = FunzioniDoc.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "ORDRSP_" & TestataOrdine.NumeroOrdine & ".edi", FilePath, 0, "", "DFLU", TestataOrdine.NumeroOrdine, "", "", Login.Utente, 0, "edi", CInt(Date.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            ' The archive entry is named ORDRSP_ plus the order number with an .edi extension,
            ' filed under "DFLU" with the user and today's date as a yyyyMMdd integer. A returned
            ' key of zero or less counts as failure.
            If RisultatoSalvataggio <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            ' Inserisco nella tabella docfilussosuspeso
            If Not FunzioneElementi.InserisciDocFlussoEDI(DBData, DBDataTran, TestataOrdine.Chiave, RisultatoSalvataggio, ObjAnagraficaFlusso.Codice, "ordinevendita") Then
                ' Links the order key, the archived document key and the flow code under
                ' "ordinevendita". A False result aborts the run, with the document key in the
                ' message.
                Throw New Exception("er_InserisciDocFlussoEDI_" & RisultatoSalvataggio)
            End If

            ' Scrittura file con successo e record nel db aggiornato: cancellazione file
            System.IO.File.Delete(FilePath)

' Reached both by the early exit for an invalid KDoc and after success. The temporary file is
' deleted only after both database steps succeed, so on any failure it stays in the temp folder.
Esci:
            GeneraFile_EANCOM_OrdVen = ""

        Catch ex As Exception
            ' The exception is logged first. Its message, or "errore generico" when the message is
            ' empty, becomes the return value; a non-empty return therefore always means failure.
            Utility.LogRecord(ex, Login.Utente)
            If Not ex.Message Is Nothing AndAlso ex.Message.Trim <> "" Then
                GeneraFile_EANCOM_OrdVen = (ex.Message)
            Else
                GeneraFile_EANCOM_OrdVen = "errore generico"
            End If
        Finally
            ' The stream is closed here whenever it was opened, including when an exception left
            ' the writer open.
            If Not stream Is Nothing Then
                stream.Close()
            End If
        End Try
    End Function

End Class
