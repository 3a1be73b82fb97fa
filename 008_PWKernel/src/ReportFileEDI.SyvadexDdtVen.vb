' Writes an EDIFACT DESADV despatch advice for one sales delivery note to a temporary text file,
' stores that file in the document archive and links it to an EDI flow record.
' GeneraFile_SYVADEX_DdtVen first loads the delivery-note header, its notes, the party records and
' the packing list. It then emits segments in a fixed order: message header, dates and references,
' parties, a CPS hierarchy of pallets, packages and item lines, weight and count totals, and the
' closing UNT. One counter tallies every segment written so that UNT can report the total.
Imports System
Imports System.IO
Imports System.IO.File
Imports System.Text
Imports System.Data
Imports System.Data.Odbc
Imports System.Math
Imports System.Convert
Imports System.Web
Imports System.Web.UI.WebControls
Imports TelnoVan.Utility
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan.Extensions
Imports TelnoVan.TelnoVan.Extensions.UtilityExtensions
Imports PWKernel.Utility
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniDDTVendita
Imports TelnoVan.TelnoVan.Extensions.DateExtensions
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniCondivise
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniOrdini
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.Login
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniCommercio
Imports PWKernel.FunzioniPackingList
Imports PWKernel.FunzioniEtichette
Imports PWKernel.FunzioniPegasoWeb

Partial Public Class ReportFileEDI

#Region "Generica"

#Region "EDIFACT"

