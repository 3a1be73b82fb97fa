' Builds an EANCOM DESADV (despatch advice) file for one sales delivery note, saves it in the
' document archive and links it to an EDI flow. GeneraFile_EANCOM_DdtVen first loads several
' things through the Funzioni* helpers: the note header, its notes, the parties and the packing
' list. It then writes one EDIFACT segment per line to a file in the download directory, in this
' order: header segments, NAD parties, a CPS hierarchy of consignment, pallets and packages with
' LIN item groups, CNT totals and a closing UNT. A running counter tallies every segment so that
' UNT can report it, and per-call hashtables cache products, GS1 packaging codes and units across
' the loops. Only after the writer is closed is the file passed to SalvaFile and
' InserisciDocFlussoEDI and then deleted. Any exception is logged and its message returned; an
' empty string means success.
Imports Siberix.ReportWriter
Imports System.IO
Imports System.Text

Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class ReportFileEDI

    ''' <summary>
    ''' Genera file EDI formato EANCOM per DDT di vendita
    ''' </summary>
    Public Function GeneraFile_EANCOM_DdtVen(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String
        '
        'Ritorna una stringa vuota (conversione terminate con successo), oppure con il messaggio di errore
        '
        Dim StreamFileEDI As FileStream = Nothing
        ' Everything runs inside one Try, so any failure is logged in Catch and returned as the
        ' function's result instead of propagating. This covers a non-numeric KDoc, missing master
        ' data and out-of-range substrings alike. Finally closes the file stream on every path.
        Try
            ' Helper objects are created per call with the current Login. Every lookup below reads
            ' through DBDataRead; only the final archiving step uses DBData and DBArchivio with
            ' their transactions.
            Dim myUtility As New FunzioniAnagrafiche(Me.Login)
            Dim myWs As New FunzioniPegasoWeb(Me.Login)
            Dim myDdt As New FunzioniDDTVendita(Me.Login)
            Dim myEl As New FunzioniElementi(Me.Login)
            Dim myDocumenti As New FunzioniDocumentale(Me.Login)
            Dim mySdo As New FunzioniOrdiniVendita(Me.Login)
            Dim myProdotto As New FunzioniProdotti(Me.Login)
            Dim myPackingList As New FunzioniPackingList(Me.Login)
            Dim myEtichette As New FunzioniEtichette(Me.Login)

            ' EDIFACT default syntax characters: '+' separates data elements, ':' separates
            ' components inside an element, and the apostrophe ends a segment. Free text placed in
            ' a segment must not carry these unescaped, which is why the product description later
            ' prefixes '+' and ':' with the '?' release character.
            Dim Separatore As String = "+"
            Dim SeparatoreComponenti As String = ":"
            Dim Fine As String = "'"
            ' RigaEDI is rebuilt from scratch for each segment: the tag is assigned first,
            ' elements are appended, and WriteLine puts each segment on its own line of the file.
            Dim RigaEDI As String = ""
            Dim StrucampiEDI As String = ""
            ' Archive document number returned by SalvaFile; zero or less after saving is treated
            ' as failure.
            Dim NumeroDocumento As Integer = 0

            Dim StrTestataDdt As New FunzioniDDTVendita.TestataDDTVendita
            Dim StrRigaDdt As New FunzioniDDTVendita.RigaDDT
            Dim myIntestatario As New FunzioniElementi.AnagraficaElementi
            Dim myClienteFatturazione As New FunzioniElementi.AnagraficaElementi
            Dim myPartner As New FunzioniElementi.AnagraficaElementi
            Dim myConsorzio As New FunzioniElementi.AnagraficaElementi
            Dim myNazione As New FunzioniAnagrafiche.Nazione
            Dim StrAnagrafica As New FunzioniElementi.AnagraficaIndirizzo
            Dim StrProdotto As New FunzioniProdotti.Prodotto
            Dim myProdottoComponente As New FunzioniProdotti.Prodotto
            Dim myProdotto1 As New FunzioniProdotti.Prodotto
            Dim myProdottoNormalizzato As New FunzioniProdotti.Prodotto
            Dim myRefProdotto As New FunzioniProdotti.ReferenzaProdotto
            Dim CodiceBarreSuColloProdotto As String = ""
            Dim StrUnitaMisura As New FunzioniAnagrafiche.UnitaMisura
            ' Header notes come back as an ArrayList of FunzioniCommenti.Nota; Nothing or an empty
            ' list simply writes no order reference.
            Dim myNoteTestata As ArrayList = Nothing
            Dim myNoteRighe As ArrayList = Nothing
            Dim StrPackingList As New FunzioniPackingList.TestataPackingList
            Dim PathFileEDI As String = ""
            Dim StreamFileEDIScrittura As StreamWriter = Nothing
            ' query, myComm, dataAdapter, myDataTable and rowTable are reused by each country
            ' lookup and are overwritten on every use.
            Dim query As String = ""
            Dim myComm As Odbc.OdbcCommand = Nothing
            Dim dataAdapter As Odbc.OdbcDataAdapter = Nothing
            Dim myDataTable As DataTable = Nothing
            Dim rowTable As IEnumerator(Of DataRow) = Nothing
            ' These caches are keyed by trimmed code, so parties, products, GS1 packaging codes
            ' and units are read from the database once per call even though the pallet and
            ' package loops hit the same codes repeatedly. They live only for this call.
            Dim myHashTableElementi As New Hashtable() 'codice elemento
            Dim myHashTableProdotti As New Hashtable() 'Codice prodotto
            Dim myHashTableGS1 As New Hashtable() ' prodotto - gs1
            Dim myHashTableUnitaMisure As New Hashtable() 'codice unita di misura
            ' NumeroRighe counts every segment from UNH to UNT inclusive, and UNT reports its
            ' final value. Each written segment must add one to it. The UNH block adds two, which
            ' also covers the BGM that follows without its own increment. A segment added without
            ' an increment makes the declared count disagree with the file.
            Dim NumeroRighe As Integer = 0
            ' Holds the CPS number of the pallet being written, so that each of its packages can
            ' name it as parent.
            Dim NumeroSegmento1 As Integer = 0


            'Identificativo DDT 12 char
            If If(KDoc, "").Trim <> "" AndAlso If(KDoc, "").Trim <> "null" AndAlso Integer.Parse(If(KDoc, "").Trim) > 0 Then

                'esegue conversione testata e righe
                NumeroRighe = 0
                ' Reaching this point means KDoc was non-blank, was not the text 'null' and parsed
                ' to a positive integer. A non-numeric KDoc makes Integer.Parse throw, which Catch
                ' turns into the returned message. A blank or non-positive KDoc skips all work,
                ' and the function returns the empty success value.
                CodiceBarreSuColloProdotto = ""

                ' The header must exist; a Chiave of zero or less means the note was not found,
                ' and the export stops with an error code carrying KDoc.
                StrTestataDdt = myDdt.RecuperaTestataDDTVendita(DBDataRead, KDoc)
                If StrTestataDdt.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDdtVendita_" & KDoc)

                ' All header notes are read in Html mode; they are scanned later for the
                ' customer's order reference.
                myNoteTestata = myDdt.RecuperaNoteTestataDDTVendita(DBDataRead, StrTestataDdt.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

                'recupeo intestatario originale
                If myHashTableElementi.ContainsKey(If(StrTestataDdt.IntestatarioOriginale, "").Trim) Then
                    myIntestatario = myHashTableElementi(If(StrTestataDdt.IntestatarioOriginale, "").Trim)
                Else
                    ' On a cache miss, the account holder is loaded with its default addresses; an
                    ' empty Codice after loading means the record does not exist and aborts the
                    ' export. Its first address is the fallback for the delivery party.
                    myIntestatario = myEl.PrelevaAnagraficaElementi(DBDataRead, StrTestataDdt.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, , True, , True)
                    If If(myIntestatario.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & StrTestataDdt.IntestatarioOriginale)
                End If

                'recupera cliente fatturazione
                If myHashTableElementi.ContainsKey(If(StrTestataDdt.ClienteFatturazione, "").Trim) Then
                    myClienteFatturazione = myHashTableElementi(If(StrTestataDdt.ClienteFatturazione, "").Trim)
                Else
                    ' The billing customer supplies the NAD+BY party, its first address and VAT
                    ' number, and names the consortium checked next.
                    myClienteFatturazione = myEl.PrelevaAnagraficaElementi(DBDataRead, StrTestataDdt.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, , True, , True)
                    If If(myClienteFatturazione.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & StrTestataDdt.ClienteFatturazione)
                End If

                'recupera consorzio
                If If(myClienteFatturazione.Consorzio, "").Trim <> "" Then
                    If myHashTableElementi.ContainsKey(If(myClienteFatturazione.Consorzio, "").Trim) Then
                        myConsorzio = myHashTableElementi(If(myClienteFatturazione.Consorzio, "").Trim)
                    Else
                        ' When the billing customer names a consortium, that record must load as
                        ' well, otherwise the export fails with its code.
                        myConsorzio = myEl.PrelevaAnagraficaElementi(DBDataRead, myClienteFatturazione.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, , True, , True)
                        If If(myConsorzio.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & myClienteFatturazione.Consorzio)
                    End If
                End If

                'recupera il vettore
                If If(StrTestataDdt.Vettore, "").Trim <> "" Then
                    If myHashTableElementi.ContainsKey(If(StrTestataDdt.Vettore, "").Trim) Then
                        myPartner = myHashTableElementi(If(StrTestataDdt.Vettore, "").Trim)
                    Else
                        ' The carrier is loaded only when the note names one. It is stored back
                        ' into the cache under its own trimmed Codice.
                        myPartner = myEl.PrelevaAnagraficaElementi(DBDataRead, StrTestataDdt.Vettore, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, , True)
                        If If(myPartner.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & StrTestataDdt.Vettore)
                        myHashTableElementi.Add(If(myPartner.Codice, "").Trim(), myPartner)
                    End If
                End If

                ' The packing list tied to this note is required: its Chiave drives the pallet and
                ' package tree, and its Numero is passed to every SSCC built below.
                StrPackingList = myPackingList.RecuperaPackingListDaChiaveDDT(DBDataRead, StrTestataDdt.Chiave, TelnoVan.TelnoVan.TipoDDT.DDTPerVendita)
                If StrPackingList.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingListDaChiaveDDT_" & CStr(StrTestataDdt.Chiave))

                ' The file is named DESADV_<NumeroDDT>.txt in the download directory.
                ' FileMode.Create truncates any existing file of that name, so two exports of the
                ' same note number reuse the same path. Text is encoded in Windows-1252.
                PathFileEDI = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.directory_download) & "DESADV_" & StrTestataDdt.NumeroDDT & ".txt"
                StreamFileEDI = New FileStream(PathFileEDI, FileMode.Create, FileAccess.Write)
                StreamFileEDIScrittura = New StreamWriter(StreamFileEDI, Encoding.GetEncoding(1252))

                'UNH
                NumeroRighe += 1
                ' UNH opens the message. Its reference is the note's internal Chiave, and the
                ' message identifier is DESADV, directory D, release 96A, agency UN, with INDICO
                ' in the association-assigned component. UNT at the end repeats the same Chiave,
                ' since EDIFACT requires the two references to match.
                RigaEDI = "UNH" & Separatore
                RigaEDI = RigaEDI & CStr(StrTestataDdt.Chiave) & Separatore
                RigaEDI = RigaEDI & "DESADV" & SeparatoreComponenti
                RigaEDI = RigaEDI & "D" & SeparatoreComponenti
                RigaEDI = RigaEDI & "96A" & SeparatoreComponenti
                RigaEDI = RigaEDI & "UN" & SeparatoreComponenti
                RigaEDI = RigaEDI & "INDICO"
                RigaEDI = RigaEDI & Fine
                StreamFileEDIScrittura.WriteLine(RigaEDI)
                ' This second increment counts the BGM segment written next, which has no
                ' increment of its own.
                NumeroRighe += 1


                'BGM
                RigaEDI = "BGM" & Separatore
                ' BGM uses document name code 351 (despatch advice), the note number as document
                ' number, and message function 9 (original).
                RigaEDI = RigaEDI & "351" & Separatore
                RigaEDI = RigaEDI & StrTestataDdt.NumeroDDT & Separatore
                RigaEDI = RigaEDI & "9" & Fine
                StreamFileEDIScrittura.WriteLine(RigaEDI)

                'data avviso spedizione
                NumeroRighe += 1
                ' DTM+137 is the message date. Format qualifier 102 declares CCYYMMDD, which
                ' matches the yyyyMMdd pattern, and the value is the day of generation rather than
                ' a stored date.
                RigaEDI = "DTM" & Separatore
                RigaEDI = RigaEDI & "137" & SeparatoreComponenti
                RigaEDI = RigaEDI & DateTime.Now.ToString("yyyyMMdd") & SeparatoreComponenti
                RigaEDI = RigaEDI & "102" & Fine
                StreamFileEDIScrittura.WriteLine(RigaEDI)

                ' An unset DataOraSpedizione holds DateTime's default value, whose year is 1, so
                ' this test writes DTM+11 only for a real despatch date.
                If StrTestataDdt.DataOraSpedizione.Year > 1 Then
                    'data e ora prevista consegna
                    NumeroRighe += 1
                    RigaEDI = "DTM" & Separatore
                    RigaEDI = RigaEDI & "11" & SeparatoreComponenti
                    RigaEDI = RigaEDI & StrTestataDdt.DataOraSpedizione.ToString("yyyyMMdd") & SeparatoreComponenti
                    RigaEDI = RigaEDI & "102" & Fine
                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If


                ' DataConsegna is a string. Once Utility.IsDate accepts it, it is written as
                ' stored under qualifier 102 with no reformatting, so its stored text is what the
                ' receiver reads as CCYYMMDD.
                If Utility.IsDate(StrTestataDdt.DataConsegna) Then
                    'DTM
                    NumeroRighe += 1
                    RigaEDI = "DTM" & Separatore
                    RigaEDI = RigaEDI & "2" & SeparatoreComponenti
                    RigaEDI = RigaEDI & StrTestataDdt.DataConsegna & SeparatoreComponenti
                    RigaEDI = RigaEDI & "102" & Fine
                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If


                'RFF TN
                NumeroRighe += 1
                ' RFF+AAS carries the delivery note number, and the following DTM+171 carries its
                ' date, also copied as stored.
                RigaEDI = "RFF" & Separatore
                RigaEDI = RigaEDI & "AAS" & SeparatoreComponenti
                RigaEDI = RigaEDI & StrTestataDdt.NumeroDDT & Fine
                StreamFileEDIScrittura.WriteLine(RigaEDI)
                'DTM TN

                NumeroRighe += 1
                RigaEDI = "DTM" & Separatore
                RigaEDI = RigaEDI & "171" & SeparatoreComponenti
                RigaEDI = RigaEDI & StrTestataDdt.DataDDT & SeparatoreComponenti
                RigaEDI = RigaEDI & "102" & Fine
                StreamFileEDIScrittura.WriteLine(RigaEDI)

                ' Each header note that begins with *IAS* and contains RIFERIMENTO VOSTRO ORDINE
                ' yields one RFF+ON and DTM+171 pair, so several matching notes produce several
                ' pairs.
                If Not (myNoteTestata Is Nothing) AndAlso myNoteTestata.Count > 0 Then
                    'righe note
                    Dim rowNoteTestata As FunzioniCommenti.Nota
                    Dim NOrdineCliente As String
                    Dim StalliOrdine As String
                    For Each rowNoteTestata In myNoteTestata
                        If If(rowNoteTestata.pa, "").Trim.ToString.StartsWith("*IAS*") Then
                            'substring 34, 11, 49, 8
                            If Not If(rowNoteTestata.pa, "").Trim.ToString.IndexOf("RIFERIMENTO VOSTRO ORDINE") = -1 Then
                                ' Fixed positions are read from the trimmed note: 11 characters
                                ' from offset 34 as the order number and 8 from offset 49 as a
                                ' date. A note shorter than 57 characters makes Substring throw,
                                ' and the whole export fails with that message.
                                NOrdineCliente = If(rowNoteTestata.pa, "").Trim.ToString.Substring(34, 11) 'dovrebbe essere N. ordine cliente
                                StalliOrdine = If(rowNoteTestata.pa, "").Trim.ToString.Substring(49, 8)
                                ' The 8-character date is read with the day at positions 0-1, the
                                ' month at 3-4 and the year at 6-7, then rebuilt as CCYYMMDD using
                                ' the first two digits of the current year. Example: '05/11/12'
                                ' becomes '20' & '12' & '11' & '05' = '20121105'.
                                StalliOrdine = DateTime.Now.Year.ToString.Substring(0, 2) & If(StalliOrdine, "").Trim.Substring(6, 2) & If(StalliOrdine, "").Trim.Substring(3, 2) & If(StalliOrdine, "").Trim.Substring(0, 2)
                                NumeroRighe += 1
                                RigaEDI = "RFF" & Separatore
                                RigaEDI = RigaEDI & "ON" & SeparatoreComponenti
                                ' The order number passes through Utility.ValidateString with the
                                ' Alfanumerico match before being written.
                                RigaEDI = RigaEDI & Utility.ValidateString(NOrdineCliente, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Fine
                                StreamFileEDIScrittura.WriteLine(RigaEDI)

                                NumeroRighe += 1
                                RigaEDI = "DTM" & Separatore
                                RigaEDI = RigaEDI & "171" & SeparatoreComponenti
                                RigaEDI = RigaEDI & StalliOrdine & SeparatoreComponenti
                                RigaEDI = RigaEDI & "102" & Fine
                                StreamFileEDIScrittura.WriteLine(RigaEDI)

                            End If
                        End If
                    Next
                End If

                ' NAD+SU describes this company as supplier. In 'standard' mode no party id is
                ' sent: two empty elements are followed by name, street, city, province, postcode
                ' and country. In any other mode, only the party id from IndirizzoUNBMitt is
                ' written, followed by two component separators and code-list agency 9.
                NumeroRighe += 1
                RigaEDI = "NAD" & Separatore
                RigaEDI = RigaEDI & "SU" & Separatore
                If If(ObjAnagraficaFlusso.Modalita, "").Trim = "standard" Then
                    RigaEDI = RigaEDI & Separatore & Separatore
                    RigaEDI = RigaEDI & Utility.ValidateString(ObjAzienda.Descrizione, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                    RigaEDI = RigaEDI & Utility.ValidateString(ObjAzienda.Indirizzo.Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                    RigaEDI = RigaEDI & Utility.ValidateString(ObjAzienda.Citta, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                    RigaEDI = RigaEDI & Utility.ValidateString(ObjAzienda.Provincia, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                    RigaEDI = RigaEDI & ObjAzienda.Cap & Separatore
                    If ObjAzienda.Nazione > 0 Then
                        ' The company's country code is resolved to its PREFISSONAZIONE2 value.
                        ' Every returned row is appended to the same element, so zero rows leave
                        ' the country empty and several rows would be concatenated. The ODBC '?'
                        ' placeholder is positional, so the parameter name has no effect.
                        query = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                        myComm = New Odbc.OdbcCommand(query, DBDataRead)
                        myComm.Parameters.AddWithValue("CODICE", ObjAzienda.Nazione.ToString)
                        dataAdapter = New Odbc.OdbcDataAdapter(myComm)
                        myDataTable = New DataTable()
                        dataAdapter.Fill(myDataTable)
                        rowTable = myDataTable.Rows.GetEnumerator()
                        While rowTable.MoveNext()
                            RigaEDI = RigaEDI & rowTable.Current("PREFISSONAZIONE2").trim
                        End While
                    End If
                Else
                    RigaEDI = RigaEDI & If(ObjAnagraficaFlusso.IndirizzoUNBMitt, "").Trim & SeparatoreComponenti & SeparatoreComponenti & "9"
                End If
                RigaEDI = RigaEDI & Fine

                StreamFileEDIScrittura.WriteLine(RigaEDI)

                'partita iva emittente
                If If(ObjAzienda.PartitaIva, "").Trim <> "" Then
                    ' The supplier's VAT number follows its NAD as RFF+VA, but only when one is
                    ' present.
                    NumeroRighe += 1
                    RigaEDI = "RFF" & Separatore
                    RigaEDI = RigaEDI & "VA" & SeparatoreComponenti
                    RigaEDI = RigaEDI & ObjAzienda.PartitaIva & Fine
                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If


                'NAD 
                NumeroRighe += 1
                ' NAD+BY is built from the billing customer's first address. Its GLN becomes the
                ' party id only when that address exists (Codice > 0) and has one; otherwise the
                ' element stays empty. Indirizzi(0) is read without a count check, so the customer
                ' is expected to have at least one address.
                RigaEDI = "NAD" & Separatore
                RigaEDI = RigaEDI & "BY" & Separatore
                StrAnagrafica = myClienteFatturazione.Indirizzi(0)
                If StrAnagrafica.Codice > 0 AndAlso If(StrAnagrafica.CodiceGLN, "").Trim <> "" Then
                    RigaEDI = RigaEDI & If(StrAnagrafica.CodiceGLN, "").Trim & Separatore
                Else
                    RigaEDI = RigaEDI & Separatore
                End If
                RigaEDI = RigaEDI & Separatore
                RigaEDI = RigaEDI & Utility.ValidateString(myClienteFatturazione.RagioneSociale, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                'controllo lunghezza via e civico, minore o uguale a 35
                If Utility.ValidateString((StrAnagrafica.Via & " " & StrAnagrafica.Civico).Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico).ToString.Length > 35 Then
                    RigaEDI = RigaEDI & Utility.ValidateString((StrAnagrafica.Via & " " & StrAnagrafica.Civico).Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico).ToString.Substring(0, 35) & Separatore
                Else
                    RigaEDI = RigaEDI & Utility.ValidateString((StrAnagrafica.Via & " " & StrAnagrafica.Civico).Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                End If
                RigaEDI = RigaEDI & Utility.ValidateString(StrAnagrafica.Localita, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                RigaEDI = RigaEDI & Utility.ValidateString(StrAnagrafica.Provincia, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                RigaEDI = RigaEDI & StrAnagrafica.CAP & Separatore
                If StrAnagrafica.Nazione > 0 Then
                    ' Same country lookup as for the supplier, here for the buyer's address.
                    query = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                    myComm = New Odbc.OdbcCommand(query, DBDataRead)
                    myComm.Parameters.AddWithValue("CODICE", StrAnagrafica.Nazione.ToString)
                    dataAdapter = New Odbc.OdbcDataAdapter(myComm)
                    myDataTable = New DataTable()
                    dataAdapter.Fill(myDataTable)
                    rowTable = myDataTable.Rows.GetEnumerator()
                    While rowTable.MoveNext()
                        RigaEDI = RigaEDI & rowTable.Current("PREFISSONAZIONE2").trim
                    End While
                End If
                RigaEDI = RigaEDI & Fine

                StreamFileEDIScrittura.WriteLine(RigaEDI)

                ' RFF+VA for the buyer is written only when the billing customer has a VAT number.
                If If(myClienteFatturazione.PartitaIVA, "").Trim <> "" Then
                    'RFF VA
                    NumeroRighe += 1
                    RigaEDI = "RFF" & Separatore
                    RigaEDI = RigaEDI & "VA" & SeparatoreComponenti
                    RigaEDI = RigaEDI & myClienteFatturazione.PartitaIVA & Fine

                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If

                ' NAD+CA is written only when a carrier is named. With no address on record, it
                ' still carries the carrier's name, and the address elements are omitted rather
                ' than left empty.
                If If(StrTestataDdt.Vettore, "").Trim <> "" Then
                    'trasportatore
                    NumeroRighe += 1
                    RigaEDI = "NAD" & Separatore
                    RigaEDI = RigaEDI & "CA" & Separatore & Separatore & Separatore
                    RigaEDI = RigaEDI & Utility.ValidateString(myPartner.RagioneSociale.Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                    If myPartner.Indirizzi.Count > 0 Then
                        StrAnagrafica = myPartner.Indirizzi(0)
                        'controllo lunghezza via e civico, minore o uguale a 35
                        If Utility.ValidateString((StrAnagrafica.Via & " " & StrAnagrafica.Civico).Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico).ToString.Length > 35 Then
                            RigaEDI = RigaEDI & Utility.ValidateString((StrAnagrafica.Via & " " & StrAnagrafica.Civico).Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico).ToString.Substring(0, 35) & Separatore
                        Else
                            RigaEDI = RigaEDI & Utility.ValidateString((StrAnagrafica.Via & " " & StrAnagrafica.Civico).Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                        End If
                        RigaEDI = RigaEDI & Utility.ValidateString(StrAnagrafica.Localita, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                        RigaEDI = RigaEDI & Utility.ValidateString(StrAnagrafica.Provincia, TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                        RigaEDI = RigaEDI & StrAnagrafica.CAP & Separatore
                        If StrAnagrafica.Nazione > 0 Then
                            ' Same country lookup, applied to the carrier's first address.
                            query = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                            myComm = New Odbc.OdbcCommand(query, DBDataRead)
                            myComm.Parameters.AddWithValue("CODICE", StrAnagrafica.Nazione.ToString)
                            dataAdapter = New Odbc.OdbcDataAdapter(myComm)
                            myDataTable = New DataTable()
                            dataAdapter.Fill(myDataTable)
                            rowTable = myDataTable.Rows.GetEnumerator()
                            While rowTable.MoveNext()
                                RigaEDI = RigaEDI & rowTable.Current("PREFISSONAZIONE2").trim
                            End While
                        End If
                    End If
                    RigaEDI = RigaEDI & Fine
                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If


                'se ho indirizzo di consegna
                If StrTestataDdt.IndirizzoAlternativo <> "" Then
                    ' IndirizzoAlternativo holds an address key as text, and a non-numeric value
                    ' makes CInt throw. When it is empty, the account holder's first address is
                    ' used instead.
                    StrAnagrafica = myEl.PrelevaAnagraficaIndirizzo(DBDataRead, CInt(StrTestataDdt.IndirizzoAlternativo))
                Else
                    'in mancanza dell'indirizzo di consegna, cerco quello dell'intestatario e lo metto...
                    StrAnagrafica = myIntestatario.Indirizzi(0)
                End If
                ' NAD+DP is skipped entirely when the chosen address has no Codice. Its party id
                ' is the GLN followed by two component separators and agency 9, giving 'GLN::9',
                ' or '::9' when there is no GLN.
                If StrAnagrafica.Codice > 0 Then
                    'dati qualificatore, DP Destinazione per consegne
                    NumeroRighe += 1
                    RigaEDI = "NAD" & Separatore
                    RigaEDI = RigaEDI & "DP" & Separatore
                    If StrAnagrafica.Codice > 0 AndAlso If(StrAnagrafica.CodiceGLN, "").Trim <> "" Then
                        RigaEDI = RigaEDI & If(StrAnagrafica.CodiceGLN, "").Trim & SeparatoreComponenti
                    Else
                        RigaEDI = RigaEDI & SeparatoreComponenti
                    End If
                    RigaEDI = RigaEDI & SeparatoreComponenti
                    RigaEDI = RigaEDI & "9" & Separatore & Separatore
                    ' Name, street, locality, province and postcode of the delivery address
                    ' follow; the house number is not appended here, unlike the buyer's street.
                    RigaEDI = RigaEDI & Utility.ValidateString(If(StrAnagrafica.Descrizione, "").Trim(), TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                    If StrAnagrafica.Codice > 0 Then
                        RigaEDI = RigaEDI & Utility.ValidateString(If(StrAnagrafica.Via, "").Trim(), TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                    Else
                        RigaEDI = RigaEDI & Separatore
                    End If
                    If StrAnagrafica.Codice > 0 Then
                        RigaEDI = RigaEDI & Utility.ValidateString(If(StrAnagrafica.Localita, "").Trim(), TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                    Else
                        RigaEDI = RigaEDI & Separatore
                    End If
                    If StrAnagrafica.Codice > 0 Then
                        RigaEDI = RigaEDI & Utility.ValidateString(If(StrAnagrafica.Provincia, "").Trim(), TelnoVan.TelnoVan.MatchType.Alfanumerico) & Separatore
                    Else
                        RigaEDI = RigaEDI & Separatore
                    End If

                    If StrAnagrafica.Codice > 0 Then
                        RigaEDI = RigaEDI & If(StrAnagrafica.CAP, "").Trim & Separatore
                    Else
                        RigaEDI = RigaEDI & Separatore
                    End If

                    If StrAnagrafica.Codice > 0 AndAlso StrAnagrafica.Nazione > 0 Then
                        ' Same country lookup, for the delivery address.
                        query = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                        myComm = New Odbc.OdbcCommand(query, DBDataRead)
                        myComm.Parameters.AddWithValue("CODICE", StrAnagrafica.Nazione.ToString)
                        dataAdapter = New Odbc.OdbcDataAdapter(myComm)
                        myDataTable = New DataTable()
                        dataAdapter.Fill(myDataTable)
                        rowTable = myDataTable.Rows.GetEnumerator()
                        While rowTable.MoveNext()
                            RigaEDI = RigaEDI & rowTable.Current("PREFISSONAZIONE2").trim
                        End While
                    End If
                    RigaEDI = RigaEDI & Fine

                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If

                'CPS Contatore gerarchico
                Dim NumeroLinea As Integer = 0
                ' NumeroLinea numbers the LIN segments across the whole message and never resets
                ' between packages. NumeroSegmento numbers the CPS segments, starting at 1 for the
                ' whole consignment.
                Dim NumeroSegmento As Integer = 0
                NumeroSegmento = NumeroSegmento + 1
                NumeroRighe += 1
                ' CPS+1 is the top of the packing hierarchy and has no parent. The PAC that
                ' follows uses qualifier 50 at consignment level.
                RigaEDI = "CPS" & Separatore
                RigaEDI = RigaEDI & CStr(NumeroSegmento) & Fine
                StreamFileEDIScrittura.WriteLine(RigaEDI)

                NumeroRighe += 1
                RigaEDI = "PAC" & Separatore   'Numero di contenitori
                RigaEDI = RigaEDI & Separatore
                RigaEDI = RigaEDI & "50" & Separatore
                RigaEDI = RigaEDI & CodiceBarreSuColloProdotto & SeparatoreComponenti
                RigaEDI = RigaEDI & SeparatoreComponenti
                RigaEDI = RigaEDI & "9" & Fine
                StreamFileEDIScrittura.WriteLine(RigaEDI)

                'pallet
                Dim CodiceProdottoComponente As String = ""
                Dim CodiceProdottoColli As String = ""
                Dim CodiceProdottoPallet As String = ""
                Dim ArrayStrPallet As SortedList = Nothing
                Dim ArrayStrCollo As ArrayList = Nothing
                ' The packing list comes back as a two-level SortedList. Each entry is a pallet
                ' whose value is a SortedList of packages, and each package's value is an
                ' ArrayList of packing rows. Pallets and packages are emitted in the lists' key
                ' order. A missing or empty result writes no pallet, package or LIN segment.
                Dim HashSSCC As SortedList = myPackingList.RecuperaHashPalletColliRighePackingList(DBDataRead, StrPackingList.Chiave)
                Dim ItemSSCC As DictionaryEntry
                If Not (HashSSCC Is Nothing) AndAlso HashSSCC.Count > 0 Then
                    Dim myenumeratorSSCC As IDictionaryEnumerator = HashSSCC.GetEnumerator()
                    While myenumeratorSSCC.MoveNext()
                        ItemSSCC = myenumeratorSSCC.Current 'coppia chiave-valore
                        ArrayStrPallet = CType(ItemSSCC.Value, SortedList)

                        'recupera SSCC pallet
                        CodiceProdottoPallet = ArrayStrPallet.Values(0)(0).TipoPallet
                        If myHashTableProdotti.ContainsKey(If(CodiceProdottoPallet, "").Trim()) Then
                            myProdotto1 = myHashTableProdotti(If(CodiceProdottoPallet, "").Trim())
                        Else
                            myProdotto1 = myProdotto.PrelevaProdotto(DBDataRead, If(CodiceProdottoPallet, "").Trim())
                            If If(myProdotto1.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(CodiceProdottoPallet, "").Trim())
                            myHashTableProdotti.Add(If(myProdotto1.Codice, "").Trim(), myProdotto1)
                        End If
                        If myHashTableGS1.ContainsKey(If(myProdotto1.Codice, "").Trim) Then
                            CodiceBarreSuColloProdotto = myHashTableGS1(If(myProdotto1.Codice, "").Trim)
                        Else
                            ' The GS1 packaging code comes from Utility.GetCodeValue on table
                            ' an_prod_pimb, with CODEPRODOTTO and CODEGS1 as the columns. It is
                            ' cached per product code, and an empty result aborts the export.
                            CodiceBarreSuColloProdotto = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", If(myProdotto1.Codice, "").Trim, "CODEPRODOTTO", "CODEGS1", True, , , -1)
                            If If(CodiceBarreSuColloProdotto, "").Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & If(myProdotto1.Codice, "").Trim())
                            myHashTableGS1.Add(If(myProdotto1.Codice, "").Trim(), CodiceBarreSuColloProdotto)
                        End If

                        ' Each pallet takes the next CPS number with parent 1. Example with two
                        ' pallets of two packages each: CPS+1, CPS+2+1, CPS+3+2, CPS+4+2, CPS+5+1,
                        ' CPS+6+5, CPS+7+5.
                        NumeroSegmento = NumeroSegmento + 1
                        NumeroRighe += 1
                        RigaEDI = "CPS" & Separatore
                        RigaEDI = RigaEDI & CStr(NumeroSegmento) & Separatore
                        RigaEDI = RigaEDI & "1"
                        RigaEDI = RigaEDI & Fine
                        StreamFileEDIScrittura.WriteLine(RigaEDI)

                        NumeroRighe += 1
                        ' The pallet's PAC declares one unit and its GS1 packaging code with
                        ' agency 9. PCI+33E and GIN+BJ follow, with GIN+BJ carrying the pallet's
                        ' SSCC.
                        RigaEDI = "PAC" & Separatore & "1"
                        RigaEDI = RigaEDI & Separatore
                        RigaEDI = RigaEDI & Separatore
                        RigaEDI = RigaEDI & CodiceBarreSuColloProdotto & SeparatoreComponenti
                        RigaEDI = RigaEDI & SeparatoreComponenti
                        RigaEDI = RigaEDI & "9" & Fine
                        StreamFileEDIScrittura.WriteLine(RigaEDI)

                        NumeroRighe += 1
                        RigaEDI = "PCI" & Separatore
                        RigaEDI = RigaEDI & "33E" & Fine
                        StreamFileEDIScrittura.WriteLine(RigaEDI)

                        NumeroRighe += 1
                        RigaEDI = "GIN" & Separatore
                        RigaEDI = RigaEDI & "BJ" & Separatore
                        ' The pallet key is split on '-' and its second part is read as a number:
                        ' for key 'X-3', the value 3 goes to CostruisciSSCC together with the
                        ' packing list number. A key without '-' throws. The '(00)' GS1
                        ' application identifier text is removed from the built code before
                        ' writing.
                        RigaEDI = RigaEDI & myEtichette.CostruisciSSCC(StrPackingList.Numero, CInt(ItemSSCC.Key.ToString.Split("-")(1)), FunzioniEtichette.TipoSSCC.Pallet).Replace("(00)", "") & Fine
                        StreamFileEDIScrittura.WriteLine(RigaEDI)

                        'colli
                        NumeroSegmento1 = NumeroSegmento
                        For Each myItemSSCCColli As DictionaryEntry In ItemSSCC.Value
                            ArrayStrCollo = CType(myItemSSCCColli.Value, ArrayList)

                            'recupera SSCC collo
                            CodiceProdottoColli = ArrayStrCollo(0).ComponenteImballo
                            If myHashTableProdotti.ContainsKey(If(CodiceProdottoColli, "").Trim()) Then
                                myProdottoNormalizzato = myHashTableProdotti(If(CodiceProdottoColli, "").Trim())
                            Else
                                myProdottoNormalizzato = myProdotto.PrelevaProdotto(DBDataRead, If(CodiceProdottoColli, "").Trim())
                                If If(myProdottoNormalizzato.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(CodiceProdottoColli, "").Trim())
                                myHashTableProdotti.Add(If(myProdottoNormalizzato.Codice, "").Trim(), myProdottoNormalizzato)
                            End If
                            If myHashTableGS1.ContainsKey(If(myProdottoNormalizzato.Codice, "").Trim) Then
                                CodiceBarreSuColloProdotto = myHashTableGS1(If(myProdottoNormalizzato.Codice, "").Trim)
                            Else
                                CodiceBarreSuColloProdotto = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", If(myProdottoNormalizzato.Codice, "").Trim, "CODEPRODOTTO", "CODEGS1", True, , , -1)
                                If If(CodiceBarreSuColloProdotto, "").Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & If(myProdottoNormalizzato.Codice, "").Trim())
                                myHashTableGS1.Add(If(myProdottoNormalizzato.Codice, "").Trim(), CodiceBarreSuColloProdotto)
                            End If

                            NumeroSegmento = NumeroSegmento + 1
                            NumeroRighe += 1
                            ' Package CPS: it takes the next number, and its parent is the pallet
                            ' number held in NumeroSegmento1.
                            RigaEDI = "CPS" & Separatore
                            RigaEDI = RigaEDI & CStr(NumeroSegmento) & Separatore
                            RigaEDI = RigaEDI & CStr(NumeroSegmento1)
                            RigaEDI = RigaEDI & Fine
                            StreamFileEDIScrittura.WriteLine(RigaEDI)

                            NumeroRighe += 1
                            ' The package PAC places the GS1 code right after two empty elements,
                            ' without the '::9' suffix used on the pallet.
                            RigaEDI = "PAC" & Separatore & "1"
                            RigaEDI = RigaEDI & Separatore
                            RigaEDI = RigaEDI & Separatore
                            RigaEDI = RigaEDI & CodiceBarreSuColloProdotto & Fine
                            StreamFileEDIScrittura.WriteLine(RigaEDI)

                            NumeroRighe += 1
                            RigaEDI = "PCI" & Separatore
                            RigaEDI = RigaEDI & "33E" & Fine
                            StreamFileEDIScrittura.WriteLine(RigaEDI)

                            NumeroRighe += 1
                            RigaEDI = "GIN" & Separatore
                            RigaEDI = RigaEDI & "BJ" & Separatore
                            ' The SSCC is built the same way as for the pallet, using the package
                            ' key's second part and TipoSSCC.Colli.
                            RigaEDI = RigaEDI & myEtichette.CostruisciSSCC(StrPackingList.Numero, CInt(myItemSSCCColli.Key.ToString.Split("-")(1)), FunzioniEtichette.TipoSSCC.Colli).Replace("(00)", "") & Fine
                            StreamFileEDIScrittura.WriteLine(RigaEDI)

                            '-------------------------------------------------------
                            'prodotti
                            CodiceProdottoComponente = ArrayStrCollo(0).CodiceProdotto
                            If myHashTableProdotti.ContainsKey(If(CodiceProdottoComponente, "").Trim()) Then
                                StrProdotto = myHashTableProdotti(If(CodiceProdottoComponente, "").Trim())
                            Else
                                StrProdotto = myProdotto.PrelevaProdotto(DBDataRead, If(CodiceProdottoComponente, "").Trim())
                                If If(StrProdotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(CodiceProdottoComponente, "").Trim())
                                myHashTableProdotti.Add(If(StrProdotto.Codice, "").Trim(), StrProdotto)
                            End If

                            NumeroLinea = NumeroLinea + 1
                            NumeroRighe += 1
                            RigaEDI = "LIN" & Separatore
                            RigaEDI = RigaEDI & CStr(NumeroLinea) & Separatore & Separatore
                            ' The item number written with qualifier EN depends on the flow's
                            ' TipoCodiceProdotto. With CodiceEAN, the stored Ean13 is used when
                            ' not empty. In every other case, and as the fallback, the trimmed
                            ' product code is followed by the digit from CalcolaEan13_checkDigit,
                            ' so such codes are treated as an EAN-13 without its last digit.
                            Select Case ObjAnagraficaFlusso.TipoCodiceProdotto
                                Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceProdotto
                                    RigaEDI = RigaEDI & If(StrProdotto.Codice, "").Trim & CStr(myProdotto.CalcolaEan13_checkDigit(If(StrProdotto.Codice, "").Trim)) & SeparatoreComponenti
                                Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceEAN
                                    If If(StrProdotto.Ean13, "").Trim.IsNotEmpty Then
                                        RigaEDI = RigaEDI & If(StrProdotto.Ean13, "").Trim & SeparatoreComponenti
                                    Else
                                        RigaEDI = RigaEDI & If(StrProdotto.Codice, "").Trim & CStr(myProdotto.CalcolaEan13_checkDigit(If(StrProdotto.Codice, "").Trim)) & SeparatoreComponenti
                                    End If
                                Case Else
                                    RigaEDI = RigaEDI & If(StrProdotto.Codice, "").Trim & CStr(myProdotto.CalcolaEan13_checkDigit(If(StrProdotto.Codice, "").Trim)) & SeparatoreComponenti
                            End Select
                            RigaEDI = RigaEDI & "EN" & Fine
                            StreamFileEDIScrittura.WriteLine(RigaEDI)

                            NumeroRighe += 1
                            ' The summary IMD uses item description type TU with agency 9 and
                            ' carries no free text.
                            RigaEDI = "IMD" & Separatore
                            RigaEDI = RigaEDI & Separatore
                            RigaEDI = RigaEDI & "GEN" & Separatore
                            RigaEDI = RigaEDI & "TU" & SeparatoreComponenti
                            RigaEDI = RigaEDI & SeparatoreComponenti
                            RigaEDI = RigaEDI & "9"
                            RigaEDI = RigaEDI & Fine
                            StreamFileEDIScrittura.WriteLine(RigaEDI)

                            NumeroRighe += 1
                            RigaEDI = "QTY" & Separatore
                            RigaEDI = RigaEDI & "12" & SeparatoreComponenti
                            RigaEDI = RigaEDI & "1" & SeparatoreComponenti
                            RigaEDI = RigaEDI & "PCE" & Fine
                            StreamFileEDIScrittura.WriteLine(RigaEDI)

                            NumeroRighe += 1
                            RigaEDI = "QTY" & Separatore
                            RigaEDI = RigaEDI & "59" & SeparatoreComponenti

                            'recupera quantità aggregando tutte le righe collo
                            Dim QtaSpedita As Decimal = 0
                            Dim RigaColloAgrregata As FunzioniPackingList.RigaPackingList
                            For Each RigaColloAgrregata In myItemSSCCColli.Value
                                QtaSpedita = QtaSpedita + RigaColloAgrregata.QuantitaAssociata
                            Next
                            RigaEDI = RigaEDI & Math.Truncate(QtaSpedita) & SeparatoreComponenti
                            RigaEDI = RigaEDI & "PCE" & Fine
                            StreamFileEDIScrittura.WriteLine(RigaEDI)

                            'cerco ultima riga ordine per trovare l'indirizzo di consegna
                            If ArrayStrCollo(0).CodIndiCons > 0 Then
                                StrAnagrafica = myEl.PrelevaAnagraficaIndirizzo(DBDataRead, CInt(ArrayStrCollo(0).CodIndiCons))
                            Else
                                StrAnagrafica = New FunzioniElementi.AnagraficaIndirizzo
                            End If

                            ' LOC is also skipped when the address note starts with 0001.
                            If StrAnagrafica.Codice > 0 AndAlso Not If(StrAnagrafica.Nota, "").Trim.StartsWith("0001") Then
                                'OPTIONAL LOC segmento punto di consegna per singolo prodotto

                                ' Codice Negozio è all'interno di strAnagrafica.Codicenegozio

                                NumeroRighe += 1
                                RigaEDI = "LOC" & Separatore
                                RigaEDI = RigaEDI & "7" & Separatore
                                ' With a store code, that code fills the first component of the
                                ' location id and 89 the third. Without it, the first three
                                ' components are empty. Either way, the text description fills the
                                ' fourth component.
                                If If(StrAnagrafica.CodiceNegozio, "").Trim <> "" Then
                                    'qualifica GLN
                                    RigaEDI = RigaEDI & If(StrAnagrafica.CodiceNegozio, "").Trim & SeparatoreComponenti
                                    RigaEDI = RigaEDI & SeparatoreComponenti
                                    RigaEDI = RigaEDI & "89" & SeparatoreComponenti
                                Else
                                    RigaEDI = RigaEDI & SeparatoreComponenti
                                    RigaEDI = RigaEDI & SeparatoreComponenti
                                    RigaEDI = RigaEDI & SeparatoreComponenti
                                End If
                                ' The description joins the address name, street, number and
                                ' locality, is validated, and is cut to 70 characters.
                                Dim myLoc As String = Utility.ValidateString(StrAnagrafica.Descrizione & " " & (StrAnagrafica.Via & " " & StrAnagrafica.Civico & " " & StrAnagrafica.Localita).Trim, TelnoVan.TelnoVan.MatchType.Alfanumerico)
                                If If(myLoc, "").Trim().Length > 70 Then
                                    myLoc = If(myLoc, "").Trim().Substring(0, 70)
                                End If
                                RigaEDI = RigaEDI & myLoc
                                RigaEDI = RigaEDI & Fine
                                StreamFileEDIScrittura.WriteLine(RigaEDI)

                            End If

                            ' Next comes one LIN group per packing row: LIN, IMD with the row
                            ' description, QTY+12 with the row quantity and its EDI unit, DTM+36,
                            ' PCI+36E and GIN+BX. NumeroLinea keeps counting from the summary
                            ' line, so a package with two rows produces lines n (summary), n+1 and
                            ' n+2.
                            For Each RigaPacking As FunzioniPackingList.RigaPackingList In myItemSSCCColli.Value
                                'recupera dati prodotto e metti una riga
                                If myHashTableProdotti.ContainsKey(If(RigaPacking.CodiceProdotto, "").Trim) Then
                                    StrProdotto = myHashTableProdotti(If(RigaPacking.CodiceProdotto, "").Trim)
                                Else
                                    StrProdotto = myProdotto.PrelevaProdotto(DBDataRead, If(RigaPacking.CodiceProdotto, "").Trim)
                                    If If(StrProdotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(RigaPacking.CodiceProdotto, "").Trim)
                                    myHashTableProdotti.Add(If(StrProdotto.Codice, "").Trim, StrProdotto)
                                End If

                                ' Each row reuses the product cache, so a product already loaded
                                ' for a packaging or summary line costs no further query.
                                NumeroLinea = NumeroLinea + 1
                                NumeroRighe += 1
                                RigaEDI = "LIN" & Separatore
                                RigaEDI = RigaEDI & CStr(NumeroLinea) & Separatore & Separatore
                                Select Case ObjAnagraficaFlusso.TipoCodiceProdotto
                                    Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceProdotto
                                        RigaEDI = RigaEDI & If(StrProdotto.Codice, "").Trim & CStr(myProdotto.CalcolaEan13_checkDigit(If(StrProdotto.Codice, "").Trim)) & SeparatoreComponenti
                                    Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceEAN
                                        If If(StrProdotto.Ean13, "").Trim.IsNotEmpty Then
                                            RigaEDI = RigaEDI & If(StrProdotto.Ean13, "").Trim & SeparatoreComponenti
                                        Else
                                            RigaEDI = RigaEDI & If(StrProdotto.Codice, "").Trim & CStr(myProdotto.CalcolaEan13_checkDigit(If(StrProdotto.Codice, "").Trim)) & SeparatoreComponenti
                                        End If
                                    Case Else
                                        RigaEDI = RigaEDI & If(StrProdotto.Codice, "").Trim & CStr(myProdotto.CalcolaEan13_checkDigit(If(StrProdotto.Codice, "").Trim)) & SeparatoreComponenti
                                End Select
                                RigaEDI = RigaEDI & "EN" & Fine
                                StreamFileEDIScrittura.WriteLine(RigaEDI)

                                NumeroRighe += 1
                                RigaEDI = "IMD" & Separatore
                                ' The row IMD uses format F and type CU with agency 9, and the
                                ' free-text description goes into the fourth component.
                                RigaEDI = RigaEDI & "F" & Separatore
                                RigaEDI = RigaEDI & "GEN" & Separatore
                                RigaEDI = RigaEDI & "CU" & SeparatoreComponenti
                                RigaEDI = RigaEDI & SeparatoreComponenti
                                RigaEDI = RigaEDI & "9" & SeparatoreComponenti
                                ' The description escapes '+' and ':' with the release character
                                ' '?' and is then cut to 70 characters. If the cut falls between a
                                ' '?' and the character it escapes, that '?' would escape the
                                ' closing apostrophe, so trailing '?' characters are trimmed.
                                ' Example: when the 70th character is the '?' of '?+', that '?' is
                                ' dropped.
                                Dim DescrProd As String = Utility.ValidateString(If(RigaPacking.DescrizioneProdotto, "").Trim.Replace("+", "?+").Replace(":", "?:"), TelnoVan.TelnoVan.MatchType.Alfanumerico)
                                If DescrProd.ToString.Length > 70 Then
                                    DescrProd = DescrProd.Substring(0, 70)
                                End If
                                If If(DescrProd, "").Trim.EndsWith("?") Then
                                    DescrProd = If(DescrProd, "").Trim.TrimEnd(CChar("?"))
                                End If
                                RigaEDI = RigaEDI & DescrProd
                                RigaEDI = RigaEDI & Fine
                                StreamFileEDIScrittura.WriteLine(RigaEDI)

                                'recupera qta riga+OTR
                                NumeroRighe += 1
                                RigaEDI = "QTY" & Separatore
                                RigaEDI = RigaEDI & "12" & SeparatoreComponenti

                                ' Unlike the package total, the row quantity is written
                                ' untruncated through VB's default string conversion.
                                RigaEDI = RigaEDI & RigaPacking.QuantitaAssociata & SeparatoreComponenti


                                ' The product's unit is resolved to a record whose CodiceEdi is
                                ' written after the quantity. The record is cached under the unit
                                ' code, and an unknown unit aborts the export.
                                If Not myHashTableUnitaMisure.ContainsKey(If(StrProdotto.UnitaMisura, "").Trim) Then
                                    'caso tipico unita di misura in ddtv di una riga in più, la corrisponde...
                                    StrUnitaMisura = myUtility.RecuperaUnitaMisura(DBDataRead, If(StrProdotto.UnitaMisura, "").Trim)
                                    If If(StrUnitaMisura.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaUnitaMisura_" & CStr(StrProdotto.UnitaMisura))
                                    myHashTableUnitaMisure.Add(If(StrUnitaMisura.Codice, "").Trim, StrUnitaMisura)
                                Else
                                    StrUnitaMisura = myHashTableUnitaMisure(If(StrProdotto.UnitaMisura, "").Trim)
                                End If

                                RigaEDI = RigaEDI & CStr(StrUnitaMisura.CodiceEdi) & Fine
                                StreamFileEDIScrittura.WriteLine(RigaEDI)

                                'mettere solo se scadenze e lotti sono su sottoscorta 29/10/2018 per ora metto sempre
                                'DTM+36:20121105:102'
                                'codice+valore
                                NumeroRighe += 1
                                ' DTM+36 and the GIN+BX below both carry the day of generation in
                                ' yyyyMMdd form for every row, rather than a stored expiry date or
                                ' batch.
                                RigaEDI = "DTM" & Separatore
                                RigaEDI = RigaEDI & "36" & SeparatoreComponenti
                                RigaEDI = RigaEDI & DateTime.Now.ToString("yyyyMMdd") & SeparatoreComponenti
                                RigaEDI = RigaEDI & "102" & Fine
                                StreamFileEDIScrittura.WriteLine(RigaEDI)

                                'PCI+36E'+qualifica di imballaggio+codice produzione,numero di lotto
                                NumeroRighe += 1
                                RigaEDI = "PCI" & Separatore
                                RigaEDI = RigaEDI & "36E" & Fine    'marking/shipment packaging marks
                                StreamFileEDIScrittura.WriteLine(RigaEDI)

                                '28 /05/2019
                                ' GIN+BX+lotto/produzione
                                NumeroRighe += 1
                                RigaEDI = "GIN" & Separatore
                                RigaEDI = RigaEDI & "BX" & Separatore 'batch number
                                RigaEDI = RigaEDI & DateTime.Now.ToString("yyyyMMdd") & Fine
                                StreamFileEDIScrittura.WriteLine(RigaEDI)

                            Next
                        Next
                    End While
                End If

                ' The CNT totals are written only for non-zero header values, each as
                ' qualifier:value:unit, with weights in KGM and counts in PCE. The numbers use
                ' VB's default string conversion.
                If StrTestataDdt.PesoLordo <> 0 Then
                    'CNT peso lordo
                    NumeroRighe += 1
                    RigaEDI = "CNT" & Separatore
                    RigaEDI = RigaEDI & "7" & SeparatoreComponenti
                    RigaEDI = RigaEDI & StrTestataDdt.PesoLordo & SeparatoreComponenti
                    RigaEDI = RigaEDI & "KGM" & Fine
                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If

                If StrTestataDdt.PesoNetto <> 0 Then
                    'CNT peso netto
                    NumeroRighe += 1
                    RigaEDI = "CNT" & Separatore
                    RigaEDI = RigaEDI & "29" & SeparatoreComponenti
                    RigaEDI = RigaEDI & StrTestataDdt.PesoNetto & SeparatoreComponenti
                    RigaEDI = RigaEDI & "KGM" & Fine
                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If

                If StrTestataDdt.ColliSfusi <> 0 Then
                    'CNT n° colli sfusi
                    NumeroRighe += 1
                    RigaEDI = "CNT" & Separatore
                    RigaEDI = RigaEDI & "11" & SeparatoreComponenti
                    RigaEDI = RigaEDI & StrTestataDdt.ColliSfusi & SeparatoreComponenti
                    RigaEDI = RigaEDI & "PCE" & Fine
                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If

                If StrTestataDdt.Pallet <> 0 Then
                    'CNT n° pallet
                    NumeroRighe += 1
                    RigaEDI = "CNT" & Separatore
                    RigaEDI = RigaEDI & "33" & SeparatoreComponenti
                    RigaEDI = RigaEDI & StrTestataDdt.Pallet & SeparatoreComponenti
                    RigaEDI = RigaEDI & "PCE" & Fine
                    StreamFileEDIScrittura.WriteLine(RigaEDI)
                End If

                'UNT
                NumeroRighe += 1
                ' UNT closes the message with the segment count, which includes UNH and UNT
                ' themselves, and repeats the UNH reference. Example: with no optional segment at
                ' all, the message holds UNH, BGM, DTM+137, RFF+AAS, DTM+171, NAD+SU, NAD+BY, CPS,
                ' PAC and UNT, so UNT+10.
                RigaEDI = "UNT" & Separatore
                RigaEDI = RigaEDI & CStr(NumeroRighe) & Separatore
                RigaEDI = RigaEDI & CStr(StrTestataDdt.Chiave) & Fine
                StreamFileEDIScrittura.WriteLine(RigaEDI)

                ' The writer and the stream are closed before archiving, so all buffered text is
                ' on disk when SalvaFile reads PathFileEDI.
                StreamFileEDIScrittura.Close()
                StreamFileEDI.Close()

                ' The file is stored in the archive as a DFLU document with the note number, the
                ' user and today's date, using the DBData and DBArchivio connections and
                ' transactions passed in.
                NumeroDocumento = myDocumenti.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "DESADV_" & StrTestataDdt.NumeroDDT & ".txt", PathFileEDI, 0, "", "DFLU", StrTestataDdt.NumeroDDT, "", "", Me.Login.Utente, 0, "txt", DateTime.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio)
                If NumeroDocumento <= 0 Then Throw New Exception("er_SalvaFile")

                ' The archived document is then linked to the note key and the flow code under
                ' 'ddtvendita'. The file is deleted only after both steps succeed, so a failure
                ' leaves it in the download directory.
                If Not myEl.InserisciDocFlussoEDI(DBData, DBDataTran, StrTestataDdt.Chiave, NumeroDocumento, ObjAnagraficaFlusso.Codice, "ddtvendita") Then Throw New Exception("er_InserisciDocFlussoEDI_" & CStr(NumeroDocumento))
                File.Delete(PathFileEDI)
            End If

            ' The empty string is the success value. It is also returned when KDoc was blank,
            ' 'null' or not positive and nothing was generated.
            Return ""

        Catch ex As Exception
            ' The error is logged with the user, then the exception message is returned. A blank
            ' message is replaced by 'errore generico', so the caller never receives the empty
            ' success value on failure.
            Utility.LogRecord(ex, Me.Login.Utente)
            If If(ex.Message, "").Trim <> "" Then
                Return ex.Message
            Else
                Return "errore generico"
            End If
        Finally
            ' Closing the FileStream here covers failures between its creation and the normal
            ' close; on success it is already closed, and a second Close has no effect.
            If Not StreamFileEDI Is Nothing Then StreamFileEDI.Close()
        End Try

    End Function


End Class
