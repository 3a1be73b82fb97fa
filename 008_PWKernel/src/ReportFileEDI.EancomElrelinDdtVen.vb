' Builds one EANCOM DESADV despatch-advice text file for a single sales delivery note and files it
' in the document archive. The function loads the note header, its notes, the parties involved and
' the linked packing list, caching master data in per-call hash tables. It then writes one segment
' per line: a header block, party blocks, and a CPS hierarchy of shipment, pallets, parcels and
' products, followed by totals. Every written segment bumps a counter that the closing UNT segment
' must report. The finished file is saved through FunzioniDocumentale, linked to the EDI flow, and
' the local copy is deleted.
Imports TelnoVan.TelnoVan
Imports System.IO
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniCommenti
Imports System.Web

Partial Public Class ReportFileEDI
    ''' <summary>
    ''' Returns an empty string on success, or when KDoc is empty, "null" or not above zero, in
    ''' which case nothing is written. Any failure returns the exception message, or "errore
    ''' generico" when that message is blank. DBDataRead is used for every lookup, while
    ''' DBData/DBArchivio and their transactions are used only for saving and linking the file.
    ''' Nothing here commits or rolls back, so the caller owns both transactions.
    ''' </summary>
    Function GeneraFile_EANCOM_Elrelin_DdtVen(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                           ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal KDoc As String, ByRef DocConErrore As String, _
                                           ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String
        Dim objReader As StreamReader
        Dim objFile As FileStream
        Dim objScrittura As StreamWriter
        Dim objFunzioniAnagrafiche As FunzioniAnagrafiche = Nothing
        Dim objFunzioniGenerali As FunzioniPegasoWeb = Nothing
        Dim objFunzioniDDTVendita As FunzioniDDTVendita = Nothing
        Dim objFunzioniElementi As FunzioniElementi = Nothing
        Dim objFunzioniDocumentale As FunzioniDocumentale = Nothing
        Dim objFunzioniPackingList As FunzioniPackingList = Nothing
        Dim objFunzioniEtichette As FunzioniEtichette = Nothing
        Dim objFunzioniOrdiniVendita As FunzioniOrdiniVendita = Nothing
        Dim objFunzioniProdotti As FunzioniProdotti = Nothing
        ' Separators used to build every segment: "+" between data elements, ":" between
        ' components of one element, and "'" to close a segment.
        Dim strPiuEdi As String = "+"
        Dim strDueEdi As String = ":"
        Dim strApiciEdi As String = "'"
        Dim strRiga As String = ""
        Dim strAppoggio As String = ""
        Dim IntAppoggio As Integer = 0
        Dim RecTestata As FunzioniDDTVendita.TestataDDTVendita = Nothing
        Dim RecRigaDDT As FunzioniDDTVendita.RigaDDT = Nothing
        Dim RecAnagraficaIntestatario As FunzioniElementi.AnagraficaElementi = Nothing
        Dim RecAnagraficaFatturazione As FunzioniElementi.AnagraficaElementi = Nothing
        Dim RecAnagraficaVettore As FunzioniElementi.AnagraficaElementi = Nothing
        Dim RecAnagraficaFornitore As FunzioniElementi.AnagraficaElementi = Nothing
        Dim RecNazione As FunzioniAnagrafiche.Nazione = Nothing
        Dim RecIndirizzo As FunzioniElementi.AnagraficaIndirizzo = Nothing
        Dim RecProdotto As FunzioniProdotti.Prodotto = Nothing
        Dim RecProdottoPallet As FunzioniProdotti.Prodotto = Nothing
        Dim RecProdottoImballo As FunzioniProdotti.Prodotto = Nothing
        Dim RecProdottoCollo As FunzioniProdotti.Prodotto = Nothing
        Dim RecCodifica As FunzioniProdotti.ReferenzaProdotto = Nothing
        Dim strCodificaGS1 As String = ""
        Dim recUnitaMisura As FunzioniAnagrafiche.UnitaMisura = Nothing
        ' Filled from the header notes in HTML mode. Only notes matching the "*IAS*"
        ' order-reference pattern are turned into segments.
        Dim ArrayNoteDDT As ArrayList = Nothing
        Dim ArrayNoteInterne As ArrayList = Nothing
        Dim RecTestataPL As FunzioniPackingList.TestataPackingList = Nothing
        Dim strPercorsoProduzione As String = ""
        Dim objFsProduzione As StreamWriter = Nothing
        '
        ' TABELLE HASH
        '
        Dim HashTableAnagrafiche As New Hashtable
        Dim HashTableProdotti As New Hashtable
        Dim HashCodificheProdotto As New Hashtable
        Dim HashUnitaMisura As New Hashtable
        '
        ' VARIABILI PER TENERE TRACCIA DEI CONTEGGI
        '
        Dim TotaleSegmentiEDI As Integer = 0
        Dim TotaleSegmentiEDIDaConfrontare As Integer = 0
        '
        ' VARIABILI PER RECUPERARE LA CLASSIFICAZIONE DEL CLIENTE
        '
        Dim StrSQLClassCliente As String = ""
        Dim CmdClassCliente As Odbc.OdbcCommand = Nothing
        Dim DatAdpClassCliente As Odbc.OdbcDataAdapter = Nothing
        Dim datClassCliente As DataTable = Nothing
        Dim rowClassCliente As System.Collections.IEnumerator = Nothing

        ' Any exception below, including parse errors and failed lookups, is caught, logged and
        ' turned into the returned message.
        Try
            objFunzioniAnagrafiche = New FunzioniAnagrafiche(Me.Login)
            objFunzioniGenerali = New FunzioniPegasoWeb(Me.Login)
            objFunzioniDDTVendita = New FunzioniDDTVendita(Me.Login)
            objFunzioniElementi = New FunzioniElementi(Me.Login)
            objFunzioniDocumentale = New FunzioniDocumentale(Me.Login)
            objFunzioniOrdiniVendita = New FunzioniOrdiniVendita(Me.Login)
            objFunzioniProdotti = New FunzioniProdotti(Me.Login)
            objFunzioniPackingList = New FunzioniPackingList(Me.Login)
            objFunzioniEtichette = New FunzioniEtichette(Me.Login)
            Dim intUltimoDocumento As Integer = 0

            ' Integer.Parse throws on non-numeric text, which the Catch turns into an error
            ' string. A value such as "0" simply skips generation and returns "".
            If (If(KDoc, "")).Trim <> "" AndAlso (If(KDoc, "")).Trim <> "null" AndAlso Integer.Parse((If(KDoc, "")).Trim) > 0 Then
                TotaleSegmentiEDI = 0
                strCodificaGS1 = ""
                ' A header key of zero or less is treated as "not found" and aborts generation,
                ' with the DDT key included in the message.
                RecTestata = objFunzioniDDTVendita.RecuperaTestataDDTVendita(DBDataRead, KDoc)
                If RecTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDdtVendita_" & KDoc)
                ArrayNoteDDT = objFunzioniDDTVendita.RecuperaNoteTestataDDTVendita(DBDataRead, RecTestata.Chiave, ModalitaRestituzioneNota.Html, NoteDaRecuperare.Tutte)
                '
                ' RECUPERO ANAGRAFICA INTESTATARIO
                '
                If HashTableAnagrafiche.ContainsKey((If(RecTestata.IntestatarioOriginale, "")).Trim) Then
                    RecAnagraficaIntestatario = CType(HashTableAnagrafiche.Item((If(RecTestata.IntestatarioOriginale, "")).Trim), FunzioniElementi.AnagraficaElementi)
                Else
                    RecAnagraficaIntestatario = objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, RecTestata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                    If (If(RecAnagraficaIntestatario.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & RecTestata.IntestatarioOriginale)
                End If
                '
                ' RECUPERO ANAGRAFICA FATTURAZIONE
                '
                If HashTableAnagrafiche.ContainsKey((If(RecTestata.ClienteFatturazione, "")).Trim) Then
                    RecAnagraficaFatturazione = CType(HashTableAnagrafiche.Item((If(RecTestata.ClienteFatturazione, "")).Trim), FunzioniElementi.AnagraficaElementi)
                Else
                    RecAnagraficaFatturazione = objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, RecTestata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                    If (If(RecAnagraficaFatturazione.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & RecTestata.ClienteFatturazione)
                End If
                '
                ' RECUPERO ANAGRAFICA CONSORZIO
                '
                If (If(RecAnagraficaFatturazione.Consorzio, "")).Trim <> "" Then
                    If HashTableAnagrafiche.ContainsKey((If(RecAnagraficaFatturazione.Consorzio, "")).Trim) Then
                        RecAnagraficaFornitore = CType(HashTableAnagrafiche.Item((If(RecAnagraficaFatturazione.Consorzio, "")).Trim), FunzioniElementi.AnagraficaElementi)
                    Else
                        RecAnagraficaFornitore = objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, RecAnagraficaFatturazione.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                        If (If(RecAnagraficaFornitore.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & RecAnagraficaFatturazione.Consorzio)
                    End If
                End If
                '
                ' RECUPERO ANAGRAFICA VETTORE
                '
                If (If(RecTestata.Vettore, "")).Trim <> "" Then
                    If HashTableAnagrafiche.ContainsKey((If(RecTestata.Vettore, "")).Trim) Then
                        RecAnagraficaVettore = CType(HashTableAnagrafiche.Item((If(RecTestata.Vettore, "")).Trim), FunzioniElementi.AnagraficaElementi)
                    Else
                        RecAnagraficaVettore = objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, RecTestata.Vettore, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
                        If (If(RecAnagraficaVettore.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & RecTestata.Vettore)
                        HashTableAnagrafiche.Add((If(RecAnagraficaVettore.Codice, "")).Trim, RecAnagraficaVettore)
                    End If
                End If
                '
                ' CARICAMENTO PACKING LIST ASSOCIATA
                '
                RecTestataPL = objFunzioniPackingList.RecuperaPackingListDaChiaveDDT(DBDataRead, RecTestata.Chiave, TipoDDT.DDTVendita)
                If RecTestataPL.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingListDaChiaveDDT_" & RecTestata.Chiave)
                '
                ' CREAZIONE FISICA DEL FILE
                '
                strPercorsoProduzione = Utility.CreatePath(TypePath.WhitoutFileName, "GENERIC") & "DESADV_" & RecTestata.NumeroDDT & ".txt"
                objFile = New FileStream(strPercorsoProduzione, FileMode.Create, FileAccess.Write)
                ' Written with the Windows-1252 code page. Each WriteLine ends one segment with a
                ' line break after the "'" terminator.
                objScrittura = New StreamWriter(objFile, System.Text.Encoding.GetEncoding(1252))
                '---------------------------------------------------------
                ' TESTATA DELL'ORDINE DI VENDITA
                '---------------------------------------------------------
                ' UNH
                TotaleSegmentiEDI += 1
                ' The message reference is the DDT header key, and UNT repeats the same key, so
                ' both must use RecTestata.Chiave. Example output:
                ' UNH+1234+DESADV:D:96A:UN:INDICO'.
                strRiga = "UNH" & strPiuEdi
                strRiga = strRiga & RecTestata.Chiave & strPiuEdi
                strRiga = strRiga & "DESADV" & strDueEdi
                strRiga = strRiga & "D" & strDueEdi
                strRiga = strRiga & "96A" & strDueEdi
                strRiga = strRiga & "UN" & strDueEdi
                strRiga = strRiga & "INDICO" & strApiciEdi
                objScrittura.WriteLine(strRiga)
                ' BGM
                TotaleSegmentiEDI += 1
                ' BGM carries the DDT number as the document number, e.g. BGM+351+A123+9'.
                strRiga = "BGM" & strPiuEdi
                strRiga = strRiga & "351" & strPiuEdi
                strRiga = strRiga & RecTestata.NumeroDDT & strPiuEdi
                strRiga = strRiga & "9" & strApiciEdi
                objScrittura.WriteLine(strRiga)
                ' DTM DATA DI EMISSIONE 137
                TotaleSegmentiEDI += 1
                ' The issue date is the run date, not a stored date, so regenerating the file on
                ' another day changes this segment.
                strRiga = "DTM" & strPiuEdi
                strRiga = strRiga & "137" & strDueEdi
                strRiga = strRiga & Date.Now.ToString("yyyyMMdd") & strDueEdi
                strRiga = strRiga & "102" & strApiciEdi
                objScrittura.WriteLine(strRiga)
                ' DTM DATA DI SPEDIZIONE 11
                If RecTestata.DataOraSpedizione.Year > 1 Then
                    TotaleSegmentiEDI += 1
                    strRiga = "DTM" & strPiuEdi
                    strRiga = strRiga & "11" & strDueEdi
                    strRiga = strRiga & RecTestata.DataOraSpedizione.ToString("yyyyMMdd") & strDueEdi
                    strRiga = strRiga & "102" & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                ' DTM DATA DI CONSEGNA 2
                If Utility.IsDate(RecTestata.DataConsegna) Then
                    TotaleSegmentiEDI += 1
                    strRiga = "DTM" & strPiuEdi
                    strRiga = strRiga & "2" & strDueEdi
                    strRiga = strRiga & RecTestata.DataConsegna & strDueEdi
                    strRiga = strRiga & "102" & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                ' RFF NUMERO DDT AAS
                TotaleSegmentiEDI += 1
                ' RFF+AAS repeats the DDT number, followed by the DDT date as DTM+171 without
                ' conversion.
                strRiga = "RFF" & strPiuEdi
                strRiga = strRiga & "AAS" & strDueEdi
                strRiga = strRiga & RecTestata.NumeroDDT & strApiciEdi
                objScrittura.WriteLine(strRiga)
                ' DTM DATA DELLA FATTURA 171
                TotaleSegmentiEDI += 1
                strRiga = "DTM" & strPiuEdi
                strRiga = strRiga & "171" & strDueEdi
                strRiga = strRiga & RecTestata.DataDDT & strDueEdi
                strRiga = strRiga & "102" & strApiciEdi
                objScrittura.WriteLine(strRiga)
                '
                ' NOTE AL CLIENTE
                '
                If Not ArrayNoteDDT Is Nothing AndAlso ArrayNoteDDT.Count > 0 Then
                    For Each objNota As Nota In ArrayNoteDDT
                        If (If(objNota.pa, "")).Trim.ToString.StartsWith("*IAS*") AndAlso ((If(objNota.pa, "")).Trim.ToString.IndexOf("RIFERIMENTO VOSTRO ORDINE") <> -1) Then
                            ' The order number and date are read at fixed positions of the trimmed
                            ' note: 11 characters from index 34 and 8 characters from index 49. A
                            ' shorter note makes Substring throw and aborts the file.
                            Dim strCodiceOrdineCliente As String = (If(objNota.pa, "")).Trim.ToString.Substring(34, 11)
                            Dim strDataPerNota As String = (If(objNota.pa, "")).Trim.ToString.Substring(49, 8)
                            ' The day.month.year text is reordered with the current century
                            ' prefix, e.g. "25/03/24" gives "20" & "24" & "03" & "25" =
                            ' "20240325".
                            strDataPerNota = Date.Now.Year.ToString.Substring(0, 2) & (If(strDataPerNota, "")).Trim.Substring(6, 2) & (If(strDataPerNota, "")).Trim.Substring(3, 2) & (If(strDataPerNota, "")).Trim.Substring(0, 2)
                            ' RFF NUMERO DI REPARO ON
                            TotaleSegmentiEDI += 1
                            strRiga = "RFF" & strPiuEdi
                            strRiga = strRiga & "ON" & strDueEdi
                            strRiga = strRiga & Utility.ValidateString(strCodiceOrdineCliente, MatchType.Standard) & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                            ' DTM DATA DELLA FATTURA 171
                            TotaleSegmentiEDI += 1
                            strRiga = "DTM" & strPiuEdi
                            strRiga = strRiga & "171" & strDueEdi
                            strRiga = strRiga & strDataPerNota & strDueEdi
                            strRiga = strRiga & "102" & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                        End If
                    Next
                End If
                '
                ' NADSU - INVIO DEL MITTENTE
                '
                TotaleSegmentiEDI += 1
                ' The supplier NAD leaves the party-id and following element empty, e.g.
                ' NAD+SU+++Name+Street+City+Prov+Cap+IT'.
                strRiga = "NAD" & strPiuEdi
                strRiga = strRiga & "SU" & strPiuEdi
                strRiga = strRiga & strPiuEdi
                strRiga = strRiga & strPiuEdi
                strRiga = strRiga & Utility.ValidateString(ObjAzienda.Descrizione, MatchType.Standard) & strPiuEdi
                strRiga = strRiga & Utility.ValidateString(ObjAzienda.Indirizzo.Trim, MatchType.Standard) & strPiuEdi
                strRiga = strRiga & Utility.ValidateString(ObjAzienda.Citta, MatchType.Standard) & strPiuEdi
                strRiga = strRiga & Utility.ValidateString(ObjAzienda.Provincia, MatchType.Standard) & strPiuEdi
                strRiga = strRiga & ObjAzienda.Cap & strPiuEdi
                ' Nazione is converted to Double only to test for a positive code. The two-letter
                ' prefix is then looked up in an_nazioni.
                If CType(ObjAzienda.Nazione, Double) > 0 Then
                    strAppoggio = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                    Dim odbcComando = New Odbc.OdbcCommand(strAppoggio, DBDataRead)
                    odbcComando.Parameters.AddWithValue("CODICE", ObjAzienda.Nazione.ToString)
                    Dim objDataAdapter As New Odbc.OdbcDataAdapter(odbcComando)
                    Dim rwTabella As DataTable = New DataTable
                    objDataAdapter.Fill(rwTabella)
                    ' Every returned row's prefix is appended, so an unknown code leaves the
                    ' country element empty while the segment is still closed below.
                    For Each objTest As DataRow In rwTabella.Rows
                        strRiga = strRiga & objTest("PREFISSONAZIONE2").trim
                    Next
                End If
                strRiga = strRiga & strApiciEdi
                objScrittura.WriteLine(strRiga)
                ' PARTITA IVA
                If (If(ObjAzienda.PartitaIva, "")).Trim <> "" Then
                    TotaleSegmentiEDI += 1
                    strRiga = "RFF" & strPiuEdi
                    strRiga = strRiga & "VA" & strDueEdi
                    strRiga = strRiga & ObjAzienda.PartitaIva & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                '
                ' NADBY - DATI DEL CLIENTE
                '
                TotaleSegmentiEDI += 1
                strRiga = "NAD" & strPiuEdi
                strRiga = strRiga & "BY" & strPiuEdi
                ' GLN del cliente di fatturazione
                RecIndirizzo = RecAnagraficaFatturazione.Indirizzi(0)
                ' Without a positive address code and a non-blank GLN, the party-id element stays
                ' empty: NAD+BY+++Name+...'.
                If RecIndirizzo.Codice > 0 AndAlso (If(RecIndirizzo.CodiceGLN, "")).Trim <> "" Then
                    strRiga = strRiga & (If(RecIndirizzo.CodiceGLN, "")).Trim & strPiuEdi
                Else
                    strRiga = strRiga & strPiuEdi
                End If
                strRiga = strRiga & strPiuEdi
                ' Ragione Sociale
                strRiga = strRiga & Utility.ValidateString(RecAnagraficaFatturazione.RagioneSociale, MatchType.Standard) & strPiuEdi
                ' Indirizzo
                strRiga = strRiga & Utility.ValidateString((RecIndirizzo.Via & " " & RecIndirizzo.Civico).Trim, MatchType.Standard) & strPiuEdi
                ' Localita
                strRiga = strRiga & Utility.ValidateString(RecIndirizzo.Localita, MatchType.Standard) & strPiuEdi
                ' Provincia
                strRiga = strRiga & Utility.ValidateString(RecIndirizzo.Provincia, MatchType.Standard) & strPiuEdi
                ' Cap
                strRiga = strRiga & RecIndirizzo.CAP & strPiuEdi
                ' Nazione
                If RecIndirizzo.Nazione > 0 Then
                    strAppoggio = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                    Dim odbcComando = New Odbc.OdbcCommand(strAppoggio, DBDataRead)
                    odbcComando.Parameters.AddWithValue("CODICE", RecIndirizzo.Nazione.ToString)
                    Dim objDataAdapter As New Odbc.OdbcDataAdapter(odbcComando)
                    Dim rwTabella As DataTable = New DataTable
                    objDataAdapter.Fill(rwTabella)
                    For Each objTest As DataRow In rwTabella.Rows
                        strRiga = strRiga & objTest("PREFISSONAZIONE2").trim
                    Next
                End If
                strRiga = strRiga & strApiciEdi
                objScrittura.WriteLine(strRiga)
                '
                ' INSERIMENTO DELLA PARTITA IVA DEL CLIENTE
                '
                If (If(RecAnagraficaFatturazione.PartitaIVA, "")).Trim <> "" Then
                    TotaleSegmentiEDI += 1
                    strRiga = "RFF" & strPiuEdi
                    strRiga = strRiga & "VA" & strDueEdi
                    strRiga = strRiga & RecAnagraficaFatturazione.PartitaIVA & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                '
                ' NADCA - CORRIERE CHE MI DEVE TRASPORTARE LA MERCE
                '
                If (If(RecTestata.Vettore, "")).Trim <> "" Then
                    TotaleSegmentiEDI += 1
                    strRiga = "NAD" & strPiuEdi
                    strRiga = strRiga & "CA" & strPiuEdi
                    strRiga = strRiga & strPiuEdi
                    strRiga = strRiga & strPiuEdi
                    strRiga = strRiga & Utility.ValidateString(RecAnagraficaVettore.RagioneSociale.Trim, MatchType.Standard) & strPiuEdi
                    ' Without any carrier address, the segment ends right after the name, e.g.
                    ' NAD+CA+++Carrier+'.
                    If RecAnagraficaVettore.Indirizzi.Count > 0 Then
                        RecIndirizzo = RecAnagraficaVettore.Indirizzi(0)
                        strRiga = strRiga & Utility.ValidateString((RecIndirizzo.Via & " " & RecIndirizzo.Civico).Trim, MatchType.Standard) & strPiuEdi
                        strRiga = strRiga & Utility.ValidateString(RecIndirizzo.Localita, MatchType.Standard) & strPiuEdi
                        strRiga = strRiga & Utility.ValidateString(RecIndirizzo.Provincia, MatchType.Standard) & strPiuEdi
                        strRiga = strRiga & RecIndirizzo.CAP & strPiuEdi
                        If RecIndirizzo.Nazione > 0 Then
                            strAppoggio = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                            Dim odbcComando = New Odbc.OdbcCommand(strAppoggio, DBDataRead)
                            odbcComando.Parameters.AddWithValue("CODICE", RecIndirizzo.Nazione.ToString)
                            Dim objDataAdapter As New Odbc.OdbcDataAdapter(odbcComando)
                            Dim rwTabella As DataTable = New DataTable
                            objDataAdapter.Fill(rwTabella)
                            For Each objTest As DataRow In rwTabella.Rows
                                strRiga = strRiga & objTest("PREFISSONAZIONE2").trim
                            Next
                        End If
                    End If
                    strRiga = strRiga & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                '
                ' DESTINAZIONE DELLA MERCE
                '
                If RecTestata.IndirizzoAlternativo <> "" Then
                    RecIndirizzo = objFunzioniElementi.PrelevaAnagraficaIndirizzo(DBDataRead, RecTestata.IndirizzoAlternativo)
                Else
                    RecIndirizzo = RecAnagraficaIntestatario.Indirizzi(0)
                End If
                ' No NAD+DP segment, and no count, when the chosen address has no positive code.
                If RecIndirizzo.Codice > 0 Then
                    TotaleSegmentiEDI += 1
                    strRiga = "NAD" & strPiuEdi
                    strRiga = strRiga & "DP" & strPiuEdi
                    ' Gln Cliente DEL IL DESTINATAIRO
                    If RecIndirizzo.Codice > 0 AndAlso (If(RecIndirizzo.CodiceGLN, "")).Trim <> "" Then
                        ' The GLN becomes the first component of a composite, e.g.
                        ' NAD+DP+8001234567890::9++Name+Street+City+Prov+Cap+IT'. With no GLN it
                        ' starts NAD+DP+::9++.
                        strRiga = strRiga & (If(RecIndirizzo.CodiceGLN, "")).Trim & strDueEdi
                    Else
                        strRiga = strRiga & strDueEdi
                    End If
                    strRiga = strRiga & strDueEdi
                    strRiga = strRiga & "9" & strPiuEdi & strPiuEdi
                    ' Nome del cliente
                    strRiga = strRiga & Utility.ValidateString((If(RecIndirizzo.Descrizione, "")).Trim, MatchType.Standard) & strPiuEdi
                    ' Indirizzo
                    If RecIndirizzo.Codice > 0 Then
                        strRiga = strRiga & Utility.ValidateString((If(RecIndirizzo.Via, "")).Trim, MatchType.Standard) & strPiuEdi
                    Else
                        strRiga = strRiga & strPiuEdi
                    End If
                    ' Localita
                    If RecIndirizzo.Codice > 0 Then
                        strRiga = strRiga & Utility.ValidateString((If(RecIndirizzo.Localita, "")).Trim, MatchType.Standard) & strPiuEdi
                    Else
                        strRiga = strRiga & strPiuEdi
                    End If
                    ' Provincia
                    If RecIndirizzo.Codice > 0 Then
                        strRiga = strRiga & Utility.ValidateString((If(RecIndirizzo.Provincia, "")).Trim, MatchType.Standard) & strPiuEdi
                    Else
                        strRiga = strRiga & strPiuEdi
                    End If
                    ' Cap
                    If RecIndirizzo.Codice > 0 Then
                        strRiga = strRiga & (If(RecIndirizzo.CAP, "")).Trim & strPiuEdi
                    Else
                        strRiga = strRiga & strPiuEdi
                    End If
                    ' Nazione
                    If RecIndirizzo.Codice > 0 AndAlso RecIndirizzo.Nazione > 0 Then
                        strAppoggio = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                        Dim odbcComando = New Odbc.OdbcCommand(strAppoggio, DBDataRead)
                        odbcComando.Parameters.AddWithValue("CODICE", RecIndirizzo.Nazione.ToString)
                        Dim objDataAdapter As New Odbc.OdbcDataAdapter(odbcComando)
                        Dim rwTabella As DataTable = New DataTable
                        objDataAdapter.Fill(rwTabella)
                        For Each objTest As DataRow In rwTabella.Rows
                            strRiga = strRiga & objTest("PREFISSONAZIONE2").trim
                        Next
                    End If
                    strRiga = strRiga & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                '
                ' AVVIO DALLA DENTAZIONE SUCCESSIVA
                '
                Dim indiceRigaProdotto As Integer = 0
                Dim indiceRigaDDT As Integer = 0
                indiceRigaDDT += 1
                ' CPS DELLA SPEDIZIONE
                TotaleSegmentiEDI += 1
                strRiga = "CPS" & strPiuEdi
                strRiga = strRiga & indiceRigaDDT & strApiciEdi
                objScrittura.WriteLine(strRiga)
                ' PAC
                TotaleSegmentiEDI += 1
                strRiga = "PAC" & strPiuEdi
                strRiga = strRiga & strPiuEdi
                strRiga = strRiga & "50" & strPiuEdi
                ' strCodificaGS1 is still empty here, having been reset at the start and set only
                ' inside the pallet loop, so this writes PAC++50+::9'.
                strRiga = strRiga & strCodificaGS1 & strDueEdi
                strRiga = strRiga & strDueEdi
                strRiga = strRiga & "9" & strApiciEdi
                objScrittura.WriteLine(strRiga)
                Dim CodiceProdotto As String = ""
                Dim CodiceProdottoImb As String = ""
                Dim CodiceProdottoCollo As String = ""
                Dim objListColliPallet As SortedList = Nothing
                Dim objListProdottiRiga As ArrayList = Nothing
                Dim RigaRecProdottiCollo As FunzioniPackingList.RigaPackingList
                ' RECUPERO LE TESTATE DELLE ETICHETTE AFFINCHE' NON MI TROVO LE ETICHETTE
                Dim objListEtichetteTestata As SortedList = objFunzioniPackingList.RecuperaHashPalletColliRighePackingList(DBDataRead, RecTestataPL.Chiave)
                If Not objListEtichetteTestata Is Nothing AndAlso objListEtichetteTestata.Count > 0 Then
                    For Each objItem As DictionaryEntry In objListEtichetteTestata
                        ' TABELLA BANCALI
                        objListColliPallet = CType(objItem.Value, SortedList)
                        ' The pallet type is taken from the first row of the pallet's first
                        ' parcel, then resolved through the product cache.
                        CodiceProdottoImb = objListColliPallet.Values(0)(0).TipoPallet
                        If HashTableProdotti.ContainsKey((If(CodiceProdottoImb, "")).Trim) Then
                            RecProdottoImballo = CType(HashTableProdotti.Item((If(CodiceProdottoImb, "")).Trim), FunzioniProdotti.Prodotto)
                        Else
                            RecProdottoImballo = objFunzioniProdotti.PrelevaProdotto(DBDataRead, (If(CodiceProdottoImb, "")).Trim)
                            If (If(RecProdottoImballo.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (If(CodiceProdottoImb, "")).Trim)
                            HashTableProdotti.Add((If(RecProdottoImballo.Codice, "")).Trim, RecProdottoImballo)
                        End If
                        ' The GS1 packaging code comes from an_prod_pimb by product code. A blank
                        ' result aborts, because the PAC segments need it.
                        If HashCodificheProdotto.ContainsKey((If(RecProdottoImballo.Codice, "")).Trim) Then
                            strCodificaGS1 = HashCodificheProdotto.Item((If(RecProdottoImballo.Codice, "")).Trim)
                        Else
                            strCodificaGS1 = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", (If(RecProdottoImballo.Codice, "")).Trim, "CODEPRODOTTO", "CODEGS1", True)
                            If (If(strCodificaGS1, "")).Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & (If(RecProdottoImballo.Codice, "")).Trim)
                            HashCodificheProdotto.Add((If(RecProdottoImballo.Codice, "")).Trim, strCodificaGS1)
                        End If
                        indiceRigaDDT += 1
                        ' RIPETE n volte i seguenti segmenti
                        TotaleSegmentiEDI += 1
                        ' Each pallet gets the next CPS number with parent 1, e.g. CPS+2+1'.
                        strRiga = "CPS" & strPiuEdi
                        strRiga = strRiga & indiceRigaDDT & strPiuEdi
                        strRiga = strRiga & "1"
                        strRiga = strRiga & strApiciEdi
                        objScrittura.WriteLine(strRiga)
                        ' PAC
                        TotaleSegmentiEDI += 1
                        strRiga = "PAC" & strPiuEdi
                        strRiga = strRiga & "1" & strPiuEdi
                        strRiga = strRiga & strPiuEdi
                        strRiga = strRiga & strCodificaGS1 & strDueEdi
                        strRiga = strRiga & strDueEdi
                        strRiga = strRiga & "9" & strApiciEdi
                        objScrittura.WriteLine(strRiga)
                        ' Produccode Code Indication
                        TotaleSegmentiEDI += 1
                        strRiga = "PCI" & strPiuEdi
                        strRiga = strRiga & "33E" & strApiciEdi
                        objScrittura.WriteLine(strRiga)
                        ' GIN
                        TotaleSegmentiEDI += 1
                        strRiga = "GIN" & strPiuEdi
                        strRiga = strRiga & "BJ" & strPiuEdi
                        ' The SSCC serial is the integer after the first "-" of the pallet key,
                        ' e.g. a key ending "-3" gives 3. The literal "(00)" is removed from the
                        ' built code.
                        strRiga = strRiga & objFunzioniEtichette.CostruisciSSCC(RecTestataPL.Numero, CType(objItem.Key.ToString.Split("-")(1), Integer), FunzioniEtichette.TipoSSCC.Pallet).Replace("(00)", "")
                        strRiga = strRiga & strApiciEdi
                        objScrittura.WriteLine(strRiga)
                        ' Tengo memoria del numero nel quale sono arrivato come seriale
                        Dim intIndiceInterno As Integer = indiceRigaDDT
                        ' INDO DENTRO LE RIGHE NELLE QUALI CI SONO I COLLI CHE STANNO SUL PALLET
                        For Each objColloImbPallet As DictionaryEntry In CType(objItem.Value, SortedList)
                            ' RECUPERO IL COLLO
                            objListProdottiRiga = CType(objColloImbPallet.Value, ArrayList)
                            ' The parcel's packaging component comes from its first row and is
                            ' resolved to a GS1 code exactly like the pallet type.
                            CodiceProdottoImb = CType(objListProdottiRiga.Item(0), FunzioniPackingList.RigaPackingList).ComponenteImballo
                            If HashTableProdotti.ContainsKey((If(CodiceProdottoImb, "")).Trim) Then
                                RecProdottoImballo = CType(HashTableProdotti.Item((If(CodiceProdottoImb, "")).Trim), FunzioniProdotti.Prodotto)
                            Else
                                RecProdottoImballo = objFunzioniProdotti.PrelevaProdotto(DBDataRead, (If(CodiceProdottoImb, "")).Trim)
                                If (If(RecProdottoImballo.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (If(CodiceProdottoImb, "")).Trim)
                                HashTableProdotti.Add((If(RecProdottoImballo.Codice, "")).Trim, RecProdottoImballo)
                            End If
                            If HashCodificheProdotto.ContainsKey((If(RecProdottoImballo.Codice, "")).Trim) Then
                                strCodificaGS1 = HashCodificheProdotto.Item((If(RecProdottoImballo.Codice, "")).Trim)
                            Else
                                strCodificaGS1 = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", (If(RecProdottoImballo.Codice, "")).Trim, "CODEPRODOTTO", "CODEGS1", True)
                                If (If(strCodificaGS1, "")).Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & (If(RecProdottoImballo.Codice, "")).Trim)
                                HashCodificheProdotto.Add((If(RecProdottoImballo.Codice, "")).Trim, strCodificaGS1)
                            End If
                            indiceRigaDDT += 1
                            ' RIPETE n volte i seguenti segmenti
                            TotaleSegmentiEDI += 1
                            ' Parcels take consecutive numbers under their pallet. With two
                            ' pallets of two parcels each: CPS+2+1', CPS+3+2', CPS+4+2', CPS+5+1',
                            ' CPS+6+5', CPS+7+5'.
                            strRiga = "CPS" & strPiuEdi
                            strRiga = strRiga & indiceRigaDDT & strPiuEdi
                            strRiga = strRiga & intIndiceInterno
                            strRiga = strRiga & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                            ' PAC
                            TotaleSegmentiEDI += 1
                            ' Unlike the pallet PAC, this one has no trailing qualifier:
                            ' PAC+1++GS1CODE'.
                            strRiga = "PAC" & strPiuEdi
                            strRiga = strRiga & "1" & strPiuEdi
                            strRiga = strRiga & strPiuEdi
                            strRiga = strRiga & strCodificaGS1 & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                            ' Produccode Code Indication
                            TotaleSegmentiEDI += 1
                            strRiga = "PCI" & strPiuEdi
                            strRiga = strRiga & "33E" & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                            ' GIN
                            TotaleSegmentiEDI += 1
                            strRiga = "GIN" & strPiuEdi
                            strRiga = strRiga & "BJ" & strPiuEdi
                            ' The parcel SSCC is built from the packing-list number and the
                            ' integer after the first "-" of the parcel key, using the parcel SSCC
                            ' type.
                            strRiga = strRiga & objFunzioniEtichette.CostruisciSSCC(RecTestataPL.Numero, CType(objColloImbPallet.Key.ToString.Split("-")(1), Integer), FunzioniEtichette.TipoSSCC.Colli).Replace("(00)", "")
                            strRiga = strRiga & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                            ' RECUPERO IL CODICE PRODOTTO
                            CodiceProdotto = CType(objListProdottiRiga.Item(0), FunzioniPackingList.RigaPackingList).CodiceProdotto
                            If HashTableProdotti.ContainsKey((If(CodiceProdotto, "")).Trim) Then
                                RecProdotto = CType(HashTableProdotti.Item((If(CodiceProdotto, "")).Trim), FunzioniProdotti.Prodotto)
                            Else
                                RecProdotto = objFunzioniProdotti.PrelevaProdotto(DBDataRead, (If(CodiceProdotto, "")).Trim)
                                If (If(RecProdotto.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (If(CodiceProdotto, "")).Trim)
                                HashTableProdotti.Add((If(RecProdotto.Codice, "")).Trim, RecProdotto)
                            End If
                            ' Shared line counter: the parcel LIN and each product LIN below take
                            ' consecutive numbers.
                            indiceRigaProdotto += 1
                            ' LIN
                            TotaleSegmentiEDI += 1
                            strRiga = "LIN" & strPiuEdi
                            strRiga = strRiga & indiceRigaProdotto & strPiuEdi
                            strRiga = strRiga & strPiuEdi
                            ' The EAN is the trimmed product code followed by whatever
                            ' CalcolaEan13_checkDigit returns for it, qualified as EN.
                            strRiga = strRiga & (If(RecProdotto.Codice, "")).Trim & objFunzioniProdotti.CalcolaEan13_checkDigit((If(RecProdotto.Codice, "")).Trim) & strDueEdi      ' Inserire il codice prodotto
                            strRiga = strRiga & "EN" & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                            ' IMD
                            TotaleSegmentiEDI += 1
                            strRiga = "IMD" & strPiuEdi
                            strRiga = strRiga & strPiuEdi
                            strRiga = strRiga & "GEN" & strPiuEdi
                            strRiga = strRiga & "TU" & strDueEdi
                            strRiga = strRiga & strDueEdi
                            strRiga = strRiga & "9"
                            strRiga = strRiga & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                            ' Quantita Consegnto dal Fornitore 12
                            TotaleSegmentiEDI += 1
                            ' One parcel is declared per CPS, so QTY+12 is fixed at 1 piece.
                            strRiga = "QTY" & strPiuEdi
                            strRiga = strRiga & "12" & strDueEdi
                            strRiga = strRiga & "1" & strDueEdi
                            strRiga = strRiga & "PCE" & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                            ' Quantita Consegnto dal Fornitore 59
                            TotaleSegmentiEDI += 1
                            strRiga = "QTY" & strPiuEdi
                            strRiga = strRiga & "59" & strDueEdi
                            ' QTY+59 sums QuantitaAssociata over all rows of the parcel, then
                            ' truncates. Example: rows 2.5 and 3.75 give 6.25, written as 6.
                            Dim decQuantitaConsegnata As Decimal = 0
                            For Each objColloAppo As FunzioniPackingList.RigaPackingList In CType(objColloImbPallet.Value, ArrayList)
                                decQuantitaConsegnata += objColloAppo.QuantitaAssociata
                            Next
                            strRiga = strRiga & Math.Truncate(decQuantitaConsegnata) & strDueEdi
                            strRiga = strRiga & "PCE" & strApiciEdi
                            objScrittura.WriteLine(strRiga)
                            ' CONSEGNARE MERCE AD ALTRO INDIRIZZO VANNO MESSI I SEGUENTI TAG
                            If CType(objListProdottiRiga.Item(0), FunzioniPackingList.RigaPackingList).CodIndiCons > 0 Then
                                RecIndirizzo = objFunzioniElementi.PrelevaAnagraficaIndirizzo(DBDataRead, CType(objListProdottiRiga.Item(0), FunzioniPackingList.RigaPackingList).CodIndiCons)
                            Else
                                RecIndirizzo = Nothing
                            End If
                            ' LOC+7 is written only for an address with a positive code whose Nota
                            ' does not begin with "0001".
                            If RecIndirizzo.Codice > 0 AndAlso Not (If(RecIndirizzo.Nota, "")).Trim.StartsWith("0001") Then
                                ' LOC 7
                                TotaleSegmentiEDI += 1
                                strRiga = "LOC" & strPiuEdi
                                strRiga = strRiga & "7" & strPiuEdi
                                ' CODICE GLN COMPOSTI DA 13 CARATTERI
                                If (If(RecIndirizzo.CodiceNegozio, "")).Trim <> "" Then
                                    ' With a store code, the location reads LOC+7+CODE::89:Text'.
                                    ' Without one, the composite is left as LOC+7+:::Text'.
                                    strRiga = strRiga & (If(RecIndirizzo.CodiceNegozio, "")).Trim & strDueEdi
                                    strRiga = strRiga & strDueEdi
                                    strRiga = strRiga & "89" & strDueEdi
                                Else
                                    strRiga = strRiga & strDueEdi
                                    strRiga = strRiga & strDueEdi
                                    strRiga = strRiga & strDueEdi
                                End If
                                ' The location text joins description, street, number and
                                ' locality, then is cut to 70 characters.
                                Dim strIndirizzoPunto As String = Utility.ValidateString(RecIndirizzo.Descrizione & " " & (RecIndirizzo.Via & " " & RecIndirizzo.Civico & " " & RecIndirizzo.Localita).Trim, MatchType.Standard)
                                If (If(strIndirizzoPunto, "")).Trim.Length > 70 Then strIndirizzoPunto = (If(strIndirizzoPunto, "")).Trim.Substring(0, 70)
                                strRiga = strRiga & strIndirizzoPunto
                                strRiga = strRiga & strApiciEdi
                                objScrittura.WriteLine(strRiga)
                            End If
                            '
                            ' INDO DENTRO AI PRODOTTI
                            '
                            For Each objProdottoRiga As FunzioniPackingList.RigaPackingList In CType(objColloImbPallet.Value, ArrayList)
                                CodiceProdotto = objProdottoRiga.CodiceProdotto
                                If HashTableProdotti.ContainsKey((If(CodiceProdotto, "")).Trim) Then
                                    RecProdotto = CType(HashTableProdotti.Item((If(CodiceProdotto, "")).Trim), FunzioniProdotti.Prodotto)
                                Else
                                    RecProdotto = objFunzioniProdotti.PrelevaProdotto(DBDataRead, (If(CodiceProdotto, "")).Trim)
                                    If (If(RecProdotto.Codice, "")).Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (If(CodiceProdotto, "")).Trim)
                                    HashTableProdotti.Add((If(RecProdotto.Codice, "")).Trim, RecProdotto)
                                End If
                                indiceRigaProdotto += 1
                                ' LIN
                                TotaleSegmentiEDI += 1
                                strRiga = "LIN" & strPiuEdi
                                strRiga = strRiga & indiceRigaProdotto & strPiuEdi
                                strRiga = strRiga & strPiuEdi
                                strRiga = strRiga & (If(RecProdotto.Codice, "")).Trim & objFunzioniProdotti.CalcolaEan13_checkDigit((If(RecProdotto.Codice, "")).Trim) & strDueEdi      ' Inserire il codice prodotto
                                strRiga = strRiga & "EN" & strApiciEdi
                                objScrittura.WriteLine(strRiga)
                                ' IMD
                                TotaleSegmentiEDI += 1
                                strRiga = "IMD" & strPiuEdi
                                ' Builds IMD+F+GEN+CU::9:Description', with the product
                                ' description as the last component.
                                strRiga = strRiga & "F" & strPiuEdi
                                strRiga = strRiga & "GEN" & strPiuEdi
                                strRiga = strRiga & "CU" & strDueEdi
                                strRiga = strRiga & strDueEdi
                                strRiga = strRiga & "9" & strDueEdi
                                ' "+" and ":" are prefixed with "?" before ValidateString runs,
                                ' e.g. "A+B" becomes "A?+B".
                                Dim strVarProdiotto As String = Utility.ValidateString((If(objProdottoRiga.DescrizioneProdotto, "")).Trim.Replace("+", "?+").Replace(":", "?:"), MatchType.Standard)
                                If strVarProdiotto.ToString.Length > 70 Then strVarProdiotto = strVarProdiotto.Substring(0, 70)
                                ' After the 70-character cut, a trailing "?" left from a split
                                ' escape pair is removed, so the release character does not
                                ' swallow the closing "'".
                                If (If(strVarProdiotto, "")).Trim.EndsWith("?") Then strVarProdiotto = (If(strVarProdiotto, "")).Trim.TrimEnd("?")
                                strRiga = strRiga & strVarProdiotto
                                strRiga = strRiga & strApiciEdi
                                objScrittura.WriteLine(strRiga)
                                ' Quantita Consegnto dal Fornitore 12
                                TotaleSegmentiEDI += 1
                                strRiga = "QTY" & strPiuEdi
                                strRiga = strRiga & "12" & strDueEdi
                                ' The row quantity is written as stored, followed by the unit of
                                ' measure's EDI code.
                                strRiga = strRiga & objProdottoRiga.QuantitaAssociata & strDueEdi
                                ' UnitaMisura per Ean
                                If Not HashUnitaMisura.ContainsKey((If(RecProdotto.UnitaMisura, "")).Trim) Then
                                    recUnitaMisura = objFunzioniAnagrafiche.RecuperaUnitaMisura(DBDataRead, (If(RecProdotto.UnitaMisura, "")).Trim)
                                    If (If(recUnitaMisura.Codice, "")).Trim = "" Then Throw New Exception("er_RecuperaUnitaMisura_" & RecProdotto.UnitaMisura)
                                    HashUnitaMisura.Add((If(recUnitaMisura.Codice, "")).Trim, recUnitaMisura)
                                Else
                                    recUnitaMisura = CType(HashUnitaMisura.Item((If(RecProdotto.UnitaMisura, "")).Trim), FunzioniAnagrafiche.UnitaMisura)
                                End If
                                strRiga = strRiga & recUnitaMisura.CodiceEdi & strApiciEdi
                                objScrittura.WriteLine(strRiga)
                                ' DTM
                                TotaleSegmentiEDI += 1
                                ' The DTM+36 date is the run date, not a value read from the
                                ' product or row.
                                strRiga = "DTM" & strPiuEdi
                                strRiga = strRiga & "36" & strDueEdi
                                strRiga = strRiga & Date.Now.ToString("yyyyMMdd") & strDueEdi
                                strRiga = strRiga & "102" & strApiciEdi
                                objScrittura.WriteLine(strRiga)
                                ' PCI
                                TotaleSegmentiEDI += 1
                                strRiga = "PCI" & strPiuEdi
                                strRiga = strRiga & "36E" & strApiciEdi
                                objScrittura.WriteLine(strRiga)
                                ' GIN
                                TotaleSegmentiEDI += 1
                                ' GIN+BX also carries the run date in yyyyMMdd form.
                                strRiga = "GIN" & strPiuEdi
                                strRiga = strRiga & "BX" & strPiuEdi
                                strRiga = strRiga & Date.Now.ToString("yyyyMMdd") & strApiciEdi
                                objScrittura.WriteLine(strRiga)
                            Next
                        Next
                    Next
                End If

                '----------------------------------------
                ' PESO LORDO
                '----------------------------------------
                If RecTestata.PesoLordo <> 0 Then
                    TotaleSegmentiEDI += 1
                    strRiga = "CNT" & strPiuEdi
                    strRiga = strRiga & "7" & strDueEdi
                    strRiga = strRiga & RecTestata.PesoLordo & strDueEdi
                    strRiga = strRiga & "KGM" & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                '----------------------------------------
                ' PESO NETTO
                '----------------------------------------
                If RecTestata.PesoNetto <> 0 Then
                    TotaleSegmentiEDI += 1
                    strRiga = "CNT" & strPiuEdi
                    strRiga = strRiga & "29" & strDueEdi
                    strRiga = strRiga & RecTestata.PesoNetto & strDueEdi
                    strRiga = strRiga & "KGM" & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                '----------------------------------------
                ' COLLI CONSEGNATI - PACKING CARTONS
                '----------------------------------------
                If RecTestata.ColliSfusi <> 0 Then
                    TotaleSegmentiEDI += 1
                    strRiga = "CNT" & strPiuEdi
                    strRiga = strRiga & "11" & strDueEdi
                    strRiga = strRiga & RecTestata.ColliSfusi & strDueEdi
                    strRiga = strRiga & "PCE" & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                '----------------------------------------
                'TOT PALLET - PALLET
                '----------------------------------------
                If RecTestata.Pallet <> 0 Then
                    TotaleSegmentiEDI += 1
                    strRiga = "CNT" & strPiuEdi
                    strRiga = strRiga & "33" & strDueEdi
                    strRiga = strRiga & RecTestata.Pallet & strDueEdi
                    strRiga = strRiga & "PCE" & strApiciEdi
                    objScrittura.WriteLine(strRiga)
                End If
                ' UNT
                TotaleSegmentiEDI += 1
                strRiga = "UNT" & strPiuEdi
                strRiga = strRiga & TotaleSegmentiEDI & strPiuEdi
                strRiga = strRiga & RecTestata.Chiave & strApiciEdi
                objScrittura.WriteLine(strRiga)
                ' The writer and stream are closed before saving, so SalvaFile reads a complete,
                ' flushed file.
                objScrittura.Close()
                objFile.Close()
                ' Stores the local file in the archive under the same DESADV name, with today's
                ' date as an integer yyyyMMdd. A result of zero or less aborts.
                intUltimoDocumento = objFunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "DESADV_" & RecTestata.NumeroDDT & ".txt", strPercorsoProduzione, 0, "", "DFLU", RecTestata.NumeroDDT, "", "", Me.Login.Utente, 0, "txt", CInt(Date.Now.ToString("yyyyMMdd")), TipoPercorso.PWArchivio)
                If intUltimoDocumento <= 0 Then Throw New Exception("er_SalvaFile")
                ' Links the archived document to the DDT key and the flow code under the
                ' "ddtvendita" type. A False result aborts.
                If objFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, RecTestata.Chiave, intUltimoDocumento, ObjAnagraficaFlusso.Codice, "ddtvendita") = False Then Throw New Exception("er_InserisciDocFlussoEDI_" & intUltimoDocumento)
                ' The local copy is removed only after both saving and linking have succeeded. Any
                ' earlier failure leaves the file on disk.
                System.IO.File.Delete(strPercorsoProduzione)
            End If
            ' Also reached when KDoc did not qualify, so an empty return does not prove that a
            ' file was produced.
            Return ""
        Catch ex As Exception
            ' Every error is logged with the current user before its message is returned.
            Call Utility.LogRecord(ex, Me.Login.Utente)
            If (If(ex.Message, "")).Trim <> "" Then
                Return ex.Message
            Else
                Return "errore generico"
            End If
        Finally
            ' Closes the file stream when an exception interrupts writing. Closing an
            ' already-closed FileStream is harmless.
            If objFile IsNot Nothing Then objFile.Close()
        End Try
    End Function
End Class