#Region "DesAdv"

        ''' <summary>
        ''' DBDataRead serves every lookup. DBData/DBDataTran and DBArchivio/DBArchivioTran are only
        ''' handed to the archive and link calls at the end, and this method neither commits nor
        ''' rolls them back. KDoc is the delivery-note key as text, ObjAzienda supplies the sender
        ''' party, and ObjAnagraficaFlusso chooses how item codes are written and identifies the
        ''' flow in the link record. Returns "" when the file was archived, and also when KDoc
        ''' parses to zero or less. Otherwise it returns the exception message, or "errore generico"
        ''' when that message is blank.
        ''' </summary>
        Public Function GeneraFile_SYVADEX_DdtVen(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, _
                                                ByVal KDoc As String, ByRef DocConErrore As String, _
                                                ByVal ObjAzienda As StrutturaAzienda, ByVal ObjAnagraficaFlusso As AnagraficaFlusso) As String

            ' Each helper is built on the class's Login, so lookups run for the current user.
            ' Login.Utente is also the user written to the archive record and to the error log.
            Dim AnagraficHandler As New FunzioniAnagrafiche(Login)
            Dim PWHandler As New FunzioniPegasoWeb(Login)
            Dim DDTVHandler As New FunzioniDDTVendita(Login)
            Dim ElementiHandler As New FunzioniElementi(Login)
            Dim DocumentaleHandler As New FunzioniDocumentale(Login)
            Dim OrdiniVHandler As New FunzioniOrdiniVendita(Login)
            Dim ProdottiHandler As New FunzioniProdotti(Login)
            Dim PackingListHandler As New FunzioniPackingList(Login)
            Dim EtichetteHandler As New FunzioniEtichette(Login)

            Dim NomeFile As String
            Dim FileStr As FileStream = Nothing
            Dim StringaRiga As String
            ' These are the EDIFACT separators: '+' between data elements, ':' between the
            ' components of one element, and the apostrophe that ends a segment. Each segment is
            ' assembled in StringaRiga and written with WriteLine, so the file also carries one
            ' segment per text line.
            Dim SplitRiga As String = "+"
            Dim SplitSubRiga As String = ":"
            Dim Apice As String = "'"

            Dim Errore As String = ""
            Dim IdDoc As Integer = 0
            Dim ObjTestataDDTV As New TestataDDTVendita
            Dim ObjRigaDDTV As New RigaDDT
            Dim ObjElemIntestatario As New AnagraficaElementi
            Dim ObjElemClienteFatturazione As New AnagraficaElementi
            Dim ObjElemConsorzio As New AnagraficaElementi
            Dim ObjElemVettore As New AnagraficaElementi
            Dim ObjNazione As New Nazione
            Dim ObjAddressMittente As New AnagraficaIndirizzo
            Dim ObjProdArt As New Prodotto
            Dim ObjProdFormatoA As New Prodotto
            Dim ObjProdFormatoB As New Prodotto
            Dim ObjProdFormatoD As New Prodotto
            Dim ObjReferenzaArt As New ReferenzaProdotto
            ' Holds the GS1 packaging code of the pallet or package currently being written. It is
            ' reset to "" and only filled inside the pallet loop, so the first, consignment-level
            ' PAC segment always carries an empty code.
            Dim GetCodiceGS1 As String = ""
            Dim ObjUnitaMisura As New UnitaMisura
            ' ArrNote receives the header notes, which are scanned for a customer order reference.
            ' ArrIstruzioni is declared alongside it.
            Dim ArrNote As ArrayList = Nothing
            Dim ArrIstruzioni As ArrayList = Nothing
            ' The packing list tied to this delivery note drives the whole pallet/package section.
            ' Its Numero also feeds the SSCC codes.
            Dim ObjPackingListTest As New TestataPackingList
            Dim NomeFilePath As String = ""
            Dim StrWrite As StreamWriter = Nothing

            ' These are per-call caches keyed by trimmed code, for parties, products, GS1
            ' packaging codes and units of measure. They start empty on every call, so they only
            ' avoid repeated queries within one file, e.g. the same article appearing on many
            ' package rows. On a miss the record is loaded and, where the code stores it, the key
            ' is the loaded record's own trimmed code.
            Dim HashDatiElementi As New Hashtable
            Dim HashDatiProdotti As New Hashtable
            Dim HashCodiceGS1 As New Hashtable
            Dim HashUnitaMisure As New Hashtable

            ' Running count of segments from UNH through UNT inclusive. Every block increments it
            ' just before its WriteLine, and UNT reports the final value. NumeroPallet keeps the
            ' CPS number of the pallet being written, so that its packages can name it as their
            ' parent.
            Dim NumeroRigaUNH As Integer = 0
            Dim NumeroPallet As Integer = 0
            Dim StrSql As String = ""
            Dim MyOdbcCommand As OdbcCommand = Nothing
            Dim MyOdbcDataAdapter As OdbcDataAdapter = Nothing
            Dim MyTable As DataTable = Nothing


            Try
                ' Null and the literal text "null" are treated as no document, and a zero or
                ' negative key skips all work and still returns "". A non-numeric value makes
                ' Integer.Parse throw, which the Catch turns into the returned error text.
                ' Example: " 42 " trims to "42" and is processed.
                If If(KDoc, "").Trim <> "" AndAlso If(KDoc, "").Trim <> "null" AndAlso Integer.Parse(If(KDoc, "").Trim) > 0 Then
                    NumeroRigaUNH = 0
                    GetCodiceGS1 = ""
                    ' A header key of zero or less means no delivery note was found. The thrown
                    ' message "er_RecuperaTestataDdtVendita_" plus KDoc becomes the return value,
                    ' and no file is created because the path is opened later.
                    ObjTestataDDTV = DDTVHandler.RecuperaTestataDDTVendita(DBDataRead, KDoc)
                    If ObjTestataDDTV.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDdtVendita_" & KDoc)
                    ' All notes are fetched in Html mode. Only those matching the order-reference
                    ' pattern further down produce segments.
                    ArrNote = DDTVHandler.RecuperaNoteTestataDDTVendita(DBDataRead, ObjTestataDDTV.Chiave, ModalitaRestituzioneNota.Html, NoteDaRecuperare.Tutte)

                    ' The holder (IntestatarioOriginale) is required even though its only use is
                    ' as the fallback delivery address. A code that yields a record with blank
                    ' Codice aborts the file.
                    If HashDatiElementi.ContainsKey(If(ObjTestataDDTV.IntestatarioOriginale, "").Trim) Then
                        ObjElemIntestatario = CType(HashDatiElementi(If(ObjTestataDDTV.IntestatarioOriginale, "").Trim), AnagraficaElementi)
                    Else
                        ObjElemIntestatario = ElementiHandler.PrelevaAnagraficaElementi(DBDataRead, ObjTestataDDTV.IntestatarioOriginale, ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                        If If(ObjElemIntestatario.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & ObjTestataDDTV.IntestatarioOriginale)
                    End If

                    ' The billing customer becomes the buyer party (NAD+BY) and supplies its GLN,
                    ' address and VAT number. A missing record aborts the file.
                    If HashDatiElementi.ContainsKey(If(ObjTestataDDTV.ClienteFatturazione, "").Trim) Then
                        ObjElemClienteFatturazione = CType(HashDatiElementi(If(ObjTestataDDTV.ClienteFatturazione, "").Trim), AnagraficaElementi)
                    Else
                        ObjElemClienteFatturazione = ElementiHandler.PrelevaAnagraficaElementi(DBDataRead, ObjTestataDDTV.ClienteFatturazione, ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                        If If(ObjElemClienteFatturazione.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & ObjTestataDDTV.ClienteFatturazione)
                    End If

                    ' The consortium is resolved only when the billing customer names one. A code
                    ' that yields no record raises an error just like the other parties.
                    If If(ObjElemClienteFatturazione.Consorzio, "").Trim <> "" Then
                        If HashDatiElementi.ContainsKey(If(ObjElemClienteFatturazione.Consorzio, "").Trim) Then
                            ObjElemConsorzio = CType(HashDatiElementi(If(ObjElemClienteFatturazione.Consorzio, "").Trim), AnagraficaElementi)
                        Else
                            ObjElemConsorzio = ElementiHandler.PrelevaAnagraficaElementi(DBDataRead, ObjElemClienteFatturazione.Consorzio, ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                            If If(ObjElemConsorzio.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagaraficaElementi_" & ObjElemClienteFatturazione.Consorzio)
                        End If
                    End If

                    ' The carrier is optional; with no Vettore code the NAD+CA segment is skipped
                    ' entirely. This lookup passes a different sixth flag from the other party
                    ' lookups. It is also the only party added to HashDatiElementi.
                    If If(ObjTestataDDTV.Vettore, "").Trim <> "" Then
                        If HashDatiElementi.ContainsKey(If(ObjTestataDDTV.Vettore, "").Trim) Then
                            ObjElemVettore = CType(HashDatiElementi(If(ObjTestataDDTV.Vettore, "").Trim), AnagraficaElementi)
                        Else
                            ObjElemVettore = ElementiHandler.PrelevaAnagraficaElementi(DBDataRead, ObjTestataDDTV.Vettore, ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
                            If If(ObjElemVettore.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjTestataDDTV.Vettore)
                            HashDatiElementi.Add(If(ObjElemVettore.Codice, "").Trim, ObjElemVettore)
                        End If
                    End If

                    ' A delivery note without a linked packing list cannot be described. The call
                    ' fails with the DDT key in the message, still before any file is opened.
                    ObjPackingListTest = PackingListHandler.RecuperaPackingListDaChiaveDDT(DBDataRead, ObjTestataDDTV.Chiave, 3)
                    If ObjPackingListTest.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingListDaChiaveDDT_" & CStr(ObjTestataDDTV.Chiave))

                    ' The file name is "DESADV_" plus the delivery-note number plus ".txt" in the
                    ' generic folder from Utility.CreatePath. FileMode.Create overwrites an
                    ' existing file for the same number.
                    NomeFilePath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "DESADV_" & ObjTestataDDTV.NumeroDDT & ".txt"
                    FileStr = New FileStream(NomeFilePath, FileMode.Create, FileAccess.Write)
                    ' Text is written in Windows code page 1252. Characters outside it are
                    ' replaced by the encoder rather than raising an error.
                    StrWrite = New StreamWriter(FileStr, System.Text.Encoding.GetEncoding(1252))

                    '--- SEGMENTO TESTATA FILE
                    NumeroRigaUNH = NumeroRigaUNH + 1
                    ' UNH uses the delivery-note key as message reference. UNT repeats the same
                    ' key, so the two must stay in step. The message type and version are fixed
                    ' literals.
                    StringaRiga = "UNH" & SplitRiga
                    StringaRiga = StringaRiga & ObjTestataDDTV.Chiave & SplitRiga
                    StringaRiga = StringaRiga & "DESADV" & SplitSubRiga
                    StringaRiga = StringaRiga & "D" & SplitSubRiga
                    StringaRiga = StringaRiga & "96A" & SplitSubRiga
                    StringaRiga = StringaRiga & "UN" & SplitSubRiga
                    StringaRiga = StringaRiga & "INDICO"
                    StringaRiga = StringaRiga & Apice
                    StrWrite.WriteLine(StringaRiga)

                    '----GESTISCE IL DOCUMENTO : 
                    NumeroRigaUNH = NumeroRigaUNH + 1
                    ' The delivery-note number becomes the document number in BGM. The same number
                    ' also appears in RFF+AAS and in the file name.
                    StringaRiga = "BGM" & SplitRiga
                    StringaRiga = StringaRiga & "351" & SplitRiga
                    StringaRiga = StringaRiga & ObjTestataDDTV.NumeroDDT & SplitRiga
                    StringaRiga = StringaRiga & "9" & Apice 'ORIGINALE
                    StrWrite.WriteLine(StringaRiga)

                    '----DATA DOCUMENTO
                    NumeroRigaUNH = NumeroRigaUNH + 1
                    ' The date written here is today's date at generation time, not DataDDT.
                    ' Regenerating a file on another day therefore changes this segment.
                    StringaRiga = "DTM" & SplitRiga
                    StringaRiga = StringaRiga & "137" & SplitSubRiga
                    StringaRiga = StringaRiga & Date.Now.ToString("yyyyMMdd") & SplitSubRiga
                    StringaRiga = StringaRiga & "102" & Apice
                    StrWrite.WriteLine(StringaRiga)

                    '----SPEDIZIONE: 
                    If ObjTestataDDTV.DataOraSpedizione.Year > 1 Then
                        ' An unset shipping date is skipped because a default Date has year 1. The
                        ' date is formatted as yyyyMMdd, e.g. 5 Nov 2014 becomes 20141105.
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "DTM" & SplitRiga
                        StringaRiga = StringaRiga & "11" & SplitSubRiga
                        StringaRiga = StringaRiga & ObjTestataDDTV.DataOraSpedizione.ToString("yyyyMMdd") & SplitSubRiga
                        StringaRiga = StringaRiga & "102" & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If

                    '----CONSEGNA: 
                    If Utility.IsDate(ObjTestataDDTV.DataConsegna) Then
                        ' Only Utility.IsDate gates this segment. DataConsegna is then copied as
                        ' stored, with no reformatting, unlike the shipping date above.
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "DTM" & SplitRiga
                        StringaRiga = StringaRiga & "2" & SplitSubRiga
                        StringaRiga = StringaRiga & ObjTestataDDTV.DataConsegna & SplitSubRiga
                        StringaRiga = StringaRiga & "102" & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If

                    '----INDICAZIONE DDT
                    NumeroRigaUNH = NumeroRigaUNH + 1
                    ' RFF+AAS carries the delivery-note number and is followed by a DTM with
                    ' DataDDT. DataDDT is also copied as stored, without validation or formatting.
                    StringaRiga = "RFF" & SplitRiga
                    StringaRiga = StringaRiga & "AAS" & SplitSubRiga
                    StringaRiga = StringaRiga & ObjTestataDDTV.NumeroDDT & Apice
                    StrWrite.WriteLine(StringaRiga)
                    'DATA DDT
                    NumeroRigaUNH = NumeroRigaUNH + 1
                    StringaRiga = "DTM" & SplitRiga
                    StringaRiga = StringaRiga & "171" & SplitSubRiga
                    StringaRiga = StringaRiga & ObjTestataDDTV.DataDDT & SplitSubRiga
                    StringaRiga = StringaRiga & "102" & Apice
                    StrWrite.WriteLine(StringaRiga)

                    '----NUMERO ORDINE
                    If Not ArrNote Is Nothing AndAlso ArrNote.Count > 0 Then
                        ' Every note whose trimmed text starts with "*IAS*" and contains
                        ' "RIFERIMENTO VOSTRO ORDINE" yields one RFF+ON/DTM pair. Several matching
                        ' notes therefore produce several pairs, and non-matching notes are
                        ' ignored.
                        Dim ObjNota As Nota
                        For Each ObjNota In ArrNote

                            If If(ObjNota.pa, "").Trim.ToString.StartsWith("*IAS*") AndAlso Not If(ObjNota.pa, "").Trim.ToString.IndexOf("RIFERIMENTO VOSTRO ORDINE") = -1 Then
                                ' The order number and date are read at fixed character positions
                                ' of the trimmed note: 11 characters from index 34 and 8 from
                                ' index 49. A note shorter than 57 characters makes Substring
                                ' throw, and the whole file is abandoned with that error.
                                Dim GetNumeroOrd As String = If(ObjNota.pa, "").Trim.ToString.Substring(34, 11)
                                Dim GetDataOrd As String = If(ObjNota.pa, "").Trim.ToString.Substring(49, 8)
                                ' The 8-character date is read as day/month/year with two-digit
                                ' fields at offsets 0, 3 and 6, and the century is taken from the
                                ' current year. Example: "05/11/14" in 2014 gives "20" & "14" &
                                ' "11" & "05" = "20141105".
                                GetDataOrd = Date.Now.Year.ToString.Substring(0, 2) & If(GetDataOrd, "").Trim.Substring(6, 2) & If(GetDataOrd, "").Trim.Substring(3, 2) & If(GetDataOrd, "").Trim.Substring(0, 2)
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                StringaRiga = "RFF" & SplitRiga
                                StringaRiga = StringaRiga & "ON" & SplitSubRiga
                                ' The order number passes through Utility.ValidateString with the
                                ' alphanumeric and space match types, like every free text that
                                ' goes into a segment.
                                StringaRiga = StringaRiga & Utility.ValidateString(GetNumeroOrd, MatchType.AlfaNumerico Or MatchType.Space) & Apice
                                StrWrite.WriteLine(StringaRiga)
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                StringaRiga = "DTM" & SplitRiga
                                StringaRiga = StringaRiga & "171" & SplitSubRiga
                                StringaRiga = StringaRiga & GetDataOrd & SplitSubRiga
                                StringaRiga = StringaRiga & "102" & Apice
                                StrWrite.WriteLine(StringaRiga)
                            End If
                        Next
                    End If

                    '----MITTENTE MERCE
                    NumeroRigaUNH = NumeroRigaUNH + 1
                    ' Sender party from the company record. The three '+' leave the party-id
                    ' elements empty, so the name starts in the fifth element, followed by street,
                    ' city, province, postal code and country.
                    StringaRiga = "NAD" & SplitRiga
                    StringaRiga = StringaRiga & "SU" & SplitRiga & SplitRiga & SplitRiga
                    '--- nome mittente
                    StringaRiga = StringaRiga & Utility.ValidateString(ObjAzienda.Descrizione, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                    '--- Indirizzo mittente
                    StringaRiga = StringaRiga & Utility.ValidateString(ObjAzienda.Indirizzo.Trim, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                    StringaRiga = StringaRiga & Utility.ValidateString(ObjAzienda.Citta, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                    StringaRiga = StringaRiga & Utility.ValidateString(ObjAzienda.Provincia, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                    StringaRiga = StringaRiga & ObjAzienda.Cap & SplitRiga
                    ' The country code is turned into the PREFISSONAZIONE2 value of an_nazioni.
                    ' With no country (0) or no matching row, the element stays empty and the
                    ' segment ends right after the postal code's '+'.
                    If ObjAzienda.Nazione > 0 Then
                        StrSql = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                        MyOdbcCommand = New Odbc.OdbcCommand(StrSql, DBDataRead)
                        ' ODBC binds '?' markers by position, so the "@CODICE" name is only a
                        ' label. The code is passed as text.
                        MyOdbcCommand.Parameters.AddWithValue("@CODICE", ObjAzienda.Nazione.ToString)
                        MyOdbcDataAdapter = New Odbc.OdbcDataAdapter(MyOdbcCommand)
                        MyTable = New DataTable
                        MyOdbcDataAdapter.Fill(MyTable)
                        ' Every returned row is appended with no separator. A single match writes
                        ' one prefix; duplicates in an_nazioni would be concatenated into one
                        ' element.
                        For Each Rows As DataRow In MyTable.Rows
                            StringaRiga = StringaRiga & Rows.Item("PREFISSONAZIONE2").trim
                        Next
                    End If
                    StringaRiga = StringaRiga & Apice
                    StrWrite.WriteLine(StringaRiga)
                    ' The VAT reference follows its party segment only when a VAT number is
                    ' present. It is counted like any other segment.
                    If If(ObjAzienda.PartitaIva, "").Trim <> "" Then
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "RFF" & SplitRiga
                        StringaRiga = StringaRiga & "VA" & SplitSubRiga
                        StringaRiga = StringaRiga & ObjAzienda.PartitaIva & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If

                    '----ACQUIRENTE
                    NumeroRigaUNH = NumeroRigaUNH + 1
                    ' Buyer party: the GLN goes in the party-id element, but only when the address
                    ' record exists (Codice > 0) and has a non-blank CodiceGLN.
                    StringaRiga = "NAD" & SplitRiga
                    StringaRiga = StringaRiga & "BY" & SplitRiga
                    ' The first address of the billing customer is used. Indirizzi must hold at
                    ' least one entry, otherwise the index raises an error and the file is
                    ' abandoned. ObjAddressMittente is reused below for the carrier, consignee and
                    ' package addresses.
                    ObjAddressMittente = ObjElemClienteFatturazione.Indirizzi(0)
                    '--- GLN acquirente
                    If ObjAddressMittente.Codice > 0 AndAlso If(ObjAddressMittente.CodiceGLN, "").Trim <> "" Then
                        StringaRiga = StringaRiga & If(ObjAddressMittente.CodiceGLN, "").Trim & SplitRiga
                    Else
                        StringaRiga = StringaRiga & "" & SplitRiga
                    End If
                    ' This empty element keeps the name in the same position as in the sender
                    ' segment.
                    StringaRiga = StringaRiga & "" & SplitRiga
                    '--- nome acquirente
                    StringaRiga = StringaRiga & Utility.ValidateString(ObjElemClienteFatturazione.RagioneSociale, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                    '--- Indirizzo acquirente
                    StringaRiga = StringaRiga & Utility.ValidateString((ObjAddressMittente.Via & " " & ObjAddressMittente.Civico).Trim, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                    ' Street and house number are joined with one space and trimmed before
                    ' validation, so a missing number leaves no trailing blank.
                    StringaRiga = StringaRiga & Utility.ValidateString(ObjAddressMittente.Localita, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                    StringaRiga = StringaRiga & Utility.ValidateString(ObjAddressMittente.Provincia, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                    StringaRiga = StringaRiga & ObjAddressMittente.CAP & SplitRiga
                    If ObjAddressMittente.Nazione > 0 Then
                        StrSql = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                        MyOdbcCommand = New Odbc.OdbcCommand(StrSql, DBDataRead)
                        MyOdbcCommand.Parameters.AddWithValue("@CODICE", ObjAddressMittente.Nazione.ToString)
                        MyOdbcDataAdapter = New Odbc.OdbcDataAdapter(MyOdbcCommand)
                        MyTable = New DataTable
                        MyOdbcDataAdapter.Fill(MyTable)
                        For Each Rows As DataRow In MyTable.Rows
                            StringaRiga = StringaRiga & Rows.Item("PREFISSONAZIONE2").trim
                        Next
                    End If
                    StringaRiga = StringaRiga & Apice
                    StrWrite.WriteLine(StringaRiga)
                    ' The buyer's VAT number is written as stored, without the ValidateString pass
                    ' used for names and addresses.
                    If If(ObjElemClienteFatturazione.PartitaIVA, "").Trim <> "" Then
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "RFF" & SplitRiga
                        StringaRiga = StringaRiga & "VA" & SplitSubRiga
                        StringaRiga = StringaRiga & ObjElemClienteFatturazione.PartitaIVA & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If
                    '----VETTORE
                    If If(ObjTestataDDTV.Vettore, "").Trim() <> "" Then
                        ' Carrier party, written only when the header has a Vettore code. Like the
                        ' sender, it leaves the id elements empty and begins with the name.
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "NAD" & SplitRiga
                        StringaRiga = StringaRiga & "CA" & SplitRiga & SplitRiga & SplitRiga
                        StringaRiga = StringaRiga & Utility.ValidateString(ObjElemVettore.RagioneSociale.Trim, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                        ' A carrier with no addresses still produces the segment, which then ends
                        ' right after the name and its '+'. The address fields come from the first
                        ' address only.
                        If ObjElemVettore.Indirizzi.Count > 0 Then
                            ObjAddressMittente = ObjElemVettore.Indirizzi(0)
                            StringaRiga = StringaRiga & Utility.ValidateString((ObjAddressMittente.Via & " " & ObjAddressMittente.Civico).trim, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                            StringaRiga = StringaRiga & Utility.ValidateString(ObjAddressMittente.Localita, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                            StringaRiga = StringaRiga & Utility.ValidateString(ObjAddressMittente.Provincia, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                            StringaRiga = StringaRiga & ObjAddressMittente.CAP & SplitRiga
                            If ObjAddressMittente.Nazione > 0 Then
                                StrSql = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                                MyOdbcCommand = New Odbc.OdbcCommand(StrSql, DBDataRead)
                                MyOdbcCommand.Parameters.AddWithValue("@CODICE", ObjAddressMittente.Nazione.ToString)
                                MyOdbcDataAdapter = New Odbc.OdbcDataAdapter(MyOdbcCommand)
                                MyTable = New DataTable
                                MyOdbcDataAdapter.Fill(MyTable)
                                For Each Rows As DataRow In MyTable.Rows
                                    StringaRiga = StringaRiga & Rows.Item("PREFISSONAZIONE2").trim
                                Next
                            End If
                        End If
                        StringaRiga = StringaRiga & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If

                    '----DESTINATARIO MERCE
                    If ObjTestataDDTV.IndirizzoAlternativo <> "" Then
                        ' The consignee address is the delivery note's alternative address when
                        ' one is set, otherwise the holder's first address. In both cases the
                        ' segment is only written when the resulting address record has a positive
                        ' Codice.
                        ObjAddressMittente = ElementiHandler.PrelevaAnagraficaIndirizzo(DBDataRead, ObjTestataDDTV.IndirizzoAlternativo)
                    Else
                        ObjAddressMittente = ObjElemIntestatario.Indirizzi(0)
                    End If
                    '--- Indirizzo destinatario merce
                    If ObjAddressMittente.Codice > 0 Then
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "NAD" & SplitRiga
                        StringaRiga = StringaRiga & "DP" & SplitRiga
                        '--- GLN destinatario merce
                        If ObjAddressMittente.Codice > 0 AndAlso If(ObjAddressMittente.CodiceGLN, "").Trim <> "" Then
                            ' Unlike the buyer, the consignee GLN is written as a composite: GLN,
                            ' an empty component and "9". An empty GLN leaves "::9".
                            StringaRiga = StringaRiga & If(ObjAddressMittente.CodiceGLN, "").Trim & SplitSubRiga
                        Else
                            StringaRiga = StringaRiga & "" & SplitSubRiga
                        End If
                        StringaRiga = StringaRiga & "" & SplitSubRiga
                        ' The two '+' after "9" leave one empty element, so the name sits in the
                        ' fifth element as in the other party segments.
                        StringaRiga = StringaRiga & "9" & SplitRiga & SplitRiga
                        '--- nome destinatario merce
                        StringaRiga = StringaRiga & Utility.ValidateString(If(ObjAddressMittente.Descrizione, "").Trim, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                        '--- Indirizzo destinatario merce
                        If ObjAddressMittente.Codice > 0 Then
                            ' Only Via is written for the consignee street. Civico is not appended
                            ' here, unlike the buyer and carrier addresses.
                            StringaRiga = StringaRiga & Utility.ValidateString(If(ObjAddressMittente.Via, "").Trim, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                        Else
                            StringaRiga = StringaRiga & "" & SplitRiga
                        End If
                        If ObjAddressMittente.Codice > 0 Then
                            StringaRiga = StringaRiga & Utility.ValidateString(If(ObjAddressMittente.Localita, "").Trim, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                        Else
                            StringaRiga = StringaRiga & "" & SplitRiga
                        End If
                        If ObjAddressMittente.Codice > 0 Then
                            StringaRiga = StringaRiga & Utility.ValidateString(If(ObjAddressMittente.Provincia, "").Trim, MatchType.AlfaNumerico Or MatchType.Space) & SplitRiga
                        Else
                            StringaRiga = StringaRiga & "" & SplitRiga
                        End If
                        If ObjAddressMittente.Codice > 0 Then
                            StringaRiga = StringaRiga & If(ObjAddressMittente.CAP, "").Trim & SplitRiga
                        Else
                            StringaRiga = StringaRiga & "" & SplitRiga
                        End If
                        If ObjAddressMittente.Codice > 0 AndAlso ObjAddressMittente.Nazione > 0 Then
                            StrSql = "SELECT PREFISSONAZIONE2 FROM an_nazioni WHERE CODICE = ?"
                            MyOdbcCommand = New Odbc.OdbcCommand(StrSql, DBDataRead)
                            MyOdbcCommand.Parameters.AddWithValue("@CODICE", ObjAddressMittente.Nazione.ToString)
                            MyOdbcDataAdapter = New Odbc.OdbcDataAdapter(MyOdbcCommand)
                            MyTable = New DataTable
                            MyOdbcDataAdapter.Fill(MyTable)
                            For Each Rows As DataRow In MyTable.Rows
                                StringaRiga = StringaRiga & Rows.Item("PREFISSONAZIONE2").trim
                            Next
                        End If
                        StringaRiga = StringaRiga & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If

                    '----PALLET
                    Dim NumeroColliUNh As Integer = 0
                    Dim NumeroPalletUNh As Integer = 0

                    ' The first CPS is the root of the packing hierarchy, always numbered 1 with
                    ' no parent. Every pallet CPS below names 1 as its parent.
                    NumeroPalletUNh = NumeroPalletUNh + 1
                    NumeroRigaUNH = NumeroRigaUNH + 1
                    StringaRiga = "CPS" & SplitRiga
                    StringaRiga = StringaRiga & NumeroPalletUNh & Apice
                    StrWrite.WriteLine(StringaRiga)

                    NumeroRigaUNH = NumeroRigaUNH + 1
                    ' The root PAC has an empty first element and uses GetCodiceGS1, which is
                    ' still "" here, so it is written as "PAC++50+::9'".
                    StringaRiga = "PAC" & SplitRiga
                    StringaRiga = StringaRiga & SplitRiga
                    StringaRiga = StringaRiga & "50" & SplitRiga
                    StringaRiga = StringaRiga & GetCodiceGS1 & SplitSubRiga
                    StringaRiga = StringaRiga & SplitSubRiga
                    StringaRiga = StringaRiga & "9" & Apice
                    StrWrite.WriteLine(StringaRiga)

                    ' These hold the packaging product and the first article of the package being
                    ' processed, reloaded for each package.
                    Dim ArtProdottoAssociato As String = ""
                    Dim ArtTopPallet2 As String = ""

                    Dim Key As String = ""
                    Dim ArrPallet As SortedList = Nothing
                    Dim ArrColliAssociati As ArrayList = Nothing
                    ' Pallets come back as a SortedList. Each value is itself a SortedList of
                    ' packages on that pallet, and each package value is a list of RigaPackingList
                    ' rows. The outer and inner keys are texts whose part after the first '-' is
                    ' the pallet or package number used in the SSCC. A missing or empty result
                    ' skips the whole hierarchy.
                    Dim ArrColliRighe As SortedList = PackingListHandler.RecuperaHashPalletColliRighePackingList(DBDataRead, ObjPackingListTest.Chiave)
                    If Not ArrColliRighe Is Nothing AndAlso ArrColliRighe.Count > 0 Then
                        For Each MyEntryCollo As DictionaryEntry In ArrColliRighe
                            ArrPallet = MyEntryCollo.Value
                            ' The pallet's product code is read from the TipoPallet of the first
                            ' row of its first package. The member access is late-bound, so a
                            ' wrong shape fails only at run time.
                            Key = ArrPallet.Values(0)(0).TipoPallet
                            'Prodotto del pallet
                            If HashDatiProdotti.ContainsKey(If(Key, "").Trim) Then
                                ' The pallet product must exist, and its GS1 packaging code is
                                ' then required. Either gap aborts the file with the missing code
                                ' in the message.
                                ObjProdFormatoB = CType(HashDatiProdotti(If(Key, "").Trim), Prodotto)
                            Else
                                ObjProdFormatoB = ProdottiHandler.PrelevaProdotto(DBDataRead, If(Key, "").Trim, False, False)
                                If If(ObjProdFormatoB.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(Key, "").Trim)
                                HashDatiProdotti.Add(If(ObjProdFormatoB.Codice, "").Trim, ObjProdFormatoB)
                            End If
                            'CodiceProdotto ean
                            If HashCodiceGS1.ContainsKey(If(ObjProdFormatoB.Codice, "").Trim) Then
                                GetCodiceGS1 = HashCodiceGS1(If(ObjProdFormatoB.Codice, "").Trim)
                            Else
                                ' The GS1 code is read from table an_prod_pimb by matching
                                ' CODEPRODOTTO to the product code and taking CODEGS1. A blank
                                ' result raises an error, so every pallet and package type needs
                                ' this code.
                                GetCodiceGS1 = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", If(ObjProdFormatoB.Codice, "").Trim, "CODEPRODOTTO", "CODEGS1", True, Nothing, "", -1)
                                If If(GetCodiceGS1, "").Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & If(ObjProdFormatoB.Codice, "").Trim)
                                HashCodiceGS1.Add(If(ObjProdFormatoB.Codice, "").Trim, GetCodiceGS1)
                            End If

                            ' Pallets and packages share one CPS counter, and a pallet always
                            ' names the root 1 as parent. Example with two pallets of one package
                            ' each: root CPS+1, pallet CPS+2+1, package CPS+3+2, pallet CPS+4+1,
                            ' package CPS+5+4.
                            NumeroPalletUNh = NumeroPalletUNh + 1
                            NumeroRigaUNH = NumeroRigaUNH + 1
                            StringaRiga = "CPS" & SplitRiga
                            StringaRiga = StringaRiga & NumeroPalletUNh & SplitRiga
                            '--- ma è questo numero che si aggiorna successivamente quando nel tracciato abbiamo degli imballi associati ai pallet.
                            StringaRiga = StringaRiga & "1"
                            StringaRiga = StringaRiga & Apice
                            StrWrite.WriteLine(StringaRiga)

                            ' Pallet PAC: one unit of the pallet type with its GS1 code and "::9".
                            ' The package PAC further down omits the "::9" part.
                            NumeroRigaUNH = NumeroRigaUNH + 1
                            StringaRiga = "PAC" & SplitRiga
                            StringaRiga = StringaRiga & "1"
                            StringaRiga = StringaRiga & SplitRiga
                            StringaRiga = StringaRiga & SplitRiga
                            StringaRiga = StringaRiga & GetCodiceGS1 & SplitSubRiga
                            StringaRiga = StringaRiga & SplitSubRiga
                            StringaRiga = StringaRiga & "9" & Apice
                            StrWrite.WriteLine(StringaRiga)

                            NumeroRigaUNH = NumeroRigaUNH + 1
                            StringaRiga = "PCI" & SplitRiga
                            StringaRiga = StringaRiga & "33E" & Apice
                            StrWrite.WriteLine(StringaRiga)

                            NumeroRigaUNH = NumeroRigaUNH + 1
                            StringaRiga = "GIN" & SplitRiga
                            StringaRiga = StringaRiga & "BJ" & SplitRiga
                            ' The pallet SSCC is built from the packing-list number and the
                            ' integer after the first '-' of the pallet key, e.g. a key ending in
                            ' "-3" gives 3. Any "(00)" text is removed so the segment carries the
                            ' bare code, and a key without '-' raises an error.
                            StringaRiga = StringaRiga & EtichetteHandler.CostruisciSSCC(ObjPackingListTest.Numero, CInt(MyEntryCollo.Key.ToString.Split("-"c)(1)), TipoSSCC.Pallet).Replace("(00)", "") & Apice
                            StrWrite.WriteLine(StringaRiga)

                            ' The pallet's CPS number is saved before the package loop moves
                            ' NumeroPalletUNh on. Every package of this pallet then names it as
                            ' parent.
                            NumeroPallet = NumeroPalletUNh
                            For Each MyEntry2 As System.Collections.DictionaryEntry In MyEntryCollo.Value
                                ArrColliAssociati = MyEntry2.Value
                                ' ComponenteImballo of the first row identifies the package type.
                                ' That product and its GS1 code are resolved and required exactly
                                ' like the pallet type.
                                ArtProdottoAssociato = ArrColliAssociati(0).ComponenteImballo ' ImballoAssociato
                                'ProdottoAssociato
                                If HashDatiProdotti.ContainsKey(If(ArtProdottoAssociato, "").Trim) Then
                                    ObjProdFormatoA = CType(HashDatiProdotti(If(ArtProdottoAssociato, "").Trim), Prodotto)
                                Else
                                    ObjProdFormatoA = ProdottiHandler.PrelevaProdotto(DBDataRead, If(ArtProdottoAssociato, "").Trim, False, False)
                                    If If(ObjProdFormatoA.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(ArtProdottoAssociato, "").Trim)
                                    HashDatiProdotti.Add(If(ObjProdFormatoA.Codice, "").Trim, ObjProdFormatoA)
                                End If
                                'CodiceProdotto ean
                                If HashCodiceGS1.ContainsKey(If(ObjProdFormatoA.Codice, "").Trim) Then
                                    GetCodiceGS1 = HashCodiceGS1(If(ObjProdFormatoA.Codice, "").Trim)
                                Else
                                    GetCodiceGS1 = Utility.GetCodeValue(DBDataRead, "an_prod_pimb", If(ObjProdFormatoA.Codice, "").Trim, "CODEPRODOTTO", "CODEGS1", True, Nothing, "", -1)
                                    If If(GetCodiceGS1, "").Trim = "" Then Throw New Exception("er_REcuepraCodificaGS1Imb_" & If(ObjProdFormatoA.Codice, "").Trim)
                                    HashCodiceGS1.Add(If(ObjProdFormatoA.Codice, "").Trim, GetCodiceGS1)
                                End If
                                '-----
                                'CPS+1+3
                                '-----
                                '------ IMBALLI ASSOCIATI
                                NumeroPalletUNh = NumeroPalletUNh + 1
                                ' The package CPS takes the next shared number and points at its
                                ' pallet through NumeroPallet.
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                StringaRiga = "CPS" & SplitRiga
                                StringaRiga = StringaRiga & NumeroPalletUNh & SplitRiga
                                StringaRiga = StringaRiga & NumeroPallet
                                StringaRiga = StringaRiga & Apice
                                StrWrite.WriteLine(StringaRiga)

                                '----
                                'PAC+1++codice imballo'
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                ' This PAC has no "::9" after the GS1 code, unlike the pallet PAC
                                ' above.
                                StringaRiga = "PAC" & SplitRiga
                                StringaRiga = StringaRiga & "1"
                                StringaRiga = StringaRiga & SplitRiga
                                StringaRiga = StringaRiga & SplitRiga
                                StringaRiga = StringaRiga & GetCodiceGS1 & Apice
                                StrWrite.WriteLine(StringaRiga)
                                '----
                                'PCI+33E
                                'GIN+BJ+SSCC collo
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                StringaRiga = "PCI" & SplitRiga
                                StringaRiga = StringaRiga & "33E" & Apice
                                StrWrite.WriteLine(StringaRiga)
                                '----
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                StringaRiga = "GIN" & SplitRiga
                                StringaRiga = StringaRiga & "BJ" & SplitRiga
                                ' Same SSCC builder as for pallets, but with TipoSSCC.Colli and
                                ' the number after the first '-' of the package key.
                                StringaRiga = StringaRiga & EtichetteHandler.CostruisciSSCC(ObjPackingListTest.Numero, CInt(MyEntry2.Key.ToString.Split("-"c)(1)), TipoSSCC.Colli).Replace("(00)", "") & Apice
                                StrWrite.WriteLine(StringaRiga)

                                ' The package-level LIN uses the product of the first row only, so
                                ' a mixed package is described at this level by its first article.
                                ArtTopPallet2 = ArrColliAssociati(0).CodiceProdotto
                                'ProdottoAssociato
                                If HashDatiProdotti.ContainsKey(If(ArtTopPallet2, "").Trim) Then
                                    ObjProdFormatoD = CType(HashDatiProdotti(If(ArtTopPallet2, "").Trim), Prodotto)
                                Else
                                    ObjProdFormatoD = ProdottiHandler.PrelevaProdotto(DBDataRead, If(ArtTopPallet2, "").Trim, False, False)
                                    If If(ObjProdFormatoD.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(ArtTopPallet2, "").Trim)
                                    HashDatiProdotti.Add(If(ObjProdFormatoD.Codice, "").Trim, ObjProdFormatoD)
                                End If
                                '--- GENERO RIGHE 
                                '----
                                'LIN+1++3337458019276:EN'
                                NumeroColliUNh = NumeroColliUNh + 1
                                ' NumeroColliUNh numbers every LIN in the message, covering both
                                ' package-level and row-level lines. Example: a package with two
                                ' rows gives LIN+1 for the package and LIN+2, LIN+3 for the rows,
                                ' and the next package starts at LIN+4.
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                StringaRiga = "LIN" & SplitRiga
                                StringaRiga = StringaRiga & NumeroColliUNh & SplitRiga & SplitRiga
                                ' With CodiceEAN the stored Ean13 is used when present. In every
                                ' other case, including CodiceEAN with a blank Ean13, the internal
                                ' product code is written followed by the check digit from
                                ' CalcolaEan13_checkDigit computed on that code.
                                Select Case ObjAnagraficaFlusso.TipoCodiceProdotto
                                    Case TipoCodiceProdotto.CodiceProdotto
                                        StringaRiga = StringaRiga & If(ObjProdFormatoD.Codice, "").Trim() & ProdottiHandler.CalcolaEan13_checkDigit(If(ObjProdFormatoD.Codice, "").Trim()) & SplitSubRiga
                                    Case TipoCodiceProdotto.CodiceEAN
                                        If If(ObjProdFormatoD.Ean13, "").Trim.IsNotEmpty Then
                                            StringaRiga = StringaRiga & If(ObjProdFormatoD.Ean13, "").Trim & SplitSubRiga
                                        Else
                                            StringaRiga = StringaRiga & If(ObjProdFormatoD.Codice, "").Trim() & ProdottiHandler.CalcolaEan13_checkDigit(If(ObjProdFormatoD.Codice, "").Trim()) & SplitSubRiga
                                        End If
                                    Case Else
                                        StringaRiga = StringaRiga & If(ObjProdFormatoD.Codice, "").Trim() & ProdottiHandler.CalcolaEan13_checkDigit(If(ObjProdFormatoD.Codice, "").Trim()) & SplitSubRiga
                                End Select
                                StringaRiga = StringaRiga & "EN" & Apice
                                StrWrite.WriteLine(StringaRiga)
                                '----
                                'IMD++GEN+TU::9'
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                ' The package-level description carries only fixed codes and no
                                ' text, unlike the row-level IMD.
                                StringaRiga = "IMD" & SplitRiga
                                StringaRiga = StringaRiga & SplitRiga
                                StringaRiga = StringaRiga & "GEN" & SplitRiga
                                StringaRiga = StringaRiga & "TU" & SplitSubRiga
                                StringaRiga = StringaRiga & SplitSubRiga
                                StringaRiga = StringaRiga & "9"
                                StringaRiga = StringaRiga & Apice
                                StrWrite.WriteLine(StringaRiga)

                                'QTY+12:1:PCE'
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                ' The package itself is counted as one piece.
                                StringaRiga = "QTY" & SplitRiga
                                StringaRiga = StringaRiga & "12" & SplitSubRiga
                                StringaRiga = StringaRiga & "1" & SplitSubRiga
                                StringaRiga = StringaRiga & "PCE" & Apice
                                StrWrite.WriteLine(StringaRiga)

                                'QTY+59:quantità totale del collo:PCE'
                                NumeroRigaUNH = NumeroRigaUNH + 1
                                StringaRiga = "QTY" & SplitRiga
                                StringaRiga = StringaRiga & "59" & SplitSubRiga
                                ' The package total sums QuantitaAssociata over all its rows and
                                ' drops the fraction. Example: rows of 2.5 and 3 give 5.5, written
                                ' as 5.
                                Dim QuantitaTotale As Decimal = 0
                                Dim ObjRigaColli As RigaPackingList
                                For Each ObjRigaColli In MyEntry2.Value
                                    QuantitaTotale = QuantitaTotale + ObjRigaColli.QuantitaAssociata
                                Next
                                StringaRiga = StringaRiga & Math.Truncate(QuantitaTotale) & SplitSubRiga
                                StringaRiga = StringaRiga & "PCE" & Apice
                                StrWrite.WriteLine(StringaRiga)

                                '--- LUOGO DI CONSEGNA DEL COLLO
                                If ArrColliAssociati(0).CodIndiCons > 0 Then
                                    ' The package's own delivery point comes from CodIndiCons.
                                    ' Without one, an empty address is used so that the LOC
                                    ' segment is skipped.
                                    ObjAddressMittente = ElementiHandler.PrelevaAnagraficaIndirizzo(DBDataRead, ArrColliAssociati(0).CodIndiCons)
                                Else
                                    ObjAddressMittente = New AnagraficaIndirizzo
                                End If
                                ' LOC is written only for an existing address whose Nota does not
                                ' start with "0001".
                                If ObjAddressMittente.Codice > 0 AndAlso Not If(ObjAddressMittente.Nota, "").Trim.StartsWith("0001") Then
                                    NumeroRigaUNH = NumeroRigaUNH + 1
                                    StringaRiga = "LOC" & SplitRiga
                                    StringaRiga = StringaRiga & "7" & SplitRiga
                                    ' With a store code the location id is "code::89", otherwise
                                    ' all three components are left empty. The description always
                                    ' follows as the fourth component.
                                    If If(ObjAddressMittente.CodiceNegozio, "").Trim <> "" Then
                                        StringaRiga = StringaRiga & If(ObjAddressMittente.CodiceNegozio, "").Trim & SplitSubRiga
                                        StringaRiga = StringaRiga & SplitSubRiga
                                        StringaRiga = StringaRiga & "89" & SplitSubRiga
                                    Else
                                        StringaRiga = StringaRiga & SplitSubRiga
                                        StringaRiga = StringaRiga & SplitSubRiga
                                        StringaRiga = StringaRiga & SplitSubRiga
                                    End If
                                    ' The description joins the address name, street, number and
                                    ' locality. After validation it is cut to its first 70
                                    ' characters of the trimmed text; shorter values are written
                                    ' untrimmed.
                                    Dim DescLuogo As String = Utility.ValidateString(ObjAddressMittente.Descrizione & " " & (ObjAddressMittente.Via & " " & ObjAddressMittente.Civico & " " & ObjAddressMittente.Localita).Trim, MatchType.AlfaNumerico Or MatchType.Space)
                                    If If(DescLuogo, "").Trim.Length > 70 Then
                                        DescLuogo = If(DescLuogo, "").Trim.Substring(0, 70)
                                    End If
                                    StringaRiga = StringaRiga & DescLuogo
                                    StringaRiga = StringaRiga & Apice
                                    StrWrite.WriteLine(StringaRiga)
                                End If

                                '--- RIGHE DEL COLLO
                                For Each ObjRigaPacking As RigaPackingList In MyEntry2.Value
                                    ' One LIN/IMD/QTY/DTM/PCI/GIN group is written per packing
                                    ' row, and each row's product must exist.
                                    If HashDatiProdotti.ContainsKey(If(ObjRigaPacking.CodiceProdotto, "").Trim) Then
                                        ObjProdFormatoD = CType(HashDatiProdotti(If(ObjRigaPacking.CodiceProdotto, "").Trim), Prodotto)
                                    Else
                                        ObjProdFormatoD = ProdottiHandler.PrelevaProdotto(DBDataRead, If(ObjRigaPacking.CodiceProdotto, "").Trim, False, False)
                                        If If(ObjProdFormatoD.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & If(ObjRigaPacking.CodiceProdotto, "").Trim)
                                        HashDatiProdotti.Add(If(ObjProdFormatoD.Codice, "").Trim, ObjProdFormatoD)
                                    End If

                                    NumeroColliUNh = NumeroColliUNh + 1
                                    NumeroRigaUNH = NumeroRigaUNH + 1
                                    StringaRiga = "LIN" & SplitRiga
                                    StringaRiga = StringaRiga & NumeroColliUNh & SplitRiga & SplitRiga
                                    Select Case ObjAnagraficaFlusso.TipoCodiceProdotto
                                        Case TipoCodiceProdotto.CodiceProdotto
                                            StringaRiga = StringaRiga & If(ObjProdFormatoD.Codice, "").Trim() & ProdottiHandler.CalcolaEan13_checkDigit(If(ObjProdFormatoD.Codice, "").Trim()) & SplitSubRiga
                                        Case TipoCodiceProdotto.CodiceEAN
                                            If If(ObjProdFormatoD.Ean13, "").Trim.IsNotEmpty Then
                                                StringaRiga = StringaRiga & If(ObjProdFormatoD.Ean13, "").Trim & SplitSubRiga
                                            Else
                                                StringaRiga = StringaRiga & If(ObjProdFormatoD.Codice, "").Trim() & ProdottiHandler.CalcolaEan13_checkDigit(If(ObjProdFormatoD.Codice, "").Trim()) & SplitSubRiga
                                            End If
                                        Case Else
                                            StringaRiga = StringaRiga & If(ObjProdFormatoD.Codice, "").Trim() & ProdottiHandler.CalcolaEan13_checkDigit(If(ObjProdFormatoD.Codice, "").Trim()) & SplitSubRiga
                                    End Select
                                    StringaRiga = StringaRiga & "EN" & Apice
                                    StrWrite.WriteLine(StringaRiga)
                                    '----
                                    'IMD+F+GEN+CU::9:descrizione'
                                    NumeroRigaUNH = NumeroRigaUNH + 1
                                    StringaRiga = "IMD" & SplitRiga
                                    StringaRiga = StringaRiga & "F" & SplitRiga
                                    StringaRiga = StringaRiga & "GEN" & SplitRiga
                                    StringaRiga = StringaRiga & "CU" & SplitSubRiga
                                    StringaRiga = StringaRiga & SplitSubRiga
                                    StringaRiga = StringaRiga & "9" & SplitSubRiga
                                    ' '+' and ':' in the article description are prefixed with
                                    ' '?', the EDIFACT release character, before validation, so
                                    ' that they are not read as separators.
                                    Dim DescArticolo As String = Utility.ValidateString(If(ObjRigaPacking.DescrizioneProdotto, "").Trim.Replace("+", "?+").Replace(":", "?:"), MatchType.AlfaNumerico Or MatchType.Space)
                                    If DescArticolo.ToString.Length > 70 Then
                                        DescArticolo = DescArticolo.Substring(0, 70)
                                    End If
                                    ' Cutting at 70 characters can split a "?+" pair and leave a
                                    ' lone '?' at the end, which would escape the closing
                                    ' apostrophe. Any trailing '?' characters are therefore
                                    ' stripped.
                                    If If(DescArticolo, "").Trim.EndsWith("?") Then
                                        DescArticolo = If(DescArticolo, "").Trim.TrimEnd("?"c)
                                    End If
                                    StringaRiga = StringaRiga & DescArticolo & Apice
                                    StrWrite.WriteLine(StringaRiga)

                                    'QTY+12:1:PCE'
                                    NumeroRigaUNH = NumeroRigaUNH + 1
                                    StringaRiga = "QTY" & SplitRiga
                                    StringaRiga = StringaRiga & "12" & SplitSubRiga
                                    ' The row quantity is written through default string
                                    ' conversion, with the unit taken from the product's unit of
                                    ' measure.
                                    StringaRiga = StringaRiga & ObjRigaPacking.QuantitaAssociata & SplitSubRiga
                                    ' The unit is looked up once per code. A unit with no record
                                    ' raises an error, and its CodiceEdi is what appears after the
                                    ' quantity.
                                    If HashUnitaMisure.ContainsKey(If(ObjProdFormatoD.UnitaMisura, "").Trim) = False Then
                                        ObjUnitaMisura = AnagraficHandler.RecuperaUnitaMisura(DBDataRead, If(ObjProdFormatoD.UnitaMisura, "").Trim)
                                        If If(ObjUnitaMisura.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaUnitaMisura_" & ObjProdFormatoD.UnitaMisura)
                                        HashUnitaMisure.Add(If(ObjUnitaMisura.Codice, "").Trim, ObjUnitaMisura)
                                    Else
                                        ObjUnitaMisura = CType(HashUnitaMisure(If(ObjProdFormatoD.UnitaMisura, "").Trim), UnitaMisura)
                                    End If
                                    StringaRiga = StringaRiga & ObjUnitaMisura.CodiceEdi & Apice
                                    StrWrite.WriteLine(StringaRiga)
                                    '----
                                    'DTM+36:20141105'
                                    NumeroRigaUNH = NumeroRigaUNH + 1
                                    ' The date written in DTM+36 is the generation date, not a
                                    ' value from the row.
                                    StringaRiga = "DTM" & SplitRiga
                                    StringaRiga = StringaRiga & "36" & SplitSubRiga
                                    StringaRiga = StringaRiga & Date.Now.ToString("yyyyMMdd") & SplitSubRiga
                                    StringaRiga = StringaRiga & "102" & Apice
                                    StrWrite.WriteLine(StringaRiga)

                                    '----
                                    'PCI+36E
                                    'GIN+BX+lotto
                                    NumeroRigaUNH = NumeroRigaUNH + 1
                                    StringaRiga = "PCI" & SplitRiga
                                    StringaRiga = StringaRiga & "36E" & Apice
                                    StrWrite.WriteLine(StringaRiga)

                                    '----
                                    NumeroRigaUNH = NumeroRigaUNH + 1
                                    ' The GIN+BX identifier, labelled lot in the comment above, is
                                    ' filled with today's date in yyyyMMdd form.
                                    StringaRiga = "GIN" & SplitRiga
                                    StringaRiga = StringaRiga & "BX" & SplitRiga
                                    StringaRiga = StringaRiga & Date.Now.ToString("yyyyMMdd") & Apice
                                    StrWrite.WriteLine(StringaRiga)
                                Next
                            Next
                        Next
                    End If

                    '--- PESO LORDO: 
                    'CNT+7:150:KGM'
                    If ObjTestataDDTV.PesoLordo <> 0 Then
                        ' Gross and net weights come from the delivery-note header and are omitted
                        ' when zero. They are written through default conversion, so the decimal
                        ' separator follows the current culture.
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "CNT" & SplitRiga
                        StringaRiga = StringaRiga & "7" & SplitSubRiga
                        StringaRiga = StringaRiga & ObjTestataDDTV.PesoLordo & SplitSubRiga
                        StringaRiga = StringaRiga & "KGM" & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If

                    '--- PESO NETTO: 
                    'CNT+29:150,000:KGM
                    If ObjTestataDDTV.PesoNetto <> 0 Then
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "CNT" & SplitRiga
                        StringaRiga = StringaRiga & "29" & SplitSubRiga
                        StringaRiga = StringaRiga & ObjTestataDDTV.PesoNetto & SplitSubRiga
                        StringaRiga = StringaRiga & "KGM" & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If

                    '--- NUMERO TOTALE DI COLLI: 
                    'CNT+11:2'
                    If ObjTestataDDTV.ColliSfusi <> 0 Then
                        ' Package and pallet totals come from header fields ColliSfusi and Pallet,
                        ' not from counting the packing list, and each is omitted when zero.
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "CNT" & SplitRiga
                        StringaRiga = StringaRiga & "11" & SplitSubRiga
                        StringaRiga = StringaRiga & ObjTestataDDTV.ColliSfusi & SplitSubRiga
                        StringaRiga = StringaRiga & "PCE" & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If

                    '--- NUMERO TOTALE DI PALLET: 
                    'CNT+33:1'
                    If ObjTestataDDTV.Pallet <> 0 Then
                        NumeroRigaUNH = NumeroRigaUNH + 1
                        StringaRiga = "CNT" & SplitRiga
                        StringaRiga = StringaRiga & "33" & SplitSubRiga
                        StringaRiga = StringaRiga & ObjTestataDDTV.Pallet & SplitSubRiga
                        StringaRiga = StringaRiga & "PCE" & Apice
                        StrWrite.WriteLine(StringaRiga)
                    End If

                    '----
                    'UNT+50+1338471'
                    NumeroRigaUNH = NumeroRigaUNH + 1
                    ' UNT is counted before it is written, so the reported count includes UNH and
                    ' UNT themselves. Example: with no optional segments and no packing rows the
                    ' message has UNH, BGM, DTM, RFF, DTM, NAD+SU, NAD+BY, CPS, PAC and UNT,
                    ' giving "UNT+10+key".
                    StringaRiga = "UNT" & SplitRiga
                    StringaRiga = StringaRiga & NumeroRigaUNH & SplitRiga
                    StringaRiga = StringaRiga & ObjTestataDDTV.Chiave & Apice
                    StrWrite.WriteLine(StringaRiga)

                    ' The writer is closed first so its buffered text is flushed before the file
                    ' is archived. Closing it also closes the underlying stream.
                    StrWrite.Close()
                    FileStr.Close()

                    '--- salvo il file 
                    IdDoc = DocumentaleHandler.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran,
                                                         "DESADV_" & ObjTestataDDTV.NumeroDDT & ".txt",
                                                         NomeFilePath, 0, "",
                                                         "DFLU", ObjTestataDDTV.NumeroDDT,
                                                         "", "", Login.Utente,
                                                         0, "txt",
                                                         CInt(Date.Now.ToString("yyyyMMdd")), TipoPercorso.PWArchivio, 0, "", 0)
                    ' SalvaFile copies the closed file into the archive under its DESADV name with
                    ' type "DFLU", the delivery-note number, the user and today's date as an
                    ' integer (e.g. 20141105), and returns the new document id. A non-positive id
                    ' is an error. InserisciDocFlussoEDI then links the document to the delivery
                    ' note and flow as "ddtvendita". The temporary file is deleted only after both
                    ' steps succeed, so on failure it stays on disk.
                    If IdDoc <= 0 Then Throw New Exception("er_SalvaFile")
                    '--- inserisco nell'associativa tra doc e FLusso.
                    If Not ElementiHandler.InserisciDocFlussoEDI(DBData, DBDataTran, ObjTestataDDTV.Chiave, IdDoc, ObjAnagraficaFlusso.Codice, "ddtvendita") Then Throw New Exception("er_InserisciDocFlussoEDI_" & IdDoc)
                    '--- cancello il file temporaneo
                    System.IO.File.Delete(NomeFilePath)

                End If

                ' Reached both after a successful archive and when KDoc was zero or negative, so
                ' an empty string does not by itself prove a file was produced.
                Return ""
            Catch ex As Exception
                ' Every failure is logged with the user and turned into a return value instead of
                ' being rethrown. Callers must therefore inspect the returned text.
                Utility.LogRecord(ex, Login.Utente)
                If If(ex.Message, "").Trim() <> "" Then
                    Return ex.Message
                Else
                    Return "errore generico"
                End If
            Finally
                ' Runs on both success and failure. After a normal run the stream is already
                ' closed, and closing a FileStream again has no effect.
                If Not FileStr Is Nothing Then FileStr.Close()
            End Try
        End Function

#End Region

#End Region


#End Region

    End Class
