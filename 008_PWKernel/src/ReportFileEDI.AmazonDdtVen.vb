' Builds an EANCOM DESADV message (UN/EDIFACT D.96A) for one sales delivery note and files it in
' the document archive. It first reads the note header, its notes, its parties and its packing
' list, with lookups cached in caller-owned dictionaries. It then writes the interchange and
' message headers, the party NAD segments and a CPS hierarchy of pallets, then packages, then
' packing-list rows. Totals and trailers follow. The finished text file is saved through the
' caller's open transactions, linked to the EDI flow and deleted from disk. The function returns
' "" on success or when there is no document key, and an error message otherwise.
Imports TelnoVan.Extensions

Partial Public Class ReportFileEDI


    Public Function GeneraFile_AMAZON_DdtVen(ByRef DBDataRead As Odbc.OdbcConnection, _
                                      ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                      ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, _
                                      ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal HashElementi As Generic.Dictionary(Of String, FunzioniElementi.AnagraficaElementi), _
                                      ByVal HashProdotti As Generic.Dictionary(Of String, FunzioniProdotti.Prodotto), ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String

        ' Declared outside the Try so the Finally block can still close the stream when any step
        ' inside throws.
        Dim FilestreamOut As IO.FileStream = Nothing

        Try

            ' Each helper is built with the class's Login, which is also the user recorded in the
            ' log and when the file is archived.
            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim objFunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            Dim objFunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim objFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            Dim funzioniPackingList As New FunzioniPackingList(Login)
            Dim funzioniEtichette As New FunzioniEtichette(Login)
            Dim funzioniMagazzino As New FunzioniMagazzino(Login)

            ' These are the EDIFACT separators for UNOA syntax: "+" between data elements, ":"
            ' between components, and "'" ending every segment. Every segment below is built from
            ' them and written on its own line.
            Dim separatore As String = "+"
            Dim divisore As String = ":"
            Dim chiusura As String = "'"

            Dim StringaEDI As String = ""


            Dim RiferimentoDDT As String = ""

            ' Key of the archived file returned by SalvaFile; a value of zero or less makes the
            ' function fail.
            Dim KeyFileCreato As Integer = 0

            'tentativo di recupero ddt

            Dim objTestataDDT_Letta As New FunzioniDDTVendita.TestataDDTVendita

            Dim objRigaDDT_Letta As New FunzioniDDTVendita.RigaDDT

            Dim objElementiDestinatarioMerce As New FunzioniElementi.AnagraficaElementi
            Dim objElementiIntestatario As FunzioniElementi.AnagraficaElementi
            Dim objElementiTrasportatore As FunzioniElementi.AnagraficaElementi
            Dim objElementiConsorzio As New FunzioniElementi.AnagraficaElementi

            Dim objNazione As New FunzioniAnagrafiche.Nazione
            Dim objIndirizzoDestinazioneMerce As New FunzioniElementi.AnagraficaIndirizzo

            Dim objProdotto As New FunzioniProdotti.Prodotto
            Dim objProdottoRigaDDT As New FunzioniProdotti.Prodotto
            Dim objProdottoPadre As New FunzioniProdotti.Prodotto
            Dim objProdottoConfezione As New FunzioniProdotti.Prodotto

            Dim objReferenzaProdotto As New FunzioniProdotti.ReferenzaProdotto

            Dim LineaEDIPartitaIva As String = ""
            Dim objListNote As ArrayList = Nothing
            Dim objUnitaMisura As New FunzioniAnagrafiche.UnitaMisura

            Dim objListNoteRigaDDT_letta As ArrayList = Nothing
            Dim objListRife As ArrayList = Nothing
            Dim objListTestatePackingList As New FunzioniPackingList.TestataPackingList
            Dim PercorsoDestinazione As String = ""
            Dim strmRdr As IO.StreamWriter = Nothing

            ' Per-call caches: GS1 packaging codes keyed by packaging product code, and units of
            ' measure keyed by unit code. Each repeated code is looked up only once per message.
            Dim HashCodifcheGS1 As New Hashtable
            Dim HashcodiUnitaMisura As New Hashtable

            ' Counts the segments from UNH up to and including UNT, and ends up as the count in
            ' the UNT segment. UNB and UNZ are not counted.
            Dim IndiceLinea As Integer = 0
            Dim IndiceConfezione As Integer = 0
            Dim CodificaGS1ImballoLetta As String = ""

            Dim dbReplicaComm As Odbc.OdbcCommand = Nothing
            Dim dbReplicaDataAdapter As Odbc.OdbcDataAdapter = Nothing
            Dim dbReplicaDatatable As DataTable = Nothing
            Dim dbReplicadr As IEnumerator(Of DataRow) = Nothing
            Dim queryInfo As String = ""

            ' An empty key, the text "null" or a key of zero or less skips all work and returns
            ' "". A non-numeric key makes Integer.Parse throw, and the Catch returns that message.
            If KDoc.Trim <> "" AndAlso KDoc.Trim <> "null" AndAlso Integer.Parse(KDoc.Trim) > 0 Then
                IndiceLinea = 0
                CodificaGS1ImballoLetta = ""
                objTestataDDT_Letta = objFunzioniDDTVendita.RecuperaTestataDDTVendita(DBDataRead, CInt(KDoc))
                ' A Chiave of zero or less means no header was found for the key; the error text
                ' carries the requested key.
                If objTestataDDT_Letta.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDdtVendita_" & KDoc)
                ' All header notes are loaded in HTML mode. Further down they are scanned for the
                ' customer's order reference.
                objListNote = objFunzioniDDTVendita.RecuperaNoteTestataDDTVendita(DBDataRead, objTestataDDT_Letta.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

                ' HashElementi belongs to the caller and is filled here. Later calls reuse any
                ' party already loaded, keyed by its trimmed code. A party whose Codice comes back
                ' empty aborts the file.
                If HashElementi.ContainsKey(objTestataDDT_Letta.IntestatarioOriginale.Trim) = False Then
                    HashElementi.Add(objTestataDDT_Letta.IntestatarioOriginale.Trim, objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, objTestataDDT_Letta.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False))
                End If
                objElementiDestinatarioMerce = HashElementi(objTestataDDT_Letta.IntestatarioOriginale.Trim)
                If objElementiDestinatarioMerce.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & objTestataDDT_Letta.IntestatarioOriginale)

                ' The invoicing customer is the one whose Consorzio field, if set, causes a third
                ' party record to be loaded and checked.
                If HashElementi.ContainsKey(objTestataDDT_Letta.ClienteFatturazione.Trim) = False Then
                    HashElementi.Add(objTestataDDT_Letta.ClienteFatturazione.Trim, objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, objTestataDDT_Letta.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False))
                End If
                objElementiIntestatario = HashElementi(objTestataDDT_Letta.ClienteFatturazione.Trim)
                If objElementiIntestatario.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & objTestataDDT_Letta.ClienteFatturazione)
                If objElementiIntestatario.Consorzio.Trim <> "" Then
                    If HashElementi.ContainsKey(objElementiIntestatario.Consorzio.Trim) = False Then
                        HashElementi.Add(objElementiIntestatario.Consorzio.Trim, objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, objElementiIntestatario.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False))
                    End If
                    objElementiConsorzio = HashElementi(objElementiIntestatario.Consorzio.Trim)
                    If objElementiConsorzio.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & objElementiIntestatario.Consorzio)
                End If

                ' The carrier is loaded only when the header names one. The carrier NAD below is
                ' written under the same condition, so the variable is never read unassigned.
                If objTestataDDT_Letta.Vettore.Trim <> "" Then
                    If HashElementi.ContainsKey(objTestataDDT_Letta.Vettore.Trim) = False Then
                        HashElementi.Add(objTestataDDT_Letta.Vettore.Trim, objFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, objTestataDDT_Letta.Vettore, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False))
                    End If
                    objElementiTrasportatore = HashElementi(objTestataDDT_Letta.Vettore.Trim)
                    If objElementiTrasportatore.Codice.Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & objTestataDDT_Letta.Vettore)
                End If

                ' A delivery note without a packing list cannot be described package by package,
                ' so the function stops here with an error.
                objListTestatePackingList = funzioniPackingList.RecuperaPackingListDaChiaveDDT(DBDataRead, objTestataDDT_Letta.Chiave, TelnoVan.TelnoVan.TipoDDT.Vendita)
                If objListTestatePackingList.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingListDaChiaveDDT_" & objTestataDDT_Letta.Chiave)
                PercorsoDestinazione = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "")
                ' The file is named after the delivery-note number. FileMode.Create replaces any
                ' earlier file with the same name in that folder.
                PercorsoDestinazione = PercorsoDestinazione & "DESADV_" & objTestataDDT_Letta.NumeroDDT & ".txt"
                FilestreamOut = New System.IO.FileStream(PercorsoDestinazione, IO.FileMode.Create, System.IO.FileAccess.Write)
                ' Text is written as Windows-1252 through a writer that wraps the stream; the
                ' writer is closed before the stream further down.
                strmRdr = New IO.StreamWriter(FilestreamOut, System.Text.Encoding.GetEncoding(1252))

                ' A provisional value only. The goods-recipient NAD below replaces it with either
                ' the alternative address or the first address of the original recipient.
                objIndirizzoDestinazioneMerce = objElementiIntestatario.Indirizzi(0)

                LineaEDIPartitaIva = ""

                '' LINEA DI TESTATA -UNB 
                StringaEDI = "UNB" & separatore
                ' UNB interchange header: syntax UNOA level 2, the sender from the flow
                ' configuration with qualifier ZZ, and a fixed recipient identifier with qualifier
                ' 14.
                StringaEDI = StringaEDI & "UNOA:2" & separatore
                StringaEDI = StringaEDI & ObjAnagraficaFlusso.IndirizzoUNBMitt & ":ZZ" & separatore
                StringaEDI = StringaEDI & "5450534000000" & divisore & "14"
                StringaEDI = StringaEDI & separatore
                ' Preparation date as yyMMdd and time as HHmm, taken from the machine clock when
                ' the file is written.
                StringaEDI = StringaEDI & System.DateTime.Now.ToString("yyMMdd") & divisore
                StringaEDI = StringaEDI & System.DateTime.Now.ToString("HHmm") & separatore
                ' The delivery-note key is the interchange control reference. UNZ repeats the same
                ' value, and EANCOM is written five elements further on as the application
                ' reference.
                StringaEDI = StringaEDI & objTestataDDT_Letta.Chiave & separatore & separatore & separatore & separatore & separatore
                StringaEDI = StringaEDI & "EANCOM" & chiusura
                strmRdr.WriteLine(StringaEDI)

                ' This increment counts the UNH written next. Each later segment adds one before
                ' or after it is written, so UNT holds the full message segment count.
                IndiceLinea = IndiceLinea + 1

                '' LINEA DI TESTATA -UNH
                StringaEDI = "UNH" & separatore
                ' The delivery-note key is also the message reference, which UNT repeats at the
                ' end.
                StringaEDI = StringaEDI & objTestataDDT_Letta.Chiave & separatore
                StringaEDI = StringaEDI & "DESADV" & divisore
                StringaEDI = StringaEDI & "D" & divisore
                StringaEDI = StringaEDI & "96A" & divisore
                StringaEDI = StringaEDI & "UN" & divisore
                StringaEDI = StringaEDI & "EAN005"
                StringaEDI = StringaEDI & chiusura
                strmRdr.WriteLine(StringaEDI)

                IndiceLinea = IndiceLinea + 1

                '' LINEA DI TESTATA -BGM
                StringaEDI = "BGM" & separatore
                ' BGM carries the document code 351 and the delivery-note number as document
                ' number. The final element is 9.
                StringaEDI = StringaEDI & "351" & separatore
                StringaEDI = StringaEDI & objTestataDDT_Letta.NumeroDDT & separatore
                StringaEDI = StringaEDI & "9" & chiusura
                strmRdr.WriteLine(StringaEDI)

                IndiceLinea = IndiceLinea + 1

                '' LINEA DI TESTATA -DTM
                StringaEDI = "DTM" & separatore
                ' The first DTM always carries today's date in CCYYMMDD form, marked by format
                ' code 102.
                StringaEDI = StringaEDI & "137" & divisore
                StringaEDI = StringaEDI & System.DateTime.Now.ToString("yyyyMMdd") & divisore
                StringaEDI = StringaEDI & "102" & chiusura
                strmRdr.WriteLine(StringaEDI)

                ' A ship date whose Year is 1 is the DateTime default, meaning it was never set,
                ' so no DTM is written for it.
                If objTestataDDT_Letta.DataOraSpedizione.Year > 1 Then
                    IndiceLinea = IndiceLinea + 1
                    '' LINEA DI TESTATA -DTM
                    StringaEDI = "DTM" & separatore
                    StringaEDI = StringaEDI & "11" & divisore
                    StringaEDI = StringaEDI & objTestataDDT_Letta.DataOraSpedizione.ToString("yyyyMMdd") & divisore
                    StringaEDI = StringaEDI & "102" & chiusura
                    strmRdr.WriteLine(StringaEDI)
                End If

                ' DataConsegna is written as stored, with no reformatting. It must therefore
                ' already be CCYYMMDD text to match the 102 format code that follows it.
                If Utility.IsDate(objTestataDDT_Letta.DataConsegna) = True Then
                    IndiceLinea = IndiceLinea + 1
                    '' LINEA DI TESTATA -DTM
                    StringaEDI = "DTM" & separatore
                    StringaEDI = StringaEDI & "132" & divisore
                    StringaEDI = StringaEDI & objTestataDDT_Letta.DataConsegna & divisore
                    StringaEDI = StringaEDI & "102" & chiusura
                    strmRdr.WriteLine(StringaEDI)
                End If

                IndiceLinea = IndiceLinea + 1

                '' LINEA DI TESTATA - RFF
                StringaEDI = "RFF" & separatore
                StringaEDI = StringaEDI & "DQ" & divisore
                StringaEDI = StringaEDI & objTestataDDT_Letta.NumeroDDT & chiusura
                strmRdr.WriteLine(StringaEDI)

                If objListNote IsNot Nothing AndAlso objListNote.Count > 0 Then
                    For Each objNota As FunzioniCommenti.Nota In objListNote
                        ' Only notes that start with "*IAS*" and contain "RIFERIMENTO VOSTRO
                        ' ORDINE" give an order reference. The 11 characters starting at index 34
                        ' become an RFF ON. A matching note shorter than 45 characters makes
                        ' Substring throw, ending the whole file with that error. Each matching
                        ' note adds its own RFF.
                        If objNota.pa.Trim.ToString.StartsWith("*IAS*") = True AndAlso objNota.pa.Trim.ToString.IndexOf("RIFERIMENTO VOSTRO ORDINE") <> -1 Then
                            Dim numOrdine As String = objNota.pa.Trim.ToString.Substring(34, 11)
                            IndiceLinea = IndiceLinea + 1
                            '' LINEA DI TESTATA - RFF
                            StringaEDI = "RFF" & separatore
                            StringaEDI = StringaEDI & "ON" & divisore
                            StringaEDI = StringaEDI & Utility.ValidateString(numOrdine) & chiusura
                            strmRdr.WriteLine(StringaEDI)
                        End If
                    Next
                End If

                'LINEA DI TESTATA NAD venditore 
                IndiceLinea = IndiceLinea + 1
                StringaEDI = "NAD" & separatore
                StringaEDI = StringaEDI & "SU" & separatore
                ' Looks up the two-letter prefix of the company's country. Replace removes every
                ' occurrence of that prefix from the VAT number. For example, prefix "IT" turns
                ' "IT01234567890" into "01234567890". If several rows match, the last one is kept.
                If ObjAzienda.Nazione > 0 Then
                    queryInfo = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                    dbReplicaComm = New Odbc.OdbcCommand(queryInfo, DBDataRead)
                    dbReplicaComm.Parameters.AddWithValue("CODICE", ObjAzienda.Nazione.ToString)
                    dbReplicaDataAdapter = New Odbc.OdbcDataAdapter(dbReplicaComm)
                    dbReplicaDatatable = New DataTable
                    dbReplicaDataAdapter.Fill(dbReplicaDatatable)
                    dbReplicadr = dbReplicaDatatable.Rows.GetEnumerator
                    While dbReplicadr.MoveNext()
                        LineaEDIPartitaIva = dbReplicadr.Current("PREFISSONAZIONE2").Trim()
                    End While
                End If
                ' The supplier NAD carries only the identifier, followed by "::9", and no name or
                ' address.
                StringaEDI = StringaEDI & If(LineaEDIPartitaIva <> "", ObjAzienda.PartitaIva.Replace(LineaEDIPartitaIva, ""), ObjAzienda.PartitaIva) & divisore & divisore & "9"
                StringaEDI = StringaEDI & chiusura
                strmRdr.WriteLine(StringaEDI)

                'LINEA DI TESTATA NAD destinatario merce
                IndiceLinea = IndiceLinea + 1
                StringaEDI = "NAD" & separatore
                StringaEDI = StringaEDI & "DP" & separatore
                ' A non-empty IndirizzoAlternativo is taken as a numeric address key, and CInt
                ' throws if it is not a number. Otherwise the first address of the original
                ' recipient is used.
                If objTestataDDT_Letta.IndirizzoAlternativo <> "" Then
                    objIndirizzoDestinazioneMerce = objFunzioniElementi.PrelevaAnagraficaIndirizzo(DBDataRead, CInt(objTestataDDT_Letta.IndirizzoAlternativo))
                Else
                    objIndirizzoDestinazioneMerce = objElementiDestinatarioMerce.Indirizzi(0)
                End If
                ' When there is no GLN the identifier stays empty but "::9" is still written. For
                ' example, the segment starts "NAD+DP+::9+".
                If objIndirizzoDestinazioneMerce.Codice > 0 AndAlso objIndirizzoDestinazioneMerce.CodiceGLN.Trim <> "" Then
                    StringaEDI = StringaEDI & objIndirizzoDestinazioneMerce.CodiceGLN.Trim & divisore & divisore & "9"
                Else
                    StringaEDI = StringaEDI & divisore & divisore & "9"
                End If
                StringaEDI = StringaEDI & separatore
                ' Name, street with house number, town and province pass through
                ' Utility.ValidateString, while the postcode is written as it is. A country prefix
                ' is appended only when the address has a country code above zero.
                StringaEDI = StringaEDI & Utility.ValidateString(objElementiDestinatarioMerce.RagioneSociale) & separatore
                StringaEDI = StringaEDI & Utility.ValidateString((objIndirizzoDestinazioneMerce.Via & " " & objIndirizzoDestinazioneMerce.Civico).Trim) & separatore
                StringaEDI = StringaEDI & Utility.ValidateString(objIndirizzoDestinazioneMerce.Localita) & separatore
                StringaEDI = StringaEDI & Utility.ValidateString(objIndirizzoDestinazioneMerce.Provincia) & separatore
                StringaEDI = StringaEDI & objIndirizzoDestinazioneMerce.CAP & separatore
                If objIndirizzoDestinazioneMerce.Nazione > 0 Then
                    queryInfo = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                    dbReplicaComm = New Odbc.OdbcCommand(queryInfo, DBDataRead)
                    dbReplicaComm.Parameters.AddWithValue("CODICE", objIndirizzoDestinazioneMerce.Nazione.ToString)
                    dbReplicaDataAdapter = New Odbc.OdbcDataAdapter(dbReplicaComm)
                    dbReplicaDatatable = New DataTable
                    dbReplicaDataAdapter.Fill(dbReplicaDatatable)
                    dbReplicadr = dbReplicaDatatable.Rows.GetEnumerator
                    While dbReplicadr.MoveNext()
                        StringaEDI = StringaEDI & dbReplicadr.Current("PREFISSONAZIONE2").Trim()
                    End While
                End If
                StringaEDI = StringaEDI & chiusura
                strmRdr.WriteLine(StringaEDI)

                'LINEA DI TESTATA NAD vettore 
                If objTestataDDT_Letta.Vettore.Trim <> "" Then
                    IndiceLinea = IndiceLinea + 1
                    StringaEDI = "NAD" & separatore
                    StringaEDI = StringaEDI & "CA" & separatore
                    StringaEDI = StringaEDI & Utility.ValidateString(objElementiTrasportatore.RagioneSociale.Trim)
                    StringaEDI = StringaEDI & chiusura
                    strmRdr.WriteLine(StringaEDI)
                End If

                Dim objMagazzino As New FunzioniMagazzino.Magazzino
                Dim objIndirizzoMagazzino As New FunzioniMagazzino.AnagraficaIndirizzo
                ' A ship-from NAD is added only when the delivery note's warehouse is found. It
                ' uses the first address returned for that warehouse.
                objMagazzino = funzioniMagazzino.RecuperaInformazioniMazzino(DBDataRead, objTestataDDT_Letta.Magazzino)
                If objMagazzino.Codice.IsNotEmpty Then
                    IndiceLinea = IndiceLinea + 1
                    StringaEDI = "NAD" & separatore
                    StringaEDI = StringaEDI & "SF" & separatore
                    objIndirizzoMagazzino = funzioniMagazzino.PrelevaAnagraficaIndirizzi(DBDataRead, objMagazzino.Codice)(0)
                    If objIndirizzoMagazzino.Codice > 0 AndAlso objIndirizzoMagazzino.CodiceGLN.Trim <> "" Then
                        StringaEDI = StringaEDI & objIndirizzoMagazzino.CodiceGLN.Trim & divisore & divisore & "9"
                    Else
                        StringaEDI = StringaEDI & divisore & divisore & "9"
                    End If
                    ' Two separators in a row leave the name element empty; the street follows as
                    ' the next element.
                    StringaEDI = StringaEDI & separatore
                    StringaEDI = StringaEDI & separatore
                    StringaEDI = StringaEDI & Utility.ValidateString((objIndirizzoMagazzino.Via & " " & objIndirizzoMagazzino.Civico).Trim) & separatore
                    StringaEDI = StringaEDI & Utility.ValidateString(objIndirizzoMagazzino.Localita) & separatore
                    StringaEDI = StringaEDI & Utility.ValidateString(objIndirizzoMagazzino.Provincia) & separatore
                    StringaEDI = StringaEDI & objIndirizzoMagazzino.CAP & separatore
                    If objIndirizzoMagazzino.Nazione > 0 Then
                        queryInfo = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                        dbReplicaComm = New Odbc.OdbcCommand(queryInfo, DBDataRead)
                        dbReplicaComm.Parameters.AddWithValue("CODICE", objIndirizzoMagazzino.Nazione.ToString)
                        dbReplicaDataAdapter = New Odbc.OdbcDataAdapter(dbReplicaComm)
                        dbReplicaDatatable = New DataTable
                        dbReplicaDataAdapter.Fill(dbReplicaDatatable)
                        dbReplicadr = dbReplicaDatatable.Rows.GetEnumerator
                        While dbReplicadr.MoveNext()
                            StringaEDI = StringaEDI & dbReplicadr.Current("PREFISSONAZIONE2").Trim()
                        End While
                    End If
                    StringaEDI = StringaEDI & chiusura
                    strmRdr.WriteLine(StringaEDI)
                End If


                ' LineaCorrente numbers LIN segments across the whole message.
                ' NumeroLineaCodiceProdotto numbers CPS levels, and the first CPS is always level
                ' 1.
                Dim LineaCorrente As Integer = 0
                Dim NumeroLineaCodiceProdotto As Integer = 0

                NumeroLineaCodiceProdotto = NumeroLineaCodiceProdotto + 1

                IndiceLinea = IndiceLinea + 1
                StringaEDI = "CPS" & separatore
                StringaEDI = StringaEDI & NumeroLineaCodiceProdotto & chiusura
                strmRdr.WriteLine(StringaEDI)

                IndiceLinea = IndiceLinea + 1
                StringaEDI = "PAC" & separatore
                StringaEDI = StringaEDI & separatore
                StringaEDI = StringaEDI & "50" & separatore
                ' CodificaGS1ImballoLetta is still "" here, so this segment is always written as
                ' "PAC++50+::9'".
                StringaEDI = StringaEDI & CodificaGS1ImballoLetta & divisore
                StringaEDI = StringaEDI & divisore
                StringaEDI = StringaEDI & "9" & chiusura
                strmRdr.WriteLine(StringaEDI)


                Dim codiceProdottoImportato As String = ""
                Dim codiceComponenteImportato As String = ""
                Dim codiceImballoImportato As String = ""
                Dim ListaColliSSCC As SortedList = Nothing
                Dim ListaRighePlSSCC As ArrayList = Nothing

                ' Read as a sorted list of pallets. Each pallet holds a sorted list of packages,
                ' and each package holds an ArrayList of packing-list rows. Both pallet and
                ' package keys contain a "-" with an integer after it. An empty or missing list
                ' writes no CPS beyond level 1.
                Dim hashtableSSCC As SortedList = funzioniPackingList.RecuperaHashPalletColliRighePackingList(DBDataRead, objListTestatePackingList.Chiave)
                If hashtableSSCC IsNot Nothing AndAlso hashtableSSCC.Count > 0 Then
                    Dim ChiaveSSCC As IDictionaryEnumerator = hashtableSSCC.GetEnumerator
                    While ChiaveSSCC.MoveNext
                        Dim current As DictionaryEntry = ChiaveSSCC.Current
                        ListaColliSSCC = current.Value
                        ' The pallet's packaging product comes from the TipoPallet of the first
                        ' row of its first package. It is read from the shared HashProdotti or
                        ' loaded and added there.
                        codiceImballoImportato = ListaColliSSCC.Values(0)(0).TipoPallet
                        If HashProdotti.ContainsKey(codiceImballoImportato.Trim) Then
                            objProdottoPadre = HashProdotti(codiceImballoImportato.Trim)
                        Else
                            objProdottoPadre = objFunzioniProdotti.PrelevaProdotto(DBDataRead, codiceImballoImportato.Trim, False, False)
                            If objProdottoPadre.Codice.Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & codiceImballoImportato.Trim)
                            HashProdotti.Add(objProdottoPadre.Codice.Trim, objProdottoPadre)
                        End If

                        ' The GS1 packaging code comes from an_prod_pimb, keyed by product code. A
                        ' product with no code aborts the file, because PAC needs it.
                        If HashCodifcheGS1.ContainsKey(objProdottoPadre.Codice.Trim) = True Then
                            CodificaGS1ImballoLetta = HashCodifcheGS1(objProdottoPadre.Codice.Trim)
                        Else
                            CodificaGS1ImballoLetta = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", objProdottoPadre.Codice.Trim, "CODEPRODOTTO", "CODEGS1", True, Nothing, "", -1)
                            If CodificaGS1ImballoLetta.Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & objProdottoPadre.Codice.Trim)
                            HashCodifcheGS1.Add(objProdottoPadre.Codice.Trim, CodificaGS1ImballoLetta)
                        End If

                        ' Each pallet gets the next CPS number with parent 1. For example, the
                        ' first pallet is "CPS+2+1'", and its packages become "CPS+3+2'",
                        ' "CPS+4+2'", and so on.
                        NumeroLineaCodiceProdotto = NumeroLineaCodiceProdotto + 1
                        IndiceLinea = IndiceLinea + 1
                        '' CPS PALLET
                        StringaEDI = "CPS" & separatore
                        StringaEDI = StringaEDI & NumeroLineaCodiceProdotto & separatore
                        StringaEDI = StringaEDI & "1"
                        StringaEDI = StringaEDI & chiusura
                        strmRdr.WriteLine(StringaEDI)

                        IndiceLinea = IndiceLinea + 1
                        ''PAC PALLET
                        StringaEDI = "PAC" & separatore & "1"
                        StringaEDI = StringaEDI & separatore
                        StringaEDI = StringaEDI & separatore
                        StringaEDI = StringaEDI & CodificaGS1ImballoLetta
                        StringaEDI = StringaEDI & chiusura
                        strmRdr.WriteLine(StringaEDI)

                        '' linea pci PALLET
                        IndiceLinea = IndiceLinea + 1
                        StringaEDI = "PCI" & separatore
                        StringaEDI = StringaEDI & "33E" & chiusura
                        strmRdr.WriteLine(StringaEDI)

                        'linea GIN PALLET
                        IndiceLinea = IndiceLinea + 1
                        StringaEDI = "GIN" & separatore
                        StringaEDI = StringaEDI & "BJ" & separatore
                        ' The pallet SSCC is built from the packing-list number and the integer
                        ' after the "-" in the pallet key. For example, a key ending "-3" gives
                        ' pallet 3. The "(00)" label is removed so only the digits are written
                        ' after GIN+BJ.
                        StringaEDI = StringaEDI & funzioniEtichette.CostruisciSSCC(objListTestatePackingList.Numero, CInt(current.Key.ToString.Split(New Char() {"-"c})(1)), FunzioniEtichette.TipoSSCC.Pallet).Replace("(00)", "") & chiusura
                        strmRdr.WriteLine(StringaEDI)

                        '' indice del pallet
                        IndiceConfezione = NumeroLineaCodiceProdotto

                        ' Before this loop IndiceConfezione is set to the pallet's CPS number, so
                        ' every package in this loop names that pallet as its parent level.
                        For Each SSCC As DictionaryEntry In current.Value

                            ListaRighePlSSCC = SSCC.Value
                            ' The package's own packaging product is taken from the
                            ' ComponenteImballo of its first row. It gets its own GS1 code for the
                            ' package PAC, looked up through the same caches as the pallet.
                            codiceComponenteImportato = ListaRighePlSSCC.Item(0).ComponenteImballo

                            If HashProdotti.ContainsKey(codiceComponenteImportato.Trim) Then
                                objProdottoConfezione = HashProdotti(codiceComponenteImportato.Trim)
                            Else
                                objProdottoConfezione = objFunzioniProdotti.PrelevaProdotto(DBDataRead, codiceComponenteImportato.Trim, False, False)
                                If objProdottoConfezione.Codice.Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & codiceComponenteImportato.Trim)
                                HashProdotti.Add(objProdottoConfezione.Codice.Trim, objProdottoConfezione)
                            End If

                            If HashCodifcheGS1.ContainsKey(objProdottoConfezione.Codice.Trim) = True Then
                                CodificaGS1ImballoLetta = HashCodifcheGS1(objProdottoConfezione.Codice.Trim)
                            Else
                                CodificaGS1ImballoLetta = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", objProdottoConfezione.Codice.Trim, "CODEPRODOTTO", "CODEGS1", True, Nothing, "", -1)
                                If CodificaGS1ImballoLetta.Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & objProdottoConfezione.Codice.Trim)
                                HashCodifcheGS1.Add(objProdottoConfezione.Codice.Trim, CodificaGS1ImballoLetta)
                            End If

                            NumeroLineaCodiceProdotto = NumeroLineaCodiceProdotto + 1
                            IndiceLinea = IndiceLinea + 1
                            '' CPS COLLO
                            StringaEDI = "CPS" & separatore
                            StringaEDI = StringaEDI & NumeroLineaCodiceProdotto & separatore
                            StringaEDI = StringaEDI & IndiceConfezione
                            StringaEDI = StringaEDI & chiusura
                            strmRdr.WriteLine(StringaEDI)

                            IndiceLinea = IndiceLinea + 1
                            ''PAC COLLO
                            StringaEDI = "PAC" & separatore & "1"
                            StringaEDI = StringaEDI & separatore
                            StringaEDI = StringaEDI & separatore
                            StringaEDI = StringaEDI & CodificaGS1ImballoLetta & chiusura
                            strmRdr.WriteLine(StringaEDI)

                            '' linea pci COLLO
                            IndiceLinea = IndiceLinea + 1
                            StringaEDI = "PCI" & separatore
                            StringaEDI = StringaEDI & "33E" & chiusura
                            strmRdr.WriteLine(StringaEDI)

                            'linea GIN COLLO
                            IndiceLinea = IndiceLinea + 1
                            StringaEDI = "GIN" & separatore
                            StringaEDI = StringaEDI & "BJ" & separatore
                            ' The package SSCC uses the Colli type and the integer after the "-"
                            ' in the package key, again with the "(00)" label removed.
                            StringaEDI = StringaEDI & funzioniEtichette.CostruisciSSCC(objListTestatePackingList.Numero, CInt(SSCC.Key.ToString.Split(New Char() {"-"c})(1)), FunzioniEtichette.TipoSSCC.Colli).Replace("(00)", "") & chiusura
                            strmRdr.WriteLine(StringaEDI)

                            ' The package-level LIN uses the product of the first row only. Each
                            ' row then gets its own LIN below, with LineaCorrente continuing the
                            ' same count.
                            codiceProdottoImportato = ListaRighePlSSCC.Item(0).CodiceProdotto
                            If HashProdotti.ContainsKey(codiceProdottoImportato.Trim) Then
                                objProdotto = HashProdotti(codiceProdottoImportato.Trim)
                            Else
                                objProdotto = objFunzioniProdotti.PrelevaProdotto(DBDataRead, codiceProdottoImportato.Trim, False, False)
                                If objProdotto.Codice.Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & codiceProdottoImportato.Trim)
                                HashProdotti.Add(objProdotto.Codice.Trim, objProdotto)
                            End If


                            LineaCorrente = LineaCorrente + 1
                            IndiceLinea = IndiceLinea + 1
                            StringaEDI = "LIN" & separatore
                            StringaEDI = StringaEDI & LineaCorrente & separatore & separatore
                            ' With the CodiceEAN setting, a non-empty Ean13 is used as it stands.
                            ' Every other case writes the product code followed by its computed
                            ' EAN-13 check digit.
                            Select Case ObjAnagraficaFlusso.TipoCodiceProdotto
                                Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceProdotto
                                    StringaEDI = StringaEDI & objProdotto.Codice.Trim & objFunzioniProdotti.CalcolaEan13_checkDigit(objProdotto.Codice.Trim) & divisore
                                Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceEAN
                                    If objProdotto.Ean13.Trim.IsNotEmpty() Then
                                        StringaEDI = StringaEDI & objProdotto.Ean13.Trim & divisore
                                    Else
                                        StringaEDI = StringaEDI & objProdotto.Codice.Trim & objFunzioniProdotti.CalcolaEan13_checkDigit(objProdotto.Codice.Trim) & divisore
                                    End If
                                Case Else
                                    StringaEDI = StringaEDI & objProdotto.Codice.Trim & objFunzioniProdotti.CalcolaEan13_checkDigit(objProdotto.Codice.Trim) & divisore
                            End Select
                            StringaEDI = StringaEDI & "EN" & chiusura
                            strmRdr.WriteLine(StringaEDI)

                            IndiceLinea = IndiceLinea + 1
                            '' linea imd 
                            StringaEDI = "IMD" & separatore
                            StringaEDI = StringaEDI & separatore
                            StringaEDI = StringaEDI & "GEN" & separatore
                            StringaEDI = StringaEDI & "TU" & divisore
                            StringaEDI = StringaEDI & divisore
                            StringaEDI = StringaEDI & "9"
                            StringaEDI = StringaEDI & chiusura
                            strmRdr.WriteLine(StringaEDI)

                            IndiceLinea = IndiceLinea + 1
                            ''linea qty colli 
                            StringaEDI = "QTY" & separatore
                            ' QTY 12 states one piece, which is the package itself. QTY 59 carries
                            ' the sum of the row quantities with the decimals cut off. For
                            ' example, rows of 2.5 and 3 give 5.
                            StringaEDI = StringaEDI & "12" & divisore
                            StringaEDI = StringaEDI & "1" & divisore
                            StringaEDI = StringaEDI & "PCE" & chiusura
                            strmRdr.WriteLine(StringaEDI)

                            IndiceLinea = IndiceLinea + 1
                            ''qty prodotti
                            StringaEDI = "QTY" & separatore
                            StringaEDI = StringaEDI & "59" & divisore

                            ''la quantità dei prodotti contenuti nell'imballo
                            Dim quantita As Decimal = 0

                            For Each RigaPL As FunzioniPackingList.RigaPackingList In SSCC.Value
                                quantita = quantita + RigaPL.QuantitaAssociata
                            Next

                            StringaEDI = StringaEDI & Math.Truncate(quantita) & divisore
                            StringaEDI = StringaEDI & "PCE" & chiusura
                            strmRdr.WriteLine(StringaEDI)


                            ' The delivery address of the package is read from the first row's
                            ' CodIndiCons.
                            If ListaRighePlSSCC.Item(0).CodIndiCons > 0 Then
                                objIndirizzoDestinazioneMerce = objFunzioniElementi.PrelevaAnagraficaIndirizzo(DBDataRead, CInt(ListaRighePlSSCC.Item(0).CodIndiCons))
                            Else
                                objIndirizzoDestinazioneMerce = Nothing
                            End If

                            ' A LOC+7 is written for an address found with a code above zero whose
                            ' Nota does not start with "0001".
                            If objIndirizzoDestinazioneMerce.Codice > 0 AndAlso Not objIndirizzoDestinazioneMerce.Nota.Trim.StartsWith("0001") Then
                                IndiceLinea = IndiceLinea + 1
                                StringaEDI = "LOC" & separatore
                                StringaEDI = StringaEDI & "7" & separatore
                                ' With a store code the location reads "code::89:", and without
                                ' one it reads ":::". The text that follows combines the address
                                ' description with street, number and town, cut to 70 characters.
                                If objIndirizzoDestinazioneMerce.CodiceNegozio.Trim <> "" Then
                                    StringaEDI = StringaEDI & objIndirizzoDestinazioneMerce.CodiceNegozio.Trim & divisore
                                    StringaEDI = StringaEDI & divisore
                                    StringaEDI = StringaEDI & "89" & divisore
                                Else
                                    StringaEDI = StringaEDI & divisore
                                    StringaEDI = StringaEDI & divisore
                                    StringaEDI = StringaEDI & divisore
                                End If
                                Dim indirizzoCollo As String = Utility.ValidateString(objIndirizzoDestinazioneMerce.Descrizione & " " & (objIndirizzoDestinazioneMerce.Via & " " & objIndirizzoDestinazioneMerce.Civico & " " & objIndirizzoDestinazioneMerce.Localita).Trim)
                                If (indirizzoCollo.Trim.Length > 70) Then
                                    indirizzoCollo = indirizzoCollo.Trim.Substring(0, 70)
                                End If
                                StringaEDI = StringaEDI & indirizzoCollo
                                StringaEDI = StringaEDI & chiusura
                                strmRdr.WriteLine(StringaEDI)
                            End If

                            ' Each packing-list row of the package writes its own LIN, IMD, QTY,
                            ' DTM, PCI and GIN group.
                            For Each riga As FunzioniPackingList.RigaPackingList In SSCC.Value
                                If HashProdotti.ContainsKey(riga.CodiceProdotto.Trim) Then
                                    objProdotto = HashProdotti(riga.CodiceProdotto.Trim)
                                Else
                                    objProdotto = objFunzioniProdotti.PrelevaProdotto(DBDataRead, riga.CodiceProdotto.Trim, False, False)
                                    If objProdotto.Codice.Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & riga.CodiceProdotto.Trim)
                                    HashProdotti.Add(objProdotto.Codice.Trim, objProdotto)
                                End If
                                LineaCorrente = LineaCorrente + 1
                                IndiceLinea = IndiceLinea + 1
                                StringaEDI = "LIN" & separatore
                                StringaEDI = StringaEDI & LineaCorrente & separatore & separatore
                                Select Case ObjAnagraficaFlusso.TipoCodiceProdotto
                                    Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceProdotto
                                        StringaEDI = StringaEDI & objProdotto.Codice.Trim & objFunzioniProdotti.CalcolaEan13_checkDigit(objProdotto.Codice.Trim) & divisore
                                    Case FunzioniAnagrafiche.TipoCodiceProdotto.CodiceEAN
                                        If objProdotto.Ean13.Trim.IsNotEmpty() Then
                                            StringaEDI = StringaEDI & objProdotto.Ean13.Trim & divisore
                                        Else
                                            StringaEDI = StringaEDI & objProdotto.Codice.Trim & objFunzioniProdotti.CalcolaEan13_checkDigit(objProdotto.Codice.Trim) & divisore
                                        End If
                                    Case Else
                                        StringaEDI = StringaEDI & objProdotto.Codice.Trim & objFunzioniProdotti.CalcolaEan13_checkDigit(objProdotto.Codice.Trim) & divisore
                                End Select
                                StringaEDI = StringaEDI & "EN" & chiusura
                                strmRdr.WriteLine(StringaEDI)

                                IndiceLinea = IndiceLinea + 1
                                StringaEDI = "IMD" & separatore
                                StringaEDI = StringaEDI & "F" & separatore
                                StringaEDI = StringaEDI & "GEN" & separatore
                                StringaEDI = StringaEDI & "CU" & divisore
                                StringaEDI = StringaEDI & divisore
                                StringaEDI = StringaEDI & "9" & divisore
                                ' "+" and ":" get the "?" release character so they do not split
                                ' the description. The result is cut to 70 characters, and all
                                ' trailing "?" are removed, so a cut inside a "?+" pair leaves no
                                ' dangling release character.
                                Dim descrProd As String = Utility.ValidateString(riga.DescrizioneProdotto.Trim.Replace("+", "?+").Replace(":", "?:"))
                                If (descrProd.ToString.Length > 70) Then
                                    descrProd = descrProd.Substring(0, 70)
                                End If
                                If descrProd.Trim.EndsWith("?") = True Then
                                    descrProd = descrProd.Trim.TrimEnd("?"c)
                                End If
                                StringaEDI = StringaEDI & descrProd
                                StringaEDI = StringaEDI & chiusura
                                strmRdr.WriteLine(StringaEDI)

                                IndiceLinea = IndiceLinea + 1
                                'linea qty prodotto
                                StringaEDI = "QTY" & separatore
                                StringaEDI = StringaEDI & "12" & divisore
                                ' The row quantity is written as it is, not truncated like the
                                ' package total, followed by the EDI code of the product's unit of
                                ' measure.
                                StringaEDI = StringaEDI & riga.QuantitaAssociata & divisore
                                ' The unit cache is filled under the Codice returned by the lookup
                                ' but read under the product's unit code. Units with no Codice
                                ' abort the file.
                                If HashcodiUnitaMisura.ContainsKey(objProdotto.UnitaMisura.Trim) = False Then
                                    objUnitaMisura = objFunzioniAnagrafiche.RecuperaUnitaMisura(DBDataRead, objProdotto.UnitaMisura.Trim)
                                    If objUnitaMisura.Codice.Trim = "" Then Throw New Exception("er_RecuperaUnitaMisura_" & objProdotto.UnitaMisura)
                                    HashcodiUnitaMisura.Add(objUnitaMisura.Codice.Trim, objUnitaMisura)
                                Else
                                    objUnitaMisura = CType(HashcodiUnitaMisura(objProdotto.UnitaMisura.Trim), FunzioniAnagrafiche.UnitaMisura)
                                End If
                                StringaEDI = StringaEDI & objUnitaMisura.CodiceEdi & chiusura
                                strmRdr.WriteLine(StringaEDI)

                                IndiceLinea = IndiceLinea + 1
                                '' linea DTM 
                                StringaEDI = "DTM" & separatore
                                ' DTM 36 and GIN BX both carry today's date rather than a value
                                ' read from the row.
                                StringaEDI = StringaEDI & "36" & divisore
                                StringaEDI = StringaEDI & System.DateTime.Now.ToString("yyyyMMdd") & divisore
                                StringaEDI = StringaEDI & "102" & chiusura
                                strmRdr.WriteLine(StringaEDI)

                                IndiceLinea = IndiceLinea + 1
                                StringaEDI = "PCI" & separatore
                                StringaEDI = StringaEDI & "36E" & chiusura
                                strmRdr.WriteLine(StringaEDI)

                                IndiceLinea = IndiceLinea + 1
                                StringaEDI = "GIN" & separatore
                                StringaEDI = StringaEDI & "BX" & separatore
                                StringaEDI = StringaEDI & System.DateTime.Now.ToString("yyyyMMdd") & chiusura
                                strmRdr.WriteLine(StringaEDI)
                            Next
                        Next

                    End While

                End If

                ' Gross weight, net weight, loose packages and pallet count each give a CNT
                ' segment only when the header value is non-zero.
                If objTestataDDT_Letta.PesoLordo <> 0 Then
                    IndiceLinea = IndiceLinea + 1
                    '' LINEA DI TESTATA -CNT
                    StringaEDI = "CNT" & separatore
                    StringaEDI = StringaEDI & "7" & divisore
                    StringaEDI = StringaEDI & objTestataDDT_Letta.PesoLordo & divisore
                    StringaEDI = StringaEDI & "KGM" & chiusura
                    strmRdr.WriteLine(StringaEDI)
                End If

                If objTestataDDT_Letta.PesoNetto <> 0 Then
                    IndiceLinea = IndiceLinea + 1
                    '' LINEA DI TESTATA -CNT
                    StringaEDI = "CNT" & separatore
                    StringaEDI = StringaEDI & "29" & divisore
                    StringaEDI = StringaEDI & objTestataDDT_Letta.PesoNetto & divisore
                    StringaEDI = StringaEDI & "KGM" & chiusura
                    strmRdr.WriteLine(StringaEDI)
                End If

                If objTestataDDT_Letta.ColliSfusi <> 0 Then
                    IndiceLinea = IndiceLinea + 1
                    '' LINEA DI TESTATA -CNT
                    StringaEDI = "CNT" & separatore
                    StringaEDI = StringaEDI & "11" & divisore
                    StringaEDI = StringaEDI & objTestataDDT_Letta.ColliSfusi & divisore
                    StringaEDI = StringaEDI & "PCE" & chiusura
                    strmRdr.WriteLine(StringaEDI)
                End If
                If objTestataDDT_Letta.Pallet <> 0 Then
                    IndiceLinea = IndiceLinea + 1
                    '' LINEA DI TESTATA -CNT
                    StringaEDI = "CNT" & separatore
                    StringaEDI = StringaEDI & "33" & divisore
                    StringaEDI = StringaEDI & objTestataDDT_Letta.Pallet & divisore
                    StringaEDI = StringaEDI & "PCE" & chiusura
                    strmRdr.WriteLine(StringaEDI)
                End If

                IndiceLinea = IndiceLinea + 1
                '' LINEA DI TESTATA -UNT
                StringaEDI = "UNT" & separatore
                ' IndiceLinea now counts every segment from UNH to this UNT inclusive, and UNT
                ' repeats the message reference set in UNH.
                StringaEDI = StringaEDI & IndiceLinea & separatore
                StringaEDI = StringaEDI & objTestataDDT_Letta.Chiave & chiusura
                strmRdr.WriteLine(StringaEDI)

                '' LINEA DI TESTATA -UNZ
                StringaEDI = "UNZ" & separatore & "1"
                StringaEDI = StringaEDI & separatore & objTestataDDT_Letta.Chiave
                StringaEDI = StringaEDI & chiusura
                strmRdr.WriteLine(StringaEDI)


                ' Closing the writer flushes the buffered text to the file before it is archived.
                ' The stream is closed again here and in Finally.
                strmRdr.Close()
                FilestreamOut.Close()

                ' The file is stored inside the caller's data and archive transactions, so
                ' committing or rolling back is left to the caller. The date is passed as an
                ' integer in yyyyMMdd form, for example 20240131.
                KeyFileCreato = objFunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "DESADV_" & objTestataDDT_Letta.NumeroDDT & ".txt", PercorsoDestinazione, 0, "", "DFLU", objTestataDDT_Letta.NumeroDDT, "", "", Login.Utente, 0, "txt", CInt(DateTime.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
                If KeyFileCreato <= 0 Then Throw New Exception("er_SalvaFile")

                ' Links the delivery-note key to the archived file key and the flow code under the
                ' "ddtvendita" type. A False result stops the function before the local file is
                ' deleted.
                If objFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, objTestataDDT_Letta.Chiave, KeyFileCreato, ObjAnagraficaFlusso.Codice, "ddtvendita") = False Then
                    Throw New Exception("er_InserisciDocFlussoEDI_" & KeyFileCreato)
                End If

                ' The local file is removed only after both the archive save and the link have
                ' succeeded.
                IO.File.Delete(PercorsoDestinazione)

            End If

            ' An empty string means success, and it is also returned when the document key was
            ' skipped at the start.
            Return ""

        Catch ex As Exception
            ' Any failure is logged with the current user and its message is returned. Messages
            ' starting with "er_" come from the checks above, and an empty message is replaced by
            ' "errore generico".
            Utility.LogRecord(ex, Login.Utente)
            If ex.Message.Trim <> "" Then
                Return ex.Message
            Else
                Return "errore generico"
            End If
        Finally
            ' Closes the stream when an exception left it open; this runs after the normal close
            ' too.
            If FilestreamOut IsNot Nothing Then FilestreamOut.Close()
        End Try
    End Function

End Class
