' Builds one EDIFACT DESADV dispatch advice text file for a single sales DDT, stores it in the
' document archive and links it to the DDT as an EDI flow. The method loads the DDT header and
' notes, the parties (holder, billing client, carrier) and the packing list tied to the DDT. It
' then writes segments in a fixed order: message header and references, name-and-address segments,
' a CPS hierarchy of pallets with the parcels (colli) on each, totals and the UNT trailer. Every
' segment written bumps NumSeg first, and UNT carries that count. The result string is empty on
' success and otherwise holds the error message.
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Web.HttpContext

Partial Public Class ReportFileEDI

    ''' <summary>
    ''' Genera un file EDI, formato EDI: DESADV(Dispatch advice message or Advanced ship notice), EDIFACT
    ''' </summary>
    ''' <param name="DBDataRead">database aziendale lettura</param>
    ''' <param name="DBData">database aziendale scrittura</param>
    ''' <param name="DBDataTran">transazione database aziendale scrittura</param>
    ''' <param name="DBArchivio">database archivio aziendale</param>
    ''' <param name="DBArchivioTran">transazione database archivio</param>
    ''' <param name="KDoc">chiave DDT</param>
    Public Function GeneraFile_SYVADEX_TORDELIXDdtVen(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal KDoc As String,
                                                ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String
        ' Declared outside the Try so the Finally block can still close the stream when an
        ' exception is thrown after the file was opened.
        Dim MyFileStream As FileStream = Nothing

        Try
            Dim MyFuncAnag As New FunzioniAnagrafiche(Login)
            Dim MyFunc As New FunzioniPegasoWeb(Login)
            Dim MyFuncDDTVen As New FunzioniDDTVendita(Login)
            Dim MyFuncElem As New FunzioniElementi(Login)
            Dim MyFuncDoc As New FunzioniDocumentale(Login)
            Dim MyFuncOrdiniVen As New FunzioniOrdiniVendita(Login)
            Dim MyFuncProd As New FunzioniProdotti(Login)
            Dim MyFuncPack As New FunzioniPackingList(Login)
            Dim MyFuncEtich As New FunzioniEtichette(Login)

            ' Separators of the EDIFACT syntax as used below: "+" splits data elements, ":" splits
            ' components inside a composite element and "'" ends every segment; each segment is
            ' rebuilt from scratch in Riga and written as one text line.
            Dim el As String = "+" 'segmento 
            Dim dp As String = ":" 'elementi composti
            Dim ap As String = "'" 'elemento singolo 
            Dim Riga As String = ""
            Dim RigaTemp As String = ""
            Dim IdFlussoReturn As Integer = 0

            Dim ObjTestataDDT As New FunzioniDDTVendita.TestataDDTVendita
            Dim ObjRigaDDT As New FunzioniDDTVendita.RigaDDT

            Dim ObjAnagraficaElementiCliente As New FunzioniElementi.AnagraficaElementi
            Dim ObjAnagraficaElementiClienteFatt As New FunzioniElementi.AnagraficaElementi
            Dim ObjAnagraficaElementiTrasportoDEL As New FunzioniElementi.AnagraficaElementi
            Dim ObjAnagraficaElementiConsorzio As New FunzioniElementi.AnagraficaElementi

            Dim ObjNazione As New FunzioniAnagrafiche.Nazione
            Dim ObjAnagraficaIndirizzoCliente As New FunzioniElementi.AnagraficaIndirizzo

            Dim ObjProdottoRiga As New FunzioniProdotti.Prodotto
            Dim ObjProdottoImballo As New FunzioniProdotti.Prodotto
            Dim ObjProdottoPallet As New FunzioniProdotti.Prodotto
            Dim ObjProdottoColli As New FunzioniProdotti.Prodotto
            Dim ObjReferenzeCliente As New FunzioniProdotti.ReferenzaProdotto

            ' Holds the GS1 packaging code most recently looked up; it is still empty when the
            ' root PAC segment is written and is then overwritten for each pallet and each parcel.
            Dim CodificaGS1 As String = ""
            Dim ObjUnMis As New FunzioniAnagrafiche.UnitaMisura
            Dim ObjHashListRighe As ArrayList = Nothing
            Dim ObjHashTableIndiceRigaTabRighe As ArrayList = Nothing

#Region "Variabili Off-Cavo"
            Dim OffCavo_ObjTestataPackingList As New FunzioniPackingList.TestataPackingList
            Dim OffCavo_DirEx As String = ""
            Dim OffCavo_FileHWR As StreamWriter = Nothing
            ' Per-call caches keyed by trimmed code, so that a party, product, GS1 code or unit of
            ' measure read once is not fetched again for later pallets, parcels or rows; they are
            ' discarded when the method returns.
            Dim HashAnagrafiche As New Hashtable
            Dim HashProdotti As New Hashtable
            Dim HashCodificheProdotti As New Hashtable
            Dim HashUnMisCodice As New Hashtable

            ' NumSeg counts every segment written, from UNH up to and including UNT, and is
            ' emitted in UNT, so any new segment must increment it before WriteLine or the trailer
            ' count will not match the file. GNumSeg holds the CPS number of the pallet currently
            ' being written and serves as parent for its parcels.
            Dim NumSeg As Integer = 0
            Dim GNumSeg As Integer = 0

#End Region

#Region "Variabili di Recupero dati"
            Dim CoSql As String = ""
            Dim Cmd As OdbcCommand = Nothing
            Dim da As OdbcDataAdapter = Nothing
            Dim Dt As DataTable = Nothing
            Dim MyEnumerator As IEnumerator = Nothing
#End Region

            ' Work happens only when KDoc is a positive integer. Nothing, blanks and the text
            ' "null" skip straight to the empty result, with OrElse keeping Trim and Parse off a
            ' Nothing value. A non-numeric KDoc makes Integer.Parse throw, which the Catch turns
            ' into the returned message; zero or a negative value also skips, so no file is
            ' written and the caller gets "".
            If (KDoc Is Nothing OrElse KDoc.Trim = "" OrElse KDoc.Trim = "null" OrElse Not Integer.Parse(KDoc.Trim) > 0) = False Then

                NumSeg = 0
                CodificaGS1 = ""
                ' A header with a non-positive key means the DDT was not found; the thrown text
                ' follows the "er_<step>_<key>" pattern used for every failure here and becomes
                ' the return value.
                ObjTestataDDT = MyFuncDDTVen.RecuperaTestataDDTVendita(DBDataRead, KDoc)
                If ObjTestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDdtVendita_" & KDoc)
                ' All header notes are loaded in Html form; they are used only to find
                ' customer-order references for the RFF+ON segments.
                ObjHashListRighe = MyFuncDDTVen.RecuperaNoteTestataDDTVendita(DBDataRead, ObjTestataDDT.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)


                ' Appending "" turns a Nothing code into an empty string so Trim cannot fail; this
                ' idiom recurs throughout. The cache is consulted first, but within this method
                ' only the carrier branch adds entries to HashAnagrafiche.
                If HashAnagrafiche.ContainsKey((ObjTestataDDT.IntestatarioOriginale & "" & "").Trim) Then
                    ObjAnagraficaElementiCliente = HashAnagrafiche((ObjTestataDDT.IntestatarioOriginale & "" & "").Trim)
                Else
                    ObjAnagraficaElementiCliente = MyFuncElem.PrelevaAnagraficaElementi(DBDataRead,
                                                                            ObjTestataDDT.IntestatarioOriginale,
                                                                            FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                    ' An empty Codice on the returned party is the not-found signal; the holder is
                    ' required, so generation stops before any file exists.
                    If (ObjAnagraficaElementiCliente.Codice & "" & "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & ObjTestataDDT.IntestatarioOriginale)
                End If

                If HashAnagrafiche.ContainsKey((ObjTestataDDT.ClienteFatturazione & "" & "").Trim) Then
                    ObjAnagraficaElementiClienteFatt = HashAnagrafiche((ObjTestataDDT.ClienteFatturazione & "" & "").Trim)
                Else
                    ' The billing client supplies the buyer NAD, its VAT reference and, through
                    ' its first address, the buyer address, so it must resolve as well.
                    ObjAnagraficaElementiClienteFatt = MyFuncElem.PrelevaAnagraficaElementi(DBDataRead,
                                                                            ObjTestataDDT.ClienteFatturazione,
                                                                            FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                    If (ObjAnagraficaElementiClienteFatt.Codice & "" & "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & ObjTestataDDT.ClienteFatturazione)
                End If

                If (ObjAnagraficaElementiClienteFatt.Consorzio & "" & "").Trim <> "" Then
                    If HashAnagrafiche.ContainsKey((ObjAnagraficaElementiClienteFatt.Consorzio & "" & "").Trim) Then
                        ObjAnagraficaElementiConsorzio = HashAnagrafiche((ObjAnagraficaElementiClienteFatt.Consorzio & "" & "").Trim)
                    Else
                        ObjAnagraficaElementiConsorzio = MyFuncElem.PrelevaAnagraficaElementi(DBDataRead,
                                                                                ObjAnagraficaElementiClienteFatt.Consorzio,
                                                                                FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                        If (ObjAnagraficaElementiConsorzio.Codice & "" & "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & ObjAnagraficaElementiClienteFatt.Consorzio)
                    End If
                End If

                ' The carrier is optional: with no Vettore both this lookup and the later NAD+CA
                ' segment are skipped.
                If (ObjTestataDDT.Vettore & "" & "").Trim <> "" Then
                    If HashAnagrafiche.ContainsKey((ObjTestataDDT.Vettore & "" & "").Trim) Then
                        ObjAnagraficaElementiTrasportoDEL = HashAnagrafiche((ObjTestataDDT.Vettore & "" & "").Trim)
                    Else
                        ObjAnagraficaElementiTrasportoDEL = MyFuncElem.PrelevaAnagraficaElementi(DBDataRead,
                                                                                ObjTestataDDT.Vettore,
                                                                                FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
                        If (ObjAnagraficaElementiTrasportoDEL.Codice & "" & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjTestataDDT.Vettore)

                        HashAnagrafiche.Add((ObjAnagraficaElementiTrasportoDEL.Codice & "" & "").Trim, ObjAnagraficaElementiTrasportoDEL)
                    End If
                End If


                ' The packing list registered for this DDT, looked up with the Conto_Deposito DDT
                ' type, drives the whole pallet and parcel section; without it the method fails
                ' before creating the file.
                OffCavo_ObjTestataPackingList = MyFuncPack.RecuperaPackingListDaChiaveDDT(DBDataRead, ObjTestataDDT.Chiave, TelnoVan.TelnoVan.TipoDDT.Conto_Deposito)
                If OffCavo_ObjTestataPackingList.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingListDaChiaveDDT_" & ObjTestataDDT.Chiave)

                '''''''''''''''''''' CREAZIONE FILE """"""""""""""""""
                OffCavo_DirEx = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC") + "DESADV_" & ObjTestataDDT.NumeroDDT & ".txt"
                MyFileStream = New FileStream(OffCavo_DirEx, FileMode.Create, FileAccess.Write)
                OffCavo_FileHWR = New StreamWriter(MyFileStream, System.Text.Encoding.GetEncoding(1252))

#Region "TESTATA FILE, Messagio DESADV"

                ' UNH opens the message with the DDT key as message reference; UNT at the end
                ' repeats the same key, so both must keep using ObjTestataDDT.Chiave.
                NumSeg += 1
                Riga = "UNH" & el
                Riga += ObjTestataDDT.Chiave & el
                Riga += "DESADV" & dp
                Riga += "D" & dp
                Riga += "96A" & dp
                Riga += "UN" & dp
                Riga += "INDICO"
                Riga += ap
                OffCavo_FileHWR.WriteLine(Riga)

                NumSeg += 1
                ' BGM carries the DDT number as the document number of the dispatch advice.
                Riga = "BGM" & el
                Riga += "351" & el
                Riga += ObjTestataDDT.NumeroDDT & el
                Riga += "9" & ap
                OffCavo_FileHWR.WriteLine(Riga)

                NumSeg += 1
                ' This DTM uses the generation time, not a DDT field, so two runs on different
                ' days produce different files for the same DDT.
                Riga = "DTM" & el
                Riga += "137" & dp
                Riga += Date.Now.ToString("yyyyMMdd") & dp
                Riga += "102" & ap
                OffCavo_FileHWR.WriteLine(Riga)

                ' A DateTime left at its default has year 1, so the dispatch DTM is written only
                ' when a real dispatch date was set.
                If ObjTestataDDT.DataOraSpedizione.Year > 1 Then
                    NumSeg += 1
                    Riga = "DTM" & el
                    Riga += "11" & dp
                    Riga += ObjTestataDDT.DataOraSpedizione.ToString("yyyyMMdd") & dp
                    Riga += "102" & ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If

                ' DataConsegna here and DataDDT below are concatenated as the properties' own
                ' text, without the yyyyMMdd formatting applied to the dispatch date.
                If Utility.IsDate(ObjTestataDDT.DataConsegna) Then
                    NumSeg += 1
                    Riga = "DTM" & el
                    Riga += "2" & dp
                    Riga += ObjTestataDDT.DataConsegna & dp
                    Riga += "102" & ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If


                ' RFF+AAS repeats the DDT number as a reference after the header dates.
                NumSeg += 1
                Riga = "RFF" & el
                Riga += "AAS" & dp
                Riga += ObjTestataDDT.NumeroDDT & ap
                OffCavo_FileHWR.WriteLine(Riga)


                NumSeg += 1
                Riga = "DTM" & el
                Riga += "171" & dp
                Riga += ObjTestataDDT.DataDDT & dp
                Riga += "102" & ap
                OffCavo_FileHWR.WriteLine(Riga)


                Dim OffCavo_ObjNota As FunzioniCommenti.Nota
                Dim _numOrdineOFF As String
                Dim _DataOrdineOFF As String

                If Not ObjHashListRighe Is Nothing AndAlso ObjHashListRighe.Count > 0 Then
                    For Each OffCavo_ObjNota In ObjHashListRighe
                        ' Only notes starting with "*IAS*" and containing "RIFERIMENTO VOSTRO
                        ' ORDINE" are read as customer-order references; each matching note
                        ' produces its own RFF+ON and DTM pair, so several such notes give several
                        ' pairs.
                        If ((OffCavo_ObjNota.pa & "" & "").Trim.ToString.StartsWith("*IAS*") AndAlso (OffCavo_ObjNota.pa & "" & "").Trim.ToString.IndexOf("RIFERIMENTO VOSTRO ORDINE") <> -1) Then
                            ' The order number and date are cut at fixed offsets of the trimmed
                            ' note, 11 characters from index 34 and 8 from index 49, so a note
                            ' shorter than 57 characters throws and the Catch returns the
                            ' exception text.
                            _numOrdineOFF = (OffCavo_ObjNota.pa & "" & "").Trim.ToString.Substring(34, 11)
                            _DataOrdineOFF = (OffCavo_ObjNota.pa & "" & "").Trim.ToString.Substring(49, 8)
                            ' The 8-character date is read as dd?mm?yy, taking positions 0, 3 and
                            ' 6, and rebuilt as the first two digits of the current year followed
                            ' by yy, mm and dd; text shaped like "dd/mm/yy" thus becomes an
                            ' eight-digit CCyymmdd value like the other DTM segments.
                            _DataOrdineOFF = Date.Now.Year.ToString.Substring(0, 2) & (_DataOrdineOFF & "" & "").Trim.Substring(6, 2) & (_DataOrdineOFF & "" & "").Trim.Substring(3, 2) & (_DataOrdineOFF & "" & "").Trim.Substring(0, 2)

                            NumSeg += 1
                            Riga = "RFF" & el
                            Riga += "ON" & dp
                            Riga += Utility.ValidateString(_numOrdineOFF, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & ap
                            OffCavo_FileHWR.WriteLine(Riga)

                            NumSeg += 1
                            Riga = "DTM" & el
                            Riga += "171" & dp
                            Riga += _DataOrdineOFF & dp
                            Riga += "102" & ap
                            OffCavo_FileHWR.WriteLine(Riga)

                        End If

                    Next
                End If


#End Region

#Region "PUNTO VENDITA"

                ' NAD+SU describes the issuing company from ObjAzienda; the two empty elements
                ' after the qualifier leave the party identification blank, then name, street,
                ' city, province and postcode follow.
                NumSeg += 1
                Riga = "NAD" & el
                Riga += "SU" & el & el & el
                Riga += Utility.ValidateString(ObjAzienda.Descrizione, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                Riga += Utility.ValidateString(ObjAzienda.Indirizzo.Trim, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                Riga += Utility.ValidateString(ObjAzienda.Citta, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                Riga += Utility.ValidateString(ObjAzienda.Provincia, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                Riga += ObjAzienda.Cap & el
                ' The country code is appended as the last element only for a positive country
                ' key; if no row matches nothing is added, and every returned row would be
                ' concatenated.
                If ObjAzienda.Nazione > 0 Then
                    CoSql = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                    Cmd = New Odbc.OdbcCommand(CoSql, DBDataRead)
                    Cmd.Parameters.AddWithValue("CODICE", ObjAzienda.Nazione.ToString)
                    da = New OdbcDataAdapter(Cmd)
                    Dt = New DataTable
                    da.Fill(Dt)
                    MyEnumerator = Dt.Rows.GetEnumerator
                    While MyEnumerator.MoveNext
                        Riga &= MyEnumerator.Current("PREFISSONAZIONE2").trim
                    End While
                End If
                Riga += ap
                OffCavo_FileHWR.WriteLine(Riga)


                ' RFF+VA with the company VAT number follows the NAD it refers to and is emitted
                ' only when that number is not blank.
                If (ObjAzienda.PartitaIva & "" & "").Trim <> "" Then
                    NumSeg += 1
                    Riga = "RFF" & el
                    Riga += "VA" & dp
                    Riga += ObjAzienda.PartitaIva & ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If


                'ACQUIRENTE
                NumSeg += 1
                Riga = "NAD" & el
                Riga += "BY" & el
                ' The buyer is the billing client and its first address is used. Its GLN fills the
                ' party identification only when the address has a positive key and a non-blank
                ' GLN; otherwise an empty element keeps the following fields in position.
                ObjAnagraficaIndirizzoCliente = ObjAnagraficaElementiClienteFatt.Indirizzi(0)
                If (ObjAnagraficaIndirizzoCliente.Codice > 0) AndAlso (ObjAnagraficaIndirizzoCliente.CodiceGLN & "" & "").Trim <> "" Then
                    Riga += (ObjAnagraficaIndirizzoCliente.CodiceGLN & "" & "").Trim & el
                Else
                    Riga += el
                End If
                Riga += el
                Riga += Utility.ValidateString(ObjAnagraficaElementiClienteFatt.RagioneSociale, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                Riga += Utility.ValidateString((ObjAnagraficaIndirizzoCliente.Via & " " & ObjAnagraficaIndirizzoCliente.Civico).Trim, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                Riga += Utility.ValidateString(ObjAnagraficaIndirizzoCliente.Localita, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                Riga += Utility.ValidateString(ObjAnagraficaIndirizzoCliente.Provincia, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                Riga += ObjAnagraficaIndirizzoCliente.CAP & el
                If ObjAnagraficaIndirizzoCliente.Nazione > 0 Then
                    CoSql = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                    Cmd = New Odbc.OdbcCommand(CoSql, DBDataRead)
                    Cmd.Parameters.AddWithValue("CODICE", ObjAnagraficaIndirizzoCliente.Nazione.ToString)
                    da = New OdbcDataAdapter(Cmd)
                    Dt = New DataTable
                    da.Fill(Dt)
                    MyEnumerator = Dt.Rows.GetEnumerator
                    While MyEnumerator.MoveNext
                        Riga &= MyEnumerator.Current("PREFISSONAZIONE2").trim
                    End While
                End If
                Riga += ap
                OffCavo_FileHWR.WriteLine(Riga)

                ' Same VAT rule as for the company, applied to the billing client.
                If (ObjAnagraficaElementiClienteFatt.PartitaIVA & "" & "").Trim <> "" Then
                    NumSeg += 1
                    Riga = "RFF" & el
                    Riga += "VA" & dp
                    Riga += ObjAnagraficaElementiClienteFatt.PartitaIVA & ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If

                'VETTORE
                If (ObjTestataDDT.Vettore & "" & "").Trim <> "" Then
                    NumSeg += 1
                    Riga = "NAD" & el
                    Riga += "CA" & el & el & el
                    Riga += Utility.ValidateString(ObjAnagraficaElementiTrasportoDEL.RagioneSociale.Trim, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                    ' Address elements for the carrier are added only when it has at least one
                    ' address; otherwise the segment ends right after the name.
                    If ObjAnagraficaElementiTrasportoDEL.Indirizzi.Count > 0 Then
                        ObjAnagraficaIndirizzoCliente = ObjAnagraficaElementiTrasportoDEL.Indirizzi(0)
                        Riga += Utility.ValidateString((ObjAnagraficaIndirizzoCliente.Via & " " & ObjAnagraficaIndirizzoCliente.Civico).Trim, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                        Riga += Utility.ValidateString(ObjAnagraficaIndirizzoCliente.Localita, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                        Riga += Utility.ValidateString(ObjAnagraficaIndirizzoCliente.Provincia, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                        Riga += ObjAnagraficaIndirizzoCliente.CAP & el
                        If ObjAnagraficaIndirizzoCliente.Nazione > 0 Then
                            CoSql = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                            Cmd = New Odbc.OdbcCommand(CoSql, DBDataRead)
                            Cmd.Parameters.AddWithValue("CODICE", ObjAnagraficaIndirizzoCliente.Nazione.ToString)
                            da = New OdbcDataAdapter(Cmd)
                            Dt = New DataTable
                            da.Fill(Dt)
                            MyEnumerator = Dt.Rows.GetEnumerator
                            While MyEnumerator.MoveNext
                                Riga &= MyEnumerator.Current("PREFISSONAZIONE2").trim
                            End While
                        End If
                    End If
                    Riga += ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If

                ' The delivery point comes from the DDT's alternative address when one is set,
                ' else from the first address of the original holder; a result with a non-positive
                ' key suppresses NAD+DP entirely.
                If ObjTestataDDT.IndirizzoAlternativo <> "" Then
                    ObjAnagraficaIndirizzoCliente = MyFuncElem.PrelevaAnagraficaIndirizzo(DBDataRead, ObjTestataDDT.IndirizzoAlternativo)
                Else
                    ObjAnagraficaIndirizzoCliente = ObjAnagraficaElementiCliente.Indirizzi(0)
                End If

                'DDT
                'NAD + DP + [STABILIMENTO TESTATA ASSOCIATO AL DDT] + [AZIENDA CLIENTE CHIAVE ORIGINALE DDT] + [CAMPO NOTA 0001 INDIRIZZI] + [CODICE TIPO INTESTATARIO] + ' + [NOME INTESTATARIO] + ' + [VIA] + ' + [LOC] + ' + [PROV] + ' + [CAP] + ' + [NAZ] + '''
                If ObjAnagraficaIndirizzoCliente.Codice > 0 Then
                    NumSeg += 1
                    Riga = "NAD" & el
                    Riga += "DP" & el
                    ' The GLN is followed by two ":" so that "9" lands in the third component of
                    ' the party composite: a GLN "123" gives "123::9", while without a GLN the
                    ' composite is "::9"; an empty element then follows before the description.
                    If (ObjAnagraficaIndirizzoCliente.Codice > 0) AndAlso (ObjAnagraficaIndirizzoCliente.CodiceGLN & "" & "").Trim <> "" Then
                        Riga += (ObjAnagraficaIndirizzoCliente.CodiceGLN & "" & "").Trim & dp
                    Else
                        Riga += dp
                    End If
                    Riga += dp
                    Riga += "9" & el & el
                    Riga += Utility.ValidateString((ObjAnagraficaIndirizzoCliente.Descrizione & "" & "").Trim, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                    If ObjAnagraficaIndirizzoCliente.Codice > 0 Then
                        Riga += Utility.ValidateString((ObjAnagraficaIndirizzoCliente.Via & "" & "").Trim, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                    Else
                        Riga += el
                    End If
                    If ObjAnagraficaIndirizzoCliente.Codice > 0 Then
                        Riga += Utility.ValidateString((ObjAnagraficaIndirizzoCliente.Localita & "" & "").Trim, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                    Else
                        Riga += el
                    End If
                    If ObjAnagraficaIndirizzoCliente.Codice > 0 Then
                        Riga += Utility.ValidateString((ObjAnagraficaIndirizzoCliente.Provincia & "" & "").Trim, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & el
                    Else
                        Riga += el
                    End If
                    If ObjAnagraficaIndirizzoCliente.Codice > 0 Then
                        Riga += (ObjAnagraficaIndirizzoCliente.CAP & "" & "").Trim & el
                    Else
                        Riga += el
                    End If
                    If ObjAnagraficaIndirizzoCliente.Codice > 0 AndAlso ObjAnagraficaIndirizzoCliente.Nazione > 0 Then
                        CoSql = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                        Cmd = New Odbc.OdbcCommand(CoSql, DBDataRead)
                        Cmd.Parameters.AddWithValue("CODICE", ObjAnagraficaIndirizzoCliente.Nazione.ToString)
                        da = New OdbcDataAdapter(Cmd)
                        Dt = New DataTable
                        da.Fill(Dt)
                        MyEnumerator = Dt.Rows.GetEnumerator
                        While MyEnumerator.MoveNext
                            Riga &= MyEnumerator.Current("PREFISSONAZIONE2").trim
                        End While
                    End If
                    Riga += ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If

#End Region

#Region "Sezioni"

                ' NumRiga numbers the CPS segments (hierarchy levels) and CodNumRiga numbers the
                ' LIN item lines; both run across the whole message and are never reset per pallet
                ' or parcel.
                Dim CodNumRiga As Integer = 0
                Dim NumRiga As Integer = 0

                ' CPS+1 is the root level of the shipment; every pallet below names 1 as its
                ' parent.
                NumRiga += 1
                NumSeg += 1
                Riga = "CPS" & el
                Riga += NumRiga & ap
                OffCavo_FileHWR.WriteLine(Riga)


                'PAC+' + [NUMEROPZ] + '++50+' + [CODICE ED X IL PRODOTTO X PALLET] + ':::9''' & '+1'
                NumSeg += 1
                ' No packaging has been looked up yet, so CodificaGS1 is empty and this root PAC
                ' ends with "::9" as its last element.
                Riga = "PAC" & el
                Riga += el
                Riga += "50" & el
                Riga += CodificaGS1 & dp
                Riga += dp
                Riga += "9" & ap
                OffCavo_FileHWR.WriteLine(Riga)

                Dim CodProd As String = ""
                Dim CodProdColli As String = ""
                Dim CodProdPal As String = ""

                Dim HashTableColliProdotto As SortedList = Nothing
                Dim ObjHashListRighePacking As ArrayList = Nothing

                Dim HashListaColliPallet As SortedList

                ' The returned SortedList holds one entry per pallet; each value is itself a
                ' SortedList of parcels whose values are ArrayLists of packing-list rows.
                ' SortedList enumerates in key order, so pallets and parcels appear in the file
                ' sorted by their keys. If it is Nothing or empty, no pallet, parcel or LIN
                ' segments are written and the message goes straight to the totals.
                HashListaColliPallet = MyFuncPack.RecuperaHashPalletColliRighePackingList(DBDataRead, OffCavo_ObjTestataPackingList.Chiave)
                If Not HashListaColliPallet Is Nothing AndAlso HashListaColliPallet.Count > 0 Then


                    For Each ObjPallet As DictionaryEntry In HashListaColliPallet

                        HashTableColliProdotto = ObjPallet.Value
                        ' The pallet's packaging product is taken from TipoPallet of the first row
                        ' of its first parcel; the other rows of the pallet are not consulted for
                        ' this.
                        CodProdPal = HashTableColliProdotto.Values(0)(0).TipoPallet

                        If HashProdotti.ContainsKey((CodProdPal & "" & "").Trim) Then
                            ObjProdottoPallet = HashProdotti((CodProdPal & "" & "").Trim)

                        Else
                            ' A product code that resolves to an empty Codice aborts the file;
                            ' found products are cached under their own code.
                            ObjProdottoPallet = MyFuncProd.PrelevaProdotto(DBDataRead, (CodProdPal & "" & "").Trim, False, False)
                            If (ObjProdottoPallet.Codice & "" & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (CodProdPal & "" & "").Trim)

                            HashProdotti.Add((ObjProdottoPallet.Codice & "" & "").Trim, ObjProdottoPallet)
                        End If


                        If HashCodificheProdotti.ContainsKey((ObjProdottoPallet.Codice & "" & "").Trim) Then
                            CodificaGS1 = HashCodificheProdotti((ObjProdottoPallet.Codice & "" & "").Trim)
                        Else
                            ' The GS1 packaging code is read from the an_prod_pimb table by
                            ' product code; an empty result is an error because the PAC segment
                            ' needs it, and results are cached so a repeated pallet type hits the
                            ' database once.
                            CodificaGS1 = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", (ObjProdottoPallet.Codice & "" & "").Trim, "CODEPRODOTTO", "CODEGS1", True, Nothing)
                            If (CodificaGS1 & "" & "").Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & (ObjProdottoPallet.Codice & "" & "").Trim)
                            HashCodificheProdotti.Add((ObjProdottoPallet.Codice & "" & "").Trim, CodificaGS1)
                        End If

                        ' Each pallet opens a new CPS level whose parent is the root 1. Example:
                        ' two pallets, the first holding two parcels and the second one, give
                        ' CPS+1, CPS+2+1, CPS+3+2, CPS+4+2, CPS+5+1, CPS+6+5.
                        NumRiga += 1
                        NumSeg += 1
                        Riga = "CPS" & el
                        Riga += NumRiga & el
                        Riga += "1"
                        Riga += ap
                        OffCavo_FileHWR.WriteLine(Riga)


                        NumSeg += 1
                        Riga = "PAC" & el & "1"
                        Riga += el
                        Riga += el
                        Riga += CodificaGS1 & dp
                        Riga += dp
                        Riga += "9" & ap
                        OffCavo_FileHWR.WriteLine(Riga)

                        'PCI
                        NumSeg += 1
                        Riga = "PCI" & el
                        Riga += "33E" & ap
                        OffCavo_FileHWR.WriteLine(Riga)

                        'GIN
                        NumSeg += 1
                        Riga = "GIN" & el
                        Riga += "BJ" & el
                        ' The pallet SSCC is built from the packing-list number and the second
                        ' hyphen-separated part of the pallet key, so every pallet key must
                        ' contain a hyphen; any "(00)" text in the built code is removed before
                        ' writing.
                        Riga += MyFuncEtich.CostruisciSSCC(OffCavo_ObjTestataPackingList.Numero, ObjPallet.Key.ToString.Split("-")(1), FunzioniEtichette.TipoSSCC.Pallet).Replace("(00)", "") & ap
                        OffCavo_FileHWR.WriteLine(Riga)

                        'Valorizzo il Generale Pallet
                        GNumSeg = NumRiga

                        'oggetto hash che contiene come indice la riga del packting ed associato ad essa l'oggetto arraylist contenente le righe associate a quella di packing list espl.
                        For Each ObjSeqColli As DictionaryEntry In ObjPallet.Value
                            ' Each parcel of the pallet becomes a child CPS level whose parent is
                            ' GNumSeg, set just above to the pallet's CPS number.
                            ObjHashListRighePacking = ObjSeqColli.Value

                            ' The parcel's packaging product comes from ComponenteImballo of its
                            ' first row; its GS1 code is resolved with the same cache and error
                            ' rules as for pallets.
                            CodProdColli = ObjHashListRighePacking(0).ComponenteImballo

                            If HashProdotti.ContainsKey((CodProdColli & "" & "").Trim) Then
                                ObjProdottoColli = HashProdotti((CodProdColli & "" & "").Trim)

                            Else
                                ObjProdottoColli = MyFuncProd.PrelevaProdotto(DBDataRead, (CodProdColli & "" & "").Trim, False, False)
                                If (ObjProdottoColli.Codice & "" & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (CodProdColli & "" & "").Trim)

                                HashProdotti.Add((ObjProdottoColli.Codice & "" & "").Trim, ObjProdottoColli)
                            End If


                            If HashCodificheProdotti.ContainsKey((ObjProdottoColli.Codice & "" & "").Trim) Then
                                CodificaGS1 = HashCodificheProdotti((ObjProdottoColli.Codice & "" & "").Trim)
                            Else
                                CodificaGS1 = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", (ObjProdottoColli.Codice & "" & "").Trim, "CODEPRODOTTO", "CODEGS1", True, Nothing)
                                If (CodificaGS1 & "" & "").Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & (ObjProdottoColli.Codice & "" & "").Trim)
                                HashCodificheProdotti.Add((ObjProdottoColli.Codice & "" & "").Trim, CodificaGS1)
                            End If

                            NumRiga += 1
                            NumSeg += 1
                            Riga = "CPS" & el
                            Riga += NumRiga & el
                            Riga &= GNumSeg
                            Riga += ap
                            OffCavo_FileHWR.WriteLine(Riga)

                            'PAC
                            NumSeg += 1
                            ' Unlike the pallet PAC, the parcel PAC ends right after the GS1 code,
                            ' without the "::9" components.
                            Riga = "PAC" & el & "1"
                            Riga += el
                            Riga += el
                            Riga += CodificaGS1 & ap
                            OffCavo_FileHWR.WriteLine(Riga)
                            'PCI
                            NumSeg += 1
                            Riga = "PCI" & el
                            Riga += "33E" & ap
                            OffCavo_FileHWR.WriteLine(Riga)

                            'GIN  
                            NumSeg += 1
                            Riga = "GIN" & el
                            Riga += "BJ" & el
                            ' Same SSCC rule as for the pallet, built from the parcel key and the
                            ' Colli type.
                            Riga += MyFuncEtich.CostruisciSSCC(OffCavo_ObjTestataPackingList.Numero, ObjSeqColli.Key.ToString.Split("-")(1), FunzioniEtichette.TipoSSCC.Colli).Replace("(00)", "") & ap
                            OffCavo_FileHWR.WriteLine(Riga)

                            'PRODOTTO DEL COLLO
                            CodProd = ObjHashListRighePacking(0).CodiceProdotto

                            ' The parcel first gets a summary LIN for its first row's product; the
                            ' loop below then writes a LIN for every row, so that product appears
                            ' once as summary and again as a row.
                            If HashProdotti.ContainsKey((CodProd & "" & "").Trim) Then
                                ObjProdottoRiga = HashProdotti((CodProd & "" & "").Trim)
                            Else
                                ObjProdottoRiga = MyFuncProd.PrelevaProdotto(DBDataRead, (CodProd & "" & "").Trim, False, False)
                                If (ObjProdottoRiga.Codice & "" & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (CodProd & "" & "").Trim)

                                HashProdotti.Add((ObjProdottoRiga.Codice & "" & "").Trim, ObjProdottoRiga)
                            End If

                            CodNumRiga += 1
                            NumSeg += 1
                            Riga = "LIN" & el
                            Riga += CodNumRiga & el & el
                            ' The item identifier is the product code followed by the EAN-13 check
                            ' digit computed from it, qualified as "EN".
                            Riga += (ObjProdottoRiga.Codice & "" & "").Trim & MyFuncProd.CalcolaEan13_checkDigit((ObjProdottoRiga.Codice & "" & "").Trim) & dp
                            Riga += "EN" & ap
                            OffCavo_FileHWR.WriteLine(Riga)

                            NumSeg += 1
                            Riga = "IMD" & el
                            Riga += el
                            Riga += "GEN" & el
                            Riga += "TU" & dp
                            Riga += dp
                            Riga += "9"
                            Riga += ap
                            OffCavo_FileHWR.WriteLine(Riga)

                            ' This first QTY states a single unit for the parcel summary line.
                            NumSeg += 1
                            Riga = "QTY" & el
                            Riga += "12" & dp
                            Riga += "1" & dp
                            Riga += "PCE" & ap
                            OffCavo_FileHWR.WriteLine(Riga)

                            'QUANTITA TOTALE DEL COLLO
                            NumSeg += 1
                            Riga = "QTY" & el
                            Riga += "59" & dp
                            Dim QtaTotaleCollo As Decimal = 0
                            For Each ObjRigaQta As FunzioniPackingList.RigaPackingList In ObjSeqColli.Value
                                QtaTotaleCollo += ObjRigaQta.QuantitaAssociata
                            Next
                            ' QTY+59 sums QuantitaAssociata over all rows of the parcel and drops
                            ' the fraction: rows of 2.5 and 1.25 give 3.75, written as 3.
                            Riga += Math.Truncate(QtaTotaleCollo) & dp
                            Riga += "PCE" & ap
                            OffCavo_FileHWR.WriteLine(Riga)

                            'LUOGO DI CONSEGNA
                            If ObjHashListRighePacking(0).CodIndiCons > 0 Then
                                ' The delivery location comes from the first row's CodIndiCons; a
                                ' non-positive value clears the address.
                                ObjAnagraficaIndirizzoCliente = MyFuncElem.PrelevaAnagraficaIndirizzo(DBDataRead, ObjHashListRighePacking(0).CodIndiCons)
                            Else
                                ObjAnagraficaIndirizzoCliente = Nothing
                            End If

                            ' LOC+7 is written only for a found address whose note does not begin
                            ' with "0001".
                            If ObjAnagraficaIndirizzoCliente.Codice > 0 AndAlso Not (ObjAnagraficaIndirizzoCliente.Nota & "" & "").Trim.StartsWith("0001") Then
                                NumSeg += 1
                                Riga = "LOC" & el
                                Riga += "7" & el
                                ' With a store code the first composite reads code, empty, "89"
                                ' ("code::89:"); without one it is three empty components (":::"),
                                ' so the description always sits in the same position.
                                If (ObjAnagraficaIndirizzoCliente.CodiceNegozio & "" & "").Trim <> "" Then
                                    Riga += (ObjAnagraficaIndirizzoCliente.CodiceNegozio & "" & "").Trim & dp
                                    Riga += dp
                                    Riga += "89" & dp
                                Else
                                    Riga += dp
                                    Riga += dp
                                    Riga += dp
                                End If
                                Dim _DescrizioneLoc As String = Utility.ValidateString(ObjAnagraficaIndirizzoCliente.Descrizione & " " & (ObjAnagraficaIndirizzoCliente.Via & " " & ObjAnagraficaIndirizzoCliente.Civico & " " & ObjAnagraficaIndirizzoCliente.Localita).Trim, TelnoVan.TelnoVan.MatchType.AlfaNumerico)
                                ' Description, street, number and locality are joined and cut to
                                ' their first 70 characters.
                                If (_DescrizioneLoc & "" & "").Trim.Length > 70 Then _DescrizioneLoc = (_DescrizioneLoc & "" & "").Trim.Substring(0, 70)
                                Riga += _DescrizioneLoc
                                Riga += ap
                                OffCavo_FileHWR.WriteLine(Riga)
                            End If

                            'ciclo sulle righe packing del collo e processo le righe 
                            For Each ObjRigaPacking As FunzioniPackingList.RigaPackingList In ObjSeqColli.Value

                                'PRODOTTO
                                'Leggo il prodotto x tavare 
                                If HashProdotti.ContainsKey((ObjRigaPacking.CodiceProdotto & "" & "").Trim) Then
                                    ' Each packing row resolves its own product through the shared
                                    ' product cache, which already holds the parcel summary
                                    ' product.
                                    ObjProdottoRiga = HashProdotti((ObjRigaPacking.CodiceProdotto & "" & "").Trim)
                                Else
                                    ObjProdottoRiga = MyFuncProd.PrelevaProdotto(DBDataRead, (ObjRigaPacking.CodiceProdotto & "" & "").Trim, False, False)
                                    If (ObjProdottoRiga.Codice & "" & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & (ObjRigaPacking.CodiceProdotto & "" & "").Trim)

                                    HashProdotti.Add((ObjProdottoRiga.Codice & "" & "").Trim, ObjProdottoRiga)
                                End If

                                ' CodNumRiga keeps counting from the summary LIN, so item numbers
                                ' are consecutive across summaries and rows of all parcels.
                                CodNumRiga += 1
                                NumSeg += 1
                                Riga = "LIN" & el
                                Riga += CodNumRiga & el & el
                                'riferimenti articolo
                                Riga += (ObjProdottoRiga.Codice & "" & "").Trim & MyFuncProd.CalcolaEan13_checkDigit((ObjProdottoRiga.Codice & "" & "").Trim) & dp
                                Riga += "EN" & ap
                                OffCavo_FileHWR.WriteLine(Riga)

                                'IMD
                                NumSeg += 1
                                Riga = "IMD" & el
                                Riga += "F" & el
                                Riga += "GEN" & el
                                Riga += "CU" & dp
                                Riga += dp
                                Riga += "9" & dp
                                ' "+" and ":" in the product description are prefixed with "?",
                                ' the EDIFACT release character, so they are not read as
                                ' separators.
                                Dim _DescrizioneRiga As String = Utility.ValidateString((ObjRigaPacking.DescrizioneProdotto & "" & "").Trim.Replace("+", "?+").Replace(":", "?:"), TelnoVan.TelnoVan.MatchType.AlfaNumerico)

                                ' Cutting at 70 characters can split an escape pair and leave a
                                ' lone "?" at the end, which would release the closing "'"
                                ' terminator, so trailing "?" characters are trimmed. Example: 69
                                ' characters followed by "?+" are cut to end in "?", which is then
                                ' removed.
                                If _DescrizioneRiga.ToString.Length > 70 Then _DescrizioneRiga = _DescrizioneRiga.Substring(0, 70)
                                If (_DescrizioneRiga & "" & "").Trim.EndsWith("?") Then _DescrizioneRiga = (_DescrizioneRiga & "" & "").Trim.TrimEnd("?")

                                Riga += _DescrizioneRiga
                                Riga += ap
                                OffCavo_FileHWR.WriteLine(Riga)

                                '''''''''''''''''''''''''''QTY RIGA ''''''''''''''''''''''''''''
                                NumSeg += 1
                                Riga = "QTY" & el
                                Riga += "12" & dp
                                ' The row quantity is written as the decimal's default text,
                                ' without the truncation used for the parcel total.
                                Riga += ObjRigaPacking.QuantitaAssociata & dp 'CODICE UNITA DI MISURA ESPRESSO IN CODICE EDI DALLA MIA ANAGRAFICA 
                                ' The unit's EDI code comes from the product's unit of measure; a
                                ' unit with an empty code aborts the file, and loaded units are
                                ' cached by their code.
                                If HashUnMisCodice.ContainsKey((ObjProdottoRiga.UnitaMisura & "" & "").Trim) = False Then
                                    ObjUnMis = MyFuncAnag.RecuperaUnitaMisura(DBDataRead, (ObjProdottoRiga.UnitaMisura & "" & "").Trim)
                                    If (ObjUnMis.Codice & "" & "").Trim = "" Then Throw New Exception("er_RecuperaUnitaMisura_" & ObjProdottoRiga.UnitaMisura)
                                    HashUnMisCodice.Add((ObjUnMis.Codice & "" & "").Trim, ObjUnMis)
                                Else
                                    ObjUnMis = HashUnMisCodice((ObjProdottoRiga.UnitaMisura & "" & "").Trim)
                                End If
                                Riga += ObjUnMis.CodiceEdi & ap
                                OffCavo_FileHWR.WriteLine(Riga)

                                'DATA SCADENZA
                                NumSeg += 1
                                ' Both the DTM+36 value and the GIN+BX value below use the current
                                ' date, not data from the packing row.
                                Riga = "DTM" & el
                                Riga += "36" & dp
                                Riga += Date.Now.ToString("yyyyMMdd") & dp
                                Riga += "102" & ap
                                OffCavo_FileHWR.WriteLine(Riga)

                                'PALLETIZZAZIONE
                                NumSeg += 1
                                Riga = "PCI" & el
                                Riga += "36E" & ap
                                OffCavo_FileHWR.WriteLine(Riga)

                                NumSeg += 1
                                Riga = "GIN" & el
                                Riga += "BX" & el
                                Riga += Date.Now.ToString("yyyyMMdd") & ap
                                OffCavo_FileHWR.WriteLine(Riga)
                            Next
                        Next

                    Next
                End If
#End Region

#Region "TOTALI"
                ' Each header total in this section is written only when non-zero, so a zero total
                ' never appears in the file.
                If ObjTestataDDT.PesoLordo <> 0 Then
                    NumSeg += 1
                    Riga = "CNT" & el
                    Riga += "7" & dp
                    Riga += ObjTestataDDT.PesoLordo & dp
                    Riga += "KGM" & ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If

                If ObjTestataDDT.PesoNetto <> 0 Then
                    NumSeg += 1
                    Riga = "CNT" & el
                    Riga += "29" & dp
                    Riga += ObjTestataDDT.PesoNetto & dp
                    Riga += "KGM" & ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If

                If ObjTestataDDT.ColliSfusi <> 0 Then
                    NumSeg += 1
                    Riga = "CNT" & el
                    Riga += "11" & dp
                    Riga += ObjTestataDDT.ColliSfusi & dp
                    Riga += "PCE" & ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If

                If ObjTestataDDT.Pallet <> 0 Then
                    NumSeg += 1
                    Riga = "CNT" & el
                    Riga += "33" & dp
                    Riga += ObjTestataDDT.Pallet & dp
                    Riga += "PCE" & ap
                    OffCavo_FileHWR.WriteLine(Riga)
                End If

#End Region


                ' UNT counts itself because NumSeg is incremented before writing: 40 segments from
                ' UNH onward plus UNT give UNT+41, followed by the same DDT key as UNH.
                NumSeg += 1
                Riga = "UNT" & el
                Riga += NumSeg & el
                Riga += ObjTestataDDT.Chiave & ap
                OffCavo_FileHWR.WriteLine(Riga)

                ' Both writers are closed so the buffered text reaches the file before its path is
                ' passed to SalvaFile.
                OffCavo_FileHWR.Close()
                MyFileStream.Close()


                '''''''''''''''''''''''INSERIMENTO FILE resultato NELLA TABELLA DFLU_DocFlusso'''''''''''''''''''''''''''''''''''''
                'salvo il file specificando tutti i dati di possibili , escluso : Indice di documento , file temporaneo
                IdFlussoReturn = MyFuncDoc.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "DESADV_" & ObjTestataDDT.NumeroDDT & ".txt",
                                                     OffCavo_DirEx, 0, "", "DFLU", ObjTestataDDT.NumeroDDT, "", "", Login.Utente, 0, "txt", Date.Now.ToString("yyyyMMdd"),
                                                     FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
                ' SalvaFile works under the write connections and transactions passed in and
                ' returns the new flow id used for the link below; a non-positive id is treated as
                ' failure. This method neither commits nor rolls back those transactions.
                If IdFlussoReturn <= 0 Then Throw New Exception("er_SalvaFile")

                ' The DDT key, the stored flow id and ObjAnagraficaFlusso.Codice are linked with
                ' the "ddtvendita" tag; the local file is deleted only after both steps succeed,
                ' so on any failure it stays on disk.
                If Not MyFuncElem.InserisciDocFlussoEDI(DBData, DBDataTran, ObjTestataDDT.Chiave, IdFlussoReturn, ObjAnagraficaFlusso.Codice, "ddtvendita") Then Throw New Exception("er_InserisciDocFlussoEDI_" & IdFlussoReturn)

                '''''''''' cancellazione file 
                System.IO.File.Delete(OffCavo_DirEx)
            End If


            ' The empty string is the success value, also returned when KDoc was skipped.
            GeneraFile_SYVADEX_TORDELIXDdtVen = ""

        Catch ex As Exception
            ' Every exception is logged for the current user and its message returned, so callers
            ' must treat any non-empty result as failure; "errore generico" covers blank messages.
            Utility.LogRecord(ex, Login.Utente)
            If (ex.Message & "" & "").Trim <> "" Then
                GeneraFile_SYVADEX_TORDELIXDdtVen = ex.Message

            Else
                GeneraFile_SYVADEX_TORDELIXDdtVen = "errore generico"
            End If

        Finally
            ' On the normal path the stream is already closed, and a second Close on a FileStream
            ' has no effect.
            If Not MyFileStream Is Nothing Then MyFileStream.Close()
        End Try

    End Function


End Class
