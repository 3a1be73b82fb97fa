' Builds fixed-width text records for one sales order and saves them as archived EDI files. The
' order header and its parties are loaded first, and party lookups are cached by code for the
' duration of the call. Each file is written through the companion GeneraFile_METEL_OrdVen_*
' routines in a fixed order: TA, TB and TC header records, then TD totals in the first file only,
' then RA, RB and RC records for each row, then PT totals. Each finished file is archived with
' SalvaFile, linked to the order with InserisciDocFlussoEDI, and its local copy is deleted. Errors
' reach the caller as a returned message string, not as an exception.
Imports System.Data.Odbc
Imports System.IO
Imports System.Text

Partial Public Class ReportFileEDI

    ''' <summary>
    ''' Returns "" on success, otherwise the error message key. The helpers may set DocConErrore to
    ''' the code of the record that caused the failure. Reads go through DBDataRead, and writes go
    ''' through DBData and DBArchivio with their transactions. Those transactions are never
    ''' committed or rolled back here, so that is left to the caller.
    ''' </summary>
    Public Function GeneraFile_METEL_OrdVen(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal KDoc As String, ByRef DocConErrore As String, ByVal ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal ObjAnagraficaFlusso As FunzioniAnagrafiche.AnagraficaFlusso) As String
        Dim RitornoFunzione As String
        ' Declared outside the Try so that the Finally block can close it. The same variable is
        ' reused for the second file.
        Dim SwFile As FileStream = Nothing

        Try
            Dim ObjFunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

            Dim PathGen As String
            Dim Messaggio As String = ""
            Dim CodErroreRiga As String = ""
            Dim Causale As String = ""
            Dim SitoImpresa As String = ""
            Dim NumeroRighe As Integer = 0
            Dim Chiave As Integer = 0
            Dim Numeratore As Integer = 0
            Dim ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita = Nothing
            Dim ObjIntestatario As FunzioniElementi.AnagraficaElementi = Nothing
            Dim ObjClieFat As FunzioniElementi.AnagraficaElementi = Nothing
            Dim ObjModPagamento As FunzioniModalitaPagamento.ModalitaPagamento = Nothing
            Dim ObjAgente As FunzioniElementi.AnagraficaElementi = Nothing
            Dim ObjVettore As FunzioniElementi.AnagraficaElementi = Nothing

            ' Cache of parties keyed by their trimmed code. It is created fresh on every call, so
            ' the holder is always read from the database. The billing client and the carrier are
            ' only taken from the cache when their code equals a code already loaded in this call.
            Dim TabAnagrafica As New Hashtable
            Dim TotaliIva As New Hashtable

            Dim CmdMyOdbc As OdbcCommand = Nothing
            Dim OdbcDataAdapter As OdbcDataAdapter = Nothing
            Dim MyTable As DataTable = Nothing
            Dim MyEnumerator As IEnumerator(Of DataRow) = Nothing

            'Sposto i dati inerenti al documento
            ObjOrdVen = ObjFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBDataRead, KDoc)
            ' A key of zero or less means the order header was not found. The exception message
            ' carries KDoc so the caller can tell which document failed.
            If ObjOrdVen.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & KDoc)
            Else
                'Inizializzo l'intestatario del documento
                If TabAnagrafica.ContainsKey((ObjOrdVen.IntestatarioOriginale & "").Trim) Then
                    ObjIntestatario = CType(TabAnagrafica.Item((ObjOrdVen.IntestatarioOriginale & "").Trim), FunzioniElementi.AnagraficaElementi)
                Else
                    ObjIntestatario = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, ObjOrdVen.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                    ' An empty code after loading means the party does not exist, and the whole
                    ' generation stops.
                    If (ObjIntestatario.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjOrdVen.IntestatarioOriginale)
                    Else
                        TabAnagrafica.Add((ObjIntestatario.Codice & "").Trim, ObjIntestatario)
                    End If
                End If
                'Inizializzo il cliente della fattura
                If Not TabAnagrafica.ContainsKey((ObjOrdVen.ClienteFatturazione & "").Trim) Then
                    ObjClieFat = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, ObjOrdVen.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                    If (ObjClieFat.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjOrdVen.ClienteFatturazione)
                    Else
                        TabAnagrafica.Add((ObjClieFat.Codice & "").Trim, ObjClieFat)
                    End If
                Else
                    ObjClieFat = CType(TabAnagrafica.Item((ObjOrdVen.ClienteFatturazione & "").Trim), FunzioniElementi.AnagraficaElementi)
                End If
                'Popolo il vettore
                If (ObjOrdVen.Vettore & "").Trim <> "" Then
                    If TabAnagrafica.ContainsKey((ObjOrdVen.Vettore & "").Trim) Then
                        ObjVettore = CType(TabAnagrafica.Item((ObjOrdVen.Vettore & "").Trim), FunzioniElementi.AnagraficaElementi)
                    Else
                        ObjVettore = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, ObjOrdVen.Vettore, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)
                        If (ObjVettore.Codice & "").Trim = "" Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjOrdVen.Vettore)
                        Else
                            TabAnagrafica.Add((ObjVettore.Codice & "").Trim, ObjVettore)
                        End If
                    End If
                End If
            End If
            'Solo se attivato il flusso per l'intestatario del documento
            If ObjIntestatario.ParametriFlussi.Cooccl = True Then
                'Creo il percorso in cui salvare il file
                PathGen = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generated, "GENERIC", "", "", 0, "")
                ' The local temporary file is named with the EDIFA00F_ prefix and the order
                ' number. The archived copy is stored under a different name, using the EDICO00F_
                ' prefix.
                PathGen = PathGen & "EDIFA00F_" & ObjOrdVen.NumeroOrdine & ".txt"
                SwFile = New FileStream(PathGen, FileMode.Create, FileAccess.Write)
                ' Text is encoded with Windows code page 1252. The writer owns SwFile, so closing
                ' OutPut also closes the stream underneath it.
                Dim OutPut As New StreamWriter(SwFile, System.Text.Encoding.GetEncoding(1252))

                'Controlli preliminari
                If (ObjClieFat.ParametriFlussi.CodEDI & "").Trim = "" Then
                    CodErroreRiga = "at_codedinonpresente"
                    DocConErrore = ObjClieFat.Codice
                    Throw New Exception(CodErroreRiga)
                End If

                ' The billing client's EDI code is trimmed and right-padded to 20 characters, and
                ' it is written as the customer field of every record. For example, "ABC" becomes
                ' "ABC" followed by 17 spaces. A code longer than 20 characters is not truncated.
                SitoImpresa = (ObjClieFat.ParametriFlussi.CodEDI & "").Trim().ToString.PadRight(20, " ")

                'Generazione della testata TA
                GeneraFile_METEL_OrdVen_TA(DBDataRead, ObjOrdVen, ObjIntestatario, ObjClieFat, ObjVettore, ObjAzienda, SitoImpresa, ObjAnagraficaFlusso.IndirizzoUNBMitt, DocConErrore, ObjAnagraficaFlusso.EntitaRif, OutPut)
                'Generazione della riga TB
                GeneraFile_METEL_OrdVen_TB(DBDataRead, ObjOrdVen, ObjIntestatario, ObjClieFat, ObjVettore, SitoImpresa, DocConErrore, OutPut)
                'Generazione della riga TC
                GeneraFile_METEL_OrdVen_TC(ObjOrdVen, SitoImpresa, DocConErrore, OutPut)

                Dim TotalePerRigaMerci As New Hashtable
                ' The row-type filter argument is the string "2,3", built by concatenation. These
                ' rows only feed the TD totals and never become RA, RB or RC records.
                Dim ListaRigheMerci As ArrayList = ObjFunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBDataRead, ObjOrdVen.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, 2 & "," & 3, "", "", "", 0, 0)

                If ListaRigheMerci.Count > 0 Then
                    ' This count is overwritten at the second fetch when that list is not empty.
                    ' If the second list is empty, PT receives the count of these rows instead.
                    NumeroRighe = ListaRigheMerci.Count

                    Dim ObjRiga As FunzioniOrdiniVendita.RigaOrdine

                    For Each ObjRiga In ListaRigheMerci
                        ' Rows are summed by a key made of a prefix, the trimmed product and the
                        ' trimmed description joined with ";". The prefix is "M-" when VaTot is
                        ' positive and "S-" otherwise, so a zero amount goes to "S-". For example,
                        ' two rows with product P1, description Cavo and amounts 10 and 5 give
                        ' "M-P1;Cavo" = 15.
                        If ObjRiga.VaTot > 0 Then   'Compongo l'hashtable per le righe di tipo merce/commento     
                            If TotalePerRigaMerci.ContainsKey("M-" & (ObjRiga.Prodotto & "").Trim & ";" & (ObjRiga.DescrizioneProdotto & "").Trim) = True Then
                                ' The Hashtable value is an Object, so this addition is late-bound
                                ' and depends on the runtime type of VaTot.
                                TotalePerRigaMerci("M-" & (ObjRiga.Prodotto & "").Trim & ";" & (ObjRiga.DescrizioneProdotto & "").Trim) += ObjRiga.VaTot
                            Else
                                TotalePerRigaMerci.Add("M-" & (ObjRiga.Prodotto & "").Trim & ";" & (ObjRiga.DescrizioneProdotto & "").Trim, ObjRiga.VaTot)
                            End If
                        Else                        'Compongo l'hashtable per le righe di tipo spesa/sconto
                            If TotalePerRigaMerci.ContainsKey("S-" & (ObjRiga.Prodotto & "").Trim & ";" & (ObjRiga.DescrizioneProdotto & "").Trim) = True Then
                                TotalePerRigaMerci("S-" & (ObjRiga.Prodotto & "").Trim & ";" & (ObjRiga.DescrizioneProdotto & "").Trim) += ObjRiga.VaTot
                            Else
                                TotalePerRigaMerci.Add("S-" & (ObjRiga.Prodotto & "").Trim & ";" & (ObjRiga.DescrizioneProdotto & "").Trim, ObjRiga.VaTot)
                            End If
                        End If
                    Next

                End If

                ' One TD record is written per aggregated key. Hashtable enumeration order is not
                ' defined, so the TD records need not follow the order of the rows.
                For Each ObjResult As DictionaryEntry In TotalePerRigaMerci
                    GeneraFile_METEL_OrdVen_TD(DBDataRead, ObjResult, SitoImpresa, ObjOrdVen, DocConErrore, OutPut)
                Next

                'Scrivo le righe 
                ListaRigheMerci = ObjFunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBDataRead, ObjOrdVen.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, 1 & "," & 5, "", "", "", 0, 0)

                If ListaRigheMerci.Count > 0 Then
                    NumeroRighe = ListaRigheMerci.Count

                    For Each Riga In ListaRigheMerci
                        Dim ObjRiga As FunzioniOrdiniVendita.RigaOrdine = CType(Riga, FunzioniOrdiniVendita.RigaOrdine)

                        'RA
                        GeneraFile_METEL_OrdVen_RA(DBDataRead, ObjOrdVen, SitoImpresa, DocConErrore, OutPut, ObjRiga, ObjAnagraficaFlusso.Marchio, Numeratore)
                        'RB
                        GeneraFile_METEL_OrdVen_RB(DBDataRead, ObjOrdVen, ObjRiga, SitoImpresa, DocConErrore, OutPut)
                        'RC 
                        GeneraFile_METEL_OrdVen_RC(ObjOrdVen, ObjRiga, SitoImpresa, DocConErrore, OutPut)

                    Next
                End If

                'TOTALI
                GeneraFile_METEL_OrdVen_PT(ObjOrdVen, Numeratore, NumeroRighe, SitoImpresa, DocConErrore, OutPut)

                ' The writer is closed before SalvaFile so that all buffered text reaches the file
                ' and the file can be read and then deleted.
                OutPut.Close()
                SwFile.Close()

                'SALVO IL FILE NEL DB
                Chiave = ObjFunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "EDICO00F_" & ObjOrdVen.NumeroOrdine & ".txt", PathGen, 0, "", "DFLU", ObjOrdVen.NumeroOrdine, "", "", Login.Utente, 0, "txt", Date.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, ObjAnagraficaFlusso.EntitaRif, 0)
                If Chiave <= 0 Then
                    Throw New Exception("er_SalvaFile")
                Else
                    ' Records the link between the order key and the archived file key under the
                    ' flow's code, with the entity type "ordinevendita".
                    If Not ObjFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, ObjOrdVen.Chiave, Chiave, ObjAnagraficaFlusso.Codice, "ordinevendita") Then
                        Throw New Exception("er_InserisciDocFlussoEDI_" & Chiave)
                    End If
                End If

                'CANCELLO IL FILE DOPO L'INVIO ALL'ARCHIVIO
                File.Delete(PathGen)

            End If

            'Solo se attivato il flusso per il consorzio del destinatario del documento
            If ObjIntestatario.Consorzio <> "" Then
                If ObjIntestatario.ParametriFlussi.Coocclas = True Then
                    ' The consortium is read without addresses because only its
                    ' ClienteFatturazione field is used.
                    Dim AnagraficaConsorzio As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, ObjIntestatario.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, True, False)

                    If AnagraficaConsorzio.ClienteFatturazione.Trim <> "" Then
                        Dim AnagraficaCliFatturazione As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, AnagraficaConsorzio.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, True, False)

                        If AnagraficaCliFatturazione.ParametriFlussi.Codice >= 0 Then

                            If (AnagraficaCliFatturazione.ParametriFlussi.CodEDI & "").Trim <> "" Then

                                'Creo il percorso in cui salvare il file
                                Dim PathGen2 As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generated, "GENERIC", "", "", 0, "")
                                ' This uses the same local name as the first file. FileMode.Create
                                ' overwrites any file left at that path.
                                PathGen2 = PathGen2 & "EDIFA00F_" & ObjOrdVen.NumeroOrdine & ".txt"
                                SwFile = New FileStream(PathGen2, FileMode.Create, FileAccess.Write)
                                Dim OutPut As New StreamWriter(SwFile, System.Text.Encoding.GetEncoding(1252))
                                ' Numeratore is reset so that the second file starts its count
                                ' again. NumeroRighe is not reset and keeps its earlier value when
                                ' the list below is empty.
                                Numeratore = 0

                                ' Only the customer code switches to the consortium billing
                                ' client's EDI code. TA and TB still receive the order's own
                                ' holder, billing client and carrier.
                                SitoImpresa = (AnagraficaCliFatturazione.ParametriFlussi.CodEDI & "").Trim().ToString.PadRight(20, " ")

                                'Generazione della testata TA
                                GeneraFile_METEL_OrdVen_TA(DBDataRead, ObjOrdVen, ObjIntestatario, ObjClieFat, ObjVettore, ObjAzienda, SitoImpresa, ObjAnagraficaFlusso.IndirizzoUNBMitt, DocConErrore, ObjAnagraficaFlusso.EntitaRif, OutPut)
                                'Generazione della riga TB
                                GeneraFile_METEL_OrdVen_TB(DBDataRead, ObjOrdVen, ObjIntestatario, ObjClieFat, ObjVettore, SitoImpresa, DocConErrore, OutPut)
                                'Generazione della riga TC
                                GeneraFile_METEL_OrdVen_TC(ObjOrdVen, SitoImpresa, DocConErrore, OutPut)

                                'Scrivo le righe 
                                Dim ListaRigheMerci As ArrayList = ObjFunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBDataRead, ObjOrdVen.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "", "", "", 0, 0)
                                If ListaRigheMerci.Count > 0 Then
                                    NumeroRighe = ListaRigheMerci.Count
                                    For Each Riga In ListaRigheMerci
                                        ' The ArrayList item is an Object, so this assignment is
                                        ' an implicit late-bound conversion.
                                        Dim ObjRiga As FunzioniOrdiniVendita.RigaOrdine = Riga
                                        'RA
                                        GeneraFile_METEL_OrdVen_RA(DBDataRead, ObjOrdVen, SitoImpresa, DocConErrore, OutPut, ObjRiga, ObjAnagraficaFlusso.Marchio, Numeratore)
                                        'RB
                                        GeneraFile_METEL_OrdVen_RB(DBDataRead, ObjOrdVen, ObjRiga, SitoImpresa, DocConErrore, OutPut)
                                        'RC 
                                        GeneraFile_METEL_OrdVen_RC(ObjOrdVen, ObjRiga, SitoImpresa, DocConErrore, OutPut)
                                    Next

                                End If

                                'TOTALI
                                GeneraFile_METEL_OrdVen_PT(ObjOrdVen, Numeratore, NumeroRighe, SitoImpresa, DocConErrore, OutPut)
                                OutPut.Close()
                                SwFile.Close()

                                'SALVO IL FILE NEL DB
                                Chiave = ObjFunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, "EDICG00F_" & ObjOrdVen.NumeroOrdine & ".txt", PathGen2, 0, "", "DFLU", ObjOrdVen.NumeroOrdine, "", "", Login.Utente, 0, "txt", Date.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, ObjAnagraficaFlusso.EntitaRif, 0)
                                If Chiave <= 0 Then
                                    Throw New Exception("er_SalvaFile")
                                Else
                                    If Not ObjFunzioniElementi.InserisciDocFlussoEDI(DBData, DBDataTran, ObjOrdVen.Chiave, Chiave, ObjAnagraficaFlusso.Codice, "ordinevendita") Then
                                        Throw New Exception("er_InserisciDocFlussoEDI_" & Chiave)
                                    End If
                                End If

                                'CANCELLO IL FILE DOPO L'INVIO ALL'ARCHIVIO
                                File.Delete(PathGen2)

                            End If

                        End If

                    End If

                End If

            End If

            ' An empty string tells the caller that everything requested was produced. That
            ' includes the case where no file was needed.
            RitornoFunzione = ""

        Catch ex As Exception
            'Loggo l'errore generico e poi lo intercetto nella pagina chiamante
            Utility.LogRecord(ex, Login.Utente)
            If (ex.Message & "").Trim <> "" Then
                RitornoFunzione = ex.Message
            Else
                RitornoFunzione = "errore generico"
            End If
            Return RitornoFunzione
        Finally
            ' FileStream.Close may be called more than once, so closing a stream that was already
            ' closed on the success path does nothing.
            If Not SwFile Is Nothing Then
                SwFile.Close()
            End If
        End Try
        Return RitornoFunzione
    End Function

    '###################################################################################################
    '###################################################################################################
    'ORDINE DI VENDITA
    '###################################################################################################
    '###################################################################################################

    ''' <summary>
    ''' Genera la parte di file tipo TA (Tipo A= Parte iniziale) 
    ''' </summary>
    Private Sub GeneraFile_METEL_OrdVen_TA(ByRef DBdataRead As OdbcConnection, ByVal ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, ByRef ObjIntestatario As FunzioniElementi.AnagraficaElementi, ByRef ObjClieFatt As FunzioniElementi.AnagraficaElementi, ByRef ObjVettore As FunzioniElementi.AnagraficaElementi, ByRef ObjAzienda As FunzioniPegasoWeb.StrutturaAzienda, ByVal CodiceCliente As String, ByVal IndirizzoUNBMitt As String, ByRef DocConErrore As String, ByRef EntitaRif As String, ByRef OutPut As StreamWriter, Optional ByRef ObjClieFatConPIVA As String = "", Optional ByRef ObjClieFatConNazione As Integer = 0)
        ' Writes a single TA header line built by concatenating fixed-width fields in a fixed
        ' order, then writes it to OutPut. Any failure is logged and rethrown to the caller. The
        ' two optional parameters replace the holder's VAT number in the pickup field. The calls
        ' in this file never pass them.
        Dim SwFile As FileStream = Nothing
        Try
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim RigaTesto As String = ""
            Dim Causale As String = ""
            Dim Linea As String = ""

            'Tipo Record "TA"
            Linea = "TA"
            'Codice scambio documento "ORDRSP"
            Linea = Linea & "ORDRSP"
            'Codice cliente
            Linea = Linea & CodiceCliente
            'Codice fornitore
            If (IndirizzoUNBMitt & "").Trim <> "" Then
                ' The supplier field is IndirizzoUNBMitt, trimmed and padded to 20 characters.
                ' When it is blank, the order number goes into DocConErrore and the line is not
                ' written.
                Linea = Linea & (IndirizzoUNBMitt & "").Trim.ToString.PadRight(20, " ")
            Else
                Causale = "at_indiunbmitt"
                DocConErrore = ObjOrdVen.NumeroOrdine
                Throw New Exception(Causale)
            End If
            'Sub_codice fornitore
            Linea = Linea & ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
            'Tipo codifica del codice fornitore: "025"=E18 "024"=odette "020"=GLN "001"=DUNS
            Linea = Linea & "020"
            'Sub_codice del codice fornitore
            Linea = Linea & "000"
            'Protocollo informativo: "AP"=Atp Pack  "OP"=Odette Pea
            Linea = Linea & "AP "

            'Data del documento
            Linea = Linea & ObjOrdVen.DataOrdine.ToString
            ' Takes RIFERIMENTICLIENTE from the first matching order row. ODBC binds "?" by
            ' position, so the name given to AddWithValue does not affect binding.
            Dim Query As String = "Select RIFERIMENTICLIENTE FROM dt_ordven_rows WHERE NUMEROORDINE = ? LIMIT 1"
            Dim mycommand As New OdbcCommand(Query, DBdataRead)
            mycommand.Parameters.AddWithValue("NUMEROORDINE", ObjOrdVen.NumeroOrdine)
            Dim mydataadapter As New OdbcDataAdapter(mycommand)
            Dim mytable As New DataTable
            mydataadapter.Fill(mytable)

            Dim myEnumerator As IEnumerator
            myEnumerator = mytable.Rows.GetEnumerator()

            ' At most one row comes back. When none comes back, nothing is appended here and every
            ' later field sits 16 characters earlier in the line.
            While (myEnumerator.MoveNext())
                'Numero del documento "INTERNO"
                If (myEnumerator.Current("RIFERIMENTICLIENTE") & "").trim.Length > 16 Then
                    Linea = Linea & (myEnumerator.Current("RIFERIMENTICLIENTE") & "").trim.Substring(0, 16)
                Else
                    Linea = Linea & (myEnumerator.Current("RIFERIMENTICLIENTE") & "").trim.PadRight(16, " ")
                End If
            End While

            ' The order date is appended a second time, here left-padded with zeros to 8
            ' characters. A 7-character value gets one leading "0". The earlier copy has no
            ' padding.
            Linea = Linea & ObjOrdVen.DataOrdine.ToString.PadLeft(8, "0")

            'Partita IVA INTESTATARIO
            Dim ObjNazione As FunzioniAnagrafiche.Nazione = ObjFunzioniAnagrafiche.RecuperaNazione(DBdataRead, ObjIntestatario.Nazione)
            ' An empty nation code means the lookup failed. The message names which party's nation
            ' was missing.
            If ObjNazione.Codice.ToString = "" Then
                Throw New Exception("er_RecuperaNazione_Intestatario_" & ObjIntestatario.Nazione)
            Else
                ' Replace removes every occurrence of the two-letter prefix, not only a leading
                ' one, before padding to 20. For example, "IT01234567890" with prefix "IT" becomes
                ' "01234567890" plus 9 spaces.
                Linea = Linea & ObjIntestatario.PartitaIVA.Trim.Replace(ObjNazione.PrefissoNazione2, "").PadRight(20, " ")
            End If
            'Partita IVA ACQUIRENTE
            ObjNazione = ObjFunzioniAnagrafiche.RecuperaNazione(DBdataRead, ObjAzienda.Nazione)
            If ObjNazione.Codice.ToString = "" Then
                Throw New Exception("er_RecuperaNazione_Azienda_" & ObjAzienda.Nazione)
            Else
                Linea = Linea & ObjAzienda.PartitaIva.Trim.Replace(ObjNazione.PrefissoNazione2, "").PadRight(20, " ")
            End If

            'Codice Fiscale EMITTENTE
            Linea = Linea & ObjIntestatario.ParametriFlussi.CodNad.PadRight(20, " ")

            'Partita IVA FATTURAZIONE
            ObjNazione = ObjFunzioniAnagrafiche.RecuperaNazione(DBdataRead, ObjClieFatt.Nazione)
            If ObjNazione.Codice.ToString = "" Then
                Throw New Exception("er_RecuperaNazione_CFatturazione_" & ObjClieFatt.Nazione)
            Else
                Linea = Linea & ObjClieFatt.PartitaIVA.Trim.Replace(ObjNazione.PrefissoNazione2, "").PadRight(20, " ")
            End If

            'Partita IVA RITIRO
            If ObjClieFatConPIVA.Trim = "" Then
                ObjNazione = ObjFunzioniAnagrafiche.RecuperaNazione(DBdataRead, ObjIntestatario.Nazione)
                If ObjNazione.Codice.ToString = "" Then
                    Throw New Exception("er_RecuperaNazione_Intestatario_" & ObjIntestatario.Nazione)
                Else
                    Linea = Linea & ObjIntestatario.PartitaIVA.Trim.Replace(ObjNazione.PrefissoNazione2, "").PadRight(20, " ")
                End If
            Else
                ObjNazione = ObjFunzioniAnagrafiche.RecuperaNazione(DBdataRead, ObjClieFatConNazione)
                If ObjNazione.Codice.ToString = "" Then
                    Throw New Exception("er_RecuperaNazione_Intestatario_" & ObjClieFatConNazione)
                Else
                    Linea = Linea & ObjClieFatConPIVA.Trim.Replace(ObjNazione.PrefissoNazione2, "").PadRight(20, " ")
                End If
            End If

            'Destinazione Codice Fornitore
            ObjNazione = ObjFunzioniAnagrafiche.RecuperaNazione(DBdataRead, ObjAzienda.Nazione)
            If ObjNazione.Codice.ToString = "" Then
                Throw New Exception("er_RecuperaNazione_Azienda_" & ObjAzienda.Nazione)
            Else
                Linea = Linea & ObjAzienda.PartitaIva.Trim.Replace(ObjNazione.PrefissoNazione2, "").PadRight(20, " ")
            End If

            'Codice divisa del documento
            Linea = Linea & "EUR"

            'Codice del linguaggio utilizzato nel documento
            Linea = Linea & "9  "

            'Campo libero 1
            Linea = Linea & RigaTesto.ToString.PadRight(20, " ")

            'Campo libero 2
            Linea = Linea & RigaTesto.ToString.PadRight(20, " ")

            'Ruolo campo libero 1
            Linea = Linea & RigaTesto.ToString.PadRight(3, " ")

            'Ruolo campo libero 2
            Linea = Linea & RigaTesto.ToString.PadRight(3, " ")

            'Codice classe 1 articolo 1
            Linea = Linea & RigaTesto.ToString.PadRight(16, " ")
            'Descrizione della classe 1 articolo 1
            Linea = Linea & RigaTesto.ToString.PadRight(8, " ")

            'Codice classe 1 articolo 2
            Linea = Linea & RigaTesto.ToString.PadRight(16, " ")
            'Descrizione della classe 1 articolo 2
            Linea = Linea & RigaTesto.ToString.PadRight(8, " ")

            'Codice classe 1 articolo 3
            Linea = Linea & RigaTesto.ToString.PadRight(16, " ")
            'Descrizione della classe 1 articolo 3
            Linea = Linea & RigaTesto.ToString.PadRight(8, " ")

            'Codice classe 1 articolo 4
            Linea = Linea & RigaTesto.ToString.PadRight(16, " ")
            'Descrizione della classe 1 articolo 4
            Linea = Linea & RigaTesto.ToString.PadRight(8, " ")

            'Ruolo dellla classe 1
            Linea = Linea & RigaTesto.ToString.PadRight(3, " ")

            'Note
            Linea = Linea & RigaTesto.ToString.PadRight(70, " ")

            ' A second 70-character blank block follows the notes, so the line always ends with
            ' 140 spaces.
            Linea = Linea & RigaTesto.ToString.PadRight(70, " ")

            ' WriteLine ends the record with the writer's newline sequence, which is
            ' Environment.NewLine by default.
            OutPut.WriteLine(Linea)
        Catch ex As Exception
            ' The error is logged here and then rethrown unchanged. The caller logs it again and
            ' turns its message into the return value.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        Finally
            If Not SwFile Is Nothing Then
                SwFile.Close()
            End If
        End Try
    End Sub


End Class
